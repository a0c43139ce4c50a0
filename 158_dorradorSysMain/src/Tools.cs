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
        /// <summary>
        /// Checks a new password against the password rules of the general properties (minimum
        /// length, digits, letters, special characters), as the portal's login checks them; sMsg
        /// tells the first rule broken.
        /// </summary>
        public static bool gbCheckPasswordSecurity(ClientInfo oClientInfo, string sPassword, ref string sMsg)
        {
            int lLength = GeneralProperties.glGetGeneralProperty(oClientInfo, "CMSSecurity_PasswordLength", 0);
            if (lLength > 0 && sPassword.Length < lLength)
            {
                sMsg = Dictionary.gsTranslate(oClientInfo, "Das Kennwort muss mindestens $1 Zeichen lang sein").Replace("$1", lLength.ToString());
                return false;
            }
            string sRule = null;
            if (GeneralProperties.glGetGeneralProperty(oClientInfo, "CMSSecurity_UseNumbers", 0) != 0 && !System.Linq.Enumerable.Any(sPassword, c => c >= '0' && c <= '9'))
                sRule = "Das Kennwort muss mindestens eine Zahl enthalten";
            else if (GeneralProperties.glGetGeneralProperty(oClientInfo, "CMSSecurity_UseAlpha", 0) != 0 && !System.Linq.Enumerable.Any(sPassword, c => (c >= 'a' && c <= 'z') || (c >= 'A' && c <= 'Z')))
                sRule = "Das Kennwort muss mindestens einen Buchstaben enthalten";
            else if (GeneralProperties.glGetGeneralProperty(oClientInfo, "CMSSecurity_UseSpecialChars", 0) != 0 && !System.Linq.Enumerable.Any(sPassword, c => !char.IsLetterOrDigit(c) || c > 'z'))
                sRule = "Das Kennwort muss mindestens ein Sonderzeichen enthalten";
            if (sRule == null) return true;
            sMsg = Dictionary.gsTranslate(oClientInfo, sRule);
            return false;
        }

        /// <summary>
        /// Logs a user in from the server (a web shop or impersonation) as the login page does: the
        /// licence check builds the client info (License.gbCreateClientInfo) and opens the database
        /// (License.gbSetClientInfoDatabase), then gbLogin goes on behind it with the division,
        /// booking date and language (tdUserLanguages.LanguageInternalID, 0: the user's) given
        /// (bNoEvents: without the workplace start); null when refused.
        /// </summary>
        public static ClientInfo goLoginUser(string sUser, string sPwd, string sDatabase, string sAppName, int lDivisionNr, System.DateTime dtBookingDate, int lLanguage, bool bNoEvents = false)
        {
            string sClientInfo = "", sErrMsg = "", sSysUser = "";
            if (!dorrador.Sys.License.License.gbCreateClientInfo(ref sClientInfo, sUser, sPwd, sAppName, ref sErrMsg, ref sSysUser)) return null;
            // The database's user count leaves the shop's sessions out by the user of the client info.
            sClientInfo = ClientInfoMethods.gsSetClientInfoValue(sClientInfo, Data.PublicEnums.wfEnumClientInfo.wfClientInfoUser, sUser);
            if (!dorrador.Sys.License.License.gbSetClientInfoDatabase(ref sClientInfo, sDatabase, sAppName, ref sErrMsg)) return null;
            ClientInfo oClientInfo = new ClientInfo { sClientInfo = sClientInfo, sAppName = sAppName };
            string sLanguage = lLanguage == 0 ? "" : DataMethods.gsGetDBValuePQ(oClientInfo, "LanguageID", "tdUserLanguages", "LanguageInternalID=@ID", new QueryParams("ID", lLanguage), "");
            return gbLogin(oClientInfo, sUser, sPwd, lDivisionNr, dtBookingDate, sLanguage, ref sErrMsg, bNoEvents) ? oClientInfo : null;
        }

        /// <summary>
        /// The login behind the licence, on the client info that License.gbCreateClientInfo and
        /// gbSetClientInfoDatabase built: the user and password (ClientInfoMethods.gbSetUser), the
        /// division (where 0, the first of tdDivisions), the booking date (where none, today), its
        /// period and the language (where given; else the user's), then the new session
        /// (ClientLogin.gbInitLogin), whose workplace start (Workplace/WorkplaceStart, as 033's
        /// template import raises it) runs unless bNoEvents; false with sErrMsg when refused.
        /// </summary>
        public static bool gbLogin(ClientInfo oClientInfo, string sUser, string sPwd, int lDivisionNr, System.DateTime dtBookingDate, string sLanguage, ref string sErrMsg, bool bNoEvents = false)
        {
            if (!ClientInfoMethods.gbSetUser(oClientInfo, sUser, sPwd, ref sErrMsg)) return false;
            if (lDivisionNr == 0) lDivisionNr = DataMethods.glGetDBValue(oClientInfo, "MIN(DivisionID)", "tdDivisions", "", 0);
            if (dtBookingDate == DataTypeFunctions.dtNull) dtBookingDate = System.DateTime.Today;
            string sClientInfo = ClientInfoMethods.gsSetClientInfoValue(oClientInfo.sClientInfo, Data.PublicEnums.wfEnumClientInfo.wfClientInfoDivisionNr, lDivisionNr.ToString());
            sClientInfo = ClientInfoMethods.gsSetClientInfoValue(sClientInfo, Data.PublicEnums.wfEnumClientInfo.wfClientInfoBookingDate, dtBookingDate.ToString("yyyyMMdd"));
            sClientInfo = ClientInfoMethods.gsSetClientInfoValue(sClientInfo, Data.PublicEnums.wfEnumClientInfo.wfClientInfoFinancialPeriod, Period.glDate2Period(oClientInfo, dtBookingDate).ToString());
            if (!string.IsNullOrEmpty(sLanguage)) sClientInfo = ClientInfoMethods.gsSetClientInfoValue(sClientInfo, Data.PublicEnums.wfEnumClientInfo.wfClientInfoLanguage, sLanguage);
            oClientInfo.sClientInfo = sClientInfo;
            if (!ClientLogin.gbInitLogin(oClientInfo)) return false;
            if (!bNoEvents) SysEvents.gbRaiseBeforeEvent(oClientInfo, "Workplace", "WorkplaceStart");
            return true;
        }

        /// <summary>
        /// The session of a business-link access area: the user it works as is a setting of the
        /// application (registry Options[/AppName]/BusinessLink/&lt;area&gt;: User and Pwd, encrypted
        /// like SysUser and SysPwd), logged in like any user through the licence check; null when
        /// the area is not set up or the login is refused.
        /// </summary>
        public static ClientInfo goBusinessLinkAccess(string sAccessArea, string sAppName)
        {
            string sKey = "Options" + (string.IsNullOrEmpty(sAppName) ? "" : "/" + sAppName) + "/BusinessLink/" + sAccessArea;
            string sUser = "", sPwd = "";
            if (string.IsNullOrEmpty(sAccessArea) || !RegistryFunctions.gbGetRegistryValueString(sKey, "User", ref sUser, true) || sUser == "") return null;
            RegistryFunctions.gbGetRegistryValueString(sKey, "Pwd", ref sPwd, true);
            return goLoginUser(StringFunctions.gsDecryptString(sUser), StringFunctions.gsDecryptString(sPwd), "", sAppName, 0, System.DateTime.Today, 0, true);
        }

        /// <summary>
        /// Creates sTypeName of assembly sAssemblyName and calls its method sMethod with the client
        /// info and sParam; false with sError set when that fails or the method returns false.
        /// </summary>
        public static bool gbExecuteMethod(ClientInfo oClientInfo, string sAssemblyName, string sTypeName, string sMethod, string sParam, ref string sError)
        {
            try
            {
                object o = BasicFunctions.CreateObject(sAssemblyName, sTypeName);
                object oRet = o.GetType().GetMethod(sMethod).Invoke(o, new object[] { oClientInfo, sParam });
                return !(oRet is bool) || (bool)oRet;
            }
            catch (System.Exception ex)
            {
                sError = (ex.InnerException ?? ex).Message;
                return false;
            }
        }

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
