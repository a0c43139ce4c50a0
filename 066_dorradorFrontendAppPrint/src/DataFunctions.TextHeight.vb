Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports SF = dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Main

Partial Public Class DataFunctions


    ''' <summary>
    ''' Returns the printed height of HTML text as a multiple of the row height plus image heights.
    ''' Browser and PDF modes delegate entirely; otherwise rows are estimated from character counts
    ''' and tag counts.
    ''' </summary>
    Private Function mnGetTextHeight(ByVal sText As String,
                                     ByRef nFieldWidth As Double,
                                     Optional ByVal bCheckCR As Boolean = False,
                                     Optional ByVal bCheckCROverFlow As Boolean = False,
                                     Optional ByVal sTextType As String = "") As Double

        'jz 06.10.98 - Wagenrücklauf und Linefeeds als deklarierbare Zeichen
        'uh 290208   - neue Berechnungsfunktion, um IE zeichen zu zählen (mdGetBrowserTextHeight)
        'df 20081113 - eigentliche Berechnung mit DHTMLEditTools dll, HTML-CutCode muss trotzdem weiterhin gemacht werden....
        'ar 20090910 - change combination/variants height factor

        'Text-Eigenschaften ermitteln
        'Die Eigenschaften müssen aus der Html-Version ermittelt werden weil:
        '1. Bold/With Zeichen greifen die Nettolänge an
        '2. <div>&nbsp;</div>  => je empty line one row printed
        '3. Table display:none (visible only file view) => 0 length

        Dim nTabIfTR As Double = 0
        Dim lIndex As Integer
        Dim nRows As Integer
        Dim nRowsHTML As Integer
        Dim sBrText As String = ""
        Dim nBrRows As Double
        Dim nLen As Integer
        Dim nBreakIndex As Integer
        Dim nBreakRows As Double
        Dim nBrCount As Integer
        Dim nPRows As Double
        Dim nSupRows As Double = 0
        Dim nStrongRows As Double = 0
        Dim nBoldRows As Integer
        Dim lLIIndex As Integer
        Dim nImgRows As Double = 0
        Dim nImgHeight As Double


        Try

            Dim nText As String = sText

            If mbBrowserHeightCalc Then

                ' The number is turned into text with "." as decimal separator, e.g. "12,5"
                ' becomes "12.5", because it is passed on as a CSS-style width with "cm".
                Dim nFieldWidthString As String = gsCStr(nFieldWidth)
                nFieldWidthString = StringFunctions.Replace(nFieldWidthString, ",", ".", True)

                mnGetTextHeight = mdGetBrowserTextHeight(If(nText, ""), nFieldWidthString)
                Exit Function

            End If

            'sp 20130329 pdf ausgabe
            If mbPdfHeightCalc Then
                'start engine if not exist - a new object is created
                If moPdfObject Is Nothing Then
                    ' Created on first use and kept for later calls of this instance.
                    moPdfObject = New dorrador.Sys.Print.PdfDocument.PDFDocument()
                End If

                Dim numPdfheight As Double = moPdfObject.gdGetHTMLHeight(If(nText, ""), gcCCur(nFieldWidth))
                mnGetTextHeight = numPdfheight
                Exit Function
                'oe sp 20130329
            Else


                'normale PR-Texte
                Dim nCharWithOrig As Double = nCharWith
                ' Local copies, so combination/variant font sizes do not change the fields for
                ' later calls.
                Dim nCharRowHeightOrig As Double = nCharRowHeight

                ' analyse specail text type
                Dim bIsCombinationVariantText As Boolean = False
                ' Only the explicitly named types get the taller row height for sizes 8 and 9.
                Dim bIsType As Boolean = False

                If sTextType = "Combinations_Variants" Then
                    bIsCombinationVariantText = True
                    bIsType = True

                ElseIf sTextType = "Combinations_Variants_Only_TR" Then
                    bIsCombinationVariantText = True
                    bIsType = True

                ElseIf (StringFunctions.Left(sText, 29) = "<TABLE wfVar=""1"" width=""100%""") Then
                    bIsCombinationVariantText = True

                ElseIf (StringFunctions.Left(sText, 34) = "<div><TABLE wfVar=""1"" width=""100%""") Then
                    bIsCombinationVariantText = True
                    ' komisch, aber ist da! check again. 
                    sText = StringFunctions.Mid(sText, 6)

                ElseIf (StringFunctions.Left(sText, 39) = "<div><div><TABLE wfVar=""1"" width=""100%""") Then
                    bIsCombinationVariantText = True
                    ' komisch, aber ist da! check again. 
                    sText = StringFunctions.Mid(sText, 11)

                End If


                '.. jz 08.12.00 - Für combinations/variants abweichende Schriftgrösse verwenden
                ' kleinere schrift, kleinere height, nur für combs or variants produktidetailen relevant  
                If bIsCombinationVariantText Then
                    If Me.msSTDCombTextFontSize = "8" Then
                        nCharWithOrig = 0.192
                        nCharRowHeightOrig = 0.333
                        If bIsType Then
                            nCharRowHeightOrig = 0.4
                        End If
                        ' A session PDF mode value of -1 scales the row height by
                        ' mcPDFHeightFactor.
                        If moClientInfo.oSessionCache.glGetValue("AspPrint", "Mode", "Pdf", 0) = -1 Then
                            nCharRowHeightOrig *= mcPDFHeightFactor
                        End If

                    ElseIf Me.msSTDCombTextFontSize = "7" Then
                        nCharWithOrig = 0.168
                        nCharRowHeightOrig = 0.28

                        If moClientInfo.oSessionCache.glGetValue("AspPrint", "Mode", "Pdf", 0) = -1 Then
                            nCharRowHeightOrig *= mcPDFHeightFactor
                        End If

                    ElseIf Me.msSTDCombTextFontSize = "9" Then
                        nCharWithOrig = 0.216
                        nCharRowHeightOrig = 0.38
                        If bIsType Then
                            nCharRowHeightOrig = 0.43
                        End If
                        If moClientInfo.oSessionCache.glGetValue("AspPrint", "Mode", "Pdf", 0) = -1 Then
                            nCharRowHeightOrig *= mcPDFHeightFactor
                        End If
                    End If


                    If StringFunctions.UCase(SF.Left(sText, 12)) = "<DIV><TABLE " Then
                        sText = "<ddv>" & StringFunctions.Mid(sText, 6)
                    End If

                End If

                'jz 22.09.00 - a little hack to calculate the height of combinations/variants one row smaller
                If bIsCombinationVariantText Then
                    ' The setting turns off only the later combination adjustments; the smaller
                    ' font metrics chosen above stay.
                    If GeneralProperties.gbGetGeneralProperty(moClientInfo, "PrintFormNoSmallVariants", False, 0, 0) Then
                        bIsCombinationVariantText = False
                    End If
                End If


                Dim bTrySerialNumberCalcWithBR As Boolean = False

                'jz 04.06.99 serial numbers
                If StringFunctions.InStr(1, sText, "<TR id=""trSerialNumbers"">", True) > 0 Or StringFunctions.InStr(1, sText, "id='trSerialNumbers'", True) > 0 Then

                    '    1	    <br>
                    '    2	    <SPACE>
                    '    3	    <NOSPACE>
                    Dim sLFSerialNumbers As String = GeneralProperties.gsGetGeneralProperty(moClientInfo, "SerialNumberTextDelimiter", Nothing, 0, 0)
                    ' Only a "<br>" delimiter switches serial numbers to BR counting.
                    If StringFunctions.LCase(sLFSerialNumbers) = "<br>" Then
                        bTrySerialNumberCalcWithBR = True
                    End If

                    'sr 20171116 longtext vertikal crashen
                    'wenn die verschiedenen Styles von Seriennummer und LongText ungleich sind, teilt der gen Parms
                    'Dann wird zusätzliche Zeile eingelesen
                    If GeneralProperties.gbGetGeneralPropertyCache(moClientInfo, "OrderPrintCutTDDIV", 0) Then
                        ' Starts the TR count at -1 when OrderPrintCutTDDIV is set, so one
                        ' serial-number TR is not added as an extra row. The total can stay
                        ' negative.
                        nTabIfTR -= 1
                    End If
                End If

                ' Characters per row before BR analysis, e.g. 10 / 0.192 ≈ 52.
                nRows = DataTypeFunctions.glCInt(nFieldWidth / nCharWithOrig)

                If StringFunctions.InStr(1, sText, "<BR", False) > 0 Then
                    nBrCount = 1
                    nRows = mlGetCharacterPerRow(moClientInfo, sText, gcCCur(nFieldWidth), True, nCharWithOrig)
                    sBrText = sText

                    sBrText = StringFunctions.Replace(sBrText, "<br>", "$break$", False)
                    sBrText = StringFunctions.Replace(sBrText, "<br/>", "$break$", False)
                    sBrText = StringFunctions.Replace(sBrText, "<br />", "$break$", False)
                    ' Tags are cut only after the breaks are turned into "$break$", so the markers
                    ' survive the cut.
                    sBrText = msCutHTMLFromText(sBrText)

                    ' berechnung mit gecuttem text für untere schlaufe (zähilen von BRs)
                    nLen = StringFunctions.Len(sBrText)

                    ' maximal mögliches auftreten vor einem BR vor abfallen muss so ermittelt werden..
                    Dim nMaxCharBreak As Integer = Math.Max(10, nRows \ 3)

                    'sp 20130305
                    Do
                        nBreakIndex = StringFunctions.InStr(1, sBrText, "$break$", False)
                        ' nBreakIndex is the position in the text left after the previous break.
                        ' Below 3 the break follows the previous one almost directly and adds the
                        ' short factor. Below nMaxCharBreak it adds 0.5. Every break adds the
                        ' normal factor.
                        If nBreakIndex Then
                            ' Both break factors are read once per instance, and only when a break
                            ' is found. An empty setting keeps the current field value.
                            If Not mbShortBRRowCalcRead Then
                                'br row calc factor
                                Dim sRowCalcFactor As String = GeneralProperties.gsGetGeneralProperty(moClientInfo, "PrintFormShortBRRowCalc", Nothing, 0, 0)
                                If sRowCalcFactor <> "" Then
                                    mcShortBRRowCalc = gcCCur(sRowCalcFactor)
                                End If
                                mbShortBRRowCalcRead = True

                                sRowCalcFactor = GeneralProperties.gsGetGeneralProperty(moClientInfo, "PrintFormNormalBRRowCalc", Nothing, 0, 0)
                                If sRowCalcFactor <> "" Then
                                    mcNormalBRRowCalc = gcCCur(sRowCalcFactor)
                                End If
                            End If

                            If nBreakIndex < 3 Then
                                nBreakRows += mcShortBRRowCalc
                            End If
                            If nBreakIndex < nMaxCharBreak Then
                                nBreakRows += 0.5
                            End If

                            nBreakRows += mcNormalBRRowCalc

                            ' "$break$" is 7 characters, so this continues just after the marker.
                            sBrText = StringFunctions.Mid(sBrText, nBreakIndex + 7)
                            ' nBrCount starts at 1 and grows per break; it is the floor applied to
                            ' the row count before height is computed.
                            nBrCount += 1 '.. jz 18.12.2000
                        Else
                            Exit Do
                        End If
                    Loop

                End If
                'next List

                'hs 20100927, wir setzen den text ab dieser stelle neu, da es offenbar zu grossen
                'ungenauigkeit kommt in der bisherigen berechnungsmethode

                ' hs 20050218, bei <LI> aufteilung, um ohne zu grosse ungenauigkeit unzuzählen
                Dim nLIIndex As Integer
                nLIIndex = StringFunctions.InStr(1, sText, "<LI>", False)
                Dim nDYNLI As Double = 0
                If nLIIndex > 0 Then
                    ' zuzüglich der eines zeichens... da zu klein geratet.. um keine ausbrüche zu erhalten.
                    Dim nLiTextWidth As Double = nFieldWidth - 1.5
                    ' werden nicht unter 1 gehen, da bei listen text </LI> auch nicht ganz am rand stehen.
                    If nLiTextWidth < 1 Then nLiTextWidth = 1
                    Dim nLiMaxLoop As Integer = 0
                    Dim nLastLI As Integer = 0
                    Do
                        ' An item ends at whichever comes first, the next "<LI>" or the next
                        ' "</LI>". If neither exists the loop stops.
                        nLastLI = StringFunctions.InStr(nLIIndex + 1, sText, "<LI>", False)
                        nBreakIndex = StringFunctions.InStr(nLIIndex + 1, sText, "</LI>", False)

                        If nLastLI <= 0 Then
                            nLastLI = nBreakIndex
                        End If
                        If nBreakIndex > 0 And nLastLI > nBreakIndex Then
                            nLastLI = nBreakIndex
                        End If

                        ' At most 100 items are measured; any further "<LI>" is left in the text
                        ' and counted as ordinary characters.
                        If nLastLI > 0 And nLIIndex > 0 And nLiMaxLoop < 100 Then
                            ' Each item is measured recursively at the narrower list width with CR
                            ' checks on. The result is a height, so it is divided by the row
                            ' height to become rows. "+ 4" skips the "<LI>" tag itself.
                            nDYNLI += mnGetTextHeight(StringFunctions.Mid(sText, nLIIndex + 4, nLastLI - nLIIndex - 4), nLiTextWidth, True, True, "") / nCharRowHeightOrig
                            ' The item text is cut out but the text from nLastLI on is kept, so
                            ' the closing "</LI>" or the next "<LI>" remains. Later counts then
                            ' skip list items, which are already measured in nDYNLI.
                            sText = StringFunctions.Left(sText, (nLIIndex - 1)) & StringFunctions.Mid(sText, nLastLI)
                            nLiMaxLoop += 1
                        Else
                            Exit Do
                        End If


                        nLIIndex = StringFunctions.InStr(1, sText, "<LI>", False)
                    Loop

                End If
                If StringFunctions.InStr(1, sText, "<UL>", False) > 0 Then
                    Dim nAspPrintExtraLineForLI As Decimal = gcCCur(GeneralProperties.gsGetGeneralProperty(moClientInfo, "FormPrintExtraLinesUL", 1, 0, 0))
                    ' Extra rows per list, default 1 from the settings.
                    nDYNLI = nDYNLI + mlCountChar(sText, "<UL>", False) * nAspPrintExtraLineForLI
                End If

                If StringFunctions.InStr(1, sText, "<OL>", False) > 0 Then
                    Dim nAspPrintExtraLineForLI As Decimal = gcCCur(GeneralProperties.gsGetGeneralProperty(moClientInfo, "FormPrintExtraLinesOL", 1, 0, 0))

                    nDYNLI = nDYNLI + mlCountChar(sText, "<OL>", False) * nAspPrintExtraLineForLI
                End If

                'jz 20.06.00 - für jeden <P> 1.7 drauf geben
                If StringFunctions.InStr(1, sText, "<P>", False) > 0 Then
                    ' Each "<P>" or "<P align" adds 1.7 rows, e.g. two "<P>" and one "<P align"
                    ' give 5.1. Without plain "<P>", every "<P " counts.
                    nPRows = nPRows + mlCountChar(sText, "<P>", False) * 1.7 + mlCountChar(sText, "<P align", False) * 1.7
                Else
                    If StringFunctions.InStr(1, sText, "<P align=", False) > 0 Then
                        nPRows = nPRows + mlCountChar(sText, "<P ", False) * 1.7
                    End If
                End If

                If StringFunctions.InStr(1, sText, "<SUP>", False) > 0 Then
                    nSupRows = nSupRows + mlCountChar(sText, "<SUP>", False)
                End If

                If StringFunctions.InStr(1, sText, "<STRONG>", False) > 0 Then
                    nStrongRows = nStrongRows + mlCountChar(sText, "<STRONG>", False)
                End If

                'Fettschrift-Zeichen im Text mitberechnen, da sonst eine Zeile zuwenig
                nBoldRows = mlGetBoldChars(sText)


                If mbHeightCalcWithDiv And bCheckCR Then
                    Dim lLFMode As Boolean = GeneralProperties.gbGetGeneralPropertyCache(moClientInfo, "AspPrintCalcLFandCR", 0)

                    nRowsHTML = mlShortDivRowsCount(moClientInfo, sText, gcCCur(nFieldWidth), nCharWithOrig)

                    ' LF overflow is added only when the caller asks for it and LF mode is on or
                    ' the DIV count found no row.
                    If (lLFMode = True Or nRowsHTML < 1) And bCheckCROverFlow = True Then
                        nRowsHTML += mlShortLFRowsCountOverflow(
                           oClientInfo:=moClientInfo,
                           sText:=sText,
                           dFieldWitdh:=gcCCur(nFieldWidth),
                           nMyCharWidth:=nCharWithOrig)
                    End If


                    'sr20180521 berechne die zeilen für tr zeilen zählen könnte
                    If bCheckCROverFlow = True And (StringFunctions.InStr(1, sText, "<TR id=""trSerialNumbers"">", True) > 0 Or StringFunctions.InStr(1, sText, "id='trSerialNumbers'", True) > 0) Then
                        If Not bTrySerialNumberCalcWithBR Then
                            ' Row ends are turned into "$§$§$" before tags are cut, so the TR
                            ' overflow count can still find them.
                            Dim sTmpText As String = StringFunctions.Replace(sText, "</TR>", "$§$§$", True)
                            sTmpText = msCutHTMLFromText(sTmpText)
                            Dim nDYTR As Integer = mlShortTRRowsCountOverflow(
                               oClientInfo:=moClientInfo,
                               sText:=sTmpText,
                               dFieldWitdh:=gcCCur(nFieldWidth),
                               nMyCharWidth:=nCharWithOrig)
                            nRowsHTML += nDYTR
                        End If
                    End If
                End If

                'sr 20180514 'table s n zähle zeilen 
                If mbHeightCalcWithDiv And StringFunctions.Left(sText, 6) = "<TABLE" Then
                    lLIIndex = StringFunctions.InStr(1, sText, "<TR id=""trSerialNumbers"">", True)
                    If lLIIndex <= 0 Then
                        lLIIndex = StringFunctions.InStr(1, sText, "id='trSerialNumbers'", True)
                    End If
                    If lLIIndex > 0 Then
                        If Not bTrySerialNumberCalcWithBR Then
                            ' we count only text inside sn table??
                            Dim nLIEndIDx As Integer = StringFunctions.InStr(lLIIndex, sText, "</tr>", False)
                            Dim nTextSN As String
                            If nLIEndIDx > lLIIndex Then
                                nTextSN = StringFunctions.Mid(sText, lLIIndex, nLIEndIDx - lLIIndex)
                                nTextSN = msCutHTMLFromText(nTextSN)
                                ' Integer division by the characters per row computed above. Only
                                ' full rows are counted, e.g. 130 \ 52 = 2.
                                nBreakRows = nBreakRows + (StringFunctions.Len(nTextSN) \ nRows)
                            ElseIf nLIEndIDx = 0 Then
                                ' ups, we take the rest..
                                ' for some reasons, table not ends proper?
                                nTextSN = StringFunctions.Mid(sText, lLIIndex)
                                nTextSN = msCutHTMLFromText(nTextSN)
                                nBreakRows = nBreakRows + (StringFunctions.Len(nTextSN) \ nRows)
                            End If

                            ' hs 20180824 es kann auch eine </td><BR> tabellen zeile geben.. erhöhen entsprechend der <BR> rows..
                            Dim lBRPos As Integer = StringFunctions.InStr(1, sText, "<BR>", True)
                            If lBRPos > 0 Then
                                ' multi </td><BR> tabs? most likely in summe..
                                Dim arsZText As String() = sText.Split(New String() {"<BR>"}, StringSplitOptions.None)
                                If arsZText.Length > 2 Then
                                    ' array anpassung
                                    bTrySerialNumberCalcWithBR = True
                                    nBreakRows = 0
                                    For Each sRowText As String In arsZText
                                        nBreakRows += StringFunctions.Len(msCutHTMLFromText(sRowText)) \ nRows
                                    Next
                                End If
                            End If


                            Dim lNoSNComb As Integer = StringFunctions.InStr(-1, sText, "wfComb='combMarker'", True)
                            If lNoSNComb <= 0 Then
                                If GeneralProperties.gbGetGeneralProperty(moClientInfo, "AspPrintShortSerialNumbers", False, 0, 0) Then
                                    ' Shortens long serial-number lists, e.g. 20 rows become 1 + 2
                                    ' = 3.
                                    nBreakRows = 1 + (nBreakRows / 10)
                                End If
                            End If
                        End If
                    End If
                End If

                'count the <DIV>&nbsp;</DIV> lines
                lIndex = 1
                Dim nIndex As Integer = 0
                Do
                    ' Searching resumes 10 characters past each hit, and the first search starts
                    ' at position 11.
                    lIndex = StringFunctions.InStr(lIndex + 10, sText, "<DIV>&nbsp;</DIV>", True)

                    If lIndex Then
                        nIndex = nIndex + 1
                    Else
                        Exit Do
                    End If
                Loop

                If mbHeightCalcWithTR Then
                    lIndex = 1
                    Do
                        lIndex = StringFunctions.InStr(lIndex + 10, sText, "<TR>", False)
                        If lIndex Then
                            nTabIfTR += 1
                        Else
                            Exit Do
                        End If
                    Loop

                    lIndex = 1
                    Do
                        lIndex = StringFunctions.InStr(lIndex + 10, sText, "<TR id=", False)
                        If lIndex Then
                            nTabIfTR += 1
                        Else
                            Exit Do
                        End If
                    Loop
                    lIndex = 1
                    Do
                        lIndex = StringFunctions.InStr(lIndex + 10, sText, "<TR style=", False)
                        If lIndex Then
                            nTabIfTR += 1
                        Else
                            Exit Do
                        End If
                    Loop
                    'jz 14.01.05 suche mit zwei Spaces
                    lIndex = 1
                    Do
                        lIndex = StringFunctions.InStr(lIndex + 10, sText, "<TR  style=", False)
                        If lIndex Then
                            'sp 29.01.02 - NO Carriage Return on TR if sn number: Consistent title
                            If StringFunctions.LCase(StringFunctions.Mid(sText, lIndex, 41)) = "<tr  style='font-size: 9pt;' ><td><table " Then
                            Else
                                nTabIfTR += 1
                            End If
                        Else
                            Exit Do
                        End If
                    Loop

                    'dv 20030708 Display Variante Combination Table
                    If StringFunctions.InStr(0, sText, "<table class=""clsPosTextTable"" border", False) > 0 Then
                        nTabIfTR += 1
                    End If

                End If


                lIndex = 1
                Do
                    lIndex = StringFunctions.InStr(lIndex + 1, sText, "<IMG", False)
                    If lIndex Then

                        ' Without a fixed position height each image adds 5 rows, or none when
                        ' height clipping is on. With one, that height is added per image directly
                        ' to the result, not as rows.
                        If msPosDocumentHeight = "" Then
                            If mbCheckGeneralHeightClipping(moClientInfo, DataTypeFunctions.glCInt(msFormID)) = True Then
                                ' no addition rows for pic at all
                                nImgRows += 0
                            Else
                                nImgRows += 5
                            End If
                        Else
                            nImgHeight += myVal(msPosDocumentHeight)
                        End If
                    Else
                        Exit Do
                    End If
                Loop

                sText = msCutHTMLFromText(sText)

                ' nText still holds the unmodified input. Text that is empty after cutting, with
                ' no "&nbsp;", breaks or list rows, returns only the fixed image height; image
                ' rows are dropped in that case.
                If StringFunctions.Replace(sText, StringFunctions.Chr(10), "", True) = "" And StringFunctions.InStr(1, nText, "&nbsp;", True) = 0 And nBreakRows = 0 And nDYNLI = 0 Then
                    mnGetTextHeight = 0 + nImgHeight
                    Exit Function
                End If

                sText = StringFunctions.Replace(sText, StringFunctions.Chr(13), "", True)
                sText = StringFunctions.Replace(sText, StringFunctions.Chr(10), "", True)

                ' The TR markers are removed so they are not counted as printed characters.
                sText = StringFunctions.Replace(sText, "$TRA$", "", False)
                sText = StringFunctions.Replace(sText, "$TRE$", "", False)

                nLen = StringFunctions.Len(sText)
                nRows = mlGetCharacterPerRow(moClientInfo, sText, gcCCur(nFieldWidth), True, nCharWithOrig)


                'sp 20070821 get bold factor
                Dim nBoldFactor As Integer = DataTypeFunctions.glCInt(GeneralProperties.gsGetGeneralPropertyCache(moClientInfo, "PrintText_BoldFactor", 0))
                If nBoldFactor = 0 Then
                    nBoldFactor = 10
                End If

                'jz 28.04.98 - Bei fetten Buchstaben eine Zeile mehr verwenden
                'jz 29.09.98 - gekappt, da nix stimmt...
                'jz 16.02.00 - Faktor für Buchstaben hinzugefügt (*10 = 10 / 100 ==> 10%)
                If nLen > 0 And nBoldRows > 0 Then
                    ' The bold share lowers characters per row by nBoldFactor percent of that
                    ' share. E.g. 60 per row, 50 bold of 200 characters, factor 10: 60 - 60 * 0.25
                    ' * 0.1 = 58.5, rounded by glCInt.
                    nRows = DataTypeFunctions.glCInt(nRows - nRows * (nBoldRows / CDbl(nLen)) * nBoldFactor / 100)
                End If

                ' Prevents division by zero below.
                If nRows = 0 Then
                    nRows = 1
                End If
                ' Fractional rows, e.g. 130 characters at 52 per row = 2.5.
                nBrRows = nLen / nRows

                'Is this a <TR> text??!!
                If bIsCombinationVariantText Then
                    ' Combination/variant texts lose half a row per TR, but never go below zero.
                    nBrRows = nBrRows - (nTabIfTR / 2)
                    If nBrRows < 0 Then
                        nBrRows = 0
                    End If
                End If

                If bTrySerialNumberCalcWithBR Then
                    nBrRows = 0
                End If

                ' Short non-empty text still takes a full row when mbMinOneRow is set and there
                ' are no breaks.
                If nBrRows > 0 And nBrRows < 1 And nLen > 0 And mbMinOneRow And nBreakRows = 0 Then
                    nBrRows = 1
                End If

                'jz 20.09.99 - bei mehr als einer zeile und einer <div>&nbsp;<div> eine mehr
                If nIndex > 0 And nBrRows > 1 Then
                    nBrRows = nBrRows + nIndex
                End If

                If nBrRows <= nRowsHTML Then
                    nBrRows = nRowsHTML
                End If

                'jz 29.04.99 serial-number kooorigieren
                If nBrRows <= nRowsHTML And nRowsHTML = 1 And nBrRows <= 1 Then
                    nBrRows = 1
                End If

                'und Imagehöhe... 'hs 20110309
                nBrRows = nBrRows + nImgRows + nBreakRows


                'if more than three rows, round up...
                If nBrRows > 3 Then
                    ' Both branches round up to whole rows, e.g. 2.1 becomes 3.
                    nBrRows = gcRound(gcCCur(nBrRows), 0, wfEnumRoundMode.wfRoundUp)
                Else
                    nBrRows = gcRound(gcCCur(nBrRows), 0, wfEnumRoundMode.wfRoundUp)
                End If

                'Add for UL / OL
                nBrRows = nDYNLI + nBrRows

                'sp 01.03.00 - unbedingt ausschalten, oder beim umbruch (Blöcke) gibt es zu grosse Zeilenzähler
                If GeneralProperties.gbGetGeneralPropertyCache(moClientInfo, "OrderPrintCutTDDIV", 0) Then
                    'jz 21.02.01 - bei dieser Type nicht berechnen, ist falsch
                    If sTextType <> "CustomTableHTML" Then nBrRows = nBrRows + nTabIfTR
                End If

                ' The result is never less than the TR rows plus break rows.
                If (nTabIfTR + nBreakRows) > nBrRows Then
                    nBrRows = nTabIfTR + nBreakRows
                End If
                'jz 19 02 2001
                If GeneralProperties.gbGetGeneralPropertyCache(moClientInfo, "OrderPrintDoublePRows", 0) Then
                    'jz 0005001 - mehr Platz nach PR-Text sonst überschreibt Serialnumber
                    nBrRows = nBrRows + nPRows * 2
                Else
                    nBrRows = nBrRows + nPRows * 1.02 'hs 20041209
                End If
                nBrRows = nBrRows + nSupRows

                'hs 20110921, minima auf BRRows nur needed..
                If nBrRows < nBrCount Then nBrRows = nBrCount

                ' Rows are converted to height with the possibly adjusted row height; fixed image
                ' heights are added unscaled.
                mnGetTextHeight = nCharRowHeightOrig * nBrRows + nImgHeight
                'dv 20050406 ausser bei Comb. Texte
                If Not bIsCombinationVariantText Then
                    ' Adds 0.1 per TR in height units, not rows.
                    mnGetTextHeight = mnGetTextHeight + nTabIfTR * 0.1
                End If
                'dv 20170919 UL Zerlegung zu PDF Output...
                If moClientInfo.oSessionCache.glGetValue("AspPrint", "Mode", "Pdf", 0) = 0 Then
                    ' Only when the session PDF mode value is 0, each STRONG adds a tenth of a
                    ' row.
                    mnGetTextHeight = mnGetTextHeight + nStrongRows * nCharRowHeightOrig * 0.1
                End If

            End If
        Catch ex As Exception
            moClientInfo.LogSysEvent("Error in mnGetTextHeight:" & StringFunctions.vbCrLf & ex.Message)

            'sp 04.04.02
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Counts occurrences of sChar, optionally after cutting tags. The search resumes one character
    ''' after each hit, so overlaps count, e.g. "aa" in "aaa" gives 2.
    ''' </summary>
    Private Function mlCountChar(ByVal sText As String, ByVal sChar As String, ByVal bCutHTML As Boolean) As Integer

        Dim nStart As Integer
        Dim lCount As Integer
        Dim lIndex As Integer
        Dim sTempText As String


        If bCutHTML Then
            sTempText = msCutHTMLFromText(sText)
        Else
            sTempText = sText
        End If


        nStart = 0
        Do
            lIndex = StringFunctions.InStr(nStart + 1, sTempText, sChar, False)
            If lIndex Then
                lCount = lCount + 1
            Else
                Exit Do
            End If
            nStart = lIndex
        Loop

        mlCountChar = lCount

    End Function
    ''' <summary>
    ''' Measures the text's height through the DHTMLEditTools component at the form's standard font,
    ''' with the width in cm. On any error it falls back to the character-count estimate.
    ''' </summary>
    Private Function mdGetBrowserTextHeight(ByVal sText As String, ByVal sFieldWidth As String) As Double
        Dim nDPI As Short
        Dim sTextWDefaultFont As String

        Try
            ' Clearing the field first means every call creates and initialises a new
            ' DHTMLEditTools object; no instance is reused between calls.
            oPrintTools = Nothing
            If oPrintTools Is Nothing Then
                oPrintTools = New wfPrintTools.DHTMLEditToolsClass
                oPrintTools.bInitControl()
            End If

            nDPI = oPrintTools.lGetDPI()
            ' Set Font in Text
            'hs 09102015
            sTextWDefaultFont = "<FONT " & Me.msFormSTDFontSize & ">" & sText & "</FONT>"

            mdGetBrowserTextHeight = oPrintTools.dCalculateTextHeight(sTextWDefaultFont, sFieldWidth & "cm", nDPI, 2)

            If mbDebug Then
                moClientInfo.LogSysEvent("mdGetBrowserTextHeight, Text:" & sText & "----FieldWidth:" & sFieldWidth & "cm" & "=" & mdGetBrowserTextHeight)
            End If

        Catch ex As Exception
            oPrintTools = Nothing
            mbBrowserHeightCalc = False
            'hs 19122017 es ist besswer ein callback, als keinen.. falls callback nicht installiert.. ist.. wird mit normalberechnung gemacht..s
            moClientInfo.LogSysEvent("mdGetBrowserTextHeight(object error,register wfPrintTools.dll), normal heightcalc used instead:" & ex.Message)
            ' mbBrowserHeightCalc is already False here, so this fallback takes the
            ' character-count path and cannot loop back into this method. The flag stays off for
            ' the rest of this instance's life.
            mdGetBrowserTextHeight = mnGetTextHeight(sText, gcCCur(sFieldWidth), True, True)
        End Try
    End Function

    ''' <summary>
    ''' Estimates characters per row from width over character width, widened for narrow characters
    ''' and lowercase text and scaled by a per-form percentage. Courier keeps the plain division.
    ''' </summary>
    Private Function mlGetCharacterPerRow(ByVal oClientInfo As ClientInfo,
                                          ByVal sCurrText As String,
                                          ByVal dFieldWidth As Decimal,
                                          ByVal bUseSpecialCharTolerance As Boolean,
                                          ByVal nMyCharWidth As Double) As Integer
        '      Row width for text in cm
        '    Column withd for pritners in 1/10 engl. zoll

        Dim lCharPerRow As Integer = DataTypeFunctions.glCInt(dFieldWidth / nMyCharWidth)

        If StringFunctions.LCase(msFormFontFamilyName) = "courier" Then
            ' evtl. noch implementieren..
            ' ---------------------------

        Else
            '       AspPrint Tolerance
            '       ------------------
            '       Die errechnete Zeichenanzahl vom Zeilen werden durch die Menge von
            '       speziellen Buchstaben (ie il,.", ) minimalisiert.


            'sp 15.10.02
            Dim nCharCount As Integer

            'jz 20.06.03 - allow turn off via parms (dv 20030630)
            If bUseSpecialCharTolerance Then
                '.. ermittelt die menge von kleinen buchstaben,
                '.. anhand dieser wird dann schliesslich die kleine zeichentoleranz ermittelt
                nCharCount = StringFunctions.Len(sCurrText)

                'jz Correction dv 20030212
                Dim nPercentLittleChar As Double
                Dim nLittleCharTolerance As Integer

                ' The narrow-character count uses the tag-free text, but the percentage divides by
                ' the length with tags.
                If nCharCount > 0 Then
                    Dim sCuttedText As String = msCutHTMLFromText(sCurrText)
                    nPercentLittleChar = (mlCountChar(sCuttedText, ",", False) +
                                          mlCountChar(sCuttedText, "'", False) +
                                          mlCountChar(sCuttedText, "i", False) +
                                          mlCountChar(sCuttedText, "l", False) +
                                          mlCountChar(sCuttedText, "t", False) +
                                          mlCountChar(sCuttedText, "!", False) +
                                          mlCountChar(sCuttedText, ":", False) +
                                          mlCountChar(sCuttedText, """", False) +
                                          mlCountChar(sCuttedText, "(", False) +
                                          mlCountChar(sCuttedText, ")", False) +
                                          mlCountChar(sCuttedText, ".", False)) / nCharCount * 100
                Else
                    nPercentLittleChar = 1
                End If

                'hs 20150424 statsiche klein zeichentoleranz
                If nPercentLittleChar <= mlLittleCharTolerance Then
                    nLittleCharTolerance = mlLittleCharTolerance
                Else
                    nLittleCharTolerance = DataTypeFunctions.glCInt(nPercentLittleChar)
                End If
                lCharPerRow = lCharPerRow + DataTypeFunctions.glCInt(lCharPerRow * (nLittleCharTolerance / 100) / 1)
            End If


            'sp 20071017
            'we get the proportion of lowercase, uppercase and digets->
            'first we calculate the charperrow with uppercase. if we find a higher value of the proportion
            'of the text mostly lowecase text, we correct this

            Dim lUpper As Integer
            Dim lLower As Integer
            Dim i As Integer
            For i = 0 To sCurrText.Length - 1
                If Char.IsUpper(sCurrText(i)) Then
                    lUpper = lUpper + 1
                ElseIf Char.IsDigit(sCurrText(i)) Then
                    ' Digits count as uppercase; everything that is neither upper nor digit counts
                    ' as lower, including spaces and punctuation.
                    lUpper = lUpper + 1
                ElseIf Char.IsLower(sCurrText(i)) Then
                    lLower = lLower + 1
                End If
            Next

            Dim lUpperPercent As Integer
            ' For empty text the upper share stays 0.
            If sCurrText.Length / 100 > 0 Then
                lUpperPercent = DataTypeFunctions.glCInt(lUpper / (sCurrText.Length / 100))
            End If

            Dim lLowerPercent As Integer = 100 - lUpperPercent

            Dim lLowerCharsAdd As Integer
            lLowerCharsAdd = DataTypeFunctions.glCInt(lCharPerRow * (lLowerPercent / 100))

            'sp 02042008, correct lcase characters
            lLowerCharsAdd = DataTypeFunctions.glCInt((lLowerCharsAdd + 1) / 4)

            lCharPerRow = lCharPerRow + lLowerCharsAdd

            'sp 20091209 -> you can now change the charperow on each new print form by a production factor
            Dim sF As String = GeneralProperties.gsGetGeneralPropertyCache(oClientInfo, "PrintForm_CharPerRowFactor", 0)
            If sF.bIsNotNullOrEmpty Then
                Dim nF As Integer = DataTypeFunctions.glCInt(sF)
                If nF Then
                    ' The factor is a percentage, e.g. 90 turns 65 into about 58.
                    lCharPerRow = DataTypeFunctions.glCInt(lCharPerRow * nF / 100)
                End If
            End If

            'end sp 20071017
        End If

        mlGetCharacterPerRow = lCharPerRow

    End Function
    ''' <summary>
    ''' Counts extra rows for segments between line feeds in the tag-free text that are longer than
    ''' one row, e.g. 130 characters at 50 per row gives about 3. Without a line feed the count is
    ''' 0.
    ''' </summary>
    Private Function mlShortLFRowsCountOverflow(ByVal oClientInfo As ClientInfo,
                                                ByVal sText As String,
                                                ByVal dFieldWitdh As Decimal,
                                                ByVal nMyCharWidth As Double) As Integer
        'If LF in the Middle of Line...

        'gets a rowscount from a Longtext or CRName or CRAdrText etc.

        Dim sNetText As String
        Dim nAbsolutOffSet As Integer   'absoluter wert des letzten LF
        Dim lIndex As Integer           'absoluter wert des aktuellen LF
        Dim lNumLines As Integer        'Anzahl anzunehmender Umbrüche , in eigener Methode zählen
        Dim sLF As String               ' Die Zeilenumbrüche ("LF" als 'Zeichen 'Chr(10)')
        Dim lLenText As Integer
        Dim lRowHight As Integer        'Anzahl Zeichen in Zeile
        Dim bOutsideLoop As Boolean 'Abbruchstatus f. Erkennung von Zeilen ohne LF

        lRowHight = lRowHight + mlGetCharacterPerRow(oClientInfo, sText, dFieldWitdh, True, nMyCharWidth)

        sLF = StringFunctions.Chr(10)

        Try
            sNetText = msCutHTMLFromText(sText)
            ' Characters per row are taken from the text with tags, while segments are measured
            ' without them.
            lLenText = StringFunctions.Len(sText)

            'ohne LFs bleibt der Count 0
            If StringFunctions.InStr(1, sNetText, sLF, False) > 0 Then

                Do
                    lIndex = StringFunctions.InStr(nAbsolutOffSet + 1, sNetText, sLF, False)

                    'sollte der Finde am Ende den Suchtext nicht finden muss der letzte CRLF
                    'zu lLenCrLf hüpfen (sonst bleibt der absolutOffSet underflowed)
                    If lIndex = 0 Then
                        'dann sind wir am Ende
                        If nAbsolutOffSet > 0 Then
                            ' After the last line feed, the tail up to the end of the text is
                            ' measured as the final segment.
                            lIndex = StringFunctions.Len(sNetText)
                        End If
                        bOutsideLoop = True
                    End If

                    '=========
                    ' Hs 20071012, alle LF prüfen, nicht nur erste und letzten...
                    If (lIndex - nAbsolutOffSet) > lRowHight Then
                        Try
                            'lIndex - absolutOffSet kann kleiner als lRowHight sein!sonst Crash
                            lNumLines += DataTypeFunctions.glCInt((lIndex - nAbsolutOffSet) / lRowHight)
                        Catch
                            'jz 13.05.03
                            lNumLines += 1
                        End Try
                    End If
                    'Hs, alle LF zählen... Ende
                    '=========

                    If bOutsideLoop Then
                        Exit Do
                    End If

                    nAbsolutOffSet = lIndex
                Loop

            End If
            mlShortLFRowsCountOverflow = lNumLines

        Catch ex As Exception
            moClientInfo.LogSysEvent("Error in mlShortDivRowsCountOverflow:" & StringFunctions.vbCrLf & ex.Message)
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Same counting between "$§$§$" markers. Tags are not cut here, and text after the last marker
    ''' is not measured.
    ''' </summary>
    Private Function mlShortTRRowsCountOverflow(ByVal oClientInfo As ClientInfo,
                                                ByVal sText As String,
                                                ByVal dFieldWitdh As Decimal,
                                                ByVal nMyCharWidth As Double) As Integer
        'counts the rows between the row markers "$§$§$"

        Dim sNetText As String
        Dim nAbsolutOffSet As Integer   'absoluter wert des letzten LF
        Dim lIndex As Integer           'absoluter wert des aktuellen LF
        Dim lNumLines As Integer        'Anzahl anzunehmender Umbrüche , in eigener Methode zählen
        Dim sLF As String               ' Die Zeilentrenner
        Dim lLenText As Integer
        Dim lRowHight As Integer        'Anzahl Zeichen in Zeile

        lRowHight = lRowHight + mlGetCharacterPerRow(oClientInfo, sText, dFieldWitdh, True, nMyCharWidth)

        sLF = "$§$§$"

        Try
            sNetText = sText
            lLenText = StringFunctions.Len(sText)

            'ohne LFs bleibt der Count 0
            If StringFunctions.InStr(1, sNetText, sLF, False) > 0 Then

                Do
                    lIndex = StringFunctions.InStr(nAbsolutOffSet + 1, sNetText, sLF, False)

                    If lIndex Then

                        ' Segments up to one row long add nothing; if the conversion throws, the
                        ' segment counts as one row.
                        If (lIndex - nAbsolutOffSet) > lRowHight Then
                            Try
                                'lIndex - absolutOffSet kann kleiner als lRowHight sein!sonst Crash
                                lNumLines += DataTypeFunctions.glCInt((lIndex - nAbsolutOffSet) / lRowHight)
                            Catch
                                'jz 13.05.03
                                lNumLines += 1
                            End Try
                        End If
                    Else
                        Exit Do
                    End If
                    nAbsolutOffSet = lIndex
                Loop

            End If
            mlShortTRRowsCountOverflow = lNumLines

        Catch ex As Exception
            moClientInfo.LogSysEvent("Error in mlShortDivRowsCountOverflow:" & StringFunctions.vbCrLf & ex.Message)
            Throw ex
        End Try


    End Function
End Class
