/*
 * Client for a banking web API that exchanges XML. The instance first derives the API version and
 * base URL from user preferences. GetToken then must succeed before the other calls, because every
 * API request sends the stored token as a Bearer header. The calls list CAMT statement files,
 * download them, acknowledge them, and post SEPA payment orders. Paths and element names differ
 * between version 0 and version 4. HTTP status is returned through ref parameters, and error texts
 * are added to the client's error list rather than thrown.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Xml;


using DynamicObject = dorrador.Sys.Tools.DynamicObject;

namespace dorrador.BusinessTasks.Accounting.Konfipay {
    public class KonfipayWebService {

        /// <summary>
        /// Replaced in mInit by the configured or default base URL with the version segment
        /// appended.
        /// </summary>
        private string msPage="https://portal.konfipay.de/api/";

        private string msVersion;
        /// <summary>
        /// 0 selects the older path and element names. 4 selects the newer ones, and the code
        /// checks either == 0 or &gt; 0.
        /// </summary>
        private int mlVersion;
        

        private const string msPageG="https://portal.konfipay.de/api/";
        private const string msPageS="https://portal.konfipay.ch/api/";

        private Sys.Data.ClientInfo moClientInfo;
        private Credentials moCredentials;
        private string msToken;
        private string msSessionAuth;


        private void mInit(Sys.Data.ClientInfo oClientInfo) {
            moClientInfo = oClientInfo;

            
            // Only a stored value of 4 selects the new API. Any other value falls back to version
            // 0, which uses version string 2.6.
            int lVersion = Sys.Main.User.glGetUserPreference(oClientInfo, "BaseKonfipay_version", false, false, 0);
            if (lVersion==4) { //temporäre Lösung für neue Webapi
                mlVersion=4;
                msVersion="4";
                // Sets the protocol for the whole process, so it also affects other connections
                // made later.
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12;
            } else {
                mlVersion=0;
                msVersion="2.6";
            }
            
            // A configured URL wins. Otherwise instance preference 1 picks the second host and any
            // other value picks the first.
            msPage = Sys.Main.User.gsGetUserPreference(oClientInfo, "BaseKonfipay_URL", false, false, ""); 

            if (string.IsNullOrEmpty(msPage)) { //default
                if (Sys.Main.User.glGetUserPreference(oClientInfo, "BaseKonfipay_Instance", false, false, 0) == 1) {
                    msPage = msPageS;
                } else {
                    msPage = msPageG;
                }
            }
            // For example, the default host with version 0 ends in "api/v2.6/". All request paths
            // below are appended to this value.
            msPage = msPage + "v"+msVersion+"/";
        }


        /// <summary>Neue Verbindung mit bestimmtem Konfipayaccount erstellen</summary>
        /// <param name="oCredentials">Konfipay Zugangsdaten (Key, Login, ...) eine Instanz pro Verbindung</param>
        public KonfipayWebService(Sys.Data.ClientInfo oClientInfo, Credentials oCredentials) {
            mInit(oClientInfo);
			moCredentials = oCredentials;
        }
        /// <summary>Neue Verbindung mit Standardzugang erstellen</summary>
        /// <param name="sId">Kundenschlüssel / Kunden ID</param>
        /// <param name="sEMail">Username / Login</param>
        /// <param name="sPwd">Password</param>
        public KonfipayWebService(Sys.Data.ClientInfo oClientInfo, string sId, string sEMail, string sPwd) {
            mInit(oClientInfo);
			moCredentials = new Credentials() { UUID = sId, Username = sEMail, Password = sPwd  };
        }
        /// <summary>Neue Verbindung erstellen über API-Key</summary>
        /// <param name="sApiKey">API-Key</param>
        public KonfipayWebService(Sys.Data.ClientInfo oClientInfo, string sApiKey) {
            mInit(oClientInfo);
			moCredentials = new Credentials( oClientInfo, sApiKey);
        }



        #region Help Methods

        /// <summary>
        /// Overload for callers that do not need the response headers.
        /// </summary>
        private Sys.Xml.XmlDocument? mGetXmlResponse(ref int lStatusCode, HttpWebRequest oRequest) {
            WebHeaderCollection? WebResponseHeaders = null;
            return mGetXmlResponse(ref lStatusCode, oRequest, ref WebResponseHeaders);
        }
        /// <summary>
        /// Returns a document for any successful response. An empty body gives an empty document,
        /// and invalid XML still returns the document after adding an error. Null is returned only
        /// when the request itself fails. In that case the server's status code, when available, is
        /// written to lStatusCode.
        /// </summary>
        private Sys.Xml.XmlDocument? mGetXmlResponse(ref int lStatusCode, HttpWebRequest oRequest, ref WebHeaderCollection? oHeaders) {
            try {
                using (HttpWebResponse oResponse = (HttpWebResponse)oRequest.GetResponse()) {
                    lStatusCode = (int)oResponse.StatusCode;
                    oHeaders = oResponse.Headers;
                    using (StreamReader reader = new StreamReader(oResponse.GetResponseStream())) {
                        Sys.Xml.XmlDocument oDoc = new Sys.Xml.XmlDocument();
                        string sText = reader.ReadToEnd();
                        if (!string.IsNullOrEmpty(sText)) {
                            if (oDoc.loadXML(sText) == false) {
                                moClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(moClientInfo, "Fehler: ungültiges XML!"));
                            }
                        }
                        return oDoc;
                    }
                }
            } catch (WebException oEx) {
                moClientInfo.oErrors.bAdd(oEx.Message);
                if (oEx.Response != null) {
                    using (HttpWebResponse? errorResponse = (HttpWebResponse)oEx.Response) {
                        lStatusCode = (int)errorResponse.StatusCode;
                        moClientInfo.oErrors.bAdd(mGetErrorMessage(errorResponse));
                    }
                }
            } catch (Exception oEx) {
                moClientInfo.oErrors.bAdd(oEx.Message);
            }
            return null;
        }

        /// <summary>
        /// Collects ErrorMessage and ErrorDetails of each error item, using the XPath for the
        /// current version. The counter caps how many items are included before adding "...". A
        /// body that is empty or not XML yields an empty string.
        /// </summary>
        private string mGetErrorMessage(HttpWebResponse errorResponse) {
            using (StreamReader reader = new StreamReader(errorResponse.GetResponseStream())) {
                string errorText = reader.ReadToEnd();
                Sys.Xml.XmlDocument? oErrorDoc = new Sys.Xml.XmlDocument();
                if (!string.IsNullOrEmpty(errorText)) {
                    if (oErrorDoc.loadXML(errorText) == true) {
                        Sys.Xml.XmlNodeList oNodes=null;
                        if (mlVersion==0) oNodes = oErrorDoc.selectNodes("//ErrorResponseItems//ErrorResponseItem");
                        else oNodes = oErrorDoc.selectNodes("//ErrorItems//ErrorItem");
                        if (oNodes != null) {
                            var sb = new System.Text.StringBuilder();
                            int i=0;
                            foreach (Sys.Xml.XmlNode oDetailNode in oNodes) {
                                i++;
                                sb.AppendLine(Sys.Xml.XmlFunctions.gsGetXMLSubNodeText(oDetailNode, "ErrorMessage", ""));
                                sb.AppendLine(Sys.Xml.XmlFunctions.gsGetXMLSubNodeText(oDetailNode, "ErrorDetails", ""));
                                if (i>3) { //max 3 messages
                                    sb.AppendLine("...");
                                    break;
                                }
                            }
                            return sb.ToString();
                        }
                    }
                }
            }
            return string.Empty;
        }
        #endregion Help Methods

        /// <summary>
        /// Posts the version-specific credential XML. On a 200 it keeps the Set-Cookie header as
        /// the session value. The response body itself is not used.
        /// </summary>
        void mLogin(ref int lStatusCode) {
            string sPath = msPage + "Auth/Login";
            try {
                
                Uri address = new Uri(sPath.Trim());
                HttpWebRequest webRequest = (HttpWebRequest)WebRequest.Create(address);
                webRequest.Method = "POST";
                webRequest.ContentType = "text/xml";
                webRequest.Accept = "text/xml";
                string sBody = moCredentials.ToString(mlVersion);
                // The length is computed from the UTF-8 byte count. StreamWriter on a stream
                // writes UTF-8 without a byte order mark, so the bytes written match this length.
                webRequest.ContentLength = System.Text.Encoding.UTF8.GetByteCount(sBody);
                using (StreamWriter streamWriter = new StreamWriter(webRequest.GetRequestStream())) {
                    streamWriter.Write(sBody);
                }

                WebHeaderCollection? WebResponseHeaders = null;

                mGetXmlResponse(ref lStatusCode, webRequest, ref WebResponseHeaders);

                if (lStatusCode == 200) {
                    msSessionAuth = WebResponseHeaders?.Get("Set-Cookie");
                }

            } catch (Exception oEx) {
                moClientInfo.oErrors.bAdd(oEx.Message);
            }

        }
        /// <summary>
        /// Every request built here carries the current token. Calling it before GetToken has
        /// stored a token sends "Bearer " with no value.
        /// </summary>
        private HttpWebRequest mGetApiRequest(string sUri, string sMethod) {
            HttpWebRequest oRequest = (HttpWebRequest)WebRequest.Create(sUri.TrimEnd());
            oRequest.Method = sMethod;
            oRequest.ContentType = "text/xml";
            oRequest.Accept = "text/xml";
            oRequest.PreAuthenticate = true;
            oRequest.Headers.Add("Authorization", "Bearer " + msToken);

            return oRequest;
        }

        /// <summary>
        /// Must run before the document and payment calls. The token element is "access_token" in
        /// version 0 and "AccessToken" otherwise. If it is missing, the previous token, or none, is
        /// kept.
        /// </summary>
        public void GetToken(ref int lStatusCode) {
            string sPath;
            if (mlVersion==0) {
                sPath = msPage + "Login/Token";
            } else {
                sPath = msPage + "Auth/Login/Token";
            }

            try {
                
                Uri address = new Uri(sPath.Trim());
                HttpWebRequest webRequest = (HttpWebRequest)WebRequest.Create(address);
                webRequest.Method = "POST";
                webRequest.ContentType = "text/xml";
                webRequest.Accept = "text/xml";
                string sBody = moCredentials.ToString(mlVersion);
				webRequest.ContentLength = System.Text.Encoding.UTF8.GetByteCount(sBody);
                using (StreamWriter streamWriter = new StreamWriter(webRequest.GetRequestStream())) {
                    streamWriter.Write(sBody);
                }
                
                Sys.Xml.XmlDocument? oDoc = mGetXmlResponse(ref lStatusCode, webRequest);

                if (oDoc != null && (oDoc.documentElement != null)) {
                    Sys.Xml.XmlNode? oTokenNode;
                    if (mlVersion==0) oTokenNode = oDoc.documentElement.selectSingleNode("access_token");
                    else oTokenNode = oDoc.documentElement.selectSingleNode("AccessToken");
					if (oTokenNode != null) {
						msToken = oTokenNode.text;
					}
                } // Fehlermeldung ist bereits im Request erhalten, keine im XML enthalten!

            } catch (Exception oEx) {
                moClientInfo.oErrors.bAdd(oEx.Message);
            }

        }

        /// <summary>
        /// The format defaults to "53" when the "Format" property is empty. The IBAN filter is
        /// added only when given. Version 0 uses capitalised query names and another path. Each
        /// matched node becomes a CamtFile built with the same version. Null means the request
        /// failed.
        /// </summary>
        public List<CamtFile>? GetCamtFiles(ref int lStatusCode, DynamicObject oParams) {
            string sPath;
            string sIBAN = oParams.get_sProp("IBAN", "");
            string sFormat = oParams.get_sProp("Format", "");
            
            if (mlVersion>0) {
                sPath = msPage + "Document/Camt"; ;
                if (sFormat != "") {
                    sPath += "?format=" + sFormat;
                } else {
                    sPath += "?format=53";
                }
                if (sIBAN != "") {
                    sPath += "&iban=" + sIBAN;
                }
            } else {
                sPath = msPage + "Camt";
                if (sFormat != "") {
                    sPath +=  "?Format=" + sFormat;
                } else {
                    sPath +=  "?Format=53";
                }
                if (sIBAN != "") {
                    sPath += "&IBAN=" + sIBAN;
                }
            }

            try {
                HttpWebRequest oRequest = mGetApiRequest(sPath, "GET");

                Sys.Xml.XmlDocument? oDoc = mGetXmlResponse(ref lStatusCode, oRequest);
                if (oDoc != null) {
                    string sXPath;
                    if (mlVersion>0) {
                        sXPath="//DocumentItems//DocumentItem";
                    } else {
                        sXPath="//CamtIndex//File";
                    }
                    Sys.Xml.XmlNodeList? oNodes = oDoc.selectNodes(sXPath);

                    if (oNodes != null) {
                        List<CamtFile> oList = new List<CamtFile>();
                        foreach (Sys.Xml.XmlNode oFile in oNodes) {
                            oList.Add(new CamtFile(oFile, mlVersion));
                        }
                        return oList;
                    } else {
                        //Fehlermeldung ist bereits im Request enthalten
                    }
                } else {
                    //Fehlermeldung ist bereits im Request erhalten, keine im XML enthalten!
                }

            } catch (Exception oEx) {
                moClientInfo.oErrors.bAdd(oEx.Message);
            }

            return null;
        }

        /// <summary>
        /// Returns the raw response text rather than parsed XML. On failure it returns null, with
        /// the status and error text recorded as in mGetXmlResponse.
        /// </summary>
        public string? GetCamtAcknowledgment(ref int lStatusCode, string sCid) {
            string sPath;
            if (mlVersion==0) sPath = msPage + "Camt/Acknowledge/" + sCid; 
            else  sPath = msPage + "Document/Camt/" + sCid +"/Acknowledge?"; 

            try {
                HttpWebRequest oRequest = mGetApiRequest(sPath, "GET");
                using (HttpWebResponse oResponse = (HttpWebResponse)oRequest.GetResponse()) {
                    lStatusCode = (int)oResponse.StatusCode;
                    using (StreamReader reader = new StreamReader(oResponse.GetResponseStream())) {
                        return reader.ReadToEnd();
                    }
                }

            } catch (WebException oEx) {
                moClientInfo.oErrors.bAdd(oEx.Message);
                if (oEx.Response != null) {
                    using (HttpWebResponse? errorResponse = (HttpWebResponse)oEx.Response) {
                        lStatusCode = (int)errorResponse.StatusCode;
                        moClientInfo.oErrors.bAdd(mGetErrorMessage(errorResponse));
                    }
                }
            } catch (Exception oEx) {
                moClientInfo.oErrors.bAdd(oEx.Message);
            }
            return null;
        }

        /// <summary>
        /// sCid is the identifier from a CamtFile. The result is the statement document itself, or
        /// null if the request fails.
        /// </summary>
        public Sys.Xml.XmlDocument? GetCamtXml(ref int lStatusCode, string sCid) {
            string sPath;
            if (mlVersion==0) sPath = msPage + "Camt/" + sCid + "?";
            else sPath = msPage + "Document/Camt/" + sCid + "?";
            try {
                HttpWebRequest oRequest = mGetApiRequest(sPath, "GET");
                return mGetXmlResponse(ref lStatusCode, oRequest);

            } catch (Exception oEx) {
                moClientInfo.oErrors.bAdd(oEx.Message);
            }
            
            return null;
        }

        /// <param name="sXml">Anfrage im SEPA Pain.001.001.03 XML</param>
        public Sys.Xml.XmlDocument? Payment(ref int lStatusCode, string sXml) {
            string sPath;
            if (mlVersion==0) sPath = msPage + "Payment";
            else sPath = msPage + "Payment/Sepa/Pain";

            try {
                HttpWebRequest oRequest = mGetApiRequest(sPath, "POST");
                byte[] bytes = System.Text.Encoding.UTF8.GetBytes(sXml);
                oRequest.ContentLength = bytes.Length;
                
                using (StreamWriter streamWriter = new StreamWriter(oRequest.GetRequestStream())) {
                    streamWriter.Write(sXml);
                }

                return mGetXmlResponse(ref lStatusCode, oRequest);

            } catch (Exception oEx) {
                moClientInfo.oErrors.bAdd(oEx.Message);
            }
            
            return null;
        }

        /// <returns>Gibt den zu einem Statuscode gehörenden Statustext als in der Onlinedokumentation auf konfipay.de in Klartext zurück.
        /// <see href="https://portal.konfipay.de/docs/webservice/1/restapi/ResourceGroup.html#overview_status-codes">Statuscodes</see>
        /// </returns>
        public static string GetStatusDesc(int lStatusCode) {
            switch (lStatusCode) {
            case 200:
                return "OK";
            case 201:
                return "Created";
            case 204:
                return "No Content";
            case 400:
                return "Bad Request";
            case 401:
                return "Unauthorized";
            case 403:
                return "Forbidden";
            case 404:
                return "Not Found";
            case 405:
                return "Method Not Allowed";
            case 406:
                return "Not Acceptable";
            case 422:
                return "Unprocessable Entity";
            case 429:
                return "Rate Limit Reached";
            case 500:
                return "Internal Server Error";
            case 503:
                return "Service Unavailable";
            }
            return "Unknown Error";
        }
    }
}
