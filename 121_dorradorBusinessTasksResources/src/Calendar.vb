' Wraps one row of tdResourceAllocation, keyed by the calendar and allocation IDs that bInit or
' lMakeEntry store, and reads or writes its columns straight from the database on every property
' access. bMove and bMoveStartTo shift the allocation's interval through the AllocFrom/AllocTo
' setters. They then call bUpdateDependencies, which copies the new times into the linked
' tdResourcePlanningAllocation row and, for planning type 0, into the task in tsTasks. A second
' group of methods works from a task's ResourcePlanningID instead: lMakeTaskAllocation,
' gbSetTaskResources and bUpdateTaskAllocation build or rebuild the task's planning through a
' Planning object. The instance must be bound with bInit or lMakeEntry before any member that uses
' moClientInfo or the current allocation key.
Option Strict Off
Option Explicit On
Imports System.Globalization
Imports dorrador.Sys
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Public Class Calendar

    ''' <summary>
    ''' The values 1 and -1 multiply the absolute offsets in bMove, so only the direction sets the
    ''' sign: backwards with lDays of 3 or -3 both shift by -3 days.
    ''' </summary>
    Enum wfEnumCalMoving
        forwards = 1
        backwards = -1
    End Enum

    Private moDataFunctionsInt As DataFunctions
    Private moPlanningInt As Planning

    Private moClientInfo As Sys.Data.ClientInfo
    ''' <summary>
    ''' Together with mlAllocationID this forms msMainClause, the key of the tdResourceAllocation
    ''' row that the properties read and write.
    ''' </summary>
    Private mlCalendarID As Integer

    Private mlPlanningTypeID As Integer
    Private mlResourceID As Integer

    ''' <summary>
    ''' -1 means no allocation is bound; dtAllocFrom and dtAllocTo then return the default Date
    ''' without querying.
    ''' </summary>
    Private mlAllocationID As Integer

    ''' <summary>
    ''' These hold the last strings written through AllocFrom and AllocTo; lMakeEntry falls back to
    ''' them when called without sFrom or sTo.
    ''' </summary>
    Private msFromDateTime As String
    Private msToDateTime As String
    Private mlAmount As Short


    ''' <summary>
    ''' Stores the client and key only, with no database access, and returns True. Every member that
    ''' uses moClientInfo depends on this call or on lMakeEntry, which calls it.
    ''' </summary>
    Public Function bInit(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lCalendarID As Integer, Optional ByVal lAllocationID As Integer = -1) As Boolean

        moClientInfo = oClientInfo

        mlAllocationID = lAllocationID
        mlCalendarID = lCalendarID

        Return True

    End Function

    ''' <summary>
    ''' Applies each non-zero unit as a separate step in the order months, hours, days, minutes,
    ''' seconds. Each AllocFrom assignment is written at once, and the next line re-reads
    ''' dtAllocFrom from the database, so the steps accumulate. For example, forwards with lDays 1
    ''' and lHours 2 from 10:00 on the 5th gives 12:00 on the 6th. AllocTo gets the same steps, then
    ''' the dependent planning and task rows are refreshed.
    ''' </summary>
    Public Function bMove(ByVal lDirection As wfEnumCalMoving, Optional ByVal lMonths As Integer = 0, Optional ByVal lDays As Integer = 0, Optional ByVal lHours As Integer = 0, _
                          Optional ByVal lMinutes As Integer = 0, Optional ByVal lSeconds As Integer = 0) As Boolean

        ' Math.Abs drops the sign of the argument, so a negative count cannot reverse lDirection.
        If lMonths <> 0 Then AllocFrom = Sys.Tools.DataTypeFunctions.DateAdd("m", lDirection * Math.Abs(lMonths), dtAllocFrom)
        If lHours <> 0 Then AllocFrom = Sys.Tools.DataTypeFunctions.DateAdd("h", lDirection * Math.Abs(lHours), dtAllocFrom)
        If lDays <> 0 Then AllocFrom = Sys.Tools.DataTypeFunctions.DateAdd("d", lDirection * Math.Abs(lDays), dtAllocFrom)
        If lMinutes <> 0 Then AllocFrom = Sys.Tools.DataTypeFunctions.DateAdd("n", lDirection * Math.Abs(lMinutes), dtAllocFrom)
        If lSeconds <> 0 Then AllocFrom = Sys.Tools.DataTypeFunctions.DateAdd("s", lDirection * Math.Abs(lSeconds), dtAllocFrom)

        ' The end is shifted only after the start is complete; both read their own stored value,
        ' so the two ends move independently by the same offsets.
        If lMonths <> 0 Then AllocTo = Sys.Tools.DataTypeFunctions.DateAdd("m", lDirection * Math.Abs(lMonths), dtAllocTo)
        If lHours <> 0 Then AllocTo = Sys.Tools.DataTypeFunctions.DateAdd("h", lDirection * Math.Abs(lHours), dtAllocTo)
        If lDays <> 0 Then AllocTo = Sys.Tools.DataTypeFunctions.DateAdd("d", lDirection * Math.Abs(lDays), dtAllocTo)
        If lMinutes <> 0 Then AllocTo = Sys.Tools.DataTypeFunctions.DateAdd("n", lDirection * Math.Abs(lMinutes), dtAllocTo)
        If lSeconds <> 0 Then AllocTo = Sys.Tools.DataTypeFunctions.DateAdd("s", lDirection * Math.Abs(lSeconds), dtAllocTo)

        'updates
        bUpdateDependencies()
        Return True

    End Function

    'depending on the calendar size, the type of planning and the calendar task we update the corresponding record
    Private Function bUpdateDependencies() As Boolean

        ' The planning allocation row is always synced; the task is synced only for planning type
        ' 0.
        bUpdatePlanFromAllocation()
        ' Only the client is passed, so PlanningTypeID uses its defaults: the current allocation
        ' and CalendarID 0.
        Dim lPlanningType As Integer = DataTypeFunctions.glCInt(PlanningTypeID(moClientInfo))

        ' A missing allocation or plan also yields type 0 here. bUpdateTaskFromPlan then finds no
        ' EntityMasterID and stops.
        If lPlanningType = 0 Then

            bUpdateTaskFromPlan()

        End If


    End Function

    ''' <summary>
    ''' Copies the allocation's current From/To into tdResourcePlanningAllocation. The target row is
    ''' found through the plan and planning-allocation IDs stored on the allocation row.
    ''' </summary>
    Private Function bUpdatePlanFromAllocation() As Boolean

        ' Both lookups return 0 when the allocation row is absent, so the UPDATE then matches
        ' PlanningID=0.
        Dim sMainClause As String = " PlanningID=" & Me.PlanningID(moClientInfo) & " AND PlanningAllocationID=" & Me.PlanningAllocationID(moClientInfo)
        Dim sSql As String

        sSql = " UPDATE tdResourcePlanningAllocation " & _
                " SET FromTime=" & Sys.Data.DataTools.gsDateTime2Sql(dtAllocFrom) & _
                ", ToTime=" & Sys.Data.DataTools.gsDateTime2Sql(dtAllocTo) & _
                " WHERE " & sMainClause

        DataMethods2.glDBExecute(moClientInfo, sSql)

        Return True
    End Function


    ''' <summary>
    ''' Follows the plan's EntityMasterID to a task and writes the allocation interval into its date
    ''' and time columns.
    ''' </summary>
    Private Function bUpdateTaskFromPlan() As Boolean

        Dim sMainClause As String
        Dim sSql As String
        Dim lTaskID As Integer

        sMainClause = "PlanningID=" & Me.PlanningID(moClientInfo)
        lTaskID = DataMethods.glGetDBValue(moClientInfo, "EntityMasterID", "tdResourcePlannings", sMainClause, -1, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

        ' No plan row means no task to update; the function returns False and tsTasks stays
        ' untouched.
        If lTaskID = -1 Then
            Exit Function
        End If

        sMainClause = "TaskID=" & lTaskID

        ' TaskDate and TaskDueDate receive the full date-times. The time columns receive only the
        ' time part, taken as a string by gsGetTimeFromDate and converted back with CDate.
        sSql = " UPDATE tsTasks " & _
               " SET TaskDate=" & Sys.Data.DataTools.gsDateTime2Sql(dtAllocFrom) & _
               ", TaskTimeFrom=" & Sys.Data.DataTools.gsDateTime2Sql(CDate(ToolFunctions.gsGetTimeFromDate(dtAllocFrom))) & _
               ", TaskDueDate=" & Sys.Data.DataTools.gsDateTime2Sql(dtAllocTo) & _
               ", TaskTimeTo=" & Sys.Data.DataTools.gsDateTime2Sql(CDate(ToolFunctions.gsGetTimeFromDate(dtAllocTo))) & _
               " WHERE " & sMainClause

        DataMethods2.glDBExecute(moClientInfo, sSql)

        Return True

    End Function

    ''' <summary>
    ''' Moves the start to a new moment and keeps the duration in whole minutes: 09:00–10:30 moved
    ''' to 13:00 gives 90 minutes and so 13:00–14:30.
    ''' </summary>
    Public Function bMoveStartTo(ByVal sdtNewDateTime As String) As Boolean

        Dim lMinutes As Integer

        ' An unchanged start returns False and writes nothing; an unparsable string throws from
        ' CDate.
        If CDate(sdtNewDateTime) = dtAllocFrom Then Exit Function
        lMinutes = lAllocTimeDiv("n")
        ' A duration under one minute becomes one minute, so the new end always follows the new
        ' start.
        If lMinutes = 0 Then lMinutes = 1

        ' The start must be stored before the end is computed, because dtAllocFrom re-reads it
        ' from the database.
        AllocFrom = sdtNewDateTime
        AllocTo = Sys.Tools.DataTypeFunctions.DateAdd("n", lMinutes, dtAllocFrom)

        'updates
        bUpdateDependencies()
        Return True


    End Function
    ''' <summary>
    ''' Creates a new allocation through glCreateResourceAllocation and rebinds this instance to it,
    ''' returning the new ID. A calendar ID of -1 reuses the bound calendar; any other value
    ''' replaces it.
    ''' </summary>
    Public Function lMakeEntry(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lResourceID As Integer, Optional ByVal lCalendarID As Integer = -1, Optional ByVal lPlanID As Integer = -1, _
                                Optional ByVal sFrom As String = "", Optional ByVal sTo As String = "", Optional ByVal lPriority As ToolFunctions.wfEnumAllocationPriority = ToolFunctions.wfEnumAllocationPriority.Low) As Integer

        Dim lThisAllocationID As Integer

        If lCalendarID <> -1 Then
            mlCalendarID = lCalendarID
        Else
            lCalendarID = mlCalendarID
        End If
        mlResourceID = lResourceID

        If sFrom = "" Then sFrom = msFromDateTime
        If sTo = "" Then sTo = msToDateTime

        lThisAllocationID = ToolFunctions.glCreateResourceAllocation(oClientInfo, mlResourceID, lCalendarID, lPlanID, sFrom, sTo, lPriority, 0, 100, 0, "")
        ' Rebinding also replaces moClientInfo, so later property calls use the client passed
        ' here.
        Me.bInit(oClientInfo, mlCalendarID, lThisAllocationID)
        mlAllocationID = lThisAllocationID

        lMakeEntry = lThisAllocationID

    End Function

    'if  necessary: clean up the old allocations
    Public Function gbSetTaskResources(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lTaskID As Integer, ByVal sNewResourceIDs As String) As Boolean

        Dim lPlanningID As Integer
        Dim sResources() As String
        Dim sResourceID As String
        Dim rs As Sys.Data.Recordset
        Dim oPlanning As Planning
        Dim sSql As String

        Try

            ' Accepts resource lists separated by ';' or ','.
            sNewResourceIDs = StringFunctions.Replace(sNewResourceIDs, ";", ",", True)
            ' A task without a ResourcePlanningID returns False and nothing is changed.
            lPlanningID = DataMethods.glGetDBValue(oClientInfo, "ResourcePlanningID", "tsTasks", "taskID=" & lTaskID, -1, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
            If lPlanningID = -1 Then
                Exit Function
            End If

            'if ResourceID ="" => delete all resources
            oPlanning = New Planning
            oPlanning.bInit(oClientInfo, lPlanningID, "", 0)
            ' Existing entries are first taken out of the allocation, then every planning
            ' allocation row is deleted, so the new list replaces the old resources instead of
            ' adding to them.
            oPlanning.bRemoveFromAlloc(oClientInfo, 0, -1, 0)

            rs = oPlanning.grsGetPlanningAllocations(0, -1, False)
            Do While Not rs.EOF
                oPlanning.bDelResource(oClientInfo, rs("PlanningAllocationID").lValue)
                rs.MoveNext()
            Loop
            rs.Close()


            sSql = "SELECT * FROM tsTasks WHERE TaskID=" & lTaskID & ""
            rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql)

            ' Entries whose integer value is not above 0 are skipped, so a list with no valid IDs
            ' leaves the task with no resources.
            sResources = StringFunctions.Split(sNewResourceIDs, ",")
            For Each sResourceID In sResources

                If DataTypeFunctions.glCInt(sResourceID) > 0 Then
                    ' Each resource is planned over the task's TaskDate–TaskDueDate. The amount
                    ' comes from gdGetAvailableAmountInIntervall for that resource and interval.
                    ToolFunctions.glAddPlanningAllocation(oClientInfo, lPlanningID, DataTypeFunctions.glCInt(sResourceID), _
                                                     rs.Fields("Taskdate").dtValue, rs.Fields("TaskDueDate").dtValue, rs.Fields("TaskDesc").sValue, _
                                                     DataTypeFunctions.gsCStr(ToolFunctions.gdGetAvailableAmountInIntervall(oClientInfo, DataTypeFunctions.glCInt(sResourceID), rs.Fields("Taskdate").dtValue, rs.Fields("TaskDueDate").dtValue, "100", True, True, -1, False)), "100", False, 0, 0, True, False)
                End If


            Next

            rs.Close()

            'put planning

            oPlanning.bTransferDirectToAlloc(oClientInfo, 0, -1, 0)

            ' Re-syncs the new planning allocations against the saved task dates.
            bUpdateTaskAllocation(oClientInfo, lTaskID, 0)

            oPlanning = Nothing

            Return True

        Catch ex As Exception

            ' Errors are logged and not rethrown, so callers see only a False result.
            oClientInfo.LogSysEvent("Error in gbSetTaskResources:" & lTaskID & StringFunctions.vbCrLf & ex.Message)

        End Try

    End Function

    'Makes a Time Plan for a specified Task identified by TaskID and returns the PlanningID
    Public Function lMakeTaskAllocation(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lTaskID As Integer, Optional ByVal sDesc As String = "", Optional ByVal lResourceID As Integer = 0) As Integer

        Dim lPlanningID As Integer
        Dim lResourceTypeID As Integer
        Dim lTaskResourceID As Integer
        Dim sSql As String
        Dim rs As Sys.Data.Recordset
        Dim dSuggestedAmount As Double
        Dim dtReminder As Date
        Dim oPlanning As Planning

        Try
            sSql = "SELECT * FROM tsTasks WHERE TaskID=" & lTaskID.ToString
            rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql)
            ' An unknown task returns 0.
            If rs.EOF Then
                rs.Close()
                Exit Function
            End If


            'holen resourcetype fur MA
            lResourceTypeID = DataMethods.glGetDBValue(oClientInfo, "*", "tdResourceTypes", "ResourceTypeDesc=" & Sys.Data.Extensions.gs2Sql(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Mitarbeiter")), -1, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

            ' Both -1 (no row) and 0 lead to creating the resource type under the next record ID,
            ' with the same translated description the lookup used.
            If lResourceTypeID = -1 Or lResourceTypeID = 0 Then
                lResourceTypeID = Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdResourceTypes")
                sSql = " INSERT INTO tdResourceTypes (ResourceTypeID,ResourceTypeDesc,AllowSplitting,DefaultTimeModelID,Unit,FullAllocation) " & _
                        " VALUES(" & lResourceTypeID & "," & Sys.Data.Extensions.gs2Sql(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Mitarbeiter")) & ", -1,0,'h',1)"
                DataMethods2.glDBExecute(oClientInfo, sSql)
            End If

            ' An explicit resource wins; otherwise the resource is derived from the task's
            ' UserName.
            If lResourceID > 0 Then
                lTaskResourceID = lResourceID
            Else
                lTaskResourceID = ToolFunctions.glCreateUserResource(oClientInfo, rs.Fields("UserName").sValue, lResourceTypeID, "", 0, 0)

            End If

            ' The plan is created with type 99 and linked to the task ID. bUpdateDependencies
            ' syncs tasks only for type 0, so moves of these allocations do not write back to
            ' tsTasks.
            lPlanningID = ToolFunctions.glCreatePlanning(oClientInfo, rs.Fields("TaskDesc").sValue, 99, lTaskID, rs.Fields("Taskdate").dtValue, rs.Fields("TaskDueDate").dtValue, "")


            ' The suggested amount is what the resource has available in the task's interval,
            ' checked before allocating.
            dSuggestedAmount = CDbl(ToolFunctions.gdGetAvailableAmountInIntervall(oClientInfo, lTaskResourceID, rs.Fields("Taskdate").dtValue, rs.Fields("TaskDueDate").dtValue, "100", False, False, -1, True))

            ' A non-empty sDesc overrides the task description for this allocation.
            ToolFunctions.glAddPlanningAllocation(oClientInfo, lPlanningID, lTaskResourceID, rs.Fields("Taskdate").dtValue, rs.Fields("TaskDueDate").dtValue, BasicFunctions.IIf(sDesc <> "", sDesc, rs.Fields("TaskDesc").sValue), DataTypeFunctions.gsCStr(dSuggestedAmount), "100", False, 0, 0, False, False)
            oPlanning = New Planning
            oPlanning.bInit(oClientInfo, lPlanningID, "", 0)
            'put planning
            If rs.Fields("Taskdate").dtValue.Date <> rs.Fields("TaskDueDate").dtValue.Date Then
                ' A task spanning several calendar days goes through bTransferToAlloc, and a
                ' single-day task through bTransferDirectToAlloc. On failure the function returns
                ' 0, and the task's ResourcePlanningID is left unchanged.
                If Not oPlanning.bTransferToAlloc(oClientInfo, 0, -1, 0, False, False, False, True) Then
                    rs.Close()
                    Exit Function
                End If
            Else
                If Not oPlanning.bTransferDirectToAlloc(oClientInfo, 0, -1, 0) Then
                    rs.Close()
                    Exit Function
                End If
            End If

            ' The task is linked to the plan only after the transfer succeeded.
            sSql = "UPDATE tsTasks SET ResourcePlanningID=" & lPlanningID & " WHERE TaskID=" & lTaskID
            DataMethods2.glDBExecute(oClientInfo, sSql)


            ' The reminder is read back through the new ResourcePlanningID, so this must follow
            ' the UPDATE above.
            dtReminder = DataMethods.gdtGetDBValue(oClientInfo, "ReminderDate", "tsTasks", "ResourcePlanningID=" & lPlanningID, Date.MinValue, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
            ' The reminder is copied to every allocation of this plan.
            sSql = "UPDATE tdResourceAllocation SET AllocationReminderDate= " & Sys.Data.DataTools.gsDateTime2Sql(dtReminder) & " WHERE AllocationPlanID=" & lPlanningID
            DataMethods2.glDBExecute(oClientInfo, sSql)

            lMakeTaskAllocation = lPlanningID
            rs.Close()

        Catch ex As Exception

            ' Unlike gbSetTaskResources, this logs and then rethrows.
            oClientInfo.LogSysEvent("Error in lMakeTaskAllocation:" & lTaskID & StringFunctions.vbCrLf & ex.Message)
            Throw ex

        End Try

    End Function

    'Updates the planninig allocations for a task after it has been save
    Public Function bUpdateTaskAllocation(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lTaskID As Integer, Optional ByVal lCalendarID As Integer = 0) As Boolean

        Dim lPlanningID As Integer
        Dim dtReminderDate As Date
        Dim lResourceID As Integer
        Dim oPlanning As Planning
        Dim rs As Sys.Data.Recordset
        Dim dtNewFrom As Date
        Dim dtNewTo As Date

        Try

            ' A task without a planning returns False with nothing changed.
            lPlanningID = DataMethods.glGetDBValue(oClientInfo, "ResourcePlanningID", "tsTasks", "taskID=" & lTaskID, -1, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
            If lPlanningID = -1 Then
                Exit Function
            Else
                oPlanning = New Planning
                oPlanning.bInit(oClientInfo, lPlanningID, "", 0)
                If Not oPlanning.bUpdateTaskPlanning(oClientInfo, lTaskID) Then Exit Function

            End If

            If Not oPlanning.bUpdateTaskPlanningAllocation(oClientInfo, lTaskID) Then Exit Function
            'hier nur update
            dtReminderDate = DataMethods.gdtGetDBValue(oClientInfo, "ReminderDate", "tsTasks", "TaskID=" & lTaskID, Date.MinValue, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
            ' The reminder date is written only to the planning allocation of the current user's
            ' resource in this plan.
            lResourceID = ToolFunctions.glCreateUserResource(oClientInfo, oClientInfo.oClientProperties.sCurrentUser, 99, "", 0, 0)

            DataMethods2.glDBUpdate(oClientInfo, "tdResourcePlanningAllocation", "AllocationReminderDate=" & Sys.Data.DataTools.gsDateTime2Sql(dtReminderDate), _
                               "ResourceID=" & lResourceID & " AND PlanningID=" & lPlanningID)

            ' New bounds come from the task as saved; a missing value becomes Date.MinValue.
            dtNewFrom = DataMethods.gdtGetDBValue(oClientInfo, "TaskDate", "tsTasks", "TaskID=" & lTaskID, Date.MinValue, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
            dtNewTo = DataMethods.gdtGetDBValue(oClientInfo, "TaskDueDate", "tsTasks", "TaskID=" & lTaskID, Date.MinValue, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

            ' Only allocations in the Allocated state are re-placed: each one is removed, then
            ' transferred again for the new dates.
            rs = oPlanning.grsGetPlanningAllocations(0, -1, True)
            Do While Not rs.EOF
                If oPlanning.lGetState(-1, rs("PlanningAllocationID").lValue) = Planning.wfEnumPlanningState.Allocated Then

                    If Not oPlanning.bRemoveFromAlloc(oClientInfo, 0, rs("PlanningAllocationID").lValue, 0) Then Exit Function

                    ' Multi-day tasks go through bTransferToAlloc for all entries (-1), and
                    ' same-day tasks go through bTransferDirectToAlloc for just the current one.
                    If dtNewTo.Date <> dtNewFrom.Date Then
                        If Not oPlanning.bTransferToAlloc(oClientInfo, 0, -1, 0, False, False, False, True) Then Exit Function
                    Else
                        If Not oPlanning.bTransferDirectToAlloc(oClientInfo, 0, rs("PlanningAllocationID").lValue, 0) Then Exit Function
                    End If

                End If
                rs.MoveNext()
            Loop

            Return True

        Catch ex As Exception

            oClientInfo.LogSysEvent("Error in calendar.bUpdateTaskAllocation:" & lTaskID & StringFunctions.vbCrLf & ex.Message)
            Throw ex
        Finally
            ' rs is closed on every exit path once it has been assigned, including the early Exit
            ' Function returns inside the loop.
            If rs IsNot Nothing Then rs.Close()
        End Try

    End Function

    ''' <summary>
    ''' The default property, so an instance can be indexed with a client. Arguments of -1 fall back
    ''' to the bound allocation and calendar. A missing row yields 0.
    ''' </summary>
    Default Public ReadOnly Property PlanningID(ByVal oClientInfo As Sys.Data.ClientInfo, Optional ByVal lAllocationID As Integer = -1, Optional ByVal lCalendarID As Integer = -1) As Object

        Get
            If lAllocationID = -1 Then lAllocationID = mlAllocationID
            If lCalendarID = -1 Then lCalendarID = mlCalendarID

            Dim MainClause As String

            MainClause = " AllocationID=" & lAllocationID & _
                         " AND CalendarID=" & lCalendarID

            Return Sys.Data.DataMethods.glGetDBValue(oClientInfo, "AllocationPlanID", "tdResourceAllocation", MainClause, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)


        End Get

    End Property

    ''' <summary>
    ''' Resolves the same way as PlanningID, but returns the allocation's PlanningAllocationID
    ''' column; 0 when the row is missing.
    ''' </summary>
    Public ReadOnly Property PlanningAllocationID(ByVal oClientInfo As Sys.Data.ClientInfo, Optional ByVal lAllocationID As Integer = -1, Optional ByVal lCalendarID As Integer = -1) As Object

        Get
            If lAllocationID = -1 Then lAllocationID = mlAllocationID
            If lCalendarID = -1 Then lCalendarID = mlCalendarID

            Dim MainClause As String

            MainClause = " AllocationID=" & lAllocationID & _
                         " AND CalendarID=" & lCalendarID

            Return Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PlanningAllocationID", "tdResourceAllocation", MainClause, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

        End Get

    End Property

    ''' <summary>
    ''' Reads the plan's EntityMasterID for the bound allocation, using the same lookup as
    ''' bUpdateTaskFromPlan; -1 when the plan row is missing.
    ''' </summary>
    Public ReadOnly Property lGetPlanEntityMasterID() As Integer

        Get
            Dim sMainClause As String
            sMainClause = "PlanningID=" & Me.PlanningID(moClientInfo)
            Return DataMethods.glGetDBValue(moClientInfo, "EntityMasterID", "tdResourcePlannings", sMainClause, -1, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

        End Get

    End Property

    ''' <summary>
    ''' Unlike PlanningID, the calendar argument defaults to 0 and never falls back to mlCalendarID.
    ''' Two lookups are chained: allocation to plan ID, then plan to type. A miss at either step
    ''' returns 0.
    ''' </summary>
    Public ReadOnly Property PlanningTypeID(ByVal oClientInfo As Sys.Data.ClientInfo, Optional ByVal lAllocationID As Integer = -1, Optional ByVal lCalendarID As Integer = 0) As Object

        Get
            Dim lRet As Integer
            Dim MainClause As String
            Dim lAllocationPlanID As Integer

            If lAllocationID = -1 Then lAllocationID = mlAllocationID

            MainClause = " AllocationID=" & lAllocationID & _
                         " AND CalendarID=" & lCalendarID

            lAllocationPlanID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "AllocationPlanID", "tdResourceAllocation", MainClause, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

            lRet = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PlanningTypeID", "tdResourcePlannings", "PlanningID=" & lAllocationPlanID, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

            Return lRet

        End Get

    End Property

    ''' <summary>
    ''' Takes an explicit allocation ID without instance fallback; the calendar defaults to 0.
    ''' </summary>
    Public ReadOnly Property lPlanningAllocationID(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lAllocationID As Integer, Optional ByVal lCalendarID As Integer = 0) As Object

        Get
            Dim MainClause As String
            MainClause = "AllocationID=" & lAllocationID & _
                         " AND CalendarID=" & lCalendarID

            Return Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PlanningAllocationID", "tdResourceAllocation", MainClause, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)


        End Get

    End Property
    ''' <summary>
    ''' Writes to the database immediately and caches the string for lMakeEntry. Value must be
    ''' accepted by CDate under the current culture, or an exception is thrown.
    ''' </summary>
    Public WriteOnly Property AllocFrom() As String

        Set(ByVal Value As String)
            Dim SetClause As String

            msFromDateTime = Value
            SetClause = "AllocFrom=" & Sys.Data.DataTools.gsDateTime2Sql(CDate(Value))
            Sys.Data.DataMethods2.glDBUpdate(moClientInfo, "tdResourceAllocation", SetClause, msMainClause)

        End Set

    End Property

    ''' <summary>
    ''' Same write-through behaviour as AllocFrom, for the end column.
    ''' </summary>
    Public WriteOnly Property AllocTo() As String

        Set(ByVal Value As String)

            Dim SetClause As String

            msToDateTime = Value
            SetClause = " AllocTo=" & Sys.Data.DataTools.gsDateTime2Sql(CDate(Value))
            Sys.Data.DataMethods2.glDBUpdate(moClientInfo, "tdResourceAllocation", SetClause, msMainClause)


        End Set

    End Property

    Public ReadOnly Property AllocationID() As Integer

        Get
            AllocationID = mlAllocationID

        End Get

    End Property

    Public ReadOnly Property CalendarID() As Integer

        Get
            CalendarID = mlCalendarID

        End Get

    End Property

    ''' <summary>
    ''' Read from the database row, not from mlResourceID.
    ''' </summary>
    Public ReadOnly Property ResourceID() As Integer

        Get

            Return Sys.Data.DataMethods.glGetDBValue(moClientInfo, "ResourceID", _
                                                                  "tdResourceAllocation", _
                                                                  msMainClause, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

        End Get

    End Property

    ''' <summary>
    ''' Re-queried on every read, so a value read after a setter reflects the setter's write.
    ''' </summary>
    Public ReadOnly Property dtAllocFrom() As Date

        Get
            If mlAllocationID = -1 Then Exit Property
            Return Sys.Data.DataMethods.gvntGetDBValue(moClientInfo, _
                                         "AllocFrom", _
                                         "tdResourceAllocation", _
                                         msMainClause, Nothing, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

        End Get

    End Property

    Public ReadOnly Property dtAllocTo() As Date

        Get
            If mlAllocationID = -1 Then Exit Property
            Return Sys.Data.DataMethods.gvntGetDBValue(moClientInfo, _
                                         "AllocTo", _
                                         "tdResourceAllocation", _
                                         msMainClause, Nothing, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

        End Get

    End Property

    ''' <summary>
    ''' sMode is the DateDiff interval code, such as "n" for minutes. For example, 09:00–10:30 gives
    ''' 90.
    ''' </summary>
    Public ReadOnly Property lAllocTimeDiv(ByVal sMode As String) As Integer

        Get
            Return Sys.Tools.DataTypeFunctions.DateDiff(sMode, dtAllocFrom, dtAllocTo)

        End Get

    End Property

    ''' <summary>
    ''' A stored value matching none of the three cases returns the enum's zero value.
    ''' </summary>
    Public ReadOnly Property Priority() As ToolFunctions.wfEnumAllocationPriority

        Get
            Select Case Sys.Data.DataMethods.glGetDBValue(moClientInfo, _
                                             "AllocPriority", _
                                             "tdResourceAllocation", _
                                             msMainClause, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

                Case ToolFunctions.wfEnumAllocationPriority.High
                    Priority = ToolFunctions.wfEnumAllocationPriority.High
                Case ToolFunctions.wfEnumAllocationPriority.Middle
                    Priority = ToolFunctions.wfEnumAllocationPriority.Middle
                Case ToolFunctions.wfEnumAllocationPriority.Low
                    Priority = ToolFunctions.wfEnumAllocationPriority.Low
            End Select

        End Get

    End Property


    ''' <summary>
    ''' Rebuilt from the current fields on each access, so rebinding through bInit or lMakeEntry
    ''' redirects every property at once.
    ''' </summary>
    Private ReadOnly Property msMainClause() As String

        Get

            msMainClause = "CalendarID=" & mlCalendarID & " AND AllocationID=" & mlAllocationID

        End Get

    End Property

End Class
