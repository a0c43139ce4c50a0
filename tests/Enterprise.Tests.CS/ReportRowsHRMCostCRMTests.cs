/*
 * Runs HRM, cost accounting, CRM, reminder and payment batch reports the way the report viewer
 * does: rows through ReportRowsTests.mrsRun, group titles and footers through goReport, and page
 * counts through glGetRptPageCount. Every test inserts its own rows with IDs from 2630001 and
 * names containing "26h3". Each area has a dropper that deletes those rows by ID lists or ranges.
 * Tests call it before inserting, so rows left by a broken run cannot clash with the fixed IDs,
 * and again in finally. The payment tests first raise the ProcessProposalBatch event so a batch
 * file gets written, then read the cover sheet report of that batch. Expected values are strings
 * with a decimal comma, such as "1,5" and "5,50".
 */
using static TestSession;
using dorrador.Sys.Data;
using System.Linq;
using Xunit;

// The report rows of 041 HRM, 123 cost accounting, 124 CRM lists,
// 131 reminders and the payment batch reports of 056/057 run as the report viewer runs them
// (ReportRowsTests.mrsRun), with the dialog values their own code reads, on data of their own
// (IDs 2630001 and up, names with "26h3").
public class ReportRowsHRMCostCRMTests
{
    /// <summary>
    /// Hands the call to ReportRowsTests.mrsRun, so these reports produce their rows through the
    /// same runner as the other row tests.
    /// </summary>
    static Recordset mrsRun(ClientInfo oClientInfo, string sReport, string sDialog) => ReportRowsTests.mrsRun(oClientInfo, sReport, sDialog);
    /// <summary>
    /// Runs setup and cleanup SQL through DataMethods2.glDBExecute. Its return value is not looked
    /// at, so the asserts on the report rows are what show whether the data went in.
    /// </summary>
    static void Exec(ClientInfo oClientInfo, string sSql) => DataMethods2.glDBExecute(oClientInfo, sSql);

    // Two agencies; agency 2630001 with a job office in Kiel, two contracts and four employees
    // (two with the same social security number, one without), agency 2630002 with one of each.
    static void mMakeHRMData(ClientInfo oClientInfo)
    {
        // Dropping first clears rows that a broken earlier run left behind, so the fixed IDs below
        // can be inserted again.
        mDropHRMData(oClientInfo);
        // The lists ask for agency 2630001 by txtPSAID. Agency 2630002, with its one contract and
        // one employee, is there so the lists can be seen to leave another agency out.
        Exec(oClientInfo, "INSERT INTO tdHRMPersonalServiceAgencies (PSAID, PSANumber, PSAName, Competence) VALUES (2630001, 'PSA-26h3a', 'Agentur Nord 26h3', 'Kiel'), (2630002, 'PSA-26h3b', 'Agentur Süd 26h3', 'Ulm')");
        // Address 2630001 belongs to the job office. Addresses 2630011 to 2630015 belong to the
        // employees, and Name2 holds the surnames the lists return in their Name2 column.
        Exec(oClientInfo, "INSERT INTO tdAddresses (AddressID, Matchcode, Name1, Name2, Street, PostalCode, City) VALUES (2630001, 'AA Kiel 26h3', 'Arbeitsamt', 'Kiel', 'Hafen 1', '24103', 'Kiel'), " +
            "(2630011, 'Adler 26h3', 'Anna', 'Adler26h3', 'Weg 1', '24103', 'Kiel'), (2630012, 'Berg 26h3', 'Bernd', 'Berg26h3', 'Weg 2', '24105', 'Kiel'), " +
            "(2630013, 'Claus 26h3', 'Clara', 'Claus26h3', 'Weg 3', '24106', 'Kiel'), (2630014, 'Dorn 26h3', 'Dirk', 'Dorn26h3', 'Weg 4', '24107', 'Kiel'), " +
            "(2630015, 'Ernst 26h3', 'Eva', 'Ernst26h3', 'Gasse 5', '89073', 'Ulm')");
        // All three contracts use this one job office, which is why both Contracts rows show
        // "Arbeitsamt Kiel 26h3".
        Exec(oClientInfo, "INSERT INTO tdEmploymentSubOffices (EmploymentSubOfficeID, EmploymentSubOfficeNumber, EmploymentSubOfficeDesc, AddressID) VALUES (2630001, 'AA-26h3', 'Arbeitsamt Kiel 26h3', 2630001)");
        // EmployeeCount is the contract's planned count. For V-26h3-1 the EmployeeStates row shows
        // this 5 before the real total of 2 employees.
        Exec(oClientInfo, "INSERT INTO tdHRMBatchNumbers (BatchNumberID, BatchNumber, PSAID, EmploymentSubOfficeID, StartDate, EndDate, EmployeeCount) VALUES " +
            "(2630001, 'V-26h3-1', 2630001, 2630001, '2031-01-01', '2031-06-30', 5), (2630002, 'V-26h3-2', 2630001, 2630001, '2031-07-01', '2031-12-31', 2), " +
            "(2630003, 'V-26h3-3', 2630002, 2630001, '2031-01-01', '2031-12-31', 1)");
        // States 1 and 2 appear as "aktiv" and "Bewerber". M-26h3-1 and M-26h3-2 share BfaNumber
        // "11 26h3", M-26h3-3 has none and M-26h3-4 has its own, which gives the three cases
        // EmployeeCheck tells apart. The entry dates let txtDateTo 01.07.2031 cut off M-26h3-4
        // only. HourIncomingGross 20 and 18 are the hourly wages the payroll results multiply by.
        Exec(oClientInfo, "INSERT INTO tdEmployees (EmployeeID, AddressID, EmployeeNumber, PSAID, BatchNumberID, EmploymentSubOfficeID, EmployeeState, BfaNumber, EntryDate, HourIncomingGross) VALUES " +
            "(2630011, 2630011, 'M-26h3-1', 2630001, 2630001, 2630001, 1, '11 26h3', '2031-01-15', 20), (2630012, 2630012, 'M-26h3-2', 2630001, 2630001, 2630001, 2, '11 26h3', '2031-02-01', 18), " +
            "(2630013, 2630013, 'M-26h3-3', 2630001, 2630002, 2630001, 1, NULL, '2031-07-01', 0), (2630014, 2630014, 'M-26h3-4', 2630001, 2630002, 2630001, 1, '14 26h3', '2031-07-15', 0), " +
            "(2630015, 2630015, 'M-26h3-5', 2630002, 2630003, 2630001, 1, '15 26h3', '2031-03-01', 0)");
        Exec(oClientInfo, "INSERT INTO tdTimeModels (TimeModelID, TimeModelDesc) VALUES (2630001, 'Vollzeit 26h3')");
        // IsDay 1 runs 08:00 to 16:00 and IsDay 2 runs 08:00 to 12:00. These are the 8 h and 4 h
        // targets the time model report sets against Mondays and Tuesdays.
        Exec(oClientInfo, "INSERT INTO tdTimeModelEntries (TimeModelEntryID, TimeModelID, IsDay, Available, FromTime, ToTime) VALUES " +
            "(2630001, 2630001, 1, -1, '1899-12-30 08:00', '1899-12-30 16:00'), (2630002, 2630001, 2, -1, '1899-12-30 08:00', '1899-12-30 12:00')");
        // Only Adler gets the time model. Bernd's Monday therefore has a target of 0 and a Diff of
        // +2.
        Exec(oClientInfo, "UPDATE tdEmployees SET EmployeeTimeModelID=2630001 WHERE EmployeeID=2630011");
        // The two time types whose descriptions PersonalCalculationResults returns in
        // TimeTypeDesc.
        Exec(oClientInfo, "INSERT INTO tdHiringTimeTypes (TimeTypeID, TimeTypeDesc) VALUES (2630001, 'Montage 26h3'), (2630002, 'Fahrt 26h3')");
        // There are four entries in March 2031. Adler has 4 h on Monday the 3rd and 1.5 h on
        // Tuesday the 4th, and Berg has 2 h on the Monday. Ernst, of the other agency, has 1 h,
        // which the agency filter leaves out. RecordID is the employee ID, under the same EntityID
        // the calculation results use.
        Exec(oClientInfo, "INSERT INTO tdHiringTimes (EntryID, EntityID, RecordID, WorkingDate, TimeTypeID, StartTime, EndTime, Amount, EntryDesc, IsCalculated, UseForPayroll) VALUES " +
            "(2630001, 1300, 2630011, '2031-03-03', 2630001, '2031-03-03 08:00', '2031-03-03 12:00', 4, 'Halle 1', -1, -1), " +
            "(2630002, 1300, 2630011, '2031-03-04', 2630002, '2031-03-04 13:00', '2031-03-04 14:30', 1.5, 'Fahrt Ulm', 0, 0), " +
            "(2630003, 1300, 2630012, '2031-03-03', 2630001, '2031-03-03 09:00', '2031-03-03 11:00', 2, 'Halle 2', 0, -1), " +
            "(2630004, 1300, 2630015, '2031-03-03', 2630001, '2031-03-03 09:00', '2031-03-03 10:00', 1, 'Ulm', 0, -1)");
        // Two payroll batches keyed by period. Only 2019003 (batch 2630001) is asked for, so the
        // 99 h Adler has in batch 2630002 must not show.
        Exec(oClientInfo, "INSERT INTO tdHRMCalculationBatches (BatchID, BatchPeriod, BatchDate) VALUES (2630001, 2019003, '2019-04-01'), (2630002, 2019002, '2019-03-01')");
        // In period 2019003 Adler has 10 h Montage and 2.5 h Fahrt, and Berg has 8 h Montage.
        Exec(oClientInfo, "INSERT INTO tdHRMCalculationResults (BatchID, EntityID, RecordID, TimeTypeID, Amount) VALUES (2630001, 1300, 2630011, 2630001, 10), " +
            "(2630001, 1300, 2630011, 2630002, 2.5), (2630001, 1300, 2630012, 2630001, 8), (2630002, 1300, 2630011, 2630001, 99)");
    }

