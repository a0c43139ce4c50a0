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

End Class
