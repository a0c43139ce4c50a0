Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Security.Cryptography

''' <summary>
''' Shared helpers that need no instance state, apart from the locked random generator below, so
''' every member is called as BasicFunctions.Name.
''' </summary>
Public Class BasicFunctions

    ''' <summary>
    ''' Eintrag ins Windows EventLog
    ''' </summary>
    ''' <param name="sMessage">Loggtext</param>
    ''' <param name="sSource">Programmname VORSICHT nur in Ausnahmefällen einen anderen Namen hier übergeben Siehe auch: EventLog-Source-Wahnsinn</param>
    Public Shared Sub LogSysEvent(ByVal sMessage As String, Optional ByVal sSource As String = "dorrador", Optional ByVal lEventType As wfEnumEventLogEntryTypes = wfEnumEventLogEntryTypes.wfWarning, Optional ByVal lEventID As Integer = 0)
        ' lType starts as Information, so any lEventType value that no Case below matches is
        ' written as an information entry.
        Dim lType As EventLogEntryType

        lType = EventLogEntryType.Information

        If sMessage = "" Then
            Exit Sub
        End If

        ' A registry option value of -1 under Options/NoEventLog turns event logging off entirely,
        ' before any formatting work is done.
        If glCInt(gvntGetRegistryValue("Options", "NoEventLog", True)) = -1 Then Exit Sub

        Select Case lEventType
            Case wfEnumEventLogEntryTypes.wfError
                lType = EventLogEntryType.Error
            Case wfEnumEventLogEntryTypes.wfWarning
                lType = EventLogEntryType.Warning
            Case wfEnumEventLogEntryTypes.wfInformation
                lType = EventLogEntryType.Information
        End Select

        ' Messages over 10000 characters are cut to 10000 and marked with "....", so the stack
        ' trace appended next always starts on its own line.
        If Len(sMessage) > 10000 Then
            sMessage = StringFunctions.Left(sMessage, 10000) & "...." & vbCrLf
        End If

        Try
            ' Each stack frame from this method outward is appended as file, line and method name;
            ' file and line are only filled when debug symbols are available, and any failure here
            ' is ignored so the entry is still written without the trace.
            Dim oST As New StackTrace(True)
            Dim i As Integer
            Dim oSF As StackFrame

            For i = 0 To oST.FrameCount - 1
                oSF = oST.GetFrame(i)
                sMessage &= vbCrLf & oSF.GetFileName & " Line " & oSF.GetFileLineNumber & " " & oSF.GetMethod().Name
            Next
        Catch ex As Exception

        End Try

        ' Den Eintrag ins EventLog vornehmen:
        Try
            ' If writing under sSource fails, the entry is retried under "dorrador" and then under
            ' "VBRuntime"; a failure at the last step is swallowed, so logging never throws to the
            ' caller.
            EventLog.WriteEntry(sSource, sMessage, lType, lEventID)
        Catch ex As Exception
            Try
                EventLog.WriteEntry("dorrador", sMessage, lType, lEventID)
            Catch exx As Exception
                Try
                    EventLog.WriteEntry("VBRuntime", sMessage, lType, lEventID)
                Catch exxx As Exception
                End Try
            End Try
        End Try
    End Sub

    Public Shared Sub LogSysEvent(ByVal sKey As String, ByVal sHeader As String, ByVal sText As String)
        ' Joins key and header with a space, puts the text on a new line and always logs it as a
        ' warning under the default source.
        LogSysEvent(sKey & " " & sHeader & vbCrLf & sText, "dorrador", wfEnumEventLogEntryTypes.wfWarning, 0)
    End Sub

    ''' <summary>
    ''' Logs only the exception's Source and Message, not its stack; the stack that gets appended is
    ''' the one captured inside the main overload.
    ''' </summary>
    Public Shared Sub LogSysEvent(ByVal sKey As String, ByVal sHeader As String, ByVal oEx As System.Exception)
        If oEx Is Nothing Then
            LogSysEvent(sKey & " " & sHeader, "dorrador", wfEnumEventLogEntryTypes.wfWarning, 0)
        Else
            LogSysEvent(sKey & " " & sHeader & vbCrLf & oEx.Source & vbCrLf & oEx.Message, "dorrador", wfEnumEventLogEntryTypes.wfWarning, 0)
        End If
    End Sub
    ''' <summary>
    ''' Treats an array whose only element is an empty string as empty and returns -1, so loops of
    ''' the form 0 To UBound(a) run zero times; any other array gives Length - 1.
    ''' </summary>
    Public Shared Function UBound(ByVal aArray As Array) As Integer
        If aArray.Length = 1 Then
            If TypeOf aArray.GetValue(0) Is String Then
                If CStr(aArray.GetValue(0)) = "" Then Return -1
            End If
        End If
        Return aArray.Length - 1
    End Function
    ''' <summary>
    ''' lDimension is zero-based, so 0 gives the upper bound of the rows and 1 the upper bound of
    ''' the columns.
    ''' </summary>
    Public Shared Function UBound(ByVal aArray As String(,), ByVal lDimension As Integer) As Integer
        Return aArray.GetUpperBound(lDimension)
    End Function

    Public Shared Function Hex(ByVal lValue As Integer) As String
        ' Upper-case hexadecimal with no padding; for example 10 gives "A", so callers that need
        ' two digits pad the result themselves.
        Return lValue.ToString("X")
    End Function

    ''' <summary>
    ''' Random is not thread-safe, so the shared instance is only used inside SyncLock in Rnd.
    ''' </summary>
    Private Shared ReadOnly moRandom As New Random()

    Public Shared Function Rnd() As Double
        SyncLock moRandom
            Return moRandom.NextDouble()
        End SyncLock
    End Function

    ''' <summary>
    ''' Strips a leading "&amp;H" before parsing base 16; the input must have at least two
    ''' characters, or Substring throws.
    ''' </summary>
    Public Shared Function HexVal(ByVal sValue As String) As Integer
        If sValue.Substring(0, 2) = "&H" Then sValue = sValue.Substring(2)
        Return Convert.ToInt32(sValue, 16)
    End Function

    ''' <summary>
    ''' Sorts in place, ascending and case-insensitive. Each pass finds the largest remaining
    ''' non-empty string and writes it from the end backwards, then blanks it in the copy so each
    ''' value is used once. Empty strings are never chosen, so once only empty entries remain, s
    ''' stays "" and the leftover front slots become "".
    ''' </summary>
    Public Shared Function gbOrderStringArray(ByVal asValues() As String) As Boolean
        Dim i As Integer, j As Integer, l As Integer
        Dim s As String, asOrg() As String
        Dim lPos As Integer

        l = UBound(asValues)

        ' The working copy is made so that blanking chosen entries does not disturb asValues while
        ' it is being overwritten.
        ReDim asOrg(l + 1)
        For i = 0 To l
            asOrg(i) = asValues(i)
        Next i

        For i = l To 0 Step -1
            s = ""
            For j = 0 To l
                ' The strict > keeps the first of several equal strings found in a pass; the rest
                ' follow in later passes, so duplicates survive.
                If asOrg(j) <> "" And StrComp(asOrg(j), s, True) > 0 Then
                    s = asOrg(j)
                    lPos = j
                End If
            Next j
            asValues(i) = s
            If s <> "" Then
                asOrg(lPos) = ""
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Same backwards selection sort as for strings, but abUsed marks the taken slots, because
    ''' integers have no empty value to blank them with.
    ''' </summary>
    Public Shared Function gbOrderIntegerArray(ByVal alValues() As Integer) As Boolean
        Dim i As Integer, j As Integer, l As Integer
        Dim s As Integer
        Dim lPos As Integer, alOrg() As Integer

        l = UBound(alValues)

        ReDim alOrg(l + 1)
        Dim abUsed(l + 1) As Boolean
        For i = 0 To l
            alOrg(i) = alValues(i)
        Next i

        For i = l To 0 Step -1
            ' Starting from Integer.MinValue together with >= ensures a slot is always chosen,
            ' even when every remaining value is MinValue; among equal values the last index wins.
            s = Integer.MinValue
            For j = 0 To l
                If Not abUsed(j) And alOrg(j) >= s Then
                    s = alOrg(j)
                    lPos = j
                End If
            Next j
            alValues(i) = s
            abUsed(lPos) = True
        Next
        Return True
    End Function

    ''' <summary>
    ''' The "" passed here is only a throwaway target for the duplicate value that the other
    ''' overload reports.
    ''' </summary>
    Public Shared Function gbCheckArrayUnique(ByVal asValues() As String) As Boolean
        Return gbCheckArrayUnique(asValues, "")
    End Function

    ''' <summary>
    ''' Compares each element with all later ones using case-sensitive =. At the first duplicate it
    ''' stores the value in sErrValue and leaves, returning False; it returns True only when no
    ''' duplicates are found.
    ''' </summary>
    Public Shared Function gbCheckArrayUnique(ByVal asValues() As String, ByRef sErrValue As String) As Boolean
        Dim i As Integer, j As Integer, l As Integer
        Dim s As String

        l = UBound(asValues)
        For i = 0 To l
            s = asValues(i)
            For j = i + 1 To l
                If asValues(j) = s Then
                    sErrValue = s
                    Exit Function
                End If
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' Erzeugt ein Passwort aus folgende Zeichen (wobei Selbstlaute und Mitlaute wechseln + gewünschte Anzahl Ziffer)
    ''' bcdfghjklmnpqrstvwxyz
    ''' aeiou
    ''' </summary>
    ''' <param name="lCharacters">Anzahl Zeichen des Passwortes (optional)</param>
    ''' <returns>Passwort</returns>
    Public Shared Function gsCreatePassword(Optional ByVal lCharacters As Integer = 10) As String
        ' Asks for two digits and a trailing special character; the default of 10 letters
        ' therefore gives a 13-character password.
        Return gsCreatePassword(lCharacters, 2, True)
    End Function

    Public Shared Function gsCreatePassword(ByVal lCharacters As Integer, ByVal lNumbers As Integer, ByVal bAddSpecialChar As Boolean) As String
        Dim sPassword As String, i As Integer

        sPassword = ""

        ' nur gerade Zahl=Anzahl Zeichen des PW erlaubt
        ' wenn ungerade Zahl angegeben wurde, eins zuwachsen
        If lCharacters Mod 2 <> 0 Then
            lCharacters += 1
        End If

        Dim acharConsonants() As Char = New Char() {"b", "c", "d", "f", "g", "h", "j", "k", "l", "m", "n", "p", "q", "r", "s", "t", "v", "w", "x", "y", "z"}
        Dim acharVowels() As Char = New Char() {"a", "e", "i", "o", "u"}
        For i = 0 To (lCharacters / 2) - 1
            ' glRandomNumber excludes its upper bound, so 21 and 5 give exactly the valid indexes
            ' of the 21 consonants and 5 vowels.
            sPassword &= acharConsonants(glRandomNumber(0, 21))
            sPassword &= acharVowels(glRandomNumber(0, 5))
        Next

        If lNumbers > 0 Then
            For i = 1 To lNumbers
                ' Each digit is in the range 1 to 9, because the upper bound 10 is excluded, so 0
                ' never appears.
                sPassword &= glRandomNumber(1, 10)
            Next
        End If

        If bAddSpecialChar Then
            ' The roll gives 0 to 10; 6 to 10 picks "!" (5 of 11 outcomes) and 0 to 5 picks "#" (6
            ' of 11 outcomes).
            If glRandomNumber(0, 11) > 5 Then
                sPassword &= "!"
            Else
                sPassword &= "#"
            End If
        End If
        Return sPassword

    End Function

    ''' <summary>
    ''' Returns a value from lMin up to but not including lMax, using four bytes from the
    ''' cryptographic generator taken modulo the range size. lMax must be greater than lMin, or the
    ''' Mod divides by zero. For example, (0, 21) reduces a 32-bit value modulo 21 to get 0 to 20.
    ''' </summary>
    Private Shared Function glRandomNumber(ByVal lMin As Integer, ByVal lMax As Integer) As Integer
        Dim abyData(3) As Byte

        Using oRNG As New RNGCryptoServiceProvider()
            oRNG.GetBytes(abyData)
        End Using
        Return lMin + CInt(BitConverter.ToUInt32(abyData, 0) Mod CUInt(lMax - lMin))
    End Function


    Public Shared Function gabEncrypt(ByVal oData As Byte(), ByVal sKey As String) As Byte()
        ' An empty or null key is replaced by a fixed built-in key, so callers that pass no key
        ' all share that key.
        If String.IsNullOrEmpty(sKey) Then
            sKey = "INTERNAL_KEY_PLACEHOLDER"
        End If
        ' Uses the platform's default symmetric algorithm. The 32-byte key and 16-byte IV are
        ' drawn one after the other from the same PBKDF2 generator with a fixed salt, so
        ' gabDecrypt must draw them in the same order and sizes to get the same values.
        Dim alg As SymmetricAlgorithm = System.Security.Cryptography.SymmetricAlgorithm.Create()
        Dim pdb As New Rfc2898DeriveBytes(sKey, Encoding.ASCII.GetBytes("SALT_PLACEHOLDER"))
        alg.Key = pdb.GetBytes(32)
        alg.IV = pdb.GetBytes(16)
        Dim transform As ICryptoTransform = alg.CreateEncryptor()
        Using ms As New System.IO.MemoryStream()
            Using cs As New CryptoStream(ms, transform, CryptoStreamMode.Write)
                cs.Write(oData, 0, oData.Length)
                ' Closing the CryptoStream flushes the final padded block into ms, which must
                ' happen before ms.ToArray is read.
                cs.Close()
            End Using
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Mirrors gabEncrypt exactly, including the key fallback, salt and the order in which key and
    ''' IV are drawn; only the transform direction differs. Wrong keys or corrupted data fail when
    ''' the final block is flushed.
    ''' </summary>
    Public Shared Function gabDecrypt(ByVal oData As Byte(), ByVal sKey As String) As Byte()
        If String.IsNullOrEmpty(sKey) Then
            sKey = "INTERNAL_KEY_PLACEHOLDER"
        End If
        Dim alg As SymmetricAlgorithm = System.Security.Cryptography.SymmetricAlgorithm.Create()
        Dim pdb As New Rfc2898DeriveBytes(sKey, Encoding.ASCII.GetBytes("SALT_PLACEHOLDER"))
        alg.Key = pdb.GetBytes(32)
        alg.IV = pdb.GetBytes(16)
        Dim transform As ICryptoTransform = alg.CreateDecryptor()
        Using ms As New System.IO.MemoryStream()
            Using cs As New CryptoStream(ms, transform, CryptoStreamMode.Write)
                cs.Write(oData, 0, oData.Length)
                cs.Close()
            End Using
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Shifts each character code by the code of a key character and writes the result as two hex
    ''' digits, so the output is twice as long as the input.
    ''' </summary>
    Public Shared Function gsEncrypt(ByVal sValue As String, ByVal sKey As String) As String
        Dim i As Integer, ii As Integer, s As String, l As Integer, lKey As Integer, alKey() As Integer
        Dim oSB As FastString, lKeyPos As Integer

        If sKey = "" Then sKey = "INTERNAL_KEY_PLACEHOLDER"

        lKey = Len(sKey)
        ' alKey is 1-based, and slots above lKey stay 0. After the fill loop lKeyPos is lKey+1, so
        ' the first character is shifted by 0 and the key characters are used from the second
        ' character onwards. gsDecrypt starts the same way, and the two must stay in step.
        ReDim alKey(lKey + 1)
        For lKeyPos = 1 To lKey
            alKey(lKeyPos) = Asc(Mid(sKey, lKeyPos, 1))
        Next

        oSB = New FastString
        l = Len(sValue)
        For i = 1 To l
            ii = Asc(Mid(sValue, i, 1)) + alKey(lKeyPos)
            ' Wraps by 255, not 256: for example, 200 + 100 = 300 becomes 45, which gsDecrypt
            ' turns back with 45 - 100 + 255 = 200.
            If ii > 255 Then ii = ii - 255
            s = Hex(ii)
            ' Pads to two hex digits so that gsDecrypt can read fixed two-character pairs.
            If Len(s) = 1 Then s = "0" & s
            oSB.bAppend(s)
            ' nächsten Key Buchstaben suchen
            lKeyPos = lKeyPos + 1
            If lKeyPos > lKey Then lKeyPos = 1
        Next
        Return oSB.sString
    End Function

    ''' <summary>
    ''' Reads the input two hex characters at a time, subtracts the key code used for the same
    ''' position in gsEncrypt and undoes the 255 wrap, so it is only the inverse of gsEncrypt with
    ''' the same key.
    ''' </summary>
    Public Shared Function gsDecrypt(ByVal sValue As String, ByVal sKey As String) As String
        Dim i As Integer, ii As Integer, l As Integer, lKey As Integer, alKey() As Integer
        Dim oSB As FastString, lKeyPos As Integer

        If sKey = "" Then sKey = "INTERNAL_KEY_PLACEHOLDER"

        lKey = Len(sKey)
        ReDim alKey(lKey + 1)
        For lKeyPos = 1 To lKey
            alKey(lKeyPos) = Asc(Mid(sKey, lKeyPos, 1))
        Next

        oSB = New FastString
        l = Len(sValue)
        i = 1
        While i <= l
            ' HexVal needs the "&H" prefix only to meet its two-character minimum; it strips the
            ' prefix again before parsing.
            ii = HexVal("&H" & Mid(sValue, i, 2)) - alKey(lKeyPos)
            If ii < 0 Then ii = ii + 255
            oSB.bAppend(Chr(ii))
            ' Ermittlung den nächsten Key Buchstaben
            lKeyPos = lKeyPos + 1
            If lKeyPos > lKey Then lKeyPos = 1
            i = i + 2
        End While
        Return oSB.sString
    End Function

    ''' <summary>
    ''' Typed replacements for VB's IIf that avoid Object boxing; as with any function call, both
    ''' value arguments are evaluated before the choice is made.
    ''' </summary>
    Public Shared Function IIf(ByVal bCondition As Boolean, ByVal lVal1 As Integer, ByVal lVal2 As Integer) As Integer
        If bCondition Then
            Return lVal1
        Else
            Return lVal2
        End If
    End Function

    Public Shared Function IIf(ByVal bCondition As Boolean, ByVal sVal1 As String, ByVal sVal2 As String) As String
        If bCondition Then
            Return sVal1
        Else
            Return sVal2
        End If
    End Function

    Public Shared Function IIf(ByVal bCondition As Boolean, ByVal cVal1 As Decimal, ByVal cVal2 As Decimal) As Decimal
        If bCondition Then
            Return cVal1
        Else
            Return cVal2
        End If
    End Function

    Public Shared Function IIf(ByVal bCondition As Boolean, ByVal bVal1 As Boolean, ByVal bVal2 As Boolean) As Boolean
        If bCondition Then
            Return bVal1
        Else
            Return bVal2
        End If
    End Function

    ''' <summary>
    ''' Creates sTypeName from the named assembly through its parameterless constructor; Activator
    ''' returns an ObjectHandle, and Unwrap gives the actual instance.
    ''' </summary>
    Public Shared Function CreateObject(ByVal sAssemblyName As String, ByVal sTypeName As String) As Object
        Dim oAssembly As System.Runtime.Remoting.ObjectHandle

        oAssembly = Activator.CreateInstance(sAssemblyName, sTypeName)
        Return oAssembly.Unwrap
    End Function

    ''' <summary>
    ''' An empty sEncoding makes the reader use StreamReader's default decoding.
    ''' </summary>
    Public Shared Function gsWebRequest(ByVal sURL As String, Optional ByVal lTimeOut As Integer = 0, Optional ByVal sSendData As String = "") As String
        Return gsWebRequest(sURL, lTimeOut, sSendData, "")
    End Function

    Public Shared Function gsWebRequest(ByVal sURL As String, ByVal lTimeOut As Integer, ByVal sSendData As String, ByVal sEncoding As String) As String
        Dim oRequest As WebRequest, oResponse As WebResponse, oGetStream As IO.Stream
        Dim oTextRead As IO.TextReader, oStreamReader As IO.StreamReader
        Dim sFromUrl As String
        Dim enc As Encoding

        oRequest = WebRequest.Create(sURL)
        ' A timeout of 0 or less leaves the request's own default timeout in place.
        If lTimeOut > 0 Then
            oRequest.Timeout = lTimeOut
        End If

        ' Any non-empty sSendData turns the request into a form-encoded POST whose body is the
        ' UTF-8 bytes of sSendData; otherwise the request keeps its default method.
        If sSendData <> "" Then
            oRequest.Method = "POST"
            oRequest.ContentType = "application/x-www-form-urlencoded"

            ' The request stream is closed in Finally, so the body is completed before GetResponse
            ' is called even if Write fails.
            oGetStream = oRequest.GetRequestStream()
            Try
                Dim byteArray() As Byte = (New UTF8Encoding()).GetBytes(sSendData)
                oGetStream.Write(byteArray, 0, byteArray.Length)
            Finally
                oGetStream.Close()
            End Try
        End If

        oResponse = oRequest.GetResponse()
        Try
            oGetStream = oResponse.GetResponseStream()

            ' sEncoding must be a name that Encoding.GetEncoding accepts; an unknown name throws
            ' before the body is read, and the response is still closed by the Finally.
            If sEncoding <> "" Then
                enc = System.Text.Encoding.GetEncoding(sEncoding)
                oStreamReader = New IO.StreamReader(oGetStream, enc)
                oTextRead = CType(oStreamReader, IO.TextReader)
            Else
                oTextRead = CType(New IO.StreamReader(oGetStream), IO.TextReader)
            End If

            sFromUrl = oTextRead.ReadToEnd()

            oGetStream.Close()
        Finally
            oResponse.Close()
        End Try

        Return sFromUrl
    End Function

    ''' <summary>
    ''' Lists the Asc code of each character, separated by commas; for example, "AB" builds
    ''' ",65,66", and Mid(..., 2) drops the leading comma to give "65,66". An empty input gives "".
    ''' </summary>
    Public Shared Function gsGetByteCodeStream(ByVal sValue As String) As String
        Dim i As Integer, l As Integer, oSB As FastString

        oSB = New FastString
        l = Len(sValue)
        For i = 1 To l
            oSB.bAppend("," & Asc(Mid(sValue, i, 1)))
        Next
        Return Mid(oSB.sString, 2)
    End Function

    Public Shared Sub DoEvents(Optional ByVal lMilliseconds As Integer = 0)
        ' Processes pending window messages first, then blocks the thread only if a positive delay
        ' is given.
        System.Windows.Forms.Application.DoEvents()
        If lMilliseconds > 0 Then
            Thread.Sleep(lMilliseconds)
        End If
    End Sub


    Public Shared Sub Sleep(Optional ByVal lMilliseconds As Integer = 0)
        System.Threading.Thread.Sleep(lMilliseconds)
    End Sub

    ''' <summary>
    ''' Copies the element references into a new array of the same length, so reordering the copy
    ''' leaves the source untouched.
    ''' </summary>
    Public Shared Function CopyArray(ByVal asString() As String) As String()
        Dim i As Integer, asNewArray(asString.Length - 1) As String

        For i = 0 To asString.Length - 1
            asNewArray(i) = asString(i)
        Next
        Return asNewArray
    End Function

    ''' <summary>
    ''' Returns "" when every address is valid; otherwise it returns the first part that fails.
    ''' Addresses are separated by ";", and only the text before the first "&lt;" of each part is
    ''' trimmed and matched.
    ''' </summary>
    Public Shared Function gsCheckEmailAdress(ByVal sAddress As String) As String
        Dim oReg As RegEx
        Dim sEx As String, asAddress() As String

        If sAddress = "" Then Return ""

        ' The pattern allows a local part with umlauts and common special characters, and a domain
        ' that is either labels ending in 2 to 20 letters or a bracketed numeric address.
        sEx = "^([a-zA-Z0-9_\-\+\.\'\&äüößÄÜÖ!#\$%&’\*\/=\?\^`\{\|\}\~]+)@((\[[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\.)|(([a-zA-Z0-9\-äüößÄÜÖ]+\.)+))([a-zA-Z]{2,20}|[0-9]{1,3})(\]?)$"
        oReg = New RegEx(sEx)

        asAddress = StringFunctions.Split(sAddress, ";")
        For Each sAddress In asAddress
            sAddress = StringFunctions.Split(sAddress, "<")(0)
            If Not oReg.bMatches(sAddress.Trim()) Then
                Return sAddress
            End If
        Next sAddress

        Return ""
    End Function

    ''' <summary>
    ''' True for an empty string as well, because gsCheckEmailAdress returns "" for empty input.
    ''' </summary>
    Public Shared Function gbCheckEmailAdress(ByVal sAddress As String) As Boolean
        Return gsCheckEmailAdress(sAddress) = ""
    End Function

    ''' <summary>
    ''' Checks sValue against a mask: # means a digit, @ a letter, ? any character, ~ an optional
    ''' digit, _ an optional letter and * any character or none. Every other mask character must
    ''' match literally, and EMAIL, KEY and KEY2 are named checks. An empty mask accepts everything.
    ''' </summary>
    Public Shared Function gbCheckFormat(ByVal sFormat As String, ByVal sValue As String) As Boolean
        Dim i As Integer, ii As Integer
        Dim c As Char, achValue() As Char
        Dim cF As Char, achFormat() As Char

        If sFormat = "" Then Return True

        If sFormat = "EMAIL" Then Return gbCheckEmailAdress(sValue)

        If sFormat = "KEY" Then
            achValue = sValue.ToCharArray
            For i = 0 To achValue.Length - 1
                c = achValue(i)
                ' KEY allows only ASCII letters, digits and underscore; an empty value passes.
                If Not ((c = "_" Or (c >= "0" And c <= "9") Or (c >= "a" And c <= "z") Or (c >= "A" And c <= "Z"))) Then
                    Return False
                End If
            Next
            Return True
        End If

        If sFormat = "KEY2" Then
            achValue = sValue.ToCharArray
            For i = 0 To achValue.Length - 1
                c = achValue(i)
                ' KEY2 also allows the hyphen; the same rule is repeated in
                ' gbCheckDirectNameFormat.
                If Not ((c = "-" Or c = "_" Or (c >= "0" And c <= "9") Or (c >= "a" And c <= "z") Or (c >= "A" And c <= "Z"))) Then
                    Return False
                End If
            Next
            Return True
        End If

        achValue = sValue.ToCharArray
        achFormat = sFormat.ToCharArray

        ' A value longer than the mask can never match, because each mask position consumes at
        ' most one value character.
        If achValue.Length > achFormat.Length Then Return False

        ii = 0
        For i = 0 To achFormat.Length - 1
            cF = achFormat(i)

            If achValue.Length > ii Then
                c = achValue(ii)
            Else
                ' Past the end of the value, c becomes the null character, which fails the
                ' required positions # @ ? and any literal.
                c = vbNullChar
            End If

            Select Case cF
                Case "#"
                    If Not (c >= "0" And c <= "9") Then Return False
                    ii = ii + 1
                Case "@"
                    If Not ((c >= "a" And c <= "z") Or (c >= "A" And c <= "Z")) Then Return False
                    ii = ii + 1
                Case "?"
                    If c = vbNullChar Then Return False
                    ii = ii + 1
                Case "~"
                    ' An optional position consumes a character only when it matches. At the last
                    ' mask position a leftover non-matching character fails: for mask "#~", the
                    ' value "5" passes, but "5x" fails.
                    If (c >= "0" And c <= "9") Then
                        ii = ii + 1
                    Else
                        If (i >= achFormat.Length - 1) And (c <> vbNullChar) Then
                            Return False
                        End If
                    End If
                Case "_"
                    If (c >= "a" And c <= "z") Or (c >= "A" And c <= "Z") Then
                        ii = ii + 1
                    Else
                        If (i >= achFormat.Length - 1) And (c <> vbNullChar) Then
                            Return False
                        End If
                    End If
                Case "*"
                    ' no check here
                    ii = ii + 1
                Case Else
                    If c <> cF Then Return False
                    ii = ii + 1
            End Select
        Next

        Return True
    End Function

    ''' <summary>
    ''' Same character rule as the KEY2 mask: ASCII letters, digits, hyphen and underscore, with an
    ''' empty value accepted.
    ''' </summary>
    Public Shared Function gbCheckDirectNameFormat(ByVal sValue As String) As Boolean
        Dim i As Integer
        Dim c As Char, achValue As String

        achValue = New String(sValue.ToCharArray)
        For i = 0 To achValue.Length - 1
            c = achValue(i)
            If Not ((c = "-" Or c = "_" Or (c >= "0" And c <= "9") Or (c >= "a" And c <= "z") Or (c >= "A" And c <= "Z"))) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Sorts the collection in place by the named property of each element, which is read through
    ''' late binding with sProp, lProp, cProp or dtProp according to lSortType.
    ''' </summary>
    Public Shared Function gbCollectionSort(ByVal colData As Collection, ByVal sField As String, ByVal lSortType As wfEnumCollectionSortType, ByVal lSortDirection As wfEnumCollectionSortDirection) As Boolean
        Return gbCollectionSort(colData, sField, lSortType, lSortDirection, 0, colData.Count - 1)
    End Function

    ''' <summary>
    ''' Recursive quicksort over positions lLeftPos to lRightPos; it returns True only when the
    ''' range holds more than one position, otherwise False.
    ''' </summary>
    Public Shared Function gbCollectionSort(ByVal colData As Collection, ByVal sField As String, ByVal lSortType As wfEnumCollectionSortType, ByVal lSortDirection As wfEnumCollectionSortDirection, ByVal lLeftPos As Integer, ByVal lRightPos As Integer) As Boolean
        Dim i As Integer, j As Integer
        Dim oCenterObj As DynamicObject
        Dim oTmpObj As DynamicObject

        If lLeftPos >= lRightPos Then
        Else
            i = lLeftPos
            j = lRightPos
            ' The pivot is the middle element; CInt rounds halves to even, so (1+4)/2 = 2.5 gives
            ' 2 while (2+5)/2 = 3.5 gives 4.
            oCenterObj = colData(CInt((i + j) / 2))

            While (i <= j)
                Select Case lSortDirection
                    Case wfEnumCollectionSortDirection.Ascending
                        Select Case lSortType
                            Case wfEnumCollectionSortType.StringSort
                                ' Each scan stops at the range bounds, so i never passes lRightPos
                                ' and j never passes lLeftPos even when every key compares the
                                ' same way.
                                While (colData(i).sProp(sField) < oCenterObj.sProp(sField))
                                    i = i + 1
                                    If i >= lRightPos Then Exit While
                                End While
                            Case wfEnumCollectionSortType.IntSort
                                While (colData(i).lProp(sField) < oCenterObj.lProp(sField))
                                    i = i + 1
                                    If i >= lRightPos Then Exit While
                                End While
                            Case wfEnumCollectionSortType.NumberSort
                                While (colData(i).cProp(sField) < oCenterObj.cProp(sField))
                                    i = i + 1
                                    If i >= lRightPos Then Exit While
                                End While
                            Case wfEnumCollectionSortType.DateSort
                                While (colData(i).dtProp(sField) < oCenterObj.dtProp(sField))
                                    i = i + 1
                                    If i >= lRightPos Then Exit While
                                End While
                        End Select
                        Select Case lSortType
                            Case wfEnumCollectionSortType.StringSort
                                While (colData(j).sProp(sField) > oCenterObj.sProp(sField))
                                    j = j - 1
                                    If j <= lLeftPos Then Exit While
                                End While
                            Case wfEnumCollectionSortType.IntSort
                                While (colData(j).lProp(sField) > oCenterObj.lProp(sField))
                                    j = j - 1
                                    If j <= lLeftPos Then Exit While
                                End While
                            Case wfEnumCollectionSortType.NumberSort
                                While (colData(j).cProp(sField) > oCenterObj.cProp(sField))
                                    j = j - 1
                                    If j <= lLeftPos Then Exit While
                                End While
                            Case wfEnumCollectionSortType.DateSort
                                While (colData(j).dtProp(sField) > oCenterObj.dtProp(sField))
                                    j = j - 1
                                    If j <= lLeftPos Then Exit While
                                End While
                        End Select
                    Case wfEnumCollectionSortDirection.Descending
                        Select Case lSortType
                            Case wfEnumCollectionSortType.StringSort
                                While (colData(i).sProp(sField) > oCenterObj.sProp(sField))
                                    i = i + 1
                                    If i >= lRightPos Then Exit While
                                End While
                            Case wfEnumCollectionSortType.IntSort
                                While (colData(i).lProp(sField) > oCenterObj.lProp(sField))
                                    i = i + 1
                                    If i >= lRightPos Then Exit While
                                End While
                            Case wfEnumCollectionSortType.NumberSort
                                While (colData(i).cProp(sField) > oCenterObj.cProp(sField))
                                    i = i + 1
                                    If i >= lRightPos Then Exit While
                                End While
                            Case wfEnumCollectionSortType.DateSort
                                While (colData(i).dtProp(sField) > oCenterObj.dtProp(sField))
                                    i = i + 1
                                    If i >= lRightPos Then Exit While
                                End While
                        End Select
                        Select Case lSortType
                            Case wfEnumCollectionSortType.StringSort
                                While (colData(j).sProp(sField) < oCenterObj.sProp(sField))
                                    j = j - 1
                                    If j <= lLeftPos Then Exit While
                                End While
                            Case wfEnumCollectionSortType.IntSort
                                While (colData(j).lProp(sField) < oCenterObj.lProp(sField))
                                    j = j - 1
                                    If j <= lLeftPos Then Exit While
                                End While
                            Case wfEnumCollectionSortType.NumberSort
                                While (colData(j).cProp(sField) < oCenterObj.cProp(sField))
                                    j = j - 1
                                    If j <= lLeftPos Then Exit While
                                End While
                            Case wfEnumCollectionSortType.DateSort
                                While (colData(j).dtProp(sField) < oCenterObj.dtProp(sField))
                                    j = j - 1
                                    If j <= lLeftPos Then Exit While
                                End While
                        End Select
                End Select

                If (i <= j) Then
                    oTmpObj = colData(i)
                    ' Collection has no swap. The fourth argument is After, so the j item is
                    ' inserted after i and the old i item removed, then oTmpObj is inserted after
                    ' j and the old j item removed; this leaves the two elements exchanged without
                    ' shifting anything else.
                    colData.Add(colData(j), , , i)
                    colData.Remove(i)
                    colData.Add(oTmpObj, , , j)
                    colData.Remove(j)
                    i = i + 1
                    j = j - 1
                End If
            End While

            ' Recurses into the two partitions that remain once i and j have crossed; elements
            ' between j and i are already in place.
            If (lLeftPos < j) Then
                gbCollectionSort(colData, sField, lSortType, lSortDirection, lLeftPos, j)
            End If
            If (i < lRightPos) Then
                gbCollectionSort(colData, sField, lSortType, lSortDirection, i, lRightPos)
            End If
            gbCollectionSort = True
        End If
    End Function

    ''' <summary>
    ''' Returns the new GUID in its default hyphenated text form.
    ''' </summary>
    Public Shared Function gsGetGUID() As String
        Return System.Guid.NewGuid.ToString()
    End Function

