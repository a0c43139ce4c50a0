/*
 * Runs the timer's mail handling end to end against loopback listeners and checks its effects in
 * the database. The first class seeds a mail sequence whose single entry is due after 0 days for
 * two addresses. It raises the timer event twice and expects exactly two SMTP messages and two
 * send-log rows tied to mails of its outgoing folder. The second class gives an IMAP folder and an
 * EWS folder a wrong password and lets the fixture's periodic timer try them. It checks failure
 * count, date and error log, and that no further login comes during a wait. Both classes clear
 * their rows before and after.
 */
using static TestSession;
using System;
using System.Collections.Concurrent;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Main;
using Microsoft.Exchange.WebServices.Data;
using Xunit;

// 104's mail sequence on the timer sends each due mail once (by SMTP to a listener on
// 127.0.0.1) and logs it in tdMailSequenceSendLog. IDs 521xx.
[Collection("Mail")]
public class MailSequenceSendLogTests
{
    [Fact]
    public void DueSequenceSendsEachMailOnceAndLogsIt()
    {
        var oClientInfo = goSession();
        // Cleanup statements in dependency order, children first; run before seeding and again in
        // finally.
        string[] asCleanUp = { "DELETE FROM tdMailSequenceSendLog WHERE MailSequenceEntryID=52101", "DELETE FROM tdMailSequenceAddressAssignments WHERE MailSequenceID=52101",
            "DELETE FROM tdMailSequenceEntries WHERE MailSequenceID=52101", "DELETE FROM tdMailSequences WHERE MailSequenceID=52101",
            "DELETE FROM tdMailTemplateTexts WHERE MailTemplateID=52101", "DELETE FROM tdMailTemplates WHERE MailTemplateID=52101",
            "DELETE FROM tdMailContents WHERE MailID IN (SELECT MailID FROM tdMailInfos WHERE FolderID=52101)", "DELETE FROM tdMailInfos WHERE FolderID=52101",
            "DELETE FROM tdMailFolderProperties WHERE MailFolderID=52101", "DELETE FROM tdMailFolders WHERE MailFolderID=52101",
            "DELETE FROM tdAddresses WHERE AddressID IN (52101, 52102)" };
        foreach (string s in asCleanUp) DataMethods2.glDBExecute(oClientInfo, s);
        // A concurrent queue, because the listener task adds to it while the test thread reads
        // Count.
        var colSent = new ConcurrentQueue<string>();
        var oSmtp = new TcpListener(IPAddress.Loopback, 0);
        oSmtp.Start();
        // Takes SMTP messages one after another into colSent on a background task; the empty catch
        // ends the loop quietly at the first exception.
        System.Threading.Tasks.Task.Run(() => { try { while (true) colSent.Enqueue(msReceiveOne(oSmtp)); } catch { } });
        // Seeds two addresses, a template with texts for D and DE, and a sequence with one entry
        // using that template (AfterDays 0). Both addresses are assigned to the sequence, so one
        // mail per address is expected.
        foreach (string s in new[] { "INSERT INTO tdMailFolders (MailFolderID, MailFolderName, MailFolderType, Owner) VALUES (52101, 'Gesendet 53', 'mfOutgoing', 'ADM')",
            "INSERT INTO tdAddresses (AddressID, Matchcode, Name1, EMail, NewsletterRegistrationState) VALUES (52101, 'A53', 'Erste 53', 'a53@127.0.0.1', 1), (52102, 'B53', 'Zweite 53', 'b53@127.0.0.1', 1)",
            "INSERT INTO tdMailTemplates (MailTemplateID, MailTemplateFrom) VALUES (52101, 'folge53@127.0.0.1')",
            "INSERT INTO tdMailTemplateTexts (MailTemplateID, TemplateLanguage, MailTemplateSubject, TemplateText) VALUES (52101, 'D', 'Willkommen 53', 'Guten Tag'), (52101, 'DE', 'Willkommen 53', 'Guten Tag')",
            "INSERT INTO tdMailSequences (MailSequenceID, MailSequenceDesc, StartCheckTime, NextCheckDate) VALUES (52101, 'Begrüßung 53', '06:00', '2026-01-01')",
            "INSERT INTO tdMailSequenceEntries (MailSequenceEntryID, MailSequenceID, AfterDays, MailTemplateID) VALUES (52101, 52101, 0, 52101)",
            "INSERT INTO tdMailSequenceAddressAssignments (MailSequenceAssignID, MailSequenceID, AddressID, ContactID, AssignDate) VALUES (52101, 52101, 52101, 0, '2026-01-01'), (52102, 52101, 52102, 0, '2026-01-01')" })
            DataMethods2.glDBExecute(oClientInfo, s);
        // The outgoing folder's sender address and SMTP settings point at the loopback listener's
        // port.
        foreach (var a in new[] { new[] { "EMail", "folge53@127.0.0.1" }, new[] { "SMTPServer", "127.0.0.1" }, new[] { "SMTPPort", ((IPEndPoint)oSmtp.LocalEndpoint).Port.ToString() } })
            FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 52101, a[0], a[1]);
        try
        {
            // Two ticks: the first sends the due mails, the second finds them logged.
            for (int i = 0; i < 2; i++)
            {
                string sMsg = "";
                // Each call is one timer tick; the second must not send the mails again, which the
                // counts below check.
                Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "TimerService", "Timer", "<Params><DBName>enterprise</DBName></Params>", ref sMsg));
            }
            // Waits up to 50 × 100 ms for two messages, then 500 ms more, so a third message, a
            // mail sent twice, has time to arrive before the count.
            for (int i = 0; i < 50 && colSent.Count < 2; i++) Thread.Sleep(100);
            Thread.Sleep(500);
            Assert.Equal(2, colSent.Count);
            // Both log rows must name the sequence entry and template and point to mails stored in
            // outgoing folder 52101.
            Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdMailSequenceSendLog", "MailSequenceEntryID=52101 AND MailTemplateID=52101 AND MailID IN (SELECT MailID FROM tdMailInfos WHERE FolderID=52101)"));
        }
        finally
        {
            // Stopping the listener comes before cleanup, which uses a fresh session.
            oSmtp.Stop();
            foreach (string s in asCleanUp) DataMethods2.glDBExecute(goSession(), s);
        }
    }
}

