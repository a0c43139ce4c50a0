/*
 * Tests the fiscal year close on accounts 5901 to 5905 and on year 2010. The first test seeds
 * fiscal year 2027, sets the profit, loss and carry accounts for the session's division, and runs
 * the carry booking in a fixed order: start the session, start the "CarryBookingAcc" server
 * process with that session, process items until it reports the end, close it, and complete the
 * booking. It then reads the booked session positions. The second test clears those three accounts
 * and expects the start to fail. The third test shows that the close check keeps refusing year
 * 2010 until the bookings requirement is ticked, and it undoes its rows in a finally block.
 */
using System;
using dorrador.BusinessTasks.Accounting.AccountingYearClose;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;
using static TestSession;

// 059 year close on the database that db/setup.sh prepares: fiscal year 2027 has a bank account
// (balance sheet) debited and a revenue account (profit and loss) credited with 250; the carry run
// books the profit onto the profit carry account and, as the server process "CarryBookingAcc",
// the bank balance into 2028's opening against the carry account.
[Collection("OpenItems")]
public class AccountingYearCloseTests
{
    /// <summary>
    /// The SQL below repeats these IDs as literals ("BETWEEN 5901 AND 5905" and types 5901 and
    /// 5902). Changing a constant means changing those strings too. Bank gets account type 5901
    /// with BalanceType 1 and Revenue gets type 5902 with BalanceType 0; Carry, Profit and Loss use
    /// type 0.
    /// </summary>
    const int Bank = 5901, Revenue = 5902, Carry = 5903, Profit = 5904, Loss = 5905;

