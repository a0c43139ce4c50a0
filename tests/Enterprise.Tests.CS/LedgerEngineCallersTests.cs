/*
 * Drives the accounting booking engine in three ways: a cash book transfer, a direct save of a
 * session position, and the adjustment booking process. It then reads the resulting journal, tax
 * and cost allocation rows as compact strings. Every test calls mSetUp, which runs mClean and then
 * creates impersonal accounts 444401 to 444405, and its finally block runs mClean again. mbRun
 * wraps the server process protocol: start, repeated item processing, close. msRows flattens a
 * query into one string for comparison.
 */
using System;
using System.Collections.Generic;
using dorrador.BusinessTasks.Accounting.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Xunit;
using static TestSession;

// 058's booking engine as its callers run it: the cash book transfer books a taxed entry's
// tax row and the amounts of its cost allocation, which 055's liquidity method SalesTax (8) and the
// adjustment bookings read; a journal row that fails leaves nothing of its position booked. Accounts
// 4444xx, cash book and schema 4444 are this class's own; each test removes what it made.
[Collection("OpenItems")]
public class LedgerEngineCallersTests
{
    /// <summary>
    /// The cash and expense accounts that mSetUp creates, used as the credit and debit side of the
    /// saved position.
    /// </summary>
    const int Cash = 444401, Expense = 444402;

    static void Exec(ClientInfo oClientInfo, params string[] asSql)
    {
        foreach (string sSql in asSql) DataMethods2.glDBExecute(oClientInfo, sSql);
    }

    static void mClean(ClientInfo oClientInfo)
    {
        // Errors are cleared first so that an assertion's message shows only what this test
        // produced.
        oClientInfo.oErrors.bClear();
        // Selects every session position that debits or credits one of the five test accounts; the
        // deletes below reach dependent rows through it.
        string sPos = "(SELECT PosID FROM tdBookingSessionPos WHERE DebitAccount BETWEEN 444401 AND 444405 OR CreditAccount BETWEEN 444401 AND 444405)";
        // Children go before parents. Journal tax rows go before journal rows, and cost
        // allocations and adjustment sub-positions before their positions. Adjustment batches go
        // before their main positions, because the batch subquery selects through
        // tdAdjustmentBookingMainPos.
        Exec(oClientInfo, "DELETE FROM tdBookingJournalPosTax WHERE JournalPosID IN (SELECT PosID FROM tdBookingJournalPos WHERE AccountID BETWEEN 444401 AND 444409)",
            "DELETE FROM tdBookingJournalPos WHERE AccountID BETWEEN 444401 AND 444409", "DELETE FROM tdBookingSessionPosCostAcc WHERE SessionPosID IN " + sPos,
            "DELETE FROM tdAdjustmentBookingSubPos WHERE MainPosID IN (SELECT PosID FROM tdAdjustmentBookingMainPos WHERE SrcSessionPosID IN " + sPos + ")",
            "DELETE FROM tdAdjustmentBookingBatches WHERE BatchID IN (SELECT BatchID FROM tdAdjustmentBookingMainPos WHERE SrcSessionPosID IN " + sPos + ")",
            "DELETE FROM tdAdjustmentBookingMainPos WHERE SrcSessionPosID IN " + sPos, "DELETE FROM tdBookingSessionPos WHERE PosID IN " + sPos,
            "DELETE FROM tdBookingSessions WHERE BookingJournalID=4444", "DELETE FROM tdCashBookPos WHERE CashBookID=4444", "DELETE FROM tdCashBooks WHERE CashBookID=4444",
            "DELETE FROM tdCashBookTemplates WHERE TemplateID=4444", "DELETE FROM tdImpersonalAccounts WHERE AccountID BETWEEN 444401 AND 444409",
            "DELETE FROM tdBookingAccounts WHERE ImpersonalAccountID=444405", "DELETE FROM tsTempGeneral WHERE TempType='AdjustmentBookingCreate'",
            "DELETE FROM tdGeneralProperties WHERE PropertyName IN ('BookingJournalIDCashBooks', 'AdjustmentBookingBookingJournal')",
            "DELETE FROM tdLiquidityCalcValues WHERE PosID=444401", "DELETE FROM tdLiquiditySchemaPos WHERE SchemaID=4444");
    }

