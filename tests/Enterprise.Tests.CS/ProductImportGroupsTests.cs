/*
 * Runs a product import end to end against the test database. moImport writes the given CSV text
 * into a temp directory, points the client's ImportFilePath at it, stores a template named CSV30
 * that maps columns 0, 1 and 2 to product number, name and product group, then loads and runs that
 * template. The test clears leftover IMP-30 products and the test group, calls mImportGroups, and
 * deletes the products again in a finally block. mImportGroups runs two imports in a row, one with
 * a group on every line and one with an empty group, and checks the products, the group and the
 * error lines each leaves.
 */
using static TestSession;
using System.IO;
using dorrador.Sys.Data;
using Xunit;

// 063 product import with a product-group column and a header line: a group named in the file is
// made once (key from its text) and the products are put into it; a line without a group is an
// error line, written after the header line into the import's protocol.
public class ProductImportGroupsTests
{
    /// <summary>
    /// Each call overwrites groups.csv and the CSV30 template, so two calls in a row run against
    /// the second file only. Load and import are both asserted, so a failure stops the test here
    /// and the caller only gets back an import that has run.
    /// </summary>
    static dorrador.FrontendApp.ASPImport.ProductImport moImport(ClientInfo oClientInfo, string sCsv)
    {
        string sDir = Path.Combine(Path.GetTempPath(), "import30");
        Directory.CreateDirectory(sDir);
        File.WriteAllText(Path.Combine(sDir, "groups.csv"), sCsv);
        // The template names only groups.csv; the directory it is read from comes from this client
        // value.
        ClientValues.gbSetClientValue(oClientInfo, "ImportFilePath", sDir);
        // Removing an older CSV30 template first keeps the template name and the fixed TemplateID
        // 3000001 of the insert below from meeting an existing row.
        DataMethods2.glDBDelete(oClientInfo, "tdBaseImportTemplates", "TemplateName='CSV30'");
        // Each section holds the dialog values of one import step; in BaseProduct the
        // cbo_tdProducts fields give 0, 1 and 2, matching the file's columns Nummer, Name and
        // Gruppe.
        string sTemplate = "<Products>" +
            "<Start><Call><Params><DlgParams><chkConverID>0</chkConverID><cboProductType>1</cboProductType><cboUpdateProducts>0</cboUpdateProducts><chkUpdateManufacturerNumber>0</chkUpdateManufacturerNumber>" +
            "<chkUseEANNumber>0</chkUseEANNumber><chkUseProductNumber>-1</chkUseProductNumber></DlgParams></Params></Call></Start>" +
            "<GetDataSource><Call><Params><DlgParams><txtSource>groups.csv</txtSource><cboSeperator>59</cboSeperator><cboSeperatorField></cboSeperatorField>" +
            "<cboEncoding>UTF-8</cboEncoding><chkFirstLine>-1</chkFirstLine></DlgParams></Params></Call></GetDataSource>" +
            "<BaseProduct><Call><Params><DlgParams><cbo_tdProducts.ProductNumber>0</cbo_tdProducts.ProductNumber><cbo_tdProducts.Name1>1</cbo_tdProducts.Name1>" +
            "<cbo_tdProducts.ProductGroup>2</cbo_tdProducts.ProductGroup></DlgParams></Params></Call></BaseProduct><BaseAttributes><Call><Params><DlgParams/></Params></Call></BaseAttributes>" +
            "<ProductStockInfo><Call><Params><DlgParams/></Params></Call></ProductStockInfo></Products>";
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdBaseImportTemplates (TemplateID,ImportType,TemplateName,TemplateData) VALUES (3000001,'Products','CSV30'," + DataTools.gsStr2Sql(sTemplate) + ")");
        var oImport = new dorrador.FrontendApp.ASPImport.ProductImport();
        Assert.True(oImport.gbLoadTemplate(oClientInfo, "CSV30", null));
        Assert.True(oImport.gbImport(oClientInfo));
        return oImport;
    }

    [Fact]
    public void ProductGroupColumnMakesTheGroupAndAnEmptyGroupIsAnErrorLine()
    {
        var oClientInfo = goSession();
        // Both deletes make the test repeatable: products left by an earlier run would already
        // carry these numbers, and a leftover group would exist before the import makes it.
        DataMethods2.glDBDelete(oClientInfo, "tdProducts", "ProductNumber LIKE 'IMP-30-%'");
        DataMethods2.glDBDelete(oClientInfo, "tdProductGroups", "ProductGroupDesc='Geschirr 30'");
        try
        {
            mImportGroups(oClientInfo);
        }
        finally
        {
            // The products take the next free product IDs, which other tests take for unknown.
            DataMethods2.glDBDelete(oClientInfo, "tdProducts", "ProductNumber LIKE 'IMP-30-%'");
        }
    }

    static void mImportGroups(ClientInfo oClientInfo)
    {
        // Both lines name Geschirr 30, so the group must be made once and both products put into
        // it.
        var oImport = moImport(oClientInfo, "Nummer;Name;Gruppe\r\nIMP-30-1;Becher;Geschirr 30\r\nIMP-30-2;Schale;Geschirr 30\r\n");
        // The import makes the group's key itself, so it is read back by the group's description;
        // an empty result means no group was made.
        string sGroup = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupName", "tdProductGroups", "ProductGroupDesc='Geschirr 30'");
        Assert.NotEqual("", sGroup);
        // Matching by the number prefix and by the key just read checks that both products went
        // into this one group.
        Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdProducts", "ProductNumber LIKE 'IMP-30-%' AND ProductGroup=" + DataTools.gsStr2Sql(sGroup)));
        // A file whose every line is valid leaves no error line under this import's ID.
        Assert.False(DataMethods.gbDBExists(oClientInfo, "1", "tdBaseImportErrorLines", "ImportID=" + oImport.mlImportID));

        // The only data line has an empty third field, so its product must not be made at all.
        oImport = moImport(oClientInfo, "Nummer;Name;Gruppe\r\nIMP-30-3;Kanne;\r\n");
        Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdProducts", "ProductNumber='IMP-30-3'"));
        // Ordered by ImportErrorID, the rows come back in the order they were written: the header
        // line first, then the failing line, whose description names the product group.
        var rs = DataMethods.grsGetDBRecordset(oClientInfo, "ImportLine,Description", "tdBaseImportErrorLines", "ImportID=" + oImport.mlImportID, "", "ImportErrorID");
        Assert.Equal("Nummer;Name;Gruppe", rs["ImportLine"].sValue);
        rs.MoveNext();
        Assert.Equal("IMP-30-3;Kanne;", rs["ImportLine"].sValue);
        Assert.Contains("Artikelgruppe", rs["Description"].sValue);
    }
}
