/*
 * Runs the payment-proposal server process against a supplier, its open items and a house bank
 * that the test seeds, then runs the resulting batch into a SEPA XML file. mbRunProcess drives the
 * process in three steps: start, process items until the process reports its end, and close. The
 * process leaves its batch ID in the client value CreatedPaymentProposalsResult, and the batch run
 * stores its output in the batch row. Both facts use supplier, bank and item keys 5601, so
 * mSetOpenItems must run first to give each fact the same starting rows.
 */
using static TestSession;
using System;
using System.Data;
using System.Text;
using dorrador.BusinessTasks.Accounting.PaymentProposal;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using dorrador.Sys.Main;
using Xunit;

// Accounting on the database that db/setup.sh prepares: 056 payment
// proposals made by their server process and run into 057's SEPA file.
[Collection("Accounting")]
public class PaymentProposalRunTests
{
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";

    /// <summary>
    /// Runs raw SQL through the shared session, so the seeding below reads as a plain list of
    /// statements.
    /// </summary>
    static void Exec(ClientInfo oClientInfo, string sSql)
    {
        DataMethods2.glDBExecute(oClientInfo, sSql);
    }

    static bool mbRunProcess(ClientInfo oClientInfo, string sProcess, string sParams, ref int lCount)
    {
        // The lock row for this process name is removed first, so a run that a failed test left
        // locked cannot block the next start.
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='" + sProcess + "'");
        // The process must be started before items are processed, and it reports the number it
        // will work on through lCount.
        if (!ServerProcess.gbStartServerProcess(oClientInfo, sProcess, sParams, ref lCount)) return false;
        bool bEnd = false;
        int lItem = 0;
        // Items are processed until the process sets bEnd. The first failing call returns false at
        // once, without closing the process.
        while (!bEnd)
            if (!ServerProcess.gbProcessItems(oClientInfo, sProcess, ref bEnd, ref lItem)) return false;
        return ServerProcess.gbCloseServerProcess(oClientInfo, sProcess, false);
    }

    // ---- 056 PaymentProposal ------------------------------------------------------------------

    /// <summary>Supplier 5601 with a SEPA bank, two open items (one due, one later), house bank 5601.</summary>
    static void mSetOpenItems(ClientInfo oClientInfo)
    {
        // Rows are deleted children before parents (batch positions before batches, open items
        // before their supplier), so each run starts from the same rows.
        Exec(oClientInfo, "DELETE FROM tdPaymentBatchPos WHERE BatchID IN (SELECT BatchID FROM tdPaymentBatches WHERE BankAccountID=5601)");
        Exec(oClientInfo, "DELETE FROM tdPaymentBatches WHERE BankAccountID=5601");
        Exec(oClientInfo, "DELETE FROM tdBankAccounts WHERE BankAccountID=5601");
        Exec(oClientInfo, "DELETE FROM tdOpenItemsCredMain WHERE SupplierID=5601");
        Exec(oClientInfo, "DELETE FROM tdSuppliers WHERE SupplierID=5601");
        Exec(oClientInfo, "DELETE FROM tdAddresses WHERE AddressID=5601");
        Exec(oClientInfo, "DELETE FROM tdBankDataS WHERE BankDataID=5601");
        Exec(oClientInfo, "DELETE FROM tdCollectionTypes WHERE CollectionTypeID='UEB56'");
        Exec(oClientInfo, "DELETE FROM tdPaymentBaseData WHERE DivisionNr=1");
        Exec(oClientInfo, "INSERT INTO tdCollectionTypes(CollectionTypeID,PaymentAllowed) VALUES ('UEB56',-1)");
        Exec(oClientInfo, "INSERT INTO tdPaymentBaseData(BaseDataName,DivisionNr,BaseDataValue) VALUES ('PaymentProposalType',1,'1'),('CashDiscountDeduction',1,'1')");
        Exec(oClientInfo, "INSERT INTO tdBankAccounts(BankAccountID,BankAccountName,IBAN,BIC) VALUES (5601,'Hausbank 56','DE89370400440532013000','COBADEFFXXX')");
        Exec(oClientInfo, "INSERT INTO tdAddresses(AddressID,Name1) VALUES (5601,'Lieferant 56')");
        Exec(oClientInfo, "INSERT INTO tdSuppliers(SupplierID,SupplierNumber,AddressID) VALUES (5601,'75601',5601)");
        Exec(oClientInfo, "INSERT INTO tdBankDataS(BankDataID,SupplierID,BankIBAN,BankBIC,BankCollection) VALUES (5601,5601,'DE02120300000000202051','BYLADEM1001',-1)");
        // Item ER-561 has 500 invoiced and 100 paid, so 400 is open, and its cash discount
        // deadline falls after the proposal's due date. ER-562 falls due after that date and has
        // no discount, so the proposal leaves it out.
        Exec(oClientInfo, "INSERT INTO tdOpenItemsCredMain(OpenItemID,SupplierID,OpenItemNr,CurrUnit,CollectionType,DueDate,DueDateCashDiscount1,CashDiscountPercentage1,SumInvoiced,SumPayed) VALUES " +
            "(5601,5601,'ER-561','EUR','UEB56','2026-03-01','2026-03-10',2,500,100),(5602,5601,'ER-562','EUR','UEB56','2026-06-01',NULL,0,80,0)");
    }

