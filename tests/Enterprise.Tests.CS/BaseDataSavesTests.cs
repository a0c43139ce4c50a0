using static TestSession;
using System.IO;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// The save plug-ins of base-data dialogs (021, 094, 097, 101) run through their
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
        Issue27IDs.mFromOwnRange(oClientInfo, "tdResourcePlannings", "tdPurchaseOrderStates", "tdSalesOrderStates", "tdOrderPosTexts", "tdReminderLevels",
            "tdImpersonalAccounts", "tdUserLanguages");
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

    // 021 Plannings: a new planning is created (121's glCreatePlanning) and takes the page's
    // other values; one without a description is refused.
    [Fact]
    public void ResourcePlanningSaveCreatesPlanningsWithTheirValues()
    {
        var oClientInfo = goOwnIDs();
        mTableDef("base/Resources/tableResourcePlannings.xml", "PlanningDesc", "PlanningTypeID#");
        DataMethods2.glDBDelete(oClientInfo, "tdResourcePlannings", "PlanningDesc LIKE 'Plan 27%'");
        string sFirst = gsSaved(oClientInfo, goSave("ResourcePlannings", "", "<txtPlanningDesc>Plan 27 A</txtPlanningDesc><cboPlanningTypeID>2</cboPlanningTypeID>"));
        string sSecond = gsSaved(oClientInfo, goSave("ResourcePlannings", "", "<txtPlanningDesc>Plan 27 B</txtPlanningDesc>"));
        Assert.NotEqual(sFirst, sSecond);
        Assert.Equal("Plan 27 A", DataMethods.gsGetDBValue(oClientInfo, "PlanningDesc", "tdResourcePlannings", "PlanningID=" + sFirst));
        Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "PlanningTypeID", "tdResourcePlannings", "PlanningID=" + sFirst));
        mRefused(oClientInfo, goSave("ResourcePlannings", "", "<cboPlanningTypeID>2</cboPlanningTypeID>"), "Bezeichnung");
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

    // 097 ReminderLevels: a level number once per reminder condition and not beyond the
    // condition's highest level.
    [Fact]
    public void ReminderLevelSaveRefusesATakenLevelAndOneBeyondTheConditionsMaximum()
    {
        var oClientInfo = goOwnIDs();
        mTableDef("Accounting/Base/Reminder/TableReminderLevels.xml", "LevelNumber#", "ReminderCondition#");
        DataMethods2.glDBDelete(oClientInfo, "tdReminderLevels", "ReminderCondition=2700001");
        DataMethods2.glDBDelete(oClientInfo, "tdReminderConditions", "ConditionID=2700001");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdReminderConditions (ConditionID, MaxReminderLevel) VALUES (2700001, 2)");
        string Level(string sNumber) => "<txtLevelNumber>" + sNumber + "</txtLevelNumber><cboReminderCondition>2700001</cboReminderCondition>";
        gsSaved(oClientInfo, goSave("ReminderLevels", "", Level("1")));
        gsSaved(oClientInfo, goSave("ReminderLevels", "", Level("2")));
        Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdReminderLevels", "ReminderCondition=2700001"));
        mRefused(oClientInfo, goSave("ReminderLevels", "", Level("2")), "Die Mahnstufe ist bereits vergeben");
        mRefused(oClientInfo, goSave("ReminderLevels", "", Level("3")), "max. 2");
        mRefused(oClientInfo, goSave("ReminderLevels", "", Level("x")), "nur Ziffern");
    }

    // 094 Liquidity and ImportTemplates save their own tables (a name is needed), a copied schema
    // takes its positions and manual values.
    [Fact]
    public void LiquiditySchemaImportTemplateAndAllocationSaves()
    {
        var oClientInfo = goOwnIDs();
        Issue27IDs.mFromOwnRange(oClientInfo, "tdLiquiditySchema", "tdImportTemplates", "tdCostObjectiveAllocationPos");
        mTableDef("Base/Accounting/Liquidity/TableLiquiditySchema.xml", "SchemaDesc!");
        mTableDef("accounting/Import/ImportBankRecords/ImportTemplate/tableFileDesign.xml", "TemplateName!", "Seperator");
        DataMethods2.glDBDelete(oClientInfo, "tdLiquidityManualValues", "SchemaID IN (SELECT SchemaID FROM tdLiquiditySchema WHERE SchemaDesc LIKE 'Plan 27%')");
        DataMethods2.glDBDelete(oClientInfo, "tdLiquiditySchemaPos", "SchemaID IN (SELECT SchemaID FROM tdLiquiditySchema WHERE SchemaDesc LIKE 'Plan 27%')");
        DataMethods2.glDBDelete(oClientInfo, "tdLiquiditySchema", "SchemaDesc LIKE 'Plan 27%'");
        DataMethods2.glDBDelete(oClientInfo, "tdImportTemplates", "TemplateName LIKE 'Bank 27%'");
        foreach (string sNo in new[] { "A", "B" })
        {
            string sSchema = gsSaved(oClientInfo, goSave("LiquiditySchemas", "", "<txtSchemaDesc>Plan 27 " + sNo + "</txtSchemaDesc>"));
            Assert.Equal("ADM", DataMethods.gsGetDBValue(oClientInfo, "CreationUser", "tdLiquiditySchema", "SchemaID=" + sSchema));
            string sTemplate = gsSaved(oClientInfo, goSave("BankImportTemplates", "", "<txtTemplateName>Bank 27 " + sNo + "</txtTemplateName><txtSeperator>;</txtSeperator>"));
            Assert.Equal(";", DataMethods.gsGetDBValue(oClientInfo, "Seperator", "tdImportTemplates", "TemplateID=" + sTemplate));
        }
        string sA = DataMethods.gsGetDBValue(oClientInfo, "SchemaID", "tdLiquiditySchema", "SchemaDesc='Plan 27 A'");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdLiquiditySchemaPos (PosID, SchemaID, PosIndex, PosDescription) VALUES (1, " + sA + ", 1, 'Bank'), (2, " + sA + ", 2, 'Kasse')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdLiquidityManualValues (SchemaID, PosID, Value, Description) VALUES (" + sA + ", 2, 500, 'Bestand')");
        var oCopy = goSave("LiquiditySchemas", "", "<txtSchemaDesc>Plan 27 C</txtSchemaDesc>");
        oCopy.sCopySourceID = sA;
        string sC = gsSaved(oClientInfo, oCopy);
        Assert.Equal("Kasse", DataMethods.gsGetDBValue(oClientInfo, "PosDescription", "tdLiquiditySchemaPos", "SchemaID=" + sC + " AND PosID=2"));
        Assert.Equal(500m, DataMethods.gcGetDBValue(oClientInfo, "Value", "tdLiquidityManualValues", "SchemaID=" + sC + " AND PosID=2", 0m));
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, goSave("LiquiditySchemas", sA, "<txtSchemaDesc>Plan 27 A2</txtSchemaDesc>", "<DlgParams><txtSchemaDesc>Plan 27 A</txtSchemaDesc></DlgParams>")));
        Assert.Equal("Plan 27 A2", DataMethods.gsGetDBValue(oClientInfo, "SchemaDesc", "tdLiquiditySchema", "SchemaID=" + sA));
        mRefused(oClientInfo, goSave("LiquiditySchemas", "", "<txtSchemaDesc></txtSchemaDesc>"), "Missing;SchemaDesc");
        mRefused(oClientInfo, goSave("BankImportTemplates", "", "<txtSeperator>;</txtSeperator>"), "Missing;TemplateName");

    }
}
