' Renders print-form content as HTML table rows and provides entity encode and decode helpers.
' msGetHtmlRow reads the cells of one member row from tdPrintFormsMemberContent in column order.
' It turns each cell into a <TD> via msGetActionHtml or msGetPositionField, optionally runs it
' through translation, barcode and text-image filling and the FieldCalculated event, and wraps the
' result in a <TR>. It relies on class state shared with the rest of the partial class: mode flags
' such as mbMakeEmptyHTML, mbSendFieldEvents and mbTranslateText, the counters mlCurrRow and
' mlCurrCol, and the page height kept through mnAddToCurrPageHeight. mbCheckGeneralHeightClipping
' decides from a form's Params, and in Order mode also from a general property, whether height
' clipping applies.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data.PublicEnums

Partial Public Class DataFunctions

    'encodes QuotationSigns to &quot; (10.04.2000)
    Private Function msHTMLEncode(ByRef sValue As String) As String

        ' An empty input is returned as it is. Otherwise &, <, > and the double quote become
        ' entities, so a<"b" gives a&lt;&quot;b&quot;, while single quotes are left untouched.
        msHTMLEncode = sValue
        If sValue <> "" Then

            ' "&" must be replaced first, or the "&" of the entities added below would be encoded
            ' again ("<" would end up as "&amp;lt;").
            msHTMLEncode = Replace(msHTMLEncode, "&", "&amp;", False)
            msHTMLEncode = Replace(msHTMLEncode, "<", "&lt;", False)
            msHTMLEncode = Replace(msHTMLEncode, ">", "&gt;", False)
            msHTMLEncode = Replace(msHTMLEncode, """", "&quot;", False)
        End If

    End Function

    'Decodes the String back to a normal String
    Private Function msXMLDecode(ByRef sValue As String) As String

        ' Empty input yields an empty string at once.
        If sValue = "" Then
            msXMLDecode = ""
            Exit Function
        End If

        msXMLDecode = sValue
        If sValue <> "" Then

            ' &amp; is decoded last so that a literal "&amp;lt;" comes out as "&lt;" instead of
            ' being decoded twice to "<".
            msXMLDecode = Replace(msXMLDecode, "&lt;", "<", False)
            msXMLDecode = Replace(msXMLDecode, "&gt;", ">", False)
            msXMLDecode = Replace(msXMLDecode, "&apos;", "'", False)
            msXMLDecode = Replace(msXMLDecode, "&quot;", """", False)
            msXMLDecode = Replace(msXMLDecode, "&amp;", "&", False)
        End If

    End Function
    ''' <summary>
    ''' Builds the HTML of row nRow of print-form member nMemberId, one &lt;TD&gt; per content
    ''' record, and returns it as a single &lt;TR&gt; line. It returns "" in empty-HTML mode.
    ''' </summary>
    Private Function msGetHtmlRow(ByRef oClientInfo As ClientInfo, ByRef nMemberId As Integer, ByRef nRow As Integer) As String

        Dim sStatement As String = ""
        Dim oRs As Recordset
        Dim sSqlWhere As String = ""
        Dim sTempField As String = ""
        Dim lMemberTypeId As Integer
        Dim sColumnPosString As String = ""
        Dim sParams As String = ""
        Dim sHeight As String = ""
        Dim oEventObjects As Sys.Tools.Collection
        Dim oFastString As FastString = New FastString()
        Dim sEventResult As String = ""
        Dim sHTMLRow As String
        Dim bDontSetToDisplayNone As Boolean
        Dim bLocalEmptyLineFix As Boolean

        msGetHtmlRow = ""

        Try

            ' This flag starts True and stays True only while every cell counts as empty; a True
            ' value at the end hides the row. A row with no content records therefore renders as
            ' "<TR style='display:none;' ></TR>".
            bLocalEmptyLineFix = True

            'MakeEmptyHTML is a mode that is a special mode for the Dual Side Printing
            '(Duplex Printing). Only the Main Form sends HTML Commands but not the
            'Content of the Document itself. In Such a case we leave this function here.
            If mbMakeEmptyHTML Then
                msGetHtmlRow = ""
                Exit Function
            End If

            bDontSetToDisplayNone = False
            sSqlWhere = "MemberID=" & DataTypeFunctions.gsCStr(nMemberId) & " AND Row=" & DataTypeFunctions.gsCStr(nRow)
            sStatement = "SELECT * FROM tdPrintFormsMemberContent " & " WHERE " & "   " & sSqlWhere & " ORDER BY Col "
            oRs = DataMethods.grsGetDBRecordsetDirectCache(oClientInfo, sStatement)

            ' Params of the first (lowest Col) cell supplies ColWidth and RowHeight for the whole
            ' row; only the block branch below reassigns it.
            If oRs.EOF = False Then
                sParams = oRs.Fields("Params").sValue
            End If

            ' The current row is published and the per-row maximum offset height is reset before
            ' any cell of this row is rendered.
            mlCurrRow = nRow
            mdCalculatedMaxOffsetHeight = 0

            lMemberTypeId = DataTypeFunctions.glCInt(DataMethods.gsGetDBValueCache(oClientInfo, "MemberTypeID", "tdPrintFormMembers", "MemberID=" & DataTypeFunctions.gsCStr(nMemberId), "", wfEnumDataSources.wfDataSourceData))

            Do Until oRs.EOF
                ' ActionIDs of 100 and above are positioned fields or embedded "Block_NN"
                ' references; lower IDs are plain actions handled further down.
                If (oRs.Fields("Actionid").lValue >= 100) Then
                    Dim bOffsetFlag As Boolean
                    Dim lTemp As Integer
                    Dim sBlockNo As String
                    Dim lPosM As Integer
                    Dim lColCorrection As Integer
                    Dim lScriptEnd As Integer
                    ' Reset for each cell and handed to the renderers, which may set it; the
                    ' empty-line test after the cell reads it.
                    bOffsetFlag = False
                    mlCurrCol = oRs.Fields("Col").lValue
                    sBlockNo = ""
                    ' The two characters after "Block_" are the block number, e.g. "xBlock_24,1$"
                    ' gives "24".
                    lTemp = InStr(1, oRs.Fields("ActionText").sValue, "Block_", True)
                    If lTemp Then
                        sBlockNo = Mid(oRs.Fields("ActionText").sValue, lTemp + 6, 2)
                        ' A block number that is non-numeric or parses to 0 takes the
                        ' position-field path instead.
                        If DataTypeFunctions.glCInt(sBlockNo) Then
                            Try
                                ' The number after the comma is the column correction and "$" ends
                                ' the code. For "xBlock_24,1$": lTemp=2, lPosM=10, lScriptEnd=12,
                                ' lColCorrection=1.
                                lPosM = InStr(lTemp, oRs.Fields("ActionText").sValue, ",", True)
                                If lPosM > 0 Then
                                    lScriptEnd = InStr(lPosM, oRs.Fields("ActionText").sValue, "$", True)
                                    lColCorrection = DataTypeFunctions.glCInt(Mid(oRs.Fields("ActionText").sValue, lPosM + 1))
                                    If lColCorrection = 1 Then
                                        'The Block_24 Code in the ActionText can be used to
                                        'make an action offset. The recalculation of the offoffset
                                        'happens in the Display_Report_ReformatHeader Function

                                        sHTMLRow = msGetActionHtml(oClientInfo, nMemberId, nRow, oRs.Fields("Col").lValue, DataTypeFunctions.glCInt(sBlockNo), bOffsetFlag, bDontSetToDisplayNone)
                                        ' When the block HTML contains an empty cell ending "'
                                        ' ></TD>", the position field is used instead. The code
                                        ' from the character before "Block_" through "$" is then
                                        ' removed from it; for the example this is Mid(s,1,12),
                                        ' the whole "xBlock_24,1$".
                                        If InStr(1, sHTMLRow, "' ></TD>", True) > 0 Then
                                            'ASSUMPTION: The Code is only found at the position, that
                                            'is not set. Therefore the SUBCODE_BSPIC_POS can always be
                                            'used.
                                            sColumnPosString = msGetPositionField(oClientInfo, nMemberId, lMemberTypeId, nRow, oRs.Fields("Col").lValue, oRs.Fields("Actionid").lValue, bOffsetFlag, bDontSetToDisplayNone)
                                            sColumnPosString = Replace(sColumnPosString, Mid(oRs.Fields("ActionText").sValue, lTemp - 1, lScriptEnd - lTemp + 2), "", True)
                                        Else
                                            'This produces the code of the BlockNo
                                            sParams = DataMethods.gsGetDBValueCache(oClientInfo, "Params", "tdPrintFormsMemberContent", sSqlWhere, "", wfEnumDataSources.wfDataSourceData)
                                            Dim sColWidth As String = ToolFunctions.gsGetTagValue(sParams, "ColWidth")
                                            sHeight = ToolFunctions.gsGetTagValue(sParams, "RowHeight")
                                            Dim sDimensions As String = " Style='HEIGHT:" & sHeight & "cm;WIDTH:" & sColWidth & "%;' "
                                            Dim sOpener As String = "<TD " & sDimensions & gsGetActionBGColor(nMemberId, nRow, oRs.Fields("Col").lValue, oRs.Fields("Actionid").lValue) & gsGetActionAlign(oClientInfo, nMemberId, nRow, oRs.Fields("Col").lValue, oRs.Fields("Actionid").lValue) & ">"
                                            Dim sCloser As String = "</TD>"
                                            ' A block that is itself a <TD> is wrapped in its own
                                            ' one-row table so the cell sits inside the outer TD
                                            ' rather than next to it.
                                            If Left(sHTMLRow, 3) = "<TD" Then
                                                sColumnPosString = sOpener & Replace(oRs.Fields("ActionText").sValue, Mid(oRs.Fields("ActionText").sValue, lTemp, lScriptEnd - lTemp), "<TABLE><TR>" & sHTMLRow & "</TR></TABLE>", True) & sCloser
                                            Else
                                                sColumnPosString = Replace(oRs.Fields("ActionText").sValue, Mid(oRs.Fields("ActionText").sValue, lTemp, lScriptEnd - lTemp), sHTMLRow, True)
                                            End If
                                        End If
                                    Else
                                        sColumnPosString = msGetActionHtml(oClientInfo, nMemberId, nRow, oRs.Fields("Col").lValue, DataTypeFunctions.glCInt(sBlockNo), bOffsetFlag, bDontSetToDisplayNone)
                                    End If
                                Else
                                    sColumnPosString = msGetActionHtml(oClientInfo, nMemberId, nRow, oRs.Fields("Col").lValue, DataTypeFunctions.glCInt(sBlockNo), bOffsetFlag, bDontSetToDisplayNone)
                                End If

                            Catch

                                ' Any exception while parsing or splicing the block code falls
                                ' back to the plain block HTML.
                                sColumnPosString = msGetActionHtml(oClientInfo, nMemberId, nRow, oRs.Fields("Col").lValue, DataTypeFunctions.glCInt(sBlockNo), bOffsetFlag, bDontSetToDisplayNone)
                            End Try
                        Else
                            sColumnPosString = msGetPositionField(oClientInfo, nMemberId, lMemberTypeId, nRow, oRs.Fields("Col").lValue, oRs.Fields("Actionid").lValue, bOffsetFlag, bDontSetToDisplayNone)
                        End If
                    Else
                        'This is the Code for the new Positioning feature that makes it
                        'possible to use BSPic_POS0000 Tags with specific position informations
                        sColumnPosString = msGetPositionField(oClientInfo, nMemberId, lMemberTypeId, nRow, oRs.Fields("Col").lValue, oRs.Fields("Actionid").lValue, bOffsetFlag, bDontSetToDisplayNone)
                        'BSPIC_POS
                    End If

                    ' Handlers receive the order or body recordset, the row, the Col and ActionID
                    ' fields, the member id and a FastString holding the cell HTML; whatever the
                    ' handler leaves in the FastString replaces the cell. Purchase orders are
                    ' added under the same "SalesOrder" and "SalesOrderPos" keys.
                    If mbSendFieldEvents Then

                        oEventObjects = New Sys.Tools.Collection()

                        If glDataSourceMode = wfDesignModeEnum.Order Then
                            If lOrderDataType = wfEnOderDataType.Sales Then
                                oEventObjects.Add(oSalesOrder, "SalesOrder", -1, -1)
                                If oSalesOrder.Positions.lCount > 0 Then
                                    oEventObjects.Add(oSalesOrder.Positions.oItem(lOrderPosCounter), "SalesOrderPos", -1, -1)
                                End If
                            Else
                                oEventObjects.Add(oPurchaseOrder, "SalesOrder", -1, -1)
                                If oPurchaseOrder.Positions.lCount > 0 Then
                                    oEventObjects.Add(oPurchaseOrder.Positions.get_oItem(lOrderPosCounter), "SalesOrderPos", -1, -1)
                                End If
                            End If
                        Else
                            oEventObjects.Add(moBodyRs, "BodyRecordset", -1, -1)
                            oEventObjects.Add(moBodyRs, "BodyRs", -1, -1)
                        End If

                        oEventObjects.Add(nRow, "Row", -1, -1)
                        oEventObjects.Add(oRs.Fields("Col"), "Col", -1, -1)
                        oEventObjects.Add(oRs.Fields("Actionid"), "ActionID", -1, -1)
                        oEventObjects.Add(nMemberId, "MemberID", -1, -1)

                        oFastString.bClear()
                        oFastString.bAppend(sColumnPosString)
                        oEventObjects.Add(oFastString, "fsCustomFieldText", -1, -1)
                        Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "wfSysPrintVarTools.DataFunctions", "FieldCalculated", "", oEventObjects, sEventResult)
                        sColumnPosString = oFastString.sString
                        oFastString.bClear()

                        ' The row stays empty only if this cell set the offset flag or rendered
                        ' exactly "<TD></TD>". Because the old value is ANDed in, one non-empty
                        ' cell turns it off for the rest of the row.
                        If (bLocalEmptyLineFix And (bOffsetFlag OrElse sColumnPosString = "<TD></TD>")) Then
                            bLocalEmptyLineFix = True
                        Else
                            bLocalEmptyLineFix = False
                        End If

                        sTempField = sTempField & sColumnPosString
                        oEventObjects = Nothing

                    Else
                        If (bLocalEmptyLineFix And (bOffsetFlag OrElse sColumnPosString = "<TD></TD>")) Then
                            bLocalEmptyLineFix = True
                        Else
                            bLocalEmptyLineFix = False
                        End If

                        sTempField = sTempField & sColumnPosString
                    End If

                Else
                    ' For plain actions the row counts as non-empty unless msGetActionHtml sets
                    ' this flag.
                    Dim bDontSetToNoneOffsetFlag As Boolean
                    bDontSetToNoneOffsetFlag = False
                    sColumnPosString = msGetActionHtml(oClientInfo, nMemberId, nRow, oRs.Fields("Col").lValue, oRs.Fields("Actionid").lValue, bDontSetToNoneOffsetFlag, bDontSetToDisplayNone)

                    If bDontSetToNoneOffsetFlag = False Then
                        bLocalEmptyLineFix = False
                    End If
                    Dim sColWidth As String = ""
                    Dim sRowHeight As String = ""
                    Dim sRowSpan As String = ""
                    Dim sColSpan As String = ""
                    Dim sDimensions As String = ""
                    sColWidth = ToolFunctions.gsGetTagValue(sParams, "ColWidth")
                    sRowHeight = ToolFunctions.gsGetTagValue(sParams, "RowHeight")
                    sRowSpan = ToolFunctions.gsGetTagValue(sParams, "RowSpan")
                    sDimensions = " Style='HEIGHT:" & sRowHeight & "cm;WIDTH:" & sColWidth & "%;' "
                    ' An empty cell carrying exactly the row's dimension style is re-emitted with
                    ' ROWSPAN from Params. For RowHeight 0.5 and ColWidth 20 the match is "<TD
                    ' Style='HEIGHT:0.5cm;WIDTH:20%;' ></TD>".
                    If sColumnPosString = "<TD " & sDimensions & "></TD>" Then
                        sColumnPosString = "<TD " & sDimensions & " ROWSPAN=" & sRowSpan & "  COLSPAN=" & sColSpan & " ></td>"
                    End If

                    ' The language comes from the dynamic order member in Order mode, from the
                    ' header recordset in Reminder mode and from msReportLanguage otherwise. A
                    ' failure in Reminder mode leaves the text untranslated.
                    If mbTranslateText Then
                        If glDataSourceMode = wfDesignModeEnum.Order Then
                            sColumnPosString = ToolFunctions.gsTranslateActionText(oClientInfo, sColumnPosString, oDynOrderMember.sProp("Language", ""))
                        ElseIf glDataSourceMode = wfDesignModeEnum.Reminder Then
                            Try
                                sColumnPosString = ToolFunctions.gsTranslateActionText(oClientInfo, sColumnPosString, moHeaderRs("Language").sValue)
                            Catch ex As Exception

                            End Try
                        Else
                            sColumnPosString = ToolFunctions.gsTranslateActionText(oClientInfo, sColumnPosString, msReportLanguage)
                        End If
                    End If

                    ' Barcodes and text images are filled between the two translation passes, so
                    ' gsTranslateActionText sees the raw cell and gsTranslateActionText2 sees the
                    ' filled result.
                    If mbCalculateBarcodes Then
                        sColumnPosString = ToolFunctions.gsFillBarcodes(oClientInfo, sColumnPosString, Me)
                    End If

                    If mbCalculateTextImages Then
                        sColumnPosString = ToolFunctions.gsFillTextImages(oClientInfo, sColumnPosString, Me)
                    End If

                    If mbTranslateText Then
                        If glDataSourceMode = wfDesignModeEnum.Order Then
                            sColumnPosString = ToolFunctions.gsTranslateActionText2(oClientInfo, sColumnPosString, oDynOrderMember.sProp("Language", ""))
                        ElseIf glDataSourceMode = wfDesignModeEnum.Reminder Then
                            Try
                                sColumnPosString = ToolFunctions.gsTranslateActionText2(oClientInfo, sColumnPosString, moHeaderRs("Language").sValue)
                            Catch ex As Exception

                            End Try
                        Else
                            sColumnPosString = ToolFunctions.gsTranslateActionText2(oClientInfo, sColumnPosString, msReportLanguage)
                        End If
                    End If


                    ' Same event as for positioned fields, but the body recordset is passed only
                    ' under "BodyRs", and the empty-line flag is not re-evaluated after the
                    ' handler.
                    If mbSendFieldEvents = True Then

                        oEventObjects = New Sys.Tools.Collection()

                        If glDataSourceMode = wfDesignModeEnum.Order Then
                            If lOrderDataType = wfEnOderDataType.Sales Then
                                oEventObjects.Add(oSalesOrder, "SalesOrder", -1, -1)
                                If oSalesOrder.Positions.lCount > 0 Then
                                    oEventObjects.Add(oSalesOrder.Positions.oItem(lOrderPosCounter), "SalesOrderPos", -1, -1)
                                End If
                            Else
                                oEventObjects.Add(oPurchaseOrder, "SalesOrder", -1, -1)
                                If oPurchaseOrder.Positions.lCount > 0 Then
                                    oEventObjects.Add(oPurchaseOrder.Positions.get_oItem(lOrderPosCounter), "SalesOrderPos", -1, -1)
                                End If
                            End If
                        Else
                            oEventObjects.Add(moBodyRs, "BodyRs", -1, -1)
                        End If

                        oEventObjects.Add(nRow, "Row", -1, -1)
                        oEventObjects.Add(oRs.Fields("Col"), "Col", -1, -1)
                        oEventObjects.Add(oRs.Fields("Actionid"), "ActionID", -1, -1)
                        oEventObjects.Add(nMemberId, "MemberID", -1, -1)

                        oFastString.bClear()
                        oFastString.bAppend(sColumnPosString)
                        oEventObjects.Add(oFastString, "fsCustomFieldText", -1, -1)

                        Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "wfSysPrintVarTools.DataFunctions", "FieldCalculated", "", oEventObjects, sEventResult)

                        sColumnPosString = oFastString.sString
                        oFastString.bClear()
                        sTempField = sTempField & sColumnPosString

                        oEventObjects = Nothing

                    Else
                        sTempField = sTempField & sColumnPosString
                    End If

                End If

                oRs.MoveNext()
            Loop

            oRs.Close()

            ' The row height comes from the row's Params and is added to the current page height
            ' even when the row ends up hidden.
            sHeight = ToolFunctions.gsGetTagValue(sParams, "RowHeight")

            msGetHtmlRow = vbCrLf() & "<TR"

            If bLocalEmptyLineFix Then
                ' bDontSetToDisplayNone is shared by reference across all cells, so a single
                ' renderer can request a 1px row instead of display:none.
                If bDontSetToDisplayNone Then
                    msGetHtmlRow = msGetHtmlRow & " style='height:1px;' "
                Else
                    msGetHtmlRow = msGetHtmlRow & " style='display:none;' "
                End If
            End If

            If mbCustomDebug Then
                ' Each call to mMouseOver or mMouseOut, in the page and in the parent window, sits
                ' in its own try/catch, so a missing function raises no script error.
                msGetHtmlRow = msGetHtmlRow & " onMouseOver='try{mMouseOver(" & nMemberId & ");}catch(e){};try{window.parent.mMouseOver(" & nMemberId & ");}catch(e){}' "
                msGetHtmlRow = msGetHtmlRow & " onMouseOut='try{mMouseOut(" & nMemberId & ");}catch(e){};try{window.parent.mMouseOut(" & nMemberId & ");}catch(e){}' "
            End If
            msGetHtmlRow = msGetHtmlRow & ">" & sTempField & "</TR>" & vbCrLf()

            mnAddToCurrPageHeight(sHeight, False)

            oFastString = Nothing

        Catch ex As Exception
            ' The error is logged through the class's moClientInfo, not the parameter, and the
            ' function returns whatever it had built so far, normally "".
            moClientInfo.LogSysEvent("Error in msGetHTMLRow:" & vbCrLf() & ex.Message)
        End Try

    End Function
    Private Function msFillDocuments(ByRef oClientInfo As ClientInfo, ByRef sActionText As String) As String
        ' The DocDocumentsT call receives the action text and False; its result is returned
        ' unchanged.
        Return sys.Document.DocDocumentsT.gsFillDocuments(oClientInfo, sActionText, False)
    End Function
    Private Function mbCheckGeneralHeightClipping(oClientInfo As ClientInfo, lFormID As Integer) As Boolean
        Dim sParams As String
        ' The form's Params are read first; outside Order mode their AutoClip tag alone decides.
        sParams = DataMethods.gsGetDBValueCache(oClientInfo, "Params", "tdPrintForms", "FormID=" & lFormID, "", wfEnumDataSources.wfDataSourceData)
        If glDataSourceMode = wfDesignModeEnum.Order Then

            ' In Order mode a true general property MakeCalculatedHeightClipping (default False)
            ' enables clipping for every form; only when it is false is the form's AutoClip tag
            ' consulted.
            mbCheckGeneralHeightClipping =
                Sys.Main.GeneralProperties.gbGetGeneralPropertyCache(oClientInfo, "MakeCalculatedHeightClipping", False)

            If mbCheckGeneralHeightClipping = False Then
                mbCheckGeneralHeightClipping =
                    DataTypeFunctions.gbCBool(ToolFunctions.gsGetTagValue(sParams, "AutoClip"))
            End If
        Else
            mbCheckGeneralHeightClipping =
                    DataTypeFunctions.gbCBool(ToolFunctions.gsGetTagValue(sParams, "AutoClip"))
        End If
    End Function
End Class
