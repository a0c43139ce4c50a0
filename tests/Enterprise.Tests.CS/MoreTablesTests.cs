/*
 * Each test seeds its own rows through Exec, using record IDs from 4299001 up on top of the
 * customers and products that SalesDocumentChainTests.gSetUpData provides. It then runs the
 * business code either directly or through the shared web app fixture, which answers
 * ServerProcess.aspx and ReportPrint.aspx requests, and asserts on the rows it reads back. A
 * test's cleanup array runs before the test to clear what an aborted earlier run left behind, and
 * again in finally. Properties and flags the test switches on are reset there too. The two static
 * helpers read an order's positions in PosIndex order and save a one-position shipped order.
 */
using static TestSession;
using System;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

// More tables: 142's price change of marked contract positions (server process
// SalesContractsPriceChange) with its report; 144's order versions, the shipment position priced by
// the postal-code zones of its condition before the country's prices, and the representatives'
// commissions of a position; 069's quantity formula of a sales position in a SmartReport
// (ReportPrint.aspx); 143's listings numbered at the login's workplace start; 117's bill refresh by
// the PPS property. On the customers and products (SalesDocumentChainTests), records from
// 4299001 up.
public class MoreTablesTests : IClassFixture<AspSystemTests.WebApp>
{
    /// <summary>
    /// The fixture's sRequest returns the response body as a string, which the tests compare with
    /// the server process reply, such as "OK;3", or search as report HTML.
    /// </summary>
    readonly AspSystemTests.WebApp moApp;

    /// <summary>
    /// Through IClassFixture, xUnit builds the web app once for this class and passes the same
    /// instance to every test instance.
    /// </summary>
    public MoreTablesTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    /// <summary>
    /// The statements run in the given order, which the cleanup arrays rely on: dependent rows such
    /// as zone prices and postal codes come before the rows they name. The return value of each
    /// statement is discarded.
    /// </summary>
    static void Exec(ClientInfo oClientInfo, params string[] asSQL)
    {
        foreach (string sSQL in asSQL) DataMethods2.glDBExecute(oClientInfo, sSQL);
    }

    /// <summary>
    /// Returns the OrderPosIDs of an order sorted by PosIndex, so index 0 is the order's first
    /// position; an order without positions gives an empty array.
    /// </summary>
    static int[] galPositions(ClientInfo oClientInfo, int lOrderID)
    {
        var frs = DataMethods.gfrsGetFastRecordset(oClientInfo, "OrderPosID", "tdSalesOrderPos", "OrderID=" + lOrderID, "", "PosIndex");
        var alIDs = new System.Collections.Generic.List<int>();
        // frs[0] is the single selected column, OrderPosID.
        for (; !frs.EOF; frs.MoveNext()) alIDs.Add(frs[0].lValue);
        return alIDs.ToArray();
    }

