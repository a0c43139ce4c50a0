' Wraps a StringBuilder for building text piece by piece. The builder is created on the first
' append, so sString returns an empty string until something is added, and bClear always starts a
' fresh buffer.
Imports System.Text

Public Class FastString
  Private moSB As StringBuilder

  '20.12.2017
  Public Function bAppend(lVal As Integer) As Boolean
    Return bAppend(CStr(lVal))
  End Function

  Public Function bAppend(chVal As Char) As Boolean
    Return bAppend(CStr(chVal))
  End Function

  Public Function bAppend(sString As String) As Boolean
    If moSB Is Nothing = True Then moSB = New StringBuilder()
    moSB.Append(sString)

    Return True
  End Function

  Public ReadOnly Property sString As String
    Get
      If moSB Is Nothing = True Then Return ""

      Return moSB.ToString()
    End Get
  End Property

  Public Function bClear() As Boolean
    moSB = New StringBuilder()

    Return True
  End Function

  Public Function bReplace(sOld As String, sNew As String) As Boolean
    ' Returns False and changes nothing when no buffer exists yet.
    If moSB Is Nothing = True Then Return False

    moSB.Replace(sOld, sNew)

    Return True
  End Function


End Class
