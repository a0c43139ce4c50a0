using static TestSession;
using dorrador.Sys.Data;
using dorrador.FrontendApp.AspScheduler;
using Xunit;

// 073 scheduler over 121 resources: a booking that 121 makes for resource 3651 (section 073) on
// 11 March 2026 shows in the day, week, month and planning views once the user shows plannings
// (tsUserResourceAllocationEvents 'Plannings'); the planning views reckon the day's capacity from
// the resource's time model (121 TimeLine).
public class SchedulerPlanningTests
{
    [Fact]
    public void BookingOfTheResourceShowsInEveryViewOfItsDay()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdResourceAllocation", "AllocDesc='Montage 28'");
        DataMethods2.glDBDelete(oClientInfo, "tsUserResourceAllocationEvents", "UserName='ADM' AND UserType=0 AND EventName='Plannings'");
        int lAllocationID = dorrador.BusinessTasks.Resources.ToolFunctions.glCreateResourceAllocation(oClientInfo, 3651, 0, 0, "2026-03-11 09:00:00", "2026-03-11 11:00:00",
            dorrador.BusinessTasks.Resources.ToolFunctions.wfEnumAllocationPriority.Middle, 0, 100, 0, "Montage 28");
        Assert.True(lAllocationID > 0);
        var dtDay = new System.DateTime(2026, 3, 11);
        // A booking without a task stays hidden until the user shows plannings.
        Assert.DoesNotContain("Montage 28", SchedulerEvents.BuildSchedulerTable(oClientInfo, dtDay, "day", 3651));
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsUserResourceAllocationEvents (UserName, UserType, EventName, ShowInCalendar) VALUES ('ADM', 0, 'Plannings', -1)");
        try
        {
            foreach (string sScale in new[] { "day", "week", "month", "planning", "planningDay" })
                Assert.Contains("Montage 28", SchedulerEvents.BuildSchedulerTable(oClientInfo, dtDay, sScale, 3651));
        }
        finally
        {
            DataMethods2.glDBDelete(oClientInfo, "tsUserResourceAllocationEvents", "UserName='ADM' AND UserType=0 AND EventName='Plannings'");
            DataMethods2.glDBDelete(oClientInfo, "tdResourceAllocation", "AllocationID=" + lAllocationID);
        }
    }
}
