' Computes the shipping charge for a webshop basket and renders two HTML fragments for the cart
' page: a notice box and the basket product list. gcGetShippingValue first picks a destination
' country through a chain of fallbacks. It then takes a fixed price from the
' country/shipment-condition price table, and uses the five-tier shop properties only when that
' table gives no nonzero price. The result is converted into the customer's currency. Along the
' way it writes the address info, customer country and net/gross flag back onto the shared
' ASPWebShopItem, so callers see those changes.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Main
Imports dorrador.Businesstasks.Base.SalesPrices

Imports dorrador.Businesstasks.Sales.SalesOrders
Imports dorrador.Businesstasks.Base.General
Imports dorrador.BusinessTasks.Base.ProductUnits

Imports dorrador.Sys.Attributes

Imports dorrador.Sys.Tools
Imports dorrador.Sys.File

Imports dorrador.IProcessComponents.iWebshopAddIns

Partial Public Class ASPWebShopShoppingCart

    ''' <summary>
    ''' Returns the shipping charge, in the customer's currency when one is set. cAmount is the
    ''' basket value that the tiers compare against and that percentages apply to. cDiscount
    ''' receives the chosen percentage only in the percentage and weight modes and is left untouched
    ''' otherwise. A negative result means a percentage reduction rather than a charge.
    ''' </summary>
    Public Shared Function gcGetShippingValue(ByVal oItem As ASPWebShopItem, ByVal cAmount As Decimal, ByRef cDiscount As Decimal) As Decimal

        ' bByValue stays True unless the country price table supplies a nonzero price; it gates
        ' the property-driven tier rules below.
        Dim bByValue As Boolean = True
        Dim sShipmentCountry As String = ""
        Dim cPrice As Decimal
        Dim cDiff As Decimal
        ' Each read replaces oItem.oAddressInfo with a fresh object, so the last address read
        ' stays attached to the item after the call; bShipping=True requests the delivery address.
        oItem.oAddressInfo = New ASPWebShopAddressInfo
        oItem.oAddressInfo.bShipping = True
        oItem.oAddressInfo.gReadCustomer(oItem)

        If oItem.oAddressInfo.sCountry <> "" Then sShipmentCountry = oItem.oAddressInfo.sCountry

        ' When the delivery address has no country, the delivery address is read a second time
        ' with identical settings before falling back further.
        If sShipmentCountry = "" Then
            oItem.oAddressInfo = New ASPWebShopAddressInfo
            oItem.oAddressInfo.bShipping = True
            oItem.oAddressInfo.gReadCustomer(oItem)
            sShipmentCountry = oItem.oAddressInfo.sCountry
        End If

        ' Fallback chain for the country: the cached sCustomerCountry, then the billing address
        ' (bShipping=False), then the country flagged Webshopdefault=-1, then the first country by
        ' description. The result is cached in oItem.sCustomerCountry, so later calls skip these
        ' lookups once it is filled.
        If sShipmentCountry = "" Then
            If oItem.sCustomerCountry = "" Then
                oItem.oAddressInfo = New ASPWebShopAddressInfo
                oItem.oAddressInfo.bShipping = False
                oItem.oAddressInfo.gReadCustomer(oItem)
                oItem.sCustomerCountry = oItem.oAddressInfo.sCountry
            End If
            If oItem.sCustomerCountry = "" Then
                oItem.sCustomerCountry = gsGetDBValue(oItem.oClientInfo, "CountryID", "tdCountries", "Webshopdefault=-1")
            End If
            If oItem.sCustomerCountry = "" Then
                oItem.sCustomerCountry = gsGetDBValue(oItem.oClientInfo, "CountryID", "tdCountries order by CountryDesc")
            End If
            sShipmentCountry = oItem.sCustomerCountry
        End If


        ' Looks up a fixed price for the pair of country and oItem.sShipmentType; the inner join
        ' limits it to countries assigned to that shipment condition. Only the first row is read.
        Dim rs As Recordset = grsGetDBRecordset(oItem.oClientInfo, "PriceType,Price", "tdShipmentCountryPrices INNER JOIN tdShipmentCountries on " &
                                                    "	 tdShipmentCountries.ShipmentCondName = tdShipmentCountryPrices.ShipmentCondName	 AND " &
                                                    "	tdShipmentCountries.CountryID = tdShipmentCountryPrices.CountryID",
                                                "tdShipmentCountryPrices.CountryID=" & gsStr2Sql(sShipmentCountry) & " AND tdShipmentCountryPrices.ShipmentCondName=" & gsStr2Sql(oItem.sShipmentType))
        If Not rs.EOF Then
            cPrice = rs("Price").cValue
            ' A zero price counts as no entry and leaves the tier rules in charge. PriceType true
            ' marks a gross price, so bShipmentNet is set to its negation.
            If cPrice <> 0 Then
                oItem.bShipmentNet = Not rs("PriceType").bValue
                bByValue = False
            End If
        End If


        If bByValue Then
            ' lType selects the tier mode: 0 is a fixed price by basket amount, 1 a percentage by
            ' basket amount, 2 a percentage chosen by total weight. Any other value leaves cPrice
            ' at zero or at the zero price read from the table.
            Dim lType As Integer = oItem.oProp.glGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.lClientShippingCostsType)
            Dim cPrice4 As Decimal, cPrice3 As Decimal, cPrice2 As Decimal, cPrice1 As Decimal, cPrice0 As Decimal
            Dim cBorder4 As Decimal, cBorder3 As Decimal, cBorder2 As Decimal, cBorder1 As Decimal, cBorder0 As Decimal
            Dim cPercent As Decimal
            Dim cSumWeight As Decimal

            cPrice0 = 0
            cPrice1 = 0
            cPrice2 = 0
            cPrice3 = 0
            cPrice4 = 0

            cBorder0 = 0
            cBorder1 = 0
            cBorder2 = 0
            cBorder3 = 0
            cBorder4 = 0


            ' Each tier price and border comes from a shop property; a value gcCCur cannot convert
            ' becomes -1, which marks that tier as unused below, so a configured border of -1 is
            ' ignored as well.
            Try
                cPrice0 = gcCCur(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.lClientShippingCostsPrice0))
            Catch ex As Exception
                cPrice0 = -1
            End Try
            Try
                cPrice1 = gcCCur(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.lClientShippingCostsPrice1))
            Catch ex As Exception
                cPrice1 = -1
            End Try
            Try
                cPrice2 = gcCCur(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.lClientShippingCostsPrice2))
            Catch ex As Exception
                cPrice2 = -1
            End Try
            Try
                cPrice3 = gcCCur(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.lClientShippingCostsPrice3))
            Catch ex As Exception
                cPrice3 = -1
            End Try
            Try
                cPrice4 = gcCCur(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.lClientShippingCostsPrice4))
            Catch ex As Exception
                cPrice4 = -1
            End Try
            Try
                cBorder0 = gcCCur(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.lClientShippingCostsBorder0))
            Catch ex As Exception
                cBorder0 = -1
            End Try
            Try
                cBorder1 = gcCCur(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.lClientShippingCostsBorder1))
            Catch ex As Exception
                cBorder1 = -1
            End Try
            Try
                cBorder2 = gcCCur(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.lClientShippingCostsBorder2))
            Catch ex As Exception
                cBorder2 = -1
            End Try
            Try
                cBorder3 = gcCCur(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.lClientShippingCostsBorder3))
            Catch ex As Exception
                cBorder3 = -1
            End Try
            Try
                cBorder4 = gcCCur(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.lClientShippingCostsBorder4))
            Catch ex As Exception
                cBorder4 = -1
            End Try


            ' Among tiers whose border is not above the amount, the border closest to the amount
            ' wins, i.e. the highest border reached. cDiff holds the signed gap of the current
            ' winner, and "Or cPrice = 0" admits the first qualifying tier and also lets a later
            ' tier replace a winner priced at zero. Example: amount 120, borders 0/50/100/200 with
            ' prices 5/4/3/0 gives 5 (gap 120), then 4 (gap 70), then 3 (gap 20); 200 exceeds 120
            ' and is skipped, so the result is 3.
            Select Case lType
                Case 0
                    If cBorder0 <> -1 Then
                        If cBorder0 <= cAmount Then
                            cPrice = cPrice0
                            cDiff = cBorder0 - cAmount
                        End If
                    End If

                    If cBorder1 <> -1 Then
                        If cBorder1 <= cAmount Then
                            ' If an earlier border equals the amount, cDiff is 0 and no later tier
                            ' can beat it unless the chosen price is 0.
                            If Abs(cBorder1 - cAmount) < Abs(cDiff) Or cPrice = 0 Then
                                cPrice = cPrice1
                                cDiff = cBorder1 - cAmount
                            End If
                        End If
                    End If

                    If cBorder2 <> -1 Then
                        If cBorder2 <= cAmount Then
                            If Abs(cBorder2 - cAmount) < Abs(cDiff) Or cPrice = 0 Then
                                cPrice = cPrice2
                                cDiff = cBorder2 - cAmount
                            End If
                        End If
                    End If

                    If cBorder3 <> -1 Then
                        If cBorder3 <= cAmount Then
                            If Abs(cBorder3 - cAmount) < Abs(cDiff) Or cPrice = 0 Then
                                cPrice = cPrice3
                                cDiff = cBorder3 - cAmount
                            End If
                        End If
                    End If

                    If cBorder4 <> -1 Then
                        If cBorder4 <= cAmount Then
                            If Abs(cBorder4 - cAmount) < Abs(cDiff) Or cPrice = 0 Then
                                cPrice = cPrice4
                                cDiff = cBorder4 - cAmount
                            End If
                        End If
                    End If
                ' Same selection as mode 0, but the tier value is read as a percentage.
                Case 1
                    If cBorder0 <> -1 Then
                        If cBorder0 <= cAmount Then
                            cPercent = cPrice0
                            cDiff = cBorder0 - cAmount
                        End If
                    End If

                    If cBorder1 <> -1 Then
                        If cBorder1 <= cAmount Then
                            If Abs(cBorder1 - cAmount) < Abs(cDiff) Or cPercent = 0 Then
                                cPercent = cPrice1
                                cDiff = cBorder1 - cAmount
                            End If
                        End If
                    End If

                    If cBorder2 <> -1 Then
                        If cBorder2 <= cAmount Then
                            If Abs(cBorder2 - cAmount) < Abs(cDiff) Or cPercent = 0 Then
                                cPercent = cPrice2
                                cDiff = cBorder2 - cAmount
                            End If
                        End If
                    End If

                    If cBorder3 <> -1 Then
                        If cBorder3 <= cAmount Then
                            If Abs(cBorder3 - cAmount) < Abs(cDiff) Or cPercent = 0 Then
                                cPercent = cPrice3
                                cDiff = cBorder3 - cAmount
                            End If
                        End If
                    End If

                    If cBorder4 <> -1 Then
                        If cBorder4 <= cAmount Then
                            If Abs(cBorder4 - cAmount) < Abs(cDiff) Or cPercent = 0 Then
                                cPercent = cPrice4
                                cDiff = cBorder4 - cAmount
                            End If
                        End If
                    End If
                    cDiscount = cPercent
                    ' The percentage becomes a negative amount: 2 percent of 150 gives -3.
                    cPrice = -1 * (cPercent / 100) * cAmount
                Case 2

                    ' Weight mode reads the basket XML and totals quantity times product weight in
                    ' kilograms; the borders are then compared against that total instead of the
                    ' amount.
                    Dim xmlbasket As XmlDocument = moLoadXML(oItem)
                    Dim obasket As XmlNode = xmlbasket.selectSingleNode("//" & oItem.wfClientValueProductsRoot)
                    Dim cCount As Decimal, sID() As String, lProductID As Integer

                    For Each ocurrent As XmlNode In obasket.selectNodes(oItem.wfClientValueProductsProduct)
                        cCount = gcCCur(msGetText(ocurrent, oItem.wfClientValueProductsProductQuantity))
                        ' The product ID text may hold several semicolon-separated parts, and only
                        ' the first is used as ProductID for the weight lookup.
                        sID = Split(msGetText(ocurrent, oItem.wfClientValueProductsProductID), ";")
                        lProductID = glCInt(sID(0))
                        With grsGetDBRecordset(oItem.oClientInfo,
                                               "ProductWeight,WeightUnit",
                                               "tdProducts",
                                               "ProductID=" & lProductID)
                            ' Example: quantity 3 of a product whose weight converts to 0.5 kg
                            ' adds 1.5 to cSumWeight.
                            cSumWeight = cSumWeight + cCount * WeightUnits.gcConvertToKg(oItem.oClientInfo, .Item("ProductWeight").cValue, .Item("WeightUnit").sValue)
                        End With
                    Next

                    If cBorder0 <> -1 Then
                        If cBorder0 <= cSumWeight Then
                            cPercent = cPrice0
                            cDiff = cBorder0 - cSumWeight
                        End If
                    End If

                    If cBorder1 <> -1 Then
                        If cBorder1 <= cSumWeight Then
                            If Abs(cBorder1 - cSumWeight) < Abs(cDiff) Or cPercent = 0 Then
                                cPercent = cPrice1
                                cDiff = cBorder1 - cSumWeight
                            End If
                        End If
                    End If

                    If cBorder2 <> -1 Then
                        If cBorder2 <= cSumWeight Then
                            If Abs(cBorder2 - cSumWeight) < Abs(cDiff) Or cPercent = 0 Then
                                cPercent = cPrice2
                                cDiff = cBorder2 - cSumWeight
                            End If
                        End If
                    End If

                    If cBorder3 <> -1 Then
                        If cBorder3 <= cSumWeight Then
                            If Abs(cBorder3 - cSumWeight) < Abs(cDiff) Or cPercent = 0 Then
                                cPercent = cPrice3
                                cDiff = cBorder3 - cSumWeight
                            End If
                        End If
                    End If

                    If cBorder4 <> -1 Then
                        If cBorder4 <= cSumWeight Then
                            If Abs(cBorder4 - cSumWeight) < Abs(cDiff) Or cPercent = 0 Then
                                cPercent = cPrice4
                                cDiff = cBorder4 - cSumWeight
                            End If
                        End If
                    End If
                    ' Although the tier is chosen by weight, its value is still applied as a
                    ' percentage of cAmount, exactly as in mode 1.
                    cPrice = -1 * (cPercent / 100) * cAmount
                    cDiscount = cPercent
            End Select
            ' In the tier path the net/gross flag comes from the shop property, whereas the table
            ' path takes it from PriceType.
            oItem.bShipmentNet = gbCBool(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.lClientShippingCostsNet))
        End If

        ' Prices are in the shop currency oItem.sCurr. They are converted only when the customer
        ' has a different, non-empty currency, using the client booking date. Table prices and
        ' negative percentage amounts pass through this step alike.
        Dim sCurrencyUnit As String = oItem.sCurr
        If sCurrencyUnit <> oItem.sCustomerCurrUnit And oItem.sCustomerCurrUnit <> "" Then
            cPrice = gcCurrConvert(oItem.oClientInfo, cPrice, oItem.oClientInfo.oClientProperties.dtBookingDate, sCurrencyUnit, 0R, oItem.sCustomerCurrUnit, 0R)
        End If
        Return cPrice
    End Function

    ''' <summary>
    ''' Builds the notice box shown after a cart refresh action. Any action other than the two
    ''' handled ones returns an empty string, skipping translation and the table.
    ''' </summary>
    Private Shared Function msGetMessage(ByVal oItem As ASPWebShopItem, ByVal lRunAction As ASPWebShopEnum.wfEnumShoppingCartActionRefresh) As String

        Dim sRet As FastString = New FastString
        Dim sRangeHead() As String
        Dim sRangeBody() As String
        Dim sError As String = ""
        Select Case lRunAction
            ' sRangeHead supplies the two heading arguments of ASPWebShopMessage.gsGetMessage;
            ' sRangeBody holds the message lines.
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.bReportErrorNotice
                sRangeHead = New String() {"Danke", "Meldung versendet"}
                sRangeBody = New String() {"Vielen Dank für Ihre Fehlermeldung. Der Software-Hersteller wurde über das Problem informiert."}
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.bPaymentFailureNotice
                ' A failing query-string read is swallowed, so sError stays empty and the generic
                ' text is shown.
                Try
                    sError = oItem.oRequest.QueryString("ret_errormsg")
                Catch ex As Exception

                End Try
                sRangeHead = New String() {"Fehler", "Fehler im Zahlungsmodul"}

                If sError = "" Then
                    sRangeBody = New String() {"Bei dem Zahlvorgang ist ein Fehler aufgetreten. Die Zahlung konnte daher nicht durchgeführt werden. Der Bestellvorgang wurde abgebrochen."}

                Else
                    sRangeBody = New String() {"Bei dem Zahlvorgang ist ein Fehler aufgetreten. Die Zahlung konnte daher nicht durchgeführt werden. Der Bestellvorgang wurde abgebrochen.Fehlermeldung: $1$"}
                    ' The provider's error text comes from the request and is HTML-encoded before
                    ' it replaces $1$ in the page markup.
                    sRangeBody(0) = Replace(sRangeBody(0), "$1$", System.Web.HttpUtility.HtmlEncode(sError))
                End If
                ' The payment error mail is sent each time this notice is built for a payment
                ' failure, so every render triggers one mail.
                ASPWebShopProcessOrder.gbSendPaymentErrorMail(oItem)
            Case Else
                Return ""
        End Select


        ' Translation runs on the final texts, after the error message has been inserted.
        gbTranslateUserLanguageArray(oItem.oClientInfo, sRangeHead, oItem.sLanguage)
        gbTranslateUserLanguageArray(oItem.oClientInfo, sRangeBody, oItem.sLanguage)

        ' Layout is one row with empty 2% side cells and the content in the 96% middle cell;
        ' msGetBasket uses the identical frame.
        sRet.bAppend("<TABLE width=""100%"">" & vbCrLf)
        sRet.bAppend("<TR>" & vbCrLf)
        sRet.bAppend("<TD width=""2%"">" & vbCrLf)
        sRet.bAppend("</TD>" & vbCrLf)
        sRet.bAppend("<TD width=""96%"">" & vbCrLf)
        sRet.bAppend(ASPWebShopMessage.gsGetMessage(oItem, gsCStr(sRangeHead(0)), gsCStr(sRangeHead(1)), sRangeBody) & vbCrLf)
        sRet.bAppend("</TD>" & vbCrLf)
        sRet.bAppend("<TD width=""2%"">" & vbCrLf)
        sRet.bAppend("</TD>" & vbCrLf)
        sRet.bAppend("</TR>" & vbCrLf)
        sRet.bAppend("</TABLE>" & vbCrLf)

        Return sRet.sString()
    End Function

    ''' <summary>
    ''' Renders the output of gsGetBasketProducts, called with True, inside the same centered frame
    ''' that msGetMessage uses.
    ''' </summary>
    Private Shared Function msGetBasket(ByVal oItem As ASPWebShopItem) As String
        Dim sRet As FastString = New FastString
        sRet.bAppend("<TABLE width=""100%"">" & vbCrLf)
        sRet.bAppend("<TR>" & vbCrLf)
        sRet.bAppend("<TD width=""2%"">" & vbCrLf)
        sRet.bAppend("</TD>" & vbCrLf)
        sRet.bAppend("<TD width=""96%"">" & vbCrLf)
        sRet.bAppend(gsGetBasketProducts(oItem, True) & vbCrLf)
        sRet.bAppend("</TD>" & vbCrLf)
        sRet.bAppend("<TD width=""2%"">" & vbCrLf)
        sRet.bAppend("</TD>" & vbCrLf)
        sRet.bAppend("</TR>" & vbCrLf)
        sRet.bAppend("</TABLE>" & vbCrLf)
        Return sRet.sString
    End Function


End Class
