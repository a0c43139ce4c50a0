' Estimates print-form layout sizes for page breaking: heights of footer and trailing members
' summed from RowHeight tags in tdPrintFormsMemberContent, cell widths from ColWidth and ColSpan
' percentages of the printable page width, and the extra height a cell's text needs beyond its
' configured row height. Footer and rest heights are cached in mnCurrFooterHeight and
' mnCurrPageRestHeight, and a nonzero cached value is returned without touching the database.
' mbCheckIsMaxFieldText keeps the largest overflow in mdCalculatedMaxOffsetHeight, while
' mnAddToCurrPageHeight adds to the running mnCurrPageSize. Widths go through mnGetPageRestWidth,
' and mnGetCrossWidth fills in '*' columns. Text length and height rely on tags being stripped by
' msConvert2PlainBuffer, and msFormWidth and msFormID must be set before any width is computed.
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Files
Imports dorrador.Sys.Permissions
Imports dorrador.BasisApplikation
Imports dorrador.BusinessTasks.SelectedItem
Imports dorrador.BusinessTasks.Documents
Imports dorrador.BusinessTasks.Products
Imports dorrador.BusinessTasks.Contacts
Imports dorrador.BusinessTasks.Sales.Orders
Imports dorrador.BusinessTasks.Purchase.Orders
Imports dorrador.Controls.BaseControls
Imports dorrador.Components.BaseComponents
Imports dorrador.Reports.Reporting
Imports dorrador.Ansichten

Partial Public Class DataFunctions


