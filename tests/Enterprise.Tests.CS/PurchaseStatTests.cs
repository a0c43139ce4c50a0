/*
 * Builds a fixed set of addresses, suppliers, a representative, products, units, a supplier price
 * and four purchase order types. It saves orders through glSavePurchaseOrder and checks what the
 * save stores: position sums, base quantities, order states, main-position bookings, taxes, and
 * the statistics rows that the report pages list and sum. mCreate first calls mDelete, and every
 * test calls mDelete again in finally, so each test starts from and leaves the same rows. glSave
 * builds and saves one order from (product, quantity, price) tuples, while glSaveAgain reloads a
 * saved order and saves it again with a new complete flag. Report rows come from
 * ReportRowsTests.mrsRun, limited by msPeriod to the session's current period.
 */
using static TestSession;
using dorrador.BusinessTasks.Purchase.Orders;
using dorrador.BusinessTasks.Purchase.Stat;
using dorrador.Sys.Data;
using Xunit;

// 067 purchase statistics: orders of suppliers 70701/70702 (IDs 7070xxx) saved
// complete through glSavePurchaseOrder are listed by 128's history lists and summed by 130's
// supplier turnover in their period (the tsReportingPage rows, as the report viewer runs them);
// order type 7071 has revenue statistics, 7072 none, 7073 the negative sign (a credit).
public class PurchaseStatTests
{
    /// <summary>
    /// These are supplier numbers, not IDs. They limit the reports to the two test suppliers, 70701
    /// and 70702.
    /// </summary>
    const string Suppliers = "<txtSupplierFromExt>70701</txtSupplierFromExt><txtSupplierToExt>70702</txtSupplierToExt>";

    static void mDelete(ClientInfo oClientInfo)
    {
        // The statistics are deleted order by order through gbDeletePurchaseStat. This must happen
        // while the order rows still exist, since this lookup reads tdPurchaseOrders.
        var rs = DataMethods.grsGetDBRecordset(oClientInfo, "OrderID", "tdPurchaseOrders", "SupplierID IN (7070001, 7070002)");
        for (; !rs.EOF; rs.MoveNext()) PurchaseStat.gbDeletePurchaseStat(oClientInfo, rs["OrderID"].lValue);
        // Main positions, positions and taxes are deleted before the orders, because their
        // subqueries select through tdPurchaseOrders. Setup rows go after the orders that use
        // them.
        foreach (string s in new[] { "tdPurchaseOrderMainPos WHERE InitialOrderID IN (SELECT OrderID FROM tdPurchaseOrders WHERE SupplierID IN (7070001, 7070002))",
            "tdPurchaseOrderPos WHERE OrderID IN (SELECT OrderID FROM tdPurchaseOrders WHERE SupplierID IN (7070001, 7070002))",
            "tdPurchaseOrderTaxes WHERE OrderID IN (SELECT OrderID FROM tdPurchaseOrders WHERE SupplierID IN (7070001, 7070002))",
            "tdPurchaseOrders WHERE SupplierID IN (7070001, 7070002)", "tdPurchaseOrderTypes WHERE OrderType IN (7071, 7072, 7073, 7074)", "tdProductSuppliers WHERE ProductID=7070011",
            "tdSuppliers WHERE SupplierID IN (7070001, 7070002)", "tdRepresentatives WHERE RepresentativeID=7070021", "tdCurrencyRates WHERE CurrUnit='XPM'", "tdAddresses WHERE AddressID IN (7070001, 7070002)", "tdProducts WHERE ProductID IN (7070011, 7070012)", "tdProductUnits WHERE ProductID=7070012" })
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM " + s);
    }

