/*
 * Seeds rows numbered around 4201 directly into the database through Exec. It then requests
 * reports, portal pages, info views and server processes from the AspSystemTests.WebApp fixture,
 * or calls the business libraries directly, and checks the returned HTML or the stored values.
 * Most tests collect their cleanup statements in asCleanUp and run them before seeding, so rows
 * left by an aborted run cannot collide with the inserts. They run them again in finally, so the
 * shared database is restored even when an assertion fails. Requests go out under the seeded
 * session's ClientID.
 */
using static TestSession;
using System;
using System.Linq;
using System.Text.RegularExpressions;
using dorrador.BusinessTasks.Base.Attributes;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.Sys.Data;
using Xunit;

// Tables, columns and seed values, each job from its page on web/ (run by web/host, as
// AspSystemTests does), on records of their own numbered 42xx: 041's batch-number titles, 129's
// invoice journal by tax key, 147's replaced discount lists (portal price) and threshold
// roundings, 159's entity permissions and named editions, 160's calendar action on a sales order,
// 017's day view of the own session, 108's entity-reference attribute, the entities' and periods'
// descriptions, and the stand-in's time alone (121's standard model). The CMS cart's price cache
// is in CMSCartPriceCacheTests (VB), whose project holds the CMS.
public class TablesAndSeedsTests : IClassFixture<AspSystemTests.WebApp>
{
    /// <summary>
    /// The web host that every test in the class shares through IClassFixture; all page requests go
    /// through its sRequest.
    /// </summary>
    readonly AspSystemTests.WebApp moApp;

    public TablesAndSeedsTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    /// <summary>
    /// Runs each statement in the given order on a session from goSession. The value glDBExecute
    /// returns is ignored, so a bad seed only shows up in the later assertions.
    /// </summary>
    static void Exec(params string[] asSQL)
    {
        var oClientInfo = goSession();
        foreach (string sSQL in asSQL) DataMethods2.glDBExecute(oClientInfo, sSQL);
    }

    /// <summary>
    /// The dialog parameters are wrapped in DlgParams and escaped as a single query value, so their
    /// angle brackets and ampersands survive in the URL.
    /// </summary>
    string msReport(string sReport, string sParams) =>
        moApp.sRequest("ReportingPage.aspx?ClientID=" + ClientID + "&Report=" + sReport + "&Params=" + Uri.EscapeDataString("<DlgParams>" + sParams + "</DlgParams>"));

    [Fact]
    public void EmployeesAreGroupedUnderTheirBatchNumberAndDescription()
    {
        // The update maps employee 2600141 to batch number 4201 and 2600142 to 4202: 2600141 -
        // 2600141 + 4201 = 4201, and the next employee gets one more.
        Exec("DELETE FROM tdHRMBatchNumbers WHERE BatchNumberID IN (4201, 4202)",
            "INSERT INTO tdHRMBatchNumbers (BatchNumberID, BatchNumber, BatchNumberDesc, PSAID) VALUES (4201, 'V-4201', 'Montage Nord', 2601), (4202, 'V-4202', 'Montage West', 2601)",
            "UPDATE tdEmployees SET BatchNumberID = EmployeeID - 2600141 + 4201 WHERE EmployeeID IN (2600141, 2600142)");
        try
        {
            string sPage = msReport("EmployeeBatchNumbers", "<cboGroup>1</cboGroup><cboOrder>1</cboOrder>");
            // Each group header shows the batch number and its description, and the first row
            // under it is that group's employee.
            Assert.Contains("<tr class=\"RptGroup\"><td colspan=\"99\">V-4201, Montage Nord</td></tr>\n<tr><td>V-4201</td><td>M-26141</td>", sPage);
            Assert.Contains("<tr class=\"RptGroup\"><td colspan=\"99\">V-4202, Montage West</td></tr>\n<tr><td>V-4202</td><td>M-26142</td>", sPage);
            // No batch number 4299 exists, so the filtered report has no group rows at all.
            Assert.DoesNotContain("RptGroup", msReport("EmployeeBatchNumbers", "<cboGroup>1</cboGroup><cboOrder>1</cboOrder><txtBatchNumberID>4299</txtBatchNumberID>"));
        }
        finally { Exec("UPDATE tdEmployees SET BatchNumberID=0 WHERE EmployeeID IN (2600141, 2600142)", "DELETE FROM tdHRMBatchNumbers WHERE BatchNumberID IN (4201, 4202)"); }
    }

