/*
 * Drives the web portal over HTTP through the shared web application fixture, while the database
 * is seeded and checked through a direct session on the same client. mWithData wraps each test: it
 * runs the cleanup statements, inserts two shop products with customer prices plus the test's own
 * rows, runs the test body, and cleans up again even on failure. Carts are made in the database
 * and set as the visitor's current cart, and the portal pages then act on that cart. The PayPal
 * tests also start a local payment stub and point the PayPal base URL preference at it. One test
 * listens on a local socket to catch the order mail.
 */
using static TestSession;
using System.Linq;
using System.Text.RegularExpressions;
using System.Web;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.Shop;
using dorrador.Sys.Data;
using Xunit;

// The portal over HTTP (web/Portal.aspx, the AJAX page of the portal elements) with products
// 30780001-30780002 of the shop's template customer 9470 (net prices, 19 %): coupons redeemed into
// the cart (cart page 7, coupon element 73) priced by 006's coupon rules, the filter tree's values
// and the search preview through AJAXTools.aspx, the visit log that an anonymous rating (product
// page 2, element 74) is keyed by, and the PayPal PLUS return and order (stubs/PayPalServer): also through the
// schema's payment page 82 and order button 821, whose mail carries its template's document and whose refusal the page shows.
public class PortalCartTests : IClassFixture<AspSystemTests.WebApp>
{
    /// <summary>
    /// Base portal URL. The page number is appended to the trailing PageID=.
    /// </summary>
    const string Portal = "Portal.aspx?ClientID=wf00000000-0000-0000-0000-000000000001&PortalID=1&PageID=";
    const string Ajax = "ie50/webportal/elementtypes/AJAXTools/AJAXTools.aspx?Key=shop/&ClientID=wf00000000-0000-0000-0000-000000000001";
    /// <summary>
    /// Shared web application from the class fixture, which sends requests to the pages under test.
    /// </summary>
    readonly AspSystemTests.WebApp moApp;

    public PortalCartTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    /// <summary>
    /// Deletes are ordered so that subqueries still find their rows: sales orders are found through
    /// their positions before the positions go, and carts through their positions before positions
    /// whose cart is gone are removed.
    /// </summary>
    static readonly string[] masCleanUp = {
        "DELETE FROM tdProducts WHERE ProductID BETWEEN 30780001 AND 30780009", "DELETE FROM tdWebShopProducts WHERE ProductID BETWEEN 30780001 AND 30780009",
        "DELETE FROM tdProductCustomers WHERE CustomerID=9470 AND ProductID BETWEEN 30780001 AND 30780009",
        "DELETE FROM tdProductCustomerPrices WHERE CustomerID=9470 AND ProductID BETWEEN 30780001 AND 30780009",
        "DELETE FROM tdCoupons WHERE CouponID BETWEEN 30780001 AND 30780009", "DELETE FROM tdCouponNumbers WHERE NumberID BETWEEN 30780001 AND 30780009",
        "DELETE FROM tdWPPages WHERE PageID BETWEEN 30780001 AND 30780009", "DELETE FROM tdWPElements WHERE ElementID BETWEEN 30780010 AND 30780099",
        "DELETE FROM tdWPElementProperties WHERE ElementID BETWEEN 30780010 AND 30780099", "DELETE FROM tdWPRecordPermissions WHERE EntityID=5600 AND RecordID BETWEEN 30780010 AND 30780099",
        "DELETE FROM tdRatings WHERE RecordID BETWEEN 30780001 AND 30780009",
        "DELETE FROM tdSalesOrders WHERE OrderID IN (SELECT OrderID FROM tdSalesOrderPos WHERE ProductID BETWEEN 30780001 AND 30780009)",
        "DELETE FROM tdSalesOrderPos WHERE ProductID BETWEEN 30780001 AND 30780009",
        "DELETE FROM tdWPShoppingCarts WHERE ShoppingCartID IN (SELECT ShoppingCartID FROM tdWPShoppingCartPos WHERE ProductID BETWEEN 30780001 AND 30780009)",
        "DELETE FROM tdWPShoppingCartPos WHERE ShoppingCartID NOT IN (SELECT ShoppingCartID FROM tdWPShoppingCarts)",
        "DELETE FROM tsClientValues WHERE ValueName LIKE 'WebPortalParams_Filter%3078%' OR ValueName='WebPortalParams_Shop_CurrentShoppingCart_1'",
        "DELETE FROM tsUserPreferences WHERE Preference='BasePayPal_URL'" };

