/*
 * Seeds three eBay auctions, each with a planning row under the same ID, and has a local
 * EbayTradingServer report listing 143000000002 as active and listing 143000000003 in an order.
 * The reset process is started by name, driven step by step until it reports its end and then
 * closed. Afterwards only planning 14301, whose listing 143000000001 appears in neither answer,
 * must be gone.
 */
using static TestSession;
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// 143 Sales.Ebay: the reset server process runs by name from its tsServerProcesses row (section 143
// of db/schema.sql). It asks eBay (the stand-in stubs/EbayTradingServer on 127.0.0.1) for the active
// listings and the orders of the last 29 days, and releases the reservation of every listing that is
// in neither list.
public class EbayTests
{
    [Fact]
    public void TheReservationOfAnEndedListingIsReleased()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdProductPlanning WHERE PlanningID IN (14301,14302,14303)");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdebayAuctions WHERE EbayAuctionID IN (14301,14302,14303)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdebayAuctions (EbayAuctionID, ItemID) VALUES (14301, '143000000001'), (14302, '143000000002'), (14303, '143000000003')");
        // PlanningID and OrderPosID both repeat the auction's ID, and each reserves a quantity of
        // 1.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductPlanning (PlanningID, OrderPosID, PlanningType, Quantity) VALUES (14301, 14301, 9, 1), (14302, 14302, 9, 1), (14303, 14303, 9, 1)");

        using (var oEbay = new EbayTradingServer.EbayTradingServer())
        {
            oEbay.ActiveItemIDs.Add("143000000002");
            // Listing 143000000003 now appears only in an order, 143000000002 only among the
            // active listings, and 143000000001 in neither.
            oEbay.Orders.Add(Tuple.Create("14399", "143000000003", "1"));
            Environment.SetEnvironmentVariable("EBAY_TRADING_API_URL", oEbay.Url);
            try
            {
                const string sProcess = "ebayResetProductAvailable";
                int lCount = 0, lItem = 0;
                bool bEnd = false;
                // Start, then repeated item steps until bEnd turns true, then close; the close
                // sits in a finally block so the process is closed even when a step fails.
                Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, sProcess, "", ref lCount));
                try
                {
                    while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, sProcess, ref bEnd, ref lItem));
                }
                finally
                {
                    Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, sProcess, false));
                }
            }
            finally
            {
                Environment.SetEnvironmentVariable("EBAY_TRADING_API_URL", null);
            }
        }

        // Only the listing that is neither active nor ordered loses its reservation; the other two
        // keep theirs.
        Assert.False(DataMethods.gbDBExists(oClientInfo, "PlanningID", "tdProductPlanning", "PlanningID=14301"));
        Assert.True(DataMethods.gbDBExists(oClientInfo, "PlanningID", "tdProductPlanning", "PlanningID=14302"));
        Assert.True(DataMethods.gbDBExists(oClientInfo, "PlanningID", "tdProductPlanning", "PlanningID=14303"));
    }
}
