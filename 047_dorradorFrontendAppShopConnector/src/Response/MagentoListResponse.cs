/*
 * Generic DTOs that map Magento list-style JSON onto .NET types through JsonProperty names; the
 * resources deserialize their GetList replies into MagentoListResponse. The attribute group
 * variant has the same shape, and the attribute value variant carries label and value strings next
 * to its items.
 */
using System.Collections.Generic;
using dorrador.FrontendApp.ShopConnectorMagento.V2_3.Entities.Tools;
using Newtonsoft.Json;

namespace dorrador.FrontendApp.ShopConnectorMagento.V2_3.Response
{
    public class MagentoListResponse<T>
    {
        [JsonProperty("items")] public List<T> Items { get; set; }
        [JsonProperty("search_criteria")] public SearchCriteria SearchCriteria { get; set; }
        /// <summary>
        /// A reply without total_count leaves this at 0.
        /// </summary>
        [JsonProperty("total_count")] public int TotalCount { get; set; }
    }

    public class ProductAttributeGroupListResponse<T>
    {
        [JsonProperty("items")] public List<T> Items { get; set; }
        [JsonProperty("search_criteria")] public SearchCriteria SearchCriteria { get; set; }
        [JsonProperty("total_count")] public int TotalCount { get; set; }
    }

    public class ProductAttributeValueListResponse<T>
    {
        [JsonProperty("items")] public List<T> Items { get; set; }
        [JsonProperty("label")] public string label { get; set; }
        [JsonProperty("value")] public string value { get; set; }
    }
}