    // Invoice 2600052 (tax key 1) of the schema and one with tax key 2; the processing run stops
    // before the first invoice not yet booked.
    [Fact]
    public void InvoiceJournalSumsEachTaxKeyAndStopsBeforeAnUnbookedInvoice()
    {
        // Run both before and after the test: removes invoice 4201 and its tax row and sets
        // invoice 2600052 back to state 1, which the test changes later.
        string[] asCleanUp = { "DELETE FROM tdPurchaseOrderTaxes WHERE OrderID=4201", "DELETE FROM tdPurchaseOrders WHERE OrderID=4201", "UPDATE tdPurchaseOrders SET OrderState=1 WHERE OrderID=2600052" };
        Exec(asCleanUp);
        Exec("INSERT INTO tdPurchaseOrders (OrderID, OrderNumber, OrderType, SupplierID, SupplierNumber, Matchcode, CurrUnit, DivisionNr, BookingDate, BookingPeriod, OrderState) " +
            "VALUES (4201, 'R-4201', 2602, 2600002, '26002', 'Lief B', 'EUR', 1, '2019-02-11', 2019002, 1)",
            "INSERT INTO tdPurchaseOrderTaxes (OrderID, TaxKey, TaxRate, TaxBase, TaxValue) VALUES (4201, 2, 7, 100, 7)");
        try
        {
            string sYear = "<cboYear>2019</cboYear><cboCurrency>EUR</cboCurrency>";
            string sPage = msReport("InvoiceJournal", "<cboPrintMode>1</cboPrintMode>" + sYear);
            // The total is invoice 2600052 plus invoice 4201. Subtracting 4201's 100,00 and 7,00
            // leaves 36,00 base and 6,84 tax for 2600052. The line after the total shows the tax
            // key 2 share on its own.
            Assert.Contains("<td>Gesamt</td><td></td><td>EUR</td><td>136,00</td><td>13,84</td><td>149,84</td>", sPage);
            Assert.Contains("<td>(davon mit Steuerschlüssel 2/7%)</td><td></td><td>EUR</td><td>100,00</td><td>7,00</td><td>107,00</td>", sPage);

            // Booking 2600052 (state 3) leaves 4201 (state 1) as the first unbooked invoice, so
            // print mode 2 lists 2600052 and not 4201.
            Exec("UPDATE tdPurchaseOrders SET OrderState=3 WHERE OrderID=2600052");
            sPage = msReport("InvoiceJournal", "<cboPrintMode>2</cboPrintMode>" + sYear);
            Assert.Contains("<td>R-26052</td>", sPage);
            Assert.DoesNotContain("<td>R-4201</td>", sPage);
        }
        finally { Exec(asCleanUp); }
    }

    // Customer 9470 (the portal shop's template) has list 4201, replaced by 4202 since 2020: 10 % on
    // 3000001 (4.50), 20 % on 3000002 (7.00); an inactive replacement leaves his own list (5 %).
    [Fact]
    public void PortalPriceTakesTheDiscountOfTheReplacingList()
    {
        // Also resets the divisions' price list and empties tsTempWPCache, so no cached portal
        // price carries over into another test.
        string[] asCleanUp = {
            "UPDATE tdCustomers SET DiscountListID=NULL WHERE CustomerID=9470", "UPDATE tdProducts SET GetsDiscount=0 WHERE ProductID IN (3000001, 3000002)",
            "UPDATE tdDivisions SET PricelistID=0", "DELETE FROM tdDiscountListReplace WHERE DiscountListID=4201", "DELETE FROM tdDiscountListProducts WHERE DiscountListID IN (4201, 4202)",
            "DELETE FROM tdDiscountLists WHERE DiscountListID IN (4201, 4202)", "DELETE FROM tsTempWPCache" };
        Exec(asCleanUp);
        // The replacement row makes list 4202 stand in for 4201 from its DateFrom on. List 4201
        // itself holds only product 3000001, at 5 %.
        Exec("UPDATE tdDivisions SET PricelistID=1401", "UPDATE tdProducts SET GetsDiscount=-1 WHERE ProductID IN (3000001, 3000002)",
            "INSERT INTO tdDiscountLists (DiscountListID, DiscountListDesc) VALUES (4201, 'Händler'), (4202, 'Händler neu')",
            "UPDATE tdCustomers SET DiscountListID=4201 WHERE CustomerID=9470",
            "INSERT INTO tdDiscountListProducts (DiscountID, DiscountListID, ProductID, Quantity, Discount) VALUES (420101, 4201, 3000001, 0, 5), (420102, 4202, 3000001, 0, 10), (420103, 4202, 3000002, 0, 20)",
            "INSERT INTO tdDiscountListReplace (DiscountListID, ReplaceListID, DateFrom) VALUES (4201, 4202, '2020-01-01')");
        try
        {
            // With 4202 in force: 4.50 less 10 % is 4.05, and 7.00 less 20 % is 5.60, both written
            // with a decimal comma.
            Assert.Equal(new[] { "4,05", "5,60" }, new[] { msPortalPrice(3000001), msPortalPrice(3000002) });
            Exec("UPDATE tdDiscountLists SET InActive=-1 WHERE DiscountListID=4202");
            // With 4202 inactive, 4201 applies: 4.50 less 5 % is 4.275, shown as 4,28. Product
            // 3000002, which 4201 does not list, keeps 7,00.
            Assert.Equal(new[] { "4,28", "7,00" }, new[] { msPortalPrice(3000001), msPortalPrice(3000002) });
        }
        finally { Exec(asCleanUp); }
    }

