using static TestSession;
using System.Data;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using dorrador.Sys.Tools;
using Xunit;

// Report lists (124, 122, 123, 125, 126, 040, 043, 044): each report class is created by name from
// its tsReportingPage row, as the report engines do (071 SmartReportTools.goGenerateReportPageObject,
// 066 DataFunctions), and run through IRptInterface on the schema's rows.
public class ReportListsTests
{
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";

    // 124 CRMMainLists: the lead list with its result texts, filtered by the dialog's lead state.
    [Fact]
    public void LeadListListsLeadsWithResultTextAndFiltersByState()
    {
        var oClientInfo = goSession();
        var oRpt = goReport(oClientInfo, "Leadlists");
        string sInfo = "";
        Assert.Equal(1, oRpt.glGetRptPageCount(oClientInfo, "<DlgParams></DlgParams>", ref sInfo));
        Assert.Equal(12, oRpt.goGetRptHeader(oClientInfo, "<DlgParams></DlgParams>").gcolGetItems().Count());
        var rs = oRpt.grsGetRptBody(oClientInfo, "<DlgParams></DlgParams>", 1);
        Assert.Equal(new[] { "L-0001", "L-0002" }, gasColumn(rs, "Leadnummer"));
        Assert.Equal(new[] { "Gewonnen", "Offen" }, gasColumn(rs, "Ergebnis"));
        Assert.Equal(new[] { "Partner P", "" }, gasColumn(rs, "Partner"));
        rs = oRpt.grsGetRptBody(oClientInfo, "<DlgParams><txtLeadState>2</txtLeadState></DlgParams>", 1);
        Assert.Equal(new[] { "L-0002" }, gasColumn(rs, "Leadnummer"));
    }
    // 122 BaseLists: the customer list shows active customers by default; a customer group takes in
    // its subgroups (group tree) when asked to, and cboInActive=2 shows the inactive ones too.
    [Fact]
    public void CustomerListFiltersActiveAndTakesSubgroupsByTree()
    {
        var oClientInfo = goSession();
        var oRpt = goReport(oClientInfo, "CustomersList");
        const string sRange = "<txtCustomerFromExt>K-12211</txtCustomerFromExt><txtCustomerToExt>K-12213</txtCustomerToExt>";
        string sParams = "<DlgParams>" + sRange + "</DlgParams>";
        oRpt.goGetRptHeader(oClientInfo, sParams);
        string sInfo = "";
        Assert.Equal(1, oRpt.glGetRptPageCount(oClientInfo, sParams, ref sInfo));
        var rs = oRpt.grsGetRptBody(oClientInfo, sParams, 1);
        Assert.Equal(new[] { "K-12211", "K-12212" }, gasColumn(rs, "CustomerNumber"));
        Assert.Equal(new[] { "Müller GmbH", "Schmidt KG" }, gasColumn(rs, "Name1"));
        sParams = "<DlgParams>" + sRange + "<cboInActive>2</cboInActive><cboCustomerGroup>Handel</cboCustomerGroup><chkCustomerSubGroups>1</chkCustomerSubGroups></DlgParams>";
        Assert.Equal(new[] { "K-12211", "K-12213" }, gasColumn(oRpt.grsGetRptBody(oClientInfo, sParams, 1), "CustomerNumber"));
        sParams = "<DlgParams>" + sRange + "<cboInActive>2</cboInActive><cboCustomerGroup>Handel</cboCustomerGroup></DlgParams>";
        Assert.Equal(new[] { "K-12213" }, gasColumn(oRpt.grsGetRptBody(oClientInfo, sParams, 1), "CustomerNumber"));
    }
    // Every reporting page row of these parts reaches its report class by name.
    [Fact]
    public void EveryReportingPageRowCreatesItsReportClass()
    {
        var oClientInfo = goSession();
        var rs = DataMethods.grsGetDBRecordset(oClientInfo, "ReportingName", "tsReportingPage", "BusinessComponent LIKE 'dorrador.BusinessTasks.Reporting.%'", "", "ReportingName");
        int lCount = 0;
        for (; !rs.EOF; rs.MoveNext(), lCount++) Assert.NotNull(goReport(oClientInfo, rs["ReportingName"].sValue));
        Assert.True(lCount >= 87);
    }
}
