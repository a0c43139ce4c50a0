<%@ Page Language="C#" EnableSessionState="True" %>
<script runat="server">
// A CMS page (the links of the CMS engine lead here): the session's client with the application's
// folder, the site and group asked for, the visitor's values kept in the session between requests,
// the posted form; the engine (ASPCMSMain.gsGetPage) builds the page; the cache tokens of its links
// are filled in. A ClientID that names no open session (unknown, or ended) shows the re-login page.
void Page_Load(object sender, EventArgs e)
{
    string sClientID = Request.QueryString["ClientID"];
    var oClientInfo = dorrador.Sys.Data.ClientLogin.goGetClientInfo(sClientID, Convert.ToString(Application["AppName"]));
    if (oClientInfo == null) Server.Transfer(Application["WebPageRoot"] + "/ie50/System/Login/SysReLoginBackground.aspx");
    oClientInfo.sAppPath = Convert.ToString(Application["AppPath"]);
    var oInfo = new dorrador.FrontendApp.CMS.ASPCMS.ASPCMSInfo { oClientInfo = oClientInfo, oRequest = Request, oResponse = Response,
        sLanguageInternal = oClientInfo.oClientProperties.sCurrentLanguage, sLanguage = Request.QueryString["Language"] ?? "" };
    if (Session["CMSInfos"] != null) oInfo.oCMSInfos = (dorrador.Sys.Tools.DynamicObject)Session["CMSInfos"];
    string sHTML = dorrador.FrontendApp.CMS.ASPCMS.ASPCMSMain.gsGetPage(oInfo, Convert.ToInt32(Request.QueryString["SiteID"]), Convert.ToInt32(Request.QueryString["GroupID"]));
    Session["CMSInfos"] = oInfo.oCMSInfos;
    string sRoot = Request.ApplicationPath.TrimEnd('/');
    Response.Write(sHTML.Replace(oInfo.wfCacheClientID, Server.UrlEncode(sClientID)).Replace(oInfo.sWebPageRootSSL, sRoot).Replace(oInfo.sWebPageRoot, sRoot));
}
</script>
