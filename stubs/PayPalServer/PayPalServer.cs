// Stands for PayPal's REST API v1 (the endpoints 082's PayPal PLUS elements call through the SDK):
// an HttpListener on 127.0.0.1 that hands out a token for one client and keeps payments in memory
// (create, look up, patch, execute an approved one into a completed sale), answers their approval_url
// as PayPal's page does for its buyer (PayerID), and reports the executed ones as the
// account's transactions (v1 reporting: a date range of at most 31 days, paged); and the Orders
// API v2 that PayPal Express calls (create an order as PayPal's button script does, approve it at its
// approve link for the buyer, look up, patch, capture).
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Globalization;
using System.Linq;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Newtonsoft.Json.Linq;

namespace PayPalServer
{
    public sealed class PayPalServer : IDisposable
    {
        readonly HttpListener moListener = new HttpListener();
        public readonly Dictionary<string, JObject> Payments = new Dictionary<string, JObject>(), Orders = new Dictionary<string, JObject>();
        /// <summary>
        /// The token never expires here and the token answer carries no expires_in, whereas
        /// PayPal's access tokens lapse after the time that field gives.
        /// </summary>
        public string ClientID = "client", Secret = "secret", Token = "stand-in-token", PayerID = "PAYER-1";
        public string BaseUrl { get; }

        public PayPalServer()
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
            string sBody = new StreamReader(ctx.Request.InputStream).ReadToEnd();
            int lStatus = 200;
            string sAnswer, sLocation = null;
            // The buyer's page at /checkoutnow is served by the same host as the API here; PayPal
            // serves its checkout page from its web site, apart from the API host.
            lock (this) sAnswer = ctx.Request.Url.AbsolutePath == "/checkoutnow" ? Approve(ctx.Request.QueryString["token"], ref lStatus, out sLocation)
                : Answer(ctx.Request.HttpMethod, ctx.Request.Url.AbsolutePath, ctx.Request.QueryString, ctx.Request.Headers["Authorization"], sBody, ref lStatus);
            var aBytes = Encoding.UTF8.GetBytes(sAnswer);
            ctx.Response.StatusCode = lStatus;
            if (sLocation != null) ctx.Response.RedirectLocation = sLocation;
            ctx.Response.ContentType = "application/json";
            ctx.Response.ContentLength64 = aBytes.Length;
            ctx.Response.OutputStream.Write(aBytes, 0, aBytes.Length);
            ctx.Response.Close();
        }

        static string Error(ref int lStatus, int lCode, string sName, string sMessage = null)
        {
            lStatus = lCode;
            return new JObject(new JProperty("name", sName), new JProperty("message", sMessage ?? sName)).ToString();
        }

        // PayPal's approval page (a payment's approval_url, the token its ID): the buyer approves the
        // created payment as payer PayerID and is sent on to its return link with paymentId, token and PayerID.
        // An order's approve link (the token its ID) approves the created order for him (PayPal's button
        // script then calls its onApprove).
        string Approve(string sToken, ref int lStatus, out string sLocation)
        {
            sLocation = null;
            JObject oPayment, oOrder;
            // Both kinds of approval happen at once with no login or confirmation. An order gets
            // its JSON answered with no redirect, even when it names a return_url, whereas
            // PayPal's page has the buyer log in and then sends him on.
            if (sToken != null && Orders.TryGetValue(sToken, out oOrder))
            {
                if ((string)oOrder["status"] != "CREATED") return Error(ref lStatus, 422, "ORDER_ALREADY_APPROVED");
                oOrder["status"] = "APPROVED";
                oOrder["payer"] = new JObject(new JProperty("payer_id", PayerID));
                return oOrder.ToString();
            }
            if (sToken == null || !Payments.TryGetValue(sToken, out oPayment) || (string)oPayment["state"] != "created")
                return Error(ref lStatus, 404, "INVALID_RESOURCE_ID");
            if (oPayment["payer"]["payer_info"] == null) oPayment["payer"]["payer_info"] = new JObject();
            oPayment["payer"]["payer_info"]["payer_id"] = PayerID;
            string sReturn = (string)oPayment["redirect_urls"]["return_url"];
            sLocation = sReturn + (sReturn.Contains("?") ? "&" : "?") + "paymentId=" + Uri.EscapeDataString(sToken) + "&token=" + Uri.EscapeDataString(sToken) + "&PayerID=" + Uri.EscapeDataString(PayerID);
            lStatus = 302;
            return "";
        }

