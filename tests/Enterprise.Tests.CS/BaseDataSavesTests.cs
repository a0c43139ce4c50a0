using static TestSession;
using System.IO;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// The save plug-ins of base-data dialogs (094, 097, 098, 101 ...) run through their
// tsBaseEditUpdates rows, each on two new records and once with a field it checks left empty.
public class BaseDataSavesTests
{
    static readonly string msAppPath = Path.Combine(Path.GetTempPath(), "BaseDataSavesTests");

    // A table definition file under the application path (ie50/...): a text column a name, an
    // integer column a name with "#", a required one with "!".
    static void mTableDef(string sFile, params string[] sColumns)
    {
        string sXml = "<Table>";
        foreach (string sColumn in sColumns)
        {
            string sName = sColumn.TrimEnd('#', '!');
            sXml += "<" + sName + "><DBTYPE>" + (sColumn.Contains("#") ? 1 : 0) + "</DBTYPE><REQUIRED>" + (sColumn.Contains("!") ? 1 : 0) + "</REQUIRED></" + sName + ">";
        }
        string sPath = Path.Combine(msAppPath, "ie50", sFile);
        Directory.CreateDirectory(Path.GetDirectoryName(sPath));
        File.WriteAllText(sPath, sXml + "</Table>");
    }

    static ClientInfo goOwnIDs()
    {
        var oClientInfo = goSession();
        Issue27IDs.mFromOwnRange(oClientInfo, "tdPurchaseOrderStates", "tdSalesOrderStates", "tdOrderPosTexts", "tdImpersonalAccounts", "tdUserLanguages");
        return oClientInfo;
    }

    static BaseUpdateInfo goSave(string sEdit, string sRecordID, string sValues, string sOrig = "<DlgParams/>")
    {
        return new BaseUpdateInfo { sEditName = sEdit, sAppPath = msAppPath, sRecordID = sRecordID, sXmlOrigValues = sOrig,
            sXmlNewValues = "<DlgParams>" + sValues + "</DlgParams>" };
    }

    static void mRefused(ClientInfo oClientInfo, BaseUpdateInfo oSave, string sMessage)
    {
        oClientInfo.oErrors.bClear();
        Assert.False(BaseUpdateData.gbBaseUpdate(oClientInfo, oSave));
        Assert.Contains(sMessage, oClientInfo.oErrors.sErrText());
        oClientInfo.oErrors.bClear();
    }

