/*
 * The first test seeds tax key 162 with an expense account and an input-tax account, three
 * purchase orders (two invoices and one credit note), the division's transfer settings, and queues
 * all three orders as type 2. It then runs the TransferAccounting server process over a date
 * range, asserts which items succeeded and failed, and reads the generated ASCII file back from
 * tdTransferAccountingFiles. The second test calls the Asc interface directly for a payment
 * transfer. Both point the session's document path at a throwaway temporary folder that finally
 * deletes.
 */
using System;
using System.IO;
using dorrador.BusinessTasks.OpenItems.TransferAccounting;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;
using static TestSession;

// 162 the "Asc" plug-in of the accounting transfer: 112's transfer run hands it a purchase
// invoice from the queue; the ASCII file goes into the client's document folder and from there
// into tdTransferAccountingFiles. The seeded invoice type 2602 (Fincancials -1) books as
// "Eingangsrechnung", the credit note type 2603 (1) as "Gutschrift" with the supplier debited; the
// run's batch items keep their time and a failure's message (129's OrderStates).
[Collection("OpenItems")]
public class AscTransferTests
{
    /// <summary>
    /// The three orders use OrderID, OrderID+1 and OrderID+2, which is why every cleanup filters by
    /// that range.
    /// </summary>
    const int OrderID = 16201;

