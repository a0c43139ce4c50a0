/*
 * Imports bank statement files from the session's import folder and checks the batch, record and
 * open-item link that the import writes, or the refusal and kept file for an unsupported message.
 * The first test clears and inserts its own rows with ID 5401 and the March 2029 period, then
 * writes the XML below into a temporary document path. Each test creates a fresh folder under the
 * temp directory and deletes it at the end.
 */
using System;
using System.IO;
using dorrador.BusinessTasks.Accounting.AccountingImport;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using Xunit;
using static TestSession;

// 054 bank statement import on the database that db/setup.sh prepares: a camt.053.001.02 file in
// the import folder becomes a batch of the house bank with one record, which the end-to-end
// reference matches to the customer's open item.
[Collection("OpenItems")]
public class AccountingImportTests
{
    /// <summary>
    /// One statement with one credit entry of 119.00 EUR whose end-to-end reference E2E-5401 equals
    /// the ReferenceText of open item 5401; the closing balance (CLBD) of 1119.00 is what the batch
    /// must store. The account IBAN is written without the spaces that tdBankAccounts holds for
    /// bank account 5401.
    /// </summary>
    const string Camt = @"<?xml version=""1.0"" encoding=""UTF-8""?>
<Document xmlns=""urn:iso:std:iso:20022:tech:xsd:camt.053.001.02""><BkToCstmrStmt><GrpHdr><MsgId>MSG-5401</MsgId></GrpHdr>
<Stmt><Id>STMT-5401</Id><ElctrncSeqNb>7</ElctrncSeqNb><CreDtTm>2029-03-05T10:00:00</CreDtTm><Acct><Id><IBAN>DE89370400440532013000</IBAN></Id></Acct>
<Bal><Tp><CdOrPrtry><Cd>CLBD</Cd></CdOrPrtry></Tp><Amt Ccy=""EUR"">1119.00</Amt><CdtDbtInd>CRDT</CdtDbtInd></Bal>
<Ntry><Amt Ccy=""EUR"">119.00</Amt><CdtDbtInd>CRDT</CdtDbtInd><BookgDt><Dt>2029-03-05</Dt></BookgDt><ValDt><Dt>2029-03-05</Dt></ValDt>
<NtryDtls><TxDtls><Refs><EndToEndId>E2E-5401</EndToEndId></Refs><RltdPties><Dbtr><Nm>Kunde 5401</Nm></Dbtr><DbtrAcct><Id><IBAN>DE02120300000000202051</IBAN></Id></DbtrAcct></RltdPties>
<RmtInf><Ustrd>Zahlung</Ustrd></RmtInf></TxDtls></NtryDtls></Ntry></Stmt></BkToCstmrStmt></Document>";

