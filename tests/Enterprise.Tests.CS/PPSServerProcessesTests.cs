/*
 * Runs the PPS server processes by name through msRun, which goes through start, process and close
 * and reports either "OK;" with the item count or "ERROR;" with the error text. Each test body
 * runs inside mWithData. It deletes all test rows in the 3611xxx ranges, records what a run may
 * change on ADM's other rows, inserts the shared resource rows and the test's own rows, runs the
 * body, and then deletes and restores in a finally block. The tests cover resource workload
 * statistics, the refresh of confirmed times, replanning of time slots, commission batches with
 * their stock booking, and the component update's item list.
 */
using static TestSession;
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// 117 PPS.PPSOrderTools: its server processes by name from their tsServerProcesses rows,
// run as web/ServerProcess.aspx runs them, on resources, planning rows, PPS orders and stock of the
// tests' own (IDs 3611xxx), which they remove again.
public class PPSServerProcessesTests
{
    /// <summary>
    /// Clears the error list first, so that an "ERROR;" result carries only this run's text. lCount
    /// is filled by the start call, so "OK;2" means the process announced two items.
    /// </summary>
    static string msRun(ClientInfo oClientInfo, string sProcess, string sParams)
    {
        int lCount = 0, lItem = 0;
        bool bEnd = false;
        oClientInfo.oErrors.bClear();
        bool bOK = ServerProcess.gbStartServerProcess(oClientInfo, sProcess, sParams, ref lCount);
        if (bOK)
        {
            while (bOK && !bEnd) bOK = ServerProcess.gbProcessItems(oClientInfo, sProcess, ref bEnd, ref lItem);
            // Close runs even after a failed item and gets !bOK as its last argument; "&& bOK"
            // keeps an earlier failure from being hidden by a successful close.
            bOK = ServerProcess.gbCloseServerProcess(oClientInfo, sProcess, !bOK) && bOK;
        }
        return bOK ? "OK;" + lCount : "ERROR;" + oClientInfo.oErrors.sErrText();
    }

    /// <summary>
    /// Runs each statement in the given order and ignores the returned counts.
    /// </summary>
    static void Exec(ClientInfo oClientInfo, params string[] asSQL)
    {
        foreach (string sSQL in asSQL) DataMethods2.glDBExecute(oClientInfo, sSQL);
    }

    // Two resources of catalog 3611001 working Mondays 8-16 (in seconds); resource 3611001 has a
    // PPS work plan position 8-10 on Monday 3 March 2031, the calendar allocation of it and another
    // 10-11, and half an hour booked on the position's planned time.
    static readonly string[] masResources = {
        "INSERT INTO tdTimeModels (TimeModelID, TimeModelDesc) VALUES (3611001, 'Frühschicht 36')",
        "INSERT INTO tdTimeModelEntries (TimeModelEntryID, TimeModelID, IsDay, Available, FromTime, ToTime) VALUES (3611001, 3611001, 1, -1, '1899-12-30 08:00', '1899-12-30 16:00')",
        "INSERT INTO tdResourceTypes (ResourceTypeID, ResourceTypeDesc, Unit) VALUES (3611001, 'Maschine 36', 's')",
        "INSERT INTO tdResources (ResourceID, ResourceDesc, TimeModelID, ResourceTypeID, ResourceGroupID) VALUES (3611001, 'Fräse 36a', 3611001, 3611001, 3611001), (3611002, 'Fräse 36b', 3611001, 3611001, 3611001)",
        "INSERT INTO tdResourceCatalogResources (ResourceCatalogID, ResourceID) VALUES (3611001, 3611001), (3611001, 3611002)",
        "INSERT INTO tdPPSOrderWorkplanPositions (PPSOrderWorkplanPosID, ResourceID, StartDate, EndDate, Duration, PPSOrderPosTimeID, PlanningID, PlanningPosID) VALUES (3611001, 3611001, '2031-03-03 08:00', '2031-03-03 10:00', 7200, 3611001, 3611001, 1)",
        "INSERT INTO tdResourceAllocation (AllocationID, AllocationPlanID, PlanningAllocationID, ResourceID, AllocFrom, AllocTo, AllocAmount) VALUES " +
            "(3611001, 3611001, 1, 3611001, '2031-03-03 08:00', '2031-03-03 10:00', 7200), (3611002, 3611002, 1, 3611001, '2031-03-03 10:00', '2031-03-03 11:00', 3600), " +
            "(3611003, 3611003, 1, 3611002, '2020-03-02 10:00', '2020-03-02 11:00', 3600)",
        "INSERT INTO tdPPSJournalTimes (PPSJournalTimeID, PPSOrderPosTimeID, ResourceID, BaseTimeValue) VALUES (3611001, 3611001, 3611001, 1800)" };

