// Stands for the PayPal .NET SDK (PayPal.Api, not served as a package): OAuthTokenCredential (the payment objects are in Payments.cs),
// which gets an access token by client credentials from the configured endpoint.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using Newtonsoft.Json.Linq;

namespace PayPal.Api
{
    public class OAuthTokenCredential
    {
        private readonly string msClientId;
        private readonly string msClientSecret;
        private readonly Dictionary<string, string> mdicConfig;

        public OAuthTokenCredential(string clientId, string clientSecret, Dictionary<string, string> config)
        {
            msClientId = clientId;
            msClientSecret = clientSecret;
            mdicConfig = config ?? new Dictionary<string, string>();
        }

        /// <summary>"endpoint" from the config, else the host of "mode" (live or sandbox).</summary>
        private string msEndpoint()
        {
            string sEndpoint;
            if (mdicConfig.TryGetValue("endpoint", out sEndpoint) && !string.IsNullOrEmpty(sEndpoint))
                return sEndpoint.TrimEnd('/');
            string sMode;
            mdicConfig.TryGetValue("mode", out sMode);
            return sMode == "live" ? "https://api.paypal.com" : "https://api.sandbox.paypal.com";
        }

        /// <summary>Returns the token as "TokenType AccessToken", e.g. "Bearer A21AA...".</summary>
        public string GetAccessToken()
        {
            var oRequest = (HttpWebRequest)WebRequest.Create(msEndpoint() + "/v1/oauth2/token");
            oRequest.Method = "POST";
            oRequest.ContentType = "application/x-www-form-urlencoded";
            oRequest.Accept = "application/json";
            oRequest.Headers.Add("Authorization", "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(msClientId + ":" + msClientSecret)));
            byte[] abBody = Encoding.ASCII.GetBytes("grant_type=client_credentials");
            using (Stream oStream = oRequest.GetRequestStream())
                oStream.Write(abBody, 0, abBody.Length);
            using (var oResponse = (HttpWebResponse)oRequest.GetResponse())
            using (var oReader = new StreamReader(oResponse.GetResponseStream()))
            {
                JObject oJson = JObject.Parse(oReader.ReadToEnd());
                return (string)oJson["token_type"] + " " + (string)oJson["access_token"];
            }
        }
    }
}
