/*
 * Runs one end-to-end check against a running web host: the fixture starts the host with a
 * two-unit timer interval and a private mailbox folder. The test then seeds a resource and a
 * calendar Exchange connection for it, saves an appointment booked on that resource, and polls the
 * connection's mailbox until the timer has pushed the appointment there. The same delete
 * statements run before seeding and again at the end.
 */
using static TestSession;
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Microsoft.Exchange.WebServices.Data;
using Xunit;

// The web application's timer service (web/Global.asax, on TIMER_SERVICE_INTERVAL as
// web/start.sh sets it) raises TimerService/Timer for the seeded session with its database's name:
// an appointment saved here (158 Appointment, 09:15-10:45) reaches the mailbox of a calendar
// connection with its times of day, which the EWS stand-in keeps in the folder of
// EWS_MAILBOX_FOLDER, shared by the web host and this process.
public class TimerServiceTests : IClassFixture<TimerServiceTests.TimerApp>
{
    public class TimerApp : IDisposable
    {
        /// <summary>
        /// A fresh GUID in the name keeps each fixture's mailbox folder apart from any other.
        /// </summary>
        readonly string msFolder = Path.Combine(Path.GetTempPath(), "ews46" + Guid.NewGuid().ToString("N"));
        readonly AspSystemTests.WebApp moApp;

        public TimerApp()
        {
            // Both variables are set before the web host is built, so its start sees them.
            Environment.SetEnvironmentVariable("EWS_MAILBOX_FOLDER", msFolder);
            Environment.SetEnvironmentVariable("TIMER_SERVICE_INTERVAL", "2");
            // The finally block clears the interval even if the host fails to start, but the
            // mailbox folder stays set until Dispose.
            try { moApp = new AspSystemTests.WebApp(); }
            finally { Environment.SetEnvironmentVariable("TIMER_SERVICE_INTERVAL", null); }
        }

        public void Dispose()
        {
            // The host is stopped before its folder is removed.
            moApp.Dispose();
            Environment.SetEnvironmentVariable("EWS_MAILBOX_FOLDER", null);
            Directory.Delete(msFolder, true);
        }
    }

    [Fact]
    public void TheTimerOfTheWebStartSendsASavedAppointmentWithItsTimesToTheSharedMailbox()
    {
        var oClientInfo = goSession();
        // Child rows (record items, allocations) come before the connection and resource rows they
        // refer to.
        string[] asCleanUp = { "DELETE FROM TdExchangeRecordItems WHERE ExchangeConnectionID=4681", "DELETE FROM TdExchangeConnections WHERE ExchangeConnectionID=4681",
            "DELETE FROM tdResourceAllocation WHERE ResourceID=4681", "DELETE FROM tsTasks WHERE TaskDesc='Timer 46'", "DELETE FROM tdResources WHERE ResourceID=4681" };
        foreach (string s in asCleanUp) DataMethods2.glDBExecute(oClientInfo, s);
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "ExchangeURL", "https://127.0.0.1/EWS/Exchange.asmx");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdResources (ResourceID, UserInitials) VALUES (4681, 'ADM')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO TdExchangeConnections (ExchangeConnectionID, ConnectionDesc, Mailaddress, Loginname, LoginPassword, OwnerUserInitial, " +
            "SyncDataType, SyncDirection, ResourceID, LogInfo) VALUES (4681, 'Timer 46', 'timer46@example.org', 'timer46', 'geheim', 'ADM', 'Calendar', 3, 4681, -1)");
        try
        {
            var oAppointment = new dorrador.BusinessTasks.Base.General.Appointment();
            oAppointment.gbNew(oClientInfo);
            oAppointment.oMember.set_Prop("TaskDesc", "Timer 46");
            oAppointment.oMember.set_Prop("TaskDate", oClientInfo.oClientProperties.dtBookingDate);
            oAppointment.oMember.set_Prop("TaskDueDate", oClientInfo.oClientProperties.dtBookingDate);
            oAppointment.oMember.set_Prop("TaskTimeFrom", "09:15");
            oAppointment.oMember.set_Prop("TaskTimeTo", "10:45");
            oAppointment.AppointmentResources.bAdd(new dorrador.BusinessTasks.Base.General.AppointmentResource { lResourceID = 4681 }, -1);
            // A zero from glSave means the save failed.
            Assert.NotEqual(0, oAppointment.glSave(oClientInfo, false, false));
            // Its booking is a planning of the plannings' counter (as 121's and the PPS orders' are), not one that another may take.
            Assert.Equal(oAppointment.oMember.get_lProp("ResourcePlanningID", 0) + 1, RecordID.glGetNextRecordID(oClientInfo, "tdResourcePlannings"));

            var oMailbox = new ExchangeService(ExchangeVersion.Exchange2013) { Url = new Uri("https://127.0.0.1/EWS/Exchange.asmx"), Credentials = new NetworkCredential("timer46", "geheim") };
            Appointment oSent = null;
            // This makes at most 60 lookups, sleeping 500 ms after each, so the timer gets about
            // 30 seconds.
            for (int i = 0; i < 60 && oSent == null; i++, Thread.Sleep(500))
                oSent = oMailbox.FindItems(WellKnownFolderName.Calendar, null, new ItemView(10)).Cast<Appointment>().SingleOrDefault(o => o.Subject == "Timer 46");
            Assert.NotNull(oSent);
            // 9.25 hours after midnight of the booking date is 09:15, and 10.75 hours is 10:45.
            Assert.Equal(oClientInfo.oClientProperties.dtBookingDate.AddHours(9.25), oSent.Start);
            Assert.Equal(oClientInfo.oClientProperties.dtBookingDate.AddHours(10.75), oSent.End);
        }
        finally
        {
            // Each statement gets a new session from goSession, which refreshes LastAccess after
            // the long polling.
            foreach (string s in asCleanUp) DataMethods2.glDBExecute(goSession(), s);
        }
    }
}
