/*
 * Pays supplier invoices through payment proposals and runs several accounting server processes,
 * checking the open-item, batch, liquidity, tax and mail rows they leave. goSupplier clears and
 * re-inserts one supplier with its bank details, one house bank account with its bank and
 * cash-transfer accounts, a collection type and the payment base data, so each test starts from
 * the same rows. goInvoice builds an OpenItem for that supplier in division 1. mlPropose runs
 * CreatePaymentProposal for that supplier and returns the new batch's ID, and mbRunProcess runs
 * any server process from start to close. The Accounting collection keeps xUnit from running these
 * tests in parallel with the others in that collection.
 */
using static TestSession;
using System;
using System.Linq;
using dorrador.BusinessTasks.Accounting.PaymentProposal;
using dorrador.BusinessTasks.OpenItems.Accounting;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// Supplier invoices into 112's open items, paid through 056's payment proposal, its
// batch booked in mode 1 (cash-transfer account) and mode 2 (the house bank's account); 055's
// supplier open items in the liquidity forecast; 112's clean-up and payment-tax processes by their
// rows; the payment advice mailed to the supplier by 056's mailing process.
[Collection("Accounting")]
public class SupplierOpenItemsTests
{
    /// <summary>
    /// The same value serves as supplier, address and bank-data ID.
    /// </summary>
    const int SupplierID = 2900001;
    /// <summary>
    /// The same value as SupplierID, here used as the house bank account's ID.
    /// </summary>
    const int BankID = 2900001;

    static void Exec(ClientInfo oClientInfo, string sSql)
    {
        DataMethods2.glDBExecute(oClientInfo, sSql);
    }

    static bool mbRunProcess(ClientInfo oClientInfo, string sProcess, string sParams, ref int lCount)
    {
        // Deletes the process lock first, so that a lock left by an earlier failed run does not
        // make the start fail.
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='" + sProcess + "'");
        // On any failed step the method returns false and leaves the reason in
        // oClientInfo.oErrors, which callers add to their assert messages.
        if (!ServerProcess.gbStartServerProcess(oClientInfo, sProcess, sParams, ref lCount)) return false;
        bool bEnd = false;
        int lItem = 0;
        // Items are processed until bEnd is set. lItem carries the position from one call to the
        // next.
        while (!bEnd)
            if (!ServerProcess.gbProcessItems(oClientInfo, sProcess, ref bEnd, ref lItem)) return false;
        return ServerProcess.gbCloseServerProcess(oClientInfo, sProcess, false);
    }

    static ClientInfo goSupplier()
    {
        ClientInfo oClientInfo = goSession();
        // Dependent rows go first: batch positions before their batches, open-item subs before
        // their mains. The subqueries need the parent rows to still exist.
        Exec(oClientInfo, "DELETE FROM tdPaymentBatchPos WHERE BatchID IN (SELECT BatchID FROM tdPaymentBatches WHERE BankAccountID=" + BankID + ")");
        Exec(oClientInfo, "DELETE FROM tdPaymentBatches WHERE BankAccountID=" + BankID);
        Exec(oClientInfo, "DELETE FROM tdOpenItemsCredSub WHERE OpenItemID IN (SELECT OpenItemID FROM tdOpenItemsCredMain WHERE SupplierID=" + SupplierID + ")");
        foreach (string sTable in new[] { "tdOpenItemsCredMain", "tdSuppliers", "tdBankDataS" })
            Exec(oClientInfo, "DELETE FROM " + sTable + " WHERE SupplierID=" + SupplierID);
        Exec(oClientInfo, "DELETE FROM tdBankAccounts WHERE BankAccountID=" + BankID);
        Exec(oClientInfo, "DELETE FROM tdAddresses WHERE AddressID=" + SupplierID);
        Exec(oClientInfo, "DELETE FROM tdImpersonalAccounts WHERE AccountID IN (2900001,2900002)");
        Exec(oClientInfo, "DELETE FROM tdCollectionTypes WHERE CollectionTypeID='UEB29'");
        // Removes all payment base data of division 1. That includes a MailTemplateID row that the
        // mailing test inserts.
        Exec(oClientInfo, "DELETE FROM tdPaymentBaseData WHERE DivisionNr=1");
        Exec(oClientInfo, "INSERT INTO tdCollectionTypes(CollectionTypeID,PaymentAllowed) VALUES ('UEB29',-1)");
        Exec(oClientInfo, "INSERT INTO tdPaymentBaseData(BaseDataName,DivisionNr,BaseDataValue) VALUES ('PaymentProposalType',1,'1'),('CashDiscountDeduction',1,'1')");
        Exec(oClientInfo, "INSERT INTO tdImpersonalAccounts(AccountID,AccountNumber,AccountDesc) VALUES (2900001,'291200','Bank 29'),(2900002,'291360','Geldtransit 29')");
        // 2900001 is the bank's own account and 2900002 its cash-transfer account. The booking
        // modes choose between these two.
        Exec(oClientInfo, "INSERT INTO tdBankAccounts(BankAccountID,BankAccountName,IBAN,BIC,ImpersonalAccountID,CashTransferAccountID) VALUES (" + BankID + ",'Hausbank 29','DE89370400440532013000','COBADEFFXXX',2900001,2900002)");
        Exec(oClientInfo, "INSERT INTO tdAddresses(AddressID,Name1) VALUES (" + SupplierID + ",'Lieferant 29')");
        Exec(oClientInfo, "INSERT INTO tdSuppliers(SupplierID,SupplierNumber,AddressID) VALUES (" + SupplierID + ",'7290001'," + SupplierID + ")");
        // The supplier's bank data, with BankCollection set to -1.
        Exec(oClientInfo, "INSERT INTO tdBankDataS(BankDataID,SupplierID,BankIBAN,BankBIC,BankCollection) VALUES (" + SupplierID + "," + SupplierID + ",'DE02120300000000202051','BYLADEM1001',-1)");
        return oClientInfo;
    }

