/*
 * Sends mails through EmailClient to a TcpListener on a free loopback port and checks the raw text
 * that a background task started with msReceiveOne returns. The receive task is started before
 * sending, so the listener is already being served when the client connects. Each test waits up to
 * ten seconds for that text and stops the listener in a finally block. The first test checks the
 * headers and the HTML body type, and the second checks an order document sent with the mail and
 * its text part.
 */
using static TestSession;
using System;
using System.Data;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using dorrador.Sys.Email;
using Xunit;

// dorrador.Sys.Email (in 158): a mail sent by SMTP to the server the client names, here a
// listener on 127.0.0.1 that serves one session, answers every command and keeps what DATA carries.
public class EmailTests
{
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";

    [Fact]
    public void MailGoesToTheNamedServerWithItsAddressesAndText()
    {
        var oClientInfo = goSession();
        // Port 0 lets the system choose a free port, which is read back from LocalEndpoint for the
        // client.
        var oListener = new TcpListener(IPAddress.Loopback, 0);
        oListener.Start();
        try
        {
            Task<string> oReceived = Task.Run(() => msReceiveOne(oListener));
            var oMail = new EmailClient { sSMTPServer = "127.0.0.1", lSMTPPort = ((IPEndPoint)oListener.LocalEndpoint).Port, sToAlias = "Customer" };

            // The recipient, sender, subject and an HTML body are passed in, and the high
            // importance is expected to show in the headers as 'Priority: urgent'.
            Assert.True(oMail.bSendDirect(oClientInfo, "customer@example.org", "shop@example.org", "Your order", "<b>Thanks</b>",
                wfEnumBodyFormat.BodyFormatHtml, true, false, wfEnumImportance.wfImportanceHigh));
            Assert.True(oReceived.Wait(10000));
            string sMail = oReceived.Result;
            Assert.Contains("From: shop@example.org", sMail);
            // The sToAlias set above appears in quotes as the display name before the address.
            Assert.Contains("To: \"Customer\" <customer@example.org>", sMail);
            Assert.Contains("Subject: Your order", sMail);
            Assert.Contains("text/html", sMail);
            Assert.Contains("Priority: urgent", sMail);
        }
        finally
        {
            oListener.Stop();
        }
    }

    // A portal order's confirmation (082): the order's PDF that 066 makes (described without an
    // extension) goes with the mail under its file's name, and the text part comes first, as its text
    // alone (no byte-order mark).
    [Fact]
    public void OrderDocumentGoesByItsFileNameAfterTheTextWithoutMark()
    {
        var oClientInfo = goSession();
        var oListener = new TcpListener(IPAddress.Loopback, 0);
        oListener.Start();
        // Creates the document of sales order 11401 first; its ID is what the documents are added
        // by and what the cleanup deletes by.
        int lDocID = dorrador.FrontendApp.Print.ToolFunctions.glCreateOrderDocument(oClientInfo, 11401, 0, dorrador.FrontendApp.Print.ToolFunctions.wfEnumOrderType.Sales, true, "", "", "", true);
        try
        {
            Task<string> oReceived = Task.Run(() => msReceiveOne(oListener));
            var oMail = new EmailClient { sSMTPServer = "127.0.0.1", lSMTPPort = ((IPEndPoint)oListener.LocalEndpoint).Port };
            oMail.bAddDocuments(oClientInfo, lDocID + "$0");
            Assert.True(oMail.bSendDirect(oClientInfo, "einkauf@druckerei.example", "shop@example.org", "Ihr Auftrag", "Anbei Ihr Auftrag."));
            Assert.True(oReceived.Wait(10000));
            Assert.Contains("filename=Verkaufsbeleg_AB-11401.pdf", oReceived.Result);
            // Takes the base64 body of the text/plain part. Its first five decoded bytes read
            // 'Anbei' only if no byte-order mark, three bytes in UTF-8, comes before the text.
            string sText = Regex.Match(oReceived.Result, "text/plain; charset=utf-8\\s+content-transfer-encoding: base64\\s+(\\S+)", RegexOptions.IgnoreCase).Groups[1].Value;
            Assert.Equal("Anbei", Encoding.ASCII.GetString(Convert.FromBase64String(sText), 0, 5));
        }
        finally
        {
            oListener.Stop();
            // The binary row is keyed by the document's PrivateDocID, so it is looked up and
            // deleted before the tdDocuments row disappears.
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdDocumentBinary WHERE DocumentID=" + DataMethods.glGetDBValue(oClientInfo, "PrivateDocID", "tdDocuments", "DocumentID=" + lDocID));
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsSecItemApprovals WHERE EntityID=6000 AND ItemID=" + lDocID);
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdDocuments WHERE DocumentID=" + lDocID);
        }
    }
}
