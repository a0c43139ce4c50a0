''' <summary>
''' An error of the program's own rules, whose message is meant for the user.
''' </summary>
Public Class wfAppException
    Inherits ApplicationException

    Public Sub New(ByVal sMessage As String)
        MyBase.New(sMessage)
    End Sub

End Class
