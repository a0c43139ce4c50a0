/*
 * Connects the application to the DATEV online API over OAuth 2.0 and OpenID Connect, then moves
 * accounting data through it. The constructor loads the client credentials and any saved tokens
 * for the current division. The token methods get or refresh the access token and save it as
 * client values. Every API method builds a bearer request with mGetApiRequest and
 * msGetApiUriString, then sends it through msGetResponse, which logs the exchange and turns HTTP
 * errors into messages. bOrderTransfer uploads one PDF per order or booking position. mbEXTFImport
 * uploads a stored file and queues _GetJobState, which calls mbGetJobState later on a pool thread
 * to record the result. Callers should run bGetToken before the API calls; within this class, only
 * mbGetJobState calls it itself.
 */
using Microsoft.IdentityModel.Tokens;
using dorrador.BusinessTasks.Accounting.DatevOnline.Properties;
using dorrador.FrontendApp.Print;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Print.PdfDocument;
using dorrador.Sys.Tools;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IdentityModel.Tokens.Jwt;
using System.IO;
using System.IO.Compression;
using System.Net;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text;
using System.Threading;

namespace dorrador.BusinessTasks.Accounting.DatevOnline
{
    //DATEV - Datev Service

    public class DatevService
    {
        #region variables

        /// <summary>
        /// Base URL for the OpenID discovery document and the authorize call. mInitMode sets it
        /// first, and the constructor replaces it when DATEVOnline_URL is configured.
        /// </summary>
        private string _sDiscoveryServer;
        /// <summary>
        /// Format string whose {0} slot takes the API name, for example "clients" or "documents".
        /// msGetApiUriString fills it and appends the version and the resource path.
        /// </summary>
        private string _sResourceServer;
        /// <summary>
        /// Base URL for the token, userinfo, revoke and certs calls. These calls do not go through
        /// _sResourceServer.
        /// </summary>
        private string _sApiServer = "https://api.datev.de/";
        ClientInfo _oClientInfo;

        /// <summary>
        /// These endpoint URLs are filled by mGetEndpoints, but only when the discovery request
        /// returns 200. Until then they stay null.
        /// </summary>
        string _authorization_endpoint;
        string _token_endpoint;
        string _userinfo_endpoint;
        string _revocation_endpoint;
        string _end_session_endpoint;

        /// <summary>
        /// Read from tdTransferAccountingSettings for the current division, with the resource
        /// string as a fallback. It is sent in the Basic credentials and in every X-DATEV-Client-Id
        /// header.
        /// </summary>
        string _clientId;
        public string ClientId
        {
            get { return _clientId; }
        }
        /// <summary>
        /// Stored encrypted in the settings table and decrypted with gsDecryptPwd in the
        /// constructor.
        /// </summary>
        string _clientSecret;

        /// <summary>
        /// The refresh token and access token are loaded from client values in the constructor and
        /// replaced by mbGetToken. _id_token is only assigned from the token response.
        /// </summary>
        string _refresh_token;
        string _id_token;
        string _access_token;
        /// <summary>
        /// DateTime.MinValue means there is no usable refresh token. bAuthorized and bGetToken both
        /// compare against this field.
        /// </summary>
        private DateTime _refresh_token_expires;
        public DateTime RefreshTokenExpires
        {
            get { return _refresh_token_expires; }
        }
        /// <summary>
        /// When this stays at MinValue, mbRefreshToken reports that a refresh is due, so the next
        /// bGetToken call goes to the token endpoint.
        /// </summary>
        private DateTime _access_token_expires;
        public DateTime AccessTokenExpires
        {
            get { return _access_token_expires; }
        }

        /// <summary>
        /// Symmetric key shared by gsEncryptPwd and gsDecryptPwd. A value encrypted with one key
        /// only decrypts with the same key.
        /// </summary>
        private const string sKey = @"<encryption-key>";

        /// <summary>
        /// When true, msGetResponse, mGetResponse and mValidateToken write rows to
        /// tdDATEVTechnicalLog. The constructor switches it on once the settings are loaded.
        /// </summary>
        bool _logInfo = false;

        #endregion

        #region Konstruktor etc.

