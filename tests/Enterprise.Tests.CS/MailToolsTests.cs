/*
 * Exercises the mail tools' handlers and server processes through the store's own entry points:
 * gbSaveInfo, system events, server processes, and fetching or sending over loopback listeners.
 * Each test first rebuilds its folders with mFolder, which clears their mails, properties and
 * rules. It then saves mails with goSaveMail, or feeds them from a small POP3 or HTTP server run
 * on a task. It reads the outcome back from the database, mostly the folder a mail ended in.
 * Dispose removes every folder from 9900 to 9999 after each test, so the fixed IDs can be reused.
 */
using static TestSession;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using dorrador.BusinessTasks.Base.MailTools;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using dorrador.Sys.Email;
using dorrador.Sys.Main;
using Xunit;

// 091 dorrador.BusinessTasks.Base.MailTools: the mail client's handlers and server processes,
// reached through the rows of db/schema.sql (tsSysEvents, tsServerProcesses, tsMailRule*), on mails
// of the store in 158 (dorrador.Sys.Email.EMail). Folders 99xx of the owner MT1.
[Collection("Mail")]
public class MailToolsTests : IDisposable
{
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";

    // The folders go with each test: those of ADM, sending to a listener since closed, would take other tests' mails.
    public void Dispose() => gRemoveMailFolders(goSession(), "MailFolderID BETWEEN 9900 AND 9999");

    /// <summary>
    /// Recreates a folder from scratch: deletes its mail contents, mails, properties and rules and
    /// the folder row, then inserts it named F plus its ID, e.g. 9911 becomes F9911. Calling it
    /// first makes a test independent of rows left by earlier runs.
    /// </summary>
    static void mFolder(ClientInfo oClientInfo, int lFolderID, string sType, string sOwner = "MT1", int lParentID = 0)
    {
        // Contents go first because they are found through tdMailInfos; once the mails are gone
        // this query would no longer reach them.
        DataMethods2.glDBDelete(oClientInfo, "tdMailContents", "MailID IN (SELECT MailID FROM tdMailInfos WHERE FolderID=" + lFolderID + ")");
        DataMethods2.glDBDelete(oClientInfo, "tdMailInfos", "FolderID=" + lFolderID);
        DataMethods2.glDBDelete(oClientInfo, "tdMailFolderProperties", "MailFolderID=" + lFolderID);
        DataMethods2.glDBDelete(oClientInfo, "tdMailRules", "FolderID=" + lFolderID);
        DataMethods2.glDBDelete(oClientInfo, "tdMailFolders", "MailFolderID=" + lFolderID);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailFolders(MailFolderID,MailFolderName,MailFolderType,Owner,ParentFolderID) VALUES (" +
            lFolderID + ",'F" + lFolderID + "','" + sType + "','" + sOwner + "'," + lParentID + ")");
    }

    /// <summary>
    /// Saves a mail into lFolderID for sOwner, with one recipient and a plain text body. Saving
    /// runs the owner's spam lists and the folder's save rules, so the mail may end up in a folder
    /// other than lFolderID.
    /// </summary>
    static EMail goSaveMail(ClientInfo oClientInfo, int lFolderID, string sFrom, string sSubject, string sOwner = "MT1")
    {
        var oMail = new EMail { lFolderID = lFolderID, sOwner = sOwner, sSubject = sSubject, oFrom = new EMailAddress(sFrom) };
        oMail.colTo.Add(new EMailAddress("mt1@127.0.0.1"));
        oMail.colMailBody.Add(new EMailContent { sContentBody = "Text" });
        // A failed save ends the test here, before any folder check.
        Assert.True(oMail.gbSaveInfo(oClientInfo));
        return oMail;
    }

    /// <summary>
    /// Reads the mail's folder from the database by its ID rather than trusting oMail.lFolderID, so
    /// moves made while saving are seen.
    /// </summary>
    static int mlFolderOf(ClientInfo oClientInfo, EMail oMail) => FolderFunctions.glGetMailFolderID(oClientInfo, oMail.lMailID);