    /// <summary>
    /// Deletes every row mMakeHRMData inserts, plus the extra contract 2630004 added by
    /// HRMContractListsCountAContractWithoutAgency, by ID lists and ranges. It runs at the start of
    /// mMakeHRMData and in each HRM test's finally.
    /// </summary>
    static void mDropHRMData(ClientInfo oClientInfo)
    {
        Exec(oClientInfo, "DELETE FROM tdHRMCalculationResults WHERE BatchID IN (2630001, 2630002)");
        Exec(oClientInfo, "DELETE FROM tdHRMCalculationBatches WHERE BatchID IN (2630001, 2630002)");
        Exec(oClientInfo, "DELETE FROM tdHiringTimes WHERE EntryID BETWEEN 2630001 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdTimeModelEntries WHERE TimeModelEntryID BETWEEN 2630001 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdTimeModels WHERE TimeModelID BETWEEN 2630001 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdHiringTimeTypes WHERE TimeTypeID BETWEEN 2630001 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdEmployees WHERE EmployeeID BETWEEN 2630001 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdHRMBatchNumbers WHERE BatchNumberID BETWEEN 2630001 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdEmploymentSubOffices WHERE EmploymentSubOfficeID BETWEEN 2630001 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdAddresses WHERE AddressID BETWEEN 2630001 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdHRMPersonalServiceAgencies WHERE PSAID BETWEEN 2630001 AND 2630099");
    }

    /// <summary>
    /// Collects each footer item's sDesc in collection order, so callers can pick a footer cell by
    /// position. The positions differ from report to report.
    /// </summary>
    static string[] masFooter(dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter oFooter)
    {
        var col = oFooter.gcolGetItems();
        var a = new string[col.Count()];
        for (int i = 0; i < a.Length; i++) a[i] = ((dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooterItem)col[i]).sDesc;
        return a;
    }

    /// <summary>
    /// Asks a report for one group's title and footer, as the viewer does for RptGroupValue lGroup.
    /// The dialog values go inside a DlgParams element together with the report name and the group
    /// value. The title is read from the same params as the footer.
    /// </summary>
    static string[] masGroupFooter(ClientInfo oClientInfo, string sReport, string sDialog, object lGroup, out string sTitle)
    {
        var oRpt = goReport(oClientInfo, sReport);
        // For Adler's hiring times this becomes
        // "<DlgParams><REPORT>HiringTimes</REPORT><cboGroup>1</cboGroup>...<RptGroupValue>2630011</RptGroupValue></DlgParams>".
        string sParams = "<DlgParams><REPORT>" + sReport + "</REPORT>" + sDialog + "<RptGroupValue>" + lGroup + "</RptGroupValue></DlgParams>";
        sTitle = oRpt.gsGetRptInfoString(oClientInfo, sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle);
        var oFooter = oRpt.goGetRptGroupFooter(oClientInfo, sParams, lGroup);
        // A report without a group footer yields null rather than an empty array; the Contracts
        // test expects this.
        return oFooter == null ? null : masFooter(oFooter);
    }

    // 041 HRM contract lists count a contract without agency and job office, as their body lists
    // it, so it gets a page.
    [Fact]
    public void HRMContractListsCountAContractWithoutAgency()
    {
        var oClientInfo = goSession();
        mMakeHRMData(oClientInfo);
        try
        {
            // This contract has no PSAID, no job office and runs only in 2039, so the 2039 date
            // range keeps the contracts of mMakeHRMData out of the lists below.
            Exec(oClientInfo, "INSERT INTO tdHRMBatchNumbers (BatchNumberID, BatchNumber, StartDate, EndDate, EmployeeCount) VALUES (2630004, 'V-26h3-4', '2039-01-01', '2039-12-31', 1)");
            const string sDialog = "<cboGroup>0</cboGroup><cboOrder>1</cboOrder><txtDateFrom>01.01.2039</txtDateFrom><txtDateTo>31.12.2039</txtDateTo>";
            // The same dialog is sent to Contracts and EmployeeStates, and each must list the
            // contract that has no agency.
            Assert.Contains("V-26h3-4", gasColumn(mrsRun(oClientInfo, "Contracts", sDialog), "BatchNumber"));
            Assert.Contains("V-26h3-4", gasColumn(mrsRun(oClientInfo, "EmployeeStates", sDialog), "BatchNumber"));
        }
        finally { mDropHRMData(oClientInfo); }
    }

    // 041 HRM lists of an agency: its contracts, employees, employees per contract with their
    // state, the state counts per contract, and the social security check (shared numbers and
    // empty ones are listed, a number of one employee only is left out).
    [Fact]
    public void HRMListsShowAnAgencysContractsEmployeesAndStates()
    {
        var oClientInfo = goSession();
        mMakeHRMData(oClientInfo);
        try
        {
            // The agency filter shared by every list in this test.
            const string sPSA = "<txtPSAID>2630001</txtPSAID>";
            // With grouping 0 and order 1 the rows come by contract number. V-26h3-3 of agency
            // 2630002 is left out.
            var rs = mrsRun(oClientInfo, "Contracts", "<cboGroup>0</cboGroup><cboOrder>1</cboOrder>" + sPSA);
            Assert.Equal(new[] { "V-26h3-1", "V-26h3-2" }, gasColumn(rs, "BatchNumber"));
            Assert.Equal(new[] { "Arbeitsamt Kiel 26h3", "Arbeitsamt Kiel 26h3" }, gasColumn(rs, "EmploymentSubOfficeDesc"));
            // Grouped by agency, the Contracts report gives no group footer, so masGroupFooter
            // returns null. The group title for 2630001 still carries the agency's name.
            Assert.Null(masGroupFooter(oClientInfo, "Contracts", "<cboGroup>1</cboGroup><cboOrder>2</cboOrder>", 2630001, out string sTitle));
            Assert.Contains("Agentur Nord 26h3", sTitle);
            // txtDateTo 01.07.2031 leaves out Dorn, who entered on 15.07.2031. Claus entered on
            // that very day and stays, so the bound includes its own day.
            rs = mrsRun(oClientInfo, "EmployeeBaseDataSheet", "<cboGroup>1</cboGroup><cboOrder>3</cboOrder>" + sPSA + "<txtDateTo>01.07.2031</txtDateTo>");
            Assert.Equal(new[] { "Adler26h3", "Berg26h3", "Claus26h3" }, gasColumn(rs, "Name2"));
            // Grouped by agency, every row carries its agency ID in RptGroupPlanning.
            Assert.Equal(new[] { "2630001", "2630001", "2630001" }, gasColumn(rs, "RptGroupPlanning"));
            rs = mrsRun(oClientInfo, "EmployeeBatchNumbers", "<cboGroup>1</cboGroup><cboOrder>1</cboOrder>" + sPSA);
            // Two employees each for V-26h3-1 and V-26h3-2. CASE gives the state in words, and
            // Berg, with state 2, is the applicant.
            Assert.Equal(new[] { "V-26h3-1", "V-26h3-1", "V-26h3-2", "V-26h3-2" }, gasColumn(rs, "BatchNumber"));
            Assert.Equal(new[] { "aktiv", "Bewerber", "aktiv", "aktiv" }, gasColumn(rs, "CASE"));
            // Asking for state 2 keeps Berg only.
            rs = mrsRun(oClientInfo, "EmployeeBatchNumbers", "<cboGroup>0</cboGroup><cboOrder>2</cboOrder>" + sPSA + "<cboEmployeeState>2</cboEmployeeState>");
            Assert.Equal(new[] { "M-26h3-2" }, gasColumn(rs, "EmployeeNumber"));
            // The contract's planned count, then the total and the counts per state (none, active, applicant, ...).
            rs = mrsRun(oClientInfo, "EmployeeStates", "<cboGroup>0</cboGroup><cboOrder>1</cboOrder>" + sPSA);
            Assert.Equal(new[] { "V-26h3-1", "V-26h3-2" }, gasColumn(rs, "BatchNumber"));
            rs.MoveFirst();
            // Fields read by position on the first row, V-26h3-1: 5 planned, 2 employees, 0
            // without a state, 1 active and 1 applicant.
            Assert.Equal(new[] { "5", "2", "0", "1", "1" }, new[] { rs[9].sValue, rs[10].sValue, rs[11].sValue, rs[12].sValue, rs[13].sValue });
            rs = mrsRun(oClientInfo, "EmployeeStates", "<cboGroup>1</cboGroup><cboOrder>1</cboOrder>" + sPSA);
            rs.MoveFirst();
            // Grouped by agency, field 0 holds the agency ID 2630001 and the same counts sit one
            // field further on, at 10 to 14.
            Assert.Equal(new[] { "2630001", "5", "2", "0", "1", "1" }, new[] { rs[0].sValue, rs[10].sValue, rs[11].sValue, rs[12].sValue, rs[13].sValue, rs[14].sValue });
            rs = mrsRun(oClientInfo, "EmployeeCheck", "<cboGroup>0</cboGroup><cboOrder>3</cboOrder>" + sPSA);
            // Dorn's number belongs to him alone, so he is left out.
            Assert.Equal(new[] { "Adler26h3", "Berg26h3", "Claus26h3" }, gasColumn(rs, "Name2"));
            // Adler and Berg each name the other's employee ID as the holder of the same number.
            // Claus has none and shows "Leer !".
            Assert.Equal(new[] { "gleich mit:2630012", "gleich mit:2630011", "Leer !" }, gasColumn(rs, "BfaNumber"));
            // txtNameFrom B starts the range at the surname Berg, so Adler drops out. The
            // BatchNumber column shows each remaining employee's own contract.
            rs = mrsRun(oClientInfo, "EmployeeObligationFields", "<cboGroup>0</cboGroup><cboOrder>3</cboOrder>" + sPSA + "<txtNameFrom>B</txtNameFrom>");
            Assert.Equal(new[] { "M-26h3-2", "M-26h3-3", "M-26h3-4" }, gasColumn(rs, "EmployeeNumber"));
            Assert.Equal(new[] { "V-26h3-1", "V-26h3-2", "V-26h3-2" }, gasColumn(rs, "BatchNumber"));
        }
        finally { mDropHRMData(oClientInfo); }
    }

