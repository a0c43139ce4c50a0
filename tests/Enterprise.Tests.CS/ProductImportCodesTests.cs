/*
 * Tests of the product import as a stored template drives it. Each test writes a
 * semicolon-separated CSV file into a temp folder and stores the folder as the ImportFilePath
 * client value. It then inserts an XML template whose steps map file columns to product fields,
 * loads the template by name, runs the import and checks the rows it made. Products found by their
 * number patterns are deleted in finally blocks.
 */
using static TestSession;
using System.IO;
using dorrador.Sys.Data;
using Xunit;

// 063 product import through a stored template: the revenue and expense code columns make a code
// once (key from the text) and find it again on the next line, the commodity number column makes
// the Intrastat commodity, the region of origin is looked up by number or name (an unknown one
// stays 0).
public class ProductImportCodesTests
{
    [Fact]
    public void CodeColumnsMakeTheirCodesOnceAndTheRegionIsLookedUp()
    {
        var oClientInfo = goSession();
        // The delivery-terms row 3008001 ('Bayern 308') is the region the first CSV line names;
        // 'Mars' on the second line matches no row.
        foreach (string sSql in new[] {
            "DELETE FROM tdProducts WHERE ProductNumber LIKE 'IMP-308-%'", "DELETE FROM tdRevenueCodesProd WHERE RevenueCodeDesc='Erloese 308'",
            "DELETE FROM tdExpenseCodesProd WHERE ExpenseCodeDesc='Aufwand 308'", "DELETE FROM tdIntraCommodity WHERE number='30080001'",
            "DELETE FROM tdIntraDeliveryTerms WHERE id=3008001", "INSERT INTO tdIntraDeliveryTerms (id, number, name) VALUES (3008001, '08', 'Bayern 308')",
            "DELETE FROM tdBaseImportTemplates WHERE TemplateName='CSV308'" })
            DataMethods2.glDBExecute(oClientInfo, sSql);
        string sDir = Path.Combine(Path.GetTempPath(), "import308");
        Directory.CreateDirectory(sDir);
        // The header is followed by two products that share the same revenue, expense and
        // commodity texts, so the second line must find the codes the first one made.
        File.WriteAllText(Path.Combine(sDir, "codes.csv"), "Nummer;Name;Erloes;Aufwand;Warennummer;Region\r\n" +
            "IMP-308-1;Becher;Erloese 308;Aufwand 308;30080001;Bayern 308\r\nIMP-308-2;Schale;Erloese 308;Aufwand 308;30080001;Mars\r\n");
        ClientValues.gbSetClientValue(oClientInfo, "ImportFilePath", sDir);
        // Each cbo_ value is the zero-based CSV column: 0 Nummer, 1 Name, 2 Erloes, 3 Aufwand, 4
        // Warennummer and 5 Region. cboSeperator 59 is the character code of ';'.
        string sTemplate = "<Products>" +
            "<Start><Call><Params><DlgParams><chkConverID>0</chkConverID><cboProductType>1</cboProductType><cboUpdateProducts>0</cboUpdateProducts><chkUpdateManufacturerNumber>0</chkUpdateManufacturerNumber>" +
            "<chkUseEANNumber>0</chkUseEANNumber><chkUseProductNumber>-1</chkUseProductNumber></DlgParams></Params></Call></Start>" +
            "<GetDataSource><Call><Params><DlgParams><txtSource>codes.csv</txtSource><cboSeperator>59</cboSeperator><cboSeperatorField></cboSeperatorField>" +
            "<cboEncoding>UTF-8</cboEncoding><chkFirstLine>-1</chkFirstLine></DlgParams></Params></Call></GetDataSource>" +
            "<BaseProduct><Call><Params><DlgParams><cbo_tdProducts.ProductNumber>0</cbo_tdProducts.ProductNumber><cbo_tdProducts.Name1>1</cbo_tdProducts.Name1>" +
            "<cbo_tdProducts.RevenueCode>2</cbo_tdProducts.RevenueCode><cbo_tdProducts.ExpenseCode>3</cbo_tdProducts.ExpenseCode>" +
            "<cbo_tdProducts.IntraCommodityID>4</cbo_tdProducts.IntraCommodityID></DlgParams></Params></Call></BaseProduct>" +
            "<BaseProductIntraCommodity><Call><Params><DlgParams><cbo_tdProducts.IntraRegion_OriginID>5</cbo_tdProducts.IntraRegion_OriginID></DlgParams></Params></Call></BaseProductIntraCommodity>" +
            "<BaseAttributes><Call><Params><DlgParams/></Params></Call></BaseAttributes>" +
            "<ProductStockInfo><Call><Params><DlgParams/></Params></Call></ProductStockInfo></Products>";
        // The template text goes into the SQL statement through DataTools.gsStr2Sql.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdBaseImportTemplates (TemplateID,ImportType,TemplateName,TemplateData) VALUES (3008001,'Products','CSV308'," + DataTools.gsStr2Sql(sTemplate) + ")");
        try
        {
            var oImport = new dorrador.FrontendApp.ASPImport.ProductImport();
            Assert.True(oImport.gbLoadTemplate(oClientInfo, "CSV308", null));
            Assert.True(oImport.gbImport(oClientInfo));

            string sRevenueCode = DataMethods.gsGetDBValue(oClientInfo, "RevenueCode", "tdRevenueCodesProd", "RevenueCodeDesc='Erloese 308'");
            // "Erloe" is the first five characters of "Erloese 308". The expense code "Aufwa" is
            // built from "Aufwand 308" the same way.
            Assert.Equal("Erloe", sRevenueCode);
            Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdProducts", "ProductNumber LIKE 'IMP-308-%' AND RevenueCode='Erloe' AND ExpenseCode='Aufwa'"));
            int lCommodityID = DataMethods.glGetDBValue(oClientInfo, "id", "tdIntraCommodity", "number='30080001'");
            Assert.NotEqual(0, lCommodityID);
            Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdProducts", "ProductNumber LIKE 'IMP-308-%' AND IntraCommodityID=" + lCommodityID));
            Assert.Equal(3008001, DataMethods.glGetDBValue(oClientInfo, "IntraRegion_OriginID", "tdProducts", "ProductNumber='IMP-308-1'"));
            // The default -1 would be returned if no value were found, so the check requires a
            // stored 0 for the unknown region.
            Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "IntraRegion_OriginID", "tdProducts", "ProductNumber='IMP-308-2'", -1));
            // Exactly two created base-data rows for this import, one revenue code and one expense
            // code, prove that the second line reused both.
            Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdBaseImportBaseDataCreated", "ImportID=" + oImport.mlImportID + " AND Entity IN ('RevenueCodesProd','ExpenseCode')"));
        }
        finally
        {
            // The products take the next free product IDs, which other tests take for unknown.
            DataMethods2.glDBDelete(oClientInfo, "tdProducts", "ProductNumber LIKE 'IMP-308-%'");
            ClientValues.gbClearClientValue(oClientInfo, "ProductsBaseProductIntraCommodity");
        }
    }

    // An import of new products only (update mode 2) that finds products by EAN skips a line whose
    // EAN is a product's, even under a product number of its own; a line with a new EAN is added.
    [Fact]
    public void NewProductsOnlySkipALineWhoseEanIsAProducts()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdProducts WHERE ProductNumber LIKE 'IMP-308E-%'");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdBaseImportTemplates WHERE TemplateName='CSV308E'");
        // The existing product holds the EAN that the first CSV line repeats under the new number
        // IMP-308E-2.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit, EANNumber) VALUES (3008901, 'IMP-308E-1', 'Tasse', 'Stk', '4006381333931')");
        string sDir = Path.Combine(Path.GetTempPath(), "import308e");
        Directory.CreateDirectory(sDir);
        File.WriteAllText(Path.Combine(sDir, "ean.csv"), "Nummer;Name;EAN\r\nIMP-308E-2;Tasse blau;4006381333931\r\nIMP-308E-3;Teller;4006381333948\r\n");
        ClientValues.gbSetClientValue(oClientInfo, "ImportFilePath", sDir);
        string sTemplate = "<Products>" +
            "<Start><Call><Params><DlgParams><chkConverID>0</chkConverID><cboProductType>1</cboProductType><cboUpdateProducts>2</cboUpdateProducts><chkUpdateManufacturerNumber>0</chkUpdateManufacturerNumber>" +
            "<chkUseEANNumber>-1</chkUseEANNumber><chkUseProductNumber>-1</chkUseProductNumber></DlgParams></Params></Call></Start>" +
            "<GetDataSource><Call><Params><DlgParams><txtSource>ean.csv</txtSource><cboSeperator>59</cboSeperator><cboSeperatorField></cboSeperatorField>" +
            "<cboEncoding>UTF-8</cboEncoding><chkFirstLine>-1</chkFirstLine></DlgParams></Params></Call></GetDataSource>" +
            "<BaseProduct><Call><Params><DlgParams><cbo_tdProducts.ProductNumber>0</cbo_tdProducts.ProductNumber><cbo_tdProducts.Name1>1</cbo_tdProducts.Name1>" +
            "<cbo_tdProducts.EANNumber>2</cbo_tdProducts.EANNumber></DlgParams></Params></Call></BaseProduct>" +
            "<BaseAttributes><Call><Params><DlgParams/></Params></Call></BaseAttributes>" +
            "<ProductStockInfo><Call><Params><DlgParams/></Params></Call></ProductStockInfo></Products>";
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdBaseImportTemplates (TemplateID,ImportType,TemplateName,TemplateData) VALUES (3008902,'Products','CSV308E'," + DataTools.gsStr2Sql(sTemplate) + ")");
        try
        {
            var oImport = new dorrador.FrontendApp.ASPImport.ProductImport();
            Assert.True(oImport.gbLoadTemplate(oClientInfo, "CSV308E", null));
            Assert.True(oImport.gbImport(oClientInfo));

            // The line whose EAN is already taken is skipped, although its product number is new.
            Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdProducts", "ProductNumber='IMP-308E-2'"));
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdProducts", "ProductNumber='IMP-308E-3'"));
            // The existing product keeps its name; the skipped line's "Tasse blau" was not written
            // to it.
            Assert.Equal("Tasse", DataMethods.gsGetDBValue(oClientInfo, "Name1", "tdProducts", "ProductID=3008901"));
        }
        finally
        {
            DataMethods2.glDBDelete(oClientInfo, "tdProducts", "ProductNumber LIKE 'IMP-308E-%'");
            DataMethods2.glDBDelete(oClientInfo, "tdBaseImportTemplates", "TemplateName='CSV308E'");
        }
    }
}