    /// <summary>
    /// The supplier range from and to is the same number, which limits the proposal to supplier
    /// 75601. The test expects $1 in the advice text to come out as the open item number.
    /// </summary>
    const string ProposalParams = "<Params><txtBankAccountID>5601</txtBankAccountID><txtSupplierFromExt>75601</txtSupplierFromExt>" +
        "<txtSupplierToExt>75601</txtSupplierToExt><txtDueDate>2026-03-05</txtDueDate><txtBookingDate>2026-03-05</txtBookingDate>" +
        "<txtAdviceDesc>Rechnung $1</txtAdviceDesc></Params>";

    [Fact]
    public void PaymentProposalIsMadeByItsProcessAndItsBatchRunWritesTheSEPAFile()
    {
        var oClientInfo = goSession();
        mSetOpenItems(oClientInfo);
        int lCount = 0;
        Assert.True(mbRunProcess(oClientInfo, "CreatePaymentProposal", ProposalParams, ref lCount), oClientInfo.oErrors.sErrText());
        Assert.Equal(1, lCount);
        string sResult = ClientValues.gsGetClientValue(oClientInfo, "CreatedPaymentProposalsResult");
        Assert.StartsWith("OK$;$", sResult);
        // Substring(5) skips the five characters of "OK$;$" and leaves the batch ID.
        int lBatchID = int.Parse(sResult.Substring(5));
        // 400 open, 2 % cash discount still granted on 5 March.
        Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPaymentBatchPos", "BatchID=" + lBatchID);
        Assert.Equal(5601, rs["OpenItemID"].lValue);
        // 2 % of the 400 open is 8, so 400 - 8 = 392 is paid.
        Assert.Equal(392m, rs["PaymentAmount"].cValue);
        Assert.Equal(8m, rs["CashDiscountAmount"].cValue);
        Assert.Equal(5601, rs["SupplierBankID"].lValue);
        Assert.Equal("Rechnung ER-561", rs["PaymentDesc"].sValue);

        Assert.True(PaymentProposalProcess.gbProcessProposalBatch(oClientInfo, lBatchID, 5601, 2, 0, new DateTime(2026, 3, 5)), oClientInfo.oErrors.sErrText());
        // After the run, the batch state is -1 and each position's ProcessFlag is 2.
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "BatchState", "tdPaymentBatches", "BatchID=" + lBatchID));
        Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "ProcessFlag", "tdPaymentBatchPos", "BatchID=" + lBatchID));
        byte[] abContent = (byte[])DataMethods.gvntGetDBValue(oClientInfo, "OutputContent", "tdPaymentBatches", "BatchID=" + lBatchID);
        // The stored output is UTF-8 bytes of the SEPA XML. The amount is written with two
        // decimals in EUR, and the supplier's IBAN appears as the creditor account.
        string sXml = Encoding.UTF8.GetString(abContent);
        Assert.Contains("<InstdAmt Ccy=\"EUR\">392.00</InstdAmt>", sXml);
        Assert.Contains("DE02120300000000202051", sXml);
    }
    [Fact]
    public void ProposalWithoutDueItemsLeavesNoBatchAndAnExecutedBatchIsNotRunTwice()
    {
        var oClientInfo = goSession();
        mSetOpenItems(oClientInfo);
        int lCount = 0;
        // The due date is moved before both items fall due, so nothing is proposed. The process
        // itself still succeeds and reports ERROR in the client value.
        Assert.True(mbRunProcess(oClientInfo, "CreatePaymentProposal", ProposalParams.Replace("2026-03-05</txtDueDate>", "2026-02-01</txtDueDate>"), ref lCount));
        Assert.StartsWith("ERROR$;$", ClientValues.gsGetClientValue(oClientInfo, "CreatedPaymentProposalsResult"));
        Assert.False(DataMethods.gbDBExists(oClientInfo, "BatchID", "tdPaymentBatches", "BankAccountID=5601"));

        // This second run succeeds only because mbRunProcess cleared the lock the first run left.
        Assert.True(mbRunProcess(oClientInfo, "CreatePaymentProposal", ProposalParams, ref lCount));
        int lBatchID = int.Parse(ClientValues.gsGetClientValue(oClientInfo, "CreatedPaymentProposalsResult").Substring(5));
        Assert.True(PaymentProposalProcess.gbProcessProposalBatch(oClientInfo, lBatchID, 5601, 2, 0, new DateTime(2026, 3, 5)), oClientInfo.oErrors.sErrText());
        // Errors are cleared so that the text checked below comes only from the repeated run.
        oClientInfo.oErrors.bClear();
        Assert.False(PaymentProposalProcess.gbProcessProposalBatch(oClientInfo, lBatchID, 5601, 2, 0, new DateTime(2026, 3, 5)));
        Assert.Contains("Der Stapel wurde bereits ausgeführt.", oClientInfo.oErrors.sErrText());
    }
}
