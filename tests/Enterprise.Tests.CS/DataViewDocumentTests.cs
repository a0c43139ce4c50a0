/*
 * Stores one document, reads the documents view restricted to its id, and checks that the
 * DocumentContent column links to the document by id and shows its description.
 */
using static TestSession;
using System.Text;
using dorrador.Sys.Data;
using dorrador.Sys.Document;
using Xunit;

// 017 Document: the documents view (its DataViewData rows) turns each document into its link.
public class DataViewDocumentTests
{
    [Fact]
    public void DocumentsViewShowsEachDocumentAsItsLink()
    {
        var oClientInfo = goSession();
        int lDocType = 0;
        // The binary is stored first and its id is passed as lPrivateDocID, while lDocType goes in
        // by ref as 0.
        int lDocID = DocDocumentsT.glAddDocument(oClientInfo, "letters/offer31.txt", "Angebot 31", "text/plain", ref lDocType, 0, 0,
            lPrivateDocID: DocStorage.glStoreBinary(oClientInfo, Encoding.UTF8.GetBytes("Angebot"), "offer31"));

        var oDataView = new dorrador.Sys.DataViews.DataView();
        Assert.True(oDataView.bInit(oClientInfo, 1702));
        Assert.True(oDataView.bAddDataFields(oClientInfo, "Documents.DocumentContent"));
        // The clause limits the read to the new document, so exactly one row returns. The column
        // name uses an underscore in place of the dot.
        oDataView.bAddAdditionalClauseField(oClientInfo, "Documents.DocumentID", lDocID.ToString());
        Assert.True(oDataView.bReadData(oClientInfo));
        var rs = oDataView.rsData;
        Assert.Equal(1, rs.RecordCount);
        string sContent = rs["Documents_DocumentContent"].sValue;
        Assert.Contains("DocumentID=" + lDocID, sContent);
        Assert.Contains("Angebot 31", sContent);
    }
}
