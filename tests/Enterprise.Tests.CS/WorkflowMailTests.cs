/*
 * Points outgoing folder 7901 at a loopback TCP listener, adds a mail-action rule for event 7901
 * and raises that event for record 7901 of SalesOrders. It then checks the one SMTP conversation
 * captured by msReceiveOne and the rule's processing row. The "Mail" collection keeps it from
 * running alongside the other mail tests.
 */
using static TestSession;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Tools;
using dorrador.Sys.Workflow;
using Xunit;

// 079 dorrador.FrontendApp.AspWorkflow: the mail action of a workflow rule (160), sent by the
// handler of SysWorkflow/ExecuteActionMail (db/schema.sql) through 091's MailTools by SMTP.
[Collection("Mail")]
public class WorkflowMailTests : System.IDisposable
{
    // The outgoing folder, sending to a listener since closed, is not left for other senders.
    public void Dispose() => gRemoveMailFolders(goSession(), "MailFolderID=7901");

    [Fact]
    public void RuleSendsItsMailToTheOrderCustomer()
    {
        // The employee's session: the sender is the user's mail address (tsUsers.UserEmail).
        ClientInfo oClientInfo = goSession("wf00000000-0000-0000-0000-000000000009");
        // Removes the rule and its processings, then the folder's mail contents, infos, properties
        // and the folder itself, children before the rows their subqueries read.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWorkflowRules WHERE RuleID=7901");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWorkflowRuleProcessings WHERE RuleID=7901");
        DataMethods2.glDBDelete(oClientInfo, "tdMailContents", "MailID IN (SELECT MailID FROM tdMailInfos WHERE FolderID=7901)");
        DataMethods2.glDBDelete(oClientInfo, "tdMailInfos", "FolderID=7901");
        DataMethods2.glDBDelete(oClientInfo, "tdMailFolderProperties", "MailFolderID=7901");
        DataMethods2.glDBDelete(oClientInfo, "tdMailFolders", "MailFolderID=7901");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailFolders(MailFolderID,MailFolderName,MailFolderType,Owner) VALUES (7901,'F7901','mfOutgoing','EMP')");
        // Port 0 lets the system choose a free port, which is read back after Start for the
        // folder's SMTPPort.
        var oListener = new TcpListener(IPAddress.Loopback, 0);
        oListener.Start();
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 7901, "EMail", "employee@example.org");
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 7901, "SMTPServer", "127.0.0.1");
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 7901, "SMTPPort", ((IPEndPoint)oListener.LocalEndpoint).Port.ToString());
        // The subject holds the $OrderNumber$ placeholder; the assertions below expect it filled
        // with the order number of record 7901.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWorkflowRules (RuleID, EventID, DivisionNr, ActionType, ActionParams) VALUES (7901, 7901, 0, 2, " +
            "'<Params><MailToRecipient>Customer</MailToRecipient><MailSubject>Auftrag $OrderNumber$</MailSubject><MailText>Ihr Auftrag</MailText></Params>')");
        // Receives on a pool thread, so the SMTP exchange can run while this thread raises the
        // event.
        Task<string> tData = Task.Run(() => msReceiveOne(oListener));

        // The event object names the entity and record the rule acts on; the recipient "Customer"
        // is resolved from that record.
        var oDyn = new DynamicObject();
        oDyn.set_Prop("EntityName", "SalesOrders");
        oDyn.set_Prop("RecordID", 7901);
        Assert.True(WorkflowEvents.gbRaiseWorkflowEvent(oClientInfo, 7901, oDyn));

        // Waits up to 20 seconds for the message before the listener is stopped.
        Assert.True(tData.Wait(20000));
        oListener.Stop();
        Assert.Contains("kunde7901@example.org", tData.Result);
        Assert.Contains("Auftrag AB-7901", tData.Result);
        // Exactly one processing row is expected for this rule and record.
        Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdWorkflowRuleProcessings", "RuleID=7901 AND RecordID=7901"));
    }
}
