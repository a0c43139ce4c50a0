using static TestSession;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using System.Linq;
using Xunit;

// The report rows of 042, 114, 138, 139, 140, 144 and 146 run as the report
// viewer runs them (ReportRowsTests.mrsRun) on the "26f" data of db/schema.sql (2037).
public class ReportRowsProductionStockShopTests
{
    static Recordset mrsRun(ClientInfo oClientInfo, string sReport, string sDialog) => ReportRowsTests.mrsRun(oClientInfo, sReport, sDialog);

    static string[] masColumn(Recordset rs, int lField)
    {
        var a = new System.Collections.Generic.List<string>();
        for (rs.MoveFirst(); !rs.EOF; rs.MoveNext()) a.Add(rs[lField].sValue);
        return a.ToArray();
    }

    // The sums of a group footer, as its cells read (after the first lSkip cells).
    static string[] masGroupFooter(ClientInfo oClientInfo, string sReport, string sDialog, object vntGroupValue, int lSkip)
    {
        IRptInterface oRpt = goReport(oClientInfo, sReport);
        string sParams = "<DlgParams><REPORT>" + sReport + "</REPORT>" + sDialog + "</DlgParams>", sInfo = "";
        oRpt.glGetRptPageCount(oClientInfo, sParams, ref sInfo);
        oRpt.grsGetRptBody(oClientInfo, sParams, 1);
        return oRpt.goGetRptGroupFooter(oClientInfo, sParams, vntGroupValue).gcolGetItems().Cast<clsRptFooterItem>().Skip(lSkip).Select(o => o.sDesc).ToArray();
    }

