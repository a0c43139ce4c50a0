Imports System.Text.RegularExpressions
Imports System.Web

''' <summary>
''' Shared helpers that reproduce classic VB string functions with 1-based positions and
''' null-tolerant results, plus parsing, encoding and markup-filtering routines. Many methods call
''' this class's own Replace, InStr, Mid, Left and Right rather than the framework ones, so a change
''' to those reaches the rest.
''' </summary>
Public Class StringFunctions

#Region "Standard functions"

    ''' <summary>
    ''' Encodes the character with code page 1252 and returns the first byte, so the result lies in
    ''' 0 to 255; 'A' gives 65. A character the code page cannot map comes out as the encoding's
    ''' replacement byte rather than its own code.
    ''' </summary>
    Public Shared Function Asc(c As Char) As Integer
        Dim btA() As Byte = Nothing
        ' The Windows ANSI code page (Mono's Encoding.Default is UTF-8), the one Chr reverses.
        Dim encDefault As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)

        btA = encDefault.GetBytes(c)

        If btA.Length > 0 Then
            Return btA(0)
        Else
            ' Nothing in an Integer function returns 0, the same value the String overload gives
            ' for empty input.
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' A null or empty string yields 0; otherwise only the first character is converted through the
    ''' Char overload.
    ''' </summary>
    Public Shared Function Asc(s As String) As Integer
        If s Is Nothing Then Return Nothing

        If s.Length < 1 Then
            Return Nothing
        Else
            Return Asc(s(0))
        End If
    End Function

    ''' <summary>
    ''' Only the value 128 goes through VB's Strings.Chr, which for 128 to 255 uses the system ANSI
    ''' code page. Every other value becomes that UTF-16 code unit through Convert.ToChar, so 200
    ''' gives U+00C8; values below 0 or above 65535 make it throw.
    ''' </summary>
    Public Shared Function Chr(lVal As Integer) As Char
        If lVal = 128 Then
            Return Strings.Chr(lVal)
        Else
            Return Convert.ToChar(lVal)
        End If
    End Function

    ''' <summary>
    ''' Returns the platform newline, which is CR+LF only on Windows; vbCr and vbLf below always
    ''' give single characters.
    ''' </summary>
    Public Shared Function vbCrLf() As String
        Return Environment.NewLine
    End Function

    Public Shared Function vbCr() As String
        Return Chr(13).ToString
    End Function

    Public Shared Function vbLf() As String
        Return Chr(10).ToString
    End Function

    ''' <summary>
    ''' The Char from Chr(9) is widened to a one-character String by implicit conversion.
    ''' </summary>
    Public Shared Function vbTab() As String
        Return Chr(9)
    End Function

    ''' <summary>
    ''' A null input gives an empty string rather than Nothing; upper-casing uses the current
    ''' culture.
    ''' </summary>
    Public Shared Function UCase(sVal As String) As String
        If sVal Is Nothing Then
            Return ""
        Else
            Return sVal.ToUpper
        End If
    End Function

    ''' <summary>
    ''' Same null rule as UCase; lower-casing uses the current culture.
    ''' </summary>
    Public Shared Function LCase(sVal As String) As String
        If sVal Is Nothing Then
            Return ""
        Else
            Return sVal.ToLower
        End If
    End Function

    ''' <summary>
    ''' A null string gives 0, the Integer default, so callers cannot tell null from empty.
    ''' </summary>
    Public Shared Function Len(sVal As String) As Integer
        If sVal Is Nothing Then
            Return Nothing
        Else
            Return sVal.Length
        End If
    End Function

    ''' <summary>
    ''' Returns the whole string when lLen is at least its length, otherwise the first lLen
    ''' characters: Left("abcdef", 2) is "ab".
    ''' </summary>
    Public Shared Function Left(sVal As String, lLen As Integer) As String
        If sVal Is Nothing Then
            Return ""
        Else
            Dim l As Integer = sVal.Length

            If l > lLen Then
                Return sVal.Substring(0, lLen)
            Else
                Return sVal
            End If
        End If
    End Function

    ''' <summary>
    ''' Passes -1 as the length, which the three-argument overload treats as "to the end of the
    ''' string".
    ''' </summary>
    Public Shared Function Mid(sVal As String, lStart As Integer) As String
        Return Mid(sVal, lStart, -1)
    End Function

    ''' <summary>
    ''' Positions are 1-based and out-of-range requests are clipped. A start past the end gives "",
    ''' a start below 1 returns the whole string whatever the length, and a length running past the
    ''' end is cut there. Mid("abcdef", 2, 3) takes Substring(1, 3) = "bcd". Mid("abc", 2, 10) has
    ''' 10 + 2 - 1 = 11 &gt; 3 and returns "bc".
    ''' </summary>
    Public Shared Function Mid(sVal As String, lStart As Integer, lLen As Integer) As String
        If sVal Is Nothing Then
            Return ""
        ElseIf lStart > sVal.Length Then
            Return ""
        ElseIf lStart < 1 Then
            Return sVal
        ElseIf lLen = -1 Then
            Return sVal.Substring(lStart - 1)
        ElseIf (lLen + lStart - 1) > sVal.Length Then
            Return sVal.Substring(lStart - 1)
        Else
            Return sVal.Substring(lStart - 1, lLen)
        End If
    End Function

    ''' <summary>
    ''' Takes the last lLen characters: Right("abcdef", 2) computes Substring(6 - 2, 2) = "ef". A
    ''' length at or above the string's length returns it whole.
    ''' </summary>
    Public Shared Function Right(sVal As String, lLen As Integer) As String
        If sVal Is Nothing Then
            Return ""
        Else
            Dim l As Integer = sVal.Length

            If l > lLen Then
                Return sVal.Substring(l - lLen, lLen)
            Else
                Return sVal
            End If
        End If
    End Function

    ''' <summary>
    ''' Binary mode, the default, is an ordinal, case-sensitive String.Replace; otherwise VB's
    ''' Strings.Replace with text comparison matches regardless of case. A find value that
    ''' DataTypeFunctions.IsNull accepts leaves the text unchanged, and such a replacement value is
    ''' treated as "".
    ''' </summary>
    Public Shared Function Replace(sExpression As String, sFind As String, sReplace As String, Optional bBinaryMode As Boolean = True) As String
        If sExpression Is Nothing Then Return ""
        If DataTypeFunctions.IsNull(sFind) Then Return sExpression
        If DataTypeFunctions.IsNull(sReplace) Then sReplace = ""

        If bBinaryMode = True Then
            Return sExpression.Replace(sFind, sReplace)
        Else
            Return Strings.Replace(sExpression, sFind, sReplace, Compare:=CompareMethod.Text)
        End If
    End Function

    ''' <summary>
    ''' Searches lower-cased copies but copies text from the original, so unmatched parts keep their
    ''' case. Lower-casing maps character for character, so positions in both strings line up.
    ''' Matches never overlap because each search resumes after the previous match: ("Hello hello",
    ''' "HELLO", "x") finds 0 and 6 and builds "x" + " " + "x". A null or empty expression gives "",
    ''' since VB string equality treats Nothing as "", and an empty find returns the input.
    ''' </summary>
    Public Shared Function ReplaceCaseInsensitive(sExpression As String, sFind As String, sReplace As String) As String
        Dim objResultString As New FastString
        Dim sNewExpression As String
        Dim sNewFind As String
        Dim lPos As Integer = 0
        Dim lStartPos As Integer = 0
        Dim lFindLen As Integer

        If sExpression = "" Then Return ""
        If sFind = "" Then Return sExpression

        lFindLen = sFind.Length

        sNewExpression = sExpression.ToLower
        sNewFind = sFind.ToLower

        While True
            ' Find the next occurrence of the 'find string' ignoring case
            lPos = sNewExpression.IndexOf(sNewFind, lStartPos)

            If lPos = -1 Then
                Exit While
            End If

            ' Copy from the end of the previous match to the start of this one
            objResultString.bAppend(sExpression.Substring(lStartPos, lPos - lStartPos))

            ' Copy the replacement string
            objResultString.bAppend(sReplace)

            ' Update the start position for next search
            lStartPos = lPos + lFindLen
        End While

        ' Copy the end part
        objResultString.bAppend(sExpression.Substring(lStartPos))

        ' Set return value
        Return objResultString.sString
    End Function

    ''' <summary>
    ''' The number is converted with CStr and then handled as replacement text.
    ''' </summary>
    Public Shared Function Replace(sExpression As String, sFind As String, lReplace As Integer, Optional bBinaryMode As Boolean = True) As String
        Return Replace(sExpression, sFind, CStr(lReplace), bBinaryMode)
    End Function

    ' A character (as C# callers pass StringFunctions.Chr(...)) goes in as itself, not as its code.
    Public Shared Function Replace(sExpression As String, sFind As String, cReplace As Char, Optional bBinaryMode As Boolean = True) As String
        Return Replace(sExpression, sFind, CStr(cReplace), bBinaryMode)
    End Function

    Public Shared Function ReplaceFirst(sExpression As String, sFind As String, sReplace As String, Optional bBinaryMode As Boolean = True) As String
        Return ReplaceFirst(sExpression, sFind, sReplace, bBinaryMode, 0)
    End Function
    ''' <summary>
    ''' Replaces only the first match at or after lStart, found through this class's InStr: lStart
    ''' below 2 searches the whole string, and binary mode False matches without regard to case.
    ''' InStr's 1-based result becomes a count of characters to keep. ReplaceFirst("a-b-c", "-",
    ''' "+") finds 2, keeps Left 1 = "a" and Right(5 - 1 - 1) = "b-c", giving "a+b-c".
    ''' </summary>
    Public Shared Function ReplaceFirst(sExpression As String, sFind As String, sReplace As String, bBinaryMode As Boolean, lStart As Integer) As String
        'This function replaces only the first occurence of the search string in sExpression with the replace string, starting at the lStart-th position in sExpression
        Dim lPos As Integer

        If sExpression Is Nothing Then Return ""
        If DataTypeFunctions.IsNull(sFind) Then Return sExpression
        If DataTypeFunctions.IsNull(sReplace) Then sReplace = ""

        lPos = InStr(lStart, sExpression, sFind, bBinaryMode)
        If lPos > 0 Then
            lPos = lPos - 1
            Return Left(sExpression, lPos) + sReplace + Right(sExpression, Len(sExpression) - lPos - Len(sFind))
        Else
            Return sExpression
        End If
    End Function

    ''' <summary>
    ''' Null gives ""; Trim removes leading and trailing white space of every kind, not only spaces.
    ''' </summary>
    Public Shared Function Trim(sVal As String) As String
        If sVal Is Nothing Then
            Return ""
        Else
            Return sVal.Trim
        End If
    End Function

    ' InStr(sVal, sFind) as the callers write it (VB's two-argument form), searched from the start.
    Public Shared Function InStr(sVal As String, sFind As String) As Integer
        Return InStr(1, sVal, sFind)
    End Function

    ''' <summary>
    ''' Returns a 1-based position, or 0 when sFind is absent (IndexOf's -1 plus 1), and 0 for a
    ''' null sVal. Any lStart below 2, including the default -1, searches from the beginning, and a
    ''' start beyond the length returns 0. Non-binary mode upper-cases both strings with the current
    ''' culture before the ordinal search. InStr(3, "abcabc", "a") searches from index 2, finds 3
    ''' and returns 4.
    ''' </summary>
    Public Shared Function InStr(Optional lStart As Integer = -1, Optional sVal As String = "", Optional sFind As String = "", Optional bBinaryMode As Boolean = True) As Integer
        If sVal Is Nothing Then Return Nothing

        'Copied and modified version of System.Strings.InStr
        If bBinaryMode = False Then
            sFind = sFind.ToUpper
            sVal = sVal.ToUpper
        End If
        If lStart < 2 Then
            'Determine and return the first occurrence of String2 within String1.
            Return sVal.IndexOf(sFind, StringComparison.Ordinal) + 1
        Else
            'Character positions in Visual Basic begin with 1, so subtract 1
            'before using the zero-based IndexOf method.
            If sVal.Length < lStart Then Return 0
            Return sVal.IndexOf(sFind, lStart - 1, StringComparison.Ordinal) + 1
        End If
    End Function

    ''' <summary>
    ''' Splits on the delimiter as literal text by escaping regex metacharacters before Regex.Split;
    ''' a null input gives a one-element array holding "".
    ''' </summary>
    Public Shared Function Split(sVal As String, sDelimiter As String) As String()
        If sVal Is Nothing Then Return {""}

        'remove regex from delimiter
        sDelimiter = Replace(sDelimiter, "\", "\\")
        ' Backslashes are doubled first, so the backslashes these later steps insert are not
        ' doubled again.
        sDelimiter = Replace(sDelimiter, "$", "\$")
        sDelimiter = Replace(sDelimiter, ".", "\.")
        sDelimiter = Replace(sDelimiter, "+", "\+")
        sDelimiter = Replace(sDelimiter, "?", "\?")
        sDelimiter = Replace(sDelimiter, "|", "\|")
        sDelimiter = Replace(sDelimiter, "(", "\(")
        sDelimiter = Replace(sDelimiter, ")", "\)")
        sDelimiter = Replace(sDelimiter, "*", "\*")
        sDelimiter = Replace(sDelimiter, "[", "\[")
        sDelimiter = Replace(sDelimiter, "^", "\^")
        sDelimiter = Replace(sDelimiter, "{", "\{")

        ' Split("a.b", ".") uses the pattern "\." and yields {"a", "b"}; adjacent delimiters give
        ' empty entries, and text without the delimiter comes back as one entry.
        Return System.Text.RegularExpressions.Regex.Split(sVal, sDelimiter)
    End Function

    ''' <summary>
    ''' A null array gives ""; String.Join writes null elements as empty text.
    ''' </summary>
    Public Shared Function Join(asVal() As String, sDelimiter As String) As String
        If asVal Is Nothing Then Return ""

        Return String.Join(sDelimiter, asVal)
    End Function

    ''' <summary>
    ''' A null first value equals a null or empty second value and is otherwise compared as "". A
    ''' non-null first value against an empty or null second value returns 1.
    ''' </summary>
    Public Shared Function StrComp(sVal1 As String, sVal2 As String, Optional bBinaryMode As Boolean = True) As Integer

        If (sVal1 Is Nothing) Then
            If (sVal2 Is Nothing) Then Return 0
            If (sVal2 = "") Then Return 0
            sVal1 = ""
        Else
            If (sVal2 = "") Then Return 1
            If (sVal2 Is Nothing) Then Return 1
        End If

        If bBinaryMode = False Then
            sVal1 = sVal1.ToUpper
            sVal2 = sVal2.ToUpper
        End If
        ' Non-binary mode upper-cases both strings and also tells String.Compare to ignore case.
        ' The comparison is culture-sensitive in both modes, and the result is only negative, zero
        ' or positive, not necessarily -1 or 1.
        Return String.Compare(sVal1, sVal2, Not bBinaryMode)
    End Function

#End Region

#Region "String Functions"

    Public Shared Function gsParse(sString As String, nParam As Integer) As String
        Return gsParse(sString, nParam, ";")
    End Function

    ''' <summary>
    ''' Returns the nParam-th field, counting from 1, or "" when there are too few delimiters;
    ''' nParam of 1 or less returns the first field. The loop skips nParam - 1 delimiters, then
    ''' returns the text up to the next delimiter or the end. gsParse("a;bb;c", 2): the first ";" is
    ''' at 2, so the field starts at 3, the next ";" is at 5, and Mid(s, 3, 2) = "bb". Field 3 has
    ''' no later ";", so Right(s, 6 - 6 + 1) = "c".
    ''' </summary>
    Public Shared Function gsParse(sString As String, nParam As Integer, sDel As String) As String
        Dim i As Integer
        Dim lPos As Integer
        Dim lPrevPos As Integer
        lPrevPos = 1
        For i = 1 To nParam - 1
            lPos = InStr(lPrevPos, sString, (sDel))
            If lPos = 0 Then
                gsParse = ""
                Exit Function
            End If
            lPrevPos = lPos + 1
        Next i
        lPos = InStr(lPrevPos, sString, (sDel))
        If nParam > 1 Then
            ' Moves the start past the rest of a multi-character delimiter; a one-character
            ' delimiter adds 0.
            lPrevPos = lPrevPos + Len(sDel) - 1
        Else
            lPrevPos = 1
        End If
        If lPos = 0 Then
            gsParse = Right(sString, Len(sString) - lPrevPos + 1)
        Else
            gsParse = Mid(sString, lPrevPos, lPos - lPrevPos)
        End If
    End Function

    Public Shared Function gsSetParseParameter(sString As String, nParam As Integer, sValue As String) As String
        Return gsSetParseParameter(sString, nParam, sValue, ";")
    End Function

    ''' <summary>
    ''' Writes sValue into the nParam-th field and returns the new string, appending one delimiter
    ''' for each pass that finds none so missing fields are created. ("a;b;c", 2, "X") keeps Left(s,
    ''' 2) = "a;", adds "X" and Right(s, 2) = ";c", giving "a;X;c". ("a;b", 4, "x") grows the text
    ''' to "a;b;;", finds no delimiter from position 6 and returns "a;b;;x".
    ''' </summary>
    Public Shared Function gsSetParseParameter(sString As String, nParam As Integer, sValue As String, sDel As String) As String
        Dim i As Integer
        Dim lPos As Integer
        Dim lPrevPos As Integer
        Dim sResult As String
        lPrevPos = 1
        For i = 1 To nParam - 1
            lPos = InStr(lPrevPos, sString, (sDel))
            If lPos = 0 Then
                sString = sString & sDel
                lPos = InStr(lPrevPos, sString, (sDel))
            End If
            lPrevPos = lPos + 1
        Next i
        lPos = InStr(lPrevPos, sString, (sDel))
        If nParam > 1 Then
            lPrevPos = lPrevPos + Len(sDel) - 1
            sResult = Left(sString, lPrevPos - 1) & sValue
        Else
            sResult = sValue
        End If
        ' Everything from the delimiter that ends the old field onward is kept; when the field was
        ' the last one, nothing follows sValue.
        If lPos > 0 Then sResult = sResult & Right(sString, Len(sString) - lPos + 1)
        gsSetParseParameter = sResult
    End Function


    ''' <summary>
    ''' Writes each character as its code-page-1252 byte plus 255 in decimal, followed by "O" as a
    ''' terminator; "+" binds before "&amp;", so the sum is formed first. "Ab" gives 65 + 255 = 320
    ''' and 98 + 255 = 353, so "320O353O". A null input has length 0 and gives "".
    ''' </summary>
    Public Shared Function gsEncryptString(sValue As String) As String
        Dim i As Integer
        Dim objResultString As New FastString
        Dim lLen As Integer
        lLen = Len(sValue)
        For i = 1 To lLen
            objResultString.bAppend(Asc(Mid(sValue, i, 1)) + 255 & "O")
        Next i
        gsEncryptString = objResultString.sString
    End Function


    ''' <summary>
    ''' Reverses gsEncryptString by splitting on "O". The empty piece after the final "O" maps to 0
    ''' and, like any result of 0 or less, adds nothing. A piece CInt cannot parse makes the whole
    ''' call return "", discarding text already decoded. "320O353O" gives 65 and 98, each passed
    ''' back through this class's Chr.
    ''' </summary>
    Public Shared Function gsDecryptString(sValue As String) As String
        Dim i As Integer
        Dim iCurChar As Integer
        Dim objResultString As New FastString
        Dim asValues() As String
        Dim sPart As String
        asValues = Split(sValue, "O")
        Try
            For i = 0 To asValues.Length - 1
                sPart = asValues(i)
                If sPart = "" Then
                    iCurChar = 0
                Else
                    iCurChar = CInt(sPart) - 255
                End If
                If iCurChar > 0 Then objResultString.bAppend(Chr(iCurChar))
            Next
        Catch
            Return ""
        End Try

        Return objResultString.sString
    End Function

    ''' <summary>
    ''' Standard form URL encoding from System.Web, with spaces written as "+".
    ''' </summary>
    Public Shared Function gsEncodeStringURL(sValue As String) As String
        Return HttpUtility.UrlEncode(sValue)
    End Function

    Public Shared Function gsEncodeStringHTML(sValue As String) As String
        Return gsEncodeStringHTML(sValue, False)
    End Function
    ''' <summary>
    ''' "&amp;" is replaced first, so the ampersands of entities added later are not escaped again;
    ''' replaced last, "&lt;" would end up as "&amp;amp;lt;". "&lt;a href='x'&gt;" becomes
    ''' "&amp;lt;a href=&amp;#39;x&amp;#39;&amp;gt;". The umlaut option adds named entities for §,
    ''' the German umlauts and ß.
    ''' </summary>
    Public Shared Function gsEncodeStringHTML(sValue As String, bWithUmlaut As Boolean) As String
        'Encodes special signs safe HTML.
        If sValue Is Nothing OrElse sValue = "" Then Return ""

        sValue = sValue.Replace("&", "&amp;")
        sValue = sValue.Replace("""", "&quot;")
        sValue = sValue.Replace("'", "&#39;")
        sValue = sValue.Replace("<", "&lt;")
        sValue = sValue.Replace(">", "&gt;")

        If bWithUmlaut Then
            sValue = sValue.Replace("§", "&sect;")

            sValue = sValue.Replace("Ä", "&Auml;")
            sValue = sValue.Replace("ä", "&auml;")
            sValue = sValue.Replace("Ö", "&Ouml;")
            sValue = sValue.Replace("ö", "&ouml;")
            sValue = sValue.Replace("Ü", "&Uuml;")
            sValue = sValue.Replace("ü", "&uuml;")
            sValue = sValue.Replace("ß", "&szlig;")
        End If

        Return sValue
    End Function

    ''' <summary>
    ''' Decodes named and numeric HTML entities; gsConvertHTML2Plain uses it as its last step.
    ''' </summary>
    Public Shared Function gsDecodeStringHTML(sValue As String) As String
        Return HttpUtility.HtmlDecode(sValue)
    End Function

    Public Shared Function Format(cVal As Decimal, sFormatString As String) As String
        Return cVal.ToString(sFormatString)
    End Function

    ''' <summary>
    ''' "short date" in any case gives the culture's short date pattern. A format without "hh:" has
    ''' its lower-case "mm" turned into "MM", the .NET month code; the check ignores case, so "HH:"
    ''' counts too. "dd.mm.yyyy" becomes "dd.MM.yyyy", while "hh:mm" keeps minutes.
    ''' </summary>
    Public Shared Function Format(dtVal As DateTime, sFormatString As String) As String
        If LCase(sFormatString) = "short date" Then
            Return dtVal.ToShortDateString
        End If
        If InStr(, sFormatString, "hh:", False) < 1 Then sFormatString = Replace(sFormatString, "mm", "MM")
        Return dtVal.ToString(sFormatString)
    End Function

    Public Shared Function Format(dVal As Double, sFormatString As String) As String
        Return dVal.ToString(sFormatString)
    End Function

    Public Shared Function Format(lVal As Integer, sFormatString As String) As String
        Return lVal.ToString(sFormatString)
    End Function

    ''' <summary>
    ''' Repeats sChar lCount times. A single character uses the String constructor and longer text
    ''' is concatenated, so ("ab", 3) gives "ababab" and a count of 0 gives "".
    ''' </summary>
    Public Shared Function gsCharToString(sChar As String, lCount As Integer) As String
        Dim i As Integer
        Dim sResult As String = ""

        If sChar.Length = 1 Then
            Return New String(CChar(sChar), lCount)
        Else
            For i = 1 To lCount
                sResult &= sChar
            Next
            Return sResult
        End If
    End Function

    ''' <summary>
    ''' Strips markup and keeps only the text between tags. If "&lt;body" occurs in any case,
    ''' everything before it is dropped. &amp;nbsp; and CDATA markers are replaced before stripping,
    ''' and entities are decoded only afterwards, so an encoded "&amp;lt;" ends up as a literal
    ''' "&lt;" rather than starting a tag.
    ''' </summary>
    Public Shared Function gsConvertHTML2Plain(sHtml As String) As String
        Dim osb As New FastString
        Dim lPos As Integer
        Dim sChar As String
        Dim sText As String
        Dim bInTag As Boolean

        lPos = InStr(, sHtml, "<body", False)
        If lPos > 0 Then
            sHtml = Mid(sHtml, lPos)
        End If

        sText = Replace(sHtml, "&nbsp;", " ")
        sText = Replace(sText, "<![CDATA[", "")
        sText = Replace(sText, "]]>", "")

        osb.bClear()
        ' bInTag True means outside a tag, where characters are copied. "<" stops copying and is
        ' itself skipped; ">" resumes it and is not copied. "<p>Hi&amp;</p>" leaves "Hi&amp;",
        ' which is decoded to "Hi&".
        bInTag = True
        For lPos = 1 To Len(sText)
            sChar = Mid(sText, lPos, 1)
            If sChar = "<" Then bInTag = False
            If sChar = ">" Then bInTag = True
            If bInTag And sChar <> ">" Then osb.bAppend(sChar)
        Next

        gsConvertHTML2Plain = gsDecodeStringHTML(osb.sString)
    End Function

    ''' <summary>
    ''' Removes some percent escapes, then keeps only printable characters plus tab, LF and CR.
    ''' "%20" must become a space before "%2" is stripped, or it would leave "0": "a%20b%2Fc"
    ''' becomes "a b%2Fc" and then "a bFc". The "%5b" and "%7e" removals ignore case.
    ''' </summary>
    Public Shared Function gsFilterString(sString As String) As String
        Dim i As Integer
        Dim sChar As String
        Dim lAsc As Integer
        Dim bAppend As Boolean
        Dim osb As New FastString

        sString = Replace(sString, "%20", " ")
        sString = Replace(sString, "%2", "")
        sString = Replace(sString, "%5b", "", bBinaryMode:=False)
        sString = Replace(sString, "%7e", "", bBinaryMode:=False)
        Dim lLen As Integer = Len(sString)

        For i = 1 To lLen
            sChar = Mid(sString, i, 1)
            lAsc = Asc(sChar)
            bAppend = False
            ' Asc yields a byte value of at most 255, so this test drops only codes below 32 other
            ' than 9, 10 and 13, along with characters for which Asc returns 0.
            If lAsc >= 32 AndAlso lAsc <= 255 Then
                bAppend = True
            ElseIf lAsc = 9 OrElse lAsc = 10 OrElse lAsc = 13 Then
                bAppend = True
            End If

            If bAppend Then osb.bAppend(sChar)
        Next

        Return osb.sString
    End Function

    ''' <summary>
    ''' Parses text such as "a=1;b=2" into a dictionary. Each piece is split at its first key/value
    ''' separator, so values may contain further separators. Pieces without a separator, or with it
    ''' at position 0 (an empty key), are skipped. Later duplicates overwrite earlier ones:
    ''' "a=1;b=2;a=3" gives a = "3" and b = "2".
    ''' </summary>
    Public Shared Function goString2Dictionary(sInputStrung As String, cPairSeperator As Char, cKeyValueSeperator As Char) As Dictionary(Of String, String)
        Dim dictRet As New Dictionary(Of String, String)
        Dim vecStringList() As String = sInputStrung.Split(cPairSeperator)

        For Each subStr As String In vecStringList
            Dim iIndex As Integer = subStr.IndexOf(cKeyValueSeperator)
            If iIndex > 0 Then
                dictRet(subStr.Substring(0, iIndex)) = subStr.Substring(iIndex + 1)
            End If
        Next

        Return dictRet
    End Function

    ''' <summary>
    ''' Uses the same parsing rules as goString2Dictionary, but stores each pair through the
    ''' object's Prop member.
    ''' </summary>
    Public Shared Function goString2DynamicObject(sInputStrung As String, cPairSeperator As Char, cKeyValueSeperator As Char) As DynamicObject
        Dim dictRet As New DynamicObject
        Dim vecStringList() As String = sInputStrung.Split(cPairSeperator)

        For Each subStr As String In vecStringList
            Dim iIndex As Integer = subStr.IndexOf(cKeyValueSeperator)
            If iIndex > 0 Then
                dictRet.Prop(subStr.Substring(0, iIndex)) = subStr.Substring(iIndex + 1)
            End If
        Next

        Return dictRet
    End Function

    ''' <summary>
    ''' Char.IsControl also covers tab, CR and LF, so line breaks are removed as well.
    ''' </summary>
    Public Shared Function gsCleanupControlsChars(sInput As String) As String
        '-Remove all non-printable characters

        Return New String(sInput.Where(Function(ch) Not Char.IsControl(ch)).ToArray)
    End Function

    ''' <summary>
    ''' With bExceptWhiteSpace, control characters that are also white space, such as tab, LF and
    ''' CR, are kept.
    ''' </summary>
    Public Shared Function gsCleanupControlsChars(sInput As String, bExceptWhiteSpace As Boolean) As String
        Dim sReturnString As String

        If bExceptWhiteSpace Then
            sReturnString = New String(sInput.Where(Function(ch) Char.IsWhiteSpace(ch) Or Not Char.IsControl(ch)).ToArray)
        Else
            sReturnString = New String(sInput.Where(Function(ch) Not Char.IsControl(ch)).ToArray)
        End If

        Return sReturnString
    End Function

    ''' <summary>
    ''' Keeps every character Char.IsDigit accepts, which includes decimal digits of other scripts;
    ''' "+49 (0) 123" gives "490123".
    ''' </summary>
    Public Shared Function gsGetNumber(sInput As String) As String
        Return New String(sInput.Where(Function(ch) Char.IsDigit(ch)).ToArray)
    End Function

    ''' <summary>
    ''' Null, empty or white-space-only input gives String.Empty. Otherwise the characters &amp;,
    ''' &lt;, &gt;, ' and " are deleted, not escaped, with the case-sensitive binary Replace.
    ''' </summary>
    Public Shared Function gsCleanText(sValue As String) As String
        If String.IsNullOrWhiteSpace(sValue) Then Return String.Empty

        sValue = Replace(sValue, "&", "")
        sValue = Replace(sValue, "<", "")
        sValue = Replace(sValue, ">", "")
        sValue = Replace(sValue, "'", "")
        sValue = Replace(sValue, """", "")

        Return sValue
    End Function

    ''' <summary>
    ''' \w matches Unicode letters, digits and underscore, so every other character, spaces
    ''' included, is removed: "ab c-1" gives "abc1". A null input makes Regex.Replace throw; the
    ''' exception is caught and "" is returned.
    ''' </summary>
    Public Shared Function gsCleanWordText(sValue As String) As String
        Try
            Return System.Text.RegularExpressions.Regex.Replace(sValue, "[^\w]", String.Empty)
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Public Shared Function gsXSSFilter(sInput As String) As String
        Return gsXSSFilter(sInput, False)
    End Function
    ''' <summary>
    ''' Rejects instead of cleaning: suspicious input gives "" and anything else is returned
    ''' unchanged, including Nothing, for which InStr reports 0. By default any of &lt; &gt; { }
    ''' rejects the input. With special characters allowed, only "&lt;script" in any case, or a
    ''' tag-like run with an on… attribute assignment, rejects it. That pattern needs "&lt;",
    ''' non-"&gt;" characters, white space or "/", then "on", word characters and "=", as in
    ''' "&lt;img src=x onload=go()&gt;".
    ''' </summary>
    Public Shared Function gsXSSFilter(sInput As String, bSpecialCharsAllowed As Boolean) As String
        'Prevent cross site scripting
        If bSpecialCharsAllowed = False Then
            If InStr(, sInput, ">") > 0 Then Return ""  '<img src="dummy" onerror="&#x61;&#x6C;&#x65;&#x72;&#x74;&#x280;&#x27;&#x58;&#x53;&#x53;&#x27;&#x29;">
            If InStr(, sInput, "<") > 0 Then Return ""  '<BODY onload=alert('XSS')>
            If InStr(, sInput, "{") > 0 Then Return ""  'Html spieleiderei
            If InStr(, sInput, "}") > 0 Then Return ""  'Html spieleiderei
        Else
            If InStr(, sInput, "<script", False) > 0 Then Return ""
            If sInput IsNot Nothing AndAlso System.Text.RegularExpressions.Regex.IsMatch(sInput, "<[^>]*?[\s/]on\w+\s*=", RegexOptions.IgnoreCase) Then Return ""
        End If

        Return sInput
    End Function

    Public Shared Function gsRemoveXSS(sHTML As String) As String
        Return gsRemoveXSS(sHTML, False)
    End Function
    ''' <summary>
    ''' Works on a copy, so the caller's string is never changed. The cleaned copy is returned only
    ''' when gbRemoveXSS reports a removal; if only its entity decoding changed the text, the
    ''' decoded copy is discarded and the original comes back.
    ''' </summary>
    Public Shared Function gsRemoveXSS(sHTML As String, bAllowSQL As Boolean) As String
        Dim result As String = sHTML

        If gbRemoveXSS(result, bAllowSQL) Then
            Return result
        Else
            Return sHTML
        End If
    End Function

    Public Shared Function gbRemoveXSS(ByRef sHTML As String) As Boolean
        Return gbRemoveXSS(sHTML, False)
    End Function
    ''' <summary>
    ''' Cleans sHTML in place and returns True when any listed key text or handler attribute was
    ''' removed; null or empty input returns False. Three passes run in order: encoded punctuation
    ''' becomes literal characters, listed blocks are removed, then remaining event-handler
    ''' attributes are removed. Decoding comes first so encoded tags become visible to the later
    ''' searches, and it rewrites sHTML even when the result is False.
    ''' </summary>
    Public Shared Function gbRemoveXSS(ByRef sHTML As String, bAllowSQL As Boolean) As Boolean
        If String.IsNullOrEmpty(sHTML) Then Return False

        Dim bReturnValue As Boolean = False

        Dim dictChar As New Dictionary(Of String, String)
        dictChar.Add("&#34;", """")
        dictChar.Add("&#39;", "'")
        dictChar.Add("&#38;", "&")
        dictChar.Add("&#60;", "<")
        dictChar.Add("&#62;", ">")
        dictChar.Add("&#58;", ":")
        dictChar.Add("&#59;", ";")
        dictChar.Add("&#61;", "=")
        dictChar.Add("&#35;", "#")
        dictChar.Add("&#010;", "<BR>")
        dictChar.Add("&#x22", """")
        dictChar.Add("&#x27", "'")
        dictChar.Add("&#x26", "&")
        dictChar.Add("&#x3c", "<")
        dictChar.Add("&#x3e", ">")
        dictChar.Add("&#x3a", ":")
        dictChar.Add("&#x3b", ";")
        dictChar.Add("&#x3d", "=")
        dictChar.Add("&#x23", "#")
        dictChar.Add("&#x0A", "<BR>")
        dictChar.Add("\u0022", """")
        dictChar.Add("\u0027", "'")
        dictChar.Add("\u0026", "&")
        dictChar.Add("\u003c", "<")
        dictChar.Add("\u003e", ">")
        dictChar.Add("\u003a", ":")
        dictChar.Add("\u003b", ";")
        dictChar.Add("\u003d", "=")
        dictChar.Add("\u0023", "#")
        dictChar.Add("\u000a", "<BR>")

        For Each sKey As String In dictChar.Keys
            sHTML = sHTML.Replace(sKey, dictChar(sKey))
        Next

        ' Each key starts a block and its value is the text that ends it; removal covers the key
        ' through the end of that closing text.
        Dim dictTagPairs As New Dictionary(Of String, String)
        dictTagPairs.Add("<script", "</script>")
        dictTagPairs.Add("javascript:", ";")
        dictTagPairs.Add("<style type=""""text/javascript", "</style>")
        dictTagPairs.Add("<style type=""text/javascript", "</style>")
        dictTagPairs.Add("<style type='text/javascript", "</style>")
        dictTagPairs.Add("<style type=text/javascript", "</style>")
        dictTagPairs.Add("<style type=""""javascript", "</style>")
        dictTagPairs.Add("<style type=""javascript", "</style>")
        dictTagPairs.Add("<style type='javascript", "</style>")
        dictTagPairs.Add("<style type=javascript", "</style>")
        dictTagPairs.Add("<object", "</object>")
        dictTagPairs.Add("<applet", "</applet>")
        dictTagPairs.Add("<embed", "</embed>")
        dictTagPairs.Add("<form", "</form>")
        dictTagPairs.Add("<frame", "</frame>")
        dictTagPairs.Add("<iframe", "</iframe>")

        ' With bAllowSQL True, "<%…%>" and "<%=…%>" blocks are kept.
        If Not bAllowSQL Then
            dictTagPairs.Add("<%=", "%>")
            dictTagPairs.Add("<%", "%>")
        End If

        dictTagPairs.Add("onerror=""", """")
        dictTagPairs.Add("onerror='", "'")
        dictTagPairs.Add("onclick=""", """")
        dictTagPairs.Add("onclick='", "'")
        dictTagPairs.Add("onmousemove=""", """")
        dictTagPairs.Add("onmousemove='", "'")
        dictTagPairs.Add("onmouseover=""", """")
        dictTagPairs.Add("onmouseover='", "'")
        dictTagPairs.Add("onblur=""", """")
        dictTagPairs.Add("onblur='", "'")
        dictTagPairs.Add("onload=""", """")
        dictTagPairs.Add("onload='", "'")
        dictTagPairs.Add("onfocus=""", """")
        dictTagPairs.Add("onfocus='", "'")

        ' Keys are found case-insensitively. Each pass removes the first opener through the end of
        ' its closer, or only the opener text when no closer follows, until the key no longer
        ' occurs; each pass shortens the string, so the loop ends. "a<script>x</script>b" has the
        ' opener at 1 and the closer at 10 and removes 10 - 1 + 9 = 18 characters, leaving "ab".
        ' "javascript:" runs to the next ";".
        For Each sTagKey As String In dictTagPairs.Keys
            If sHTML.IndexOf(sTagKey, StringComparison.CurrentCultureIgnoreCase) < 0 Then Continue For

            Dim iIndexOpenTag As Integer = -1
            Dim iIndexCloseTag As Integer = -1

            Do Until sHTML.IndexOf(sTagKey, StringComparison.CurrentCultureIgnoreCase) < 0
                iIndexOpenTag = sHTML.IndexOf(sTagKey, StringComparison.CurrentCultureIgnoreCase)
                iIndexCloseTag = sHTML.IndexOf(dictTagPairs(sTagKey), iIndexOpenTag + sTagKey.Length, StringComparison.CurrentCultureIgnoreCase)

                If iIndexCloseTag = -1 OrElse Not iIndexCloseTag > iIndexOpenTag Then
                    'Missing closing tag
                    sHTML = sHTML.Remove(iIndexOpenTag, sTagKey.Count)
                Else
                    'Closing tag follows opening tag
                    sHTML = sHTML.Remove(iIndexOpenTag, iIndexCloseTag - iIndexOpenTag + dictTagPairs(sTagKey).Length)
                End If

                bReturnValue = True
            Loop
        Next

        ' The lookbehind requires an unclosed "<" before the match, so only attributes inside a
        ' tag are removed. Each removal takes the preceding white space or "/" and a
        ' double-quoted, single-quoted or bare value: "<img src=x onload=go()>" becomes "<img
        ' src=x>". This covers other on… names and unquoted values not in the fixed pairs.
        Dim sWithoutHandlers As String = System.Text.RegularExpressions.Regex.Replace(sHTML, "(?<=<[^<>]*)[\s/]+on\w+\s*=\s*(""[^""]*""|'[^']*'|[^\s>]*)", "", RegexOptions.IgnoreCase)
        If sWithoutHandlers <> sHTML Then
            sHTML = sWithoutHandlers
            bReturnValue = True
        End If

        Return bReturnValue
    End Function

    ''' <summary>
    ''' Reports whether an &lt;img&gt; src or &lt;link&gt; href starts with plain "http:" inside
    ''' quotes; the text is lower-cased first, so any case matches. Each tag runs from its opener to
    ''' the next "&gt;", and a tag without "&gt;" ends the scan for that key. Unquoted values or
    ''' spaces around "=" are not detected, and "https:" never matches.
    ''' </summary>
    Public Shared Function gbContainsHttp(sHTML As String) As Boolean
        If String.IsNullOrEmpty(sHTML) Then Return False

        Dim dictTagPairs As New Dictionary(Of String, String)
        dictTagPairs.Add("<img", ">")
        dictTagPairs.Add("<link", ">")
        sHTML = sHTML.ToLower

        For Each sTagKey As String In dictTagPairs.Keys
            If Not sHTML.Contains(sTagKey) Then Continue For

            Dim iIndexOpenTag As Integer = 0
            Dim iIndexCloseTag As Integer = -1

            Do
                iIndexOpenTag = sHTML.IndexOf(sTagKey, iIndexOpenTag)
                If iIndexOpenTag < 0 Then Exit Do
                iIndexCloseTag = sHTML.IndexOf(dictTagPairs(sTagKey), iIndexOpenTag + sTagKey.Length)
                If iIndexCloseTag > -1 AndAlso iIndexCloseTag > iIndexOpenTag Then
                    Dim sTag As String
                    sTag = sHTML.Substring(iIndexOpenTag, iIndexCloseTag - iIndexOpenTag)  'Complete string from "<img" until ">"

                    If sTagKey = "<img" Then
                        If sTag.Contains("src=""http:") Then Return True          '<img src="http://..">
                        If sTag.Contains("src='http:") Then Return True           '<img src='http://..'>
                    End If
                    If sTagKey = "<link" Then
                        If sTag.Contains("href=""http:") Then Return True         '<link rel="stylesheet" href="http://..">
                        If sTag.Contains("href='http:") Then Return True          '<link rel="stylesheet" href='http://..'>
                    End If

                    ' Resumes the search at the ">" just found, so the next tag of the same kind
                    ' is examined.
                    iIndexOpenTag = iIndexCloseTag

                Else
                    Exit Do
                End If
            Loop

        Next

        Return False
    End Function

    ''' <summary>
    ''' Rewrites "http:" to "https:" in the src and href attributes gbContainsHttp detects, keeping
    ''' the case of the rest of the text. Positions come from a lower-cased copy while edits go into
    ''' the original-case text; lower-casing keeps the length, so both align. After each edit the
    ''' copy is rebuilt from the edited text, because the inserted "s" shifts later positions.
    ''' </summary>
    Public Shared Function gsReplaceHttpToHttps(sHTML As String) As String
        If String.IsNullOrEmpty(sHTML) Then Return ""

        Dim dictTagPairs As New Dictionary(Of String, String)
        dictTagPairs.Add("<img", ">")
        dictTagPairs.Add("<link", ">")

        Dim sTextToReplace As String = sHTML
        Dim sHTMLToSearch As String = sHTML.ToLower

        For Each sTagKey As String In dictTagPairs.Keys
            If Not sHTMLToSearch.Contains(sTagKey) Then Continue For

            Dim iIndexOpenTag As Integer = 0
            Dim iIndexCloseTag As Integer = -1

            Do
                iIndexOpenTag = sHTMLToSearch.IndexOf(sTagKey, iIndexOpenTag)
                If iIndexOpenTag < 0 Then Exit Do
                iIndexCloseTag = sHTMLToSearch.IndexOf(dictTagPairs(sTagKey), iIndexOpenTag + sTagKey.Length)
                Dim iTagLenght As Integer = iIndexCloseTag - iIndexOpenTag
                ' Guards the Substring call: a closer must exist, must follow the opener and must
                ' lie within the text.
                If iIndexCloseTag > -1 AndAlso iTagLenght > 0 AndAlso Not iIndexOpenTag + iTagLenght > sHTMLToSearch.Length Then
                    Dim sTag As String

                    sTag = sHTMLToSearch.Substring(iIndexOpenTag, iTagLenght)  'Complete string from "<img" until ">"

                    Dim sTextLength As String = ""

                    If sTagKey = "<img" Then
                        If sTag.Contains("src=""http:") Then sTextLength = "src=""http"  '<img src="http://..">
                        If sTag.Contains("src='http:") Then sTextLength = "src='http"  '<img src='http://..'>
                    End If
                    If sTagKey = "<link" Then
                        If sTag.Contains("href=""http:") Then sTextLength = "href=""http"  '<link rel="stylesheet" href="http://..">
                        If sTag.Contains("href='http:") Then sTextLength = "href='http"  '<link rel="stylesheet" href='http://..'>
                    End If

                    If sTextLength <> "" Then
                        sTag = sTextToReplace.Substring(iIndexOpenTag, iIndexCloseTag - iIndexOpenTag)  'Complete string from "<img" until ">"
                        sTag = Replace(sTag, sTextLength & ":", sTextLength & "s:", bBinaryMode:=False)
                        sTextToReplace = sTextToReplace.Substring(0, iIndexOpenTag) & sTag & sTextToReplace.Substring(iIndexCloseTag)
                        sHTMLToSearch = sTextToReplace.ToLower
                    End If

                    iIndexOpenTag = iIndexCloseTag

                Else
                    Exit Do
                End If
            Loop
        Next

        Return sTextToReplace
    End Function

#End Region

End Class
