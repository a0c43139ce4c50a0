// Stands for a supplier's system at the far end of the business link (158 BusinessLinks.
// gbSendSupplierMethod posts its calls there): an HttpListener on 127.0.0.1 that checks the
// caller (access area, customer number, password) and answers GetTransferProducts with the
// product of its own catalogue as the transfer XML (the product with its ID there as ERP ID and
// number "L-<ID>", sales unit, descriptions, prices, discounts); a refused or unknown call answers
// 403 or 404 with the reason.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Security;
using System.Text;

namespace BusinessLinkServer
{
    public sealed class BusinessLinkServer : IDisposable
    {
        /// <summary>A product of the supplier's catalogue: its prices and discounts by quantity.</summary>
        public class Product
        {
            public string Name1 = "", BaseUnit = "Stk", SalesUnit = "", ProductGroup = "";
            public decimal SalesUnitConversion = 1;
            public Dictionary<string, string> Descriptions = new Dictionary<string, string>();
            public Dictionary<decimal, decimal> Prices = new Dictionary<decimal, decimal>(), Discounts = new Dictionary<decimal, decimal>();
        }

        readonly HttpListener moListener = new HttpListener();
        public readonly Dictionary<int, Product> Products = new Dictionary<int, Product>();
        public string AccessArea = "Kunden", CustomerNumber = "", Password = "";
        public string Url { get; }

        public BusinessLinkServer()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int lPort = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            Url = "http://127.0.0.1:" + lPort + "/BusinessLink/";
            moListener.Prefixes.Add(Url);
            moListener.Start();
            moListener.BeginGetContext(OnContext, null);
        }

        void OnContext(IAsyncResult ar)
        {
            HttpListenerContext ctx;
            try { ctx = moListener.EndGetContext(ar); } catch { return; }
            moListener.BeginGetContext(OnContext, null);
            var oForm = System.Web.HttpUtility.ParseQueryString(new StreamReader(ctx.Request.InputStream, Encoding.UTF8).ReadToEnd());
            int lStatus = 200;
            string sAnswer;
            lock (this) sAnswer = Answer(oForm, ref lStatus);
            var aBytes = Encoding.UTF8.GetBytes(sAnswer);
            ctx.Response.StatusCode = lStatus;
            ctx.Response.ContentType = "text/xml; charset=utf-8";
            ctx.Response.OutputStream.Write(aBytes, 0, aBytes.Length);
            ctx.Response.Close();
        }

        string Answer(System.Collections.Specialized.NameValueCollection oForm, ref int lStatus)
        {
            if (oForm["AccessArea"] != AccessArea || oForm["CallerNumber"] != CustomerNumber || oForm["CallerType"] != "100" || oForm["Password"] != Password)
            {
                lStatus = 403;
                return "Der angegebene Zugang ist nicht freigegeben.";
            }
            if (oForm["Method"] != "GetTransferProducts")
            {
                lStatus = 404;
                return "Unbekannte Methode " + oForm["Method"];
            }
            int.TryParse(oForm["Params"], out int lNumber);
            if (!Products.TryGetValue(lNumber, out Product o))
            {
                lStatus = 404;
                return "Artikel " + oForm["Params"] + " nicht vorhanden";
            }
            var sb = new StringBuilder("<Transfer>");
            sb.Append("<tdProducts><RECORDSET><RECORD>").Append(E("ProductERPID", lNumber.ToString())).Append(E("ProductNumber", "L-" + lNumber)).Append(E("Name1", o.Name1)).Append(E("BaseUnit", o.BaseUnit))
                .Append(E("SalesUnit", o.SalesUnit)).Append(E("ProductGroup", o.ProductGroup)).Append("</RECORD></RECORDSET></tdProducts>");
            sb.Append("<SalesUnit><RECORDSET>");
            if (o.SalesUnit != "") sb.Append("<RECORD>").Append(E("Unit", o.SalesUnit)).Append(E("UnitDecimals", "0")).Append(E("UnitConversion", N(o.SalesUnitConversion))).Append("</RECORD>");
            sb.Append("</RECORDSET></SalesUnit><tdProductDesc><RECORDSET>");
            foreach (var d in o.Descriptions) sb.Append("<RECORD>").Append(E("Language", d.Key)).Append(E("Name1", d.Value)).Append("</RECORD>");
            sb.Append("</RECORDSET></tdProductDesc><tdPriceListProducts><RECORDSET>");
            foreach (var p in o.Prices) sb.Append("<RECORD>").Append(E("Quantity", N(p.Key))).Append(E("Price", N(p.Value))).Append("</RECORD>");
            sb.Append("</RECORDSET></tdPriceListProducts><tdDiscountListProducts><RECORDSET>");
            foreach (var d in o.Discounts) sb.Append("<RECORD>").Append(E("Quantity", N(d.Key))).Append(E("Discount", N(d.Value))).Append("</RECORD>");
            return sb.Append("</RECORDSET></tdDiscountListProducts></Transfer>").ToString();
        }

        static string E(string sName, string sValue) => "<" + sName + ">" + SecurityElement.Escape(sValue) + "</" + sName + ">";
        static string N(decimal c) => c.ToString(System.Globalization.CultureInfo.InvariantCulture);

        public void Dispose()
        {
            moListener.Stop();
            moListener.Close();
        }
    }
}
