<%@ Page Language="C#" EnableSessionState="True" ValidateRequest="false" %>
<script runat="server">
// The classic web shop's page (014 links to /Shop/Shop.aspx): the session's client named by the
// query (ClientID); the shop (ASPWebShopTable.gbWriteTable) reads the query and the posted form
// and writes the whole page.
void Page_Load(object sender, EventArgs e)
{
    var oClientInfo = dorrador.Sys.Data.ClientLogin.goGetClientInfo(Request.QueryString["ClientID"], Convert.ToString(Application["AppName"]));
    new dorrador.FrontendApp.Webshop.ASPWebshop.ASPWebShopTable().gbWriteTable(oClientInfo, Request, Server, Response);
}
</script>
