// Magento 2.3 REST category data shapes, with only the members the connector uses.
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace dorrador.FrontendApp.ShopConnectorMagento.V2_3.Entities.Category
{
    /// <summary>
    /// JSON names are snake_case, e.g. ParentId is parent_id and IsActive is is_active. The
    /// nullable members stay null when absent.
    /// </summary>
    [JsonObject(NamingStrategyType = typeof(SnakeCaseNamingStrategy))]
    public class Category
    {
        public int? Id { get; set; }
        public int? ParentId { get; set; }
        public string Name { get; set; }
        public bool? IsActive { get; set; }
        public long? Position { get; set; }
        public List<CustomAttribute> CustomAttributes { get; set; }
    }

    /// <summary>
    /// Takes its shape from Product.CustomAttribute.
    /// </summary>
    public class CustomAttribute : Product.CustomAttribute { }

    public class CategoryPostEntity
    {
        /// <summary>
        /// Wraps the category under the key "category", as in {"category": {...}}.
        /// </summary>
        [JsonProperty("category")] public Category Category { get; set; }
    }
}
