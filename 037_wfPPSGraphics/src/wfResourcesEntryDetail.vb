''' <summary>
''' Carries one resource entry plus a group ID as public fields and derives a clock text from the
''' stored seconds and a minute count from the dates.
''' </summary>
Public Class wfResourcesEntryDetail
    Public lEntryID As Integer
    Public lEntryGroupID As Integer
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

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Turns seconds text into hh:mm:ss; 4000 gives 01:06:40, since 3600 is one hour and the
    ''' remaining 400 are 6 minutes 40 seconds.
    ''' </summary>
    Public ReadOnly Property sDurationTime() As String
        Get
            Dim dtduration As TimeSpan = New TimeSpan()
            dtduration = TimeSpan.FromSeconds(DatatypeFunctions.glCInt(Me.sDuration))
            Return Right("0" & dtduration.Hours, 2) & ":" & Right("0" & dtduration.Minutes, 2) & ":" & Right("0" & dtduration.Seconds, 2)
        End Get
    End Property

    ''' <summary>
    ''' Computed from dtStart and dtEnd, so it can differ from sDuration when those two disagree.
    ''' </summary>
    Public ReadOnly Property lDurationMinutes() As Double
        Get
            Dim dtduration As TimeSpan = New TimeSpan()
            dtduration = Me.dtEnd - Me.dtStart
            Return dtduration.TotalMinutes
        End Get
    End Property

End Class
