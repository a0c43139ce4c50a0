using System.IO;
using System.Runtime.InteropServices;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.FrontendApp.WebPortal.Base
{
    /// <summary>
    /// The portal's shared functions: the visitor's portal parameters (client values
    /// "WebPortalParams_" + name, a value of the request taking the lead), element and page texts,
    /// document and image paths, record rights.
    /// </summary>
    public class Toolfunctions
    {
        const string csParamPrefix = "WebPortalParams_";

        public static string gsGetWebPortalParam(PortalInfo oPortalInfo, string sName)
        {
            string sValue = oPortalInfo.oRequest.QueryString[sName] ?? oPortalInfo.oRequest.Form[sName];
            if (sValue != null) return sValue;
            return ClientValues.gsGetClientValue(oPortalInfo.oClientInfo, csParamPrefix + sName, "");
        }

        public static int glGetWebPortalParam(PortalInfo oPortalInfo, string sName)
        {
            return DataTypeFunctions.glCInt(gsGetWebPortalParam(oPortalInfo, sName));
        }

        public static bool gbSetWebPortalParam(PortalInfo oPortalInfo, string sName, object vntValue)
        {
            return ClientValues.gbSetClientValue(oPortalInfo.oClientInfo, csParamPrefix + sName, DataTypeFunctions.gsCStr(vntValue));
        }

        /// <summary>An element's text in the portal's language, else its text for all languages.</summary>
        public static string gsGetElementText(PortalInfo oPortalInfo, int lElementID, string sTextName, bool bEdit = false)
        {
            return BaseUpdates.EditTools.gsGetElementText(oPortalInfo.oClientInfo, lElementID, sTextName, oPortalInfo.sLanguage, bEdit);
        }

        public static string gsGetPageText(PortalInfo oPortalInfo, int lPageID, string sField, bool bEdit)
        {
            string sText = DataMethods.gsGetDBValuePQ(oPortalInfo.oClientInfo, sField, "tdWPPages", "PageID=@PageID", new QueryParams("PageID", lPageID));
            return Dictionary.gsTranslateUserLanguage(oPortalInfo.oClientInfo, sText, oPortalInfo.sLanguage);
        }

        /// <summary>The portal's address: absolute (scheme and host of the request) or from the web root.</summary>
        static string msGetPortalRoot(PortalInfo oPortalInfo, bool bSSL, bool bAbsolute)
        {
            string sRoot = oPortalInfo.oClientInfo.sWebPageRoot + "/webportal/" + oPortalInfo.sPortalName;
            if (!bAbsolute) return sRoot;
            return (bSSL ? "https://" : "http://") + oPortalInfo.oRequest.Url.Authority + sRoot;
        }

        public static string gsGetImagePath(PortalInfo oPortalInfo, bool bRelative, bool bSSL = false)
        {
            return msGetPortalRoot(oPortalInfo, bSSL, !bRelative) + "/images";
        }

        /// <summary>
        /// The address under which the portal serves a document, with its file extension; empty
        /// when the document does not exist. It is absolute when asked for, and always for a portal
        /// with absolute links, whose callers pass bSSL as the portal's SSL and bFullyQualified false.
        /// </summary>
        public static string gsGetDocumentPortalPath(PortalInfo oPortalInfo, bool bSSL, int lDocumentID, [Optional] bool allowMainPageAccess,
            [Optional, DefaultParameterValue("")] string sFileName, [Optional] ref string fileExtension,
            [Optional, DefaultParameterValue("")] string sSize, [Optional] bool bFullyQualified)
        {
            string sPath = DataMethods.gsGetDBValuePQ(oPortalInfo.oClientInfo, "DocumentPath", "tdDocuments", "DocumentID=@DocumentID",
                new QueryParams("DocumentID", lDocumentID));
            if (string.IsNullOrEmpty(sPath)) return "";
            fileExtension = Path.GetExtension(sPath.Replace('\\', '/'));
            if (string.IsNullOrEmpty(sFileName)) sFileName = lDocumentID.ToString() + fileExtension;
            return msGetPortalRoot(oPortalInfo, bSSL, bFullyQualified || oPortalInfo.bUseAbsoluteLinks) + "/documents/" + lDocumentID.ToString() + "/" + sFileName;
        }

        /// <summary>A document's alternative text in the portal's language, else (when forced) its description.</summary>
        public static string gsGetDocumentAltText(PortalInfo oPortalInfo, int lDocumentID, string sLanguage = "", bool forceAltText = false, string altReplacment = "")
        {
            var oParams = new QueryParams("DocumentID", lDocumentID);
            oParams.AddParamString("LanguageID", string.IsNullOrEmpty(sLanguage) ? oPortalInfo.sLanguage : sLanguage);
            string sAlt = DataMethods.gsGetDBValuePQ(oPortalInfo.oClientInfo, "AltText", "tdWPDocumentAltTexts", "DocumentID=@DocumentID AND LanguageID=@LanguageID", oParams);
            if (sAlt == "" && forceAltText)
            {
                sAlt = altReplacment;
                if (sAlt == "") sAlt = DataMethods.gsGetDBValuePQ(oPortalInfo.oClientInfo, "DocumentDesc", "tdDocuments", "DocumentID=@DocumentID", new QueryParams("DocumentID", lDocumentID));
            }
            return sAlt;
        }

        /// <summary>
        /// Whether the visitor may see a record: a record with rows in tdWPRecordPermissions is
        /// open only to a login whose permission groups name one of them; one without rows to all.
        /// </summary>
        public static bool gbCheckRights(PortalInfo oPortalInfo, int lRecordID, wfEnumRecordEntityIDs nEntity)
        {
            var oParams = new QueryParams("EntityID", (int)nEntity);
            oParams.AddParamInt("RecordID", lRecordID);
            FastRecordset frs = DataMethods.gfrsGetFastRecordsetPQ(oPortalInfo.oClientInfo, "PermissionGroup", "tdWPRecordPermissions",
                "EntityID=@EntityID AND RecordID=@RecordID", oParams);
            if (frs == null || frs.EOF) return true;
            string sGroups = ";" + oPortalInfo.oLogInInfo.sPermissionGroups + ";";
            while (!frs.EOF)
            {
                if (oPortalInfo.oLogInInfo.bLoggedIn && sGroups.Contains(";" + frs[0].sValue + ";")) return true;
                frs.MoveNext();
            }
            return false;
        }

        /// <summary>
        /// Whether a page or element with a show condition is shown: the handlers of the before-event
        /// WebPortal/ShowCondition (tsSysEvents) decide by the object's property Show; shown when none says no.
        /// </summary>
        public static bool gbCheckShowCondition(PortalInfo oPortalInfo, int lConditionID, int lElementID, int lPageID)
        {
            var oCondition = new DynamicObject();
            oCondition.set_Prop("PortalInfo", oPortalInfo);
            oCondition.set_Prop("ConditionID", lConditionID);
            oCondition.set_Prop("ElementID", lElementID);
            oCondition.set_Prop("PageID", lPageID);
            SysEvents.gbRaiseBeforeEventObject(oPortalInfo.oClientInfo, "WebPortal", "ShowCondition", lConditionID.ToString(), oCondition);
            return oCondition.get_bProp("Show", true);
        }

        /// <summary>The CSS class of an element's part, from its property "Class" + part.</summary>
        public static string gsGetClassName(DynamicObject oProps, string sPart)
        {
            return oProps.get_sProp("Class" + sPart, "");
        }

        /// <summary>An information text for the visitor, shown by the page after drawing.</summary>
        public static bool gbSetInfoText(PortalInfo oPortalInfo, string sText)
        {
            return gbSetWebPortalParam(oPortalInfo, "InfoText", sText);
        }
    }

    public class Links
    {
        /// <summary>
        /// The address of a portal page: the portal page of the web start with its parameters; a link
        /// with an element runs that element's command on the page (as its posted form does). An
        /// absolute link (one called from outside, e.g. PayPal's return) has the scheme by bSSL and
        /// the request's host, with bWebRootName the web root the settings name (WebRootName, WebRootNameSSL).
        /// </summary>
        public static string gsGetPageLink(PortalInfo oPortalInfo, int lPageID, int lProductID = 0, bool bSSL = false, string sAddURLParams = "",
            int lElementID = 0, int lTextID = 0, int lCatalogID = 0, string sAnchor = "", bool bAbsolute = false, bool bWebRootName = false)
        {
            string sRoot = !bAbsolute ? oPortalInfo.oClientInfo.sWebPageRoot : bWebRootName ? SysOptions.get_sWebRootName(bSSL, oPortalInfo.oClientInfo.sAppName)
                : (bSSL ? "https://" : "http://") + oPortalInfo.oRequest.Url.Authority + oPortalInfo.oClientInfo.sWebPageRoot;
            string sLink = sRoot + "/Portal.aspx?ClientID=" + oPortalInfo.oClientInfo.sClientID +
                "&PortalID=" + oPortalInfo.lPortalID.ToString() + "&PageID=" + lPageID.ToString();
            if (lElementID != 0) sLink += "&txtWebPortalCmd=" + lElementID.ToString();
            if (lProductID != 0) sLink += "&ProductID=" + lProductID.ToString();
            if (lTextID != 0) sLink += "&TextID=" + lTextID.ToString();
            if (lCatalogID != 0) sLink += "&CurrentCatalogID=" + lCatalogID.ToString();
            if (!string.IsNullOrEmpty(sAddURLParams)) sLink += "&" + sAddURLParams.TrimStart('&', '?');
            if (!string.IsNullOrEmpty(sAnchor)) sLink += "#" + sAnchor;
            return sLink;
        }
    }
}
