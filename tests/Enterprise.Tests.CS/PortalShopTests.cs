/*
 * Tests of the web portal shop against the test database, run through a session from TestSession.
 * The tests insert rows under fixed IDs, delete leftovers of those IDs first and delete their rows
 * again in finally blocks, so an aborted run does not break the next one. The sort test raises the
 * product list's DataSourceOrder event through msOrderedList and runs the query it yields. The
 * address tests post forms through goPost and then read the cart and address rows. The checkout
 * test runs mCheckout twice against a PayPalServer whose BaseUrl it stores as a preference.
 */
using static TestSession;
using System.Web;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Xunit;

// 082's PayPal PLUS checkout (page 82, its confirmation page 83 with element 821) of a cart of two products against the PayPal stand-in;
// 084's delivery-address form and delete (pages 3016 and 3015, elements from their tdWPElementTypes rows) as
// Portal.aspx posts them. 006 WebPortal.Shop's sort orders of the shop's product list (tsSysEvents row DataSourceOrder): the
// list's order field and joins as the handler sets them, run as the list's query over two products of
// their own (shop 30500000 with its order price list, catalog 30500000, a visit's clicks).
public class PortalShopTests
{
    /// <summary>
    /// Returns the product numbers of products 30500001 and 30500002 in the order the
    /// WebshopProducts handler chooses, each followed by ';'. The handler reads sQuery and lLogID
    /// from the PortalInfo and may rewrite OrderField and Tables on the DynamicObject. If it leaves
    /// OrderField empty, the query falls back to ProductID order, giving "P-30b1;P-30b2;".
    /// </summary>
    static string msOrderedList(ClientInfo oClientInfo, int lOrderFieldID, string sQuery, int lLogID = 0)
    {
        // sQuery becomes the request's query string, so the handler sees CurrentCatalogID or
        // ShopID as if Portal.aspx had been called with them.
        var oPortalInfo = new PortalInfo(oClientInfo, 1, new HttpRequest("", "http://127.0.0.1/Portal.aspx", sQuery));
        // Only the last-visit order (field 112) is called with a log ID; the other calls keep the
        // default 0.
        oPortalInfo.lLogID = lLogID;
        var oDO = new DynamicObject();
        oDO.set_Prop("PortalInfo", oPortalInfo);
        oDO.set_Prop("OrderFieldID", lOrderFieldID);
        oDO.set_Prop("Tables", "tdProducts");
        // A preset order that the handler replaces or clears. Left unchanged, it would list P-30b2
        // before P-30b1.
        oDO.set_Prop("OrderField", "tdProducts.ProductNumber DESC");
        // The event must report success; a false return fails the test before any query runs.
        Assert.True(SysEvents.gbRaiseBeforeEventObject(oClientInfo, "WebPortal", "DataSourceOrder", "WebshopProducts", oDO));
        string sOrder = oDO.get_sProp("OrderField", "");
        // Tables is read back as well, because a handler's order field can name columns of tables
        // it joined in.
        var frs = DataMethods.gfrsGetFastRecordset(oClientInfo, "tdProducts.ProductNumber", oDO.get_sProp("Tables", ""),
            "tdProducts.ProductID IN (30500001,30500002)", "", sOrder == "" ? "tdProducts.ProductID" : sOrder);
        string sList = "";
        // The recordset selects only ProductNumber, so frs[0] is that column on each row.
        for (; !frs.EOF; frs.MoveNext())
            sList += frs[0].sValue + ";";
        return sList;
    }

