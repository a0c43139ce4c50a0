using static TestSession;
using System.Text.RegularExpressions;
using System.Web;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.Shop;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using Newtonsoft.Json.Linq;
using Xunit;

// 082 PayPal Express: the element of portal page 3101 (element 3101, db/schema.sql) draws the PayPal
// button for the visitor's cart: its gross sum and the cart as the order's reference; without a
// cart it draws nothing. On the buyer's approval it turns the cart into a sales order, checks
// PayPal's order (stubs/PayPalServer, which the user preference BasePayPal_URL points at) against
// it, gives it the order number and captures it; an order of another cart is not captured. Over HTTP
// (web/Portal.aspx): the button's return link names the success page 3102 with the element, whose capture
// runs there; a refused payment's message is shown by that page.
public class PayPalExpressTests : IClassFixture<AspSystemTests.WebApp>
{
    readonly AspSystemTests.WebApp moApp;

    public PayPalExpressTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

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
            Assert.Contains("amount: {value: '35.70'}", sHTML);
        }
        finally
        {
            ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortalInfo, 0);
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWPShoppingCartPos WHERE ShoppingCartID=" + lCartID);
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWPShoppingCarts WHERE ShoppingCartID=" + lCartID);
        }
    }

    [Fact]
    public void ApprovedOrderOfTheCartIsCapturedIntoASalesOrder()
    {
        ClientInfo oClientInfo = goSession();
        // As under ASP.NET, more than two connections to one host (the element leaves PayPal's
        // answer to its look-up open while it patches and captures).
        System.Net.ServicePointManager.DefaultConnectionLimit = 12;
        var oCulture = System.Threading.Thread.CurrentThread.CurrentCulture;
        System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
        var oCartInfo = new PortalInfo(oClientInfo, 1, new HttpRequest("", "http://127.0.0.1/Portal.aspx", "PageID=3101"));
        int lCartID = ShoppingCartFunctions.glCreateShoppingCart(oCartInfo);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPShoppingCartPos (PosID, ShoppingCartID, ProductID, Name1, Quantity, Price, PriceS, Unit) VALUES " +
            "(3100002, " + lCartID + ", 9471, 'Schraube', 3, 9.99, 29.97, 'Stk')");
        using (var oServer = new PayPalServer.PayPalServer())
        {
            // Also where an earlier server on the same port left its connection point with the old limit.
            System.Net.ServicePointManager.FindServicePoint(new System.Uri(oServer.BaseUrl)).ConnectionLimit = 12;
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsUserPreferences WHERE Preference='BasePayPal_URL'");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsUserPreferences (Preference, UserName, PrefValue) VALUES ('BasePayPal_URL', '*', '" + oServer.BaseUrl + "')");
            foreach (string s in new[] { "ORD-31A;" + lCartID, "ORD-31B;" + (lCartID + 1) })
                oServer.Orders[s.Split(';')[0]] = JObject.Parse("{\"id\":\"" + s.Split(';')[0] + "\",\"status\":\"APPROVED\",\"purchase_units\":[{\"reference_id\":\"" + s.Split(';')[1] +
                    "\",\"amount\":{\"currency_code\":\"EUR\",\"value\":\"35.70\"}}]}");
            try
            {
                // An approved order of another cart: nothing is captured, the cart stays a cart.
                Assert.True(mbExecute(oClientInfo, lCartID, "ORD-31B"));
                Assert.Equal("APPROVED", (string)oServer.Orders["ORD-31B"]["status"]);
                Assert.Equal(1, DataMethods.glGetDBValue(oClientInfo, "CartType", "tdWPShoppingCarts", "ShoppingCartID=" + lCartID));

                Assert.True(mbExecute(oClientInfo, lCartID, "ORD-31A"));
                JObject oOrder = oServer.Orders["ORD-31A"];
                Assert.Equal("COMPLETED", (string)oOrder["status"]);
                int lSalesOrderID = DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdSalesOrders", "PaymentRefInfo='CAP-ORD-31A'");
                Assert.NotEqual(0, lSalesOrderID);
                Assert.Equal(DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdSalesOrders", "OrderID=" + lSalesOrderID), (string)oOrder["purchase_units"][0]["invoice_id"]);
                Assert.Equal(4, DataMethods.glGetDBValue(oClientInfo, "CartType", "tdWPShoppingCarts", "ShoppingCartID=" + lCartID));
            }
            finally
            {
                System.Threading.Thread.CurrentThread.CurrentCulture = oCulture;
                DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsUserPreferences WHERE Preference='BasePayPal_URL'");
                // The outgoing folder the order's mail made for its sender is not left for other senders.
                gRemoveSenderFolder(oClientInfo, "info@webshop.example");
                // Nor is its sales order, which a later run would find by the same payment reference.
                DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdSalesOrderPos WHERE OrderID IN (SELECT OrderID FROM tdSalesOrders WHERE PaymentRefInfo='CAP-ORD-31A')");
                DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdSalesOrders WHERE PaymentRefInfo='CAP-ORD-31A'");
                ShoppingCartFunctions.gbSetCurrentShoppingCart(oCartInfo, 0);
                DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWPShoppingCartPos WHERE ShoppingCartID=" + lCartID);
                DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWPShoppingCarts WHERE ShoppingCartID=" + lCartID);
            }
        }
    }

    // The buyer comes back from PayPal to the element's page with the cart and PayPal's order.
    static bool mbExecute(ClientInfo oClientInfo, int lCartID, string sOrderID)
    {
        var oPortalInfo = new PortalInfo(oClientInfo, 1, new HttpRequest("", "http://127.0.0.1/Portal.aspx", "PageID=3101&PPE-ShoppintCartID=" + lCartID + "&OrderID=" + sOrderID));
        ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortalInfo, lCartID);
        var oPage = new WPPage();
        return oPage.bInit(oPortalInfo, 3101) && oPage.bExecuteCommand(3101);
    }
    [Fact]
    public void ReturnLinkCapturesOnTheSuccessPageWhichShowsARefusal()
    {
        ClientInfo oClientInfo = goSession();
        const string Portal = "Portal.aspx?ClientID=" + ClientID + "&PortalID=1&PageID=";
        var oCartInfo = new PortalInfo(oClientInfo, 1, null);
        using (var oServer = new PayPalServer.PayPalServer())
        {
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsUserPreferences WHERE Preference='BasePayPal_URL'");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsUserPreferences (Preference, UserName, PrefValue) VALUES ('BasePayPal_URL', '*', '" + oServer.BaseUrl + "')");
            var lCarts = new System.Collections.Generic.List<int>();
            try
            {
                // The buyer's cart, its button (amount, reference, return link), the order the button's script
                // creates at PayPal (amount sAmount, else the button's), which the buyer approves; then the return.
                System.Func<string, string> sPay = sAmount =>
                {
                    int lCartID = ShoppingCartFunctions.glCreateShoppingCart(oCartInfo);
                    lCarts.Add(lCartID);
                    ShoppingCartFunctions.gbSetCurrentShoppingCart(oCartInfo, lCartID);
                    DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPShoppingCartPos (PosID, ShoppingCartID, ProductID, Name1, Quantity, Price, PriceS, Unit) VALUES " +
                        "(" + (3100003 + lCarts.Count) + ", " + lCartID + ", 9471, 'Schraube', 3, 9.99, 29.97, 'Stk')");
                    string sButton = moApp.sRequest(Portal + "3101");
                    var oRequest = (System.Net.HttpWebRequest)System.Net.WebRequest.Create(oServer.BaseUrl + "v2/checkout/orders");
                    oRequest.Method = "POST";
                    oRequest.Headers.Add("Authorization", "Bearer " + oServer.Token);
                    byte[] abBody = System.Text.Encoding.UTF8.GetBytes("{\"purchase_units\":[{\"amount\":{\"currency_code\":\"EUR\",\"value\":\"" +
                        (sAmount ?? Regex.Match(sButton, "value: '([^']*)'").Groups[1].Value) + "\"},\"reference_id\":\"" + Regex.Match(sButton, "reference_id: '([^']*)'").Groups[1].Value + "\"}]}");
                    using (var oStream = oRequest.GetRequestStream()) oStream.Write(abBody, 0, abBody.Length);
                    JObject oOrder;
                    using (var oResponse = oRequest.GetResponse()) oOrder = JObject.Parse(new System.IO.StreamReader(oResponse.GetResponseStream()).ReadToEnd());
                    using (System.Net.WebRequest.Create((string)oOrder.SelectToken("links[?(@.rel=='approve')].href")).GetResponse()) { }
                    return moApp.sRequest(Regex.Match(sButton, "window.location.href = '/([^']*)'").Groups[1].Value + (string)oOrder["id"]);
                };
                Assert.Contains("<title>Ihre Bestellung</title>", sPay(null));
                Assert.Equal("COMPLETED", (string)oServer.Orders["ORDER-1"]["status"]);
                Assert.Equal(35.7m, DataMethods.gcGetDBValue(oClientInfo, "OrderSumGross", "tdSalesOrders", "PaymentRefInfo='CAP-ORDER-1'"));
                Assert.Equal(0, ShoppingCartFunctions.glGetCurrentShoppingCart(oCartInfo));
                // An order at PayPal of another amount than the cart's: refused, the page says why, nothing is captured.
                string sPage = System.Web.HttpUtility.HtmlDecode(sPay("30.00"));
                Assert.Contains("<title>Ihre Bestellung</title>", sPage);
                Assert.Contains("Die Artikel im Warenkorb haben sich zwischenzeitlich geändert", sPage);
                Assert.Equal("APPROVED", (string)oServer.Orders["ORDER-2"]["status"]);
                Assert.Equal(1, DataMethods.glGetDBValue(oClientInfo, "CartType", "tdWPShoppingCarts", "ShoppingCartID=" + lCarts[1]));
            }
            finally
            {
                DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsUserPreferences WHERE Preference='BasePayPal_URL'");
                gRemoveSenderFolder(oClientInfo, "info@webshop.example");
                DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdSalesOrderPos WHERE OrderID IN (SELECT OrderID FROM tdSalesOrders WHERE PaymentRefInfo='CAP-ORDER-1')");
                DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdSalesOrders WHERE PaymentRefInfo='CAP-ORDER-1'");
                ShoppingCartFunctions.gbSetCurrentShoppingCart(oCartInfo, 0);
                foreach (int lCartID in lCarts)
                {
                    DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWPShoppingCartPos WHERE ShoppingCartID=" + lCartID);
                    DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWPShoppingCarts WHERE ShoppingCartID=" + lCartID);
                }
            }
        }
    }
}
