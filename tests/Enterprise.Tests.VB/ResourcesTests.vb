Imports System.Data
Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.Sys.DataConnection
Imports dorrador.BusinessTasks.Resources

' 121 dorrador.BusinessTasks.Resources, 051 Manufacturing.WorkCenters and 052 Manufacturing.Workprocesses on the database that
' db/setup.sh prepares (their section in db/schema.sql), from the session a successful login leaves.
Public Class ResourcesTests

    ''' <summary>
    ''' Every test opens its session from this one client ID, so all of them share one database.
    ''' </summary>
    Private Const sClientID As String = "wf00000000-0000-0000-0000-000000000001"

    <Fact>
    Public Sub PlanningBooksAllocationsAndRefusesOverlaps()
        Dim oClientInfo = goSession(sClientID)
        Dim dtDay As New Date(2031, 3, 4)
        ' The planning spans 08:00 to 16:00 on that day. A positive ID means a new row was
        ' created; later calls read it back by this ID.
        Dim lPlanningID = ToolFunctions.glCreatePlanning(oClientInfo, "Montage", 0, -1, dtDay.AddHours(8), dtDay.AddHours(16))
        Assert.True(lPlanningID > 0)

        ' Allocation numbers count up per plan from 1, and the call returns the new number.
        Assert.Equal(1, ToolFunctions.glAddPlanningAllocation(oClientInfo, lPlanningID, 7, dtDay.AddHours(8), dtDay.AddHours(10)))
        ' Touching ends do not collide; an overlap is refused with 0 and a message.
        Assert.Equal(2, ToolFunctions.glAddPlanningAllocation(oClientInfo, lPlanningID, 7, dtDay.AddHours(10), dtDay.AddHours(12)))
        ' 09:00-11:00 overlaps both 08:00-10:00 and 10:00-12:00, so the call returns 0 instead of
        ' a number.
        Assert.Equal(0, ToolFunctions.glAddPlanningAllocation(oClientInfo, lPlanningID, 7, dtDay.AddHours(9), dtDay.AddHours(11)))
        ' The count stays at 2, which shows the refused allocation was never written.
        Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdResourcePlanningAllocation", "PlanningID=" & lPlanningID))

        Dim oPlanning As New Planning
        ' bInit must succeed before the Planning object is used for the plan with this ID.
        Assert.True(oPlanning.bInit(oClientInfo, lPlanningID))
        Assert.Equal("Montage", DataMethods.gsGetDBValue(oClientInfo, "PlanningDesc", "tdResourcePlannings", "PlanningID=" & lPlanningID, ""))
    End Sub

    ' The plan's description is text: its signs show as written in the plan's info column.
    <Fact>
    Public Sub PlanInfoShowsThePlanDescriptionAsText()
        Dim oClientInfo = goSession(sClientID)
        Dim dtDay As New Date(2031, 3, 11)
        ' The ampersand in the description is what the HTML check below depends on.
        Dim lPlanningID = ToolFunctions.glCreatePlanning(oClientInfo, "Montage & Service", 0, -1, dtDay.AddHours(8), dtDay.AddHours(16))
        Assert.Equal(1, ToolFunctions.glAddPlanningAllocation(oClientInfo, lPlanningID, 7, dtDay.AddHours(8), dtDay.AddHours(10)))

        Dim oPlanning As New Planning
        Assert.True(oPlanning.bInit(oClientInfo, lPlanningID))
        ' The HTML must show "&" as "&amp;" inside a nobr element. With raw text the markup would
        ' break and the Contains check would fail.
        Assert.Contains("<nobr>Montage &amp; Service</nobr>", oPlanning.sPlanInfoHTML(oClientInfo, False, "", dtDay, dtDay, ToolFunctions.wfEnumViewInterval.day, CStr(lPlanningID)))
    End Sub

    ''' <summary>
    ''' Removes every row keyed on 12100001 in the resource, type, time model, entry, member and
    ''' allocation tables. Tests call it before inserting, so rows left by an aborted run cannot
    ''' collide with the fixed IDs, and again in Finally.
    ''' </summary>
    Private Shared Sub mRemoveResources(oClientInfo As ClientInfo)
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdResources WHERE ResourceID=12100001")
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdResourceTypes WHERE ResourceTypeID=12100001")
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdTimeModelEntries WHERE TimeModelID=12100001")
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdTimeModels WHERE TimeModelID=12100001")
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdResourceMembers WHERE ResourceID=12100001")
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdResourceAllocation WHERE ResourceID=12100001")
    End Sub

    <Fact>
    Public Sub AvailableAmountOfAnIntervalCountsTheWorkingTimeOfItsLastDay()
        Dim oClientInfo = goSession(sClientID)
        mRemoveResources(oClientInfo)
        Try
            ' Working time 08:00-12:00 and 13:00-16:00 on every day, counted in seconds.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdResourceTypes (ResourceTypeID, ResourceTypeDesc, Unit) VALUES (12100001, 'Monteur 121', 's')")
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdTimeModels (TimeModelID, TimeModelDesc) VALUES (12100001, 'Zwei Schichten 121')")
            ' Each weekday IsDay 1 to 7 gets two entries. The IDs 12100001-12100007 and
            ' 12100011-12100017 never clash. The date 1899-12-30 is the OLE Automation zero date,
            ' so only the time of day counts.
            For lDay = 1 To 7
                DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdTimeModelEntries (TimeModelEntryID, TimeModelID, IsDay, Available, FromTime, ToTime) VALUES (" &
                    (12100000 + lDay) & ", 12100001, " & lDay & ", -1, '1899-12-30 08:00', '1899-12-30 12:00'), (" &
                    (12100010 + lDay) & ", 12100001, " & lDay & ", -1, '1899-12-30 13:00', '1899-12-30 16:00')")
            Next
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdResources (ResourceID, ResourceTypeID, TimeModelID, ResourceDesc) VALUES (12100001, 12100001, 12100001, 'Monteur 121')")
            ' Tuesday 14:00 to Wednesday 18:00: 2 hours on Tuesday and all 7 hours of Wednesday.
            Dim dtDay As New Date(2031, 3, 4)
            ' The interval is Tuesday 14:00-16:00, which is 2 hours, plus Wednesday 08:00-12:00
            ' and 13:00-16:00, which is 7 hours. Wednesday 16:00-18:00 lies outside the working
            ' time. That gives 9 hours × 3600 = 32400, in the seconds unit given for the resource
            ' type.
            Assert.Equal(9D * 3600, ToolFunctions.gdGetAvailableAmountInIntervall(oClientInfo, 12100001, dtDay.AddHours(14), dtDay.AddDays(1).AddHours(18)))
        Finally
            ' Runs even when the assertion throws, so the fixed IDs are free for the next test.
            mRemoveResources(oClientInfo)
        End Try
    End Sub

    <Fact>
    Public Sub MovingAllAllocationsOfAPlanShiftsEachFromItsOwnStart()
        Dim oClientInfo = goSession(sClientID)
        Dim dtDay As New Date(2031, 3, 11)
        ' Both allocations below are on the same resource with a gap between them, so a shift that
        ' set both to one start would show.
        Dim lPlanningID = ToolFunctions.glCreatePlanning(oClientInfo, "Verschieben", 0, -1, dtDay.AddHours(8), dtDay.AddHours(16))
        Assert.Equal(1, ToolFunctions.glAddPlanningAllocation(oClientInfo, lPlanningID, 7, dtDay.AddHours(8), dtDay.AddHours(9)))
        Assert.Equal(2, ToolFunctions.glAddPlanningAllocation(oClientInfo, lPlanningID, 7, dtDay.AddHours(10), dtDay.AddHours(11)))

        Dim oPlanning As New Planning
        Assert.True(oPlanning.bInit(oClientInfo, lPlanningID))
        ' The first argument, -1, selects all allocations of the plan, and 3600 is the shift in
        ' seconds, one hour.
        Assert.True(oPlanning.bMovePlanningAllocation(-1, 3600))
        ' Allocation 1 moves from 08:00 to 09:00 and allocation 2 from 10:00 to 11:00. Each keeps
        ' its own start plus one hour.
        Assert.Equal(dtDay.AddHours(9), DataMethods.gdtGetDBValue(oClientInfo, "FromTime", "tdResourcePlanningAllocation", "PlanningID=" & lPlanningID & " AND PlanningAllocationID=1"))
        Assert.Equal(dtDay.AddHours(11), DataMethods.gdtGetDBValue(oClientInfo, "FromTime", "tdResourcePlanningAllocation", "PlanningID=" & lPlanningID & " AND PlanningAllocationID=2"))
    End Sub

    ' Resource 12100001 of type 12100001 works 08:00-16:00 on every day (time model 12100001).
    Private Shared Sub mAddDayShiftResource(oClientInfo As ClientInfo)
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdResourceTypes (ResourceTypeID, ResourceTypeDesc, Unit) VALUES (12100001, 'Monteur 121', 's')")
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdTimeModels (TimeModelID, TimeModelDesc) VALUES (12100001, 'Tagschicht 121')")
        For lDay = 1 To 7
            ' One entry per weekday from 08:00 to 16:00 gives 8 hours of capacity a day.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdTimeModelEntries (TimeModelEntryID, TimeModelID, IsDay, Available, FromTime, ToTime) VALUES (" &
                (12100000 + lDay) & ", 12100001, " & lDay & ", -1, '1899-12-30 08:00', '1899-12-30 16:00')")
        Next
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdResources (ResourceID, ResourceTypeID, TimeModelID, ResourceDesc) VALUES (12100001, 12100001, 12100001, 'Monteur 121')")
    End Sub

    ' A full rebuild of another plan's bookings than the one the planning was loaded with deletes
    ' that plan's old bookings first, so a second rebuild leaves one booking, not two.
    <Fact>
    Public Sub RebuildingTheBookingsOfAPlanReplacesItsOldBookings()
        Dim oClientInfo = goSession(sClientID)
        mRemoveResources(oClientInfo)
        Dim dtDay As New Date(2031, 3, 4)
        ' Two plans are created. The Planning object is loaded with the first, while the bookings
        ' are rebuilt for the second.
        Dim lPlanningID = ToolFunctions.glCreatePlanning(oClientInfo, "Laden 121", 0, -1, dtDay.AddHours(8), dtDay.AddHours(16))
        Dim lOtherPlanningID = ToolFunctions.glCreatePlanning(oClientInfo, "Umbau 121", 0, -1, dtDay.AddHours(8), dtDay.AddHours(16))
        Try
            mAddDayShiftResource(oClientInfo)
            ' The amount "7200" is the two hours from 08:00 to 10:00 in seconds.
            Assert.Equal(1, ToolFunctions.glAddPlanningAllocation(oClientInfo, lOtherPlanningID, 12100001, dtDay.AddHours(8), dtDay.AddHours(10), "", "7200"))

            Dim oPlanning As New Planning
            Assert.True(oPlanning.bInit(oClientInfo, lPlanningID))
            ' The same transfer runs twice. Without the delete step the second call would add a
            ' duplicate booking and the count below would be 2.
            Assert.True(oPlanning.bTransferToAlloc(oClientInfo, lOtherPlanningID, -1, 0, False, False, False))
            Assert.True(oPlanning.bTransferToAlloc(oClientInfo, lOtherPlanningID, -1, 0, False, False, False))
            ' Exactly one booking remains for the other plan after two rebuilds.
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdResourceAllocation", "AllocationPlanID=" & lOtherPlanningID))
        Finally
            ' Deletes the bookings of both plans by their plan IDs before the resource rows are
            ' removed.
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdResourceAllocation WHERE AllocationPlanID IN (" & lPlanningID & "," & lOtherPlanningID & ")")
            mRemoveResources(oClientInfo)
        End Try
    End Sub

    ' A copied plan keeps its allocations, an amount with decimals as well.
    <Fact>
    Public Sub CopyingAPlanKeepsAnAmountWithDecimals()
        Dim oClientInfo = goSession(sClientID)
        Dim dtDay As New Date(2031, 3, 18)
        Dim lPlanningID = ToolFunctions.glCreatePlanning(oClientInfo, "Vorlage 121", 0, -1, dtDay.AddHours(8), dtDay.AddHours(16))
        ' The amount is given as the string "1.5", which has a fractional part.
        Assert.Equal(1, ToolFunctions.glAddPlanningAllocation(oClientInfo, lPlanningID, 7, dtDay.AddHours(8), dtDay.AddHours(10), "", "1.5"))

        Dim oPlanning As New Planning
        Assert.True(oPlanning.bInit(oClientInfo, lPlanningID))
        ' The copy gets a new plan ID, and its allocations are then read through that ID.
        Dim lCopyID = oPlanning.lCopyToNewPlan("Kopie 121")
        ' The copied amount must still be 1.5, not rounded to a whole number.
        Assert.Equal(1.5D, DataMethods.gcGetDBValue(oClientInfo, "Amount", "tdResourcePlanningAllocation", "PlanningID=" & lCopyID & " AND ResourceID=7"))
    End Sub

    ' The short board of several plans has one row per resource and plan: a resource with two
    ' allocations in a plan gets one row, and the same resource in the next plan a row of its own.
    <Fact>
    Public Sub ShortBoardOfSeveralPlansHasOneRowPerResourceAndPlan()
        Dim oClientInfo = goSession(sClientID)
        Dim dtDay As New Date(2031, 3, 25)
        Dim lPlanningID = ToolFunctions.glCreatePlanning(oClientInfo, "Montage 121a", 0, -1, dtDay.AddHours(8), dtDay.AddHours(16))
        Dim lNextPlanningID = ToolFunctions.glCreatePlanning(oClientInfo, "Montage 121b", 0, -1, dtDay.AddHours(8), dtDay.AddHours(16))
        Assert.Equal(1, ToolFunctions.glAddPlanningAllocation(oClientInfo, lPlanningID, 7, dtDay.AddHours(8), dtDay.AddHours(9)))
        ' Resource 7 has two allocations in the first plan, numbers 1 and 3, with resource 8
        ' between them.
        Assert.Equal(2, ToolFunctions.glAddPlanningAllocation(oClientInfo, lPlanningID, 8, dtDay.AddHours(9), dtDay.AddHours(10)))
        Assert.Equal(3, ToolFunctions.glAddPlanningAllocation(oClientInfo, lPlanningID, 7, dtDay.AddHours(10), dtDay.AddHours(11)))
        Assert.Equal(1, ToolFunctions.glAddPlanningAllocation(oClientInfo, lNextPlanningID, 7, dtDay.AddHours(8), dtDay.AddHours(9)))

        Dim oPlanning As New Planning
        Assert.True(oPlanning.bInit(oClientInfo, lPlanningID))
        ' The last argument lists both plan IDs separated by a comma, so the board covers the two
        ' plans.
        Dim sHTML = oPlanning.sPlanCompleteHTML(oClientInfo, True, "", dtDay, dtDay, ToolFunctions.wfEnumViewInterval.day, lPlanningID & "," & lNextPlanningID)
        Dim sRow = "mOnResourcePlanClick(7," & lPlanningID & ")"
        ' Counts occurrences by how much the HTML shrinks when the pattern is removed. For
        ' example, two copies of a 25-character pattern shorten it by 50, and 50 \ 25 = 2. Here
        ' the expected count is 1.
        Assert.Equal(1, (sHTML.Length - sHTML.Replace(sRow, "").Length) \ sRow.Length)
        ' The same resource in the second plan must get its own row with that plan's ID.
        Assert.Contains("mOnResourcePlanClick(7," & lNextPlanningID & ")", sHTML)
    End Sub

    ' The tree of another plan than the one the planning was loaded with shows that plan's
    ' allocation and its state.
    <Fact>
    Public Sub TreeOfAnotherPlanShowsItsAllocationAndState()
        Dim oClientInfo = goSession(sClientID)
        mRemoveResources(oClientInfo)
        Dim dtDay As New Date(2031, 4, 1)
        Dim lPlanningID = ToolFunctions.glCreatePlanning(oClientInfo, "Baum 121a", 0, -1, dtDay.AddHours(8), dtDay.AddHours(16))
        Dim lOtherPlanningID = ToolFunctions.glCreatePlanning(oClientInfo, "Baum 121b", 0, -1, dtDay.AddHours(8), dtDay.AddHours(16))
        Try
            ' This resource has no type or time model, which is enough for the tree.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdResources (ResourceID, ResourceDesc) VALUES (12100001, 'Monteur 121')")
            Assert.Equal(1, ToolFunctions.glAddPlanningAllocation(oClientInfo, lPlanningID, 12100001, dtDay.AddHours(8), dtDay.AddHours(9)))
            Assert.Equal(1, ToolFunctions.glAddPlanningAllocation(oClientInfo, lOtherPlanningID, 12100001, dtDay.AddHours(13), dtDay.AddHours(14)))
            ' Only the other plan's allocation gets State 1.
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdResourcePlanningAllocation SET State=1 WHERE PlanningID=" & lOtherPlanningID)

            Dim oPlanning As New Planning
            Assert.True(oPlanning.bInit(oClientInfo, lPlanningID))
            ' The tree is asked for the other plan, not the plan given to bInit.
            Dim sXML = oPlanning.sGetTreeXML(oClientInfo, lOtherPlanningID)
            ' 13:00 is the start of the other plan's allocation. The loaded plan's own allocation
            ' starts at 08:00.
            Assert.Contains("13:00:00", sXML)
            ' The done image is expected for the State 1 set above.
            Assert.Contains("button_done.gif", sXML)
        Finally
            mRemoveResources(oClientInfo)
        End Try
    End Sub

    ' The bar of the other plans' time is measured against the capacity: 10 hours of other
    ' plans on an 8-hour day are overbooked (79 - 2 pixels), whatever this plan books.
    <Fact>
    Public Sub OtherPlansBarIsOverbookedByItsOwnTime()
        Dim oClientInfo = goSession(sClientID)
        mRemoveResources(oClientInfo)
        Try
            mAddDayShiftResource(oClientInfo)
            ' Plan 12100001 books 7200 seconds, which is 2 hours. Plan 12100002 books 36000
            ' seconds, which is 10 hours, on the same day.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdResourceAllocation (AllocationID, AllocationPlanID, ResourceID, AllocFrom, AllocTo, AllocAmount) VALUES " &
                "(12100001, 12100001, 12100001, '2031-04-01 08:00', '2031-04-01 10:00', 7200), (12100002, 12100002, 12100001, '2031-04-01 08:00', '2031-04-01 16:00', 36000)")

            Dim oResource As New Resource
            Assert.True(oResource.bInit(oClientInfo, 12100001))
            ' The last argument is plan 12100001, so only plan 12100002's 10 hours count as other
            ' plans. They exceed the 8 hours of the day shift and give the 77-pixel bar labelled
            ' 10,0.
            Assert.Contains("height:77px'>10,0</DIV>", oResource.gsGetResourceHTML(oClientInfo, New Date(2031, 4, 1), 80, 12100001))
        Finally
            mRemoveResources(oClientInfo)
        End Try
    End Sub

    ' An unavailable entry that covers a whole available entry removes it: 08-12, 13-14 and
    ' 15-17 less 12:30-14:30 leave 6 hours. One inside the first entry splits it and keeps
    ' the entries after it: the same day less 10-11 leaves 6 hours too.
    <Fact>
    Public Sub CoveredAvailableEntryLeavesTheDay()
        Dim oClientInfo = goSession(sClientID)
        mRemoveResources(oClientInfo)
        Try
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdTimeModels (TimeModelID, TimeModelDesc) VALUES (12100001, 'Pause 121')")
            ' Tuesday, IsDay 2: 4 + 1 + 2 = 7 hours. Removing 12:30-14:30 drops the whole
            ' 13:00-14:00 entry and leaves 6 hours. Wednesday, IsDay 3: removing 10:00-11:00
            ' splits 08:00-12:00 into 3 hours and keeps 1 + 2 hours, which is also 6. Entries with
            ' Available 0 are the unavailable ones.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdTimeModelEntries (TimeModelEntryID, TimeModelID, IsDay, Available, FromTime, ToTime) VALUES " &
                "(12100001, 12100001, 2, -1, '1899-12-30 08:00', '1899-12-30 12:00'), (12100002, 12100001, 2, -1, '1899-12-30 13:00', '1899-12-30 14:00'), " &
                "(12100003, 12100001, 2, -1, '1899-12-30 15:00', '1899-12-30 17:00'), (12100004, 12100001, 2, 0, '1899-12-30 12:30', '1899-12-30 14:30'), " &
                "(12100005, 12100001, 3, -1, '1899-12-30 08:00', '1899-12-30 12:00'), (12100006, 12100001, 3, -1, '1899-12-30 13:00', '1899-12-30 14:00'), " &
                "(12100007, 12100001, 3, -1, '1899-12-30 15:00', '1899-12-30 17:00'), (12100008, 12100001, 3, 0, '1899-12-30 10:00', '1899-12-30 11:00')")
            ' The result sums both days, 6 + 6 = 12 hours.
            Assert.Equal(12D, TimeModel.gdGetAvailablesOfTimeModel(oClientInfo, 12100001))
        Finally
            mRemoveResources(oClientInfo)
        End Try
    End Sub

    ' A member that does not exist yet is added with the default member type and keeps the
    ' description, amount and utilization given.
    <Fact>
    Public Sub UpdatingANewResourceMemberAddsItWithTheDefaultType()
        Dim oClientInfo = goSession(sClientID)
        mRemoveResources(oClientInfo)
        Try
            ' Resource 12100001 has just been removed, so member 7 does not exist yet.
            ' Description, amount and utilization are passed as strings.
            Assert.True(ToolFunctions.gbUpdateResMember(oClientInfo, 12100001, 7, "Helfer", "3", "50"))
            ' MemberType 0 is the default type the new member row must receive.
            Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "MemberType", "tdResourceMembers", "ResourceID=12100001 AND ResourceMemberID=7"))
        Finally
            mRemoveResources(oClientInfo)
        End Try
    End Sub

    <Fact>
    Public Sub WorkProcessUsageListsTheComponentPositions()
        Dim oClientInfo = goSession(sClientID)
        ' A used work process yields a position number and a text joined by the separator $!$.
        ' Process 9352 has no usage and yields an empty string.
        Assert.Equal("930101$!$Gehäuse", dorrador.BusinessTasks.Manufacturing.Workprocesses.Functions.msCheckWorkProcessUsage(oClientInfo, 9351))
        Assert.Equal("", dorrador.BusinessTasks.Manufacturing.Workprocesses.Functions.msCheckWorkProcessUsage(oClientInfo, 9352))
    End Sub

    <Fact>
    Public Sub WorkcenterLoadsItsRowAndMissesAnUnknownOne()
        Dim oClientInfo = goSession(sClientID)
        Dim oWorkcenter As New dorrador.BusinessTasks.Manufacturing.WorkCenters.Workcenter
        ' gbLoad returns True for an existing work center and fills oMember with its row.
        Assert.True(oWorkcenter.gbLoad(oClientInfo, 9361))
        Assert.Equal("Drehbank", oWorkcenter.oMember.sProp("Name1"))
        Assert.Equal(7, oWorkcenter.oMember.lProp("ResourceID"))
        ' An ID with no row makes gbLoad return False.
        Assert.False(oWorkcenter.gbLoad(oClientInfo, 9362))
    End Sub

End Class
