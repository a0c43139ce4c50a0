/*
 * Runs sales, contact, order, support, opportunity and order-cycle reports by name against rows
 * the tests insert, then compares chosen cells of the report rows and footers with fixed strings.
 * Every test runs its removal script before inserting, so leftovers of a run stopped midway cannot
 * collide with the new rows, and runs it again in finally whatever the asserts do. mExec sends the
 * SQL. ReportRowsTests.mrsRun returns a report's rows, which msRows flattens through msValue into
 * one comparable string, while msFooter asks the report for its footer cells. Dialog settings are
 * XML fragments such as Year2033 joined with filter elements.
 */
using static TestSession;
using System.Linq;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// Parts 125 (CRMSalesLists) and 126 (CRMSupportLists): their report rows run as the
// report viewer runs them (ReportRowsTests.mrsRun) on data of their own (IDs 26125xx/26126xx,
// sales periods of 2033), which each test makes and removes again.
public class ReportRowsCRM125126Tests
{
    /// <summary>
    /// Dialog settings for calendar year 2033, with periods 2033001 to 2033012 to match the
    /// tdPeriods rows the sales test inserts. The budget assertion turns cboCompareValues 0 into 2
    /// by plain string replacement, so the text "&lt;cboCompareValues&gt;0" must keep this exact
    /// form.
    /// </summary>
    const string Year2033 = "<cboCompareValues>0</cboCompareValues><cboYear>2033</cboYear><cboPeriodFrom>2033001</cboPeriodFrom><cboPeriodTo>2033012</cboPeriodTo>";

    /// <summary>
    /// Runs the statements in the given order and fails the test at the first one with a negative
    /// result, using the statement and the session's error text as the message. One string may
    /// carry several statements joined by semicolons, as the removal scripts do, and is then one
    /// call.
    /// </summary>
    static void mExec(ClientInfo oClientInfo, params string[] asSql)
    {
        foreach (string sSql in asSql) Assert.True(DataMethods2.glDBExecute(oClientInfo, sSql) >= 0, sSql + oClientInfo.oErrors.sErrText());
    }

    // The given columns of every row of the page: "a|b;c|d;".
    static string msRows(Recordset rs, params object[] alCols)
    {
        string s = "";
        // Starts at MoveFirst rather than at the current position, so a recordset that was already
        // read still yields all its rows; an empty recordset gives "".
        for (rs.MoveFirst(); !rs.EOF; rs.MoveNext())
        {
            // An int picks the column by position and any other value is cast to string and picks
            // it by name. "|" goes only between cells, so columns 1 and 4 of a row give
            // "KG125A|150".
            for (int i = 0; i < alCols.Length; i++) s += (i > 0 ? "|" : "") + msValue(alCols[i] is int n ? rs[n] : rs[(string)alCols[i]]);
            s += ";";
        }
        return s;
    }

    /// <summary>
    /// Decimals get at most two decimals, no trailing zeros and invariant culture, so 13.50 shows
    /// as "13.5" and 100.00 as "100". Other values use the field's sValue, which is how texts such
    /// as "2.0000 kg" or "10.01.2033" come through as the field renders them.
    /// </summary>
    static string msValue(Field f) => f.Value is decimal c ? c.ToString("0.##", System.Globalization.CultureInfo.InvariantCulture) : f.sValue;

    // The cells of the footer (vntGroup null) or of a group's footer, from cell lSkip on: "a|b".
    static string msFooter(ClientInfo oClientInfo, string sReport, string sDialog, object vntGroup, int lSkip = 0, int lTake = 99)
    {
        // The report's name goes into REPORT ahead of the dialog elements. sRepeat only serves as
        // the by-reference argument goGetRptFooter takes.
        string sParams = "<DlgParams><REPORT>" + sReport + "</REPORT>" + sDialog + "</DlgParams>", sRepeat = "";
        IRptInterface oRpt = goReport(oClientInfo, sReport);
        // A null group asks for the report footer, and any other value for the footer of that
        // group, keyed as the report builds it, e.g. "2033;4" for April 2033 in OppsList.
        var oFooter = vntGroup == null ? oRpt.goGetRptFooter(oClientInfo, sParams, ref sRepeat) : oRpt.goGetRptGroupFooter(oClientInfo, sParams, vntGroup);
        // Only each item's sDesc is kept. Skip and Take cut out the compared cells: lSkip 7 and
        // lTake 2 give the eighth and ninth cells, and the default of 99 keeps every cell up to
        // that count.
        return string.Join("|", oFooter.gcolGetItems().Cast<clsRptFooterItem>().Select(o => o.sDesc).Skip(lSkip).Take(lTake));
    }

    /// <summary>
    /// Rows that refer to representatives, customers and products (statistics, budgets, group
    /// statistics) are deleted before those rows, and addresses last; ID ranges also catch rows of
    /// an earlier run. The 2033 tdPeriods rows are not deleted, which is why their insert skips
    /// conflicts.
    /// </summary>
    const string sRemoveSales = "DELETE FROM tdStatSalesDetail WHERE StatID BETWEEN 2612500 AND 2612599;" +
        "DELETE FROM tdStatSalesRepresentatives WHERE RepresentativeID BETWEEN 2612500 AND 2612599;" +
        "DELETE FROM tdBudgetSalesRepresentatives WHERE RepresentativeID BETWEEN 2612500 AND 2612599;" +
        "DELETE FROM tdStatSalesRepresentativeGroups WHERE RepresentativeGroup = 'RG125';" +
        "DELETE FROM tdRepresentativeGroups WHERE RepresentativeGroupName = 'RG125';" +
        "DELETE FROM tdStatSalesCustomers WHERE CustomerID BETWEEN 2612500 AND 2612599;" +
        "DELETE FROM tdCommissionGroups WHERE CommissionGroupName LIKE 'PROV125%';" +
        "DELETE FROM tdSalesDistricts WHERE SalesDistrictID = 2612501;" +
        "DELETE FROM tdEmployees WHERE EmployeeID = 2612501;" +
        "DELETE FROM tdRepresentatives WHERE RepresentativeID BETWEEN 2612500 AND 2612599;" +
        "DELETE FROM tdCustomers WHERE CustomerID BETWEEN 2612500 AND 2612599;" +
        "DELETE FROM tdProducts WHERE ProductID BETWEEN 2612500 AND 2612599;" +
        "DELETE FROM tdAddresses WHERE AddressID BETWEEN 2612500 AND 2612599";

