Imports System.Globalization
Imports dorrador.Sys.Data

' The calendar helpers of dorrador.FrontendSystem.Calendar that the resource views call
' (day and month objects, month and day captions, special days); no part of the repository
' declares them.
Namespace Global.dorrador.FrontendSystem.Calendar

    Public Class ToolFunctions

        ' TaskCycle codes: 1 daily, 2 weekly, 4 monthly, 6 yearly.
        Public Enum wfEnumCalendarItemTypes As Integer
            wfApp_Day = 1
            wfapp_Week = 2
            wfApp_Month = 4
            wfApp_Year = 6
        End Enum

        Public Shared Function gdtStartOfMonth(ByVal dtDate As Date) As Date
            Return New Date(dtDate.Year, dtDate.Month, 1)
        End Function

        Public Shared Function gdtEndOfMonth(ByVal dtDate As Date) As Date
            Return New Date(dtDate.Year, dtDate.Month, Date.DaysInMonth(dtDate.Year, dtDate.Month))
        End Function

        ' Calendar weeks (Monday first) that the month touches.
        Public Shared Function glGetWeeksOfMonth(ByVal lMonth As Integer, ByVal lYear As Integer) As Integer
            Dim dtFirst As New Date(lYear, lMonth, 1)
            Dim lOffset As Integer = (CInt(dtFirst.DayOfWeek) + 6) Mod 7
            Return CInt(Math.Ceiling((lOffset + Date.DaysInMonth(lYear, lMonth)) / 7.0))
        End Function

        ' Weekday number, Monday 1 to Sunday 7 (the week reports count from it).
        Public Shared Function glGetWeekDay(ByVal dtDate As Date) As Integer
            Return (CInt(dtDate.DayOfWeek) + 6) Mod 7 + 1
        End Function

        ' The site-wide special day on that day and month (any year), else "".
        Public Shared Function gsGetHighDay(ByVal oClientInfo As ClientInfo, ByVal dtDate As Date) As String
            Dim oParams As New QueryParams()
            oParams.AddParamInt("Day", dtDate.Day)
            oParams.AddParamInt("Month", dtDate.Month)
            Dim sWhere As String = "DATEPART(day,SpecialDay)=@Day AND DATEPART(month,SpecialDay)=@Month"
            If Not DataMethods.gbDBExistsPQ(oClientInfo, "1", "tdAbsenteeismSpecialDays", sWhere, oParams, PublicEnums.wfEnumDataSources.wfDataSourceData) Then Return ""
            Dim sDesc As String = DataMethods.gsGetDBValuePQ(oClientInfo, "Description", "tdAbsenteeismSpecialDays", sWhere, oParams, "", PublicEnums.wfEnumDataSources.wfDataSourceData)
            If sDesc = "" Then sDesc = "Sondertag"
            Return sDesc
        End Function

    End Class

    Public Class DataFunctions

        ' Month caption of dtDate (lMonth > 0 picks another month of that year).
        Public Shared Function gsGetMonthDesc(ByVal oClientInfo As ClientInfo, ByVal lMonth As Integer, ByVal bShort As Boolean, ByVal dtDate As Date) As String
            If lMonth > 0 Then dtDate = New Date(dtDate.Year, lMonth, 1)
            Return dtDate.ToString(If(bShort, "MMM yy", "MMMM yyyy"), CultureInfo.CurrentCulture)
        End Function

        ' Day caption of dtDate (lDay > 0 picks another day of that month).
        Public Shared Function gsGetDayDesc(ByVal oClientInfo As ClientInfo, ByVal lDay As Integer, ByVal bShort As Boolean, ByVal dtDate As Date) As String
            If lDay > 0 Then dtDate = New Date(dtDate.Year, dtDate.Month, lDay)
            Return dtDate.ToString(If(bShort, "ddd dd", "dddd, dd. MMMM yyyy"), CultureInfo.CurrentCulture)
        End Function

    End Class

    Public Class Day
        Public moDate As Date
        Public DisplayMode As String = ""

        Public Function bInit(ByVal oClientInfo As ClientInfo, ByVal dtDate As Date, Optional ByVal sMode As String = "") As Boolean
            moDate = dtDate.Date
            If sMode <> "" Then DisplayMode = sMode
            Return True
        End Function

        Public Function sHighDay(ByVal oClientInfo As ClientInfo) As String
            Return ToolFunctions.gsGetHighDay(oClientInfo, moDate)
        End Function

        Public Function bIsHighDay(ByVal oClientInfo As ClientInfo) As Boolean
            Return sHighDay(oClientInfo) <> ""
        End Function

        ' Short day caption (weekday and day) as the report columns show it.
        Public ReadOnly Property sDayDesc(ByVal oClientInfo As ClientInfo) As String
            Get
                Return DataFunctions.gsGetDayDesc(oClientInfo, 0, True, moDate)
            End Get
        End Property

        ' Background colour of the day cell: special days and (in mode "Weekend") weekends stand out.
        Public Function sDayColor(ByVal oClientInfo As ClientInfo, Optional ByVal bSelected As Boolean = False, Optional ByVal lTimeModelID As Integer = -1) As String
            If bSelected Then Return "#FFFFC0"
            If bIsHighDay(oClientInfo) Then Return "#FFD0D0"
            If DisplayMode = "Weekend" AndAlso (moDate.DayOfWeek = DayOfWeek.Saturday OrElse moDate.DayOfWeek = DayOfWeek.Sunday) Then Return "#E0E0E0"
            Return "#FFFFFF"
        End Function
    End Class

    Public Class Month
        Private mlMonth As Integer = 1
        Private mlYear As Integer = 1

        Public Function bInit(ByVal oClientInfo As ClientInfo, ByVal lMonth As Integer, ByVal lYear As Integer) As Boolean
            mlMonth = lMonth
            mlYear = lYear
            Return True
        End Function

        Public Function glDaysInMonth() As Integer
            Return Date.DaysInMonth(mlYear, mlMonth)
        End Function

        ' What the month shows ("plannings;" or "tasks;"), set by the CMS calendar (030).
        Public DisplayMode As String = ""

        ' The month as an HTML table, weeks as rows from Monday (with the week number first when
        ' bWithWeeks). Each day cell holds the day number between $DayDescStart$ and $DayDescEnd$
        ' (bDayMarks); the table, week and day cells carry the marks $MonthTableStyle$,
        ' $TDCalendarWeekStyle$, width=$sFieldWidth$ height=$sFieldHeight$ that the caller replaces.
        Public Function sHTML(ByVal oClientInfo As ClientInfo, ByVal lMonth As Integer, ByVal lYear As Integer, ByVal dtSelected As Object, ByVal bWithWeeks As Boolean, ByVal sReserved As String, ByVal sResourceID As String, ByVal bDayMarks As Boolean) As String
            Dim o As New dorrador.Sys.Tools.FastString
            Dim dtDay As New Date(lYear, lMonth, 1)
            o.bAppend("<TABLE $MonthTableStyle$><TR>")
            If bWithWeeks Then o.bAppend("<TD $TDCalendarWeekStyle$>" & mlWeek(dtDay) & "</TD>")
            For i As Integer = 1 To (CInt(dtDay.DayOfWeek) + 6) Mod 7
                o.bAppend("<TD width=$sFieldWidth$ height=$sFieldHeight$></TD>")
            Next
            Do While dtDay.Month = lMonth
                If dtDay.DayOfWeek = DayOfWeek.Monday AndAlso dtDay.Day > 1 Then
                    o.bAppend("</TR><TR>")
                    If bWithWeeks Then o.bAppend("<TD $TDCalendarWeekStyle$>" & mlWeek(dtDay) & "</TD>")
                End If
                o.bAppend("<TD width=$sFieldWidth$ height=$sFieldHeight$>" & If(bDayMarks, "$DayDescStart$" & dtDay.Day & "$DayDescEnd$", CStr(dtDay.Day)) & "</TD>")
                dtDay = dtDay.AddDays(1)
            Loop
            o.bAppend("</TR></TABLE>")
            Return o.sString
        End Function

        Private Shared Function mlWeek(ByVal dtDay As Date) As Integer
            Return CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(dtDay, CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday)
        End Function
    End Class

End Namespace