    static void mCreate(ClientInfo oClientInfo)
    {
        // Deleting first lets the inserts below run even when an aborted test left rows behind.
        mDelete(oClientInfo);
        // Supplier 7070001 carries a group, representative 7070021 (group VG70), cost center, cost
        // objective and delivery condition, while 7070002 carries none of these. Product 7070011
        // has BaseDecimals 3 and 7070012 has 0. The units of 7070012 are Karton (×10), Rolle
        // (×2.5, one decimal) and Palette (conversion 0). RevenueStat is 1 for type 7071, 0 for
        // 7072 and 7074, and -1 for 7073.
        foreach (string s in new[] { "tdAddresses (AddressID, Matchcode, Name1, City, Language) VALUES (7070001, 'Lief 70A', 'Lieferant 70A', 'Köln', 'E'), (7070002, 'Lief 70B', 'Lieferant 70B', 'Bonn', 'D')",
            "tdSuppliers (SupplierID, SupplierNumber, AddressID, CurrencyUnit, Taxation, SupplierGroup, Representative, CostCenter, CostObjective, DeliveryCondition) VALUES " +
                "(7070001, '70701', 7070001, 'EUR', 1, 'LG70', 7070021, 26500001, 26500001, 'frei Haus'), (7070002, '70702', 7070002, 'EUR', 1, NULL, 0, 0, 0, NULL)",
            "tdRepresentatives (RepresentativeID, RepresentativeGroup) VALUES (7070021, 'VG70')",
            "tdProducts (ProductID, ProductNumber, Matchcode, Name1, BaseUnit, Taxation, BaseDecimals) VALUES (7070011, 'P-70701', 'Schraube', 'Schraube', 'Stk', 1, 3), (7070012, 'P-70702', 'Mutter', 'Mutter', 'Stk', 1, 0)",
            "tdProductUnits (ProductID, Unit, UnitConversion, UnitDecimals) VALUES (7070012, 'Karton', 10, 0), (7070012, 'Rolle', 2.5, 1), (7070012, 'Palette', 0, 0)",
            "tdProductSuppliers (ProductID, SupplierID, Price, PriceUnit, Discount) VALUES (7070011, 7070001, 310, 100, 10)",
            "tdPurchaseOrderTypes (OrderType, TypeDesc, TypeInitials, StateOutput, RevenueStat) VALUES (7071, 'Rechnung 70', 'R70', 4, 1), (7072, 'Bestellung 70', 'B70', 1, 0), (7073, 'Gutschrift 70', 'G70', 4, -1), (7074, 'Lieferung 70', 'L70', 2, 0)" })
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO " + s);
    }

    // An order of the type to the supplier, its positions (product, quantity, price) saved complete or not.
    static int glSave(ClientInfo oClientInfo, int lOrderType, int lSupplierID, bool bComplete, params (int, decimal, decimal)[] aPos)
    {
        // An empty source makes a new order of the type for the supplier, not one derived from an
        // earlier document.
        PurchaseOrder oOrder = PurchaseOrderMethods2.goCreatePurchaseOrder(oClientInfo, lOrderType, "", lSupplierID, false);
        foreach (var (lProductID, cQuantity, cPrice) in aPos)
        {
            var oPos = new PurchaseOrderPos();
            oPos.gbNew(oClientInfo, dorrador.BusinessTasks.Purchase.Orders.PublicEnums.wfEnumPurchasePosTypes.wfPurchasePosTypeArticle);
            // Price is set after gbSetProduct, so the tuple's price is the one left on the
            // position when it is saved.
            Assert.True(PurchaseOrderPosMethods.gbSetProduct(oClientInfo, oOrder, oPos, lProductID, false));
            oPos.oMember.set_Prop("Quantity", cQuantity);
            oPos.oMember.set_Prop("Price", cPrice);
            oOrder.Positions.bAdd(oPos);
        }
        // A result of 0 or less fails the test with the order's Message property as the reason.
        int lOrderID = PurchaseOrderMethodsT.glSavePurchaseOrder(oClientInfo, oOrder, bComplete);
        Assert.True(lOrderID > 0, oOrder.oMember.get_sProp("Message", ""));
        return lOrderID;
    }

    /// <summary>
    /// Tests compare the returned ID with the one passed in, to show that the second save updates
    /// the same order.
    /// </summary>
    static int glSaveAgain(ClientInfo oClientInfo, int lOrderID, bool bComplete)
    {
        var oOrder = new PurchaseOrder();
        Assert.True(oOrder.gbLoad(oClientInfo, lOrderID));
        return PurchaseOrderMethodsT.glSavePurchaseOrder(oClientInfo, oOrder, bComplete);
    }

    /// <summary>
    /// From and to are both the current period, so the reports only see orders saved during the
    /// test.
    /// </summary>
    static string msPeriod(ClientInfo oClientInfo) => "<cboPeriodFrom>" + oClientInfo.oClientProperties.lCurrentPeriod + "</cboPeriodFrom><cboPeriodTo>" +
        oClientInfo.oClientProperties.lCurrentPeriod + "</cboPeriodTo>";

