// Stands for a Shopware 6 shop's Admin API (the endpoints the 148 connector calls): an
// HttpListener on 127.0.0.1 keeping the entities it is sent in memory, by path, and answering
// reads and searches from them.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Newtonsoft.Json.Linq;

namespace ShopwareServer
{
    public sealed class ShopwareServer : IDisposable
    {
        readonly HttpListener moListener = new HttpListener();
        /// <summary>Entities by path ("product", "order", "product/{id}/cross-sellings") and id.</summary>
        public readonly Dictionary<string, Dictionary<string, JObject>> Entities = new Dictionary<string, Dictionary<string, JObject>>();
        public string ClientId = "SWIA-STAND-IN", ClientSecret = "stand-in-secret";
        /// <summary>
        /// This token stays valid for the server's whole life, although the login answer says it
        /// expires in 600 seconds, as Shopware's does.
        /// </summary>
        readonly string msToken = Guid.NewGuid().ToString("N");
        public string BaseUrl { get; }

        // To-many associations of a product written with it, kept under their own entity.
        static readonly Dictionary<string, string> maProductAssociations = new Dictionary<string, string>
            { { "media", "product-media" }, { "visibilities", "product-visibility" }, { "prices", "product-price" } };
        // The order state a transition leads to.
        static readonly Dictionary<string, string> maTransitions = new Dictionary<string, string>
            { { "reopen", "open" }, { "process", "in_progress" }, { "complete", "completed" }, { "cancel", "cancelled" } };

        public ShopwareServer()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int lPort = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            BaseUrl = "http://127.0.0.1:" + lPort + "/api/";
            moListener.Prefixes.Add(BaseUrl);
            moListener.Start();
            moListener.BeginGetContext(OnContext, null);
        }

        public Dictionary<string, JObject> Of(string sPath)
        {
            if (!Entities.TryGetValue(sPath, out var a)) Entities[sPath] = a = new Dictionary<string, JObject>();
            return a;
        }

        void OnContext(IAsyncResult ar)
        {
            HttpListenerContext ctx;
            try { ctx = moListener.EndGetContext(ar); } catch { return; }
            moListener.BeginGetContext(OnContext, null);
            var oBody = new MemoryStream();
            ctx.Request.InputStream.CopyTo(oBody);
            int lStatus = 200;
            string sAnswer;
            try { lock (this) sAnswer = Answer(ctx.Request.HttpMethod, ctx.Request.Url, ctx.Request.Headers["Authorization"], oBody.ToArray(), ref lStatus); }
            catch (Exception ex) { lStatus = 400; sAnswer = Error("400", "FRAMEWORK__INVALID_REQUEST", ex.Message); }
            var aBytes = Encoding.UTF8.GetBytes(sAnswer ?? "");
            ctx.Response.StatusCode = lStatus;
            ctx.Response.ContentType = "application/json; charset=utf-8";
            ctx.Response.OutputStream.Write(aBytes, 0, aBytes.Length);
            ctx.Response.Close();
        }

        static string Error(string sStatus, string sCode, string sDetail)
        {
            return new JObject(new JProperty("errors", new JArray(JObject.FromObject(new { status = sStatus, code = sCode, title = sCode, detail = sDetail })))).ToString();
        }

        static string Data(JToken oData) { return new JObject(new JProperty("data", oData)).ToString(); }