    // 041 HRM lists run with no sort order chosen (cboOrder 0): employees come by name, contracts
    // and their state counts in any order.
    [Fact]
    public void HRMListsRunWithoutASortOrder()
    {
        var oClientInfo = goSession();
        mMakeHRMData(oClientInfo);
        try
        {
            // Order 0 means no sort order is chosen.
            const string sDialog = "<cboGroup>0</cboGroup><cboOrder>0</cboOrder><txtPSAID>2630001</txtPSAID>";
            // The four employees of agency 2630001 come by surname. Ernst, of the other agency, is
            // not among them.
            Assert.Equal(new[] { "Adler26h3", "Berg26h3", "Claus26h3", "Dorn26h3" }, gasColumn(mrsRun(oClientInfo, "Employees", sDialog), "Name2"));
            // Without a chosen order the contract rows may come in either order, so both lists are
            // sorted before the comparison.
            Assert.Equal(new[] { "V-26h3-1", "V-26h3-2" }, gasColumn(mrsRun(oClientInfo, "EmployeeStates", sDialog), "BatchNumber").OrderBy(x => x));
            Assert.Equal(new[] { "V-26h3-1", "V-26h3-2" }, gasColumn(mrsRun(oClientInfo, "Contracts", sDialog), "BatchNumber").OrderBy(x => x));
        }
        finally { mDropHRMData(oClientInfo); }
    }

    // 041 time reports: an agency's time entries in a period with each employee's sum, the daily
    // sums against the employee's time model (8 h on Mondays, 4 h on Tuesdays), and the payroll
    // results of a period with the wage (hours times hourly wage).
    [Fact]
    public void HRMTimeReportsSumEntriesAgainstTimeModelAndWage()
    {
        var oClientInfo = goSession();
        mMakeHRMData(oClientInfo);
        try
        {
            // March 2031 of agency 2630001, grouped by employee (group 1) with order 1.
            const string sDialog = "<cboGroup>1</cboGroup><cboOrder>1</cboOrder><txtPSAID>2630001</txtPSAID><txtDateFrom>01.03.2031</txtDateFrom><txtDateTo>31.03.2031</txtDateTo>";
            var rs = mrsRun(oClientInfo, "HiringTimes", sDialog);
            // Ernst's entry belongs to agency 2630002 and is left out.
            Assert.Equal(new[] { "M-26h3-1", "M-26h3-1", "M-26h3-2" }, gasColumn(rs, "EmployeeNumber"));
            // Only the time of day of each entry's StartTime is shown.
            Assert.Equal(new[] { "08:00:00", "13:00:00", "09:00:00" }, gasColumn(rs, "StartTime"));
            Assert.Equal(new[] { "4", "1,5", "2" }, gasColumn(rs, "Amount"));
            // The 3rd of March 2031 is a Monday and the 4th a Tuesday, shown as a weekday
            // abbreviation plus the day.
            Assert.Equal(new[] { "Mo 03", "Di 04", "Mo 03" }, gasColumn(rs, "WorkingDay"));
            // Footer cell 7 of Adler's group sums his hours: 4 + 1.5 = 5,50. The group title is
            // his Matchcode.
            Assert.Equal("5,50", masGroupFooter(oClientInfo, "HiringTimes", sDialog, 2630011, out string sTitle)[7]);
            Assert.Equal("Adler 26h3", sTitle);
            // Status 2 narrows the rows to Adler's.
            Assert.Equal(new[] { "M-26h3-1" }, gasColumn(mrsRun(oClientInfo, "HiringTimes", sDialog + "<cboStatus>2</cboStatus>"), "EmployeeNumber"));

            // By day (order 3): Anna's Monday, Bernd's Monday (no time model), Anna's Tuesday.
            rs = mrsRun(oClientInfo, "HiringTimesTimeModel", sDialog.Replace("<cboGroup>1</cboGroup><cboOrder>1</cboOrder>", "<cboGroup>0</cboGroup><cboOrder>3</cboOrder>"));
            // Order 3 sorts by day, so both Monday rows come before Adler's Tuesday.
            Assert.Equal(new[] { "M-26h3-1", "M-26h3-2", "M-26h3-1" }, gasColumn(rs, "EmployeeNumber"));
            Assert.Equal(new[] { "4", "2", "1,5" }, gasColumn(rs, "SUMAmount"));
            // EmployeeTimeModelID holds the day's target hours from the time model: 8 on Monday, 4
            // on Tuesday, and 0 for Berg, who has no model.
            Assert.Equal(new[] { "8,00", "0,00", "4,00" }, gasColumn(rs, "EmployeeTimeModelID"));
            // Diff is worked minus target: 4 − 8 = −4, 2 − 0 = 2, and 1.5 − 4 = −2.5.
            Assert.Equal(new[] { "-4", "2", "-2,5" }, gasColumn(rs, "Diff"));
            // Worked 5.5 h against 12 h on those days, and against the 56 h of March's 5 Mondays and 4 Tuesdays.
            Assert.Equal(new[] { "5,50", "12,00", "-6,50", "-50,50" }, masGroupFooter(oClientInfo, "HiringTimesTimeModel", sDialog, 2630011, out sTitle).Skip(3));
            // The month's full target appears in the group title.
            Assert.Contains("56,00", sTitle);

            // Period 2019003 selects calculation batch 2630001.
            const string sPeriod = "<cboGroup>1</cboGroup><cboOrder>1</cboOrder><cboPeriod>2019003</cboPeriod>";
            rs = mrsRun(oClientInfo, "PersonalCalculationResults", sPeriod);
            // Ordered by employee only: an employee's two results may come in either order.
            var asRows = new System.Collections.Generic.List<string>();
            // Each row is joined into one string of employee number, time type and Incoming, so
            // whole rows can be compared.
            for (rs.MoveFirst(); !rs.EOF; rs.MoveNext()) asRows.Add(rs["EmployeeNumber"].sValue + " " + rs["TimeTypeDesc"].sValue + " " + rs["Incoming"].sValue);
            // Only Adler's two rows are sorted, and Berg's row stays last. Incoming is hours times
            // wage: 2.5 × 20 = 50, 10 × 20 = 200 and 8 × 18 = 144.
            Assert.Equal(new[] { "M-26h3-1 Fahrt 26h3 50", "M-26h3-1 Montage 26h3 200", "M-26h3-2 Montage 26h3 144" }, asRows.Take(2).OrderBy(x => x).Concat(asRows.Skip(2)));
            // From cell 4 on, Adler's footer shows 10 + 2.5 = 12,50 hours and 200 + 50 = 250,00 in
            // wages.
            Assert.Equal(new[] { "12,50", "250,00" }, masGroupFooter(oClientInfo, "PersonalCalculationResults", sPeriod, 2630011, out sTitle).Skip(4));
        }
        finally { mDropHRMData(oClientInfo); }
    }

