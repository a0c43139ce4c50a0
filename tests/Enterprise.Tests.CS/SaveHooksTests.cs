using static TestSession;
using System.IO;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// The save plug-ins of 097 and 100 that the other save tests leave out, each run through its
// tsBaseEditUpdates rows (098 BaseUpdateData.gbBaseUpdate) on two new records, and once with a
// field it checks left empty where it checks one.
public class SaveHooksTests
{
    static readonly string msAppPath = Path.Combine(Path.GetTempPath(), "SaveHooksTests");

    // A table definition file under ie50/ with text columns, "#" marking an integer one.
    static void mTableDef(string sFile, params string[] sColumns)
    {
        string sXml = "<Table>";
        foreach (string sColumn in sColumns)
        {
            string sName = sColumn.TrimEnd('#');
            sXml += "<" + sName + "><DBTYPE>" + (sColumn.EndsWith("#") ? 1 : 0) + "</DBTYPE></" + sName + ">";
        }
        string sPath = Path.Combine(msAppPath, "ie50", sFile);
        Directory.CreateDirectory(Path.GetDirectoryName(sPath));
        File.WriteAllText(sPath, sXml + "</Table>");
    }

    static BaseUpdateInfo goSave(string sEdit, string sRecordID, string sValues, string sOrig = "")
    {
        return new BaseUpdateInfo { sEditName = sEdit, sAppPath = msAppPath, sRecordID = sRecordID, sXmlOrigValues = "<DlgParams>" + sOrig + "</DlgParams>",
            sXmlNewValues = "<DlgParams>" + sValues + "</DlgParams>" };
    }

