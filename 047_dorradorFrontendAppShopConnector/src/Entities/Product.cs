// Magento 2.3 REST product data shapes, with only the members the connector uses.
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace dorrador.FrontendApp.ShopConnectorMagento.V2_3.Entities.Product
{
    /// <summary>
    /// Shapes of the JSON bodies sent to and read from Magento's REST product endpoints, for
    /// Newtonsoft.Json. Classes marked with SnakeCaseNamingStrategy turn PascalCase names into
    /// snake_case keys, so AttributeSetId travels as attribute_set_id. Classes without it are
    /// written under their property names as they stand, or under a JsonProperty name. The
    /// *PostEntity and *PutEntity classes only wrap a payload under the root key a call expects,
    /// and the wrapped class still applies its own naming. Most values are nullable, so a
    /// serializer that ignores nulls leaves every unset field out of the body.
    /// </summary>
    public enum ProductStatus { Enabled = 1, Disabled = 2 }
    public enum Backorders { NoBackorders = 0, AllowQtyBelow = 1, AllowQtyBelow0AndNotifyCustomer = 2 }

    /// <summary>
    /// TypeId is sent as type_id and ExtensionAttributes as extension_attributes; a product with
    /// only Sku and Price set serializes to just those two keys when nulls are ignored.
    /// </summary>
    [JsonObject(NamingStrategyType = typeof(SnakeCaseNamingStrategy))]
    public class Product
    {
        public int? Id { get; set; }
        public string Sku { get; set; }
        public string Name { get; set; }
        public int? AttributeSetId { get; set; }
        public decimal? Price { get; set; }
        public long? Status { get; set; }
        public long? Visibility { get; set; }
        public string TypeId { get; set; }
        public decimal? Weight { get; set; }
        public ProductExtensionAttributes ExtensionAttributes { get; set; }
        public List<ProductLink> ProductLinks { get; set; }
        public List<MediaGalleryEntry> MediaGalleryEntries { get; set; }
        public List<TierPrice> TierPrices { get; set; }
        public List<CustomAttribute> CustomAttributes { get; set; }
    }

    [JsonObject(NamingStrategyType = typeof(SnakeCaseNamingStrategy))]
    public class ProductExtensionAttributes
    {
        public List<CategoryLink> CategoryLinks { get; set; }
        public StockItem StockItem { get; set; }
        public List<long> ConfigurableProductLinks { get; set; }
    }

    [JsonObject(NamingStrategyType = typeof(SnakeCaseNamingStrategy))]
    public class CustomAttribute
    {
        public string AttributeCode { get; set; }
        /// <summary>
        /// Typed object so that a value of any JSON kind can be read or sent; it is written as
        /// whatever runtime value it holds.
        /// </summary>
        public object Value { get; set; }
    }

    /// <summary>
    /// No naming strategy here: the JsonProperty name alone gives the root key, so the body reads
    /// {"product": {...}} with the inner keys in snake_case.
    /// </summary>
    public class ProductPostEntity
    {
        [JsonProperty("product")] public Product Product { get; set; }
    }

    [JsonObject(NamingStrategyType = typeof(SnakeCaseNamingStrategy))]
    public class TierPrice
    {
        public long? CustomerGroupId { get; set; }
        public decimal? Qty { get; set; }
        public decimal? Value { get; set; }
        public TierPriceExtensionAttributes ExtensionAttributes { get; set; }
    }

    [JsonObject(NamingStrategyType = typeof(SnakeCaseNamingStrategy))]
    public class TierPriceExtensionAttributes
    {
        public decimal? PercentageValue { get; set; }
        public long? WebsiteId { get; set; }
    }

    [JsonObject(NamingStrategyType = typeof(SnakeCaseNamingStrategy))]
    public class StockItem
    {
        public decimal? Qty { get; set; }
        public bool? IsInStock { get; set; }
        public bool? IsQtyDecimal { get; set; }
        public long? Backorders { get; set; }
        public bool? UseConfigBackorders { get; set; }
        public bool? UseConfigMinQty { get; set; }
        public decimal? MinSaleQty { get; set; }
        public decimal? UseConfigMinSaleQty { get; set; }
        public bool? UseConfigMaxSaleQty { get; set; }
        public bool? UseConfigNotifyStockQty { get; set; }
        public bool? UseConfigManageStock { get; set; }
    }

    public class ProductStockItemPutEntity
    {
        /// <summary>
        /// The root key is camelCase "stockItem" while the fields inside are snake_case, because
        /// StockItem carries its own naming strategy.
        /// </summary>
        [JsonProperty("stockItem")] public StockItem StockItem { get; set; }
    }

    [JsonObject(NamingStrategyType = typeof(SnakeCaseNamingStrategy))]
    public class ProductLink
    {
        public string Sku { get; set; }
        public string LinkType { get; set; }
        public string LinkedProductSku { get; set; }
        public string LinkedProductType { get; set; }
        public long? Position { get; set; }
        public ProductLinkExtensionAttributes ExtensionAttributes { get; set; }
    }

    [JsonObject(NamingStrategyType = typeof(SnakeCaseNamingStrategy))]
    public class ProductLinkExtensionAttributes
    {
        public decimal? Qty { get; set; }
    }

    public class ProductLinkPutEntity
    {
        /// <summary>
        /// Wraps a single link under "entity"; ProductLinksPostEntity wraps a list of links under
        /// "items" instead.
        /// </summary>
        [JsonProperty("entity")] public ProductLink Entity { get; set; }
    }

    public class ProductLinksPostEntity
    {
        [JsonProperty("items")] public List<ProductLink> Items { get; set; }
    }

    [JsonObject(NamingStrategyType = typeof(SnakeCaseNamingStrategy))]
    public class CategoryLink
    {
        public string CategoryId { get; set; }
        public long? Position { get; set; }
    }

    [JsonObject(NamingStrategyType = typeof(SnakeCaseNamingStrategy))]
    public class MediaGalleryEntry
    {
        public string MediaType { get; set; }
        public string Label { get; set; }
        public long? Position { get; set; }
        public bool? Disabled { get; set; }
        /// <summary>
        /// Sent as a JSON array of strings under the key "types".
        /// </summary>
        public string[] Types { get; set; }
        public Content Content { get; set; }
    }

    [JsonObject(NamingStrategyType = typeof(SnakeCaseNamingStrategy))]
    public class Content
    {
        public string Base64EncodedData { get; set; }
        public string Type { get; set; }
        public string Name { get; set; }
    }

    [JsonObject(NamingStrategyType = typeof(SnakeCaseNamingStrategy))]
    public class ConfigurableProductOption
    {
        public string AttributeId { get; set; }
        public string Label { get; set; }
        public List<ConfigurableProductOptionValue> Values { get; set; }
    }

    [JsonObject(NamingStrategyType = typeof(SnakeCaseNamingStrategy))]
    public class ConfigurableProductOptionValue
    {
        public long? ValueIndex { get; set; }
    }

    /// <summary>
    /// Without attributes the property name "option" is used verbatim as the root key; the option
    /// inside is still written in snake_case.
    /// </summary>
    public class ConfigurableProductOptionPostEntity
    {
        public ConfigurableProductOption option { get; set; }
    }

    /// <summary>
    /// Written as "childSku" exactly, since this class has no naming strategy.
    /// </summary>
    public class ProductChildPostEntity
    {
        public string childSku { get; set; }
    }

    /// <summary>
    /// No naming strategy: the snake_case property names are the JSON keys verbatim. attribute_id
    /// is a plain int, so it is always written, as 0 when unset.
    /// </summary>
    public class ProductAttribute
    {
        public int attribute_id { get; set; }
        public string attribute_code { get; set; }
        public string frontend_input { get; set; }
        public string backend_type { get; set; }
        public string default_frontend_label { get; set; }
        public bool? is_required { get; set; }
    }

    public class ProductAttributePostEntity
    {
        [JsonProperty("attribute")] public ProductAttribute Attribute { get; set; }
    }

    public class ProductAttributeValue
    {
        public string label { get; set; }
        public string value { get; set; }
    }

    public class ProductAttributeValuePostEntity
    {
        /// <summary>
        /// The C# name differs from the wire name: the value travels under "option".
        /// </summary>
        [JsonProperty("option")] public ProductAttributeValue AttributeValue { get; set; }
    }

    /// <summary>Body of the attribute-set assignment (camelCase on the wire).</summary>
    public class ProductAttributeSet
    {
        public int attributeSetId { get; set; }
        public int attributeGroupId { get; set; }
        public string attributeCode { get; set; }
        public int sortOrder { get; set; }
    }

    public class ProductAttributeGroup
    {
        public int attribute_group_id { get; set; }
        public string attribute_group_name { get; set; }
    }

    public class ProductSpecialPrice
    {
        /// <summary>
        /// Lowercase names are written as they stand, giving "price" and "sku".
        /// </summary>
        public decimal? price { get; set; }
        public string sku { get; set; }
    }
}
