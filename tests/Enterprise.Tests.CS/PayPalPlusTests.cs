using static TestSession;
using System;
using System.Net;
using System.Web;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.Shop;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using Newtonsoft.Json.Linq;
using Xunit;

// 082 PayPal PLUS: the payment wall of portal page 82 (element 820, db/schema.sql) creates the
// PayPal payment of the visitor's cart at the stand-in stubs/PayPalServer, which the user
// preference BasePayPal_URL points the SDK (stubs/PayPal) at; the buyer's approval returns him to
// the confirmation page 83, whose order button (element 821) executes the payment.
public class PayPalPlusTests
{
    [Fact]
    public void PaymentWallCreatesThePaymentOfTheCart()
    {
        ClientInfo oClientInfo = goSession();
        var oPortalInfo = new PortalInfo(oClientInfo, 1, new HttpRequest("", "http://127.0.0.1/Portal.aspx", "PageID=82"));
        int lCartID = ShoppingCartFunctions.glCreateShoppingCart(oPortalInfo);
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWPShoppingCartPos WHERE PosID IN (8201,8202)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPShoppingCartPos (PosID, ShoppingCartID, ProductID, Name1, Quantity, Price, PriceS, Unit, CouponNumberID) VALUES " +
            "(8201, " + lCartID + ", 9471, 'Schraube', 3, 9.99, 29.97, 'Stk', NULL), (8202, " + lCartID + ", 0, 'Gutschein', 1, -5, -5, 'Stk', NULL)");
        ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortalInfo, lCartID);
        using (var oServer = new PayPalServer.PayPalServer())
        {
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsUserPreferences WHERE Preference='BasePayPal_URL'");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsUserPreferences (Preference, UserName, PrefValue) VALUES ('BasePayPal_URL', '*', '" + oServer.BaseUrl + "')");
            try
            {
                var oPage = new WPPage();
                Assert.True(oPage.bInit(oPortalInfo, 82));
                var osHTML = new FastString();
                Assert.True(oPage.bDrawElements(osHTML, 0));

                // The negative position is sent as no item, but it lowers the payment's amount.
                JObject oPayment = oServer.Payments["PAY-1"];
                Assert.Equal("sale", (string)oPayment["intent"]);
                Assert.Equal("24.97", (string)oPayment["transactions"][0]["amount"]["total"]);
                Assert.Equal("EUR", (string)oPayment["transactions"][0]["amount"]["currency"]);
                Assert.Contains("\"approvalUrl\": \"" + oServer.BaseUrl + "checkoutnow?token=PAY-1\"", osHTML.sString);
                Assert.Contains("<PPPPaymentID>PAY-1</PPPPaymentID>", Toolfunctions.gsGetWebPortalParam(oPortalInfo, "PPPlusSettings"));
            }
            finally
            {
                DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsUserPreferences WHERE Preference='BasePayPal_URL'");
                ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortalInfo, 0);
                DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWPShoppingCartPos WHERE ShoppingCartID=" + lCartID);
                DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWPShoppingCarts WHERE ShoppingCartID=" + lCartID);
            }
        }
    }

    // The buyer at PayPal's page: the payment's approval_url approves it and sends him (HTTP redirect)
    // on to the payment's return link, which is answered.
    internal static Uri goApprove(JObject oPayment)
    {
        var oRequest = (HttpWebRequest)WebRequest.Create((string)oPayment.SelectToken("links[?(@.rel=='approval_url')].href"));
        oRequest.AllowAutoRedirect = false;
        using (var oResponse = (HttpWebResponse)oRequest.GetResponse())
        {
            Assert.Equal(HttpStatusCode.Found, oResponse.StatusCode);
            return new Uri(oResponse.Headers["Location"]);
        }
    }

    // The page a return link names, opened with the link's query.
    internal static WPPage goReturn(ClientInfo oClientInfo, Uri oReturn)
    {
        string sQuery = oReturn.Query.TrimStart('?');
        return PortalShopElementsTests.goPage(oClientInfo, int.Parse(HttpUtility.ParseQueryString(sQuery)["PageID"]), sQuery);
    }

    // The visitor's current cart of 3 screws at the customer's gross price (the order's gross sum), the
    // stand-in as PayPal; the orders the test placed are removed with the cart.
    static void mWithCart(System.Action<ClientInfo, PayPalServer.PayPalServer, int> oTest)
    {
        ClientInfo oClientInfo = goSession();
        var oPortalInfo = new PortalInfo(oClientInfo, 1, null);
        int lCartID = ShoppingCartFunctions.glCreateShoppingCart(oPortalInfo);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPShoppingCartPos (PosID, ShoppingCartID, ProductID, Name1, Quantity, Price, PriceS, Unit, CouponNumberID) VALUES (8203, " + lCartID + ", 9471, 'Schraube', 3, 11.9, 35.7, 'Stk', NULL)");
        ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortalInfo, lCartID);
        using (var oServer = new PayPalServer.PayPalServer())
        {
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsUserPreferences WHERE Preference='BasePayPal_URL'");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsUserPreferences (Preference, UserName, PrefValue) VALUES ('BasePayPal_URL', '*', '" + oServer.BaseUrl + "')");
            try
            {
                oClientInfo.oErrors.bClear();
                oTest(oClientInfo, oServer, lCartID);
            }
            finally
            {
                oClientInfo.oErrors.bClear();
                DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsUserPreferences WHERE Preference='BasePayPal_URL'");
                ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortalInfo, 0);
                int lOrderID = DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdWPShoppingCarts", "ShoppingCartID=" + lCartID);
                if (lOrderID != 0)
                {
                    DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderPos", "OrderID=" + lOrderID);
                    DataMethods2.glDBDelete(oClientInfo, "tdSalesOrders", "OrderID=" + lOrderID);
                }
                DataMethods2.glDBDelete(oClientInfo, "tdWPShoppingCartPos", "ShoppingCartID=" + lCartID);
                DataMethods2.glDBDelete(oClientInfo, "tdWPShoppingCarts", "ShoppingCartID=" + lCartID);
                // The outgoing folder an order's mail made for the shop's sender is not left for other senders.
                gRemoveSenderFolder(oClientInfo, "info@shop.example");
            }
        }
    }

    [Fact]
    public void ReturnLeadsToTheConfirmationPageWhoseButtonExecutesTheApprovedPayment()
    {
        mWithCart((oClientInfo, oServer, lCartID) =>
        {
            // The wall drawn twice (the visitor came back to the payment page) creates two payments; he approves the second.
            Assert.True(PortalShopElementsTests.goPage(oClientInfo, 82, "").bDrawElements(new FastString(), 0));
            Assert.True(PortalShopElementsTests.goPage(oClientInfo, 82, "").bDrawElements(new FastString(), 0));
            Uri oReturn = goApprove(oServer.Payments["PAY-2"]);
            // PayPal returns him to the confirmation page 83, which creates no payment and shows the order button.
            WPPage oPage = goReturn(oClientInfo, oReturn);
            Assert.Equal(83, oPage.lCurrentPageID);
            var osHTML = new FastString();
            Assert.True(oPage.bDrawElements(osHTML, 0));
            Assert.Contains("id=\"PPPlusExecute\"", osHTML.sString);
            Assert.True(PortalShopElementsTests.goPage(oClientInfo, 83, "").bExecuteCommand(821));
            int lOrderID = DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdWPShoppingCarts", "ShoppingCartID=" + lCartID + " AND CartType=4");
            Assert.Equal("SALE-PAY-2", DataMethods.gsGetDBValue(oClientInfo, "PaymentRefInfo", "tdSalesOrders", "OrderID=" + lOrderID));
            Assert.Equal(2, oServer.Payments.Count);
            Assert.Equal("approved", (string)oServer.Payments["PAY-2"]["state"]);
            Assert.Equal("created", (string)oServer.Payments["PAY-1"]["state"]);
        });
    }

    [Fact]
    public void OrderButtonIsRefusedForAPaymentItsBuyerDidNotApprove()
    {
        mWithCart((oClientInfo, oServer, lCartID) =>
        {
            Assert.True(PortalShopElementsTests.goPage(oClientInfo, 82, "").bDrawElements(new FastString(), 0));
            // The return link called without PayPal's approval: PayPal refuses to execute, no order is kept.
            Assert.True(PortalShopElementsTests.goPage(oClientInfo, 83, "URLTYPE=RETURN&paymentId=PAY-1&PayerID=" + oServer.PayerID).bDrawElements(new FastString(), 0));
            Assert.True(PortalShopElementsTests.goPage(oClientInfo, 83, "").bExecuteCommand(821));
            Assert.Contains("nicht durch PayPal autorisiert", oClientInfo.oErrors.sErrText());
            Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdWPShoppingCarts", "ShoppingCartID=" + lCartID));
            // Approved, but returned with another payer's ID: refused too.
            oClientInfo.oErrors.bClear();
            goApprove(oServer.Payments["PAY-1"]);
            Assert.True(PortalShopElementsTests.goPage(oClientInfo, 83, "URLTYPE=RETURN&paymentId=PAY-1&PayerID=PAYER-2").bDrawElements(new FastString(), 0));
            Assert.True(PortalShopElementsTests.goPage(oClientInfo, 83, "").bExecuteCommand(821));
            Assert.Contains("nicht abgeschlossen werden", oClientInfo.oErrors.sErrText());
            Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdWPShoppingCarts", "ShoppingCartID=" + lCartID));
            Assert.Equal("created", (string)oServer.Payments["PAY-1"]["state"]);
        });
    }
}
