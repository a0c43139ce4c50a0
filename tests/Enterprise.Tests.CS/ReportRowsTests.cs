using static TestSession;
using dorrador.BusinessTasks.Base.DataReorg;
using dorrador.BusinessTasks.PrintServices;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// Report rows of tsReportingPage run as the report viewer runs them (caption, header,
// page count, first page, footers) on the 2019 data of db/schema.sql's section "130 ... 039".
public class ReportRowsTests
{
    const string Year2019 = "<cboCompareValues>0</cboCompareValues><cboYear>2019</cboYear><cboPeriodFrom>2019001</cboPeriodFrom><cboPeriodTo>2019012</cboPeriodTo>";

    // The viewer's order of calls on a report row; ReportRowsFurtherTests runs its rows through it too.
    internal static Recordset mrsRun(ClientInfo oClientInfo, string sReport, string sDialog)
    {
        IRptInterface oRpt = goReport(oClientInfo, sReport);
        string sParams = "<DlgParams><REPORT>" + sReport + "</REPORT>" + sDialog + "</DlgParams>";
        string sInfo = "", sRepeat = "";
        Assert.NotNull(oRpt.gsGetRptCaption(oClientInfo, sParams));
        Assert.NotNull(oRpt.goGetRptHeader(oClientInfo, sParams));
        Assert.True(oRpt.glGetRptPageCount(oClientInfo, sParams, ref sInfo) >= 1, sReport);
        Recordset rs = oRpt.grsGetRptBody(oClientInfo, sParams, 1);
        oRpt.goGetRptFooter(oClientInfo, sParams, ref sRepeat);
        return rs;
    }

    // 130 purchase statistics: 016's purchase reorg builds the totals from the details, and the
    // product, product-group, supplier, division and day reports sum them per row.
    [Fact]
    public void PurchaseStatisticsReportsSumTheReorganisedTotals()
    {
        var oClientInfo = goSession();
        Assert.True(ReorgStat.gbReorgPurchaseStat(oClientInfo, 2019001, true, true, false), oClientInfo.oErrors.sErrText());
        var rs = mrsRun(oClientInfo, "PurchaseTurnoverProducts", Year2019 + "<cboOrder>p.ProductNumber</cboOrder>");
        Assert.Equal(new[] { "P-26011", "P-26012" }, gasColumn(rs, "ProductNumber"));
        Assert.Equal(new[] { "5", "1" }, gasColumn(rs, "SumQuantity"));
        Assert.Equal(new[] { "56", "50" }, gasColumn(rs, "SumTurnover"));
        rs = mrsRun(oClientInfo, "TurnoverSuppliers", Year2019 + "<cboOrder>c.SupplierNumber</cboOrder>");
        Assert.Equal(new[] { "Lief A", "Lief B" }, gasColumn(rs, "Matchcode"));
        Assert.Equal(new[] { "70", "36" }, gasColumn(rs, "SumTurnover"));
        rs = mrsRun(oClientInfo, "TurnoverProGr", Year2019 + "<cboOrder>p.ProductGroupName</cboOrder>");
        Assert.Equal(new[] { "Gruppe 26" }, gasColumn(rs, "ProductGroupDesc"));
        Assert.Equal(new[] { "106" }, gasColumn(rs, "SumTurnover"));
        Assert.Equal(new[] { "106" }, gasColumn(mrsRun(oClientInfo, "PurchaseTurnoverDivisions", Year2019 + "<cboOrder>c.DivisionID</cboOrder>"), "SumTurnover"));
        rs = mrsRun(oClientInfo, "PurchaseTurnoverDays", Year2019 + "<cboOrder>0</cboOrder>");
        Assert.Equal(new[] { "56", "50" }, gasColumn(rs, "DayValue"));
        Assert.Equal(new[] { "56", "106" }, gasColumn(rs, "SumYear"));
    }