    /// <summary>
    /// Dependent rows are deleted before the rows they refer to. The ID ranges cover the shared
    /// resource rows (3611001 and up) and each test's own rows (3611101 and up), such as the
    /// refresh test's journal times 3611101 and 3611102.
    /// </summary>
    static readonly string[] masCleanUp = {
        "DELETE FROM tdStatResourceWorkloads WHERE ResourceID BETWEEN 3611001 AND 3611099", "DELETE FROM tdPPSJournalTimes WHERE PPSJournalTimeID BETWEEN 3611001 AND 3611199",
        "DELETE FROM tdResourceAllocation WHERE AllocationID BETWEEN 3611001 AND 3611099", "DELETE FROM tdPPSOrderWorkplanPositions WHERE PPSOrderWorkplanPosID BETWEEN 3611001 AND 3611099",
        "DELETE FROM tdResourceCatalogResources WHERE ResourceCatalogID=3611001", "DELETE FROM tdResources WHERE ResourceID BETWEEN 3611001 AND 3611099",
        "DELETE FROM tdResourceTypes WHERE ResourceTypeID=3611001", "DELETE FROM tdTimeModelEntries WHERE TimeModelEntryID=3611001", "DELETE FROM tdTimeModels WHERE TimeModelID=3611001",
        "DELETE FROM tsTempPPSPlanning WHERE EntryID BETWEEN 3611101 AND 3611299", "DELETE FROM tdPPSPreConfirmTimes WHERE PPSOrderPosTimeID BETWEEN 3611101 AND 3611199",
        "DELETE FROM tdPPSOrderPosStates WHERE PPSOrderPosID BETWEEN 3611101 AND 3611399", "DELETE FROM tdPPSOrderPositions WHERE PPSOrderID BETWEEN 3611101 AND 3611399",
        "DELETE FROM tdPPSOrderStates WHERE PPSOrderID BETWEEN 3611101 AND 3611399", "DELETE FROM tdPPSOrders WHERE PPSOrderID BETWEEN 3611101 AND 3611399" };

    /// <summary>
    /// Cleans up, then notes the state to restore, then inserts and runs; the finally block
    /// restores even when an assert in oTest throws.
    /// </summary>
    static void mWithData(ClientInfo oClientInfo, Action oTest, params string[] asSQL)
    {
        Exec(oClientInfo, masCleanUp);
        // Time models with an ID above this one are made during the run, so the finally block can
        // delete them; 3611001 is left out because it is the test's own model.
        int lLastTimeModelID = DataMethods.glGetDBValue(oClientInfo, "MAX(TimeModelID)", "tdTimeModels", "TimeModelID<>3611001", 0);
        var alNoModel = new System.Collections.Generic.List<string> { "0" };
        // Starts the list with "0" so the IN list in the finally block is never empty, then adds
        // every resource that has time model 0 before the run.
        for (var frs = DataMethods.gfrsGetFastRecordset(oClientInfo, "ResourceID", "tdResources", "TimeModelID=0"); !frs.EOF; frs.MoveNext()) alNoModel.Add(frs[0].sValue);
        try
        {
            Exec(oClientInfo, masResources);
            Exec(oClientInfo, asSQL);
            oTest();
        }
        finally
        {
            // The cleanup runs before the resets, so the 3611xxx rows are gone before ADM's other
            // rows are touched.
            Exec(oClientInfo, masCleanUp);
            // The scratch copy of the planning rows that a refresh leaves on the user's other rows.
            Exec(oClientInfo, "UPDATE tsTempPPSPlanning SET TempAllocFrom=NULL, TempAllocTo=NULL, TempAllocAmount=0 WHERE UserInitials='ADM'");
            // The default time model that 121 gives a resource of the user's other rows that has none.
            Exec(oClientInfo, "UPDATE tdResources SET TimeModelID=0 WHERE ResourceID IN (" + string.Join(",", alNoModel) + ")", "DELETE FROM tdTimeModels WHERE TimeModelID>" + lLastTimeModelID);
        }
    }

