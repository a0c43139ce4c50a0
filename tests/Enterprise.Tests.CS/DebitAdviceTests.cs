/*
 * Runs the accounting proposal processes end to end against the database. Each test first deletes
 * and then reinserts rows under its own fixed IDs. It runs a proposal server process through its
 * start call, its item loop and its close call, reads the new batch ID back from a client value,
 * and then processes that batch into a stored XML file, which it checks. The debit-advice test
 * also points a mail folder at a local TCP listener, so the text of the SMTP exchange from the
 * mailing process can be searched. The last test checks that a run which finds no credit leaves an
 * earlier batch's position in place.
 */
using static TestSession;
using System;
using System.Text;
using dorrador.BusinessTasks.Accounting.PaymentProposal;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// 056's debit advice proposal made by its server process (CreateDebitAdviceProposal)
// from a customer's due open item with a mandate, and its batch run, which raises 057's
// SEPAAdvice through its row: the SEPA direct-debit file of the batch, refused without the
// division's creditor identifier, the advice mailed to the customer; a customer's credit paid out by CreatePaymentDebtProposal and
// 057's SEPADebtPayment (its row) as a SEPA credit transfer.
[Collection("Accounting")]
public class DebitAdviceTests
{
    /// <summary>
    /// Runs one SQL statement through the session. The setup arrays below pass through it in array
    /// order, so each DELETE runs before the INSERT that reuses the same key.
    /// </summary>
    static void Exec(ClientInfo oClientInfo, string sSql) => DataMethods2.glDBExecute(oClientInfo, sSql);