    string msPortalPrice(int lProductID)
    {
        // The cache is emptied before each request, so every price is computed anew rather than
        // read from an earlier page.
        Exec("DELETE FROM tsTempWPCache");
        // Takes the text between the Price_Price marker and the next tag. If the page has no such
        // marker, the failed match yields an empty string.
        return Regex.Match(moApp.sRequest("Portal.aspx?ClientID=" + ClientID + "&PortalID=1&PageID=2&ProductID=" + lProductID), "Price_Price\" >([^<]*)<").Groups[1].Value;
    }

    // +10 % rounded down in steps of 5 less 0.01 below a price of 100; a price above every band stays.
    [Fact]
    public void PriceListChangeRoundsThePricesToTheirThresholdBand()
    {
        // Also removes the fastchange_pricelists client values that the dialog parameters are
        // stored in below.
        string[] asCleanUp = { "DELETE FROM tdPriceListFastChangeLogPos WHERE ProductID BETWEEN 4201 AND 4203", "DELETE FROM tdPriceListProducts WHERE PriceListID=4201",
            "DELETE FROM tdPriceLists WHERE PriceListID=4201", "DELETE FROM tdProducts WHERE ProductID BETWEEN 4201 AND 4203",
            "DELETE FROM tdThresholdRoundings WHERE ThresholdID=4201", "DELETE FROM tdThresholdPriceLists WHERE ThresholdID=4201",
            "DELETE FROM tsClientValues WHERE ValueName LIKE 'fastchange_pricelists%'" };
        Exec(asCleanUp);
        // Prices 10, 23 and 100 on list 4201. The two bands end at 20 and 100, and each truncates
        // in steps of 5 with a 0.01 correction.
        Exec("INSERT INTO tdProducts (ProductID, ProductNumber, Matchcode) VALUES (4201, 'TH42-1', 'TH42-1'), (4202, 'TH42-2', 'TH42-2'), (4203, 'TH42-3', 'TH42-3')",
            "INSERT INTO tdPriceLists (PriceListID, PriceListDesc, CurrUnit) VALUES (4201, 'Liste 42', 'EUR')",
            "INSERT INTO tdPriceListProducts (PriceListID, ProductID, VariantID, Quantity, Price, PriceID) VALUES (4201, 4201, 0, 0, 10, 4201), (4201, 4202, 0, 0, 23, 4202), (4201, 4203, 0, 0, 100, 4203)",
            "INSERT INTO tdThresholdPriceLists (ThresholdID, ThresholdDesc) VALUES (4201, 'Schwelle 42')",
            "INSERT INTO tdThresholdRoundings (ThresholdID, RangeTo, Truncation, Correction, RoundUpBegin) VALUES (4201, 20, 5, 0.01, 2.5), (4201, 100, 5, 0.01, 2.5)");
        const string Call = "<Call><Params><DlgParams>{0}</DlgParams></Params></Call>";
        var oClientInfo = goSession();
        // Each client value holds one dialog's parameters in the Call form: the product range
        // TH42-1 to TH42-3, price list 4201 as the one to change, and a change of 10 using
        // threshold list 4201.
        ClientValues.gbSetClientValue(oClientInfo, "fastchange_pricelistsSelectProducts", string.Format(Call, "<txtProductNumberFromExt>TH42-1</txtProductNumberFromExt><txtProductNumberToExt>TH42-3</txtProductNumberToExt>"));
        ClientValues.gbSetClientValue(oClientInfo, "fastchange_pricelistsSelectType", string.Format(Call, "<optType>optTypeChange</optType><cboPriceList>4201</cboPriceList>"));
        ClientValues.gbSetClientValue(oClientInfo, "fastchange_pricelistsChangePrices", string.Format(Call,
            "<cboChangeType>2</cboChangeType><txtValue>10</txtValue><cboPriceType>0</cboPriceType><chkThreshold>-1</chkThreshold><cboThresholdPriceList>4201</cboThresholdPriceList>"));
        try
        {
            // The process must answer OK with a count of 3, one for each product changed.
            Assert.Contains("OK;3", moApp.sRequest("ServerProcess.aspx?ClientID=" + ClientID + "&Process=PriceListFastChange"));
            // 10 + 10 % = 11 ends as 9.99 (10 less 0.01), and 23 + 10 % = 25.3 ends as 24.99 (25
            // less 0.01). 110 lies above the last band's 100 and stays unchanged.
            Assert.Equal(new[] { 9.99m, 24.99m, 110m }, new[] { 4201, 4202, 4203 }.Select(l => DataMethods.gcGetDBValue(oClientInfo, "Price", "tdPriceListProducts", "PriceID=" + l, 0)));
        }
        finally { Exec(asCleanUp); }
    }