    // 124 CRM lists on three leads of 2031: A (open, due in 2031, two competitors), B (lost to
    // competitor X after its transfer to a partner, overdue since 10.01.2026, one competitor) and
    // C (no competitor, no due date, no transfer).
    [Fact]
    public void CrmListsCountCompetitorsShowDueAndLostLeads()
    {
        var oClientInfo = goSession();
        // Dropping first clears leads a broken earlier run left behind.
        mDropCrmData(oClientInfo);
        try
        {
            // The leads, competitors and partner all get addresses from 2630021 to 2630026, inside
            // the range mDropCrmData deletes.
            Exec(oClientInfo, "INSERT INTO tdAddresses (AddressID, Matchcode) VALUES (2630021, 'Lead A 26h3'), (2630022, 'Lead B 26h3'), (2630023, 'Lead C 26h3'), " +
                "(2630024, 'Wettbewerb X 26h3'), (2630025, 'Wettbewerb Y 26h3'), (2630026, 'Partner 26h3')");
            Exec(oClientInfo, "INSERT INTO tdCompetitors (CompetitorID, AddressID, CompetitorNumber) VALUES (2630001, 2630024, 'W-26h3-X'), (2630002, 2630025, 'W-26h3-Y')");
            Exec(oClientInfo, "INSERT INTO tdPartners (PartnerID, AddressID) VALUES (2630001, 2630026)");
            // LeadState 1 and 2 appear as "Neu" and "In Arbeit". Result 0 and 2 appear in
            // DueDateList as "offen" and "Verloren". Only B has a lost competitor and a reason
            // text, and C has neither a due date nor a transfer.
            Exec(oClientInfo, "INSERT INTO tdLeads (LeadID, AddressID, LeadNumber, FirstContactDate, LeadDesc, LeadSource, LeadState, Result, TransferDate, NextDueDate, LostCompetitorID, LostReasonText) VALUES " +
                "(2630001, 2630021, 'L-26h3-A', '2031-02-01', 'Halle', 1, 1, 0, NULL, '2031-05-01', NULL, NULL), " +
                "(2630002, 2630022, 'L-26h3-B', '2031-03-01', 'Dach', 1, 2, 2, '2031-03-05', '2026-01-10', 2630001, 'Preis'), " +
                "(2630003, 2630023, 'L-26h3-C', '2031-04-01', 'Tor', 1, 1, 0, NULL, NULL, NULL, NULL)");
            // A has two competitors, B one and C none. This gives the counts 2 and 1, and keeps C
            // out of the hit list.
            Exec(oClientInfo, "INSERT INTO tdLeadCompetitors (LeadID, CompetitorID) VALUES (2630001, 2630001), (2630001, 2630002), (2630002, 2630001)");
            // B's transfer to partner 2630001, on the same day as the lead's TransferDate.
            Exec(oClientInfo, "INSERT INTO tdLeadTransfers (LeadID, PartnerID, TransferDate, TransferState) VALUES (2630002, 2630001, '2031-03-05', 1)");
            // A first contact in 2031 takes in all three leads.
            const string s2031 = "<txtFirstContactDateFrom>01.01.2031</txtFirstContactDateFrom><txtFirstContactDateTo>31.12.2031</txtFirstContactDateTo>";
            var rs = mrsRun(oClientInfo, "CompetitorHitList", s2031 + "<cboOrder>L.LeadNumber</cboOrder>");
            Assert.Equal(new[] { "L-26h3-A", "L-26h3-B" }, gasColumn(rs, "Leadnummer"));
            Assert.Equal(new[] { "2", "1" }, gasColumn(rs, "Anzahl_Mitbewerber"));
            Assert.Equal(new[] { "Neu", "In Arbeit" }, gasColumn(rs, "Status"));
            // the lead list's pages count lead A once, not once per competitor (three leads at one a page)
            string sInfo = "";
            // A page size of 1 in the session cache makes each lead a page. The page count must
            // then equal the number of leads, 3, even though A joins two competitor rows.
            oClientInfo.oSessionCache.gbSetValue("System", "MainSettings", "ReportPageSize", 1);
            // sInfo is filled by reference and not checked here.
            Assert.Equal(3, goReport(oClientInfo, "Leadlists").glGetRptPageCount(oClientInfo, "<DlgParams>" + s2031 + "</DlgParams>", ref sInfo));

            // The due range takes A and B. C, with no due date, falls out.
            const string sDue = "<txtNextDueDateFrom>01.01.2026</txtNextDueDateFrom><txtNextDueDateTo>31.12.2031</txtNextDueDateTo><cboOrder>L.LeadNumber</cboOrder>";
            rs = mrsRun(oClientInfo, "DueDateList", sDue);
            Assert.Equal(new[] { "L-26h3-A", "L-26h3-B" }, gasColumn(rs, "LeadNumber"));
            Assert.Equal(new[] { "offen", "Verloren" }, gasColumn(rs, "Ergebnis"));
            Assert.Equal(new[] { "", "Partner 26h3" }, gasColumn(rs, "Partner"));
            // Days overdue count from today for a due date already past only.
            Assert.Equal(new[] { "", (System.DateTime.Today - new System.DateTime(2026, 1, 10)).Days.ToString() }, gasColumn(rs, "DueDays"));
            // chkShowOpen keeps only the lead whose result is still open.
            Assert.Equal(new[] { "L-26h3-A" }, gasColumn(mrsRun(oClientInfo, "DueDateList", sDue + "<chkShowOpen>-1</chkShowOpen>"), "LeadNumber"));

            // The partner's leads and a lead's transfers, with the partner's result of the transfer.
            rs = mrsRun(oClientInfo, "PartnerLeads", "<txtPartnerID>2630001</txtPartnerID>");
            // Only B was transferred to partner 2630001.
            Assert.Equal(new[] { "L-26h3-B" }, gasColumn(rs, "LeadNumber"));
            // DueDateList shows the same lead as "Verloren", so the "offen" here does not come
            // from the lead's Result.
            Assert.Equal(new[] { "offen" }, gasColumn(rs, "Ergebnis"));
            // The history lists only leads that have a transfer, which is B.
            rs = mrsRun(oClientInfo, "Leadhistory", s2031 + "<cboOrder>L.LeadNumber</cboOrder>");
            Assert.Equal(new[] { "L-26h3-B" }, gasColumn(rs, "Leadnummer"));
            Assert.Equal(new[] { "Partner 26h3" }, gasColumn(rs, "Partner"));
            // The change log of 2031 takes the lead transferred then, with its loss and transfer.
            rs = mrsRun(oClientInfo, "LeadChangeLog", "<txtDateFrom>01.01.2031</txtDateFrom><txtDateTo>31.12.2031</txtDateTo>");
            // The change log groups by lead ID.
            Assert.Equal(new[] { "2630002" }, gasColumn(rs, "RptGroupValue"));
            rs.MoveFirst();
            // ShowContent is HTML table text. The winning competitor and the transfer's date and
            // partner appear in it as cells.
            Assert.Contains("<td>Wettbewerb X 26h3</td>", rs["ShowContent"].sValue);
            Assert.Contains("<td>05.03.2031</td><td>Partner 26h3</td>", rs["ShowContent"].sValue);
            rs = mrsRun(oClientInfo, "LostLeads", s2031);
            // Only B has a lost result, with its partner, winning competitor and reason text.
            Assert.Equal(new[] { "L-26h3-B" }, gasColumn(rs, "Leadnummer"));
            Assert.Equal(new[] { "Partner 26h3" }, gasColumn(rs, "Partner"));
            Assert.Equal(new[] { "Wettbewerb X 26h3" }, gasColumn(rs, "Gewinner"));
            Assert.Equal(new[] { "Preis" }, gasColumn(rs, "Grund"));
        }
        finally { mDropCrmData(oClientInfo); }
    }

    static void mDropCrmData(ClientInfo oClientInfo)
    {
        Exec(oClientInfo, "DELETE FROM tdLeadTransfers WHERE LeadID BETWEEN 2630001 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdLeadCompetitors WHERE LeadID BETWEEN 2630001 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdLeads WHERE LeadID BETWEEN 2630001 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdPartners WHERE PartnerID BETWEEN 2630001 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdCompetitors WHERE CompetitorID BETWEEN 2630001 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdAddresses WHERE AddressID BETWEEN 2630021 AND 2630039");
    }

    // 131 reminders: an open batch of creator H3X with two customers' proposals, one marked to be
    // reminded (500 invoiced, 200 paid, 5 interest, 10 fee: 315 due) and one not; the batch log
    // in detail lists only the marked one, the proposal's positions list its open items.
    [Fact]
    public void ReminderBatchLogAndProposalListTheMarkedReminders()
    {
        var oClientInfo = goSession();
        // Dropping first clears reminder rows a broken earlier run left behind.
        mDropReminderData(oClientInfo);
        try
        {
            Exec(oClientInfo, "INSERT INTO tdAddresses (AddressID, Matchcode) VALUES (2630041, 'Kunde M 26h3'), (2630042, 'Kunde N 26h3')");
            Exec(oClientInfo, "INSERT INTO tdCustomers (CustomerID, AddressID, CustomerNumber) VALUES (2630041, 2630041, 'K-26h3-1'), (2630042, 2630042, 'K-26h3-2')");
            // The creator H3X is what cboCreatorName asks for below.
            Exec(oClientInfo, "INSERT INTO tdReminderBatches (BatchID, BatchDesc, UserName, CreationDate) VALUES (2630001, 'Mahnlauf 26h3', 'H3X', '2031-02-01')");
            // Reminder 2630001 is marked (CreateReminder −1): 500 − 200 + 5 + 10 = 315 due.
            // Reminder 2630002 is not marked.
            Exec(oClientInfo, "INSERT INTO tdReminderSources (ReminderID, BatchID, CustomerID, ReminderLevel, CreateReminder, CurrUnit, SumInvoiced, SumPayed, SumInterest, ReminderFee) VALUES " +
                "(2630001, 2630001, 2630041, 1, -1, 'EUR', 500, 200, 5, 10), (2630002, 2630001, 2630042, 1, 0, 'EUR', 80, 0, 0, 0)");
            // The collection type the two open items refer to.
            Exec(oClientInfo, "INSERT INTO tdCollectionTypes (CollectionTypeID, CollectionTypeDesc) VALUES ('UEB26h3', 'Überweisung 26h3')");
            // RE-26h3-1 has 300 − 200 = 100 open. RE-26h3-2 has 200 open and a WaitState of −1.
            Exec(oClientInfo, "INSERT INTO tdOpenItemsDebtMain (OpenItemID, OpenItemNr, CustomerID, InitialDate, DueDate, CurrUnit, SumInvoiced, SumPayed, CollectionType, WaitState) VALUES " +
                "(2630001, 'RE-26h3-1', 2630041, '2031-01-02', '2031-01-16', 'EUR', 300, 200, 'UEB26h3', 0), (2630002, 'RE-26h3-2', 2630041, '2031-01-05', '2031-01-19', 'EUR', 200, 0, 'UEB26h3', -1)");
            // Of reminder 2630001's two positions, only RE-26h3-1 is marked.
            Exec(oClientInfo, "INSERT INTO tdReminderSourcesPos (ReminderID, OpenItemID, CreateReminder) VALUES (2630001, 2630001, -1), (2630001, 2630002, 0)");

            // Batch state 0 and creator H3X select the batch.
            const string sDialog = "<cboBatchState>0</cboBatchState><cboCreatorName>H3X</cboCreatorName>";
            var rs = mrsRun(oClientInfo, "BatchesStack", sDialog);
            Assert.Equal(new[] { "Mahnlauf 26h3" }, gasColumn(rs, "BatchDesc"));
            // Anzahl counts both proposals of the batch, marked or not.
            Assert.Equal(new[] { "2" }, gasColumn(rs, "Anzahl"));
            // With chkDetails the rows are proposals, and only the marked one of customer K-26h3-1
            // is listed.
            rs = mrsRun(oClientInfo, "BatchesStack", sDialog + "<chkDetails>-1</chkDetails><cboSort>2</cboSort><txtDateFrom>01.01.2031</txtDateFrom>");
            Assert.Equal(new[] { "K-26h3-1" }, gasColumn(rs, "CustomerNumber"));
            // The 315 traced above: invoiced minus paid, plus interest and fee.
            Assert.Equal(new[] { "315" }, gasColumn(rs, "Amount"));

            rs = mrsRun(oClientInfo, "SourceInfo", "<txtReminderSourceID>2630001</txtReminderSourceID>");
            Assert.Equal(new[] { "RE-26h3-1", "RE-26h3-2" }, gasColumn(rs, "OpenItemNr"));
            // "x" marks a marked position, "!" a waiting item, and Amount is the open amount of
            // each item.
            Assert.Equal(new[] { "x", "" }, gasColumn(rs, "CreateRem"));
            Assert.Equal(new[] { "100", "200" }, gasColumn(rs, "Amount"));
            Assert.Equal(new[] { "", "!" }, gasColumn(rs, "WaitSt"));
            // Footer cell 10 sums both open amounts, 100 + 200 = 300,00, marked or not. The title
            // is the customer number and Matchcode, joined by a comma.
            Assert.Equal("300,00", masGroupFooter(oClientInfo, "SourceInfo", "<txtReminderSourceID>2630001</txtReminderSourceID>", 2630001, out string sTitle)[10]);
            Assert.Equal("K-26h3-1, Kunde M 26h3", sTitle);
        }
        finally { mDropReminderData(oClientInfo); }
    }

