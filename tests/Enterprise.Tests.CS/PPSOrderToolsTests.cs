using static TestSession;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// 117 PPS.PPSOrderTools: its server processes run by name from tsServerProcesses on the rows of
// section 117 in db/schema.sql, from the session that a successful login leaves.
public class PPSOrderToolsTests
{
    [Fact]
    public void TheImmediatelyProducibleQuantityIsLimitedByTheStockOfTheMaterial()
    {
        var oClientInfo = goSession();
        ClientValues.gbClearClientValueList(oClientInfo, "OrderEditOrderList");
        ClientValues.gsAddClientValueListItem(oClientInfo, "OrderEditOrderList", "11701");

        const string sProcess = "CalculatePPSOrderImmediatelySize";
        int lCount = 0, lItem = 0;
        bool bEnd = false;
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, sProcess, "", ref lCount));
        try
        {
            while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, sProcess, ref bEnd, ref lItem));
        }
        finally
        {
            Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, sProcess, false));
        }

        // 10 in stock at 2.5 a unit make 4; the open quantity (10 ordered, 4 done) would allow 6.
        Assert.Equal(4m, DataMethods.gcGetDBValue(oClientInfo, "MaxImmediatelySize", "tdPPSOrders", "PPSOrderID=11701"));
    }
}
