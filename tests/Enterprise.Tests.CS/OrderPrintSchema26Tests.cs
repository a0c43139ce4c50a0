using static TestSession;
using dorrador.FrontendSystem.AspReports;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// Issue 26, the print tables of 066 and 069 (their sections in db/schema.sql): sales orders 2605001
// and 2605002 (order type 2605) printed through SmartReport 2605001 and print form 2605001, and
// server-printed in the "web" mode of ServerPrintPath.
public class OrderPrintSchema26Tests
{
    // 069 answers the report's cf_* fields: the delivery condition's description, the duty rate
    // number for the target country (a country row, else the product's own); none where source and
    // target share a country group. 071 adds the report's footer text, 069 fills its carry-over template.
    [Fact]
    public void SmartReportPrintsDeliveryConditionDutyRatesFooterAndCarryOver()
    {
        var oClientInfo = goSession();
        var oReport = new SmartReport();
        Assert.True(oReport.bInitReport(oClientInfo, 2605001, false));
        SmartReportFunctions.gbSetFixParamForAllSections(oClientInfo, oReport, "txtOrderID", "2605001");
        string sHtml = oReport.gsGetHTML();
        Assert.Contains("frei Haus 2605", sHtml);
        Assert.Contains("Zahlbar ohne Abzug 2605", sHtml);
        Assert.Contains("8471 30 00", sHtml);
        Assert.Contains("9405 10 00", sHtml);
        Assert.DoesNotContain("8471 00 00", sHtml);
        Assert.Equal("50.00 EUR Übertrag", oReport.oUserParams.get_sProp("OrderCarrierText", "").Replace(",", "."));

        oReport = new SmartReport();
        Assert.True(oReport.bInitReport(oClientInfo, 2605001, false));
        SmartReportFunctions.gbSetFixParamForAllSections(oClientInfo, oReport, "txtOrderID", "2605002");
        sHtml = oReport.gsGetHTML();
        Assert.Contains("P-2605001", sHtml);
        Assert.DoesNotContain("8471", sHtml);
        Assert.DoesNotContain("frei Haus", sHtml);
    }
}
