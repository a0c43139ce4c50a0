/*
 * Two end-to-end checks of the mail path. The first seeds addresses, a contact and an IMAP folder,
 * serves three mails through ImapMailTests.mServe, and lets the timer event run the sync. It then
 * reads back the address, contact and sales contact that each stored mail got. The second seeds
 * two purchase orders with their suppliers, mail template and print settings, runs the
 * OrderMailing server process item by item, and reads the files that an SmtpMailServer writes for
 * the sent mails. Each test deletes its rows through a local mClean before it starts and again in
 * finally.
 */
using static TestSession;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Xunit;

// A fetched mail's sender written in other capitals is found by its address's or
// contact's mail (tdAddresses.EMail, tdContacts.EMail compare without case, as on SQL Server), so
// the timer's IMAP sync (ImapMailTests' listener) stores its AddressID/ContactID and 104's
// MailCreateContact makes its sales contact; the mails the program sends end as files of the SMTP
// server that the web start runs (stubs/SmtpMailServer, on a free port here). IDs 58xxx.
[Collection("Mail")]
public class MailSenderCaseAndSmtpServerTests
{
    /// <summary>
    /// Runs the statements in the order given, so callers list child rows before the rows they
    /// refer to.
    /// </summary>
    static void Exec(ClientInfo oClientInfo, params string[] asSql)
    {
        foreach (string sSql in asSql) DataMethods2.glDBExecute(oClientInfo, sSql);
    }

    /// <summary>
    /// Builds a one-part mail from sFrom. The Message-ID carries a new GUID, so each run's mails
    /// differ from earlier ones, and the subject keeps the number i that sorts and identifies them.
    /// </summary>
    static string msMail(int i, string sFrom) => "From: " + sFrom + "\r\nTo: post58@example.org\r\nSubject: Anfrage 58-" + i + "\r\nMessage-ID: <m" + i + "." +
        Guid.NewGuid().ToString("N") + "@example.org>\r\nDate: Tue, 15 Dec 2026 10:00:00 +0000\r\n\r\nBitte um Angebot\r\n";

