/*
 * Runs the purchasing reports through their report interface, handing each its dialog values as an
 * XML fragment and checking the rows, group titles, footers or page counts it returns. A test that
 * needs its own orders calls mCreate, which first clears leftovers through mDelete and then
 * inserts suppliers, products, orders, positions and taxes with fixed IDs. Each such test runs its
 * assertions in a try whose finally calls mDelete again. The statistics, history and
 * production-result tests read rows already in the database, and the statistics tests rebuild
 * their totals first. The internal language property that one test removes is put back in its
 * finally block.
 */
using static TestSession;
using dorrador.BusinessTasks.Base.DataReorg;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using Xunit;

// 119, 127-130: the purchase report rows of tsReportingPage run as the report viewer
// runs them, with the values their dialogs hand in. The purchase orders are made here in 2035
// (IDs 2604xxx, suppliers 26401/26402) and removed again, so no other report reads them.
public class ReportRowsPurchaseTests
{
    /// <summary>
    /// Forwards to the runner of ReportRowsTests, so these tests run a report by name with its
    /// dialog values exactly as the other report row tests do.
    /// </summary>
    static Recordset mrsRun(ClientInfo oClientInfo, string sReport, string sDialog) => ReportRowsTests.mrsRun(oClientInfo, sReport, sDialog);

    /// <summary>
    /// Supplier number range 26401 to 26402, the two suppliers mCreate inserts, so rows of
    /// suppliers with other numbers fall outside the range the reports are given.
    /// </summary>
    const string Suppliers = "<txtSupplierFromExt>26401</txtSupplierFromExt><txtSupplierToExt>26402</txtSupplierToExt>";

    /// <summary>
    /// Removes every row that mCreate and the single tests insert, by ID or ID range. The blanket
    /// orders, stock sessions, planning rows and production results added inside individual tests
    /// are listed here too, so one delete serves every test. A DELETE that matches no rows does
    /// nothing, which is why this can run both before creating and in each finally.
    /// </summary>
    static void mDelete(ClientInfo oClientInfo)
    {
        // Positions, taxes and main positions of the purchase orders are deleted before the orders
        // themselves. The product description row is for product 26500002 of the schema data, and
        // only its language 'D' text, which the dispo test adds, is removed.
        foreach (string s in new[] { "tdPurchaseOrderPos WHERE OrderID BETWEEN 2604050 AND 2604069", "tdPurchaseOrderTaxes WHERE OrderID BETWEEN 2604050 AND 2604069", "tdPurchaseOrderMainPos WHERE MainPositionID BETWEEN 2604300 AND 2604309",
            "tdPurchaseOrders WHERE OrderID BETWEEN 2604050 AND 2604069", "tdPurchaseOrderTypes WHERE OrderType IN (2604, 2605)", "tdProjects WHERE ProjectID=2604061",
            "tdSuppliers WHERE SupplierID IN (2604001, 2604002)", "tdAddresses WHERE AddressID IN (2604001, 2604002)", "tdProducts WHERE ProductID IN (2604011, 2604012)",
            "tdCostCenter WHERE CostCenterID=2604071", "tdExternalProductionOrderPos WHERE OrderID=2604801", "tdExternalProductionOrders WHERE OrderID=2604801",
            "tdPPSOrderDeleteJournalPos WHERE PPSOrderID=2604811", "tdPPSOrderDeleteJournal WHERE PPSOrderID=2604811",
            "tdExternalProductionOrderSessions WHERE OrderID=2604801", "tdStockSessions WHERE SessionID=2604821", "tdStockSessionPos WHERE PosID=2604822",
            "tdStockJournalWarehouse WHERE JournalWarehouseID=2604832", "tdStockJournalMain WHERE JournalMainID=2604831", "tdPriceRequestJournal WHERE RequestID=2604091", "tdExpenseCodesProd WHERE ExpenseCode='EC264'",
            "tdBlanketPurchaseOrderProductPos WHERE ProductPosID BETWEEN 2604400 AND 2604409", "tdBlanketPurchaseOrderProducts WHERE BlanketOrderProductID=2604401",
            "tdBlanketPurchaseOrders WHERE BlanketOrderID=2604401", "tdProductPlanning WHERE PlanningID BETWEEN 2604500 AND 2604509",
            "tdPurchaseProposals WHERE BatchID=2604601", "tdPurchaseProposalBatches WHERE BatchID=2604601", "tdProductDesc WHERE ProductID=26500002 AND Language='D'",
            "tdPurchaseProposalReferences WHERE ProposalID=2604601", "tdSalesOrderPos WHERE OrderPosID=2604702", "tdSalesOrders WHERE OrderID=2604701",
            "tdProductStockInfo WHERE ProductID IN (2604011, 2604012)", "tdBasicProductionOrders WHERE OrderID=2604901", "tdBasicProductionResults WHERE ResultID=2604901",
            "tdBasicProductionResultVariants WHERE ResultID=2604901", "tdBasicProductionResultPos WHERE OrderPosID=2604951",
            "tdBasicProductionResultPosVariants WHERE OrderPosID=2604951", "tdProductVariants WHERE VariantID IN (2604921, 2604922)",
            "tdDimensionCombinations WHERE VariantID IN (2604921, 2604922)", "tdCharges WHERE ChargeID IN (2604941, 2604942)",
            "tdStockJournalWarehouse WHERE JournalWarehouseID=2604962", "tdStockJournalMain WHERE JournalMainID=2604961", "tdProductStockNotifications WHERE ProductID IN (2604011, 2604012)" })
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM " + s);
    }

