using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using dorrador.FrontendApp.AspScheduler;
using dorrador.Sys.Data;
using Xunit;

// 073 AspScheduler: the web calendar's view builders.
public class AspSchedulerTests
{
    // The week grid always starts on the Monday of the date's week: a Sunday belongs to the week
    // that began six days before, and each of the 7 x 24 hour slots has two half-hour slots.
    [Fact]
    public void WeekGridOfASundayRunsFromTheMondayBefore()
    {
        string sHtml = SchedulerWeek.BuildSchedulerWeek(1440, 7, new DateTime(2026, 3, 15), 5, null, 100, 60, "", false);
        Assert.Contains("onTimeSlotClick(\"" + new DateTime(2026, 3, 9).ToString() + "\", 5)", sHtml);
        Assert.Contains("onTimeSlotClick(\"" + new DateTime(2026, 3, 15, 23, 30, 0).ToString() + "\", 5)", sHtml);
        Assert.DoesNotContain(new DateTime(2026, 3, 16).ToString(), sHtml);
        Assert.Equal(168, Regex.Matches(sHtml, "class='OneHourSlot'").Count);
    }

    // Three two-day appointments of another user, one after the other in the list: each is cut
    // into one piece a day, and every appointment's pieces come once.
    [Fact]
    public void MultiDayAppointmentsOfAnotherUserAreEachCutIntoOnePieceADay()
    {
        var oClientInfo = TestSession.goSession();
        var lstAppointments = new List<Appointment> { goAppointment(1, 10), goAppointment(2, 12), goAppointment(3, 14) };
        SchedulerTools.mConvertSingleToMultiDayAppt(oClientInfo, lstAppointments, "month", 0, 0, "", new DateTime(2026, 3, 1), new DateTime(2026, 3, 31));
        Assert.Equal(6, lstAppointments.Count);
        for (int lAllocationID = 1; lAllocationID <= 3; lAllocationID++)
            Assert.Equal(2, lstAppointments.FindAll(a => a.allocationID == lAllocationID).Count);
    }

    // A non-private appointment of ADM without attendees: a user with the general update right
    // but no right on ADM's calendar may not change it; with the right on that calendar he may.
    [Fact]
    public void AppointmentWithoutAttendeesNeedsTheRightOnTheCreatorsCalendar()
    {
        var oClientInfo = TestSession.goSession();
        var oEmployee = TestSession.goSession("wf00000000-0000-0000-0000-000000000009");
        string[] asCleanUp = { "DELETE FROM tsSecItemApprovals WHERE EntityID=9500 AND ItemID=7301", "DELETE FROM tsTasks WHERE TaskID=7301",
            "DELETE FROM tdResourcePlanningAllocation WHERE PlanningID=7301", "DELETE FROM tdResources WHERE ResourceID=7301" };
        foreach (string s in asCleanUp) DataMethods2.glDBExecute(oClientInfo, s);
        try
        {
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdResources (ResourceID, UserInitials, ResourceDesc) VALUES (7301, 'ADM', 'Kalender 73')");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsTasks (TaskID, TaskDesc, CreatorName, UserName, IsPrivate, ResourcePlanningID) VALUES (7301, 'Termin 73', 'ADM', 'ADM', 0, 7301)");

            Assert.True(SchedulerPermissions.gbTaskPermissionUpdate(oEmployee));
            Assert.False(new SchedulerPermissions(oEmployee, 7301).gbTaskPermissionUpdate());
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsSecItemApprovals (ItemID, EntityID, UserName, UserType, Permission) VALUES (7301, 9500, 'EMP', 0, 1)");
            Assert.True(new SchedulerPermissions(oEmployee, 7301).gbTaskPermissionUpdate());
        }
        finally
        {
            foreach (string s in asCleanUp) DataMethods2.glDBExecute(oClientInfo, s);
        }
    }

    static Appointment goAppointment(int lAllocationID, int lDay)
    {
        return new Appointment { allocationID = lAllocationID, creatorName = "EMP",
            taskDate = new DateTime(2026, 3, lDay, 9, 0, 0), taskDueDate = new DateTime(2026, 3, lDay + 1, 17, 0, 0),
            allocFrom = new DateTime(2026, 3, lDay, 9, 0, 0), allocTo = new DateTime(2026, 3, lDay + 1, 17, 0, 0) };
    }
}

public class AspSchedulerMonthTests
{
    // The month printout: six week rows from the Monday on or before the 1st (23.02. for March
    // 2026), and the resource's appointment in the cell of its day.
    [Fact]
    public void MonthPrintoutListsTheResourcesAppointmentInItsDay()
    {
        var oClientInfo = TestSession.goSession();
        string sHtml = SchedulerEvents.BuildSchedulerTable(oClientInfo, new DateTime(2026, 3, 15), "month", 3651);
        Assert.Equal(42, Regex.Matches(sHtml, "class='MonthDate'").Count);
        Assert.Contains("<div class='MonthDate'>23.02</div>", sHtml);
        Assert.Contains("<div class='MonthDate'>05.04</div>", sHtml);
        Assert.Contains("Kundentermin", sHtml);
    }
}