    // Two representatives of group RG125 sold two products to two customers in 2033; one
    // statistics row is a set's part (CombinationsMark 2), which the lists leave out.
    [Fact]
    public void RepresentativeTurnoverListsSumPerCustomerProductAndGroup()
    {
        // The employee inserted below carries the session's current user and only the AddressID
        // 2612501, which it shares with representative 2612501; that shared address is the only
        // tie between user and representative in this data.
        var oClientInfo = goSession();
        // The periods come from PostgreSQL's generate_series: 2033001 to 2033012, each from the
        // 1st to the last day of its month (2033002 ends 2033-02-28). The detail rows hold the
        // same sums as the aggregated tables, e.g. representative 2612501's 100, 50 and 120, and
        // the 2032001 row of tdStatSalesCustomers (turnover 70) feeds the last-year columns.
        mExec(oClientInfo, sRemoveSales,
            "INSERT INTO tdPeriods (Period, StartDate, EndDate) SELECT 2033000 + m, make_date(2033, m, 1), make_date(2033, m, 1) + interval '1 month' - interval '1 day'" +
            " FROM generate_series(1, 12) m ON CONFLICT DO NOTHING",
            "INSERT INTO tdAddresses (AddressID, AddressNumber, Matchcode, City) VALUES (2612501, 'A-12501', 'Vertreter Eins', 'Kiel'), " +
            "(2612502, 'A-12502', 'Vertreter Zwei', 'Kiel'), (2612511, 'A-12511', 'Kunde Eins', 'Kiel'), (2612512, 'A-12512', 'Kunde Zwei', 'Husum')",
            "INSERT INTO tdRepresentativeGroups VALUES ('RG125', 'RG125', 'Gruppe 125')",
            "INSERT INTO tdCommissionGroups (CommissionGroupName, CommissionGroupDesc, CommissionBase, CommissionRate) VALUES " +
            "('PROV125A', 'Provision Umsatz', 0, 5), ('PROV125B', 'Provision Ertrag', 1, 10)",
            "INSERT INTO tdRepresentatives (RepresentativeID, AddressID, RepresentativeNumber, RepresentativeGroup, MatchcodeAdd, CommissionGroup) VALUES " +
            "(2612501, 2612501, 'V-12501', 'RG125', 'Eins', 'PROV125A'), (2612502, 2612502, 'V-12502', 'RG125', 'Zwei', 'PROV125B')",
            "INSERT INTO tdSalesDistricts VALUES (2612501, 'Bezirk 125')",
            "INSERT INTO tdEmployees (EmployeeID, AddressID, UserAccount) VALUES (2612501, 2612501, '" + oClientInfo.oClientProperties.sCurrentUser + "')",
            "INSERT INTO tdCustomers (CustomerID, CustomerNumber, AddressID, Representative, CustomerGroup, SalesDistrictID) VALUES " +
            "(2612511, 'K-12511', 2612511, 2612501, 'KG125A', 2612501), (2612512, 'K-12512', 2612512, 2612501, 'KG125B', 2612501)",
            "INSERT INTO tdStatSalesCustomers (CustomerID, SalesPeriod, DivisionNr, Quantity, Turnover, Revenue) VALUES (2612511, 2032001, 1, 1, 70, 30), " +
            "(2612511, 2033001, 1, 2, 100, 40), (2612511, 2033002, 1, 1, 50, 20), (2612512, 2033001, 1, 5, 80, 10), (2612512, 2033003, 1, 3, 120, 45)",
            "INSERT INTO tdProducts (ProductID, ProductNumber, Matchcode, ProductGroup) VALUES (2612521, 'P-12521', 'Schraube', 'PG125'), " +
            "(2612522, 'P-12522', 'Mutter', 'PG125')",
            "INSERT INTO tdStatSalesDetail (StatID, SalesPeriod, SalesDate, CustomerID, ProductID, RepresentativeID, CustomerGroup, ProductGroup, " +
            "RepresentativeGroup, DivisionNr, CombinationsMark, Quantity, Turnover, Revenue) VALUES " +
            "(2612501, 2033001, '2033-01-10', 2612511, 2612521, 2612501, 'KG125A', 'PG125', 'RG125', 1, 0, 2, 100, 40), " +
            "(2612502, 2033002, '2033-02-10', 2612511, 2612522, 2612501, 'KG125A', 'PG125', 'RG125', 1, 0, 1, 50, 20), " +
            "(2612503, 2033003, '2033-03-10', 2612512, 2612521, 2612501, 'KG125B', 'PG125', 'RG125', 1, 0, 3, 120, 45), " +
            "(2612504, 2033001, '2033-01-10', 2612512, 2612522, 2612502, 'KG125B', 'PG125', 'RG125', 1, 0, 5, 80, 10), " +
            "(2612505, 2033001, '2033-01-10', 2612511, 2612522, 2612501, 'KG125A', 'PG125', 'RG125', 1, 2, 9, 999, 99)",
            "INSERT INTO tdStatSalesRepresentatives (RepresentativeID, SalesPeriod, DivisionNr, Quantity, Turnover, Revenue) VALUES " +
            "(2612501, 2033001, 1, 2, 100, 40), (2612501, 2033002, 1, 1, 50, 20), (2612501, 2033003, 1, 3, 120, 45), (2612502, 2033001, 1, 5, 80, 10)",
            "INSERT INTO tdBudgetSalesRepresentatives (RepresentativeID, SalesPeriod, DivisionNr, QuantityBudget, TurnoverBudget, RevenueBudget) VALUES " +
            "(2612501, 2033001, 1, 2, 150, 50), (2612501, 2033002, 1, 2, 150, 50)",
            "INSERT INTO tdStatSalesRepresentativeGroups (RepresentativeGroup, SalesPeriod, DivisionNr, Quantity, Turnover, Revenue) VALUES " +
            "('RG125', 2033001, 1, 7, 180, 50), ('RG125', 2033002, 1, 1, 50, 20), ('RG125', 2033003, 1, 3, 120, 45)");
        try
        {
            // Every sales dialog below starts from the year-2033 settings plus the internal
            // currency unit of the session's current period.
            string sDialog = Year2033 + "<cboCurrency>" + Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod) + "</cboCurrency>";
            // Representative 2612501 alone. In TurnoverRepCust, K-12511 sums detail rows 2612501
            // and 2612502: quantity 2+1=3, turnover 100+50=150, revenue 40+20=60. Row 2612505 with
            // 999 stays out.
            string sRep1 = sDialog + "<txtRepresentative>2612501</txtRepresentative>";
            // Filters by group RG125 instead, so rows of both representatives count: in
            // TurnoverRepGCus, K-12512 gets 120 from representative 2612501 plus 80 from 2612502,
            // i.e. 200.
            string sGroup = sDialog + "<cboRepresentativeGroup>RG125</cboRepresentativeGroup>";
            // Representative 1's customers, products, customer and product groups; the set's part is left out.
            Assert.Equal("K-12511|3|150|60;K-12512|3|120|45;", msRows(ReportRowsTests.mrsRun(oClientInfo, "TurnoverRepCust", sRep1 + "<cboOrder>MIN(CustomerNumber)</cboOrder>"), 1, 3, 4, 5));
            // P-12521 combines detail rows 2612501 and 2612503: quantity 2+3=5, turnover
            // 100+120=220, revenue 40+45=85. P-12522 has only row 2612502, since row 2612504
            // belongs to representative 2612502.
            Assert.Equal("P-12521|5|220|85;P-12522|1|50|20;", msRows(ReportRowsTests.mrsRun(oClientInfo, "TurnoverRepPro", sRep1), 1, 3, 4, 5));
            // Grouped by the customer group stored on the detail rows: KG125A 100+50=150, KG125B
            // 120.
            Assert.Equal("KG125A|150;KG125B|120;", msRows(ReportRowsTests.mrsRun(oClientInfo, "TurnoverRepCustG", sRep1 + "<cboOrder>CustomerGroup</cboOrder>"), 1, 4));
            // All three kept rows share PG125: quantity 6, turnover 270, revenue 40+20+45=105.
            Assert.Equal("PG125|6|270|105;", msRows(ReportRowsTests.mrsRun(oClientInfo, "TurnoverRepProGr", sRep1 + "<cboOrder>ProductGroup</cboOrder>"), 1, 3, 4, 5));
            // Column 2 is the day's turnover and column 4 a running total over the days: 100, then
            // 100+50=150, then 150+120=270.
            Assert.Equal("10.01.2033|100|100;10.02.2033|50|150;10.03.2033|120|270;", msRows(ReportRowsTests.mrsRun(oClientInfo, "TurnoverRepDays",
                sRep1 + "<txtDateFrom>01.01.2033</txtDateFrom><txtDateTo>31.12.2033</txtDateTo>"), 0, 2, 4));
            // Substring(0, 35) keeps exactly the first three rows ("2033001|100;" is 12
            // characters, "2033002|50;" 11, "2033003|120;" 12), so rows the report may give for
            // the later periods of 2033 are not compared.
            Assert.Equal("2033001|100;2033002|50;2033003|120;", msRows(ReportRowsTests.mrsRun(oClientInfo, "TurnoverRepPer", sRep1), 0, 3).Substring(0, 35));
            // The user's own customers (the employee's representative 1), whoever sold to them; last year beside.
            Assert.Equal("P-12521|5|220;P-12522|6|130;", msRows(ReportRowsTests.mrsRun(oClientInfo, "MyCustomerProdTurnover", sDialog + "<cboOrder>MIN(ProductNumber)</cboOrder>"), 1, 4, 5));
            // Taken from tdStatSalesCustomers: K-12511 has 100+50=150 in 2033 and 70 from 2032001
            // beside it. K-12512 has 80+120=200 and no 2032 row, so its last-year cell is empty.
            // The product list above counts sales of both representatives, e.g. P-12522 with
            // quantity 1+5=6 and turnover 50+80=130.
            Assert.Equal("K-12511|150|70;K-12512|200|;", msRows(ReportRowsTests.mrsRun(oClientInfo, "MyCustomersTurnover", sDialog + "<cboOrder>CustomerNumber</cboOrder>"), 1, 8, 9));
            // Last year's total holds K-12512's February too, a month without sales in 2033.
            mExec(oClientInfo, "INSERT INTO tdStatSalesCustomers (CustomerID, SalesPeriod, DivisionNr, Quantity, Turnover, Revenue) VALUES (2612512, 2032002, 1, 1, 30, 5)");
            // Footer cells 8 and 9: this year 150+200=350, last year 70+30=100 with the row just
            // added, written with two decimals and a decimal comma.
            Assert.Equal("350,00|100,00", msFooter(oClientInfo, "MyCustomersTurnover", sDialog, null, 7, 2));
            // Takes the extra 2032 row out again so the later assertions see the original data.
            mExec(oClientInfo, "DELETE FROM tdStatSalesCustomers WHERE CustomerID = 2612512 AND SalesPeriod = 2032002");
            // A user who is no representative's employee has no customers of his own.
            mExec(oClientInfo, "DELETE FROM tdEmployees WHERE EmployeeID = 2612501");
            // sNone only fills the by-reference argument of glGetRptPageCount.
            string sNone = "";
            // Without the employee row nothing ties the current user to representative 2612501,
            // and the report has zero pages. The employee stays deleted for the rest of the test.
            Assert.Equal(0, goReport(oClientInfo, "MyCustomersTurnover").glGetRptPageCount(oClientInfo, "<DlgParams>" + sDialog + "</DlgParams>", ref sNone));
            // Both representatives, their group, its customers and products, and their commission
            // (5 % of the turnover, 10 % of the revenue).
            string sBoth = sDialog + "<txtRepresentativeFromExt>V-12501</txtRepresentativeFromExt><txtRepresentativeToExt>V-12502</txtRepresentativeToExt>";
            // V-12501 sums 100+50+120=270 from tdStatSalesRepresentatives and V-12502 has 80. The
            // range filter works on representative numbers.
            Assert.Equal("V-12501|270;V-12502|80;", msRows(ReportRowsTests.mrsRun(oClientInfo, "TurnoverRep", sBoth + "<cboOrder>RepresentativeNumber</cboOrder>"), 1, 4));
            // Against the budget (300 for representative 1, none for 2), in per cent.
            Assert.Equal("V-12501|270|300|90;V-12502|80||;", msRows(ReportRowsTests.mrsRun(oClientInfo, "TurnoverRep", sBoth.Replace("<cboCompareValues>0", "<cboCompareValues>2") +
                "<cboCompareMode>1</cboCompareMode><cboOrder>RepresentativeNumber</cboOrder>"), 1, "SumTurnover", "SumTurnoverBudget", "CompTurnover"));
            // PROV125A has base 0 and rate 5, so V-12501 gets 5 % of turnover 270 = 13.5. PROV125B
            // has base 1 and rate 10, so V-12502 gets 10 % of revenue 10 = 1. Column 7 holds the
            // amount the rate is applied to.
            Assert.Equal("V-12501|270|13.5;V-12502|10|1;", msRows(ReportRowsTests.mrsRun(oClientInfo, "CommisionsList", sBoth), 0, 7, 9));
            // The group's statistics give quantity 7+1+3=11, turnover 180+50+120=350 and revenue
            // 50+20+45=115.
            Assert.Equal("RG125|11|350|115;", msRows(ReportRowsTests.mrsRun(oClientInfo, "TurnoverRepG", sDialog + "<cboOrder>p.RepresentativeGroupName</cboOrder>"), 1, 3, 4, 5));
            // Same 35-character cut as for the representative's periods: 180, 50 and 120 for
            // 2033001 to 2033003.
            Assert.Equal("2033001|180;2033002|50;2033003|120;", msRows(ReportRowsTests.mrsRun(oClientInfo, "TurnoverRepGPer", sGroup), 0, 3).Substring(0, 35));
            // Group-wide detail rows: K-12511 100+50=150 and K-12512 120+80=200. The set's part is
            // left out here as well.
            Assert.Equal("K-12511|150;K-12512|200;", msRows(ReportRowsTests.mrsRun(oClientInfo, "TurnoverRepGCus", sGroup + "<cboOrder>MIN(CustomerNumber)</cboOrder>"), 1, 4));
            Assert.Equal("KG125A|150;KG125B|200;", msRows(ReportRowsTests.mrsRun(oClientInfo, "TurnoverRepGCusG", sGroup + "<cboOrder>CustomerGroup</cboOrder>"), 1, 4));
            // P-12521 gets 100+120=220 and P-12522 gets 50+80=130.
            Assert.Equal("P-12521|220;P-12522|130;", msRows(ReportRowsTests.mrsRun(oClientInfo, "TurnoverRepGPro", sGroup + "<cboOrder>MIN(ProductNumber)</cboOrder>"), 1, 4));
            Assert.Equal("PG125|350;", msRows(ReportRowsTests.mrsRun(oClientInfo, "TurnoverRepGProG", sGroup + "<cboOrder>ProductGroup</cboOrder>"), 1, 4));
            // The sales district, and its customers with their representative.
            string sDistrict = sDialog + "<cboSalesDistrictID>2612501</cboSalesDistrictID>";
            // Sums the 2033 rows of tdStatSalesCustomers for both customers of the district:
            // quantity 2+1+5+3=11, turnover 100+50+80+120=350. The 2032 row lies outside the year.
            Assert.Equal("Bezirk 125|11|350;", msRows(ReportRowsTests.mrsRun(oClientInfo, "TurnoverCusts", sDistrict), 0, 1, 2));
            // With chkWithCustomers -1 the rows are customers. The representative column shows
            // "Vertreter Eins", the matchcode of representative 2612501's address.
            Assert.Equal("K-12511|Vertreter Eins|150;K-12512|Vertreter Eins|200;", msRows(ReportRowsTests.mrsRun(oClientInfo, "TurnoverCusts",
                sDistrict + "<chkWithCustomers>-1</chkWithCustomers><cboOrder>CustomerNumber</cboOrder>"), 2, 4, 6));
        }
        finally { mExec(oClientInfo, sRemoveSales); }
    }
    /// <summary>
    /// Visits and product links go before the sales contacts they refer to, and those before
    /// contact persons, types, topics, results, the representative and the addresses.
    /// </summary>
    const string sRemoveContacts = "DELETE FROM tdVisits WHERE VisitID BETWEEN 2612530 AND 2612549;" +
        "DELETE FROM tdSalesContactProducts WHERE SalesContactID BETWEEN 2612530 AND 2612549;" +
        "DELETE FROM tdSalesContacts WHERE ContactID BETWEEN 2612530 AND 2612549;" +
        "DELETE FROM tdContacts WHERE ContactID BETWEEN 2612530 AND 2612549;" +
        "DELETE FROM tdSalesContactTypes WHERE TypeID BETWEEN 2612530 AND 2612549;" +
        "DELETE FROM tdSalesContactTopics WHERE TopicID = 2612531;" +
        "DELETE FROM tdSalesContactResults WHERE ResultID = 2612531;" +
        "DELETE FROM tdRepresentatives WHERE RepresentativeID = 2612541;" +
        "DELETE FROM tdAddresses WHERE AddressID BETWEEN 2612530 AND 2612549";

    // Addresses A-12531 (two contacts in May 2033, one with its contact person), A-12532 (two
    // visits of representative V-12541 in June, the second about product 2612521) and A-12533 (no
    // contact at all).
    [Fact]
    public void ContactListsShowAnAddresssContactsVisitsAndTheAddressesWithout()
    {
        var oClientInfo = goSession();
        // The calls (type 2612531, IsVisit 0) have no RepresentativeID, and the visits (type
        // 2612532, IsVisit -1) have representative 2612541 and tdVisits rows. All four contacts
        // carry UserName 'ADM', topic 2612531 and result 2612531.
        mExec(oClientInfo, sRemoveContacts,
            "INSERT INTO tdAddresses (AddressID, AddressNumber, Matchcode, City) VALUES (2612531, 'A-12531', 'Kontakt Eins', 'Kiel'), " +
            "(2612532, 'A-12532', 'Kontakt Zwei', 'Kiel'), (2612533, 'A-12533', 'Ohne Kontakt', 'Husum'), (2612541, 'A-12541', 'Vertreter Vier', 'Kiel')",
            "INSERT INTO tdRepresentatives (RepresentativeID, AddressID, RepresentativeNumber) VALUES (2612541, 2612541, 'V-12541')",
            "INSERT INTO tdContacts (ContactID, AddressID, Matchcode, PhoneNr) VALUES (2612531, 2612531, 'Frau Meier', '0431-1')",
            "INSERT INTO tdSalesContactTypes (TypeID, TypeDesc, IsVisit) VALUES (2612531, 'Telefonat', 0), (2612532, 'Besuch', -1)",
            "INSERT INTO tdSalesContactTopics (TopicID, TopicDesc) VALUES (2612531, 'Angebot')",
            "INSERT INTO tdSalesContactResults (ResultID, ResultDesc) VALUES (2612531, 'Interesse')",
            "INSERT INTO tdSalesContacts (ContactID, ContactDate, ContactDesc, ContactType, ContactTopic, ContactResult, AddressID, ContactPartner, " +
            "RepresentativeID, UserName) VALUES (2612531, '2033-05-02', 'Angebot besprochen', 2612531, 2612531, 2612531, 2612531, 2612531, NULL, 'ADM'), " +
            "(2612532, '2033-05-09', 'Nachgefasst', 2612531, 2612531, 2612531, 2612531, NULL, NULL, 'ADM'), " +
            "(2612533, '2033-06-01', 'Erstbesuch', 2612532, 2612531, 2612531, 2612532, NULL, 2612541, 'ADM'), " +
            "(2612534, '2033-06-10', 'Vorfuehrung', 2612532, 2612531, 2612531, 2612532, NULL, 2612541, 'ADM')",
            "INSERT INTO tdVisits (VisitID, SalesContactID, IsPlanned) VALUES (2612533, 2612533, 0), (2612534, 2612534, 0)",
            "INSERT INTO tdSalesContactProducts (SalesContactID, ProductID) VALUES (2612534, 2612521)");
        try
        {
            // An address range from A-12531 to A-12533 with cboUse 1. A-12533 has no contacts and
            // gives no row in ContactsList.
            string sAddresses = "<cboUse>1</cboUse><txtAddressFromExt>A-12531</txtAddressFromExt><txtAddressToExt>A-12533</txtAddressToExt>";
            var rs = ReportRowsTests.mrsRun(oClientInfo, "ContactsList", sAddresses + "<cboOrder>tdSalesContacts.ContactDate</cboOrder>");
            // The partner cells come from tdContacts through ContactPartner, so only the first
            // contact has "Frau Meier" and "0431-1"; the others give empty cells.
            Assert.Equal("A-12531|Angebot besprochen|Frau Meier|0431-1;A-12531|Nachgefasst||;A-12532|Erstbesuch||;A-12532|Vorfuehrung||;", msRows(rs, "AddressNumber", "ContactDesc", "ContactPartnerMatchcode", "ContactPartnerPhoneNr"));
            // TypeDesc follows ContactType: 2612531 reads "Telefonat" and 2612532 "Besuch".
            Assert.Equal(new[] { "Telefonat", "Telefonat", "Besuch", "Besuch" }, gasColumn(rs, "TypeDesc"));
            // The calls have a NULL RepresentativeID and show an empty number.
            Assert.Equal(new[] { "", "", "V-12541", "V-12541" }, gasColumn(rs, "RepresentativeNumber"));
            // A sort field that is not one of the report's columns (a heading) leaves the contacts unsorted.
            Assert.Equal(new[] { "Angebot besprochen", "Erstbesuch", "Nachgefasst", "Vorfuehrung" },
                gasColumn(ReportRowsTests.mrsRun(oClientInfo, "ContactsList", sAddresses + "<cboOrder>Datum</cboOrder>"), "ContactDesc").OrderBy(s => s));
            // A single address, A-12531. Column 4 shows "Administrator" for the stored UserName
            // 'ADM', and column 7 the description of result 2612531.
            rs = ReportRowsTests.mrsRun(oClientInfo, "ContactsAddressList", "<txtAddressIDExt>A-12531</txtAddressIDExt><cboOrder>tdSalesContacts.ContactDate</cboOrder>");
            Assert.Equal("Angebot besprochen|Frau Meier|Administrator|Interesse;Nachgefasst||Administrator|Interesse;", msRows(rs, 2, 3, 4, 7));
            // Without contacts: A-12533 at all, A-12531 and A-12533 in the days after June 1st.
            Assert.Equal("A-12533|Ohne Kontakt;", msRows(ReportRowsTests.mrsRun(oClientInfo, "NoContactsList", sAddresses + "<cboOrder>tdAddresses.AddressNumber</cboOrder>"), 1, 2));
            // From 2 June on, A-12532 still has its visit of 10 June and drops out, while
            // A-12531's last contact of 9 May lies before that date.
            Assert.Equal("A-12531;A-12533;", msRows(ReportRowsTests.mrsRun(oClientInfo, "NoContactsList", sAddresses +
                "<txtContactDateFrom>02.06.2033</txtContactDateFrom><cboOrder>tdAddresses.AddressNumber</cboOrder>"), 1));
            // The representative's visits (the contacts of type "Besuch"), all or those about the product.
            string sVisits = "<txtRepresentativeID>2612541</txtRepresentativeID><txtDateFrom>01.01.2033</txtDateFrom><txtDateTo>31.12.2033</txtDateTo>";
            // The calls have no representative and give no rows. Column 8 is the visited address's
            // matchcode.
            Assert.Equal("Erstbesuch|Besuch|Kontakt Zwei;Vorfuehrung|Besuch|Kontakt Zwei;", msRows(ReportRowsTests.mrsRun(oClientInfo, "SalesVisitsListRepresentative",
                sVisits + "<cboOrder>SC.ContactDate</cboOrder>"), 2, 5, 8));
            // Columns may also be named by their headings ("Beschreibung", "Vertreter").
            // "Vertreter Vier" is the matchcode of the representative's address.
            Assert.Equal("Erstbesuch|Vertreter Vier|Kontakt Zwei;Vorfuehrung|Vertreter Vier|Kontakt Zwei;", msRows(ReportRowsTests.mrsRun(oClientInfo, "SalesVisitsList",
                sVisits + "<cboOrder>SC.ContactDate</cboOrder>"), "Beschreibung", "Vertreter", 9));
            // Only contact 2612534 is linked to product 2612521 in tdSalesContactProducts.
            Assert.Equal("Vorfuehrung;", msRows(ReportRowsTests.mrsRun(oClientInfo, "SalesVisitsList", sVisits + "<txtProductID>2612521</txtProductID>"), "Beschreibung"));
        }
        finally { mExec(oClientInfo, sRemoveContacts); }
    }
    /// <summary>
    /// Positions go before their orders, orders before the customer and address, then the district
    /// and the tour.
    /// </summary>
    const string sRemoveOrders = "DELETE FROM tdSalesOrderPos WHERE OrderID BETWEEN 2612550 AND 2612559;" +
        "DELETE FROM tdSalesOrders WHERE OrderID BETWEEN 2612550 AND 2612559;" +
        "DELETE FROM tdCustomers WHERE CustomerID = 2612551; DELETE FROM tdAddresses WHERE AddressID = 2612551;" +
        "DELETE FROM tdSalesDistricts WHERE SalesDistrictID = 2612551; DELETE FROM tdTours WHERE TourID = 2612551";

    // District and tour 2612551: an order (net 100) and an invoice (net 200, two positions) of
    // customer K-12551; a third order, still being entered (OrderState 0), is left out.
    [Fact]
    public void DistrictAndTourSalesListsShowTheirOrdersAndPositions()
    {
        var oClientInfo = goSession();
        // The orders' CurrUnit is the internal currency unit of the session's current period.
        string sCurr = Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);
        // Gross sums include TaxSum: 119 with tax 19, 238 with tax 38. AB-12553 has OrderState 0.
        // Its single position has PosType 2, while RE-12552's two positions have PosType 1.
        mExec(oClientInfo, sRemoveOrders,
            "INSERT INTO tdSalesDistricts VALUES (2612551, 'Bezirk 12551')", "INSERT INTO tdTours VALUES (2612551, 'Tour 12551')",
            "INSERT INTO tdAddresses (AddressID, AddressNumber, Matchcode, City) VALUES (2612551, 'A-12551', 'Bezirkskunde', 'Kiel')",
            "INSERT INTO tdCustomers (CustomerID, CustomerNumber, AddressID, SalesDistrictID, TourID) VALUES (2612551, 'K-12551', 2612551, 2612551, 2612551)",
            "INSERT INTO tdSalesOrders (OrderID, OrderNumber, OrderType, OrderTypeInitials, CustomerID, AddressID, CustomerNumber, Matchcode, SalesDistrictID, " +
            "TourID, OrderState, OrderSumGross, TaxSum, CurrUnit, BookingPeriod, BookingDate, DeliveryDate, DivisionNr) VALUES " +
            "(2612551, 'AB-12551', 2, 'AB', 2612551, 2612551, 'K-12551', 'Bezirkskunde', 2612551, 2612551, 1, 119, 19, '" + sCurr + "', 2033005, '2033-05-02', '2033-05-10', 1), " +
            "(2612552, 'RE-12552', 4, 'RE', 2612551, 2612551, 'K-12551', 'Bezirkskunde', 2612551, 2612551, 1, 238, 38, '" + sCurr + "', 2033005, '2033-05-03', '2033-05-11', 1), " +
            "(2612553, 'AB-12553', 2, 'AB', 2612551, 2612551, 'K-12551', 'Bezirkskunde', 2612551, 2612551, 0, 50, 0, '" + sCurr + "', 2033005, '2033-05-04', '2033-05-12', 1)",
            "INSERT INTO tdSalesOrderPos (OrderPosID, OrderID, PosIndex, PosNumber, PosType, ProductNumber, Name1, Quantity, Unit, DeliveryDate, WeightS, WeightUnit) VALUES " +
            "(2612552, 2612552, 1, '1', 1, 'P-12521', 'Schraube', 4, 'Stk', '2033-05-11', 2, 'kg'), (2612553, 2612552, 2, '2', 1, 'P-12522', 'Mutter', 6, 'Stk', '2033-05-11', 1, 'kg'), " +
            "(2612554, 2612553, 1, '1', 2, 'P-12521', 'Schraube', 9, 'Stk', '2033-05-12', 2, 'kg')");
        try
        {
            var rs = ReportRowsTests.mrsRun(oClientInfo, "DistrictsSalesList", "<cboSalesDistrictID>2612551</cboSalesDistrictID><cboOrder>OrderNumber</cboOrder>");
            // OwnOrderSumNet is gross minus tax, 119-19=100 and 238-38=200. TypeDesc shows
            // OrderType 2 as "Auftrag" and 4 as "Rechnung".
            Assert.Equal("AB-12551|Auftrag|119|100;RE-12552|Rechnung|238|200;", msRows(rs, "OrderNumber", "TypeDesc", "OwnOrderSumGross", "OwnOrderSumNet"));
            // cboOrderType2 4 narrows the list to the invoice.
            rs = ReportRowsTests.mrsRun(oClientInfo, "DistrictsSalesList", "<cboSalesDistrictID>2612551</cboSalesDistrictID><cboOrder>OrderNumber</cboOrder><cboOrderType2>4</cboOrderType2>");
            Assert.Equal("RE-12552;", msRows(rs, "OrderNumber"));
            // A one-day booking range on 3 May 2033 matches only RE-12552; AB-12551 was booked on
            // 2 May.
            Assert.Equal("RE-12552;", msRows(ReportRowsTests.mrsRun(oClientInfo, "DistrictsSalesList", "<cboSalesDistrictID>2612551</cboSalesDistrictID><cboOrder>OrderNumber</cboOrder>" +
                "<txtBookingDateFrom>03.05.2033</txtBookingDateFrom><txtBookingDateTo>03.05.2033</txtBookingDateTo>"), "OrderNumber"));
            rs = ReportRowsTests.mrsRun(oClientInfo, "DistrictsSalesList", "<cboSalesDistrictID>2612551</cboSalesDistrictID><cboOrder>OrderNumber</cboOrder><chkDetails>-1</chkDetails>");
            // With chkDetails -1 the rows are positions, keyed to their order by rptGroupOrderID.
            // Only order 2612552's two positions appear, none from AB-12553.
            Assert.Equal("2612552|P-12521|4;2612552|P-12522|6;", msRows(rs, "rptGroupOrderID", "ProductNumber", "Quantity"));
            rs = ReportRowsTests.mrsRun(oClientInfo, "ToursSalesList", "<cboTourID>2612551</cboTourID><cboOrder>tdSalesOrders.OrderNumber</cboOrder>");
            // The tour list shows OrderTypeInitials "AB" and "RE" with the same gross sums, 119
            // and 238.
            Assert.Equal("AB-12551|AB|119;RE-12552|RE|238;", msRows(rs, "OrderNumber", "OrderTypeInitials", "OwnOrderSumGross"));
            rs = ReportRowsTests.mrsRun(oClientInfo, "ToursSalesList", "<cboTourID>2612551</cboTourID><cboOrder>tdSalesOrders.OrderNumber</cboOrder><chkDetails>-1</chkDetails>");
            // Weight is text shown through sValue. WeightS 2 with unit kg gives "2.0000 kg" at
            // quantity 4, so the cell holds the position's WeightS, not quantity times weight.
            Assert.Equal("2612552|P-12521|4|2.0000 kg;2612552|P-12522|6|1.0000 kg;", msRows(rs, "rptGroupOrderID", "ProductNumber", "Quantity", "Weight"));
        }
        finally { mExec(oClientInfo, sRemoveOrders); }
    }
    /// <summary>
    /// Comments go before cases, and cases before categories, states, the priority, the contact,
    /// the supplier and the two addresses.
    /// </summary>
    const string sRemoveSupport = "DELETE FROM tdSupportCaseComments WHERE CommentID BETWEEN 2612600 AND 2612699;" +
        "DELETE FROM tdSupportCases WHERE CaseID BETWEEN 2612600 AND 2612699;" +
        "DELETE FROM tdSupportCategories WHERE CategoryID BETWEEN 2612600 AND 2612699;" +
        "DELETE FROM tdSupportCaseStates WHERE CaseStateID BETWEEN 2612600 AND 2612699;" +
        "DELETE FROM tdSupportCasePriorities WHERE PriorityID = 2612601;" +
        "DELETE FROM tdContacts WHERE ContactID = 2612601; DELETE FROM tdSuppliers WHERE SupplierID = 2612601;" +
        "DELETE FROM tdAddresses WHERE AddressID BETWEEN 2612601 AND 2612602";

    // 126: three open cases of address A-12601 (two of category "Hardware 126" with priority
    // "Hoch 126", one of "Software 126"; the first also of the type-2 category "Drucker 126"), and
    // a closed one that the state filter leaves out; two comments on the first case. The first
    // three are about products of supplier L-12601, the first two opened on July 1st 2033.
    [Fact]
    public void SupportListsCountOpenCasesPerCategoryAndUserAndListTheirComments()
    {
        var oClientInfo = goSession();
        // Case 2612603 has CasePriority 0, which matches no priority row, and no project. Case
        // 2612604 has SupplierID 0. Only case 2612601 has a Category2. HandlingUser is 'EMP' for
        // case 2612602 and 'ADM' for the others.
        mExec(oClientInfo, sRemoveSupport,
            "INSERT INTO tdAddresses (AddressID, AddressNumber, Matchcode) VALUES (2612601, 'A-12601', 'Supportkunde'), (2612602, 'A-12602', 'Lieferant 126')",
            "INSERT INTO tdSuppliers (SupplierID, SupplierNumber, AddressID) VALUES (2612601, 'L-12601', 2612602)",
            "INSERT INTO tdContacts (ContactID, AddressID, Matchcode) VALUES (2612601, 2612601, 'Herr Berg')",
            "INSERT INTO tdSupportCaseStates VALUES (2612601, 'Offen 126'), (2612602, 'Erledigt 126')",
            "INSERT INTO tdSupportCasePriorities VALUES (2612601, 'Hoch 126')",
            "INSERT INTO tdSupportCategories (CategoryID, CategoryType, CategoryDesc) VALUES (2612601, 1, 'Hardware 126'), (2612602, 1, 'Software 126'), " +
            "(2612603, 2, 'Drucker 126')",
            "INSERT INTO tdSupportCases (CaseID, CaseNumber, CaseDesc, AddressID, ContactID, CaseState, CasePriority, Category1, Category2, HandlingUser, " +
            "SupportQuestion, ProjectID, ChangeUser, SupplierID, CreationDate) VALUES " +
            "(2612601, 'SC-12601', 'Drucker streikt', 2612601, 2612601, 2612601, 2612601, 2612601, 2612603, 'ADM', '<b>Papierstau</b>', 2612601, 'ADM', 2612601, '2033-07-01 08:00'), " +
            "(2612602, 'SC-12602', 'Netzteil defekt', 2612601, 2612601, 2612601, 2612601, 2612601, NULL, 'EMP', 'Kein Strom', 2612601, 'EMP', 2612601, '2033-07-01 17:00'), " +
            "(2612603, 'SC-12603', 'Update fehlt', 2612601, 2612601, 2612601, 0, 2612602, NULL, 'ADM', 'Version?', NULL, 'ADM', 2612601, '2033-07-05'), " +
            "(2612604, 'SC-12604', 'Erledigt', 2612601, 2612601, 2612602, 2612601, 2612602, NULL, 'ADM', '', 2612601, 'ADM', 0, '2033-07-05')",
            "INSERT INTO tdSupportCaseComments (CommentID, CaseID, AddressID, ContactID, CommentText, CreationDate) VALUES " +
            "(2612601, 2612601, 2612601, 2612601, 'Techniker informiert', '2033-07-02 10:00'), (2612602, 2612601, NULL, NULL, 'Teil bestellt', '2033-07-03 09:00')");
        try
        {
            // State 2612601 ("Offen 126") is the filter. SC-12604, in state 2612602, gives no row
            // or count in the reports that use it.
            const string sOpen = "<txtCaseState>2612601</txtCaseState>";
            // Each priority a column (pri + its position by description), the total last.
            var rs = ReportRowsTests.mrsRun(oClientInfo, "StateCategory1", sOpen);
            // Hardware 126 counts cases 2612601 and 2612602, and Software 126 counts only 2612603.
            Assert.Equal("Hardware 126|2;Software 126|1;", msRows(rs, 0, "sumall"));
            int lHigh = 0;
            // lHigh becomes the zero-based position of priority 2612601 among all priority rows
            // ordered by PriorityDesc, so the column name follows whatever other priorities the
            // database already holds. The loop stops only on that row, which the insert above
            // provides.
            for (var frs = DataMethods.gfrsGetFastRecordset(oClientInfo, "PriorityID", "tdSupportCasePriorities", "", "", "PriorityDesc"); frs[0].lValue != 2612601; frs.MoveNext()) lHigh++;
            // Both Hardware cases have priority 2612601. Software's open case has priority 0, so
            // its cell in that column is 0.
            Assert.Equal(new[] { "2", "0" }, gasColumn(rs, "pri" + lHigh));
            // The reporting name's last digit picks the category type: type 2, with the cases of none.
            Assert.Equal("|2;Drucker 126|1;", msRows(ReportRowsTests.mrsRun(oClientInfo, "StateCategory2", sOpen), 0, "sumall"));
            // HandlingUser shows user names: 'ADM' for cases 2612601 and 2612603, and 'EMP' for
            // 2612602.
            Assert.Equal("Administrator|2;Employee|1;", msRows(ReportRowsTests.mrsRun(oClientInfo, "StateUser", sOpen), "HandlingUser", "sumall"));
            rs = ReportRowsTests.mrsRun(oClientInfo, "SupportCaseList", sOpen + "<cboOrder>SC.CaseNumber</cboOrder>");
            // The markup in SupportQuestion comes back HTML-encoded, "<" as "&lt;", while plain
            // text such as "Kein Strom" is unchanged.
            Assert.Equal("SC-12601|Herr Berg|Offen 126|&lt;b&gt;Papierstau&lt;/b&gt;;SC-12602|Herr Berg|Offen 126|Kein Strom;SC-12603|Herr Berg|Offen 126|Version?;",
                msRows(rs, "CaseNumber", "Ansprechpartner", "CaseStateDesc", "SupportQuestion"));
            // Project 2612601 holds cases 2612601, 2612602 and 2612604, and 2612603 has none. No
            // state filter is given here, so the closed SC-12604 appears with Software 126.
            Assert.Equal("SC-12601|Hardware 126;SC-12602|Hardware 126;SC-12604|Software 126;", msRows(ReportRowsTests.mrsRun(oClientInfo, "SupportProjectsList",
                "<txtProjectID>2612601</txtProjectID><txtCasePriority>-1</txtCasePriority><cboOrderBy>sc.CaseNumber</cboOrderBy>"), "CaseNumber", "CategoryDesc"));
            // The supplier's cases opened on a day, or of a category.
            rs = ReportRowsTests.mrsRun(oClientInfo, "SupportSuppliersList", "<txtCreationDateFrom>01.07.2033</txtCreationDateFrom><txtCreationDateTo>01.07.2033</txtCreationDateTo>");
            // Only cases 2612601 (08:00) and 2612602 (17:00) were created on 1 July. Both count,
            // though the second lies late in that day. Column 2 is the supplier address's
            // matchcode.
            Assert.Equal("L-12601|Lieferant 126|2;", msRows(rs, 1, 2, "sumall"));
            // Both of those cases have priority 2612601, so its column holds 2.
            Assert.Equal(new[] { "2" }, gasColumn(rs, "pri" + lHigh));
            // Category1 2612602 holds SC-12603 and SC-12604, but SC-12604 has SupplierID 0, so
            // L-12601 counts 1.
            Assert.Equal("L-12601|1;", msRows(ReportRowsTests.mrsRun(oClientInfo, "SupportSuppliersList", "<txtCategory1>2612602</txtCategory1>"), 1, "sumall"));
            rs = ReportRowsTests.mrsRun(oClientInfo, "Comments", "<txtSupportCaseFromExt>SC-12601</txtSupportCaseFromExt><txtSupportCaseToExt>SC-12604</txtSupportCaseToExt><cboOrder>scc.CreationDate</cboOrder>");
            // Both comments belong to SC-12601, in creation order. The second has no address or
            // contact, so columns 2 and 4 are empty.
            Assert.Equal("SC-12601|A-12601|Herr Berg|Techniker informiert;SC-12601|||Teil bestellt;", msRows(rs, 0, 2, 4, 7));
        }
        finally { mExec(oClientInfo, sRemoveSupport); }
    }
    /// <summary>
    /// The opportunities go first, then the linked order with its positions, the rating, the phase,
    /// the representative, the customer and the addresses.
    /// </summary>
    const string sRemoveOpps = "DELETE FROM tdSalesOpportunities WHERE OpportunityID BETWEEN 2612560 AND 2612569;" +
        "DELETE FROM tdSalesOrderPos WHERE OrderID = 2612565; DELETE FROM tdSalesOrders WHERE OrderID = 2612565;" +
        "DELETE FROM tdSalesOpportunityRatings WHERE RatingID = 2612561; DELETE FROM tdSalesOpportunitySalesPhases WHERE PhaseID = 2612561;" +
        "DELETE FROM tdRepresentatives WHERE RepresentativeID = 2612561; DELETE FROM tdCustomers WHERE CustomerID = 2612561;" +
        "DELETE FROM tdAddresses WHERE AddressID BETWEEN 2612560 AND 2612569";

    // Two opportunities of customer K-12561, rated "Heiss 125" (80 %): an open one of 1000 in the
    // offer phase (50 %), worth 400, and a completed one of 500 with no phase, worth 400 too. The
    // first became order AB-12565, its positions of product groups PGA (600) and PGB (400).
    [Fact]
    public void OpportunityListsRateTheOpportunitiesOfAnAddress()
    {
        var oClientInfo = goSession();
        // The order link is set by UPDATE once the order exists, and only on opportunity 2612561.
        // 'Dach' has SalesPhaseID NULL and Completed -1.
        mExec(oClientInfo, sRemoveOpps,
            "INSERT INTO tdAddresses (AddressID, AddressNumber, Matchcode) VALUES (2612561, 'A-12561', 'Chancenkunde'), (2612562, 'A-12562', 'Vertreter Fuenf')",
            "INSERT INTO tdCustomers (CustomerID, CustomerNumber, AddressID) VALUES (2612561, 'K-12561', 2612561)",
            "INSERT INTO tdRepresentatives (RepresentativeID, AddressID, RepresentativeNumber) VALUES (2612561, 2612562, 'V-12561')",
            "INSERT INTO tdSalesOpportunityRatings VALUES (2612561, 'Heiss 125', 80)",
            "INSERT INTO tdSalesOpportunitySalesPhases VALUES (2612561, 'Angebot 125', 50, 50)",
            "INSERT INTO tdSalesOpportunities (OpportunityID, OpportunityDesc, OpportunityDate, AddressID, CustomerID, RepresentativeID, OpportunityRating, " +
            "SalesPhaseID, OrderSumInternal, Completed, DivisionNr) VALUES " +
            "(2612561, 'Neue Halle', '2033-04-10', 2612561, 2612561, 2612561, 2612561, 2612561, 1000, 0, 1), " +
            "(2612562, 'Dach', '2033-05-20', 2612561, 2612561, 2612561, 2612561, NULL, 500, -1, 1)",
            "INSERT INTO tdSalesOrders (OrderID, OrderNumber, OrderType, CustomerID, AddressID, Matchcode, OrderState, DivisionNr) VALUES " +
            "(2612565, 'AB-12565', 2, 2612561, 2612561, 'Chancenkunde', 1, 1)",
            "INSERT INTO tdSalesOrderPos (OrderPosID, OrderID, PosIndex, PosType, ProductGroup, InternalTurnover) VALUES (2612565, 2612565, 1, 1, 'PGA', 600), " +
            "(2612566, 2612565, 2, 1, 'PGB', 400)",
            "UPDATE tdSalesOpportunities SET OrderID = 2612565 WHERE OpportunityID = 2612561");
        try
        {
            const string sAddress = "<txtAddressFromExt>A-12561</txtAddressFromExt><txtAddressToExt>A-12561</txtAddressToExt>";
            var rs = ReportRowsTests.mrsRun(oClientInfo, "OppsList", sAddress + "<cboOrder>OpportunityDate</cboOrder>");
            // Column 16 is the combined chance: 80 × 50 / 100 = 40 for 'Neue Halle', and 80 for
            // 'Dach' without a phase. Column 17 is the worth: 1000 × 40 % = 400 and 500 × 80 % =
            // 400. SalesState reads Completed 0 as "offen" and -1 as "erledigt".
            Assert.Equal("Neue Halle|V-12561|Vertreter Fuenf|1000|40|400|offen;Dach|V-12561|Vertreter Fuenf|500|80|400|erledigt;",
                msRows(rs, "OpportunityDesc", "RepresentativeNumber", 10, "OrderSumInternal", 16, 17, "SalesState"));
            // Rows are grouped by the year and month of OpportunityDate. Spaces are removed from
            // the key before comparing.
            Assert.Equal(new[] { "2033;4", "2033;5" }, System.Array.ConvertAll(gasColumn(rs, "RptGroupMonth"), x => x.Replace(" ", "")));
            // cboCompleted 0 keeps only the open opportunity.
            Assert.Equal("Neue Halle;", msRows(ReportRowsTests.mrsRun(oClientInfo, "OppsList", sAddress + "<cboOrder>OpportunityDate</cboOrder><cboCompleted>0</cboCompleted>"), "OpportunityDesc"));
            rs = ReportRowsTests.mrsRun(oClientInfo, "Ratings", sAddress);
            // PhaseDesc is empty for 'Dach', yet Evaluation still gives it 400 from the rating
            // alone.
            Assert.Equal("Neue Halle|Angebot 125|400|offen;Dach||400|erledigt;", msRows(rs, "OpportunityDesc", "PhaseDesc", "Evaluation", "SalesState"));
            // Both worths of 400 are at or below 500, so the upper bound keeps both rows.
            Assert.Equal("Neue Halle;Dach;", msRows(ReportRowsTests.mrsRun(oClientInfo, "Ratings", sAddress + "<txtEvaluationTo>500</txtEvaluationTo>"), "OpportunityDesc"));
            // April's sums of all divisions, unfiltered: the worth under "Bewertung", as many cells as the header has.
            const string sAll = "<chkAllDivisions>-1</chkAllDivisions><cboOrder>OpportunityDate</cboOrder>";
            // April holds only 'Neue Halle'. Cells 9 to 13 give the label, its sum 1000, two empty
            // cells and its worth 400, written with a thousands point and a decimal comma.
            Assert.Equal("Summe|1.000,00|||400,00", msFooter(oClientInfo, "OppsList", sAll, "2033;4", 8, 5));
            // Without Skip or Take, the group footer must have exactly as many cells as the header
            // has items for the same dialog.
            Assert.Equal(goReport(oClientInfo, "OppsList").goGetRptHeader(oClientInfo, "<DlgParams>" + sAll + "</DlgParams>").gcolGetItems().Count(), msFooter(oClientInfo, "OppsList", sAll, "2033;4").Split('|').Length);
            // The order's product groups share the opportunity's worth by their turnover.
            rs = ReportRowsTests.mrsRun(oClientInfo, "OpportunityProductGroup", sAddress + "<cboUseProductGroup>0</cboUseProductGroup>");
            // The worth of 400 is split by each position's InternalTurnover over the order's 1000:
            // PGA gets 400 × 600 / 1000 = 240 and PGB 400 × 400 / 1000 = 160.
            Assert.Equal("AB-12565|600|240;AB-12565|400|160;", msRows(rs, "OrderNumber", "hiddenEvaluation2", "Evaluation"));
            // One group per year, month and product group of the order positions.
            Assert.Equal(new[] { "2033;4;PGA", "2033;4;PGB" }, System.Array.ConvertAll(gasColumn(rs, "RptGroup"), x => x.Replace(" ", "")));
            // A position without product group: its group's footer sums it too.
            mExec(oClientInfo, "UPDATE tdSalesOrderPos SET ProductGroup = NULL WHERE OrderPosID = 2612566");
            // With the PGB position now having no product group, its group key ends in an empty
            // part, "2033;4;", and that footer sums the position's 160.
            Assert.Equal("Summe|160,00", msFooter(oClientInfo, "OpportunityProductGroup", sAddress + "<cboUseProductGroup>0</cboUseProductGroup>", "2033;4;", 6, 2));
        }
        finally { mExec(oClientInfo, sRemoveOpps); }
    }
    /// <summary>
    /// Orders go first, then the customers, the representative and the addresses.
    /// </summary>
    const string sRemoveCycle = "DELETE FROM tdSalesOrders WHERE OrderID BETWEEN 2612570 AND 2612579;" +
        "DELETE FROM tdCustomers WHERE CustomerID BETWEEN 2612570 AND 2612579; DELETE FROM tdRepresentatives WHERE RepresentativeID = 2612571;" +
        "DELETE FROM tdAddresses WHERE AddressID BETWEEN 2612570 AND 2612579";

    // Three customers of representative V-12571 who order every 30 days: K-12571 last ordered 50
    // days ago (20 overdue), K-12572 10 days ago (not due), K-12573 100 days ago but is let wait
    // till next week (its delay date).
    [Fact]
    public void CustomerOrderCycleListShowsTheCustomersOverdueForAnOrder()
    {
        var oClientInfo = goSession();
        // Dates are relative to today, written as quoted 'yyyy-MM-dd' SQL literals, so the day
        // counts below hold on any day the test runs; Day(-50) is fifty days ago.
        string Day(int n) => "'" + System.DateTime.Today.AddDays(n).ToString("yyyy-MM-dd") + "'";
        // AN-12574, of OrderType 1 and five days old, is K-12571's newest row. All three customers
        // have OrderCycle 30 and representative 2612571.
        mExec(oClientInfo, sRemoveCycle,
            "INSERT INTO tdAddresses (AddressID, AddressNumber, Matchcode) VALUES (2612571, 'A-12571', 'Rhythmus Eins'), (2612572, 'A-12572', 'Rhythmus Zwei'), " +
            "(2612573, 'A-12573', 'Rhythmus Drei'), (2612574, 'A-12574', 'Vertreter Sieben')",
            "INSERT INTO tdRepresentatives (RepresentativeID, AddressID, RepresentativeNumber) VALUES (2612571, 2612574, 'V-12571')",
            "INSERT INTO tdCustomers (CustomerID, CustomerNumber, AddressID, Representative, OrderCycle, OrderCycleDelayDate) VALUES " +
            "(2612571, 'K-12571', 2612571, 2612571, 30, NULL), (2612572, 'K-12572', 2612572, 2612571, 30, NULL), (2612573, 'K-12573', 2612573, 2612571, 30, " + Day(7) + ")",
            "INSERT INTO tdSalesOrders (OrderID, OrderNumber, OrderType, CustomerID, OrderDate, OrderState, DivisionNr) VALUES " +
            "(2612571, 'AB-12571', 2, 2612571, " + Day(-50) + ", 1, 1), (2612572, 'AB-12572', 2, 2612572, " + Day(-10) + ", 1, 1), " +
            "(2612573, 'AB-12573', 2, 2612573, " + Day(-100) + ", 1, 1), (2612574, 'AN-12574', 1, 2612571, " + Day(-5) + ", 1, 1)");
        try
        {
            // Sorted by DelayDesc. K-12571 has cycle 30 and 50 days since AB-12571, so 50-30=20
            // days overdue. K-12572, 10 days after its order, is not due, and K-12573 waits for
            // its delay date, so neither gives a row here.
            const string sRep = "<txtRepresentativeID>2612571</txtRepresentativeID><cboOrder>DelayDesc</cboOrder>";
            // The offer of five days ago is no order (its type puts nothing out).
            Assert.Equal("K-12571|V-12571|30|50|20;", msRows(ReportRowsTests.mrsRun(oClientInfo, "CustomerOrderCycleList", sRep), 1, 7, 9, 11, 12));
            // chkShowDelay -1 adds the delayed K-12573, 100-30=70 days overdue. It sorts before
            // K-12571's 20, so the list runs from the largest delay down.
            Assert.Equal("K-12573|70;K-12571|20;", msRows(ReportRowsTests.mrsRun(oClientInfo, "CustomerOrderCycleList", sRep + "<chkShowDelay>-1</chkShowDelay>"), 1, 12));
            // chkShowAll -1 also adds K-12572, which is not due and comes last.
            Assert.Equal("K-12573;K-12571;K-12572;", msRows(ReportRowsTests.mrsRun(oClientInfo, "CustomerOrderCycleList",
                sRep + "<chkShowDelay>-1</chkShowDelay><chkShowAll>-1</chkShowAll>"), 1));
        }
        finally { mExec(oClientInfo, sRemoveCycle); }
    }
}
