// Stands for the sign-in service of Microsoft's identity platform (login.microsoftonline.com), a plain
// stand-in of its token endpoint, which 158's EmailClient.gsGetTokenForApplication asks for an OAuth2
// folder's access token: an HttpListener on a free port of 127.0.0.1 that answers the resource-owner
// password grant (a POST of client_id, username, password, scope, grant_type=password) for a client,
// user and password of its own small table with that account's access token (one a run), and every
// other request with an error JSON (HTTP 400); started by the test and the web start (stubs/StandIns).
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Web;
using Newtonsoft.Json.Linq;

namespace IdentityPlatform
{
    public class TokenEndpoint : IDisposable
    {
        // Client ID, user and password of the accounts it signs in, and the token each gets.
        readonly string[][] masAccounts =
        {
            new[] { "5d0a58c1-7e42-4f0b-9c3a-2b6e1f8d4a58", "pop58@example.onmicrosoft.com", "Kennwort58", Guid.NewGuid().ToString("N") },
        };

        readonly HttpListener moListener = new HttpListener();

        /// <summary>The token endpoint's address, e.g. http://127.0.0.1:40123/organizations/oauth2/v2.0/token</summary>
        public string sURL { get; }

        /// <summary>The access token it issues to a user of its table, which a mail server checks a login by; "" for another.</summary>
        public string gsToken(string sUser) =>
            masAccounts.FirstOrDefault(a => string.Equals(a[1], sUser, StringComparison.OrdinalIgnoreCase))?[3] ?? "";

        public TokenEndpoint()
        {
            var oPort = new TcpListener(IPAddress.Loopback, 0);
            oPort.Start();
            string sRoot = "http://127.0.0.1:" + ((IPEndPoint)oPort.LocalEndpoint).Port;
            oPort.Stop();
            sURL = sRoot + "/organizations/oauth2/v2.0/token";
            moListener.Prefixes.Add(sRoot + "/");
            moListener.Start();
            moListener.BeginGetContext(mOnRequest, null);
        }

        void mOnRequest(IAsyncResult oResult)
        {
            HttpListenerContext oContext;
            try { oContext = moListener.EndGetContext(oResult); } catch { return; }
            moListener.BeginGetContext(mOnRequest, null);
            var colForm = HttpUtility.ParseQueryString(new StreamReader(oContext.Request.InputStream, Encoding.UTF8).ReadToEnd());
            string[] asAccount = oContext.Request.HttpMethod != "POST" || colForm["grant_type"] != "password" || string.IsNullOrEmpty(colForm["scope"]) ? null :
                masAccounts.FirstOrDefault(a => a[0] == colForm["client_id"] && string.Equals(a[1], colForm["username"], StringComparison.OrdinalIgnoreCase) && a[2] == colForm["password"]);
            JObject oAnswer = asAccount == null
                ? new JObject { ["error"] = "invalid_grant", ["error_description"] = "The client, user name or password is not known." }
                : new JObject { ["token_type"] = "Bearer", ["scope"] = colForm["scope"], ["expires_in"] = 3599, ["access_token"] = asAccount[3] };
            byte[] ab = Encoding.UTF8.GetBytes(oAnswer.ToString());
            oContext.Response.StatusCode = asAccount == null ? 400 : 200;
            oContext.Response.ContentType = "application/json; charset=utf-8";
            oContext.Response.OutputStream.Write(ab, 0, ab.Length);
            oContext.Response.Close();
        }

        public void Dispose() => moListener.Close();
    }
}
