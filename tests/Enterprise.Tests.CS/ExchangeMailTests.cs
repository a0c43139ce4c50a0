/*
 * The test resets folder 2900031 and its properties, then empties the inbox that the folder reads
 * from. It delivers mails into that inbox with goDeliver and lets either the timer event or
 * MailTools.gbGetMails copy them into tdMailInfos. Because the copy can finish after the call
 * returns, every count goes through mlWaitForMails, which polls the database and the folder's
 * SyncFolderInProgress property. The folder's properties, set once at setup, are what both paths
 * read to reach the mailbox.
 */
using static TestSession;
using System;
using System.Net;
using System.Text;
using dorrador.BusinessTasks.Base.MailTools;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Main;
using Microsoft.Exchange.WebServices.Data;
using Xunit;

// Mail in an Exchange inbox (the EWS stand-in) arrives in the program's mfEWS folder,
// through the timer service's mail sync (091 TimerGetMails, tsSysEvents) and through
// MailTools.gbGetMails, which takes 035's EwsClient from the folder type's row; a mail deleted in
// Exchange leaves the folder on the next sync.
[Collection("Mail")]
public class ExchangeMailTests
{
    /// <summary>
    /// This fixed folder ID keys the folder, its properties and its mail rows, so every delete at
    /// setup can filter on it.
    /// </summary>
    const int FolderID = 2900031;
    const string sURL = "https://127.0.0.1/EWS/Exchange.asmx";

    /// <summary>
    /// This uses the same login that the folder's User property is given at setup, so the test and
    /// the program see one inbox.
    /// </summary>
    static ExchangeService goMailbox() =>
        new ExchangeService(ExchangeVersion.Exchange2013) { Url = new Uri(sURL), Credentials = new NetworkCredential("ews29", "geheim") };

    /// <summary>
    /// Each mail gets a fresh Message-ID from a new GUID, so two deliveries with different subjects
    /// never share an ID. The saved message is returned so the test can delete it in Exchange
    /// later.
    /// </summary>
    static EmailMessage goDeliver(string sSubject)
    {
        string sMime = "From: Partner <partner@example.org>\r\nTo: ews29@example.org\r\nSubject: " + sSubject +
            "\r\nMessage-ID: <" + Guid.NewGuid().ToString("N") + "@example.org>\r\nMIME-Version: 1.0\r\nContent-Type: text/plain; charset=utf-8\r\n\r\nGruss aus Exchange\r\n";
        var oMail = new EmailMessage(goMailbox()) { Subject = sSubject, MimeContent = new MimeContent("utf-8", Encoding.UTF8.GetBytes(sMime)) };
        oMail.Save(WellKnownFolderName.Inbox);
        return oMail;
    }

    /// <summary>
    /// The loop polls up to 100 times at 100 ms, roughly ten seconds, until the count equals lCount
    /// and the folder is no longer syncing. It then waits 300 ms more and counts again, so a late
    /// extra mail raises the result. On timeout it returns the actual count, which the caller's
    /// assertion then reports.
    /// </summary>
    static int mlWaitForMails(ClientInfo oClientInfo, int lCount)
    {
        int lFound = 0;
        for (int i = 0; i < 100; i++)
        {
            lFound = DataMethods.glGetDBCount(oClientInfo, "tdMailInfos", "FolderID=" + FolderID);
            if (lFound == lCount && !FolderFunctions.gbGetMailFolderProperty(oClientInfo, FolderID, "SyncFolderInProgress")) break;
            System.Threading.Thread.Sleep(100);
        }
        System.Threading.Thread.Sleep(300);
        return DataMethods.glGetDBCount(oClientInfo, "tdMailInfos", "FolderID=" + FolderID);
    }

    [Fact]
    public void ExchangeInboxMailArrivesThroughTheTimerAndGetMails()
    {
        var oClientInfo = goSession();
        // Mail contents are deleted through their MailIDs before the info rows. Then come the
        // properties and the folder itself.
        DataMethods2.glDBDelete(oClientInfo, "tdMailContents", "MailID IN (SELECT MailID FROM tdMailInfos WHERE FolderID=" + FolderID + ")");
        DataMethods2.glDBDelete(oClientInfo, "tdMailInfos", "FolderID=" + FolderID);
        DataMethods2.glDBDelete(oClientInfo, "tdMailFolderProperties", "MailFolderID=" + FolderID);
        DataMethods2.glDBDelete(oClientInfo, "tdMailFolders", "MailFolderID=" + FolderID);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailFolders(MailFolderID,MailFolderName,MailFolderType,Owner,ParentFolderID) VALUES (" + FolderID + ",'Exchange 29','mfEWS','ADM',0)");
        // These are the connection settings the folder is given. AutoSynchron -1 is set here and
        // reset to 0 at the end of the test.
        foreach (var a in new[] { new[] { "Server", sURL }, new[] { "User", "ews29" }, new[] { "Password", "geheim" }, new[] { "EwsFolderId", "Inbox" }, new[] { "AutoSynchron", "-1" } })
            FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, FolderID, a[0], a[1]);
        // The inbox is emptied so that mails left from earlier runs do not raise the counts.
        foreach (EmailMessage o in goMailbox().FindItems(WellKnownFolderName.Inbox, null, new ItemView(100)))
            o.Delete(DeleteMode.HardDelete);

        goDeliver("Angebot 29");
        // The test plays the timer service, which stamps its start in the session cache.
        oClientInfo.oSessionCache.gbSetValue("TimerService", "Time", "Start", DateTime.Now.ToString());
        string sMsg = "";
        Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "TimerService", "Timer", "<Params><DBName>enterprise</DBName></Params>", ref sMsg));
        Assert.Equal(1, mlWaitForMails(oClientInfo, 1));
        var oMail = new EMail();
        // At this point the folder holds exactly one mail, so a lookup by FolderID alone finds its
        // ID.
        Assert.True(oMail.gbLoadInfo(oClientInfo, DataMethods.glGetDBValue(oClientInfo, "MailID", "tdMailInfos", "FolderID=" + FolderID)));
        Assert.Equal("Angebot 29", oMail.sSubject);
        Assert.Equal("partner@example.org", oMail.sFrom);

        // gbGetMails takes the folder type's provider, the EWS client, which fetches the new mail
        // once and drops the one deleted in Exchange.
        EmailMessage oSecond = goDeliver("Auftrag 29");
        Assert.True(MailTools.gbGetMails(oClientInfo, FolderID, false), oClientInfo.oErrors.sErrText());
        Assert.Equal(2, mlWaitForMails(oClientInfo, 2));
        // A second call with nothing new keeps the count at 2, so a mail is not fetched twice.
        Assert.True(MailTools.gbGetMails(oClientInfo, FolderID, false));
        Assert.Equal(2, mlWaitForMails(oClientInfo, 2));
        oSecond.Delete(DeleteMode.HardDelete);
        Assert.True(MailTools.gbGetMails(oClientInfo, FolderID, false));
        // After the hard delete in Exchange, the next call removes that mail here, leaving only
        // the first one.
        Assert.Equal(1, mlWaitForMails(oClientInfo, 1));
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, FolderID, "AutoSynchron", "0");
    }
}
