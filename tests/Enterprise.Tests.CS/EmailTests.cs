using static TestSession;
using System.Data;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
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
        var oListener = new TcpListener(IPAddress.Loopback, 0);
        oListener.Start();
        try
        {
            Task<string> oReceived = Task.Run(() => msReceiveOne(oListener));
            var oMail = new EmailClient { sSMTPServer = "127.0.0.1", lSMTPPort = ((IPEndPoint)oListener.LocalEndpoint).Port, sToAlias = "Customer" };

            Assert.True(oMail.bSendDirect(oClientInfo, "customer@example.org", "shop@example.org", "Your order", "<b>Thanks</b>",
                wfEnumBodyFormat.BodyFormatHtml, true, false, wfEnumImportance.wfImportanceHigh));
            Assert.True(oReceived.Wait(10000));
            string sMail = oReceived.Result;
            Assert.Contains("From: shop@example.org", sMail);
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
}