    // ADM sees the customers of his representative 4201 and its sub-representative 4202 (auto
    // permission), not those of 4203, nor one of the customer group his deny rule names.
    [Fact]
    public void CustomerListShowsTheCustomersOfTheUsersRepresentativesOnly()
    {
        // Turns entity permissions off, resets ADM's representative and auto permission, and
        // removes the permission, deny, customer and address rows.
        string[] asCleanUp = { "DELETE FROM tsSecBaseData WHERE PropertyName='UseEntityPermissions'", "UPDATE tsDatabaseUsers SET UseAutoPermissions=0, RepresentativeID=0 WHERE UserInitials='ADM'",
            "DELETE FROM tdRepresentativesSub WHERE RepresentativeID=4201", "DELETE FROM tsEntityPermissions WHERE EntityID=1100",
            "DELETE FROM tsSecRecordPermissions WHERE EntityID=1100", "DELETE FROM tsSecRecordDenyPermissionItems WHERE EntityID=1100",
            "DELETE FROM tdCustomers WHERE CustomerID BETWEEN 4201 AND 4204", "DELETE FROM tdAddresses WHERE AddressID BETWEEN 4201 AND 4204" };
        Exec(asCleanUp);
        // ADM gets representative 4201 with auto permissions, and 4202 is its sub-representative.
        // A deny rule on CustomerGroup names GESPERRT42, which only customer 4204 carries.
        Exec("INSERT INTO tsSecBaseData (PropertyName, PropertyValue) VALUES ('UseEntityPermissions', '-1')",
            "UPDATE tsDatabaseUsers SET UseAutoPermissions=-1, RepresentativeID=4201 WHERE UserInitials='ADM'",
            "INSERT INTO tdRepresentativesSub (RepresentativeID, RepresentativeSubID) VALUES (4201, 4202)",
            "INSERT INTO tsEntityPermissions (EntityID, FieldName, PermissionDesc, ReferenceEntity) VALUES (1100, 'Representative', 'Vertreter', 'Representatives')",
            "INSERT INTO tsSecRecordPermissions (EntityID, FieldName, UserName, UserType, CheckPermissions, CheckDenyPermissions) VALUES (1100, 'CustomerGroup', 'ADM', 0, 0, -1)",
            "INSERT INTO tsSecRecordDenyPermissionItems (EntityID, FieldName, UserName, UserType, FieldValue) VALUES (1100, 'CustomerGroup', 'ADM', 0, 'GESPERRT42')",
            "INSERT INTO tdAddresses (AddressID, Matchcode) VALUES (4201, 'Nord42'), (4202, 'Sued42'), (4203, 'West42'), (4204, 'Ost42')",
            "INSERT INTO tdCustomers (CustomerID, AddressID, CustomerNumber, InActive, Representative, CustomerGroup) VALUES " +
                "(4201, 4201, 'K-4201', 0, 4201, NULL), (4202, 4202, 'K-4202', 0, 4202, NULL), (4203, 4203, 'K-4203', 0, 4203, NULL), (4204, 4204, 'K-4204', 0, 4201, 'GESPERRT42')");
        try
        {
            string sPage = msReport("CustomersList", "<txtCustomerFromExt>K-4201</txtCustomerFromExt><txtCustomerToExt>K-4204</txtCustomerToExt>");
            // Collects the K-42xx cells in page order, so the list must be exactly 4201 and 4202.
            // 4203 belongs to another representative, and 4204 is in the denied group.
            Assert.Equal(new[] { "K-4201", "K-4202" }, Regex.Matches(sPage, "<td>(K-42\\d\\d)</td>").Cast<Match>().Select(m => m.Groups[1].Value));
        }
        finally { Exec(asCleanUp); }
    }