    static void mDropReminderData(ClientInfo oClientInfo)
    {
        Exec(oClientInfo, "DELETE FROM tdReminderSourcesPos WHERE ReminderID BETWEEN 2630001 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdOpenItemsDebtMain WHERE OpenItemID BETWEEN 2630001 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdCollectionTypes WHERE CollectionTypeID='UEB26h3'");
        Exec(oClientInfo, "DELETE FROM tdReminderSources WHERE ReminderID BETWEEN 2630001 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdReminderBatches WHERE BatchID BETWEEN 2630001 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdCustomers WHERE CustomerID BETWEEN 2630041 AND 2630059");
        Exec(oClientInfo, "DELETE FROM tdAddresses WHERE AddressID BETWEEN 2630041 AND 2630059");
    }

    /// <summary>
    /// Reads one field by position from every row, for the cost reports whose amount columns these
    /// tests address by index. It leaves the recordset at EOF.
    /// </summary>
    static string[] masColumnAt(Recordset rs, int lField)
    {
        var a = new System.Collections.Generic.List<string>();
        for (rs.MoveFirst(); !rs.EOF; rs.MoveNext()) a.Add(rs[lField].sValue);
        return a.ToArray();
    }

    // 123 cost center purchase statistics in 2031: two invoices (a position of the first one on
    // cost center 2 of its own) and a credit note; per cost center and supplier, per product of a
    // supplier, and per order by the order's or the positions' cost center.
    [Fact]
    public void CostCenterPurchaseReportsSumInvoicesAndCreditNotesPerCostCenter()
    {
        var oClientInfo = goSession();
        // Dropping first clears cost rows a broken earlier run left behind.
        mDropCostData(oClientInfo);
        try
        {
            mMakeCostData(oClientInfo);
            // Periods 2031001 to 2031012 cover the booking periods of all three orders.
            const string sPeriod = "<cboPeriodFrom>2031001</cboPeriodFrom><cboPeriodTo>2031012</cboPeriodTo>";
            var rs = mrsRun(oClientInfo, "CostCenterSupplierStat", sPeriod);
            // Cost center 2630001 has B-26h3-1 of supplier 1 and B-26h3-2 of supplier 2. Cost
            // center 2630002 has the credit note B-26h3-3 of supplier 1.
            Assert.Equal(new[] { "2630001", "2630001", "2630002" }, gasColumn(rs, "rptGroupValue"));
            Assert.Equal(new[] { "L-26h3-1", "L-26h3-2", "L-26h3-1" }, gasColumn(rs, "SupplierNumber"));
            // Field 4 holds 60 for B-26h3-1, whose other position of 40 carries cost center
            // 2630002 and is not in this sum. It holds 50 for B-26h3-2 and 20 for the credit note.
            Assert.Equal(new[] { "60", "50", "20" }, masColumnAt(rs, 4));
            // Footer cell 2 of center 2630001 begins with 60 + 50 = 110,00. Split(' ') drops
            // whatever follows the amount.
            Assert.Equal("110,00", masGroupFooter(oClientInfo, "CostCenterSupplierStat", sPeriod, 2630001, out _)[2].Split(' ')[0]);

            // Supplier 1's products: P-26h3-1 with 60 from B-26h3-1, and P-26h3-2 with 20 from the
            // credit note. B-26h3-1's P-26h3-2 position of 40 does not appear.
            rs = mrsRun(oClientInfo, "CostCenterSupplierProdStat", sPeriod + "<txtSupplierID>2630001</txtSupplierID>");
            Assert.Equal(new[] { "P-26h3-1", "P-26h3-2" }, gasColumn(rs, "ProductNumber"));
            Assert.Equal(new[] { "60", "20" }, masColumnAt(rs, 4));

            rs = mrsRun(oClientInfo, "CostCenterPurchaseOrders", sPeriod);
            Assert.Equal(new[] { "B-26h3-1", "B-26h3-2", "B-26h3-3" }, gasColumn(rs, "OrderNumber"));
            // Field 7 is the net sum, gross minus tax: 119 − 19 = 100 and 59.5 − 9.5 = 50. The
            // credit note comes out negative, −(23.8 − 3.8) = −20. Field 8 holds the gross with
            // the same sign.
            Assert.Equal(new[] { "100", "50", "-20" }, masColumnAt(rs, 7));
            Assert.Equal(new[] { "119", "59,5", "-23,8" }, masColumnAt(rs, 8));
            // With chkUsePosCostCenter, B-26h3-1 is split by its positions. The position with cost
            // center 0 stays on the order's 2630001 (60), and the one on 2630002 becomes a second
            // B-26h3-1 row (40). Field 9 holds these sums.
            rs = mrsRun(oClientInfo, "CostCenterPurchaseOrders", sPeriod + "<chkUsePosCostCenter>-1</chkUsePosCostCenter>");
            Assert.Equal(new[] { "B-26h3-1", "B-26h3-2", "B-26h3-1", "B-26h3-3" }, gasColumn(rs, "OrderNumber"));
            Assert.Equal(new[] { "60", "50", "40", "-20" }, masColumnAt(rs, 9));
        }
        finally { mDropCostData(oClientInfo); }
    }

