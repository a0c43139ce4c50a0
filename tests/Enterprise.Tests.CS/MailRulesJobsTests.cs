/*
 * Sets up two mail folders and two save-time rules, saves four incoming mails, and checks the SMTP
 * traffic and database rows that those saves cause. mFolder and mRule first delete any rows with
 * their fixed IDs, so a test can run again after a failed run, and Dispose removes both folders at
 * the end. A background task collects each SMTP session from a loopback listener into a queue. The
 * test polls that queue until two mails have arrived or about 10 s have passed.
 */
using static TestSession;
using System.Collections.Concurrent;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Main;
using Xunit;

// 091's mail rules that answer and forward a saved mail (RuleCheckCondition on the
// Mail/SaveInfo row, the actions of tsMailRuleActions), sent by SMTP to a listener on 127.0.0.1.
// Folders and rules from 2900001 up, owner MT29.
[Collection("Mail")]
public class MailRulesJobsTests : System.IDisposable
{
    // The outgoing folder, sending to a listener since closed, is not left for other senders.
    public void Dispose() => gRemoveMailFolders(goSession(), "MailFolderID IN (2900001, 2900002)");

    static void Exec(ClientInfo oClientInfo, string sSql) => DataMethods2.glDBExecute(oClientInfo, sSql);

    /// <summary>
    /// Rebuilds a folder from scratch. Its contents go first (found through the infos they belong
    /// to), then the infos, the properties and the folder row, which is then inserted again with
    /// owner MT29 and the name F plus the ID.
    /// </summary>
    static void mFolder(ClientInfo oClientInfo, int lFolderID, string sType)
    {
        Exec(oClientInfo, "DELETE FROM tdMailContents WHERE MailID IN (SELECT MailID FROM tdMailInfos WHERE FolderID=" + lFolderID + ")");
        Exec(oClientInfo, "DELETE FROM tdMailInfos WHERE FolderID=" + lFolderID);
        Exec(oClientInfo, "DELETE FROM tdMailFolderProperties WHERE MailFolderID=" + lFolderID);
        Exec(oClientInfo, "DELETE FROM tdMailFolders WHERE MailFolderID=" + lFolderID);
        Exec(oClientInfo, "INSERT INTO tdMailFolders(MailFolderID,MailFolderName,MailFolderType,Owner) VALUES (" + lFolderID + ",'F" + lFolderID + "','" + sType + "','MT29')");
    }

    /// <summary>
    /// Replaces every row of one rule, including its auto-answer log, so SendFrequency counts from
    /// zero. Each rule is bound to folder 2900001 with OnSave and AllConditions both -1, one
    /// condition whose ConditionName equals its MailConditionName, and one action.
    /// </summary>
    static void mRule(ClientInfo oClientInfo, int lRuleID, string sCondition, string sConditionProp, string sAction, params string[] asActionProps)
    {
        foreach (string sTable in new[] { "tdMailRules", "tdMailRuleConditions", "tdMailRuleConditionProperties", "tdMailRuleActions", "tdMailRuleActionProperties", "tdMailRuleAutoAnswerLog" })
            Exec(oClientInfo, "DELETE FROM " + sTable + " WHERE MailRuleID=" + lRuleID);
        Exec(oClientInfo, "INSERT INTO tdMailRules(MailRuleID,FolderID,OnSave,AllConditions) VALUES (" + lRuleID + ",2900001,-1,-1)");
        Exec(oClientInfo, "INSERT INTO tdMailRuleConditions(MailRuleID,MailConditionName) VALUES (" + lRuleID + ",'" + sCondition + "')");
        Exec(oClientInfo, "INSERT INTO tdMailRuleConditionProperties(MailRuleID,MailConditionName,ConditionName,ConditionProp) VALUES (" + lRuleID + ",'" + sCondition + "','" + sCondition + "','" + sConditionProp + "')");
        Exec(oClientInfo, "INSERT INTO tdMailRuleActions(MailRuleID,MailActionName) VALUES (" + lRuleID + ",'" + sAction + "')");
        // asActionProps are name/value pairs: TargetEMail, chef29's address, SaveFolderID, 2900002
        // gives two rows. An odd count makes asActionProps[i + 1] run past the end.
        for (int i = 0; i < asActionProps.Length; i += 2)
            Exec(oClientInfo, "INSERT INTO tdMailRuleActionProperties(MailRuleID,MailActionName,ActionName,ActionProp) VALUES (" + lRuleID + ",'" + sAction + "','" + asActionProps[i] + "','" + asActionProps[i + 1] + "')");
    }

