/*
 * Builds a resource of its own under ID 3700041, with a time model of 8:00 to 16:00 on days 1 to 5
 * and one booking from 09:00 to 11:30. It then reads the percentage that a planning view prints
 * after the resource's name. msUtilisation renders one scale and extracts that number. mRemove
 * clears the rows both before the run and in the finally block, so a run that failed earlier does
 * not disturb the next one.
 */
using System.Text.RegularExpressions;
using static TestSession;
using dorrador.Sys.Data;
using dorrador.FrontendApp.AspScheduler;
using Xunit;

// 073 planning views: a resource's utilisation is its booked time against its time model's time
// (8 hours Monday to Friday here): 2.5 hours booked on Wednesday 11 March 2026 are 31 % of the day
// and 6 % of the week; a week without bookings shows 0 %.
public class SchedulerUtilisationTests
{
    static string msUtilisation(ClientInfo oClientInfo, System.DateTime dtDay, string sScale)
    {
        // The pattern takes only the whole number in the parentheses after the name, so a missing
        // or differently shaped label fails the assertion, which names the scale.
        Match m = Regex.Match(SchedulerEvents.BuildSchedulerTable(oClientInfo, dtDay, sScale, 3700041), "Monteur 37 \\((\\d+)%\\)");
        Assert.True(m.Success, sScale);
        return m.Groups[1].Value;
    }

    /// <summary>
    /// Deletes bookings and resources before the time model entries and the time model that they
    /// refer to.
    /// </summary>
    static void mRemove(ClientInfo oClientInfo)
    {
        DataMethods2.glDBDelete(oClientInfo, "tdResourceAllocation", "ResourceID=3700041");
        DataMethods2.glDBDelete(oClientInfo, "tdResources", "ResourceID=3700041");
        DataMethods2.glDBDelete(oClientInfo, "tdTimeModelEntries", "TimeModelID=3700041");
        DataMethods2.glDBDelete(oClientInfo, "tdTimeModels", "TimeModelID=3700041");
    }

    [Fact]
    public void PlanningViewsShowTheShareOfTheTimeModelThatIsBooked()
    {
        var oClientInfo = goSession();
        mRemove(oClientInfo);
        try
        {
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdTimeModels (TimeModelID, TimeModelDesc) VALUES (3700041, 'Vollzeit 37')");
            // Only the time part of 1899-12-30 08:00 to 16:00 counts, giving 8 hours on each of
            // days 1 to 5, or 40 hours a week.
            for (int lDay = 1; lDay <= 5; lDay++)
                DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdTimeModelEntries (TimeModelEntryID, TimeModelID, IsDay, Available, FromTime, ToTime) VALUES (" +
                    (3700040 + lDay) + ", 3700041, " + lDay + ", -1, '1899-12-30 08:00', '1899-12-30 16:00')");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdResources (ResourceID, TimeModelID, ResourceDesc) VALUES (3700041, 3700041, 'Monteur 37')");
            Assert.True(dorrador.BusinessTasks.Resources.ToolFunctions.glCreateResourceAllocation(oClientInfo, 3700041, 0, 0, "2026-03-11 09:00:00", "2026-03-11 11:30:00",
                dorrador.BusinessTasks.Resources.ToolFunctions.wfEnumAllocationPriority.Middle, 9000, 100, 0, "Montage 37") > 0);

            // 2.5 booked hours out of 8 come to 31.25 %, shown as 31.
            Assert.Equal("31", msUtilisation(oClientInfo, new System.DateTime(2026, 3, 11), "planningDay"));
            // 2.5 hours out of the week's 40 come to 6.25 %, shown as 6.
            Assert.Equal("6", msUtilisation(oClientInfo, new System.DateTime(2026, 3, 11), "planning"));
            // 18 March 2026 falls in the following week, which holds no booking.
            Assert.Equal("0", msUtilisation(oClientInfo, new System.DateTime(2026, 3, 18), "planning"));
        }
        finally { mRemove(oClientInfo); }
    }
}
