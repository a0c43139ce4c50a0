using System;
using System.Collections.Generic;
using dorrador.FrontendApp.ShopConnector;
using dorrador.Sys.Data;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using RestSharp;
using RestSharp.Authenticators;

namespace dorrador.FrontendApp.ShopConnectorShopware.V6.Service
{
    /// <summary>
    /// The connection to the shops' Admin API. Each shop (its row of tdSCShops: APIURL, the API
    /// user as client id and its password as client secret) gets one client, which fetches an
    /// access token by client credentials before its first request.
    /// </summary>
    public class RestService
    {
        readonly Dictionary<int, RestClient> maClients = new Dictionary<int, RestClient>();

        public static readonly JsonSerializerSettings oJsonSettings = new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore };

        protected RestClient goGetClient(ClientInfo oClientInfo, int lShopID)
        {
            if (maClients.TryGetValue(lShopID, out RestClient oClient)) return oClient;
            var oShopConfig = new ShopConnectorConfig();
            if (!oShopConfig.bLoad(oClientInfo, lShopID)) throw new Exception($"Shop {lShopID} nicht gefunden.");
            oClient = new RestClient(oShopConfig.oMember.get_sProp("APIURL", "").TrimEnd('/') + "/");
            var oTokenRequest = new RestRequest("oauth/token", Method.POST);
            oTokenRequest.AddParameter("application/json", JsonConvert.SerializeObject(new
            {
                grant_type = "client_credentials",
                client_id = oShopConfig.oMember.get_sProp("APIUserName", ""),
                client_secret = oShopConfig.oMember.get_sProp("APIPassword", "")
            }), ParameterType.RequestBody);
            IRestResponse oResponse = oClient.Execute(oTokenRequest);
            if (!oResponse.IsSuccessful) throw new Exception($"Anmeldung am Shop fehlgeschlagen: {(int)oResponse.StatusCode} {oResponse.Content}");
            oClient.Authenticator = new JwtAuthenticator((string)JObject.Parse(oResponse.Content)["access_token"]);
            maClients[lShopID] = oClient;
            return oClient;
        }

        /// <summary>Sends the request to the shop; body, when given, goes as JSON without its unset members.</summary>
        public IRestResponse Execute(ClientInfo oClientInfo, int lShopID, string sPath, Method nMethod, object oBody = null, IEnumerable<Parameter> aParams = null)
        {
            var oRequest = new RestRequest(sPath, nMethod);
            oRequest.AddHeader("Accept", "application/json");
            if (oBody != null) oRequest.AddParameter("application/json", JsonConvert.SerializeObject(oBody, oJsonSettings), ParameterType.RequestBody);
            if (aParams != null) foreach (var oParam in aParams) oRequest.AddParameter(oParam);
            return goGetClient(oClientInfo, lShopID).Execute(oRequest);
        }

        /// <summary>The data member of a successful answer; an error answer throws with the shop's message.</summary>
        public static T goGetData<T>(IRestResponse oResponse)
        {
            if (!oResponse.IsSuccessful) throw new Exception($"Shopfehler {(int)oResponse.StatusCode}: {oResponse.Content}");
            if (string.IsNullOrEmpty(oResponse.Content)) return default(T);
            JToken oData = JObject.Parse(oResponse.Content)["data"];
            return oData == null ? default(T) : oData.ToObject<T>();
        }
    }
}
