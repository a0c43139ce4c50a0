/*
 * Runs a folder's mail fetch against a scripted POP3 session on the loopback interface and checks
 * what reaches the database. The constructor points the OAuth2TokenURL option at moTokens' URL.
 * Dispose puts the old value back. mCleanUp runs at both ends, so each test starts and ends with
 * no rows of the folder. mFetch writes the folder properties, runs mServe on a task and calls
 * MailTools.gbGetMails on the test thread, then returns the commands that mServe recorded once the
 * session has ended.
 */
using static TestSession;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using dorrador.BusinessTasks.Base.MailTools;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Tools;
using IdentityPlatform;
using Xunit;

// An OAuth2 folder (AuthMethod 9) of 111's POP3 provider asks the identity platform's token
// endpoint (the option OAuth2TokenURL, here the stand-in stubs/IdentityPlatform) for its user's token
// (158 EmailClient.gsGetTokenForApplication) and logs in with it (AUTH XOAUTH2) to a POP3 server on
// 127.0.0.1 that takes only the token the stand-in issued to that user; a wrong password gets no token
// and is reported as a failed login is. Folder 58301.
[Collection("Mail")]
public class MailOAuthTests : IDisposable
{
    /// <summary>
    /// Every row these tests create and delete hangs on this one folder ID.
    /// </summary>
    const int FolderID = 58301;
    /// <summary>
    /// ClientApp is stored as the folder's Client property. User is stored as its User property and
    /// is also part of the XOAUTH2 answer that mServe expects.
    /// </summary>
    const string ClientApp = "5d0a58c1-7e42-4f0b-9c3a-2b6e1f8d4a58", User = "pop58@example.onmicrosoft.com";
    /// <summary>
    /// Each test instance owns its own endpoint; its URL goes into the option, and Dispose disposes
    /// it last.
    /// </summary>
    readonly TokenEndpoint moTokens = new TokenEndpoint();
    /// <summary>
    /// Holds the option's value from before the test; it starts empty and is filled through ref in
    /// the constructor, which readonly allows there.
    /// </summary>
    readonly string msOldURL = "";

    public MailOAuthTests()
    {
        // The option is read before the next line overwrites it, so Dispose can restore it. xUnit
        // builds a new instance for each test and disposes it afterwards, and the Mail collection
        // keeps these tests from running at the same time as the other mail tests.
        RegistryFunctions.gbGetRegistryValueString("Options", "OAuth2TokenURL", ref msOldURL, true);
        RegistryFunctions.gbSetRegistryValueString("Options", "OAuth2TokenURL", moTokens.sURL, true);
        // Removes rows left by a run that never reached Dispose, before the folder row with its
        // fixed ID is inserted again.
        mCleanUp();
        DataMethods2.glDBExecute(goSession(), "INSERT INTO tdMailFolders(MailFolderID,MailFolderName,MailFolderType,Owner,ParentFolderID) VALUES (" + FolderID + ",'Office 365','mfPOP3','ADM',0)");
    }

    public void Dispose()
    {
        RegistryFunctions.gbSetRegistryValueString("Options", "OAuth2TokenURL", msOldURL, true);
        mCleanUp();
        moTokens.Dispose();
    }

    static void mCleanUp()
    {
        // Child rows go first: mail contents are found through tdMailInfos, so they must be
        // deleted while those rows still exist, and the folder row goes last.
        foreach (string s in new[] { "DELETE FROM tdMailContents WHERE MailID IN (SELECT MailID FROM tdMailInfos WHERE FolderID=" + FolderID + ")",
            "DELETE FROM tdMailInfos WHERE FolderID=" + FolderID, "DELETE FROM tsTasks WHERE TaskCommand='MailFolders;" + FolderID + "'",
            "DELETE FROM tdMailFolderErrorLog WHERE FolderID=" + FolderID, "DELETE FROM tdMailFolderProperties WHERE MailFolderID=" + FolderID,
            "DELETE FROM tdMailFolders WHERE MailFolderID=" + FolderID })
            DataMethods2.glDBExecute(goSession(), s);
    }

