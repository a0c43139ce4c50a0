/*
 * Builds a mail with a sender, two recipients, one CC, a plain-text body, high priority and one
 * stored document as attachment, then saves it. It then reads that mail's row from the mail view
 * and checks each computed column against what was saved.
 */
using static TestSession;
using System.Text;
using dorrador.Sys.Data;
using dorrador.Sys.Document;
using dorrador.Sys.Email;
using Xunit;

// 017 EMailDataview: the mail view (its DataViewData rows) fills each mail's computed columns from
// the loaded mail: addresses with and without their names, a plain-text body shown as HTML, the
// priority mark and the attachments.
public class DataViewEMailTests
{
    [Fact]
    public void MailViewShowsAddressesBodyPriorityAndAttachments()
    {
        var oClientInfo = goSession();
        int lDocType = 0;
        // The document is stored before the mail so that bSetDocumentInfo can attach it by id.
        int lDocID = DocDocumentsT.glAddDocument(oClientInfo, "mail/plan31.txt", "Plan 31", "text/plain", ref lDocType, 0, 0,
            lPrivateDocID: DocStorage.glStoreBinary(oClientInfo, Encoding.UTF8.GetBytes("Plan"), "plan31"));
        var oMail = new EMail { sSubject = "Betreff 31", oFrom = new EMailAddress("vertrieb@firma31.example", "Vertrieb 31"), lPriority = wfEnumImportance.wfImportanceHigh };
        oMail.colTo.Add(new EMailAddress("anna@kunde31.example", "Anna Berg"));
        oMail.colTo.Add(new EMailAddress("tom@kunde31.example", "Tom Tal"));
        oMail.colCC.Add(new EMailAddress("chef@firma31.example", "Chef"));
        oMail.colMailBody.Add(new EMailContent { sContentType = "text/plain", sContentBody = "Hallo <Anna>\nGruß" });
        var oAttachment = new EMailContent();
        Assert.True(oAttachment.bSetDocumentInfo(oClientInfo, lDocID));
        oMail.colAttachments.Add(oAttachment);
        // Saving must come before the view read, because the clause below selects the row by the
        // saved mail's lMailID.
        Assert.True(oMail.gbSaveInfo(oClientInfo));

        var oDataView = new dorrador.Sys.DataViews.DataView();
        Assert.True(oDataView.bInit(oClientInfo, 1704));
        // The fields are one semicolon-separated list of entity.field names, and each comes back
        // as a column with an underscore instead of the dot.
        Assert.True(oDataView.bAddDataFields(oClientInfo, "EMail.Subject;EMail.EMailFromAlias;EMail.EMailTo;EMail.EMailToAlias;EMail.EMailCCAliasMail;EMail.MailBody;EMail.PriorityShort;EMail.HasDocumentsFlag;EMail.Documents;EMail.DocumentsLink"));
        oDataView.bAddAdditionalClauseField(oClientInfo, "EMail.MailID", oMail.lMailID.ToString());
        Assert.True(oDataView.bReadData(oClientInfo));
        var rs = oDataView.rsData;
        Assert.Equal(1, rs.RecordCount);
        Assert.Equal("Betreff 31", rs["EMail_Subject"].sValue);
        Assert.Equal("Vertrieb 31", rs["EMail_EMailFromAlias"].sValue);
        // Recipients are joined by a semicolon with no space, in the order added, and the alias
        // column holds their display names the same way. The CC alias-mail form puts the name
        // before the address in angle brackets.
        Assert.Equal("anna@kunde31.example;tom@kunde31.example", rs["EMail_EMailTo"].sValue);
        Assert.Equal("Anna Berg;Tom Tal", rs["EMail_EMailToAlias"].sValue);
        Assert.Equal("Chef <chef@firma31.example>", rs["EMail_EMailCCAliasMail"].sValue);
        // The plain-text body is HTML-escaped, its line break becomes <BR> and the whole is
        // wrapped in a DIV, so the angle brackets of the text stay text.
        Assert.Equal("<DIV>Hallo &lt;Anna&gt;<BR>Gruß</DIV>", rs["EMail_MailBody"].sValue);
        // High importance shows as a bold exclamation mark, and one attachment sets the documents
        // flag to @.
        Assert.Contains("<B>!</B>", rs["EMail_PriorityShort"].sValue);
        Assert.Equal("@", rs["EMail_HasDocumentsFlag"].sValue);
        Assert.Equal("plan31.txt", rs["EMail_Documents"].sValue); // by its file, as the mail went out
        Assert.Contains("DocumentID=" + lDocID, rs["EMail_DocumentsLink"].sValue);
    }
}
