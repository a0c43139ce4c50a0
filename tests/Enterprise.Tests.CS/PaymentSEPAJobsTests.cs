using static TestSession;
using System;
using System.Text;
using dorrador.BusinessTasks.Accounting.PaymentProposal;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// Issue 29: 057's direct debit (SEPAAdvice) and customer payment (SEPADebtPayment) files, raised
// through their tsSysEvents rows by 056's batch runs. Records from 2900000 up.
[Collection("Accounting")]
public class PaymentSEPAJobsTests
{
    const string HouseIBAN = "DE89370400440532013000";

    static void Exec(ClientInfo oClientInfo, string sSql)
    {
        DataMethods2.glDBExecute(oClientInfo, sSql);
    }

    /// <summary>House bank 2900001, customer 2900001 with a mandate, two due open items in debit-advice batch 2900001.</summary>
    static void mSetDebitAdviceBatch(ClientInfo oClientInfo, string sMandate)
    {
        foreach (string s in new[] { "tdDebitAdviceBatchPos WHERE BatchID=2900001", "tdDebitAdviceBatches WHERE BatchID=2900001",
            "tdBankAccounts WHERE BankAccountID=2900001", "tdOpenItemsDebtMain WHERE OpenItemID IN (2900001,2900002)",
            "tdCustomers WHERE CustomerID=2900001", "tdAddresses WHERE AddressID=2900001", "tdBankData WHERE BankDataID=2900001" })
            Exec(oClientInfo, "DELETE FROM " + s);
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "SEPA.CI", "DE98ZZZ09999999999", oClientInfo.oClientProperties.lDivisionNr);
        Exec(oClientInfo, "INSERT INTO tdBankAccounts(BankAccountID,BankAccountName,IBAN,BIC) VALUES (2900001,'Hausbank 29','" + HouseIBAN + "','COBADEFFXXX')");
        Exec(oClientInfo, "INSERT INTO tdAddresses(AddressID,Name1) VALUES (2900001,'Kunde Neunundzwanzig')");
        Exec(oClientInfo, "INSERT INTO tdCustomers(CustomerID,AddressID,CustomerNumber) VALUES (2900001,2900001,'K-2900001')");
        Exec(oClientInfo, "INSERT INTO tdBankData(BankDataID,CustomerID,BankIBAN,BankBIC,SEPAMandat,SEPADate,SEPASequenceType) VALUES " +
            "(2900001,2900001,'DE02120300000000202051','BYLADEM1001'," + (sMandate == null ? "NULL" : "'" + sMandate + "'") + ",'2026-01-10',2)");
        Exec(oClientInfo, "INSERT INTO tdOpenItemsDebtMain(OpenItemID,OpenItemNr,CustomerID,CurrUnit) VALUES (2900001,'AR-291',2900001,'EUR'),(2900002,'AR-292',2900001,'EUR')");
        Exec(oClientInfo, "INSERT INTO tdDebitAdviceBatches(BatchID,BatchNumber,BatchState) VALUES (2900001,'L 29',0)");
        Exec(oClientInfo, "INSERT INTO tdDebitAdviceBatchPos(PosID,BatchID,OpenItemID,CustomerBankID,DebitAdviceDesc,CurrUnit,DebitAdviceAmount,ProcessFlag) VALUES " +
            "(2900001,2900001,2900001,2900001,'Rechnung $1','EUR',150.50,1),(2900002,2900001,2900002,2900001,'Rechnung $1','EUR',49.50,1)");
    }

    static string msXmlText(string sXml, string sPath)
    {
        var oXml = new System.Xml.XmlDocument();
        oXml.LoadXml(sXml);
        var ns = new System.Xml.XmlNamespaceManager(oXml.NameTable);
        ns.AddNamespace("p", oXml.DocumentElement.NamespaceURI);
        var a = new System.Collections.Generic.List<string>();
        foreach (System.Xml.XmlNode n in oXml.SelectNodes(sPath, ns)) a.Add(n.InnerText);
        return string.Join("|", a);
    }

    [Fact]
    public void DebitAdviceBatchRunWritesTheSEPADirectDebitFile()
    {
        var oClientInfo = goSession();
        mSetDebitAdviceBatch(oClientInfo, "M-29");
        Assert.True(DebitAdviceProposalProcess.gbProcessProposalBatch(oClientInfo, 2900001, 2900001, 2, 0, new DateTime(2026, 3, 5), new DateTime(2026, 3, 9)), oClientInfo.oErrors.sErrText());
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "BatchState", "tdDebitAdviceBatches", "BatchID=2900001"));
        Assert.Equal("SEPAL29.xml", DataMethods.gsGetDBValue(oClientInfo, "OutputFileName", "tdDebitAdviceBatches", "BatchID=2900001"));
        string sXml = Encoding.UTF8.GetString((byte[])DataMethods.gvntGetDBValue(oClientInfo, "OutputContent", "tdDebitAdviceBatches", "BatchID=2900001"));
        Assert.Equal("200.00", msXmlText(sXml, "//p:GrpHdr/p:CtrlSum"));
        Assert.Equal("DE98ZZZ09999999999", msXmlText(sXml, "//p:CdtrSchmeId//p:Othr/p:Id"));
        Assert.Equal("RCUR", msXmlText(sXml, "//p:SeqTp"));
        Assert.Equal("150.50|49.50", msXmlText(sXml, "//p:DrctDbtTxInf/p:InstdAmt"));
        Assert.Equal("M-29|M-29", msXmlText(sXml, "//p:MndtId"));
        Assert.Equal("Rechnung AR-291|Rechnung AR-292", msXmlText(sXml, "//p:DrctDbtTxInf/p:RmtInf/p:Ustrd"));
        Assert.Equal("20000", dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(DataMethods.gsGetDBValue(oClientInfo, "OutputReportData", "tdDebitAdviceBatches", "BatchID=2900001"), "SumEUR", ""));

        // A customer bank without a mandate stops the run: the batch stays open, no file.
        oClientInfo = goSession();
        mSetDebitAdviceBatch(oClientInfo, null);
        Assert.False(DebitAdviceProposalProcess.gbProcessProposalBatch(oClientInfo, 2900001, 2900001, 2, 0, new DateTime(2026, 3, 5), new DateTime(2026, 3, 9)));
        Assert.Contains("SEPA-Mandat des Empfängers", oClientInfo.oErrors.sErrText());
        Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "BatchState", "tdDebitAdviceBatches", "BatchID=2900001"));
        Assert.Null(DataMethods.gvntGetDBValue(oClientInfo, "OutputFileName", "tdDebitAdviceBatches", "BatchID=2900001", null) as string);
    }

    /// <summary>Customer 2900001 (bank 2900001, IBAN given or not) gets back two credit items through payment batch 2900002.</summary>
    static void mSetPaymentDebtBatch(ClientInfo oClientInfo, string sCustomerIBAN)
    {
        mSetDebitAdviceBatch(oClientInfo, "M-29");
        Exec(oClientInfo, "DELETE FROM tdPaymentDebtBatchPos WHERE BatchID=2900002");
        Exec(oClientInfo, "DELETE FROM tdPaymentDebtBatches WHERE BatchID=2900002");
        Exec(oClientInfo, "UPDATE tdBankData SET BankIBAN=" + (sCustomerIBAN == null ? "NULL" : "'" + sCustomerIBAN + "'") + " WHERE BankDataID=2900001");
        Exec(oClientInfo, "INSERT INTO tdPaymentDebtBatches(BatchID,BatchNumber,DueDate) VALUES (2900002,'G 29','2026-03-10')");
        Exec(oClientInfo, "INSERT INTO tdPaymentDebtBatchPos(PosID,BatchID,OpenItemID,CustomerBankID,PaymentDesc,CurrUnit,PaymentAmount,ProcessFlag) VALUES " +
            "(2900003,2900002,2900001,2900001,'Gutschrift','EUR',-30.25,1),(2900004,2900002,2900002,2900001,'','EUR',-9.75,1)");
    }

    [Fact]
    public void CustomerPaymentBatchRunWritesTheSEPACreditTransferFile()
    {
        var oClientInfo = goSession();
        mSetPaymentDebtBatch(oClientInfo, "DE02120300000000202051");
        Assert.True(PaymentDebtProposalProcess.gbProcessProposalBatch(oClientInfo, 2900002, 2900001, 2, 0, new DateTime(2026, 3, 5)), oClientInfo.oErrors.sErrText());
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "BatchState", "tdPaymentDebtBatches", "BatchID=2900002"));
        Assert.Equal("SEPAG29.xml", DataMethods.gsGetDBValue(oClientInfo, "OutputFileName", "tdPaymentDebtBatches", "BatchID=2900002"));
        string sXml = Encoding.UTF8.GetString((byte[])DataMethods.gvntGetDBValue(oClientInfo, "OutputContent", "tdPaymentDebtBatches", "BatchID=2900002"));
        Assert.Equal("2026-03-10", msXmlText(sXml, "//p:ReqdExctnDt"));
        Assert.Equal("30.25|9.75", msXmlText(sXml, "//p:CdtTrfTxInf/p:Amt/p:InstdAmt"));
        Assert.Equal("Gutschrift|AR-292", msXmlText(sXml, "//p:CdtTrfTxInf/p:RmtInf/p:Ustrd"));
        Assert.Equal("Kunde Neunundzwanzig|Kunde Neunundzwanzig", msXmlText(sXml, "//p:Cdtr/p:Nm"));
        Assert.Equal(HouseIBAN, msXmlText(sXml, "//p:DbtrAcct/p:Id/p:IBAN"));
        Assert.Equal("4000", dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(DataMethods.gsGetDBValue(oClientInfo, "OutputReportData", "tdPaymentDebtBatches", "BatchID=2900002"), "SumEUR", ""));

        // Without the customer's IBAN the run stops and the batch stays open.
        oClientInfo = goSession();
        mSetPaymentDebtBatch(oClientInfo, null);
        Assert.False(PaymentDebtProposalProcess.gbProcessProposalBatch(oClientInfo, 2900002, 2900001, 2, 0, new DateTime(2026, 3, 5)));
        Assert.Contains("IBAN des Empfängers", oClientInfo.oErrors.sErrText());
        Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "BatchState", "tdPaymentDebtBatches", "BatchID=2900002"));
    }
}
