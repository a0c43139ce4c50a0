' Builds the HTML table for one print-form section (a "member") by walking its design rows from
' tdPrintFormsMemberContent and rendering each through msGetHtmlRow. Most branches are chosen by
' the member type: 4/5 print every row once, 99 repeats the design rows for each order position,
' 100 repeats them for each tax line, and any other type prints rows once with a height filler.
' While rendering, the code tracks page height in shared fields (mnCurrPageSize, mnPageCounter,
' cOrderPosPageSum, cCarrierLast) and inserts page breaks through msGetPageBreak. mcGetCarrier
' totals position amounts for carry-over values, and mbCheckDataCodeInDesign tells whether a data
' code occurs in the design rows up to a given row.
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.IRptInterface
Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.Sales.Orders
Imports dorrador.BusinessTasks.Purchase.Orders
Imports dorrador.BusinessTasks.SalesAndPurchase

Partial Public Class DataFunctions

#Region " Data "

    ' Addition for VB 3.1  schnell auf Datasource schlaten!!! (nicht rsgetdbrecords... benutzen)

#End Region

#Region " Shared Propertys "

#End Region

#Region " Methods "

    ' Max. Maximaler Strings je Section

    ' Max. Höhe bray. Feldercontent bei Auslaöufen des gespeicherten Strings aufaddi.

