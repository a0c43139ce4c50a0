' Splits a piece of HTML-like print text so that its first part fits into the height still free on
' the current page, and hands the rest on to the next page. msCheckTextPB finds the free height
' from the form height, the height already used (mnCurrPageSize) and the footer height. It
' measures the text with mnGetTextHeight and, if the text is too tall, scans for break points
' chosen by sTextType, adding up measured or estimated heights until the free height is reached.
' It returns the part that fits and leaves the remainder in the shared field msTempText, which
' callers read after the call. Open table, list or div tags are closed in the kept part and
' reopened in the remainder so each part renders on its own, and the shared page counters are
' updated for the next call.
#Region " Imports "

Imports System.Math
Imports System.Runtime.InteropServices
Imports wfPrintTools = wfPrint_Tools
Imports System.Drawing.Printing

Imports dorrador.Sys.Tools

Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataTools

Imports dorrador.Sys.Main
Imports dorrador.Sys.Main.Base
Imports dorrador.Sys.Main.FrontEnd
Imports dorrador.Sys.Main.ClientInfo
Imports dorrador.Sys.Main.Devices

Imports dorrador.Sys.Document.Base
Imports dorrador.BaseProducts
Imports dorrador.Products
Imports dorrador.SalesOrders
Imports dorrador.SalesOrders.OrderTools
Imports dorrador.Sys.Files
Imports dorrador.Sys.Main.Chart
Imports dorrador.Sys.Tapi

Imports Microsoft.VisualBasic.CompilerServices
Imports dorrador.Sys.Main.Ta.Accounting
Imports System.Security.Cryptography

#End Region

