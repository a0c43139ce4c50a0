/*
 * Saves dialogs through BaseEditPage.gsSave against the host that AspSystemTests.WebApp starts,
 * and checks the rows the saves leave behind. msSave wraps the new and the original values in
 * DlgParams. An empty record ID means a new record, and a copy source ID makes the record a copy.
 * A save answers "OK;" with the record's ID or "ERROR;" with a message, and gsID takes the ID out
 * of an OK answer. Each test deletes its rows by a name or ID pattern before it starts, and again
 * at the end or in finally. The tests that switch general properties on clear them in finally, so
 * later tests see the defaults again.
 */
using static TestSession;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// Dialogs whose save plug-ins load their table definitions by their own paths (021 Plannings,
// 094 Liquidity and ImportTemplates, 097 ReminderLevels and Documents), and the dialogs of 104's
// CRM events and 105's opportunities and projects (the generic save, then the plug-in), saved
// through BaseEditMain.aspx with the table definitions of web/ie50: two new records each, and one
// refused for a field the save checks.
public class BaseDataPagesTests : IClassFixture<AspSystemTests.WebApp>
{
    readonly AspSystemTests.WebApp moApp;

    public BaseDataPagesTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    /// <summary>
    /// sOrig holds the values before editing and stays empty for a new record. For example,
    /// msSave("X", "", "&lt;a&gt;1&lt;/a&gt;") posts
    /// "&lt;DlgParams&gt;&lt;a&gt;1&lt;/a&gt;&lt;/DlgParams&gt;" with
    /// "&lt;DlgParams&gt;&lt;/DlgParams&gt;" as the original.
    /// </summary>
    string msSave(string sEdit, string sRecordID, string sValues, string sOrig = "", string sCopySourceID = "")
    {
        return BaseEditPage.gsSave(moApp, sEdit, 0, sRecordID, "<DlgParams>" + sOrig + "</DlgParams>", "<DlgParams>" + sValues + "</DlgParams>", sCopySourceID);
    }

