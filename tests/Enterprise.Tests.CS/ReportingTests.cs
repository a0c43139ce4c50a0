/*
 * Calls the static ReportingTools helpers directly with the session from goSession(). It checks
 * page counting, the percentage comparison, and the attribute columns added to a report's SQL
 * parts.
 */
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
        // 40 rows give 2 pages and 41 give 3, so the page size in the setting must be 20. Zero
        // rows give no page.
        Assert.Equal(2, ReportingTools.glGetRptPageCount(oClientInfo, 40));
        Assert.Equal(3, ReportingTools.glGetRptPageCount(oClientInfo, 41));
        Assert.Equal(0, ReportingTools.glGetRptPageCount(oClientInfo, 0));
    }

    [Fact]
    public void CompareGivesIncreaseOrPartAndZeroForNoBase()
    {
        // Without the flag the result is the increase: (150 - 120) / 120 = 25. With the flag it is
        // the share: 150 / 120 = 125. A base of 0 returns 0.
        Assert.Equal(25m, ReportingTools.gcCompare(150m, 120m, false));
        Assert.Equal(125m, ReportingTools.gcCompare(150m, 120m, true));
        Assert.Equal(0m, ReportingTools.gcCompare(150m, 0m, false));
    }

    // The attribute columns follow the fields (and group fields) the report passes, as their join
    // follows its tables.
    [Fact]
    public void AttributeColumnsAreAddedToTheReportsFields()
    {
        var oClientInfo = goSession();
        string sFields = "a.AddressID", sTables = "tdAddresses a", sGroupFields = "a.AddressID";
        // The three SQL parts are extended in place through ref. The original text must stay at
        // the start, with a LEFT JOIN added to the tables.
        ReportingTools.gAddAttributeColumns(oClientInfo, 1000, new clsRptHeader(), true, "a.AddressID", ref sFields, ref sTables, ref sGroupFields);
        Assert.StartsWith("a.AddressID", sFields);
        Assert.StartsWith("a.AddressID", sGroupFields);
        Assert.StartsWith("tdAddresses a LEFT JOIN", sTables);
    }
}
