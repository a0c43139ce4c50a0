/*
 * Imports one camt.053 statement through BankRecords.gsXMLImport, books the resulting batch with
 * glCreateBookings, and checks the session position and the open item it is matched to. Each test
 * first deletes and then reinserts the rows it needs: a bank account with the statement's IBAN, a
 * customer with one open item, the period around the booking date, the division's import journal
 * setting and a reference-text detection property. The import reads its file from the session's
 * document folder, so sDocPath is pointed at a fresh temporary folder for that one call. The first
 * test also journals the session and pays the open item; the second changes the amount and the
 * references and cleans up in a finally block.
 */
using System;
using System.IO;
using dorrador.BusinessTasks.Accounting.AccountingImport;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using Xunit;
using static TestSession;

// A camt.053 statement imported by 054 and its record booked into a booking session
// (glCreateBookings), the payment against the customer's open item, and journaled, which pays the
// open item; a record is booked once.
[Collection("OpenItems")]
public class BankStatementBookingTests
{
    /// <summary>
    /// One credit entry of 238.00 EUR. Its end-to-end reference and its remittance text carry the
    /// values that the open item seeded below holds as ReferenceText and OpenItemNr.
    /// </summary>
    const string Camt = @"<?xml version=""1.0"" encoding=""UTF-8""?>
<Document xmlns=""urn:iso:std:iso:20022:tech:xsd:camt.053.001.02""><BkToCstmrStmt><GrpHdr><MsgId>MSG-29</MsgId></GrpHdr>
<Stmt><Id>STMT-29</Id><ElctrncSeqNb>9</ElctrncSeqNb><CreDtTm>2029-03-06T10:00:00</CreDtTm><Acct><Id><IBAN>DE29370400440532013029</IBAN></Id></Acct>
<Ntry><Amt Ccy=""EUR"">238.00</Amt><CdtDbtInd>CRDT</CdtDbtInd><BookgDt><Dt>2029-03-06</Dt></BookgDt><ValDt><Dt>2029-03-06</Dt></ValDt>
<NtryDtls><TxDtls><Refs><EndToEndId>E2E-29021</EndToEndId></Refs><RltdPties><Dbtr><Nm>Kunde 29</Nm></Dbtr><DbtrAcct><Id><IBAN>DE02120300000000202029</IBAN></Id></DbtrAcct></RltdPties>
<RmtInf><Ustrd>Zahlung RE-29021</Ustrd></RmtInf></TxDtls></NtryDtls></Ntry></Stmt></BkToCstmrStmt></Document>";

