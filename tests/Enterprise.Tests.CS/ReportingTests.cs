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
