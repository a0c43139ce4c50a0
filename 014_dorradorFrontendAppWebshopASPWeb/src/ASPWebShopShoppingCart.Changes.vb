' Handles changes to the web shop cart: stock checks, country and tax switches, price
' recalculation, shipment and payment choices, and two HTML fragments for the cart page. The
' quantity, country and recalculation routines share one pattern. They load the cart XML with
' moLoadXML, walk every product node under the products root, read fields with msGetText, change
' them with mSetText or mUpdateNode, and persist the whole document with mSaveDOM. Choices are set
' on the ASPWebShopItem and also stored through ClientValues.gbSetClientValue. A country change
' runs gbSetTaxInformation before repricing, so the new prices are computed after the item's tax,
' price type and price list have been updated.
Option Strict Off
Option Explicit On


Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Main
Imports dorrador.BusinessTasks.ERPFrontend

Partial Public Class ASPWebShopShoppingCart

    ''' <summary>
    ''' Returns the WRR link for the cart. It is an image link when a cart WRR image file is
    ''' configured, and a text link otherwise.
    ''' </summary>
    Private Shared Function msGetWRRLink(ByVal oItem As ASPWebShopItem) As String

        Dim sLink As String
        Dim sTemp As String = oItem.oImageRef.gsGetImageInfo(oItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeCartWRR, False, "")

        ' The image info is read as a file name and a help text, separated by ";".
        Dim sFile As String = StringFunctions.Split(sTemp, ";")(0)

        Dim sHelp As String = StringFunctions.Split(sTemp, ";")(1)
        ' An empty file name means no cart WRR image is set, so control falls through to the text
        ' link.
        If sFile <> "" Then
            ' Link with picture
            sLink = ASPWebShopLink.sGetImageLink(oItem, "", oItem.sGroup, oItem.sLanguage, ASPWebShopEnum.wfEnumActionType.wfActionWRR, sFile, sHelp, "")
            msGetWRRLink = sLink
            Exit Function
        End If

        ' The title comes from a shop property. When the property is empty, the fixed German
        ' default is used and translated into the item's language.
        Dim sText As String = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShop_CartIniWRRTitle, 0, False)
        If sText = "" Then
            sText = "Widerrufsrecht"
            sText = Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, sText, oItem.sLanguage)
        End If
        ' Uses the same wfActionWRR action type as the image branch; only the link form differs.
        sLink = ASPWebShopLink.gsGetLink(oItem, sText, "", oItem.sGroup, oItem.sLanguage, ASPWebShopEnum.wfEnumActionType.wfActionWRR, "")

        msGetWRRLink = sLink

    End Function

    ''' <summary>
    ''' Returns one table row holding an inner three-cell table (2% / 96% / 2%) whose middle cell
    ''' carries the selected payment add-in's content. First it copies the temporary order ID from
    ''' the client values onto oItem. It then creates oPaymentInfo if it is missing and reloads the
    ''' customer's payment data before asking it for the add-in ID.
    ''' </summary>
    Private Shared Function msGetPaymentAddin(ByVal oItem As ASPWebShopItem) As String

        Dim asTemp() As String

        Dim lPayment As Integer
        ' Get Payment Information
        Dim oPaymentAddIn As Addins.wfIWebshopAddins.IWebshopAddIn
        Dim osFcts As New FastString
        Dim lOrderID As Integer
        ' With no stored temporary order ID, the default 0 is used.
        lOrderID = glCInt(ClientValues.gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValueOrderIDTemp, 0))
        oItem.lOrderID = lOrderID
        If oItem.oPaymentInfo Is Nothing Then
            oItem.oPaymentInfo = New ASPWebShopPaymentInfo
        End If
        oItem.oPaymentInfo.gReadCustomer(oItem)
        Dim sParam As String = oItem.sParam
        lPayment = oItem.oPaymentInfo.lAddIn(oItem)
        ' The add-in class name is looked up in tsWebShopAddIn by the ID. Its first dotted part
        ' and its prefix-stripped full name become the two CreateObject arguments.
        Dim cName As String = gsGetDBValue(oItem.oClientInfo, "AddInClass", "tsWebShopAddIn", "AddInID=" & lPayment, "", wfEnumDataSources.wfDataSourceData)
        ' The split happens before the "WF" prefix is stripped. So "WFPay.Card" gives "WFPay" as
        ' first argument and "dorrador.FrontendApp.Webshop.Addins.Pay.Card" as second.
        asTemp = StringFunctions.Split(cName, ".")
        If StringFunctions.UCase(StringFunctions.Left(cName, 2)) = "WF" Then cName = StringFunctions.Mid(cName, 3)
        ' Any exception while creating the add-in leaves oPaymentAddIn as Nothing. The row is
        ' still emitted, with an empty middle cell.
        Try
            oPaymentAddIn = CreateObject(asTemp(0), "dorrador.FrontendApp.Webshop.Addins." & cName)
        Catch ex As Exception
            oPaymentAddIn = Nothing
        End Try
        osFcts.bAppend("<TR>")
        osFcts.bAppend("<TD width=""100%"">")
        osFcts.bAppend("<TABLE width=""100%"" height=""100%"" CELLSPACING=""0"" CELLPADDING=""0"" border=""0"">" & StringFunctions.vbCrLf)
        osFcts.bAppend("<TR>" & StringFunctions.vbCrLf)
        osFcts.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCart & """ width=""2%"">" & StringFunctions.vbCrLf)
        osFcts.bAppend("</TD>" & StringFunctions.vbCrLf)
        osFcts.bAppend("<TD  Class=""" & oItem.wfStyleDetailShoppingCart & """  width=""96%"">" & StringFunctions.vbCrLf)
        If Not oPaymentAddIn Is Nothing Then
            osFcts.bAppend(oPaymentAddIn.gsGetContent(oItem) & StringFunctions.vbCrLf)
        End If
        osFcts.bAppend("</TD>" & StringFunctions.vbCrLf)
        osFcts.bAppend("<TD  Class=""" & oItem.wfStyleDetailShoppingCart & """  width=""2%"">" & StringFunctions.vbCrLf)
        osFcts.bAppend("</TD>" & StringFunctions.vbCrLf)
        osFcts.bAppend("</TR>" & StringFunctions.vbCrLf)
        osFcts.bAppend("<TR> " & StringFunctions.vbCrLf)
        osFcts.bAppend("<TD colspan=""3"" height=""100%"">" & StringFunctions.vbCrLf)
        osFcts.bAppend("</TD>" & StringFunctions.vbCrLf)
        osFcts.bAppend("</TR>" & StringFunctions.vbCrLf)
        osFcts.bAppend("</TABLE>" & StringFunctions.vbCrLf)
        osFcts.bAppend("</TD>")
        osFcts.bAppend("</TR>")
        ' The accumulated FastString is the function's result.
        msGetPaymentAddin = osFcts.sString

    End Function

    ''' <summary>
    ''' Lowers each cart line to the quantity currently available. Returns True when no line had to
    ''' be reduced, and False when at least one was reduced and the document was saved.
    ''' sGetQuantityAvailable receives only oItem, so the product and variant are passed to it
    ''' through oItem.sParam and oItem.sVariant. sParam is restored after the loop.
    ''' </summary>
    Private Shared Function mbCheckQuantity(ByVal oItem As ASPWebShopItem) As Boolean

        Dim oNode As XmlNode

        Dim oXMLDomDoc As XmlDocument = moLoadXML(oItem)
        Dim oXMLProductsRoot As XmlNode = oXMLDomDoc.selectSingleNode("//" & oItem.wfClientValueProductsRoot)

        ' Save SParam  has to be new set
        Dim lProductID As Integer
        Dim cTempQuantityNew As Decimal
        Dim cTempQuantityOld As Decimal
        Dim dtDeliveryDate As Date
        Dim cPrice As Decimal
        Dim lPriceDecimals As Integer
        Dim sOrderField As String
        Dim sParamOld As String
        Dim sMemo As String
        Dim sProductName As String
        Dim lProductDecimals As Short
        Dim asVariant() As String
        Dim asProduct() As String
        Dim asTemp() As String
        Dim sSubVariant As String


        ' Kept so the caller's sParam can be restored once the loop has overwritten it for each
        ' product.
        sParamOld = oItem.sParam

        mbCheckQuantity = False

        Dim lCount As Integer

        Dim sVariant As String
        ' bHasProducts is set True here only when product nodes exist. Any line whose available
        ' quantity comes out as zero sets it back to False, whatever the other lines hold.
        If oXMLProductsRoot.selectNodes(oItem.wfClientValueProductsProduct).length > 0 Then
            oItem.bHasProducts = True
        End If
        ' loop through all products
        For Each oNode In oXMLProductsRoot.selectNodes(oItem.wfClientValueProductsProduct)
            ' Check variant
            asProduct = StringFunctions.Split(msGetText(oNode, oItem.wfClientValueProductsProductID), ";")
            ' The product ID field has the form "productID;subvariant"; the first part is the
            ' numeric product ID.
            lProductID = glCInt(asProduct(0))
            sSubVariant = asProduct(1)
            cTempQuantityOld = msGetText(oNode, oItem.wfClientValueProductsProductQuantity)
            cPrice = msGetText(oNode, oItem.wfClientValueProductsProductPrice)
            lPriceDecimals = glCInt(msGetText(oNode, oItem.wfClientValueProductsProductPriceDecimals))
            sMemo = msGetText(oNode, oItem.wfProductMemo)
            ' The name passed on to mUpdateNode carries an appended "***".
            sProductName = msGetText(oNode, oItem.wfClientValueProductsProductName) & "***"
            lProductDecimals = msGetText(oNode, oItem.wfClientValueProductsProductDecimals)
            sVariant = msGetText(oNode, oItem.wfClientValueProductsProductMainVariant)
            dtDeliveryDate = gdtCDate(msGetText(oNode, oItem.wfClientValueProductsProductDeliveryDate))
            sOrderField = msGetText(oNode, oItem.wfClientValueProductsProductOrderField)
            ' The product ID becomes oItem.sParam for both the availability lookup and the
            ' mUpdateNode call.
            oItem.sParam = gsCStr(lProductID)
            ' Only with the "FIL" edition is stock fetched from the ERP side through mbTransfer
            ' before availability is read.
            If Editions.gbCheckDBEditions(oItem.oClientInfo, "FIL") Then
                mbTransfer(oItem, lProductID)
            End If
            ' The main-variant field lists entries separated by "$;$", each shaped
            ' "variant$,$quantity". For example, "12$,$3$;$14$,$1" yields variant 12 with quantity
            ' 3 and variant 14 with quantity 1.
            asVariant = StringFunctions.Split(sVariant, "$;$")
            ' An upper bound above 0 means two or more variant entries. Each entry's own quantity
            ' replaces the node quantity read earlier.
            If UBound(asVariant) > 0 Then
                ' more than one variant
                For lCount = 0 To UBound(asVariant)
                    asTemp = StringFunctions.Split(asVariant(lCount), "$,$")
                    cTempQuantityOld = gcCCur(asTemp(1))
                    oItem.sVariant = asTemp(0)
                    cTempQuantityNew = gcCCur(ASPWebShopProductDetail.sGetQuantityAvailable(oItem, ASPWebShopEnum.wfEnumQuantityAvailableMode.wfQuantityAvailableSimpleQuantity))
                    ' Negative values are clamped to zero, so a line is only ever lowered, never
                    ' set negative. Example: stored 5 and available 2 updates the node to 2;
                    ' stored 2 and available 5 leaves it untouched.
                    If cTempQuantityNew < 0 Then cTempQuantityNew = 0
                    If cTempQuantityOld < 0 Then cTempQuantityOld = 0
                    If cTempQuantityNew < cTempQuantityOld Then
                        ' changing the Node Attribute
                        mUpdateNode(oItem, oXMLDomDoc, oItem.sParam, cTempQuantityNew, sProductName, cPrice, lProductDecimals, sMemo, oItem.sVariant, dtDeliveryDate, sOrderField, lPriceDecimals)
                        ' set System Message to add SystemMessage
                        mbCheckQuantity = True
                        ' A zero availability clears bHasProducts whether or not the line was
                        ' reduced.
                        If cTempQuantityNew = 0 Then oItem.bHasProducts = False
                    Else
                        If cTempQuantityNew = 0 Then oItem.bHasProducts = False
                    End If
                Next lCount
            Else
                ' With no variant text, "-1" is used as the variant and the node's own quantity
                ' stays as the old quantity.
                If sVariant = "" Then
                    oItem.sVariant = "-1"
                Else
                    asTemp = StringFunctions.Split(asVariant(0), "$,$")
                    ' A single entry without "$,$" has no quantity part. Its old quantity counts
                    ' as 0, so that line is never reduced.
                    If UBound(asTemp) > 0 Then
                        cTempQuantityOld = gcCCur(asTemp(1))
                    Else
                        cTempQuantityOld = 0
                    End If
                    oItem.sVariant = asTemp(0)
                End If
                cTempQuantityNew = gcCCur(ASPWebShopProductDetail.sGetQuantityAvailable(oItem, ASPWebShopEnum.wfEnumQuantityAvailableMode.wfQuantityAvailableSimpleQuantity))
                If cTempQuantityNew < 0 Then cTempQuantityNew = 0
                If cTempQuantityOld < 0 Then cTempQuantityOld = 0
                If cTempQuantityNew < cTempQuantityOld Then
                    ' changing the Node Attribute
                    mUpdateNode(oItem, oXMLDomDoc, oItem.sParam, cTempQuantityNew, sProductName, cPrice, lProductDecimals, sMemo, oItem.sVariant, dtDeliveryDate, sOrderField, lPriceDecimals)
                    ' set System Message to add SystemMessage
                    mbCheckQuantity = True
                    If cTempQuantityNew = 0 Then oItem.bHasProducts = False
                Else
                    If cTempQuantityNew = 0 Then oItem.bHasProducts = False
                End If
            End If
        Next
        ' revoke SParam
        oItem.sParam = sParamOld
        ' The document is written back only when some line was reduced.
        If mbCheckQuantity Then mSaveDOM(oItem, oXMLDomDoc)

        ' Inverts the flag, so True now means every line's quantity was available.
        mbCheckQuantity = Not mbCheckQuantity

    End Function

    ''' <summary>
    ''' Asks MainMethods.gbGetProductStock to refresh stock for one product. A False result is only
    ''' logged, and the function still returns True. Only a runtime error returns False, with a
    ''' generic log entry.
    ''' </summary>
    Private Shared Function mbTransfer(ByVal oItem As ASPWebShopItem, ByVal lProductID As Integer) As Boolean

        On Error GoTo lERROR

        If Not MainMethods.gbGetProductStock(oItem.oClientInfo, lProductID, "") Then
            oItem.oClientInfo.LogSysEvent("Fehler bei ERPTransfer Shopping Cart - wfERPTransferAvailability Product:" & lProductID)
        End If

        mbTransfer = True
        Exit Function

' The error handler writes a log entry without the product ID.
lERROR:
        mbTransfer = False
        oItem.oClientInfo.LogSysEvent("Fehler bei ERPTransfer Shopping Cart")
    End Function

    ''' <summary>
    ''' Applies the country form fields, recomputes tax data for the country's default customer,
    ''' reprices every cart line and saves the document. It returns True whenever it completes.
    ''' </summary>
    Private Shared Function mbChangeCountry(ByVal oItem As ASPWebShopItem) As Boolean

        Dim lCountry As Integer
        Dim oParam As ASPWebShopFormParam
        Dim oXMLDomDoc As XmlDocument
        Dim oXMLProductsRoot As XmlNode
        Dim oNode As XmlNode

        ' Errors raised in the form-parameter section are skipped, so a failed lookup leaves the
        ' previous settings in place.
        On Error Resume Next

        'Hidden Field "LastAction" is part of the Form

        oParam = oItem.colFormParameter.Item(oItem.wfchkChangeCountryUStID)
        ' A checked box ("on") stores -1 and an absent box stores 0. A box present with any other
        ' value leaves the stored value unchanged.
        If Not oParam Is Nothing Then
            If oParam.sValue = "on" Then
                ClientValues.gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueChangeTax, -1)
            End If
        Else
            ClientValues.gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueChangeTax, 0)
        End If
        oParam = Nothing

        oParam = oItem.colFormParameter.Item(oItem.wfcboChangeCountry)
        If Not oParam Is Nothing Then
            oItem.sCustomerCountry = oParam.sValue
            ClientValues.gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueCustomerCountry, oItem.sCustomerCountry)
            ' The country's DefaultCustomer ID stands in as the customer for gbSetTaxInformation.
            lCountry = gsGetDBValue(oItem.oClientInfo, "DefaultCustomer", "tdCountries", "CountryID=" & gsStr2Sql(oItem.sCustomerCountry))
            gbSetTaxInformation(oItem, lCountry)
        End If

        oParam = Nothing

        Dim cPrice As Decimal
        Dim sParam() As String
        Dim lProductID As Integer
        Dim dtDeliveryDate As Date
        Dim lPriceDecimals As Integer
        Dim lMainVariant As Integer
        Dim cQuantity As Decimal

        ' From here on, errors are no longer skipped and reach the caller.
        On Error GoTo 0

        oXMLDomDoc = moLoadXML(oItem)

        oXMLProductsRoot = oXMLDomDoc.selectSingleNode("//" & oItem.wfClientValueProductsRoot)

        ' loop through all products
        For Each oNode In oXMLProductsRoot.selectNodes(oItem.wfClientValueProductsProduct)
            ' Check variant
            sParam = StringFunctions.Split(msGetText(oNode, oItem.wfClientValueProductsProductID), ";")
            lProductID = glCInt(sParam(0))
            lMainVariant = glCInt(sParam(1))
            cQuantity = msGetText(oNode, oItem.wfClientValueProductsProductQuantity)
            ' changing  the Node Price
            dtDeliveryDate = gdtCDate(msGetText(oNode, oItem.wfClientValueProductsProductDeliveryDate))

            ' Reprices each line with its stored quantity, main variant and delivery date. The
            ' price and lPriceDecimals are then written back into the node as strings.
            cPrice = oItem.gcGetProductPrice(lProductID, cQuantity, "", gsCStr(lMainVariant), lPriceDecimals, dtDeliveryDate)

            mSetText(oNode, oItem.wfClientValueProductsProductPrice, gsCStr(cPrice))
            mSetText(oNode, oItem.wfClientValueProductsProductPriceDecimals, gsCStr(lPriceDecimals))

        Next

        ' Saved once after all nodes are updated.
        mSaveDOM(oItem, oXMLDomDoc)

        ' set System Message to add SystemMessage

        mbChangeCountry = True

    End Function

    ''' <summary>
    ''' Runs the same per-line repricing loop as mbChangeCountry, without reading any form fields.
    ''' It is Friend so other code in the assembly can trigger a recalculation. It returns True
    ''' after saving.
    ''' </summary>
    Friend Shared Function mbRecalc(ByVal oItem As ASPWebShopItem) As Boolean

        Dim oXMLDomDoc As XmlDocument
        Dim oXMLProductsRoot As XmlNode
        Dim oNode As XmlNode

        oXMLDomDoc = moLoadXML(oItem)

        oXMLProductsRoot = oXMLDomDoc.selectSingleNode("//" & oItem.wfClientValueProductsRoot)

        Dim cPrice As Decimal
        Dim sParam() As String
        Dim lProductID As Integer
        Dim lMainVariant As Integer
        Dim cQuantity As Decimal
        Dim dtDeliveryDate As Date
        Dim lPriceDecimals As Integer

        ' loop through all products
        For Each oNode In oXMLProductsRoot.selectNodes(oItem.wfClientValueProductsProduct)
            ' Check variant
            sParam = StringFunctions.Split(msGetText(oNode, oItem.wfClientValueProductsProductID), ";")
            lProductID = glCInt(sParam(0))
            ' The second part of the product ID field is taken as the main variant for pricing.
            lMainVariant = glCInt(sParam(1))
            cQuantity = msGetText(oNode, oItem.wfClientValueProductsProductQuantity)
            ' changing  the Node Price
            dtDeliveryDate = gdtCDate(msGetText(oNode, oItem.wfClientValueProductsProductDeliveryDate))

            cPrice = oItem.gcGetProductPrice(lProductID, cQuantity, "", gsCStr(lMainVariant), lPriceDecimals, dtDeliveryDate)

            mSetText(oNode, oItem.wfClientValueProductsProductPrice, gsCStr(cPrice))
            mSetText(oNode, oItem.wfClientValueProductsProductPriceDecimals, gsCStr(lPriceDecimals))

        Next

        mSaveDOM(oItem, oXMLDomDoc)

        mbRecalc = True
        Exit Function

    End Function

    ''' <summary>
    ''' Copies the shipment selection from the form onto oItem and into the client value. Without
    ''' that field nothing changes, and errors are skipped.
    ''' </summary>
    Private Shared Function mbChangeShipment(ByVal oItem As ASPWebShopItem) As Boolean

        Dim oParam As ASPWebShopFormParam

        On Error Resume Next

        oParam = oItem.colFormParameter.Item(oItem.wfcboShipments)
        If Not oParam Is Nothing Then
            oItem.sShipmentType = oParam.sValue
            ClientValues.gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueShipmentType, oItem.sShipmentType)
        End If

        oParam = Nothing

        On Error GoTo 0

        mbChangeShipment = True

    End Function

    ''' <summary>
    ''' Reloads the customer's payment data first so that only the payment type is replaced before
    ''' gSavePayment stores it. Errors in this block are skipped.
    ''' </summary>
    Private Shared Function mbChangePayment(ByVal oItem As ASPWebShopItem) As Boolean

        Dim oParam As ASPWebShopFormParam

        On Error Resume Next
        oParam = oItem.colFormParameter.Item(oItem.wfcboPayments)
        If Not oParam Is Nothing Then
            If oItem.oPaymentInfo Is Nothing Then
                oItem.oPaymentInfo = New ASPWebShopPaymentInfo
            End If
            oItem.oPaymentInfo.gReadCustomer(oItem)
            oItem.oPaymentInfo.sPaymentType = oParam.sValue
            oItem.oPaymentInfo.gSavePayment(oItem)
        End If

        oParam = Nothing

        On Error GoTo 0

        mbChangePayment = True

    End Function

    ''' <summary>
    ''' Loads taxation, EU tax country, price type and price list from the customer's address record
    ''' onto oItem and into the client values. When the customer ID matches no row, it uses the
    ''' customer named by the "Template_WebShopCustomer" general property. A non-zero wfPriceList
    ''' shop property then overrides the price list and its price type.
    ''' </summary>
    Public Shared Function gbSetTaxInformation(ByVal oItem As ASPWebShopItem, ByVal lCountryCustomerID As Integer) As Boolean

        Dim oRs As Recordset
        oRs = gRsGetDBRecordset(oItem.oClientInfo, "Taxation,TaxEUCountry,PriceType,PriceListID,Country", "tdCustomers INNER JOIN tdAddresses on tdAddresses.AddressID = tdCustomers.AddressID", "CustomerID=" & lCountryCustomerID)
        If Not (oRs.EOF) Then
            oItem.lCustomerTax = oRs.Fields("Taxation").lValue
            oItem.sCustomerTaxEUCountry = oRs.Fields("TaxEUCountry").sValue
            ' bNet is the negation of the stored PriceType flag.
            oItem.bNet = Not (oRs.Fields("PriceType").bValue)

            oItem.lPriceList = oRs.Fields("PriceListID").lValue
            ClientValues.gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueTax, oItem.lCustomerTax)
            ClientValues.gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueTaxEUCountry, oItem.sCustomerTaxEUCountry)
            ClientValues.gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueTaxPriceType, glCInt(oItem.bNet))
            ClientValues.gbSetClientValue(oItem.oClientInfo, oItem.wfClientValuePriceListID, oItem.lPriceList)
        Else
            ' Fallback lookup with the template customer. If that also finds no row, oItem and the
            ' client values keep their previous tax settings.
            oRs = gRsGetDBRecordset(oItem.oClientInfo, "Taxation,TaxEUCountry,PriceType,PriceListID,Country", "tdCustomers INNER JOIN tdAddresses on tdAddresses.AddressID = tdCustomers.AddressID", "CustomerID=" & glGetGeneralProperty(oItem.oClientInfo, "Template_WebShopCustomer"))
            If Not (oRs.EOF) Then
                oItem.lCustomerTax = oRs.Fields("Taxation").lValue
                oItem.sCustomerTaxEUCountry = oRs.Fields("TaxEUCountry").sValue
                oItem.bNet = Not (oRs.Fields("PriceType").bValue)

                oItem.lPriceList = oRs.Fields("PriceListID").lValue
                ClientValues.gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueTax, oItem.lCustomerTax)
                ClientValues.gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueTaxEUCountry, oItem.sCustomerTaxEUCountry)
                ClientValues.gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueTaxPriceType, glCInt(oItem.bNet))
                ClientValues.gbSetClientValue(oItem.oClientInfo, oItem.wfClientValuePriceListID, oItem.lPriceList)
            End If
        End If

        ' Pricelist Redefinition
        Dim sTemp As String
        sTemp = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPriceList)
        ' A zero or empty property keeps the customer's price list.
        If glCInt(sTemp) <> 0 Then
            oItem.lPriceList = glCInt(sTemp)
            ' For the override list only the price type is read, from tdPriceLists; the tax values
            ' stay as loaded.
            oItem.bNet = Not glGetDBValue(oItem.oClientInfo, "PriceType", "tdPriceLists", "PriceListID=" & oItem.lPriceList)
            ClientValues.gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueTaxPriceType, glCInt(oItem.bNet))
            ClientValues.gbSetClientValue(oItem.oClientInfo, oItem.wfClientValuePriceListID, oItem.lPriceList)
        End If

    End Function


End Class
