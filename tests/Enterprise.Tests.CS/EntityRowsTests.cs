/*
 * The test seeds two employee rows and one representative row, each pointing at an address whose
 * Matchcode is the text the reports are expected to show. It then checks report titles and
 * captions for those IDs and for IDs that have no row. Next it files two HTML documents and asks,
 * through the second session, whether that session may open each of them. All seeded rows are
 * removed before seeding and again in the finally block, so a run that stopped midway does not
 * leave duplicate keys behind.
 */
using static TestSession;
using dorrador.FrontendApp.Print;
using dorrador.Sys.Data;
using dorrador.Sys.Document;
using Xunit;

// The tsEntities rows as the code reads them: reports created from their tsReportingPage rows
// describe an employee and a representative by their address (158 Entities, DescriptionTable), an
// unknown one by nothing; a private document that 066 files for a user group (approvals under entity
// 6000) is open to that group's member through 009 DocPermissions (the Documents entity's number).
public class EntityRowsTests
{
    [Fact]
    public void ReportsDescribeTheirEntitiesAndDocumentApprovalsMeetTheirChecks()
    {
        var oClientInfo = goSession();
        // This second session, opened with its own client ID, is the only one whose document
        // rights are checked; the first session does all seeding and cleanup.
        var oEmployee = goSession("wf00000000-0000-0000-0000-000000000009");
        // The same delete batch runs before the inserts and in the finally block. The address
        // range 3636201 to 3636211 covers all three seeded addresses.
        string sDelete = "DELETE FROM tdEmployees WHERE EmployeeID BETWEEN 3636201 AND 3636202; DELETE FROM tdRepresentatives WHERE RepresentativeID=3636211; " +
            "DELETE FROM tdAddresses WHERE AddressID BETWEEN 3636201 AND 3636211";
        DataMethods2.glDBExecute(oClientInfo, sDelete);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAddresses (AddressID, Matchcode) VALUES (3636201, 'Abwesend 36'), (3636202, 'Krank 36'), (3636211, 'Vertreter 36')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdEmployees (EmployeeID, AddressID) VALUES (3636201, 3636201), (3636202, 3636202)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdRepresentatives (RepresentativeID, AddressID) VALUES (3636211, 3636211)");
        // Zero means the document was never created, and the finally block skips it.
        int lGroupDoc = 0, lOwnDoc = 0;
        try
        {
            var oAbsences = goReport(oClientInfo, "EmployeeAbsences");
            // Each entry is "ID|expected name". For example, "3636201|Abwesend 36" sends group
            // value 3636201 and expects the title to start with "Mitarbeiter: Abwesend 36;".
            // 3636299 has no employee row, so the expected prefix is "Mitarbeiter: ;".
            foreach (var s in new[] { "3636201|Abwesend 36", "3636202|Krank 36", "3636299|" })
                Assert.StartsWith("Mitarbeiter: " + s.Split('|')[1] + ";", oAbsences.gsGetRptInfoString(oClientInfo,
                    "<DlgParams><txtCalendarYear>2031</txtCalendarYear><RptGroupValue>" + s.Split('|')[0] + "</RptGroupValue></DlgParams>", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle));
            var oRepDays = goReport(oClientInfo, "TurnoverRepDays");
            Assert.StartsWith("Tagesumsatzliste Vertreter 36 (", oRepDays.gsGetRptCaption(oClientInfo, "<DlgParams><txtRepresentative>3636211</txtRepresentative></DlgParams>"));
            // Representative 3636299 has no row, so the name between the words is empty and the
            // expected caption keeps both spaces.
            Assert.StartsWith("Tagesumsatzliste  (", oRepDays.gsGetRptCaption(oClientInfo, "<DlgParams><txtRepresentative>3636299</txtRepresentative></DlgParams>"));

            // Only this call passes the trailing arguments ending in "WO001"; the next call takes
            // the defaults, so the two documents differ only in how they were filed.
            lGroupDoc = ToolFunctions.glString2Document(oClientInfo, "<p>Gruppe 36</p>", true, "Gruppe 36", "Gruppe36.html", "", "", "WO001");
            lOwnDoc = ToolFunctions.glString2Document(oClientInfo, "<p>Eigen 36</p>", true, "Eigen 36", "Eigen36.html");
            Assert.True(DocPermissions.gbCheckDocPermission(oEmployee, lGroupDoc));
            // The group member passes the default check but not a check for PermAll, so this
            // filing grants some rights but not all of them.
            Assert.False(DocPermissions.gbCheckDocPermission(oEmployee, lGroupDoc, DocPermissions.AccessRightsEnum.PermAll));
            // The document filed without the extra arguments is closed to the other session.
            Assert.False(DocPermissions.gbCheckDocPermission(oEmployee, lOwnDoc));
        }
        finally
        {
            DataMethods2.glDBExecute(oClientInfo, sDelete);
            foreach (int lDoc in new[] { lGroupDoc, lOwnDoc })
                if (lDoc != 0)
                {
                    DocDocumentsT.gbDeleteDocument(oClientInfo, lDoc);
                    // The approval rows for each document are keyed by its ID under entity 6000,
                    // and they are removed here as well.
                    DataMethods2.glDBDelete(oClientInfo, "tsSecItemApprovals", "EntityID=6000 AND ItemID=" + lDoc);
                }
        }
    }
}
