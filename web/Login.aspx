<%@ Page Language="C#" %>
<script runat="server">
// The login: License.gbCreateClientInfo checks the licence and builds the client info (a missing
// licence refuses here), License.gbSetClientInfoDatabase opens the database chosen, and behind
// them Tools.gbLogin checks the user's password, sets division, booking date, period and
// language and opens the session; the new ClientID goes on to ReturnUrl, or is shown.
string msMessage = "";

void Page_Load(object sender, EventArgs e)
{
    if (Request.HttpMethod != "POST") return;
    string sAppName = Convert.ToString(Application["AppName"]), sClientInfo = "", sErrMsg = "", sSysUser = "", sUser = Request.Form["User"] ?? "";
    if (!dorrador.Sys.License.License.gbCreateClientInfo(ref sClientInfo, sUser, Request.Form["Pwd"], sAppName, ref sErrMsg, ref sSysUser))
    {
        msMessage = sErrMsg;
        return;
    }
    sClientInfo = dorrador.Sys.Data.ClientInfoMethods.gsSetClientInfoValue(sClientInfo, dorrador.Sys.Data.PublicEnums.wfEnumClientInfo.wfClientInfoUser, sUser);
    if (!dorrador.Sys.License.License.gbSetClientInfoDatabase(ref sClientInfo, Request.Form["Database"], sAppName, ref sErrMsg))
    {
        msMessage = sErrMsg;
        return;
    }
    var oClientInfo = new dorrador.Sys.Data.ClientInfo { sClientInfo = sClientInfo, sAppName = sAppName };
    DateTime dtBookingDate;
    DateTime.TryParse(Request.Form["BookingDate"], out dtBookingDate);
    if (!dorrador.Sys.Main.Tools.gbLogin(oClientInfo, sUser, Request.Form["Pwd"], dorrador.Sys.Tools.DataTypeFunctions.glCInt(Request.Form["Division"]), dtBookingDate, "", ref sErrMsg))
    {
        msMessage = sErrMsg;
        return;
    }
    string sNext = Request.QueryString["ReturnUrl"];
    if (string.IsNullOrEmpty(sNext)) msMessage = "ClientID=" + oClientInfo.sClientID;
    else Response.Redirect(sNext + (sNext.Contains("?") ? "&" : "?") + "ClientID=" + Server.UrlEncode(oClientInfo.sClientID));
}

</script>
<html><body>
<form method="post">
<input name="User" /> <input name="Pwd" type="password" /> <input name="Database" value="enterprise" />
<input name="Division" /> <input name="BookingDate" /> <input type="submit" value="Login" />
<p id="Message"><%= Server.HtmlEncode(msMessage) %></p>
</form>
</body></html>
