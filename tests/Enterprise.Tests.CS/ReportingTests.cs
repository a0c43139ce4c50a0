using static TestSession;
using System.Data;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using Xunit;

// 108 BusinessTasks.Reporting.wfIRptInterface: the helpers the list reports (IRptInterface) page
// and compare with.
public class ReportingTests
{
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";

    [Fact]
    public void ReportPagesFollowTheReportPageSizeSetting()
    {
        var oClientInfo = goSession();
        Assert.Equal(2, ReportingTools.glGetRptPageCount(oClientInfo, 40));
        Assert.Equal(3, ReportingTools.glGetRptPageCount(oClientInfo, 41));
        Assert.Equal(0, ReportingTools.glGetRptPageCount(oClientInfo, 0));
    }

    [Fact]
    public void CompareGivesIncreaseOrPartAndZeroForNoBase()
    {
        Assert.Equal(25m, ReportingTools.gcCompare(150m, 120m, false));
        Assert.Equal(125m, ReportingTools.gcCompare(150m, 120m, true));
        Assert.Equal(0m, ReportingTools.gcCompare(150m, 0m, false));
    }
}
