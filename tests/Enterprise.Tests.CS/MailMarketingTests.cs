/*
 * Runs mail, newsletter and marketing features through ServerProcess.aspx, the folder edit dialog
 * and direct library calls. SMTP and POP3 servers are played by TcpListeners on loopback inside
 * the test. Each test first deletes and then inserts its folders, rules, addresses or emissions
 * with SQL, triggers the feature, stops its listener, and checks the database and the sessions the
 * listener collected. Outgoing folders get SMTPServer and SMTPPort pointing at the listener, so
 * sent mails reach the queue handed to moSmtp. The class fixture supplies the web application, and
 * Dispose removes the test folders after each test.
 */
using static TestSession;
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using dorrador.BusinessTasks.Base.MailTools;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Main;
using Xunit;

// Mail, CRM and marketing: a mail rule's forward with the header block of
// web/IE50/Mail/MailEditor/MailEditorHeaderRulePrint.xml and a newsletter emission, both on
// ServerProcess.aspx; the newsletter's placeholders in 158's texts; the timer's newsletter send; a
// fetched folder's mailing list; a target group over marketing groups and an event's participants.
// Mails go by SMTP to a listener of the test on 127.0.0.1. IDs 42xxxxx, mail folders of ADM.
[Collection("Mail")]
public class MailMarketingTests : IClassFixture<AspSystemTests.WebApp>, IDisposable
{
    /// <summary>
    /// Web application fixture shared by the class. sRequest sends a page request and returns the
    /// response text that the tests compare.
    /// </summary>
    readonly AspSystemTests.WebApp moApp;

    // The folders go with each test: the outgoing ones, sending to a listener since closed, would take other tests' mails.
    public void Dispose() => gRemoveMailFolders(goSession(), "MailFolderID BETWEEN 4200000 AND 4299999 OR MailFolderName='Newsletter 42'");

    /// <summary>
    /// xUnit passes in the class fixture, which the class holds for the page requests.
    /// </summary>
    public MailMarketingTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    /// <summary>
    /// Runs the statements in the given order. Callers rely on this: child rows are deleted before
    /// the rows they refer to, and inserts come last.
    /// </summary>
    static void Exec(ClientInfo oClientInfo, params string[] asSQL)
    {
        foreach (string sSQL in asSQL) DataMethods2.glDBExecute(oClientInfo, sSQL);
    }

    // A mail folder of ADM (its mails, properties and rules removed first); an outgoing folder sends
    // by SMTP to the listener.
    static void mFolder(ClientInfo oClientInfo, int lFolderID, string sType, string sEMail, TcpListener oSmtp = null)
    {
        // Contents go before their mail infos, and infos before properties and the folder. The
        // folder is then inserted again, named F plus its ID and owned by ADM, so each test starts
        // with an empty folder.
        Exec(oClientInfo, "DELETE FROM tdMailContents WHERE MailID IN (SELECT MailID FROM tdMailInfos WHERE FolderID=" + lFolderID + ")",
            "DELETE FROM tdMailInfos WHERE FolderID=" + lFolderID, "DELETE FROM tdMailFolderProperties WHERE MailFolderID=" + lFolderID,
            "DELETE FROM tdMailFolders WHERE MailFolderID=" + lFolderID,
            "INSERT INTO tdMailFolders(MailFolderID,MailFolderName,MailFolderType,Owner) VALUES (" + lFolderID + ",'F" + lFolderID + "','" + sType + "','ADM')");
        // Properties are written after the folder row exists.
        mFolderProperties(oClientInfo, lFolderID, sEMail, oSmtp);
    }

