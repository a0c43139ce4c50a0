' Models one resource group read from tdResourceGroups and answers capacity questions for it.
' Daily capacity is CompTimeValue scaled by the UnitFactor of its CompTimeUnit in tdTimeUnits.
' Daily usage is the sum of AllocAmount in tdResourceGroupAllocations for that date. bInit must
' run first, since it stores the group id and fills the DynamicObject that the capacity members
' read. Allocations are written with their duration in seconds. The availability checks and the
' recursive start-date search consult the optional time model in tdTimeModelEntries.
' sResourceAllocationsHTML renders a table comparing capacity with booked time per day, week or
' month.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.FrontendSystem.Calendar
Imports dorrador.FrontendSystem.Calendar.ToolFunctions
Imports dorrador.Sys.Main

Public Class ResourceGroup
  ''' <summary>
  ''' Set by bInit even when no row is found, and used in every query that filters allocations or
  ''' group data by group.
  ''' </summary>
  Private mlResourceGroupID As Integer
  ''' <summary>
  ''' Holds the column values of the group's tdResourceGroups row, copied in by
  ''' DynamicObjectTools.gbInit during bInit.
  ''' </summary>
  Private moMember As DynamicObject
  Public Sub New()
    moMember = New DynamicObject()
  End Sub
  ''' <summary>
  ''' Gates the capacity logic: when False, the availability methods return False or 0 and
  ''' glAddAllocationEntry writes nothing and returns 0.
  ''' </summary>
  Public ReadOnly Property bIsComprehensiveSurvey() As Boolean
    Get
      Return moMember.bProp("IsComprehensiveSurvey")
    End Get
  End Property
  ''' <summary>
  ''' The group's own time model. A value of 0 or less makes cGetAvaiableTimeAtDate skip the
  ''' working-day checks entirely.
  ''' </summary>
  Public ReadOnly Property lTimeModelID() As Integer
    Get
      Return moMember.lProp("CompTimeModelID")
    End Get
  End Property
  ''' <summary>
  ''' Returns False when no row matches. mlResourceGroupID is already assigned in that case, but
  ''' moMember is left unfilled.
  ''' </summary>
  Public Function bInit(ByVal oClientInfo As ClientInfo, ByVal lResourceGroupID As Integer) As Boolean
    Dim rs As Recordset

    mlResourceGroupID = lResourceGroupID
    rs = grsGetDBRecordset(oClientInfo, "*", "tdResourceGroups", "ResourceGroupID=" & lResourceGroupID)
    If rs.EOF Then
      Return False
    End If
    DynamicObjectTools.gbInit(moMember, rs)
    Return True

  End Function

  ''' <summary>
  ''' Tells whether lTimeAmount more can be booked on the date of dtDateTime; the time model is not
  ''' consulted here. Example: CompTimeValue 8, UnitFactor 3600, not dividing gives 28800. With
  ''' 25200 already booked, an amount of 3600 fits, because equality counts as available, but 3601
  ''' does not.
  ''' </summary>
  Public Function bAvaiableAtDateTime(ByVal oClientInfo As ClientInfo, ByVal dtDateTime As Date, ByVal lTimeAmount As Integer) As Boolean
    Dim bIsDivide As Boolean
    Dim cAvaiable As Decimal
    Dim cSum As Decimal
    Dim lTimeFactor As Integer
    Dim sWhere As String

    If Not moMember.bProp("IsComprehensiveSurvey") Then
      Return False
    End If

    sWhere = ""
    ' AllocDate holds only the date part of an allocation's start, so only entries starting on
    ' this day are summed.
    sWhere = gsClauseAnd(sWhere, "AllocDate=" & gsDate2Sql(dtDateTime))
    sWhere = gsClauseAnd(sWhere, "ResourceGroupID=" & mlResourceGroupID)
    cSum = gcGetDBValue(oClientInfo, "SUM(AllocAmount)", "tdResourceGroupAllocations", sWhere)

    ' IsDivide decides whether CompTimeValue is divided or multiplied by UnitFactor, so capacity
    ' can be compared with summed AllocAmount, which glAddAllocationEntry stores in seconds.
    lTimeFactor = glGetDBValue(oClientInfo, "UnitFactor", "tdTimeUnits", "UnitName=" & gsStr2Sql(moMember.sProp("CompTimeUnit")))
    bIsDivide = gbGetDBValue(oClientInfo, "IsDivide", "tdTimeUnits", "UnitName=" & gsStr2Sql(moMember.sProp("CompTimeUnit")))
    If bIsDivide Then
      cAvaiable = moMember.cProp("CompTimeValue") / lTimeFactor
    Else
      cAvaiable = moMember.cProp("CompTimeValue") * lTimeFactor
    End If

    If cSum + lTimeAmount <= cAvaiable Then
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Returns the remaining capacity for the date. The result is 0 when the survey flag is off or
  ''' the time model blocks the day. Nothing clamps cAvaiable - cSum, so an overbooked day yields a
  ''' negative value.
  ''' </summary>
  Public Function cGetAvaiableTimeAtDate(ByVal oClientInfo As ClientInfo, ByVal dtDateTime As Date) As Decimal
    Dim cAvaiable As Decimal
    Dim cSum As Decimal
    Dim lTimeFactor As Integer
    Dim sWhere As String
    Dim bIsDivide As Boolean
    Dim lWeekDay As Integer

    If Not moMember.bProp("IsComprehensiveSurvey") Then
      Return 0
    End If

    If Me.lTimeModelID > 0 Then
      ' A date-specific entry, marked by IsDay=-1 with Available=0, blocks the day outright, and
      ' this check runs before the weekday rule.
      If gbDBExists(oClientInfo, "*", "tdTimeModelEntries", "TimeModelID=" & Me.lTimeModelID _
                   & " AND IsDate=" & gsDate2Sql(dtDateTime) _
                   & " AND IsDay=-1 AND Available=0") Then
        Return 0
      End If

      ' DayOfWeek gives 0 for Sunday. Mapping it to 7 gives Monday=1 through Sunday=7, the
      ' numbering used when querying IsDay; for example, a Sunday is looked up as IsDay=7.
      lWeekDay = dtDateTime.DayOfWeek
      If lWeekDay = 0 Then lWeekDay = 7

      ' A weekday counts as working only if some entry for it has a nonzero Available. Without
      ' such an entry the remaining time is 0.
      If Not gbDBExists(oClientInfo, "*", "tdTimeModelEntries", "TimeModelID=" & Me.lTimeModelID _
                   & " AND IsDay=" & lWeekDay _
                   & " AND Available<>0") Then
        Return 0
      End If

    End If

    sWhere = ""
    sWhere = gsClauseAnd(sWhere, "AllocDate=" & gsDate2Sql(dtDateTime))
    sWhere = gsClauseAnd(sWhere, "ResourceGroupID=" & mlResourceGroupID)
    cSum = gcGetDBValue(oClientInfo, "SUM(AllocAmount)", "tdResourceGroupAllocations", sWhere)

    lTimeFactor = glGetDBValue(oClientInfo, "UnitFactor", "tdTimeUnits", "UnitName=" & gsStr2Sql(moMember.sProp("CompTimeUnit")))
    bIsDivide = gbGetDBValue(oClientInfo, "IsDivide", "tdTimeUnits", "UnitName=" & gsStr2Sql(moMember.sProp("CompTimeUnit")))
    If bIsDivide Then
      cAvaiable = moMember.cProp("CompTimeValue") / lTimeFactor
    Else
      cAvaiable = moMember.cProp("CompTimeValue") * lTimeFactor
    End If

    Return cAvaiable - cSum
  End Function


  ''' <summary>
  ''' Passes 0 as lAllocDuration, so the main overload derives the duration from the two dates.
  ''' </summary>
  Public Function glAddAllocationEntry(ByVal oClientInfo As ClientInfo, ByVal dtDateTimeFrom As Date, ByVal dtDateTimeTo As Date, Optional ByVal sAllocationDesc As String = "", Optional ByVal lEntityID As Integer = 0, Optional ByVal lRecordID As Integer = 0) As Integer
    Return glAddAllocationEntry(oClientInfo, dtDateTimeFrom, dtDateTimeTo, sAllocationDesc, lEntityID, lRecordID, 0)
  End Function

  ''' <summary>
  ''' Inserts one allocation row and returns its new AllocationID. Example: 08:00 to 10:30 on one
  ''' day with lAllocDuration 0 stores an AllocAmount of 9000 seconds. A nonzero lAllocDuration is
  ''' stored as given, whatever the dates are.
  ''' </summary>
  Public Function glAddAllocationEntry(ByVal oClientInfo As ClientInfo, ByVal dtDateTimeFrom As Date, ByVal dtDateTimeTo As Date, ByVal sAllocationDesc As String, ByVal lEntityID As Integer, ByVal lRecordID As Integer, ByVal lAllocDuration As Integer) As Integer
    Dim lAllocationID As Integer
    Dim sSql As String
    Dim tsDuration As TimeSpan
    Dim lDurationSeconds As Integer

    If Not moMember.bProp("IsComprehensiveSurvey") Then
      Return 0
    End If

    If lAllocDuration = 0 Then
      tsDuration = dtDateTimeTo - dtDateTimeFrom
      lDurationSeconds = glCInt(tsDuration.TotalSeconds)
    Else
      lDurationSeconds = lAllocDuration
    End If

    ' The id is fetched before the insert, so the return value is known without reading the row
    ' back.
    lAllocationID = RecordID.glGetNextRecordID(oClientInfo, "tdResourceGroupAllocations")
    ' AllocDate takes only the date of dtDateTimeFrom. The per-day sums in the availability
    ' methods filter on it, so there an allocation crossing midnight counts wholly on its start
    ' day.
    sSql = "INSERT INTO tdResourceGroupAllocations(AllocationID,ResourceGroupID,AllocFrom,AllocTo,AllocDate,AllocAmount,AllocDesc,EntityID,RecordID)VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$)"
    sSql = Replace(sSql, "$1$", lAllocationID)
    sSql = Replace(sSql, "$2$", mlResourceGroupID)
    sSql = Replace(sSql, "$3$", gsDateTime2Sql(dtDateTimeFrom))
    sSql = Replace(sSql, "$4$", gsDateTime2Sql(dtDateTimeTo))
    sSql = Replace(sSql, "$5$", gsDate2Sql(dtDateTimeFrom))
    sSql = Replace(sSql, "$6$", lDurationSeconds)
    sSql = Replace(sSql, "$7$", gsStr2Sql(sAllocationDesc))
    sSql = Replace(sSql, "$8$", lEntityID)
    sSql = Replace(sSql, "$9$", lRecordID)
    glDBExecute(oClientInfo, sSql)
    Return lAllocationID
  End Function

  ''' <summary>
  ''' Deletes by AllocationID alone without checking the group. It returns True unconditionally and
  ''' does not report whether a row was removed.
  ''' </summary>
  Public Function gbDeleteAllocationEntry(ByVal oClientInfo As ClientInfo, ByVal lAllocationID As Integer) As Boolean
    glDBDelete(oClientInfo, "tdResourceGroupAllocations", "AllocationID=" & lAllocationID)
    Return True
  End Function

  ''' <summary>
  ''' This convenience overload always includes the capacity check.
  ''' </summary>
  Public Function gdtGetNextStartDate(ByVal oClientInfo As ClientInfo, ByVal dtStartDate As Date, ByVal lAmount As Integer, ByVal lTimeModelID As Integer) As Date
    Return gdtGetNextStartDate(oClientInfo, dtStartDate, lAmount, lTimeModelID, True)
  End Function

  ''' <summary>
  ''' Starts the recursive search with a depth count of 0.
  ''' </summary>
  Public Function gdtGetNextStartDate(ByVal oClientInfo As ClientInfo, ByVal dtStartDate As Date, ByVal lAmount As Integer, ByVal lTimeModelID As Integer, ByVal bWithAmountCheck As Boolean) As Date
    Return mdtGetNextStartDate(oClientInfo, dtStartDate, lAmount, lTimeModelID, bWithAmountCheck, 0)
  End Function

  ''' <summary>
  ''' Walks forward one day per recursive call from dtStartDate. It stops at the first day that
  ''' passes the time-model checks and, when bWithAmountCheck is set, has room for lAmount. It uses
  ''' the lTimeModelID parameter, not the group's own lTimeModelID property.
  ''' </summary>
  Private Function mdtGetNextStartDate(ByVal oClientInfo As ClientInfo, ByVal dtStartDate As Date, ByVal lAmount As Integer, ByVal lTimeModelID As Integer, ByVal bWithAmountCheck As Boolean, ByVal lRecursiveCount As Integer) As Date
    Dim lWeekDay As Integer

    ' The counter is raised before the test, so the 200th call throws. At most 199 days are
    ' examined, from dtStartDate to dtStartDate plus 198 days.
    lRecursiveCount += 1
    If lRecursiveCount >= 200 Then
      Throw New Exception(gsTranslate(oClientInfo, "Stacküberlauf bei Zeitplanung"))
    End If

    ' With lTimeModelID 0 or less, every day is treated as a working day.
    If lTimeModelID > 0 Then
      If gbDBExists(oClientInfo, "*", "tdTimeModelEntries", "TimeModelID=" & lTimeModelID _
                   & " AND IsDate=" & gsDate2Sql(dtStartDate) _
                   & " AND IsDay=-1 AND Available=0") Then
        Return mdtGetNextStartDate(oClientInfo, dtStartDate.AddDays(1), lAmount, lTimeModelID, bWithAmountCheck, lRecursiveCount)
      End If

      lWeekDay = dtStartDate.DayOfWeek
      If lWeekDay = 0 Then lWeekDay = 7

      If Not gbDBExists(oClientInfo, "*", "tdTimeModelEntries", "TimeModelID=" & lTimeModelID _
                   & " AND IsDay=" & lWeekDay _
                   & " AND Available<>0") Then
        Return mdtGetNextStartDate(oClientInfo, dtStartDate.AddDays(1), lAmount, lTimeModelID, bWithAmountCheck, lRecursiveCount)
      End If

    End If

    ' Without the amount check, the first working day is returned even if it is already fully
    ' booked.
    If bWithAmountCheck = False Then
      Return dtStartDate
    End If

    ' bAvaiableAtDateTime returns False for every day when IsComprehensiveSurvey is off, so in
    ' that case the search ends in the exception after 199 days.
    If bAvaiableAtDateTime(oClientInfo, dtStartDate, lAmount) Then
      Return dtStartDate
    End If

    Return mdtGetNextStartDate(oClientInfo, dtStartDate.AddDays(1), lAmount, lTimeModelID, bWithAmountCheck, lRecursiveCount)
  End Function

  ''' <summary>
  ''' Builds an HTML table from dtStartDate to dtEndDate, stepping by lInterval. It has a month
  ''' header row, a label row, a weekday-colour row and a content row with two bars per column. Four
  ''' loops each advance with mdtIncDate from dtStartDate, which keeps their columns aligned.
  ''' </summary>
  Public ReadOnly Property sResourceAllocationsHTML(ByVal oClientinfo As ClientInfo, _
        Optional ByVal bShort As Boolean = False, Optional ByVal sMode As String = "", _
        Optional ByVal dtStartDate As Date = #12:00:00 AM#, _
        Optional ByVal dtEndDate As Date = #12:00:00 AM#, _
        Optional ByVal lInterval As ToolFunctions.wfEnumViewInterval = ToolFunctions.wfEnumViewInterval.day) As String
    Get
      Dim oOpenPlanning As New Planning
      Dim dtLoopDate As Date
      Dim lMonthBefore As Integer
      Dim oFastString As New FastString()
      Dim oDay As New Day
      Dim oMonth As New Month
      Dim sMaxTH As String
      Dim sMinTH As String


      Dim cFullTime As Decimal
      Dim cBusyTime As Decimal
      Dim cUnitFactor As Decimal

      dtLoopDate = dtStartDate

      If bShort Then
        sMinTH = "90px"
        sMaxTH = "85px"
      Else
        sMinTH = "130px"
        sMaxTH = "350px"
      End If
      sMinTH = "100px"
      sMaxTH = "300px"


      ' Capacity is recomputed here through a join on tdTimeUnits rather than read from moMember,
      ' using the same divide-or-multiply rule as the availability methods.
      cFullTime = gcGetDBValue(oClientinfo, "CompTimeValue", "tdResourceGroups", _
                               "ResourceGroupID=" & mlResourceGroupID)

      cUnitFactor = gcGetDBValue(oClientinfo, "UnitFactor", "tdResourceGroups rg INNER JOIN tdTimeUnits tu ON rg.CompTimeUnit=tu.UnitName", _
                                 "rg.ResourceGroupID=" & mlResourceGroupID)

      If gbGetDBValue(oClientinfo, "IsDivide", "tdResourceGroups rg INNER JOIN tdTimeUnits tu ON rg.CompTimeUnit=tu.UnitName", _
                      "rg.ResourceGroupID=" & mlResourceGroupID) Then
        cFullTime = cFullTime / cUnitFactor
      Else
        cFullTime = cFullTime * cUnitFactor
      End If
      ' Replacing 0 with 1 keeps the later cBusyTime / cFullTime bar ratio from dividing by zero.
      If cFullTime = 0 Then cFullTime = 1

      '- write Line with Months
      '---------------------------------------------------------------------------------------------
      oFastString.bAppend("<TABLE style='BORDER: black solid 1pt' id='tblPlanCalendar' name='tblCalMonth' style='width:100%' cellspacing=0 cellpadding=0>" & vbCrLf)
      oFastString.bAppend("<TR>")
      oFastString.bAppend("<TD width='100px'>")
      oFastString.bAppend("</TD>")
      lMonthBefore = 0
      ' Only the day interval emits month cells; for week and month intervals this row holds just
      ' the leading and trailing empty cells.
      Do While (dtLoopDate.Date <= dtEndDate.Date)
        Select Case lInterval
          Case ToolFunctions.wfEnumViewInterval.day
            ' The first month's span covers only the days from the start date onwards. For
            ' example, starting on the 20th of a 31-day month gives COLSPAN=12. Later months
            ' span all their days, except the last, which spans only up to the end date. Only
            ' the day interval emits month cells.
            If lMonthBefore <> dtLoopDate.Month Then
              oMonth.bInit(oClientinfo, dtLoopDate.Month, dtLoopDate.Year)
              oFastString.bAppend("<TD style='color:white;BACKGROUND-IMAGE: url(" & oClientinfo.sWebPageRoot & "/images/mgrad.gif);BACKGROUND-REPEAT: repeat-x'  id='tdDayDesc_" & dtLoopDate.ToString & "'  name='tdDayDesc_" & dtLoopDate.ToString & "'  COLSPAN=" & (IIf(dtLoopDate.Year = dtEndDate.Year And dtLoopDate.Month = dtEndDate.Month, dtEndDate.Day, oMonth.glDaysInMonth) - dtLoopDate.Day + 1) & ">")
              oFastString.bAppend(gsGetMonthDesc(oClientinfo, 0, False, dtLoopDate))
              oFastString.bAppend("</TD>")
              lMonthBefore = dtLoopDate.Month
            End If
          Case ToolFunctions.wfEnumViewInterval.week
          Case ToolFunctions.wfEnumViewInterval.month
        End Select
        dtLoopDate = mdtIncDate(dtLoopDate, lInterval)
      Loop
      oFastString.bAppend("<TD>")
      oFastString.bAppend("</TD>")
      oFastString.bAppend("</TR>")


      '- write Line with Date
      '---------------------------------------------------------------------------------------------
      dtLoopDate = dtStartDate
      oFastString.bAppend("<TR >")
      oFastString.bAppend("<TD width='100px'>")
      oFastString.bAppend(IIf(bShort, gsTranslate(oClientinfo, "KW"), ""))
      oFastString.bAppend("</TD>")
      Do While (dtLoopDate.Date <= dtEndDate.Date)
        Select Case lInterval
          Case ToolFunctions.wfEnumViewInterval.day
            oFastString.bAppend("<TD BGCOLOR=white id='tdDayID_" & dtLoopDate.ToString & "' name='tdDayID_" & dtLoopDate.ToString & "' ")
            ' Day numbers are zero-padded to two digits, so 5 is shown as 05.
            oFastString.bAppend(" >" & IIf(Len(gsCStr(dtLoopDate.Day)) = 1, "0" & gsCStr(dtLoopDate.Day), gsCStr(dtLoopDate.Day)))
            oFastString.bAppend("</TD>")
          Case ToolFunctions.wfEnumViewInterval.week
            oFastString.bAppend("<TD BGCOLOR=white id='tdDayID_" & dtLoopDate.ToString & "' name='tdDayID_" & dtLoopDate.ToString & "' ")
            oFastString.bAppend(" style='height:" & sMaxTH & ";width:" & sMinTH & "'")
            ' Week columns show the calendar week from glDateToWeek, zero-padded the same way. The
            ' translated week label comes before it unless bShort is set.
            oFastString.bAppend(" >" & IIf(bShort, "", gsTranslate(oClientinfo, "KW") & "&nbsp;") & IIf(Len(gsCStr(glDateToWeek(dtLoopDate))) = 1, "0" & gsCStr(glDateToWeek(dtLoopDate)), gsCStr(glDateToWeek(dtLoopDate))))
            oFastString.bAppend("</TD>")
          Case ToolFunctions.wfEnumViewInterval.month
            oFastString.bAppend("<TD BGCOLOR=white id='tdDayID_" & dtLoopDate.ToString & "' name='tdDayID_" & dtLoopDate.ToString & "' ")
            oFastString.bAppend(" style='height:" & sMaxTH & ";width:" & sMinTH & "'")
            oFastString.bAppend(" >")
            oFastString.bAppend(gsGetMonthDesc(oClientinfo, 0, False, dtLoopDate))
            oFastString.bAppend("</TD>")
        End Select
        dtLoopDate = mdtIncDate(dtLoopDate, lInterval)
      Loop
      oFastString.bAppend("<TD width='10px'>")
      oFastString.bAppend("</TD>")

      oFastString.bAppend("</TR>")

      '- write Line with Month
      '---------------------------------------------------------------------------------------------
      dtLoopDate = dtStartDate
      oFastString.bAppend("<TR>")
      oFastString.bAppend("<TD>")
      oFastString.bAppend("</TD>")
      Do While (dtLoopDate.Date <= dtEndDate.Date)
        ' Each column is coloured by the Day object in Weekend display mode. Only the day interval
        ' also prints a day description.
        oDay.bInit(oClientinfo, dtLoopDate)
        oDay.DisplayMode = "Weekend"
        oFastString.bAppend("<TD BGCOLOR=" & oDay.sDayColor(oClientinfo) & " id='tdMonthDesc_" & dtLoopDate.ToString & "' name='tdMonthDesc_" & dtLoopDate.ToString & "'>")
        If lInterval = ToolFunctions.wfEnumViewInterval.day Then
          oFastString.bAppend(gsGetDayDesc(oClientinfo, 0, True, dtLoopDate))
        End If
        oFastString.bAppend("</TD>")
        dtLoopDate = mdtIncDate(dtLoopDate, lInterval)
      Loop
      oFastString.bAppend("<TD>")
      oFastString.bAppend("</TD>")

      oFastString.bAppend("</TR>")

      '- write Line with Content
      '---------------------------------------------------------------------------------------------
      Dim bHasContent As Boolean
      Dim sBgColor As String
      Dim sFontColor As String
      Dim sBgImage As String
      Dim sAllocFilter As String
      Dim sSQL As String
      Dim rs As Recordset

      dtLoopDate = dtStartDate
      oFastString.bAppend("<TR height='200px'>")
      oFastString.bAppend("<TD width='100px' style='border-left: 1px black solid;border-bottom: 1px black solid' bgcolor=silver id='tdName_" & mlResourceGroupID & "' name='tdTime_" & mlResourceGroupID & " '>")
      If Not bShort Then
        oFastString.bAppend("<nobr>" & gsTranslate(oClientinfo, "Noch freie Bereiche im Kalender") _
                            & "</nobr>" & gsTranslate(oClientinfo, "am jeweiligen Tag für:") _
                            & "<br><b>" & gsGetDBValue(oClientinfo, "ResourceGroupDesc", _
                             "tdResourceGroups", "ResourceGroupID=" & mlResourceGroupID) & "</b>")
      Else
        oFastString.bAppend("<nobr>" & gsTranslate(oClientinfo, "Zeitsummen") _
                            & ":<b><font color=yellow>" & "'" & gsTranslate(oClientinfo, "gelb") & "'" _
                            & "=</font>" & gsTranslate(oClientinfo, "verfügbar aus Zeitmodell") _
                            & ",</nobr><br><font color=green>" & "'" & gsTranslate(oClientinfo, "grün") & "'" _
                            & "=</font>" & gsTranslate(oClientinfo, "Belegungen") _
                            & ",<br><font color=red>" & "'" & gsTranslate(oClientinfo, "rot") & "'" _
                            & "=</font>" & gsTranslate(oClientinfo, "Überbelegung") _
                            & "<br></b>&nbsp;" & gsTranslate(oClientinfo, "am jeweiligen Tag für:") _
                            & "<br><b>" & gsGetDBValue(oClientinfo, "ResourceGroupDesc", _
                             "tdResourceGroups", "ResourceGroupID=" & mlResourceGroupID) & "</b>")
      End If
      oFastString.bAppend("</TD>")
      Do While (dtLoopDate.Date <= dtEndDate.Date)
        ' Selects allocations of the group that start on the loop day, end on it, or start before
        ' it and end at or after the next midnight. The day's upper bound is 23:59:59.
        sAllocFilter = "(( AllocFrom BETWEEN " _
                          & gsDate2Sql(dtLoopDate) & " AND " _
                          & gsDateTime2Sql(dtLoopDate.AddHours(23).AddMinutes(59).AddSeconds(59)) _
                      & " )  OR  (AllocTo BETWEEN " _
                        & gsDate2Sql(dtLoopDate) & " AND " _
                          & gsDateTime2Sql(dtLoopDate.AddHours(23).AddMinutes(59).AddSeconds(59)) _
                      & ")OR (AllocFrom < " & gsDate2Sql(dtLoopDate) & " AND AllocTo >=" & gsDate2Sql(dtLoopDate.AddDays(1)) & ")) AND ResourceGroupID=" & mlResourceGroupID

        sSQL = "SELECT * FROM tdResourceGroupAllocations WHERE " & sAllocFilter & " "

        cBusyTime = 0

        rs = grsGetDBRecordsetDirect(oClientinfo, sSQL)
        ' Re-tests each row by date part only. Rows that pass add their full AllocAmount to
        ' cBusyTime, so a multi-day allocation is added to every day it touches. Rows that fail
        ' are passed to rs.Delete instead of being summed.
        Do While Not (rs.EOF)
          If rs("AllocFrom").dtValue.Date = dtLoopDate.Date Or _
              rs("AllocTo").dtValue.Date = dtLoopDate.Date Or _
              (rs("AllocFrom").dtValue.Date < dtLoopDate.Date And _
                rs("AllocTo").dtValue.Date > dtLoopDate.Date) Then
            cBusyTime += rs("AllocAmount").cValue
            rs.MoveNext()
          Else
            rs.Delete()
          End If

        Loop

        ' Rewinding lets the rs.EOF test below tell whether any row remained for the day.
        rs.MoveFirst()

        oDay.moDate = dtLoopDate

        sFontColor = "yellow"
        sBgImage = "white"

        oFastString.bAppend("<TD style='BORDER: silver solid 1pt' valign=bottom id='tdTime_" & mlResourceGroupID & "_" & dtLoopDate.ToString & "' name='tdTime_" & mlResourceGroupID & "_" & dtLoopDate.ToString & "'")
        oFastString.bAppend(" style='cursor:default' ")

        ' The cell background is yellow when the day has allocations and white otherwise. The
        ' booked bar is red when cBusyTime exceeds cFullTime and green otherwise.
        bHasContent = Not rs.EOF
        sBgColor = ""
        If bHasContent Then
          oFastString.bAppend(" BGCOLOR='" & sFontColor & "' " & vbCrLf)
        Else
          oFastString.bAppend(" BGCOLOR='" & sBgImage & "' " & vbCrLf)
        End If
        If cBusyTime > cFullTime Then
          sBgColor = "red"
        Else
          sBgColor = "green"
        End If
        oFastString.bAppend(">" & vbCrLf)
        oFastString.bAppend("<table  height=""500px"" width=""100%""><tr>")
        oFastString.bAppend("<td width=""50%"" valign=bottom align=right>")
        ' The capacity bar has a fixed height of 400px. Its label is in hours, computed as seconds
        ' / 3600 with one decimal.
        oFastString.bAppend("<DIV align=right style=""border-left:1px solid #666600;border-right:1px solid #FFFF66;color:black;font-size:10px;width:35px;background-color:#FFFF66;height:" & glCInt(400) & _
                            "px"">" & gsFormatNumber(cFullTime / 3600, 1) & "</DIV>")
        oFastString.bAppend("</td>")
        oFastString.bAppend("<td width=""50%"" valign=bottom align=left>")
        ' The booked bar is scaled against capacity. Example: cFullTime 28800 and cBusyTime 36000
        ' give 400 * 1.25 = 500px, drawn red and labelled 10 hours.
        oFastString.bAppend("<DIV align=right style=""border-left:1px solid #666600;border-right:1px solid #FFFF66;color:black;font-size:10px;width:35px;background-color:" & sBgColor & ";" & _
                             "height:" & glCInt(400 * (cBusyTime / cFullTime)) & "px"">" & gsFormatNumber(cBusyTime / 3600, 1) & "</DIV>")
        oFastString.bAppend("</td>")
        oFastString.bAppend("</tr></table>")
        oFastString.bAppend("</TD>" & vbCrLf)

        dtLoopDate = mdtIncDate(dtLoopDate, lInterval)
      Loop
      oFastString.bAppend("<TD>")
      oFastString.bAppend("</TD>")

      oFastString.bAppend("</TR>" & vbCrLf)
      oFastString.bAppend("</TABLE>" & vbCrLf)
      sResourceAllocationsHTML = oFastString.sString
      oFastString = Nothing
    End Get
  End Property


  ''' <summary>
  ''' Advances a date by one view step: 1 day, 7 days, 1 month or 1 year. DateAdd clamps the day of
  ''' month for month and year steps, so 31 January plus one month gives the last day of February.
  ''' </summary>
  Private Function mdtIncDate(ByVal dt As Date, Optional ByVal lInterval As ToolFunctions.wfEnumViewInterval = ToolFunctions.wfEnumViewInterval.day) As Date
    Select Case lInterval
      Case ToolFunctions.wfEnumViewInterval.day
        mdtIncDate = DateAdd("d", 1, dt)
      Case ToolFunctions.wfEnumViewInterval.week
        mdtIncDate = DateAdd("d", 7, dt)
      Case ToolFunctions.wfEnumViewInterval.month
        mdtIncDate = DateAdd("m", 1, dt)
      Case ToolFunctions.wfEnumViewInterval.year
        mdtIncDate = DateAdd("yyyy", 1, dt)
    End Select

  End Function

End Class