    [Fact]
    public void ImportedStatementIsBookedIntoASessionOnce()
    {
        ClientInfo oClientInfo = goSession();
        // The session's division is used for the journal setting and the open item, so that they
        // belong to the division the import runs in.
        int lDivision = oClientInfo.oClientProperties.lDivisionNr;
        // Child rows are deleted before their parents, and then everything is inserted fresh. The
        // same value names the bank account, the customer, the open item and the booking journal,
        // so the sessions can be found by BookingJournalID.
        foreach (string sSql in new[] {
            "DELETE FROM tdBankAccountImportRecordOpenItems WHERE OpenItemID=2900021",
            "DELETE FROM tdBankAccountImportRecords WHERE BankRecordBatchID IN (SELECT BankRecordBatchID FROM tdBankAccountImportBatches WHERE BankAccountID=2900021)",
            "DELETE FROM tdBankAccountImportBatches WHERE BankAccountID=2900021", "DELETE FROM tdBankAccounts WHERE BankAccountID=2900021",
            "DELETE FROM tdBookingSessionPos WHERE SessionID IN (SELECT SessionID FROM tdBookingSessions WHERE BookingJournalID=2900021)",
            "DELETE FROM tdBookingJournalPos WHERE ContraAccountID=2900021", "DELETE FROM tdBookingSessions WHERE BookingJournalID=2900021",
            "DELETE FROM tdOpenItemsDebtSub WHERE OpenItemID=2900021", "DELETE FROM tdOpenItemsDebtMain WHERE OpenItemID=2900021", "DELETE FROM tdCustomers WHERE CustomerID=2900021",
            "DELETE FROM tdPeriods WHERE Period=2029003", "DELETE FROM tdImportDetectionGeneral WHERE PropertyName='SearchReferenceText'",
            "DELETE FROM tdTransferAccountingSettings WHERE Setting='BookingJournalIDImportBankRecords' AND DivisionNr=" + lDivision,
            "INSERT INTO tdTransferAccountingSettings (DivisionNr, Setting, SettingValue) VALUES (" + lDivision + ", 'BookingJournalIDImportBankRecords', '2900021')",
            "INSERT INTO tdImportDetectionGeneral (PropertyName, PropertyValue) VALUES ('SearchReferenceText', '-1')",
            "INSERT INTO tdPeriods (Period, StartDate, EndDate) VALUES (2029003, '2029-03-01', '2029-03-31')",
            "INSERT INTO tdBankAccounts (BankAccountID, BankAccountName, IBAN, ImpersonalAccountID) VALUES (2900021, 'Hausbank 29', 'DE29370400440532013029', 1200)",
            "INSERT INTO tdCustomers (CustomerID, CustomerNumber) VALUES (2900021, 'K-2900021')",
            "INSERT INTO tdOpenItemsDebtMain (OpenItemID, OpenItemNr, CustomerID, DivisionNr, CurrUnit, ReferenceText, DueDate, SumInvoiced, SumInvoicedInternal)" +
            " VALUES (2900021, 'RE-29021', 2900021, " + lDivision + ", 'EUR', 'E2E-29021', '2029-03-31', 238, 238)" })
            DataMethods2.glDBExecute(oClientInfo, sSql);
        // A fresh document folder just for this import.
        oClientInfo.sDocPath = Path.Combine(Path.GetTempPath(), "imp" + Guid.NewGuid().ToString("N"));
        // The import folder lies under the document path, in a folder named by the encrypted
        // current database name, then Import.
        string sFolder = Path.Combine(oClientInfo.sDocPath, StringFunctions.gsEncryptString(oClientInfo.oClientProperties.get_sCurrentDatabase(false)), "Import");
        Directory.CreateDirectory(sFolder);
        File.WriteAllText(Path.Combine(sFolder, "camt29.xml"), Camt);
        int lBatchID = 0;
        // lBatchID receives the new batch's ID through ref.
        string sResult = BankRecords.gsXMLImport(oClientInfo, "camt29.xml", 2, ref lBatchID, false, 0);
        Assert.True(sResult.StartsWith("OK;"), sResult);
        // The folder is removed right after the import; the batch is in the database from here on.
        Directory.Delete(oClientInfo.sDocPath, true);

        // Returns the booking session's ID, or 0 with the reason in oErrors.
        int lSessionID = BankRecords.glCreateBookings(oClientInfo, lBatchID, 0);
        Assert.True(lSessionID != 0, oClientInfo.oErrors.sErrText());
        // Each import record points to the session position it was booked into.
        int lPosID = DataMethods.glGetDBValue(oClientInfo, "SessionPosID", "tdBankAccountImportRecords", "BankRecordBatchID=" + lBatchID);
        Assert.NotEqual(0, lPosID);
        Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "SessionID,BookingAmount", "tdBookingSessionPos", "PosID=" + lPosID);
        Assert.Equal(lSessionID, rs["SessionID"].lValue);
        // Only the size is compared; the sign of BookingAmount is not checked.
        Assert.Equal(238m, Math.Abs(rs["BookingAmount"].cValue));
        // The position is matched to the open item by its number.
        Assert.Equal("RE-29021", DataMethods.gsGetDBValue(oClientInfo, "OpenItemNumber", "tdBookingSessionPosOpenItems", "SessionPosID=" + lPosID));

        // The session journaled: the bank's account against the customer.
        Assert.True(dorrador.BusinessTasks.Accounting.Main.SessionMethods.gbFixSession(oClientInfo, lSessionID), oClientInfo.oErrors.sErrText());
        // AccountID 1200 is the seeded bank account's ImpersonalAccountID, and the contra account
        // is the seeded customer.
        Assert.Equal(238m, DataMethods.gcGetDBValue(oClientInfo, "DebitAmountInternal", "tdBookingJournalPos", "AccountID=1200 AND ContraAccountID=2900021 AND SessionPosID=" + lPosID));
        // and paid the customer's open item.
        Assert.Equal(238m, DataMethods.gcGetDBValue(oClientInfo, "SumPayed", "tdOpenItemsDebtMain", "OpenItemID=2900021"));

