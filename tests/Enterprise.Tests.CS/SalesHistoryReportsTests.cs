using static TestSession;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using Xunit;

// 135 SalesHistory reports: a report class is created by name from its tsReportingPage row, as the
// report engines do, and run through IRptInterface on the schema's rows (section 135).
public class SalesHistoryReportsTests
{
    static IRptInterface goReport(ClientInfo oClientInfo, string sReportingName)
    {
        string sClause = "ReportingName=" + DataTools.gsStr2Sql(sReportingName);
        return (IRptInterface)BasicFunctions.CreateObject(DataMethods.gsGetDBValue(oClientInfo, "BusinessComponent", "tsReportingPage", sClause),
            DataMethods.gsGetDBValue(oClientInfo, "BusinessTaskFullName", "tsReportingPage", sClause));
    }

    // CustomerOrders (document card): the customer's documents of the history, the gross sum where
    // the document was priced net.
    [Fact]
    public void DocumentCardListsTheCustomersDocumentsWithTheirGrossSum()
    {
        var oClientInfo = goSession();
        var oRpt = goReport(oClientInfo, "CustomerOrders");
        string sParams = "<DlgParams><txtCustomer>13501</txtCustomer><txtCustomerExt>K-13501</txtCustomerExt><chkAllDivisions>-1</chkAllDivisions></DlgParams>";
        Assert.Contains("K-13501", oRpt.gsGetRptCaption(oClientInfo, sParams));
        Assert.NotNull(oRpt.goGetRptHeader(oClientInfo, sParams));
        string sInfo = "";
        Assert.Equal(1, oRpt.glGetRptPageCount(oClientInfo, sParams, ref sInfo));
        var rs = oRpt.grsGetRptBody(oClientInfo, sParams, 1);
        // The body comes back read to its end (the type names were translated); engines start it over.
        rs.MoveFirst();
        Assert.False(rs.EOF);
        Assert.Equal("LS-13501", rs["OrderNumber"].sValue);
        Assert.Equal(119m, rs["OrderSum"].cValue);
        rs.MoveNext();
        Assert.True(rs.EOF);
        // Without a customer the card shows nothing.
        Assert.Equal(0, oRpt.glGetRptPageCount(oClientInfo, "<DlgParams></DlgParams>", ref sInfo));
    }
}
