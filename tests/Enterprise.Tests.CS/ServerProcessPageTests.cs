/*
 * Runs server processes over HTTP through the shared web application and checks their effects in
 * the database. The first test makes one item fail and checks that the process reports a database
 * error and releases its lock. It then repairs the data and reruns the process, and finally reruns
 * it over an empty date range. The second test computes the contract sales values of the current
 * year and compares the stored value of each period. Each test deletes its rows before inserting
 * and again in finally, so a failed assertion leaves nothing behind for the next run.
 */
using static TestSession;
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// Server processes through web/ServerProcess.aspx: a process that throws is cancelled and
// leaves no lock, so that it runs again; a range without items counts none; 142's contract sales
// values of a year. On the tests' own resources and contracts (IDs 3899xxx), which they remove again.
public class ServerProcessPageTests : IClassFixture<AspSystemTests.WebApp>
{
    /// <summary>
    /// xUnit's class fixture shares this instance between both tests of the class, so the web
    /// application is started once for them.
    /// </summary>
    readonly AspSystemTests.WebApp moApp;

    public ServerProcessPageTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    /// <summary>
    /// sParams carries XML, whose angle brackets and slashes would break the query string, so it is
    /// URL-escaped before sRequest is called.
    /// </summary>
    string msRun(string sProcess, string sParams) =>
        moApp.sRequest("ServerProcess.aspx?ClientID=" + ClientID + "&Process=" + sProcess + "&Params=" + Uri.EscapeDataString(sParams));

    /// <summary>
    /// Executes the statements in the order given, so callers can list child-row deletes before
    /// their parents.
    /// </summary>
    static void Exec(ClientInfo oClientInfo, params string[] asSQL)
    {
        foreach (string sSQL in asSQL) DataMethods2.glDBExecute(oClientInfo, sSQL);
    }

