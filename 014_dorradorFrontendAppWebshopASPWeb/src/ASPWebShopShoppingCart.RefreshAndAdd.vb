' Keeps the shopping cart as an XML string in client values and turns posted form fields into
' product elements. mbRefresh rebuilds the cart on a fresh root from moGetNewXML, adding one
' element per positive quantity through mAddNode. mbAdd starts from the stored cart via moLoadXML
' and passes each posted row to mUpdateNode. Both hand the finished document to mSaveDOM.
' mlGetActionType maps whichever action fields were posted onto one cart action. Smaller helpers
' build a display name, total taxes per tax key in colTaxSums and scale those totals by a
' percentage discount.
Imports System.Security.Permissions
Imports System.Web
Imports System.Web.HttpContext
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Xml
Imports dorrador.Sys.FileSystem
Imports dorrador.Sys.FileSystem.Functions
Imports dorrador.Sys.FileSystem.PublicEnums
Imports dorrador.Sys.Data.ClientValues
Imports dorrador.Sys.SysPermissions
Imports dorrador.FrontendApp.Webshop.ASPWebshop.Utilities

Partial Public Class ASPWebShopShoppingCart


#Region "class constants"

    ''' <summary>
    ''' Joined with the numeric tax key to form the key in colTaxSums, so tax key 2 becomes "Tax2";
    ''' mAddTaxEntry uses the same key for lookup and insert.
    ''' </summary>
    Private Const wfTaxPrefix As String = "Tax"

#End Region

#Region "Methods"