    /// <summary>
    /// Always sets the EMail property. With a listener it also sets SMTPServer and SMTPPort, and
    /// without one the folder keeps no SMTP settings from this call.
    /// </summary>
    static void mFolderProperties(ClientInfo oClientInfo, int lFolderID, string sEMail, TcpListener oSmtp)
    {
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "EMail", sEMail);
        if (oSmtp == null) return;
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "SMTPServer", "127.0.0.1");
        // The port is read from the endpoint because the listener was bound to port 0.
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "SMTPPort", ((IPEndPoint)oSmtp.LocalEndpoint).Port.ToString());
    }

    // An SMTP listener that keeps what each session delivered.
    static TcpListener moSmtp(ConcurrentQueue<string> colSent)
    {
        // Port 0 lets the system choose a free port, so parallel or repeated runs do not clash.
        var oListener = new TcpListener(IPAddress.Loopback, 0);
        oListener.Start();
        // Receives sessions one after another on a background task and queues each result. The
        // loop ends only when a call throws, for example after Stop, and the empty catch ends the
        // task quietly.
        Task.Run(() => { try { while (true) colSent.Enqueue(msReceiveOne(oListener)); } catch { } });
        return oListener;
    }

    /// <summary>
    /// int.Parse needs the returned ID text to be a single number, so this is used on folders
    /// expected to hold exactly one mail.
    /// </summary>
    static EMail goMail(ClientInfo oClientInfo, int lFolderID)
    {
        var oMail = new EMail();
        Assert.True(oMail.gbLoadInfo(oClientInfo, int.Parse(FolderFunctions.gsGetFolderMailIDs(oClientInfo, lFolderID))));
        return oMail;
    }

    [Fact]
    public void RuleForwardOnTheProcessPageCarriesTheMailsHeader()
    {
        var oClientInfo = goSession();
        // The queue is never read here; the forward is checked through the mail the rule keeps in
        // the outgoing folder.
        var oSmtp = moSmtp(new ConcurrentQueue<string>());
        mFolder(oClientInfo, 4200001, "mfIncome", "office42a@127.0.0.1");
        mFolder(oClientInfo, 4200002, "mfOutgoing", "office42a@127.0.0.1", oSmtp);
        // Rule 4200001 on the incoming folder has one Subject condition with value Auftrag and
        // AllConditions -1. Its Forward action names a TargetEMail and keeps the forward in folder
        // 4200002 through SaveFolderID.
        Exec(oClientInfo, "DELETE FROM tdMailRules WHERE MailRuleID=4200001", "DELETE FROM tdMailRuleConditions WHERE MailRuleID=4200001",
            "DELETE FROM tdMailRuleConditionProperties WHERE MailRuleID=4200001", "DELETE FROM tdMailRuleActions WHERE MailRuleID=4200001",
            "DELETE FROM tdMailRuleActionProperties WHERE MailRuleID=4200001",
            "INSERT INTO tdMailRules(MailRuleID,FolderID,AllConditions) VALUES (4200001,4200001,-1)",
            "INSERT INTO tdMailRuleConditions(MailRuleID,MailConditionName) VALUES (4200001,'Subject')",
            "INSERT INTO tdMailRuleConditionProperties(MailRuleID,MailConditionName,ConditionName,ConditionProp) VALUES (4200001,'Subject','Subject','Auftrag')",
            "INSERT INTO tdMailRuleActions(MailRuleID,MailActionName) VALUES (4200001,'Forward')",
            "INSERT INTO tdMailRuleActionProperties(MailRuleID,MailActionName,ActionName,ActionProp) VALUES (4200001,'Forward','TargetEMail','chef42@127.0.0.1'),(4200001,'Forward','SaveFolderID','4200002')");
        // Two mails, of which only the first has the condition value in its subject.
        foreach (string sSubject in new[] { "Auftrag 42", "Frage 42" })
        {
            var oMail = new EMail { lFolderID = 4200001, sOwner = "ADM", sSubject = sSubject, oFrom = new EMailAddress("Kunde 42 <kunde42@x.test>"), sContentType = "text/plain" };
            oMail.colTo.Add(new EMailAddress("office42a@127.0.0.1"));
            oMail.colCC.Add(new EMailAddress("lager42@x.test"));
            oMail.colMailBody.Add(new EMailContent { sContentType = "text/plain", sContentBody = "Bitte 5 Stück liefern." });
            // Saving with lFolderID 4200001 puts both mails in the folder that MailRunRules is
            // asked to read.
            Assert.True(oMail.gbSaveInfo(oClientInfo));
        }

        // The page answers OK and the count 2, which matches the two mails saved above, although
        // only one of them matches the rule.
        Assert.Equal("OK;2", moApp.sRequest("ServerProcess.aspx?ClientID=" + ClientID + "&Process=MailRunRules&Params=" +
            Uri.EscapeDataString("<Params><txtMailFolderID>4200001</txtMailFolderID><cboReadMode>0</cboReadMode><RuleIDs>4200001</RuleIDs></Params>")));
        // The listener is stopped before the outgoing folder is read; its task then ends through
        // the swallowed exception.
        oSmtp.Stop();
        // Only the order is forwarded; above its text the original's sender, copy and subject.
        EMail oForward = goMail(oClientInfo, 4200002);
        // The forward's subject is the original subject with WG: in front.
        Assert.Equal("WG:Auftrag 42", oForward.sSubject);
        // Each header line is label, tab, value. An address appears in square brackets after its
        // display name, and an address without a name appears bracketed alone.
        string sText = oForward.sContentBody("text/plain");
        Assert.Contains("Von:\tKunde 42 [kunde42@x.test]", sText);
        Assert.Contains("Cc:\t[lager42@x.test]", sText);
        Assert.Contains("Betreff:\tAuftrag 42", sText);
        // The original body follows the header block and ends the text.
        Assert.EndsWith("Bitte 5 Stück liefern.", sText);
    }

    [Fact]
    public void NewsletterOnTheProcessPageSendsEachMailOnceAndTheFolderMakesTheContacts()
    {
        var oClientInfo = goSession();
        var colSent = new ConcurrentQueue<string>();
        var oSmtp = moSmtp(colSent);
        // One range for all four addresses. 4200014 shares its mail address with 4200011, and
        // 4200013 becomes an employee below.
        string sAddresses = "AddressID BETWEEN 4200011 AND 4200014";
        // Contacts, scores and the employee are deleted before the addresses, and the journal and
        // emissions before the newsletter.
        Exec(oClientInfo, "DELETE FROM tdSalesContacts WHERE " + sAddresses, "DELETE FROM tdAddressMarketingScores WHERE " + sAddresses,
            "DELETE FROM tdEmployees WHERE EmployeeID=4200013", "DELETE FROM tdAddresses WHERE " + sAddresses,
            "DELETE FROM tdSalesContactTypes WHERE TypeID=4201", "DELETE FROM tdNewsletterJournal WHERE EmissionID=4200001",
            "DELETE FROM tdNewsletterEmissions WHERE EmissionID=4200001", "DELETE FROM tdNewsletter WHERE NewsletterID=4200001",
            "INSERT INTO tdAddresses (AddressID, Matchcode, Name1, EMail) VALUES (4200011,'Nord 42','Nord GmbH','n42@127.0.0.1')," +
            "(4200012,'Sued 42','Sued AG','s42@127.0.0.1'),(4200013,'Meier 42','Meier','e42@127.0.0.1'),(4200014,'Filiale 42','Nord Filiale','n42@127.0.0.1')",
            "INSERT INTO tdEmployees (EmployeeID, AddressID) VALUES (4200013, 4200013)",
            "INSERT INTO tdSalesContactTypes (TypeID, MarketingScore) VALUES (4201, 10)",
            "INSERT INTO tdNewsletter (NewsletterID, NewsletterName) VALUES (4200001, 'Neuigkeiten 42')",
            "INSERT INTO tdNewsletterEmissions (EmissionID, NewsletterID, EMailSubject, SenderEMail, SenderAlias, NewsletterText) VALUES (4200001, 4200001, " +
            "'Neuigkeiten 42', 'news42@127.0.0.1', 'Büro 42', '<p>Neu bei uns.</p><p>Bestätigen: $CRMNewsletterConfirmLink$</p>')",
            "INSERT INTO tdNewsletterJournal (EmissionID, AddressID, EMail) VALUES (4200001,4200011,'n42@127.0.0.1'),(4200001,4200012,'s42@127.0.0.1')," +
            "(4200001,4200013,'e42@127.0.0.1'),(4200001,4200014,'n42@127.0.0.1')");
        // The sent mails go to this folder, saved by its dialog to make a sales contact of type 4201 for each address.
        Exec(oClientInfo, "DELETE FROM tdMailContents WHERE MailID IN (SELECT MailID FROM tdMailInfos WHERE FolderID IN (SELECT MailFolderID FROM tdMailFolders WHERE MailFolderName='Newsletter 42'))",
            "DELETE FROM tdMailInfos WHERE FolderID IN (SELECT MailFolderID FROM tdMailFolders WHERE MailFolderName='Newsletter 42')",
            "DELETE FROM tdMailFolderProperties WHERE MailFolderID IN (SELECT MailFolderID FROM tdMailFolders WHERE MailFolderName='Newsletter 42')",
            "DELETE FROM tdMailFolders WHERE MailFolderName='Newsletter 42'");
        // The folder is created through the MailFolders edit dialog rather than SQL, so the
        // dialog's save applies cboCreateContact and contact type 4201. gsID takes the new folder
        // ID from the save response.
        int lFolderID = int.Parse(BaseEditPage.gsID(BaseEditPage.gsSave(moApp, "MailFolders", 0, "", "", "<DlgParams><txtMailFolderName>Newsletter 42</txtMailFolderName>" +
            "<cboMailFolderType>mfOutgoing</cboMailFolderType><cboOwner>ADM</cboOwner><cboCreateContact>-2</cboCreateContact><cboContactType>4201</cboContactType></DlgParams>")));
        // The dialog sets no SMTP properties, so they are added here to send to this test's
        // listener.
        mFolderProperties(oClientInfo, lFolderID, "news42@127.0.0.1", oSmtp);

        // OK with the count 4, one for each journal row of the emission.
        Assert.Equal("OK;4", moApp.sRequest("ServerProcess.aspx?ClientID=" + ClientID + "&Process=SendNewsletter&Params=" +
            Uri.EscapeDataString("<Params><Emission>4200001</Emission></Params>")));
        // Waits at most 100 × 100 ms, or 10 s, for three sessions, because the listener queues
        // them on its background task.
        for (int i = 0; i < 100 && colSent.Count < 3; i++) System.Threading.Thread.Sleep(100);
        oSmtp.Stop();

        // The branch's mail address already had its newsletter (5); the employee gets no contact.
        Assert.Equal(new[] { "1", "1", "1", "5" }, gasColumn(DataMethods.grsGetDBRecordset(oClientInfo, "SendState", "tdNewsletterJournal", "EmissionID=4200001", "", "AddressID"), "SendState"));
        // Three SMTP sessions for four journal rows.
        Assert.Equal(3, colSent.Count);
        // Of the recipients, only 4200011 and 4200012 get an EMail contact of type 4201.
        Assert.Equal(new[] { "4200011", "4200012" }, gasColumn(DataMethods.grsGetDBRecordset(oClientInfo, "AddressID", "tdSalesContacts", sAddresses + " AND ContactType=4201 AND ReferenceType='EMail'", "", "AddressID"), "AddressID"));
        // The address was inserted without a score and now carries the 10 of contact type 4201.
        Assert.Equal(10m, DataMethods.gcGetDBValue(oClientInfo, "MarketingScore", "tdAddresses", "AddressID=4200012"));
        // The stored copy for the Sued address is found by the LIKE on MailTo.
        string sMailID = DataMethods.gsGetDBValue(oClientInfo, "MailID", "tdMailInfos", "FolderID=" + lFolderID + " AND MailTo LIKE '%s42@%'");
        // The $CRMNewsletterConfirmLink$ placeholder of the emission text became a Subscribe.aspx
        // link.
        Assert.Contains("/services/Subscribe.aspx?Params=", DataMethods.gsGetDBValue(oClientInfo, "ContentBody", "tdMailContents", "MailID=" + sMailID));
    }

    [Fact]
    public void TheNewsletterPlaceholdersFillTexts()
    {
        var oClientInfo = goSession();
        // Both placeholders in one text are filled for address 4200011.
        string sText = PlaceHolders.gsReplacePlaceholders(oClientInfo, 4200011, 0, "Abmelden: $CRMNewsletterUnsubscribeLink$ Bestätigen: $CRMNewsletterConfirmLink$");
        // Each link is http, a host, then the services page, with Params as an upper-case hex
        // string and no space inside.
        Assert.Matches("^Abmelden: http://[^ ]+/services/Unsubscribe.aspx\\?Params=[0-9A-F]+ Bestätigen: http://[^ ]+/services/Subscribe.aspx\\?Params=[0-9A-F]+$", sText);
    }

    [Fact]
    public void TimerSendsADueEmissionAndThenClosesIt()
    {
        var oClientInfo = goSession();
        var colSent = new ConcurrentQueue<string>();
        var oSmtp = moSmtp(colSent);
        // The timer sends through this outgoing folder, whose address matches both emissions'
        // SenderEMail.
        mFolder(oClientInfo, 4200004, "mfOutgoing", "timer42@127.0.0.1", oSmtp);
        // Two emissions in SendState 1, one due an hour ago and one tomorrow. The first has two
        // journal rows and the second one row.
        Exec(oClientInfo, "DELETE FROM tdNewsletterJournal WHERE EmissionID BETWEEN 4200002 AND 4200003",
            "DELETE FROM tdNewsletterEmissions WHERE EmissionID BETWEEN 4200002 AND 4200003",
            "INSERT INTO tdNewsletterEmissions (EmissionID, EMailSubject, SenderEMail, NewsletterText, SendState, StartSendDate) VALUES " +
            "(4200002, 'Heute 42', 'timer42@127.0.0.1', 'Heute', 1, '" + DateTime.Now.AddHours(-1).ToString("yyyy-MM-dd HH:mm") + "')," +
            "(4200003, 'Morgen 42', 'timer42@127.0.0.1', 'Morgen', 1, '" + DateTime.Now.AddDays(1).ToString("yyyy-MM-dd HH:mm") + "')",
            "INSERT INTO tdNewsletterJournal (EmissionID, AddressID, EMail) VALUES (4200002,4200021,'t1@127.0.0.1'),(4200002,4200022,'t2@127.0.0.1'),(4200003,4200021,'t1@127.0.0.1')");
        // NewsletterTimerSendMark is cleared before and after the test, so each run starts with
        // the same timer state.
        GeneralProperties.gbClearGeneralProperty(oClientInfo, "NewsletterTimerSendMark");
        string sMsg = "";
        try
        {
            // The first timer event moves the due emission to SendState 2 and its two journal rows
            // to 1.
            Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "TimerService", "Timer", "", ref sMsg));
            Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "SendState", "tdNewsletterEmissions", "EmissionID=4200002"));
            Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdNewsletterJournal", "EmissionID=4200002 AND SendState=1"));
            // A second timer event completes the emission that the first one started.
            Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "TimerService", "Timer", "", ref sMsg));
            Assert.Equal(4, DataMethods.glGetDBValue(oClientInfo, "SendState", "tdNewsletterEmissions", "EmissionID=4200002"));
            Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "SendCount", "tdNewsletterEmissions", "EmissionID=4200002"));
            // The emission due tomorrow waits.
            Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdNewsletterJournal", "EmissionID=4200003 AND SendState<>0"));
        }
        finally
        {
            GeneralProperties.gbClearGeneralProperty(oClientInfo, "NewsletterTimerSendMark");
            // The future emission gets the state 4 that the completed one reached, so later timer
            // events do not find it still waiting.
            Exec(oClientInfo, "UPDATE tdNewsletterEmissions SET SendState=4 WHERE EmissionID=4200003");
            oSmtp.Stop();
        }
        // Checked after the finally block has stopped the listener: two sessions, one for each
        // journal row of the due emission.
        Assert.Equal(2, colSent.Count);
    }

    /// <summary>
    /// Serves one connection for a single message. STAT and LIST report one message of the
    /// message's length, UIDL a fixed ID, TOP the headers up to and including the CRLF before the
    /// blank line, and RETR the whole message. Multi-line answers end with a dot line, QUIT ends
    /// the session, and any other command gets +OK.
    /// </summary>
    static void mServePop3(TcpListener oListener, string sMessage)
    {
        using (TcpClient oClient = oListener.AcceptTcpClient())
        {
            // ASCII is used both ways, and each WriteLine ends in CRLF and is sent at once through
            // AutoFlush.
            var oIn = new StreamReader(oClient.GetStream(), Encoding.ASCII);
            var oOut = new StreamWriter(oClient.GetStream(), Encoding.ASCII) { AutoFlush = true, NewLine = "\r\n" };
            oOut.WriteLine("+OK POP3 ready");
            // If QUIT never comes, the loop ends when the client closes the connection and
            // ReadLine returns null.
            for (string sLine; (sLine = oIn.ReadLine()) != null;)
            {
                // Only the command word counts, compared in upper case.
                string sCmd = sLine.Split(' ')[0].ToUpperInvariant();
                if (sCmd == "STAT") oOut.WriteLine("+OK 1 " + sMessage.Length);
                else if (sCmd == "LIST") oOut.WriteLine("+OK 1 " + sMessage.Length);
                else if (sCmd == "UIDL") oOut.WriteLine("+OK 1 uid42");
                else if (sCmd == "TOP") oOut.Write("+OK\r\n" + sMessage.Substring(0, sMessage.IndexOf("\r\n\r\n") + 2) + ".\r\n");
                else if (sCmd == "RETR") oOut.Write("+OK\r\n" + sMessage + ".\r\n");
                else if (sCmd == "QUIT") { oOut.WriteLine("+OK bye"); return; }
                else oOut.WriteLine("+OK");
            }
        }
    }

    [Fact]
    public void FetchedMailGoesOnToTheFoldersMailingListFromTheList()
    {
        var oClientInfo = goSession();
        var colSent = new ConcurrentQueue<string>();
        var oSmtp = moSmtp(colSent);
        // The POP3 folder that the mailing list below reads.
        mFolder(oClientInfo, 4200005, "mfPOP3", "liste42@127.0.0.1");
        mFolder(oClientInfo, 4200006, "mfOutgoing", "liste42@127.0.0.1", oSmtp);
        // Mailing list 4200001 reads folder 4200005 with UseMailingListAsFrom -1. Its AddressType
        // 1 member ends up in To and its AddressType 2 member in CC of the forward.
        Exec(oClientInfo, "DELETE FROM tdMailInfos WHERE OrigFolderID=4200005", "DELETE FROM tdMailingListAddresses WHERE MailingListID=4200001",
            "DELETE FROM tdMailingLists WHERE MailingListID=4200001",
            "INSERT INTO tdMailingLists (MailingListID, MailingListDesc, EMail, MailFolderID, UseMailingListAsFrom) VALUES (4200001, 'Liste 42', 'liste42@127.0.0.1', 4200005, -1)",
            "INSERT INTO tdMailingListAddresses (MailingListID, EMail, AddressType) VALUES (4200001, 'a42@127.0.0.1', 1), (4200001, 'b42@127.0.0.1', 2)");
        // A POP3 listener on a free port, whose number is stored in the folder's Port property.
        var oPop3 = new TcpListener(IPAddress.Loopback, 0);
        oPop3.Start();
        foreach (var a in new[] { new[] { "Server", "127.0.0.1" }, new[] { "Port", ((IPEndPoint)oPop3.LocalEndpoint).Port.ToString() }, new[] { "User", "liste42" }, new[] { "Password", "geheim" } })
            FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 4200005, a[0], a[1]);
        // The server task serves one session with a message whose lines end in CRLF and whose
        // headers end at a blank line.
        Task tServer = Task.Run(() => mServePop3(oPop3, "From: kunde42@x.test\r\nTo: liste42@127.0.0.1\r\nSubject: Frage an alle 42\r\nMessage-ID: <f42@x.test>\r\n" +
            "Date: Mon, 14 Dec 2026 10:00:00 +0000\r\n\r\nWer weiss es?\r\n"));

        Assert.True(MailTools.gbGetMails(oClientInfo, 4200005, false));
        // Waiting at most 20 s for the server task shows the POP3 session has ended.
        Assert.True(tServer.Wait(20000));
        oPop3.Stop();
        // Waits up to 10 s for the forwarded mail's SMTP session.
        for (int i = 0; i < 100 && colSent.Count < 1; i++) System.Threading.Thread.Sleep(100);
        oSmtp.Stop();

        // The list sends it on, to its To member and, in copy, to its CC member.
        EMail oForward = goMail(oClientInfo, 4200006);
        Assert.Equal("Frage an alle 42", oForward.sSubject);
        // sAddress joins the list's description and its own address, because the list sends as
        // itself.
        Assert.Equal("Liste 42 <liste42@127.0.0.1>", oForward.oFrom.sAddress);
        // The conditional gives empty text when To does not hold exactly one address, so the
        // assertion shows a mismatch instead of an index error.
        Assert.Equal("a42@127.0.0.1", oForward.colTo.Count() == 1 ? ((EMailAddress)oForward.colTo[0]).sEMail : "");
        Assert.Equal("b42@127.0.0.1", oForward.colCC.Count() == 1 ? ((EMailAddress)oForward.colCC[0]).sEMail : "");
        // One SMTP session carried the forward to both the To and the CC member.
        Assert.Single(colSent);
    }

    [Fact]
    public void TargetGroupOverMarketingGroupsAndEventParticipantsRunsWithoutTheCRMEdition()
    {
        var oClientInfo = goSession();
        // The target group filters marketing groups by descriptions starting with Messe, which the
        // inserted MG42 matches, and adds CRMEventID 1's participants. Deleting the SendSerieMail
        // lock keeps an earlier run's lock from blocking the start.
        Exec(oClientInfo, "DELETE FROM tdMarketingTargetGroups WHERE TargetGroupID=4200001", "DELETE FROM tdMarketingGroups WHERE MarketingGroupName='MG42'",
            "DELETE FROM tsClientSysLocks WHERE LockObjectID='SendSerieMail'",
            "INSERT INTO tdMarketingGroups (MarketingGroupName, MarketingGroupDesc) VALUES ('MG42', 'Messebesucher 42')",
            "INSERT INTO tdMarketingTargetGroups (TargetGroupID, TargetGroupDesc, TargetGroupFilter, CRMEventID, CRMEventType) VALUES (4200001, 'Messe 42', " +
            "'<CombinedFilter><MarketingGroups><Query>tdMarketingGroups.MarketingGroupDesc LIKE ''Messe%''</Query></MarketingGroups></CombinedFilter>', 1, 0)");
        mFolder(oClientInfo, 4200007, "mfOutgoing", "serie42@127.0.0.1");
        string sLang = oClientInfo.oClientProperties.sCurrentLanguage;
        // The serial mail process reads its settings from the client value MailTemplateConfig. The
        // text and subject sit in elements named after the current language, so the session's
        // language decides which elements are used.
        ClientValues.gbSetClientValue(oClientInfo, "MailTemplateConfig", "<Params><txtMarketingTargetGroup>4200001</txtMarketingTargetGroup><cboActivityType>EMail</cboActivityType>" +
            "<txtActivityDesc>Serie 42</txtActivityDesc><txtContactDesc>Seriemail 42</txtContactDesc><cboContactType>1</cboContactType><cboContactTopic>1</cboContactTopic>" +
            "<cboContactResult>1</cboContactResult><txtMailTemplateFrom>serie42@127.0.0.1</txtMailTemplateFrom><chkEMailFormat>0</chkEMailFormat><cboEMailPriority>1</cboEMailPriority>" +
            "<" + sLang + ">Hallo</" + sLang + "><MailTemplateSubject" + sLang + ">Messe 42</MailTemplateSubject" + sLang + "><Param></Param></Params>");

        // Starting at -1 means the count checked below must have been set by the start call.
        int lCount = -1;
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "SendSerieMail", "", ref lCount), oClientInfo.oErrors.sErrText());
        Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "SendSerieMail", true));
        // The start succeeds and reports 0 items for this target group's data.
        Assert.Equal(0, lCount);
    }
}
