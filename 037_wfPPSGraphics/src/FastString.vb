' Accumulates text in a StringBuilder created on first append, so an unused instance reads back as
' an empty string. bClear starts a fresh buffer. bReplace returns False and does nothing when
' nothing has been appended yet. The Integer overload of bAppend appends the number's CStr text.
Option Strict Off
Option Explicit On


Public Class FastString
    Private moSB As System.Text.StringBuilder

    Public Function bAppend(ByVal lVal As Integer) As Boolean
        Return bAppend(CStr(lVal))
    End Function

    Public Function bAppend(ByVal sString As String) As Boolean
        If moSB Is Nothing Then
            moSB = New System.Text.StringBuilder()
        End If
        moSB.Append(sString)
        Return True
    End Function

    Public ReadOnly Property sString() As String
        Get
            If moSB Is Nothing Then
                Return ""
            Else
                Return moSB.ToString()
            End If
        End Get
    End Property

    Public Function bClear() As Boolean
        moSB = New System.Text.StringBuilder()
        Return True
    End Function

    Public Function bReplace(ByVal sOld As String, ByVal sNew As String) As Boolean
        If moSB Is Nothing Then
            Return False
        Else
            moSB.Replace(sOld, sNew)
            Return True
        End If
    End Function
End Class
