' Estimates how many printed rows an HTML text fragment fills in a form field, and loads one print
' form's settings into the class fields those estimates and the rest of the print code read.
' mbInitGlobals reads the form's Params, PageSize and Margins strings and sets font sizes,
' character width and height factors, page height and width, and a set of flags. It has to run
' before mlShortDivRowsCount, whose markup normalisation matches the font-size style string built
' there. mlShortDivRowsCount either hands off to mlShortDivRowsCount_old, which counts line feeds,
' or walks each DIV block and adds its estimated row count. Each method logs errors through
' moClientInfo and then rethrows them.
Option Strict Off
Option Explicit On

Imports dorrador.Sys
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.InteropFunctions
Imports dorrador.FrontendApp.Main
Imports dorrador.FrontendApp.Main.Controls
Imports dorrador.FrontendApp.File
Imports dorrador.BusinessObjects.Documents
Imports dorrador.FrontendApp.Sales
Imports dorrador.Interfaces.Print

Imports System.Text.RegularExpressions
Imports dorrador.BusinessObjects.DataView
Imports dorrador.BusinessObjects
Imports dorrador.Sys.UI

Partial Public Class DataFunctions
	'local variable(s) to hold property value(s)
	
	'################################################################
	
	'Form Specifications
	
	Private Function mlShortDivRowsCountOverflowOLD(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sText As String, ByVal lCharPerRow As Integer) As Integer
		Dim nLook, nCalcPos, nMyCharPerRow As Integer
		Dim sTextCut As String
		Dim nTextLen As Integer
		Dim nLookCRLF As String
		Dim nCharMul As Double
		Dim nMultiplikator As Integer
		
		sTextCut = msCutHTMLFromText(sText)
		
		nTextLen = Len(sTextCut)
		If nTextLen > 0 Then 
			' nCharMul is the percentage of "narrow" characters in the tag-free text. For example,
			' "lit a" has length 5, and its l, i, t and space make 4 narrow characters, so
			' nCharMul is 80. Empty text gives 1.
			nCharMul = (mlCountChar(sTextCut, "l", False) + mlCountChar(sTextCut, "r", False) + mlCountChar(sTextCut, "i", False) + mlCountChar(sTextCut, "t", False) + mlCountChar(sTextCut, ",", False) + mlCountChar(sTextCut, "'", False) + mlCountChar(sTextCut, ":", False) + mlCountChar(sTextCut, " ", False) + mlCountChar(sTextCut, "!", False) + mlCountChar(sTextCut, """", False) + mlCountChar(sTextCut, "f", False) + mlCountChar(sTextCut, "(", False) + mlCountChar(sTextCut, ")", False) + mlCountChar(sTextCut, ".", False)) / nTextLen * 100 + 0
		Else 
			nCharMul = 1 + 0
		End If
		' A narrow-character share at or below mlLittleCharTolerance is raised to that tolerance,
		' so the row width is always widened by at least that much.
		If nCharMul <= mlLittleCharTolerance Then 
			nMultiplikator = mlLittleCharTolerance
		Else 
			nMultiplikator = glCInt(nCharMul)
		End If
		' Widens the row capacity by nMultiplikator percent. For example, 40 characters at 80
		' percent gives 40 + 32 = 72 characters per row.
		lCharPerRow = lCharPerRow + glCInt(lCharPerRow * (nMultiplikator / 100))
		
		nLookCRLF = Chr(10)
		
		Try
			nLook = 0
			nCalcPos = 0
			nMyCharPerRow = 0
			
			sTextCut = msCutHTMLFromText(sText)
			nTextLen = Len(sText)
			
			' Each segment between two line feeds that is longer than the widened row adds its
			' length divided by the row width, converted by glCInt. Shorter segments add nothing,
			' so the result counts overflow rows only. Text after the last line feed is not
			' counted.
			If InStr(1, sTextCut, nLookCRLF, False) > 0 Then 
				Do 
					nCalcPos = InStr(nLook + 1, sTextCut, nLookCRLF, False)
					If nCalcPos = 0 Then Exit Do
					If nCalcPos - nLook > lCharPerRow Then
						Try 
							nMyCharPerRow = nMyCharPerRow + glCInt((nCalcPos - nLook) / lCharPerRow)
						Catch ex As Exception
							nMyCharPerRow = nMyCharPerRow + 1
						End Try
					End If
					nLook = nCalcPos
				Loop 
			End If
			
			mlShortDivRowsCountOverflowOLD = nMyCharPerRow
		Catch ex As Exception
			moClientInfo.LogSysEvent("Error in mlShortDivRowsCountOverflow:" & vbCrLf & ex.Message)
			Throw ex
		End Try
		
	End Function
	
	Private Function mlShortDivRowsCount(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal sText As String, ByVal dFieldWidth As Decimal, ByVal nMyCharWidth As Double) As Integer
		Dim nLook, nCalcPos, nLength As Integer
		Dim sTextCut As String
		Dim sTextSearch As String
		Dim sTextOrg As String
		Dim sLook As String
		Dim nRows As Integer
		
		sTextOrg = sText
		
		' With the alternate count switched on, the result is the number of line feeds, counted by
		' mlShortDivRowsCount_old.
		If mbUseAlternateDivCount Then
			Return mlShortDivRowsCount_old(oClientInfo, sText, Chr(10))
		End If
		
		sLook = "<DIV"
		
		Try
			
			'nur eine zeile haben
			sTextCut = msCutHTMLFromText(sText)
			' sTextCut is the visible text with every line-break character removed. It is only
			' used for the empty check and for the first-character comparison further down.
			sTextCut = Replace(sTextCut, Chr(10), "", True) '\n
			sTextCut = Replace(sTextCut, Chr(11), "", True) '\v
			sTextCut = Replace(sTextCut, Chr(13), "", True) '\r
			
			' Text with no visible characters returns False, which the Integer return type turns
			' into 0.
			If Len(sTextCut) = 0 Then Return False
			sText = Replace(sText, Chr(10), "", True) '\n
			sText = Replace(sText, Chr(11), "", True) '\v
			sText = Replace(sText, Chr(13), "", True) '\r
			
			' Normalises the markup so each visible line sits in one plain <DIV>. Empty DIVs and
			' the wrapper added by browser height calculation are dropped, and DIVs carrying the
			' form's default font-size style become bare <DIV> tags.
			sText = Replace(sText, "<DIV></DIV>", "", False)
			sText = Replace(sText, "<DIV id=innerDiv name=""innerDiv""><DIV>", "", False) 'Inserted by Browser Height Calc
			sText = Replace(sText, "<div " & msFormSTDFontSize & " >", "<DIV>", False)
			'kuerzt fuer Rechnungen und Lieferscheine zusammengefasste Dokumente, da ungleiche Zeilen
			'an mehrere Seiten vorkommen und sonst das Layout zerstoeren
			
			If gbGetGeneralPropertyCache(oClientInfo, "OrderPrintCutTDDIV", 0) Then
				sText = Replace(sText, "<td><div>", "<td>", False) 'for browser height calc
				sText = Replace(sText, "<td> <div>", "<td>", False) 'for classic print html
			End If
			
			
			'single Group
			While InStr(1, sText, "<DIV><DIV>", False)
				sText = Replace(sText, "<DIV><DIV>", "<DIV>", False)
			End While
			
			'single Group
			While InStr(1, sText, "</DIV></DIV>", False)
				sText = Replace(sText, "</DIV></DIV>", "</DIV>", False)
			End While
			
			sText = Replace(sText, "> </", "></", True) 'avoid empty rows
			
			sTextSearch = sText
			
			' When the plain text and the markup start with the same character, the text begins
			' before any tag, and that leading text counts as one row.
			If Left(sTextCut, 1) = Left(sTextSearch, 1) Then nRows = nRows + 1
			Dim bMultiDivAllowed As Boolean = False
			' FormPrintShortDiv_MultiDivLines decides whether a block that wraps may add all of
			' its estimated rows. Without it, such a block adds at most two rows.
			Dim sMultiDivAllowed As String = gsGetGeneralPropertyCache(oClientInfo, "FormPrintShortDiv_MultiDivLines", 0)
			If sMultiDivAllowed.bIsNotNullOrEmpty Then bMultiDivAllowed = gbCBool(sMultiDivAllowed)
			
			nLength = Len(sText)
			nLook = -3
			Do
				'calculating start tag
				nCalcPos = InStr(nLook + 3, sTextSearch, sLook, False)
				
				If nCalcPos Then
					
					Dim nStartText, nEndText As Integer
					Dim sText2 As String
					
					nStartText = 0
					nEndText = 0
					
					' The block content runs from just after the opening tag's ">" to just before
					' the next "</DIV". If no closing tag follows, nEndText is below nStartText
					' and the content stays empty.
					nStartText = InStr(nCalcPos, sTextSearch, ">", False) + 1
					nEndText = InStr(nStartText, sTextSearch, "</DIV", False) - 1
					sText2 = ""
					If (nEndText - nStartText) >= 0 Then
						sText2 = Mid(sText, nStartText, nEndText - nStartText + 1)
					End If
					
					
					Dim sTextTilHTTag As String = sText2
					
					' When the content holds a nested <div, sTextTilHTTag is cut at that tag, so
					' only the text before it is measured.
					Dim itag As Integer = InStr(-1, sText2, "<div", False)
					
					If itag > 0 Then
						sTextTilHTTag = Left(sText2, itag)
					End If
					
					
					Dim lInitRows As Integer = 0
					
					sText2 = msCutHTMLFromText(sText2)
					
					'nur html tags
					Dim sReplaceResult As String = Replace(sText2, " ", "", True)
					' A block that holds only tags and spaces adds a row only if its markup
					' contains &nbsp;.
					If sReplaceResult = "" Then
						
						' A block with no visible text still takes a row when it holds &nbsp;.
						If InStr(1, sTextTilHTTag, "&nbsp;", True) > 0 Then
							nRows = nRows + 1
						End If
						
					Else
						
						' Bold characters are counted before the tags are stripped, because bold
						' can only be detected from the markup.
						Dim lBoldChars As Integer = mlGetBoldChars(sTextTilHTTag)
						
						sTextTilHTTag = msCutHTMLFromText(sTextTilHTTag)
						Dim lCharPerRow As Integer
						
						' Row capacity comes from the field width and the character width for this
						' text.
						lCharPerRow = mlGetCharacterPerRow(oClientInfo, sTextTilHTTag, dFieldWidth, True, nMyCharWidth)
						
						Dim nRowEstimate As Integer
						Dim lLen As Integer
						lLen = Len(sTextTilHTTag)
						
						Dim nBoldFactor As Integer
						
						' PrintText_BoldFactor defaults to 10 when it is missing or 0.
						nBoldFactor = glCInt(gsGetGeneralPropertyCache(moClientInfo, "PrintText_BoldFactor", 0))
						
						If nBoldFactor = 0 Then nBoldFactor = 10
						
						' Shrinks row capacity by the bold share scaled by the factor. For
						' example, 60 characters per row with 20 bold characters out of 40 and
						' factor 10 gives 60 × (10 × 20 / 40) / 100 = 3, so capacity drops to 57.
						If lLen > 0 AndAlso lBoldChars > 0 Then
							lCharPerRow = lCharPerRow - glCInt(lCharPerRow * ((nBoldFactor * lBoldChars) / lLen) / 100)
						End If
						
						
						' The estimate is the text length divided by capacity, plus 0.55,
						' converted by glCInt. For example, 100 / 57 = 1.75, plus 0.55 gives 2.30.
						' Estimates above 9 are padded by 10 percent, so 12 becomes 13.2 before
						' conversion. A capacity below 1 counts as one row.
						If lCharPerRow < 1 Then
							nRowEstimate = 1
						Else
							nRowEstimate = glCInt(Len(sTextTilHTTag) / lCharPerRow + 0.55)
							If nRowEstimate > 9 Then nRowEstimate = glCInt(nRowEstimate * 1.1)
						End If
						
						If lInitRows > nRowEstimate Then nRowEstimate = lInitRows
						
						If nRowEstimate > 1 Then
							If bMultiDivAllowed Then
								nRows = nRows + nRowEstimate
							Else
								nRows = nRows + 2
							End If
						Else
							nRows = nRows + 1
						End If
						
					End If
					
					' The next search starts three characters past this "<DIV", so it skips the
					' tag just handled.
					nLook = nCalcPos
				Else
					Exit Do
				End If
			Loop
			
			mlShortDivRowsCount = nRows
		Catch ex As Exception
			moClientInfo.LogSysEvent("Error in mlShortDivRowsCount:" & vbCrLf & ex.Message)
			Throw ex
		End Try
		
	End Function
	
	''' <summary>
	''' sText is ByRef and is changed at the next step. The only caller in this class passes its own
	''' ByVal copy.
	''' </summary>
	Private Function mlShortDivRowsCount_old(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByRef sText As String, ByRef sLook As String) As Integer
		Dim nCalcPos, nLength As Integer
		Dim sTextCut As String
		Dim nDivCounter As Integer
		
		Try
			
			'nur eine zeile haben
			sText = Replace(sText, sLook & "<DIV></DIV>", "", True)
			sTextCut = msCutHTMLFromText(sText)
			
			sTextCut = Replace(sTextCut, Chr(11), "", True) '\v
			sTextCut = Replace(sTextCut, Chr(13), "", True) '\r
			
			nLength = Len(sText)
			
			' Counts each occurrence of sLook in the tag-free text, except at position 1 and
			' except where the character before it is also sLook. For example, "a" + LF + LF + "b"
			' has line feeds at positions 2 and 3, and only position 2 counts, giving 1.
			If InStr(1, sTextCut, sLook, False) > 0 And sTextCut <> Chr(13) Then
				Do 
					nCalcPos = InStr(nCalcPos + 1, sTextCut, sLook, False)
					
					If nCalcPos Then
						If nCalcPos - 1 > 0 Then
							If InStr(1, Mid(sTextCut, nCalcPos - 1, 1), sLook, True) = 0 Then
								nDivCounter = nDivCounter + 1
							End If
						End If
					Else
						Exit Do
					End If
				Loop 
			End If
			
			mlShortDivRowsCount_old = nDivCounter
		Catch ex As Exception
			moClientInfo.LogSysEvent("Error in mlShortDivRowsCount:" & vbCrLf & ex.Message)
			Throw ex
		End Try
		
	End Function
	
	'Globale Daten füllen
	Private Function mbInitGlobals(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal nMemberId As Integer, ByVal sFormID As String, ByVal sPreview As String) As Boolean
		Dim sParams, sPageSize As String
		Dim sPosDocSizeHeight As String
		
		Dim sDefaultFontSizeNum, sCharMultW, sCharMultH As String
		Dim nTopMarginPrint, nBottomMarginPrint As Double
		
		'default 12 cpi hor. aus def 10 cpi font - hor stretch 20%
		'default 6 lines per inch  aus def 7 lines per inch - ver. stretch 15 %
		Dim dCharWidthFactor As Double = 0.024
		Dim dCharHeightFactor As Double = 0.0395
		
		Try 
			
			'####################################################################
			' Fontgroessen Festlegen, Abhängigkeiten in der Style Angabe ok
			
			sParams = DataMethods.gsGetDBValueCache(oClientInfo,  "Params", "tdPrintForms", "FormID=" & glCInt(sFormID), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
			
			' With no Params stored for the form, the defaults are automatic page breaks on, a 9
			' pt default font and a page-break factor of 1.
			If sParams = "" Then
				sParams = "AutoPB:-1;DefaultFontHeight:9;PBFactor:1"
			End If
			
			msFormFontFamily = gsGetTagValue(sParams, "FontFamily")
			
			If msFormFontFamily <> "" Then
				msFormFontFamilyName = msFormFontFamily
				Try 
					' A matching row in tdPrintFormFonts overrides either factor that it fills.
					' Any failure in this lookup is ignored and the defaults are kept.
					Dim rs As Sys.Data.Recordset = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPrintFormFonts", "fontname " & gsStr2SqlClause(msFormFontFamily), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
					If Not rs.EOF Then
						If rs.Item("CharHeightFactor").sValue.Length > 0 Then dCharHeightFactor = CDbl(rs.Item("CharHeightFactor").cValue)
						If rs.Item("CharWidthFactor").sValue.Length > 0 Then dCharWidthFactor = CDbl(rs.Item("CharWidthFactor").cValue)
					End If
				Catch ex As Exception
				End Try
				' msFormFontFamily becomes a ready-made style attribute, while
				' msFormFontFamilyName keeps the plain font name for comparisons.
				msFormFontFamily = "style='Font-Family:" & msFormFontFamily & ";'"
			End If
			
			' For Courier, the general properties set both factors. A value of 0 or one that
			' cannot be parsed falls back to 0.024 for width and 0.0422 for height.
			If LCase(msFormFontFamilyName) = "courier" Then
				Dim sValue As String = gsGetGeneralProperty(oClientInfo, "PrintFormsCourierCharWidthFactor", Nothing, 0, 0)
				
				If DataTypeFunctions.gcCCur(sValue) = 0 Then
					dCharWidthFactor = 0.024
				Else
					dCharWidthFactor = CDbl(DataTypeFunctions.gcCCur(sValue))
				End If
				
				sValue = gsGetGeneralProperty(oClientInfo, "PrintFormsCourierCharHeightFactor", Nothing, 0, 0)
				
				If DataTypeFunctions.gcCCur(sValue) = 0 Then
					dCharHeightFactor = 0.0422
				Else
					dCharHeightFactor = CDbl(DataTypeFunctions.gcCCur(sValue))
				End If
				
			End If
			mdCharHeightFactor = dCharHeightFactor
			
			'####################################################################
			' Heightfactor für PDF Ausgabe
			
			Dim cPDFHeightFactor As Decimal = DataTypeFunctions.gcCCur(gsGetGeneralProperty(oClientInfo, "PDFPrintHeightFactor", Nothing, 0, 0))
			' Only positive PDF factors replace mcPDFHeightFactor and mcPDFWidthFactor. Otherwise
			' those fields keep whatever value they already hold.
			If cPDFHeightFactor > 0 Then
				mcPDFHeightFactor = cPDFHeightFactor
			End If
			
			Dim cPDFWidthFactor As Decimal = DataTypeFunctions.gcCCur(gsGetGeneralProperty(oClientInfo, "PDFPrintWidthFactor", Nothing, 0, 0))
			If cPDFWidthFactor > 0 Then
				mcPDFWidthFactor = cPDFWidthFactor
			End If
			
			'####################################################################
			' Papiergroesse festlegen
			
			msFormPageSizeParam = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "PageSize", "tdPrintForms", "FormID=" & glCInt(sFormID), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
			
			' PageSize is semicolon-separated, with the height in field 2 and the width in field
			' 1. Commas become dots so Val can parse them.
			msFormHeight = Replace(Split(msFormPageSizeParam, ";")(2), ",", ".", True)
			
			Dim sMargins As String
			
			sMargins = Sys.Data.DataMethods.gsGetDBValueCache(moClientInfo, "Margins", "tdPrintForms", "FormID=" & glCInt(sFormID), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
			
			sPageSize = Split(sMargins, ";")(4)
			' Margins needs at least five fields, or the Split index throws. The printable height
			' is the page height minus the top and bottom margins: 29.7 − 1.5 − 2 gives 26.2.
			nTopMarginPrint = Val(Replace(Split(sMargins, ";")(2), ",", ".", True))
			nBottomMarginPrint = Val(Replace(Split(sMargins, ";")(3), ",", ".", True))
			msFormHeight = Replace(gsCStr(Val(msFormHeight) - nBottomMarginPrint - nTopMarginPrint), ",", ".", True)
			
			msFormWidth = Replace(Split(msFormPageSizeParam, ";")(1), ",", ".", True)
			
			msFormID = sFormID
			msPreview = sPreview
			
			'####################################################################
			' Autopagebreak
			sParams = Sys.Data.DataMethods.gsGetDBValueCache(oClientInfo,  "Params", "tdPrintForms", "FormID=" & glCInt(sFormID), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
			
			' mbUseAutoPB is only ever set to True here. If the tag is not "-1", the field keeps
			' its earlier value.
			If gsGetTagValue(sParams, "AutoPB") = "-1" Then
				mbUseAutoPB = True
			End If
			
			If gsGetTagValue(sParams, "BrowserHeightCalc") = "-1" Then
				mbBrowserHeightCalc = True
			End If
			
			Dim sPBFact As String = gsGetTagValue(sParams, "PBFactor")
			' A missing page-break factor means 1.0. The comma is converted so myVal reads it as a
			' decimal.
			If sPBFact = "" Then sPBFact = "1,0" ' Old Default Value
			mnToleranceFactor = myVal(Replace(sPBFact, ",", ".", True))
			
			Dim sBRFact As String = gsGetTagValue(sParams, "BRFactor")
			If sBRFact = "" Then sBRFact = "1,0"
			mnBRToleranceFactor = myVal(Replace(sBRFact, ",", ".", True))
			'####################################################################
			' Daten Bedingte Values
			msFormSTDFontSize = gsGetTagValue(sParams, "DefaultFontHeight")
			
			' A missing DefaultFontHeight means a 9 pt form font and an 8 pt combined-text font.
			If msFormSTDFontSize = "" Then
				msFormSTDFontSize = gsCStr(9)
				msSTDCombTextFontSize = gsCStr(8)
				mnSTDCombTextFontHeight = gsCStr(8 * mdCharHeightFactor)
			End If
			
			' "na" clears every font-size string, so no size style is applied. The combined-text
			' height is still computed for 8 pt.
			If msFormSTDFontSize = "na" Then
				msFormSTDFontSize = ""
				msFormSTDFontSize2 = ""
				msSTDCombTextFontSize = ""
				mnSTDCombTextFontHeight = gsCStr(8 * mdCharHeightFactor)
			Else
				msFormSTDFontSize2 = msFormSTDFontSize
				' Combined text is one point smaller than the form font. For example, 10 pt gives
				' 9, and 9 × 0.0395 = 0.3555.
				msSTDCombTextFontSize = gsCStr(glCInt(msFormSTDFontSize) - 1)
				mnSTDCombTextFontHeight = gsCStr((glCInt(msFormSTDFontSize) - 1) * mdCharHeightFactor)
				
				' mlShortDivRowsCount later replaces DIVs that carry exactly this style string.
				msFormSTDFontSize = "style='font-size:" & msFormSTDFontSize & "pt'"
			End If
			
			sDefaultFontSizeNum = gsGetTagValue(sParams, "DefaultFontHeight")
			
			Dim lDefaultFontSize As Integer
			
			lDefaultFontSize = glCInt(sDefaultFontSizeNum)
			
			' For example, a 10 pt font gives a width of 0.24 and a row height of 0.395, while 8
			' pt uses a fixed row height of 0.333. In PDF mode both values are scaled by the PDF
			' factors. A missing or zero size falls back to 0.3 and 0.4, even though the font-size
			' string above defaults to 9.
			If lDefaultFontSize > 0 Then
				nCharWith = lDefaultFontSize * dCharWidthFactor
				If lDefaultFontSize = 8 Then
					nCharRowHeight = 0.333
				Else
					nCharRowHeight = lDefaultFontSize * mdCharHeightFactor
				End If
				If oClientInfo.oSessionCache.glGetValue("AspPrint", "Mode", "Pdf", 0) = -1 Then
					nCharRowHeight *= mcPDFHeightFactor
					nCharWith *= mcPDFWidthFactor
				End If
			Else
				nCharWith = 0.3
				nCharRowHeight = 0.4
			End If
			
			' These optional multipliers scale the computed character width and row height after
			' PDF scaling.
			sCharMultW = gsGetTagValue(sParams, "DefaultCharWidthMult")
			If sCharMultW <> "" Then
				
				nCharWith = nCharWith * myVal(Replace(sCharMultW, ",", ".", True))
			End If
			
			sCharMultH = gsGetTagValue(sParams, "DefaultCharHeightMult")
			If sCharMultH <> "" Then
				
				nCharRowHeight = nCharRowHeight * myVal(Replace(sCharMultH, ",", ".", True))
				
			End If
			sPosDocSizeHeight = gsGetTagValue(sParams, "PosDocHeight")
			' "na" and empty both leave msPosDocumentHeight empty.
			If sPosDocSizeHeight <> "" And sPosDocSizeHeight <> "na" Then
				
				msPosDocumentHeight = sPosDocSizeHeight
			Else
				msPosDocumentHeight = ""
			End If
			
			
			' Block, footer and header page breaks are on by default, but only while automatic
			' page breaks are on.
			If (gsGetTagValue(sParams, "PBBlockCalc") = "" Or gsGetTagValue(sParams, "PBBlockCalc") = "-1") And mbUseAutoPB = True Then
				mbPBBlockCalc = True
			Else
				mbPBBlockCalc = False
			End If
			
			If (gsGetTagValue(sParams, "FooterPB") = "" Or gsGetTagValue(sParams, "FooterPB") = "-1") And mbUseAutoPB = True Then
				mbFooterPB = True
			Else
				mbFooterPB = False
			End If
			
			If (gsGetTagValue(sParams, "HeaderPB") = "" Or gsGetTagValue(sParams, "HeaderPB") = "-1") And mbUseAutoPB = True Then
				mbHeaderPB = True
			Else
				mbHeaderPB = False
			End If
			
			If gsGetTagValue(sParams, "ReplaceCHR32") = "-1" Then
				mbReplaceCHR32 = True
			Else
				mbReplaceCHR32 = False
			End If
			
			' Each of the flags from here on is on when its tag is empty or "-1".
			If gsGetTagValue(sParams, "HeightCalcWithTR") = "" Or gsGetTagValue(sParams, "HeightCalcWithTR") = "-1" Then
				mbHeightCalcWithTR = True
			Else
				mbHeightCalcWithTR = False
			End If
			
			If gsGetTagValue(sParams, "MinOneRow") = "" Or gsGetTagValue(sParams, "MinOneRow") = "-1" Then
				mbMinOneRow = True
			Else
				mbMinOneRow = False
			End If
			
			If gsGetTagValue(sParams, "HeightCalcWithDiv") = "0" Then
				mbHeightCalcWithDiv = False
			Else
				mbHeightCalcWithDiv = True
			End If
			
			If gsGetTagValue(sParams, "SendFieldEvents") = "" Or gsGetTagValue(sParams, "SendFieldEvents") = "-1" Then
				mbSendFieldEvents = True
			Else
				mbSendFieldEvents = False
			End If
			
			If gsGetTagValue(sParams, "SendDataCodeEvents") = "" Or gsGetTagValue(sParams, "SendDataCodeEvents") = "-1" Then
				mbSendDataCodeEvents = True
			Else
				mbSendDataCodeEvents = False
			End If
			
			If gsGetTagValue(sParams, "TranslateText") = "" Or gsGetTagValue(sParams, "TranslateText") = "-1" Then
				mbTranslateText = True
			Else
				mbTranslateText = False
			End If
			
			' Debug sets both debug fields, but the CustomDebug check right after it overrides
			' mbCustomDebug. Debug alone therefore leaves mbCustomDebug False.
			If gsGetTagValue(sParams, "Debug") = "-1" Then
				mbDebug = True
				mbCustomDebug = True
			Else
				mbDebug = False
				mbCustomDebug = False
			End If
			
			If gsGetTagValue(sParams, "CustomDebug") = "-1" Then
				mbCustomDebug = True
			Else
				mbCustomDebug = False
			End If
			
			' These three features are on unless their tag is exactly "0".
			If gsGetTagValue(sParams, "DecodeGlobalValues") = "0" Then
				mbDecodeGlobalValues = False
			Else
				mbDecodeGlobalValues = True
			End If
			
			If gsGetTagValue(sParams, "CalculateBarcodes") = "0" Then
				mbCalculateBarcodes = False
			Else
				mbCalculateBarcodes = True
			End If
			
			If gsGetTagValue(sParams, "CalculateTextImages") = "0" Then
				mbCalculateTextImages = False
			Else
				mbCalculateTextImages = True
			End If
			
			If gsGetTagValue(sParams, "FirstPageStartHeight") <> "" Then
				mdFirstPageStartHeight = gdCDbl(gsGetTagValue(sParams, "FirstPageStartHeight"))
			End If
			
			If gsGetTagValue(sParams, "CalcUserText") = "-1" Then
				mbCalcUserText = True
			Else
				mbCalcUserText = False
			End If
			
			' Marks the globals as loaded and clears the stored report group value before the form
			' is printed.
			mbInitState = True
			msRptGroupValue = ""
			Return True
			
		Catch ex As Exception
			moClientInfo.LogSysEvent("Error in mbInitGlobals:" & vbCrLf & ex.Message)
			Throw ex
		End Try
		
	End Function
	
End Class