    static OpenItem goInvoice(string sNr, decimal cAmount, DateTime dtDue)
    {
        // lOpenItemID is not set here. gbAddNewOpenItem fills it in, and the tests read it
        // afterwards. Invoice and internal amounts are equal, and UEB29 is the collection type
        // that goSupplier allows payment for.
        return new OpenItem
        {
            sOpenItemNr = sNr, sDocumentNr = sNr, lAccountID = SupplierID, lAddressID = SupplierID, lDivisionNr = 1,
            dtInitialDate = new DateTime(2026, 3, 2), dtDocumentDate = new DateTime(2026, 3, 2), dtBookingDate = new DateTime(2026, 3, 2),
            dtDueDate = dtDue, sCurrUnit = "EUR", cInvoice = cAmount, cInvoiceInternal = cAmount, sCollectionType = "UEB29",
            sCreditCard = "", sCreditCardNumber = "", sCreditCardCheckNumber = "", sCreditCardPermission = "", sCreditCardHolder = "", sReferenceText = ""
        };
    }

    static int mlPropose(ClientInfo oClientInfo)
    {
        int lCount = 0;
        // The supplier range runs from 7290001 to 7290001, so only this supplier's due items are
        // proposed. The advice text carries a $1 placeholder.
        string sParams = "<Params><txtBankAccountID>" + BankID + "</txtBankAccountID><txtSupplierFromExt>7290001</txtSupplierFromExt>" +
            "<txtSupplierToExt>7290001</txtSupplierToExt><txtDueDate>2026-03-31</txtDueDate><txtBookingDate>2026-03-31</txtBookingDate>" +
            "<txtAdviceDesc>Rechnung $1</txtAdviceDesc></Params>";
        Assert.True(mbRunProcess(oClientInfo, "CreatePaymentProposal", sParams, ref lCount), oClientInfo.oErrors.sErrText());
        string sResult = ClientValues.gsGetClientValue(oClientInfo, "CreatedPaymentProposalsResult");
        // The result must start with the five characters "OK$;$" before the batch ID.
        Assert.StartsWith("OK$;$", sResult);
        // Substring(5) drops those five characters. For example, "OK$;$42" gives batch 42.
        return int.Parse(sResult.Substring(5));
    }

