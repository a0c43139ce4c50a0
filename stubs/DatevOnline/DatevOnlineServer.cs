// Stands for the DATEV online API (the endpoints 106 DatevService calls on its booking-data transfer
// path): the token endpoint of api.datev.de, accounting-clients (clients) and accounting-dxso-jobs
// (create a job, upload files, finalize, status), accounting-documents (an order's PDF put under its
// document id). An HttpListener on 127.0.0.1 answering from an
// in-memory store; the client is pointed at it by the general property DATEVOnline_URL = BaseUrl.
// The clients (Mandanten) of the consultant's account are its own small table; a job or document
// of a client it does not hold is refused (404).
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Newtonsoft.Json.Linq;

namespace DatevOnlineServer
{
    public sealed class DatevOnlineServer : IDisposable
    {
        public sealed class Job
        {
            public string ClientId, ImportType, AccountingMonth;
            public bool Ready;
            /// <summary>Uploaded files: name -> content (Latin-1, byte for byte).</summary>
            public readonly Dictionary<string, string> Files = new Dictionary<string, string>();
        }

        readonly HttpListener moListener = new HttpListener();
        // The clients it holds (id, consultant number, client number, name).
        public readonly List<JObject> Clients = new List<JObject>
        {
            new JObject { ["id"] = "455148-1", ["consultant_number"] = 455148, ["client_number"] = 1, ["name"] = "Muster GmbH" },
            new JObject { ["id"] = "455148-2", ["consultant_number"] = 455148, ["client_number"] = 2, ["name"] = "Beispiel KG" },
        };
        public readonly Dictionary<string, Job> Jobs = new Dictionary<string, Job>();
        /// <summary>Documents put: "client/document id" -> metadata, file name and content (Latin-1).</summary>
        public readonly Dictionary<string, Tuple<string, string, string>> Documents = new Dictionary<string, Tuple<string, string, string>>();
        public string ClientCredentials = "app:secret", Code = "code-1", AccessToken = "at-1", RefreshToken = "rt-1";
        public string BaseUrl { get; }

        public DatevOnlineServer()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int lPort = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            BaseUrl = "http://127.0.0.1:" + lPort + "/";
            moListener.Prefixes.Add(BaseUrl);
            moListener.Start();
            moListener.BeginGetContext(OnContext, null);
        }

        void OnContext(IAsyncResult ar)
        {
            HttpListenerContext ctx;
            try { ctx = moListener.EndGetContext(ar); } catch { return; }
            moListener.BeginGetContext(OnContext, null);
            Stream oIn = ctx.Request.InputStream;
            if (ctx.Request.Headers["Content-Encoding"] == "gzip") oIn = new GZipStream(oIn, CompressionMode.Decompress);
            string sBody = new StreamReader(oIn, Encoding.GetEncoding(28591)).ReadToEnd();
            int lStatus = 200;
            string sAnswer;
            lock (this) sAnswer = Answer(ctx.Request, sBody, ref lStatus);
            var aBytes = Encoding.UTF8.GetBytes(sAnswer);
            ctx.Response.StatusCode = lStatus;
            ctx.Response.ContentType = "application/json; charset=utf-8";
            ctx.Response.OutputStream.Write(aBytes, 0, aBytes.Length);
            ctx.Response.Close();
        }

