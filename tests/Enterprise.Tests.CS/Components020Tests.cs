/*
 * Saves records through the edit page of the running web app with BaseEditPage.gsSave, then reads
 * the stored rows back through the database helpers. A successful save answers "OK;" followed by
 * an ID, and a failed save answers with a text that names the missing field. Both tests delete
 * their rows by a name prefix before and after, so reruns do not collide.
 */
using static TestSession;
using dorrador.Sys.Data;
using Xunit;

// 020 BusinessTasks.Base.Updates.Components: the bill-of-materials dialog and the component import
// templates' dialog, saved through BaseEditMain.aspx with the table definitions of web/ie50; the
// bill head is stored through 103 Component.
public class Components020Tests : IClassFixture<AspSystemTests.WebApp>
{
    readonly AspSystemTests.WebApp moApp;

    public Components020Tests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    // The dialog's values come as its DlgParams; the answer is the product of the new bill.
    [Fact]
    public void DialogSaveInsertsNewBillsAndReportsTheirProduct()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdComponents", "DescriptionText LIKE 'C020-%'");
        // Bill wraps the dialog values in Values/DlgParams. Passing "" as sProduct leaves out the
        // txtProductID element entirely, which the third save uses.
        string Bill(string sProduct, string sDesc) => "<Values><DlgParams>" + sProduct + "<txtDescriptionText>" + sDesc + "</txtDescriptionText><cboStatus>1</cboStatus></DlgParams></Values>";

        // The answer carries the product ID 9211 rather than a component ID. BaseUnit is not sent,
        // yet "Stk" is expected on the stored bill.
        Assert.Equal("OK;9211", BaseEditPage.gsSave(moApp, "Components", 0, "", "<Values/>", Bill("<txtProductID>9211</txtProductID>", "C020-Neu")));
        Assert.Equal("OK;9212", BaseEditPage.gsSave(moApp, "Components", 0, "", "<Values/>", Bill("<txtProductID>9212</txtProductID>", "C020-Zwei")));
        Assert.Equal("Stk", DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdComponents", "ProductID=9211 AND DescriptionText='C020-Neu'"));
        Assert.Equal(1, DataMethods.glGetDBValue(oClientInfo, "Status", "tdComponents", "ProductID=9212 AND DescriptionText='C020-Zwei'"));

        // Without txtProductID the save is expected to report Missing;ProductID and to store no
        // row.
        Assert.Contains("Missing;ProductID", BaseEditPage.gsSave(moApp, "Components", 0, "", "<Values/>", Bill("", "C020-Ohne")));
        Assert.False(DataMethods.gbDBExists(oClientInfo, "ComponentID", "tdComponents", "DescriptionText='C020-Ohne'"));
        DataMethods2.glDBDelete(oClientInfo, "tdComponents", "DescriptionText LIKE 'C020-%'");
    }

    // A template saved as the copy of another takes its fields and field mappings.
    [Fact]
    public void ImportTemplateSaveCopiesTheFieldsAndMappingsOfItsSource()
    {
        var oClientInfo = goSession();
        // The child rows are removed first, because their subselect finds the templates by name
        // only while the template rows still exist.
        DataMethods2.glDBDelete(oClientInfo, "tdImportTemplateFields", "TemplateID IN (SELECT TemplateID FROM tdImportTemplates WHERE TemplateName LIKE 'BU2-%')");
        DataMethods2.glDBDelete(oClientInfo, "tdImportComponentFieldTransformation", "TemplateID IN (SELECT TemplateID FROM tdImportTemplates WHERE TemplateName LIKE 'BU2-%')");
        DataMethods2.glDBDelete(oClientInfo, "tdImportTemplates", "TemplateName LIKE 'BU2-%'");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdImportTemplates(TemplateID,TemplateName) VALUES (9901,'BU2-Quelle')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdImportTemplateFields(TemplatePosID,TemplateID,FieldName,OrderIndex) VALUES (9901,9901,'BU2-Nr',1),(9902,9901,'BU2-Name',2)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdImportComponentFieldTransformation(TemplateID,Field,Source,Destination) VALUES (9901,'BU2-Einheit','St','Stk')");

        // The last argument 9901 names the source template of the copy. gsID takes the new
        // TemplateID out of the "OK;" answer for the lookups below.
        string sNewID = BaseEditPage.gsID(BaseEditPage.gsSave(moApp, "ComponentImportTemplates", 0, "", "<Values/>", "<Values><TemplateName>BU2-Kopie</TemplateName><Seperator>;</Seperator></Values>", "9901"));
        Assert.Equal("BU2-Kopie", DataMethods.gsGetDBValue(oClientInfo, "TemplateName", "tdImportTemplates", "TemplateID=" + sNewID));
        Assert.Equal(";", DataMethods.gsGetDBValue(oClientInfo, "Seperator", "tdImportTemplates", "TemplateID=" + sNewID));
        // CreationUser is not sent, but the stored copy is expected to hold ADM.
        Assert.Equal("ADM", DataMethods.gsGetDBValue(oClientInfo, "CreationUser", "tdImportTemplates", "TemplateID=" + sNewID));
        // The copy is expected to have both field rows of the source, 2 in all, and its field
        // mapping with Destination Stk.
        Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdImportTemplateFields", "TemplateID=" + sNewID, "TemplatePosID"));
        Assert.Equal("Stk", DataMethods.gsGetDBValue(oClientInfo, "Destination", "tdImportComponentFieldTransformation", "TemplateID=" + sNewID));
        // A save without a source ID also succeeds, storing a template with no copied rows.
        Assert.StartsWith("OK;", BaseEditPage.gsSave(moApp, "ComponentImportTemplates", 0, "", "<Values/>", "<Values><TemplateName>BU2-Zwei</TemplateName></Values>"));

        // An empty TemplateName makes the save fail with the table name and Missing;TemplateName
        // in the exact answer text.
        Assert.Equal("ERROR;Fehler beim Speichern (tdImportTemplates): Missing;TemplateName",
            BaseEditPage.gsSave(moApp, "ComponentImportTemplates", 0, "", "<Values/>", "<Values><TemplateName></TemplateName></Values>"));
        // The same child-first order as at the start, so the subselect still finds the templates.
        DataMethods2.glDBDelete(oClientInfo, "tdImportTemplateFields", "TemplateID IN (SELECT TemplateID FROM tdImportTemplates WHERE TemplateName LIKE 'BU2-%')");
        DataMethods2.glDBDelete(oClientInfo, "tdImportComponentFieldTransformation", "TemplateID IN (SELECT TemplateID FROM tdImportTemplates WHERE TemplateName LIKE 'BU2-%')");
        DataMethods2.glDBDelete(oClientInfo, "tdImportTemplates", "TemplateName LIKE 'BU2-%'");
    }
}
