' Expands the placeholder markers in print and export action texts. Translation markers become
' translated text, barcode and text-image markers become IMG tags, IF/THEN/ELSE/END blocks are
' reduced to one branch, and FORMAT markers become formatted values. A mod-10 check-digit helper
' and a routine that writes one print-form action per attribute into the database sit alongside.
' Each marker function takes the text, replaces the first marker, searches again from the start
' until none remains, and returns the result. The functions share no state, so callers decide the
' order in which they run.
Imports System.IO
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools

Partial Public Class ToolFunctions

#Region "1. unique parts of printmessages and exports"

#Region "1.1 Aktions-Texte zum Ausfüllen"

    ''' <summary>
    ''' Each pass pairs the first $TRA$ with the first $TRE$ and sends the text between them to
    ''' gsTranslateUserLanguage, passing the language only when one is given. The offset 5 is the
    ''' marker length. For "Hi $TRA$Price$TRE$!", l1 = 4 and l2 = 14, so Mid(text, 9, 5) gives
    ''' "Price", and the result is "Hi " + translation + "!".
    ''' </summary>
    Public Shared Function gsTranslateActionText(ByVal oClientInfo As ClientInfo, ByVal sActionText As String, Optional ByVal sLanguage As String = "") As String
        Dim l1 As Integer
        Dim l2 As Integer
        Dim sTranslatedText As String
        Const cActionString As String = "$TRA$"
        Const cActionEndString As String = "$TRE$"

        l1 = InStr(1, sActionText, cActionString)
        Do While l1 > 0
            sTranslatedText = ""
            l2 = InStr(1, sActionText, cActionEndString)
            If l2 > 0 Then
                If sLanguage <> "" Then
                    sTranslatedText = gsTranslateUserLanguage(oClientInfo, Mid(sActionText, l1 + 5, l2 - l1 - 5), sLanguage)
                Else
                    sTranslatedText = gsTranslateUserLanguage(oClientInfo, Mid(sActionText, l1 + 5, l2 - l1 - 5))
                End If
                sActionText = Left(sActionText, l1 - 1) + sTranslatedText + Mid(sActionText, l2 + 5)
            Else
                ' With no end marker, Left keeps the leading "$" and Mid drops "TRA$". That breaks
                ' the marker so the loop can end, leaving "$TRA$x" as "$x".
                sActionText = Left(sActionText, l1) + Mid(sActionText, l1 + 5)
            End If

            ' The search restarts at position 1, so a translation that itself contains $TRA$ is
            ' expanded again.
            l1 = InStr(1, sActionText, cActionString)
        Loop

        gsTranslateActionText = sActionText

    End Function

    ''' <summary>
    ''' Works the same way as gsTranslateActionText but uses the six-character $TRA2$/$TRE2$
    ''' markers, so every offset is 6 instead of 5.
    ''' </summary>
    Public Shared Function gsTranslateActionText2(ByVal oClientInfo As ClientInfo, ByVal sActionText As String, Optional ByVal sLanguage As String = "") As String
        Dim l1 As Integer
        Dim l2 As Integer
        Dim sTranslatedText As String
        Const cActionString As String = "$TRA2$"
        Const cActionEndString As String = "$TRE2$"

        l1 = InStr(1, sActionText, cActionString)
        Do While l1 > 0
            sTranslatedText = ""
            l2 = InStr(1, sActionText, cActionEndString)
            If l2 > 0 Then
                If sLanguage <> "" Then
                    sTranslatedText = gsTranslateUserLanguage(oClientInfo, Mid(sActionText, l1 + 6, l2 - l1 - 6), sLanguage)
                Else
                    sTranslatedText = gsTranslateUserLanguage(oClientInfo, Mid(sActionText, l1 + 6, l2 - l1 - 6))
                End If
                sActionText = Left(sActionText, l1 - 1) + sTranslatedText + Mid(sActionText, l2 + 6)
            Else
                ' Keeps the "$" and drops "TRA2$", so an unclosed marker cannot be found again.
                sActionText = Left(sActionText, l1) + Mid(sActionText, l1 + 6)
            End If

            l1 = InStr(1, sActionText, cActionString)
        Loop

        gsTranslateActionText2 = sActionText

    End Function

    ''' <summary>
    ''' Without DataFunctions, "§" placeholders in barcode content are left unresolved and the Excel
    ''' branch skips data insertion.
    ''' </summary>
    Public Shared Function gsFillBarcodes(ByVal oClientInfo As ClientInfo, ByVal sActionText As String) As String
        Return gsFillBarcodes(oClientInfo, sActionText, Nothing)
    End Function

    ''' <summary>
    ''' Replaces each $BARCODES$content$BARCODEE$ with an IMG tag. The content is
    ''' "code[;height[;width[;heightParam]]]". The image is an inline base64 PNG when the
    ''' BarcodeFileType property selects Excel, and otherwise a URL to getBarcode.aspx.
    ''' </summary>
    Public Shared Function gsFillBarcodes(ByVal oClientInfo As ClientInfo, ByVal sActionText As String, ByVal oDataFunctions As DataFunctions) As String
        Dim l1 As Integer
        Dim l2 As Integer
        Dim sActionReplaceText As String
        Dim sBarcodeText As String
        Const cActionString As String = "$BARCODES$"
        Const cActionEndString As String = "$BARCODEE$"
        ' sHoehe, sBreite and sStyleText are cleared for each marker and set only when that marker
        ' carries options.
        Dim sHoehe As String = ""
        Dim sBreite As String = ""

        Dim lPos As Integer
        Dim vSplit() As String
        Dim sStyleText As String = ""

        'dennoch geforderte SSL URL
        Dim bForceSSL As Boolean = (LCase(SysOptions.sOption("ForceDocumentsSSL", oClientInfo.sAppName))) = "true"

        ' The before-event is raised only when a start marker is present. The check is on the
        ' upper-cased text.
        If sActionText.ToUpper.Contains(cActionString) Then
            'Benutzer-Events
            Dim oDoc = New DynamicObject
            oDoc.Prop("ActionText") = sActionText
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "PrintTools", "FillBarcodes", "", oDoc)
            ' A handler that sets FillBarcode replaces the whole action text, and no marker is
            ' processed.
            If oDoc.sProp("FillBarcode") <> "" Then
                'direkt zurücksetzen
                Return oDoc.sProp("FillBarcode")
            End If
        End If

        l1 = InStr(1, sActionText, cActionString)
        Do While l1 > 0
            sActionReplaceText = ""
            sStyleText = ""
            sBreite = ""
            sHoehe = ""
            l2 = InStr(1, sActionText, cActionEndString)
            If l2 > 0 Then
                'get size
                Dim iWeight As Integer = 1
                ' iWeight and iSize are used only for local rendering in the Excel branch; the URL
                ' branch passes the raw option strings instead.
                Dim iSize As Integer = 50 'zero = automatisch

                Try
                    ' 10 is the length of "$BARCODES$", so this is the marker content including
                    ' any options.
                    sBarcodeText = Mid(sActionText, l1 + 10, l2 - l1 - 10)

                    'data call
                    If InStr(1, sBarcodeText, "§", CompareMethod.Text) > 0 And Not oDataFunctions Is Nothing Then
                        sBarcodeText = oDataFunctions.msInsertData(sBarcodeText)
                        sBarcodeText = oDataFunctions.gsExecuteSQL(sBarcodeText)
                    End If

                    ' Options follow the first ";". For "4711;20px;2;60" the split has four parts:
                    ' style height 20px, &Width=2, &Height=60, iWeight 2, iSize 60, and the code
                    ' "4711". With three parts the height parameter is left out, and with two only
                    ' the style is set. With five or more parts no option is applied, but the code
                    ' is still cut at the first ";".
                    lPos = InStr(1, sBarcodeText, ";", CompareMethod.Text)
                    If lPos > 0 Then
                        vSplit = Split(sBarcodeText, ";")
                        If vSplit.Length = 4 Then
                            sStyleText = " Style='height:" & vSplit(1) & "' "
                            sBreite = "&Width=" & vSplit(2)
                            sHoehe = "&Height=" & vSplit(3)
                            iWeight = DataTypeFunctions.glCInt(vSplit(2))
                            iSize = DataTypeFunctions.glCInt(vSplit(3))
                        ElseIf vSplit.Length = 3 Then
                            sStyleText = " Style='height:" & vSplit(1) & "' "
                            sBreite = "&Width=" & vSplit(2)
                            iWeight = DataTypeFunctions.glCInt(vSplit(2))
                        ElseIf vSplit.Length = 2 Then
                            sStyleText = " Style='height:" & vSplit(1) & "' "
                        ElseIf vSplit.Length = 1 Then
                            'only type
                        End If
                        sBarcodeText = Left(sBarcodeText, lPos - 1)
                    Else
                        sBarcodeText = sBarcodeText
                    End If
                Catch
                    sBreite = ""
                    sHoehe = ""
                    sBarcodeText = Mid(sActionText, l1 + 10, l2 - l1 - 10)
                End Try

                'file format
                Dim sFileType As String = ""
                ' The general property decides the output: PNG adds &FileType=png to the URL,
                ' Excel renders locally, and any other value uses the plain URL.
                Dim iFileFormat As Integer = GeneralProperties.glGetGeneralProperty(oClientInfo, "BarcodeFileType")
                If iFileFormat = enDocumentFormat.dcfPng Then
                    sFileType = "&FileType=png"
                ElseIf iFileFormat = enDocumentFormat.dcfExcel Then
                    ' For Excel the image is rendered here and embedded as a data URI, so the
                    ' output needs no server URL. Zero size or weight falls back to 50 and 1, and
                    ' data insertion runs again whether or not "§" is present.
                    sActionReplaceText = ""
                    Dim oStream = New MemoryStream
                    If iSize = 0 Then iSize = 50
                    If iWeight = 0 Then iWeight = 1
                    If Not oDataFunctions Is Nothing Then
                        sBarcodeText = oDataFunctions.msInsertData(sBarcodeText)
                        sBarcodeText = oDataFunctions.gsExecuteSQL(sBarcodeText)
                    End If
                    Dim oImage = FrontendSystem.AspTools.BarCode.goDisplayBarcode(sBarcodeText, False, iWeight, iSize)
                    oImage.Save(oStream, System.Drawing.Imaging.ImageFormat.Png)
                    oStream.Seek(0, SeekOrigin.Begin)
                    ' The buffer is sized to the stream length and the stream is rewound, so the
                    ' whole PNG is read before it is base64-encoded.
                    Dim b64(CInt(oStream.Length) - 1) As Byte
                    oStream.Read(b64, 0, oStream.Length)
                    oImage.Dispose()
                    oStream.Dispose()
                    sBarcodeText = "data:image/png;base64," & Convert.ToBase64String(b64)
                    sActionReplaceText = "<IMG " & sStyleText & " SRC='" & sBarcodeText & "'>"
                    ' Clearing the code makes the URL branch below skip, so the data-URI tag is
                    ' kept.
                    sBarcodeText = ""
                End If

                If sBarcodeText <> "" Then
                    ' Builds a URL such as
                    ' webroot/ie50/system/printvariants/getBarcode.aspx?ClientID=…&Barcode=4711&Width=2&Height=60.
                    ' ForceDocumentsSSL is passed on to the web-root lookup.
                    sActionReplaceText = "<IMG " & sStyleText & " SRC='" & SysOptions.sWebRootName(bForceSSL, oClientInfo.sAppName) & "/ie50/system/printvariants/getBarcode.aspx?ClientID=" & oClientInfo.sClientID & "&Barcode=" & gsEncodeStringURL(sBarcodeText) & sBreite & sHoehe & sFileType & "'>"
                Else
                    ' An empty code outside Excel removes the marker without output.
                    If iFileFormat <> enDocumentFormat.dcfExcel Then
                        'Code ausblenden
                        sActionReplaceText = ""
                    End If
                End If
                ' l2 + 10 skips "$BARCODEE$", since both markers are ten characters long.
                sActionText = Left(sActionText, l1 - 1) + sActionReplaceText + Mid(sActionText, l2 + 10)
            Else
                ' Keeps "$" and drops "BARCODES$" so an unclosed marker ends the loop.
                sActionText = Left(sActionText, l1) + Mid(sActionText, l1 + 10)
            End If

            l1 = InStr(1, sActionText, cActionString)
        Loop

        gsFillBarcodes = sActionText

    End Function

    ''' <summary>
    ''' A top-level call, so the stray-|END| cleanup at the end runs.
    ''' </summary>
    Public Shared Function gsCheckConditions(ByVal oClientInfo As ClientInfo, ByVal sActionText As String) As String
        Return gsCheckConditions(oClientInfo, sActionText, False)
    End Function
    ''' <summary>
    ''' Resolves "|IF|cond|THEN|a|ELSE|b|END|" blocks. Each call handles the first block, recurses
    ''' into the chosen branch if it holds an |IF|, then recurses on the whole text for the next
    ''' block. bRecursive suppresses the final cleanup in inner calls.
    ''' </summary>
    Public Shared Function gsCheckConditions(ByVal oClientInfo As ClientInfo, ByVal sActionText As String, ByVal bRecursive As Boolean) As String
        Dim l1 As Integer
        Dim l2 As Integer
        Dim l3 As Integer
        Dim l4 As Integer
        Dim l5 As Integer
        Dim lPos As Integer
        Dim sCheckText As String

        Dim vSplit() As String
        Dim bCheck As Boolean
        Dim bEqualSign As Boolean
        Dim sThen As String = ""
        Dim sElse As String = ""

        l1 = InStr(1, sActionText, "|IF|")
        If l1 > 0 Then
            l2 = InStr(1, sActionText, "|THEN|")
            l3 = InStr(1, sActionText, "|ELSE|")
            ' A second |IF| before the first |END| means one nested block. The outer block then
            ' ends at the next |END|, and it takes an |ELSE| before the inner |IF|, or else the
            ' |ELSE| after the inner |END| when there is one. Deeper nesting inside a branch is
            ' handled by the recursive calls below.
            l5 = InStr(l1 + 2, sActionText, "|IF|")
            ' Starting at l1 + 2 skips the current |IF| so it is not found again.
            l4 = InStr(l1 + 2, sActionText, "|END|")

            If l5 > 0 AndAlso l5 < l4 Then
                Dim l6 = InStr(l4 + 2, sActionText, "|ELSE|")
                If l3 > l5 Then
                    l3 = 0
                End If
                If l6 > 0 AndAlso l3 = 0 Then
                    l3 = l6
                End If
                l4 = InStr(l4 + 2, sActionText, "|END|")
            End If

            ' With no |END| the text is returned unchanged, and the stray-|END| cleanup is skipped
            ' too.
            If l4 = 0 Then
                Return sActionText
            End If
            ' An |ELSE| after the block's |END| belongs to a later block.
            If l3 > l4 Then
                l3 = 0
            End If

            ' The condition lies between |IF| and |THEN|. HTML entities are decoded, so "5&gt;=3"
            ' is compared as "5>=3".
            sCheckText = Mid(sActionText, l1 + 4, l2 - (l1 + 4))
            sCheckText = Replace(sCheckText, "&gt;", ">", True)
            sCheckText = Replace(sCheckText, "&lt;", "<", True)
            If l3 > 0 Then
                ' 6 is the length of |THEN| and |ELSE|. Without an ELSE, sElse stays empty, so a
                ' false condition removes the block.
                sThen = Mid(sActionText, l2 + 6, l3 - (l2 + 6))
                sElse = Mid(sActionText, l3 + 6, l4 - (l3 + 6))
            Else
                sThen = Mid(sActionText, l2 + 6, l4 - (l2 + 6))
            End If

            ' Every test below runs in turn, and any one that matches sets bCheck. None resets it.
            ' "=" and "<>" compare the operands as untrimmed strings, while ">" and "<" compare
            ' them as numbers through Val and gcCCur.
            bCheck = False
            If l2 > 0 Then
                ' An exception in any test stops the remaining tests and keeps bCheck as it stood.
                Try
                    lPos = InStr(1, sCheckText, "=", CompareMethod.Text)
                    If lPos > 0 Then
                        vSplit = Split(sCheckText, "=")
                        ' For "5>=3" the "=" split gives "5>" and "3", which differ. bEqualSign is
                        ' still set for the ordering tests.
                        If vSplit(0) = vSplit(1) Then
                            bCheck = True
                        End If
                        bEqualSign = True
                    End If

                    lPos = InStr(1, sCheckText, "<>", CompareMethod.Text)
                    If lPos > 0 Then
                        vSplit = Split(sCheckText, "<>")
                        If vSplit(0) <> vSplit(1) Then
                            bCheck = True
                        End If
                    End If

                    lPos = InStr(1, sCheckText, ">", CompareMethod.Text)
                    If lPos > 0 Then
                        ' The test runs for plain ">" and for ">=" or "=>". It is skipped when an
                        ' "=" is present without either form. For "5>=3" the "=" is stripped,
                        ' leaving 5 and 3, and 5 > 3 is true; with equal numbers bEqualSign makes
                        ' it true as well.
                        If Not (bEqualSign AndAlso InStr(1, sCheckText, ">=", CompareMethod.Text) <= 0) OrElse (InStr(1, sCheckText, "=>", CompareMethod.Text) > 0) Then
                            vSplit = Split(Replace(sCheckText, "=", ""), ">")
                            If DataTypeFunctions.gcCCur(DataTypeFunctions.Val(vSplit(0))) > DataTypeFunctions.gcCCur(DataTypeFunctions.Val(vSplit(1))) OrElse (bEqualSign AndAlso DataTypeFunctions.gcCCur(DataTypeFunctions.Val(vSplit(0))) = DataTypeFunctions.gcCCur(DataTypeFunctions.Val(vSplit(1)))) Then
                                bCheck = True
                            End If
                        End If
                    End If

                    lPos = InStr(1, sCheckText, "<", CompareMethod.Text)
                    If lPos > 0 Then
                        ' Mirrors the ">" test for "<", "<=" and "=<".
                        If Not (bEqualSign AndAlso InStr(1, sCheckText, "<=", CompareMethod.Text) <= 0) OrElse (InStr(1, sCheckText, "=<", CompareMethod.Text) > 0) Then
                            vSplit = Split(Replace(sCheckText, "=", ""), "<")
                            If DataTypeFunctions.gcCCur(DataTypeFunctions.Val(vSplit(0))) < DataTypeFunctions.gcCCur(DataTypeFunctions.Val(vSplit(1))) OrElse (bEqualSign AndAlso DataTypeFunctions.gcCCur(DataTypeFunctions.Val(vSplit(0))) = DataTypeFunctions.gcCCur(DataTypeFunctions.Val(vSplit(1)))) Then
                                bCheck = True
                            End If
                        End If
                    End If
                Catch

                End Try
            End If

            ' The chosen branch replaces everything from |IF| through |END|. l4 + 5 skips "|END|".
            If bCheck Then
                'then
                l2 = InStr(1, sThen, "|IF|")
                ' A branch holding its own |IF| is resolved by a recursive call before it is
                ' inserted.
                If l2 > 0 Then
                    sActionText = Left(sActionText, l1 - 1) + gsCheckConditions(oClientInfo, sThen, True) + Mid(sActionText, l4 + 5)
                Else
                    sActionText = Left(sActionText, l1 - 1) + sThen + Mid(sActionText, l4 + 5)
                End If
            Else
                'else
                l2 = InStr(1, sElse, "|IF|")
                If l2 > 0 Then
                    sActionText = Left(sActionText, l1 - 1) + gsCheckConditions(oClientInfo, sElse, True) + Mid(sActionText, l4 + 5)
                Else
                    sActionText = Left(sActionText, l1 - 1) + sElse + Mid(sActionText, l4 + 5)
                End If
            End If

            ' Later blocks are handled by recursion, one block per level, so nesting depth grows
            ' with the number of blocks in the text.
            l2 = InStr(1, sActionText, "|IF|")
            If l2 > 0 Then
                sActionText = gsCheckConditions(oClientInfo, sActionText, True)
            End If
        End If

        ' At top level, once no |IF| remains, every leftover |END| is removed.
        If Not bRecursive Then
            l1 = InStr(1, sActionText, "|IF|")
            l4 = InStr(1, sActionText, "|END|")
            If l1 = 0 And l4 > 0 Then
                'falsches ende entfernen
                sActionText = Replace(sActionText, "|END|", "")
            End If
        End If

        Return sActionText

    End Function

    ''' <summary>
    ''' Replaces "|FORMAT,pattern|value|FORMATEND|" with the formatted value. For
    ''' "|FORMAT,#,##0|1234|FORMATEND|", 8 skips "|FORMAT," and the pattern runs to the next "|",
    ''' which gives "#,##0", so a pattern cannot contain "|".
    ''' </summary>
    Public Shared Function gsCheckFormats(ByVal oClientInfo As ClientInfo, ByVal sActionText As String) As String
        Dim l1 As Integer
        Dim l2 As Integer
        Dim l3 As Integer
        Dim sString As String
        Dim sWert As String
        Dim sCheckText As String = ""

        l1 = InStr(1, sActionText, "|FORMAT,")
        If l1 > 0 Then
            'search end
            Try
                l2 = InStr(l1 + 1, sActionText, "|")
                l3 = InStr(l1, sActionText, "|FORMATEND|")
                ' Without |FORMATEND| the text is returned unchanged.
                If l3 < 1 Then
                    Return sActionText
                End If
                sString = Mid(sActionText, l1 + 8, l2 - (l1 + 8))
                sWert = Mid(sActionText, l2 + 1, l3 - l2 - 1)

                ' Values that pass myIsDate are formatted as dates with a .NET pattern. Other
                ' non-empty values go through Format as numbers. An empty value, or any exception,
                ' leaves sCheckText empty, so the marker simply disappears.
                If myIsDate(sWert) Then
                    'ausgetauschte datum formatierngen z.B. -1tt,-1w werden nicht berücksichtigt !!!
                    sCheckText = DataTypeFunctions.gdtCDate(sWert).ToString(sString)
                Else
                    If sWert <> "" Then
                        sCheckText = Format(DataTypeFunctions.gcCCur(sWert), sString)
                    End If
                End If
            Catch
            End Try
            ' 11 is the length of "|FORMATEND|".
            sActionText = Left(sActionText, l1 - 1) + sCheckText + Mid(sActionText, l3 + 11)

            'recursive
            l1 = InStr(1, sActionText, "|FORMAT,")
            If l1 > 0 Then
                ' Each call replaces one marker and then recurses for the next.
                sActionText = gsCheckFormats(oClientInfo, sActionText)
            End If
        End If

        gsCheckFormats = sActionText

    End Function

    ''' <summary>
    ''' Returns True only when the value holds two separators of one kind and
    ''' DataTypeFunctions.IsDate accepts it. "." is checked first, "/" only if there is no ".", and
    ''' "-" only if neither appears. So "1.5" or "3-4" stay numeric, and a value with one "." and
    ''' two "/" is not a date.
    ''' </summary>
    Private Shared Function myIsDate(ByVal sValue As String) As Boolean
        Dim l1 As Integer

        Try
            l1 = InStr(1, sValue, ".", CompareMethod.Text)
            If l1 > 0 Then
                l1 = InStr(l1 + 1, sValue, ".", CompareMethod.Text)
                If l1 > 0 Then
                    myIsDate = DataTypeFunctions.IsDate(sValue)
                    Exit Function
                End If
            Else
                l1 = InStr(1, sValue, "/", CompareMethod.Text)
                If l1 > 0 Then
                    l1 = InStr(l1 + 1, sValue, "/", CompareMethod.Text)
                    If l1 > 0 Then
                        myIsDate = DataTypeFunctions.IsDate(sValue)
                        Exit Function
                    End If
                Else
                    l1 = InStr(1, sValue, "-", CompareMethod.Text)
                    If l1 > 0 Then
                        l1 = InStr(l1 + 1, sValue, "-", CompareMethod.Text)
                        If l1 > 0 Then
                            myIsDate = DataTypeFunctions.IsDate(sValue)
                            Exit Function
                        End If
                    End If
                End If
            End If


        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Replaces "$TEXTIMAGES$text;color;font;size;flip;height;width$TEXTIMAGEE$" with an IMG
    ''' pointing to getTextImage.aspx, each part URL-encoded. Both markers are 12 characters long.
    ''' </summary>
    Public Shared Function gsFillTextImages(ByVal oClientInfo As ClientInfo, ByVal sActionText As String, ByVal oDataFunctions As DataFunctions) As String
        Dim l1 As Integer
        Dim l2 As Integer
        Dim sActionReplaceText As String
        Dim sTextImageText As String
        Dim vSplit() As String
        Const cActionString As String = "$TEXTIMAGES$"
        Const cActionEndString As String = "$TEXTIMAGEE$"
        Dim bForceSSL As Boolean = (LCase(SysOptions.sOption("ForceDocumentsSSL", oClientInfo.sAppName))) = "true"

        l1 = InStr(1, sActionText, cActionString)
        Do While l1 > 0
            sActionReplaceText = ""
            l2 = InStr(1, sActionText, cActionEndString)
            If l2 > 0 Then

                sTextImageText = Mid(sActionText, l1 + 12, l2 - l1 - 12)

                vSplit = Split(sTextImageText, ";")
                ' A marker that does not split into exactly seven parts makes the function return
                ' an empty string in place of the entire action text.
                If vSplit.Length <> 7 Then
                    Return ""
                End If

                ' When DataFunctions is given, a text part containing "§" or "$" is resolved
                ' through data insertion and SQL. ",," in it stands for ";", which cannot appear
                ' literally because ";" separates the parameters. The result is reduced from HTML
                ' to plain text.
                If (InStr(1, vSplit(0), "§", CompareMethod.Text) > 0 Or InStr(1, vSplit(0), "$", CompareMethod.Text) > 0) And Not oDataFunctions Is Nothing Then

                    'Sonderzeichen durch separator austauschen
                    vSplit(0) = Replace(vSplit(0), ",,", ";")
                    vSplit(0) = oDataFunctions.msInsertData(vSplit(0))
                    vSplit(0) = oDataFunctions.gsExecuteSQL(vSplit(0))
                    vSplit(0) = gsConvertHTML2Plain(vSplit(0))
                End If
                sActionReplaceText = "<IMG SRC='" & SysOptions.sWebRootName(bForceSSL, oClientInfo.sAppName) & "/ie50/system/printvariants/getTextImage.aspx?ClientID=" & oClientInfo.sClientID & "&Text=" & gsEncodeStringURL(vSplit(0)) & "&Color=" & gsEncodeStringURL(vSplit(1)) & "&Font=" & gsEncodeStringURL(vSplit(2)) & "&FontSize=" & gsEncodeStringURL(vSplit(3)) & "&Flip=" & gsEncodeStringURL(vSplit(4)) & "&Height=" & gsEncodeStringURL(vSplit(5)) & "&Width=" & gsEncodeStringURL(vSplit(6)) & "'>"

                sActionText = Left(sActionText, l1 - 1) + sActionReplaceText + Mid(sActionText, l2 + 12)
            Else
                ' Keeps "$" and drops the rest of the start marker so an unclosed marker ends the
                ' loop.
                sActionText = Left(sActionText, l1) + Mid(sActionText, l1 + 12)
            End If

            l1 = InStr(1, sActionText, cActionString)
        Loop

        gsFillTextImages = sActionText

    End Function

    ''' <summary>
    ''' Computes one check digit by carrying a running value through a digit table. Each digit picks
    ''' table[lSum + digit + 1] as the new lSum. The table is doubled to 20 characters so indexes up
    ''' to 19 stay in range. For "1": lSum becomes 9 (Mid position 2), and 48 + (10 - 9) Mod 10
    ''' gives "1". Non-numeric input returns "".
    ''' </summary>
    Public Shared Function gsGetCheckSum(ByVal sValue As String) As String
        Dim sReturn As String = ""
        Dim sMod10 As String
        Dim lSum As Integer
        Dim lValue As Integer
        Dim l As Integer

        If DataTypeFunctions.IsNumeric(sValue) Then
            sMod10 = "0946827135"
            sMod10 = sMod10 & sMod10
            For l = 1 To Len(sValue)
                lValue = DataTypeFunctions.glCInt(Mid(sValue, l, 1))
                lSum = DataTypeFunctions.glCInt(Mid(sMod10, lSum + lValue + 1, 1))
            Next l
            sReturn = Chr(48 + (10 - lSum) Mod 10)
        End If

        gsGetCheckSum = sReturn
    End Function

    ''' <summary>
    ''' Under an exclusive system lock, rebuilds the print-form actions generated from attributes.
    ''' It deletes the old $Attribute_ actions, creates the four groups 990–993 if they are missing,
    ''' and inserts one action per attribute row, numbered from 8001.
    ''' </summary>
    Public Shared Function gbAddUserFields(ByVal oClientInfo As ClientInfo, ByVal sMemberID As String, ByVal sDesignType As String) As Boolean
        Dim sSql As String, sLockID As String = ""
        Dim lActionID As Integer
        Dim sAttributeText As String
        Dim rsAttributes As Recordset
        Dim sMemberType As String
        Dim sGroupID As String

        Try

            'exklusiver dbLock bei Fehler kein true
            If SysLocks.gbSetSysLock(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumSysLockTypes.wfSysLockTypeExclusive, "PrintFormActions", "AddUserField", sLockID) = False Then
                ' If the lock cannot be taken, nothing is changed and False is returned.
                Return False
            End If

            lActionID = 8001
            sSql = "DELETE tdPrintFormsActions WHERE ActionText LIKE '$Attribute_%' "
            DataMethods2.glDBExecute(oClientInfo, sSql)

            'Group anlegen einmalig
            If Not DataMethods.gbDBExists(oClientInfo, "GroupID", "tdPrintFormsActionGroups", "GroupID=993 AND DesignType=0") Then
                DataMethods2.glDBExecute(oClientInfo, "INSERT tdPrintFormsActionGroups(GroupID,GroupDesc,DesignType) VALUES (993,'Kennzeichen Verkauf',0)")
            End If
            If Not DataMethods.gbDBExists(oClientInfo, "GroupID", "tdPrintFormsActionGroups", "GroupID=991 AND DesignType=0") Then
                DataMethods2.glDBExecute(oClientInfo, "INSERT tdPrintFormsActionGroups(GroupID,GroupDesc,DesignType) VALUES (991,'Kennzeichen Einkauf',0)")
            End If
            If Not DataMethods.gbDBExists(oClientInfo, "GroupID", "tdPrintFormsActionGroups", "GroupID=992 AND DesignType=0") Then
                DataMethods2.glDBExecute(oClientInfo, "INSERT tdPrintFormsActionGroups(GroupID,GroupDesc,DesignType) VALUES (992,'Kennzeichen VK-Position',0)")
            End If
            If Not DataMethods.gbDBExists(oClientInfo, "GroupID", "tdPrintFormsActionGroups", "GroupID=990 AND DesignType=0") Then
                DataMethods2.glDBExecute(oClientInfo, "INSERT tdPrintFormsActionGroups(GroupID,GroupDesc,DesignType) VALUES (990,'Kennzeichen EK-Position',0)")
            End If

            Dim sEntityList As String
            sEntityList = "(3000,3100,4000,4100)"
            ' At most 100 attribute rows are read. An attribute targeted at several of the listed
            ' entities yields one row, and thus one action, per entity.
            sSql = "SELECT TOP 100 tdAttributes.AttributeName,AttributeDesc, AttributeEntity , AttributeType"
            sSql = sSql & " FROM tdAttributeTargets , tdAttributes"
            sSql = sSql & " WHERE  tdAttributeTargets.AttributeName=tdAttributes.AttributeName "
            sSql = sSql & " AND AttributeEntity IN " & sEntityList

            rsAttributes = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql)

            sSql = ""
            Do Until rsAttributes.EOF
                'Action Name "Attribute_xyz"
                Dim sAttName As String = "Attribute_" & rsAttributes.Fields("AttributeName").sValue

                'Params
                Select Case rsAttributes.Item("AttributeType").lValue
                    Case 8 'Case of Boolean
                        sAttributeText = "1"
                    Case Else
                        sAttributeText = "0"
                End Select

                'GroupID z. B. Kennzeichen Feldname Verkauf 993
                sGroupID = "0"
                ' The entity picks the action group and member type. Entities outside the list
                ' fall back to group 0 and member type 0.
                Select Case rsAttributes.Fields("AttributeEntity").lValue
                    Case 4000 'ekarti
                        sGroupID = "991"
                        sMemberType = "1"
                    Case 4100 'ekart  
                        sGroupID = "990"
                        sMemberType = "99"
                    Case 3000 'vkarti
                        sGroupID = "993"
                        sMemberType = "1"
                    Case 3100 'vkart
                        sGroupID = "992"
                        sMemberType = "99"
                    Case Else
                        sGroupID = "0"
                        sMemberType = "0"
                End Select

                ' The action text has the form "$Attribute_X,1$" for type 8 and "$Attribute_X,0$"
                ' otherwise. IDs rise by one per row, so three rows get 8001 to 8003. The earlier
                ' actions were deleted above by their action text.
                sSql = "INSERT tdPrintFormsActions (ActionID,MemberTypeID,ActionDesc,ActionText,ShowParams,GroupID) " & _
                       "VALUES ( " & DataTypeFunctions.gsCStr(lActionID) & " ," & _
                       sMemberType & "," & _
                       gs2Sql(rsAttributes.Fields("AttributeDesc").sValue) & "," & _
                       gsStr2Sql("$" & sAttName & "," & sAttributeText & "$") & ",''," & _
                       sGroupID & " )"
                lActionID = lActionID + 1
                DataMethods2.glDBExecute(oClientInfo, sSql)

                rsAttributes.MoveNext()
            Loop

            rsAttributes.Close()

            ' The lock is released on success here and in the Catch, which also logs the message
            ' and rethrows.
            SysLocks.gReleaseSysLock(oClientInfo, "PrintFormActions", "AddUserField")

            Return True

        Catch objError As Exception
            SysLocks.gReleaseSysLock(oClientInfo, "PrintFormActions", "AddUserField")
            oClientInfo.LogSysEvent("Error in gbAddUserFields:" & StringFunctions.vbCrLf() & objError.Message)
            Throw objError
        End Try
    End Function

#End Region

#End Region

End Class
