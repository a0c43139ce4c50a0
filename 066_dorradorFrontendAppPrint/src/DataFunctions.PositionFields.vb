' Builds the HTML table cell for one cell of a print form member and decides whether that cell is
' shown at all. msGetPositionField loads the cell's ActionText and Params from
' tdPrintFormsMemberContent and lets a PrintForms event rewrite the text. It then fills in data
' codes with msInsertData, runs the SQL, condition, format and parameter steps, and sizes the cell
' from the tagged Params. mbCheckPosFieldDisplay, mbCheckOtherFieldDisplay and
' mbCheckTextChangeFieldDisplay decide whether the field appears, based on group changes, position
' types, date windows and repeated text. Several class fields carry state from one call to the
' next: msCurrGroupType, asLastRowFields, the page-break flags and the one-shot height values.
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data

Partial Public Class DataFunctions

#Region "Members"

#End Region


#Region "Position fields"

    ''' <summary>
    ''' Returns the cell's TD markup, or a zero-height TD when the field is hidden. bEmpty and bLine
    ''' are ByRef outputs: bEmpty marks a row collapsed to 0px, and bLine marks an empty cell that
    ''' still draws a top or bottom border. Any exception is logged and rethrown.
    ''' </summary>
    Private Function msGetPositionField(ByRef oClientInfo As ClientInfo, ByRef nMemberId As Integer, ByRef nMemberTypeID As Integer, ByRef nRow As Integer, ByRef nCol As Integer, ByRef nActionID As Integer, ByRef bEmpty As Boolean, ByRef bLine As Boolean) As String
        Dim bPragmaSkipLine As Boolean
        Dim bSkipRow As Boolean

        Dim sFieldHTML As String
        Dim sResault As String = ""

        Dim sSQLAction As String
        Dim sSQLWhere As String = ""
        Dim sSQLString As String = ""

        Dim sAktWidth As String = ""
        Dim sAktHeight As String = ""

        Dim sActionText As String = ""
        Dim sAktParams As String = ""
        Dim sCustomTagStyle As String = ""
        Dim bClip As Boolean
        Dim bClipField As Boolean
        'line height is optional for IE or fixed for MF
        Dim bIsIE As Boolean

        Dim nSpanCount As Integer
        Dim bNoSqlExecute As Boolean = False

        Dim sNewStyleHeight As String
        Dim bNewStyleHeightHasChanged As Boolean
        Dim sBackgroundColor As String
        Dim sInnerHTMLAlign As String
        Dim sFontStyle As String


        ' bClip chooses between two layouts for the rest of the method. The clipping layout wraps
        ' the content in a fixed-height, overflow-hidden DIV. The other layout emits the content
        ' directly into the TD.
        bClip = mbCheckGeneralHeightClipping(oClientInfo, DataTypeFunctions.glCInt(msFormID))

        Dim sAttrADD As String = ""
        ' In edit mode every cell gets a translated tooltip, hover border styling and a
        ' double-click handler that opens the editor for this member, row and column.
        If bEditMode Then
            sAttrADD = " title='" & gsTranslate(oClientInfo, "Doppelklick zum Bearbeiten") & "' " & _
    " ondblclick='mPrintVariantsEditField(" & nMemberId & "," & nRow & "," & nCol & ")' " & _
    " onMouseOver='this.style.border=""1px inset""' onMouseOut='this.style.border=""""' "
        End If

        ' After these lines bIsIE is True only when gbIsIE reports IE and gbIsIENew does not.
        ' Newer IE is therefore handled like other browsers when styles are built.
        bIsIE = gbIsIE(oClientInfo)
        If bIsIE Then
            bIsIE = gbIsIENew(oClientInfo)
            bIsIE = Not bIsIE
        End If


        Try

            sSQLAction = "ActionText"
            ' This filter selects the content record by member, row and column. It is reused for
            ' the Params lookup below and is later overwritten by the row-span loop.
            sSQLWhere = "MemberID=" & DataTypeFunctions.gsCStr(nMemberId) & " AND Row=" & DataTypeFunctions.gsCStr(nRow) & " AND Col=" & DataTypeFunctions.gsCStr(nCol)
            sActionText = DataMethods.gsGetDBValueCache(oClientInfo, sSQLAction, "tdPrintFormsMemberContent", sSQLWhere, "", wfEnumDataSources.wfDataSourceData)

            Dim args As New DynamicObject
            With args
                .Prop("MemberID") = nMemberId
                .Prop("Row") = nRow
                .Prop("Col") = nCol
                .Prop("ActionText") = sActionText
                .Prop("OrderMember") = oDynOrderMember
                .Prop("OrderPos") = oCurrOrderPos
                .Prop("DataSourceType") = gsDataSourceType
                .Prop("FormID") = msFormID
                .Prop("DataFunctionsInstance") = Me
            End With
            ' Handlers of the PrintForms/GetPositionField before-event receive the cell
            ' coordinates, the order context and this instance. They can replace the text through
            ' the ActionText property, and the value read back here is what gets processed.
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "PrintForms", "GetPositionField", "", args)
            sActionText = args.sProp("ActionText", "")

            'translate text
            If mbTranslateText And (glDataSourceMode = wfDesignModeEnum.Order) Then
                sActionText = ToolFunctions.gsTranslateActionText(oClientInfo, sActionText, oDynOrderMember.sProp("Language", ""))
            ElseIf mbTranslateText And (glDataSourceMode = wfDesignModeEnum.Report) Then
                'Report
                sActionText = ToolFunctions.gsTranslateActionText(oClientInfo, sActionText, msReportLanguage)
            ElseIf mbTranslateText And (glDataSourceMode = wfDesignModeEnum.Reminder) Then
                Try
                    sActionText = ToolFunctions.gsTranslateActionText(oClientInfo, sActionText, moHeaderRs("Language").sValue)
                Catch ex As Exception
                End Try
            End If

            ' The calculated overflow height is reset for every field. It is only set again by the
            ' custom-height or max-field-text step further down.
            mdCalculatedMaxOffsetHeight = 0
            nSpanCount = 1

            sAktParams = DataMethods.gsGetDBValueCache(oClientInfo, "Params", "tdPrintFormsMemberContent", sSQLWhere, "", wfEnumDataSources.wfDataSourceData)
            sAktWidth = ToolFunctions.gsGetTagValue(sAktParams, "ColWidth")
            sAktHeight = ToolFunctions.gsGetTagValue(sAktParams, "RowHeight")

            'SPAN
            If GeneralProperties.gbGetGeneralPropertyCache(oClientInfo, "PrintFormsFieldWidthSpan", 0) = True Then
                ' Column spanning is only honoured when the PrintFormsFieldWidthSpan property is
                ' on. Otherwise nSpanCount stays 1 and ColWidth is used as a single value.
                nSpanCount = DataTypeFunctions.glCInt(ToolFunctions.gsGetTagValue(sAktParams, "Colspan"))
            End If

            'Attribut 
            If bClip Then

                ' A bare "*" width is written as WIDTH:* without a percent sign. Every other width
                ' in the clipping layout becomes an integer percentage.
                If sAktWidth = "*" Then
                    sCustomTagStyle = " Style='HEIGHT:" & sAktHeight & "cm;WIDTH:*;' "
                Else
                    If InStr(1, sAktWidth, "*", vbTextCompare) > 0 Then
                        Dim dReplacementValue As Double = mnGetCrossWidth(nMemberId, nCol, nRow)
                        sAktWidth = Replace(sAktWidth, "*", DataTypeFunctions.glCInt(dReplacementValue), False)

                        sAktWidth = DataTypeFunctions.gsCStr(ToolFunctions.mdGetSpanSumValue(sAktWidth))

                    ElseIf nSpanCount > 1 Then
                        ' When a field spans several columns, mdGetSpanSumValue reduces the width
                        ' string to one combined value before it goes into the style.
                        sAktWidth = DataTypeFunctions.gsCStr(ToolFunctions.mdGetSpanSumValue(sAktWidth))
                    End If

                    ' --- force strict width because of FillBarcodes with HTMLencode      

                    sCustomTagStyle = " Style='HEIGHT:" & sAktHeight & "cm;WIDTH:" & DataTypeFunctions.glCInt(sAktWidth) & "%;' "
                End If
            Else
                'non-clip fields
                If nSpanCount > 1 Then
                    sAktWidth = DataTypeFunctions.gsCStr(ToolFunctions.mdGetSpanSumValue(sAktWidth))
                End If

                ' In the non-clipping layout the width string is inserted unchanged, so a span sum
                ' is the only transformation it gets.
                sCustomTagStyle = " Style='HEIGHT:" & sAktHeight & "cm;WIDTH:" & sAktWidth & "%;' "
            End If

            'If NoSQLExecute is set, no SQL is executed and no params are searched for
            bNoSqlExecute = DataTypeFunctions.gbCBool(ToolFunctions.gsGetTagValue(sAktParams, "NoSQLExecute"))


            ' A field that fails the display checks jumps to the Else branch at the end and
            ' produces an empty zero-height cell.
            If mbCheckPosFieldDisplay(sAktParams) Then

                ' drucke Topzeile (Kopfzeile)
                If nRow = 1 And nMemberTypeID = wfEnumPrintReportMemberTypes.PRINTETIKETTE Then

                    ' Row 1 of a PRINTETIKETTE member is special. With action NICHTS the text is
                    ' output raw; any other action gets data insertion plus SQL and condition
                    ' processing, but no barcodes, formats or global parameters.
                    Select Case nActionID
                        Case wfEnumPrintReportMemberActions.NICHTS
                            sResault = sActionText
                        Case Else
                            'First of all we list the columns if we are in the first line of the print-variant
                            bSkipRow = True

                            'Insert-Data anyway
                            sSQLString = msInsertData(sActionText)

                            ' dont search for params if no sql special needed
                            If Not bNoSqlExecute Then sSQLString = msExecuteSQL(sSQLString)

                            ' check conditons
                            If Not bNoSqlExecute Then sSQLString = ToolFunctions.gsCheckConditions(oClientInfo, sSQLString)

                            sResault = sSQLString
                    End Select

                Else
                    ' Outside that label header row, only action IDs above 100 produce content.
                    ' Any other ID leaves sResault empty, and the cell is still built around empty
                    ' text.
                    Select Case nActionID
                        Case Is > 100
                            ' Drucke Actiontext
                            sSQLString = sActionText

                            ' Barcodes and text images are expanded before data insertion, so the
                            ' tags they produce pass through the data-code, SQL, condition and
                            ' format steps that follow.
                            If mbCalculateBarcodes Then
                                sSQLString = ToolFunctions.gsFillBarcodes(oClientInfo, sSQLString, Me)
                            End If

                            If mbCalculateTextImages Then
                                sSQLString = ToolFunctions.gsFillTextImages(oClientInfo, sSQLString, Me)
                            End If

                            ' insert data
                            sSQLString = msInsertData(sSQLString)

                            ' execute SQL
                            'If tag is set, don't execute SQL (so no params are searched for, too)
                            If Not bNoSqlExecute Then sSQLString = msExecuteSQL(sSQLString)

                            ' check conditons
                            If Not bNoSqlExecute Then sSQLString = ToolFunctions.gsCheckConditions(oClientInfo, sSQLString)

                            ' check formats
                            If Not bNoSqlExecute Then sSQLString = ToolFunctions.gsCheckFormats(oClientInfo, sSQLString)

                            'Search for general params
                            If Not bNoSqlExecute Then sSQLString = msSearchGlobalParams(sSQLString)

                            If InStr(-1, sSQLString, "$MAKEPAGEBREAKBEFORECOND$", False) <> 0 Then
                                sSQLString = Replace(sSQLString, "$MAKEPAGEBREAKBEFORECOND$", "", True)
                                mbReportDataCodePB = True
                            End If


                            If InStr(-1, sSQLString, "$DOPAGEBREAKCOND$", False) <> 0 Then
                                sSQLString = Replace(sSQLString, "$DOPAGEBREAKCOND$", "", True)

                                ' The DOPAGEBREAKCOND marker toggles between two states. The first
                                ' occurrence asks for the last header design row to be repeated
                                ' and sets the page-break counter to 1. The next occurrence turns
                                ' repetition off and resets both counters to 0.
                                If mlDesignRowRepeatCounterDoPageBreak = 1 Then
                                    mbRepeatLastHeaderDesignRow = False
                                    mlDesignRowRepeatCounterDoPageBreak = 0
                                    mlDesignRowRepeatCounter = 0
                                Else
                                    mbRepeatLastHeaderDesignRow = True
                                    mlDesignRowRepeatCounterDoPageBreak = 1
                                End If
                            End If

                            sResault = sSQLString
                    End Select
                End If

                'translate text
                'only translate text-parts in datacodes
                If mbTranslateText And (glDataSourceMode = wfDesignModeEnum.Order) Then
                    sResault = ToolFunctions.gsTranslateActionText2(oClientInfo, sResault, oDynOrderMember.sProp("Language", ""))
                ElseIf mbTranslateText And (glDataSourceMode = wfDesignModeEnum.Report) Then
                    'Report
                    sResault = ToolFunctions.gsTranslateActionText2(oClientInfo, sResault, msReportLanguage)
                ElseIf mbTranslateText And (glDataSourceMode = wfDesignModeEnum.Reminder) Then
                    Try
                        sResault = ToolFunctions.gsTranslateActionText2(oClientInfo, sResault, moHeaderRs("Language").sValue)
                    Catch ex As Exception
                    End Try
                End If

                'translate text
                If mbTranslateText And (Me.glDataSourceMode = wfDesignModeEnum.Order) Then
                    sSQLString = ToolFunctions.gsTranslateActionText2(oClientInfo, sSQLString, oDynOrderMember.sProp("Language", ""))
                ElseIf mbTranslateText And (Me.glDataSourceMode = wfDesignModeEnum.Report) Then
                    'Report
                    sSQLString = ToolFunctions.gsTranslateActionText2(oClientInfo, sSQLString, msReportLanguage)
                ElseIf mbTranslateText And (glDataSourceMode = wfDesignModeEnum.Reminder) Then
                    Try
                        sSQLString = ToolFunctions.gsTranslateActionText2(oClientInfo, sSQLString, moHeaderRs("Language").sValue)
                    Catch ex As Exception
                    End Try
                End If

                ' Check POS_Document_Height
                If Not mbDisableDocumentHeight And msPosDocumentHeight <> "" Then
                    ' In the clipping layout only the first IMG tag is given the document height.
                    ' It is skipped if it carries getBarcode, noStyleHeightReplace or
                    ' getTextImage. In the non-clipping layout every IMG tag gets the height.
                    If bClip Then
                        'do not consider image-height-tags in other tags
                        Dim nPosImg As Integer = 0
                        Dim nPosImgEnd As Integer = 0
                        Dim nStartPos As Integer = 0
                        nPosImg = InStr(nStartPos, sResault, "<IMG ", False)
                        If nPosImg > 0 Then
                            nPosImgEnd = InStr(nPosImg, sResault, ">", vbTextCompare)
                            If nPosImgEnd > 0 Then
                                'skip search replace if getBarcode oder getTextImage flags are set
                                If (InStr(1, Mid(sResault, nPosImg, nPosImgEnd - nPosImg), "getBarcode", vbTextCompare) > 0 OrElse _
                                    InStr(1, Mid(sResault, nPosImg, nPosImgEnd - nPosImg), "noStyleHeightReplace", vbTextCompare) > 0) OrElse _
                                InStr(1, Mid(sResault, nPosImg, nPosImgEnd - nPosImg), "getTextImage", vbTextCompare) > 0 Then
                                Else
                                    sResault = Left(sResault, nPosImg - 1) & "<IMG " & "AutomaticImgHeight " &
                                        "style='height:" & msPosDocumentHeight & "cm' " & Mid(sResault, nPosImg + 5)
                                End If
                            End If
                            nStartPos = nPosImg + 1
                        End If
                    Else
                        sResault = Replace(sResault, "<IMG ", "<IMG AutomaticImgHeight " &
                        "style='height:" & msPosDocumentHeight & "cm' ", False)
                    End If
                End If
                ' mbDisableDocumentHeight only suppresses the image height for a single field,
                ' because it is cleared after every displayed field.
                mbDisableDocumentHeight = False

                'clip inactive field by configured height
                bClipField = DataTypeFunctions.gbCBool(ToolFunctions.gsGetTagValue(sAktParams, "Clip"))

                ' mdCustomMaxTextFieldHeight is also one-shot. If it is positive it becomes the
                ' overflow height for this field and is then reset. Otherwise
                ' mbCheckIsMaxFieldText is given the translated text and the Params.
                If mdCustomMaxTextFieldHeight > 0 Then
                    mdCalculatedMaxOffsetHeight = mdCustomMaxTextFieldHeight
                    mdCustomMaxTextFieldHeight = 0
                Else
                    Call mbCheckIsMaxFieldText(nMemberId, nRow, nCol, nActionID, sSQLString, sAktParams)
                End If

                ' A field tagged Clip that has a nonzero row height, with Print_ClipActiveFields
                ' on, ignores any calculated overflow. It keeps its configured height.
                If bClipField AndAlso DataTypeFunctions.Val(sAktHeight) <> 0 AndAlso GeneralProperties.gbGetGeneralProperty(oClientInfo, "Print_ClipActiveFields", False, 0, 0) Then
                    mdCalculatedMaxOffsetHeight = 0
                End If

                'clip inactive text field by account real used height
                If bClip Then
                    Dim sCustHeight As String

                    Dim sCellPadding As String
                    sCellPadding = Replace(ToolFunctions.gsGetTagValue(sAktParams, "CellPadding"), ",", ".", False)

                    ' With no overflow height, the cell height comes from RowHeight. A "+" in
                    ' RowHeight means a row-spanning value; decimal commas are turned into dots
                    ' and "++" is collapsed to "+".
                    If DataTypeFunctions.gcCCur(mdCalculatedMaxOffsetHeight) = 0 Then
                        Dim sRowHeightCached As String = ""
                        'if rowHeight of the first row of a rowspan-field is 2 or higher, do span check
                        sRowHeightCached = Replace(ToolFunctions.gsGetTagValue(sAktParams, "RowHeight"), ",", ".", False)
                        sRowHeightCached = Replace(sRowHeightCached, "++", "+", False)

                        If InStr(1, sRowHeightCached, "+", vbTextCompare) > 0 Then
                            'Error handling added because of Mathematics-Library-Error in some cases (values isnt correct)
                            Try
                                ' A trailing "+" makes the loop append the following rows'
                                ' heights, then mdGetSpanSumValue adds them up. Example: RowHeight
                                ' "2+" with RowSpan 3 gives "2+" plus "1.5" from row n+1, then
                                ' "+0.8" from row n+2, so "2+1.5+0.8" sums to 4.3cm.
                                If Right(sRowHeightCached, 1) = "+" Then
                                    Dim nRowspanCount As Integer = 0
                                    Dim i As Integer = 0
                                    Dim sNextRowParams As String
                                    nRowspanCount = DataTypeFunctions.glCInt(ToolFunctions.gsGetTagValue(sAktParams, "RowSpan"))
                                    sSQLWhere = "MemberID=" & DataTypeFunctions.gsCStr(nMemberId) & " AND Row=" & DataTypeFunctions.gsCStr(nRow + 1)
                                    sNextRowParams = DataMethods.gsGetDBValueCache(oClientInfo, "Params", "tdPrintFormsMemberContent", sSQLWhere, "", wfEnumDataSources.wfDataSourceData)
                                    Dim sNextRowheight As String = ""
                                    'values in db can be 2,05 but regionalsettings for comma in vb are 2.05
                                    sNextRowheight = Replace(ToolFunctions.gsGetTagValue(sNextRowParams, "RowHeight"), ",", ".", False)
                                    sRowHeightCached += sNextRowheight
                                    If nRowspanCount > 2 Then
                                        For i = 2 To nRowspanCount - 1
                                            sSQLWhere = "MemberID=" & DataTypeFunctions.gsCStr(nMemberId) & " AND Row=" & DataTypeFunctions.gsCStr(nRow + i)
                                            sNextRowParams = DataMethods.gsGetDBValueCache(oClientInfo, "Params", "tdPrintFormsMemberContent", sSQLWhere, "", wfEnumDataSources.wfDataSourceData)
                                            sNextRowheight = Replace(ToolFunctions.gsGetTagValue(sNextRowParams, "RowHeight"), ",", ".", False)
                                            sRowHeightCached = sRowHeightCached & "+" & sNextRowheight
                                        Next
                                    End If
                                End If
                            Catch ex As Exception
                                oClientInfo.LogSysEvent("Error in msGetPositionField.rospancheck:" & vbCrLf & ex.Message)
                            End Try
                            sNewStyleHeight = DataTypeFunctions.Str(ToolFunctions.mdGetSpanSumValue(sRowHeightCached)) & "cm"
                            'The idea behind this: We cannot know if the rowheight variable is really 0 or cant be read, so this fallback.
                            If Not bIsIE AndAlso sNewStyleHeight = "0cm" Then sNewStyleHeight = "*"
                        Else
                            If DataTypeFunctions.Val(sAktHeight) > 0 Then
                                sNewStyleHeight = DataTypeFunctions.Str(DataTypeFunctions.Val(sAktHeight)) & "cm"
                            Else
                                ' A row with no positive height shrinks to 1px. It becomes 0px and
                                ' is marked empty when FormPrintClipEmptyRows or
                                ' FormPrintClipEmptyRows2 is set. The second property also sets
                                ' bPragmaSkipLine, which skips the border check below.
                                sNewStyleHeight = "1" & "px"
                                'die Empty Printclip bit tritt ein, wenn ein String aus dem einen Variable keinen Inhalt hat entsteht     
                                If GeneralProperties.gbGetGeneralPropertyCache(oClientInfo, "FormPrintClipEmptyRows", 0) Then
                                    sNewStyleHeight = "0px"
                                    bEmpty = True
                                End If

                                If GeneralProperties.gbGetGeneralPropertyCache(oClientInfo, "FormPrintClipEmptyRows2", 0) Then
                                    sNewStyleHeight = "0px"
                                    bEmpty = True
                                    bPragmaSkipLine = True
                                End If
                            End If
                        End If

                    Else
                        bNewStyleHeightHasChanged = False
                        ' With an overflow height, the DIV height is the overflow plus the
                        ' configured row height. For example, 1.2 plus 0.5 gives 1.7cm.
                        sNewStyleHeight = DataTypeFunctions.Str(mdCalculatedMaxOffsetHeight + DataTypeFunctions.Val(sAktHeight)) & "cm"
                    End If

                    sBackgroundColor = gsGetActionBGColor(nMemberId, nRow, nCol, nActionID)
                    sInnerHTMLAlign = gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID)

                    If Not bPragmaSkipLine Then
                        'test empty lines
                        If bEmpty Then
                            ' An empty row whose alignment style contains a top or bottom border
                            ' reports bLine = True to the caller, so the border line can still be
                            ' drawn.
                            If InStr(-1, sInnerHTMLAlign, "border-bottom", False) > 0 Then
                                bLine = True
                            End If
                            If InStr(-1, sInnerHTMLAlign, "border-top", False) > 0 Then
                                bLine = True
                            End If
                        End If

                        If bEmpty AndAlso bLine Then sCustomTagStyle = Replace(sCustomTagStyle, "height:0cm", "height:1px", False)
                    End If

                    'set font values
                    If bIsIE Then
                        sFontStyle = msFormFontFamily & msFormSTDFontSize
                    Else
                        sFontStyle = ToolFunctions.msAddStyleText(msFormFontFamily, msFormSTDFontSize) 'Warning: this is not IE-Style!! Edit style elementwise for CSS elements!
                    End If

                    'Workaround for rowheightoverflow: Add 1 to padding 
                    sInnerHTMLAlign = Replace(sInnerHTMLAlign, "PADDING:", "1PADDING:", True)
                    ' The TD style is made of the debug border, the width/height style and the
                    ' alignment style. Old IE gets these concatenated; other browsers get them
                    ' merged one after another with msAddStyleText.
                    If bIsIE Then
                        sCustHeight = IIf(mbDebug Or mbCustomDebug, " style='border:1px solid yellow' ", "") & sCustomTagStyle & sInnerHTMLAlign
                    Else
                        Dim sCustHeightStyle As String = ""
                        sCustHeightStyle = ToolFunctions.msAddStyleText(sCustHeightStyle, IIf(mbDebug Or mbCustomDebug, " style='border:1px solid yellow' ", ""))
                        sCustHeightStyle = ToolFunctions.msAddStyleText(sCustHeightStyle, sCustomTagStyle)
                        sCustHeightStyle = ToolFunctions.msAddStyleText(sCustHeightStyle, sInnerHTMLAlign)
                        sCustHeight = sCustHeightStyle
                    End If

                    ' Layout: the outer TD holds a DIV that clips to sNewStyleHeight, and inside
                    ' it a full-size table carries the font and alignment. In debug mode the
                    ' computed height is printed in small type before the content.
                    sFieldHTML = "<TD " & sAttrADD & sCustHeight & "><DIV  style='overflow:hidden;width:100%;height:" & sNewStyleHeight & "' " & sBackgroundColor & "><TABLE height=100% width=100% CELLSPACING='0' CELLPADDING='0'  " & sFontStyle & " >" & _
                       "<TR><TD " & sBackgroundColor & gsGetDivAlign(oClientInfo, nMemberId, nRow, nCol, nActionID) & ">" & _
                       IIf(mbDebug Or mbCustomDebug, "<font style='font-size:7px'>(" & DataTypeFunctions.Str(mdCalculatedMaxOffsetHeight + DataTypeFunctions.Val(sAktHeight)) & "cm)</font>", "") & sResault & "</TD></TR></TABLE></DIV></TD>"
                End If

                'clip inactive text field by configured height
                If Not bClip Then

                    Dim sBGCOlor As String
                    Dim sCustHeight As String

                    'delete empty frame outputs
                    If sResault = "<DIV></DIV>" Then
                        sBGCOlor = ""
                    Else
                        sBGCOlor = gsGetActionBGColor(nMemberId, nRow, nCol, nActionID)
                    End If

                    Dim sFrameAlign As String = gsGetActionAlign(oClientInfo, nMemberId, nRow, nCol, nActionID)

                    If bIsIE Then
                        sCustHeight = IIf(mbDebug Or mbCustomDebug, " style='border:1px solid yellow' ", "") & sCustomTagStyle & sBGCOlor & sFrameAlign
                    Else
                        Dim sCustHeightStyle As String = ""
                        sCustHeightStyle = ToolFunctions.msAddStyleText(sCustHeightStyle, IIf(mbDebug Or mbCustomDebug, " style='border:1px solid yellow' ", ""))
                        sCustHeightStyle = ToolFunctions.msAddStyleText(sCustHeightStyle, sCustomTagStyle)
                        sCustHeightStyle = ToolFunctions.msAddStyleText(sCustHeightStyle, sBGCOlor)
                        sCustHeightStyle = ToolFunctions.msAddStyleText(sCustHeightStyle, sFrameAlign)
                        sCustHeight = sCustHeightStyle
                    End If

                    ' In the non-clipping layout, only fields tagged Clip are wrapped in an
                    ' overflow-hidden DIV. Its height is the configured height in cm, or 1px when
                    ' that height is zero.
                    sFieldHTML = "<TD  " & sAttrADD & sCustHeight & _
                        ">" & IIf(bClipField, "<DIV style='overflow:hidden;height:" & IIf(DataTypeFunctions.gcCCur(sAktHeight) = 0, "1px", sAktHeight & "cm") & "' >" & sResault & "</DIV></TD>", sResault & "</TD>")
                End If

                ' Outside Order mode, repeated group text can be suppressed. When
                ' mbCheckTextChangeFieldDisplay returns False the whole cell is replaced by an
                ' empty TD.
                If glDataSourceMode <> wfDesignModeEnum.Order Then
                    If Not mbCheckTextChangeFieldDisplay(sResault, sAktParams, nRow, nCol) Then
                        sFieldHTML = "<TD></TD>"
                    End If
                End If
            Else
                ' A hidden field still emits a zero-height TD, and keeps its Colspan if one is
                ' configured, so the row's column count stays intact.
                Dim nWidth As String = ToolFunctions.gsGetTagValue(sAktParams, "Colspan")
                If nWidth = "" Then
                    sFieldHTML = "<TD style=""height:0cm;"" " & sAttrADD & "></TD>"
                Else
                    sFieldHTML = "<TD style=""height:0cm;"" COLSPAN=""" & nWidth & """ " & sAttrADD & "></TD>"
                End If

                If GeneralProperties.gbGetGeneralPropertyCache(oClientInfo, "FormPrintClipEmptyRows2", 0) Then
                    bEmpty = True
                End If
            End If

        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in msGetPositionField:" & vbCrLf & ex.Message)
            Throw ex
        End Try

        Return sFieldHTML

    End Function


    ''' <summary>
    ''' Decides whether the text of a grouped field is shown, comparing it with the last text stored
    ''' for the same row and column in asLastRowFields. Every call stores the current text for the
    ''' next comparison. The result defaults to False.
    ''' </summary>
    Private Function mbCheckTextChangeFieldDisplay(ByRef sCurrFieldText As String, ByRef sAktParams As String, ByRef nRow As Integer, ByRef nCol As Integer) As Boolean

        Dim sGroupTypeToShow As String

        sGroupTypeToShow = ToolFunctions.gsGetTagValue(sAktParams, "GroupTypeToShow")

        ' msCurrGroupType is set to "3" on every call. This overwrites the value that
        ' mbCheckPosFieldDisplay computed.
        msCurrGroupType = "3"
        ' Group type 3 shows the text only when it differs from the previous text for this cell.
        ' For example, "A", "A", "B" is shown, hidden, shown.
        If InStr(1, sGroupTypeToShow, msCurrGroupType, False) > 0 Then
            'Textwiederholung unterdrücken, es wird immer neu eingetragen
            If sCurrFieldText <> asLastRowFields(nRow, nCol) Then
                mbCheckTextChangeFieldDisplay = True
            End If
            asLastRowFields(nRow, nCol) = sCurrFieldText

        Else
            ' Group type 4 also requires an earlier non-empty text, so the first occurrence is
            ' hidden. For example, "A", "A", "B" is hidden, hidden, shown. Fields without type 3
            ' or 4 are always shown.
            If InStr(1, sGroupTypeToShow, "4", False) > 0 Then
                'Textwiederholung unterdrücken, es wird immer neu eingetragen ausser beim ersten Mal
                If (sCurrFieldText <> asLastRowFields(nRow, nCol)) And (asLastRowFields(nRow, nCol) <> "") Then
                    mbCheckTextChangeFieldDisplay = True
                End If
                asLastRowFields(nRow, nCol) = sCurrFieldText
            Else
                mbCheckTextChangeFieldDisplay = True
            End If
        End If

    End Function

    ''' <summary>
    ''' Decides whether a field is displayed. In Report and Reminder modes this depends on group
    ''' changes in moBodyRs; in Order mode it depends on the date window and the current position's
    ''' type. The result defaults to False.
    ''' </summary>
    Private Function mbCheckPosFieldDisplay(ByRef sAktParams As String) As Boolean
        Dim sPosTypeToShow As String

        If glDataSourceMode <> wfDesignModeEnum.Order Then
            'header and footer parameters for GroupTypeToShow never should be "-99" (it is rather text)
            sPosTypeToShow = ToolFunctions.gsGetTagValue(sAktParams, "GroupTypeToShow")
            ' An empty GroupTypeToShow, or the values 3 and 4, always pass here. Those two types
            ' are filtered later by mbCheckTextChangeFieldDisplay.
            If sPosTypeToShow = "" Or sPosTypeToShow = "3" Or sPosTypeToShow = "4" Then
                mbCheckPosFieldDisplay = True
            Else
                'check gruppenwechsel
                If mbCheckGroupChange() = True Then
                    If mbCheckRsEof(moBodyRs) = True Then
                        msCurrGroupType = "12"
                    Else
                        msCurrGroupType = "1"
                    End If
                Else
                    If mbCheckRsEof(moBodyRs) = True Then
                        msCurrGroupType = "2"
                    Else
                        msCurrGroupType = "0"
                    End If
                End If
                ' The configured value is searched for inside the current type. So "1" matches
                ' both "1" and "12", and "2" matches both "2" and "12".
                If InStr(1, msCurrGroupType, sPosTypeToShow, False) > 0 Then
                    mbCheckPosFieldDisplay = True
                End If
            End If

        Else
            'check date
            If mbCheckOtherFieldDisplay(sAktParams) = False Then
                mbCheckPosFieldDisplay = False
            Else
                sPosTypeToShow = ToolFunctions.gsGetTagValue(sAktParams, "PosTypeToShow")

                If sPosTypeToShow = "" Then
                    mbCheckPosFieldDisplay = True
                Else
                    ' With no current order position, a PosTypeToShow filter lets the field
                    ' through. Otherwise the position's PosType must appear inside the configured
                    ' list.
                    If oCurrOrderPos Is Nothing Then
                        ' normaly only on HeaderGroupTypes
                        mbCheckPosFieldDisplay = True
                    ElseIf InStr(1, sPosTypeToShow, oCurrOrderPos.sProp("PosType", ""), False) > 0 Then
                        mbCheckPosFieldDisplay = True
                    End If
                End If

            End If

        End If

    End Function

    ''' <summary>
    ''' Returns True when the field has no date restriction, or when today falls within the
    ''' configured ShowDate window. Errors are logged and rethrown.
    ''' </summary>
    Private Function mbCheckOtherFieldDisplay(ByRef sAktParams As String) As Boolean
        Dim sShowDates As String
        Dim lCount As Integer
        Dim sShowFrom As String
        Dim sShowTo As String
        Dim dSearchDate As Date
        Dim dDateTillFuture As Date
        Dim dDateTillPast As Date
        Dim sCurrYear As String
        Dim nMonth As Integer
        Dim nDay As Integer
        Dim aShowDates() As String
        Dim nShowFromMonth As Integer
        Dim nShowFromDay As Integer
        Dim nShowToMonth As Integer
        Dim nShowToDay As Integer
        Dim nDefaultNumberOfColumns As Integer


        nDefaultNumberOfColumns = 1
        Try
            sShowDates = ToolFunctions.gsGetTagValue(sAktParams, "DateON")
            ' If DateON is missing or "false", the date check is disabled entirely.
            If sShowDates = "false" Or sShowDates = "" Then
                mbCheckOtherFieldDisplay = True
                Exit Function
            End If

            dSearchDate = Date.Today()
            sCurrYear = DataTypeFunctions.gsCStr(DataTypeFunctions.DatePart("yyyy", dSearchDate))
            nMonth = DataTypeFunctions.glCInt(DataTypeFunctions.DatePart("m", dSearchDate))
            nDay = DataTypeFunctions.glCInt(DataTypeFunctions.DatePart("d", dSearchDate))

            sShowDates = ToolFunctions.gsGetTagValue(sAktParams, "ShowDate")
            If sShowDates = "" Then
                mbCheckOtherFieldDisplay = True
                Exit Function
            End If

            ' ShowDate is split on "+" into ranges, but only the first range is evaluated because
            ' the loop runs once. Each range is "from-to", and each end is split on "." with the
            ' first part taken as month and the second as day.
            aShowDates = Split(sShowDates, "+")

            For lCount = 0 To nDefaultNumberOfColumns - 1
                sShowFrom = Split(aShowDates(lCount), "-")(0)
                sShowTo = Split(aShowDates(lCount), "-")(1)
                nShowFromMonth = DataTypeFunctions.glCInt(Split(sShowFrom, ".")(0))
                nShowToMonth = DataTypeFunctions.glCInt(Split(sShowTo, ".")(0))
                nShowFromDay = DataTypeFunctions.glCInt(Split(sShowFrom, ".")(1))
                nShowToDay = DataTypeFunctions.glCInt(Split(sShowTo, ".")(1))

                'If the looking Year is the next one
                If (nShowFromMonth > nShowToMonth) OrElse (nShowFromMonth = nShowToMonth AndAlso nShowFromDay > nShowToDay) Then

                    dDateTillFuture = DataTypeFunctions.gdtCDate(sShowFrom & "." & sCurrYear)
                    dDateTillPast = DataTypeFunctions.gdtCDate(sShowTo & "." & DataTypeFunctions.gsCStr(DataTypeFunctions.glCInt(sCurrYear) + 1))
                Else
                    dDateTillFuture = DataTypeFunctions.gdtCDate(sShowFrom & "." & sCurrYear)
                    dDateTillPast = DataTypeFunctions.gdtCDate(sShowTo & "." & sCurrYear)
                End If

                ' The window is inclusive at both ends. Any date outside it returns False.
                If (dDateTillFuture <= dSearchDate) And (dSearchDate <= dDateTillPast) Then
                    mbCheckOtherFieldDisplay = True
                    Exit Function
                Else
                    mbCheckOtherFieldDisplay = False
                End If
            Next

        Catch ex As Exception
            moClientInfo.LogSysEvent("Error in SysPrint.mbCheckOtherFieldDisplay:" & vbCrLf & ex.Message)
            Throw ex
        End Try


    End Function

#End Region

    ''' <summary>
    ''' Replaces "$code$" data codes with the value from msGetDataCodeData, one pair at a time,
    ''' recursing on the text after the closing "$". For example, "A $X$ B $Y$" becomes "A " plus
    ''' the data for X, plus the result for " B $Y$".
    ''' </summary>
    Friend Function msInsertData(ByVal sText As String) As String
        Dim nStart As Integer = InStr(1, sText, "$", False)
        If nStart = 0 Then
            Return sText
        Else
            Dim nEnd As Integer = InStr(nStart + 1, sText, "$", False)
            Dim sDataCode As String
            Dim sData As String
            If nEnd <> 0 Then
                sDataCode = Mid(sText, nStart + 1, nEnd - nStart - 1)
                ' The tra2 and tre2 codes are not looked up. They are written back unchanged,
                ' together with their dollar signs.
                If LCase(sDataCode) = "tra2" Or LCase(sDataCode) = "tre2" Then
                    sData = "$" & sDataCode & "$"
                Else
                    sData = msGetDataCodeData(sDataCode)
                End If
            Else
                ' An opening "$" without a closing one ends the output. The text before it is
                ' kept, an error note is added, and everything after it is dropped.
                sData = "DataCodeError: missing $"
                Return Mid(sText, 1, nStart - 1) & sData
            End If

            ' Unless PrintDontReplaceSectChars is set, section signs in the inserted data are
            ' HTML-encoded. This only happens when the surrounding text contains one.
            If Not GeneralProperties.gbGetGeneralPropertyCache(moClientInfo, "PrintDontReplaceSectChars", 0) Then
                If InStr(-1, sText, "§", vbTextCompare) > 0 Then sData = Replace(sData, "§", "&sect;", True)
            End If

            If Len(sText) > nEnd Then
                Return Mid(sText, 1, nStart - 1) & sData & msInsertData(Mid(sText, nEnd + 1))
            Else
                Return Mid(sText, 1, nStart - 1) & sData
            End If
        End If
    End Function

    ''' <summary>
    ''' Public entry point that simply delegates to the private msExecuteSQL.
    ''' </summary>
    Public Function gsExecuteSQL(ByVal sText As String) As String
        Return msExecuteSQL(sText)
    End Function

End Class
