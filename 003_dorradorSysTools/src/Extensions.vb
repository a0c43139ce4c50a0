''' <summary>
''' Provides gsFormatNumber overloads for strings, decimals and integers, each delegating to
''' DataTypeFunctions.gsFormatNumber. Integers are first converted to Decimal through gcCCur, so
''' they share the decimal formatting path.
''' </summary>
Public Module Extensions

  Public Function gsFormatNumber(sNumber As String, Optional ByVal lDecimals As Integer = 0) As String
    Return DataTypeFunctions.gsFormatNumber(sNumber, lDecimals)
  End Function

  Public Function gsFormatNumber(cNumber As Decimal, Optional ByVal lDecimals As Integer = 0) As String
    Return DataTypeFunctions.gsFormatNumber(cNumber, lDecimals)
  End Function

  Public Function gsFormatNumber(lNumber As Integer, Optional ByVal lDecimals As Integer = 0) As String
    Dim cNumber As Decimal

    cNumber = DataTypeFunctions.gcCCur(lNumber)
    Return DataTypeFunctions.gsFormatNumber(cNumber, lDecimals)
  End Function

End Module