    // Order O1 (B-26451, supplier 26401, project PR-264) with an open remainder of 6 of 10 due on
    // 1.2.2035 (4 delivered, 1 invoiced) and 3 of 5 due on 1.3.; order O2 (B-26452, supplier 26402)
    // with 2 of 2 open, its position booked on the project; a completed order O3 with an open
    // position; delivery D1 of 4 of O1's first position, delivery D2 of O1's second, which invoice
    // I1 (R-26456, printed) has invoiced in full (with an invoice line without tax key or expense
    // code); invoice I2 (R-26457) is not printed yet. Supplier 26401 was reminded twice (type 12),
    // 26402 once; a price request was made for O2.
    static void mCreate(ClientInfo oClientInfo)
    {
        // Clearing first means rows left by an aborted run cannot clash with the fixed IDs
        // inserted below.
        mDelete(oClientInfo);
        foreach (string s in new[] {
            "tdAddresses (AddressID, Matchcode, Name1) VALUES (2604001, 'H4 Lief A', 'H4 Lieferant A'), (2604002, 'H4 Lief B', 'H4 Lieferant B')",
            "tdSuppliers (SupplierID, SupplierNumber, AddressID, SupplierGroup) VALUES (2604001, '26401', 2604001, 'L26'), (2604002, '26402', 2604002, 'L26')",
            "tdProducts (ProductID, ProductNumber, Matchcode, Name1, BaseUnit) VALUES (2604011, 'P-26401', 'Rohr', 'Rohr', 'Stk'), (2604012, 'P-26402', 'Muffe', 'Muffe', 'Stk')",
            "tdPurchaseOrderTypes (OrderType, TypeDesc, StateOutput, Fincancials, NumberRange) VALUES (2604, 'Wareneingang 264', 2, 0, NULL), (2605, 'Rechnung 264', 4, -1, 'ER264')",
            "tdProjects (ProjectID, ProjectNumber, Matchcode, DivisionNr) VALUES (2604061, 'PR-264', 'Projekt 264', 1)",
            "tdCostCenter (CostCenterID, CostCenterNumber, CostCenterDesc) VALUES (2604071, 'KS-264', 'Werkstatt 264')",
            "tdExpenseCodesProd (ExpenseCode, ExpenseCodeDesc) VALUES ('EC264', 'Material 264')",
            "tdPurchaseOrders (OrderID, OrderNumber, OrderType, SupplierID, SupplierNumber, Matchcode, SupplierGroup, CurrUnit, DivisionNr, BookingDate, DeliveryDate, " +
                "ProjectID, Completed, OrderSum, TaxSum, OrderSumGross) VALUES " +
                "(2604051, 'B-26451', 2601, 2604001, '26401', 'H4 Lief A', 'L26', 'EUR', 1, '2035-01-10', '2035-02-01', 2604061, 0, 150, 28.5, 178.5), " +
                "(2604052, 'B-26452', 2601, 2604002, '26402', 'H4 Lief B', 'L26', 'EUR', 1, '2035-01-12', '2035-01-20', 0, 0, 40, 7.6, 47.6), " +
                "(2604053, 'B-26453', 2601, 2604002, '26402', 'H4 Lief B', 'L26', 'EUR', 1, '2035-01-13', '2035-01-20', 0, -1, 30, 5.7, 35.7), " +
                "(2604054, 'W-26454', 2604, 2604001, '26401', 'H4 Lief A', 'L26', 'EUR', 1, '2035-01-20', '2035-01-20', 0, 0, 40, 7.6, 47.6), " +
                "(2604055, 'W-26455', 2604, 2604001, '26401', 'H4 Lief A', 'L26', 'EUR', 1, '2035-01-21', '2035-01-21', 0, 0, 20, 3.8, 23.8), " +
                "(2604056, 'R-26456', 2605, 2604001, '26401', 'H4 Lief A', 'L26', 'EUR', 1, '2035-01-25', '2035-01-25', 0, 0, 25, 3.8, 28.8), " +
                "(2604057, 'R-26457', 2605, 2604002, '26402', 'H4 Lief B', 'L26', 'EUR', 1, '2035-01-26', '2035-01-26', 0, 0, 10, 1.9, 11.9), " +
                "(2604058, 'M-26458', 12, 2604001, '26401', 'H4 Lief A', 'L26', 'EUR', 1, '2035-02-20', NULL, 0, 0, 0, 0, 0), " +
                "(2604059, 'M-26459', 12, 2604002, '26402', 'H4 Lief B', 'L26', 'EUR', 1, '2035-02-25', NULL, 0, 0, 0, 0, 0), " +
                "(2604060, 'M-26460', 12, 2604001, '26401', 'H4 Lief A', 'L26', 'EUR', 1, '2035-03-01', NULL, 0, 0, 0, 0, 0)",
            "tdPriceRequestJournal (RequestID, OrderID) VALUES (2604091, 2604052)",
            "tdPurchaseOrderMainPos (MainPositionID, InitialOrderID, State1, State2, State3) VALUES (2604301, 2604051, 10, 4, 1), (2604302, 2604051, 5, 2, 2), " +
                "(2604303, 2604052, 2, 0, 0), (2604304, 2604053, 3, 0, 0)",
            "tdPurchaseOrderPos (OrderPosID, OrderID, PosIndex, PosNumber, ProductID, ProductNumber, Name1, Quantity, BaseQuantity, Unit, BaseUnit, Price, PriceS, " +
                "InternalTurnover, DeliveryDate, MainPosID, ReferencePosID, ProjectID, TaxKey, CostCenter, ExpenseCode) VALUES " +
                "(2604201, 2604051, 1, '1', 2604011, 'P-26401', 'Rohr', 10, 10, 'Stk', 'Stk', 10, 100, 100, '2035-02-01', 2604301, 0, 2604061, 1, 0, NULL), " +
                "(2604202, 2604051, 2, '2', 2604012, 'P-26402', 'Muffe', 5, 5, 'Stk', 'Stk', 10, 50, 50, '2035-03-01', 2604302, 0, 2604061, 1, 0, NULL), " +
                "(2604203, 2604052, 1, '1', 2604011, 'P-26401', 'Rohr', 2, 2, 'Stk', 'Stk', 20, 40, 40, '2035-01-20', 2604303, 0, 2604061, 1, 0, NULL), " +
                "(2604207, 2604053, 1, '1', 2604011, 'P-26401', 'Rohr', 3, 3, 'Stk', 'Stk', 10, 30, 30, '2035-01-20', 2604304, 0, 0, 1, 0, NULL), " +
                "(2604204, 2604054, 1, '1', 2604011, 'P-26401', 'Rohr', 4, 4, 'Stk', 'Stk', 10, 40, 40, '2035-01-20', 2604301, 2604201, 0, 1, 0, NULL), " +
                "(2604206, 2604055, 1, '1', 2604012, 'P-26402', 'Muffe', 2, 2, 'Stk', 'Stk', 10, 20, 20, '2035-01-21', 2604302, 2604202, 0, 1, 0, NULL), " +
                "(2604205, 2604056, 1, '1', 2604012, 'P-26402', 'Muffe', 2, 2, 'Stk', 'Stk', 10, 20, 20, '2035-01-25', 2604302, 2604206, 0, 1, 2604071, 'EC264'), " +
                "(2604208, 2604056, 2, '2', 2604011, 'P-26401', 'Rohr', 1, 1, 'Stk', 'Stk', 5, 5, 5, '2035-01-25', 0, 0, 0, 0, 0, NULL)" })
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO " + s);
        // Every position of the fixture's orders gets position type 1, since the inserts above
        // leave PosType out.
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdPurchaseOrderPos SET PosType=1 WHERE OrderID BETWEEN 2604050 AND 2604069");
        // All fixture orders are booked in period 2035001. OrderState 3 marks invoice R-26456 as
        // printed and 1 leaves R-26457 unprinted; the final invoice book and the OrderStates
        // report depend on this split. OrderCompleted1 -1 marks B-26453 for
        // PurchaseOrdersCompleted.
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdPurchaseOrders SET BookingPeriod=2035001, OrderState=CASE OrderID WHEN 2604056 THEN 3 WHEN 2604057 THEN 1 ELSE 0 END, OrderCompleted1=CASE WHEN OrderID=2604053 THEN -1 ELSE 0 END WHERE OrderID BETWEEN 2604050 AND 2604069");
        // R-26456 gets 19% on 20 (3.8) for key 1 and 0 on 5 for key 0, matching its two lines, and
        // R-26457 gets 19% on 10 (1.9). The invoice journals show one row per such key.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPurchaseOrderTaxes (OrderID, TaxKey, TaxRate, TaxBase, TaxValue) VALUES (2604056, '1', 19, 20, 3.8), (2604056, '0', 0, 5, 0), (2604057, '1', 19, 10, 1.9)");
    }