    [Fact]
    public void WorkloadStatisticsHoldThePlannedAndBookedTimesOfEachResourceOfTheCatalogAndKeepPastDays()
    {
        var oClientInfo = goSession();
        mWithData(oClientInfo, () =>
        {
            // Both resources of catalog 3611001 are processed, so two items are counted for the
            // single day.
            Assert.Equal("OK;2", msRun(oClientInfo, "CreateResourceWorkloadStats",
                "<DlgParams><txtResourceCatalogID>3611001</txtResourceCatalogID><txtDateFrom>03.03.2031</txtDateFrom><txtDateTo>03.03.2031</txtDateTo></DlgParams>"));
            string sFields = "ResourceGroupID, PPSPlannedAmount, PlannedAmount, PPSUsedAmount, UsedAmount, AvailableAmount";
            var rs = DataMethods.grsGetDBRecordset(oClientInfo, sFields, "tdStatResourceWorkloads", "ResourceID=3611001 AND Date='2031-03-03'");
            // Planned: the PPS position (2 h) and the other allocation (1 h), not its own allocation again; used: the half hour booked, and the other allocation;
            // available: the shift's free time after the allocations, 11-16.
            Assert.Equal(new[] { 3611001m, 7200m, 10800m, 1800m, 5400m, 18000m }, new[] { rs[0].cValue, rs[1].cValue, rs[2].cValue, rs[3].cValue, rs[4].cValue, rs[5].cValue });
            // PPSPlanned is the 8–10 position (7200), and Planned adds the 10–11 allocation: 7200
            // + 3600 = 10800. Used is the 1800 booked plus that 3600 = 5400, and Available is
            // 11–16 = 5 h = 18000.
            Assert.Equal(0m, DataMethods.gcGetDBValue(oClientInfo, "PlannedAmount+UsedAmount", "tdStatResourceWorkloads", "ResourceID=3611002 AND Date='2031-03-03'"));
            // Resource 3611002 has no allocation that day, so the whole 8–16 shift is free: 8 ×
            // 3600 = 28800.
            Assert.Equal(28800m, DataMethods.gcGetDBValue(oClientInfo, "AvailableAmount", "tdStatResourceWorkloads", "ResourceID=3611002 AND Date='2031-03-03'"));

            // A past day once written is not calculated again.
            string sPast = "<DlgParams><txtResourceID>3611002</txtResourceID><txtDateFrom>02.03.2020</txtDateFrom><txtDateTo>02.03.2020</txtDateTo></DlgParams>";
            // The first run writes the past day from allocation 3611003 (3600). The 12–13
            // allocation added next would raise it to 7200 if the day were calculated again, so
            // the expected 3600 shows the day was kept.
            Assert.Equal("OK;1", msRun(oClientInfo, "CreateResourceWorkloadStats", sPast));
            Exec(oClientInfo, "INSERT INTO tdResourceAllocation (AllocationID, AllocationPlanID, PlanningAllocationID, ResourceID, AllocFrom, AllocTo, AllocAmount) VALUES (3611004, 3611004, 1, 3611002, '2020-03-02 12:00', '2020-03-02 13:00', 3600)");
            Assert.Equal("OK;1", msRun(oClientInfo, "CreateResourceWorkloadStats", sPast));
            Assert.Equal(3600m, DataMethods.gcGetDBValue(oClientInfo, "PlannedAmount", "tdStatResourceWorkloads", "ResourceID=3611002 AND Date='2020-03-02'"));
        });
    }