    // 042: the work-process bill sums the process's and its resource's times (fixed once, per
    // process by the proof quantity, per piece by the quantity); the order's positions, times and
    // wages are scaled from its 2 pieces to the printed 4; the back-order and release lists show the open
    // order (not the finalized one, and not before its end); 043's part usage, work processes and
    // work centers.
    [Fact]
    public void ProductionReportsSumTheTimesAndListTheOpenOrders()
    {
        var oClientInfo = goSession();
        const string sBill = "<txtComponentNumberFrom>S-26f1</txtComponentNumberFrom><txtComponentNumberTo>S-26f2</txtComponentNumberTo>" +
            "<chkShowTimes>-1</chkShowTimes><chkShowResources>-1</chkShowResources><txtStockProofQuantity>2</txtStockProofQuantity><cboTimeformat>1</cboTimeformat>";
        var rs = mrsRun(oClientInfo, "ManufacturingComponents", sBill);
        Assert.Equal(new[] { "26600001", "26600001", "26600002" }, gasColumn(rs, "RptGroupComponentID"));
        Assert.Equal(new[] { "8", "2", "2" }, gasColumn(rs, "CalcQuantity"));
        Assert.Equal(new[] { "", "Fräse 26f", "" }, gasColumn(rs, "Name2"));
        Assert.Equal(new[] { "", "94", "" }, gasColumn(rs, "TotalTime"));
        Assert.Equal(new[] { "", "14", "" }, gasColumn(rs, "TimePerUnit"));
        Assert.Equal(new[] { "94", "60", "20", "14" }, masGroupFooter(oClientInfo, "ManufacturingComponents", sBill, 26600001, 9));

        const string sOrder = "<txtOrderNumber>26600001</txtOrderNumber><txtOrderPrintQuantity>4</txtOrderPrintQuantity>";
        Assert.Equal(new[] { "16" }, gasColumn(mrsRun(oClientInfo, "ProductionOrderPosProdComp", sOrder), "CalcQuantity"));
        rs = mrsRun(oClientInfo, "ProductionOrderPosWorkprocess", sOrder);
        Assert.Equal(new[] { "4" }, gasColumn(rs, "CalcQuantity"));
        Assert.Equal(new[] { "26600001" }, gasColumn(rs, "WorkProcessID"));
        Assert.Equal(new[] { "240", "40" }, gasColumn(mrsRun(oClientInfo, "ProductionOrderPosWorkprocessTimes", sOrder), "TimeValue"));
        Assert.Equal(new[] { "50" }, gasColumn(mrsRun(oClientInfo, "ProductionOrderPosWorkprocessCosts", sOrder), "CostValue"));

        const string sLists = "<cboOrder>min(po.OrderNumber)</cboOrder><txtComponentNumberFromExt>S-26f1</txtComponentNumberFromExt><txtComponentNumberToExt>S-26f1</txtComponentNumberToExt>";
        rs = mrsRun(oClientInfo, "ProductionOrderBackOrderList", sLists + "<txtCheckDate>31.05.2037</txtCheckDate>");
        Assert.Equal(new[] { "26600001" }, gasColumn(rs, "EntityProductionOrders"));
        Assert.Equal(new[] { "2" }, gasColumn(rs, "StartQuantity"));
        Assert.Equal(new[] { "26600001" }, gasColumn(mrsRun(oClientInfo, "ProductionOrderReleaseList", sLists), "EntityProductionOrders"));
        // 043: the bills a part goes into with its quantity; the work processes of a number range.
        rs = mrsRun(oClientInfo, "ProductUsage", "<cboOrder>tdComponents.ComponentNumber</cboOrder><cboShowOption>0</cboShowOption>" +
            "<txtProductNumberFromExt>P-26011</txtProductNumberFromExt><txtProductNumberToExt>P-26011</txtProductNumberToExt>");
        Assert.Equal(new[] { "S-26093" }, gasColumn(rs, "ComponentNumber"));
        Assert.Equal(new[] { "3" }, gasColumn(rs, "Quantity"));
        rs = mrsRun(oClientInfo, "WorkProcesses", "<txtWorkProcessNumberFromExt>AG-26f1</txtWorkProcessNumberFromExt>" +
            "<txtWorkProcessNumberToExt>AG-26f1</txtWorkProcessNumberToExt><cboOrder>WorkProcessNumber</cboOrder>");
        Assert.Equal(new[] { "Fräsen 26f " }, gasColumn(rs, "Bezeichnung"));
        Assert.Equal(new[] { "AP-26f1" }, gasColumn(rs, "WorkCenterNumber"));
        rs = mrsRun(oClientInfo, "WorkCenters", "<txtWorkcenterFromExt>AP-26f1</txtWorkcenterFromExt><txtWorkcenterToExt>AP-26f1</txtWorkcenterToExt><cboOrder>WorkCenterNumber</cboOrder>");
        Assert.Equal(new[] { "Fräszentrum 26f " }, gasColumn(rs, "Bezeichnung"));
        var oList = goReport(oClientInfo, "ProductionOrderBackOrderList");
        string sInfo = "";
        Assert.Equal(0, oList.glGetRptPageCount(oClientInfo, "<DlgParams>" + sLists + "<txtCheckDate>15.05.2037</txtCheckDate></DlgParams>", ref sInfo));
    }

    // 042: the times of an order that has no positions are an empty report (its blank row).
    [Fact]
    public void TimesOfAnOrderWithoutPositionsAreAnEmptyReport()
    {
        var oClientInfo = goSession();
        Assert.Equal(new[] { "" }, gasColumn(mrsRun(oClientInfo, "ProductionOrderPosWorkprocessTimes", "<txtOrderNumber>26699999</txtOrderNumber>"), "TimeValue"));
    }

