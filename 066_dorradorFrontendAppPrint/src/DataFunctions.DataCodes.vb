' Turns one data code from a print layout into the HTML or text that fills a form cell, as one
' member of the DataFunctions partial class. The code may carry a trailing number or extra
' parameters after commas; these are split off first. Event handlers registered for DecodeDataCode
' can then supply the text before any built-in handling. Otherwise the code is resolved against
' the current order, its current position and order member (order mode), or against the body and
' header recordsets (report, data view and reminder modes). Many cases also change shared
' rendering state: the position counter, the pending msTempText, the repeat flags and counters,
' the page counter and the report group value, so the order of calls per row and cell matters.
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Document
Imports dorrador.BusinessTasks.Reporting
Imports dorrador.BusinessTasks.Base.ProductUnits
Imports dorrador.FrontendSystem.AspReporting

Partial Public Class DataFunctions


#Region "  Public Functions "

  ''' <summary>
  ''' Returns the cell text for sDataCode; an empty string means the cell prints nothing. Because
  ''' sDataCode is ByRef, the caller's variable is left holding the code without its numeric suffix,
  ''' and in the report fallback also upper-cased. The function reads and writes many class fields,
  ''' so the order in which cells are resolved matters; for example, a MOVENEXT cell must be
  ''' resolved before the position codes of the next row, because those read oCurrOrderPos, which
  ''' MOVENEXT replaces.
  ''' </summary>
  Function msGetDataCodeData(ByRef sDataCode As String) As String

    ' The numeric parameter from the last comma-separated part. Depending on the case it is the
    ' output format passed to msAddNodeProp, the sublayout member ID, the document ID for DOC, the
    ' child index for REPORTPARAMS, or the argument given to gsCharToString for COUNTER. It is 0
    ' when the code carries no comma.
    Dim lBreakType As Integer
    Dim lTaxKey As Integer
    Dim cTaxRate As Decimal
    Dim lTaxKeyTable As Integer
    Dim bBasePrice As Boolean
    ' Running index for the REPORTPARAMS loop. It starts at 0 and is incremented before each
    ' comparison, so the first child node is number 1.
    Dim lOffset As Integer
    Dim sDataCodeText As String = ""

    Dim oDataCodeCol As dorrador.Sys.Tools.Collection
    ' Kept for the whole call. REGROUP, REORDER, REPORTPARAM, TEMPLATEFORMPARAM and SIGNATUREIMAGE
    ' read their extra parameters from this array after sDataCode has already been shortened to
    ' the bare name.
    Dim sTemParams() As String
    Dim fsCustomDataCodeText As FastString
    Dim sEventText As String
    Dim lNodeID As Integer
    Dim sImgURL As String, sCustomDataCodeText As String
    Dim sFooterText As String, sFooterTextPB As String
    Dim sHeaderText As String, sHeaderTextPB As String
    Dim sAddressLine As String
    Dim lTourID As Integer
    Dim lProjectID As Integer
    Dim sUserName As String
    Dim sDeliveryDate As String
    Dim dtDeliveryDate As DateTime
    Dim sReportTempParam As String, sGroupInfoText As String, sNextRow As String
    Dim vData As Object
    Dim sSCD As String
    Dim lStartPos As Integer
    Dim lStartFrmS As Integer
    Dim lIndex As Integer
    Dim sTemp As String
    Dim sPostText As String
    Dim sTempFindText As String
    Dim lPriceDecimals As Integer
    Dim sPayCondName As String
    Dim sNewCountrys As String
    Dim lWareHouseID As Integer

    Try

      ' Parameters follow commas. A code without a comma yields a one-element array with upper
      ' bound 0, so sDataCode stays untouched and lBreakType stays 0.
      sTemParams = StringFunctions.Split(sDataCode, ",")
      If BasicFunctions.UBound(sTemParams) > 0 Then
        ' REGROUP keeps only its name. Its second part goes into lBreakType here. If that part is
        ' a field name rather than a number, the REGROUP case later replaces lBreakType with the
        ' index of that field.
        If StringFunctions.UCase(sTemParams(0)) = "REGROUP" Then
          lBreakType = DataTypeFunctions.glCInt(sTemParams(1))
          sDataCode = sTemParams(0)

        ElseIf StringFunctions.UCase(sTemParams(0)) = "SIGNATUREIMAGE" Then
          sDataCode = sTemParams(0)

        Else
          ' Generic case: only the last part is treated as the number, and it is cut off together
          ' with its comma. For "PRICE,6" the length is 7, so Left keeps 7-1-1 = 5 characters,
          ' giving "PRICE" with lBreakType 6. For "A,B,2" the result is "A,B" with lBreakType 2.
          sSCD = sTemParams(BasicFunctions.UBound(sTemParams))
          lBreakType = DataTypeFunctions.glCInt(sSCD)
          sDataCode = StringFunctions.Left(sDataCode, StringFunctions.Len(sDataCode) - 1 - StringFunctions.Len(sSCD))
        End If
      End If

      ' A single FastString serves as the in/out text buffer for every event raised in this call.
      ' It is cleared before each hand-over, so a handler never sees text left from an earlier
      ' event.
      fsCustomDataCodeText = New FastString

      sEventText = ""
      ' Order-mode before-event. Handlers receive the order, the current position (when the order
      ' has any), the body recordset, the code, its format and several layout settings. They may
      ' write replacement text into fsCustomDataCodeText.
      If mbSendDataCodeEvents And glDataSourceMode = wfDesignModeEnum.Order Then
        oDataCodeCol = New dorrador.Sys.Tools.Collection
        oDataCodeCol.Add(lOrderDataType, "lOrderDataType")
        If lOrderDataType = wfEnOderDataType.Sales Then
          oDataCodeCol.Add(oSalesOrder, "SalesOrder")
          ' A position is only registered when the list is non-empty, so a handler must allow
          ' SalesOrderPos to be missing for orders without positions.
          If (oSalesOrder.Positions.lCount > 0) Then
            oDataCodeCol.Add(oSalesOrder.Positions.oItem(lOrderPosCounter), "SalesOrderPos")
          End If
        ElseIf lOrderDataType = wfEnOderDataType.Purchase Then
          ' For purchase orders the same objects are registered under the SalesOrder/SalesOrderPos
          ' keys as well as the PurchaseOrder keys. Handlers that only read the sales keys
          ' therefore still receive the purchase order and its position.
          oDataCodeCol.Add(oPurchaseOrder, "SalesOrder")
          If (oPurchaseOrder.Positions.lCount > 0) Then
            oDataCodeCol.Add(oPurchaseOrder.Positions.get_oItem(lOrderPosCounter), "SalesOrderPos")
          End If
          oDataCodeCol.Add(oPurchaseOrder, "PurchaseOrder")
          If (oPurchaseOrder.Positions.lCount > 0) Then
            oDataCodeCol.Add(oPurchaseOrder.Positions.get_oItem(lOrderPosCounter), "PurchaseOrderPos")
          End If
        End If
        oDataCodeCol.Add(moBodyRs, "BodyRecordset")
        oDataCodeCol.Add(sDataCode, "DataCode")
        oDataCodeCol.Add(lBreakType, "Format")
        oDataCodeCol.Add(mbInRepeatLastDesignRow, "InRepeatLastDesignRow")
        ' CustomMaxTextFieldHeight is always passed in as 0 and read back after the event. As a
        ' result, mdCustomMaxTextFieldHeight is reset on every order-mode call unless a handler
        ' writes a value.
        oDataCodeCol.Add(0, "CustomMaxTextFieldHeight")
        oDataCodeCol.Add(mbDisableDocumentHeight, "DisableDocumentHeight")

        fsCustomDataCodeText.bClear()
        oDataCodeCol.Add(fsCustomDataCodeText, "fsCustomDataCodeText")
        oDataCodeCol.Add(msFormID, "FormID")
        oDataCodeCol.Add(cCarrierLast, "CarrierLast")

        SysEvents.gbRaiseBeforeEventObject(moClientInfo, "wfSysPrintVarTools.DataFunctions", "DecodeDataCode", "", oDataCodeCol, sEventText)
        ' DisableDocumentHeight was passed in with the field's current value, so a handler that
        ' leaves it alone keeps mbDisableDocumentHeight as it was.
        mdCustomMaxTextFieldHeight = DataTypeFunctions.gcCCur(oDataCodeCol("CustomMaxTextFieldHeight"))
        mbDisableDocumentHeight = DataTypeFunctions.gbCBool(oDataCodeCol("DisableDocumentHeight"))
        oDataCodeCol = Nothing

        ' A non-empty text from any handler replaces the whole built-in resolution and returns
        ' immediately. In that case the after-event at the end of the method is not raised for
        ' this code.
        sDataCodeText = fsCustomDataCodeText.sString

        fsCustomDataCodeText.bClear()
        If sDataCodeText <> "" Then
          Return sDataCodeText
        End If
      End If

      ' Report and data view before-event. It follows the same buffer protocol, but the collection
      ' carries the ReportParams client value instead of order objects, the format under both
      ' Format and FormatNumber, and only CustomMaxTextFieldHeight is read back.
      If mbSendDataCodeEvents And (glDataSourceMode = wfDesignModeEnum.Report Or glDataSourceMode = wfDesignModeEnum.DataView) Then
        oDataCodeCol = New dorrador.Sys.Tools.Collection
        oDataCodeCol.Add(lOrderDataType, "lOrderDataType")
        oDataCodeCol.Add(moBodyRs, "BodyRecordset")

        oDataCodeCol.Add(sDataCode, "DataCode")
        oDataCodeCol.Add(lBreakType, "Format")
        oDataCodeCol.Add(lBreakType, "FormatNumber")
        oDataCodeCol.Add(0, "CustomMaxTextFieldHeight")

        fsCustomDataCodeText.bClear()
        oDataCodeCol.Add(fsCustomDataCodeText, "fsCustomDataCodeText")
        oDataCodeCol.Add(ClientValues.gsGetClientValue(moClientInfo, "ReportParams"), "ReportParams")
        oDataCodeCol.Add(msFormID, "FormID")
        SysEvents.gbRaiseBeforeEventObject(moClientInfo, "wfSysPrintVarTools.DataFunctions", "DecodeDataCode", "", oDataCodeCol, sEventText)
        sDataCodeText = fsCustomDataCodeText.sString
        mdCustomMaxTextFieldHeight = DataTypeFunctions.gcCCur(oDataCodeCol("CustomMaxTextFieldHeight"))
        oDataCodeCol = Nothing

        fsCustomDataCodeText.bClear()
        If sDataCodeText <> "" Then
          Return sDataCodeText
        End If
      End If

      ' Reminder before-event. It also passes the header recordset, because reminder codes may
      ' resolve against either the body or the header.
      If mbSendDataCodeEvents And glDataSourceMode = wfDesignModeEnum.Reminder Then

        oDataCodeCol = New dorrador.Sys.Tools.Collection
        oDataCodeCol.Add(lOrderDataType, "lOrderDataType")
        oDataCodeCol.Add(moBodyRs, "BodyRecordset")
        oDataCodeCol.Add(moHeaderRs, "HeaderRecordset")
        oDataCodeCol.Add(sDataCode, "DataCode")
        oDataCodeCol.Add(lBreakType, "Format")
        oDataCodeCol.Add(lBreakType, "FormatNumber")
        oDataCodeCol.Add(0, "CustomMaxTextFieldHeight")

        fsCustomDataCodeText.bClear()
        oDataCodeCol.Add(fsCustomDataCodeText, "fsCustomDataCodeText")
        oDataCodeCol.Add(msFormID, "FormID")

        SysEvents.gbRaiseBeforeEventObject(moClientInfo, "wfSysPrintVarTools.DataFunctions", "DecodeDataCode", "", oDataCodeCol, sEventText)
        sDataCodeText = fsCustomDataCodeText.sString

        mdCustomMaxTextFieldHeight = DataTypeFunctions.gcCCur(oDataCodeCol("CustomMaxTextFieldHeight"))
        oDataCodeCol = Nothing

        fsCustomDataCodeText.bClear()
        If sDataCodeText <> "" Then
          Return sDataCodeText
        End If
      End If

      ' sDataCodeText is still empty at this point, since a non-empty event text would already
      ' have returned. Cases below that assign nothing therefore produce an empty cell.
      sImgURL = ""
      sCustomDataCodeText = ""
      sFooterText = ""
      sFooterTextPB = ""
      sHeaderText = ""
      sHeaderTextPB = ""
      sAddressLine = ""
      sUserName = ""
      sDeliveryDate = ""
      sReportTempParam = ""
      sGroupInfoText = ""
      sNextRow = ""
      vData = Nothing

      ' Order mode resolves against oSalesOrder or oPurchaseOrder, the position oCurrOrderPos and
      ' the order member oDynOrderMember. The report-style modes resolve against moBodyRs and
      ' moHeaderRs. In both branches codes are matched in upper case, so layouts may write them in
      ' any case.
      Select Case glDataSourceMode
        Case wfDesignModeEnum.Order 'Data aus Auftragsdaten

          Select Case StringFunctions.UCase(sDataCode)

            ' Reads the client value PrintVariants_PrintInfoText and prints it unchanged. The cell
            ' stays empty when that value is empty.
            Case "PRINTINFOTEXT" '=========================================================================================================================
              Dim sPrintInfoText As String
              sPrintInfoText = DataTypeFunctions.gsCStr(ClientValues.gvntGetClientValue(moClientInfo, "PrintVariants_PrintInfoText"))
              If sPrintInfoText <> "" Then
                sDataCodeText = sPrintInfoText
              End If


            ' Advances lOrderPosCounter and oCurrOrderPos to the next position. If the new
            ' position is deleted or has PosType 6, the loop keeps stepping while PosDeleted is
            ' non-zero and the last index is not yet reached. Example with 4 positions (indexes 0
            ' to 3): counter 1 and position 2 deleted moves to 2, then the loop moves on to 3.
            ' Called on the last index, the case instead clears mbPositionsRunning, which the Case
            ' Else branch uses to switch from position properties to order properties.
            Case "MOVENEXT" '=========================================================================================================================

              If lOrderPosCounter < (lOrderPosCount - 1) Then
                lOrderPosCounter = lOrderPosCounter + 1
                If lOrderDataType = wfEnOderDataType.Sales Then
                  oCurrOrderPos = oSalesOrder.Positions.oItem(lOrderPosCounter).oMember
                Else
                  oCurrOrderPos = oPurchaseOrder.Positions.get_oItem(lOrderPosCounter).oMember
                End If

                ' The loop condition tests only PosDeleted. A position that merely has PosType 6
                ' enters this block, but the loop ends at once and the position stays current.
                If (oCurrOrderPos.lProp("PosDeleted") <> 0) Or (oCurrOrderPos.lProp("PosType") = 6) Then
                  Do While (Not (oCurrOrderPos.lProp("PosDeleted") = 0 Or lOrderPosCounter = lOrderPosCount - 1))

                    If lOrderPosCounter < (lOrderPosCount - 1) Then
                      lOrderPosCounter = lOrderPosCounter + 1
                    End If

                    If lOrderDataType = wfEnOderDataType.Sales Then
                      oCurrOrderPos = oSalesOrder.Positions.oItem(lOrderPosCounter).oMember
                    Else
                      oCurrOrderPos = oPurchaseOrder.Positions.get_oItem(lOrderPosCounter).oMember
                    End If
                  Loop
                End If
              Else
                If lOrderPosCounter = (lOrderPosCount - 1) Then
                  mbPositionsRunning = False
                End If
              End If

            ' Jumps straight to the last index without checking PosDeleted. If the counter is
            ' already there, mbPositionsRunning is cleared in the same way as in MOVENEXT.
            Case "MOVELAST" '=========================================================================================================================

              lStartPos = lOrderPosCount - 1
              If lOrderPosCounter < lStartPos Then
                lOrderPosCounter = lStartPos
                If lOrderDataType = wfEnOderDataType.Sales Then
                  oCurrOrderPos = oSalesOrder.Positions.oItem(lOrderPosCounter).oMember
                Else
                  oCurrOrderPos = oPurchaseOrder.Positions.get_oItem(lOrderPosCounter).oMember
                End If
              Else
                If lOrderPosCounter = lStartPos Then
                  mbPositionsRunning = False
                End If
              End If

            ' Resets the counter to index 0 and loads that position. It neither skips deleted
            ' positions nor sets mbPositionsRunning back to True.
            Case "MOVEFIRST" '=========================================================================================================================

              lStartPos = lOrderPosCount - 1
              lOrderPosCounter = 0
              If lOrderDataType = wfEnOderDataType.Sales Then
                oCurrOrderPos = oSalesOrder.Positions.oItem(lOrderPosCounter).oMember
              Else
                oCurrOrderPos = oPurchaseOrder.Positions.get_oItem(lOrderPosCounter).oMember
              End If

            ' Mirror of MOVENEXT towards index 0. It steps back past deleted positions, but stops
            ' at 0 even when that one is deleted. When the counter is already 0 nothing changes,
            ' and mbPositionsRunning is left alone.
            Case "MOVEPREVIOUS" '=========================================================================================================================

              If lOrderPosCounter > 0 Then
                lOrderPosCounter = lOrderPosCounter - 1
                If lOrderDataType = wfEnOderDataType.Sales Then
                  oCurrOrderPos = oSalesOrder.Positions.oItem(lOrderPosCounter).oMember
                Else
                  oCurrOrderPos = oPurchaseOrder.Positions.get_oItem(lOrderPosCounter).oMember
                End If

                If (oCurrOrderPos.lProp("PosDeleted") <> 0) Or (oCurrOrderPos.lProp("PosType") = 6) Then
                  Do While (Not (oCurrOrderPos.lProp("PosDeleted") = 0 Or lOrderPosCounter = 0))
                    If lOrderPosCounter > 0 Then
                      lOrderPosCounter = lOrderPosCounter - 1
                    End If
                    If lOrderDataType = wfEnOderDataType.Sales Then
                      oCurrOrderPos = oSalesOrder.Positions.oItem(lOrderPosCounter).oMember
                    Else
                      oCurrOrderPos = oPurchaseOrder.Positions.get_oItem(lOrderPosCounter).oMember
                    End If
                  Loop
                End If
              End If


            ' ORDERSTART and ORDEREND are recognised but produce no text. Listing them keeps them
            ' out of the Case Else property lookup.
            Case "ORDERSTART" '=========================================================================================================================

            Case "ORDEREND" '=========================================================================================================================

            ' Builds an image URL from msWebPageRoot, the folder "/customupload/", the current
            ' database name passed through gsEncryptString, and the DocumentPath stored in
            ' tdDocuments for the position's document. A PosDocument of 0 or less gives an empty
            ' cell. The image height is msPosDocumentHeight in cm.
            Case "DOCUMENTPUB" '=========================================================================================================================

              lNodeID = oCurrOrderPos.lProp("PosDocument")
              If lNodeID > 0 Then
                sImgURL = msCurrentDatabase
                sImgURL = StringFunctions.gsEncryptString(sImgURL)
                sImgURL = msWebPageRoot & "/customupload/" & sImgURL & "/" & DataMethods.gsGetDBValue(moClientInfo, "DocumentPath", "tdDocuments", "DocumentID=" & lNodeID)
                sDataCodeText = "<IMG style='height:" & msPosDocumentHeight & "cm' SRC='" & sImgURL & "'>"

              Else
                sDataCodeText = ""
              End If

            ' Produces the same image tag as DOCUMENTPUB, but the link comes from
            ' DocDocumentsT.gsGetDocumentLink instead of being assembled from the upload folder.
            Case "DOCUMENT" '=========================================================================================================================

              lNodeID = oCurrOrderPos.lProp("PosDocument")
              If lNodeID > 0 Then
                sImgURL = DocDocumentsT.gsGetDocumentLink(moClientInfo, False, lNodeID, False, "", "_blank")
                sDataCodeText = "<IMG style='height:" & msPosDocumentHeight & "cm' SRC='" & sImgURL & "'>"
              Else
                sDataCodeText = ""
              End If

            ' The image is left out while mbInRepeatLastDesignRow is set, so a design row printed
            ' again does not show the picture a second time. The wfNoRepeat=-1 attribute marks the
            ' tag in the output.
            Case "DOCUMENTNOREPEAT" '=========================================================================================================================

              lNodeID = oCurrOrderPos.lProp("PosDocument")
              If (lNodeID > 0) And (mbInRepeatLastDesignRow = False) Then
                sImgURL = DocDocumentsT.gsGetDocumentLink(moClientInfo, False, lNodeID, False, "", "_blank")

                sDataCodeText = "<IMG wfNoRepeat=-1 style='height:" & msPosDocumentHeight & "cm' SRC='" & sImgURL & "'>"
              Else
                sDataCodeText = ""
              End If

            ' Reads the current tax entry (oCurrSalesTax or oCurrPurchaseTax), which is not
            ' assigned in this method, and always formats it with 2 decimals. For any other order
            ' data type the cell stays empty; TAXBASE below works the same way.
            Case "TAXVALUE" '=========================================================================================================================

              Select Case lOrderDataType
                Case wfEnOderDataType.Sales
                  sDataCodeText = DataTypeFunctions.gsFormatNumber(oCurrSalesTax.cTaxValue, 2)
                Case wfEnOderDataType.Purchase
                  sDataCodeText = DataTypeFunctions.gsFormatNumber(oCurrPurchaseTax.cTaxValue, 2)
              End Select

            Case "TAXBASE" '=========================================================================================================================

              Select Case lOrderDataType
                Case wfEnOderDataType.Sales
                  sDataCodeText = DataTypeFunctions.gsFormatNumber(oCurrSalesTax.cTaxBase, 2)
                Case wfEnOderDataType.Purchase
                  sDataCodeText = DataTypeFunctions.gsFormatNumber(oCurrPurchaseTax.cTaxBase, 2)
              End Select

            ' Prefers the tax key of the current position. Only when no position is loaded does it
            ' fall back to the key of the current tax entry.
            Case "TAXKEY" '=========================================================================================================================

              If (Not oCurrOrderPos Is Nothing) Then
                sDataCodeText = oCurrOrderPos.lProp("Taxkey").ToString
              Else
                Select Case lOrderDataType
                  Case wfEnOderDataType.Sales
                    sDataCodeText = oCurrSalesTax.lTaxKey.ToString
                  Case wfEnOderDataType.Purchase
                    sDataCodeText = oCurrPurchaseTax.lTaxKey.ToString
                End Select
              End If

            ' When Tax.glGetTaxCalculation returns 2 for the current entry's key, the literal "0"
            ' is printed instead of the rate. For any other result the rate is formatted with 2
            ' decimals.
            Case "TAXRATE" '=========================================================================================================================
              Select Case lOrderDataType
                Case wfEnOderDataType.Sales
                  lTaxKey = oCurrSalesTax.lTaxKey
                  cTaxRate = oCurrSalesTax.cTaxRate
                Case wfEnOderDataType.Purchase
                  lTaxKey = oCurrPurchaseTax.lTaxKey
                  cTaxRate = oCurrPurchaseTax.cTaxRate
              End Select

              If Tax.glGetTaxCalculation(moClientInfo, lTaxKey) = 2 Then
                sDataCodeText = "0"
              Else
                sDataCodeText = DataTypeFunctions.gsFormatNumber(cTaxRate, 2)
              End If

            ' When glGetTaxCalculation returns 2, the tax group description for the key is
            ' translated into the order language. Otherwise gsGetTaxInfoText is asked with True
            ' when the order's PriceType is 0, and with False for any other PriceType.
            Case "TAXINFOTEXT" '========================================================================================================================
              Select Case lOrderDataType
                Case wfEnOderDataType.Sales
                  lTaxKey = oCurrSalesTax.lTaxKey
                Case wfEnOderDataType.Purchase
                  lTaxKey = oCurrPurchaseTax.lTaxKey
              End Select
              If Tax.glGetTaxCalculation(moClientInfo, lTaxKey) = 2 Then
                sDataCodeText = Dictionary.gsTranslateUserLanguage(moClientInfo, Tax.gsGetTaxGroupDesc(moClientInfo, lTaxKey), oDynOrderMember.sProp("Language"))

              Else
                If oDynOrderMember.lProp("PriceType") = 0 Then
                  sDataCodeText = AspSalesTools.SalesOrderInfo.gsGetTaxInfoText(moClientInfo, True, oDynOrderMember.sProp("Language"))
                Else
                  sDataCodeText = AspSalesTools.SalesOrderInfo.gsGetTaxInfoText(moClientInfo, False, oDynOrderMember.sProp("Language"))
                End If
              End If

            ' Looks up PrintText for the current tax entry's key in tdTaxKeys and translates it
            ' into the language stored on the order member.
            Case "TAXPRINTTEXT"
              Select Case lOrderDataType
                Case wfEnOderDataType.Sales
                  lTaxKeyTable = oCurrSalesTax.lTaxKey
                Case wfEnOderDataType.Purchase
                  lTaxKeyTable = oCurrPurchaseTax.lTaxKey
              End Select
              Dim sTaxPrintText As String
              sTaxPrintText = DataMethods.gsGetDBValue(moClientInfo, "PrintText", "tdTaxKeys", "TaxKey=" & lTaxKeyTable)
              sTaxPrintText = Dictionary.gsTranslateUserLanguage(moClientInfo, sTaxPrintText, oDynOrderMember.sProp("Language"))
              sDataCodeText = sTaxPrintText

            Case "CURRENCYSIGN" '========================================================================================================================
              sDataCodeText = sCurrencySign

            ' Only translates the fixed label "% aus" into the order language; no order data is
            ' involved.
            Case "PERCENTFROM"
              sDataCodeText = Dictionary.gsTranslateUserLanguage(moClientInfo, "% aus", oDynOrderMember.sProp("Language"))

            ' Passes either the pending msTempText or the position's CustomTableHTML to
            ' msCheckTextPB, together with the width of the current cell. If msTempText is
            ' non-empty after that call, the design row is flagged for repetition; otherwise
            ' msCustomTableTableTag is cleared. Positions without CustomTableHTML skip all of this
            ' and print nothing.
            Case "CUSTOMTABLEHTML" '========================================================================================================================
              sCustomDataCodeText = oCurrOrderPos.sProp("CustomTableHTML")
              If sCustomDataCodeText <> "" Then
                If msTempText <> "" Then
                  sCustomDataCodeText = msCheckTextPB(msTempText, "CustomTableHTML", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                Else
                  sCustomDataCodeText = msCheckTextPB(sCustomDataCodeText, "CustomTableHTML", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                End If
                If (msTempText <> "") Then
                  mbRepeatLastDesignRow = True
                Else
                  msCustomTableTableTag = ""
                End If
              End If
              sDataCodeText = sCustomDataCodeText

            ' The source country is the country of the address of the current sales position's
            ' warehouse. When the warehouse has none, the division's general Country property is
            ' used. A found number is prefixed with the country, so country "XX" and number "1234"
            ' give "XX 1234"; an empty number stays empty, without a prefix.
            Case "DUTYRATENUMBERSOURCECOUNTRY" '========================================================================================================================
              Dim sDutyCountry As String
              Dim sDutyRateNumber As String
              lWareHouseID = oSalesOrder.Positions.oItem(lOrderPosCounter).oMember.lProp("WarehouseID")
              sDutyCountry = DataMethods.gsGetDBValue(moClientInfo, "Country", "tdWarehouses w INNER JOIN tdAddresses a ON w.AddressID=a.AddressID", "WarehouseID=" & lWareHouseID)
              If String.IsNullOrEmpty(sDutyCountry) Then
                sDutyCountry = GeneralProperties.gsGetGeneralProperty(moClientInfo, "Country", "", moClientInfo.oClientProperties.lDivisionNr)
              End If

              sDutyRateNumber = msGetDutyRateNumber(sDutyCountry)
              If Not String.IsNullOrEmpty(sDutyRateNumber) Then
                sDutyRateNumber = sDutyCountry & " " & sDutyRateNumber
              End If
              sDataCodeText = sDutyRateNumber

            ' The origin country is found as in the previous case. The destination is compared
            ' with it: nothing is printed when both share a non-empty CountryGroup in tdCountries
            ' or are the same country. Only otherwise is the destination's duty rate number
            ' returned, without a country prefix.
            Case "DUTYRATENUMBERTARGETCOUNTRY" '========================================================================================================================
              Dim sDutyCountry2 As String
              Dim sDutyCountrygroup As String
              Dim sDutyCountrygroup2 As String

              lWareHouseID = oSalesOrder.Positions.oItem(lOrderPosCounter).oMember.lProp("WarehouseID")
              sDutyCountry2 = DataMethods.gsGetDBValue(moClientInfo, "Country", "tdWarehouses w INNER JOIN tdAddresses a ON w.AddressID=a.AddressID", "WarehouseID=" & lWareHouseID)
              If String.IsNullOrEmpty(sDutyCountry2) Then
                sDutyCountry2 = GeneralProperties.gsGetGeneralProperty(moClientInfo, "Country", "", moClientInfo.oClientProperties.lDivisionNr)
              End If

              sDutyCountrygroup = DataMethods.gsGetDBValue(moClientInfo, "CountryGroup", "tdCountries", "CountryID=" & gs2Sql(sDutyCountry2))

              ' SACountry is taken as the destination only when both SACountry and SAName1 are
              ' filled. If either is empty, the order's Country is used instead.
              sNewCountrys = oSalesOrder.oMember.sProp("SACountry")
              If sNewCountrys = "" OrElse Not oSalesOrder.oMember.sProp("SAName1") <> "" Then
                sNewCountrys = oSalesOrder.oMember.sProp("Country")
              End If
              sDutyCountrygroup2 = DataMethods.gsGetDBValue(moClientInfo, "CountryGroup", "tdCountries", "CountryID=" & gs2Sql(sNewCountrys))

              If (Not String.IsNullOrEmpty(sDutyCountrygroup)) AndAlso (sDutyCountrygroup = sDutyCountrygroup2) Then
                sDataCodeText = ""
              ElseIf sDutyCountry2 = sNewCountrys Then
                sDataCodeText = ""
              Else
                sDataCodeText = msGetDutyRateNumber(sNewCountrys)
              End If

            ' Only positions with CombinationsMark 1 or IsResourceList set produce text. Purchase
            ' positions additionally need the general property External_ShowComponentPositions.
            ' The clsComb class attribute is swapped for a wfComb marker plus an inline font size
            ' taken from msSTDCombTextFontSize.
            Case "COMBINATIONS" '===================================================================================================================
              ' Records the member in which the text started, so later calls look up field widths
              ' against that member. HEADERTEXT, FOOTERTEXT and INFOPAYMENTPB clear it again once
              ' no text is pending.
              If msMemberIDbeforePB = "" Then
                msMemberIDbeforePB = msCurrMemberID
              End If

              If (oCurrOrderPos.lProp("CombinationsMark") = 1) Or (oCurrOrderPos.bProp("IsResourceList") = True) Then
                Select Case lOrderDataType
                  Case wfEnOderDataType.Sales
                    sCustomDataCodeText = AspSalesTools.SalesOrderInfo.gsGetCombinationsText(moClientInfo, oSalesOrder, oSalesOrder.Positions.oItem(lOrderPosCounter), -1)
                  Case wfEnOderDataType.Purchase
                    If GeneralProperties.gbGetGeneralProperty(moClientInfo, "External_ShowComponentPositions", False) Then
                      sCustomDataCodeText = AspPurchaseTools.PurchaseOrderInfo.gsGetCombinationsText(moClientInfo, oPurchaseOrder, oPurchaseOrder.Positions.get_oItem(lOrderPosCounter), -1)
                    End If
                End Select

                If sCustomDataCodeText <> "" Then
                  sCustomDataCodeText = StringFunctions.Replace(sCustomDataCodeText, "class=""clsComb""", "wfComb='combMarker' style='FONT-SIZE:" & msSTDCombTextFontSize & "pt'")
                End If

                ' The msCheckTextPB mode depends on whether the freshly generated text contains
                ' "trSerialNumbers". This test looks at the new text even when the pending
                ' msTempText is what actually gets passed on.
                If msTempText <> "" Then
                  If StringFunctions.InStr(1, sCustomDataCodeText, "trSerialNumbers") = 0 Then
                    sCustomDataCodeText = msCheckTextPB(msTempText, "Combinations_Variants_Only_TR", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                  Else
                    sCustomDataCodeText = msCheckTextPB(msTempText, "SerialNumbersComb", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                  End If
                Else
                  If StringFunctions.InStr(1, sCustomDataCodeText, "trSerialNumbers") = 0 Then
                    sCustomDataCodeText = msCheckTextPB(sCustomDataCodeText, "Combinations_Variants_Only_TR", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                  Else
                    sCustomDataCodeText = msCheckTextPB(sCustomDataCodeText, "SerialNumbersComb", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                  End If
                End If

                If (msTempText <> "") Then
                  mbRepeatLastDesignRow = True
                End If
              End If

              sDataCodeText = sCustomDataCodeText

            ' Works like COMBINATIONS but builds text for sales positions only, styles it with an
            ' inline size plus Arial, and uses the CustomTableHTML mode. The repeat flag below is
            ' set whenever msTempText is pending, even for positions that have no combinations.
            Case "COMBINATIONSTABLE" '===================================================================================================================
              If msMemberIDbeforePB = "" Then
                msMemberIDbeforePB = msCurrMemberID
              End If

              If (oCurrOrderPos.lProp("CombinationsMark") = 1) Or (oCurrOrderPos.bProp("IsResourceList") = True) Then
                Select Case lOrderDataType
                  Case wfEnOderDataType.Sales
                    sCustomDataCodeText = AspSalesTools.SalesOrderInfo.gsGetCombinationsText(moClientInfo, oSalesOrder, oSalesOrder.Positions.oItem(lOrderPosCounter), -1)
                  Case wfEnOderDataType.Purchase
                End Select

                If sCustomDataCodeText <> "" Then
                  sCustomDataCodeText = StringFunctions.Replace(sCustomDataCodeText, "class=""clsComb""", "style='FONT-SIZE:" & msSTDCombTextFontSize & "pt;FONT-FAMILY: arial'")
                End If

                If msTempText <> "" Then
                  sCustomDataCodeText = msCheckTextPB(msTempText, "CustomTableHTML", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                Else
                  sCustomDataCodeText = msCheckTextPB(sCustomDataCodeText, "CustomTableHTML", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                End If
              End If

              If (msTempText <> "") Then
                mbRepeatLastDesignRow = True
              End If

              sDataCodeText = sCustomDataCodeText

            ' Returns the restyled combinations text in one piece, without any msCheckTextPB
            ' handling. Only CombinationsMark is tested here; IsResourceList is ignored.
            Case "COMBINATIONSOLD" '===================================================================================================================

              If (oCurrOrderPos.lProp("CombinationsMark") = 1) Then
                Select Case lOrderDataType
                  Case wfEnOderDataType.Sales
                    sCustomDataCodeText = AspSalesTools.SalesOrderInfo.gsGetCombinationsText(moClientInfo, oSalesOrder, oSalesOrder.Positions.oItem(lOrderPosCounter), -1)
                  Case wfEnOderDataType.Purchase
                End Select
                If sCustomDataCodeText <> "" Then
                  sCustomDataCodeText = StringFunctions.Replace(sCustomDataCodeText, "class=""clsComb""", "style='FONT-SIZE:" & msSTDCombTextFontSize & "pt;FONT-FAMILY: arial'")
                End If
              End If

              sDataCodeText = sCustomDataCodeText


            ' The clsComb class attribute is replaced by msFormSTDFontSize padded with spaces, so
            ' the combination rows take the form's standard font setting. The text always goes
            ' through the Combinations_Variants_Only_TR mode.
            Case "COMBINATIONSFRMS" '===================================================================================================================

              If msMemberIDbeforePB = "" Then
                msMemberIDbeforePB = msCurrMemberID
              End If

              If (oCurrOrderPos.lProp("CombinationsMark") = 1) Or (oCurrOrderPos.bProp("IsResourceList") = True) Then
                Select Case lOrderDataType
                  Case wfEnOderDataType.Sales
                    sCustomDataCodeText = AspSalesTools.SalesOrderInfo.gsGetCombinationsText(moClientInfo, oSalesOrder, oSalesOrder.Positions.oItem(lOrderPosCounter), -1)
                  Case wfEnOderDataType.Purchase
                End Select

                If sCustomDataCodeText <> "" Then
                  sCustomDataCodeText = StringFunctions.Replace(sCustomDataCodeText, "class=""clsComb""", " " & msFormSTDFontSize & " ")
                End If

                If msTempText <> "" Then
                  sCustomDataCodeText = msCheckTextPB(msTempText, "Combinations_Variants_Only_TR", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                Else
                  sCustomDataCodeText = msCheckTextPB(sCustomDataCodeText, "Combinations_Variants_Only_TR", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                End If
              End If

              If (msTempText <> "") Then
                mbRepeatLastDesignRow = True
              End If

              sDataCodeText = sCustomDataCodeText

            ' Builds the variants text for the current position and offers it to the
            ' AspPrintDataFunctionsVariants/GetVariantsText event through oVarOrderInfo, together
            ' with the order and the position. A handler can rewrite VarText, and can set
            ' NoClassReplace to keep its own clsComb styling.
            Case "VARIANTS" '========================================================================================================================

              Dim oVarOrderInfo As DynamicObject = New DynamicObject
              Select Case lOrderDataType
                Case wfEnOderDataType.Sales
                  sCustomDataCodeText = AspSalesTools.SalesOrderInfo.gsGetVariantsText(moClientInfo, oSalesOrder, oSalesOrder.Positions.oItem(lOrderPosCounter), True)
                  oVarOrderInfo.Prop("Order") = oSalesOrder
                  oVarOrderInfo.Prop("Pos") = oSalesOrder.Positions.oItem(lOrderPosCounter)
                Case wfEnOderDataType.Purchase
                  sCustomDataCodeText = AspPurchaseTools.PurchaseOrderInfo.gsGetVariantsText(moClientInfo, oPurchaseOrder, oPurchaseOrder.Positions.get_oItem(lOrderPosCounter), True)
                  oVarOrderInfo.Prop("Order") = oPurchaseOrder
                  oVarOrderInfo.Prop("Pos") = oPurchaseOrder.Positions.get_oItem(lOrderPosCounter)
              End Select

              If msMemberIDbeforePB = "" Then
                msMemberIDbeforePB = msCurrMemberID
              End If

              If sCustomDataCodeText <> "" Then
                'Event aufrufen und evtl. Varianten Text anpassen
                '------------------------------------------------
                oVarOrderInfo.Prop("VarText") = sCustomDataCodeText
                SysEvents.gbRaiseBeforeEventObject(moClientInfo, "AspPrintDataFunctionsVariants", "GetVariantsText", "", oVarOrderInfo)
                sCustomDataCodeText = oVarOrderInfo.sProp("VarText")

                ' Unless a handler set NoClassReplace, the class attribute becomes an inline size
                ' plus Arial style, as in the other combination codes.
                If Not oVarOrderInfo.bProp("NoClassReplace") Then
                  sCustomDataCodeText = StringFunctions.Replace(sCustomDataCodeText, "class=""clsComb""", "style='FONT-SIZE:" & msSTDCombTextFontSize & "pt;FONT-FAMILY: arial'")
                  If sCustomDataCodeText <> "" Then
                    sCustomDataCodeText = StringFunctions.Replace(sCustomDataCodeText, "class=""clsComb""", "style='FONT-SIZE:" & msSTDCombTextFontSize & "pt;FONT-FAMILY: arial'")
                  End If
                End If

                ' The trSerialNumbers test picks the SerialNumbers or Combinations_Variants mode.
                ' As in COMBINATIONS, it inspects the new text even when the pending msTempText is
                ' what gets passed on.
                If msTempText <> "" Then
                  If StringFunctions.InStr(1, sCustomDataCodeText, "trSerialNumbers") = 0 Then
                    sCustomDataCodeText = msCheckTextPB(msTempText, "Combinations_Variants", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                  Else
                    sCustomDataCodeText = msCheckTextPB(msTempText, "SerialNumbers", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                  End If
                Else
                  If StringFunctions.InStr(1, sCustomDataCodeText, "trSerialNumbers") = 0 Then
                    sCustomDataCodeText = msCheckTextPB(sCustomDataCodeText, "Combinations_Variants", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                  Else
                    sCustomDataCodeText = msCheckTextPB(sCustomDataCodeText, "SerialNumbers", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                  End If
                End If

                If msTempText <> "" Then
                  mbRepeatLastDesignRow = True
                End If
              End If
              sDataCodeText = sCustomDataCodeText

            ' Variants text with the class swapped for an inline style, without the event and
            ' without msCheckTextPB. Any order data type other than sales is treated as purchase
            ' here.
            Case "VARIANTSOLD" '========================================================================================================================
              If lOrderDataType = wfEnOderDataType.Sales Then
                sCustomDataCodeText = AspSalesTools.SalesOrderInfo.gsGetVariantsText(moClientInfo, oSalesOrder, oSalesOrder.Positions.oItem(lOrderPosCounter), True)
              Else
                sCustomDataCodeText = AspPurchaseTools.PurchaseOrderInfo.gsGetVariantsText(moClientInfo, oPurchaseOrder, oPurchaseOrder.Positions.get_oItem(lOrderPosCounter), True)
              End If

              If sCustomDataCodeText <> "" Then
                sCustomDataCodeText = StringFunctions.Replace(sCustomDataCodeText, "class=""clsComb""", "style='FONT-SIZE:" & msSTDCombTextFontSize & "pt;FONT-FAMILY: arial'")
              End If

              sDataCodeText = sCustomDataCodeText

            ' The position long text comes from msAddNodeProp and is then XML-decoded. Embedded
            ' "$Doc," markers are replaced by msFillDocuments.
            Case "POSTEXT" '========================================================================================================================
              sDataCodeText = msXMLDecode(msAddNodeProp(sDataCode, oCurrOrderPos, 0))
              If StringFunctions.InStr(1, sDataCodeText, "$Doc,") > 0 Then
                sDataCodeText = msFillDocuments(moClientInfo, sDataCodeText)
              End If

            ' Produces the same text, but every "size=" is removed and "font-size:" is renamed
            ' "font_size:". Browsers ignore that unknown CSS property, so the text takes the
            ' surrounding font size.
            Case "POSTEXTFRMS" '===================================================================================================================
              sDataCodeText = msXMLDecode(StringFunctions.Replace(msAddNodeProp(DataCode:="POSTEXT", oDictionary:=oCurrOrderPos, lFormat:=0), "size=", ""))
              sDataCodeText = StringFunctions.Replace(sDataCodeText, "font-size:", "font_size:")
              If StringFunctions.InStr(1, sDataCodeText, "$Doc,") > 0 Then
                sDataCodeText = msFillDocuments(moClientInfo, sDataCodeText)
              End If

            ' Position text that can continue over several repeats of the design row. Each call
            ' continues the pending msTempText or starts from the position text. It splits off
            ' anything after a $FF$ marker, runs the current part through msCheckTextPB, and
            ' carries the remainder in msTempText.
            Case "POSTEXTPB" '========================================================================================================================
              sTempFindText = ""
              sPostText = msXMLDecode(msAddNodeProp(DataCode:="POSTEXT", oDictionary:=oCurrOrderPos, lFormat:=0))
              If StringFunctions.InStr(1, sPostText, "$Doc,") > 0 Then
                sPostText = msFillDocuments(moClientInfo, sPostText)
              End If

              If msMemberIDbeforePB = "" Then
                msMemberIDbeforePB = msCurrMemberID
              End If

              ' Up to five characters configured in PrintPosTextReplaceChar1 to 5 each get a space
              ' appended wherever they occur. For "/" the closing-tag prefix "</" is parked as
              ' $$MFRPL$$ first and restored afterwards, so tags stay intact: "a/b</p>" becomes
              ' "a/ b</p>".
              For lIndex = 1 To 5
                sTemp = GeneralProperties.gsGetGeneralProperty(moClientInfo, "PrintPosTextReplaceChar" & lIndex)
                If sTemp <> "" Then
                  If sTemp = "/" Then
                    sPostText = StringFunctions.Replace(sPostText, "</", "$$MFRPL$$", bBinaryMode:=False)
                  End If
                  sPostText = StringFunctions.Replace(sPostText, sTemp, sTemp & " ")
                  If sTemp = "/" Then
                    sPostText = StringFunctions.Replace(sPostText, "$$MFRPL$$", "</", bBinaryMode:=False)
                  End If
                End If
              Next

              ' $FF$ splits the text. Everything after the 4-character marker is held back in
              ' sTempFindText, and only the part before it is kept for now; for "abc$FF$def" the
              ' marker is at 4, so "abc" is kept and "def" is held back. When msTempText is
              ' pending, the marker is searched in that text instead of in the position text.
              If msTempText <> "" Then
                lStartFrmS = StringFunctions.InStr(-1, msTempText, "$FF$", True)
                If lStartFrmS <> 0 Then
                  sTempFindText = StringFunctions.Mid(msTempText, lStartFrmS + 4)
                  msTempText = StringFunctions.Left(msTempText, lStartFrmS - 1)
                End If
              Else
                lStartFrmS = StringFunctions.InStr(-1, sPostText, "$FF$", True)
                If lStartFrmS <> 0 Then
                  sTempFindText = StringFunctions.Mid(sPostText, lStartFrmS + 4)
                  sPostText = StringFunctions.Left(sPostText, lStartFrmS - 1)
                End If
              End If

              ' An empty position text prints nothing. Otherwise the pending msTempText, when
              ' present, is what goes to msCheckTextPB rather than the freshly built text.
              If sPostText <> "" Then
                If msTempText <> "" Then
                  sPostText = msCheckTextPB(msTempText, "PosText", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                Else
                  sPostText = msCheckTextPB(sPostText, "PosText", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                End If
              End If

              ' For held-back text, mnCurrPageSize becomes the form height minus the footer height
              ' (for example 29.7 - 3 = 26.7) and mnCurrPageRestHeight becomes 0. The held-back
              ' part is appended to msTempText behind a new $FF$, so a later call splits it off
              ' again.
              If sTempFindText <> "" Then
                mnCurrPageSize = myVal(msFormHeight) - mnCurrFooterHeight
                mnCurrPageRestHeight = 0
                If msTempText <> "" Then
                  msTempText = msTempText & "$FF$" & sTempFindText
                Else
                  msTempText = sTempFindText
                End If
              End If

              ' Any pending msTempText flags this design row to be printed again.
              If (msTempText <> "") Then
                mbRepeatLastDesignRow = True
              End If

              sDataCodeText = sPostText

            ' Form variant of POSTEXTPB. Inline sizes are neutralised as in POSTEXTFRMS. Unless
            ' PrintFormNoTableFontReplace is set, tables in the text get the form font and the
            ' clsPosTextTable class.
            Case "POSTEXTFRMSPB" '========================================================================================================================
              sTempFindText = ""

              sPostText = msXMLDecode(StringFunctions.Replace(msAddNodeProp(DataCode:="POSTEXT", oDictionary:=oCurrOrderPos, lFormat:=0), "size=", ""))
              ' "<table>" first becomes "<table " plus msFormSTDFontSize plus ">". The second
              ' replacement then also catches that result, so bare tables and tables with
              ' attributes both gain the class.
              If Not GeneralProperties.gbGetGeneralProperty(moClientInfo, "PrintFormNoTableFontReplace", False) AndAlso StringFunctions.InStr(-1, sPostText, "<table") > 0 Then
                sPostText = StringFunctions.Replace(sPostText, "font-size:", "font_size:")
                sPostText = StringFunctions.Replace(sPostText, "<table>", "<table " & msFormSTDFontSize & ">")
                sPostText = StringFunctions.Replace(sPostText, "<table ", "<table class=""clsPosTextTable"" ")
              Else
                sPostText = StringFunctions.Replace(sPostText, "font-size:", "font_size:")
              End If

              ' $Doc, im Poslangtext sind Grafiken zu berücksichtigen und durch die Grafiken zu ersetzen
              If StringFunctions.InStr(1, sPostText, "$Doc,") > 0 Then
                sPostText = msFillDocuments(moClientInfo, sPostText)
              End If

              If msMemberIDbeforePB = "" Then
                msMemberIDbeforePB = msCurrMemberID
              End If

              For lIndex = 1 To 5
                sTemp = GeneralProperties.gsGetGeneralProperty(moClientInfo, "PrintPosTextReplaceChar" & lIndex)
                If sTemp <> "" Then
                  If sTemp = "/" Then
                    sPostText = StringFunctions.Replace(sPostText, "</", "$$MFRPL$$", bBinaryMode:=False)
                  End If
                  sPostText = StringFunctions.Replace(sPostText, sTemp, sTemp & " ")
                  If sTemp = "/" Then
                    sPostText = StringFunctions.Replace(sPostText, "$$MFRPL$$", "</", bBinaryMode:=False)
                  End If
                End If
              Next

              If msTempText <> "" Then
                lStartFrmS = StringFunctions.InStr(-1, msTempText, "$FF$", True)
                If lStartFrmS <> 0 Then
                  sTempFindText = StringFunctions.Mid(msTempText, lStartFrmS + 4)
                  msTempText = StringFunctions.Left(msTempText, lStartFrmS - 1)
                End If
              Else
                lStartFrmS = StringFunctions.InStr(-1, sPostText, "$FF$", True)
                If lStartFrmS <> 0 Then
                  sTempFindText = StringFunctions.Mid(sPostText, lStartFrmS + 4)
                  sPostText = StringFunctions.Left(sPostText, lStartFrmS - 1)
                End If
              End If

              ' Unlike POSTEXTPB, the field width here is looked up against msCurrMemberID rather
              ' than msMemberIDbeforePB.
              If sPostText <> "" Then
                If msTempText <> "" Then
                  sPostText = msCheckTextPB(msTempText, "PosText", mnGetFieldWidth(mlCurrRow, mlCurrCol, msCurrMemberID))
                Else
                  sPostText = msCheckTextPB(sPostText, "PosText", mnGetFieldWidth(mlCurrRow, mlCurrCol, msCurrMemberID))
                End If
              End If

              If sTempFindText <> "" Then
                mnCurrPageSize = myVal(msFormHeight) - mnCurrFooterHeight
                mnCurrPageRestHeight = 0
                If msTempText <> "" Then
                  msTempText = msTempText & "$FF$" & sTempFindText
                Else
                  msTempText = sTempFindText
                End If
              End If

              ' mlDesignRowRepeatCounter counts consecutive repeats and is shared with the header,
              ' footer and payment cases. It is reset here only when no repeat of the design row
              ' is pending at all.
              If msTempText <> "" Then
                mbRepeatLastDesignRow = True
                mlDesignRowRepeatCounter += 1
              Else
                If Not mbRepeatLastDesignRow Then
                  mlDesignRowRepeatCounter = 0
                End If
              End If

              sDataCodeText = sPostText

              ' With bMakePreviewPBButtons the text is wrapped in a div that turns yellow on
              ' hover. On double-click it calls mEditMemoText with the order and position IDs, and
              ' the try/catch in the handler stops script errors from reaching the page.
              If bMakePreviewPBButtons Then
                sDataCodeText = "<div  ondblclick='try{mEditMemoText(" & oCurrOrderPos.lProp("OrderID") & "," & oCurrOrderPos.lProp("OrderPosID") & ");}catch(e){}'  style='background-Color:''" &
                  "  onmouseout=""this.style.backgroundColor='';""  onmouseover=""this.style.backgroundColor='yellow';""> " & sDataCodeText
                sDataCodeText &= "</div>"

              End If

              ' The outer div applies the form's standard font setting to the whole position text,
              ' including the preview wrapper.
              sDataCodeText = "<div " & msFormSTDFontSize & " >" & sDataCodeText & "</div>"

              ' More than 25 consecutive repeats clear both the repeat flag and the counter, so
              ' this row stops being repeated even if msTempText still holds text.
              If mlDesignRowRepeatCounter > 25 Then
                mbRepeatLastDesignRow = False
                mlDesignRowRepeatCounter = 0
              End If


            ' msAddNodeProp is given the code itself, so it resolves POSTEXTINTERACT (and
            ' POSTEXTOLD below) rather than POSTEXT. The result is XML-decoded, with no $Doc
            ' replacement and no msCheckTextPB handling.
            Case "POSTEXTINTERACT"
              sDataCodeText = msXMLDecode(msAddNodeProp(sDataCode, oCurrOrderPos, 0))

            Case "POSTEXTOLD"
              sDataCodeText = msXMLDecode(msAddNodeProp(sDataCode, oCurrOrderPos, 0))


            ' A label only for positions with a non-zero Discount. DiscountType 2 selects
            ' "Aufschlag" and any other type "Rabatt"; both are translated and followed by "(%)".
            Case "DISCOUNTINFOTEXT" '==============================================================================================================================================================
              If oCurrOrderPos.cProp("Discount") <> 0 Then
                If oCurrOrderPos.lProp("DiscountType") = 2 Then
                  sDataCodeText = Dictionary.gsTranslateUserLanguage(moClientInfo, "Aufschlag", oDynOrderMember.sProp("Language")) & "(%)"
                Else
                  sDataCodeText = Dictionary.gsTranslateUserLanguage(moClientInfo, "Rabatt", oDynOrderMember.sProp("Language")) & "(%)"
                End If
              Else
                sDataCodeText = ""
              End If

            ' mbDiscountPrinted is set on every call, even when the position has no discount. The
            ' text joins the label, Discount and DiscountS, each formatted with lBreakType; label
            ' "Rabatt", Discount "10" and DiscountS "5.00" give "Rabatt 10 %   5.00".
            Case "DISCOUNTCOMPLETE" '==============================================================================================================================================================
              mbDiscountPrinted = True
              If oCurrOrderPos.cProp("Discount") <> 0 Then
                If oCurrOrderPos.lProp("DiscountType") = 2 Then
                  sDataCodeText = Dictionary.gsTranslateUserLanguage(moClientInfo, "Aufschlag", oDynOrderMember.sProp("Language")) & " " &
                  msAddNodeProp(DataCode:="Discount", oDictionary:=oCurrOrderPos, lFormat:=lBreakType) & " %   " &
                  msAddNodeProp(DataCode:="DiscountS", oDictionary:=oCurrOrderPos, lFormat:=lBreakType)
                Else
                  sDataCodeText = Dictionary.gsTranslateUserLanguage(moClientInfo, "Rabatt", oDynOrderMember.sProp("Language")) & " " &
                  msAddNodeProp(DataCode:="Discount", oDictionary:=oCurrOrderPos, lFormat:=lBreakType) & " %   " &
                  msAddNodeProp(DataCode:="DiscountS", oDictionary:=oCurrOrderPos, lFormat:=lBreakType)
                End If
              Else
                sDataCodeText = ""
              End If

            ' Shows the position's ReferenceNumber with the label from
            ' SalesPrint_CustomerPurchaseNumberText, defaulting to "Ihre Artikelnummer". Only when
            ' ReferenceNumber is empty does it fall back to PurchaseNumber with
            ' PurchasePrint_PurchaseNumberText, defaulting to "Bestellnummer". Labels are
            ' translated and joined to the value with ": ".
            Case "REFERENCEARTTEXT" '==========================================================================================================================
              sCustomDataCodeText = oCurrOrderPos.sProp("ReferenceNumber")
              If sCustomDataCodeText <> "" Then
                Dim sGeneralPropName As String
                sGeneralPropName = GeneralProperties.gsGetGeneralProperty(moClientInfo, "SalesPrint_CustomerPurchaseNumberText")
                If sGeneralPropName = "" Then  'DEFAULT
                  sGeneralPropName = "Ihre Artikelnummer"
                End If
                sCustomDataCodeText = Dictionary.gsTranslateUserLanguage(moClientInfo, sGeneralPropName, oDynOrderMember.sProp("Language")) & ": " & sCustomDataCodeText
              Else
                sCustomDataCodeText = oCurrOrderPos.sProp("PurchaseNumber")
                If sCustomDataCodeText <> "" Then
                  Dim sGeneralPropName As String
                  sGeneralPropName = GeneralProperties.gsGetGeneralProperty(moClientInfo, "PurchasePrint_PurchaseNumberText")
                  If sGeneralPropName = "" Then  'DEFAULT
                    sGeneralPropName = "Bestellnummer"
                  End If

                  sCustomDataCodeText = Dictionary.gsTranslateUserLanguage(moClientInfo, sGeneralPropName, oDynOrderMember.sProp("Language")) & ": " & sCustomDataCodeText
                End If
              End If

              sDataCodeText = sCustomDataCodeText

            ' Line feeds in the order's FooterText become <br>. A $FF$ already in the text is
            ' replaced by the msGetPageBreakTop output and raises mnPageCounter by one. With
            ' mbFooterPB set, the text first goes through msCheckTextPB in HeaderFooter mode with
            ' width 17, and markers in that result are handled the same way. If none appear, the
            ' unprocessed text is printed.
            Case "FOOTERTEXTOLD" '=========================================================================================================================
              sFooterText = StringFunctions.Replace(oDynOrderMember.sProp("FooterText"), StringFunctions.Chr(10), "<br>", bBinaryMode:=False)
              ' Runs of two spaces become "&nbsp " so they survive HTML whitespace collapsing,
              ' e.g. "a  b" becomes "a&nbsp b".
              If mbReplaceCHR32 Then
                sFooterText = StringFunctions.Replace(sFooterText, StringFunctions.Chr(32) & StringFunctions.Chr(32), "&nbsp" & StringFunctions.Chr(32))
              End If

              ' For mnMemberTypeID 5 a translated notice is printed instead of the text, and Exit
              ' Select skips the rest of the case.
              If mnMemberTypeID = 5 Then
                'muss abgefangen werden
                sDataCodeText = Dictionary.gsTranslate(moClientInfo, "Der DataCode (FOOTERTEXT) kann nicht im Seitenfuß ausgegeben werden. Ändern Sie Ihr Layout.")
                Exit Select
              End If

              If sFooterText <> "" Then
                If StringFunctions.InStr(1, sFooterText, "$FF$", True) > 0 Then
                  sDataCodeText = StringFunctions.Replace(sFooterText, "$FF$", msGetPageBreakTop(DataTypeFunctions.glCInt(msCurrMemberID), msFormID, msPreview), bBinaryMode:=False)
                  mnPageCounter = mnPageCounter + 1
                ElseIf mbFooterPB Then
                  sFooterTextPB = msCheckTextPB(sFooterText, "HeaderFooter", 17)
                  If StringFunctions.InStr(1, sFooterTextPB, "$FF$", True) > 0 Then
                    sDataCodeText = StringFunctions.Replace(sFooterTextPB, "$FF$", msGetPageBreakTop(DataTypeFunctions.glCInt(msCurrMemberID), msFormID, msPreview), bBinaryMode:=False)
                    mnPageCounter += 1
                  Else
                    sDataCodeText = sFooterText
                  End If
                Else
                  sDataCodeText = sFooterText
                End If
              End If

            ' Same flow as FOOTERTEXTOLD, applied to the order's HeaderText and switched by
            ' mbHeaderPB.
            Case "HEADERTEXTOLD" '==========================================================================================================================
              sHeaderText = StringFunctions.Replace(oDynOrderMember.sProp("HeaderText"), StringFunctions.Chr(10), "<br>", bBinaryMode:=False)
              If mbReplaceCHR32 Then
                sHeaderText = StringFunctions.Replace(sHeaderText, StringFunctions.Chr(32) & StringFunctions.Chr(32), "&nbsp" & StringFunctions.Chr(32))
              End If

              If mnMemberTypeID = 5 Then
                'muss abgefangen werden
                sDataCodeText = Dictionary.gsTranslate(moClientInfo, "Der DataCode (HEADERTEXT) kann nicht im Seitenfuß ausgegeben werden. Ändern Sie Ihr Layout.")
                Exit Select
              End If

              If sHeaderText <> "" Then
                If StringFunctions.InStr(1, sHeaderText, "$FF$", True) > 0 Then
                  sDataCodeText = StringFunctions.Replace(sHeaderText, "$FF$", msGetPageBreakTop(DataTypeFunctions.glCInt(msCurrMemberID), msFormID, msPreview), bBinaryMode:=False)
                  mnPageCounter = mnPageCounter + 1
                ElseIf mbHeaderPB Then
                  sHeaderTextPB = msCheckTextPB(sHeaderText, "HeaderFooter", 17)
                  If StringFunctions.InStr(1, sHeaderTextPB, "$FF$", True) > 0 Then
                    sDataCodeText = StringFunctions.Replace(sHeaderTextPB, "$FF$", msGetPageBreakTop(DataTypeFunctions.glCInt(msCurrMemberID), msFormID, msPreview), bBinaryMode:=False)
                    mnPageCounter += 1
                  Else
                    sDataCodeText = sHeaderText
                  End If
                Else
                  sDataCodeText = sHeaderText
                End If
              End If


            ' Header text that can continue over repeats. Line feeds become <br>, and only the
            ' FORMAT variant keeps double spaces via &nbsp. The $FF$ split, the msCheckTextPB call
            ' and the page-size reset follow POSTEXTPB, but this case uses HeaderFooterNew mode
            ' and sets mbRepeatLastHeaderDesignRow.
            Case "HEADERTEXT", "HEADERTEXTFORMAT" '==========================================================================================================================
              Dim sHeaderFooterText As String
              sHeaderFooterText = ""


              sHeaderText = StringFunctions.Replace(oDynOrderMember.sProp("HeaderText"), StringFunctions.Chr(10), "<br>", bBinaryMode:=False)
              ' UCase(sDataCode) works here because the outer Select matched on the upper-cased
              ' code, so either spelling of the FORMAT variant takes this branch.
              If StringFunctions.UCase(sDataCode) = "HEADERTEXTFORMAT" Then
                sHeaderText = StringFunctions.Replace(sHeaderText, StringFunctions.Chr(32) & StringFunctions.Chr(32), "&nbsp" & StringFunctions.Chr(32))
              End If

              If msMemberIDbeforePB = "" Then
                msMemberIDbeforePB = msCurrMemberID
              End If

              If msTempText <> "" Then
                lStartFrmS = StringFunctions.InStr(-1, msTempText, "$FF$", True)
                If lStartFrmS <> 0 Then
                  sHeaderFooterText = StringFunctions.Mid(msTempText, lStartFrmS + 4)
                  msTempText = StringFunctions.Left(msTempText, lStartFrmS - 1)
                End If
              Else
                lStartFrmS = StringFunctions.InStr(-1, sHeaderText, "$FF$", True)
                If lStartFrmS <> 0 Then
                  sHeaderFooterText = StringFunctions.Mid(sHeaderText, lStartFrmS + 4)
                  sHeaderText = StringFunctions.Left(sHeaderText, lStartFrmS - 1)
                End If
              End If

              If sHeaderText <> "" Then
                If msTempText <> "" Then
                  sHeaderText = msCheckTextPB(msTempText, "HeaderFooterNew", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                Else
                  sHeaderText = msCheckTextPB(sHeaderText, "HeaderFooterNew", mnGetFieldWidth(mlCurrRow, mlCurrCol, msMemberIDbeforePB))
                End If

              End If

              If sHeaderFooterText <> "" Then
                mnCurrPageSize = myVal(msFormHeight) - mnCurrFooterHeight
                mnCurrPageRestHeight = 0
                If msTempText <> "" Then
                  msTempText = msTempText & "$FF$" & sHeaderFooterText
                Else
                  msTempText = sHeaderFooterText
                End If
              End If

              ' With nothing pending, msMemberIDbeforePB is cleared, so the next continued text
              ' records its own member.
              If msTempText <> "" Then
                mbRepeatLastHeaderDesignRow = True
                mlDesignRowRepeatCounter += 1
              Else
                msMemberIDbeforePB = ""
              End If

              ' When the shared counter reaches 10, the header repeat flag and the counter are
              ' cleared. This caps how often this row is printed again in succession.
              If mlDesignRowRepeatCounter >= 10 Then
                mbRepeatLastHeaderDesignRow = False
                mlDesignRowRepeatCounter = 0
              End If

              sDataCodeText = sHeaderText

            ' Toggles on successive calls. The first call sets mbRepeatLastHeaderDesignRow and
            ' sets mlDesignRowRepeatCounterDoPageBreak to 1. The next call clears both and also
            ' the shared repeat counter. The cell itself is always empty.
            Case "DOPAGEBREAK" '=========================================================================================================================


              If mlDesignRowRepeatCounterDoPageBreak = 1 Then
                mbRepeatLastHeaderDesignRow = False
                mlDesignRowRepeatCounterDoPageBreak = 0
                mlDesignRowRepeatCounter = 0
              Else
                mbRepeatLastHeaderDesignRow = True
                mlDesignRowRepeatCounterDoPageBreak = 1
              End If


              sDataCodeText = ""
            ' Returns only the literal placeholder "$DOPAGEBREAKCOND$"; nothing in this method
            ' acts on it.
            Case "DOPAGEBREAKCOND" '===============================================
              sDataCodeText = "$DOPAGEBREAKCOND$"

            ' The same toggle as DOPAGEBREAK, applied to mbRepeatLastDesignRow. It leaves
            ' mlDesignRowRepeatCounter untouched.
            Case "DOPAGEBREAKPOS" '========================================================================================================================

              If mlDesignRowRepeatCounterDoPageBreak = 1 Then
                mbRepeatLastDesignRow = False
                mlDesignRowRepeatCounterDoPageBreak = 0
              Else
                mbRepeatLastDesignRow = True
                mlDesignRowRepeatCounterDoPageBreak = 1
              End If

              sDataCodeText = ""

            ' Footer text that can continue over repeats, built in the same way as HEADERTEXT. It
            ' also reserves for the rows below the current one in the member.
            Case "FOOTERTEXT", "FOOTERTEXTFORMAT" '=========================================================================================================================
              Dim sFooterFooterText As String
              sFooterFooterText = ""

              ' CR LF pairs are replaced before lone line feeds. In the reverse order a CR LF
              ' would leave its CR in front of the <br>.
              sFooterText = StringFunctions.Replace(oDynOrderMember.sProp("FooterText"), StringFunctions.vbCrLf, "<br>", bBinaryMode:=False)
              sFooterText = StringFunctions.Replace(sFooterText, StringFunctions.Chr(10), "<br>", bBinaryMode:=False)

              If StringFunctions.UCase(sDataCode) = "FOOTERTEXTFORMAT" Then
                sFooterText = StringFunctions.Replace(sFooterText, StringFunctions.Chr(32) & StringFunctions.Chr(32), "&nbsp" & StringFunctions.Chr(32))
              End If

              If msTempText <> "" Then
                lStartFrmS = StringFunctions.InStr(-1, msTempText, "$FF$", True)
                If lStartFrmS <> 0 Then
                  sFooterFooterText = StringFunctions.Mid(msTempText, lStartFrmS + 4)
                  msTempText = StringFunctions.Left(msTempText, lStartFrmS - 1)
                End If
              Else
                lStartFrmS = StringFunctions.InStr(-1, sFooterText, "$FF$", True)
                If lStartFrmS <> 0 Then
                  sFooterFooterText = StringFunctions.Mid(sFooterText, lStartFrmS + 4)
                  sFooterText = StringFunctions.Left(sFooterText, lStartFrmS - 1)
                End If
              End If


              ' Sums the RowHeight tags of all rows after the current row in this member and
              ' passes the total to msCheckTextPB as an extra argument. For example, rows holding
              ' "0,5" and "1,25" give nHeight 1.75.
              If sFooterText <> "" Then

                Dim sRowHeight As String
                Dim nHeight As Decimal
                Dim oRs As FastRecordset

                nHeight = 0

                oRs = DataMethods.gfrsGetFastRecordset(moClientInfo, "Row", "tdPrintFormsMemberContent",
                  "MemberID=" & DataTypeFunctions.glCInt(msCurrMemberID) & " AND Row>" & mlCurrRow, "Row", "Row")

                While Not oRs.EOF

                  ' For each later row, the Params of its first column (ORDER BY Col) are read and
                  ' the RowHeight tag is extracted. Commas are changed to dots before myVal reads
                  ' the number.
                  sRowHeight = DataMethods.gsGetDBValue(moClientInfo, "Params", "tdPrintFormsMemberContent", "MemberID=" & DataTypeFunctions.glCInt(msCurrMemberID) & " AND Row=" & oRs(0).lValue & " ORDER BY Col")
                  sRowHeight = ToolFunctions.gsGetTagValue(sRowHeight, "RowHeight")
                  sRowHeight = StringFunctions.Replace(sRowHeight, ",", ".", bBinaryMode:=False)
                  nHeight += DataTypeFunctions.gcCCur(myVal(sRowHeight))

                  oRs.MoveNext()
                End While

                If msTempText <> "" Then
                  sFooterText = msCheckTextPB(msTempText, "HeaderFooterNew", mnGetFieldWidth(mlCurrRow, mlCurrCol, msCurrMemberID), nHeight)
                Else
                  sFooterText = msCheckTextPB(sFooterText, "HeaderFooterNew", mnGetFieldWidth(mlCurrRow, mlCurrCol, msCurrMemberID), nHeight)
                End If

              End If

              If sFooterFooterText <> "" Then
                mnCurrPageSize = myVal(msFormHeight) - mnCurrFooterHeight
                mnCurrPageRestHeight = 0
                If msTempText <> "" Then
                  msTempText = msTempText & "$FF$" & sFooterFooterText
                Else
                  msTempText = sFooterFooterText
                End If
              End If

              If msTempText <> "" Then
                mbRepeatLastHeaderDesignRow = True
                mlDesignRowRepeatCounter += 1
              Else
                msMemberIDbeforePB = ""
              End If

              ' The cap here is 20 consecutive repeats, compared with 10 for HEADERTEXT.
              If mlDesignRowRepeatCounter >= 20 Then
                mbRepeatLastHeaderDesignRow = False
                mlDesignRowRepeatCounter = 0
              End If

              sDataCodeText = sFooterText

            ' Works like FOOTERTEXTOLD, but double spaces are always kept as &nbsp, regardless of
            ' mbReplaceCHR32.
            Case "FOOTERTEXTFORMATOLD" '=========================================================================================================================
              sFooterText = StringFunctions.Replace(oDynOrderMember.sProp("FooterText"), StringFunctions.Chr(10), "<br>", bBinaryMode:=False)
              sFooterText = StringFunctions.Replace(sFooterText, StringFunctions.Chr(32) & StringFunctions.Chr(32), "&nbsp" & StringFunctions.Chr(32))


              If mnMemberTypeID = 5 Then
                'muss abgefangen werden
                sDataCodeText = Dictionary.gsTranslate(moClientInfo, "Der DataCode (FOOTERTEXT) kann nicht im Seitenfuß ausgegeben werden. Ändern Sie Ihr Layout.")
                Exit Select
              End If

              If sFooterText <> "" Then
                If StringFunctions.InStr(1, sFooterText, "$FF$", True) > 0 Then
                  sDataCodeText = StringFunctions.Replace(sFooterText, "$FF$", msGetPageBreakTop(DataTypeFunctions.glCInt(msCurrMemberID), msFormID, msPreview), bBinaryMode:=False)
                  mnPageCounter = mnPageCounter + 1
                ElseIf mbFooterPB Then
                  sFooterTextPB = msCheckTextPB(sFooterText, "HeaderFooter", 17)
                  If StringFunctions.InStr(1, sFooterTextPB, "$FF$", True) > 0 Then
                    sDataCodeText = StringFunctions.Replace(sFooterTextPB, "$FF$", msGetPageBreakTop(DataTypeFunctions.glCInt(msCurrMemberID), msFormID, msPreview), bBinaryMode:=False)
                    mnPageCounter += 1
                  Else
                    sDataCodeText = sFooterText
                  End If
                Else
                  sDataCodeText = sFooterText
                End If
              End If

            ' Works like HEADERTEXTOLD, but double spaces are always kept as &nbsp, regardless of
            ' mbReplaceCHR32.
            Case "HEADERTEXTFORMATOLD" '==========================================================================================================================
              sHeaderText = StringFunctions.Replace(oDynOrderMember.sProp("HeaderText"), StringFunctions.Chr(10), "<br>", bBinaryMode:=False)
              sHeaderText = StringFunctions.Replace(sHeaderText, StringFunctions.Chr(32) & StringFunctions.Chr(32), "&nbsp" & StringFunctions.Chr(32))

              If mnMemberTypeID = 5 Then
                'muss abgefangen werden
                sDataCodeText = Dictionary.gsTranslate(moClientInfo, "Der DataCode (HEADERTEXT) kann nicht im Seitenfuß ausgegeben werden. Ändern Sie Ihr Layout.")
                Exit Select
              End If

              If sHeaderText <> "" Then
                If StringFunctions.InStr(1, sHeaderText, "$FF$", True) > 0 Then
                  sDataCodeText = StringFunctions.Replace(sHeaderText, "$FF$", msGetPageBreakTop(DataTypeFunctions.glCInt(msCurrMemberID), msFormID, msPreview), bBinaryMode:=False)
                  mnPageCounter = mnPageCounter + 1
                ElseIf mbHeaderPB Then
                  sHeaderTextPB = msCheckTextPB(sHeaderText, "HeaderFooter", 17)
                  If StringFunctions.InStr(1, sHeaderTextPB, "$FF$", True) > 0 Then
                    sDataCodeText = StringFunctions.Replace(sHeaderTextPB, "$FF$", msGetPageBreakTop(DataTypeFunctions.glCInt(msCurrMemberID), msFormID, msPreview), bBinaryMode:=False)
                    mnPageCounter += 1
                  Else
                    sDataCodeText = sHeaderText
                  End If
                Else
                  sDataCodeText = sHeaderText
                End If
              End If

            ' Prints the footer text in one piece or not at all. With nothing pending, the text's
            ' measured height is compared with the space left on the page. If the text is too
            ' tall, it is parked in msTempText, the cell stays empty, and the header row is
            ' flagged to repeat; the pending text then goes through msCheckTextPB on the next
            ' call.
            Case "FOOTERTEXTNOPB" '=========================================================================================================================

              sFooterText = StringFunctions.Replace(oDynOrderMember.sProp("FooterText"), StringFunctions.vbCrLf, "<br>", bBinaryMode:=False)
              sFooterText = StringFunctions.Replace(sFooterText, StringFunctions.Chr(10), "<br>", bBinaryMode:=False)

              sFooterText = StringFunctions.Replace(sFooterText, StringFunctions.Chr(32) & StringFunctions.Chr(32), "&nbsp" & StringFunctions.Chr(32))

              Dim nCurrPageRestH As Double
              nCurrPageRestH = 0
              ' The rest height is the form height minus the used page size minus the footer
              ' height. For example, 29.7 - 25 - 3 = 1.7, so a footer text measuring 2 is
              ' deferred.
              nCurrPageRestH = myVal(msFormHeight) - mnCurrPageSize - mnCurrFooterHeight

              Dim nFooterHeight As Double
              nFooterHeight = 0

              If msTempText <> "" Then
                sFooterText = msCheckTextPB(msTempText, "HeaderFooterNew", mnGetFieldWidth(mlCurrRow, mlCurrCol, msCurrMemberID))
                If msTempText <> "" Then
                  mbRepeatLastHeaderDesignRow = True
                  mlDesignRowRepeatCounter += 1
                End If
                sDataCodeText = sFooterText
              Else
                nFooterHeight = mnGetTextHeight(sFooterText, mnGetFieldWidth(mlCurrRow, mlCurrCol, msCurrMemberID))
                If nCurrPageRestH < nFooterHeight Then
                  mbRepeatLastHeaderDesignRow = True
                  mlDesignRowRepeatCounter += 1
                  msTempText = sFooterText
                  sDataCodeText = ""
                Else
                  msTempText = ""
                  sDataCodeText = sFooterText
                End If
              End If


            ' Every single space becomes &nbsp. The memo therefore keeps its spacing and does not
            ' wrap at spaces in HTML.
            Case "MEMOTEXTFORMAT" '========================================================================================================================
              sDataCodeText = StringFunctions.Replace(oDynOrderMember.sProp("MemoText"), StringFunctions.Chr(10), "<br>", bBinaryMode:=False)
              sDataCodeText = StringFunctions.Replace(sDataCodeText, StringFunctions.Chr(32), "&nbsp")

            ' The general property AddressLine for the order's division, with "" as the default.
            Case "ADDRESSLINE" '========================================================================================================================
              sDataCodeText = DataTypeFunctions.gsCStr(GeneralProperties.gsGetGeneralPropertyDefault(moClientInfo, "AddressLine", "", oDynOrderMember.lProp("DivisionNr")))


            ' The same value, placed in a centred 250px table cell in 6pt type with a bottom
            ' border.
            Case "ADDRESSLINEF"
              sAddressLine = DataTypeFunctions.gsCStr(GeneralProperties.gsGetGeneralPropertyDefault(moClientInfo, "AddressLine", "", oDynOrderMember.lProp("DivisionNr")))
              sDataCodeText = "<DIV><TABLE><TR><TD colspan=1 width=250px  align=center STYLE='FONT-SIZE:6pt; border-bottom:1px solid black;'>" & sAddressLine & "</TD></TR></TABLE></DIV>"

            Case "SYSPAGEFOOTER"
              sDataCodeText = PageFooterTools.gsGetDefaultPageFooterHTML(moClientInfo)

            ' cCarrierLast is shown only while mbDisplayCarrier is set. CARRIER formats it with 2
            ' decimals, CARRIERVALUE below uses ToString without formatting, and
            ' CARRIERCOMPLETEFOOTER adds the translated "Übertrag" label and the currency sign.
            Case "CARRIER"
              If mbDisplayCarrier Then
                sDataCodeText = DataTypeFunctions.gsFormatNumber(cCarrierLast, 2)
              Else
                sDataCodeText = ""
              End If

            Case "CARRIERVALUE"
              If mbDisplayCarrier Then
                sDataCodeText = cCarrierLast.ToString
              Else
                sDataCodeText = ""
              End If

            Case "CARRIERCOMPLETEFOOTER"
              If mbDisplayCarrier Then
                sDataCodeText = Dictionary.gsTranslateUserLanguage(moClientInfo, "Übertrag", oDynOrderMember.sProp("Language")) & "&nbsp;" & sCurrencySign & " " & DataTypeFunctions.gsFormatNumber(cCarrierLast, 2)
              Else
                sDataCodeText = ""
              End If

            ' Depends on mnPageCounter instead of mbDisplayCarrier. Nothing is printed while the
            ' counter is 1 or less.
            Case "CARRIERCOMPLETEHEADER"
              If mnPageCounter > 1 Then
                sDataCodeText = Dictionary.gsTranslateUserLanguage(moClientInfo, "Übertrag", oDynOrderMember.sProp("Language")) & "&nbsp;" & sCurrencySign & " " & DataTypeFunctions.gsFormatNumber(cCarrierLast, 2)
              Else
                sDataCodeText = ""
              End If

            Case "ACTPAGE"
              sDataCodeText = DataTypeFunctions.gsCStr(mnPageCounter)

            ' Only the placeholder "$MAXPAGES$" is returned; this method does not compute a page
            ' total.
            Case "MAXPAGES"
              sDataCodeText = "$MAXPAGES$"


            ' UNIT translates the position's unit name. UNITNAME returns it raw, and UNITDESC
            ' first looks up its UnitDesc in tdUnits and then translates that.
            Case "UNIT"
              sDataCodeText = Dictionary.gsTranslateUserLanguage(moClientInfo, oCurrOrderPos.sProp("Unit"), oDynOrderMember.sProp("Language"))

            Case "UNITNAME"
              sDataCodeText = oCurrOrderPos.sProp("Unit")

            Case "UNITDESC"
              sDataCodeText = Dictionary.gsTranslateUserLanguage(moClientInfo, DataMethods.gsGetDBValue(moClientInfo, "UnitDesc", "tdUnits", "UnitName=" & DataTools.gsStr2Sql(oCurrOrderPos.sProp("Unit"))), oDynOrderMember.sProp("Language"))

            Case "LANGUAGE"
              sDataCodeText = oDynOrderMember.sProp("Language")


            ' With format 6 the quantity is formatted with the position's own QuantityDecimals.
            ' Any other format goes through msAddNodeProp.
            Case "QUANTITY" '========================================================================================================================
              If lBreakType = 6 Then
                sDataCodeText = DataTypeFunctions.gsFormatNumber(oCurrOrderPos.cProp("Quantity"), oCurrOrderPos.lProp("QuantityDecimals"))
              Else
                sDataCodeText = msAddNodeProp(sDataCode, oCurrOrderPos, lBreakType)
              End If

            ' Only positions with PosType 7 print their NAME1 (or NAME2 below) in bold; every
            ' other position gives an empty cell.
            Case "GROUPTITLE1" '========================================================================================================================
              sDataCodeText = BasicFunctions.IIf(oCurrOrderPos.lProp("PosType") <> 7, "", "<b>" & msAddNodeProp(DataCode:="NAME1", oDictionary:=oCurrOrderPos, lFormat:=lBreakType) & "</b>")

            Case "GROUPTITLE2" '========================================================================================================================
              sDataCodeText = BasicFunctions.IIf(oCurrOrderPos.lProp("PosType") <> 7, "", "<b>" & msAddNodeProp(DataCode:="NAME2", oDictionary:=oCurrOrderPos, lFormat:=lBreakType) & "</b>")

            ' Positions with PosType 5 print only a non-breaking space. Format 6 formats PRICE
            ' with the position's PriceDecimals; other formats go through msAddNodeProp.
            Case "PRICE" '========================================================================================================================

              If oCurrOrderPos.lProp("PosType") = 5 Then
                sDataCodeText = "&nbsp;"
              Else
                If lBreakType = 6 Then
                  lPriceDecimals = oCurrOrderPos.lProp("PriceDecimals")
                  ' PriceDecimals -1 defers to the CurrDecimals of the order's currency in
                  ' tdCurrencies, and a negative lookup result falls back to 2. For example, -1
                  ' with CurrDecimals 3 formats 12.5 as 12.500.
                  If lPriceDecimals = -1 Then
                    lPriceDecimals = DataMethods.glGetDBValue(moClientInfo, "CurrDecimals", "tdCurrencies", "CurrUnit=" & DataTools.gsStr2Sql(oDynOrderMember.sProp("CurrUnit")))
                    If lPriceDecimals < 0 Then lPriceDecimals = 2
                  End If
                  sDataCodeText = DataTypeFunctions.gsFormatNumber(oCurrOrderPos.cProp("PRICE"), lPriceDecimals)
                Else
                  sDataCodeText = msAddNodeProp(DataCode:="PRICE", oDictionary:=oCurrOrderPos, lFormat:=lBreakType)
                End If

              End If


            Case "PRICES" '========================================================================================================================
              mbPriceSFound = True
              sDataCodeText = msAddNodeProp(DataCode:="PRICES", oDictionary:=oCurrOrderPos, lFormat:=lBreakType)

            ' For PosType 5 the price is printed only when PRICE differs from PRICES and the
            ' Discount, read as an integer, is non-zero; otherwise the cell stays empty. All other
            ' positions always show the price. The decimals follow the same -1 and negative
            ' fallback as PRICE, but only when the format is 6.
            Case "PRICEDIV" '=========================================================================================================================
              lPriceDecimals = oCurrOrderPos.lProp("PriceDecimals")
              If lBreakType = 6 AndAlso lPriceDecimals = -1 Then
                lPriceDecimals = DataMethods.glGetDBValue(moClientInfo, "CurrDecimals", "tdCurrencies", "CurrUnit=" & DataTools.gsStr2Sql(oDynOrderMember.sProp("CurrUnit")))
                If lPriceDecimals < 0 Then lPriceDecimals = 2
              End If

              If oCurrOrderPos.lProp("PosType") = 5 Then
                If oCurrOrderPos.cProp("PRICE") <> oCurrOrderPos.cProp("PRICES") And DataTypeFunctions.glCInt(msAddNodeProp(DataCode:="Discount", oDictionary:=oCurrOrderPos, lFormat:=2)) <> 0 Then
                  If lBreakType = 6 Then
                    sDataCodeText = DataTypeFunctions.gsFormatNumber(oCurrOrderPos.cProp("PRICE"), lPriceDecimals)
                  Else
                    sDataCodeText = msAddNodeProp(DataCode:="PRICE", oDictionary:=oCurrOrderPos, lFormat:=lBreakType)
                  End If
                End If
              Else
                If lBreakType = 6 Then
                  sDataCodeText = DataTypeFunctions.gsFormatNumber(oCurrOrderPos.cProp("PRICE"), lPriceDecimals)
                Else
                  sDataCodeText = msAddNodeProp(DataCode:="PRICE", oDictionary:=oCurrOrderPos, lFormat:=lBreakType)
                End If
              End If

            ' Like PRICEDIV, but without the discount test and always formatted through
            ' msAddNodeProp.
            Case "PRICEDIV2" '=========================================================================================================================
              If oCurrOrderPos.lProp("PosType") = 5 Then
                If oCurrOrderPos.cProp("PRICE") <> oCurrOrderPos.cProp("PRICES") Then
                  sDataCodeText = msAddNodeProp(DataCode:="PRICE", oDictionary:=oCurrOrderPos, lFormat:=lBreakType)
                End If
              Else
                sDataCodeText = msAddNodeProp(DataCode:="PRICE", oDictionary:=oCurrOrderPos, lFormat:=lBreakType)
              End If

            ' TOUR and PROJECT look up their description or matchcode only for a non-zero ID; an
            ' ID of 0 leaves the cell empty.
            Case "TOUR" '========================================================================================================================
              lTourID = oDynOrderMember.lProp("TourID")
              If lTourID <> 0 Then
                sDataCodeText = DataMethods.gsGetDBValue(moClientInfo, "TourDesc", "tdTours", "TourID=" & DataTypeFunctions.gsCStr(lTourID))
              End If
            Case "PROJECT" '========================================================================================================================

              lProjectID = oDynOrderMember.lProp("ProjectID")
              If lProjectID <> 0 Then
                sDataCodeText = DataMethods.gsGetDBValue(moClientInfo, "Matchcode", "tdProjects", "ProjectID=" & DataTypeFunctions.gsCStr(lProjectID))
              End If

            ' The condition name stored on the order is mapped to its description in the
            ' conditions table and translated into the order language. An empty name prints
            ' nothing; SHIPMENTCONDITIONTRANSLATED below works the same way.
            Case "DELIVERYCONDITIONTRANSLATED" '========================================================================================================================
              sPayCondName = oDynOrderMember.sProp("DeliveryCondition")
              If sPayCondName <> "" Then
                sDataCodeText = DataMethods.gsGetDBValue(moClientInfo, "DeliveryCondDesc", "tdDeliveryConditions", "tdDeliveryConditions.DeliveryCondName=" & DataTools.gsStr2Sql(sPayCondName))
                sDataCodeText = Dictionary.gsTranslateUserLanguage(moClientInfo, sDataCodeText, oDynOrderMember.sProp("Language"))
              End If

            Case "SHIPMENTCONDITIONTRANSLATED" '========================================================================================================================
              sPayCondName = oDynOrderMember.sProp("ShipmentCondition")
              If sPayCondName <> "" Then
                sDataCodeText = DataMethods.gsGetDBValue(moClientInfo, "ShipmentCondDesc", "tdShipmentConditions", "tdShipmentConditions.ShipmentCondName=" & DataTools.gsStr2Sql(sPayCondName))
                sDataCodeText = Dictionary.gsTranslateUserLanguage(moClientInfo, sDataCodeText, oDynOrderMember.sProp("Language"))
              End If

            ' Reads the order's TAXATION as TaxID and fetches PrintText from
            ' tdTaxBusinessPartners, with SalesTax -1 by default and 0 when gsDataSourceType is
            ' "Purchase". A lookup error leaves the text empty. An empty text with TaxID 2 falls
            ' back to the general EUTaxPrintText. The translated text then goes through
            ' msGetTaxKeyPrintTextSales or msGetTaxKeyPrintTextPurchase with the order.
            Case "USTGPARAGRAPH" '========================================================================================================================
              Dim lTaxID As Integer, lDividor As Integer
              Dim sPrintText As String
              sPrintText = ""
              lDividor = -1
              lTaxID = DataTypeFunctions.glCInt(msAddNodeProp(DataCode:="TAXATION", oDictionary:=oDynOrderMember, lFormat:=1))
              If gsDataSourceType = "Purchase" Then lDividor = 0 'Purchase

              Try
                sPrintText = DataMethods.gsGetDBValue(moClientInfo, "PrintText", "tdTaxBusinessPartners", "SalesTax=" & lDividor & " And TaxID=" & lTaxID)
              Catch ex As Exception
              End Try

              If sPrintText = "" And lTaxID = 2 Then
                sPrintText = GeneralProperties.gsGetGeneralProperty(moClientInfo, "EUTaxPrintText")
              End If

              ' "§" is turned into "&sect;" before translation, so dictionary entries for these
              ' texts must use the entity form.
              sPrintText = StringFunctions.Replace(sPrintText, "§", "&sect;", bBinaryMode:=False)
              sPrintText = Dictionary.gsTranslateUserLanguage(moClientInfo, sPrintText, oDynOrderMember.sProp("Language"))

              Select Case lOrderDataType
                Case wfEnOderDataType.Sales
                  sPrintText = msGetTaxKeyPrintTextSales(sPrintText, oSalesOrder)
                Case wfEnOderDataType.Purchase
                  sPrintText = msGetTaxKeyPrintTextPurchase(sPrintText, oPurchaseOrder)
              End Select

              sDataCodeText = sPrintText

            ' USERDESC goes through User.gsGetUserDesc. USEREMAIL, USERTELEPHONE and USERFAX look
            ' up the order's UserName as UserInitials in tsUsers on the data source
            ' wfDataSourceData.
            Case "USERDESC" '=========================================================================================================================
              sUserName = User.gsGetUserDesc(moClientInfo, oDynOrderMember.sProp("UserName"))
              sDataCodeText = sUserName


            Case "USEREMAIL" '=========================================================================================================================
              sUserName = DataMethods.gsGetDBValue(moClientInfo, "UserEmail", "tsUsers", "UserInitials=" & DataTools.gsStr2Sql(oDynOrderMember.sProp("UserName")), , wfEnumDataSources.wfDataSourceData)
              sDataCodeText = sUserName

            Case "USERTELEPHONE" '=========================================================================================================================
              sUserName = DataMethods.gsGetDBValue(moClientInfo, "UserTelePhone", "tsUsers", "UserInitials=" & DataTools.gsStr2Sql(oDynOrderMember.sProp("UserName")), , wfEnumDataSources.wfDataSourceData)
              sDataCodeText = sUserName

            Case "USERFAX" '=========================================================================================================================
              sUserName = DataMethods.gsGetDBValue(moClientInfo, "UserFax", "tsUsers", "UserInitials=" & DataTools.gsStr2Sql(oDynOrderMember.sProp("UserName")), , wfEnumDataSources.wfDataSourceData)
              sDataCodeText = sUserName

            ' The translated order type description; format 19 turns it into upper case.
            Case "ORDERTYPEDESC" '=========================================================================================================================
              sDataCodeText = Dictionary.gsTranslateUserLanguage(moClientInfo, oDynOrderMember.sProp("OrderTypeDesc"), oDynOrderMember.sProp("Language"))
              If lBreakType = 19 Then sDataCodeText = StringFunctions.UCase(sDataCodeText)


            ' Prints the labelled position date only when the position has a date and it differs
            ' from mdtGetOrderDate for the order member. A date equal to that one prints nothing.
            Case "DELIVERYDATETEXT" '=========================================================================================================================
              sDeliveryDate = oCurrOrderPos.sProp("DeliveryDate")
              If sDeliveryDate <> "" Then
                If oCurrOrderPos.dtProp("DeliveryDate") <> mdtGetOrderDate(oDynOrderMember) Then
                  sDataCodeText = Dictionary.gsTranslateUserLanguage(moClientInfo, "Liefertermin", oDynOrderMember.sProp("Language")) & ": " & sDeliveryDate
                End If
              End If

            ' Same as DELIVERYDATETEXT, but the position date is compared with the order's own
            ' DeliveryDate instead of mdtGetOrderDate.
            Case "DELIVERYDATEPOSTEXT"
              sDeliveryDate = oCurrOrderPos.sProp("DeliveryDate")
              If sDeliveryDate <> "" Then
                If oCurrOrderPos.dtProp("DeliveryDate") <> oDynOrderMember.dtProp("DeliveryDate") Then
                  sDataCodeText = Dictionary.gsTranslateUserLanguage(moClientInfo, "Liefertermin", oDynOrderMember.sProp("Language")) & ": " & sDeliveryDate
                End If
              End If

            ' Uses the order's delivery date when no position is loaded, otherwise the position's.
            ' gbDate must accept the value before gsDateToWeek formats it with the argument 4.
            Case "DELIVERYWEEK" '=========================================================================================================================

              If oCurrOrderPos Is Nothing Then
                dtDeliveryDate = oDynOrderMember.dtProp("DeliveryDate")
              Else
                dtDeliveryDate = oCurrOrderPos.dtProp("DeliveryDate")
              End If
              If DataTypeFunctions.gbDate(dtDeliveryDate) Then
                sDataCodeText = DataTypeFunctions.gsDateToWeek(dtDeliveryDate, 4)
              End If

            ' The labelled week of the position date, printed only when that date differs from
            ' mdtGetOrderDate.
            Case "DELIVERYWEEKTEXT" '=========================================================================================================================
              sDeliveryDate = oCurrOrderPos.sProp("DeliveryDate")
              If sDeliveryDate <> "" Then
                If oCurrOrderPos.dtProp("DeliveryDate") <> mdtGetOrderDate(oDynOrderMember) Then
                  dtDeliveryDate = oCurrOrderPos.dtProp("DeliveryDate")
                  sDataCodeText = Dictionary.gsTranslateUserLanguage(moClientInfo, "Lieferwoche", oDynOrderMember.sProp("Language")) & ": " & DataTypeFunctions.gsDateToWeek(dtDeliveryDate, 4)
                End If
              End If

            ' Compares the formatted weeks rather than the dates. A position due on another day of
            ' the same week as the order therefore prints nothing.
            Case "DELIVERYWEEKPOSTEXT"
              sDeliveryDate = oCurrOrderPos.sProp("DeliveryDate")
              If sDeliveryDate <> "" Then
                If DataTypeFunctions.gsDateToWeek(oCurrOrderPos.dtProp("DeliveryDate"), 4) <> DataTypeFunctions.gsDateToWeek(oDynOrderMember.dtProp("DeliveryDate"), 4) Then
                  dtDeliveryDate = oCurrOrderPos.dtProp("DeliveryDate")
                  sDataCodeText = Dictionary.gsTranslateUserLanguage(moClientInfo, "Lieferwoche", oDynOrderMember.sProp("Language")) & ": " & DataTypeFunctions.gsDateToWeek(dtDeliveryDate, 4)
                End If
              End If

            ' The order's ShowDeliveryWeek flag chooses between the week format and the short date
            ' string.
            Case "DELIVERYWEEKAUTO"
              If oCurrOrderPos Is Nothing Then
                dtDeliveryDate = oDynOrderMember.dtProp("DeliveryDate")
              Else
                dtDeliveryDate = oCurrOrderPos.dtProp("DeliveryDate")
              End If
              If DataTypeFunctions.gbDate(dtDeliveryDate) Then
                If oDynOrderMember.bProp("ShowDeliveryWeek") Then
                  sDataCodeText = DataTypeFunctions.gsDateToWeek(dtDeliveryDate, 4)
                Else
                  sDataCodeText = dtDeliveryDate.ToShortDateString
                End If
              End If


            ' Suppressed like DELIVERYWEEKTEXT when the date equals mdtGetOrderDate. Otherwise it
            ' prints the labelled week or the labelled date, depending on ShowDeliveryWeek.
            Case "DELIVERYWEEKTEXTAUTO"
              sDeliveryDate = oCurrOrderPos.sProp("DeliveryDate")
              If sDeliveryDate <> "" Then
                If oCurrOrderPos.dtProp("DeliveryDate") <> mdtGetOrderDate(oDynOrderMember) Then
                  dtDeliveryDate = oCurrOrderPos.dtProp("DeliveryDate")
                  If oDynOrderMember.bProp("ShowDeliveryWeek") Then
                    sDataCodeText = Dictionary.gsTranslateUserLanguage(moClientInfo, "Lieferwoche", oDynOrderMember.sProp("Language")) & ": " & DataTypeFunctions.gsDateToWeek(dtDeliveryDate, 4)
                  Else
                    sDataCodeText = Dictionary.gsTranslateUserLanguage(moClientInfo, "Liefertermin", oDynOrderMember.sProp("Language")) & ": " & sDeliveryDate
                  End If
                End If
              End If

            ' The week of the order's DeliveryDateExtern, printed only when gbDate accepts that
            ' value.
            Case "DELIVERYWEEKEXTERN"
              dtDeliveryDate = oDynOrderMember.dtProp("DeliveryDateExtern")
              If DataTypeFunctions.gbDate(dtDeliveryDate) Then
                sDataCodeText = DataTypeFunctions.gsDateToWeek(dtDeliveryDate, 4)
              End If

            ' Looks up the customer or supplier by the number on the order and returns its
            ' ReferenceNumber. Any other gsDataSourceType leaves the cell empty.
            Case "BASEDATAREFNUMBER" '=========================================================================================================================
              If gsDataSourceType = "Sales" OrElse gsDataSourceType = "SalesOrders" Then
                sCustomDataCodeText = msAddNodeProp(DataCode:="CustomerNumber", oDictionary:=oDynOrderMember, lFormat:=0)
                sDataCodeText = DataMethods.gsGetDBValue(moClientInfo, "ReferenceNumber", "tdCustomers", "CustomerNumber=" & gs2Sql(sCustomDataCodeText))
              ElseIf gsDataSourceType = "Purchase" OrElse gsDataSourceType = "PurchaseOrders" Then
                sCustomDataCodeText = msAddNodeProp(DataCode:="SupplierNumber", oDictionary:=oDynOrderMember, lFormat:=0)
                sDataCodeText = DataMethods.gsGetDBValue(moClientInfo, "ReferenceNumber", "tdSuppliers", "SupplierNumber=" & gs2Sql(sCustomDataCodeText))
              End If

            ' Builds up to three <nobr> lines joined with <br>. The first is a price unit note
            ' when PriceUnit is above 0 and not 1. The second is a base price note when
            ' PriceBasePrice is non-zero. The third, for purchase documents with
            ' PurchaseShowBasePrice set, is a price per supplier purchase unit.
            Case "POSTEXTADD"
              Dim cPriceUnit As Decimal, cPriceBasePrice As Decimal
              Dim sPriceBaseUnit As String
              Dim sMessage As String, sPurchaseUnit As String

              sCustomDataCodeText = ""
              cPriceUnit = oCurrOrderPos.cProp("PriceUnit")
              ' For example, PriceUnit 100 with unit "Pcs" turns "$1 $2" in the translated message
              ' into "100 Pcs".
              If cPriceUnit > 0 And cPriceUnit <> 1 Then
                sMessage = Dictionary.gsTranslateUserLanguage(moClientInfo, "Der Einzelpreis bezieht sich auf $1 $2", oDynOrderMember.sProp("Language"))
                sMessage = StringFunctions.Replace(sMessage, "$1", DataTypeFunctions.gsCStr(cPriceUnit), bBinaryMode:=False)
                sCustomDataCodeText = "<nobr>" & StringFunctions.Replace(sMessage, "$2", Dictionary.gsTranslateUserLanguage(moClientInfo, oCurrOrderPos.sProp("Unit"), oDynOrderMember.sProp("Language")), bBinaryMode:=False) & "</nobr>"
              End If

              cPriceBasePrice = oCurrOrderPos.cProp("PriceBasePrice")
              sPriceBaseUnit = oCurrOrderPos.sProp("PriceBaseUnit")
              If cPriceBasePrice <> 0 Then
                If sCustomDataCodeText <> "" Then
                  sCustomDataCodeText = sCustomDataCodeText & "<br>"
                End If
                ' Any negative PriceDecimals, including -1, is treated as 2. Unlike PRICE, no
                ' currency lookup is made here.
                lPriceDecimals = oCurrOrderPos.lProp("PriceDecimals")
                If lPriceDecimals < 0 Then
                  lPriceDecimals = 2
                End If
                ' With PrintOrders_ShowUnitDesc set, the base unit name is replaced by its
                ' description from tdUnits before translation.
                If GeneralProperties.gbGetGeneralProperty(moClientInfo, "PrintOrders_ShowUnitDesc") Then
                  sPriceBaseUnit = DataMethods.gsGetDBValue(moClientInfo, "UnitDesc", "tdUnits", "UnitName=" & gs2Sql(sPriceBaseUnit))
                End If
                sMessage = Dictionary.gsTranslateUserLanguage(moClientInfo, "Der Einzelpreis je $3 entspricht $1 $2", oDynOrderMember.sProp("Language"))
                sMessage = StringFunctions.Replace(sMessage, "$1", DataTypeFunctions.gsFormatNumber(cPriceBasePrice, lPriceDecimals), bBinaryMode:=False)
                sMessage = StringFunctions.Replace(sMessage, "$2", DataMethods.gsGetDBValue(moClientInfo, "CurrSign", "tdCurrencies", "CurrUnit=" & gs2Sql(oDynOrderMember.sProp("CurrUnit"))), bBinaryMode:=False)
                sCustomDataCodeText = sCustomDataCodeText & "<nobr>" & StringFunctions.Replace(sMessage, "$3", Dictionary.gsTranslateUserLanguage(moClientInfo, sPriceBaseUnit, oDynOrderMember.sProp("Language")), bBinaryMode:=False) & "</nobr>"
              End If

              'Show PurchaseUnitPrice
              If gsDataSourceType = "Purchase" And GeneralProperties.gbGetGeneralProperty(moClientInfo, "PurchaseShowBasePrice") Then
                With oCurrOrderPos
                  sPurchaseUnit = DataMethods.gsGetDBValue(moClientInfo, "PurchaseUnit", "tdProductSuppliers", "ProductID= " & .lProp("ProductID") & " AND SupplierID=" & oDynOrderMember.lProp("SupplierID"))
                  ' Only when the supplier has a purchase unit for this product that differs from
                  ' the position unit.
                  If sPurchaseUnit <> "" And sPurchaseUnit <> .sProp("Unit") Then
                    ' cPriceBasePrice and bBasePrice are then read as the conversion result. If
                    ' bBasePrice is False the factor multiplies Price; otherwise Price is divided
                    ' by it, which is skipped for 0. A PriceUnit other than 0 and 1 divides once
                    ' more. Example: Price 12, factor 4, bBasePrice True and PriceUnit 10 give 12
                    ' / 4 / 10 = 0.3, printed "0.30" by the mask 0.00##.
                    ProductUnit.gbGetUnitConversion(moClientInfo, .lProp("ProductID"), cPriceBasePrice, bBasePrice, .sProp("Unit"), sPurchaseUnit)
                    If bBasePrice = False Then
                      cPriceBasePrice = .cProp("Price") * cPriceBasePrice
                    ElseIf cPriceBasePrice > 0 Then
                      cPriceBasePrice = .cProp("Price") / cPriceBasePrice
                    End If
                    If .cProp("PriceUnit") <> 0 And .cProp("PriceUnit") <> 1 Then cPriceBasePrice = cPriceBasePrice / .cProp("PriceUnit")
                    sMessage = Dictionary.gsTranslateUserLanguage(moClientInfo, "Der Einzelpreis enspricht $1 pro $2", oDynOrderMember.sProp("Language"))
                    sMessage = StringFunctions.Replace(sMessage, "$1", StringFunctions.Format(cPriceBasePrice, "0.00##"), bBinaryMode:=False)
                    sPurchaseUnit = Dictionary.gsTranslateUserLanguage(moClientInfo, sPurchaseUnit, oDynOrderMember.sProp("Language"))
                    If sCustomDataCodeText <> "" Then sCustomDataCodeText = sCustomDataCodeText & "<br>"
                    sCustomDataCodeText = sCustomDataCodeText & "<nobr>" & StringFunctions.Replace(sMessage, "$2", sPurchaseUnit, bBinaryMode:=False) & "</nobr>"
                  End If
                End With
              End If

              sDataCodeText = sCustomDataCodeText

            ' Only when the position unit differs from its base unit. "1 $1 enthält $2 $3" is
            ' filled with the translated unit, the raw UnitConversion and the translated base
            ' unit, for example "1 Box enthält 12 Pcs".
            Case "POSUNITTEXTADD"
              If oCurrOrderPos.sProp("Unit") <> oCurrOrderPos.sProp("BaseUnit") Then
                sPostText = Dictionary.gsTranslateUserLanguage(moClientInfo, "1 $1 enthält $2 $3", oDynOrderMember.sProp("Language"))
                sPostText = StringFunctions.Replace(sPostText, "$1", Dictionary.gsTranslateUserLanguage(moClientInfo, oCurrOrderPos.sProp("Unit"), oDynOrderMember.sProp("Language")), bBinaryMode:=False)
                sPostText = StringFunctions.Replace(sPostText, "$2", oCurrOrderPos.sProp("UnitConversion"), bBinaryMode:=False)
                sPostText = StringFunctions.Replace(sPostText, "$3", Dictionary.gsTranslateUserLanguage(moClientInfo, oCurrOrderPos.sProp("BaseUnit"), oDynOrderMember.sProp("Language")), bBinaryMode:=False)
                sDataCodeText = sPostText
              End If

            ' Both reference number codes call msGetRefNumber. They differ only in the second
            ' argument, which is False for the NOTRIM variant.
            Case "CUSTOMREFERENCENUMBERNOTRIM"
              sDataCodeText = msGetRefNumber(True, False, True)

            Case "CUSTOMREFERENCENUMBER" '=========================================================================================================================
              sDataCodeText = msGetRefNumber(True, True, True)

            ' BESRCODE is built entirely by msBuildBESRCode. PTTACCOUNT and BESRACCOUNT below are
            ' general properties printed as stored.
            Case "BESRCODE" '=========================================================================================================================
              sDataCodeText = msBuildBESRCode()

            Case "PTTACCOUNT" '=========================================================================================================================
              sDataCodeText = DataTypeFunctions.gsCStr(GeneralProperties.gvntGetGeneralProperty(moClientInfo, "PTT_account"))

            Case "BESRACCOUNT" '=========================================================================================================================
              sDataCodeText = DataTypeFunctions.gsCStr(GeneralProperties.gvntGetGeneralProperty(moClientInfo, "BESR_pc_account"))

            ' A value without a hyphen becomes "01-", the value, "-" and its gsGetCheckSum;
            ' "12345" becomes "01-12345-" followed by that checksum. A value that already contains
            ' a hyphen is printed unchanged.
            Case "BESRMEMBER" '=========================================================================================================================
              sDataCodeText = DataTypeFunctions.gsCStr(GeneralProperties.gvntGetGeneralProperty(moClientInfo, "BESR_member"))
              If StringFunctions.InStr(1, sDataCodeText, "-") = 0 Then
                sDataCodeText = "01-" & sDataCodeText & "-" & ToolFunctions.gsGetCheckSum(sDataCodeText)
              End If

            ' Prints "*" for positions marked NotCashDiscountable; CASHDISCOUNTABLE below prints
            ' "*" for the unmarked ones.
            Case "NOTCASHDISCOUNTABLE" '=========================================================================================================================
              If oCurrOrderPos.bProp("NotCashDiscountable") Then
                sDataCodeText = "*"
              End If

            Case "CASHDISCOUNTABLE" '=========================================================================================================================
              If Not oCurrOrderPos.bProp("NotCashDiscountable") Then
                sDataCodeText = "*"
              End If

            ' The quantity formula text of the current position. Any order data type other than
            ' sales is treated as purchase.
            Case "QUANTITYFORMULA" '=========================================================================================================================

              If lOrderDataType = wfEnOderDataType.Sales Then
                sCustomDataCodeText = AspSalesTools.SalesOrderInfo.gsGetQuantityFormulaText(moClientInfo, oSalesOrder, oSalesOrder.Positions.oItem(lOrderPosCounter))
              Else
                sCustomDataCodeText = AspPurchaseTools.PurchaseOrderInfo.gsGetQuantityFormulaText(moClientInfo, oPurchaseOrder, oPurchaseOrder.Positions.get_oItem(lOrderPosCounter))
              End If

              sDataCodeText = sCustomDataCodeText

            ' These codes always read from the order member. Inside the position loop this differs
            ' from Case Else, which would try the position first.
            Case "CUSTOMERNAME1" '=========================================================================================================================
              sDataCodeText = msAddNodeProp(DataCode:="Name1", oDictionary:=oDynOrderMember, lFormat:=lBreakType)

            Case "CUSTOMERNAME2" '=========================================================================================================================
              sDataCodeText = msAddNodeProp(DataCode:="Name2", oDictionary:=oDynOrderMember, lFormat:=lBreakType)

            Case "ORDERNUMBER" '=========================================================================================================================
              sDataCodeText = msAddNodeProp(DataCode:="OrderNumber", oDictionary:=oDynOrderMember, lFormat:=lBreakType)

            Case "BOOKINGDATE" '=========================================================================================================================
              sDataCodeText = msAddNodeProp(DataCode:="BookingDate", oDictionary:=oDynOrderMember, lFormat:=lBreakType)

            ' mlDataCodeCounter grows with every COUNTER cell and is not reset in this method. The
            ' Format mask comes from gsCharToString with "0" and lBreakType.
            Case "COUNTER" '=========================================================================================================================
              mlDataCodeCounter = mlDataCodeCounter + 1
              sDataCodeText = StringFunctions.Format(mlDataCodeCounter, StringFunctions.gsCharToString("0", lBreakType))

            ' Emits the msGetPageBreakTop markup and counts the page in mnPageCounter, which
            ' ACTPAGE and CARRIERCOMPLETEHEADER read.
            Case "PAGEBREAK" '=========================================================================================================================
              sDataCodeText = msGetPageBreakTop(DataTypeFunctions.glCInt(msCurrMemberID), msFormID, msPreview)
              mnPageCounter = mnPageCounter + 1

            Case "CURRENTUSER" '================================================================================================================
              sDataCodeText = moClientInfo.oClientProperties.sCurrentUser

            Case "CURRENTUSERDESC" '=========================================================================================================================
              sDataCodeText = User.gsGetUserDesc(moClientInfo)

            ' Renders the print form member whose ID is lBreakType inline through
            ' gsGetSectionHTML. mnMemberTypeID, msCurrMemberID and mdCalculatedMaxOffsetHeight are
            ' saved first and restored afterwards, so whatever the nested call leaves in them does
            ' not reach the rest of this section. In debug modes a small caption with the member's
            ' description, plus its ID under mbDebug, comes first.
            Case "SUBLAYOUT" '=========================================================================================================================
              Dim lMemberTypeIDSave As Integer
              Dim sCurrMemberID As String, sCurrMemberDesc As String
              Dim dOldMaxOffsetHeight As Double
              dOldMaxOffsetHeight = mdCalculatedMaxOffsetHeight
              ' The offset height is reset to 0 before the nested layout and restored after it.
              mdCalculatedMaxOffsetHeight = 0
              lMemberTypeIDSave = mnMemberTypeID
              sCurrMemberID = msCurrMemberID
              If mbCustomDebug Or mbDebug Then
                sCurrMemberDesc = DataMethods.gsGetDBValue(moClientInfo, "MemberDesc", "tdPrintFormMembers", "MemberID=" & lBreakType)
                sDataCodeText = sDataCodeText & "<font style='font-size:8pt'>Sublayout:" & sCurrMemberDesc & BasicFunctions.IIf(mbDebug, " (" & lBreakType & ")", "") & "</font>"
              End If

              sDataCodeText &= gsGetSectionHTML(moClientInfo, lBreakType, DataTypeFunctions.gsCStr(mlCurrFormID), "false")
              mnMemberTypeID = lMemberTypeIDSave
              msCurrMemberID = sCurrMemberID
              mdCalculatedMaxOffsetHeight = dOldMaxOffsetHeight

            ' The font size is the FontHeight tag of this cell's Params. Failing that, it is taken
            ' from the row's first column, then from msFormSTDFontSize2, then "10". Every "<tr" in
            ' the payment text gets that size, so "<tr>" becomes "<TR  Style='FONT-SIZE: 9pt;' >".
            Case "INFOPAYMENT" '========================================================================================================================
              Dim sTempText As String
              sTempText = ""
              Dim sResult As String
              sResult = DataMethods.gsGetDBValue(moClientInfo, "Params", "tdPrintFormsMemberContent", "MemberID=" & DataTypeFunctions.glCInt(msCurrMemberID) & " AND Row=" & mlCurrRow & " AND Col=" & mlCurrCol)
              Dim sFontSize As String
              sFontSize = ToolFunctions.gsGetTagValue(sResult, "FontHeight")
              If sFontSize = "" Then
                sResult = DataMethods.gsGetDBValue(moClientInfo, "Params", "tdPrintFormsMemberContent", "MemberID=" & DataTypeFunctions.glCInt(msCurrMemberID) & " AND Row=" & mlCurrRow & " ORDER BY Col")
                sFontSize = ToolFunctions.gsGetTagValue(sResult, "FontHeight")
              End If
              If sFontSize = "" Then sFontSize = msFormSTDFontSize2
              If sFontSize = "" Then sFontSize = "10"
              sFontSize = " Style='FONT-SIZE: " & sFontSize & "pt;'"
              Select Case lOrderDataType
                Case wfEnOderDataType.Sales
                  sTempText = AspSalesTools.SalesOrderInfo.gsGetPaymentText(moClientInfo, oSalesOrder)
                Case wfEnOderDataType.Purchase
                  sTempText = AspPurchaseTools.PurchaseOrderInfo.gsGetPaymentText(moClientInfo, oPurchaseOrder)
              End Select
              sTempText = StringFunctions.Replace(sTempText, "<tr", "<TR " & sFontSize & " ")

              sDataCodeText = sTempText

            ' INFOPAYMENT with continuation over repeats. The font size and payment text are built
            ' the same way, then the heights of the rows below are summed as in FOOTERTEXT. The
            ' text goes through msCheckTextPB in CustomTableHTML mode, repeating the header row at
            ' most 20 times in succession.
            Case "INFOPAYMENTPB" '=========================================================================================================================
              Dim sTempText2 As String
              sTempText2 = ""
              Dim sResult2 As String
              sResult2 = DataMethods.gsGetDBValue(moClientInfo, "Params", "tdPrintFormsMemberContent", "MemberID=" & DataTypeFunctions.glCInt(msCurrMemberID) & " AND Row=" & mlCurrRow & " AND Col=" & mlCurrCol)
              Dim sFontSize2 As String
              sFontSize2 = ToolFunctions.gsGetTagValue(sResult2, "FontHeight")
              If sFontSize2 = "" Then
                sResult2 = DataMethods.gsGetDBValue(moClientInfo, "Params", "tdPrintFormsMemberContent", "MemberID=" & DataTypeFunctions.glCInt(msCurrMemberID) & " AND Row=" & mlCurrRow & " ORDER BY Col")
                sFontSize2 = ToolFunctions.gsGetTagValue(sResult2, "FontHeight")
              End If
              If sFontSize2 = "" Then sFontSize2 = msFormSTDFontSize2
              If sFontSize2 = "" Then sFontSize2 = "10"
              sFontSize2 = " Style='FONT-SIZE: " & sFontSize2 & "pt;'"
              Select Case lOrderDataType
                Case wfEnOderDataType.Sales
                  sTempText2 = AspSalesTools.SalesOrderInfo.gsGetPaymentText(moClientInfo, oSalesOrder)
                Case wfEnOderDataType.Purchase
                  sTempText2 = AspPurchaseTools.PurchaseOrderInfo.gsGetPaymentText(moClientInfo, oPurchaseOrder)
              End Select
              sTempText2 = StringFunctions.Replace(sTempText2, "<tr", "<TR " & sFontSize2 & " ")
              'PB-----------------
              If sTempText2 <> "" Then
                ' RowHeight values of all later rows in the member are summed after a comma-to-dot
                ' swap and passed to msCheckTextPB as its extra argument.
                Dim cRowHeight As Decimal, oRs As FastRecordset, sRowHeight As String
                cRowHeight = 0
                oRs = DataMethods.gfrsGetFastRecordset(moClientInfo, "Row", "tdPrintFormsMemberContent", "MemberID=" & DataTypeFunctions.glCInt(msCurrMemberID) & " AND Row>" & mlCurrRow, "Row", "Row")
                While Not oRs.EOF
                  sRowHeight = DataMethods.gsGetDBValue(moClientInfo, "Params", "tdPrintFormsMemberContent", "MemberID=" & DataTypeFunctions.glCInt(msCurrMemberID) & " AND Row=" & oRs(0).lValue & " ORDER BY Col")
                  sRowHeight = ToolFunctions.gsGetTagValue(sRowHeight, "RowHeight")
                  sRowHeight = StringFunctions.Replace(sRowHeight, ",", ".", bBinaryMode:=False)
                  cRowHeight += DataTypeFunctions.gcCCur(myVal(sRowHeight))
                  oRs.MoveNext()
                End While
                If msTempText <> "" Then
                  sTempText2 = msCheckTextPB(msTempText, "CustomTableHTML", mnGetFieldWidth(mlCurrRow, mlCurrCol, msCurrMemberID), cRowHeight)
                Else
                  sTempText2 = msCheckTextPB(sTempText2, "CustomTableHTML", mnGetFieldWidth(mlCurrRow, mlCurrCol, msCurrMemberID), cRowHeight)
                End If
              End If

              If msTempText <> "" Then
                mbRepeatLastHeaderDesignRow = True
                mlDesignRowRepeatCounter += 1
              Else
                msMemberIDbeforePB = ""
              End If

              If mlDesignRowRepeatCounter >= 20 Then
                mbRepeatLastHeaderDesignRow = False
                mlDesignRowRepeatCounter = 0
              End If

              sDataCodeText = sTempText2


            ' Here lBreakType is the document ID, so "DOC,15" shows document 15; without a number
            ' the cell stays empty.
            Case "DOC" '========================================================================================================================

              lNodeID = lBreakType
              If lNodeID <> 0 Then
                sImgURL = DocDocumentsT.gsGetDocumentLink(moClientInfo, False, lNodeID, False, "", "_blank")
                sDataCodeText = "<IMG style='height:" & msPosDocumentHeight & "cm' SRC='" & sImgURL & "'>"
              End If

            ' Finds the signature document of the order: object type 8 for sales and 12 for
            ' purchase orders, with the OrderID as reference. Other order data types leave both
            ' values at 0 and print nothing.
            Case "SIGNATUREIMAGE" '========================================================================================================================
              Dim lObjectType As Integer
              Dim lReferenceID As Integer

              If lOrderDataType = wfEnOderDataType.Sales Then
                lObjectType = 8
                lReferenceID = oSalesOrder.oMember.lProp("OrderID")
              ElseIf lOrderDataType = wfEnOderDataType.Purchase Then
                lObjectType = 12
                lReferenceID = oPurchaseOrder.oMember.lProp("OrderID")
              End If

              lNodeID = 0
              ' Of all references with IsSignature=-1, the highest DocumentID is read first, so
              ' the most recently added signature wins.
              If lObjectType <> 0 AndAlso lReferenceID <> 0 Then
                Dim rs As Recordset
                rs = DataMethods.grsGetDBRecordset(moClientInfo, "dr.DocumentID",
                          "tdDocumentReferences dr INNER JOIN tdDocuments d ON dr.DocumentID=d.DocumentID",
                          " dr.TypeID=" & lObjectType & " AND dr.ReferenceID=" & lReferenceID & " AND d.IsSignature=-1 ", "", "dr.DocumentID DESC")
                If Not rs.EOF Then
                  lNodeID = rs("DocumentID").lValue
                End If
              End If

              If lNodeID > 0 Then
                sImgURL = ""
                sImgURL = DocDocumentsT.gsGetDocumentLink(moClientInfo, False, lNodeID, False, "", "_blank")
                If sImgURL <> "" Then
                  sTemp = "<img src='" & sImgURL & "' "

                  ' Extra parameters give the height and width in cm and turn
                  ' mbDisableDocumentHeight on. For example, "SIGNATUREIMAGE,3,5" gives
                  ' style='height:3cm;width:5cm;'.
                  If BasicFunctions.UBound(sTemParams) > 0 Then
                    mbDisableDocumentHeight = True
                    sTemp &= "style='height:" & sTemParams(1) & "cm;"
                    If BasicFunctions.UBound(sTemParams) > 1 Then
                      sTemp &= "width:" & sTemParams(2) & "cm;"
                    End If
                    sTemp &= "' "

                  End If

                  sTemp &= " >"
                  sDataCodeText = sTemp
                End If
              End If

            ' Only positions with PosType 3 get text: the TypeDesc of their AdditionalID from
            ' tdSalesOrderPosAlternativeTypes, defaulting to "Alternativ:", translated into the
            ' order language.
            Case "ALTERNATIVEPOSTYPE"
              sDataCodeText = ""
              If oCurrOrderPos.lProp("PosType") = 3 Then
                Dim sAltText As String
                sAltText = DataMethods.gsGetDBValue(moClientInfo, "TypeDesc", "tdSalesOrderPosAlternativeTypes", "TypeID=" & oCurrOrderPos.lProp("AdditionalID"))
                If sAltText = "" Then sAltText = "Alternativ:"
                sDataCodeText = Dictionary.gsTranslateUserLanguage(moClientInfo, sAltText, oDynOrderMember.sProp("Language"))
              End If

            ' Any other code is treated as a property name. While positions are running it is
            ' looked up on the position first; after the last position only the order member is
            ' used.
            Case Else
              If mbPositionsRunning Then
                sDataCodeText = ""

                ' For codes of the form "attribute_<name>", Mid from 11 skips the 10-character
                ' prefix, so "attribute_Color" gives "Color". The name is checked against targets
                ' 3100/4100 and 3000/4000 in tdAttributeTargets. The position value wins, and the
                ' order value fills in only when that is empty.
                If StringFunctions.LCase(sDataCode).StartsWith("attribute_") Then
                  Dim sField As String = StringFunctions.Mid(sDataCode, 11)
                  Dim bExistsOrderPos As Boolean = DataMethods.gbDBExists(moClientInfo, "AttributeName", "tdAttributeTargets", "AttributeEntity IN (3100,4100) AND AttributeName=" & gs2Sql(sField))
                  Dim bExistsOrder As Boolean = DataMethods.gbDBExists(moClientInfo, "AttributeName", "tdAttributeTargets", "AttributeEntity IN (3000,4000) AND AttributeName=" & gs2Sql(sField))
                  If bExistsOrderPos Then
                    sDataCodeText = msAddNodeProp(sDataCode, oCurrOrderPos, lBreakType)
                  End If
                  If bExistsOrder And sDataCodeText = "" Then
                    sDataCodeText = msAddNodeProp(sDataCode, oDynOrderMember, lBreakType)
                  End If
                End If

                ' The order member is used only when the position gives empty text, has no such
                ' property, and the code is not Name1 or Name2. So these two names stay empty on a
                ' position that lacks them, rather than showing the order's names. The existence
                ' test uses format 0, while the final read uses lBreakType.
                If sDataCodeText = "" Then
                  Dim sDataCodeTestText As String = msAddNodeProp(sDataCode, oCurrOrderPos, 0)
                  If sDataCodeTestText = "" AndAlso sDataCode <> "Name1" AndAlso sDataCode <> "Name2" AndAlso Not oCurrOrderPos.bPropExists(sDataCode) Then
                    sDataCodeText = msAddNodeProp(sDataCode, oDynOrderMember, lBreakType)
                  Else
                    sDataCodeText = msAddNodeProp(sDataCode, oCurrOrderPos, lBreakType)
                  End If
                End If

              Else
                ' Once MOVENEXT or MOVELAST has cleared mbPositionsRunning, every unknown code
                ' reads from the order member.
                sDataCodeText = msAddNodeProp(sDataCode, oDynOrderMember, lBreakType)
              End If

          End Select

        ' Report, data view and reminder codes resolve against moBodyRs, and for reminders also
        ' against moHeaderRs. Navigation codes move the recordset itself instead of a position
        ' counter.
        Case wfDesignModeEnum.Report, wfDesignModeEnum.DataView, wfDesignModeEnum.Reminder 'Data aus Reporting'=========================================================================================================================
          Select Case StringFunctions.UCase(sDataCode)

            Case "PRINTINFOTEXT" '=========================================================================================================================
              Dim sPrintInfoText As String
              sPrintInfoText = DataTypeFunctions.gsCStr(ClientValues.gvntGetClientValue(moClientInfo, "PrintVariants_PrintInfoText"))
              If sPrintInfoText <> "" Then
                sDataCodeText = sPrintInfoText
              End If

            ' A non-numeric parameter is taken as a field name and replaced by that field's index.
            ' Regrouping through gbReGroupRs happens only while AbsolutePosition is 0, and an
            ' optional third parameter is passed through. Any exception is caught and the cell
            ' stays empty.
            Case "REGROUP" '========================================================================================================================

              Try
                If Not DataTypeFunctions.IsNumeric(sTemParams(1)) Then
                  lBreakType = moBodyRs.Fields(sTemParams(1)).Index
                End If
                If moBodyRs.AbsolutePosition = 0 Then
                  If sTemParams.Length > 2 Then
                    DataTools.gbReGroupRs(moBodyRs, lBreakType, sTemParams(2))
                  Else
                    DataTools.gbReGroupRs(moBodyRs, lBreakType)
                  End If
                End If
              Catch ex As Exception

              End Try


            ' Works like REGROUP, but calls gbReOrderRs and has no third parameter.
            Case "REORDER" '========================================================================================================================

              Try
                If Not DataTypeFunctions.IsNumeric(sTemParams(1)) Then
                  lBreakType = moBodyRs.Fields(sTemParams(1)).Index
                End If
                If moBodyRs.AbsolutePosition = 0 Then
                  DataTools.gbReOrderRs(moBodyRs, lBreakType)
                End If
              Catch ex As Exception

              End Try

            ' The report caption from moDataComponent for msReportParams; any exception leaves the
            ' cell empty.
            Case "REPORTCAPTION" '========================================================================================================================

              Try
                sDataCodeText = moDataComponent.gsGetRptCaption(moClientInfo, msReportParams)
              Catch ex As Exception

              End Try

            ' Late-bound call: MainReporting is created by ProgID through CreateObject, and
            ' gsGetPrintInfoHeader is invoked through CallByName. Any failure leaves the cell
            ' empty.
            Case "REPORTSELECTION" '========================================================================================================================
              Try
                sDataCodeText = CallByName(CreateObject("dorrador.BusinessTasks.Reporting", "dorrador.BusinessTasks.Reporting.MainReporting"), "gsGetPrintInfoHeader", CallType.Method, moClientInfo, msReportParams)
              Catch ex As Exception

              End Try

            ' Only sets mbReportDataCodePB; the cell itself is empty.
            Case "MAKEPAGEBREAKBEFORE"
              mbReportDataCodePB = True

            ' Returns only the literal placeholder "$MAKEPAGEBREAKBEFORECOND$".
            Case "MAKEPAGEBREAKBEFORECOND"
              sDataCodeText = "$MAKEPAGEBREAKBEFORECOND$"

            ' Loads the client value named by the code itself as XML and walks the children of its
            ' first DlgParams node. Format 0 lists all parameters as name/value table rows; a
            ' number n returns only the text of the n-th child, so "REPORTPARAMS,2" gives the
            ' second value. If the XML cannot be parsed or has no DlgParams node, the raw client
            ' value is returned.
            Case "REPORTPARAMS", "TEMPLATEFORMPARAMS"
              Dim oXML As New XmlDocument
              Try
                oXML.loadXML(ClientValues.gsGetClientValue(moClientInfo, sDataCode))
                If lBreakType = 0 Then
                  sDataCodeText = "<TABLE>"
                End If
                For Each oNode As XmlNode In oXML.selectSingleNode("//DlgParams").childNodes
                  lOffset += 1
                  If lOffset = lBreakType Or lBreakType = 0 Then
                    If lBreakType = 0 Then
                      sDataCodeText &= "<TR><TD>" & oNode.nodeName & "</TD><TD>" & oNode.text & "</TR>"
                    Else
                      sDataCodeText &= oNode.text
                    End If
                  End If
                Next
                If lBreakType = 0 Then
                  sDataCodeText &= "</TABLE>"
                End If
              Catch
                sDataCodeText = ClientValues.gsGetClientValue(moClientInfo, sDataCode)
              End Try

            ' The second parameter names an element that is found anywhere in the document through
            ' "//" plus the name; "REPORTPARAM,DateFrom" returns that element's text. A missing
            ' element or unreadable XML gives an empty cell.
            Case "REPORTPARAM"
              Dim oXML As New XmlDocument
              Try
                sDataCodeText = ""
                oXML.loadXML(ClientValues.gsGetClientValue(moClientInfo, "ReportParams"))
                Dim oNode As XmlNode = oXML.selectSingleNode("//" & sTemParams(1))
                If Not oNode Is Nothing Then
                  sDataCodeText = oNode.text
                End If
              Catch
              End Try

            ' Same lookup as REPORTPARAM, but in the TemplateFormParams client value.
            Case "TEMPLATEFORMPARAM"
              Dim oXML As New XmlDocument
              Try
                sDataCodeText = ""
                oXML.loadXML(ClientValues.gsGetClientValue(moClientInfo, "TemplateFormParams"))
                Dim oNode As XmlNode = oXML.selectSingleNode("//" & sTemParams(1))
                If Not oNode Is Nothing Then
                  sDataCodeText = oNode.text
                End If
              Catch
              End Try

            ' Shares mlDataCodeCounter and the mask rule with the order-mode COUNTER, so the count
            ' continues across both.
            Case "COUNTER" '=========================================================================================================================
              mlDataCodeCounter = mlDataCodeCounter + 1
              sDataCodeText = StringFunctions.Format(mlDataCodeCounter, StringFunctions.gsCharToString("0", lBreakType))

            ' The navigation codes move moBodyRs with EOF and BOF guards. The order-mode position
            ' counter is not involved.
            Case "MOVENEXT" '=========================================================================================================================
              If Not moBodyRs.EOF Then moBodyRs.MoveNext()

            Case "MOVEPREVIOUS" '=========================================================================================================================
              If Not moBodyRs.BOF Then moBodyRs.MovePrevious()

            Case "MOVEFIRST" '=========================================================================================================================
              If Not moBodyRs.BOF Then moBodyRs.MoveFirst()

            Case "MOVELAST" '=========================================================================================================================
              If Not moBodyRs.EOF Then moBodyRs.MoveLast()

            ' These report-mode copies still take the document ID from oCurrOrderPos, exactly like
            ' the order-mode cases.
            Case "DOCUMENTPUB" '=========================================================================================================================

              lNodeID = oCurrOrderPos.lProp("PosDocument")
              If lNodeID > 0 Then
                sImgURL = msCurrentDatabase
                sImgURL = StringFunctions.gsEncryptString(sImgURL)
                sImgURL = msWebPageRoot & "/customupload/" & sImgURL & "/" & DataMethods.gsGetDBValue(moClientInfo, "DocumentPath", "tdDocuments", "DocumentID=" & lNodeID)
                sDataCodeText = "<IMG style='height:" & msPosDocumentHeight & "cm' SRC='" & sImgURL & "'>"

              Else
                sDataCodeText = ""
              End If

            Case "DOCUMENT" '=========================================================================================================================

              lNodeID = oCurrOrderPos.lProp("PosDocument")
              If lNodeID > 0 Then
                sImgURL = DocDocumentsT.gsGetDocumentLink(moClientInfo, False, lNodeID, False, "", "_blank")
                sDataCodeText = "<IMG style='height:" & msPosDocumentHeight & "cm' SRC='" & sImgURL & "'>"
              Else
                sDataCodeText = ""
              End If

            Case "ACTPAGE" '=========================================================================================================================
              sDataCodeText = DataTypeFunctions.gsCStr(mnPageCounter)

            Case "MAXPAGES" '=========================================================================================================================
              sDataCodeText = "$MAXPAGES$"

            ' GROUP-DATACODES nur bei GROUPHEADER/FOOTER --------------------------------------------------------------------------------------------------------
            Case "RPTGROUPFOOTER" '=========================================================================================================================
              ' The group field name comes from msGetGroupFieldName the first time, and the group
              ' value from the current row when none is stored yet. The footer field is produced
              ' only when the next row's value differs, which happens on the last row of a group
              ' and at the end of the data.
              If msRptGroupName = "" Then
                msRptGroupName = msGetGroupFieldName()
              End If

              If msRptGroupName <> "" Then
                If msRptGroupValue = "" Then
                  msRptGroupValue = moBodyRs.Fields(msRptGroupName).sValue

                End If
                ' The next row is read by stepping forward and back again, so the cursor is
                ' unchanged afterwards. At the end, as judged by mbCheckRsEof, the next value is
                ' taken as empty.
                If mbCheckRsEof(moBodyRs) Then
                  sNextRow = ""
                Else
                  moBodyRs.MoveNext()
                  sNextRow = DataTypeFunctions.gsCStr(moBodyRs.Fields(msRptGroupName).Value)
                  moBodyRs.MovePrevious()
                End If


                If sNextRow <> msRptGroupValue Then
                  ' The group value is inserted before the closing tag of the report params. For
                  ' example, "<DlgParams><A>1</A></DlgParams>" with value X becomes
                  ' "<DlgParams><A>1</A><RptGroupValue>X</RptGroupValue></DlgParams>".
                  sReportTempParam = StringFunctions.Replace(msReportParams, "</DlgParams>", "<RptGroupValue>" & XmlFunctions.gsXMLEncode(msRptGroupValue) & "</RptGroupValue></DlgParams>")
                  sDataCodeText = msGetGroupFooterField(moClientInfo, moDataComponent, sReportTempParam, msRptGroupValue, lBreakType)
                End If
              End If

            ' The report footer field is produced only once the body recordset is at EOF.
            Case "RPTFOOTER" '=========================================================================================================================
              If moBodyRs.EOF Then
                sDataCodeText = msGetRptFooterField(moClientInfo, moDataComponent, msReportParams, lBreakType)
              End If

            Case "CURRENTUSERDESC" '=========================================================================================================================
              sDataCodeText = User.gsGetUserDesc(moClientInfo)

            Case "SYSPAGEFOOTER"
              sDataCodeText = PageFooterTools.gsGetDefaultPageFooterHTML(moClientInfo)

            Case Else  '=========================================================================================================================
              ' The code is upper-cased here, and because it is ByRef the caller's copy changes
              ' too, before it is used as a field name.
              sDataCode = StringFunctions.UCase(sDataCode)
              Select Case glDataSourceMode
                Case wfDesignModeEnum.Reminder
                  ' Numeric codes are skipped. A field name is looked up in the body recordset
                  ' first, then in the header.
                  If moBodyRs.EOF = False Or moHeaderRs.EOF = False Then
                    If Not DataTypeFunctions.IsNumeric(sDataCode) Then
                      If mbCheckRsField(sDataCode) Then
                        vData = msGetRsValue(sDataCode, , lBreakType)
                      ElseIf mbCheckRsField(sDataCode, moHeaderRs) Then
                        vData = msGetRsValue(sDataCode, moHeaderRs, lBreakType)
                      End If
                      sDataCodeText = msReplaceReportingCodes(DataTypeFunctions.gsCStr(vData))
                    End If
                    ' The user codes then override any field result with data for the UserName
                    ' initials of the header row.
                    Dim sUserInitials As String = moHeaderRs.Item("UserName").sValue
                    Select Case StringFunctions.UCase(sDataCode)
                      Case "USERDESC" '=========================================================================================================================
                        sUserName = User.gsGetUserDesc(moClientInfo, sUserInitials)
                        sDataCodeText = sUserName
                      Case "USEREMAIL" '=========================================================================================================================
                        sUserName = DataMethods.gsGetDBValue(moClientInfo, "UserEmail", "tsUsers", "UserInitials=" & gs2Sql(sUserInitials), , wfEnumDataSources.wfDataSourceData)
                        sDataCodeText = sUserName

                      Case "USERTELEPHONE" '=========================================================================================================================
                        sUserName = DataMethods.gsGetDBValue(moClientInfo, "UserTelePhone", "tsUsers", "UserInitials=" & gs2Sql(sUserInitials), , wfEnumDataSources.wfDataSourceData)
                        sDataCodeText = sUserName

                      Case "USERFAX" '=========================================================================================================================
                        sUserName = DataMethods.gsGetDBValue(moClientInfo, "UserFax", "tsUsers", "UserInitials=" & gs2Sql(sUserInitials), , wfEnumDataSources.wfDataSourceData)
                        sDataCodeText = sUserName

                    End Select
                  End If

                Case Else

                  ' Fields whose names start with the 8 characters RPTGROUP act as group headers.
                  ' The title is emitted only when the row's value differs from msRptGroupValue,
                  ' which is then updated together with msRptGroupName for RPTGROUPFOOTER. Values
                  ' A, A, B therefore print titles on the first and third rows only.
                  If StringFunctions.Left(sDataCode, 8) = "RPTGROUP" Then
                    'GROUP Datacodes
                    If mbCheckRsField(sDataCode) Then
                      vData = DataTypeFunctions.gsCStr(BasicFunctions.IIf(DataTypeFunctions.IsDBNull(moBodyRs.Fields(sDataCode).Value), "", moBodyRs.Fields(sDataCode).sValue))
                    End If

                    If DataTypeFunctions.gsCStr(vData) <> msRptGroupValue Then
                      sReportTempParam = StringFunctions.Replace(msReportParams, "</DlgParams>", "<RptGroupValue>" & XmlFunctions.gsXMLEncode(DataTypeFunctions.gsCStr(vData)) & "</RptGroupValue></DlgParams>")
                      sGroupInfoText = moDataComponent.gsGetRptInfoString(moClientInfo, sReportTempParam, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
                      sDataCodeText = msReplaceReportingCodes(sDataCodeText & sGroupInfoText)
                      msRptGroupValue = DataTypeFunctions.gsCStr(vData)
                      msRptGroupName = sDataCode
                    Else
                      sDataCodeText = ""
                    End If
                  Else
                    ' A field name is read through msGetRsValue with the format. A numeric code is
                    ' a column index, with DBNull printed as empty. Both results pass through
                    ' msReplaceReportingCodes.
                    If Not moBodyRs.EOF Then
                      'DEFAULT Datacodes
                      If Not DataTypeFunctions.IsNumeric(sDataCode) Then
                        If mbCheckRsField(sDataCode) Then
                          vData = msGetRsValue(sDataCode, , lBreakType)
                        End If
                        sDataCodeText = msReplaceReportingCodes(DataTypeFunctions.gsCStr(vData))
                        ' Text for EMAIL_SUBJECT and EMAIL_MAILBODY is also handed to
                        ' StringFunctions.gbRemoveXSS.
                        If sDataCode = "EMAIL_SUBJECT" OrElse sDataCode = "EMAIL_MAILBODY" Then
                          StringFunctions.gbRemoveXSS(sDataCodeText)
                        End If

                      Else
                        If mbCheckRsField(sDataCode) Then
                          sDataCodeText = msReplaceReportingCodes(DataTypeFunctions.gsCStr(BasicFunctions.IIf(DataTypeFunctions.IsDBNull(moBodyRs.Fields(CInt(sDataCode)).Value), "", moBodyRs.Fields(CInt(sDataCode)).sValue)))
                        End If
                      End If
                    Else
                      ' At EOF the last record is read by stepping back one row and forward again
                      ' afterwards. A SystemException during this is caught and leaves the cell
                      ' empty.
                      Try
                        moBodyRs.MovePrevious()
                        If Not DataTypeFunctions.IsNumeric(sDataCode) Then
                          If mbCheckRsField(sDataCode) Then
                            vData = msGetRsValue(sDataCode, , lBreakType)
                          End If
                          sDataCodeText = msReplaceReportingCodes(DataTypeFunctions.gsCStr(vData))
                        ElseIf mbCheckRsField(sDataCode) Then
                          sDataCodeText = msReplaceReportingCodes(DataTypeFunctions.gsCStr(BasicFunctions.IIf(DataTypeFunctions.IsDBNull(moBodyRs.Fields(CInt(sDataCode)).Value), "", moBodyRs.Fields(CInt(sDataCode)).sValue)))
                        End If
                        moBodyRs.MoveNext()
                      Catch ex As SystemException
                      End Try
                    End If
                  End If
              End Select

          End Select

      End Select

      ' Order-mode after-event. Handlers get the resolved text preloaded in fsCustomDataCodeText
      ' along with the current tax entry, and whatever the buffer holds afterwards becomes the
      ' result, even if a handler empties it.
      If mbSendDataCodeEvents And glDataSourceMode = wfDesignModeEnum.Order Then
        oDataCodeCol = New dorrador.Sys.Tools.Collection
        oDataCodeCol.Add(lOrderDataType, "lOrderDataType")
        If lOrderDataType = wfEnOderDataType.Sales Then
          oDataCodeCol.Add(oSalesOrder, "SalesOrder")
          If (oSalesOrder.Positions.lCount > 0) Then
            oDataCodeCol.Add(oSalesOrder.Positions.oItem(lOrderPosCounter), "SalesOrderPos")
          End If
          oDataCodeCol.Add(oCurrSalesTax, "CurrSalesTax")
        Else
          oDataCodeCol.Add(oPurchaseOrder, "SalesOrder")
          If (oPurchaseOrder.Positions.lCount > 0) Then
            oDataCodeCol.Add(oPurchaseOrder.Positions.get_oItem(lOrderPosCounter), "SalesOrderPos")
          End If
          oDataCodeCol.Add(oPurchaseOrder, "PurchaseOrder")
          If (oPurchaseOrder.Positions.lCount > 0) Then
            oDataCodeCol.Add(oPurchaseOrder.Positions.get_oItem(lOrderPosCounter), "PurchaseOrderPos")
          End If
          oDataCodeCol.Add(oCurrPurchaseTax, "CurrPurchaseTax")
        End If
        oDataCodeCol.Add(sDataCode, "DataCode")
        oDataCodeCol.Add(moBodyRs, "BodyRecordset")
        oDataCodeCol.Add(lBreakType, "Format")
        oDataCodeCol.Add(lBreakType, "FormatNumber")
        fsCustomDataCodeText.bClear()
        ' The buffer is cleared first, so only this code's resolved text is handed to the
        ' handlers.
        fsCustomDataCodeText.bAppend(sDataCodeText)

        oDataCodeCol.Add(fsCustomDataCodeText, "fsCustomDataCodeText")
        oDataCodeCol.Add(msFormID, "FormID")

        oDataCodeCol.Add(cCarrierLast, "CarrierLast")

        SysEvents.gbRaiseAfterEventObject(moClientInfo, "wfSysPrintVarTools.DataFunctions", "DecodeDataCode", "", oDataCodeCol, sEventText)

        sDataCodeText = fsCustomDataCodeText.sString
        fsCustomDataCodeText.bClear()

        oDataCodeCol = Nothing
      End If

      fsCustomDataCodeText = Nothing

    Catch ex As Exception
      ' Any failure is logged with the code and the exception message and yields an empty string
      ' instead of propagating to the caller.
      moClientInfo.LogSysEvent("Error decoding DataCode """ & sDataCode & """ in  msGetDataCodeData. " & StringFunctions.vbCrLf & ex.Message)
      sDataCodeText = ""
    End Try

    Return sDataCodeText
  End Function

#End Region

End Class