    // 123 cost journals of 2031 by group (a group takes in its subgroups' cost centers and objects
    // when asked to) and cost type (only its accounts), and the project journal, per project and
    // account or compact per project, the subproject PR26h3.1 under its main project when asked to.
    [Fact]
    public void CostJournalsFilterByGroupTreeAndCostTypeAndSumProjects()
    {
        var oClientInfo = goSession();
        mDropCostData(oClientInfo);
        try
        {
            mMakeCostData(oClientInfo);
            // Group KG26h3 (tree 26h3) holds center 2630002 directly. KG26h3U (tree 26h3.1) holds
            // center 2630001 and counts as its subgroup by the tree.
            const string sCenters = "<cboSorting>jc.BookingDate</cboSorting><cboCostCenterGroup>KG26h3</cboCostCenterGroup>";
            var rs = mrsRun(oClientInfo, "CostCenterJournalMult", sCenters);
            // Without subgroups only center 2630002's two bookings come: 30 debit and 10 credit.
            Assert.Equal(new[] { "2630002", "2630002" }, gasColumn(rs, "rptGroupValue"));
            rs = mrsRun(oClientInfo, "CostCenterJournalMult", sCenters + "<chkSubGroups>-1</chkSubGroups>");
            // With subgroups, center 2630001's booking of 100 joins them.
            Assert.Equal(new[] { "2630001", "2630002", "2630002" }, gasColumn(rs, "rptGroupValue"));
            // From cell 7 on, center 2630002's footer shows 30 debit, 10 credit and 30 − 10 = 20.
            Assert.Equal(new[] { "30,00", "10,00", "20,00" }, masGroupFooter(oClientInfo, "CostCenterJournalMult", sCenters + "<chkSubGroups>-1</chkSubGroups>", 2630002, out _).Skip(7));
            // Cost type 2630001 maps only account 2634711 (ID 2630001), so the 30 booked on
            // 2634712 drops out.
            rs = mrsRun(oClientInfo, "CostCenterJournalMult", sCenters + "<chkSubGroups>-1</chkSubGroups><txtAccountingCostType>2630001</txtAccountingCostType>");
            Assert.Equal(new[] { "2634711", "2634711" }, gasColumn(rs, "AccountNumber"));

            const string sObjects = "<cboView>Detail</cboView><cboSorting>jc.BookingDate</cboSorting><cboCostObjectiveGroup>OG26h3</cboCostObjectiveGroup>";
            rs = mrsRun(oClientInfo, "CostObjectiveJournalMult", sObjects + "<chkSubGroups>-1</chkSubGroups>");
            // Object 2630001 sits in subgroup OG26h3U and has the 100 debit and the 10 credit.
            // Object 2630002 has the 30.
            Assert.Equal(new[] { "2630001", "2630001", "2630002" }, gasColumn(rs, "rptGroupValue"));
            // Object 2630001's footer: 100 debit, 10 credit, 100 − 10 = 90.
            Assert.Equal(new[] { "100,00", "10,00", "90,00" }, masGroupFooter(oClientInfo, "CostObjectiveJournalMult", sObjects + "<chkSubGroups>-1</chkSubGroups>", 2630001, out _).Skip(7));
            // Without subgroups, group OG26h3 holds only object 2630002.
            Assert.Equal(new[] { "2630002" }, gasColumn(mrsRun(oClientInfo, "CostObjectiveJournalMult", sObjects), "rptGroupValue"));
            // the detail view with no sort chosen sorts by cost object alone
            Assert.Equal(new[] { "2630002" }, gasColumn(mrsRun(oClientInfo, "CostObjectiveJournalMult", "<cboView>Detail</cboView><cboCostObjectiveGroup>OG26h3</cboCostObjectiveGroup>"), "rptGroupValue"));
            // Compact view of OG26h3U itself, narrowed to the cost type: object 2630001 sums to
            // 100 debit and 10 credit.
            rs = mrsRun(oClientInfo, "CostObjectiveJournalMult", "<cboView>Compact</cboView><cboCostObjectiveGroup>OG26h3U</cboCostObjectiveGroup><txtAccountingCostType>2630001</txtAccountingCostType>");
            Assert.Equal(new[] { "100" }, gasColumn(rs, "SumDebitAmountInternal"));
            Assert.Equal(new[] { "10" }, gasColumn(rs, "SumCreditAmountInternal"));

            // The range PR26h3 to PR26h3.9 takes in the subproject PR26h3.1.
            const string sProjects = "<txtProjectFromExt>PR26h3</txtProjectFromExt><txtProjectToExt>PR26h3.9</txtProjectToExt>";
            rs = mrsRun(oClientInfo, "CostProjectJournalMult", "<cboView>Detail</cboView>" + sProjects);
            // In detail view the group value is project number, underscore, account number. PR26h3
            // has bookings 1 and 3 on 2634711, and PR26h3.1 has booking 2 on 2634712.
            Assert.Equal(new[] { "PR26h3_2634711", "PR26h3_2634711", "PR26h3.1_2634712" }, gasColumn(rs, "rptGroupValue"));
            Assert.Equal(new[] { "100", "0", "30" }, gasColumn(rs, "DebitAmountInternal"));
            Assert.Equal(new[] { "BL-26h3-1", "BL-26h3-3", "BL-26h3-2" }, gasColumn(rs, "DocumentNumber"));
            // The contra accounts come from tdBookingJournalPos: bookings 1 and 3 go against
            // 2634712, and booking 2 against 2634711.
            Assert.Equal(new[] { "2634712", "2634712", "2634711" }, gasColumn(rs, "ContraAccountNumber"));
            // With chkSubProjectGroups, PR26h3.1's booking is filed under its main project,
            // PR26h3.
            Assert.Equal(new[] { "PR26h3_2634711", "PR26h3_2634711", "PR26h3_2634712" },
                gasColumn(mrsRun(oClientInfo, "CostProjectJournalMult", "<cboView>Detail</cboView><chkSubProjectGroups>-1</chkSubProjectGroups>" + sProjects), "rptGroupValue"));
            rs = mrsRun(oClientInfo, "CostProjectJournalMult", "<cboView>Compact</cboView>" + sProjects);
            // Compact view gives one row per project: PR26h3 with 100 debit and 10 credit,
            // PR26h3.1 with 30 and 0.
            Assert.Equal(new[] { "PR26h3", "PR26h3.1" }, gasColumn(rs, "rptGroupValue"));
            Assert.Equal(new[] { "100", "30" }, gasColumn(rs, "SumDebitAmountInternal"));
            Assert.Equal(new[] { "10", "0" }, gasColumn(rs, "SumCreditAmountInternal"));
        }
        finally { mDropCostData(oClientInfo); }
    }

    /// <summary>
    /// Inserts the cost data both cost tests read: a group tree and a journal for the cost
    /// journals, and suppliers, products, two invoices and a credit note for the purchase
    /// statistics. It expects mDropCostData to have run first.
    /// </summary>
    static void mMakeCostData(ClientInfo oClientInfo)
    {
        // Tree 26h3.1 lies under 26h3, which makes each U group a subgroup of the other group.
        Exec(oClientInfo, "INSERT INTO tdCostCenterGroups (CostCenterGroupName, CostCenterGroupTree) VALUES ('KG26h3', '26h3'), ('KG26h3U', '26h3.1')");
        Exec(oClientInfo, "INSERT INTO tdCostCenter (CostCenterID, CostCenterNumber, CostCenterGroup) VALUES (2630001, 'KS-26h3-1', 'KG26h3U'), (2630002, 'KS-26h3-2', 'KG26h3')");
        Exec(oClientInfo, "INSERT INTO tdCostObjectiveGroups (CostObjectiveGroupName, CostObjectiveGroupTree) VALUES ('OG26h3', '26h3'), ('OG26h3U', '26h3.1')");
        Exec(oClientInfo, "INSERT INTO tdCostObjectives (CostObjectiveID, CostObjectiveNumber, CostObjectiveGroup) VALUES (2630001, 'KT-26h3-1', 'OG26h3U'), (2630002, 'KT-26h3-2', 'OG26h3')");
        Exec(oClientInfo, "INSERT INTO tdImpersonalAccounts (AccountID, AccountNumber, AccountDesc) VALUES (2630001, '2634711', 'Material 26h3'), (2630002, '2634712', 'Reise 26h3')");
        Exec(oClientInfo, "INSERT INTO tdAccountingCostTypeAccounts (CostTypeID, AccountID) VALUES (2630001, 2630001)");
        Exec(oClientInfo, "INSERT INTO tdProjects (ProjectID, ProjectNumber, Matchcode) VALUES (2630001, 'PR26h3', 'Projekt 26h3'), (2630002, 'PR26h3.1', 'Teil 26h3')");
        // Journal positions give the document numbers and contra accounts. Position 2630003 is the
        // credit of 10.
        Exec(oClientInfo, "INSERT INTO tdBookingJournalPos (PosID, AccountType, AccountID, ContraAccountType, ContraAccountID, DivisionNr, BookingDate, DocumentNumber, DebitAmountInternal, CreditAmountInternal) VALUES " +
            "(2630001, 1, 2630001, 1, 2630002, 1, '2031-01-05', 'BL-26h3-1', 100, NULL), (2630002, 1, 2630002, 1, 2630001, 1, '2031-01-06', 'BL-26h3-2', 30, NULL), " +
            "(2630003, 1, 2630001, 1, 2630002, 1, '2031-01-07', 'BL-26h3-3', NULL, 10)");
        // Cost lines: 1 is center 1, object 1, PR26h3, 2634711, debit 100. 2 is center 2, object
        // 2, PR26h3.1, 2634712, debit 30. 3 is center 2, object 1, PR26h3, 2634711, credit 10.
        Exec(oClientInfo, "INSERT INTO tdBookingJournalCostAcc (JournalCostAccID, JournalPosID, ImpersonalAccountID, CostCenter, CostObjective, ProjectID, DivisionNr, BookingDate, DebitAmountInternal, CreditAmountInternal) VALUES " +
            "(2630001, 2630001, 2630001, 2630001, 2630001, 2630001, 1, '2031-01-05', 100, 0), (2630002, 2630002, 2630002, 2630002, 2630002, 2630002, 1, '2031-01-06', 30, 0), " +
            "(2630003, 2630003, 2630001, 2630002, 2630001, 2630001, 1, '2031-01-07', 0, 10)");
        Exec(oClientInfo, "INSERT INTO tdAddresses (AddressID, Matchcode) VALUES (2630061, 'Lieferant A 26h3'), (2630062, 'Lieferant B 26h3')");
        Exec(oClientInfo, "INSERT INTO tdSuppliers (SupplierID, SupplierNumber, AddressID) VALUES (2630001, 'L-26h3-1', 2630061), (2630002, 'L-26h3-2', 2630062)");
        // Type 2630001 has Fincancials −1 and type 2630002 has 1. The credit note of type 2630002
        // is the order whose sums come out negative in CostCenterPurchaseOrders.
        Exec(oClientInfo, "INSERT INTO tdPurchaseOrderTypes (OrderType, TypeDesc, Fincancials) VALUES (2630001, 'Rechnung 26h3', -1), (2630002, 'Gutschrift 26h3', 1)");
        Exec(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, Matchcode) VALUES (2630001, 'P-26h3-1', 'Schraube 26h3'), (2630002, 'P-26h3-2', 'Mutter 26h3')");
        // Gross and tax sums feed fields 7 and 8 of CostCenterPurchaseOrders. B-26h3-1 and
        // B-26h3-2 are on center 1, B-26h3-3 on center 2.
        Exec(oClientInfo, "INSERT INTO tdPurchaseOrders (OrderID, OrderNumber, OrderType, SupplierID, OrderDate, BookingPeriod, DivisionNr, CostCenter, OrderSumGross, TaxSum, CurrUnit) VALUES " +
            "(2630001, 'B-26h3-1', 2630001, 2630001, '2031-01-10', 2031001, 1, 2630001, 119, 19, 'EUR'), (2630002, 'B-26h3-2', 2630001, 2630002, '2031-02-10', 2031002, 1, 2630001, 59.5, 9.5, 'EUR'), " +
            "(2630003, 'B-26h3-3', 2630002, 2630001, '2031-03-10', 2031003, 1, 2630002, 23.8, 3.8, 'EUR')");
        // A position cost center of 0 leaves the position on its order's center. Only B-26h3-1's
        // second position names center 2630002.
        Exec(oClientInfo, "INSERT INTO tdPurchaseOrderPos (OrderPosID, OrderID, ProductID, CostCenter, Turnover, InternalTurnover) VALUES " +
            "(2630001, 2630001, 2630001, 0, 60, 60), (2630002, 2630001, 2630002, 2630002, 40, 40), (2630003, 2630002, 2630001, 0, 50, 50), (2630004, 2630003, 2630002, 0, 20, 20)");
    }