    // One POP3 session over two mails; AUTH XOAUTH2 takes only User's answer with the token the stand-in issued to User.
    void mServe(TcpListener oListener, List<string> colCommands)
    {
        string[] asMessages = { "From: a@x.test\r\nSubject: Mail 58 one\r\nMessage-ID: <o1@x.test>\r\n\r\nOne\r\n", "From: b@x.test\r\nSubject: Mail 58 two\r\nMessage-ID: <o2@x.test>\r\n\r\nTwo\r\n" };
        // This is the only login the server accepts: base64 of user=User, a 0x01 byte, auth=Bearer
        // with what moTokens.gsToken returns for User, and two closing 0x01 bytes. It is compared
        // as a whole string, so any other user or token fails.
        string sAnswer = Convert.ToBase64String(Encoding.ASCII.GetBytes("user=" + User + "\u0001auth=Bearer " + moTokens.gsToken(User) + "\u0001\u0001"));
        using (TcpClient oClient = oListener.AcceptTcpClient())
        {
            // A client that stays silent for 10 s makes ReadLine throw an IOException, which the
            // catch below swallows; this ends the session, so the Wait in mFetch can return.
            oClient.ReceiveTimeout = 10000;
            var oIn = new StreamReader(oClient.GetStream(), Encoding.ASCII);
            var oOut = new StreamWriter(oClient.GetStream(), Encoding.ASCII) { AutoFlush = true, NewLine = "\r\n" };
            oOut.WriteLine("+OK POP3 ready");
            bool bAuth = false, bIn = false;
            try
            {
                for (string sLine; (sLine = oIn.ReadLine()) != null;)
                {
                    colCommands.Add(sLine);
                    string[] asPart = sLine.Split(' ');
                    // n is the numeric argument, for example 2 for RETR 2; it stays 0 when there
                    // is no second word or it is not a number.
                    int n = asPart.Length > 1 && int.TryParse(asPart[1], out n) ? n : 0;
                    // Once AUTH was accepted, the next line is taken as the client's answer. bAuth
                    // is never reset, so after a wrong answer each further line is compared with
                    // sAnswer again until one matches.
                    if (bAuth && !bIn) { bIn = sLine == sAnswer; oOut.WriteLine(bIn ? "+OK signed in" : "-ERR AUTH failed"); continue; }
                    // Before sign-in, only the exact line AUTH XOAUTH2 and QUIT reach their cases,
                    // and every other line falls to the empty case. After sign-in, the upper-cased
                    // first word picks the case.
                    switch (sLine == "AUTH XOAUTH2" || bIn || asPart[0] == "QUIT" ? asPart[0].ToUpperInvariant() : "")
                    {
                        case "AUTH": bAuth = true; oOut.WriteLine("+ "); break;
                        // Reports two messages and their total size; with ASCII text the string
                        // lengths equal the octet counts.
                        case "STAT": oOut.WriteLine("+OK 2 " + string.Concat(asMessages).Length); break;
                        case "LIST": oOut.WriteLine("+OK " + n + " " + asMessages[n - 1].Length); break;
                        case "UIDL": oOut.WriteLine("+OK " + n + " uid58" + n); break;
                        // Returns only the header: cutting at the blank line plus 2 keeps the CRLF
                        // that ends the last header line, and the lone dot line closes the
                        // multi-line answer.
                        case "TOP": oOut.Write("+OK\r\n" + asMessages[n - 1].Substring(0, asMessages[n - 1].IndexOf("\r\n\r\n") + 2) + ".\r\n"); break;
                        case "RETR": oOut.Write("+OK\r\n" + asMessages[n - 1] + ".\r\n"); break;
                        case "QUIT": oOut.WriteLine("+OK bye"); return;
                        case "": oOut.WriteLine("-ERR not signed in"); break;
                        // Any other command after sign-in, such as DELE or NOOP, is simply
                        // acknowledged.
                        default: oOut.WriteLine("+OK"); break;
                    }
                }
            }
            catch (IOException) { }
        }
    }

    // Fetches the folder with the password given from the POP3 server above; the commands it got.
    List<string> mFetch(string sPassword)
    {
        var oClientInfo = goSession();
        // Port 0 lets the system pick a free port, which is read back below as the folder's Port.
        // The listener starts before the fetch, so the client's connection is queued even before
        // AcceptTcpClient runs.
        var oListener = new TcpListener(IPAddress.Loopback, 0);
        oListener.Start();
        foreach (var a in new[] { new[] { "Server", "127.0.0.1" }, new[] { "Port", ((IPEndPoint)oListener.LocalEndpoint).Port.ToString() }, new[] { "User", User },
            new[] { "Password", sPassword }, new[] { "Client", ClientApp }, new[] { "AuthMethod", "9" }, new[] { "LogInfo", "-1" } })
            FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, FolderID, a[0], a[1]);
        var colCommands = new List<string>();
        // The server task fills colCommands; the test reads it only after Wait has returned.
        Task tServer = Task.Run(() => mServe(oListener, colCommands));
        MailTools.gbGetMails(oClientInfo, FolderID, false);
        // Fails the test if the session is still open after 20 s; mServe returns on QUIT, at the
        // end of the stream, or after a read timeout.
        Assert.True(tServer.Wait(20000));
        oListener.Stop();
        // Polls up to 100 × 100 ms, about 10 s, for SyncFolderInProgress to clear, so that the
        // assertions and the following cleanup see the finished state.
        for (int i = 0; i < 100 && FolderFunctions.gbGetMailFolderProperty(oClientInfo, FolderID, "SyncFolderInProgress"); i++) Thread.Sleep(100);
        return colCommands;
    }

    [Fact]
    public void OAuth2FolderLogsInWithTheIdentityPlatformsTokenAndFetchesItsMails()
    {
        // With this password the test expects the XOAUTH2 login, both messages fetched and stored,
        // and no failure counted.
        List<string> colCommands = mFetch("Kennwort58");
        var oClientInfo = goSession();
        Assert.Contains("AUTH XOAUTH2", colCommands);
        Assert.Contains("RETR 2", colCommands);
        Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdMailInfos", "FolderID=" + FolderID + " AND Subject LIKE 'Mail 58 %'"));
        Assert.Equal(0, FolderFunctions.glGetMailFolderProperty(oClientInfo, FolderID, "FailureCount"));
    }

    [Fact]
    public void WrongPasswordGetsNoTokenAndIsReportedAsAFailedLogin()
    {
        // A refused token request must stop the client before AUTH XOAUTH2, store no mail, count
        // one failure and log exactly the message below.
        List<string> colCommands = mFetch("falsch");
        var oClientInfo = goSession();
        Assert.DoesNotContain("AUTH XOAUTH2", colCommands);
        Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdMailInfos", "FolderID=" + FolderID));
        Assert.Equal(1, FolderFunctions.glGetMailFolderProperty(oClientInfo, FolderID, "FailureCount"));
        Assert.Equal("gbLogin: Die Verbindung zum Mailserver konnte nicht hergestellt werden (FolderID:" + FolderID + ").",
            DataMethods.gsGetDBValue(oClientInfo, "ErrMessage", "tdMailFolderErrorLog", "FolderID=" + FolderID));
    }
}
