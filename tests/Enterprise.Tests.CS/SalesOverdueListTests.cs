/*
 * Checks the overdue-visit report for one representative. The test clears and seeds a visit group,
 * two addresses, three sales contacts and their visits in the ID range 1200101 to 1200109. It then
 * asks the report, through its IRptInterface, for the page count and the body of page 1. Each
 * address appears once, with its latest visit's ID and the days that visit is overdue, and the
 * seeded rows are deleted again at the end.
 */
using static TestSession;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using Xunit;

// 125 SalesOverdueList through its tsReportingPage row (own IDs from 1200101): the last visit of
// each address of a representative with the days its next visit is overdue, 0 where it is
// still to come; an earlier visit of the same address is left out.
public class SalesOverdueListTests
{
    [Fact]
    public void OverdueVisitsShowTheirDaysAndComingOnesZero()
    {
        var oClientInfo = goSession();
        // Deleting the test's ID range first clears rows that a failed earlier run left behind,
        // with dependent rows removed before the rows they point to.
        DataMethods2.glDBDelete(oClientInfo, "tdVisits", "VisitID BETWEEN 1200101 AND 1200109");
        DataMethods2.glDBDelete(oClientInfo, "tdSalesContacts", "ContactID BETWEEN 1200101 AND 1200109");
        DataMethods2.glDBDelete(oClientInfo, "tdAddresses", "AddressID BETWEEN 1200101 AND 1200109");
        DataMethods2.glDBDelete(oClientInfo, "tdVisitGroups", "VisitGroupID=1200101");
        // Both addresses belong to this new visit group, which links them to visit interval 2601.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdVisitGroups (VisitGroupID, VisitGroupDesc, VisitIntervalID) VALUES (1200101, 'Besuchsgruppe 12', 2601)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAddresses (AddressID, AddressNumber, Matchcode, City, VisitGroupID) VALUES "
            + "(1200101, 'A-12101', 'Ueberfaellig', 'Kiel', 1200101), (1200102, 'A-12102', 'Kommend', 'Husum', 1200101)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSalesContacts (ContactID, ContactDate, ContactDesc, ContactType, RepresentativeID, AddressID) VALUES "
            + "(1200101, '2026-01-10', 'Besuch 1', 9791, 1200101, 1200101), (1200102, '2026-01-11', 'Besuch 2', 9791, 1200101, 1200102), "
            + "(1200103, '2025-01-10', 'Besuch alt', 9791, 1200101, 1200101)");
        // The first address has two visits: its latest, with a next visit 5 days ago, and an older
        // one with a next visit 400 days ago, which the report drops. The second address is due in
        // 30 days.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdVisits (VisitID, SalesContactID, NextVisitDate) VALUES "
            + "(1200101, 1200101, CURRENT_DATE - 5), (1200102, 1200102, CURRENT_DATE + 30), (1200103, 1200103, CURRENT_DATE - 400)");

        IRptInterface oRpt = goReport(oClientInfo, "SalesOverdueList");
        string sParams = "<DlgParams><REPORT>SalesOverdueList</REPORT><txtRepresentativeID>1200101</txtRepresentativeID><cboOrder>A.AddressNumber</cboOrder></DlgParams>", sInfo = "";
        // The page count is asked first and fills sInfo by ref, and the body of page 1 is read
        // after it.
        Assert.Equal(1, oRpt.glGetRptPageCount(oClientInfo, sParams, ref sInfo));
        Recordset rs = oRpt.grsGetRptBody(oClientInfo, sParams, 1);
        Assert.Equal(new[] { "A-12101", "A-12102" }, gasColumn(rs, "AddressNumber"));
        // EntityVisits holds 1200101 and 1200102, the IDs of each address's latest visit, so the
        // older visit 1200103 is absent.
        Assert.Equal(new[] { "1200101", "1200102" }, gasColumn(rs, "EntityVisits"));
        var asDays = new System.Collections.Generic.List<string>();
        // Column 12 is read by position. CURRENT_DATE − 5 gives 5 for the first address, and a
        // date 30 days ahead gives 0 for the second.
        for (rs.MoveFirst(); !rs.EOF; rs.MoveNext()) asDays.Add(rs[12].sValue);
        Assert.Equal(new[] { "5", "0" }, asDays);
        // The test's rows go again, so that the other visit-group lists see only their own data.
        DataMethods2.glDBDelete(oClientInfo, "tdVisits", "VisitID BETWEEN 1200101 AND 1200109");
        DataMethods2.glDBDelete(oClientInfo, "tdSalesContacts", "ContactID BETWEEN 1200101 AND 1200109");
        DataMethods2.glDBDelete(oClientInfo, "tdAddresses", "AddressID BETWEEN 1200101 AND 1200109");
        DataMethods2.glDBDelete(oClientInfo, "tdVisitGroups", "VisitGroupID=1200101");
    }
}
