Namespace Global.dorrador.FrontendSystem.Calendar

    ''' <summary>
    ''' A month as an HTML table, weeks as rows from Monday. Each day cell holds the day number
    ''' between $DayDescStart$ and $DayDescEnd$; the table, week and day cells carry the marks
    ''' $MonthTableStyle$, $TDCalendarWeekStyle$, width=$sFieldWidth$ height=$sFieldHeight$
    ''' that the caller replaces.
    ''' </summary>
    Public Class Month
        Public DisplayMode As String = ""
        Private mdtFirst As Date

        Public Function bInit(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal lMonth As Integer, ByVal lYear As Integer) As Boolean
            mdtFirst = New Date(lYear, lMonth, 1)
            Return True
        End Function

        Public Function sHTML(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal lMonth As Integer, ByVal lYear As Integer, ByVal dtSelected As Object, ByVal bWithWeeks As Boolean, ByVal sReserved As String, ByVal sResourceID As String, ByVal bDayMarks As Boolean) As String
            Dim o As New dorrador.Sys.Tools.FastString
            Dim dtDay As New Date(lYear, lMonth, 1)
            Dim lLead As Integer = (CInt(dtDay.DayOfWeek) + 6) Mod 7

            o.bAppend("<TABLE $MonthTableStyle$><TR>")
            If bWithWeeks Then o.bAppend("<TD $TDCalendarWeekStyle$>" & mlWeek(dtDay) & "</TD>")
            For i As Integer = 1 To lLead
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

        Private Function mlWeek(ByVal dtDay As Date) As Integer
            Return System.Globalization.CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(dtDay, System.Globalization.CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday)
        End Function
    End Class

End Namespace
