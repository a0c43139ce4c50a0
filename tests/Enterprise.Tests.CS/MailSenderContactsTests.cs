/*
 * Checks two behaviours against a live database session. First, mails that the timer's POP3 sync
 * fetches are tied to the sender's address and contact, and they produce matching sales contacts.
 * Second, the counting-list report in its empty form renders a fixed number of blank rows. The
 * fetch test seeds rows with fixed IDs and runs a one-session POP3 server on a loopback listener
 * in a background task. It then raises the timer event and reads the stored mails and their sales
 * contacts back, with cleanup before and after. The report test only requests the page from the
 * shared web application fixture.
 */
using static TestSession;
using System;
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

// Mails that the timer's mail sync fetches by POP3 (a listener on 127.0.0.1) into a
// folder with CreateContact -1 are stored with their sender's address and contact (158
// EMail.gbSaveInfo), which 104's MailCreateContact (Mail/SaveInfo) makes its sales contact of; the
// report page writes a body cell as the print engine does (CountingList's empty list). IDs 520xx.
[Collection("Mail")]
public class MailSenderContactsTests : IClassFixture<AspSystemTests.WebApp>
{
    /// <summary>
    /// Fixed folder ID used in every insert, cleanup and query of the fetch test, so the rows it
    /// makes can be found and removed by ID alone.
    /// </summary>
    const int FolderID = 52001;
    /// <summary>
    /// Shared web application fixture, created once for the class by xUnit and handed to the
    /// constructor; only the report test uses it.
    /// </summary>
    readonly AspSystemTests.WebApp moApp;

    public MailSenderContactsTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    /// <summary>
    /// Builds one raw message: headers joined by CRLF, a blank line, then the body. The Message-ID
    /// gets a fresh GUID on each call so reruns never repeat it, while the subject carries i so the
    /// stored mails can be sorted and told apart.
    /// </summary>
    static string msMail(int i, string sFrom) => "From: " + sFrom + "\r\nTo: post52@127.0.0.1\r\nSubject: Anfrage 52-" + i + "\r\nMessage-ID: <m" + i + "." +
        Guid.NewGuid().ToString("N") + "@example.org>\r\nDate: Tue, 15 Dec 2026 10:00:00 +0000\r\n\r\nBitte um Angebot\r\n";

    // One POP3 session over the mails (sequence number = place + 1).
    static void mServePop3(TcpListener oListener, string[] asMail)
    {
        // Accepts exactly one client connection and serves it until QUIT or until the client
        // closes the stream, so the test's Wait on this task returns only after the session has
        // ended.
        using (TcpClient oClient = oListener.AcceptTcpClient())
        {
            var oIn = new StreamReader(oClient.GetStream(), Encoding.ASCII);
            // AutoFlush sends each reply at once and NewLine makes WriteLine end replies with
            // CRLF, as POP3 expects; otherwise replies could sit in the buffer while the client
            // waits.
            var oOut = new StreamWriter(oClient.GetStream(), Encoding.ASCII) { AutoFlush = true, NewLine = "\r\n" };
            oOut.WriteLine("+OK POP3 ready");
            for (string sLine; (sLine = oIn.ReadLine()) != null;)
            {
                string[] a = sLine.Split(' ');
                // A numeric argument n in 1..Length selects asMail[n - 1], so sequence number 2
                // serves the second mail; a missing, non-numeric or out-of-range argument yields
                // an empty mail, and LIST then reports length 0.
                string sCmd = a[0].ToUpperInvariant(), sMail = a.Length > 1 && int.TryParse(a[1], out int n) && n >= 1 && n <= asMail.Length ? asMail[n - 1] : "";
                // STAT answers the mail count and the summed string lengths. UIDL builds an ID
                // from the number, e.g. 3 gives uid52-3. TOP returns the text up to the blank line
                // plus 2 characters, which keeps the CRLF ending the last header. TOP and RETR
                // both close their multi-line reply with a lone dot line. Any other command, USER
                // and PASS included, gets a plain +OK, so every login is accepted.
                if (sCmd == "STAT") oOut.WriteLine("+OK " + asMail.Length + " " + asMail.Sum(s => s.Length));
                else if (sCmd == "LIST") oOut.WriteLine("+OK " + a[1] + " " + sMail.Length);
                else if (sCmd == "UIDL") oOut.WriteLine("+OK " + a[1] + " uid52-" + a[1]);
                else if (sCmd == "TOP") oOut.Write("+OK\r\n" + sMail.Substring(0, sMail.IndexOf("\r\n\r\n") + 2) + ".\r\n");
                else if (sCmd == "RETR") oOut.Write("+OK\r\n" + sMail + ".\r\n");
                else if (sCmd == "QUIT") { oOut.WriteLine("+OK bye"); return; }
                else oOut.WriteLine("+OK");
            }
        }
    }

