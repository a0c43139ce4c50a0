/*
 * Each test starts from goTimerSession, which clears every row in the 8911 to 8919 ranges and sets
 * ExchangeURL. The test then inserts connections with mConnection plus its own local rows, and
 * drives the sync by raising the timer event through mRunTimer. Between runs it reads or changes
 * items directly in a mailbox opened by goMailbox, then checks what the next run wrote back to the
 * database. goTimerSession is called again in each finally block purely for its deletes. Because
 * the ID ranges are shared, 8914 serves as a task connection in one test and an address connection
 * in another, and the cleanup between tests keeps them from colliding.
 */
using static TestSession;
using System;
using System.Linq;
using System.Net;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Microsoft.Exchange.WebServices.Data;
using Xunit;

// 089 Exchange connector through the rows that join it: the timer service (TimerService / Timer)
// against the EWS stand-in's mailboxes (kept in this process, each with the password of its first
// login), the save events of 158's Appointment and Task (Appointment/Save, Task/Save), 121's task
// delete (RessourceTools/DelTask), the address delete (EntityDelete/Addresses) and the dialog save of
// a connection through web/BaseEditMain.aspx (ExchangeConnections).
public class ExchangeConnector89Tests : IClassFixture<AspSystemTests.WebApp>
{
    /// <summary>
    /// This is the same address that goTimerSession stores as ExchangeURL and that goMailbox
    /// connects to, so the connector and the test reach the same mailboxes.
    /// </summary>
    const string sURL = "https://127.0.0.1/EWS/Exchange.asmx";
    /// <summary>
    /// Parameters for the timer event; every run in this class uses this database name.
    /// </summary>
    const string sTimerParams = "<Params><DBName>enterprise</DBName></Params>";
    readonly AspSystemTests.WebApp moApp;

