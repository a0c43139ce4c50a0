' Builds an HTML form that posts one sales order to PayPal's webscr endpoint for a CMS content
' element. gsGetContent loads the element's settings from tdCMSPayPal and reads the order ID from
' a CMS status value. It then writes the shared hidden fields and hands the item fields to either
' msGetPayPalWithPositions (one numbered block per order position) or msGetPayPalOnlySum (one
' total). Both builders load the SalesOrder again, look up the customer's currency unit and
' convert amounts into the target currency when the two differ. Every field is produced by
' msGetHiddenInputHTML, and every amount goes through msConvertToUSFormat.
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Main
Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.BusinessTasks.CMS.CMSContentTypes.wfICMSContentTypes
Imports dorrador.BusinessTasks.Sales.Orders
''' <summary>
''' CMS content type with no fields of its own. Each call works only on local objects and database
''' lookups, so nothing carries over between requests.
''' </summary>
Public Class PayPal
    Implements ICMSContentTypeClass

    ''' <summary>
    ''' Returns an empty string when no settings row exists for lContentID or no order ID can be
    ''' found, and throws a bare Exception when the row cannot be loaded into the DynamicObject.
    ''' Otherwise the form carries, in order, business, currency_code, cancel_return, return, rm,
    ''' shopping_url, the item fields and the button.
    ''' </summary>
    Function gsGetContent(ByVal oInfo As Object, ByVal lContentID As Integer) As String Implements ICMSContentTypeClass.gsGetContent
        Dim oCMSInfo As ASPCMSInfo
        Dim oFastString As New FastString()
        Dim oRs As Recordset
        Dim oConfig As DynamicObject
        Dim sTargetCurrUnit As String
        Dim sCurrUnit As String
        Dim lOrderID As Integer

        oCMSInfo = oInfo
        oConfig = New DynamicObject()
        sCurrUnit = String.Empty
        lOrderID = 0

        oRs = DataMethods.grsGetDBRecordset(oCMSInfo.oClientInfo, _
                                            "*", _
                                            "tdCMSPayPal", _
                                            "ContentID=" & gsCStr(lContentID), _
                                            "", _
                                            "", _
                                            wfEnumDataSources.wfDataSourceData)
        ' The recordset is closed on every exit path, before returning, throwing or continuing.
        If oRs.EOF Then
            oRs.Close()
            Return String.Empty
        End If
        If Not DynamicObjectTools.gbInit(oConfig, oRs) Then
            oRs.Close()
            Throw New Exception
        End If
        oRs.Close()
        ' An empty CurrencyCode maps to EUR and "Dollar" maps to USD; any other code is used
        ' as is. The mapped value drives conversion and is also sent in the currency_code
        ' field below.
        sTargetCurrUnit = oConfig.sProp("CurrencyCode", "")
        ' For example, CurrencyCode "" gives "EUR", "Dollar" gives "USD", and "CHF" stays "CHF".
        ' The builders compare this exact string with the customer's CurrencyUnit to decide
        ' whether to convert.
        If String.IsNullOrEmpty(sTargetCurrUnit) Then
            sCurrUnit = "EUR"
        Else
            If sTargetCurrUnit = "Dollar" Then
                sCurrUnit = "USD"
            Else
                sCurrUnit = sTargetCurrUnit
            End If
        End If
        ' OrderIDStatusID is used as a Boolean here. Any non-zero ID is resolved through the CMS
        ' status store, while zero leaves lOrderID at 0, which the next check rejects after
        ' logging a warning.
        If oConfig.lProp("OrderIDStatusID", 0) Then
            lOrderID = ASPCMSFunctions.glStatusGetValue(oCMSInfo, oConfig.lProp("OrderIDStatusID", 0))
        End If
        If lOrderID = 0 Then
            LogSysEvent("BelegID konnte nicht ermittelt werden!", "dorrador", wfEnumEventLogEntryTypes.Warning, 0)
            Return String.Empty
        End If

        ' The form posts straight to PayPal; every element appended until </FORM> becomes a posted
        ' field.
        oFastString.bAppend(StringFunctions.vbCrLf)
        oFastString.bAppend("<FORM ACTION=""")
        oFastString.bAppend("https://www.paypal.com/cgi-bin/webscr""")
        oFastString.bAppend(" METHOD=""POST"">")
        oFastString.bAppend(StringFunctions.vbCrLf)

        ' Business
        oFastString.bAppend(msGetHiddenInputHTML("business", oConfig.sProp("BusinessEMail", "")))

        ' Currency
        oFastString.bAppend(msGetHiddenInputHTML("currency_code", sCurrUnit))

        ' Return
        Select Case True
            ' Select Case True takes the first case that holds. If neither ErrorSiteID nor
            ' ErrorGroupID is set, cancelling returns to the current site and group. If either is
            ' non-zero, both configured values are passed, so ErrorSiteID=12 with ErrorGroupID=0
            ' gives gsActionCMS(..., 12, 0, ...).
            Case (oConfig.lProp("ErrorSiteID", 0) = 0 AndAlso oConfig.lProp("ErrorGroupID", 0) = 0)
                oFastString.bAppend(msGetHiddenInputHTML("cancel_return", ASPCMSFunctions.gsActionCMS(oCMSInfo, _
                    oCMSInfo.lCurrentSiteID, _
                    oCMSInfo.lCurrentGroupID, _
                    oCMSInfo.bSSL, True)))
            Case Else
                oFastString.bAppend(msGetHiddenInputHTML("cancel_return", ASPCMSFunctions.gsActionCMS(oCMSInfo, _
                    oConfig.lProp("ErrorSiteID", 0), _
                    oConfig.lProp("ErrorGroupID", 0), _
                    oCMSInfo.bSSL, True)))
        End Select

        ' Return only if Target 
        If oConfig.lProp("TargetSiteID", 0) = 0 AndAlso oConfig.lProp("TargetGroupID", 0) = 0 Then
            ' With no target site or group configured, the return field is still sent, but with an
            ' empty value.
            oFastString.bAppend(msGetHiddenInputHTML("return", String.Empty))
        Else
            oFastString.bAppend(msGetHiddenInputHTML("return", ASPCMSFunctions.gsActionCMS(oCMSInfo, _
                oConfig.lProp("TargetSiteID", 0), _
                oConfig.lProp("TargetGroupID", 0), _
                oCMSInfo.bSSL, True)))
        End If

        ' rm
        oFastString.bAppend(msGetHiddenInputHTML("rm", "2"))

        ' ShoppingURL (Menge editierbar)
        If oConfig.lProp("CartSiteID", 0) = 0 AndAlso oConfig.lProp("CartGroupID", 0) = 0 Then
            ' Follows the same rule as return: the field is always present and is empty unless a
            ' cart site or group is configured.
            oFastString.bAppend(msGetHiddenInputHTML("shopping_url", String.Empty))
        Else
            oFastString.bAppend(msGetHiddenInputHTML("shopping_url", ASPCMSFunctions.gsActionCMS(oCMSInfo, _
                oConfig.lProp("CartSiteID", 0), _
                oConfig.lProp("CartGroupID", 0), _
                oCMSInfo.bSSL, True)))
        End If

        ' WithPositions chooses between cart mode with numbered per-position fields and a
        ' single-amount checkout for the whole order.
        If oConfig.bProp("WithPositions", False) Then
            oFastString.bAppend(msGetPayPalWithPositions(oCMSInfo, _
                                                         lContentID, _
                                                         lOrderID, _
                                                         sCurrUnit))
        Else
            oFastString.bAppend(msGetPayPalOnlySum(oCMSInfo, _
                                                   lContentID, _
                                                   lOrderID, _
                                                   sCurrUnit))
        End If

        ' SubmitButton
        oFastString.bAppend(msGetSubmitButton(oCMSInfo, oConfig, lContentID))

        oFastString.bAppend("</FORM>")
        ' Cleared only after msGetSubmitButton, which still reads ButtonDesc from oConfig; moving
        ' this line earlier would lose the button text.
        oConfig.gbClear()

        Return oFastString.sString
    End Function

    ''' <summary>
    ''' Writes the cart-mode fields, then one block per position that has a ProductID. Positions
    ''' with ProductID 0 are skipped without using up an index, so for positions [product, text
    ''' line, product] the suffixes are 1 and 2.
    ''' </summary>
    Private Function msGetPayPalWithPositions(ByVal oCMSInfo As ASPCMSInfo, _
                                              ByVal lContentID As Integer, _
                                              ByVal lOrderID As Integer, _
                                              ByVal sTargetCurrUnit As String) As String
        Dim oFastString As New FastString()
        Dim oOrder As SalesOrder
        Dim oPos As SalesOrderPos
        Dim lPosIndex As Integer

        lPosIndex = 1
        oOrder = New SalesOrder()

        ' These fields are appended first, so they must come before any item blocks built below.
        oFastString.bAppend(msGetHiddenInputHTML("cmd", "_cart"))
        oFastString.bAppend(msGetHiddenInputHTML("upload", "1"))

        ' When the order cannot be loaded, String.Empty is returned, which also drops the cmd and
        ' upload fields already appended.
        If Not oOrder.gbLoad(oCMSInfo.oClientInfo, lOrderID, False) Then
            LogSysEvent("Fehler beim Laden des Beleges!", "dorrador", wfEnumEventLogEntryTypes.Warning, 0)
            Return String.Empty
        End If
        For Each oPos In oOrder.Positions
            ' A ProductID of 0 counts as False, so only positions linked to a product produce
            ' PayPal items.
            If oPos.oMember.lProp("ProductID", 0) Then
                oFastString.bAppend(msGetPayPalItem(oCMSInfo, lContentID, oOrder, oPos, lPosIndex, sTargetCurrUnit))
                lPosIndex += 1
            End If
        Next

        Return oFastString.sString
    End Function

    ''' <summary>
    ''' Sends the whole order as one item whose amount is the order's gross total. The total is
    ''' converted from the customer's currency to sTargetCurrUnit when the two differ.
    ''' </summary>
    Private Function msGetPayPalOnlySum(ByVal oCMSInfo As ASPCMSInfo, _
                                        ByVal lContentID As Integer, _
                                        ByVal lOrderID As Integer, _
                                        ByVal sTargetCurrUnit As String) As String
        Dim oOrder As New SalesOrder()
        Dim oFastString As FastString
        Dim sCurrUnit As String
        Dim bPriceType As Boolean
        Dim cPrice As Decimal

        If Not oOrder.gbLoad(oCMSInfo.oClientInfo, lOrderID, False) Then
            LogSysEvent("Fehler beim Laden des Beleges!", "dorrador", wfEnumEventLogEntryTypes.Warning, 0)
            Return String.Empty
        End If
        oFastString = New FastString()
        ' The customer's currency unit comes from tdCustomers via the order's CustomerID. It is
        ' the source currency for the conversion below.
        sCurrUnit = DataMethods.gsGetDBValue(oCMSInfo.oClientInfo, _
                                                "CurrencyUnit", _
                                                "tdCustomers", _
                                                "CustomerID=" & oOrder.oMember.sProp("CustomerID", ""), _
                                                "", _
                                                wfEnumDataSources.wfDataSourceData)
        bPriceType = CBool(DataMethods.glGetDBValue(oCMSInfo.oClientInfo, _
                                                    "PriceType", _
                                                    "tdCustomers", _
                                                    "CustomerID=" & oOrder.oMember.sProp("CustomerID", ""), _
                                                    0, _
                                                    wfEnumDataSources.wfDataSourceData))

        ' Defaults to 0 when the order has no OrderSumGross value.
        cPrice = oOrder.oMember.cProp("OrderSumGross", 0)

        ' This is an exact string comparison: customer "EUR" with target "EUR" skips conversion.
        ' Any other pair is converted at the date of the client's current period.
        If sTargetCurrUnit <> sCurrUnit Then
            cPrice = Currencies.gcCurrConvert(oCMSInfo.oClientInfo, _
                                              cPrice, _
                                              Period.gdtPeriod2Date(oCMSInfo.oClientInfo, oCMSInfo.oClientInfo.oClientProperties.lCurrentPeriod), _
                                              sCurrUnit, 0, _
                                              sTargetCurrUnit, 0, True)
        End If

        ' Item name is a fixed portal text, translated without cache for this content element. The
        ' amount is the (possibly converted) gross total with two decimals.
        oFastString.bAppend(msGetHiddenInputHTML("cmd", "_xclick"))
        oFastString.bAppend(msGetHiddenInputHTML("item_name", ASPCMSFunctions.gsTranslatePortal(oCMSInfo, _
                                                                                                "Ihre Bestellung", _
                                                                                                lContentID, _
                                                                                                ASPCMSInfo.wfEnumTranslationCategory.TranslateWithoutCache)))
        oFastString.bAppend(msGetHiddenInputHTML("amount", msConvertToUSFormat(cPrice)))

        Return oFastString.sString
    End Function

    ''' <summary>
    ''' Image lookup tries UseType 0 in the visitor's language, then in the internal language when
    ''' that differs. The hover image (UseType 1) is looked up only when a main image exists, with
    ''' the same fallback. Without an image the button is a plain submit input labelled with the
    ''' translated ButtonDesc; with one it is an image input that swaps to the hover image only when
    ''' a hover image was found.
    ''' </summary>
    Private Function msGetSubmitButton(ByVal oCMSInfo As ASPCMSInfo, _
                                       ByVal oConfig As DynamicObject, _
                                       ByVal lContentID As Integer) As String
        Dim oFastString As New FastString()
        Dim sImage As String
        Dim sImageOver As String
        Dim sDescr As String
        Dim sImageURL As String
        Dim sImageURLOver As String

        sImage = String.Empty
        sImageOver = String.Empty

        sImage = DataMethods.gsGetDBValue(oCMSInfo.oClientInfo, _
                                                  "Image", _
                                                  "tdCMSImages", _
                                                  "UseType=0 AND ContentID=" & lContentID & " AND ShowLanguage=" & DataTools.gsStr2Sql(oCMSInfo.sLanguage), _
                                                  "", _
                                                  wfEnumDataSources.wfDataSourceData)

        ' The second query runs only when the first found nothing and the two languages actually
        ' differ, which avoids repeating an identical lookup.
        If String.IsNullOrEmpty(sImage) AndAlso oCMSInfo.sLanguageInternal <> oCMSInfo.sLanguage Then
            sImage = DataMethods.gsGetDBValue(oCMSInfo.oClientInfo, _
                                                                 "Image", _
                                                                 "tdCMSImages", _
                                                                 "UseType=0 AND ContentID=" & lContentID & " AND ShowLanguage=" & DataTools.gsStr2Sql(oCMSInfo.sLanguageInternal), _
                                                                 "", _
                                                                 wfEnumDataSources.wfDataSourceData)
        End If

        If Not String.IsNullOrEmpty(sImage) Then
            sImageOver = DataMethods.gsGetDBValue(oCMSInfo.oClientInfo, _
                                                  "Image", _
                                                  "tdCMSImages", _
                                                  "UseType=1 AND ContentID=" & lContentID & " AND ShowLanguage=" & DataTools.gsStr2Sql(oCMSInfo.sLanguage), _
                                                  "", _
                                                  wfEnumDataSources.wfDataSourceData)
            If String.IsNullOrEmpty(sImageOver) AndAlso oCMSInfo.sLanguageInternal <> oCMSInfo.sLanguage Then
                sImageOver = DataMethods.gsGetDBValue(oCMSInfo.oClientInfo, _
                                                                     "Image", _
                                                                     "tdCMSImages", _
                                                                     "UseType=1 AND ContentID=" & lContentID & " AND ShowLanguage=" & DataTools.gsStr2Sql(oCMSInfo.sLanguageInternal), _
                                                                     "", _
                                                                     wfEnumDataSources.wfDataSourceData)
            End If
        End If

        If String.IsNullOrEmpty(sImage) Then
            sDescr = oConfig.sProp("ButtonDesc", "")
            sDescr = ASPCMSFunctions.gsTranslatePortal(oCMSInfo, sDescr, lContentID, ASPCMSInfo.wfEnumTranslationCategory.TranslateWithoutCache)

            oFastString.bAppend("<input type=""SUBMIT"" ")
            oFastString.bAppend(" value=""" & sDescr & """")
        Else
            ' Both URLs get the same path prefix; sImageURLOver is built even when the hover image
            ' is empty but is only written when non-empty.
            sImageURL = ASPCMSFunctions.gsGetPathPrefix(oCMSInfo) & sImage
            sImageURLOver = ASPCMSFunctions.gsGetPathPrefix(oCMSInfo) & sImageOver

            oFastString.bAppend("<input type=""IMAGE"" ")
            oFastString.bAppend(" src=""")
            oFastString.bAppend(sImageURL)
            oFastString.bAppend("""")

            ' Click
            oFastString.bAppend(" onclick=""this.form.submit();""")

            If Not String.IsNullOrEmpty(sImageOver) Then
                ' Hover
                oFastString.bAppend(" onmouseout=""this.src='")
                oFastString.bAppend(sImageURL)
                oFastString.bAppend("'"" onmouseover=""this.src='")
                oFastString.bAppend(sImageURLOver)
                oFastString.bAppend("'""")
            End If
        End If
        ' end of Button Tag
        oFastString.bAppend(">")
        oFastString.bAppend("</input>")
        oFastString.bAppend(StringFunctions.vbCrLf)

        Return oFastString.sString
    End Function

    ''' <summary>
    ''' Emits the fields for one position, each suffixed with lPosIndex. The description is chosen
    ''' in this order: translated WebDescription, then the untranslated language description
    ''' (pd.Name1), then the translated product Name1. It is then reduced by msFilterString.
    ''' </summary>
    Private Function msGetPayPalItem(ByVal oCMSInfo As ASPCMSInfo, _
                                     ByVal lContentID As Integer, _
                                     ByVal oOrder As SalesOrder, _
                                     ByVal oPos As SalesOrderPos, _
                                     ByVal lPosIndex As Integer, _
                                     ByVal sTargetCurrUnit As String) As String
        Dim oItem As FastRecordset
        Dim sLanguage As String
        Dim sCurrUnit As String
        Dim sProductText As String
        Dim bPriceType As Boolean
        Dim cPrice As Decimal
        Dim cQuantity As Decimal
        Dim cTax As Decimal
        Dim oFastString As New FastString()

        sLanguage = oCMSInfo.sLanguage
        cPrice = 0
        cTax = 0
        sCurrUnit = DataMethods.gsGetDBValue(oCMSInfo.oClientInfo, _
                                             "CurrencyUnit", _
                                             "tdCustomers", _
                                             "CustomerID=" & oOrder.oMember.sProp("CustomerID", ""), _
                                             "", _
                                             wfEnumDataSources.wfDataSourceData)
        bPriceType = CBool(DataMethods.glGetDBValue(oCMSInfo.oClientInfo, _
                                                    "PriceType", _
                                                    "tdCustomers", _
                                                    "CustomerID=" & oOrder.oMember.sProp("CustomerID", ""), _
                                                    0, _
                                                    wfEnumDataSources.wfDataSourceData))

        ' With no visitor language, the internal language selects the tdProductDesc row.
        If String.IsNullOrEmpty(sLanguage) Then
            sLanguage = oCMSInfo.sLanguageInternal
        End If

        oItem = DataMethods.gfrsGetFastRecordset(oCMSInfo.oClientInfo, _
                                               "p.ProductNumber,p.Name1,w.WebDescription,pd.Name1", _
                                               "tdProducts p " & _
                                               "LEFT JOIN tdWebShopProducts w ON w.ProductID=p.ProductID " & _
                                               "LEFT JOIN tdProductDesc pd ON pd.ProductID=p.ProductID AND Language=" & DataTools.gsStr2Sql(sLanguage), _
                                               "p.ProductID=" & oPos.oMember.sProp("ProductID", ""), _
                                               "", _
                                               "", _
                                               wfEnumDataSources.wfDataSourceData)

        ' Column positions follow the select list: 0 ProductNumber, 1 p.Name1, 2 WebDescription, 3
        ' pd.Name1. The two LEFT JOINs can leave 2 and 3 empty while the product row exists.
        sProductText = oItem(2).sValue
        If String.IsNullOrEmpty(sProductText) Then
            sProductText = oItem(3).sValue
            If String.IsNullOrEmpty(sProductText) Then
                sProductText = ASPCMSFunctions.gsTranslatePortal(oCMSInfo, _
                                                                 oItem(1).sValue, _
                                                                 lContentID, _
                                                                 ASPCMSInfo.wfEnumTranslationCategory.TranslateWithoutCache)
            End If
        Else
            sProductText = ASPCMSFunctions.gsTranslatePortal(oCMSInfo, _
                                                             sProductText, _
                                                             lContentID, _
                                                             ASPCMSInfo.wfEnumTranslationCategory.TranslateWithoutCache)
        End If

        ' Price, tax and all fields are written only when the product row exists; otherwise this
        ' position adds nothing to the form.
        If Not oItem.EOF Then
            ' Price and tax come back as line totals through the ByRef arguments and are converted
            ' with the same period-date rule as the order total.
            mGetProductPrice(oCMSInfo.oClientInfo, oOrder, oPos, cPrice, cTax)
            cQuantity = oPos.oMember.cProp("Quantity", 0)
            If sTargetCurrUnit <> sCurrUnit Then
                cPrice = Currencies.gcCurrConvert(oCMSInfo.oClientInfo, _
                                                  cPrice, _
                                                  Period.gdtPeriod2Date(oCMSInfo.oClientInfo, oCMSInfo.oClientInfo.oClientProperties.lCurrentPeriod), _
                                                  sCurrUnit, 0, _
                                                  sTargetCurrUnit, 0, True)
                cTax = Currencies.gcCurrConvert(oCMSInfo.oClientInfo, _
                                                cTax, _
                                                Period.gdtPeriod2Date(oCMSInfo.oClientInfo, oCMSInfo.oClientInfo.oClientProperties.lCurrentPeriod), _
                                                sCurrUnit, 0, _
                                                sTargetCurrUnit, 0, True)
            End If
            ' When the quantity is a whole number above 1, the totals are divided back into unit
            ' values and quantity_N is sent. For example, Quantity 3, TurnOver 30.00 and tax 5.70
            ' give amount 10.00, tax 1.90 and quantity 3. With quantity 1 or 2.5, no quantity
            ' field is sent and the amount is the full line total.
            If cQuantity > 1 And DataTypeFunctions.glCInt(cQuantity) = cQuantity Then
                cPrice = cPrice / cQuantity
                cTax = cTax / cQuantity
                oFastString.bAppend(msGetHiddenInputHTML("quantity_" & lPosIndex, DataTypeFunctions.glCInt(cQuantity).ToString()))
            End If

            sProductText = msFilterString(sProductText)
            oFastString.bAppend(msGetHiddenInputHTML("item_name_" & lPosIndex, sProductText))
            oFastString.bAppend(msGetHiddenInputHTML("amount_" & lPosIndex, msConvertToUSFormat(cPrice)))
            oFastString.bAppend(msGetHiddenInputHTML("item_number_" & lPosIndex, oItem(0).sValue))
            oFastString.bAppend(msGetHiddenInputHTML("tax_" & lPosIndex, msConvertToUSFormat(cTax)))

        End If

        oItem.Close()

        Return oFastString.sString
    End Function

    ''' <summary>
    ''' Produces one hidden input line followed by CRLF. Name and value are inserted exactly as
    ''' given between double quotes.
    ''' </summary>
    Private Function msGetHiddenInputHTML(ByVal sName As String, _
                                          ByVal sValue As String) As String
        Dim oFastString As New FastString()

        oFastString.bAppend("<input type=""hidden"" name=""")
        oFastString.bAppend(sName)
        oFastString.bAppend(""" value=""" & sValue)
        oFastString.bAppend(""">")
        oFastString.bAppend("</input>")
        oFastString.bAppend(StringFunctions.vbCrLf)

        Return oFastString.sString
    End Function

    ''' <summary>
    ''' Switches the thread culture to en-US only for the Format call and then restores it, so the
    ''' decimal separator is a point whatever the server culture. For example, 1234.5 gives
    ''' "1234.50" (the 0.00 pattern adds no group separator), and 1.005 gives "1.01".
    ''' </summary>
    Private Function msConvertToUSFormat(ByVal cAmount As Decimal) As String
        Dim sResult As String
        Dim oCurrentCulture As System.Globalization.CultureInfo

        oCurrentCulture = System.Threading.Thread.CurrentThread().CurrentCulture
        Threading.Thread.CurrentThread().CurrentCulture = New System.Globalization.CultureInfo("en-us")
        sResult = String.Format("{0:0.00}", cAmount)
        Threading.Thread.CurrentThread().CurrentCulture = oCurrentCulture

        Return sResult
    End Function

    ''' <summary>
    ''' Keeps ASCII digits and letters, spells German umlauts and ß as two letters, and drops every
    ''' other character, spaces included. For example, "Größe 10 Ü" becomes "Groesse10ue"; note that
    ''' upper-case umlauts also become lower-case pairs.
    ''' </summary>
    Private Function msFilterString(ByVal sSrc As String) As String
        Dim arrSrc() As Char
        Dim [cChar] As Char
        Dim i As Integer
        Dim sResult As String

        sResult = ""
        arrSrc = sSrc.ToCharArray()

        For i = 0 To BasicFunctions.UBound(arrSrc)
            [cChar] = arrSrc(i)
            If ([cChar] >= "0"c) And ([cChar] <= "9"c) Then
                sResult = sResult & [cChar]
            ElseIf [cChar] >= "a"c And [cChar] <= "z"c Then
                sResult = sResult & [cChar]
            ElseIf [cChar] >= "A"c And [cChar] <= "Z"c Then
                sResult = sResult & [cChar]
            ElseIf [cChar] = "ü"c Or [cChar] = "Ü"c Then
                sResult = sResult & "ue"
            ElseIf [cChar] = "ö"c Or [cChar] = "Ö"c Then
                sResult = sResult & "oe"
            ElseIf [cChar] = "ä"c Or [cChar] = "Ä"c Then
                sResult = sResult & "ae"
            ElseIf [cChar] = "ß"c Then
                sResult = sResult & "ss"
            End If
        Next

        Return sResult
    End Function

    ''' <summary>
    ''' Both branches take the price from the position's TurnOver; only the tax differs. When the
    ''' order's PriceType is set, tax is PriceS + DiscountS - TurnOver, so 119 + 0 - 100 gives 19.
    ''' Otherwise tax is computed from the position's TaxKey on TurnOver and rounded commercially to
    ''' two decimals.
    ''' </summary>
    Private Sub mGetProductPrice(ByVal oClientInfo As ClientInfo, _
                                 ByVal oOrder As SalesOrder, _
                                 ByVal oPos As SalesOrderPos, _
                                 ByRef cPrice As Decimal, _
                                 ByRef cTax As Decimal)
        If oOrder.oMember.bProp("PriceType", False) Then
            cPrice = oPos.oMember.cProp("TurnOver", 0)
            cTax = oPos.oMember.cProp("PriceS", 0) + oPos.oMember.cProp("DiscountS", 0) - _
                   oPos.oMember.cProp("TurnOver", 0)
        Else
            cPrice = oPos.oMember.cProp("TurnOver", 0)
            cTax = DataTypeFunctions.gcRound(Tax.gcGetTaxValue2(oClientInfo, oPos.oMember.lProp("TaxKey", 0), cPrice, True), 2, DataTypeFunctions.wfEnumRoundMode.wfRoundCommercial)
        End If
    End Sub

End Class