        string Answer(HttpListenerRequest oRequest, string sBody, ref int lStatus)
        {
            string sMethod = oRequest.HttpMethod, sPath = Uri.UnescapeDataString(oRequest.Url.AbsolutePath);
            if (sPath == "/token")
            {
                var oForm = System.Web.HttpUtility.ParseQueryString(sBody);
                bool bOk = oRequest.Headers["Authorization"] == "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(ClientCredentials))
                    && (oForm["grant_type"] == "authorization_code" && oForm["code"] == Code || oForm["grant_type"] == "refresh_token" && oForm["refresh_token"] == RefreshToken);
                if (!bOk) { lStatus = 400; return "{\"error\":\"invalid_grant\",\"error_description\":\"The code or token is not valid.\"}"; }
                // The id_token here is the fixed plain string id-1. OpenID Connect issues a signed
                // JWT as id_token instead.
                return new JObject { ["access_token"] = AccessToken, ["refresh_token"] = RefreshToken, ["id_token"] = "id-1", ["token_type"] = "Bearer",
                    ["expires_in"] = 900, ["refresh_token_expires_in"] = 11 * 3600 }.ToString();
            }
            // Any request carrying Bearer AccessToken passes, however long ago the token was
            // handed out. The expires_in of 900 is reported but never enforced, whereas an OAuth
            // 2.0 server rejects an access token once that lifetime has passed.
            if (oRequest.Headers["Authorization"] != "Bearer " + AccessToken) { lStatus = 401; return "{\"error\":\"invalid_token\",\"error_description\":\"Unauthorized\"}"; }
            Match m;
            if (sMethod == "GET" && sPath == "/clients/platform/v2/clients")
            {
                var oResult = new JArray();
                var mFilter = Regex.Match(oRequest.QueryString["filter"] ?? "", "consultant_number eq ([0-9]+) and client_number eq ([0-9]+)");
                foreach (JObject oClient in Clients)
                    if (!mFilter.Success || (string)oClient["consultant_number"] == mFilter.Groups[1].Value && (string)oClient["client_number"] == mFilter.Groups[2].Value)
                        oResult.Add(oClient);
                return oResult.ToString();
            }
            if (sMethod == "GET" && (m = Regex.Match(sPath, "^/clients/platform/v2/clients/([^/]+)$")).Success)
            {
                foreach (JObject oClient in Clients)
                    if ((string)oClient["id"] == m.Groups[1].Value) return oClient.ToString();
                lStatus = 404; return "{\"error\":\"not_found\",\"error_description\":\"Client not found.\"}";
            }
            if ((m = Regex.Match(sPath, "^/(dxso-jobs|documents)/platform/v2/clients/([^/]+)/")).Success && !Clients.Exists(o => (string)o["id"] == m.Groups[2].Value))
            {
                lStatus = 404; return "{\"error\":\"not_found\",\"error_description\":\"Client not found.\"}";
            }
            if (sMethod == "POST" && (m = Regex.Match(sPath, "^/dxso-jobs/platform/v2/clients/([^/]+)/dxso-jobs$")).Success)
            {
                var oJson = sBody.Length > 0 ? JObject.Parse(sBody) : new JObject();
                string sJobId = Guid.NewGuid().ToString();
                Jobs[sJobId] = new Job { ClientId = m.Groups[1].Value, ImportType = (string)oJson["import_type"], AccountingMonth = (string)oJson["accounting_month"] };
                lStatus = 201;
                return new JObject { ["id"] = sJobId, ["datev_chart_of_accounts"] = 4, ["ledger_folder_names"] = new JArray("Eingangsrechnungen", "Ausgangsrechnungen") }.ToString();
            }
            if (sMethod == "PUT" && (m = Regex.Match(sPath, "^/documents/platform/v2/clients/([^/]+)/documents/([^/]+)$")).Success)
            {
                var oParts = Parts(sBody, oRequest.ContentType);
                if (!oParts.ContainsKey("file") || !oParts.ContainsKey("metadata")) { lStatus = 400; return "{\"error\":\"bad_request\",\"error_description\":\"No file.\"}"; }
                Documents[m.Groups[1].Value + "/" + m.Groups[2].Value] = Tuple.Create(oParts["metadata"].Item2, oParts["file"].Item1, oParts["file"].Item2);
                lStatus = 201;
                return new JObject { ["id"] = m.Groups[2].Value, ["files"] = new JArray(new JObject { ["name"] = oParts["file"].Item1,
                    ["upload_date"] = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ") }) }.ToString();
            }
            if (!(m = Regex.Match(sPath, "^/dxso-jobs/platform/v2/clients/([^/]+)/dxso-jobs/([^/]+)(/files)?$")).Success
                || !Jobs.TryGetValue(m.Groups[2].Value, out Job oJob) || oJob.ClientId != m.Groups[1].Value)
            {
                lStatus = 404; return "{\"error\":\"not_found\",\"error_description\":\"Not found.\"}";
            }
            if (m.Groups[3].Success && sMethod == "POST")
            {
                if (oJob.Ready) { lStatus = 409; return "{\"error\":\"conflict\",\"error_description\":\"The job is finalized.\"}"; }
                var oParts = Parts(sBody, oRequest.ContentType);
                if (!oParts.ContainsKey("files")) { lStatus = 400; return "{\"error\":\"bad_request\",\"error_description\":\"No file.\"}"; }
                oJob.Files[oParts["files"].Item1] = oParts["files"].Item2;
                lStatus = 201; return "";
            }
            if (sMethod == "PUT") { oJob.Ready = (string)JObject.Parse(sBody)["ready"] == "true"; lStatus = 204; return ""; }
            if (sMethod == "GET") return new JObject { ["id"] = m.Groups[2].Value, ["status"] = oJob.Ready ? 1 : 0 }.ToString();
            lStatus = 405; return "";
        }

        /// <summary>The parts of a multipart/form-data body: name -> file name and content.</summary>
        static Dictionary<string, Tuple<string, string>> Parts(string sBody, string sContentType)
        {
            var oParts = new Dictionary<string, Tuple<string, string>>();
            string sBoundary = "--" + Regex.Match(sContentType ?? "", "boundary=(.+)$").Groups[1].Value;
            foreach (string sPart in sBody.Split(new[] { sBoundary }, StringSplitOptions.None))
            {
                int lHeaderEnd = sPart.IndexOf("\r\n\r\n");
                var mName = Regex.Match(sPart, "name=\"([^\"]*)\"(; filename=\"([^\"]*)\")?");
                if (lHeaderEnd < 0 || !mName.Success) continue;
                string sContent = sPart.Substring(lHeaderEnd + 4);
                if (sContent.EndsWith("\r\n")) sContent = sContent.Substring(0, sContent.Length - 2);
                oParts[mName.Groups[1].Value] = Tuple.Create(mName.Groups[3].Value, sContent);
            }
            return oParts;
        }

        public void Dispose()
        {
            moListener.Close();
        }
    }
}
