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

    // 097 MailFolder: after the General save, a folder takes its owner (none given: left unset);
    // a folder given to another owner leaves the old owner's folder tree with its sub-folders,
    // which are marked as removed by hand.
    [Fact]
    public void MailFolderSaveSetsTheOwnerAndTakesTheFolderOutOfTheOldOwnersTree()
    {
        var oClientInfo = goSession();
        Issue27IDs.mFromOwnRange(oClientInfo, "tdMailFolders");
        mTableDef("mail/folders/table.xml", "MailFolderName");
        DataMethods2.glDBDelete(oClientInfo, "tdMailFolderTrees", "Owner LIKE 'U27%'");
        DataMethods2.glDBDelete(oClientInfo, "tdMailFolders", "MailFolderName LIKE 'Postfach 27%'");
        string sFirst = gsSaved(oClientInfo, goSave("MailFolders", "", "<txtMailFolderName>Postfach 27 A</txtMailFolderName><cboOwner>U27A</cboOwner>"));
        string sSecond = gsSaved(oClientInfo, goSave("MailFolders", "", "<txtMailFolderName>Postfach 27 B</txtMailFolderName><cboOwner></cboOwner>"));
        Assert.Equal("U27A", DataMethods.gsGetDBValue(oClientInfo, "Owner", "tdMailFolders", "MailFolderID=" + sFirst));
        Assert.Equal("", DataMethods.gsGetDBValue(oClientInfo, "Owner", "tdMailFolders", "MailFolderID=" + sSecond));

        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailFolderTrees (MailFolderID, Owner, FolderTree) VALUES (" + sFirst + ", 'U27A', '0001.'), (" +
            sSecond + ", 'U27A', '0001.0001.'), (" + sSecond + ", 'U27C', '0001.')");
        gsSaved(oClientInfo, goSave("MailFolders", sFirst, "<txtMailFolderName>Postfach 27 A</txtMailFolderName><cboOwner>U27B</cboOwner>", "<cboOwner>U27A</cboOwner>"));
        Assert.Equal("U27B", DataMethods.gsGetDBValue(oClientInfo, "Owner", "tdMailFolders", "MailFolderID=" + sFirst));
        Assert.Equal(0, glCount(oClientInfo, "tdMailFolderTrees", "Owner='U27A'"));
        Assert.Equal(1, glCount(oClientInfo, "tdMailFolderTrees", "Owner='U27C'"));
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "RemoveManuell", "tdMailFolders", "MailFolderID=" + sSecond));
    }

    // 097 WPTexts: a copied web portal text takes its source's contents, documents, catalogs and
    // attribute values; a new text without a source gets none.
    [Fact]
    public void WebPortalTextCopyTakesTheSourcesContentsDocumentsAndCatalogs()
    {
        var oClientInfo = goSession();
        Issue27IDs.mFromOwnRange(oClientInfo, "tdWPTexts");
        mTableDef("webportal/texts/table.xml", "TextDesc");
        foreach (string sTable in new[] { "tdWPTextContents", "tdWPTextDocuments", "tdWPTextCatalogTexts" })
            DataMethods2.glDBDelete(oClientInfo, sTable, "TextID IN (SELECT TextID FROM tdWPTexts WHERE TextDesc LIKE 'Text 27%')");
        DataMethods2.glDBDelete(oClientInfo, "tdWPTexts", "TextDesc LIKE 'Text 27%'");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPTexts (TextID, TextDesc) VALUES (2700101, 'Text 27 Quelle')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPTextContents (TextID, LanguageID, TextHeader, TextLong) VALUES (2700101, 'DE', 'Willkommen', 'Langer Text'), (2700101, 'EN', 'Welcome', 'Long text')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPTextDocuments (TextID, DocumentID, PosIndex, ShowImage) VALUES (2700101, 2700199, 2, -1)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPTextCatalogTexts (TextID, CatalogName) VALUES (2700101, 'Katalog 27')");

        string sPlain = gsSaved(oClientInfo, goSave("WPTexts", "", "<txtTextDesc>Text 27 neu</txtTextDesc>"));
        var oCopy = goSave("WPTexts", "", "<txtTextDesc>Text 27 Kopie</txtTextDesc>");
        oCopy.sCopySourceID = "2700101";
        string sCopy = gsSaved(oClientInfo, oCopy);
        Assert.NotEqual(sPlain, sCopy);
        Assert.Equal("Text 27 Kopie", DataMethods.gsGetDBValue(oClientInfo, "TextDesc", "tdWPTexts", "TextID=" + sCopy));
        Assert.Equal("Welcome", DataMethods.gsGetDBValue(oClientInfo, "TextHeader", "tdWPTextContents", "TextID=" + sCopy + " AND LanguageID='EN'"));
        Assert.Equal(2, glCount(oClientInfo, "tdWPTextContents", "TextID=" + sCopy));
        Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "PosIndex", "tdWPTextDocuments", "TextID=" + sCopy + " AND DocumentID=2700199"));
        Assert.Equal("Katalog 27", DataMethods.gsGetDBValue(oClientInfo, "CatalogName", "tdWPTextCatalogTexts", "TextID=" + sCopy));
        Assert.Equal(0, glCount(oClientInfo, "tdWPTextContents", "TextID=" + sPlain));
    }

    // 097 SCShops: a shop saved as the copy of another takes the source's mapping rows, each with
    // the new shop and a key of its own; a save without a source copies nothing.
    [Fact]
    public void ShopConnectorCopyTakesTheSourceShopsMappings()
    {
        var oClientInfo = goSession();
        string[] sTables = { "tdSCShopProperties", "tdSCDimensions", "tdSCProductGroups", "tdSCShopPriceGroupsCustomers", "tdSCShopOrderStates", "tdSCShopUnits",
            "tdSCShopCountries", "tdSCShopLanguages", "tdSCShopPaymentConditions", "tdSCShopShipmentConditions", "tdSCShopTaxProducts", "tdSCShopCurrencies", "tdSCAddressTitles" };
        Issue27IDs.mFromOwnRange(oClientInfo, sTables);
        foreach (string sTable in sTables)
            DataMethods2.glDBDelete(oClientInfo, sTable, "ShopID BETWEEN 2700201 AND 2700203");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCShopProperties (ShopID, PropertyName, PropertyValue) VALUES (2700201, 'APIURL', 'http://shop27'), (2700201, 'Timeout', '30')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCDimensions (ShopDimensionID, DimensionID, ShopID, ShopValue, ShopValueCode) VALUES (2700201, 4, 2700201, 'Farbe', 'color')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCProductGroups (ProductGroupName, ShopID, ShopAttributeSetID) VALUES ('Schrauben', 2700201, 7)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCShopPriceGroupsCustomers (ShopPriceGroupsCustomersID, ShopID, PriceGroupName, ShopValue) VALUES (2700201, 2700201, 'Händler', 'B2B')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCShopOrderStates (ShopOrderStateID, OrderStateID, ShopID, ShopValue) VALUES (2700201, 3, 2700201, 'shipped')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCShopUnits (ShopUnitID, ShopID, UnitName, ShopValue) VALUES (2700201, 2700201, 'Stk', 'pcs')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCShopCountries (ShopCountryID, ShopID, CountryID, ShopValue, B2CTemplateCustomerID, B2BTemplateCustomerID) VALUES (2700201, 2700201, 'DE', 'de', 11, 12)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCShopLanguages (ShopLanguageID, ShopID, LanguageID, ShopValue, ShopDefaultLanguage) VALUES (2700201, 2700201, 'DE', 'de_DE', -1)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCShopPaymentConditions (ShopPaymentConditionID, ShopID, PaymentConditionID, ShopValue, CondIsPayed) VALUES (2700201, 2700201, 5, 'paypal', -1)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCShopShipmentConditions (ShopShipmentConditionID, ShopID, ShipmentCondName, ShopValue) VALUES (2700201, 2700201, 'DHL', 'dhl')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCShopTaxProducts (ShopTaxProductID, ShopID, TaxID, ShopValue) VALUES (2700201, 2700201, 1, '19')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCShopCurrencies (ShopCurrencyID, ShopID, CurrUnit, ShopValue, ShopDefaultCurrency) VALUES (2700201, 2700201, 'EUR', 'eur', -1)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCAddressTitles (ConnectorAddressTitleID, AddressTitleID, ShopID, ShopValue) VALUES (2700201, 2, 2700201, 'Mrs')");

        var oCopy = goSave("SCShops", "", "");
        oCopy.sCopySourceID = "2700201";
        oCopy.sNewRecordID = "2700202";
        gsSaved(oClientInfo, oCopy);
        var oPlain = goSave("SCShops", "", "");
        oPlain.sNewRecordID = "2700203";
        gsSaved(oClientInfo, oPlain);
        foreach (string sTable in sTables)
        {
            Assert.Equal(glCount(oClientInfo, sTable, "ShopID=2700201"), glCount(oClientInfo, sTable, "ShopID=2700202"));
            Assert.Equal(0, glCount(oClientInfo, sTable, "ShopID=2700203"));
        }
        Assert.Equal("30", DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdSCShopProperties", "ShopID=2700202 AND PropertyName='Timeout'"));
        Assert.NotEqual(2700201, DataMethods.glGetDBValue(oClientInfo, "ShopUnitID", "tdSCShopUnits", "ShopID=2700202"));
        Assert.Equal(12, DataMethods.glGetDBValue(oClientInfo, "B2BTemplateCustomerID", "tdSCShopCountries", "ShopID=2700202"));
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "CondIsPayed", "tdSCShopPaymentConditions", "ShopID=2700202"));
        Assert.Equal("Mrs", DataMethods.gsGetDBValue(oClientInfo, "ShopValue", "tdSCAddressTitles", "ShopID=2700202 AND AddressTitleID=2"));
    }

    // 101 ThresholdPriceLists and 097 PublicAppointmentProposals: plug-ins that check nothing,
    // joined by their rows; each save passes. Saving an existing variant drops the portal's stored
    // proposal pages and values of that variant (names with "_" as such), no other's.
    [Fact]
    public void ThresholdPriceListAndAppointmentProposalSavesPass()
    {
        var oClientInfo = goSession();
        gsSaved(oClientInfo, goSave("ThresholdPriceLists", "", "<txtPriceListDesc>Staffel 27</txtPriceListDesc>"));
        gsSaved(oClientInfo, goSave("ThresholdPriceLists", "", "<txtPriceListDesc></txtPriceListDesc>"));
        gsSaved(oClientInfo, goSave("PublicAppointmentProposals", "", "<txtVariantDesc>Termin 27</txtVariantDesc>"));

        DataMethods2.glDBDelete(oClientInfo, "tsClientValues", "ClientID='H12'");
        foreach (string sName in new[] { "Values_3_1200077_9", "Number_3_1200077", "Values_3_12000770_9", "Number_3_12000771", "NumberX3_1200077", "Values_3_1200077X9" })
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsClientValues (ClientID, ValueName, ClientValue) VALUES ('H12', 'WebPortalParams_PublicProposalPage" + sName + "', '1')");
        gsSaved(oClientInfo, goSave("PublicAppointmentProposals", "1200077", "<txtVariantDesc>Termin 27</txtVariantDesc>"));
        Assert.Equal(4, glCount(oClientInfo, "tsClientValues", "ClientID='H12'"));
        Assert.Equal(0, glCount(oClientInfo, "tsClientValues", "ClientID='H12' AND ValueName IN ('WebPortalParams_PublicProposalPageValues_3_1200077_9', 'WebPortalParams_PublicProposalPageNumber_3_1200077')"));
        DataMethods2.glDBDelete(oClientInfo, "tsClientValues", "ClientID='H12'");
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

    // A copied record takes what hangs on its source: 097 ProductGroups a product group's
    // attributes (after the save that makes it).
    [Fact]
    public void CopiedProductGroupTakesItsSourcesAttributes()
    {
        var oClientInfo = goSession();
        mTableDef("base/productgroups/table.xml", "ProductGroupName");
        DataMethods2.glDBDelete(oClientInfo, "tdProductGroupAttributes", "ProductGroup LIKE 'WG27%'");
        DataMethods2.glDBDelete(oClientInfo, "tdProductGroups", "ProductGroupName LIKE 'WG27%'");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductGroups (ProductGroupName) VALUES ('WG27A')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductGroupAttributes (ProductGroup, AttributeName) VALUES ('WG27A', 'Farbe'), ('WG27A', 'Länge')");

        var oGroup = goSave("ProductGroups", "", "<txtProductGroupName>WG27B</txtProductGroupName>");
        oGroup.sCopySourceID = "WG27A";
        gsSaved(oClientInfo, oGroup);
        Assert.Equal(2, glCount(oClientInfo, "tdProductGroupAttributes", "ProductGroup='WG27B'"));
    }
}
