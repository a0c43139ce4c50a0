<%@ Page Language="C#" %>
<script runat="server">
// The login: License.gbCreateClientInfo checks the licence and builds the client info (a missing
// licence refuses here), ClientLogin.gbInitLogin opens the session; the new ClientID goes on to
// ReturnUrl, or is shown.
string msMessage = "";

void Page_Load(object sender, EventArgs e)
{
    if (Request.HttpMethod != "POST") return;
    string sAppName = Convert.ToString(Application["AppName"]), sClientInfo = "", sErrMsg = "", sSysUser = "";
    if (!dorrador.Sys.License.License.gbCreateClientInfo(ref sClientInfo, Request.Form["User"], Request.Form["Pwd"], sAppName, ref sErrMsg, ref sSysUser))
    {
        msMessage = sErrMsg;
        return;
    }
    var oClientInfo = new dorrador.Sys.Data.ClientInfo { sClientInfo = sClientInfo, sAppName = sAppName };
    dorrador.Sys.Data.ClientLogin.gbInitLogin(oClientInfo);
    string sNext = Request.QueryString["ReturnUrl"];
    if (string.IsNullOrEmpty(sNext)) msMessage = "ClientID=" + oClientInfo.sClientID;
    else Response.Redirect(sNext + (sNext.Contains("?") ? "&" : "?") + "ClientID=" + Server.UrlEncode(oClientInfo.sClientID));
}
</script>
<html><body>
<form method="post">
<input name="User" /> <input name="Pwd" type="password" /> <input type="submit" value="Login" />
<p id="Message"><%= Server.HtmlEncode(msMessage) %></p>
</form>
</body></html>