    // 021 Plannings: a new planning is created (121's glCreatePlanning) and takes the page's
    // other values; one without a description is refused.
    [Fact]
    public void ResourcePlanningSaveCreatesPlanningsWithTheirValues()
    {
        var oClientInfo = goSession();
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdResourcePlannings");
        // Removes plannings left by earlier runs, found by their description prefix.
        DataMethods2.glDBDelete(oClientInfo, "tdResourcePlannings", "PlanningDesc LIKE 'Plan 27%'");
        string sFirst = BaseEditPage.gsID(msSave("ResourcePlannings", "", "<txtPlanningDesc>Plan 27 A</txtPlanningDesc><cboPlanningTypeID>2</cboPlanningTypeID><txtPlanningNumber>PL-27</txtPlanningNumber>"));
        // The second planning gives only a description; its type and number are left out.
        string sSecond = BaseEditPage.gsID(msSave("ResourcePlannings", "", "<txtPlanningDesc>Plan 27 B</txtPlanningDesc>"));
        Assert.NotEqual(sFirst, sSecond);
        Assert.Equal("Plan 27 A", DataMethods.gsGetDBValue(oClientInfo, "PlanningDesc", "tdResourcePlannings", "PlanningID=" + sFirst));
        Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "PlanningTypeID", "tdResourcePlannings", "PlanningID=" + sFirst));
        Assert.Equal("PL-27", DataMethods.gsGetDBValue(oClientInfo, "PlanningNumber", "tdResourcePlannings", "PlanningID=" + sFirst));
        // Without txtPlanningDesc the save is refused with the exact message.
        Assert.Equal("ERROR;Bitte geben Sie eine Bezeichnung an.", msSave("ResourcePlannings", "", "<cboPlanningTypeID>2</cboPlanningTypeID>"));
        DataMethods2.glDBDelete(oClientInfo, "tdResourcePlannings", "PlanningDesc LIKE 'Plan 27%'");
    }

    // 094 Liquidity and ImportTemplates save their own tables (a name is needed); a copied schema
    // takes its positions and manual values.
    [Fact]
    public void LiquiditySchemaAndBankImportTemplateSaves()
    {
        var oClientInfo = goSession();
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdLiquiditySchema", "tdImportTemplates");
        // The condition is reused for both child tables, which are cleared before the schemas they
        // point to.
        string sSchemas = "SchemaID IN (SELECT SchemaID FROM tdLiquiditySchema WHERE SchemaDesc LIKE 'Plan 27%')";
        DataMethods2.glDBDelete(oClientInfo, "tdLiquidityManualValues", sSchemas);
        DataMethods2.glDBDelete(oClientInfo, "tdLiquiditySchemaPos", sSchemas);
        DataMethods2.glDBDelete(oClientInfo, "tdLiquiditySchema", "SchemaDesc LIKE 'Plan 27%'");
        DataMethods2.glDBDelete(oClientInfo, "tdImportTemplates", "TemplateName LIKE 'Bank 27%'");
        // Each pass saves one schema and one template, named A and then B.
        foreach (string sNo in new[] { "A", "B" })
        {
            string sSchema = BaseEditPage.gsID(msSave("LiquiditySchemas", "", "<txtSchemaDesc>Plan 27 " + sNo + "</txtSchemaDesc>"));
            Assert.Equal("ADM", DataMethods.gsGetDBValue(oClientInfo, "CreationUser", "tdLiquiditySchema", "SchemaID=" + sSchema));
            // The checkbox value -1 is stored as -1 in ContainsHeader.
            string sTemplate = BaseEditPage.gsID(msSave("BankImportTemplates", "", "<txtTemplateName>Bank 27 " + sNo + "</txtTemplateName><txtSeperator>;</txtSeperator><chkContainsHeader>-1</chkContainsHeader>"));
            Assert.Equal(";", DataMethods.gsGetDBValue(oClientInfo, "Seperator", "tdImportTemplates", "TemplateID=" + sTemplate));
            Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "ContainsHeader", "tdImportTemplates", "TemplateID=" + sTemplate));
        }
        string sA = DataMethods.gsGetDBValue(oClientInfo, "SchemaID", "tdLiquiditySchema", "SchemaDesc='Plan 27 A'");
        // Schema A gets two positions, and position 2 gets a manual value of 500.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdLiquiditySchemaPos (PosID, SchemaID, PosIndex, PosDescription) VALUES (1, " + sA + ", 1, 'Bank'), (2, " + sA + ", 2, 'Kasse')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdLiquidityManualValues (SchemaID, PosID, Value, Description) VALUES (" + sA + ", 2, 500, 'Bestand')");
        // Saved with A as the copy source, schema C gets A's positions and manual value under the
        // same position IDs.
        string sC = BaseEditPage.gsID(msSave("LiquiditySchemas", "", "<txtSchemaDesc>Plan 27 C</txtSchemaDesc>", "", sA));
        Assert.Equal("Kasse", DataMethods.gsGetDBValue(oClientInfo, "PosDescription", "tdLiquiditySchemaPos", "SchemaID=" + sC + " AND PosID=2"));
        Assert.Equal(500m, DataMethods.gcGetDBValue(oClientInfo, "Value", "tdLiquidityManualValues", "SchemaID=" + sC + " AND PosID=2", 0m));
        // Editing A with its record ID and its original values answers OK with A's own ID, and the
        // new description is stored.
        Assert.Equal("OK;" + sA, msSave("LiquiditySchemas", sA, "<txtSchemaDesc>Plan 27 A2</txtSchemaDesc>", "<txtSchemaDesc>Plan 27 A</txtSchemaDesc>"));
        Assert.Equal("Plan 27 A2", DataMethods.gsGetDBValue(oClientInfo, "SchemaDesc", "tdLiquiditySchema", "SchemaID=" + sA));
        // An empty description fails the table definition's required check, and the answer names
        // the table and the field.
        Assert.Equal("ERROR;Fehler beim Speichern (tdLiquiditySchema): Missing;SchemaDesc", msSave("LiquiditySchemas", "", "<txtSchemaDesc></txtSchemaDesc>"));
        // Here TemplateName is not posted at all, and the same check refuses it.
        Assert.Equal("ERROR;Fehler beim Speichern (tdImportTemplates): Missing;TemplateName", msSave("BankImportTemplates", "", "<txtSeperator>;</txtSeperator>"));
        DataMethods2.glDBDelete(oClientInfo, "tdLiquidityManualValues", sSchemas);
        DataMethods2.glDBDelete(oClientInfo, "tdLiquiditySchemaPos", sSchemas);
        DataMethods2.glDBDelete(oClientInfo, "tdLiquiditySchema", "SchemaDesc LIKE 'Plan 27%'");
        DataMethods2.glDBDelete(oClientInfo, "tdImportTemplates", "TemplateName LIKE 'Bank 27%'");
    }

    // 097 ReminderLevels: a level number once per reminder condition and not beyond the
    // condition's highest level; a level saved as the copy of another takes its texts.
    [Fact]
    public void ReminderLevelSaveRefusesATakenLevelAndOneBeyondTheConditionsMaximumAndCopiesTexts()
    {
        var oClientInfo = goSession();
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdReminderLevels");
        // Texts and levels are deleted before their condition.
        DataMethods2.glDBDelete(oClientInfo, "tdReminderTexts", "LevelID IN (SELECT LevelID FROM tdReminderLevels WHERE ReminderCondition=2700001)");
        DataMethods2.glDBDelete(oClientInfo, "tdReminderLevels", "ReminderCondition=2700001");
        DataMethods2.glDBDelete(oClientInfo, "tdReminderConditions", "ConditionID=2700001");
        // A condition that allows at most level 2.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdReminderConditions (ConditionID, MaxReminderLevel) VALUES (2700001, 2)");
        // Builds a level's fields: its number, the test condition and a fee of 5.
        string Level(string sNumber) => "<txtLevelNumber>" + sNumber + "</txtLevelNumber><cboReminderCondition>2700001</cboReminderCondition><txtReminderFee>5</txtReminderFee>";
        string sFirst = BaseEditPage.gsID(msSave("ReminderLevels", "", Level("1")));
        Assert.Equal(5m, DataMethods.gcGetDBValue(oClientInfo, "ReminderFee", "tdReminderLevels", "LevelID=" + sFirst));
        // A text for level 1, which the copy below must take over.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdReminderTexts (LevelID, LanguageID, ReminderText) VALUES (" + sFirst + ", 'DE', 'Bitte zahlen Sie.')");
        // Level 2 is saved with level 1 as its copy source.
        string sSecond = BaseEditPage.gsID(msSave("ReminderLevels", "", Level("2"), "", sFirst));
        Assert.Equal("Bitte zahlen Sie.", DataMethods.gsGetDBValue(oClientInfo, "ReminderText", "tdReminderTexts", "LevelID=" + sSecond));
        // The condition has exactly the two levels saved above.
        Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdReminderLevels", "ReminderCondition=2700001"));
        // Level 2 is taken, level 3 is beyond the maximum of 2, and "x" is not made of digits;
        // each is refused with its own message.
        Assert.Contains("Die Mahnstufe ist bereits vergeben", msSave("ReminderLevels", "", Level("2")));
        Assert.Contains("max. 2", msSave("ReminderLevels", "", Level("3")));
        Assert.Equal("ERROR;Als Mahnstufen sind nur Ziffern zugelassen", msSave("ReminderLevels", "", Level("x")));
        DataMethods2.glDBDelete(oClientInfo, "tdReminderTexts", "LevelID IN (SELECT LevelID FROM tdReminderLevels WHERE ReminderCondition=2700001)");
        DataMethods2.glDBDelete(oClientInfo, "tdReminderLevels", "ReminderCondition=2700001");
        DataMethods2.glDBDelete(oClientInfo, "tdReminderConditions", "ConditionID=2700001");
    }

    // 097 Documents: a new document needs a description and takes the page's further fields; an
    // edited one is saved by its table definition and, marked for all divisions, leaves its own.
    [Fact]
    public void DocumentSaveAddsDocumentsWithTheirFieldsAndRefusesOneWithoutDescription()
    {
        var oClientInfo = goSession();
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdDocuments");
        string sDocuments = "DocumentID IN (SELECT DocumentID FROM tdDocuments WHERE DocumentDesc LIKE 'Dokument 27%')";
        DataMethods2.glDBDelete(oClientInfo, "tdDocumentsUserSettings", sDocuments);
        DataMethods2.glDBDelete(oClientInfo, "tdDocuments", "DocumentDesc LIKE 'Dokument 27%'");
        // The first document gives a path, a group, a version text and the favourite flag.
        string sFirst = BaseEditPage.gsID(msSave("Documents", "", "<txtDocumentDesc>Dokument 27 A</txtDocumentDesc><txtDocumentPath>c:/docs/a27.pdf</txtDocumentPath>" +
            "<cboDocumentGroup>Verträge</cboDocumentGroup><txtVersionText>erste Fassung</txtVersionText><chkIsMyFavorit>-1</chkIsMyFavorit>"));
        string sSecond = BaseEditPage.gsID(msSave("Documents", "", "<txtDocumentDesc>Dokument 27 B</txtDocumentDesc><txtDocumentPath>c:/docs/b27.txt</txtDocumentPath>"));
        Assert.NotEqual(sFirst, sSecond);
        Assert.Equal("Verträge", DataMethods.gsGetDBValue(oClientInfo, "DocumentGroup", "tdDocuments", "DocumentID=" + sFirst));
        Assert.Equal("erste Fassung", DataMethods.gsGetDBValue(oClientInfo, "VersionText", "tdDocuments", "DocumentID=" + sFirst));
        // The favourite flag is stored in tdDocumentsUserSettings, not in tdDocuments. The second
        // document sets no flag and gets no settings row.
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "IsMyFavorit", "tdDocumentsUserSettings", "DocumentID=" + sFirst));
        Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdDocumentsUserSettings", "DocumentID=" + sSecond));

        // The second document is moved to division 3 directly in the database before it is edited.
        DataMethods2.glDBUpdate(oClientInfo, "tdDocuments", "DivisionNr=3", "DocumentID=" + sSecond);
        // chkConvertedDivisionNr goes from 0 to -1, which stores DivisionNr 0 for the edited
        // document.
        Assert.Equal("OK;" + sSecond, msSave("Documents", sSecond, "<txtDocumentDesc>Dokument 27 C</txtDocumentDesc><chkConvertedDivisionNr>-1</chkConvertedDivisionNr>",
            "<txtDocumentDesc>Dokument 27 B</txtDocumentDesc><chkConvertedDivisionNr>0</chkConvertedDivisionNr>"));
        Assert.Equal("Dokument 27 C", DataMethods.gsGetDBValue(oClientInfo, "DocumentDesc", "tdDocuments", "DocumentID=" + sSecond));
        Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "DivisionNr", "tdDocuments", "DocumentID=" + sSecond, 9));

        // A document without a description is refused with a message that names the field.
        Assert.Contains("Bezeichnung", msSave("Documents", "", "<txtDocumentPath>c:/docs/c27.pdf</txtDocumentPath>"));
        DataMethods2.glDBDelete(oClientInfo, "tdDocumentsUserSettings", sDocuments);
        DataMethods2.glDBDelete(oClientInfo, "tdDocuments", "DocumentDesc LIKE 'Dokument 27%'");
    }

    // 104 UpdateCRMEvents: after the generic save of the event, its short and long descriptions,
    // the texts (CDATA) of the dialog's master pages 2 and 3.
    [Fact]
    public void CRMEventSaveStoresTheEventAndItsDescriptions()
    {
        var oClientInfo = goSession();
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdCRMEvents");
        DataMethods2.glDBDelete(oClientInfo, "tdCRMEvents", "CRMEventName LIKE 'Messe 35%'");
        // Builds an event's fields: name, the city Ulm, and master pages 2 and 3, each with its
        // own DlgParams holding a CDATA text. Page 2's text becomes the short description, and
        // page 3's text, "Programm " plus the same word, becomes the long one.
        string Event(string sName, string sShort) => "<txtCRMEventName>" + sName + "</txtCRMEventName><txtCRMEventCity>Ulm</txtCRMEventCity>" +
            "<txtXmlMasterPage2><DlgParams><![CDATA[" + sShort + "]]></DlgParams></txtXmlMasterPage2><txtXmlMasterPage3><DlgParams><![CDATA[Programm " + sShort + "]]></DlgParams></txtXmlMasterPage3>";
        string sFirst = BaseEditPage.gsID(msSave("CRMEvents", "", Event("Messe 35 A", "Frühjahr")));
        string sSecond = BaseEditPage.gsID(msSave("CRMEvents", "", Event("Messe 35 B", "Herbst")));
        Assert.NotEqual(sFirst, sSecond);
        Assert.Equal("Ulm", DataMethods.gsGetDBValue(oClientInfo, "CRMEventCity", "tdCRMEvents", "CRMEventID=" + sFirst));
        Assert.Equal("Frühjahr", DataMethods.gsGetDBValue(oClientInfo, "CRMEventDescShort", "tdCRMEvents", "CRMEventID=" + sFirst));
        Assert.Equal("Programm Herbst", DataMethods.gsGetDBValue(oClientInfo, "CRMEventDescLong", "tdCRMEvents", "CRMEventID=" + sSecond));
        // An empty name fails the table definition's check for tdCRMEvents.
        Assert.Equal("ERROR;Fehler beim Speichern (tdCRMEvents): Missing;CRMEventName", msSave("CRMEvents", "", Event("", "ohne")));
        DataMethods2.glDBDelete(oClientInfo, "tdCRMEvents", "CRMEventName LIKE 'Messe 35%'");
    }

    // 105 BaseOpportunity: after the generic save, the competitors' prices, order chances and notes
    // of the dialog's master page 3; a completed opportunity (SalesOpportunitiesCompleteOrderOnOpp)
    // completes its order.
    [Fact]
    public void OpportunitySaveStoresTheCompetitorsPricesAndCompletesTheOrder()
    {
        var oClientInfo = goSession();
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdSalesOpportunities");
        DataMethods2.glDBDelete(oClientInfo, "tdOpportunityCompetitors", "OpportunityID IN (SELECT OpportunityID FROM tdSalesOpportunities WHERE OpportunityDesc LIKE 'Chance 35%')");
        DataMethods2.glDBDelete(oClientInfo, "tdSalesOpportunities", "OpportunityDesc LIKE 'Chance 35%'");
        DataMethods2.glDBDelete(oClientInfo, "tdSalesOrders", "OrderID=3500001");
        // An order that is not yet completed, so that completing the opportunity shows on it.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSalesOrders (OrderID, OrderType, OrderCompleted) VALUES (3500001, 2, 0)");
        // With this property at -1, completing an opportunity completes its order.
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "SalesOpportunitiesCompleteOrderOnOpp", -1);
        try
        {
            // The first opportunity is linked to the seeded order; the second has none.
            string sFirst = BaseEditPage.gsID(msSave("SalesOpportunities", "", "<txtOpportunityDesc>Chance 35 A</txtOpportunityDesc><txtOrderID>3500001</txtOrderID>"));
            string sSecond = BaseEditPage.gsID(msSave("SalesOpportunities", "", "<txtOpportunityDesc>Chance 35 B</txtOpportunityDesc>"));
            Assert.NotEqual(sFirst, sSecond);
            Assert.Equal(3500001, DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdSalesOpportunities", "OpportunityID=" + sFirst));

            // Two competitors, 9 and 8, for the first opportunity.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdOpportunityCompetitors (OpportunityID, CompetitorID) VALUES (" + sFirst + ", 9), (" + sFirst + ", 8)");
            // The edit sets chkCompleted from 0 to -1 and posts competitor 9's fields on master
            // page 3, each suffixed with the competitor ID. "12,50" is a German decimal number and
            // is stored as 12.5.
            Assert.Equal("OK;" + sFirst, msSave("SalesOpportunities", sFirst, "<txtOpportunityDesc>Chance 35 A</txtOpportunityDesc><chkCompleted>-1</chkCompleted>" +
                "<txtXmlMasterPage3><DlgParams><txtPrice_9>12,50</txtPrice_9><GetOrder_9>-1</GetOrder_9><txtMemoText_9>billiger</txtMemoText_9></DlgParams></txtXmlMasterPage3>",
                "<txtOpportunityDesc>Chance 35 A</txtOpportunityDesc><chkCompleted>0</chkCompleted>"));
            string sCompetitor = "OpportunityID=" + sFirst + " AND CompetitorID=";
            Assert.Equal(12.5m, DataMethods.gcGetDBValue(oClientInfo, "CompetitorPrice", "tdOpportunityCompetitors", sCompetitor + "9"));
            Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "GetOrder", "tdOpportunityCompetitors", sCompetitor + "9"));
            Assert.Equal("billiger", DataMethods.gsGetDBValue(oClientInfo, "MemoText", "tdOpportunityCompetitors", sCompetitor + "9"));
            // Competitor 8 got no fields, so its price reads 0.
            Assert.Equal(0m, DataMethods.gcGetDBValue(oClientInfo, "CompetitorPrice", "tdOpportunityCompetitors", sCompetitor + "8"));
            // Completing the opportunity marked the linked order as completed.
            Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "OrderCompleted", "tdSalesOrders", "OrderID=3500001"));

            Assert.Equal("ERROR;Fehler beim Speichern (tdSalesOpportunities): Missing;OpportunityDesc", msSave("SalesOpportunities", "", "<txtOrderID>3500001</txtOrderID>"));
        }
        finally
        {
            // Runs also after a failed assert, so the property and the test rows do not reach
            // other tests.
            GeneralProperties.gbClearGeneralProperty(oClientInfo, "SalesOpportunitiesCompleteOrderOnOpp");
            DataMethods2.glDBDelete(oClientInfo, "tdOpportunityCompetitors", "OpportunityID IN (SELECT OpportunityID FROM tdSalesOpportunities WHERE OpportunityDesc LIKE 'Chance 35%')");
            DataMethods2.glDBDelete(oClientInfo, "tdSalesOpportunities", "OpportunityDesc LIKE 'Chance 35%'");
            DataMethods2.glDBDelete(oClientInfo, "tdSalesOrders", "OrderID=3500001");
        }
    }

    // 105 BaseProject: after the generic save, a project saved as the copy of another takes its
    // order positions (Projects_CopyProjectOrderPos), new and not yet calculated; a completed project
    // completes its open opportunities with the value of SalesOpportunitiesCompleteOppsOnProject.
    [Fact]
    public void ProjectSaveCopiesTheOrderPositionsAndCompletesTheOpportunities()
    {
        var oClientInfo = goSession();
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdProjects", "tdProjectOrderPos");
        string sProjects = "ProjectID IN (SELECT ProjectID FROM tdProjects WHERE ProjectNumber LIKE 'PR35-%')";
        DataMethods2.glDBDelete(oClientInfo, "tdProjectOrderPos", sProjects);
        DataMethods2.glDBDelete(oClientInfo, "tdSalesOpportunities", "OpportunityID=3500001");
        DataMethods2.glDBDelete(oClientInfo, "tdProjects", "ProjectNumber LIKE 'PR35-%'");
        // Copying a project copies its order positions, and completing a project sets its open
        // opportunities' Completed to 2.
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "Projects_CopyProjectOrderPos", -1);
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "SalesOpportunitiesCompleteOppsOnProject", 2);
        try
        {
            string sFirst = BaseEditPage.gsID(msSave("Projects", "", "<txtProjectNumber>PR35-1</txtProjectNumber><txtMatchcode>Projekt 35</txtMatchcode>"));
            // One order position of the first project, linked to an order and marked as
            // calculated.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProjectOrderPos (ProjectOrderPosID, ProjectID, OrderID, ProductID, Quantity, Price, IsCalculated) VALUES (3500001, " +
                sFirst + ", 6601, 9471, 4, 2.5, -1)");
            // Saved with the first project as its copy source, PR35-2 gets the position with
            // quantity 4, but with IsCalculated 0 and OrderID 0.
            string sCopy = BaseEditPage.gsID(msSave("Projects", "", "<txtProjectNumber>PR35-2</txtProjectNumber><txtMatchcode>Kopie 35</txtMatchcode>", "", sFirst));
            Assert.Equal("Kopie 35", DataMethods.gsGetDBValue(oClientInfo, "Matchcode", "tdProjects", "ProjectID=" + sCopy));
            Assert.Equal(4m, DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdProjectOrderPos", "ProjectID=" + sCopy + " AND ProductID=9471"));
            Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "IsCalculated", "tdProjectOrderPos", "ProjectID=" + sCopy, 9));
            Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdProjectOrderPos", "ProjectID=" + sCopy, 9));

            // An open opportunity of the copied project.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSalesOpportunities (OpportunityID, OpportunityDesc, ProjectID, Completed) VALUES (3500001, 'Chance 35', " + sCopy + ", 0)");
            // Completing the project, with chkIsCompleted going from 0 to -1, sets the
            // opportunity's Completed to the property's value 2.
            Assert.Equal("OK;" + sCopy, msSave("Projects", sCopy, "<txtProjectNumber>PR35-2</txtProjectNumber><chkIsCompleted>-1</chkIsCompleted>",
                "<txtProjectNumber>PR35-2</txtProjectNumber><chkIsCompleted>0</chkIsCompleted>"));
            Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "Completed", "tdSalesOpportunities", "OpportunityID=3500001"));

            // Without a project number the table definition's check refuses the save.
            Assert.Equal("ERROR;Fehler beim Speichern (tdProjects): Missing;ProjectNumber", msSave("Projects", "", "<txtMatchcode>ohne Nummer</txtMatchcode>"));
        }
        finally
        {
            GeneralProperties.gbClearGeneralProperty(oClientInfo, "Projects_CopyProjectOrderPos");
            GeneralProperties.gbClearGeneralProperty(oClientInfo, "SalesOpportunitiesCompleteOppsOnProject");
            DataMethods2.glDBDelete(oClientInfo, "tdProjectOrderPos", sProjects);
            DataMethods2.glDBDelete(oClientInfo, "tdSalesOpportunities", "OpportunityID=3500001");
            DataMethods2.glDBDelete(oClientInfo, "tdProjects", "ProjectNumber LIKE 'PR35-%'");
        }
    }
}