    static void mSetUp(ClientInfo oClientInfo)
    {
        mClean(oClientInfo);
        // 444402 is cost-accounted and names 444404 as its period adjustment account, which the
        // adjustment test filters on; 444405 is the account that test registers as ARAP.
        Exec(oClientInfo, "INSERT INTO tdImpersonalAccounts (AccountID, AccountNumber, AccountDesc, CostAccounting, PeriodAdjustmentAccountID) VALUES " +
            "(444401, '1000', 'Kasse', 0, 0), (444402, '4930', 'Bürobedarf', 1, 444404), (444403, '8400', 'Erlöse', 0, 0), (444404, '4931', 'Bürobedarf abgegrenzt', 1, 0), (444405, '0980', 'ARAP', 0, 0)");
    }

    static bool mbRun(ClientInfo oClientInfo, string sProcess, string sParams)
    {
        // Drops any lock row held under this process name so that an earlier run's lock cannot
        // block the start.
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='" + sProcess + "'");
        int lCount = 0, lItem = 0;
        // Items are processed until the process reports its end or an item fails.
        bool bEnd = false, bOK = ServerProcess.gbStartServerProcess(oClientInfo, sProcess, sParams, ref lCount);
        while (bOK && !bEnd) bOK = ServerProcess.gbProcessItems(oClientInfo, sProcess, ref bEnd, ref lItem);
        // The close is told whether the run failed, and the result is true only when both the run
        // and the close succeed.
        return ServerProcess.gbCloseServerProcess(oClientInfo, sProcess, !bOK) && bOK;
    }

    // Next month's cash book: a payment of 119 with 19 input tax on office supplies (cost center
    // 444401) and a receipt of 238 with 38 output tax. The allocation holds its amount internally
    // too; each tax stands once, on the expense's debit and the revenue's credit row; the
    // liquidity's sales tax of that month is the output less the input tax.
    [Fact]
    public void CashBookTransferBooksTaxRowsAndAllocationAmountsForTheLiquiditySalesTax()
    {
        ClientInfo oClientInfo = goSession();
        mSetUp(oClientInfo);
        // The first day of next month; the period number is year × 1000 + month, the form the cash
        // book rows and the transfer parameter use.
        DateTime dtNext = new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1).AddMonths(1);
        int lPeriod = dtNext.Year * 1000 + dtNext.Month;
        try
        {
            // The general property BookingJournalIDCashBooks (division 0) names journal 4444 for
            // the transfer; the schema position uses method 8 under position type 3.
            Exec(oClientInfo, "INSERT INTO tdCashBooks (CashBookID, AccountID, DivisionNr, CurrUnit, BookingPrefix, FMSBookingMode) VALUES (4444, 444401, 1, 'EUR', 'KB', 0)",
                "INSERT INTO tdCashBookTemplates (TemplateID, TemplateDesc) VALUES (4444, 'Barbeleg')",
                "INSERT INTO tdGeneralProperties (PropertyName, DivisionNr, PropertyValue) VALUES ('BookingJournalIDCashBooks', 0, '4444')",
                "INSERT INTO tdLiquiditySchemaPos (PosID, SchemaID, PosIndex, PosTypeID, MethodID, PosDescription, PosValue) VALUES (444401, 4444, 1, 3, 8, 'Umsatzsteuer', '')");
            // Row 1 is a payment (direction 0) of 119 with tax key 2 and 19 tax against the
            // expense, cost center 444401. Row 2 is a receipt (direction 1) of 238 with tax key 1
            // and 38 tax against the revenue account.
            DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdCashBookPos (PosID, CashBookID, BookingPeriod, PosNumber, BookingDate, UserName, TemplateID, BookingDirection, BookingAmount, TaxKey, TaxAmount, ContraAccountID, CostCenterID, BookingText) VALUES " +
                "(444401, 4444, @Period, '1', @Date, 'ADM', 4444, 0, 119, 2, 19, 444402, 444401, 'Papier'), (444402, 4444, @Period, '2', @Date, 'ADM', 4444, 1, 238, 1, 38, 444403, 0, 'Verkauf')",
                MainQueryParams(lPeriod, dtNext.AddDays(2)));
            // The parameter is the cash book ID and the period joined by a semicolon.
            Assert.True(mbRun(oClientInfo, "CashBookTransfer", "4444;" + lPeriod), oClientInfo.oErrors.sErrText());