    static EMail goSaveMail(ClientInfo oClientInfo, string sFrom, string sSubject, bool bAutoSubmitted = false)
    {
        // Each mail is saved into folder 2900001 and addressed to the folder's own address; the
        // assertion on gbSaveInfo makes a failed save stop the test before the sent mails are
        // counted.
        var oMail = new EMail { lFolderID = 2900001, sOwner = "MT29", sSubject = sSubject, oFrom = new EMailAddress(sFrom), bIsAutoSubmitted = bAutoSubmitted };
        oMail.colTo.Add(new EMailAddress("office29@127.0.0.1"));
        oMail.colMailBody.Add(new EMailContent { sContentBody = "Bitte liefern Sie 5 Stück." });
        Assert.True(oMail.gbSaveInfo(oClientInfo));
        return oMail;
    }

    [Fact]
    public void FolderRulesAnswerOnceAndForwardSavedMails()
    {
        var oClientInfo = goSession();
        mFolder(oClientInfo, 2900001, "mfIncome");
        mFolder(oClientInfo, 2900002, "mfOutgoing");
        var oListener = new TcpListener(IPAddress.Loopback, 0);
        oListener.Start();
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 2900001, "EMail", "office29@127.0.0.1");
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 2900002, "EMail", "office29@127.0.0.1");
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 2900002, "SMTPServer", "127.0.0.1");
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 2900002, "SMTPPort", ((IPEndPoint)oListener.LocalEndpoint).Port.ToString());
        var colSent = new ConcurrentQueue<string>();
        // Receives one SMTP session after another until Stop makes msReceiveOne throw, which the
        // empty catch ends. The queue is concurrent because this task writes to it while the test
        // thread counts it.
        Task.Run(() => { try { while (true) colSent.Enqueue(msReceiveOne(oListener)); } catch { } });
        // Rule 2900001 matches both listed senders and auto-replies with SendFrequency 1.
        mRule(oClientInfo, 2900001, "AddressFrom", "<VALUES><AddressFrom><Address>kunde29@x.test</Address><Address>robot29@x.test</Address></AddressFrom></VALUES>", "AutoReply", "SendFrequency", "1");
        // Rule 2900002 also sits on folder 2900001. For a subject matching Auftrag, it forwards
        // the mail to chef29 with SaveFolderID 2900002.
        mRule(oClientInfo, 2900002, "Subject", "Auftrag", "Forward", "TargetEMail", "chef29@127.0.0.1", "SaveFolderID", "2900002");

        // kunde29 writes twice, so the second mail checks that no second reply goes out.
        goSaveMail(oClientInfo, "kunde29@x.test", "Frage");
        goSaveMail(oClientInfo, "kunde29@x.test", "Noch eine Frage");
        // A mail that is itself an automatic answer gets none.
        goSaveMail(oClientInfo, "robot29@x.test", "Abwesend", true);
        // Only this mail's subject holds Auftrag, so it alone should be forwarded.
        goSaveMail(oClientInfo, "lieferant29@x.test", "Auftrag 29");
        // Waits up to 100 × 100 ms for the two expected sessions; stopping the listener also ends
        // the receiving task.
        for (int i = 0; i < 100 && colSent.Count < 2; i++) System.Threading.Thread.Sleep(100);
        oListener.Stop();

        // The customer is answered once (SendOnce), from the folder's address; the order is forwarded.
        string[] asSent = colSent.ToArray();
        // The queue keeps arrival order, so index 0 must be the reply and index 1 the forward.
        Assert.Equal(2, asSent.Length);
        Assert.Contains("MAIL FROM:<office29@127.0.0.1>", asSent[0]);
        Assert.Contains("RCPT TO:<kunde29@x.test>", asSent[0]);
        Assert.Contains("Subject: Abwesenheitsnotiz", asSent[0]);
        Assert.Contains("RCPT TO:<chef29@127.0.0.1>", asSent[1]);
        Assert.Contains("Subject: WG:Auftrag 29", asSent[1]);
        // The auto-answer log holds kunde29's address for rule 2900001, and no row for robot29.
        Assert.Equal("kunde29@x.test", DataMethods.gsGetDBValue(oClientInfo, "EMail", "tdMailRuleAutoAnswerLog", "MailRuleID=2900001"));
        // The IDs are split on ';', so two parts mean two IDs; an empty result would still split
        // into one part.
        Assert.Equal(2, FolderFunctions.gsGetFolderMailIDs(oClientInfo, 2900002).Split(';').Length);
    }
}