        // Konstruktor für Provider-Klasse.
        public DatevService(ClientInfo oClientInfo)
        {
            // ServicePointManager is static, so this forces TLS 1.2 for every HttpWebRequest in
            // the process, not only for this instance.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12;

            // The live hosts are set first so that the optional DATEVOnline_URL below can
            // overwrite them.
            mInitMode(true);

            _oClientInfo = oClientInfo;

            // A configured URL (general property DATEVOnline_URL) stands for the DATEV hosts:
            // login (openid/), api (token, userinfo, revoke, certs) and accounting-{api} ({api}/platform/).
            string sURL = GeneralProperties.gsGetGeneralProperty(_oClientInfo, "DATEVOnline_URL");
            if (!string.IsNullOrEmpty(sURL))
            {
                _sApiServer = sURL;
                _sDiscoveryServer = sURL + "openid/";
                _sResourceServer = sURL + "{0}/platform/";
            }

            // The division number is built into the filter, so each division can have its own
            // client id. An empty result falls back to the ClientId resource string.
            _clientId = DataMethods.gsGetDBValue(_oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='Client' AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString(), "");
            if (string.IsNullOrEmpty(_clientId)) _clientId = Properties.Resources.ResourceManager.GetString("ClientId");

            _clientSecret = DataMethods.gsGetDBValue(_oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='ClientSecret' AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString(), "");
            // Only a non-empty value is decrypted. If the setting is missing, or decrypts to an
            // empty string, the ClientSecret resource string is used.
            if (!string.IsNullOrEmpty(_clientSecret)) _clientSecret = gsDecryptPwd(_clientSecret);
            if (string.IsNullOrEmpty(_clientSecret)) _clientSecret = Properties.Resources.ResourceManager.GetString("ClientSecret");

            _logInfo = true;

            // The expiry was saved with DateTime.ToString() by mbGetToken. If gdtCDate returns
            // MinValue, the compact formats yyyyMMdd and ddMMyy are tried with the invariant
            // culture. If those fail too, TryParseExact leaves MinValue, which counts as not
            // authorized.
            string sRefreshTokenExpires = ClientValues.gsGetClientValue(oClientInfo, "DATEVOnline_refresh_token_expires");
            if (!string.IsNullOrEmpty(sRefreshTokenExpires))
            {
                _refresh_token_expires = DataTypeFunctions.gdtCDate(sRefreshTokenExpires);
                if(_refresh_token_expires == DateTime.MinValue)
                {
                    string[] dateFormats = new[] { "yyyyMMdd", "ddMMyy" };
                    DateTime.TryParseExact(sRefreshTokenExpires, dateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, out _refresh_token_expires);
                }
                // Tokens are only loaded while the refresh token is still valid. A missing refresh
                // token resets its expiry, so bAuthorized returns false. The access token is
                // loaded only when its own saved expiry is still in the future, and a missing
                // access token resets its expiry so that the next bGetToken refreshes it.
                if (_refresh_token_expires > DateTime.Now)
                {
                    _refresh_token = ClientValues.gsGetClientValue(oClientInfo, "DATEVOnline_refresh_token");
                    if (string.IsNullOrEmpty(_refresh_token))
                    {
                        _refresh_token_expires = DateTime.MinValue;
                    }
                    else
                    {
                        string sAccessTokenExpires = ClientValues.gsGetClientValue(oClientInfo, "DATEVOnline_access_token_expires");
                        if (!string.IsNullOrEmpty(sAccessTokenExpires))
                        {
                            _access_token_expires = DataTypeFunctions.gdtCDate(sAccessTokenExpires);
                            if (_access_token_expires > DateTime.Now)
                            {
                                _access_token = ClientValues.gsGetClientValue(oClientInfo, "DATEVOnline_access_token");
                                if (string.IsNullOrEmpty(_access_token)) _access_token_expires = DateTime.MinValue;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// gsEncryptPwd and gsDecryptPwd are inverses that use sKey. gsDecryptPwd returns a null or
        /// empty input unchanged, without calling the decrypt routine.
        /// </summary>
        public static string gsEncryptPwd(string sPwd)
        {
            return BasicFunctions.gsEncrypt(sPwd, sKey);
        }

        public static string gsDecryptPwd(string sPwd)
        {
            if (string.IsNullOrEmpty(sPwd)) return sPwd;
            return BasicFunctions.gsDecrypt(sPwd, sKey);
        }
        #endregion

        #region Eigene Funktionen

        /// <summary>
        /// Es wird geprüft, ob autorisert wurde.
        /// </summary>
        public bool bAuthorized()
        {
            // Needs at least 30 minutes of refresh-token life left. For example, a refresh token
            // that expires in 20 minutes already counts as not authorized, so the user is asked to
            // sign in before it lapses in the middle of a transfer.
            return _refresh_token_expires > DateTime.Now.AddMinutes(30);
        }

        private bool mbRefreshToken()
        {
            // Reports a refresh as due when the access token expires within 5 minutes. A MinValue
            // expiry always counts as due.
            return _access_token_expires < DateTime.Now.AddMinutes(5);
        }

        /// <summary>
        /// Env: False: 'sandbox', True: live
        /// </summary>
        /// <param name="bLive"></param>
        private void mInitMode(bool bLive)
        {
            // bLive false selects the sandbox login and the platform-sandbox resource paths. The
            // constructor always passes true.
            if (bLive)
            {
                _sDiscoveryServer = "https://login.datev.de/openid/";
                _sResourceServer = "https://accounting-{0}.api.datev.de/platform/";
            }
            else
            {
                _sDiscoveryServer = "https://login.datev.de/openidsandbox/";
                _sResourceServer = "https://accounting-{0}.api.datev.de/platform-sandbox/";
            }
        }

        /// <summary>
        /// Reads the OpenID discovery document and stores its endpoint URLs. The HTTP status goes
        /// back through lStatusCode. Error text from a failed request is added to oErrors after the
        /// try block, and an exception goes through mAddErrorMessage.
        /// </summary>
        private void mGetEndpoints(ref int lStatusCode)
        {
            string sMessage = null;

            try
            {
                string url = _sDiscoveryServer + ".well-known/openid-configuration";
                System.Uri uri = new System.Uri(url);
                HttpWebRequest oRequest = (HttpWebRequest)System.Net.WebRequest.Create(uri);
                oRequest.Method = "GET";
                oRequest.ContentType = "application/json";
                oRequest.Accept = "application/json";
                oRequest.Headers.Add("X-Requested-With", "XMLHttpRequest");

                string sResult = msGetResponse(ref lStatusCode, ref sMessage, oRequest);

                if (lStatusCode == 200)
                {
                    JObject jObject = JObject.Parse(sResult);

                    _authorization_endpoint = (string)jObject["authorization_endpoint"];
                    _end_session_endpoint = (string)jObject["end_session_endpoint"];
                    _revocation_endpoint = (string)jObject["revocation_endpoint"];
                    _token_endpoint = (string)jObject["token_endpoint"];
                    _userinfo_endpoint = (string)jObject["userinfo_endpoint"];
                }
            }
            catch (Exception ex)
            {
                mAddErrorMessage(ex);
            }

            if (!string.IsNullOrEmpty(sMessage)) _oClientInfo.oErrors.bAdd(sMessage);
        }

        /// <summary>
        /// Sends a GET request to the authorize endpoint. The query values are written into the URL
        /// as they stand. It returns the response body, or an empty string on failure, and passes
        /// the status back. Any error message is not added to oErrors.
        /// </summary>
        private string mLogin(ref int lStatusCode)
        {
            string sMessage = null;

            string url = _sDiscoveryServer + @"authorize?state=01234567890123456789&scope=openid&response_type=code id_token&redirect_uri=http://localhost&client_id=<client-id>&nonce=98765432109876543210&code_challenge=E9Melhoa2OwvFrEMTJguCHaoeK1t8URWbuGJSstw-cM&code_challenge_method=S256";

            HttpWebRequest oRequest = mGetApiRequest(url, "GET");

            string sResult = msGetResponse(ref lStatusCode, ref sMessage, oRequest);

            return sResult;
        }

        /// <summary>
        /// Exchanges an authorization code and its PKCE verifier for tokens. The three values are
        /// appended to the form body unchanged, so they must already be valid form values. The
        /// redirect URI must match the one used when the code was issued.
        /// </summary>
        public bool bGetToken(string sCode, string sCodeVerifier, string sRredirectUri)
        {
            string sFormData = "grant_type=authorization_code";
            sFormData += "&code=" + sCode;
            sFormData += "&code_verifier=" + sCodeVerifier;
            sFormData += "&redirect_uri=" + sRredirectUri;
            return mbGetToken(sFormData);
        }

        /// <summary>
        /// Makes no request while the access token has more than 5 minutes left, and returns true.
        /// If a refresh is due but the refresh token is missing or expired, it returns false
        /// without calling the server, and the user has to sign in again. Otherwise it uses the
        /// refresh_token grant.
        /// </summary>
        public bool bGetToken()
        {
            if (mbRefreshToken())
            {
                if (string.IsNullOrEmpty(_refresh_token) || _refresh_token_expires < DateTime.Now)
                {
                    return false; // erneute Benutzeranmeldung erforderlich
                }
                string sFormData = "grant_type=refresh_token";
                sFormData += "&refresh_token=" + _refresh_token;
                return mbGetToken(sFormData);
            }
            else return true;
        }

        /// <summary>
        /// Posts the form to the token endpoint with Basic client credentials. On a 200 reply, the
        /// refresh, id and access tokens replace the fields. The expiries and tokens are saved as
        /// client values only when refresh_token_expires_in is positive. Otherwise the new tokens
        /// stay in memory only, the expiry fields keep their old values, and true is still
        /// returned. Any other status or an exception returns false.
        /// </summary>
        private bool mbGetToken(string sFormData)
        {
            string sMessage = null;
            try
            {
                // ContentLength must equal the number of bytes written to the request stream, so
                // both use the same byte array.
                byte[] seedBytes = ASCIIEncoding.ASCII.GetBytes(sFormData);
                HttpWebRequest oRequest = (HttpWebRequest)System.Net.WebRequest.Create(_sApiServer + "token");
                oRequest.ContentType = "application/x-www-form-urlencoded";
                oRequest.Method = "POST";
                oRequest.ContentLength = seedBytes.Length;
                // The Basic credential is the Base64 of the UTF-8 text "clientId:clientSecret".
                oRequest.Headers.Add("Authorization", "Basic " + System.Convert.ToBase64String(UTF8Encoding.UTF8.GetBytes(_clientId + ":" + _clientSecret)));
                oRequest.Headers.Add("X-DATEV-Client-Id", _clientId);
                oRequest.PreAuthenticate = true;

                using (Stream oStream = oRequest.GetRequestStream()) { oStream.Write(seedBytes, 0, seedBytes.Length); }

                int lStatusCode = 0;
                string sResult = msGetResponse(ref lStatusCode, ref sMessage, oRequest);
                if (lStatusCode == 200)
                {
                    JObject jObject = JObject.Parse(sResult);

                    _refresh_token = (string)jObject["refresh_token"];
                    _id_token = (string)jObject["id_token"];
                    _access_token = (string)jObject["access_token"];

                    // glCInt turns a missing or non-numeric value into a number that is not
                    // positive, so nothing is saved. For example, expires_in 900 sets the access
                    // expiry to now plus 15 minutes, and mbRefreshToken then asks for a refresh
                    // after 10 minutes.
                    int refresh_token_expires_in = DataTypeFunctions.glCInt((string)jObject["refresh_token_expires_in"]);
                    if (refresh_token_expires_in > 0)
                    {
                        _refresh_token_expires = DateTime.Now.AddSeconds(refresh_token_expires_in);
                        // The expiry is saved in the current culture's DateTime.ToString format.
                        // The constructor reads it back with gdtCDate, so the same culture should
                        // be in effect on both sides.
                        ClientValues.gbSetClientValue(_oClientInfo, "DATEVOnline_refresh_token_expires", _refresh_token_expires.ToString());
                        ClientValues.gbSetClientValue(_oClientInfo, "DATEVOnline_refresh_token", _refresh_token);

                        int expires_in = DataTypeFunctions.glCInt((string)jObject["expires_in"]);
                        _access_token_expires = DateTime.Now.AddSeconds(expires_in);
                        ClientValues.gbSetClientValue(_oClientInfo, "DATEVOnline_access_token_expires", _access_token_expires.ToString());
                        ClientValues.gbSetClientValue(_oClientInfo, "DATEVOnline_access_token", _access_token);

                        return true;
                    }
                    else return true;
                }
            }
            catch (Exception ex)
            {
                mAddErrorMessage(ex);
            }

            if (!string.IsNullOrEmpty(sMessage)) _oClientInfo.oErrors.bAdd(sMessage);
            return false;
        }
        #endregion

        #region API - Schnittstellenfunktionen

        /// <summary>
        /// Returns null on a non-200 reply, an empty array or an exception. A non-empty array
        /// becomes one Client per element.
        /// </summary>
        public List<Client> GetClients(int lConsultantNumber, int lClientNumber)
        {
            string sMessage = null;

            try
            {
                var filter = "/clients";
                // With both numbers the filter follows "/clients"; without them the full list is fetched.
                if (lConsultantNumber != 0 && lClientNumber != 0)
                {
                    filter += "?filter=" + "consultant_number eq " + lConsultantNumber.ToString();
                    filter += " and client_number eq " + lClientNumber.ToString();
                }

                HttpWebRequest oRequest = mGetApiRequest(msGetApiUriString("clients", filter, 2), "GET");

                int lStatusCode = 0;
                string sResult = msGetResponse(ref lStatusCode, ref sMessage, oRequest);

                if (lStatusCode == 200)
                {
                    JArray jArray = JArray.Parse(sResult);
                    if (jArray != null && jArray.Count > 0)
                    {
                        List<Client> items = new List<Client>();
                        foreach (JObject item in jArray.Children())
                        {
                            items.Add(new Client(_oClientInfo, item));
                        }
                        return items;
                    }
                }
            }
            catch (Exception ex)
            {
                mAddErrorMessage(ex);
            }

            if (!string.IsNullOrEmpty(sMessage)) _oClientInfo.oErrors.bAdd(sMessage);
            return null;
        }

        /// <summary>
        /// Uses the same filter as GetClients but checks both numbers again on each element. It
        /// returns the first element that matches, or null if none does.
        /// </summary>
        public Client GetClient(int lConsultantNumber, int lClientNumber)
        {
            string sMessage = null;

            try
            {
                string filter = "/clients?filter=" + "consultant_number eq " + lConsultantNumber.ToString();
                filter += " and client_number eq " + lClientNumber.ToString();

                HttpWebRequest oRequest = mGetApiRequest(msGetApiUriString("clients", filter, 2), "GET");

                int lStatusCode = 0;
                string sResult = msGetResponse(ref lStatusCode, ref sMessage, oRequest);

                if (lStatusCode == 200)
                {
                    JArray jArray = JArray.Parse(sResult);
                    if (jArray != null && jArray.Count > 0)
                    {
                        foreach (JObject item in jArray.Children())
                        {
                            Client oItem = new Client(_oClientInfo, item);
                            if (oItem.ClientNumber == lClientNumber && oItem.ConsultantNumber == lConsultantNumber)
                            {
                                return oItem;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                mAddErrorMessage(ex);
            }

            if (!string.IsNullOrEmpty(sMessage)) _oClientInfo.oErrors.bAdd(sMessage);
            return null;
        }

        /// <summary>
        /// Needs both the consultant number and the client number from the division settings to be
        /// positive; otherwise it returns null. It first tries the cached DATEVOnline_id and keeps
        /// that result only if its numbers still match the settings. Otherwise it looks the client
        /// up by number, caches the new id, and loads the full record by that id. If the lookup
        /// finds nothing, it calls GetClients(0, 0) without using its result and returns null.
        /// </summary>
        public Client GetClientData()
        {
            string sId = GeneralProperties.gsGetGeneralProperty(_oClientInfo, "DATEVOnline_id", string.Empty, _oClientInfo.oClientProperties.lDivisionNr, 0);
            int lConsultantNumber = DataMethods.glGetDBValue(_oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='AdvisorNr' AND DivisionNr=" + _oClientInfo.oClientProperties.lDivisionNr.ToString(), 0);
            int lClientNumber = DataMethods.glGetDBValue(_oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='ClientNumber' AND DivisionNr=" + _oClientInfo.oClientProperties.lDivisionNr.ToString(), 0);

            Client oClient = null;
            if (lConsultantNumber > 0 && lClientNumber > 0)
            {
                if (!string.IsNullOrEmpty(sId))
                {
                    oClient = GetClientData(sId);
                }

                if (oClient == null || oClient.ConsultantNumber != lConsultantNumber || oClient.ClientNumber != lClientNumber)
                {
                    oClient = GetClient(lConsultantNumber, lClientNumber);

                    if (oClient != null)
                    {
                        sId = oClient.Id;
                        GeneralProperties.gbSetGeneralProperty(_oClientInfo, "DATEVOnline_id", sId, _oClientInfo.oClientProperties.lDivisionNr, 0);
                        oClient = GetClientData(sId);
                    }
                    else
                    {
                        GetClients(0, 0);
                    }
                }
            }

            return oClient;
        }

        /// <summary>
        /// Loads one client record by its id. It returns null on a non-200 reply or an exception,
        /// with the error added to oErrors.
        /// </summary>
        public Client GetClientData(string sId)
        {
            string sMessage = null;

            try
            {
                HttpWebRequest oRequest = mGetApiRequest(msGetApiUriString("clients", "/clients/" + sId, 2), "GET");

                int lStatusCode = 0;
                string sResult = msGetResponse(ref lStatusCode, ref sMessage, oRequest);

                if (lStatusCode == 200)
                {
                    JObject jsonResult = JObject.Parse(sResult);
                    return new Client(_oClientInfo, jsonResult);
                }
            }
            catch (Exception ex)
            {
                mAddErrorMessage(ex);
            }

            if (!string.IsNullOrEmpty(sMessage)) _oClientInfo.oErrors.bAdd(sMessage);
            return null;
        }

        /// <summary>
        /// Reads the userinfo of the signed-in user with the current access token, taken from the
        /// API server rather than the resource server.
        /// </summary>
        public UserInfo GetUserinfo()
        {
            string sMessage = null;

            try
            {
                HttpWebRequest oRequest = mGetApiRequest(_sApiServer + "userinfo", "GET");

                int lStatusCode = 0;
                string sResult = msGetResponse(ref lStatusCode, ref sMessage, oRequest);

                if (lStatusCode == 200)
                {
                    JObject jsonResult = JObject.Parse(sResult);
                    return new UserInfo(jsonResult);
                }
            }
            catch (Exception ex)
            {
                mAddErrorMessage(ex);
            }

            if (!string.IsNullOrEmpty(sMessage)) _oClientInfo.oErrors.bAdd(sMessage);
            return null;
        }

        /// <summary>
        /// Returns true without any request when the chosen token is empty. Otherwise it posts that
        /// token with the matching token_type_hint. Only a 200 reply counts as success. The local
        /// token fields and the saved client values are not cleared here.
        /// </summary>
        public bool bRevoke(bool bRefreshTokenType)
        {
            string sMessage = null;
            try
            {
                string sFormData;
                if (bRefreshTokenType)
                {
                    if (string.IsNullOrEmpty(_refresh_token)) return true;
                    sFormData = "token=" + _refresh_token;
                    sFormData += "&token_type_hint=refresh_token";
                }
                else
                {
                    if (string.IsNullOrEmpty(_access_token)) return true;
                    sFormData = "token=" + _access_token;
                    sFormData += "&token_type_hint=access_token";
                }

                byte[] seedBytes = ASCIIEncoding.ASCII.GetBytes(sFormData);
                HttpWebRequest oRequest = (HttpWebRequest)System.Net.WebRequest.Create(_sApiServer + "revoke");
                oRequest.ContentType = "application/x-www-form-urlencoded";
                oRequest.Method = "POST";
                oRequest.ContentLength = seedBytes.Length;

                oRequest.Headers.Add("Authorization", "Basic " + System.Convert.ToBase64String(UTF8Encoding.UTF8.GetBytes(_clientId + ":" + _clientSecret)));
                oRequest.Headers.Add("X-Requested-With", "");
                oRequest.PreAuthenticate = true;

                using (Stream oStream = oRequest.GetRequestStream()) { oStream.Write(seedBytes, 0, seedBytes.Length); }

                int lStatusCode = 0;
                string sResult = msGetResponse(ref lStatusCode, ref sMessage, oRequest);

                if (lStatusCode == 200)
                {
                    return true;
                }
            }
            catch (Exception ex)
            {
                mAddErrorMessage(ex);
            }

            if (!string.IsNullOrEmpty(sMessage)) _oClientInfo.oErrors.bAdd(sMessage);
            return false;
        }

        /// <summary>
        /// Returns the JSON Web Key Set text, or an empty string when the request fails and null on
        /// an exception. Error text from a failed request is not added to oErrors.
        /// </summary>
        private string mGetCerts()
        {
            string sMessage = null;

            int lStatusCode = 0;
            try
            {
                HttpWebRequest oRequest = (HttpWebRequest)System.Net.WebRequest.Create(_sApiServer + "certs");
                return msGetResponse(ref lStatusCode, ref sMessage, oRequest);
            }
            catch (Exception ex)
            {
                mAddErrorMessage(ex);
            }
            return null;
        }

        /// <summary>
        /// Returns null when the request fails or the list is empty, so callers such as
        /// gsGetClientDocumentType cannot tell an empty list from an error.
        /// </summary>
        public List<DocumentType> GetClientDocumentTypes(string sId)
        {
            string sMessage = null;

            try
            {
                HttpWebRequest oRequest = mGetApiRequest(msGetApiUriString("documents", "/clients/" + sId + "/document-types", 2), "GET");

                int lStatusCode = 0;
                string sResult = msGetResponse(ref lStatusCode, ref sMessage, oRequest);

                if (lStatusCode == 200)
                {
                    JArray jArray = JArray.Parse(sResult);
                    if (jArray != null && jArray.Count > 0)
                    {
                        List<DocumentType> items = new List<DocumentType>();
                        foreach (JToken item in jArray.Children())
                        {
                            items.Add(new DocumentType(_oClientInfo, item));
                        }
                        return items;
                    }
                }
            }
            catch (Exception ex)
            {
                mAddErrorMessage(ex);
            }

            if (!string.IsNullOrEmpty(sMessage)) _oClientInfo.oErrors.bAdd(sMessage);
            return null;
        }

        /// <summary>
        /// Creates a dxso job for the client. A JSON body with import_type and accounting_month
        /// (formatted yyyy-MM with invariant digits) is sent only when the import type is known and
        /// the date is set; otherwise the body is empty. Only a 201 reply counts, and the job id
        /// from the response's "id" field is returned. Otherwise it returns null.
        /// </summary>
        public string CreateJobId(string sId, wfImportType importType, DateTime transferredDate)
        {
            string sMessage = null;

            try
            {
                HttpWebRequest oRequest = mGetApiRequest(msGetApiUriString("dxso-jobs", "/clients/" + sId + "/dxso-jobs", 2), "POST");
                oRequest.PreAuthenticate = true;
                oRequest.ContentType = "application/json;charset=utf-8";
                string sJsonData = string.Empty;
                if (importType != wfImportType.unknown && transferredDate > DateTime.MinValue)
                {
                    sJsonData = "{\"import_type\":\"" + importType.ToString() + "\",\"accounting_month\":\"" + transferredDate.ToString("yyyy-MM", DateTimeFormatInfo.InvariantInfo) + "\"}";
                }
                byte[] seedBytes = UTF8Encoding.UTF8.GetBytes(sJsonData);
                oRequest.ContentLength = seedBytes.Length;

                using (Stream oStream = oRequest.GetRequestStream()) { oStream.Write(seedBytes, 0, seedBytes.Length); }

                int lStatusCode = 0;
                string sResult = msGetResponse(ref lStatusCode, ref sMessage, oRequest);

                if (lStatusCode == 201)
                {
                    JObject jsonResult = JObject.Parse(sResult);

                    string sAuthToken = (string)jsonResult["id"];

                    int lDatevChartOfAccounts = 0;
                    Int32.TryParse((string)jsonResult["datev_chart_of_accounts"], out lDatevChartOfAccounts);

                    JArray jsonLedgerFolderNames = (JArray)jsonResult["ledger_folder_names"];
                    if (jsonLedgerFolderNames != null && jsonLedgerFolderNames.Count > 0)
                    {
                        List<string> oFolders = new List<string>();
                        foreach (JToken item in jsonLedgerFolderNames.Children())
                        {
                            oFolders.Add((string)item);
                        }
                    }

                    return sAuthToken;
                }
            }
            catch (Exception ex)
            {
                mAddErrorMessage(ex);
            }

            if (!string.IsNullOrEmpty(sMessage)) _oClientInfo.oErrors.bAdd(sMessage);
            return null;
        }

        /// <summary>
        /// Uploads one file to an existing dxso job as gzip-compressed multipart form data. The
        /// boundary is built from the current tick count in hex. Only a 201 reply returns true.
        /// </summary>
        public bool bDataTransfer(string sId, string sJobId, FileParameter oFile)
        {
            string sMessage = null;

            try
            {
                Dictionary<string, object> postParameters = new Dictionary<string, object>();
                postParameters.Add("files", oFile);

                string boundary = "------------------------" + DateTime.Now.Ticks.ToString("x");
                byte[] formData = FormUpload.mGetMultipartFormData(postParameters, boundary);

                HttpWebRequest oRequest = mGetApiRequest(msGetApiUriString("dxso-jobs", "/clients/" + sId + "/dxso-jobs/" + sJobId + "/files", 2), "POST");
                oRequest.PreAuthenticate = true;
                oRequest.ContentType = "multipart/form-data; boundary=" + boundary;
                oRequest.Headers.Add("Content-Encoding", "gzip");
                oRequest.AutomaticDecompression = DecompressionMethods.GZip;
                oRequest.KeepAlive = true;
                // The inner using disposes the GZipStream first, which writes the gzip trailer
                // before the request stream closes. Writing outside it would send a truncated
                // body.
                using (Stream oStream = oRequest.GetRequestStream())
                {
                    using (GZipStream gzipStream = new GZipStream(oStream, CompressionMode.Compress))
                    {
                        gzipStream.Write(formData, 0, formData.Length);
                    }
                }

                int lStatusCode = 0;
                string sResult = msGetResponse(ref lStatusCode, ref sMessage, oRequest);

                if (lStatusCode == 201)
                {
                    return true;
                }
            }
            catch (Exception ex)
            {
                mAddErrorMessage(ex);
            }

            if (!string.IsNullOrEmpty(sMessage)) _oClientInfo.oErrors.bAdd(sMessage);
            return false;
        }

        /// <summary>
        /// Marks the job as ready with a merge-patch body. Only a 204 reply returns true.
        /// </summary>
        public bool bFinalizeDataTransfer(string sId, string sJobId)
        {
            string sMessage = null;

            try
            {
                HttpWebRequest oRequest = mGetApiRequest(msGetApiUriString("dxso-jobs", "/clients/" + sId + "/dxso-jobs/" + sJobId, 2), "PUT");
                oRequest.PreAuthenticate = true;
                oRequest.ContentType = "application/merge-patch+json";
                string sJsonData = "{\"ready\":\"true\"}";
                byte[] seedBytes = UTF8Encoding.UTF8.GetBytes(sJsonData);
                oRequest.ContentLength = seedBytes.Length;

                using (Stream oStream = oRequest.GetRequestStream()) { oStream.Write(seedBytes, 0, seedBytes.Length); }

                int lStatusCode = 0;
                string sResult = msGetResponse(ref lStatusCode, ref sMessage, oRequest);

                if (lStatusCode == 204)
                {
                    return true;
                }
            }
            catch (Exception ex)
            {
                mAddErrorMessage(ex);
            }

            if (!string.IsNullOrEmpty(sMessage)) _oClientInfo.oErrors.bAdd(sMessage);
            return false;
        }

        /// <summary>
        /// Returns the job's numeric status, or -1 when the request fails. A missing or non-numeric
        /// status field yields 0, because Int32.TryParse resets its out value to 0 when parsing
        /// fails.
        /// </summary>
        public int lGetDataTransferStatus(string sId, string sJobId)
        {
            string sMessage = null;

            try
            {
                HttpWebRequest oRequest = mGetApiRequest(msGetApiUriString("dxso-jobs", "/clients/" + sId + "/dxso-jobs/" + sJobId, 2), "GET");

                int lStatusCode = 0;
                string sResult = msGetResponse(ref lStatusCode, ref sMessage, oRequest);

                if (lStatusCode == 200)
                {
                    JToken jsonResult = JToken.Parse(sResult);
                    int lFields = -1;
                    Int32.TryParse((string)jsonResult["status"], out lFields);

                    return lFields;
                }
            }
            catch (Exception ex)
            {
                mAddErrorMessage(ex);
            }

            if (!string.IsNullOrEmpty(sMessage)) _oClientInfo.oErrors.bAdd(sMessage);
            return -1;
        }

        /// <summary>
        /// Thread-pool callback queued by mbEXTFImport. It expects an object array holding the job
        /// location string and the wait in seconds as an int. Exceptions are only written to the
        /// system event log; ThreadAbortException is skipped.
        /// </summary>
        internal void _GetJobState(object args)
        {
            try
            {
                Array adArgs = (Array)args;
                string sJobLocation = (string)adArgs.GetValue(0);
                int lRetryAfter = (int)adArgs.GetValue(1);

                mbGetJobState(sJobLocation, lRetryAfter);
            }
            catch (Exception ex)
            {
                //Bei Abort des Threads wurde bereits geloggt....
                if (!(ex is ThreadAbortException)) _oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
            }
        }

        /// <summary>
        /// Thread-pool style entry point for bOrderTransfer. It expects the order id, a wfOrderType
        /// and a DynamicObject in an object array. Exceptions are logged the same way as in
        /// _GetJobState.
        /// </summary>
        internal void _OrderTransfer(object args)
        {
            try
            {
                Array adArgs = (Array)args;
                int lOrderID = (int)adArgs.GetValue(0);
                wfOrderType lOrderType = (wfOrderType)adArgs.GetValue(1);
                DynamicObject oParams = (DynamicObject)adArgs.GetValue(2);

                bOrderTransfer(lOrderID, lOrderType, oParams);
            }
            catch (Exception ex)
            {
                //Bei Abort des Threads wurde bereits geloggt....
                if(!(ex is ThreadAbortException)) _oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
            }
        }

        /// <summary>
        /// Builds the extf job path from the client id and the job id and hands it to the location
        /// overload.
        /// </summary>
        internal bool mbGetJobState(string sId, string sJobId, int lRetryAfter)
        {
            string sResource = "/v3/clients/" + sId + "/extf-files/jobs/" + sJobId;
            return mbGetJobState(sResource, lRetryAfter);
        }

        /// <summary>
        /// Polls once after waiting lRetryAfter seconds, for example 3 seconds becomes a 3000 ms
        /// sleep on the pool thread. On a 200 reply with an integer reference_id and a result that
        /// parses as wfJobStatus, it writes JobStatus to the tdDATEVAccountingTransfer row whose Id
        /// equals reference_id. That id is the Reference-Id header sent by mbEXTFImport. It returns
        /// true whenever the status was stored, even for a failed job. Errors are only logged,
        /// never added to oErrors.
        /// </summary>
        internal bool mbGetJobState(string sLocation, int lRetryAfter)
        {
            string sMessage = null;

            try
            {
                if (lRetryAfter > 0)
                    Thread.Sleep(lRetryAfter * 1000);

                // The wait may outlast the access token, so it is refreshed first. If a user
                // sign-in is needed, it gives up with false.
                if (!bGetToken()) return false;

                HttpWebRequest oRequest = mGetApiRequest(msGetApiUriString("extf-files", sLocation, 3), "GET");

                int lStatusCode = 0;
                string sResult = msGetResponse(ref lStatusCode, ref sMessage, oRequest);

                if (lStatusCode == 200)
                {
                    JToken oJson = JToken.Parse(sResult);

                    string sId = (string)oJson["id"];

                    int lCompanyTransferId = 0;
                    if (Int32.TryParse((string)oJson["reference_id"], out lCompanyTransferId))
                    {
                        wfJobStatus lJobStatus;
                        if (Enum.TryParse<wfJobStatus>((string)oJson["result"], out lJobStatus))
                        {
                            QueryParams oParamsDB = new QueryParams();
                            oParamsDB.AddParamInt("Id", lCompanyTransferId);
                            oParamsDB.AddParamInt("JobStatus", (int)lJobStatus);
                            DataMethods2.glDBUpdatePQ(_oClientInfo, "tdDATEVAccountingTransfer", "JobStatus=@JobStatus", "Id=@Id", oParamsDB);

                            // For any result other than succeeded, the validation details are
                            // turned into text. The format is "Title: " followed by the detail
                            // line, then one line per affected element, as "key: value" or just
                            // the key when the value is empty.
                            if (lJobStatus != wfJobStatus.succeeded)
                            {
                                JToken jsonValidationDetails = oJson["validation_details"];
                                ValidationDetails oDetails = new ValidationDetails(jsonValidationDetails);
                                if (!string.IsNullOrEmpty(oDetails.Title))
                                {
                                    StringBuilder sb = new StringBuilder(oDetails.Title + ": ");
                                    if (!string.IsNullOrEmpty(oDetails.Detail)) sb.AppendLine(oDetails.Detail);
                                    if (oDetails.AffectedElements != null)
                                    {
                                        foreach(KeyValuePair<string, string> oItem in oDetails.AffectedElements)
                                        {
                                            if(!string.IsNullOrEmpty(oItem.Value))
                                            {
                                                sb.Append(oItem.Key);
                                                sb.Append(": ");
                                                sb.AppendLine(oItem.Value);
                                            }
                                            else
                                            {
                                                sb.AppendLine(oItem.Key);
                                            }
                                        }
                                    }
                                    
                                    // Uses the same parameter set, so @Id still points at the
                                    // transfer row. Nothing is written when the details have no
                                    // title.
                                    DataMethods2.gbUpdateMemoPQ(_oClientInfo, "tdDATEVAccountingTransfer", "StatusDesc", sb.ToString(), "Id=@Id", oParamsDB);
                                }
                            }
                            return true;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                sMessage = msGetErrorMessage(ex);
                _oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
            }

            return false;
        }

        /// <summary>
        /// Deletes the dxso job. Only a 204 reply returns true.
        /// </summary>
        public bool bDeleteDataTransferJob(string sId, string sJobId)
        {
            string sMessage = null;
            try
            {
                HttpWebRequest oRequest = mGetApiRequest(msGetApiUriString("dxso-jobs", "/clients/" + sId + "/dxso-jobs/" + sJobId, 2), "DELETE");

                int lStatusCode = 0;
                string sResult = msGetResponse(ref lStatusCode, ref sMessage, oRequest);

                if (lStatusCode == 204)
                {
                    return true;
                }
            }
            catch (Exception ex)
            {
                mAddErrorMessage(ex);
            }

            if (!string.IsNullOrEmpty(sMessage)) _oClientInfo.oErrors.bAdd(sMessage);
            return false;
        }

        /// <summary>
        /// Returns the job's protocol entries, or null. HTTP error text is not added to oErrors
        /// here; only exceptions are reported, through mAddErrorMessage.
        /// </summary>
        public List<ProtocolEntry> GetDataTransferProtocol(string sId, string sJobId)
        {
            string sMessage = null;

            try
            {
                HttpWebRequest oRequest = mGetApiRequest(msGetApiUriString("dxso-jobs", "/clients/" + sId + "/dxso-jobs/" + sJobId + "/protocol-entries", 2), "GET");

                int lStatusCode = 0;
                string sResult = msGetResponse(ref lStatusCode, ref sMessage, oRequest);

                if (lStatusCode == 200)
                {
                    JArray jArray = JArray.Parse(sResult);
                    if (jArray != null && jArray.Count > 0)
                    {
                        List<ProtocolEntry> items = new List<ProtocolEntry>();
                        foreach (JObject item in jArray.Children())
                        {
                            items.Add(new ProtocolEntry(_oClientInfo, item));
                        }
                        return items;
                    }
                }
            }
            catch (Exception ex)
            {
                mAddErrorMessage(ex);
            }

            return null;
        }

        /// <summary>
        /// Returns the name of the first document type whose category matches. If none matches, it
        /// returns the name of the first type in other_documents. It returns an empty string when
        /// neither exists or the types could not be loaded.
        /// </summary>
        public string gsGetClientDocumentType(string sId, wfDocumentCategory lCategory)
        {
            List<DocumentType> oTypes = GetClientDocumentTypes(sId);
            if (oTypes != null)
            {
                foreach (DocumentType item in oTypes)
                {
                    if (item.Category == lCategory) return item.Name;
                }

                if (lCategory != wfDocumentCategory.other_documents)
                {
                    foreach (DocumentType item in oTypes)
                    {
                        if (item.Category == wfDocumentCategory.other_documents) return item.Name;
                    }
                }
            }
            return string.Empty;
        }
        #endregion

        #region Helper

        /// <summary>
        /// Endgültige Zugriffadresse zusammenbauen.
        /// </summary>
        /// <param name="sApi"></param>
        /// <param name="sFilter"></param>
        /// <param name="lVersion"></param>
        /// <returns></returns>
        private string msGetApiUriString(string sApi, string sFilter, int lVersion)
        {
            return string.Format(_sResourceServer, sApi) + "v" + lVersion.ToString() + sFilter;
        }

        /// <summary>
        /// Generischer HttpWebRequest mit Access-Token wird erstellt.
        /// </summary>
        /// <param name="sUri"></param>
        /// <param name="sMethod"></param>
        private HttpWebRequest mGetApiRequest(string sUri, string sMethod)
        {
            // Uses whatever _access_token holds at that moment, so bGetToken should run first.
            // Callers may overwrite ContentType and Accept after this call. The Authorization
            // header is left out of the request log by msGetResponse.
            HttpWebRequest oRequest = (HttpWebRequest)System.Net.WebRequest.Create(sUri);
            oRequest.Method = sMethod;
            oRequest.ContentType = "application/json";
            oRequest.Accept = "application/json";
            oRequest.Headers.Add("Authorization", "Bearer " + _access_token);
            oRequest.Headers.Add("X-DATEV-Client-Id", _clientId);
            return oRequest;
        }

        /// <summary>
        /// Reads the token's kid header and loads the key set from the certs endpoint, falling back
        /// to the key set embedded below when that call returns nothing. It then looks for a key
        /// with the same kid and validates the issuer, the lifetime and the signature; the audience
        /// is not checked. It returns true only if validation does not throw. A missing kid or a
        /// failed check is caught and returns false.
        /// </summary>
        private bool mValidateToken(string authToken)
        {
            try
            {
                JwtSecurityTokenHandler tokenHandler = new JwtSecurityTokenHandler();
                if (tokenHandler.CanReadToken(authToken))
                {
                    JwtSecurityToken myToken = tokenHandler.ReadToken(authToken) as JwtSecurityToken;
                    // The header is a dictionary, so a token without a kid throws
                    // KeyNotFoundException here, and the catch turns that into false.
                    string kid = myToken.Header["kid"].ToString();

                    string sCerts = mGetCerts();
                    if(string.IsNullOrEmpty(sCerts))
                    {
                        sCerts = "{\"keys\":[{\"n\":\"8LoA7ygxBOGG2hMZnd4lfbJPg5mEQ6PIxvjmX6MnJIqBA6QmO4mnloFhHwoPwR9EZpZLHzHBR7R84Bmngr7Dz-ogVzTy9YVP2tMDDabFQzlvTCJKtNnihBVtwnySZneGd4LgJDr9sGhPwHeklS0wqUJMbSytDKdb0Ua1-QqhM8Lrem2ZaulaImQibDLSlDLLPebs2Y8sUmKDVJ4PfReW3pR0qwtl1E3IPr8yeCX3j5PUaop9SzcSQh32dDr_vq3M6wUdw-hr38zMUDdRYWMyXAWC_p3IrAgQKOxbiAoWPQofg3nIFkb4uKQZAQKpvZcLyWeCydqKB828eyxoLPFh5JJETlnwrdRW4RrgNetaR0RghgEUos-c6YOkSmANms_MLYb0YWU6DzkXxisLTT-gjpiuGi4pPyxkdiT1odG4PdXrzZJGD95BiE5CkaW14xEoVRm8Qen1eId83a__RvR4fc_0uGrmLCHLlCjc8WQcS6fAb0MMp2pLsXlvIxYrTU2d5IpCfp4sP5PegWPMIMonXV_4w2rOXC665vdgKrKpYzaFuQ86VAH5Y3pRXkqeB1qBHlzoDqYwD9fxaZTZvEcHTzvDU7XQX_AJXVujwyl6pKNaBlrZ1GFSWbAlNyDYtNyicKQSsiDkx4hlCDWjMKjbVL5kTJzslJxJFfAUxaNVU8U\",\"e\":\"AQAB\",\"kty\":\"RSA\",\"kid\":\"fQ-Uyjg7QvTpf_mn9yKXmeYPsPE\",\"x5t\":\"fQ-Uyjg7QvTpf_mn9yKXmeYPsPE\",\"use\":\"sig\"},{\"n\":\"zgTAcVoF3gmA8nNLApxPjwXkUYsMXkCr3zguEY_0GDFewTbqIENi5j3_Uwlr2niwi0AsfJo-NbWmQtzPTS6qvL_RLWKnlt2-NrEfTcEXiwFiDP2LKUYgs9Kf6p5pPt7IylFaCiNHH6Z2nnWA9_zQmz0KDXCT6uWURKiwF28NNcvRT0r9qtsjzGxjVBilZabhL6luNrPvXdTXYSak-_vWjwQbxqwd_4E2kTeX2CKryL3bpk9lSTY73yukOoNy9na0fdRuZ3czqCCoZkYfbr9xOWsWXVM9tSBAbuId-dYqEK5CfLiReoCiVtGabn6IJhgK_8lhGHOWHUjQUpuXFHvHfSIQXDuwgImAEc7dC4rmsU1gF3bAmxG7wUaMceTZchtErmQhcafEMwPCE1Y93LBA_J3K4b06lIuJTXKwkh21T6FjqVY4y-fxmokP9ZHLZCEoBOmXo9VzsXGHHVyGQ9yPL8Qa-t_s2o9fL8JnzDARU6NXxwjvzP3SAmbHrGyfXAay74PtlcaFJezB8QZfogEtCiBpjDRtvwBMnilwG6pY4askEFQsvo7onE3WxXweEuEKAZsAoqE1rrKkYWr86kp_1Y85PreYeZk-YdHl5ycXmg5mqRMO-9ZjZl7U5OE297rbdw2FwVYpx4DiL23X7-5YCAmJUEyypMmmEy_4nFBXLxc\",\"e\":\"AQAB\",\"kty\":\"RSA\",\"kid\":\"sgw\",\"x5t\":\"sgw\",\"use\":\"sig\"},{\"n\":\"stg6hKKBFlMSMwroPbKiRpmVym9RW1ypnsxg3Kc-E5UpvE8wzpvYu6tdwmkxrWz4m8ylPrZc7EblW05rwc07ZyHjusdUMdIHvaJyXwqeBVLeg-ZQGVN-T7ovSEtJDq5vwodRJgn9Ao7msgxT0XZPN3NQh413zS55chXsx2wvQhKaF0pCllS29xs2i-7UjCWUVWF3U1bCdk8I6504IGITFJM6Vpd1qvLoIVTskisRlM21InxxKtIQsyUWPnwF6qDLMPCIXk9UQJRjxa4QE9XoGa8I_XIsixzCaGZHjvkDw6xOGy2aksMttp16pXOQm2JOozDk9N6g03ksLwkU-Xgj2enBkc6BO2duSqx1t7PTsmvNAFdNhb8uWQV6sAp--U0EpVcM7wFL-CBqDCjoqld-pwuDcp-d62RZNpzw3g0u4w3I5nyq3j2UZWzBk6uyp18KT2VwR3v5Nv_vpX0mF-tsL1MgmdTW46C_xkHuWpcKqVJVJcGz9YbJmFUJwK0OS5kX_BPIcNsyH7gTFHFeenITArGnCLp5hoTtNZ_kW8mEb2ZIkjiNw24Okfi4UF9UQSCre_OSgoz6AFFf53NBj8-wDKN_80TzvT5DQ0zTBI7jWX8OkWFiGbXrJ9s6xQCZD4rV_8X04HgAs1zguvrGMqVyOschd_Ehhrsq2-iszY83Ncs\",\"e\":\"AQAB\",\"kty\":\"RSA\",\"kid\":\"msgw\",\"x5t\":\"msgw\",\"use\":\"sig\"}]}";
                    }

                    JsonWebKeySet jwks = new JsonWebKeySet(sCerts);
                    JsonWebKey oKey = null;
                    foreach (JsonWebKey item in jwks.Keys)
                    {
                        if(String.Equals(item.Kid, kid))
                        {
                            oKey = item;
                            break;
                        }
                    }
                    
                    if (oKey != null)
                    {
                        TokenValidationParameters parameters = new TokenValidationParameters()
                        {
                            ValidIssuer = "https://login.datev.de/openid",
                            IssuerSigningKey = oKey,
                            ValidateIssuer = true,
                            ValidateAudience = false,
                            ValidateLifetime = true,
                            ValidateIssuerSigningKey = true
                        };

                        System.Security.Principal.IPrincipal principal = tokenHandler.ValidateToken(authToken, parameters, out var token);

                        if (_logInfo) mAddLog(0, 0, "ValidateToken", "validated, kid=" + kid);

                        return true;
                    }
                }
            }
            catch (Exception ex)
            {
                if (_logInfo) mAddLog(0, 0, "ValidateToken", "error=" + ex.Message);
            }

            return false;
        }

        /// <summary>
        /// Converts to Base64url without padding. For example, 32 bytes give 44 Base64 characters
        /// ending in one '='. After the split, 43 characters remain, with '+' turned into '-' and
        /// '/' into '_'.
        /// </summary>
        private static string EncodeBase64URL(byte[] arg)
        {
            string sBase64 = Convert.ToBase64String(arg);
            sBase64 = sBase64.Split('=')[0]; // Remove any trailing '='s
            sBase64 = sBase64.Replace('+', '-'); // 62nd char of encoding
            sBase64 = sBase64.Replace('/', '_'); // 63rd char of encoding
            return sBase64;
        }

        /// <summary>
        /// PKCE S256 challenge: the Base64url of the SHA-256 of the verifier's UTF-8 bytes. The
        /// 32-byte hash always gives a 43-character string.
        /// </summary>
        public static string MakeCodeChallenge(string codeVerifier)
        {
            using (SHA256CryptoServiceProvider sha256 = new SHA256CryptoServiceProvider())
            {
                return EncodeBase64URL(sha256.ComputeHash(Encoding.UTF8.GetBytes(codeVerifier)));
            }
        }

        /// <summary>
        /// Creates numBytes random bytes from a cryptographic generator. The default 32 gives a
        /// 43-character verifier, which is within the 43 to 128 characters PKCE allows.
        /// </summary>
        public static string MakeCodeVerifier(int numBytes = 32)
        {
            using (RNGCryptoServiceProvider rng = new RNGCryptoServiceProvider())
            {
                var randomBytes = new byte[numBytes];
                rng.GetBytes(randomBytes);
                return EncodeBase64URL(randomBytes);
            }
        }

        /// <summary>
        /// Request ausführen, Fehler auswerten, sErrorMessage zurückgeben.
        /// </summary>
        /// <param name="lStatusCode"></param>
        /// <param name="sErrorMessage"></param>
        /// <param name="oRequest"></param>
        /// <returns>Response oder Leerstring</returns>
        private string msGetResponse(ref int lStatusCode, ref string sErrorMessage, HttpWebRequest oRequest)
        {
            // Sends the request and reads the body. With logging on, it first records the URI and
            // all headers except Authorization. GetResponse throws a WebException for error
            // statuses. In that case the status and the parsed error text come from ex.Response.
            // When there is no response at all, for example on a network failure, the status keeps
            // the caller's value and the exception message is used. It returns the body, or an
            // empty string on any WebException. Other exceptions reach the caller's catch.
            try
            {
                if (_logInfo)
                {
                    if (oRequest.RequestUri != null && oRequest.RequestUri.AbsoluteUri != null)
                    {
                        mAddLog(1, 0, "AbsoluteUri", oRequest.RequestUri.AbsoluteUri);

                        if (oRequest.Headers != null && oRequest.Headers.Count > 0)
                        {
                            StringBuilder sb = new StringBuilder();
                            foreach (string item in oRequest.Headers.AllKeys)
                            {
                                if (item != "Authorization") sb.Append(item + " = " + oRequest.Headers[item] + "; ");
                            }
                            mAddLog(1, 0, "Headers", sb.ToString());
                        }
                    }
                }

                using (HttpWebResponse oResponse = (HttpWebResponse)oRequest.GetResponse())
                {
                    lStatusCode = (int)oResponse.StatusCode;

                    using (StreamReader oStreamReader = new StreamReader(oResponse.GetResponseStream()))
                    {
                        string sResult = oStreamReader.ReadToEnd();

                        if (_logInfo)
                        {
                            if (!string.IsNullOrEmpty(sResult))
                            {
                                // A body containing "access_token" is logged as "<token
                                // response>", so tokens never reach tdDATEVTechnicalLog.
                                mAddLog(2, lStatusCode, "Message", sResult.Contains("\"access_token\"") ? "<token response>" : sResult);
                            }
                            else
                            {
                                if (oResponse.Headers != null && oResponse.Headers.Count > 0)
                                {
                                    mAddLog(2, lStatusCode, "Headers", oResponse.Headers.ToString());
                                }
                                else mAddLog(2, lStatusCode, null, null);
                            }
                        }

                        return sResult;
                    }
                }
            }
            catch (WebException ex)
            {
                if (ex.Response != null)
                {
                    using (HttpWebResponse oResponse = (HttpWebResponse)ex.Response)
                    {
                        lStatusCode = (int)oResponse.StatusCode;

                        using (var reader = new StreamReader(oResponse.GetResponseStream()))
                        {
                            var oErrorMessage = new ErrorMessage(lStatusCode, reader.ReadToEnd());
                            sErrorMessage = oErrorMessage.GetErrorMessage();
                        }
                    }
                }

                // Falls back to the exception message when the error body gave no usable text, so
                // callers always get a non-empty message on failure.
                if (string.IsNullOrEmpty(sErrorMessage)) sErrorMessage = ex.Message;

                if (_logInfo)
                {
                    mAddLog(2, lStatusCode, "Error", sErrorMessage);
                }
            }

            return string.Empty;
        }

        /// <summary>
        /// Works like msGetResponse but returns the response headers instead of the body, for
        /// replies such as 202 whose Location and Retry-After matter. It returns null on a
        /// WebException, so callers must check the status before reading the headers.
        /// </summary>
        private WebHeaderCollection mGetResponse(ref int lStatusCode, ref string sErrorMessage, HttpWebRequest oRequest)
        {
            try
            {
                if (_logInfo)
                {
                    if (oRequest.RequestUri != null && oRequest.RequestUri.AbsoluteUri != null)
                    {
                        mAddLog(1, 0, "AbsoluteUri", oRequest.RequestUri.AbsoluteUri);

                        if (oRequest.Headers != null && oRequest.Headers.Count > 0)
                        {
                            StringBuilder sb = new StringBuilder();
                            foreach (string item in oRequest.Headers.AllKeys)
                            {
                                if (item != "Authorization") sb.Append(item + " = " + oRequest.Headers[item] + "; ");
                            }
                            mAddLog(1, 0, "Headers", sb.ToString());
                        }
                    }
                }

                using (HttpWebResponse oResponse = (HttpWebResponse)oRequest.GetResponse())
                {
                    lStatusCode = (int)oResponse.StatusCode;

                    if (_logInfo)
                    {
                        if (oResponse.Headers != null && oResponse.Headers.Count > 0)
                        {
                            mAddLog(2, lStatusCode, "Headers", oResponse.Headers.ToString());
                        }
                        else mAddLog(2, lStatusCode, null, null);
                    }

                    return oResponse.Headers;
                }
            }
            catch (WebException ex)
            {
                if (ex.Response != null)
                {
                    using (HttpWebResponse oResponse = (HttpWebResponse)ex.Response)
                    {
                        lStatusCode = (int)oResponse.StatusCode;

                        using (var reader = new StreamReader(oResponse.GetResponseStream()))
                        {
                            var oErrorMessage = new ErrorMessage(lStatusCode, reader.ReadToEnd());
                            sErrorMessage = oErrorMessage.GetErrorMessage();
                        }
                    }
                }

                if (string.IsNullOrEmpty(sErrorMessage)) sErrorMessage = ex.Message;

                if (_logInfo) mAddLog(2, lStatusCode, "Error", sErrorMessage);
            }

            return null;
        }

        /// <summary>
        /// Writes one row to tdDATEVTechnicalLog with the current user, the division and the time.
        /// The shown calls pass lType 1 for request lines, 2 for response lines and 0 from
        /// mValidateToken. A failed insert goes to mAddErrorMessage, which does not call mAddLog
        /// again.
        /// </summary>
        private void mAddLog(int lType, int lStatusCode, string sDescription, string sMessage)
        {
            try
            {
                QueryParams oParamsDB = new QueryParams();
                oParamsDB.AddParamString("UserName", _oClientInfo.oClientProperties.sCurrentUser);
                oParamsDB.AddParamInt("DivisionNr", _oClientInfo.oClientProperties.lDivisionNr);
                oParamsDB.AddParamInt("Type", lType);
                oParamsDB.AddParamInt("StatusCode", lStatusCode);
                oParamsDB.AddParamString("Description", sDescription);
                oParamsDB.AddParamString("Message", sMessage);
                oParamsDB.AddParamDateTime("TransferDate", DateTime.Now);
                DataMethods2.glDBExecutePQ(_oClientInfo, "INSERT INTO tdDATEVTechnicalLog(Date,UserName,DivisionNr,Type,StatusCode,Description,Message) VALUES(@TransferDate,@UserName,@DivisionNr,@Type,@StatusCode,@Description,@Message)", oParamsDB);
            }
            catch (Exception ex)
            {
                mAddErrorMessage(ex);
            }
        }

        /// <summary>
        /// Wraps the exception message in a user-facing German text that asks the user to try again
        /// later.
        /// </summary>
        private string msGetErrorMessage(Exception ex)
        {
            return "Der Aufruf der Schnittstelle war fehlerhaft. Fehler: " + ex.Message + ". Bitte versuchen Sie es später erneut.";
        }

        /// <summary>
        /// Adds the short message to the errors shown to the user and writes the full exception,
        /// with its stack trace, to the system event log.
        /// </summary>
        private void mAddErrorMessage(Exception ex)
        {
            string sMessage = msGetErrorMessage(ex);
            _oClientInfo.oErrors.bAdd(sMessage);
            _oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
        }

        /// <summary>
        /// Builds an archive XML with a header for today and a single document. That document's
        /// extension holds one File entry named test.csv, and its guid is empty.
        /// </summary>
        private string mGetManagementDocument()
        {
            archive oArchive = new archive();
            oArchive.header = new header() { date = DateTime.Today, description = "Datev Schnittstelle dorrador" };
            oArchive.content = new document[1];

            File[] oFiles = new File[1];
            oFiles[0] = new File() { name = "test.csv" };

            document oDocument = new document();
            oDocument.extension = oFiles;
            oDocument.guid = "";
            oArchive.content[0] = oDocument;

            return oArchive.ToXmlString();
        }

        #endregion

        /// <summary>
        /// Builds the PDF for one item. lInvoiceLink 1 selects the generated order PDF, 2 selects
        /// the attached documents, and 3 selects both, with the attachments appended after the
        /// generated one. Returns null when nothing applies or the booking position does not exist.
        /// </summary>
        public static PDFDocument GetOrderPDF(ClientInfo oClientInfo, int lItemId, wfOrderType lItemType, int lInvoiceLink)
        {
            PDFDocument oDoc = null;

            string sForwarderDescription;
            bool bIsSalesOrder = false;
            int lOrderID = 0;
            switch (lItemType)
            {
                case wfOrderType.Sales:
                    bIsSalesOrder = true;
                    lOrderID = lItemId;
                    sForwarderDescription = "SalesOrders";
                    break;
                case wfOrderType.Purchase:
                    lOrderID = lItemId;
                    sForwarderDescription = "PurchaseOrders";
                    break;
                default:
                    // For a booking position, ReferenceEntityID 3000 points to a sales order and
                    // 4000 to a purchase order. Any other entity leaves lOrderID at 0, so only
                    // attachments can be produced.
                    Recordset rsInfos = DataMethods.grsGetDBRecordset(oClientInfo, "ReferenceEntityID, ReferenceRecordID", "tdBookingSessionPos", "PosID=" + lItemId.ToString(), "");
                    if (rsInfos.EOF) return null;
                    sForwarderDescription = "BookingSessionPos";
                    switch (rsInfos["ReferenceEntityID"].lValue)
                    {
                        case 3000:
                            bIsSalesOrder = true;
                            lOrderID = rsInfos["ReferenceRecordID"].lValue;
                            break;
                        case 4000:
                            lOrderID = rsInfos["ReferenceRecordID"].lValue;
                            break;
                        default:
                            break;
                    }
                    break;
            }

            // For example, a sales order with lInvoiceLink 3 gets its generated PDF here, and its
            // attachments are then appended below.
            if (lOrderID > 0 && (lInvoiceLink == 1 || lInvoiceLink == 3))
            {
                oDoc = ToolFunctions.goGetOrderPDF(oClientInfo, bIsSalesOrder, lOrderID, 0, 0);
            }

            if (lInvoiceLink == 2 || lInvoiceLink == 3)
            {
                // Attachments are documents of type 4 in the division's DATEVOnlineDocumentGroup,
                // linked to lItemId through a reference type for the entity name. For booking
                // positions this is the PosID, not the order id.
                QueryParams oParamsDB = new QueryParams();
                oParamsDB.AddParamString("EntityName", sForwarderDescription);
                oParamsDB.AddParamInt("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);
                oParamsDB.AddParamInt("ReferenceID", lItemId);

                FastRecordset oRs = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "DISTINCT d.DocumentID", "tdDocumentReferences dr " +
                    "INNER JOIN tsDocumentReferenceTypes drt ON dr.TypeID=drt.TypeID AND drt.EntityName=@EntityName " +
                    "INNER JOIN tdDocuments d ON dr.DocumentID=d.DocumentID AND d.DocumentType=4 " +
                    "INNER JOIN tdTransferAccountingSettings s ON d.DocumentGroup=s.SettingValue AND s.Setting='DATEVOnlineDocumentGroup' AND s.DivisionNr=@DivisionNr", 
                    "dr.ReferenceID=@ReferenceID", oParamsDB);
                if (!oRs.EOF)
                {
                    // When only attachments were requested, an empty document with standard page
                    // settings is created to receive them.
                    if(oDoc == null)
                    {
                        oDoc = new PDFDocument();
                        oDoc.SetPageSettingsStd(oClientInfo);
                    }

                    while (!oRs.EOF)
                    {
                        mAppendPDFDocument(oClientInfo, oRs[0].lValue, oDoc);
                        oRs.MoveNext();
                    }
                }
            }

            return oDoc;
        }

        // lOrderID -> tdSalesOrders.OrderID / tdPurchaseOrders.OrderID, tdBookingSessionPos.PosID
        // Fehler werden geloggt. oParams wird Info zurückgegeben.
        public bool bOrderTransfer(int lOrderID, wfOrderType lOrderType, DynamicObject oParams)
        {
            //Wird überhaupt eine Rechnung verlangt?
            int lInvoiceLink = Convert.ToInt32(oParams.get_lProp("InvoiceLink"));
            // InvoiceLink 0 means no invoice is requested, so nothing is transferred and no
            // transfer row is written.
            if (lInvoiceLink == 0) return false;

            int lStatusCode = 0;
            int lTranferId = 0;
            long lFileSize = 0;
            string sMessage = null;

            try
            {
                string sTableName = null;
                string sTableOrderDescription = null;
                string sReadOnlyDocIdFilter = null;
                DateTime dtTransferDate = DateTime.MinValue;
                string sDocumentFolder = string.Empty;
                string sDocumentGuid = null;
                switch (lOrderType)
                {
                    case wfOrderType.Sales:
                        sTableName = "tdSalesOrders";
                        sDocumentFolder = "ERP Verkaufsbelege";
                        break;
                    case wfOrderType.Purchase:
                        sTableName = "tdPurchaseOrders";
                        sDocumentFolder = "ERP Einkaufsbelege";
                        break;
                    case wfOrderType.SessionPos:
                        // A booking position must already carry a DATEVInvoice guid. Unlike
                        // orders, none is created here, so a position without one returns false.
                        Recordset oRsBSP = DataMethods.grsGetDBRecordset(_oClientInfo, "DATEVInvoice, ReferenceEntityID, ReferenceRecordID, DebitAccountType, DebitAccount, CreditAccountType, CreditAccount, DocumentNumber, BookingDate", "tdBookingSessionPos", "PosID=" + lOrderID.ToString(), "");
                        if (oRsBSP.EOF) return false;
                        sDocumentGuid = oRsBSP["DATEVInvoice"].sValue;
                        if (string.IsNullOrEmpty(sDocumentGuid)) return false;

                        sTableName = "tdBookingSessionPos";
                        // Oberverzeichnis: DATEVOnline » Importe » „FMS Buchungsbelege“
                        sDocumentFolder = "FMS Buchungsbelege";

                        sTableOrderDescription = "PosID";
                        sReadOnlyDocIdFilter = lOrderID.ToString();

                        // folder=Belegart|imports=MM-YYYY (imports=MM-YYYY ist bei normalen Belegen: Buchungsdatum. Bei Sachkonten Ausgangsrechnungen bzw. Eingangsrechnungen: MM-YYYY der Rechnung aus dem Rechnungsdatum.)
                        dtTransferDate = oRsBSP["BookingDate"].dtValue;

                        // Entities 3000 and 7300 go to the OutgoingInvoices folder, and 4000 and
                        // 7350 go to ReceivedInvoices. For any other entity, an account of type 2
                        // with a number above 0 on either side selects OutgoingInvoices, type 3
                        // selects ReceivedInvoices, and otherwise OtherDocuments is used. Because
                        // && binds tighter than ||, each side is tested as a pair of type and
                        // account.
                        switch (oRsBSP["ReferenceEntityID"].lValue)
                        {
                            case 3000:
                                sDocumentFolder = oParams.get_sProp("OutgoingInvoices");
                                break;
                            case 4000:
                                sDocumentFolder = oParams.get_sProp("ReceivedInvoices");
                                break;
                            case 7300: // Sachkonten
                                sDocumentFolder = oParams.get_sProp("OutgoingInvoices");
                                break;
                            case 7350: // Sachkonten
                                sDocumentFolder = oParams.get_sProp("ReceivedInvoices");
                                break;
                            default:
                                if (oRsBSP["DebitAccountType"].lValue == 2 && oRsBSP["DebitAccount"].lValue > 0 ||
                                    oRsBSP["CreditAccountType"].lValue == 2 && oRsBSP["CreditAccount"].lValue > 0)
                                {
                                    sDocumentFolder = oParams.get_sProp("OutgoingInvoices");
                                }
                                else if (oRsBSP["DebitAccountType"].lValue == 3 && oRsBSP["DebitAccount"].lValue > 0 ||
                                    oRsBSP["CreditAccountType"].lValue == 3 && oRsBSP["CreditAccount"].lValue > 0)
                                {
                                    // Immer als Eingangsrechnung ins Verzeichnis: „Eingangsrechnungen“ wenn das Konto Creditor/Debitor bzw. Kunde/Lieferant ausgefüllt ist!
                                    sDocumentFolder = oParams.get_sProp("ReceivedInvoices");
                                }
                                else
                                {
                                    sDocumentFolder = oParams.get_sProp("OtherDocuments");
                                }
                                break;
                        }
                        break;
                    default:
                        return false;
                }

                // An order without a DATEVInvoice guid gets a new one, saved before the upload.
                // Later transfers then PUT to the same document id. For orders, the folder is
                // always taken from the DocumentType parameter.
                if (lOrderType != wfOrderType.SessionPos)
                {
                    FastRecordset rsOrder = DataMethods.gfrsGetFastRecordset(_oClientInfo, "OrderNumber,BookingDate,DATEVInvoice", sTableName, "OrderID=" + lOrderID, "");
                    if (rsOrder.EOF) return false;

                    sTableOrderDescription = "OrderID";
                    sDocumentGuid = rsOrder[2].sValue;
                    if(string.IsNullOrEmpty(sDocumentGuid))
                    {
                        sDocumentGuid = Guid.NewGuid().ToString();
                        DataMethods2.glDBUpdate(_oClientInfo, sTableName, "DATEVInvoice=" + sDocumentGuid.gs2Sql(), "OrderID=" + lOrderID.ToString());
                    }
                    // The upload file name comes from the order number after replacing characters
                    // not allowed in file names. For booking positions it is the PosID.
                    sReadOnlyDocIdFilter = ToolFunctions.gsReplaceDocFileNameChars(_oClientInfo, rsOrder[0].sValue);
                    dtTransferDate = rsOrder[1].dtValue;
                    sDocumentFolder = oParams.get_sProp("DocumentType");
                }

                // The PDF is built before the transfer row is written, but a null PDF only throws
                // after the row exists, so the failure status below lands on that row.
                PDFDocument oDoc = GetOrderPDF(_oClientInfo, lOrderID, lOrderType, lInvoiceLink);

                string sClient = oParams.get_sProp("Client");

                QueryParams oParamsDB = new QueryParams();
                oParamsDB.AddParamString("ClientID", sClient);
                oParamsDB.AddParamInt("OrderID", lOrderID);
                oParamsDB.AddParamInt("OrderType", (int)lOrderType);
                oParamsDB.AddParamString("UserID", _oClientInfo.oClientProperties.sCurrentUser);
                oParamsDB.AddParamDateTime("TransferDate", DateTime.Now);

                // One tdDATEVOrderTransfer row exists per order id, order type and client. A
                // repeat transfer updates the user and time instead of inserting a new row.
                lTranferId = DataMethods.glGetDBValuePQ(_oClientInfo, "Id", "tdDATEVOrderTransfer", "OrderID=@OrderID AND OrderType=@OrderType AND ClientID=@ClientID", oParamsDB, 0);

                if (lTranferId == 0)
                {
                    lTranferId = RecordID.glGetNextRecordID(_oClientInfo, "tdDATEVOrderTransfer");
                    oParamsDB.AddParamInt("Id", lTranferId);
                    DataMethods2.glDBExecutePQ(_oClientInfo, "INSERT INTO tdDATEVOrderTransfer(Id,ClientID,UserID,OrderID,OrderType,TransferDate) " +
                        "VALUES(@Id,@ClientID,@UserID,@OrderID,@OrderType,@TransferDate)", oParamsDB);
                }
                else
                {
                    oParamsDB.AddParamInt("Id", lTranferId);
                    DataMethods2.glDBUpdatePQ(_oClientInfo, "tdDATEVOrderTransfer", "UserID=@UserID,TransferDate=@TransferDate", "Id=@Id", oParamsDB);
                }

                if (oDoc == null) throw (new Exception("Es gab ein Problem bei Pdf Erzeugung (1)."));

                byte[] oDocByteArray = oDoc.oPDFStream();
                if (oDocByteArray == null) throw (new Exception("Es gab ein Problem bei Pdf Erzeugung (2)."));

                // The register is the year and month of the booking date, formatted yyyy/MM. For
                // example, a booking in June is filed under its year followed by /06.
                var data = new Dictionary<string, object>()
                {
                    { "metadata", "{" + String.Format("\"category\":\"dorrador\",\"folder\":\"{0}\",\"register\":\"{1}\"", sDocumentFolder, dtTransferDate.ToString("yyyy/MM", DateTimeFormatInfo.InvariantInfo)) + "}" },
                    { "file", new FileParameter(oDocByteArray, sReadOnlyDocIdFilter + ".pdf", "application/pdf") }
                };


                // Set up the request properties.

                string boundary = "------------------------" + DateTime.Now.Ticks.ToString("x");

                byte[] formData = FormUpload.mGetMultipartFormData(data, boundary);

                // The size recorded is that of the uncompressed PDF, not the gzip body that is
                // sent.
                lFileSize = oDocByteArray.Length;
                oParamsDB.AddParamInt("FileSize", (int)lFileSize);

                HttpWebRequest oRequest = mGetApiRequest(msGetApiUriString("documents", "/clients/" + sClient + "/documents/" + sDocumentGuid, 2), "PUT");
                oRequest.PreAuthenticate = true;
                oRequest.ContentType = "multipart/form-data; boundary=" + boundary;
                oRequest.Headers.Add("Content-Encoding", "gzip");
                oRequest.AutomaticDecompression = DecompressionMethods.GZip;
                oRequest.KeepAlive = true;
                using (Stream stream = oRequest.GetRequestStream())
                {
                    using (GZipStream gzipStream = new GZipStream(stream, CompressionMode.Compress))
                    {
                        gzipStream.Write(formData, 0, formData.Length);
                    }
                }

                string sResult = msGetResponse(ref lStatusCode, ref sMessage, oRequest);
                DateTime dtDATEVTransferDate = DateTime.MinValue;
                oParamsDB.AddParamInt("Status", lStatusCode);

                // On 201, the first upload_date in the files array that parses as a date is stored
                // on both the source row and the transfer row. If there is none, DateTime.MinValue
                // is written.
                if (lStatusCode == 201)
                {
                    JObject jsonUpload = JObject.Parse(sResult);
                    JArray jArray = (JArray)jsonUpload["files"];
                    if (jArray != null && jArray.Count > 0)
                    {
                        foreach (JToken item in jArray.Children())
                        {
                            JToken jTokenUploadDate = item.SelectToken("upload_date");
                            if(jTokenUploadDate != null && jTokenUploadDate.Type == JTokenType.Date)
                            {
                                dtDATEVTransferDate = (DateTime)jTokenUploadDate;
                                break;
                            }
                        }
                    }
                    oParamsDB.AddParamDateTime("DATEVTransferDate", dtDATEVTransferDate);
                    DataMethods2.glDBUpdatePQ(_oClientInfo, sTableName, "DATEVTransferDate=@DATEVTransferDate", sTableOrderDescription + "=@OrderID", oParamsDB);
                    DataMethods2.glDBUpdatePQ(_oClientInfo, "tdDATEVOrderTransfer", "DATEVTransferDate=@DATEVTransferDate,Status=@Status,FileSize=@FileSize", "Id=@Id", oParamsDB);
                    
                    return true;
                }
            }
            catch (Exception ex)
            {
                // An exception is recorded with the GeneralError status and the wrapped message.
                // The row update below then stores it.
                lStatusCode = (int)SQLStatus.GeneralError;
                sMessage = msGetErrorMessage(ex);
                _oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
            }
            // This point is reached on any reply other than 201 and after exceptions; the early
            // returns above skip it. The message is handed back through ErrText, and the transfer
            // row gets the status, the size and the message cut to 255 characters.
            oParams.set_Prop("ErrText", sMessage);
            DataMethods2.glDBUpdate(_oClientInfo, "tdDATEVOrderTransfer", "Status=" + lStatusCode.ToString()
                + ",FileSize=" + lFileSize.ToString()
                + ",StatusDesc=" + sMessage.gs2Sql(255), "Id=" + lTranferId);
            return false;
        }

        /// <summary>
        /// Each attachment is read into its own PDF and appended only if bRead succeeds. Exceptions
        /// are logged, so one unreadable attachment does not stop the others.
        /// </summary>
        private static void mAppendPDFDocument(ClientInfo oClientInfo, int lDocumentID, PDFDocument oDoc)
        {
            try
            {
                PDFDocument oDocBill = new PDFDocument();
                oDocBill.SetPageSettingsStd(oClientInfo);
                if (oDocBill.bRead(dorrador.Sys.Document.DocumentTools.galGetDocumentBinaryData(oClientInfo, lDocumentID)))
                {
                    oDoc.Append(oDocBill);
                }
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex.ToString());
            }
        }

        /// <summary>
        /// Uploads a stored transfer file as an EXTF import for the client. The transfer row is
        /// written before the size checks, so a rejected file still leaves a row with its error
        /// text. On a 202 reply, the job is polled once in the background and true is returned
        /// before the outcome is known. Any other outcome marks the row as failed and returns
        /// false.
        /// </summary>
        internal bool mbEXTFImport(string sId, int lFileID)
        {
            int lTranferId = 0;
            string sMessage = null;

            try
            {
                //Minimalgröße 100 Byte
                Recordset oRsFile = DataMethods.grsGetDBRecordset(_oClientInfo, "[FileName],FileContent", "tdTransferAccountingFiles", "FileID=" + lFileID.ToString(), "");
                if (!oRsFile.EOF)
                {
                    // The UTF-8 byte order mark is prepended and becomes three bytes. For example,
                    // 97 ASCII characters of content give 100 bytes, which passes the minimum size
                    // check.
                    byte[] seedBytes = UTF8Encoding.UTF8.GetBytes("\ufeff" + oRsFile["FileContent"].sValue);
                    int lFileSize = seedBytes.Length;

                    QueryParams oParamsDB = new QueryParams("Id", lTranferId);
                    oParamsDB.AddParamInt("FileID", lFileID);
                    oParamsDB.AddParamString("ClientID", sId);
                    lTranferId = DataMethods.glGetDBValuePQ(_oClientInfo, "Id", "tdDATEVAccountingTransfer", "FileID=@FileID AND ClientID=@ClientID", oParamsDB, 0);
                    oParamsDB.AddParamString("UserID", _oClientInfo.oClientProperties.sCurrentUser);
                    oParamsDB.AddParamDateTime("TransferDate", DateTime.Now);

                    if (lTranferId == 0)
                    {
                        lTranferId = RecordID.glGetNextRecordID(_oClientInfo, "tdDATEVAccountingTransfer");
                        oParamsDB.AddParamInt("Id", lTranferId);
                        oParamsDB.AddParamInt("FileSize", lFileSize);
                        DataMethods2.glDBExecutePQ(_oClientInfo, "INSERT INTO tdDATEVAccountingTransfer(Id,ClientID,UserID,FileID,FileSize,TransferDate) " +
                            "VALUES(@Id,@ClientID,@UserID,@FileID,@FileSize,@TransferDate)", oParamsDB);
                    }
                    else
                    {
                        oParamsDB.AddParamInt("Id", lTranferId);
                        // A repeat import clears the old StatusDesc, so errors from an earlier
                        // attempt do not remain on the row.
                        DataMethods2.glDBUpdatePQ(_oClientInfo, "tdDATEVAccountingTransfer", "UserID=@UserID,TransferDate=@TransferDate,StatusDesc=NULL", "Id=@Id", oParamsDB);
                    }

                    // Prüfung der Dateigröße nach DATEV-Richtline:
                    // Die jeweilige Datei darf die Gesamtdateigröße von 20MB nicht überschreiten!
                    if (lFileSize > 20971520)
                    {
                        sMessage = Dictionary.gsTranslate(_oClientInfo, "Die ausgewählte Datei hat die zulässige Größe von 20MB überschritten!");
                    }
                    else if(lFileSize < 100)
                    {
                        sMessage = Dictionary.gsTranslate(_oClientInfo, "Die Datei enthält keinen Inhalt.");
                    }

                    if (string.IsNullOrEmpty(sMessage))
                    {
                        string sFileName = oRsFile["FileName"].sValue;
                        // The file id is added to the base name. For example, "buchungen.csv" with
                        // FileID 42 becomes "buchungen_42.csv".
                        sFileName = Path.ChangeExtension(Path.GetFileNameWithoutExtension(sFileName) + "_" + lFileID.ToString(), Path.GetExtension(sFileName));

                        HttpWebRequest oRequest = mGetApiRequest(msGetApiUriString("extf-files", "/clients/" + sId + "/extf-files/import", 3), "POST");
                        oRequest.PreAuthenticate = true;
                        oRequest.ContentType = "application/octet-stream; charset=utf-8";
                        oRequest.Accept = "application/json; charset=utf-8";
                        oRequest.Headers.Add("Filename", sFileName);
                        oRequest.KeepAlive = true;
                        // This header carries the transfer row's Id. mbGetJobState reads it back
                        // as reference_id to find the row to update.
                        oRequest.Headers.Add("Reference-Id", lTranferId.ToString());
                        oRequest.Headers.Add("Content-Encoding", "gzip");
                        oRequest.AutomaticDecompression = DecompressionMethods.GZip;
                        
                        using (Stream stream = oRequest.GetRequestStream())
                        {
                            using (GZipStream gzipStream = new GZipStream(stream, CompressionMode.Compress))
                            {
                                gzipStream.Write(seedBytes, 0, seedBytes.Length);
                            }
                        }

                        int lStatusCode = 0;
                        // A 202 reply carries its results in headers, so the header variant of the
                        // request helper is used.
                        WebHeaderCollection headers = mGetResponse(ref lStatusCode, ref sMessage, oRequest);

                        if (lStatusCode == 202)
                        {
                            string sLocation = headers.Get("Location");
                            
                            int lRetryAfter;
                            Int32.TryParse(headers.Get("Retry-After"), out lRetryAfter);
                            // A missing or non-numeric Retry-After parses to 0 and becomes 1
                            // second. A value of 5 gives a wait of 6 seconds.
                            lRetryAfter++;
                            // Wichtiger DATEV-Hinweis: Das Abfragen auf eine erfolgreiche oder nicht erfolgreiche Verarbeitung erfolgt innerhalb eines Intervalles von mindestens X Sekunden.
                            ThreadPool.QueueUserWorkItem(_GetJobState, new object[] { sLocation, lRetryAfter });

                            // The job id is the text after the last slash of Location, stored in
                            // at most 36 characters. If there is no slash after the first
                            // character, nothing is stored, but the method still returns true.
                            int lNextPos = sLocation.LastIndexOf("/");
                            if (lNextPos > 0)
                            {
                                string sAuthToken = sLocation.Substring(lNextPos + 1);
                                DataMethods2.glDBUpdate(_oClientInfo, "tdDATEVAccountingTransfer", "DATEVJobId=" + sAuthToken.gs2Sql(36), "Id=" + lTranferId.ToString());
                                // @TransferDate is the time of this import, so the file row shows
                                // when it was last sent.
                                DataMethods2.glDBUpdatePQ(_oClientInfo, "tdTransferAccountingFiles", "DATEVTransferDate=@TransferDate", "FileID=@FileID", oParamsDB);
                            }

                            return true;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                sMessage = msGetErrorMessage(ex);
                _oClientInfo.LogSysEvent(ex.ToString(), wfEnumEventLogEntryTypes.Error);
            }

            // This handles size errors, failed requests and exceptions. It only writes when a
            // transfer row exists, storing the message and setting JobStatus to failed.
            if (!string.IsNullOrEmpty(sMessage))
            {
                if (lTranferId != 0)
                {
                    DataMethods2.gbUpdateMemo(_oClientInfo, "tdDATEVAccountingTransfer", "StatusDesc",
                        sMessage.gs2Sql(255), "Id=" + lTranferId.ToString());
                    DataMethods2.glDBUpdate(_oClientInfo, "tdDATEVAccountingTransfer", "JobStatus=" + ((int)wfJobStatus.failed).ToString(), "Id=" + lTranferId.ToString());
                }
            }

            return false;
        }
    }
}