    [Fact]
    public void SpamFilterMovesASavedMailOfABlockedSender()
    {
        var oClientInfo = goSession();
        mFolder(oClientInfo, 9911, "mfIncome");
        mFolder(oClientInfo, 9912, "mfSpam");
        // Clears MT1's sender and subject lists, so only the rows inserted below decide.
        DataMethods2.glDBDelete(oClientInfo, "tdSpamFilter", "Owner='MT1'");
        DataMethods2.glDBDelete(oClientInfo, "tdSpamSubjectList", "Owner='MT1'");
        // Spam -1 marks a blocked sender, 0 an allowed one.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSpamFilter(Owner,MailAddress,Spam) VALUES ('MT1','spam@x.test',-1),('MT1','friend@x.test',0)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSpamSubjectList(Owner,Subject) VALUES ('MT1','WIN')");

        // The blocked sender's mail goes to the spam folder; an unknown sender with subject Hello
        // matches no list entry and stays.
        Assert.Equal(9912, mlFolderOf(oClientInfo, goSaveMail(oClientInfo, 9911, "spam@x.test", "Hello")));
        Assert.Equal(9911, mlFolderOf(oClientInfo, goSaveMail(oClientInfo, 9911, "other@x.test", "Hello")));
    }

    [Fact]
    public void SpamSubjectListCatchesUnknownSendersButNotAllowedOnes()
    {
        var oClientInfo = goSession();
        mFolder(oClientInfo, 9911, "mfIncome");
        mFolder(oClientInfo, 9912, "mfSpam");
        DataMethods2.glDBDelete(oClientInfo, "tdSpamFilter", "Owner='MT1'");
        DataMethods2.glDBDelete(oClientInfo, "tdSpamSubjectList", "Owner='MT1'");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSpamFilter(Owner,MailAddress,Spam) VALUES ('MT1','friend@x.test',0)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSpamSubjectList(Owner,Subject) VALUES ('MT1','WIN')");

        // An unknown sender with WIN in the subject is caught by the subject list, while the
        // allowed sender's mail with the same subject stays; the allowed entry outranks the
        // subject list.
        Assert.Equal(9912, mlFolderOf(oClientInfo, goSaveMail(oClientInfo, 9911, "other@x.test", "You WIN now")));
        Assert.Equal(9911, mlFolderOf(oClientInfo, goSaveMail(oClientInfo, 9911, "friend@x.test", "You WIN now")));
    }

    /// <summary>
    /// Writes one rule with one condition and one action: on save (OnSave -1), a mail in lFolderID
    /// whose Subject matches sSubject is moved to lTargetID. Old rows of the rule ID are first
    /// deleted from all five tables, so reruns do not add a second condition or action.
    /// </summary>
    static void mRule(ClientInfo oClientInfo, int lRuleID, int lFolderID, string sSubject, int lTargetID)
    {
        foreach (string sTable in new[] { "tdMailRules", "tdMailRuleConditions", "tdMailRuleConditionProperties", "tdMailRuleActions", "tdMailRuleActionProperties" })
            DataMethods2.glDBDelete(oClientInfo, sTable, "MailRuleID=" + lRuleID);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailRules(MailRuleID,FolderID,OnSave,AllConditions) VALUES (" + lRuleID + "," + lFolderID + ",-1,0)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailRuleConditions(MailRuleID,MailConditionName) VALUES (" + lRuleID + ",'Subject')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailRuleConditionProperties(MailRuleID,MailConditionName,ConditionName,ConditionProp) VALUES (" + lRuleID + ",'Subject','Subject','" + sSubject + "')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailRuleActions(MailRuleID,MailActionName) VALUES (" + lRuleID + ",'MoveToFolder')");
        // The target folder is stored as text in ActionProp.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailRuleActionProperties(MailRuleID,MailActionName,ActionName,ActionProp) VALUES (" + lRuleID + ",'MoveToFolder','FolderID','" + lTargetID + "')");
    }

    [Fact]
    public void FolderRuleMovesAMatchingMailWhenItIsSaved()
    {
        var oClientInfo = goSession();
        mFolder(oClientInfo, 9921, "mfIncome");
        mFolder(oClientInfo, 9922, "mfIncome");
        mRule(oClientInfo, 9921, 9921, "Order", 9922);

        // Re: Order 42 matches the condition Order without being equal to it, so it is moved;
        // Hello stays.
        Assert.Equal(9922, mlFolderOf(oClientInfo, goSaveMail(oClientInfo, 9921, "a@x.test", "Re: Order 42")));
        Assert.Equal(9921, mlFolderOf(oClientInfo, goSaveMail(oClientInfo, 9921, "a@x.test", "Hello")));
    }

