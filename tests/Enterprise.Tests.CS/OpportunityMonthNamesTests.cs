/*
 * Checks that the month group titles in three opportunity reports are rendered as a month name
 * followed by the year. The test seeds one address, customer and rating, two orders with one
 * position each and two opportunities under fixed IDs. It then requests each report as a page from
 * the shared web-app fixture and matches the returned HTML. The same cleanup statements run before
 * seeding and in finally, so a failed run does not block the next one.
 */
using static TestSession;
using System;
using dorrador.Sys.Data;
using Xunit;

// 125's opportunity lists title their month groups with the system constant
// PeriodNames, run from ReportingPage.aspx (web/, run by web/host as AspSystemTests does) on two
// opportunities of address A-64001 (IDs 64000xx), in March and December 2034, each with its order;
// OpportunityProductGroup titles the group by its description (the seeded WS14's) and its
// caption names the session's division.
public class OpportunityMonthNamesTests : IClassFixture<AspSystemTests.WebApp>
{
    /// <summary>
    /// The web host from the class fixture, shared by all tests of this class.
    /// </summary>
    readonly AspSystemTests.WebApp moApp;

    public OpportunityMonthNamesTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    /// <summary>
    /// Runs each statement on a fresh session. A negative result fails the test with that SQL as
    /// the message.
    /// </summary>
    static void Exec(params string[] asSQL)
    {
        var oClientInfo = goSession();
        foreach (string sSQL in asSQL) Assert.True(DataMethods2.glDBExecute(oClientInfo, sSQL) >= 0, sSQL);
    }

    /// <summary>
    /// Builds the report URL. The DlgParams XML limits both address bounds to A-64001 and is
    /// URL-escaped so its markup survives the query string.
    /// </summary>
    string msReport(string sReport, string sParams) =>
        moApp.sRequest("ReportingPage.aspx?ClientID=" + ClientID + "&Report=" + sReport + "&Params=" + Uri.EscapeDataString("<DlgParams>" +
            "<txtAddressFromExt>A-64001</txtAddressFromExt><txtAddressToExt>A-64001</txtAddressToExt>" + sParams + "</DlgParams>"));

    [Fact]
    public void OpportunityListsNameTheMonthsOfTheirGroups()
    {
        // Dependent rows come before the rows they refer to: opportunities and order positions
        // first, addresses last.
        string[] asCleanUp = { "DELETE FROM tdSalesOpportunities WHERE OpportunityID IN (6400001, 6400002)", "DELETE FROM tdSalesOrderPos WHERE OrderID IN (6400011, 6400012)",
            "DELETE FROM tdSalesOrders WHERE OrderID IN (6400011, 6400012)", "DELETE FROM tdSalesOpportunityRatings WHERE RatingID = 6400001",
            "DELETE FROM tdCustomers WHERE CustomerID = 6400001", "DELETE FROM tdAddresses WHERE AddressID = 6400001" };
        // Clears leftovers of an aborted run before the same fixed IDs are inserted again.
        Exec(asCleanUp);
        Exec("INSERT INTO tdAddresses (AddressID, AddressNumber, Matchcode) VALUES (6400001, 'A-64001', 'Chance 64')",
            "INSERT INTO tdCustomers (CustomerID, CustomerNumber, AddressID) VALUES (6400001, 'K-64001', 6400001)",
            "INSERT INTO tdSalesOpportunityRatings (RatingID, RatingDesc, RatingValue) VALUES (6400001, 'Sicher 64', 100)",
            "INSERT INTO tdSalesOrders (OrderID, OrderNumber, OrderType, CustomerID, AddressID, OrderState, DivisionNr) VALUES " +
            "(6400011, 'AB-64011', 2, 6400001, 6400001, 1, 1), (6400012, 'AB-64012', 2, 6400001, 6400001, 1, 1)",
            "INSERT INTO tdSalesOrderPos (OrderPosID, OrderID, PosIndex, PosType, ProductGroup, InternalTurnover) VALUES " +
            "(6400011, 6400011, 1, 1, 'WS14', 1000), (6400012, 6400012, 1, 1, 'WS14', 500)",
            "INSERT INTO tdSalesOpportunities (OpportunityID, OpportunityDesc, OpportunityDate, AddressID, CustomerID, OpportunityRating, OrderSumInternal, " +
            "Completed, DivisionNr, OrderID) VALUES (6400001, 'Hallendach', '2034-03-15', 6400001, 6400001, 6400001, 1000, 0, 1, 6400011), " +
            "(6400002, 'Fenster', '2034-12-30', 6400001, 6400001, 6400001, 500, 0, 1, 6400012)");
        try
        {
            string sPage = msReport("OpportunityProductGroup", "<cboUseProductGroup>0</cboUseProductGroup>");
            // In the pattern, " +" allows one or more spaces between the month name and the year.
            Assert.Matches("<tr class=\"RptGroup\"><td colspan=\"99\">März +2034 - Artikelgruppe: Lampen</td>", sPage);
            Assert.Matches("<tr class=\"RptGroup\"><td colspan=\"99\">Dezember +2034 - Artikelgruppe: Lampen</td>", sPage);
            Assert.Contains("<h1>Chancenbewertungsliste Hauptbetrieb</h1>", sPage);
            Assert.Contains("<th><NOBR>Wert(intern)</NOBR></th>", sPage);
            foreach (string sReport in new[] { "OppsList", "Ratings" })
            {
                sPage = msReport(sReport, "<cboOrder>OpportunityDate</cboOrder>");
                // (?s) lets ".*" span lines, so the match also proves that the March group comes
                // before the December group when the report is ordered by OpportunityDate.
                Assert.Matches("(?s)<td colspan=\"99\">März +2034</td>.*<td colspan=\"99\">Dezember +2034</td>", sPage);
            }
        }
        finally { Exec(asCleanUp); }
    }
}