#Region "mbRefresh"

    ''' <summary>
    ''' Merken der Anzahl in Session
    ''' </summary>
    Friend Shared Function mbRefresh(oItem As ASPWebShopItem) As Boolean


        ' Rebuilds the whole cart from the posted form. Because it starts from an empty root, any
        ' product whose quantity is missing, empty, non-numeric or rounds to zero drops out of the
        ' cart.
        Dim sID()                 As String
        Dim sQuantity()           As String  'Velue des Formular Parameters
        Dim sPrice()              As String
        Dim dblQuantity           As Decimal     'Quantity umgerechnet
        Dim dblPrice              As Decimal
        Dim dblQuantitySum        As Decimal
        Dim sKey                  As String
        Dim sBasketID             As String

        Dim sDeliveryInfo         As String
        Dim sVariantID            As String
        Dim sMainVariantID        As String
        Dim dtDeliveryDate        As Date
        Dim lPriceDecimals        As Integer
        Dim sVariantID_Array()    As String
        Dim sDeliveryInfo_Array() As String
        Dim lQuantityDecimals     As Integer
        Dim oParam                As ASPWebShopFormParam
        Dim oXML                  As XmlDocument
        Dim sVariantDesc          As String
        Dim sOrderField           As String
        Dim sVariantInfo          As String
        Dim lCount                As Integer


        sKey = ""
        sBasketID = ""
        sDeliveryInfo = ""
        sVariantID = ""
        sVariantDesc = ""
        sOrderField = ""

        ' The previous cart is not loaded, so the new document holds only what this request posts.
        oXML = moGetNewXML(oItem)


        ' Only when the customer ID client value is 0 (also the default when none is stored) is
        ' the tax-change checkbox copied into the ChangeTax client value: -1 if the field was
        ' posted, 0 if not.
        If glCInt(gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValueCustomerID, "0")) = 0 Then
            ' A failing lookup for an unposted checkbox is passed over, leaving oParam Nothing so
            ' the Else branch stores 0.
            On Error Resume Next
            oParam = CType(oItem.colFormParameter.Item("chkChangeTax"), ASPWebShopFormParam)
            If Not oParam Is Nothing Then
                gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueChangeTax, -1)
            Else
                gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueChangeTax, 0)
            End If
            On Error GoTo 0
        End If

        ' Every form parameter is tested against two prefixes, the plain quantity prefix and the
        ' grouped-variant prefix. The text after the prefix is the basket ID, which names the
        ' companion fields for that product.
        For Each oParam In oItem.colFormParameter
            If Left(oParam.sKey, Len(oItem.wfProductID)) = oItem.wfProductID Then
                ' To ProductID
                sBasketID = Mid(oParam.sKey, Len(oItem.wfProductID) + 1)
                ' The HIDDEN field is read outside Resume Next, so every quantity field must be
                ' posted together with its HIDDEN companion.
                sDeliveryInfo = CType(oItem.colFormParameter.Item("HIDDEN" & sBasketID), ASPWebShopFormParam).sValue
                ' Multi-row values are joined with "$;$"; entry n of this list belongs to quantity
                ' n.
                sID = Split(sDeliveryInfo, "$;$")

                ' Reset for each product, so a missing optional field cannot inherit the value
                ' from the previous product.
                sVariantID = ""
                sMainVariantID = ""
                dtDeliveryDate = #12:00:00 AM#
                sOrderField = ""
                ' These companion fields are optional; a failed lookup leaves the default set
                ' above. The wfMainVariantID field supplies the variant list, and the
                ' wfProductMemo field supplies the memo later stored by mAddNode.
                On Error Resume Next
                sVariantID = CType(oItem.colFormParameter.Item(oItem.wfMainVariantID & sBasketID), ASPWebShopFormParam).sValue
                sMainVariantID = CType(oItem.colFormParameter.Item(oItem.wfProductMemo & sBasketID), ASPWebShopFormParam).sValue
                dtDeliveryDate = gdtCDate(CType(oItem.colFormParameter.Item(oItem.wfDeliveryDate & sBasketID), ASPWebShopFormParam).sValue)
                sOrderField = CType(oItem.colFormParameter.Item(oItem.wfOrderField & sBasketID), ASPWebShopFormParam).sValue
                On Error GoTo 0


                ' Quantities and variants are split on the same separator and paired by index. For
                ' example, quantities "2$;$0$;$5" with variants "11$;$12$;$13" give nodes for
                ' variants 11 and 13 only, because the 0 row fails the positive check below.
                sQuantity = Split(oParam.sValue, "$;$")
                sVariantID_Array = Split(sVariantID, "$;$")

                ' If a variant list was posted, each row becomes its own cart line. Otherwise the
                ' field holds a single quantity.
                If Not sVariantID = "" Then
                    ' The quantity list sets the bound, so the variant and delivery lists need at
                    ' least as many entries.
                    For lCount = 0 To UBound(sQuantity)

                        ' A variant entry can carry several values joined with "$,$"; only element
                        ' 0, the variant ID, is used.
                        sDeliveryInfo_Array = Split(sVariantID_Array(lCount), "$,$")
                        If Not sQuantity(lCount) = "" And IsNumeric(sQuantity(lCount)) Then
                            sDeliveryInfo = sID(lCount)

                            ' A trailing "***" is cut off before the text is stored as the product
                            ' name.
                            If Right(sDeliveryInfo, 3) = "***" Then
                                sDeliveryInfo = Left(sDeliveryInfo, Len(sDeliveryInfo) - 3)
                            End If

                            ' Negative input is made positive, so "-3" is stored as 3.
                            If gcCCur(sQuantity(lCount)) < 0 Then
                                sQuantity(lCount) = gsCStr(-1 * gcCCur(sQuantity(lCount)))
                            End If

                            dblQuantity = sQuantity(lCount)
                            ' The price is looked up from the unrounded quantity, the variant ID
                            ' and the delivery date. Whatever lPriceDecimals holds after this call
                            ' is what mAddNode writes as the price decimals.
                            dblPrice = oItem.gcGetProductPrice(CInt(sBasketID), gcCCur(sQuantity(lCount)), "", sDeliveryInfo_Array(0), lPriceDecimals, dtDeliveryDate)


                            ' BaseDecimals from the product record sets the quantity precision. It
                            ' falls back to 0, meaning whole units.
                            lQuantityDecimals = glGetDBValue(oItem.oClientInfo, "BaseDecimals", _
                                                    "tdProducts", _
                                                    "ProductID=" & glCInt(sBasketID), 0, wfEnumDataSources.wfDataSourceData)

                            ' Math.Round rounds a midpoint to the even neighbour. With 2 decimals,
                            ' 2.456 becomes 2.46. With 0 decimals, 0.4 becomes 0, so the row is
                            ' not added.
                            dblQuantity = Math.Round(dblQuantity, lQuantityDecimals)

                            sVariantDesc = gsGetDBValue(oItem.oClientInfo, "VariantDesc", "tdProductVariants", "VariantID=" & glCInt(sDeliveryInfo_Array(0)) & " AND ProductID=" & glCInt(sBasketID), "", wfEnumDataSources.wfDataSourceData)


                            ' ChrW(59) is ";", so basket 17 with variant 4 gives the key "17;4".
                            sKey = sBasketID & ChrW(59) & sDeliveryInfo_Array(0)

                            If dblQuantity > 0 Then
                                mAddNode(oItem, oXML, sKey, dblQuantity, sDeliveryInfo, dblPrice, lQuantityDecimals, sMainVariantID, _
                                         gsCStr(sDeliveryInfo_Array(0)), oItem.sShoppingCartVariantInfo("", sDeliveryInfo_Array(0), dblQuantity, sVariantDesc), _
                                         dtDeliveryDate, sOrderField, lPriceDecimals)
                            End If

                        End If
                    Next
                Else

                    ' Single-quantity path: the parameter value itself is the quantity, and empty
                    ' or non-numeric values are ignored.
                    If Not oParam.sValue = "" And IsNumeric(oParam.sValue) Then

                        If Right(sDeliveryInfo, 3) = "***" Then
                            sDeliveryInfo = Left(sDeliveryInfo, Len(sDeliveryInfo) - 3)
                        End If

                        ' The string is compared and negated through implicit numeric conversion,
                        ' so "-2" is written back as 2.
                        If oParam.sValue < 0 Then
                            oParam.sValue = gsCStr(-1 * oParam.sValue)
                        End If

                        dblQuantity = oParam.sValue
                        ' Variant "0" is passed for a product without variants.
                        dblPrice = oItem.gcGetProductPrice(CInt(sBasketID), dblQuantity, "", gsCStr(0), lPriceDecimals, dtDeliveryDate)


                        lQuantityDecimals = glGetDBValue(oItem.oClientInfo, "BaseDecimals", _
                                                "tdProducts", _
                                                "ProductID=" & glCInt(sBasketID), 0, wfEnumDataSources.wfDataSourceData)

                        dblQuantity = Math.Round(dblQuantity, lQuantityDecimals)

                        ' The variant part stays empty, giving keys such as "17;".
                        sKey = sBasketID & ChrW(59)


                        If dblQuantity > 0 Then
                            ' A plain product gets empty main-variant and variant-text elements.
                            mAddNode(oItem, oXML, sKey, dblQuantity, sDeliveryInfo, dblPrice, lQuantityDecimals, sMainVariantID, "", "", dtDeliveryDate, sOrderField, lPriceDecimals)
                        End If

                    End If
                End If

            End If

            ' This test is separate from the one above, not an Else branch. It handles grouped
            ' variant fields, whose rows are summed into a single cart line.
            If Left(oParam.sKey, Len(oItem.wfProductIDVariant)) = oItem.wfProductIDVariant Then

                ' To ProductID
                sBasketID = Mid(oParam.sKey, Len(oItem.wfProductIDVariant) + 1)
                ' Collects the text for every variant row of this product.
                sVariantInfo = ""


                ' As in the plain path, the HIDDEN companion is required here.
                sDeliveryInfo = CType(oItem.colFormParameter.Item("HIDDEN" & sBasketID), ASPWebShopFormParam).sValue

                If Right(sDeliveryInfo, 3) = "***" Then
                    sDeliveryInfo = Left(sDeliveryInfo, Len(sDeliveryInfo) - 3)
                End If

                On Error Resume Next
                sVariantID = ""
                ' sVariantID has just been cleared, so the key is "basketID;", the same form as a
                ' plain product's key.
                sKey = sBasketID & ChrW(59) & sVariantID
                ' Each optional value gets its default immediately before its lookup, so an
                ' unposted field keeps that default under Resume Next.
                sMainVariantID = CType(oItem.colFormParameter.Item(oItem.wfProductMemo & sBasketID), ASPWebShopFormParam).sValue
                dtDeliveryDate = #12:00:00 AM#
                dtDeliveryDate = gdtCDate(CType(oItem.colFormParameter.Item(oItem.wfDeliveryDate & sBasketID), ASPWebShopFormParam).sValue)
                sOrderField = ""
                sOrderField = CType(oItem.colFormParameter.Item(oItem.wfOrderField & sBasketID), ASPWebShopFormParam).sValue
                On Error GoTo 0

                ' Here sID holds the per-variant quantities, not delivery info.
                sID = Split(oParam.sValue, "$;$")
                ' This variant list is read outside Resume Next, so it must be posted. Its entries
                ' pair with the quantities by index.
                sDeliveryInfo_Array = Split(CType(oItem.colFormParameter.Item(oItem.wfMainVariantID & sBasketID), ASPWebShopFormParam).sValue, "$;$")

                dblQuantitySum = 0


                ' The precision is read once per product, and each row is rounded before it is
                ' added to the sum.
                lQuantityDecimals = glGetDBValue(oItem.oClientInfo, "BaseDecimals", _
                                                        "tdProducts", _
                                                        "ProductID=" & glCInt(sBasketID), 0, wfEnumDataSources.wfDataSourceData)
                For lCount = 0 To UBound(sID)

                    If Not sID(lCount) = "" And IsNumeric(sID(lCount)) Then


                        If gcCCur(sID(lCount)) < 0 Then
                            sID(lCount) = gsCStr(-1 * gcCCur(sID(lCount)))
                        End If

                        ' For example, rows "1.26$;$2.5" with 1 decimal round to 1.3 and 2.5,
                        ' giving a sum of 3.8.
                        dblQuantity = sID(lCount)

                        dblQuantity = Math.Round(dblQuantity, lQuantityDecimals)
                        dblQuantitySum = dblQuantitySum + dblQuantity

                        sVariantDesc = gsGetDBValue(oItem.oClientInfo, "VariantDesc", "tdProductVariants", "VariantID=" & glCInt(sDeliveryInfo_Array(lCount)) & " AND ProductID=" & glCInt(sBasketID), "", wfEnumDataSources.wfDataSourceData)

                        ' The running text is passed in and replaced by the result, so the variant
                        ' description is built up row by row.
                        sVariantInfo = oItem.sShoppingCartVariantInfo(sVariantInfo, sDeliveryInfo_Array(lCount), dblQuantity, sVariantDesc)

                    End If
                Next

                ' One cart line is written for the total quantity; a total of zero adds nothing.
                If dblQuantitySum > 0 Then

                    ' The price uses the total quantity and the first variant ID in the list.
                    dblPrice = oItem.gcGetProductPrice(CInt(sBasketID), dblQuantitySum, "", sDeliveryInfo_Array(0), lPriceDecimals, dtDeliveryDate)

                    ' The raw, unsplit variant list string is passed as the main-variant argument.
                    mAddNode(oItem, oXML, sKey, dblQuantitySum, sDeliveryInfo, dblPrice, lQuantityDecimals, sMainVariantID, gsCStr(CType(oItem.colFormParameter.Item(oItem.wfMainVariantID & sBasketID), ASPWebShopFormParam).sValue), sVariantInfo, dtDeliveryDate, sOrderField, lPriceDecimals)

                End If

            End If
        Next

        ' Called once, after every parameter has been processed.
        mSaveDOM(oItem, oXML)

        Return True
    End Function

#End Region


#Region "mbDelCart"

    ''' <summary>
    ''' Empties the cart by clearing the stored product XML client value; always returns True.
    ''' </summary>
    Private Shared Function mbDelCart(oItem As ASPWebShopItem) As Boolean

        gbClearClientValue(oItem.oClientInfo, oItem.wfClientValueProducts)

        Return True
    End Function

