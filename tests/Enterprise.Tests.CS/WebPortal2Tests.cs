/*
 * Tests the portal's shop elements in two ways. Some tests send HTTP requests to Portal.aspx on
 * the shared web app fixture; others build a WPPage in process with goPage or goPost and call
 * bDrawElements, or bExecuteCommand for an element ID. Each test changes seeded rows such as
 * prices, carts, coupons, permissions and preferences, and restores or deletes them in a finally
 * block so later tests find the seeded state again. The messages elements leave, the
 * WebPortalParams_InfoText client value and the session's error list, are cleared the same way.
 */
using static TestSession;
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
    /// <summary>
    /// This client ID is put into every Portal.aspx URL requested over HTTP.
    /// </summary>
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";
    readonly AspSystemTests.WebApp moApp;

    public WebPortal2Tests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    /// <summary>
    /// The portal page is built by PortalShopElementsTests.goPage for the page ID, with the query
    /// string as its request.
    /// </summary>
    static WPPage goPage(ClientInfo oClientInfo, int lPageID, string sQuery) => PortalShopElementsTests.goPage(oClientInfo, lPageID, sQuery);

    [Fact]
    public void CacheContainerServesTheDrawnPriceUntilItExpires()
    {
        var oClientInfo = goSession();
        // Clearing element 20's cache makes the first request draw the price and store exactly one
        // entry.
        DataMethods2.glDBDelete(oClientInfo, "tsTempWPCache", "ElementID=20");
        string sPage = moApp.sRequest("Portal.aspx?ClientID=" + ClientID + "&PortalID=1&PageID=2&ProductID=9471");
        Assert.Contains("<title>Produkt</title>", sPage);
        Assert.Contains("<span id=\"Price\" >", sPage);
        // Both comma and dot are accepted as the decimal separator of 10.00.
        Assert.Matches("Price_Price[^>]*>10[,.]00<", sPage);
        Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tsTempWPCache", "ElementID=20"));
        // A new price is not shown while the cached entry lives; an expired entry is drawn anew.
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdProductCustomerPrices SET Price=12 WHERE CustomerID=9470 AND ProductID=9471 AND Quantity=1");
        try
        {
            var osHTML = new FastString();
            // The in-process draw finds the entry stored by the HTTP request, so the raised price
            // of 12 does not appear yet.
            goPage(oClientInfo, 2, "ProductID=9471").bDrawElements(osHTML, 0);
            Assert.Matches("Price_Price[^>]*>10[,.]00<", osHTML.sString);
            // Moving the entry's date back one hour makes the next draw treat it as expired and
            // read the price anew.
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tsTempWPCache SET EntryDate=EntryDate-INTERVAL '1 hour' WHERE ElementID=20");
            osHTML = new FastString();
            goPage(oClientInfo, 2, "ProductID=9471").bDrawElements(osHTML, 0);
            Assert.Matches("Price_Price[^>]*>12[,.]00<", osHTML.sString);
        }
        finally
        {
            // The seeded price of 10 is restored and the cache entry dropped, so the first request
            // of a later run draws again.
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdProductCustomerPrices SET Price=10 WHERE CustomerID=9470 AND ProductID=9471 AND Quantity=1");
            DataMethods2.glDBDelete(oClientInfo, "tsTempWPCache", "ElementID=20");
        }
    }

    [Fact]
    public void ProductNotificationFormStoresOneOpenRequestAndATask()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdWPProductNotifications", "ElementID=22");
        // The tasks are matched by their description text because their IDs are not known
        // beforehand.
        DataMethods2.glDBDelete(oClientInfo, "tsTasks", "TaskDesc LIKE 'Benachrichtigung P-9471%'");
        try
        {
            // The notification command runs twice with the same product and address.
            for (int i = 0; i < 2; i++)
                Assert.True(goPage(oClientInfo, 2, "ProductID=9471&EMailAddress=kunde@example.com").bExecuteCommand(22));
            // Two runs leave one open request but two tasks, so a repeated request is not stored
            // again, yet each run adds a task.
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdWPProductNotifications", "ElementID=22 AND ProductID=9471 AND EMail='kunde@example.com' AND IsCompleted=0"));
            // The stored request carries customer 9470.
            Assert.Equal(9470, DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdWPProductNotifications", "ElementID=22"));
            Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tsTasks", "TaskDesc='Benachrichtigung P-9471 an kunde@example.com'"));
            // The command's confirmation is read from the client value that holds the portal's
            // info text.
            Assert.Equal("Gespeichert", ClientValues.gsGetClientValue(oClientInfo, "WebPortalParams_InfoText", ""));
        }
        finally
        {
            DataMethods2.glDBDelete(oClientInfo, "tdWPProductNotifications", "ElementID=22");
            DataMethods2.glDBDelete(oClientInfo, "tsTasks", "TaskDesc LIKE 'Benachrichtigung P-9471%'");
            // The info text is cleared through a PortalInfo for portal 1, the portal goPage uses.
            Toolfunctions.gbSetInfoText(new PortalInfo(oClientInfo, 1, null), "");
        }
    }

    [Fact]
    public void ProductNotificationRejectsABadAddressAndAnotherPortalsElement()
    {
        var oClientInfo = goSession();
        // Clearing earlier errors makes sure the message checked below comes from this call.
        oClientInfo.oErrors.bClear();
        Assert.False(goPage(oClientInfo, 2, "ProductID=9471&EMailAddress=kein-mail").bExecuteCommand(22));
        Assert.Contains("Falsche Adresse: kein-mail", oClientInfo.oErrors.sErrText());
        // A refused address leaves no request stored for element 22.
        Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdWPProductNotifications", "ElementID=22"));
        // An element of another portal runs no command from this portal's page.
        var oPage = new WPPage();
        // Only the portal differs from the calls above: the page is built for portal 2 with the
        // same query and page ID.
        oPage.bInit(new PortalInfo(oClientInfo, 2, new HttpRequest("", "http://127.0.0.1/Portal.aspx", "ProductID=9471&EMailAddress=kunde@example.com")), 2);
        Assert.False(oPage.bExecuteCommand(22));
        Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdWPProductNotifications", "ElementID=22"));
        // Nor an element kept for a permission group from a visitor outside it (as it is not drawn for him).
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPRecordPermissions (EntityID,RecordID,PermissionGroup) VALUES (5600,22,'Partner')");
        try
        {
            // The tdWPRecordPermissions row restricts element 22 to Partner, and the session's
            // visitor is not in that group, so the command is refused.
            Assert.False(goPage(oClientInfo, 2, "ProductID=9471&EMailAddress=kunde@example.com").bExecuteCommand(22));
            Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdWPProductNotifications", "ElementID=22"));
        }
        finally
        {
            DataMethods2.glDBDelete(oClientInfo, "tdWPRecordPermissions", "EntityID=5600 AND RecordID=22");
        }
    }

    [Fact]
    public void ChildOfARestrictedContainerRunsNoCommandForAVisitorOutsideItsGroup()
    {
        var oClientInfo = goSession();
        // The notification form inside the price container kept for the group Partner, which the page draws only through the container.
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdWPElements SET ParentElement=20 WHERE ElementID=22");
        // The restriction is put on container 20 rather than on element 22, so the refusal must
        // come from the parent.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPRecordPermissions (EntityID,RecordID,PermissionGroup) VALUES (5600,20,'Partner')");
        try
        {
            Assert.False(goPage(oClientInfo, 2, "ProductID=9471&EMailAddress=kunde@example.com").bExecuteCommand(22));
            Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdWPProductNotifications", "ElementID=22"));
        }
        finally
        {
            // Element 22 is moved back to ParentElement 0 and the container's restriction removed.
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdWPElements SET ParentElement=0 WHERE ElementID=22");
            DataMethods2.glDBDelete(oClientInfo, "tdWPRecordPermissions", "EntityID=5600 AND RecordID=20");
        }
    }

    [Fact]
    public void TabMenuListsTheSubpagesTheVisitorMaySee()
    {
        // Page 3 holds the tab menu AccountMenu.
        string sPage = moApp.sRequest("Portal.aspx?ClientID=" + ClientID + "&PortalID=1&PageID=3");
        Assert.Contains("<div id=\"AccountMenu\">", sPage);
        // Each entry's id is the menu name, _A and the target page ID, and its link keeps the
        // client and portal of the request.
        Assert.Contains(" id=\"AccountMenu_A5\" href=\"/Portal.aspx?ClientID=" + ClientID + "&PortalID=1&PageID=5\">Adressen</a>", sPage);
        // Page 4 is open to the permission group Partner only, page 6 is not in the menu.
        Assert.DoesNotContain("AccountMenu_A4", sPage);
        Assert.DoesNotContain("AccountMenu_A6", sPage);
        // The menu becomes tabs through a jQuery tabs() call on its div.
        Assert.Contains("$(\"#AccountMenu\").tabs();", sPage);
    }

    [Fact]
    public void ReorderPutsTheOrdersGoodsIntoTheCartAndTheCartShowsItsTax()
    {
        var oClientInfo = goSession();
        var oPortal = new PortalInfo(oClientInfo, 1, null);
        // The schema's sales tax row (product and customer taxation 1: group 1, 19 %), which the
        // tax matrix tests of 015 rebuild away.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdTaxMatrix (TaxProduct,TaxBusinessPartner,SalesTax,TaxGroup,TaxGroupThreshold) " +
            "SELECT 1,1,-1,1,1 WHERE NOT EXISTS (SELECT 1 FROM tdTaxMatrix WHERE TaxProduct=1 AND TaxBusinessPartner=1 AND SalesTax=-1)");
        // Setting the current cart to 0 makes the reorder command create a new cart.
        dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortal, 0);
        // Command 71 on page 7 reorders order 9601, which the query names.
        Assert.True(goPage(oClientInfo, 7, "OrderID=9601").bExecuteCommand(71));
        // The new cart is read back as the portal's current cart.
        int lCartID = dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.glGetCurrentShoppingCart(oPortal);
        try
        {
            Assert.NotEqual(0, lCartID);
            Assert.Equal(9470, DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdWPShoppingCarts", "ShoppingCartID=" + lCartID));
            // The coupon position of the order is not ordered again.
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdWPShoppingCartPos", "ShoppingCartID=" + lCartID));
            // The product line keeps quantity 3 and a line total of 30, so 10 per piece.
            Assert.Equal(30m, DataMethods.gcGetDBValue(oClientInfo, "PriceS", "tdWPShoppingCartPos", "ShoppingCartID=" + lCartID + " AND ProductID=9471 AND Quantity=3"));
            string sPage = moApp.sRequest("Portal.aspx?ClientID=" + ClientID + "&PortalID=1&PageID=7");
            // A base of 30.00 at 19 % gives 30 × 0.19 = 5.70 tax; the label shows the quantity,
            // tax, rate and base.
            Assert.Matches("<label id=\"TaxSum\" >3 Stk\\.: 5[,.]70 MwSt\\. \\(19 %\\) auf 30[,.]00</label>", sPage);
            // Without an order to reorder nothing is added.
            Assert.False(goPage(oClientInfo, 7, "").bExecuteCommand(71));
            // There is still one position, because the failed command left the current cart
            // unchanged.
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdWPShoppingCartPos", "ShoppingCartID=" + lCartID));
        }
        finally
        {
            DataMethods2.glDBDelete(oClientInfo, "tdWPShoppingCartPos", "ShoppingCartID=" + lCartID);
            DataMethods2.glDBDelete(oClientInfo, "tdWPShoppingCarts", "ShoppingCartID=" + lCartID);
        }
    }

    /// <summary>
    /// Raises the WebPortal DataSourceClause before-event for the named data source. The event
    /// object holds a PortalInfo for portal 1 whose request carries the query string. The method
    /// returns the Clause property a handler set, or an empty string.
    /// </summary>
    static string msClause(ClientInfo oClientInfo, string sQuery, string sDataSource)
    {
        var oDataSource = new DynamicObject();
        oDataSource.set_Prop("PortalInfo", new PortalInfo(oClientInfo, 1, new HttpRequest("", "http://127.0.0.1/Portal.aspx", sQuery)));
        Assert.True(dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "WebPortal", "DataSourceClause", sDataSource, oDataSource));
        return oDataSource.get_sProp("Clause", "");
    }

    [Fact]
    public void ShopDataSourceHandlerNarrowsListsToTheCurrentCartAndTheSearch()
    {
        var oClientInfo = goSession();
        var oPortal = new PortalInfo(oClientInfo, 1, null);
        dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortal, 0);
        // With no current cart the clause 1=2 matches no rows, so the cart list is empty.
        Assert.Equal("1=2", msClause(oClientInfo, "", "WebshopCartCurr"));
        int lCartID = dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.glCreateShoppingCart(oPortal);
        try
        {
            dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortal, lCartID);
            // With a current cart the list is narrowed to that cart's positions.
            Assert.Equal("tdWPShoppingCartPos.ShoppingCartID=" + lCartID, msClause(oClientInfo, "", "WebshopCartCurr"));
        }
        finally
        {
            DataMethods2.glDBDelete(oClientInfo, "tdWPShoppingCarts", "ShoppingCartID=" + lCartID);
        }
        // A shop product list takes the visitor's search text; a quote in it stays inside the string.
        string sClause = msClause(oClientInfo, "SearchText=P-94'", "ShopProductClause");
        // The quote in P-94' is doubled in both LIKE patterns, and the clause also drops inactive
        // and hidden products.
        Assert.Equal("tdProducts.InActive=0 AND tdWebshopProducts.HideProduct=0 AND (tdProducts.ProductNumber LIKE '%P-94''%' OR tdProducts.Name1 LIKE '%P-94''%')", sClause);
        // The clause runs as a real condition and matches no product.
        Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdProducts INNER JOIN tdWebshopProducts ON tdWebshopProducts.ProductID=tdProducts.ProductID", sClause));
        // The search text P-9471 matches exactly one visible shop product.
        Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdProducts INNER JOIN tdWebshopProducts ON tdWebshopProducts.ProductID=tdProducts.ProductID",
            msClause(oClientInfo, "SearchText=P-9471", "ShopProductClause")));
    }
    // A page whose request carries the posted form fields (name, value, ...), as the elements read them.
    static WPPage goPost(ClientInfo oClientInfo, int lPageID, params string[] asForm) => PortalShopElementsTests.goPage(oClientInfo, lPageID, "", asForm);

    [Fact]
    public void CouponElementPutsTheCouponIntoTheCartOnce()
    {
        var oClientInfo = goSession();
        var oPortal = new PortalInfo(oClientInfo, 1, null);
        // The cart gets one product line of 3 × 10 = 30 and is made current before the coupon is
        // posted.
        int lCartID = dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.glCreateShoppingCart(oPortal);
        // Coupon number 96111 is marked unused first, in case an earlier run left it used.
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCouponNumbers SET CouponUsed=0 WHERE NumberID=96111");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPShoppingCartPos (PosID, ShoppingCartID, ProductID, Name1, Quantity, Price, PriceS, Unit) VALUES (8401, " + lCartID + ", 9471, 'Schraube', 3, 10, 30, 'Stk')");
        dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortal, lCartID);
        try
        {
            oClientInfo.oErrors.bClear();
            // Command 73 reads the posted Coupon_Value field.
            Assert.True(goPost(oClientInfo, 7, "Coupon_Value", "GS-96111").bExecuteCommand(73));
            Assert.Equal("", oClientInfo.oErrors.sErrText());
            // The coupon becomes a cart position of its own: product 9611, linked to number 96111
            // and carrying the entered text.
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdWPShoppingCartPos", "ShoppingCartID=" + lCartID + " AND ProductID=9611 AND CouponNumberID=96111 AND TextInfo='GS-96111'"));
            Assert.Equal("Gutschein hinzugefügt", ClientValues.gsGetClientValue(oClientInfo, "WebPortalParams_InfoText", ""));
            // The same number a second time is refused.
            Assert.True(goPost(oClientInfo, 7, "Coupon_Value", "GS-96111").bExecuteCommand(73));
            // The command still returns true and records the refusal in the error list.
            Assert.Contains("Gutschein schon verwendet", oClientInfo.oErrors.sErrText());
            // Two positions remain, the product line and the single coupon line.
            Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdWPShoppingCartPos", "ShoppingCartID=" + lCartID));
        }
        finally
        {
            oClientInfo.oErrors.bClear();
            dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortal, 0);
            DataMethods2.glDBDelete(oClientInfo, "tdWPShoppingCartPos", "ShoppingCartID=" + lCartID);
            DataMethods2.glDBDelete(oClientInfo, "tdWPShoppingCarts", "ShoppingCartID=" + lCartID);
            // The coupon is reset to unused, because redeeming it changes CouponUsed, as the next
            // test checks.
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCouponNumbers SET CouponUsed=0 WHERE NumberID=96111");
            Toolfunctions.gbSetInfoText(oPortal, "");
        }
    }

    // A single-use coupon stays used once redeemed, so another cart cannot take it again.
    [Fact]
    public void SingleUseCouponStaysUsedForTheNextCart()
    {
        var oClientInfo = goSession();
        var oPortal = new PortalInfo(oClientInfo, 1, null);
        int lCartID = dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.glCreateShoppingCart(oPortal);
        int lCartID2 = dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.glCreateShoppingCart(oPortal);
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCouponNumbers SET CouponUsed=0 WHERE NumberID=96111");
        // Both cart IDs go in as the parameters @Cart and @Cart2, which the insert, the count and
        // the cleanup reuse.
        var oCarts = new QueryParams("Cart", lCartID);
        oCarts.AddParam("Cart2", lCartID2);
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdWPShoppingCartPos (PosID, ShoppingCartID, ProductID, Name1, Quantity, Price, PriceS, Unit) VALUES (8403, @Cart, 9471, 'Schraube', 3, 10, 30, 'Stk'), (8404, @Cart2, 9471, 'Schraube', 3, 10, 30, 'Stk')", oCarts);
        try
        {
            oClientInfo.oErrors.bClear();
            dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortal, lCartID);
            Assert.True(goPost(oClientInfo, 7, "Coupon_Value", "GS-96111").bExecuteCommand(73));
            Assert.Equal("", oClientInfo.oErrors.sErrText());
            // Redeeming sets CouponUsed to -1 in tdCouponNumbers.
            Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "CouponUsed", "tdCouponNumbers", "NumberID=96111", 0));
            // The same number is then posted with the second cart as the current one.
            dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortal, lCartID2);
            Assert.True(goPost(oClientInfo, 7, "Coupon_Value", "GS-96111").bExecuteCommand(73));
            Assert.Contains("Gutschein schon verwendet", oClientInfo.oErrors.sErrText());
            // The second cart received no coupon line.
            Assert.Equal(0, DataMethods.glGetDBCountPQ(oClientInfo, "tdWPShoppingCartPos", "ShoppingCartID=@Cart2 AND CouponNumberID=96111", oCarts));
        }
        finally
        {
            oClientInfo.oErrors.bClear();
            dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortal, 0);
            DataMethods2.glDBDeletePQ(oClientInfo, "tdWPShoppingCartPos", "ShoppingCartID IN (@Cart,@Cart2)", oCarts);
            DataMethods2.glDBDeletePQ(oClientInfo, "tdWPShoppingCarts", "ShoppingCartID IN (@Cart,@Cart2)", oCarts);
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCouponNumbers SET CouponUsed=0 WHERE NumberID=96111");
            Toolfunctions.gbSetInfoText(oPortal, "");
        }
    }

    [Fact]
    public void RatingElementSavesAndUpdatesTheVisitorsRating()
    {
        var oClientInfo = goSession();
        // Clearing all ratings of entity 2000 lets the count below see only this test's rows.
        DataMethods2.glDBDelete(oClientInfo, "tdRatings", "EntityID=2000");
        try
        {
            // The first post gives rating 4 with memo text for record 9471; the second gives
            // rating 5 without memo.
            Assert.True(goPost(oClientInfo, 2, "RatingRecordID_2000", "9471", "Rating_Value", "4", "Rating_MemoText", "Gut").bExecuteCommand(74));
            Assert.True(goPost(oClientInfo, 2, "RatingRecordID_2000", "9471", "Rating_Value", "5").bExecuteCommand(74));
            // One row remains: the second post changed the rating to 5 and kept the memo Gut.
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdRatings", "EntityID=2000 AND RecordID=9471 AND Rating=5 AND MemoText='Gut'"));
            // Without a chosen value nothing is saved.
            Assert.False(goPost(oClientInfo, 2, "RatingRecordID_2000", "9471", "Rating_Value", "0").bExecuteCommand(74));
            Assert.Contains("Wert der Bewertung konnte nicht ermittelt werden", oClientInfo.oErrors.sErrText());
        }
        finally
        {
            oClientInfo.oErrors.bClear();
            DataMethods2.glDBDelete(oClientInfo, "tdRatings", "EntityID=2000");
        }
    }
    [Fact]
    public void CheckoutTurnsTheCartIntoASalesOrder()
    {
        var oClientInfo = goSession();
        var oPortal = new PortalInfo(oClientInfo, 1, null);
        int lCartID = dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.glCreateShoppingCart(oPortal);
        // The cart at the customer's gross price (10 and 19% tax on the session's booking date):
        // the payment's amount is the order's gross sum.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPShoppingCartPos (PosID, ShoppingCartID, ProductID, Name1, Quantity, Price, PriceS, Unit, CouponNumberID) VALUES (8402, " + lCartID + ", 9471, 'Schraube', 3, 11.9, 35.7, 'Stk', NULL)");
        dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortal, lCartID);
        // The local payment server's base URL is stored as the BasePayPal_URL preference under the
        // user name *.
        using (var oServer = new PayPalServer.PayPalServer())
        {
            // Deleting earlier rows of this preference leaves only this server's URL to be found.
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsUserPreferences WHERE Preference='BasePayPal_URL'");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsUserPreferences (Preference, UserName, PrefValue) VALUES ('BasePayPal_URL', '*', '" + oServer.BaseUrl + "')");
            int lOrderID = 0;
            try
            {
                oClientInfo.oErrors.bClear();
                // The wall creates the payment, the buyer approves it at PayPal and returns to the confirmation page.
                Assert.True(goPage(oClientInfo, 82, "").bDrawElements(new FastString(), 0));
                var osHTML = new FastString();
                // The PayPalPlusTests helpers approve PAY-1 and draw the return page, which must
                // hold the PPPlusExecute element.
                Assert.True(PayPalPlusTests.goReturn(oClientInfo, PayPalPlusTests.goApprove(oServer.Payments["PAY-1"])).bDrawElements(osHTML, 0));
                Assert.Contains("id=\"PPPlusExecute\"", osHTML.sString);
                // Command 821 on page 83 completes the checkout.
                Assert.True(goPage(oClientInfo, 83, "").bExecuteCommand(821));
                // The cart row with CartType 4 holds the ID of the new order.
                lOrderID = DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdWPShoppingCarts", "ShoppingCartID=" + lCartID + " AND CartType=4");
                Assert.NotEqual(0, lOrderID);
                Assert.Equal(3m, DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdSalesOrderPos", "OrderID=" + lOrderID + " AND ProductID=9471"));
                // The order's payment reference is the sale ID SALE-PAY-1 for payment PAY-1.
                Assert.Equal("SALE-PAY-1", DataMethods.gsGetDBValue(oClientInfo, "PaymentRefInfo", "tdSalesOrders", "OrderID=" + lOrderID));
                Assert.Equal("approved", (string)oServer.Payments["PAY-1"]["state"]);
            }
            finally
            {
                oClientInfo.oErrors.bClear();
                DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsUserPreferences WHERE Preference='BasePayPal_URL'");
                dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortal, 0);
                DataMethods2.glDBDelete(oClientInfo, "tdWPShoppingCartPos", "ShoppingCartID=" + lCartID);
                DataMethods2.glDBDelete(oClientInfo, "tdWPShoppingCarts", "ShoppingCartID=" + lCartID);
                // If the order was never created, lOrderID is still 0 and these deletes match no
                // order.
                DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderPos", "OrderID=" + lOrderID);
                DataMethods2.glDBDelete(oClientInfo, "tdSalesOrders", "OrderID=" + lOrderID);
                // The outgoing folder the order's mail made for the shop's sender is not left for other senders.
                gRemoveSenderFolder(oClientInfo, "info@shop.example");
            }
        }
    }
}