    [Fact]
    public void RulesProcessAppliesTheChosenRulesToAFolder()
    {
        var oClientInfo = goSession();
        mFolder(oClientInfo, 9923, "mfIncome");
        mFolder(oClientInfo, 9924, "mfIncome");
        EMail oOrder = goSaveMail(oClientInfo, 9923, "a@x.test", "Order 7"), oOther = goSaveMail(oClientInfo, 9923, "a@x.test", "Hello");
        // Set up after saving: the rule is not one of the folder's save rules, only the process runs it.
        mRule(oClientInfo, 9923, 0, "Order", 9924);
        // Removes any lock row for this server process, so the start below is not refused by a
        // lock left behind.
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='MailRunRules'");

        int lCount = 0;
        // The parameters select folder 9923, read mode 0 and rule 9923; lCount returns the number
        // of items, here the folder's two mails.
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "MailRunRules", "<Params><txtMailFolderID>9923</txtMailFolderID><cboReadMode>0</cboReadMode><RuleIDs>9923</RuleIDs></Params>", ref lCount));
        Assert.Equal(2, lCount);
        bool bEnd = false;
        // Item position carried by reference across gbProcessItems calls, which repeat until bEnd
        // turns true; each call must succeed.
        int lItem = 0;
        while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, "MailRunRules", ref bEnd, ref lItem));

        // Only the mail whose subject matches the rule is moved.
        Assert.Equal(9924, mlFolderOf(oClientInfo, oOrder));
        Assert.Equal(9923, mlFolderOf(oClientInfo, oOther));
    }

    [Fact]
    public void DeleteProcessRemovesAFoldersMails()
    {
        var oClientInfo = goSession();
        mFolder(oClientInfo, 9931, "mfIncome");
        goSaveMail(oClientInfo, 9931, "a@x.test", "One");
        goSaveMail(oClientInfo, 9931, "a@x.test", "Two");
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='MailDeleteFolderMails'");

        int lCount = 0;
        // Complete -1 with the folder ID; lCount is again the two saved mails.
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "MailDeleteFolderMails", "<Params><MailFolderID>9931</MailFolderID><Complete>-1</Complete></Params>", ref lCount));
        Assert.Equal(2, lCount);
        bool bEnd = false;
        int lItem = 0;
        while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, "MailDeleteFolderMails", ref bEnd, ref lItem));

        // An empty ID list means the folder holds no mails any more.
        Assert.Equal("", FolderFunctions.gsGetFolderMailIDs(oClientInfo, 9931));
    }

    [Fact]
    public void DeletingAFolderWarnsAndTakesTheMailsOfItsSubfoldersAlong()
    {
        var oClientInfo = goSession();
        mFolder(oClientInfo, 9941, "mfIncome");
        mFolder(oClientInfo, 9942, "mfIncome", "MT1", 9941);
        goSaveMail(oClientInfo, 9941, "a@x.test", "Top");
        goSaveMail(oClientInfo, 9942, "a@x.test", "Sub");

        // The info event for deleting 9941 must return a non-empty text here, as the folder and
        // its subfolder hold mails.
        Assert.NotEqual("", SysEvents.gsRaiseInfoEvent(oClientInfo, "EntityDelete", "IncomeFolders", "9941"));
        string sMsg = "";
        // The before event deletes the folder; the mails of both 9941 and its child 9942 are gone
        // afterwards.
        Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "EntityDelete", "IncomeFolders", "9941", ref sMsg));

        Assert.Equal("", FolderFunctions.gsGetFolderMailIDs(oClientInfo, 9941));
        Assert.Equal("", FolderFunctions.gsGetFolderMailIDs(oClientInfo, 9942));
    }

    [Fact]
    public void DeletingAFolderTakesTheMailsOfDeeperSubfoldersAlong()
    {
        var oClientInfo = goSession();
        mFolder(oClientInfo, 9943, "mfIncome");
        mFolder(oClientInfo, 9944, "mfIncome", "MT1", 9943);
        mFolder(oClientInfo, 9945, "mfIncome", "MT1", 9944);
        goSaveMail(oClientInfo, 9945, "a@x.test", "Deep");

        string sMsg = "";
        // Deleting the top folder 9943 also reaches the mail two levels down, in 9945.
        Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "EntityDelete", "IncomeFolders", "9943", ref sMsg));

        Assert.Equal("", FolderFunctions.gsGetFolderMailIDs(oClientInfo, 9945));
    }

    [Fact]
    public void TimerPushesTheTickOnWhenNoFolderSyncsByItself()
    {
        var oClientInfo = goSession();
        // Removing every AutoSynchron property means no folder syncs by itself. Clearing the
        // handler properties, the SetLastTimerTick setting and LastTimerTick gives the tick a
        // known start.
        DataMethods2.glDBDelete(oClientInfo, "tdMailFolderProperties", "PropertyName='AutoSynchron'");
        DataMethods2.glDBDelete(oClientInfo, "tdGeneralProperties", "PropertyName LIKE 'TimerServiceHandler%'");
        DataMethods2.glDBDelete(oClientInfo, "tsSettings", "Setting='SetLastTimerTick'");
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tsDatabases SET LastTimerTick=NULL");

        string sMsg = "";
        Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "TimerService", "Timer", "", ref sMsg));
        // The tick is pushed two days ahead, to 01:00: a run on day D expects D + 2 days at 01:00;
        // DateTime.MinValue is the default if the value is NULL.
        Assert.Equal(DateTime.Today.AddDays(2).AddHours(1), DataMethods.gdtGetDBValue(oClientInfo, "LastTimerTick", "tsDatabases", "DatabaseName='enterprise'", DateTime.MinValue));

        // The setting SetLastTimerTick=NO leaves the tick as it is.
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tsDatabases SET LastTimerTick=NULL");
        // With SetLastTimerTick set to NO, the same event must leave LastTimerTick NULL, which
        // reads back as the default DateTime.MinValue.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsSettings(Setting,SettingValue) VALUES ('SetLastTimerTick','NO')");
        Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "TimerService", "Timer", "", ref sMsg));
        // The setting is removed before the assertion, so it is gone even if the assertion fails.
        DataMethods2.glDBDelete(oClientInfo, "tsSettings", "Setting='SetLastTimerTick'");
        Assert.Equal(DateTime.MinValue, DataMethods.gdtGetDBValue(oClientInfo, "LastTimerTick", "tsDatabases", "DatabaseName='enterprise'", DateTime.MinValue));
    }

    /// <summary>
    /// Parameters for a mail sent at once (bSend) from the admin sender, with an HTML body.
    /// </summary>
    static SaveMailParams goSendParams(int lFolderID, string sTo, string sSubject) =>
        new SaveMailParams { lFolderID = lFolderID, bSend = true, sFrom = "adm@127.0.0.1", sTo = sTo, sSubject = sSubject, sContent = "<p>Hello</p>" };

    [Fact]
    public void SentMailGoesOutBySmtpAndStaysInTheOutgoingFolder()
    {
        var oClientInfo = goSession();
        mFolder(oClientInfo, 9951, "mfOutgoing", "ADM");
        var oListener = new TcpListener(IPAddress.Loopback, 0);
        oListener.Start();
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 9951, "SMTPServer", "127.0.0.1");
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 9951, "SMTPPort", ((IPEndPoint)oListener.LocalEndpoint).Port.ToString());
        // Receives one SMTP message on a task; reading Result below blocks until it has come.
        Task<string> tData = Task.Run(() => msReceiveOne(oListener));

        // The callers' form "mail$,$AddressID$,$ContactID".
        SaveMailParams oParams = goSendParams(9951, "to@127.0.0.1$,$0$,$0", "Offer 9951");
        Assert.True(MailTools.gbSaveMail(oClientInfo, oParams));
        // The subject appears in the received message text, so the mail went out over SMTP.
        Assert.Contains("Offer 9951", tData.Result);
        oListener.Stop();

        var oMail = new EMail();
        Assert.True(oMail.gbLoadInfo(oClientInfo, oParams.lMailID));
        Assert.Equal(9951, oMail.lFolderID);
        Assert.False(oMail.bIsDraft);
        // The stored recipient is the plain address, without the address and contact IDs appended
        // after the separators.
        Assert.Equal("to@127.0.0.1", oMail.sTo);
        // The stored mail has been given a Message-ID.
        Assert.NotEqual("", oMail.sMessageID);
    }

    [Fact]
    public void MailSavedFromInitialisedParamsKeepsItsBody()
    {
        var oClientInfo = goSession();
        mFolder(oClientInfo, 9953, "mfOutgoing", "ADM");
        var oParams = new SaveMailParams();
        // bInit fills the parameters for folder 9953 with sender, recipient, subject and HTML
        // body; the body must survive into the saved mail.
        Assert.True(oParams.bInit(oClientInfo, 0, 9953, "adm@127.0.0.1", "to@127.0.0.1", "Draft 9953", "<p>Body 9953</p>", false));
        Assert.True(MailTools.gbSaveMail(oClientInfo, oParams));

        var oMail = new EMail();
        Assert.True(oMail.gbLoadInfo(oClientInfo, oParams.lMailID));
        // The body is read back from the mail's text/html part.
        Assert.Contains("Body 9953", oMail.sContentBody("text/html"));
    }

    [Fact]
    public void MailThatCannotBeSentIsNotKept()
    {
        var oClientInfo = goSession();
        mFolder(oClientInfo, 9952, "mfOutgoing", "ADM");
        // Takes a free port and closes the listener at once, so connecting to that port is refused
        // and sending fails.
        var oListener = new TcpListener(IPAddress.Loopback, 0);
        oListener.Start();
        string sPort = ((IPEndPoint)oListener.LocalEndpoint).Port.ToString();
        oListener.Stop();
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 9952, "SMTPServer", "127.0.0.1");
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 9952, "SMTPPort", sPort);

        SaveMailParams oParams = goSendParams(9952, "to@127.0.0.1", "Lost");
        // The send fails, so gbSaveMail returns false, leaves lMailID at 0 and keeps no mail in
        // the folder.
        Assert.False(MailTools.gbSaveMail(oClientInfo, oParams));
        Assert.Equal(0, oParams.lMailID);
        Assert.Equal("", FolderFunctions.gsGetFolderMailIDs(oClientInfo, 9952));

        // Without any recipient nothing is saved or sent.
        Assert.False(MailTools.gbSaveMail(oClientInfo, goSendParams(9952, "", "Nobody")));
        Assert.Equal("", FolderFunctions.gsGetFolderMailIDs(oClientInfo, 9952));
    }

    // A POP3 server on 127.0.0.1 for one session, holding asMessages; keeps the commands it got.
    static void mServePop3(TcpListener oListener, string[] asMessages, List<string> colCommands)
    {
        // Latin-1 maps each byte to one char and back, so message text passes unchanged and string
        // lengths equal byte counts.
        var oLatin1 = Encoding.GetEncoding("ISO-8859-1");
        using (TcpClient oClient = oListener.AcceptTcpClient())
        {
            // A 10-second receive timeout makes ReadLine throw rather than block forever if the
            // client stops sending; the task then faults and the caller's Wait throws.
            oClient.ReceiveTimeout = 10000;
            var oIn = new StreamReader(oClient.GetStream(), oLatin1);
            var oOut = new StreamWriter(oClient.GetStream(), oLatin1) { AutoFlush = true, NewLine = "\r\n" };
            oOut.WriteLine("+OK POP3 ready");
            for (string sLine; (sLine = oIn.ReadLine()) != null;)
            {
                // Every command line is kept, USER and PASS included, so the test can check what
                // the client sent.
                colCommands.Add(sLine);
                string[] asPart = sLine.Split(' ');
                // n is the numeric argument, or 0 when there is none or it is not a number.
                int n = asPart.Length > 1 && int.TryParse(asPart[1], out n) ? n : 0;
                switch (asPart[0].ToUpperInvariant())
                {
                    // STAT answers the message count and the total length of all messages.
                    case "STAT": oOut.WriteLine("+OK " + asMessages.Length + " " + string.Concat(asMessages).Length); break;
                    case "LIST": oOut.WriteLine("+OK " + n + " " + asMessages[n - 1].Length); break;
                    // UIDL IDs depend only on the sequence number, e.g. uid1 and uid2. A second
                    // fetch therefore sees the same IDs and can recognise both mails as already
                    // stored.
                    case "UIDL": oOut.WriteLine("+OK " + n + " uid" + n); break;
                    // TOP returns the headers up to and including the CRLF of the last header,
                    // then the dot line that ends the reply.
                    case "TOP": oOut.Write("+OK\r\n" + asMessages[n - 1].Substring(0, asMessages[n - 1].IndexOf("\r\n\r\n") + 2) + ".\r\n"); break;
                    case "RETR": oOut.Write("+OK\r\n" + asMessages[n - 1] + ".\r\n"); break;
                    // QUIT ends both the session and the task.
                    case "QUIT": oOut.WriteLine("+OK bye"); return;
                    default: oOut.WriteLine("+OK"); break;
                }
            }
        }
    }

    /// <summary>
    /// Builds a raw message with a fixed recipient and date, the given From, Subject and
    /// Message-ID, and the body Hello followed by CRLF.
    /// </summary>
    static string msMessage(string sFrom, string sSubject, string sID) =>
        "From: " + sFrom + "\r\nTo: mt2@127.0.0.1\r\nSubject: " + sSubject + "\r\nMessage-ID: <" + sID + ">\r\nDate: Mon, 14 Dec 2026 10:00:00 +0000\r\n\r\nHello\r\n";

    // Fetches folder 9961 from a POP3 server that holds two mails; waits for the fetch to end.
    static List<string> mFetch(ClientInfo oClientInfo)
    {
        // Each call opens a new listener on a free port, so the folder's Port property is written
        // anew before fetching.
        var oListener = new TcpListener(IPAddress.Loopback, 0);
        oListener.Start();
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 9961, "Port", ((IPEndPoint)oListener.LocalEndpoint).Port.ToString());
        var colCommands = new List<string>();
        // Two messages: one from a sender with a display name, one from the sender the spam list
        // blocks.
        Task tServer = Task.Run(() => mServePop3(oListener, new[] { msMessage("Friend <friend@x.test>", "Fetched 9961", "f1@x.test"), msMessage("spam@x.test", "Cheap", "f2@x.test") }, colCommands));
        // Starts the fetch of folder 9961, which must report success.
        Assert.True(MailTools.gbGetMails(oClientInfo, 9961, false));
        // Allows up to 20 seconds for the POP3 session to end.
        Assert.True(tServer.Wait(20000));
        oListener.Stop();
        // Then polls SyncFolderInProgress up to 100 times at 100 ms, about 10 seconds, so storing
        // has finished before the caller reads the folders.
        for (int i = 0; i < 100 && FolderFunctions.gbGetMailFolderProperty(oClientInfo, 9961, "SyncFolderInProgress"); i++)
            System.Threading.Thread.Sleep(100);
        return colCommands;
    }

    [Fact]
    public void Pop3FetchStoresNewMailsOnceThroughTheSpamFilter()
    {
        var oClientInfo = goSession();
        mFolder(oClientInfo, 9961, "mfPOP3", "MT2");
        mFolder(oClientInfo, 9962, "mfSpam", "MT2");
        // Also clears mails that came from 9961 but sit in other folders. The final count goes by
        // OrigFolderID and includes the mail moved to the spam folder.
        DataMethods2.glDBDelete(oClientInfo, "tdMailInfos", "OrigFolderID=9961");
        DataMethods2.glDBDelete(oClientInfo, "tdSpamFilter", "Owner='MT2'");
        // Blocks the second message's sender for owner MT2.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSpamFilter(Owner,MailAddress,Spam) VALUES ('MT2','spam@x.test',-1)");
        foreach (var a in new[] { new[] { "Server", "127.0.0.1" }, new[] { "User", "mt2" }, new[] { "Password", "secret" } })
            FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 9961, a[0], a[1]);

        List<string> colCommands = mFetch(oClientInfo);
        // The configured password was sent with PASS, and the first message was downloaded.
        Assert.Contains("PASS secret", colCommands);
        Assert.Contains("RETR 1", colCommands);
        string sInbox = FolderFunctions.gsGetFolderMailIDs(oClientInfo, 9961), sSpam = FolderFunctions.gsGetFolderMailIDs(oClientInfo, 9962);
        var oMail = new EMail();
        // int.Parse succeeds only if the inbox lists a single mail ID, so this also shows that the
        // spam mail did not stay there.
        Assert.True(oMail.gbLoadInfo(oClientInfo, int.Parse(sInbox)));
        Assert.Equal("Fetched 9961", oMail.sSubject);
        // The stored sender is the bare address, without the display name.
        Assert.Equal("friend@x.test", oMail.sFrom);
        // Trim drops the CRLF that ends the body.
        Assert.Equal("Hello", oMail.sContentBody("text/plain").Trim());
        Assert.True(oMail.gbLoadInfo(oClientInfo, int.Parse(sSpam)));
        Assert.Equal("Cheap", oMail.sSubject);

        // A second fetch finds both by their server IDs and stores nothing again.
        colCommands = mFetch(oClientInfo);
        // The second session downloads nothing again: no RETR 1, and the count by OrigFolderID
        // stays 2.
        Assert.DoesNotContain("RETR 1", colCommands);
        Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdMailInfos", "OrigFolderID=9961"));
    }

    [Fact]
    public void LogoutEmptiesTheDeletedFolderOnlyForAUserWhoAsksForIt()
    {
        var oClientInfo = goSession();
        // A deleted-items folder owned by ADM, whose User property also names ADM, holding one
        // mail.
        mFolder(oClientInfo, 9971, "mfDeleted", "ADM");
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 9971, "User", "ADM");
        goSaveMail(oClientInfo, 9971, "a@x.test", "Gone", "ADM");
        // Without the AutoClearDeletedFolder default property, logout must keep the mail.
        DataMethods2.glDBDelete(oClientInfo, "tdMailDefaultProperties", "UserID='ADM' AND PropertyName='AutoClearDeletedFolder'");

        string sMsg = "";
        Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "Workplace", "Logout", "", ref sMsg));
        Assert.NotEqual("", FolderFunctions.gsGetFolderMailIDs(oClientInfo, 9971));

        // With the property set to -1, the next logout empties the folder.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailDefaultProperties(UserID,PropertyName,PropertyValue) VALUES ('ADM','AutoClearDeletedFolder','-1')");
        Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "Workplace", "Logout", "", ref sMsg));
        // Removed before the assertion, so the property does not stay behind if the check fails.
        DataMethods2.glDBDelete(oClientInfo, "tdMailDefaultProperties", "UserID='ADM' AND PropertyName='AutoClearDeletedFolder'");
        Assert.Equal("", FolderFunctions.gsGetFolderMailIDs(oClientInfo, 9971));
    }

    // The service's settings are read through the global cache.
    static void mClearSettingsCache(ClientInfo oClientInfo)
    {
        // Clears the global cache entry of each service setting, so rows just inserted or deleted
        // in tsSettings take effect on the next read.
        foreach (string sSetting in new[] { "DorradorMailServiceURL", "DorradorMailServicePW" })
            DataMethods.gCleargsGetDBValueGlobalCache(oClientInfo, "SettingValue", "tsSettings", "Setting='" + sSetting + "'", null, "");
    }

    [Fact]
    public void MailWebServiceSendsOnlyWhenItsUrlIsSetAndItAnswersOk()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tsSettings", "Setting LIKE 'DorradorMailService%'");
        mClearSettingsCache(oClientInfo);
        // With no URL setting, the service send must return false.
        Assert.False(MailTools.gbSendMailDorradorWebService(oClientInfo, wfEnumBodyFormat.BodyFormatPlain, "a@127.0.0.1", "b@127.0.0.1", "", "", "S", "B"));

        var oListener = new TcpListener(IPAddress.Loopback, 0);
        oListener.Start();
        // The service URL points at the loopback listener's port.
        string sUrl = "http://127.0.0.1:" + ((IPEndPoint)oListener.LocalEndpoint).Port + "/MailService.asmx";
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsSettings(Setting,SettingValue) VALUES ('DorradorMailServiceURL','" + sUrl + "'),('DorradorMailServicePW','pw')");
        mClearSettingsCache(oClientInfo);
        // A minimal HTTP server for one request. It reads header lines up to the blank line and
        // takes the body length from Content-Length. It then reads that many characters, answers
        // with a SOAP envelope, and returns the request body.
        Task<string> tRequest = Task.Run(() =>
        {
            using (TcpClient oClient = oListener.AcceptTcpClient())
            {
                var oStream = oClient.GetStream();
                var oIn = new StreamReader(oStream, Encoding.UTF8);
                int lLength = 0;
                // 15 is the length of Content-Length:, so the rest of that line, trimmed, is the
                // number.
                for (string sLine; (sLine = oIn.ReadLine()) != "";)
                    if (sLine.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase)) lLength = int.Parse(sLine.Substring(15).Trim());
                char[] ac = new char[lLength];
                // Read may return fewer characters than asked for, so it loops until lLength
                // characters are in.
                for (int lRead = 0; lRead < lLength;) lRead += oIn.Read(ac, lRead, lLength - lRead);
                // The result text OK; is what the sending call has to accept as success.
                string sAnswer = "<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body>" +
                    "<gsSendMailAttachmentsResponse xmlns=\"http://tempuri.org/\"><gsSendMailAttachmentsResult>OK;</gsSendMailAttachmentsResult></gsSendMailAttachmentsResponse></soap:Body></soap:Envelope>";
                byte[] ab = Encoding.UTF8.GetBytes(sAnswer);
                // Content-Length is the UTF-8 byte count of the body, and Connection: close tells
                // the client the connection ends after this reply.
                byte[] abHead = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK\r\nContent-Type: text/xml; charset=utf-8\r\nContent-Length: " + ab.Length + "\r\nConnection: close\r\n\r\n");
                oStream.Write(abHead, 0, abHead.Length);
                oStream.Write(ab, 0, ab.Length);
                return new string(ac);
            }
        });
        // With the URL set, the send succeeds on the OK answer, and the subject must appear in the
        // SOAP request the listener received.
        Assert.True(MailTools.gbSendMailDorradorWebService(oClientInfo, wfEnumBodyFormat.BodyFormatPlain, "a@127.0.0.1", "b@127.0.0.1", "", "", "Subject 9981", "B"));
        Assert.Contains("Subject 9981", tRequest.Result);
        oListener.Stop();
        // Removes the settings, so later tests find no service URL.
        DataMethods2.glDBDelete(oClientInfo, "tsSettings", "Setting LIKE 'DorradorMailService%'");
    }

    [Fact]
    public void KeywordReportZippedInAMailIsImportedByTheFolderRule()
    {
        var oClientInfo = goSession();
        mFolder(oClientInfo, 9981, "mfIncome", "MT3");
        // Clears old rows of rule 9981 from the tables filled below.
        foreach (string sTable in new[] { "tdMailRules", "tdMailRuleConditions", "tdMailRuleActions", "tdMailRuleActionProperties" })
            DataMethods2.glDBDelete(oClientInfo, sTable, "MailRuleID=9981");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailRules(MailRuleID,FolderID,OnSave,AllConditions) VALUES (9981,9981,-1,0)");
        // An Always condition with an ImportAttachment action whose ImportReason selects the
        // keyword report import, so each mail saved to the folder has its attachment imported.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailRuleConditions(MailRuleID,MailConditionName) VALUES (9981,'Always')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailRuleActions(MailRuleID,MailActionName) VALUES (9981,'ImportAttachment')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailRuleActionProperties(MailRuleID,MailActionName,ActionName,ActionProp) VALUES (9981,'ImportAttachment','ImportReason','GoogleKeywordReport')");
        // Removes rows of the test keyword, so the value read at the end can only come from this
        // import.
        DataMethods2.glDBDelete(oClientInfo, "tdGoogleImportKeywordReport", "Keyword='erp9981'");

        // An in-memory zip holding one report.xml with a single data row: campaign Winter, keyword
        // erp9981, 12 clicks.
        var oZip = new MemoryStream();
        // leaveOpen true keeps oZip usable after the archive is disposed. Disposing writes the
        // zip's central directory, so both using blocks must end before oZip.ToArray() is called.
        using (var oArchive = new System.IO.Compression.ZipArchive(oZip, System.IO.Compression.ZipArchiveMode.Create, true))
        using (var oOut = new StreamWriter(oArchive.CreateEntry("report.xml").Open()))
            oOut.Write("<report><table><columns><column name=\"campaign\"/><column name=\"keyword\"/><column name=\"clicks\"/></columns>" +
                "<rows><row campaign=\"Winter\" keyword=\"erp9981\" clicks=\"12\"/></rows></table></report>");
        var oMail = new EMail { lFolderID = 9981, sOwner = "MT3", sSubject = "Keyword report", oFrom = new EMailAddress("ads@x.test") };
        // The zip's bytes are attached as a file; saving the mail then runs the folder's rule.
        oMail.colAttachments.Add(new EMailContent { sContentDisposition = "attachment", sContentDispositionFileName = "report-xml.zip", asContentBody = oZip.ToArray() }, "Z");
        Assert.True(oMail.gbSaveInfo(oClientInfo));

        // The imported clicks are read back as the decimal 12 for that keyword and campaign
        // Winter.
        Assert.Equal(12m, DataMethods.gcGetDBValue(oClientInfo, "Clicks", "tdGoogleImportKeywordReport", "Keyword='erp9981' AND Campain='Winter'"));
    }
}