    // Two resources of catalog 3899001; a position of resource 3899001 whose planned durations sum to
    // nothing, so that sharing its booked time divides by zero (a database error in the item).
    [Fact]
    public void ProcessThatThrowsLeavesNoLockAndAnEmptyRangeCountsNoItem()
    {
        var oClientInfo = goSession();
        // This condition matches the lock row the process holds while it runs. Finding no such row
        // afterwards shows that the lock was released.
        string sLock = "ClientID='" + ClientID + "' AND LockName='ServerProcess' AND LockObjectID='CreateResourceWorkloadStats'";
        // Children are deleted first: statistics, journal times, positions and catalog links, then
        // resources, types and time models. The same list runs before the inserts and in finally.
        string[] asCleanUp = { "DELETE FROM tsClientSysLocks WHERE " + sLock,
            "DELETE FROM tdStatResourceWorkloads WHERE ResourceID BETWEEN 3899001 AND 3899002", "DELETE FROM tdPPSJournalTimes WHERE PPSJournalTimeID=3899001",
            "DELETE FROM tdPPSOrderWorkplanPositions WHERE PPSOrderWorkplanPosID=3899001", "DELETE FROM tdResourceCatalogResources WHERE ResourceCatalogID=3899001",
            "DELETE FROM tdResources WHERE ResourceID BETWEEN 3899001 AND 3899002", "DELETE FROM tdResourceTypes WHERE ResourceTypeID=3899001",
            "DELETE FROM tdTimeModelEntries WHERE TimeModelEntryID=3899001", "DELETE FROM tdTimeModels WHERE TimeModelID=3899001" };
        Exec(oClientInfo, asCleanUp);
        Exec(oClientInfo, "INSERT INTO tdTimeModels (TimeModelID, TimeModelDesc) VALUES (3899001, 'Schicht 38')",
            "INSERT INTO tdTimeModelEntries (TimeModelEntryID, TimeModelID, IsDay, Available, FromTime, ToTime) VALUES (3899001, 3899001, 1, -1, '1899-12-30 08:00', '1899-12-30 16:00')",
            "INSERT INTO tdResourceTypes (ResourceTypeID, ResourceTypeDesc, Unit) VALUES (3899001, 'Maschine 38', 's')",
            "INSERT INTO tdResources (ResourceID, ResourceDesc, TimeModelID, ResourceTypeID, ResourceGroupID) VALUES (3899001, 'Drehbank 38a', 3899001, 3899001, 3899001), (3899002, 'Drehbank 38b', 3899001, 3899001, 3899001)",
            "INSERT INTO tdResourceCatalogResources (ResourceCatalogID, ResourceID) VALUES (3899001, 3899001), (3899001, 3899002)",
            "INSERT INTO tdPPSOrderWorkplanPositions (PPSOrderWorkplanPosID, ResourceID, StartDate, EndDate, Duration, PPSOrderPosTimeID, PlanningID, PlanningPosID) VALUES (3899001, 3899001, '2031-03-03 08:00', '2031-03-03 10:00', 0, 3899001, 3899001, 1)",
            "INSERT INTO tdPPSJournalTimes (PPSJournalTimeID, PPSOrderPosTimeID, ResourceID, BaseTimeValue) VALUES (3899001, 3899001, 3899001, 1800)");
        // Both dates are the position's day, written in day.month.year form as the dialog
        // parameters expect.
        string sDay = "<DlgParams><txtResourceCatalogID>3899001</txtResourceCatalogID><txtDateFrom>03.03.2031</txtDateFrom><txtDateTo>03.03.2031</txtDateTo></DlgParams>";
        try
        {
            // After the error text is checked in the response, the lock's absence shows that the
            // failed run did not leave the process locked.
            Assert.Contains("A database access error occured", msRun("CreateResourceWorkloadStats", sDay));
            Assert.False(DataMethods.gbDBExists(oClientInfo, "LockName", "tsClientSysLocks", sLock));

            // With a planned duration of 7200 the booked time can be shared, so the rerun
            // succeeds.
            Exec(oClientInfo, "UPDATE tdPPSOrderWorkplanPositions SET Duration=7200 WHERE PPSOrderWorkplanPosID=3899001");
            // The count 2 matches the catalog's two resources on the single day.
            Assert.Equal("OK;2", msRun("CreateResourceWorkloadStats", sDay));
            // The used amount equals the 1800 booked in the position's journal time.
            Assert.Equal(1800m, DataMethods.gcGetDBValue(oClientInfo, "PPSUsedAmount", "tdStatResourceWorkloads", "ResourceID=3899001 AND Date='2031-03-03'"));

            // Moving the start one day past the end leaves an empty range, which counts 0. The
            // lock check after it shows that a successful run also releases the lock.
            Assert.Equal("OK;0", msRun("CreateResourceWorkloadStats", sDay.Replace("<txtDateFrom>03.03.2031", "<txtDateFrom>04.03.2031")));
            Assert.False(DataMethods.gbDBExists(oClientInfo, "LockName", "tsClientSysLocks", sLock));
        }
        finally { Exec(oClientInfo, asCleanUp); }
    }

