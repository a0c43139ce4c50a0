' Builds one printable HTML page for every entry of a print output, stacking each entry's print
' form as a set of nested tables under a single shared html, head and body. For each entry, page
' size, margins and parameters are read from the form's settings, and an optional background
' document link is resolved that a before-event can replace. The form's section rows are then
' rendered through a DataFunctions instance. Page-number placeholders are filled using a counter
' that keeps running across all entries, so the final value also fills the total-pages placeholder
' once the whole document is closed.
Imports wfASPpdf
Imports dorrador.Sys
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.Sys.Document
Imports dorrador.Sys.SalesOrders

Partial Public Class DataFunctions


#Region "Print Masters"

    ''' <summary>
    ''' Returns the finished document in a FastString, with preview mode adding gray backgrounds and
    ''' passing "True" as the class parameter to every section.
    ''' </summary>
    Public Shared Function gfsGetMasterReportHTML(ByVal oClientInfo As ClientInfo, ByVal oPrintOutput As PrintOutput, ByVal bPreview As Boolean, Optional ByVal lZoom As Integer = 100) As Sys.Tools.FastString
        Dim fsInvoice As New Sys.Tools.FastString
        Dim sSQL As String
        Dim sReportType As String
        Dim lFormID As Integer
        Dim sRecordID As String
        Dim rs As Sys.Data.Recordset
        Dim i As Integer
        Dim lCalcLinesPerPage As Integer
        Dim sWithHeightParams As String = ""
        Dim sPageSize As String = ""
        Dim sPageWidth As String = ""
        Dim sPageHeight As String = ""
        Dim sSections As String = ""
        Dim sClassParams As String = ""
        Dim sPageWidthValue As String
        Dim oDataFunctions As New DataFunctions
        Dim sWebPrintInvokeURLX As String
        Dim sLeft As String
        Dim sRight As String
        Dim [sTop] As String
        Dim sBottom As String
        Dim oPrint As Print
        Dim i1 As Integer

        sReportType = "Report"

        ' A zoom outside 10 to 100 falls back to 100, so 5 or 150 both become 100 before being
        ' written into the body style.
        If lZoom < 10 Or lZoom > 100 Then
            lZoom = 100
        End If

        If bPreview Then
            sClassParams = "True"
        End If
        ' Running page counter; it is not reset per entry, so later forms continue the numbering
        ' of earlier ones.
        lCalcLinesPerPage = 1


        For Each oPrint In oPrintOutput
            ' Position of the entry, 1-based; it drives the one-time document header and the
            ' filler row after the last entry.
            i1 = i1 + 1
            lFormID = oPrint.lFormID

            sRecordID = DataTypeFunctions.gsCStr(oPrint.lID)
            ' A value of ">1" here hides the whole entry table and strips section content further
            ' down.
            sWebPrintInvokeURLX = DataMethods.gsGetDBValue(oClientInfo, "PageDisplayParams", "tdPrintForms", "FormID=" & lFormID, "", wfEnumDataSources.wfDataSourceData)
            sPageSize = "cm"

            ' PageSize is read as semicolon fields with width at index 1 and height at index 2;
            ' decimal commas become dots and "cm" is appended, so "A4;21;29,7" gives 21cm by
            ' 29.7cm.
            sPageWidthValue = StringFunctions.Split(DataMethods.gsGetDBValue(oClientInfo, "PageSize", "tdPrintForms", "FormID=" & lFormID, "", wfEnumDataSources.wfDataSourceData), ";")(1)
            sPageWidth = StringFunctions.Replace(sPageWidthValue, ",", ".", True) & sPageSize
            sPageHeight = StringFunctions.Replace(StringFunctions.Split(DataMethods.gsGetDBValue(oClientInfo, "PageSize", "tdPrintForms", "FormID=" & lFormID, "", wfEnumDataSources.wfDataSourceData), ";")(2), ",", ".", True) & sPageSize
            Dim sPageMargins As String = DataMethods.gsGetDBValueCache(oClientInfo, "Margins", "tdPrintForms", "FormID=" & lFormID, "", wfEnumDataSources.wfDataSourceData)
            ' Margins hold left, right, top and bottom at indexes 0 to 3 and the unit at index 4;
            ' each value gets that unit and dot decimals, e.g. "2;1,5;1;1;cm" gives 2cm, 1.5cm,
            ' 1cm, 1cm.
            Dim sNumberFomat As String = StringFunctions.Split(sPageMargins, ";")(4)
            sLeft = StringFunctions.Replace(StringFunctions.Split(sPageMargins, ";")(0) & sNumberFomat, ",", ".", True)
            sRight = StringFunctions.Replace(StringFunctions.Split(sPageMargins, ";")(1) & sNumberFomat, ",", ".", True)
            [sTop] = StringFunctions.Replace(StringFunctions.Split(sPageMargins, ";")(2) & sNumberFomat, ",", ".", True)
            sBottom = StringFunctions.Replace(StringFunctions.Split(sPageMargins, ";")(3) & sNumberFomat, ",", ".", True)

            ' Subtracts the left and right margins from the page width after cutting a
            ' two-character unit off each margin and switching dots to the current culture
            ' separator so CDbl parses them; with the example above this is 21 - 2 - 1.5 = 17.5cm.
            Dim sBodyWidth As String = CDbl(StringFunctions.Replace(sPageWidthValue, ".", Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator, True)) - CDbl(StringFunctions.Replace(StringFunctions.Left(sLeft, StringFunctions.Len(sLeft) - 2), ".", Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator, True)) - CDbl(StringFunctions.Replace(StringFunctions.Left(sRight, StringFunctions.Len(sRight) - 2), ".", Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator, True)) & sPageSize


            ClientValues.gbSetClientValue(oClientInfo, "CurrentPrintForm", lFormID)
            ' The opening html tag is written only for the first entry; the closing tags come once
            ' after the loop.
            If i1 = 1 Then
                fsInvoice.bAppend("<html>")
            End If

            ' Section rows of the form, in Sequence order; each row later becomes one table row.
            sSQL = "SELECT * FROM  tdPrintFormsSettings  WHERE FormID=" & lFormID & " ORDER BY Sequence"
            rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL)

            Dim sParams As String = DataMethods.gsGetDBValueCache(oClientInfo, "Params", "tdPrintForms", "FormID=" & lFormID, "", wfEnumDataSources.wfDataSourceData)
            Dim bDoPrint As Boolean = False
            Dim sDocPrint As String
            Dim sDocEmbedLink As String
            Dim sDocID As String
            sDocPrint = ToolFunctions.gsGetTagValue(sParams, "DocPrint")
            If sDocPrint = "-1" Then
                bDoPrint = True
            End If
            sDocID = ""
            sDocID = ToolFunctions.gsGetTagValue(sParams, "DocID")
            ' And binds tighter than Or, so a link is built when a DocID exists and either
            ' DocPrint is -1 or preview is on; otherwise the background attribute is an empty
            ' quoted string.
            If sDocID <> "" And bDoPrint Or sClassParams = "True" And sDocID <> "" Then
                sDocEmbedLink = "'" & DocDocumentsT.gsGetDocumentLink(oClientInfo, False, DataTypeFunctions.glCInt(sDocID), False, "", "_blank") & "'"
            Else
                sDocEmbedLink = "''"
            End If


            Dim oDynParams As New Sys.Tools.DynamicObject
            oDynParams.Prop("OrderID") = sRecordID
            oDynParams.Prop("FormID") = lFormID
            oDynParams.Prop("DocLink") = sDocEmbedLink
            oDynParams.Prop("DataSourceType") = sReportType

            ' Replace the Background Image from Document if Event ...BackgroundImage has set a new Image in DocLink of the object oDynParams (only the Name e.g.: "sample.png")
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Order", "PrintBackgroundImage", sRecordID, oDynParams)
            ' A handler of the before-event may overwrite DocLink in the dynamic object, and that
            ' value then replaces the background link.
            If sDocEmbedLink <> oDynParams.sProp("DocLink", "") Then
                sDocEmbedLink = oDynParams.sProp("DocLink", "")
            End If
            oDynParams = Nothing


            ' Head, stylesheets and body are emitted once, sized from the first entry's page width
            ' and height.
            If i1 = 1 Then
                fsInvoice.bAppend("<head>")
                fsInvoice.bAppend("<link REL='stylesheet' TYPE='text/css' HREF='../../../css/wfStyleDefault.css'><link REL='stylesheet' TYPE='text/css' HREF='../../../css/wfStyleDialogTable.css'><LINK rel='stylesheet' type='text/css' href='wfstylePrintVariants.css'>")
                fsInvoice.bAppend("<style media='print'>TD.PageBreak{BORDER-BOTTOM: white 2px dashed;}</style><style media='screen'>TD.PageBreak{BORDER-BOTTOM: gray 2px dashed;}</style>")
                fsInvoice.bAppend("</head>")
                fsInvoice.bAppend("<body LEFTMARGIN='0' TOPMARGIN='0'  oncontextmenu='return false;' STYLE='zoom:" & lZoom & "%;width:" & sPageWidth & ";height:" & sPageHeight & "'>")

            End If

            ' Outer table per entry; the left, right and top margins become padding of its single
            ' cell, and the bottom padding is zero.
            fsInvoice.bAppend("<table " & BasicFunctions.IIf(sWebPrintInvokeURLX = ">1", "style='display:none'", "") & BasicFunctions.IIf(bPreview, " BGColor='gray'", "") & " style='width:" & sPageWidth & ";1height:" & sPageHeight & "' CELLSPACING=0 CELLPADDING=0>")
            fsInvoice.bAppend("<tr 1style='height:10%'>")
            fsInvoice.bAppend("<TD align=top " & BasicFunctions.IIf(bPreview, "BGColor='#cccccc'", "") & " style='height:*;width:100%;padding-left:" & sLeft & ";padding-right:" & sRight & ";padding-top:" & [sTop] & ";padding-bottom:0'>")
            fsInvoice.bAppend("<table BACKGROUND=" & sDocEmbedLink & " style='background-Repeat:no-repeat;' id='tblMain' bgcolor='white' width='100%' height='100%'>")

            ' The entry's report parameters are stored as a client value before the data object is
            ' initialised for this record and form.
            ClientValues.gbSetClientValue(oClientInfo, "ReportParams", oPrint.sReportParamsXML)

            ' Sections are only rendered when initialisation succeeds; otherwise the entry's
            ' tables are closed empty.
            If oDataFunctions.gbInit(oClientInfo, sReportType, DataTypeFunctions.glCInt(sRecordID), Nothing, False, lFormID) Then

                i = 0
                Do While Not rs.EOF()
                    i = i + 1
                    Dim lMemberTypeID As Integer = 0
                    lMemberTypeID = DataTypeFunctions.glCInt(DataMethods.gsGetDBValueCache(oClientInfo, "MemberTypeID", "tdPrintFormMembers", "MemberID=" & DataTypeFunctions.gsCStr(rs.Item("MemberID").lValue), "", wfEnumDataSources.wfDataSourceData))
                    ' A member of type 5 that is the last row is wrapped in footer comment markers
                    ' so it can be found in the output.
                    If lMemberTypeID = 5 And i = rs.RecordCount Then
                        sSections = sSections & "<!--  ######## Footer Row ####### -->"
                    End If
                    sSections = sSections & "<tr><td>" & oDataFunctions.gsGetSectionHTML(oClientInfo, rs.Item("MemberID").lValue, DataTypeFunctions.gsCStr(lFormID), sClassParams) & "</td></tr>"
                    If lMemberTypeID = 5 And i = rs.RecordCount Then
                        sSections = sSections & "<!--  ######## End Footer ####### -->"
                    End If

                    rs.MoveNext()
                Loop

                Dim j As Integer = 0
                Dim lCount As Integer = 0
                ' The first marker search starts at position 10; finding a marker raises the
                ' counter from 1 to 2.
                j = StringFunctions.InStr((j + 10), sSections, "<!--  ######## Open Main Table ####### -->", True)

                If j > 0 Then
                    lCalcLinesPerPage = lCalcLinesPerPage + 1
                End If
                lCount = StringFunctions.Len(sSections)

                ' Each later marker found at least 50 characters past the previous one has the
                ' placeholders before it set to the current counter, which then increases.
                ' Example: markers at 100 and 500 and a placeholder at 300 give that placeholder 2
                ' and leave the counter at 3.
                Do While Not j = 0
                    If lCount > (j + 50) Then
                        j = StringFunctions.InStr(j + 50, sSections, "<!--  ######## Open Main Table ####### -->", True)
                        If j > 0 Then
                            sSections = StringFunctions.Replace(StringFunctions.Left(sSections, j - 1), "$ActReportPage$", DataTypeFunctions.gsCStr(lCalcLinesPerPage), True) & StringFunctions.Mid(sSections, j)
                        End If
                    Else
                        j = 0
                    End If

                    If j > 0 Then
                        lCalcLinesPerPage = lCalcLinesPerPage + 1
                    End If
                Loop

                ' Placeholders after the last marker get the final counter value.
                sSections = StringFunctions.Replace(sSections, "$ActReportPage$", DataTypeFunctions.gsCStr(lCalcLinesPerPage), True)

                lCount = StringFunctions.Len(sSections)
                j = 1
                ' After each marker beyond the first 50 characters, the next two occurrences of
                ' the word height are cut out, six characters each, leaving whatever follows them
                ' in place.
                Do While Not j = 0
                    If lCount > (j + 50) Then
                        j = StringFunctions.InStr(j + 50, sSections, "<!--  ######## Open Main Table ####### -->", True)
                        If j = 0 Then Exit Do
                        Dim iHTMLTagPos As Integer
                        iHTMLTagPos = StringFunctions.InStr(j, sSections, "height", False)

                        If iHTMLTagPos > 0 Then
                            sSections = StringFunctions.Left(sSections, iHTMLTagPos - 1) & StringFunctions.Mid(sSections, iHTMLTagPos + 6)
                        End If

                        iHTMLTagPos = StringFunctions.InStr(j, sSections, "height", False)

                        If iHTMLTagPos > 0 Then
                            sSections = StringFunctions.Left(sSections, iHTMLTagPos - 1) & StringFunctions.Mid(sSections, iHTMLTagPos + 6)
                        End If

                    Else
                        j = 0
                    End If
                Loop
                ' In the ">1" display mode, a form with no counted marker contributes nothing, and
                ' the first page-break-after:always; (24 characters) is removed unless it sits at
                ' position 1.
                If sWebPrintInvokeURLX = ">1" Then
                    If lCalcLinesPerPage = 1 Then
                        sSections = ""
                    End If

                    i = StringFunctions.InStr(1, sSections, "page-break-after:always;", True)
                    If i > 1 Then
                        sSections = StringFunctions.Left(sSections, i - 1) & StringFunctions.Mid(sSections, i + 24)
                    End If
                End If

                ' Only the last entry gets a full-height filler row closing its inner table.
                If i1 = oPrintOutput.lCount Then
                    sSections = sSections & "<TR height='100%'><TD width='*'>&nbsp;</TD></TR>"

                End If

                fsInvoice.bAppend(sSections)
                ' Cleared so the next entry starts with no leftover rows.
                sSections = ""
            End If

            fsInvoice.bAppend("</table>")
            ' This marker closes each inner table, matching the open markers that the page
            ' counting searches for.
            fsInvoice.bAppend("<!--  ######## Close Main Table ####### -->" & StringFunctions.vbCrLf())
            fsInvoice.bAppend("</TD>")
            fsInvoice.bAppend("</tr>")
            fsInvoice.bAppend("</table>")
        Next

        fsInvoice.bAppend("</body>")
        fsInvoice.bAppend("<object ID='WebBrowser1' NAME='WebBrowser1' WIDTH=0 HEIGHT=0 CLASSID='CLSID:8856F961-340A-11D0-A96B-00C04FD705A2'>")
        fsInvoice.bAppend("</object>")
        fsInvoice.bAppend("</html>")

        sSections = fsInvoice.sString
        ' After every entry is rendered, the total-pages placeholder is filled across the whole
        ' document with the final counter, and the buffer is rebuilt from the replaced text.
        sSections = StringFunctions.Replace(sSections, "$MAXPAGES$", DataTypeFunctions.gsCStr(lCalcLinesPerPage), True)
        fsInvoice.bClear()
        fsInvoice.bAppend(sSections)

        Return fsInvoice
    End Function

#End Region

End Class