    [Fact]
    public void RefreshTakesTheBookedTimeOfFinishedAndTheConfirmedResourceOfStartedPositions()
    {
        var oClientInfo = goSession();
        mWithData(oClientInfo, () =>
        {
            // The count is not pinned, because the process also works on ADM's other planning
            // rows, which mWithData resets afterwards.
            Assert.StartsWith("OK;", msRun(oClientInfo, "RefreshConfirmedTimes", ""));
            string sFields = "ResourceID, IsStarted, AllocTo, AllocAmount, TempAllocTo, TempAllocAmount";
            // Finished: the 1.5 h booked from its start, on the resource it was confirmed on.
            var rs = DataMethods.grsGetDBRecordset(oClientInfo, sFields, "tsTempPPSPlanning", "EntryID=3611101");
            // Position 3611101 has journal times 3600 + 1800 = 5400 on resource 3611002, so
            // AllocTo = 08:00 + 1.5 h = 09:30. The temp columns keep the row's earlier end (10:00)
            // and amount (7200).
            Assert.Equal(new object[] { 3611002, -1, new DateTime(2031, 3, 3, 9, 30, 0), 5400m, new DateTime(2031, 3, 3, 10, 0, 0), 7200m },
                new object[] { rs[0].lValue, rs[1].lValue, rs[2].dtValue, rs[3].cValue, rs[4].dtValue, rs[5].cValue });
            // Started: the confirmed resource, its time kept; neither: unchanged.
            rs = DataMethods.grsGetDBRecordset(oClientInfo, sFields, "tsTempPPSPlanning", "EntryID=3611102");
            // Position 3611102 has no journal time of its own, so only its resource changes, to
            // the pre-confirmed 3611002; the 12:00 end and 7200 stay.
            Assert.Equal(new object[] { 3611002, -1, new DateTime(2031, 3, 3, 12, 0, 0), 7200m }, new object[] { rs[0].lValue, rs[1].lValue, rs[2].dtValue, rs[3].cValue });
            rs = DataMethods.grsGetDBRecordset(oClientInfo, sFields, "tsTempPPSPlanning", "EntryID=3611103");
            // Position 3611103 has no state row and no pre-confirmed resource, so its resource,
            // IsStarted 0 and end are as inserted.
            Assert.Equal(new object[] { 3611001, 0, new DateTime(2031, 3, 3, 14, 0, 0) }, new object[] { rs[0].lValue, rs[1].lValue, rs[2].dtValue });
        },
            "INSERT INTO tdPPSOrders (PPSOrderID, PPSOrderNumber) VALUES (3611101, 'PA-36-1')",
            "INSERT INTO tdPPSOrderPositions (PPSOrderPosID, PPSOrderID, PosIndex, ComponentPosTypeID) VALUES (3611101, 3611101, 1, 3), (3611102, 3611101, 2, 3), (3611103, 3611101, 3, 3)",
            "INSERT INTO tdPPSOrderPosStates (PPSOrderPosID, State3, State4) VALUES (3611101, 5, 5), (3611102, 5, 2)",
            "INSERT INTO tdPPSPreConfirmTimes (PPSOrderPosTimeID, ResourceID) VALUES (3611101, 3611002), (3611102, 3611002)",
            "INSERT INTO tdPPSJournalTimes (PPSJournalTimeID, PPSOrderPosTimeID, ResourceID, BaseTimeValue) VALUES (3611101, 3611101, 3611002, 3600), (3611102, 3611101, 3611002, 1800)",
            "INSERT INTO tsTempPPSPlanning (EntryID, UserInitials, PPSOrderID, PPSOrderPosID, PPSOrderPosTimeID, AllocDesc, AllocFrom, AllocTo, AllocAmount, ResourceID) VALUES " +
                "(3611101, 'ADM', 3611101, 3611101, 3611101, 'Fräsen', '2031-03-03 08:00', '2031-03-03 10:00', 7200, 3611001), " +
                "(3611102, 'ADM', 3611101, 3611102, 3611102, 'Bohren', '2031-03-03 10:00', '2031-03-03 12:00', 7200, 3611001), " +
                "(3611103, 'ADM', 3611101, 3611103, 3611103, 'Montage', '2031-03-03 12:00', '2031-03-03 14:00', 7200, 3611001)");
    }

