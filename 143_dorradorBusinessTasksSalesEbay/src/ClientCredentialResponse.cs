/*
 * Receives a token response deserialized by Newtonsoft.Json, which maps the JSON keys
 * access_token, expires_in (whole seconds) and token_type onto the three properties.
 */
using Newtonsoft.Json;
namespace dorrador.BusinessTasks.Sales.Ebay
{
    #region ClientCredentialResponseClass
    class ClientCredentialResponse
    {
        [JsonProperty("access_token")]
        public string sAccessToken { get; set; }

        [JsonProperty("expires_in")]
        public int lExpiresInSeconds { get; set; }

        [JsonProperty("token_type")]
        public string sTokenType { get; set; }

    }
    #endregion
}