    // 138: the counting list of all variants lists a variant never counted with a book stock of
    // 0, each with its own supplier order number or else the product's; the import log lists the
    // lines the inventory import left in the client value. 137: the availability list sums a
    // product's needs and arrivals up to the date asked for.
    [Fact]
    public void StockReportsCountTheVariantsAndSumThePlannings()
    {
        var oClientInfo = goSession();
        var rs = mrsRun(oClientInfo, "ProductAvailList", "<txtProductFromExt>P-26f1</txtProductFromExt><txtProductToExt>P-26f2</txtProductToExt>" +
            "<txtDateTo>30.06.2037</txtDateTo><chkAllDivisions>-1</chkAllDivisions>");
        Assert.Equal(new[] { "P-26f1", "P-26f2" }, gasColumn(rs, "ProductNumber"));
        Assert.Equal(new[] { "5", "0" }, gasColumn(rs, "Disposals"));
        Assert.Equal(new[] { "3", "0" }, gasColumn(rs, "Additions"));

        rs = mrsRun(oClientInfo, "CountingList", "<txtInventory>26600001</txtInventory><cboOrder>tdProducts.ProductNumber</cboOrder>" +
            "<chkShowAllVariants>-1</chkShowAllVariants><chkShowSupplierPurchaseNumber>-1</chkShowSupplierPurchaseNumber><chkShowBalanceSystem>-1</chkShowBalanceSystem>");
        Assert.Equal(new[] { "Kappe 26f - Variante: rot 26f", "Variante: blau 26f" }, gasColumn(rs, "Matchcode"));
        Assert.Equal(new[] { "LN-26f3-rot", "LN-26f3" }, gasColumn(rs, "ProductPurchaseNumber"));
        Assert.Equal(new[] { "3", "0" }, gasColumn(rs, "BalanceSystem"));

        Assert.True(ClientValues.gbSetClientValue(oClientInfo, "StockInventoryImportLog", "Unbekannter Artikel;Lager 26f;P-26fx;2\r\nMenge fehlt;Lager 26f;P-26f3;"));
        rs = mrsRun(oClientInfo, "StockInventoryImportLog", "");
        Assert.Equal(new[] { "P-26fx", "P-26f3" }, gasColumn(rs, "Field2"));
        Assert.Equal(new[] { "Unbekannter Artikel", "Menge fehlt" }, gasColumn(rs, "Field4"));
        ClientValues.gbClearClientValue(oClientInfo, "StockInventoryImportLog");
    }

    // 043: the part usage with no sort chosen is sorted by its own columns.
    [Fact]
    public void PartUsageWithoutSortOrderIsSortedByItsOwnColumns()
    {
        var oClientInfo = goSession();
        var rs = mrsRun(oClientInfo, "ProductUsage", "<cboShowOption>0</cboShowOption><txtProductNumberFromExt>P-26011</txtProductNumberFromExt><txtProductNumberToExt>P-26011</txtProductNumberToExt>");
        Assert.Equal(new[] { "S-26093" }, gasColumn(rs, "ComponentNumber"));
    }