    /// <summary>
    /// xUnit hands in the shared WebApp fixture; only the dialog test sends requests through it.
    /// </summary>
    public ExchangeConnector89Tests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    /// <summary>
    /// The deletes run in order, with pending deletes and record items removed before their
    /// connections. Addresses are removed both by ID and when they were imported from one of these
    /// connections, which covers contacts created in a mailbox. The 'Dialog 89%' clause catches the
    /// dialog test's connections, whose IDs the application assigns.
    /// </summary>
    static ClientInfo goTimerSession()
    {
        var oClientInfo = goSession("wf00000000-0000-0000-0000-000000000089");
        foreach (string s in new[] { "DELETE FROM TdExchangePendingDeletes WHERE ExchangeConnectionID BETWEEN 8911 AND 8919",
            "DELETE FROM TdExchangeRecordItems WHERE ExchangeConnectionID BETWEEN 8911 AND 8919", "DELETE FROM TdExchangeConnections WHERE ExchangeConnectionID BETWEEN 8911 AND 8919 OR ConnectionDesc LIKE 'Dialog 89%'",
            "DELETE FROM tdAddresses WHERE AddressID BETWEEN 8911 AND 8919 OR ImportedFromExchangeConnectionID BETWEEN 8911 AND 8919",
            "DELETE FROM tdAddressUserSettings WHERE AddressID BETWEEN 8911 AND 8919", "DELETE FROM tsTasks WHERE TaskID BETWEEN 8911 AND 8919",
            "DELETE FROM tdResourceAllocation WHERE AllocationPlanID BETWEEN 8911 AND 8919", "DELETE FROM tdResources WHERE ResourceID=8911" })
            DataMethods2.glDBExecute(oClientInfo, s);
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "ExchangeURL", sURL);
        return oClientInfo;
    }

    /// <summary>
    /// The parameterised insert uses sType both as the description and as SyncDataType. Every
    /// connection gets the same mail address, owner ADM, SyncDirection 3 and the MyFavorites
    /// address choice. The default ResourceID of 0 is for non-calendar connections.
    /// </summary>
    static void mConnection(ClientInfo oClientInfo, int lID, string sType, string sLogin, string sPassword, int lResourceID = 0)
    {
        var oParams = new QueryParams("ID", lID);
        oParams.AddParam("Type", sType);
        oParams.AddParam("Login", sLogin);
        oParams.AddParam("Password", sPassword);
        oParams.AddParam("ResourceID", lResourceID);
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO TdExchangeConnections (ExchangeConnectionID, ConnectionDesc, Mailaddress, Loginname, LoginPassword, OwnerUserInitial, SyncDataType, " +
            "SyncDirection, AddressSyncFromDorrador, ResourceID, LogInfo) VALUES (@ID, @Type, 'ex89@example.org', @Login, @Password, 'ADM', @Type, 3, 'MyFavorites', @ResourceID, -1)", oParams);
    }

    /// <summary>
    /// This raises one timer run. A false result fails the test and shows the returned message.
    /// </summary>
    static void mRunTimer(ClientInfo oClientInfo)
    {
        string sMsg = "";
        Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "TimerService", "Timer", sTimerParams, ref sMsg), sMsg);
    }

    /// <summary>
    /// A new service object is built for every call and always logs in with the same password that
    /// the connections in this class are given, so the test's logins match the connector's.
    /// </summary>
    static ExchangeService goMailbox(string sLogin) =>
        new ExchangeService(ExchangeVersion.Exchange2013) { Url = new Uri(sURL), Credentials = new NetworkCredential(sLogin, "geheim") };

    [Fact]
    public void TimerServiceSendsATaskWithItsStateTakesItBackAndDeletesIt()
    {
        var oClientInfo = goTimerSession();
        try
        {
            mConnection(oClientInfo, 8911, "Task", "ex89task", "geheim");
            // The task's date fields all use today's date.
            var oParams = new QueryParams("Day", DateTime.Today);
            // TaskState 1 with 40 percent and TaskDone 0 is expected to reach Exchange as
            // InProgress with 40 percent.
            DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tsTasks (TaskID, UserName, TaskDesc, TaskDate, TaskDueDate, TaskDone, TaskState, PercentComplete, CreationDate) " +
                "VALUES (8911, 'ADM', 'Exchange Aufgabe 89', @Day, @Day, 0, 1, 40, @Day)", oParams);

            mRunTimer(oClientInfo);

            // Single fails if the first run created the task twice or not at all.
            var oExchangeTask = goMailbox("ex89task").FindItems(WellKnownFolderName.Tasks, null, new ItemView(100)).Cast<Task>().Single(o => o.Subject == "Exchange Aufgabe 89");
            Assert.Equal("Exchange Aufgabe 89", oExchangeTask.Subject);
            Assert.Equal(TaskStatus.InProgress, oExchangeTask.Status);
            Assert.Equal(40, oExchangeTask.PercentComplete);

            oExchangeTask.Status = TaskStatus.Completed;
            oExchangeTask.PercentComplete = 100;
            oExchangeTask.Update(ConflictResolutionMode.AlwaysOverwrite);
            // The task was completed in the mailbox, so this second run brings that state back to
            // the database.
            mRunTimer(oClientInfo);

            // Taken back without a new change date (Task/Save honours NoChangeDateUpdate), so the
            // next run does not send it back as changed here.
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tsTasks", "TaskID=8911 AND TaskState=2 AND TaskDone=-1 AND PercentComplete=100 AND ChangeDate IS NULL"));
            // A save here stamps it.
            var oTask = new dorrador.BusinessTasks.Base.General.Task();
            Assert.True(oTask.gbLoad(oClientInfo, 8911));
            oTask.oMember.set_Prop("TaskDesc", "Exchange Aufgabe 89 erledigt");
            // glSave returns the saved task's ID, 8911, and unlike the sync it sets ChangeDate.
            Assert.Equal(8911, oTask.glSave(oClientInfo, false));
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tsTasks", "TaskID=8911 AND ChangeDate IS NOT NULL"));

            // 121's delete queues the Exchange task's removal (RessourceTools/DelTask), which the next run carries out.
            Assert.True(dorrador.BusinessTasks.Resources.ToolFunctions.gbDelTask(oClientInfo, "8911"));
            // Deleting the task only queues one pending delete with Entity 'Task'; the mailbox
            // item stays until the next run.
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "TdExchangePendingDeletes", "ExchangeConnectionID=8911 AND Entity='Task'"));
            mRunTimer(oClientInfo);
            // The check uses StartsWith because no run took place after the local rename, so the
            // mailbox may still hold the old subject.
            Assert.DoesNotContain(goMailbox("ex89task").FindItems(WellKnownFolderName.Tasks, null, new ItemView(100)).Cast<Task>(), o => o.Subject.StartsWith("Exchange Aufgabe 89"));
        }
        finally { goTimerSession(); }
    }

    // A task done here and opened again in the mailbox comes back not done.
    [Fact]
    public void TimerServiceTakesBackAReopenedTaskAsNotDone()
    {
        var oClientInfo = goTimerSession();
        try
        {
            mConnection(oClientInfo, 8914, "Task", "ex89open", "geheim");
            // This task starts as done: TaskDone -1, state 2 and 100 percent, so the first run
            // must send it as complete.
            DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tsTasks (TaskID, UserName, TaskDesc, TaskDate, TaskDueDate, TaskDone, TaskState, PercentComplete, CreationDate) " +
                "VALUES (8914, 'ADM', 'Exchange Aufgabe 89 offen', @Day, @Day, -1, 2, 100, @Day)", new QueryParams("Day", DateTime.Today));
            mRunTimer(oClientInfo);

            var oExchangeTask = goMailbox("ex89open").FindItems(WellKnownFolderName.Tasks, null, new ItemView(100)).Cast<Task>().Single(o => o.Subject == "Exchange Aufgabe 89 offen");
            Assert.True(oExchangeTask.IsComplete);
            oExchangeTask.Status = TaskStatus.InProgress;
            oExchangeTask.PercentComplete = 50;
            oExchangeTask.Update(ConflictResolutionMode.AlwaysOverwrite);
            mRunTimer(oClientInfo);

            // Reopening the task in the mailbox at 50 percent comes back as TaskDone 0 and
            // TaskState 1.
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tsTasks", "TaskID=8914 AND TaskDone=0 AND TaskState=1 AND PercentComplete=50"));
        }
        finally { goTimerSession(); }
    }

    [Fact]
    public void TimerServiceTakesBackAnAppointmentWithItsTimesAndANewContact()
    {
        var oClientInfo = goTimerSession();
        try
        {
            // The calendar connection is tied to resource 8911, whose allocation plan 8911 is the
            // task's ResourcePlanningID.
            mConnection(oClientInfo, 8912, "Calendar", "ex89cal", "geheim", 8911);
            // The address connection uses the same login, so the contact saved below in that same
            // mailbox is picked up by connection 8913.
            mConnection(oClientInfo, 8913, "Addresses", "ex89cal", "geheim");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdResources (ResourceID, UserInitials) VALUES (8911, 'ADM')");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdResourceAllocation (AllocationID, AllocationPlanID, ResourceID, CalendarID) VALUES (8911, 8911, 8911, 0)");
            var oParams = new QueryParams("Day", oClientInfo.oClientProperties.dtBookingDate);
            // The date goes in TaskDate, and the times are stored on day 1900-01-01 (10:00 to
            // 11:00).
            DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tsTasks (TaskID, UserName, TaskDesc, TaskDate, TaskDueDate, TaskTimeFrom, TaskTimeTo, ResourcePlanningID, TaskDone, CreationDate) " +
                "VALUES (8912, 'ADM', 'Termin 89', @Day, @Day, '1900-01-01 10:00', '1900-01-01 11:00', 8911, 0, '2025-01-02')", oParams);

            mRunTimer(oClientInfo);

            var oMailbox = goMailbox("ex89cal");
            var oAppointment = oMailbox.FindItems(WellKnownFolderName.Calendar, null, new ItemView(100)).Cast<Appointment>().Single(o => o.Subject == "Termin 89");
            // The appointment moves to 14:00 to 15:30 on the booking date, as traced in the checks
            // below: plus 14 hours and plus 15.5 hours.
            oAppointment.Start = oClientInfo.oClientProperties.dtBookingDate.AddHours(14);
            oAppointment.End = oClientInfo.oClientProperties.dtBookingDate.AddHours(15.5);
            oAppointment.Update(ConflictResolutionMode.AlwaysOverwrite);
            var oContact = new Contact(oMailbox) { GivenName = "Greta", Surname = "Sägewerk", DisplayName = "Greta Sägewerk" };
            oContact.PhysicalAddresses[PhysicalAddressKey.Home] = new PhysicalAddressEntry { Street = "Sägeweg 4", PostalCode = "79098", City = "Freiburg" };
            oContact.Save(WellKnownFolderName.Contacts);

            mRunTimer(oClientInfo);

            // The moved times come back on day zero, the booking of the resource with them; the
            // change date stays as it was (Appointment/Save honours NoChangeDateUpdate).
            Assert.Equal(new DateTime(1900, 1, 1, 14, 0, 0), DataMethods.gdtGetDBValue(oClientInfo, "TaskTimeFrom", "tsTasks", "TaskID=8912", DateTime.MinValue));
            Assert.Equal(new DateTime(1900, 1, 1, 15, 30, 0), DataMethods.gdtGetDBValue(oClientInfo, "TaskTimeTo", "tsTasks", "TaskID=8912", DateTime.MinValue));
            // The allocation holds the full date and time, so here it is the booking date plus 14
            // hours instead of day zero.
            Assert.Equal(oClientInfo.oClientProperties.dtBookingDate.AddHours(14), DataMethods.gdtGetDBValue(oClientInfo, "AllocFrom", "tdResourceAllocation", "AllocationPlanID=8911", DateTime.MinValue));
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tsTasks", "TaskID=8912 AND ChangeDate IS NULL"));
            // The contact made there is a new address here.
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdAddresses", "ImportedFromExchangeConnectionID=8913 AND Street='Sägeweg 4' AND City='Freiburg' AND AddressERPID IS NULL"));

            // A save here stamps the change date.
            var oLocal = new dorrador.BusinessTasks.Base.General.Appointment();
            Assert.True(oLocal.gbLoad(oClientInfo, 8912));
            // Saving through the business object returns the ID 8912 and sets the change date that
            // the sync left empty.
            Assert.Equal(8912, oLocal.glSave(oClientInfo, false, false));
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tsTasks", "TaskID=8912 AND ChangeDate IS NOT NULL"));
        }
        finally { goTimerSession(); }
    }

    [Fact]
    public void DeletedAddressLeavesTheMailboxAndAWrongPasswordSwitchesTheConnectionOff()
    {
        var oClientInfo = goTimerSession();
        try
        {
            mConnection(oClientInfo, 8914, "Addresses", "ex89adr", "geheim");
            // Both addresses are active, and the next insert marks them as favourites of ADM. ADM
            // is the connection owner, and MyFavorites is its address choice, so the first run
            // sends both.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAddresses (AddressID, Matchcode, Name1, City, InActive, CreationDate) VALUES " +
                "(8911, 'ADR89A', 'Adresse 89 A', 'Ulm', 0, '2025-01-02'), (8912, 'ADR89B', 'Adresse 89 B', 'Ulm', 0, '2025-01-02')");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAddressUserSettings (AddressID, UserInitials, IsMyFavorit) VALUES (8911, 'ADM', -1), (8912, 'ADM', -1)");
            mRunTimer(oClientInfo);
            // Only contacts whose name starts with "Adresse 89" are counted, so other contacts in
            // the mailbox do not matter. Because this is a Func, each call reads the mailbox
            // again.
            Func<string[]> asContacts = () => goMailbox("ex89adr").FindItems(WellKnownFolderName.Contacts, null, new ItemView(100)).Select(o => ((Contact)o).DisplayName).Where(s => s.StartsWith("Adresse 89")).ToArray();
            // The names are sorted before comparing, so the order the mailbox returns them in does
            // not matter.
            Assert.Equal(new[] { "Adresse 89 A", "Adresse 89 B" }, asContacts().OrderBy(s => s));

            string sMsg = "";
            Assert.True(EntitiesT.gbDeleteEntity(oClientInfo, "Addresses", 8911, ref sMsg), sMsg);
            // Deleting the entity queues one pending delete with Entity 'Address' for this
            // connection; the next run carries it out.
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "TdExchangePendingDeletes", "ExchangeConnectionID=8914 AND Entity='Address'"));
            mRunTimer(oClientInfo);
            Assert.Equal(new[] { "Adresse 89 B" }, asContacts());

            // The mailbox refuses a login with another password: nothing is sent, and the
            // connection is switched off as after the server's 401.
            DataMethods2.glDBExecute(oClientInfo, "UPDATE TdExchangeConnections SET LoginPassword='falsch' WHERE ExchangeConnectionID=8914");
            // The change date is set so that the next run has an outgoing change to send.
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdAddresses SET Name1='Adresse 89 C', ChangeDate=GETDATE() WHERE AddressID=8912");
            mRunTimer(oClientInfo);
            // The failed login sets InActive to -1 on the connection.
            Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "InActive", "TdExchangeConnections", "ExchangeConnectionID=8914"));
            // Address 8912 still appears under its old name, so the rename was not sent.
            Assert.Equal(new[] { "Adresse 89 B" }, asContacts());
        }
        finally { goTimerSession(); }
    }

    [Fact]
    public void ConnectionDialogIsSavedThroughBaseEditMainAndASecondActiveAddressConnectionIsRefused()
    {
        var oClientInfo = goTimerSession();
        // ClientID comes from TestSession. PageIndex 0 targets the ExchangeConnections edit form.
        string sPage = "BaseEditMain.aspx?ClientID=" + ClientID + "&EditName=ExchangeConnections&PageIndex=0";
        // This builds the URL-escaped form XML. Only the description and the address choice vary
        // between calls. The owner is EX89, so the refusal of the second connection below is about
        // EX89's connections.
        Func<string, string, string> sValues = (sDesc, sAddresses) => Uri.EscapeDataString("<Values><txtConnectionDesc>" + sDesc + "</txtConnectionDesc>" +
            "<txtMailaddress>dialog89@example.org</txtMailaddress><txtLoginname>dialog89</txtLoginname><cboOwnerUserInitial>EX89</cboOwnerUserInitial>" +
            "<cboSyncDataType>Addresses</cboSyncDataType><cboSyncDirection>3</cboSyncDirection><cboAddressSyncFromDorrador>" + sAddresses + "</cboAddressSyncFromDorrador>" +
            "<chkInActive>0</chkInActive><txtDlgLoginPassword>Geheim 89</txtDlgLoginPassword></Values>");
        try
        {
            string sAnswer = moApp.sRequest(sPage, "XmlNewValues=" + sValues("Dialog 89 A", "MyFavorites"), null, "application/x-www-form-urlencoded");
            // The application assigns the new connection's ID, so the test looks it up by
            // description.
            int lID = DataMethods.glGetDBValue(oClientInfo, "ExchangeConnectionID", "TdExchangeConnections", "ConnectionDesc='Dialog 89 A'");
            // A successful save answers "OK;" followed by the new ID.
            Assert.Contains("<p id=\"Answer\">OK;" + lID + "</p>", sAnswer);
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "TdExchangeConnections", "ExchangeConnectionID=" + lID +
                " AND Loginname='dialog89' AND SyncDataType='Addresses' AND SyncDirection=3 AND AddressSyncFromDorrador='MyFavorites' AND InActive=0"));
            // The password is kept encrypted.
            string sPassword = DataMethods.gsGetDBValue(oClientInfo, "LoginPassword", "TdExchangeConnections", "ExchangeConnectionID=" + lID);
            Assert.StartsWith("$_$", sPassword);
            // Decrypting the stored value gives back the password typed into the dialog.
            Assert.Equal("Geheim 89", dorrador.BusinessTasks.Base.ExchangeConnector.ExchangeMethods.gsDecryptPwd(sPassword));

            // A second active address connection of the owner, and one without its address choice, are refused.
            Assert.Contains("ERROR;Es darf nur eine aktive Verbindung f", moApp.sRequest(sPage, "XmlNewValues=" + sValues("Dialog 89 B", "MyFavorites"), null, "application/x-www-form-urlencoded"));
            // An empty address choice is refused on its own, whatever connections already exist.
            Assert.Contains("ERROR;Adressauswahl muss ausgew", moApp.sRequest(sPage, "XmlNewValues=" + sValues("Dialog 89 C", ""), null, "application/x-www-form-urlencoded"));
        }
        finally { goTimerSession(); }
    }
}
