/*
 * Tests the receiver lookup and the OrderMailing batch for sales order 11401 on seeded data. The
 * batch test gives the session a temporary document folder and rebuilds outgoing mail folder 11401
 * with SMTP settings pointing at a loopback listener. It then starts the process for one item,
 * steps it to the end, closes it, and reads the single SMTP conversation the listener captured.
 * xUnit creates an instance of the class for each test and disposes it afterwards, so Dispose
 * removes the folder after every test.
 */
using static TestSession;
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using dorrador.BusinessTasks.PrintServices.OrderMailing;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Xunit;

// 114 BusinessTasks.PrintServices.OrderMailing: the receiver look-up the order mailing runs for a
// sales order (entity 3000) finds the e-mail address of the order's address (section 114); the
// order-mailing batch (tsServerProcesses 'OrderMailing') mails the order printed with form 6601
// as PDF by SMTP to a listener on 127.0.0.1. Outside a request the PDF is written under the
// session's document folder, which the test gives it.
[Collection("Mail")]
public class OrderMailingTests : IDisposable
{
    // The outgoing folder, sending to a listener since closed, is not left for other senders.
    public void Dispose() => gRemoveMailFolders(goSession(), "MailFolderID=11401");

    [Fact]
    public void SalesOrderReceiverIsTheEMailOfTheOrderAddress()
    {
        var oClientInfo = goSession();
        // Entity 3000 with order 11401 must give the seeded e-mail of the order's address.
        Assert.Equal("einkauf@druckerei.example", OrderMailingMethods.gsGetOrderReceiverEMail(oClientInfo, 3000, 11401));
    }

    [Fact]
    public void BatchMailsTheSalesOrderAsPdfToItsReceiver()
    {
        var oClientInfo = goSession();
        // A unique temporary path for each run, removed at the end of the test.
        oClientInfo.sDocPath = Path.Combine(Path.GetTempPath(), "om" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(Path.Combine(oClientInfo.sDocPath, StringFunctions.gsEncryptString(oClientInfo.oClientProperties.get_sCurrentDatabase(false))));
        // Dependent mail rows go before the folder itself; a stale OrderMailing lock is cleared as
        // well.
        DataMethods2.glDBDelete(oClientInfo, "tdMailContents", "MailID IN (SELECT MailID FROM tdMailInfos WHERE FolderID=11401)");
        DataMethods2.glDBDelete(oClientInfo, "tdMailInfos", "FolderID=11401");
        DataMethods2.glDBDelete(oClientInfo, "tdMailFolderProperties", "MailFolderID=11401");
        DataMethods2.glDBDelete(oClientInfo, "tdMailFolders", "MailFolderID=11401");
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='OrderMailing'");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailFolders(MailFolderID,MailFolderName,MailFolderType,Owner) VALUES (11401,'F11401','mfOutgoing','ADM')");
        // Port 0 picks a free port, which is stored in the folder's SMTPPort property.
        var oListener = new TcpListener(IPAddress.Loopback, 0);
        oListener.Start();
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 11401, "EMail", "ordermail114@example.org");
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 11401, "SMTPServer", "127.0.0.1");
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 11401, "SMTPPort", ((IPEndPoint)oListener.LocalEndpoint).Port.ToString());
        // Starts waiting for exactly one message before the batch sends it.
        Task<string> tData = Task.Run(() => msReceiveOne(oListener));
        string sParams = "<Params><cboEntityID>3000</cboEntityID><txtSelectedItems>11401</txtSelectedItems><txtMailToAddressID>0</txtMailToAddressID>" +
            "<txtMailToContactID>0</txtMailToContactID><chkEmailWithOrderDocuments>0</chkEmailWithOrderDocuments><txtMailTemplateID>11401</txtMailTemplateID>" +
            "<txtSmartReportIDToPrint>0</txtSmartReportIDToPrint><txtFormIDToPrint>6601</txtFormIDToPrint></Params>";

        int lCount = 0;
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "OrderMailing", sParams, ref lCount), oClientInfo.oErrors.sErrText());
        // One selected order gives an item count of 1.
        Assert.Equal(1, lCount);
        bool bEnd = false;
        int lItem = 0;
        while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, "OrderMailing", ref bEnd, ref lItem));
        Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "OrderMailing", false));

        // The batch ID comes from the client value the process sets. An empty ErrorText on its log
        // row means the mail step recorded no error.
        int lBatchID = ClientValues.glGetClientValue(oClientInfo, "OrderMailingLogBatchID");
        Assert.Equal("", DataMethods.gsGetDBValue(oClientInfo, "ErrorText", "tdOrderMailingLogPos", "BatchID=" + lBatchID));
        // Waits up to 20 s for the listener task, so a missing message fails the test instead of
        // hanging it.
        Assert.True(tData.Wait(20000));
        oListener.Stop();
        Assert.Contains("einkauf@druckerei.example", tData.Result);
        Assert.Contains("application/pdf", tData.Result);
        // The attachment is named after the order number AB-11401.
        Assert.Contains("AB-11401.pdf", tData.Result);
        Directory.Delete(oClientInfo.sDocPath, true);
    }
}