    /// <summary>
    /// Supplier turnover in EUR, without comparison values, ordered by supplier number, for both
    /// test suppliers in the current period.
    /// </summary>
    static Recordset mrsTurnover(ClientInfo oClientInfo) => ReportRowsTests.mrsRun(oClientInfo, "TurnoverSuppliers",
        "<cboCompareValues>0</cboCompareValues><cboCurrency>EUR</cboCurrency><cboOrder>c.SupplierNumber</cboOrder>" + Suppliers + msPeriod(oClientInfo));

    [Fact]
    public void CompleteOrdersAreListedInTheHistoryAndSummedInTheSupplierTurnoverOnce()
    {
        var oClientInfo = goSession();
        mCreate(oClientInfo);
        try
        {
            // Order A: 4 × 10 = 40.
            glSave(oClientInfo, 7071, 7070001, true, (7070011, 4m, 10m));
            // Order B: 2 × 15 + 1 × 5 = 35.
            int lOrderB = glSave(oClientInfo, 7071, 7070002, true, (7070011, 2m, 15m), (7070012, 1m, 5m));
            // Order B is saved complete a second time under the same ID. The turnover below must
            // still be 35, not 70, so the statistics are counted once.
            Assert.Equal(lOrderB, glSaveAgain(oClientInfo, lOrderB, true));

            var rs = ReportRowsTests.mrsRun(oClientInfo, "SupplierOrders", "<txtSupplier>7070002</txtSupplier><cboOrder>h.OrderNumber</cboOrder>" + msPeriod(oClientInfo));
            Assert.Equal(new[] { lOrderB.ToString() }, gasColumn(rs, "OrderNumber"));
            // 41,65 is 35 × 1,19.
            Assert.Equal(new[] { "41,65" }, gasColumn(rs, "OrderSum"));
            // InternalSum keeps the 35 from the positions.
            Assert.Equal(new[] { "35" }, gasColumn(rs, "InternalSum"));
            rs = ReportRowsTests.mrsRun(oClientInfo, "SupplierProducts", "<txtSupplier>7070002</txtSupplier><cboOrder>hp.OrderPosID</cboOrder>" + msPeriod(oClientInfo));
            Assert.Equal(new[] { "P-70701", "P-70702" }, gasColumn(rs, "ProductNumber"));
            Assert.Equal(new[] { "2", "1" }, gasColumn(rs, "Quantity"));
            rs = ReportRowsTests.mrsRun(oClientInfo, "PurchaseProducts", "<txtProduct>7070011</txtProduct><cboOrder>c.SupplierNumber</cboOrder>" + Suppliers + msPeriod(oClientInfo));
            // Product 7070011 is listed once for each supplier, at price 10 from order A and 15
            // from order B.
            Assert.Equal(new[] { "70701", "70702" }, gasColumn(rs, "SupplierNumber"));
            Assert.Equal(new[] { "10", "15" }, gasColumn(rs, "Price"));

            rs = mrsTurnover(oClientInfo);
            Assert.Equal(new[] { "70701", "70702" }, gasColumn(rs, "SupplierNumber"));
            // 70701 gives 4, and 70702 gives 2 + 1 = 3.
            Assert.Equal(new[] { "4", "3" }, gasColumn(rs, "SumQuantity"));
            Assert.Equal(new[] { "40", "35" }, gasColumn(rs, "SumTurnover"));
        }
        finally { mDelete(oClientInfo); }
    }