    [Fact]
    public void SupplierInvoicePaidThroughAProposalIsBookedInBothModes()
    {
        ClientInfo oClientInfo = goSupplier();
        string sError = "";
        OpenItem oFirst = goInvoice("ER-29001", 238m, new DateTime(2026, 3, 20));
        // Registers the 238 invoice as an open item and sets oFirst.lOpenItemID.
        Assert.True(OICredAccounting.gbAddNewOpenItem(oClientInfo, oFirst, ref sError), sError + oClientInfo.oErrors.sErrText());
        Assert.Equal(238m, DataMethods.gcGetDBValue(oClientInfo, "SumInvoicedInternal", "tdOpenItemsCredMain", "OpenItemID=" + oFirst.lOpenItemID));

        // Mode 1 books the payment on the house bank's cash-transfer account.
            int lBatchID = mlPropose(oClientInfo);
            // Mode 1 is the fifth argument.
            Assert.True(PaymentProposalProcess.gbProcessProposalBatch(oClientInfo, lBatchID, BankID, 2, 1, new DateTime(2026, 3, 31)), oClientInfo.oErrors.sErrText());
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "SumPayed,SumPayedInternal,Completed", "tdOpenItemsCredMain", "OpenItemID=" + oFirst.lOpenItemID);
            Assert.Equal(238m, rs["SumPayed"].cValue);
            Assert.Equal(238m, rs["SumPayedInternal"].cValue);
            // Fully paid, the item is marked Completed with -1.
            Assert.Equal(-1, rs["Completed"].lValue);
            // The payment sub row is booked on 2900002, the cash-transfer account set up in
            // goSupplier.
            Assert.Equal(2900002, DataMethods.glGetDBValue(oClientInfo, "AccountID", "tdOpenItemsCredSub", "Payed<>0 AND OpenItemID=" + oFirst.lOpenItemID));

