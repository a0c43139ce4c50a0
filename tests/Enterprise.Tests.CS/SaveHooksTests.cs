using static TestSession;
using System.IO;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// The save plug-ins of 097, 100 and 101 that the other save tests leave out, each run through its
// tsBaseEditUpdates rows (098 BaseUpdateData.gbBaseUpdate) on two new records, and once with a
// field it checks left empty where it checks one.
public class SaveHooksTests
{
    static readonly string msAppPath = Path.Combine(Path.GetTempPath(), "SaveHooksTests");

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

    // 100 ProductValuation: an existing product saved while the page of the master key is not
    // enabled (the dialog sends no txtXmlMasterPageRecordID7) still gets its stock settings.
    [Fact]
    public void ProductValuationSaveWithoutTheMasterKeyWritesStockSettings()
    {
        var oClientInfo = goSession();
        string[] asTables = { "tdProductStockInfo", "tdProductUnits", "tdProducts" };
        foreach (string sTable in asTables) DataMethods2.glDBDelete(oClientInfo, sTable, "ProductID=2700403");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit, AllowNegative) VALUES (2700403, 'P27V-3', 'Scheibe', 'Stk', 0)");
        gsSaved(oClientInfo, new BaseUpdateInfo { sEditName = "BaseProducts", lPageIndex = 1, sAppPath = msAppPath, sRecordID = "2700403", sXmlOrigValues = "<DlgParams/>",
            sXmlNewValues = "<DlgParams><cboRevenueBase>5</cboRevenueBase><txtCalcPurchasePrice>4</txtCalcPurchasePrice><cboStockUnit>Stk</cboStockUnit><cboAllowNegative>-1</cboAllowNegative></DlgParams>" });
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "AllowNegative", "tdProducts", "ProductID=2700403"));
        Assert.Equal(4m, DataMethods.gcGetDBValue(oClientInfo, "CalcPurchasePrice", "tdProductStockInfo", "ProductID=2700403 AND VariantID=0 AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr));
        foreach (string sTable in asTables) DataMethods2.glDBDelete(oClientInfo, sTable, "ProductID=2700403");
    }

}