    // 136 sales statistics: products, customer groups, divisions and the variants of a position
    // (its turnover shared by the variants' quantities).
    [Fact]
    public void SalesStatisticsReportsSumPerProductGroupDivisionAndVariant()
    {
        var oClientInfo = goSession();
        var rs = mrsRun(oClientInfo, "TurnoverProducts", Year2019 + "<cboOrder>p.ProductNumber</cboOrder>");
        Assert.Equal(new[] { "P-26011", "P-26012" }, gasColumn(rs, "ProductNumber"));
        Assert.Equal(new[] { "40", "100" }, gasColumn(rs, "SumTurnover"));
        rs = mrsRun(oClientInfo, "TurnoverCustGr", Year2019 + "<cboOrder>p.CustomerGroupName</cboOrder>");
        Assert.Equal(new[] { "Fachhandel", "Industrie" }, gasColumn(rs, "CustomerGroupName"));
        Assert.Equal(new[] { "25", "30" }, gasColumn(rs, "RevenuePercent"));
        rs = mrsRun(oClientInfo, "TurnoverDivisions", Year2019 + "<cboOrder>c.DivisionID</cboOrder>");
        Assert.Equal(new[] { "140" }, gasColumn(rs, "SumTurnover"));
        Assert.Equal(new[] { "40" }, gasColumn(rs, "SumRevenue"));
        rs = mrsRun(oClientInfo, "TurnoverProductVariants", Year2019 + "<cboOrder>1</cboOrder>");
        Assert.Equal(new[] { "rot", "blau", "keine Variante" }, gasColumn(rs, "VariantDesc"));
        Assert.Equal(new[] { "30", "10", "100" }, gasColumn(rs, "TurnOver"));
    }

    // 125 CRM sales lists: the customers of a sales district and of a tour, the members of a
    // visit group (an address without one is left out), and lost opportunities per loss reason.
    [Fact]
    public void CrmSalesListsGroupCustomersByDistrictTourVisitGroupAndLossReason()
    {
        var oClientInfo = goSession();
        const string sOrder = "<cboOrder>tdCustomers.CustomerNumber</cboOrder>";
        var rs = mrsRun(oClientInfo, "DistrictsCustsList", sOrder);
        Assert.Equal(new[] { "K-26031", "K-26032" }, gasColumn(rs, "CustomerNumber"));
        Assert.Equal(new[] { "2601", "2601" }, gasColumn(rs, "RptGroupSalesDistrictID"));
        Assert.Equal(new[] { "Kiel", "Husum" }, gasColumn(mrsRun(oClientInfo, "ToursCustsList", sOrder), "City"));
        rs = mrsRun(oClientInfo, "VisitGroupMembers", "<cboVisitGroup>2601</cboVisitGroup>");
        Assert.Equal(new[] { "A-26031" }, gasColumn(rs, "AddressNumber"));
        Assert.Equal(new[] { "Bezirk Nord" }, gasColumn(rs, "SalesDistrictDesc"));
        rs = mrsRun(oClientInfo, "OpportunitiesLossReason", "");
        Assert.Equal(new[] { "Preis zu hoch", "Lieferzeit" }, gasColumn(rs, "LossReasonDesc"));
        Assert.Equal(new[] { "2", "1" }, gasColumn(rs, "LossCount"));
    }

    // 129 purchase order lists: the order journal lists the orders (output states 1, 3, 7) of the
    // suppliers asked for with their positions' turnover; the invoice journal one row a tax key
    // of the invoices (output state 4) of the year.
    [Fact]
    public void PurchaseOrderJournalsListOrdersAndInvoiceTaxes()
    {
        var oClientInfo = goSession();
        var rs = mrsRun(oClientInfo, "OrderJournal", "<cboPrintMode>1</cboPrintMode><txtSupplierFromExt>26001</txtSupplierFromExt>" +
            "<txtSupplierToExt>26002</txtSupplierToExt><cboOrder>1</cboOrder>");
        Assert.Equal(new[] { "2600051" }, gasColumn(rs, "EntityPurchaseOrders"));
        Assert.Equal(new[] { "70" }, gasColumn(rs, "InternalTurnover"));
        rs = mrsRun(oClientInfo, "InvoiceJournal", "<cboPrintMode>1</cboPrintMode><cboYear>2019</cboYear>");
        Assert.Equal(new[] { "R-26052" }, gasColumn(rs, "OrderNumber"));
        Assert.Equal(new[] { "36" }, gasColumn(rs, "TaxBase"));
        Assert.Equal(new[] { "42,84" }, gasColumn(rs, "SumGross"));
    }

