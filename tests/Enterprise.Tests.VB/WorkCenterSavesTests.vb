Imports System.IO
Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.Manufacturing.WorkCenters
Imports dorrador.BusinessTasks.Manufacturing.Workprocesses

' 051 Workcenter's save and 052's copy of a work process (Functions.mlCopyWorkprocess), with the
' table definitions of the web start (web/ie50/manufacturing/basedata); no page of the repository
' calls them, so they are run directly.
Public Class WorkCenterSavesTests

    ''' <summary>
    ''' This ID must name a session row in tsClients, because goSession refreshes that row and loads
    ''' it.
    ''' </summary>
    Private Const sClientID As String = "wf00000000-0000-0000-0000-000000000001"

    Private Shared Function moSession() As ClientInfo
        Dim oClientInfo = goSession(sClientID)
        ' The path runs four directories up from the test's output directory and then into "web",
        ' so file lookups relative to sAppPath reach the web start.
        oClientInfo.sAppPath = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "web"))
        Return oClientInfo
    End Function

    ' A new work center gets a resource of the type "Arbeitsplatz" named after its number and name;
    ' a change of a loaded one is written to its row.
    <Fact>
    Public Sub NewWorkCentersGetTheirResourceAndAChangeIsWritten()
        Dim oClientInfo = moSession()
        ' Resources are deleted before work centers, because their subquery finds them through
        ' tdWorkcenters. The reverse order would leave the resources unreachable. This cleanup at
        ' the start also removes leftovers from an earlier run that failed before its own cleanup.
        DataMethods2.glDBDelete(oClientInfo, "tdResources", "ResourceID IN (SELECT ResourceID FROM tdWorkcenters WHERE WorkCenterNumber LIKE 'AP35-%')")
        DataMethods2.glDBDelete(oClientInfo, "tdWorkcenters", "WorkCenterNumber LIKE 'AP35-%'")
        Dim alIDs As New List(Of Integer)
        ' Two work centers are saved so the test can show that each new one gets its own ID.
        For Each sNo In {"1", "2"}
            Dim oWorkcenter As New Workcenter
            Assert.True(oWorkcenter.gbNew(oClientInfo))
            oWorkcenter.oMember.Prop("WorkCenterNumber") = "AP35-" & sNo
            oWorkcenter.oMember.Prop("Name1") = "Fräse " & sNo
            ' The message argument puts the session's error text into the failure report.
            Assert.True(oWorkcenter.gbSave(oClientInfo), oClientInfo.oErrors.sErrText())
            alIDs.Add(oWorkcenter.lWorkcenterID)
            Dim lResourceID = DataMethods.glGetDBValue(oClientInfo, "ResourceID", "tdWorkcenters", "WorkcenterID=" & oWorkcenter.lWorkcenterID)
            ' The description is number, " - ", name; for "1" that is "AP35-1 - Fräse 1".
            Assert.Equal("AP35-" & sNo & " - Fräse " & sNo, DataMethods.gsGetDBValue(oClientInfo, "ResourceDesc", "tdResources", "ResourceID=" & lResourceID))
            ' The creation user is taken from the session, which is expected to be "ADM".
            Assert.Equal("ADM", DataMethods.gsGetDBValue(oClientInfo, "CreationUser", "tdWorkcenters", "WorkcenterID=" & oWorkcenter.lWorkcenterID))
        Next
        Assert.NotEqual(alIDs(0), alIDs(1))

        Dim oLoaded As New Workcenter
        ' The first work center is loaded by its ID, and only Name2 is changed on the loaded copy.
        Assert.True(oLoaded.gbLoad(oClientInfo, alIDs(0)))
        oLoaded.oMember.Prop("Name2") = "Halle 2"
        Assert.True(oLoaded.gbSave(oClientInfo), oClientInfo.oErrors.sErrText())
        Assert.Equal("Halle 2", DataMethods.gsGetDBValue(oClientInfo, "Name2", "tdWorkcenters", "WorkcenterID=" & alIDs(0)))
        ' The cleanup is repeated at the end in the same order. It is skipped if an assertion
        ' fails first.
        DataMethods2.glDBDelete(oClientInfo, "tdResources", "ResourceID IN (SELECT ResourceID FROM tdWorkcenters WHERE WorkCenterNumber LIKE 'AP35-%')")
        DataMethods2.glDBDelete(oClientInfo, "tdWorkcenters", "WorkCenterNumber LIKE 'AP35-%'")
    End Sub

    ' A save the database refuses (a group name longer than its column) keeps the other changes
    ' for the next save.
    <Fact>
    Public Sub ChangesOfARefusedSaveAreWrittenByTheNextSave()
        Dim oClientInfo = moSession()
        DataMethods2.glDBDelete(oClientInfo, "tdResources", "ResourceID IN (SELECT ResourceID FROM tdWorkcenters WHERE WorkCenterNumber='AP35-3')")
        DataMethods2.glDBDelete(oClientInfo, "tdWorkcenters", "WorkCenterNumber='AP35-3'")
        Dim oWorkcenter As New Workcenter
        Assert.True(oWorkcenter.gbNew(oClientInfo))
        oWorkcenter.oMember.Prop("WorkCenterNumber") = "AP35-3"
        Assert.True(oWorkcenter.gbSave(oClientInfo), oClientInfo.oErrors.sErrText())

        oWorkcenter.oMember.Prop("Name2") = "Halle 3"
        ' Sixty characters are enough for the database to refuse the row, so the save fails while
        ' Name2 is still pending.
        oWorkcenter.oMember.Prop("WorkCenterGroupName") = New String("G"c, 60)
        Assert.False(oWorkcenter.gbSave(oClientInfo))
        ' Name2 is not set again. The Name2 read that follows therefore shows that the change made
        ' before the refused save was kept and written now.
        oWorkcenter.oMember.Prop("WorkCenterGroupName") = "Fräsen"
        Assert.True(oWorkcenter.gbSave(oClientInfo), oClientInfo.oErrors.sErrText())
        Assert.Equal("Halle 3", DataMethods.gsGetDBValue(oClientInfo, "Name2", "tdWorkcenters", "WorkcenterID=" & oWorkcenter.lWorkcenterID))
        DataMethods2.glDBDelete(oClientInfo, "tdResources", "ResourceID IN (SELECT ResourceID FROM tdWorkcenters WHERE WorkCenterNumber='AP35-3')")
        DataMethods2.glDBDelete(oClientInfo, "tdWorkcenters", "WorkCenterNumber='AP35-3'")
    End Sub

    ' A copy names its source (a template none) and takes the source's costs and an external
    ' production row of its own.
    <Fact>
    Public Sub CopiedWorkProcessTakesTheCostsOfItsSource()
        Dim oClientInfo = moSession()
        ' The filter matches every process numbered 'AG-35': the source and every copy made from
        ' it.
        Dim sCopies = "WorkProcessID IN (SELECT WorkProcessID FROM tdWorkProcesses WHERE WorkProcessNumber='AG-35')"
        ' Cost rows and external production rows go first, because the filter reaches them through
        ' tdWorkProcesses; the process rows are deleted last.
        For Each sTable In {"tdWorkProcessCosts", "tdWorkProcessExternalProduction", "tdWorkProcesses"}
            DataMethods2.glDBDelete(oClientInfo, sTable, sCopies)
        Next
        ' The source gets the fixed ID 3500001, which the copies are later checked against and
        ' excluded by.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWorkProcesses (WorkProcessID, WorkProcessNumber, Name1, WorkCenterID) VALUES (3500001, 'AG-35', 'Fräsen 35', 9361)")
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWorkProcessCosts (WorkProcessCostID, WorkProcessID, CostTypeID, CostValue) VALUES (3500001, 3500001, 9381, 2.5)")

        ' With False, the result is a named copy; its ID is returned, and a value above 0 means it
        ' succeeded.
        Dim lCopy = Functions.mlCopyWorkprocess(oClientInfo, 3500001, "Fräsen Kopie", False)
        Assert.True(lCopy > 0, oClientInfo.oErrors.sErrText())
        Assert.Equal("Fräsen Kopie", DataMethods.gsGetDBValue(oClientInfo, "Name1", "tdWorkProcesses", "WorkProcessID=" & lCopy))
        Assert.Equal(9361, DataMethods.glGetDBValue(oClientInfo, "WorkCenterID", "tdWorkProcesses", "WorkProcessID=" & lCopy))
        Assert.Equal(3500001, DataMethods.glGetDBValue(oClientInfo, "RefTemplateID", "tdWorkProcesses", "WorkProcessID=" & lCopy))
        ' The 2.5D literal compares as Decimal, matching the type that gcGetDBValue returns.
        Assert.Equal(2.5D, DataMethods.gcGetDBValue(oClientInfo, "CostValue", "tdWorkProcessCosts", "WorkProcessID=" & lCopy & " AND CostTypeID=9381"))
        ' The source has no external production row, so this row was created by the copy itself.
        Assert.True(DataMethods.gbDBExists(oClientInfo, "WorkProcessID", "tdWorkProcessExternalProduction", "WorkProcessID=" & lCopy))

        ' With True and an empty name, the template keeps the source's name "Fräsen 35".
        Dim lTemplate = Functions.mlCopyWorkprocess(oClientInfo, 3500001, "", True)
        Assert.Equal("Fräsen 35", DataMethods.gsGetDBValue(oClientInfo, "Name1", "tdWorkProcesses", "WorkProcessID=" & lTemplate))
        ' IsTemplate is stored as -1, the integer value of Visual Basic's True.
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "IsTemplate", "tdWorkProcesses", "WorkProcessID=" & lTemplate))
        Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "RefTemplateID", "tdWorkProcesses", "WorkProcessID=" & lTemplate, 9))
        ' The count of 2 is the copy plus the template, each with its own cost row for 9381. The
        ' source's row is excluded, and both copies match the 'AG-35' filter, so they keep the
        ' source's number.
        Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdWorkProcessCosts", "CostTypeID=9381 AND " & sCopies & " AND WorkProcessID<>3500001"))
        For Each sTable In {"tdWorkProcessCosts", "tdWorkProcessExternalProduction", "tdWorkProcesses"}
            DataMethods2.glDBDelete(oClientInfo, sTable, sCopies)
        Next
    End Sub

End Class
