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

    static string msReceiveOne(TcpListener oListener)
    {
        using (TcpClient oClient = oListener.AcceptTcpClient())
        {
            oClient.ReceiveTimeout = 10000;
            var oIn = new StreamReader(oClient.GetStream(), Encoding.ASCII);
            var oOut = new StreamWriter(oClient.GetStream(), Encoding.ASCII) { AutoFlush = true, NewLine = "\r\n" };
            var sbData = new StringBuilder();
            oOut.WriteLine("220 127.0.0.1");
            for (string sLine; (sLine = oIn.ReadLine()) != null;)
            {
                if (sLine.ToUpperInvariant() == "DATA")
                {
                    oOut.WriteLine("354 go on");
                    for (string sData; (sData = oIn.ReadLine()) != "." && sData != null;) sbData.AppendLine(sData);
                    oOut.WriteLine("250 queued");
                }
                else if (sLine.ToUpperInvariant() == "QUIT")
                {
                    oOut.WriteLine("221 bye");
                    break;
                }
                else oOut.WriteLine("250 ok");
            }
            return sbData.ToString();
        }
    }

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
