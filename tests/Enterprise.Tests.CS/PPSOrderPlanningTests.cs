/*
 * Builds a one-position PPS order by raw SQL, with a machine resource and a scheduling row for
 * that position, and follows its work plan from creation to deletion. Creating the plan must write
 * a planning whose allocation sits on the resource at the scheduled start, and the scheduler's day
 * table for that resource must then show the order number. Deleting the plan must take the
 * allocation off again. The rows are deleted before they are inserted, so rows left by an earlier
 * failed run do not block the inserts; the inserted rows stay in place after the test.
 */
using static TestSession;
using dorrador.BusinessTasks.PPS.PPSOrders;
using dorrador.FrontendApp.AspScheduler;
using dorrador.Sys.Data;
using Xunit;

// 116 work plan of the PPS order 2800001 (its work process 'Drehen' scheduled by journal
// 2800001 on the resource 2800001, 12 March 2026 08:00-10:00): the work plan books the time on the
// resource (121 planning allocation, then the resource's allocation), and 073's scheduler shows it.
public class PPSOrderPlanningTests
{
    [Fact]
    public void WorkPlanOfAScheduledOrderIsBookedOnItsResource()
    {
        var oClientInfo = goSession();
        // Deletes run first and take dependent rows before the rows they refer to: scheduling and
        // journal rows before positions, states before the order, the resource before its type.
        // The inserts then run in the reverse order, and the scheduling row's Duration of 7200 is
        // the two hours between its start and end, in the seconds of the resource type.
        foreach (string sSql in new[] {
            "DELETE FROM tsTempPPSScheduling WHERE PPSJournalID=2800001", "DELETE FROM tdPPSJournalOrderPosStates WHERE PPSJournalID=2800001",
            "DELETE FROM tdPPSOrderPositions WHERE PPSOrderID=2800001", "DELETE FROM tdPPSOrderStates WHERE PPSOrderID=2800001",
            "DELETE FROM tdPPSOrders WHERE PPSOrderID=2800001", "DELETE FROM tdResources WHERE ResourceID=2800001",
            "DELETE FROM tdResourceTypes WHERE ResourceTypeID=2800001",
            // A machine resource of a type booked in seconds.
            "INSERT INTO tdResourceTypes (ResourceTypeID, ResourceTypeDesc, Unit) VALUES (2800001, 'Maschine 28', 's')",
            "INSERT INTO tdResources (ResourceID, ResourceTypeID, ResourceDesc) VALUES (2800001, 2800001, 'Drehbank 28')",
            "INSERT INTO tdPPSOrders (PPSOrderID, PPSOrderNumber, ProductID, OrderQuantity) VALUES (2800001, 'PA-2800001', 9651, 4)",
            "INSERT INTO tdPPSOrderStates (PPSOrderID, State1) VALUES (2800001, 4)",
            "INSERT INTO tdPPSOrderPositions (PPSOrderPosID, PPSOrderID, ParentPosID, PosIndex, ComponentPosTypeID, ReferenceKeyID, DescriptionText, ComponentQuantity) VALUES " +
                "(280000101, 2800001, 0, 1, 3, 9601, 'Drehen', 0)",
            "INSERT INTO tdPPSJournalOrderPosStates (PPSJournalPosID, PPSJournalID, PPSOrderPosID) VALUES (2800001, 2800001, 280000101)",
            "INSERT INTO tsTempPPSScheduling (UserInitials, PPSJournalID, PPSOrderPosID, TimeTypeID, ResourceID, StartDate, EndDate, Duration) VALUES " +
                "('ADM', 2800001, 280000101, 1, 2800001, '2026-03-12 08:00', '2026-03-12 10:00', 7200)" })
            DataMethods2.glDBExecute(oClientInfo, sSql);
        // The cache key carries the order's ID and the value is the journal ID of the scheduling
        // row; in the purchase tests, an order without such an entry gets no work plan.
        oClientInfo.oSessionCache.gbSetValue("PPS", "CurrentJournal_2800001", "JournalID", 2800001);
        var oOrder = new PPSOrder();
        Assert.True(oOrder.bLoad(oClientInfo, 2800001));

        Assert.True(PPSOrderWorkPlanFunctions.gbCreateWorkplan(oClientInfo, oOrder), oClientInfo.oErrors.sErrText());
        // The planning is reached only through the order's work plan positions, so MAX over them
        // picks the one just written; the default 0 makes a missing plan fail the next assert.
        int lPlanningID = DataMethods.glGetDBValue(oClientInfo, "MAX(p.PlanningID)", "tdPPSOrderWorkplanPositions p INNER JOIN tdPPSOrderWorkplans w ON w.PPSOrderWorkplanID=p.PPSOrderWorkplanID",
            "w.PPSOrderID=2800001", 0);
        Assert.True(lPlanningID > 0);
        Assert.Equal(2800001, DataMethods.glGetDBValue(oClientInfo, "ResourceID", "tdResourcePlanningAllocation", "PlanningID=" + lPlanningID, 0));
        // Only the start of the allocation is compared with the scheduling row; its end and amount
        // are not checked.
        Assert.Equal(new System.DateTime(2026, 3, 12, 8, 0, 0), DataMethods.gdtGetDBValue(oClientInfo, "AllocFrom", "tdResourceAllocation", "ResourceID=2800001 AND AllocationPlanID=" + lPlanningID));
        // The NOT EXISTS guard adds ADM's 'Plannings' event row only if it is missing, and the
        // finally below deletes that row whether or not the scheduler assert passes.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsUserResourceAllocationEvents (UserName, UserType, EventName, ShowInCalendar) SELECT 'ADM', 0, 'Plannings', -1 " +
            "WHERE NOT EXISTS (SELECT 1 FROM tsUserResourceAllocationEvents WHERE UserName='ADM' AND UserType=0 AND EventName='Plannings')");
        try { Assert.Contains("PA-2800001", SchedulerEvents.BuildSchedulerTable(oClientInfo, new System.DateTime(2026, 3, 12), "day", 2800001)); }
        finally { DataMethods2.glDBDelete(oClientInfo, "tsUserResourceAllocationEvents", "UserName='ADM' AND UserType=0 AND EventName='Plannings'"); }

        // Deleting the work plan takes the booking off the resource.
        Assert.True(PPSOrderWorkPlanFunctions.gbDeleteWorkplans(oClientInfo, oOrder), oClientInfo.oErrors.sErrText());
        // The allocation is looked up by its plan ID, since its own AllocationID is never read.
        Assert.False(DataMethods.gbDBExists(oClientInfo, "AllocationID", "tdResourceAllocation", "AllocationPlanID=" + lPlanningID));
    }
}
