' Manages one resource planning record. bInit or lCreate binds the object to a PlanningID and a
' ClientInfo, and the other methods then read and write that planning's rows in
' tdResourcePlannings and tdResourcePlanningAllocation with plain SQL. bInit also fills the public
' display color fields, reading general properties once per session and keeping them in the
' session cache, then loads the planning's allocations into a collection. bSetState keeps the
' planning-level state in step with its allocations, and on rejection it creates a follow-up task
' for the creator of the linked appointment task. Methods that take no ClientInfo use the stored
' one, so bInit or lCreate must run first.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.Sys.Sec
Imports dorrador.BusinessTasks.Base
Imports dorrador.Calendar.Utils
Imports dorrador.Calendar.UtilsCore
Imports dorrador.BusinessTasks.Base.General
Partial Public Class Planning
#Region "Members"
    ''' <summary>
    ''' Key of the tdResourcePlannings row that every query in this class filters by; only bInit and
    ''' lCreate set it.
    ''' </summary>
    Private mlPlanningID As Integer
    Private msPlanningDesc As String
    Private mlPlanningTypeID As Integer
    ''' <summary>
    ''' ClientInfo kept by bInit or lCreate; sOwner, bDelete and bSetOptions depend on it because
    ''' they take no ClientInfo parameter.
    ''' </summary>
    Private moClientInfo As ClientInfo
    ''' <summary>
    ''' Allocations of this planning as DynamicObjects, rebuilt by mbLoadAllocations; bSetState
    ''' reads their State values to derive the planning state.
    ''' </summary>
    Private moColPlanningAllocations As dorrador.Sys.Tools.Collection
    ''' <summary>
    ''' Holds the last allocation object built by mbLoadAllocations; each row gets a new instance,
    ''' so earlier entries in the collection are not changed by the next row.
    ''' </summary>
    Private moDynAllocation As DynamicObject
    ''' <summary>
    ''' Class and type keys for the color settings in the session cache; being Shared, every
    ''' instance in a session reads and writes the same cache entries.
    ''' </summary>
    Private Shared msSessionCacheClass As String = "Resource"
    Private Shared msSessionCacheType As String = "GlobalProperties"
    ''' <summary>
    ''' Display colors and a flag with built-in defaults; bInit replaces each one, passing its
    ''' current value as the fallback to the general property or session cache lookup.
    ''' </summary>
    Public sReservedColor As String = "white"
    Public sFreeColor As String = "white"
    Public sTimeModelFreeColor As String = "#dfffc8"
    Public sTimeModelAllocatedColor As String = "silver"
    Public bShowAlwayesTimeModels As Boolean = True
    Public sWorkColor As String = "white"
    Public sWorkColorAllocated As String = "#e5e5e5"
    Public sWorkColorNotAllocated As String = "#0066ff"
    Public sUtilizationColor As String = "#0b97bd"
    Public sUtilizationColorAllocated As String = "#e5e5e5"
    Public sUtilizationColorNotAllocated As String = "#0b97bd"

#End Region

