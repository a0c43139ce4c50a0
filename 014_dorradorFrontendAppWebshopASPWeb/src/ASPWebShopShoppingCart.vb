' Renders the shopping-cart step of the web shop as HTML table markup and computes cart values for
' it. gsGetDetail runs mlRunAction first, then either sends the item to a group or hot-topic
' listing after an add, or picks an address, payment, final, thanks, message or basket renderer by
' the resulting action. The basket helpers read the cart from the XML returned by moLoadXML and
' take the product ID as the first ";"-separated part of each product node's ID text.
' gcGetPaymentValue fills in the customer country and payment type on the shared ASPWebShopItem
' before it looks up the surcharge, so those fields stay changed for later callers.
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data
Imports dorrador.Sys.Xml
Partial Public Class ASPWebShopShoppingCart

#Region "Public Members"


#Region "Public Functions"
	''' <summary>
	''' Returns the Detailpage
	''' </summary>
	''' <param name="oItem">The Webshopitem</param>
	''' <returns>HTML-String</returns>
	''' <remarks></remarks>
	Public Overloads Shared Function gsGetDetail(ByVal oItem As ASPWebShopItem) As String
		' Set when a shipment combo parameter was posted, which skips the whole redirect-after-add
		' check below.
		Dim bGetResult As Boolean
		Dim lAction As Integer
		Dim oP As ASPWebShopFormParam
		Dim oPIgnore As ASPWebShopFormParam
		Dim objFastString As New FastString

		'------------------------------------------------------------------
		lAction = mlRunAction(oItem)

		'------------------------------------------------------------------
		On Error Resume Next
		oP = oItem.colFormParameter(oItem.wfcboShipments)
		If Not oP Is Nothing Then
			bGetResult = True
		End If
		oP = Nothing
		If Not bGetResult Then
			oP = oItem.colFormParameter(oItem.wfShoppingCartAdd)
			' Or evaluates both sides; the check applies when the add button was posted or the
			' item's action is already Add.
			If Not oP Is Nothing Or oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionAdd Then
				oPIgnore = oItem.colFormParameter(oItem.wfIgnoreShoppingCartSwitch)
				If oPIgnore Is Nothing Then
					' When wfProperty22 matches the group after-order mode and no ignore switch
					' was posted, no cart is rendered: the item is pointed at a listing and an
					' empty string is returned.
					If oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfProperty22, 0, False) = gsCStr(ASPWebShopEnum.wfEnumAfterOrderMode.wfAfterOrderModeGroup) Then
						Call ASPShopAction.gSetSearchInfo(oItem)
						' Both branches copy sGroup into sParam; only lType differs, so an empty
						' group leads to the hot-topic view and a set group to that group's
						' product list.
						If oItem.sGroup = "" Then
							oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionHotTopic
							oItem.sParam = oItem.sGroup
						Else
							oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionProducts
							oItem.sParam = oItem.sGroup
						End If
					   Return ""
					End If
				End If
			End If
		End If
		oP = Nothing
		' Restores normal error propagation, so failures in the renderers below are raised.
		On Error GoTo 0

		'------------------------------------------------------------------
		objFastString.bAppend("<TR valign=""Top"">")
		objFastString.bAppend("<TD  Class=""" & oItem.wfStyleDetailShoppingCart & """  width=""100%"">")
		' Posts the current action back with the form so the next request knows which step was
		' shown.
		objFastString.bAppend("<INPUT TYPE=""HIDDEN"" name=""HIDDENCurrentAction"" Value=""" & lAction & """ >")
		Select Case lAction
			' The Basket and OrderNextTime branches both delete the order through gbDeleteOrder
			' before rendering the basket.
			Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionBasket
				Call ASPWebShopProcessOrder.gbDeleteOrder(oItem)
				objFastString.bAppend(msGetBasket(oItem))
			Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionStartOrder
				' StartOrder returns an empty string without even the surrounding row and cell.
				Return ""
			Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionEnterAddress
				' The second argument of sGetAddress is False here and True for AddNewAddress
				' below.
				objFastString.bAppend(ASPWebShopAddress.sGetAddress(oItem, False) & vbCrLf)
			Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionReadTmp
				objFastString.bAppend(ASPWebShopAddress.gsLoadAddress(oItem) & vbCrLf)
			Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPrintPreview
				objFastString.bAppend(ASPWebShopAddress.gsGetDouble(oItem) & vbCrLf)
			Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionEnterDeliveryAddress
				objFastString.bAppend(ASPWebShopAddress.gsLoadAddressDelivery(oItem) & vbCrLf)
			Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionAddNewAddress
				objFastString.bAppend(ASPWebShopAddress.sGetAddress(oItem, True) & vbCrLf)
			Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionEnterPayment
				objFastString.bAppend(ASPWebShopPayment.gsGetPayment(oItem) & vbCrLf)
			Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionFinish
				objFastString.bAppend(ASPWebShopFinal.gsGetFinal(oItem) & vbCrLf)
			Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionThanks
				objFastString.bAppend(ASPWebShopThanks.gsGetThanks(oItem) & vbCrLf)
			Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionShopError
				objFastString.bAppend(msGetMessage(oItem, ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionShopError) & vbCrLf)
			Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionGetPaymentAddin
				objFastString.bAppend(msGetPaymentAddin(oItem) & vbCrLf)
			Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPaymentError
				objFastString.bAppend(msGetMessage(oItem, ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPaymentError) & vbCrLf)
			Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartOrderNextTime
				Call ASPWebShopProcessOrder.gbDeleteOrder(oItem)
				objFastString.bAppend(msGetBasket(oItem))
		End Select
		objFastString.bAppend("</TD>")
		objFastString.bAppend("</TR>")
		Return objFastString.sString

	End Function

	''' <summary>
	''' Returns the text of child node sKey for the cart product whose ID starts with sProductID;
	''' for example an ID text of "42;3" matches sProductID "42". With no match the result is "",
	''' and with several matches the last one wins. It also replaces oItem.colTaxSums with a new
	''' empty Collection.
	''' </summary>
	Friend Shared Function gsCartInfo(ByVal oItem As ASPWebShopItem, ByVal sProductID As String, ByVal sKey As String) As String
		Dim sTmp() As String
		Dim sBack As String = ""
		Dim objXML As New XmlDocument
		Dim objParentNode As XmlNode
		Dim objproducts As XmlNode
		objXML = moLoadXML(oItem)
		' The "//" prefix finds the products root anywhere in the document.
		objproducts = objXML.selectSingleNode("//" & oItem.wfClientValueProductsRoot)
		oItem.colTaxSums = New Collection
		For Each objParentNode In objproducts.selectNodes(oItem.wfClientValueProductsProduct)
			sTmp = Split(msGetText(objParentNode, oItem.wfClientValueProductsProductID), ";")
			If sProductID = sTmp(0) Then sBack = msGetText(objParentNode, sKey)
		Next
		Return sBack
	End Function

	''' <summary>
	''' Builds the nested basket table; bEdit adds the title row, the column header and the action
	''' buttons, while detail and sum rows are written in both modes.
	''' </summary>
	Public Overloads Shared Function gsGetBasketProducts(ByVal oItem As ASPWebShopItem, ByVal bEdit As Boolean) As String
		Dim cOrderValue As Decimal
		Dim objFastString As New FastString
		Dim dtDeliveryDate As Date = Nothing
		Dim sCRLF As String = ""

		'-------------------------------------------------------------
		If oItem.bMail = False Then
			sCRLF = vbCrLf
		End If
		objFastString.bAppend("<TABLE width=""100%"">" & sCRLF)
		' Add the Cart Header if we are in edit mode
		If bEdit Then
			objFastString.bAppend("<!-- BEGIN Überschrift -->" & sCRLF)
			objFastString.bAppend("<TR>" & sCRLF)
			objFastString.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartTitel & """ align=""CENTER"" width=""100%"">" & sCRLF)
			objFastString.bAppend(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfProperty21003, 0, True) & sCRLF)
			objFastString.bAppend("</TD>" & sCRLF)
			objFastString.bAppend("</TR>" & sCRLF)
			objFastString.bAppend("<!-- END Überschrift -->" & sCRLF)
		End If

		objFastString.bAppend("<TR >" & sCRLF)
		objFastString.bAppend("<TD width=""100%"">" & sCRLF)
		objFastString.bAppend("<TABLE " & ASPWebShopLink.gsGetTableStyle(oItem, "Main") & " CELLSPACING=""1"" CELLPADDING=""1"" WIDTH=""100%"">" & sCRLF)

		' Add the Cart Header if we are in edit mode
		If bEdit Then
			objFastString.bAppend("<!-- BEGIN Kopfzeile -->" & sCRLF)
			objFastString.bAppend(msGetBasketProductsHeader(oItem))
			objFastString.bAppend("<!-- END Kopfzeile -->" & sCRLF)
		End If

		' Add the Main Detaildata
		objFastString.bAppend("<!-- BEGIN Produktezeile -->" & vbCrLf)
		' cOrderValue and dtDeliveryDate go to the detail call first and then to the sum and
		' button calls, so any value the detail call writes into them reaches those rows.
		objFastString.bAppend(msGetBasketProductsDetail(oItem, cOrderValue, bEdit, dtDeliveryDate))
		objFastString.bAppend("<!-- END Produktezeile -->" & sCRLF)
		' Add the Summary fields

		objFastString.bAppend("<!-- BEGIN Summenzeilen -->" & vbCrLf)
		objFastString.bAppend(msGetBasketSum(oItem, cOrderValue, bEdit, dtDeliveryDate))
		objFastString.bAppend("<!-- END Summenzeilen -->" & sCRLF)

		' Add the buttons in edit mode
		If bEdit Then
			objFastString.bAppend("<!-- BEGIN Summenzeilen -->" & sCRLF)
			objFastString.bAppend(msGetBasketActionButton(oItem, cOrderValue))
			objFastString.bAppend("<!-- END Summenzeilen -->" & sCRLF)
		End If
		objFastString.bAppend("</TABLE>" & sCRLF)
		objFastString.bAppend("</TD>" & sCRLF)
		objFastString.bAppend("</TR>" & sCRLF)
		objFastString.bAppend("</TABLE>" & sCRLF)

		Return objFastString.sString
	End Function

	Public Overloads Shared Function gsGetBasketProductDetail(ByVal oItem As ASPWebShopItem) As String
		Return gsGetBasketProductDetail(oItem, False)
	End Function

	''' <summary>
	''' Builds a plain-text cart summary of "quantity name" entries separated by "$-1-$", then
	''' "$-2-$" and the formatted total with the currency code appended.
	''' </summary>
	Public Overloads Shared Function gsGetBasketProductDetail(ByVal oItem As ASPWebShopItem, ByVal bForCombo As Boolean) As String
		Dim objXML As XmlDocument
		Dim sID As String
		Dim cPrice As Decimal
		Dim cQuantity As Decimal
		Dim sProductName As String
		Dim sProductMemo As String
		Dim objT As Recordset
		Dim sSQL As String
		Dim cPriceCalc As Decimal
		Dim cPriceUnitFactor As Decimal
		Dim objproducts As XmlNode
		Dim objParentNode As XmlNode
		Dim sMain() As String
		Dim sMainVariant As String
		Dim lMainVariant As Integer

		Dim cSum As Decimal = 0
		Dim objFastString As New FastString()

		' Only the combo form reads wfProperty104; the value is passed to msGetName together with
		' Name1, Name2 and Matchcode.
		If bForCombo Then
			lMainVariant = oItem.oProp.glGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfProperty104, 0, False)
		Else
			lMainVariant = 0
		End If

		objXML = moLoadXML(oItem)
		objproducts = objXML.selectSingleNode("//" & oItem.wfClientValueProductsRoot)
		' Loop for All products
		For Each objParentNode In objproducts.selectNodes(oItem.wfClientValueProductsProduct)
			' A separator is written before every entry except the first, detected by the buffer
			' still being empty.
			If Not objFastString.sString = "" Then
				objFastString.bAppend("$-1-$")
			End If
			sMain = Split(msGetText(objParentNode, oItem.wfClientValueProductsProductID), ";")
			sID = sMain(0)
			' Quantity and price are converted implicitly from the node text to Decimal.
			cQuantity = msGetText(objParentNode, oItem.wfClientValueProductsProductQuantity)
			sProductName = msGetText(objParentNode, oItem.wfClientValueProductsProductName)
			cPrice = msGetText(objParentNode, oItem.wfClientValueProductsProductPrice)
			sProductMemo = msGetText(objParentNode, oItem.wfClientValueProductsProductMemo)
			sMainVariant = msGetText(objParentNode, oItem.wfClientValueProductsProductMainVariant)
			sSQL = "Select p.ProductNumber, p.Name1, p.Name2, p.Matchcode, p.PriceUnit From tdProducts as p WHERE p.ProductID = $1$"
			' The ID passes through glCInt and back to a string before it replaces the $1$
			' placeholder.
			sSQL = Replace(sSQL, "$1$", CStr(glCInt(sID)), True)
			objT = grsGetDBRecordsetDirect(oItem.oClientInfo, sSQL)
			' The price applies per PriceUnit items; a zero unit is treated as 1 so the division
			' below cannot fail.
			cPriceUnitFactor = objT.Fields("PriceUnit").cValue
			If cPriceUnitFactor = 0 Then
				cPriceUnitFactor = 1
			End If
			' Example: quantity 50 at price 12.00 with PriceUnit 100 gives 50 * 12.00 / 100 = 6.00
			' added to cSum.
			cPriceCalc = (cQuantity * cPrice) / cPriceUnitFactor
			cSum = cSum + cPriceCalc
			objFastString.bAppend(gsCStr(cQuantity))
			sProductName = msGetName(objT.Fields("Name1").sValue, objT.Fields("Name2").sValue, objT.Fields("Matchcode").sValue, lMainVariant)
			objFastString.bAppend(" " & sProductName)
			objT.MoveNext()
		Next
		objT = Nothing
		objFastString.bAppend("$-2-$")
		' The total is formatted with the item's currency and decimal count, then the currency
		' code follows after a space.
		objFastString.bAppend(" " & dorrador.Sys.Main.Currencies.gsCurrFormat(oItem.oClientInfo, cSum, oItem.sCurr, oItem.lCurrDecimals) & " " & oItem.sCurr)
		Return objFastString.sString
	End Function

	''' <summary>
	'''     Gets The paymentvalue
	''' </summary>
	''' <param name="oItem">The Webshopitem</param>
	''' <param name="cAmount">The value of the order</param>
	''' <returns>Currency</returns>
	''' <remarks></remarks>
	Public Shared Function gcGetPaymentValue(ByVal oItem As ASPWebShopItem, ByVal cAmount As Decimal) As Decimal
		' Resolves the customer country in three steps: the customer record, then the country with
		' Webshopdefault=-1, then the first country by CountryDesc. It then refreshes the payment
		' info and, when no payment type is set and wfProperty77 reads "-1", saves the first
		' condition from gsGetCondition as the type. The price comes from
		' tdPaymentConditionCountries for that country and condition; with no row or no country
		' the result is 0.
		Dim cReturn As Decimal
		Dim objT As Recordset
		Dim sPaymentCondition As String
		Dim sPaymentConditions() As String

		'---------------------------------------------------------------
		If oItem.sCustomerCountry = "" Then
			' A new address info replaces any existing one and is read with bShipping False.
			oItem.oAddressInfo = New ASPWebShopAddressInfo()
			oItem.oAddressInfo.bShipping = False
			oItem.oAddressInfo.gReadCustomer(oItem)
			oItem.sCustomerCountry = oItem.oAddressInfo.sCountry
		End If
		If oItem.sCustomerCountry = "" Then
			oItem.sCustomerCountry = gsGetDBValue(oItem.oClientInfo, "CountryID", "tdCountries", "Webshopdefault=-1")
		End If

		' If still no country is found take the firt in List
		If oItem.sCustomerCountry = "" Then
			' The ORDER BY inside the table argument makes the first country by description the
			' fallback.
			oItem.sCustomerCountry = gsGetDBValue(oItem.oClientInfo, "CountryID", "tdCountries order by CountryDesc")
		End If

		If oItem.oPaymentInfo Is Nothing Then
			oItem.oPaymentInfo = New ASPWebShopPaymentInfo()
		End If
		' Read on every call, even when oPaymentInfo already existed.
		oItem.oPaymentInfo.gReadCustomer(oItem)

		If oItem.oPaymentInfo.sPaymentType = "" And oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfProperty77, 0, False) = "-1" Then
			sPaymentCondition = ASPWebShopPayCondition.gsGetCondition(oItem)
			sPaymentConditions = Split(sPaymentCondition, ";")
			' Only the part before the first ";" of the condition string is kept as the payment
			' type.
			oItem.oPaymentInfo.sPaymentType = sPaymentConditions(0)
			oItem.oPaymentInfo.gSavePayment(oItem)
		End If

		' If if a country has been selected
		If oItem.sCustomerCountry <> "" Then
			objT = grsGetDBRecordset(oItem.oClientInfo, "*", "tdPaymentConditionCountries", "CountryID=" & gsStr2Sql(oItem.sCustomerCountry) & " AND ConditionID=" & glCInt(oItem.oPaymentInfo.sPaymentType))

			If Not objT.EOF Then
				cReturn = objT.Item("Price").cValue
				' If the return value is not 0 then check the tax specification
				If cReturn <> 0 Then
					' A zero price leaves bPaymentNet unchanged; otherwise it is the negation of
					' the row's PriceType flag.
					oItem.bPaymentNet = Not objT.Item("PriceType").bValue
				End If
			End If
		End If

		Return cReturn

	End Function

	''' <summary>
	'''     Gets The Shippingvalue
	''' </summary>
	''' <param name="oItem">The Webshopitem</param>
	''' <param name="cAmount">The value of the order</param>
	''' <returns>Currency</returns>
	''' <remarks></remarks>
	Public Shared Function gcGetShippingValue(ByVal oItem As ASPWebShopItem, ByVal cAmount As Decimal) As Decimal
		' Forwards to the three-argument overload with a local Decimal whose value is dropped
		' after the call, so callers get only the shipping value.
		Dim sTemp As Decimal = 0
		Return gcGetShippingValue(oItem, cAmount, sTemp)
	End Function
#End Region

#End Region


#Region "Private Properties"
#End Region

#Region "Private Functions"

#End Region

End Class
