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
            "<Name1><DBTYPE>0</DBTYPE></Name1><BaseUnit><DBTYPE>0</DBTYPE></BaseUnit><ProductGroup><DBTYPE>0</DBTYPE></ProductGroup></Table>");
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
}
