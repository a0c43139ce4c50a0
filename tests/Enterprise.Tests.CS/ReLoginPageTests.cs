using dorrador.Sys.Data;
using Xunit;
using static TestSession;

// 075 DialogPage: a page whose ClientID names no open session (unknown, or logged off when it
// expired) is handed on to the re-login page, web/ie50/System/Login/SysReLoginBackground.aspx.
public class ReLoginPageTests : IClassFixture<AspSystemTests.WebApp>
{
    const string OwnID = "wf00000000-0000-0000-0000-000000000381";
    const string ReLogin = "Ihre Sitzung ist abgelaufen. Bitte melden Sie sich neu an.";
    readonly AspSystemTests.WebApp moApp;

    public ReLoginPageTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    [Fact]
    public void PagesOfAnUnknownOrEndedSessionShowTheReLoginPage()
    {
        var oClientInfo = goSession();
        var oParams = new QueryParams();
        oParams.AddParam("NewID", OwnID);
        oParams.AddParam("ClientID", ClientID);
        DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tsClients WHERE ClientID=@NewID", oParams);
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tsClients (ClientID,FirstAccess,LastAccess,UserInitials,ClientInfo) " +
            "SELECT @NewID,FirstAccess,GETDATE(),UserInitials,ClientInfo FROM tsClients WHERE ClientID=@ClientID", oParams);
        Assert.Contains("var gsClientID = \"" + OwnID + "\"", moApp.sRequest("Dialog.aspx?ClientID=" + OwnID));

        // The session ends (as the automatic logoff removes an expired one): its pages go to the re-login.
        DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tsClients WHERE ClientID=@NewID", oParams);
        string sPage = moApp.sRequest("Dialog.aspx?ClientID=" + OwnID);
        Assert.Contains(ReLogin, sPage);
        Assert.Contains("<a href=\"/Login.aspx\">", sPage);
        Assert.Contains(ReLogin, moApp.sRequest("ReportingPage.aspx?ClientID=wf-unknown&Report=Leadlists"));
        Assert.Contains(ReLogin, moApp.sRequest("BaseEditMain.aspx?ClientID=&EditName=ProductGroups&PageIndex=1", "RecordID=1", null, "application/x-www-form-urlencoded"));
    }
}