    // 118: the forms to print for a sales order are those configured for its order type and its
    // customer group; the imported form's sections are written with the user who created them.
    [Fact]
    public void FormsToPrintFollowTheCustomerGroupAndImportedSectionsKeepTheirCreator()
    {
        var oClientInfo = goSession();
        Assert.Equal("6601", ToolFunctions.gsGetFormsToPrint(oClientInfo, "2600061", "Sales"));
        DataMethods2.glDBDelete(oClientInfo, "tdPrintFormsSettings", "FormID IN (SELECT FormID FROM tdPrintForms WHERE FormDesc='Import 26')");
        DataMethods2.glDBDelete(oClientInfo, "tdPrintForms", "FormDesc='Import 26'");
        var oXML = new dorrador.Sys.Xml.XmlDocument();
        Assert.True(oXML.loadXML(Form.gsFormExport(oClientInfo, 6601)));
        Assert.True(Form.gbFormImport(oClientInfo, oXML, 0, false, "Import 26"));
        string sMembers = "MemberID IN (SELECT s.MemberID FROM tdPrintFormsSettings s INNER JOIN tdPrintForms f ON f.FormID=s.FormID WHERE f.FormDesc='Import 26')";
        Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdPrintFormMembers", sMembers + " AND UserInitials='ADM'"));
    }

