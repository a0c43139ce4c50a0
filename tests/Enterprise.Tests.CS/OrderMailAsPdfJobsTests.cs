/*
 * Runs the OrderMailing server process end to end for single sales orders and inspects what
 * reaches an SMTP listener on a loopback port. The test seeds a mail folder, a template,
 * addresses, a representative, a customer and two orders. It points the folder's SMTP properties
 * at the listener and lets a background task queue every message received. mlRunBatch starts,
 * steps and closes the process and returns the log batch ID for the ErrorText check. The second
 * order, whose address has no e-mail, must be refused at start without another message being sent.
 */
using static TestSession;
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Xunit;

// 091's order mailed as PDF (glSendOrderAsMailWithPdf), reached through 114's
// order-mailing batch (tsServerProcesses 'OrderMailing'): a copy to the order's representative, and
// an order without a receiver address. Records from 2900001 up; SMTP to a listener on 127.0.0.1.
[Collection("Mail")]
public class OrderMailAsPdfJobsTests
{
    /// <summary>
    /// Shorthand that ignores the statement's result.
    /// </summary>
    static void Exec(ClientInfo oClientInfo, string sSql) => DataMethods2.glDBExecute(oClientInfo, sSql);

    /// <summary>
    /// Process parameters for one order: entity 3000, the given order as the only selected item,
    /// template 2900001 and print form 6601.
    /// </summary>
    static string msParams(int lOrderID) =>
        "<Params><cboEntityID>3000</cboEntityID><txtSelectedItems>" + lOrderID + "</txtSelectedItems><txtMailToAddressID>0</txtMailToAddressID>" +
        "<txtMailToContactID>0</txtMailToContactID><chkEmailWithOrderDocuments>0</chkEmailWithOrderDocuments><txtMailTemplateID>2900001</txtMailTemplateID>" +
        "<txtSmartReportIDToPrint>0</txtSmartReportIDToPrint><txtFormIDToPrint>6601</txtFormIDToPrint></Params>";