    static string gsSaved(ClientInfo oClientInfo, BaseUpdateInfo oSave)
    {
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, oSave), oClientInfo.oErrors.sErrText());
        return oSave.sNewRecordID;
    }

    static int glCount(ClientInfo oClientInfo, string sTable, string sWhere)
    {
        return DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", sTable, sWhere);
    }

    // 097 Documents: a new document needs a description and takes the page's further fields; an
    // edited one is saved by its table definition and, marked for all divisions, leaves its own.
    [Fact]
    public void DocumentSaveAddsDocumentsWithTheirFieldsAndRefusesOneWithoutDescription()
    {
        var oClientInfo = goSession();
        Issue27IDs.mFromOwnRange(oClientInfo, "tdDocuments");
        mTableDef("base/Documents/tableDocuments.xml", "DocumentDesc");
        DataMethods2.glDBDelete(oClientInfo, "tdDocuments", "DocumentDesc LIKE 'Dokument 27%'");
        string sFirst = gsSaved(oClientInfo, goSave("Documents", "", "<txtDocumentDesc>Dokument 27 A</txtDocumentDesc><txtDocumentPath>c:/docs/a27.pdf</txtDocumentPath>" +
            "<cboDocumentGroup>Verträge</cboDocumentGroup><txtVersionText>erste Fassung</txtVersionText><chkIsMyFavorit>-1</chkIsMyFavorit>"));
        string sSecond = gsSaved(oClientInfo, goSave("Documents", "", "<txtDocumentDesc>Dokument 27 B</txtDocumentDesc><txtDocumentPath>c:/docs/b27.txt</txtDocumentPath>"));
        Assert.NotEqual(sFirst, sSecond);
        Assert.Equal("Verträge", DataMethods.gsGetDBValue(oClientInfo, "DocumentGroup", "tdDocuments", "DocumentID=" + sFirst));
        Assert.Equal("erste Fassung", DataMethods.gsGetDBValue(oClientInfo, "VersionText", "tdDocuments", "DocumentID=" + sFirst));
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "IsMyFavorit", "tdDocumentsUserSettings", "DocumentID=" + sFirst));
        Assert.Equal(0, glCount(oClientInfo, "tdDocumentsUserSettings", "DocumentID=" + sSecond));
        Assert.Equal("Dokument 27 B", DataMethods.gsGetDBValue(oClientInfo, "DocumentDesc", "tdDocuments", "DocumentID=" + sSecond));

        DataMethods2.glDBUpdate(oClientInfo, "tdDocuments", "DivisionNr=3", "DocumentID=" + sSecond);
        gsSaved(oClientInfo, goSave("Documents", sSecond, "<txtDocumentDesc>Dokument 27 C</txtDocumentDesc><chkConvertedDivisionNr>-1</chkConvertedDivisionNr>",
            "<txtDocumentDesc>Dokument 27 B</txtDocumentDesc><chkConvertedDivisionNr>0</chkConvertedDivisionNr>"));
        Assert.Equal("Dokument 27 C", DataMethods.gsGetDBValue(oClientInfo, "DocumentDesc", "tdDocuments", "DocumentID=" + sSecond));
        Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "DivisionNr", "tdDocuments", "DocumentID=" + sSecond, 9));

        oClientInfo.oErrors.bClear();
        Assert.False(BaseUpdateData.gbBaseUpdate(oClientInfo, goSave("Documents", "", "<txtDocumentPath>c:/docs/c27.pdf</txtDocumentPath>")));
        Assert.Contains("Bezeichnung", oClientInfo.oErrors.sErrText());
        oClientInfo.oErrors.bClear();
    }

    // 100 ProductValuation (product page 1): a product's stock settings go to the product, its
    // calculated price and main warehouse to its stock info of the session's division (the "Div"
    // fields to that of all divisions, 0), whose valuation price is taken from the chosen base
    // (5: the calculated price); a stock unit beside the base unit becomes one of the product's
    // units; a main warehouse left empty is none.
    [Fact]
    public void ProductValuationSaveWritesStockSettingsAndValuationPrice()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdProductStockInfo", "ProductID IN (2700401, 2700402)");
        DataMethods2.glDBDelete(oClientInfo, "tdProductUnits", "ProductID IN (2700401, 2700402)");
        DataMethods2.glDBDelete(oClientInfo, "tdProducts", "ProductID IN (2700401, 2700402)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit) VALUES (2700401, 'P27V-1', 'Bolzen', 'Stk'), (2700402, 'P27V-2', 'Mutter', 'Stk')");
        string Page(string sPrice, string sWarehouse, string sStockUnit) => "<cboRevenueBase>5</cboRevenueBase><txtCalcPurchasePrice>" + sPrice + "</txtCalcPurchasePrice>" +
            "<txtCalcPurchasePriceDiv>10</txtCalcPurchasePriceDiv><txtMainWarehouse>" + sWarehouse + "</txtMainWarehouse><cboStockUnit>" + sStockUnit + "</cboStockUnit>" +
            "<cboAllowNegative>-1</cboAllowNegative><cboStockWithDrawalType>1</cboStockWithDrawalType><cboStockWithDrawalProcedure>0</cboStockWithDrawalProcedure><chkDivisionDependency>0</chkDivisionDependency>";
        BaseUpdateInfo Save(string sProduct, string sValues) => new BaseUpdateInfo { sEditName = "BaseProducts", lPageIndex = 1, sAppPath = msAppPath, sRecordID = sProduct,
            sXmlOrigValues = "<DlgParams/>", sXmlNewValues = "<DlgParams><txtXmlMasterPageRecordID7>" + sProduct + "</txtXmlMasterPageRecordID7>" + sValues + "</DlgParams>" };
        gsSaved(oClientInfo, Save("2700401", Page("12,5", "1", "Karton")));
        gsSaved(oClientInfo, Save("2700402", Page("3", "", "Stk")));
        string sOwn = " AND VariantID=0 AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr;
        Assert.Equal(12.5m, DataMethods.gcGetDBValue(oClientInfo, "CalcPurchasePrice", "tdProductStockInfo", "ProductID=2700401" + sOwn));
        Assert.Equal(12.5m, DataMethods.gcGetDBValue(oClientInfo, "ValuationPrice", "tdProductStockInfo", "ProductID=2700401" + sOwn));
        Assert.Equal(1, DataMethods.glGetDBValue(oClientInfo, "MainWarehouse", "tdProductStockInfo", "ProductID=2700401" + sOwn));
        Assert.Equal(10m, DataMethods.gcGetDBValue(oClientInfo, "ValuationPrice", "tdProductStockInfo", "ProductID=2700401 AND DivisionNr=0"));
        Assert.Equal(3m, DataMethods.gcGetDBValue(oClientInfo, "ValuationPrice", "tdProductStockInfo", "ProductID=2700402" + sOwn));
        Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "COALESCE(MainWarehouse, 0)", "tdProductStockInfo", "ProductID=2700402" + sOwn, 9));
        Assert.Equal("Karton", DataMethods.gsGetDBValue(oClientInfo, "StockUnit", "tdProducts", "ProductID=2700401"));
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "AllowNegative", "tdProducts", "ProductID=2700402"));
        Assert.Equal(1, glCount(oClientInfo, "tdProductUnits", "ProductID=2700401 AND Unit='Karton'"));
        Assert.Equal(0, glCount(oClientInfo, "tdProductUnits", "ProductID=2700402"));
    }

    // 100 ProductMain, a product saved as the copy of another (txtOrigProductID): the copy takes
    // the source's suppliers with their prices, its sales prices, price list rows, stock info and
    // budgets under its own keys; the source keeps its own.
    [Fact]
    public void ProductCopyTakesTheSourcesPricesSuppliersAndStockInfo()
    {
        var oClientInfo = goSession();
        Issue27IDs.mFromOwnRange(oClientInfo, "tdProducts", "tdProductSupplierPrices", "tdProductCustomerPrices", "tdPriceListProducts", "tdProductCustomerDiscounts");
        mTableDef("base/products/tableproducts.xml", "ProductNumber", "Name1", "BaseUnit", "RevenueBase#");
        string sCopies = "(SELECT ProductID FROM tdProducts WHERE ProductNumber LIKE 'P27C-%')";
        foreach (string sTable in new[] { "tdProductSuppliers", "tdProductSupplierPrices", "tdProductCustomerPrices", "tdPriceListProducts", "tdProductStockInfo", "tdBudgetSalesProducts", "tdProductDesc" })
            DataMethods2.glDBDelete(oClientInfo, sTable, "ProductID IN " + sCopies);
        DataMethods2.glDBDelete(oClientInfo, "tdProducts", "ProductNumber LIKE 'P27C-%'");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit, RevenueBase) VALUES (2700501, 'P27C-1', 'Winkel', 'Stk', 5)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductSuppliers (ProductID, SupplierID, Price) VALUES (2700501, 2700590, 4)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductSupplierPrices (PriceID, SupplierID, ProductID, Quantity, Price) VALUES (2700501, 2700590, 2700501, 10, 3.5)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductCustomerPrices (PriceID, CustomerID, ProductID, Quantity, Price) VALUES (2700501, 2700591, 2700501, 1, 8.5)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPriceListProducts (PriceListID, ProductID, Quantity, Price, PriceID) VALUES (2700580, 2700501, 1, 9.9, 2700501)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductStockInfo (ProductID, DivisionNr, VariantID, CalcPurchasePrice, MainWarehouse) VALUES (2700501, 0, 0, 5, 1)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdBudgetSalesProducts (ProductID, DivisionNr, SalesPeriod, QuantityBudget) VALUES (2700501, 0, 202701, 100)");

        var oCopy = goSave("BaseProducts", "", "<txtProductNumber>P27C-2</txtProductNumber><txtName1>Winkel Kopie</txtName1><cboBaseUnit>Stk</cboBaseUnit><cboRevenueBase>5</cboRevenueBase><txtOrigProductID>2700501</txtOrigProductID>");
        oCopy.sCopySourceID = "2700501";
        string sCopy = gsSaved(oClientInfo, oCopy);
        string sNew = "ProductID=" + sCopy;
        Assert.Equal(4m, DataMethods.gcGetDBValue(oClientInfo, "Price", "tdProductSuppliers", sNew + " AND SupplierID=2700590"));
        Assert.Equal(3.5m, DataMethods.gcGetDBValue(oClientInfo, "Price", "tdProductSupplierPrices", sNew + " AND Quantity=10"));
        Assert.NotEqual(2700501, DataMethods.glGetDBValue(oClientInfo, "PriceID", "tdProductSupplierPrices", sNew));
        Assert.Equal(8.5m, DataMethods.gcGetDBValue(oClientInfo, "Price", "tdProductCustomerPrices", sNew + " AND CustomerID=2700591"));
        Assert.Equal(9.9m, DataMethods.gcGetDBValue(oClientInfo, "Price", "tdPriceListProducts", sNew + " AND PriceListID=2700580"));
        Assert.Equal(5m, DataMethods.gcGetDBValue(oClientInfo, "ValuationPrice", "tdProductStockInfo", sNew + " AND DivisionNr=0"));
        Assert.Equal(5m, DataMethods.gcGetDBValue(oClientInfo, "ValuationPrice", "tdProducts", sNew));
        Assert.Equal(100m, DataMethods.gcGetDBValue(oClientInfo, "QuantityBudget", "tdBudgetSalesProducts", sNew));
        Assert.Equal(1, glCount(oClientInfo, "tdProductSupplierPrices", "ProductID=2700501"));
    }

    // A copied record takes what hangs on its source: 097 ReminderLevels a reminder level's texts
    // (after the save that makes it).
    [Fact]
    public void CopiedReminderLevelTakesTheTextsOfItsSource()
    {
        var oClientInfo = goSession();
        Issue27IDs.mFromOwnRange(oClientInfo, "tdReminderLevels");
        mTableDef("Accounting/Base/Reminder/TableReminderLevels.xml", "LevelNumber#", "ReminderCondition#");
        DataMethods2.glDBDelete(oClientInfo, "tdReminderTexts", "LevelID IN (SELECT LevelID FROM tdReminderLevels WHERE ReminderCondition=2700002)");
        DataMethods2.glDBDelete(oClientInfo, "tdReminderLevels", "ReminderCondition=2700002");
        DataMethods2.glDBDelete(oClientInfo, "tdReminderConditions", "ConditionID=2700002");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdReminderConditions (ConditionID, MaxReminderLevel) VALUES (2700002, 3)");

        string Level(string sNumber) => "<txtLevelNumber>" + sNumber + "</txtLevelNumber><cboReminderCondition>2700002</cboReminderCondition>";
        string sFirst = gsSaved(oClientInfo, goSave("ReminderLevels", "", Level("1")));
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdReminderTexts (LevelID, LanguageID, ReminderText) VALUES (" + sFirst + ", 'DE', 'Bitte zahlen Sie.')");
        var oLevel = goSave("ReminderLevels", "", Level("2"));
        oLevel.sCopySourceID = sFirst;
        string sSecond = gsSaved(oClientInfo, oLevel);
        Assert.Equal("Bitte zahlen Sie.", DataMethods.gsGetDBValue(oClientInfo, "ReminderText", "tdReminderTexts", "LevelID=" + sSecond));
    }
}
