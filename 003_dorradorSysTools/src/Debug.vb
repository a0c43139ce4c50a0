''' <summary>
''' Forwards a string to System.Diagnostics.Debug.WriteLine, which writes only in builds defining
''' DEBUG.
''' </summary>
Public Class Debug

  Public Shared Sub Print(sString As String)
    System.Diagnostics.Debug.WriteLine(sString)
  End Sub
End Class
