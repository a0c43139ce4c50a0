/*
 * Sends a JSON body that the caller has already serialized to any relative URL with any HTTP
 * method, and reduces the result to a string. The string is "OK" on success and error text
 * otherwise. For JSON error replies it also writes that text to the shop log through
 * ShopConnectorGeneral.CreateLogEntry, using the given client info and shop ID.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using Newtonsoft.Json.Linq;
using RestSharp;
using RestSharp.Deserializers;

namespace dorrador.FrontendApp.ShopConnectorMagento.V2_3.Resource
{
    public class GeneralResource
    {
        private IRestClient restClient;
        
        public GeneralResource(IRestClient restClient)
        {
            this.restClient = restClient;
        }

        /// <summary>
        /// Errors are returned, not thrown, so callers must compare the result with "OK"; a reply
        /// that is not JSON returns an empty string and writes no log entry.
        /// </summary>
        public string sExecuteRequest(ClientInfo oClientInfo, int lShopID, string sURL, RestSharp.Method oMethod,
            string oSerializedObject)
        {
            // request
            RestSharp.RestRequest request = new RestSharp.RestRequest(sURL, oMethod);
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            request.AddParameter("text/json", oSerializedObject, ParameterType.RequestBody);
            
            // response
            IRestResponse response = restClient.Execute(request);

            if (response.IsSuccessful)
            {
                return ("OK");
            }
            else
            {
                string msg = string.Empty;
                // Calling Equals on the literal means a null ContentType just skips parsing.
                if ("application/json; charset=utf-8".Equals(response.ContentType))
                {
                    Newtonsoft.Json.Linq.JObject joResponse = Newtonsoft.Json.Linq.JObject.Parse(response.Content);
                    if (joResponse["message"] != null)
                    {
                        msg = (joResponse["message"].Value<string>());
                        if (joResponse["fieldName"] != null)
                            msg = msg.Replace("%fieldName", joResponse["fieldName"].Value<string>());
                    }
                    else
                        msg = "Unbekannter Fehler in ExecuteRequest.";

                    ShopConnector.ShopConnectorGeneral.CreateLogEntry(oClientInfo, msg, null, lShopID, wfEnumEventLogEntryTypes.Error);
                }

                return (msg);
            }
        }
    }
}
