' Shared helpers for resource planning that work on the planning, allocation and resource tables
' through SQL built by string concatenation. glAddPlanningAllocationFromGroup reads a group
' allocation row, asks group scoring for a concrete resource and time window, and adds a new
' planning allocation for it. The other methods update or delete planning allocation rows, create
' plannings, user resources and resource allocations, and compute next IDs as MAX+1 within a
' calendar or planning. gbMoveEntries filters allocations by resource permission and then shifts
' each remaining one by whole days through Calendar. No state is shared between calls other than
' the database.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data.Extensions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Permissions
Partial Public Class ToolFunctions

    ''' <summary>
    ''' Ueberträgt Gruppen-Scoring als Ist-Belegung in Datenbank
    ''' </summary>
    Public Shared Function glAddPlanningAllocationFromGroup(oClientInfo As ClientInfo, lPlanningID As Int32, lPlanningAllocationID As Int32, Optional bChangeToCalculatedDates As Boolean = True) As Integer
        Dim dtFrom As Date
        Dim dtTo As Date
        Dim dtOrigFrom As Date
        Dim dtOrigTo As Date
        Dim lDoneAllocationID As Int32
        Dim lResourceID As Int32
        Dim oPlanning As New Planning
        Dim rs As Recordset
        Dim sPlanningAllocationDesc2 As String
        Dim lSQL As String
        Dim ex As Exception
        Dim ePlanningDirection As Planning.wfEnumPlanningDirection

        Try
            ' Loads the group allocation row; oPlanning is initialized separately only to read its
            ' planning direction.
            lSQL = "SELECT * FROM tdResourcePlanningAllocation WHERE PlanningID=" & lPlanningID & " AND PlanningAllocationID=" & lPlanningAllocationID
            rs = grsGetDBRecordsetDirect(oClientInfo, lSQL)
            oPlanning.bInit(oClientInfo, lPlanningID)
            If Not rs.EOF Then
                ' The row's ResourceID is used as ResourceGroupID here, so on this path the row
                ' refers to a resource group; its description goes into the new allocation's text.
                sPlanningAllocationDesc2 = gsGetDBValue(oClientInfo, "ResourceGroupDesc", "tdResourceGroups", "ResourceGroupID=" & rs.Item("ResourceID").sValue, "")

                ' The original bounds are kept before one of them is cleared below, because the
                ' branch that keeps the original dates inserts exactly these values.
                dtOrigFrom = rs.Item("FromTime").dtValue
                dtOrigTo = rs.Item("ToTime").dtValue
                ' Muss der Letzte oder nur eine Minute verfügbar sein ?
                Select Case oPlanning.lDirection
                    Case Planning.wfEnumPlanningDirection.Backwards
                        rs.Item("ToTime").Value = Date.MinValue
                    Case Planning.wfEnumPlanningDirection.forwards
                        rs.Item("FromTime").Value = Date.MinValue
                End Select
                ' dtFrom and dtTo are assigned nowhere else in this method, so the
                ' calculated-dates branch relies on this call to fill them; -1 as the result means
                ' no resource was chosen.
                lResourceID = ToolFunctions.glGetResourceGroupScoring2(oClientInfo,
                                    rs.Item("ResourceID").lValue, rs.Item("FromTime").dtValue, rs.Item("ToTime").dtValue,
                                    rs.Item("Amount").lValue, rs.Item("MaxUsage").lValue,
                                    0, dtFrom, dtTo)
                If lResourceID <> -1 Then
                    If bChangeToCalculatedDates Then
                        ' Both branches pass the same description, amount, usage, False and
                        ' lPlanningAllocationID; only the time window differs, calculated or
                        ' original.
                        lDoneAllocationID = glAddPlanningAllocation(oClientInfo, lPlanningID, lResourceID, dtFrom, dtTo,
                                             gsTranslate(oClientInfo, "Scoring aus Gruppe: " & sPlanningAllocationDesc2), rs.Item("Amount").sValue, rs.Item("MaxUsage").sValue, False, lPlanningAllocationID)
                    Else
                        lDoneAllocationID = glAddPlanningAllocation(oClientInfo, lPlanningID, lResourceID, dtOrigFrom, dtOrigTo,
                                             gsTranslate(oClientInfo, "Scoring aus Gruppe: " & sPlanningAllocationDesc2), rs.Item("Amount").sValue, rs.Item("MaxUsage").sValue, False, lPlanningAllocationID)
                    End If
                Else
                    ' -1 signals that scoring found no resource; when no row matches at all,
                    ' lDoneAllocationID keeps its Int32 default of 0 and 0 is returned.
                    lDoneAllocationID = -1
                End If
                End If
            Return lDoneAllocationID
        Catch ex
            ' Failures are logged with the method name and rethrown, so callers still receive the
            ' exception.
            oClientInfo.LogSysEvent("Error in wfResources.Toolfunctions.glAddPlanningAllocationFromGroup:" & vbCrLf & ex.Message)
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Forwards to the full overload with an empty second description, which that overload writes
    ''' unconditionally.
    ''' </summary>
    Public Shared Function gbUpdatePlanningAllocation(oClientInfo As ClientInfo, lPlanningID As Int32, lPlanningAllocationID As Int32, dtFrom As Date, dtTo As Date, Optional lResourceID As Int32 = 0, Optional sMemberShipDesc As String = "", Optional sAmount As String = "0", Optional sAmountPerDay As String = "0", Optional sUtilization As String = "100") As Boolean
        Return gbUpdatePlanningAllocation(oClientInfo, lPlanningID, lPlanningAllocationID, dtFrom, dtTo, lResourceID, sMemberShipDesc, sAmount, sAmountPerDay, sUtilization, "")
    End Function

    Public Shared Function gbUpdatePlanningAllocation(oClientInfo As ClientInfo, lPlanningID As Int32, lPlanningAllocationID As Int32, dtFrom As Date, dtTo As Date, lResourceID As Int32, sMemberShipDesc As String, sAmount As String, sAmountPerDay As String, sUtilization As String, sPlanningAllocationDesc2 As String) As Boolean
        Dim sWhere As String
        Dim sSQL As String

        sWhere = "PlanningAllocationID=" & lPlanningAllocationID & " AND PlanningID=" & lPlanningID
        ' Returns False without writing when no row matches; otherwise True is returned after the
        ' update, whatever the row count.
        If Not gbDBExists(oClientInfo, "ResourceID", "tdResourcePlanningAllocation", sWhere) Then
            Return False
        End If

        ' Numeric fields arrive as strings and go through gcCCur before quoting; ResourceID is
        ' only changed when lResourceID is non-zero, so the default 0 keeps the current resource.
        sSQL = "UPDATE tdResourcePlanningAllocation " & _
            " SET " & _
                " FromTime=" & gsDateTime2Sql(dtFrom) & " ," & _
                "ToTime=" & gsDateTime2Sql(dtTo) & " ," & _
                "PlanningAllocationDesc=" & gs2Sql(sMemberShipDesc, 200) & " ," & _
                "Amount= " & gs2Sql(gcCCur(sAmount)) & " ," & _
                "AmountPerDay= " & gs2Sql(gcCCur(sAmountPerDay)) & " ," & _
                "MaxUsage= " & gs2Sql(gcCCur(sUtilization)) & _
                IIf(lResourceID <> 0, ",ResourceID= " & lResourceID, "") & _
                " ,PlanningAllocationDesc2=" & gs2Sql(sPlanningAllocationDesc2, 200) & _
                " WHERE " & sWhere
        glDBExecute(oClientInfo, sSQL)
        Return True
    End Function

    Public Shared Function gbDelPlanningAllocation(oClientInfo As ClientInfo, lPlanningID As Int32, lPlanningAllocationID As Int32) As Boolean
        Dim sWhere As String

        sWhere = "PlanningAllocationID=" & lPlanningAllocationID & " AND PlanningID=" & lPlanningID
        ' Deletes without checking for existence and always reports True.
        glDBDelete(oClientInfo, "tdResourcePlanningAllocation", sWhere)
        Return True
    End Function

    ''' <summary>
    ''' Builds HH:mm:ss by prefixing a zero to single-digit parts, for example 7h 5m 9s becomes
    ''' "07:05:09"; returns an empty string when gbDate rejects the value.
    ''' </summary>
    Public Shared Function gsGetTimeFromDate(dtDateTime As Date) As String
        If Not gbDate(dtDateTime) Then Return ""
        Return IIf(Len(CStr(DatePart("h", dtDateTime))) = 1, "0", "") &
            DatePart("h", dtDateTime) & ":" &
            IIf(Len(CStr(DatePart("n", dtDateTime))) = 1, "0", "") &
            DatePart("n", dtDateTime) & ":" &
            IIf(Len(CStr(DatePart("s", dtDateTime))) = 1, "0", "") &
            DatePart("s", dtDateTime)
    End Function

    ''' <summary>
    ''' Adds dtTime's hour, minute, second and millisecond to dtCurr without clearing dtCurr's own
    ''' time, so a midnight value plus 14:30:15 gives 14:30:15, but a value already at 08:00 gives
    ''' 22:30:15.
    ''' </summary>
    Public Shared Function gdtAddTime2Date(dtCurr As Date, dtTime As Date) As Date
        gdtAddTime2Date = dtCurr.AddHours(DatePart("h", dtTime))
        gdtAddTime2Date = gdtAddTime2Date.AddMinutes(DatePart("n", dtTime))
        gdtAddTime2Date = gdtAddTime2Date.AddSeconds(DatePart("s", dtTime))
        gdtAddTime2Date = gdtAddTime2Date.AddMilliseconds(dtTime.Millisecond)
    End Function

    Public Shared Function gsGetDate(dtDateTime As Date) As String
        If Not gbDate(dtDateTime) Then Return ""
        ' Uses the fixed pattern dd.MM.yyyy, independent of the current culture.
        Return dtDateTime.ToString("dd.MM.yyyy")
    End Function

    Public Shared Function glCreateUserResource(oClientInfo As ClientInfo,
                                                Optional sUserInitials As String = "",
                                                Optional lResourceTypeID As Int32 = 99,
                                                Optional sResourceDesc As String = "",
                                                Optional lTimeModelID As Int32 = 0, Optional lResourceGroupID As Int32 = 0) As Int32
        Dim lResourceID As Int32
        Dim sWhere As String
        Dim sSQL As String
        ' Without initials, the resource is created for the current user.
        If sUserInitials = "" Then sUserInitials = oClientInfo.oClientProperties.sCurrentUser

        sWhere = "UserInitials=" & gsStr2Sql(sUserInitials) & " "
        ' An existing resource with these initials is returned as is, so repeated calls do not
        ' create a second resource for the same initials; -1 is the not-found default.
        lResourceID = glGetDBValue(oClientInfo, "ResourceID", "tdResources", sWhere, -1)
        If lResourceID <> -1 Then Return lResourceID

        ' Without a description, one is read from tsUsers by combining UserName and UserDesc.
        If sResourceDesc = "" And sUserInitials <> "" Then sResourceDesc = gsGetDBValue(oClientInfo, "UserName+','+UserDesc", "tsUsers", "UserInitials=" & gs2Sql(sUserInitials), "", 3)
        ' For type 99 under the ASP2 edition the description is replaced by the translated word
        ' plus the initials, even when the caller supplied one.
        If lResourceTypeID = 99 AndAlso Editions.gbCheckDBEditions(oClientInfo, "ASP2") Then
            sResourceDesc = gsTranslate(oClientInfo, "Ressource") & " " & sUserInitials
        End If

        lResourceID = RecordID.glGetNextRecordID(oClientInfo, "tdResources")

        ' The description is cut to 200 characters before quoting.
        sSQL = "INSERT INTO tdResources " &
                "(ResourceID,ResourceTypeID,ResourceDesc,TimeModelID,ResourceGroupID,UserInitials) " &
                " VALUES ( " & lResourceID & "," & lResourceTypeID & "," & gsStr2Sql(Left(sResourceDesc, 200)) & "," & lTimeModelID & ", " & lResourceGroupID & "," & gsStr2Sql(sUserInitials) & ")"
        glDBExecute(oClientInfo, sSQL)

        Return lResourceID
    End Function

    Public Shared Function glCreatePlanning(oClientInfo As ClientInfo,
                                            Optional ByVal sPlanningDesc As String = "", Optional ByVal lPlanningTypeID As Int32 = 0, Optional ByVal lEntityMasterID As Int32 = -1, Optional ByVal dtFrom As Date = #12:00:00 AM#, Optional ByVal dtTo As Date = #12:00:00 AM#, Optional sUserInitials As String = "") As Int32

        ' The ID is reserved before the insert and returned whichever insert succeeds.
        Dim lPlanningID As Int32 = RecordID.glGetNextRecordID(oClientInfo, "tdResourcePlannings")
        Dim lSQL As String
        Dim ex As Exception

        ' Owner defaults to the current user and the description to translated text plus the
        ' current timestamp.
        If sUserInitials = "" Then sUserInitials = oClientInfo.oClientProperties.sCurrentUser
        If sPlanningDesc = "" Then
            sPlanningDesc = gsTranslate(oClientInfo, "Plan,erstellt am:") & Date.Now.ToString
        End If
        ' The first insert includes Owner; if it throws for any reason, a second insert without
        ' the Owner column is tried, and the caught exception is discarded.
        Try
            lSQL = "INSERT INTO tdResourcePlannings (PlanningID,PlanningTypeID,PlanningDesc,EntityMasterID, StartTime, EndTime,Owner) " &
                " VALUES ( " & lPlanningID & "," & lPlanningTypeID & "," & gsStr2Sql(Left(sPlanningDesc, 200)) & "," & lEntityMasterID & "," & gsDateTime2Sql(dtFrom) & "," & gsDateTime2Sql(dtTo) & "," & gsStr2Sql(sUserInitials) & ")"
            glDBExecute(oClientInfo, lSQL)
        Catch ex
            lSQL = "INSERT INTO tdResourcePlannings (PlanningID,PlanningTypeID,PlanningDesc,EntityMasterID, StartTime, EndTime) " &
            " VALUES ( " & lPlanningID & "," & lPlanningTypeID & "," & gsStr2Sql(Left(sPlanningDesc, 200)) & "," & lEntityMasterID & "," & gsDateTime2Sql(dtFrom) & "," & gsDateTime2Sql(dtTo) & ")"
            glDBExecute(oClientInfo, lSQL)
        End Try

        Return lPlanningID

    End Function

    Public Shared Function glCreatePlanning(oClientInfo As ClientInfo, bCreateBaseNumber As Boolean,
                                            Optional ByVal sPlanningDesc As String = "", Optional ByVal lPlanningTypeID As Int32 = 0, Optional ByVal lEntityMasterID As Int32 = -1, Optional ByVal dtFrom As Date = #12:00:00 AM#, Optional ByVal dtTo As Date = #12:00:00 AM#, Optional sUserInitials As String = "") As Int32
        Dim lPlanningID As Int32
        lPlanningID = glCreatePlanning(oClientInfo, sPlanningDesc, lPlanningTypeID, lEntityMasterID, dtFrom, dtTo, sUserInitials)
        ' The planning number is written by a separate update after the row exists, and only when
        ' bCreateBaseNumber is set.
        If bCreateBaseNumber Then glDBUpdate(oClientInfo, "tdResourcePlannings", "PlanningNumber=" & gsStr2Sql(BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "Plannings")), "PlanningID=" & lPlanningID)
        Return lPlanningID
    End Function
    Public Shared Function gbDeletePlanning(oClientInfo As ClientInfo, lPlanningID As Int32) As Boolean
        Dim lSQL As String
        ' Deletion is refused with False when any tdResourceAllocation row still references this
        ' planning as AllocationPlanID.
        Dim lCountAllocation As Int32 = glGetDBCount(oClientInfo, "tdResourceAllocation", "AllocationPlanID=" & lPlanningID)

        If lCountAllocation > 0 Then Return False
        glDBDelete(oClientInfo, "tdResourceAllocation", "AllocationPlanID=" & lPlanningID)
        ' Removes the planning row, then its planning allocation rows.
        glDBDelete(oClientInfo, "tdResourcePlannings", "PlanningID=" & lPlanningID)
        glDBDelete(oClientInfo, "tdResourcePlanningAllocation", "PlanningID=" & lPlanningID)
        Return True
    End Function

    Public Shared Function glCreateResourceAllocation(oClientInfo As ClientInfo,
                                         lResourceID As Int32,
                                         Optional lCalendarID As Int32 = 0, Optional lAllocationPlanID As Int32 = 0,
                                         Optional sFrom As String = "", Optional sTo As String = "",
                                         Optional lPriority As wfEnumAllocationPriority = wfEnumAllocationPriority.Middle,
                                         Optional lAmount As Int32 = 0, Optional lUtilization As Int32 = 100, Optional lAbsenceID As Int32 = 0, Optional ByVal sEntryDesc As String = "") As Int32
        Dim sSQL As String
        Dim lAllocationID As Int32

        ' The next ID is computed before the bounds are checked; with an empty sFrom or sTo
        ' nothing is inserted and 0 is returned.
        lAllocationID = glGetNextAllocationID(oClientInfo, lCalendarID)
        If sFrom = "" Or sTo = "" Then Return 0
        ' An amount of 0 is replaced by the FullAllocation of the resource's type, with 0 as the
        ' fallback.
        If lAmount = 0 Then lAmount = glGetDBValue(oClientInfo, "FullAllocation", "tdResourceTypes", "ResourceTypeID=" & glGetResourceType(oClientInfo, lResourceID), 0)
        ' The priority enum is written as its numeric value and the description is cut to 50
        ' characters.
        sSQL = "INSERT INTO tdResourceAllocation " &
               "(AllocationID,CalendarID,AllocationPlanID, ResourceID,AllocFrom,AllocTo,AllocAmount,AllocPriority, Utilization,AbsenceID,AllocDesc) " &
               " VALUES ( " & lAllocationID & "," & lCalendarID & "," & lAllocationPlanID & "," & lResourceID & "," & gsDateTime2Sql(sFrom) & "," & gsDateTime2Sql(sTo) & "," & lAmount & ", " & lPriority & ", " & lUtilization & "," & lAbsenceID & "," & gsStr2Sql(Left(sEntryDesc, 50)) & ")"
        glDBExecute(oClientInfo, sSQL)
        Return lAllocationID
    End Function

    Public Shared Function glGetResourceType(oClientInfo As ClientInfo, lResourceID As Int32) As Int32

        Return glGetDBValue(oClientInfo, "ResourceTypeID", "tdResources", "ResourceID=" & lResourceID)
    End Function

    ''' <summary>
    ''' IDs are unique only within one CalendarID: if the highest existing ID is 41, the result is
    ''' 42; with no rows or a NULL maximum, it is 1.
    ''' </summary>
    Public Shared Function glGetNextAllocationID(oClientInfo As ClientInfo, Optional lCalendarID As Int32 = 0) As Int32
        Dim lNextRecordID As Int32
        Dim rs As Recordset
        Dim sWhere As String
        Dim sSQL As String

        sWhere = " CalendarID=" & lCalendarID
        sSQL = "SELECT MAX(AllocationID) FROM tdResourceAllocation " & _
                " WHERE " & sWhere

        rs = grsGetDBRecordsetDirect(oClientInfo, sSQL)
        If rs.EOF Then
            lNextRecordID = 1
        ElseIf IsDBNull(rs.Fields(0).Value) Then
            lNextRecordID = 1
        Else
            lNextRecordID = rs.Fields(0).lValue + 1
        End If
        glGetNextAllocationID = lNextRecordID
        rs.Close()
    End Function

    ''' <summary>
    ''' Same MAX+1 scheme, scoped to one planning: with no allocations the first ID is 1.
    ''' </summary>
    Public Shared Function glGetNextPlanningAllocationID(oClientInfo As ClientInfo, lPlanningID As Int32) As Int32
        Dim lNextRecordID As Int32
        Dim rs As Recordset
        Dim sWhere As String
        Dim sSQL As String

        sWhere = " PlanningID=" & lPlanningID
        sSQL = "SELECT MAX(PlanningAllocationID) FROM tdResourcePlanningAllocation " &
                " WHERE " & sWhere

        rs = grsGetDBRecordsetDirect(oClientInfo, sSQL)
        If rs.EOF Then
            lNextRecordID = 1
        ElseIf IsDBNull(rs.Fields(0).Value) Then
            lNextRecordID = 1
        Else
            lNextRecordID = rs.Fields(0).lValue + 1
        End If
        glGetNextPlanningAllocationID = lNextRecordID
        rs.Close()
    End Function


    ''' <summary>
    ''' bDayMax takes precedence over bDayMin; a non-empty sTime is returned unchanged and
    ''' unchecked, and an empty one becomes midnight.
    ''' </summary>
    Public Shared Function gsFormatTime(ByVal sTime As String, Optional ByVal bDayMax As Boolean = False, Optional ByVal bDayMin As Boolean = False) As String
        If bDayMax Then Return "23:59:59:999"
        If bDayMin Then Return "00:00:00"
        If sTime = "" Then
            Return "00:00:00"
        Else
            Return sTime
        End If
    End Function

    ''' <summary>
    ''' Only sDate is validated; sTime is appended after a space, and an invalid date yields an
    ''' empty string.
    ''' </summary>
    Public Shared Function gsFormatDateTime(ByVal sDate As String, Optional ByVal sTime As String = "00:00:00") As String
        If Not IsDate(sDate) Then Return ""
        Return sDate & " " & sTime
    End Function

    '+++ Move allocated Time
    Public Shared Function gbMoveEntries(oClientInfo As ClientInfo, sFromDate As String, sToDate As String, Optional ByVal lAllocationID As Int32 = -1, Optional ByVal lCalendarID As Integer = 0) As Boolean
        Dim oCalendar As Calendar
        Dim oResource As Resource
        Dim rs As Recordset
        Dim sWhere As String
        Dim sSQL As String
        Dim lResourceID As Integer

        ' All selection is limited to one calendar; a given AllocationID selects that single
        ' entry, and otherwise every entry starting between 00:00:00 and 23:59:59 on sFromDate is
        ' selected.
        sWhere = " CalendarID=" & lCalendarID

        'Entries are only moved on same day (FromDate)
        If lAllocationID <> -1 Then
            sWhere = sWhere & " AND AllocationID=" & lAllocationID
        Else
            sWhere = sWhere & " AND AllocFrom >=" & gsDateTime2Sql(goMakeDate(sFromDate, "00:00:00")) & " AND AllocFrom <=" & gsDateTime2Sql(goMakeDate(sFromDate, "23:59:59"))
        End If

        sSQL = "SELECT * FROM tdResourceAllocation WHERE " & sWhere

        rs = grsGetDBRecordsetDirect(oClientInfo, sSQL)

        'Check for Resource permissions
        oResource = New Resource
        ' First pass: rs.Delete is called for each row whose resource fails
        ' bCheckResourcePermission, before any entry is moved.
        Do While Not rs.EOF
            lResourceID = rs.Fields("ResourceID").lValue
            oResource.bInit(oClientInfo, lResourceID)
            If Not oResource.bCheckResourcePermission Then
                rs.Delete()
            End If
            rs.MoveNext()
        Loop
        oResource = Nothing
        ' The recordset is rewound only when rows remain, so the move pass starts at the first
        ' row.
        If rs.RecordCount > 0 Then rs.MoveFirst()

        oCalendar = New Calendar

        ' Each remaining allocation is loaded into Calendar and moved by the signed day
        ' difference: a later target moves forwards, and an earlier or equal one uses backwards;
        ' three days earlier passes -3.
        Do While Not rs.EOF
            oCalendar.bInit(oClientInfo, lCalendarID, rs.Fields("AllocationID").lValue)
            If CDate(sFromDate) < CDate(sToDate) Then
                oCalendar.bMove(Calendar.wfEnumCalMoving.forwards, 0, DateDiff("d", CDate(sFromDate), CDate(sToDate)), 0, 0)
            Else
                oCalendar.bMove(Calendar.wfEnumCalMoving.backwards, 0, DateDiff("d", CDate(sFromDate), CDate(sToDate)), 0, 0)
            End If
            rs.MoveNext()
        Loop
        rs.Close()
        oCalendar = Nothing

        ' Returns True whether or not any entry was moved.
        Return True
    End Function

End Class