    // An order in the supplier's foreign currency converts at its period's rate (600 XPM at 0.5: 300 EUR).
    [Fact]
    public void AnOrderInTheSuppliersCurrencyIsConvertedAtItsPeriodsRate()
    {
        var oClientInfo = goSession();
        mCreate(oClientInfo);
        try
        {
            // The currency is switched before the order is created, so the order is made in XPM.
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdSuppliers SET CurrencyUnit='XPM' WHERE SupplierID=7070002");
            // The rate is stored only for the current period, the period the order is saved in.
            DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdCurrencyRates (CurrUnit, FinancialPeriod, CurrRate) VALUES ('XPM', @Period, 0.5)",
                new QueryParams("Period", oClientInfo.oClientProperties.lCurrentPeriod));
            // 6 × 100 = 600 XPM.
            glSave(oClientInfo, 7071, 7070002, true, (7070011, 6m, 100m));
            var rs = ReportRowsTests.mrsRun(oClientInfo, "SupplierOrders", "<txtSupplier>7070002</txtSupplier><cboOrder>h.OrderNumber</cboOrder>" + msPeriod(oClientInfo));
            // The history keeps the converted EUR value, and the EUR turnover gives the same 300.
            Assert.Equal(new[] { "300" }, gasColumn(rs, "InternalSum"));
            Assert.Equal(new[] { "300" }, gasColumn(mrsTurnover(oClientInfo), "SumTurnover"));
        }
        finally { mDelete(oClientInfo); }
    }

    // An order saved again incomplete leaves the history and the turnover; an order type without
    // revenue statistics is listed in the history only; a credit's type counts negative.
    [Fact]
    public void IncompleteOrdersAndTypesWithoutRevenueStatisticsAreNotSummed()
    {
        var oClientInfo = goSession();
        mCreate(oClientInfo);
        try
        {
            int lOrderA = glSave(oClientInfo, 7071, 7070001, true, (7070011, 4m, 10m));
            // Order A keeps its ID when saved again incomplete, and its statistics go away.
            Assert.Equal(lOrderA, glSaveAgain(oClientInfo, lOrderA, false));
            // A new order saved incomplete never gets statistics.
            glSave(oClientInfo, 7071, 7070001, false, (7070012, 9m, 10m));
            // After both saves supplier 7070001 has no history rows and no supplier statistics
            // rows.
            Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdStatPurchaseOrderHistory", "SupplierID=7070001"));
            Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdStatPurchaseSuppliers", "SupplierID=7070001"));

            // Type 7072 has RevenueStat 0, so this order shows in the history but not in the
            // turnover.
            int lOrderB = glSave(oClientInfo, 7072, 7070002, true, (7070011, 2m, 15m));
            // Type 7073 has RevenueStat -1, so 1 × 5 counts as a quantity of -1 and a turnover of
            // -5.
            glSave(oClientInfo, 7073, 7070002, true, (7070012, 1m, 5m));
            // With the rows ordered by OrderID, the first row is expected to be order B, which was
            // saved before the credit.
            var rs = ReportRowsTests.mrsRun(oClientInfo, "SupplierOrders", "<txtSupplier>7070002</txtSupplier><cboOrder>h.OrderID</cboOrder>" + msPeriod(oClientInfo));
            Assert.Equal(lOrderB.ToString(), gasColumn(rs, "OrderNumber")[0]);
            // Both types are listed in the history, whatever their RevenueStat.
            Assert.Equal(2, rs.RecordCount);
            rs = mrsTurnover(oClientInfo);
            // Only 70702 appears, and only with the credit's negative values.
            Assert.Equal(new[] { "70702" }, gasColumn(rs, "SupplierNumber"));
            Assert.Equal(new[] { "-1" }, gasColumn(rs, "SumQuantity"));
            Assert.Equal(new[] { "-5" }, gasColumn(rs, "SumTurnover"));
        }
        finally { mDelete(oClientInfo); }
    }

    // A save keeps each position's base quantity (3 Karton of 10 Stk: 30), its sum before the
    // discount and the discount (4 x 10 less 25 %: 40 and -10), which 129's order journal sums and lists.
    [Fact]
    public void SavedOrderKeepsBaseQuantitiesAndPositionSumsForTheOrderJournal()
    {
        var oClientInfo = goSession();
        mCreate(oClientInfo);
        try
        {
            PurchaseOrder oOrder = PurchaseOrderMethods2.goCreatePurchaseOrder(oClientInfo, 7072, "", 7070001, false);
            // Each tuple is product, unit, base quantity, price and discount percent.
            foreach (var (lProductID, sUnit, cBaseQuantity, cPrice, cDiscount) in new[] { (7070011, "Stk", 4m, 10m, 25m), (7070012, "Karton", 30m, 2.5m, 0m) })
            {
                var oPos = new PurchaseOrderPos();
                oPos.gbNew(oClientInfo, dorrador.BusinessTasks.Purchase.Orders.PublicEnums.wfEnumPurchasePosTypes.wfPurchasePosTypeArticle);
                Assert.True(PurchaseOrderPosMethods.gbSetProduct(oClientInfo, oOrder, oPos, lProductID, false));
                // The base quantity and the base-unit price are set before the unit, which then
                // derives the unit's values from them.
                oPos.oMember.set_Prop("BaseQuantity", cBaseQuantity);
                oPos.oMember.set_Prop("Price", cPrice);
                oPos.oMember.set_Prop("Discount", cDiscount);
                // For Karton, gbSetProductUnit turns base quantity 30 into 30 / 10 = 3 and price
                // 2,5 into 2,5 × 10 = 25. For Stk both stay as they are.
                Assert.True(PurchaseOrderPosMethods.gbSetProductUnit(oClientInfo, oOrder, oPos, sUnit));
                oOrder.Positions.bAdd(oPos);
            }
            int lOrderID = PurchaseOrderMethodsT.glSavePurchaseOrder(oClientInfo, oOrder, true);
            // Sorting by PosIndex returns the positions in the order they were added.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "Quantity, BaseQuantity, Price, PriceS, DiscountS, PosTotal", "tdPurchaseOrderPos", "OrderID=" + lOrderID, "", "PosIndex");
            Assert.Equal(new[] { "4", "3" }, gasColumn(rs, "Quantity"));
            Assert.Equal(new[] { "4", "30" }, gasColumn(rs, "BaseQuantity"));
            Assert.Equal(new[] { "10", "25" }, gasColumn(rs, "Price"));
            // PriceS is quantity × price before the discount: 4 × 10 = 40 and 3 × 25 = 75.
            Assert.Equal(new[] { "40", "75" }, gasColumn(rs, "PriceS"));
            // 25 % of 40 is 10, stored negative. The Karton position has no discount.
            Assert.Equal(new[] { "-10", "0" }, gasColumn(rs, "DiscountS"));
            rs = ReportRowsTests.mrsRun(oClientInfo, "OrderJournal", "<cboPrintMode>1</cboPrintMode><cboOrder>1</cboOrder>" + Suppliers);
            Assert.Equal(new[] { lOrderID.ToString() }, gasColumn(rs, "EntityPurchaseOrders"));
            // 105 is (40 − 10) + 75.
            Assert.Equal(new[] { "105" }, gasColumn(rs, "OrderSum"));
            // Its positions (in no fixed order) with their discount and their sum after it (unnamed columns, the 15th and 16th).
            rs = ReportRowsTests.mrsRun(oClientInfo, "OrderJournal", "<cboPrintMode>2</cboPrintMode><cboOrder>1</cboOrder>" + Suppliers);
            var asPositions = new System.Collections.Generic.List<string>();
            // Field indexes count from 0, so 14 and 15 are the 15th and 16th columns. The sum is
            // formatted without trailing zeros.
            for (rs.MoveFirst(); !rs.EOF; rs.MoveNext()) asPositions.Add(rs.get_Fields(14).sValue + " " + rs.get_Fields(15).cValue.ToString("0.##"));
            // Sorting makes the comparison independent of row order. The first entry is the Karton
            // position with 75, the second the Stk position with 40 − 10 = 30.
            Assert.Equal(new[] { "0.0000 % 75", "25.0000 % 30" }, System.Linq.Enumerable.OrderBy(asPositions, x => x));
        }
        finally { mDelete(oClientInfo); }
    }

    // A unit takes its decimals (the base unit the product's BaseDecimals, another unit its UnitDecimals) before the
    // quantity is rounded up to them, and a conversion of 0 counts as 1.
    [Fact]
    public void OrderUnitRoundsToItsDecimalsAndAConversionOfZeroCountsAsOne()
    {
        var oClientInfo = goSession();
        mCreate(oClientInfo);
        try
        {
            PurchaseOrder oOrder = PurchaseOrderMethods2.goCreatePurchaseOrder(oClientInfo, 7072, "", 7070001, false);
            // Each tuple is product, unit, base quantity set, expected Quantity and expected
            // BaseQuantity after the unit is set.
            foreach (var (lProductID, sUnit, cBaseQuantity, cQuantity, cNewBase) in new[] { (7070011, "Stk", 7.25m, 7.25m, 7.25m), (7070012, "Rolle", 6m, 2.4m, 6m), (7070012, "Palette", 4m, 4m, 4m) })
            {
                var oPos = new PurchaseOrderPos();
                oPos.gbNew(oClientInfo, dorrador.BusinessTasks.Purchase.Orders.PublicEnums.wfEnumPurchasePosTypes.wfPurchasePosTypeArticle);
                Assert.True(PurchaseOrderPosMethods.gbSetProduct(oClientInfo, oOrder, oPos, lProductID, false));
                // The base quantity is set before the unit, which derives Quantity from it.
                oPos.oMember.set_Prop("BaseQuantity", cBaseQuantity);
                // Stk is the base unit of 7070011, and 7,25 fits its 3 decimals. Rolle gives 6 /
                // 2,5 = 2,4, which fits its one decimal, and 2,4 × 2,5 gives back 6. Palette's
                // conversion of 0 counts as 1, so 4 stays 4.
                Assert.True(PurchaseOrderPosMethods.gbSetProductUnit(oClientInfo, oOrder, oPos, sUnit));
                Assert.Equal(cQuantity, oPos.oMember["Quantity", 0m]);
                Assert.Equal(cNewBase, oPos.oMember["BaseQuantity", 0m]);
            }
        }
        finally { mDelete(oClientInfo); }
    }

    // The supplier's price is per its price unit: 50 Stk at 310 per 100 less 10 % are 155 before the discount, 139,50 after it.
    [Fact]
    public void SuppliersPricePerPriceUnitGivesThePositionsSum()
    {
        var oClientInfo = goSession();
        mCreate(oClientInfo);
        try
        {
            PurchaseOrder oOrder = PurchaseOrderMethods2.goCreatePurchaseOrder(oClientInfo, 7072, "", 7070001, false);
            var oPos = new PurchaseOrderPos();
            oPos.gbNew(oClientInfo, dorrador.BusinessTasks.Purchase.Orders.PublicEnums.wfEnumPurchasePosTypes.wfPurchasePosTypeArticle);
            // No price or discount is set on this position, so the 310 per 100 and the 10 %
            // checked below come from the product's supplier row.
            Assert.True(PurchaseOrderPosMethods.gbSetProduct(oClientInfo, oOrder, oPos, 7070011, true));
            oPos.oMember.set_Prop("Quantity", 50m);
            oOrder.Positions.bAdd(oPos);
            int lOrderID = PurchaseOrderMethodsT.glSavePurchaseOrder(oClientInfo, oOrder, true);
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "PriceS, DiscountS, PosTotal", "tdPurchaseOrderPos", "OrderID=" + lOrderID);
            // 50 × 310 / 100 = 155.
            Assert.Equal(155m, rs["PriceS"].cValue);
            // 10 % of 155 is 15,5, stored negative.
            Assert.Equal(-15.5m, rs["DiscountS"].cValue);
            // 155 − 15,5 = 139,5, and as the only position it is also the order's sum.
            Assert.Equal(139.5m, rs["PosTotal"].cValue);
            Assert.Equal(139.5m, DataMethods.gcGetDBValue(oClientInfo, "OrderSum", "tdPurchaseOrders", "OrderID=" + lOrderID, 0));
        }
        finally { mDelete(oClientInfo); }
    }

    // A complete save marks the order processed (OrderState 1), not closed (OrderCompleted). Saved incomplete then,
    // it is changed (2), as 144; complete again, processed, its quantity booked once. A new order saved incomplete is 0.
    [Fact]
    public void CompleteSaveMarksTheOrderProcessedNotClosed()
    {
        var oClientInfo = goSession();
        mCreate(oClientInfo);
        try
        {
            int lOrderID = glSave(oClientInfo, 7072, 7070001, true, (7070011, 4m, 10m));
            // The default of -1 makes a missing row fail the check instead of reading as 0.
            Assert.Equal(1, DataMethods.glGetDBValue(oClientInfo, "OrderState", "tdPurchaseOrders", "OrderID=" + lOrderID, -1));
            Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "OrderCompleted", "tdPurchaseOrders", "OrderID=" + lOrderID, -1));
            glSaveAgain(oClientInfo, lOrderID, false);
            Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "OrderState", "tdPurchaseOrders", "OrderID=" + lOrderID, -1));
            // After a complete save following the incomplete one, the order is processed again.
            glSaveAgain(oClientInfo, lOrderID, true);
            Assert.Equal(1, DataMethods.glGetDBValue(oClientInfo, "OrderState", "tdPurchaseOrders", "OrderID=" + lOrderID, -1));
            // State1 is 4 and not 8, so the second complete save did not book the quantity twice.
            Assert.Equal(4m, DataMethods.gcGetDBValue(oClientInfo, "State1", "tdPurchaseOrderMainPos", "InitialOrderID=" + lOrderID, 0));
            lOrderID = glSave(oClientInfo, 7072, 7070002, false, (7070011, 4m, 10m));
            // A new order that has never been saved complete has state 0.
            Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "OrderState", "tdPurchaseOrders", "OrderID=" + lOrderID, -1));
        }
        finally { mDelete(oClientInfo); }
    }

    // An order's complete save books its base quantity as ordered (State1) on a new main position, a second one only the
    // change, one incomplete nothing; a delivery made from the order books what it delivers (State2) on the same main position.
    [Fact]
    public void OrderAndDeliveryBookTheirQuantitiesOnTheMainPosition()
    {
        var oClientInfo = goSession();
        mCreate(oClientInfo);
        try
        {
            // The complete save books 7,25 as ordered on a new main position.
            int lOrderID = glSave(oClientInfo, 7072, 7070001, true, (7070011, 7.25m, 10m));
            // The position's MainPosID leads to the main position, whose InitialOrderID must be
            // this order.
            int lMainPosID = DataMethods.glGetDBValue(oClientInfo, "MainPosID", "tdPurchaseOrderPos", "OrderID=" + lOrderID, 0);
            Assert.Equal(lOrderID, DataMethods.glGetDBValue(oClientInfo, "InitialOrderID", "tdPurchaseOrderMainPos", "MainPositionID=" + lMainPosID, 0));
            var oOrder = new PurchaseOrder();
            Assert.True(oOrder.gbLoad(oClientInfo, lOrderID));
            // Raising the quantity to 10 and saving complete books only the change of 2,75. State1
            // becomes 10 and not 17,25.
            oOrder.Positions.get_oItem(0).oMember.set_Prop("Quantity", 10m);
            PurchaseOrderMethodsT.glSavePurchaseOrder(oClientInfo, oOrder, true);
            // The incomplete save books nothing, so State1 stays at 10.
            glSaveAgain(oClientInfo, lOrderID, false);
            Assert.Equal(10m, DataMethods.gcGetDBValue(oClientInfo, "State1", "tdPurchaseOrderMainPos", "MainPositionID=" + lMainPosID, 0));

            // With the order's ID as source, the delivery is made from the order, and the order's
            // position comes with it.
            PurchaseOrder oDelivery = PurchaseOrderMethods2.goCreatePurchaseOrder(oClientInfo, 7074, lOrderID.ToString());
            oDelivery.Positions.get_oItem(0).oMember.set_Prop("Quantity", 4m);
            Assert.True(PurchaseOrderMethodsT.glSavePurchaseOrder(oClientInfo, oDelivery, true) > 0, oDelivery.oMember.get_sProp("Message", ""));
            // State1 keeps the 10 ordered and State2 gets the 4 delivered. Completed1 stays 0 with
            // only 4 of 10 delivered.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "State1, State2, Completed1", "tdPurchaseOrderMainPos", "MainPositionID=" + lMainPosID);
            Assert.Equal(10m, rs["State1"].cValue);
            Assert.Equal(4m, rs["State2"].cValue);
            Assert.Equal(0, rs["Completed1"].lValue);
        }
        finally { mDelete(oClientInfo); }
    }

    // A document made by goCreatePurchaseOrder has its type's initials and its supplier's name, address, language,
    // group, representative, cost center, cost objective and delivery condition (093, 114, 123, 129 read them); one made from it
    // keeps the source's ReferenceOrderNumber, the supplier's document number. An unknown supplier is refused with a message.
    [Fact]
    public void DocumentHasTypeInitialsAndSupplierValuesAndKeepsTheSuppliersDocumentNumber()
    {
        var oClientInfo = goSession();
        mCreate(oClientInfo);
        try
        {
            int lOrderID = glSave(oClientInfo, 7072, 7070001, true, (7070011, 4m, 10m));
            // The supplier's document number is written straight into the table, so the delivery
            // can only get AB-70 from the source order row.
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdPurchaseOrders SET ReferenceOrderNumber='AB-70' WHERE OrderID=" + lOrderID);
            PurchaseOrder oDelivery = PurchaseOrderMethods2.goCreatePurchaseOrder(oClientInfo, 7074, lOrderID.ToString());
            int lDeliveryID = PurchaseOrderMethodsT.glSavePurchaseOrder(oClientInfo, oDelivery, true);
            // Rows come sorted by OrderID, and the assertions expect the order first and the
            // delivery second.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPurchaseOrders", "OrderID IN (" + lOrderID + "," + lDeliveryID + ")", "", "OrderID");
            Assert.Equal("B70 Lieferant 70A Köln AB-70", rs["OrderTypeInitials"].sValue + " " + rs["Name1"].sValue + " " + rs["City"].sValue + " " + rs["ReferenceOrderNumber"].sValue);
            rs.MoveNext();
            Assert.Equal("L70 Lieferant 70A Köln AB-70", rs["OrderTypeInitials"].sValue + " " + rs["Name1"].sValue + " " + rs["City"].sValue + " " + rs["ReferenceOrderNumber"].sValue);
            // These are read from the delivery row. Language comes from address 7070001,
            // RepresentativeGroup from tdRepresentatives, and the rest from supplier 7070001.
            Assert.Equal("E LG70 7070021 VG70 26500001 26500001 frei Haus", string.Join(" ", System.Array.ConvertAll(new[] { "Language", "SupplierGroup", "RepresentativeID",
                "RepresentativeGroup", "CostCenter", "CostObjective", "DeliveryCondition" }, sField => rs[sField].sValue)));
            // Clearing the errors first means the message checked below can only come from the
            // following call.
            oClientInfo.oErrors.bClear();
            // No supplier row has ID 7070099, so no document is made.
            Assert.Null(PurchaseOrderMethods2.goCreatePurchaseOrder(oClientInfo, 7072, "", 7070099, false));
            Assert.Contains("Fehler bei der Ermittlung des Lieferanten.", oClientInfo.oErrors.sErrText());
        }
        finally { mDelete(oClientInfo); }
    }

    // A purchase invoice saved complete keeps its tax per key in tdPurchaseOrderTaxes, a second save in place of the
    // first, and 129's invoice journal lists it with that tax.
    [Fact]
    public void SavedPurchaseInvoiceIsListedWithItsTaxInTheInvoiceJournal()
    {
        var oClientInfo = goSession();
        mCreate(oClientInfo);
        try
        {
            // The type is changed before the save, so the first save of this invoice already sees
            // it.
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdPurchaseOrderTypes SET Fincancials=-1 WHERE OrderType=7071");
            int lOrderID = glSave(oClientInfo, 7071, 7070001, true, (7070011, 4m, 10m));
            // The second complete save keeps the ID.
            Assert.Equal(lOrderID, glSaveAgain(oClientInfo, lOrderID, true));
            // Both products use Taxation 1, so one tax key gives one row. After two saves there is
            // still one, the second having replaced the first.
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdPurchaseOrderTaxes", "OrderID=" + lOrderID));
            string sNumber = DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdPurchaseOrders", "OrderID=" + lOrderID);
            // Integer division drops the last three digits of the current period to give the year
            // field. The number range from and to this order alone limits the journal to it.
            var rs = ReportRowsTests.mrsRun(oClientInfo, "InvoiceJournal", "<cboPrintMode>1</cboPrintMode><cboYear>" + oClientInfo.oClientProperties.lCurrentPeriod / 1000 +
                "</cboYear><txtOrderNrFromExt>" + sNumber + "</txtOrderNrFromExt><txtOrderNrToExt>" + sNumber + "</txtOrderNrToExt>");
            Assert.Equal(new[] { sNumber }, gasColumn(rs, "OrderNumber"));
            // The tax base is 4 × 10 = 40.
            Assert.Equal(new[] { "40" }, gasColumn(rs, "TaxBase"));
            // 7,6 is 40 × 0,19.
            Assert.Equal(new[] { "7,6" }, gasColumn(rs, "TaxValue"));
        }
        finally { mDelete(oClientInfo); }
    }
}