#Region "Properties"
    ''' <summary>
    ''' Reads Owner from the planning row on every access; with bLong the stored value is turned
    ''' into a user description, and the lookup is skipped when Owner is empty.
    ''' </summary>
    Public ReadOnly Property sOwner(Optional ByVal bLong As Boolean = False) As String
        Get
            sOwner = gsGetDBValue(moClientInfo, "Owner", "tdResourcePlannings", "PlanningID=" & mlPlanningID, , wfEnumDataSources.wfDataSourceData)
            If bLong And sOwner <> "" Then
                sOwner = dorrador.Sys.Main.User.gsGetUserDesc(moClientInfo, sOwner)

            End If
        End Get
    End Property
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Builds one DynamicObject per row returned by grsGetPlanningAllocations, copying state,
    ''' resource, time window, amount and usage columns. bInit calls it inside an empty Try, so load
    ''' errors are ignored there, while bSetState calls it without a handler.
    ''' </summary>
    Private Function mbLoadAllocations(ByVal oClientInfo As ClientInfo) As Boolean
        Dim rs As Recordset
        rs = grsGetPlanningAllocations(0, -1, True)

        ' A fresh collection on every call, so repeated loads never pile up duplicate entries.
        moColPlanningAllocations = Nothing
        moColPlanningAllocations = New dorrador.Sys.Tools.Collection
        Do While Not rs.EOF
            moDynAllocation = New DynamicObject
            moDynAllocation.Prop("State") = rs.Item("State").sValue
            moDynAllocation.Prop("ResourceID") = rs.Item("ResourceID").sValue
            moDynAllocation.Prop("FromTime") = rs.Item("FromTime").dtValue
            moDynAllocation.Prop("ToTime") = rs.Item("ToTime").dtValue
            moDynAllocation.Prop("Amount") = rs.Item("Amount").dValue
            moDynAllocation.Prop("MaxUsage") = rs.Item("MaxUsage").lValue
            moDynAllocation.Prop("Utilization") = rs.Item("MaxUsage").lValue
            moDynAllocation.Prop("PlanningAllocationDesc") = rs.Item("PlanningAllocationDesc").sValue
            moColPlanningAllocations.Add(moDynAllocation)
            rs.MoveNext()
        Loop
        rs.Close()
    End Function
#End Region

#Region "Utils"
    ''' <summary>
    ''' Binds the object to an existing planning: reads its description and type, passing the given
    ''' values as fallbacks, stores the ClientInfo, sets the color fields, then loads allocations.
    ''' Returns True even when the allocation load fails.
    ''' </summary>
    Public Function bInit(ByVal oClientInfo As ClientInfo, _
            ByVal lPlanID As Integer, Optional ByVal sPlanningDesc As String = "", _
            Optional ByVal lPlanningTypeID As Integer = 0) As Boolean
        ' With no description given, the fallback becomes the translated prefix followed by the
        ' current date and time as text.
        If sPlanningDesc = "" Then
            sPlanningDesc = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Plan,erstellt am:") & Date.Now.ToString
        End If
        mlPlanningID = lPlanID
        msPlanningDesc = gsGetDBValue(oClientInfo, "PlanningDesc", "tdResourcePlannings", "PlanningID=" & mlPlanningID, sPlanningDesc, wfEnumDataSources.wfDataSourceData)
        mlPlanningTypeID = glGetDBValue(oClientInfo, "PlanningTypeID", "tdResourcePlannings", "PlanningID=" & mlPlanningID, lPlanningTypeID, wfEnumDataSources.wfDataSourceData)
        moClientInfo = oClientInfo
        ' The Loaded flag marks that this session already holds the color settings, so only the
        ' first bInit in a session queries general properties and later ones read the cache.
        If Not oClientInfo.oSessionCache.gbExistsValue(msSessionCacheClass, msSessionCacheType, "Loaded") Then
            sTimeModelFreeColor = gsGetGeneralProperty(moClientInfo, "TimeModelFreeColor", sTimeModelFreeColor)
            sTimeModelAllocatedColor = gsGetGeneralProperty(moClientInfo, "TimeModelAllocatedColor", sTimeModelAllocatedColor)
            sWorkColorAllocated = gsGetGeneralProperty(moClientInfo, "WorkColorAllocated", sWorkColorAllocated)
            sWorkColorNotAllocated = gsGetGeneralProperty(moClientInfo, "WorkColorNotAllocated", sWorkColorNotAllocated)
            sWorkColor = gsGetGeneralProperty(moClientInfo, "WorkColor", sWorkColor)
            sFreeColor = gsGetGeneralProperty(moClientInfo, "FreeColor", sFreeColor)
            sReservedColor = gsGetGeneralProperty(moClientInfo, "ReservedColor", sReservedColor)
            bShowAlwayesTimeModels = gbGetGeneralProperty(moClientInfo, "ShowAlwayesTimeModels", bShowAlwayesTimeModels)
            Dim oSessionCache As SessionCache = oClientInfo.oSessionCache
            oSessionCache.gbSetValue(msSessionCacheClass, msSessionCacheType, "TimeModelFreeColor", sTimeModelFreeColor)
            oSessionCache.gbSetValue(msSessionCacheClass, msSessionCacheType, "TimeModelAllocatedColor", sTimeModelAllocatedColor)
            oSessionCache.gbSetValue(msSessionCacheClass, msSessionCacheType, "WorkColorAllocated", sWorkColorAllocated)
            oSessionCache.gbSetValue(msSessionCacheClass, msSessionCacheType, "WorkColorNotAllocated", sWorkColorNotAllocated)
            oSessionCache.gbSetValue(msSessionCacheClass, msSessionCacheType, "WorkColor", sWorkColor)
            oSessionCache.gbSetValue(msSessionCacheClass, msSessionCacheType, "FreeColor", sFreeColor)
            oSessionCache.gbSetValue(msSessionCacheClass, msSessionCacheType, "ReservedColor", sReservedColor)
            ' The flag is cached as text, for example True becomes "True", and the cache branch
            ' turns it back with gbCBool.
            oSessionCache.gbSetValue(msSessionCacheClass, msSessionCacheType, "ShowAlwayesTimeModels", bShowAlwayesTimeModels.ToString)
            ' Set after all values are stored, so a later bInit that finds Loaded also finds every
            ' key present.
            oSessionCache.gbSetValue(msSessionCacheClass, msSessionCacheType, "Loaded", True)
            oSessionCache = Nothing

        Else
            ' Each cached read gets the field's current value as fallback, so a missing key leaves
            ' the built-in default in place.
            sTimeModelFreeColor = oClientInfo.oSessionCache.gsGetValue(msSessionCacheClass, msSessionCacheType, "TimeModelFreeColor", sTimeModelFreeColor)
            sTimeModelAllocatedColor = oClientInfo.oSessionCache.gsGetValue(msSessionCacheClass, msSessionCacheType, "TimeModelAllocatedColor", sTimeModelAllocatedColor)
            sWorkColorAllocated = oClientInfo.oSessionCache.gsGetValue(msSessionCacheClass, msSessionCacheType, "WorkColorAllocated", sWorkColorAllocated)
            sWorkColorNotAllocated = oClientInfo.oSessionCache.gsGetValue(msSessionCacheClass, msSessionCacheType, "WorkColorNotAllocated", sWorkColorNotAllocated)
            sWorkColor = oClientInfo.oSessionCache.gsGetValue(msSessionCacheClass, msSessionCacheType, "WorkColor", sWorkColor)
            sFreeColor = oClientInfo.oSessionCache.gsGetValue(msSessionCacheClass, msSessionCacheType, "FreeColor", sFreeColor)
            sReservedColor = oClientInfo.oSessionCache.gsGetValue(msSessionCacheClass, msSessionCacheType, "ReservedColor", sReservedColor)
            bShowAlwayesTimeModels = gbCBool(oClientInfo.oSessionCache.gsGetValue(msSessionCacheClass, msSessionCacheType, "ShowAlwayesTimeModels", bShowAlwayesTimeModels.ToString))
        End If
        ' Allocation loading errors are swallowed so that binding the planning still succeeds.
        Try
            mbLoadAllocations(oClientInfo)
        Catch
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Inserts a new planning through glCreatePlanning and binds the object to the returned ID
    ''' without reading the row back. Unlike bInit, it leaves the colors at their field defaults and
    ''' loads no allocations. The date default #12:00:00 AM# is midnight of the Date type's first
    ''' day and is forwarded unchanged.
    ''' </summary>
    Public Function lCreate(ByVal oClientInfo As ClientInfo, Optional ByVal sPlanningDesc As String = "", _
           Optional ByVal lPlanningTypeID As Integer = 0, _
           Optional ByVal dtFrom As Date = #12:00:00 AM#, _
           Optional ByVal dtTo As Date = #12:00:00 AM#, _
           Optional ByVal sUserInitials As String = "") As Integer

        If sPlanningDesc = "" Then
            sPlanningDesc = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Plan,erstellt am:") & Date.Now.ToString
        End If
        mlPlanningID = glCreatePlanning(oClientInfo, sPlanningDesc, lPlanningTypeID, -1, dtFrom, dtTo, sUserInitials)
        msPlanningDesc = sPlanningDesc
        mlPlanningTypeID = lPlanningTypeID
        moClientInfo = oClientInfo
        Return mlPlanningID
    End Function

    ''' <summary>
    ''' Uses the stored ClientInfo and ID, so bInit or lCreate must have run first.
    ''' </summary>
    Public Function bDelete() As Boolean
        Return gbDeletePlanning(moClientInfo, mlPlanningID)
    End Function

    ''' <summary>
    ''' Moves every allocation of this planning from one resource to another. Rows in
    ''' tdResourcePlanningAllocation are updated unconditionally. The matching rows in
    ''' tdResourceAllocation, linked by AllocationPlanID, are updated only when lGetState(-1, -1)
    ''' returns Allocated. Returns True whatever the number of affected rows.
    ''' </summary>
    Public Function gbReplaceResource(ByVal oClientInfo As ClientInfo, _
      ByVal lResourceIDOld As Integer, _
      ByVal lResourceIDNew As Integer) As Boolean

        glDBUpdate(oClientInfo, "tdResourcePlanningAllocation", "ResourceID=" & lResourceIDNew, _
                           "ResourceID=" & lResourceIDOld & " AND PlanningID= " & mlPlanningID)
        If lGetState(-1, -1) = Planning.wfEnumPlanningState.Allocated Then
            glDBUpdate(oClientInfo, "tdResourceAllocation", "ResourceID=" & lResourceIDNew, _
                                           "ResourceID=" & lResourceIDOld & " AND AllocationPlanID= " & mlPlanningID)
        End If
        Return True
    End Function


    ''' <summary>
    ''' Adds an allocation of one resource from dtFrom to dtTo to this planning, forwarding sAmount
    ''' as text with fixed literal arguments; the result is whatever glAddPlanningAllocation
    ''' returns.
    ''' </summary>
    Public Function glAddResource(ByVal oClientInfo As ClientInfo, _
     ByVal lResourceID As Integer, _
     ByVal dtFrom As Date, _
     ByVal dtTo As Date, ByVal sDesc As String, _
     ByVal sAmount As String) As Integer
        Return ToolFunctions.glAddPlanningAllocation(oClientInfo, _
                                                      mlPlanningID, _
                                                      lResourceID, _
                                                      dtFrom, _
                                                      dtTo, _
                                                      sDesc, _
                                                      sAmount, _
                                                      "100", _
                                                      False, _
                                                      0, _
                                                      0, _
                                                      False, _
                                                      False)
    End Function

    ''' <summary>
    ''' Deletes one allocation, identified by its ID together with this object's planning ID.
    ''' </summary>
    Public Function bDelResource(ByVal oClientInfo As ClientInfo, _
                                  ByVal lPlanningAllocationID As Integer) As Boolean
        Return ToolFunctions.gbDelPlanningAllocation(oClientInfo, mlPlanningID, _
                                         lPlanningAllocationID)
    End Function

    ''' <summary>
    ''' Appends a line to CheckingLog, on the planning row by default or on one allocation row when
    ''' lPlanningAllocationID is given; -1 for lPlanningID means this object's planning. The old
    ''' text is read and the whole value is rewritten: "A" plus sLog "B" stores "A", a line break,
    ''' "B". An empty log therefore starts with a line break.
    ''' </summary>
    Public Function bAddLog(ByVal oClientInfo As ClientInfo, _
    ByVal sLog As String, Optional ByVal lPlanningID As Integer = -1, Optional ByVal lPlanningAllocationID As Integer = -1) As Boolean
        Dim sPrev As String
        Dim sSql As String
        If lPlanningID = -1 Then
            lPlanningID = mlPlanningID
        End If
        If lPlanningAllocationID = -1 Then
            sPrev = gsGetDBValue(oClientInfo, "CheckingLog", "tdResourcePlannings", "PlanningID=" & lPlanningID, , wfEnumDataSources.wfDataSourceData)
            sPrev &= StringFunctions.vbCrLf() & sLog
            ' The combined text goes through gsStr2Sql before it is placed in the statement; the
            ' integer IDs are concatenated directly.
            sSql = " UPDATE tdResourcePlannings " & _
            " SET CheckingLog=" & DataTools.gsStr2Sql(sPrev) & _
            " WHERE PlanningID=" & lPlanningID
            glDBExecute(oClientInfo, sSql)
        Else
            sPrev = gsGetDBValue(oClientInfo, "CheckingLog", "tdResourcePlanningAllocation", "PlanningID=" & lPlanningID & _
            " AND PlanningAllocationID=" & lPlanningAllocationID, , wfEnumDataSources.wfDataSourceData)
            sPrev &= StringFunctions.vbCrLf() & sLog
            sSql = " UPDATE tdResourcePlanningAllocation " & _
           " SET CheckingLog=" & DataTools.gsStr2Sql(sPrev) & _
           " WHERE PlanningID=" & lPlanningID & _
           " AND PlanningAllocationID=" & lPlanningAllocationID
            glDBExecute(oClientInfo, sSql)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Writes start, end, direction and, optionally, the planning type to the planning row, then,
    ''' if requested, moves allocation dates to match the direction. Any exception is logged with
    ''' the SQL being built and not rethrown. The result is True once the planning row update has
    ''' run; otherwise it is the Function default, False.
    ''' </summary>
    Public Function bSetOptions(Optional ByVal FromDate As Date = #12:00:00 AM#, _
           Optional ByVal ToDate As Date = #12:00:00 AM#, _
    Optional ByVal bChangeResourceAllocationDates As Boolean = False, _
    Optional ByVal lDirection As wfEnumPlanningDirection = wfEnumPlanningDirection.Forwards, Optional ByVal lPlanningType As Integer = -1) As Boolean
        Dim sSql As String = ""
        Dim rs As Recordset
        Dim sDuration As String
        Try
            ' PlanningTypeID is added only when lPlanningType is not -1, so -1 keeps the stored
            ' type.
            sSql = " UPDATE tdResourcePlannings " & _
            " SET StartTime=" & DataTools.gsDateTime2Sql(FromDate) & _
            ", EndTime=" & DataTools.gsDateTime2Sql(ToDate) & _
            ", Direction=" & lDirection & _
            BasicFunctions.IIf(lPlanningType <> -1, " , PlanningTypeID=" & lPlanningType, "") & _
            " WHERE PlanningID=" & mlPlanningID

            glDBExecute(moClientInfo, sSql)
            bSetOptions = True

            ' Forwards aligns only FromTime and Backwards aligns only ToTime. FromTo sets both and
            ' also recalculates each allocation's Amount.
            If bChangeResourceAllocationDates Then
                Select Case lDirection
                    Case wfEnumPlanningDirection.Forwards  'Forwards
                        sSql = " UPDATE tdResourcePlanningAllocation " & _
                        " SET " & _
                        " FromTime=" & DataTools.gsDateTime2Sql(FromDate) & _
                        " WHERE PlanningID=" & mlPlanningID

                        glDBExecute(moClientInfo, sSql)
                    Case wfEnumPlanningDirection.Backwards  'Backwards
                        sSql = " UPDATE tdResourcePlanningAllocation " & _
                   " SET " & _
                   " ToTime=" & DataTools.gsDateTime2Sql(ToDate) & _
                   " WHERE PlanningID=" & mlPlanningID
                        glDBExecute(moClientInfo, sSql)
                    Case wfEnumPlanningDirection.FromTo  'From To
                        sSql = " UPDATE tdResourcePlanningAllocation " & _
                         " SET " & _
                         " FromTime=" & DataTools.gsDateTime2Sql(FromDate) & _
                         " , ToTime=" & DataTools.gsDateTime2Sql(ToDate) & _
                         " WHERE PlanningID=" & mlPlanningID

                        glDBExecute(moClientInfo, sSql)
                        ' Read after the FromTo update, so each row already carries the new
                        ' FromDate and ToDate and the amount is computed over the new window.
                        rs = grsGetPlanningAllocations(0, -1, False)
                        Do While Not rs.EOF
                            ' The new Amount is the resource's available amount within that
                            ' interval from gdGetAvailableAmountInIntervall, converted to text by
                            ' DataTypeFunctions.Str for direct use in the SQL.
                            sDuration = DataTypeFunctions.Str(ToolFunctions.gdGetAvailableAmountInIntervall(moClientInfo, rs.Item("ResourceID").lValue, rs.Item("FromTime").dtValue, rs.Item("ToTime").dtValue, "100", True, True, -1, False))
                            sSql = " UPDATE tdResourcePlanningAllocation " & _
                         " SET " & _
                         " FromTime=" & DataTools.gsDateTime2Sql(FromDate) & _
                         " , ToTime=" & DataTools.gsDateTime2Sql(ToDate) & _
                         " , Amount=" & sDuration & _
                         " WHERE PlanningID=" & mlPlanningID & _
                         " AND PlanningAllocationID=" & rs.Item("PlanningAllocationID").sValue
                            glDBExecute(moClientInfo, sSql)
                            rs.MoveNext()
                        Loop
                        rs.Close()

                End Select

            End If
        Catch ex As Exception
            ' The message holds the last statement built, which shows which of the updates was
            ' running when the error occurred.
            moClientInfo.LogSysEvent("Error in wfResources.Planning.bSetOptions:" & sSql & StringFunctions.vbCrLf & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Empties CheckingLog with the same target rules as bAddLog: the planning row by default, or
    ''' one allocation row when lPlanningAllocationID is given; -1 for lPlanningID uses this
    ''' object's planning.
    ''' </summary>
    Public Function bClearLog(ByVal oClientInfo As ClientInfo, Optional ByVal lPlanningID As Integer = -1, Optional ByVal lPlanningAllocationID As Integer = -1) As Boolean
        Dim sSql As String
        If lPlanningID = -1 Then
            lPlanningID = mlPlanningID
        End If
        If lPlanningAllocationID = -1 Then
            sSql = " UPDATE tdResourcePlannings " & _
            " SET CheckingLog=''" & _
            " WHERE PlanningID=" & lPlanningID
            glDBExecute(oClientInfo, sSql)
        Else
            sSql = " UPDATE tdResourcePlanningAllocation " & _
           " SET CheckingLog=''" & _
           " WHERE PlanningID=" & lPlanningID & _
           " AND PlanningAllocationID=" & lPlanningAllocationID
            glDBExecute(oClientInfo, sSql)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Sets a state either for one allocation, then derives the planning state from all
    ''' allocations, or, without an allocation ID, for the planning and all of its allocations at
    ''' once. A Rejected state in either branch calls mCheckAppointmentRejected.
    ''' </summary>
    Public Function bSetState(ByVal oClientInfo As ClientInfo, ByVal lState As wfEnumPlanningState, Optional ByVal lPlanningID As Integer = -1, Optional ByVal lPlanningAllocationID As Integer = -1) As Boolean
        Dim sSql As String
        Dim oAlloc As DynamicObject
        Dim bConflict As Boolean

        If lPlanningID = -1 Then
            lPlanningID = mlPlanningID
        End If
        If Not lPlanningAllocationID = -1 Then
            ' For the two collusion states the planning row is written here first, and the
            ' aggregation below then writes the planning state again.
            If lState = Planning.wfEnumPlanningState.Collusion Or lState = Planning.wfEnumPlanningState.CollusionMaster Then
                sSql = "UPDATE tdResourcePlannings SET State=" & lState & " WHERE PlanningID=" & lPlanningID
                glDBExecute(oClientInfo, sSql)
            End If
            sSql = "UPDATE tdResourcePlanningAllocation SET State=" & lState & " WHERE PlanningAllocationID=" & lPlanningAllocationID & " AND PlanningID=" & lPlanningID
            glDBExecute(oClientInfo, sSql)
            ' Reloads allocations so the loop sees the state just written to the database.
            mbLoadAllocations(oClientInfo)
            oAlloc = New DynamicObject
            ' bConflict ends True only if every allocation is Allocated. The first allocation that
            ' is not Allocated stops the loop, and oAlloc keeps pointing at it. Example: states
            ' Allocated, Rejected, Allocated stop at the second, so the planning takes Rejected.
            ' With no allocations the body never runs and bConflict stays False.
            For Each oAlloc In moColPlanningAllocations
                If oAlloc.lProp("State") = wfEnumPlanningState.Allocated Then
                    bConflict = True
                Else
                    bConflict = False
                    Exit For
                End If
            Next
            If bConflict = True Then
                sSql = "UPDATE tdResourcePlannings SET State=" & wfEnumPlanningState.Allocated & " WHERE PlanningID=" & lPlanningID
                glDBExecute(oClientInfo, sSql)
            Else
                ' Takes the state of the allocation at which the loop stopped.
                sSql = "UPDATE tdResourcePlannings SET State=" & oAlloc.lProp("State") & " WHERE PlanningID=" & lPlanningID
                glDBExecute(oClientInfo, sSql)
            End If

            If lState = wfEnumPlanningState.Rejected Then
                mCheckAppointmentRejected(oClientInfo, lPlanningID, lPlanningAllocationID)
            End If

        Else
            ' Without an allocation ID the same state is written to the planning row and to all
            ' its allocation rows, with no aggregation.
            sSql = "UPDATE tdResourcePlannings SET State=" & lState & " WHERE PlanningID=" & lPlanningID
            glDBExecute(oClientInfo, sSql)
            sSql = "UPDATE tdResourcePlanningAllocation SET State=" & lState & " WHERE PlanningID=" & lPlanningID
            glDBExecute(oClientInfo, sSql)
            If lState = wfEnumPlanningState.Rejected Then
                mCheckAppointmentRejected(oClientInfo, lPlanningID, lPlanningAllocationID)
            End If
        End If

        Return True
    End Function

    ' Create Rejection Notice 
    Private Sub mCheckAppointmentRejected(ByVal oClientInfo As ClientInfo, ByVal lPlanningID As Integer, ByVal lPlanningAllocationID As Integer)
        ' Looks up the task whose ResourcePlanningID is this planning. If one exists, it saves a
        ' new automatic task for that task's creator saying the current user rejected the
        ' appointment. When no task is found, lTaskID stays 0 and nothing is created.
        Dim lTaskID As Integer = 0
        Dim sCreatorName As String = ""
        Dim sTaskDesc As String = ""
        If gbDBExists(oClientInfo, "TaskID", "tsTasks", "ResourcePlanningID=" & lPlanningID, wfEnumDataSources.wfDataSourceData) Then
            lTaskID = glGetDBValue(oClientInfo, "TaskID", "tsTasks", "ResourcePlanningID=" & lPlanningID, 0, wfEnumDataSources.wfDataSourceData)
            sCreatorName = gsGetDBValue(oClientInfo, "CreatorName", "tsTasks", "TaskID=" & lTaskID, "", wfEnumDataSources.wfDataSourceData)
            sTaskDesc = gsGetDBValue(oClientInfo, "TaskDesc", "tsTasks", "TaskID=" & lTaskID, "", wfEnumDataSources.wfDataSourceData)
        End If

        If lTaskID > 0 Then
            Dim oTask As General.Task = New General.Task
            oTask.gbNew(oClientInfo)
            Dim oMember As DynamicObject = oTask.oMember
            ' The current user's description is appended first, then $1 is replaced by the
            ' original task description, and the result is cut to 200 characters.
            oMember.Prop("TaskDesc") = StringFunctions.Left(StringFunctions.Replace(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Termin:$1 abgelehnt von") & " " & dorrador.Sys.Main.User.gsGetUserDesc(oClientInfo), "$1", sTaskDesc), 200)
            oMember.Prop("TaskType") = General.enumTaskType.Automatic
            ' The command text is "Appointments;" followed by the original task ID, for example
            ' Appointments;42.
            oMember.Prop("TaskCommand") = "Appointments" & ";" & lTaskID
            ' Addressed to the original task's creator, with the current user recorded as this
            ' task's creator.
            oMember.Prop("UserName") = sCreatorName
            oMember.Prop("CreatorName") = oClientInfo.oClientProperties.sCurrentUser
            oMember.Prop("TaskDate") = Date.Today
            oMember.Prop("TaskDueDate") = Date.Today
            oMember.Prop("ReminderDate") = Date.Today
            ' Hour and minute are not zero-padded, so 9:05 gives "9:5:00"; start and end are the
            ' same moment.
            oMember.Prop("TaskTimeFrom") = Date.Now.Hour & ":" & Date.Now.Minute & ":00"
            oMember.Prop("TaskTimeTo") = Date.Now.Hour & ":" & Date.Now.Minute & ":00"
            oMember.Prop("TaskDone") = 0
            oTask.glSave(oClientInfo, False)
        End If


    End Sub
#End Region

End Class
