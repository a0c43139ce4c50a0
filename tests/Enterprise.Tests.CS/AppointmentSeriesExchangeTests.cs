/*
 * Seeds a three-task weekly series with an Exchange calendar connection, runs the timer event that
 * syncs it, and checks in the mailbox that the series arrived as a single recurring appointment on
 * Tuesdays. It then deletes one occurrence and then the series' first task through
 * Appointment.gbDel, checks which Exchange item IDs are queued in TdExchangePendingDeletes after
 * each delete, and runs the timer again to empty both the queue and the mailbox. goCleanSession
 * both prepares and tears down, so the test always starts and ends without the 4691 rows.
 */
using static TestSession;
using System;
using System.Linq;
using System.Net;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Microsoft.Exchange.WebServices.Data;
using Xunit;
using General = dorrador.BusinessTasks.Base.General;

// A weekly series goes to Exchange with the recurrence of its
// tsTaskSeries row (089, TimerService/Timer); 158's Appointment.gbDel raises Appointment/Delete
// before it deletes, where 089's AppointmentDelete marks the Exchange appointments for deletion:
// an occurrence only its own, the series' first task the others too; the next run removes them.
public class AppointmentSeriesExchangeTests
{
    /// <summary>
    /// Parameters passed to every TimerService/Timer event this test raises.
    /// </summary>
    const string sParams = "<Params><DBName>enterprise</DBName></Params>";

    static ClientInfo goCleanSession()
    {
        // The session of the client ID passed here raises the timer events and performs all
        // database work.
        var oClientInfo = goSession("wf00000000-0000-0000-0000-000000000089");
        // Deletes run children first: queued deletes and record items before their connection, and
        // tasks and the series before the allocation and resource.
        foreach (string s in new[] { "DELETE FROM TdExchangePendingDeletes WHERE ExchangeConnectionID=4691", "DELETE FROM TdExchangeRecordItems WHERE ExchangeConnectionID=4691",
            "DELETE FROM TdExchangeConnections WHERE ExchangeConnectionID=4691", "DELETE FROM tsTasks WHERE TaskID BETWEEN 4691 AND 4693", "DELETE FROM tsTaskSeries WHERE TaskSeriesID=4691",
            "DELETE FROM tdResourceAllocation WHERE ResourceID=4691", "DELETE FROM tdResources WHERE ResourceID=4691" })
            DataMethods2.glDBExecute(oClientInfo, s);
        return oClientInfo;
    }

