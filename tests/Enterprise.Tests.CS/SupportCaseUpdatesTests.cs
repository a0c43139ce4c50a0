/*
 * Runs three saves through BaseUpdateData.gbBaseUpdate on one session and checks each one by
 * reading tdSupportCases directly: first a create, then an edit of the record that create
 * returned, then an update of an ID that has no row.
 */
using static TestSession;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using Xunit;

// 097 SupportCases: the support case dialog's save through its tsBaseEditUpdates row: a new case
// gets its ID, an edit writes the changed values and clears a field the dialog left out, a case
// that is not there is refused.
public class SupportCaseUpdatesTests
{
    /// <summary>
    /// Builds the update request for the SupportCases edit. An empty record ID with empty original
    /// values stands for a new record, and sValues is wrapped in a Values element, so callers pass
    /// only the field elements.
    /// </summary>
    static BaseUpdateInfo goCase(string sRecordID, string sOrig, string sValues)
    {
        return new BaseUpdateInfo { sEditName = "SupportCases", sRecordID = sRecordID, sXmlOrigValues = sOrig, sXmlNewValues = "<Values>" + sValues + "</Values>" };
    }

    [Fact]
    public void SupportCaseIsCreatedEditedAndAnUnknownOneRefused()
    {
        var oClientInfo = goSession();
        var oNew = goCase("", "", "<txtCaseNumber>SC-31-1</txtCaseNumber><txtCaseDesc>Drucker 31</txtCaseDesc><txtCaseState>1</txtCaseState>");
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, oNew), oClientInfo.oErrors.sErrText());
        // The created ID comes back in sNewRecordID. int.Parse throws if it is not numeric, so the
        // where clause can only ever hold a number.
        string sClause = "CaseID=" + int.Parse(oNew.sNewRecordID);
        Assert.Equal("Drucker 31", DataMethods.gsGetDBValue(oClientInfo, "CaseDesc", "tdSupportCases", sClause));
        Assert.Equal(1, DataMethods.glGetDBValue(oClientInfo, "CaseState", "tdSupportCases", sClause));

        var oEdit = goCase(oNew.sNewRecordID, "<Values><txtCaseNumber>SC-31-1</txtCaseNumber><txtCaseDesc>Drucker 31</txtCaseDesc><txtCaseState>1</txtCaseState></Values>",
            "<txtCaseDesc>Scanner 31</txtCaseDesc><txtCaseState>2</txtCaseState>");
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, oEdit), oClientInfo.oErrors.sErrText());
        Assert.Equal("Scanner 31", DataMethods.gsGetDBValue(oClientInfo, "CaseDesc", "tdSupportCases", sClause));
        Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "CaseState", "tdSupportCases", sClause));
        // The original values held txtCaseNumber but the new ones leave it out, so the save is
        // expected to store an empty CaseNumber rather than keep the old one.
        Assert.Equal("", DataMethods.gsGetDBValue(oClientInfo, "CaseNumber", "tdSupportCases", sClause));

        // No record 3199999 exists, so the update must fail, and the next line checks that it did
        // not create one.
        Assert.False(BaseUpdateData.gbBaseUpdate(oClientInfo, goCase("3199999", "", "<txtCaseDesc>Fehlt</txtCaseDesc>")));
        Assert.False(DataMethods.gbDBExists(oClientInfo, "CaseID", "tdSupportCases", "CaseID=3199999"));
    }
}
