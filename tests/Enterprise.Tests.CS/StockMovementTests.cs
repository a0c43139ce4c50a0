/*
 * Books stock movements and runs stock server processes against a prepared database, then checks
 * the stock, journal, valuation and session rows they leave behind. Each test takes its session
 * from goSession. goPrepare clears one product's stock and journal rows so quantities start at
 * zero. gbBook books one movement through Stock.bCreateNewMovement, gcStock reads a warehouse
 * balance, and gbHasError searches the session's errors. Every server-process test keeps one order
 * of calls: delete the process's row in tsClientSysLocks, start the process, call gbProcessItems
 * until it sets bEnd, then close the process.
 */
using static TestSession;
using System;
using System.Data;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Stock.StockMovement;
using dorrador.FrontendApp.ASPStockVariants;
using dorrador.FrontendApp.ASPStockInfo;
using Xunit;
using Lock = dorrador.BusinessTasks.Stock.StockLock.StockLock;

// 152 dorrador.BusinessTasks.Stock.StockMovement (with 002's withdrawal by valuation group, reached
// by the name its tdStockWithDrawalTypes row holds, and 155's valuation) and 155's ProductReOrg
// server process, 013's variant dialogs and 074's answers to the stock-taking page, on the rows of their sections in db/schema.sql, from the session a successful
// login leaves.
public class StockMovementTests
{
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";

    // The stock and journals of a product start empty.
    static ClientInfo goPrepare(int lProductID)
    {
        var oClientInfo = goSession();
        // Selects the product's stock mains, so that their tdStockWarehouses rows can be found
        // while those mains still exist.
        string sMains = "StockMainID IN (SELECT StockMainID FROM tdStockMain WHERE ProductID=" + lProductID + ")";
        // Child rows go first. They are reached by subqueries on the main tables, and once the
        // mains are deleted those subqueries find nothing, so the child rows would stay behind.
        DataMethods2.glDBDelete(oClientInfo, "tdStockJournalWarehouse", "JournalMainID IN (SELECT JournalMainID FROM tdStockJournalMain WHERE ProductID=" + lProductID + ")");
        DataMethods2.glDBDelete(oClientInfo, "tdStockJournalMain", "ProductID=" + lProductID);
        // Must run before the tdStockMain delete below, because sMains is a subquery on that
        // table.
        DataMethods2.glDBDelete(oClientInfo, "tdStockWarehouses", sMains);
        DataMethods2.glDBDelete(oClientInfo, "tdStockMain", "ProductID=" + lProductID);
        DataMethods2.glDBDelete(oClientInfo, "tdProductStockInfo", "ProductID=" + lProductID);
        return oClientInfo;
    }

