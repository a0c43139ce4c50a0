' Builds the regex once in the constructor and reports whether the pattern matches anywhere in a
' given string.
Imports System.Text.RegularExpressions

Public Class RegEx
  Private moRe As System.Text.RegularExpressions.Regex

  Public Sub New(sRegEx As String)
    moRe = New System.Text.RegularExpressions.Regex(sRegEx)
  End Sub

  Public Function bMatches(sString As String) As Boolean
    If moRe Is Nothing Then Return False

    Return moRe.IsMatch(sString)
  End Function
End Class
