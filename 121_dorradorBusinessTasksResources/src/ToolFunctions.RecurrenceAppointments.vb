' Shared helpers on the ToolFunctions class for resource planning and calendar appointments. One
' group works on the database: it looks up or creates a resource type by its description, and it
' tests whether a resource has an allocation row inside a day, week, month or year window. Another
' group works on strings: it reads and writes name:value; entries in a tag string, and it turns
' path-like address IDs into plain email addresses. The recurrence routine reads an appointment's
' XML and maps its Recurrence block onto the series fields of an Appointment object. It then
' inserts a tsTaskSeries row and saves the appointment, using the private day-mask and recurrence
' enums at the end of the class.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.RecordID
Imports dorrador.Sys.Data.DynamicObjectTools
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml.XmlTools
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Document
Imports dorrador.Sys.Xml
Imports dorrador.FrontendSystem.Calendar
Imports dorrador.BusinessTasks.Base.General
Imports dorrador.FrontendSystem.Email

Partial Public Class ToolFunctions

    ''' <summary>
    ''' Size of the calendar window that bCheckResourceIsReserved tests. The values 1 to 4 run from
    ''' a single day up to a whole year.
    ''' </summary>
    Public Enum wfEnumViewInterval
        day = 1
        week = 2
        month = 3
        year = 4
    End Enum


    ''' <summary>
    ''' Returns the ResourceTypeID whose ResourceTypeDesc matches sResourceTypeDesc, and creates a
    ''' tdResourceTypes row when there is none. The optional arguments matter only on insert. If an
    ''' exception occurs, it is logged and the function returns whatever lretResourceTypeID held at
    ''' that point. That is 0 if the failure came before either assignment.
    ''' </summary>
    Public Shared Function glCheckResourceTypeExisting(ByVal oClientInfo As ClientInfo, Optional ByVal sResourceTypeDesc As String = "", Optional ByVal lTimeModelID As Integer = 0,
                                                      Optional ByVal bAllowSplitting As Boolean = True, Optional ByVal sUnit As String = "s") As Integer

        Dim lRecID As Integer
        Dim sSQL As String
        Dim lresourcetypeID As Integer
        Dim lretResourceTypeID As Integer
        Dim sError As String = ""

        Try
            ' The code treats -1 as "no matching row". The description is quoted through gsStr2Sql
            ' before it is put into the condition.
            lresourcetypeID = glGetDBValue(oClientInfo, "ResourceTypeID", "tdResourceTypes", "ResourceTypeDesc=" & gsStr2Sql(sResourceTypeDesc), -1)

            If lresourcetypeID <> -1 Then
                lretResourceTypeID = lresourcetypeID
            Else
                ' The ID is taken before the insert so that it can be written into the row and
                ' also returned.
                lRecID = glGetNextRecordID(oClientInfo, "tdResourceTypes")

                ' Only the first 200 characters of the description are stored. AllowSplitting is
                ' written as -1 for True and 0 for False. lTimeModelID goes into
                ' DefaultTimeModelID and sUnit into Unit.
                sSQL = "INSERT INTO tdResourceTypes (ResourceTypeID,ResourceTypeDesc,AllowSplitting,DefaultTimeModelID,Unit) " &
                        " VALUES ( " & lRecID & "," & gsStr2Sql(Left(sResourceTypeDesc, 200)) & "," & IIf(bAllowSplitting, "-1", "0") & ", " & lTimeModelID & ", " & gsStr2Sql(sUnit) & " )"
                glDBExecute(oClientInfo, sSQL)

                ' Neue RecID ergeben den Rückgabewert
                lretResourceTypeID = lRecID
            End If
        Catch ex As Exception
            ' The error is logged rather than rethrown, so callers get a return value and no
            ' exception.
            oClientInfo.LogSysEvent("Error in wfResources.ToolFunctions.glCheckResourceTypeExisting:" & vbCrLf & ex.Message)
        End Try
        Return lretResourceTypeID
    End Function

    ''' <summary>
    ''' True if any allocation row for this planning and resource overlaps the day, week, month or
    ''' year that contains dtCurrDate.
    ''' </summary>
    Public Shared Function bCheckResourceIsReserved(ByVal oClientinfo As ClientInfo, ByVal lPlanningID As Integer, ByVal dtCurrDate As Date, lResourceID As Integer, Optional lIntervall As wfEnumViewInterval = wfEnumViewInterval.day) As Boolean

        Dim dtStarttime As Date
        Dim dtEndTime As Date
        Dim rs As Recordset
        Dim sSQL As String
        Dim sSQLWhere As String
        Dim oCalToolFunctions As New dorrador.FrontendSystem.Calendar.ToolFunctions

        sSQLWhere = " PlanningID=" & lPlanningID & "  AND ResourceID=" & lResourceID

        ' Each case sets a window whose end is the start of the next period of that size.
        Select Case lIntervall
            Case wfEnumViewInterval.day

                ' Day window example: 14:30 on the 5th gives the 5th 00:00 to the 6th 00:00.
                dtStarttime = dtCurrDate.Date
                dtEndTime = dtStarttime.AddDays(1)

            Case wfEnumViewInterval.week

                ' DayOfWeek counts from Sunday = 0, so the window starts on the Sunday before. For
                ' a Wednesday (3) it goes back 3 days. The time of day of dtCurrDate is dropped.
                dtStarttime = dtCurrDate.Date.AddDays(dtCurrDate.DayOfWeek * -1)
                ' The window ends seven days after the Sunday start, which is the next Sunday at
                ' 00:00.
                dtEndTime = dtStarttime.AddDays(7)

            Case wfEnumViewInterval.month

                ' The window runs from the first of the month to the first of the next month at
                ' 00:00, so the whole last day is included.
                dtStarttime = DateSerial(dtCurrDate.Year, dtCurrDate.Month, 1)
                dtEndTime = dtStarttime.AddMonths(1)

            Case wfEnumViewInterval.year

                ' Year window: from 1 January 00:00 up to 1 January 00:00 of the following year.
                dtStarttime = DateSerial(dtCurrDate.Year, 1, 1)
                dtEndTime = dtStarttime.AddYears(1)

        End Select

        ' A row matches in three cases: its FromTime lies in the window, its ToTime lies in the
        ' window, or it starts before the window and ends after it, so it spans the window.
        ' BETWEEN includes both ends, so a row starting exactly at dtEndTime also matches. Example
        ' for the window from the 5th 00:00 to the 6th 00:00: an allocation from the 4th 22:00 to
        ' the 5th 01:00 matches on ToTime.
        sSQLWhere = "  PlanningID=" & lPlanningID & " AND ResourceID=" & lResourceID & " AND ( (  FromTime BETWEEN " & gsDateTime2Sql(dtStarttime) & " AND " & gsDateTime2Sql(dtEndTime) & ")  OR ( ToTime BETWEEN  " & gsDateTime2Sql(dtStarttime) & " AND " & gsDateTime2Sql(dtEndTime) & ")        OR ( FromTime <" & gsDateTime2Sql(dtStarttime) & " AND ToTime > " & gsDateTime2Sql(dtEndTime) & " )   ) "

        sSQL = "SELECT * FROM tdResourcePlanningAllocation WHERE " & sSQLWhere

        rs = grsGetDBRecordsetDirect(oClientinfo, sSQL)

        ' Any returned row means reserved. The EOF test is kept in a local so the recordset can be
        ' closed before the method returns.
        Dim bRetResourceIsreserved As Boolean = Not rs.EOF
        rs.Close()
        Return bRetResourceIsreserved

    End Function

    ''' <summary>
    ''' Entries look like name, ':', value, ';', the same format that gsSetTagValue writes. Example:
    ''' for 'A:1;Bx:22;' and 'Bx', the label is at 5 and the value starts at 5+2+1=8. The next ';'
    ''' is at 10, so Mid takes 2 characters and returns '22'.
    ''' </summary>
    Public Shared Function gsGetTagValue(ByVal sTagString As String, ByVal sValueName As String) As String
        ' ------------------------------------------------------------
        ' Funktionszweck: Wert aus einem Taggingstring entnehmen
        '
        ' Parameter:    sTagString      - String mit Taggingdaten
        '               sValueName      - Name des Wertes der entnommen
        '                                 werden soll
        '
        ' Ergebnis:     Wert aus dem String
        ' ------------------------------------------------------------
        Dim lValueStart As Integer
        Dim lValueEnd As Integer
        Dim lNullPos As Integer
        Dim lLabelPos As Integer

        If sTagString = "" Then gsGetTagValue = "" : Exit Function

        ' Position des Labels feststellen
        lLabelPos = InStr(1, sTagString, sValueName, False)
        ' InStr gets False as its compare mode, which converts to a binary compare, so the name
        ' match is case-sensitive. The name is matched as plain text anywhere in the string, not
        ' only at the start of an entry. If it is not found, an empty string is returned.
        If lLabelPos = 0 Then gsGetTagValue = "" : Exit Function

        ' Startposition des Values feststellen
        lValueStart = lLabelPos + Len(sValueName) + 1

        ' Endposition des Values feststellen
        lValueEnd = InStr(lLabelPos, sTagString, ";", False)

        ' Value entnehmen
        lNullPos = lValueEnd - lValueStart
        ' lNullPos is the length of the value. The ';' search starts at the label's position, so
        ' the ';' it finds is the end of this entry.
        gsGetTagValue = Mid(sTagString, lValueStart, Math.Abs(lNullPos))
    End Function

    ''' <summary>
    ''' Replaces the value after the first occurrence of sValueName, or appends 'name:value;' when
    ''' the name is absent. Example: for 'A:1;Bx:22;', 'Bx' and '7', the code keeps 'A:1;Bx:', adds
    ''' '7', then appends the rest from the ';' at 10, giving 'A:1;Bx:7;'. sValue is passed ByRef
    ''' but is only read.
    ''' </summary>
    Public Shared Function gsSetTagValue(ByVal sTagString As String, ByVal sValueName As String, ByRef sValue As String) As String

        ' ------------------------------------------------------------
        ' Funktionszweck: Wert in einem Taggingstring setzen.
        '
        ' Parameter:    sTagString      - String mit Taggingdaten
        '               sValueName      - Name des Wertes der gesetzt
        '                                 werden soll
        '               sValue          - Neuer Wert
        '
        ' Ergebnis:     Wert neuer TagString
        ' ------------------------------------------------------------
        Dim lValueStart As Integer
        Dim lValueEnd As Integer
        Dim lLabelPos As Integer

        ' Position des Labels feststellen
        lLabelPos = InStr(1, sTagString, sValueName, False)
        ' The replace branch uses the same position arithmetic as gsGetTagValue, so both methods
        ' agree on where a value starts and ends.
        If lLabelPos <> 0 Then
            ' Startposition des Values feststellen
            lValueStart = lLabelPos + Len(sValueName) + 1

            ' Endposition des Values feststellen
            lValueEnd = InStr(lLabelPos, sTagString, ";", False)

            ' Mid from lValueEnd keeps the ';' and everything after it, so the other entries stay
            ' unchanged.
            sTagString = Left(sTagString, lValueStart - 1) & sValue & Mid(sTagString, lValueEnd)
        Else
            ' Aufbauen
            sTagString = sTagString & sValueName & ":" & sValue & ";"
        End If

        Return sTagString
    End Function

    ''' <summary>
    ''' Splits a ';'-separated list of IDs, resolves each one through msGetEmailAddress and joins
    ''' the results with ';'. Mid from position 2 removes the ';' added before the first entry.
    ''' Empty parts stay as empty slots, so 'a@x;;b@y' keeps its two adjacent separators.
    ''' </summary>
    Private Shared Function msGetEmailAddresses(ByVal oClientInfo As ClientInfo, ByVal sID As String, Optional ByVal sEmailType As String = "") As String
        Dim sSplitAdressFields() As String
        Dim sAddress As String
        Dim sRetAdress As String = ""

        sSplitAdressFields = Split(sID, ";")

        For Each sAddress In sSplitAdressFields
            sRetAdress &= ";" & msGetEmailAddress(oClientInfo, sAddress, sEmailType)

        Next
        Return Mid(sRetAdress, 2)
    End Function

    ''' <summary>
    ''' Turns one ID into an address. An empty ID stays empty. A string with '@' and no '/' is taken
    ''' as an address already. Anything else is split on '/' and built from its parts.
    ''' </summary>
    Private Shared Function msGetEmailAddress(ByVal oClientInfo As ClientInfo, ByVal sID As String, Optional ByVal sEmailType As String = "") As String
        Dim sSplitAdressFields() As String
        Dim sAdress As String
        Dim sSMTPServer As String


        sSMTPServer = SysOptions.sOption("SMTPServer", oClientInfo.sAppName)
        If sSMTPServer = "" Then sSMTPServer = "localhost"

        If sID = "" Then
            ' Leer!!
            sAdress = ""

        ElseIf InStr(1, sID, "@", True) > 0 And InStr(1, sID, "/", True) = 0 Then
            ' Email?
            sAdress = sID

        Else

            ' All three branches, EX, SMTP and the default, run the same steps on the
            ' '/'-separated parts.
            Select Case sEmailType

                Case "EX"

                    sSplitAdressFields = Split(sID, "/")
                    If sSplitAdressFields.Length >= 5 Then
                        If sSplitAdressFields(4).Contains("@") = True Then
                            sAdress = sSplitAdressFields(4).Replace("CN=", "").Replace("cn=", "").Replace(";", "")
                        Else
                            sAdress = sSplitAdressFields(4).Replace("CN=", "").Replace("cn=", "").Replace(";", "") & "@"
                            sAdress = sAdress & sSplitAdressFields(1).Replace("_", "").Replace("O=", "").Replace("o=", "")
                            sAdress = sAdress & ".de"

                        End If
                    Else
                        ' With fewer than five parts, the ID is returned unchanged.
                        sAdress = sID
                    End If

                Case "SMTP"

                    sSplitAdressFields = Split(sID, "/")
                    If sSplitAdressFields.Length >= 5 Then
                        If sSplitAdressFields(4).Contains("@") = True Then
                            sAdress = sSplitAdressFields(4).Replace("CN=", "").Replace("cn=", "").Replace(";", "")
                        Else
                            sAdress = sSplitAdressFields(4).Replace("CN=", "").Replace("cn=", "").Replace(";", "") & "@"
                            sAdress = sAdress & sSplitAdressFields(1).Replace("_", "").Replace("O=", "").Replace("o=", "")
                            sAdress = sAdress & ".de"

                        End If
                    Else
                        sAdress = sID
                    End If

                Case Else

                    sSplitAdressFields = Split(sID, "/")
                    If sSplitAdressFields.Length >= 5 Then
                        If sSplitAdressFields(4).Contains("@") = True Then
                            sAdress = sSplitAdressFields(4).Replace("CN=", "").Replace("cn=", "").Replace(";", "")
                        Else
                            sAdress = sSplitAdressFields(4).Replace("CN=", "").Replace("cn=", "").Replace(";", "") & "@"
                            sAdress = sAdress & sSplitAdressFields(1).Replace("_", "").Replace("O=", "").Replace("o=", "")
                            sAdress = sAdress & ".de"

                        End If
                    Else
                        sAdress = sID
                    End If

            End Select
            ' The literal 'undefined' is replaced with a fixed message text instead of being
            ' returned as an address.
            If sAdress = "undefined" Then sAdress = "Outlook Lesefehler"

        End If

        Return sAdress

    End Function

    ''' <summary>
    ''' Reads the appointment XML in oApp. When IsRecurring is true, it loads the Appointment with
    ''' lAppointmentID, copies the Recurrence block into its series fields, inserts a matching
    ''' tsTaskSeries row and saves the appointment. For input that is not recurring, only StartDate
    ''' and IsRecurring are read.
    ''' </summary>
    Private Shared Function mbInsertRecurrenceAppointments(ByVal oClientInfo As ClientInfo, ByVal lAppointmentID As Integer, ByVal oApp As XmlNode) As Boolean
        Dim bIsRecurring As Boolean
        Dim bSetWeekDays As Boolean
        Dim bNoEndDate As Boolean
        Dim dtStartDate As Date
        Dim dtEndTime As Date
        Dim dtStartTime As Date
        Dim dtPatternStartDate As Date
        Dim dtPatternEndDate As Date
        Dim lInstance As Integer
        Dim lDayOfMonth As Integer
        Dim lDayOfWeekMask As Integer
        Dim lInterval As Integer
        Dim lMonthOfYear As Integer
        Dim oRec As XmlNode
        Dim enRecurrence As wfEnumRecurrence
        Dim dtAppDate As Date

        Dim lSeriesDayMode As Integer
        Dim lSeriesMonthWeekID As Integer
        Dim lSeriesMonthDayID As Integer
        Dim lSeriesYearDayID As Integer
        Dim lSeriesYearMonthID As Integer


        Dim lSeriesDayCount As Integer
        Dim lSeriesWeekMode As Integer
        Dim lSeriesWeekCount As Integer
        Dim lMonday As Integer
        Dim lTuesday As Integer
        Dim lWednesday As Integer
        Dim lThursday As Integer
        Dim lFriday As Integer
        Dim lSaturday As Integer
        Dim lSunday As Integer
        Dim lSeriesMonthMode As Integer
        Dim lSeriesMonthDayCount As Integer
        Dim lSeriesMonthCount As Integer
        Dim lSeriesYearMode As Integer
        Dim lSeriesYearDayCount As Integer
        Dim lSeriesYearWeekID As Integer
        Dim dtSeriesEndDate As Date
        Dim lWeekDayCount As Integer
        Dim lTaskCycleCount As Integer
        Dim oTaskSeries As dorrador.BusinessTasks.Base.General.Appointment
        Dim rs As Recordset
        Dim sSQL As String
        Dim sSQLWhere As String
        Dim sSQLFields As String
        Dim lTaskCycle As Integer

        lWeekDayCount = 0

        ' StartDate is parsed before the recurrence check, so every call needs a StartDate node
        ' that CDate accepts.
        dtStartDate = CDate((oApp.selectSingleNode("StartDate").text))

        bIsRecurring = gbCBool(oApp.selectSingleNode("IsRecurring").text)

        If bIsRecurring Then
            oRec = oApp.selectSingleNode("Recurrence")
            enRecurrence = glCInt(oRec.selectSingleNode("RecurrenceType").text)
            dtStartTime = CDate((oRec.selectSingleNode("StartTime").text))
            bNoEndDate = gbCBool(oRec.selectSingleNode("NoEndDate").text)
            dtEndTime = CDate((oRec.selectSingleNode("EndTime").text))
            dtPatternStartDate = CDate((oRec.selectSingleNode("PatternStartDate").text))
            dtPatternEndDate = CDate((oRec.selectSingleNode("PatternEndDate").text))
            lDayOfMonth = glCInt(oRec.selectSingleNode("DayOfMonth").text)
            lDayOfWeekMask = glCInt(oRec.selectSingleNode("DayOfWeekMask").text)

            lInterval = glCInt(oRec.selectSingleNode("Interval").text)
            lInstance = glCInt(oRec.selectSingleNode("Instance").text)
            lMonthOfYear = glCInt(oRec.selectSingleNode("MonthOfYear").text)

            ' Defaults for every series field. Each pattern below overwrites only its own fields,
            ' so a weekly series, for example, still stores SeriesMonthMode 1 and SeriesYearMode
            ' 1.
            lSeriesDayMode = 0
            lSeriesDayCount = 1

            lSeriesWeekMode = 0

            lSeriesMonthMode = 1
            lSeriesMonthDayCount = 1
            lSeriesMonthWeekID = 1
            lSeriesMonthDayID = 1
            lSeriesMonthCount = 1

            lSeriesYearDayCount = 1
            lSeriesYearMode = 1
            lSeriesYearDayID = 1
            lSeriesYearWeekID = 1
            lSeriesYearMonthID = 1

            lMonday = 0
            lTuesday = 0
            lWednesday = 0
            lThursday = 0
            lFriday = 0
            lSaturday = 0
            lSunday = 0

            Select Case enRecurrence
                ' Täglich wiederkehrend
                Case wfEnumRecurrence.wfRecursDaily

                    ' Daily: SeriesDayCount is the interval in days, and the weekday flags are
                    ' filled from the mask further down.
                    lTaskCycle = dorrador.FrontendSystem.Calendar.ToolFunctions.wfEnumCalendarItemTypes.wfApp_Day

                    lSeriesDayCount = lInterval

                    bSetWeekDays = True

                    ' Monatlich wiederkehrend 
                Case wfEnumRecurrence.wfRecursMonthly

                    ' Monat
                    lTaskCycle = dorrador.FrontendSystem.Calendar.ToolFunctions.wfEnumCalendarItemTypes.wfApp_Month

                    lSeriesMonthCount = lInterval
                    ' Mode 1 goes with a day-of-month value. MonthNth below uses mode 2 with a
                    ' week number and a weekday instead.
                    lSeriesMonthDayCount = lDayOfMonth

                    lSeriesMonthMode = 1

                    ' Monatlich wiederkehrend (an gewissem Wochentag)
                Case wfEnumRecurrence.wfRecursMonthNth

                    ' Monat
                    lTaskCycle = dorrador.FrontendSystem.Calendar.ToolFunctions.wfEnumCalendarItemTypes.wfApp_Month

                    lSeriesMonthCount = lInterval
                    ' Instance chooses which occurrence within the month is used. The single-bit
                    ' mask maps to 1 to 7, with Monday as 1 and Sunday as 7, although Sunday is
                    ' the lowest bit in the mask. For example, mask 8 gives 3. A mask with several
                    ' bits set matches no case and keeps the default of 1.
                    lSeriesMonthWeekID = lInstance

                    Select Case lDayOfWeekMask
                        Case wfDayOfWeekMask.wfMonday
                            lSeriesMonthDayID = 1
                        Case wfDayOfWeekMask.wfTuesday
                            lSeriesMonthDayID = 2
                        Case wfDayOfWeekMask.wfWednesday
                            lSeriesMonthDayID = 3
                        Case wfDayOfWeekMask.wfThursday
                            lSeriesMonthDayID = 4
                        Case wfDayOfWeekMask.wfFriday
                            lSeriesMonthDayID = 5
                        Case wfDayOfWeekMask.wfSaturday
                            lSeriesMonthDayID = 6
                        Case wfDayOfWeekMask.wfSunday
                            lSeriesMonthDayID = 7
                    End Select

                    lSeriesMonthMode = 2

                    ' Wöchentlich wiederkehrend
                Case wfEnumRecurrence.wfRecursWeekly

                    ' Woche
                    lTaskCycle = dorrador.FrontendSystem.Calendar.ToolFunctions.wfEnumCalendarItemTypes.wfapp_Week

                    ' Weekly: SeriesWeekCount is the interval in weeks. The weekday flags come
                    ' from the mask.
                    lSeriesWeekCount = lInterval
                    bSetWeekDays = True

                    ' Jährlich wiederkehrend
                Case wfEnumRecurrence.wfRecursYearly

                    lTaskCycle = dorrador.FrontendSystem.Calendar.ToolFunctions.wfEnumCalendarItemTypes.wfApp_Year

                    ' Yearly: DayOfMonth and MonthOfYear give a fixed date each year, for example
                    ' 15 and 3 for 15 March.
                    lSeriesYearDayCount = lDayOfMonth
                    lSeriesYearMonthID = lMonthOfYear
                    lSeriesYearMode = 1


                    ' Jährlich wiederkehrend (an bestimmtem Wochentag)
                Case wfEnumRecurrence.wfRecursYearNth

                    lTaskCycle = dorrador.FrontendSystem.Calendar.ToolFunctions.wfEnumCalendarItemTypes.wfApp_Year

                    ' Same weekday mapping as the MonthNth case: Monday is 1 and Sunday is 7. A
                    ' mask with several bits keeps the default of 1.
                    Select Case lDayOfWeekMask
                        ' Montag
                        Case wfDayOfWeekMask.wfMonday
                            lSeriesYearDayID = 1
                            ' Dienstag
                        Case wfDayOfWeekMask.wfTuesday
                            lSeriesYearDayID = 2
                            ' Mittwoch
                        Case wfDayOfWeekMask.wfWednesday
                            lSeriesYearDayID = 3
                            ' Donnerstag
                        Case wfDayOfWeekMask.wfThursday
                            lSeriesYearDayID = 4
                            ' Freitag
                        Case wfDayOfWeekMask.wfFriday
                            lSeriesYearDayID = 5
                            ' Samstag
                        Case wfDayOfWeekMask.wfSaturday
                            lSeriesYearDayID = 6
                            ' Sonntag
                        Case wfDayOfWeekMask.wfSunday
                            lSeriesYearDayID = 7
                    End Select

                    lSeriesYearMonthID = lMonthOfYear
                    lSeriesYearMode = 2
                    ' Instance gives which occurrence of that weekday in the month is used.
                    lSeriesYearWeekID = lInstance

            End Select

            ' Only the daily and weekly patterns set bSetWeekDays. Each set bit turns its day flag
            ' to -1, which is VB's True, and raises lWeekDayCount. Example: mask 42 = 2+8+32 sets
            ' Monday, Wednesday and Friday, so lWeekDayCount is 3.
            If bSetWeekDays Then
                If (lDayOfWeekMask And wfDayOfWeekMask.wfMonday) = wfDayOfWeekMask.wfMonday Then
                    lMonday = -1
                    lWeekDayCount = lWeekDayCount + 1
                End If
                If (lDayOfWeekMask And wfDayOfWeekMask.wfTuesday) = wfDayOfWeekMask.wfTuesday Then
                    lTuesday = -1
                    lWeekDayCount = lWeekDayCount + 1

                End If
                If (lDayOfWeekMask And wfDayOfWeekMask.wfWednesday) = wfDayOfWeekMask.wfWednesday Then
                    lWednesday = -1
                    lWeekDayCount = lWeekDayCount + 1

                End If
                If (lDayOfWeekMask And wfDayOfWeekMask.wfThursday) = wfDayOfWeekMask.wfThursday Then
                    lThursday = -1
                    lWeekDayCount = lWeekDayCount + 1

                End If
                If (lDayOfWeekMask And wfDayOfWeekMask.wfFriday) = wfDayOfWeekMask.wfFriday Then
                    lFriday = -1
                    lWeekDayCount = lWeekDayCount + 1

                End If
                If (lDayOfWeekMask And wfDayOfWeekMask.wfSaturday) = wfDayOfWeekMask.wfSaturday Then
                    lSaturday = -1
                    lWeekDayCount = lWeekDayCount + 1

                End If
                If (lDayOfWeekMask And wfDayOfWeekMask.wfSunday) = wfDayOfWeekMask.wfSunday Then
                    lSunday = -1
                    lWeekDayCount = lWeekDayCount + 1

                End If
            End If

            ' Kein Enddatum?
            If bNoEndDate Then
            Else
                ' SeriesEndDate is PatternEndDate plus the hour, minute and second of EndTime. For
                ' example, the 30th at 00:00 with an EndTime of 17:45:00 gives the 30th at
                ' 17:45:00. With NoEndDate set, the field keeps the default Date value.
                dtSeriesEndDate = dtPatternEndDate.AddHours(dtEndTime.Hour)
                dtSeriesEndDate = dtSeriesEndDate.AddMinutes(dtEndTime.Minute)
                dtSeriesEndDate = dtSeriesEndDate.AddSeconds(dtEndTime.Second)

            End If

            ' dtAppDate only drives the counting loop. The stored series fields come from the
            ' values set above.
            dtAppDate = dtPatternStartDate

            ' Am Anfang der Serie
            Do While dtAppDate <= dtPatternEndDate

                ' Counts occurrences by stepping from PatternStartDate while the date is on or
                ' before PatternEndDate. Each daily, monthly or yearly step adds 1, and each
                ' weekly step adds lWeekDayCount. Example: weekly, interval 2, Monday and
                ' Thursday, from the 1st to the 29th. The steps at the 1st, 15th and 29th each add
                ' 2, so the count is 6. The total is then capped at 30000.
                Select Case lTaskCycle
                    Case dorrador.FrontendSystem.Calendar.ToolFunctions.wfEnumCalendarItemTypes.wfApp_Day
                        dtAppDate = dtAppDate.AddDays(lInterval)
                        lTaskCycleCount = lTaskCycleCount + 1

                    Case dorrador.FrontendSystem.Calendar.ToolFunctions.wfEnumCalendarItemTypes.wfapp_Week
                        dtAppDate = dtAppDate.AddDays(7 * lInterval)
                        lTaskCycleCount = lTaskCycleCount + lWeekDayCount

                    Case dorrador.FrontendSystem.Calendar.ToolFunctions.wfEnumCalendarItemTypes.wfApp_Month
                        dtAppDate = dtAppDate.AddMonths(lInterval)
                        lTaskCycleCount = lTaskCycleCount + 1

                    Case dorrador.FrontendSystem.Calendar.ToolFunctions.wfEnumCalendarItemTypes.wfApp_Year
                        dtAppDate = dtAppDate.AddYears(lInterval)
                        lTaskCycleCount = lTaskCycleCount + 1

                End Select

            Loop

            ' max-serie erstellen

            If lTaskCycleCount > 30000 Then lTaskCycleCount = 30000

            ' Elemente erzeugen
            oTaskSeries = New dorrador.BusinessTasks.Base.General.Appointment

            ' Ermittlete Eigenschaften setzen
            oTaskSeries.gbLoad(oClientInfo, lAppointmentID)

            ' The appointment has already been loaded, so only these fields change. TaskSeriesID
            ' is cleared here and gets a new ID further down.
            oTaskSeries.oMember.Prop("TaskTimeFrom") = dtStartTime
            oTaskSeries.oMember.Prop("TaskTimeTo") = dtEndTime
            oTaskSeries.oMember.Prop("TaskSeriesID") = 0
            oTaskSeries.oMember.Prop("TaskCycle") = lTaskCycle
            oTaskSeries.oMember.Prop("TaskCycleCount") = lTaskCycleCount

            ' Serieneinstellungen
            oTaskSeries.oMember.Prop("SeriesEndDate") = dtSeriesEndDate
            oTaskSeries.oMember.Prop("SeriesDayMode") = lSeriesDayMode
            oTaskSeries.oMember.Prop("SeriesDayCount") = lSeriesDayCount
            oTaskSeries.oMember.Prop("SeriesWeekMode") = lSeriesWeekMode
            oTaskSeries.oMember.Prop("SeriesWeekCount") = lSeriesWeekCount
            oTaskSeries.oMember.Prop("Monday") = lMonday
            oTaskSeries.oMember.Prop("Tuesday") = lTuesday
            oTaskSeries.oMember.Prop("WednesDay") = lWednesday
            oTaskSeries.oMember.Prop("Thursday") = lThursday
            oTaskSeries.oMember.Prop("Friday") = lFriday
            oTaskSeries.oMember.Prop("Saturday") = lSaturday
            oTaskSeries.oMember.Prop("Sunday") = lSunday

            oTaskSeries.oMember.Prop("SeriesMonthMode") = lSeriesMonthMode
            oTaskSeries.oMember.Prop("SeriesMonthDayCount") = lSeriesMonthDayCount
            oTaskSeries.oMember.Prop("SeriesMonthWeekID") = lSeriesMonthWeekID
            oTaskSeries.oMember.Prop("SeriesMonthDayID") = lSeriesMonthDayID
            oTaskSeries.oMember.Prop("SeriesMonthCount") = lSeriesMonthCount

            oTaskSeries.oMember.Prop("SeriesYearMode") = lSeriesYearMode
            oTaskSeries.oMember.Prop("SeriesYearDayCount") = lSeriesYearDayCount
            oTaskSeries.oMember.Prop("SeriesYearWeekID") = lSeriesYearWeekID
            oTaskSeries.oMember.Prop("SeriesYearDayID") = lSeriesYearDayID
            oTaskSeries.oMember.Prop("SeriesYearMonthID") = lSeriesYearMonthID

            ' A new tsTaskSeries ID is set on oMember before the insert expression is built. The
            ' inserted row and the later save use the same member object.
            oTaskSeries.oMember.Prop("TaskSeriesID") = glGetNextRecordID(oClientInfo, "tsTaskSeries")

            ' The condition '1=2' returns no rows, so rs carries the table's structure but no
            ' data. gbBuildInsertExpression uses it to fill sSQLFields and sSQLWhere, which become
            ' the column list and the VALUES list below.
            rs = grsGetDBRecordset(oClientInfo, "*", "tsTaskSeries", "1=2", "", "", wfEnumDataSources.wfDataSourceData)

            sSQLFields = ""
            sSQLWhere = ""

            ' Struktur in Tabelle übertragen
            Call DynamicObjectTools.gbBuildInsertExpression(oClientInfo, oTaskSeries.oMember, rs, "", sSQLFields, sSQLWhere)
            rs.Close()

            ' Löschen nur zur sicherheit
            Call glDBDelete(oClientInfo, "tsTaskSeries", "TaskID=" & oTaskSeries.oMember.lProp("TaskID"))

            ' Any earlier series row with this TaskID was deleted just before, so calling this
            ' again for the same task still leaves one row.
            sSQL = "INSERT INTO tsTaskSeries(" & sSQLFields & ") VALUES(" & sSQLWhere & ")"

            ' Daten speichern-
            Call glDBExecute(oClientInfo, sSQL)

            ' The appointment, with its new series fields, is saved only after the tsTaskSeries
            ' row has been inserted.
            oTaskSeries.glSave(oClientInfo, True, False)

        End If

    End Function

    ''' <summary>
    ''' Looks up the TaskSeriesID of lTaskID and returns every TaskID in tsTasks that has that
    ''' series. Each ID is preceded by a comma, for example ',12,13,14', and no rows give an empty
    ''' string.
    ''' </summary>
    Private Shared Function sGetTaskSeriesTasks(ByVal oClientInfo As ClientInfo, ByVal lTaskID As Integer) As String

        Dim lTaskSeriesID As Integer
        Dim rsTasks As Recordset
        Dim sTaskIDList As String

        sTaskIDList = ""

        lTaskSeriesID = glGetDBValue(oClientInfo, "TaskSeriesID", "tsTasks", "TaskID=" & lTaskID)

        rsTasks = grsGetDBRecordset(oClientInfo, "TaskID", "tsTasks", "TaskSeriesID=" & lTaskSeriesID)

        Do While Not rsTasks.EOF
            sTaskIDList = sTaskIDList & "," & rsTasks("TaskID").sValue
            rsTasks.MoveNext()
        Loop

        rsTasks.Close()

        Return sTaskIDList

    End Function

    ''' <summary>
    ''' Bit values of the DayOfWeekMask field, starting with Sunday as 1. Days combine by addition,
    ''' for example 2+32 for Monday and Friday.
    ''' </summary>
    Private Enum wfDayOfWeekMask As Integer
        wfSunday = 1
        wfMonday = 2
        wfTuesday = 4
        wfWednesday = 8
        wfThursday = 16
        wfFriday = 32
        wfSaturday = 64
    End Enum

    ''' <summary>
    ''' Allocation priority levels: a higher number means a higher priority, from Low at 0 to High
    ''' at 2.
    ''' </summary>
    Public Enum wfEnumAllocationPriority As Integer
        High = 2
        Middle = 1
        Low = 0
    End Enum

    ''' <summary>
    ''' Codes read from the RecurrenceType node. The values run from 0 to 6, and 4 has no member
    ''' here.
    ''' </summary>
    Private Enum wfEnumRecurrence As Integer
        wfRecursDaily = 0
        wfRecursMonthly = 2
        wfRecursMonthNth = 3
        wfRecursWeekly = 1
        wfRecursYearly = 5
        wfRecursYearNth = 6
    End Enum

End Class