Partial Public Class DataFunctions


       ''' <summary>
       ''' sTextType picks the break strategy, mnFieldWidth is the width used for every height
       ''' measurement, and cAddHeight is extra height reserved below the text and taken off the
       ''' free height. The result is the text for the current page; the overflow goes to
       ''' msTempText, and a "$FF$" marker is embedded instead in the HeaderFooter case.
       ''' </summary>
       Private Function msCheckTextPB(ByVal sText As String, Optional ByRef sTextType As String = "HeaderFooter", Optional ByRef mnFieldWidth As Double = 17, Optional ByVal cAddHeight As Decimal = 0) As String

           ' Positions are 1-based, as InStr returns them. In every scan loop lEndPos is the break
           ' point being tested and lTempLen is the last one whose prefix still fitted, so
           ' lTempLen = 0 after a loop means not even the first break point fits.
           Dim lEndPos, lStartPos, lFieldHeightRest, lNewEndPos, lNewStartPos, lTableBrowserCount As Integer
           Dim lCurPos As Integer
           Dim lTextLen, lNewTextLen, lTempNewTextLen As Integer
           Dim nFieldHeight, nFieldHeightRest, nFieldWidth, nFieldWidthSave, nTextHeight, nLastFieldHeight, nFieldRowCount As Double
           Dim nCharsPerLine, nCharsPerRow As Decimal
           Dim sCurText, sTempText As String
           Dim sCurTextRest As String
           Dim nMaxLengthChars As Decimal
           Dim nDiffCharsPerLine As Integer
           Dim bBreakDone As Boolean
           Dim bPageSizeAlreadyChanged, bFirstLoop, bEndLoop, bNoHtmlBreakFound As Boolean
           Dim bInTable As Boolean
           Dim nListZoomFactor As Double

           ' On an exception the whole text is returned instead and nothing is carried over.
           msCheckTextPB = ""
           If InStr(1, sText, "222") > 0 Then
               sText = sText
           End If

           Try
               ' Only the local copy of the width is used from here on; the ByRef parameter is
               ' read once.
               nFieldWidth = mnFieldWidth
               ' The footer height is cached in mnCurrFooterHeight and only worked out from
               ' msFormID while that cache is zero.
               If mnCurrFooterHeight = 0 Then mnCurrFooterHeight = mnGetCurrFooterHeight(msFormID)
               ' Free height = form height − height already used − footer − reserved height. For
               ' example, form 297, used 200, footer 20 and cAddHeight 0 leave 77 for this text.
               nFieldHeight = myVal(msFormHeight) - mnCurrPageSize - mnCurrFooterHeight - Convert.ToDouble(cAddHeight)
               ' With no free height left, the else branch at the end moves the whole text to
               ' msTempText and returns an empty string.
               If nFieldHeight > 0 Then
                   ' The two Boolean flags are True only for PosText, so that type is measured
                   ' with different settings from the others.
                   nTextHeight = mnGetTextHeight(sText, nFieldWidth, sTextType = "PosText", sTextType = "PosText", sTextType)
                   ' The test is strict, so a text exactly as tall as the free height still goes
                   ' through the splitting below.
                   If nFieldHeight > nTextHeight Then
                       msCheckTextPB = sText
                       msTempText = ""
                   Else
                       lStartPos = 1
                       lEndPos = 0
                       Dim lTempLen As Integer

                       ' A text type not listed here leaves the return value empty and msTempText
                       ' unchanged, but the page counters at the end are still reset.
                       Select Case sTextType
                           Case "HeaderFooter"

                               ' Measures the prefix before each successive <br> until its height
                               ' reaches the free height or no <br> is left; lTempLen then holds
                               ' the last <br> whose prefix fitted.
                               Do While nFieldHeightRest < nFieldHeight
                                   lTempLen = lEndPos

                                   lEndPos = InStr(lEndPos + 1, sText, "<br>")

                                   If lEndPos <> 0 Then
                                       nFieldHeightRest = mnGetTextHeight(Left(sText, lEndPos - 1), nFieldWidth)
                                   Else
                                       Exit Do
                                   End If

                               Loop

                               lCurPos = Len(Left(sText, lTempLen))

                               ' When no marker fits, the break goes before the text, so the
                               ' whole text moves to the next page.
                               If lTempLen = 0 Then
                                   ' The marker is put in front of the whole text, so nothing of
                                   ' it stays on the current page.
                                   msCheckTextPB = "$FF$" & sText
                               Else
                               ' The <br> at lTempLen is swapped for "$FF$": Left takes the text
                               ' before it and Mid(…, lTempLen + 4) resumes after its four
                               ' characters. For "ab<br>cd", the <br> sits at 3, giving "ab" &
                               ' "$FF$" & "cd". When mbDebug is set, the measurement values are
                               ' inserted just before the marker.
                               msCheckTextPB = Left(sText, lTempLen - 1) & IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nFieldHeight) & "Höhe gesamt:" & gsCStr(nTextHeight) & "Höhe:" & gsCStr(nFieldHeightRest) & "Breite:" & gsCStr(nFieldWidth) & "FontHeight:" & gsCStr(nCharRowHeight) & "AvgCharsPerRow:" & gsCStr(mlGetCharacterPerRow(moClientInfo, sText, gcCCur(nFieldWidth), True, nCharWith)), "") & "$FF$" & Mid(sText, lTempLen + 4)

                               ' The two nTextHeight terms cancel, so the used page size becomes
                               ' minus the measured prefix height minus the footer height.
                               mnCurrPageSize = nTextHeight - nFieldHeightRest - nTextHeight - 0 - mnCurrFooterHeight

                               ' The remainder is measured again against the height of a fresh
                               ' page, which is the form height less the footer and the start
                               ' height of the current form's page.
                               lNewStartPos = lEndPos
                               nFieldHeight = myVal(msFormHeight) - mnCurrFooterHeight - mnGetPageStartHeight(gsCStr(mlCurrFormID), False)
                               nTextHeight = mnGetTextHeight(Mid(sText, lNewStartPos), nFieldWidth, sTextType = "PosText", sTextType = "PosText")

                               ' If the remainder does not fit on one new page either, a second
                               ' break is placed further on.
                               If nFieldHeight < nTextHeight Then

                                   sCurTextRest = ""
                                   sCurTextRest = Mid(msCheckTextPB, lTempLen + 4)
                                   nFieldHeightRest = 0

                                   ' Goes on from where the first scan stopped and measures the
                                   ' stretch between the first break and each later <br>.
                                   ' nLastFieldHeight keeps the height of the last stretch that
                                   ' fitted, for the debug output.
                                   Do While nFieldHeightRest < nFieldHeight
                                       lTempLen = lEndPos
                                       lEndPos = InStr(lEndPos + 1, sText, "<br>")
                                       If lEndPos <> 0 Then
                                           nLastFieldHeight = nFieldHeightRest
                                           nFieldHeightRest = mnGetTextHeight(Left(Mid(sText, lNewStartPos), lEndPos - lNewStartPos - 1), nFieldWidth)
                                       Else
                                           Exit Do
                                       End If
                                   Loop

                                   ' "$FF$" and "<br>" are both four characters long, so without
                                   ' debug text the positions found in sText still point at the
                                   ' same places in msCheckTextPB; the second <br> is replaced in
                                   ' the same way as the first.
                                   msCheckTextPB = Left(msCheckTextPB, lTempLen - 1) & IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nFieldHeight) & "Höhe gesamt:" & gsCStr(nTextHeight) & "Höhe (Teilstück):" & gsCStr(nLastFieldHeight) & "Breite:" & gsCStr(nFieldWidth) & "FontHeight:" & gsCStr(nCharRowHeight) & "AvgCharsPerRow:" & gsCStr(mlGetCharacterPerRow(moClientInfo, sText, gcCCur(nFieldWidth), True, nCharWith)), "") & "$FF$" & Mid(msCheckTextPB, lTempLen + 4)

                                   ' Same reduction as the first page-size update, but with the
                                   ' footer height taken off twice.
                                   mnCurrPageSize = nTextHeight - nFieldHeightRest - nTextHeight - 0 - 2 * mnCurrFooterHeight
                               End If
                               End If

                           Case "HeaderFooterNew"
                               Dim bLenShort As Boolean
                               Dim nLastFieldHeightRest As Double = 0
                               bLenShort = True
                               nFieldHeightRest = 0
                               lEndPos = 0

                               If InStr(1, sText, "17", True) > 0 Then
                                   sText = sText
                               End If

                               ' Both self-closing spellings are turned into plain <br>, so one
                               ' search string finds every line break.
                               sText = Replace(sText, "<br/>", "<br>")
                               sText = Replace(sText, "<br />", "<br>")

                               Do While nFieldHeightRest < nFieldHeight
                                   lTempLen = lEndPos
                                   nLastFieldHeightRest = nFieldHeightRest
                                   ' The + 3 makes lEndPos point at the ">" of the found <br>.
                                   ' When nothing is found InStr gives 0 and lEndPos becomes 3,
                                   ' which the "> 3" test below treats as no match; a <br> at the
                                   ' very end of the text is not used as a break either.
                                   lEndPos = InStr(lEndPos + 1, sText, "<br>") + 3
                                   If lEndPos < Len(sText) And lEndPos > 3 Then
                                       nFieldHeightRest = mnGetTextHeight(Left(sText, lEndPos - 3), nFieldWidth, True, True)
                                   Else
                                       bLenShort = False
                                       Exit Do
                                   End If
                                   ' Once a prefix reaches the free height, the loop ends and the
                                   ' sentence scan below is used.
                                   If nFieldHeightRest >= nFieldHeight Then
                                       bLenShort = False
                                   End If
                               Loop

                               lCurPos = Len(Left(sText, lTempLen))

                               If bLenShort Then
                                   mnCurrPageSize = nTextHeight - nFieldHeightRest - nTextHeight - 0 - mnCurrFooterHeight
                                   msCheckTextPB = Left(sText, lTempLen - 1) & IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nFieldHeight) & "Höhe gesamt:" & gsCStr(nTextHeight) & "Höhe gerendert:" & gsCStr(nLastFieldHeightRest) & "Breite:" & gsCStr(nFieldWidth) & "FontHeight:" & gsCStr(nCharRowHeight) & "AvgCharsPerRow:" & gsCStr(mlGetCharacterPerRow(moClientInfo, sText, gcCCur(nFieldWidth), True, nCharWith)), "") & ""
                                   msTempText = Mid(sText, lTempLen)
                               Else
                                   ' Scanning starts again from the end of the last <br> that
                                   ' fitted, with its height, and now steps through full stops so
                                   ' the page can end after a sentence.
                                   lEndPos = lTempLen
                                   nFieldHeightRest = nLastFieldHeightRest
                                   Do While nFieldHeightRest < nFieldHeight
                                       lTempLen = lEndPos
                                       nLastFieldHeightRest = nFieldHeightRest

                                       ' Each "." is tried as a break point; the prefix measured
                                       ' is everything before it.
                                       lEndPos = InStr(lEndPos + 1, sText, ".")

                                       If lEndPos < Len(sText) And lEndPos > 1 Then
                                           nFieldHeightRest = mnGetTextHeight(Left(sText, lEndPos - 1), nFieldWidth, True, True)
                                       Else
                                           Exit Do
                                       End If
                                   Loop
                                   lCurPos = Len(Left(sText, lTempLen))

                                   mnCurrPageSize = nTextHeight - nFieldHeightRest - nTextHeight - 0 - mnCurrFooterHeight
                                   ' The kept part ends with the last full stop that fitted, and
                                   ' the remainder starts right after it. For "Aa. Bb. Cc", where
                                   ' "Aa" fits and "Aa. Bb" does not, lTempLen ends at 3,
                                   ' returning "Aa." and leaving " Bb. Cc".
                                   msCheckTextPB = Left(sText, lTempLen) & IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nFieldHeight) & "Höhe gesamt:" & gsCStr(nTextHeight) & "Höhe gerendert:" & gsCStr(nLastFieldHeightRest) & "Breite:" & gsCStr(nFieldWidth) & "FontHeight:" & gsCStr(nCharRowHeight) & "AvgCharsPerRow:" & gsCStr(mlGetCharacterPerRow(moClientInfo, sText, gcCCur(nFieldWidth), True, nCharWith)), "") & ""
                                   msTempText = Mid(sText, lTempLen + 1)
                               End If
                           Case "Combinations_Variants"

                               Do While nFieldHeightRest < nFieldHeight
                                   lTempLen = lEndPos

                                   ' Table rows are the break points here, and each prefix up to
                                   ' and including the found "<" is measured with this text type.
                                   lEndPos = InStr(lEndPos + 1, sText, "<tr>")
                                   If lEndPos < Len(sText) And lEndPos <> 0 Then
                                       nFieldHeightRest = mnGetTextHeight(Left(sText, lEndPos), nFieldWidth, sTextType:=sTextType)
                                   Else
                                       Exit Do
                                   End If

                               Loop


                               lCurPos = Len(Left(sText, lTempLen))
                               ' If not even the first row fits, nothing but the optional debug
                               ' text is kept, and lTempLen = 1 carries the whole text.
                               If lTempLen = 0 Then
                                   msCheckTextPB = IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nFieldHeight) & "Höhe gesamt:" & gsCStr(nTextHeight) & "Höhe:" & gsCStr(nFieldHeightRest) & "Breite:" & gsCStr(nFieldWidth), "")
                                   lTempLen = 1
                               Else
                                   ' The kept part ends before the <tr> that no longer fits and
                                   ' gets its own </TABLE>.
                                   msCheckTextPB = Left(sText, lTempLen - 1) & IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nFieldHeight) & "Höhe gesamt:" & gsCStr(nTextHeight) & "Höhe:" & gsCStr(nFieldHeightRest) & "Breite:" & gsCStr(nFieldWidth), "") & "</TABLE>"
                               End If
                               ' The remainder is opened with a fresh table tag so its rows still
                               ' sit inside a table.
                               msTempText = "<TABLE width=100% CELLSPACING=1 CELLPADDING=1 >" & Mid(sText, lTempLen)

                               mnCurrPageSize = nTextHeight - nFieldHeightRest - nTextHeight - 0 - mnCurrFooterHeight

                           Case "Combinations_Variants_Only_TR"
                               lTableBrowserCount = 0
                               ' Heights are estimated from the row count instead of being
                               ' rendered: rows × nCharRowHeight × mnToleranceFactor + 0.05 per
                               ' row. With a row height of 0.5, a factor of 1.2 and 3 rows, that
                               ' gives 1.8 + 0.15 = 1.95. Searching for "<tr" also finds rows that
                               ' carry attributes.
                               Do While nFieldHeightRest < nFieldHeight
                                   lTempLen = lEndPos

                                   lEndPos = InStr(lEndPos + 1, sText, "<tr")
                                   If lEndPos < Len(sText) And lEndPos <> 0 Then
                                       lTableBrowserCount = lTableBrowserCount + 1
                                       nFieldHeightRest = nCharRowHeight * lTableBrowserCount * mnToleranceFactor + lTableBrowserCount * 0.05
                                   Else
                                       Exit Do
                                   End If

                               Loop


                               lCurPos = Len(Left(sText, lTempLen))
                               If lTempLen = 0 Then
                                   msCheckTextPB = IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nFieldHeight) & "Höhe gesamt:" & gsCStr(nTextHeight) & "Höhe:" & gsCStr(nFieldHeightRest) & "Breite:" & gsCStr(nFieldWidth), "")
                                   lTempLen = 1
                               Else
                                   msCheckTextPB = Left(sText, lTempLen - 1) & IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nFieldHeight) & "Höhe gesamt:" & gsCStr(nTextHeight) & "Höhe:" & gsCStr(nFieldHeightRest) & "Breite:" & gsCStr(nFieldWidth), "") & "</TABLE>"
                               End If
                               msTempText = "<TABLE width=100% CELLSPACING=1 CELLPADDING=1 >" & Mid(sText, lTempLen)

                               mnCurrPageSize = nTextHeight - nFieldHeightRest - nTextHeight - 0 - mnCurrFooterHeight

                               ' Keeps the row-count estimate from the point where the loop
                               ' stopped for use elsewhere in this class.
                               mdCustomMaxTextFieldHeight = nFieldHeightRest
                           Case "CustomTableHTML"
                               lTableBrowserCount = 0
                               Dim sRowsStart As String = ""
                               ' The first opening table tag seen is cached in
                               ' msCustomTableTableTag and kept across calls while it is
                               ' non-empty, so every continuation reopens with the same table
                               ' attributes.
                               If msCustomTableTableTag = "" Then

                                   If sText.Trim.ToUpper.StartsWith("<TABLE ") Then
                                       msCustomTableTableTag = sText.Substring(0, sText.IndexOf(">") + 1)
                                   End If

                               End If
                               Do While nFieldHeightRest < nFieldHeight
                                   lTempLen = lEndPos

                                   lEndPos = InStr(lEndPos + 1, sText, "<tr")
                                   If lEndPos < Len(sText) And lEndPos <> 0 Then

                                       ' A row that only wraps a nested table (matched on its
                                       ' first 41 characters, in lower case) is not counted, since
                                       ' its height comes from the inner rows; it still serves as
                                       ' a break point.
                                       If LCase(Mid(sText, lEndPos, 41)) = "<tr  style='font-size: 9pt;' ><td><table " Then
                                       Else
                                           lTableBrowserCount = lTableBrowserCount + 1
                                       End If
                                       ' Same row-count estimate as above, without the per-row
                                       ' addend.
                                       nFieldHeightRest = nCharRowHeight * lTableBrowserCount * mnToleranceFactor
                                   Else
                                       Exit Do
                                   End If

                               Loop

                               lCurPos = Len(Left(sText, lTempLen))
                               If lTempLen = 0 Then
                                   msCheckTextPB = IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nFieldHeight) & "Höhe gesamt:" & gsCStr(nTextHeight) & "Höhe:" & gsCStr(nFieldHeightRest) & "Breite:" & gsCStr(nFieldWidth), "")
                                   lTempLen = 1
                               Else
                                   msCheckTextPB = Left(sText, lTempLen - 1) & IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nFieldHeight) & "Höhe gesamt:" & gsCStr(nTextHeight) & "Höhe:" & gsCStr(nFieldHeightRest) & "Breite:" & gsCStr(nFieldWidth), "") & "</table>"
                                   ' Split yields one more piece than there are matches, so
                                   ' comparing UBound values compares the counts of "<table" and
                                   ' "</table>". More openings mean the break fell inside a nested
                                   ' table, so the outer cell, row and table are closed too, and
                                   ' the remainder reopens a row, cell and inner table.
                                   If UBound(Split(msCheckTextPB, "<table")) > UBound(Split(msCheckTextPB, "</table>")) Then
                                       msCheckTextPB = msCheckTextPB & "</td></tr></table>"
                                       sRowsStart = "<tr><td><table>"
                                   End If
                               End If
                               ' A default table tag is used only when no table tag has been
                               ' cached.
                               If msCustomTableTableTag = "" Then
                                   msTempText = "<table width=100%  CELLSPACING=0 CELLPADDING=0 >"
                               Else
                                   msTempText = msCustomTableTableTag
                               End If
                               msTempText &= sRowsStart & Mid(sText, lTempLen)

                               mnCurrPageSize = nTextHeight - nFieldHeightRest - nTextHeight - 0 - mnCurrFooterHeight
                           Case "SerialNumbers", "SerialNumbersComb"

                               ' The delimiter comes from the general property, is forced to ";"
                               ' for the combined type, and falls back to ";" when the property is
                               ' empty.
                               Dim sSerialNumberDelimiter As String = gsGetGeneralProperty(moClientInfo, "SerialNumberTextDelimiter")
                               If sTextType = "SerialNumbersComb" Then sSerialNumberDelimiter = ";"
                               If sSerialNumberDelimiter = "" Then
                                   sSerialNumberDelimiter = ";"
                               End If
                               ' The semicolon in the standard font-size style is dropped in the
                               ' copy used for searching, so that with ";" as delimiter it is not
                               ' taken for a break point.
                               Dim sCheckText As String = sText.Replace("FONT-SIZE:" & msSTDCombTextFontSize & "pt;FONT-FAMILY", "FONT-SIZE:" & msSTDCombTextFontSize & "ptFONT-FAMILY")
                               Dim sSaveText As String
                               Dim bFirstLoop2 As Boolean = True


                               Dim bIsTableStart, bNextLoopHasTable As Boolean
                               Dim lBreakStartPos, lTablePos As Integer
                               ' Steps from delimiter to delimiter and measures each prefix as
                               ' Combinations_Variants until the free height is reached.
                               Do While nFieldHeightRest < nFieldHeight
                                   lTempLen = lEndPos
                                   bIsTableStart = bNextLoopHasTable
                                   If sTextType = "SerialNumbersComb" Then
                                       ' For the combined type the earlier of the next delimiter
                                       ' and the next "<tr" wins. A row start only wins when a
                                       ' delimiter follows it, and bNextLoopHasTable tells the
                                       ' next pass that the accepted point was a row start.
                                       lBreakStartPos = InStr(lEndPos + 1, sCheckText, sSerialNumberDelimiter)
                                       lTablePos = InStr(lEndPos + 1, sCheckText, "<tr")
                                       If lTablePos > 0 AndAlso lTablePos < lBreakStartPos Then
                                           lEndPos = lTablePos
                                           bNextLoopHasTable = True
                                       Else
                                           lEndPos = lBreakStartPos
                                           bNextLoopHasTable = False
                                       End If
                                   Else
                                       lEndPos = InStr(lEndPos + 1, sCheckText, sSerialNumberDelimiter)
                                   End If

                                   ' When no delimiter is left, the next <br> after the last
                                   ' accepted point is tried instead.
                                   If (lEndPos = 0 AndAlso lTempLen > 0) OrElse (lEndPos = 0 AndAlso lTempLen = 0 AndAlso bFirstLoop2) Then
                                       lEndPos = InStr(lTempLen + 1, sCheckText, "<br>")
                                   End If

                                   If lEndPos < Len(sText) And lEndPos <> 0 Then
                                       nFieldHeightRest = mnGetTextHeight(Left(sText, lEndPos), nFieldWidth, sTextType:="Combinations_Variants")
                                   Else
                                       Exit Do
                                   End If
                                   bFirstLoop2 = False
                               Loop


                               Dim sTextHelp As String = Left(sText, lTempLen)
                               lCurPos = Len(sTextHelp)
                               ' When nothing fits, the current page gets nothing and the whole
                               ' text is carried over.
                               If lTempLen = 0 Then
                                   msCheckTextPB = ""
                                   msTempText = sText
                               Else

                                   Dim bAddTableEnd As Boolean = False
                                   If sTextType = "SerialNumbersComb" Then
                                       ' LastIndexOf is 0-based. If the last serial-number row
                                       ' marker lies after the last "</TR>", that row is still
                                       ' open in the kept part and has to be closed.
                                       lTextLen = sTextHelp.LastIndexOf("id=""trSerialNumbers""")
                                       If lTextLen > 0 Then

                                           lNewTextLen = sTextHelp.LastIndexOf("</TR>")
                                           If lNewTextLen < lTextLen Then
                                               bAddTableEnd = True
                                           End If

                                       End If
                                   End If

                                   ' A tag delimiter is left out of the kept part; a one-character
                                   ' delimiter such as ";" stays at the end of the current page.
                                   If Left(sSerialNumberDelimiter, 1) = "<" Then
                                       msCheckTextPB = Left(sText, lTempLen)
                                   Else
                                       msCheckTextPB = Left(sText, lTempLen + 1)
                                   End If
                                   ' If the character taken after the break is "<", the break was
                                   ' at a tag, so that character is taken off again.
                                   If msCheckTextPB.EndsWith("<") Then msCheckTextPB = Left(sText, lTempLen)
                                   If mbDebug Then msCheckTextPB &= "Rest-Höhe vorher:" & gsCStr(nFieldHeight) & "Höhe gesamt:" & gsCStr(nTextHeight) & "Höhe:" & gsCStr(nFieldHeightRest) & "Breite:" & gsCStr(nFieldWidth)
                                   If bAddTableEnd Then msCheckTextPB &= "</td></tr>"

                                   ' Closes the cell, row and table that wrap the serial numbers
                                   ' on this page.
                                   msCheckTextPB &= "</TD></TR></TABLE>"
                                   ' The remainder reopens the same wrapping structure with the
                                   ' standard combination font size, spanning two columns.
                                   msTempText = "<TABLE  width=100% CELLSPACING=1 CELLPADDING=1 ><TR id='trSerialNumbers'><TD style='FONT-SIZE:" & msSTDCombTextFontSize & "pt;FONT-FAMILY: arial' COLSPAN=2>"

                                   If bAddTableEnd Then
                                       msTempText &= "<tr><td style='FONT-SIZE:8pt;FONT-FAMILY: arial'>"
                                   End If

                                   ' A tag delimiter is skipped by resuming five characters after
                                   ' the break; a row start is kept so the row reopens on the next
                                   ' page.
                                   If Left(sSerialNumberDelimiter, 1) = "<" Then
                                       msTempText &= Mid(sText, lTempLen + 5)
                                   ElseIf bIsTableStart Then
                                       msTempText &= Mid(sText, lTempLen)
                                   Else
                                       ' Otherwise the delimiter and the character after it are
                                       ' dropped, so "A; B" with ";" at 2 carries "B". If the
                                       ' delimiter is directly followed by <br>, that <br> is
                                       ' dropped as well.
                                       Dim sTableTest As String = Mid(sText, lTempLen + 2)

                                       If sTableTest.StartsWith("BR>") OrElse sTableTest.StartsWith("br>") Then
                                           msTempText &= Mid(sText, lTempLen + 5)
                                       Else
                                           msTempText &= Mid(sText, lTempLen + 2)
                                       End If

                                   End If

                                   mnCurrPageSize = nTextHeight - nFieldHeightRest - nTextHeight - 0 - mnCurrFooterHeight
                               End If
                           ' Break points are tried in a fixed order, each only when the one
                           ' before found no prefix that fits: "<1LI>" items, "</div>" blocks,
                           ' <br> lines, "<TR>" rows, "<LI>" items, and finally single words.
                           Case "PosText"
                               Dim lLiCount As Integer
                               Dim nTempCurrPageSize As Double
                               Dim lListZoomFactor As Double
                               If InStr(1, sText, "Montageöffnung") > 0 Then
                                   sText = sText
                               End If

                               Dim nTempFieldHeightRest As Double = 0
                               ' The zoom factor stays 1 throughout, so the heights below are used
                               ' unscaled.
                               lListZoomFactor = 1
                               Do While nFieldHeightRest < nFieldHeight
                                   lTempLen = lEndPos

                                   nTempFieldHeightRest = nFieldHeightRest

                                   lEndPos = InStr(lEndPos + 1, sText, "<1LI>")

                                   ' The "> 4" test means a marker in the first four characters
                                   ' never counts as a break point.
                                   If lEndPos < Len(sText) And lEndPos > 4 Then
                                       lLiCount = lLiCount + 1
                                       ' The height is the larger of item count × row height and
                                       ' the rendered height of the prefix. With 3 items, a row
                                       ' height of 0.5 and a rendered height of 1.8, 1.8 is used.
                                       nFieldHeightRest = lLiCount * nCharRowHeight * lListZoomFactor

                                       nListZoomFactor = mnGetTextHeight(Left(sText, lEndPos), nFieldWidth, True, True) * lListZoomFactor
                                       If nListZoomFactor > nFieldHeightRest Then
                                           nFieldHeightRest = nListZoomFactor
                                       End If
                                   Else
                                       Exit Do
                                   End If

                               Loop

                               lCurPos = Len(Left(sText, lTempLen))

                               If lTempLen > 0 Then
                                   ' The kept part ends before the item that no longer fits, with
                                   ' any debug text in front.
                                   msCheckTextPB = IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nFieldHeight) & "Höhe gesamt:" & gsCStr(nTextHeight) & "Höhe:" & gsCStr(nTempFieldHeightRest) & "Höhe nä Umbruch:" & gsCStr(nFieldHeightRest) & "Breite:" & gsCStr(nFieldWidth) & "CharPerRow:" & gsCStr(mlGetCharacterPerRow(moClientInfo, Left(sText, lTempLen - 1), CType(nFieldWidth, Decimal), True, nCharWith)), "") & Left(sText, lTempLen - 1)
                                   ' The remainder reopens the list as ordered if the text
                                   ' contains "<ol>", otherwise as unordered.
                                   msTempText = IIf(InStr(1, sText, "<ol>") > 0, "<ol>", "<ul>") & Mid(sText, lTempLen)

                                   ' Only the height that fitted (the value before the overflowing
                                   ' marker) is added to the used page size.
                                   mnCurrPageSize += nTempFieldHeightRest * lListZoomFactor

                               Else

                                   Do While nFieldHeightRest < nFieldHeight
                                       lTempLen = lEndPos

                                       nTempFieldHeightRest = nFieldHeightRest

                                       ' The + 6 places lEndPos just past "</div>", so a missing
                                       ' match gives 6, which the "> 6" test rejects.
                                       lEndPos = InStr(lEndPos + 1, sText, "</div>") + 6

                                       If lEndPos < Len(sText) And lEndPos > 6 Then
                                           lLiCount = lLiCount + 1
                                           nFieldHeightRest = lLiCount * nCharRowHeight * lListZoomFactor

                                           nListZoomFactor = mnGetTextHeight(Left(sText, lEndPos), nFieldWidth, True, True) * lListZoomFactor
                                           If nListZoomFactor > nFieldHeightRest Then
                                               nFieldHeightRest = nListZoomFactor
                                           End If
                                       Else
                                           Exit Do
                                       End If

                                   Loop

                                   lCurPos = Len(Left(sText, lTempLen))

                                   If lTempLen > 0 Then
                                       msCheckTextPB = IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nFieldHeight) & "Höhe gesamt:" & gsCStr(nTextHeight) & "Höhe:" & gsCStr(nTempFieldHeightRest) & "Höhe nä Umbruch:" & gsCStr(nFieldHeightRest) & "Breite:" & gsCStr(nFieldWidth) & "CharPerRow:" & gsCStr(mlGetCharacterPerRow(moClientInfo, Left(sText, lTempLen - 1), CType(nFieldWidth, Decimal), True, nCharWith)), "") & Left(sText, lTempLen - 1)
                                       ' The remainder starts right after the last "</div>" that
                                       ' fitted, so it begins with a whole block.
                                       msTempText = Mid(sText, lTempLen)

                                       mnCurrPageSize += nTempFieldHeightRest * lListZoomFactor
                                       mCheckForBreakInTable(msCheckTextPB, msTempText)
                                   Else

                                       nFieldHeightRest = 0
                                       lEndPos = 0


                                       Do While nFieldHeightRest < nFieldHeight
                                           lTempLen = lEndPos

                                           nTempFieldHeightRest = nFieldHeightRest

                                           ' lEndPos ends up just past the <br>, so a missing
                                           ' match gives 4 and is rejected by the "> 4" test.
                                           lEndPos = InStr(lEndPos + 1, sText, "<br>") + 4


                                           If lEndPos < Len(sText) And lEndPos > 4 Then
                                               nFieldHeightRest = mnGetTextHeight(Left(sText, lEndPos), nFieldWidth, True, True) * lListZoomFactor
                                           Else
                                               Exit Do
                                           End If

                                       Loop

                                       lCurPos = Len(Left(sText, lTempLen))

                                       If lTempLen > 0 Then
                                           ' lTempLen − 5 ends the kept part just before the <br>,
                                           ' which is then dropped; the kept part gets a closing
                                           ' </DIV> and the remainder an opening <DIV>. For
                                           ' "ab<br>cd" the <br> is at 3 and lTempLen is 7, so
                                           ' "ab" is kept and "cd" carried.
                                           msCheckTextPB = Left(sText, lTempLen - 5) & "</DIV>" & IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nFieldHeight) & "Höhe gesamt:" & gsCStr(nTextHeight) & "Höhe:" & gsCStr(nTempFieldHeightRest) & "Breite:" & gsCStr(nFieldWidth), "")
                                           msTempText = "<DIV>" & Mid(sText, lTempLen + 0)

                                           mnCurrPageSize += nTempFieldHeightRest * lListZoomFactor
                                           mCheckForBreakInTable(msCheckTextPB, msTempText)
                                       Else


                                           nFieldHeightRest = 0
                                           lEndPos = 0


                                           Do While nFieldHeightRest < nFieldHeight
                                               lTempLen = lEndPos

                                               nTempFieldHeightRest = nFieldHeightRest

                                               lEndPos = InStr(lEndPos + 1, sText, "<TR>")


                                               If lEndPos < Len(sText) And lEndPos > 4 Then
                                                   ' Rows are measured with mdGetBrowserTextHeight,
                                                   ' which takes the width as a string.
                                                   nFieldHeightRest = mdGetBrowserTextHeight(Left(sText, lEndPos), gsCStr(nFieldWidth))

                                               Else
                                                   Exit Do
                                               End If

                                           Loop

                                           lCurPos = Len(Left(sText, lTempLen))

                                           If lTempLen > 0 Then
                                               ' The kept table is filled with a full-height empty
                                               ' row and closed.
                                               msCheckTextPB = Left(sText, lTempLen - 1) & IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nFieldHeight) & "Höhe gesamt:" & gsCStr(nTextHeight) & "Höhe:" & gsCStr(nTempFieldHeightRest) & "Breite:" & gsCStr(nFieldWidth), "") & "<TR height=100%><TD>&nbsp;</TD></TR></TABLE>"
                                               ' The remainder reopens with a copy of the first
                                               ' "<TABLE" tag in the text, up to its closing ">".
                                               Dim lTableTagStart As Integer = InStr(1, sText, "<TABLE")
                                               Dim lTableTagEnd As Integer = InStr(lTableTagStart, sText, ">", True)
                                               Dim sTableTag As String = Mid(sText, lTableTagStart, lTableTagEnd - lTableTagStart + 1)
                                               msTempText = sTableTag & Mid(sText, lTempLen + 0)

                                               mnCurrPageSize = nTextHeight - nFieldHeightRest - nTextHeight - 0 - mnCurrFooterHeight
                                           Else

                                               nFieldHeightRest = 0
                                               lEndPos = 0


                                               Do While nFieldHeightRest < nFieldHeight
                                                   lTempLen = lEndPos

                                                   nTempFieldHeightRest = nFieldHeightRest

                                                   ' Plain "<LI>" items are scanned like the "<1LI>"
                                                   ' items above, with the same item-count and
                                                   ' rendered-height rule.
                                                   lEndPos = InStr(lEndPos + 1, sText, "<LI>")


                                                   If lEndPos < Len(sText) And lEndPos > 4 Then

                                                       lLiCount = lLiCount + 1
                                                       nFieldHeightRest = lLiCount * nCharRowHeight * lListZoomFactor

                                                       nListZoomFactor = mnGetTextHeight(Left(sText, lEndPos), nFieldWidth, True, True) * lListZoomFactor
                                                       If nListZoomFactor > nFieldHeightRest Then
                                                           nFieldHeightRest = nListZoomFactor
                                                       End If
                                                   Else
                                                       Exit Do
                                                   End If

                                               Loop

                                               lCurPos = Len(Left(sText, lTempLen))

                                               If lTempLen > 0 Then
                                                   msCheckTextPB = IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nFieldHeight) & "Höhe gesamt:" & gsCStr(nTextHeight) & "Höhe:" & gsCStr(nTempFieldHeightRest) & "Höhe nä Umbruch:" & gsCStr(nFieldHeightRest) & "Breite:" & gsCStr(nFieldWidth) & "CharPerRow:" & gsCStr(mlGetCharacterPerRow(moClientInfo, Left(sText, lTempLen - 1), CType(nFieldWidth, Decimal), True, nCharWith)), "") & Left(sText, lTempLen - 1)
                                                   msTempText = IIf(InStr(1, sText, "<ol>") > 0, "<ol>", "<ul>") & Mid(sText, lTempLen)
                                                   mnCurrPageSize += nTempFieldHeightRest * lListZoomFactor
                                                   mCheckForBreakInTable(msCheckTextPB, msTempText)
                                               Else

                                                   nFieldHeightRest = 0
                                                   lEndPos = 0


                                                   Do While nFieldHeightRest < nFieldHeight
                                                       lTempLen = lEndPos
                                                       nTempFieldHeightRest = nFieldHeightRest


                                                       ' Moves to just past the next space. A ">" found no
                                                       ' later than the next "<" means the space sits
                                                       ' inside a tag, so the search resumes at that ">" to
                                                       ' step over the tag.
                                                       Do
                                                           lEndPos = InStr(lEndPos + 1, sText, " ") + 1
                                                           Dim lNextTagEnd, lNextTagStart As Integer
                                                           lNextTagEnd = InStr(lEndPos - 1, sText, ">", True)
                                                           lNextTagStart = InStr(lEndPos - 1, sText, "<", True)
                                                           If lNextTagEnd > 0 AndAlso lNextTagEnd <= lNextTagStart Then
                                                               lEndPos = lNextTagEnd
                                                           Else
                                                               Exit Do
                                                           End If

                                                       Loop

                                                       If lEndPos < Len(sText) And lEndPos > 1 Then
                                                           nFieldHeightRest = mnGetTextHeight(Left(sText, lEndPos), nFieldWidth, True, True) * lListZoomFactor
                                                       Else
                                                           Exit Do
                                                       End If

                                                   Loop

                                                   lCurPos = Len(Left(sText, lTempLen))

                                                   If lTempLen > 0 Then
                                                       ' The kept part ends at the last word that fitted,
                                                       ' closed with </DIV>, and the remainder reopens a
                                                       ' <DIV>.
                                                       msCheckTextPB = Left(sText, lTempLen - 1) & "</DIV>" & IIf(mbDebug, "Rest-Höhe vorher:" & gsCStr(nFieldHeight) & "Höhe gesamt:" & gsCStr(nTextHeight) & "Höhe:" & gsCStr(nTempFieldHeightRest) & "Breite:" & gsCStr(nFieldWidth), "")
                                                       msTempText = "<DIV>" & Mid(sText, lTempLen + 0)
                                                       ' Here the used page size grows by the rendered
                                                       ' height of the kept text and not by the last loop
                                                       ' value.
                                                       mnCurrPageSize += mnGetTextHeight(Left(sText, lTempLen), nFieldWidth, True, True) * lListZoomFactor
                                                       mCheckForBreakInTable(msCheckTextPB, msTempText)
                                                   Else
                                                       ' Not even one word fits, so the whole text is
                                                       ' carried over and its full height is still added to
                                                       ' the used page size.
                                                       msCheckTextPB = ""
                                                       msTempText = sText
                                                       mnCurrPageSize += mnGetTextHeight(sText, nFieldWidth, True, True) * lListZoomFactor
                                                   End If
                                               End If
                                           End If
                                       End If
                                   End If
                               End If

                       End Select

                       ' These per-page counters are cleared after any split so the next page
                       ' starts from zero.
                       mnCurrPageRestHeight = 0
                       mdCalculatedMaxOffsetHeight = 0
                       mnMaxTextLen = 0
                   End If
               Else
                   ' With extra height reserved or without it, a page with no room left gets
                   ' nothing and the whole text is carried over.
                   If cAddHeight > 0 Then
                       msTempText = sText
                       msCheckTextPB = ""
                   Else
                       msTempText = sText
                       msCheckTextPB = ""
                   End If

               End If

           Catch ex As Exception
               ' Errors are logged, and the whole text is returned with nothing carried over.
               moClientInfo.LogSysEvent("Error in msCheckTextPB:" & StringFunctions.vbCrLf & ex.Message)
               msCheckTextPB = sText
               msTempText = ""
           End Try

       End Function


End Class
