using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.FrontendApp.WebPortal.Base
{
    /// <summary>
    /// A portal page (row of tdWPPages): makes its elements by the assembly and class of their
    /// type (tdWPElementTypes) and draws them in the order of ElementIndex, children inside their
    /// parents. Served by the web start as Portal.aspx?ClientID=..&amp;PortalID=..&amp;PageID=..;
    /// a posted form (or a link with txtWebPortalCmd) first runs the command of the element that posted it.
    /// </summary>
    public class WPPage : System.Web.UI.Page
    {
        public int lCurrentPageID;
        public PortalInfo oPortalInfo;
        /// <summary>Drawn outside a portal request (e.g. as a mail's body).</summary>
        public bool bExternalMode;

        public bool bInit(PortalInfo oPortalInfo, int lPageID)
        {
            this.oPortalInfo = oPortalInfo;
            lCurrentPageID = lPageID;
            return DataMethods.gbDBExistsPQ(oPortalInfo.oClientInfo, "PageID", "tdWPPages", "PageID=@PageID AND PortalID=@PortalID",
                mParams(lPageID, oPortalInfo.lPortalID));
        }

        static QueryParams mParams(int lPageID, int lPortalID)
        {
            var oParams = new QueryParams("PageID", lPageID);
            oParams.AddParamInt("PortalID", lPortalID);
            return oParams;
        }

        /// <summary>Makes the element of a row of tdWPElements; null when its type can't be made.</summary>
        public WPElement goCreateElement(int lElementID)
        {
            FastRecordset frs = DataMethods.gfrsGetFastRecordsetPQ(oPortalInfo.oClientInfo, "E.ElementName,T.AssemblyName,T.ClassName",
                "tdWPElements E INNER JOIN tdWPElementTypes T ON T.ElementTypeID=E.ElementTypeID", "E.ElementID=@ElementID",
                new QueryParams("ElementID", lElementID));
            if (frs == null || frs.EOF) return null;
            WPElement oElement;
            try
            {
                oElement = BasicFunctions.CreateObject(frs[1].sValue, frs[2].sValue) as WPElement;
            }
            catch (Exception ex)
            {
                oPortalInfo.oClientInfo.oErrors.bAdd(ex.Message);
                return null;
            }
            if (oElement == null) return null;
            oElement.bInit(oPortalInfo, this, lElementID, frs[0].sValue);
            return oElement;
        }

        public bool bDrawElement(FastString osHTML, int lElementID)
        {
            WPElement oElement = goCreateElement(lElementID);
            if (oElement == null) return false;
            return oElement.bDraw(osHTML);
        }

        /// <summary>Draws the allowed elements of this page under a parent (0: the page's top level).</summary>
        public bool bDrawElements(FastString osHTML, int lParentElement)
        {
            bool bOK = true;
            foreach (int lElementID in mlaGetElements(lParentElement))
                if (WPElement.gbElementIsAllowed(oPortalInfo, lElementID) && !bDrawElement(osHTML, lElementID)) bOK = false;
            return bOK;
        }

        int[] mlaGetElements(int lParentElement)
        {
            var oParams = mParams(lCurrentPageID, oPortalInfo.lPortalID);
            oParams.AddParamInt("ParentElement", lParentElement);
            string sClause = lParentElement == 0 ? "PageID=@PageID AND ParentElement=0" : "ParentElement=@ParentElement";
            FastRecordset frs = DataMethods.gfrsGetFastRecordsetPQ(oPortalInfo.oClientInfo, "ElementID", "tdWPElements", sClause, oParams, "", "ElementIndex,ElementID");
            var la = new System.Collections.Generic.List<int>();
            while (frs != null && !frs.EOF)
            {
                la.Add(frs[0].lValue);
                frs.MoveNext();
            }
            return la.ToArray();
        }

        /// <summary>
        /// Whether an element belongs to this page's portal and the visitor may see it, as
        /// bDrawElements draws it: it and each parent up its ParentElement chain allowed (gbElementIsAllowed).
        /// </summary>
        public bool bElementIsAllowed(int lElementID)
        {
            var oParams = mParams(lCurrentPageID, oPortalInfo.lPortalID);
            oParams.AddParamInt("ElementID", lElementID);
            if (!DataMethods.gbDBExistsPQ(oPortalInfo.oClientInfo, "ElementID", "tdWPElements", "ElementID=@ElementID AND PortalID=@PortalID", oParams)) return false;
            for (; lElementID != 0; lElementID = DataMethods.glGetDBValuePQ(oPortalInfo.oClientInfo, "ParentElement", "tdWPElements", "ElementID=@ElementID", new QueryParams("ElementID", lElementID)))
                if (!WPElement.gbElementIsAllowed(oPortalInfo, lElementID)) return false;
            return true;
        }

        /// <summary>
        /// Runs the command of the element that posted the form (its ID in the field
        /// txtWebPortalCmd, of the form or the link) when the visitor may see it (bElementIsAllowed):
        /// a link may name the element with another page (PayPal Express's return names its success page).
        /// </summary>
        public bool bExecuteCommand(int lElementID)
        {
            if (!bElementIsAllowed(lElementID)) return false;
            WPElement oElement = goCreateElement(lElementID);
            return oElement != null && oElement.bExecuteCmd();
        }

        /// <summary>
        /// The whole page: its elements, then the scripts they asked for in the head and at the body's end;
        /// the info text and the visitor's messages (the session's errors) before the elements.
        /// </summary>
        public bool bDrawPage(FastString osHTML)
        {
            var osBody = new FastString();
            bool bOK = bDrawElements(osBody, 0);
            string sInfo = Toolfunctions.gsGetWebPortalParam(oPortalInfo, "InfoText");
            string sErrors = bExternalMode ? "" : oPortalInfo.oClientInfo.oErrors.sErrText().TrimEnd();
            osHTML.bAppend("<!DOCTYPE html>\r\n<html><head><meta charset=\"utf-8\" /><title>");
            osHTML.bAppend(System.Web.HttpUtility.HtmlEncode(Toolfunctions.gsGetPageText(oPortalInfo, lCurrentPageID, "PageDesc", false)));
            osHTML.bAppend("</title>");
            foreach (string sInclude in oPortalInfo.CollectionHeaderScriptIncldues) osHTML.bAppend(msInclude(sInclude));
            osHTML.bAppend("</head><body>");
            if (!string.IsNullOrEmpty(sInfo))
            {
                osHTML.bAppend("<div class=\"wfInfoText\">" + System.Web.HttpUtility.HtmlEncode(sInfo) + "</div>");
                Toolfunctions.gbSetWebPortalParam(oPortalInfo, "InfoText", "");
            }
            if (!string.IsNullOrEmpty(sErrors))
                osHTML.bAppend("<div class=\"wfErrorText\">" + System.Web.HttpUtility.HtmlEncode(sErrors).Replace("\r\n", "<br />") + "</div>");
            osHTML.bAppend(osBody.sString);
            foreach (string sInclude in oPortalInfo.CollectionBodyEndScriptIncldues) osHTML.bAppend(msInclude(sInclude));
            osHTML.bAppend("</body></html>");
            return bOK;
        }

        static string msInclude(string sInclude)
        {
            if (sInclude.EndsWith(".css", StringComparison.OrdinalIgnoreCase))
                return "<link rel=\"stylesheet\" href=\"" + sInclude + "\" />";
            return "<script type=\"text/javascript\" src=\"" + sInclude + "\"></script>";
        }

        /// <summary>
        /// The visit log that the portal's reports (139) and lists (006: last viewed products) read
        /// and anonymous ratings are keyed by: the session's row of tdWPLog (made on its first page),
        /// and a click row in tdWPLogPos for each page, with the product shown on a page whose
        /// LogValueID is 3.
        /// </summary>
        void mLogVisit(PortalInfo oInfo)
        {
            ClientInfo oClientInfo = oInfo.oClientInfo;
            oInfo.lLogID = ClientValues.glGetClientValue(oClientInfo, "WebPortal_LogID", 0);
            var oParams = new QueryParams("LogID", oInfo.lLogID);
            if (oInfo.lLogID == 0)
            {
                oInfo.lLogID = RecordID.glGetNextRecordID(oClientInfo, "tdWPLog");
                oParams = new QueryParams("LogID", oInfo.lLogID);
                oParams.AddParamInt("AddressID", oInfo.oLogInInfo.lAddressID);
                oParams.AddParamString("RemoteIP", Request.UserHostAddress ?? "");
                oParams.AddParamString("UserAgent", Request.UserAgent ?? "");
                oParams.AddParamString("Referer", Request.UrlReferrer == null ? "" : Request.UrlReferrer.ToString());
                oParams.AddParamString("RefererShort", Request.UrlReferrer == null ? "" : Request.UrlReferrer.Host);
                DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdWPLog (LogID,AddressID,FirstHit,RemoteIP,UserAgent,Referer,RefererShort) " +
                    "VALUES (@LogID,@AddressID,GETDATE(),@RemoteIP,@UserAgent,@Referer,@RefererShort)", oParams);
                ClientValues.gbSetClientValue(oClientInfo, "WebPortal_LogID", oInfo.lLogID);
            }
            bool bProduct = DataMethods.glGetDBValuePQ(oClientInfo, "LogValueID", "tdWPPages", "PageID=@PageID", new QueryParams("PageID", lCurrentPageID)) == 3;
            oParams.AddParamInt("PageID", lCurrentPageID);
            oParams.AddParamInt("LogValue", bProduct ? Toolfunctions.glGetWebPortalParam(oInfo, "ProductID") : 0);
            DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdWPLogPos (LogID,PageID,LogValue,ClickDate) VALUES (@LogID,@PageID,@LogValue,GETDATE())", oParams);
        }

        protected override void OnLoad(EventArgs e)
        {
            string sClientID = Request.QueryString["ClientID"] ?? Request.Form["ClientID"];
            ClientInfo oClientInfo = string.IsNullOrEmpty(sClientID) ? null : ClientLogin.goGetClientInfo(sClientID, DataTypeFunctions.gsCStr(Application["AppName"]));
            Response.ContentType = "text/html";
            Response.Charset = "utf-8";
            if (oClientInfo == null)
            {
                Response.StatusCode = 403;
                Response.Write("ERROR;");
                return;
            }
            oClientInfo.sWebPageRoot = DataTypeFunctions.gsCStr(Application["WebPageRoot"]);
            oClientInfo.sDocPath = DataTypeFunctions.gsCStr(Application["DocPath"]);
            var oInfo = new PortalInfo(oClientInfo, DataTypeFunctions.glCInt(Request.QueryString["PortalID"]), Request);
            if (!bInit(oInfo, DataTypeFunctions.glCInt(Request.QueryString["PageID"])))
            {
                Response.StatusCode = 404;
                return;
            }
            mLogVisit(oInfo);
            int lCmdElementID = DataTypeFunctions.glCInt(Request.Form["txtWebPortalCmd"] ?? Request.QueryString["txtWebPortalCmd"]);
            if (lCmdElementID != 0)
            {
                bExecuteCommand(lCmdElementID);
                if (oInfo.lTargetPage != 0 && string.IsNullOrEmpty(oInfo.sRedirectLink)) oInfo.sRedirectLink = Links.gsGetPageLink(oInfo, oInfo.lTargetPage);
                if (!string.IsNullOrEmpty(oInfo.sRedirectLink))
                {
                    // The visitor's messages of the command are shown by the page he is sent to, as the info text.
                    if (oClientInfo.oErrors.lCount() > 0) Toolfunctions.gbSetInfoText(oInfo, oClientInfo.oErrors.sErrText().TrimEnd());
                    Response.Redirect(oInfo.sRedirectLink, false);
                    return;
                }
            }
            var osHTML = new FastString();
            bDrawPage(osHTML);
            Response.Write(osHTML.sString);
        }
    }
}