    // 129: delayed orders (remainder due by the date asked for), orders to be invoiced (delivered
    // not invoiced, per order and per position), open orders, deliveries not yet invoiced (the one
    // invoiced in full left out) and the orders of a project; a completed order shows in none.
    [Fact]
    public void PurchaseOrderListsShowTheOpenDelayedAndUninvoicedRemainders()
    {
        var oClientInfo = goSession();
        // The fixture is created before the try, and the assertions run inside it, so mDelete
        // still runs when an assertion fails.
        mCreate(oClientInfo);
        try
        {
            // Remainders due by the given date. O1's first position is due before it and has 10 −
            // 4 delivered = 6 open at price 10, giving 60. O1's second position is due after the
            // date and drops out. O2 has 2 open at 20, giving 40, and the completed O3 does not
            // show.
            var rs = mrsRun(oClientInfo, "DelayedOrders", Suppliers + "<cboOrder>OrderNumber</cboOrder><cboCurrency>EUR</cboCurrency><txtDeliveryDate>15.02.2035</txtDeliveryDate>");
            Assert.Equal(new[] { "2604051", "2604052" }, gasColumn(rs, "rptGroupOrderID"));
            Assert.Equal(new[] { "6", "2" }, gasColumn(rs, "QuantityRem1"));
            Assert.Equal(new[] { "60", "40" }, gasColumn(rs, "TurnoverRem1"));

            // Print mode 1 gives one row per order. O1's first position has 4 − 1 = 3 delivered
            // but not invoiced at 10, so 30. Its second position was delivered 2 and invoiced 2,
            // so it adds nothing, and O2 has nothing delivered.
            rs = mrsRun(oClientInfo, "ChargeableOrders", Suppliers + "<cboPrintMode>1</cboPrintMode><cboOrder>OrderNumber</cboOrder><cboCurrency>EUR</cboCurrency>");
            Assert.Equal(new[] { "B-26451" }, gasColumn(rs, "OrderNumber"));
            Assert.Equal(new[] { "30" }, gasColumn(rs, "Remainder2"));
            // Print mode 2 gives one row per position, so only P-26401 remains, with its 3 still
            // to be invoiced.
            rs = mrsRun(oClientInfo, "ChargeableOrders", Suppliers + "<cboPrintMode>2</cboPrintMode><cboOrder>DeliveryDate</cboOrder><cboCurrency>EUR</cboCurrency>");
            Assert.Equal(new[] { "P-26401" }, gasColumn(rs, "ProductNumber"));
            Assert.Equal(new[] { "3" }, gasColumn(rs, "QuantityRem2"));

            // O2's single open position is due earliest, so its order comes first, followed by
            // O1's two lines.
            rs = mrsRun(oClientInfo, "OpenOffers", Suppliers + "<cboPrintMode>2</cboPrintMode><cboOrder>PosDeliveryDate</cboOrder>");
            Assert.Equal(new[] { "2604052", "2604051", "2604051" }, gasColumn(rs, "rptGroupOrderID"));
            // Orders by their earliest open delivery date, the positions of one order in no fixed order.
            Assert.Equal(new[] { "P-26401", "P-26401", "P-26402" }, System.Linq.Enumerable.OrderBy(gasColumn(rs, "ProductNumber"), x => x));
            // Per order the same data gives two rows, O1 and O2. The completed O3 stays out
            // although its main position still has 3 open.
            Assert.Equal(2, mrsRun(oClientInfo, "OpenOffers", Suppliers + "<cboPrintMode>1</cboPrintMode><cboOrder>OrderNumber</cboOrder>").RecordCount);

            rs = mrsRun(oClientInfo, "NotInvoicedDeliveries", Suppliers + "<cboPrintMode>2</cboPrintMode><cboOrder>OrderNumber</cboOrder><cboCurrency>EUR</cboCurrency>");
            Assert.Equal(new[] { "2604054" }, gasColumn(rs, "rptGroupOrderID"));
            Assert.Equal(new[] { "3" }, gasColumn(rs, "QuantityRem2"));

            // O1 carries the project in its header and counts with its order sum of 150. O2's
            // header has no project, but its position is booked on it, so that position's 40
            // counts. O3's position has no project.
            rs = mrsRun(oClientInfo, "ProjectOrders", Suppliers + "<cboOrder>po.OrderNumber</cboOrder><cboOrderType>2</cboOrderType>");
            Assert.Equal(new[] { "B-26451", "B-26452" }, gasColumn(rs, "OrderNumber"));
            Assert.Equal(new[] { "150", "40" }, gasColumn(rs, "ProjectValue"));
        }
        finally { mDelete(oClientInfo); }
    }