    static void mCleanUp(ClientInfo oClientInfo)
    {
        // Deletes children before parents: mail contents first, because they are found through
        // tdMailInfos by folder, and folder properties before the folder. Runs before the test
        // too, so rows left by an aborted run cannot clash with the inserts.
        foreach (string s in new[] { "DELETE FROM tdSalesContacts WHERE AddressID IN (52001, 52002)",
            "DELETE FROM tdMailContents WHERE MailID IN (SELECT MailID FROM tdMailInfos WHERE FolderID=" + FolderID + ")",
            "DELETE FROM tdMailInfos WHERE FolderID=" + FolderID, "DELETE FROM tdMailFolderProperties WHERE MailFolderID=" + FolderID,
            "DELETE FROM tdMailFolders WHERE MailFolderID=" + FolderID, "DELETE FROM tdContacts WHERE ContactID=52011",
            "DELETE FROM tdCustomers WHERE CustomerID=52001", "DELETE FROM tdAddresses WHERE AddressID IN (52001, 52002)" })
            DataMethods2.glDBExecute(oClientInfo, s);
    }

    [Fact]
    public void FetchedMailsOfAKnownCustomerAndContactMakeTheirSalesContacts()
    {
        var oClientInfo = goSession();
        mCleanUp(oClientInfo);
        // Seeds a customer whose address holds the first sender's mail address and a second
        // address whose contact holds the second sender's. It also adds a POP3 folder with
        // CreateContact set to -1. The third sender matches none of them.
        foreach (string s in new[] { "INSERT INTO tdAddresses (AddressID, Matchcode, Name1, EMail) VALUES (52001, 'KUNDE52', 'Kunde 52', 'kunde52@example.org'), " +
            "(52002, 'FIRMA52', 'Firma 52', 'zentrale52@example.org')", "INSERT INTO tdCustomers (CustomerID, AddressID) VALUES (52001, 52001)",
            "INSERT INTO tdContacts (ContactID, AddressID, EMail, Matchcode) VALUES (52011, 52002, 'kontakt52@example.org', 'KONTAKT52')",
            "INSERT INTO tdMailFolders (MailFolderID, MailFolderName, MailFolderType, Owner, CreateContact) VALUES (" + FolderID + ", 'POP3 52', 'mfPOP3', 'ADM', -1)" })
            DataMethods2.glDBExecute(oClientInfo, s);
        // Port 0 lets the system pick a free port, read back from LocalEndpoint for the folder's
        // Port property.
        var oListener = new TcpListener(IPAddress.Loopback, 0);
        oListener.Start();
        // Serves three mails in one session on a background task: one each from the customer, the
        // contact and an unknown sender.
        var tServer = System.Threading.Tasks.Task.Run(() => mServePop3(oListener, new[] { msMail(1, "Kunde <kunde52@example.org>"),
            msMail(2, "Kontakt <kontakt52@example.org>"), msMail(3, "Fremd <fremd52@example.net>") }));
        try
        {
            // Points the folder at the loopback listener and marks it for automatic sync, which
            // the timer event below acts on.
            foreach (var a in new[] { new[] { "Server", "127.0.0.1" }, new[] { "Port", ((IPEndPoint)oListener.LocalEndpoint).Port.ToString() }, new[] { "User", "post52" },
                new[] { "Password", "geheim" }, new[] { "AutoSynchron", "-1" } })
                FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, FolderID, a[0], a[1]);
            // A start time is stored under TimerService/Time/Start in the session cache before the
            // timer event is raised.
            oClientInfo.oSessionCache.gbSetValue("TimerService", "Time", "Start", DateTime.Now.ToString());
            string sMsg = "";
            // Raises the timer event directly for the enterprise database rather than waiting for
            // a scheduled tick; the call must return true.
            Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "TimerService", "Timer", "<Params><DBName>enterprise</DBName></Params>", ref sMsg));
            // Waits up to 20 seconds for the POP3 session to end.
            Assert.True(tServer.Wait(20000));
            // Polls up to 100 times at 100 ms, about 10 seconds, until all three mails are stored.
            // It goes on even if fewer arrived, so the assertion below shows what was stored.
            for (int i = 0; i < 100 && DataMethods.glGetDBCount(oClientInfo, "tdMailInfos", "FolderID=" + FolderID) < 3; i++) Thread.Sleep(100);

            // Ordered by Subject, so the result list follows mail numbers 1, 2, 3.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "Subject, AddressID, ContactID, MailID", "tdMailInfos", "FolderID=" + FolderID, "", "Subject");
            var asMails = new System.Collections.Generic.List<string>();
            for (; !rs.EOF; rs.MoveNext())
            {
                // Finds the sales contact made for this mail by ReferenceType EMail and the mail
                // ID; a mail without one leaves rsContact at EOF.
                Recordset rsContact = DataMethods.grsGetDBRecordset(oClientInfo, "AddressID, ContactPartner", "tdSalesContacts", "ReferenceType='EMail' AND ReferenceID=" + rs["MailID"].lValue, "", "");
                // Each entry reads Subject;AddressID;ContactID, then ;AddressID;ContactPartner of
                // the sales contact if there is one. E.g. the contact's mail gives 52002 and 52011
                // on both the mail and its sales contact, while the customer's mail carries
                // contact 0.
                asMails.Add(rs["Subject"].sValue + ";" + rs["AddressID"].lValue + ";" + rs["ContactID"].lValue + (rsContact.EOF ? "" : ";" + rsContact["AddressID"].lValue + ";" + rsContact["ContactPartner"].lValue));
            }
            // The unknown sender's mail is stored without an address and makes no contact.
            Assert.Equal(new[] { "Anfrage 52-1;52001;0;52001;0", "Anfrage 52-2;52002;52011;52002;52011", "Anfrage 52-3;0;0" }, asMails);
        }
        finally
        {
            // Turns automatic sync off again, so later timer runs leave this folder alone, then
            // stops the listener and removes the seeded rows with a fresh session, also after a
            // failed assertion.
            FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, FolderID, "AutoSynchron", "0");
            oListener.Stop();
            mCleanUp(goSession());
        }
    }

    // The empty list's 25 rows are blank cells (&nbsp;) and a tall cell (a table) for handwriting (its last
    // two cells fall under the hidden columns),
    // for an inventory with positions (the seeded one).
    [Fact]
    public void EmptyCountingListPrintsItsBlankCells()
    {
        // Requests the report with the inventory and the empty-list flag, passed as URL-escaped
        // XML dialog parameters.
        string sPage = moApp.sRequest("ReportingPage.aspx?ClientID=" + ClientID + "&Report=CountingList&Params=" +
            Uri.EscapeDataString("<DlgParams><txtInventory>26500001</txtInventory><chkAsEmptyList>-1</chkAsEmptyList></DlgParams>"));
        // Counts occurrences of the exact row markup: splitting on it yields one part more than
        // there are matches, so 25 rows give 26 parts and the result 25. Any change in the row's
        // attributes or spacing breaks the match.
        Assert.Equal(25, sPage.Split(new[] { "<tr><td>&nbsp;</td><td>&nbsp;</td><td><TABLE border=0 height=30px width=100%><TR><TD class=head ></TD></TR></TABLE></td></tr>" }, StringSplitOptions.None).Length - 1);
    }
}
