using System.Collections.Generic;
using System.Web;
using System.Web.UI;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using wfAspTools = dorrador.FrontendSystem.AspTools;

namespace dorrador.FrontendSystem.AspControls
{
    /// <summary>
    /// Base of the front end's server controls: DialogPage hands each one the session and the
    /// request (InitControl) before the page's load handlers run; Render writes the control.
    /// </summary>
    public class wfBaseControl : Control
    {
        protected ClientInfo oClientInfo;
        protected HttpRequest oRequest;

        public virtual void InitControl(ClientInfo oClientInfo, HttpRequest oRequest)
        {
            this.oClientInfo = oClientInfo;
            this.oRequest = oRequest;
        }

        /// <summary>
        /// Called at the end of Render: the control lets go of the session, which the page disposes.
        /// </summary>
        protected void DisposeControl()
        {
            oClientInfo = null;
            oRequest = null;
        }
    }

    /// <summary>
    /// The page's head content: title, style sheets, scripts, translated terms and page parameters
    /// for the page script, front-end event scripts and context menus.
    /// </summary>
    public class wfPageHeader : wfBaseControl
    {
        public string sTitle;
        public string sTranslatedTitle;
        public bool bModalDialog;
        public string sAdditionalScript;
        public string[] asTerms;
        public string[] asTranslatedTerms;
        public string[] asPageParams;

        private readonly List<string> masHeadLines = new List<string>();
        private readonly FastString moEventScript = new FastString();
        private readonly List<wfAspTools.AspContextMenu> moContextMenus = new List<wfAspTools.AspContextMenu>();

        /// <summary>
        /// A global style sheet is named without path and extension and lies in the web root's css
        /// folder; any other is linked as given.
        /// </summary>
        public void gAddStyleSheet(string sStylesheet, bool bGlobal)
        {
            if (bGlobal) sStylesheet = oClientInfo.sWebPageRoot + "/css/" + sStylesheet + ".css";
            masHeadLines.Add("<link rel=\"stylesheet\" type=\"text/css\" href=\"" + HttpUtility.HtmlAttributeEncode(sStylesheet) + "\">");
        }

        /// <summary>
        /// A global script is named without path and extension and lies in /ie50/js; a version is
        /// added as query so that browsers load a changed script anew.
        /// </summary>
        public void gAddScriptLink(string sScriptSource, bool bGlobal, string sScriptVersion)
        {
            if (bGlobal) sScriptSource = oClientInfo.sWebPageRoot + "/ie50/js/" + sScriptSource + ".js";
            if (sScriptVersion.bIsNotNullOrEmpty()) sScriptSource += "?v=" + sScriptVersion;
            masHeadLines.Add("<script src=\"" + HttpUtility.HtmlAttributeEncode(sScriptSource) + "\"></script>");
        }

        /// <summary>
        /// Writes the client function gFrontendEvent_&lt;name&gt; holding the scripts that
        /// tsFrontendEvents registers for the publisher's event, then the page's default code.
        /// </summary>
        public void gAddFrontendEvent(string sEventPublisher, string sEventName, int lEventType, string sDefaultFunction)
        {
            moEventScript.bAppend("function gFrontendEvent_" + sEventName + "()\r\n{\r\n");
            moEventScript.bAppend(wfAspTools.FrontendEvents.gsFrontendEvent(oClientInfo, sEventPublisher, sEventName, lEventType));
            if (sDefaultFunction.bIsNotNullOrEmpty()) moEventScript.bAppend(sDefaultFunction + "\r\n");
            moEventScript.bAppend("}\r\n");
        }

        public wfAspTools.AspContextMenu goAddContextMenu(string sMenuName, string sData, string sDesc)
        {
            var oMenu = new wfAspTools.AspContextMenu { sMenuName = sMenuName, sData = sData, sDesc = sDesc };
            oMenu.bAdjustWidth();
            moContextMenus.Add(oMenu);
            return oMenu;
        }

        public wfAspTools.AspContextMenu goAddContextMenu(string sMenuName, string sEntity, bool bSearch, bool bEdit, bool bMethods)
        {
            var oMenu = new wfAspTools.AspContextMenu { sMenuName = sMenuName };
            oMenu.gbReadEntityMethods(oClientInfo, sEntity, bSearch, bEdit, bMethods);
            moContextMenus.Add(oMenu);
            return oMenu;
        }

        protected override void Render(HtmlTextWriter oWriter)
        {
            string sCaption = sTranslatedTitle;
            if (sCaption.bIsNullOrEmpty() && sTitle.bIsNotNullOrEmpty()) sCaption = Dictionary.gsTranslate(oClientInfo, sTitle);
            oWriter.Write("<title>" + HttpUtility.HtmlEncode(sCaption) + "</title>\r\n");
            // A modal dialog posts back into itself, not into a new window.
            if (bModalDialog) oWriter.Write("<base target=\"_self\">\r\n");
            oWriter.Write("<meta http-equiv=\"Content-Type\" content=\"text/html; charset=utf-8\">\r\n");
            foreach (string sLine in masHeadLines) oWriter.Write(sLine + "\r\n");

            oWriter.Write("<script>\r\n");
            oWriter.Write("var gsClientID = \"" + HttpUtility.JavaScriptStringEncode(oClientInfo.sClientID) + "\";\r\n");
            oWriter.Write("var gsWebPageRoot = \"" + HttpUtility.JavaScriptStringEncode(oClientInfo.sWebPageRoot) + "\";\r\n");
            // The page script finds each term's translation at the term's index.
            string[] asTranslated = asTranslatedTerms;
            if (asTranslated == null && asTerms != null)
            {
                asTranslated = (string[])asTerms.Clone();
                Dictionary.gbTranslateArray(oClientInfo, ref asTranslated);
            }
            oWriter.Write("var gasTerms = " + msJSArray(asTranslated) + ";\r\n");
            oWriter.Write("var gasPageParams = " + msJSArray(asPageParams) + ";\r\n");
            oWriter.Write(moEventScript.sString);
            if (sAdditionalScript.bIsNotNullOrEmpty()) oWriter.Write(sAdditionalScript + "\r\n");
            oWriter.Write("</script>\r\n");

            foreach (var oMenu in moContextMenus) oWriter.Write(oMenu.gsWriteContextMenu(oClientInfo));
        }

        private static string msJSArray(string[] asValues)
        {
            var oArray = new FastString();
            oArray.bAppend("[");
            if (asValues != null)
                for (int i = 0; i < asValues.Length; i++)
                    oArray.bAppend((i > 0 ? "," : "") + "\"" + HttpUtility.JavaScriptStringEncode(asValues[i]) + "\"");
            oArray.bAppend("]");
            return oArray.sString;
        }
    }

    /// <summary>
    /// A dialog's list view: the grid whose rows the list view's data page (a ListViewDataPage)
    /// serves page by page. Its columns are set on oListView by the page's load handlers. The
    /// dialog's path is kept as the list view's LVPagePath, which the data page reads back.
    /// </summary>
    public class wfListView : wfBaseControl
    {
        public string sDataPage { get; set; }
        public wfAspTools.AspListView oListView;

        public override void InitControl(ClientInfo oClientInfo, HttpRequest oRequest)
        {
            base.InitControl(oClientInfo, oRequest);
            oListView = new wfAspTools.AspListView(oClientInfo, ID);
        }

        protected override void Render(HtmlTextWriter oWriter)
        {
            oListView.sListViewDataPage = sDataPage;
            oListView["LVPagePath"] = oRequest.Path;
            oWriter.Write(oListView.sGetHTML());
            DisposeControl();
        }
    }
}
