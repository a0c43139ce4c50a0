Imports dorrador.Sys
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.FrontendApp.AspSalesTools
Imports dorrador.FrontendApp.AspPurchaseTools

Partial Public Class DataFunctions

#Region "Zuordnungsaktionen"

    ''' <summary>
    ''' erstellt und gibt eine Aktion zurück (als HTML)
    ''' </summary>
    ''' <returns>formatierter Actiontext der auszugebende Feldinhalt</returns>
    Private Function msGetActionHtml(ByRef oClientInfo As Sys.Data.ClientInfo, ByRef nMemberId As Integer, ByVal nRow As Integer, ByVal nCol As Integer,
                                     ByRef nActionID As Integer, ByRef bEmpty As Boolean, ByRef bLine As Boolean) As String


        msGetActionHtml = ""

        Dim sHTML As String
        Dim sActionText As String = ""
        Dim sAddress As String = ""

        Dim sBuffer As String
        Dim sWhere As String
        Dim sFieldValue As String
        Dim sWidth As String
        Dim sHeight As String
        Dim sStyle As String
        Dim nInvoiceState As Integer


        Dim nProp As Integer
        Dim sCaption As String

        Dim nSALetterDesigner As Double = 2

        ' nSALetterDesigner starts at 2 and is scaled only when mdCharHeightFactor is more than
        ' 0.001 above 0.0395. The scaling is linear: a factor of 0.079 gives 2 / 0.0395 * 0.079 =
        ' 4. A smaller factor never shrinks the value below 2. Cases 11 to 14 use the result as
        ' the block size of an address that carries a caption.
        If mdCharHeightFactor - 0.0395 > 0.001 Then
            nSALetterDesigner = nSALetterDesigner / 0.0395 * mdCharHeightFactor
        End If

        ' nInvoiceState is read only when the data source is an order. In any other mode it stays
        ' 0. That 0 then drives the prospect check and the tdSalesOrderTypes lookups in case 5.
        If glDataSourceMode = wfDesignModeEnum.Order Then
            nInvoiceState = oDynOrderMember.lProp("OrderType", 0)
        End If


        'Spaltenbreite, Höhe und Style   
        sWhere = "MemberID=" & DataTypeFunctions.gsCStr(nMemberId) & " AND Row=" & DataTypeFunctions.gsCStr(nRow) & " AND Col=" & DataTypeFunctions.gsCStr(nCol)
        ' sBuffer holds the tagged parameter string of this single cell, found by member, row and
        ' column. The tags ColWidth, RowHeight, Clip and FontHeight are all read from it. The
        ' WHERE clause is built only from integers, so its text is purely numeric.
        sBuffer = DataMethods.gsGetDBValueCache(oClientInfo, "Params", "tdPrintFormsMemberContent", sWhere, "")

        sWidth = ToolFunctions.gsGetTagValue(sBuffer, "ColWidth")

        ' A width written as several values joined by "+" is reduced to one number by
        ' mdGetSpanSumValue, so the style below gets a single figure.
        If StringFunctions.InStr(1, sWidth, "+", True) > 0 Then
            sWidth = DataTypeFunctions.gsCStr(ToolFunctions.mdGetSpanSumValue(sWidth))
        End If

        sHeight = ToolFunctions.gsGetTagValue(sBuffer, "RowHeight")
        If StringFunctions.InStr(1, sHeight, "+", True) > 0 Then
            sHeight = DataTypeFunctions.gsCStr(ToolFunctions.mdGetSpanSumValue(sHeight))
        End If

        ' The width is a percentage and the height is in centimetres. The string ends with "' ".
        ' Case 0 cuts those two characters off so that it can add a font size inside the same
        ' style attribute.
        sStyle = " Style='HEIGHT:" & sHeight & "cm;WIDTH:" & sWidth & "%;' "

        ' When the other-field display check fails, the action is forced to -1. The Select then
        ' falls through to Case Else and emits an empty cell. Because nActionID is ByRef, the
        ' caller also sees -1.
        If mbCheckOtherFieldDisplay(sBuffer) = False Then
            nActionID = -1
        End If


        Dim sFontHeight As String = ""
        Dim sPrefix As String = ""
        Dim sPropBoxHTML As String = ""
        Dim sPrintToolCaption As String = ""
        Dim sTitleCaption As String = ""
        Dim sLanguage As String = ""
        Dim sTaxInfoText As String = ""
        Dim sPercent As String = ""
        Dim sTaxHTML As String = ""
        Dim sPayment As String = ""
        Dim sCountry As String = ""
        Dim sAnsprechpartner As String = ""
        Dim sUser As String = ""
        Dim sNode As Object = Nothing
        Dim sPrintBoxCaption As String = ""

        'Kundennummer bzw Interessent
        Dim nProspectID As Integer
        Dim sProspectNumber As String = ""

        Dim sTDHeadStyle As String

        Dim sTableStyle As String = ""
        Dim sTDBorderStyle As String = ""

        Dim sTableDefaultStyle As String = ""
        ' In edit mode every cell built through sTableDefaultStyle gets a translated tooltip, a
        ' double-click handler that opens the field editor for this member, row and column, and a
        ' hover border. Only the height-clipped branch of case 0 includes it.
        If bEditMode = True Then
            sTableDefaultStyle = " title='" & Dictionary.gsTranslate(oClientInfo, "Doppelklick zum Bearbeiten") & "' " _
                & " ondblclick='mPrintVariantsEditField(" & nMemberId & "," & nRow & "," & nCol & ")' " _
                & " onMouseOver='this.style.border=" & Chr(34) & "1px outset" & Chr(34) & "' onMouseOut='this.style.border=" & Chr(34) & "" & Chr(34) & "' "
        End If

        Dim bClip As Boolean
        Dim bCheckGeneralHeightClipping As Boolean

        ' This flag decides whether cases 0 and 4 discard their simple cell markup and build a
        ' fixed-height DIV and TABLE wrapper instead.
        bCheckGeneralHeightClipping = mbCheckGeneralHeightClipping(oClientInfo, DataTypeFunctions.glCInt(msFormID))

        bClip = DataTypeFunctions.gbCBool(ToolFunctions.gsGetTagValue(sBuffer, "Clip"))
        If bClip = True Then
            ' With Clip set, content is wrapped in an overflow-hidden DIV at the row height, or
            ' 1px when the height converts to 0. sTableStyle opens the DIV and sTDBorderStyle
            ' closes it. They must always be used as a pair around content, as in case 0 and case
            ' 5.
            sTableStyle = "<DIV style='overflow:hidden;width:100%;height:" & IIf(DataTypeFunctions.gcCCur(sHeight) = 0, "1px", sHeight & "cm") & "' >"
            sTDBorderStyle = "</DIV>"
        Else
        End If

        'width:100%
        Dim sTablewidth As String = ""
        Dim bIsBEBrowser As Boolean = False
        ' The flag is true only for the older IE, meaning IE but not the newer IE. For that
        ' browser the style fragments below are concatenated directly. Every other browser has
        ' them merged through msAddStyleText and also gets a 100% width on the inner table cell.
        bIsBEBrowser = gbIsIE(oClientInfo) AndAlso Not gbIsIENew(oClientInfo)

        If bIsBEBrowser = False Then
            sTablewidth = " style=""width:100%"" "
        End If

        Dim bCheckEDV As Boolean = False
        Dim bIsOffer As Boolean = False

        ' nActionID selects which kind of content the cell receives. Cases that set
        ' mnLastBlockActionSize report a block height that the check after the Select uses.
        Select Case nActionID
            Case 0                              'Normaler Text

                ' Case 0 outputs the free text stored for the cell. Its font size comes from the
                ' cell's FontHeight tag, and falls back to the form's standard size.
                sFontHeight = ToolFunctions.gsGetTagValue(sBuffer, "FontHeight")

                If sFontHeight = "" Then
                    sFontHeight = msFormSTDFontSize
                    If bIsBEBrowser = False Then
                        ' The form's standard size may arrive as a complete style fragment. The
                        ' trailing quote, the "pt" unit and the "style='font-size:" prefix are
                        ' stripped so that only the number is left, for example
                        ' "style='font-size:10pt'" becomes "10". This stripping happens only for
                        ' browsers other than the older IE.
                        If StringFunctions.Right(sFontHeight, 1) = "'" Then
                            sFontHeight = StringFunctions.Left(sFontHeight, StringFunctions.Len(sFontHeight) - 1)
                        End If
                        If StringFunctions.Right(sFontHeight, 2) = "pt" Then
                            sFontHeight = StringFunctions.Left(sFontHeight, StringFunctions.Len(sFontHeight) - 2)
                        End If

                        sFontHeight = StringFunctions.Replace(sFontHeight, "style='font-size:", "", False)
                    End If

                End If

                ' The fragment ends with a quote. It closes the style attribute that sStyle
                ' opened, once sStyle's own closing "' " has been removed below.
                sFontHeight = " font-size:" & sFontHeight & "pt;' "

                sWhere = "MemberID=" & DataTypeFunctions.gsCStr(nMemberId) & " AND Row=" & DataTypeFunctions.gsCStr(nRow) & " AND Col=" & DataTypeFunctions.gsCStr(nCol)
                ' The cell's stored text is fetched with the same member, row and column key as
                ' the parameters.
                sActionText = DataMethods.gsGetDBValueCache(oClientInfo, "ActionText", "tdPrintFormsMemberContent", sWhere, "")

                ' Text containing "$Doc," placeholders is passed through msFillDocuments before
                ' output.
                If StringFunctions.InStr(1, sActionText, "$Doc,", False) > 0 Then
                    sActionText = msFillDocuments(oClientInfo, sActionText)
                End If

                If StringFunctions.InStr(1, sActionText, "&nbsp;", True) > 0 Then
                    'NOP
                End If

                ' The older IE gets background colour and alignment appended as raw attributes.
                ' Other browsers have each fragment merged by msAddStyleText into the tag built so
                ' far.
                If bIsBEBrowser = True Then
                    sHTML = "<TD " & StringFunctions.Left(sStyle, StringFunctions.Len(sStyle) - 2) & sFontHeight & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sTableStyle & sActionText & sTDBorderStyle & "</TD>"
                Else
                    sHTML = "<TD " & StringFunctions.Left(sStyle, StringFunctions.Len(sStyle) - 2) & sFontHeight

                    sHTML = ToolFunctions.msAddStyleText(sHTML, gsGetActionBGColor(nMemberId, nRow, nCol, nActionID))
                    sHTML = ToolFunctions.msAddStyleText(sHTML, gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID))

                    sHTML = sHTML & ">" & sTableStyle & sActionText & sTDBorderStyle & "</TD>"
                End If

                ' With general height clipping active, the cell built above is replaced completely
                ' by a nested layout whose height is computed here.
                If bCheckGeneralHeightClipping = True Then
                    Dim sTDHeight As String
                    ' With no accumulated offset, the cell's own row height is used. A zero or
                    ' missing height gives 1px, and either ClipEmptyRows property lowers it to 0px
                    ' and marks the cell empty through the ByRef bEmpty. Only the second property
                    ' also sets bCheckEDV, which skips the border check below.
                    If DataTypeFunctions.gcCCur(mdCalculatedMaxOffsetHeight) = 0 Then
                        If DataTypeFunctions.Val(sHeight) > 0 Then
                            sTDHeight = DataTypeFunctions.Str(DataTypeFunctions.Val(sHeight)) & "cm"
                        Else
                            sTDHeight = "1px"
                            If GeneralProperties.gbGetGeneralPropertyCache(oClientInfo, "FormPrintClipEmptyRows", 0) = True Then
                                sTDHeight = "0px"
                                bEmpty = True
                            End If

                            If GeneralProperties.gbGetGeneralPropertyCache(oClientInfo, "FormPrintClipEmptyRows2", 0) = True Then
                                sTDHeight = "0px"
                                bEmpty = True
                                bCheckEDV = True
                            End If
                        End If
                    Else
                        ' With an offset, the height is the offset plus the row height. In preview
                        ' it is raised by 8%: an offset of 3 and a row height of 1.5 give 4.5,
                        ' plus 0.36, so 4.86cm. Outside preview the height is 4.5cm.
                        If mbIsPreview = True Then
                            Dim nPreviewFactorPercentageAddOn As Double
                            Dim nPreviewHeight As Double
                            nPreviewFactorPercentageAddOn = 0
                            nPreviewHeight = 0
                            nPreviewHeight = mdCalculatedMaxOffsetHeight + DataTypeFunctions.Val(sHeight)
                            nPreviewFactorPercentageAddOn = nPreviewHeight * 8 / 100
                            nPreviewHeight = nPreviewHeight + nPreviewFactorPercentageAddOn
                            sTDHeight = DataTypeFunctions.Str(nPreviewHeight) & "cm"

                        Else

                            sTDHeight = DataTypeFunctions.Str(mdCalculatedMaxOffsetHeight + DataTypeFunctions.Val(sHeight)) & "cm"

                        End If
                    End If
                    sPrefix = ""
                    Dim sBGColor As String
                    Dim sAlign As String
                    sBGColor = gsGetActionBGColor(nMemberId, nRow, nCol, nActionID)
                    sAlign = gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID)
                    ' An empty cell whose alignment style contains a top or bottom border sets the
                    ' ByRef bLine. That cell's height is then raised from 0cm to 1px, so the
                    ' border line can still be drawn.
                    If bCheckEDV = False Then
                        If bEmpty = True Then
                            If StringFunctions.InStr(-1, sAlign, "border-bottom", False) > 0 Then
                                bLine = True
                            End If
                            If StringFunctions.InStr(-1, sAlign, "border-top", False) > 0 Then
                                bLine = True
                            End If
                        End If

                        If bEmpty = True AndAlso bLine = True Then
                            sStyle = StringFunctions.Replace(sStyle, "height:0cm", "height:1px", False)
                        End If
                    End If
                    ' sPrefix carries the form's font family and standard size onto the inner
                    ' table. Old IE gets the fragments concatenated, and other browsers get them
                    ' merged.
                    If bIsBEBrowser = True Then
                        sPrefix = msFormFontFamily & msFormSTDFontSize
                    Else
                        sPrefix = ToolFunctions.msAddStyleText(msFormFontFamily, msFormSTDFontSize)
                    End If
                    ' Adding a leading "1" to "PADDING:" makes the name an invalid CSS property.
                    ' The browser therefore ignores the padding in the outer cell's alignment
                    ' style.
                    sAlign = StringFunctions.Replace(sAlign, "PADDING:", "1PADDING:", True)

                    ' The outer cell combines an optional yellow debug border, the size style and
                    ' the altered alignment. The markup that follows nests an overflow-hidden DIV
                    ' at sTDHeight, then a full-size table, then an inner cell that holds the
                    ' text. Only this layout includes the edit-mode attributes, and in debug mode
                    ' it shows the computed height in small print.
                    Dim sCellStyle As String = ""
                    If bIsBEBrowser = True Then
                        sCellStyle = IIf(mbDebug Or mbCustomDebug, " style='border:1px solid yellow' ", "") & sStyle & sAlign

                    Else
                        sCellStyle = ""
                        sCellStyle = ToolFunctions.msAddStyleText(sCellStyle, IIf(mbDebug Or mbCustomDebug, " style='border:1px solid yellow' ", ""))
                        sCellStyle = ToolFunctions.msAddStyleText(sCellStyle, sStyle)
                        sCellStyle = ToolFunctions.msAddStyleText(sCellStyle, sAlign)
                    End If

                    '2025-05-27
                    sHTML = "<TD " & sTableDefaultStyle & sCellStyle & ">" _
                    & "<DIV  style='overflow:hidden;width:100%;height:" & sTDHeight & "' " & sBGColor & ">" _
                    & "<TABLE height=100% width=100% CELLSPACING='0' CELLPADDING='0'  " & sPrefix & " >" _
                    & "<TR>" _
                    & "<TD " & sBGColor & gsGetDivAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & sTablewidth & ">" & IIf(mbDebug Or mbCustomDebug, "<font style='font-size:7px'>(" & CStr(mdCalculatedMaxOffsetHeight + DataTypeFunctions.Val(sHeight)) & ")</font>", "") & sActionText & "</TD>" _
                    & "</TR>" _
                    & "</TABLE>" _
                    & "</DIV>" _
                    & "</TD>"
                End If


            Case 1   'Rechnunsdatum
                ' Case 1 prints today's date without a time, using whatever format gsCStr
                ' produces.
                sHTML = "<TD " & sStyle & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & DataTypeFunctions.gsCStr(Date.Today) & "</TD>"

            Case 2     'Druckdatum

                ' Case 2 prints the current date and time.
                sHTML = "<TD " & sStyle & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & DataTypeFunctions.gsCStr(Date.Now) & "</TD>"


            Case 3          'Logo
                sHTML = "<TD  " & sStyle

                ' Case 3 renders the logo. The configured path is placed under the web root's
                ' CustomUpload folder for the current database. An empty LogoPath produces an
                ' empty cell with no image.
                sFieldValue = GeneralProperties.gsGetGeneralProperty(oClientInfo, "LogoPath", "")
                If sFieldValue <> "" Then
                    sFieldValue = msWebPageRoot & "/CustomUpload/" & oClientInfo.oClientProperties.sCurrentDatabase(True) & "/" & sFieldValue

                    nProp = GeneralProperties.glGetGeneralProperty(oClientInfo, "LogoPosition", 0)

                    ' A LogoPosition of 0, 1 or 2 gives center, left or right alignment. Any other
                    ' value adds no align attribute, so the browser's default applies.
                    If nProp = 0 Then
                        sHTML = sHTML & " align=" & Chr(34) & "center" & Chr(34) & " "
                    ElseIf nProp = 1 Then
                        sHTML = sHTML & " align=" & Chr(34) & "left" & Chr(34) & " "
                    ElseIf nProp = 2 Then
                        sHTML = sHTML & " align=" & Chr(34) & "right" & Chr(34) & " "
                    End If

                    sHTML = sHTML & ">"
                    sHTML = sHTML & "<img src='" & sFieldValue & "'>"
                    sHTML = sHTML & "</TD>"
                Else
                    sHTML = sHTML & ">"
                    sHTML = sHTML & "</TD>"
                End If

                ' The logo reports a block size of 2 for the block check at the end.
                mnLastBlockActionSize = 2

            Case 4  'Kundenanschrift

                ' Case 4 prints the customer address and reports a block size of 3. That size is
                ' set before the clipping branch because that branch reads it.
                sAddress = msGetAddressAction("Customer", sBuffer, "", False)
                mnLastBlockActionSize = 3

                If bCheckGeneralHeightClipping = True Then
                    Dim sTDHeight As String
                    ' Unlike case 0, a non-zero offset does not add the row height. The height is
                    ' the block size of 3, or 3 * 1.08 = 3.24cm in preview. A zero offset uses the
                    ' row height, or 1px.
                    If DataTypeFunctions.gcCCur(mdCalculatedMaxOffsetHeight) = 0 Then
                        If DataTypeFunctions.Val(sHeight) > 0 Then
                            sTDHeight = DataTypeFunctions.Str(DataTypeFunctions.Val(sHeight)) & "cm"
                        Else
                            sTDHeight = "1px"
                        End If
                    Else
                        If mbIsPreview = True Then
                            Dim nPreviewFactorPercentageAddOn As Double
                            Dim nPreviewHeight As Double
                            nPreviewFactorPercentageAddOn = 0
                            nPreviewHeight = 0
                            nPreviewHeight = mnLastBlockActionSize
                            nPreviewFactorPercentageAddOn = nPreviewHeight * 8 / 100
                            nPreviewHeight = nPreviewHeight + nPreviewFactorPercentageAddOn
                            sTDHeight = DataTypeFunctions.Str(nPreviewHeight) & "cm"

                        Else
                            sTDHeight = DataTypeFunctions.Str(mnLastBlockActionSize) & "cm"
                        End If
                    End If

                    Dim sBGColor As String
                    Dim sAlign As String
                    sBGColor = gsGetActionBGColor(nMemberId, nRow, nCol, nActionID)
                    sAlign = gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID)
                    sAlign = StringFunctions.Replace(sAlign, "PADDING:", "1PADDING:", True)

                    sPrefix = ""

                    If bIsBEBrowser = True Then
                        sPrefix = msFormFontFamily & msFormSTDFontSize
                    Else
                        sPrefix = ToolFunctions.msAddStyleText(msFormFontFamily, msFormSTDFontSize)
                    End If

                    '2025-05-27
                    sHTML = "<TD " & IIf(mbDebug Or mbCustomDebug, " style='border:1px solid yellow' ", "") & sStyle & sAlign & ">" _
                    & "<DIV  style='1background-color:yellow;overflow:hidden;width:100%;" & sWidth & "cm;height:" & sTDHeight & "' " & sBGColor & ">" _
                    & "<TABLE height=100% width=100% CELLSPACING='0' CELLPADDING='0'  " & sPrefix & " >" _
                    & "<TR>" _
                    & "<TD " & sBGColor & gsGetDivAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & IIf(mbDebug Or mbCustomDebug, "<font style='font-size:7px'>(" & sTDHeight & ")</font>", "") & sAddress & "</TD>" _
                    & "</TR>" _
                    & "</TABLE>" _
                    & "</DIV>" _
                    & "</TD>"
                    ' The accumulated offset is cleared after the address block has used it, so
                    ' that later fields do not inherit it. Case 0 does not clear it.
                    mdCalculatedMaxOffsetHeight = 0
                Else
                    ' Without general clipping, the address goes straight into a simple styled
                    ' cell.
                    sHTML = "<TD " & sStyle & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sAddress & "</TD>"
                End If

            Case 5
                ' Case 5 builds the document property box: a bordered two-column table. It starts
                ' at a block size of 3, and optional rows add to that size.
                mnLastBlockActionSize = 3

                sFontHeight = ToolFunctions.gsGetTagValue(sBuffer, "FontHeight")
                If sFontHeight = "" Then
                    sFontHeight = "10"
                End If
                ' Case 5's rows get the FontHeight tag as a style, with a default of 10pt. This is
                ' independent of the form's standard font size.
                sFontHeight = " Style='FONT-SIZE: " & sFontHeight & "pt;'"

                sLanguage = oDynOrderMember.sProp("Language", "")
                ' The box heading is the order type description, translated into the order's own
                ' language instead of the user's.
                sPrintToolCaption = Dictionary.gsTranslateUserLanguage(oClientInfo, oDynOrderMember.sProp("OrderTypeDesc", ""), sLanguage)
                sTitleCaption = sPrintToolCaption

                ' The footer line comes from the PrintFormBoxTextCallback property. When that
                ' property is empty, a fixed German default is used. Either way the text is
                ' translated into the order language.
                sPrintBoxCaption = GeneralProperties.gsGetGeneralProperty(oClientInfo, "PrintFormBoxTextCallback", Nothing)

                If sPrintBoxCaption = "" Then
                    sPrintBoxCaption = "Bitte bei allen Rückfragen angeben !"
                End If

                sPrintBoxCaption = Dictionary.gsTranslateUserLanguage(oClientInfo, sPrintBoxCaption, sLanguage)

                sUser = User.gsGetUserDesc(oClientInfo, oDynOrderMember.sProp("UserName", ""))

                sNode = Nothing
                ' The heading row style can be overridden by FormPrintPropBoxHeadStyle. An empty
                ' value falls back to a grey, bold, centred default.
                sTDHeadStyle = GeneralProperties.gsGetGeneralProperty(oClientInfo, "FormPrintPropBoxHeadStyle", Nothing)
                If sTDHeadStyle = "" Then
                    sTDHeadStyle = " STYLE='BACKGROUND-COLOR:#cccccc;FONT1-FAMILY: arial,sans-serif;TEXT-ALIGN: center;FONT-WEIGHT: bold;FONT-SIZE: 12pt;'"
                End If


                sPropBoxHTML = "<TABLE   Style='BORDER-RIGHT:black 1px solid;BORDER-LEFT:black 1px solid;BORDER-TOP:black 1px solid;BORDER-BOTTOM:black 1px solid;'  >"

                sPropBoxHTML = sPropBoxHTML & "<TR " & sTDHeadStyle & "><TD  width='100%' colspan=2   align='center'>"

                sPropBoxHTML = sPropBoxHTML & sPrintToolCaption

                sPropBoxHTML = sPropBoxHTML & "</TD></TR>"


                sPropBoxHTML = sPropBoxHTML & "<TR " & sFontHeight & "><TD width='50%'>"

                sPropBoxHTML = sPropBoxHTML & Dictionary.gsTranslateUserLanguage(oClientInfo, "Belegnummer", sLanguage)


                sPropBoxHTML = sPropBoxHTML & "</TD><TD width='50%'>"
                sPropBoxHTML = sPropBoxHTML & msAddNodeProp("OrderNumber", oDynOrderMember)

                sPropBoxHTML = sPropBoxHTML & "</TD></TR>"


                sPropBoxHTML = sPropBoxHTML & "<TR " & sFontHeight & "><TD width='50%'>"

                sPropBoxHTML = sPropBoxHTML & Dictionary.gsTranslateUserLanguage(oClientInfo, "Datum", sLanguage)


                sPropBoxHTML = sPropBoxHTML & "</TD><TD width='50%'>"
                sPropBoxHTML = sPropBoxHTML & DataTypeFunctions.gsCStr(mdtGetOrderDate(oDynOrderMember))
                sPropBoxHTML = sPropBoxHTML & "</TD></TR>"

                ' Purchase documents get a supplier number row right after the date.
                If lOrderDataType = wfEnOderDataType.Purchase Then
                    sPropBoxHTML = sPropBoxHTML & "<TR " & sFontHeight & "><TD width='50%'>"
                    sPropBoxHTML = sPropBoxHTML & Dictionary.gsTranslateUserLanguage(oClientInfo, "Lieferantennr.", sLanguage)
                    sPropBoxHTML = sPropBoxHTML & "</TD><TD width='50%'>"
                    sPropBoxHTML = sPropBoxHTML & msAddNodeProp("SupplierNumber", oDynOrderMember)
                    sPropBoxHTML = sPropBoxHTML & "</TD></TR>"
                End If

                Select Case lOrderDataType
                    Case wfEnOderDataType.Sales
                        nProspectID = oDynOrderMember.lProp("ProspectID", 0)
                        sPropBoxHTML = sPropBoxHTML & "<TR " & sFontHeight & "><TD width='50%'>"
                        ' A sales order for a prospect is identified only when the order type
                        ' equals 4, which in turn needs nInvoiceState to have been loaded in order
                        ' mode. It then shows the prospect number from tdProspects instead of a
                        ' customer number.
                        If nProspectID <> 0 And nInvoiceState = 4 Then
                            'Interessent
                            sProspectNumber = DataMethods.gsGetDBValue(oClientInfo, "ProspectNumber", "tdProspects", "ProspectID=" & nProspectID, "")

                            sPropBoxHTML = sPropBoxHTML & Dictionary.gsTranslateUserLanguage(oClientInfo, "Interessent", sLanguage)
                            sPropBoxHTML = sPropBoxHTML & "</TD><TD width='50%'>"
                            sPropBoxHTML = sPropBoxHTML & StringFunctions.Trim(sProspectNumber)
                        Else
                            'Kunde
                            sPropBoxHTML = sPropBoxHTML & Dictionary.gsTranslateUserLanguage(oClientInfo, "Kundennummer", sLanguage)
                            sPropBoxHTML = sPropBoxHTML & "</TD><TD width='50%'>"

                            ' When a separate invoice recipient is set, the order type's
                            ' StateOutput decides which number is shown. If bit 4 is set, the
                            ' order counts as an invoice: for example StateOutput 5 gives 5 And 4
                            ' = 4. A StateOutput of 0 with number range "RG" also counts as an
                            ' invoice.
                            If oDynOrderMember.lProp("InvoiceTo", 0) <> 0 Then
                                Dim nState As Integer
                                nState = DataMethods.glGetDBValue(oClientInfo, "StateOutput", "tdSalesOrderTypes", "OrderType=" & nInvoiceState)

                                Dim bIsInvoice As Boolean

                                bIsInvoice = (nState And 4) = 4

                                If bIsInvoice = False AndAlso nState = 0 Then
                                    Dim sNumberRange As String
                                    sNumberRange = DataMethods.gsGetDBValue(oClientInfo, "NumberRange", "tdSalesOrderTypes", "OrderType=" & nInvoiceState)
                                    If sNumberRange = "RG" Then
                                        ' Native Auftragsarten haben kein InvoiceState in tdsalesordertypes.StateOutput => auswertung über NumberRange
                                        bIsInvoice = True
                                    End If
                                End If

                                ' Invoices show the customer number of the InvoiceTo customer read
                                ' from tdCustomers. Everything else shows the order's own
                                ' CustomerNumber.
                                If bIsInvoice = True Then
                                    'Pdf = Rechnung
                                    sPropBoxHTML = sPropBoxHTML & DataMethods.gsGetDBValue(oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" & oDynOrderMember.lProp("InvoiceTo", 0))
                                Else
                                    'Pdf = Auftrag
                                    sPropBoxHTML = sPropBoxHTML & msAddNodeProp("CustomerNumber", oDynOrderMember)
                                End If
                            Else
                                sPropBoxHTML = sPropBoxHTML & msAddNodeProp("CustomerNumber", oDynOrderMember)
                            End If
                        End If


                        sPropBoxHTML = sPropBoxHTML & "</TD></TR>"

                        ' bIsOffer is set only on the sales path, so the "valid until" row below
                        ' can appear only for sales order types flagged as offers.
                        bIsOffer = DataMethods.gbGetDBValue(oClientInfo, "IsOffer", "tdSalesOrderTypes", "OrderType=" & nInvoiceState)
                    Case wfEnOderDataType.Purchase

                        ' Purchase documents show the reference number as "our customer number"
                        ' only when it is not empty.
                        If msAddNodeProp("ReferenceNumber", oDynOrderMember) <> "" Then
                            sPropBoxHTML = sPropBoxHTML & "<TR " & sFontHeight & "><TD width='50%'>"
                            sPropBoxHTML = sPropBoxHTML & Dictionary.gsTranslateUserLanguage(oClientInfo, "Unsere Kundennr.", sLanguage)
                            sPropBoxHTML = sPropBoxHTML & "</TD><TD width='50%'>"

                            sPropBoxHTML = sPropBoxHTML & msAddNodeProp("ReferenceNumber", oDynOrderMember)

                            sPropBoxHTML = sPropBoxHTML & "</TD></TR>"
                        End If
                End Select


                ' A shown "valid until" row adds 0.5 to the block size.
                If msAddNodeProp("ValidTo", oDynOrderMember, 3) <> "" And bIsOffer = True Then
                    sPropBoxHTML = sPropBoxHTML & "<TR " & sFontHeight & "><TD width='50%'>"
                    sPropBoxHTML = sPropBoxHTML & Dictionary.gsTranslateUserLanguage(oClientInfo, "Gültig bis", sLanguage)
                    sPropBoxHTML = sPropBoxHTML & "</TD><TD width='50%'>"
                    sPropBoxHTML = sPropBoxHTML & msAddNodeProp("ValidTo", oDynOrderMember, 3)
                    sPropBoxHTML = sPropBoxHTML & "</TD></TR>"

                    mnLastBlockActionSize = mnLastBlockActionSize + 0.5
                End If

                ' The reference text row uses a label from Sales_ReferenceTextDesc, with "Betreff"
                ' as the default.
                If msAddNodeProp("ReferenceText", oDynOrderMember) <> "" Then

                    Dim sReferenceTextDesc As String
                    sReferenceTextDesc = GeneralProperties.gsGetGeneralProperty(oClientInfo, "Sales_ReferenceTextDesc", Nothing)
                    If sReferenceTextDesc = "" Then
                        sReferenceTextDesc = "Betreff"
                    End If

                    sPropBoxHTML = sPropBoxHTML & "<TR " & sFontHeight & "><TD width='50%'>"
                    sPropBoxHTML = sPropBoxHTML & Dictionary.gsTranslateUserLanguage(oClientInfo, sReferenceTextDesc, sLanguage)
                    sPropBoxHTML = sPropBoxHTML & "</TD><TD width='50%'>"
                    sPropBoxHTML = sPropBoxHTML & msAddNodeProp("ReferenceText", oDynOrderMember)
                    sPropBoxHTML = sPropBoxHTML & "</TD></TR>"


                    Dim nHeight As Double
                    nHeight = 0
                    ' The height that the reference text needs is added to the block size, with a
                    ' floor of 0.5. For example, a measured height of 0.8 gives 3 + 0.8 = 3.8, or
                    ' 4.3 if the "valid until" row is also shown.
                    nHeight = mnGetTextHeight(msAddNodeProp("ReferenceText", oDynOrderMember), 2.5, False)
                    If nHeight < 0.5 Then
                        nHeight = 0.5
                    End If

                    mnLastBlockActionSize = mnLastBlockActionSize + nHeight
                End If

                If lOrderDataType = wfEnOderDataType.Purchase Then
                    ' Purchase documents with a reference order number get an extra row and
                    ' another 0.5 of block size.
                    If Not msAddNodeProp("ReferenceOrderNumber", oDynOrderMember) = "" Then
                        sPropBoxHTML = sPropBoxHTML & "<TR " & sFontHeight & "><TD width='50%'>"
                        sPropBoxHTML = sPropBoxHTML & Dictionary.gsTranslateUserLanguage(oClientInfo, "Ihr Beleg", sLanguage)
                        sPropBoxHTML = sPropBoxHTML & "</TD><TD width='50%'>"
                        sPropBoxHTML = sPropBoxHTML & msAddNodeProp("ReferenceOrderNumber", oDynOrderMember)
                        sPropBoxHTML = sPropBoxHTML & "</TD></TR>"

                        mnLastBlockActionSize = mnLastBlockActionSize + 0.5
                    End If
                End If

                sPropBoxHTML = sPropBoxHTML & "<TR " & sFontHeight & "><TD width='50%'>"
                sPropBoxHTML = sPropBoxHTML & Dictionary.gsTranslateUserLanguage(oClientInfo, "Bearbeiter", sLanguage)
                sPropBoxHTML = sPropBoxHTML & "</TD><TD width='50%'>"
                sPropBoxHTML = sPropBoxHTML & sUser
                sPropBoxHTML = sPropBoxHTML & "</TD></TR>"


                ' Rows prepared earlier in the order properties tmpPrintPropertyBox1 and
                ' tmpPrintPropertyBox2 are inserted as raw markup. The first goes before the
                ' footer line and the second after it.
                sPropBoxHTML = sPropBoxHTML & oDynOrderMember.sProp("tmpPrintPropertyBox1", "")

                sPropBoxHTML = sPropBoxHTML & "<TR  STYLE='width:100%; TEXT-ALIGN: center;FONT-SIZE: 8pt;FONT-WEIGHT: bold;'><TD colspan=2 width='100%' align='center'>"

                sPropBoxHTML = sPropBoxHTML & sPrintBoxCaption

                sPropBoxHTML = sPropBoxHTML & "</TD></TR>"


                sPropBoxHTML = sPropBoxHTML & oDynOrderMember.sProp("tmpPrintPropertyBox2", "")
                sPropBoxHTML = sPropBoxHTML & "</TABLE>"

                ' The box goes inside the optional clip DIV pair. The surrounding cell does not
                ' get the general-clipping layout.
                sPropBoxHTML = sTableStyle & sPropBoxHTML & sTDBorderStyle
                sHTML = "<TD " & sStyle & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sPropBoxHTML & "</TD>"

            Case 6


                sFontHeight = ToolFunctions.gsGetTagValue(sBuffer, "FontHeight")
                If sFontHeight = "" Then
                    sFontHeight = "10"
                End If
                sFontHeight = " Style='FONT-SIZE: " & sFontHeight & "pt;'"

                ' PriceType 0 selects the tax wording for gross pricing. Any other value selects
                ' the net wording. Both are in the order language.
                If oDynOrderMember.lProp("PriceType", 0) = 0 Then
                    'Kalkulationsart Brutto
                    sTaxInfoText = SalesOrderInfo.gsGetTaxInfoText(oClientInfo, True, oDynOrderMember.sProp("Language", ""))
                Else
                    'Kalkulationsart Netto
                    sTaxInfoText = SalesOrderInfo.gsGetTaxInfoText(oClientInfo, False, oDynOrderMember.sProp("Language", ""))
                End If

                ' Case 6 prints one row per tax entry: the info text, the rate followed by the
                ' translated "% aus", the tax base, and the tax amount. An order with no taxes
                ' gives an empty table.
                sPercent = Dictionary.gsTranslateUserLanguage(oClientInfo, "% aus", oDynOrderMember.sProp("Language", ""))

                sTaxHTML = "<TABLE>"

                Select Case lOrderDataType
                    Case wfEnOderDataType.Sales
                        For Each oCurrSalesTax In oSalesOrder.Taxes
                            sTaxHTML = sTaxHTML & "<TR " & sFontHeight & " >"
                            sTaxHTML = sTaxHTML & "<TD>" & sTaxInfoText & " " & DataTypeFunctions.gsCStr(oCurrSalesTax.cTaxRate) & " " & sPercent & "</TD>"
                            sTaxHTML = sTaxHTML & "<TD> " & DataTypeFunctions.gsCStr(oCurrSalesTax.cTaxBase) & "</TD>"
                            sTaxHTML = sTaxHTML & "<TD> " & DataTypeFunctions.gsCStr(oCurrSalesTax.cTaxValue) & "</TD>"
                            sTaxHTML = sTaxHTML & "</TR>"
                        Next

                    Case wfEnOderDataType.Purchase
                        For Each oCurrPurchaseTax In oPurchaseOrder.Taxes
                            sTaxHTML = sTaxHTML & "<TR " & sFontHeight & " >"
                            sTaxHTML = sTaxHTML & "<TD>" & sTaxInfoText & " " & DataTypeFunctions.gsCStr(oCurrPurchaseTax.cTaxRate) & " " & sPercent & "</TD>"
                            sTaxHTML = sTaxHTML & "<TD> " & DataTypeFunctions.gsCStr(oCurrPurchaseTax.cTaxBase) & "</TD>"
                            sTaxHTML = sTaxHTML & "<TD> " & DataTypeFunctions.gsCStr(oCurrPurchaseTax.cTaxValue) & "</TD>"
                            sTaxHTML = sTaxHTML & "</TR>"
                        Next

                End Select

                sTaxHTML = sTaxHTML & "</TABLE>"

                sHTML = "<TD " & sStyle & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sTaxHTML & "</TD>"

            Case 7

                ' Case 7 takes its font size from the cell's FontHeight tag first, then from
                ' msFormSTDFontSize2, and finally from 10.
                sFontHeight = ToolFunctions.gsGetTagValue(sBuffer, "FontHeight")
                If sFontHeight = "" Then
                    sFontHeight = msFormSTDFontSize2
                End If

                If sFontHeight = "" Then
                    sFontHeight = "10"
                End If
                sFontHeight = " Style='FONT-SIZE: " & sFontHeight & "pt;'"

                Select Case lOrderDataType
                    Case wfEnOderDataType.Sales
                        sPayment = SalesOrderInfo.gsGetPaymentText(moClientInfo, oSalesOrder)
                    Case wfEnOderDataType.Purchase
                        sPayment = PurchaseOrderInfo.gsGetPaymentText(moClientInfo, oPurchaseOrder)
                End Select

                ' The font style is inserted into every "<tr" of the payment markup. A row
                ' "<tr><td>" therefore becomes "<TR  Style='FONT-SIZE: 10pt;' ><td>".
                sPayment = StringFunctions.Replace(sPayment, "<tr", "<TR " & sFontHeight & " ", False)
                sHTML = "<TD " & sStyle & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sPayment & "</TD>"

            Case 8
                sFontHeight = ToolFunctions.gsGetTagValue(sBuffer, "FontHeight")
                If sFontHeight = "" Then
                    sFontHeight = "10"
                End If
                sFontHeight = "FONT-SIZE: " & sFontHeight & "pt;'"

                sCountry = DataMethods.gsGetDBValue(oClientInfo, "CountryDesc", "tdCountries", "CountryID=" & gs2Sql(oDynOrderMember.sProp("SACountry", "")))

                ' Case 8 prints the delivery address and falls back to the customer address when
                ' no delivery address is filled in. Either way it reports a block size of 3.
                If mbCheckAddressesEmpty("Delivery") = False Then
                    sHTML = "<TD " & sStyle & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & msGetAddressAction("SA", sBuffer, "", False) & "</TD>"
                Else
                    sHTML = "<TD " & sStyle & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & msGetAddressAction("Customer", sBuffer, "", False) & "</TD>"
                End If
                mnLastBlockActionSize = 3

            Case 9
                sFontHeight = ToolFunctions.gsGetTagValue(sBuffer, "FontHeight")
                If sFontHeight = "" Then
                    sFontHeight = "10"
                End If
                sFontHeight = " Style='FONT-SIZE: " & sFontHeight & "pt;'"

                ' Case 9 builds a simpler property box. The supplier number row is always
                ' included, "valid until" needs no offer check, the reference label is always
                ' "Betreff", and the block size is a fixed 3.
                sLanguage = oDynOrderMember.sProp("Language", "")
                sPrintToolCaption = Dictionary.gsTranslateUserLanguage(oClientInfo, oDynOrderMember.sProp("OrderTypeDesc", ""), sLanguage)
                sTitleCaption = sPrintToolCaption

                sPrintBoxCaption = GeneralProperties.gsGetGeneralProperty(oClientInfo, "PrintFormBoxTextCallback", Nothing)

                If sPrintBoxCaption = "" Then
                    sPrintBoxCaption = "Bitte bei allen Rückfragen angeben !"
                End If

                sPrintBoxCaption = Dictionary.gsTranslateUserLanguage(oClientInfo, sPrintBoxCaption, sLanguage)

                sUser = User.gsGetUserDesc(oClientInfo, oDynOrderMember.sProp("UserName", ""))


                sPropBoxHTML = "<TABLE   Style='BORDER-RIGHT:black 1px solid;BORDER-LEFT:black 1px solid;BORDER-TOP:black 1px solid;BORDER-BOTTOM:black 1px solid;'  >"

                Dim sHeadStyle As String
                sHeadStyle = GeneralProperties.gsGetGeneralProperty(oClientInfo, "FormPrintPropBoxHeadStyle", Nothing)
                If sHeadStyle = "" Then
                    sHeadStyle = " STYLE='BACKGROUND-COLOR:#cccccc;FONT1-FAMILY: arial,sans-serif;TEXT-ALIGN: center;FONT-WEIGHT: bold;FONT-SIZE: 12pt;'"
                End If

                sPropBoxHTML = sPropBoxHTML & "<TR " & sHeadStyle & "><TD  width='100%' colspan=2   align='center'>"

                sPropBoxHTML = sPropBoxHTML & sPrintToolCaption

                sPropBoxHTML = sPropBoxHTML & "</TD></TR>"


                sPropBoxHTML = sPropBoxHTML & "<TR " & sFontHeight & "><TD width='50%'>"

                sPropBoxHTML = sPropBoxHTML & Dictionary.gsTranslateUserLanguage(oClientInfo, "Belegnummer", sLanguage)


                sPropBoxHTML = sPropBoxHTML & "</TD><TD width='50%'>"
                sPropBoxHTML = sPropBoxHTML & msAddNodeProp("OrderNumber", oDynOrderMember)
                sPropBoxHTML = sPropBoxHTML & "</TD></TR>"

                sPropBoxHTML = sPropBoxHTML & "<TR " & sFontHeight & "><TD width='50%'>"

                sPropBoxHTML = sPropBoxHTML & Dictionary.gsTranslateUserLanguage(oClientInfo, "Datum", sLanguage)


                sPropBoxHTML = sPropBoxHTML & "</TD><TD width='50%'>"
                sPropBoxHTML = sPropBoxHTML & DataTypeFunctions.gsCStr(mdtGetOrderDate(oDynOrderMember))
                sPropBoxHTML = sPropBoxHTML & "</TD></TR>"

                sPropBoxHTML = sPropBoxHTML & "<TR " & sFontHeight & "><TD width='50%'>"
                sPropBoxHTML = sPropBoxHTML & Dictionary.gsTranslateUserLanguage(oClientInfo, "Lieferantennr.", sLanguage)
                sPropBoxHTML = sPropBoxHTML & "</TD><TD width='50%'>"
                sPropBoxHTML = sPropBoxHTML & msAddNodeProp("SupplierNumber", oDynOrderMember)
                sPropBoxHTML = sPropBoxHTML & "</TD></TR>"

                If msAddNodeProp("ValidTo", oDynOrderMember, 3) <> "" Then
                    sPropBoxHTML = sPropBoxHTML & "<TR " & sFontHeight & "><TD width='50%'>"
                    sPropBoxHTML = sPropBoxHTML & Dictionary.gsTranslateUserLanguage(oClientInfo, "Gültig bis", sLanguage)
                    sPropBoxHTML = sPropBoxHTML & "</TD><TD width='50%'>"
                    sPropBoxHTML = sPropBoxHTML & msAddNodeProp("ValidTo", oDynOrderMember, 3)
                    sPropBoxHTML = sPropBoxHTML & "</TD></TR>"
                End If


                If msAddNodeProp("ReferenceNumber", oDynOrderMember) <> "" Then
                    sPropBoxHTML = sPropBoxHTML & "<TR " & sFontHeight & "><TD width='50%'>"
                    sPropBoxHTML = sPropBoxHTML & Dictionary.gsTranslateUserLanguage(oClientInfo, "Unsere Kundennr.", sLanguage)
                    sPropBoxHTML = sPropBoxHTML & "</TD><TD width='50%'>"
                    sPropBoxHTML = sPropBoxHTML & msAddNodeProp("ReferenceNumber", oDynOrderMember)
                    sPropBoxHTML = sPropBoxHTML & "</TD></TR>"
                End If

                If msAddNodeProp("ReferenceText", oDynOrderMember) <> "" Then
                    sPropBoxHTML = sPropBoxHTML & "<TR " & sFontHeight & "><TD width='50%'>"
                    sPropBoxHTML = sPropBoxHTML & Dictionary.gsTranslateUserLanguage(oClientInfo, "Betreff", sLanguage)
                    sPropBoxHTML = sPropBoxHTML & "</TD><TD width='50%'>"
                    sPropBoxHTML = sPropBoxHTML & msAddNodeProp("ReferenceText", oDynOrderMember)
                    sPropBoxHTML = sPropBoxHTML & "</TD></TR>"
                End If

                sPropBoxHTML = sPropBoxHTML & "<TR " & sFontHeight & "><TD width='50%'>"
                sPropBoxHTML = sPropBoxHTML & Dictionary.gsTranslateUserLanguage(oClientInfo, "Bearbeiter", sLanguage)
                sPropBoxHTML = sPropBoxHTML & "</TD><TD width='50%'>"
                sPropBoxHTML = sPropBoxHTML & sUser
                sPropBoxHTML = sPropBoxHTML & "</TD></TR>"

                sPropBoxHTML = sPropBoxHTML & "<TR  STYLE='width:100%; TEXT-ALIGN: center;FONT-SIZE: 8pt;FONT-WEIGHT: bold;'><TD colspan=2 width='100%' align='center'>"

                sPropBoxHTML = sPropBoxHTML & sPrintBoxCaption

                sPropBoxHTML = sPropBoxHTML & "</TD></TR>"

                sPropBoxHTML = sPropBoxHTML & "</TABLE>"

                sHTML = "<TD " & sStyle & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sPropBoxHTML & "</TD>"

                mnLastBlockActionSize = 3

            Case 10

                ' Case 10 prints the purchase address, or the customer address when the purchase
                ' address is empty. When SalesOrderPrint_HideContactInInvoice is set, the contact
                ' name is cleared only while the address is built. It is then restored, so later
                ' fields still see it.
                Dim sContactName As String = oDynOrderMember.sProp("ContactName", "")

                If GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrderPrint_HideContactInInvoice", False) = True Then
                    oDynOrderMember.Prop("ContactName") = ""

                End If

                If mbCheckAddressesEmpty("Purchase") = False Then
                    sAddress = msGetAddressAction("PA", sBuffer, "", False)
                Else
                    sAddress = msGetAddressAction("Customer", sBuffer, "", False)
                End If

                oDynOrderMember.Prop("ContactName") = sContactName

                sHTML = "<TD " & sStyle & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sAddress & "</TD>"

                mnLastBlockActionSize = 3

            Case 14


                sCaption = GeneralProperties.gsGetGeneralProperty(oClientInfo, "PurchaseAddressCaption", "Rechnungsanschrift")

                ' Case 14 shows the purchase address under its caption only when it differs from
                ' the ordering party. The caption comes from PurchaseAddressCaption, defaulting to
                ' "Rechnungsanschrift".
                If mbCheckAddressesEqual("Auftraggeber", "Purchase") = False Then
                    sAnsprechpartner = "<u>" & Dictionary.gsTranslateUserLanguage(oClientInfo, sCaption, oDynOrderMember.sProp("Language", "")) & "</u>"
                    'sAnsprechpartner mit übergeben
                    sAddress = msGetAddressAction("PA", sBuffer, sAnsprechpartner, False)

                    sHTML = "<TD " & sStyle & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sAddress & "</TD>"
                    mnLastBlockActionSize = nSALetterDesigner
                Else

                    ' When the addresses are equal, the cell's own text is printed without its
                    ' "Block_14" marker. If nothing else remains, an empty cell without a
                    ' background colour is emitted.
                    Dim sActionTextNoText As String
                    sWhere = "MemberID=" & DataTypeFunctions.gsCStr(nMemberId) & " AND Row=" & DataTypeFunctions.gsCStr(nRow) & " AND Col=" & DataTypeFunctions.gsCStr(nCol)
                    sActionTextNoText = DataMethods.gsGetDBValueCache(oClientInfo, "ActionText", "tdPrintFormsMemberContent", sWhere, "")
                    sActionTextNoText = StringFunctions.Replace(sActionTextNoText, "Block_14", "", True)

                    If sActionTextNoText <> "" Then
                        sHTML = "<TD " & sStyle & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sActionTextNoText & "</TD>"
                    Else
                        sHTML = "<TD " & sStyle & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & "</TD>"
                    End If

                End If

            Case 11  'Auftraggeber/Kunde
                'nur wenn Auftraggeber<>Kunde, den Block anzeigen
                If mbCheckAddressesEqual("Delivery", "Auftraggeber") = False Then
                    sCaption = GeneralProperties.gsGetGeneralProperty(oClientInfo, "OrderAddressCaption", "Auftraggeber")
                    sAnsprechpartner = "<u>" & Dictionary.gsTranslateUserLanguage(oClientInfo, sCaption, oDynOrderMember.sProp("Language", "")) & "</u>"
                    'sAnsprechpartner mit übergeben
                    sAddress = msGetAddressAction("Customer", sBuffer, sAnsprechpartner, False)

                    sHTML = "<TD " & sStyle & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sAddress & "</TD>"
                    mnLastBlockActionSize = nSALetterDesigner
                Else
                    Dim sActionTextNoText As String
                    sWhere = "MemberID=" & DataTypeFunctions.gsCStr(nMemberId) & " AND Row=" & DataTypeFunctions.gsCStr(nRow) & " AND Col=" & DataTypeFunctions.gsCStr(nCol)
                    sActionTextNoText = DataMethods.gsGetDBValueCache(oClientInfo, "ActionText", "tdPrintFormsMemberContent", sWhere, "")
                    sActionTextNoText = StringFunctions.Replace(sActionTextNoText, "Block_11", "", True)

                    If sActionTextNoText <> "" Then
                        sHTML = "<TD " & sStyle & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sActionTextNoText & "</TD>"
                    Else
                        sHTML = "<TD " & sStyle & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & "</TD>"
                    End If
                End If

            Case 12   'Auftraggeber/Kunde
                ' Case 12 compares the ordering party with the purchase address instead of the
                ' delivery address. Otherwise it behaves like case 11.
                If mbCheckAddressesEqual("Auftraggeber", "Purchase") = False Then
                    sCaption = GeneralProperties.gsGetGeneralProperty(oClientInfo, "OrderAddressCaption", "Auftraggeber")
                    sAnsprechpartner = "<u>" & Dictionary.gsTranslateUserLanguage(oClientInfo, sCaption, oDynOrderMember.sProp("Language", "")) & "</u>"
                    'sAnsprechpartner mit übergeben
                    sAddress = msGetAddressAction("Customer", sBuffer, sAnsprechpartner, False)
                    sHTML = "<TD " & sStyle & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sAddress & "</TD>"
                    mnLastBlockActionSize = nSALetterDesigner
                Else
                    Dim sActionTextNoText As String
                    sWhere = "MemberID=" & DataTypeFunctions.gsCStr(nMemberId) & " AND Row=" & DataTypeFunctions.gsCStr(nRow) & " AND Col=" & DataTypeFunctions.gsCStr(nCol)
                    sActionTextNoText = DataMethods.gsGetDBValueCache(oClientInfo, "ActionText", "tdPrintFormsMemberContent", sWhere, "")
                    sActionTextNoText = StringFunctions.Replace(sActionTextNoText, "Block_12", "", True)

                    If sActionTextNoText <> "" Then
                        sHTML = "<TD " & sStyle & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sActionTextNoText & "</TD>"
                    Else
                        sHTML = "<TD " & sStyle & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & "</TD>"
                    End If
                End If

            Case 13  'Lieferanschrift
                sCaption = GeneralProperties.gsGetGeneralProperty(oClientInfo, "DeliveryAddressCaption", "Lieferanschrift")
                ' Case 13 shows the delivery address under its caption only when it differs from
                ' the ordering party.
                If mbCheckAddressesEqual("Delivery", "Auftraggeber") = False Then
                    sAnsprechpartner = "<u>" & Dictionary.gsTranslateUserLanguage(oClientInfo, sCaption, oDynOrderMember.sProp("Language", "")) & "</u>"
                    'sAnsprechpartner mit übergeben
                    sAddress = msGetAddressAction("SA", sBuffer, sAnsprechpartner, False)
                    sHTML = "<TD " & sStyle & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sAddress & "</TD>"
                    mnLastBlockActionSize = nSALetterDesigner
                Else
                    Dim sActionTextNoText As String
                    sWhere = "MemberID=" & DataTypeFunctions.gsCStr(nMemberId) & " AND Row=" & DataTypeFunctions.gsCStr(nRow) & " AND Col=" & DataTypeFunctions.gsCStr(nCol)
                    sActionTextNoText = DataMethods.gsGetDBValueCache(oClientInfo, "ActionText", "tdPrintFormsMemberContent", sWhere, "")
                    sActionTextNoText = StringFunctions.Replace(sActionTextNoText, "Block_13", "", True)
                    ' In case 13 the fallback text counts as empty only when it is exactly one of
                    ' two bare innerDiv wrappers. Any other leftover markup is printed.
                    If sActionTextNoText <> "<DIV id=innerDiv name=" & Chr(34) & "innerDiv" & Chr(34) & "><DIV></DIV></DIV>" And sActionTextNoText <> "<DIV id=innerDiv name=" & Chr(34) & "innerDiv" & Chr(34) & "></DIV>" Then

                        sHTML = "<TD " & sStyle & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sActionTextNoText & "</TD>"
                    Else
                        sHTML = "<TD " & sStyle & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & "</TD>"
                    End If
                End If

            Case 15   'Kundenanschrift mit Firmeninfo
                ' Case 15 prints the purchase address, or the customer address when the purchase
                ' address is empty. It passes True as the extra argument of msGetAddressAction and
                ' reports a block size of 3.
                If mbCheckAddressesEmpty("Purchase") = False Then
                    sAddress = msGetAddressAction("PA", sBuffer, "", False, True)
                Else
                    sAddress = msGetAddressAction("Customer", sBuffer, "", False, True)
                End If
                sHTML = "<TD " & sStyle & gsGetActionBGColor(nMemberId, nRow, nCol, nActionID) & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & sAddress & "</TD>"
                mnLastBlockActionSize = 3

            Case Else
                ' Unknown action IDs, including the -1 forced above, produce an empty cell that
                ' keeps its size and alignment but has no background colour.
                sHTML = "<TD " & sStyle & gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & "></TD>"

        End Select

        ' When block calculation is on, mbCheckIsMaxFieldText receives the finished markup for any
        ' positive action, or for free text when mbCalcUserText is set. The block size is then
        ' reset to 0, so it does not carry over to the next field.
        If mbPBBlockCalc = True And (nActionID > 0 Or mbCalcUserText) Then

            mbCheckIsMaxFieldText(nMemberId, nRow, nCol, nActionID, sHTML, sBuffer)

            mnLastBlockActionSize = 0
        End If

        ' The cell markup is returned. The ByRef values nActionID, bEmpty and bLine may also have
        ' changed for the caller.
        Return sHTML

    End Function

#End Region

End Class
