''' <summary>
''' Carries one order time entry as public fields and derives from them a clock text from the stored
''' seconds and a minute count from the dates.
''' </summary>
Public Class wfOrderEntryDetail
    Public lEntryID As Integer
    Public sDuration As String
    Public dtStart As Date
    Public dtEnd As Date
    Public lWorkprocessid As Integer
    Public lTimeTypeID As Integer
    Public sTimeDesc As String
    Public sName1 As String
    Public sPPSOrderNumber As String
    Public sDescriptionText As String
    Public lResourceID As Integer
    Public sResourceDesc As String
    Public lCountCollations As Integer
    Public lPlanningID As Integer
    Public lShowID As Integer

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Reads sDuration as seconds and shows hours, minutes and seconds as two digits each; 3725
    ''' gives 01:02:05, and whole days are dropped, so 90000 gives 01:00:00.
    ''' </summary>
    Public ReadOnly Property sDurationTime() As String
        Get
            Dim dtduration As TimeSpan = New TimeSpan()
            dtduration = TimeSpan.FromSeconds(DatatypeFunctions.glCInt(Me.sDuration))
            Return Right("0" & dtduration.Hours, 2) & ":" & Right("0" & dtduration.Minutes, 2) & ":" & Right("0" & dtduration.Seconds, 2)
        End Get
    End Property

    ''' <summary>
    ''' Fractional minutes from dtStart to dtEnd; 90 seconds apart gives 1.5.
    ''' </summary>
    Public ReadOnly Property lDurationMinutes() As Double
        Get
            Dim dtduration As TimeSpan = New TimeSpan()
            dtduration = Me.dtEnd - Me.dtStart
            Return dtduration.TotalMinutes
        End Get
    End Property

End Class
