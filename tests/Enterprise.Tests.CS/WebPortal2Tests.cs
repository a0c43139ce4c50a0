using System.Data;
using System.Web;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using dorrador.Sys.Tools;
using Xunit;

// The portal's shop (080 WebPortal.Shop) and the shop elements of 083/085 (081, 084 ...): drawn and
// run through the portal page (web/Portal.aspx, WPPage) from their tdWPElementTypes rows.
public class WebPortal2Tests : IClassFixture<AspSystemTests.WebApp>
{
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";
    readonly AspSystemTests.WebApp moApp;

    public WebPortal2Tests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    static ClientInfo goSession()
    {
        using (var cnn = DBConnection.GetConnection("Data Source=pgsql:127.0.0.1;Initial Catalog=enterprise;User ID=enterprise;Password=enterprise"))
        {
            cnn.Open();
            var cmd = DBConnection.GetCommand("UPDATE tsClients SET LastAccess=GETDATE() WHERE ClientID=@ClientID", cnn);
            var oParam = DBConnection.GetParameter("@ClientID", SqlDbType.NVarChar, 40);
            oParam.Value = ClientID;
            cmd.Parameters.Add(oParam);
            cmd.ExecuteNonQuery();
        }
        return ClientLogin.goGetClientInfo(ClientID, "");
    }

    static WPPage goPage(ClientInfo oClientInfo, int lPageID, string sQuery)
    {
        var oPage = new WPPage();
        Assert.True(oPage.bInit(new PortalInfo(oClientInfo, 1, new HttpRequest("", "http://127.0.0.1/Portal.aspx", sQuery)), lPageID));
        return oPage;
    }

    [Fact]
    public void CacheContainerServesTheDrawnPriceUntilItExpires()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tsTempWPCache", "ElementID=20");
        string sPage = moApp.sRequest("Portal.aspx?ClientID=" + ClientID + "&PortalID=1&PageID=2&ProductID=9471");
        Assert.True(sPage.Contains("<title>Produkt</title>"), sPage);
        Assert.Contains("<span id=\"Price\" >", sPage);
        Assert.Matches("Price_Price[^>]*>10[,.]00<", sPage);
        Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tsTempWPCache", "ElementID=20"));
        // A new price is not shown while the cached entry lives; an expired entry is drawn anew.
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdProductCustomerPrices SET Price=12 WHERE CustomerID=9470 AND ProductID=9471 AND Quantity=1");
        try
        {
            var osHTML = new FastString();
            goPage(oClientInfo, 2, "ProductID=9471").bDrawElements(osHTML, 0);
            Assert.Matches("Price_Price[^>]*>10[,.]00<", osHTML.sString);
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tsTempWPCache SET EntryDate=EntryDate-INTERVAL '1 hour' WHERE ElementID=20");
            osHTML = new FastString();
            goPage(oClientInfo, 2, "ProductID=9471").bDrawElements(osHTML, 0);
            Assert.Matches("Price_Price[^>]*>12[,.]00<", osHTML.sString);
        }
        finally
        {
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdProductCustomerPrices SET Price=10 WHERE CustomerID=9470 AND ProductID=9471 AND Quantity=1");
            DataMethods2.glDBDelete(oClientInfo, "tsTempWPCache", "ElementID=20");
        }
    }

    [Fact]
    public void ProductNotificationFormStoresOneOpenRequestAndATask()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdWPProductNotifications", "ElementID=22");
        DataMethods2.glDBDelete(oClientInfo, "tsTasks", "TaskDesc LIKE 'Benachrichtigung P-9471%'");
        try
        {
            for (int i = 0; i < 2; i++)
                Assert.True(goPage(oClientInfo, 2, "ProductID=9471&EMailAddress=kunde@example.com").bExecuteCommand(22));
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdWPProductNotifications", "ElementID=22 AND ProductID=9471 AND EMail='kunde@example.com' AND IsCompleted=0"));
            Assert.Equal(9470, DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdWPProductNotifications", "ElementID=22"));
            Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tsTasks", "TaskDesc='Benachrichtigung P-9471 an kunde@example.com'"));
            Assert.Equal("Gespeichert", ClientValues.gsGetClientValue(oClientInfo, "WebPortalParams_InfoText", ""));
        }
        finally
        {
            DataMethods2.glDBDelete(oClientInfo, "tdWPProductNotifications", "ElementID=22");
            DataMethods2.glDBDelete(oClientInfo, "tsTasks", "TaskDesc LIKE 'Benachrichtigung P-9471%'");
            Toolfunctions.gbSetInfoText(new PortalInfo(oClientInfo, 1, null), "");
        }
    }

    [Fact]
    public void ProductNotificationRejectsABadAddressAndAnotherPagesElement()
    {
        var oClientInfo = goSession();
        oClientInfo.oErrors.bClear();
        Assert.False(goPage(oClientInfo, 2, "ProductID=9471&EMailAddress=kein-mail").bExecuteCommand(22));
        Assert.Contains("Falsche Adresse: kein-mail", oClientInfo.oErrors.sErrText());
        Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdWPProductNotifications", "ElementID=22"));
        // An element of another page runs no command from this page's form.
        Assert.False(goPage(oClientInfo, 1, "ProductID=9471&EMailAddress=kunde@example.com").bExecuteCommand(22));
        Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdWPProductNotifications", "ElementID=22"));
    }
}
