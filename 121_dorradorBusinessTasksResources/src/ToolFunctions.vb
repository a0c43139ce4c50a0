' Shared helpers that keep resource members, time model members, time model entries and planning
' allocations in the database, plus a way to build a date-time from separate date and time parts.
' Each writer builds its SQL text by concatenation, using DataTools for quoting dates, times and
' strings and msNumber2Sql for decimals, then runs it through DataMethods2. The update methods for
' resource members and time model members first insert a minimal row through the matching add
' method when none exists, then always run their UPDATE. Planning allocations enter through
' overloads that forward to the full signatures with the collision check enabled; the Seconds
' variant first rescales the amount by the resource type's time unit and then calls
' glAddPlanningAllocation, which checks for overlaps, takes the next ID and inserts.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

Partial Public Class ToolFunctions
    ''' <summary>
    ''' Public shared values, so a change made by any caller is seen by every caller in the process;
    ''' no method shown here reads them.
    ''' </summary>
    Public Shared clMaxUtilization As Integer = 100
    Public Shared mlMaxYears As Integer = 2


#Region "Public Functions ========================================================================================="


#Region "Public Tools ============================================================================================"

    ''' <summary>
    ''' Thin wrapper so callers of this class can format a date for SQL without referencing
    ''' DataTools directly.
    ''' </summary>
    Public Shared Function gsDtToSql(ByVal d As Date) As String
        gsDtToSql = dorrador.Sys.Data.DataTools.gsDateTime2Sql(d)
    End Function
    ''' <summary>
    ''' Parses both strings with CDate under the current culture, takes only hour, minute and second
    ''' from sTime, and adds them to the parsed sDate. sDate is not truncated to midnight, so a time
    ''' part inside sDate is kept and the sTime offsets are added on top of it.
    ''' </summary>
    Public Shared Function goMakeDate(ByVal sDate As String, ByVal sTime As String) As Date
        Dim lHr As Double
        Dim lMn As Double
        Dim lSec As Double
        Dim dtTmp As Date

        ' CDate(sTime) is evaluated three times; an unparsable sTime throws here before any
        ' arithmetic happens.
        lHr = CDate(sTime).Hour
        lMn = CDate(sTime).Minute
        lSec = CDate(sTime).Second
        dtTmp = CDate(sDate)

        dtTmp = dorrador.Sys.Tools.DataTypeFunctions.DateAdd("h", lHr, dtTmp)
        dtTmp = dorrador.Sys.Tools.DataTypeFunctions.DateAdd("n", lMn, dtTmp)
        dtTmp = dorrador.Sys.Tools.DataTypeFunctions.DateAdd("s", lSec, dtTmp)
        goMakeDate = dtTmp
    End Function

    ''' <summary>
    ''' Same combination for Date values. dtDate is cut to midnight first, so any time part it
    ''' carries is dropped. For example, a dtTime of 14:30:05 yields midnight of dtDate plus 14 h,
    ''' 30 min and 5 s. Milliseconds of dtTime are not carried over.
    ''' </summary>
    Public Shared Function goMakeDate(ByVal dtDate As Date, _
                                ByVal dtTime As Date) As Date
        Dim lHr As Double
        Dim lMn As Double
        Dim lSec As Double
        Dim dtTmp As Date

        lHr = dtTime.Hour
        lMn = dtTime.Minute
        lSec = dtTime.Second
        dtTmp = dtDate.Date

        dtTmp = dorrador.Sys.Tools.DataTypeFunctions.DateAdd("h", lHr, dtTmp)
        dtTmp = dorrador.Sys.Tools.DataTypeFunctions.DateAdd("n", lMn, dtTmp)
        dtTmp = dorrador.Sys.Tools.DataTypeFunctions.DateAdd("s", lSec, dtTmp)
        goMakeDate = dtTmp
    End Function

    ''' <summary>
    ''' Inserts a row linking lResourceMemberID to lResourceID only when that pair is not already
    ''' present. It returns True only after an insert; for an existing pair the function result
    ''' keeps its Boolean default of False and nothing is written.
    ''' </summary>
    Public Shared Function gbAddResMember(ByVal oClientInfo As ClientInfo, _
                                    ByVal lResourceID As Integer, _
                                    ByVal lResourceMemberID As Integer, _
                                    ByVal lMemberType As Integer, _
                                    Optional ByVal sMemberShipDesc As String = "", _
                                    Optional ByVal sAmount As String = "0", _
                                    Optional ByVal sUtilization As String = "100") As Boolean


        Dim sWhere As String
        ' Both IDs are integers, so the WHERE text consists only of digits and the fixed column
        ' names.
        sWhere = "ResourceMemberID=" & lResourceMemberID _
                    & " AND ResourceID=" & lResourceID

        Dim sSql As String
        If DataMethods.gbDBExists(oClientInfo, "ResourceMemberID", "tdResourceMembers", sWhere) Then
        Else
            ' An explicit empty string overrides the optional default, so the 100 default is
            ' restored here before formatting MaxUsage.
            If sUtilization = "" Then
                sUtilization = "100"
            End If

            ' The description is cut to 50 characters before quoting. Amount and MaxUsage pass
            ' through msNumber2Sql, so text that does not parse with the invariant culture is
            ' written as 0.
            sSql = "INSERT INTO tdResourceMembers (ResourceID,ResourceMemberID," _
                    & "MemberType,MemberShipDesc,Amount,MaxUsage)  VALUES ( " _
                    & lResourceID & "," & lResourceMemberID & "," _
                    & lMemberType & "," _
                    & DataTools.gsStr2Sql(StringFunctions.Left(sMemberShipDesc, 50)) _
                    & ", " & msNumber2Sql(sAmount) & "," & msNumber2Sql(sUtilization) & ")"

            DataMethods2.glDBExecute(oClientInfo, sSql)
            gbAddResMember = True
        End If


    End Function

    ''' <summary>
    ''' Deletes the member row for the given pair and returns True in every case that does not
    ''' throw, including when no row matched.
    ''' </summary>
    Public Shared Function gbDelResMember(ByVal oClientInfo As ClientInfo, _
                                    ByVal lResourceID As Integer, _
                                    ByVal lResourceMemberID As Integer) As Boolean


        Dim sWhere As String
        sWhere = "ResourceMemberID=" & lResourceMemberID _
                    & " AND ResourceID=" & lResourceID

        DataMethods2.glDBDelete(oClientInfo, "tdResourceMembers", sWhere)
        gbDelResMember = True

    End Function

    ''' <summary>
    ''' Upsert: when the pair is missing, the row is first created through gbAddResMember with
    ''' MemberType 0, then the UPDATE below runs in every case and overwrites Amount, description
    ''' and MaxUsage. The default utilization here is 0, unlike 100 in gbAddResMember.
    ''' </summary>
    Public Shared Function gbUpdateResMember(ByVal oClientInfo As ClientInfo, _
                        ByVal lResourceID As Integer, _
                        ByVal lResourceMemberID As Integer, _
                        Optional ByVal sMemberShipDesc As String = "", _
                        Optional ByVal sAmount As String = "0", _
                        Optional ByVal sUtilization As String = "0") As Boolean

        Dim sWhere As String
        sWhere = "ResourceMemberID=" & lResourceMemberID _
                    & " AND ResourceID=" & lResourceID

        If Not DataMethods.gbDBExists(oClientInfo, "ResourceMemberID", "tdResourceMembers", sWhere) Then
            'Add if not exists 
            gbAddResMember(oClientInfo, lResourceID, lResourceMemberID, 0, sMemberShipDesc, sAmount, sUtilization)
        End If


        Dim sSql As String
        ' Amount is converted with glCInt and MaxUsage with gcCCur followed by gs2Sql, unlike the
        ' msNumber2Sql conversion that the insert uses.
        sSql = "UPDATE tdResourceMembers " _
                & " SET Amount=" & DataTypeFunctions.glCInt(sAmount) _
                    & ", MemberShipDesc=" & DataTools.gsStr2Sql(StringFunctions.Left(sMemberShipDesc, 50)) _
                    & ", MaxUsage=" & DataTypeFunctions.gcCCur(sUtilization).gs2Sql _
                    & " WHERE " & sWhere

        DataMethods2.glDBExecute(oClientInfo, sSql)
        gbUpdateResMember = True
    End Function

    ''' <summary>
    ''' Inserts a time model membership only when the pair is new, storing just the two IDs and the
    ''' description cut to 50 characters. It returns True only when a row was inserted.
    ''' </summary>
    Public Shared Function gbAddTimeModelMember(ByVal oClientInfo As ClientInfo, _
                        ByVal lTimeModelID As Integer, _
                        ByVal lTimeModelIDMemberID As Integer, _
                        Optional ByVal sMemberShipDesc As String = "", _
                        Optional ByVal sFrom As String = "", _
                        Optional ByVal sTo As String = "") As Boolean


        Dim sWhere As String
        sWhere = "TimeModelMemberID=" & lTimeModelIDMemberID _
                    & " AND TimeModelID=" & lTimeModelID

        Dim sSql As String
        If DataMethods.gbDBExists(oClientInfo, "TimeModelMemberID", "tdTimeModelMembers", sWhere) Then
        Else
            sSql = "INSERT INTO tdTimeModelMembers (TimeModelID,TimeModelMemberID," _
                    & "MemberShipDesc)  VALUES ( " _
                    & lTimeModelID & "," & lTimeModelIDMemberID & "," _
                    & DataTools.gsStr2Sql(StringFunctions.Left(sMemberShipDesc, 50)) & ")"
            DataMethods2.glDBExecute(oClientInfo, sSql)
            gbAddTimeModelMember = True
        End If


    End Function

    ''' <summary>
    ''' Ensures the membership exists, creating it with an empty description through
    ''' gbAddTimeModelMember, then overwrites description, UseFrom and UseTo. The default literals
    ''' stand for midnight on the minimum date, and they are written as they are when the caller
    ''' omits them.
    ''' </summary>
    Public Shared Function gbUpdateTimeModelMember(ByVal oClientInfo As ClientInfo, _
                        ByVal lTimeModelID As Integer, _
                        ByVal lTimeModelMemberID As Integer, _
                        Optional ByVal sMemberShipDesc As String = "", _
                        Optional ByVal dtFrom As Date = #12:00:00 AM#, _
                        Optional ByVal dtTo As Date = #12:00:00 AM#) As Boolean

        Dim sWhere As String
        sWhere = "TimeModelMemberID=" & lTimeModelMemberID _
                    & " AND TimeModelID=" & lTimeModelID

        If Not DataMethods.gbDBExists(oClientInfo, "TimeModelMemberID", "tdTimeModelMembers", sWhere) Then
            'Add if not exists 
            gbAddTimeModelMember(oClientInfo, lTimeModelID, lTimeModelMemberID)
        End If


        Dim sSql As String
        sSql = "UPDATE tdTimeModelMembers " _
                & " SET MemberShipDesc=" & DataTools.gsStr2Sql(StringFunctions.Left(sMemberShipDesc, 50)) _
                    & ", UseFrom=" & DataTools.gsDateTime2Sql(dtFrom) _
                    & ", UseTo=" & DataTools.gsDateTime2Sql(dtTo) _
                    & " WHERE " & sWhere

        DataMethods2.glDBExecute(oClientInfo, sSql)
        gbUpdateTimeModelMember = True
    End Function

    ''' <summary>
    ''' Removes one membership identified by both IDs and returns True whenever the delete call does
    ''' not throw.
    ''' </summary>
    Public Shared Function gbDelTimeModelMember(ByVal oClientInfo As ClientInfo, _
                                        ByVal lTimeModelID As Integer, _
                                        ByVal lTimeModelMemberID As Integer) As Boolean
        Dim sWhere As String
        sWhere = "TimeModelMemberID=" & lTimeModelMemberID _
                    & " AND TimeModelID=" & lTimeModelID

        DataMethods2.glDBDelete(oClientInfo, "tdTimeModelMembers", sWhere)
        gbDelTimeModelMember = True

    End Function

    ''' <summary>
    ''' Builds the delete filter step by step. TimeModelID is always included, the day filter is
    ''' added only when lDayID is not 0, and the entry filter only when lTimeModelEntryID is not -1.
    ''' With both defaults, every entry of the time model is deleted.
    ''' </summary>
    Public Shared Function gbDelTimeModelEntry(ByVal oClientInfo As ClientInfo, _
                                        ByVal lTimeModelID As Integer, _
                                        Optional ByVal lTimeModelEntryID As Integer = -1, _
                                        Optional ByVal lDayID As Integer = 0) As Boolean

        Dim sWhere As String
        sWhere = "TimeModelID=" & lTimeModelID

        If lDayID <> 0 Then
            sWhere = sWhere & " AND IsDay=" & lDayID
        End If

        If lTimeModelEntryID <> -1 Then
            sWhere = sWhere & " AND TimeModelEntryID=" & lTimeModelEntryID
        End If

        DataMethods2.glDBDelete(oClientInfo, "tdTimeModelEntries", sWhere)
        gbDelTimeModelEntry = True

    End Function

    ''' <summary>
    ''' Like gbDelTimeModelEntry, but the day filter is always applied, so passing 0 deletes only
    ''' entries stored with IsDay=0.
    ''' </summary>
    Public Shared Sub gDelTimeModelEntry(ByVal oClientInfo As ClientInfo, _
                                        ByVal lTimeModelID As Integer, _
                                        ByVal lDayID As Integer)

        DataMethods2.glDBDelete(oClientInfo, "tdTimeModelEntries", _
                        "TimeModelID=" & lTimeModelID _
                & " AND IsDay=" & lDayID)

    End Sub

    ''' <summary>
    ''' Inserts one availability window for a time model, for a weekday (lDay) or, when lDay is -1,
    ''' for a specific date. Any exception is logged through oClientInfo and makes the function
    ''' return False.
    ''' </summary>
    Public Shared Function gbAddTimeModelEntry(ByVal oClientInfo As ClientInfo, _
                    ByVal lTimeModelID As Integer, _
                    Optional ByVal lDay As Integer = 0, _
                    Optional ByVal dtDate As Date = #12:00:00 AM#, _
                    Optional ByVal lReasonID As Integer = -1, _
                    Optional ByVal sDesc As String = "", _
                    Optional ByVal sFrom As String = "00:00:00", _
                    Optional ByVal sTo As String = "23:59:59", _
                    Optional ByVal bAvailable As Boolean = True, _
                    Optional ByVal bOverride As Boolean = False) As Boolean


        Try

            Dim lNewID As Integer
            Dim sSql As String
            ' The new entry ID is drawn before anything else, so a later failure still uses up the
            ' ID.
            lNewID = RecordID.glGetNextRecordID(oClientInfo, "tdTimeModelEntries")

            ' An explicit reason decides availability: bAvailable passed by the caller is replaced
            ' by the reason's Available flag. Without a reason, the first reason row whose flag
            ' matches bAvailable (-1 for True, 0 for False) is used, and 0 when none matches.
            If lReasonID <> -1 Then
                bAvailable = CBool(DataMethods.glGetDBValue(oClientInfo, "Available", "tdTimeModelEntryReasons", _
                                                "ReasonID=" & lReasonID))
            Else
                Dim rs As Recordset
                sSql = "SELECT TOP 1 * FROM tdTimeModelEntryReasons " _
                    & " WHERE Available=" & BasicFunctions.IIf(bAvailable, "-1", "0")
                rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql)
                If Not rs.EOF Then
                    lReasonID = rs.Item("ReasonID").lValue
                Else
                    lReasonID = 0
                End If
                rs.Close()
            End If

            ' Date-based entries (lDay -1) left at the default date are placed on today. Weekday
            ' entries keep the default date.
            If lDay = -1 Then
                If dtDate = System.DateTime.MinValue Then
                    dtDate = System.DateTime.Today
                End If
            End If

            ' Override mode first deletes entries with the same model, the same day or date, the
            ' same from and to times and the same availability, so repeated calls replace an
            ' identical window instead of stacking duplicates.
            If bOverride Then
                'Include Overridemode
                'If existing delete existing entries
                With oClientInfo
                    DataMethods2.glDBExecute(oClientInfo, _
                                "DELETE tdTimeModelEntries" _
                                & " WHERE TimeModelID=" & lTimeModelID _
                                & BasicFunctions.IIf(lDay = -1, _
                                    " AND IsDate=" & DataTools.gsDateTime2Sql(dtDate), _
                                    " AND IsDay=" & lDay) _
                                & " AND FromTime=" & DataTools.gsTime2Sql(sFrom) _
                                & " AND ToTime=" & DataTools.gsTime2Sql(sTo) _
                                & " AND Available=" & BasicFunctions.IIf(bAvailable, "-1", "0"))
                End With
            End If

            ' Both IsDay and IsDate are always written; for date entries IsDay holds -1 and for
            ' weekday entries IsDate holds whatever dtDate is at this point.
            sSql = "INSERT INTO tdTimeModelEntries(TimeModelEntryID,TimeModelID,TimeModelEntryDesc," _
                    & "IsDay,IsDate, FromTime,ToTime,Available,ReasonID)  VALUES ( " _
                    & lNewID & "," _
                    & lTimeModelID & "," _
                    & DataTools.gsStr2Sql(StringFunctions.Left(sDesc, 50)) & "," _
                    & lDay & "," _
                    & DataTools.gsDateTime2Sql(dtDate) & ", " _
                    & DataTools.gsTime2Sql(sFrom) & ", " _
                    & DataTools.gsTime2Sql(sTo) & ", " _
                    & BasicFunctions.IIf(bAvailable, "-1", "0") & ", " _
                    & lReasonID & " )"

            DataMethods2.glDBExecute(oClientInfo, sSql)

            gbAddTimeModelEntry = True
        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in gbAddTimeModelEntry:" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Rewrites an existing entry's description, date, times, reason and availability by its ID. No
    ''' existence check is made, so an unknown ID updates nothing and still returns True.
    ''' </summary>
    Public Shared Function gbUpdateTimeModelEntry(ByVal oClientInfo As ClientInfo, _
                    ByVal lTimeModelEntryID As Integer, _
                    Optional ByVal lDay As Short = 0, _
                    Optional ByVal sDate As String = "", _
                    Optional ByVal lReasonID As Integer = -1, _
                    Optional ByVal sDesc As String = "", _
                    Optional ByVal sFrom As String = "", _
                    Optional ByVal sTo As String = "", _
                    Optional ByVal bAvailable As Boolean = True) As Boolean



        ' As in gbAddTimeModelEntry, a given reason overrides bAvailable. With the default -1, the
        ' ReasonID column is later set to -1.
        If lReasonID <> -1 Then
            bAvailable = CBool(DataMethods.glGetDBValue( _
                                oClientInfo, "Available", "tdTimeModelEntryReasons", _
                                "ReasonID=" & lReasonID))
        End If

        Dim sWhere As String
        sWhere = "TimeModelEntryID=" & lTimeModelEntryID
        ' A from value that converts to a number of 24 or more stops the update before any SQL
        ' runs, and the function returns False.
        If (DataTypeFunctions.gdCDbl(sFrom) >= 24) Then
            Exit Function
        End If

        Dim sFr() As String
        Dim sTi() As String

        Dim dtFrom As Date
        Dim dtTo As Date


        ' Time strings are taken apart by hand. For example, "08:30:15" splits into three parts
        ' and gives today plus 8 h, 30 min and 15 s. Hours and minutes go through glCInt and
        ' seconds through Val. A string without a colon leaves dtFrom at its default Date value.
        If StringFunctions.InStr(1, sFrom, ":", True) Then
            sFr = StringFunctions.Split(sFrom, ":")
            dtFrom = System.DateTime.Today
            dtFrom = dorrador.Sys.Tools.DataTypeFunctions.DateAdd("h", DataTypeFunctions.glCInt(sFr(0)), dtFrom)
            If sFr.Length > 1 Then
                dtFrom = dorrador.Sys.Tools.DataTypeFunctions.DateAdd("n", DataTypeFunctions.glCInt(sFr(1)), dtFrom)
                If sFr.Length > 2 Then
                    dtFrom = dorrador.Sys.Tools.DataTypeFunctions.DateAdd("s", DataTypeFunctions.Val(sFr(2)), dtFrom)
                End If
            End If
        End If

        ' Same parsing for the end time into dtTo, with the same default when sTo has no colon.
        If StringFunctions.InStr(1, sTo, ":", True) Then
            sTi = StringFunctions.Split(sTo, ":")
            dtTo = System.DateTime.Today
            dtTo = dorrador.Sys.Tools.DataTypeFunctions.DateAdd("h", DataTypeFunctions.glCInt(sTi(0)), dtTo)
            If sTi.Length > 1 Then
                dtTo = dorrador.Sys.Tools.DataTypeFunctions.DateAdd("n", DataTypeFunctions.glCInt(sTi(1)), dtTo)
                If sTi.Length > 2 Then
                    dtTo = dorrador.Sys.Tools.DataTypeFunctions.DateAdd("s", DataTypeFunctions.Val(sTi(2)), dtTo)
                End If
            End If
        End If
        Dim sSql As String
        ' sDate is passed to gsDateTime2Sql as the raw string. Only the time parts of dtFrom and
        ' dtTo are expected to matter here, since gsTime2Sql formats them as times.
        sSql = "UPDATE tdTimeModelEntries" _
                & " SET TimeModelEntryDesc=" & DataTools.gsStr2Sql(StringFunctions.Left(sDesc, 50)) _
                    & ", IsDate=" & DataTools.gsDateTime2Sql(sDate) _
                    & ", FromTime=" & DataTools.gsTime2Sql(dtFrom) _
                    & ", ToTime=" & DataTools.gsTime2Sql(dtTo) _
                    & ", ReasonID=" & lReasonID _
                    & ", Available=" & BasicFunctions.IIf(bAvailable, "-1", "0") _
                    & " WHERE " & sWhere

        DataMethods2.glDBExecute(oClientInfo, sSql)
        gbUpdateTimeModelEntry = True
    End Function
