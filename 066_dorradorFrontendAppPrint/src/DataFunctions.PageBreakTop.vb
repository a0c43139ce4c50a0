' Builds the HTML that ends one printed page and starts the next one. It closes the current page's
' nested tables and adds a footer row, a bottom-margin row and a page-break element. It then
' reopens a page-sized table holding the page header sections, and leaves a row and cell open for
' the detail content that follows. Page size and margins are read from the form's PageSize and
' Margins fields, and decimal commas are turned into dots for CSS. The method reads and sets
' shared class state: moClientInfo, mbForceIE6PB, the font fields, msCurrMemberID,
' mbDisableDocumentHeight and mnPageCounter.
Option Strict Off
Option Explicit On


Imports System
Imports System.Drawing
Imports System.Web
Imports dorrador.Sys
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data.Schema
Imports dorrador.Sys.File
Imports dorrador.Sys.Main
Imports dorrador.BusinessTasks
Imports dorrador.Asp.Tools
Imports dorrador.Asp.Permissions
Imports dorrador.SalesTools
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Document

Partial Public Class DataFunctions


    ''' <summary>
    ''' The returned string begins with "&lt;/TD&gt;&lt;/TR&gt;", which closes the detail cell the
    ''' caller left open. It ends with an open "&lt;TR&gt;&lt;TD&gt;" so the caller can keep writing
    ''' detail content. The page counter is incremented only when bIncPageCounter is True, and only
    ''' after the markup is built.
    ''' </summary>
    Private Function msGetPageBreakTop(ByVal nMemberId As Integer, ByVal sFormID As String, ByVal sPreview As String, Optional ByVal bIncPageCounter As Boolean = False) As String


        '''''''''''''''''''''''''''' Calculating Page Breaks ''''''''''''''''''''''''''''

        Dim sSql As String
        Dim sWhere As String

        Dim rsTempCode As Sys.Data.Recordset

        Dim sHeaderPageBrk As String = ""

        Dim sPageSizeH, sPageSizeW As String
        Dim sPageUnit As String
        Dim sPageStyle As String
        Dim sMarginLeft As String
        Dim sMarginTop As String
        Dim sMarginRight As String
        Dim sMarginBottom As String
        Dim sPageStyleMrg As String
        Dim sHeaderWidth As String

        Dim rsMember As Sys.Data.Recordset
        Dim sSql1 As String = ""
        Dim sFooterPageBreak As String = ""

        sWhere = "MemberID=" & DataTypeFunctions.gsCStr(nMemberId) & " AND Row=1"
        sSql = "SELECT MAX(COL) As MaxCol FROM tdPrintFormsMemberContent " _
              & " WHERE " & sWhere & " ORDER BY MaxCol "
        rsTempCode = Sys.Data.DataMethods.grsGetDBRecordsetDirect(moClientInfo, sSql)

        ' Picks the first member of type 5 (by Sequence) among the form's settings as the footer.
        ' Because of TOP 1 the loop runs at most once, and with no match sFooterPageBreak stays
        ' empty and the footer cell is blank.
        sSql1 = "SELECT TOP 1 tdPrintFormMembers.MemberID FROM tdPrintFormsSettings, tdPrintFormMembers, tdPrintFormsMemberTypes " _
              & " WHERE " _
              & "FormID=" & DataTypeFunctions.glCInt(sFormID) & " AND tdPrintFormsSettings.MemberID=tdPrintFormMembers.MemberID " _
              & " AND tdPrintFormMembers.MemberTypeID=tdPrintFormsMemberTypes.MemberTypeID " _
              & " AND tdPrintFormsMemberTypes.MemberTypeID=5" _
              & " ORDER by Sequence"

        rsMember = Sys.Data.DataMethods.grsGetDBRecordsetDirect(moClientInfo, sSql1)
        Do While Not rsMember.EOF
            sFooterPageBreak = gsGetSectionHTML(moClientInfo, rsMember.Fields("MemberID").lValue, sFormID, sPreview) & StringFunctions.vbCrLf

            rsMember.MoveNext()
        Loop
        rsMember.Close()

        ' These closing tags mirror, in reverse, the TABLE, TR/TD, TABLE, TR/TD and TABLE that the
        ' reopening sequence below emits. The closing order must stay in step with that sequence,
        ' or the nesting breaks.
        sHeaderPageBrk = sHeaderPageBrk & StringFunctions.vbCrLf & "</TABLE>" & StringFunctions.vbCrLf
        sHeaderPageBrk = sHeaderPageBrk & StringFunctions.vbCrLf & "</TD></TR>" & StringFunctions.vbCrLf
        sHeaderPageBrk = sHeaderPageBrk & StringFunctions.vbCrLf & "</TABLE>" & StringFunctions.vbCrLf
        sHeaderPageBrk = sHeaderPageBrk & StringFunctions.vbCrLf & "<!--  ######## Close Main Table ####### -->" & StringFunctions.vbCrLf
        sHeaderPageBrk = sHeaderPageBrk & StringFunctions.vbCrLf & "</TD>" & StringFunctions.vbCrLf
        sHeaderPageBrk = sHeaderPageBrk & StringFunctions.vbCrLf & "</TR>" & StringFunctions.vbCrLf

        sPageUnit = "cm" 'PageSize;Width;Height;
        ' PageSize is ";"-separated, with element 1 the width and element 2 the height. sPageStyle
        ' keeps the bare width for the arithmetic below. A stored width of "21,0" becomes
        ' "21.0cm".
        sPageStyle = Sys.Tools.StringFunctions.Split(Sys.Data.DataMethods.gsGetDBValue(moClientInfo, "PageSize", "tdPrintForms", "FormID=" & Sys.Tools.DataTypeFunctions.glCInt(sFormID), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData), ";")(1)
        sPageSizeW = StringFunctions.Replace(sPageStyle, ",", ".", True) & sPageUnit
        sPageSizeH = StringFunctions.Replace(Sys.Tools.StringFunctions.Split(Sys.Data.DataMethods.gsGetDBValue(moClientInfo, "PageSize", "tdPrintForms", "FormID=" & Sys.Tools.DataTypeFunctions.glCInt(sFormID), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData), ";")(2), ",", ".", True) & sPageUnit

        'Schreiben der Tabellenwerte in eine Variable
        'Es wird nur 1x festgelegt
        Dim sMargin As String

        ' Margins is ";"-separated as left;right;top;bottom;unit, and the unit in element 4 is
        ' appended to each value. For example, "2;2;1,5;1,5;cm" gives a left margin of "2cm" and a
        ' top margin of "1.5cm".
        sMargin = Sys.Data.DataMethods.gsGetDBValueCache(moClientInfo, "Margins", "tdPrintForms", "FormID=" & Sys.Tools.DataTypeFunctions.glCInt(sFormID), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        sPageStyleMrg = Sys.Tools.StringFunctions.Split(sMargin, ";")(4)
        sMarginLeft = StringFunctions.Replace(Sys.Tools.StringFunctions.Split(sMargin, ";")(0) & sPageStyleMrg, ",", ".", True)
        sMarginRight = StringFunctions.Replace(Sys.Tools.StringFunctions.Split(sMargin, ";")(1) & sPageStyleMrg, ",", ".", True)
        sMarginTop = StringFunctions.Replace(Sys.Tools.StringFunctions.Split(sMargin, ";")(2) & sPageStyleMrg, ",", ".", True)
        sMarginBottom = StringFunctions.Replace(Sys.Tools.StringFunctions.Split(sMargin, ";")(3) & sPageStyleMrg, ",", ".", True)
        ' The header width is the page width minus the left and right margins, always suffixed
        ' with "cm". Left(…, Len-2) strips the unit and assumes it has two characters. With width
        ' 21 and margins "2cm"/"2cm", this gives 21-2-2 = "17cm". The final comma-to-dot replace
        ' guards against a comma decimal separator in the converted number.
        sHeaderWidth = StringFunctions.Replace(DataTypeFunctions.gsCStr(myVal(Sys.Tools.StringFunctions.Replace(sPageStyle, ",", ".", True)) - myVal(StringFunctions.Replace(StringFunctions.Left(sMarginLeft, StringFunctions.Len(sMarginLeft) - 2), ",", ".", True)) - myVal(StringFunctions.Replace(StringFunctions.Left(sMarginRight, StringFunctions.Len(sMarginRight) - 2), ",", ".", True))) & sPageUnit, ",", ".", True)
        'Footer after the MainTable
        sHeaderPageBrk = sHeaderPageBrk _
                            & StringFunctions.vbCrLf & StringFunctions.vbCrLf & "<!--  ######## Footer Row ####### -->" _
                                & StringFunctions.vbCrLf & "<TR id='PageFooter' height=*  " & BasicFunctions.IIf(sPreview = "1True", "BGColor='#cccccc'", "") & ">" _
                                & StringFunctions.vbCrLf & "<TD  CELLSPACING='0' CELLPADDING='0' " & BasicFunctions.IIf(sPreview = "1True", "BGColor='#cccccc'", "") & " style='width:100%;padding-left:" & sMarginLeft & ";padding-right:" & sMarginRight & ";padding-top:0;padding-bottom:0' > " _
                                & StringFunctions.vbCrLf & "<Table 1border height=100% width=100%  CELLSPACING='0' CELLPADDING='0'>" _
                                & StringFunctions.vbCrLf & "<TR><TD 1bgcolor=white align=center style='width:" & sHeaderWidth & ";'>" & sFooterPageBreak & "</TD></TR>" _
                                    & StringFunctions.vbCrLf & "</Table>" _
                                & StringFunctions.vbCrLf & "</TD></TR>" _
                            & StringFunctions.vbCrLf & "<!--  ######## End Footer ####### -->" _
                            & StringFunctions.vbCrLf

        ' The bottom margin is a separate row whose height is the bottom margin. In preview mode
        ' the value "1True" shades the row grey. A numeric sPreview greater than 0 puts &nbsp; in
        ' the cell, a separate test from the "1True" check.
        sHeaderPageBrk = sHeaderPageBrk & "" _
                            & StringFunctions.vbCrLf & StringFunctions.vbCrLf & "<TR id='BottomMargin' style='height:" & sMarginBottom & "' " & BasicFunctions.IIf(sPreview = "1True", "BGColor='#cccccc'", "") & ">" _
        & StringFunctions.vbCrLf & "<TD>" & BasicFunctions.IIf(DataTypeFunctions.gcCCur(sPreview) > 0, "&nbsp;", "") & "</TD></TR>" _
        & StringFunctions.vbCrLf
        ' Closes the outer page table opened by the previous call's TABLE at the reopening step.
        sHeaderPageBrk = sHeaderPageBrk & "" _
            & StringFunctions.vbCrLf & "</TABLE><!--  ######## Close Main Table ####### -->" _
            & StringFunctions.vbCrLf & "<!--  ######## Open Main Table ####### -->" _
            & StringFunctions.vbCrLf
        ' When mbForceIE6PB is set, no DIV is written; the break is carried by PAGE-BREAK-BEFORE
        ' on the new page table instead. Otherwise a DIV with page-break-after forces the break.
        ' With gbPBDivHeight0 that DIV has zero height and floats. In Pdf mode (session value -1)
        ' a second DIV is added, with height gsPBDivHeight0PdfAdd, but only when that value is not
        ' empty.
        If mbForceIE6PB = False Then
            If gbPBDivHeight0 Then
                sHeaderPageBrk = sHeaderPageBrk & "<DIV style='page-break-after:always;height:0;width:100%;line-height:0;font-size:0px;float:left'></DIV>" & StringFunctions.vbCrLf
                If moClientInfo.oSessionCache.glGetValue("AspPrint", "Mode", "Pdf", 0) = -1 AndAlso gsPBDivHeight0PdfAdd <> "" Then
                    sHeaderPageBrk = sHeaderPageBrk & "<DIV style='page-break-after:always;height:" & gsPBDivHeight0PdfAdd & ";width:100%;line-height:0px;font-size:0px;float:left'></DIV>" & StringFunctions.vbCrLf
                End If
            Else
                ' Without the zero-height option, Pdf mode gets a 2px by 10px DIV holding &nbsp;,
                ' and every other mode gets a 1px by 1px empty DIV.
                If moClientInfo.oSessionCache.glGetValue("AspPrint", "Mode", "Pdf", 0) = -1 Then
                    sHeaderPageBrk = sHeaderPageBrk & "<DIV style='page-break-after:always;height:2px;width:10px;overflow:hidden;border:0px solid;'>&nbsp;</DIV>" & StringFunctions.vbCrLf
                Else
                    sHeaderPageBrk = sHeaderPageBrk & "<DIV style='page-break-after:always;height:1px;width:1px;'></DIV>" & StringFunctions.vbCrLf
                End If
            End If
        End If 'mbForceIE6PB

        ' The new page table is sized to the full page width and height taken from PageSize.
        sHeaderPageBrk = sHeaderPageBrk & "<TABLE  " & BasicFunctions.IIf(sPreview = "1True", "BGColor='#cccccc'", "") & "style='" & BasicFunctions.IIf(mbForceIE6PB, "PAGE-BREAK-BEFORE: always;", "") & "width:" & sPageSizeW & ";height:" & sPageSizeH & ";' CELLSPACING='0' CELLPADDING='0'>" _
            & StringFunctions.vbCrLf

        sHeaderPageBrk = sHeaderPageBrk & "<TR style='height:10%'>" _
                            & StringFunctions.vbCrLf

        ' The top margin is applied as padding on the first cell. Bottom padding is 0 because the
        ' bottom margin is emitted as its own row at the end of the page.
        sHeaderPageBrk = sHeaderPageBrk & "<TD style='width:100%;padding-left:" & sMarginLeft & ";padding-right:" & sMarginRight & ";padding-top:" & sMarginTop & ";padding-bottom:0' >" _
                                & StringFunctions.vbCrLf

        sHeaderPageBrk = sHeaderPageBrk & "<TABLE bgcolor=white height='100%' width='100%' 1CELLSPACING='0' 1CELLPADDING='0'>" _
                                    & StringFunctions.vbCrLf

        ' In IEPDF11 mode the header row is pinned to a height of 1px. The detail row at the end
        ' gets the same height in this mode.
        If moClientInfo.oSessionCache.glGetValue("AspPrint", "Mode", "IEPDF11", 0) = -1 Then
            sHeaderPageBrk = sHeaderPageBrk & "<TR height='1px'><TD>" _
                                & StringFunctions.vbCrLf
        Else
            sHeaderPageBrk = sHeaderPageBrk & "<TR><TD>" _
                                & StringFunctions.vbCrLf
        End If

        sHeaderPageBrk = sHeaderPageBrk & "<TABLE  bgcolor=white  1border height='100%' width='100%' CELLSPACING='0' CELLPADDING='0' " & msFormSTDFontSize & ">" _
                            & StringFunctions.vbCrLf

        '###################################################### Page Header
        mbDisableDocumentHeight = True
        ' mbDisableDocumentHeight is set before the header sections are rendered, so that
        ' rendering sees the flag already set.
        sHeaderPageBrk = sHeaderPageBrk & msGetPageHeaderSections(nMemberId, sFormID, sPreview)

        rsTempCode.Close()

        'TemplateDetail1 - Form Detail Header

        msCurrMemberID = DataTypeFunctions.gsCStr(nMemberId)
        ''###################################################### Page Detail Settings
        Dim sAddStyleText As String

        ' Older IE versions get the font family and size concatenated as-is. Other browsers get
        ' the style text built by msAddStyleText.
        If Sys.Main.Tools.gbIsIE(moClientInfo) = True AndAlso Sys.Main.Tools.gbIsIENew(moClientInfo) = False Then
            sAddStyleText = msFormFontFamily & msFormSTDFontSize
        Else
            sAddStyleText = ToolFunctions.msAddStyleText(msFormFontFamily, msFormSTDFontSize)
        End If

        If moClientInfo.oSessionCache.glGetValue("AspPrint", "Mode", "IEPDF11", 0) = -1 Then
            sAddStyleText = sAddStyleText & "  height='1px' "
        End If

        ' The closing tags, the footer, the page break, the new page and its header, and finally
        ' an open detail row are joined into one string.
        msGetPageBreakTop = "</TD></TR>" & sHeaderPageBrk & "<TR " & sAddStyleText & " ><TD>"

        If bIncPageCounter = True Then mnPageCounter = mnPageCounter + 1
    End Function

End Class