#End Region

#Region "mbAdd"

    ''' <summary>
    ''' Merken der Anzahl in Session
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Function mbAdd(oItem As ASPWebShopItem) As Boolean


        ' Merges posted quantities into the stored cart rather than rebuilding it, so lines that
        ' were not posted stay in the cart.
        Dim sID()            As String      'Form Value des Quantityfeldes (Pfadliste)
        Dim sQuantity()      As String     'Velue des Formular Parameters
        Dim sProductID()     As String     'ID / Pfad des hidden field number
        Dim dblQuantity      As Decimal    'Quantity umgerechnet
        Dim dblQuantityItems As Decimal     'Quantity insgesamt
        Dim blnError         As Boolean    'Error
        Dim blnNewProduct    As Boolean    'Artikel neu in Basket
        Dim dblPrice         As Decimal
        Dim sBasketID        As String
        Dim sDeliveryInfo    As String
        Dim sVariantID       As String
        Dim sMainVariantID   As String
        Dim dtDeliveryDate As Date
        Dim lPriceDecimals   As Integer
        Dim lQuantityDecimals As Integer
        Dim oParam           As ASPWebShopFormParam
        Dim oXML             As XmlDocument
        Dim sQuantityAdd     As String
        Dim lCount           As Integer

        Dim sOrderField As String

        ' Loads the saved cart, or a fresh root if none is stored, so mUpdateNode works on the
        ' existing lines.
        oXML = moLoadXML(oItem)

        For Each oParam In oItem.colFormParameter
            ' To ProductID
            If Left(oParam.sKey, Len(oItem.wfProductID)) = oItem.wfProductID Then

                sBasketID = Mid(oParam.sKey, Len(oItem.wfProductID) + 1)


                ' Required companion field. After the split below, only its first entry is passed
                ' on.
                sDeliveryInfo = CType(oItem.colFormParameter.Item("HIDDEN" & sBasketID), ASPWebShopFormParam).sValue


                ' Every optional field is cleared before its lookup. A missing order field gives
                ' "<EMPTY>" here, whereas mbRefresh uses "".
                On Error Resume Next
                sVariantID = ""

                sVariantID = CType(oItem.colFormParameter.Item(oItem.wfMainVariantID & sBasketID), ASPWebShopFormParam).sValue

                ' Here sID holds the variant IDs, paired with quantities by index.
                sID = Split(sVariantID, "$;$")

                sMainVariantID = ""
                sMainVariantID = CType(oItem.colFormParameter.Item(oItem.wfProductMemo & sBasketID), ASPWebShopFormParam).sValue

                dtDeliveryDate = #12:00:00 AM#
                dtDeliveryDate = gdtCDate(CType(oItem.colFormParameter.Item(oItem.wfDeliveryDate & sBasketID), ASPWebShopFormParam).sValue)

                sOrderField = "<EMPTY>"
                sOrderField = CType(oItem.colFormParameter.Item(oItem.wfOrderField & sBasketID), ASPWebShopFormParam).sValue

                On Error GoTo 0

                sQuantity = Split(oParam.sValue, "$;$")

                sProductID = Split(sDeliveryInfo, "$;$")


                For lCount = 0 To UBound(sQuantity)

                    ' A non-numeric quantity counts as 0, so that row is skipped.
                    If IsNumeric(sQuantity(lCount)) Then
                        dblQuantity = CType(sQuantity(lCount), Decimal)
                    Else
                        dblQuantity = 0
                    End If

                    ' Negative input is made positive: "-4" becomes 4.
                    If dblQuantity < 0 Then
                        dblQuantity = gcCCur(-1 * CDbl(sQuantity(lCount)))
                    End If

                    ' If there are fewer variant entries than quantities, the out-of-range read is
                    ' passed over and sVariant stays "".
                    On Error Resume Next
                    Dim sVariant As String = ""
                    sVariant = sID(lCount)
                    On Error GoTo 0

                    ' The test runs before rounding, so 0.3 with BaseDecimals 0 still reaches
                    ' mUpdateNode, as quantity 0.
                    If Not dblQuantity = "0" Then
                        ' In this method lQuantityDecimals sits in the decimals slot of the price
                        ' call and is passed last to mUpdateNode. The BaseDecimals value goes into
                        ' lPriceDecimals.
                        dblPrice = oItem.gcGetProductPrice(CInt(sBasketID), dblQuantity, "", sVariant, _
                                         lQuantityDecimals, dtDeliveryDate)

                        lPriceDecimals = glGetDBValue(oItem.oClientInfo, "BaseDecimals", _
                                                "tdProducts", _
                                                "ProductID=" & glCInt(sBasketID), 0, wfEnumDataSources.wfDataSourceData)

                        dblQuantity = Math.Round(dblQuantity, lPriceDecimals)

                        ' Only the basket ID identifies the line, with no ";variant" suffix; the
                        ' first delivery-info entry becomes the description.
                        mUpdateNode(oItem, oXML, sBasketID, dblQuantity, gsCStr(sProductID(0)), dblPrice, lPriceDecimals, sMainVariantID, sVariant, dtDeliveryDate, sOrderField, lQuantityDecimals)
                    End If

                Next

            End If
        Next

        mSaveDOM(oItem, oXML)

        Return True
    End Function