            // Mode 2 books the next invoice on the bank's own account; a paid item is not proposed again.
            OpenItem oSecond = goInvoice("ER-29002", 119m, new DateTime(2026, 3, 25));
            Assert.True(OICredAccounting.gbAddNewOpenItem(oClientInfo, oSecond, ref sError), sError);
            lBatchID = mlPropose(oClientInfo);
            // The first invoice is completed, so the new batch holds only the second one.
            Assert.Equal(oSecond.lOpenItemID, DataMethods.glGetDBValue(oClientInfo, "OpenItemID", "tdPaymentBatchPos", "BatchID=" + lBatchID));
            Assert.True(PaymentProposalProcess.gbProcessProposalBatch(oClientInfo, lBatchID, BankID, 2, 2, new DateTime(2026, 3, 31)), oClientInfo.oErrors.sErrText());
            Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "Completed", "tdOpenItemsCredMain", "OpenItemID=" + oSecond.lOpenItemID));
            // Mode 2 books on 2900001, the bank's own account.
            Assert.Equal(2900001, DataMethods.glGetDBValue(oClientInfo, "AccountID", "tdOpenItemsCredSub", "Payed<>0 AND OpenItemID=" + oSecond.lOpenItemID));

            // The batch's SEPA cover sheet, the report of its reporting row.
            var oReport = goReport(oClientInfo, "SEPAPaymentReport");
            string sReportParams = "<Params><txtBatchID>" + lBatchID + "</txtBatchID></Params>";
            // Takes the value of the first row of the report body.
            string sSheet = oReport.grsGetRptBody(oClientInfo, sReportParams, 1)[0].sValue;
            Assert.Contains("SEPA-Begleitzettel", sSheet);
            Assert.Contains("DE89370400440532013000", sSheet);
        }

        [Fact]
        public void BatchIsNotBookedWithoutTheBanksAccount()
        {
            ClientInfo oClientInfo = goSupplier();
            string sError = "";
            OpenItem oItem = goInvoice("ER-29003", 50m, new DateTime(2026, 3, 20));
            Assert.True(OICredAccounting.gbAddNewOpenItem(oClientInfo, oItem, ref sError), sError);
            int lBatchID = mlPropose(oClientInfo);
            // Removes the cash-transfer account only after the proposal, so that the proposal
            // itself still succeeds.
            Exec(oClientInfo, "UPDATE tdBankAccounts SET CashTransferAccountID=0 WHERE BankAccountID=" + BankID);
            // Mode 1 needs that account, so the batch is refused.
            Assert.False(PaymentProposalProcess.gbProcessProposalBatch(oClientInfo, lBatchID, BankID, 2, 1, new DateTime(2026, 3, 31)));
            Assert.Contains("Geldtransit", oClientInfo.oErrors.sErrText());
            // Nothing is booked: the item shows no payment.
            Assert.Equal(0m, DataMethods.gcGetDBValue(oClientInfo, "SumPayed", "tdOpenItemsCredMain", "OpenItemID=" + oItem.lOpenItemID));
            // The batch keeps state 0.
            Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "BatchState", "tdPaymentBatches", "BatchID=" + lBatchID));
        }

        [Fact]
        public void LiquidityForecastTakesSupplierOpenItemsByDueMonth()
        {
            ClientInfo oClientInfo = goSupplier();
            // The first day of next month. The invoice falls due 9 days later, on the 10th.
            DateTime dtNextMonth = new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1).AddMonths(1);
            string sError = "";
            Assert.True(OICredAccounting.gbAddNewOpenItem(oClientInfo, goInvoice("ER-29004", 300m, dtNextMonth.AddDays(9)), ref sError), sError);
            Exec(oClientInfo, "DELETE FROM tdLiquiditySchemaPos WHERE SchemaID=2901");
            // One schema position (290101) for supplier open items.
            Exec(oClientInfo, "INSERT INTO tdLiquiditySchemaPos(PosID,SchemaID,PosIndex,PosTypeID,MethodID,PosDescription,PaymentCondition) VALUES (290101,2901,1,3,2,'Lieferanten-OP',1)");
            // The forecast runs to one month after next month's start.
            string sParams = "<Values><txtLiquiditySchema>2901</txtLiquiditySchema><cboInterval>2</cboInterval><txtDateTo>"
                + dtNextMonth.AddMonths(1).ToString("yyyy-MM-dd") + "</txtDateTo></Values>";
            int lCount = 0;
            Assert.True(mbRunProcess(oClientInfo, "AccountingLiquidity", sParams, ref lCount), oClientInfo.oErrors.sErrText());
            int lCalcID = ClientValues.glGetClientValue(oClientInfo, "AccountingLiquidity_CalcID", 0);
            // The due month is next month, so the 300 shows in column 2. Math.Abs makes the check
            // independent of the sign the forecast gives it.
            Assert.Equal(300m, Math.Abs(DataMethods.gcGetDBValue(oClientInfo, "Value", "tdLiquidityCalcValues", "CalcID=" + lCalcID + " AND PosID=290101 AND ColumnIndex=2")));
            // Nothing shows in column 1.
            Assert.Equal(0m, DataMethods.gcGetDBValue(oClientInfo, "Value", "tdLiquidityCalcValues", "CalcID=" + lCalcID + " AND PosID=290101 AND ColumnIndex=1"));
        }
        [Fact]
        public void CleanUpProcessSettlesTheMarkedDifference()
        {
            ClientInfo oClientInfo = goSupplier();
            string sError = "";
            OpenItem oItem = goInvoice("ER-29005", 100m, new DateTime(2026, 3, 20));
            Assert.True(OICredAccounting.gbAddNewOpenItem(oClientInfo, oItem, ref sError), sError);
            // A payment of 97 leaves 3 open on the 100 invoice.
            Assert.True(OICredAccounting.gbAddPayment(oClientInfo, oItem.lOpenItemID, new DateTime(2026, 3, 22), "EUR", 97m, 0m, false));
            Exec(oClientInfo, "DELETE FROM tsTempGeneral WHERE TempType='OpenItemCleanCred'");
            // Marks the item for clean-up, with the 3 difference in Value1.
            Exec(oClientInfo, "INSERT INTO tsTempGeneral (UserInitials, TempType, MainID, Value1) VALUES ('" + oClientInfo.oClientProperties.sCurrentUser + "', 'OpenItemCleanCred', " + oItem.lOpenItemID + ", 3)");
            int lCount = 0;
            // "Cred" selects the supplier side.
            Assert.True(mbRunProcess(oClientInfo, "CleanOpenItemsProcess", "Cred", ref lCount), oClientInfo.oErrors.sErrText());
            // 97 paid plus the 3 settled gives 100.
            Assert.Equal(100m, DataMethods.gcGetDBValue(oClientInfo, "SumPayed", "tdOpenItemsCredMain", "OpenItemID=" + oItem.lOpenItemID));
            Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "Completed", "tdOpenItemsCredMain", "OpenItemID=" + oItem.lOpenItemID));
            // The process deletes its marks.
            Assert.False(DataMethods.gbDBExists(oClientInfo, "MainID", "tsTempGeneral", "TempType='OpenItemCleanCred'"));
        }

        [Fact]
        public void CleanUpProcessSettlesEachMarkedItemByItsOwnDifference()
        {
            // The first item is settled in part and stays open; the second still takes its own difference.
            ClientInfo oClientInfo = goSupplier();
            string sError = "";
            // Two unpaid invoices of 100 and 50. The first is marked below with 1, the second with
            // 4.
            OpenItem oFirst = goInvoice("ER-29007", 100m, new DateTime(2026, 3, 20)), oSecond = goInvoice("ER-29008", 50m, new DateTime(2026, 3, 20));
            Assert.True(OICredAccounting.gbAddNewOpenItem(oClientInfo, oFirst, ref sError), sError);
            Assert.True(OICredAccounting.gbAddNewOpenItem(oClientInfo, oSecond, ref sError), sError);
            Exec(oClientInfo, "DELETE FROM tsTempGeneral WHERE TempType='OpenItemCleanCred'");
            Exec(oClientInfo, "INSERT INTO tsTempGeneral (UserInitials, TempType, MainID, Value1) VALUES ('" + oClientInfo.oClientProperties.sCurrentUser + "', 'OpenItemCleanCred', " + oFirst.lOpenItemID + ", 1), ('"
                + oClientInfo.oClientProperties.sCurrentUser + "', 'OpenItemCleanCred', " + oSecond.lOpenItemID + ", 4)");
            int lCount = 0;
            Assert.True(mbRunProcess(oClientInfo, "CleanOpenItemsProcess", "Cred", ref lCount), oClientInfo.oErrors.sErrText());
            // The first item gets only its own 1, not the 4 marked for the other.
            Assert.Equal(1m, DataMethods.gcGetDBValue(oClientInfo, "SumPayed", "tdOpenItemsCredMain", "OpenItemID=" + oFirst.lOpenItemID));
            // The second item gets its own 4.
            Assert.Equal(4m, DataMethods.gcGetDBValue(oClientInfo, "SumPayed", "tdOpenItemsCredMain", "OpenItemID=" + oSecond.lOpenItemID));
        }

        [Fact]
        public void PaymentTaxesProcessTaxesACustomerPaymentOnce()
        {
            ClientInfo oClientInfo = goSession();
            int lDivision = oClientInfo.oClientProperties.lDivisionNr;
            Exec(oClientInfo, "DELETE FROM tdOpenItemsDebtPaymentTax WHERE OpenItemSubID=2900051");
            Exec(oClientInfo, "DELETE FROM tdOpenItemsDebtSub WHERE OpenItemID=2900051");
            Exec(oClientInfo, "DELETE FROM tdOpenItemsDebtMain WHERE OpenItemID=2900051");
            // A customer invoice of 119 in the session's division.
            Exec(oClientInfo, "INSERT INTO tdOpenItemsDebtMain (OpenItemID, OpenItemNr, CustomerID, DivisionNr, CurrUnit, TaxKey, SumInvoiced, SumInvoicedInternal) VALUES (2900051, 'RE-29051', 2900051, " + lDivision + ", 'EUR', 1, 119, 119)");
            // Fully paid by a single payment that falls inside the period passed below.
            Exec(oClientInfo, "INSERT INTO tdOpenItemsDebtSub (OpenItemSubID, OpenItemID, BookingDate, Payed, PayedInternal) VALUES (2900051, 2900051, '2029-04-10', 119, 119)");
            int lCount = 0;
            // The parameters are the start and end of the period, separated by a semicolon.
            Assert.True(mbRunProcess(oClientInfo, "PaymentTaxesProcess", "2029-04-01;2029-04-30", ref lCount), oClientInfo.oErrors.sErrText());
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "PaymentAmount,TaxAmount", "tdOpenItemsDebtPaymentTax", "OpenItemSubID=2900051");
            Assert.Equal(119m, rs["PaymentAmount"].cValue);
            // 19 is the tax share of the gross 119 at 19 percent: 119 − 119 / 1.19 = 19.
            Assert.Equal(19m, rs["TaxAmount"].cValue);
            // A second run over the same period adds no second row for the payment.
            Assert.True(mbRunProcess(oClientInfo, "PaymentTaxesProcess", "2029-04-01;2029-04-30", ref lCount));
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdOpenItemsDebtPaymentTax", "OpenItemSubID=2900051"));
        }
        [Fact]
        public void PaymentAdviceIsMailedToTheSupplierOfAPaidPosition()
        {
            ClientInfo oClientInfo = goSupplier();
            string sError = "";
            Assert.True(OICredAccounting.gbAddNewOpenItem(oClientInfo, goInvoice("ER-29006", 80m, new DateTime(2026, 3, 20)), ref sError), sError);
            // The mail takes the address and the language D from the supplier's address row.
            Exec(oClientInfo, "UPDATE tdAddresses SET EMail='lieferant29@example.org', Language='D' WHERE AddressID=" + SupplierID);
            // Mail contents and infos are deleted before the folder, and template texts before
            // their template.
            Exec(oClientInfo, "DELETE FROM tdMailContents WHERE MailID IN (SELECT MailID FROM tdMailInfos WHERE FolderID=2900131)");
            Exec(oClientInfo, "DELETE FROM tdMailInfos WHERE FolderID=2900131");
            Exec(oClientInfo, "DELETE FROM tdMailFolderProperties WHERE MailFolderID=2900131");
            Exec(oClientInfo, "DELETE FROM tdMailFolders WHERE MailFolderID=2900131");
            Exec(oClientInfo, "DELETE FROM tdMailTemplateTexts WHERE MailTemplateID=2900131");
            Exec(oClientInfo, "DELETE FROM tdMailTemplates WHERE MailTemplateID=2900131");
            Exec(oClientInfo, "INSERT INTO tdMailTemplates (MailTemplateID, MailTemplateFrom) VALUES (2900131, 'zahlung29@example.org')");
            // The same text is given for D and DE. Template text and subject must match the checks
            // below.
            Exec(oClientInfo, "INSERT INTO tdMailTemplateTexts (MailTemplateID, TemplateLanguage, MailTemplateSubject, TemplateText) VALUES " +
                "(2900131, 'D', 'Zahlungsavis', 'Wir zahlen: $PaymentPositions$'), (2900131, 'DE', 'Zahlungsavis', 'Wir zahlen: $PaymentPositions$')");
            // Points the payment base data of division 1 at the test template.
            Exec(oClientInfo, "INSERT INTO tdPaymentBaseData(BaseDataName,DivisionNr,BaseDataValue) VALUES ('MailTemplateID',1,'2900131')");
            Exec(oClientInfo, "INSERT INTO tdMailFolders(MailFolderID,MailFolderName,MailFolderType,Owner) VALUES (2900131,'Zahlungen 29','mfOutgoing','ADM')");
            var oListener = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
            oListener.Start();
            dorrador.Sys.Email.FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 2900131, "EMail", "zahlung29@example.org");
            dorrador.Sys.Email.FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 2900131, "SMTPServer", "127.0.0.1");
            dorrador.Sys.Email.FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 2900131, "SMTPPort", ((System.Net.IPEndPoint)oListener.LocalEndpoint).Port.ToString());
            // Receives one message in the background while the batch is booked and mailed.
            var tData = System.Threading.Tasks.Task.Run(() => msReceiveOne(oListener));
            try
            {
            // A batch holding the 80 invoice, booked in mode 0 before it is mailed.
            int lBatchID = mlPropose(oClientInfo);
            Assert.True(PaymentProposalProcess.gbProcessProposalBatch(oClientInfo, lBatchID, BankID, 2, 0, new DateTime(2026, 3, 31)), oClientInfo.oErrors.sErrText());
            int lCount = 0;
            Assert.True(mbRunProcess(oClientInfo, "PaymentProposalMailing", lBatchID.ToString(), ref lCount), oClientInfo.oErrors.sErrText());
            // Waits up to 20000 ms for the message to arrive.
            Assert.True(tData.Wait(20000));
            oListener.Stop();
            Assert.Contains("lieferant29@example.org", tData.Result);
            Assert.Contains("Subject: Zahlungsavis", tData.Result);
            // The body (base64) lists the paid position in place of $PaymentPositions$.
            string sBody = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(string.Concat(
                tData.Result.Split('\n').Select(l => l.Trim()).SkipWhile(l => !l.StartsWith("Content-Transfer-Encoding")).Skip(1).Where(l => l.Length > 0))));
            Assert.Contains("Wir zahlen:", sBody);
            Assert.Contains("ER-29006", sBody);
        }
        finally
        {
            // The test's outgoing folder, with its listener gone, is not left for other senders, also when the test fails.
            oListener.Stop();
            // Removes the test folder in the finally block, so no later sender uses a folder whose
            // listener has stopped.
            gRemoveMailFolders(oClientInfo, "MailFolderID=2900131");
        }
    }
}