    [Fact]
    public void ReplanningMovesARowUpToTheEndOfItsPredecessorOrIntoTheShiftButNoStartedRow()
    {
        var oClientInfo = goSession();
        mWithData(oClientInfo, () =>
        {
            // As with the refresh, ADM's other planning rows are included, so only success is
            // checked.
            Assert.StartsWith("OK;", msRun(oClientInfo, "RePlanWorkingTimeSlots", ""));
            Func<int, DateTime> dtFrom = lEntryID => DataMethods.gdtGetDBValue(oClientInfo, "AllocFrom", "tsTempPPSPlanning", "EntryID=" + lEntryID);
            // On resource 3611002, row 3611202 is moved up to one second after the 09:00 end of
            // 3611201 and keeps its 3600 s, ending at 10:00:01.
            Assert.Equal(new DateTime(2031, 3, 3, 9, 0, 1), dtFrom(3611202));
            Assert.Equal(new DateTime(2031, 3, 3, 10, 0, 1), DataMethods.gdtGetDBValue(oClientInfo, "AllocTo", "tsTempPPSPlanning", "EntryID=3611202"));
            // On resource 3611001, 3611204 follows 3611203, which ends at 09:00, and so starts at
            // 09:00:01.
            Assert.Equal(new DateTime(2031, 3, 10, 9, 0, 1), dtFrom(3611204));
            // Row 3611205 has IsStarted -1 and stays at 15:00 although there is room before it.
            Assert.Equal(new DateTime(2031, 3, 10, 15, 0, 0), dtFrom(3611205));
            // The first row on its resource has no predecessor to follow and keeps its 08:00
            // start.
            Assert.Equal(new DateTime(2031, 3, 3, 8, 0, 0), dtFrom(3611201));
            // A row before the shift, with no room after its predecessor, moves to the shift's start.
            Assert.Equal(new DateTime(2031, 3, 17, 8, 0, 0), dtFrom(3611206));
        },
            "INSERT INTO tsTempPPSPlanning (EntryID, UserInitials, PPSOrderID, AllocDesc, AllocFrom, AllocTo, AllocAmount, TempAllocFrom, ResourceID, IsStarted) VALUES " +
                "(3611201, 'ADM', 3611201, 'Drehen', '2031-03-03 08:00', '2031-03-03 09:00', 3600, '2031-03-03 08:00', 3611002, 0), " +
                "(3611202, 'ADM', 3611202, 'Fräsen', '2031-03-03 11:00', '2031-03-03 12:00', 3600, '2031-03-03 11:00', 3611002, 0), " +
                "(3611203, 'ADM', 3611203, 'Bohren', '2031-03-10 08:00', '2031-03-10 09:00', 3600, '2031-03-10 08:00', 3611001, 0), " +
                "(3611204, 'ADM', 3611201, 'Schleifen', '2031-03-10 13:00', '2031-03-10 14:00', 3600, '2031-03-10 13:00', 3611001, 0), " +
                "(3611205, 'ADM', 3611202, 'Prüfen', '2031-03-10 15:00', '2031-03-10 16:00', 3600, '2031-03-10 15:00', 3611001, -1), " +
                "(3611206, 'ADM', 3611206, 'Entgraten', '2031-03-17 06:00', '2031-03-17 07:00', 3600, '2031-03-17 06:00', 3611001, 0)");
    }