    [Fact]
    public void TransferRunWritesAPurchaseInvoiceIntoTheAsciiFile()
    {
        ClientInfo oClientInfo = goSession();
        int lDivisionNr = oClientInfo.oClientProperties.lDivisionNr;
        string sDocPath = Path.Combine(Path.GetTempPath(), "asc" + Guid.NewGuid().ToString("N"));
        oClientInfo.sDocPath = sDocPath;
        QueryParams oParams = new QueryParams("OrderID", OrderID);
        oParams.AddParam("DivisionNr", lDivisionNr);
        foreach (string sTable in new[] { "tdPurchaseOrders", "tdPurchaseOrderPos", "tdPurchaseOrderTaxes" })
            DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM " + sTable + " WHERE OrderID BETWEEN @OrderID AND @OrderID+2", oParams);
        DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdTransferAccountingSettings WHERE DivisionNr=@DivisionNr", oParams);
        DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdTaxAccounts WHERE TaxKey=162 AND DivisionNr=@DivisionNr", oParams);
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdImpersonalAccounts WHERE AccountID IN (16298,16299)");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdTaxKeys WHERE TaxKey=162");
        // Emptying the queue keeps items left by other runs out of the status counts.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdTransferAccounting");
        // Only tax key 162 is created; 163, which the third order uses, has neither a tax key row
        // nor an account assignment.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdTaxKeys(TaxKey,TaxRate) VALUES (162,19)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdImpersonalAccounts(AccountID,AccountNumber,AccountDesc) VALUES (16298,'3400','Wareneingang'),(16299,'1576','Vorsteuer')");
        // SalesTax 0 marks the purchase side: the expense account 3400 and the input-tax account
        // 1576 for key 162.
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdTaxAccounts(SalesTax,TaxKey,DivisionNr,ImpersonalAccount,TaxAccount) VALUES (0,162,@DivisionNr,16298,16299)", oParams);
        // The comma decimal sign and date format 1 produce the "100,00" amounts and day.month.year
        // dates asserted below.
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdTransferAccountingSettings(DivisionNr,Setting,SettingValue) VALUES (@DivisionNr,'Application','6'),"
            + "(@DivisionNr,'DecimalSign',','),(@DivisionNr,'AsciiDateFormat','1')", oParams);
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdPurchaseOrders(OrderID,OrderNumber,OrderType,SupplierNumber,CurrUnit,BookingDate,OrderDate,DivisionNr) "
            + "VALUES (@OrderID,'ER-16201',2602,'70001','EUR','2026-03-20','2026-03-20',@DivisionNr),(@OrderID+1,'GS-16202',2603,'70001','EUR','2026-03-20','2026-03-20',@DivisionNr),"
            + "(@OrderID+2,'ER-16203',2602,'70001','EUR','2026-03-20','2026-03-20',@DivisionNr)", oParams);
        // Turnover 100 and 20 on key 162; the third order's 10 uses key 163.
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdPurchaseOrderPos(OrderPosID,OrderID,PosType,TaxKey,Turnover) VALUES (@OrderID,@OrderID,1,162,100),(@OrderID+1,@OrderID+1,1,162,20),(@OrderID+2,@OrderID+2,1,163,10)", oParams);
        // Tax values follow base times rate: 100 × 19% = 19, 20 × 19% = 3.8, 10 × 7% = 0.7.
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdPurchaseOrderTaxes(OrderID,TaxKey,TaxRate,TaxBase,TaxValue) VALUES (@OrderID,162,19,100,19),(@OrderID+1,162,19,20,3.8),(@OrderID+2,163,7,10,0.7)", oParams);
        // All three are queued as type 2 with the same booking date and the session's division.
        for (int i = 0; i < 3; i++)
            Assert.True(AccTransfer.gbAddTransferItem(oClientInfo, 2, OrderID + i, new DateTime(2026, 3, 20), lDivisionNr));
        try
        {
            int lCount = 0;
            bool bEnd = false;
            // The parameter carries transfer type 2 and a date range that contains the orders'
            // booking date.
            Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "TransferAccounting", "2;2026-03-01;2026-03-31", ref lCount), oClientInfo.oErrors.sErrText());
            // The third invoice's tax key has no account: it fails and ends the run, which is cancelled.
            Assert.False(ServerProcess.gbProcessItems(oClientInfo, "TransferAccounting", ref bEnd, ref lCount));
            Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "TransferAccounting", true), oClientInfo.oErrors.sErrText());
            // The -1 default applies only when no queue row exists, so a missing row fails the
            // check instead of looking like a status.
            Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "TransferStatus", "tdTransferAccounting", "ItemType=2 AND ItemID=" + (OrderID + 2), -1));
            // Both successful items get status 1 and a transfer date in their batch items.
            Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdTransferAccountingBatchItems", "TransferStatus=1 AND TransferDate IS NOT NULL AND TransferID IN (SELECT TransferID FROM tdTransferAccounting)"));
            // The failing tax key's message is stored on its batch item.
            Assert.Equal("Kontenzuordnung für Steuerschlüssel 163 fehlt", DataMethods.gsGetDBValue(oClientInfo, "ErrorMessage", "tdTransferAccountingBatchItems", "TransferStatus=2 AND TransferID IN (SELECT TransferID FROM tdTransferAccounting)"));
            // The expense account and the input tax account against the supplier, with the decimal
            // comma, dated 20.03.2026.
            int lFileID = DataMethods.glGetDBValue(oClientInfo, "MAX(FileID)", "tdTransferAccountingFiles f INNER JOIN tdTransferAccountingFileGroups g ON f.FileGroupID=g.FileGroupID", "g.ApplicationID=6");
            string sContent = DataMethods.gsGetDBValue(oClientInfo, "FileContent", "tdTransferAccountingFiles", "FileID=" + lFileID);
            // The invoice debits expense account 3400 with the net 100,00 and input tax 1576 with
            // 19,00, both against supplier 70001.
            Assert.Contains("20.03.2026;ER-16201;Eingangsrechnung;3400;70001;100,00;EUR;", sContent);
            Assert.Contains("20.03.2026;ER-16201;Eingangsrechnung;1576;70001;19,00;EUR;", sContent);
            // The credit note swaps the sides: supplier 70001 is debited against 3400 and 1576,
            // and 3.8 is written as 3,80.
            Assert.Contains("20.03.2026;GS-16202;Gutschrift;70001;3400;20,00;EUR;", sContent);
            Assert.Contains("20.03.2026;GS-16202;Gutschrift;70001;1576;3,80;EUR;", sContent);
        }
        finally
        {
            SysLocks.gReleaseSysLock(oClientInfo, "ServerProcess", "TransferAccounting");
            // Only the three queue entries are removed here.
            DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdTransferAccounting WHERE ItemType=2 AND ItemID BETWEEN @OrderID AND @OrderID+2", oParams);
            if (Directory.Exists(sDocPath)) Directory.Delete(sDocPath, true);
        }
    }

    // A payment run (type 8, no date range) writes into the posting file Buchung.txt.
    [Fact]
    public void PaymentTransferWritesThePostingFile()
    {
        ClientInfo oClientInfo = goSession();
        string sDocPath = Path.Combine(Path.GetTempPath(), "asc" + Guid.NewGuid().ToString("N"));
        oClientInfo.sDocPath = sDocPath;
        // Highest file group before the transfer; the file written afterwards is found and deleted
        // by being above it.
        int lLastGroupID = DataMethods.glGetDBValue(oClientInfo, "MAX(FileGroupID)", "tdTransferAccountingFileGroups", "");
        var oInterface = new dorrador.BusinessTasks.OpenItems.TransferAccounting.Asc.AccInterface();
        object oTransfer = oInterface.goInitTransfer(oClientInfo, oClientInfo.oClientProperties.lDivisionNr);
        var oProperties = new dorrador.Sys.Tools.DynamicObject();
        // Type 8 with no date range; the Asc interface is used directly, without the queue or the
        // server process.
        oProperties.set_Prop("TransferType", 8);
        try
        {
            Assert.True(oInterface.gbStartTransfer(oClientInfo, oTransfer, oProperties, true), oClientInfo.oErrors.sErrText());
            // Close is called once with the transfer object and once with null; the file row is
            // checked only after both calls.
            oInterface.gCloseTransfer(oClientInfo, oTransfer);
            oInterface.gCloseTransfer(oClientInfo, null);
            Assert.Equal("Buchung.txt", DataMethods.gsGetDBValue(oClientInfo, "FileName", "tdTransferAccountingFiles", "FileGroupID>" + lLastGroupID));
        }
        finally
        {
            DataMethods2.glDBDelete(oClientInfo, "tdTransferAccountingFiles", "FileGroupID>" + lLastGroupID);
            DataMethods2.glDBDelete(oClientInfo, "tdTransferAccountingFileGroups", "FileGroupID>" + lLastGroupID);
            if (Directory.Exists(sDocPath)) Directory.Delete(sDocPath, true);
        }
    }
}
