// Stands for the SMTP server that the program's mails go to (158 EmailClient: the server and port
// of the mail folder, else the option SMTPServer, else localhost, on SMTP's port 25): an SMTP
// server on 127.0.0.1 that takes every sender and recipient and keeps each mail it receives as a
// file <time>-<n>.eml in its folder: the mail as its client sent it, below the envelope's sender
// and recipients (X-Envelope-From, X-Envelope-To: Bcc recipients too). Started by the web start
// (stubs/StandIns) and by the tests. (The served package netDumbster reads the attachments of a
// received mail through .NET's private fields of System.Net.Mail, which Mono lacks: it drops such a mail.)
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace SmtpMailServer
{
    public class SmtpMailServer : IDisposable
    {
        readonly TcpListener moListener;
        int mlCount;

        public string sFolder { get; }
        public int lPort => ((IPEndPoint)moListener.LocalEndpoint).Port;

        /// <summary>Listens on 127.0.0.1 at lPort (0: a free port).</summary>
        public SmtpMailServer(string sFolder, int lPort = 0)
        {
            this.sFolder = sFolder;
            Directory.CreateDirectory(sFolder);
            moListener = new TcpListener(IPAddress.Loopback, lPort);
            moListener.Start();
            new Thread(() =>
            {
                try { while (true) { TcpClient oClient = moListener.AcceptTcpClient(); new Thread(() => mServe(oClient)) { IsBackground = true }.Start(); } }
                catch (Exception) { }
            }) { IsBackground = true }.Start();
        }

        // One SMTP session: every command but DATA and QUIT is answered with 250.
        void mServe(TcpClient oClient)
        {
            using (oClient)
            {
                var oIn = new StreamReader(oClient.GetStream(), Encoding.UTF8);
                var oOut = new StreamWriter(oClient.GetStream(), Encoding.ASCII) { AutoFlush = true, NewLine = "\r\n" };
                oOut.WriteLine("220 127.0.0.1 SMTP ready");
                string sFrom = "";
                var colTo = new List<string>();
                for (string sLine; (sLine = oIn.ReadLine()) != null;)
                {
                    string sCmd = sLine.Length < 4 ? sLine.ToUpperInvariant() : sLine.Substring(0, 4).ToUpperInvariant();
                    if (sCmd == "QUIT") { oOut.WriteLine("221 bye"); return; }
                    if (sCmd == "MAIL") sFrom = sLine.Substring(sLine.IndexOf(':') + 1).Trim();
                    if (sCmd == "RCPT") colTo.Add(sLine.Substring(sLine.IndexOf(':') + 1).Trim());
                    if (sCmd != "DATA") { oOut.WriteLine("250 OK"); continue; }
                    oOut.WriteLine("354 end with <CRLF>.<CRLF>");
                    var sb = new StringBuilder("X-Envelope-From: " + sFrom + "\r\nX-Envelope-To: " + string.Join(", ", colTo) + "\r\n");
                    while ((sLine = oIn.ReadLine()) != null && sLine != ".") sb.Append(sLine.StartsWith(".") ? sLine.Substring(1) : sLine).Append("\r\n");
                    File.WriteAllText(Path.Combine(sFolder, DateTime.Now.ToString("yyyyMMdd-HHmmss-fff") + "-" + Interlocked.Increment(ref mlCount) + ".eml"), sb.ToString());
                    colTo.Clear();
                    oOut.WriteLine("250 OK kept");
                }
            }
        }

        public void Dispose() => moListener.Stop();
    }
}
