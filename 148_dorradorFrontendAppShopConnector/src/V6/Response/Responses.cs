using System.Collections.Generic;
using Newtonsoft.Json;

namespace dorrador.FrontendApp.ShopConnectorShopware.V6.Response
{
    /// <summary>The errors the shop answers a refused request with.</summary>
    public class ErrorResponse
    {
        public List<Error> errors { get; set; }

        public class Error
        {
            [JsonProperty("code")] public string Code { get; set; }
            [JsonProperty("status")] public string Status { get; set; }
            [JsonProperty("title")] public string Title { get; set; }
            [JsonProperty("detail")] public string Description { get; set; }
        }
    }
}

namespace dorrador.FrontendApp.ShopConnectorShopware.V6_4.Response
{
    /// <summary>The answer of a search: the matching entities and their number.</summary>
    public class SearchSuccess<T>
    {
        [JsonProperty("data")] public List<T> Data { get; set; } = new List<T>();
    }
}
