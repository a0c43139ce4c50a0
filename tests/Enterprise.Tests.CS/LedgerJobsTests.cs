/*
 * Runs the ledger's follow-on jobs end to end on rows this class creates: open items paid through
 * gbFixSession, a cash booking mirrored into a cash book, cash book transfer and undo, adjustment
 * bookings, liquidity methods, a bank import template, a cost record import and PayPal
 * transactions. mSetUp runs mClean, then creates periods 2041003 to 2041006, four accounts and
 * cash book 4471. Each test ends with mClean. moPosition builds an unsaved position in a new
 * session of journal 4471, mbRun drives a server process, and msCostAcc and mValues turn rows into
 * strings.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using dorrador.BusinessTasks.Accounting.AccountingImport;
using dorrador.BusinessTasks.Accounting.Cost;
using dorrador.BusinessTasks.Accounting.Konfipay;
using dorrador.BusinessTasks.Accounting.Main;
using dorrador.BusinessTasks.Accounting.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Document;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Xunit;
using static TestSession;

// The ledger engine's handing on (open items paid by a fixed session, a booking
// on a cash book's account mirrored into the cash book and taken back with its undo), the cash
// book transfer and the adjustment bookings from their rows, 055's project and favourite-account
// methods and periodic values, 054's template file, 053's record in no period, and the PayPal
// transactions that the stand-in reports to 109's reader and 054's import. Period 2041003 and the
// rows 4471xx are this class's own; each test removes what it made.
[Collection("OpenItems")]
public class LedgerJobsTests
{
    /// <summary>
    /// Journal and CashBook share 4471; Customer also serves as a debtor account ID with account
    /// type 2.
    /// </summary>
    const int Journal = 4471, CashBook = 4471, Cash = 447101, Expense = 447102, Bank = 447104, Customer = 447111;

    static void Exec(ClientInfo oClientInfo, params string[] asSql)
    {
        foreach (string sSql in asSql) DataMethods2.glDBExecute(oClientInfo, sSql);
    }

    static void mClean(ClientInfo oClientInfo)
    {
        oClientInfo.oErrors.bClear();
        // Every session position of journal 4471; the deletes below reach dependent rows through
        // it before the positions and sessions themselves go.
        string sPos = "(SELECT PosID FROM tdBookingSessionPos WHERE SessionID IN (SELECT SessionID FROM tdBookingSessions WHERE BookingJournalID=4471))";
        // Children go before parents: journal rows, open item subs, adjustment sub and main
        // positions, payments and cost allocations before their session positions, and positions
        // before sessions. The hand-made positions 447131 to 447139 sit in session 0, so they are
        // removed by ID.
        Exec(oClientInfo, "DELETE FROM tdBookingJournalPos WHERE SessionPosID IN " + sPos,
            "DELETE FROM tdOpenItemsDebtSub WHERE OpenItemID IN (447111, 447112)", "DELETE FROM tdOpenItemsDebtMain WHERE OpenItemID IN (447111, 447112)",
            "DELETE FROM tdAdjustmentBookingSubPos WHERE MainPosID IN (SELECT PosID FROM tdAdjustmentBookingMainPos WHERE SrcSessionPosID BETWEEN 447131 AND 447139)",
            "DELETE FROM tdAdjustmentBookingMainPos WHERE SrcSessionPosID BETWEEN 447131 AND 447139", "DELETE FROM tdAdjustmentBookingBatches WHERE BasePeriod=2041003",
            "DELETE FROM tdBookingSessionPosOpenItems WHERE SessionPosID IN " + sPos, "DELETE FROM tdBookingSessionPosCostAcc WHERE SessionPosID IN " + sPos + " OR SessionPosID BETWEEN 447131 AND 447139", "DELETE FROM tdBookingSessionPos WHERE SessionID IN (SELECT SessionID FROM tdBookingSessions WHERE BookingJournalID=4471)",
            "DELETE FROM tdBookingSessions WHERE BookingJournalID=4471", "DELETE FROM tdBookingSessionPos WHERE PosID BETWEEN 447131 AND 447139",
            "DELETE FROM tdCashBookPos WHERE CashBookID=4471", "DELETE FROM tdCashBooks WHERE CashBookID=4471", "DELETE FROM tdCashBookTemplates WHERE TemplateID=4471",
            "DELETE FROM tdCustomers WHERE CustomerID=447111", "DELETE FROM tdImpersonalAccounts WHERE AccountID BETWEEN 447101 AND 447129",
            "DELETE FROM tdBookingAccounts WHERE ImpersonalAccountID=447123", "DELETE FROM tsTempGeneral WHERE TempType='AdjustmentBookingCreate'",
            "DELETE FROM tdGeneralProperties WHERE PropertyName IN ('BookingJournalIDCashBooks', 'AdjustmentBookingBookingJournal')",
            "DELETE FROM tdPeriods WHERE Period BETWEEN 2041003 AND 2041006 OR Period=2021007",
            "DELETE FROM tdCostBookingSessionPos WHERE SessionID IN (SELECT SessionID FROM tdCostBookingSessions WHERE SessionDesc LIKE 'Ledger36%')",
            "DELETE FROM tdCostBookingSessions WHERE SessionDesc LIKE 'Ledger36%'",
            "DELETE FROM tdLiquidityCalcValues WHERE PosID BETWEEN 447101 AND 447104", "DELETE FROM tdLiquiditySchemaPos WHERE SchemaID=4471",
            "DELETE FROM tdLiquidityPeriodicValues WHERE ID=447101", "DELETE FROM tdProjectOrderPos WHERE ProjectID IN (447101, 447102)",
            "DELETE FROM tdProjects WHERE ProjectID IN (447101, 447102)", "DELETE FROM tdBookingJournalPos WHERE PosID IN (447101, 447102)",
            "DELETE FROM tdBankAccountImportRecords WHERE BankRecordBatchID IN (SELECT BankRecordBatchID FROM tdBankAccountImportBatches WHERE BankAccountID=447101)",
            "DELETE FROM tdBankAccountImportBatches WHERE BankAccountID=447101", "DELETE FROM tdBankAccounts WHERE BankAccountID=447101",
            "DELETE FROM tdImportTemplateFields WHERE TemplateID IN (SELECT TemplateID FROM tdImportTemplates WHERE TemplateDesc LIKE 'Ledger36%')",
            "DELETE FROM tdImportTemplates WHERE TemplateDesc LIKE 'Ledger36%'", "DELETE FROM tsUserPreferences WHERE Preference='BasePayPal_URL'");
    }

    static void mSetUp(ClientInfo oClientInfo)
    {
        mClean(oClientInfo);
        // generate_series(3, 6) makes periods 2041003 to 2041006, each from the first to the last
        // day of its month; month 4 ends on day 30 because one day is taken off the first of the
        // next month.
        Exec(oClientInfo, "INSERT INTO tdPeriods (Period, StartDate, EndDate) SELECT 2041000 + m, make_date(2041, m, 1), make_date(2041, m, 1) + interval '1 month' - interval '1 day' FROM generate_series(3, 6) m",
            "INSERT INTO tdImpersonalAccounts (AccountID, AccountNumber, AccountDesc) VALUES (447101, '1000', 'Kasse'), (447102, '4930', 'Bürobedarf'), (447103, '8400', 'Erlöse'), (447104, '1200', 'Bank')",
            "INSERT INTO tdCashBooks (CashBookID, AccountID, DivisionNr, CurrUnit, BookingPrefix, FMSBookingMode) VALUES (4471, 447101, 1, 'EUR', 'KB', 0)");
    }

    static bool mbRun(ClientInfo oClientInfo, string sProcess, string sParams)
    {
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='" + sProcess + "'");
        int lCount = 0, lItem = 0;
        bool bEnd = false, bOK = ServerProcess.gbStartServerProcess(oClientInfo, sProcess, sParams, ref lCount);
        // A failed start returns at once, and the process is then not closed.
        if (!bOK) return false;
        while (bOK && !bEnd) bOK = ServerProcess.gbProcessItems(oClientInfo, sProcess, ref bEnd, ref lItem);
        // The close is told whether an item failed, and the result is true only when both the run
        // and the close succeed.
        return ServerProcess.gbCloseServerProcess(oClientInfo, sProcess, !bOK) && bOK;
    }

    static SessionPos moPosition(ClientInfo oClientInfo, int lDebitType, int lDebit, int lCreditType, int lCredit, decimal cAmount, string sDocument)
    {
        bool bLocked = false;
        // Each call opens a new session in journal 4471 dated in period 2041003.
        int lSessionID = SessionMethods.glCreateNewSession(oClientInfo, "Ledger 36", 1, 1, Journal, new DateTime(2041, 3, 10), 2041003, "", ref bLocked);
        var oPos = new SessionPos();
        oPos.bInit();
        oPos.bInitSessionValues(oClientInfo, lSessionID);
        object[] aValues = { "DebitAccountType", lDebitType, "DebitAccount", lDebit, "CreditAccountType", lCreditType, "CreditAccount", lCredit,
            "BookingAmount", cAmount, "DocumentNumber", sDocument, "BookingText", "Text " + sDocument };
        // Properties are set from name/value pairs; the booking text is built from the document
        // number, e.g. "Text Z-1".
        for (int i = 0; i < aValues.Length; i += 2) oPos.oMember.set_Prop((string)aValues[i], aValues[i + 1]);
        return oPos;
    }

    [Fact]
    public void FixedSessionPaysTheOpenItemsOfItsPositionAndItsUndoOpensThemAgain()
    {
        ClientInfo oClientInfo = goSession();
        mSetUp(oClientInfo);
        try
        {
            // Customer 447111 has two invoices, of 119 and 200, each with one sub-row of the same
            // amount.
            Exec(oClientInfo, "INSERT INTO tdCustomers (CustomerID, CustomerNumber) VALUES (447111, 'K-447111')",
                "INSERT INTO tdOpenItemsDebtMain (OpenItemID, OpenItemNr, CustomerID, DivisionNr, CurrUnit, SumInvoiced, SumInvoicedInternal) VALUES " +
                "(447111, 'RE-447111', 447111, 1, 'EUR', 119, 119), (447112, 'RE-447112', 447111, 1, 'EUR', 200, 200)",
                "INSERT INTO tdOpenItemsDebtSub (OpenItemSubID, OpenItemID, CurrUnitExternal, Invoiced, InvoicedInternal) VALUES " +
                "(447111, 447111, 'EUR', 119, 119), (447112, 447112, 'EUR', 200, 200)");
            // A payment of 269: the first invoice in full, 150 of the second.
            SessionPos oPos = moPosition(oClientInfo, 1, Bank, 2, Customer, 269m, "Z-1");
            // One payment line per invoice: 119 settles the first, and 150 leaves 50 open on the
            // second; together they make 269, the position's amount.
            foreach (var o in new[] { Tuple.Create("RE-447111", 119m), Tuple.Create("RE-447112", 150m) })
            {
                var oItem = new SessionPosOpenItem();
                oItem.bInitCreation(oClientInfo, oPos);
                oItem.oMember.set_Prop("OpenItemNumber", o.Item1);
                oItem.oMember.set_Prop("PayedAmount", o.Item2);
                oPos.oOpenItems.bAdd(oItem);
            }
            // Saved with false as the second argument; the payments are checked only after
            // gbFixSession has run on its session.
            Assert.True(oPos.bSave(oClientInfo, false, true), oClientInfo.oErrors.sErrText());
            Assert.True(SessionMethods.gbFixSession(oClientInfo, oPos.oMember.get_lProp("SessionID", 0)), oClientInfo.oErrors.sErrText());

            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "OpenItemID,SumPayed,Completed", "tdOpenItemsDebtMain", "OpenItemID IN (447111, 447112)", "", "OpenItemID");
            Assert.Equal(119m, rs["SumPayed"].cValue);
            // Completed is set on the fully paid invoice only; the partly paid one keeps 0.
            Assert.NotEqual(0, rs["Completed"].lValue);
            rs.MoveNext();
            Assert.Equal(150m, rs["SumPayed"].cValue);
            Assert.Equal(0, rs["Completed"].lValue);
            // The debtor side of the journal carries the whole 269 as credit.
            Assert.Equal(269m, DataMethods.gcGetDBValue(oClientInfo, "CreditAmountInternal", "tdBookingJournalPos", "AccountType=2 AND AccountID=447111 AND SessionPosID=" + oPos.oMember.get_lProp("PosID", 0)));

            // The undo takes the payments back with the journal rows.
            var oLoaded = new SessionPos();
            // The position is loaded afresh before its undo runs.
            Assert.True(oLoaded.bLoad(oClientInfo, oPos.oMember.get_lProp("PosID", 0), true) && oLoaded.bUndoProcess(oClientInfo), oClientInfo.oErrors.sErrText());
            // Both sums must be zero again, so the payments and the completion flags are reset.
            Assert.Equal(0m, DataMethods.gcGetDBValue(oClientInfo, "SUM(SumPayed)", "tdOpenItemsDebtMain", "OpenItemID IN (447111, 447112)"));
            Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "SUM(Completed)", "tdOpenItemsDebtMain", "OpenItemID IN (447111, 447112)"));
            Assert.False(DataMethods.gbDBExists(oClientInfo, "PosID", "tdBookingJournalPos", "SessionPosID=" + oPos.oMember.get_lProp("PosID", 0)));
        }
        finally { mClean(oClientInfo); }
    }

    [Fact]
    public void BookingOnACashBooksAccountIsMirroredIntoTheCashBookUnlessTheCashBookForbidsIt()
    {
        ClientInfo oClientInfo = goSession();
        mSetUp(oClientInfo);
        try
        {
            // Cash paid into the bank: the row on the cash account becomes a cash book entry.
            SessionPos oPos = moPosition(oClientInfo, 1, Bank, 1, Cash, 80m, "E-1");
            Assert.True(oPos.bSave(oClientInfo, true, true), oClientInfo.oErrors.sErrText());
            int lPosID = oPos.oMember.get_lProp("PosID", 0);
            // The mirrored entry is found through BookingPosID, which links it to the saved
            // position.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "BookingAmount,BookingDirection,ContraAccountID,BookingPeriod", "tdCashBookPos", "CashBookID=4471 AND BookingPosID=" + lPosID);
            Assert.False(rs.EOF);
            Assert.Equal(80m, rs["BookingAmount"].cValue);
            // Money leaving the cash account shows as direction 0, with the bank as contra
            // account, in the position's period.
            Assert.Equal(0, rs["BookingDirection"].lValue);
            Assert.Equal(Bank, rs["ContraAccountID"].lValue);
            Assert.Equal(2041003, rs["BookingPeriod"].lValue);

            // Its undo removes the entry again.
            Assert.True(oPos.bUndoProcess(oClientInfo), oClientInfo.oErrors.sErrText());
            // No row is left in cash book 4471 after the undo.
            Assert.False(DataMethods.gbDBExists(oClientInfo, "PosID", "tdCashBookPos", "CashBookID=4471"));

            // A cash book that takes no ledger bookings refuses the position: nothing is booked.
            Exec(oClientInfo, "UPDATE tdCashBooks SET FMSBookingMode=1 WHERE CashBookID=4471");
            // With FMSBookingMode 1 the same save fails, and its message says the account is kept
            // as a cash book.
            Assert.False(oPos.bSave(oClientInfo, true, true));
            Assert.Contains("als Kassenbuch geführt", oClientInfo.oErrors.sErrText());
            Assert.False(DataMethods.gbDBExists(oClientInfo, "PosID", "tdBookingJournalPos", "SessionPosID=" + lPosID));
            // The position stays in state 0 and has no journal rows.
            Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "PosState", "tdBookingSessionPos", "PosID=" + lPosID));
        }
        finally { mClean(oClientInfo); }
    }

    [Fact]
    public void CashBookTransferBooksTheEntriesOfThePeriodAndItsUndoTakesThemBack()
    {
        ClientInfo oClientInfo = goSession();
        mSetUp(oClientInfo);
        try
        {
            // The first entry names its cost center and objective, the second takes the template's cost center.
            Exec(oClientInfo, "INSERT INTO tdCashBookTemplates (TemplateID, TemplateDesc, CostCenter) VALUES (4471, 'Barbeleg', 447103)",
                "INSERT INTO tdGeneralProperties (PropertyName, DivisionNr, PropertyValue) VALUES ('BookingJournalIDCashBooks', 0, '4471')",
                "INSERT INTO tdCashBookPos (PosID, CashBookID, BookingPeriod, PosNumber, BookingDate, UserName, TemplateID, BookingDirection, BookingAmount, TaxAmount, ContraAccountID, CostCenterID, CostObjectiveID, BookingText) VALUES " +
                "(447101, 4471, 2041003, '1', '2041-03-03', 'ADM', 4471, 0, 11.90, 1.90, 447102, 447101, 447102, 'Papier'), (447102, 4471, 2041003, '2', '2041-03-04', 'ADM', 4471, 1, 50, 0, 447103, 0, 0, 'Verkauf')");
            // The parameter is cash book ID and period joined by a semicolon; the transfer reports
            // how many entries it booked in a client value.
            Assert.True(mbRun(oClientInfo, "CashBookTransfer", "4471;2041003"), oClientInfo.oErrors.sErrText());
            Assert.Contains("2 Buchungen übertragen", ClientValues.gsGetClientValue(oClientInfo, "CashBookTransferInfo"));
            int lPosID = DataMethods.glGetDBValue(oClientInfo, "BookingPosID", "tdCashBookPos", "PosID=447102");
            // The document number is the cash book's prefix, the period, an underscore and the
            // entry's PosNumber: KB + 2041003 + _2.
            Assert.Equal("KB2041003_2", DataMethods.gsGetDBValue(oClientInfo, "DocumentNumber", "tdBookingSessionPos", "PosID=" + lPosID + " AND PosState=1"));
            // The receipt of 50 debits the cash account.
            Assert.Equal(50m, DataMethods.gcGetDBValue(oClientInfo, "DebitAmountInternal", "tdBookingJournalPos", "AccountID=447101 AND SessionPosID=" + lPosID));
            const string sCash = "CostCenter,CostObjective,DebitAmount,CreditAmount";
            // The entry of 11.90 with 1.90 tax allocates its net 10 to its own cost center and
            // objective on the debit side.
            Assert.Equal("447101/447102/10/0", msCostAcc(oClientInfo, DataMethods.glGetDBValue(oClientInfo, "BookingPosID", "tdCashBookPos", "PosID=447101"), sCash));
            // The second entry names neither, so it takes the template's cost center 447103 with
            // no objective, and its 50 lands on the credit side.
            Assert.Equal("447103/0/0/50", msCostAcc(oClientInfo, lPosID, sCash));

            // The undo takes the same parameters; no entry may keep a BookingPosID, and the
            // session position goes with its journal rows.
            Assert.True(mbRun(oClientInfo, "CashBookTransferUndo", "4471;2041003"), oClientInfo.oErrors.sErrText());
            Assert.False(DataMethods.gbDBExists(oClientInfo, "PosID", "tdCashBookPos", "CashBookID=4471 AND BookingPosID IS NOT NULL"));
            Assert.False(DataMethods.gbDBExists(oClientInfo, "PosID", "tdBookingSessionPos", "PosID=" + lPosID));
            Assert.False(DataMethods.gbDBExists(oClientInfo, "PosID", "tdBookingJournalPos", "SessionPosID=" + lPosID));

            // An entry whose template is gone is not booked; the entry keeps the reason.
            Exec(oClientInfo, "UPDATE tdCashBookPos SET TemplateID=4479 WHERE PosID=447101", "DELETE FROM tdCashBookPos WHERE PosID=447102");
            // Template 4479 does not exist, so the run fails and the entry stays unbooked with its
            // ErrorText set.
            Assert.False(mbRun(oClientInfo, "CashBookTransfer", "4471;2041003"));
            Assert.StartsWith("Fehler beim Lesen der Schablone.", DataMethods.gsGetDBValue(oClientInfo, "ErrorText", "tdCashBookPos", "PosID=447101 AND BookingPosID IS NULL"));
        }
        finally { mClean(oClientInfo); }
    }

    [Fact]
    public void AdjustmentBookingsSpreadTheMarkedPositionsOverTheirPeriodsOnce()
    {
        ClientInfo oClientInfo = goSession();
        mSetUp(oClientInfo);
        try
        {
            // The first position carries a cost allocation, the second none: its main booking takes the cost account's.
            Exec(oClientInfo, "INSERT INTO tdImpersonalAccounts (AccountID, AccountNumber, AccountDesc, PeriodAdjustmentAccountID, CostAccounting, CostCenter, CostObjective) VALUES " +
                "(447121, '4360', 'Versicherungen', 447122, 0, 0, 0), (447122, '4361', 'Versicherungen abgegrenzt', 0, 1, 447103, 447104), (447123, '0980', 'Aktive Rechnungsabgrenzung', 0, 0, 0, 0)",
                "INSERT INTO tdBookingSessionPosCostAcc (PosID, SessionPosID, CostCenter, CostObjective, DebitAmountInternal) VALUES (447131, 447131, 447101, 447102, 300)",
                "INSERT INTO tdBookingAccounts (AccountName, DivisionNr, ImpersonalAccountID) VALUES ('ARAP', 1, 447123)",
                "INSERT INTO tdGeneralProperties (PropertyName, DivisionNr, PropertyValue) VALUES ('AdjustmentBookingBookingJournal', 1, '4471')",
                "INSERT INTO tdBookingSessionPos (PosID, SessionID, DivisionNr, BookingDate, BookingPeriod, DocumentNumber, DebitAccountType, DebitAccount, CreditAccountType, CreditAccount," +
                " BookingAmount, BookingAmountInternal, CurrUnit, PosState, PeriodAdjustmentFrom, PeriodAdjustmentTo) VALUES " +
                "(447131, 0, 1, '2041-03-10', 2041003, 'V-1', 1, 447121, 1, 447104, 300, 300, 'EUR', 1, 2041004, 2041006), " +
                "(447132, 0, 1, '2041-03-11', 2041003, 'V-2', 1, 447121, 1, 447104, 100, 100, 'EUR', 1, 2041004, 2041005)");
            // The dialog's steps: the positions of the period, all marked.
            Assert.True(AdjustmentBooking.gbCreateAdjustmentTableData(oClientInfo, 2041003));
            Assert.True(AdjustmentBooking.gbSetTempItemCheckedAll(oClientInfo, true));
            // The parameter is the base period whose marked positions are spread.
            Assert.True(mbRun(oClientInfo, "AdjustmentBookingProcess", "2041003"), oClientInfo.oErrors.sErrText());

            // 300 spread from 2041004 to 2041006 gives three sub-bookings of 100.
            Assert.Equal("100;100;100", string.Join(";", mValues(oClientInfo, "s.SubBookingAmountInternal", 447131)));
            // 100 spread from 2041004 to 2041005 gives two sub-periods.
            Assert.Equal("2041004;2041005", string.Join(";", mValues(oClientInfo, "s.SubPeriod", 447132)));
            int lMainPos = DataMethods.glGetDBValue(oClientInfo, "MainSessionPosID", "tdAdjustmentBookingMainPos", "SrcSessionPosID=447131");
            // The main booking debits the account registered as ARAP (447123) with the whole 300.
            Assert.Equal(300m, DataMethods.gcGetDBValue(oClientInfo, "DebitAmountInternal", "tdBookingJournalPos", "AccountID=447123 AND SessionPosID=" + lMainPos));
            // The main booking's allocation keeps the source's cost center and objective, with 300
            // on the credit side.
            Assert.Equal("447101/447102/0/300", msCostAcc(oClientInfo, lMainPos, "CostCenter,CostObjective,DebitAmountInternal,CreditAmountInternal"));
            // Each of the three sub-bookings repeats the source's cost center and objective in its
            // allocation.
            Assert.Equal("447101/447102;447101/447102;447101/447102", string.Join(";", mValues(oClientInfo, "s.SubSessionPosID", 447131)
                .ConvertAll(sID => msCostAcc(oClientInfo, int.Parse(sID), "CostCenter,CostObjective"))));
            // 447132 has no allocation of its own, so its main booking takes cost center 447103
            // and objective 447104 from the adjustment account 447122.
            Assert.Equal("447103/447104", msCostAcc(oClientInfo, DataMethods.glGetDBValue(oClientInfo, "MainSessionPosID", "tdAdjustmentBookingMainPos", "SrcSessionPosID=447132"), "CostCenter,CostObjective"));

            // Booked positions are not marked again; a position into periods not yet created is refused.
            Exec(oClientInfo, "UPDATE tdBookingSessionPos SET PeriodAdjustmentTo=2041009 WHERE PosID=447132",
                "INSERT INTO tdBookingSessionPos (PosID, SessionID, DivisionNr, BookingDate, BookingPeriod, DocumentNumber, DebitAccountType, DebitAccount, CreditAccountType, CreditAccount," +
                " BookingAmount, BookingAmountInternal, CurrUnit, PosState, PeriodAdjustmentFrom, PeriodAdjustmentTo) VALUES " +
                "(447133, 0, 1, '2041-03-12', 2041003, 'V-3', 1, 447121, 1, 447104, 90, 90, 'EUR', 1, 2041005, 2041008)");
            Assert.True(AdjustmentBooking.gbCreateAdjustmentTableData(oClientInfo, 2041003));
            Assert.True(AdjustmentBooking.gbSetTempItemCheckedAll(oClientInfo, true));
            // Only one row is marked after the rebuild, the new 447133, because the positions
            // already spread are not listed again.
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tsTempGeneral", "TempType='AdjustmentBookingCreate' AND ID2=-1"));
            // The run fails because 447133 reaches into 2041007 and 2041008, which do not exist,
            // and no main position is written for it.
            Assert.False(mbRun(oClientInfo, "AdjustmentBookingProcess", "2041003"));
            Assert.Contains("noch nicht alle Perioden", oClientInfo.oErrors.sErrText());
            Assert.False(DataMethods.gbDBExists(oClientInfo, "PosID", "tdAdjustmentBookingMainPos", "SrcSessionPosID=447133"));
        }
        finally { mClean(oClientInfo); }
    }

    /// <summary>The cost allocations of a session position, their fields joined by "/".</summary>
    static string msCostAcc(ClientInfo oClientInfo, int lSessionPosID, string sFields)
    {
        var asRows = new List<string>();
        // Rows are sorted by allocation ID.
        Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, sFields, "tdBookingSessionPosCostAcc", "SessionPosID=" + lSessionPosID, "", "PosID");
        for (; !rs.EOF; rs.MoveNext())
        {
            var asValues = new List<string>();
            // cValue is printed with up to two decimals in the current culture, so 10.00 prints as
            // 10.
            for (int i = 0; i < sFields.Split(',').Length; i++) asValues.Add(rs[i].cValue.ToString("0.##"));
            asRows.Add(string.Join("/", asValues));
        }
        return string.Join(";", asRows);
    }

    /// <summary>
    /// Reads one field of every sub-position belonging to one source position's adjustment, ordered
    /// by sub-period, as strings.
    /// </summary>
    static List<string> mValues(ClientInfo oClientInfo, string sField, int lSrcPosID)
    {
        var aValues = new List<string>();
        Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, sField, "tdAdjustmentBookingSubPos s INNER JOIN tdAdjustmentBookingMainPos m ON s.MainPosID=m.PosID",
            "m.SrcSessionPosID=" + lSrcPosID, "", "s.SubPeriod");
        for (; !rs.EOF; rs.MoveNext()) aValues.Add(rs[0].sValue);
        return aValues;
    }

    [Fact]
    public void LiquidityTakesProjectPositionsFavouriteAccountsAndPeriodicValuesIntoTheirMonths()
    {
        ClientInfo oClientInfo = goSession();
        mSetUp(oClientInfo);
        // Day 10 of next month, day 5 of the month after, and the first of next month for the
        // periodic value.
        DateTime dtNext = new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1).AddMonths(1);
        var oParams = new QueryParams("Next", dtNext.AddDays(9));
        oParams.AddParam("After", dtNext.AddMonths(1).AddDays(4));
        oParams.AddParam("First", dtNext);
        try
        {
            // Makes the bank account a favourite of account type 4, so the schema's third position
            // picks up its journal rows.
            Exec(oClientInfo, "UPDATE tdImpersonalAccounts SET IsFavorite=-1, AccountType=4 WHERE AccountID=447104");
            foreach (string sSql in new[] {
                "INSERT INTO tdProjects (ProjectID, ProjectNumber, StartDate) VALUES (447101, 'P-447101', @Next), (447102, 'P-447102', @After)",
                "INSERT INTO tdBookingJournalPos (PosID, AccountType, AccountID, DivisionNr, BookingDate, DebitAmountInternal, CreditAmountInternal) VALUES " +
                "(447101, 1, 447104, 1, @Next, 1000, 0), (447102, 1, 447104, 1, @After, 0, 250)",
                "INSERT INTO tdLiquidityPeriodicValues (ID, Interval, FirstDate, Value) VALUES (447101, 2, @First, 150)" })
                DataMethods2.glDBExecutePQ(oClientInfo, sSql, oParams);
            // Project 447101 has 2 × 100 revenue at a valuation of 60. Project 447102 has 1 × 300
            // at 200, plus a calculated row of 5 × 1000 valued at 10 (IsCalculated -1).
            Exec(oClientInfo, "INSERT INTO tdProjectOrderPos (ProjectID, OrderID, ProductID, Quantity, Price, ValuationPrice, UseInCalc, IsCalculated) VALUES " +
                "(447101, 1, 1, 2, 100, 60, -1, 0), (447102, 2, 1, 1, 300, 200, -1, 0), (447102, 3, 1, 5, 1000, 10, -1, -1)",
                "INSERT INTO tdLiquiditySchemaPos (PosID, SchemaID, PosIndex, PosTypeID, MethodID, PosDescription, PosValue) VALUES (447101, 4471, 1, 3, 20, 'Erlöse', '0'), " +
                "(447102, 4471, 2, 3, 21, 'Kosten', '0'), (447103, 4471, 3, 3, 22, 'Liquide Mittel', ''), (447104, 4471, 4, 2, 447101, 'Miete', '')");
            // Interval 2 with an end two months ahead covers next month and the month after.
            Assert.True(mbRun(oClientInfo, "AccountingLiquidity", "<Values><txtLiquiditySchema>4471</txtLiquiditySchema><cboInterval>2</cboInterval><txtDateTo>"
                + dtNext.AddMonths(2).ToString("yyyy-MM-dd") + "</txtDateTo></Values>"), oClientInfo.oErrors.sErrText());

            // Columns 2 and 3: next month and the month after; revenues leave out the calculated position.
            int lCalcID = ClientValues.glGetClientValue(oClientInfo, "AccountingLiquidity_CalcID", 0);
            var asValues = new List<string>();
            // Ordered by position, then column, so each position gives two values in a row.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "Value", "tdLiquidityCalcValues", "CalcID=" + lCalcID + " AND ColumnIndex IN (2, 3)", "", "PosID, ColumnIndex");
            for (; !rs.EOF; rs.MoveNext()) asValues.Add(rs[0].cValue.ToString("0"));
            // Revenues are 2×100=200, then 300, with the calculated 5×1000 left out. Costs are
            // 2×60=120, then 200+5×10=250. The bank favourite has debit 1000, then credit -250.
            // The monthly periodic value gives 150 twice.
            Assert.Equal("200;300;120;250;1000;-250;150;150", string.Join(";", asValues));
        }
        finally { mClean(oClientInfo); }
    }

    [Fact]
    public void BankTemplateFileBecomesATemplateOfTheKnownFieldsWhichImportsTheStatement()
    {
        ClientInfo oClientInfo = goSession();
        mSetUp(oClientInfo);
        // A unique temporary document path per run; the import folder below it is named after the
        // encrypted name of the current database.
        oClientInfo.sDocPath = Path.Combine(Path.GetTempPath(), "imp" + Guid.NewGuid().ToString("N"));
        string sFolder = Path.Combine(oClientInfo.sDocPath, StringFunctions.gsEncryptString(oClientInfo.oClientProperties.get_sCurrentDatabase(false)), "Import");
        Directory.CreateDirectory(sFolder);
        try
        {
            // Of the five field names, Saldo is expected to be left out of the stored template;
            // the <EMPTY> placeholder is kept in its place.
            File.WriteAllText(Path.Combine(sFolder, "tpl.xml"), "<Template><Settings><TemplateDesc>Ledger36</TemplateDesc><Seperator>1</Seperator><SeperatorField>0</SeperatorField>" +
                "<DecimalSign>,</DecimalSign><TextEncoding>1</TextEncoding></Settings><Fields><FieldName>BookingDate</FieldName><FieldName>Saldo</FieldName>" +
                "<FieldName>ValuePayed</FieldName><FieldName>&lt;EMPTY&gt;</FieldName><FieldName>RefText</FieldName></Fields></Template>");
            // The file is named relative to the import folder; the result is the new template's
            // ID, or 0 when the import fails.
            int lTemplateID = BankRecords.glImportFormat(oClientInfo, "tpl.xml");
            Assert.NotEqual(0, lTemplateID);
            // The stored description gets " - Kopie" appended.
            Assert.Equal("Ledger36 - Kopie", DataMethods.gsGetDBValue(oClientInfo, "TemplateDesc", "tdImportTemplates", "ImportType='BankRecord' AND TemplateID=" + lTemplateID));
            var asFields = new List<string>();
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "FieldName", "tdImportTemplateFields", "TemplateID=" + lTemplateID, "", "OrderIndex");
            for (; !rs.EOF; rs.MoveNext()) asFields.Add(rs[0].sValue);
            Assert.Equal("BookingDate;ValuePayed;<EMPTY>;RefText", string.Join(";", asFields));

            // The template reads a statement file into a batch.
            Exec(oClientInfo, "INSERT INTO tdBankAccounts (BankAccountID, BankAccountName, ImpersonalAccountID) VALUES (447101, 'Ledger36', 447104)");
            // The columns follow the stored fields: date, amount with a decimal comma, a column
            // read into <EMPTY>, and the reference text.
            File.WriteAllText(Path.Combine(sFolder, "konto.csv"), "05.03.2041;119,50;x;Zahlung RE-447111\r\n06.03.2041;-20,00;y;Gebuehr\r\n");
            int lBatchID = 0;
            Assert.True(BankRecords.gbImport(oClientInfo, "konto.csv", 447101, lTemplateID, ref lBatchID, "Auszug 3", new DateTime(2041, 3, 6), "A-3", 0), oClientInfo.oErrors.sErrText());
            rs = DataMethods.grsGetDBRecordset(oClientInfo, "BookingDate,ValuePayed,RefText", "tdBankAccountImportRecords", "BankRecordBatchID=" + lBatchID, "", "BankRecordID");
            Assert.Equal(new DateTime(2041, 3, 5), rs["BookingDate"].dtValue);
            // With the template's comma decimal sign, "119,50" is read as 119.50.
            Assert.Equal(119.50m, rs["ValuePayed"].cValue);
            Assert.Equal("Zahlung RE-447111", rs["RefText"].sValue);
            rs.MoveNext();
            Assert.Equal(-20m, rs["ValuePayed"].cValue);

            // A file without the template's settings is refused.
            File.WriteAllText(Path.Combine(sFolder, "bad.xml"), "<Template><Fields><FieldName>BookingDate</FieldName></Fields></Template>");
            // A file without Settings gives 0 and leaves an error naming the invalid file format.
            Assert.Equal(0, BankRecords.glImportFormat(oClientInfo, "bad.xml"));
            Assert.Contains("ungültiges Dateiformat", oClientInfo.oErrors.sErrText());
        }
        finally { Directory.Delete(oClientInfo.sDocPath, true); mClean(oClientInfo); }
    }

    /// <summary>
    /// The sixth field is the booking date in ddMMyy form, so "150721" falls into period 2021007.
    /// </summary>
    static string msKKS40(string sDate) =>
        "\"KKS40\";\"100\";\"\";\"4930\";\"R-1\";\"" + sDate + "\";\"Miete\";\"Lager\";\"10.00\";\"EUR\";\"01\";";

    [Fact]
    public void CostRecordIsBookedIntoItsPeriodAndARecordDatedIntoNoPeriodIsRefused()
    {
        ClientInfo oClientInfo = goSession();
        mSetUp(oClientInfo);
        try
        {
            // Only the first record's date gets a period; the second lies in none.
            Exec(oClientInfo, "INSERT INTO tdPeriods (Period, StartDate, EndDate) VALUES (2021007, '2021-07-01', '2021-07-31')");
            // Both records are stored as one binary with a CRLF between them.
            int lDocID = DocStorage.glStoreBinary(oClientInfo, Encoding.Default.GetBytes(msKKS40("150721") + "\r\n" + msKKS40("150331")), "kks36.txt");
            int lDocType = 0;
            // Registers the binary as a document of type KKS40; lDocID now holds the document ID
            // that the import reads.
            lDocID = DocDocumentsT.glAddDocument(oClientInfo, "import/kks36.txt", "KKS40", "text/plain", ref lDocType, 0, 0, lPrivateDocID: lDocID);
            List<BookingPos> oList = Import.gbReadFile(oClientInfo, lDocID);
            int lSessionID = 0;
            // The session is created on demand and its description combines the given text, the
            // period and "KSt.".
            Assert.NotEqual(0, oList[0].glCreateCostCenterSessionPos(oClientInfo, 1, "Ledger36", ref lSessionID));
            Assert.Equal("Ledger36 (2021007 KSt.)", DataMethods.gsGetDBValue(oClientInfo, "SessionDesc", "tdCostBookingSessions", "SessionID=" + lSessionID));

            // 15.03.31 lies in no period: no session, no position.
            lSessionID = 0;
            // The date lies in no period, so period 0 is reported, and no session or position is
            // created.
            Assert.Equal(0, oList[1].glCreateCostCenterSessionPos(oClientInfo, 1, "Ledger36", ref lSessionID));
            Assert.Equal(0, lSessionID);
            Assert.Contains("Die Buchungsperiode 0 existiert nicht", oClientInfo.oErrors.sErrText());
            // Only the first record's session exists afterwards.
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdCostBookingSessions", "SessionDesc LIKE 'Ledger36%'"));
        }
        finally { mClean(oClientInfo); }
    }

    [Fact]
    public void PayPalReportsTheExecutedPaymentsWhich109ReadsAnd054Imports()
    {
        ClientInfo oClientInfo = goSession();
        mSetUp(oClientInfo);
        // The local PayPalServer is disposed when the block ends.
        using (var oServer = new PayPalServer.PayPalServer())
        {
            try
            {
                // The context sends the server's token as a bearer and sends requests to its base
                // URL.
                var oContext = new PayPal.Api.APIContext("Bearer " + oServer.Token) { Config = new Dictionary<string, string> { { "endpoint", oServer.BaseUrl } } };
                // Three sale payments; the flag decides which are approved and executed, so the
                // third stays only created.
                foreach (var o in new[] { Tuple.Create("49.90", "RE-447121", true), Tuple.Create("12.00", "RE-447122", true), Tuple.Create("99.00", "RE-447123", false) })
                {
                    var oPayment = new PayPal.Api.Payment { intent = "sale", payer = new PayPal.Api.Payer { payment_method = "paypal", payer_info = new PayPal.Api.PayerInfo { email = "kunde@example.org" } },
                        redirect_urls = new PayPal.Api.RedirectUrls { return_url = "http://127.0.0.1/return", cancel_url = "http://127.0.0.1/cancel" },
                        transactions = new List<PayPal.Api.Transaction> { new PayPal.Api.Transaction { amount = new PayPal.Api.Amount { currency = "EUR", total = o.Item1 }, invoice_number = o.Item2, description = "Bestellung" } } }.Create(oContext);
                    // The buyer approves the payment at PayPal (its approval_url), which returns him with his payer ID.
                    if (o.Item3) PayPal.Api.Payment.Execute(oContext, oPayment.id, new PayPal.Api.PaymentExecution {
                        payer_id = System.Web.HttpUtility.ParseQueryString(PayPalPlusTests.goApprove(oServer.Payments[oPayment.id]).Query)["PayerID"] });
                }
                // BasePayPal_URL for user '*' directs the service to the local server; bank
                // account 447101 receives the imported records.
                Exec(oClientInfo, "INSERT INTO tsUserPreferences (Preference, UserName, PrefValue) VALUES ('BasePayPal_URL', '*', '" + oServer.BaseUrl + "')",
                    "INSERT INTO tdBankAccounts (BankAccountID, BankAccountName, ImpersonalAccountID) VALUES (447101, 'PayPal', 447104)");
                var oService = new PayPalService(oClientInfo, oServer.ClientID, oServer.Secret, false);
                var oParams = new DynamicObject();
                oParams.set_Prop("Startdate", DateTime.Now.AddDays(-1));
                oParams.set_Prop("Enddate", DateTime.Now.AddDays(1));
                // A two-day window around now with transaction status "S".
                oParams.set_Prop("TransactionStatus", "S");
                List<TransactionInfo> oList = oService.GetAllTransactions(oParams);
                // Only the two executed payments are expected, in order, each with transaction ID,
                // amount and invoice number.
                Assert.Equal("SALE-PAY-1:49.90:RE-447121;SALE-PAY-2:12.00:RE-447122",
                    string.Join(";", oList.ConvertAll(o => o.sTransactionId + ":" + o.cAmount.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture) + ":" + o.sInvoiceId)));
                Assert.Equal("kunde@example.org", oList[0].sPayerEmailAddress);
                Assert.NotEqual(DateTime.MinValue, oList[0].dtTransactionInitiationDate);

                int lBatchID = BankRecords.glCreateBatch(oClientInfo, 447101, "PayPal", "", DateTime.Today, 0);
                // The first import returns "1"; the same transaction a second time returns "0".
                Assert.Equal("1", BankRecords.gsPayPalImport(oClientInfo, lBatchID, oList[0]));
                Assert.Equal("0", BankRecords.gsPayPalImport(oClientInfo, lBatchID, oList[0]));
                // The record is found by its transaction ID; RefText1 holds the invoice number and
                // RefText5 the payer's email.
                Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "ValuePayed,RefText1,RefText5", "tdBankAccountImportRecords", "paypal_transaction_id='SALE-PAY-1'");
                Assert.Equal(49.90m, rs["ValuePayed"].cValue);
                Assert.Equal("RE-447121", rs["RefText1"].sValue);
                Assert.Equal("kunde@example.org", rs["RefText5"].sValue);

                // A range of more than 31 days is refused with the service's reason.
                oParams.set_Prop("Startdate", DateTime.Now.AddDays(-40));
                // Start 40 days back and end one day ahead span 41 days, more than 31, so the list
                // comes back empty and the service's message lands in the errors.
                Assert.Empty(oService.GetAllTransactions(oParams));
                Assert.Contains("within 31 days", oClientInfo.oErrors.sErrText());
            }
            finally { mClean(oClientInfo); }
        }
    }
}
