/*
 * Tests stock reservations against the database, and stock removals against the
 * ProcessStockSession server process reached over HTTP through moApp. The removal test first books
 * stock in through a stock session, reserves it with glReserve, then adds removals linked to
 * reservation positions to the same session. It then checks stock levels, removed quantities and
 * completion. The other tests drive ReservationPosition, Reservation and ReservationPosVariant
 * objects directly. Each test deletes its rows, keyed by IDs in the 56000 range, before and after
 * running, and the removal test restores the UseReservation property it changes.
 */
using static TestSession;
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.BusinessTasks.Stock.StockReservation;
using Xunit;

// Stock removals against reservations (153, with UseReservation on): 151's ProcessStockSession
// (ServerProcess.aspx) takes each position's reserved stock and completes its reservation
// position. IDs 56000-56999.
public class ReservationRemovalsTests : IClassFixture<AspSystemTests.WebApp>
{
    readonly AspSystemTests.WebApp moApp;

    public ReservationRemovalsTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    /// <summary>
    /// Runs the statements one after another through glDBExecute, ignoring their return values.
    /// </summary>
    static void Exec(ClientInfo oClientInfo, params string[] asSQL)
    {
        foreach (string sSQL in asSQL) DataMethods2.glDBExecute(oClientInfo, sSQL);
    }

    /// <summary>
    /// Sums the quantities of every stock record of the product in warehouse 9521, returning 0 when
    /// there is none.
    /// </summary>
    static decimal gcStock(ClientInfo oClientInfo, int lProductID) =>
        DataMethods.gcGetDBValue(oClientInfo, "SUM(w.WarehouseQuantity)", "tdStockWarehouses w INNER JOIN tdStockMain m ON w.StockMainID=m.StockMainID",
            "m.ProductID=" + lProductID + " AND w.WarehouseID=9521", 0m);

    // A reservation of the product for address 56001 (153's calls), saved and assigned to the
    // stock of warehouse 9521.
    static int glReserve(ClientInfo oClientInfo, int lProductID, decimal cQuantity)
    {
        // The returned position ID is the key used to load and later assign the position.
        int lPosID = ReservationFunctions.glInsertProduct(oClientInfo, 56001, lProductID, 0, "");
        var oPos = new ReservationPosition();
        Assert.True(oPos.bLoad(oClientInfo, lPosID), oClientInfo.oErrors.sErrText());
        // The position is saved with its new quantity before its reservation, which is loaded
        // through the position's ReservationID and then saved as well.
        oPos.oMember.set_Prop("Quantity", cQuantity);
        var oReservation = new Reservation();
        Assert.True(oPos.bSave(oClientInfo) && oReservation.bLoad(oClientInfo, oPos.oMember.get_lProp("ReservationID", 0)) && oReservation.bSave(oClientInfo, -1));
        // Assignment to warehouse 9521 happens only after both saves; if it fails, its error text
        // is shown.
        Assert.True(ReservationFunctions.gbAssignReservation(oClientInfo, lPosID, 9521, 0, ""), oClientInfo.oErrors.sErrText());
        return lPosID;
    }

