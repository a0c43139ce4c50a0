' Converts loosely typed values (boxed numbers, text, DBNull or objects of a type named Field)
' into Integer, Long, Double, Decimal, Boolean, String and Date. It also formats, parses and
' compares dates and numbers under the current culture, and supplies VB-style DateAdd, DateDiff,
' DatePart, calendar week and rounding helpers plus thin JSON wrappers. Every method is Shared and
' no field holds state, so calls can be made in any order. Most converters follow one pattern:
' Nothing and IsNull give a neutral value (0, "", False or dtNull, which is DateTime.MinValue),
' and conversion failures are caught instead of thrown. Date validity runs through gbDate
' (current-culture parse, year after 1899) and numeric validity through the class's own IsNumeric,
' so the thread culture changes what many methods accept.
Option Explicit On 
Imports Newtonsoft.Json

''' <summary>
''' Konvertierungsfunktionen von einem DataType zu einem anderen (Text -> Date)
''' </summary>
Public Class DataTypeFunctions
    ''' <summary>
    ''' Several names share one underlying value, so an alias compares equal to its base and a
    ''' Select Case cannot tell them apart. For example, DT_LONG and wfLongInteger both equal
    ''' wfDataTypeInt (1) rather than wfDataTypeLong (6), and DT_TIME equals wfDataTypeDate (3).
    ''' glGetDataType only ever returns wfDataTypeInt, wfDataTypeLong, wfDataTypeNumber,
    ''' wfDataTypeDate or wfDataTypeString.
    ''' </summary>
    Public Enum wfEnumDataTypes
        wfDataTypeString = 0
        wfDataTypeInt = 1
        wfDataTypeNumber = 2
        wfDataTypeDate = 3
        wfDataTypeDateTime = 4
        wfDataTypeTime = 5
        wfDataTypeLong = 6
        wfDataTypeSQLByteArray = 101
        wfTypeString = wfDataTypeString
        wfText = wfDataTypeString
        wfTypeInteger = wfDataTypeInt
        wfInteger = wfDataTypeInt
        wfTypeDouble = wfDataTypeNumber
        wfTypeDate = wfDataTypeDate
        wfTypeDateTime = wfDataTypeDateTime
        wfString = wfDataTypeString
        wfDate = wfDataTypeDate
        wfDateTime = wfDataTypeDateTime
        wfTime = wfDataTypeTime
        wfCurrency = wfDataTypeNumber
        wfLongInteger = wfDataTypeInt
        DT_STRING = wfDataTypeString
        DT_TIME = wfDataTypeDate
        DT_TIMESTAMP = wfDataTypeDateTime
        DT_TIMEONLY = wfDataTypeTime
        DT_CURRENCY = wfDataTypeNumber
        DT_LONG = wfDataTypeInt
        wfSTR = wfDataTypeString
        wfCUR = wfDataTypeNumber
        wfINT = wfDataTypeInt
        wfNumeric = wfDataTypeNumber
        wfCStr = wfDataTypeString
        prDataText = wfDataTypeString
        prDataInt = wfDataTypeInt
        wfCInt = wfDataTypeInt
        wfCDate = wfDataTypeDateTime
        wfCCur = wfDataTypeNumber
        wfEString = wfDataTypeString
        wfENumber = wfDataTypeInt
        wfECurrency = wfDataTypeNumber
    End Enum

    ''' <summary>
    ''' Selects the branch in gsFormatDate(Date, wfEnumDateFormats); a value outside 1 to 8 matches
    ''' no branch there and yields an empty string.
    ''' </summary>
    Public Enum wfEnumDateFormats
        ''' <summary>Entspricht : 1.1.2005</summary>
        wfDateFormatShortDate = 1
        ''' <summary>Entspricht : 11:13</summary>
        wfDateFormatShortTime = 2
        ''' <summary>Entspricht : 11:13:23</summary>
        wfDateFormatLongTime = 3
        ''' <summary>Entspricht : 1.1.2005 11:33:10</summary>
        wfDateFormatDateTime = 4
        ''' <summary>Uhrzeit entfällt wenn gleich 00:00 !</summary>
        wfDateFormatDateTimeOptional = 5
        ''' <summary>Ausgabe 6.1. oder in englischer Format 1/6</summary>
        wfDateFormatDateDayMonth = 6
        ''' <summary>Uhrzeit entfällt wenn gleich 00:00 !</summary>
        wfDateFormatDateTimeShortOptional = 7
        ''' <summary>Ausgabe 01.02.15 oder in englischem Format : 02/01/15, 31-08-99</summary>
        wfDateFormatDateDayMonthShortYear = 8
    End Enum

    ''' <summary>
    ''' gcRound handles wfRoundModeNormal exactly like wfRoundModeBusiness, so these two base values
    ''' give the same result there.
    ''' </summary>
    Public Enum wfEnumRoundMode
        ''' <summary>Math.Round verwenden</summary>
        wfRoundModeNormal = 0
        ''' <summary>abrunden</summary>
        wfRoundModeDown = 1
        ''' <summary>aufrunden</summary>
        wfRoundModeUp = 2
        ''' <summary>Normale Rundung (>=5) !!!</summary>
        wfRoundModeBusiness = 3
        ''' <summary>
        ''' These aliases carry the values of the four base modes, so wfRoundNearest,
        ''' wfRoundStandard and the other "normal" names also get business rounding in gcRound.
        ''' </summary>
        wfRoundUp = wfRoundModeUp
        wfRoundAlwaysUp = wfRoundModeUp
        wfRoundDown = wfRoundModeDown
        wfRoundNearest = wfRoundModeNormal
        wfRoundMathematic = wfRoundModeNormal
        wfRoundMathematical = wfRoundModeNormal
        wfRoundStandard = wfRoundModeNormal
        wfRoundDoubles = wfRoundModeNormal
        wfRoundQuantity = wfRoundModeNormal
        wfRoundCommercial = wfRoundModeBusiness
    End Enum
    ''' <summary>Nullwert-Konstante für einen Date-Wert</summary>
    Public Const dtNull As Date = Nothing
    ''' <summary>The value the database stores for a true flag (smallint -1).</summary>
    Public Const glTrueStateDB As Integer = -1

    ''' <summary>Geändert am 20.05.2015 : Exponent-Schreibweise (1E-06) !</summary>
    Public Overloads Shared Function Str(ByVal cValue As Decimal) As String
        ' The general "g" format with the invariant culture always writes "." as the decimal
        ' separator, whatever the user's locale; for a Decimal without a precision specifier it
        ' stays in fixed-point notation.
        Return cValue.ToString("g", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' For Double the general format switches to exponent notation for very small or very large
    ''' magnitudes, so 0.000001 gives "1e-06".
    ''' </summary>
    Public Overloads Shared Function Str(ByVal dValue As Double) As String
        Return dValue.ToString("g", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Numerischen Wert holen, auch im Falle, daß dieser als Text in einer variablen steckt.</summary>
    Public Shared Function Val(ByVal vntValue As Object) As Double
        ' Collects a number from free text by scanning it from the right. ",", "." and "'" all
        ' become the culture's currency decimal separator, and only the rightmost one is kept.
        ' Spaces and "+" are skipped and any other non-digit discards what was collected so far.
        ' Under a culture whose separator is ",", "1.234,56" first becomes "1,234,56" and then
        ' "1234,56", i.e. 1234.56. Non-string values go straight to gdCDbl.
        Dim sDecimalSeparator As String = Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator
        Dim sNew As String, i As Integer, bHasDecimalSeparator As Boolean
        Dim acV() As Char

        ' The argument must not be Nothing, because GetType is called on it before any null check.
        If Type.GetTypeCode(vntValue.GetType) = TypeCode.String Then
            sNew = CStr(vntValue)
            ' CChar takes only the first character of the separator string; after these
            ' replacements grouping and decimal marks can no longer be told apart, which is why
            ' the loop below keeps just one of them.
            sNew = sNew.Replace(","c, CChar(sDecimalSeparator))
            sNew = sNew.Replace("."c, CChar(sDecimalSeparator))
            sNew = sNew.Replace("'"c, CChar(sDecimalSeparator))
            acV = sNew.ToCharArray
            sNew = ""

            For i = acV.Length - 1 To 0 Step -1
                If acV(i) = CChar(sDecimalSeparator) Then
                    ' Because the scan runs backwards, the first separator met is the rightmost
                    ' one; every further separator to its left is dropped, so it acts as a group
                    ' separator.
                    If bHasDecimalSeparator = False Then sNew = CStr(acV(i)) & sNew
                    bHasDecimalSeparator = True

                    Continue For
                ElseIf acV(i) = " "c Then
                    Continue For
                ElseIf acV(i) = "+"c Then
                    Continue For
                ElseIf acV(i) = "-"c Then
                    ' A minus sign is kept wherever it appears; if it ends up inside the digits,
                    ' the text fails gdCDbl's IsNumeric check and the result is 0, e.g. "5-3"
                    ' gives 0.
                    sNew = CStr(acV(i)) & sNew

                    Continue For
                End If

                ' Any other non-digit clears everything collected so far, which is everything to
                ' its right, so only the run before the leftmost such character survives: "12 EUR"
                ' gives 12 while "EUR 12" gives 0.
                If IsNumeric(CStr(acV(i))) = False Then
                    sNew = ""
                    bHasDecimalSeparator = False
                Else
                    sNew = CStr(acV(i)) & sNew
                End If
            Next

            ' The assembled text goes through gdCDbl, so an empty or unparsable result becomes 0
            ' instead of throwing.
            Return DataTypeFunctions.gdCDbl(sNew)
        Else
            Return DataTypeFunctions.gdCDbl(vntValue)
        End If

    End Function
    ''' <summary>
    ''' Truncates toward zero, as Math.Truncate does: 2.7 gives 2 and -2.7 gives -2, whereas
    ''' Math.Floor(-2.7) would be -3. The Decimal overload below follows the same rule.
    ''' </summary>
    Public Shared Function Fix(ByVal dValue As Double) As Double
        If dValue < 0 Then
            Fix = Math.Ceiling(dValue)
        Else
            Fix = Math.Floor(dValue)
        End If
    End Function

    Public Shared Function Fix(ByVal cValue As Decimal) As Decimal
        If cValue < 0 Then
            Fix = Math.Ceiling(cValue)
        Else
            Fix = Math.Floor(cValue)
        End If
    End Function

    ''' <summary>
    ''' Gives 0 for Nothing, DBNull, an empty Field or empty text. Numeric text is converted with
    ''' CInt. Any other text is shortened from the right until what remains is numeric, so "12abc"
    ''' gives 12 and "abc" gives 0.
    ''' </summary>
    Public Shared Function glCInt(ByVal vntValue As Object) As Integer
        Dim lRet As Integer

        If vntValue Is Nothing Then
            Return 0
        ElseIf DataTypeFunctions.IsNull(vntValue) Then
            Return 0
        ElseIf gsCStr(vntValue) = "" Then
            Return 0
        ElseIf Type.GetTypeCode(vntValue.GetType) = TypeCode.Boolean Then
            ' CInt(True) is -1 in VB, the same value as glTrueStateDB; False gives 0.
            Return CInt(vntValue)
        ElseIf Type.GetTypeCode(vntValue.GetType) = TypeCode.Char Then
            ' A Char is turned into a String so that the numeric test and the trimming loop below
            ' work on text.
            vntValue = vntValue.ToString
        End If

        Dim sString As String

        ' IsNumeric here is this class's overload (current culture, NumberStyles.Number), so group
        ' separators pass but exponent notation does not. CInt rounds halves to even, so "2.5"
        ' gives 2 and "3.5" gives 4.
        If IsNumeric(vntValue) Then
            lRet = 0
            Try
                ' An overflow such as "3000000000" is swallowed and leaves lRet at 0.
                lRet = CInt(vntValue)
            Catch ex As Exception

            End Try
            Return lRet
        Else
            sString = CStr(vntValue)

            ' Each pass either returns or removes one character, and an empty string returns 0, so
            ' the loop always ends.
            While True
                If sString.Length < 1 Then Return 0
                If IsNumeric(sString) Then
                    lRet = 0

                    Try
                        lRet = CInt(sString)
                    Catch ex As Exception

                    End Try

                    Return lRet
                Else
                    sString = sString.Substring(0, sString.Length - 1)
                End If
            End While
        End If
    End Function

    ''' <summary>
    ''' Same right-trimming rule as glCInt, but for Long and string input only: "123kg" is cut to
    ''' "123" and gives 123. Nothing or whitespace-only text gives 0, and a number beyond the Long
    ''' range gives 0 through the swallowed exception.
    ''' </summary>
    Public Shared Function glCLong(ByVal sValue As String) As Long
        If String.IsNullOrWhiteSpace(sValue) Then Return 0

        While True
            If sValue.Length < 1 Then Return 0L
            If IsNumeric(sValue) Then
                Dim lRet As Long = 0L
                Try
                    lRet = CLng(sValue)
                Catch ex As Exception

                End Try
                Return lRet
            Else
                sValue = sValue.Substring(0, sValue.Length - 1)
            End If
        End While
    End Function

    Public Shared Function gqCLong(ByVal sValue As String) As Long
        Return glCLong(sValue)
    End Function


    ''' <summary>
    ''' Object counterpart of glCInt for Long: True becomes -1, null-like or empty input gives 0,
    ''' and non-numeric text is trimmed from the right until it is numeric. A Char needs no branch
    ''' of its own because IsNumeric and CStr already turn it into text.
    ''' </summary>
    Public Shared Function gqCLong(ByVal vntValue As Object) As Long
        Dim sString As String
        If vntValue Is Nothing Then
            Return 0L
        ElseIf DataTypeFunctions.IsNull(vntValue) Then
            Return 0L
        ElseIf gsCStr(vntValue) = "" Then
            Return 0L
        ElseIf Type.GetTypeCode(vntValue.GetType) = TypeCode.Boolean Then
            Return CLng(vntValue)
        End If

        If IsNumeric(vntValue) Then
            Dim l As Long = 0L
            Try
                l = CLng(vntValue)
            Catch ex As Exception

            End Try
            Return l
        Else
            sString = CStr(vntValue)

            While True
                If sString.Length < 1 Then Return 0L
                If IsNumeric(sString) Then
                    Dim l As Long = 0L

                    Try
                        l = CLng(sString)
                    Catch ex As Exception

                    End Try

                    Return l
                Else
                    sString = sString.Substring(0, sString.Length - 1)
                End If
            End While
        End If
    End Function

    ''' <summary>
    ''' Rebuilds a number in the current culture's notation by reading from the right. Digits are
    ''' kept, the rightmost "." or "," becomes the culture's currency decimal separator, and other
    ''' characters are ignored; a "-" is copied and ends the scan, a "+" just ends it. Under en-US
    ''' "abc-1,5" gives "-1.5". Unlike Val, letters do not reset the result, so "EUR 12" gives "12".
    ''' </summary>
    Public Shared Function gsGetLocalNumberString(ByVal sValue As String) As String
        Dim i As Integer, acN() As Char, sRet As String = "", bComma As Boolean

        acN = sValue.ToCharArray
        For i = acN.Length - 1 To 0 Step -1
            If acN(i) >= "0"c And acN(i) <= "9"c Then
                sRet = CStr(acN(i)) & sRet
            ElseIf CStr(acN(i)) = "-" Then
                sRet = CStr(acN(i)) & sRet

                Exit For
            ElseIf CStr(acN(i)) = "+" Then
                Exit For
            Else
                ' Only the first separator met, i.e. the rightmost, becomes the decimal mark;
                ' separators further left are treated as grouping and dropped.
                If bComma = False Then
                    If CStr(acN(i)) = "." Or CStr(acN(i)) = "," Then
                        sRet = Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator & sRet
                        bComma = True
                    End If

                End If
            End If

        Next
        Return sRet
    End Function

    ''' <summary>
    ''' Returns 0 for Nothing, DBNull, an empty Field and anything that fails the class's IsNumeric.
    ''' Text in exponent form such as "1E-06", or text with a currency symbol, therefore gives 0
    ''' instead of its value.
    ''' </summary>
    Public Shared Function gdCDbl(ByVal vntValue As Object) As Double
        If vntValue Is Nothing Then
            Return 0
        ElseIf DataTypeFunctions.IsNull(vntValue) Then
            Return 0
        ElseIf IsNumeric(vntValue) = False Then
            Return 0
        End If

        Return CDbl(vntValue)
    End Function

    ''' <summary>
    ''' Returns True for the text "on" in any letter case. Nothing, DBNull, an empty Field and empty
    ''' text give False. Anything else is left to CBool, which accepts "True"/"False" text and
    ''' numbers, where any nonzero value is True.
    ''' </summary>
    Public Shared Function gbCBool(ByVal vntValue As Object) As Boolean
        If vntValue Is Nothing Then
            Return False
        ElseIf DataTypeFunctions.IsNull(vntValue) Then
            Return False
        Else
            Try
                Dim s As String = vntValue.ToString

                If s = "" Then
                    Return False
                Else
                    s = s.ToLower

                    If s = "on" Then Return True
                End If
            Catch ex As Exception

            End Try

            Try
                ' When CBool throws, for example on "off" or "yes", the function ends without a
                ' Return and therefore yields the default False.
                Return CBool(vntValue)
            Catch ex As Exception

            End Try
        End If
    End Function

    ''' <summary>
    ''' Konvertierung zu einem String
    ''' </summary>
    ''' <remarks>Achtung : Funktion kann auch im OleDB.Fields auf Datentyp "Field" verwendet werden !
    ''' Geändert am 27.09.2006 : Zahlwerte in Exponential-Schreibweise erkennen !</remarks>
    Public Shared Function gsCStr(ByVal vntValue As Object) As String
        ' Nothing, DBNull and an empty Field give "". Decimals are shortened, Guids and Fields use
        ' ToString, and everything else goes through CStr with the current culture.
        If vntValue Is Nothing Then
            Return ""
        ElseIf DataTypeFunctions.IsNull(vntValue) Then
            Return ""
        ElseIf vntValue.GetType.Name = "Field" Then
            Return vntValue.ToString

            'geändert am 27.06.2006 : nur bei Decimal Datentypen 
        ElseIf vntValue.GetType.FullName = "System.Decimal" Then
            Dim sValue As String

            ' Passing through Double drops the trailing zeros a Decimal keeps in its scale, so
            ' 1.50 gives "1.5".
            sValue = CStr(CDbl(vntValue))
            ' When the Double text uses exponent notation, e.g. "1E-07" for 0.0000001, the
            ' Decimal's own fixed-point text is used instead.
            If StringFunctions.InStr(-1, sValue, "E", False) > 0 Then sValue = CStr(CDec(vntValue))

            Return sValue
        ElseIf vntValue.GetType.FullName = "System.Guid" Then
            Return vntValue.ToString
        Else
            Return CStr(vntValue)
        End If
    End Function
    ''' <summary>
    ''' Returns dtNull instead of throwing. Validity is decided by gbDate, which re-parses the CStr
    ''' text with the current culture and requires a year after 1899, so a Date before 1900 or
    ''' time-only text such as "11:13" also yields dtNull.
    ''' </summary>
    Public Shared Function gdtCDate(ByVal vntValue As Object) As DateTime
        If vntValue Is Nothing Then
            Return dtNull
        ElseIf DataTypeFunctions.IsNull(vntValue) Then
            Return dtNull
        ElseIf gbDate(vntValue) Then
            Return CDate(vntValue)
        Else
            Return dtNull
        End If
    End Function

    Public Shared Function gdtCDate(ByVal vntValue As Object, ByVal bAllowTimeValuesWithoutDate As Boolean) As DateTime
        If vntValue Is Nothing Then
            Return dtNull
        ElseIf DataTypeFunctions.IsNull(vntValue) Then
            Return dtNull
        ElseIf gbDate(vntValue) Then
            Return CDate(vntValue)
        ElseIf bAllowTimeValuesWithoutDate AndAlso gbTime(vntValue) Then
            Return CDate(vntValue)
        Else
            Return dtNull
        End If
    End Function


    ''' <summary>
    ''' Same checks as gdtCDate, but every rejected value falls back to today's date at midnight
    ''' instead of dtNull.
    ''' </summary>
    Public Shared Function gdtCDateToday(ByVal vntValue As Object) As DateTime
        If vntValue Is Nothing Then
            Return Date.Today
        ElseIf DataTypeFunctions.IsNull(vntValue) Then
            Return Date.Today
        ElseIf gbDate(vntValue) Then
            Return CDate(vntValue)
        Else
            Return Date.Today
        End If
    End Function

    ''' <summary>
    ''' Keeps only the time of day, placed on the date part of DateTime.MinValue, so values from
    ''' different days compare by time alone; a time of exactly midnight equals dtNull.
    ''' </summary>
    Public Shared Function gdtTime(ByVal dtValue As Date) As DateTime
        Dim dtBasis As New DateTime

        Return dtBasis.Add(dtValue.TimeOfDay)
    End Function

    Public Shared Function gdtTime(ByVal sValue As String) As DateTime
        Dim dtRet As DateTime
        Dim dtBasis As DateTime, lH As Integer, lMS As Integer

        ' gbTime accepts any text that parses to something other than DateTime.MinValue, so full
        ' date-time text also takes this path and only its time of day is kept.
        If gbTime(sValue) Then
            dtRet = DateTime.Parse(sValue, Globalization.DateTimeFormatInfo.CurrentInfo, Globalization.DateTimeStyles.NoCurrentDateDefault)
            dtBasis = New DateTime

            Return dtBasis.Add(dtRet.TimeOfDay)
        Else
            ' Numeric text without separators is read as a bare hour (1 to 23) or as HHMM (100 to
            ' 2399). "1130" splits into lH 11 and lMS 30, i.e. 11:30. "1175", "0" and values 24 to
            ' 99 fall through to dtNull.
            If IsNumeric(sValue) Then
                lH = glCInt(sValue)

                If lH > 0 And lH < 24 Then
                    dtBasis = New DateTime

                    Return dtBasis.AddHours(lH)
                ElseIf lH > 99 And lH < 2400 Then
                    lMS = lH Mod 100
                    lH = lH \ 100

                    If lMS >= 0 And lMS <= 59 Then
                        dtBasis = New DateTime
                        dtBasis = dtBasis.AddHours(lH)

                        Return dtBasis.AddMinutes(lMS)
                    End If
                End If
            End If
        End If

        Return dtNull
    End Function

    ''' <summary>
    ''' Cuts off the time of day; a date that gbDate rejects (dtNull or a year before 1900) returns
    ''' dtNull.
    ''' </summary>
    Public Shared Function gdtDate(ByVal dtValue As Date) As DateTime
        If gbDate(dtValue) = False Then Return dtNull

        Return dtValue.Subtract(dtValue.TimeOfDay)
    End Function

    ''' <summary>
    ''' Decimal counterpart of gdCDbl with the same null and IsNumeric rules; CDec then reads text
    ''' with the current culture.
    ''' </summary>
    Public Shared Function gcCCur(ByVal vntValue As Object) As Decimal
        If vntValue Is Nothing Then
            Return 0@
        ElseIf DataTypeFunctions.IsNull(vntValue) Then
            Return 0@
        ElseIf IsNumeric(vntValue) = False Then
            Return 0@
        Else
            Return CDec(vntValue)
        End If
    End Function

    ''' <summary>
    ''' NumberStyles.Number accepts surrounding white space, a leading or trailing sign, a decimal
    ''' point and the current culture's group separators. It rejects exponents, currency symbols and
    ''' parentheses, so under de-DE "1.234,5" is numeric and "1e3" is not. Because this class
    ''' declares its own IsNumeric, IsDate, DateSerial and DateAdd, unqualified calls inside it
    ''' resolve here rather than to the Visual Basic runtime functions.
    ''' </summary>
    Public Overloads Shared Function IsNumeric(ByVal sValue As String) As Boolean
        Try : Return Double.TryParse(sValue, Globalization.NumberStyles.Number, Globalization.NumberFormatInfo.CurrentInfo, Nothing) : Catch : Return False : End Try
    End Function

    ''' <summary>
    ''' Non-string values are tested through their CStr text, so True ("True") and Date values are
    ''' not numeric.
    ''' </summary>
    Public Overloads Shared Function IsNumeric(ByVal vntValue As Object) As Boolean
        If vntValue Is Nothing Then
            Return False
        ElseIf DataTypeFunctions.IsNull(vntValue) Then
            Return False
        Else
            Return DataTypeFunctions.IsNumeric(CStr(vntValue))
        End If
    End Function

    Public Shared Function IsDate(ByVal sValue As String) As Boolean
        Return DataTypeFunctions.gbDate(sValue)
    End Function

    ''' <summary>
    ''' An empty string is not null here; only Nothing, DBNull and an object of a type named Field
    ''' whose ToString text is empty count as null.
    ''' </summary>
    Public Shared Function IsNull(ByVal vntValue As Object) As Boolean
        If vntValue Is Nothing Then
            Return True
        ElseIf TypeOf vntValue Is DBNull Then
            Return True
        ElseIf vntValue.GetType.Name = "Field" Then
            Return vntValue.ToString = ""
        Else
            Return False
        End If
    End Function

    Public Shared Function IsDBNull(ByVal vntValue As Object) As Boolean
        Return DataTypeFunctions.IsNull(vntValue)
    End Function

    ''' <summary>
    ''' Builds a date that tolerates out-of-range parts and two-digit years; years above 5000 give
    ''' dtNull.
    ''' </summary>
    Public Shared Function DateSerial(ByVal lYear As Integer, ByVal lMonth As Integer, ByVal lDay As Integer) As Date
        Dim dtNew As Date

        ' Two-digit years are windowed: 0 to 49 become 2000 to 2049, and 50 to 99 become 1950 to
        ' 1999.
        If lYear < 50 Then lYear += 2000
        If lYear < 100 Then lYear += 1900

        If lYear > 5000 Then Return dtNull

        ' Starting from 1 January, months are added first and then days, so a part out of range
        ' rolls over and the day addition never gets clipped. Month 13 becomes January of the next
        ' year and day 0 the last day of the previous month. In a common year, (y, 2, 30) is 1
        ' February plus 29 days, i.e. 2 March.
        dtNew = New Date(lYear, 1, 1)
        dtNew = DateAdd("m", lMonth - 1, dtNew)
        dtNew = DateAdd("d", lDay - 1, dtNew)

        Return dtNew
    End Function

    ''' <summary>
    ''' Text counts as a date only if DateTime.Parse succeeds with the current culture and the
    ''' resulting year is after 1899. NoCurrentDateDefault puts time-only text such as "11:13" onto
    ''' year 1, so it is rejected here and left to gbTime.
    ''' </summary>
    Public Shared Function gbDate(ByVal sValue As String) As Boolean
        Try
            If sValue Is Nothing Then
                Return False
            ElseIf IsNull(sValue) Then
                Return False
            ElseIf sValue = "" Then
                Return False
            Else
                Return DateTime.Parse(sValue, Globalization.DateTimeFormatInfo.CurrentInfo, Globalization.DateTimeStyles.NoCurrentDateDefault).Year > 1899
            End If
        Catch
            Return False
        End Try
    End Function

    Public Shared Function gbTime(ByVal sValue As String) As Boolean
        Return gbTime(sValue, False)
    End Function

    ''' <summary>
    ''' Returns True for any text that parses to a value other than DateTime.MinValue, which
    ''' includes full dates, so this tells parseable non-midnight text from the rest rather than
    ''' testing for a pure time. Text such as "00:00" parses to exactly DateTime.MinValue and is
    ''' rejected unless bAllow0000 is set.
    ''' </summary>
    Public Shared Function gbTime(ByVal sValue As String, ByVal bAllow0000 As Boolean) As Boolean
        Try
            ' Only the exact literals "00:00" and "00:00:00" take this shortcut; "0:00" still goes
            ' through parsing and is rejected as dtNull.
            If bAllow0000 AndAlso (sValue = "00:00" OrElse sValue = "00:00:00") Then Return True

            If sValue Is Nothing Then
                Return False
            ElseIf IsNull(sValue) Then
                Return False
            ElseIf sValue = "" Then
                Return False
            Else
                Dim dt As DateTime

                dt = DateTime.Parse(sValue, Globalization.DateTimeFormatInfo.CurrentInfo, Globalization.DateTimeStyles.NoCurrentDateDefault)
                If dt = dtNull Then Return False

                Return True
            End If
        Catch
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Object input is always checked without the midnight allowance.
    ''' </summary>
    Public Shared Function gbTime(ByVal vntValue As Object) As Boolean
        If vntValue Is Nothing Then
            Return False
        ElseIf DataTypeFunctions.IsNull(vntValue) Then
            Return False
        Else
            Return gbTime(CStr(vntValue))
        End If
    End Function

    Public Shared Function gbDate(ByVal vntValue As Object) As Boolean
        If vntValue Is Nothing Then
            Return False
        ElseIf DataTypeFunctions.IsNull(vntValue) Then
            Return False
        Else
            Return gbDate(CStr(vntValue))
        End If
    End Function

    ''' <summary>
    ''' Removes one trailing dot, so "6.1." becomes "6.1"; other text is returned unchanged.
    ''' </summary>
    Public Shared Function gsFormatDate(ByVal sValue As String) As String
        If StringFunctions.Right(sValue, 1) = "." Then
            Return StringFunctions.Left(sValue, StringFunctions.Len(sValue) - 1)
        Else
            Return sValue
        End If
    End Function

    Public Shared Function gsFormatDate(ByVal dtValue As Date) As String
        Return gsFormatDate(dtValue, DataTypeFunctions.wfEnumDateFormats.wfDateFormatShortDate)
    End Function

    ''' <summary>
    ''' Any date that gbDate rejects, including dtNull and years before 1900, gives an empty string.
    ''' The day-month formats are built by hand; all other formats use the current culture's
    ''' patterns.
    ''' </summary>
    Public Shared Function gsFormatDate(ByVal dtValue As Date, ByVal lType As DataTypeFunctions.wfEnumDateFormats) As String
        If DataTypeFunctions.gbDate(dtValue) = False Then Return ""

        Select Case lType
            Case DataTypeFunctions.wfEnumDateFormats.wfDateFormatDateTime
                Return dtValue.ToString
            Case DataTypeFunctions.wfEnumDateFormats.wfDateFormatDateTimeOptional
                ' Date.Today is midnight, so comparing short time strings tests whether the time
                ' shows as midnight in the culture's short pattern; seconds are ignored, so
                ' 00:00:30 still prints the date only.
                If dtValue.ToShortTimeString = Date.Today.ToShortTimeString Then
                    Return dtValue.ToShortDateString
                Else
                    Return dtValue.ToString
                End If
            Case DataTypeFunctions.wfEnumDateFormats.wfDateFormatDateTimeShortOptional
                If dtValue.ToShortTimeString = Date.Today.ToShortTimeString Then
                    Return dtValue.ToShortDateString
                Else
                    Return dtValue.ToShortDateString & " " & dtValue.ToShortTimeString
                End If
            Case DataTypeFunctions.wfEnumDateFormats.wfDateFormatLongTime
                Return dtValue.ToLongTimeString
            Case DataTypeFunctions.wfEnumDateFormats.wfDateFormatShortDate
                Return dtValue.ToShortDateString
            Case DataTypeFunctions.wfEnumDateFormats.wfDateFormatShortTime
                Return dtValue.ToShortTimeString
            Case DataTypeFunctions.wfEnumDateFormats.wfDateFormatDateDayMonth
                ' The first two letters of the thread culture name choose the layout: de and it
                ' give "6.1.", nl gives "6-1", and every other culture the month-first "1/6".
                Select Case StringFunctions.Left(System.Threading.Thread.CurrentThread.CurrentCulture.Name, 2)
                    Case "de", "it" : Return CStr(dtValue.Day) & "." & CStr(dtValue.Month) & "."
                    Case "nl" : Return CStr(dtValue.Day) & "-" & CStr(dtValue.Month)
                    Case Else 'en-us
                        Return CStr(dtValue.Month) & "/" & CStr(dtValue.Day)
                End Select
            Case DataTypeFunctions.wfEnumDateFormats.wfDateFormatDateDayMonthShortYear
                Select Case StringFunctions.Left(System.Threading.Thread.CurrentThread.CurrentCulture.Name, 2)
                    ' Day and month are padded to two digits and only the last two digits of the
                    ' year are kept, so day 1, month 2 of 2015 gives "01.02.15" under de.
                    Case "de", "it" : Return dtValue.Day.ToString("00") & "." & dtValue.Month.ToString("00") & "." & StringFunctions.Right(dtValue.Year.ToString, 2)
                    Case "nl" : Return dtValue.Day.ToString("00") & "-" & dtValue.Month.ToString("00") & "-" & StringFunctions.Right(dtValue.Year.ToString, 2)
                    Case Else 'en-us
                        Return dtValue.Month.ToString("00") & "/" & dtValue.Day.ToString("00") & "/" & StringFunctions.Right(dtValue.Year.ToString, 2)
                End Select

        End Select

        Return ""
    End Function

    ''' <summary>
    ''' Expands short user input into a short-format date string relative to today. "." is today,
    ''' "+n" and "-n" are day offsets, and "kwNN" is the Monday of week NN of the current year.
    ''' Otherwise day, month and year are read from the text, with a missing month or year taken
    ''' from today. Any exception or impossible part gives "".
    ''' </summary>
    Public Shared Function gsCalcDate(ByVal sValue As String) As String
        Dim dtNow As Date = Date.Today
        Dim dtNew As Date, lAdd As Integer, asDate() As String
        Dim sDateFormat As String
        Dim lDay As Integer, lMonth As Integer, lYear As Integer

        Try
            If StringFunctions.Trim(sValue) = "" Then Return ""

            If sValue = "." Then Return dtNow.ToShortDateString

            'geändert am 09.02.2010 : "Kalenderwoche" im Format "KWnn"
            If StringFunctions.LCase(StringFunctions.Left(sValue, 2)) = "kw" Then
                Dim nWeek As Integer = glCInt(StringFunctions.Mid(sValue, 3))
                Dim nWeekDayOfFirstDay As Integer = CInt(DateSerial(dtNow.Year, 1, 1).DayOfWeek)

                ' nWeekDayOfFirstDay is the DayOfWeek of 1 January (Sunday 0 to Saturday 6).
                ' Friday and Saturday become -2 and -1, because then 1 January still belongs to
                ' the last week of the previous year.
                If nWeekDayOfFirstDay > 4 Then nWeekDayOfFirstDay -= 7

                ' Day 7*NN - 5 - w is the Monday of week NN. If 1 January is a Thursday (4), week
                ' 1 gives day -2, which DateSerial rolls back to 29 December, the Monday of that
                ' week. If it is a Friday (-2), week 1 gives day 4.
                dtNew = DateSerial(dtNow.Year, 1, (nWeek * 7) - 5 - nWeekDayOfFirstDay)

                Return dtNew.ToShortDateString
            ElseIf StringFunctions.Left(sValue, 1) = "+" Then
                ' glCInt reads only the leading numeric part, so "+3d" adds three days and "+"
                ' alone adds none.
                lAdd = glCInt(StringFunctions.Mid(sValue, 2))

                Return dtNow.AddDays(lAdd).ToShortDateString
            ElseIf StringFunctions.Left(sValue, 1) = "-" Then
                lAdd = 0 - glCInt(StringFunctions.Mid(sValue, 2))

                Return dtNow.AddDays(lAdd).ToShortDateString
            End If

            ' A leading "-" has already been taken as an offset above, so from here on "-" is only
            ' a separator, like ",", "/" and "'".
            sValue = StringFunctions.Replace(sValue, "-", ".", True)
            sValue = StringFunctions.Replace(sValue, ",", ".", True)
            sValue = StringFunctions.Replace(sValue, "/", ".", True)
            sValue = StringFunctions.Replace(sValue, "'", ".", True)

            ' Separator-free input is split into pairs: "0601" becomes "06.01", "060115" becomes
            ' "06.01.15" and "06012015" becomes "06.01.2015". Other lengths stay one part, so "6"
            ' is read as a day.
            If StringFunctions.InStr(-1, sValue, ".", True) = 0 Then
                If StringFunctions.Len(sValue) = 4 Then
                    sValue = StringFunctions.Mid(sValue, 1, 2) & "." & StringFunctions.Mid(sValue, 3)
                ElseIf StringFunctions.Len(sValue) = 6 Then
                    sValue = StringFunctions.Mid(sValue, 1, 2) & "." & StringFunctions.Mid(sValue, 3, 2) & "." & StringFunctions.Mid(sValue, 5)
                ElseIf StringFunctions.Len(sValue) = 8 Then
                    sValue = StringFunctions.Mid(sValue, 1, 2) & "." & StringFunctions.Mid(sValue, 3, 2) & "." & StringFunctions.Mid(sValue, 5)
                End If
            End If

            ' Appending ".0.0" guarantees at least three parts after the split; a missing month or
            ' year then reads as 0 and is replaced from today below.
            sValue = sValue & ".0.0"

            asDate = StringFunctions.Split(sValue, ".")

            ' A short date pattern starting with M is read month first; every other pattern,
            ' including year-first ones, is read day first.
            sDateFormat = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern

            If StringFunctions.Left(sDateFormat, 1) = "M" Then
                lMonth = glCInt(asDate(0))
                lDay = glCInt(asDate(1))
                lYear = glCInt(asDate(2))
            Else
                lDay = glCInt(asDate(0))
                lMonth = glCInt(asDate(1))
                lYear = glCInt(asDate(2))
            End If

            ' "15" therefore means the 15th of this month. A day over 31 is refused, but 31 in a
            ' 30-day month rolls into the next month through DateSerial.
            If lYear = 0 Then lYear = dtNow.Year
            If lMonth = 0 Then lMonth = dtNow.Month
            If lDay = 0 Or lMonth > 12 Or lDay > 31 Then Return ""

            ' DateSerial applies its two-digit year window; gbDate then rejects years before 1900
            ' and the dtNull returned for years above 5000.
            dtNew = DateSerial(lYear, lMonth, lDay)
            If DataTypeFunctions.gbDate(dtNew) = False Then Return ""
            Return dtNew.ToShortDateString
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the date as yyyyMMdd text, so year 2015, month 1, day 6 gives "20150106". Text that
    ''' gbDate rejects gives ""; the second parse is a plain DateTime.Parse under the current
    ''' culture.
    ''' </summary>
    Public Shared Function gsDate2Str(ByVal sDate As String) As String
        If gbDate(sDate) = False Then Return ""

        Dim dtDate As DateTime = DateTime.Parse(sDate)

        Return dtDate.Year.ToString("0000") & dtDate.Month.ToString("00") & dtDate.Day.ToString("00")
    End Function

    ''' <summary>
    ''' Same yyyyMMdd output for a Date value; dates that gbDate rejects give "".
    ''' </summary>
    Public Shared Function gsDate2Str(ByVal dtDate As Date) As String
        If gbDate(dtDate) = False Then Return ""

        Return dtDate.Year.ToString("0000") & dtDate.Month.ToString("00") & dtDate.Day.ToString("00")
    End Function

    ''' <summary>
    ''' Reverses gsDate2Str. Text that is not exactly eight characters long gives dtNull, while
    ''' eight characters that are not a valid yyyyMMdd make CInt or the Date constructor throw.
    ''' </summary>
    Public Shared Function gdtStr2Date(ByVal sDate As String) As Date
        If StringFunctions.Len(sDate) <> 8 Then Return dtNull

        Return New Date(CInt(StringFunctions.Mid(sDate, 1, 4)),
                        CInt(StringFunctions.Mid(sDate, 5, 2)),
                        CInt(StringFunctions.Mid(sDate, 7, 2)))
    End Function

    ''' <summary>
    ''' Builds a custom pattern such as "#,##0.00" for two decimals, so group and decimal separators
    ''' come from the current culture: 1234.5 gives "1,234.50" under en-US. Zero or negative counts
    ''' give no fractional part.
    ''' </summary>
    Public Shared Function gsFormatNumber(ByVal cValue As Decimal, ByVal nDecimals As Short) As String
        Dim sDecimals As String

        If nDecimals > 0 Then
            sDecimals = "#,##0." & New String("0"c, nDecimals)
        Else
            sDecimals = "#,##0"
        End If

        Return cValue.ToString(sDecimals)
    End Function

    ''' <summary>
    ''' Formatieren einer numerischen Zahl in einen String.
    ''' </summary>
    ''' <param name="cValue">Wert in numerischer Form (Decimal)</param>
    ''' <param name="lDecimals">Anzahl der Nachkommastellen (Zahlen größer 20 führen zu einem Überlauf)</param>
    ''' <remarks>ober 20 Nachkommastellen führen zu einem Überlauf !</remarks>
    Public Shared Function gsFormatNumber(ByVal cValue As Decimal, ByVal lDecimals As Integer) As String
        ' Same pattern building as the Short overload for an Integer count.
        Dim sDecimals As String

        If lDecimals > 0 Then
            sDecimals = "#,##0." & New String("0"c, lDecimals)
        Else
            sDecimals = "#,##0"
        End If

        Return cValue.ToString(sDecimals)
    End Function
    ''' <summary>
    ''' Text that CDec cannot read under the current culture leaves cValue at 0, so the result is
    ''' "0" or "0.00" instead of an exception.
    ''' </summary>
    Public Shared Function gsFormatNumber(ByVal sValue As String, ByVal lDecimals As Integer) As String
        Dim cValue As Decimal

        Try
            cValue = CDec(sValue)
        Catch ex As Exception

        End Try

        Return gsFormatNumber(cValue, lDecimals)
    End Function

    ''' <summary>
    ''' Double counterpart with the same pattern rules.
    ''' </summary>
    Public Shared Function gsFormatNumber(ByVal dValue As Double, ByVal lDecimals As Integer) As String
        Dim sDecimals As String

        If lDecimals > 0 Then
            sDecimals = "#,##0." & New String("0"c, lDecimals)
        Else
            sDecimals = "#,##0"
        End If

        Return dValue.ToString(sDecimals)
    End Function

    ''' <summary>
    ''' Runden eines Nummber-Types.
    ''' </summary>
    ''' <param name="cValue">Zu rundender Wert.</param>
    ''' <param name="nDecimals">Anzahl der Nachkommastellen.</param>
    ''' <param name="nRoundMode">Funktionsweise der Rundung.</param>
    ''' <remarks>Achtung : Math.Round(1.295,2),MidPoint.AwayFromZero = 1.3 , MidPoint.ToEven=92 !</remarks>
    Public Shared Function gcRound(ByVal cValue As Decimal,
                                   ByVal nDecimals As Short,
                                   Optional ByVal nRoundMode As wfEnumRoundMode = wfEnumRoundMode.wfRoundModeNormal) As Decimal
        ' Scales by 10^nDecimals, truncates, and then decides whether to step one unit away from
        ' zero. Business mode inspects the first dropped digit: a 5 switches to round-up, any
        ' other digit hands the value to Math.Round, which then cannot meet an exact midpoint.
        ' Down mode only truncates toward zero.
        Dim cX As Decimal
        Dim cTest As Decimal

        If nRoundMode = wfEnumRoundMode.wfRoundModeNormal Then nRoundMode = wfEnumRoundMode.wfRoundModeBusiness

        ' cX is 10^nDecimals, computed as a Double and converted to Decimal; cTest2 is the value
        ' cut after nDecimals digits, so 1.285 with two decimals gives 128.
        cX = 10 ^ nDecimals
        Dim cTest2 As Decimal
        cTest2 = Math.Truncate(cValue * cX)

        If nRoundMode = wfEnumRoundMode.wfRoundModeBusiness Then
            ' cTest keeps one more digit (1285 for 1.285). Its trailing 5 switches to round-up, so
            ' the result is 1.29, whereas Math.Round(1.285, 2) with its default to-even rule gives
            ' 1.28; -1.285 likewise becomes -1.29.
            cTest = Math.Truncate(cValue * cX * 10)

            'gerundete Vorstufe ermitteln und ggf. Business-Runden verwenden

            If StringFunctions.Right(CStr(cTest), 1) = "5" Then
                nRoundMode = wfEnumRoundMode.wfRoundModeUp
            Else
                Return Math.Round(cValue, nDecimals)
            End If
        End If

        ' Round-up moves away from zero whenever anything was cut off: 1.291 gives 1.30 and -1.291
        ' gives -1.30, while an exact 1.29 stays unchanged.
        If nRoundMode = wfEnumRoundMode.wfRoundModeUp Then
            If cTest2 <> (cValue * cX) Then
                If cValue < 0 Then
                    cTest2 -= 1@
                Else
                    cTest2 += 1@
                End If
            End If
        End If

        ' Dividing the adjusted integer by cX restores the requested number of decimals.
        Return cTest2 / cX
    End Function

    Public Shared Function gcRound(ByVal cValue As Decimal,
                                   ByVal lDecimals As Integer,
                                   Optional ByVal nRoundMode As wfEnumRoundMode = wfEnumRoundMode.wfRoundModeNormal) As Decimal
        ' CShort throws an OverflowException for decimal counts outside the Short range.
        Return gcRound(cValue, CShort(lDecimals), nRoundMode)
    End Function

    Public Shared Function DateAdd(ByVal sInterval As String, ByVal dNumber As Double, ByVal dtValue As Date) As Date
        ' Maps VB interval codes to DateTime methods: "n" is minutes, "m" months, "q" three
        ' months, and "w" and "ww" both whole weeks. Day and time units keep fractions of dNumber;
        ' years, months, quarters and weeks round it with CInt, halves to even. AddMonths clips to
        ' the month's end, so 31 January plus one month gives the last day of February. Unknown
        ' codes throw wfSysException.
        Select Case sInterval
            Case "d" : Return dtValue.AddDays(dNumber)
            Case "yyyy" : Return dtValue.AddYears(CInt(dNumber))
            Case "m" : Return dtValue.AddMonths(CInt(dNumber))

            Case "h" : Return dtValue.AddHours(dNumber)
            Case "n" : Return dtValue.AddMinutes(dNumber)
            Case "s" : Return dtValue.AddSeconds(dNumber)
            Case "ms" : Return dtValue.AddMilliseconds(dNumber)

            Case "q" : Return dtValue.AddMonths(CInt(dNumber) * 3)
            Case "w", "ww" : Return dtValue.AddDays(CInt(dNumber) * 7)
            Case Else
                Throw New wfSysException("DateAdd: Unknown Intervall Type")
        End Select
    End Function

    Public Shared Function DateDiff(ByVal sInterval As String, ByVal dtDate1 As Date, ByVal dtDate2 As Date) As Integer
        Dim bSign As Boolean, dtHelp As Date, dDiff As Double, tspDiff As TimeSpan

        'geändert am 23.02.2011 : richtige Ausgabe bei dtDate2 größer als dtDate1 !!!
        If dtDate2 > dtDate1 Then
            ' The dates are ordered so that the arithmetic below always sees dtDate1 as the later
            ' date. bSign records that dtDate2 was the later one, so the result is positive
            ' exactly when dtDate2 is later: "d" from the 1st to the 11th gives 10, reversed -10.
            dtHelp = dtDate2
            dtDate2 = dtDate1
            dtDate1 = dtHelp

            bSign = True
        End If

        ' The span is measured in ticks, so the time of day matters for "d", "h", "n", "s", "ms",
        ' "w" and "ww".
        tspDiff = New TimeSpan(dtDate1.Ticks - dtDate2.Ticks)

        Select Case sInterval
            Case "d" : dDiff = tspDiff.TotalDays
            Case "yyyy" : dDiff = dtDate1.Year - dtDate2.Year

            ' "m" counts calendar month boundaries and ignores the day, so the 31st to the 1st of
            ' the next month is 1. "mm" subtracts a month when the later date's day is smaller
            ' than the earlier one's, giving 0 for that pair.
            Case "m"
                dDiff = ((dtDate1.Year - dtDate2.Year) * 12)
                dDiff += dtDate1.Month - dtDate2.Month

            Case "mm"
                dDiff = ((dtDate1.Year - dtDate2.Year) * 12)
                dDiff += dtDate1.Month - dtDate2.Month
                If dtDate2.Day > dtDate1.Day Then dDiff -= 1
            Case "h" : dDiff = tspDiff.TotalHours
            Case "n" : dDiff = tspDiff.TotalMinutes
            Case "s" : dDiff = tspDiff.TotalSeconds
            Case "ms" : dDiff = tspDiff.TotalMilliseconds
            Case "q"
                ' The quarter index is (Month - 1) \ 3, so months 1 to 3 are quarter 0 and 10 to
                ' 12 quarter 3; each year between the dates adds 4.
                dDiff = (dtDate1.Year - dtDate2.Year) * 4
                dDiff += (dtDate1.Month - 1) \ 3 - (dtDate2.Month - 1) \ 3
            ' "w" counts complete 7-day spans. "ww" also adds 1 when the later date's WeekDay is
            ' smaller than the earlier one's, i.e. when a Monday falls in the remainder, so
            ' Saturday to the following Tuesday gives 0 for "w" and 1 for "ww".
            Case "w" : dDiff = Fix(tspDiff.TotalDays / 7)
            Case "ww" : dDiff = Fix(tspDiff.TotalDays / 7) : If WeekDay(dtDate1) < WeekDay(dtDate2) Then dDiff += 1
            Case Else
                Throw New wfSysException("DateAdd: Unknown Intervall Type")
        End Select

        If bSign = False Then dDiff *= -1

        ' glCInt rounds fractional totals halves-to-even instead of truncating, so 36 hours (1.5
        ' days) gives 2 for "d", and so do 2.5 days.
        Return glCInt(dDiff)
    End Function

    ''' <summary> ermittelt die Wochentag-Relation</summary>
    Public Shared Function WeekDay(ByVal dtValue As Date) As Integer
        ' Numbers Monday as 1 through Sunday as 7 regardless of the culture's first day of the
        ' week, unlike DayOfWeek, where Sunday is 0.
        Dim lRet As Integer
        Dim cal As New System.Globalization.GregorianCalendar

        Select Case cal.GetDayOfWeek(dtValue)

            Case DayOfWeek.Monday
                lRet = 1
            Case DayOfWeek.Tuesday
                lRet = 2
            Case DayOfWeek.Wednesday
                lRet = 3
            Case DayOfWeek.Thursday
                lRet = 4
            Case DayOfWeek.Friday
                lRet = 5
            Case DayOfWeek.Saturday
                lRet = 6
            Case DayOfWeek.Sunday
                lRet = 7
        End Select

        Return lRet
    End Function

    Public Shared Function Year(ByVal dtValue As Date) As Integer
        Return dtValue.Year
    End Function

    Public Shared Function Day(ByVal dtValue As Date) As Integer
        Return dtValue.Day
    End Function

    Public Shared Function Month(ByVal dtValue As Date) As Integer
        Return dtValue.Month
    End Function

    Public Shared Function DatePart(ByVal sInterval As String, ByVal dtValue As Date) As Integer
        ' Time parts are returned for any value, even dtNull; date parts need gbDate to accept the
        ' value and otherwise give 0.
        Select Case sInterval
            Case "h" : Return dtValue.Hour
            Case "n" : Return dtValue.Minute
            Case "s" : Return dtValue.Second
            Case "ms" : Return dtValue.Millisecond
        End Select

        If DataTypeFunctions.gbDate(dtValue) = False Then Return 0

        Select Case sInterval
            Case "d" : Return dtValue.Day
            Case "yyyy" : Return dtValue.Year
            Case "m" : Return dtValue.Month
            ' Month 4 gives 6/3 = 2, and month 5 gives 7/3, which Fix truncates to 2.
            Case "q" : Return Fix((dtValue.Month + 2) / 3)
            ' Both week codes return only the week number from glDateToWeek, not the year that
            ' week belongs to.
            Case "w", "ww" : Return glDateToWeek(dtValue)
            Case "y" : Return dtValue.DayOfYear
            Case Else
                Throw New wfSysException("DatePart: Unknown Intervall Type '" & sInterval & "'")
        End Select
    End Function

    ''' <summary>Liefert die Kalenderwoche eines Datums zurück. Basis der Berechnung ist Montag !</summary>
    Public Shared Function glDateToWeek(ByVal dtValue As Date) As Integer
        Dim cal As New System.Globalization.GregorianCalendar
        Dim nWeekDay As Integer = cal.GetDayOfWeek(dtValue)

        ' GetWeekOfYear with FirstFourDayWeek counts weeks within the calendar year, so a Monday
        ' to Wednesday at the end of December can get 53 although that week's Thursday lies in
        ' January. Moving those days forward by three lands on the Thursday to Saturday of the
        ' same week, whose number is the one of the year owning that Thursday (1 in that case).
        If nWeekDay >= DayOfWeek.Monday AndAlso nWeekDay <= DayOfWeek.Wednesday Then dtValue = dtValue.AddDays(3)

        Return cal.GetWeekOfYear(dtValue, Globalization.CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday)
    End Function

    ''' <summary>
    ''' Returns the week as two digits, optionally followed by " / " and the last lYearDigits digits
    ''' of the year that owns the week; a lYearDigits of 0 gives the week alone, and a date that
    ''' gbDate rejects gives "".
    ''' </summary>
    Public Shared Function gsDateToWeek(ByVal dtValue As Date, ByVal lYearDigits As Integer) As String
        Dim lYear As Integer, lWeek As Integer, lMonth As Integer
        Dim sYear As String = "", sWeek As String = ""

        If DataTypeFunctions.gbDate(dtValue) = False Then Return ""

        lMonth = Month(dtValue)
        lYear = Year(dtValue)

        lWeek = glDateToWeek(dtValue)
        ' Week numbers above 50 in January belong to the previous year and week 1 in December to
        ' the next, so the year is corrected before formatting.
        If lWeek > 50 And lMonth = 1 Then lYear -= 1
        If lWeek = 1 And lMonth = 12 Then lYear += 1

        sWeek = StringFunctions.Format(lWeek, "00")

        If lYearDigits > 0 Then
            sYear = " / " & StringFunctions.Right(lYear.ToString, lYearDigits)
        End If

        Return sWeek & sYear
    End Function

    Public Shared Function gdtWeekToDate(ByVal sWeek As String) As Date
        Dim lHelp As Integer, lWeek As Integer, lYear As Integer, dtFirst As Date
        Dim dtDate As Date, lDayOfYear As Integer, cal As New System.Globalization.GregorianCalendar
        Dim lCalWeek As Integer

        ' After an optional "kw " or "kw" prefix, the accepted forms are "ww/yy" or "ww/yyyy", a
        ' one- or two-digit week of the current year, any text gbDate accepts, "wwyy", eight
        ' digits read as ddMMyyyy, and six digits read as "wwyyyy" when the middle two are "20"
        ' and otherwise as ddMMyy. Date forms are turned into "ww / yyyy" by gsDateToWeek and fed
        ' back through the "/" branch.
        If StringFunctions.LCase(StringFunctions.Left(sWeek, 3)) = "kw " Then sWeek = StringFunctions.Mid(sWeek, 4)
        If StringFunctions.LCase(StringFunctions.Left(sWeek, 2)) = "kw" Then sWeek = StringFunctions.Mid(sWeek, 3)
        lHelp = StringFunctions.InStr(-1, sWeek, "/", True)

        If lHelp > 0 Then
            lWeek = glCInt(StringFunctions.Left(sWeek, lHelp - 1))
            lYear = glCInt(StringFunctions.Mid(sWeek, lHelp + 1))
            ' A year below 100 after the slash is taken as 20yy.
            If lYear < 100 Then lYear += 2000
        ElseIf StringFunctions.Len(sWeek) = 2 OrElse StringFunctions.Len(sWeek) = 1 Then
            lWeek = glCInt(sWeek)
            lYear = Year(Date.Today)
        Else
            ' Date text is tested before the digit-only forms, so anything the current culture can
            ' parse as a date never reaches them.
            If DataTypeFunctions.gbDate(sWeek) = True Then Return gdtWeekToDate(gsDateToWeek(DataTypeFunctions.gdtCDate(sWeek), 4))

            If StringFunctions.Len(sWeek) = 4 Then
                lWeek = glCInt(StringFunctions.Left(sWeek, 2))
                lYear = 2000 + glCInt(StringFunctions.Mid(sWeek, 3))
            ElseIf StringFunctions.Len(sWeek) = 8 And IsNumeric(sWeek) = True Then
                sWeek = StringFunctions.Left(sWeek, 2) & "." &
                        StringFunctions.Mid(sWeek, 3, 2) & "." &
                        StringFunctions.Mid(sWeek, 5)

                ' If the date built here is invalid, gdtCDate gives dtNull and gsDateToWeek gives
                ' "", so the recursive call ends in the final Else with today's date.
                Return gdtWeekToDate(gsDateToWeek(DataTypeFunctions.gdtCDate(sWeek), 4))
            ElseIf StringFunctions.Len(sWeek) = 6 And IsNumeric(sWeek) = True Then
                If StringFunctions.Mid(sWeek, 3, 2) = "20" Then
                    lWeek = glCInt(StringFunctions.Left(sWeek, 2))
                    lYear = glCInt(StringFunctions.Mid(sWeek, 3))
                Else
                    sWeek = StringFunctions.Left(sWeek, 2) & "." &
                            StringFunctions.Mid(sWeek, 3, 2) & "." &
                            StringFunctions.Mid(sWeek, 5)

                    Return gdtWeekToDate(gsDateToWeek(DataTypeFunctions.gdtCDate(sWeek), 4))
                End If
            Else                    'geändert am 12.06.2009 : bei nicht gültiger KW-Nummer immer aktuelles Datum zurückgeben 
                Return Date.Today
            End If
        End If

        'ermitteln des 1.1. des Jahres 
        dtFirst = New Date(lYear, 1, 1)

        'errechnen der geforderten KW 
        lDayOfYear = 4 - dtFirst.DayOfWeek

        ' dtDate is the Thursday of the Monday-based week that contains 1 January, somewhere from
        ' 30 December to 5 January; 1 January on a Friday (5) gives 4 - 5 = -1, i.e. 31 December.
        dtDate = dtFirst.AddDays(lDayOfYear)
        lCalWeek = cal.GetWeekOfYear(dtDate, Globalization.CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday)

        ' If that Thursday is already in week 1, the offset is reduced by one week, so adding
        ' lWeek weeks and going back three days lands on the Monday of week lWeek. With 1 January
        ' a Monday, dtDate is 4 January, week 1 becomes 0, and the result is 1 January.
        If lCalWeek <= 1 Then lWeek -= 1

        Return dtDate.AddDays(lWeek * 7).AddDays(-3)
    End Function


    Public Shared Function glDayOfYear(ByVal dtValue As Date) As Integer
        ' DateDiff measures "d" in ticks and rounds the result, so a time of day past noon adds
        ' one: 1 January at 18:00 is 0.75 days, rounded to 1, plus 1 gives 2.
        Return DataTypeFunctions.DateDiff("d", DataTypeFunctions.DateSerial(DataTypeFunctions.Year(dtValue), 1, 1), dtValue) + 1
    End Function

    Public Shared Function glGetDataType(ByVal vntValue As Object) As DataTypeFunctions.wfEnumDataTypes
        ' Classifies by the runtime type name: Int16, Int32 and Byte count as Int, Int64 as Long,
        ' Decimal and Double as Number, DateTime as Date, and everything else, including Single
        ' and Boolean, as String. GetType is called directly, so the value must not be Nothing.
        Select Case vntValue.GetType.Name
            Case "Integer", "Short", "Long", "Int16", "Int32", "Byte" : Return wfEnumDataTypes.wfDataTypeInt
            Case "Int64" : Return wfEnumDataTypes.wfDataTypeLong
            Case "Decimal", "Double" : Return wfEnumDataTypes.wfDataTypeNumber
            Case "Date", "DateTime" : Return wfEnumDataTypes.wfDataTypeDate
            Case Else : Return wfEnumDataTypes.wfDataTypeString
        End Select
    End Function


    Public Shared Function glCompareValues(ByVal vntValue1 As Object,
                                           ByVal vntValue2 As Object) As Integer
        ' Returns -1, 0 or 1, and values that IsNull accepts sort before everything else while
        ' equalling each other. Two Int or two Long values compare in their own type, and any
        ' other mix of numeric types through Decimal. Dates that gbDate rejects equal each other
        ' and sort before valid dates. All other pairs compare by CStr text, so 10 against "9"
        ' gives -1.
        If IsNull(vntValue1) = True Then
            If IsNull(vntValue2) = True Then
                Return 0
            Else
                Return -1
            End If
        ElseIf IsNull(vntValue2) = True Then
            Return 1
        End If

        Dim nType1 As wfEnumDataTypes, nType2 As wfEnumDataTypes

        nType1 = glGetDataType(vntValue1)
        nType2 = glGetDataType(vntValue2)

        If nType1 = wfEnumDataTypes.wfDataTypeInt And nType2 = wfEnumDataTypes.wfDataTypeInt Then
            If CInt(vntValue1) > CInt(vntValue2) Then
                Return 1
            ElseIf CInt(vntValue1) = CInt(vntValue2) Then
                Return 0
            Else
                Return -1
            End If
        ElseIf nType1 = wfEnumDataTypes.wfDataTypeLong And nType2 = wfEnumDataTypes.wfDataTypeLong Then
            If CLng(vntValue1) > CLng(vntValue2) Then
                Return 1
            ElseIf CLng(vntValue1) = CLng(vntValue2) Then
                Return 0
            Else
                Return -1
            End If
        ElseIf (nType1 = wfEnumDataTypes.wfDataTypeInt OrElse nType1 = wfEnumDataTypes.wfDataTypeNumber OrElse nType1 = wfEnumDataTypes.wfDataTypeLong) AndAlso
               (nType2 = wfEnumDataTypes.wfDataTypeInt OrElse nType2 = wfEnumDataTypes.wfDataTypeNumber OrElse nType2 = wfEnumDataTypes.wfDataTypeLong) Then
            If CDec(vntValue1) > CDec(vntValue2) Then
                Return 1
            ElseIf CDec(vntValue1) = CDec(vntValue2) Then
                Return 0
            Else
                Return -1
            End If
        ElseIf nType1 = wfEnumDataTypes.wfDataTypeDate And nType2 = wfEnumDataTypes.wfDataTypeDate Then
            If gbDate(vntValue1) = False Then
                If gbDate(vntValue2) = False Then
                    Return 0
                Else
                    Return -1
                End If
            Else
                If gbDate(vntValue2) = False Then
                    Return 1
                ElseIf gdtCDate(vntValue1) > gdtCDate(vntValue2) Then
                    Return 1
                ElseIf gdtCDate(vntValue1) = gdtCDate(vntValue2) Then
                    Return 0
                Else
                    Return -1
                End If
            End If
        Else
            ' Text comparison uses VB's string operators, which follow the project's Option
            ' Compare setting.
            If CStr(vntValue1) > CStr(vntValue2) Then
                Return 1
            ElseIf CStr(vntValue1) = CStr(vntValue2) Then
                Return 0
            Else
                Return -1
            End If
        End If
    End Function

    Public Shared Function Sgn(ByVal cValue As Decimal) As Decimal
        If cValue < 0@ Then
            Return -1
        ElseIf cValue = 0@ Then
            Return 0
        Else
            Return 1
        End If
    End Function

    Public Shared Function Sgn(ByVal dValue As Double) As Double
        ' NaN fails both tests and gives 1.
        If dValue < 0 Then
            Return -1
        ElseIf dValue = 0 Then
            Return 0
        Else
            Return 1
        End If
    End Function

    Public Shared Function Abs(ByVal cValue As Decimal) As Decimal
        Return Math.Abs(cValue)
    End Function

    ''' <summary>Umwandeln eines String-Arrays in ein Int-Array...</summary>
    Public Shared Function galString2IntArray(ByVal asValues() As String) As Integer()
        Dim alValues(asValues.Length) As Integer, i As Integer

        ' Each entry goes through glCInt, so "12abc" becomes 12 and non-numeric text 0.
        For i = 0 To asValues.Length - 1
            alValues(i) = glCInt(asValues(i))
        Next

        Return alValues
    End Function

    ''' <summary>Zwei Byte-Arrays miteinander verbinden...</summary>
    Public Shared Function gabArrayConcat(ByVal abStart() As Byte, ByVal abAdd() As Byte) As Byte()
        Dim lLast As Integer

        ' ReDim Preserve allocates a new array and copies the old contents into it, so callers
        ' must use the returned array. A Nothing abStart yields a new array holding abAdd, and a
        ' Nothing abAdd returns abStart unchanged, which may itself be Nothing.
        If abStart Is Nothing = False Then lLast = abStart.Length

        If abAdd Is Nothing Then
            Return abStart
        Else
            ReDim Preserve abStart(lLast + abAdd.Length - 1)
            abAdd.CopyTo(abStart, lLast)

            Return abStart
        End If

    End Function

    ''' <summary>Holen eines Date aus einem Datumsstring oder Datumszahl</summary>
    Public Shared Function gdtCalcDate(ByVal sDateString As String) As DateTime
        ' Same input rules as gsCalcDate, but the date itself is returned. Every failure returns
        ' Nothing, which for a DateTime is DateTime.MinValue and so equals dtNull.
        Dim dtNow As Date = Date.Today
        Dim dtNew As Date, lAdd As Integer, asDate() As String
        Dim sDateFormat As String
        Dim lDay As Integer, lMonth As Integer, lYear As Integer
        Dim sValue As String = sDateString

        Try
            If StringFunctions.Trim(sValue) = "" Then Return Nothing
            If sValue = "." Then Return dtNow

            'geändert am 09.02.2010 : "Kalenderwoche" im Format "KWnn"
            If StringFunctions.LCase(StringFunctions.Left(sValue, 2)) = "kw" Then
                Dim nWeek As Integer = glCInt(StringFunctions.Mid(sValue, 3))
                Dim nWeekDayOfFirstDay As Integer = CInt(DateSerial(dtNow.Year, 1, 1).DayOfWeek)

                If nWeekDayOfFirstDay > 4 Then nWeekDayOfFirstDay -= 7

                dtNew = DateSerial(dtNow.Year, 1, (nWeek * 7) - 5 - nWeekDayOfFirstDay)

                Return dtNew
            ElseIf StringFunctions.Left(sValue, 1) = "+" Then
                lAdd = glCInt(StringFunctions.Mid(sValue, 2))

                Return dtNow.AddDays(lAdd)
            ElseIf StringFunctions.Left(sValue, 1) = "-" Then
                lAdd = 0 - glCInt(StringFunctions.Mid(sValue, 2))

                Return dtNow.AddDays(lAdd)
            End If

            sValue = StringFunctions.Replace(sValue, "-", ".", True)
            sValue = StringFunctions.Replace(sValue, ",", ".", True)
            sValue = StringFunctions.Replace(sValue, "/", ".", True)
            sValue = StringFunctions.Replace(sValue, "'", ".", True)

            If StringFunctions.InStr(-1, sValue, ".", True) = 0 Then
                If StringFunctions.Len(sValue) = 4 Then
                    sValue = StringFunctions.Mid(sValue, 1, 2) & "." & StringFunctions.Mid(sValue, 3)
                ElseIf StringFunctions.Len(sValue) = 6 Then
                    sValue = StringFunctions.Mid(sValue, 1, 2) & "." & StringFunctions.Mid(sValue, 3, 2) & "." & StringFunctions.Mid(sValue, 5)
                ElseIf StringFunctions.Len(sValue) = 8 Then
                    sValue = StringFunctions.Mid(sValue, 1, 2) & "." & StringFunctions.Mid(sValue, 3, 2) & "." & StringFunctions.Mid(sValue, 5)
                End If
            End If

            sValue = sValue & ".0.0"

            asDate = StringFunctions.Split(sValue, ".")

            sDateFormat = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern

            If StringFunctions.Left(sDateFormat, 1) = "M" Then
                lMonth = glCInt(asDate(0))
                lDay = glCInt(asDate(1))
                lYear = glCInt(asDate(2))
            Else
                lDay = glCInt(asDate(0))
                lMonth = glCInt(asDate(1))
                lYear = glCInt(asDate(2))
            End If

            If lYear = 0 Then lYear = dtNow.Year
            If lMonth = 0 Then lMonth = dtNow.Month
            If lDay = 0 Or lMonth > 12 Or lDay > 31 Then Return Nothing

            dtNew = DateSerial(lYear, lMonth, lDay)
            If DataTypeFunctions.gbDate(dtNew) = False Then Return Nothing
            Return dtNew
        Catch
            Return Nothing
        End Try

    End Function

    ''' <summary>Holen eines Time-Stamps aus einem Zeit-String</summary>
    Public Shared Function gdtCalcTime(ByVal sTimeString As String, ByRef bError As Boolean) As DateTime
        Dim dtRet As Date
        Dim nHour As Integer, nMinute As Integer, nSecond As Integer
        Dim sValue As String, sHour As String, sMinute As String, sSecond As String

        ' bError starts as True and is cleared only on success. Midnight is a valid result that
        ' equals dtNull, so callers must test bError rather than compare with dtNull.
        bError = True
        sValue = sTimeString

        If StringFunctions.InStr(-1, sValue, ":", True) > 0 Then
            ' The exact literals "00:00" and "00:00:00" are accepted here because gdtTime would
            ' return dtNull for them, which looks the same as a failure.
            If sValue = "00:00" OrElse sValue = "00:00:00" Then
                bError = False

                Return dtNull
            Else
                dtRet = gdtTime(sValue)

                If dtRet <> dtNull Then bError = False

                Return dtRet
            End If
        Else
            ' Input without a colon is split by length: six characters as HHmmss, four as HHmm,
            ' three as Hmm ("930" is 9:30), one or two as the hour alone. Any other length returns
            ' dtNull with bError still True.
            If StringFunctions.Len(sValue) = 6 Then
                sHour = StringFunctions.Left(sValue, 2)
                sMinute = StringFunctions.Mid(sValue, 3, 2)
                sSecond = StringFunctions.Right(sValue, 2)
            ElseIf StringFunctions.Len(sValue) = 4 Then
                sHour = StringFunctions.Left(sValue, 2)
                sMinute = StringFunctions.Right(sValue, 2)
                sSecond = "0"
            ElseIf StringFunctions.Len(sValue) = 3 Then
                sHour = StringFunctions.Left(sValue, 1)
                sMinute = StringFunctions.Right(sValue, 2)
                sSecond = "0"
            ElseIf StringFunctions.Len(sValue) = 2 Then
                sHour = sValue
                sMinute = "0"
                sSecond = "0"
            ElseIf StringFunctions.Len(sValue) = 1 Then
                sHour = sValue
                sMinute = "0"
                sSecond = "0"
            Else
                Return dtNull
            End If
        End If

        ' glCInt reads each part leniently, so a non-numeric part counts as 0.
        nHour = glCInt(sHour) : nMinute = glCInt(sMinute) : nSecond = glCInt(sSecond)

        If nHour > 23 Then Return dtNull
        If nMinute > 59 Then Return dtNull
        ' Seconds up to 99 are accepted and added as a span, so "101075" gives 10:11:15.
        If nSecond > 99 Then Return dtNull

        dtRet = dtNull
        dtRet = dtRet.AddHours(nHour)
        dtRet = dtRet.AddMinutes(nMinute)
        dtRet = dtRet.AddSeconds(nSecond)
        bError = False

        Return dtRet
    End Function

    ''' <summary>Holen eines JSON-Strings aus irgendeinem Objekt</summary>
    Public Shared Function gsGetJSONString(ByVal oObject As Object) As String
        ' Serializes with Json.NET's default settings.
        Return Newtonsoft.Json.JsonConvert.SerializeObject(oObject)
    End Function
    ''' <summary>Holen eines JObjects aus einem JSON-String</summary>
    Public Shared Function goParseJSONString(sJSON As String) As Object
        ' JObject.Parse throws a JsonReaderException when the text is not valid JSON or its root
        ' is not an object, such as an array.
        Dim oRet As Object = Newtonsoft.Json.Linq.JObject.Parse(sJSON)

        Return oRet
    End Function

    ''' <summary>Holen eines typisierten Objektes aus einem JSON-String</summary>
    Public Shared Function goParseJSONString(Of t)(sJSON As String) As t
        ' DeserializeObject maps the JSON properties onto t; the JSON literal null yields Nothing
        ' for a reference type.
        Dim oRet As t = Newtonsoft.Json.JsonConvert.DeserializeObject(Of t)(sJSON)

        Return oRet
    End Function
End Class