    [Fact]
    public void ShopListIsSortedByCatalogPriceAndLastVisit()
    {
        var oClientInfo = goSession();
        // The same statements clear the rows before the test and again in finally. Rows left by an
        // aborted run therefore cannot clash with the fixed IDs inserted below.
        string[] asCleanUp = {
            "DELETE FROM tdProducts WHERE ProductID IN (30500001,30500002)", "DELETE FROM tdWPShops WHERE ShopID=30500000",
            "DELETE FROM tdPriceListProducts WHERE PriceListID=30500000", "DELETE FROM tdProductCatalogProducts WHERE CatalogID=30500000",
            "DELETE FROM tdWPPages WHERE PageID=30500000", "DELETE FROM tdWPLogPos WHERE LogID=30500000" };
        foreach (string sSQL in asCleanUp) DataMethods2.glDBExecute(oClientInfo, sSQL);
        try
        {
            // Two products whose numbers rise with their IDs, so ID order reads "P-30b1;P-30b2;".
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, Matchcode) VALUES (30500001, 'P-30b1', 'TASSE 30B'), (30500002, 'P-30b2', 'TELLER 30B')");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPShops (ShopID, PortalID, ShopName, OrderPriceList) VALUES (30500000, 30500000, 'Shop 30b', 30500000)");
            // The order price list gives 30500001 the higher price (9 against 3).
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPriceListProducts (PriceListID, ProductID, Price) VALUES (30500000, 30500001, 9), (30500000, 30500002, 3)");
            // In the catalog the sort order is the reverse of the ID order: 30500002 has 1 and
            // 30500001 has 2.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductCatalogProducts (CatalogID, ProductID, ProductSortOrder) VALUES (30500000, 30500001, 2), (30500000, 30500002, 1)");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPPages (PageID, PortalID, LogValueID) VALUES (30500000, 1, 3)");
            // LogValue holds the product ID of each click on page 30500000. The click on 30500002
            // is an hour after the one on 30500001.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPLogPos (LogID, PageID, LogValue, ClickDate) VALUES " +
                "(30500000, 30500000, 30500001, '2026-01-01 10:00'), (30500000, 30500000, 30500002, '2026-01-01 11:00')");

            // Field 107 with the catalog in the query orders by ProductSortOrder: 30500002 (1)
            // before 30500001 (2).
            Assert.Equal("P-30b2;P-30b1;", msOrderedList(oClientInfo, 107, "CurrentCatalogID=30500000"));
            // Field 109 with the shop orders by the shop's order price list: price 3 (P-30b2)
            // before price 9 (P-30b1).
            Assert.Equal("P-30b2;P-30b1;", msOrderedList(oClientInfo, 109, "ShopID=30500000"));
            // Field 110 turns field 109's order round, so the product priced 9 comes first.
            Assert.Equal("P-30b1;P-30b2;", msOrderedList(oClientInfo, 110, "ShopID=30500000"));
            // Field 112 is given log 30500000 and no query. The product clicked later, 30500002,
            // comes first.
            Assert.Equal("P-30b2;P-30b1;", msOrderedList(oClientInfo, 112, "", 30500000));
            // Without a catalog, or in a shop without an order price list, the sort is cleared.
            Assert.Equal("P-30b1;P-30b2;", msOrderedList(oClientInfo, 107, ""));
            // Shop 30500001 is never inserted, so no order price list can be found for it.
            Assert.Equal("P-30b1;P-30b2;", msOrderedList(oClientInfo, 109, "ShopID=30500001"));
        }
        finally
        {
            foreach (string sSQL in asCleanUp) DataMethods2.glDBExecute(oClientInfo, sSQL);
        }
    }

    /// <summary>
    /// Callers pass the form as alternating field names and values, and an empty array when nothing
    /// is posted.
    /// </summary>
    static WPPage goPost(ClientInfo oClientInfo, int lPageID, params string[] asForm) => PortalShopElementsTests.goPage(oClientInfo, lPageID, "", asForm);

    [Fact]
    public void DeliveryAddressFormSavesANewAddressIntoTheCart()
    {
        var oClientInfo = goSession();
        var oPortal = new PortalInfo(oClientInfo, 1, null);
        // A fresh cart is made current for the portal, so the saved address can be checked against
        // this cart's DeliveryAddressID.
        int lCartID = dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.glCreateShoppingCart(oPortal);
        dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortal, lCartID);
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWPElementProperties WHERE ElementID=30016");
        // The Check_Name1 property on element 30016 is what makes Name1 mandatory. The delete
        // before it keeps a single row for the property.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPElementProperties (ElementID, PropertyName, PropertyValue) VALUES (30016, 'Check_Name1', 'Name1')");
        try
        {
            // Errors are cleared so that the text read afterwards comes only from this post.
            oClientInfo.oErrors.bClear();
            // Without the mandatory name nothing is saved.
            Assert.True(goPost(oClientInfo, 3016, "Name1", "", "City", "Köln 30b", "txtEditAddressID", "0", "txtWebPortalCmd", "30016").bExecuteCommand(30016));
            Assert.Contains("Bitte geben Sie einen Wert", oClientInfo.oErrors.sErrText());
            Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdAddresses", "City='Köln 30b'"));
            oClientInfo.oErrors.bClear();
            // txtEditAddressID 0 asks for a new address rather than an edit of an existing one.
            Assert.True(goPost(oClientInfo, 3016, "Name1", "Lager 30b", "Street", "Hafenstr. 1", "City", "Köln 30b", "txtEditAddressID", "0", "txtWebPortalCmd", "30016").bExecuteCommand(30016));
            Assert.Equal("", oClientInfo.oErrors.sErrText());
            // The saved address gets a Matchcode built from Name1 and City joined by ", ", here
            // "Lager 30b, Köln 30b".
            int lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdAddresses", "City='Köln 30b' AND Name1='Lager 30b' AND Matchcode='Lager 30b, Köln 30b'");
            Assert.NotEqual(0, lAddressID);
            Assert.Equal(lAddressID, DataMethods.glGetDBValue(oClientInfo, "DeliveryAddressID", "tdWPShoppingCarts", "ShoppingCartID=" + lCartID));
        }
        finally
        {
            oClientInfo.oErrors.bClear();
            // The current cart is reset before its row is deleted, so the session does not point
            // at a cart that no longer exists.
            dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortal, 0);
            DataMethods2.glDBDelete(oClientInfo, "tdWPShoppingCarts", "ShoppingCartID=" + lCartID);
            // The city value marks every address this test could have saved, including one from a
            // failed earlier run.
            DataMethods2.glDBDelete(oClientInfo, "tdAddresses", "City='Köln 30b'");
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWPElementProperties WHERE ElementID=30016");
        }
    }

    [Fact]
    public void DeliveryAddressFormDrawnAgainAfterAFailedSaveKeepsTheCartAddress()
    {
        var oClientInfo = goSession();
        var oPortal = new PortalInfo(oClientInfo, 1, null);
        int lCartID = dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.glCreateShoppingCart(oPortal);
        dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortal, lCartID);
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdAddresses WHERE AddressID=30500020");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAddresses (AddressID, AddressNumber, Name1, City) VALUES (30500020, '30b-20', 'Lager Ulm 30b', 'Ulm 30b')");
        // Address 30500020 is made the cart's delivery address before the form is posted, so the
        // redraw has an existing address to keep.
        dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.gbSetDeliveryAddressID(oPortal, 30500020);
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWPElementProperties WHERE ElementID=30016");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPElementProperties (ElementID, PropertyName, PropertyValue) VALUES (30016, 'Check_Name1', 'Name1')");
        try
        {
            oClientInfo.oErrors.bClear();
            // The name is missing: nothing is saved, and the form drawn again still edits the
            // cart's address rather than making a new one.
            Assert.True(goPost(oClientInfo, 3016, "Name1", "", "City", "Ulm 30b", "txtEditAddressID", "30500020", "txtWebPortalCmd", "30016").bExecuteCommand(30016));
            Assert.Contains("Bitte geben Sie einen Wert", oClientInfo.oErrors.sErrText());
            var osHTML = new FastString();
            // The page is drawn again with no posted fields, as the browser would receive it after
            // the failed save.
            PortalShopElementsTests.goPage(oClientInfo, 3016, "").bDrawElements(osHTML, 0);
            // The hidden field must still carry 30500020; with 0 the next save would create a
            // second address.
            Assert.Contains("name=\"txtEditAddressID\" value=\"30500020\"", osHTML.sString);
        }
        finally
        {
            oClientInfo.oErrors.bClear();
            // The form's posted values are kept in the session cache under CurrentDynValues_30016.
            // They are dropped here so later draws of element 30016 start empty.
            oClientInfo.oSessionCache.gbSetValue("WebPortal", "Form", "CurrentDynValues_30016", null);
            dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortal, 0);
            DataMethods2.glDBDelete(oClientInfo, "tdWPShoppingCarts", "ShoppingCartID=" + lCartID);
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdAddresses WHERE AddressID=30500020");
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWPElementProperties WHERE ElementID=30016");
        }
    }

    [Fact]
    public void DeliveryAddressDeleteSetsTheLinkedCartAddressInactive()
    {
        var oClientInfo = goSession();
        var oPortal = new PortalInfo(oClientInfo, 1, null);
        // Address 30500000 belongs to the logged-in contact and customer. 30500001 is linked to it
        // as a delivery address and is also the customer's default shipment address. 30500002 is
        // linked to nothing.
        string[] asCleanUp = {
            "DELETE FROM tdAddresses WHERE AddressID BETWEEN 30500000 AND 30500002", "DELETE FROM tdContacts WHERE ContactID=30500000",
            "DELETE FROM tdCustomers WHERE CustomerID=30500000", "DELETE FROM tdDeliveryAddresses WHERE AddressID=30500000",
            "DELETE FROM tdWPShoppingCarts WHERE ShoppingCartID=30500000" };
        foreach (string sSQL in asCleanUp) DataMethods2.glDBExecute(oClientInfo, sSQL);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAddresses (AddressID, AddressNumber, Name1, City) VALUES (30500000, '30b-0', 'Kunde 30b', 'Bonn'), " +
            "(30500001, '30b-1', 'Lager 30b', 'Bonn'), (30500002, '30b-2', 'Filiale 30b', 'Bonn')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdContacts (ContactID, AddressID) VALUES (30500000, 30500000)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCustomers (CustomerID, AddressID, DefaultShipmentAddress) VALUES (30500000, 30500000, 30500001)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdDeliveryAddresses (AddressID, DeliveryAddressID, LinkType) VALUES (30500000, 30500001, 0)");
        // The cart first points at the unlinked address 30500002, so the first delete must be
        // refused.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPShoppingCarts (ShoppingCartID, DeliveryAddressID) VALUES (30500000, 30500002)");
        // The logged-in contact 30500000 is what ties the visitor to address 30500000 and its
        // delivery addresses.
        ClientValues.gbSetClientValue(oClientInfo, "WebPortalLogin_ContactID", "30500000");
        dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortal, 30500000);
        try
        {
            oClientInfo.oErrors.bClear();
            // The cart's address is not linked to the visitor's address: it stays.
            Assert.False(goPost(oClientInfo, 3015, "txtCmd", "DELETE", "txtWebPortalCmd", "30015").bExecuteCommand(30015));
            Assert.Contains("nicht zugeordnet", oClientInfo.oErrors.sErrText());
            // The count covers all three addresses, so the refused delete must leave every one of
            // them active.
            Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdAddresses", "AddressID BETWEEN 30500000 AND 30500002 AND InActive<>0"));
            oClientInfo.oErrors.bClear();
            // Pointing the cart at the linked address 30500001 makes the second delete allowed.
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdWPShoppingCarts SET DeliveryAddressID=30500001 WHERE ShoppingCartID=30500000");
            Assert.True(goPost(oClientInfo, 3015, "txtCmd", "DELETE", "txtWebPortalCmd", "30015").bExecuteCommand(30015));
            Assert.Equal("", oClientInfo.oErrors.sErrText());
            // A deleted delivery address is kept as a row and marked InActive = -1.
            Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "InActive", "tdAddresses", "AddressID=30500001"));
            // The customer's default shipment address is let go first.
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdCustomers", "CustomerID=30500000 AND DefaultShipmentAddress IS NULL"));
        }
        finally
        {
            oClientInfo.oErrors.bClear();
            // The login contact is set back to 0 so later tests run without a logged-in visitor.
            ClientValues.gbSetClientValue(oClientInfo, "WebPortalLogin_ContactID", "0");
            // The portal's info text is cleared so later page draws do not start with text left by
            // this test.
            Toolfunctions.gbSetInfoText(oPortal, "");
            dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortal, 0);
            foreach (string sSQL in asCleanUp) DataMethods2.glDBExecute(oClientInfo, sSQL);
        }
    }

    [Fact]
    public void CheckoutOfTwoProductsBecomesASalesOrderWithBothPositions()
    {
        var oClientInfo = goSession();
        var oPortal = new PortalInfo(oClientInfo, 1, null);
        // Positions are deleted before their cart, and the cart row is inserted before its
        // positions.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWPShoppingCartPos WHERE ShoppingCartID=30500010");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWPShoppingCarts WHERE ShoppingCartID=30500010");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPShoppingCarts (ShoppingCartID) VALUES (30500010)");
        // Cart sums: 3 × 11.9 = 35.7 for product 9471 and 2 × 5.95 = 11.9 for product 3000001.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPShoppingCartPos (PosID, ShoppingCartID, ProductID, Name1, Quantity, Price, PriceS, Unit, CouponNumberID) VALUES " +
            "(30500011, 30500010, 9471, 'Schraube 30b', 3, 11.9, 35.7, 'Stk', NULL), (30500012, 30500010, 3000001, 'Tasse 30b', 2, 5.95, 11.9, 'Stk', NULL)");
        dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortal, 30500010);
        int lOrderID = 0;
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdProductCustomerPrices WHERE PriceID=30500000");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdProductCustomers WHERE CustomerID=9470 AND ProductID=3000001");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductCustomers (CustomerID, ProductID, PriceDecimals, CurrUnit) VALUES (9470, 3000001, 2, 'EUR')");
        // Customer 9470 pays 4.5 for product 3000001 from quantity 1, so the checkout recomputes a
        // price that differs from the cart's 5.95.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductCustomerPrices (PriceID, CustomerID, ProductID, VariantID, Quantity, Price) VALUES (30500000, 9470, 3000001, 0, 1, 4.5)");
        // The server is disposed at the end of the using block, after the finally block below has
        // removed the preference that points at it.
        using (var oServer = new PayPalServer.PayPalServer())
        {
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsUserPreferences WHERE Preference='BasePayPal_URL'");
            // The preference is stored for UserName '*', so the portal's PayPal calls go to
            // oServer.BaseUrl.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsUserPreferences (Preference, UserName, PrefValue) VALUES ('BasePayPal_URL', '*', '" + oServer.BaseUrl + "')");
            try
            {
                oClientInfo.oErrors.bClear();
                // The cup's price in the cart is not the customer's price (4.50 net for the shop's template
                // customer, 10.71 gross for two): the order's sum differs from the payment's, nothing is ordered.
                mCheckout(oClientInfo, oServer);
                Assert.Contains("Der Warenkorb hat sich geändert", oClientInfo.oErrors.sErrText());
                // The refused order leaves the cart's OrderID at 0.
                Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdWPShoppingCarts", "ShoppingCartID=30500010"));
                oClientInfo.oErrors.bClear();
                // 5.355 × 2 = 10.71, the gross sum from the comment above, so the cart now matches
                // the recomputed order and the second checkout may go through.
                DataMethods2.glDBExecute(oClientInfo, "UPDATE tdWPShoppingCartPos SET Price=5.355, PriceS=10.71 WHERE PosID=30500012");
                mCheckout(oClientInfo, oServer);
                Assert.DoesNotContain("Der Warenkorb hat sich geändert", oClientInfo.oErrors.sErrText());
                // The OrderID is read only for a cart whose CartType is 4, so it stays 0 unless
                // the checkout turned the cart into that type.
                lOrderID = DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdWPShoppingCarts", "ShoppingCartID=30500010 AND CartType=4");
                Assert.NotEqual(0, lOrderID);
                // Each condition matches one cart position with its own quantity, so both
                // positions must have become order positions.
                Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdSalesOrderPos", "OrderID=" + lOrderID + " AND (ProductID=9471 AND Quantity=3 OR ProductID=3000001 AND Quantity=2)"));
            }
            finally
            {
                oClientInfo.oErrors.bClear();
                // The preference is removed before the server is disposed, so no later test
                // reaches its URL.
                DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsUserPreferences WHERE Preference='BasePayPal_URL'");
                dorrador.FrontendApp.WebPortal.Shop.ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortal, 0);
                DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWPShoppingCartPos WHERE ShoppingCartID=30500010");
                DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWPShoppingCarts WHERE ShoppingCartID=30500010");
                DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderPos", "OrderID=" + lOrderID);
                DataMethods2.glDBDelete(oClientInfo, "tdSalesOrders", "OrderID=" + lOrderID);
                // The outgoing folder the order's mail made for the shop's sender is not left for other senders.
                gRemoveSenderFolder(oClientInfo, "info@shop.example");
                DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdProductCustomerPrices WHERE PriceID=30500000");
                DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdProductCustomers WHERE CustomerID=9470 AND ProductID=3000001");
            }
        }
    }

    // The payment page (the wall creates the payment of the cart), its approval at PayPal and the return to the
    // confirmation page (the execute button keeps the payer), then the order button posted to that page.
    static void mCheckout(ClientInfo oClientInfo, PayPalServer.PayPalServer oServer)
    {
        // Only the drawing of page 82 is needed to create the payment; nothing is posted.
        Assert.True(goPost(oClientInfo, 82).bDrawElements(new FastString(), 0));
        // The payment key is "PAY-" followed by the number of payments so far, so each call takes
        // the one it has just created: "PAY-1" on the first call, "PAY-2" on the second. It is
        // approved, and the page the return leads to is drawn.
        Assert.True(PayPalPlusTests.goReturn(oClientInfo, PayPalPlusTests.goApprove(oServer.Payments["PAY-" + oServer.Payments.Count])).bDrawElements(new FastString(), 0));
        // Command 821 is posted to page 83, the confirmation page the return has just drawn.
        Assert.True(goPost(oClientInfo, 83, "txtWebPortalCmd", "821").bExecuteCommand(821));
    }
}