    // 139 and 144: the shop orders (from a shopping cart, of any type; the open ones not
    // completed), the web-shop orders (type 7, cart or not) and their products summed, the product
    // ratings of a period and their averages (made here: 084's test clears the product ratings);
    // the orders that redeemed a coupon's numbers (an unused number without one).
    [Fact]
    public void WebShopReportsListTheShopOrdersRatingsAndCouponOrders()
    {
        var oClientInfo = goSession();
        const string sMarch = "<chkAllDivisions>-1</chkAllDivisions><txtFromDate>01.03.2037</txtFromDate><txtToDate>31.03.2037</txtToDate>";
        var rs = mrsRun(oClientInfo, "OnlineShopOrders", sMarch + "<cboOrder>tdSalesOrders.OrderNumber</cboOrder>");
        Assert.Equal(new[] { "AU-26f3", "WS-26f1" }, gasColumn(rs, "OrderNumber"));
        Assert.Equal(new[] { "20", "100" }, gasColumn(rs, "Netto"));
        Assert.Equal(new[] { "WS-26f1" }, gasColumn(mrsRun(oClientInfo, "OnlineShopOpenOrders", sMarch + "<cboOrder>tdSalesOrders.OrderNumber</cboOrder>"), "OrderNumber"));
        rs = mrsRun(oClientInfo, "WPWebShopOrders", sMarch + "<cboOrder>tdSalesOrders.OrderNumber</cboOrder>");
        Assert.Equal(new[] { "WS-26f1", "WS-26f2" }, gasColumn(rs, "OrderNumber"));
        rs = mrsRun(oClientInfo, "WPOrderedProducts", "<chkAllDivisions>-1</chkAllDivisions><txtDateFrom>01.03.2037</txtDateFrom><txtDateTo>31.03.2037</txtDateTo>" +
            "<cboOrder>tdSalesOrderPos.ProductNumber</cboOrder>");
        Assert.Equal(new[] { "P-26f1", "P-26f2" }, gasColumn(rs, "ProductNumber"));
        Assert.Equal(new[] { "3", "1" }, masColumn(rs, 3));
        Assert.Equal(new[] { "130", "20" }, masColumn(rs, 5));
        // A sort field that is not one of the report's columns (a heading) leaves the products unsorted.
        Assert.Equal(new[] { "P-26f1", "P-26f2" }, gasColumn(mrsRun(oClientInfo, "WPOrderedProducts", "<chkAllDivisions>-1</chkAllDivisions><txtDateFrom>01.03.2037</txtDateFrom>" +
            "<txtDateTo>31.03.2037</txtDateTo><cboOrder>Menge</cboOrder>"), "ProductNumber").OrderBy(s => s));

        // Ratings of March 2037: P-26f1 rated 4 and 2, P-26f2 rated 5 (and 1 in April).
        DataMethods2.glDBDelete(oClientInfo, "tdRatings", "RatingID BETWEEN 26600001 AND 26600004");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdRatings (RatingID, EntityID, RecordID, AddressID, Rating, RatingDate) VALUES " +
            "(26600001, 2000, 26600001, 9470, 4, '2037-03-05'), (26600002, 2000, 26600001, 9470, 2, '2037-03-06'), " +
            "(26600003, 2000, 26600002, 9470, 5, '2037-03-07'), (26600004, 2000, 26600002, 9470, 1, '2037-04-01')");
        const string sRatings = "<txtDateFrom>01.03.2037</txtDateFrom><txtDateTo>31.03.2037</txtDateTo>";
        rs = mrsRun(oClientInfo, "WPRatings", sRatings + "<txtEntityID>2000</txtEntityID><cboOrder>RatingDate</cboOrder>" +
            "<txtProductNumberFromExt>P-26f1</txtProductNumberFromExt><txtProductNumberToExt>P-26f2</txtProductNumberToExt>");
        Assert.Equal(new[] { "4", "2", "5" }, gasColumn(rs, "Rating"));
        rs = mrsRun(oClientInfo, "RatingsAverage", sRatings + "<cboEntityID>2000</cboEntityID><cboOrder>RecordID</cboOrder>");
        Assert.Equal(new[] { "26600001", "26600002" }, gasColumn(rs, "EntityProducts"));
        Assert.Equal(new[] { "3", "5" }, gasColumn(rs, "Rate"));
        DataMethods2.glDBDelete(oClientInfo, "tdRatings", "RatingID BETWEEN 26600001 AND 26600004");

