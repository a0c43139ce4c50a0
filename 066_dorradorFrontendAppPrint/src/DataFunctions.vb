' Builds the HTML for one print-form section (a "member") of a report or order printout and tracks
' page height so page breaks can be inserted. Design rows come from tdPrintFormsMemberContent, and
' for horizontal data tables they are repeated once per record of the body recordset. Page state
' is shared across calls through instance fields: page counter, current page height, per-row
' height accumulators and pending-break flags. When mbInitState is False, gsGetSectionHTMLRs first
' calls mbInitGlobals, and the form-level switches below read the Params column of tdPrintForms
' for msFormID through moClientInfo.
Imports dorrador.BusinessTasks.Reporting
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface
Imports dorrador.FrontendApp.AspDataView.DataViewFunctions
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Main
Imports dorrador.Sys.Notify
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Print.PdfDocument
Imports dorrador.BusinessTasks
Imports dorrador.BusinessTasks.Sales.Orders
Imports dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums
Imports dorrador.BusinessTasks.Purchase.Orders
Imports dorrador.FrontendApp.AspSalesTools
Imports dorrador.FrontendApp.AspPurchaseTools
Imports dorrador.Sys.IO.Documents
Imports dorrador.BusinessTasks.Base.Products
Imports dorrador.FrontendApp.AspTools
Imports dorrador.FrontendApp.AspTools.Core.HttpHelper
Imports dorrador.BusinessTasks.Base