#End Region

#Region "mlGetActionType"

    ''' <summary>
    ''' Default Action OrderForm, Refresh, Order, Add, del
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Function mlGetActionType(oItem As ASPWebShopItem) As ASPWebShopEnum.wfEnumShoppingCartActionRefresh
        ' Each action field is checked in a fixed order, and every match overwrites the result, so
        ' the last match wins. If Refresh and Order are both posted, the result is Order. If
        ' nothing matches, the result is the enum's zero value.
        Dim oParam           As ASPWebShopFormParam


        ' Stays in force for the whole function, so any lookup of a field that was not posted is
        ' passed over.
        On Error Resume Next


        oParam = CType(oItem.colFormParameter.Item(oItem.wfShoppingCartRefresh), ASPWebShopFormParam)
        If Not oParam Is Nothing Then
            mlGetActionType = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionRefresh
        End If

        ' Cleared before each lookup: under Resume Next a failed lookup would otherwise keep the
        ' previous object and trigger a false match.
        oParam = Nothing

        oParam = CType(oItem.colFormParameter.Item(oItem.wfShoppingCartOrder), ASPWebShopFormParam)
        If Not oParam Is Nothing Then
            mlGetActionType = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionOrder
        End If

        oParam = Nothing

        oParam = CType(oItem.colFormParameter.Item(oItem.wfShoppingCartDelCart), ASPWebShopFormParam)
        If Not oParam Is Nothing Then
            mlGetActionType = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionDelCart
        End If

        oParam = Nothing

        oParam = CType(oItem.colFormParameter.Item(oItem.wfShoppingCartLoadAddress), ASPWebShopFormParam)
        If Not oParam Is Nothing Then
            mlGetActionType = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionLoadAddress
        End If

        oParam = Nothing

        oParam = CType(oItem.colFormParameter.Item(oItem.wfShoppingCartGetDouble), ASPWebShopFormParam)
        If Not oParam Is Nothing Then
            mlGetActionType = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionGetDouble
        End If

        oParam = Nothing

        oParam = CType(oItem.colFormParameter.Item(oItem.wfShoppingCartLoadAddressDelivery), ASPWebShopFormParam)
        If Not oParam Is Nothing Then
            mlGetActionType = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionLoadAddressDelivery
        End If

        oParam = Nothing

        oParam = CType(oItem.colFormParameter.Item(oItem.wfShoppingCartShipping), ASPWebShopFormParam)
        If Not oParam Is Nothing Then
            mlGetActionType = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionShipping
        End If

        oParam = Nothing

        oParam = CType(oItem.colFormParameter.Item(oItem.wfShoppingCartPayment), ASPWebShopFormParam)
        If Not oParam Is Nothing Then
            mlGetActionType = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPayment
        End If

        oParam = Nothing

        oParam = CType(oItem.colFormParameter.Item(oItem.wfShoppingCartFinal), ASPWebShopFormParam)
        If Not oParam Is Nothing Then
            mlGetActionType = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionFinal
        End If

        oParam = Nothing

        oParam = CType(oItem.colFormParameter.Item(oItem.wfShoppingCartThanks), ASPWebShopFormParam)
        ' Thanks is also reached when sParam equals the thanks value, without any posted field. Or
        ' evaluates both sides.
        If Not oParam Is Nothing Or oItem.sParam = oItem.wfShoppingCartThanks Then

            'Wurde ein AddIn zur Bezahlung definiert ?

            ''
            ' Get the AddIn
            ' mit oPaymentInfo res. oCurrentItem
            ''
            If oItem.oPaymentInfo Is Nothing Then
                ' Payment info is created and the customer read only once; the object then stays
                ' on oItem.
                oItem.oPaymentInfo = New ASPWebShopPaymentInfo
                oItem.oPaymentInfo.gReadCustomer(oItem)
            End If

            ' A nonzero result from the payment object's default member leads to the order-ID
            ' check below. A result of zero goes straight to Thanks.
            If oItem.oPaymentInfo(oItem) <> 0 Then
                If oItem.sParam = oItem.wfShoppingCartThanks Then
                    ' When reached through sParam, the temporary order ID is copied from client
                    ' values into the order ID client value.
                    oItem.lOrderID = glCInt(gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValueOrderIDTemp, 0))
                    gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueOrderID, oItem.lOrderID)
                End If

                ' A nonzero order ID gives Thanks; zero gives PaymentAddin.
                If oItem.lOrderID Then
                    mlGetActionType = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionThanks
                Else
                    mlGetActionType = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPaymentAddin
                End If
            Else
                mlGetActionType = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionThanks
            End If
        End If

        oParam = Nothing

        oParam = CType(oItem.colFormParameter.Item(oItem.wfShoppingCartShopError), ASPWebShopFormParam)
        If Not oParam Is Nothing Then
            mlGetActionType = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionShopError
        End If

        oParam = Nothing

        oParam = CType(oItem.colFormParameter.Item(oItem.wfShoppingCartShopShow), ASPWebShopFormParam)
        If Not oParam Is Nothing Then
            mlGetActionType = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionDoneOK
        End If

        oParam = Nothing

        oParam = CType(oItem.colFormParameter.Item(oItem.wfChangeCountry), ASPWebShopFormParam)
        If Not oParam Is Nothing Then
            mlGetActionType = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionRecalcChangeCountry
        End If

        oParam = Nothing

        ' These sParam checks come after all the field checks, so they override any field match.
        If oItem.sParam = oItem.wfShoppingCartShopPaymentError Then mlGetActionType = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPaymentError
        If oItem.sParam = oItem.wfShoppingCartShopPaymentReturnCart Then mlGetActionType = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPaymentReturnCart

        ' Runs last, so it can override: Add plus Order gives Add. A result of DoneError becomes
        ' Add again when oItem.lAction already holds Add.
        oParam = CType(oItem.colFormParameter.Item(oItem.wfShoppingCartAdd), ASPWebShopFormParam)
        If (Not oParam Is Nothing And mlGetActionType = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionOrder) Or _
           (oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionAdd And _
            mlGetActionType = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionDoneError) Then
            mlGetActionType = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionAdd
        End If

        oParam = Nothing


        On Error GoTo 0

    End Function

