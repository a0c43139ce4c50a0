Option Strict Off
Option Explicit On 

Imports System.ComponentModel
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools


Partial Public Class DataFunctions
    'some fields for calculation of page breaks and row heights

    ' new parameters here:
    Private Function msExecuteSQL(ByVal sText As String) As String
        'Attention Simply Loops to all SQL statements and takes the first
        Dim lPos As Integer
        ' The text between the first two "§" markers is read as "fields;table;where[;separator]",
        ' run as a SELECT, and replaced by the joined results; later markers are handled by
        ' recursion on the remaining text.
        Dim lPos2 As Integer
        Dim lLen As Integer
        Dim sSQL As String
        Dim sResults As String = ""
        Dim oRs As Recordset = Nothing
        Dim lIndex As Integer
        Dim sSelectSQL As String
        lPos = InStr(1, sText, "§")
        If lPos = 0 Then
            msExecuteSQL = sText
            Exit Function
        End If
        lPos2 = InStr(lPos + 1, sText, "§")
        lLen = lPos2 - lPos
        If lLen > 0 Then
            ' The span is left as plain text unless mlCountChar finds at least two ";" in it; a
            ' missing closing marker makes lLen negative and has the same result.
            If mlCountChar(Mid$(sText, lPos + 1, lLen), ";", True) < 2 Then
                lPos2 = 0
            End If
        End If
        If lPos2 = 0 Then
            msExecuteSQL = sText
            Exit Function
        End If

        ' The markers are excluded. For "A§Name;tdX;ID=1§B", lPos=2 and lPos2=16, so Mid takes the
        ' 13 characters from position 3.
        sSQL = Mid$(sText, lPos + 1, lPos2 - lPos - 1)
        'Propably To avoid Errors
        On Error Resume Next
        sSQL = Replace(sSQL, """", "'", True)
        sSQL = Replace(sSQL, "&nbsp;", " ", False)
        ' mbDecodeSQL is a field that nothing in this file sets back to True, so once it is
        ' cleared it stays off for later markers and for the recursive calls.
        If Not SysOptions.bInhouse(Me.moClientInfo.sAppName) Then
            If InStr(1, sSQL, "wfGlobal", False) > 0 Then
                mbDecodeSQL = False
            End If
        End If

        Dim sDBLess As String
        ' The current database name is removed before the "wfUser" search, so a database name
        ' containing that text does not clear the flag.
        sDBLess = Replace(sSQL, moClientInfo.oClientProperties.sCurrentDatabase, "", True)
        If InStr(1, sDBLess, "wfUser", False) > 0 Then
            mbDecodeSQL = False
        End If
        'avoid damaging DB CommandTexts in design
        If InStr(1, sSQL, "DELETE ", False) > 0 Or InStr(1, sSQL, "INSERT ", False) > 0 Then
            mbDecodeSQL = False
        End If
        If InStr(1, sSQL, " sys.databases", False) > 0 Or InStr(1, sSQL, "DROP ", False) > 0 Or InStr(1, sSQL, "TRUNCATE ", False) > 0 Then
            mbDecodeSQL = False
        End If

        ' Removing "amp;" first turns "&amp;lt;" into "&lt;", which the next line then turns into
        ' "<".
        sSQL = Replace(sSQL, "amp;", "", True)
        sSQL = Replace(sSQL, "&lt;", "<", True)
        sSQL = Replace(sSQL, "&gt;", ">", True)
        sSQL = Replace(sSQL, "&nbsp;", " ", True)

        Dim sSQLParts() As String
        Dim sSeparator As String
        ' Appending ";;;" gives at least four parts, so indexes 0 to 3 exist even when no
        ' separator is given. An empty separator defaults to ",", and "[EMPTY]" means the values
        ' are joined with nothing.
        sSQLParts = StringFunctions.Split(sSQL & ";;;", ";")
        sSeparator = sSQLParts(3)
        If sSeparator = "" Then sSeparator = ","
        If sSeparator = "[EMPTY]" Then sSeparator = ""
        'generates the SQL statement from the parameters
        sSelectSQL = "SELECT " & sSQLParts(0) & " FROM " & moClientInfo.oClientProperties.sCurrentDatabase & ".." & sSQLParts(1) & " WHERE " & sSQLParts(2)
        'createrecordset
        If mbDecodeSQL Then
            ' On Error Resume Next is still active here, so a failed query leaves oRs as Nothing.
            ' For SmartReports, the error text is then stored as a client value.
            oRs = DataMethods.grsGetDBRecordsetDirect(moClientInfo, sSelectSQL)
            If oRs Is Nothing Then
                If gsDataSourceType = "SmartReports" Then
                    ClientValues.gbSetClientValue(moClientInfo, "SmartReoportDCError", Err.Description)
                End If
            End If
        End If
        'initialize the recordeset
        'loops to all records and writes the values to the string
        On Error GoTo 0
        ' Every field of every row is joined with the same separator, so rows and columns are not
        ' told apart. Two rows of two fields with "," give "a,b,c,d".
        If Not oRs Is Nothing Then
            Do While Not oRs.EOF
                For lIndex = 0 To oRs.Fields.Count() - 1
                    sResults = sResults & IIf(sResults <> "", sSeparator, "") & oRs.Fields(lIndex).sValue
                Next
                oRs.MoveNext()
            Loop
            'closes the recordset
            oRs.Close()
        End If

        'if there are more characters in the Text they will be concateneted to the output
        If Len(sText) > lPos2 Then
            ' The marker span is replaced by the results, and any text after the closing marker is
            ' processed again for further markers.
            msExecuteSQL = Mid$(sText, 1, lPos - 1) & sResults & msExecuteSQL(Mid$(sText, lPos2 + 1))
        Else
            msExecuteSQL = Mid$(sText, 1, lPos - 1) & sResults
        End If
    End Function
    ''' <summary>
    ''' A "|Name=Value|" marker sets a layout or debug field of this class and is removed from the
    ''' text. An unrecognised or malformed marker returns the whole text unchanged, including any
    ''' later markers.
    ''' </summary>
    Private Function msSearchGlobalParams(ByVal sText As String) As String
        'Attention Simply Loops to all SQL statements and takes the first
        Dim lPos As Integer
        Dim lPos2 As Integer
        Dim sResults As String = ""
        Dim sSQL As String
        Dim sParam As String
        Dim sValue As String

        lPos = InStr(1, sText, "|")
        If lPos = 0 Then
            msSearchGlobalParams = sText
            Exit Function
        End If

        lPos2 = InStr(lPos + 1, sText, "|")
        If lPos2 = 0 Then
            msSearchGlobalParams = sText
            Exit Function
        End If

        sSQL = Mid$(sText, lPos + 1, lPos2 - lPos - 1)


        'Propably To avoid Errors
        On Error Resume Next

        sSQL = Replace(sSQL, """", "'", True)


        ' A span without "=" returns the text unchanged, so later markers are not processed
        ' either.
        If InStr(1, sSQL, "=", vbTextCompare) = 0 Then
            msSearchGlobalParams = sText
            Exit Function
        End If

        sSQL = Replace(sSQL, "&nbsp;", "", False)
        ' Only the part after the first "=" is used as the value, so "A=B=C" sets A to "B".
        sParam = StringFunctions.Split(sSQL, "=")(0)
        sValue = StringFunctions.Split(sSQL, "=")(1)

        If sParam = "" Or sValue = "" Then
            msSearchGlobalParams = sText
            Exit Function
        End If

        ' When mbDecodeGlobalValues is off, a well-formed marker is still removed from the text,
        ' but no field is set.
        If mbDecodeGlobalValues Then
            Select Case sParam
                Case "AutoPB"
                    mbUseAutoPB = gbCBool(sValue)
                Case "PBFactor"
                    ' Commas become dots before conversion, so "1,5" is read as 1.5.
                    mnToleranceFactor = myVal(Replace(sValue, ",", ".", True))
                Case "BRFactor"
                    mnBRToleranceFactor = myVal(Replace(sValue, ",", ".", True))
                Case "DefaultFontHeight"
                    msFormSTDFontSize = sValue
                Case "FontFamily"
                    msFormFontFamily = sValue
                Case "CharWidth"
                    nCharWith = myVal(sValue)
                Case "CharRowHeigth"
                    nCharRowHeight = myVal(sValue)
                Case "PBBlockCalc"
                    mbPBBlockCalc = gbCBool(sValue)
                Case "FooterPB"
                    mbFooterPB = gbCBool(sValue)
                Case "HeaderPB"
                    mbHeaderPB = gbCBool(sValue)
                Case "ReplaceCHR32"
                    mbReplaceCHR32 = gbCBool(sValue)
                Case "HeightCalcWithTR"
                    mbHeightCalcWithTR = gbCBool(sValue)
                Case "MinOneRow"
                    mbMinOneRow = gbCBool(sValue)
                Case "HeightCalcWithDiv"
                    mbHeightCalcWithDiv = gbCBool(sValue)
                Case "UseAlternateDivCount"
                    mbUseAlternateDivCount = gbCBool(sValue)
                Case "BrowserHeightCalc"
                    mbBrowserHeightCalc = gbCBool(sValue)
                Case "PdfHeightCalc"
                    mbPdfHeightCalc = gbCBool(sValue)
                ' "Debug" turns on custom debugging as well, while "CustomDebug" sets only
                ' mbCustomDebug.
                Case "Debug"
                    mbDebug = gbCBool(sValue)
                    mbCustomDebug = gbCBool(sValue)
                Case "CustomDebug"
                    mbCustomDebug = gbCBool(sValue)
                Case "FirstPageStartHeight"
                    mdFirstPageStartHeight = gdCDbl(sValue)
                Case "LittleCharTolerance"
                    mlLittleCharTolerance = glCInt(sValue)
                Case "CalcUserText"
                    mbCalcUserText = gbCBool(sValue)
                Case "ForceIE6PB"
                    mbForceIE6PB = gbCBool(sValue)
                ' An unknown name keeps this marker and all text after it unchanged.
                Case Else
                    msSearchGlobalParams = sText
                    Exit Function
            End Select
        Else
            'ingore it
        End If

        'if there are more characters in the Text they will be concateneted to the output
        If Len(sText) > lPos2 Then
            ' sResults is still empty, so the marker disappears from the output and the rest of
            ' the text is scanned for more markers.
            msSearchGlobalParams = Mid$(sText, 1, lPos - 1) & sResults & msSearchGlobalParams(Mid$(sText, lPos2 + 1))
        Else
            msSearchGlobalParams = Mid$(sText, 1, lPos - 1) & sResults
        End If
    End Function


End Class