// An IMAP folder (a listener on 127.0.0.1 that refuses the login) and an EWS folder (the
// stand-in's mailbox, its password set by a first login here) with a wrong password, synced by the
// web start's timer (web/Global.asax, every 2 seconds), are reported as 111's POP3 login reports it:
// the folder's error log, FailureCount and FailureDate, which the timer's back-off reads; the date
// is written in the application's culture (de-DE). IDs 521xx.
[Collection("Mail")]
public class MailLoginFailureTests : IClassFixture<TimerServiceTests.TimerApp>
{
    /// <summary>
    /// Counts accepted IMAP connections; the server thread increments it with Interlocked and the
    /// test compares it before and after its wait.
    /// </summary>
    static int mlLogins;

    /// <summary>
    /// Serves IMAP connections one at a time until the listener is stopped, which makes
    /// AcceptTcpClient throw and ends the loop. Each connection is answered line by line, and every
    /// login is refused.
    /// </summary>
    static void mServeImap(TcpListener oListener)
    {
        while (true)
        {
            TcpClient oClient;
            try { oClient = oListener.AcceptTcpClient(); } catch (Exception) { return; }
            // Counted on accept, before any command, so every connection the sync opens counts as
            // one login try.
            Interlocked.Increment(ref mlLogins);
            using (oClient)
            {
                var oIn = new StreamReader(oClient.GetStream(), Encoding.ASCII);
                var oOut = new StreamWriter(oClient.GetStream(), Encoding.ASCII) { AutoFlush = true, NewLine = "\r\n" };
                oOut.WriteLine("* OK [CAPABILITY IMAP4rev1] ready");
                for (string sLine; (sLine = oIn.ReadLine()) != null;)
                {
                    string[] a = sLine.Split(' ');
                    // IMAP lines start with a client tag, so the command is the second word; a
                    // line without one gets an empty command and a BAD reply.
                    string sCmd = a.Length > 1 ? a[1].ToUpperInvariant() : "";
                    if (sCmd == "CAPABILITY") oOut.WriteLine("* CAPABILITY IMAP4rev1");
                    if (sCmd == "LOGOUT") oOut.WriteLine("* BYE");
                    // Each line gets one tagged reply echoing the client's tag: LOGIN gets NO with
                    // AUTHENTICATIONFAILED, CAPABILITY and LOGOUT get OK, anything else BAD. E.g.
                    // a2 LOGIN user pw is answered a2 NO [AUTHENTICATIONFAILED] wrong login.
                    oOut.WriteLine(a[0] + (sCmd == "LOGIN" ? " NO [AUTHENTICATIONFAILED] wrong login" : sCmd == "CAPABILITY" || sCmd == "LOGOUT" ? " OK done" : " BAD unknown"));
                    // After LOGOUT the using block closes the connection and the outer loop waits
                    // for the next client.
                    if (sCmd == "LOGOUT") break;
                }
            }
        }
    }

