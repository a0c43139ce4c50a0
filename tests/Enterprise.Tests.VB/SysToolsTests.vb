Imports System.Globalization
Imports System.Net
Imports System.Threading
Imports Xunit
Imports dorrador.Sys.Tools
Imports RM = dorrador.Sys.Tools.DataTypeFunctions.wfEnumRoundMode

' 003 dorrador.Sys.Tools, run in the German culture the program is written for.
Public Class SysToolsTests
    Implements IDisposable

    ''' <summary>
    ''' Field initializers run before the constructor body, so this holds the thread's culture from
    ''' before the switch to de-DE.
    ''' </summary>
    Private ReadOnly moCulture As CultureInfo = Thread.CurrentThread.CurrentCulture

    Public Sub New()
        ' xUnit builds a new instance for each test, so every test runs with comma decimals and
        ' dot thousands separators.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit calls Dispose after each test, which puts the saved culture back for later work on
        ' the thread.
        Thread.CurrentThread.CurrentCulture = moCulture
    End Sub

    ' --- StringFunctions ---

    <Fact>
    Public Sub StringHelpersCutFindReplaceAndParse()
        ' Positions are 1-based: start 2 and length 2 of "abcd" give "bc".
        Assert.Equal("bc", StringFunctions.Mid("abcd", 2, 2))
        Assert.Equal("cd", StringFunctions.Right("abcd", 2))
        ' With False the search ignores case, so "cd" is found at position 3 of "abCd".
        Assert.Equal(3, StringFunctions.InStr(1, "abCd", "cd", False))
        ' The case-insensitive Replace changes both lower-case a's for the pattern "A" and leaves
        ' the B alone.
        Assert.Equal("xBx", StringFunctions.Replace("aBa", "A", "x", False))
        ' Only the first match is replaced, so the second "a" stays.
        Assert.Equal("b-a", StringFunctions.ReplaceFirst("a-a", "a", "b"))
        ' gsParse returns the third field, cut at a delimiter of several characters.
        Assert.Equal("c", StringFunctions.gsParse("a$;$b$;$c", 3, "$;$"))
        ' Setting field 3 of a one-field string pads it with an empty second field, joined by ";"
        ' here.
        Assert.Equal("a;;X", StringFunctions.gsSetParseParameter("a", 3, "X"))
        ' Tags are dropped and the &amp; entity is turned back into "&".
        Assert.Equal("Hi & du", StringFunctions.gsConvertHTML2Plain("<html><body><p>Hi &amp; du</p></body></html>"))
        ' Text with umlauts and the euro sign must come back unchanged after encrypting and
        ' decrypting.
        Assert.Equal("Grüße 1€", StringFunctions.gsDecryptString(StringFunctions.gsEncryptString("Grüße 1€")))
    End Sub

    <Theory>
    <InlineData("a$;$b", "$;$")>
    <InlineData("a\b", "\")>
    <InlineData("a.b", ".")>
    <InlineData("a+b", "+")>
    <InlineData("a|b", "|")>
    <InlineData("a(b", "(")>
    <InlineData("a[b", "[")>
    Public Sub SplitTakesRegexCharactersLiterally(sValue As String, sDelimiter As String)
        ' Each delimiter holds a character with a meaning in regular expressions; Split must cut
        ' at it as plain text and give exactly two parts.
        Assert.Equal({"a", "b"}, StringFunctions.Split(sValue, sDelimiter))
    End Sub

    ' --- DataTypeFunctions: conversions, formatting, rounding, date math ---

    <Fact>
    Public Sub ConversionsReadNumbersDatesAndFlags()
        ' glCInt reads the leading digits, so "12abc" gives 12, gives 0 for a number beyond
        ' Integer range, and turns True into -1.
        Assert.Equal(12, DataTypeFunctions.glCInt("12abc"))
        Assert.Equal(0, DataTypeFunctions.glCInt("3000000000"))
        Assert.Equal(-1, DataTypeFunctions.glCInt(True))
        ' In de-DE the dot groups thousands and the comma marks decimals; Val also ignores the
        ' trailing currency text.
        Assert.Equal(1234.5D, DataTypeFunctions.gcCCur("1.234,5"))
        Assert.Equal(1234.56, DataTypeFunctions.Val("1.234,56 EUR"))
        ' "ON" counts as true, while text that is no flag gives False instead of an error.
        Assert.True(DataTypeFunctions.gbCBool("ON"))
        Assert.False(DataTypeFunctions.gbCBool("abc"))
        ' gsCStr must write small decimals out in full, with the culture's comma, and not in
        ' exponent form.
        Assert.Equal("0,000001", DataTypeFunctions.gsCStr(0.000001D))
        ' gdtCDate reads German day.month.year, gsDate2Str turns that into yyyyMMdd, and
        ' gdtStr2Date reads that form back.
        Assert.Equal(#12/31/2024#, DataTypeFunctions.gdtCDate("31.12.2024"))
        Assert.Equal("20241231", DataTypeFunctions.gsDate2Str("31.12.2024"))
        Assert.Equal(#12/31/2024#, DataTypeFunctions.gdtStr2Date("20241231"))
        ' Four digits read as hours and minutes on day one of year one; "975" gives dtNull instead
        ' of a time.
        Assert.Equal(New DateTime(1, 1, 1, 14, 30, 0), DataTypeFunctions.gdtTime("1430"))
        Assert.Equal(DataTypeFunctions.dtNull, DataTypeFunctions.gdtTime("975"))
    End Sub

    <Fact>
    Public Sub NumbersAndDatesAreFormattedInTheCulture()
        ' Numbers are rounded to the given places and grouped in the culture, also from a string:
        ' "1234,5" with 0 places gives "1.235".
        Assert.Equal("1.234,50", DataTypeFunctions.gsFormatNumber(1234.5D, 2))
        Assert.Equal("1.235", DataTypeFunctions.gsFormatNumber("1234,5", 0))
        Assert.Equal("1.234,00", Extensions.gsFormatNumber(1234, 2))
        ' For the same date: day and month without padding and with a trailing dot, padded with a
        ' two-digit year, and for this midnight value the date alone.
        Assert.Equal("6.1.", DataTypeFunctions.gsFormatDate(#1/6/2024#, DataTypeFunctions.wfEnumDateFormats.wfDateFormatDateDayMonth))
        Assert.Equal("06.01.24", DataTypeFunctions.gsFormatDate(#1/6/2024#, DataTypeFunctions.wfEnumDateFormats.wfDateFormatDateDayMonthShortYear))
        Assert.Equal("06.01.2024", DataTypeFunctions.gsFormatDate(#1/6/2024#, DataTypeFunctions.wfEnumDateFormats.wfDateFormatDateTimeOptional))
        ' dtNull formats as an empty string.
        Assert.Equal("", DataTypeFunctions.gsFormatDate(DataTypeFunctions.dtNull))
    End Sub

    <Theory>
    <InlineData(1.285, RM.wfRoundModeNormal, 1.29)>
    <InlineData(-1.285, RM.wfRoundModeBusiness, -1.29)>
    <InlineData(1.284, RM.wfRoundModeBusiness, 1.28)>
    <InlineData(1.201, RM.wfRoundModeUp, 1.21)>
    <InlineData(-1.209, RM.wfRoundModeDown, -1.2)>
    Public Sub RoundModesToTwoPlaces(dValue As Double, nMode As RM, dExpected As Double)
        ' The values come as Double and are turned into Decimal before rounding. Normal rounds
        ' 1.285 up to 1.29, Business rounds the half of -1.285 away from zero to -1.29 and 1.284
        ' down to 1.28, Up takes 1.201 to 1.21, and Down takes -1.209 toward zero to -1.2.
        Assert.Equal(CDec(dExpected), DataTypeFunctions.gcRound(CDec(dValue), 2, nMode))
    End Sub

    <Theory>
    <InlineData("d", 1.5, "2024-02-01T12:00:00")>
    <InlineData("m", 1, "2024-02-29T00:00:00")>
    <InlineData("q", 1, "2024-04-30T00:00:00")>
    <InlineData("ww", 2, "2024-02-14T00:00:00")>
    <InlineData("n", 90, "2024-01-31T01:30:00")>
    Public Sub DateAddIntervals(sInterval As String, dNumber As Double, sExpected As String)
        ' From 31 January 2024: 1.5 days add 36 hours (noon on 1 February), a month ends on 29
        ' February of the leap year, a quarter gives 30 April, "ww" 2 adds 14 days, and 90 of "n"
        ' add 90 minutes.
        Assert.Equal(Date.Parse(sExpected, CultureInfo.InvariantCulture), DataTypeFunctions.DateAdd(sInterval, dNumber, #1/31/2024#))
    End Sub

    <Fact>
    Public Sub DateAddAndDateDiffRejectUnknownIntervals()
        ' An unknown interval letter throws wfSysException in both DateAdd and DateDiff.
        Assert.Throws(Of wfSysException)(Function() DataTypeFunctions.DateAdd("x", 1, Date.Today))
        Assert.Throws(Of wfSysException)(Function() DataTypeFunctions.DateDiff("x", Date.Today, Date.Today))
    End Sub

    <Theory>
    <InlineData("q", "2024-03-15", "2024-04-01", 1)>
    <InlineData("m", "2024-01-31", "2024-02-01", 1)>
    <InlineData("mm", "2024-01-31", "2024-02-29", 0)>
    <InlineData("ww", "2024-01-07", "2024-01-08", 1)>
    <InlineData("yyyy", "2023-12-31", "2024-01-01", 1)>
    <InlineData("d", "2024-01-02", "2024-01-01", -1)>
    Public Sub DateDiffCountsBoundaries(sInterval As String, sFrom As String, sTo As String, lExpected As Integer)
        ' DateDiff counts boundaries crossed, not full spans: 15 March to 1 April crosses one
        ' quarter, 31 January to 1 February one month, and 31 December to 1 January one year; 7
        ' January 2024 is a Sunday and 8 January a Monday, so "ww" giving 1 shows weeks counted
        ' from Monday; "mm" gives 0 from 31 January to 29 February; "d" is negative when the end
        ' lies before the start.
        Assert.Equal(lExpected, DataTypeFunctions.DateDiff(sInterval, Date.Parse(sFrom, CultureInfo.InvariantCulture), Date.Parse(sTo, CultureInfo.InvariantCulture)))
    End Sub

    <Fact>
    Public Sub CalendarWeeksFollowIsoAcrossNewYear()
        ' 30 December 2024, a Monday, belongs to week 1 of 2025, and 1 January 2021, a Friday, to
        ' week 53 of 2020; gdtWeekToDate returns the week's Monday, also from "KW 01/21" with a
        ' two-digit year.
        Assert.Equal("01 / 2025", DataTypeFunctions.gsDateToWeek(#12/30/2024#, 4))
        Assert.Equal("53 / 2020", DataTypeFunctions.gsDateToWeek(#1/1/2021#, 4))
        Assert.Equal(#12/30/2024#, DataTypeFunctions.gdtWeekToDate("01 / 2025"))
        Assert.Equal(#1/4/2021#, DataTypeFunctions.gdtWeekToDate("KW 01/21"))
    End Sub

    <Fact>
    Public Sub CalcDateReadsShortInput()
        ' Six digits read as day, month and two-digit year; a signed number counts days from
        ' today; "31.4" rolls over to 1 May of this year; month 13 gives dtNull.
        Assert.Equal(#3/15/2024#, DataTypeFunctions.gdtCalcDate("150324"))
        Assert.Equal(Date.Today.AddDays(-2), DataTypeFunctions.gdtCalcDate("-2"))
        Assert.Equal(New Date(Date.Today.Year, 5, 1), DataTypeFunctions.gdtCalcDate("31.4"))
        Assert.Equal(DataTypeFunctions.dtNull, DataTypeFunctions.gdtCalcDate("1.13.2024"))
    End Sub

    ' --- Collection ---

    <Fact>
    Public Sub CollectionKeepsOrderAndFindsByKeyOrIndex()
        ' Keys are compared ignoring case and indexes start at 0; lAfter:=0 puts "b" behind the
        ' item at index 0, giving a, b, c before "c" is removed.
        Dim col As New Collection()
        col.Add("a", "KeyA")
        col.Add("c", "KeyC")
        col.Add("b", "KeyB", lAfter:=0)
        col.Remove("keyc")
        Assert.Equal(2, col.Count())
        Assert.Equal("b", col("KEYB"))
        Assert.Equal("a", col(0))
        Assert.Equal({"a", "b"}, col.Cast(Of String)().ToArray())
        ' With False as second argument a missing key returns Nothing instead of throwing.
        Assert.Null(col("missing", False))
    End Sub

    <Fact>
    Public Sub CollectionRejectsDuplicateKeysAndBadAccess()
        Dim col As New Collection()
        ' Each bad access throws wfSysException: any index on an empty collection, a key differing
        ' only in case, index 1 or -1 with one item, and a missing key.
        Assert.Throws(Of wfSysException)(Function() col(0))
        col.Add(1, "K")
        Assert.Throws(Of wfSysException)(Sub() col.Add(2, "k"))
        Assert.Throws(Of wfSysException)(Function() col(1))
        Assert.Throws(Of wfSysException)(Function() col(-1))
        Assert.Throws(Of wfSysException)(Function() col("missing"))
        ' With True as the last argument the duplicate key "k" is accepted, and the count rises to
        ' 2.
        col.Add(2, "k", -1, -1, True)
        Assert.Equal(2, col.Count())
    End Sub

    <Theory>
    <InlineData(wfEnumCollectionSortType.IntSort, wfEnumCollectionSortDirection.Ascending, "1,2,3,5,5,8,9")>
    <InlineData(wfEnumCollectionSortType.StringSort, wfEnumCollectionSortDirection.Descending, "9,8,5,5,3,2,1")>
    Public Sub CollectionSortOrdersDynamicObjects(nType As wfEnumCollectionSortType, nDirection As wfEnumCollectionSortDirection, sExpected As String)
        Dim col As New Collection()
        ' The values are single digits, so string order and number order agree; the two 5s must
        ' both stay.
        For Each l In {5, 3, 9, 1, 5, 8, 2}
            Dim o As New DynamicObject()
            o.Prop("n") = l
            col.Add(o)
        Next
        ' Sorts the collection by each object's "n" property, as integer or as string, in the
        ' given direction.
        BasicFunctions.gbCollectionSort(col, "n", nType, nDirection)
        Assert.Equal(sExpected, String.Join(",", col.Cast(Of DynamicObject)().Select(Function(o) o.sProp("n"))))
    End Sub

    <Fact>
    Public Sub ArraysAreOrderedInPlace()
        Dim asValues() As String = {"b", "C", "a"}
        Dim alValues() As Integer = {3, 1, 2}
        ' Both arrays are ordered in place; the string order ignores case, so "C" ends up after
        ' "b".
        BasicFunctions.gbOrderStringArray(asValues)
        BasicFunctions.gbOrderIntegerArray(alValues)
        Assert.Equal({"a", "b", "C"}, asValues)
        Assert.Equal({1, 2, 3}, alValues)
    End Sub

    <Fact>
    Public Sub IntegerArrayKeepsNegativeNumbers()
        Dim alValues() As Integer = {3, -1, 2}
        ' Negative numbers must stay in the array and come first.
        BasicFunctions.gbOrderIntegerArray(alValues)
        Assert.Equal({-1, 2, 3}, alValues)
    End Sub

    ' --- DynamicObject ---

    <Fact>
    Public Sub DynamicObjectLoadsXmlAndWritesJson()
        Dim o As New DynamicObject()
        ' gbNew turns each child element into a property, found later ignoring case ("name" reads
        ' Name); "Wahr" reads as True through bProp.
        Assert.True(o.gbNew("<r><Name>Anna</Name><Qty>3</Qty><Active>Wahr</Active></r>"))
        Dim oInner As New DynamicObject()
        oInner.Prop("x") = 1
        o.Prop("inner") = oInner
        Assert.Equal("Anna", o.sProp("name"))
        Assert.Equal(3, o.lProp("Qty"))
        Assert.True(o.bProp("Active"))
        ' Values loaded from XML stay strings in the JSON ("3"), a number set in code stays a
        ' number, a nested object becomes a nested JSON object, and properties keep their
        ' insertion order.
        Assert.Equal("{""Name"":""Anna"",""Qty"":""3"",""Active"":""Wahr"",""inner"":{""x"":1}}", o.gsGetJSONString())
        ' The JSON parses back into a dictionary with the same values.
        Dim oBack = DataTypeFunctions.goParseJSONString(Of Dictionary(Of String, Object))(o.gsGetJSONString())
        Assert.Equal("Anna", oBack("Name"))
    End Sub

    <Fact>
    Public Sub DynamicObjectTypedGettersFallBack()
        Dim o As New DynamicObject()
        o.Prop("flag") = "True"
        o.Prop("text") = "abc"
        ' "TEXT" replaces the property "text" instead of adding one, so the count stays 2.
        o.Prop("TEXT") = "xyz"
        Assert.Equal(2, o.lPropertyCount)
        ' lProp turns "True" into -1; cProp gives 0 for text that is no number, and only with True
        ' as third argument falls back to the default 5; a missing property gives its default 7.
        Assert.Equal(-1, o.lProp("flag"))
        Assert.Equal(0D, o.cProp("text", 5D))
        Assert.Equal(5D, o.cProp("text", 5D, True))
        Assert.Equal(7, o.lProp("missing", 7))
        ' A malformed document makes gbNew return False and leaves no properties, not even those
        ' set before.
        Assert.False(o.gbNew("<r><unclosed></r>"))
        Assert.Equal(0, o.lPropertyCount)
        ' With bRaiseError set, reading a missing property throws instead of returning a default.
        o.bRaiseError = True
        Assert.Throws(Of Exception)(Function() o.vntProp("missing"))
    End Sub

    <Fact>
    Public Sub DynamicObjectTimePropReadsTimesAndEmptyElements()
        Dim o As New DynamicObject()
        Assert.True(o.gbNew("<r><From>09:15</From><To></To></r>"))
        ' "09:15" is read as a time of day; an empty element gives Date.MinValue.
        Assert.Equal(New TimeSpan(9, 15, 0), o.dtTimeProp("From").TimeOfDay)
        Assert.Equal(Date.MinValue, o.dtTimeProp("To"))
    End Sub

    ' --- RegistryFunctions (Mono's registry store) ---

    <Fact>
    Public Sub RegistryOptionsAreWrittenAndReadBack()
        ' A new root per run under the current user's key keeps runs from sharing values; Finally
        ' deletes the whole tree, and False keeps that from throwing when it is missing.
        Dim sRoot As String = "Software\EnterpriseTests" & Guid.NewGuid().ToString("N")
        Dim sKey As String = sRoot & "\"
        Try
            ' The subkey path may use "/" or "\": the value is written with one and read back with
            ' the other.
            Assert.True(RegistryFunctions.gbSetRegistryValueString("Options/Db", "SysDBName", "erp", sKey:=sKey))
            Assert.True(RegistryFunctions.gbSetRegistryValueLong("Options", "MaxPoolSize", 25, sKey:=sKey))
            Dim sValue As String = Nothing, lValue As Integer
            Assert.True(RegistryFunctions.gbGetRegistryValueString("Options\Db", "SysDBName", sValue, sKey:=sKey))
            Assert.Equal("erp", sValue)
            Assert.True(RegistryFunctions.gbGetRegistryValueLong("Options", "MaxPoolSize", lValue, sKey:=sKey))
            Assert.Equal(25, lValue)
            Assert.Equal(25, RegistryFunctions.gvntGetRegistryValue("Options", "MaxPoolSize", sKey:=sKey))
            ' A missing value makes the read return False and sets the output to "".
            Assert.False(RegistryFunctions.gbGetRegistryValueString("Options", "Nothing", sValue, sKey:=sKey))
            Assert.Equal("", sValue)
            ' For a missing key gvntGetRegistryValue gives "" when bString is True and 0
            ' otherwise.
            Assert.Equal("", RegistryFunctions.gvntGetRegistryValue("NoSuchKey", "X", sKey:=sKey, bString:=True))
            Assert.Equal(0, RegistryFunctions.gvntGetRegistryValue("NoSuchKey", "X", sKey:=sKey))
        Finally
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(sRoot, False)
        End Try
    End Sub

    ' --- Cryptography and encryption ---

    <Fact>
    Public Sub Md5HashIsVerifiedIgnoringCase()
        ' The hash is written as lower-case hex, while the check compares hex strings ignoring
        ' case.
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", CryptographyFunctions.gsGetMd5Hash("abc"))
        Assert.True(CryptographyFunctions.gbVerifyMd5Hash("abc", "900150983CD24FB0D6963F7D28E17F72"))
        Assert.False(CryptographyFunctions.gbVerifyMd5Hash("abd", "900150983cd24fb0d6963f7d28e17f72"))
    End Sub

    <Theory>
    <InlineData("Geheim 123", "key")>
    <InlineData("Grüße ~€", "")>
    Public Sub EncryptDecryptRoundTrip(sPlain As String, sKey As String)
        Dim sCrypted As String = BasicFunctions.gsEncrypt(sPlain, sKey)
        ' The result is upper-case hex pairs; decrypting with another key gives different text,
        ' and an empty key must round-trip as well.
        Assert.Matches("^([0-9A-F]{2})+$", sCrypted)
        Assert.NotEqual(sPlain, BasicFunctions.gsDecrypt(sCrypted, "other"))
        Assert.Equal(sPlain, BasicFunctions.gsDecrypt(sCrypted, sKey))
    End Sub

    ' --- gsWebRequest against a listener on 127.0.0.1 ---

    Private Shared Function mlFreePort() As Integer
        ' Port 0 lets the operating system pick a free port, which is read back and released for
        ' the HttpListener.
        Dim oTcp As New Sockets.TcpListener(IPAddress.Loopback, 0)
        oTcp.Start()
        Dim lPort As Integer = CType(oTcp.LocalEndpoint, IPEndPoint).Port
        oTcp.Stop()
        Return lPort
    End Function

    <Fact>
    Public Sub WebRequestGetsAndPostsToALocalListener()
        Dim sUrl As String = "http://127.0.0.1:" & mlFreePort() & "/"
        Using oListener As New HttpListener()
            oListener.Prefixes.Add(sUrl)
            oListener.Start()
            Dim sSeen As String = ""
            ' The server task answers two requests, records each method and path, and replies with
            ' ISO-8859-1 bytes.
            Dim oServer = Task.Run(Sub()
                                       For i = 1 To 2
                                           Dim oCtx = oListener.GetContext()
                                           sSeen &= oCtx.Request.HttpMethod & " " & oCtx.Request.Url.PathAndQuery & ";"
                                           Dim ab() As Byte = Text.Encoding.GetEncoding("ISO-8859-1").GetBytes("Grüße")
                                           oCtx.Response.OutputStream.Write(ab, 0, ab.Length)
                                           oCtx.Response.Close()
                                       Next
                                   End Sub)
            ' Empty post data sends a GET and non-empty data a POST; decoding the reply with the
            ' given charset keeps the umlauts.
            Assert.Equal("Grüße", BasicFunctions.gsWebRequest(sUrl & "feed?x=1", 5000, "", "ISO-8859-1"))
            Assert.Equal("Grüße", BasicFunctions.gsWebRequest(sUrl, 5000, "a=1", "ISO-8859-1"))
            ' Waiting for the server task makes sure both requests were recorded before sSeen is
            ' read.
            Assert.True(oServer.Wait(5000))
            Assert.Equal("GET /feed?x=1;POST /;", sSeen)
        End Using
    End Sub

    <Fact>
    Public Sub WebRequestPostsFormDataAsUtf8()
        Dim sUrl As String = "http://127.0.0.1:" & mlFreePort() & "/"
        Using oListener As New HttpListener()
            oListener.Prefixes.Add(sUrl)
            oListener.Start()
            Dim sBody As String = ""
            Dim oServer = Task.Run(Sub()
                                       Dim oCtx = oListener.GetContext()
                                       sBody = New IO.StreamReader(oCtx.Request.InputStream, Text.Encoding.UTF8).ReadToEnd()
                                       oCtx.Response.Close()
                                   End Sub)
            ' Without a charset argument the form data must arrive as sent, read here as UTF-8.
            BasicFunctions.gsWebRequest(sUrl, 5000, "a=1&b=x")
            Assert.True(oServer.Wait(5000))
            Assert.Equal("a=1&b=x", sBody)
        End Using
    End Sub

    <Fact>
    Public Sub WebRequestTimesOutWhenNoAnswerComes()
        Dim sUrl As String = "http://127.0.0.1:" & mlFreePort() & "/"
        Using oListener As New HttpListener()
            oListener.Prefixes.Add(sUrl)
            oListener.Start()
            ' Nothing takes the request from the listener, so no answer comes; the 300 ms timeout
            ' must throw WebException well inside five seconds.
            Dim oWatch = Stopwatch.StartNew()
            Assert.Throws(Of WebException)(Function() BasicFunctions.gsWebRequest(sUrl, 300))
            Assert.True(oWatch.ElapsedMilliseconds < 5000)
        End Using
    End Sub
End Class