    [Fact]
    public void FetchedMailsOfSendersInOtherCapitalsMakeTheirSalesContacts()
    {
        const int FolderID = 58001;
        var oClientInfo = goSession();
        // Sales contacts, mails, folder, contact, customer and addresses are deleted in that
        // order, children before the rows they refer to.
        void mClean() => Exec(oClientInfo, "DELETE FROM tdSalesContacts WHERE AddressID IN (58001, 58002)",
            "DELETE FROM tdMailContents WHERE MailID IN (SELECT MailID FROM tdMailInfos WHERE FolderID=" + FolderID + ")",
            "DELETE FROM tdMailInfos WHERE FolderID=" + FolderID, "DELETE FROM tdMailFolderProperties WHERE MailFolderID=" + FolderID,
            "DELETE FROM tdMailFolders WHERE MailFolderID=" + FolderID, "DELETE FROM tdContacts WHERE ContactID=58011",
            "DELETE FROM tdCustomers WHERE CustomerID=58001", "DELETE FROM tdAddresses WHERE AddressID IN (58001, 58002)");
        mClean();
        // Address 58001 is a customer with a lowercase mail, address 58002 has contact 58011 whose
        // mail is stored with mixed capitals, and the folder is an IMAP folder with CreateContact
        // set to -1.
        Exec(oClientInfo, "INSERT INTO tdAddresses (AddressID, Matchcode, Name1, EMail) VALUES (58001, 'KUNDE58', 'Kunde 58', 'kunde58@example.org'), " +
            "(58002, 'FIRMA58', 'Firma 58', 'zentrale58@example.org')", "INSERT INTO tdCustomers (CustomerID, AddressID) VALUES (58001, 58001)",
            "INSERT INTO tdContacts (ContactID, AddressID, EMail, Matchcode) VALUES (58011, 58002, 'Kontakt58@Example.org', 'KONTAKT58')",
            "INSERT INTO tdMailFolders (MailFolderID, MailFolderName, MailFolderType, Owner, ParentFolderID, CreateContact) VALUES (" + FolderID + ", 'IMAP 58', 'mfIMAP', 'ADM', 0, -1)");
        var oListener = new TcpListener(IPAddress.Loopback, 0);
        oListener.Start();
        // Mail 1's sender is address 58001's mail in capitals, mail 2's sender is contact 58011's
        // mail in other capitals, and mail 3's sender is known to neither.
        var colMessages = new List<string> { msMail(1, "Kunde <KUNDE58@EXAMPLE.ORG>"), msMail(2, "Kontakt <kontakt58@example.ORG>"), msMail(3, "Fremd <fremd58@example.net>") };
        // A background thread, so a server that is still waiting does not keep the test process
        // alive.
        new Thread(() => ImapMailTests.mServe(oListener, colMessages, "geheim58")) { IsBackground = true }.Start();
        try
        {
            // Points the folder at the loopback server with the same password that mServe was
            // given, and sets AutoSynchron so the timer run below picks the folder up.
            foreach (var a in new[] { new[] { "Server", "127.0.0.1" }, new[] { "Port", ((IPEndPoint)oListener.LocalEndpoint).Port.ToString() }, new[] { "User", "post58" },
                new[] { "Password", "geheim58" }, new[] { "ImapFolderName", "INBOX" }, new[] { "AutoSynchron", "-1" } })
                FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, FolderID, a[0], a[1]);
            oClientInfo.oSessionCache.gbSetValue("TimerService", "Time", "Start", DateTime.Now.ToString());
            string sMsg = "";
            // Raising the Timer before-event is what starts the sync, and it must report success.
            Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "TimerService", "Timer", "<Params><DBName>enterprise</DBName></Params>", ref sMsg));
            // Waits up to 10 s for all three mails, then up to 10 s more for the sync flag to
            // clear.
            for (int i = 0; i < 100 && DataMethods.glGetDBCount(oClientInfo, "tdMailInfos", "FolderID=" + FolderID) < 3; i++) Thread.Sleep(100);
            for (int i = 0; i < 100 && FolderFunctions.gbGetMailFolderProperty(oClientInfo, FolderID, "SyncFolderInProgress"); i++) Thread.Sleep(100);

            // Ordered by Subject, so the rows come as Anfrage 58-1, 58-2 and 58-3.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "Subject, AddressID, ContactID, MailID", "tdMailInfos", "FolderID=" + FolderID, "", "Subject");
            var asMails = new List<string>();
            for (; !rs.EOF; rs.MoveNext())
            {
                // A sales contact refers to its mail by ReferenceType EMail and the mail's MailID.
                Recordset rsContact = DataMethods.grsGetDBRecordset(oClientInfo, "AddressID, ContactPartner", "tdSalesContacts", "ReferenceType='EMail' AND ReferenceID=" + rs["MailID"].lValue, "", "");
                // Each entry reads Subject;AddressID;ContactID, followed by
                // ;AddressID;ContactPartner of its sales contact when there is one. For example,
                // the contact's mail gives Anfrage 58-2;58002;58011;58002;58011.
                asMails.Add(rs["Subject"].sValue + ";" + rs["AddressID"].lValue + ";" + rs["ContactID"].lValue + (rsContact.EOF ? "" : ";" + rsContact["AddressID"].lValue + ";" + rsContact["ContactPartner"].lValue));
            }
            // The unknown sender's mail is stored without an address and makes no contact.
            Assert.Equal(new[] { "Anfrage 58-1;58001;0;58001;0", "Anfrage 58-2;58002;58011;58002;58011", "Anfrage 58-3;0;0" }, asMails);
        }
        finally
        {
            // AutoSynchron is switched off before the listener stops and the rows are deleted.
            FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, FolderID, "AutoSynchron", "0");
            oListener.Stop();
            mClean();
        }
    }

    // The order mailing of two purchase orders: each goes to its supplier's address with the
    // template's subject and its PDF, and the SMTP server keeps each as a file.
    [Fact]
    public void MailedPurchaseOrdersEndAsFilesOfTheSmtpServer()
    {
        var oClientInfo = goSession();
        // Also drops the ServerProcess lock named OrderMailing that an aborted run could leave in
        // tsClientSysLocks.
        void mClean() => Exec(oClientInfo, "DELETE FROM tdMailContents WHERE MailID IN (SELECT MailID FROM tdMailInfos WHERE FolderID=58101)",
            "DELETE FROM tdMailInfos WHERE FolderID=58101", "DELETE FROM tdMailFolderProperties WHERE MailFolderID=58101", "DELETE FROM tdMailFolders WHERE MailFolderID=58101",
            "DELETE FROM tdMailTemplateTexts WHERE MailTemplateID=58101", "DELETE FROM tdMailTemplates WHERE MailTemplateID=58101",
            "DELETE FROM tdPurchaseOrderTypeDivisions WHERE OrderType=58101", "DELETE FROM tdPrintVariantsConfig WHERE JobID=58101",
            "DELETE FROM tdPurchaseOrders WHERE OrderID IN (58101, 58102)", "DELETE FROM tdSuppliers WHERE SupplierID IN (58101, 58102)",
            "DELETE FROM tdAddresses WHERE AddressID IN (58101, 58102)", "DELETE FROM tsClientSysLocks WHERE LockName='ServerProcess' AND LockObjectID='OrderMailing'");
        mClean();
        // Both suppliers share print group 58, which the print variant for order type 58101 also
        // names. The template has texts under both language codes D and DE, and division 1 of the
        // order type points at that template.
        Exec(oClientInfo, "INSERT INTO tdAddresses (AddressID, Name1, EMail) VALUES (58101, 'Lieferant 58a', 'lieferant58a@example.org'), (58102, 'Lieferant 58b', 'lieferant58b@example.org')",
            "INSERT INTO tdSuppliers (SupplierID, SupplierNumber, AddressID, PrintGroupID) VALUES (58101, 'L-58101', 58101, 58), (58102, 'L-58102', 58102, 58)",
            "INSERT INTO tdPurchaseOrders (OrderID, OrderNumber, OrderType, SupplierID, SupplierNumber, AddressID, DivisionNr, Language, CurrUnit) " +
                "VALUES (58101, 'B-58101', 58101, 58101, 'L-58101', 58101, 1, 'D', 'EUR'), (58102, 'B-58102', 58101, 58102, 'L-58102', 58102, 1, 'D', 'EUR')",
            "INSERT INTO tdMailTemplates (MailTemplateID, MailTemplateFrom) VALUES (58101, 'einkauf58@example.org')",
            "INSERT INTO tdMailTemplateTexts (MailTemplateID, TemplateLanguage, MailTemplateSubject, TemplateText) VALUES (58101, 'D', 'Bestellung 58', 'Anbei.'), (58101, 'DE', 'Bestellung 58', 'Anbei.')",
            "INSERT INTO tdPurchaseOrderTypeDivisions (OrderType, DivisionNr, MailTemplateID) VALUES (58101, 1, 58101)",
            "INSERT INTO tdPrintVariantsConfig (JobID, EntityName, OrderTypeID, PrintType, FormID, PrintGroupID) VALUES (58101, 'PurchaseOrders', 58101, 'Direct', 6601, 58)",
            "INSERT INTO tdMailFolders (MailFolderID, MailFolderName, MailFolderType, Owner) VALUES (58101, 'F58101', 'mfOutgoing', 'ADM')");
        // The SMTP server writes each received mail as a file into this fresh directory.
        string sMails = Path.Combine(Path.GetTempPath(), "mails58" + Guid.NewGuid().ToString("N"));
        // Gives the run its own document path, holding the subdirectory named by gsEncryptString
        // of the current database; finally deletes both.
        oClientInfo.sDocPath = Path.Combine(Path.GetTempPath(), "om" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(Path.Combine(oClientInfo.sDocPath, StringFunctions.gsEncryptString(oClientInfo.oClientProperties.get_sCurrentDatabase(false))));
        // The using wraps the try, so the server is disposed only after the finally block has
        // deleted the directories and rows.
        using (var oSmtp = new SmtpMailServer.SmtpMailServer(sMails))
            try
            {
                // The outgoing folder sends from the template's sender address to the local
                // server's port.
                FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 58101, "EMail", "einkauf58@example.org");
                FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 58101, "SMTPServer", "127.0.0.1");
                FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 58101, "SMTPPort", oSmtp.lPort.ToString());
                // txtSelectedItems lists the two order IDs separated by ';', and every other field
                // is zero.
                string sParams = "<Params><cboEntityID>4000</cboEntityID><txtSelectedItems>58101;58102</txtSelectedItems><txtMailToAddressID>0</txtMailToAddressID>" +
                    "<txtMailToContactID>0</txtMailToContactID><chkEmailWithOrderDocuments>0</chkEmailWithOrderDocuments><txtMailTemplateID>0</txtMailTemplateID>" +
                    "<txtSmartReportIDToPrint>0</txtSmartReportIDToPrint><txtFormIDToPrint>0</txtFormIDToPrint></Params>";
                int lCount = 0;
                // lCount comes back as the number of items to process: 2, one for each order.
                Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "OrderMailing", sParams, ref lCount), oClientInfo.oErrors.sErrText());
                Assert.Equal(2, lCount);
                // gbProcessItems is called until it sets bEnd, and each call must succeed; lItem
                // carries the position from one call to the next.
                bool bEnd = false;
                int lItem = 0;
                while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, "OrderMailing", ref bEnd, ref lItem));
                Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "OrderMailing", false));
                // The log batch is found through the client value OrderMailingLogBatchID. The
                // largest ErrorText must come back empty, meaning no position holds an error text.
                int lBatchID = ClientValues.glGetClientValue(oClientInfo, "OrderMailingLogBatchID");
                Assert.Equal("", DataMethods.gsGetDBValue(oClientInfo, "MAX(ErrorText)", "tdOrderMailingLogPos", "BatchID=" + lBatchID));
                // mClean does not cover the log rows, so they are deleted here once they have been
                // checked.
                Exec(oClientInfo, "DELETE FROM tdOrderMailingLogPos WHERE BatchID=" + lBatchID, "DELETE FROM tdOrderMailingLog WHERE BatchID=" + lBatchID);

                // Mails may still arrive after the process has ended, so the directory is polled
                // for up to 10 s until it holds two files.
                for (int i = 0; i < 100 && Directory.GetFiles(sMails).Length < 2; i++) Thread.Sleep(100);
                // OrderBy on a bool puts false first, so the file for B-58101 is index 0 and the
                // file for B-58102 is index 1.
                string[] asFiles = Directory.GetFiles(sMails).Select(File.ReadAllText).OrderBy(s => s.Contains("B-58102")).ToArray();
                Assert.Equal(2, asFiles.Length);
                for (int i = 0; i < 2; i++)
                {
                    // "ab"[i] gives a and then b, matching supplier 58a for B-58101 and supplier
                    // 58b for B-58102; (?m) lets ^ match at each header line.
                    Assert.Matches("(?m)^To: .*lieferant58" + "ab"[i] + "@example.org", asFiles[i]);
                    Assert.Contains("Subject: Bestellung 58", asFiles[i]);
                    // i + 1 turns 0 and 1 into B-58101 and B-58102 in the PDF's file name.
                    Assert.Contains("Einkaufsbeleg_B-5810" + (i + 1) + ".pdf", asFiles[i]);
                }
            }
            finally
            {
                // The temporary directories are deleted first, then the database rows.
                Directory.Delete(oClientInfo.sDocPath, true);
                Directory.Delete(sMails, true);
                mClean();
            }
    }
}
