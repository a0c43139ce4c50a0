// Stands for the OpenStreetMap Nominatim search service (nominatim.openstreetmap.org, outside):
// an HTTP server on 127.0.0.1 that answers /search?format=xml&q=... from its own address table,
// with the first place found or an empty result.
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Web;

namespace Geocoder
{
    public class GeocoderServer : IDisposable
    {
        // The addresses it knows (query text as 036 sends it: street, postal code and city), with
        // latitude and longitude.
        static readonly Dictionary<string, string[]> mdicAddresses = new Dictionary<string, string[]>(StringComparer.OrdinalIgnoreCase)
        {
            ["Musterstrasse 1,10115 Berlin"] = new[] { "52.5321", "13.3849" },
            ["10115 Berlin"] = new[] { "52.5323", "13.3846" },
            ["Marienplatz 1,80331 Muenchen"] = new[] { "48.1372", "11.5755" },
        };

        readonly HttpListener moListener = new HttpListener();

        /// <summary>The server's address, e.g. http://127.0.0.1:40123</summary>
        public string sURL { get; }

        public GeocoderServer()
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

        void mOnRequest(IAsyncResult oResult)
        {
            HttpListenerContext oContext;
            try { oContext = moListener.EndGetContext(oResult); } catch { return; }
            moListener.BeginGetContext(mOnRequest, null);
            string sQuery = HttpUtility.ParseQueryString(oContext.Request.Url.Query)["q"] ?? "";
            string sPlace = mdicAddresses.TryGetValue(sQuery.Trim(), out var asLatLon)
                ? "<place place_id=\"1\" lat=\"" + asLatLon[0] + "\" lon=\"" + asLatLon[1] + "\"/>" : "";
            byte[] ab = Encoding.UTF8.GetBytes("<?xml version=\"1.0\" encoding=\"UTF-8\"?><searchresults querystring=\"" +
                HttpUtility.HtmlAttributeEncode(sQuery) + "\">" + sPlace + "</searchresults>");
            oContext.Response.ContentType = "text/xml; charset=UTF-8";
            oContext.Response.OutputStream.Write(ab, 0, ab.Length);
            oContext.Response.Close();
        }

        public void Dispose() => moListener.Close();
    }
}
