/*
 * Builds ready-to-use eBay API clients from the per-client eBay properties returned by
 * ToolFunctions.goGetebayProperties. The three moGetService overloads all end in the four-argument
 * version. It forces TLS 1.2, builds the endpoint URL from the call name, site, app id and the
 * shared version, and fills in the SOAP requester credentials, adding a decrypted seller login
 * when bWithUser is set. moGetImageService returns a raw POST HttpWebRequest that carries the same
 * keys and version as headers, for multipart uploads. goGetOAuthAccessToken requests a new
 * application OAuth token only when the stored expiry is near or unset, then saves the token and
 * its expiry as general properties.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using System.Net;
using dorrador.Sys.Main;
using Newtonsoft.Json;
using RestSharp;
using dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer;

namespace dorrador.BusinessTasks.Sales.Ebay
{
    public class Service
    {
        /// <summary>
        /// The same value is sent as the version query parameter of the SOAP URL and as the
        /// compatibility-level header of the image request, so changing it affects both.
        /// </summary>
        private static string msVersionId = "1201";

        internal static string sVersionId
        {
            get { return msVersionId; }
        }

        internal static com.ebay.developer.eBayAPIInterfaceService moGetService(ClientInfo oClientInfo, string sCallName, bool bWithUser)
        {
            // Passing an empty user name means the explicit Username assignment further down is
            // skipped.
            return moGetService(oClientInfo, sCallName, bWithUser, string.Empty);
        }

        internal static com.ebay.developer.eBayAPIInterfaceService moGetService(ClientInfo oClientInfo, string sCallName, bool bWithUser, string sUserName)
        {
            // ServicePointManager.SecurityProtocol is process-wide, so this setting also applies
            // to every later connection in the process.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
            DynamicObject oProperties = ToolFunctions.goGetebayProperties(oClientInfo);
            // For example, call name GetItem and site id 77 give
            // ebayEndPointUrl?callname=GetItem&siteid=77&appid=<app
            // id>&version=1201&routing=default.
            string sEndPointUrl = oProperties.get_sProp("ebayEndPointUrl", "") + "?callname=" + sCallName +
                                  "&siteid=" + oProperties.get_sProp("ebaySiteId", "") +
                                  "&appid=" + oProperties.get_sProp("ebayAppId", "") +
                                  "&version=" + sVersionId +
                                  "&routing=default";
            com.ebay.developer.eBayAPIInterfaceService oService = new com.ebay.developer.eBayAPIInterfaceService();
            oService.Url = sEndPointUrl;
            oService.RequesterCredentials = new com.ebay.developer.CustomSecurityHeaderType();
            oService.RequesterCredentials.eBayAuthToken = oProperties.get_sProp("ebayToken", "");
            oService.RequesterCredentials.Credentials = new com.ebay.developer.UserIdPasswordType();
            oService.RequesterCredentials.Credentials.AppId = oProperties.get_sProp("ebayAppId", "");
            oService.RequesterCredentials.Credentials.DevId = oProperties.get_sProp("ebayDevId", "");
            oService.RequesterCredentials.Credentials.AuthCert = oProperties.get_sProp("ebayCertId", "");

            // This runs before the bWithUser block, so when both are given, the decrypted seller
            // username replaces the one passed in.
            if (!string.IsNullOrEmpty(sUserName))
                oService.RequesterCredentials.Credentials.Username = sUserName;
            
            if (bWithUser)
            {
                string sEntropy = "ebay";
                // Only an exact "Sandbox" in ebayType selects the sandbox login; any other value,
                // including empty, selects the production login.
                if (oProperties.get_sProp("ebayType", "") == "Sandbox")
                {
                    oService.RequesterCredentials.Credentials.Username = BasicFunctions.gsDecrypt("sandbox.seller@shop.example", sEntropy);
                    oService.RequesterCredentials.Credentials.Password = BasicFunctions.gsDecrypt("ENCRYPTED_SANDBOX_PASSWORD_PLACEHOLDER", sEntropy);
                }
                else
                {
                    oService.RequesterCredentials.Credentials.Username = BasicFunctions.gsDecrypt("seller@shop.example", sEntropy);
                    oService.RequesterCredentials.Credentials.Password = BasicFunctions.gsDecrypt("ENCRYPTED_PRODUCTION_PASSWORD_PLACEHOLDER", sEntropy);
                }
            }
            // Called only after every property value has been copied into the service object.
            oProperties.gbClear();
            return oService;
        }

        internal static com.ebay.developer.eBayAPIInterfaceService moGetService(ClientInfo oClientInfo, string sCallName)
        {
            return moGetService(oClientInfo, sCallName, false);
        }

        internal static HttpWebRequest moGetImageService(ClientInfo oClientInfo, string sCallName)
        {
            DynamicObject oProperties = ToolFunctions.goGetebayProperties(oClientInfo);
            // An empty ebayEndPoint counts as sandbox here. The URL chosen is written into the
            // local property object, and later lines read it back from there.
            if (oProperties.get_sProp("ebayEndPoint", "") == "Sandbox" || string.IsNullOrEmpty(oProperties.get_sProp("ebayEndPoint", "")))
                oProperties.set_Prop("ebayEndPointUrl", "https://api.sandbox.ebay.com/ws/api.dll");
            else
                oProperties.set_Prop("ebayEndPointUrl", "https://api.ebay.com/ws/api.dll");

            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(oProperties.get_sProp("ebayEndPointUrl", ""));

            request.Headers.Add("X-EBAY-API-COMPATIBILITY-LEVEL", sVersionId);
            request.Headers.Add("X-EBAY-API-DEV-NAME", oProperties.get_sProp("ebayDevId", ""));
            request.Headers.Add("X-EBAY-API-APP-NAME", oProperties.get_sProp("ebayAppId", ""));
            request.Headers.Add("X-EBAY-API-CERT-NAME", oProperties.get_sProp("ebayCertId", ""));
            request.Headers.Add("X-EBAY-API-SITEID", oProperties.get_sProp("ebaySiteId", ""));
            // The detail level is fixed at 0 for every call made through this request.
            request.Headers.Add("X-EBAY-API-DETAIL-LEVEL", "0");

            request.Headers.Add("X-EBAY-API-CALL-NAME", sCallName);
            // The body the caller writes must separate its parts with this same MIME_boundary
            // string.
            request.ContentType = "multipart/form-data; boundary=MIME_boundary";

            request.Method = "POST";
            request.ProtocolVersion = HttpVersion.Version10;
            return request;
        }

        /// <summary>
        /// Requesting a client credential OAuth access token
        /// </summary>
        internal static void goGetOAuthAccessToken(ClientInfo oClientInfo)
        {
            DynamicObject oProperties = ToolFunctions.goGetebayProperties(oClientInfo);

            string sEndPoint;
            string sAppId;
            string sCertId;

            DateTime dtOAuthExpiresIn = oProperties.get_dtProp("ebayOAuthExpiresIn");

            // The token is refreshed when it expires within 120 minutes; for example, an expiry of
            // 10:00 checked at 08:30 gives 10:30 >= 10:00, so a new token is fetched. A MinValue
            // expiry also passes the first test.
            if (dtOAuthExpiresIn <= DateTime.Now.AddMinutes(120) || dtOAuthExpiresIn == DateTime.MinValue)
            {
                // Uses the same rule as moGetImageService: an empty or "Sandbox" endpoint picks
                // the _Dev keys, any other value picks the _Prd keys.
                if (oProperties.get_sProp("ebayEndPoint", "") == "Sandbox" || string.IsNullOrEmpty(oProperties.get_sProp("ebayEndPoint", "")))
                {
                    sEndPoint = "https://api.sandbox.ebay.com/identity/v1/";
                    sAppId = oProperties.get_sProp("ebayAppId_Dev");
                    sCertId = oProperties.get_sProp("ebayCertId_Dev");
                }
                else
                {
                    sEndPoint = "https://api.ebay.com/identity/v1/";
                    sAppId = oProperties.get_sProp("ebayAppId_Prd");
                    sCertId = oProperties.get_sProp("ebayCertId_Prd");
                }

                RestClient oRestClient = new RestClient(sEndPoint);
                // The app id and cert id are sent as HTTP Basic credentials, the form the token
                // endpoint expects for client-credential grants.
                oRestClient.Authenticator = new RestSharp.Authenticators.HttpBasicAuthenticator(sAppId, sCertId);

                RestRequest oRestRequest = new RestRequest("oauth2/token");
                oRestRequest.AddParameter("grant_type", "client_credentials");
                oRestRequest.AddParameter("scope", "https://api.ebay.com/oauth/api_scope");

                IRestResponse oRestResponse = oRestClient.Post(oRestRequest);

                // On any non-OK status the method returns without signalling an error, and the
                // stored token and expiry stay as they were.
                if (oRestResponse.StatusCode != HttpStatusCode.OK)
                {
                    return;
                }

                ClientCredentialResponse oClientCredentialResponse = JsonConvert.DeserializeObject<ClientCredentialResponse>(oRestResponse.Content);
                dtOAuthExpiresIn = DateTime.Now.AddSeconds(oClientCredentialResponse.lExpiresInSeconds);
                GeneralProperties.gbSetGeneralProperty(oClientInfo, "ebayOAuthExpiresIn", dtOAuthExpiresIn);
                // The token is stored with the memo setter, separately from its expiry; both are
                // read on the next call to decide whether to refresh.
                GeneralProperties.gbSetGeneralPropertyMemo(oClientInfo, "ebayOAuthAccessToken", oClientCredentialResponse.sAccessToken);
            }
        }
    }
}
