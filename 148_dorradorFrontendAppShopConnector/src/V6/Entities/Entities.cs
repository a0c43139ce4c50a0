using System.Collections.Generic;
using Newtonsoft.Json;

namespace dorrador.FrontendApp.ShopConnectorShopware.V6.Entities
{
    /// <summary>The texts of a product in one further shop language.</summary>
    public class TranslationEntity
    {
        [JsonProperty("name")] public string Name { get; set; }
        [JsonProperty("description")] public string Description { get; set; }
        [JsonProperty("metaTitle")] public string MetaTitle { get; set; }
        [JsonProperty("metaDescription")] public string MetaDescription { get; set; }
        [JsonProperty("keywords")] public string Keywords { get; set; }
    }
}

namespace dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Helper
{
    /// <summary>A reference to another entity by its id alone (a category, an option).</summary>
    public class IDOnly
    {
        public IDOnly() { }
        public IDOnly(string sId) { id = sId; }
        public string id { get; set; }
    }

    public class IDOnlyComparer : IEqualityComparer<IDOnly>
    {
        public bool Equals(IDOnly x, IDOnly y) { return x?.id == y?.id; }
        public int GetHashCode(IDOnly obj) { return (obj?.id ?? "").GetHashCode(); }
    }
}

namespace dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Media
{
    /// <summary>A media file of the shop (entity "media"); its content is uploaded separately.</summary>
    public class MediaEntity
    {
        [JsonProperty("id")] public string Id { get; set; }
        [JsonProperty("mediaFolderId")] public string MediaFolderId { get; set; }
    }
}
