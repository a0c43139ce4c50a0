' Builds the HTML planning board for a planning as one table. First come three header rows: month
' captions, per-interval labels, and day descriptions. Then there is one row per resource, with a
' cell for each day, week or month in the date range, colored and filled according to whether the
' resource is reserved then. Every row walks the same dates from dtStartDate with mdtIncDate and
' the same interval, and ends with one empty filler cell, so all rows have the same column count.
' sPlanCompleteHTML either delegates to a short variant or places this board beside the output of
' sPlanInfoHTML. The per-resource colors are written into the class fields sWorkColor and
' sUtilizationColor, and the reservation check uses the class fields mlPlanningID and
' moClientInfo.
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Permissions
Imports dorrador.FrontendSystem.Calendar

Partial Public Class Planning

#Region " private Member "

#End Region

#Region " Funktionen zum Erstellen der Plantafel "

    ''' <summary>
    ''' Returns the board markup for the date range and interval given. A start or end left at its
    ''' default is taken from the plan and widened to whole months. bShort selects smaller cells and
    ''' a compact cell content. When sAddPlanIDs holds IDs, the allocations of those plannings are
    ''' shown instead of those of this planning.
    ''' </summary>
    Public ReadOnly Property sPlanHTML( _
                         oClientinfo As ClientInfo, _
                         Optional ByVal bShort As Boolean = False, _
                         Optional ByVal sMode As String = "", _
                         Optional ByVal dtStartDate As Date = Nothing, _
                         Optional ByVal dtEndDate As Date = Nothing, _
                         Optional ByVal lInterval As ToolFunctions.wfEnumViewInterval = ToolFunctions.wfEnumViewInterval.day, _
                         Optional ByVal sAddPlanIDs As String = "" _
                       ) As String
        Get

        ' Collects all markup; its content is returned through sString at the end.
        Dim sbHTML As New FastString
        ' A single Day object, re-initialized for each column of the third header row to obtain
        ' that column's background color.
        Dim oI As New Day

        Dim oMonth As New Month

        ' One Resource object, re-initialized for each resource row and used to build its
        ' allocation indicator HTML.
        Dim oResource As Resource

        Dim rs As Recordset
        Dim sSQL As String

        ' ResourceID of the last record that produced a row; it starts at 0. A record whose
        ' ResourceID equals the previous value adds no row, so only the first record of each
        ' consecutive run per resource is drawn.
        Dim lLastResourceID As Integer
        ' Month number of the last month caption written; 0 means no caption yet, which the day
        ' view uses to shorten the first caption's span.
        Dim lTargetMonth As Integer

        Dim sTDWidth As String
        Dim sTDHeight As String

        Dim bReserved As Boolean

        Dim dtDayStartDate As Date
        Dim dtDayEndDate As Date

        Dim dtOldDate As Date

        ' Set when the current interval is reserved and cleared after each cell, so it never
        ' carries over to the next column.
        Dim bFoundOccupation As Boolean

        Dim lUtilization As Integer
        Dim lMaxUtilization As Integer

        'Ggf Plananfang bzw. Planende ermitteln

        If dtEndDate = System.DateTime.MinValue Then
            ' Without an explicit end, the plan end is pushed to the end of its month, e.g. a plan
            ' ending on 12 March shows through 31 March.
            dtEndDate = dtGetPlanEnd(-1, True)
            dtEndDate = dorrador.FrontendSystem.Calendar.ToolFunctions.gdtEndOfMonth(dtEndDate)
        End If

        ' Likewise, a missing start becomes the first day of the plan's starting month, so the day
        ' view normally covers whole months.
        If dtStartDate = System.DateTime.MinValue Then
            dtStartDate = dtGetPlanStart(-1, True)
            dtStartDate = dorrador.FrontendSystem.Calendar.ToolFunctions.gdtStartOfMonth(dtStartDate)
        End If

        ' dtDayStartDate is the column cursor; it is reset to dtStartDate before each header row
        ' and each resource row.
        dtDayStartDate = dtStartDate

        ' Short mode uses 125x80 px cells, full mode 130x160 px; the same sizes are used for the
        ' header cells and for the resource cells.
        Select Case bShort

            Case True
                sTDWidth = "125px"
                sTDHeight = "80px"

            Case False
                sTDWidth = "130px"
                sTDHeight = "160px"

        End Select

        sbHTML.bAppend("<TABLE style='BORDER-bottom: silver solid 1pt; BORDER-right: gray solid 1pt' id='tblPlanCalendar' " & _
                             "name='tblCalMonth' style='width:100%;height:50%' cellspacing=0 cellpadding=0>" & _
                             vbCrLf)

        ' First header row: one caption cell per month, spanning that month's columns.
        sbHTML.bAppend("<TR>")

        lTargetMonth = 0

        Do While dtDayStartDate.Date <= dtEndDate.Date

            Select Case lInterval

                Case ToolFunctions.wfEnumViewInterval.day
                    ' A caption is written only when the month of the cursor changes. The first
                    ' caption spans the days left in the start month, e.g. a start on the 20th of
                    ' a 31-day month gives 31 - 20 + 1 = 12 columns; later captions span every day
                    ' of their month.
                    If Not dtDayStartDate.Month = lTargetMonth Then

                        oMonth.bInit(oClientinfo, dtDayStartDate.Month, dtDayStartDate.Year)

                        sbHTML.bAppend("<TD BGCOLOR=white style='BORDER-bottom: silver solid 1pt; BORDER-right: gray solid 1pt;BACKGROUND-IMAGE: url(" & _
                                            oClientinfo.sWebPageRoot & "/images/mgrad.gif);BACKGROUND-REPEAT: repeat-x' " & _
                                            " id='tdDayDesc_" & dtDayStartDate.ToString & "' name='tdDayDesc_" & dtDayStartDate.ToString & _
                                            "' " & _
                                            " COLSPAN=" & IIf(lTargetMonth = 0, oMonth.glDaysInMonth - dtDayStartDate.Day + 1, oMonth.glDaysInMonth) & ">")

                        sbHTML.bAppend(FrontendSystem.Calendar.DataFunctions.gsGetMonthDesc(oClientinfo, 0, False, dtDayStartDate))

                        sbHTML.bAppend("</TD>")

                        lTargetMonth = dtDayStartDate.Month

                    End If

                ' In the week view a caption is written when the month of a week's start date
                ' changes, and it spans mlGetWeeksOfMonth of that date.
                Case ToolFunctions.wfEnumViewInterval.week

                    If Not dtDayStartDate.Month = lTargetMonth Then

                        oMonth.bInit(oClientinfo, dtDayStartDate.Month, dtDayStartDate.Year)

                        sbHTML.bAppend("<TD BGCOLOR=white style='BORDER-bottom: silver solid 1pt; BORDER-right: gray solid 1pt' " & _
                                            " id='tdDayDesc_" & dtDayStartDate.ToString & "' name='tdDayDesc_" & dtDayStartDate.ToString & _
                                            "' " & _
                                            " COLSPAN=" & mlGetWeeksOfMonth(dtDayStartDate) & ">")

                        sbHTML.bAppend(FrontendSystem.Calendar.DataFunctions.gsGetMonthDesc(oClientinfo, 0, False, dtDayStartDate))

                        sbHTML.bAppend("</TD>")

                        lTargetMonth = dtDayStartDate.Month

                    End If

                ' The month view gets no captions, so its first row holds only the filler cell.
                Case ToolFunctions.wfEnumViewInterval.month

            End Select

            ' Advances by one interval, so the loop emits at most one caption per month.
            dtDayStartDate = mdtIncDate(dtDayStartDate, lInterval)

        Loop

        ' The trailing cell takes up the rest of the table width so that the interval columns keep
        ' their fixed sizes.
        sbHTML.bAppend("<TD style='width:100%'>")
        sbHTML.bAppend("</TD>")
        sbHTML.bAppend("</TR>")

        ' Second header row: one label cell per interval with the day number, the week number or
        ' the month description.
        dtDayStartDate = dtStartDate

        sbHTML.bAppend("<TR>")

        Do While dtDayStartDate.Date <= dtEndDate.Date

            Select Case lInterval

                Case ToolFunctions.wfEnumViewInterval.day
                    sbHTML.bAppend("<TD style='BORDER: silver solid 1pt;' BGCOLOR=white id='tdDayID_" & _
                                        dtDayStartDate.ToString & "' name='tdDayID_" & _
                                        dtDayStartDate.ToString & "' ")

                    sbHTML.bAppend(" 1style='height:" & sTDHeight & ";width:" & sTDWidth & "'")

                    ' Day numbers are zero-padded to two digits, so the 5th shows as "05".
                    sbHTML.bAppend(" >" & _
                                         IIf(Len(gsCStr(dtDayStartDate.Day)) = 1, _
                                              "0" & gsCStr(dtDayStartDate.Day), _
                                              gsCStr(dtDayStartDate.Day) _
                                              ))

                    sbHTML.bAppend("</TD>")

                Case ToolFunctions.wfEnumViewInterval.week
                    sbHTML.bAppend("<TD style='BORDER: silver solid 1pt;' BGCOLOR=white id='tdWeekID_" & _
                                        dtDayStartDate.ToString & "' name='tdWeekID_" & _
                                        dtDayStartDate.ToString & "' ")

                    sbHTML.bAppend(" 1style='height:" & sTDHeight & ";width:" & sTDWidth & "'")

                    ' Week numbers are padded the same way. The "KW" label is left out in the
                    ' short view, so week 7 shows as "KW&nbsp;07" or as "07".
                    sbHTML.bAppend(" >" & _
                                        IIf(bShort, _
                                            "", _
                                            "KW&nbsp;" _
                                            ) & _
                                        IIf(Len(gsCStr(glDateToWeek(dtDayStartDate))) = 1, _
                                              "0" & gsCStr(glDateToWeek(dtDayStartDate)), _
                                              gsCStr(glDateToWeek(dtDayStartDate)) _
                                              ))

                    sbHTML.bAppend("</TD>")

                ' Month columns are labelled with the same month description that the caption row
                ' uses for day and week views.
                Case ToolFunctions.wfEnumViewInterval.month
                    sbHTML.bAppend("<TD style='BORDER: silver solid 1pt;' 1BGCOLOR=white id='tdMonthID_" & _
                                        dtDayStartDate.ToString & "' name='tdMonthID_" & _
                                        dtDayStartDate.ToString & "' ")

                    sbHTML.bAppend(" 1style='height:" & sTDHeight & ";width:" & sTDWidth & "'")

                    sbHTML.bAppend(" >")

                    sbHTML.bAppend(FrontendSystem.Calendar.DataFunctions.gsGetMonthDesc(oClientinfo, 0, False, dtDayStartDate))

                    sbHTML.bAppend("</TD>")

            End Select

            dtDayStartDate = mdtIncDate(dtDayStartDate, lInterval)

        Loop
        sbHTML.bAppend("<TD>")
        sbHTML.bAppend("</TD>")
        sbHTML.bAppend("</TR>")

        ' Third header row: one cell per interval, colored through the Day object; only the day
        ' view puts text in it.
        dtDayStartDate = dtStartDate

        sbHTML.bAppend("<TR>")

        Do While dtDayStartDate.Date <= dtEndDate.Date

            oI.bInit(oClientinfo, dtDayStartDate, "")
            ' The display mode is set after bInit and before sDayColor is read, so the color is
            ' computed in "Weekend" mode for every column.
            oI.DisplayMode = "Weekend"

            sbHTML.bAppend("<TD style='BORDER: silver solid 1pt;' BGCOLOR=" & oI.sDayColor(oClientinfo, False, -1) & _
                                    " id='tdMonthDesc_" & dtDayStartDate.ToString & "' name='tdMonthDesc_" & _
                                    dtDayStartDate.ToString & "'>")

            ' Week and month columns leave this cell empty; only single days get a day
            ' description.
            If lInterval = ToolFunctions.wfEnumViewInterval.day Then
                sbHTML.bAppend(FrontendSystem.Calendar.DataFunctions.gsGetDayDesc(oClientinfo, 0, True, dtDayStartDate))
            End If
            sbHTML.bAppend("</TD>")

            dtDayStartDate = mdtIncDate(dtDayStartDate, lInterval)

        Loop
        sbHTML.bAppend("<TD>")
        sbHTML.bAppend("</TD>")
        sbHTML.bAppend("</TR>")

        dtDayStartDate = dtStartDate

        ' The extra planning IDs arrive as a comma list and are rebuilt from the pieces that parse
        ' as integers after trimming, so "3, x,7" becomes "3,7". If nothing parses, "0" is used so
        ' that the IN list is never empty.
        If Not sAddPlanIDs = "" Then
            Dim sSafeIDs As String = ""
            Dim lID As Integer
            For Each sID As String In sAddPlanIDs.Split(","c)
                If Integer.TryParse(sID.Trim(), lID) Then
                    If Not sSafeIDs = "" Then sSafeIDs &= ","
                    sSafeIDs &= lID.ToString()
                End If
            Next
            If sSafeIDs = "" Then sSafeIDs = "0"

            ' Records of the listed plannings, with rows whose IsGroup is -1 left out. Because
            ' they are sorted by PlanningID, one resource can appear in several non-adjacent runs,
            ' and each run produces its own row.
            sSQL = "SELECT * FROM tdResourcePlanningAllocation " & _
                        "WHERE PlanningID IN(" & sSafeIDs & ")" & _
                        " AND IsGroup<>-1 " & _
                        "ORDER BY PlanningID"

        Else
            ' By default only this planning's allocations are read, joined to its planning record.
            ' They are sorted by ResourceID, so every resource forms one run and gets a single
            ' row.
            sSQL = "SELECT * FROM tdResourcePlanningAllocation JOIN tdResourcePlannings " & _
                        "ON tdResourcePlanningAllocation.PlanningID=tdResourcePlannings.PlanningID " & _
                        " WHERE tdResourcePlanningAllocation.PlanningID=" & mlPlanningID & _
                        " AND IsGroup<>-1 " & _
                        "ORDER BY tdResourcePlanningAllocation.ResourceID"

        End If
        rs = grsGetDBRecordsetDirect(oClientinfo, sSQL)

        oResource = New Resource

        ' Each record is visited, but only the first record of a resource run builds a row; the
        ' following ones only move the cursor on.
        Do While Not rs.EOF

            'Neue Ressource
            If Not rs("ResourceID").lValue = lLastResourceID Then

                'Ressource initialisieren
                oResource.bInit(oClientinfo, rs("ResourceID").lValue)

                'Farben definieren
                If lGetState(-1, -1) = wfEnumPlanningState.Allocated Then

                    ' The color pair depends only on lGetState(-1, -1): Allocated selects the
                    ' allocated colors and any other state the not-allocated ones. The choice is
                    ' stored in class fields that stay set after the property returns.
                    sWorkColor = sWorkColorAllocated
                    sUtilizationColor = sUtilizationColorAllocated

                Else
                    sWorkColor = sWorkColorNotAllocated
                    sUtilizationColor = sUtilizationColorNotAllocated

                End If

                ' The resource row height matches the header cell height of the chosen mode.
                sbHTML.bAppend("<TR style='height:" & sTDHeight & "'>")

                ' Walks the same dates as the header rows, so each resource cell lines up under
                ' its header column.
                Do While dtDayStartDate.Date <= dtEndDate.Date

                    oI.moDate = dtDayStartDate

                    ' Cell ids and names have the form tdTime_<ResourceID>_<date text>, giving
                    ' client script one address per resource and interval.
                    sbHTML.bAppend("<TD  style='BORDER: silver solid 1pt' valign=bottom id='tdTime_" & _
                                        rs("ResourceID").sValue & "_" & _
                                        dtDayStartDate.ToString & "' name='tdTime_" & _
                                        rs("ResourceID").sValue & "_" & _
                                        dtDayStartDate.ToString & "'" _
                                        )

                    sbHTML.bAppend(" height=" & sTDHeight & " width=" & sTDWidth)

                    sbHTML.bAppend(" style='height:" & sTDHeight & ";width:" & sTDWidth & "' ")

                    sbHTML.bAppend(" 1onmouseover = 'this.style.backgroundColor=""#AAC455"";'")
                    sbHTML.bAppend(" 1onmouseout = 'this.style.backgroundColor="""";'")

                    sbHTML.bAppend(" style='cursor:default' ")

                    'Prüfen ob belegter Tag:
                    bReserved = ToolFunctions.bCheckResourceIsReserved(moClientInfo, mlPlanningID, _
                                                                    dtDayStartDate, rs("ResourceID").lValue, lInterval)

                    ' A reserved interval marks the cell as occupied and paints it with this row's
                    ' work color; a free interval adds no background color at this point.
                    If bReserved Then

                        dtOldDate = dtDayStartDate
                        bFoundOccupation = True

                        If bFoundOccupation Then
                            sbHTML.bAppend(" BGCOLOR='" & sWorkColor & "' " & vbCrLf)

                        Else
                            sbHTML.bAppend(" BGCOLOR='" & sReservedColor & "' " & vbCrLf)

                        End If

                    End If

                    sbHTML.bAppend(">" & vbCrLf)

                    ' Occupied cells get content according to the view. Short mode and the week
                    ' and month views embed sGetDayTimeTableHTML for the current record; the full
                    ' day view embeds the resource's allocation indicators, with hover handlers.
                    If bFoundOccupation Then

                        lUtilization = lGetResourceUtilization(rs("ResourceID").lValue, dtDayStartDate)

                        lMaxUtilization = lUtilization

                        ' Any of short mode, the week interval or the month interval selects the
                        ' compact time-table content.
                        If bShort OrElse _
                             lInterval = ToolFunctions.wfEnumViewInterval.week OrElse _
                             lInterval = ToolFunctions.wfEnumViewInterval.month Then

                            sbHTML.bAppend("<table  height=100% width=100%><tr><TD>" & _
                                                        sGetDayTimeTableHTML(oClientinfo, 8, rs, dtDayStartDate) & _
                                                        "<TD></tr></table>")

                        Else

                            Dim sCode As String
                            Dim sHTML As String

                            ' The hover handlers pass the date, resource, planning and allocation
                            ' IDs of the current record to the client functions
                            ' mShowAllocatedDayDetails and mHideDayDetails. Each call sits in
                            ' try/catch, so a page without these functions raises no script error.
                            ' On mouse-out the background goes back to the reserved color.
                            sCode = " onmouseover = 'this.style.backgroundColor=""#AAC455"";try {" & _
                                                "mShowAllocatedDayDetails(""" & _
                                                dtDayStartDate.ToString & """," & _
                                                rs("ResourceID").lValue & "," & _
                                                rs("PlanningID").lValue & "," & _
                                                rs("PlanningAllocationID").lValue & ")" & _
                                                "}catch(e){};' " & _
                                                " onmouseout = 'this.style.backgroundColor=""" & _
                                                sReservedColor & """;try {" & _
                                                "mHideDayDetails(""" & _
                                                dtDayStartDate.ToString & """," & _
                                                rs("ResourceID").lValue & "," & _
                                                rs("PlanningID").lValue & "," & _
                                                rs("PlanningAllocationID").lValue & ")" & _
                                                "}catch(e){};' "


                            ' The indicator table holds a $1$ placeholder in its inner cell, which
                            ' is swapped for the handler attributes before appending; the
                            ' indicators are requested with the value 80.
                            sHTML = "<table style='height:" & sTDHeight & ";width:" & sTDWidth & _
                                        "' cellspacing=0 cellpadding=0 valign=bottom " & _
                                        "style='background-color:" & sReservedColor & "'>" & _
                                        "<tr><td $1$ valign=bottom  height=100% width=100%>" & _
                                        oResource.sResourceAllocationIdicatorsHTML _
                                        (oClientinfo, dtDayStartDate, True, rs("PlanningID").lValue, rs("PlanningAllocationID").lValue, 80) & _
                                        "</td></tr></table>"

                            sbHTML.bAppend(Replace(sHTML, "$1$", sCode, True))

                        End If

                    Else

                        If Not bShort Then

                            If bReserved Then

                                sbHTML.bAppend("<table style='height:" & sTDHeight & ";width:" & sTDWidth & _
                                    "' cellspacing=0 cellpadding=0 valign=bottom " & _
                                    "style='background-color:" & sReservedColor & "'>" & _
                                    "<tr><td $1$ valign=bottom  height=100% width=100%>" & _
                                    oResource.sResourceAllocationIdicatorsHTML _
                                    (oClientinfo, dtDayStartDate, True, rs("PlanningID").lValue, rs("PlanningAllocationID").lValue, 80) & _
                                    "</td></tr></table>")

                            Else
                                ' A free interval in the full view becomes a div in the free
                                ' color. It is highlighted on hover and while something is dragged
                                ' over it, and it returns to the free color on leave.
                                sbHTML.bAppend("<div style='height:100% ;width:" & sTDWidth & "; background-color:" & sFreeColor & "'")
                                sbHTML.bAppend(" onmouseover = 'this.style.backgroundColor=""#AAC455"";'")
                                sbHTML.bAppend(" onmouseout = 'this.style.backgroundColor=""" & sFreeColor & """;'")

                                ' Setting returnValue to false and dropEffect to copy lets the
                                ' element accept a drop. mDragOver receives the interval's date
                                ' text wrapped in spaces.
                                sbHTML.bAppend(" onDragOver = 'try{" & _
                                              "this.style.backgroundColor=""#AAC455"";" & _
                                              "event.returnValue = false;" & _
                                              "window.event.dataTransfer.dropEffect=""copy"";" & _
                                              "mDragOver(" & _
                                              """ " & dtDayStartDate.Date.ToString & " "");}catch(e){};'")

                                sbHTML.bAppend(" onDragLeave= 'this.style.backgroundColor=""" & sFreeColor & """;'")
                                sbHTML.bAppend(" onDrop = 'this.style.backgroundColor="""";'")
                                sbHTML.bAppend("></DIV>")

                            End If


                        Else
                            ' In short mode a free interval still gets the indicator table with
                            ' the same detail handlers as an occupied full-view cell, built from
                            ' the current record's IDs.
                            Dim sCode As String
                            Dim sHTML As String

                            sCode = " onmouseover = 'this.style.backgroundColor=""#AAC455"";try {" & _
                                                 "mShowAllocatedDayDetails(""" & _
                                                 dtDayStartDate.ToString & """," & _
                                                 rs("ResourceID").lValue & "," & _
                                                 rs("PlanningID").lValue & "," & _
                                                 rs("PlanningAllocationID").lValue & ")" & _
                                                 "}catch(e){};' " & _
                                                 " onmouseout = 'this.style.backgroundColor=""" & _
                                                  sReservedColor & """;try {" & _
                                                "mHideDayDetails(""" & _
                                                 dtDayStartDate.ToString & """," & _
                                                 rs("ResourceID").lValue & "," & _
                                                 rs("PlanningID").lValue & "," & _
                                                 rs("PlanningAllocationID").lValue & ")" & _
                                                 "}catch(e){};' "

                            sHTML = "<table style='height:" & sTDHeight & ";width:" & sTDWidth & _
                                        "' cellspacing=0 cellpadding=0 valign=bottom " & _
                                        "style='background-color:" & sReservedColor & "'>" & _
                                        "<tr><td $1$ valign=bottom  height=100% width=100%>" & _
                                        oResource.sResourceAllocationIdicatorsHTML _
                                        (oClientinfo, dtDayStartDate, True, rs("PlanningID").lValue, rs("PlanningAllocationID").lValue, 80) & _
                                        "</td></tr></table>"

                            sbHTML.bAppend(Replace(sHTML, "$1$", sCode, True))

                        End If

                    End If

                    sbHTML.bAppend("</TD>" & vbCrLf)

                    ' Cleared after each cell so the next interval is judged only by its own
                    ' reservation check.
                    bFoundOccupation = False

                    dtDayStartDate = mdtIncDate(dtDayStartDate, lInterval)

                Loop

                ' The filler cell keeps resource rows as wide in columns as the header rows.
                sbHTML.bAppend("<TD>")
                sbHTML.bAppend("</TD>")
                sbHTML.bAppend("</TR>" & vbCrLf)

                'lResourceID merken
                lLastResourceID = rs("ResourceID").lValue

            End If

            ' Moves to the next record and rewinds the date cursor, so the next resource row
            ' starts again at dtStartDate.
            rs.MoveNext()

            dtDayStartDate = dtStartDate

        Loop
        sbHTML.bAppend("</TABLE>" & vbCrLf)

        Return sbHTML.sString

        End Get
    End Property

    ''' <summary>
    ''' Returns the complete board. Short mode hands all arguments to msPlanCompleteHTMLShort;
    ''' otherwise the plan info goes in a 180 px column and the board in a 600 px scrolling
    ''' container beside it.
    ''' </summary>
    Public ReadOnly Property sPlanCompleteHTML( _
                                   oClientinfo As ClientInfo, _
                                   Optional ByVal bShort As Boolean = False, _
                                   Optional ByVal sMode As String = "", _
                                   Optional ByVal dtStartDate As Date = Nothing, _
                                   Optional ByVal dtEndDate As Date = Nothing, _
                                   Optional ByVal lInterval As ToolFunctions.wfEnumViewInterval = ToolFunctions.wfEnumViewInterval.day, _
                                   Optional ByVal sAddPlanIDs As String = "" _
                                   ) As String
        Get

        Dim sbHTML As FastString

        If bShort Then
            Return msPlanCompleteHTMLShort(oClientinfo, sMode, dtStartDate, dtEndDate, lInterval, sAddPlanIDs)

        Else
            sbHTML = New FastString

            sbHTML.bAppend("<TABLE style='width:100%; BORDER-bottom: silver solid 1pt; " & _
                                    "BORDER-right: gray solid 1pt' id='tblPlanCalendarComplete' " & _
                                    "name='tblPlanCalendarComplete' cellspacing=0 cellpadding=0>" & _
                                    vbCrLf)
            sbHTML.bAppend("<TR>")
            sbHTML.bAppend("<TD style='width:180px'>")

            ' The info panel is built with the same arguments as the board, so both describe the
            ' same range and plannings.
            sbHTML.bAppend(sPlanInfoHTML(oClientinfo, bShort, sMode, dtStartDate, dtEndDate, lInterval, sAddPlanIDs))

            sbHTML.bAppend("</TD>")
            sbHTML.bAppend("<TD>")
            ' The container scrolls both ways, because the board's fixed-width columns can be much
            ' wider than 600 px.
            sbHTML.bAppend("<DIV id=divPlanAllocation name=divPlanAllocation " & _
                                    "style='height:100%;width:600px;" & _
                                    "overflow-x:auto;overflow-y:auto'>")


            ' With bShort False here, the board is always built with the full-size cells.
            sbHTML.bAppend(sPlanHTML(oClientinfo, bShort, sMode, dtStartDate, dtEndDate, lInterval, sAddPlanIDs))

            sbHTML.bAppend("</DIV>")
            sbHTML.bAppend("</TD>")
            sbHTML.bAppend("</TR>")
            sbHTML.bAppend("</TABLE>")

            Return sbHTML.sString

        End If

        End Get
    End Property

#End Region
    
End Class