    /// <summary>
    /// Cleans up before seeding as well as after, so rows left by an aborted run cannot clash with
    /// the inserts. Product 30780003 is the coupons' product and is not put into the web shop.
    /// </summary>
    static void mWithData(ClientInfo oClientInfo, System.Action oTest, params string[] asSQL)
    {
        foreach (string sSQL in masCleanUp) DataMethods2.glDBExecute(oClientInfo, sSQL);
        try
        {
            foreach (string sSQL in new[] {
                "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, SalesUnit, BaseUnit, ProductGroup, Taxation, ProductType) VALUES " +
                    "(30780001, 'P-30h1', 'Becher 30h', 'Stk', 'Stk', 'Waren', 1, 1), (30780002, 'P-30h2', 'Schale 30h', 'Stk', 'Stk', 'Waren', 1, 1), " +
                    "(30780003, 'GS-30h', 'Gutschein 30h', 'Stk', 'Stk', 'Waren', 1, 1)",
                "INSERT INTO tdWebShopProducts (ProductID) VALUES (30780001), (30780002)",
                "INSERT INTO tdProductCustomers (CustomerID, ProductID, PriceDecimals, CurrUnit) VALUES (9470, 30780001, 2, 'EUR'), (9470, 30780002, 2, 'EUR')",
                "INSERT INTO tdProductCustomerPrices (CustomerID, ProductID, Quantity, Price) VALUES (9470, 30780001, 1, 12.5), (9470, 30780002, 1, 20)" }.Concat(asSQL))
                DataMethods2.glDBExecute(oClientInfo, sSQL);
            // The test body runs only after all the seed statements, so the rows passed in asSQL
            // can refer to the base products.
            oTest();
        }
        finally
        {
            // Errors raised during the test are cleared from the shared session before the cleanup
            // statements run on it.
            oClientInfo.oErrors.bClear();
            foreach (string sSQL in masCleanUp) DataMethods2.glDBExecute(oClientInfo, sSQL);
            // The outgoing folder an order's mail made for the shop's sender is not left for other senders.
            gRemoveSenderFolder(oClientInfo, "info@shop.example");
        }
    }