    [Fact]
    public void YearCloseCarriesTheBalancesForward()
    {
        ClientInfo oClientInfo = goSession();
        // The deletes run child before parent (session positions before sessions, requirements
        // before closed years, journal rows before accounts before account types), so every run
        // starts from the same rows. generate_series builds periods 2027001 to 2027012, each
        // ending on its month's last day, and only 2028001 is added for the new year. The journal
        // pair books 250 from revenue onto the bank.
        foreach (string sSql in new[] {
            "DELETE FROM tdBookingSessionPos WHERE SessionID IN (SELECT SessionID FROM tdYearsCloseSessions WHERE YearNumber=2027)",
            "DELETE FROM tdYearsCloseSessions WHERE YearNumber=2027", "DELETE FROM tdYearsClosedRequirements WHERE YearCloseID IN (SELECT YearCloseID FROM tdYearsClosed WHERE YearNumber=2027)",
            "DELETE FROM tdYearsClosed WHERE YearNumber=2027", "DELETE FROM tdBookingJournalPos WHERE AccountID BETWEEN 5901 AND 5905",
            "DELETE FROM tdImpersonalAccounts WHERE AccountID BETWEEN 5901 AND 5905", "DELETE FROM tdImpersonalAccountTypes WHERE TypeID IN (5901, 5902)",
            "DELETE FROM tdPeriods WHERE Period BETWEEN 2027001 AND 2028012",
            "INSERT INTO tdPeriods (Period, StartDate, EndDate) SELECT 2027000 + m, make_date(2027, m, 1), make_date(2027, m, 1) + interval '1 month' - interval '1 day' FROM generate_series(1, 12) m",
            "INSERT INTO tdPeriods (Period, StartDate, EndDate) VALUES (2028001, '2028-01-01', '2028-01-31')",
            "INSERT INTO tdImpersonalAccountTypes (TypeID, BalanceType) VALUES (5901, 1), (5902, 0)",
            "INSERT INTO tdImpersonalAccounts (AccountID, AccountNumber, AccountType) VALUES (5901, '1200', 5901), (5902, '8400', 5902), (5903, '9000', 0), (5904, '0860', 0), (5905, '0868', 0)",
            "INSERT INTO tdBookingJournalPos (PosID, AccountType, AccountID, ContraAccountType, ContraAccountID, DivisionNr, BookingDate, BookingPeriod, DebitAmountInternal, CreditAmountInternal)" +
            " VALUES (590101, 1, 5901, 1, 5902, 1, '2027-03-02', 2027003, 250, 0), (590102, 1, 5902, 1, 5901, 1, '2027-03-02', 2027003, 0, 250)" })
            DataMethods2.glDBExecute(oClientInfo, sSql);
        // These general properties are stored per division, so they are set for the division of
        // this session.
        int lDivision = oClientInfo.oClientProperties.lDivisionNr;
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "Accounting_DefaultAccountProfit", Profit, lDivision);
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "Accounting_DefaultAccountLost", Loss, lDivision);
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "Accounting_DefaultAccountImpersonal", Carry, lDivision);

        // The session ID is nonzero on success. On 0 the reason is in oErrors, which is why every
        // assert below passes sErrText as its message.
        int lSessionID = CarryBookingProcess.glStartCarryBooking(oClientInfo, 2027, 0, true, false, false);
        Assert.True(lSessionID != 0, oClientInfo.oErrors.sErrText());
        int lCount = 0;
        // The process parameter is "year;session", e.g. session 17 gives "2027;17". lCount is
        // passed by reference to both calls.
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "CarryBookingAcc", "2027;" + lSessionID, ref lCount), oClientInfo.oErrors.sErrText());
        // gbProcessItems sets bEnd once all items are done. A false result makes Assert.True
        // throw, which ends the loop and the test.
        bool bEnd = false;
        while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, "CarryBookingAcc", ref bEnd, ref lCount), oClientInfo.oErrors.sErrText());
        Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "CarryBookingAcc", false));
        // Completing runs only after the server process is closed. The checks below read what the
        // run booked.
        Assert.True(CarryBookingProcess.gbCompleteCarryBooking(oClientInfo, 2027, lSessionID, true));

        // The year's profit of 250 goes from the carry account to the profit carry account, the
        // bank's balance of 250 into the new year against the carry account.
        Assert.Equal(250m, DataMethods.gcGetDBValue(oClientInfo, "BookingAmount", "tdBookingSessionPos", "SessionID=" + lSessionID + " AND DebitAccount=" + Carry + " AND CreditAccount=" + Profit));
        // The bank's 250 is debited to the bank against the carry account in 2028's first period,
        // with the exact document number asserted below.
        Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "BookingAmount,BookingPeriod,DocumentNumber", "tdBookingSessionPos", "SessionID=" + lSessionID + " AND DebitAccount=" + Bank + " AND CreditAccount=" + Carry);
        Assert.False(rs.EOF);
        Assert.Equal(250m, rs["BookingAmount"].cValue);
        Assert.Equal(2028001, rs["BookingPeriod"].lValue);
        Assert.Equal("2028 2", rs["DocumentNumber"].sValue);
        // The year-close session row ties year 2027 to the session this run started.
        Assert.Equal(lSessionID, DataMethods.glGetDBValue(oClientInfo, "SessionID", "tdYearsCloseSessions", "YearNumber=2027"));
    }

    /// <summary>
    /// No account is set after the clears, so the start returns 0, and its error text names both
    /// the carry account and the loss carry.
    /// </summary>
    [Fact]
    public void CarryRunWithoutTheCarryAccountsDoesNotStart()
    {
        ClientInfo oClientInfo = goSession();
        foreach (string sName in new[] { "Accounting_DefaultAccountProfit", "Accounting_DefaultAccountLost", "Accounting_DefaultAccountImpersonal" })
            GeneralProperties.gbClearGeneralProperty(oClientInfo, sName, oClientInfo.oClientProperties.lDivisionNr);

        Assert.Equal(0, CarryBookingProcess.glStartCarryBooking(oClientInfo, 2027, 0, true, true, true));
        Assert.Contains("Saldovortragskonto", oClientInfo.oErrors.sErrText());
        Assert.Contains("Verlustvortrag", oClientInfo.oErrors.sErrText());
    }

    // Year 2010 (one closed period, a balance of empty positions, both prints ticked) lacks only
    // its opening-balance bookings: the first check writes that requirement unchecked, and a
    // second check still refuses the year until the carry run ticks it.
    [Fact]
    public void YearWithoutItsOpeningBookingsStaysRefusedOnTheSecondCheck()
    {
        ClientInfo oClientInfo = goSession();
        int lDivision = oClientInfo.oClientProperties.lDivisionNr;
        // The same list runs before the test and in finally. Temp balance results and positions go
        // before their balance row.
        string[] asCleanup = {
            "DELETE FROM tdYearsClosedRequirements WHERE YearCloseID IN (SELECT YearCloseID FROM tdYearsClosed WHERE YearNumber=2010)",
            "DELETE FROM tdYearsClosed WHERE YearNumber=2010", "DELETE FROM tdPeriods WHERE Period BETWEEN 2010001 AND 2010012",
            "DELETE FROM tsTempBalanceResult WHERE BalanceID=5910", "DELETE FROM tdBalancePositions WHERE BalanceID=5910", "DELETE FROM tdBalances WHERE BalanceID=5910" };
        foreach (string sSql in asCleanup) DataMethods2.glDBExecute(oClientInfo, sSql);
        try
        {
            // One period of 2010 is marked closed with -1, and balance 5910 gets two positions and
            // nothing booked under them.
            foreach (string sSql in new[] {
                "INSERT INTO tdPeriods (Period, StartDate, EndDate, PeriodClosed) VALUES (2010001, '2010-01-01', '2010-01-31', -1)",
                "INSERT INTO tdBalances (BalanceID, BalanceDesc, BalanceType) VALUES (5910, 'Bilanz 2010', 1)",
                "INSERT INTO tdBalancePositions (BalancePosID, BalanceID, PositionTree, PosIndex) VALUES (591001, 5910, '0001.0001.', 1), (591002, 5910, '0001.0002.', 2)" })
                DataMethods2.glDBExecute(oClientInfo, sSql);
            // The check of year 2010 uses balance 5910 by way of this property.
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "AccountingYearClose_CheckBalance", 5910, lDivision);
            Assert.True(FunctionsCheck.gbSetCheckMessage(oClientInfo, 2010, "CheckJournals", "", true));
            Assert.True(FunctionsCheck.gbSetCheckMessage(oClientInfo, 2010, "CheckAccounts", "", true));

            // The first call writes the bookings requirement unchecked and refuses. The second
            // proves that an existing requirement row does not count as ticked.
            Assert.False(FunctionsCheck.gbFiscalYearValidToClose(oClientInfo, 2010));
            Assert.False(FunctionsCheck.gbFiscalYearValidToClose(oClientInfo, 2010));
            // Only after "CheckBookings" is ticked does the check accept the year.
            Assert.True(FunctionsCheck.gbSetCheckMessage(oClientInfo, 2010, "CheckBookings", "", true));
            Assert.True(FunctionsCheck.gbFiscalYearValidToClose(oClientInfo, 2010), oClientInfo.oErrors.sErrText());
        }
        finally
        {
            // Clearing the property and rerunning the cleanup in finally keeps year 2010 and
            // balance 5910 from reaching later tests, even when an assert failed.
            GeneralProperties.gbClearGeneralProperty(oClientInfo, "AccountingYearClose_CheckBalance", lDivision);
            foreach (string sSql in asCleanup) DataMethods2.glDBExecute(oClientInfo, sSql);
        }
    }
}
