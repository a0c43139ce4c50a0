' Shared helpers that test and convert loosely typed values, treating Nothing, DBNull and an empty
' object whose type is named Field as null. The Object overloads of IsNumeric and gbDate screen
' out nulls first and then pass the CStr text to the String overloads. gdtCDate, glCInt and gsCStr
' build on those checks, so null or unconvertible input gives the default date, zero or an empty
' string. Parsing follows the current culture.
Option Strict Off
Option Explicit On

Public Class DatatypeFunctions
    ''' <summary>
    ''' A time-only literal falls on the first day of year 1, so this equals the Date that Nothing
    ''' produces, which is what gdtCDate returns on null or non-date input.
    ''' </summary>
    Public Const dtNull As Date = #12:00:00 AM#  '//10.08.2006

    Public Shared Function IsNull(ByVal vntValue As Object) As Boolean
        '//objectFeature- generic - independent of data type

        If vntValue Is Nothing Then
            Return True
        ElseIf TypeOf vntValue Is System.DBNull Then
            Return True
        Else
            ' A Field counts as null only when its text is empty; any other non-null value is not
            ' null here.
            If (vntValue.GetType.Name = "Field") Then
                Return (vntValue.ToString = "")
            Else
                Return False
            End If
        End If

    End Function

    Public Shared Function IsNumeric(ByVal sValue As String) As Boolean
        Dim x As Double
        Dim NumStyles As Globalization.NumberStyles
        Try
            'Any currency types should result in failure.
            NumStyles = Globalization.NumberStyles.Number
            Return Double.TryParse(sValue, NumStyles, System.Globalization.NumberFormatInfo.CurrentInfo, x)
        Catch
            Return False
        End Try
    End Function

    Public Shared Function IsNumeric(ByVal vntValue As Object) As Boolean
        If vntValue Is Nothing Then
            Return False
        ElseIf DatatypeFunctions.IsNull(vntValue) Then
            Return False
        Else
            Return DatatypeFunctions.IsNumeric(CStr(vntValue))
        End If
    End Function

    Public Shared Function gbDate(ByVal sValue As String) As Boolean
        Dim d As Date
        Try
            ' NoCurrentDateDefault puts a time-only string such as "14:30" in year 1, so the year
            ' test rejects it along with any date before 1900; unparseable text throws and gives
            ' False.
            d = Date.Parse(sValue, Globalization.DateTimeFormatInfo.CurrentInfo, Globalization.DateTimeStyles.NoCurrentDateDefault)
            Return (d.Year > 1899)
        Catch
            Return False
        End Try
    End Function

    Public Shared Function gbDate(ByVal vntValue As Object) As Boolean
        If vntValue Is Nothing Then
            Return False
        ElseIf DatatypeFunctions.IsNull(vntValue) Then
            Return False
        Else
            Return DatatypeFunctions.gbDate(CStr(vntValue))
        End If
    End Function

    Public Shared Function gbCBool(ByVal vntValue As Object) As Boolean
        '//since CBool doesn't find some special formats
        Dim s As String
        Try
            s = vntValue.ToString
            s = s.ToLower
            If s = "on" Then
                Return True
            End If

        Catch ex As Exception
        End Try

        ' A null value throws on ToString above and that error is ignored; if CBool also throws,
        ' e.g. for "yes", no Return runs and the Boolean default False comes back.
        Try
            Return CBool(vntValue)
        Catch ex As Exception
        End Try
    End Function

    Public Shared Function gsCStr(ByVal vntValue As Object) As String
        If vntValue Is Nothing Then
            Return ""
        ElseIf DatatypeFunctions.IsNull(vntValue) Then
            Return ""
        Else
            If vntValue.GetType.Name = "Field" Then
                Return vntValue.ToString
            ElseIf vntValue.GetType.FullName = "System.Decimal" Then
                ' The Decimal goes through Double before becoming text, so 1.50D comes back as
                ' "1.5".
                Return CDbl(vntValue)
            ElseIf vntValue.GetType.FullName = "System.Guid" Then
                Return vntValue.ToString
            Else
                Return CStr(vntValue)
            End If
        End If
    End Function


    Public Shared Function glGetDataType(ByVal vntValue As Object) As wfEnumDataTypes
        'Covers CDate, CInt, CDbl, CStr, CBool easy check
        Dim t As Type
        t = vntValue.GetType
        ' Matches the runtime type's short name, so Int16 and Int32 count as integer, Decimal and
        ' Double as number, DateTime as date, and other types fall to string; a null argument
        ' throws on GetType.
        Select Case t.Name
            Case "Integer", "Short", "Long", "Int16", "Int32"
                Return wfEnumDataTypes.wfDataTypeInt
            Case "Decimal", "Double"
                Return wfEnumDataTypes.wfDataTypeNumber
            Case "Date", "DateTime"
                Return wfEnumDataTypes.wfDataTypeDate
            Case Else
                Return wfEnumDataTypes.wfDataTypeString
        End Select
    End Function

    Public Shared Function gdtCDate(ByVal vntValue As Object) As Date
        If vntValue Is Nothing Then
            Return Nothing
        ElseIf DatatypeFunctions.IsNull(vntValue) Then
            Return Nothing
        Else
            If DatatypeFunctions.gbDate(vntValue) Then
                Return CDate(vntValue)
            Else
                Return Nothing
            End If
        End If
    End Function

    Public Shared Function gcRound(ByVal cValue As Decimal, ByVal nDecimals As Short, ByVal nRoundMode As wfEnumRoundMode) As Decimal

        '//added nRoundMode as Enumeration instead of boolean for future extensions
        '// DECIMAL
        '//
        '//Up = Always round up
        '//Down = Always round down
        '//Truncate = Just truncate
        '//Business = Ensures that -> 0.5 unit always rounds away from zero (0 -> 1)
        '          20.0449999 => 20.04
        '          20.045000 => 20.05
        '          20.0450001 => 20.05
        Dim cFactor As Decimal
        Dim dValue As Decimal
        Dim dLastDigit As Decimal

        If nRoundMode = wfEnumRoundMode.wfRoundModeNormal Then
            nRoundMode = wfEnumRoundMode.wfRoundModeBusiness
        End If

        cFactor = CDec(Math.Pow(10, nDecimals))
        dValue = Decimal.Truncate(cValue * cFactor)

        ' Business example with 2 decimals: for 20.045, cValue*1000 truncates to 20045, ending in
        ' 5, so it is rounded up below to 20.05; for 20.0449999 it truncates to 20044 and
        ' Math.Round gives 20.04. For -20.045 the text ends in 5 too, giving -20.05.
        If nRoundMode = wfEnumRoundMode.wfRoundModeBusiness Then
            dLastDigit = Decimal.Truncate(cValue * cFactor * 10)

            If Right(CStr(dLastDigit), 1) = "5" Then
                '//Applies to extrem special case 
                'Perform Round UP
                nRoundMode = wfEnumRoundMode.wfRoundModeUp
            Else
                '// Everything is fine
                Return Math.Round(cValue, nDecimals)
            End If
        End If

        If nRoundMode = wfEnumRoundMode.wfRoundModeUp Then
            ' Up moves away from zero whenever a fraction was cut: 20.041 at 2 decimals gives 2004
            ' against 2004.1, so 2005 and 20.05.
            If dValue <> cValue * cFactor Then
                If cValue < 0 Then
                    dValue -= 1
                Else
                    dValue += 1
                End If
            End If
        End If

        ' Any mode other than Business or Up arrives here truncated toward zero.
        Return dValue / cFactor

    End Function

    Public Shared Function glCInt(ByVal vntValue As Object) As Integer
        '//amended to avoid overflow error

        '//this may cause rounding
        If (vntValue Is Nothing) Then
            Return 0
        ElseIf DatatypeFunctions.IsNull(vntValue) Then
            Return 0
        ElseIf gsCStr(vntValue) = "" Then
            Return 0
        Else
            ' A boxed Integer is returned unchanged; numeric text goes through CInt, which still
            ' overflows for values outside the Integer range.
            If Type.GetTypeCode(vntValue.GetType) = TypeCode.Int32 Then
                Return vntValue
            ElseIf DatatypeFunctions.IsNumeric(vntValue) Then
                Return CInt(vntValue)
            Else
                '//changed 6.2.08 due to a conversion overflow caused by negative x 
                Dim sValue As String = CStr(vntValue)
                ' Non-numeric text is cut from the right until a numeric prefix remains: "12abc"
                ' gives 12, and "abc" shrinks to empty and gives 0.
                Do
                    If sValue.Length < 1 Then
                        Return 0
                    End If
                    If DatatypeFunctions.IsNumeric(sValue) Then
                        Return CInt(sValue)
                    End If
                    sValue = sValue.Substring(0, sValue.Length - 1)
                Loop
            End If
        End If

    End Function

End Class