    // "edition<name>" stands for the flags of the named edition; an unknown name allows everything.
    [Fact]
    public void InfoViewOfANamedEditionIsShownAsTheNamedFlagsAllow()
    {
        string[] asCleanUp = { "DELETE FROM tsInfoViews WHERE InfoViewName LIKE '%42'", "DELETE FROM tsNamedEditions WHERE EditionName LIKE '%42'" };
        Exec(asCleanUp);
        // All three views use the same info view task and differ only in the edition they name.
        Exec("INSERT INTO tsInfoViews (InfoViewName, InfoViewCaption, Component, BusinessTask, Edition) VALUES " +
            "('Offen42', 'Umsatz', 'dorrador.FrontendSystem.AspSystem', 'dorrador.FrontendSystem.AspSystem.InfoView', 'editionOffen42'), " +
            "('Profi42', 'Umsatz', 'dorrador.FrontendSystem.AspSystem', 'dorrador.FrontendSystem.AspSystem.InfoView', 'editionProfi42'), " +
            "('Keine42', 'Umsatz', 'dorrador.FrontendSystem.AspSystem', 'dorrador.FrontendSystem.AspSystem.InfoView', 'editionKeine42')",
            "INSERT INTO tsNamedEditions (EditionName, Edition) VALUES ('Offen42', '*'), ('Profi42', 'P')");
        try
        {
            // The text the page shows when the edition does not allow the view.
            const string Refused = "Sie haben keine Berechtigungen für diese Ansicht";
            Assert.DoesNotContain(Refused, moApp.sRequest("InfoView.aspx?ClientID=" + ClientID + "&Name=Offen42"));
            // The test expects flag P of Profi42 not to cover this session, so only this view is
            // refused.
            Assert.Contains(Refused, moApp.sRequest("InfoView.aspx?ClientID=" + ClientID + "&Name=Profi42"));
            Assert.DoesNotContain(Refused, moApp.sRequest("InfoView.aspx?ClientID=" + ClientID + "&Name=Keine42"));
        }
        finally { Exec(asCleanUp); }
    }