    [Fact]
    public void CamtStatementIsImportedAndMatchedToTheOpenItem()
    {
        ClientInfo oClientInfo = goSession();
        // Period 2029003 covers 1–31 March 2029, which holds the booking date 2029-03-05; the open
        // item's sum of 119 equals the entry's amount.
        foreach (string sSql in new[] {
            "DELETE FROM tdBankAccountImportRecordOpenItems WHERE OpenItemID=5401",
            "DELETE FROM tdBankAccountImportRecords WHERE BankRecordBatchID IN (SELECT BankRecordBatchID FROM tdBankAccountImportBatches WHERE BankAccountID=5401)",
            "DELETE FROM tdBankAccountImportBatches WHERE BankAccountID=5401", "DELETE FROM tdBankAccounts WHERE BankAccountID=5401",
            "DELETE FROM tdOpenItemsDebtMain WHERE OpenItemID=5401", "DELETE FROM tdCustomers WHERE CustomerID=5401", "DELETE FROM tdPeriods WHERE Period=2029003",
            "DELETE FROM tdImportDetectionGeneral WHERE PropertyName='SearchReferenceText'",
            "INSERT INTO tdImportDetectionGeneral (PropertyName, PropertyValue) VALUES ('SearchReferenceText', '-1')",
            "INSERT INTO tdPeriods (Period, StartDate, EndDate) VALUES (2029003, '2029-03-01', '2029-03-31')",
            "INSERT INTO tdBankAccounts (BankAccountID, BankAccountName, IBAN) VALUES (5401, 'Hausbank', 'DE89 3704 0044 0532 0130 00')",
            "INSERT INTO tdCustomers (CustomerID, CustomerNumber) VALUES (5401, 'K-5401')",
            "INSERT INTO tdOpenItemsDebtMain (OpenItemID, OpenItemNr, CustomerID, DivisionNr, CurrUnit, ReferenceText, DueDate, SumInvoiced, SumInvoicedInternal)" +
            " VALUES (5401, 'RE-5401', 5401, " + oClientInfo.oClientProperties.lDivisionNr + ", 'EUR', 'E2E-5401', '2029-03-31', 119, 119)" })
            DataMethods2.glDBExecute(oClientInfo, sSql);
        // A new GUID folder per run keeps files from earlier runs out of the import folder.
        oClientInfo.sDocPath = Path.Combine(Path.GetTempPath(), "imp" + Guid.NewGuid().ToString("N"));
        // The import folder lies under the document path, in a subfolder named by gsEncryptString
        // of the current database name, so the file must be written to exactly this path to be
        // found by name.
        string sFolder = Path.Combine(oClientInfo.sDocPath, StringFunctions.gsEncryptString(oClientInfo.oClientProperties.get_sCurrentDatabase(false)), "Import");
        Directory.CreateDirectory(sFolder);
        File.WriteAllText(Path.Combine(sFolder, "camt5401.xml"), Camt);

        int lBatchID = 0;
        // lBatchID is passed by reference and receives the new batch's ID, which the queries below
        // use.
        string sResult = BankRecords.gsXMLImport(oClientInfo, "camt5401.xml", 2, ref lBatchID, false, 0);
        Assert.True(sResult.StartsWith("OK;"), sResult);
        // A successful import removes the file from the import folder; compare the refused case,
        // where it stays.
        Assert.False(File.Exists(Path.Combine(sFolder, "camt5401.xml")));
        Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "BankRecordID,ValuePayed,CustomerID,FromName1,FromBankIBAN", "tdBankAccountImportRecords", "BankRecordBatchID=" + lBatchID);
        Assert.Equal(119m, rs["ValuePayed"].cValue);
        Assert.Equal("Kunde 5401", rs["FromName1"].sValue);
        Assert.Equal(5401, rs["CustomerID"].lValue);
        // The link row ties the imported record to open item 5401, the item whose ReferenceText
        // matches the file's end-to-end reference.
        Assert.Equal(5401, DataMethods.glGetDBValue(oClientInfo, "OpenItemID", "tdBankAccountImportRecordOpenItems", "OpenItemType=0 AND BankRecordID=" + rs["BankRecordID"].lValue));
        Assert.Equal(1119m, DataMethods.gcGetDBValue(oClientInfo, "CLBD", "tdBankAccountImportBatches", "BankRecordBatchID=" + lBatchID));
        Directory.Delete(oClientInfo.sDocPath, true);
    }

    [Fact]
    public void StatementOfAnotherCamtMessageIsRefusedAndTheFileKept()
    {
        ClientInfo oClientInfo = goSession();
        oClientInfo.sDocPath = Path.Combine(Path.GetTempPath(), "imp" + Guid.NewGuid().ToString("N"));
        string sFolder = Path.Combine(oClientInfo.sDocPath, StringFunctions.gsEncryptString(oClientInfo.oClientProperties.get_sCurrentDatabase(false)), "Import");
        Directory.CreateDirectory(sFolder);
        // A camt.052 account report instead of a camt.053 statement: only the namespace and an
        // empty report element.
        File.WriteAllText(Path.Combine(sFolder, "camt052.xml"), "<Document xmlns=\"urn:iso:std:iso:20022:tech:xsd:camt.052.001.02\"><BkToCstmrAcctRpt/></Document>");

        int lBatchID = 0;
        string sResult = BankRecords.gsXMLImport(oClientInfo, "camt052.xml", 2, ref lBatchID, false, 0);
        Assert.False(sResult.StartsWith("OK;"));
        // The refusal text names the message version found in the file's namespace, no batch ID is
        // returned and the file is left in place.
        Assert.Contains("camt.052.001.02", sResult);
        Assert.Equal(0, lBatchID);
        Assert.True(File.Exists(Path.Combine(sFolder, "camt052.xml")));
        Directory.Delete(oClientInfo.sDocPath, true);
    }
}
