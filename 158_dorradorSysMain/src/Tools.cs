using System.Web;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.Sys.Main
{
    /// <summary>
    /// The user interface version (setting UIVersion) and the browser of the current request, which
    /// the pages keep in the session cache (General/Request/Object).
    /// </summary>
    public class Tools
    {
        public static int glGetUIVersion(ClientInfo oClientInfo)
        {
            return DataTypeFunctions.glCInt(Settings.gsGetSetting(oClientInfo, "UIVersion", ""));
        }

        public static bool gbIsFireFox(ClientInfo oClientInfo)
        {
            return msUserAgent(oClientInfo).Contains("Firefox/");
        }

        /// <summary>Internet Explorer 11, the newest (Trident/7).</summary>
        public static bool gbIsIENew(ClientInfo oClientInfo)
        {
            return msUserAgent(oClientInfo).Contains("Trident/7");
        }

        public static bool gbIsEdge(ClientInfo oClientInfo)
        {
            return msUserAgent(oClientInfo).Contains("Edge/");
        }

        /// <summary>Internet Explorer of any version (MSIE, or Trident up to 11).</summary>
        public static bool gbIsIE(ClientInfo oClientInfo)
        {
            string sAgent = msUserAgent(oClientInfo);
            return sAgent.Contains("MSIE ") || sAgent.Contains("Trident/");
        }

        public static bool gbIsIEAny(ClientInfo oClientInfo)
        {
            return gbIsIE(oClientInfo);
        }

        public static bool gbIsSafariNew(ClientInfo oClientInfo)
        {
            string sAgent = msUserAgent(oClientInfo);
            return sAgent.Contains("Safari/") && !sAgent.Contains("Chrome/") && !sAgent.Contains("Edge/");
        }

        public static bool gbIsMac(ClientInfo oClientInfo)
        {
            return msUserAgent(oClientInfo).Contains("Macintosh");
        }

        private static string msUserAgent(ClientInfo oClientInfo)
        {
            var oRequest = oClientInfo.oSessionCache.gvntGetValue("General", "Request", "Object", null) as HttpRequest;
            return (oRequest == null ? null : oRequest.UserAgent) ?? "";
        }
    }
}