        // Booked once: a second run finds no new record.
        oClientInfo.oErrors.bClear();
        // The errors were cleared just before this call, so the text checked is this run's. 0
        // means no session was made.
        Assert.Equal(0, BankRecords.glCreateBookings(oClientInfo, lBatchID, 0));
        Assert.Contains("keine neuen", oClientInfo.oErrors.sErrText());
    }

    // A payment of 100 against an open item of 238 (no tolerance, no discount, no credit note) pays
    // 100 of it as an instalment; the shortfall is no payment left over for a new open item.
    [Fact]
    public void PartPaymentPaysOnlyWhatCameIn()
    {
        ClientInfo oClientInfo = goSession();
        int lDivision = oClientInfo.oClientProperties.lDivisionNr;
        // The same statements run before the test and again in finally. Session positions'
        // open-item rows are deleted before the positions and sessions they point to.
        string[] asCleanUp = {
            "DELETE FROM tdBankAccountImportRecordOpenItems WHERE OpenItemID=2900022",
            "DELETE FROM tdBankAccountImportRecords WHERE BankRecordBatchID IN (SELECT BankRecordBatchID FROM tdBankAccountImportBatches WHERE BankAccountID=2900021)",
            "DELETE FROM tdBankAccountImportBatches WHERE BankAccountID=2900021", "DELETE FROM tdBankAccounts WHERE BankAccountID=2900021",
            "DELETE FROM tdBookingSessionPosOpenItems WHERE SessionPosID IN (SELECT PosID FROM tdBookingSessionPos WHERE SessionID IN (SELECT SessionID FROM tdBookingSessions WHERE BookingJournalID=2900021))",
            "DELETE FROM tdBookingSessionPos WHERE SessionID IN (SELECT SessionID FROM tdBookingSessions WHERE BookingJournalID=2900021)",
            "DELETE FROM tdBookingSessions WHERE BookingJournalID=2900021",
            "DELETE FROM tdOpenItemsDebtSub WHERE OpenItemID=2900022", "DELETE FROM tdOpenItemsDebtMain WHERE OpenItemID=2900022", "DELETE FROM tdCustomers WHERE CustomerID=2900022",
            "DELETE FROM tdPeriods WHERE Period=2029003", "DELETE FROM tdImportDetectionGeneral WHERE PropertyName='SearchReferenceText'",
            "DELETE FROM tdTransferAccountingSettings WHERE Setting='BookingJournalIDImportBankRecords' AND DivisionNr=" + lDivision };
        foreach (string sSql in asCleanUp) DataMethods2.glDBExecute(oClientInfo, sSql);
        try
        {
            foreach (string sSql in new[] {
                "INSERT INTO tdTransferAccountingSettings (DivisionNr, Setting, SettingValue) VALUES (" + lDivision + ", 'BookingJournalIDImportBankRecords', '2900021')",
                "INSERT INTO tdImportDetectionGeneral (PropertyName, PropertyValue) VALUES ('SearchReferenceText', '-1')",
                "INSERT INTO tdPeriods (Period, StartDate, EndDate) VALUES (2029003, '2029-03-01', '2029-03-31')",
                "INSERT INTO tdBankAccounts (BankAccountID, BankAccountName, IBAN, ImpersonalAccountID) VALUES (2900021, 'Hausbank 29', 'DE29370400440532013029', 1200)",
                "INSERT INTO tdCustomers (CustomerID, CustomerNumber) VALUES (2900022, 'K-2900022')",
                "INSERT INTO tdOpenItemsDebtMain (OpenItemID, OpenItemNr, CustomerID, DivisionNr, CurrUnit, ReferenceText, DueDate, SumInvoiced, SumInvoicedInternal)" +
                " VALUES (2900022, 'RE-29022', 2900022, " + lDivision + ", 'EUR', 'E2E-29022', '2029-03-31', 238, 238)" })
                DataMethods2.glDBExecute(oClientInfo, sSql);
            oClientInfo.sDocPath = Path.Combine(Path.GetTempPath(), "imp" + Guid.NewGuid().ToString("N"));
            string sFolder = Path.Combine(oClientInfo.sDocPath, StringFunctions.gsEncryptString(oClientInfo.oClientProperties.get_sCurrentDatabase(false)), "Import");
            Directory.CreateDirectory(sFolder);
            // The same statement with the amount changed to 100.00 and each 29021 changed to
            // 29022, so its references match the second open item. The bank account stays the
            // same.
            File.WriteAllText(Path.Combine(sFolder, "camt29b.xml"), Camt.Replace("238.00", "100.00").Replace("29021", "29022"));
            int lBatchID = 0;
            string sResult = BankRecords.gsXMLImport(oClientInfo, "camt29b.xml", 2, ref lBatchID, false, 0);
            Assert.True(sResult.StartsWith("OK;"), sResult);
            Directory.Delete(oClientInfo.sDocPath, true);

            // A session must be created; the error text is shown if none is.
            Assert.True(BankRecords.glCreateBookings(oClientInfo, lBatchID, 0) != 0, oClientInfo.oErrors.sErrText());
            int lPosID = DataMethods.glGetDBValue(oClientInfo, "SessionPosID", "tdBankAccountImportRecords", "BankRecordBatchID=" + lBatchID);
            // The position must be matched to exactly one open item.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "OpenItemNumber,PayedAmount", "tdBookingSessionPosOpenItems", "SessionPosID=" + lPosID);
            Assert.Equal(new[] { "RE-29022" }, gasColumn(rs, "OpenItemNumber"));
            // The matched amount is the 100 that came in, not the item's 238.
            Assert.Equal(new[] { "100" }, gasColumn(rs, "PayedAmount"));
        }
        finally
        {
            // This test's errors are cleared before the clean-up statements run, also when an
            // assert has failed.
            oClientInfo.oErrors.bClear();
            foreach (string sSql in asCleanUp) DataMethods2.glDBExecute(oClientInfo, sSql);
        }
    }
}
