// Stands for the eBay Taxonomy REST client (generated from eBay's Taxonomy API description; not served
// as a package): only GetItemAspectsForCategory and the fields 143 Sales.Ebay reads.
using System.Collections.Generic;
using System.Net.Http;
using Newtonsoft.Json;

namespace dorrador.BusinessTasks.Sales.Ebay.TaxonomyService
{
    /// <summary>
    /// Fetches an eBay category's item aspects: builds the get_item_aspects_for_category URL with
    /// escaped IDs, waits on the GET, throws HttpRequestException with status and body on failure,
    /// and reads the JSON into AspectMetadata.
    /// </summary>
    public class Client
    {
        private readonly HttpClient moHttpClient;
        public string BaseUrl { get; set; } = "https://api.ebay.com/commerce/taxonomy/v1";

        public Client(HttpClient httpClient) { moHttpClient = httpClient; }

        public AspectMetadata GetItemAspectsForCategory(string category_id, string category_tree_id)
        {
            string sUrl = BaseUrl.TrimEnd('/') + "/category_tree/" + System.Uri.EscapeDataString(category_tree_id) +
                          "/get_item_aspects_for_category?category_id=" + System.Uri.EscapeDataString(category_id);
            HttpResponseMessage oResponse = moHttpClient.GetAsync(sUrl).GetAwaiter().GetResult();
            string sBody = oResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult();
            if (!oResponse.IsSuccessStatusCode) throw new HttpRequestException((int)oResponse.StatusCode + " " + sBody);
            return JsonConvert.DeserializeObject<AspectMetadata>(sBody);
        }
    }

    public class AspectMetadata
    {
        [JsonProperty("aspects")] public ICollection<Aspect> Aspects { get; set; }
    }

    public class Aspect
    {
        [JsonProperty("localizedAspectName")] public string LocalizedAspectName { get; set; }
        [JsonProperty("aspectConstraint")] public AspectConstraint AspectConstraint { get; set; }
        [JsonProperty("aspectValues")] public ICollection<AspectValue> AspectValues { get; set; }
    }

    public class AspectConstraint
    {
        [JsonProperty("aspectUsage")] public string AspectUsage { get; set; }
        [JsonProperty("aspectRequired")] public bool? AspectRequired { get; set; }
    }

    public class AspectValue
    {
        [JsonProperty("localizedValue")] public string LocalizedValue { get; set; }
    }
}
