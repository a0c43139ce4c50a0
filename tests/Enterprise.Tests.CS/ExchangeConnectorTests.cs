/*
 * One test builds a single address, a resource with an allocation, one task and two connections:
 * an address connection and a calendar connection bound to that resource. It runs the timer once
 * to push them out and checks the contact and appointment in the mailbox. It then edits both
 * there, runs the timer again, and checks that the edits landed in tdAddresses and tsTasks. The
 * asCleanUp statements run both before seeding and in the finally block.
 */
using static TestSession;
using System;
using System.Linq;
using System.Net;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Microsoft.Exchange.WebServices.Data;
using Xunit;

// 089 Exchange connector: the timer service (TimerService / Timer) syncs both ways the owner's
// favourite address and an appointment of the connection's resource with the mailbox, which the EWS
// stand-in (stubs/ExchangeWebServices) keeps in this process: out to Exchange, changed there, back.
public class ExchangeConnectorTests
{
    /// <summary>
    /// This URL is stored as ExchangeURL and is also used to open the mailbox directly.
    /// </summary>
    const string sURL = "https://127.0.0.1/EWS/Exchange.asmx";

    [Fact]
    public void TimerServiceSyncsAContactAndAnAppointmentToExchangeAndBack()
    {
        var oClientInfo = goSession("wf00000000-0000-0000-0000-000000000089");
        // Record items are deleted before their connections. Each statement targets only this
        // test's fixed IDs.
        string[] asCleanUp = { "DELETE FROM TdExchangeRecordItems WHERE ExchangeConnectionID IN (8901,8902)",
            "DELETE FROM TdExchangeConnections WHERE ExchangeConnectionID IN (8901,8902)", "DELETE FROM tdAddresses WHERE AddressID=8901",
            "DELETE FROM tdAddressUserSettings WHERE AddressID=8901", "DELETE FROM tsTasks WHERE TaskID=8901",
            "DELETE FROM tdResourceAllocation WHERE AllocationID=8901", "DELETE FROM tdResources WHERE ResourceID=8901" };
        foreach (string s in asCleanUp)
            DataMethods2.glDBExecute(oClientInfo, s);
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "ExchangeURL", sURL);
        // Connection 8901 syncs addresses with the MyFavorites choice and resource 0. Connection
        // 8902 syncs the calendar of resource 8901 with no address choice. Both use the same
        // login, so one mailbox holds the contact and the appointment.
        foreach (string s in new[] {
            "INSERT INTO tdAddresses (AddressID, Matchcode, Name1, Street, PostalCode, City, Country, PhoneNr, EMail, InActive, CreationDate) VALUES (8901, 'EXKUNDE', 'Exchange Kunde', 'Seeweg 3', '20095', 'Hamburg', 'DE', '040 123', 'kunde@example.org', 0, '2025-01-02')",
            "INSERT INTO tdAddressUserSettings (AddressID, UserInitials, IsMyFavorit) VALUES (8901, 'ADM', -1)",
            "INSERT INTO tdResources (ResourceID, UserInitials) VALUES (8901, 'ADM')",
            "INSERT INTO tdResourceAllocation (AllocationID, AllocationPlanID, ResourceID, CalendarID) VALUES (8901, 8901, 8901, 0)",
            "INSERT INTO TdExchangeConnections (ExchangeConnectionID, ConnectionDesc, Mailaddress, Loginname, LoginPassword, OwnerUserInitial, SyncDataType, SyncDirection, AddressSyncFromDorrador, ResourceID, LogInfo) VALUES " +
            "(8901, 'Adressen', 'adm@example.org', 'adm', 'geheim', 'ADM', 'Addresses', 3, 'MyFavorites', 0, -1), (8902, 'Kalender', 'adm@example.org', 'adm', 'geheim', 'ADM', 'Calendar', 3, NULL, 8901, -1)" })
            DataMethods2.glDBExecute(oClientInfo, s);
        var oParams = new QueryParams("TaskID", 8901);
        // The task's date is the session's booking date, and its times are stored on day
        // 1900-01-01.
        oParams.AddParamDateTime("Day", oClientInfo.oClientProperties.dtBookingDate);
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tsTasks (TaskID, UserName, TaskDesc, TaskText, TaskDate, TaskDueDate, TaskTimeFrom, TaskTimeTo, ResourcePlanningID, TaskDone, CreationDate) " +
            "VALUES (@TaskID, 'ADM', 'Exchange Termin', 'Agenda', @Day, @Day, '1900-01-01 10:00', '1900-01-01 11:00', 8901, 0, '2025-01-02')", oParams);
        string sMsg = "";
        const string sParams = "<Params><DBName>enterprise</DBName></Params>";
        try
        {

            // The first run pushes the favourite address and the task out to the mailbox.
            Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "TimerService", "Timer", sParams, ref sMsg));

            var oMailbox = new ExchangeService(ExchangeVersion.Exchange2013) { Url = new Uri(sURL), Credentials = new NetworkCredential("adm", "geheim") };
            var oContact = oMailbox.FindItems(WellKnownFolderName.Contacts, null, new ItemView(100)).Cast<Contact>().Single(o => o.DisplayName == "Exchange Kunde");
            Assert.Equal("040 123", oContact.PhoneNumbers[PhoneNumberKey.BusinessPhone]);
            Assert.Equal("Hamburg", oContact.PhysicalAddresses[PhysicalAddressKey.Business].City);
            // Single with no filter expects the calendar to hold exactly one appointment.
            var oAppointment = oMailbox.FindItems(WellKnownFolderName.Calendar, null, new ItemView(100)).Cast<Appointment>().Single();
            Assert.Equal("Exchange Termin", oAppointment.Subject);
            // Only the date part is compared, because the time comes from the task's 10:00 start.
            Assert.Equal(oClientInfo.oClientProperties.dtBookingDate, oAppointment.Start.Date);

            oContact.PhoneNumbers[PhoneNumberKey.BusinessPhone] = "040 999";
            oContact.Update(ConflictResolutionMode.AlwaysOverwrite);
            oAppointment.Subject = "Exchange Termin verschoben";
            oAppointment.Location = "Raum 2";
            // Subject, location and business phone are changed in the mailbox before the second
            // run.
            oAppointment.Update(ConflictResolutionMode.AlwaysOverwrite);

            Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "TimerService", "Timer", sParams, ref sMsg));

            // Taken back as the owner's change of the company address it was (no title of the owner's initials).
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdAddresses", "AddressID=8901 AND PhoneNr='040 999' AND COALESCE(AddrTitle,'')='' AND ChangeUser='ADM'"));
            // The appointment's subject comes back as TaskDesc, and its location as TaskLocation.
            Assert.Equal("Exchange Termin verschoben", DataMethods.gsGetDBValue(oClientInfo, "TaskDesc", "tsTasks", "TaskID=8901"));
            Assert.Equal("Raum 2", DataMethods.gsGetDBValue(oClientInfo, "TaskLocation", "tsTasks", "TaskID=8901"));
        }
        finally
        {
            // The same deletes as the setup, run whether or not the checks passed.
            foreach (string s in asCleanUp)
                DataMethods2.glDBExecute(oClientInfo, s);
        }
    }
}
