using static TestSession;
using dorrador.Sys.Data;
using System.Linq;
using Xunit;

// Issue 26 (helper 3's parts): the report rows of 041 HRM, 123 cost accounting, 124 CRM lists,
// 131 reminders and the payment batch reports of 056/057 run as the report viewer runs them
// (ReportRows26Tests.mrsRun), with the dialog values their own code reads, on data of their own
// (IDs 2630001 and up, names with "26h3").
public class ReportRows26HRMCostCRMTests
{
    static Recordset mrsRun(ClientInfo oClientInfo, string sReport, string sDialog) => ReportRows26Tests.mrsRun(oClientInfo, sReport, sDialog);
    static void Exec(ClientInfo oClientInfo, string sSql) => DataMethods2.glDBExecute(oClientInfo, sSql);

    // Two agencies; agency 2630001 with a job office in Kiel, two contracts and four employees
    // (two with the same social security number, one without), agency 2630002 with one of each.
    static void mMakeHRMData(ClientInfo oClientInfo)
    {
        mDropHRMData(oClientInfo);
        Exec(oClientInfo, "INSERT INTO tdHRMPersonalServiceAgencies (PSAID, PSANumber, PSAName, Competence) VALUES (2630001, 'PSA-26h3a', 'Agentur Nord 26h3', 'Kiel'), (2630002, 'PSA-26h3b', 'Agentur Süd 26h3', 'Ulm')");
        Exec(oClientInfo, "INSERT INTO tdAddresses (AddressID, Matchcode, Name1, Name2, Street, PostalCode, City) VALUES (2630001, 'AA Kiel 26h3', 'Arbeitsamt', 'Kiel', 'Hafen 1', '24103', 'Kiel'), " +
            "(2630011, 'Adler 26h3', 'Anna', 'Adler26h3', 'Weg 1', '24103', 'Kiel'), (2630012, 'Berg 26h3', 'Bernd', 'Berg26h3', 'Weg 2', '24105', 'Kiel'), " +
            "(2630013, 'Claus 26h3', 'Clara', 'Claus26h3', 'Weg 3', '24106', 'Kiel'), (2630014, 'Dorn 26h3', 'Dirk', 'Dorn26h3', 'Weg 4', '24107', 'Kiel'), " +
            "(2630015, 'Ernst 26h3', 'Eva', 'Ernst26h3', 'Gasse 5', '89073', 'Ulm')");
        Exec(oClientInfo, "INSERT INTO tdEmploymentSubOffices (EmploymentSubOfficeID, EmploymentSubOfficeNumber, EmploymentSubOfficeDesc, AddressID) VALUES (2630001, 'AA-26h3', 'Arbeitsamt Kiel 26h3', 2630001)");
        Exec(oClientInfo, "INSERT INTO tdHRMBatchNumbers (BatchNumberID, BatchNumber, PSAID, EmploymentSubOfficeID, StartDate, EndDate, EmployeeCount) VALUES " +
            "(2630001, 'V-26h3-1', 2630001, 2630001, '2031-01-01', '2031-06-30', 5), (2630002, 'V-26h3-2', 2630001, 2630001, '2031-07-01', '2031-12-31', 2), " +
            "(2630003, 'V-26h3-3', 2630002, 2630001, '2031-01-01', '2031-12-31', 1)");
        Exec(oClientInfo, "INSERT INTO tdEmployees (EmployeeID, AddressID, EmployeeNumber, PSAID, BatchNumberID, EmploymentSubOfficeID, EmployeeState, BfaNumber, EntryDate, HourIncomingGross) VALUES " +
            "(2630011, 2630011, 'M-26h3-1', 2630001, 2630001, 2630001, 1, '11 26h3', '2031-01-15', 20), (2630012, 2630012, 'M-26h3-2', 2630001, 2630001, 2630001, 2, '11 26h3', '2031-02-01', 18), " +
            "(2630013, 2630013, 'M-26h3-3', 2630001, 2630002, 2630001, 1, NULL, '2031-07-01', 0), (2630014, 2630014, 'M-26h3-4', 2630001, 2630002, 2630001, 1, '14 26h3', '2031-07-15', 0), " +
            "(2630015, 2630015, 'M-26h3-5', 2630002, 2630003, 2630001, 1, '15 26h3', '2031-03-01', 0)");
        Exec(oClientInfo, "INSERT INTO tdTimeModels (TimeModelID, TimeModelDesc) VALUES (2630001, 'Vollzeit 26h3')");
        Exec(oClientInfo, "INSERT INTO tdTimeModelEntries (TimeModelEntryID, TimeModelID, IsDay, Available, FromTime, ToTime) VALUES " +
            "(2630001, 2630001, 1, -1, '1899-12-30 08:00', '1899-12-30 16:00'), (2630002, 2630001, 2, -1, '1899-12-30 08:00', '1899-12-30 12:00')");
        Exec(oClientInfo, "UPDATE tdEmployees SET EmployeeTimeModelID=2630001 WHERE EmployeeID=2630011");
        Exec(oClientInfo, "INSERT INTO tdHiringTimeTypes (TimeTypeID, TimeTypeDesc) VALUES (2630001, 'Montage 26h3'), (2630002, 'Fahrt 26h3')");
        Exec(oClientInfo, "INSERT INTO tdHiringTimes (EntryID, EntityID, RecordID, WorkingDate, TimeTypeID, StartTime, EndTime, Amount, EntryDesc, IsCalculated, UseForPayroll) VALUES " +
            "(2630001, 1300, 2630011, '2031-03-03', 2630001, '2031-03-03 08:00', '2031-03-03 12:00', 4, 'Halle 1', -1, -1), " +
            "(2630002, 1300, 2630011, '2031-03-04', 2630002, '2031-03-04 13:00', '2031-03-04 14:30', 1.5, 'Fahrt Ulm', 0, 0), " +
            "(2630003, 1300, 2630012, '2031-03-03', 2630001, '2031-03-03 09:00', '2031-03-03 11:00', 2, 'Halle 2', 0, -1), " +
            "(2630004, 1300, 2630015, '2031-03-03', 2630001, '2031-03-03 09:00', '2031-03-03 10:00', 1, 'Ulm', 0, -1)");
        Exec(oClientInfo, "INSERT INTO tdHRMCalculationBatches (BatchID, BatchPeriod, BatchDate) VALUES (2630001, 2019003, '2019-04-01'), (2630002, 2019002, '2019-03-01')");
        Exec(oClientInfo, "INSERT INTO tdHRMCalculationResults (BatchID, EntityID, RecordID, TimeTypeID, Amount) VALUES (2630001, 1300, 2630011, 2630001, 10), " +
            "(2630001, 1300, 2630011, 2630002, 2.5), (2630001, 1300, 2630012, 2630001, 8), (2630002, 1300, 2630011, 2630001, 99)");
    }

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