End Class

''' <summary>
''' Accumulates strings and raw bytes into a single in-memory byte buffer in the order they are
''' written.
''' </summary>
Public Class BinMemoryStream
    Dim moStream As System.IO.MemoryStream

    Public Sub New()
        moStream = New System.IO.MemoryStream
    End Sub

    ''' <summary>
    ''' Strings are stored as Windows-1252 bytes by default, or as ASCII when bASCII is set, where
    ''' characters outside ASCII are replaced with "?".
    ''' </summary>
    Public Sub Write(sVal As String, Optional bASCII As Boolean = False)
        Dim abyVal() As Byte
        If bASCII Then
            Dim enc As ASCIIEncoding = New System.Text.ASCIIEncoding
            abyVal = enc.GetBytes(sVal)
        Else
            abyVal = System.Text.Encoding.GetEncoding(1252).GetBytes(sVal)
        End If
        moStream.Write(abyVal, 0, abyVal.Length)
    End Sub

    Public Sub Write(abyVal() As Byte)
        moStream.Write(abyVal, 0, abyVal.Length)
    End Sub

    ''' <summary>
    ''' Returns a copy of everything written so far; later writes do not change an array already
    ''' returned.
    ''' </summary>
    Public Function ToArray() As Byte()
        Return moStream.ToArray
    End Function

    Public Sub Close()
        moStream.Close()
    End Sub
End Class