#End Region

    ''' <summary>
    ''' Optional-parameter overload that forwards everything and adds bDisableCollisionCheck False,
    ''' so callers of this form always get the overlap check.
    ''' </summary>
    Public Shared Function glAddPlanningAllocationSeconds(ByVal oClientInfo As ClientInfo, _
                    ByVal lPlanningID As Integer, _
                    ByVal lResourceID As Integer, _
                    ByVal dtFrom As Date, _
                    ByVal dtTo As Date, _
                    Optional ByVal sMemberShipDesc As String = "", _
                    Optional ByVal sAmount As String = "0", _
                    Optional ByVal sUtilization As String = "100", _
                    Optional ByVal bIsResourceGroup As Boolean = False, _
                    Optional ByVal lGroupMasterID As Integer = 0, _
                    Optional ByVal lResourceMasterID As Integer = 0, _
                    Optional ByVal bCalcAmountFromTimes As Boolean = False) As Integer

        Return glAddPlanningAllocationSeconds(oClientInfo, lPlanningID, lResourceID, dtFrom, dtTo, _
                    sMemberShipDesc, sAmount, sUtilization, bIsResourceGroup, _
                    lGroupMasterID, lResourceMasterID, bCalcAmountFromTimes, False)
    End Function

    ''' <summary>
    ''' Converts sAmount from the resource's time unit before the allocation is inserted. The chain
    ''' is resource, then ResourceTypeID, then Unit, then the tdTimeUnits row with that name. When
    ''' no unit row exists, nothing is inserted and 0 is returned.
    ''' </summary>
    Public Shared Function glAddPlanningAllocationSeconds(ByVal oClientInfo As ClientInfo, _
                    ByVal lPlanningID As Integer, _
                    ByVal lResourceID As Integer, _
                    ByVal dtFrom As Date, _
                    ByVal dtTo As Date, _
                    ByVal sMemberShipDesc As String, _
                    ByVal sAmount As String, _
                    ByVal sUtilization As String, _
                    ByVal bIsResourceGroup As Boolean, _
                    ByVal lGroupMasterID As Integer, _
                    ByVal lResourceMasterID As Integer, _
                    ByVal bCalcAmountFromTimes As Boolean, _
                    ByVal bDisableCollisionCheck As Boolean) As Integer

        Dim cAmount As Decimal = DataTypeFunctions.gcCCur(sAmount)
        Dim lNewID As Integer
        Dim lResourceTypeID As Integer
        Dim rs As Recordset
        Dim sWhere As String = " ResourceID=" & lResourceID

        lResourceTypeID = DataMethods.glGetDBValue(oClientInfo, "ResourceTypeID", "tdResources", sWhere)
        sWhere = " ResourceTypeID=" & lResourceTypeID
        Dim sUnit As String = DataMethods.gsGetDBValue(oClientInfo, "Unit", "tdResourceTypes", sWhere)

        rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdTimeUnits WHERE UnitName=" & sUnit.gs2Sql)
        If rs.EOF Then
            rs.Close()
        Else
            ' IsDivide -1 multiplies by UnitFactor, otherwise the amount is divided, and only when
            ' the factor is nonzero. For example, with UnitFactor 3600 and IsDivide 0, an amount
            ' of 7200 becomes 2; with IsDivide -1, an amount of 2 becomes 7200.
            If rs.Item("IsDivide").lValue = -1 Then
                cAmount = cAmount * rs.Item("UnitFactor").lValue
            ElseIf rs.Item("UnitFactor").lValue <> 0 Then
                cAmount = cAmount / rs.Item("UnitFactor").lValue
            End If
            rs.Close()

            ' bIgnoreTimeModel is always False on this path. The amount is turned back into text
            ' with CStr, so its decimal separator depends on the current culture;
            ' glAddPlanningAllocation later replaces commas with dots.
            lNewID = glAddPlanningAllocation(oClientInfo, lPlanningID, lResourceID, dtFrom, dtTo, _
                        sMemberShipDesc, CStr(cAmount), sUtilization, bIsResourceGroup, _
                        lGroupMasterID, lResourceMasterID, bCalcAmountFromTimes, False, bDisableCollisionCheck)
        End If

        glAddPlanningAllocationSeconds = lNewID
    End Function

    ''' <summary>
    ''' Optional-parameter overload that forwards with the collision check enabled.
    ''' </summary>
    Public Shared Function glAddPlanningAllocation(ByVal oClientInfo As ClientInfo, _
                    ByVal lPlanningID As Integer, _
                    ByVal lResourceID As Integer, _
                    ByVal dtFrom As Date, _
                    ByVal dtTo As Date, _
                    Optional ByVal sMemberShipDesc As String = "", _
                    Optional ByVal sAmount As String = "0", _
                    Optional ByVal sUtilization As String = "100", _
                    Optional ByVal bIsResourceGroup As Boolean = False, _
                    Optional ByVal lGroupMasterID As Integer = 0, _
                    Optional ByVal lResourceMasterID As Integer = 0, _
                    Optional ByVal bCalcAmountFromTimes As Boolean = False, _
                    Optional ByVal bIgnoreTimeModel As Boolean = False) As Integer

        Return glAddPlanningAllocation(oClientInfo, lPlanningID, lResourceID, dtFrom, dtTo, _
                    sMemberShipDesc, sAmount, sUtilization, bIsResourceGroup, _
                    lGroupMasterID, lResourceMasterID, bCalcAmountFromTimes, bIgnoreTimeModel, False)
    End Function

    ''' <summary>
    ''' Inserts one allocation of a resource to a planning and returns its new PlanningAllocationID.
    ''' It returns 0 when an overlap blocks the insert; in that case a translated error is added to
    ''' oClientInfo.oErrors.
    ''' </summary>
    Public Shared Function glAddPlanningAllocation(ByVal oClientInfo As ClientInfo, _
                    ByVal lPlanningID As Integer, _
                    ByVal lResourceID As Integer, _
                    ByVal dtFrom As Date, _
                    ByVal dtTo As Date, _
                    ByVal sMemberShipDesc As String, _
                    ByVal sAmount As String, _
                    ByVal sUtilization As String, _
                    ByVal bIsResourceGroup As Boolean, _
                    ByVal lGroupMasterID As Integer, _
                    ByVal lResourceMasterID As Integer, _
                    ByVal bCalcAmountFromTimes As Boolean, _
                    ByVal bIgnoreTimeModel As Boolean, _
                    ByVal bDisableCollisionCheck As Boolean) As Integer

        Dim lNewID As Integer
        Dim sSql As String
        Dim sWhere As String
        Dim oResource As Resource

        If Not bDisableCollisionCheck Then
            ' The overlap test runs only for a real interval: both ends above Date.MinValue and
            ' dtTo after dtFrom. Open or reversed intervals skip it.
            If dtFrom > Date.MinValue AndAlso dtTo > Date.MinValue AndAlso dtTo > dtFrom Then
                ' The three OR branches cover an existing start inside the new range, an existing
                ' end inside it, and an existing allocation spanning it. For example, an existing
                ' 08:00-12:00 allocation collides with a new 10:00-14:00 one through its end. An
                ' existing 08:00-10:00 allocation does not collide with a new 10:00-12:00 one,
                ' because the boundaries are strict where the ranges touch.
                sWhere = "ResourceID=" & lResourceID _
                        & " AND PlanningID=" & lPlanningID _
                        & String.Format(" AND ((FromTime >= {0} AND FromTime < {1}) OR (ToTime > {0} AND ToTime <= {1}) OR (FromTime <= {0} AND ToTime >= {1}))", _
                                DataTools.gsDateTime2Sql(dtFrom), DataTools.gsDateTime2Sql(dtTo))

                If DataMethods.gbDBExists(oClientInfo, "1", "tdResourcePlanningAllocation", sWhere) Then
                    oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Ressourcenbelegung kollidiert mit den Plandaten."))
                    Return 0
                End If
            End If
        End If

        ' The ID is taken per planning after the collision check, so a rejected request does not
        ' use up an ID.
        lNewID = glGetNextPlanningAllocationID(oClientInfo, lPlanningID)

        If sAmount = "" Then
            sAmount = "0"
        End If

        If sUtilization = "" Then
            sUtilization = "100"
        End If

        ' Group allocations without a description get the translated group label. Any description
        ' is cut to 200 characters on insert.
        If bIsResourceGroup And sMemberShipDesc = "" Then
            sMemberShipDesc = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Ressource-Gruppe")
        End If

        ' When asked, the caller's amount is replaced by the amount available for the resource
        ' over dtFrom to dtTo, computed by gdGetAvailableAmountInIntervall with utilization "100".
        If bCalcAmountFromTimes Then
            oResource = New Resource
            sAmount = DataTypeFunctions.Str(gdGetAvailableAmountInIntervall(oClientInfo, lResourceID, dtFrom, dtTo, _
                            "100", True, True, -1, bIgnoreTimeModel))
        End If

        ' Commas in the amount become dots before msNumber2Sql, so "1,5" is stored as 1.5 instead
        ' of falling back to 0. IsGroup is written as -1 or 0 to match the Boolean convention used
        ' by the other inserts.
        sSql = "INSERT INTO tdResourcePlanningAllocation (PlanningAllocationID,PlanningID,ResourceID," _
                & "FromTime,ToTime,PlanningAllocationDesc,Amount, MaxUsage,IsGroup, GroupMasterID, ResourceMasterID)  VALUES ( " _
                & lNewID & "," _
                & lPlanningID & "," _
                & lResourceID & "," _
                & DataTools.gsDateTime2Sql(dtFrom) & "," _
                & DataTools.gsDateTime2Sql(dtTo) & "," _
                & DataTools.gsStr2Sql(StringFunctions.Left(sMemberShipDesc, 200)) & ", " _
                & msNumber2Sql(StringFunctions.Replace(sAmount, ",", ".", True)) & ", " _
                & msNumber2Sql(sUtilization) & "," _
                & BasicFunctions.IIf(bIsResourceGroup, "-1", "0") & "," _
                & lGroupMasterID & "," _
                & lResourceMasterID & ")"

        DataMethods2.glDBExecute(oClientInfo, sSql)
        glAddPlanningAllocation = lNewID
    End Function

    ''' <summary>
    ''' Parses with the invariant culture and NumberStyles.Float, so a dot decimal, a sign and an
    ''' exponent are accepted, while a comma or thousands separator makes TryParse fail. On failure
    ''' cValue stays 0 and "0" is returned. The result is always formatted with the invariant
    ''' culture, so the SQL text gets a dot separator whatever the server culture is.
    ''' </summary>
    Private Shared Function msNumber2Sql(ByVal sValue As String) As String
        Dim cValue As Decimal
        Decimal.TryParse(sValue, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, cValue)
        msNumber2Sql = cValue.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function


#End Region

End Class