#End Region

#Region "msGetName"

    ''' <summary>
    ''' With name1 "X" and name2 "Y", type 1 returns "X" and any other type returns "X, Y". If only
    ''' one name is set, that name is returned. If both are empty, the matchcode is returned.
    ''' </summary>
    Private Shared Function msGetName(ByVal sName1 As String, ByVal sName2 As String, ByVal sMatchcode As String, ByVal lNameType As Integer) As String

        If (sName1 = "") Then
            If (sName2 = "") Then
                msGetName = sMatchcode
            Else
                msGetName = sName2
            End If
        ElseIf sName2 <> "" Then
            Select Case lNameType
                Case 1
                    msGetName = sName1
                Case Else
                    msGetName = sName1 & ", " & sName2
            End Select
        Else
            msGetName = sName1
        End If

    End Function

#End Region

#Region "mAddTaxEntry"

    ''' <summary>
    ''' The first entry for a tax key stores the tax rounded with gcCurrRoundCash for oItem.sCurr
    ''' and the value unrounded. Later calls for that key add the tax unrounded and the value
    ''' rounded.
    ''' </summary>
    Private Shared Sub mAddTaxEntry(oItem As ASPWebShopItem, ByVal lTaxKey As Integer, _
                               ByVal cTax As Decimal, ByVal cValue As Decimal)
        Dim oTax As ASPWebShopTax

        ' If no entry exists yet, the failed lookup is passed over and oTax stays Nothing.
        On Error Resume Next
        oTax = CType(oItem.colTaxSums(wfTaxPrefix & lTaxKey), ASPWebShopTax)
        On Error GoTo 0

        If oTax Is Nothing Then
            oTax = New ASPWebShopTax
            oTax.cTax = gcCurrRoundCash(oItem.oClientInfo, cTax, oItem.sCurr)
            oTax.lTaxKey = lTaxKey
            oTax.cPrice = cValue
            oItem.colTaxSums.Add(oTax, wfTaxPrefix & lTaxKey, -1, -1)
        Else
            oTax.cTax = oTax.cTax + cTax
            oTax.cPrice = oTax.cPrice + (gcCurrRoundCash(oItem.oClientInfo, cValue, oItem.sCurr))
        End If

    End Sub

#End Region

#Region "mTaxDiscount"

    ''' <summary>
    ''' Scales the price and tax of every entry in place by (1 - discount/100). A 10 percent
    ''' discount turns 100 into 90; calling it twice compounds to 81.
    ''' </summary>
    Private Shared Sub mTaxDiscount(oItem As ASPWebShopItem, ByVal cDiscount As Decimal)
        Dim oTax As ASPWebShopTax

        For Each oTax In oItem.colTaxSums
            oTax.cPrice = oTax.cPrice * (1 - (cDiscount / 100))
            oTax.cTax = oTax.cTax * (1 - (cDiscount / 100))
        Next
    End Sub

#End Region

#Region "moGetNewXML"

    ''' <summary>
    ''' Returns a document holding only an empty root element named wfClientValueProductsRoot, the
    ''' element mAddNode searches for.
    ''' </summary>
    Private Shared Function moGetNewXML(oItem As ASPWebShopItem) As XmlDocument
        Dim oXML As New XmlDocument

        oXML.loadXML("<" & oItem.wfClientValueProductsRoot & "></" & oItem.wfClientValueProductsRoot & ">")


        moGetNewXML = oXML
        ' Clearing the local variable does not affect the document already returned.
        oXML = Nothing


    End Function

#End Region

#Region "moLoadXML"

    ''' <summary>
    ''' Uses the stored cart string when it is not empty. Otherwise it returns a new empty root from
    ''' moGetNewXML.
    ''' </summary>
    Private Shared Function moLoadXML(oItem As ASPWebShopItem) As XmlDocument
        Dim sXML As String
        Dim oXML As New XmlDocument

        sXML = gsCStr(gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValueProducts, ""))
        If sXML <> "" Then
            oXML.loadXML(sXML)

            moLoadXML = oXML
            oXML = Nothing
        Else
            moLoadXML = moGetNewXML(oItem)
        End If

    End Function

#End Region

#Region "mAddNode"

    ''' <summary>
    ''' Appends one product element under the root, with children in a fixed order: ID, quantity,
    ''' name, price, price decimals, decimals, memo, main variant, delivery date and order field.
    ''' </summary>
    Private Shared Sub mAddNode(oItem As ASPWebShopItem, _
                                ByVal oXML As XmlDocument, _
                                ByVal sID As String, _
                                ByVal cQuantity As Decimal, _
                                ByVal sProductDesc As String, _
                                ByVal cPrice As Decimal, _
                                ByVal lDecimals As Integer, _
                                ByVal sProductMemo _
                                As String, ByVal sProductMainVariantID As String, _
                                ByVal sVariantDesc As String, _
                                ByVal dtDeliveryDate As Date, _
                                ByVal sOrderField As String, _
                                ByVal lPriceDecimals As Integer)


        Dim oRoot As XmlNode
        Dim oProduct As XmlNode
        Dim oNode As XmlNode


        ' The "//" search finds the root at any depth; the document must already contain the root
        ' element.
        oRoot = oXML.selectSingleNode("//" & oItem.wfClientValueProductsRoot)

        oProduct = oXML.createElement(oItem.wfClientValueProductsProduct)
        oRoot.appendChild(oProduct)
        oNode = oXML.createElement(oItem.wfClientValueProductsProductID)
        oNode.text = sID
        oProduct.appendChild(oNode)
        oNode = oXML.createElement(oItem.wfClientValueProductsProductQuantity)
        oNode.text = gsCStr(cQuantity)
        oProduct.appendChild(oNode)
        oNode = oXML.createElement(oItem.wfClientValueProductsProductName)
        oNode.text = sProductDesc
        oProduct.appendChild(oNode)
        oNode = oXML.createElement(oItem.wfClientValueProductsProductPrice)
        oNode.text = gsCStr(cPrice)
        oProduct.appendChild(oNode)
        oNode = oXML.createElement(oItem.wfClientValueProductsProductPriceDecimals)
        ' The integer is converted to text implicitly.
        oNode.text = lPriceDecimals
        oProduct.appendChild(oNode)
        oNode = oXML.createElement(oItem.wfClientValueProductsProductDecimals)
        oNode.text = gsCStr(lDecimals)
        oProduct.appendChild(oNode)
        oNode = oXML.createElement(oItem.wfClientValueProductsProductMemo)
        oNode.text = sProductMemo
        oProduct.appendChild(oNode)
        oNode = oXML.createElement(oItem.wfClientValueProductsProductMainVariant)
        oNode.text = sVariantDesc
        oProduct.appendChild(oNode)
        oNode = oXML.createElement(oItem.wfClientValueProductsProductDeliveryDate)

        ' A midnight default date means no date was posted. In that case, if lead time is enabled
        ' and the delivery-group property is not empty, that property's value is used as a number
        ' of days: "3" gives today plus 3. Otherwise the default date is written.
        If dtDeliveryDate = #12:00:00 AM# Then

            Dim sLeadtime As String
            Dim lResult As Integer

            sLeadtime = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfEnableDeliveryGroup, 0, False)
            If gbCBool(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfEnableDeliveryLeadtime, 0, False)) And Not sLeadtime = "" Then
                dtDeliveryDate = DateAdd("d", glCInt(sLeadtime), Date.Today)
            End If
        End If


        ' The date is stored as text, either the posted date, the lead-time date or the default
        ' date.
        oNode.text = gsCStr(dtDeliveryDate)
        oProduct.appendChild(oNode)
        oNode = oXML.createElement(oItem.wfClientValueProductsProductOrderField)
        oNode.text = sOrderField
        oProduct.appendChild(oNode)

    End Sub

#End Region


#End Region

End Class
