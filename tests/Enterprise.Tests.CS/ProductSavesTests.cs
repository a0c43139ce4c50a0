using static TestSession;
using System.IO;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// 100 BusinessTasks.Base.Updates.Products: the product dialog's page 0, run through its
// tsBaseEditUpdates rows (ProductMain saves the product, then its prices and discounts).
public class ProductSavesTests
{
    static string gsAppPath()
    {
        string sPath = Path.Combine(Path.GetTempPath(), "ProductSavesTests");
        string sDir = Path.Combine(sPath, "ie50", "base", "products");
        Directory.CreateDirectory(sDir);
        File.WriteAllText(Path.Combine(sDir, "tableproducts.xml"), "<Table><ProductNumber><DBTYPE>0</DBTYPE><REQUIRED>1</REQUIRED></ProductNumber>" +
            "<Name1><DBTYPE>0</DBTYPE></Name1><EANNumber><DBTYPE>0</DBTYPE></EANNumber><BaseUnit><DBTYPE>0</DBTYPE></BaseUnit><ProductGroup><DBTYPE>0</DBTYPE></ProductGroup></Table>");
        return sPath;
    }

    static BaseUpdateInfo goSave(string sRecordID, string sOrig, string sValues)
    {
        return new BaseUpdateInfo { sEditName = "BaseProducts", sAppPath = gsAppPath(), sRecordID = sRecordID, sXmlOrigValues = sOrig == "" ? "<DlgParams/>" : sOrig,
            sXmlNewValues = "<DlgParams>" + sValues + "</DlgParams>" };
    }

    [Fact]
    public void ProductDialogSavesNewProductsAndRefusesATakenOrMissingNumber()
    {
        var oClientInfo = goSession();
        Issue27IDs.mFromOwnRange(oClientInfo, "tdProducts");
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "CheckEAN", 0);
        DataMethods2.glDBDelete(oClientInfo, "tdProducts", "ProductNumber LIKE 'P27-%'");