    static string[] masPending(ClientInfo oClientInfo)
    {
        var colIDs = new System.Collections.Generic.List<string>();
        // Only appointment entries of connection 4691 are read, ordered by item ID; callers that
        // compare them against another set reorder both sides themselves.
        Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "DeletedExchangeItemID", "TdExchangePendingDeletes", "ExchangeConnectionID=4691 AND Entity='Appointment'", "", "DeletedExchangeItemID");
        for (; !rs.EOF; rs.MoveNext()) colIDs.Add(rs["DeletedExchangeItemID"].sValue);
        return colIDs.ToArray();
    }

    static General.Appointment goLoad(ClientInfo oClientInfo, int lTaskID)
    {
        var o = new General.Appointment();
        // The load is asserted so that a missing task fails the test here rather than inside
        // gbDel.
        Assert.True(o.gbLoad(oClientInfo, lTaskID));
        return o;
    }

    [Fact]
    public void ASeriesGoesOutWithItsRecurrenceAndItsDeletedTasksLeaveExchange()
    {
        var oClientInfo = goCleanSession();
        try
        {
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "ExchangeURL", "https://127.0.0.1/EWS/Exchange.asmx");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdResources (ResourceID, UserInitials) VALUES (4691, 'ADM')");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO TdExchangeConnections (ExchangeConnectionID, ConnectionDesc, Mailaddress, Loginname, LoginPassword, OwnerUserInitial, " +
                "SyncDataType, SyncDirection, ResourceID, LogInfo) VALUES (4691, 'Reihe 46', 'reihe46@example.org', 'reihe46', 'geheim', 'ADM', 'Calendar', 3, 4691, -1)");
            var oParams = new QueryParams("Day", oClientInfo.oClientProperties.dtBookingDate);
            // Three tasks on the booking date and seven and fourteen days later, each from 08:00
            // to 08:30 (times on a 1900-01-01 date); only 4691 carries planning ID 4691 and cycle
            // 2, the other two have 0.
            DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tsTasks (TaskID, UserName, TaskDesc, TaskDate, TaskDueDate, TaskTimeFrom, TaskTimeTo, ResourcePlanningID, TaskSeriesID, TaskCycle, TaskDone, CreationDate) VALUES " +
                "(4691, 'ADM', 'Reihe 46', @Day, @Day, '1900-01-01 08:00', '1900-01-01 08:30', 4691, 4691, 2, 0, @Day), (4692, 'ADM', 'Reihe 46', @Day + 7, @Day + 7, '1900-01-01 08:00', '1900-01-01 08:30', 0, 4691, 0, 0, @Day), " +
                "(4693, 'ADM', 'Reihe 46', @Day + 14, @Day + 14, '1900-01-01 08:00', '1900-01-01 08:30', 0, 4691, 0, 0, @Day)", oParams);
            // The allocation ties plan 4691, the first task's ResourcePlanningID, to resource
            // 4691.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdResourceAllocation (AllocationID, AllocationPlanID, ResourceID, CalendarID) VALUES (4691, 4691, 4691, 0)");
            // The series row names 4691 as its task and sets only Tuesday, which is the single
            // weekday the mailbox check expects.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsTaskSeries (TaskSeriesID, TaskID, TaskCycle, TaskCycleCount, SeriesWeekCount, Tuesday) VALUES (4691, 4691, 2, 2, 1, -1)");
            string sMsg = "";
            // The first run pushes the series out; sMsg is reused by the second run.
            Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "TimerService", "Timer", sParams, ref sMsg));

            var oMailbox = new ExchangeService(ExchangeVersion.Exchange2013) { Url = new Uri("https://127.0.0.1/EWS/Exchange.asmx"), Credentials = new NetworkCredential("reihe46", "geheim") };
            // Single requires exactly one calendar item named "Reihe 46", so the series must
            // arrive as one recurring appointment and not as one per task; the cast fails unless
            // the recurrence is weekly.
            var oPattern = (Recurrence.WeeklyPattern)oMailbox.FindItems(WellKnownFolderName.Calendar, null, new ItemView(10)).Cast<Appointment>().Single(o => o.Subject == "Reihe 46").Recurrence;
            Assert.Equal(DayOfTheWeek.Tuesday, Assert.Single(oPattern.DaysOfTheWeek));
            Assert.Equal(3, oPattern.NumberOfOccurrences);

            // The occurrences' own Exchange appointments, as an earlier sync of them would have left them.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO TdExchangeRecordItems (ExchangeRecordItemID, ExchangeConnectionID, EntityID, RecordID, ExchangeItemID) VALUES " +
                "(9469201, 4691, 6600, 4692, 'occ4692'), (9469301, 4691, 6600, 4693, 'occ4693')");
            // Deleting an occurrence queues only that occurrence's own Exchange item.
            Assert.True(goLoad(oClientInfo, 4693).gbDel());
            Assert.Equal(new[] { "occ4693" }, masPending(oClientInfo));
            // The first task's Exchange ID, written by the first sync, is read before that task is
            // deleted so it can be compared with the queue afterwards.
            string sFirstID = DataMethods.gsGetDBValue(oClientInfo, "ExchangeItemID", "TdExchangeRecordItems", "RecordID=4691 AND ExchangeConnectionID=4691");
            Assert.True(goLoad(oClientInfo, 4691).gbDel());
            // Both sides are sorted ordinally because the database orders by its own collation;
            // occ4693, already queued, appears only once.
            Assert.Equal(new[] { sFirstID, "occ4692", "occ4693" }.OrderBy(s => s, StringComparer.Ordinal), masPending(oClientInfo).OrderBy(s => s, StringComparer.Ordinal));
            // The second run works off the queue: the mailbox calendar and the queue are both
            // empty afterwards.
            Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "TimerService", "Timer", sParams, ref sMsg));
            Assert.Empty(oMailbox.FindItems(WellKnownFolderName.Calendar, null, new ItemView(10)));
            Assert.Empty(masPending(oClientInfo));
            // The series' appointment, still in Exchange when the run fetched the mailbox's changes, is not made again.
            Assert.False(DataMethods.gbDBExists(oClientInfo, "TaskID", "tsTasks", "TaskDesc='Reihe 46' AND TaskID NOT BETWEEN 4691 AND 4693"));
        }
        finally { goCleanSession(); }
    }
}