#Region "Prepare Fields"
    ''' <summary>
    ''' Sums the first-column RowHeight of every content row of the form's first member of type 5,
    ''' ordered by Sequence, and stores the total in mnCurrFooterHeight.
    ''' </summary>
    Private Function mnGetCurrFooterHeight(ByRef sFormID As String) As Double
        Dim sSQL As String
        Dim nPrintFormMemberID As Integer
        Dim rsMembers As Sys.Data.Recordset
        Dim sRowHeight As String
        Dim rsFields As Sys.Data.Recordset
        Dim inPos As Integer
        Dim anHeights() As String
        Dim nCount As Integer
        Dim nHeightSum As Double

        ' Zero doubles as "not yet computed", so a footer whose heights add up to 0 is queried
        ' again on every call.
        If mnCurrFooterHeight <> 0 Then
            Return mnCurrFooterHeight
        End If

        'erst mal nur eines berücksichtigen

        sSQL = "SELECT TOP 1 tdPrintFormMembers.MemberID FROM tdPrintFormsSettings, tdPrintFormMembers, tdPrintFormsMemberTypes " &
                " WHERE FormID=" & glCInt(sFormID) &
                " AND tdPrintFormsSettings.MemberID=tdPrintFormMembers.MemberID " &
                " AND tdPrintFormMembers.MemberTypeID=tdPrintFormsMemberTypes.MemberTypeID " &
                " AND tdPrintFormsMemberTypes.MemberTypeID=5" &
                " ORDER by Sequence"

        ' TOP 1 limits the outer loop to at most one member, the one with the lowest Sequence.
        rsMembers = grsGetDBRecordsetDirect(Me.moClientInfo, sSQL)

        Do While Not rsMembers.EOF

            nPrintFormMemberID = rsMembers.Fields("MemberID").lValue

            ' The correlated subquery keeps, for each ROW, only the cell with the smallest COL, so
            ' each row's height is counted once, not once per column.
            sSQL = " SELECT * FROM tdPrintFormsMemberContent as t1 " &
                    " WHERE MemberID=" & nPrintFormMemberID & " AND COL=(SELECT MIN(COL) FROM tdPrintFormsMemberContent as t2 WHERE MemberID=" & gsCStr(nPrintFormMemberID) & " AND ROW=t1.row ) "

            rsFields = grsGetDBRecordsetDirect(moClientInfo, sSQL)
            Do While Not rsFields.EOF
                sRowHeight = gsGetTagValue(rsFields.Fields("Params").sValue, "RowHeight")

                ' A "MAX" height contributes nothing here, and decimal commas become dots before
                ' parsing, so "12,5" is read as 12.5.
                sRowHeight = Replace(IIf(UCase(sRowHeight) = "MAX", "0", sRowHeight), ",", ".", True)

                inPos = InStr(1, sRowHeight, "+", True)
                If inPos > 0 Then

                    Try
                        nHeightSum = 0
                        anHeights = Split(sRowHeight, "+")
                        ' The loop runs for index 0 only, so just the part before the first "+" is
                        ' added: "12.5+3" splits into {"12.5","3"} and adds 12.5.
                        For nCount = 0 To 0
                            nHeightSum += myVal(Replace(anHeights(nCount), ",", ".", True))
                        Next
                        mnCurrFooterHeight += nHeightSum
                    Catch
                        ' If the split or parse throws, the whole string is parsed instead, with
                        ' "*" counted as 0.
                        mnCurrFooterHeight += myVal(Replace(IIf(sRowHeight = "*", "0", sRowHeight), ",", ".", True))
                    End Try
                Else
                    mnCurrFooterHeight += myVal(Replace(IIf(sRowHeight = "*", "0", sRowHeight), ",", ".", True))
                End If

                rsFields.MoveNext()
            Loop
            rsFields.Close()

            rsMembers.MoveNext()
        Loop
        rsMembers.Close()

        Return mnCurrFooterHeight
    End Function

    ''' <summary>
    ''' Sums the first-column row heights of the members that follow the form's type-99 member (or
    ''' of all type 5 and 6 members when none exists), caching the total in mnCurrPageRestHeight.
    ''' </summary>
    Private Function mnGetCurrPageRestHeight(ByRef sFormID As String) As Double
        Dim sSQL As String
        Dim nPrintFormMemberID As Integer
        Dim rsMembers As Sys.Data.Recordset
        Dim rsFields As Sys.Data.Recordset
        Dim rsFooters As Sys.Data.Recordset
        Dim snextFooterSequence As String
        Dim sMemberID As String
        Dim sRowHeight As String
        Dim sText As String
        Dim oDynamicObject As Sys.Tools.DynamicObject

        Dim inPos As Integer
        Dim anHeights() As String
        Dim nCount As Integer
        Dim nHeightSum As Double

        Try


            ' As with the footer height, a total of 0 is not cached and is recomputed on the next
            ' call.
            If mnCurrPageRestHeight <> 0 Then
                Return mnCurrPageRestHeight
            End If

            sSQL = "SELECT Sequence FROM tdPrintFormsSettings, tdPrintFormMembers, tdPrintFormsMemberTypes " &
                   " WHERE FormID=" & glCInt(sFormID) &
                   " AND tdPrintFormsSettings.MemberID=tdPrintFormMembers.MemberID " &
                   " AND tdPrintFormMembers.MemberTypeID=tdPrintFormsMemberTypes.MemberTypeID " &
                   " AND tdPrintFormsMemberTypes.MemberTypeID =99" &
                   " ORDER by Sequence"

            ' The number of type-99 rows decides which members are summed in the branches below.
            rsFooters = grsGetDBRecordsetDirect(moClientInfo, sSQL)

            If Not (rsFooters.EOF) Then

                ' With exactly one type-99 member, every member after its Sequence is counted,
                ' whatever its type.
                If rsFooters.RecordCount = 1 Then
                    snextFooterSequence = rsFooters.Fields("Sequence").sValue

                    sSQL = "SELECT tdPrintFormMembers.MemberID FROM tdPrintFormsSettings, tdPrintFormMembers, tdPrintFormsMemberTypes " &
                            " WHERE FormID=" & glCInt(sFormID) &
                            " AND tdPrintFormsSettings.MemberID=tdPrintFormMembers.MemberID " &
                            " AND tdPrintFormMembers.MemberTypeID=tdPrintFormsMemberTypes.MemberTypeID " &
                            " AND tdPrintFormsSettings.Sequence > " & snextFooterSequence &
                            " ORDER by Sequence"


                ElseIf rsFooters.RecordCount > 1 Then
                    ' With several type-99 members, the first one by Sequence is the boundary, and
                    ' only type 5 and 6 members after it are counted.
                    snextFooterSequence = rsFooters.Fields("Sequence").sValue
                    sSQL = "SELECT tdPrintFormMembers.MemberID FROM tdPrintFormsSettings, tdPrintFormMembers, tdPrintFormsMemberTypes " &
                            " WHERE FormID=" & glCInt(sFormID) &
                            " AND tdPrintFormsSettings.MemberID=tdPrintFormMembers.MemberID " &
                            " AND tdPrintFormMembers.MemberTypeID=tdPrintFormsMemberTypes.MemberTypeID " &
                            " AND tdPrintFormsMemberTypes.MemberTypeID IN (5,6) " &
                            " AND tdPrintFormsSettings.Sequence > " & snextFooterSequence &
                            " ORDER by Sequence"
                End If
            Else
                ' Without any type-99 member, all type 5 and 6 members of the form are counted.
                sSQL = "SELECT tdPrintFormMembers.MemberID FROM tdPrintFormsSettings, tdPrintFormMembers, tdPrintFormsMemberTypes " &
                            " WHERE FormID=" & glCInt(sFormID) &
                            " AND tdPrintFormsSettings.MemberID=tdPrintFormMembers.MemberID " &
                            " AND tdPrintFormMembers.MemberTypeID=tdPrintFormsMemberTypes.MemberTypeID " &
                            " AND tdPrintFormsMemberTypes.MemberTypeID IN (5,6) " &
                            " ORDER by Sequence"
            End If
            rsFooters.Close()


            rsMembers = grsGetDBRecordsetDirect(Me.moClientInfo, sSQL)

            Do While Not rsMembers.EOF

                sMemberID = rsMembers.Fields("MemberID").sValue

                sSQL = " SELECT * FROM tdPrintFormsMemberContent as t1 " &
                        " WHERE MemberID=" & glCInt(sMemberID) & " AND COL=(SELECT MIN(COL) FROM tdPrintFormsMemberContent as t2 WHERE MemberID=" & gsCStr(sMemberID) & " AND ROW=t1.row ) "

                rsFields = grsGetDBRecordsetDirect(moClientInfo, sSQL)
                Do While Not rsFields.EOF
                    sRowHeight = gsGetTagValue(rsFields.Fields("Params").sValue, "RowHeight")

                    ' The before-event receives the row's context and may replace RowHeight; the
                    ' possibly changed value is read back with "" as default.
                    oDynamicObject = New Sys.Tools.DynamicObject
                    oDynamicObject.Prop("MemberID") = sMemberID
                    oDynamicObject.Prop("ActionText") = rsFields.Fields("ActionText").sValue
                    oDynamicObject.Prop("RowHeight") = sRowHeight
                    oDynamicObject.Prop("OrderMember") = oDynOrderMember
                    oDynamicObject.Prop("SalesOrder") = Me.oSalesOrder
                    oDynamicObject.Prop("PurchaseOrder") = Me.oPurchaseOrder
                    gbRaiseBeforeEventObject(Me.moClientInfo, "DataFunctions", "GetCurrPageRestHeight", "", oDynamicObject)
                    sRowHeight = oDynamicObject.sProp("RowHeight", "")
                    oDynamicObject = Nothing

                    ' "MAX" and "*" rows add nothing to the total.
                    If UCase(sRowHeight) = "MAX" Or sRowHeight = "*" Then
                        sRowHeight = "0"
                    End If

                    sRowHeight = Replace(sRowHeight, ",", ".", True)

                    inPos = InStr(1, sRowHeight, "+", True)
                    If inPos > 0 Then
                        Try
                            nHeightSum = 0
                            anHeights = Split(sRowHeight, "+")
                            ' Unlike the footer height, every part of a "+" height is added:
                            ' "10+2.5" gives 12.5.
                            For nCount = 0 To UBound(anHeights)
                                nHeightSum += myVal(Replace(anHeights(nCount), ",", ".", True))
                            Next
                            mnCurrPageRestHeight += nHeightSum
                        Catch
                            mnCurrPageRestHeight += myVal(sRowHeight)
                        End Try
                    Else
                        mnCurrPageRestHeight += myVal(sRowHeight)
                    End If
                    rsFields.MoveNext()
                Loop
                rsFields.Close()

                rsMembers.MoveNext()
            Loop
            rsMembers.Close()

            Return mnCurrPageRestHeight
        Catch ex As Exception
            ' The error is logged with the method name and rethrown to the caller.
            moClientInfo.LogSysEvent("Error in mnGetCurrPageRestHeight:" & vbCrLf & ex.Message)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Measures how far a cell's content exceeds its configured RowHeight (plus twice the
    ''' CellPadding) and raises mdCalculatedMaxOffsetHeight to the largest such overflow in the row;
    ''' the Boolean result is False on every path.
    ''' </summary>
    Private Function mbCheckIsMaxFieldText(ByVal nMemberId As Integer, ByVal nRow As Integer, ByVal nCol As Integer, ByRef nActionID As Integer, ByRef sDataText As String, ByRef sAktParams As String) As Boolean
        Dim nLen As Integer
        Dim sColWidth As String
        Dim nColWidth As Integer
        Dim sColSpan As String
        Dim dRowHeight As Double
        Dim sRowHeight As String
        Dim sCellPadding As String
        Dim sExcludeTagIdents As String
        Dim bExcludeTagIdents As Boolean
        Dim sGroupTypeToShow As String
        Dim sExcludeTagIdents_CustomHtmlTable As String

        Try
            ' Without a form width, no column width can be derived, so nothing is measured.
            If Me.msFormWidth = "" Then Exit Function

            If glDataSourceMode = wfDesignModeEnum.Report Or glDataSourceMode = wfDesignModeEnum.DataView Then

                sGroupTypeToShow = gsGetTagValue(sAktParams, "GroupTypeToShow")
                msCurrGroupType = "3"

                If InStr(1, sGroupTypeToShow, "3", False) > 0 Then
                    ' For group type 3 in Report and DataView modes, a value equal to the one last
                    ' seen at the same row and column is skipped, so repeated group values do not
                    ' add height.
                    If sDataText = Me.asLastRowFields2(nRow, nCol) Then
                        asLastRowFields2(nRow, nCol) = sDataText
                        mbCheckIsMaxFieldText = False
                        Exit Function
                    Else
                        asLastRowFields2(nRow, nCol) = sDataText
                    End If
                End If

            End If

            sCellPadding = Replace(gsGetTagValue(sAktParams, "CellPadding"), ",", ".", True)
            Debug.Print(sCellPadding)

            ' Block-like actions do not measure text; their height was stored beforehand in
            ' mnLastBlockActionSize.
            If nActionID = wfMemberActiontypes.wfActionText3 _
            Or nActionID = wfMemberActiontypes.wfActionText4 _
            Or nActionID = wfMemberActiontypes.wfActionText5 _
            Or nActionID = wfMemberActiontypes.wfMemberFooterBlock _
            Or nActionID = wfMemberActiontypes.wfPictureField _
            Or nActionID = wfMemberActiontypes.wfHTMLText _
            Or nActionID = wfMemberActiontypes.wfHTMLText2 _
            Or nActionID = wfMemberActiontypes.wfHonoraryText _
            Then

                sRowHeight = (Replace(gsGetTagValue(sAktParams, "RowHeight"), ",", ".", True))
                dRowHeight = Me.mnLastBlockActionSize

                ' Only the excess over RowHeight counts: a block size of 30 with RowHeight "12"
                ' and CellPadding "1,5" gives 30 - 12 + 2 * 1.5 = 21.
                If dRowHeight > myVal(sRowHeight) Then
                    dRowHeight -= myVal(sRowHeight)
                Else
                    dRowHeight = 0
                End If

                If IsNumeric(sCellPadding) Then dRowHeight += (2 * myVal(sCellPadding))

                If dRowHeight > Me.mdCalculatedMaxOffsetHeight Then mdCalculatedMaxOffsetHeight = dRowHeight

                ' Clearing the block size makes each stored block height count only once.
                Me.mnLastBlockActionSize = 0

                ' A RowHeight with "+" resets the running maximum to 0, so such a row carries no
                ' overflow forward.
                If InStr(1, Replace(gsGetTagValue(sAktParams, "RowHeight"), ",", ".", True), "+", True) > 0 Then
                    Me.mdCalculatedMaxOffsetHeight = 0
                End If

                Exit Function
            End If


            nLen = Len(msConvert2Plain(sDataText))

            ' Setting -1 first makes the length test always true, so every text cell is measured.
            Me.mnMaxTextLen = -1
            If Me.mnMaxTextLen < nLen Or InStr(1, sDataText, "<BR>", False) > 0 Or sCellPadding <> "" Then
                Me.mnMaxTextLen = nLen
                sColWidth = gsGetTagValue(sAktParams, "ColWidth")

                'Bei GetTextHeight() muss für den * Platzhalter die reale Spaltenbreite in % ermittelt werden

                If sColWidth = "*" Then
                    ' Both branches pass nRow - 1; a "*" width becomes the percentage left over by
                    ' the fixed columns, as computed by mnGetCrossWidth.
                    If nRow > 1 Then
                        nColWidth = mnGetCrossWidth(nMemberId, nCol, nRow - 1)
                    Else
                        nColWidth = mnGetCrossWidth(nMemberId, nCol, (nRow - 1))
                    End If
                    sColWidth = gsCStr(nColWidth)
                End If

                sColSpan = gsGetTagValue(sAktParams, "ColSpan")

                ' A span other than 1 replaces the width with the combined width from
                ' mnGetColWidthForColSpan, which is also remembered in mnColWidthLastField.
                If sColSpan <> "" And sColSpan <> "1" Then
                    sColWidth = mnGetColWidthForColSpan(nRow, nCol, sColWidth, glCInt(sColSpan), nMemberId)
                    bExcludeTagIdents = False
                    mnColWidthLastField = myVal(sColWidth)
                Else
                End If
                ' The percentage becomes page units: ColWidth 25 of a 180-wide printable area
                ' gives 45, and CellPadding 1 then leaves 43 for the text.
                mnMaxTextLenColWidth = (glCInt(sColWidth) / 100) * mnGetPageRestWidth()

                If IsNumeric(sCellPadding) Then mnMaxTextLenColWidth -= (2 * myVal(sCellPadding))

                sExcludeTagIdents_CustomHtmlTable = ""

                ' Tables marked as combinations or as serial-number rows are measured with the
                ' "Combinations_Variants_Only_TR" exclusion; other custom HTML tables use
                ' "CustomTableHTML".
                bExcludeTagIdents = _
                    InStr(-1, sDataText, "wfComb='combMarker'", True) > 0
                If bExcludeTagIdents = False Then bExcludeTagIdents = InStr(1, sDataText, "<TR id=""trSerialNumbers"">", True) > 0

                If bExcludeTagIdents Then sExcludeTagIdents_CustomHtmlTable = _
                    "Combinations_Variants_Only_TR"

                If nActionID = wfMemberActiontypes.wfCustomHtmlTable _
                    AndAlso sExcludeTagIdents_CustomHtmlTable = "" Then
                    sExcludeTagIdents_CustomHtmlTable = "CustomTableHTML"
                End If

                ' The measured text height is multiplied by mnToleranceFactor before being
                ' compared with the configured height.
                dRowHeight = Me.mnGetTextHeight(sDataText, Me.mnMaxTextLenColWidth, True, True,
                                                sExcludeTagIdents_CustomHtmlTable) * Me.mnToleranceFactor
                sRowHeight = Replace(gsGetTagValue(sAktParams, "RowHeight"), ",", ".", True)
                ' As for blocks, only the part above RowHeight counts, and a text shorter than its
                ' row adds no overflow.
                If dRowHeight > myVal(sRowHeight) Then
                    dRowHeight -= myVal(sRowHeight)
                Else
                    dRowHeight = 0
                End If


                If IsNumeric(sCellPadding) Then dRowHeight += (2 * myVal(sCellPadding))

                If dRowHeight > Me.mdCalculatedMaxOffsetHeight Then mdCalculatedMaxOffsetHeight = dRowHeight

                ' The "+" reset comes after the maximum update, so it wins for such rows.
                If InStr(1, Replace(gsGetTagValue(sAktParams, "RowHeight"), ",", ".", True), "+", True) > 0 Then
                    Me.mdCalculatedMaxOffsetHeight = 0
                End If
            End If

        Catch ex As Exception
            moClientInfo.LogSysEvent("Error in mbCheckIsMaxFieldText:" & vbCrLf & ex.Message)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the printable width in page units of the cell at nRow and nCol of sMemberID, or of
    ''' msCurrMemberID when none is given, and 0 when msFormWidth is empty.
    ''' </summary>
    Private Function mnGetFieldWidth(ByVal nRow As Integer, ByVal nCol As Integer, Optional ByVal sMemberID As String = "") As Double
        Dim sColWidth As String
        Dim nColWidth As Integer
        Dim sColSpan As String
        Dim sAktParams As String
        Dim sGroupTypeToShow As String
        Dim rsColSpans As Sys.Data.Recordset = Nothing
        Dim sHelp As String = ""
        Dim sWhere As String
        Dim bAppLockModeActive As Boolean
        Dim sGroupKey As String

        Try
            If Me.msFormWidth = "" Then Exit Function

            If sMemberID = "" Then sMemberID = Me.msCurrMemberID

            sWhere = "MemberID=" & glCInt(sMemberID) & " AND Row=" & nRow & " AND Col=" & nCol
            ' Cell params are read through the value cache keyed by member, row and column.
            sAktParams = gsGetDBValueCache(Me.moClientInfo, "Params", "tdPrintFormsMemberContent", sWhere, "", wfEnumDataSources.wfDataSourceData)

            sColWidth = gsGetTagValue(sAktParams, "ColWidth")

            'Bei GetTextHeight() muss für den * Platzhalter die reale Spaltenbreite in % ermittelt werden

            If sColWidth = "*" Then
                If nRow > 1 Then
                    nColWidth = mnGetCrossWidth(glCInt(sMemberID), nCol, nRow - 1)
                Else
                    nColWidth = mnGetCrossWidth(glCInt(sMemberID), nCol, (nRow - 1))
                End If
                sColWidth = gsCStr(nColWidth)
            End If

            ' A missing ColWidth counts as 0 percent, so such a cell has zero width.
            If sColWidth = "" Then sColWidth = "0"

            sColSpan = gsGetTagValue(sAktParams, "ColSpan")
            ' A spanned cell returns the combined span width; otherwise ColWidth 30 of a 180-wide
            ' printable area gives 54.
            If sColSpan <> "" And sColSpan <> "1" Then
                sColWidth = mnGetColWidthForColSpan(nRow, nCol, sColWidth, glCInt(sColSpan), glCInt(sMemberID))
                Return ((myVal(sColWidth) / 100) * mnGetPageRestWidth())
            Else
                mnGetFieldWidth = ((myVal(sColWidth) / 100) * mnGetPageRestWidth())
            End If

            Debug.Print("mnGetFieldWidth:" & mnGetFieldWidth)
        Catch ex As Exception
            moClientInfo.LogSysEvent("Error in mnGetFieldWidth:" & vbCrLf & ex.Message)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Printable width is msFormWidth minus the left and right margins, entries 0 and 1 of the
    ''' semicolon-separated Margins of the form: width 210 with "15;15;..." gives 180.
    ''' </summary>
    Private Function mnGetPageRestWidth() As Double
        Dim sWhere As String
        Dim sMargins As String
        Dim sMargin As String
        Dim sSeitenRand_links As String
        Dim sSeitenRand_rechts As String

        sWhere = "FormID=" & glCInt(Me.msFormID)
        sMargins = gsGetDBValueCache(Me.moClientInfo, "Margins", "tdPrintForms", sWhere, "", wfEnumDataSources.wfDataSourceData)

        ' Indexing entry 4 throws when Margins holds fewer than five entries.
        sMargin = Split(sMargins, ";")(4)
        sSeitenRand_links = Split(sMargins, ";")(0)
        sSeitenRand_rechts = Split(sMargins, ";")(1)

        Return (myVal(Me.msFormWidth) - myVal(sSeitenRand_links) - myVal(sSeitenRand_rechts))
    End Function

    ''' <summary>
    ''' Returns the percentage of the width left by the fixed-width cells of a reference row, used
    ''' to size "*" columns; the result is 0 when the fixed widths reach 100.
    ''' </summary>
    Private Function mnGetCrossWidth(ByVal nMemberId As Integer, ByVal nCol As Integer, ByVal nRow As Integer) As Integer
        Dim sSQL As String
        Dim rsCt As Sys.Data.Recordset
        Dim sAktParams As String
        Dim nSumParamWidth As Integer
        Dim sColWidth As String

        ' nRow is capped at 2, and header members always use 2, so the reference row read below is
        ' ROW = nRow - 1, at most row 1.
        If nRow > 2 Then nRow = 2

        If glCInt(gsGetDBValueCache(moClientInfo, "MemberTypeID", "tdPrintFormMembers", "MemberID=" & nMemberId, "", wfEnumDataSources.wfDataSourceData)) = wfPrintFormMemberTypes.wfMemberHeader Then
            nRow = 2
        End If

        sSQL = "SELECT params FROM tdPrintFormsMemberContent WHERE  ROW=" & gsCStr(nRow - 1) & " AND MemberID=" & nMemberId
        rsCt = grsGetDBRecordsetDirectCache(moClientInfo, sSQL)

        Do While Not rsCt.EOF
            sAktParams = rsCt.Fields("Params").sValue

            sColWidth = gsGetTagValue(sAktParams, "ColWidth")
            ' Empty and "*" widths are skipped, so each "*" cell in that row gets the whole
            ' remainder: widths 30, 20 and * give 50.
            If sColWidth <> "" And sColWidth <> "*" Then nSumParamWidth += glCInt(sColWidth)

            rsCt.MoveNext()
        Loop
        rsCt.Close()

        ' With a sum of 100 or more the function falls through and returns the Integer default 0.
        If nSumParamWidth < 100 Then Return (100 - nSumParamWidth)
    End Function

    ''' <summary>
    ''' Decodes &amp;nbsp;, &amp;quot; (as a single quote) and &amp;amp;, then strips tags when any
    ''' HTML marker is found; plain text only loses its &lt;br&gt; and &lt;br/&gt; breaks.
    ''' </summary>
    Private Function msCutHTMLFromText(ByVal sText As String) As String
        Dim bIsHtml As Boolean

        sText = Replace(sText, "&nbsp;", " ", True)
        sText = Replace(sText, "&quot;", "'", True)
        sText = Replace(sText, "&amp;", "&", True)

        ' Any single marker such as "<div", "</", "style=" or "<p" is enough to treat the text as
        ' HTML.
        bIsHtml = InStr(-1, sText, "<div", False) > 0
        If Not bIsHtml Then bIsHtml = InStr(-1, sText, "</", True) <> 0
        If Not bIsHtml Then bIsHtml = InStr(-1, sText, "<td", True) <> 0
        If Not bIsHtml Then bIsHtml = InStr(-1, sText, "style=", True) <> 0
        If Not bIsHtml Then bIsHtml = InStr(-1, sText, "<p", True) <> 0
        If Not bIsHtml Then bIsHtml = InStr(-1, sText, "<strong", True) <> 0
        If Not bIsHtml Then bIsHtml = InStr(-1, sText, "<font", True) <> 0

        If bIsHtml Then
            Return msConvert2PlainBuffer(sText)
        Else
            sText = Replace(sText, "<br>", "", False)
            sText = Replace(sText, "<br/>", "", False)
            Return sText
        End If
    End Function

    ''' <summary>
    ''' Older character loop kept beside the buffered version; bIsHtml is true outside a tag, so
    ''' characters between "&lt;" and "&gt;" are dropped: "a&lt;b&gt;c" gives "ac".
    ''' </summary>
    Private Function msConvert2Plain_old(ByRef sHtml As String) As String
        Dim nAktPos As Integer
        Dim sPlain As String
        Dim sAkt As String
        Dim sText As String
        Dim sLocalHtml As String
        Dim sHtmlIdents As String
        Dim bIsHtml As Boolean '0=nein; 1=ja
        Dim Ende As Integer

        mLogTime("msConvert2Plain,Start")

        sLocalHtml = Replace(sHtml, "&nbsp;", " ", True)

        sPlain = ""
        bIsHtml = True 'falls der erste Identifizierer ein < war, alle Zeichen bis > ignorieren

        Ende = Len(sLocalHtml)
        For nAktPos = 1 To Ende


            sAkt = Mid(sLocalHtml, nAktPos, 1)

            If sAkt = "<" Then bIsHtml = False
            If sAkt = ">" Then bIsHtml = True


            If bIsHtml And sAkt <> ">" Then sPlain += sAkt

        Next nAktPos

        msConvert2Plain_old = sPlain

        mLogTime("msConvert2Plain,End")
    End Function

    ''' <summary>
    ''' Delegates to the buffered tag stripper.
    ''' </summary>
    Private Function msConvert2Plain(ByRef sHtml As String) As String
        msConvert2Plain = msConvert2PlainBuffer(sHtml)
    End Function

    ''' <summary>
    ''' Use a FastString
    ''' </summary>
    ''' <param name="sHtml"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function msConvert2PlainBuffer(ByRef sHtml As String) As String

        Dim nAktPos As Integer
        Dim sPlain As Sys.Tools.FastString = New Sys.Tools.FastString
        Dim sAkt As String
        Dim sLocalHtml As String
        Dim bIsHtml As Boolean  '0=nein; 1=ja
        Dim Ende As Integer
        Dim osTagBuf As Sys.Tools.FastString = New Sys.Tools.FastString

        sLocalHtml = ""
        sLocalHtml = Replace(sHtml, "&nbsp;", " ", True)

        ' Without any angle bracket the text is returned after only the &nbsp; replacement,
        ' and the character loop is skipped.
        If InStr(-1, sLocalHtml, "<", True) = 0 And InStr(-1, sLocalHtml, ">", True) = 0 Then
            Return (sLocalHtml)
        End If

        sPlain.bClear()
        bIsHtml = True 'falls der erste Identifizierer ein < war, alle Zeichen bis > ignorieren

        Ende = Len(sLocalHtml)
        ' Characters inside an open tag are held in osTagBuf instead of being dropped right away.
        For nAktPos = 1 To Ende
            sAkt = Mid(sLocalHtml, nAktPos, 1)

            ' A second "<" before any ">" means the first one did not open a tag, so the held text
            ' is put back: "a < b <i>c</i>" gives "a  b c".
            If sAkt = "<" Then
                bIsHtml = False
                If osTagBuf.sString <> "" Then
                    sPlain.bAppend(osTagBuf.sString)
                End If
                osTagBuf = New Sys.Tools.FastString
            End If

            ' A closing ">" discards the held tag text; text after a last unclosed "<" is never
            ' flushed, so "x<y" gives "x".
            If sAkt = ">" Then
                bIsHtml = True
                osTagBuf = New Sys.Tools.FastString
            End If


            ' The angle brackets themselves never reach either buffer.
            If bIsHtml And sAkt <> ">" Then
                sPlain.bAppend(sAkt)
            Else
                If sAkt <> ">" And sAkt <> "<" Then
                    osTagBuf.bAppend(sAkt)
                End If
            End If

        Next nAktPos

        Return (sPlain.sString)
    End Function
    ''' <summary>
    ''' Adds one row height to mnCurrPageSize and returns the new total; because sHeight is ByRef, a
    ''' caller's "MAX" or "*" is rewritten to "0".
    ''' </summary>
    Private Function mnAddToCurrPageHeight(ByRef sHeight As String, Optional ByVal bUseMinRowHeight As Boolean = True) As Double
        Dim nInPos As Integer
        Dim dNewHeight As Double

        If UCase(sHeight) = "MAX" Or sHeight = "*" Then sHeight = "0"

        ' For a "+" height, only the text up to and including the "+" is parsed, and the minimum
        ' row height is not applied.
        nInPos = InStr(1, sHeight, "+", True)
        If nInPos > 0 Then
            Me.mnCurrPageSize += myVal(Replace(Left(sHeight, nInPos), ",", ".", True))
        Else
            dNewHeight = myVal(Replace(sHeight, ",", ".", True))
            ' Without "+", heights below mdMinRowHeight are raised to it when bUseMinRowHeight is
            ' set: with a minimum of 5, "3" adds 5.
            If dNewHeight < Me.mdMinRowHeight And bUseMinRowHeight Then
                dNewHeight = Me.mdMinRowHeight
            End If
            Me.mnCurrPageSize += dNewHeight
        End If

        Return (Me.mnCurrPageSize)
    End Function

#End Region
End Class
