using static TestSession;
using System.Web;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.Shop;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using Newtonsoft.Json.Linq;
using Xunit;

// 082 PayPal PLUS: the payment wall of portal page 82 (element 820, db/schema.sql) creates the
// PayPal payment of the visitor's cart at the stand-in stubs/PayPalServer, which the user
// preference BasePayPal_URL points the SDK (stubs/PayPal) at.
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

                // The negative position is left out of the payment's amount.
                JObject oPayment = oServer.Payments["PAY-1"];
                Assert.Equal("sale", (string)oPayment["intent"]);
                Assert.Equal("29.97", (string)oPayment["transactions"][0]["amount"]["total"]);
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
}
