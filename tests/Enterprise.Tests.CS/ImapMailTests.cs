/*
 * A loopback IMAP listener on a background thread feeds the timer service's mail sync, and the
 * test checks what is stored in an mfIMAP folder. mServe answers one command per line from a
 * message list it shares with the test thread, and both sides lock that list. UIDs are the list
 * position plus 1001. mlSync raises the timer event, then waits on the folder's
 * SyncFolderInProgress property before counting stored mails, so each assertion sees a finished
 * round. The folder's properties point the sync at the listener's port, first with a wrong
 * password and then with the right one.
 */
using static TestSession;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Main;
using Xunit;

// 110's IMAP provider against an IMAP server on 127.0.0.1 (a small listener here, as
// the POP3 and SMTP tests have): the timer service's mail sync (091 TimerGetMails) logs in,
// selects the folder's server folder and stores its new mails once in the mfIMAP folder; a mail
// gone from the server leaves the folder; a wrong password brings nothing.
[Collection("Mail")]
public class ImapMailTests
{
    /// <summary>
    /// The folder row the test deletes and recreates; every stored mail is counted by this ID.
    /// </summary>
    const int FolderID = 2900041;

    // One IMAP4rev1 session a connection over the messages of INBOX (UID = place + 1000).
    internal static void mServe(TcpListener oListener, List<string> colMessages, string sPassword)
    {
        // Connections are served one after another until Stop makes AcceptTcpClient throw, which
        // ends the thread.
        while (true)
        {
            TcpClient oClient;
            try { oClient = oListener.AcceptTcpClient(); } catch (Exception) { return; }
            using (oClient)
            {
                var oIn = new StreamReader(oClient.GetStream(), Encoding.ASCII);
                // No byte order mark, CRLF line ends and auto-flush, so each reply reaches the
                // client as soon as it is written.
                var oOut = new StreamWriter(oClient.GetStream(), new UTF8Encoding(false)) { AutoFlush = true, NewLine = "\r\n" };
                oOut.WriteLine("* OK [CAPABILITY IMAP4rev1] ready");
                for (string sLine; (sLine = oIn.ReadLine()) != null;)
                {
                    // Splits into at most three parts (tag, command, rest), so arguments
                    // containing spaces stay whole.
                    string[] a = sLine.Split(new[] { ' ' }, 3);
                    string sTag = a[0], sCmd = a.Length > 1 ? a[1].ToUpperInvariant() : "", sArgs = a.Length > 2 ? a[2] : "";
                    // UID commands are folded into two-word commands such as "UID FETCH" so the
                    // switch can match them.
                    if (sCmd == "UID") { string[] b = sArgs.Split(new[] { ' ' }, 2); sCmd = "UID " + b[0].ToUpperInvariant(); sArgs = b.Length > 1 ? b[1] : ""; }
                    string sOk = sTag + " OK done";
                    // Taken so that a removal by the test thread cannot change the list between a
                    // SEARCH and the FETCH that follows.
                    lock (colMessages)
                        switch (sCmd)
                        {
                            case "CAPABILITY": oOut.WriteLine("* CAPABILITY IMAP4rev1"); break;
                            case "LOGIN":
                                // The login passes whenever the argument text contains the
                                // expected password; otherwise the tagged reply turns into NO.
                                if (!sArgs.Contains(sPassword)) sOk = sTag + " NO [AUTHENTICATIONFAILED] wrong login"; break;
                            case "LIST": case "LSUB":
                                // An empty mailbox pattern asks for the hierarchy delimiter and
                                // gets a \Noselect root; any other pattern lists INBOX alone.
                                oOut.WriteLine(sArgs.EndsWith("\"\"") ? "* " + sCmd + " (\\Noselect) \"/\" \"\"" : "* " + sCmd + " (\\HasNoChildren) \"/\" INBOX"); break;
                            case "SELECT": case "EXAMINE":
                                oOut.WriteLine("* " + colMessages.Count + " EXISTS"); oOut.WriteLine("* 0 RECENT"); oOut.WriteLine("* FLAGS (\\Seen \\Deleted)");
                                // UIDNEXT is one past the highest UID; with two messages it is
                                // 1003.
                                oOut.WriteLine("* OK [UIDVALIDITY 29]"); oOut.WriteLine("* OK [UIDNEXT " + (1001 + colMessages.Count) + "]");
                                sOk = sTag + " OK [READ-WRITE] selected"; break;
                            case "UID SEARCH":
                                // Lists every current UID, e.g. " 1001 1002" for two messages and
                                // " 1001" after the test removes the second.
                                oOut.WriteLine("* SEARCH" + string.Concat(colMessages.Select((s, i) => " " + (1001 + i)))); break;
                            case "UID FETCH":
                                int lUid = int.Parse(sArgs.Split(' ')[0]);
                                // A UID outside 1001..1000+Count gets no untagged data, only the
                                // tagged OK.
                                if (lUid > 1000 && lUid <= 1000 + colMessages.Count)
                                {
                                    byte[] ab = Encoding.UTF8.GetBytes(colMessages[lUid - 1001]);
                                    // The literal's size is the UTF-8 byte count, not the
                                    // character count, because the stream writes UTF-8.
                                    oOut.Write("* " + (lUid - 1000) + " FETCH (UID " + lUid + " BODY[] {" + ab.Length + "}\r\n");
                                    oOut.Write(colMessages[lUid - 1001]); oOut.WriteLine(")");
                                }
                                break;
                            case "LOGOUT": oOut.WriteLine("* BYE"); break;
                        }
                    // Every command, known or not, ends with its tagged reply.
                    oOut.WriteLine(sOk);
                    if (sCmd == "LOGOUT") break;
                }
            }
        }
    }

