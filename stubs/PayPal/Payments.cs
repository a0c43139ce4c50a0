// Stands for the PayPal .NET SDK (PayPal.Api, not served as a package): the payment objects of the
// REST API v1 (create, look up, patch, execute a payment; look up a sale) that 082's PayPal PLUS
// elements call, sent as JSON to "endpoint" of the context's Config, else the host of "mode".
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using Newtonsoft.Json;

namespace PayPal
{
    public class ConnectionException : Exception
    {
        public string Response { get; set; }
        public WebExceptionStatus WebExceptionStatus { get; set; }
        public ConnectionException(string sMessage, Exception oInner) : base(sMessage, oInner) { }
    }

    /// <summary>A failed REST call: the answer's body and its error object.</summary>
    public class PaymentsException : ConnectionException
    {
        public PayPal.Api.Error Details { get; set; }
        public PaymentsException(string sMessage, Exception oInner) : base(sMessage, oInner) { }
    }
}

namespace PayPal.Api
{
    public class APIContext
    {
        public string AccessToken { get; set; }
        public Dictionary<string, string> Config { get; set; }
        public Dictionary<string, string> HTTPHeaders { get; set; }
        public APIContext(string accessToken) { AccessToken = accessToken; }
    }

    /// <summary>The SDK's settings of the application; none are configured here.</summary>
    public class ConfigManager
    {
        public static readonly ConfigManager Instance = new ConfigManager();
        /// <summary>
        /// Always returns an empty set, whereas the SDK reads the paypal section of the
        /// application's configuration file.
        /// </summary>
        public Dictionary<string, string> GetProperties() { return new Dictionary<string, string>(); }
    }

