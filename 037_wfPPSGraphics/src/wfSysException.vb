''' <summary>
''' Exception that Collection throws for missing items and duplicate keys; it carries only a message
''' text.
''' </summary>
Public Class wfSysException
    Inherits SystemException

    Public Sub New(ByVal sErrorMessage As String)
        MyBase.New(sErrorMessage)

    End Sub
End Class
