using static TestSession;
using System.IO;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using Xunit;

// 097 BusinessTasks.Base.Updates.BaseData (db/schema.sql, section 097): the calculation-scheme
// dialog saves the scheme through the general plug-in, then Calculation gives it its first
// version; a saved web-shop product catalog caches its detail page per shop language.
public class BaseUpdates097Tests
{
    [Fact]
    public void NewCalculationSchemeGetsItsFirstVersion()
    {
        var oClientInfo = goSession();
        string sAppPath = Path.Combine(Path.GetTempPath(), "BaseUpdates097Tests");
        Directory.CreateDirectory(Path.Combine(sAppPath, "ie50", "calculation", "schemes"));
        File.WriteAllText(Path.Combine(sAppPath, "ie50", "calculation", "schemes", "table.xml"),
            "<Table><SchemeDesc><DBTYPE>0</DBTYPE><REQUIRED>1</REQUIRED></SchemeDesc></Table>");

        var oUpdate = new BaseUpdateInfo { sEditName = "CalculationSchemes", sAppPath = sAppPath,
            sXmlNewValues = "<Values><txtSchemeDesc>Schema 097</txtSchemeDesc></Values>" };
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, oUpdate), oClientInfo.oErrors.sErrText());
        Assert.Equal("Erstanlage", DataMethods.gsGetDBValue(oClientInfo, "VersionDesc", "tdCalculationSchemeVersions",
            "VersionID=0 AND SchemeID=" + oUpdate.sNewRecordID));
    }
}

public class BaseUpdates097ShopTests
{
    [Fact]
    public void SavedCatalogGetsOneCachedDetailPerShopLanguage()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdWebshopLanguages", "WebShopID=1");
        DataMethods2.glDBDelete(oClientInfo, "tdWebshopLanguagesCatalogs", "CatalogID=9971");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWebshopLanguages(WebShopID,ShopLanguage) VALUES (1,'D')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWebshopLanguagesCatalogs(WebShopID,ShopLanguage,CatalogID) VALUES (1,'E',9971)");

        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, new BaseUpdateInfo { sEditName = "WebShopProductCatalogs", sRecordID = "9971" }), oClientInfo.oErrors.sErrText());
        // The shop language that was dropped loses its row; the current one holds the rendered page.
        Assert.Equal("D", DataMethods.gsGetDBValue(goSession(), "ShopLanguage", "tdWebshopLanguagesCatalogs", "CatalogID=9971"));
        Assert.Contains("clsTDDetailProductDetail", DataMethods.gsGetDBValue(goSession(), "HTMLDetailProductDetailCache", "tdWebshopLanguagesCatalogs", "CatalogID=9971"));
    }
}
