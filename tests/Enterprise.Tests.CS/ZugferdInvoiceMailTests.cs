/*
 * Seeds the sales-chain data, gives customer 2800001 a mail address and UseXInvoice 1, and saves
 * an invoice. It points outgoing folder 11401 at a loopback listener, then runs the OrderMailing
 * server process through start, the item loop and close. The captured SMTP data must hold the
 * recipient and the XML attachment name and no PDF.
 */
using static TestSession;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Main;
using Xunit;

// 091's order mail of an invoice (order type 4, AddXInvoice) to a customer who takes the XML
// invoice only (UseXInvoice 1): the order-mailing batch (114, tsServerProcesses 'OrderMailing')
// attaches the CII XML of 145's ZUGFeRDExport (called by name) as XRechnung_<number>.xml; it sends
// through the outgoing folder of OrderMailingTests (same collection).
[Collection("Mail")]
public class ZugferdInvoiceMailTests : System.IDisposable
{
    // The outgoing folder, sending to a listener since closed, is not left for other senders.
    public void Dispose() => gRemoveMailFolders(goSession(), "MailFolderID=11401");

    [Fact]
    public void MailedInvoiceCarriesItsCIIXml()
    {
        var oClientInfo = goSession();
        SalesDocumentChainTests.gSetUpData(oClientInfo);
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdAddresses SET EMail='rechnung28@example.org' WHERE AddressID=2800001");
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCustomers SET UseXInvoice=1 WHERE CustomerID=2800001");
        int lInvoiceID = SalesDocumentChainTests.glSaveOrder(oClientInfo, 4, 2800001, 1);
        // The invoice number is read back because the attachment name is built from it.
        string sNumber = DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdSalesOrders", "OrderID=" + lInvoiceID);
        DataMethods2.glDBDelete(oClientInfo, "tdMailContents", "MailID IN (SELECT MailID FROM tdMailInfos WHERE FolderID=11401)");
        DataMethods2.glDBDelete(oClientInfo, "tdMailInfos", "FolderID=11401");
        DataMethods2.glDBDelete(oClientInfo, "tdMailFolderProperties", "MailFolderID=11401");
        DataMethods2.glDBDelete(oClientInfo, "tdMailFolders", "MailFolderID=11401");
        // Clears any ServerProcess lock row for OrderMailing before the run starts.
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='OrderMailing'");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailFolders(MailFolderID,MailFolderName,MailFolderType,Owner) VALUES (11401,'F11401','mfOutgoing','ADM')");
        // Port 0 picks a free port, written into the folder's SMTPPort below.
        var oListener = new TcpListener(IPAddress.Loopback, 0);
        oListener.Start();
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 11401, "EMail", "ordermail114@example.org");
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 11401, "SMTPServer", "127.0.0.1");
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 11401, "SMTPPort", ((IPEndPoint)oListener.LocalEndpoint).Port.ToString());
        Task<string> tData = Task.Run(() => msReceiveOne(oListener));
        // Selects only the new invoice, with no extra recipient address or contact, without order
        // documents, and with mail template 11401 and form 6601.
        string sParams = "<Params><cboEntityID>3000</cboEntityID><txtSelectedItems>" + lInvoiceID + "</txtSelectedItems><txtMailToAddressID>0</txtMailToAddressID>" +
            "<txtMailToContactID>0</txtMailToContactID><chkEmailWithOrderDocuments>0</chkEmailWithOrderDocuments><txtMailTemplateID>11401</txtMailTemplateID>" +
            "<txtSmartReportIDToPrint>0</txtSmartReportIDToPrint><txtFormIDToPrint>6601</txtFormIDToPrint></Params>";
        int lCount = 0;
        // On failure the message is the session's collected error text.
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "OrderMailing", sParams, ref lCount), oClientInfo.oErrors.sErrText());
        bool bEnd = false;
        int lItem = 0;
        while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, "OrderMailing", ref bEnd, ref lItem));
        Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "OrderMailing", false));
        // Puts the customer back on UseXInvoice 0 once the batch is closed.
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdCustomers SET UseXInvoice=0 WHERE CustomerID=2800001");

        // Waits up to 20 seconds for the one message before the listener is stopped.
        Assert.True(tData.Wait(20000));
        oListener.Stop();
        Assert.Contains("rechnung28@example.org", tData.Result);
        Assert.Contains("XRechnung_" + sNumber + ".xml", tData.Result);
        // XML only: no PDF.
        Assert.DoesNotContain("application/pdf", tData.Result);
    }
}