    static string gsSaved(ClientInfo oClientInfo, BaseUpdateInfo oSave)
    {
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, oSave), oClientInfo.oErrors.sErrText());
        Assert.NotEqual("", oSave.sNewRecordID);
        return oSave.sNewRecordID;
    }

    // 101 OrderStates: the edit name picks purchase or sales states; a description is needed
    // and may not be taken.
    [Fact]
    public void OrderStateSaveWritesTheStatesOfItsEditAndRefusesATakenOrMissingDescription()
    {
        var oClientInfo = goOwnIDs();
        DataMethods2.glDBDelete(oClientInfo, "tdPurchaseOrderStates", "StateDesc LIKE 'Status 27%'");
        DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderStates", "StateDesc LIKE 'Status 27%'");
        string sPurchase = gsSaved(oClientInfo, goSave("BasePurchaseOrderStates", "", "<txtStateDesc>Status 27 A</txtStateDesc><chkTransformLock>-1</chkTransformLock>"));
        string sSales = gsSaved(oClientInfo, goSave("BaseSalesOrderStates", "", "<txtStateDesc>Status 27 B</txtStateDesc><chkProductPlanningLock>-1</chkProductPlanningLock>"));
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "TransformLock", "tdPurchaseOrderStates", "StateID=" + sPurchase));
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "ProductPlanningLock", "tdSalesOrderStates", "StateID=" + sSales));
        Assert.False(DataMethods.gbDBExists(oClientInfo, "StateID", "tdSalesOrderStates", "StateDesc='Status 27 A'"));
        mRefused(oClientInfo, goSave("BasePurchaseOrderStates", "", "<txtStateDesc>Status 27 A</txtStateDesc>"), "bereits");
        mRefused(oClientInfo, goSave("BaseSalesOrderStates", "", "<txtStateDesc></txtStateDesc>"), "Bezeichnung");
    }

    // 101 PosTexts: the text of the page's first master page (its CDATA) is kept with the
    // description and group.
    [Fact]
    public void PositionTextSaveKeepsDescriptionGroupAndText()
    {
        var oClientInfo = goOwnIDs();
        DataMethods2.glDBDelete(oClientInfo, "tdOrderPosTexts", "TextDesc LIKE 'Text 27%'");
        string Page(string sDesc, string sText) => "<txtXmlMasterPage1><DlgParams><txtTextDesc>" + sDesc + "</txtTextDesc><cboTextGroup>G27</cboTextGroup><![CDATA[" + sText + "]]></DlgParams></txtXmlMasterPage1>";
        string sFirst = gsSaved(oClientInfo, goSave("PosTexts", "", Page("Text 27 A", "Lieferung frei Haus")));
        string sSecond = gsSaved(oClientInfo, goSave("PosTexts", "", Page("Text 27 B", "Zahlbar sofort")));
        Assert.NotEqual(sFirst, sSecond);
        Assert.Equal("Lieferung frei Haus", DataMethods.gsGetDBValue(oClientInfo, "TextContent", "tdOrderPosTexts", "TextID=" + sFirst));
        Assert.Equal("G27", DataMethods.gsGetDBValue(oClientInfo, "TextGroup", "tdOrderPosTexts", "TextID=" + sSecond));
        mRefused(oClientInfo, goSave("PosTexts", "", Page("", "ohne")), "Bezeichnung");
    }

    // 094 ImpersonalAccounts: checked before the General save (number given and free, a
    // sub-account has a main account), after it an account without direct posting is marked so.
    [Fact]
    public void ImpersonalAccountSaveChecksNumberAndSubAccountAroundTheSave()
    {
        var oClientInfo = goOwnIDs();
        mTableDef("accounting/impersonalaccounts/table.xml", "AccountNumber", "AccountDesc");
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "Accounting_AccountDivisions", 0);
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "Accounting_CheckAccountNumberLength", 0);
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "Accounting_CheckAccountNumberLength", 0, oClientInfo.oClientProperties.lDivisionNr);
        DataMethods2.glDBDelete(oClientInfo, "tdImpersonalAccounts", "AccountNumber LIKE '27%'");
        string sFirst = gsSaved(oClientInfo, goSave("ImpersonalAccounts", "", "<txtAccountNumber>27001</txtAccountNumber><txtAccountDesc>Kasse 27</txtAccountDesc><chkDirectPosting>-1</chkDirectPosting>"));
        string sSecond = gsSaved(oClientInfo, goSave("ImpersonalAccounts", "", "<txtAccountNumber>27002</txtAccountNumber><txtAccountDesc>Bank 27</txtAccountDesc>"));
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "DirectPosting", "tdImpersonalAccounts", "AccountID=" + sFirst));
        Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "DirectPosting", "tdImpersonalAccounts", "AccountID=" + sSecond, 9));
        mRefused(oClientInfo, goSave("ImpersonalAccounts", "", "<txtAccountNumber>27001</txtAccountNumber>"), "existiert bereits");
        mRefused(oClientInfo, goSave("ImpersonalAccounts", "", "<txtAccountDesc>ohne Nummer</txtAccountDesc>"), "Kontonummer");
        mRefused(oClientInfo, goSave("ImpersonalAccounts", "", "<txtAccountNumber>27003</txtAccountNumber><chkIsSubAccount>-1</chkIsSubAccount>"), "Hauptkonto");
    }

    // 098 Divisions: the General save of the division, then its address as general properties
    // of that division.
    [Fact]
    public void DivisionSaveKeepsTheDivisionsAddressAsItsProperties()
    {
        var oClientInfo = goOwnIDs();
        mTableDef("base/divisions/table.xml", "DivisionID#!", "MenuText");
        DataMethods2.glDBDelete(oClientInfo, "tdDivisions", "DivisionID IN (2701, 2702)");
        foreach (string sID in new[] { "2701", "2702" })
            Assert.Equal(sID, gsSaved(oClientInfo, goSave("Divisions", "", "<txtDivisionID>" + sID + "</txtDivisionID><txtMenuText>Werk " + sID + "</txtMenuText>" +
                "<txtDatabaseDesc>Werk " + sID + " GmbH</txtDatabaseDesc><txtStreet>Weg 1</txtStreet><cboCountry>DE</cboCountry><txtPostalCode>5000" + sID.Substring(3) + "</txtPostalCode>" +
                "<txtCity>Köln</txtCity><txtEMail>w@example.org</txtEMail><txtAddressLine></txtAddressLine><txtPhoneNr></txtPhoneNr><txtFaxNr></txtFaxNr>")));
        Assert.Equal("Werk 2701 GmbH", GeneralProperties.gsGetGeneralProperty(oClientInfo, "DatabaseDesc", "", 2701));
        Assert.Equal("50002", GeneralProperties.gsGetGeneralProperty(oClientInfo, "PostalCode", "", 2702));
        mRefused(oClientInfo, goSave("Divisions", "", "<txtMenuText>ohne Nummer</txtMenuText><txtDatabaseDesc>x</txtDatabaseDesc>"), "Missing;DivisionID");
    }

    // 098 UserLanguage: a language saved without an internal number gets the next one.
    [Fact]
    public void UserLanguageSaveNumbersANewLanguage()
    {
        var oClientInfo = goOwnIDs();
        mTableDef("base/userlanguages/table.xml", "LanguageID!", "LanguageDesc");
        DataMethods2.glDBDelete(oClientInfo, "tdUserLanguages", "LanguageID IN ('x27a', 'x27b')");
        gsSaved(oClientInfo, goSave("UserLanguages", "", "<txtLanguageID>x27a</txtLanguageID><txtLanguageDesc>Sprache A</txtLanguageDesc>"));
        gsSaved(oClientInfo, goSave("UserLanguages", "", "<txtLanguageID>x27b</txtLanguageID><txtLanguageDesc>Sprache B</txtLanguageDesc><txtLanguageInternalID>0</txtLanguageInternalID>"));
        int lA = DataMethods.glGetDBValue(oClientInfo, "LanguageInternalID", "tdUserLanguages", "LanguageID='x27a'");
        int lB = DataMethods.glGetDBValue(oClientInfo, "LanguageInternalID", "tdUserLanguages", "LanguageID='x27b'");
        Assert.NotEqual(0, lA);
        Assert.NotEqual(lA, lB);
        mRefused(oClientInfo, goSave("UserLanguages", "", "<txtLanguageDesc>ohne Kennung</txtLanguageDesc>"), "Missing;LanguageID");
    }

    // 099 SalesContacts, TargetGroups, MailTemplates: a contact and a target group save their
    // own rows (the target group from its first master page), a mail template's texts per
    // language follow the General save of the template.
    [Fact]
    public void MarketingSavesWriteContactsTargetGroupsAndTemplateTexts()
    {
        var oClientInfo = goOwnIDs();
        Issue27IDs.mFromOwnRange(oClientInfo, "tdSalesContacts", "tdMarketingTargetGroups", "tdMailTemplates");
        mTableDef("CRM/Sales/TableSalesContacts.xml", "ContactDesc!", "AddressID#");
        mTableDef("CRM/Marketing/Targets/TableTargetGroups.xml", "TargetGroupDesc!");
        mTableDef("crm/mailtemplates/table.xml", "MailTemplateFrom");
        DataMethods2.glDBDelete(oClientInfo, "tdSalesContacts", "ContactDesc LIKE 'Besuch 27%'");
        DataMethods2.glDBDelete(oClientInfo, "tdMarketingTargetGroups", "TargetGroupDesc LIKE 'Gruppe 27%'");

        foreach (string sNo in new[] { "A", "B" })
        {
            string sContact = gsSaved(oClientInfo, goSave("SalesContacts", "", "<ContactDesc>Besuch 27 " + sNo + "</ContactDesc><AddressID>12211</AddressID>" +
                "<txtContactDate>2025-02-03</txtContactDate><txtContactDateTime>10:30</txtContactDateTime>"));
            Assert.Equal(new System.DateTime(2025, 2, 3, 10, 30, 0), DataMethods.gdtGetDBValue(oClientInfo, "ContactDate", "tdSalesContacts", "ContactID=" + sContact));
            string sGroup = gsSaved(oClientInfo, goSave("TargetGroups", "", "<txtXmlMasterPage1><DlgParams><TargetGroupDesc>Gruppe 27 " + sNo + "</TargetGroupDesc></DlgParams></txtXmlMasterPage1>"));
            Assert.Equal("Gruppe 27 " + sNo, DataMethods.gsGetDBValue(oClientInfo, "TargetGroupDesc", "tdMarketingTargetGroups", "TargetGroupID=" + sGroup));
            string sTemplate = gsSaved(oClientInfo, goSave("MailTemplates", "", "<txtMailTemplateFrom>info@example.org</txtMailTemplateFrom><txtXmlMasterPage3><Param>" +
                "<DE>&lt;DIV&gt;Hallo " + sNo + "&lt;/DIV&gt;</DE><MailTemplateSubjectDE>Angebot " + sNo + "</MailTemplateSubjectDE><EN></EN><MailTemplateSubjectEN></MailTemplateSubjectEN></Param></txtXmlMasterPage3>"));
            Assert.Equal("Angebot " + sNo, DataMethods.gsGetDBValue(oClientInfo, "MailTemplateSubject", "tdMailTemplateTexts", "MailTemplateID=" + sTemplate + " AND TemplateLanguage='DE'"));
            Assert.Contains("Hallo " + sNo, DataMethods.gsGetDBValue(oClientInfo, "TemplateText", "tdMailTemplateTexts", "MailTemplateID=" + sTemplate + " AND TemplateLanguage='DE'"));
            Assert.False(DataMethods.gbDBExists(oClientInfo, "MailTemplateID", "tdMailTemplateTexts", "MailTemplateID=" + sTemplate + " AND TemplateLanguage='EN'"));
        }
        mRefused(oClientInfo, goSave("SalesContacts", "", "<AddressID>12211</AddressID>"), "Missing;ContactDesc");
        mRefused(oClientInfo, goSave("TargetGroups", "", "<txtXmlMasterPage1><DlgParams><TargetGroupFilter>x</TargetGroupFilter></DlgParams></txtXmlMasterPage1>"), "Missing;TargetGroupDesc");
    }

    // 096: the checks of an existing depreciation variant (ranges, interval of a pool, the
    // linear variant a degressive one changes to) and of a system booking type.
    [Fact]
    public void AssetVariantAndBookingTypeSavesRefuseWhatTheirChecksForbid()
    {
        var oClientInfo = goOwnIDs();
        DataMethods2.glDBDelete(oClientInfo, "tdAssetAccrualVariants", "AssetAccrualVariantName='Linear 27'");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAssetAccrualVariants (AssetAccrualVariantID, AssetAccrualVariantName, AccrualType, BookingInterval) VALUES (2700001, 'Linear 27', 0, 12)");
        foreach (string sID in new[] { "2700002", "2700003" })
            Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, goSave("AssetAccrualVariants", sID, "<txtValidFromDate>2025-01-01</txtValidFromDate><txtValidToDate>2025-12-31</txtValidToDate>" +
                "<txtValidFromAmount>100</txtValidFromAmount><txtValidToAmount>1000</txtValidToAmount><cboAccrualType>3</cboAccrualType><cboBookingInterval>12</cboBookingInterval>" +
                "<txtLinearVariantName>Linear 27</txtLinearVariantName>")), oClientInfo.oErrors.sErrText());
        mRefused(oClientInfo, goSave("AssetAccrualVariants", "2700002", "<txtValidFromDate>2025-01-01</txtValidFromDate><txtValidToDate>2024-12-31</txtValidToDate>"), "Abschreibungsvariante");
        mRefused(oClientInfo, goSave("AssetAccrualVariants", "2700002", "<txtValidFromAmount>100</txtValidFromAmount><txtValidToAmount>10</txtValidToAmount>"), "Abschreibungsvariante");
        mRefused(oClientInfo, goSave("AssetAccrualVariants", "2700002", "<cboAccrualType>1</cboAccrualType><cboBookingInterval>1</cboBookingInterval>"), "Abschreibungsvariante");
        mRefused(oClientInfo, goSave("AssetAccrualVariants", "2700002", "<cboAccrualType>3</cboAccrualType><cboBookingInterval>1</cboBookingInterval><txtLinearVariantName>Linear 27</txtLinearVariantName>"), "Linear");

        string sSystem = "<DlgParams><txtIsSystem>-1</txtIsSystem><txtTypeDesc>Zugang</txtTypeDesc><txtBookingText>Zugang</txtBookingText></DlgParams>";
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, goSave("AssetBookingTypes", "2700001", "<txtTypeDesc>Zugang</txtTypeDesc><txtBookingText>Zugang</txtBookingText>", sSystem)));
        mRefused(oClientInfo, goSave("AssetBookingTypes", "2700001", "<txtTypeDesc>Abgang</txtTypeDesc><txtBookingText>Zugang</txtBookingText>", sSystem), "Buchungstyp");
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, goSave("AssetBookingTypes", "2700002", "<txtTypeDesc>Abgang</txtTypeDesc>", "<DlgParams><txtTypeDesc>Zugang</txtTypeDesc></DlgParams>")));
    }

    // 101 PriceLists, DiscountLists, DiscountMatrixMain after the General save of the list: a
    // list based on itself through another is refused, as is an action list that a customer uses.
    [Fact]
    public void PriceAndDiscountListSavesRefuseARingOfBasesAndAUsedActionList()
    {
        var oClientInfo = goOwnIDs();
        Issue27IDs.mFromOwnRange(oClientInfo, "tdPriceLists", "tdDiscountLists", "tdDiscountMatrixMain");
        mTableDef("sales/pricelists/table.xml", "PriceListDesc!", "BasePriceList#", "PriceListType#");
        mTableDef("sales/discountlists/table.xml", "DiscountListDesc!", "BaseDiscountList#", "DiscountListType#");
        mTableDef("sales/discountmatrix/table.xml", "MatrixDesc!", "BaseDiscountMatrix#", "DiscountMatrixType#");
        DataMethods2.glDBDelete(oClientInfo, "tdCustomers", "CustomerID=2700001");
        foreach (var oList in new[] { new[] { "PriceLists", "PriceListDesc", "BasePriceList", "PriceListType", "PriceListID" },
            new[] { "DiscountLists", "DiscountListDesc", "BaseDiscountList", "DiscountListType", "DiscountListID" },
            new[] { "DiscountMatrixMain", "MatrixDesc", "BaseDiscountMatrix", "DiscountMatrixType", "" } })
        {
            string sTable = "td" + oList[0];
            DataMethods2.glDBDelete(oClientInfo, sTable, oList[1] + " LIKE 'Liste 27%'");
            string sA = gsSaved(oClientInfo, goSave(oList[0], "", "<txt" + oList[1] + ">Liste 27 A</txt" + oList[1] + ">"));
            string sB = gsSaved(oClientInfo, goSave(oList[0], "", "<txt" + oList[1] + ">Liste 27 B</txt" + oList[1] + "><txt" + oList[2] + ">" + sA + "</txt" + oList[2] + ">"));
            Assert.Equal(sA, DataMethods.gsGetDBValue(oClientInfo, oList[2], sTable, oList[1] + "='Liste 27 B'"));
            string sOrig = "<DlgParams><txt" + oList[1] + ">Liste 27 A</txt" + oList[1] + "></DlgParams>";
            mRefused(oClientInfo, goSave(oList[0], sA, "<txt" + oList[1] + ">Liste 27 A</txt" + oList[1] + "><txt" + oList[2] + ">" + sB + "</txt" + oList[2] + ">", sOrig), "Ringverkettung");
            mRefused(oClientInfo, goSave(oList[0], "", "<txt" + oList[2] + ">" + sA + "</txt" + oList[2] + ">"), "Missing;" + oList[1]);
            if (oList[4] == "") continue;
            DataMethods2.glDBDelete(oClientInfo, "tdCustomers", "CustomerID=2700001");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCustomers (CustomerID, AddressID, " + oList[4] + ") VALUES (2700001, 12211, " + sB + ")");
            string sOrigB = "<DlgParams><txt" + oList[1] + ">Liste 27 B</txt" + oList[1] + "></DlgParams>";
            mRefused(oClientInfo, goSave(oList[0], sB, "<txt" + oList[1] + ">Liste 27 B</txt" + oList[1] + "><txt" + oList[3] + ">1</txt" + oList[3] + ">", sOrigB), "Kundenstamm");
        }
        DataMethods2.glDBDelete(oClientInfo, "tdCustomers", "CustomerID=2700001");
    }

    // 101 PriceGroupsCustomers, PriceGroupsProducts, DeliveryExports: a copied group or export
    // format takes its source's matrix rows or columns.
    [Fact]
    public void CopiedPriceGroupsAndExportFormatsTakeTheRowsOfTheirSource()
    {
        var oClientInfo = goOwnIDs();
        Issue27IDs.mFromOwnRange(oClientInfo, "tdPriceMatrix", "tdDiscountMatrix");
        mTableDef("sales/pricegroupscustomers/table.xml", "PriceGroupName!", "PriceGroupDesc");
        mTableDef("sales/pricegroupsproducts/table.xml", "PriceGroupName!", "PriceGroupDesc");
        mTableDef("sales/deliveryexports/table.xml", "FormatName!", "FormatDesc");
        DataMethods2.glDBDelete(oClientInfo, "tdPriceGroupsCustomers", "PriceGroupName LIKE 'K27%'");
        DataMethods2.glDBDelete(oClientInfo, "tdPriceGroupsProducts", "PriceGroupName LIKE 'A27%'");
        DataMethods2.glDBDelete(oClientInfo, "tdPriceMatrix", "PriceGroupCustomer LIKE 'K27%'");
        DataMethods2.glDBDelete(oClientInfo, "tdDiscountMatrix", "PriceGroupCustomer LIKE 'K27%'");
        DataMethods2.glDBDelete(oClientInfo, "tdDeliveryExports", "FormatName LIKE 'F27%'");
        DataMethods2.glDBDelete(oClientInfo, "tdDeliveryExportColumns", "FormatName LIKE 'F27%'");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPriceMatrix (MatrixID, PriceGroupProduct, PriceGroupCustomer, Quantity, Price) VALUES " +
            "(2700001, 'A27-0', 'K27-0', 0, 10), (2700002, 'A27-0', 'K27-0', 50, 9)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdDiscountMatrix (MatrixID, PriceGroupProduct, PriceGroupCustomer, Quantity, Discount, MainMatrixID) VALUES (2700001, 'A27-0', 'K27-0', 0, 3, 0)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdDeliveryExportColumns (FormatName, PosIndex, ColName) VALUES ('F27-0', 1, 'OrderNumber'), ('F27-0', 2, 'ProductNumber')");

        foreach (string sNo in new[] { "1", "2" })
        {
            var oProducts = goSave("PriceGroupsProducts", "", "<txtPriceGroupName>A27-" + sNo + "</txtPriceGroupName>");
            oProducts.sCopySourceID = "A27-0";
            Assert.Equal("A27-" + sNo, gsSaved(oClientInfo, oProducts));
            Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdPriceMatrix", "PriceGroupProduct='A27-" + sNo + "' AND PriceGroupCustomer='K27-0'"));
        }
        foreach (string sNo in new[] { "1", "2" })
        {
            var oCustomers = goSave("PriceGroupsCustomers", "", "<txtPriceGroupName>K27-" + sNo + "</txtPriceGroupName>");
            oCustomers.sCopySourceID = "K27-0";
            Assert.Equal("K27-" + sNo, gsSaved(oClientInfo, oCustomers));
            Assert.Equal(9m, DataMethods.gcGetDBValue(oClientInfo, "Price", "tdPriceMatrix", "PriceGroupCustomer='K27-" + sNo + "' AND Quantity=50", 0m));
            Assert.Equal(3m, DataMethods.gcGetDBValue(oClientInfo, "Discount", "tdDiscountMatrix", "PriceGroupCustomer='K27-" + sNo + "'", 0m));
            var oExport = goSave("DeliveryExports", "", "<txtFormatName>F27-" + sNo + "</txtFormatName>");
            oExport.sCopySourceID = "F27-0";
            gsSaved(oClientInfo, oExport);
            Assert.Equal("ProductNumber", DataMethods.gsGetDBValue(oClientInfo, "ColName", "tdDeliveryExportColumns", "FormatName='F27-" + sNo + "' AND PosIndex=2"));
        }
        mRefused(oClientInfo, goSave("PriceGroupsCustomers", "", "<txtPriceGroupDesc>ohne Namen</txtPriceGroupDesc>"), "Missing;PriceGroupName");
        DataMethods2.glDBDelete(oClientInfo, "tdPriceMatrix", "PriceGroupCustomer LIKE 'K27%'");
        DataMethods2.glDBDelete(oClientInfo, "tdDiscountMatrix", "PriceGroupCustomer LIKE 'K27%'");
    }

    // 097 Warehouses after the General save: a new warehouse belongs to the session's division
    // and is locked as its type says; without a type the save is refused.
    [Fact]
    public void WarehouseSaveGivesTheDivisionAndTheLockOfItsType()
    {
        var oClientInfo = goOwnIDs();
        Issue27IDs.mFromOwnRange(oClientInfo, "tdWarehouses", "tdStockLockInfo");
        mTableDef("stock/warehouses/table.xml", "WarehouseDesc!", "WarehouseType#");
        DataMethods2.glDBDelete(oClientInfo, "tdWarehouseTypes", "WarehouseTypeID=2700001");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWarehouseTypes (WarehouseTypeID, WarehouseTypeDesc, MovementExclusion) VALUES (2700001, 'Sperrlager 27', 'Stock')");
        DataMethods2.glDBDelete(oClientInfo, "tdWarehouses", "WarehouseDesc LIKE 'Lager 27%'");
        string sFree = gsSaved(oClientInfo, goSave("Warehouses", "", "<txtWarehouseDesc>Lager 27 A</txtWarehouseDesc><cboWarehouseType>1</cboWarehouseType>"));
        string sLocked = gsSaved(oClientInfo, goSave("Warehouses", "", "<txtWarehouseDesc>Lager 27 B</txtWarehouseDesc><cboWarehouseType>2700001</cboWarehouseType>"));
        Assert.True(DataMethods.gbDBExists(oClientInfo, "WarehouseID", "tdWarehouseDivisions", "WarehouseID=" + sFree + " AND DivisionID=" + oClientInfo.oClientProperties.lDivisionNr));
        Assert.Equal("Stock", DataMethods.gsGetDBValue(oClientInfo, "i.MovementExclusion", "tdStockLockInfo i INNER JOIN tdStockLockWarehouse w ON i.StockLockID=w.StockLockID", "w.WarehouseID=" + sLocked));
        Assert.False(DataMethods.gbDBExists(oClientInfo, "StockLockID", "tdStockLockWarehouse", "WarehouseID=" + sFree));
        oClientInfo.oErrors.bClear();
        Assert.False(BaseUpdateData.gbBaseUpdate(oClientInfo, goSave("Warehouses", sFree, "<txtWarehouseDesc>Lager 27 A</txtWarehouseDesc>", "<DlgParams><txtWarehouseDesc>Lager 27 A</txtWarehouseDesc></DlgParams>")));
        oClientInfo.oErrors.bClear();
    }

    // 097 WPProductCatalogs after the General save: a direct name once only; a copied catalog
    // takes the products of its source.
    [Fact]
    public void ProductCatalogSaveKeepsDirectNamesUniqueAndCopiesTheProducts()
    {
        var oClientInfo = goOwnIDs();
        Issue27IDs.mFromOwnRange(oClientInfo, "tdProductCatalogs");
        mTableDef("webportal/productcatalogs/table.xml", "CatalogName!", "DirectCallName");
        DataMethods2.glDBDelete(oClientInfo, "tdProductCatalogProducts", "CatalogID IN (SELECT CatalogID FROM tdProductCatalogs WHERE CatalogName LIKE 'Katalog 27%')");
        DataMethods2.glDBDelete(oClientInfo, "tdProductCatalogs", "CatalogName LIKE 'Katalog 27%'");
        string sA = gsSaved(oClientInfo, goSave("WPProductCatalogs", "", "<txtCatalogName>Katalog 27 A</txtCatalogName><txtDirectCallName>katalog-27-a</txtDirectCallName>"));
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductCatalogProducts (CatalogID, ProductID, ProductSortOrder) VALUES (" + sA + ", 9211, 1), (" + sA + ", 9212, 2)");
        var oCopy = goSave("WPProductCatalogs", "", "<txtCatalogName>Katalog 27 B</txtCatalogName><txtDirectCallName>katalog-27-b</txtDirectCallName>");
        oCopy.sCopySourceID = sA;
        string sB = gsSaved(oClientInfo, oCopy);
        Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdProductCatalogProducts", "CatalogID=" + sB));
        mRefused(oClientInfo, goSave("WPProductCatalogs", sB, "<txtCatalogName>Katalog 27 B</txtCatalogName><txtDirectCallName>katalog-27-a</txtDirectCallName>",
            "<DlgParams><txtCatalogName>Katalog 27 B</txtCatalogName><txtDirectCallName>katalog-27-b</txtDirectCallName></DlgParams>"), "Direktname");
        mRefused(oClientInfo, goSave("WPProductCatalogs", "", "<txtDirectCallName>katalog-27-c</txtDirectCallName>"), "Missing;CatalogName");
    }

    // 097 Dimensions, OrderTexts, KnowledgeBaseEntry after the General save: a copied dimension
    // takes its source's values (a serial-number dimension none, but its format), a copied text its
    // languages, a knowledge base entry the question and reply of its pages.
    [Fact]
    public void CopiedDimensionsAndTextsTakeTheirSourcesRowsAndEntriesTheirMemos()
    {
        var oClientInfo = goOwnIDs();
        Issue27IDs.mFromOwnRange(oClientInfo, "tdDimensions", "tdDimensionValues", "tdOrderTexts", "tdKnowledgeBase");
        mTableDef("stock/dimensions/table.xml", "DimensionName!", "DimensionType#");
        mTableDef("sales/ordertexts/table.xml", "TextDesc!", "DivisionNr#");
        mTableDef("crm/knowledgebase/table.xml", "EntryDesc!");
        DataMethods2.glDBDelete(oClientInfo, "tdDimensionTypes", "DimensionTypeID=2700001");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdDimensionTypes (DimensionTypeID, DimensionTypeDesc, IsSerialNumber) VALUES (2700001, 'Seriennummer 27', -1)");
        DataMethods2.glDBDelete(oClientInfo, "tdDimensions", "DimensionName LIKE 'Dim 27%'");

        foreach (string sNo in new[] { "1", "2" })
        {
            var oDimension = goSave("Dimensions", "", "<txtDimensionName>Dim 27 " + sNo + "</txtDimensionName><cboDimensionType>1</cboDimensionType>");
            oDimension.sCopySourceID = "1";
            string sDimension = gsSaved(oClientInfo, oDimension);
            Assert.Equal(4 - 2, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdDimensionValues", "DimensionID=" + sDimension));
            Assert.Equal("blau", DataMethods.gsGetDBValue(oClientInfo, "ValueDesc", "tdDimensionValues", "DimensionID=" + sDimension + " AND OrderIndex=2"));

            var oText = goSave("OrderTexts", "", "<txtTextDesc>Text 27 " + sNo + "</txtTextDesc>");
            string sSource = gsSaved(oClientInfo, oText);
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdOrderTextLanguages (TextID, Language, TextContent) VALUES (" + sSource + ", 'EN', 'Thank you')");
            var oCopy = goSave("OrderTexts", "", "<txtTextDesc>Text 27 " + sNo + " Kopie</txtTextDesc>");
            oCopy.sCopySourceID = sSource;
            string sCopy = gsSaved(oClientInfo, oCopy);
            Assert.Equal("Thank you", DataMethods.gsGetDBValue(oClientInfo, "TextContent", "tdOrderTextLanguages", "TextID=" + sCopy + " AND Language='EN'"));

            string sEntry = gsSaved(oClientInfo, goSave("KnowledgeBase", "", "<txtEntryDesc>Frage 27 " + sNo + "</txtEntryDesc>" +
                "<txtXmlMasterPage2><DlgParams><Text>Wie? " + sNo + "</Text></DlgParams></txtXmlMasterPage2><txtXmlMasterPage3><DlgParams><Text>So. " + sNo + "</Text></DlgParams></txtXmlMasterPage3>"));
            Assert.Equal("Wie? " + sNo, DataMethods.gsGetDBValue(oClientInfo, "EntryQuestion", "tdKnowledgeBase", "KnowledgeBaseID=" + sEntry));
            Assert.Equal("So. " + sNo, DataMethods.gsGetDBValue(oClientInfo, "EntryReply", "tdKnowledgeBase", "KnowledgeBaseID=" + sEntry));
        }
        var oSerial = goSave("Dimensions", "", "<txtDimensionName>Dim 27 S</txtDimensionName><cboDimensionType>2700001</cboDimensionType>");
        oSerial.sCopySourceID = "1";
        string sSerial = gsSaved(oClientInfo, oSerial);
        Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdDimensionValues", "DimensionID=" + sSerial));
        Assert.Equal(new string('~', 50), DataMethods.gsGetDBValue(oClientInfo, "DimensionFormat", "tdDimensions", "DimensionID=" + sSerial));
        mRefused(oClientInfo, goSave("Dimensions", "", "<cboDimensionType>1</cboDimensionType>"), "Missing;DimensionName");
        mRefused(oClientInfo, goSave("OrderTexts", "", "<txtDivisionNr>1</txtDivisionNr>"), "Missing;TextDesc");
    }

    // 094 CostObjectiveAllocations: a copied cost objective allocation takes the lines of its source.
    [Fact]
    public void CopiedCostObjectiveAllocationTakesTheLinesOfItsSource()
    {
        var oClientInfo = goOwnIDs();
        Issue27IDs.mFromOwnRange(oClientInfo, "tdCostObjectiveAllocationPos");
        DataMethods2.glDBDelete(oClientInfo, "tdCostObjectiveAllocationPos", "AllocationID IN (2700001, 2700002)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCostObjectiveAllocationPos (PosID, AllocationID, CostID, PosValue) VALUES (2700001, 2700001, 11, 60), (2700002, 2700001, 12, 40)");
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, new BaseUpdateInfo { sEditName = "CostObjectiveAllocations", sCopySourceID = "2700001", sNewRecordID = "2700002", sXmlNewValues = "<Values/>" }));
        Assert.Equal(40m, DataMethods.gcGetDBValue(oClientInfo, "PosValue", "tdCostObjectiveAllocationPos", "AllocationID=2700002 AND CostID=12", 0m));
        Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdCostObjectiveAllocationPos", "AllocationID=2700002"));
    }

    // 101 LinkedContract: a contract linked to itself is refused, a copied one takes the orders
    // of its source; 097 DataViewTables: a data view saved under a new name (General) takes the
    // fields of the view it was made from.
    [Fact]
    public void CopiedContractsAndDataViewsTakeTheirSourcesRows()
    {
        var oClientInfo = goOwnIDs();
        Issue27IDs.mFromOwnRange(oClientInfo, "tdSalesOrderContractOrders");
        mTableDef("system/dataviews/table.xml", "DataViewName!", "DataViewDesc", "TableName", "PrimaryKeyName");
        DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderContractOrders", "ContractID BETWEEN 2700001 AND 2700003");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSalesOrderContractOrders (ContractOrderID, ContractID, OrderType, PrintQuantity) VALUES (2700001, 2700001, 2, 3)");
        foreach (string sNew in new[] { "2700002", "2700003" })
        {
            Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, new BaseUpdateInfo { sEditName = "SalesOrderContracts", sCopySourceID = "2700001", sNewRecordID = sNew,
                sXmlNewValues = "<DlgParams/>" }), oClientInfo.oErrors.sErrText());
            Assert.Equal(3, DataMethods.glGetDBValue(oClientInfo, "PrintQuantity", "tdSalesOrderContractOrders", "ContractID=" + sNew + " AND OrderType=2"));
        }
        mRefused(oClientInfo, goSave("SalesOrderContracts", "2700002", "<txtLinkedContractID>2700002</txtLinkedContractID>"), "mit sich selbst");

        foreach (string sName in new[] { "CurrentMonth27a", "CurrentMonth27b" })
        {
            DataMethods2.glDBDelete(oClientInfo, "tsDataViewFields", "DataViewName='" + sName + "'");
            DataMethods2.glDBDelete(oClientInfo, "tsDataViewTables", "DataViewName='" + sName + "'");
            Assert.Equal(sName, gsSaved(oClientInfo, goSave("DataViewTables", "", "<txtDataViewName>" + sName + "</txtDataViewName><txtTableName>tsDataViewTemp</txtTableName>" +
                "<txtPrimaryKeyName>TempID</txtPrimaryKeyName><txtOrigDataViewName>CurrentMonth</txtOrigDataViewName>")));
            Assert.Equal("Tag im Monat", DataMethods.gsGetDBValue(oClientInfo, "FieldDesc", "tsDataViewFields", "DataViewName='" + sName + "' AND FieldName='ViewOrder'"));
        }
        mRefused(oClientInfo, goSave("DataViewTables", "", "<txtTableName>tsDataViewTemp</txtTableName>"), "Missing;DataViewName");
    }

    // 097 SCProductProfiles after the General save: a copied shop product profile takes the field
    // assignments and properties of its source.
    [Fact]
    public void CopiedShopProductProfilesTakeTheirSourcesAssignmentsAndProperties()
    {
        var oClientInfo = goOwnIDs();
        Issue27IDs.mFromOwnRange(oClientInfo, "tdSCProductProfiles", "tdSCProductProfileFieldAssignments");
        mTableDef("shopconnector/productprofiles/table.xml", "ProfileDesc!", "ShopID#");
        DataMethods2.glDBDelete(oClientInfo, "tdSCProductProfileFieldAssignments", "ProductProfileID IN (SELECT ProductProfileID FROM tdSCProductProfiles WHERE ProfileDesc LIKE 'Profil 27%')");
        DataMethods2.glDBDelete(oClientInfo, "tdSCProductProfileProperties", "ProductProfileID IN (SELECT ProductProfileID FROM tdSCProductProfiles WHERE ProfileDesc LIKE 'Profil 27%')");
        DataMethods2.glDBDelete(oClientInfo, "tdSCProductProfiles", "ProfileDesc LIKE 'Profil 27%'");
        string sSource = gsSaved(oClientInfo, goSave("SCProductProfiles", "", "<txtProfileDesc>Profil 27 Quelle</txtProfileDesc>"));
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCProductProfileFieldAssignments (ProductProfileFieldAssignmentID, ProductProfileID, FieldID, MaxFieldLength, ShopFieldName) " +
            "VALUES (2700001, " + sSource + ", 5, 80, 'name')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCProductProfileProperties (ProductProfileID, PropertyName, PropertyValue) VALUES (" + sSource + ", 'Tax', '19')");
        foreach (string sNo in new[] { "1", "2" })
        {
            var oCopy = goSave("SCProductProfiles", "", "<txtProfileDesc>Profil 27 " + sNo + "</txtProfileDesc>");
            oCopy.sCopySourceID = sSource;
            string sCopy = gsSaved(oClientInfo, oCopy);
            Assert.Equal(80, DataMethods.glGetDBValue(oClientInfo, "MaxFieldLength", "tdSCProductProfileFieldAssignments", "ProductProfileID=" + sCopy + " AND ShopFieldName='name'"));
            Assert.Equal("19", DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdSCProductProfileProperties", "ProductProfileID=" + sCopy + " AND PropertyName='Tax'"));
        }
        mRefused(oClientInfo, goSave("SCProductProfiles", "", "<txtShopID>1</txtShopID>"), "Missing;ProfileDesc");
    }
}