    // Marked positions get their new price or name and a report row each with old and new value;
    // a marker that changes nothing stays and is not counted.
    [Fact]
    public void PriceChangeSavesTheMarkedContractPositionsAndReportsEachChange()
    {
        var oClientInfo = goSession();
        SalesDocumentChainTests.gSetUpData(oClientInfo);
        // lOrder1 must have at least two positions, since both alPos1[0] and alPos1[1] are marked
        // below; lOrder2 needs only one.
        int lOrder1 = SalesDocumentChainTests.glSaveOrder(oClientInfo, 2, 2800001, 2, 5);
        int lOrder2 = SalesDocumentChainTests.glSaveOrder(oClientInfo, 2, 2800001, 1);
        int[] alPos1 = galPositions(oClientInfo, lOrder1), alPos2 = galPositions(oClientInfo, lOrder2);
        // The same statements clear leftovers before the test and run again in finally; the report
        // positions are removed by the two order IDs, because their report IDs are only known
        // after the process has run.
        string[] asCleanUp = { "DELETE FROM tsTempGeneral WHERE TempType='ContractPriceChange'", "DELETE FROM tdSalesOrderContracts WHERE ContractID IN (4299001, 4299002)",
            "DELETE FROM tdSalesOrderContractsChangeReportPos WHERE OrderID IN (" + lOrder1 + "," + lOrder2 + ")" };
        Exec(oClientInfo, asCleanUp);
        // Each contract ties one of the orders to the customer. In every marker row, MainID is the
        // position, Value1 the new price and Desc1 the new name, while NULL leaves that value
        // unchanged. The second marker therefore changes nothing.
        Exec(oClientInfo, "INSERT INTO tdSalesOrderContracts (ContractID, ContractNumber, CustomerID, OrderID, StartDate) VALUES " +
            $"(4299001, 'V-4299001', 2800001, {lOrder1}, '2026-01-01'), (4299002, 'V-4299002', 2800001, {lOrder2}, '2026-01-01')",
            "INSERT INTO tsTempGeneral (UserInitials, TempType, MainID, Value1, Value2, Desc1) VALUES " +
            $"('ADM', 'ContractPriceChange', {alPos1[0]}, 90, NULL, NULL), ('ADM', 'ContractPriceChange', {alPos1[1]}, NULL, NULL, NULL), " +
            $"('ADM', 'ContractPriceChange', {alPos2[0]}, NULL, NULL, 'Ware 19 neu')");
        try
        {
            // The reply counts all three marker rows as processed items, whereas the message read
            // at the end counts only the two positions that actually changed.
            Assert.Equal("OK;3", moApp.sRequest("ServerProcess.aspx?ClientID=" + ClientID + "&Process=SalesContractsPriceChange&Params="));
            Assert.Equal(90m, DataMethods.gcGetDBValue(oClientInfo, "Price", "tdSalesOrderPos", "OrderPosID=" + alPos1[0]));
            Assert.Equal("Ware 19 neu", DataMethods.gsGetDBValue(oClientInfo, "Name1", "tdSalesOrderPos", "OrderPosID=" + alPos2[0]));

            // Both changes share one report: its ID is taken from the first position's report row,
            // and the second position's old name and the count of 2 are checked under that same
            // ID.
            int lReportID = DataMethods.glGetDBValue(oClientInfo, "ReportID", "tdSalesOrderContractsChangeReportPos", "OrderPosID=" + alPos1[0]);
            Assert.Equal("ADM", DataMethods.gsGetDBValue(oClientInfo, "UserName", "tdSalesOrderContractsChangeReport", "ReportID=" + lReportID));
            // The old price of 100 is recorded beside the new 90 that the marker supplied.
            Assert.Equal(100m, DataMethods.gcGetDBValue(oClientInfo, "PriceOld", "tdSalesOrderContractsChangeReportPos", "OrderPosID=" + alPos1[0]));
            Assert.Equal(4299001, DataMethods.glGetDBValue(oClientInfo, "ContractID", "tdSalesOrderContractsChangeReportPos", "OrderPosID=" + alPos1[0]));
            Assert.Equal("Ware 19", DataMethods.gsGetDBValue(oClientInfo, "Name1Old", "tdSalesOrderContractsChangeReportPos", "ReportID=" + lReportID + " AND OrderPosID=" + alPos2[0]));
            Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdSalesOrderContractsChangeReportPos", "ReportID=" + lReportID));

            // The marker with neither price nor name stays in tsTempGeneral, its position keeps
            // its price of 20, and the message starts with the change count 2.
            Assert.True(DataMethods.gbDBExists(oClientInfo, "MainID", "tsTempGeneral", "TempType='ContractPriceChange' AND MainID=" + alPos1[1]));
            Assert.Equal(20m, DataMethods.gcGetDBValue(oClientInfo, "Price", "tdSalesOrderPos", "OrderPosID=" + alPos1[1]));
            Assert.StartsWith("2 ", ClientValues.gsGetClientValue(oClientInfo, "SalesContractsPriceChangeMsg"));
        }
        finally { Exec(oClientInfo, asCleanUp); }
    }