#End Region

    ''' <summary>
    ''' Returns the finished section markup, or an empty string when mbCheckSectionPageDisplay
    ''' rejects the section. Any data source mode other than Objects is handed to
    ''' gsGetSectionHTMLRs. The page and carrier state it updates stays in shared fields, so
    ''' sections rendered afterwards continue from the page height and page count this call leaves
    ''' behind.
    ''' </summary>
    Public Function gsGetSectionHTML( _
        ByVal oClientInfo As ClientInfo, _
        ByVal nMemberID As Integer, _
        ByVal sFormID As String, _
        ByVal sPreview As String) As String

        Dim dPageSizeBefore As Double
        Dim dPageSizeAfter As Double
        Dim dBrowserRowHeight As Double
        Dim bShowInsertPB As Boolean
        Dim rs As Recordset
        Dim sSQL As String
        Dim lTax As Integer
        Dim sWhere As String
        Dim oHTML As New FastString
        Dim lPosType As Integer
        Dim sRow As String
        Dim bAllowPB As Boolean
        Dim lPosNo As Integer
        Dim lDesignRow As Integer
        Dim lMemberTypeID As Integer
        Dim cPageSumBefore As Decimal
        Dim lPBCounter As Integer = 0

        Try
            ' The start time feeds the Timer value printed in the debug rows of the positions
            ' branch.
            dtDebugStartTime = DateTime.Now
            mbIsPreview = gbCBool(sPreview)
            mlCurrFormID = glCInt(sFormID)
            If Not mbCheckSectionPageDisplay(oClientInfo, nMemberID, sFormID, "") Then Return ""
            If Not mbInitState Then mbInitGlobals(oClientInfo, nMemberID, sFormID, sPreview)
            ' Only the Objects mode continues below, where it reads the loaded sales or purchase
            ' order objects instead of recordsets.
            If glDataSourceMode <> wfDesignModeEnum.Objects Then Return gsGetSectionHTMLRs(oClientInfo, nMemberID, sFormID, sPreview)
            If Not mbInitState Then mbInitGlobals(oClientInfo, nMemberID, sFormID, sPreview)

            ' The member type comes from the cached system data source and selects the rendering
            ' branch in the Select Case below.
            lMemberTypeID = glCInt(gsGetDBValueCache(oClientInfo, "MemberTypeID", "tdPrintFormMembers", "MemberID=" & gsCStr(nMemberID), "", wfEnumDataSources.wfDataSourceSystem))
            mnMemberTypeID = lMemberTypeID
            msCurrMemberID = gsCStr(nMemberID)
            lPosNo = 0
            mbPageBreak = False

            sWhere = "MemberID=" & gsCStr(nMemberID)
            ' GROUP BY yields each design row number once, in ascending order, however many cells
            ' that row holds; the branches below move through this recordset by position.
            sSQL = "SELECT Row FROM tdPrintFormsMemberContent  WHERE " & sWhere & " GROUP BY Row  ORDER BY Row "
            rs = grsGetDBRecordsetDirect(oClientInfo, sSQL)

            Dim sStyle As String
            ' Old Internet Explorer gets the font family and size strings joined as they are,
            ' while other browsers get them through msAddStyleText.
            Dim bOldIE As Boolean = Sys.Main.Tools.gbIsIE(oClientInfo) AndAlso Not Sys.Main.Tools.gbIsIENew(oClientInfo)
            If bOldIE Then
                sStyle = msFormFontFamily & msFormSTDFontSize
            Else
                sStyle = ToolFunctions.msAddStyleText(msFormFontFamily, msFormSTDFontSize)
            End If
            oHTML.bAppend(vbCrLf & "<TABLE " & IIf(mbCustomDebug, " BORDER ", "") & sStyle & " 1border height='100%' width='100%' CELLSPACING='0' CELLPADDING='0' >" & vbCrLf)

            ' When empty rows are clipped, mnAddToCurrPageHeight is called with False in the
            ' positions branch, which is the only place this flag is used.
            Dim bClipEmptyRows As Boolean = GeneralProperties.gbGetGeneralPropertyCache(oClientInfo, "FormPrintClipEmptyRows", 0)
            Dim lPosCountNoDel As Integer
            Dim lLastIndex As Integer
            Dim oSalesPos As SalesOrderPos
            Dim oPurchasePos As PurchaseOrderPos
            Dim dNewPageHeight As Double
            Dim dMaxOffset As Double
            Dim lNextPos As Integer
            Dim sHTML As String

            Select Case lMemberTypeID
                Case 4, 5
                    Do While Not rs.EOF
                        mdCalculatedMaxOffsetHeight = 0
                        ' The offset height is reset before each row so that each row's
                        ' measurement starts from zero.
                        sRow = msGetHtmlRow(oClientInfo, nMemberID, rs.Fields("Row").lValue)
                        oHTML.bAppend(vbCrLf & sRow & vbCrLf)
                        rs.MoveNext()
                    Loop
                    rs.Close()
                    mdCalculatedMaxOffsetHeight = 0

                Case 99
                    ' Design row 1 is the position table header; it is rendered once here and kept
                    ' in msPosTableHeader so it can later be stripped or repeated after page
                    ' breaks.
                    sRow = msGetHtmlRow(oClientInfo, nMemberID, 1)
                    oHTML.bAppend(sRow & vbCrLf)
                    msPosTableHeader = sRow
                    ' Moves past the header record so that the position loop starts at the second
                    ' design row.
                    rs.MoveNext()
                    bAllowPB = True
                    mbDisplayCarrier = True
                    mbPriceSFound = True
                    mlLastPBType = 0

                    ' Counting only undeleted positions lets the loop recognise the last printed
                    ' position by comparing lPosNo with this count. Example: five positions with
                    ' one deleted gives 4, and the fourth printed position is treated as the last.
                    lPosCountNoDel = 0
                    If lOrderDataType = wfEnOderDataType.Sales Then
                        For Each oSalesPos In oSalesOrder.Positions
                            If oSalesPos.oMember.lProp("PosDeleted", 0) = 0 Then lPosCountNoDel = lPosCountNoDel + 1
                        Next
                    ElseIf lOrderDataType = wfEnOderDataType.Purchase Then
                        For Each oPurchasePos In oPurchaseOrder.Positions
                            If oPurchasePos.oMember.lProp("PosDeleted", 0) = 0 Then lPosCountNoDel = lPosCountNoDel + 1
                        Next
                    End If
                    Debug.Print("lOrderPosCount (without del-pos):" & lPosCountNoDel)

                    mbCheckCustomReorder(oClientInfo, nMemberID)
                    ' The upper bound uses lOrderPosCount, which includes deleted positions; those
                    ' positions are skipped inside the loop.
                    lLastIndex = lOrderPosCount - 1

                    For lOrderPosCounter = 0 To lLastIndex
                        mbPositionsRunning = True
                        lPBCounter = 0
                        If lOrderDataType = wfEnOderDataType.Sales Then
                            oCurrOrderPos = oSalesOrder.Positions.oItem(lOrderPosCounter).oMember
                        Else
                            oCurrOrderPos = oPurchaseOrder.Positions.get_oItem(lOrderPosCounter).oMember
                            ' For purchase positions, IsResourceList is set from the
                            ' ExternalProduction flag of the product/supplier pair before any row
                            ' is rendered, so design rows can read it.
                            oCurrOrderPos.Prop("IsResourceList") = glGetDBValue(oClientInfo, "ExternalProduction", "tdProductSuppliers", "ProductID=" & oCurrOrderPos.lProp("ProductID", 0) & " AND SupplierID=" & oPurchaseOrder.oMember.lProp("SupplierID", 0), 0, wfEnumDataSources.wfDataSourceSystem)
                        End If

                        If oCurrOrderPos.lProp("PosDeleted", 0) = 0 Then
                            lPosType = oCurrOrderPos.lProp("PosType", 0)
                            lPosNo = lPosNo + 1
                            ' Only position types 1 and 2 add to the running page sum (price plus
                            ' discount); cPageSumBefore keeps the value from before this position.
                            If lPosType = 1 Or lPosType = 2 Then
                                cPageSumBefore = cOrderPosPageSum
                                cOrderPosPageSum = cOrderPosPageSum + oCurrOrderPos.cProp("PriceS", 0) + oCurrOrderPos.cProp("DiscountS", 0)
                            End If

                            lDesignRow = 0
                            Do While Not rs.EOF
                                lDesignRow = lDesignRow + 1
                                ' The header record is skipped, so design rows are counted from
                                ' the second record on and the last one has number RecordCount -
                                ' 1. Example: 4 records (header plus 3 rows) give lDesignRow 1 to
                                ' 3, and row 3 is the last.
                                mbLastPosDesignRow = (lDesignRow = rs.RecordCount - 1)
                                If lPosNo = lPosCountNoDel Then
                                    If mbLastPosDesignRow Then mbLastPosition = True
                                    If mbLastPosDesignRow And Not (mlLastPBType = 1) Then mbDisplayCarrier = False
                                Else
                                    mbDisplayCarrier = True
                                End If
                                mbDisplayCarrier = False

                                ' Type 6 positions print no rows; they force a page break.
                                ' bAllowPB lets only one break through until a normal row has been
                                ' rendered again, so consecutive type 6 positions, or several
                                ' design rows of one, do not produce empty pages.
                                If lPosType = 6 Then
                                    If bAllowPB Then
                                        mbDisplayCarrier = True
                                        ' The carry-over for a forced break totals positions up to
                                        ' the previous index, since the break position itself has
                                        ' no amount.
                                        cCarrierLast = mcGetCarrier(oClientInfo, lOrderPosCounter - 1, True)
                                        mnCurrPageSize = 0
                                        bAllowPB = False
                                        mbPageBreak = True
                                        ' The header is repeated on the new page only if printed
                                        ' positions still follow.
                                        mbRepeatPosTableHeader = lPosNo < lPosCountNoDel
                                        oHTML.bAppend(msGetPageBreak(oClientInfo, nMemberID, sFormID, sPreview, True))
                                        mnPageCounter = mnPageCounter + 1
                                    End If
                                Else
                                    bAllowPB = True
                                    mbRepeatPosTableHeader = False
                                    sRow = ""
                                    dPageSizeBefore = mnCurrPageSize
                                    sRow = sRow & vbCrLf & msGetHtmlRow(oClientInfo, nMemberID, rs.Fields("Row").lValue)

                                    dNewPageHeight = 0
                                    dMaxOffset = 0
                                    ' The measured maximum field offset of the row just rendered
                                    ' is added to the page height; the offset and text-length
                                    ' trackers are then reset for the next row.
                                    dNewPageHeight = mnAddToCurrPageHeight(gsCStr(mdCalculatedMaxOffsetHeight), Not bClipEmptyRows)
                                    dMaxOffset = mdCalculatedMaxOffsetHeight
                                    mdCalculatedMaxOffsetHeight = 0
                                    mnMaxTextLen = 0

                                    If mbDebug Then
                                        ts = DateTime.Now.Subtract(dtDebugStartTime)
                                        sRow = sRow & "<TR height=0><TD height=0 style='font-size:6pt' colspan=10><b> PageHeight:" & DataTypeFunctions.gsFormatNumber(mnCurrPageSize, 2) & _
                                            " / MaxFeld-Offset:" & dMaxOffset & _
                                            " / NewPageHeight:" & dNewPageHeight & _
                                            " / MaxColWidth:" & DataTypeFunctions.gsFormatNumber(mnMaxTextLenColWidth, 2) & _
                                            " / MinRowHeight:" & mdMinRowHeight & _
                                            " / CharWidth:" & gsCStr(nCharWith) & _
                                            " / Carrier, CurrOrderSum:" & gsFormatNumber(cCarrierLast, 2) & "," & gsFormatNumber(gcCCur(cOrderPosPageSum), 2) & _
                                            " / CurrPage:" & gsCStr(mnPageCounter) & _
                                            " / Timer:" & gsCStr(ts.Seconds & "," & ts.Milliseconds & "s") & _
                                            " / PriceS_found:" & gsCStr(mbCheckDataCodeInDesign(oClientInfo, nMemberID, lDesignRow, "PriceS")) & _
                                            " / BrowserRowHeight:" & dBrowserRowHeight & "</b></TD><TR>"
                                    End If

                                    ' Preview buttons appear once per position, after its last
                                    ' design row. The button inserts a page break unless the next
                                    ' undeleted position is already a type 6 break, in which case
                                    ' it removes that break.
                                    If bMakePreviewPBButtons And mbLastPosDesignRow Then
                                        lNextPos = lOrderPosCounter + 1
                                        If lOrderPosCounter < lLastIndex Then
                                            If lOrderDataType = wfEnOderDataType.Sales Then
                                                ' Skips positions flagged PosDeleted = -1, but stops
                                                ' at lLastIndex so the lookup never passes the end
                                                ' of the list.
                                                Do Until lNextPos = lLastIndex
                                                    If Not (oSalesOrder.Positions.oItem(lNextPos).oMember.lProp("PosDeleted", 0) = -1) Then Exit Do
                                                    lNextPos = lNextPos + 1
                                                Loop
                                                bShowInsertPB = Not (oSalesOrder.Positions.oItem(lNextPos).oMember.lProp("PosType", 0) = 6)
                                                bShowInsertPB = bShowInsertPB Or oSalesOrder.Positions.oItem(lNextPos).oMember.lProp("PosDeleted", 0) = -1
                                            Else
                                                Do Until lNextPos = lLastIndex
                                                    If Not (oPurchaseOrder.Positions.get_oItem(lNextPos).oMember.lProp("PosDeleted", 0) = -1) Then Exit Do
                                                    lNextPos = lNextPos + 1
                                                Loop
                                                bShowInsertPB = Not (oPurchaseOrder.Positions.get_oItem(lNextPos).oMember.lProp("PosType", 0) = 6)
                                                bShowInsertPB = bShowInsertPB Or oPurchaseOrder.Positions.get_oItem(lNextPos).oMember.lProp("PosDeleted", 0) = -1
                                            End If
                                        Else
                                            ' After the last position there is no following break
                                            ' to remove, so the insert button is always offered.
                                            If lOrderPosCounter = lLastIndex Then bShowInsertPB = True
                                        End If

                                        If bShowInsertPB Then
                                            sRow = sRow & "<TR height=0><TD height=0  colspan=10><BUTTON 1style='height:16px' id='cmdInsertPBAfterPos_" & lOrderPosCounter & _
                                                "' onclick=""try{mAddOrderPageBreak(" & oCurrOrderPos.lProp("OrderPosID", 0) & "," & oCurrOrderPos.lProp("OrderID", 0) & ",'" & gsDataSourceType & _
                                                "')}catch(e){};"" ><FONT style='font-size:12px'>" & Dictionary.gsTranslate(oClientInfo, "Seitenumbruch einfügen") & "</FONT></BUTTON></TD><TR>"
                                        Else
                                            sRow = sRow & "<TR height=0><TD height=0  colspan=10><BUTTON  1style='height:16px' id='cmdDelPBAfterPos_" & lOrderPosCounter & _
                                                "' onclick=""try{mDelOrderPageBreak(" & oCurrOrderPos.lProp("OrderPosID", 0) & "," & oCurrOrderPos.lProp("OrderID", 0) & ",'" & gsDataSourceType & _
                                                "')}catch(e){};"" ><FONT style='font-size:12px'>" & Dictionary.gsTranslate(oClientInfo, "Seitenumbruch entfernen") & "</FONT></BUTTON></TD><TR>"
                                        End If
                                    End If

                                    dPageSizeAfter = mnCurrPageSize
                                    Debug.Print("mbLastPosition=" & mbLastPosition & ",mbLastPosDesignRow=" & mbLastPosDesignRow)

                                    ' A break is needed when mbCheckPageBreak reports overflow or
                                    ' when the previous pass asked to repeat the last design row.
                                    If mbCheckPageBreak(sFormID, lMemberTypeID) Or mbRepeatLastDesignRow Then
                                        ' With VB precedence this reads (Not last position) Or
                                        ' (last position And Not last design row), so the header
                                        ' is repeated unless the final row of the final position
                                        ' has been reached.
                                        mbRepeatPosTableHeader = Not mbLastPosition Or Not mbLastPosDesignRow And mbLastPosition
                                        ' Breaks before the current row unless the row is being
                                        ' repeated. That happens when printed positions still
                                        ' follow, or when the last position already reaches the
                                        ' form height minus the current footer height.
                                        If Not mbRepeatLastDesignRow And (Not mbLastPosition Or dPageSizeAfter >= myVal(msFormHeight) - mnGetCurrFooterHeight(sFormID)) Then
                                            ' Looks at the design rows before this one (Row - 1).
                                            ' If they show PriceS, the carry-over includes this
                                            ' position; otherwise it stops at the previous
                                            ' position.
                                            If mbCheckDataCodeInDesign(oClientInfo, nMemberID, rs("Row").lValue - 1, "PriceS") Then
                                                cCarrierLast = mcGetCarrier(oClientInfo, lOrderPosCounter, True)
                                                If Not mbCheckDataCodeInDesign(oClientInfo, nMemberID, rs("Row").lValue - 1, "DiscountS") Then
                                                    ' If the earlier rows show the price but not the
                                                    ' discount, this position's discount is removed from
                                                    ' the carry-over.
                                                    cCarrierLast = cCarrierLast - oCurrOrderPos.cProp("DiscountS", 0)
                                                End If
                                            Else
                                                cCarrierLast = mcGetCarrier(oClientInfo, lOrderPosCounter - 1, True)
                                            End If
                                            mbRepeatPosTableHeader = True
                                            If mbDebug Then sRow = "<TR height=0><TD height=0 style='font-size:6pt' colspan=8><b>PB >before< next pos</b></TD><TR>" & sRow
                                            mbDisplayCarrier = True
                                            ' When the very first row of the first position
                                            ' already breaks, the header rendered before it would
                                            ' stand alone, so it is removed from the HTML built so
                                            ' far.
                                            If lPosNo = 1 And lDesignRow = 1 Then
                                                sHTML = ""
                                                sHTML = oHTML.sString
                                                oHTML.bClear()
                                                oHTML.bAppend(Replace(sHTML, msPosTableHeader, "", True))
                                            End If
                                            sRow = msGetPageBreak(oClientInfo, nMemberID, sFormID, sPreview) & sRow
                                            Debug.Print("Pagebreak >vor< letzter Pos")
                                            mlLastPBType = 1
                                            mnPageCounter = mnPageCounter + 1
                                            ' The new page starts with the row that moved to it.
                                            ' Example: before 700, after 730, start height 50,
                                            ' first-page start 0 gives 80.
                                            mnCurrPageSize = dPageSizeAfter - dPageSizeBefore + mnGetPageStartHeight(sFormID, True) + mdFirstPageStartHeight
                                        Else
                                            ' Breaking after the row checks the design rows up to
                                            ' and including the current one for PriceS and
                                            ' DiscountS, because this row is already on the old
                                            ' page.
                                            If mbCheckDataCodeInDesign(oClientInfo, nMemberID, rs("Row").lValue, "PriceS") Then
                                                cCarrierLast = mcGetCarrier(oClientInfo, lOrderPosCounter, True)
                                                If Not mbCheckDataCodeInDesign(oClientInfo, nMemberID, rs("Row").lValue, "DiscountS") Then
                                                    cCarrierLast = cCarrierLast - oCurrOrderPos.cProp("DiscountS", 0)
                                                End If
                                            Else
                                                cCarrierLast = mcGetCarrier(oClientInfo, lOrderPosCounter - 1, True)
                                            End If
                                            ' The page sum restarts from zero, since everything so
                                            ' far ends on the old page.
                                            cOrderPosPageSum = 0
                                            If mbDebug Then sRow = "<TR height=0><TD height=0 style='font-size:6pt' colspan=8><b>PB >after< next pos</b></TD><TR>" & sRow
                                            If mbRepeatLastDesignRow Then mbRepeatPosTableHeader = True
                                            mbDisplayCarrier = True
                                            sRow = sRow & msGetPageBreak(oClientInfo, nMemberID, sFormID, sPreview)
                                            Debug.Print("Pagebreak >nach< letzter Pos")
                                            mlLastPBType = 2
                                            mnPageCounter = mnPageCounter + 1
                                            lPBCounter = lPBCounter + 1
                                            ' Once more than 100 breaks have been emitted for one
                                            ' position, the table is closed and the partial HTML
                                            ' is returned.
                                            If lPBCounter > 100 Then
                                                rs.Close()
                                                oHTML.bAppend("</TABLE>")
                                                Return oHTML.sString
                                            End If
                                            ' The new page begins empty at the page start height,
                                            ' since nothing carried over to it.
                                            mnCurrPageSize = mnGetPageStartHeight(sFormID, True)
                                        End If
                                    Else
                                        mbDisplayCarrier = False
                                    End If

                                    oHTML.bAppend(vbCrLf & sRow & vbCrLf)
                                End If

                                ' When mbRepeatLastDesignRow is set, the cursor stays put, so the
                                ' same design row is rendered again on the next pass; the flag is
                                ' cleared right after.
                                If Not mbRepeatLastDesignRow Then rs.MoveNext()
                                mbInRepeatLastDesignRow = mbRepeatLastDesignRow
                                mbRepeatLastDesignRow = False
                                mbPriceSFound = False
                            Loop
                            mbLastPosDesignRow = False
                            ' Rewinds and skips the header record again so the next position
                            ' starts at design row 2.
                            rs.MoveFirst()
                            rs.MoveNext()
                            lDesignRow = 0
                        End If
                        If lOrderPosCounter = lLastIndex Then Exit For
                    Next
                    mbPositionsRunning = False
                    rs.Close()

                Case 100
                    mbDisplayCarrier = False
                    ' When this property is set, the tax block is dropped only if every tax value
                    ' is zero; one nonzero tax re-enables it.
                    Dim bDontShowTaxes As Boolean = GeneralProperties.gbGetGeneralProperty(oClientInfo, "OrderPrintDontShowTaxesIfNull", False, 0, 0)
                    Select Case lOrderDataType
                        Case wfEnOderDataType.Sales
                            If bDontShowTaxes Then
                                For lTax = 0 To oSalesOrder.Taxes.lCount() - 1
                                    If oSalesOrder.Taxes.oItem(lTax).cTaxValue <> 0 Then
                                        bDontShowTaxes = False
                                        Exit For
                                    End If
                                Next
                            End If
                            If Not bDontShowTaxes Then
                                For lTax = 0 To oSalesOrder.Taxes.lCount() - 1
                                    ' oCurrSalesTax exposes the current tax line to msGetHtmlRow,
                                    ' and all design rows are rendered once per tax line.
                                    oCurrSalesTax = oSalesOrder.Taxes.oItem(lTax)
                                    ' With a nonzero PriceType the tax base is reduced by the tax
                                    ' value. Example: base 119 and tax 19 give 100.
                                    If oSalesOrder.oMember.lProp("PriceType", 0) <> 0 Then
                                        oCurrSalesTax.cTaxBase = oCurrSalesTax.cTaxBase - oCurrSalesTax.cTaxValue
                                    End If
                                    Do While Not rs.EOF
                                        oHTML.bAppend(vbCrLf & msGetHtmlRow(oClientInfo, nMemberID, rs.Fields("Row").lValue) & vbCrLf)
                                        rs.MoveNext()
                                    Loop
                                    ' Rewinds the design rows so the next tax line renders all of
                                    ' them again.
                                    rs.MoveFirst()
                                Next
                            End If
                        Case wfEnOderDataType.Purchase
                            If bDontShowTaxes Then
                                For lTax = 0 To oPurchaseOrder.Taxes.lCount() - 1
                                    If oPurchaseOrder.Taxes.Item(lTax).cTaxValue <> 0 Then
                                        bDontShowTaxes = False
                                        Exit For
                                    End If
                                Next
                            End If
                            If Not bDontShowTaxes Then
                                For lTax = 0 To oPurchaseOrder.Taxes.lCount() - 1
                                    ' oCurrPurchaseTax plays the same role for purchase orders as
                                    ' oCurrSalesTax does for sales orders.
                                    oCurrPurchaseTax = oPurchaseOrder.Taxes.Item(lTax)
                                    If oPurchaseOrder.oMember.lProp("PriceType", 0) <> 0 Then
                                        oCurrPurchaseTax.cTaxBase = oCurrPurchaseTax.cTaxBase - oCurrPurchaseTax.cTaxValue
                                    End If
                                    Do While Not rs.EOF
                                        oHTML.bAppend(vbCrLf & msGetHtmlRow(oClientInfo, nMemberID, rs.Fields("Row").lValue) & vbCrLf)
                                        rs.MoveNext()
                                    Loop
                                    rs.MoveFirst()
                                Next
                            End If
                    End Select
                    rs.Close()

                Case Else
                    Do While Not rs.EOF
                        sRow = msGetHtmlRow(oClientInfo, nMemberID, rs.Fields("Row").lValue)
                        ' The match is binary, so only the exact uppercase marker triggers it. The
                        ' rendered row is replaced by markup that closes the inner table, adds a
                        ' filler row taking the remaining height, and opens a new inner table.
                        If InStr(1, sRow, "HEIGHT:MAX", False) > 0 Then
                            sRow = "</Table></td></tr>"
                            ' In the IEPDF11 session mode the filler uses '*' height, and
                            ' IEPDF11MaxRow is recorded in the session cache.
                            If oClientInfo.oSessionCache.glGetValue("AspPrint", "Mode", "IEPDF11", 0) = -1 Then
                                sRow = sRow & "<TR height='*'><TD width='*'>&nbsp;</TD></TR><tr height='1px'>"
                                oClientInfo.oSessionCache.gbSetValue("AspPrint", "Mode", "IEPDF11MaxRow", -1)
                            Else
                                sRow = sRow & "<TR height=100%><TD width='*'>&nbsp;</TD></TR><tr>"
                            End If
                            sRow = sRow & "<td><Table height='100%' width='100%' CELLSPACING='0' CELLPADDING='0' " & msFormSTDFontSize & ">"
                        End If

                        If mbDebug Then
                            sRow = sRow & "<TR height=0><TD height=0 style='font-size:6pt' colspan=8><b> Höhe bisher:" & DataTypeFunctions.gsFormatNumber(mnCurrPageSize, 2) & _
                                " + MaxFeld-Offset:" & DataTypeFunctions.gsFormatNumber(mdCalculatedMaxOffsetHeight, 2) & _
                                " / Breite-MaxSpalte:" & DataTypeFunctions.gsFormatNumber(mnMaxTextLenColWidth, 2) & _
                                " / Char-width:" & gsCStr(nCharWith) & "</b></TD><TR>"
                        End If

                        ' Here the height is always added with True, whatever the clip-empty-rows
                        ' setting.
                        mnAddToCurrPageHeight(gsCStr(mdCalculatedMaxOffsetHeight), True)
                        mdCalculatedMaxOffsetHeight = 0
                        mnMaxTextLen = 0

                        ' When mbRepeatLastHeaderDesignRow is set, the cursor stays on the row and
                        ' a page break is appended after it, so the row prints again on the next
                        ' page.
                        If Not mbRepeatLastHeaderDesignRow Then rs.MoveNext()
                        If mbRepeatLastHeaderDesignRow Then
                            If mbDebug Then sRow = "<TR height=0><TD height=0 style='font-size:6pt' colspan=8><b>PB >before< next pos</b></TD><TR>" & sRow
                            mbRepeatLastHeaderDesignRow = False
                            sRow = sRow & msGetPageBreak(oClientInfo, nMemberID, sFormID, sPreview)
                            mlLastPBType = 1
                            mnPageCounter = mnPageCounter + 1
                            mnCurrPageSize = dPageSizeAfter - dPageSizeBefore + mnGetPageStartHeight(sFormID, True) + mdFirstPageStartHeight
                        End If
                        mbRepeatLastHeaderDesignRow = False
                        oHTML.bAppend(vbCrLf & sRow & vbCrLf)
                    Loop
                    rs.Close()
            End Select

            oHTML.bAppend("</TABLE>")
            ' The finished HTML of a type 4 member is kept in msPageHeader.
            If lMemberTypeID = 4 Then msPageHeader = oHTML.sString
            Return oHTML.sString

        Catch exx As Exception
            ' The error is logged with the member ID and then rethrown, so callers still see the
            ' failure.
            moClientInfo.LogSysEvent("Error in gsGetSectionHTML(MemberID):" & gsCStr(nMemberID) & vbCrLf & exx.Message)
            Throw exx
        End Try
    End Function

    ''' <summary>
    ''' Returns True when any cell of the member in rows 1 to nRow contains sFind in its ActionText.
    ''' The match is binary, so it is case-sensitive. On any error it logs the error and returns
    ''' False.
    ''' </summary>
    Private Function mbCheckDataCodeInDesign( _
        ByRef oClientInfo As ClientInfo, _
        ByVal nMemberId As Integer, _
        ByVal nRow As Integer, _
        ByVal sFind As String) As Boolean
        Try
            Dim rs As Recordset
            Dim sSQL As String
            Dim sWhere As String = "MemberID=" & gsCStr(nMemberId) & " AND Row<=" & gsCStr(nRow)
            sSQL = "SELECT * FROM tdPrintFormsMemberContent " & _
              " WHERE    " & sWhere & _
              " ORDER BY Col "
            rs = grsGetDBRecordsetDirect(oClientInfo, sSQL)
            While Not rs.EOF
                If InStr(1, rs("ActionText").sValue, sFind, False) > 0 Then
                    mbCheckDataCodeInDesign = True
                    Exit While
                End If
                rs.MoveNext()
            End While
            rs.Close()
        Catch exx As Exception
            moClientInfo.LogSysEvent("Error in mbCheckDataCodeInDesign:" & vbCrLf & exx.Message)
        End Try
    End Function

    ''' <summary>
    ''' Totals undeleted positions from index 0 to lIndex: types 1 and 2 add PriceS, plus DiscountS
    ''' when bWithDiscount is set, and type 5 always adds DiscountS. A negative index returns 0.
    ''' Example: type 1 with price 100 and discount -10, then type 5 with discount -5, gives 85 at
    ''' index 1.
    ''' </summary>
    Private Function mcGetCarrier( _
      ByVal oClientInfo As ClientInfo, _
      ByVal lIndex As Integer, _
      Optional ByVal bWithDiscount As Boolean = True _
    ) As Decimal

        Dim lCount As Integer
        Dim lPosType As Integer

        mcGetCarrier = 0
        If lIndex < 0 Then
            mcGetCarrier = 0
            Exit Function
        End If
        If lOrderDataType = wfEnOderDataType.Sales Then

            For lCount = 0 To lIndex
                If oSalesOrder.Positions.oItem(lCount).oMember.lProp("PosDeleted", 0) = 0 Then
                    lPosType = oSalesOrder.Positions.oItem(lCount).oMember.lProp("PosType", 0)
                    If lPosType = 1 Or lPosType = 2 Then
                        mcGetCarrier = mcGetCarrier + oSalesOrder.Positions.oItem(lCount).oMember.cProp("PriceS", 0)
                        If bWithDiscount Then
                            mcGetCarrier = mcGetCarrier + oSalesOrder.Positions.oItem(lCount).oMember.cProp("DiscountS", 0)
                        End If
                    End If
                    If lPosType = 5 Then
                        mcGetCarrier = mcGetCarrier + oSalesOrder.Positions.oItem(lCount).oMember.cProp("DiscountS", 0)
                    End If
                End If
            Next
        ElseIf lOrderDataType = wfEnOderDataType.Purchase Then

            For lCount = 0 To lIndex
                If oPurchaseOrder.Positions.get_oItem(lCount).oMember.lProp("PosDeleted", 0) = 0 Then
                    lPosType = oPurchaseOrder.Positions.get_oItem(lCount).oMember.lProp("PosType", 0)
                    If lPosType = 1 Or lPosType = 2 Then
                        mcGetCarrier = mcGetCarrier + oPurchaseOrder.Positions.get_oItem(lCount).oMember.cProp("PriceS", 0)
                        If bWithDiscount Then
                            mcGetCarrier = mcGetCarrier + oPurchaseOrder.Positions.get_oItem(lCount).oMember.cProp("DiscountS", 0)
                        End If
                    End If
                    If lPosType = 5 Then
                        mcGetCarrier = mcGetCarrier + oPurchaseOrder.Positions.get_oItem(lCount).oMember.cProp("DiscountS", 0)
                    End If
                End If
            Next
        End If
    End Function
End Class
