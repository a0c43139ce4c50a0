// Stands for the IP-location service that 139 asks for a visitor's country (ip-api.com, outside):
// an HTTP server on 127.0.0.1 that answers /xml/<IPv4 address> from its own table of address
// ranges with the country code of the range that holds it, or with status fail for an address in
// none of them.
using System;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace IpLocation
{
    public class IpLocationServer : IDisposable
    {
        // The ranges it knows: first and last address, country code.
        static readonly string[][] maRanges =
        {
            new[] { "5.9.0.0", "5.9.255.255", "DE" },
            new[] { "62.210.0.0", "62.210.255.255", "FR" },
            new[] { "80.120.0.0", "80.123.255.255", "AT" },
            new[] { "195.186.0.0", "195.186.255.255", "CH" },
        };

        readonly HttpListener moListener = new HttpListener();

        /// <summary>The server's address, e.g. http://127.0.0.1:40123</summary>
        public string sURL { get; }

        public IpLocationServer()
        {
            var oPort = new TcpListener(IPAddress.Loopback, 0);
            oPort.Start();
            int lPort = ((IPEndPoint)oPort.LocalEndpoint).Port;
            oPort.Stop();
            sURL = "http://127.0.0.1:" + lPort;
            moListener.Prefixes.Add(sURL + "/");
            moListener.Start();
            moListener.BeginGetContext(mOnRequest, null);
        }

        // An IPv4 address as a number, -1 for anything else.
        static long mlAddress(string sIP)
        {
            return IPAddress.TryParse(sIP, out var oIP) && oIP.AddressFamily == AddressFamily.InterNetwork
                ? oIP.GetAddressBytes().Aggregate(0L, (l, b) => l * 256 + b) : -1;
        }

        void mOnRequest(IAsyncResult oResult)
        {
            HttpListenerContext oContext;
            try { oContext = moListener.EndGetContext(oResult); } catch { return; }
            moListener.BeginGetContext(mOnRequest, null);
            string sPath = oContext.Request.Url.AbsolutePath;
            long lIP = sPath.StartsWith("/xml/") ? mlAddress(Uri.UnescapeDataString(sPath.Substring(5))) : -1;
            string[] asRange = maRanges.FirstOrDefault(a => lIP >= mlAddress(a[0]) && lIP <= mlAddress(a[1]));
            string sAnswer = lIP < 0 ? "<status>fail</status><message>invalid query</message>"
                : asRange == null ? "<status>fail</status><message>unknown range</message>"
                : "<status>success</status><countryCode>" + asRange[2] + "</countryCode>";
            byte[] ab = Encoding.UTF8.GetBytes("<?xml version=\"1.0\" encoding=\"UTF-8\"?><query>" + sAnswer + "</query>");
            oContext.Response.ContentType = "text/xml; charset=UTF-8";
            oContext.Response.OutputStream.Write(ab, 0, ab.Length);
            oContext.Response.Close();
        }

        public void Dispose() => moListener.Close();
    }
}
