/*
 * Drives the server process that computes how much of a PPS order can be produced at once: start
 * it, process items until the end flag is set, then close it. The process is started with empty
 * parameters, and the order it works on is handed over through the 'OrderEditOrderList' client
 * value list. The result is read back from the order's MaxImmediatelySize column. The second test
 * inserts its own order, with a stock position whose component quantity is zero, and deletes it
 * again in a finally block.
 */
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
        // Clearing the list first leaves this order as its only item.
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
            // Closing in finally, with false as the last argument, closes the process even when an
            // item's assert throws.
            Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, sProcess, false));
        }

        // 10 in stock at 2.5 a unit make 4; the open quantity (10 ordered, 4 done) would allow 6.
        Assert.Equal(4m, DataMethods.gcGetDBValue(oClientInfo, "MaxImmediatelySize", "tdPPSOrders", "PPSOrderID=11701"));
    }

    [Fact]
    public void AStockPositionWithoutComponentQuantityDoesNotLimitTheImmediatelyProducibleQuantity()
    {
        var oClientInfo = goSession();
        var oParams = new QueryParams("PPSOrderID", 11702);
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdPPSOrders (PPSOrderID, PPSOrderNumber, ProductID, OrderQuantity) VALUES (@PPSOrderID, 'PA-11702', 11712, 10)", oParams);
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdPPSOrderStates (PPSOrderID, State1, State3) VALUES (@PPSOrderID, 10, 4)", oParams);
        // The single position refers to product 11711 with ComponentQuantity 0; the expected 6
        // shows that such a position adds no stock limit.
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdPPSOrderPositions (PPSOrderPosID, PPSOrderID, PosIndex, ComponentPosTypeID, ReferenceKeyID, ComponentQuantity) VALUES (1170201, @PPSOrderID, 1, 2, 11711, 0)", oParams);
        try
        {
            ClientValues.gbClearClientValueList(oClientInfo, "OrderEditOrderList");
            ClientValues.gsAddClientValueListItem(oClientInfo, "OrderEditOrderList", "11702");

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

            // Only the open quantity (10 ordered, 4 done) limits it.
            Assert.Equal(6m, DataMethods.gcGetDBValue(oClientInfo, "MaxImmediatelySize", "tdPPSOrders", "PPSOrderID=11702"));
        }
        finally
        {
            // Positions and states are deleted before the order row they belong to.
            DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdPPSOrderPositions WHERE PPSOrderID=@PPSOrderID", oParams);
            DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdPPSOrderStates WHERE PPSOrderID=@PPSOrderID", oParams);
            DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdPPSOrders WHERE PPSOrderID=@PPSOrderID", oParams);
        }
    }
}