    // A sales order saved final (144) raises workflow event 100; the rule's calendar action books
    // an appointment of type 4201 (90 minutes) on resource 4201 two days after the order date;
    // without a resource it books none.
    [Fact]
    public void FinalSalesOrderBooksTheAppointmentOfTheCalendarRule()
    {
        string[] asCleanUp = { "DELETE FROM tdWorkflowRules WHERE RuleID=4201", "DELETE FROM tdWorkflowRuleProcessings WHERE RuleID=4201",
            "DELETE FROM tdAppointmentTypes WHERE AppointmentTypeID=4201", "DELETE FROM tdResourceAllocation WHERE ResourceID=4201", "DELETE FROM tdResources WHERE ResourceID=4201" };
        Exec(asCleanUp);
        // The rule answers event 100 with action type 3 and the calendar parameters: task text,
        // resource 4201, appointment type 4201, start 09:00 and CalendarKarrenzDays 2.
        Exec("INSERT INTO tdResources (ResourceID, ResourceDesc) VALUES (4201, 'Monteur 42')",
            "INSERT INTO tdAppointmentTypes (AppointmentTypeID, AppointmentTypeDesc, Color, Duration) VALUES (4201, 'Montage', '#00ff00', 90)",
            "INSERT INTO tdWorkflowRules (RuleID, EventID, DivisionNr, ActionType, ActionParams) VALUES (4201, 100, 0, 3, '<Params><CalendarTaskDesc>Montage vereinbaren</CalendarTaskDesc>" +
                "<CalendarResource>4201</CalendarResource><CalendarAppointmentTypeID>4201</CalendarAppointmentTypeID><CalendarStartTime>09:00:00</CalendarStartTime>" +
                "<CalendarKarrenzDays>2</CalendarKarrenzDays><CalendarDynAddress>3</CalendarDynAddress></Params>')");
        var oClientInfo = goSession();
        // Creates an order of type 2 for customer 9470 with one unit of product 9471, recalculates
        // it, saves it and returns the ID that glSaveSalesOrder gives back.
        int mlOrder()
        {
            SalesOrder oOrder = SalesOrderMethods2.goCreateSalesOrder(oClientInfo, 2, "", 9470);
            oOrder.oMember.set_Prop("DeliveryDate", DateTime.Today);
            var oPos = new SalesOrderPos();
            Assert.True(oPos.gbNew(oClientInfo, dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct));
            Assert.True(SalesOrderPosMethods.gbSetProduct(oClientInfo, oOrder, oPos, 9471, true));
            oPos.oMember.set_Prop("Quantity", 1m);
            oOrder.Positions.bAdd(oPos, -1);
            Assert.True(SalesOrderMethods.gbRecalcOrder(oClientInfo, oOrder));
            return SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, true);
        }
        try
        {
            int lOrderID = mlOrder();
            // The booked task is found through its TaskCommand, which holds SalesOrders followed
            // by the order ID.
            var rs = DataMethods.grsGetDBRecordset(oClientInfo, "TaskDesc, TaskDate, TaskTimeFrom, TaskTimeTo, AppointmentTypeID", "tsTasks", "TaskCommand='SalesOrders;" + lOrderID + "'");
            // The expected start is the stored order date plus two days. The end, 10:30, is 09:00
            // plus the appointment type's 90 minutes.
            Assert.Equal(new object[] { "Montage vereinbaren", DataMethods.gdtGetDBValue(oClientInfo, "OrderDate", "tdSalesOrders", "OrderID=" + lOrderID).AddDays(2), "09:00", "10:30", 4201 },
                new object[] { rs[0].sValue, rs[1].dtValue, rs[2].dtValue.ToString("HH:mm"), rs[3].dtValue.ToString("HH:mm"), rs[4].lValue });

            // Removing the resource element from the rule's parameters means the next saved order
            // must book no task.
            Exec("UPDATE tdWorkflowRules SET ActionParams=REPLACE(ActionParams, '<CalendarResource>4201</CalendarResource>', '') WHERE RuleID=4201");
            Assert.False(DataMethods.gbDBExists(oClientInfo, "TaskID", "tsTasks", "TaskCommand='SalesOrders;" + mlOrder() + "'"));
        }
        finally { Exec(asCleanUp); }
    }

    // View 1701 (the days of the current month) printed for the seeded session and another one:
    // each lists its own days once.
    [Fact]
    public void DayViewListsTheDaysOfTheOwnSessionOnly()
    {
        const string OtherID = "wf00000000-0000-0000-0000-000000000421";
        string[] asCleanUp = { "DELETE FROM tsClients WHERE ClientID='" + OtherID + "'", "DELETE FROM tsDataViewTemp WHERE ClientID='" + OtherID + "'",
            "DELETE FROM tdSmartReportFieldProperties WHERE FieldID=4201", "DELETE FROM tdSmartReportFields WHERE FieldID=4201",
            "DELETE FROM tdSmartReportSections WHERE ReportID=4201", "DELETE FROM tdSmartReports WHERE ReportID=4201" };
        Exec(asCleanUp);
        // The other session copies the seeded session's user and client info. The report's main
        // section takes data source 1;1701, and its day field prints CurrentMonth_ViewOrder.
        Exec("INSERT INTO tsClients (ClientID, FirstAccess, LastAccess, UserInitials, ClientInfo) SELECT '" + OtherID + "', FirstAccess, GETDATE(), UserInitials, ClientInfo FROM tsClients WHERE ClientID='" + ClientID + "'",
            "INSERT INTO tdSmartReports (ReportID, ReportDesc, ReportWidth, ReportHeight, ReportName) VALUES (4201, 'Monat', 210, 297, 'Monat42')",
            "INSERT INTO tdSmartReportSections (SectionID, ReportID, SectionDesc, SectionHeight, PosIndex, SectionType, ParentSectionID, DataSource, IsMainDataSource, GUID) VALUES " +
                "(4201, 4201, 'Monat', 0, 1, 5, 0, '1;1701', -1, 'sr-4201'), (4202, 4201, 'Tag', 6, 1, 7, 4201, NULL, 0, 'sr-4202')",
            "INSERT INTO tdSmartReportFields (FieldID, SectionID, FieldType, FieldTop, FieldLeft, FieldWidth, FieldHeight, FieldDesc) VALUES (4201, 4202, 2, 0, 0, 40, 6, 'Tag')",
            "INSERT INTO tdSmartReportFieldProperties (FieldID, PropertyName, PropertyValue) VALUES (4201, 'DataField', 'CurrentMonth_ViewOrder')");
        try
        {
            int lDays = DateTime.DaysInMonth(DateTime.Today.Year, DateTime.Today.Month);
            // The order is seeded, other, seeded again. If one session's view rows showed up in
            // another session's print, a later count would exceed the days of the month.
            foreach (string sClientID in new[] { ClientID, OtherID, ClientID })
            {
                goSession(sClientID);
                // Counts the day field's cells that hold a number; the count must equal the number
                // of days in the current month.
                Assert.Equal(lDays, Regex.Matches(moApp.sRequest("system/reports/Main/ReportPrint.aspx?ClientID=" + sClientID + "&SmartReportID=4201"), "id=\"4201\"[^>]*>\\d+<").Count);
            }
        }
        finally { Exec(asCleanUp); }
    }

    // An attribute of products referring to a customer (type 9, its entity by name) saved in the
    // attribute dialog: the price list shows each product's customer by its match code.
    [Fact]
    public void EntityReferenceAttributeShowsTheReferencedCustomerInThePriceList()
    {
        var oClientInfo = goSession();
        string[] asCleanUp = { "DELETE FROM tdCustomers WHERE CustomerID IN (4201, 4203)", "DELETE FROM tdAddresses WHERE AddressID IN (4201, 4203)",
            "DELETE FROM tdAttributeTargets WHERE AttributeName='Kunde42'", "DELETE FROM tdAttributes WHERE AttributeName='Kunde42'" };
        Exec(asCleanUp);
        // Customers 4201 and 4203, with match codes Nord42 and West42, are the records the
        // attribute values will point to.
        Exec("INSERT INTO tdAddresses (AddressID, Matchcode) VALUES (4201, 'Nord42'), (4203, 'West42')",
            "INSERT INTO tdCustomers (CustomerID, AddressID, CustomerNumber) VALUES (4201, 4201, 'K-4201'), (4203, 4203, 'K-4203')");
        try
        {
            // The attribute dialog saves type 9 referring to Customers with description type 2,
            // and answers OK followed by the attribute name.
            Assert.Equal("OK;Kunde42", BaseEditPage.gsSave(moApp, "Attributes", 0, "", "<Values></Values>", "<DlgParams><txtAttributeName>Kunde42</txtAttributeName>" +
                "<txtAttributeDesc>Stammkunde</txtAttributeDesc><cboAttributeType>9</cboAttributeType><cboFieldEntity>Customers</cboFieldEntity><cboFieldEntityDescType>2</cboFieldEntityDescType></DlgParams>"));
            // Next the attribute field is created, entity 2000 is made a target, and products
            // 3000001 and 3000002 get customers 4201 and 4203.
            Assert.True(AttributeFields.gbCreateAttributeField(oClientInfo, "Kunde42", 9, 0));
            Exec("INSERT INTO tdAttributeTargets (AttributeName, AttributeEntity) VALUES ('Kunde42', 2000)");
            Assert.True(AttributeFields.gbSetAttributeValue(oClientInfo, 2000, 3000001, "Kunde42", "4201") && AttributeFields.gbSetAttributeValue(oClientInfo, 2000, 3000002, "Kunde42", "4203"));
            string sPage = msReport("PriceLists", "<txtPriceList>1401</txtPriceList><cboPriceType>1</cboPriceType><cboOrder>p.ProductNumber</cboOrder>");
            // The column header carries the attribute's description, and each product row ends
            // with its customer's match code.
            Assert.Contains("<th>Stammkunde</th></tr>", sPage);
            Assert.Matches("<td>P-3000001</td>.*<td>Nord42</td></tr>\n<tr><td>P-3000002</td>.*<td>West42</td></tr>", sPage);
        }
        finally
        {
            // Attribute values are removed first, then the attribute field, then the rows in
            // asCleanUp.
            Exec("DELETE FROM tdAttributeValues WHERE EntityID=2000 AND RecordID IN (3000001, 3000002)");
            AttributeFields.gbDeleteAttributeField(oClientInfo, "Kunde42", true, true);
            Exec(asCleanUp);
        }
    }

    // 078's BaseData user combo (its tsUserCombo row) names each data permission by its entity's
    // description; an entity that tsEntities does not know goes by its name.
    [Fact]
    public void DataPermissionComboNamesTheEntities()
    {
        string[] asCleanUp = { "DELETE FROM tsSecDataPermissions WHERE PermissionName IN ('Data_Customers', 'Data_Suppliers', 'Data_Orders42')" };
        Exec(asCleanUp);
        Exec("INSERT INTO tsSecDataPermissions (PermissionName, PermissionDesc) VALUES ('Data_Customers', ''), ('Data_Suppliers', ''), ('Data_Orders42', '')");
        try
        {
            string sDescriptions = "", sValues = "";
            // The BaseData combo returns semicolon-separated descriptions and values, matched by
            // position.
            Assert.True(dorrador.FrontendSystem.AspTools.AspCombo.gbGetUserComboValues(goSession(), "BaseData", "", ref sDescriptions, ref sValues));
            var asDesc = sDescriptions.Split(';');
            var asValues = sValues.Split(';');
            // Each permission's description is looked up at its value's index. Data_Orders42 has
            // no entry in tsEntities, so it shows its name without the Data_ prefix.
            Assert.Equal(new[] { "Kunden", "Lieferanten", "Orders42" }, new[] { "Data_Customers", "Data_Suppliers", "Data_Orders42" }.Select(v => asDesc[Array.IndexOf(asValues, v)]));
        }
        finally { Exec(asCleanUp); }
    }

    // Last year's periods (this and next year's other tests make anew without names).
    [Fact]
    public void CustomerTurnoverPerPeriodNamesEachPeriodsMonth()
    {
        // Periods are written as the year followed by a three-digit month, so January of last year
        // is lYear followed by 001.
        int lYear = DateTime.Today.Year - 1;
        string[] asCleanUp = { "DELETE FROM tdStatSalesCustomers WHERE CustomerID=4201" };
        Exec(asCleanUp);
        Exec("INSERT INTO tdStatSalesCustomers (CustomerID, DivisionNr, SalesPeriod, Turnover, Quantity, Revenue) VALUES (4201, 1, " + lYear + "001, 100, 2, 40), (4201, 1, " + lYear + "003, 50, 1, 20)");
        try
        {
            string sPage = msReport("TurnoverCustPer", "<txtCustomer>4201</txtCustomer><cboYear>" + lYear + "</cboYear><cboCompareValues>0</cboCompareValues><cboCompareMode>0</cboCompareMode><cboCurrency>EUR</cboCurrency>");
            Assert.Contains("<tr><td>" + lYear + "001</td><td>Januar</td><td>100</td><td>40</td></tr>", sPage); // the quantity column is hidden without single quantities
            // December has no seeded row, yet it is still listed with its month name and an empty
            // turnover cell.
            Assert.Contains("<tr><td>" + lYear + "012</td><td>Dezember</td><td></td>", sPage);
        }
        finally { Exec(asCleanUp); }
    }

    // Two resources of catalog 4201 without a time model: the workload run gives them 121's
    // standard model, made once with its five days from 00:00 (a time alone, 1900-01-01 in T-SQL).
    [Fact]
    public void WorkloadRunGivesResourcesWithoutTimeModelTheStandardModel()
    {
        var oClientInfo = goSession();
        // The standard model is made by the run (none is seeded); it and its entries go before and after.
        string[] asCleanUp = { "DELETE FROM tdStatResourceWorkloads WHERE ResourceID IN (4211, 4212)", "DELETE FROM tdResourceCatalogResources WHERE ResourceCatalogID=4201",
            "DELETE FROM tdResources WHERE ResourceID IN (4211, 4212)", "DELETE FROM tdTimeModelEntries WHERE TimeModelID IN (SELECT TimeModelID FROM tdTimeModels WHERE TimeModelDesc='Standard')",
            "DELETE FROM tdTimeModels WHERE TimeModelDesc='Standard'" };
        Exec(asCleanUp);
        // Both resources have TimeModelID 0 and belong to catalog 4201.
        Exec("INSERT INTO tdResources (ResourceID, ResourceDesc, TimeModelID) VALUES (4211, 'Presse 42a', 0), (4212, 'Presse 42b', 0)",
            "INSERT INTO tdResourceCatalogResources (ResourceCatalogID, ResourceID) VALUES (4201, 4211), (4201, 4212)");
        try
        {
            string sParams = "<DlgParams><txtResourceCatalogID>4201</txtResourceCatalogID><txtDateFrom>01.12.2031</txtDateFrom><txtDateTo>01.12.2031</txtDateTo></DlgParams>";
            // The process must answer OK with a count of 2, one for each resource handled.
            Assert.Contains("OK;2", moApp.sRequest("ServerProcess.aspx?ClientID=" + ClientID + "&Process=CreateResourceWorkloadStats&Params=" + Uri.EscapeDataString(sParams)));
            int lModel = DataMethods.glGetDBValue(oClientInfo, "TimeModelID", "tdTimeModels", "TimeModelDesc='Standard'", 0);
            Assert.True(lModel > 0);
            // Both resources now point to the model the run made.
            Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdResources", "ResourceID IN (4211, 4212) AND TimeModelID=" + lModel));
            // The new model must have five entries whose from and to times are both the bare time,
            // stored on the T-SQL base date.
            Assert.Equal(5, DataMethods.glGetDBCount(oClientInfo, "tdTimeModelEntries", "TimeModelID=" + lModel + " AND FromTime='1900-01-01' AND ToTime='1900-01-01'"));
        }
        finally { Exec(asCleanUp); }
    }
}
