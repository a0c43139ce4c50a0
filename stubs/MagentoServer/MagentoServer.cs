// Stands for a Magento 2.3 shop's REST API (the endpoints the 047 connector calls): an
// HttpListener on 127.0.0.1 answering from an in-memory store of products and orders.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Newtonsoft.Json.Linq;

namespace MagentoServer
{
    public sealed class MagentoServer : IDisposable
    {
        readonly HttpListener moListener = new HttpListener();
        public readonly Dictionary<string, JObject> Products = new Dictionary<string, JObject>();
        public readonly Dictionary<int, JObject> Orders = new Dictionary<int, JObject>();
        public readonly Dictionary<int, JObject> Categories = new Dictionary<int, JObject>();
        public string Token = "stand-in-token";
        public string BaseUrl { get; }

        public MagentoServer()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int lPort = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            BaseUrl = "http://127.0.0.1:" + lPort + "/rest/";
            moListener.Prefixes.Add(BaseUrl);
            moListener.Start();
            moListener.BeginGetContext(OnContext, null);
        }

        void OnContext(IAsyncResult ar)
        {
            HttpListenerContext ctx;
            try { ctx = moListener.EndGetContext(ar); } catch { return; }
            moListener.BeginGetContext(OnContext, null);
            string sBody = new StreamReader(ctx.Request.InputStream).ReadToEnd();
            int lStatus = 200;
            string sAnswer;
            lock (this) sAnswer = Answer(ctx.Request.HttpMethod, ctx.Request.Url, ctx.Request.Headers["Authorization"], sBody, ref lStatus);
            var aBytes = Encoding.UTF8.GetBytes(sAnswer);
            ctx.Response.StatusCode = lStatus;
            ctx.Response.ContentType = "application/json; charset=utf-8";
            ctx.Response.OutputStream.Write(aBytes, 0, aBytes.Length);
            ctx.Response.Close();
        }

        string Answer(string sMethod, Uri oUrl, string sAuth, string sBody, ref int lStatus)
        {
            // The path from "V1/" on; a store code before it ("all/", "default/") is ignored.
            string sPath = Regex.Replace(Uri.UnescapeDataString(oUrl.AbsolutePath), "^.*?/V1/", "").TrimEnd('/');
            // Hands the fixed token to any request on this path and never reads a user name or
            // password, whereas Magento's admin token call checks the credentials and answers 401
            // for wrong ones.
            if (sPath == "integration/admin/token") return "\"" + Token + "\"";
            if (sAuth != "Bearer " + Token) { lStatus = 401; return "{\"message\":\"unauthorized\"}"; }
            Match m;
            if (sMethod == "POST" && sPath == "products")
            {
                var oProduct = (JObject)JObject.Parse(sBody)["product"];
                var sSku = (string)oProduct["sku"];
                oProduct["id"] = Products.TryGetValue(sSku, out var oOld) ? oOld["id"] : Products.Count + 1;
                Products[sSku] = oProduct;
                return oProduct.ToString();
            }
            if (sMethod == "POST" && Regex.IsMatch(sPath, "^categories(/0)?$"))
            {
                var oCategory = (JObject)JObject.Parse(sBody)["category"];
                oCategory["id"] = Categories.Count + 3;
                Categories[(int)oCategory["id"]] = oCategory;
                return oCategory.ToString();
            }
            if ((m = Regex.Match(sPath, "^products/([^/]+)$")).Success && Products.ContainsKey(m.Groups[1].Value))
            {
                if (sMethod == "PUT") Products[m.Groups[1].Value].Merge(JObject.Parse(sBody)["product"]);
                return Products[m.Groups[1].Value].ToString();
            }
            // Lists every stored product and ignores any searchCriteria filter or paging in the
            // query, both of which Magento applies to this call.
            if (sMethod == "GET" && sPath == "products")
                return new JObject(new JProperty("items", new JArray(Products.Values)), new JProperty("total_count", Products.Count)).ToString();
            if (sMethod == "GET" && (m = Regex.Match(sPath, "^orders/([0-9]+)$")).Success && Orders.ContainsKey(int.Parse(m.Groups[1].Value)))
                return Orders[int.Parse(m.Groups[1].Value)].ToString();
            if (sMethod == "GET" && sPath == "orders")
                return new JObject(new JProperty("items", new JArray(Orders.Values)), new JProperty("total_count", Orders.Count)).ToString();
            if (sMethod == "GET") { lStatus = 404; return "{\"message\":\"not found\"}"; }
            // Any other write, such as a DELETE or a PUT on an SKU that is not stored, leaves the
            // store unchanged and still answers true, whereas Magento would delete or create the
            // product.
            return "true";
        }

        public void Dispose()
        {
            moListener.Close();
        }
    }
}
