/*
 * Runs the CreatePurchaseProposals server process over a product number range, as the server
 * would, and checks the proposals and the batch it writes. msRun clears a leftover lock, starts
 * the process with its dialog-parameter XML, calls gbProcessItems until the process reports its
 * end, closes it, and returns the result string the process leaves in the client values. mRemove
 * deletes the three test products and every row hanging on them. It runs before the test and again
 * in finally, so each run starts and ends without them.
 */
using static TestSession;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// 120 proposal run by its tsServerProcesses row (CreatePurchaseProposals): the products of the
// range below their reorder level get a purchase proposal of the missing quantity for their
// supplier, in one new batch; a range without need answers so and leaves no batch.
public class PurchaseProposalRunTests
{
    const string Process = "CreatePurchaseProposals";

    static string msRun(ClientInfo oClientInfo, string sFrom, string sTo)
    {
        // Removing this process's ServerProcess lock row first means a lock left by an aborted
        // earlier run is not in the way of the start.
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='" + Process + "'");
        int lCount = 0, lItem = 0;
        bool bEnd = false;
        // The date keeps the disposition window open far ahead. gbStartServerProcess fills lCount
        // by ref, and on failure the client's error text becomes the assertion message.
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, Process, "<DlgParams><txtDispositionTo>31.12.2036</txtDispositionTo><txtProductFromExt>" + sFrom +
            "</txtProductFromExt><txtProductToExt>" + sTo + "</txtProductToExt></DlgParams>", ref lCount), oClientInfo.oErrors.sErrText());
        while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, Process, ref bEnd, ref lItem));
        Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, Process, false));
        // The result string holds its parts separated by "$;$", starting with OK or ERROR.
        return ClientValues.gsGetClientValue(oClientInfo, "CreatePurchaseProposalsResult", "");
    }

    static void mRemove(ClientInfo oClientInfo)
    {
        // Batches are deleted first, because the subquery finds them through the proposal rows
        // that the next statement removes.
        foreach (string s in new[] { "DELETE FROM tdPurchaseProposalBatches WHERE BatchID IN (SELECT BatchID FROM tdPurchaseProposals WHERE ProductID BETWEEN 3700011 AND 3700013)",
            "DELETE FROM tdPurchaseProposals WHERE ProductID BETWEEN 3700011 AND 3700013", "DELETE FROM tdProductStockInfo WHERE ProductID BETWEEN 3700011 AND 3700013",
            "DELETE FROM tdProductSuppliers WHERE ProductID BETWEEN 3700011 AND 3700013", "DELETE FROM tdProducts WHERE ProductID BETWEEN 3700011 AND 3700013",
            "DELETE FROM tsClientValues WHERE ClientID='" + ClientID + "' AND ValueName IN ('CreatePurchaseProposalsResult', 'ProposalParams')" })
            DataMethods2.glDBExecute(oClientInfo, s);
    }

    /// <summary>
    /// mRemove uses this to limit the client-value delete to this one client's rows.
    /// </summary>
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";

    [Fact]
    public void ProductsBelowTheirReorderLevelGetProposalsOfTheMissingQuantity()
    {
        var oClientInfo = goSession();
        mRemove(oClientInfo);
        try
        {
            // The reorder levels (StockNotification) are 10, 20 and 5.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit, ProductType, PurchaseProposalType, StockNotification) VALUES " +
                "(3700011, 'P-37011', 'Schraube 37', 'Stk', 0, 1, 10), (3700012, 'P-37012', 'Mutter 37', 'Stk', 0, 1, 20), (3700013, 'P-37013', 'Scheibe 37', 'Stk', 0, 1, 5)");
            // Product 3700013 gets no supplier row.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductSuppliers (ProductID, SupplierID, Price) VALUES (3700011, 9661, 1.5), (3700012, 9661, 0.5)");
            // Product 3700012 gets no stock row.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductStockInfo (ProductID, VariantID, DivisionNr, Stock) VALUES (3700011, 0, 1, 4), (3700013, 0, 1, 8)");

            string sResult = msRun(oClientInfo, "P-37011", "P-37013");
            Assert.StartsWith("OK$;$", sResult);
            // The counts after the batch ID say two proposals were made.
            Assert.EndsWith("$;$2$;$0$;$Es wurden 2 Bestellvorschläge erzeugt.", sResult);
            int lBatchID = DataMethods.glGetDBValue(oClientInfo, "BatchID", "tdPurchaseProposals", "ProductID=3700011", 0);
            // Cutting the string at "$;$2$;$0" leaves "OK$;$" plus the batch ID, which must be the
            // batch that holds the proposal for 3700011.
            Assert.Equal("OK$;$" + lBatchID, sResult.Substring(0, sResult.IndexOf("$;$2$;$0")));
            // Level 10 less stock 4 gives 6.
            Assert.Equal(6m, DataMethods.gcGetDBValue(oClientInfo, "BaseQuantity", "tdPurchaseProposals", "ProductID=3700011", 0));
            // With no stock row, 3700012 needs its whole level of 20, in the same batch and for
            // supplier 9661.
            Assert.Equal(20m, DataMethods.gcGetDBValue(oClientInfo, "BaseQuantity", "tdPurchaseProposals", "ProductID=3700012 AND BatchID=" + lBatchID, 0));
            Assert.Equal(9661, DataMethods.glGetDBValue(oClientInfo, "SupplierID", "tdPurchaseProposals", "ProductID=3700012", 0));
            // Stock 8 is above level 5, so 3700013 gets no proposal.
            Assert.False(DataMethods.gbDBExists(oClientInfo, "ProposalID", "tdPurchaseProposals", "ProductID=3700013"));

            // Stocked above its level, the third product alone gives nothing to buy: no batch stays.
            int lBatches = DataMethods.glGetDBCount(oClientInfo, "tdPurchaseProposalBatches");
            Assert.Equal("ERROR$;$Aufgrund der gewählten Einschränkungen konnte kein Bestellbedarf ermittelt werden!", msRun(oClientInfo, "P-37013", "P-37013"));
            Assert.Equal(lBatches, DataMethods.glGetDBCount(oClientInfo, "tdPurchaseProposalBatches"));
        }
        finally { mRemove(oClientInfo); }
    }
}
