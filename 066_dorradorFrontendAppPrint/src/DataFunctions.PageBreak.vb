' Builds the HTML that ends one printed form page and starts the next. msGetPageBreak closes the
' open section, extended and main tables of the current page and adds the footer sections (member
' type 5) and a bottom-margin row. It then emits a page-break DIV and opens a new page table sized
' from the form's PageSize and Margins, with an optional background document link.
' msGetPageHeaderSections supplies the header sections (member type 4) for that new page. Both
' methods share the page counter, the current member ID and the repeated position-table header
' held in class fields.
Option Explicit On
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Jobs
Imports dorrador.Sys.Controls
Imports dorrador.Sys.Web.Tools
Imports dorrador.Sys.Document
Imports dorrador.Sys.Main


Partial Public Class DataFunctions

#Region "Members"

    'Save current page break member ID

#End Region

#Region "Get Page Break"
    ''' <summary>
    ''' Returns a string that ends inside the nested tables of the new page, so the caller's
    ''' following content lands in the new page body. Only the header part is skipped when the
    ''' InCalc session flag is already set.
    ''' </summary>
    Private Function msGetPageBreak(ByVal oClientInfo As ClientInfo, ByVal nMemberId As Integer, ByVal sFormID As String, ByVal sPreview As String, ByVal bSetHeightToNull As Boolean) As String

        Dim nRecset2 As Recordset
        Dim strSQL As String = ""
        Dim sSQLCond1 As String = ""
        Dim nSectionRecset As Recordset
        Dim strSQLSect As String = ""
        Dim strTMP As String = ""
        Dim bExtendedDesign As Boolean
        Dim msSectionFooter As String = ""

        ' Extended design applies only to IE clients that gbIsIENew does not report as new. It
        ' decides whether font settings are emitted as raw attributes or folded into a style
        ' string.
        bExtendedDesign = (dorrador.Sys.Main.Tools.gbIsIE(oClientInfo) AndAlso dorrador.Sys.Main.Tools.gbIsIENew(oClientInfo) = False)

        sSQLCond1 = "MemberID=" & DataTypeFunctions.gsCStr(nMemberId) & " AND Row=1"
        strSQL = "SELECT MAX(COL) As MaxCol " & _
                    "FROM tdPrintFormsMemberContent " & _
                    " WHERE " & _
                    sSQLCond1 & _
                    " ORDER BY MaxCol "

        nRecset2 = DataMethods.grsGetDBRecordsetDirect(oClientInfo, strSQL)

        ' Member type 5 rows, taken in Sequence order, make up the footer sections for the page
        ' being closed.
        strSQLSect = "SELECT tdPrintFormMembers.MemberID " & _
                        "FROM tdPrintFormsSettings, tdPrintFormMembers, tdPrintFormsMemberTypes " & _
                        " WHERE FormID=" & DataTypeFunctions.glCInt(sFormID) & _
                        " AND tdPrintFormsSettings.MemberID=tdPrintFormMembers.MemberID " & _
                        " AND tdPrintFormMembers.MemberTypeID=tdPrintFormsMemberTypes.MemberTypeID " & _
                        " AND tdPrintFormsMemberTypes.MemberTypeID=5 ORDER by Sequence"
        nSectionRecset = DataMethods.grsGetDBRecordsetDirect(oClientInfo, strSQLSect)
        msSectionFooter = ""

        ' Every footer section is concatenated with a line break between them, with no
        ' page-display filter, unlike the header loop.
        Do Until nSectionRecset.EOF

            msSectionFooter = msSectionFooter & gsGetSectionHTML(oClientInfo, nSectionRecset.Fields("MemberID").lValue, sFormID, sPreview) & StringFunctions.vbCrLf
            nSectionRecset.MoveNext()

        Loop
        nSectionRecset.Close()

        ' Close sections Table
        strTMP = strTMP & StringFunctions.vbCrLf & "</TABLE>" & StringFunctions.vbCrLf

        'Close extended data tables
        strTMP = strTMP & StringFunctions.vbCrLf & "</TD></TR>" & StringFunctions.vbCrLf

        ' Close extended Table
        strTMP = strTMP & StringFunctions.vbCrLf & "</TABLE>" & StringFunctions.vbCrLf

        'Close per page main Table
        strTMP = strTMP & StringFunctions.vbCrLf & "<!--  ######## Close Main Table ####### -->" & StringFunctions.vbCrLf

        ' Close main table field
        strTMP = strTMP & StringFunctions.vbCrLf & "</TD>" & StringFunctions.vbCrLf

        ' At this point the strings close, in order, the sections table, the extended data cell,
        ' the extended table and the main table cell and row. The order must mirror the order in
        ' which the previous page opened them, or the markup nests wrongly.
        strTMP = strTMP & StringFunctions.vbCrLf & "</TR>" & StringFunctions.vbCrLf

        Dim sPDFHeight As String = "cm"
        Dim msHeight, msWidth As String
        Dim sWidthValue As String
        Dim msPagePadding As String
        Dim msPadLeft, msPadTop, msPadRight, msPadBottom As String
        Dim msThePageSectionWidth As String

        ' PageSize is split on ";", and fields 1 and 2 are width and height, so it needs at least
        ' three fields. Decimal commas become dots and "cm" is appended. For example "x;21;29,7"
        ' gives msWidth "21cm" and msHeight "29.7cm".
        sWidthValue = StringFunctions.Split(DataMethods.gsGetDBValue(oClientInfo, "PageSize", "tdPrintForms", "FormID=" & DataTypeFunctions.glCInt(sFormID), "", wfEnumDataSources.wfDataSourceData), ";")(1)
        msWidth = StringFunctions.Replace(sWidthValue, ",", ".") & sPDFHeight
        msHeight = StringFunctions.Replace(StringFunctions.Split(DataMethods.gsGetDBValue(oClientInfo, "PageSize", "tdPrintForms", "FormID=" & DataTypeFunctions.glCInt(sFormID), "", wfEnumDataSources.wfDataSourceData), ";")(2), ",", ".") & sPDFHeight

        msPagePadding = DataMethods.gsGetDBValueCache(oClientInfo, "Margins", "tdPrintForms", "FormID=" & DataTypeFunctions.glCInt(sFormID), "", wfEnumDataSources.wfDataSourceData)

        ' Margins needs at least five ";" fields: left, right, top and bottom, then a suffix in
        ' field 4. The + joins strings here, so "2;2;1,5;1,5;cm" gives msPadLeft "2cm" and
        ' msPadTop "1.5cm".
        Dim arr() As String = StringFunctions.Split(msPagePadding, ";")
        Dim pdfPadding As String = arr(4)
        msPadLeft = StringFunctions.Replace(arr(0) + pdfPadding, ",", ".")
        msPadRight = StringFunctions.Replace(arr(1) + pdfPadding, ",", ".")
        msPadTop = StringFunctions.Replace(arr(2) + pdfPadding, ",", ".")
        msPadBottom = StringFunctions.Replace(arr(3) + pdfPadding, ",", ".")
        ' Content width is page width minus left and right padding, each with its last two
        ' characters cut off, which assumes a two-character suffix. With width 21 and both pads
        ' "2cm" the result is "17cm".
        msThePageSectionWidth = StringFunctions.Replace(DataTypeFunctions.gsCStr(myVal(StringFunctions.Replace(sWidthValue, ",", ".")) - myVal(StringFunctions.Replace(StringFunctions.Left(msPadLeft, StringFunctions.Len(msPadLeft) - 2), ",", ".")) - myVal(StringFunctions.Replace(StringFunctions.Left(msPadRight, StringFunctions.Len(msPadRight) - 2), ",", "."))) + sPDFHeight, ",", ".")

        Dim sFormParams As String = DataMethods.gsGetDBValueCache(oClientInfo, "Params", "tdPrintForms", "FormID=" & DataTypeFunctions.glCInt(sFormID), "", wfEnumDataSources.wfDataSourceData)
        Dim sDocID, sDocLink, sDocPrint As String
        Dim bDocPrint As Boolean = False

        ' Form Params is a tagged string; DocPrint counts as on only when it equals "-1".
        sDocPrint = ToolFunctions.gsGetTagValue(sFormParams, "DocPrint")
        If sDocPrint = "-1" Then bDocPrint = True
        sDocID = ""
        sDocID = ToolFunctions.gsGetTagValue(sFormParams, "DocID")

        Dim sTableAttributes, sTableStyle, sStyleTmp As String

        ' And binds tighter than Or, so the link is built when a DocID exists and either DocPrint
        ' is on or this is a preview. In every other case sDocLink is the empty quoted literal ''.
        If sDocID <> "" And bDocPrint Or sPreview = "True" And sDocID <> "" Then
            sDocLink = "'" & DocDocumentsT.gsGetDocumentLink(oClientInfo, False, DataTypeFunctions.glCInt(sDocID), False, "", "_blank") & "'"
        Else
            sDocLink = "''"
        End If

        ' A handler of the PrintBackgroundImage before-event may replace DocLink in oDynParams.
        ' Any exception leaves sDocLink as computed above. PageCounter is passed as the number of
        ' the page about to start.
        Try
            Dim oDynParams As New dorrador.Sys.Tools.DynamicObject
            oDynParams.Prop("OrderID") = oDynOrderMember.sProp("OrderID", "")
            oDynParams.Prop("FormID") = sFormID
            oDynParams.Prop("DocLink") = sDocLink
            oDynParams.Prop("DataSourceType") = gsDataSourceType
            oDynParams.Prop("PageCounter") = mnPageCounter + 1
            oDynParams.Prop("Preview") = sPreview
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Order", "PrintBackgroundImage", oDynOrderMember.sProp("OrderID", ""), oDynParams)
            If sDocLink <> oDynParams.sProp("DocLink", "") Then sDocLink = oDynParams.sProp("DocLink", "")
            oDynParams = Nothing
        Catch ex As Exception
        End Try

        ' Close Section Footer
        strTMP = strTMP & StringFunctions.vbCrLf() & StringFunctions.vbCrLf() & "<!--  ######## Footer Row ####### -->" & StringFunctions.vbCrLf() &
                            "<TR id='PageFooter' height=*  " & BasicFunctions.IIf(sPreview = "True" And (sDocLink = "" Or sDocLink = "''"), "BGColor='#cccccc'", "") & ">" & StringFunctions.vbCrLf() &
                            "<TD " & BasicFunctions.IIf(sPreview = "True" And (sDocLink = "" Or sDocLink = "''"), "BGColor='#cccccc'", "") &
                            " style='width:100%;padding-left:" & msPadLeft & ";padding-right:" & msPadRight & ";padding-top:0;padding-bottom:0'>" & StringFunctions.vbCrLf() &
                            "<Table 1border height=100% width=100%  CELLSPACING='0' CELLPADDING='0'>" & StringFunctions.vbCrLf() &
                            "<TR><TD   1bgcolor=white align=center style='width:" & msThePageSectionWidth & ";'>" & msSectionFooter & "</TD></TR>" & StringFunctions.vbCrLf() &
                            "</Table>" & StringFunctions.vbCrLf() &
                            "</TD></TR>" & StringFunctions.vbCrLf() &
                            "<!--  ######## End Footer ####### -->" & StringFunctions.vbCrLf()

        ' The bottom-margin row gets the bottom padding as its height. It contains &nbsp; only
        ' when sPreview converts to a positive currency value.
        strTMP = strTMP & StringFunctions.vbCrLf() & StringFunctions.vbCrLf() & "<TR id='BottomMargin' style='height:" & msPadBottom & "' " & BasicFunctions.IIf(sPreview = "True" And (sDocLink = "" Or sDocLink = "''"), "BGColor='#cccccc'", "") & ">" & StringFunctions.vbCrLf() & _
                                    "<TD>" & BasicFunctions.IIf(DataTypeFunctions.gcCCur(sPreview) > 0, "&nbsp;", "") & "</TD></TR>" & StringFunctions.vbCrLf()

        strTMP = strTMP & StringFunctions.vbCrLf() & "</TABLE>" & _
                                "<!--  ######## Close Main Table ####### -->" & StringFunctions.vbCrLf() & _
                                "<!--  ######## Open Main Table ####### -->" & StringFunctions.vbCrLf()

        ' With mbForceIE6PB set, no DIV is written here. The break instead comes from the
        ' PAGE-BREAK-BEFORE style on the next page table below.
        If mbForceIE6PB = False Then
            ' The zero-height variant avoids adding visible space. In Pdf mode a second break DIV
            ' with the configured height is added only when gsPBDivHeight0PdfAdd is not empty.
            If gbPBDivHeight0 Then
                strTMP = strTMP & "<DIV style='page-break-after:always;height:0;width:100%;line-height:0;font-size:0px;float:left;display:inline;overflow:hidden;'></DIV>" & StringFunctions.vbCrLf()
                If oClientInfo.oSessionCache.glGetValue("AspPrint", "Mode", "Pdf", 0) = -1 AndAlso gsPBDivHeight0PdfAdd <> "" Then
                    strTMP = strTMP & "<DIV style='page-break-after:always;height:" & gsPBDivHeight0PdfAdd & ";width:100%;line-height:0px;font-size:0px;float:left'></DIV>" & StringFunctions.vbCrLf()
                End If
            Else
                If oClientInfo.oSessionCache.glGetValue("AspPrint", "Mode", "Pdf", 0) = -1 Then
                    strTMP = strTMP & "<DIV style='page-break-after:always;height:2px;width:10px;overflow:hidden;border:0px solid;'>&nbsp;</DIV>" & StringFunctions.vbCrLf()
                Else
                    strTMP = strTMP & "<DIV style='page-break-after:always;height:1px;width:1px;'></DIV>" & StringFunctions.vbCrLf()
                End If
            End If
        End If

        ' Outside extended design, the "style='...'" wrappers are stripped and the CSS bodies
        ' merged. For example "style='font-family:Arial'" becomes "font-family:Arial;".
        If bExtendedDesign Then
            sTableAttributes = msFormFontFamily & "  " & msFormSTDFontSize
            sTableStyle = ""
        Else
            sTableAttributes = ""
            sStyleTmp = StringFunctions.Replace(msFormFontFamily, "style='", "", False)
            If StringFunctions.Right(sStyleTmp, 1) = "'" Then sStyleTmp = StringFunctions.Left(sStyleTmp, StringFunctions.Len(sStyleTmp) - 1)
            sTableStyle = sStyleTmp & ";"
            sStyleTmp = StringFunctions.Replace(msFormSTDFontSize, "style='", "", False)
            If StringFunctions.Right(sStyleTmp, 1) = "'" Then sStyleTmp = StringFunctions.Left(sStyleTmp, StringFunctions.Len(sStyleTmp) - 1)
            sTableStyle = sTableStyle & sStyleTmp & ";"
        End If
        ' Callers that pass bSetHeightToNull restart the running page height measurement at zero
        ' for the new page.
        If bSetHeightToNull Then mnCurrPageSize = 0

        ' The new page table takes the full page size from PageSize, with the background document
        ' unrepeated and a grey colour in preview without a link.
        strTMP = strTMP & "<TABLE " & sTableAttributes & "  " & BasicFunctions.IIf(sPreview = "True" And (sDocLink = "" Or sDocLink = "''"), "BGColor='#cccccc'", "") &
                            "style='" & BasicFunctions.IIf(mbForceIE6PB, "PAGE-BREAK-BEFORE: always;", "") & sTableStyle & "width:" & msWidth & ";height:" & msHeight &
                            ";background-Repeat:no-repeat;' CELLSPACING='0' CELLPADDING='0'   BACKGROUND=" & sDocLink & " >" & StringFunctions.vbCrLf()

        strTMP = strTMP & "<TR style='height:10%'>" & StringFunctions.vbCrLf()
        ' The top padding applies only here at the start of the page. The footer cell above uses
        ' zero top and bottom padding because the bottom margin has its own row.
        strTMP = strTMP & "<TD style='width:100%;padding-left:" & msPadLeft & ";padding-right:" & msPadRight & ";padding-top:" & msPadTop & ";padding-bottom:0' >" & StringFunctions.vbCrLf()
        strTMP = strTMP & "<TABLE  1BACKGROUND=" & sDocLink & " style='background-Repeat:no-repeat;'  1bgcolor=white height='100%' width='100%' CELLSPACING='0' CELLPADDING='0'>" & StringFunctions.vbCrLf()

        ' In IEPDF11 mode the row is pinned to 1px height so it does not stretch. The header loop
        ' applies the same rule.
        If oClientInfo.oSessionCache.glGetValue("AspPrint", "Mode", "IEPDF11", 0) = -1 Then
            strTMP = strTMP & "<TR height='1px'><TD>" & StringFunctions.vbCrLf()
        Else
            strTMP = strTMP & "<TR><TD>" & StringFunctions.vbCrLf()
        End If

        If bExtendedDesign Then
            sTableAttributes = " style='background-Repeat:no-repeat;' " & msFormSTDFontSize
        Else
            sTableAttributes = ToolFunctions.msAddStyleText(" style='background-Repeat:no-repeat;' ", msFormSTDFontSize)
        End If
        strTMP = strTMP & "<TABLE   B1ACKGROUND=" & sDocLink & "  1bgcolor=white  1border height='100%' width='100%' CELLSPACING='0' CELLPADDING='0' " & sTableAttributes & ">" & StringFunctions.vbCrLf()

        ' The InCalc session flag is set only around the header build. Any nested msGetPageBreak
        ' call made while header sections render finds the flag and emits no header, which
        ' prevents unbounded recursion. The flag is cleared afterwards.
        If oClientInfo.oSessionCache.gbExistsValue("Print", "PageBreak", "InCalc") = False Then
            oClientInfo.oSessionCache.gbSetValue("Print", "PageBreak", "InCalc", -1)
            strTMP = strTMP & msGetPageHeaderSections(nMemberId, sFormID, sPreview)
            oClientInfo.oSessionCache.gbClearValue("Print", "PageBreak", "InCalc")
        End If

        nRecset2.Close()
        'Recall to Print Pos Doc HTML if Table Header is set.
        If mbRepeatPosTableHeader = True Then
            strTMP = strTMP & StringFunctions.vbCrLf() & msPosTableHeader & StringFunctions.vbCrLf()
            mdCalculatedMaxOffsetHeight = 0
        End If

        ' Records which member triggered the latest page break, as a string.
        msCurrMemberID = DataTypeFunctions.gsCStr(nMemberId)

        Return strTMP
    End Function


    ''' <summary>
    ''' Returns one table row per qualifying type 4 section, in Sequence order. It uses the class
    ''' field moClientInfo rather than a parameter.
    ''' </summary>
    Private Function msGetPageHeaderSections(ByVal nMemberId As Integer, ByVal sFormID As String, ByVal sPreview As String) As String
        ' The counter is raised while sections render so page-dependent content and display checks
        ' see the number of the new page. It is lowered again before returning, so the net count
        ' is unchanged.
        mnPageCounter = mnPageCounter + 1
        Dim nSectionRecset As Recordset
        Dim strSQLSect As String
        Dim sSQLCond As String
        Dim nRecset2 As Recordset
        Dim strSQL As String

        Dim sectionHtml As String = ""
        Dim sectionHeaderHtml As String = ""

        'Print Header Sections
        '----------------------------------------------------
        sSQLCond = "MemberID=" & DataTypeFunctions.gsCStr(nMemberId) & " AND Row=1"
        ' The highest column in row 1 of the member's content sets each header cell's colspan so
        ' it spans the full grid width.
        strSQL = "SELECT MAX(COL) As MaxCol " & _
                    "FROM tdPrintFormsMemberContent " & _
                    " WHERE " & _
                    sSQLCond & _
                    " ORDER BY MaxCol "
        nRecset2 = DataMethods.grsGetDBRecordsetDirect(moClientInfo, strSQL)

        strSQLSect = "SELECT * " & _
                        "FROM tdPrintFormsSettings, tdPrintFormMembers, tdPrintFormsMemberTypes " & _
                        " WHERE FormID=" & DataTypeFunctions.glCInt(sFormID) & _
                        " AND tdPrintFormsSettings.MemberID=tdPrintFormMembers.MemberID " & _
                        " AND tdPrintFormMembers.MemberTypeID=tdPrintFormsMemberTypes.MemberTypeID " & _
                        " AND tdPrintFormsMemberTypes.MemberTypeID=4 ORDER by Sequence"

        nSectionRecset = DataMethods.grsGetDBRecordsetDirect(moClientInfo, strSQLSect)

        Dim bPdf1_1 As Boolean = (moClientInfo.oSessionCache.glGetValue("AspPrint", "Mode", "IEPDF11", 0) = -1)

        Do Until nSectionRecset.EOF

            ' Each section's PageDisplayParams decide, through mbCheckSectionPageDisplay, whether
            ' it appears on this page. Sections that fail the check add nothing.
            If (mbCheckSectionPageDisplay(moClientInfo, nMemberId, sFormID, nSectionRecset.Fields("PageDisplayParams").sValue)) Then
                sectionHtml = gsGetSectionHTML(moClientInfo, nSectionRecset.Fields("MemberID").lValue, sFormID, sPreview) & StringFunctions.vbCrLf
                If (bPdf1_1) Then
                    sectionHeaderHtml = sectionHeaderHtml & "<TR height='1px'>"
                Else
                    sectionHeaderHtml = sectionHeaderHtml & "<TR>"
                End If

                ' A NULL maximum, meaning there are no row 1 cells, falls back to colspan=1. A
                ' maximum of 3 yields colspan=3.
                If DataTypeFunctions.IsDBNull(nRecset2.Fields(0).Value) = False Then
                    sectionHeaderHtml = sectionHeaderHtml & "<TD colspan=" & DataTypeFunctions.gsCStr(nRecset2.Fields(0).Value) & "> " & sectionHtml & "</TD></TR>" & StringFunctions.vbCrLf()
                Else
                    sectionHeaderHtml = sectionHeaderHtml & "<TD colspan=1> " & sectionHtml & "</TD></TR>" & StringFunctions.vbCrLf()
                End If
            End If
            nSectionRecset.MoveNext()

        Loop
        ' Both recordsets are closed before returning. The counter is then restored to its value
        ' on entry.
        nSectionRecset.Close()
        nRecset2.Close()
        ' End Print Header Sections
        '----------------------------------------------------

        mnPageCounter = mnPageCounter - 1
        Return sectionHeaderHtml
    End Function

#End Region


End Class