    // Movement type 1 adds to the target warehouse, type 3 removes from the source warehouse.
    static bool gbBook(ClientInfo oClientInfo, int lPosID, int lType, int lProductID, int lWarehouseID, decimal cQuantity, decimal cPrice)
    {
        // A property bag of the fields one movement needs, handed to Stock.bCreateNewMovement as a
        // whole.
        var oProps = new DynamicObject();
        oProps.set_Prop("PosID", lPosID);
        oProps.set_Prop("MovementType", lType);
        oProps.set_Prop("ProductID", lProductID);
        // Type 1 fills TargetWarehouseID and every other type fills SourceWarehouseID, so this
        // helper only fits the receipt (1) and withdrawal (3) that the tests pass.
        oProps.set_Prop(lType == 1 ? "TargetWarehouseID" : "SourceWarehouseID", lWarehouseID);
        oProps.set_Prop("Quantity", cQuantity);
        oProps.set_Prop("Unit", "Stk");
        oProps.set_Prop("Price", cPrice);
        oProps.set_Prop("MovementDate", DateTime.Today);
        oProps.set_Prop("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);
        // Returns false when the booking is refused. The reason is then left in
        // oClientInfo.oErrors, where gbHasError looks for it.
        return new Stock().bCreateNewMovement(oClientInfo, oProps);
    }

    /// <summary>
    /// Sums WarehouseQuantity over every warehouse row of the product in that warehouse, joining
    /// each row to its stock main to reach ProductID. 0m is the default passed for when no value
    /// comes back.
    /// </summary>
    static decimal gcStock(ClientInfo oClientInfo, int lProductID, int lWarehouseID) =>
        DataMethods.gcGetDBValue(oClientInfo, "SUM(w.WarehouseQuantity)", "tdStockWarehouses w INNER JOIN tdStockMain m ON w.StockMainID=m.StockMainID",
            "m.ProductID=" + lProductID + " AND w.WarehouseID=" + lWarehouseID, 0m);

    static bool gbHasError(ClientInfo oClientInfo, int lNumber)
    {
        // Matches any error the session has gathered so far, not only the last call's.
        foreach (clsError oError in oClientInfo.oErrors) if (oError.lNumber == lNumber) return true;
        return false;
    }

    [Fact]
    public void ReceiptAndWithdrawalMoveStockAndWriteTheJournals()
    {
        var oClientInfo = goPrepare(9521);
        // Receipt at position 95211: 10 units at a price of 2.5 into warehouse 9521.
        Assert.True(gbBook(oClientInfo, 95211, 1, 9521, 9521, 10m, 2.5m));
        // The balances a withdrawal may use come from 002 ValuationGroup, named by the product's
        // withdrawal procedure: "StockMainID:ProductID:WarehouseID".
        string sIDs = StockFunctions.gsGetPossibleIDs(oClientInfo, 9521, 0, 9521);
        // The product and warehouse IDs close the string, so only the end is checked. The
        // StockMainID at the front is not known in advance.
        Assert.EndsWith(":9521:9521", sIDs);

        // Withdrawal at position 95212: 4 of the 10 units.
        Assert.True(gbBook(oClientInfo, 95212, 3, 9521, 9521, 4m, 0m));

        // 10 received minus 4 withdrawn gives 6 in warehouse 9521.
        Assert.Equal(6m, gcStock(oClientInfo, 9521, 9521));
        Assert.Equal(6m, DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdStockMain", "ProductID=9521", 0m));
        // The receipt's journal main row holds the quantity added.
        Assert.Equal(10m, DataMethods.gcGetDBValue(oClientInfo, "QuantityAdded", "tdStockJournalMain", "PosID=95211", 0m));
        // The withdrawal's removal sits on the journal warehouse row, which is reached through the
        // JournalMainID of the withdrawal's journal main row.
        Assert.Equal(4m, DataMethods.gcGetDBValue(oClientInfo, "j.QuantityRemoved", "tdStockJournalWarehouse j INNER JOIN tdStockJournalMain m ON j.JournalMainID=m.JournalMainID", "m.PosID=95212", 0m));
        // 155 keeps the product's stock and its average stock price.
        Assert.Equal(6m, DataMethods.gcGetDBValue(oClientInfo, "Stock", "tdProductStockInfo", "ProductID=9521 AND DivisionNr=0 AND VariantID=0", 0m));
        // The only receipt was priced 2.5, and the withdrawal, booked at price 0, leaves the
        // average at 2.5.
        Assert.Equal(2.5m, DataMethods.gcGetDBValue(oClientInfo, "AverageStockPrice", "tdProductStockInfo", "ProductID=9521 AND DivisionNr=0 AND VariantID=0", 0m));
    }

    [Fact]
    public void WithdrawalBeyondTheStockIsRefusedWhereNegativeStockIsNotAllowed()
    {
        var oClientInfo = goPrepare(9522);
        // Product 9522 gets 3 units in warehouse 9521.
        Assert.True(gbBook(oClientInfo, 95221, 1, 9522, 9521, 3m, 1m));

        // Withdrawing 5 from those 3 would leave -2, so the booking fails.
        Assert.False(gbBook(oClientInfo, 95222, 3, 9522, 9521, 5m, 0m));
        Assert.True(gbHasError(oClientInfo, 1002));
        // Rolled back: the stock and journals stay as the receipt left them.
        Assert.Equal(3m, gcStock(oClientInfo, 9522, 9521));
        // The refused position has no journal main row.
        Assert.False(DataMethods.gbDBExists(oClientInfo, "PosID", "tdStockJournalMain", "PosID=95222"));
    }

    [Fact]
    public void NegativeStockIsBookedWhereProductAndWarehouseAllowIt()
    {
        var oClientInfo = goPrepare(9523);
        // A withdrawal of 2 with no earlier receipt. This works only because product 9523 and
        // warehouse 9522 allow negative stock in the prepared rows.
        Assert.True(gbBook(oClientInfo, 95231, 3, 9523, 9522, 2m, 0m));
        Assert.Equal(-2m, gcStock(oClientInfo, 9523, 9522));
    }

    // The available stock in another unit is the available stock in the base unit converted.
    [Fact]
    public void AvailableStockInAnotherUnitIsTheBaseQuantityConverted()
    {
        var oClientInfo = goPrepare(9526);
        // The product's rows are rebuilt here. Units are deleted before the product that they
        // belong to.
        DataMethods2.glDBDelete(oClientInfo, "tdProductUnits", "ProductID=9526");
        DataMethods2.glDBDelete(oClientInfo, "tdProducts", "ProductID=9526");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, BaseUnit, ProductType, StockWithDrawalProcedure) VALUES (9526, 'P-9526', 'Stk', 0, 1)");
        // One Ktn is 10 base units (Stk), and Ktn quantities carry 2 decimals.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductUnits (ProductID, Unit, UnitConversion, UnitDecimals) VALUES (9526, 'Ktn', 10, 2)");
        try
        {
            // 20 Stk are received, so if all 20 are available, the same stock reads as 2 Ktn.
            Assert.True(gbBook(oClientInfo, 95261, 1, 9526, 9521, 20m, 1m));
            // A fresh session reads the availability after the booking.
            oClientInfo = goSession();
            // Base quantity must equal the Ktn quantity times the conversion factor 10. For
            // example, 20 Stk equals 2 Ktn × 10.
            Assert.Equal(dorrador.BusinessTasks.Stock.StockMain.StockProductInfo.gcGetProductAvailableStock(oClientInfo, 9526, 0, ""),
                dorrador.BusinessTasks.Stock.StockMain.StockProductInfo.gcGetProductAvailableStock(oClientInfo, 9526, 0, "Ktn") * 10);
        }
        finally
        {
            // Runs even when an assert fails. Stock rows are cleared first, then units, then the
            // product, so a failed run leaves no product 9526 behind.
            goPrepare(9526);
            DataMethods2.glDBDelete(oClientInfo, "tdProductUnits", "ProductID=9526");
            DataMethods2.glDBDelete(oClientInfo, "tdProducts", "ProductID=9526");
        }
    }

    [Fact]
    public void ALockedWarehouseIsNotWithdrawnFrom()
    {
        var oClientInfo = goPrepare(9522);
        // 3 units in warehouse 9521, so that a withdrawal of 1 could be covered.
        Assert.True(gbBook(oClientInfo, 95223, 1, 9522, 9521, 3m, 1m));
        // Clears a lock 95210 that an earlier failed run may have left, before a new one is set.
        Lock.gbResetLock(oClientInfo, 95210, "Inventory");
        // An Inventory lock on warehouse 9521 whose only exclusion is INVENTORY.
        Assert.NotEqual(0, Lock.glSetLock(oClientInfo, 95210, "Inventory", "INVENTORY", 9521));
        try
        {
            // Movement type 3 (exclusion "Stock") is not among the lock's exclusions: no balance is left to use.
            Assert.Equal("", StockFunctions.gsGetPossibleIDs(goSession(), 9522, 0, 9521));
            oClientInfo = goSession();
            // The lock refuses the booking with error 1002, the same number as for missing stock,
            // because no balance remains that the withdrawal may use.
            Assert.False(gbBook(oClientInfo, 95224, 3, 9522, 9521, 1m, 0m));
            Assert.True(gbHasError(oClientInfo, 1002));
        }
        finally
        {
            // Releases the lock even when an assert fails. Otherwise warehouse 9521 would stay
            // blocked for every later test.
            Lock.gbResetLock(oClientInfo, 95210, "Inventory");
        }
        // With the lock gone, the same withdrawal passes.
        Assert.True(gbBook(goSession(), 95225, 3, 9522, 9521, 1m, 0m));
        // 3 received minus the 1 withdrawn after the reset gives 2.
        Assert.Equal(2m, gcStock(oClientInfo, 9522, 9521));
    }

    [Fact]
    public void ProductReOrgServerProcessSetsTheValuationPrice()
    {
        var oClientInfo = goPrepare(9521);
        // 4 units at a price of 3. goPrepare cleared earlier stock, so this is the only receipt.
        Assert.True(gbBook(oClientInfo, 95213, 1, 9521, 9521, 4m, 3m));
        // Revenue base 2: the valuation price is the average stock price.
        DataMethods2.glDBUpdate(oClientInfo, "tdProducts", "RevenueBase=2", "ProductID=9521");
        // Zeroing the price means the asserted 3 can only come from the process.
        DataMethods2.glDBUpdate(oClientInfo, "tdProductStockInfo", "ValuationPrice=0", "ProductID=9521");
        // A leftover process lock would make the start fail.
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='ProductReOrg'");
        try
        {
            int lCount = 0;
            // The item list names one item, so lCount comes back as 1.
            Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "ProductReOrg", "<ReOrgItemList>9521_0</ReOrgItemList>", ref lCount));
            Assert.Equal(1, lCount);
            bool bEnd = false;
            int lItem = 0;
            // Each call handles the next items and sets bEnd after the last one. A call that fails
            // stops the test.
            while (!bEnd)
                Assert.True(ServerProcess.gbProcessItems(oClientInfo, "ProductReOrg", ref bEnd, ref lItem));
            Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "ProductReOrg", false));
        }
        finally
        {
            // Puts RevenueBase back even when the process fails, so that product 9521 keeps its
            // usual valuation for other tests.
            DataMethods2.glDBUpdate(oClientInfo, "tdProducts", "RevenueBase=0", "ProductID=9521");
        }
        // The average of a single receipt at 3 is 3, and revenue base 2 copies it into
        // ValuationPrice.
        Assert.Equal(3m, DataMethods.gcGetDBValue(oClientInfo, "ValuationPrice", "tdProductStockInfo", "ProductID=9521 AND DivisionNr=0 AND VariantID=0", 0m));
    }

    [Fact]
    public void VariantActivationDialogIsAMatrixOfTheProductsDimensionValues()
    {
        int lType = 0;
        // lType is set through the ref parameter and holds the kind of dialog written.
        string sHtml = VariantDialog.gsWriteVariantActivationDialog(goSession(), 9561, ref lType);
        Assert.Equal(1, lType);
        // The first dimension's values are the columns, the second's the rows, one checkbox a
        // combination.
        foreach (string sValue in new[] { ">rot<", ">blau<", "&nbsp;S<", "&nbsp;M<", "ID=chk1-11_2-22", "ID=chk1-12_2-21" }) Assert.Contains(sValue, sHtml);
    }

    [Fact]
    public void PostedStockDialogBecomesVariantQuantities()
    {
        var oClientInfo = goSession();
        var oDialog = new dorrador.Sys.Xml.XmlDocument();
        // The posted dialog gives quantity 2 to one combination and 0 to another. txtXMLValue
        // carries the position as escaped XML with quantity 0.
        Assert.True(oDialog.loadXML("<Call><Params><DlgParams><txt1-11_2-22>2</txt1-11_2-22><txt1-12_2-21>0</txt1-12_2-21><txtStockAll>9</txtStockAll>" +
            "<txtXMLValue>&lt;Pos&gt;&lt;ProductID&gt;9561&lt;/ProductID&gt;&lt;Quantity&gt;0&lt;/Quantity&gt;&lt;Configs&gt;&lt;/Configs&gt;&lt;/Pos&gt;</txtXMLValue></DlgParams></Params></Call>"));
        var oResult = new dorrador.Sys.Xml.XmlDocument();
        Assert.True(oResult.loadXML(VariantDialog.gsStockDialog2XML(oClientInfo, oDialog)));
        // Only the combination with a quantity above 0 comes back, so the selected quantity is 2.
        Assert.Equal("2", oResult.selectSingleNode("//QuantitySelected").text);
        // The returned variant is the one that glGetVariantID finds for the same combination key.
        Assert.Equal(StockVariantID(oClientInfo), oResult.selectSingleNode("//Variant/VariantID").text);
        // The combination posted with 0 yields no Variant node.
        Assert.Single(oResult.selectNodes("//Variant"));
    }

    /// <summary>
    /// The key is the part of the dialog field name after "txt", for the combination posted with
    /// quantity 2.
    /// </summary>
    static string StockVariantID(ClientInfo oClientInfo) =>
        dorrador.BusinessTasks.Stock.StockVariants.StockVariant.glGetVariantID(oClientInfo, 9561, "1-11_2-22").ToString();

    [Fact]
    public void ProductInfoAnswersTheStockTakingPageFromItsQuery()
    {
        var oClientInfo = goSession();
        // Gives the product a main warehouse, which the answer's stock information is read for.
        DataMethods2.glDBUpdate(oClientInfo, "tdProductStockInfo", "MainWarehouse=9521", "ProductID=9521 AND DivisionNr=0 AND VariantID=0");
        // The request is built only from a URL and a query string, and ProductID is read from that
        // query string.
        string sXml = StockInfoProduct.gsXMLProductInfo(oClientInfo, new System.Web.HttpRequest("", "http://127.0.0.1/StockInfo.aspx", "ProductID=9521"));
        Assert.Contains("<Unit>Stk</Unit>", sXml);
        Assert.Contains("<HasVariants>0</HasVariants>", sXml);
        Assert.Contains("<IsStock>-1</IsStock>", sXml);
        // A product ID without rows gives an empty answer instead of XML.
        Assert.Equal("", StockInfoProduct.gsXMLProductInfo(oClientInfo, new System.Web.HttpRequest("", "http://127.0.0.1/StockInfo.aspx", "ProductID=2399999")));
    }

    [Fact]
    public void StockCheckServerProcessRebuildsTheStockFromTheJournals()
    {
        var oClientInfo = goPrepare(9521);
        // 10 received and 4 withdrawn: the journals hold a balance of 6.
        Assert.True(gbBook(oClientInfo, 95214, 1, 9521, 9521, 10m, 2m));
        Assert.True(gbBook(oClientInfo, 95215, 3, 9521, 9521, 4m, 0m));
        // Overwrites every stock row of warehouse 9521 with 99, so only a rebuild from the
        // journals can bring the balance back to 6.
        DataMethods2.glDBUpdate(oClientInfo, "tdStockWarehouses", "WarehouseQuantity=99", "WarehouseID=9521");
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='StockCheck'");

        int lCount = 0;
        // Called with empty parameters.
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "StockCheck", "", ref lCount));
        bool bEnd = false;
        int lItem = 0;
        while (!bEnd)
            Assert.True(ServerProcess.gbProcessItems(oClientInfo, "StockCheck", ref bEnd, ref lItem));
        Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "StockCheck", false));
        // 10 minus 4 from the journals replaces the 99.
        Assert.Equal(6m, gcStock(oClientInfo, 9521, 9521));
        // After the rebuild the stock check finds no mismatch.
        Assert.True(StockCheck.gbCheckStock(oClientInfo));
    }

    // 151's batch posting: the server process posts each open position of a stock session as a
    // movement and marks it processed.
    [Fact]
    public void StockSessionServerProcessPostsItsOpenPositions()
    {
        var oClientInfo = goPrepare(9521);
        DataMethods2.glDBDelete(oClientInfo, "tdStockSessionPos", "SessionID=9516");
        // Two open positions (PosState 0) receiving 5 and 3 units at price 2 into warehouse 9521.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdStockSessionPos (PosID, SessionID, PosState, MovementType, ProductID, TargetWarehouseID, Quantity, Unit, Price, MovementDate) VALUES "
            + "(95161, 9516, 0, 1, 9521, 9521, 5, 'Stk', 2, CURRENT_DATE), (95162, 9516, 0, 1, 9521, 9521, 3, 'Stk', 2, CURRENT_DATE)");
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='ProcessStockSession'");

        int lCount = 0;
        // The parameter string starts with the session ID. One item is counted per open position,
        // so lCount is 2.
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "ProcessStockSession", "9516;0", ref lCount));
        Assert.Equal(2, lCount);
        bool bEnd = false;
        int lItem = 0;
        while (!bEnd)
            Assert.True(ServerProcess.gbProcessItems(oClientInfo, "ProcessStockSession", ref bEnd, ref lItem));
        Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "ProcessStockSession", false));

        // 5 + 3 posted units give 8, because goPrepare started the product at 0.
        Assert.Equal(8m, gcStock(oClientInfo, 9521, 9521));
        // Each posted position is marked PosState 1.
        Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdStockSessionPos", "SessionID=9516 AND PosState=1"));
        // The message stored for the client starts with the number of positions posted.
        Assert.StartsWith("2 ", ClientValues.gsGetClientValue(oClientInfo, "ProcessStockSessionMsg", ""));
    }

    // 151's session save: a new session takes its ID from the counter of its table tdStockSessions.
    [Fact]
    public void ANewStockSessionTakesItsIDFromTheCounterOfTheSessionsTable()
    {
        var oClientInfo = goSession();
        var oSession = new dorrador.BusinessTasks.Stock.StockMain.StockSession();
        oSession.oProperties.set_Prop("SessionDesc", "Sitzung 9531");
        // Saving a new session assigns its SessionID, which is read back from the properties.
        Assert.True(oSession.bSave(oClientInfo));
        int lSessionID = oSession.oProperties.get_lProp("SessionID", 0);
        // The row is removed right away, but the counter in tsRecordIDs stays where the save moved
        // it.
        DataMethods2.glDBDelete(oClientInfo, "tdStockSessions", "SessionID=" + lSessionID);
        // The counter's MaxRecordID equals the ID that the session took.
        Assert.Equal(lSessionID, DataMethods.glGetDBValue(oClientInfo, "MaxRecordID", "tsRecordIDs", "TableName='tdStockSessions'"));
    }

    // 151's check of a position posted again without a target warehouse: the main warehouse filled
    // in is checked, so one whose type holds no stock is refused.
    [Fact]
    public void APositionWithoutTargetIsCheckedAgainstTheMainWarehouseFilledIn()
    {
        var oClientInfo = goPrepare(9522);
        // The same list runs before and after the test, so rows from a failed earlier run do not
        // change the result.
        string[] asCleanUp = { "DELETE FROM tdStockSessionPos WHERE PosID=95321", "DELETE FROM tdWarehouseDivisions WHERE WarehouseID=95320",
            "DELETE FROM tdWarehouses WHERE WarehouseID=95320", "DELETE FROM tdWarehouseTypes WHERE WarehouseTypeID=95320" };
        foreach (string sSql in asCleanUp) DataMethods2.glDBExecute(oClientInfo, sSql);
        // A warehouse type that holds no stock.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWarehouseTypes (WarehouseTypeID, WarehouseTypeDesc, HasStocks) VALUES (95320, 'Ohne Bestand', 0)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWarehouses (WarehouseID, WarehouseDesc, MainParentID, WarehouseType) VALUES (95320, 'L-95320', 0, 95320)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWarehouseDivisions (WarehouseID, DivisionID) VALUES (95320, " + oClientInfo.oClientProperties.lDivisionNr + ")");
        // Makes 95320, the warehouse without stock, the main warehouse of product 9522.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductStockInfo (ProductID, MainWarehouse) VALUES (9522, 95320)");
        // The stored position has no TargetWarehouseID.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdStockSessionPos (PosID, SessionID, PosState, MovementType, ProductID, Quantity, Unit, MovementDate) VALUES (95321, 9532, 2, 1, 9522, 2, 'Stk', CURRENT_DATE)");

        var oPos = new dorrador.BusinessTasks.Stock.StockMain.StockSessionPos();
        oPos.oProperties.set_Prop("PosID", 95321);
        oPos.oProperties.set_Prop("MovementType", 1);
        oPos.oProperties.set_Prop("ProductID", 9522);
        oPos.oProperties.set_Prop("Quantity", 2m);
        oPos.oProperties.set_Prop("Unit", "Stk");
        oPos.oProperties.set_Prop("MovementDate", DateTime.Today);
        // The position is saved in move mode without a target warehouse, so the main warehouse
        // 95320 is filled in and checked.
        bool bSaved = oPos.bSavePositionDirect(oClientInfo, 9532, dorrador.BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockProcessModes.wfpmMove);
        // The outcome is captured before the clean-up, so that the rows are removed even when the
        // asserts below fail.
        bool bRefused = gbHasError(oClientInfo, 10011);
        goPrepare(9522);
        foreach (string sSql in asCleanUp) DataMethods2.glDBExecute(oClientInfo, sSql);
        Assert.False(bSaved);
        Assert.True(bRefused);
    }

    // 149's close: refused while a position is uncounted; once counted, the server process books
    // the count into the inventory's stock session and marks the inventory closed.
    [Fact]
    public void InventoryCloseBooksTheCountIntoItsSessionOnlyWhenAllIsCounted()
    {
        var oClientInfo = goPrepare(9521);
        // The inventory's session positions are found through tdInventory, so they must be deleted
        // before that row.
        DataMethods2.glDBDelete(oClientInfo, "tdStockSessionPos", "SessionID IN (SELECT StockSessionID FROM tdInventory WHERE InventoryID=9495)");
        DataMethods2.glDBDelete(oClientInfo, "tdInventoryPos", "InventoryID=9495");
        DataMethods2.glDBDelete(oClientInfo, "tdInventory", "InventoryID=9495");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdInventory (InventoryID, InventoryDesc) VALUES (9495, 'Inventur 9495')");
        // One position with a system balance of 0 and no count yet.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdInventoryPos (PosID, InventoryID, InventoryPosID, ProductID, WarehouseID, BalanceSystem) VALUES (94951, 9495, 1, 9521, 9521, 0)");
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='InventoryClose'");
        string sParams = "<Params><cboInventoriesOpen>9495</cboInventoriesOpen><cboValuation>ValuationPrice</cboValuation><chkRemoveNegative></chkRemoveNegative></Params>";

        int lCount = 0;
        // The start is refused while the position is uncounted.
        Assert.False(ServerProcess.gbStartServerProcess(oClientInfo, "InventoryClose", sParams, ref lCount));
        Assert.Contains("noch nicht alle Inventurpositionen", oClientInfo.oErrors.sErrText());
        // Cleared so that this expected error does not show up in the messages of the asserts
        // below.
        oClientInfo.oErrors.bClear();
        // Cleared again so that a lock row left by the refused start cannot block the second
        // start.
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='InventoryClose'");

        // Counting 6 makes every position counted.
        DataMethods2.glDBUpdate(oClientInfo, "tdInventoryPos", "BalanceCount=6", "PosID=94951");
        // One counted position gives one item.
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "InventoryClose", sParams, ref lCount), oClientInfo.oErrors.sErrText());
        Assert.Equal(1, lCount);
        bool bEnd = false;
        int lItem = 0;
        while (!bEnd)
            Assert.True(ServerProcess.gbProcessItems(oClientInfo, "InventoryClose", ref bEnd, ref lItem));
        Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "InventoryClose", false), oClientInfo.oErrors.sErrText());

        // -1 marks the inventory as closed.
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "IsClosed", "tdInventory", "InventoryID=9495"));
        // The inventory's stock session is read back, because that is where the count is booked.
        int lSessionID = DataMethods.glGetDBValue(oClientInfo, "StockSessionID", "tdInventory", "InventoryID=9495");
        // The count of 6 against a system balance of 0 shows up as session positions that add 6 to
        // warehouse 9521.
        Assert.Equal(6m, DataMethods.gcGetDBValue(oClientInfo, "SUM(Quantity)", "tdStockSessionPos", "SessionID=" + lSessionID + " AND ProductID=9521 AND TargetWarehouseID=9521", 0m));
    }
}