    /// <summary>
    /// Deletes what mMakeCostData inserts, by ID ranges and, for the groups, by the name prefixes
    /// KG26h3 and OG26h3. Addresses 2630061 to 2630079 are the suppliers' addresses.
    /// </summary>
    static void mDropCostData(ClientInfo oClientInfo)
    {
        Exec(oClientInfo, "DELETE FROM tdPurchaseOrderPos WHERE OrderPosID BETWEEN 2630001 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdPurchaseOrders WHERE OrderID BETWEEN 2630001 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdProducts WHERE ProductID BETWEEN 2630001 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdPurchaseOrderTypes WHERE OrderType BETWEEN 2630001 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdSuppliers WHERE SupplierID BETWEEN 2630001 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdAddresses WHERE AddressID BETWEEN 2630061 AND 2630079");
        Exec(oClientInfo, "DELETE FROM tdCostCenter WHERE CostCenterID BETWEEN 2630001 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdBookingJournalCostAcc WHERE JournalCostAccID BETWEEN 2630001 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdBookingJournalPos WHERE PosID BETWEEN 2630001 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdProjects WHERE ProjectID BETWEEN 2630001 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdAccountingCostTypeAccounts WHERE CostTypeID=2630001");
        Exec(oClientInfo, "DELETE FROM tdImpersonalAccounts WHERE AccountID BETWEEN 2630001 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdCostObjectives WHERE CostObjectiveID BETWEEN 2630001 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdCostObjectiveGroups WHERE CostObjectiveGroupName LIKE 'OG26h3%'");
        Exec(oClientInfo, "DELETE FROM tdCostCenterGroups WHERE CostCenterGroupName LIKE 'KG26h3%'");
    }

    /// <summary>
    /// Runs a cover sheet report for one batch and returns field 0 as mrsRun leaves the recordset.
    /// The tests search that text for lines ending in &lt;br&gt;.
    /// </summary>
    static string msRunCoverSheet(ClientInfo oClientInfo, string sReport, int lBatchID) =>
        mrsRun(oClientInfo, sReport, "<txtBatchID>" + lBatchID + "</txtBatchID>")[0].sValue;

    /// <summary>
    /// Builds the ProcessProposalBatch parameters. In these tests output type 1 writes the DTAUS
    /// file and 2 the SEPA transfer. The bank account 2630001 is the house bank each payment test
    /// inserts.
    /// </summary>
    static dorrador.Sys.Tools.DynamicObject moBatchParams(int lBatchID, int lOutputType)
    {
        var oParams = new dorrador.Sys.Tools.DynamicObject();
        oParams.set_Prop("OutputType", lOutputType);
        oParams.set_Prop("BatchID", lBatchID);
        oParams.set_Prop("BankAccountID", 2630001);
        oParams.set_Prop("BookingDate", new System.DateTime(2031, 3, 1));
        return oParams;
    }

    // 056/057 cover sheets of the files written for a batch through the batch event's rows: a
    // supplier payment batch as a DTAUS file (two transfers of 100.10 and 20.00, the checksums of
    // the payees' account numbers and bank codes), a debit advice batch as a DTAUS file, and a
    // customer credit batch as a DTAUS file and as a SEPA transfer. A payment in USD stops the DTAUS file, and its
    // batch has no cover sheet.
    [Fact]
    public void PaymentBatchCoverSheetsSumTheFilesWrittenForTheBatch()
    {
        var oClientInfo = goSession();
        // Dropping first clears payment rows a broken earlier run left behind.
        mDropPaymentData(oClientInfo);
        try
        {
            // The house bank. Its bank number and its account number, padded to ten digits, make
            // up the submitter line of the DTAUS sheet.
            Exec(oClientInfo, "INSERT INTO tdBankAccounts (BankAccountID, BankAccountName, IBAN, BIC, BankNumber, AccountNumber) VALUES (2630001, 'Hausbank 26h3', 'DE89370400440532013000', 'COBADEFFXXX', '37040044', '532013000')");
            Exec(oClientInfo, "INSERT INTO tdAddresses (AddressID, Name1) VALUES (2630081, 'Lieferant D 26h3'), (2630082, 'Kunde L 26h3')");
            Exec(oClientInfo, "INSERT INTO tdSuppliers (SupplierID, SupplierNumber, AddressID) VALUES (2630081, 'L-26h3-D', 2630081)");
            // The supplier's two banks: account numbers 202051 and 5400010, bank codes 12030000
            // and 50010517.
            Exec(oClientInfo, "INSERT INTO tdBankDataS (BankDataID, SupplierID, BankNumber, BankAccountNumber, BankAccountOwner) VALUES (2630081, 2630081, '12030000', '202051', 'Lieferant D'), (2630082, 2630081, '50010517', '5400010', 'Lieferant D')");
            Exec(oClientInfo, "INSERT INTO tdOpenItemsCredMain (OpenItemID, SupplierID, OpenItemNr) VALUES (2630081, 2630081, 'ER-26h3-1'), (2630082, 2630081, 'ER-26h3-2'), (2630083, 2630081, 'ER-26h3-3')");
            // Batch B26h3 pays in EUR. B26h3USD has one USD position, which the event refuses.
            Exec(oClientInfo, "INSERT INTO tdPaymentBatches (BatchID, BatchNumber, DueDate) VALUES (2630081, 'B26h3', '2031-03-02'), (2630082, 'B26h3USD', '2031-03-02')");
            // The two EUR payments sum to 100.10 + 20 = 120.10.
            Exec(oClientInfo, "INSERT INTO tdPaymentBatchPos (PosID, BatchID, OpenItemID, SupplierBankID, PaymentDesc, CurrUnit, PaymentAmount) VALUES " +
                "(2630081, 2630081, 2630081, 2630081, 'Rechnung $1', 'EUR', 100.10), (2630082, 2630081, 2630082, 2630082, '', 'EUR', 20), (2630083, 2630082, 2630083, 2630081, '', 'USD', 5)");
            string sErr = "";
            // Writes the DTAUS file for B26h3. The error text serves as the failure message.
            Assert.True(dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "PaymentProposal", "ProcessProposalBatch", "", moBatchParams(2630081, 1), ref sErr), oClientInfo.oErrors.sErrText());
            string sSheet = msRunCoverSheet(oClientInfo, "DTAUSReport", 2630081);
            Assert.Contains("Name der Diskette: B26h3<br>", sSheet);
            Assert.Contains("Anzahl C Sätze: 2<br>", sSheet);
            Assert.Contains("Summe EUR: 120,10<br>", sSheet);
            // 202051 + 5400010 = 5602061.
            Assert.Contains("Kontrollsumme Kontonummern: 5602061<br>", sSheet);
            // 12030000 + 50010517 = 62040517.
            Assert.Contains("Kontrollsumme Bankleitzahlen: 62040517<br>", sSheet);
            // Account 532013000 is padded to ten digits with a leading zero.
            Assert.Contains("Einreicher BLZ/Kto: 37040044 / 0532013000<br>", sSheet);
            // The USD position makes the event return false for batch 2630082.
            Assert.False(dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "PaymentProposal", "ProcessProposalBatch", "", moBatchParams(2630082, 1), ref sErr));
            Assert.Contains("Euro-Beträge", oClientInfo.oErrors.sErrText());
            // Clears the errors, so the next event's failure message shows only that event's
            // errors.
            oClientInfo.oErrors.bClear();
            string sInfo = "";
            // No file was written for the USD batch, so its cover sheet has 0 pages.
            Assert.Equal(0, goReport(oClientInfo, "DTAUSReport").glGetRptPageCount(oClientInfo, "<DlgParams><txtBatchID>2630082</txtBatchID></DlgParams>", ref sInfo));

