' Renders hour-by-hour HTML day timetables for one resource of the current planning, and moves its
' planning allocations to new times. The two render methods use the committed allocations in
' tdResourceAllocation for this planning. The first method uses calendar-derived projected
' allocations instead when the planning is not in the Allocated state. Both emit one table row per
' hour and fill the second cell from whichever allocation covers that hour. Everything is keyed on
' the shared members mlPlanningID and moClientInfo. The move method rewrites FromTime and ToTime
' in tdResourcePlanningAllocation, and for an Allocated planning it removes the committed
' allocations before the loop and transfers them again afterwards.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Tools
Imports dorrador.Sys
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Main.Permissions
Imports dorrador.Sys.Communication
Imports dorrador.BusinessTasks.Projects

Partial Public Class Planning


#Region "Members"

#End Region


    ''' <summary>
    ''' Builds the interactive day table for the resource in rsPlanningAllocation on dtCurrDate.
    ''' Hour rows accept drops, and allocation cells can be dragged, reporting back through the
    ''' client functions mDragOver and mDragEnd. It returns an empty string when a projected (not
    ''' yet allocated) planning has no piece on that day.
    ''' </summary>
    Public Function sGetDayTimeTableHTML(ByVal oclientinfo As Sys.Data.ClientInfo, Optional ByVal lFontSize As Integer = 8, Optional ByRef rsPlanningAllocation As dorrador.Sys.Data.Recordset = Nothing, Optional ByVal dtCurrDate As Date = #12:00:00 AM#) As String
        Dim oHtml As New FastString
        Dim i As Integer
        Dim lTimemodelTo As Integer
        Dim lTimemodelFrom As Integer
        ' The 0–23 defaults stay in effect whenever the boundary lookup below throws, because the
        ' Catch is empty.
        Dim lBeginTime As Integer = 0
        Dim lEndTime As Integer = 23
        Try
            ' The first and last rows come from the hours of the resource's earliest and latest
            ' available times on the day, so a resource available from 07:00 to 18:00 gets rows 7
            ' to 18 only.
            lBeginTime = gdtGetAvailableBoundaryDate(moClientInfo, rsPlanningAllocation("ResourceID").lValue, dtCurrDate, True, False, 100).Hour
            lEndTime = gdtGetAvailableBoundaryDate(moClientInfo, rsPlanningAllocation("ResourceID").lValue, dtCurrDate, False, False, 100).Hour
        Catch

        End Try
        Dim rs As Recordset
        ' For a committed planning, read the stored rows that overlap the day at all: ending on or
        ' after its start and starting no later than 23:59:59. Allocations spanning several days
        ' are therefore included.
        If lGetState(-1, -1) = wfEnumPlanningState.Allocated Then
            Dim sSql As String
            sSql = "SELECT AllocFrom as FromTime, AllocTo as ToTime " & _
                 " FROM tdResourceAllocation " & _
                 " WHERE AllocationPlanID=" & mlPlanningID & _
                 " and AllocTo >= " & gsDate2Sql(dtCurrDate) & _
                 " and AllocFrom <= " & gsDateTime2Sql(dtCurrDate.AddDays(1).AddSeconds(-1)) & _
                 " AND ResourceID=" & rsPlanningAllocation("ResourceID").sValue
            rs = grsGetDBRecordsetDirect(moClientInfo, sSql)
        Else
            ' For a planning that is not committed, the schedule is derived from the calendar for
            ' the allocation's Amount and MaxUsage starting at its FromTime. Only the pieces whose
            ' start falls on dtCurrDate are kept.
            rs = grsGetCalendarAllocationsForAmount(oclientinfo, rsPlanningAllocation("ResourceID").lValue, rsPlanningAllocation("FromTime").dtValue, rsPlanningAllocation("Amount").cValue, rsPlanningAllocation("MaxUsage").sValue, True, True, -1, 0D, False)
            While Not rs.EOF
                If rs("FromTime").dtValue.Date <> dtCurrDate.Date Then rs.Delete()
                If Not rs.EOF Then rs.MoveNext()
            End While
            rs.MoveFirst()
            If rs.RecordCount = 0 Then
                Return ""
            End If
        End If


        ' Without a recordset, a single empty placeholder table is returned instead of the hour
        ' grid.
        If rs Is Nothing Then
            oHtml.bAppend("<table style='BORDER: silver solid 1pt;font-size:" & lFontSize & "pt'  cellpadding=0 cellspacing=0 height=100% width=100%>")
            oHtml.bAppend("<tr>")
            oHtml.bAppend("<td ROWSPAN=1 1BGCOLOR=green>")
            oHtml.bAppend("</td>")
            oHtml.bAppend("</tr>")
            oHtml.bAppend("</table>")
            Return oHtml.sString
        Else
            Dim k As Integer
            oHtml.bAppend("<table style='BORDER: silver solid 1pt;font-size:" & lFontSize & "pt'  cellpadding=0 cellspacing=0 height=100% width=100%>")
            For i = lBeginTime To lEndTime
                oHtml.bAppend("<tr>")
                oHtml.bAppend("<td valign=top style='BORDER: gray solid 1pt;font-size:" & lFontSize & "pt' ")
                oHtml.bAppend(" onmouseover = 'this.style.backgroundColor=""#AAC455"";'")
                oHtml.bAppend(" onmouseout = 'this.style.backgroundColor="""";'")
                ' Each hour cell reports its own point in time to mDragOver. For example, i = 14
                ' passes dtCurrDate's date at 14:00, which lets the client know where a dragged
                ' allocation would land.
                oHtml.bAppend(" onDragOver = 'try{this.style.backgroundColor=""#AAC455"";event.returnValue = false;window.event.dataTransfer.dropEffect=""copy"";mDragOver("" " & DateAdd("h", i, dtCurrDate.Date).ToString & " "");}catch(e){};'")
                oHtml.bAppend(" onDragLeave = 'this.style.backgroundColor="""";'")
                oHtml.bAppend(" onDrop = 'this.style.backgroundColor="""";'")
                oHtml.bAppend(">")
                oHtml.bAppend(gsCStr(i))
                oHtml.bAppend("</td>")
                ' When the planning allocation ends on this day, rows are trimmed so nothing shown
                ' extends past its end time. A row containing the end time is cut to end there,
                ' and rows starting at or after it are removed. This sits inside the hour loop,
                ' but after the first pass it finds nothing more to change.
                If rsPlanningAllocation("ToTime").dtValue.Date = dtCurrDate.Date Then
                    While Not rs.EOF
                        If rs("FromTime").dtTimeValue <= rsPlanningAllocation("ToTime").dtTimeValue And rsPlanningAllocation("ToTime").dtTimeValue <= rs("ToTime").dtTimeValue Then
                            rs("ToTime").Value = rsPlanningAllocation("ToTime").dtTimeValue
                        End If
                        rs.MoveNext()
                    End While
                    rs.MoveFirst()
                    While Not rs.EOF
                        If rs("FromTime").dtTimeValue >= rsPlanningAllocation("ToTime").dtTimeValue Then
                            rs.Delete()
                        Else
                            rs.MoveNext()
                        End If
                    End While
                    rs.MoveFirst()
                End If

                ' When mbFindDate returns True for hour i, the cell below is built from the
                ' recordset's current row.
                If mbFindDate(rs, i) Then
                    If rs("FromTime").dtTimeValue <> rs("ToTime").dtTimeValue Then
                        Try
                            ' DateDiff counts crossed boundaries, not whole units, so the parts
                            ' are taken step by step and then corrected by borrowing. For 08:50:00
                            ' to 09:10:00: hours = 1, minutes = DateDiff from 08:50 to 08:10 =
                            ' −40, seconds = 0. The minute borrow then gives 0 h 20 min.
                            lTimemodelTo = DateDiff("h", rs("FromTime").dtTimeValue, rs("ToTime").dtTimeValue)
                            lTimemodelFrom = DateDiff("n", rs("FromTime").dtTimeValue, rs("ToTime").dtTimeValue.AddHours(lTimemodelTo * -1))
                            k = DateDiff("s", rs("FromTime").dtTimeValue, rs("ToTime").dtTimeValue.AddHours(lTimemodelTo * -1).AddMinutes(lTimemodelFrom * -1))
                            ' Borrow a minute for negative seconds. For 08:00:30 to 08:01:10:
                            ' minutes = 1 and seconds = −20, which becomes 0 min 40 s.
                            If k < 0 Then
                                lTimemodelFrom = lTimemodelFrom - 1
                                k = 60 + k
                            End If
                            If lTimemodelFrom < 0 Then
                                lTimemodelTo = lTimemodelTo - 1
                                lTimemodelFrom = 60 + lTimemodelFrom
                            End If
                        Catch ex As Exception

                        End Try

                        ' A negative hour count means ToTime lies before FromTime, so the cell is
                        ' shown red as a collision instead of with its times.
                        If lTimemodelTo < 0 Then
                            ' The cell spans from hour i down to the end hour. An allocation
                            ' ending at 12:xx found at i = 9 gets ROWSPAN=3.
                            oHtml.bAppend("<td style='BORDER: gray solid 1pt;font-size:" & lFontSize & "pt' BGCOLOR='red' valign=top ROWSPAN=" & (rs("ToTime").dtTimeValue.Hour - i))

                            oHtml.bAppend(" onmouseover = 'this.style.backgroundColor=""#AAC455"";'")
                            oHtml.bAppend(" onmouseout = 'this.style.backgroundColor="""";'")
                            oHtml.bAppend(" onmouseDown = 'this.dragDrop();'")
                            ' Dropping the dragged cell hands the planning, planning-allocation
                            ' and resource IDs to mDragEnd so the client can request the move.
                            oHtml.bAppend(" onDragEnd = 'mDragEnd(" & mlPlanningID & "," & rsPlanningAllocation.Item("PlanningAllocationID").sValue & "," & rsPlanningAllocation.Item("ResourceID").sValue & ");'")

                            oHtml.bAppend(" >")
                            oHtml.bAppend(gsTranslate(moClientInfo, "Kollision"))
                            oHtml.bAppend("</td>")
                        Else
                            oHtml.bAppend("<td style='BORDER: gray solid 1pt;font-size:" & lFontSize & "pt' BGCOLOR='" & sTimeModelAllocatedColor & "' valign=top ROWSPAN=" & (rs("ToTime").dtTimeValue.Hour - i))

                            oHtml.bAppend(" onmouseover = 'this.style.backgroundColor=""#AAC455"";'")
                            oHtml.bAppend(" onmouseout = 'this.style.backgroundColor="""";'")
                            oHtml.bAppend(" onmouseDown = 'this.dragDrop();'")
                            oHtml.bAppend(" onDragEnd = 'mDragEnd(" & mlPlanningID & "," & rsPlanningAllocation.Item("PlanningAllocationID").sValue & "," & rsPlanningAllocation.Item("ResourceID").sValue & ");'")

                            oHtml.bAppend(" >")
                            ' Times of a planning that is not yet Allocated are labelled as
                            ' projected, because they come from the calendar computation rather
                            ' than stored rows.
                            If lGetState(-1, -1) <> wfEnumPlanningState.Allocated Then
                                oHtml.bAppend("<font style='background-Color=#0099ff'>" & gsTranslate(moClientInfo, "vorraussichtlich:") & "</font>")
                            End If
                            oHtml.bAppend(gsCStr(rs("FromTime").dtTimeValue) & "&nbsp;" & gsTranslate(moClientInfo, "bis") & "&nbsp;" & gsCStr(rs("ToTime").dtTimeValue))
                            oHtml.bAppend("<br>" & "(" & gsTranslate(moClientInfo, "Dauer:") & "&nbsp;" & lTimemodelTo & "h," & lTimemodelFrom & "min," & k & "s" & ")")
                            oHtml.bAppend("<br>" & gsTranslate(moClientInfo, "") & rsPlanningAllocation("FromTime").dtValue.ToShortDateString & ",")
                            oHtml.bAppend("" & gsTranslate(moClientInfo, "Auslastung:") & rsPlanningAllocation("MaxUsage").sValue & "%")
                            oHtml.bAppend("<br>" & gsTranslate(moClientInfo, "Menge:") & rsPlanningAllocation("Amount").lValue & "h")
                            oHtml.bAppend("</td>")

                        End If



                    Else
                        ' A row whose start equals its end gets an empty cell.
                        oHtml.bAppend("<td ROWSPAN=1 1BGCOLOR=green>")
                        oHtml.bAppend("</td>")
                    End If
                Else

                    ' Hours with no allocation get a blank cell that still accepts drops,
                    ' reporting the same hour time as the first cell.
                    oHtml.bAppend("<td ROWSPAN=1 1BGCOLOR=green ")
                    oHtml.bAppend(" onDragOver = 'try{ this.style.backgroundColor=""#AAC455"";event.returnValue = false;window.event.dataTransfer.dropEffect=""copy"";mDragOver("" " & DateAdd("h", i, dtCurrDate.Date).ToString & " "");}catch(e){};'")
                    oHtml.bAppend(" onDragLeave = 'this.style.backgroundColor="""";'")
                    oHtml.bAppend(" onDrop = 'this.style.backgroundColor="""";'")
                    oHtml.bAppend(">&nbsp;")
                    oHtml.bAppend("</td>")
                End If
                oHtml.bAppend("</tr>")
                ' Rewind so the next hour's search and trimming start from the first row again.
                If rs.RecordCount > 0 Then rs.MoveFirst()
            Next i
            oHtml.bAppend("</table>")
        End If

        Return oHtml.sString
    End Function

    ''' <summary>
    ''' Builds a read-only day table of every committed allocation of this planning for lResourceID.
    ''' Each allocation's description, times and duration go into the row of the hour it starts in,
    ''' and later hours it still covers are coloured without text.
    ''' </summary>
    Public Function sGetDetailDayTimeTableHTML(ByVal oclientinfo As Sys.Data.ClientInfo, ByVal lFontSize As Integer, ByVal lResourceID As Integer, ByVal dtCurrDate As Date) As String
        Dim mObjects As New Sys.Tools.FastString
        Dim i As Integer
        Dim lTimemodelTo As Integer
        Dim lTimemodelFrom As Integer
        Dim lBeginTime As Integer = 0
        Dim lEndTime As Integer = 23
        Dim rs As Recordset
        Dim sSql As String
        ' Ordering by AllocFrom makes several allocations starting in the same hour appear in
        ' start order within one cell.
        sSql = "SELECT AllocFrom as FromTime, AllocTo as ToTime, AllocDesc " & _
             " FROM tdResourceAllocation " & _
             " WHERE AllocationPlanID=" & mlPlanningID & _
             " AND AllocTo >= " & gsDate2Sql(dtCurrDate) & _
             " AND AllocFrom <= " & gsDateTime2Sql(dtCurrDate.AddDays(1).AddSeconds(-1)) & _
             " AND ResourceID=" & lResourceID & _
             " Order by AllocFrom"
        rs = grsGetDBRecordsetDirect(moClientInfo, sSql)

        If rs Is Nothing Then
            mObjects.bAppend("<table style='BORDER: silver solid 1pt;font-size:" & lFontSize & "pt'  cellpadding=0 cellspacing=0 height=100% width=100%>")
            mObjects.bAppend("<tr>")
            mObjects.bAppend("<td ROWSPAN=1 1BGCOLOR=green>")
            mObjects.bAppend("</td>")
            mObjects.bAppend("</tr>")
            mObjects.bAppend("</table>")
            Return mObjects.sString
        Else
            Dim k As Integer
            Dim dtFromTime As Date
            Dim dtToTime As Date
            Dim bFirstTime As Boolean
            Dim sDisplayText As String

            mObjects.bAppend("<table style='BORDER: silver solid 1pt;font-size:" & lFontSize & "pt'  cellpadding=0 cellspacing=0 height=100% width=100%>")
            For i = lBeginTime To lEndTime
                bFirstTime = True
                sDisplayText = ""
                mObjects.bAppend("<tr>")
                mObjects.bAppend("<td valign=top style='BORDER: gray solid 1pt;font-size:" & lFontSize & "pt' ")
                mObjects.bAppend(">")
                mObjects.bAppend(gsCStr(i))
                mObjects.bAppend("</td>")
                ' Every hour scans all rows, since one allocation can affect many hour rows.
                rs.MoveFirst()
                While Not rs.EOF
                    ' Only rows whose date span covers dtCurrDate count, so an allocation from the
                    ' previous day running past midnight is included.
                    If dtCurrDate >= rs("FromTime").dtValue.Date And dtCurrDate <= rs("ToTime").dtValue.Date Then

                        Try
                            dtToTime = rs("ToTime").dtValue
                            ' Clip the span to the day so durations and hour checks refer to this
                            ' day only. For example, 22:00 the previous day to 02:30 becomes
                            ' 00:00:00 to 02:30:00.
                            If dtToTime.Date > dtCurrDate Then
                                dtToTime = dtCurrDate.AddDays(1).AddSeconds(-1)
                            End If
                            dtFromTime = rs("FromTime").dtValue
                            If dtFromTime < dtCurrDate Then
                                dtFromTime = dtCurrDate.Date
                            End If
                            Dim tsInterval As TimeSpan = dtToTime - dtFromTime


                            ' After clipping, the span is under a day, so the Hours component
                            ' alone is the full hour count. The 22:00 to 02:30 example yields 2,
                            ' 30, 0.
                            lTimemodelTo = tsInterval.Hours
                            lTimemodelFrom = tsInterval.Minutes
                            k = tsInterval.Seconds
                        Catch ex As Exception

                        End Try
                        ' Text goes only into the start hour's cell. It shows the unclipped stored
                        ' times next to the clipped duration, and allocations starting in the same
                        ' hour are separated by line breaks.
                        If dtFromTime.Hour = i Then
                            If sDisplayText <> "" Then
                                sDisplayText = sDisplayText & "<BR>"
                            End If
                            sDisplayText = sDisplayText & "<NOBR><B>" & Global.System.Net.WebUtility.HtmlEncode(rs("AllocDesc").sValue) & "</B></NOBR>"
                            sDisplayText = sDisplayText & "<BR>"
                            sDisplayText = sDisplayText & gsCStr(rs("FromTime").dtTimeValue) & "&nbsp;" & gsTranslate(moClientInfo, "bis") & "&nbsp;" & gsCStr(rs("ToTime").dtTimeValue)
                            ' Each part is padded to two digits: 5 becomes "005", and its right
                            ' two characters give "05", so the duration reads like 02:05:00.
                            sDisplayText = sDisplayText & "<br>" & "(" & gsTranslate(moClientInfo, "Dauer:") & "&nbsp;" & Right("00" & lTimemodelTo, 2) & ":" & Right("00" & lTimemodelFrom, 2) & ":" & Right("00" & k, 2) & ")"
                            bFirstTime = False
                        End If


                        ' An allocation that began in an earlier hour and is still running at hour
                        ' i marks the cell as occupied without adding text.
                        If dtFromTime.Hour < i And dtToTime.Hour >= i Then
                            bFirstTime = False
                        End If
                    End If
                    rs.MoveNext()
                End While
                If bFirstTime Then
                    mObjects.bAppend("<td ROWSPAN=1 ")

                    mObjects.bAppend(">&nbsp;")
                    mObjects.bAppend("</td>")

                Else
                    ' An occupied hour with no starting allocation still needs content so the
                    ' coloured cell renders.
                    If sDisplayText = "" Then
                        sDisplayText = "&nbsp;"
                    End If
                    mObjects.bAppend("<td style='BORDER: gray solid 1pt;font-size:" & lFontSize & "pt' BGCOLOR='" & sTimeModelAllocatedColor & "' valign=top ")

                    mObjects.bAppend(" >")
                    mObjects.bAppend(sDisplayText)
                    mObjects.bAppend("</td>")
                End If
                mObjects.bAppend("</tr>")
                If rs.RecordCount > 0 Then rs.MoveFirst()
            Next i
            mObjects.bAppend("</table>")
        End If

        Return mObjects.sString
    End Function


    ''' <summary>
    ''' Moves this planning's non-group planning allocations, either all of them or only
    ''' lPlanningAllocationID. A nonzero lSeconds shifts the start; otherwise dtNewFrom sets a new
    ''' start, otherwise dtNewTo sets a new end. An unset Date equals Nothing, which is
    ''' DateTime.MinValue, and an unset Integer is 0. The result is overwritten per row, so with
    ''' several rows it reflects the last row that assigned it, and it stays False if none did.
    ''' </summary>
    Public Function bMovePlanningAllocation(Optional ByVal lPlanningAllocationID As Integer = -1, Optional ByVal lSeconds As Integer = Nothing, Optional ByVal dtNewFrom As Date = Nothing, Optional ByVal dtNewTo As Date = Nothing) As Boolean
        Try
            Dim eState As wfEnumPlanningState
            ' The state is captured before anything changes, so the re-transfer after the loop
            ' depends on the state at entry.
            eState = lGetState(-1, -1)
            Dim sSql As String
            Dim obj As Recordset
            sSql = "SELECT *" & _
                " FROM tdResourcePlanningAllocation" & _
                " WHERE PlanningID=" & mlPlanningID & _
                " AND IsGroup<>-1 " & _
                IIf(lPlanningAllocationID <> -1, " AND PlanningAllocationID=" & lPlanningAllocationID, "")
            obj = grsGetDBRecordsetDirect(moClientInfo, sSql)
            ' Committed allocations are removed before any times change. The matching
            ' bTransferToAlloc after the loop creates them again from the updated rows.
            If lGetState(-1, -1) = wfEnumPlanningState.Allocated Then
                bRemoveFromAlloc(moClientInfo, 0, -1, 0)
            End If
            While Not obj.EOF
                Dim sCriterium As String
                ' This criterion limits each update to the current row only.
                sCriterium = "PlanningID=" & mlPlanningID & " AND IsGroup<>-1 " & " AND PlanningAllocationID=" & obj("PlanningAllocationID").sValue
                Dim dtReturn As Date
                Dim rs As Recordset
                ' Shift mode: FromTime moves by lSeconds, with lSeconds = 3600 meaning one hour
                ' later. ToTime is then recomputed from the new start with the row's Amount and
                ' MaxUsage, so the length follows the calendar rather than staying fixed.
                If lSeconds <> 0 Then
                    glDBUpdate(moClientInfo, "tdResourcePlanningAllocation", "FromTime=" & gsDateTime2Sql(DateAdd("s", lSeconds, obj.Item("FromTime").dtValue)), sCriterium)
                    dtReturn = gdtGetPlanningDate(moClientInfo, obj("ResourceID").lValue, DateAdd("s", lSeconds, obj("FromTime").dtValue), obj("Amount").sValue, obj("MaxUsage").sValue, True, True, True, "")
                    glDBUpdate(moClientInfo, "tdResourcePlanningAllocation", "ToTime=" & gsDateTime2Sql(dtReturn), sCriterium)
                    bMovePlanningAllocation = True

                Else
                    If dtNewFrom <> Nothing Then
                        ' Fetch the resource's available windows on the target day. If nothing
                        ' comes back, no update or log happens for this row.
                        rs = grsGetAvailablesOfDay(moClientInfo, obj.Item("ResourceID").lValue, dtNewFrom, "100", True, True, -1, False)
                        If Not rs Is Nothing Then
                            If Not rs.EOF Then
                                ' When staying on the same day, the new start time must lie inside
                                ' the window of the recordset's current row (window start ≤ new
                                ' time < window end), comparing times of day only.
                                If obj.Item("FromTime").dtValue.Date() = dtNewFrom.Date Then
                                    If gdtTime(rs("FromTime").dtValue) <= gdtTime(dtNewFrom) And gdtTime(rs("ToTime").dtValue) > gdtTime(dtNewFrom) Then
                                        dtReturn = gdtGetPlanningDate(moClientInfo, obj("ResourceID").lValue, dtNewFrom, obj("Amount").sValue, obj("MaxUsage").sValue, True, True, True, "")
                                        ' The row is written only when the computed end lies after
                                        ' the new start. In this same-day branch a failed
                                        ' computation leaves the row unchanged and logs nothing.
                                        If dtReturn > dtNewFrom Then
                                            glDBUpdate(moClientInfo, "tdResourcePlanningAllocation", "FromTime=" & gsDateTime2Sql(dtNewFrom), sCriterium)
                                            glDBUpdate(moClientInfo, "tdResourcePlanningAllocation", "ToTime=" & gsDateTime2Sql(dtReturn), sCriterium)
                                            bMovePlanningAllocation = True

                                        End If
                                    Else

                                        ' The refusal reason is stored in the row's CheckingLog,
                                        ' with $1$ replaced by the requested time of day.
                                        glDBUpdate(moClientInfo, "tdResourcePlanningAllocation", "CheckingLog=" & gsStr2Sql(gsTranslate(moClientInfo, "Die Belegung kann nicht auf $1$ verschoben werden. (da kein Zeitmodell oder eine eingetragene andere Belegung!)").Replace("$1$", gsCStr(gdtTime(dtNewFrom)))), sCriterium)
                                        bMovePlanningAllocation = False

                                    End If
                                Else
                                    ' A move to another day skips the window check and relies only
                                    ' on the computed end lying after the new start.
                                    dtReturn = gdtGetPlanningDate(moClientInfo, obj("ResourceID").lValue, dtNewFrom, obj("Amount").sValue, obj("MaxUsage").sValue, True, True, True, "")
                                    If dtReturn > dtNewFrom Then
                                        glDBUpdate(moClientInfo, "tdResourcePlanningAllocation", "FromTime=" & gsDateTime2Sql(dtNewFrom), sCriterium)
                                        glDBUpdate(moClientInfo, "tdResourcePlanningAllocation", "ToTime=" & gsDateTime2Sql(dtReturn), sCriterium)
                                        bMovePlanningAllocation = True

                                    Else

                                        glDBUpdate(moClientInfo, "tdResourcePlanningAllocation", "CheckingLog=" & gsStr2Sql(gsTranslate(moClientInfo, "Die Belegung kann nicht auf $1$ verschoben werden. (da kein Zeitmodell oder eine eingetragene andere Belegung!)").Replace("$1$", gsCStr(dtNewFrom))), sCriterium)
                                        bMovePlanningAllocation = False

                                    End If
                                End If
                            Else
                                ' No available window on the target day: the refusal is logged
                                ' with the full requested date and time.
                                glDBUpdate(moClientInfo, "tdResourcePlanningAllocation", "CheckingLog=" & gsStr2Sql(gsTranslate(moClientInfo, "Die Belegung kann nicht auf $1$ verschoben werden. (da kein Zeitmodell oder eine eingetragene andere Belegung!)").Replace("$1$", gsCStr(dtNewFrom))), sCriterium)
                                bMovePlanningAllocation = False

                            End If
                        End If
                    ElseIf dtNewTo <> Nothing Then
                        ' End mode: ToTime is set first, then FromTime is computed from that end,
                        ' with the fifth argument False instead of True.
                        glDBUpdate(moClientInfo, "tdResourcePlanningAllocation", "ToTime=" & gsDateTime2Sql(dtNewTo), sCriterium)
                        dtReturn = gdtGetPlanningDate(moClientInfo, obj("ResourceID").lValue, dtNewTo, obj("Amount").sValue, obj("MaxUsage").sValue, True, False, True, "")
                        glDBUpdate(moClientInfo, "tdResourcePlanningAllocation", "FromTime=" & gsDateTime2Sql(dtReturn), sCriterium)
                        bMovePlanningAllocation = True

                    End If

                End If

                obj.MoveNext()
            End While
            ' Restore the committed allocations from the moved rows, passing the same flags as
            ' every transfer from this method.
            If eState = wfEnumPlanningState.Allocated Then
                bTransferToAlloc(moClientInfo, 0, -1, 0, True, True, True, False)
            End If
        Catch ex As Exception
            ' The error is logged with the method name and rethrown, so callers still see the
            ' failure. Any updates already written stay in place.
            moClientInfo.LogSysEvent("Error in wfResources.Planning.bMovePlanningAllocation:" & vbCrLf & ex.Message)
            Throw ex
        End Try
    End Function


End Class