        string Answer(string sMethod, string sPath, NameValueCollection oQuery, string sAuth, string sBody, ref int lStatus)
        {
            if (sPath == "/v1/oauth2/token")
                return sAuth == "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(ClientID + ":" + Secret))
                    ? new JObject(new JProperty("token_type", "Bearer"), new JProperty("access_token", Token)).ToString()
                    : Error(ref lStatus, 401, "invalid_client");
            if (sAuth != "Bearer " + Token) return Error(ref lStatus, 401, "AUTHENTICATION_FAILURE");
            if (sPath == "/v1/reporting/transactions" && sMethod == "GET") return TransactionsAnswer(oQuery, ref lStatus);
            if (sPath == "/v2/checkout/orders" && sMethod == "POST") return CreateOrder(sBody, ref lStatus);
            Match m2 = Regex.Match(sPath, "^/v2/checkout/orders/([^/]+)(/capture)?$");
            if (m2.Success) return OrderAnswer(sMethod, Uri.UnescapeDataString(m2.Groups[1].Value), m2.Groups[2].Success, sBody, ref lStatus);
            Match m = Regex.Match(sPath, "^/v1/payments/payment(?:/([^/]+))?(/execute)?$");
            if (!m.Success) return Error(ref lStatus, 404, "NOT_FOUND");
            if (sMethod == "POST" && !m.Groups[1].Success)
            {
                var oPayment = JObject.Parse(sBody);
                string sID = "PAY-" + (Payments.Count + 1);
                oPayment["id"] = sID;
                oPayment["state"] = "created";
                oPayment["create_time"] = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture);
                // Only the approval_url link is given; PayPal's answer also carries the payment's
                // self and execute links.
                oPayment["links"] = new JArray(new JObject(new JProperty("rel", "approval_url"), new JProperty("method", "REDIRECT"),
                    new JProperty("href", BaseUrl + "checkoutnow?token=" + sID)));
                Payments[sID] = oPayment;
                lStatus = 201;
                return oPayment.ToString();
            }
            JObject oStored;
            if (!Payments.TryGetValue(Uri.UnescapeDataString(m.Groups[1].Value), out oStored)) return Error(ref lStatus, 404, "INVALID_RESOURCE_ID");
            if (sMethod == "PATCH")
            {
                // Each patch's op is ignored and every patch writes its value at its path, so a
                // remove does not delete the field as it does at PayPal.
                foreach (JObject oPatch in JArray.Parse(sBody))
                {
                    string[] asPath = ((string)oPatch["path"]).Trim('/').Split('/');
                    JToken oParent = oStored;
                    for (int i = 0; i < asPath.Length - 1; i++)
                        oParent = oParent is JArray ? oParent[int.Parse(asPath[i])] : (oParent[asPath[i]] ?? (oParent[asPath[i]] = new JObject()));
                    oParent[asPath[asPath.Length - 1]] = oPatch["value"];
                }
            }
            else if (sMethod == "POST" && m.Groups[2].Success)
            {
                // Only a payment its buyer approved is executed, for his payer ID.
                string sApprovedBy = (string)oStored.SelectToken("payer.payer_info.payer_id");
                // A payment that was already executed is executed again here and its sale is
                // written anew; PayPal refuses that with PAYMENT_ALREADY_DONE.
                if (sApprovedBy == null) return Error(ref lStatus, 400, "PAYMENT_NOT_APPROVED_FOR_EXECUTION", "Payer has not approved payment.");
                if (sApprovedBy != (string)JObject.Parse(sBody)["payer_id"]) return Error(ref lStatus, 400, "INVALID_PAYER_ID", "Payer ID is invalid.");
                oStored["state"] = "approved";
                oStored["transactions"][0]["related_resources"] = new JArray(new JObject(new JProperty("sale",
                    new JObject(new JProperty("id", "SALE-" + oStored["id"]), new JProperty("state", "completed")))));
            }
            return oStored.ToString();
        }

        // Reporting v1: the executed payments created between start_date and end_date (ISO 8601, at
        // most 31 days apart), each as transaction_info (the sale, its amount, invoice number, custom
        // field and description) and, where fields asks for it, payer_info; page_size per page.
        string TransactionsAnswer(NameValueCollection oQuery, ref int lStatus)
        {
            DateTime dtStart, dtEnd;
            var oStyles = DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal;
            if (!DateTime.TryParse(oQuery["start_date"], CultureInfo.InvariantCulture, oStyles, out dtStart)
                || !DateTime.TryParse(oQuery["end_date"], CultureInfo.InvariantCulture, oStyles, out dtEnd))
                return RequestError(ref lStatus, "start_date and end_date are required in ISO 8601 format.");
            if (dtEnd <= dtStart || dtEnd - dtStart > TimeSpan.FromDays(31))
                return RequestError(ref lStatus, "The date range must lie within 31 days, end_date after start_date.");
            int lSize, lPage;
            if (!int.TryParse(oQuery["page_size"] ?? "100", out lSize) || lSize < 1 || lSize > 500 || !int.TryParse(oQuery["page"] ?? "1", out lPage) || lPage < 1)
                return RequestError(ref lStatus, "page_size must be 1 to 500, page 1 or more.");
            string sFields = oQuery["fields"] ?? "transaction_info";
            var aDetails = new List<JObject>();
            foreach (JObject oPayment in Payments.Values)
            {
                var oSale = oPayment.SelectToken("transactions[0].related_resources[0].sale");
                DateTime dtCreated;
                if (oSale == null || !DateTime.TryParse((string)oPayment["create_time"], CultureInfo.InvariantCulture, oStyles, out dtCreated)
                    || dtCreated < dtStart || dtCreated > dtEnd) continue;
                if (oQuery["transaction_status"] != null && oQuery["transaction_status"] != "S") continue;
                var oTransaction = (JObject)oPayment["transactions"][0];
                var oDetail = new JObject(new JProperty("transaction_info", new JObject(new JProperty("paypal_account_id", ClientID),
                    new JProperty("transaction_id", (string)oSale["id"]), new JProperty("transaction_event_code", "T0006"),
                    new JProperty("transaction_initiation_date", (string)oPayment["create_time"]),
                    new JProperty("transaction_amount", new JObject(new JProperty("currency_code", (string)oTransaction["amount"]["currency"]),
                        new JProperty("value", (string)oTransaction["amount"]["total"]))),
                    new JProperty("transaction_status", "S"), new JProperty("invoice_id", (string)oTransaction["invoice_number"]),
                    new JProperty("custom_field", (string)oTransaction["custom"]), new JProperty("transaction_subject", (string)oTransaction["description"]))));
                var oPayer = oPayment.SelectToken("payer.payer_info");
                // Only payer_info or all changes the answer; other fields values that PayPal
                // supports, such as cart_info or shipping_info, add nothing here.
                if ((sFields.Contains("payer_info") || sFields == "all") && oPayer != null)
                    oDetail["payer_info"] = new JObject(new JProperty("account_id", (string)oPayer["payer_id"]), new JProperty("email_address", (string)oPayer["email"]),
                        new JProperty("payer_name", new JObject(new JProperty("given_name", (string)oPayer["first_name"]), new JProperty("surname", (string)oPayer["last_name"]))));
                aDetails.Add(oDetail);
            }
            return new JObject(new JProperty("transaction_details", new JArray(aDetails.Skip((lPage - 1) * lSize).Take(lSize))),
                new JProperty("account_number", ClientID), new JProperty("start_date", oQuery["start_date"]), new JProperty("end_date", oQuery["end_date"]),
                new JProperty("page", lPage), new JProperty("total_items", aDetails.Count), new JProperty("total_pages", (aDetails.Count + lSize - 1) / lSize)).ToString();
        }

        static string RequestError(ref int lStatus, string sIssue)
        {
            lStatus = 400;
            return new JObject(new JProperty("name", "INVALID_REQUEST"), new JProperty("message", "Request is not well-formed, syntactically incorrect, or violates schema."),
                new JProperty("details", new JArray(new JObject(new JProperty("issue", sIssue))))).ToString();
        }

        // Orders API v2: an order is created from the request's body (its purchase units, each with an
        // amount; intent CAPTURE unless given) in state CREATED, with its links (approve: the buyer's page).
        string CreateOrder(string sBody, ref int lStatus)
        {
            JObject oOrder;
            try { oOrder = JObject.Parse(sBody); } catch (Exception) { return RequestError(ref lStatus, "The body is no JSON object."); }
            var aUnits = oOrder["purchase_units"] as JArray;
            if (aUnits == null || aUnits.Count == 0 || aUnits.Any(o => o.SelectToken("amount.value") == null))
                return RequestError(ref lStatus, "purchase_units with an amount each are required.");
            string sID = "ORDER-" + (Orders.Count + 1);
            oOrder["id"] = sID;
            // A missing intent becomes CAPTURE here, whereas PayPal's Orders API requires intent
            // and rejects an order without it.
            oOrder["intent"] = (string)oOrder["intent"] ?? "CAPTURE";
            oOrder["status"] = "CREATED";
            oOrder["create_time"] = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture);
            oOrder["links"] = new JArray(new JObject(new JProperty("href", BaseUrl + "v2/checkout/orders/" + sID), new JProperty("rel", "self"), new JProperty("method", "GET")),
                new JObject(new JProperty("href", BaseUrl + "checkoutnow?token=" + sID), new JProperty("rel", "approve"), new JProperty("method", "GET")),
                new JObject(new JProperty("href", BaseUrl + "v2/checkout/orders/" + sID), new JProperty("rel", "update"), new JProperty("method", "PATCH")),
                new JObject(new JProperty("href", BaseUrl + "v2/checkout/orders/" + sID + "/capture"), new JProperty("rel", "capture"), new JProperty("method", "POST")));
            Orders[sID] = oOrder;
            lStatus = 201;
            return oOrder.ToString();
        }

        // Orders API v2: an order (as the buyer approved it in PayPal's own page) is looked up,
        // patched (a purchase unit chosen by its reference_id) and captured: its units then hold a
        // completed capture of their amount.
        string OrderAnswer(string sMethod, string sID, bool bCapture, string sBody, ref int lStatus)
        {
            JObject oOrder;
            if (!Orders.TryGetValue(sID, out oOrder)) return Error(ref lStatus, 404, "RESOURCE_NOT_FOUND");
            if (sMethod == "PATCH")
            {
                foreach (JObject oPatch in JArray.Parse(sBody))
                {
                    Match m = Regex.Match((string)oPatch["path"], "^/purchase_units/@reference_id=='([^']*)'/(\\w+)$");
                    // Only a purchase unit's field addressed by reference_id can be patched here,
                    // and the op is ignored; PayPal also accepts other paths, such as /intent.
                    if (!m.Success) return Error(ref lStatus, 422, "INVALID_PATCH_PATH");
                    foreach (JObject oUnit in oOrder["purchase_units"])
                        if ((string)oUnit["reference_id"] == m.Groups[1].Value) oUnit[m.Groups[2].Value] = oPatch["value"];
                }
                return oOrder.ToString();
            }
            if (sMethod == "POST" && bCapture)
            {
                // PayPal answers this case as UNPROCESSABLE_ENTITY with ORDER_NOT_APPROVED as an
                // issue in details; here the issue itself is the error's name.
                if ((string)oOrder["status"] != "APPROVED") return Error(ref lStatus, 422, "ORDER_NOT_APPROVED");
                oOrder["status"] = "COMPLETED";
                foreach (JObject oUnit in oOrder["purchase_units"])
                    oUnit["payments"] = new JObject(new JProperty("captures", new JArray(new JObject(new JProperty("id", "CAP-" + sID),
                        new JProperty("status", "COMPLETED"), new JProperty("amount", oUnit["amount"].DeepClone())))));
                lStatus = 201;
            }
            return oOrder.ToString();
        }

        public void Dispose()
        {
            moListener.Close();
        }
    }
}
