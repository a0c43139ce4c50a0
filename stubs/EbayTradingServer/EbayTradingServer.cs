// Stands for eBay's Trading API server (api.ebay.com/ws/api.dll, SOAP): an HttpListener on 127.0.0.1
// answering from an in-memory store of the seller's active listings and orders. GetMyeBaySelling and
// GetOrders list them, CompleteSale records what it was sent; any other call answers Ack Success.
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
            XElement oResponse = new XElement(Ns + (sCall + "Response"), new XElement(Ns + "Timestamp", DateTime.UtcNow.ToString("o")), new XElement(Ns + "Ack", "Success"));
            lock (this) Answer(sCall, oRequest, oResponse);
            var aBytes = Encoding.UTF8.GetBytes(new XElement(Soap + "Envelope", new XElement(Soap + "Body", oResponse)).ToString(SaveOptions.DisableFormatting));
            ctx.Response.ContentType = "text/xml; charset=utf-8";
            ctx.Response.OutputStream.Write(aBytes, 0, aBytes.Length);
            ctx.Response.Close();
        }

        void Answer(string sCall, XElement oRequest, XElement oResponse)
        {
            if (sCall == "GetMyeBaySelling")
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
