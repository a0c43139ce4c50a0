<%@ Page Language="C#" ValidateRequest="false" %>
<script runat="server">
// The business link's entry, where a partner's or customer's system posts its call (the form of 158
// BusinessLinks.gbSendSupplierMethod: AccessArea, CallerNumber, CallerType, Password, Method, Params;
// its RecordID the entry does not take): 075 BusinessLinkMethods.gbCallBusinessLinkMethod logs in as
// the access area's user, checks the caller and runs the method. With the ClientID of an open session
// in the query (behind the licence) the same checks and processing run in that session, which stays
// open; a handler's exception is written to the event log and answered as a failed call, with its
// message. Answers the result as text, a call refused or failed with status 403.
void Page_Load(object sender, EventArgs e)
{
    string sResult = "", sAppName = Convert.ToString(Application["AppName"]), sClientID = Request.QueryString["ClientID"];
    string sMethod = Request.Form["Method"] ?? "", sCallerNumber = Request.Form["CallerNumber"] ?? "", sParams = Request.Form["Params"] ?? "";
    int lCallerType = dorrador.Sys.Tools.DataTypeFunctions.glCInt(Request.Form["CallerType"]);
    var oClientInfo = string.IsNullOrEmpty(sClientID) ? null : dorrador.Sys.Data.ClientLogin.goGetClientInfo(sClientID, sAppName);
    bool bOK;
    if (oClientInfo == null)
        bOK = dorrador.FrontendSystem.AspSystem.BusinessLinkMethods.gbCallBusinessLinkMethod(Request.Form["AccessArea"] ?? "", sAppName, sCallerNumber, lCallerType,
            Request.Form["Password"] ?? "", sMethod, sParams, ref sResult, Convert.ToString(Application["AppPath"]), Convert.ToString(Application["DocPath"]), Convert.ToString(Application["WebPageRoot"]));
    else
    {
        oClientInfo.sAppPath = Convert.ToString(Application["AppPath"]);
        oClientInfo.sDocPath = Convert.ToString(Application["DocPath"]);
        oClientInfo.sWebPageRoot = Convert.ToString(Application["WebPageRoot"]);
        try { bOK = dorrador.FrontendSystem.AspSystem.BusinessLinkMethods.gbCallBusinessLinkMethod(oClientInfo, sCallerNumber, lCallerType, Request.Form["Password"] ?? "", sMethod, sParams, ref sResult); }
        catch (Exception ex) { oClientInfo.LogSysEvent(ex, "BusinessLink " + sMethod); sResult = ex.Message; bOK = false; }
    }
    if (!bOK) Response.StatusCode = 403;
    Response.ContentType = "text/plain";
    Response.Write(sResult);
}
</script>