            Exec(oClientInfo, "INSERT INTO tdCustomers (CustomerID, CustomerNumber, AddressID) VALUES (2630082, 'K-26h3-L', 2630082)");
            // One customer bank with bank code 12030000, used by both debit advice positions.
            Exec(oClientInfo, "INSERT INTO tdBankData (BankDataID, CustomerID, BankIBAN, BankBIC, BankNumber, BankAccountNumber, BankAccountOwner, DebitAdviceAllowed, BankCollection, DefaultBank) VALUES " +
                "(2630082, 2630082, 'DE02120300000000202051', 'BYLADEM1001', '12030000', '202051', 'Kunde L', -1, -1, -1)");
            Exec(oClientInfo, "INSERT INTO tdOpenItemsDebtMain (OpenItemID, OpenItemNr, CustomerID, AddressID, CurrUnit) VALUES (2630081, 'RE-26h3-L1', 2630082, 2630082, 'EUR'), (2630082, 'RE-26h3-L2', 2630082, 2630082, 'EUR'), (2630083, 'GS-26h3-L3', 2630082, 2630082, 'EUR')");
            Exec(oClientInfo, "INSERT INTO tdDebitAdviceBatches (BatchID, BatchNumber, DueDate) VALUES (2630081, 'LS26h3', '2031-03-02')");
            // Two debit advices of 119 and 59.5, summing to 178.50.
            Exec(oClientInfo, "INSERT INTO tdDebitAdviceBatchPos (PosID, BatchID, OpenItemID, CustomerBankID, DebitAdviceDesc, CurrUnit, DebitAdviceAmount) VALUES " +
                "(2630081, 2630081, 2630081, 2630082, 'Rechnung $1', 'EUR', 119), (2630082, 2630081, 2630082, 2630082, 'Rechnung $1', 'EUR', 59.5)");
            Assert.True(dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "DebitAdviceProposal", "ProcessProposalBatch", "", moBatchParams(2630081, 1), ref sErr), oClientInfo.oErrors.sErrText());
            sSheet = msRunCoverSheet(oClientInfo, "DTAUSDAReport", 2630081);
            Assert.Contains("Sammeleinziehungsauftrag", sSheet);
            Assert.Contains("Anzahl C Sätze: 2<br>", sSheet);
            Assert.Contains("Summe EUR: 178,50<br>", sSheet);
            // Both positions use bank code 12030000: 2 × 12030000 = 24060000.
            Assert.Contains("Kontrollsumme Bankleitzahlen: 24060000<br>", sSheet);

            // Two credit batches. 2630082 shares its ID with the USD supplier batch.
            Exec(oClientInfo, "INSERT INTO tdPaymentDebtBatches (BatchID, BatchNumber, DueDate) VALUES (2630081, 'GS26h3', '2031-03-03'), (2630082, 'GS26h3D', '2031-03-03')");
            // Each credit position is −50, and the sheets show 50,00.
            Exec(oClientInfo, "INSERT INTO tdPaymentDebtBatchPos (PosID, BatchID, OpenItemID, CustomerBankID, PaymentDesc, CurrUnit, PaymentAmount) VALUES " +
                "(2630081, 2630081, 2630083, 2630082, 'Gutschrift $1', 'EUR', -50), (2630082, 2630082, 2630083, 2630082, 'Gutschrift $1', 'EUR', -50)");
            // Output type 1 writes credit batch 2630082 as a DTAUS file.
            Assert.True(dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "PaymentDebtProposal", "ProcessProposalBatch", "", moBatchParams(2630082, 1), ref sErr), oClientInfo.oErrors.sErrText());
            sSheet = msRunCoverSheet(oClientInfo, "DTAUSReportDebt", 2630082);
            Assert.Contains("Name der Diskette: GS26h3D<br>", sSheet);
            Assert.Contains("Anzahl C Sätze: 1<br>", sSheet);
            Assert.Contains("Summe EUR: 50,00<br>", sSheet);
            // One position on bank code 12030000.
            Assert.Contains("Kontrollsumme Bankleitzahlen: 12030000<br>", sSheet);
            // The file is named after the credit batch, not the supplier batch of the same ID.
            Assert.Equal("GS26h3D.txt", DataMethods.gsGetDBValue(oClientInfo, "OutputFileName", "tdPaymentDebtBatches", "BatchID=2630082"));
            // Output type 2 writes credit batch 2630081 as a SEPA transfer.
            Assert.True(dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "PaymentDebtProposal", "ProcessProposalBatch", "", moBatchParams(2630081, 2), ref sErr), oClientInfo.oErrors.sErrText());
            sSheet = msRunCoverSheet(oClientInfo, "SEPAPaymentReportDebt", 2630081);
            Assert.Contains("Name der Diskette: GS26h3<br>", sSheet);
            Assert.Contains("Anzahl überweisungen: 1<br>", sSheet);
            Assert.Contains("Summe der Beträge (EUR): 50,00", sSheet);
            Assert.Contains("IBAN des Absenders: DE89370400440532013000<br>", sSheet);
        }
        finally { mDropPaymentData(oClientInfo); }
    }

    // 056 DTAUSDA with IgnoreErrors: a position whose customer bank is missing after a valid one
    // takes no bank code or account of the position before it.
    [Fact]
    public void DebitAdviceFileTakesNoBankOfThePositionBeforeForAMissingBank()
    {
        var oClientInfo = goSession();
        mDropPaymentData(oClientInfo);
        try
        {
            Exec(oClientInfo, "INSERT INTO tdBankAccounts (BankAccountID, BankAccountName, IBAN, BIC, BankNumber, AccountNumber) VALUES (2630001, 'Hausbank 26h3', 'DE89370400440532013000', 'COBADEFFXXX', '37040044', '532013000')");
            Exec(oClientInfo, "INSERT INTO tdAddresses (AddressID, Name1) VALUES (2630082, 'Kunde L 26h3')");
            Exec(oClientInfo, "INSERT INTO tdCustomers (CustomerID, CustomerNumber, AddressID) VALUES (2630082, 'K-26h3-L', 2630082)");
            Exec(oClientInfo, "INSERT INTO tdBankData (BankDataID, CustomerID, BankIBAN, BankBIC, BankNumber, BankAccountNumber, BankAccountOwner, DebitAdviceAllowed, BankCollection, DefaultBank) VALUES " +
                "(2630082, 2630082, 'DE02120300000000202051', 'BYLADEM1001', '12030000', '202051', 'Kunde L', -1, -1, -1)");
            Exec(oClientInfo, "INSERT INTO tdOpenItemsDebtMain (OpenItemID, OpenItemNr, CustomerID, AddressID, CurrUnit) VALUES (2630081, 'RE-26h3-L1', 2630082, 2630082, 'EUR'), (2630082, 'RE-26h3-L2', 2630082, 2630082, 'EUR')");
            Exec(oClientInfo, "INSERT INTO tdDebitAdviceBatches (BatchID, BatchNumber, DueDate) VALUES (2630081, 'LS26h3', '2031-03-02')");
            // The second position points at customer bank 2630099, which has no tdBankData row.
            Exec(oClientInfo, "INSERT INTO tdDebitAdviceBatchPos (PosID, BatchID, OpenItemID, CustomerBankID, DebitAdviceDesc, CurrUnit, DebitAdviceAmount) VALUES " +
                "(2630081, 2630081, 2630081, 2630082, 'Rechnung $1', 'EUR', 119), (2630082, 2630081, 2630082, 2630099, 'Rechnung $1', 'EUR', 59.5)");
            var oParams = moBatchParams(2630081, 1);
            // IgnoreErrors lets the run go on past the missing bank and still write the file.
            oParams.set_Prop("IgnoreErrors", true);
            string sErr = "";
            // The return value is not checked. The error text below shows that the missing bank
            // was noticed.
            dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "DebitAdviceProposal", "ProcessProposalBatch", "", oParams, ref sErr);
            Assert.Contains("Keine Kundenbank", oClientInfo.oErrors.sErrText());
            oClientInfo.oErrors.bClear();
            string sSheet = msRunCoverSheet(oClientInfo, "DTAUSDAReport", 2630081);
            // Both positions are counted, but the checksum is the first bank's 12030000 alone. Had
            // the second position taken over the first one's bank, it would be 24060000, as in the
            // test before.
            Assert.Contains("Anzahl C Sätze: 2<br>", sSheet);
            Assert.Contains("Kontrollsumme Bankleitzahlen: 12030000<br>", sSheet);
        }
        finally { mDropPaymentData(oClientInfo); }
    }

    /// <summary>
    /// Deletes the rows of both payment tests: credit batches, debit advices, customer side,
    /// supplier batches, supplier side and the house bank. Positions are deleted before their
    /// batches.
    /// </summary>
    static void mDropPaymentData(ClientInfo oClientInfo)
    {
        Exec(oClientInfo, "DELETE FROM tdPaymentDebtBatchPos WHERE BatchID IN (2630081, 2630082)");
        Exec(oClientInfo, "DELETE FROM tdPaymentDebtBatches WHERE BatchID IN (2630081, 2630082)");
        Exec(oClientInfo, "DELETE FROM tdDebitAdviceBatchPos WHERE BatchID=2630081");
        Exec(oClientInfo, "DELETE FROM tdDebitAdviceBatches WHERE BatchID=2630081");
        Exec(oClientInfo, "DELETE FROM tdOpenItemsDebtMain WHERE OpenItemID BETWEEN 2630081 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdBankData WHERE BankDataID=2630082");
        Exec(oClientInfo, "DELETE FROM tdCustomers WHERE CustomerID=2630082");
        Exec(oClientInfo, "DELETE FROM tdPaymentBatchPos WHERE BatchID IN (2630081, 2630082)");
        Exec(oClientInfo, "DELETE FROM tdPaymentBatches WHERE BatchID IN (2630081, 2630082)");
        Exec(oClientInfo, "DELETE FROM tdOpenItemsCredMain WHERE OpenItemID BETWEEN 2630081 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdBankDataS WHERE BankDataID BETWEEN 2630081 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdSuppliers WHERE SupplierID=2630081");
        Exec(oClientInfo, "DELETE FROM tdAddresses WHERE AddressID BETWEEN 2630081 AND 2630099");
        Exec(oClientInfo, "DELETE FROM tdBankAccounts WHERE BankAccountID=2630001");
    }
}
