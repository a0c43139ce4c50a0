/*
 * Seeds one inventory with three positions and their serial-number and variant child rows, runs
 * bSetBalanceCount in mode 1, and reads back which counts were filled. Position 1200001 takes over
 * its system stock of 5, and each serial group takes its own value. Position 1200002 has a variant
 * at -1, and position 1200003 has a system stock of -2. Both stay without a count, and so do their
 * variants.
 */
using static TestSession;
using dorrador.BusinessTasks.Stock.StockInventory;
using dorrador.Sys.Data;
using Xunit;

// 149 InventoryEdit.bSetBalanceCount mode 1 (own IDs from 1200001): the system stock is taken
// over as the count, children first; a negative variant count or system stock leaves the
// position and its children uncounted.
public class InventoryTakeOverCountsTests
{
    [Fact]
    public void SystemStockIsTakenOverExceptBelowZero()
    {
        var oClientInfo = goSession();
        // Child rows are removed before the positions of inventory 1200001 so that the inserts
        // below start from nothing.
        foreach (string sTable in new[] { "tdInventoryPosSerialNumbers", "tdInventoryPosVariant" })
            DataMethods2.glDBDelete(oClientInfo, sTable, "PosID BETWEEN 1200001 AND 1200009");
        DataMethods2.glDBDelete(oClientInfo, "tdInventoryPos", "InventoryID=1200001");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdInventoryPos (PosID, InventoryID, InventoryPosID, ProductID, WarehouseID, BalanceSystem, BalanceCount) VALUES "
            + "(1200001, 1200001, 1, 1200001, 1200001, 5, NULL), (1200002, 1200001, 2, 1200002, 1200001, 4, NULL), (1200003, 1200001, 3, 1200003, 1200001, -2, NULL)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdInventoryPosSerialNumbers (PosID, PosVariantID, IdentGroup, BalanceSystem) VALUES (1200001, 0, 1, 2), (1200001, 0, 2, 3)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdInventoryPosVariant (PosID, PosVariantID, BalanceSystem) VALUES (1200002, 1, 5), (1200002, 2, -1)");

        // Mode 1 with inventory and warehouse ID both 1200001; the call must report success even
        // though two positions stay uncounted.
        Assert.True(new InventoryEdit().bSetBalanceCount(oClientInfo, 1, 1200001, 1200001));
        Assert.Equal(5m, DataMethods.gcGetDBValue(oClientInfo, "BalanceCount", "tdInventoryPos", "PosID=1200001", -1m));
        Assert.Equal(3m, DataMethods.gcGetDBValue(oClientInfo, "BalanceCount", "tdInventoryPosSerialNumbers", "PosID=1200001 AND IdentGroup=2", -1m));
        // An empty string means BalanceCount is NULL: the variant at -1 keeps position 1200002
        // uncounted.
        Assert.Equal("", DataMethods.gsGetDBValue(oClientInfo, "BalanceCount", "tdInventoryPos", "PosID=1200002"));
        // Not even the variant with a system stock of 5 is counted, because its sibling is
        // negative.
        Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdInventoryPosVariant", "PosID=1200002 AND BalanceCount IS NOT NULL"));
        Assert.Equal("", DataMethods.gsGetDBValue(oClientInfo, "BalanceCount", "tdInventoryPos", "PosID=1200003"));
    }
}
