using static TestSession;
using System.Data;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using dorrador.Sys.Tools;
using Xunit;

// Report lists, part 2 (127-131, 133, 134, 136, 138, 139): a report class is created by name from
// its tsReportingPage row, as the report engines do, and run through IRptInterface on the schema's
// rows. (ReportListsTests creates every reporting page row's class, these parts' rows included.)
public class ReportLists2Tests
{
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";

    // 131 Reminders: the batch log counts the proposal rows of open batches and the reminders of
    // processed ones, for the batches of the chosen creator.
    [Fact]
    public void BatchLogCountsRowsPerBatchByStateAndCreator()
    {
        var oClientInfo = goSession();
        var oRpt = goReport(oClientInfo, "BatchesStack");
        string sParams = "<DlgParams><cboBatchState>0</cboBatchState><cboCreatorName>ADM</cboCreatorName></DlgParams>";
        string sInfo = "";
        Assert.Equal(1, oRpt.glGetRptPageCount(oClientInfo, sParams, ref sInfo));
        var rs = oRpt.grsGetRptBody(oClientInfo, sParams, 1);
        Assert.Equal(new[] { "Mahnlauf März" }, gasColumn(rs, "BatchDesc"));
        Assert.Equal(new[] { "2" }, gasColumn(rs, "Anzahl"));
        rs = oRpt.grsGetRptBody(oClientInfo, "<DlgParams><cboBatchState>1</cboBatchState></DlgParams>", 1);
        Assert.Equal(new[] { "Mahnlauf Februar" }, gasColumn(rs, "BatchDesc"));
        Assert.Equal(new[] { "1" }, gasColumn(rs, "Anzahl"));
    }

    // 127 PurchaseDispo: a generated order still to be reworked is marked "(!)", and as its sum
    // stays below the supplier's minimum order value, its short description says so.
    [Fact]
    public void GeneratedOrdersMarkReworkAndMissedMinimumOrderValue()
    {
        var oClientInfo = goSession();
        var oRpt = goReport(oClientInfo, "GeneratedOrders");
        var rs = oRpt.grsGetRptBody(oClientInfo, "<DlgParams><txtDispositionBatch>12701</txtDispositionBatch></DlgParams>", 1);
        Assert.Equal(new[] { "B-12701 (!)" }, gasColumn(rs, "OrderNumber"));
        Assert.Equal(new[] { "Kleinlieferant - Der Mindestbestellwert des Lieferanten wurde nicht erreicht." }, gasColumn(rs, "Matchcode"));
    }
}
