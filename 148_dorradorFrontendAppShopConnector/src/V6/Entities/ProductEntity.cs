/*
 * Data shapes for the shop's products and the rows attached to them, serialized with
 * Newtonsoft.Json: per-currency prices, tier prices, sales channel visibility, media, configurator
 * options and cross-sellings. Several C# names differ from their JSON keys, so the JsonProperty
 * attribute, not the property name, decides what the shop sees. Two comparers and the Equals
 * override on ProductMedia let lists of these be deduplicated by shop id or by media id.
 */
using System.Collections.Generic;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Helper;
using Newtonsoft.Json;

namespace dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Product
{
    /// <summary>
    /// A product of the shop as the Admin API reads and writes it (entity "product"). Unset
    /// members are left out of what is sent.
    /// </summary>
    public class ProductEntity
    {
        [JsonProperty("id")] public string Id { get; set; }
        [JsonProperty("parentId")] public string ParentId { get; set; }
        [JsonProperty("productNumber")] public string ProductNumber { get; set; }
        /// <summary>
        /// Not nullable, unlike Stock and the measures below: an entity built in code holds false
        /// here unless Active is set.
        /// </summary>
        [JsonProperty("active")] public bool Active { get; set; }
        /// <summary>
        /// Stock and the measures are nullable so that "not given" (null) stays apart from a real
        /// 0.
        /// </summary>
        [JsonProperty("stock")] public int? Stock { get; set; }
        [JsonProperty("taxId")] public string TaxId { get; set; }
        [JsonProperty("name")] public string Name { get; set; }
        [JsonProperty("description")] public string Description { get; set; }
        [JsonProperty("metaTitle")] public string MetaTitle { get; set; }
        [JsonProperty("metaDescription")] public string MetaDescription { get; set; }
        [JsonProperty("keywords")] public string Keywords { get; set; }
        [JsonProperty("weight")] public decimal? Weight { get; set; }
        [JsonProperty("width")] public decimal? Width { get; set; }
        [JsonProperty("height")] public decimal? Height { get; set; }
        [JsonProperty("length")] public decimal? Length { get; set; }
        /// <summary>
        /// Maps to the JSON key "price": despite the property's name, this is a list holding one
        /// Price per currency.
        /// </summary>
        [JsonProperty("price")] public List<Price> PriceNet { get; set; }
        [JsonProperty("prices")] public List<AdvancedPrice> Prices { get; set; }
        /// <summary>
        /// Maps to the JSON key "visibilities": the entries are Visibility objects, each naming one
        /// sales channel, not bare ids.
        /// </summary>
        [JsonProperty("visibilities")] public List<Visibility> SalesChannelIds { get; set; }
        /// <summary>
        /// Each entry serializes as an object holding only an id, e.g. {"id": "..."}, for both the
        /// categories and the options lists.
        /// </summary>
        [JsonProperty("categories")] public List<IDOnly> CategoryIds { get; set; }
        [JsonProperty("options")] public List<IDOnly> OptionIds { get; set; }
        [JsonProperty("media")] public List<ProductMedia> Media { get; set; }
        [JsonProperty("cover")] public ProductMedia Cover { get; set; }
        [JsonProperty("crossSellings")] public List<CrossSelling> CrossSellings { get; set; }
        /// <summary>
        /// One TranslationEntity per dictionary key; Newtonsoft writes each key as a JSON property
        /// name.
        /// </summary>
        [JsonProperty("translations")] public Dictionary<string, TranslationEntity> Translations { get; set; }
        /// <summary>
        /// Typed as dynamic, so any JSON object shape passes through unchanged and no member is
        /// checked at compile time.
        /// </summary>
        [JsonProperty("customFields")] public dynamic CustomFields { get; set; }

        /// <summary>A price in one currency; linked means gross follows net.</summary>
        public class Price
        {
            public string currencyId { get; set; }
            public decimal net { get; set; }
            public decimal gross { get; set; }
            /// <summary>
            /// linked is sent as given; nothing in this class computes gross from net.
            /// </summary>
            public bool linked { get; set; }
            /// <summary>
            /// The same Price type nested one level deeper; it stays null when there is no list
            /// price.
            /// </summary>
            public Price listPrice { get; set; }
        }

        /// <summary>A tier price (entity "product-price") of a rule from a quantity on.</summary>
        public class AdvancedPrice
        {
            [JsonProperty("ruleId")] public string RuleId { get; set; }
            [JsonProperty("quantityStart")] public int QuantityStart { get; set; }
            /// <summary>
            /// Nullable, so a tier can be sent without an end quantity. QuantityStart has no such
            /// option and reads 0 when missing.
            /// </summary>
            [JsonProperty("quantityEnd")] public int? QuantityEnd { get; set; }
            /// <summary>
            /// Starts as an empty list, so a price can be added without creating the list first.
            /// </summary>
            [JsonProperty("price")] public List<Price> Price { get; set; } = new List<Price>();
        }