    // An order type that saves versions keeps each final save numbered with the order's XML, which
    // loads back as that version; other types keep none.
    [Fact]
    public void FinalSavesKeepNumberedVersionsOnlyForOrderTypesThatSaveThem()
    {
        var oClientInfo = goSession();
        SalesDocumentChainTests.gSetUpData(oClientInfo);
        // Here -1 switches versioning on for order type 2; finally sets it back to 0.
        Exec(oClientInfo, "UPDATE tdSalesOrderTypes SET SaveVersions=-1 WHERE OrderType=2");
        try
        {
            // This first save stores version 1 with quantity 3. The reload, the quantity of 4 on
            // each position, the recalculation and the final save then produce version 2.
            int lOrderID = SalesDocumentChainTests.glSaveOrder(oClientInfo, 2, 2800001, 3);
            var oOrder = new SalesOrder();
            Assert.True(oOrder.gbLoad(oClientInfo, lOrderID, false));
            foreach (SalesOrderPos oPos in oOrder.Positions) oPos.oMember.set_Prop("Quantity", 4m);
            Assert.True(SalesOrderMethods.gbRecalcOrder(oClientInfo, oOrder));
            // The final save returns the same ID, so it updates the order instead of creating a
            // new one.
            Assert.Equal(lOrderID, SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, true));

            // A maximum of 2 means one version per final save: the one inside glSaveOrder and the
            // re-save above.
            Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "MAX(VersionNumber)", "tdSalesOrderVersions", "OrderID=" + lOrderID));
            int lFirst = DataMethods.glGetDBValue(oClientInfo, "VersionID", "tdSalesOrderVersions", "OrderID=" + lOrderID + " AND VersionNumber=1");
            var oVersion = new SalesOrder();
            // Version 1 loads with quantity 3, not the current 4, which shows the version holds
            // the order as it was saved then.
            Assert.True(oVersion.gbLoadVersion(oClientInfo, lOrderID, lFirst, false));
            foreach (SalesOrderPos oPos in oVersion.Positions) Assert.Equal(3m, oPos.oMember["Quantity", 0m]);

            // Type 1 has no SaveVersions flag set, so its final save leaves no version rows.
            int lQuoteID = SalesDocumentChainTests.glSaveOrder(oClientInfo, 1, 2800001, 3);
            Assert.False(DataMethods.gbDBExists(oClientInfo, "VersionID", "tdSalesOrderVersions", "OrderID=" + lQuoteID));
        }
        finally { Exec(oClientInfo, "UPDATE tdSalesOrderTypes SET SaveVersions=0 WHERE OrderType=2"); }
    }

    /// <summary>
    /// Builds an order of type 2 for customer 2800001 with the given shipment condition and postal
    /// code, country DE, and one unit of product 2800011. It then recalculates and saves the order
    /// as final, which is where the shipment position gets added. The error text is passed as the
    /// assertion message so a failure shows its cause.
    /// </summary>
    static int glSaveShippedOrder(ClientInfo oClientInfo, string sCondition, string sPostalCode)
    {
        SalesOrder oOrder = SalesOrderMethods2.goCreateSalesOrder(oClientInfo, 2, "", 2800001);
        oOrder.oMember.set_Prop("DeliveryDate", DateTime.Today);
        oOrder.oMember.set_Prop("ShipmentCondition", sCondition);
        oOrder.oMember.set_Prop("Country", "DE");
        oOrder.oMember.set_Prop("PostalCode", sPostalCode);
        var oPos = new SalesOrderPos();
        Assert.True(oPos.gbNew(oClientInfo, dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct));
        Assert.True(SalesOrderPosMethods.gbSetProduct(oClientInfo, oOrder, oPos, 2800011, true), oClientInfo.oErrors.sErrText());
        oPos.oMember.set_Prop("Quantity", 1m);
        oOrder.Positions.bAdd(oPos, -1);
        Assert.True(SalesOrderMethods.gbRecalcOrder(oClientInfo, oOrder));
        int lOrderID = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, true);
        Assert.True(lOrderID > 0, oClientInfo.oErrors.sErrText() + oOrder.oMember.get_sProp("Message", ""));
        return lOrderID;
    }

    // With Sales_AutoAddShipmentPos a final save adds the condition's shipment position: priced by the
    // zone of the postal code, by the country where the zone has no price, none where the condition
    // has no shipment product; a further save replaces the flagged position instead of adding one.
    [Fact]
    public void ShipmentPositionTakesTheZonePriceOfThePostalCodeElseTheCountrys()
    {
        var oClientInfo = goSession();
        SalesDocumentChainTests.gSetUpData(oClientInfo);
        // The deletes run from dependent to parent: zone prices and postal codes, then zones, then
        // country prices and countries, and the conditions last.
        string[] asCleanUp = { "DELETE FROM tdShipmentCountryZonePrices WHERE ZoneID BETWEEN 4299001 AND 4299002",
            "DELETE FROM tdShipmentCountryZonePostalCodes WHERE ZoneID BETWEEN 4299001 AND 4299002", "DELETE FROM tdShipmentCountryZones WHERE ZoneID BETWEEN 4299001 AND 4299002",
            "DELETE FROM tdShipmentCountryPrices WHERE ShipmentCondName='ZONE42'", "DELETE FROM tdShipmentCountries WHERE ShipmentCondName='ZONE42'",
            "DELETE FROM tdShipmentConditions WHERE ShipmentCondName IN ('ZONE42', 'OHNE42')" };
        Exec(oClientInfo, asCleanUp);
        // ZONE42 ships with product 2800012, while OHNE42 has product 0. Zone 4299001 covers
        // 80000–80999 at 4.9, and zone 4299002 covers 10000–10999 but has no price row. DE's
        // country price for ZONE42 is 9.9.
        Exec(oClientInfo, "INSERT INTO tdShipmentConditions (ShipmentCondName, ShipmentCondProductID) VALUES ('ZONE42', 2800012), ('OHNE42', 0)",
            "INSERT INTO tdShipmentCountryZones (ZoneID, ShipmentCondName, CountryID) VALUES (4299001, 'ZONE42', 'DE'), (4299002, 'ZONE42', 'DE')",
            "INSERT INTO tdShipmentCountryZonePostalCodes (ZoneID, PostalCodeFrom, PostalCodeTo) VALUES (4299001, '80000', '80999'), (4299002, '10000', '10999')",
            "INSERT INTO tdShipmentCountryZonePrices (ZoneID, Quantity, Price, PurchaseAmount) VALUES (4299001, 0, 4.9, 3)",
            "INSERT INTO tdShipmentCountries (ShipmentCondName, CountryID) VALUES ('ZONE42', 'DE')",
            "INSERT INTO tdShipmentCountryPrices (ShipmentCondName, CountryID, Quantity, Price, PurchaseAmount) VALUES ('ZONE42', 'DE', 0, 9.9, 6)");
        // The property is switched on only for this test; finally sets it back to 0.
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "Sales_AutoAddShipmentPos", 1);
        try
        {
            // Joins the prices of all shipment-product positions with ';'. Two positions would
            // read "4.9000;4.9000" and none reads "", so one string checks both the count and the
            // price.
            string sShipment(int lOrderID) => DataMethods.gsGetDBValue(oClientInfo, "STRING_AGG(CAST(Price AS varchar), ';')", "tdSalesOrderPos",
                "ProductID=2800012 AND OrderID=" + lOrderID);
            // 80331 falls inside 80000–80999, zone 4299001, which has its own price of 4.9.
            int lZone = glSaveShippedOrder(oClientInfo, "ZONE42", "80331");
            Assert.Equal("4.9000", sShipment(lZone));
            // 10115 lies in zone 4299002, which has no price, so the country price of 9.9 applies.
            Assert.Equal("9.9000", sShipment(glSaveShippedOrder(oClientInfo, "ZONE42", "10115")));
            // OHNE42 has shipment product 0, so no position for 2800012 is added.
            Assert.Equal("", sShipment(glSaveShippedOrder(oClientInfo, "OHNE42", "80331")));

            var oOrder = new SalesOrder();
            Assert.True(oOrder.gbLoad(oClientInfo, lZone, false));
            // Re-saving the loaded order still yields a single 4.9 position, so the flagged
            // position was replaced rather than a second one added.
            Assert.Equal(lZone, SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, true));
            Assert.Equal("4.9000", sShipment(lZone));
        }
        finally
        {
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "Sales_AutoAddShipmentPos", 0);
            Exec(oClientInfo, asCleanUp);
        }
    }

    // The commission assignment of a position (144, behind licence edition WWS32 at the product's
    // entry, so called directly) gives it the representatives of its customer (for its product group,
    // or '*'): their group's scale rate for the position's discount, else the group's rate for the
    // product and customer group, else the group's own rate.
    [Fact]
    public void PositionsGetTheCustomersRepresentativesWithTheirGroupsRates()
    {
        var oClientInfo = goSession();
        SalesDocumentChainTests.gSetUpData(oClientInfo);
        // Besides deleting the seeded rows, the cleanup sets the GetsCommission flags back to 0,
        // which the setup switches on.
        string[] asCleanUp = { "DELETE FROM tdCustomerRepresentatives WHERE CustomerID=2800002", "DELETE FROM tdCommissionGroupRates WHERE CommissionGroup='SCALE42'",
            "DELETE FROM tdCommissionProducts WHERE CommissionGroup='PROD42'", "DELETE FROM tdCommissionGroups WHERE CommissionGroupName IN ('SCALE42', 'PROD42')",
            "DELETE FROM tdRepresentatives WHERE RepresentativeID BETWEEN 4299001 AND 4299002",
            "UPDATE tdCustomers SET GetsCommission=0 WHERE CustomerID=2800002", "UPDATE tdProducts SET GetsCommission=0 WHERE ProductID IN (2800011, 2800012)" };
        Exec(oClientInfo, asCleanUp);
        // SCALE42 has its own rate 1 and scale rates of 5 from discount 0 and 3 from discount 10.
        // PROD42 has its own rate 2 and a rate of 7 for product 2800012 with any customer group.
        // Representative 4299001 serves product group '*' and 4299002 serves 'Waren'. The customer
        // and both products are flagged -1 for commission.
        Exec(oClientInfo, "INSERT INTO tdCommissionGroups (CommissionGroupName, CommissionRate) VALUES ('SCALE42', 1), ('PROD42', 2)",
            "INSERT INTO tdRepresentatives (RepresentativeID, CommissionGroup) VALUES (4299001, 'SCALE42'), (4299002, 'PROD42')",
            "INSERT INTO tdCustomerRepresentatives (CustomerID, ProductGroup, RepresentativeID) VALUES (2800002, '*', 4299001), (2800002, 'Waren', 4299002)",
            "INSERT INTO tdCommissionGroupRates (RateID, CommissionGroup, Discount, CommissionRate) VALUES (4299001, 'SCALE42', 0, 5), (4299002, 'SCALE42', 10, 3)",
            "INSERT INTO tdCommissionProducts (CommissionGroup, ProductID, CustomerGroup, CommissionRate) VALUES ('PROD42', 2800012, '*', 7)",
            "UPDATE tdCustomers SET GetsCommission=-1 WHERE CustomerID=2800002", "UPDATE tdProducts SET GetsCommission=-1 WHERE ProductID IN (2800011, 2800012)");
        try
        {
            SalesOrder oOrder = SalesOrderMethods2.goCreateSalesOrder(oClientInfo, 2, "", 2800002);
            oOrder.oMember.set_Prop("DeliveryDate", DateTime.Today);
            foreach (int lProductID in new[] { 2800011, 2800012 })
            {
                var oPos = new SalesOrderPos();
                Assert.True(oPos.gbNew(oClientInfo, dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct));
                Assert.True(SalesOrderPosMethods.gbSetProduct(oClientInfo, oOrder, oPos, lProductID, true), oClientInfo.oErrors.sErrText());
                oPos.oMember.set_Prop("Quantity", 1m);
                oOrder.Positions.bAdd(oPos, -1);
                // Runs for each position right after it is added to the order and before the
                // recalculation and save.
                Assert.True(SalesOrderPosMethods.gbSetCommissions(oClientInfo, oOrder, oPos));
            }
            Assert.True(SalesOrderMethods.gbRecalcOrder(oClientInfo, oOrder));
            int lOrderID = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, true);
            Assert.True(lOrderID > 0, oClientInfo.oErrors.sErrText() + oOrder.oMember.get_sProp("Message", ""));
            // One "representative:rate" pair per commission row of the product's position, ordered
            // by representative; || is string concatenation in the database's SQL.
            string sRates(int lProductID) => DataMethods.gsGetDBValue(oClientInfo, "STRING_AGG(CAST(c.Representative AS varchar) || ':' || CAST(c.GroupRate AS varchar), ';' ORDER BY c.Representative)",
                "tdSalesOrderPosCommissions c INNER JOIN tdSalesOrderPos p ON c.OrderPosID=p.OrderPosID", "p.OrderID=" + lOrderID + " AND p.ProductID=" + lProductID);
            // 2800011 has the customer's 10 % discount: the scale's rate from 10 %; 2800012 none: from 0 %.
            Assert.Equal("4299001:3.0000;4299002:2.0000", sRates(2800011));
            // For 2800012, representative 4299002 gets 7 from PROD42's product rate. For 2800011,
            // which has no product rate, it fell back to the group's own rate of 2.
            Assert.Equal("4299001:5.0000;4299002:7.0000", sRates(2800012));
        }
        finally { Exec(oClientInfo, asCleanUp); }
    }

    // A position's quantity formula (its product's, kept with the position) prints with the values
    // entered for it and the unit conversion; a position without one prints none.
    [Fact]
    public void SmartReportPrintsThePositionsQuantityFormulaWithItsValues()
    {
        var oClientInfo = goSession();
        SalesDocumentChainTests.gSetUpData(oClientInfo);
        string[] asCleanUp = { "DELETE FROM tdSmartReportFieldProperties WHERE FieldID=4299001", "DELETE FROM tdSmartReportFields WHERE FieldID=4299001",
            "DELETE FROM tdSmartReportSections WHERE ReportID=4299001", "DELETE FROM tdSmartReports WHERE ReportID=4299001",
            "DELETE FROM tdQuantityFormulas WHERE FormulaID=4299001", "UPDATE tdProducts SET QuantityFormula=NULL WHERE ProductID=2800012" };
        Exec(oClientInfo, asCleanUp);
        // The formula has two bracketed value slots and the $UnitConversion$ placeholder, and only
        // product 2800012 carries it. The report's position section reads SalesOrderPos and holds,
        // in its child section, one field bound to cf_quantityformula. The SalesOrder section is
        // marked as the main data source.
        Exec(oClientInfo, "INSERT INTO tdQuantityFormulas (FormulaID, FormulaText) VALUES (4299001, '[Länge] x [Breite] m, Faktor $UnitConversion$')",
            "UPDATE tdProducts SET QuantityFormula='4299001' WHERE ProductID=2800012",
            "INSERT INTO tdSmartReports (ReportID, ReportDesc, ReportWidth, ReportHeight, ReportName) VALUES (4299001, 'Formel 42', 210, 297, 'Formula42')",
            "INSERT INTO tdSmartReportSections (SectionID, ReportID, SectionDesc, SectionHeight, PosIndex, SectionType, ParentSectionID, DataSource, IsMainDataSource, GUID) VALUES " +
            "(4299001, 4299001, 'Positionen', 0, 1, 5, 0, '4;SalesOrderPos', 0, 'sr-4299001'), (4299002, 4299001, 'Zeile', 6, 1, 7, 4299001, NULL, 0, 'sr-4299002'), " +
            "(4299003, 4299001, 'Auftrag', 0, 2, 5, 0, '4;SalesOrder', -1, 'sr-4299003')",
            "INSERT INTO tdSmartReportFields (FieldID, SectionID, FieldType, FieldTop, FieldLeft, FieldWidth, FieldHeight, FieldDesc) VALUES (4299001, 4299002, 2, 0, 0, 150, 6, 'Formel')",
            "INSERT INTO tdSmartReportFieldProperties (FieldID, PropertyName, PropertyValue) VALUES (4299001, 'DataField', 'cf_quantityformula')");
        try
        {
            int lOrderID = SalesDocumentChainTests.glSaveOrder(oClientInfo, 2, 2800001, 1, 6);
            // The values '2;3' fill the slots in order, [Länge]=2 and [Breite]=3, giving "2(Länge)
            // x 3(Breite) m, Faktor 1" with a unit conversion of 1.
            Exec(oClientInfo, "UPDATE tdSalesOrderPos SET QuantityFormulaValues='2;3' WHERE ProductID=2800012 AND OrderID=" + lOrderID);
            // Each data source section reads its dialog parameters from a client value keyed by
            // its section ID; both get the order ID, and finally empties them.
            foreach (string sSection in new[] { "4299001", "4299003" })
                ClientValues.gbSetClientValue(oClientInfo, "SmartReportDataParams_" + sSection, "<DlgParams><txtOrderID>" + lOrderID + "</txtOrderID></DlgParams>");
            string sHtml = moApp.sRequest("system/reports/Main/ReportPrint.aspx?ClientID=" + ClientID + "&SmartReportID=4299001");
            Assert.Contains("2(Länge) x 3(Breite) m, Faktor 1", System.Net.WebUtility.HtmlDecode(sHtml));
            // "Faktor" appears exactly once, so only the 2800012 position prints a formula and the
            // other position prints nothing.
            Assert.Single(System.Text.RegularExpressions.Regex.Matches(System.Net.WebUtility.HtmlDecode(sHtml), "Faktor"));
        }
        finally
        {
            foreach (string sSection in new[] { "4299001", "4299003" }) ClientValues.gbSetClientValue(oClientInfo, "SmartReportDataParams_" + sSection, "");
            Exec(oClientInfo, asCleanUp);
        }
    }

    // The workplace start of a login numbers every eBay listing still without an ID (several may
    // wait, each keyed by its item), once: a listing with an ID keeps it.
    [Fact]
    public void LoginNumbersEachUnnumberedEbayListingOnce()
    {
        var oAdmin = goSession();
        // The current value, "0" when no row exists, is kept so that finally can write it back
        // after the cleanup has deleted the property.
        string sUpdated = DataMethods.gsGetDBValue(oAdmin, "PropertyValue", "tdGeneralProperties", "PropertyName='UpdateEbayAuction' AND DivisionNr=0", "0");
        string[] asCleanUp = { "DELETE FROM tdebayAuctions WHERE ItemID LIKE '42-ITEM%'", "DELETE FROM tdGeneralProperties WHERE PropertyName='UpdateEbayAuction'" };
        Exec(oAdmin, asCleanUp);
        // The WorkplaceStart lock and any leftover test user live in the global data source and
        // are cleared before the login.
        DataMethods2.glDBExecute(oAdmin, "DELETE FROM tsClientSysLocks WHERE LockName='WorkplaceStart'", PublicEnums.wfEnumDataSources.wfDataSourceGlobal);
        DataMethods2.glDBExecute(oAdmin, "DELETE FROM tsUsers WHERE UserInitials='U42'", PublicEnums.wfEnumDataSources.wfDataSourceGlobal);
        // Two listings have EbayAuctionID 0, meaning no ID yet, while the third already has
        // 4299001.
        Exec(oAdmin, "INSERT INTO tdebayAuctions (EbayAuctionID, ItemID, ProductID) VALUES (0, '42-ITEM-1', 9471), (0, '42-ITEM-2', 9471), (4299001, '42-ITEM-3', 9471)");
        try
        {
            DataMethods2.glDBExecute(oAdmin, "INSERT INTO tsUsers (UserInitials, UserName, UserDesc) VALUES ('U42', 'User 42', 'User 42')", PublicEnums.wfEnumDataSources.wfDataSourceGlobal);
            Assert.True(UserPwd.gbSetUserPwd(oAdmin, "U42", "geheim42", false));
            string c = "Provider=SQLOLEDB;Data Source=pgsql:127.0.0.1;Initial Catalog=enterprise;User ID=enterprise;Password=enterprise";
            // The tab-joined string carries the same connection three times followed by further
            // session fields; the login runs on this fresh ClientInfo, not on the admin session.
            var oLogin = new ClientInfo { sClientInfo = string.Join("\t", c, c, c, "", "", "", "", "", "2", "0", "70", "", ""), sAppName = "" };
            string sErr = "";
            // Logging in as the new user runs the workplace start, which does the numbering.
            Assert.True(Tools.gbLogin(oLogin, "U42", "geheim42", 0, DateTime.MinValue, "", ref sErr), sErr);

            // A distinct count of 2 over non-zero IDs shows that the two waiting listings received
            // different IDs.
            Assert.Equal(2, DataMethods.glGetDBValue(oAdmin, "COUNT(DISTINCT EbayAuctionID)", "tdebayAuctions", "ItemID IN ('42-ITEM-1', '42-ITEM-2') AND EbayAuctionID<>0"));
            Assert.Equal(4299001, DataMethods.glGetDBValue(oAdmin, "EbayAuctionID", "tdebayAuctions", "ItemID='42-ITEM-3'"));
            // Afterwards the property reads 1.
            Assert.Equal(1, GeneralProperties.glGetGeneralProperty(oAdmin, "UpdateEbayAuction", null, 0, 0));
        }
        finally
        {
            Exec(oAdmin, asCleanUp);
            GeneralProperties.gbSetGeneralProperty(oAdmin, "UpdateEbayAuction", sUpdated, 0, 0);
            DataMethods2.glDBExecute(oAdmin, "DELETE FROM tsUsers WHERE UserInitials='U42'", PublicEnums.wfEnumDataSources.wfDataSourceGlobal);
        }
    }

    // The refresh of the bills that embed a bill (server process PPSComponentUpdate) copies its
    // work processes: with the PPS property NotUseWorkProcessDescFromTemplate the copy keeps the
    // position's description, without it the copy is named after the template and the embedding bill.
    [Fact]
    public void BillRefreshNamesTheCopiedWorkProcessByThePPSProperty()
    {
        var oClientInfo = goSession();
        // The copied work processes are deleted first, found through component 4299002's type-3
        // positions, because deleting those positions next removes the IDs that lead to them.
        string[] asCleanUp = { "DELETE FROM tdWorkProcesses WHERE WorkProcessID IN (SELECT ReferenceKeyID FROM tdComponentPos WHERE ComponentID=4299002 AND ComponentPosTypeID=3)",
            "DELETE FROM tdComponentPos WHERE ComponentID IN (4299001, 4299002)", "DELETE FROM tdComponents WHERE ComponentID IN (4299001, 4299002)",
            "DELETE FROM tdProducts WHERE ProductID IN (4299001, 4299002)", "DELETE FROM tdPPSGeneralProperties WHERE PropertyName='NotUseWorkProcessDescFromTemplate'",
            "DELETE FROM tsClientValues WHERE ValueName LIKE 'Wizard_ComponentUpdateDatas_%'" };
        Exec(oClientInfo, asCleanUp);
        // Component 4299001 ("Baugruppe 42") holds a type-3 position that points to work process
        // 9601 and is described "Fräsen 42". Component 4299002 ("Gerät 42") embeds component
        // 4299001 through a type-1 position. The PPS property is set to -1.
        Exec(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit) VALUES (4299001, 'P42-A', 'Baugruppe 42', 'Stk'), (4299002, 'P42-B', 'Gerät 42', 'Stk')",
            "INSERT INTO tdComponents (ComponentID, DescriptionText, ProductID, VariantID, VersionID, Status) VALUES (4299001, 'Baugruppe 42', 4299001, 0, 1, 0), (4299002, 'Gerät 42', 4299002, 0, 1, 0)",
            "INSERT INTO tdComponentPos (ComponentPosID, ComponentID, ParentID, PosIndex, ComponentPosTypeID, ReferenceKeyID, ReferenceKeyVariantID, ReferenceIsFixed, BaseQuantity, Quantity, DescriptionText) VALUES " +
            "(4299001, 4299001, 0, 1, 3, 9601, 0, 0, 1, 1, 'Fräsen 42'), (4299002, 4299002, 0, 1, 1, 4299001, 0, 0, 1, 1, 'Baugruppe 42')",
            "INSERT INTO tdPPSGeneralProperties (PropertyName, PropertyValue) VALUES ('NotUseWorkProcessDescFromTemplate', '-1')");
        // The wizard's start page limits the run to product P42-A and the development version, and
        // its action page asks for the components to be refreshed.
        ClientValues.gbSetClientValue(oClientInfo, "Wizard_ComponentUpdateDatas_StartPage", "<DlgParams><txtProductIDFromExt>P42-A</txtProductIDFromExt><txtProductIDToExt>P42-A</txtProductIDToExt><chkDevelopVersion>-1</chkDevelopVersion></DlgParams>");
        ClientValues.gbSetClientValue(oClientInfo, "Wizard_ComponentUpdateDatas_ActionPage", "<DlgParams><chkRefreshComponents>-1</chkRefreshComponents></DlgParams>");
        // Reads the name of the work process that a type-3 position points to when its ParentID is
        // 4299002. That is the ID of the embedding position under component 4299002, where the
        // refresh places the copy.
        string sCopied() => DataMethods.gsGetDBValue(oClientInfo, "w.Name1", "tdComponentPos p INNER JOIN tdWorkProcesses w ON p.ReferenceKeyID=w.WorkProcessID",
            "p.ComponentID=4299002 AND p.ParentID=4299002 AND p.ComponentPosTypeID=3");
        try
        {
            Assert.Equal("OK;1", moApp.sRequest("ServerProcess.aspx?ClientID=" + ClientID + "&Process=PPSComponentUpdate&Params="));
            // With the property set, the copy keeps the position's description "Fräsen 42".
            Assert.Equal("Fräsen 42", sCopied());
            Exec(oClientInfo, "DELETE FROM tdPPSGeneralProperties WHERE PropertyName='NotUseWorkProcessDescFromTemplate'");
            // The second run goes without the property.
            Assert.Equal("OK;1", moApp.sRequest("ServerProcess.aspx?ClientID=" + ClientID + "&Process=PPSComponentUpdate&Params="));
            // The expected name starts with " - ", so the template contributes no text before the
            // separator here, and the embedding bill's description "Gerät 42" follows it.
            Assert.Equal(" - Gerät 42", sCopied());
        }
        finally { Exec(oClientInfo, asCleanUp); }
    }
}