    public class PayPalSerializableObject
    {
        public string ConvertToJson()
        {
            return JsonConvert.SerializeObject(this, new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore });
        }
    }

    /// <summary>
    /// Holds only name and message. The SDK's error object also carries fields such as debug_id,
    /// details and information_link, and those are dropped here when a failed answer is read.
    /// </summary>
    public class Error { public string name { get; set; } public string message { get; set; } }

    public class PaymentLink { public string href { get; set; } public string rel { get; set; } public string method { get; set; } }

    /// <summary>
    /// Like the other model classes here, it carries only some of the SDK's fields, so any other
    /// field in an answer is silently dropped when the JSON is deserialized into it.
    /// </summary>
    public class Address : PayPalSerializableObject
    {
        public string line1 { get; set; }
        public string city { get; set; }
        public string postal_code { get; set; }
        public string country_code { get; set; }
        public string phone { get; set; }
    }

    public class ShippingAddress : Address { public string recipient_name { get; set; } }

    public class PayerInfo
    {
        public string email { get; set; }
        public string payer_id { get; set; }
        public string country_code { get; set; }
        public Address billing_address { get; set; }
    }

    public class Payer { public string payment_method { get; set; } public PayerInfo payer_info { get; set; } }

    public class Amount { public string currency { get; set; } public string total { get; set; } }

    public class Item
    {
        public string name { get; set; }
        public string description { get; set; }
        public string quantity { get; set; }
        public string price { get; set; }
        public string sku { get; set; }
        public string currency { get; set; }
    }

    public class ItemList : PayPalSerializableObject
    {
        public List<Item> items { get; set; }
        public ShippingAddress shipping_address { get; set; }
    }

    public class Sale
    {
        public string id { get; set; }
        public string state { get; set; }

        public static Sale Get(APIContext apiContext, string saleId)
        {
            return Payment.Call<Sale>(apiContext, "GET", "/v1/payments/sale/" + Uri.EscapeDataString(saleId), null);
        }
    }

    public class RelatedResources { public Sale sale { get; set; } }

    public class Transaction
    {
        public Amount amount { get; set; }
        public string description { get; set; }
        public string invoice_number { get; set; }
        public string notify_url { get; set; }
        public ItemList item_list { get; set; }
        public List<RelatedResources> related_resources { get; set; }
    }

    public class RedirectUrls { public string return_url { get; set; } public string cancel_url { get; set; } }

    public class PaymentInstruction { public string instruction_type { get; set; } public string reference_number { get; set; } }

    public class PaymentExecution : PayPalSerializableObject { public string payer_id { get; set; } }

    public class Patch { public string op { get; set; } public string path { get; set; } public object value { get; set; } }

    public class PatchRequest : List<Patch>
    {
        public string ConvertToJson() { return JsonConvert.SerializeObject(this, new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore }); }
    }

    public class Payment : PayPalSerializableObject
    {
        public string id { get; set; }
        public string intent { get; set; }
        public string state { get; set; }
        public Payer payer { get; set; }
        public List<Transaction> transactions { get; set; }
        public RedirectUrls redirect_urls { get; set; }
        public PaymentInstruction payment_instruction { get; set; }
        public List<PaymentLink> links { get; set; }

        public Payment Create(APIContext apiContext)
        {
            return Call<Payment>(apiContext, "POST", "/v1/payments/payment", ConvertToJson());
        }

        public static Payment Get(APIContext apiContext, string paymentId)
        {
            return Call<Payment>(apiContext, "GET", "/v1/payments/payment/" + Uri.EscapeDataString(paymentId), null);
        }

        public static void Update(APIContext apiContext, string paymentId, PatchRequest patchRequest)
        {
            Call<Payment>(apiContext, "PATCH", "/v1/payments/payment/" + Uri.EscapeDataString(paymentId), patchRequest.ConvertToJson());
        }

        public static Payment Execute(APIContext apiContext, string paymentId, PaymentExecution paymentExecution)
        {
            return Call<Payment>(apiContext, "POST", "/v1/payments/payment/" + Uri.EscapeDataString(paymentId) + "/execute", paymentExecution.ConvertToJson());
        }

        /// <summary>The link the buyer approves the payment at (rel "approval_url").</summary>
        public string GetApprovalUrl()
        {
            if (links != null)
                foreach (PaymentLink oLink in links)
                    if (oLink.rel == "approval_url") return oLink.href;
            return "";
        }

        internal static T Call<T>(APIContext apiContext, string sMethod, string sPath, string sBody)
        {
            Dictionary<string, string> dicConfig = apiContext.Config ?? new Dictionary<string, string>();
            string sEndpoint, sMode;
            if (!dicConfig.TryGetValue("endpoint", out sEndpoint) || string.IsNullOrEmpty(sEndpoint))
                sEndpoint = dicConfig.TryGetValue("mode", out sMode) && sMode == "live" ? "https://api.paypal.com" : "https://api.sandbox.paypal.com";
            var oRequest = (HttpWebRequest)WebRequest.Create(sEndpoint.TrimEnd('/') + sPath);
            oRequest.Method = sMethod;
            oRequest.Accept = "application/json";
            oRequest.ContentType = "application/json";
            oRequest.Headers.Add("Authorization", apiContext.AccessToken);
            if (apiContext.HTTPHeaders != null)
                foreach (KeyValuePair<string, string> oHeader in apiContext.HTTPHeaders)
                    oRequest.Headers[oHeader.Key] = oHeader.Value;
            try
            {
                if (sBody != null)
                {
                    byte[] abBody = Encoding.UTF8.GetBytes(sBody);
                    using (Stream oStream = oRequest.GetRequestStream())
                        oStream.Write(abBody, 0, abBody.Length);
                }
                using (var oResponse = (HttpWebResponse)oRequest.GetResponse())
                using (var oReader = new StreamReader(oResponse.GetResponseStream()))
                {
                    string sAnswer = oReader.ReadToEnd();
                    return string.IsNullOrEmpty(sAnswer) ? default(T) : JsonConvert.DeserializeObject<T>(sAnswer);
                }
            }
            catch (WebException ex)
            {
                string sAnswer = "";
                if (ex.Response != null)
                    using (var oReader = new StreamReader(ex.Response.GetResponseStream()))
                        sAnswer = oReader.ReadToEnd();
                Error oError = null;
                try { oError = JsonConvert.DeserializeObject<Error>(sAnswer); } catch (JsonException) { }
                throw new PaymentsException(ex.Message, ex) { Response = sAnswer, Details = oError, WebExceptionStatus = ex.Status };
            }
        }
    }
}
