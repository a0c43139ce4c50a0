using static TestSession;
using System.Data;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using Xunit;
using Lock = dorrador.BusinessTasks.Stock.StockLock.StockLock;

// 150 dorrador.BusinessTasks.Stock.StockLock on the database that db/setup.sh prepares, from the
// session that db/schema.sql holds as a successful login leaves it.
public class StockLockTests
{
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";

    // A fresh ClientInfo (and so an empty session cache) for the working session.

    // Warehouse 9101 with its sub-warehouse 9102 in the session's division; products 9201, 9202.
    static ClientInfo goPrepare()
    {
        var oClientInfo = goSession();
        Lock.gbResetLock(oClientInfo, 9101, "Warehouse");
        Lock.gbResetLock(oClientInfo, 9201, "Products");
        DataMethods2.glDBDelete(oClientInfo, "tdWarehouseDivisions", "WarehouseID IN (9101,9102)");
        DataMethods2.glDBDelete(oClientInfo, "tdWarehouses", "WarehouseID IN (9101,9102)");
        DataMethods2.glDBDelete(oClientInfo, "tdProducts", "ProductID IN (9201,9202)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWarehouses(WarehouseID,WarehouseDesc,ParentID,MainParentID) VALUES (9101,'SL Main',0,NULL),(9102,'SL Sub',9101,9101)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWarehouseDivisions(WarehouseID,DivisionID) VALUES (9101," + oClientInfo.oClientProperties.lDivisionNr + "),(9102," + oClientInfo.oClientProperties.lDivisionNr + ")");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProducts(ProductID,ProductNumber,ProductGroup) VALUES (9201,'SL-9201','SLG'),(9202,'SL-9202','SLG')");
        return oClientInfo;
    }

    [Fact]
    public void WarehouseLockBlocksSubWarehousesUntilReset()
    {
        var oClientInfo = goPrepare();
        int lLockID = Lock.glSetLock(oClientInfo, 9101, "Warehouse", "TRANSFER;RETURN", 9101);
        Assert.NotEqual(0, lLockID);
        Assert.Equal(lLockID, Lock.glGetLockID(oClientInfo, 9101, "Warehouse"));

        int lFound = 0;
        Assert.True(Lock.gbLocked(oClientInfo, "", 9102, 9201, ref lFound));
        Assert.Equal(lLockID, lFound);
        // A movement that names one of the lock's exclusions passes; any other is blocked.
        Assert.False(Lock.gbLocked(oClientInfo, "RETURN", 9102, 9201));
        Assert.True(Lock.gbLocked(oClientInfo, "SALE", 9101, 9202));

        Assert.True(Lock.gbResetLock(oClientInfo, 9101, "Warehouse"));
        Assert.Equal(0, Lock.glGetLockID(oClientInfo, 9101, "Warehouse"));
        Assert.False(Lock.gbLocked(goSession(), "", 9102, 9201));
    }

    [Fact]
    public void ProductLockBlocksOnlyTheProductsInItsRange()
    {
        var oClientInfo = goPrepare();
        Assert.NotEqual(0, Lock.glSetLock(oClientInfo, 9201, "Products", "INVENTORY", 0, "SL-9201", "SL-9201", "*"));

        Assert.True(Lock.gbLocked(oClientInfo, "", 9102, 9201));
        Assert.False(Lock.gbLocked(oClientInfo, "", 9102, 9202));
        Lock.gbResetLock(oClientInfo, 9201, "Products");
    }

    // A range with only one bound given stays open at the other end.
    [Fact]
    public void ProductLockWithOneBoundLeavesTheOtherEndOpen()
    {
        var oClientInfo = goPrepare();
        Assert.NotEqual(0, Lock.glSetLock(oClientInfo, 9201, "Products", "INVENTORY", 0, "SL-9202", "", "*"));

        Assert.True(Lock.gbLocked(oClientInfo, "", 9102, 9202));
        Assert.False(Lock.gbLocked(oClientInfo, "", 9102, 9201));
        Lock.gbResetLock(oClientInfo, 9201, "Products");
    }
}