    /// <summary>
    /// A fresh Message-ID per call keeps the two mails distinct even when their other headers
    /// match.
    /// </summary>
    static string msMessage(string sSubject) =>
        "From: Lieferant <lieferant@example.org>\r\nTo: imap29@example.org\r\nSubject: " + sSubject + "\r\nMessage-ID: <" + Guid.NewGuid().ToString("N") +
        "@example.org>\r\nMIME-Version: 1.0\r\nContent-Type: text/plain; charset=utf-8\r\n\r\nPost per IMAP\r\n";

    static int mlSync(ClientInfo oClientInfo)
    {
        oClientInfo.oSessionCache.gbSetValue("TimerService", "Time", "Start", DateTime.Now.ToString());
        string sMsg = "";
        Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "TimerService", "Timer", "<Params><DBName>enterprise</DBName></Params>", ref sMsg));
        // The sync may still be running when the event returns: the loop waits up to about ten
        // seconds for SyncFolderInProgress to clear, with pauses before and after.
        Thread.Sleep(300);
        for (int i = 0; i < 100 && FolderFunctions.gbGetMailFolderProperty(oClientInfo, FolderID, "SyncFolderInProgress"); i++)
            Thread.Sleep(100);
        Thread.Sleep(500);
        // Counts all mails stored in the folder, not only those fetched in this round.
        return DataMethods.glGetDBCount(oClientInfo, "tdMailInfos", "FolderID=" + FolderID);
    }

    [Fact]
    public void TimerSyncFetchesTheImapInboxOnce()
    {
        var oClientInfo = goSession();
        // Dependent rows go first: mail contents before mail infos, and folder properties before
        // the folder itself.
        DataMethods2.glDBDelete(oClientInfo, "tdMailContents", "MailID IN (SELECT MailID FROM tdMailInfos WHERE FolderID=" + FolderID + ")");
        DataMethods2.glDBDelete(oClientInfo, "tdMailInfos", "FolderID=" + FolderID);
        DataMethods2.glDBDelete(oClientInfo, "tdMailFolderProperties", "MailFolderID=" + FolderID);
        DataMethods2.glDBDelete(oClientInfo, "tdMailFolders", "MailFolderID=" + FolderID);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailFolders(MailFolderID,MailFolderName,MailFolderType,Owner,ParentFolderID) VALUES (" + FolderID + ",'IMAP 29','mfIMAP','ADM',0)");
        // Port 0 lets the system pick a free port, which is read back from LocalEndpoint below.
        var oListener = new TcpListener(IPAddress.Loopback, 0);
        oListener.Start();
        var colMessages = new List<string> { msMessage("Lieferschein 29"), msMessage("Rechnung 29") };
        // A background thread cannot keep the test process alive while it blocks in
        // AcceptTcpClient.
        new Thread(() => mServe(oListener, colMessages, "geheim29")) { IsBackground = true }.Start();
        try
        {
            // AutoSynchron -1 marks the folder for the timer's sync; the password starts out wrong
            // on purpose.
            foreach (var a in new[] { new[] { "Server", "127.0.0.1" }, new[] { "Port", ((IPEndPoint)oListener.LocalEndpoint).Port.ToString() }, new[] { "User", "imap29" },
                new[] { "Password", "falsch" }, new[] { "ImapFolderName", "INBOX" }, new[] { "AutoSynchron", "-1" } })
                FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, FolderID, a[0], a[1]);
            // The server answers NO to the login, so nothing is stored.
            Assert.Equal(0, mlSync(oClientInfo));

            FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, FolderID, "Password", "geheim29");
            Assert.Equal(2, mlSync(oClientInfo));
            var oMail = new EMail();
            // MessageProviderID holds the server UID, so 1002 is the second message, "Rechnung
            // 29".
            Assert.True(oMail.gbLoadInfo(oClientInfo, DataMethods.glGetDBValue(oClientInfo, "MailID", "tdMailInfos", "FolderID=" + FolderID + " AND MessageProviderID='1002'")));
            Assert.Equal("Rechnung 29", oMail.sSubject);
            Assert.Equal("lieferant@example.org", oMail.sFrom);

            // The next round stores nothing twice; a mail gone from the server leaves the folder.
            Assert.Equal(2, mlSync(oClientInfo));
            // Removing index 1 drops UID 1002, so the next round should take that mail out of the
            // folder.
            lock (colMessages) colMessages.RemoveAt(1);
            Assert.Equal(1, mlSync(oClientInfo));
        }
        finally
        {
            // Turned off before the listener stops, so the folder is no longer marked for timer
            // sync.
            FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, FolderID, "AutoSynchron", "0");
            oListener.Stop();
        }
    }
}
