// Stands for eBay's Trading API server (api.ebay.com/ws/api.dll, SOAP): an HttpListener on 127.0.0.1
// answering from an in-memory store of the seller's active listings and orders. GetMyeBaySelling and
// GetOrders list them, CompleteSale records what it was sent; GeteBayDetails, GetCategoryFeatures and
// GetCategories answer from the site-wide data of the site the query names (siteid); every call is
// recorded as "callname siteid"; any other call answers Ack Success.
// Point the proxy at it with the setting EBAY_TRADING_API_URL (see stubs/EbayTradingApi).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Xml.Linq;

namespace EbayTradingServer
{
    public sealed class EbayTradingServer : IDisposable
    {
        static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";
        static readonly XNamespace Ns = "urn:ebay:apis:eBLBaseComponents";
        readonly HttpListener moListener = new HttpListener();
        public readonly List<string> ActiveItemIDs = new List<string>();
        /// <summary>Orders as (OrderID, ItemID, TransactionID).</summary>
        public readonly List<Tuple<string, string, string>> Orders = new List<Tuple<string, string, string>>();
        public readonly List<XElement> CompletedSales = new List<XElement>();
        public readonly List<string> Calls = new List<string>();
        /// <summary>Site-wide data by site ID.</summary>
        public readonly Dictionary<string, Site> Sites = new Dictionary<string, Site>();

        public sealed class Site
        {
            public readonly List<string> Currencies = new List<string>();
            /// <summary>Shipping locations as (location, description).</summary>
            public readonly List<Tuple<string, string>> ShippingLocations = new List<Tuple<string, string>>();
            /// <summary>URLs as (URLType, URL).</summary>
            public readonly List<Tuple<string, string>> Urls = new List<Tuple<string, string>>();
            public readonly List<string> PaymentMethods = new List<string>();
            public string CategoryVersion = "";
            /// <summary>Categories as (ID, name, parent ID; a top category is its own parent).</summary>
            public readonly List<Tuple<string, string, string>> Categories = new List<Tuple<string, string, string>>();
        }
        public string Url { get; }

        public EbayTradingServer()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int lPort = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            Url = "http://127.0.0.1:" + lPort + "/ws/api.dll";
            moListener.Prefixes.Add("http://127.0.0.1:" + lPort + "/ws/");
            moListener.Start();
            moListener.BeginGetContext(OnContext, null);
        }

        void OnContext(IAsyncResult ar)
        {
            HttpListenerContext ctx;
            try { ctx = moListener.EndGetContext(ar); } catch { return; }
            moListener.BeginGetContext(OnContext, null);
            XElement oRequest = XDocument.Load(ctx.Request.InputStream).Root.Element(Soap + "Body").Elements().First();
            string sCall = oRequest.Name.LocalName.Replace("Request", "");
            // Every response starts as Ack Success, and no credentials in the SOAP header are
            // checked, whereas eBay answers a missing or invalid token with Ack Failure and
            // errors.
            XElement oResponse = new XElement(Ns + (sCall + "Response"), new XElement(Ns + "Timestamp", DateTime.UtcNow.ToString("o")), new XElement(Ns + "Ack", "Success"));
            lock (this)
            {
                string sSite = ctx.Request.QueryString["siteid"] ?? "";
                Calls.Add(sCall + " " + sSite);
                Site oSite;
                if (!Sites.TryGetValue(sSite, out oSite)) oSite = new Site();
                Answer(sCall, oRequest, oResponse, oSite);
            }
            var aBytes = Encoding.UTF8.GetBytes(new XElement(Soap + "Envelope", new XElement(Soap + "Body", oResponse)).ToString(SaveOptions.DisableFormatting));
            ctx.Response.ContentType = "text/xml; charset=utf-8";
            ctx.Response.OutputStream.Write(aBytes, 0, aBytes.Length);
            ctx.Response.Close();
        }

        /// <summary>
        /// Request filters and paging are ignored here: GetMyeBaySelling and GetOrders return every
        /// stored entry as one page, and CompleteSale is recorded without checking its item or
        /// order, while eBay pages, filters and validates these calls.
        /// </summary>
        void Answer(string sCall, XElement oRequest, XElement oResponse, Site oSite)
        {
            string sDetail = (string)oRequest.Element(Ns + "DetailName");
            if (sCall == "GeteBayDetails" && sDetail == "CurrencyDetails")
                oResponse.Add(oSite.Currencies.Select(c => new XElement(Ns + "CurrencyDetails", new XElement(Ns + "Currency", c))));
            else if (sCall == "GeteBayDetails" && sDetail == "ShippingLocationDetails")
                oResponse.Add(oSite.ShippingLocations.Select(l => new XElement(Ns + "ShippingLocationDetails",
                    new XElement(Ns + "Description", l.Item2), new XElement(Ns + "ShippingLocation", l.Item1))));
            else if (sCall == "GeteBayDetails" && sDetail == "URLDetails")
                oResponse.Add(oSite.Urls.Select(u => new XElement(Ns + "URLDetails", new XElement(Ns + "URL", u.Item2), new XElement(Ns + "URLType", u.Item1))));
            else if (sCall == "GetCategoryFeatures")
                oResponse.Add(new XElement(Ns + "SiteDefaults", oSite.PaymentMethods.Select(m => new XElement(Ns + "PaymentMethod", m))),
                    new XElement(Ns + "FeatureDefinitions", new XElement(Ns + "ListingDurations")));
            else if (sCall == "GetCategories")
            {
                oResponse.Add(new XElement(Ns + "CategoryVersion", oSite.CategoryVersion));
                // Any DetailLevel value returns the whole category array, and LevelLimit and
                // CategoryParent are ignored; eBay returns CategoryArray only for ReturnAll and
                // honours those limits.
                if (oRequest.Element(Ns + "DetailLevel") != null)
                    oResponse.Add(new XElement(Ns + "CategoryArray", oSite.Categories.Select(c => new XElement(Ns + "Category",
                        new XElement(Ns + "CategoryID", c.Item1), new XElement(Ns + "CategoryName", c.Item2), new XElement(Ns + "CategoryParentID", c.Item3),
                        new XElement(Ns + "LeafCategory", oSite.Categories.All(o => o.Item3 != c.Item1 || o.Item1 == c.Item1) ? "true" : "false")))),
                        new XElement(Ns + "CategoryCount", oSite.Categories.Count));
            }
            else if (sCall == "GetMyeBaySelling")
                oResponse.Add(new XElement(Ns + "ActiveList",
                    new XElement(Ns + "ItemArray", ActiveItemIDs.Select(s => new XElement(Ns + "Item", new XElement(Ns + "ItemID", s)))),
                    new XElement(Ns + "PaginationResult", new XElement(Ns + "TotalNumberOfPages", 1), new XElement(Ns + "TotalNumberOfEntries", ActiveItemIDs.Count))));
            else if (sCall == "GetOrders")
                oResponse.Add(new XElement(Ns + "PaginationResult", new XElement(Ns + "TotalNumberOfPages", 1), new XElement(Ns + "TotalNumberOfEntries", Orders.Count)),
                    new XElement(Ns + "OrderArray", Orders.Select(o => new XElement(Ns + "Order", new XElement(Ns + "OrderID", o.Item1),
                        new XElement(Ns + "TransactionArray", new XElement(Ns + "Transaction",
                            new XElement(Ns + "Item", new XElement(Ns + "ItemID", o.Item2)), new XElement(Ns + "TransactionID", o.Item3)))))));
            else if (sCall == "CompleteSale")
                CompletedSales.Add(oRequest);
        }

        public void Dispose() => moListener.Close();
    }
}
