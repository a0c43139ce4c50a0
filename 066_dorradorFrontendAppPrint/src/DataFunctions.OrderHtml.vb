' Builds the printable HTML page for a sales, purchase, report or other print document by
' combining a print form's page size, margins, background image and section HTML from the
' print-form tables. The gfsGetOrderHTML overloads narrow down to one main overload, which
' resolves the form, initialises a DataFunctions instance through gbInit and asks it for each
' section's HTML in Sequence order. It then counts pages, fills in $MAXPAGES$, and lets event
' handlers rewrite the finished page. mbCheckCustomReorder reads a sort instruction from a form
' member's content and re-sorts the current order's positions before printing. Session-cache
' values under "AspPrint"/"Mode" are read and written here and steer the row heights used for PDF
' output.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.Sys.Document
Imports dorrador.BusinessTasks.Sales.Orders
Imports dorrador.BusinessTasks.Purchase.Orders
Imports dorrador.BusinessTasks.PrintServices

Partial Public Class DataFunctions

  ''' <summary>
  ''' Returns False only when a matching ActionText lacks a closing marker; it returns True both
  ''' after sorting and when no member content carries any sort markers. The sort acts on the
  ''' instance's loaded sales or purchase order, so that order must already be set.
  ''' </summary>
  Private Function mbCheckCustomReorder(ByRef oClientInfo As ClientInfo, ByRef nMemberId As Integer) As Boolean
    Dim sSql As String

    Dim sSearch As String
    Dim rs As Recordset
    Dim bOrderNr As Boolean
    Dim bOrderDate As Boolean

    'ersteinmal checken, ob es für diese Section einen Sortierbefehl gibt
    sSearch = "MemberID=" & gsCStr(nMemberId) & " AND ActionText like '%$ORDERSTART$%$ORDEREND$%' "
    ' The first query looks for the plain marker pair $ORDERSTART$…$ORDEREND$ in the member's
    ' content.
    sSql = "SELECT ActionText FROM tdPrintFormsMemberContent  WHERE " & sSearch

    rs = grsGetDBRecordsetDirect(oClientInfo, sSql)
    ' The numeric marker pair is tried only when the plain pair found nothing.
    If rs.EOF Then
      'Try numerisch
      sSearch = "MemberID=" & gsCStr(nMemberId) & " AND ActionText like '%$ORDERNUMSTART$%$ORDERNUMEND$%' "
      sSql = "SELECT ActionText FROM tdPrintFormsMemberContent  WHERE " & sSearch
      rs = grsGetDBRecordsetDirect(oClientInfo, sSql)
      If Not rs.EOF Then
        bOrderNr = True
      End If
    End If
    ' The date marker pair is tried only when neither earlier query matched, so at most one of
    ' bOrderNr and bOrderDate is ever True.
    If rs.EOF Then
      'Try datetime
      sSearch = "MemberID=" & gsCStr(nMemberId) & " AND ActionText like '%$ORDERDATESTART$%$ORDERDATEEND$%' "

      sSql = "SELECT ActionText FROM tdPrintFormsMemberContent  WHERE " & sSearch
      rs = grsGetDBRecordsetDirect(oClientInfo, sSql)
      If Not rs.EOF Then
        bOrderDate = True
      End If
    End If

    ' rs now holds the result of whichever query matched, and the two flags record which marker
    ' pair to cut out.
    If Not rs.EOF Then
      Dim lPos1 As Integer
      Dim lpos2 As Integer
      Dim sSortRow As String

      If bOrderNr Then
        lPos1 = InStr(1, rs.Fields(0).sValue, "$ORDERNUMSTART$", False)
        lpos2 = InStr(lPos1 + 1, rs.Fields(0).sValue, "$ORDERNUMEND$", False)
      Else
        If bOrderDate Then
          lPos1 = InStr(1, rs.Fields(0).sValue, "$ORDERDATESTART$", False)
          lpos2 = InStr(lPos1 + 1, rs.Fields(0).sValue, "$ORDERDATEEND$", False)
        Else
          lPos1 = InStr(1, rs.Fields(0).sValue, "$ORDERSTART$", False)
          lpos2 = InStr(lPos1 + 1, rs.Fields(0).sValue, "$ORDEREND$", False)
        End If
      End If
      ' A missing closing marker ends the function here and returns the default False.
      If lPos1 = 0 Or lpos2 = 0 Then
        Exit Function
      End If

      ' Each start offset is the length of its start marker: 15 for $ORDERNUMSTART$, 16 for
      ' $ORDERDATESTART$, 12 for $ORDERSTART$. Example: in "$ORDERSTART$Price,asc$ORDEREND$",
      ' lPos1=1 and lpos2=22, so Mid(s, 13, 9) yields "Price,asc".
      If bOrderNr Then
        sSortRow = Mid(rs.Fields(0).sValue, lPos1 + 15, lpos2 - lPos1 - 15)
      Else
        If bOrderDate Then
          sSortRow = Mid(rs.Fields(0).sValue, lPos1 + 16, lpos2 - lPos1 - 16)
        Else
          sSortRow = Mid(rs.Fields(0).sValue, lPos1 + 12, lpos2 - lPos1 - 12)
        End If
      End If
      sSortRow = msConvert2Plain(sSortRow)
      'Replace end with blank
      sSortRow = Replace(sSortRow, "$", "", True) 'End beseitigen
      ' Only the text before the first comma is kept as the sort field, so "Price,asc" becomes
      ' "Price".
      If InStr(1, sSortRow, ",", False) > 0 Then
        sSortRow = Left(sSortRow, InStr(1, sSortRow, ",", False) - 1)
      End If

      ' PRICEDIV is sorted as PRICE; every other name is passed on unchanged.
      Select Case UCase(sSortRow)
        Case "PRICEDIV"
          sSortRow = "PRICE"
      End Select
      ' lOrderDataType picks which order object is re-sorted. For any other value no sort happens,
      ' but True is still returned.
      If lOrderDataType = wfEnOderDataType.Sales Then
        SalesOrderMethods.gbSortPos(oClientInfo, oSalesOrder, sSortRow, bOrderNr, bOrderDate)
      ElseIf lOrderDataType = wfEnOderDataType.Purchase Then
        PurchaseOrderMethods.gbSortPos(oClientInfo, oPurchaseOrder, sSortRow, bOrderNr, bOrderDate)
      End If

      rs.Close()
    End If

    mbCheckCustomReorder = True

  End Function

  ''' <summary>
  ''' Maps the design-mode enum to the type string used by the main overload. An enum value not
  ''' listed leaves an empty string, which makes the main overload return Nothing.
  ''' </summary>
  Public Shared Function gfsGetOrderHTML(ByVal oClientInfo As ClientInfo, ByVal lOrderID As Integer, ByVal lFormID As Integer, ByVal lPrintType As wfDesignModeEnum, ByVal bPreview As Boolean, Optional ByVal lZoom As Integer = 100) As FastString
    Dim sPrintType As String = ""
    Select Case lPrintType
      Case wfDesignModeEnum.DataView
        sPrintType = "DataView"
      Case wfDesignModeEnum.Order
        sPrintType = "Order"
      Case wfDesignModeEnum.Reminder
        sPrintType = "Reminder"
      Case wfDesignModeEnum.Report
        sPrintType = "Report"
    End Select
    ' Calls with zero extra margins and, through the next overload, batch data ID 0.
    Return gfsGetOrderHTML(oClientInfo, lOrderID, lFormID, sPrintType, bPreview, lZoom, 0, 0, 0, 0)
  End Function

  Public Shared Function gfsGetOrderHTML(ByVal oClientInfo As ClientInfo, ByVal lOrderID As Integer, ByVal lFormID As Integer, ByVal sCurrType As String, ByVal bPreview As Boolean, Optional ByVal lZoom As Integer = 100, Optional ByVal dMarginLeftAdd As Decimal = 0, Optional ByVal dMarginRightAdd As Decimal = 0, Optional ByVal dMarginTopAdd As Decimal = 0, Optional ByVal dMarginBottomAdd As Decimal = 0) As FastString
    Return gfsGetOrderHTML(oClientInfo, lOrderID, lFormID, sCurrType, bPreview, lZoom, dMarginLeftAdd, dMarginRightAdd, dMarginTopAdd, dMarginBottomAdd, 0)
  End Function

  ''' <summary>
  ''' The result is Nothing when sCurrType is empty, when a report has no data and
  ''' ServerPrintReport_SkipPrintEmptyPages is set, or when an exception occurs before a return
  ''' value is assigned. When gbInit fails in other cases, a short "no record" HTML page is returned
  ''' instead.
  ''' </summary>
  Public Shared Function gfsGetOrderHTML(oClientInfo As ClientInfo, lOrderID As Integer, lFormID As Integer, sCurrType As String, bPreview As Boolean, lZoom As Integer, dMarginLeftAdd As Decimal, dMarginRightAdd As Decimal, dMarginTopAdd As Decimal, dMarginBottomAdd As Decimal, lBatchDataID As Integer) As FastString


    Dim oFSReturn As New FastString
    Dim sSql As String
    Dim sOrderID As String
    Dim sFormID As String
    Dim rsSections As Recordset
    Dim sPageHeight As String = ""
    Dim sPageWidth As String = ""
    Dim sPageUnits As String = ""
    Dim sMarginLeft As String
    Dim sMarginTop As String
    Dim sMarginRight As String
    Dim sMarginBottom As String
    Dim lSectionIdx As Integer
    Dim oMain As New DataFunctions
    Dim sDocLink As String
    Dim sIsPreview As String = ""
    Dim sMargins As String
    Dim sMarginUnits As String
    Dim oDynO As DynamicObject
    Dim sParams As String
    Dim sPageDisplayParams As String
    Dim lSectionCount As Integer
    Dim lLastPosX As Integer
    Dim IsSSL As Boolean
    Dim sSpreadSheetModeIE11 As Boolean

    ' Stylesheet links use the web root name for SSL only when the ForceDocumentsSSL option is the
    ' text "true" (case-insensitive).
    IsSSL = (LCase(SysOptions.sOption("ForceDocumentsSSL", oClientInfo.sAppName)) = "true")

    gfsGetOrderHTML = Nothing

    Try
      ' IE11 spreadsheet mode is on when the session is in PDF mode and the PDFEngineChrome
      ' property is 0, or whenever DebugPDF11 is set. It switches the section and bottom rows to
      ' 1px height.
      If oClientInfo.oSessionCache.glGetValue("AspPrint", "Mode", "Pdf", 0) = -1 AndAlso GeneralProperties.glGetGeneralProperty(oClientInfo, "PDFEngineChrome", Nothing) = 0 Then
        sSpreadSheetModeIE11 = True
      End If
      If GeneralProperties.gbGetGeneralProperty(oClientInfo, "DebugPDF11", False) Then
        sSpreadSheetModeIE11 = True
      End If
      ' The chosen mode is written back to the session cache as IEPDF11, so it is recorded whether
      ' it is on or off.
      oClientInfo.oSessionCache.gbSetValue("AspPrint", "Mode", "IEPDF11", glCInt(sSpreadSheetModeIE11))
      If sCurrType = "" Then
        Exit Function
      End If
      sOrderID = gsCStr(lOrderID)
      sFormID = gsCStr(lFormID)
      ' Any zoom outside 10–100 percent is reset to 100 rather than clamped to the nearest bound.
      If lZoom < 10 Or lZoom > 100 Then lZoom = 100
      If bPreview Then sIsPreview = "True"

      oFSReturn.bAppend("<html>")
      ' A report without a form ID takes the FormID stored with the report in tdCustomReports,
      ' using the order ID as the ReportID.
      Select Case sCurrType
        Case "Report"
          If sFormID = "" Or sFormID = "0" Then
            sFormID = gsGetDBValue(oClientInfo, "FormID", "tdCustomReports", "ReportID=" & glCInt(sOrderID))
          End If
      End Select

      ' Still without a form, the forms configured for this document are used. A single numeric
      ' value is taken as is. For a semicolon list, the first entry is used if numeric, otherwise
      ' form 1.
      If sFormID = "" Or sFormID = "0" Then
        Dim sFormToPrint As String
        sFormToPrint = BusinessTasks.PrintServices.ToolFunctions.gsGetFormsToPrint(oClientInfo, sOrderID, sCurrType)
        If sFormToPrint <> "" And IsNumeric(sFormToPrint) Then
          sFormID = sFormToPrint
        End If
        If InStr(1, sFormToPrint, ";", True) > 0 Then
          Dim asFormsToPrint() As String
          asFormsToPrint = Split(sFormToPrint, ";")
          If IsNumeric(asFormsToPrint(0)) Then
            sFormID = asFormsToPrint(0)
          Else
            sFormID = "1"
          End If
        End If
      End If

      ' Form 1 is the fallback when nothing else yields a form.
      If sFormID = "" Or sFormID = "0" Then
        sFormID = "1" 'Default
      End If
      ' The resolved form ID is stored in the session cache and, further down, as the client value
      ' CurrentPrintForm.
      oClientInfo.oSessionCache.gbSetValue("Print", "GetOrderHTML", "FormID", sFormID)
      sPageDisplayParams = gsGetDBValue(oClientInfo, "PageDisplayParams", "tdPrintForms", "FormID=" & glCInt(sFormID))

      Dim sPageUnits1 As String
      Dim sPageContentWidth As String
      sMarginUnits = "cm"
      ' PageSize is a semicolon list whose fields 1 and 2 are width and height. Decimal commas
      ' become dots for CSS, and the unit is always cm.
      sPageUnits1 = Split(gsGetDBValue(oClientInfo, "PageSize", "tdPrintForms", "FormID=" & glCInt(sFormID)), ";")(1)
      sPageWidth = Replace(sPageUnits1, ",", ".", True) & sMarginUnits
      sPageHeight = Replace(Split(gsGetDBValue(oClientInfo, "PageSize", "tdPrintForms", "FormID=" & glCInt(sFormID)), ";")(2), ",", ".", True) & sMarginUnits
      sMargins = gsGetDBValueCache(oClientInfo, "Margins", "tdPrintForms", "FormID=" & glCInt(sFormID))
      ' Margins is a semicolon list in the order left;right;top;bottom;unit. Field 4 is appended
      ' as the unit to each margin.
      sPageUnits = Split(sMargins, ";")(4)
      sMarginLeft = Split(sMargins, ";")(0)
      ' Extra margins are added only when positive, so zero or negative values leave the stored
      ' margin unchanged. Example: left "2,5" plus 0.5 gives 3 before the unit is appended.
      If dMarginLeftAdd > 0 Then sMarginLeft = gsCStr(gcCCur(sMarginLeft) + dMarginLeftAdd)
      sMarginLeft = Replace(sMarginLeft, ",", ".", True) & sPageUnits
      sMarginRight = Split(sMargins, ";")(1)
      If dMarginRightAdd > 0 Then sMarginRight = gsCStr(gcCCur(sMarginRight) + dMarginRightAdd)
      sMarginRight = Replace(sMarginRight, ",", ".", True) & sPageUnits

      sMarginTop = Split(sMargins, ";")(2)
      If dMarginTopAdd > 0 Then sMarginTop = gsCStr(gcCCur(sMarginTop) + dMarginTopAdd)
      sMarginTop = Replace(sMarginTop, ",", ".", True) & sPageUnits
      sMarginBottom = Split(sMargins, ";")(3)
      If dMarginBottomAdd > 0 Then sMarginBottom = gsCStr(gcCCur(sMarginBottom) + dMarginBottomAdd)
      sMarginBottom = Replace(sMarginBottom, ",", ".", True) & sPageUnits

      ' An empty left or right margin would leave only the unit text, so it is replaced with an
      ' explicit zero.
      If sMarginLeft = "" Or sMarginLeft = sPageUnits Then sMarginLeft = "0" & sPageUnits
      If sMarginRight = "" Or sMarginRight = sPageUnits Then sMarginRight = "0" & sPageUnits

      sPageContentWidth = CDbl(Replace(sPageUnits1, ".", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator, True) - Replace(Left(sMarginLeft, Len(sMarginLeft) - 2), ".", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator, True) - Replace(Left(sMarginRight, Len(sMarginRight) - 2), ".", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator, True)) & sMarginUnits

      Dim Messages() As String
      Dim wfTitel As String

      Messages = New String() {"<u>N</u>eu", _
"S<u>u</u>chen",
"V<u>e</u>rarbeiten",
"D<u>r</u>ucken",
"<u>B</u>eleg",
"<u>P</u>ositionen",
"<u>S</u>tapeldruck"}
      Dictionary.gbTranslateArray(oClientInfo, Messages)

      wfTitel = Dictionary.gsTranslate(oClientInfo, "Verkaufsbelegerfassung")

      ClientValues.gbSetClientValue(oClientInfo, "CurrentPrintForm", sFormID)

      ' gbInit loads the document data for this type, ID, form and batch into oMain. Every later
      ' gsGetSectionHTML call relies on that state.
      If Not oMain.gbInit(oClientInfo, sCurrType, glCInt(sOrderID), Nothing, False, glCInt(sFormID), lBatchDataID) Then
        If sCurrType = "Report" AndAlso GeneralProperties.gbGetGeneralProperty(oClientInfo, "ServerPrintReport_SkipPrintEmptyPages", False) Then
          Exit Function
        End If
        oFSReturn.bAppend(Dictionary.gsTranslate(oClientInfo, "kein Datensatz.") & "(" & sCurrType & "," & sOrderID & ")")
        oFSReturn.bAppend("</HTML>")
        gfsGetOrderHTML = oFSReturn
        Exit Function
      End If

      ' Sections are the form's settings rows in Sequence order; each row's MemberID identifies
      ' one section.
      sSql = "SELECT * FROM  tdPrintFormsSettings  WHERE FormID=" & glCInt(sFormID) & " ORDER BY Sequence"


      rsSections = grsGetDBRecordsetDirect(oClientInfo, sSql)


      sParams = gsGetDBValueCache(oClientInfo, "Params", "tdPrintForms", "FormID=" & glCInt(sFormID))
      Dim bPrintDoc As Boolean = False
      ' The form's Params tags control the background document. DocPrint must be "-1" for the
      ' document to be printed.
      Dim sDoPrint As String = ToolFunctions.gsGetTagValue(sParams, "DocPrint")
      If sDoPrint = "-1" Then bPrintDoc = True

      sDocLink = ""
      sDocLink = ToolFunctions.gsGetTagValue(sParams, "DocID")
      Dim sDocLink1 As String
      ' A background link is built when a DocID exists and either DocPrint is set or this is a
      ' preview. Otherwise the attribute gets an empty quoted value.
      If Not sDocLink = "" And bPrintDoc = True Or (sIsPreview = "True" And Not sDocLink = "") Then
        sDocLink1 = "'" & DocDocumentsT.gsGetDocumentLink(oClientInfo, False, glCInt(sDocLink)) & "'"
      Else
        sDocLink1 = "''"
      End If
      oDynO = New DynamicObject
      oDynO.Prop("OrderID") = sOrderID
      oDynO.Prop("FormID") = sFormID
      oDynO.Prop("DocLink") = sDocLink1
      oDynO.Prop("DataSourceType") = sCurrType
      ' Handlers of the PrintBackgroundImage event may replace DocLink, and a changed value is
      ' taken over.
      SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Order", "PrintBackgroundImage", sOrderID, oDynO)

      If Not sDocLink1 = oDynO.sProp("DocLink") Then
        sDocLink1 = oDynO.sProp("DocLink")
      End If
      oDynO = Nothing

      oFSReturn.bAppend("<head>")
      oFSReturn.bAppend("<link REL='stylesheet' TYPE='text/css' HREF='" & SysOptions.sWebRootName(IsSSL, oClientInfo.sAppName) & "/css/wfStyleDefault.css'>" &
                        "<link REL='stylesheet' TYPE='text/css' HREF='" & SysOptions.sWebRootName(IsSSL, oClientInfo.sAppName) & "/css/wfStyleDialogTable.css'>" &
                        "<LINK rel='stylesheet' type='text/css' href='" & SysOptions.sWebRootName(IsSSL, oClientInfo.sAppName) & "/ie50/system/printvariants/wfstylePrintVariants.css'>")
      ' Page-break borders are white when printed and gray dashed on screen, so page boundaries
      ' show only in the preview.
      oFSReturn.bAppend("<style media='print'>TD.PageBreak{BORDER-BOTTOM: white 2px dashed;}</style><style media='screen'>TD.PageBreak{BORDER-BOTTOM: gray 2px dashed;}</style>")
      ' Only sales and purchase documents set the font size of the position text table, from the
      ' DefaultFontHeight tag, falling back to 9pt.
      If sCurrType = "Sales" Or sCurrType = "Purchase" Then
        Dim sDefaultFontHeight As String = ToolFunctions.gsGetTagValue(sParams, "DefaultFontHeight")
        If sDefaultFontHeight = "" Then
          'Default 9
          sDefaultFontHeight = "9"
        End If
        oFSReturn.bAppend("<style>table.clsPosTextTable" & " {font-size:" & sDefaultFontHeight & "pt;} </style>")
      End If
      oFSReturn.bAppend("</head>")
      oFSReturn.bAppend("<body LEFTMARGIN='0' TOPMARGIN='0'  oncontextmenu='return false;' " &
                    " STYLE='zoom:" & lZoom & "%;width:" & sPageWidth & ";height:" & sPageHeight & "'>")

      ' The outer table is hidden when PageDisplayParams is ">1". It carries the background image
      ' unrepeated, and its margins are applied as padding of its single cell.
      oFSReturn.bAppend("<table " & BasicFunctions.IIf(sPageDisplayParams = ">1", "style='display:none'", "") & " BACKGROUND=" & sDocLink1 & " style='background-Repeat:no-repeat;  " &
            "width:" & sPageWidth & ";height:" & sPageHeight & "' " & BasicFunctions.IIf(bPreview, " BGColor='gray';", "") & " CELLSPACING=0 CELLPADDING=0>")
      oFSReturn.bAppend("<tr style='height:10%'>")
      oFSReturn.bAppend("<TD align=top " & BasicFunctions.IIf(bPreview, "BGColor='#cccccc'", "") & " style='height:*;width:100%;padding-left:" & sMarginLeft & ";padding-right:" & sMarginRight & ";padding-top:" & sMarginTop & ";padding-bottom:0'>")
      oFSReturn.bAppend("<table id='tblMain' 1bgcolor='white' width='100%' height='100%' CELLSPACING=0 CELLPADDING=0>")

      Dim sContent As String = ""
      ' Each section becomes one table row in sContent. The text is collected first so pages can
      ' be counted and trimmed before it is appended.
      While Not rsSections.EOF
        lSectionIdx = lSectionIdx + 1

        Dim iType As Integer = 0
        ' Type 5 is the section type that receives the footer markers below.
        iType = glCInt(gsGetDBValueCache(oClientInfo, "MemberTypeID", "tdPrintFormMembers", "MemberID=" & gsCStr(rsSections.Item("MemberID").lValue)))
        ' lSectionCount is reset to the record count on every pass, so the adjustment made for a
        ' type-5 section applies only to that iteration.
        lSectionCount = rsSections.RecordCount
        If iType = 5 Then
          If lSectionIdx < lSectionCount Then
            Dim lCnt As Integer
            lLastPosX = rsSections.AbsolutePosition
            ' Scans the remaining records and sets lSectionCount to the last scanned index that
            ' mbCheckSectionPageDisplay accepts for its section. The recordset position is
            ' restored afterwards so MoveNext continues correctly.
            For lCnt = lLastPosX To rsSections.RecordCount
              rsSections.AbsolutePosition = lCnt - 1
              If oMain.mbCheckSectionPageDisplay(oClientInfo, rsSections.Item("MemberID").lValue, sFormID, rsSections.Item("PageDisplayParams").sValue) Then
                lSectionCount = lCnt
              End If
            Next
            rsSections.AbsolutePosition = lLastPosX
          End If
        End If
        ' Before the section counted as last, a filler row is inserted (unless gbHideTr100 is set)
        ' so that this last section sits at the bottom of the page.
        If lSectionIdx = lSectionCount Then
          'diese Row dient nur als Mindesthöhe für die Footerrow!!!
          If Not oMain.gbHideTr100 Then
            Dim sTr100Height As String = "100%"
            ' The IEPDF11MaxRow flag shrinks the filler to 1px for a single use, because it is
            ' cleared right after. IE11 spreadsheet mode uses "*" instead.
            If oClientInfo.oSessionCache.glGetValue("AspPrint", "Mode", "IEPDF11MaxRow", 0) = -1 Then
              sTr100Height = "1px"
            ElseIf sSpreadSheetModeIE11 Then
              sTr100Height = "*"
            End If
            oClientInfo.oSessionCache.gbClearValue("AspPrint", "Mode", "IEPDF11MaxRow")
            sContent &= "<TR height='" & sTr100Height & "'><TD width='*'>&nbsp;</TD></TR>"
          End If
        End If
        ' The footer comments mark a type-5 section only when it is the one counted as last.
        If iType = 5 And lSectionIdx = lSectionCount Then sContent &= "<!--  ######## Footer Row ####### -->"

        If sSpreadSheetModeIE11 Then
          sContent &= "<tr height='1px'><td>"
        Else
          sContent &= "<tr><td>"
        End If
        sContent &= oMain.gsGetSectionHTML(oClientInfo, rsSections.Item("MemberID").lValue, sFormID, sIsPreview) & "</td></tr>"

        If iType = 5 And lSectionIdx = lSectionCount Then sContent &= "<!--  ######## End Footer ####### -->"

        rsSections.MoveNext()
      End While
      'Maximal pages errechnen
      Dim lCntPgs As Integer = 0
      ' Pages are counted by occurrences of the "Open Main Table" marker found from position 21
      ' onward, plus one for the first page. Example: markers at positions 500 and 900 give 3
      ' pages.
      Dim lThisPage As Integer = 1
      Dim lLenContent As Integer = Len(sContent)
      While lThisPage <> 0 And lThisPage < lLenContent
        lThisPage = InStr(lThisPage + 20, sContent, "<!--  ######## Open Main Table ####### -->", True)
        If lThisPage <> 0 Then
          lCntPgs = lCntPgs + 1
        End If
      End While
      lCntPgs = lCntPgs + 1
      ' Every $MAXPAGES$ placeholder in the section HTML receives the computed page count.
      sContent = Replace(sContent, "$MAXPAGES$", lCntPgs, True)

      ' With PageDisplayParams "1", everything from the first marker after position 11 is cut off,
      ' keeping only the first page. PageCount is then reported as 0.
      If sPageDisplayParams = "1" Then
        lCntPgs = 0
        lThisPage = 1
        lLenContent = Len(sContent)
        lThisPage = InStr(lThisPage + 10, sContent, "<!--  ######## Open Main Table ####### -->", True)
        If lThisPage > 1 Then
          sContent = Left(sContent, lThisPage - 1)
        End If
      End If

      ' With ">1", a single-page document is emptied, and the first "page-break-after:always;" (24
      ' characters) is removed.
      If sPageDisplayParams = ">1" Then
        If lCntPgs = 1 Then
          sContent = ""
        End If
        lThisPage = InStr(1, sContent, "page-break-after:always;", True)
        If lThisPage > 1 Then
          sContent = Left(sContent, lThisPage - 1) & Mid(sContent, lThisPage + 24)
        End If
      End If

      oFSReturn.bAppend(sContent)

      ' The last row holds the bottom margin as its height; it is 1px tall in IE11 spreadsheet
      ' mode.
      If sSpreadSheetModeIE11 Then
        oFSReturn.bAppend("<TR id='BottomMargin0' height='1px'>")
      Else
        oFSReturn.bAppend("<TR id='BottomMargin0'>")
      End If

      oFSReturn.bAppend("<TD style='height:" & sMarginBottom & "'></TD>")
      oFSReturn.bAppend("</TR>")
      oFSReturn.bAppend("</table>")
      oFSReturn.bAppend("<!--  ######## Close Main Table ####### -->" & StringFunctions.vbCrLf)
      oFSReturn.bAppend("</TD>")
      oFSReturn.bAppend("</tr>")
      oFSReturn.bAppend("</table>")
      oFSReturn.bAppend("</body>")

      ' The zero-size object element is emitted only outside PDF mode.
      If Not oClientInfo.oSessionCache.glGetValue("AspPrint", "Mode", "Pdf", 0) = -1 Then
        oFSReturn.bAppend("<object ID='WebBrowser1' NAME='WebBrowser1' WIDTH=0 HEIGHT=0 CLASSID='CLSID:8856F961-340A-11D0-A96B-00C04FD705A2'>")
        oFSReturn.bAppend("</object>")
      End If
      oFSReturn.bAppend("</html>")
      gfsGetOrderHTML = oFSReturn
      Try
        'Bei PrintSoftwareProviders können die Rohdaten bearbeitet werden!
        oDynO = New DynamicObject
        oDynO.Prop("OrderID") = sOrderID
        oDynO.Prop("FormID") = sFormID
        oDynO.Prop("PageHTML") = oFSReturn.sString
        oDynO.Prop("DataSourceType") = sCurrType
        oDynO.Prop("Preview") = gsCStr(bPreview)
        oDynO.Prop("ServerPrint") = "-1"
        oDynO.Prop("PageCount") = lCntPgs
        ' The Print before-event may rewrite the whole page through PageHTML, and the returned
        ' text replaces the built HTML.
        SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Order", "Print", sOrderID, oDynO)
        oFSReturn.bClear()
        oFSReturn.bAppend(oDynO.sProp("PageHTML"))
        gfsGetOrderHTML = oFSReturn
        ' The after-event is raised for "SalesOrder" and for "Order" regardless of the document
        ' type.
        SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrder", "Print", sOrderID, oDynO)
        SysEvents.gbRaiseAfterEventObject(oClientInfo, "Order", "Print", sOrderID, oDynO)
        oDynO = Nothing
      Catch ex As System.Exception
      End Try

    Catch ex As System.Exception
      ' Errors are only logged. The return value stays whatever was assigned before the failure,
      ' Nothing if no HTML was assigned yet.
      oClientInfo.LogSysEvent("gfsGetOrderHTML" & StringFunctions.vbCrLf() & ex.Message)
    End Try

  End Function

End Class
