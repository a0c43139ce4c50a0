using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using wfAspTools = dorrador.FrontendSystem.AspTools;

namespace dorrador.FrontendSystem.AspSystem
{
    /// <summary>
    /// How the client reads a process page's answer.
    /// </summary>
    public enum wfEnumContentTypes
    {
        wfContentTypeHTML = 0,
        wfContentTypeXML = 1,
        wfContentTypeText = 2
    }

    /// <summary>
    /// Base of the pages that answer a script's request (list view and chart data, AJAX calls):
    /// authenticates the ClientID as DialogPage does, then writes what sResponseText returns, in
    /// the content type it sets. A page without a valid session answers "ERROR;".
    /// </summary>
    public class ProcessPage : System.Web.UI.Page
    {
        public ProcessPage()
        {
            this.Load += this.Page_Load;
        }

        public virtual string sResponseText(ClientInfo oClientInfo, string sClientID, ref wfEnumContentTypes lContentType)
        {
            return "";
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            Response.Clear();
            Response.Expires = -1;
            Response.CacheControl = "no-cache";
            Response.AddHeader("Pragma", "no-cache");
            Response.Charset = "utf-8";

            string sClientID = Request.QueryString["ClientID"];
            if (sClientID.bIsNullOrEmpty()) sClientID = Request.Form["ClientID"];
            string sAppName = DataTypeFunctions.gsCStr(Application["AppName"]);

            ClientInfo oClientInfo = null;
            if (sClientID.bIsNotNullOrEmpty()) oClientInfo = ClientLogin.goGetClientInfo(sClientID, sAppName);
            if (oClientInfo == null || !wfAspTools.ToolFunctions.gbCheckSecurityCookie(oClientInfo, Request))
            {
                Response.Write("ERROR;");
                return;
            }

            oClientInfo.sAppName = sAppName;
            oClientInfo.sWebPageRoot = DataTypeFunctions.gsCStr(Application["WebPageRoot"]);
            oClientInfo.sAppPath = DataTypeFunctions.gsCStr(Application["AppPath"]);
            oClientInfo.sDocPath = DataTypeFunctions.gsCStr(Application["DocPath"]);
            oClientInfo.oSessionCache.gbSetValue("General", "Request", "Object", Request);
            if (Request.ServerVariables["HTTPS"] == "on") oClientInfo.bSSLRequest = true;

            try
            {
                wfEnumContentTypes lContentType = wfEnumContentTypes.wfContentTypeHTML;
                string sText = sResponseText(oClientInfo, sClientID, ref lContentType);
                // A page that wrote its own download (e.g. a CSV file) keeps its content type.
                if (sText.bIsNotNullOrEmpty())
                {
                    if (lContentType == wfEnumContentTypes.wfContentTypeXML) Response.ContentType = "text/xml";
                    else if (lContentType == wfEnumContentTypes.wfContentTypeText) Response.ContentType = "text/plain";
                    else Response.ContentType = "text/html";
                    Response.Write(sText);
                }
            }
            finally
            {
                oClientInfo.Dispose();
            }
        }
    }
}