    // A cart of the visitor with 2 Becher (25) and 1 Schale (20), made his current cart.
    static int mlCart(ClientInfo oClientInfo)
    {
        // Portal 1 is the portal that the Portal and Ajax URLs address.
        var oPortalInfo = new PortalInfo(oClientInfo, 1, null);
        int lCartID = ShoppingCartFunctions.glCreateShoppingCart(oPortalInfo);
        // Making the new cart current stores it where the cleanup's
        // WebPortalParams_Shop_CurrentShoppingCart_1 value is removed, and the HTTP requests then
        // work on this cart.
        ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortalInfo, lCartID);
        // At 12.5 each, two Becher give 25. With one Schale at 20, the cart is worth 45 net.
        ShopFunctions.glAddProduct(oPortalInfo, 30780001, 0, 2);
        ShopFunctions.glAddProduct(oPortalInfo, 30780002, 0, 1);
        return lCartID;
    }

    /// <summary>
    /// Posts a form body, as a browser submitting the portal's form would.
    /// </summary>
    string msPost(string sPath, string sBody)
    {
        return moApp.sRequest(sPath, sBody, null, "application/x-www-form-urlencoded");
    }

    [Fact]
    public void RedeemedCouponsAreDeductedFromWhatTheCartLeaves()
    {
        var oClientInfo = goSession();
        mWithData(oClientInfo, () =>
        {
            int lCartID = mlCart(oClientInfo);
            // Each post sends the coupon command with one coupon number, so the coupons are
            // redeemed one at a time in this order.
            msPost(Portal + "7", "txtWebPortalCmd=73&Coupon_Value=GS-30h1");
            msPost(Portal + "7", "txtWebPortalCmd=73&Coupon_Value=GS-30h2");
            // A coupon of 15, then 10 % of the 30 left; the coupon with a minimum sum of 100 is refused.
            msPost(Portal + "7", "txtWebPortalCmd=73&Coupon_Value=GS-30h3");
            string sCart = "ShoppingCartID=" + lCartID;
            // The coupon of 15 is stored as a negative position, with tax -2.85, which is 19 % of
            // 15.
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdWPShoppingCartPos", sCart + " AND CouponNumberID=30780001 AND Price=-15 AND PriceS=-15 AND TaxAmount=-2.85"));
            // 45 - 15 leaves 30, and 10 % of that is 3. The third coupon's minimum of 100 is more
            // than the cart's 45, so it adds no row.
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdWPShoppingCartPos", sCart + " AND CouponNumberID=30780002 AND Price=-3"));
            Assert.Equal(4, DataMethods.glGetDBCount(oClientInfo, "tdWPShoppingCartPos", sCart));
            // 4 positions are the two products and two coupons, and 25 + 20 - 15 - 3 = 27.
            Assert.Equal(27m, DataMethods.gcGetDBValue(oClientInfo, "SUM(PriceS)", "tdWPShoppingCartPos", sCart));
        },
            "INSERT INTO tdCoupons (CouponID, ProductID, CalcMode, CouponValue, CurrUnit, MinPosSum) VALUES (30780001, 30780003, 0, 15, 'EUR', 0), " +
                "(30780002, 30780003, 1, 10, 'EUR', 0), (30780003, 30780003, 0, 5, 'EUR', 100)",
            "INSERT INTO tdCouponNumbers (NumberID, CouponID, CouponNumber, CouponUsed) VALUES (30780001, 30780001, 'GS-30h1', 0), " +
                "(30780002, 30780002, 'GS-30h2', 0), (30780003, 30780003, 'GS-30h3', 0)");
    }

    [Fact]
    public void AjaxPageKeepsFilterValuesAndPreviewsTheSearch()
    {
        var oClientInfo = goSession();
        mWithData(oClientInfo, () =>
        {
            // Common part of every filter call: the page, the container and the group that the
            // elements belong to.
            string sSet = Ajax + "&Cmd=SetFilterValue&PageID=30780001&FilterContainerID=30780011&FilterGroupID=30780012";
            msPost(sSet + "&ElementID=30780013&Mode=2", "Value=-1");
            msPost(sSet + "&ElementID=30780015&Mode=0&IsScaleValueFrom=-1", "Value=10");
            // ReloadElementID asks for the container's HTML back, which carries all three values
            // set so far.
            string sFilter = msPost(sSet + "&ElementID=30780014&Mode=5&ReloadElementID=30780011", "Value=Sch");
            // The container drawn again shows the visitor's values; an element outside the container is refused.
            Assert.Matches("id=\"Neu\"  checked=checked", sFilter);
            Assert.Contains("id=\"Preis_From\"  value=\"10\"", sFilter);
            Assert.Contains("id=\"Suche\"  value=\"Sch\"", sFilter);
            // A container ID with no element rows is refused with the bare ERROR; answer.
            Assert.Equal("ERROR;", msPost(Ajax + "&Cmd=SetFilterValue&FilterContainerID=30780099&ElementID=30780013&Mode=2", "Value=-1"));
            // Setting the checkbox back to 0 removes its stored value instead of keeping a 0, as
            // the count of zero shows.
            msPost(sSet + "&ElementID=30780013&Mode=2", "Value=0");
            Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tsClientValues", "ValueName LIKE 'WebPortalParams_FilterTreeValue_%30780013'"));
            // The preview: the shop's products that match, linked to the page named.
            Assert.Equal("<a href=\"/" + Portal + "2&ProductID=30780002\">Schale 30h</a>", moApp.sRequest(Ajax + "&Cmd=SearchPreview&PageID=2&SearchText=Schale+30h"));
            Assert.Equal("", moApp.sRequest(Ajax + "&Cmd=SearchPreview&PageID=2&SearchText=30hxyz"));
            // A container kept for the group Partner: for a visitor outside it neither drawn nor its controls' values kept; nor another portal's element.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPRecordPermissions (EntityID,RecordID,PermissionGroup) VALUES (5600,30780011,'Partner')");
            // With the container restricted to a group the visitor is not in, the new value is
            // refused and the earlier value Sch stays stored.
            Assert.Equal("ERROR;", msPost(sSet + "&ElementID=30780014&Mode=5&ReloadElementID=30780011", "Value=Tasse"));
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tsClientValues", "ValueName='WebPortalParams_FilterElementValue_30780011_30780014' AND ClientValue='Sch'"));
            Assert.Equal("ERROR;", moApp.sRequest(Ajax + "&Cmd=DrawElement&PageID=30780001&ElementID=30780012"));
            // The permission row is removed, so that the refusal below comes only from the element
            // now belonging to portal 2.
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdWPElements SET PortalID=2 WHERE ElementID=30780015");
            DataMethods2.glDBDelete(oClientInfo, "tdWPRecordPermissions", "EntityID=5600 AND RecordID=30780011");
            Assert.Equal("ERROR;", moApp.sRequest(Ajax + "&Cmd=DrawElement&PageID=30780001&ElementID=30780015"));
        },
            "INSERT INTO tdWPPages (PageID, PortalID, PageDesc) VALUES (30780001, 1, 'Filter 30h')",
            "INSERT INTO tdWPElements (ElementID, PortalID, PageID, ParentElement, ElementIndex, ElementName, ElementTypeID) VALUES " +
                "(30780011, 1, 30780001, 0, 1, 'Filter', 8406), (30780012, 1, 30780001, 30780011, 1, 'Gruppe', 8407), (30780013, 1, 30780001, 30780012, 1, 'Neu', 8409), " +
                "(30780014, 1, 30780001, 30780012, 2, 'Suche', 8413), (30780015, 1, 30780001, 30780012, 3, 'Preis', 8410)",
            "INSERT INTO tdWPElementProperties (ElementID, PropertyName, PropertyValue) VALUES (30780011, 'ElementToReloadID', '30780014'), " +
                "(30780011, 'FilterEntity', '2000'), (30780013, 'FilterRefValue', '1;Neu'), (30780013, 'FilterTypeInfo', 'CHECK;2000;;0'), " +
                "(30780014, 'FilterRefValue', '1;Name'), (30780015, 'FilterRefValue', '1;Preis')");
    }

    [Fact]
    public void AnonymousRatingsAreKeyedByTheVisitLog()
    {
        var oClientInfo = goSession();
        mWithData(oClientInfo, () =>
        {
            // The product page draws the rating form for the anonymous visitor, whose visit the page logged.
            Assert.Contains("name=\"RatingRecordID_2000\" value=\"30780001\"", moApp.sRequest(Portal + "2&ProductID=30780001"));
            // Requesting the product page stored its visit log ID as a client value, with a log
            // head and a position for page 2.
            int lLogID = ClientValues.glGetClientValue(oClientInfo, "WebPortal_LogID");
            Assert.True(DataMethods.gbDBExists(oClientInfo, "LogID", "tdWPLog", "LogID=" + lLogID));
            Assert.True(DataMethods.gbDBExists(oClientInfo, "LogID", "tdWPLogPos", "LogID=" + lLogID + " AND PageID=2"));
            msPost(Portal + "2", "txtWebPortalCmd=74&RatingRecordID_2000=30780001&Stars_Value=4&MemoText=gut");
            msPost(Portal + "2", "txtWebPortalCmd=74&RatingRecordID_2000=30780002&Stars_Value=5");
            // A second rating of the same product from the same visit updates the one row. Its
            // stars become 2, and the memo gut from the first post stays because this post sends
            // none.
            msPost(Portal + "2", "txtWebPortalCmd=74&RatingRecordID_2000=30780001&Stars_Value=2");
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdRatings", "RecordID=30780001 AND Rating=2 AND MemoText='gut' AND AddressID=0 AND WPLogID=" + lLogID));
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdRatings", "RecordID=30780002 AND Rating=5 AND WPLogID=" + lLogID));
        });
    }

    [Fact]
    public void PayPalPlusReturnShowsTheOrderButtonWhichPlacesTheOrder()
    {
        var oClientInfo = goSession();
        // The stub stands in for PayPal for the whole test and is disposed after mWithData has
        // cleaned up.
        using (var oServer = new PayPalServer.PayPalServer())
            mWithData(oClientInfo, () =>
            {
                int lCartID = mlCart(oClientInfo);
                // Opening the payment page makes its wall element create one payment at the stub.
                // Single() fails if none or several were made.
                moApp.sRequest(Portal + "30780002");
                var oPayment = oServer.Payments.Values.Single();
                // The gross total is 45 net plus 19 %, which is 53.55.
                Assert.Equal("53.55", (string)oPayment["transactions"][0]["amount"]["total"]);
                // PayPal calls the return, cancel and notify links from outside: each is its page's absolute
                // address on the web root the settings name (WebRootName; by SSL for notify).
                string sLink(bool bSSL, string sPage, string sType) => SysOptions.get_sWebRootName(bSSL, "") + "/" + Portal + sPage + "&txtWebPortalCmd=30780021&URLTYPE=" + sType;
                Assert.Equal(sLink(false, "30780003", "RETURN"), (string)oPayment["redirect_urls"]["return_url"]);
                Assert.Equal(sLink(false, "30780002", "CANCEL"), (string)oPayment["redirect_urls"]["cancel_url"]);
                Assert.Equal(sLink(true, "30780003", "NOTIFY"), (string)oPayment["transactions"][0]["notify_url"]);
                // The buyer approves at PayPal, which sends him back: the confirmation page shows the order button and places no order.
                string sPage = moApp.sRequest(PayPalPlusTests.goApprove(oPayment).PathAndQuery.TrimStart('/'));
                Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdWPShoppingCarts", "ShoppingCartID=" + lCartID));
                // The order button is read from its location.href target, which is HTML-decoded
                // because & appears encoded in the page.
                string sButton = HttpUtility.HtmlDecode(Regex.Match(sPage, "location.href='/([^']*)'").Groups[1].Value);
                Assert.Contains("txtWebPortalCmd=30780023", sButton);
                // The click places the order of the cart and executes the payment.
                moApp.sRequest(sButton);
                // After the order the cart has type 4 and holds the new order's ID.
                int lOrderID = DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdWPShoppingCarts", "ShoppingCartID=" + lCartID + " AND CartType=4");
                Assert.Equal(53.55m, DataMethods.gcGetDBValue(oClientInfo, "OrderSumGross", "tdSalesOrders", "OrderID=" + lOrderID));
                Assert.Equal("approved", (string)oPayment["state"]);
                Assert.Equal(oServer.PayerID, (string)oPayment["payer"]["payer_info"]["payer_id"]);
                // Placing the order leaves the visitor with no current cart.
                Assert.Equal(0, ShoppingCartFunctions.glGetCurrentShoppingCart(new PortalInfo(oClientInfo, 1, null)));
            },
                "INSERT INTO tsUserPreferences (Preference, UserName, PrefValue) VALUES ('BasePayPal_URL', '*', '" + oServer.BaseUrl + "')",
                "INSERT INTO tdWPPages (PageID, PortalID, PageDesc) VALUES (30780002, 1, 'Zahlung 30h'), (30780003, 1, 'Bestellen 30h')",
                "INSERT INTO tdWPElements (ElementID, PortalID, PageID, ParentElement, ElementIndex, ElementName, ElementTypeID) VALUES " +
                    "(30780021, 1, 30780002, 0, 1, 'Wall', 821), (30780022, 1, 30780002, 0, 2, 'Checkout', 822), (30780023, 1, 30780003, 0, 1, 'Execute', 823)",
                "INSERT INTO tdWPElementProperties (ElementID, PropertyName, PropertyValue) VALUES (30780021, 'PPPClientID', 'client'), " +
                    "(30780021, 'PPPSecret', 'secret'), (30780021, 'Sandbox', '-1'), (30780021, 'ConfirmationPageID', '30780003')");
    }
    // A cart of the visitor with 2 Becher at the customer's gross price (the order's gross sum, which the PLUS payment takes).
    static int mlGrossCart(ClientInfo oClientInfo)
    {
        // The position is inserted directly at the gross price 14.875, which is 12.5 plus 19 %, so
        // two cost 29.75. It does not go through glAddProduct.
        var oPortalInfo = new PortalInfo(oClientInfo, 1, null);
        int lCartID = ShoppingCartFunctions.glCreateShoppingCart(oPortalInfo);
        ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortalInfo, lCartID);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPShoppingCartPos (PosID, ShoppingCartID, ProductID, Name1, Quantity, Price, PriceS, Unit, CouponNumberID) VALUES " +
            "(30780001, " + lCartID + ", 30780001, 'Becher 30h', 2, 14.875, 29.75, 'Stk', NULL)");
        return lCartID;
    }

    // The seeded PLUS pages: the wall of page 82 creates the payment of the cart, the return (approved at
    // PayPal, else the return link called as it is) shows the order button of page 83, which is clicked.
    string msClickOrderButton(PayPalServer.PayPalServer oServer, bool bApprove)
    {
        // Page 82 and its confirmation page 83 come from the database's own rows, so these tests
        // seed no portal pages.
        moApp.sRequest(Portal + "82");
        var oPayment = oServer.Payments.Values.Single();
        // Without approval, the return link is built by hand from the payment ID and the stub's
        // payer ID, and the payment at the stub stays unapproved.
        string sPage = moApp.sRequest(bApprove ? PayPalPlusTests.goApprove(oPayment).PathAndQuery.TrimStart('/')
            : Portal + "83&txtWebPortalCmd=820&URLTYPE=RETURN&paymentId=" + oPayment["id"] + "&PayerID=" + oServer.PayerID);
        // Follows the order button found in the confirmation page and returns the page the click
        // produces.
        return moApp.sRequest(HttpUtility.HtmlDecode(Regex.Match(sPage, "location.href='/([^']*)'").Groups[1].Value));
    }

    [Fact]
    public void PayPalPlusOrderButtonShowsPayPalsRefusalOfAnUnapprovedPayment()
    {
        var oClientInfo = goSession();
        using (var oServer = new PayPalServer.PayPalServer())
            mWithData(oClientInfo, () =>
            {
                int lCartID = mlGrossCart(oClientInfo);
                string sPage = HttpUtility.HtmlDecode(msClickOrderButton(oServer, false));
                // The page shows PayPal's refusal in its error block, and the cart gets no order.
                Assert.Matches("<div class=\"wfErrorText\">[^<]*nicht durch PayPal autorisiert", sPage);
                Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdWPShoppingCarts", "ShoppingCartID=" + lCartID));
            },
                "INSERT INTO tsUserPreferences (Preference, UserName, PrefValue) VALUES ('BasePayPal_URL', '*', '" + oServer.BaseUrl + "')");
    }

    [Fact]
    public void PayPalPlusOrderMailCarriesTheDocumentOfItsTemplateStoredAsAFile()
    {
        var oClientInfo = goSession();
        // A document of the order button's mail template 821, stored as a file in the web application's document folder.
        string sDocPath = Regex.Match(System.IO.File.ReadAllText(System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "web", "Web.config")),
            "key=\"DocPath\" value=\"([^\"]*)\"").Groups[1].Value;
        // The file is placed in a subfolder named by the encrypted name of the current database,
        // under the DocPath set in the web application's Web.config four levels above the test
        // output folder.
        string sFile = System.IO.Path.Combine(sDocPath, dorrador.Sys.Tools.StringFunctions.gsEncryptString(oClientInfo.oClientProperties.get_sCurrentDatabase(false)), "agb30h.pdf");
        // Port 0 lets the operating system choose a free port, which is then written into the mail
        // folder's SMTP settings.
        var oListener = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
        using (var oServer = new PayPalServer.PayPalServer())
            mWithData(oClientInfo, () =>
            {
                oListener.Start();
                try
                {
                    // Only a few bytes are written. The check below looks only for the file name
                    // in the mail.
                    System.IO.File.WriteAllText(sFile, "%PDF-1.1 AGB 30h");
                    // The template customer gets an e-mail address so the order mail has a
                    // recipient.
                    DataMethods2.glDBExecute(oClientInfo, "UPDATE tdAddresses SET EMail='kaeufer30h@example.org' WHERE AddressID=9470");
                    DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdDocuments (DocumentID, DocumentPath, DocumentType, DocumentDesc, DocumentTypeDesc) VALUES (30780001, 'agb30h.pdf', 0, 'AGB 30h', 'application/pdf')");
                    DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdDocumentReferences (ReferenceID, DocumentID, TypeID) VALUES (821, 30780001, 24)");
                    // The template's sender sends through an outgoing folder to the listener (the shop's copy of the order may come first).
                    DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailFolders (MailFolderID, MailFolderName, MailFolderType, Owner) VALUES (30780001, 'F30h', 'mfOutgoing', 'ADM')");
                    dorrador.Sys.Email.FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 30780001, "EMail", "bestellung@shop.example");
                    dorrador.Sys.Email.FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 30780001, "SMTPServer", "127.0.0.1");
                    dorrador.Sys.Email.FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 30780001, "SMTPPort", ((System.Net.IPEndPoint)oListener.LocalEndpoint).Port.ToString());
                    // The task listens in the background while the order is placed. It reads a
                    // first session and, if that session does not come from the template's sender,
                    // a second one.
                    var tData = System.Threading.Tasks.Task.Run(() =>
                    {
                        string sData = msReceiveOne(oListener);
                        return sData.Contains("FROM:<bestellung@shop.example>") ? sData : msReceiveOne(oListener);
                    });
                    int lCartID = mlGrossCart(oClientInfo);
                    msClickOrderButton(oServer, true);
                    Assert.NotEqual(0, DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdWPShoppingCarts", "ShoppingCartID=" + lCartID + " AND CartType=4"));
                    // Waits up to 30 seconds for the mail, so a missing send fails the test
                    // instead of hanging it.
                    Assert.True(tData.Wait(30000));
                    Assert.Contains("RCPT TO:<kaeufer30h@example.org>", tData.Result);
                    Assert.Contains("filename=agb30h.pdf", tData.Result);
                }
                finally
                {
                    // These steps undo the test's own files and rows before mWithData's general
                    // cleanup runs.
                    oListener.Stop();
                    System.IO.File.Delete(sFile);
                    DataMethods2.glDBExecute(oClientInfo, "UPDATE tdAddresses SET EMail=NULL WHERE AddressID=9470");
                    DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdDocumentReferences WHERE DocumentID=30780001");
                    DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdDocuments WHERE DocumentID=30780001");
                    gRemoveMailFolders(oClientInfo, "MailFolderID=30780001");
                    gRemoveSenderFolder(oClientInfo, "kaeufer30h@example.org");
                }
            },
                "INSERT INTO tsUserPreferences (Preference, UserName, PrefValue) VALUES ('BasePayPal_URL', '*', '" + oServer.BaseUrl + "')");
    }
}
