using System.Data;
using dorrador.FrontendSystem.AspReports;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using Xunit;

// 071 SmartReport engine: report 9001 of the schema (a page header with a label, a position block
// fed by the Leadlists report page, rows with a data label and a barcode field of 070, an image
// field showing document 8001).
public class ReportEngineTests
{
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";

    static ClientInfo goSession()
    {
        using (var cnn = DBConnection.GetConnection("Data Source=pgsql:127.0.0.1;Initial Catalog=enterprise;User ID=enterprise;Password=enterprise"))
        {
            cnn.Open();
            var cmd = DBConnection.GetCommand("UPDATE tsClients SET LastAccess=GETDATE() WHERE ClientID=@ClientID", cnn);
            var oParam = DBConnection.GetParameter("@ClientID", SqlDbType.NVarChar, 40);
            oParam.Value = ClientID;
            cmd.Parameters.Add(oParam);
            cmd.ExecuteNonQuery();
        }
        return ClientLogin.goGetClientInfo(ClientID, "");
    }

    // Saving a section's values with the main-data-source flag off leaves the report's main
    // section as it is.
    [Fact]
    public void SectionSavedWithoutTheMainDataSourceFlagKeepsTheReportsMainSection()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdSmartReportSections", "ReportID=3100010");
        DataMethods2.glDBDelete(oClientInfo, "tdSmartReports", "ReportID=3100010");
        try
        {
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSmartReports (ReportID, ReportDesc, ReportWidth, ReportHeight) VALUES (3100010, 'Leads 31', 210, 297)");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSmartReportSections (SectionID, ReportID, SectionDesc, SectionHeight, PosIndex, SectionType, ParentSectionID, DataSource, IsMainDataSource, GUID) VALUES " +
                "(3100011, 3100010, 'Kopf', 20, 1, 2, 0, NULL, 0, 'sr-3100011'), (3100012, 3100010, 'Leads', 0, 2, 5, 0, '2;Leadlists', -1, 'sr-3100012')");
            var oValues = new dorrador.Sys.Tools.DynamicObject();
            oValues.set_Prop("SectionDesc", "Kopfzeile");
            oValues.set_Prop("IsMainDataSource", false);
            Assert.True(SmartReportTools.SectionTools.gbSaveSectionDetailValues(oClientInfo, 3100010, 3100011, oValues), oClientInfo.oErrors.sErrText());
            Assert.Equal("Kopfzeile", DataMethods.gsGetDBValue(oClientInfo, "SectionDesc", "tdSmartReportSections", "SectionID=3100011"));
            Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "IsMainDataSource", "tdSmartReportSections", "SectionID=3100012"));
        }
        finally
        {
            DataMethods2.glDBDelete(oClientInfo, "tdSmartReportSections", "ReportID=3100010");
            DataMethods2.glDBDelete(oClientInfo, "tdSmartReports", "ReportID=3100010");
        }
    }

    [Fact]
    public void ReportPageObjectComesFromItsReportingPageRow()
    {
        var oClientInfo = goSession();
        var oRpt = SmartReportTools.goGenerateReportPageObject(oClientInfo, "Leadlists");
        Assert.Equal("dorrador.BusinessTasks.Reporting.CRMMainLists.Leadlists", oRpt.GetType().FullName);
        var rs = oRpt.grsGetRptBody(oClientInfo, "<DlgParams></DlgParams>", 1);
        Assert.Equal("L-0001", rs["Leadnummer"].sValue);
    }

    [Fact]
    public void SmartReportRendersSectionsAndRowsOfItsReportDataSourceToHtml()
    {
        var oClientInfo = goSession();
        var oReport = new SmartReport();
        Assert.True(oReport.bInitReport(oClientInfo, 9001, false));
        string sHtml = oReport.gsGetHTML(true);
        Assert.Contains("Leadliste", sHtml);
        Assert.Contains("L-0001", sHtml);
        Assert.Contains("L-0002", sHtml);
        Assert.Contains("data:image/bmp;base64,", sHtml);
        Assert.Matches("id=\"9205\"[^>]*>\\s*<img\\s+src=\"[^\"]+\"", sHtml);
        Assert.Matches("id=\"9204\"[^>]*>2</div>", sHtml);
    }

    // The Excel copy (one table row per drawn section, one cell per field) is handed on as a client
    // value; the PDF is made from the report's HTML by 066 FrontendApp.Print.
    [Fact]
    public void SmartReportGivesItsRowsToExcelAndPrintsToPdf()
    {
        var oClientInfo = goSession();
        var oReport = new SmartReport();
        Assert.True(oReport.bInitReport(oClientInfo, 9001, false));
        var oPDF = oReport.goGetPDF();
        Assert.Equal("%PDF", System.Text.Encoding.ASCII.GetString(oPDF.oPDFStream(), 0, 4));
        string sExcel = ClientValues.gsGetClientValue(oClientInfo, "Report_HTML_SmartReport_9001");
        Assert.StartsWith("<table border=1>", sExcel);
        Assert.Matches("<tr><td>(?:(?!</tr>).)*L-0001(?:(?!</tr>).)*</td></tr>", sExcel);
    }

    // The position block's report data source takes the parameters stored for the client per
    // section: the lead state filter leaves one lead, and the footer's count follows it.
    [Fact]
    public void SectionParametersFilterTheRowsAndTheFooterCountsThem()
    {
        var oClientInfo = goSession();
        ClientValues.gbSetClientValue(oClientInfo, "SmartReportDataParams_9102", "<DlgParams><txtLeadState>2</txtLeadState></DlgParams>");
        try
        {
            var oReport = new SmartReport();
            Assert.True(oReport.bInitReport(oClientInfo, 9001, false));
            string sHtml = oReport.gsGetHTML(true);
            Assert.Contains("L-0002", sHtml);
            Assert.DoesNotContain("L-0001", sHtml);
            Assert.Matches("id=\"9204\"[^>]*>1</div>", sHtml);
        }
        finally
        {
            ClientValues.gbSetClientValue(oClientInfo, "SmartReportDataParams_9102", "");
        }
    }

    // 137: the open target stocks, created through the engine from their reporting page: stock
    // against target per product and warehouse; chkOnlyOpen keeps those below their target.
    [Fact]
    public void TargetStocksShowStockAgainstTargetAndOnlyOpenFilters()
    {
        var oClientInfo = goSession();
        // The stock rows again, since a stock check elsewhere rebuilds stock from its journal.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdStockWarehouses WHERE StockWarehouseID IN (9371,9372); DELETE FROM tdStockMain WHERE StockMainID IN (9371,9372); " +
                "INSERT INTO tdStockMain (StockMainID, ProductID, Quantity, Unit) VALUES (9371, 9371, 12, 'Stk'), (9372, 9372, 2, 'Stk'); " +
                "INSERT INTO tdStockWarehouses (StockWarehouseID, StockMainID, WarehouseID, WarehouseQuantity, WarehouseUnit) VALUES (9371, 9371, 9371, 12, 'Stk'), (9372, 9372, 9371, 2, 'Stk')");
        var oRpt = SmartReportTools.goGenerateReportPageObject(oClientInfo, "RptTargetStocksOpen");
        const string sRange = "<txtProductFromExt>P-9371</txtProductFromExt><txtProductToExt>P-9372</txtProductToExt>";
        var rs = oRpt.grsGetRptBody(oClientInfo, "<DlgParams>" + sRange + "</DlgParams>", 1);
        rs.MoveFirst(); // as the engine does after the body call
        Assert.Equal("P-9371", rs["ProductNumber"].sValue);
        Assert.Equal("12", rs["DisplayStock"].sValue);
        Assert.Equal("10", rs["DisplayTarget"].sValue);
        rs.MoveNext();
        Assert.Equal("P-9372", rs["ProductNumber"].sValue);
        rs = oRpt.grsGetRptBody(oClientInfo, "<DlgParams>" + sRange + "<chkOnlyOpen>1</chkOnlyOpen></DlgParams>", 1);
        rs.MoveFirst();
        Assert.Equal(1, rs.RecordCount);
        Assert.Equal("P-9372", rs["ProductNumber"].sValue);
        Assert.Equal("2", rs["DisplayStock"].sValue);
    }
}