        /// <summary>The product's visibility in a sales channel (entity "product-visibility").</summary>
        public class Visibility
        {
            public string id { get; set; }
            public string salesChannelId { get; set; }
            /// <summary>
            /// Every new Visibility carries 30 here unless it is set otherwise.
            /// </summary>
            public int visibility { get; set; } = 30;
        }

        /// <summary>A media file assigned to the product (entity "product-media"); the same media file is the same row.</summary>
        public class ProductMedia
        {
            public const string apiPath = "product-media";
            [JsonProperty("id")] public string Id { get; set; }
            [JsonProperty("productId")] public string ProductId { get; set; }
            [JsonProperty("mediaId")] public string MediaId { get; set; }
            [JsonProperty("position")] public int Position { get; set; }

            /// <summary>
            /// Equality looks at MediaId only. Example: two ProductMedia with different Id or
            /// Position but the same MediaId compare equal, so Distinct or a HashSet keeps only one
            /// of them.
            /// </summary>
            public override bool Equals(object obj) { return obj is ProductMedia o && o.MediaId == MediaId; }
            /// <summary>
            /// The hash also comes from MediaId alone, which keeps it consistent with Equals. A
            /// null MediaId hashes like "", and all rows with a null MediaId compare equal.
            /// </summary>
            public override int GetHashCode() { return (MediaId ?? "").GetHashCode(); }
        }

        /// <summary>An option of the variants that the parent product offers (entity "product-configurator-setting").</summary>
        public class ProductConfiguratorSetting
        {
            /// <summary>
            /// This is the only constructor, and it does not set id.
            /// </summary>
            public ProductConfiguratorSetting(string sOptionId, string sProductId) { optionId = sOptionId; productId = sProductId; }
            public string id { get; set; }
            public string optionId { get; set; }
            public string productId { get; set; }
        }

        /// <summary>Products are the same when their shop ids are.</summary>
        public class ProductEntityComparer : IEqualityComparer<ProductEntity>
        {
            /// <summary>
            /// Compares by Id alone and tolerates null: two entities that both lack an Id are
            /// equal. GetHashCode treats a null entity or a null Id as "".
            /// </summary>
            public bool Equals(ProductEntity x, ProductEntity y) { return x?.Id == y?.Id; }
            public int GetHashCode(ProductEntity obj) { return (obj?.Id ?? "").GetHashCode(); }
        }
    }

    /// <summary>A named list of products shown with a product (entity "product-cross-selling").</summary>
    public class CrossSelling
    {
        /// <summary>
        /// The path segment that ProductResource appends after product/{id}/ to read a product's
        /// cross-sellings.
        /// </summary>
        public const string apiPath = "cross-sellings";

        public CrossSelling() { }
        /// <summary>
        /// Sets every member except AssignedProducts, which stays null until it is filled
        /// separately.
        /// </summary>
        public CrossSelling(string sId, string sName, int lPosition, bool bActive, string sType, string sSortBy, string sSortDirection)
        {
            Id = sId; Name = sName; Position = lPosition; Active = bActive; Type = sType; SortBy = sSortBy; SortDirection = sSortDirection;
        }
        [JsonProperty("id")] public string Id { get; set; }
        [JsonProperty("name")] public string Name { get; set; }
        [JsonProperty("position")] public int Position { get; set; }
        [JsonProperty("active")] public bool Active { get; set; }
        [JsonProperty("type")] public string Type { get; set; }
        [JsonProperty("sortBy")] public string SortBy { get; set; }
        [JsonProperty("sortDirection")] public string SortDirection { get; set; }
        [JsonProperty("assignedProducts")] public List<AssignedProduct> AssignedProducts { get; set; }

        public class AssignedProduct
        {
            public AssignedProduct() { }
            /// <summary>
            /// Id may be null for a new assignment. CrossSellingId and ProductId tie the row to its
            /// cross-selling and to the assigned product.
            /// </summary>
            public AssignedProduct(string sId, string sCrossSellingId, string sProductId, int lPosition)
            {
                Id = sId; CrossSellingId = sCrossSellingId; ProductId = sProductId; Position = lPosition;
            }
            [JsonProperty("id")] public string Id { get; set; }
            [JsonProperty("crossSellingId")] public string CrossSellingId { get; set; }
            [JsonProperty("productId")] public string ProductId { get; set; }
            [JsonProperty("position")] public int Position { get; set; }
        }
    }
}