    /// <summary>
    /// Sets up a customer whose bank row carries a mandate dated two months back, and an open item
    /// of 119 EUR due today under a collection type that allows debit advice. It then checks the
    /// proposal, the refused and the accepted file run, the mail, and the file's contents.
    /// </summary>
    [Fact]
    public void DebitAdviceProposalBecomesASEPADirectDebitFile()
    {
        ClientInfo oClientInfo = goSession();
        int lDivision = oClientInfo.oClientProperties.lDivisionNr;
        // Dates are formatted as yyyy-MM-dd so they can be pasted straight into the SQL literals
        // and into the parameter XML.
        string sToday = DateTime.Today.ToString("yyyy-MM-dd"), sMandate = DateTime.Today.AddMonths(-2).ToString("yyyy-MM-dd");
        // The deletes come first, so rows left behind by an earlier aborted run cannot collide
        // with the inserts that follow under the same IDs.
        foreach (string sSql in new[] {
            "DELETE FROM tdDebitAdviceBatchPos WHERE OpenItemID=2900111", "DELETE FROM tdDebitAdviceBatches WHERE BankAccountID=2900111",
            "DELETE FROM tdOpenItemsDebtMain WHERE OpenItemID=2900111", "DELETE FROM tdCustomers WHERE CustomerID=2900111",
            "DELETE FROM tdAddresses WHERE AddressID=2900111", "DELETE FROM tdBankData WHERE BankDataID=2900111",
            "DELETE FROM tdBankAccounts WHERE BankAccountID=2900111", "DELETE FROM tdCollectionTypes WHERE CollectionTypeID='LS29'",
            "INSERT INTO tdCollectionTypes (CollectionTypeID, DebitAdviceAllowed) VALUES ('LS29', -1)",
            "INSERT INTO tdBankAccounts (BankAccountID, BankAccountName, IBAN, BIC) VALUES (2900111, 'Hausbank 29', 'DE89370400440532013000', 'COBADEFFXXX')",
            "INSERT INTO tdAddresses (AddressID, Name1) VALUES (2900111, 'Kunde 29')",
            "INSERT INTO tdCustomers (CustomerID, CustomerNumber, AddressID) VALUES (2900111, 'K-2900111', 2900111)",
            "INSERT INTO tdBankData (BankDataID, CustomerID, BankIBAN, BankBIC, SEPAMandat, SEPADate, BankCollection, DefaultBank, SEPASequenceType, BankAccountOwner) " +
            "VALUES (2900111, 2900111, 'DE02120300000000202051', 'BYLADEM1001', 'M-29', '" + sMandate + "', -1, -1, 2, 'Kunde 29')",
            "INSERT INTO tdOpenItemsDebtMain (OpenItemID, OpenItemNr, CustomerID, AddressID, DivisionNr, CurrUnit, CollectionType, DueDate, SumInvoiced, SumInvoicedInternal) " +
            "VALUES (2900111, 'RE-29111', 2900111, 2900111, " + lDivision + ", 'EUR', 'LS29', '" + sToday + "', 119, 119)" })
            Exec(oClientInfo, sSql);

        // Both ends of the customer range are the one customer number. The description template
        // carries $1, and sequence type 2 matches the SEPASequenceType inserted on the bank row.
        string sParams = "<Params><txtCustomerFromExt>K-2900111</txtCustomerFromExt><txtCustomerToExt>K-2900111</txtCustomerToExt>" +
            "<txtDueDate>" + sToday + "</txtDueDate><txtBookingDate>" + sToday + "</txtBookingDate><txtDebitAdviceDesc>Rechnung $1</txtDebitAdviceDesc><cboSEPASequenceType>2</cboSEPASequenceType></Params>";
        int lCount = 0;
        // Deletes any ServerProcess lock row for this process before starting it, in case an
        // earlier run left one behind.
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='CreateDebitAdviceProposal'");
        // The server process runs in three steps: start, repeated item processing until bEnd comes
        // back true, and close. Each step is asserted with the session's error text as the
        // message, so a failure shows its reason.
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "CreateDebitAdviceProposal", sParams, ref lCount), oClientInfo.oErrors.sErrText());
        bool bEnd = false;
        int lItem = 0;
        while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, "CreateDebitAdviceProposal", ref bEnd, ref lItem), oClientInfo.oErrors.sErrText());
        Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "CreateDebitAdviceProposal", false));
        // The process reports its outcome through a client value. On success this is OK$;$
        // followed by the batch ID; for example, "OK$;$4711" gives 4711 through Substring(5), 5
        // being the length of the prefix.
        string sResult = ClientValues.gsGetClientValue(oClientInfo, "CreatedDebitAdviceProposalsResult");
        Assert.StartsWith("OK$;$", sResult);
        int lBatchID = int.Parse(sResult.Substring(5));
        // The position proposed for the open item carries the full 119 invoiced.
        Assert.Equal(119m, DataMethods.gcGetDBValue(oClientInfo, "DebitAdviceAmount", "tdDebitAdviceBatchPos", "OpenItemID=2900111 AND BatchID=" + lBatchID));

        // Without the creditor identifier of the division the file is refused and the batch stays open.
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "SEPA.CI", "", lDivision);
        // With the creditor identifier emptied, processing fails and the session's error text
        // names CI-Nummer.
        Assert.False(DebitAdviceProposalProcess.gbProcessProposalBatch(oClientInfo, lBatchID, 2900111, 2, 0, DateTime.Today));
        Assert.Contains("CI-Nummer", oClientInfo.oErrors.sErrText());
        // Clears the errors collected by the refused call, so the refusal does not remain in the
        // session's error list during the calls that follow.
        oClientInfo.oErrors.bClear();
        // With a creditor identifier set for the division, the same batch now processes and its
        // file is stored in the batch row's OutputContent.
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "SEPA.CI", "DE98ZZZ09999999999", lDivision);
        Assert.True(DebitAdviceProposalProcess.gbProcessProposalBatch(oClientInfo, lBatchID, 2900111, 2, 0, DateTime.Today), oClientInfo.oErrors.sErrText());
        // The file is stored as bytes and is decoded as UTF-8 before the text checks. Those checks
        // run at the end of the test, after the mailing and the cleanup.
        string sXml = Encoding.UTF8.GetString((byte[])DataMethods.gvntGetDBValue(oClientInfo, "OutputContent", "tdDebitAdviceBatches", "BatchID=" + lBatchID));
        // The debit advice is mailed to the customer by the batch's mailing process.
        foreach (string sSql in new[] {
            "UPDATE tdAddresses SET EMail='kunde29@example.org', Language='D' WHERE AddressID=2900111",
            "DELETE FROM tdMailFolderProperties WHERE MailFolderID=2900141", "DELETE FROM tdMailFolders WHERE MailFolderID=2900141",
            "DELETE FROM tdMailTemplateTexts WHERE MailTemplateID=2900141", "DELETE FROM tdMailTemplates WHERE MailTemplateID=2900141",
            "DELETE FROM tdDebitAdviceBaseData WHERE BaseDataName='MailTemplateID' AND DivisionNr=" + lDivision,
            "INSERT INTO tdDebitAdviceBaseData (BaseDataName, DivisionNr, BaseDataValue) VALUES ('MailTemplateID', " + lDivision + ", '2900141')",
            "INSERT INTO tdMailTemplates (MailTemplateID, MailTemplateFrom) VALUES (2900141, 'lastschrift29@example.org')",
            "INSERT INTO tdMailTemplateTexts (MailTemplateID, TemplateLanguage, MailTemplateSubject, TemplateText) VALUES (2900141, 'D', 'Lastschriftavis', 'Wir buchen ab.')",
            "INSERT INTO tdMailFolders (MailFolderID, MailFolderName, MailFolderType, Owner) VALUES (2900141, 'Lastschriften 29', 'mfOutgoing', 'ADM')" })
            Exec(oClientInfo, sSql);
        // Port 0 lets the system choose a free loopback port. That port is then written into the
        // folder's SMTPPort property, so the mailing process sends to this listener.
        var oListener = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
        oListener.Start();
        dorrador.Sys.Email.FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 2900141, "EMail", "lastschrift29@example.org");
        dorrador.Sys.Email.FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 2900141, "SMTPServer", "127.0.0.1");
        dorrador.Sys.Email.FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, 2900141, "SMTPPort", ((System.Net.IPEndPoint)oListener.LocalEndpoint).Port.ToString());
        // The receive runs on a separate task, so the SMTP exchange can be served while the
        // mailing process runs on this thread.
        var tData = System.Threading.Tasks.Task.Run(() => msReceiveOne(oListener));
        try
        {
            // Deletes any leftover lock row for the mailing process before it starts.
            DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='DebitAdviceProposalMailing'");
            // The mailing process receives the batch ID as its parameter string. lCount and lItem
            // are reused from the proposal run.
            Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "DebitAdviceProposalMailing", lBatchID.ToString(), ref lCount), oClientInfo.oErrors.sErrText());
            for (bEnd = false; !bEnd;) Assert.True(ServerProcess.gbProcessItems(oClientInfo, "DebitAdviceProposalMailing", ref bEnd, ref lItem), oClientInfo.oErrors.sErrText());
            Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "DebitAdviceProposalMailing", false));
            // Waits at most 20 seconds for the captured text. The recipient comes from the
            // customer's address, and the subject comes from the template text for language D,
            // which matches the address.
            Assert.True(tData.Wait(20000));
            oListener.Stop();
            Assert.Contains("RCPT TO:<kunde29@example.org>", tData.Result);
            Assert.Contains("Subject: Lastschriftavis", tData.Result);
        }
        finally
        {
            // The test's outgoing folder, with its listener gone, is not left for other senders, also when the test fails.
            oListener.Stop();
            gRemoveMailFolders(oClientInfo, "MailFolderID=2900141");
        }

        // The customer's item, due this month, is not left for the liquidity forecast of other tests.
        Exec(oClientInfo, "DELETE FROM tdOpenItemsDebtMain WHERE OpenItemID=2900111");
        // The stored XML must carry the mandate ID, the 119 formatted with two decimals in EUR,
        // and the IBAN from the customer's bank row.
        Assert.Contains("<MndtId>M-29</MndtId>", sXml);
        Assert.Contains("<InstdAmt Ccy=\"EUR\">119.00</InstdAmt>", sXml);
        Assert.Contains("DE02120300000000202051", sXml);
    }
    /// <summary>
    /// A customer credit of -50, under a collection type that allows payment, is proposed at -50
    /// and appears as 50.00 in the transfer file.
    /// </summary>
    [Fact]
    public void CustomerCreditIsPaidOutAsASEPACreditTransfer()
    {
        ClientInfo oClientInfo = goSession();
        int lDivision = oClientInfo.oClientProperties.lDivisionNr;
        string sToday = DateTime.Today.ToString("yyyy-MM-dd");
        foreach (string sSql in new[] {
            "DELETE FROM tdPaymentDebtBatchPos WHERE OpenItemID=2900121", "DELETE FROM tdPaymentDebtBatches WHERE BankAccountID=2900121",
            "DELETE FROM tdOpenItemsDebtMain WHERE OpenItemID=2900121", "DELETE FROM tdCustomers WHERE CustomerID=2900121",
            "DELETE FROM tdAddresses WHERE AddressID=2900121", "DELETE FROM tdBankData WHERE BankDataID=2900121",
            "DELETE FROM tdBankAccounts WHERE BankAccountID=2900121", "DELETE FROM tdCollectionTypes WHERE CollectionTypeID='GS29'",
            "INSERT INTO tdCollectionTypes (CollectionTypeID, PaymentAllowed) VALUES ('GS29', -1)",
            "INSERT INTO tdBankAccounts (BankAccountID, BankAccountName, IBAN, BIC) VALUES (2900121, 'Hausbank 29', 'DE89370400440532013000', 'COBADEFFXXX')",
            "INSERT INTO tdAddresses (AddressID, Name1) VALUES (2900121, 'Kunde 29 Gutschrift')",
            "INSERT INTO tdCustomers (CustomerID, CustomerNumber, AddressID) VALUES (2900121, 'K-2900121', 2900121)",
            "INSERT INTO tdBankData (BankDataID, CustomerID, BankIBAN, BankBIC, BankCollection, DefaultBank, BankAccountOwner) " +
            "VALUES (2900121, 2900121, 'DE02120300000000202051', 'BYLADEM1001', -1, -1, 'Kunde 29 Gutschrift')",
            "INSERT INTO tdOpenItemsDebtMain (OpenItemID, OpenItemNr, CustomerID, AddressID, DivisionNr, CurrUnit, CollectionType, DueDate, SumInvoiced, SumInvoicedInternal) " +
            "VALUES (2900121, 'GS-29121', 2900121, 2900121, " + lDivision + ", 'EUR', 'GS29', '" + sToday + "', -50, -50)" })
            Exec(oClientInfo, sSql);

        // Unlike the debit-advice run, the bank account is passed as a parameter here and no
        // sequence type is given.
        string sParams = "<Params><txtBankAccountID>2900121</txtBankAccountID><txtCustomerFromExt>K-2900121</txtCustomerFromExt><txtCustomerToExt>K-2900121</txtCustomerToExt>" +
            "<txtDueDate>" + sToday + "</txtDueDate><txtBookingDate>" + sToday + "</txtBookingDate><txtPaymentDebtDesc>Gutschrift $1</txtPaymentDebtDesc></Params>";
        int lCount = 0;
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='CreatePaymentDebtProposal'");
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "CreatePaymentDebtProposal", sParams, ref lCount), oClientInfo.oErrors.sErrText());
        bool bEnd = false;
        int lItem = 0;
        while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, "CreatePaymentDebtProposal", ref bEnd, ref lItem), oClientInfo.oErrors.sErrText());
        Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "CreatePaymentDebtProposal", false));
        string sResult = ClientValues.gsGetClientValue(oClientInfo, "CreatedPaymentDebtProposalsResult");
        Assert.StartsWith("OK$;$", sResult);
        // Reads the batch ID after the same five-character OK$;$ prefix as in the debit-advice
        // test.
        int lBatchID = int.Parse(sResult.Substring(5));
        // The position keeps the item's negative amount.
        Assert.Equal(-50m, DataMethods.gcGetDBValue(oClientInfo, "PaymentAmount", "tdPaymentDebtBatchPos", "OpenItemID=2900121 AND BatchID=" + lBatchID));

        Assert.True(PaymentDebtProposalProcess.gbProcessProposalBatch(oClientInfo, lBatchID, 2900121, 2, 0, DateTime.Today), oClientInfo.oErrors.sErrText());
        string sXml = Encoding.UTF8.GetString((byte[])DataMethods.gvntGetDBValue(oClientInfo, "OutputContent", "tdPaymentDebtBatches", "BatchID=" + lBatchID));
        // Deletes the open item before the asserts run, so a failing check does not leave it
        // behind.
        Exec(oClientInfo, "DELETE FROM tdOpenItemsDebtMain WHERE OpenItemID=2900121");
        // The -50 credit appears as a positive 50.00 instructed amount, sent to the customer's
        // IBAN.
        Assert.Contains("<InstdAmt Ccy=\"EUR\">50.00</InstdAmt>", sXml);
        Assert.Contains("DE02120300000000202051", sXml);
    }

    /// <summary>
    /// An invoice of 80 and an existing batch position with OpenItemChanged set to -1 make a run
    /// that finds nothing to pay. That run must report an error and leave the position in place.
    /// </summary>
    [Fact]
    public void PaymentDebtProposalKeepsTheItemsPositionInAnEarlierBatch()
    {
        ClientInfo oClientInfo = goSession();
        int lDivision = oClientInfo.oClientProperties.lDivisionNr;
        string sToday = DateTime.Today.ToString("yyyy-MM-dd");
        // The cleanup statements sit in one array, so the same list runs before setup and again in
        // the finally block.
        string[] asClean = {
            "DELETE FROM tdPaymentDebtBatchPos WHERE OpenItemID=2900131", "DELETE FROM tdPaymentDebtBatches WHERE BatchID=2900131",
            "DELETE FROM tdOpenItemsDebtMain WHERE OpenItemID=2900131", "DELETE FROM tdCustomers WHERE CustomerID=2900131",
            "DELETE FROM tdAddresses WHERE AddressID=2900131" };
        foreach (string sSql in asClean) Exec(oClientInfo, sSql);
        try
        {
            // An invoice of a customer without credits, already a changed position of an earlier batch.
            foreach (string sSql in new[] {
                "INSERT INTO tdAddresses (AddressID, Name1) VALUES (2900131, 'Kunde 29 Rechnung')",
                "INSERT INTO tdCustomers (CustomerID, CustomerNumber, AddressID) VALUES (2900131, 'K-2900131', 2900131)",
                "INSERT INTO tdOpenItemsDebtMain (OpenItemID, OpenItemNr, CustomerID, AddressID, DivisionNr, CurrUnit, DueDate, SumInvoiced, SumInvoicedInternal) " +
                "VALUES (2900131, 'RE-29131', 2900131, 2900131, " + lDivision + ", 'EUR', '" + sToday + "', 80, 80)",
                "INSERT INTO tdPaymentDebtBatches (BatchID, BatchNumber) VALUES (2900131, 'GS-29131')",
                "INSERT INTO tdPaymentDebtBatchPos (PosID, BatchID, OpenItemID, PaymentAmount, OpenItemChanged) VALUES (2900131, 2900131, 2900131, 80, -1)" })
                Exec(oClientInfo, sSql);

            string sParams = "<Params><txtCustomerFromExt>K-2900131</txtCustomerFromExt><txtCustomerToExt>K-2900131</txtCustomerToExt>" +
                "<txtDueDate>" + sToday + "</txtDueDate><txtBookingDate>" + sToday + "</txtBookingDate></Params>";
            int lCount = 0;
            DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='CreatePaymentDebtProposal'");
            Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "CreatePaymentDebtProposal", sParams, ref lCount), oClientInfo.oErrors.sErrText());
            bool bEnd = false;
            int lItem = 0;
            while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, "CreatePaymentDebtProposal", ref bEnd, ref lItem), oClientInfo.oErrors.sErrText());
            Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "CreatePaymentDebtProposal", false));

            // No credit, so no new proposal; the earlier batch keeps its position.
            Assert.StartsWith("ERROR$;$", ClientValues.gsGetClientValue(oClientInfo, "CreatedPaymentDebtProposalsResult"));
            // The position of the earlier batch must still exist under both of its IDs.
            Assert.True(DataMethods.gbDBExists(oClientInfo, "PosID", "tdPaymentDebtBatchPos", "PosID=2900131 AND BatchID=2900131"));
        }
        finally
        {
            // Runs even when an assert fails, so the fixed IDs are free again for the next run.
            foreach (string sSql in asClean) Exec(oClientInfo, sSql);
        }
    }
}
