using System;
using System.IO;
using dorrador.BusinessTasks.OpenItems.TransferAccounting;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;
using static TestSession;

// 162 the "Asc" plug-in of the accounting transfer: 112's transfer run hands it a purchase
// invoice from the queue; the ASCII file goes into the client's document folder and from there
// into tdTransferAccountingFiles.
[Collection("OpenItems")]
public class AscTransferTests
{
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
        foreach (string sTable in new[] { "tdPurchaseOrders", "tdPurchaseOrderPos", "tdPurchaseOrderTax" })
            DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM " + sTable + " WHERE OrderID=@OrderID", oParams);
        DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdTransferAccountingSettings WHERE DivisionNr=@DivisionNr", oParams);
        DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdTaxAccounts WHERE TaxKey=162 AND DivisionNr=@DivisionNr", oParams);
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdImpersonalAccounts WHERE AccountID IN (16298,16299)");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdTaxKeys WHERE TaxKey=162");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdTransferAccounting");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdTaxKeys(TaxKey,TaxRate) VALUES (162,19)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdImpersonalAccounts(AccountID,AccountNumber,AccountDesc) VALUES (16298,'3400','Wareneingang'),(16299,'1576','Vorsteuer')");
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdTaxAccounts(SalesTax,TaxKey,DivisionNr,ImpersonalAccount,TaxAccount) VALUES (0,162,@DivisionNr,16298,16299)", oParams);
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdTransferAccountingSettings(DivisionNr,Setting,SettingValue) VALUES (@DivisionNr,'Application','6'),"
            + "(@DivisionNr,'DecimalSign',','),(@DivisionNr,'AsciiDateFormat','1')", oParams);
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdPurchaseOrders(OrderID,OrderNumber,OrderType,SupplierNumber,CurrUnit,BookingDate,OrderDate,DivisionNr) "
            + "VALUES (@OrderID,'ER-16201',1,'70001','EUR','2026-03-20','2026-03-20',@DivisionNr)", oParams);
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdPurchaseOrderPos(OrderPosID,OrderID,PosType,TaxKey,Turnover) VALUES (@OrderID,@OrderID,1,162,100)", oParams);
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdPurchaseOrderTax(OrderID,TaxKey,TaxRate,NetAmount,TaxAmount) VALUES (@OrderID,162,19,100,19)", oParams);
        Assert.True(AccTransfer.gbAddTransferItem(oClientInfo, 2, OrderID, new DateTime(2026, 3, 20), lDivisionNr));
        try
        {
            int lCount = 0;
            bool bEnd = false;
            Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "TransferAccounting", "2;2026-03-01;2026-03-31", ref lCount), oClientInfo.oErrors.sErrText());
            while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, "TransferAccounting", ref bEnd, ref lCount), oClientInfo.oErrors.sErrText());
            Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "TransferAccounting", false), oClientInfo.oErrors.sErrText());
            Assert.Equal(1, DataMethods.glGetDBValue(oClientInfo, "TransferStatus", "tdTransferAccounting", "ItemType=2", -1));
            // The expense account and the input tax account against the supplier, with the decimal
            // comma, dated 20.03.2026.
            int lFileID = DataMethods.glGetDBValue(oClientInfo, "MAX(FileID)", "tdTransferAccountingFiles f INNER JOIN tdTransferAccountingFileGroups g ON f.FileGroupID=g.FileGroupID", "g.ApplicationID=6");
            string sContent = DataMethods.gsGetDBValue(oClientInfo, "FileContent", "tdTransferAccountingFiles", "FileID=" + lFileID);
            Assert.Contains("20.03.2026;ER-16201;Eingangsrechnung;3400;70001;100,00;EUR;", sContent);
            Assert.Contains("20.03.2026;ER-16201;Eingangsrechnung;1576;70001;19,00;EUR;", sContent);
        }
        finally
        {
            SysLocks.gReleaseSysLock(oClientInfo, "ServerProcess", "TransferAccounting");
            if (Directory.Exists(sDocPath)) Directory.Delete(sDocPath, true);
        }
    }
}
