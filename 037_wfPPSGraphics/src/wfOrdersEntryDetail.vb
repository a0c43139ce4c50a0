''' <summary>
''' Carries one order entry's dates and texts and derives its duration from dtEnd minus dtStart.
''' </summary>
Public Class wfOrdersEntryDetail

    Public lEntryID As Integer
    Public dtStart As Date
    Public dtEnd As Date
    Public sPPSOrderNumber As String
    Public sDescriptionText As String
    Public lPPSOrderID As Integer

    ''' <summary>
    ''' Formats the span between the two dates rather than a stored seconds text; whole days are
    ''' dropped, so a span of 26 hours shows 02:00:00.
    ''' </summary>
    Public ReadOnly Property sDurationTime() As String
        Get
            Dim dtDuration As TimeSpan = New TimeSpan()
            dtDuration = Me.dtEnd - Me.dtStart
            Return Right("0" & dtDuration.Hours, 2) & ":" & Right("0" & dtDuration.Minutes, 2) & ":" & Right("0" & dtDuration.Seconds, 2)
        End Get
    End Property
    ''' <summary>
    ''' Fractional minutes; 30 seconds gives 0.5.
    ''' </summary>
    Public ReadOnly Property lDurationMinutes() As Double
        Get
            Dim dtduration As TimeSpan = New TimeSpan()
            dtduration = Me.dtEnd - Me.dtStart
            Return dtduration.TotalMinutes
        End Get
    End Property
End Class
