/*
 * Collects the state of one portal request. The constructor reads the portal's name, language,
 * link mode and XHTML flag from tdWPPortals, falls back to the client's current language, takes
 * the SSL flag from the request and then loads the visitor's login through LogInInfo.bLoad. Drawn
 * elements add script includes to two lists, each entry kept once. LogInInfo reads the contact ID
 * from a client value, and 0 means no visitor is logged in.
 */
using System.Collections.Generic;
using System.Web;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.FrontendApp.WebPortal.Base
{
    /// <summary>
    /// The state of one portal request: the session's ClientInfo, the portal (row of tdWPPortals),
    /// the visitor's login and the scripts the drawn elements ask for.
    /// </summary>
    public class PortalInfo
    {
        public ClientInfo oClientInfo;
        public HttpRequest oRequest;
        public LogInInfo oLogInInfo = new LogInInfo();
        public int lPortalID;
        public string sPortalName = "";
        public string sLanguage = "";
        public string sLabelTag = "label";
        public string sDocType = "";
        public string sRedirectLink = "";
        /// <summary>A page the visitor is sent to after a posted form's commands (0: stay).</summary>
        public int lTargetPage;
        public int lLogID;
        public int lRobotKey;
        public bool bSSL;
        public bool bUseAbsoluteLinks;
        public bool bXHTML;
        public bool bUseCookies = true;
        public bool bInEditMode;
        public bool bEditorialMode;
        public List<string> CollectionHeaderScriptIncldues = new List<string>();
        public List<string> CollectionBodyEndScriptIncldues = new List<string>();

        public PortalInfo(ClientInfo oClientInfo, int lPortalID, HttpRequest oRequest)
        {
            this.oClientInfo = oClientInfo;
            this.lPortalID = lPortalID;
            this.oRequest = oRequest ?? new HttpRequest("", "http://127.0.0.1/", "");
            FastRecordset frs = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "PortalName,PortalLanguage,UseAbsoluteLinks,XHTML",
                "tdWPPortals", "PortalID=@PortalID", new QueryParams("PortalID", lPortalID));
            // For an unknown portal the defaults stay: empty name and language, both flags false.
            if (frs != null && !frs.EOF)
            {
                sPortalName = frs[0].sValue;
                sLanguage = frs[1].sValue;
                bUseAbsoluteLinks = frs[2].bValue;
                bXHTML = frs[3].bValue;
            }
            // An empty portal language, whether missing or blank, takes the client's current
            // language.
            if (sLanguage == "") sLanguage = oClientInfo.oClientProperties.sCurrentLanguage;
            bSSL = this.oRequest.IsSecureConnection;
            oLogInInfo.bLoad(oClientInfo);
        }

        public bool gbAddHeaderScriptInclude(string sInclude)
        {
            // A repeated include is ignored, so the first order of addition is kept; the result is
            // always true.
            if (!CollectionHeaderScriptIncldues.Contains(sInclude)) CollectionHeaderScriptIncldues.Add(sInclude);
            return true;
        }

        public bool gbAddBodyEndScriptInclude(string sInclude)
        {
            if (!CollectionBodyEndScriptIncldues.Contains(sInclude)) CollectionBodyEndScriptIncldues.Add(sInclude);
            return true;
        }
    }

    /// <summary>The portal visitor's login, kept with the session as client values.</summary>
    public class LogInInfo
    {
        public bool bLoggedIn;
        public int lAddressID;
        public int lContactID;
        public int lCustomerID;
        public int lRepresentativeID;
        public string sPermissionGroups = "";

        public bool bLoad(ClientInfo oClientInfo)
        {
            // An absent client value reads as 0, which means not logged in; the method then
            // returns true without a query.
            lContactID = ClientValues.glGetClientValue(oClientInfo, "WebPortalLogin_ContactID", 0);
            bLoggedIn = lContactID != 0;
            if (!bLoggedIn) return true;
            FastRecordset frs = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "AddressID,PermissionGroups", "tdContacts",
                "ContactID=@ContactID", new QueryParams("ContactID", lContactID));
            // A contact ID without a tdContacts row returns false, with bLoggedIn still true and
            // the address left at 0.
            if (frs == null || frs.EOF) return false;
            lAddressID = frs[0].lValue;
            sPermissionGroups = frs[1].sValue;
            // The customer is found through the contact's address, not through the contact itself.
            lCustomerID = DataMethods.glGetDBValuePQ(oClientInfo, "CustomerID", "tdCustomers", "AddressID=@AddressID",
                new QueryParams("AddressID", lAddressID));
            return true;
        }
    }
}
