' Builds the HTML summary rows that close a webshop shopping cart: an optional shipping row, an
' optional payment-condition row, the subtotal, one row per tax rate and the grand total.
' Everything is read from and written back to the shared ASPWebShopItem. Shipping and payment
' taxes go into its colTaxSums through mAddTaxEntry before any row is counted or written. The
' caller's running sum is passed by reference and grows by the shipping and payment amounts, so
' the caller sees the final subtotal. Editable output uses self-submitting combo boxes, and
' read-only output shows plain descriptions.
#Region "Imports"

Imports dorrador.Sys.Data.Classic
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools
Imports dorrador.Sys.IO
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.FrontendApp
Imports dorrador.Sys.FrontendSystem
Imports dorrador.FrontendSystem.AspTools
Imports dorrador.BusinessLogic.SalesOrders
Imports dorrador.BusinessLogic.Prices
Imports dorrador.BusinessLogic.General
Imports dorrador.BusinessLogic.Products
Imports dorrador.FrontendApp.ERPFrontend
Imports dorrador.BusinessLogic.Stock


Imports dorrador.Sys.FrontendApp.AddIns


#End Region

Partial Public Class ASPWebShopShoppingCart

#Region "Declarations"

#End Region

#Region "Methods - Private"

#Region "msGetBasketSum"
	''' <summary>
	''' cSum enters as the item subtotal and leaves including shipping and payment. bEdit chooses
	''' combo boxes over plain text. dtFirstDeliveryDate dates the tax key lookups, and Nothing
	''' means today.
	''' </summary>
	Private Shared Function msGetBasketSum(ByVal oItem As ASPWebShopItem,
									 ByRef cSum As Decimal,
									 ByVal bEdit As Boolean,
									 ByVal dtFirstDeliveryDate As Date) As String
		Dim vsLangParts() As String
		Dim csAdd As String
		Dim cPosSum As Decimal
		Dim cManPosSum As Decimal
		Dim sHTML As New FastString
		Dim bCBoxEdit As Boolean
		Dim bCBoxAttach As Boolean
		Dim cShippingValue As Decimal
		Dim cPaymentValue As Decimal
		' These 0/1 flags widen every label cell's colspan by the cart's optional edit and
		' attachment columns.
		Dim iEditExists As Integer
		Dim iAttachmentExists As Integer
		Dim lManPosProduct As Integer
		Dim iNumbers As Integer
		Dim lManPosTaxGroup As Integer
		Dim lManPosTaxKey As Integer
		Dim oTax As ASPWebShopTax
		Dim rsTemp As Recordset
		Dim sDescr As String
		Dim sCBoxText As String
		Dim sCBoxEditValue As String
		Dim sCBoxEditPaymentVal As String
		Dim sShipment As String
		Dim sLineBreak As String
		Dim sNewValue As String
		Dim sPayment As String
		Dim sPaymentTypeTranslated As String = ""
		Dim sCBoxExcludeFromSplit As String = ""

		sShipment = ""
		sLineBreak = ""
		sCBoxEditValue = ""
		sCBoxEditPaymentVal = ""
		sCBoxText = ""

		' The value "-1" switches on the payment row, its tax posting and its share of the
		' rowspan.
		sCBoxEditPaymentVal = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfWebShopShowCBoxPaymentType)
		bCBoxEdit = gbCBool(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfWebShopCBoxEditEnabled))
		If bCBoxEdit Then
			iEditExists = 1
		Else
			iEditExists = 0
		End If
		bCBoxAttach = gbCBool(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfWebShopShowCBoxAttachments))
		If bCBoxAttach Then
			' A non-empty setting is used as an extra SQL condition on tdCustomers. If the current
			' customer matches it, the attachment column is treated as absent.
			sCBoxExcludeFromSplit = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfWebShopCBoxExcludeFromSplit)
			If sCBoxExcludeFromSplit <> "" Then
				If gbDBExists(oItem.oClientInfo, "CustomerID", "tdCustomers", "CustomerID=" & oItem.lCustomerID & " AND " & sCBoxExcludeFromSplit, wfEnumDataSources.wfDataSourceData) Then
					bCBoxAttach = False
				End If
			End If
		End If
		If bCBoxAttach Then
			iAttachmentExists = 1
		Else
			iAttachmentExists = 0
		End If

		' Mail output gets no CRLF between tags. Other output gets one after each tag so the page
		' source stays readable.
		If Not oItem.bMail Then sLineBreak = vbCrLf
		' The two texts are joined with ";" and split so they can be translated in one call. Index
		' 0 is the gross label and index 1 the net label. Neither text may contain a ";" or the
		' indexes shift.
		sCBoxText = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfWebShopSumshoppingCartText, , True)
		sCBoxText &= ";" & oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfWebShopPaymentTextAfterSum, , True)

		vsLangParts = Split(sCBoxText, ";")
		gbTranslateUserLanguageArray(oItem.oClientInfo, vsLangParts, oItem.sLanguage)

		csAdd = gsTranslateUserLanguage(oItem.oClientInfo, oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfWebShopShoppingCartText, , False), oItem.sLanguage)

		'Calculate Shipping-Cost
		'----------------------------------------
		sShipment = ASPWebshopShipment.gsGetShipment(oItem)

		If sShipment <> "" Then
			' When no shipment type is chosen yet, the first condition in description order
			' becomes the default. It is stored as a client value so later requests reuse it.
			If oItem.sShipmentType = "" Then
				rsTemp = grsGetDBRecordset(oItem.oClientInfo,
											"tdShipmentConditions.ShipmentCondName",
											"tdWebshopShipment inner join tdShipmentConditions on tdWebshopShipment.ShipmentCondName = tdShipmentConditions.ShipmentCondName",
											"", "",
											"tdShipmentConditions.ShipmentCondDesc",
											wfEnumDataSources.wfDataSourceData)

				If Not rsTemp.EOF Then
					oItem.sShipmentType = rsTemp("ShipmentCondName").sValue
					gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueShipmentType, oItem.sShipmentType)
				End If
			End If

			' Editable (select box) or readonly
			If bEdit Then

				' Choosing another shipment submits the form, so the sums are recalculated on the
				' next request.
				csAdd &= "&nbsp;" & AspCombo.gsWriteDataCombo(oItem.oClientInfo,
																oItem.wfcboShipments,
																"WebshopShipment",
																" onchange=""this.form.submit();"" ",
																"",
																oItem.gsConvertInputValue(oItem.sShipmentType),
																False)
			Else
				sDescr = gsGetDBValue(oItem.oClientInfo, "ShipmentCondDesc",
									"tdShipmentConditions", "ShipmentCondName=" & DataTools.gsStr2Sql(oItem.sShipmentType),
									"", wfEnumDataSources.wfDataSourceData)

				csAdd &= "&nbsp;" & sDescr
			End If
		End If

		cShippingValue = gcGetShippingValue(oItem, cSum, cPosSum)

		' With no shipping amount and no shipment text, clearing csAdd removes the shipping row,
		' its rowspan slot and its tax posting together.
		If cShippingValue = 0 And sShipment = "" Then
			csAdd = ""
		End If

		' Post additional taxes
		If csAdd <> "" Then
			' When cPosSum is still zero after the shipping calculation, shipping is taxed like
			' the manual-position product. Its tax key is dated by the first delivery date, or
			' today if there is none. Otherwise mTaxDiscount handles cPosSum.
			If cPosSum = 0 Then
				lManPosProduct = glGetGeneralProperty(oItem.oClientInfo, "Sales_ManualPosProduct", 1, 0, 0)
				lManPosTaxGroup = glGetTaxGroup(oItem.oClientInfo, True, lManPosProduct, oItem.lCustomerTax, oItem.sCustomerTaxEUCountry, -1)
				If dtFirstDeliveryDate = Nothing Then
					lManPosTaxKey = glGetTaxKey(oItem.oClientInfo, lManPosTaxGroup, oItem.sCustomerTaxEUCountry, Date.Today)
				Else
					lManPosTaxKey = glGetTaxKey(oItem.oClientInfo, lManPosTaxGroup, oItem.sCustomerTaxEUCountry, dtFirstDeliveryDate)
				End If
				cManPosSum = gcGetTaxValue2(oItem.oClientInfo, lManPosTaxKey, cShippingValue, oItem.bShipmentNet)

				' The shipping amount is converted to the cart's net or gross mode. For example,
				' if shipping is net 10.00, the tax is 1.90 and the cart is gross, it is shown as
				' 11.90. The reverse case turns 11.90 into 10.00.
				If oItem.bShipmentNet <> oItem.bNet Then
					If oItem.bShipmentNet Then
						cShippingValue += cManPosSum
					Else
						cShippingValue -= cManPosSum
					End If
				End If

				mAddTaxEntry(oItem, lManPosTaxKey, cManPosSum, cShippingValue)
			Else
				mTaxDiscount(oItem, cPosSum)
			End If
		End If

		' TAX from payment condition
		cPaymentValue = gcGetPaymentValue(oItem, cSum)

		' Edit mode shows a self-submitting list of payment conditions. Otherwise the description
		' of the chosen condition is looked up by its integer ID.
		If sCBoxEditPaymentVal = "-1" Then
			If bEdit Then
				sPayment = ASPWebShopPayCondition.gsGetCondition(oItem, sPaymentTypeTranslated)
				sCBoxEditValue &= "&nbsp;" & AspCombo.gsWriteListCombo(oItem.oClientInfo, oItem.wfcboPayments,
																			 sPayment,
																			 sPaymentTypeTranslated,
																			 " onchange=""this.form.submit();"" ", oItem.gsConvertInputValue(oItem.oPaymentInfo.sPaymentType), ";")
			Else

				sPaymentTypeTranslated = gsGetDBValue(oItem.oClientInfo, "ConditionDesc",
														"tdPaymentConditions", "ConditionID=" & glCInt(oItem.oPaymentInfo.sPaymentType),
														"", wfEnumDataSources.wfDataSourceData)
				sCBoxEditValue &= "&nbsp;" & sPaymentTypeTranslated
			End If
		End If
		' Payment is taxed the same way as shipping, with its own net flag. This runs even when
		' the payment value is zero, and the cPrice filter further down then decides whether the
		' entry is shown.
		If sCBoxEditPaymentVal = "-1" Then
			lManPosProduct = glGetGeneralProperty(oItem.oClientInfo, "Sales_ManualPosProduct", 1, 0, 0)
			lManPosTaxGroup = glGetTaxGroup(oItem.oClientInfo, True, lManPosProduct, oItem.lCustomerTax, oItem.sCustomerTaxEUCountry, -1)
			If dtFirstDeliveryDate = Nothing Then
				lManPosTaxKey = glGetTaxKey(oItem.oClientInfo, lManPosTaxGroup, oItem.sCustomerTaxEUCountry, Date.Today)
			Else
				lManPosTaxKey = glGetTaxKey(oItem.oClientInfo, lManPosTaxGroup, oItem.sCustomerTaxEUCountry, dtFirstDeliveryDate)
			End If
			cManPosSum = gcGetTaxValue2(oItem.oClientInfo, lManPosTaxKey, cPaymentValue, oItem.bPaymentNet)
			If oItem.bPaymentNet <> oItem.bNet Then
				If oItem.bPaymentNet Then
					cPaymentValue += cManPosSum
				Else
					cPaymentValue -= cManPosSum
				End If
			End If

			mAddTaxEntry(oItem, lManPosTaxKey, cManPosSum, cPaymentValue)
		End If

		' The base of 2 covers the sum row and the grand-total row. One row is added per tax
		' entry with a non-zero price, plus shipping and payment when shown. The value is the
		' rowspan of the info cell on the left.
		iNumbers = 2
		' This count must match the rows written later. Tax rows use the same cPrice <> 0 test as
		' the output loop, and the shipping and payment rows use the same conditions as their
		' output blocks.
		For Each oTax In oItem.colTaxSums
			If oTax.cPrice <> 0 Then iNumbers += 1
		Next

		If csAdd <> "" Then
			iNumbers += 1
		End If
		If sCBoxEditPaymentVal = "-1" Then
			iNumbers += 1
		End If

		sHTML.bAppend("<TR>" & sLineBreak)
		' The info cell spans three columns and all summary rows. Only edit mode fills it with the
		' three shipment texts.
		sHTML.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartInfoText & """ rowspan=""" & iNumbers & """ colspan=""" & 3 & """ width=""50%"">" & sLineBreak)

		If bEdit Then
			sHTML.bAppend(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfWebShopShipmentText1, , True) & "<BR/>" & sLineBreak)
			sHTML.bAppend(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfWebShopShipmentText2, , True) & "<BR/>" & sLineBreak)
			sHTML.bAppend(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfWebShopShipmentText3, , True) & "<BR/>" & sLineBreak)
		End If

		sHTML.bAppend("</TD>" & sLineBreak)

		If csAdd <> "" Then
			' With both optional columns on, the label spans 2 + 1 + 1 = 4 columns.
			sHTML.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartSum & """ align=""right"" colspan=""" & 2 + iEditExists + iAttachmentExists & """ width=""30%"">" & sLineBreak)
			sHTML.bAppend(csAdd & sLineBreak)

			' In plain-text mail a colon separates the label from the amount.
			If oItem.bMail And oItem.bTextOnly Then sHTML.bAppend(":&nbsp;")

			sHTML.bAppend("</TD>" & sLineBreak)
			sHTML.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartSum & """ align=right width=""10%"">" & sLineBreak)
			sHTML.bAppend("<NOBR>")
			sHTML.bAppend(gsCurrFormat(oItem.oClientInfo, cShippingValue, oItem.sCurr, oItem.lCurrDecimals) & " " & oItem.sCurr & vbCrLf)
			sHTML.bAppend("</NOBR>")
			' cSum is updated only when the shipping row is written.
			cSum += cShippingValue
			sHTML.bAppend("</TD>" & sLineBreak)
			' This opens the next row. Without a shipping row, the following cells share the first
			' row with the info cell.
			sHTML.bAppend("<TR >" & sLineBreak)
		End If

		If sCBoxEditPaymentVal = "-1" Then
			sHTML.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartSum & """ align=""right"" colspan=""" & 2 + iEditExists + iAttachmentExists & """ width=""30%"">" & sLineBreak)
			sHTML.bAppend(sCBoxEditValue)
			sHTML.bAppend("</TD>" & sLineBreak)
			sHTML.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartSum & """ align=right width=""10%"">" & sLineBreak)
			sHTML.bAppend("<NOBR>")
			sHTML.bAppend(gsCurrFormat(oItem.oClientInfo, cPaymentValue, oItem.sCurr, oItem.lCurrDecimals) & " " & oItem.sCurr & vbCrLf)
			sHTML.bAppend("</NOBR>")
			' The payment amount also enters cSum, so the subtotal below includes it.
			cSum += cPaymentValue
			sHTML.bAppend("</TD>" & sLineBreak)
			sHTML.bAppend("</TR>" & sLineBreak)
			sHTML.bAppend("<TR >" & sLineBreak)
		End If

		' SUM-Row
		sHTML.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartSum & """ align=""right"" colspan=""" & 2 + iEditExists + iAttachmentExists & """ width=""30%"">" & sLineBreak)
		sHTML.bAppend("<B>" & oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfWebShopShoppingCartInfoText, , True) & "</B>" & sLineBreak)
		If oItem.bTextOnly Then sHTML.bAppend(": ")

		sHTML.bAppend("</TD>" & sLineBreak)

		sHTML.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartSum & """ align=right width=""10%"">" & sLineBreak)
		sHTML.bAppend("<NOBR>")
		' The subtotal already contains shipping and payment because of the additions above.
		sHTML.bAppend("<B>" & gsCurrFormat(oItem.oClientInfo, cSum, oItem.sCurr, oItem.lCurrDecimals) & " " & oItem.sCurr & "</B>" & vbCrLf)
		sHTML.bAppend("</NOBR>")
		sHTML.bAppend("</TD>" & sLineBreak)

		If csAdd <> "" Then sHTML.bAppend("</TR>" & sLineBreak)

		Dim dTaxValue As Decimal = 0
		Dim dTaxSumLines As Decimal = 0

		For Each oTax In oItem.colTaxSums
			If oTax.cPrice <> 0 Then
				sHTML.bAppend("<TR >" & sLineBreak)
				sHTML.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartSum & """ align=""right"" colspan=""" & 2 + iEditExists + iAttachmentExists & """ width=""30%"">" & sLineBreak)
				' In gross mode the base shown is price minus tax; for example, 119 with 19 tax
				' gives 100. In net mode the price is already the base, and each tax is collected
				' for the grand total.
				If Not oItem.bNet Then
					sNewValue = vsLangParts(0)
					dTaxValue = oTax.cPrice - oTax.cTax
				Else
					sNewValue = vsLangParts(1)
					dTaxSumLines = dTaxSumLines + oTax.cTax
					dTaxValue = oTax.cPrice
				End If
				If oItem.bTextOnly Then
					' Plain-text output uses a fixed template. HTML output uses the configured tax
					' text. Both may hold the placeholders replaced below.
					sNewValue = sNewValue & gsTranslateUserLanguage(oItem.oClientInfo, " MwSt. $1$%: ", oItem.sLanguage) & sLineBreak
				Else
					sCBoxText = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfWebShopTaxTextAfterSum, , True)
					sNewValue = sNewValue & gsTranslateUserLanguage(oItem.oClientInfo, " " & sCBoxText, oItem.sLanguage) & sLineBreak
				End If
				' $1$ becomes the tax rate read from tdTaxKeys for the entry's key, $2$ the
				' formatted base and $3$ the currency.
				sNewValue = Replace(sNewValue, "$1$", gsGetDBValue(oItem.oClientInfo, "TaxRate", "tdTaxKeys", "TaxKey=" & oTax.lTaxKey, "", wfEnumDataSources.wfDataSourceData), True)
				sNewValue = Replace(sNewValue, "$2$", gsCurrFormat(oItem.oClientInfo, dTaxValue, oItem.sCurr, oItem.lCurrDecimals), True)
				sNewValue = Replace(sNewValue, "$3$", oItem.sCurr, True)
				sHTML.bAppend(sNewValue)
				sHTML.bAppend("</TD>" & sLineBreak)
				sHTML.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartSum & """ align=""right"" width=""10%"">" & sLineBreak)
				sHTML.bAppend("<NOBR>")
				' The amount column shows the tax itself, not the base.
				sHTML.bAppend(gsCurrFormat(oItem.oClientInfo, oTax.cTax, oItem.sCurr, oItem.lCurrDecimals) & " " & oItem.sCurr & vbCrLf)
				sHTML.bAppend("</NOBR>")
				sHTML.bAppend("</TD>" & sLineBreak)
				sHTML.bAppend("</TR>" & sLineBreak)
			End If
		Next

		sHTML.bAppend("<TR >" & sLineBreak)
		sHTML.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartSum & """ align=""right"" colspan=""" & 2 + iEditExists + iAttachmentExists & """ width=""30%"">" & sLineBreak)
		sHTML.bAppend("<B>" & oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfWebShopTotalSumText, , True) & "</B>" & sLineBreak)
		If oItem.bTextOnly Then sHTML.bAppend(": ")

		sHTML.bAppend("</TD>" & sLineBreak)

		sHTML.bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartSum & """ align=""right"" width=""10%"">" & sLineBreak)
		sHTML.bAppend("<NOBR>")
		' In net mode the collected taxes are added; for example, a subtotal of 100 with 19 tax
		' gives 119. In gross mode dTaxSumLines stays zero, because the taxes are already inside
		' cSum.
		sHTML.bAppend("<B>" & gsCurrFormat(oItem.oClientInfo, cSum + dTaxSumLines, oItem.sCurr, oItem.lCurrDecimals) & " " & oItem.sCurr & "</B>" & vbCrLf)
		sHTML.bAppend("</NOBR>")
		sHTML.bAppend("</TD>" & sLineBreak)
		sHTML.bAppend("</TR>" & sLineBreak)

		msGetBasketSum = sHTML.sString

	End Function
#End Region

#End Region

End Class