    // Two products in stock are reserved for an address; the removals take the reserved stock and
    // complete both positions, which then count as reserved no more; a removal of another product
    // than the reservation's is refused.
    [Fact]
    public void RemovalsTakeTheReservedStockAndCompleteTheReservation()
    {
        var oClientInfo = goSession();
        // These subquery filters are shared by cleanup and by the assertions. sAssigns reaches the
        // assignments through the positions of address 56001's reservations.
        string sPositions = "ReservationID IN (SELECT ReservationID FROM tdStockReservations WHERE AddressID=56001)";
        string sAssigns = "ReservationPosAssignID IN (SELECT ReservationPosAssignID FROM tdStockReservationPosAssignments WHERE ReservationPosID IN " +
            "(SELECT ReservationPosID FROM tdStockReservationPositions WHERE " + sPositions + "))";
        string sMains = "StockMainID IN (SELECT StockMainID FROM tdStockMain WHERE ProductID IN (56001, 56002))";
        // Child rows are deleted before their parents: assignment stocks and idents before
        // assignments, positions before reservations, journal warehouse rows before journal
        // entries, and warehouse stock before stock main, with products near the end. The
        // ServerProcess lock for ProcessStockSession is removed too.
        string[] asCleanUp = { "DELETE FROM tdStockReservationAssignStocks WHERE " + sAssigns, "DELETE FROM tdStockReservationPosAssignIdents WHERE " + sAssigns,
            "DELETE FROM tdStockReservationPosAssignments WHERE " + sAssigns,
            "DELETE FROM tdProductPlanning WHERE OrderPosID IN (SELECT ReservationPosID FROM tdStockReservationPositions WHERE " + sPositions + ")",
            "DELETE FROM tdStockReservationPositions WHERE " + sPositions, "DELETE FROM tdStockReservations WHERE AddressID=56001",
            "DELETE FROM tdStockJournalWarehouse WHERE JournalMainID IN (SELECT JournalMainID FROM tdStockJournalMain WHERE ProductID IN (56001, 56002))",
            "DELETE FROM tdStockJournalMain WHERE ProductID IN (56001, 56002)", "DELETE FROM tdStockWarehouses WHERE " + sMains,
            "DELETE FROM tdStockMain WHERE ProductID IN (56001, 56002)", "DELETE FROM tdProductStockInfo WHERE ProductID IN (56001, 56002)",
            "DELETE FROM tdStockSessionPos WHERE SessionID=56001", "DELETE FROM tdProducts WHERE ProductID IN (56001, 56002)",
            "DELETE FROM tsClientSysLocks WHERE LockName='ServerProcess' AND LockObjectID='ProcessStockSession'" };
        // "$none$" as the default lets the finally block tell a missing property from a set one
        // and restore either state.
        string sUseReservation = GeneralProperties.gsGetGeneralProperty(oClientInfo, "UseReservation", "$none$");
        Exec(oClientInfo, asCleanUp);
        // Two products are inserted, and two session positions of movement type 1 put 10 pieces of
        // each into warehouse 9521.
        Exec(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, BaseUnit, StockWithDrawalProcedure) VALUES (56001, 'P56-01', 'Stk', 1), (56002, 'P56-02', 'Stk', 1)",
            "INSERT INTO tdStockSessionPos (PosID, SessionID, PosState, MovementType, ProductID, TargetWarehouseID, Quantity, Unit, Price, MovementDate) VALUES " +
                "(56001, 56001, 0, 1, 56001, 9521, 10, 'Stk', 2, CURRENT_DATE), (56002, 56001, 0, 1, 56002, 9521, 10, 'Stk', 3, CURRENT_DATE)");
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "UseReservation", -1);
        // The parameters are stock session 56001 followed by 0, escaped because of the semicolon.
        string sProcess = "ServerProcess.aspx?ClientID=" + ClientID + "&Process=ProcessStockSession&Params=" + Uri.EscapeDataString("56001;0");
        try
        {
            // The first run books the two incoming positions, leaving 10 pieces of each product to
            // reserve from.
            Assert.Equal("OK;2", moApp.sRequest(sProcess));
            int lPos1 = glReserve(oClientInfo, 56001, 4m), lPos2 = glReserve(oClientInfo, 56002, 6m);
            // Before any removal, the 6 reserved pieces of product 56002 count as reserved.
            Assert.Equal(6m, ReservationFunctions.gcReservationQuantity(oClientInfo, 56002, 0, 0, 0, true));

            // Three removals of movement type 3 from warehouse 9521: 4 of 56001 against lPos1, 6
            // of 56002 against lPos2, and 1 of 56002 against lPos1, whose product differs.
            Exec(oClientInfo, "INSERT INTO tdStockSessionPos (PosID, SessionID, PosState, MovementType, ProductID, SourceWarehouseID, Quantity, Unit, MovementDate, ReservationPosID) VALUES " +
                "(56003, 56001, 0, 3, 56001, 9521, 4, 'Stk', CURRENT_DATE, " + lPos1 + "), (56004, 56001, 0, 3, 56002, 9521, 6, 'Stk', CURRENT_DATE, " + lPos2 + "), " +
                "(56005, 56001, 0, 3, 56002, 9521, 1, 'Stk', CURRENT_DATE, " + lPos1 + ")");
            // The answer reports 3, while the stock figures below show that only two removals were
            // booked.
            Assert.Equal("OK;3", moApp.sRequest(sProcess));
            // 10 - 4 leaves 6 of product 56001 and 10 - 6 leaves 4 of 56002; the refused removal
            // of 1 is not taken.
            Assert.Equal(6m, gcStock(oClientInfo, 56001));
            Assert.Equal(4m, gcStock(oClientInfo, 56002));
            // 4 + 6 = 10 is recorded as removed against the assignments.
            Assert.Equal(10m, DataMethods.gcGetDBValue(oClientInfo, "SUM(QuantityRemoved)", "tdStockReservationAssignStocks", sAssigns, 0m));
            Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdStockReservationPositions", sPositions + " AND IsCompleted=-1"));
            Assert.Equal(0m, ReservationFunctions.gcReservationQuantity(oClientInfo, 56002, 0, 0, 0, true));
            // The refused position stays in state 2 with the stock check code in its error text.
            Assert.Contains("(Lagerprüfung Code: 10030 )", DataMethods.gsGetDBValue(oClientInfo, "ErrorText", "tdStockSessionPos", "PosID=56005 AND PosState=2"));
            // The stored message starts with 2, the number of removals booked.
            Assert.StartsWith("2 ", ClientValues.gsGetClientValue(oClientInfo, "ProcessStockSessionMsg", ""));
        }
        finally
        {
            Exec(oClientInfo, asCleanUp);
            // The property is cleared if it did not exist before; otherwise its old value is
            // written back.
            if (sUseReservation == "$none$") GeneralProperties.gbClearGeneralProperty(oClientInfo, "UseReservation");
            else GeneralProperties.gbSetGeneralProperty(oClientInfo, "UseReservation", sUseReservation);
        }
    }

    // An assignment for a variant the position lacks is refused, a position entered in another unit
    // keeps the base quantity on its variant, and a reservation loaded without its positions is
    // deleted with them.
    [Fact]
    public void UnknownVariantIsRefusedAndPositionsKeepTheirBaseQuantity()
    {
        var oClientInfo = goSession();
        string sPositions = "ReservationID IN (SELECT ReservationID FROM tdStockReservations WHERE AddressID=56002)";
        // Cleanup deletes variants, planning rows, positions and the reservation of address 56002
        // before the product's dimension, units and the product itself.
        string[] asCleanUp = { "DELETE FROM tdStockReservationPositionVariants WHERE ReservationPosID IN (SELECT ReservationPosID FROM tdStockReservationPositions WHERE " + sPositions + ")",
            "DELETE FROM tdProductPlanning WHERE OrderPosID IN (SELECT ReservationPosID FROM tdStockReservationPositions WHERE " + sPositions + ")",
            "DELETE FROM tdStockReservationPositions WHERE " + sPositions, "DELETE FROM tdStockReservations WHERE AddressID=56002",
            "DELETE FROM tdProductDimensions WHERE ProductID=56003", "DELETE FROM tdProductUnits WHERE ProductID=56003", "DELETE FROM tdProducts WHERE ProductID=56003" };
        Exec(oClientInfo, asCleanUp);
        Exec(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, BaseUnit) VALUES (56003, 'P56-03', 'Stk')",
            "INSERT INTO tdProductDimensions (ProductID, DimensionID) VALUES (56003, 56003)", "INSERT INTO tdProductUnits (ProductID, Unit, UnitConversion, UnitDecimals) VALUES (56003, 'Ktn', 10, 2)");
        try
        {
            int lPosID = ReservationFunctions.glInsertProduct(oClientInfo, 56002, 56003, 0, "");
            Assert.False(ReservationFunctions.gbAssignReservation(oClientInfo, lPosID, 9521, 56099, ""));
            int lReservationID = DataMethods.glGetDBValue(oClientInfo, "ReservationID", "tdStockReservationPositions", "ReservationPosID=" + lPosID);
            var oPos = new ReservationPosition();
            // A second position is built by hand in the same reservation and entered in Ktn.
            oPos.oMember.set_Prop("ReservationID", lReservationID);
            oPos.oMember.set_Prop("ProductID", 56003);
            oPos.oMember.set_Prop("Unit", "Ktn");
            oPos.oMember.set_Prop("Quantity", 2);
            Assert.True(oPos.bInsert(oClientInfo), oClientInfo.oErrors.sErrText());
            // 2 Ktn times the conversion of 10 gives the stored base quantity of 20.
            Assert.Equal(20m, DataMethods.gcGetDBValue(oClientInfo, "BaseQuantity", "tdStockReservationPositionVariants", "ReservationPosID=" + oPos.oMember.get_lProp("ReservationPosID", 0), 0m));

            var oReservation = new Reservation();
            Assert.True(oReservation.bLoad(oClientInfo, lReservationID) && oReservation.bDelete(oClientInfo), oClientInfo.oErrors.sErrText());
            // A count of 0 confirms that bDelete removed both positions.
            Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdStockReservationPositions", "ReservationID=" + lReservationID));
        }
        finally
        {
            Exec(oClientInfo, asCleanUp);
        }
    }

    // A variant of which half a unit was already taken from stock counts as delivered and is not
    // deleted.
    [Fact]
    public void VariantWithHalfAUnitRemovedIsNotDeleted()
    {
        var oClientInfo = goSession();
        string[] asCleanUp = { "DELETE FROM tdStockReservationAssignStocks WHERE ReservationPosAssignID=56010",
            "DELETE FROM tdStockReservationPosAssignments WHERE ReservationPosAssignID=56010" };
        Exec(oClientInfo, asCleanUp);
        // The assignment and its removed quantity of 0.5 for variant 56010 are inserted directly,
        // with no position or variant rows behind them.
        Exec(oClientInfo, "INSERT INTO tdStockReservationPosAssignments (ReservationPosAssignID, ReservationPosID) VALUES (56010, 56010)",
            "INSERT INTO tdStockReservationAssignStocks (ReservationPosAssignID, VariantID, QuantityRemoved) VALUES (56010, 56010, 0.5)");
        var oVariant = new ReservationPosVariant();
        oVariant.oMember.set_Prop("ReservationPosID", 56010);
        oVariant.oMember.set_Prop("MainVariantID", 56010);
        try
        {
            // Deletion is refused even though less than one unit was removed.
            Assert.False(oVariant.bDelete(oClientInfo));
        }
        finally
        {
            Exec(oClientInfo, asCleanUp);
        }
    }

    // A variant reserved with half a unit is stored, not taken for a zero quantity and deleted.
    [Fact]
    public void VariantReservedWithHalfAUnitIsStored()
    {
        var oClientInfo = goSession();
        var oVariant = new ReservationPosVariant();
        oVariant.oMember.set_Prop("ReservationPosID", 56011);
        oVariant.oMember.set_Prop("MainVariantID", 56011);
        oVariant.oMember.set_Prop("BaseQuantity", 0.5m);
        try
        {
            Assert.True(oVariant.bSave(oClientInfo));
            // Reading the value back from the table shows that 0.5 was stored unchanged.
            Assert.Equal(0.5m, DataMethods.gcGetDBValue(oClientInfo, "BaseQuantity", "tdStockReservationPositionVariants", "ReservationPosID=56011"));
        }
        finally
        {
            // Cleanup runs only here because the test inserts nothing beforehand and saves only
            // this variant.
            Exec(oClientInfo, "DELETE FROM tdStockReservationPositionVariants WHERE ReservationPosID=56011");
        }
    }
}