    static string[] masFooter(dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter oFooter)
    {
        var col = oFooter.gcolGetItems();
        var a = new string[col.Count()];
        for (int i = 0; i < a.Length; i++) a[i] = ((dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooterItem)col[i]).sDesc;
        return a;
    }

    static string[] masGroupFooter(ClientInfo oClientInfo, string sReport, string sDialog, int lGroup, out string sTitle)
    {
        var oRpt = goReport(oClientInfo, sReport);
        string sParams = "<DlgParams><REPORT>" + sReport + "</REPORT>" + sDialog + "<RptGroupValue>" + lGroup + "</RptGroupValue></DlgParams>";
        sTitle = oRpt.gsGetRptInfoString(oClientInfo, sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle);
        var oFooter = oRpt.goGetRptGroupFooter(oClientInfo, sParams, lGroup);
        return oFooter == null ? null : masFooter(oFooter);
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
            const string sPSA = "<txtPSAID>2630001</txtPSAID>";
            var rs = mrsRun(oClientInfo, "Contracts", "<cboGroup>0</cboGroup><cboOrder>1</cboOrder>" + sPSA);
            Assert.Equal(new[] { "V-26h3-1", "V-26h3-2" }, gasColumn(rs, "BatchNumber"));
            Assert.Equal(new[] { "Arbeitsamt Kiel 26h3", "Arbeitsamt Kiel 26h3" }, gasColumn(rs, "EmploymentSubOfficeDesc"));
            Assert.Null(masGroupFooter(oClientInfo, "Contracts", "<cboGroup>1</cboGroup><cboOrder>2</cboOrder>", 2630001, out string sTitle));
            Assert.Contains("Agentur Nord 26h3", sTitle);
            rs = mrsRun(oClientInfo, "EmployeeBaseDataSheet", "<cboGroup>1</cboGroup><cboOrder>3</cboOrder>" + sPSA + "<txtDateTo>01.07.2031</txtDateTo>");
            Assert.Equal(new[] { "Adler26h3", "Berg26h3", "Claus26h3" }, gasColumn(rs, "Name2"));
            Assert.Equal(new[] { "2630001", "2630001", "2630001" }, gasColumn(rs, "RptGroupPlanning"));
            rs = mrsRun(oClientInfo, "EmployeeBatchNumbers", "<cboGroup>1</cboGroup><cboOrder>1</cboOrder>" + sPSA);
            Assert.Equal(new[] { "V-26h3-1", "V-26h3-1", "V-26h3-2", "V-26h3-2" }, gasColumn(rs, "BatchNumber"));
            Assert.Equal(new[] { "aktiv", "Bewerber", "aktiv", "aktiv" }, gasColumn(rs, "CASE"));
            rs = mrsRun(oClientInfo, "EmployeeBatchNumbers", "<cboGroup>0</cboGroup><cboOrder>2</cboOrder>" + sPSA + "<cboEmployeeState>2</cboEmployeeState>");
            Assert.Equal(new[] { "M-26h3-2" }, gasColumn(rs, "EmployeeNumber"));
            // The contract's planned count, then the total and the counts per state (none, active, applicant, ...).
            rs = mrsRun(oClientInfo, "EmployeeStates", "<cboGroup>0</cboGroup><cboOrder>1</cboOrder>" + sPSA);
            Assert.Equal(new[] { "V-26h3-1", "V-26h3-2" }, gasColumn(rs, "BatchNumber"));
            rs.MoveFirst();
            Assert.Equal(new[] { "5", "2", "0", "1", "1" }, new[] { rs[9].sValue, rs[10].sValue, rs[11].sValue, rs[12].sValue, rs[13].sValue });
            rs = mrsRun(oClientInfo, "EmployeeCheck", "<cboGroup>0</cboGroup><cboOrder>3</cboOrder>" + sPSA);
            Assert.Equal(new[] { "Adler26h3", "Berg26h3", "Claus26h3" }, gasColumn(rs, "Name2"));
            Assert.Equal(new[] { "gleich mit:2630012", "gleich mit:2630011", "Leer !" }, gasColumn(rs, "BfaNumber"));
            rs = mrsRun(oClientInfo, "EmployeeObligationFields", "<cboGroup>0</cboGroup><cboOrder>3</cboOrder>" + sPSA + "<txtNameFrom>B</txtNameFrom>");
            Assert.Equal(new[] { "M-26h3-2", "M-26h3-3", "M-26h3-4" }, gasColumn(rs, "EmployeeNumber"));
            Assert.Equal(new[] { "V-26h3-1", "V-26h3-2", "V-26h3-2" }, gasColumn(rs, "BatchNumber"));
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
            const string sDialog = "<cboGroup>1</cboGroup><cboOrder>1</cboOrder><txtPSAID>2630001</txtPSAID><txtDateFrom>01.03.2031</txtDateFrom><txtDateTo>31.03.2031</txtDateTo>";
            var rs = mrsRun(oClientInfo, "HiringTimes", sDialog);
            Assert.Equal(new[] { "M-26h3-1", "M-26h3-1", "M-26h3-2" }, gasColumn(rs, "EmployeeNumber"));
            Assert.Equal(new[] { "08:00:00", "13:00:00", "09:00:00" }, gasColumn(rs, "StartTime"));
            Assert.Equal(new[] { "4", "1,5", "2" }, gasColumn(rs, "Amount"));
            Assert.Equal(new[] { "Mo 03", "Di 04", "Mo 03" }, gasColumn(rs, "WorkingDay"));
            Assert.Equal("5,50", masGroupFooter(oClientInfo, "HiringTimes", sDialog, 2630011, out string sTitle)[7]);
            Assert.Equal("Adler 26h3", sTitle);
            Assert.Equal(new[] { "M-26h3-1" }, gasColumn(mrsRun(oClientInfo, "HiringTimes", sDialog + "<cboStatus>2</cboStatus>"), "EmployeeNumber"));

            rs = mrsRun(oClientInfo, "HiringTimesTimeModel", sDialog);
            Assert.Equal(new[] { "4", "1,5", "2" }, gasColumn(rs, "SUMAmount"));
            Assert.Equal(new[] { "8,00", "4,00", "0,00" }, gasColumn(rs, "EmployeeTimeModelID"));
            Assert.Equal(new[] { "-4", "-2,5", "2" }, gasColumn(rs, "Diff"));
            // Worked 5.5 h against 12 h on those days, and against the 56 h of March's 5 Mondays and 4 Tuesdays.
            Assert.Equal(new[] { "5,50", "12,00", "-6,50", "-50,50" }, masGroupFooter(oClientInfo, "HiringTimesTimeModel", sDialog, 2630011, out sTitle).Skip(3));
            Assert.Contains("56,00", sTitle);

            const string sPeriod = "<cboGroup>1</cboGroup><cboOrder>1</cboOrder><cboPeriod>2019003</cboPeriod>";
            rs = mrsRun(oClientInfo, "PersonalCalculationResults", sPeriod);
            Assert.Equal(new[] { "M-26h3-1", "M-26h3-1", "M-26h3-2" }, gasColumn(rs, "EmployeeNumber"));
            Assert.Equal(new[] { "200", "50", "144" }, gasColumn(rs, "Incoming"));
            Assert.Equal(new[] { "12,50", "250,00" }, masGroupFooter(oClientInfo, "PersonalCalculationResults", sPeriod, 2630011, out sTitle).Skip(4));
        }
        finally { mDropHRMData(oClientInfo); }
    }
}
