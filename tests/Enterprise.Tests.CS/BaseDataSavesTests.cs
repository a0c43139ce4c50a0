/*
 * Tests that the base-data save BaseUpdateData.gbBaseUpdate writes order states and position
 * texts, and that it refuses bad descriptions, using the test session's database. Each test first
 * calls goOwnIDs, then deletes rows left by earlier runs by their description prefix. It saves two
 * new records with goSave and gsSaved, reads the stored columns back by the returned IDs, and ends
 * with mRefused on a save whose description is taken or empty. Every save here passes an empty
 * record ID, and each accepted save returns a new record ID.
 */
using static TestSession;
using System.IO;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// The save plug-ins of base-data dialogs (101) run through their
// tsBaseEditUpdates rows, each on two new records and once with a field it checks left empty.
public class BaseDataSavesTests
{
    /// <summary>
    /// Folder under the temp directory, handed as the application path to every save in this class;
    /// nothing here creates it.
    /// </summary>
    static readonly string msAppPath = Path.Combine(Path.GetTempPath(), "BaseDataSavesTests");

    static ClientInfo goOwnIDs()
    {
        var oClientInfo = goSession();
        // Runs before each test's deletes and saves, on the tables the two tests write plus
        // tdImpersonalAccounts and tdUserLanguages.
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdPurchaseOrderStates", "tdSalesOrderStates", "tdOrderPosTexts", "tdImpersonalAccounts", "tdUserLanguages");
        return oClientInfo;
    }

    static BaseUpdateInfo goSave(string sEdit, string sRecordID, string sValues, string sOrig = "<DlgParams/>")
    {
        // sValues gets the DlgParams root, so "<txtStateDesc>X</txtStateDesc>" becomes
        // "<DlgParams><txtStateDesc>X</txtStateDesc></DlgParams>"; the original values default to
        // an empty DlgParams.
        return new BaseUpdateInfo { sEditName = sEdit, sAppPath = msAppPath, sRecordID = sRecordID, sXmlOrigValues = sOrig,
            sXmlNewValues = "<DlgParams>" + sValues + "</DlgParams>" };
    }

    static void mRefused(ClientInfo oClientInfo, BaseUpdateInfo oSave, string sMessage)
    {
        // Clearing before the save limits the Contains check to this save's messages; clearing
        // after keeps the refusal text out of the next gsSaved failure message.
        oClientInfo.oErrors.bClear();
        Assert.False(BaseUpdateData.gbBaseUpdate(oClientInfo, oSave));
        Assert.Contains(sMessage, oClientInfo.oErrors.sErrText());
        oClientInfo.oErrors.bClear();
    }

    static string gsSaved(ClientInfo oClientInfo, BaseUpdateInfo oSave)
    {
        // The error text is the assertion message, so a failed save shows its reason.
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, oSave), oClientInfo.oErrors.sErrText());
        // An accepted insert must fill sNewRecordID, which the tests use in their WHERE clauses.
        Assert.NotEqual("", oSave.sNewRecordID);
        return oSave.sNewRecordID;
    }

    // 101 OrderStates: the edit name picks purchase or sales states; a description is needed
    // and may not be taken.
    [Fact]
    public void OrderStateSaveWritesTheStatesOfItsEditAndRefusesATakenOrMissingDescription()
    {
        var oClientInfo = goOwnIDs();
        // Both tables are cleared by the 'Status 27%' prefix so the first two saves do not find
        // their descriptions taken.
        DataMethods2.glDBDelete(oClientInfo, "tdPurchaseOrderStates", "StateDesc LIKE 'Status 27%'");
        DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderStates", "StateDesc LIKE 'Status 27%'");
        string sPurchase = gsSaved(oClientInfo, goSave("BasePurchaseOrderStates", "", "<txtStateDesc>Status 27 A</txtStateDesc><chkTransformLock>-1</chkTransformLock>"));
        string sSales = gsSaved(oClientInfo, goSave("BaseSalesOrderStates", "", "<txtStateDesc>Status 27 B</txtStateDesc><chkProductPlanningLock>-1</chkProductPlanningLock>"));
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "TransformLock", "tdPurchaseOrderStates", "StateID=" + sPurchase));
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "ProductPlanningLock", "tdSalesOrderStates", "StateID=" + sSales));
        // The purchase state's description must not reach the sales table, which shows that the
        // edit name picks the table.
        Assert.False(DataMethods.gbDBExists(oClientInfo, "StateID", "tdSalesOrderStates", "StateDesc='Status 27 A'"));
        // The same description again in the same edit is refused with a message containing
        // "bereits".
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
        // Builds the first master page: a nested DlgParams holding the description, fixed group
        // G27 and the text as CDATA; goSave then adds the outer DlgParams.
        string Page(string sDesc, string sText) => "<txtXmlMasterPage1><DlgParams><txtTextDesc>" + sDesc + "</txtTextDesc><cboTextGroup>G27</cboTextGroup><![CDATA[" + sText + "]]></DlgParams></txtXmlMasterPage1>";
        string sFirst = gsSaved(oClientInfo, goSave("PosTexts", "", Page("Text 27 A", "Lieferung frei Haus")));
        string sSecond = gsSaved(oClientInfo, goSave("PosTexts", "", Page("Text 27 B", "Zahlbar sofort")));
        // Two inserts must get different IDs.
        Assert.NotEqual(sFirst, sSecond);
        Assert.Equal("Lieferung frei Haus", DataMethods.gsGetDBValue(oClientInfo, "TextContent", "tdOrderPosTexts", "TextID=" + sFirst));
        Assert.Equal("G27", DataMethods.gsGetDBValue(oClientInfo, "TextGroup", "tdOrderPosTexts", "TextID=" + sSecond));
        // An empty description is refused even when the text is present.
        mRefused(oClientInfo, goSave("PosTexts", "", Page("", "ohne")), "Bezeichnung");
    }

}
