/*
 * Queues three customers for transfer type 5 (two with addresses containing umlauts and ß, and one
 * ID that has no customer row), runs the TransferAccounting server process to the end, and checks
 * the Stamm.txt content stored for application 6. Rows created by the run are removed in finally
 * by comparing against the highest file group and batch IDs recorded before it started, and the
 * system lock is released there as well.
 */
using System;
using System.IO;
using dorrador.BusinessTasks.OpenItems.TransferAccounting;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;
using static TestSession;

// 162's master-data transfer of customers (transfer type 5) through 112's transfer run: the lines
// that 158's FileWriter writes into Stamm.txt come back through FileSystem.OpenTextFile into
// tdTransferAccountingFiles with their umlauts; a queued customer that is not there fails alone.
[Collection("OpenItems")]
public class AscMasterDataTests
{
    [Fact]
    public void CustomerTransferFileKeepsItsUmlautsAndFailsAMissingCustomer()
    {
        ClientInfo oClientInfo = goSession();
        int lDivisionNr = oClientInfo.oClientProperties.lDivisionNr;
        // A fresh temporary folder per run serves as the document path, so written files never
        // collide and finally can delete the whole folder.
        string sDocPath = Path.Combine(Path.GetTempPath(), "asc" + Guid.NewGuid().ToString("N"));
        oClientInfo.sDocPath = sDocPath;
        var oParams = new QueryParams("DivisionNr", lDivisionNr);
        // The last statement clears the whole transfer queue, so the run sees only the three items
        // queued here.
        string[] asCleanUp = { "DELETE FROM tdCustomers WHERE CustomerID BETWEEN 16211 AND 16213", "DELETE FROM tdAddresses WHERE AddressID BETWEEN 16211 AND 16212",
            "DELETE FROM tdTransferAccounting" };
        foreach (string sSQL in asCleanUp) DataMethods2.glDBExecute(oClientInfo, sSQL);
        DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdTransferAccountingSettings WHERE DivisionNr=@DivisionNr", oParams);
        // Application 6 is the value the file lookup below filters file groups by.
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdTransferAccountingSettings(DivisionNr,Setting,SettingValue) VALUES (@DivisionNr,'Application','6')", oParams);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAddresses (AddressID, Name1, Country, PostalCode, City, Street) VALUES " +
            "(16211, 'Sägewerk Öhler', 'DE', '79098', 'Freiburg', 'Sägeweg 4'), (16212, 'Brückner & Söhne', 'AT', '1010', 'Wien', 'Maßgasse 2')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCustomers (CustomerID, AddressID, CustomerNumber) VALUES (16211, 16211, '16211'), (16212, 16212, '16212')");
        // Queuing succeeds for 16213 too, so a missing customer is only noticed during the run.
        foreach (int lCustomerID in new[] { 16211, 16212, 16213 })
            Assert.True(AccTransfer.gbAddTransferItem(oClientInfo, 5, lCustomerID));
        // Highest IDs before the run; finally deletes only file groups, files, batches and batch
        // items above them.
        int lLastGroupID = DataMethods.glGetDBValue(oClientInfo, "MAX(FileGroupID)", "tdTransferAccountingFileGroups", "");
        int lLastBatchID = DataMethods.glGetDBValue(oClientInfo, "MAX(BatchID)", "tdTransferAccountingBatches", "");
        try
        {
            int lCount = 0;
            bool bEnd = false;
            Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "TransferAccounting", "5", ref lCount), oClientInfo.oErrors.sErrText());
            while (!bEnd) ServerProcess.gbProcessItems(oClientInfo, "TransferAccounting", ref bEnd, ref lCount);
            Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "TransferAccounting", false), oClientInfo.oErrors.sErrText());

            // The newest file of application 6 is the one this run wrote.
            int lFileID = DataMethods.glGetDBValue(oClientInfo, "MAX(FileID)", "tdTransferAccountingFiles f INNER JOIN tdTransferAccountingFileGroups g ON f.FileGroupID=g.FileGroupID", "g.ApplicationID=6");
            Assert.Equal("Stamm.txt", DataMethods.gsGetDBValue(oClientInfo, "FileName", "tdTransferAccountingFiles", "FileID=" + lFileID));
            string sContent = DataMethods.gsGetDBValue(oClientInfo, "FileContent", "tdTransferAccountingFiles", "FileID=" + lFileID);
            // Each customer line holds the number, name, an empty field, country, postal code,
            // city and street, separated by semicolons.
            Assert.Contains("16211;Sägewerk Öhler;;DE;79098;Freiburg;Sägeweg 4;", sContent);
            Assert.Contains("16212;Brückner & Söhne;;AT;1010;Wien;Maßgasse 2;", sContent);
            Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdTransferAccounting", "ItemType=5 AND TransferStatus=1"));
            // Status 1 for the two transferred customers and 2 for the missing one.
            Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "TransferStatus", "tdTransferAccounting", "ItemType=5 AND ItemID=16213"));
        }
        finally
        {
            // Released even when an assertion fails, so a later run can start the process.
            SysLocks.gReleaseSysLock(oClientInfo, "ServerProcess", "TransferAccounting");
            foreach (string sSQL in asCleanUp) DataMethods2.glDBExecute(oClientInfo, sSQL);
            // Files are deleted before their file groups and batch items before their batches.
            DataMethods2.glDBDelete(oClientInfo, "tdTransferAccountingFiles", "FileGroupID>" + lLastGroupID);
            DataMethods2.glDBDelete(oClientInfo, "tdTransferAccountingFileGroups", "FileGroupID>" + lLastGroupID);
            DataMethods2.glDBDelete(oClientInfo, "tdTransferAccountingBatchItems", "BatchID>" + lLastBatchID);
            DataMethods2.glDBDelete(oClientInfo, "tdTransferAccountingBatches", "BatchID>" + lLastBatchID);
            DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdTransferAccountingSettings WHERE DivisionNr=@DivisionNr", oParams);
            if (Directory.Exists(sDocPath)) Directory.Delete(sDocPath, true);
        }
    }
}