Partial Public Class DataFunctions


    ''' <summary>
    ''' Order XML held as a string.
    ''' </summary>
    Public sOrderXML As String
    Public oSalesOrder As SalesOrder
    Private oSalesInfo As AspSalesTools.SalesOrderInfo
    Private oSalesOrderTools As SalesOrderTools
    Private oCurrSalesTax As SalesOrderTax
    Private lCurrTax As Integer
    Private lOrderPosCount As Integer
    Private lOrderPosCounter As Integer
    Private oCurrOrderPos As DynamicObject
    Private lOrderDataType As wfEnOderDataType

    Public oPurchaseOrder As PurchaseOrder
    Private oPurchaseInfo As PurchaseOrderInfo
    Private oPurchaseOrderTools As PurchaseOrderTools
    Private oCurrPurchaseTax As PurchaseOrderTax

    Private oDynOrderMember As DynamicObject

    Public gsDataSourceType As String
    Private mbPositionsRunning As Boolean

    Private moDataComponent As IRptInterface

    Private moBodyRs As Recordset
    Private moHeaderRs As Recordset
    Public glDataSourceMode As wfDesignModeEnum
    Public glReportID As Integer
    Private msRptGroupValue As String
    Private msReportParams As String
    Private msRptGroupName As String
    Private msCurrGroupType As String
    Private sCurrencySign As String
    Public lOrderType As Integer
    Private msCurrentDatabase As String
    Private msWebPageRoot As String
    Private moClientInfo As ClientInfo

    Private mbDecodeSQL As Boolean
    Private moPdfObject As PDFDocument

    Private ts As TimeSpan
    Private dtDebugStartTime As DateTime

    Private msFormSTDFontSize As String
    Private msFormSTDFontSize2 As String

    Private msSTDCombTextFontSize As String
    Private mnSTDCombTextFontHeight As String

    Private mbUseAutoPB As Boolean
    Private mbPBBlockCalc As Boolean
    Private mbLastBlockFull As Boolean
    Private mnLastBlockActionSize As Double

    Private mbMinOneRow As Boolean

    Private mbTranslateText As Boolean
    Private mbPriceSFound As Boolean
    Private mbDiscountPrinted As Boolean
    Private mlLastPBType As Integer

    Private msPosTableHeader As String
    Private msPageHeader As String
    Private mbPageBreak As Boolean
    Private mbDecodeGlobalValues As Boolean
    ''' <summary>
    ''' Page number compared against PageDisplayParams in mbCheckSectionPageDisplay; incremented
    ''' once for each page break emitted by gsGetSectionHTMLRs.
    ''' </summary>
    Private mnPageCounter As Integer
    Private mnMaxPage As Integer
    ''' <summary>
    ''' Only shown in the debug row that gsGetSectionHTMLRs writes after each rendered design row.
    ''' </summary>
    Private cOrderPosPageSum As Decimal
    Private cCarrierLast As Decimal
    Private mnCurrPageSize As Double  ' Incl. Offset
    Private mnCurrFooterHeight As Double  ' Incl. Offset
    Private mnMaxTextLen As Integer
    Private mnMaxTextLenColWidth As Double
    ''' <summary>
    ''' Tallest extra height found while rendering the current row; added to mnCurrPageSize after
    ''' the row and then reset to 0.
    ''' </summary>
    Private mdCalculatedMaxOffsetHeight As Double
    Private mnLastRowHeightAdd As Double
    Private msFormWidth As String
    Private msFormHeight As String
    Private msFormPageSizeParam As String

    Private mnMemberTypeID As Integer
    Private msFormID As String
    Private msPreview As String
    Private msCurrMemberID As String
    Private msFormFontFamily As String
    Private msFormFontFamilyName As String
    Private mlDataCodeCounter As Integer

    Private mdCharHeightFactor As Double
    Private mnCurrPageRestHeight As Double
    Private mnCurrPageStartHeight As Double

    ''' <summary>
    ''' Set once the last body record reaches its last design row; gsGetSectionHTMLRs never clears
    ''' it, so it stays True for the rest of the run.
    ''' </summary>
    Private mbLastPosition As Boolean
    Private mbLastPosDesignRow As Boolean
    Private mbRepeatPosTableHeader As Boolean
    Private mbDisplayCarrier As Boolean
    Private mbIsLastPage As Boolean
    Private mbSendFieldEvents As Boolean
    Private mbSendDataCodeEvents As Boolean

    Private nCharWith As Double
    Private nCharRowHeight As Double

    Private mnToleranceFactor As Double
    Private mnBRToleranceFactor As Double

    ''' <summary>
    ''' Constant 0, so adding it changes no height.
    ''' </summary>
    Private Const mnOffset As Integer = 0

    Private mbDebug As Boolean
    Private mbCustomDebug As Boolean
    Private mbFooterPB As Boolean
    Private mbHeaderPB As Boolean

    Private mbReplaceCHR32 As Boolean
    Private mbHeightCalcWithTR As Boolean
    Private mnColWidthLastField As Double
    Private mbInitState As Boolean
    Private msPosDocumentHeight As String
    Private mbHeightCalcWithDiv As Boolean
    Private mbDisableDocumentHeight As Boolean
    Private mbUseAlternateDivCount As Boolean
    Private msTempText As String
    ''' <summary>
    ''' When True after a row is rendered, the design-row cursor is not advanced, so the same design
    ''' row is emitted again on the next pass; the flag is cleared after each pass.
    ''' </summary>
    Private mbRepeatLastDesignRow As Boolean
    Private mbInRepeatLastDesignRow As Boolean
    ''' <summary>
    ''' The empty string is the starting value for custom table tags.
    ''' </summary>
    Private msCustomTableTableTag As String = ""
    Private mlCurrCol As Integer
    Private mlCurrRow As Integer
    Private msMemberIDbeforePB As String

    Private moColFunctionValues As New Collection

    ''' <summary>
    ''' Each array allows indices 0 to 100 in both dimensions, so 101 x 101 strings.
    ''' </summary>
    Private asLastRowFields(100, 100) As String
    Private asLastRowFields2(100, 100) As String
    ''' <summary>
    ''' Row limit for preview; gsGetSectionHTMLRs deletes body records beyond this count when
    ''' sPreview is "True".
    ''' </summary>
    Private mlMaxRsPreviewRows As Integer = 80

    Private mlPrintToPage As Integer
    Private mbMakeEmptyHTML As Boolean
    Private mbCalculateBarcodes As Boolean
    Private mbCalculateTextImages As Boolean
    Private mbBrowserHeightCalc As Boolean
    Private mbPdfHeightCalc As Boolean
    Private mbCalcUserText As Boolean

    Private mbForceIE6PB As Boolean
    ''' <summary>
    ''' Pending break requested outside the height check; gsGetSectionHTMLRs consumes it, clears it
    ''' and always places that break before the next row.
    ''' </summary>
    Private mbReportDataCodePB As Boolean
    ''' <summary>
    ''' Added to the carried-over height whenever a break is placed before a row.
    ''' </summary>
    Private mdFirstPageStartHeight As Double = 0
    Private mlLittleCharTolerance As Integer = 10
    Private mdMinRowHeight As Double = 0.03
    Private mdCustomMaxTextFieldHeight As Double = 0
    Private mlCurrFormID As Integer = 0
    Private mbIsPreview As Boolean = False
    Private mlDesignRowRepeatCounter As Integer = 0
    Private mbRepeatLastHeaderDesignRow As Boolean = False
    Private msReportLanguage As String = ""
    Private mlDesignRowRepeatCounterDoPageBreak As Integer = 0
    Private mcShortBRRowCalc As Decimal = 0.5D
    Private mcNormalBRRowCalc As Decimal = 0.5D
    Private mbShortBRRowCalcRead As Boolean = False
    Private mcPDFHeightFactor As Decimal = 1.12D
    Private mcPDFWidthFactor As Decimal = 1.04D
    Public bMakePreviewPBButtons As Boolean
    Public bEditMode As Boolean

    ''' <summary>
    ''' Set when the instance is created, so mLogTime measures from construction, not from the start
    ''' of a section.
    ''' </summary>
    Private mdtLogStart As DateTime = DateTime.Now
    Private mtsLog As TimeSpan
    Private oPrintTools As wfPrintTools.DHTMLEditTools

    ''' <summary>
    ''' Each of these form switches re-reads the cached Params value for the current form and
    ''' extracts one tag; "-1" (VB True) counts as on. A form ID of 0, or any exception while
    ''' reading, gives False or "".
    ''' </summary>
    Public ReadOnly Property gbPBDivHeight0 As Boolean
        Get
            Try
                Dim lFormID As Integer = glCInt(msFormID)
                If lFormID = 0 Then
                    Return False
                End If
                Dim sValueString As String
                sValueString = gsGetDBValueCache(moClientInfo, "Params", "tdPrintForms", "FormID=" & lFormID, "", wfEnumDataSources.wfDataSourceData)
                Return ToolFunctions.gsGetTagValue(sValueString, "PBDivHeight0") = "-1"
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Returns the raw tag text rather than a flag; it is "" when the tag is absent or the form ID
    ''' is 0.
    ''' </summary>
    Public ReadOnly Property gsPBDivHeight0PdfAdd As String
        Get
            Try
                Dim lFormID As Integer = glCInt(msFormID)
                If lFormID = 0 Then
                    Return ""
                End If
                Dim sValueString As String
                sValueString = gsGetDBValueCache(moClientInfo, "Params", "tdPrintForms", "FormID=" & lFormID, "", wfEnumDataSources.wfDataSourceData)
                Return ToolFunctions.gsGetTagValue(sValueString, "PBDivHeight0PdfAdd")
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
    Public ReadOnly Property gbHideTr100 As Boolean
        Get
            Try
                Dim lFormID As Integer = glCInt(msFormID)
                If lFormID = 0 Then
                    Return False
                End If
                Dim sValueString As String
                sValueString = gsGetDBValueCache(moClientInfo, "Params", "tdPrintForms", "FormID=" & lFormID, "", wfEnumDataSources.wfDataSourceData)
                Return ToolFunctions.gsGetTagValue(sValueString, "HideTr100") = "-1"
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
    Public ReadOnly Property gbHideBottomMargin0 As Boolean
        Get
            Try
                Dim lFormID As Integer = glCInt(msFormID)
                If lFormID = 0 Then
                    Return False
                End If
                Dim sValueString As String
                sValueString = gsGetDBValueCache(moClientInfo, "Params", "tdPrintForms", "FormID=" & lFormID, "", wfEnumDataSources.wfDataSourceData)
                Return ToolFunctions.gsGetTagValue(sValueString, "HideBottomMargin0") = "-1"
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
    Public ReadOnly Property gbWebbrowserDisplayNone As Boolean
        Get
            Try
                Dim lFormID As Integer = glCInt(msFormID)
                If lFormID = 0 Then
                    Return False
                End If
                Dim sValueString As String
                sValueString = gsGetDBValueCache(moClientInfo, "Params", "tdPrintForms", "FormID=" & lFormID, "", wfEnumDataSources.wfDataSourceData)
                Return ToolFunctions.gsGetTagValue(sValueString, "WebbrowserDisplayNone") = "-1"
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Logs only when mbDebug is set. mtsLog.Seconds is the 0-59 seconds component, so runs longer
    ''' than a minute show only the remainder.
    ''' </summary>
    Public Sub mLogTime(ByVal sVal As String)
        If mbDebug Then
            mtsLog = DateTime.Now.Subtract(mdtLogStart)
            moClientInfo.LogSysEvent(sVal & "::Timer=" & gsCStr(mtsLog.Seconds & "," & mtsLog.Milliseconds & "s"))
        End If
    End Sub

    ''' <summary>
    ''' Val parses the leading numeric part with '.' as the decimal separator and returns 0 when
    ''' there is none, e.g. "29.7cm" gives 29.7 and "abc" gives 0.
    ''' </summary>
    Public Shared Function myVal(ByVal sVal As String) As Double
        Return Val(sVal)
    End Function

    ''' <summary>
    ''' Decides from the current mnPageCounter whether a section appears on this page. Params
    ''' "&gt;n" shows it on pages after n, "&lt;n" shows it on pages before n, and otherwise the
    ''' text is a list of page numbers. Empty params mean always shown. Example: with "&gt;1", page
    ''' 1 is hidden and page 2 is shown.
    ''' </summary>
    Public Function mbCheckSectionPageDisplay(ByVal oClientInfo As ClientInfo, ByVal nMemberId As Integer, ByVal sFormID As String, Optional ByVal sDisplayParams As String = "") As Boolean

        Dim bDisplay As Boolean
        Dim sParams As String

        ' Explicit params override the stored PageDisplayParams for this form and member.
        If sDisplayParams = "" Then
            sParams = gsGetDBValue(oClientInfo, "PageDisplayParams", "tdPrintFormsSettings", " FormID= " & glCInt(sFormID) & " AND MemberID=" & glCInt(nMemberId), "", wfEnumDataSources.wfDataSourceData)
        Else
            sParams = sDisplayParams
        End If

        If sParams = "" Then
            bDisplay = True
        Else
            ' The ">" and "<" tests are alternatives: if either matches, the section is shown. If
            ' a sign is present but neither test matches, the page-list test is skipped and the
            ' result stays False.
            Dim lGreaterPos As Integer = InStr(1, sParams, ">", True)
            If lGreaterPos > 0 And mnPageCounter > glCInt(Mid(sParams, lGreaterPos + 1)) Then
                bDisplay = True
            Else
                Dim lLessPos As Integer = InStr(1, sParams, "<", True)
                If lLessPos > 0 And mnPageCounter < glCInt(Mid(sParams, lLessPos + 1)) Then
                    bDisplay = True
                Else
                    If lGreaterPos = 0 And lLessPos = 0 Then
                        If sParams = "" Then
                            bDisplay = True
                        Else
                            ' Every occurrence of the page number is checked, and it must not be
                            ' part of a longer number. Example: with params "12", page 1 is not
                            ' shown; with "12,1" it is.
                            Dim sPage As String = gsCStr(mnPageCounter)
                            Dim lPagePos As Integer = InStr(1, sParams, sPage, True)
                            Do While lPagePos > 0
                                If (lPagePos = 1 OrElse Not (Mid(sParams, lPagePos - 1, 1) Like "#")) _
                                        AndAlso Not (Mid(sParams, lPagePos + Len(sPage), 1) Like "#") Then
                                    bDisplay = True
                                    Exit Do
                                End If
                                ' Searching restarts one character after the last hit, so every
                                ' occurrence is tried before the result stays False.
                                lPagePos = InStr(lPagePos + 1, sParams, sPage, True)
                            Loop
                        End If
                    End If
                End If
            End If
        End If

        Return bDisplay

    End Function

    ''' <summary>
    ''' Always returns True; none of its arguments are read.
    ''' </summary>
    Public Function mbCheckFormPageDisplay(ByVal oClientInfo As ClientInfo, ByVal sFormID As String, Optional ByVal sDisplayParams As String = "") As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Returns one section as an HTML table. Horizontal data tables render design row 1 once as the
    ''' position header, then rows 2 to n for every body record, adding each row's height and
    ''' inserting page breaks. Custom tables and other types render each design row once. Errors are
    ''' logged and rethrown.
    ''' </summary>
    Public Function gsGetSectionHTMLRs(ByVal oClientInfo As ClientInfo, ByVal nMemberId As Integer, ByVal sFormID As String, _
            ByVal sPreview As String) As String

        Dim rsRows As Recordset = Nothing
        Try
            Dim oFastString As New FastString
            Dim sHTML As String = ""

            Dim lMemberTypeID As Integer
            Dim sSQL As String
            Dim sWhere As String
            Dim lTempCount As Integer

            Dim nCurrPageSize As Double
            Dim sRowHTML As String = ""
            Dim bFirst As Boolean

            ' Outside reminder mode, a missing form ID is taken from tdCustomReports for
            ' glReportID, with 1 as the default when no value is found.
            If glDataSourceMode <> wfDesignModeEnum.Reminder _
                        And (sFormID = "" Or sFormID = "0") Then
                sFormID = gsCStr(glGetDBValue(oClientInfo, "FormID", "tdCustomReports", _
                            "ReportID=" & gsCStr(glReportID), 1, wfEnumDataSources.wfDataSourceData))
            End If


            ' The first call initialises the shared form and page state; later calls reuse it.
            If mbInitState = False Then
                mbInitGlobals(oClientInfo, nMemberId, sFormID, sPreview)
            End If
            ' The member type selects the rendering branch below and is kept in mnMemberTypeID for
            ' the row routines.
            lMemberTypeID = glCInt(gsGetDBValueCache(oClientInfo, "MemberTypeID", "tdPrintFormMembers", "MemberID=" & gsCStr(nMemberId), "", wfEnumDataSources.wfDataSourceData))
            mnMemberTypeID = lMemberTypeID
            msCurrMemberID = gsCStr(nMemberId)


            ' This only runs when the body recordset exceeds mlMaxRsPreviewRows. In preview, the
            ' loop walks past the first 80 records and calls Delete on each record after that. The
            ' cursor is then moved back by stepping lOldPos times from the first record, and
            ' lOrderPosCount is refreshed from RecordCount.
            If moBodyRs.RecordCount > mlMaxRsPreviewRows Then
                Dim lOldPos As Integer = moBodyRs.AbsolutePosition
                Dim lCount As Integer

                If sPreview = "True" Then
                    moBodyRs.MoveFirst()
                    Do While moBodyRs.EOF = False
                        lCount += 1
                        If lCount < mlMaxRsPreviewRows Then
                            moBodyRs.MoveNext()
                        Else
                            moBodyRs.MoveNext()
                            If moBodyRs.EOF = False Then
                                moBodyRs.Delete()
                            End If
                        End If
                    Loop
                End If

                moBodyRs.MoveFirst()
                lCount = 0
                Do While moBodyRs.EOF = False
                    If lCount < lOldPos Then
                        moBodyRs.MoveNext()
                    Else
                        Exit Do
                    End If
                    lCount += 1
                Loop
                ' lOrderPosCount is what lets the row loop recognise the last position; it is only
                ' refreshed inside this branch.
                lOrderPosCount = moBodyRs.RecordCount
            End If

            Dim lCounter As Integer = 0

            If lMemberTypeID = wfEnumReportMemberTypes.mtCustomTable And Not mbPageBreak Then

            End If

            mbPageBreak = False

            sWhere = "MemberID=" & gsCStr(nMemberId)

            ' Yields each distinct design row number of the member once, in ascending order.
            sSQL = "SELECT Row FROM tdPrintFormsMemberContent  WHERE " & sWhere _
                    & " GROUP BY Row " _
                    & " ORDER BY Row "
            rsRows = grsGetDBRecordsetDirect(oClientInfo, sSQL)

            ' Only older IE gets the font style text concatenated directly; other browsers get it
            ' through msAddStyleText.
            Dim bIsIE As Boolean = gbIsIE(oClientInfo) AndAlso Not gbIsIENew(oClientInfo)
            Dim sFontStyle1 As String
            If bIsIE Then
                sFontStyle1 = msFormFontFamily & msFormSTDFontSize
            Else
                sFontStyle1 = ToolFunctions.msAddStyleText(msFormFontFamily, msFormSTDFontSize)
            End If
            oFastString.bAppend(vbCrLf & "<TABLE " & sFontStyle1 & " 1border height='100%' width='100%' CELLSPACING='0' CELLPADDING='0' >" & vbCrLf)
            Select Case lMemberTypeID
                ' Row 1 is rendered twice: one copy is kept in msPosTableHeader for repeating
                ' after breaks, and the other is written now. MoveNext then skips row 1, so the
                ' loop below handles only rows 2 to n.
                Case wfEnumReportMemberTypes.mtHoizontalDataTable

                    sHTML = msGetHtmlRow(oClientInfo, nMemberId, 1)
                    oFastString.bAppend(msGetHtmlRow(oClientInfo, nMemberId, 1) & vbCrLf)
                    msPosTableHeader = sHTML
                    rsRows.MoveNext()
                    bFirst = True
                    mbDisplayCarrier = True
                    Debug.Print("lOrderPosCount=moBodyRs.RecordCount :" & lOrderPosCount)

                    ' The outer loop runs once per body record (position); the inner loop renders
                    ' all remaining design rows for it.
                    Do While moBodyRs.EOF = False
                        lCounter = lCounter + 1
                        lTempCount = 0
                        Do While rsRows.EOF = False
                            lTempCount = lTempCount + 1
                            ' Because row 1 was skipped, lTempCount reaches RecordCount-1 on the
                            ' last design row. Example: rows 1, 2 and 3 give RecordCount 3; rows 2
                            ' and 3 get lTempCount 1 and 2, so row 3 is flagged.
                            If lTempCount = rsRows.RecordCount - 1 Then
                                mbLastPosDesignRow = True
                            Else
                                mbLastPosDesignRow = False
                            End If
                            If lCounter = lOrderPosCount And mbLastPosDesignRow Then
                                mbLastPosition = True
                            End If
                            mbDisplayCarrier = False
                            bFirst = True
                            mbRepeatPosTableHeader = False
                            sHTML = ""
                            ' Page height before this row; after a break placed before the row,
                            ' the difference gives the row's own height to carry over.
                            nCurrPageSize = mnCurrPageSize

                            sHTML = sHTML & vbCrLf & msGetHtmlRow(oClientInfo, nMemberId, rsRows.Fields("Row").lValue)
                            If mbDebug Then
                                ts = DateTime.Now.Subtract(dtDebugStartTime)
                                sHTML &= "<TR height=0><TD height=0 style='font-size:6pt' colspan=10><b> Höhe bisher:" & gsFormatNumber(mnCurrPageSize, 2) & " / " _
                                & "MaxFeld-Offset:" & _
                                gsFormatNumber(mdCalculatedMaxOffsetHeight, 2) & _
                                " / " _
                                & "Max-Col-width:" & gsFormatNumber(mnMaxTextLenColWidth, 2) _
                              & " / " _
                                & "Char-width:" & gsCStr(nCharWith) & " / " & "Carrier, CurrOrderSum:" & _
                                gsFormatNumber(cCarrierLast, 2) & "," & gsFormatNumber(gcCCur(cOrderPosPageSum), 2) _
                              & " / " _
                                & "Timer:" & gsCStr(ts.Seconds & "," & ts.Milliseconds & "s") _
                                & "</b></TD><TR>"
                            End If
                            ' Adds the tallest field overflow of the row to the page height, then
                            ' resets the per-row accumulators for the next row.
                            mnAddToCurrPageHeight(gsCStr(mdCalculatedMaxOffsetHeight), True)

                            mdCalculatedMaxOffsetHeight = 0
                            mnMaxTextLen = 0
                            Dim nPageSizeBeforePB As Double = mnCurrPageSize
                            ' PB if needed?
                            If mbReportDataCodePB Or mbCheckPageBreak(sFormID, lMemberTypeID) Or mbRepeatLastDesignRow Then
                                Dim bReportPB As Boolean = mbReportDataCodePB
                                mbReportDataCodePB = False
                                ' -> add pos-table-header again?
                                mbRepeatPosTableHeader = (mbLastPosition = False) Or (mbLastPosDesignRow = False And mbLastPosition = True)
                                ' The break goes before the row unless a row repeat is pending,
                                ' and only when more positions follow, a data-code break is
                                ' pending, or the height before the break already reaches form
                                ' height minus footer. Example: height 29.7 and footer 3 give a
                                ' limit of 26.7, so a page at 27 breaks before the row.
                                If mbRepeatLastDesignRow = False _
                                        And (mbLastPosition = False Or bReportPB _
                                        Or nPageSizeBeforePB >= myVal(msFormHeight) - _
                                            mnGetCurrFooterHeight(sFormID)) Then
                                    ' PB before next position or page is full and has other positions
                                    mbRepeatPosTableHeader = True

                                    ' For data views whose first body field is PK_EMail, the row
                                    ' HTML is dropped and no break or page count happens. Any
                                    ' error during this test leaves it False.
                                    Dim bDoNotRepeatPdfHeader As Boolean = False
                                    Try
                                        bDoNotRepeatPdfHeader = (glDataSourceMode = wfDesignModeEnum.DataView AndAlso _
                                                                 moBodyRs(0).Name = "PK_EMail")
                                    Catch
                                    End Try
                                    If bDoNotRepeatPdfHeader Then
                                        sHTML = ""
                                    Else

                                        If mbDebug Then
                                            sHTML = "<TR height=0><TD height=0 style='font-size:6pt' colspan=8><b>PB >before< next pos</b></TD><TR>" & sHTML

                                        End If
                                        mbDisplayCarrier = True
                                        sHTML = msGetPageBreak(oClientInfo, nMemberId, sFormID, sPreview) & sHTML
                                        mnPageCounter += 1
                                        ' The new page starts with the row's own height plus the
                                        ' page start heights. Example: 25.0 before the row and
                                        ' 27.2 after it carry 2.2 over.
                                        mnCurrPageSize = (nPageSizeBeforePB - nCurrPageSize) + mnGetPageStartHeight(sFormID, True) + mdFirstPageStartHeight
                                    End If
                                Else
                                    If mbDebug Then
                                        sHTML = "<TR height=0><TD height=0 style='font-size:6pt' colspan=8><b>PB >after< next pos</b></TD><TR>" & sHTML
                                    End If
                                    If mbRepeatLastDesignRow Then
                                        mbRepeatPosTableHeader = True
                                    End If
                                    ' Otherwise the break follows the row, and the next page's
                                    ' height restarts at the fixed value 2 with nothing carried
                                    ' over.
                                    sHTML = sHTML & msGetPageBreak(oClientInfo, nMemberId, sFormID, sPreview)
                                    mnPageCounter += 1
                                    mnCurrPageSize = 2
                                End If
                            Else
                                mbDisplayCarrier = False
                            End If
                            oFastString.bAppend(vbCrLf & sHTML & vbCrLf)
                            If mbRepeatLastDesignRow = False Then
                                rsRows.MoveNext()
                            End If
                            mbRepeatLastDesignRow = False
                        Loop
                        mbLastPosDesignRow = False

                        ' Rewinds past header row 1 so the next position starts again at design
                        ' row 2.
                        rsRows.MoveFirst()
                        rsRows.MoveNext()
                        lTempCount = 0
                        ' Moves to the next position unless mbCheckRsEof reports the end, which
                        ' ends the outer loop.
                        If Not mbCheckRsEof(moBodyRs) Then
                            moBodyRs.MoveNext()
                        End If
                    Loop
                    rsRows.Close()

                ' Custom tables emit each design row once, with no height accounting and no break
                ' checks.
                Case wfEnumReportMemberTypes.mtCustomTable

                    Do While rsRows.EOF = False
                        sHTML = msGetHtmlRow(oClientInfo, nMemberId, rsRows.Fields("Row").lValue)
                        oFastString.bAppend(vbCrLf & sHTML & vbCrLf)
                        rsRows.MoveNext()
                    Loop
                    rsRows.Close()
                Case Else
                    Do While rsRows.EOF = False
                        'Get the row content
                        sHTML = msGetHtmlRow(oClientInfo, nMemberId,
                        rsRows.Fields("Row").lValue)
                        ' A row containing HEIGHT:MAX is replaced entirely. The replacement closes
                        ' the current table, adds a 100% height filler row and opens a new nested
                        ' table, so the rows that follow sit at the bottom.
                        If InStr(1, sHTML, "HEIGHT:MAX", False) > 0 Then
                            sHTML = "</Table></td></tr>" & _
                            "<TR height=100%><TD width='*'>&nbsp;</TD></TR>" & _
                            "<tr><td><Table height='100%' width='100%' CELLSPACING='0' CELLPADDING='0' " & msFormSTDFontSize & ">"
                        End If

                        If mbDebug Then
                            ts = DateTime.Now.Subtract(dtDebugStartTime)
                            sHTML &= "<TR height=0><TD height=0 style='font-size:6pt' colspan=10><b> Höhe bisher:" & gsFormatNumber(mnCurrPageSize, 2) & " / " _
                            & "MaxFeld-Offset:" & _
                            gsFormatNumber(mdCalculatedMaxOffsetHeight, 2) & _
                            " / " _
                            & "Max-Col-width:" & gsFormatNumber(mnMaxTextLenColWidth, 2) _
                          & " / " _
                            & "Char-width:" & gsCStr(nCharWith) & " / " & "Carrier, CurrOrderSum:" & _
                            gsFormatNumber(cCarrierLast, 2) & "," & gsFormatNumber(gcCCur(cOrderPosPageSum), 2) _
                          & " / " _
                            & "Timer:" & gsCStr(ts.Seconds & "," & ts.Milliseconds & "s") _
                            & "</b></TD><TR>"
                        End If

                        ' Heights are accumulated the same way as for data tables, but this branch
                        ' never inserts a break.
                        mnAddToCurrPageHeight(gsCStr(mdCalculatedMaxOffsetHeight), True)

                        mdCalculatedMaxOffsetHeight = 0
                        mnMaxTextLen = 0
                        oFastString.bAppend(vbCrLf & sHTML & vbCrLf)
                        If mbRepeatLastDesignRow = False Then
                            rsRows.MoveNext()
                        End If
                        mbRepeatLastDesignRow = False
                    Loop
                    rsRows.Close()

            End Select


            oFastString.bAppend("</TABLE>")

            If lMemberTypeID = 4 Then
                msPageHeader = sRowHTML
            End If

            ' The buffer is cleared once its text has been taken as the result.
            gsGetSectionHTMLRs = oFastString.sString
            oFastString.bClear()
        Catch ex As Exception
            ' Logs the message, closes rsRows while ignoring any close error, and rethrows to the
            ' caller.
            oClientInfo.LogSysEvent("Error in gsGetSectionHTMLRs:" & vbCrLf & ex.Message)
            If rsRows IsNot Nothing Then
                Try
                    rsRows.Close()
                Catch
                End Try
            End If
            Throw ex
        End Try
    End Function


End Class
