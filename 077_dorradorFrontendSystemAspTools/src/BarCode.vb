''' <summary>
''' Turns text into Code 39 or EAN-13 bar patterns and draws them as bitmaps. Each encoder returns a
''' string in which every character is one module: "1" is a black module and "0" is a white one. An
''' encoder returns an empty string when the input cannot be encoded. goDisplayBarcode calls the
''' encoder for the requested type and then paints one rectangle per module onto a new bitmap. The
''' shorter overload always draws Code 39.
''' </summary>
Public Class BarCode
	''' <summary>
	''' Code 39 als Folge von Balken (1) und Lücken (0) erzeugen
	''' </summary>
	Public Shared Function gsCode39(ByVal sDataToEncode As String, ByVal bAddCheckDigit As Boolean) As String
		' Running sum of the character values, used only for the optional mod-43 check character.
		Dim lCheckSum As Integer
		Dim asPatterns(43) As String
		Dim i, j, lValue As Integer
		Dim sChar As String
		Dim sBinary As String = ""
		Dim sResult, sPattern As String
		' Start/stop frame that is added before and after the data patterns, so every result
		' begins and ends with the same nine elements.
		Dim sStartStop As String = "010010100"
		Dim sGap As String = "0"

		sResult = ""
		' The array index is the character value (0-9 digits, 10-35 letters, 36-42 symbols). Each
		' pattern has nine elements that alternate bar, space, bar, and so on. A '1' marks a wide
		' element and a '0' a narrow one.
		asPatterns(0) = "000110100"
		asPatterns(1) = "100100001"
		asPatterns(2) = "001100001"
		asPatterns(3) = "101100000"
		asPatterns(4) = "000110001"
		asPatterns(5) = "100110000"
		asPatterns(6) = "001110000"
		asPatterns(7) = "000100101"
		asPatterns(8) = "100100100"
		asPatterns(9) = "001100100"
		asPatterns(10) = "100001001"
		asPatterns(11) = "001001001"
		asPatterns(12) = "101001000"
		asPatterns(13) = "000011001"
		asPatterns(14) = "100011000"
		asPatterns(15) = "001011000"
		asPatterns(16) = "000001101"
		asPatterns(17) = "100001100"
		asPatterns(18) = "001001100"
		asPatterns(19) = "000011100"
		asPatterns(20) = "100000011"
		asPatterns(21) = "001000011"
		asPatterns(22) = "101000010"
		asPatterns(23) = "000010011"
		asPatterns(24) = "100010010"
		asPatterns(25) = "001010010"
		asPatterns(26) = "000000111"
		asPatterns(27) = "100000110"
		asPatterns(28) = "001000110"
		asPatterns(29) = "000010110"
		asPatterns(30) = "110000001"
		asPatterns(31) = "011000001"
		asPatterns(32) = "111000000"
		asPatterns(33) = "010010001"
		asPatterns(34) = "110010000"
		asPatterns(35) = "011010000"
		asPatterns(36) = "010000101"
		asPatterns(37) = "110000100"
		asPatterns(38) = "011000100"
		asPatterns(39) = "010101000"
		asPatterns(40) = "010100010"
		asPatterns(41) = "010001010"
		asPatterns(42) = "000101010"

		' Spaces become "_", which the mapping below gives value 38. Asterisks are removed from
		' the input, and the text is upper-cased so that lower-case letters reach the letter
		' branch.
		sDataToEncode = dorrador.Sys.Tools.StringFunctions.Replace(sDataToEncode, " ", "_", True)
		sDataToEncode = dorrador.Sys.Tools.StringFunctions.Replace(sDataToEncode, "*", "", True)
		sDataToEncode = dorrador.Sys.Tools.StringFunctions.UCase(sDataToEncode)

		For i = 0 To sDataToEncode.Length - 1
			sChar = sDataToEncode(i)
			' The symbol cases are tested before IsNumeric, so a "." or a "-" never reaches the
			' digit conversion.
			Select Case True
				Case sChar = "-"
					lValue = 36
				Case sChar = "."
					lValue = 37
				Case sChar = "_"
					lValue = 38
				Case sChar = "$"
					lValue = 39
				Case sChar = "/"
					lValue = 40
				Case sChar = "+"
					lValue = 41
				Case sChar = "%"
					lValue = 42
				Case dorrador.Sys.Tools.DataTypeFunctions.IsNumeric(sChar)
					lValue = CInt(sChar)
				Case Else
					' Letters map through their character code: "A" is 65 - 55 = 10 and "Z" is 90
					' - 55 = 35.
					lValue = dorrador.Sys.Tools.StringFunctions.Asc(sChar) - 55
					' Any character outside 0-9, A-Z and the seven symbols makes the whole result
					' empty, rather than being skipped.
					If lValue < 10 Or lValue > 35 Then Return ""
			End Select
			lCheckSum += lValue
			sBinary &= asPatterns(lValue)
		Next

		' Example: for "A1" the sum is 10 + 1 = 11, and 11 Mod 43 = 11, so the pattern at index 11
		' is appended as the check character.
		lCheckSum = lCheckSum Mod 43
		If bAddCheckDigit Then sBinary &= asPatterns(lCheckSum)
		sBinary = sStartStop & sBinary & sStartStop

		' Each 9-element pattern is widened into modules. Even positions are bars and odd
		' positions are spaces; a wide element becomes three modules and a narrow one becomes one.
		' For example, a pattern starting "10" gives "111" followed by "0".
		For i = 0 To sBinary.Length - 1 Step 9
			sPattern = dorrador.Sys.Tools.StringFunctions.Mid(sBinary, i + 1, 9)
			For j = 0 To 8
				If (j And 1) = 1 Then
					sResult &= dorrador.Sys.Tools.BasicFunctions.IIf(sPattern(j) = "1", "000", "0")
				Else
					sResult &= dorrador.Sys.Tools.BasicFunctions.IIf(sPattern(j) = "1", "111", "1")
				End If
			Next
			' One narrow white module separates consecutive characters, and one also follows the
			' final stop pattern.
			sResult &= sGap
		Next

		Return sResult
	End Function

	''' <summary>
	''' EAN 13 als Folge von Balken (1) und Lücken (0) erzeugen
	''' </summary>
	Public Shared Function gsCodeEAN13(ByVal sDataToEncode As String, ByVal bAddCheckDigit As Boolean) As String
		Dim asCodeA(10) As String
		Dim asCodeB(10) As String
		Dim asCodeC(10) As String

		asCodeA(0) = "0001101"
		asCodeB(0) = "0100111"
		asCodeC(0) = "1110010"
		asCodeA(1) = "0011001"
		asCodeB(1) = "0110011"
		asCodeC(1) = "1100110"
		asCodeA(2) = "0010011"
		asCodeB(2) = "0011011"
		asCodeC(2) = "1101100"
		asCodeA(3) = "0111101"
		asCodeB(3) = "0100001"
		asCodeC(3) = "1000010"
		asCodeA(4) = "0100011"
		asCodeB(4) = "0011101"
		asCodeC(4) = "1011100"
		asCodeA(5) = "0110001"
		asCodeB(5) = "0111001"
		asCodeC(5) = "1001110"
		asCodeA(6) = "0101111"
		asCodeB(6) = "0000101"
		asCodeC(6) = "1010000"
		asCodeA(7) = "0111011"
		asCodeB(7) = "0010001"
		asCodeC(7) = "1000100"
		asCodeA(8) = "0110111"
		asCodeB(8) = "0001001"
		asCodeC(8) = "1001000"
		asCodeA(9) = "0001011"
		asCodeB(9) = "0010111"
		asCodeC(9) = "1110100"

		Dim lCheckDigit As Integer = 0
		Dim lDigit As Integer
		Dim oResult As dorrador.Sys.Tools.FastString
		Dim lPos, lSumEven, lSumOdd, lTotal, lCount As Integer

		' Input with fewer than 13 characters always gets a computed check digit. With 13 or more
		' characters, the computed digit is never appended; the given thirteenth digit is kept.
		If dorrador.Sys.Tools.StringFunctions.Len(sDataToEncode) < 13 Then bAddCheckDigit = True

		If bAddCheckDigit Then
			lSumEven = 0
			lSumOdd = 0
			' Walks the first twelve digits from right to left. Odd counts (positions 11, 9, …, 1)
			' are weighted by 3 and even counts by 1. Input with fewer than 12 characters fails on
			' the index and returns an empty string.
			lPos = 11
			Try
				For lCount = 1 To 12
					lDigit = dorrador.Sys.Tools.DataTypeFunctions.glCInt(sDataToEncode(lPos).ToString())
					If lCount Mod 2 = 0 Then
						lSumEven += lDigit
					Else
						lSumOdd += lDigit
					End If
					lPos -= 1
				Next
				lTotal = lSumEven + 3 * lSumOdd
				' Example: for "000000000001" only position 11 is non-zero, so lTotal = 3 × 1 = 3
				' and the check digit is (10 - 3) Mod 10 = 7.
				lCheckDigit = (10 - lTotal Mod 10) Mod 10
			Catch ex As Exception
				Return ""
			End Try
			If dorrador.Sys.Tools.StringFunctions.Len(sDataToEncode) = 12 Then sDataToEncode &= CStr(lCheckDigit)
		End If

		oResult = New dorrador.Sys.Tools.FastString
		Try
			' Layout of the result: "101" start guard, six 7-module left digits, the "01010"
			' centre guard, six 7-module right digits and a "101" end guard, 95 modules in all.
			oResult.bAppend("101")
			' The first digit is not drawn. It only selects, for each of the six left digits,
			' whether the A or B table is used. For "0", all six left digits use A.
			Select Case sDataToEncode(0)
				Case "0"c
					For lPos = 1 To 6
						lDigit = dorrador.Sys.Tools.DataTypeFunctions.glCInt(sDataToEncode(lPos).ToString())
						oResult.bAppend(asCodeA(lDigit))
					Next
				Case "1"c
					For lPos = 1 To 6
						lDigit = dorrador.Sys.Tools.DataTypeFunctions.glCInt(sDataToEncode(lPos).ToString())
						If lPos = 1 Or lPos = 2 Or lPos = 4 Then
							oResult.bAppend(asCodeA(lDigit))
						Else
							oResult.bAppend(asCodeB(lDigit))
						End If
					Next
				Case "2"c
					For lPos = 1 To 6
						lDigit = dorrador.Sys.Tools.DataTypeFunctions.glCInt(sDataToEncode(lPos).ToString())
						If lPos = 1 Or lPos = 2 Or lPos = 5 Then
							oResult.bAppend(asCodeA(lDigit))
						Else
							oResult.bAppend(asCodeB(lDigit))
						End If
					Next
				Case "3"c
					For lPos = 1 To 6
						lDigit = dorrador.Sys.Tools.DataTypeFunctions.glCInt(sDataToEncode(lPos).ToString())
						If lPos = 1 Or lPos = 2 Or lPos = 6 Then
							oResult.bAppend(asCodeA(lDigit))
						Else
							oResult.bAppend(asCodeB(lDigit))
						End If
					Next
				Case "4"c
					For lPos = 1 To 6
						lDigit = dorrador.Sys.Tools.DataTypeFunctions.glCInt(sDataToEncode(lPos).ToString())
						If lPos = 1 Or lPos = 3 Or lPos = 4 Then
							oResult.bAppend(asCodeA(lDigit))
						Else
							oResult.bAppend(asCodeB(lDigit))
						End If
					Next
				Case "5"c
					For lPos = 1 To 6
						lDigit = dorrador.Sys.Tools.DataTypeFunctions.glCInt(sDataToEncode(lPos).ToString())
						If lPos = 1 Or lPos = 4 Or lPos = 5 Then
							oResult.bAppend(asCodeA(lDigit))
						Else
							oResult.bAppend(asCodeB(lDigit))
						End If
					Next
				Case "6"c
					For lPos = 1 To 6
						lDigit = dorrador.Sys.Tools.DataTypeFunctions.glCInt(sDataToEncode(lPos).ToString())
						If lPos = 1 Or lPos = 5 Or lPos = 6 Then
							oResult.bAppend(asCodeA(lDigit))
						Else
							oResult.bAppend(asCodeB(lDigit))
						End If
					Next
				Case "7"c
					For lPos = 1 To 6
						lDigit = dorrador.Sys.Tools.DataTypeFunctions.glCInt(sDataToEncode(lPos).ToString())
						If lPos = 1 Or lPos = 3 Or lPos = 5 Then
							oResult.bAppend(asCodeA(lDigit))
						Else
							oResult.bAppend(asCodeB(lDigit))
						End If
					Next
				Case "8"c
					For lPos = 1 To 6
						lDigit = dorrador.Sys.Tools.DataTypeFunctions.glCInt(sDataToEncode(lPos).ToString())
						If lPos = 1 Or lPos = 3 Or lPos = 6 Then
							oResult.bAppend(asCodeA(lDigit))
						Else
							oResult.bAppend(asCodeB(lDigit))
						End If
					Next
				Case "9"c
					For lPos = 1 To 6
						lDigit = dorrador.Sys.Tools.DataTypeFunctions.glCInt(sDataToEncode(lPos).ToString())
						If lPos = 1 Or lPos = 4 Or lPos = 6 Then
							oResult.bAppend(asCodeA(lDigit))
						Else
							oResult.bAppend(asCodeB(lDigit))
						End If
					Next
			End Select
			oResult.bAppend("01010")
			' The right half always uses the C table for digits 7 to 12.
			For lPos = 7 To 12
				lDigit = dorrador.Sys.Tools.DataTypeFunctions.glCInt(sDataToEncode(lPos).ToString())
				oResult.bAppend(asCodeC(lDigit))
			Next
			oResult.bAppend("101")
		Catch ex As Exception
			' Any failure while building the pattern, such as a missing position or a digit that
			' indexes past the tables, returns an empty string rather than a partial pattern.
			Return ""
		End Try

		Return oResult.sString
	End Function

	''' <summary>
	''' Overload that draws Code 39 only.
	''' </summary>
	Public Shared Function goDisplayBarcode(ByVal sCode39 As String, ByVal bCheckDigit As Boolean, ByVal lBarWidth As Integer, ByVal lHeight As Integer) As System.Drawing.Bitmap
		Return goDisplayBarcode(sCode39, bCheckDigit, lBarWidth, lHeight, wfEnumBarCodeTypes.wfEnumBarCode39)
	End Function

	''' <summary>
	''' Barcode als Bild erzeugen
	''' </summary>
	Public Shared Function goDisplayBarcode(ByVal sCode As String, ByVal bCheckDigit As Boolean, ByVal lBarWidth As Integer, ByVal lHeight As Integer, ByVal lBarcodeType As wfEnumBarCodeTypes) As System.Drawing.Bitmap
		Dim lValue, lPos, lBarHeight As Integer
		Dim lWidth As Integer = lBarWidth
		Dim oBitmap As System.Drawing.Bitmap
		Dim oBlackBrush, oWhiteBrush As System.Drawing.SolidBrush
		Dim oGraphics As System.Drawing.Graphics
		Dim sBars As String = ""

		oBitmap = Nothing
		Select Case lBarcodeType
			Case wfEnumBarCodeTypes.wfEnumBarCode39
				sBars = gsCode39(sCode, bCheckDigit)
				' For Code 39 the bitmap width follows the pattern length. For example, 3 px per
				' module and a 100-module pattern give a 300 px wide image.
				oBitmap = New System.Drawing.Bitmap(lBarWidth * sBars.Length, lHeight)
			Case wfEnumBarCodeTypes.wfEnumBarCodeEAN13
				sBars = gsCodeEAN13(sCode, bCheckDigit)
				If sBars.Length = 0 Then Throw New ArgumentException("Ungültiger EAN-13-Code", "sCode")
				' For EAN-13, lBarWidth is reinterpreted as the total image width and divided over
				' the 95 modules. For example, 200 px gives 2 px per module (190 px drawn), and
				' the remaining 10 px keep the white background.
				lBarWidth = CInt(Math.Floor(lWidth / 95))
				oBitmap = New System.Drawing.Bitmap(lWidth, lHeight)
		End Select

		lValue = 0
		lPos = 0
		oGraphics = System.Drawing.Graphics.FromImage(oBitmap)
		oWhiteBrush = New System.Drawing.SolidBrush(System.Drawing.Color.White)
		oBlackBrush = New System.Drawing.SolidBrush(System.Drawing.Color.Black)

		Select Case lBarcodeType
			Case wfEnumBarCodeTypes.wfEnumBarCodeEAN13
				' Only EAN-13 gets a full white background. A Code 39 image is covered only by the
				' module rectangles.
				oGraphics.FillRectangle(oWhiteBrush, 0, 0, lWidth, lHeight)
		End Select

		For lPos = 0 To sBars.Length - 1
			lValue = CInt(sBars(lPos).ToString())
			' Every module is drawn one pixel shorter than the image height.
			lBarHeight = lHeight - 1
			If lBarcodeType = wfEnumBarCodeTypes.wfEnumBarCodeEAN13 Then
				Select Case lPos
					' These indices are the start, centre and end guard modules, which stay longer
					' than the digit modules.
					Case 0, 1, 2, 46, 47, 48, 92, 93, 94
						' Randzeichen und Trennzeichen in voller Höhe
					Case Else
						' Digit modules are 10 px shorter, which leaves room below them. Very
						' small heights are clamped to zero.
						lBarHeight -= 10
						If lBarHeight < 0 Then lBarHeight = 0
				End Select
			End If
			If lValue = 1 Then
				oGraphics.FillRectangle(oBlackBrush, lPos * lBarWidth, 0, lBarWidth, lBarHeight)
			Else
				oGraphics.FillRectangle(oWhiteBrush, lPos * lBarWidth, 0, lBarWidth, lBarHeight)
			End If
		Next

		' The graphics object and brushes are released here. The bitmap itself belongs to the
		' caller.
		oGraphics.Dispose()
		oBlackBrush.Dispose()
		oWhiteBrush.Dispose()
		Return oBitmap
	End Function
End Class
