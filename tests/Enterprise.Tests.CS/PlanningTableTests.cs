using System;
using System.Linq;
using static TestSession;
using dorrador.Sys.Data;
using dorrador.BusinessTasks.Reporting.PlanningTable;
using Xunit;

// 115 Reporting.PlanningTable: the board is created by name from its tsPlanningTables row and a
// dragged bar is saved by gbMoveBar, on the rows of section 115 in db/schema.sql.
public class PlanningTableTests
{
    [Fact]
    public void MovingAProductionOrderBarShiftsAllItsPlannedDates()
    {
        var oClientInfo = goSession();
        var oTable = PlanningTable.goGetPlanningTableObject(oClientInfo, "PPSPlanningOverviewDetails");
        Assert.True(oTable.gbInit(oClientInfo, "PPSPlanningOverviewDetails", null));
        DateTime dtFrom1 = DataMethods.gdtGetDBValue(oClientInfo, "AllocFrom", "tsTempPPSPlanning", "EntryID=11501");
        DateTime dtTo2 = DataMethods.gdtGetDBValue(oClientInfo, "AllocTo", "tsTempPPSPlanning", "EntryID=11502");

        // Day view: 1500 px wide less 60 px leaves 1440 px a day, so 360 px are 6 hours.
        Assert.True(oTable.gbMoveBar(oClientInfo, "day", dtFrom1.Date, 1500, "PPSOrders-9601", 360), oClientInfo.oErrors.sErrText());

        Assert.Equal(dtFrom1.AddHours(6), DataMethods.gdtGetDBValue(oClientInfo, "AllocFrom", "tsTempPPSPlanning", "EntryID=11501"));
        Assert.Equal(dtTo2.AddHours(6), DataMethods.gdtGetDBValue(oClientInfo, "AllocTo", "tsTempPPSPlanning", "EntryID=11502"));
    }

    // An order with a labour position but no work plan yet has a zero span; its bar is still
    // built.
    [Fact]
    public void AnOrderWithoutWorkPlansStillGetsItsBar()
    {
        var oClientInfo = goSession();
        string[] asCleanUp = { "DELETE FROM tdPPSOrderPositions WHERE PPSOrderPosID=11500001", "DELETE FROM tdPPSOrders WHERE PPSOrderID=11500001" };
        foreach (string sSql in asCleanUp.Concat(new[] {
            "INSERT INTO tdPPSOrders (PPSOrderID, PPSOrderNumber, DivisionNr) VALUES (11500001, 'PA-115', 1)",
            "INSERT INTO tdPPSOrderPositions (PPSOrderPosID, PPSOrderID, PosIndex, ComponentPosTypeID, DescriptionText) VALUES (11500001, 11500001, 1, 3, 'Fräsen')" }))
            DataMethods2.glDBExecute(oClientInfo, sSql);
        try
        {
            var oTable = PlanningTable.goGetPlanningTableObject(oClientInfo, "PPSSubOrders");
            Assert.True(oTable.gbInit(oClientInfo, "PPSSubOrders", null));
            Assert.Equal("PA-115", oTable.gsGetBarParameter(oClientInfo, "week", new DateTime(2037, 6, 1), "11500001", 1000).Split(';')[1]);
        }
        finally
        {
            foreach (string sSql in asCleanUp) DataMethods2.glDBExecute(oClientInfo, sSql);
        }
    }

    [Fact]
    public void AnOrderWithAnEntryAlreadyWorkedOnIsNotMoved()
    {
        var oClientInfo = goSession();
        var oTable = PlanningTable.goGetPlanningTableObject(oClientInfo, "PPSPlanningOverviewDetails");
        Assert.True(oTable.gbInit(oClientInfo, "PPSPlanningOverviewDetails", null));

        Assert.False(oTable.gbMoveBar(oClientInfo, "day", new DateTime(2026, 3, 3), 1500, "PPSOrders-9602", 360));

        Assert.Contains("angearbeitet", oClientInfo.oErrors.sErrText());
        Assert.Equal(new DateTime(2026, 3, 3, 8, 0, 0), DataMethods.gdtGetDBValue(oClientInfo, "AllocFrom", "tsTempPPSPlanning", "EntryID=11503"));
    }
}
