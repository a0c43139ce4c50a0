' Case conversion that returns "" for Nothing instead of throwing, otherwise the current-culture
' ToUpper or ToLower result.
Imports System.Windows
Imports System.Windows.Controls

Public Class StringFunctions

    Public Shared Function UCase(ByVal sVal As String) As String
        If sVal Is Nothing Then
            Return ""
        Else
            Return sVal.ToUpper
        End If
    End Function

    Public Shared Function LCase(ByVal sVal As String) As String
        If sVal Is Nothing Then
            Return ""
        Else
            Return sVal.ToLower
        End If
    End Function

End Class