        string Answer(string sMethod, Uri oUrl, string sAuth, byte[] abBody, ref int lStatus)
        {
            string sPath = Regex.Replace(Uri.UnescapeDataString(oUrl.AbsolutePath), "^/api/(v[0-9]+/)?", "").TrimEnd('/');
            var aQuery = System.Web.HttpUtility.ParseQueryString(oUrl.Query);
            string sBody = Encoding.UTF8.GetString(abBody);
            if (sMethod == "POST" && sPath == "oauth/token")
            {
                var oLogin = JObject.Parse(sBody);
                if ((string)oLogin["client_id"] != ClientId || (string)oLogin["client_secret"] != ClientSecret) { lStatus = 401; return Error("401", "invalid_client", "Client authentication failed"); }
                return JObject.FromObject(new { token_type = "Bearer", expires_in = 600, access_token = msToken }).ToString();
            }
            if (sAuth != "Bearer " + msToken) { lStatus = 401; return Error("401", "FRAMEWORK__UNAUTHORIZED", "unauthorized"); }
            Match m;
            if (sMethod == "POST" && (m = Regex.Match(sPath, "^search/(.+)$")).Success)
            {
                var oSearch = sBody.Length > 0 ? JObject.Parse(sBody) : new JObject();
                string sEntity = m.Groups[1].Value;
                // The criteria's limit, page, associations and aggregations are ignored and every
                // match is answered, whereas Shopware pages the results and honours a limit.
                var aFound = Of(sEntity).Values.Where(e => (oSearch["filter"] as JArray ?? new JArray()).All(f => Matches(e, (JObject)f, sEntity))).ToList();
                foreach (JObject oSort in (oSearch["sort"] as JArray ?? new JArray()).Reverse())
                {
                    Func<JObject, string> fKey = e => (string)e.SelectToken((string)oSort["field"]);
                    // Keys compare as ordinal strings, so numbers sort as text, with "10" before
                    // "9"; Shopware sorts numeric fields by value.
                    aFound = ((string)oSort["order"] == "DESC" ? aFound.OrderByDescending(fKey, StringComparer.Ordinal) : aFound.OrderBy(fKey, StringComparer.Ordinal)).ToList();
                }
                return new JObject(new JProperty("total", aFound.Count), new JProperty("data", new JArray(aFound))).ToString();
            }
            if (sMethod == "POST" && (m = Regex.Match(sPath, "^_action/media/([^/]+)/upload$")).Success)
            {
                if (!Of("media").TryGetValue(m.Groups[1].Value, out var oMedia)) { lStatus = 404; return Error("404", "FRAMEWORK__ENTITY_NOT_FOUND", m.Groups[1].Value); }
                string sName = aQuery["fileName"], sExtension = aQuery["extension"];
                if (Of("media").Values.Any(o => o != oMedia && (string)o["fileName"] == sName && (string)o["fileExtension"] == sExtension))
                { lStatus = 400; return Error("400", "CONTENT__MEDIA_DUPLICATED_FILE_NAME", "A file with the name \"" + sName + "." + sExtension + "\" already exists."); }
                // The uploaded bytes are not kept, only their count as fileSize; Shopware also
                // stores the file and sets its MIME type and URL.
                oMedia["fileName"] = sName; oMedia["fileExtension"] = sExtension; oMedia["fileSize"] = abBody.Length;
                lStatus = 204; return "";
            }
            if (sMethod == "POST" && (m = Regex.Match(sPath, "^_action/order/([^/]+)/state/([^/]+)$")).Success)
            {
                if (!Of("order").TryGetValue(m.Groups[1].Value, out var oOrder)) { lStatus = 404; return Error("404", "FRAMEWORK__ENTITY_NOT_FOUND", m.Groups[1].Value); }
                if (!maTransitions.TryGetValue(m.Groups[2].Value, out var sState)) { lStatus = 400; return Error("400", "SYSTEM__ILLEGAL_TRANSITION", m.Groups[2].Value); }
                // Any known transition is applied from any state, such as complete on an open
                // order; Shopware's state machine allows only the transitions from the current
                // state.
                oOrder["stateMachineState"] = new JObject(new JProperty("technicalName", sState));
                return JObject.FromObject(new { id = Guid.NewGuid().ToString("N"), technicalName = sState }).ToString();
            }
            m = Regex.Match(sPath, "^(.+?)(?:/([0-9a-f]{32}))?$");
            string sCollection = m.Groups[1].Value, sId = m.Groups[2].Value;
            var aEntities = Of(sCollection);
            // A GET on a collection answers every entity with no total or paging, unlike
            // Shopware's list answer.
            if (sMethod == "GET" && sId == "") return Data(new JArray(aEntities.Values));
            if (sMethod == "POST" && sId == "")
            {
                var oNew = JObject.Parse(sBody);
                sId = (string)oNew["id"] ?? Guid.NewGuid().ToString("N");
                oNew["id"] = sId;
                aEntities[sId] = Write(sCollection, oNew, oNew);
                // Shopware answers this 204 with a Location header for the new entity; none is
                // sent here.
                if (aQuery["_response"] == null) { lStatus = 204; return ""; }
                return Data(aEntities[sId]);
            }
            if (!aEntities.TryGetValue(sId, out var oEntity)) { lStatus = 404; return Error("404", "FRAMEWORK__ENTITY_NOT_FOUND", sCollection + " " + sId); }
            if (sMethod == "GET") return Data(oEntity);
            if (sMethod == "DELETE") { aEntities.Remove(sId); lStatus = 204; return ""; }
            if (sMethod == "PATCH")
            {
                Write(sCollection, oEntity, JObject.Parse(sBody));
                if (aQuery["_response"] == null) { lStatus = 204; return ""; }
                return Data(oEntity);
            }
            lStatus = 405; return Error("405", "FRAMEWORK__METHOD_NOT_ALLOWED", sMethod);
        }