    /// <summary>
    /// Runs one full batch for the order and returns the batch ID the process logged under.
    /// </summary>
    static int mlRunBatch(ClientInfo oClientInfo, int lOrderID)
    {
        // Drops any ServerProcess lock row for OrderMailing left by an earlier run before starting
        // again.
        Exec(oClientInfo, "DELETE FROM tsClientSysLocks WHERE LockName='ServerProcess' AND LockObjectID='OrderMailing'");
        // Outside a request the PDF is written under the session's document folder, which the test gives it.
        oClientInfo.sDocPath = Path.Combine(Path.GetTempPath(), "om" + Guid.NewGuid().ToString("N"));
        // Creates the per-database sub-folder under the temporary document path, named with
        // gsEncryptString of the current database name.
        Directory.CreateDirectory(Path.Combine(oClientInfo.sDocPath, StringFunctions.gsEncryptString(oClientInfo.oClientProperties.get_sCurrentDatabase(false))));
        int lCount = 0;
        // If the start fails, the session's error text becomes the assertion message.
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "OrderMailing", msParams(lOrderID), ref lCount), oClientInfo.oErrors.sErrText());
        bool bEnd = false;
        int lItem = 0;
        while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, "OrderMailing", ref bEnd, ref lItem));
        Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "OrderMailing", false));
        // Removes the temporary document folder with its contents.
        Directory.Delete(oClientInfo.sDocPath, true);
        // The process leaves its log batch ID in the client value OrderMailingLogBatchID.
        return ClientValues.glGetClientValue(oClientInfo, "OrderMailingLogBatchID");
    }

    [Fact]
    public void OrderGoesOutAsPdfWithACopyToItsRepresentative()
    {
        var oClientInfo = goSession();
        // Mail contents, mail infos and folder properties are deleted before the folder they
        // belong to.
        Exec(oClientInfo, "DELETE FROM tdMailContents WHERE MailID IN (SELECT MailID FROM tdMailInfos WHERE FolderID=2900011)");
        Exec(oClientInfo, "DELETE FROM tdMailInfos WHERE FolderID=2900011");
        Exec(oClientInfo, "DELETE FROM tdMailFolderProperties WHERE MailFolderID=2900011");
        Exec(oClientInfo, "DELETE FROM tdMailFolders WHERE MailFolderID=2900011");
        Exec(oClientInfo, "INSERT INTO tdMailFolders(MailFolderID,MailFolderName,MailFolderType,Owner) VALUES (2900011,'F2900011','mfOutgoing','ADM')");
        Exec(oClientInfo, "DELETE FROM tdMailTemplateTexts WHERE MailTemplateID=2900001");
        Exec(oClientInfo, "DELETE FROM tdMailTemplates WHERE MailTemplateID=2900001");
        Exec(oClientInfo, "INSERT INTO tdMailTemplates (MailTemplateID, MailTemplateFrom) VALUES (2900001, 'ordermail29@example.org')");
        // The subject and text are stored for both language codes "D" and "DE".
        Exec(oClientInfo, "INSERT INTO tdMailTemplateTexts (MailTemplateID, TemplateLanguage, MailTemplateSubject, TemplateText) VALUES (2900001, 'D', 'Ihr Auftrag 29', 'Anbei.'), (2900001, 'DE', 'Ihr Auftrag 29', 'Anbei.')");
        Exec(oClientInfo, "DELETE FROM tdSalesOrders WHERE OrderID IN (2900002,2900003)");
        Exec(oClientInfo, "DELETE FROM tdCustomers WHERE CustomerID=2900002");
        Exec(oClientInfo, "DELETE FROM tdAddresses WHERE AddressID BETWEEN 2900011 AND 2900013");
        Exec(oClientInfo, "DELETE FROM tdRepresentatives WHERE RepresentativeID=2900001");
        // The third address has no e-mail; the refused order is built on it.
        Exec(oClientInfo, "INSERT INTO tdAddresses (AddressID, Name1, EMail) VALUES (2900011, 'Kunde 29', 'kunde29@127.0.0.1'), (2900012, 'Vertreter 29', 'vertreter29@127.0.0.1'), (2900013, 'Ohne Mail', NULL)");
        Exec(oClientInfo, "INSERT INTO tdRepresentatives (RepresentativeID, AddressID) VALUES (2900001, 2900012)");
        Exec(oClientInfo, "INSERT INTO tdCustomers (CustomerID, CustomerNumber, AddressID, PrintVariants) VALUES (2900002, 'K-2900002', 2900011, 6601)");
        // Both orders name the same representative; only the second uses the address without
        // e-mail.
        Exec(oClientInfo, "INSERT INTO tdSalesOrders (OrderID, OrderNumber, OrderType, CustomerID, CustomerNumber, AddressID, CurrUnit, Language, RepresentativeID) VALUES " +
            "(2900002, '2900002', 2, 2900002, 'K-2900002', 2900011, 'EUR', 'D', 2900001), (2900003, '2900003', 2, 2900002, 'K-2900002', 2900013, 'EUR', 'D', 2900001)");
        // Turns on the copy to the order's representative; the finally block sets it back to 0.
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "SalesOrderMailToRepresentative", 1);
        // Port 0 lets the operating system pick a free port, which is then written into the
        // folder's SMTPPort.
        var oListener = new TcpListener(IPAddress.Loopback, 0);
        oListener.Start();
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 2900011, "EMail", "ordermail29@example.org");
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 2900011, "SMTPServer", "127.0.0.1");
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 2900011, "SMTPPort", ((IPEndPoint)oListener.LocalEndpoint).Port.ToString());
        var colSent = new ConcurrentQueue<string>();
        // Queues each message msReceiveOne returns. The exception raised once the listener is
        // stopped ends the loop quietly.
        Task.Run(() => { try { while (true) colSent.Enqueue(msReceiveOne(oListener)); } catch { } });
        try
        {
            int lBatchID = mlRunBatch(oClientInfo, 2900002);
            Assert.Equal("", DataMethods.gsGetDBValue(oClientInfo, "ErrorText", "tdOrderMailingLogPos", "BatchID=" + lBatchID));
            // Polls up to 100 × 100 ms = 10 s for the first message, because delivery arrives on
            // another thread.
            for (int i = 0; i < 100 && colSent.Count < 1; i++) System.Threading.Thread.Sleep(100);
            string[] asSent = colSent.ToArray();
            // A single message covers both receivers: the customer and the representative appear
            // as two RCPT TO lines in the same SMTP conversation.
            Assert.Single(asSent);
            Assert.Contains("MAIL FROM:<ordermail29@example.org>", asSent[0]);
            Assert.Contains("RCPT TO:<kunde29@127.0.0.1>", asSent[0]);
            Assert.Contains("RCPT TO:<vertreter29@127.0.0.1>", asSent[0]);
            Assert.Contains("Subject: Ihr Auftrag 29", asSent[0]);
            Assert.Contains("application/pdf", asSent[0]);
            // The attachment is named after the order number.
            Assert.Contains("2900002.pdf", asSent[0]);

            // An order whose address has no e-mail address is refused before anything is sent.
            oClientInfo.oErrors.bClear();
            // Clears the process lock again before the second start.
            Exec(oClientInfo, "DELETE FROM tsClientSysLocks WHERE LockName='ServerProcess' AND LockObjectID='OrderMailing'");
            int lCount = 0;
            // The start fails for the order whose address has no e-mail.
            Assert.False(ServerProcess.gbStartServerProcess(oClientInfo, "OrderMailing", msParams(2900003), ref lCount));
            Assert.Contains("ohne Mailadresse", oClientInfo.oErrors.sErrText());
            // Still one message, so nothing was sent for the refused order.
            Assert.Single(colSent);
        }
        finally
        {
            // Stopping the listener also ends the background receive loop.
            oListener.Stop();
            // Removes the outgoing folder so later mail tests do not send to this closed port.
            gRemoveMailFolders(oClientInfo, "MailFolderID=2900011");
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "SalesOrderMailToRepresentative", 0);
        }
    }
}