    // 043: the server process (by its tsServerProcesses row) collects the bills a part goes into,
    // directly and through another bill; the report lists them with the direct one marked.
    [Fact]
    public void FinalProductUsageProcessCollectsTheBillsAPartGoesInto()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='FinalProductUsage'");
        int lCount = 0, lItem = 0;
        bool bEnd = false;
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "FinalProductUsage", "2600011", ref lCount));
        while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, "FinalProductUsage", ref bEnd, ref lItem));
        Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "FinalProductUsage", false));
        var rs = mrsRun(oClientInfo, "FinalProductUsage", "<cboOrder>tdComponents.ComponentNumber</cboOrder>");
        Assert.Equal(new[] { "S-26093", "S-26094" }, gasColumn(rs, "ComponentNumber"));
        Assert.Equal(new[] { "-1", "0" }, gasColumn(rs, "HIDDENIsDirectIn"));
    }

    // 066's menu handlers by their system-event rows: the sales orders' context menu offers the
    // smart report linked to them, the data menu does not; the workplace tree's report node
    // lists the menu smart report but no empty report group.
    [Fact]
    public void PrintMenuHandlersOfferTheLinkedSmartReports()
    {
        var oClientInfo = goSession();
        var oDyn = new dorrador.Sys.Tools.DynamicObject();
        oDyn.set_Prop("Type", -1);
        oDyn.set_Prop("Desc", "Neu");
        oDyn.set_Prop("Data", "New");
        oDyn.set_Prop("EntityName", "SalesOrders");
        Assert.True(SysEvents.gbRaiseAfterEventObject(oClientInfo, "EntityMethod", "BuildMenuCombo", "", oDyn));
        Assert.Equal("New;SmartReportPrint_2600101", oDyn.get_sProp("Data"));
        Assert.Equal("Neu;Auftragsliste 26", oDyn.get_sProp("Desc"));
        oDyn.set_Prop("Type", 0);
        oDyn.set_Prop("Data", "New");
        Assert.True(SysEvents.gbRaiseAfterEventObject(oClientInfo, "EntityMethod", "BuildMenuCombo", "", oDyn));
        Assert.Equal("New", oDyn.get_sProp("Data"));

        var oNodes = dorraDor.FrontendSystem.Permission.Workplace.goGetMainTreeNodes(oClientInfo, "MIS_CustomReports", "", "");
        var asIDs = new System.Collections.Generic.List<string>();
        foreach (dorrador.FrontendSystem.AspTools.AspTreeViewNode oNode in oNodes) asIDs.Add(oNode.sID);
        Assert.Contains("MIS_CustomReport_SR_2600101", asIDs);
        Assert.DoesNotContain("MIS_CustomReportGroup_2601", asIDs);
    }

    // 042: the text positions of a production order (038 reads them beside material, component
    // and work-process positions); the material position is left out.
    [Fact]
    public void ProductionOrderTextReportListsOnlyTheTextPositions()
    {
        var oClientInfo = goSession();
        var rs = mrsRun(oClientInfo, "ProductionOrderPosText", "<txtOrderNumber>2600111</txtOrderNumber>");
        Assert.Equal(new[] { "2600112" }, gasColumn(rs, "ProductionOrderPosID"));
        Assert.Equal(new[] { "4" }, gasColumn(rs, "ComponentPosTypeID"));
    }

    // 126 support lists: the cases of an address handled by a user, with state, priority and the
    // handler's name; the cases per supplier.
    [Fact]
    public void SupportListsShowCasesWithStatePriorityAndSupplier()
    {
        var oClientInfo = goSession();
        var rs = mrsRun(oClientInfo, "SupportCases", "<cboOrder>CaseNumber</cboOrder><txtAddressFromExt>A-26031</txtAddressFromExt>" +
            "<txtAddressToExt>A-26031</txtAddressToExt><txtHandlingUser>ADM</txtHandlingUser>");
        Assert.Equal(new[] { "SC-26121" }, gasColumn(rs, "CaseNumber"));
        Assert.Equal(new[] { "Offen 26" }, gasColumn(rs, "CaseStateDesc"));
        Assert.Equal(new[] { "Dringend 26" }, gasColumn(rs, "Priority"));
        Assert.Equal(new[] { "Administrator" }, gasColumn(rs, "UserDesc"));
        rs = mrsRun(oClientInfo, "SupplierCases", "<cboOrder>CaseNumber</cboOrder>");
        Assert.Equal(new[] { "SC-26121", "SC-26122" }, gasColumn(rs, "CaseNumber"));
        Assert.Equal(new[] { "2600001", "2600001" }, gasColumn(rs, "rptGroupValue"));
        // a sort field that is not a column of the report is dropped
        Assert.Equal(new[] { "SC-26121", "SC-26122" }, gasColumn(mrsRun(oClientInfo, "SupplierCases", "<cboOrder>Fallnummer</cboOrder>"), "CaseNumber"));
    }

    // 128 purchase history of a supplier: its orders (gross sum, internal value) and the products
    // bought in them.
    [Fact]
    public void PurchaseHistoryListsASuppliersOrdersAndProducts()
    {
        var oClientInfo = goSession();
        const string sDialog = "<txtSupplier>2600001</txtSupplier><cboOrderType>2</cboOrderType>";
        var rs = mrsRun(oClientInfo, "SupplierOrders", sDialog + "<cboOrder>h.OrderNumber</cboOrder>");
        Assert.Equal(new[] { "B-26051" }, gasColumn(rs, "OrderNumber"));
        Assert.Equal(new[] { "83,3" }, gasColumn(rs, "OrderSum"));
        Assert.Equal(new[] { "70" }, gasColumn(rs, "InternalSum"));
        rs = mrsRun(oClientInfo, "SupplierProducts", sDialog + "<cboOrder>h.OrderNumber,hp.OrderPosID</cboOrder>");
        Assert.Equal(new[] { "P-26011", "P-26012" }, gasColumn(rs, "ProductNumber"));
        Assert.Equal(new[] { "2", "1" }, gasColumn(rs, "Quantity"));
    }

    // 134 contract list: a customer's contracts sorted by number, with type and period.
    [Fact]
    public void ContractListShowsACustomersContracts()
    {
        var oClientInfo = goSession();
        var rs = mrsRun(oClientInfo, "Lists", "<cboSort>0</cboSort><chkShowActive>1</chkShowActive>" +
            "<txtCustomerFromExt>K-26031</txtCustomerFromExt><txtCustomerToExt>K-26031</txtCustomerToExt>");
        Assert.Equal(new[] { "V-26131", "V-26132" }, gasColumn(rs, "ContractNumber"));
        Assert.Equal(new[] { "WART26", "WART26" }, gasColumn(rs, "ContractTypeName"));
        Assert.Equal(new[] { "Nordkunde", "Nordkunde" }, gasColumn(rs, "Matchcode"));
    }

    // 041 employee list (by its new row): the employees of a group with their agency; the exit
    // option keeps only those still employed.
    [Fact]
    public void EmployeeListShowsAGroupsEmployeesAndLeavesOutThoseWhoLeft()
    {
        var oClientInfo = goSession();
        const string sDialog = "<cboGroup>0</cboGroup><cboOrder>1</cboOrder><txtEmployeeGroup>MONT26</txtEmployeeGroup>";
        var rs = mrsRun(oClientInfo, "Employees", sDialog);
        Assert.Equal(new[] { "M-26141", "M-26142" }, gasColumn(rs, "EmployeeNumber"));
        Assert.Equal(new[] { "Agentur 26", "Agentur 26" }, gasColumn(rs, "HiddenPSAName"));
        Assert.Equal(new[] { "M-26141" }, gasColumn(mrsRun(oClientInfo, "Employees", sDialog + "<cboExitDate>2</cboExitDate>"), "EmployeeNumber"));
    }
}