    [Fact]
    public void WrongPasswordOfImapAndEwsFoldersIsLoggedAndBacksOff()
    {
        var oClientInfo = goSession();
        // Cleanup also removes task rows whose TaskCommand names either folder.
        string[] asCleanUp = { "DELETE FROM tsTasks WHERE TaskCommand IN ('MailFolders;52111', 'MailFolders;52112')", "DELETE FROM tdMailFolderErrorLog WHERE FolderID IN (52111, 52112)",
            "DELETE FROM tdMailFolderProperties WHERE MailFolderID IN (52111, 52112)", "DELETE FROM tdMailFolders WHERE MailFolderID IN (52111, 52112)" };
        foreach (string s in asCleanUp) DataMethods2.glDBExecute(oClientInfo, s);
        const string sURL = "https://127.0.0.1/EWS/Exchange53.asmx";
        // Logs in once with the right credentials before the folder gets the wrong password;
        // FindItems for a single item exists only for that login, and its result is ignored.
        new ExchangeService(ExchangeVersion.Exchange2013) { Url = new Uri(sURL), Credentials = new NetworkCredential("ews53", "geheim") }.FindItems(WellKnownFolderName.Inbox, null, new ItemView(1));
        var oListener = new TcpListener(IPAddress.Loopback, 0);
        oListener.Start();
        // A background thread, so the blocking accept loop cannot keep the test process alive.
        new Thread(() => mServeImap(oListener)) { IsBackground = true }.Start();
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailFolders (MailFolderID, MailFolderName, MailFolderType, Owner, ParentFolderID) VALUES " +
            "(52111, 'IMAP 53', 'mfIMAP', 'ADM', 0), (52112, 'EWS 53', 'mfEWS', 'ADM', 0)");
        try
        {
            // Triples of folder, property and value. Password and AutoSynchron come last, so the
            // periodic timer cannot find a folder marked for sync before its server, user and
            // folder are set.
            foreach (var a in new[] { new[] { "52111", "Server", "127.0.0.1" }, new[] { "52111", "Port", ((IPEndPoint)oListener.LocalEndpoint).Port.ToString() },
                new[] { "52111", "User", "imap53" }, new[] { "52111", "ImapFolderName", "INBOX" }, new[] { "52112", "Server", sURL }, new[] { "52112", "User", "ews53" },
                new[] { "52112", "EwsFolderId", "Inbox" }, new[] { "52111", "Password", "falsch" }, new[] { "52112", "Password", "falsch" },
                new[] { "52111", "AutoSynchron", "-1" }, new[] { "52112", "AutoSynchron", "-1" } })
                FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, int.Parse(a[0]), a[1], a[2]);

            // Two failed logins each (a tick apiece), then the back-off holds them off.
            for (int i = 0; i < 150 && (FolderFunctions.glGetMailFolderProperty(oClientInfo, 52111, "FailureCount") < 2 ||
                FolderFunctions.glGetMailFolderProperty(oClientInfo, 52112, "FailureCount") < 2); i++) Thread.Sleep(200);
            // Takes the IMAP connection count once both folders have reached two failures.
            int lLogins = mlLogins;
            // Six seconds span three 2-second timer intervals, during which the back-off should
            // keep both folders from being tried.
            Thread.Sleep(6000);
            foreach (int lFolderID in new[] { 52111, 52112 })
            {
                // Still exactly 2 after the wait. For the EWS folder this is the only sign of the
                // back-off, as the listener counts IMAP connections only.
                Assert.Equal(2, FolderFunctions.glGetMailFolderProperty(oClientInfo, lFolderID, "FailureCount"));
                // FailureDate is stored as text in the German layout, day.month.year and 24-hour
                // time, and is parsed with that exact pattern.
                DateTime dtFailure = DateTime.ParseExact(FolderFunctions.gsGetMailFolderProperty(oClientInfo, lFolderID, "FailureDate"), "dd.MM.yyyy HH:mm:ss", CultureInfo.InvariantCulture);
                // The failure must be recent: within the two minutes before now.
                Assert.InRange(dtFailure, DateTime.Now.AddMinutes(-2), DateTime.Now);
                Assert.Equal("gbLogin: Die Verbindung zum Mailserver konnte nicht hergestellt werden (FolderID:" + lFolderID + ").",
                    DataMethods.gsGetDBValue(oClientInfo, "ErrMessage", "tdMailFolderErrorLog", "FolderID=" + lFolderID));
            }
            // No new IMAP connection during the wait shows the back-off held the IMAP folder off.
            Assert.Equal(lLogins, mlLogins);
        }
        finally
        {
            // Automatic sync goes off first, so the timer stops trying both folders.
            FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 52111, "AutoSynchron", "0");
            FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 52112, "AutoSynchron", "0");
            oListener.Stop();
            // Waits 3 seconds, longer than one 2-second timer interval, so a tick that has already
            // read the folders can finish before their rows are deleted.
            Thread.Sleep(3000);
            foreach (string s in asCleanUp) DataMethods2.glDBExecute(goSession(), s);
        }
    }
}
