using static TestSession;
using System.Web;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.Shop;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using Xunit;

// 082 PayPal Express: the element of portal page 3101 (element 3101, db/schema.sql) draws the PayPal
// button for the visitor's cart: its gross sum and the cart as the order's reference; without a
// cart it draws nothing.
public class PayPalExpressTests
{
    [Fact]
    public void ButtonCarriesTheCartsGrossSumAndReference()
    {
        ClientInfo oClientInfo = goSession();
        var oPortalInfo = new PortalInfo(oClientInfo, 1, new HttpRequest("", "http://127.0.0.1/Portal.aspx", "PageID=3101"));
        ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortalInfo, 0);
        var oPage = new WPPage();
        Assert.True(oPage.bInit(oPortalInfo, 3101));
        var osHTML = new FastString();
        Assert.True(oPage.bDrawElements(osHTML, 0));
        Assert.DoesNotContain("paypal.Buttons", osHTML.sString);

        int lCartID = ShoppingCartFunctions.glCreateShoppingCart(oPortalInfo);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPShoppingCartPos (PosID, ShoppingCartID, ProductID, Name1, Quantity, Price, PriceS, Unit) VALUES " +
            "(3100001, " + lCartID + ", 9471, 'Schraube', 3, 9.99, 29.97, 'Stk')");
        ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortalInfo, lCartID);
        try
        {
            osHTML = new FastString();
            Assert.True(oPage.bDrawElements(osHTML, 0));
            string sHTML = osHTML.sString;
            Assert.Contains("<script src=\"https://www.paypal.com/sdk/js?client-id=client&currency=EUR\"></script>", sHTML);
            Assert.Contains("reference_id: '" + lCartID + "'", sHTML);
            Assert.Contains("amount: {value: '30.00'}", sHTML);
        }
        finally
        {
            ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortalInfo, 0);
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWPShoppingCartPos WHERE ShoppingCartID=" + lCartID);
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWPShoppingCarts WHERE ShoppingCartID=" + lCartID);
        }
    }
}
