Imports System.Data
Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.Sys.DataConnection
Imports dorrador.BusinessTasks.Resources

' 121 dorrador.BusinessTasks.Resources, 051 Manufacturing.WorkCenters and 052 Manufacturing.Workprocesses on the database that
' db/setup.sh prepares (their section in db/schema.sql), from the session a successful login leaves.
Public Class ResourcesTests

    Private Const sClientID As String = "wf00000000-0000-0000-0000-000000000001"

    <Fact>
    Public Sub PlanningBooksAllocationsAndRefusesOverlaps()
        Dim oClientInfo = goSession(sClientID)
        Dim dtDay As New Date(2031, 3, 4)
        Dim lPlanningID = ToolFunctions.glCreatePlanning(oClientInfo, "Montage", 0, -1, dtDay.AddHours(8), dtDay.AddHours(16))
        Assert.True(lPlanningID > 0)

        Assert.Equal(1, ToolFunctions.glAddPlanningAllocation(oClientInfo, lPlanningID, 7, dtDay.AddHours(8), dtDay.AddHours(10)))
        ' Touching ends do not collide; an overlap is refused with 0 and a message.
        Assert.Equal(2, ToolFunctions.glAddPlanningAllocation(oClientInfo, lPlanningID, 7, dtDay.AddHours(10), dtDay.AddHours(12)))
        Assert.Equal(0, ToolFunctions.glAddPlanningAllocation(oClientInfo, lPlanningID, 7, dtDay.AddHours(9), dtDay.AddHours(11)))
        Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdResourcePlanningAllocation", "PlanningID=" & lPlanningID))

        Dim oPlanning As New Planning
        Assert.True(oPlanning.bInit(oClientInfo, lPlanningID))
        Assert.Equal("Montage", DataMethods.gsGetDBValue(oClientInfo, "PlanningDesc", "tdResourcePlannings", "PlanningID=" & lPlanningID, ""))
    End Sub

    <Fact>
    Public Sub MovingAllAllocationsOfAPlanShiftsEachFromItsOwnStart()
        Dim oClientInfo = goSession(sClientID)
        Dim dtDay As New Date(2031, 3, 11)
        Dim lPlanningID = ToolFunctions.glCreatePlanning(oClientInfo, "Verschieben", 0, -1, dtDay.AddHours(8), dtDay.AddHours(16))
        Assert.Equal(1, ToolFunctions.glAddPlanningAllocation(oClientInfo, lPlanningID, 7, dtDay.AddHours(8), dtDay.AddHours(9)))
        Assert.Equal(2, ToolFunctions.glAddPlanningAllocation(oClientInfo, lPlanningID, 7, dtDay.AddHours(10), dtDay.AddHours(11)))

        Dim oPlanning As New Planning
        Assert.True(oPlanning.bInit(oClientInfo, lPlanningID))
        Assert.True(oPlanning.bMovePlanningAllocation(-1, 3600))
        Assert.Equal(dtDay.AddHours(9), DataMethods.gdtGetDBValue(oClientInfo, "FromTime", "tdResourcePlanningAllocation", "PlanningID=" & lPlanningID & " AND PlanningAllocationID=1"))
        Assert.Equal(dtDay.AddHours(11), DataMethods.gdtGetDBValue(oClientInfo, "FromTime", "tdResourcePlanningAllocation", "PlanningID=" & lPlanningID & " AND PlanningAllocationID=2"))
    End Sub

    <Fact>
    Public Sub WorkProcessUsageListsTheComponentPositions()
        Dim oClientInfo = goSession(sClientID)
        Assert.Equal("930101$!$Gehäuse", dorrador.BusinessTasks.Manufacturing.Workprocesses.Functions.msCheckWorkProcessUsage(oClientInfo, 9351))
        Assert.Equal("", dorrador.BusinessTasks.Manufacturing.Workprocesses.Functions.msCheckWorkProcessUsage(oClientInfo, 9352))
    End Sub

    <Fact>
    Public Sub WorkcenterLoadsItsRowAndMissesAnUnknownOne()
        Dim oClientInfo = goSession(sClientID)
        Dim oWorkcenter As New dorrador.BusinessTasks.Manufacturing.WorkCenters.Workcenter
        Assert.True(oWorkcenter.gbLoad(oClientInfo, 9361))
        Assert.Equal("Drehbank", oWorkcenter.oMember.sProp("Name1"))
        Assert.Equal(7, oWorkcenter.oMember.lProp("ResourceID"))
        Assert.False(oWorkcenter.gbLoad(oClientInfo, 9362))
    End Sub

End Class