    // The year's values (client value SalesContractValuesCalcYear) of a monthly contract billed each
    // month, of a quarterly one billed at each quarter's start but paused in July and August, and none
    // of a contract whose position type is unknown.
    [Fact]
    public void SalesValuesHoldEachContractsBilledValuePerPeriodOfTheYear()
    {
        var oClientInfo = goSession();
        // The contracts and the pause are dated in this year, so they fall inside the year being
        // calculated.
        int lYear = DateTime.Today.Year;
        // The cleanup also removes the calculation-date property written for this year.
        string[] asCleanUp = {
            "DELETE FROM tsTempSalesContractValues WHERE ContractID BETWEEN 3899201 AND 3899203", "DELETE FROM tdGeneralProperties WHERE PropertyName='SalesContractValuesCalcDate" + lYear + "'",
            "DELETE FROM tdSalesOrderContractPauses WHERE ContractID=3899202", "DELETE FROM tdSalesOrderPos WHERE OrderPosID BETWEEN 3899101 AND 3899105",
            "DELETE FROM tdSalesOrderContractOrders WHERE ContractOrderID BETWEEN 3899201 AND 3899203", "DELETE FROM tdSalesOrderContracts WHERE ContractID BETWEEN 3899201 AND 3899203",
            "DELETE FROM tdSalesOrderContractTerms WHERE TermID BETWEEN 3899001 AND 3899002" };
        Exec(oClientInfo, asCleanUp);
        // Order 3899101's positions of types 1 and 2 add up to 150, while its type-3 position of
        // 999 is not counted. The quarterly contract's order 3899102 has one position of 300.
        // Contract 3899203 also uses order 3899101, but its position type 9 yields no values.
        Exec(oClientInfo, "INSERT INTO tdSalesOrderContractTerms (TermID, TermDesc, IntervallValue, IntervallType, StandardIntervall) VALUES (3899001, 'monatlich 38', 1, 2, 0), (3899002, 'quartalsweise 38', 3, 3, -1)",
            "INSERT INTO tdSalesOrderContracts (ContractID, ContractNumber, PositionType, OrderID, StartDate, EndDate) VALUES " +
            $"(3899201, 'V-3891', 2, 3899101, '{lYear}-01-01', '{lYear}-12-31'), (3899202, 'V-3892', 3, 3899102, '{lYear - 1}-04-01', NULL), (3899203, 'V-3893', 9, 3899101, '{lYear}-01-01', NULL)",
            "INSERT INTO tdSalesOrderContractOrders (ContractOrderID, ContractID, OrderType, ContractTermID, DueDateFirst) VALUES (3899201, 3899201, 4, 3899001, 0), (3899202, 3899202, 4, 3899002, -1), (3899203, 3899203, 4, 3899001, 0)",
            "INSERT INTO tdSalesOrderPos (OrderPosID, OrderID, PosType, InternalTurnover) VALUES (3899101, 3899101, 1, 100), (3899102, 3899101, 2, 50), (3899103, 3899101, 3, 999), (3899104, 3899102, 1, 300)",
            $"INSERT INTO tdSalesOrderContractPauses (ContractID, DateFrom, DateTo) VALUES (3899202, '{lYear}-07-01', '{lYear}-08-31')");
        // Sets the year the process calculates; the value is cleared again in finally.
        ClientValues.gbSetClientValue(oClientInfo, "SalesContractValuesCalcYear", lYear);
        try
        {
            // Only the OK prefix is checked; the count after it is not compared.
            Assert.StartsWith("OK;", msRun("SalesContractsSalesValues", ""));
            var frs = DataMethods.gfrsGetFastRecordset(oClientInfo, "ContractID, SalesPeriod, SalesValue", "tsTempSalesContractValues", "ContractID BETWEEN 3899201 AND 3899203", "", "ContractID, SalesPeriod");
            var asRows = new System.Collections.Generic.List<string>();
            // SalesPeriod holds year times 1000 plus the period number, so subtracting lYear*1000
            // leaves the month: for example, lYear*1000+3 becomes 3. The rows are sorted by
            // ContractID, then SalesPeriod.
            for (; !frs.EOF; frs.MoveNext()) asRows.Add(frs[0].lValue + "/" + (frs[1].lValue - lYear * 1000) + "/" + frs[2].cValue.ToString("0"));
            // The monthly contract has 150 in each of the twelve months. The quarterly one has 300
            // in months 1, 4 and 10, with month 7 falling in its pause. Contract 3899203 has no
            // rows.
            Assert.Equal("3899201/1/150;3899201/2/150;3899201/3/150;3899201/4/150;3899201/5/150;3899201/6/150;3899201/7/150;3899201/8/150;3899201/9/150;" +
                "3899201/10/150;3899201/11/150;3899201/12/150;3899202/1/300;3899202/4/300;3899202/10/300", string.Join(";", asRows));
        }
        finally
        {
            ClientValues.gbClearClientValue(oClientInfo, "SalesContractValuesCalcYear");
            Exec(oClientInfo, asCleanUp);
        }
    }
}