        var oFirst = goSave("", "", "<txtProductNumber>P27-1</txtProductNumber><txtName1>Schraube</txtName1><cboBaseUnit>Stk</cboBaseUnit>");
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, oFirst), oClientInfo.oErrors.sErrText());
        Assert.Equal("Schraube", DataMethods.gsGetDBValue(oClientInfo, "Name1", "tdProducts", "ProductID=" + oFirst.sNewRecordID));
        var oSecond = goSave("", "", "<txtProductNumber>P27-2</txtProductNumber><txtName1>Mutter</txtName1><cboBaseUnit>Stk</cboBaseUnit>");
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, oSecond), oClientInfo.oErrors.sErrText());
        Assert.NotEqual(oFirst.sNewRecordID, oSecond.sNewRecordID);

        oClientInfo.oErrors.bClear();
        Assert.False(BaseUpdateData.gbBaseUpdate(oClientInfo, goSave("", "", "<txtProductNumber>P27-1</txtProductNumber><txtName1>Doppelt</txtName1>")));
        Assert.Contains("P27-1", oClientInfo.oErrors.sErrText());
        Assert.False(DataMethods.gbDBExists(oClientInfo, "ProductID", "tdProducts", "Name1='Doppelt'"));

        oClientInfo.oErrors.bClear();
        Assert.False(BaseUpdateData.gbBaseUpdate(oClientInfo, goSave("", "", "<txtName1>Ohne Nummer</txtName1>")));
        Assert.Contains("Missing;ProductNumber", oClientInfo.oErrors.sErrText());
    }

    // With CheckEAN, an EAN number is given once: the product page (ProductMain) refuses one that
    // a variant or product holds.
    [Fact]
    public void ProductAndVariantPagesRefuseAnEANNumberGivenElsewhere()
    {
        var oClientInfo = goSession();
        Issue27IDs.mFromOwnRange(oClientInfo, "tdProducts");
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "CheckEAN", -1);
        DataMethods2.glDBDelete(oClientInfo, "tdProducts", "ProductNumber LIKE 'P27-E%'");
        DataMethods2.glDBDelete(oClientInfo, "tdProductVariants", "VariantID=2700001");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductVariants (VariantID, ProductID, VariantDesc, EANNumber) VALUES (2700001, 9561, 'rot/S', '4000000027009')");

        foreach (string sNo in new[] { "1", "2" })
            Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, goSave("", "", "<txtProductNumber>P27-E" + sNo + "</txtProductNumber><txtEANNumber>400000002700" + sNo + "</txtEANNumber>")),
                oClientInfo.oErrors.sErrText());
        oClientInfo.oErrors.bClear();
        Assert.False(BaseUpdateData.gbBaseUpdate(oClientInfo, goSave("", "", "<txtProductNumber>P27-E3</txtProductNumber><txtEANNumber>4000000027009</txtEANNumber>")));
        Assert.Contains("(Varianten)", oClientInfo.oErrors.sErrText());

        GeneralProperties.gbSetGeneralProperty(oClientInfo, "CheckEAN", 0);
        DataMethods2.glDBDelete(oClientInfo, "tdProductVariants", "VariantID=2700001");
    }

    // 097 WebShopProducts and WebShopDocuments, the product dialog's web shop page: a ticked product goes into the shop
    // with its direct name and description, an unticked one leaves it; a direct name must be
    // well formed and free.
    [Fact]
    public void WebShopPagePutsProductsIntoTheShopWithAFreeDirectName()
    {
        var oClientInfo = goSession();
        string sFile = Path.Combine(gsAppPath(), "ie50", "base", "Webshop", "WebShopProducts", "tableWebShopProducts.xml");
        Directory.CreateDirectory(Path.GetDirectoryName(sFile));
        File.WriteAllText(sFile, "<Table><DirectCallName><DBTYPE>0</DBTYPE></DirectCallName></Table>");
        DataMethods2.glDBDelete(oClientInfo, "tdWebShopProductDesc", "ProductID IN (2700001, 2700002)");
        DataMethods2.glDBDelete(oClientInfo, "tdWebShopProducts", "ProductID IN (2700001, 2700002)");
        BaseUpdateInfo Page(string sProduct, string sOrig, string sValues) => new BaseUpdateInfo { sEditName = "BaseProducts", lPageIndex = 3, sAppPath = gsAppPath(),
            sRecordID = sProduct, sXmlOrigValues = "<DlgParams>" + sOrig + "</DlgParams>", sXmlNewValues = "<DlgParams>" + sValues + "</DlgParams>" };
        foreach (string sProduct in new[] { "2700001", "2700002" })
            Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, Page(sProduct, "", "<chkWebShopProductID>-1</chkWebShopProductID>" +
                "<txtDirectCallName>artikel-" + sProduct + "</txtDirectCallName><txtWebDescription>Artikel " + sProduct + "</txtWebDescription>")), oClientInfo.oErrors.sErrText());
        Assert.Equal("artikel-2700002", DataMethods.gsGetDBValue(oClientInfo, "DirectCallName", "tdWebShopProducts", "ProductID=2700002"));
        Assert.Equal("Artikel 2700001", DataMethods.gsGetDBValue(oClientInfo, "WebDescription", "tdWebShopProductDesc", "ProductID=2700001 AND Language='D'"));

        // Its documents page (WebShopDocuments) lists the shop's pictures; one only goes to eBay.
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, Page("2700002", "<chkWebShopProductID>-1</chkWebShopProductID>", "<chkWebShopProductID>-1</chkWebShopProductID>" +
            "<txtXmlMasterPage2><DlgParams><Doc><ID>2700001</ID><cboMaster>1</cboMaster><cboebay>1</cboebay></Doc><Doc><ID>2700002</ID><cboDetail>1</cboDetail><cboebay>1</cboebay></Doc>" +
            "</DlgParams></txtXmlMasterPage2>")), oClientInfo.oErrors.sErrText());
        Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdWebShopProductDocuments", "ProductID=2700002 AND WebShopID=1"));
        Assert.Equal(1, DataMethods.glGetDBValue(oClientInfo, "SUM(ebay)", "tdWebShopProductDocuments", "ProductID=2700002"));
        Assert.Equal(1, DataMethods.glGetDBValue(oClientInfo, "Detail", "tdWebShopProductDocuments", "ProductID=2700002 AND DocumentID=2700002"));

        oClientInfo.oErrors.bClear();
        Assert.False(BaseUpdateData.gbBaseUpdate(oClientInfo, Page("2700002", "<chkWebShopProductID>-1</chkWebShopProductID>",
            "<chkWebShopProductID>-1</chkWebShopProductID><txtDirectCallName>artikel-2700001</txtDirectCallName>")));
        Assert.Contains("artikel-2700001", oClientInfo.oErrors.sErrText());
        oClientInfo.oErrors.bClear();
        Assert.False(BaseUpdateData.gbBaseUpdate(oClientInfo, Page("2700002", "<chkWebShopProductID>-1</chkWebShopProductID>",
            "<chkWebShopProductID>-1</chkWebShopProductID><txtDirectCallName>Artikel 2</txtDirectCallName>")));
        Assert.Contains("Direktnamen", oClientInfo.oErrors.sErrText());
        oClientInfo.oErrors.bClear();

        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, Page("2700001", "<chkWebShopProductID>-1</chkWebShopProductID>", "<chkWebShopProductID>0</chkWebShopProductID>")));
        Assert.False(DataMethods.gbDBExists(oClientInfo, "ProductID", "tdWebShopProducts", "ProductID=2700001"));
        DataMethods2.glDBDelete(oClientInfo, "tdWebShopProductDocuments", "ProductID IN (2700001, 2700002)");
        DataMethods2.glDBDelete(oClientInfo, "tdWebShopProductDesc", "ProductID IN (2700001, 2700002)");
        DataMethods2.glDBDelete(oClientInfo, "tdWebShopProducts", "ProductID IN (2700001, 2700002)");
    }
}
