' Builds the pieces of HTML and text that a print form needs for one order: cell attributes,
' formatted values, column widths and lookup texts. The two shared align functions read the Align
' and Params columns of the tdPrintFormsMemberContent row for a member, row and column, and turn
' them into an attribute string to splice into a td or div tag. Column widths come from walking
' the cells of the rows above, recursing into cells that span several columns. The instance
' helpers share class state: moClientInfo for database and translation calls, oDynOrderMember for
' the print language and address IDs, and oSalesOrder with lOrderPosCounter for the current order
' position.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Main
Imports dorrador.BusinessTasks.Sales.Orders
Imports dorrador.BusinessTasks.Purchase.Orders

Partial Public Class DataFunctions

    ''' <summary>
    ''' Returns the align/valign and padding attributes for one cell, or "" when the row has neither
    ''' an Align value nor a CellPadding tag. For example, Align "2;1" with CellPadding "0,2" gives
    ''' " Align='right' Valign='Top'   Style=' PADDING:0.2cm;' ".
    ''' </summary>
    Public Shared Function gsGetDivAlign(ByVal oClientInfo As ClientInfo, ByVal nMemberId As Integer, ByVal nRow As Integer, ByVal nCol As Integer, ByVal nActionID As Integer) As String
        '****************************************************
        '* Form:         frmWebPrint
        '* Procedure:    gsGetDivAlign
        '* Created:      21.02.2008
        '* Description:  Get Align For specific Member, Row and Column
        '* Returns:      Align
        '****************************************************

        Dim sAlign As String = ""
        Dim sValign As String = ""
        Dim sAlignText As String = ""

        Dim sWhere As String
        Dim sAlignInfo As String = ""
        Dim sAlignParts() As String
        Dim Action As String

        Dim sTableStyle As String = ""
        Dim sTableStyleName As String = ""

        gsGetDivAlign = ""

        Try
            ' Both cached lookups use the same filter, so the align codes and the Params tags come
            ' from the same content row.
            sWhere = "MemberID=" & gsCStr(nMemberId) & " AND Row=" & gsCStr(nRow) & " AND Col=" & gsCStr(nCol)


            sAlignInfo = gsGetDBValueCache(oClientInfo, "Align", "tdPrintFormsMemberContent", sWhere)
            Action = gsGetDBValueCache(oClientInfo, "Params", "tdPrintFormsMemberContent", sWhere)

            If sAlignInfo <> "" Then
                ' Align must hold two codes separated by a semicolon. A value without a semicolon
                ' has no second part, and that index error is logged and rethrown by the Catch
                ' block.
                sAlignParts = Split(sAlignInfo, ";")
                ' Horizontal code: 1 gives left, 2 gives right, and 0 or any other value gives
                ' center.
                Select Case sAlignParts(0)
                    Case "1"
                        sAlign = "Align='left'"
                    Case "2"
                        sAlign = "Align='right'"
                    Case "0"
                        sAlign = "Align='center'"
                    Case Else
                        sAlign = "Align='center'"
                End Select

                ' Vertical code: 1 gives Top, 2 gives Bottom, and 0 or any other value gives
                ' middle.
                Select Case sAlignParts(1)
                    Case "1"
                        sValign = "Valign='Top'"
                    Case "2"
                        sValign = "Valign='Bottom'"
                    Case "0"
                        sValign = "Valign='middle'"
                    Case Else
                        sValign = "Valign='middle'"
                End Select

                sAlignText = " " & sAlign & " " & sValign & " "
            End If


            ' CellPadding is taken as centimetres, and a decimal comma becomes a point for CSS, so
            ' "0,25" gives PADDING:0.25cm.
            sTableStyle = ToolFunctions.gsGetTagValue(Action, "CellPadding")

            If sTableStyle <> "" Then
                sTableStyleName = " Style=' PADDING:" & Replace(sTableStyle, ",", ".", True) & "cm;'"
                sAlignText = sAlignText & " " & sTableStyleName & " "
            End If

        Catch ex As Exception
            ' The error is logged with the function name and then passed on, so the caller still
            ' has to handle it.
            Call oClientInfo.LogSysEvent("Error in ASPPrint.gsGetDivAlign:" & vbCrLf & ex.Message)
            Throw ex
        End Try

        gsGetDivAlign = sAlignText
    End Function

    ''' <summary>
    ''' Builds the full attribute string for a table cell. It starts with the same align/valign text
    ''' as gsGetDivAlign, then always adds COLSPAN and ROWSPAN, then an optional border style, and
    ''' finally padding. When a border exists, the padding goes inside the border's Style attribute.
    ''' </summary>
    Public Shared Function gsGetActionAlign(ByVal oClientInfo As ClientInfo, ByVal nMemberId As Integer, ByVal nRow As Integer, ByVal nCol As Integer, ByVal nActionID As Integer) As String
        '****************************************************
        '* Form:         frmWebPrint
        '* Procedure:    gsGetActionAlign
        '* Created:      21.02.2008
        '* Description:  Get Action For specific Member, Row and Column
        '* Returns:      Action
        '****************************************************

        Dim sAlign As String = ""
        Dim sValign As String = ""
        Dim sAlignText As String = ""

        Dim sWhere As String
        Dim sAlignInfo As String = ""
        Dim sAlignParts() As String
        Dim Action As String

        Dim sTableStyle As String = ""
        Dim sTableStyleName As String = ""

        gsGetActionAlign = ""

        Try
            sWhere = "MemberID=" & gsCStr(nMemberId) & " AND Row=" & gsCStr(nRow) & " AND Col=" & gsCStr(nCol)


            sAlignInfo = gsGetDBValueCache(oClientInfo, "Align", "tdPrintFormsMemberContent", sWhere)
            Action = gsGetDBValueCache(oClientInfo, "Params", "tdPrintFormsMemberContent", sWhere)

            If sAlignInfo <> "" Then
                sAlignParts = Split(sAlignInfo, ";")
                Select Case sAlignParts(0)
                    Case "1"
                        sAlign = "Align='left'"
                    Case "2"
                        sAlign = "Align='right'"
                    Case "0"
                        sAlign = "Align='center'"
                    Case Else
                        sAlign = "Align='center'"
                End Select

                Select Case sAlignParts(1)
                    Case "1"
                        sValign = "Valign='Top'"
                    Case "2"
                        sValign = "Valign='Bottom'"
                    Case "0"
                        sValign = "Valign='middle'"
                    Case Else
                        sValign = "Valign='middle'"
                End Select

                sAlignText = " " & sAlign & " " & sValign & " "
            End If


            sTableStyle = ToolFunctions.gsGetTagValue(Action, "Colspan")

            ' A missing Colspan still emits " COLSPAN=1 ", so the attribute is always present in
            ' the output.
            If sTableStyle = "" Then sTableStyle = "1"

            sAlignText = sAlignText & " COLSPAN=" & sTableStyle & " "



            sTableStyle = ToolFunctions.gsGetTagValue(Action, "RowSpan")

            ' The same default applies to RowSpan, so every cell carries both span attributes.
            If sTableStyle = "" Then sTableStyle = "1"

            sAlignText = sAlignText & " ROWSPAN=" & sTableStyle & " "

            Dim sBorder As String = ""
            Dim sBorderStyleName As String = ""
            Dim sBorderColor As String = ""
            sBorder = ToolFunctions.gsGetTagValue(Action, "Border")
            sBorderColor = ToolFunctions.gsGetTagValue(Action, "BorderColor")

            ' Border is either a side keyword or a numeric bit mask. An unrecognised keyword
            ' leaves sBorderStyleName empty, so only blanks are appended and no padding merge
            ' happens later.
            If sBorder <> "" Then
                '13.05.2021
                If Not IsNumeric(sBorder) Then
                    ' Each keyword draws one side (links = left, rechts = right, unten = bottom,
                    ' oben = top), and "alle" draws all four, always black and without
                    ' BorderColor.
                    Select Case sBorder
                        Case "links"
                            sBorderStyleName = " Style=' BORDER-LEFT: black solid 1pt;'"
                        Case "rechts"
                            sBorderStyleName = " Style=' BORDER-RIGHT: black solid 1pt;'"
                        Case "unten"
                            sBorderStyleName = " Style=' BORDER-BOTTOM: black solid 1pt;'"
                        Case "oben"
                            sBorderStyleName = " Style=' BORDER-TOP: black solid 1pt;' "
                        Case "alle"
                            sBorderStyleName = " Style=' BORDER-LEFT: black solid 1pt;BORDER-RIGHT: black solid 1pt;BORDER-BOTTOM: black solid 1pt;BORDER-TOP: black solid 1pt;' "
                    End Select
                Else
                    ' Bit mask: 1 = left, 2 = right, 4 = bottom, 8 = top. For example, 5 gives
                    ' left and bottom, and 15 gives all four. A value of 0 still yields a
                    ' non-empty " Style=' '".
                    Dim lBorder As Integer = CInt(sBorder)
                    If sBorderColor = "" Then
                        sBorderStyleName = " Style=' " & IIf((lBorder And 1) <> 0, "BORDER-LEFT: black solid 1pt;", "") & IIf((lBorder And 2) <> 0, "BORDER-RIGHT: black solid 1pt;", "") _
                          & IIf((lBorder And 4) <> 0, "BORDER-BOTTOM: black solid 1pt;", "") & IIf((lBorder And 8) <> 0, "BORDER-TOP: black solid 1pt;", "") & "'"
                    Else
                        ' With BorderColor set, each selected side also gets its own side colour
                        ' property. Because that property comes after the black shorthand, the
                        ' given colour wins.
                        sBorderStyleName = " Style=' " & IIf((lBorder And 1) <> 0, "BORDER-LEFT: black solid 1pt;border-left-color:" & sBorderColor & ";", "") _
                          & IIf((lBorder And 2) <> 0, "BORDER-RIGHT: black solid 1pt;border-right-color:" & sBorderColor & ";", "") _
                          & IIf((lBorder And 4) <> 0, "BORDER-BOTTOM: black solid 1pt;border-bottom-color:" & sBorderColor & ";", "") _
                          & IIf((lBorder And 8) <> 0, "BORDER-TOP: black solid 1pt;border-top-color:" & sBorderColor & ";", "") _
                          & "'"


                    End If
                End If

                ' The general property PrintFormBorderWidth replaces every "solid 1pt" in the
                ' style. For example, "2px" turns each side into "solid 2px".
                If sBorderStyleName <> "" Then


                    Dim sBorderWidth As String
                    sBorderWidth = gsGetDBValueCache(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='PrintFormBorderWidth'")
                    If sBorderWidth <> "" Then sBorderStyleName = Replace(sBorderStyleName, "solid 1pt", "solid " & sBorderWidth, True)
                End If

                sAlignText = sAlignText & " " & sBorderStyleName & " "
            End If


            '22.10.2015
            sTableStyle = ToolFunctions.gsGetTagValue(Action, "CellPadding")

            ' Padding uses the same comma-to-point conversion and cm unit as in gsGetDivAlign.
            If sTableStyle <> "" Then
                sTableStyleName = " Style=' PADDING:" & Replace(sTableStyle, ",", ".", True) & "cm;'"
                If sBorderStyleName <> "" Then
                    ' Only the border Style attribute is in sAlignText at this point, so the
                    ' padding is put inside it instead of adding a second Style attribute to the
                    ' same tag.
                    sAlignText = sAlignText.Replace(" Style=' ", " Style=' PADDING:" & Replace(sTableStyle, ",", ".", True) & "cm;")
                Else
                    sAlignText = sAlignText & " " & sTableStyleName & " "
                End If
            End If


        Catch ex As Exception
            Call oClientInfo.LogSysEvent("Error in SysPrint.gsGetActionAlign:" & vbCrLf & ex.Message)
            Throw ex
        End Try

        gsGetActionAlign = sAlignText
    End Function

    ''' <summary>
    ''' Formats one property of the dynamic object by the type code lFormat. A missing property
    ''' returns "0" for type 1 and "" for every other type. The ByRef arguments are copied into
    ''' locals first, so the caller's variables are never changed.
    ''' </summary>
    Private Function msAddNodeProp(ByRef DataCode As String, ByRef oDictionary As DynamicObject, Optional ByRef lFormat As Integer = 0) As String
        Dim sNode As String = DataCode, oObj As DynamicObject = oDictionary, nType As Integer = lFormat
        Dim sValue As String = ""
        'nType: (0=STRING,1=int,2=currency/number,3=date,4=currency/0,5=boolean)
        If Not oObj.bPropExists(sNode) Then
            If nType = 1 Then
                Return "0"
            Else
                Return ""
            End If
        End If
        ' Type 1 returns the raw text, with an empty value shown as "0".
        If nType = 1 Then
            sValue = oObj.sProp(sNode)
            If sValue = "" Then sValue = "0"
        ElseIf nType = 2 Then
            sValue = gsFormatNumber(oObj.cProp(sNode), 2)
        ElseIf nType = 3 Then
            ' Type 3 returns text only for a valid date; otherwise the result stays "".
            If gbDate(oObj.dtProp(sNode)) Then sValue = gsCStr(oObj.dtProp(sNode))
        ElseIf nType = 4 Then
            ' Type 4 is like type 2 but leaves zero amounts blank, so empty cells replace 0.00.
            sValue = gsCStr(IIf(oObj.cProp(sNode) = 0, "", gsFormatNumber(oObj.cProp(sNode), 2)))
        ElseIf nType = 5 Then
            ' Type 5 prints the property only when its integer value is non-zero.
            sValue = IIf(glCInt(oObj.lProp(sNode)) = 0, "", oObj.sProp(sNode))
        ElseIf nType = 7 Then
            ' Type 7 keeps the integer part: Fix cuts toward zero, so 12.9 gives "12" and -2.7
            ' gives "-2".
            sValue = gsCStr(Fix(oObj.cProp(sNode)))
        ElseIf nType = 8 Then
            sValue = gsFormatNumber(oObj.cProp(sNode), 2)
            ' Type 8 keeps only the last two characters of the two-decimal text, which are the
            ' decimal digits.
            sValue = Right(sValue, 2)
        ElseIf nType = 9 Then
            ' Type 9 turns a decimal comma into a point and strips apostrophes, so "1'234,5"
            ' becomes "1234.5".
            sValue = Replace(oObj.sProp(sNode), ",", ".", True)
            sValue = Replace(sValue, "'", "", True)
        ElseIf nType = 10 Then
            ' Type 10 always shows at least two decimals and at most four, with group separators.
            ' For example, 1234.5 gives "1,234.50" and 2.125 gives "2.125" (separators depend on
            ' the current culture).
            sValue = Format(oObj.cProp(sNode), "#,##0.00##")
        ElseIf nType = 11 Then
            sValue = IIf(oObj.cProp(sNode) = 0, "", Format(oObj.cProp(sNode), "#,##0.00##"))
        ElseIf nType = 12 Then
            ' Type 12 translates into the order member's language with gsTranslateUserLanguage.
            sValue = Dictionary.gsTranslateUserLanguage(moClientInfo, oObj.sProp(sNode), oDynOrderMember.sProp("Language", ""))
        ElseIf nType = 13 Then
            ' Type 13 uses the member's language only when data comes from an order; in other
            ' modes it uses the current client language.
            If Me.glDataSourceMode = wfDesignModeEnum.Order Then
                sValue = Dictionary.gsTranslate(moClientInfo, oObj.sProp(sNode), oDynOrderMember.sProp("Language", ""))
            Else
                sValue = Dictionary.gsTranslate(moClientInfo, oObj.sProp(sNode), moClientInfo.oClientProperties.sCurrentLanguage)
            End If
        ElseIf nType = 14 Then
            Dim c As Decimal = oObj.cProp(sNode)
            sValue = gsCStr(c)
        ElseIf nType = 15 Then
            ' Type 15 is the plain decimal text of type 14, but blank for zero.
            Dim c As Decimal = oObj.cProp(sNode)
            If c = 0 Then
                sValue = ""
            Else
                sValue = gsCStr(c)
            End If

        ElseIf nType = 16 Then
            sValue = oObj.sProp(sNode)
        ElseIf nType = 17 Then '10.04.2015 so that line breaks are displayed in ASPPrint
            sValue = oObj.sProp(sNode)
            ' Type 17 turns CRLF into <br> without HTML-encoding the text, so any markup in the
            ' value reaches the page as it is.
            sValue = Replace(sValue, vbCrLf, "<br>", True)
        ElseIf nType = 18 Then '15.05.2015 weeknr
            ' Types 18 and 21 both give a week number through gsDateToWeek and differ only in its
            ' second argument.
            If gbDate(oObj.vntProp(sNode)) Then sValue = gsDateToWeek(oObj.dtProp(sNode), 4)
        ElseIf nType = 19 Then '14.12.2021 GS1 Swiss Code Generator
            Dim sDummy As String = oObj.sProp(sNode)
            ' Type 19 HTML-encodes the text and then uppercases it.
            sValue = UCase(msHTMLEncode(sDummy))
        ElseIf nType = 20 Then
            If gbDate(oObj.dtProp(sNode)) Then sValue = oObj.dtProp(sNode).ToShortDateString
        ElseIf nType = 21 Then '29.09.2023 Week Number of Year
            If gbDate(oObj.vntProp(sNode)) Then sValue = gsDateToWeek(oObj.dtProp(sNode), 2)
        Else
            ' Type 0, 6 and any unlisted code fall through to plain HTML-encoded text.
            Dim sDummy As String = oObj.sProp(sNode)

            sValue = msHTMLEncode(sDummy)
        End If
        Return sValue
    End Function

    ''' <summary>
    ''' Wraps a value in an XML element followed by CRLF, such as "&lt;Qty&gt;5&lt;/Qty&gt;". It
    ''' returns "" when the value is empty or when formatting leaves nothing, for example a type 3
    ''' value that is not a date, so that element is left out.
    ''' </summary>
    Private Function msAddNode(ByRef sNode As String, ByRef sValue As String, ByRef nType As Integer) As String
        '11.02.2009: URL Problem
        Dim sHelp As String = ""

        msAddNode = ""
        If sValue = "" Then
            msAddNode = ""
            Exit Function
        End If
        'nType: (0=STRING,1=int,2=currency/number,3=date)
        If nType = 1 Then
            sHelp = sValue
        ElseIf nType = 2 Then
            sHelp = gsFormatNumber(sValue, 2)
        ElseIf nType = 3 Then
            If gbDate(sValue) Then sHelp = sValue
        Else
            ' Types other than 1, 2 and 3 are XML-encoded, so characters that are special in XML
            ' do not break the element.
            sHelp = gsXMLEncode(sValue)
        End If
        If sHelp = "" Then Exit Function
        msAddNode = "<" & sNode & ">" & sHelp & "</" & sNode & ">" & vbCrLf
    End Function

    Private Shared Function myReplace(ByVal sString As String, ByVal sFind As String, ByVal sReplace As String) As String
        myReplace = Replace(sString, sFind, sReplace, False)
    End Function

    '03.10.2017
    Private Function mnGetColWidthForColSpan(ByVal nRow As Integer, ByVal nCol As Integer, ByVal sStartWidth As String, ByVal nColSpan As Integer, ByVal nMemberID As Integer) As Integer
        'nRow and nCol include Defaults and variant layers!
        Dim sSpan As String
        Dim sColSpan As String
        Dim sColWidth As String
        Dim lCol As Integer
        Dim lColWidth As Integer
        Dim lWidth As Integer
        Dim rs As Recordset

        ' A start width with "+" is a sum expression: "*" is replaced by the cross width only when
        ' that width is below 100, then the parts are added, so "20+30" gives 50. Row 1 and above
        ' return a default of 40. Otherwise the span's width is the sum of the widths of the cells
        ' under it in the row above.
        If sStartWidth <> "" And InStr(1, sStartWidth, "+", True) > 0 Then
            If InStr(1, sStartWidth, "*", True) > 0 Then
                Dim lRelWidth As Integer = mnGetCrossWidth(nMemberID, nCol, nRow)
                If lRelWidth < 100 Then
                    sStartWidth = Replace(sStartWidth, "*", lRelWidth, True)
                End If
            End If
            Return glCInt(ToolFunctions.mdGetSpanSumValue(sStartWidth))
        ElseIf nRow <= 1 Then
            Return 40
        Else
            mnGetColWidthForColSpan = 0
            lCol = nCol
            '15.05.2020 Let's take the colspan of the previous row into account!
            Dim nColSpanPrev As Integer = 0

            'get columns on the left with colspan:
            Try
                ' Counts the extra column offset caused by spanning cells to the left in this row.
                ' Each ColSpan n adds n-1 when n>1, and an explicit ColSpan 1 adds 1, so cells
                ' with ColSpan 3 and 1 give an offset of 3.
                rs = DataMethods.grsGetDBRecordsetCache(moClientInfo, "Params", "tdPrintFormsMemberContent", _
                " ROW= " & nRow & " AND COL < " & nCol & " AND MemberID=" & nMemberID)
                Do Until rs.EOF
                    Dim sColSpanLeft As String = ToolFunctions.gsGetTagValue(rs.Item(0).sValue, "ColSpan")
                    nColSpanPrev = nColSpanPrev + _
                       glCInt(sColSpanLeft) - _
                       IIf(glCInt(sColSpanLeft) > 1, 1, 0)
                    rs.MoveNext()
                Loop
                rs.Close()

            Catch ex As Exception
                ' A failed lookup is only logged, and the offset keeps whatever was counted so
                ' far.
                Me.moClientInfo.LogSysEvent("mnGetColWidthForColSpan:" & ex.Message)
                'Ignore this error!
            End Try

            ' Visits columns nCol through nCol+nColSpan-1, reading the cell at the shifted column
            ' lCol+nColSpanPrev in the row above.
            Do Until lCol >= (nCol + nColSpan)
                rs = DataMethods.grsGetDBRecordsetCache(moClientInfo, "Params", "tdPrintFormsMemberContent", _
                    " ROW= " & gsCStr(nRow - 1) & _
                    " AND COL = " & (lCol + nColSpanPrev) & _
                    " AND MemberID=" & nMemberID)

                ' If the row above has no cell at that column, the search moves one more row up
                ' and retries the same column. Once row 1 is reached with nothing found, the
                ' default 40 is returned.
                If rs.EOF Then
                    If nRow > 1 Then
                        nRow = nRow - 1
                    Else
                        rs.Close()
                        Return 40
                    End If
                Else
                    sColSpan = rs.Item(0).sValue
                    sSpan = ToolFunctions.gsGetTagValue(sColSpan, "ColSpan")
                    ' A "*" in ColWidth is replaced by the cross width computed for the row above.
                    sColWidth = Replace(ToolFunctions.gsGetTagValue(sColSpan, "ColWidth"), "*", mnGetCrossWidth(nMemberID, nCol, nRow - 1), True)
                    lColWidth = glCInt(sColWidth)

                    If sSpan <> "" And sSpan <> "1" Then
                        ' A spanning cell above is measured recursively, with its own width as the
                        ' start width. lCol then skips all the columns it covers, so they are not
                        ' counted twice.
                        mnGetColWidthForColSpan = mnGetColWidthForColSpan + mnGetColWidthForColSpan(nRow - 1, lCol, CStr(lColWidth), glCInt(sSpan), nMemberID)
                        lCol = lCol + glCInt(sSpan)
                    Else
                        ' A single cell adds its own width. For example, a span of 2 over cells 30
                        ' and 50 in the row above gives 80.
                        lWidth = glCInt(Replace(ToolFunctions.gsGetTagValue(sColSpan, "ColWidth"), "*", mnGetCrossWidth(nMemberID, nCol, nRow - 1), True))
                        mnGetColWidthForColSpan = mnGetColWidthForColSpan + lWidth
                        lCol = lCol + 1
                    End If
                End If
                rs.Close()

            Loop

        End If

    End Function


    Public Function mdtGetOrderDate(ByVal oDynOrder As DynamicObject) As Date
        ' Uses OrderDate, and falls back to BookingDate when OrderDate is not a valid date.
        mdtGetOrderDate = oDynOrder.dtProp("OrderDate")
        If Not gbDate(mdtGetOrderDate) Then
            mdtGetOrderDate = oDynOrder.dtProp("BookingDate")
        End If
    End Function

    '06.10.2014
    Private Function msGetTaxKeyPrintTextSales(ByVal sTaxText As String,
                                                   ByVal oOrder As SalesOrder) As String
        ' Appends, for each tax of the order in order, the translated PrintText of its tax key,
        ' joined with <br> to any text passed in. Tax keys without a PrintText are skipped, and
        ' repeated keys are printed again.
        For Each oTax As SalesOrderTax In oOrder.Taxes
            Dim lTaxKey As Integer = oTax.lTaxKey
            Dim sValue As String = DataMethods.gsGetDBValue(moClientInfo, "PrintText", "tdTaxKeys", "TaxKey=" & lTaxKey)
            If sValue <> "" Then
                If sTaxText <> "" Then sTaxText = sTaxText & "<br>"
                sTaxText = sTaxText & Dictionary.gsTranslateUserLanguage(moClientInfo, sValue, oOrder.oMember.sProp("Language", ""))
            End If
        Next
        Return sTaxText
    End Function

    ''' <summary>
    ''' Purchase twin of msGetTaxKeyPrintTextSales; the two must be changed together to keep sales
    ''' and purchase prints alike.
    ''' </summary>
    Private Function msGetTaxKeyPrintTextPurchase(ByVal sTaxText As String, ByVal oOrder As PurchaseOrder) As String
        For Each oTax As PurchaseOrderTax In oOrder.Taxes
            Dim lTaxKey As Integer = oTax.lTaxKey
            Dim sValue As String = DataMethods.gsGetDBValue(moClientInfo, "PrintText", "tdTaxKeys", "TaxKey=" & lTaxKey)
            If sValue <> "" Then
                If sTaxText <> "" Then sTaxText = sTaxText & "<br>"
                sTaxText = sTaxText & Dictionary.gsTranslateUserLanguage(moClientInfo, sValue, oOrder.oMember.sProp("Language", ""))
            End If
        Next
        Return sTaxText
    End Function

    Private Shared Function msGetCountryPostal(ByVal oClientInfo As ClientInfo, ByVal sCountry As String, ByVal lDivisionNr As Integer) As String
        ' Prefers the division-specific postal prefix from tdCountryPostals and falls back to the
        ' country-wide value in tdCountries. The result is "" if neither table has one.
        Dim sReturn As String = DataMethods.gsGetDBValue(oClientInfo, "CountryPostal", "tdCountryPostals", "DivisionNr=" & lDivisionNr & _
                                                                                              " AND CountryID=" & DataTools.gsStr2Sql(sCountry))
        If sReturn = "" Then
            sReturn = DataMethods.gsGetDBValue(oClientInfo, "CountryPostal", "tdCountries", "CountryID=" & DataTools.gsStr2Sql(sCountry))
        End If
        Return sReturn
    End Function

    Private Function msBlockAddressTitle(ByVal lType As Integer) As String
        Dim lAddressID As Integer = 0

        ' Address titles are printed in the address block only when the general property
        ' OrderPrintAddressTitleInBlock is set.
        If Not GeneralProperties.gbGetGeneralProperty(moClientInfo, "OrderPrintAddressTitleInBlock", False) Then
            msBlockAddressTitle = ""
            Exit Function
        End If

        ' lType 0 selects the main address, 1 the delivery address and 2 the payment address. Any
        ' other value keeps ID 0 and returns "".
        Select Case lType
            Case 0
                lAddressID = oDynOrderMember.lProp("AddressID")
            Case 1
                lAddressID = oDynOrderMember.lProp("DeliveryAddressID")
            Case 2
                lAddressID = oDynOrderMember.lProp("PaymentAddressID")
        End Select

        If lAddressID = 0 Then
            msBlockAddressTitle = ""
            Exit Function
        End If

        Dim sTitle As String = DataMethods.gsGetDBValue(moClientInfo, "AddrTitle", "tdAddresses", "AddressID=" & lAddressID)

        If sTitle = "" Then
            msBlockAddressTitle = ""
            Exit Function
        End If

        sTitle = Dictionary.gsTranslateUserLanguage(moClientInfo, sTitle, oDynOrderMember.sProp("Language", ""))
        ' The trailing space lets the title be placed directly in front of the name.
        sTitle = sTitle & " "

        msBlockAddressTitle = sTitle

    End Function


    ''' <summary>
    ''' Repairs HTML that a page break has cut inside a table cell or bold text. Both strings are
    ''' changed in place, and nothing happens if either of them is empty.
    ''' </summary>
    Private Sub mCheckForBreakInTable(ByRef sCurrPageText As String, ByRef sNextPageText As String)

        If sCurrPageText = "" Or sNextPageText = "" Then Exit Sub
        ' A "<td" after the last "</td>" means the cell is still open. The current page is then
        ' closed with td, tr and table, and the next page is reopened with a copy of the last
        ' table tag plus "<tr><td>".
        If sCurrPageText.LastIndexOf("<td", StringComparison.CurrentCultureIgnoreCase) > sCurrPageText.LastIndexOf("</td>", StringComparison.CurrentCultureIgnoreCase) Then  'td is not closed
            'find last opening table syntax '
            sCurrPageText = sCurrPageText & "</td></tr></table>"
            Dim myTable As String = ""
            Try
                ' LastIndexOf is zero-based, and +1 makes it one-based for InStr and Mid, so a
                ' missing table gives 0. Any failure falls back to a bare "<table>" tag.
                Dim lPos As Integer = sCurrPageText.LastIndexOf("<table", StringComparison.CurrentCultureIgnoreCase) + 1
                If lPos > 0 Then
                    Dim lEndPos As Integer = InStr(lPos, sCurrPageText, ">", True)
                    myTable = Mid(sCurrPageText, lPos, lEndPos - lPos + 1).ToLower
                End If
            Catch
            End Try
            If myTable = "" Then
                myTable = "<table>"
            End If
            sNextPageText = myTable & "<tr><td>" & sNextPageText
        End If


        ' An open <strong> is reopened at the top of the next page; the current page is not closed
        ' with "</strong>".
        If sCurrPageText.LastIndexOf("<strong>", StringComparison.CurrentCultureIgnoreCase) > sCurrPageText.LastIndexOf("</strong>", StringComparison.CurrentCultureIgnoreCase) Then
            sNextPageText = "<strong>" & sNextPageText
        End If

    End Sub

    ''' <summary>
    ''' Builds the duty rate numbers for the current sales order position (lOrderPosCounter). Each
    ''' variant is looked up by product, variant, country and country group, and the distinct
    ''' numbers are joined with ", " in first-seen order.
    ''' </summary>
    Private Function msGetDutyRateNumber(ByVal sCountry As String) As String
        Dim lVariantID As Integer
        Dim sVariantDutyRateNumber As String
        Dim sCountryGroup As String

        Dim sDutyRateNumbers As New List(Of String)
        Dim sDutyRateNumbersText As String = ""
        Dim oPos As SalesOrderPos = oSalesOrder.Positions.oItem(lOrderPosCounter)

        'get productID
        Dim lProductID As Integer = oPos.oMember.lProp("ProductID", 0)

        'get CountryGroup
        sCountryGroup = DataMethods.gsGetDBValue(moClientInfo, "CountryGroup", "tdCountries", "CountryID=" & sCountry.gs2Sql)

        'get assigned variants
        For Each oVar As SalesOrderPosVar In oPos.Variants
            'get VariantID
            lVariantID = oVar.oMember.lProp("VariantID", 0)

            'get DutyRateNumber
            sVariantDutyRateNumber = msGetDutyRateNumber(sCountry, lProductID, lVariantID, sCountryGroup)
            If Not String.IsNullOrEmpty(sVariantDutyRateNumber) Then
                ' Duplicates are dropped, so two variants with the same number print it only once.
                If Not sDutyRateNumbers.Contains(sVariantDutyRateNumber) Then
                    sDutyRateNumbers.Add(sVariantDutyRateNumber)
                End If
            End If
        Next

        For Each s As String In sDutyRateNumbers
            If String.IsNullOrEmpty(sDutyRateNumbersText) Then
                sDutyRateNumbersText = s
            Else
                sDutyRateNumbersText &= ", " & s
            End If
        Next

        ' The product's default number (variant 0) is used only when the position has no variants.
        ' If variants exist but none has a number, the result is "".
        If oPos.Variants.Count() > 0 Then
            Return sDutyRateNumbersText
        Else
            'Get default DutyRateNumber
            Return msGetDutyRateNumber(sCountry, lProductID, 0, sCountryGroup)
        End If
    End Function
End Class
