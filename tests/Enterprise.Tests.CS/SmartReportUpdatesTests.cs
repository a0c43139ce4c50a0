/*
 * Drives the SmartReports edit through the generic base update and the entity delete against the
 * test database, then reads the stored rows back with DataMethods to check the result. goReport
 * builds each update request, and each test opens its own session with goSession. The first test
 * saves a new report and a copy of report 9001. The second seeds two reports of its own in the
 * 3100001 range, checks which changes the update refuses, then deletes one report through its
 * entity.
 */
using static TestSession;
using System;
using System.IO;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// 098 SmartReportNew and SmartReportDelete: the SmartReports dialog's save runs the generic save
// and then SmartReportNew from their tsBaseEditUpdates rows (with the table definition of web/ie50),
// which reaches 071's report tools by name; a report's delete runs SmartReportDelete from its
// EntityDelete row.
public class SmartReportUpdatesTests
{
    /// <summary>
    /// Resolved once from the test binary's base directory four levels up into a sibling "web"
    /// folder; every request built by goReport carries it as sAppPath.
    /// </summary>
    static readonly string msAppPath = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "web"));

    /// <summary>
    /// An empty sRecordID asks for a new report and a non-empty sCopySourceID names the report to
    /// copy. Only the new values are wrapped in a Values element here, so callers must pass sOrig
    /// already wrapped or empty.
    /// </summary>
    static BaseUpdateInfo goReport(string sRecordID, string sCopySourceID, string sOrig, string sValues)
    {
        return new BaseUpdateInfo { sEditName = "SmartReports", sAppPath = msAppPath, sRecordID = sRecordID, sCopySourceID = sCopySourceID,
            sXmlOrigValues = sOrig, sXmlNewValues = "<Values>" + sValues + "</Values>" };
    }

    [Fact]
    public void NewReportGetsOwnerAndPageSettingsAndACopyTakesTheSections()
    {
        var oClientInfo = goSession();
        var oNew = goReport("", "", "", "<txtReportDesc>31-Neu</txtReportDesc>");
        // The session's error text is the assertion message, so a failed save shows what the
        // update reported.
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, oNew), oClientInfo.oErrors.sErrText());
        // sNewRecordID is only known after the save, so these reads must follow a successful
        // update.
        Assert.Equal("ADM", DataMethods.gsGetDBValue(oClientInfo, "Owner", "tdSmartReports", "ReportID=" + oNew.sNewRecordID));
        Assert.Equal("Arial, Helvetica, sans-serif", DataMethods.gsGetDBValue(oClientInfo, "FontFamily", "tdSmartReportPageSettings", "ReportID=" + oNew.sNewRecordID));

        var oCopy = goReport("", "9001", "", "<txtReportDesc>31-Kopie</txtReportDesc>");
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, oCopy), oClientInfo.oErrors.sErrText());
        // The copy is compared with report 9001's own section count rather than a fixed number, so
        // the test holds whatever sections 9001 has.
        Assert.Equal(DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdSmartReportSections", "ReportID=9001"),
            DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdSmartReportSections", "ReportID=" + oCopy.sNewRecordID));
        Assert.Equal("10pt", DataMethods.gsGetDBValue(oClientInfo, "FontSize", "tdSmartReportPageSettings", "ReportID=" + oCopy.sNewRecordID));
    }

    [Fact]
    public void StandardReportAndAPublicReportsOwnerAreNotChangedButTheDeleteRuns()
    {
        var oClientInfo = goSession();
        // Both ID ranges are cleared before the inserts so a rerun does not hit duplicate keys.
        DataMethods2.glDBDelete(oClientInfo, "tdStandardSmartReports", "ReportID BETWEEN 3100001 AND 3100002");
        DataMethods2.glDBDelete(oClientInfo, "tdSmartReports", "ReportID BETWEEN 3100001 AND 3100002");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSmartReports (ReportID, ReportDesc, Owner) VALUES (3100001, '31-Standard', '*'), (3100002, '31-Offen', '*')");
        // Only 3100001 is marked standard; 3100002 stays an ordinary public report with owner '*'.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdStandardSmartReports (ReportID) VALUES (3100001)");

        // Original and new values are identical, so the refusal comes from the report being
        // standard, not from a change.
        Assert.False(BaseUpdateData.gbBaseUpdate(oClientInfo, goReport("3100001", "", "<Values><txtReportDesc>31-Standard</txtReportDesc></Values>", "<txtReportDesc>31-Standard</txtReportDesc>")));
        Assert.Contains("Standard (System) Bericht", oClientInfo.oErrors.sErrText());

        // A user who is no admin cannot give a public report an owner.
        var oEmployee = goSession("wf00000000-0000-0000-0000-000000000009");
        Assert.False(BaseUpdateData.gbBaseUpdate(oEmployee, goReport("3100002", "", "<Values><txtReportDesc>31-Offen</txtReportDesc><txtOwner>*</txtOwner></Values>",
            "<txtReportDesc>31-Offen</txtReportDesc><txtOwner>EMP</txtOwner>")));
        Assert.Contains("Nur der System-Administrator darf einen Besitzer bestimmen", oEmployee.oErrors.sErrText());
        // Read through the admin session to show the refused update left the owner at '*'.
        Assert.Equal("*", DataMethods.gsGetDBValue(oClientInfo, "Owner", "tdSmartReports", "ReportID=3100002"));
        // The admin can.
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, goReport("3100002", "", "<Values><txtReportDesc>31-Offen</txtReportDesc><txtOwner>*</txtOwner></Values>",
            "<txtReportDesc>31-Offen</txtReportDesc><txtOwner>EMP</txtOwner>")), oClientInfo.oErrors.sErrText());
        Assert.Equal("EMP", DataMethods.gsGetDBValue(oClientInfo, "Owner", "tdSmartReports", "ReportID=3100002"));

        string sMsg = "";
        // sMsg receives the delete's message and is shown if the delete fails.
        Assert.True(EntitiesT.gbDeleteEntity(oClientInfo, "SmartReports", 3100002, ref sMsg), sMsg);
        Assert.False(DataMethods.gbDBExists(oClientInfo, "ReportID", "tdSmartReports", "ReportID=3100002"));
    }
}