    [Fact]
    public void CommissionBatchProposesTheOpenMaterialOfItsOrdersAndItsBookingMovesItOnce()
    {
        var oClientInfo = goSession();
        string[] asStock = {
            "DELETE FROM tdStockJournalWarehouse WHERE JournalMainID IN (SELECT JournalMainID FROM tdStockJournalMain WHERE ProductID IN (3611301, 3611302))",
            "DELETE FROM tdStockJournalMain WHERE ProductID IN (3611301, 3611302)",
            "DELETE FROM tdStockSessionPos WHERE SessionID IN (SELECT StockSessionID FROM tdPPSCommissionBatches WHERE CommissionBatchDesc='Stapel 36')",
            "DELETE FROM tdStockSessions WHERE SessionID IN (SELECT StockSessionID FROM tdPPSCommissionBatches WHERE CommissionBatchDesc='Stapel 36')",
            "DELETE FROM tdPPSCommissionBatchPosReferences WHERE PPSOrderID BETWEEN 3611301 AND 3611399",
            "DELETE FROM tdPPSCommissionBatchPos WHERE CommissionBatchID IN (SELECT CommissionBatchID FROM tdPPSCommissionBatches WHERE CommissionBatchDesc='Stapel 36')",
            "DELETE FROM tdPPSCommissionBatches WHERE CommissionBatchDesc='Stapel 36'", "DELETE FROM tsClientValues WHERE ValueName='PPSCreateCommissionNewBatchID'",
            "DELETE FROM tdStockWarehouses WHERE StockMainID IN (SELECT StockMainID FROM tdStockMain WHERE ProductID IN (3611301, 3611302))",
            "DELETE FROM tdStockMain WHERE ProductID IN (3611301, 3611302)", "DELETE FROM tdProductStockInfo WHERE ProductID IN (3611301, 3611302)",
            "DELETE FROM tdProducts WHERE ProductID IN (3611301, 3611302)", "DELETE FROM tdPPSOrderConfigTemplates WHERE PPSOrderConfigID=3611301",
            "DELETE FROM tdWarehouseDivisions WHERE WarehouseID IN (3611301, 3611302)", "DELETE FROM tdWarehouses WHERE WarehouseID IN (3611301, 3611302)" };
        // Stock, warehouse, product, batch and client-value rows lie outside mWithData's cleanup,
        // so asStock clears them here and again in finally. Stock sessions are found through the
        // batch rows, so they are deleted before the batches.
        Exec(oClientInfo, asStock);
        try
        {
            mWithData(oClientInfo, () =>
            {
                // Orders in the commissioning state (2): 4 + 6 sheets and 3 screws to move from the
                // main warehouse to the staging warehouse of their configuration.
                Assert.Equal("ERROR;Bitte geben Sie eine gültige Stapelbezeichnung an!", msRun(oClientInfo, "CreateNewCommissionBatch",
                    "<DlgParams><txtBatchDesc></txtBatchDesc><txtPPSOrderIDs>3611301</txtPPSOrderIDs></DlgParams>").TrimEnd());
                // The two order IDs are separated by ';' and give two items.
                Assert.Equal("OK;2", msRun(oClientInfo, "CreateNewCommissionBatch",
                    "<DlgParams><txtBatchDesc>Stapel 36</txtBatchDesc><txtPPSOrderIDs>3611301;3611302</txtPPSOrderIDs></DlgParams>"));
                int lBatchID = DataMethods.glGetDBValue(oClientInfo, "CommissionBatchID", "tdPPSCommissionBatches", "CommissionBatchDesc='Stapel 36'");
                string sBatch = "CommissionBatchID=" + lBatchID + " AND SourceWarehouseID=3611301 AND TargetWarehouseID=3611302";
                // The sheet positions of both orders add up to one batch position of 10, and the
                // screws give one of 3, each moved from 3611301 to 3611302.
                Assert.Equal(10m, DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdPPSCommissionBatchPos", sBatch + " AND ProductID=3611301"));
                Assert.Equal(3m, DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdPPSCommissionBatchPos", sBatch + " AND ProductID=3611302"));
                // There is one reference row for each of the three order positions.
                Assert.Equal(3, DataMethods.glGetDBCount(oClientInfo, "tdPPSCommissionBatchPosReferences", "PPSOrderID BETWEEN 3611301 AND 3611302"));

                Assert.Equal("OK;2", msRun(oClientInfo, "CommissionBatchStockBooking", lBatchID.ToString()));
                Func<int, int, decimal> cStock = (lProductID, lWarehouseID) => DataMethods.gcGetDBValue(oClientInfo, "SUM(WarehouseQuantity)",
                    "tdStockWarehouses sw INNER JOIN tdStockMain sm ON sm.StockMainID=sw.StockMainID", "sm.ProductID=" + lProductID + " AND sw.WarehouseID=" + lWarehouseID);
                // Sheets: 20 − 10 = 10 left in the main warehouse and 10 in staging; screws: 10 −
                // 3 = 7 and 3.
                Assert.Equal(new[] { 10m, 10m, 7m, 3m }, new[] { cStock(3611301, 3611301), cStock(3611301, 3611302), cStock(3611302, 3611301), cStock(3611302, 3611302) });
                // Every batch position gets a stock posting ID from the booking, so none is left
                // at 0.
                Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdPPSCommissionBatchPos", "CommissionBatchID=" + lBatchID + " AND StockPosID=0"));
                // A second booking of the same batch is refused with the asserted text, so the
                // stock moves only once.
                Assert.Equal("ERROR;Diese Materialbereitstellung wurde schon gebucht", msRun(oClientInfo, "CommissionBatchStockBooking", lBatchID.ToString()).TrimEnd());
            },
                "INSERT INTO tdWarehouses (WarehouseID, WarehouseDesc, MainParentID, WarehouseType) VALUES (3611301, 'Hauptlager 36', 0, 1), (3611302, 'Bereitstellung 36', 0, 1)",
                "INSERT INTO tdWarehouseDivisions (WarehouseID, DivisionID) VALUES (3611301, 1), (3611302, 1)",
                "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit, BaseDecimals, StockWithDrawalProcedure) VALUES (3611301, 'P-36-B', 'Blech 36', 'Stk', 0, 1), (3611302, 'P-36-S', 'Schraube 36', 'Stk', 0, 1)",
                "INSERT INTO tdProductStockInfo (ProductID, VariantID, DivisionNr, MainWarehouse, Stock) VALUES (3611301, 0, 0, 3611301, 20), (3611302, 0, 0, 3611301, 10)",
                "INSERT INTO tdStockMain (StockMainID, ProductID, Quantity, Unit, MovementDate) VALUES (3611301, 3611301, 20, 'Stk', '2026-01-02'), (3611302, 3611302, 10, 'Stk', '2026-01-02')",
                "INSERT INTO tdStockWarehouses (StockWarehouseID, StockMainID, WarehouseID, WarehouseQuantity, WarehouseUnit) VALUES (3611301, 3611301, 3611301, 20, 'Stk'), (3611302, 3611302, 3611301, 10, 'Stk')",
                "INSERT INTO tdPPSOrderConfigTemplates (PPSOrderConfigID, CommissionStockWarehouseID) VALUES (3611301, 3611302)",
                "INSERT INTO tdPPSOrders (PPSOrderID, PPSOrderNumber, PPSOrderConfigID, DivisionNr) VALUES (3611301, 'PA-36-5', 3611301, 1), (3611302, 'PA-36-6', 3611301, 1)",
                "INSERT INTO tdPPSOrderStates (PPSOrderID, State1, State2) VALUES (3611301, 2, 2), (3611302, 3, 3)",
                "INSERT INTO tdPPSOrderPositions (PPSOrderPosID, PPSOrderID, PosIndex, ComponentPosTypeID, ReferenceKeyID, PosUnit, BaseUnit) VALUES " +
                    "(3611301, 3611301, 1, 2, 3611301, 'Stk', 'Stk'), (3611302, 3611302, 1, 2, 3611301, 'Stk', 'Stk'), (3611303, 3611302, 2, 2, 3611302, 'Stk', 'Stk')",
                "INSERT INTO tdPPSOrderPosStates (PPSOrderPosID, State2) VALUES (3611301, 4), (3611302, 6), (3611303, 3)");
        }
        finally
        {
            // This runs after mWithData's own cleanup has already removed the orders and
            // resources.
            Exec(oClientInfo, asStock);
        }
    }

    // The component update's list with a product group and no sub-groups holds only the bills
    // whose own product is of that group.
    [Fact]
    public void ComponentUpdateListsOnlyTheBillsOfTheProductGroup()
    {
        var oClientInfo = goSession();
        // Removes the test's components and products, and any wizard client values this client
        // kept from earlier runs.
        string[] asCleanUp = { "DELETE FROM tdComponents WHERE ComponentID BETWEEN 3611401 AND 3611402", "DELETE FROM tdProducts WHERE ProductID BETWEEN 3611401 AND 3611402",
            "DELETE FROM tsClientValues WHERE ClientID='" + ClientID + "' AND ValueName LIKE 'Wizard_ComponentUpdateDatas_%'" };
        Exec(oClientInfo, asCleanUp);
        try
        {
            Exec(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit, ProductGroup) VALUES (3611401, 'P-36-G1', 'Pumpe 36', 'Stk', 'Gruppe 36a'), " +
                    "(3611402, 'P-36-G2', 'Ventil 36', 'Stk', 'Gruppe 36b')",
                "INSERT INTO tdComponents (ComponentID, DescriptionText, ComponentNumber, ProductID, VariantID, VersionID, Status) VALUES " +
                    "(3611401, 'Pumpe 36', 'S-36-G1', 3611401, 0, 0, 0), (3611402, 'Ventil 36', 'S-36-G2', 3611402, 0, 0, 0)");
            // The item list is requested with empty parameters, so the group filter comes from
            // this stored start page value.
            ClientValues.gbSetClientValue(oClientInfo, "Wizard_ComponentUpdateDatas_StartPage",
                "<DlgParams><txtProductGroup>Gruppe 36a</txtProductGroup><chkDevelopVersion>-1</chkDevelopVersion></DlgParams>");
            string sItemList = "";
            Assert.True(new dorrador.BusinessTasks.PPS.PPSOrderTools.ServerProcessComponentUpdate().bGetItemList(oClientInfo, "", ref sItemList));
            // Only the bill of 3611401 is listed; 3611402's product belongs to another group.
            Assert.Equal("3611401", sItemList);
        }
        finally
        {
            Exec(oClientInfo, asCleanUp);
        }
    }
}
