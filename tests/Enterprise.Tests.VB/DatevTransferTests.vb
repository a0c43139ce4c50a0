Imports System.IO
Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.BusinessTasks.OpenItems.TransferAccounting

' 050 the DATEV plug-in of the accounting transfer: 112's transfer run loads it by the division's
' setting Application (AppID 5, "Dtv") and hands it a purchase invoice from the queue. The DATEV
' writer (its stand-in in stubs/SELF32Lib) is only reached with the licence editions WWS128 or
' FMS; the seeded session, as a login without such a licence leaves it, has neither, so the
' transfer stops before any file and the invoice keeps waiting.
Public Class DatevTransferTests

    Private Const sClientID As String = "wf00000000-0000-0000-0000-000000000001"
    Private Const lOrderID As Integer = 5001

    <Fact>
    Public Sub TransferRunWithoutTheDatevEditionWritesNothing()
        Dim oClientInfo = goSession(sClientID)
        Dim lDivisionNr = oClientInfo.oClientProperties.lDivisionNr
        Dim sDocPath = Path.Combine(Path.GetTempPath(), "dtv" & Guid.NewGuid().ToString("N"))
        oClientInfo.sDocPath = sDocPath
        Dim oParams As New QueryParams("DivisionNr", lDivisionNr)
        DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdTransferAccountingSettings WHERE DivisionNr=@DivisionNr", oParams)
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdTransferAccounting")
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdTransferAccountingSettings(DivisionNr,Setting,SettingValue) VALUES (@DivisionNr,'Application','5')", oParams)
        Dim lFileGroups = DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdTransferAccountingFileGroups", "ApplicationID=5")
        Assert.True(AccTransfer.gbAddTransferItem(oClientInfo, 2, lOrderID, New Date(2026, 3, 20), lDivisionNr))
        Try
            Dim lCount As Integer
            Dim bEnd As Boolean
            Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "TransferAccounting", "2;2026-03-01;2026-03-31", lCount), oClientInfo.oErrors.sErrText())
            Assert.False(ServerProcess.gbProcessItems(oClientInfo, "TransferAccounting", bEnd, lCount))
            Assert.Contains("Lizenz für die Datev-Schnittstelle", oClientInfo.oErrors.sErrText())
            Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "TransferStatus", "tdTransferAccounting", "ItemType=2", -1))
            Assert.Equal(lFileGroups, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdTransferAccountingFileGroups", "ApplicationID=5"))
        Finally
            ServerProcess.gbCloseServerProcess(oClientInfo, "TransferAccounting", True)
            SysLocks.gReleaseSysLock(oClientInfo, "ServerProcess", "TransferAccounting")
            If Directory.Exists(sDocPath) Then Directory.Delete(sDocPath, True)
        End Try
    End Sub

    ' Behind the licence check: the plug-in refuses the transfer's start for want of the
    ' edition (the check stays first); the run goes on from there as after a start, with the
    ' writer open: two customers and a supplier become master records. Customer 6031's payment
    ' condition has the numeric DATEV code 12 (Kennziffer 123) and its domestic bank account the
    ' bank country C60, whose DATEV code DE writes IBAN and BIC (811, 815, 816) and the direct
    ' debit mark 6 (140); customer 6032's condition code is not numeric and its account not
    ' domestic, so neither is written and 140 is 9. Supplier 6031 gives its discount tiers and
    ' target (120, 122) beside the same codes.
    <Fact>
    Public Sub CustomersAndSupplierBecomeMasterRecordsBehindTheLicenceCheck()
        Dim oClientInfo = goSession(sClientID)
        Dim lDivisionNr = oClientInfo.oClientProperties.lDivisionNr
        Dim sPath = Path.Combine(Path.GetTempPath(), "dtv" & Guid.NewGuid().ToString("N"))
        Dim asClean = {"DELETE FROM tdTransferAccountingSettings WHERE Setting IN ('Application','AccountNumberLength','AccountNumberTransform') AND DivisionNr=" & lDivisionNr,
            "DELETE FROM tdBankData WHERE CustomerID IN (6000031,6000032)",
            "DELETE FROM tdBankDataS WHERE SupplierID=6000031", "DELETE FROM tdCustomers WHERE CustomerID IN (6000031,6000032)",
            "DELETE FROM tdSuppliers WHERE SupplierID=6000031", "DELETE FROM tdAddresses WHERE AddressID BETWEEN 6000031 AND 6000033",
            "DELETE FROM tdPaymentConditions WHERE ConditionID BETWEEN 6000031 AND 6000033", "DELETE FROM tdCountries WHERE CountryID='C60'"}
        For Each sSql In asClean.Concat({
            "INSERT INTO tdTransferAccountingSettings (DivisionNr,Setting,SettingValue) VALUES (" & lDivisionNr & ",'Application','5'), (" &
                lDivisionNr & ",'AccountNumberLength','5'), (" & lDivisionNr & ",'AccountNumberTransform','1')",
            "INSERT INTO tdCountries (CountryID, ExternalID) VALUES ('C60', 'DE')",
            "INSERT INTO tdPaymentConditions (ConditionID, ConditionDesc, ExternalID, CashDiscountDuration1, CashDiscountPercent1, PaymentTarget) VALUES " &
                "(6000031, '30 Tage 60', '12', 0, 0, 30), (6000032, 'Vorkasse 60', 'VK', 0, 0, 0), (6000033, '14 Tage 2 % 60', '12', 14, 2, 30)",
            "INSERT INTO tdAddresses (AddressID, Name1, City) VALUES (6000031, 'Kunde 60 A', 'Köln'), (6000032, 'Kunde 60 B', 'Bonn'), (6000033, 'Lieferant 60', 'Trier')",
            "INSERT INTO tdCustomers (CustomerID, AddressID, CustomerNumber, PaymentConditions) VALUES (6000031, 6000031, '6031', 6000031), (6000032, 6000032, '6032', 6000032)",
            "INSERT INTO tdSuppliers (SupplierID, AddressID, SupplierNumber, PaymentConditions) VALUES (6000031, 6000033, '6031', 6000033)",
            "INSERT INTO tdBankData (BankDataID, CustomerID, BankAccountNumber, BankNumber, BankIBAN, BankBIC, BankCountry, DefaultBank) VALUES " &
                "(6000031, 6000031, '532013000', '370 400 44', 'DE89 3704 0044 0532 0130 00', 'COBADEFFXXX', 'C60', -1), " &
                "(6000032, 6000032, 'AT61 1904 3002 3457 3201', '', 'AT611904300234573201', 'BKAUATWW', 'AT', 0)",
            "INSERT INTO tdBankDataS (BankDataID, SupplierID, BankAccountNumber, BankNumber, BankIBAN, BankBIC, BankCountry) VALUES " &
                "(6000031, 6000031, '532013000', '37040044', 'DE89370400440532013000', 'COBADEFFXXX', 'C60')"})
            DataMethods2.glDBExecute(oClientInfo, sSql)
        Next
        Try
            Dim oInterface = AccTransfer.goGetInterface(oClientInfo, lDivisionNr)
            Dim oTransfer As Object = oInterface.goInitTransfer(oClientInfo, lDivisionNr)
            Dim oProperties As New dorrador.Sys.Tools.DynamicObject
            oProperties.Prop("TransferType") = 5
            Assert.False(oInterface.gbStartTransfer(oClientInfo, oTransfer, oProperties, True))
            Assert.Contains("Lizenz für die Datev-Schnittstelle", oClientInfo.oErrors.sErrText())

            Dim oWrite = CType(oTransfer, dorrador.BusinessTasks.OpenItems.TransferAccounting.Dtv.clsTransfer).oWrite
            Assert.Equal(0, oWrite.Open("Datev-OPOS-ST-OBE", "", sPath, 2, 99999))
            Dim sExternalID As String = ""
            Assert.True(oInterface.gbTransferCustomer(oClientInfo, oTransfer, 6000031, sExternalID))
            Assert.True(oInterface.gbTransferCustomer(oClientInfo, oTransfer, 6000032, sExternalID))
            Assert.True(oInterface.gbTransferSupplier(oClientInfo, oTransfer, 6000031, sExternalID))
            oWrite.Close()

            Dim sFile = String.Join("|", File.ReadAllLines(Path.Combine(sPath, "Datev-OPOS-ST-OBE.txt")).Select(Function(s) s.Replace("Datev-Stammsatz;Kennziffer=", "").Replace(";Wert=", "=")))
            Dim asRecords = sFile.Split({"101=1|"}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Equal(3, asRecords.Length)
            Assert.StartsWith("102=16031|103=Kunde 60 A|", asRecords(0))
            Assert.Contains("|123=12|132=532013000|133=37040044|811=DE|815=DE89370400440532013000|816=COBADEFFXXX|140=6", asRecords(0))
            Assert.StartsWith("102=16032|103=Kunde 60 B|", asRecords(1))
            Assert.DoesNotContain("123=", asRecords(1))
            Assert.DoesNotContain("811=", asRecords(1))
            Assert.EndsWith("|140=9|", asRecords(1))
            Assert.StartsWith("102=76031|103=Lieferant 60|", asRecords(2))
            Assert.Contains("|120=1420|122=030|123=12|132=532013000|133=37040044|811=DE|815=DE89370400440532013000|816=COBADEFFXXX", asRecords(2))
        Finally
            For Each sSql In asClean
                DataMethods2.glDBExecute(oClientInfo, sSql)
            Next
            If Directory.Exists(sPath) Then Directory.Delete(sPath, True)
        End Try
    End Sub

End Class