            // The transfer writes the created session position's ID back into BookingPosID.
            int lPaymentPos = DataMethods.glGetDBValue(oClientInfo, "BookingPosID", "tdCashBookPos", "PosID=444401");
            // One allocation of the net 100 (119 less 19 tax), with the internal and plain amounts
            // equal.
            Assert.Equal("444401/100/100", msRows(oClientInfo, "CostCenter,DebitAmountInternal,Amount", "tdBookingSessionPosCostAcc", "SessionPosID=" + lPaymentPos));
            // Exactly two tax rows, ordered by account: the expense with type 2 and 19, and the
            // revenue with type 1 and 38; the cash account carries none.
            Assert.Equal("444402/2/19;444403/1/38", msRows(oClientInfo, "j.AccountID,t.TaxType,t.TaxAmountInternal",
                "tdBookingJournalPos j INNER JOIN tdBookingJournalPosTax t ON t.JournalPosID=j.PosID", "j.AccountID BETWEEN 444401 AND 444403"));

            // Interval 2, ending on the last day of next month; the calculation's ID is then read
            // from a client value.
            Assert.True(mbRun(oClientInfo, "AccountingLiquidity", "<Values><txtLiquiditySchema>4444</txtLiquiditySchema><cboInterval>2</cboInterval><txtDateTo>"
                + dtNext.AddMonths(1).AddDays(-1).ToString("yyyy-MM-dd") + "</txtDateTo></Values>"), oClientInfo.oErrors.sErrText());
            int lCalcID = ClientValues.glGetClientValue(oClientInfo, "AccountingLiquidity_CalcID", 0);
            // Column 2 of the sales tax position must hold 38 output tax less 19 input tax = 19.
            Assert.Equal(19m, DataMethods.gcGetDBValue(oClientInfo, "Value", "tdLiquidityCalcValues", "CalcID=" + lCalcID + " AND PosID=444401 AND ColumnIndex=2"));
        }
        finally { mClean(oClientInfo); }
    }

    static QueryParams MainQueryParams(int lPeriod, DateTime dtDate)
    {
        var oParams = new QueryParams("Period", lPeriod);
        oParams.AddParam("Date", dtDate);
        return oParams;
    }

    // The credit row of a position fails (its journal ID is taken): the debit row and its tax row
    // are taken back, the position stays new, and the error names the position.
    [Fact]
    public void FailedCreditRowLeavesNothingBooked()
    {
        ClientInfo oClientInfo = goSession();
        mSetUp(oClientInfo);
        try
        {
            bool bLocked = false;
            int lSessionID = SessionMethods.glCreateNewSession(oClientInfo, "Ledger 44", 1, 1, 4444, DateTime.Today, oClientInfo.oClientProperties.lCurrentPeriod, "", ref bLocked);
            var oPos = new SessionPos();
            oPos.bInit();
            oPos.bInitSessionValues(oClientInfo, lSessionID);
            // Name/value pairs set in order: debit the expense, credit cash, 80 with 12.77 tax
            // under key 2 and tax type 2.
            object[] aValues = { "DebitAccountType", 1, "DebitAccount", Expense, "CreditAccountType", 1, "CreditAccount", Cash, "BookingAmount", 80m,
                "TaxKey", 2, "TaxAmount", 12.77m, "TaxType", 2, "DocumentNumber", "F-44" };
            for (int i = 0; i < aValues.Length; i += 2) oPos.oMember.set_Prop((string)aValues[i], aValues[i + 1]);
            // Occupies the journal ID two beyond the recorded maximum: the debit row takes the ID
            // after the maximum, and the credit row runs into this one.
            int lNext = DataMethods.glGetDBValue(oClientInfo, "MaxRecordID", "tsRecordIDs", "TableName='tdBookingJournalPos'") + 2;
            Exec(oClientInfo, "INSERT INTO tdBookingJournalPos (PosID, AccountType, AccountID, DebitAmountInternal, CreditAmountInternal) VALUES (" + lNext + ", 1, 444409, 0, 0)");

            // The save must fail, and the error must name the document number F-44.
            Assert.False(oPos.bSave(oClientInfo, true, true));
            Assert.Contains("Fehler beim Journalisieren der Buchungsposition (F-44)", oClientInfo.oErrors.sErrText());
            int lPosID = oPos.oMember.get_lProp("PosID", 0);
            Assert.False(DataMethods.gbDBExists(oClientInfo, "PosID", "tdBookingJournalPos", "SessionPosID=" + lPosID));
            // lNext - 1 is the ID the debit row received; its tax row must be gone again.
            Assert.False(DataMethods.gbDBExists(oClientInfo, "JournalPosID", "tdBookingJournalPosTax", "JournalPosID=" + (lNext - 1)));
            // PosState 0 is expected; the fallback 9 would show up if the position row were
            // missing.
            Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "PosState", "tdBookingSessionPos", "PosID=" + lPosID, 9));
        }
        finally { mClean(oClientInfo); }
    }

    // A position of 300 allocated 200/100 is spread over three periods: each sub-booking's last
    // allocation, which the engine reckons from its percentage, takes what the others leave.
    [Fact]
    public void AdjustmentSpreadsTwoAllocationsTheLastTakingTheRest()
    {
        ClientInfo oClientInfo = goSession();
        mSetUp(oClientInfo);
        int lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
        DateTime dtNext = new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1).AddMonths(1);
        try
        {
            // The 300 position debits 444402, whose adjustment account is 444404, and is spread
            // from next month to two months later. Its two allocations are 200 and 100. The temp
            // row of type AdjustmentBookingCreate marks it for the process with ID2 -1.
            Exec(oClientInfo, "INSERT INTO tdBookingAccounts (AccountName, DivisionNr, ImpersonalAccountID) VALUES ('ARAP', 1, 444405)",
                "INSERT INTO tdGeneralProperties (PropertyName, DivisionNr, PropertyValue) VALUES ('AdjustmentBookingBookingJournal', 1, '4444')",
                "INSERT INTO tdBookingSessionPos (PosID, SessionID, DivisionNr, BookingDate, BookingPeriod, DocumentNumber, DebitAccountType, DebitAccount, CreditAccountType, CreditAccount," +
                " BookingAmount, BookingAmountInternal, CurrUnit, PosState, PeriodAdjustmentFrom, PeriodAdjustmentTo) VALUES (444431, 0, 1, CURRENT_DATE, " + lPeriod + ", 'V-44', 1, 444402, 1, 444401, 300, 300, 'EUR', 1, " +
                (dtNext.Year * 1000 + dtNext.Month) + ", " + (dtNext.AddMonths(2).Year * 1000 + dtNext.AddMonths(2).Month) + ")",
                "INSERT INTO tdBookingSessionPosCostAcc (PosID, SessionPosID, CostCenter, DebitAmount, DebitAmountInternal) VALUES (444431, 444431, 444401, 200, 200), (444432, 444431, 444402, 100, 100)",
                "INSERT INTO tsTempGeneral (UserInitials, TempType, MainID, ID1, ID2, ID3, ID4, Value1, Value2, ID5) VALUES ('ADM', 'AdjustmentBookingCreate', 1, 444431, -1, 0, 444402, 300, 0, 0)");
            // The parameter is the base period in which the source position is booked.
            Assert.True(mbRun(oClientInfo, "AdjustmentBookingProcess", lPeriod.ToString()), oClientInfo.oErrors.sErrText());

            // Each period gets 100. 200 of 300 is two thirds, so the first allocation gets 66.67
            // and the last takes 100 − 66.67 = 33.33. Rows are ordered by period, then by
            // allocation ID.
            Assert.Equal("444401/66.67/66.67;444402/33.33/33.33;444401/66.67/66.67;444402/33.33/33.33;444401/66.67/66.67;444402/33.33/33.33",
                msRows(oClientInfo, "c.CostCenter,c.DebitAmountInternal,c.Amount", "tdBookingSessionPosCostAcc c INNER JOIN tdBookingSessionPos p ON c.SessionPosID=p.PosID",
                "p.DebitAccount=444404", "p.BookingPeriod, c.PosID"));
        }
        finally { mClean(oClientInfo); }
    }

    /// <summary>The rows of a query, their fields joined by "/", the rows by ";".</summary>
    static string msRows(ClientInfo oClientInfo, string sFields, string sTables, string sWhere, string sOrder = "1")
    {
        var asRows = new List<string>();
        // sOrder defaults to "1", the first selected column.
        Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sWhere, "", sOrder);
        for (; !rs.EOF; rs.MoveNext())
        {
            var asValues = new List<string>();
            // Every field is read as a decimal and printed with up to two decimals in the
            // invariant culture, so 66.670 prints as 66.67 and 100.00 as 100.
            for (int i = 0; i < sFields.Split(',').Length; i++) asValues.Add(rs[i].cValue.ToString("0.##", System.Globalization.CultureInfo.InvariantCulture));
            asRows.Add(string.Join("/", asValues));
        }
        return string.Join(";", asRows);
    }
}