        /// <summary>Merges the values into the entity; a product's to-many associations go to their own entities.</summary>
        JObject Write(string sCollection, JObject oEntity, JObject oValues)
        {
            foreach (var oProperty in oValues.Properties().ToList())
            {
                if (sCollection == "product" && maProductAssociations.TryGetValue(oProperty.Name, out var sAssociation) && oProperty.Value is JArray aItems)
                {
                    foreach (JObject oItem in aItems)
                    {
                        oItem["id"] = (string)oItem["id"] ?? Guid.NewGuid().ToString("N");
                        oItem["productId"] = oEntity["id"];
                        Of(sAssociation)[(string)oItem["id"]] = oItem;
                    }
                    oEntity.Remove(oProperty.Name);
                }
                else oEntity[oProperty.Name] = oProperty.Value;
            }
            return oEntity;
        }

        /// <summary>Whether the entity passes the search filter (equals, equalsAny, range, multi).</summary>
        static bool Matches(JObject oEntity, JObject oFilter, string sEntity)
        {
            string sField = Regex.Replace((string)oFilter["field"] ?? "", "^" + Regex.Escape(sEntity) + "\\.", "");
            var aValues = Values(oEntity, sField.Split('.')).Select(v => v.Type == JTokenType.Null ? null : v.ToString()).ToList();
            switch ((string)oFilter["type"])
            {
                case "equals": return aValues.Contains(oFilter["value"]?.Type == JTokenType.Null ? null : oFilter["value"]?.ToString());
                case "equalsAny": return oFilter["value"].Any(v => aValues.Contains(v.ToString()));
                case "multi":
                    var aResults = oFilter["queries"].Select(q => Matches(oEntity, (JObject)q, sEntity));
                    return ((string)oFilter["operator"] ?? "AND").ToUpperInvariant() == "OR" ? aResults.Any(b => b) : aResults.All(b => b);
                case "range":
                    return aValues.Any(v => v != null && ((JObject)oFilter["parameters"]).Properties().All(p =>
                    {
                        // Bounds compare as ordinal strings, so for gte 9 the value "10" fails,
                        // since '1' sorts before '9'; Shopware compares numeric fields by value.
                        int n = string.CompareOrdinal(v, (string)p.Value);
                        return p.Name == "gte" ? n >= 0 : p.Name == "gt" ? n > 0 : p.Name == "lte" ? n <= 0 : n < 0;
                    }));
            }
            // Filter types that Shopware knows beyond these four, such as contains, prefix or not,
            // end here and come back as a 400.
            throw new Exception("filter type " + oFilter["type"]);
        }

        static IEnumerable<JToken> Values(JToken oToken, IEnumerable<string> aPath)
        {
            if (oToken is JArray a) return a.SelectMany(t => Values(t, aPath));
            if (!aPath.Any()) return new[] { oToken };
            var oNext = (oToken as JObject)?[aPath.First()];
            return oNext == null ? new JToken[] { JValue.CreateNull() }.Where(t => !aPath.Skip(1).Any()) : Values(oNext, aPath.Skip(1));
        }

        public void Dispose() { moListener.Close(); }
    }
}