        rs = mrsRun(oClientInfo, "CouponSalesOrderList", "<txtCouponID>26600001</txtCouponID>");
        Assert.Equal(new[] { "GS-26f2", "GS-26f1" }, gasColumn(rs, "CouponNumber"));   // no order (NULL date) sorts first, as in SQL Server
        Assert.Equal(new[] { "", "WS-26f1" }, gasColumn(rs, "OrderNumber"));
    }

    // 146: the closing lists the last balance, the till's, counted and removed amounts, the cash
    // paid in and out since the last closing (not after it) and the new balance; its receipts'
    // turnover per tax rate leaves the order that is no financial document out.
    [Fact]
    public void TillClosingReportsListTheAmountsAndTaxesOfAClosing()
    {
        var oClientInfo = goSession();
        const string sClose = "<txtCloseID>26600002</txtCloseID>";
        var rs = mrsRun(oClientInfo, "POSClose", sClose);
        Assert.Equal(new[] { "10", "20", "30", "40", "50", "53", "56", "60" }, gasColumn(rs, "HiddenRowOrder"));
        Assert.Equal(new[] { "200", "450", "440", "-10", "100", "50", "20", "340" }, gasColumn(rs, "AmountEUR"));
        Assert.Equal(new[] { "50,00" }, masGroupFooter(oClientInfo, "POSClose", sClose, "AmountPayingIn;Einzahlungen;53", 1));

        rs = mrsRun(oClientInfo, "POSSalesTurnoverByTaxRates", sClose);
        Assert.Equal(new[] { "150", "10" }, gasColumn(rs, "TaxBaseOrder"));
        Assert.Equal(new[] { "178,5", "10,7" }, gasColumn(rs, "SumGrossOrder"));
        Assert.Equal(new[] { "160,00", "29,20", "189,20" }, masGroupFooter(oClientInfo, "POSSalesTurnoverByTaxRates", sClose, "EUR", 1));
        // its pages count the rows per tax rate (two), not the receipts' tax lines (three)
        string sInfo = "";
        oClientInfo.oSessionCache.gbSetValue("System", "MainSettings", "ReportPageSize", 1);
        Assert.Equal(2, goReport(oClientInfo, "POSSalesTurnoverByTaxRates").glGetRptPageCount(oClientInfo, "<DlgParams>" + sClose + "</DlgParams>", ref sInfo));

        rs = mrsRun(oClientInfo, "POSPayingInOut", "<txtDateFrom>01.06.2037</txtDateFrom><txtDateTo>02.06.2037</txtDateTo><txtPointOfSaleID>9460</txtPointOfSaleID>");
        Assert.Equal(new[] { "50", "-20" }, gasColumn(rs, "Amount"));
    }

    // 140 and 114: a blanket order's call-offs (by the date of the order that called off) and the
    // open blanket orders of a group with their open quantity and value (one fully delivered is
    // left out); the mailing log's refused mails of a period.
    [Fact]
    public void BlanketOrderAndMailingReportsListCallOffsOpenOrdersAndRefusedMails()
    {
        var oClientInfo = goSession();
        var rs = mrsRun(oClientInfo, "SalesBlanketOrder", "<txtBlanketOrderID>26600001</txtBlanketOrderID>");
        Assert.Equal(new[] { "02.05.2037", "01.06.2037" }, masColumn(rs, 1));
        Assert.Equal(new[] { "4", "6" }, masColumn(rs, 2));
        Assert.Equal(new[] { "AU-26f12", "" }, masColumn(rs, 4));
        rs = mrsRun(oClientInfo, "SalesOpenBlanketOrders", "<cboBlanketOrderGroup>Rahmen 26f</cboBlanketOrderGroup><chkOrderSubGroups>-1</chkOrderSubGroups>" +
            "<txtDateFrom>01.05.2037</txtDateFrom><txtDateTo>31.05.2037</txtDateTo>");
        Assert.Equal(new[] { "26600001" }, gasColumn(rs, "rptGroupValue"));
        Assert.Equal(new[] { "6" }, gasColumn(rs, "OpenState1"));
        Assert.Equal(new[] { "120" }, gasColumn(rs, "Price"));

        rs = mrsRun(oClientInfo, "OrderMailingLog", "<txtDateFrom>01.02.2037</txtDateFrom><txtDateTo>28.02.2037</txtDateTo><cboOrder>2</cboOrder><cboState>2</cboState>");
        Assert.Equal(new[] { "AU-26f3" }, gasColumn(rs, "OrderNumber"));
        Assert.Equal(new[] { "Keine E-Mail-Adresse 26f" }, gasColumn(rs, "ErrorText"));
    }

    // 071: at a workplace's start (its tsSysEvents row on Workplace/WorkplaceStart) the standard
    // report template under the application path is imported once with its menu entry; a newer
    // version replaces the imported report.
    [Fact]
    public void WorkplaceStartImportsTheStandardReportTemplateOnce()
    {
        var oClientInfo = goSession();
        string sDir = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "std26f");
        System.IO.Directory.CreateDirectory(sDir);
        System.IO.File.WriteAllText(System.IO.Path.Combine(sDir, "Auftragsliste26f.xml"), dorrador.FrontendSystem.AspReports.Export.gsGetSmartReportExport(oClientInfo, 2600101));
        oClientInfo.sAppPath = sDir;
        DataMethods2.glDBDelete(oClientInfo, "tsStandardSmartReports", "ReportName='Auftragsliste 26f'");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsStandardSmartReports (ReportName, VersionNumber, TemplatePath, AppCallEntityName, AppCallDataMenu) " +
            "VALUES ('Auftragsliste 26f', 1, 'Auftragsliste26f.xml', 'SalesOrders', -1)");
        try
        {
            Assert.True(dorrador.Sys.Main.SysEvents.gbRaiseBeforeEvent(oClientInfo, "Workplace", "WorkplaceStart"));
            int lReportID = DataMethods.glGetDBValue(oClientInfo, "ReportID", "tdStandardSmartReports", "ReportName='Auftragsliste 26f'");
            Assert.Equal("Auftragsliste 26", DataMethods.gsGetDBValue(oClientInfo, "ReportDesc", "tdSmartReports", "ReportID=" + lReportID));
            Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "ShowInDataMenu", "tdSmartReportAppCalls", "ReportID=" + lReportID));
            Assert.True(dorrador.Sys.Main.SysEvents.gbRaiseBeforeEvent(oClientInfo, "Workplace", "WorkplaceStart"));
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdStandardSmartReports", "ReportName='Auftragsliste 26f'"));

            DataMethods2.glDBExecute(oClientInfo, "UPDATE tsStandardSmartReports SET VersionNumber=2 WHERE ReportName='Auftragsliste 26f'");
            Assert.True(dorrador.Sys.Main.SysEvents.gbRaiseBeforeEvent(oClientInfo, "Workplace", "WorkplaceStart"));
            int lNewID = DataMethods.glGetDBValue(oClientInfo, "ReportID", "tdStandardSmartReports", "ReportName='Auftragsliste 26f' AND VersionNumber=2");
            Assert.NotEqual(lReportID, lNewID);
            Assert.False(DataMethods.gbDBExists(oClientInfo, "ReportID", "tdSmartReports", "ReportID=" + lReportID));
            Assert.True(DataMethods.gbDBExists(oClientInfo, "ReportID", "tdSmartReports", "ReportID=" + lNewID));
        }
        finally
        {
            DataMethods2.glDBDelete(oClientInfo, "tsStandardSmartReports", "ReportName='Auftragsliste 26f'");
            int lID = DataMethods.glGetDBValue(oClientInfo, "ReportID", "tdStandardSmartReports", "ReportName='Auftragsliste 26f'");
            string sMsg = "";
            if (lID > 0) dorrador.Sys.Main.EntitiesT.gbDeleteEntity(oClientInfo, "SmartReports", lID, ref sMsg);
            DataMethods2.glDBDelete(oClientInfo, "tdStandardSmartReports", "ReportName='Auftragsliste 26f'");
        }
    }

    // 042: the wages of a work step whose order has produced nothing yet stay as booked (25.00),
    // unscaled.
    [Fact]
    public void CostsOfAnOrderWithNothingProducedStayUnscaled()
    {
        var oClientInfo = goSession();
        string[] asCleanUp = { "DELETE FROM tdProductionOrderPositionCosts WHERE OrderPosCostID=4260001", "DELETE FROM tdProductionOrderPositions WHERE ProductionOrderPosID=4260001",
            "DELETE FROM tdProductionOrders WHERE ProductionOrderID=4260001" };
        foreach (string sSQL in asCleanUp) DataMethods2.glDBExecute(oClientInfo, sSQL);
        try
        {
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductionOrders (ProductionOrderID, OrderNumber, ComponentID, ComponentUnit, BaseUnit) VALUES (4260001, 'PA-42', 26600001, 'Stk', 'Stk')");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductionOrderPositions (ProductionOrderPosID, ProductionOrderID, PosIndex, ComponentPosID, ComponentPosTypeID, ReferenceKeyID, ComponentPosUnit, ComponentBaseQuantity) " +
                "VALUES (4260001, 4260001, 1, 26600002, 3, 26600001, 'Stk', 1)");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductionOrderPositionCosts (OrderPosCostID, ProductionOrderPosID, CostTypeID, CostValue) VALUES (4260001, 4260001, 26600001, 25)");
            var rs = mrsRun(oClientInfo, "ProductionOrderPosWorkprocessCosts", "<txtOrderPosID>4260001</txtOrderPosID><txtOrderPrintQuantity>4</txtOrderPrintQuantity>");
            Assert.Equal(new[] { "25" }, gasColumn(rs, "CostValue"));
        }
        finally
        {
            foreach (string sSQL in asCleanUp) DataMethods2.glDBExecute(oClientInfo, sSQL);
        }
    }
}
