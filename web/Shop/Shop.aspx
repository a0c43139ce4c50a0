<%@ Page Language="C#" EnableSessionState="True" ValidateRequest="false" %>
<script runat="server">
// The classic web shop's page (014 links to /Shop/Shop.aspx): the session's client named by the
// query (ClientID); the shop (ASPWebShopTable.gbWriteTable) reads the query and the posted form
// and writes the whole page. A ClientID that names no open session (unknown, or ended) shows the
// re-login page.
void Page_Load(object sender, EventArgs e)
{
    var oClientInfo = dorrador.Sys.Data.ClientLogin.goGetClientInfo(Request.QueryString["ClientID"], Convert.ToString(Application["AppName"]));
    if (oClientInfo == null) Server.Transfer(Application["WebPageRoot"] + "/ie50/System/Login/SysReLoginBackground.aspx");
    new dorrador.FrontendApp.Webshop.ASPWebshop.ASPWebShopTable().gbWriteTable(oClientInfo, Request, Server, Response);
}
</script>