    // 129 invoice line list (the view of the financial order types' positions): the lines of the
    // suppliers' invoices by tax key, expense code and cost center, each group titled by its
    // key's text ("--" for lines without one) and summed in its footer.
    [Fact]
    public void InvoiceLineListGroupsTheLinesByTaxKeyExpenseCodeAndCostCenter()
    {
        var oClientInfo = goSession();
        mCreate(oClientInfo);
        try
        {
            // The same report object serves both branches of msGroup below.
            IRptInterface oRpt = goReport(oClientInfo, "PurchaseOrderPosFinacialList");
            // Asks the report for a group's title or footer as the viewer would. For "Title", the
            // group value goes into the dialog XML as RptGroupValue. For any other part, the value
            // is passed to the footer call and the footer items' descriptions are joined with "|".
            // A check for "|20,00|" therefore finds an amount with items on both sides of it.
            string msGroup(string sView, string sValue, string sPart) => sPart == "Title"
                ? oRpt.gsGetRptInfoString(oClientInfo, "<DlgParams>" + Suppliers + "<cboReportView>" + sView + "</cboReportView><RptGroupValue>" + sValue +
                    "</RptGroupValue></DlgParams>", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
                : string.Join("|", System.Linq.Enumerable.Select(System.Linq.Enumerable.Cast<clsRptFooterItem>(oRpt.goGetRptGroupFooter(oClientInfo, "<DlgParams>" +
                    Suppliers + "<cboReportView>" + sView + "</cboReportView></DlgParams>", sValue).gcolGetItems()), o => o.sDesc));

            // Among these suppliers' documents, only R-26456 has lines; R-26457 has tax rows but
            // no positions. Grouped by tax key, the key-0 line of 5 falls under "--" and comes
            // before key 1's line of 20, even though its position number is 2.
            var rs = mrsRun(oClientInfo, "PurchaseOrderPosFinacialList", Suppliers + "<cboReportView>TaxKey</cboReportView><cboOrder>PosNumber</cboOrder>");
            Assert.Equal(new[] { "R-26456", "R-26456" }, gasColumn(rs, "OrderNumber"));
            Assert.Equal(new[] { "5", "20" }, gasColumn(rs, "TotalPrice"));
            Assert.Equal(new[] { "--", "1" }, gasColumn(rs, "RptGroupValue"));
            Assert.Equal(new[] { "--", "EC264" }, gasColumn(rs, "Expensecode"));
            Assert.Equal(new[] { "", "KS-264" }, gasColumn(rs, "CostCenter"));
            // A keyed group is titled by key and text, and the group without a key gets its own
            // wording.
            Assert.Equal("1: USt 19%", msGroup("TaxKey", "1", "Title"));
            Assert.Equal("Ohne Steuerschlüssel", msGroup("TaxKey", "--", "Title"));
            // Each footer sums its group: 20 for key 1 and 5 for the lines without a key.
            Assert.Contains("|20,00|", msGroup("TaxKey", "1", "Footer"));
            Assert.Contains("|5,00|", msGroup("TaxKey", "--", "Footer"));

            // Grouped by expense code and ordered by product number, position 2 (P-26401, no code)
            // comes before position 1 (P-26402, EC264).
            rs = mrsRun(oClientInfo, "PurchaseOrderPosFinacialList", Suppliers + "<cboReportView>Expensecode</cboReportView><cboOrder>ProductNumber</cboOrder>");
            Assert.Equal(new[] { "2", "1" }, gasColumn(rs, "PosNumber"));
            Assert.Equal("EC264: Material 264", msGroup("Expensecode", "EC264", "Title"));
            // Grouped by cost center, the line without one keeps the value 0 instead of "--" and
            // sorts before 2604071. The title joins number and description.
            rs = mrsRun(oClientInfo, "PurchaseOrderPosFinacialList", Suppliers + "<cboReportView>CostCenter</cboReportView><cboOrder>PosNumber</cboOrder>");
            Assert.Equal(new[] { "0", "2604071" }, gasColumn(rs, "RptGroupValue"));
            Assert.Equal("KS-264: Werkstatt 264", msGroup("CostCenter", "2604071", "Title"));
            Assert.Contains("|20,00|", msGroup("CostCenter", "2604071", "Footer"));
            // By order: its number, the purchase orders' entity name, reference and supplier.
            Assert.Equal("R-26456 Bestellungen:  - 26401 (H4 Lief A)", msGroup("Order", "2604056", "Title"));
        }
        finally { mDelete(oClientInfo); }
    }

    // 130 purchase statistics of 2019 (db/schema.sql's details of 2019, their totals rebuilt by
    // 016's reorganisation): per period of a product, product group, supplier group, supplier and
    // division, per supplier group, and each cross of supplier, supplier group, product and
    // product group for the one asked for.
    [Fact]
    public void PurchaseStatisticsCrossSuppliersProductsGroupsAndPeriods()
    {
        var oClientInfo = goSession();
        // The totals are rebuilt from the 2019 detail rows before they are read. If the rebuild
        // fails, the assertion message carries the session's error text.
        Assert.True(ReorgStat.gbReorgPurchaseStat(oClientInfo, 2019001, true, true, false), oClientInfo.oErrors.sErrText());
        // The whole year without comparison: twelve periods from 2019001 to 2019012, in EUR.
        const string sYear = "<cboCompareValues>0</cboCompareValues><cboCompareMode>0</cboCompareMode><cboYear>2019</cboYear><cboPeriodFrom>2019001</cboPeriodFrom>" +
            "<cboPeriodTo>2019012</cboPeriodTo><cboCurrency>EUR</cboCurrency>";
        // Runs a per-period report and requires one row per period. It returns quantity and
        // turnover of the first two rows as "q/t q/t". A period without purchases yields empty
        // values, as in "5/56 /".
        string msFirst(string sReport, string sDialog)
        {
            var rs = mrsRun(oClientInfo, sReport, sYear + sDialog);
            Assert.Equal(12, rs.RecordCount);
            rs.MoveFirst(); string s = rs["SumQuantity"].sValue + "/" + rs["SumTurnover"].sValue;
            rs.MoveNext(); return s + " " + rs["SumQuantity"].sValue + "/" + rs["SumTurnover"].sValue;
        }
        // Product 2600011 was bought 5 for 56 in the first period and not in the second. Its
        // product group, supplier group and division add product 2600012's 1 for 50 in the second
        // period.
        Assert.Equal("5/56 /", msFirst("PurchaseTurnoverProdPer", "<txtProduct>2600011</txtProduct>"));
        Assert.Equal("5/56 1/50", msFirst("TurnoverProGrPer", "<cboProductGroup>G26</cboProductGroup>"));
        Assert.Equal("5/56 1/50", msFirst("TurnoverSuppGrPer", "<cboSupplierGroup>L26</cboSupplierGroup>"));
        // Supplier 2600001 took 2 for 20 of the product in the first period and the 1 for 50 in
        // the second.
        Assert.Equal("2/20 1/50", msFirst("TurnoverSuppPer", "<txtSupplier>2600001</txtSupplier>"));
        Assert.Equal("5/56 1/50", msFirst("PurchaseTurnoverDivPer", "<txtDivision>1</txtDivision>"));
        // The supplier group's year total is 56 + 50 = 106.
        var rs = mrsRun(oClientInfo, "TurnoverSuppGr", sYear + "<cboOrder>p.SupplierGroupName</cboOrder>");
        Assert.Equal(new[] { "L26" }, gasColumn(rs, "SupplierGroupName"));
        Assert.Equal(new[] { "106" }, gasColumn(rs, "SumTurnover"));

        // Per supplier within group G26: 2600001 has 20 + 50 = 70, and 2600002 has the remaining
        // 36 of product 2600011.
        rs = mrsRun(oClientInfo, "TurnoverProGrSupp", sYear + "<cboProductGroup>G26</cboProductGroup>");
        Assert.Equal(new[] { "2600001", "2600002" }, gasColumn(rs, "EntitySuppliers"));
        Assert.Equal(new[] { "70", "36" }, gasColumn(rs, "SumTurnover"));
        // Product 2600011's quantity of 5 splits into 2 from one supplier and 3 from the other.
        rs = mrsRun(oClientInfo, "TurnoverProdSupp", sYear + "<txtProduct>2600011</txtProduct>");
        Assert.Equal(new[] { "2600001", "2600002" }, gasColumn(rs, "EntitySuppliers"));
        Assert.Equal(new[] { "2", "3" }, gasColumn(rs, "SumQuantity"));
        // Supplier 2600001's 70 splits into 20 for P-26011 and 50 for P-26012.
        rs = mrsRun(oClientInfo, "TurnoverSuppProd", sYear + "<txtSupplier>2600001</txtSupplier>");
        Assert.Equal(new[] { "P-26011", "P-26012" }, gasColumn(rs, "Artikelnummer"));
        Assert.Equal(new[] { "20", "50" }, gasColumn(rs, "SumTurnover"));
        rs = mrsRun(oClientInfo, "TurnoverSuppGrPro", sYear + "<cboSupplierGroup>L26</cboSupplierGroup>");
        Assert.Equal(new[] { "2600011", "2600012" }, gasColumn(rs, "EntityProducts"));
        Assert.Equal(new[] { "56", "50" }, gasColumn(rs, "SumTurnover"));
        // The crosses with a group on one side sum to the totals above: 106 for either group, 56
        // for the product and 70 for the supplier.
        Assert.Equal(new[] { "106" }, gasColumn(mrsRun(oClientInfo, "TurnoverProGrSuppGr", sYear + "<cboProductGroup>G26</cboProductGroup>"), "SumTurnover"));
        Assert.Equal(new[] { "56" }, gasColumn(mrsRun(oClientInfo, "TurnoverProdSuppGr", sYear + "<txtProduct>2600011</txtProduct>"), "SumTurnover"));
        Assert.Equal(new[] { "106" }, gasColumn(mrsRun(oClientInfo, "TurnoverSuppGrProGr", sYear + "<cboSupplierGroup>L26</cboSupplierGroup>"), "SumTurnover"));
        Assert.Equal(new[] { "70" }, gasColumn(mrsRun(oClientInfo, "TurnoverSuppProdGr", sYear + "<txtSupplier>2600001</txtSupplier>"), "SumTurnover"));
    }

    // With no product or supplier group chosen, the statistics cover all groups (not
    // a group "0").
    [Fact]
    public void PurchaseStatisticsWithoutAGroupCoverAllGroups()
    {
        var oClientInfo = goSession();
        // The totals are rebuilt here as well, so this test does not rely on the other statistics
        // test having run first.
        Assert.True(ReorgStat.gbReorgPurchaseStat(oClientInfo, 2019001, true, true, false), oClientInfo.oErrors.sErrText());
        const string sYear = "<cboCompareValues>0</cboCompareValues><cboCompareMode>0</cboCompareMode><cboYear>2019</cboYear><cboPeriodFrom>2019001</cboPeriodFrom>" +
            "<cboPeriodTo>2019012</cboPeriodTo><cboCurrency>EUR</cboCurrency>";
        // With the group elements left out, the values equal those of the G26 and L26 runs, so an
        // empty choice is not read as a group 0.
        Assert.Equal(new[] { "70", "36" }, gasColumn(mrsRun(oClientInfo, "TurnoverProGrSupp", sYear), "SumTurnover"));
        Assert.Equal(new[] { "106" }, gasColumn(mrsRun(oClientInfo, "TurnoverProGrSuppGr", sYear), "SumTurnover"));
        Assert.Equal(new[] { "56", "50" }, gasColumn(mrsRun(oClientInfo, "TurnoverSuppGrPro", sYear), "SumTurnover"));
        Assert.Equal(new[] { "106" }, gasColumn(mrsRun(oClientInfo, "TurnoverSuppGrProGr", sYear), "SumTurnover"));
        // The first period of the supplier group report holds product 2600011's 56.
        var rs = mrsRun(oClientInfo, "TurnoverSuppGrPer", sYear);
        rs.MoveFirst();
        Assert.Equal("56", rs["SumTurnover"].sValue);
    }

    // Without the internal language, the production result lists its positions.
    [Fact]
    public void BasicProductionResultWithoutInternalLanguage()
    {
        var oClientInfo = goSession();
        // The finally puts the property back with value 'D' for division 0 and fiscal year 0. The
        // dispo test reads its 'D' description through this property.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdGeneralProperties WHERE PropertyName='InternalLanguage'");
        try
        {
            // Both positions of schema result 26500001 still come out when the property is
            // missing.
            var rs = mrsRun(oClientInfo, "BasicProductionResults", "<txtResultID>26500001</txtResultID>");
            Assert.Equal(new[] { "P-26b2", "P-26b3" }, gasColumn(rs, "ProductNumber"));
        }
        finally { DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdGeneralProperties (PropertyName, DivisionNr, FiscalYear, PropertyValue) VALUES ('InternalLanguage', 0, 0, 'D')"); }
    }

    // 119 blanket purchase orders: the schedule of one agreement (a line called off by order
    // B-26452, one still planned with its remark) and the open agreements of a supplier with the
    // quantity not yet called off.
    [Fact]
    public void BlanketPurchaseOrderShowsItsScheduleAndWhatIsStillOpen()
    {
        var oClientInfo = goSession();
        mCreate(oClientInfo);
        try
        {
            // Agreement RB-264 on P-26401 starts from O1's first position of 10 pieces. Its first
            // schedule line was called off: MainPosID points at O2's main position and
            // PurchaseOrderPosIDOrder at O2's position. The second line is only planned and
            // carries the remark 'Rest'.
            foreach (string s in new[] {
                "tdBlanketPurchaseOrders (BlanketOrderID, BlanketOrderNumber, SupplierID, PurchaseOrderID, OrderDateFrom, OrderDateTo) VALUES " +
                    "(2604401, 'RB-264', 2604001, 2604051, '2035-01-01', '2035-12-31')",
                "tdBlanketPurchaseOrderProducts (BlanketOrderProductID, BlanketOrderID, ProductID, InitialPurchaseOrderPosID) VALUES (2604401, 2604401, 2604011, 2604201)",
                "tdBlanketPurchaseOrderProductPos (ProductPosID, BlanketOrderProductID, BlanketOrderID, Quantity, DeliveryDate, MainPosID, PurchaseOrderPosIDOrder, TextDesc) VALUES " +
                    "(2604401, 2604401, 2604401, 4, '2035-02-01', 2604303, 2604203, NULL), (2604402, 2604401, 2604401, 6, '2035-03-01', NULL, NULL, 'Rest')" })
                DataMethods2.glDBExecute(oClientInfo, "INSERT INTO " + s);
            var rs = mrsRun(oClientInfo, "PurchaseBlanketOrder", "<txtBlanketOrderID>2604401</txtBlanketOrderID>");
            var asQuantity = new System.Collections.Generic.List<string>();
            // The quantity is read by column index 2. The called-off line shows 2, the quantity of
            // O2's main position, instead of its planned 4, and the planned line shows its 6.
            for (rs.MoveFirst(); !rs.EOF; rs.MoveNext()) asQuantity.Add(rs[2].sValue);
            Assert.Equal(new[] { "2", "6" }, asQuantity);
            Assert.Equal(new[] { "", "Rest" }, gasColumn(rs, "TextDesc"));
            Assert.Equal(new[] { "B-26452", "" }, gasColumn(rs, "OrderNumber"));
            IRptInterface oRpt = goReport(oClientInfo, "PurchaseBlanketOrder");
            // The group title shows product number, name and the agreement's 10 pieces, which come
            // from the initial order position.
            Assert.Equal("P-26401, Rohr, 10 Stk", oRpt.gsGetRptInfoString(oClientInfo, "<DlgParams><RptGroupValue>2604401</RptGroupValue></DlgParams>",
                dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle));

            // For supplier 26401, 2 have been called off and 10 − 2 = 8 are still open.
            rs = mrsRun(oClientInfo, "PurchaseOpenBlanketOrders", "<txtSupplierFromExt>26401</txtSupplierFromExt><txtSupplierToExt>26401</txtSupplierToExt>");
            Assert.Equal(new[] { "P-26401" }, gasColumn(rs, "ProductNumber"));
            Assert.Equal(new[] { "2" }, gasColumn(rs, "State1"));
            Assert.Equal(new[] { "8" }, gasColumn(rs, "OpenState1"));
            // Without an agreement chosen the schedule is empty and asks for one.
            string sInfo = "";
            // An empty dialog gives no pages, and the no-data text asks the user to choose an
            // agreement.
            Assert.Equal(0, oRpt.glGetRptPageCount(oClientInfo, "<DlgParams></DlgParams>", ref sInfo));
            Assert.Equal("Bitte wählen Sie einen Rahmenauftrag aus!", oRpt.gsGetRptInfoString(oClientInfo, "<DlgParams></DlgParams>",
                dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoNoData));
        }
        finally { mDelete(oClientInfo); }
    }

    // 127 dispo reports: the planned movements of a product with the running stock (one row a
    // movement, summed per day or per calendar week, with the order they come from), a dispo
    // batch's proposals with their discounted value and the sales order one was made for, the
    // reorder list, and a production result's parts with their
    // description in the internal language.
    [Fact]
    public void DispoListsShowPlannedMovementsProposalsAndProductionResults()
    {
        var oClientInfo = goSession();
        mCreate(oClientInfo);
        try
        {
            // For P-26401, the planning rows hold O1's position with type 1 and quantity −10, a
            // sales order need of 4, and a need of 3 without an order; both needs fall on the same
            // day. Proposal 2604601 refers to that sales position. The stock is 3 for P-26401 and
            // 10 for P-26402, and P-26402 gets a division reorder level of 2.
            foreach (string s in new[] {
                "tdProductPlanning (PlanningID, OrderPosID, PlanningType, DivisionNr, ProductID, DeliveryDate, Quantity) VALUES " +
                    "(2604501, 2604201, 1, 1, 2604011, '2035-02-01', -10), (2604502, 2604702, 0, 1, 2604011, '2035-02-10', 4), (2604503, 0, 0, 1, 2604011, '2035-02-10', 3)",
                "tdSalesOrders (OrderID, OrderNumber) VALUES (2604701, 'AB-264')",
                "tdSalesOrderPos (OrderPosID, OrderID, ProductID) VALUES (2604702, 2604701, 2604011)",
                "tdPurchaseProposalReferences (ProposalID, ReferenceType, ReferenceID) VALUES (2604601, 0, 2604702)",
                "tdPurchaseProposalBatches (BatchID, BatchDesc, BatchType, UserName, CreationDate) VALUES (2604601, 'Dispo 264', 1, 'ADM', '2035-01-05')",
                "tdPurchaseProposals (ProposalID, BatchID, SupplierID, ProductID, DeliveryDate, Quantity, Unit, Price, PriceUnit, Discount, CurrUnit) VALUES " +
                    "(2604601, 2604601, 2604001, 2604011, '2035-02-01', 10, 'Stk', 10, 1, 10, 'EUR'), (2604602, 2604601, 2604002, 2604012, '2035-02-01', 5, 'Stk', 4, 0, 0, 'EUR')",
                "tdProductDesc (ProductID, Language, DescriptionText) VALUES (26500002, 'D', 'Eichenplatte')",
                "tdProductStockInfo (ProductID, VariantID, DivisionNr, Stock) VALUES (2604011, 0, 1, 3), (2604012, 0, 1, 10)",
                "tdProductStockNotifications (ProductID, VariantID, DivisionNr, StockNotification) VALUES (2604012, 0, 1, 2)" })
                DataMethods2.glDBExecute(oClientInfo, "INSERT INTO " + s);
            const string sProduct = "<txtProductFromExt>P-26401</txtProductFromExt><txtProductToExt>P-26401</txtProductToExt>";
            // Details −1 gives one row per movement. The purchase row comes out as +10, and the
            // running stock goes 3 + 10 = 13, then − 4 = 9, then − 3 = 6. The need without an
            // order has no order number.
            var rs = mrsRun(oClientInfo, "DispoInfoList", sProduct + "<cboDetails>-1</cboDetails>");
            Assert.Equal(new[] { "10", "-4", "-3" }, gasColumn(rs, "Quantity"));
            Assert.Equal(new[] { "13", "9", "6" }, gasColumn(rs, "StockTemp"));  // from the stock of 3
            Assert.Equal(new[] { "Bestellung", "Auftrag", "Auftrag" }, gasColumn(rs, "TypeName"));
            Assert.Equal(new[] { "B-26451", "AB-264", "" }, gasColumn(rs, "OrderNumber"));
            // Per day, the two needs share their day and merge into −7, so the stock reads 13 and
            // then 6.
            rs = mrsRun(oClientInfo, "DispoInfoList", sProduct + "<cboDetails>2</cboDetails>");
            Assert.Equal(new[] { "10", "-7" }, gasColumn(rs, "Quantity"));
            Assert.Equal(new[] { "13", "6" }, gasColumn(rs, "StockTemp"));
            // Per calendar week, the purchase's day and the needs' day fall into consecutive
            // weeks.
            Assert.Equal(new[] { "2035/05", "2035/06" }, gasColumn(mrsRun(oClientInfo, "DispoInfoList", sProduct + "<cboDetails>3</cboDetails>"), "DeliveryWeek"));

            // wfSum of the first proposal is 10 × 10 = 100 less its discount of 10, giving 90. The
            // second proposal has price unit 0 and no discount and still yields 5 × 4 = 20.
            rs = mrsRun(oClientInfo, "DispoBatch", "<txtDispositionBatch>2604601</txtDispositionBatch><cboOrder>P.ProductNumber</cboOrder>");
            Assert.Equal(new[] { "P-26401", "P-26402" }, gasColumn(rs, "ProductNumber"));
            Assert.Equal(new[] { "H4 Lief A", "H4 Lief B" }, gasColumn(rs, "matchcodesup"));
            Assert.Equal(new[] { "90", "20" }, gasColumn(rs, "wfSum"));
            // The reference row leads to sales order AB-264 with the 4 planned for its position.
            rs = mrsRun(oClientInfo, "DispoReferences", "<txtDispositionBatch>2604601</txtDispositionBatch>");
            Assert.Equal(new[] { "AB-264" }, gasColumn(rs, "OrderNumber"));
            Assert.Equal(new[] { "4" }, gasColumn(rs, "Quantity"));

            // The reorder list: items with a reorder level (of the product or of the division), and
            // those whose stock is below it.
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdProducts SET StockNotification=5 WHERE ProductID=2604011");
            // P-26401 now has a product reorder level of 5 against a stock of 3. P-26402 has only
            // the division level of 2 against a stock of 10.
            const string sRange = "<txtProductFromExt>P-26401</txtProductFromExt><txtProductToExt>P-26402</txtProductToExt>";
            // Show mode 1 lists every item with a level, along with that level.
            rs = mrsRun(oClientInfo, "StockNotifyList", sRange + "<cboShowMode>1</cboShowMode>");
            Assert.Equal(new[] { "P-26401", "P-26402" }, gasColumn(rs, "ProductNumber"));
            Assert.Equal(new[] { "5", "2" }, gasColumn(rs, "hiddenNotify"));
            // Show mode 2 keeps only the items below their level, which is P-26401 alone.
            Assert.Equal(new[] { "P-26401" }, gasColumn(mrsRun(oClientInfo, "StockNotifyList", sRange + "<cboShowMode>2</cboShowMode>"), "ProductNumber"));

            // With the property in place, the first part gets the 'D' description inserted above,
            // and the second part has none. The quantities are 4 and 16.
            rs = mrsRun(oClientInfo, "BasicProductionResults", "<txtResultID>26500001</txtResultID>");
            Assert.Equal(new[] { "P-26b2", "P-26b3" }, gasColumn(rs, "ProductNumber"));
            Assert.Equal(new[] { "4", "16" }, gasColumn(rs, "Quantity"));
            Assert.Equal(new[] { "Eichenplatte", "" }, gasColumn(rs, "DescriptionText"));
        }
        finally { mDelete(oClientInfo); }
    }

    // 129 journals: the goods receipts of the year (with the receipts still without invoice), the
    // invoice book (final: up to the first invoice not yet printed; info: all with their state),
    // the order journal's positions, the states of the financial documents, the documents still in process or completed by
    // hand, the reminders (and the suppliers reminded most) and the price requests.
    [Fact]
    public void PurchaseJournalsListReceiptsInvoicesAndStates()
    {
        var oClientInfo = goSession();
        mCreate(oClientInfo);
        try
        {
            // Booking dates covering the fixture's year, in EUR.
            const string sYear = "<txtBookingDateFrom>01.01.2035</txtBookingDateFrom><txtBookingDateTo>31.12.2035</txtBookingDateTo><cboCurrency>EUR</cboCurrency>";
            // Only the receipts W-26454 and W-26455 of type 2604 appear. Gross values use the
            // decimal comma, for example 40 + 7,6 = 47,6.
            var rs = mrsRun(oClientInfo, "DeliveryJournal", sYear);
            Assert.Equal(new[] { "W-26454", "W-26455" }, gasColumn(rs, "OrderNumber"));
            Assert.Equal(new[] { "40", "20" }, gasColumn(rs, "OrderSum"));
            Assert.Equal(new[] { "47,6", "23,8" }, gasColumn(rs, "OrderSumGross"));
            Assert.Equal(new[] { "W-26454", "W-26455" }, gasColumn(mrsRun(oClientInfo, "DeliveryJournalBill", sYear), "OrderNumber"));

            // The final book stops before R-26457, the first unprinted invoice. R-26456 spans two
            // rows, one per tax key, with its number only on the first.
            rs = mrsRun(oClientInfo, "InvoiceJournalFinal", "<cboYear>2035</cboYear><cboNumberRange>ER264</cboNumberRange>");
            Assert.Equal(new[] { "R-26456", "" }, gasColumn(rs, "OrderNumber"));
            // One row a tax key of the invoice (the keys of one invoice in no fixed order).
            Assert.Equal(new[] { "20", "5" }, System.Linq.Enumerable.OrderBy(gasColumn(rs, "TaxBase"), x => x));
            // OrderBy compares the values as strings, hence "20" before "5" and "0" before "3,8".
            Assert.Equal(new[] { "0", "3,8" }, System.Linq.Enumerable.OrderBy(gasColumn(rs, "TaxValue"), x => x));
            // The info book lists every invoice of the range, with state OK only on R-26456's
            // first row. Gross per row is 20 + 3,8 = 23,8, 5 + 0 = 5, and 11,9 for R-26457.
            rs = mrsRun(oClientInfo, "InvoiceJournalInfo", "<cboYear>2035</cboYear><cboNumberRange>ER264</cboNumberRange>");
            Assert.Equal(new[] { "R-26456", "", "R-26457" }, gasColumn(rs, "OrderNumber"));
            Assert.Equal(new[] { "OK", "", "" }, gasColumn(rs, "State"));
            Assert.Equal(new[] { "11,9", "23,8", "5" }, System.Linq.Enumerable.OrderBy(gasColumn(rs, "SumGross"), x => x));

            const string sDates = "<txtDateFrom>01.01.2035</txtDateFrom><txtDateTo>31.12.2035</txtDateTo>";
            // With order state −1 and accounting state −2, both invoices show and none of the
            // orders or receipts do.
            rs = mrsRun(oClientInfo, "OrderStates", sDates + "<cboOrderState>-1</cboOrderState><cboAccountingState>-2</cboAccountingState>");
            Assert.Equal(new[] { "R-26456", "R-26457" }, gasColumn(rs, "OrderNumber"));
            // Order state 1 keeps only R-26457, whose OrderState was set to 1.
            Assert.Equal(new[] { "R-26457" }, gasColumn(mrsRun(oClientInfo, "OrderStates", sDates + "<cboOrderState>1</cboOrderState><cboAccountingState>-1</cboAccountingState>"), "OrderNumber"));
            // The list holds the three purchase orders and two receipts, including the completed
            // B-26453; the invoices and reminders do not appear.
            rs = mrsRun(oClientInfo, "PuOrdersInterim", sDates + "<cboOrder>OrderNumber</cboOrder>");
            Assert.Equal(new[] { "B-26451", "B-26452", "B-26453", "W-26454", "W-26455" }, gasColumn(rs, "OrderNumber"));
            // Positions of O1, O2 and O3 with turnovers 100, 50, 40 and 30.
            rs = mrsRun(oClientInfo, "OrderJournal", Suppliers + "<cboPrintMode>2</cboPrintMode><cboOrder>1</cboOrder>");
            Assert.Equal(new[] { "2604051", "2604051", "2604052", "2604053" }, gasColumn(rs, "rptGroupOrderID"));
            Assert.Equal(new[] { "100", "30", "40", "50" }, System.Linq.Enumerable.OrderBy(gasColumn(rs, "InternalTurnover"), x => x));
            // Only B-26453 carries the completed mark.
            Assert.Equal(new[] { "B-26453" }, gasColumn(mrsRun(oClientInfo, "PurchaseOrdersCompleted", sDates + "<cboOrder>OrderNumber</cboOrder>"), "OrderNumber"));

            // Supplier 2604001, with two reminders, ranks before 2604002, with one. Its last
            // reminder is the later of its two.
            rs = mrsRun(oClientInfo, "TopRemindedSuppliers", sDates);
            Assert.Equal(new[] { "2604001", "2604002" }, gasColumn(rs, "EntitySuppliers"));
            Assert.Equal(new[] { "01.03.2035", "25.02.2035" }, gasColumn(rs, "LastRemind"));
            // The reminder journal has no sort order of its own.
            Assert.Equal(new[] { "M-26458", "M-26459", "M-26460" }, System.Linq.Enumerable.OrderBy(gasColumn(mrsRun(oClientInfo, "OrderReminderJournal", sDates), "OrderNumber"), x => x));
            // The request for O2 gives B-26452. With positions, it shows O2's single line, P-26401
            // with base quantity 2.
            Assert.Equal(new[] { "B-26452" }, gasColumn(mrsRun(oClientInfo, "PriceRequestsJournal", sDates), "OrderNumber"));
            rs = mrsRun(oClientInfo, "PriceRequestsJournal", sDates + "<chkPositions>-1</chkPositions>");
            Assert.Equal(new[] { "P-26401" }, gasColumn(rs, "ProductNumber"));
            Assert.Equal(new[] { "2" }, gasColumn(rs, "BaseQuantity"));
            // a request for O1 at a page size of one line: its second line is the second page
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdPriceRequestJournal SET OrderID=2604051 WHERE RequestID=2604091");
            var oRpt = goReport(oClientInfo, "PriceRequestsJournal");
            string sInfo = "", sPos = "<DlgParams>" + sDates + "<chkPositions>-1</chkPositions></DlgParams>";
            // A ReportPageSize of 1 in the session cache makes each line its own page, so the
            // count is 2. The value is set again before fetching the body, so that call also runs
            // with one-line pages, and page 2 holds P-26402.
            oClientInfo.oSessionCache.gbSetValue("System", "MainSettings", "ReportPageSize", 1);
            Assert.Equal(2, oRpt.glGetRptPageCount(oClientInfo, sPos, ref sInfo));
            oClientInfo.oSessionCache.gbSetValue("System", "MainSettings", "ReportPageSize", 1);
            Assert.Equal(new[] { "P-26402" }, gasColumn(oRpt.grsGetRptBody(oClientInfo, sPos, 2), "ProductNumber"));
        }
        finally { mDelete(oClientInfo); }
    }

    // 129 external production: the order placed with supplier 26402 by purchase order B-26452,
    // the material still to be provided to it (the line provided in full left out), the material
    // booked out to it by a stock session, and the external orders of a deleted production order.
    [Fact]
    public void ExternalProductionListsItsOrderOpenProvidingsAndDeletedProductionOrders()
    {
        var oClientInfo = goSession();
        mCreate(oClientInfo);
        try
        {
            // EF-264 hangs on O2's position. P-26402 needs 4 with 1 delivered, and P-26401 needs 2
            // with 2 delivered. P-26402's line is tied to position 2604812 of the deleted
            // production order FA-264.
            foreach (string s in new[] {
                "tdExternalProductionOrders (OrderID, PurchaseOrderID, PurchaseOrderPosID, OrderNumber, OrderDesc, OrderDate, DivisionNr) VALUES " +
                    "(2604801, 2604052, 2604203, 'EF-264', 'Verzinken', '2035-01-12', 1)",
                "tdExternalProductionOrderPos (OrderPosID, OrderID, ProductID, Unit, Quantity, DeliveryQuantity, IsExternalProviding, ShowProviding, PPSOrderPosID) VALUES " +
                    "(2604802, 2604801, 2604012, 'Stk', 4, 1, -1, -1, 2604812), (2604803, 2604801, 2604011, 'Stk', 2, 2, -1, -1, 0)",
                "tdPPSOrderDeleteJournal (PPSOrderID, PPSOrderNumber, MainPPSOrderID) VALUES (2604811, 'FA-264', 0)",
                "tdPPSOrderDeleteJournalPos (PPSOrderID, PPSOrderPosID) VALUES (2604811, 2604812)",
                // The stock session that booked 1 of the provided material out to the supplier.
                "tdStockSessions (SessionID, SessionDesc) VALUES (2604821, 'Beistellung 264')",
                "tdExternalProductionOrderSessions (OrderID, StockSessionID) VALUES (2604801, 2604821)",
                "tdStockSessionPos (PosID, SessionID, ProductID, Quantity, Unit, ReferenceEntity, ReferenceInfo) VALUES (2604822, 2604821, 2604012, 1, 'Stk', 'ExternalProductionOrderPos', 2604802)",
                "tdStockJournalMain (JournalMainID, PosID, ProductID, QuantityRemoved, Unit) VALUES (2604831, 2604822, 2604012, 1, 'Stk')",
                "tdStockJournalWarehouse (JournalWarehouseID, JournalMainID, QuantityRemoved, Unit) VALUES (2604832, 2604831, 1, 'Stk')" })
                DataMethods2.glDBExecute(oClientInfo, "INSERT INTO " + s);
            // One row, carrying O2's ordered product P-26401.
            var rs = mrsRun(oClientInfo, "ExternalProductionOrders", Suppliers + "<cboOrder>ep.OrderNumber</cboOrder>");
            Assert.Equal(new[] { "2604801" }, gasColumn(rs, "EntityExternalProductionOrders"));
            Assert.Equal(new[] { "2604052" }, gasColumn(rs, "EntityPurchaseOrders"));
            Assert.Equal(new[] { "P-26401" }, gasColumn(rs, "ProductNumber"));
            Assert.Equal(new[] { "Lagerbuchung" }, gasColumn(rs, "State"));  // ordered, and material booked out
            // Only P-26402 is still open. Its column 6, read by index, holds 4 − 1 = 3 still to
            // provide.
            rs = mrsRun(oClientInfo, "ExternalProductionOpenProvidings", "<cboOrder>ep.OrderNumber</cboOrder><txtOrderID>2604801</txtOrderID>");
            Assert.Equal(new[] { "P-26402" }, gasColumn(rs, "ProductNumber"));
            Assert.Equal(new[] { "1" }, gasColumn(rs, "DeliveryQuantity"));
            rs.MoveFirst();
            Assert.Equal("3", rs[6].sValue);
            // The 1 booked out by the stock session stands against the 4 needed.
            rs = mrsRun(oClientInfo, "ExternalProductionProducts", "<cboOrder>tdProducts.ProductNumber</cboOrder><txtOrderID>2604801</txtOrderID>");
            Assert.Equal(new[] { "P-26402" }, gasColumn(rs, "ProductNumber"));
            Assert.Equal(new[] { "1" }, gasColumn(rs, "Quantity"));
            Assert.Equal(new[] { "4" }, gasColumn(rs, "QuantityNeeded"));
            // The collective list of the stock sessions marked in the session list.
            ClientValues.gbClearClientValueList(oClientInfo, "PurchaseOrderStock");
            // The list is cleared before and after the run, so marks from elsewhere stay out and
            // none are left behind.
            ClientValues.gsAddClientValueListItem(oClientInfo, "PurchaseOrderStock", "2604821");
            rs = mrsRun(oClientInfo, "ExternalProductionPurchaseOrderStock", "<cboOrder>tdProducts.ProductNumber</cboOrder><chkGroupSessionID>-1</chkGroupSessionID>");
            ClientValues.gbClearClientValueList(oClientInfo, "PurchaseOrderStock");
            Assert.Equal(new[] { "P-26402" }, gasColumn(rs, "ProductNumber"));
            Assert.Equal(new[] { "2604821" }, gasColumn(rs, "rptGroupStockSessionID"));
            // The group title is the entity token followed by the session's description.
            Assert.Equal("$EntityStockSessions$Beistellung 264", goReport(oClientInfo, "ExternalProductionPurchaseOrderStock").gsGetRptInfoString(oClientInfo,
                "<DlgParams><RptGroupValue>2604821</RptGroupValue></DlgParams>", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle));
            // The external order is found through its position's PPSOrderPosID, which matches the
            // deleted order's journal position.
            rs = mrsRun(oClientInfo, "ExternalProductOrdersForDeletedPO", "<cboOrder>ep.OrderNumber</cboOrder><txtPPSOrderID>2604811</txtPPSOrderID>");
            Assert.Equal(new[] { "2604801" }, gasColumn(rs, "EntityExternalProductionOrders"));
        }
        finally { mDelete(oClientInfo); }
    }

    // 128 purchase history of a product (db/schema.sql's 2019 history): the orders it was bought
    // in with quantity and price; asked for offers only, it has none.
    [Fact]
    public void PurchaseHistoryListsTheOrdersOfAProduct()
    {
        var oClientInfo = goSession();
        // Order type 2 returns schema order B-26051 from supplier 26001, with 1 bought at 50.
        var rs = mrsRun(oClientInfo, "PurchaseProducts", "<txtProduct>2600012</txtProduct><cboOrderType>2</cboOrderType><cboOrder>PurchaseDate</cboOrder>");
        Assert.Equal(new[] { "B-26051" }, gasColumn(rs, "OrderNumber"));
        Assert.Equal(new[] { "26001" }, gasColumn(rs, "SupplierNumber"));
        Assert.Equal(new[] { "1" }, gasColumn(rs, "Quantity"));
        Assert.Equal(new[] { "50" }, gasColumn(rs, "Price"));
        string sInfo = "";
        // Order type 1 returns nothing for this product, so the report has no pages.
        Assert.Equal(0, goReport(oClientInfo, "PurchaseProducts").glGetRptPageCount(oClientInfo,
            "<DlgParams><txtProduct>2600012</txtProduct><cboOrderType>1</cboOrderType></DlgParams>", ref sInfo));
    }

    // 127 charge trace of the production by bill of materials: the charge of the produced item
    // and the charge of the part it took (a part without a charge is not listed); 128 the goods
    // receipt the part's charge came in with.
    [Fact]
    public void ChargesAreTracedToThePartsChargeAndItsGoodsReceipt()
    {
        var oClientInfo = goSession();
        mCreate(oClientInfo);
        try
        {
            // The basic production of P-26402 has a result of 5 in variant 2604921 and consumed
            // part P-26401, 10 in variant 2604922. Each variant's dimension combination points at
            // value 2604941 or 2604942, the IDs of charges CH-M1 and CH-R1.
            foreach (string s in new[] {
                "tdBasicProductionOrders (OrderID, BPOrderNumber, ProductID, Unit, Quantity, DeliveryDate, DivisionNr) VALUES (2604901, 'BP-264', 2604012, 'Stk', 5, '2035-03-01', 1)",
                "tdBasicProductionResults (ResultID, OrderID, ProductionDate, Quantity, Unit) VALUES (2604901, 2604901, '2035-02-15', 5, 'Stk')",
                "tdBasicProductionResultVariants (ResultID, VariantID, Quantity) VALUES (2604901, 2604921, 5)",
                "tdBasicProductionResultPos (OrderPosID, ResultID, ProductID, Quantity, Unit) VALUES (2604951, 2604901, 2604011, 10, 'Stk')",
                "tdBasicProductionResultPosVariants (OrderPosID, VariantID, Quantity) VALUES (2604951, 2604922, 10)",
                "tdProductVariants (VariantID, ProductID, VariantDesc) VALUES (2604921, 2604012, 'CH-M1'), (2604922, 2604011, 'CH-R1')",
                "tdDimensionCombinations (VariantID, DimensionID, DimensionValueID) VALUES (2604921, 2604931, 2604941), (2604922, 2604931, 2604942)",
                "tdCharges (ChargeID, ChargeNumber, ProductID, DimensionID) VALUES (2604941, 'CH-M1', 2604012, 2604931), (2604942, 'CH-R1', 2604011, 2604931)" })
                DataMethods2.glDBExecute(oClientInfo, "INSERT INTO " + s);
            // One row: produced item P-26402 with charge CH-M1 and quantity 5. The part's columns
            // are reached by the alias EntityProducts_$_2 and by indexes 11 and 13 for its charge
            // and quantity.
            var rs = mrsRun(oClientInfo, "BasicProductionCharges", "<txtMainProductID>2604012</txtMainProductID>");
            Assert.Equal(1, rs.RecordCount);
            rs.MoveFirst();
            Assert.Equal("P-26402", rs["ProductNumber"].sValue);
            Assert.Equal("CH-M1", rs["ChargeNumber"].sValue);
            Assert.Equal("5", rs["Quantity"].sValue);
            Assert.Equal("2604011", rs["EntityProducts_$_2"].sValue);
            Assert.Equal("CH-R1", rs[11].sValue);
            Assert.Equal("10", rs[13].sValue);
            // 128: the part's charge came in with goods receipt W-26454 from supplier 26401.
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdPurchaseOrderPos SET StockPosID=2604971 WHERE OrderPosID=2604204");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdStockJournalMain (JournalMainID, PosID, ProductID, QuantityAdded) VALUES (2604961, 2604971, 2604011, 4)");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdStockJournalWarehouse (JournalWarehouseID, JournalMainID, QuantityAdded, VariantID) VALUES (2604962, 2604961, 4, 2604922)");
            // Column 10, read by index, holds the 4 received.
            rs = mrsRun(oClientInfo, "PurchaseCharges", "<txtCharge>CH-R1</txtCharge><cboOrderType>0</cboOrderType><cboOrder>so.BookingDate</cboOrder>");
            Assert.Equal(new[] { "W-26454" }, gasColumn(rs, "OrderNumber"));
            Assert.Equal(new[] { "26401" }, gasColumn(rs, "SupplierNumber"));
            Assert.Equal(new[] { "CH-R1" }, gasColumn(rs, "ChargeNumber"));
            rs.MoveFirst();
            Assert.Equal("4", rs[10].sValue);

            string sInfo = "";
            // With the part's variant removed, the part has no charge. The only row needed one, so
            // the report has no pages.
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdBasicProductionResultPosVariants WHERE OrderPosID=2604951");
            Assert.Equal(0, goReport(oClientInfo, "BasicProductionCharges").glGetRptPageCount(oClientInfo, "<DlgParams><txtMainProductID>2604012</txtMainProductID></DlgParams>", ref sInfo));
        }
        finally { mDelete(oClientInfo); }
    }
}
