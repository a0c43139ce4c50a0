' Keeps the shop's shopping cart as an XML document stored in a client value, and turns the step
' the customer just submitted into the next checkout step. mUpdateNode merges a product, and
' optionally one of its variants, into an existing cart node or hands it to mAddNode. mSaveDOM
' writes the document back. msGetText and mSetText read and write child element text without
' failing on missing tags. mlExecuteLastAction reads the last action from the posted form and runs
' that step's checks, saves or order execution. It reports problems through oItem.sErrMessage and
' oItem.bHasProducts and returns the step to show next.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DBData
Imports dorrador.Sys.Data.ProcedureParams
Imports dorrador.Sys.Data.ClientValues
Imports dorrador.Sys.DataModuleSupport
Imports dorrador.Sys.Main
Imports dorrador.Sys.Main.SysEvents
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.File
Imports dorrador.Sys.File.InfoFile
Imports dorrador.Sys.File.SysFileSystem
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.TypeTools
Imports dorrador.Sys.Tools.ProcessTools

Partial Public Class ASPWebShopShoppingCart

    ''' <summary>
    ''' Merges a product into the cart document, or adds it through mAddNode when no node with the
    ''' same key exists yet. The node keeps one total quantity plus a variant list, so each
    ''' variant's quantity is tracked separately under a shared node.
    ''' </summary>
    Private Shared Sub mUpdateNode(ByVal oItem As ASPWebShopItem, ByVal oXML As dorrador.Sys.Xml.XmlDocument, ByVal sID As String, ByVal cQuantity As Decimal, ByVal sProductDesc As String, ByVal cPrice As Decimal, ByVal lDecimals As Integer, ByVal sProductMemo As String, ByVal sProductMainVariantID As String, ByVal dtDeliveryDate As Date, ByVal sOrderField As String, ByVal lPriceDecimals As Integer)
        Dim sProduct As String = ""
        Dim sVariantFilter As String = ""
        Dim sVariantInfo As String = ""
        Dim cCheckQuantity As Decimal
        Dim bFound As Boolean
        Dim sVariantArray() As String
        Dim sVariant() As String
        Dim bFoundVariant As Boolean
        Dim oCartRoot As XmlNode
        Dim oProduct As XmlNode
        Dim oEntry As XmlNode
        Dim i As Integer
        Dim sVariantInfoNew As String = ""


        ' The cart key is the product ID, a semicolon, and the variant ID only when the product
        ' has a nonzero VariantPrices value. Variants with their own prices therefore get separate
        ' nodes, while other variants share the "ID;" node. Example: product 12, variant 3 with
        ' VariantPrices set gives "12;3"; without VariantPrices it gives "12;".
        If Not sProductMainVariantID = "" And Not sProductMainVariantID = "0" Then
            bFound = glGetDBValue(oItem.oClientInfo, "VariantPrices", "tdProducts", "ProductID=" & glCInt(sID)) <> 0
            If bFound Then
                sProduct = sID & ";" & sProductMainVariantID
            Else
                sProduct = sID & ";"
            End If
            ' The variant description is looked up whenever a real variant ID is given, even when
            ' the variants share one node, because it goes into the node's variant list.
            sVariantInfo = gsGetDBValue(oItem.oClientInfo, "VariantDesc", "tdProductVariants", "VariantID=" & glCInt(sProductMainVariantID) & " AND ProductID=" & glCInt(sID))
        Else
            sProduct = sID & ";"
        End If

        oCartRoot = oXML.selectSingleNode("//" & oItem.wfClientValueProductsRoot)
        ' XPath that selects the product element whose ID child text equals the key built above,
        ' e.g. //Root/Product[ID="12;3"] with the configured element names.
        sVariantFilter = "//" & oItem.wfClientValueProductsRoot & "/" & oItem.wfClientValueProductsProduct & "[" & oItem.wfClientValueProductsProductID & "=""" & sProduct & """]"
        oProduct = oXML.selectSingleNode(sVariantFilter)
        If oProduct Is Nothing Then
            ' A new node starts its variant list with a single record built from the variant ID,
            ' the quantity and the looked-up description. Without a variant the list stays empty.
            If Not sProductMainVariantID = "" Then
                sVariantInfoNew = oItem.sShoppingCartVariantInfo("", CInt(sProductMainVariantID), cQuantity, sVariantInfo)
            Else
                sVariantInfoNew = ""
            End If
            ASPWebShopShoppingCart.mAddNode(oItem, oXML, sProduct, cQuantity, sProductDesc, cPrice, lDecimals, sProductMemo, sProductMainVariantID, sVariantInfoNew, dtDeliveryDate, sOrderField, lPriceDecimals)
        Else
            ' The main-variant element holds records separated by "$;$", each with fields
            ' separated by "$,$": field 0 is the variant ID, field 1 its quantity, field 2 its
            ' info text.
            oEntry = oProduct.selectSingleNode(oItem.wfClientValueProductsProductMainVariant)
            If Not oEntry.text = "" Then
                sVariantArray = Split(oEntry.text, "$;$")
                For i = 0 To UBound(sVariantArray)
                    sVariant = Split(sVariantArray(i), "$,$")
                    ' The matching variant's stored quantity is replaced by the new quantity, not
                    ' added to it. Other records are copied unchanged and their quantities summed.
                    ' Example: "3$,$2$,$A$;$5$,$1$,$B" updated with variant 3 and quantity 4 gives
                    ' a total of 4 + 1 = 5.
                    If sVariant(0) = sProductMainVariantID Then
                        cCheckQuantity += cQuantity
                        sVariantInfoNew = oItem.sShoppingCartVariantInfo(sVariantInfoNew, CInt(sProductMainVariantID), cQuantity, gsCStr(sVariant(2)))
                        bFoundVariant = True
                    Else
                        cCheckQuantity += gcCCur(sVariant(1))
                        If Not sVariantInfoNew = "" Then sVariantInfoNew += "$;$"
                        sVariantInfoNew += sVariantArray(i)
                    End If
                Next i
                ' A variant not yet in the list is appended with the new quantity, which is added
                ' to the total.
                If Not bFoundVariant Then
                    cCheckQuantity += cQuantity
                    sVariantInfoNew = oItem.sShoppingCartVariantInfo(sVariantInfoNew, CInt(sProductMainVariantID), cQuantity, sVariantInfo)
                    bFoundVariant = True
                End If
            Else
                ' With an empty variant list the node has no variants, so the new quantity simply
                ' becomes the node quantity and the list stays empty.
                cCheckQuantity = cQuantity
            End If
            ' Every child element read here must exist on the product node, because its text is
            ' set without the Nothing check that mSetText does.
            oEntry.text = sVariantInfoNew

            'Restgliche Properties eintragen
            oEntry = oProduct.selectSingleNode(oItem.wfClientValueProductsProductQuantity)
            ' The node quantity is the sum over all variant records, so it stays consistent with
            ' the variant list just written.
            oEntry.text = gsCStr(cCheckQuantity)
            oEntry = oProduct.selectSingleNode(oItem.wfClientValueProductsProductName)
            oEntry.text = sProductDesc
            oEntry = oProduct.selectSingleNode(oItem.wfClientValueProductsProductPrice)
            oEntry.text = gsCStr(cPrice)
            oEntry = oProduct.selectSingleNode(oItem.wfClientValueProductsProductPriceDecimals)
            oEntry.text = gsCStr(lPriceDecimals)
            oEntry = oProduct.selectSingleNode(oItem.wfClientValueProductsProductMemo)
            oEntry.text = sProductMemo

            ' The "<EMPTY>" marker means the caller has no order field value, so the existing one
            ' is kept rather than overwritten.
            If Not sOrderField = "<EMPTY>" Then
                oEntry = oProduct.selectSingleNode(oItem.wfClientValueProductsProductOrderField)
                oEntry.text = sOrderField
            End If
        End If
    End Sub
    ''' <summary>
    ''' The before-event fires before serializing, so handlers of "Webshop"/"SaveCart" receive the
    ''' live document and any change they make is what gets stored.
    ''' </summary>
    Private Shared Sub mSaveDOM(ByVal oItem As ASPWebShopItem, ByVal oXML As dorrador.Sys.Xml.XmlDocument)
        gbRaiseBeforeEventObject(oItem.oClientInfo, "Webshop", "SaveCart", "", oXML)
        gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueProducts, oXML.xml)
    End Sub
    ''' <summary>
    ''' Returns "" both when the tag is missing (selectSingleNode gives Nothing and .text throws)
    ''' and on any other exception, so callers can treat absent and empty values alike.
    ''' </summary>
    Private Shared Function msGetText(ByVal oNode As dorrador.Sys.Xml.XmlNode, ByVal sTag As String) As String
        Dim oEntry As XmlNode
        Try
            oEntry = oNode.selectSingleNode(sTag)
            msGetText = oEntry.text
        Catch ex As Exception
            msGetText = ""
        End Try
        oEntry = Nothing
    End Function
    ''' <summary>
    ''' A missing tag is silently ignored, so callers may set optional elements without checking for
    ''' them first.
    ''' </summary>
    Private Shared Sub mSetText(ByVal oNode As XmlNode, ByVal sTag As String, ByVal sValue As String)
        Dim oEntry As XmlNode

        oEntry = oNode.selectSingleNode(sTag)
        If Not oEntry Is Nothing Then oEntry.text = sValue
        oEntry = Nothing
    End Sub

    ''' <summary>
    ''' Handles the step that was just posted and returns the step to display next; the default
    ''' result is DoneOK. Errors are collected in oItem.sErrMessage, and any failed check returns
    ''' Refresh or an earlier step. lNextAction is the step the customer is heading to and decides
    ''' which checks apply.
    ''' </summary>
    Public Shared Function mlExecuteLastAction(ByVal oItem As ASPWebShopItem, ByVal lNextAction As wfEnumShoppingCartActionRefresh) As wfEnumShoppingCartActionRefresh
        Dim oNodeEntry As XmlNode
        Dim oFormVar As ASPWebShopFormParam
        Dim lProductID As Integer
        Dim bIsOK As Boolean
        Dim sErrMsg As String
        Dim sSubMsg As String
        Dim sOrderPosID As String
        Dim sProducts As String
        Dim sFilterOrCust As String
        Dim sFilterOrderPosID As String
        Dim sProductDesc As String
        Dim oXML As XmlDocument
        Dim oNodeRoot As XmlNode

        'Refresh
        On Error Resume Next
        ' The hidden form field names the posted step. If it is missing, the lookup error is
        ' swallowed and lLastShoppingAction keeps its previous value.
        oFormVar = oItem.colFormParameter("HIDDENCurrentAction")
        oItem.lLastShoppingAction = oFormVar.sValue
        On Error GoTo 0

        'Error-Wert retun
        If oItem.lLastShoppingAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionDoneError Then
            ' After a DoneError post, the LastAction query-string value takes over when it can be
            ' read. The cart is reloaded so bHasProducts reflects the stored products.
            On Error Resume Next
            oItem.lLastShoppingAction = oItem.oRequest.QueryString("LastAction")
            On Error GoTo 0
            oXML = moLoadXML(oItem)
            oNodeRoot = oXML.selectSingleNode("//" & oItem.wfClientValueProductsRoot)
            oItem.bHasProducts = oNodeRoot.selectNodes(oItem.wfClientValueProductsProduct).length > 0
        End If
        mlExecuteLastAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionDoneOK

        ' Each case validates or saves the data of the step just left; several cases change the
        ' result only when the next step depends on that data.
        Select Case oItem.lLastShoppingAction
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionDoneOK
                ' The checks below apply only when the customer moves on to ordering.
                If lNextAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionOrder Then
                    ' Unless the property is "-1", the chkAGBOK checkbox must have been posted.
                    ' Browsers do not post unchecked checkboxes, so its absence means it was not
                    ' ticked.
                    If Not oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropAGBPopup) = "-1" Then
                        On Error Resume Next
                        ' Resetting to Nothing first keeps a failed lookup from leaving the
                        ' previous form parameter in oFormVar, which would wrongly pass the check.
                        oFormVar = Nothing
                        oFormVar = oItem.colFormParameter("chkAGBOK")
                        On Error GoTo 0
                        If oFormVar Is Nothing Then
                            oItem.sErrMessage = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropAGBError, , True)
                            mlExecuteLastAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionRefresh

                            oXML = moLoadXML(oItem)
                            oNodeRoot = oXML.selectSingleNode("//" & oItem.wfClientValueProductsRoot)
                            oItem.bHasProducts = oNodeRoot.selectNodes(oItem.wfClientValueProductsProduct).length > 0
                        End If
                    End If
                    ' With this property set to "-1", the chkWRROK checkbox is required too. Its
                    ' message is joined to any earlier one with "<BR>" so both show at once.
                    If oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropWithdrawalRules) = "-1" Then
                        On Error Resume Next
                        oFormVar = Nothing
                        oFormVar = oItem.colFormParameter("chkWRROK")
                        On Error GoTo 0
                        If oFormVar Is Nothing Then
                            If Not oItem.sErrMessage = "" Then oItem.sErrMessage = oItem.sErrMessage & "<BR>"
                            oItem.sErrMessage = oItem.sErrMessage & oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropWithdrawalRulesError, , True)
                            mlExecuteLastAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionRefresh

                            oXML = moLoadXML(oItem)
                            oNodeRoot = oXML.selectSingleNode("//" & oItem.wfClientValueProductsRoot)
                            oItem.bHasProducts = oNodeRoot.selectNodes(oItem.wfClientValueProductsProduct).length > 0
                        End If
                    End If

                    mbRefresh(oItem)

                    ' The stock check runs only when no earlier error exists, so one message is
                    ' shown at a time.
                    If oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropStockCheck) = "-1" And oItem.sErrMessage = "" Then
                        If Not mbCheckQuantity(oItem) Then
                            oItem.sErrMessage = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropQuantity, , True)
                            mlExecuteLastAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionRefresh
                        End If
                    End If

                    ' The cart counts as empty when it has no product nodes or when any node has
                    ' quantity 0. Example: quantities 2 and 0 set bHasProducts to False and show
                    ' the no-product error.
                    If oItem.sErrMessage = "" Then
                        oXML = moLoadXML(oItem)
                        oNodeRoot = oXML.selectSingleNode("//" & oItem.wfClientValueProductsRoot)
                        oItem.bHasProducts = True
                        If oNodeRoot.selectNodes(oItem.wfClientValueProductsProduct).length > 0 Then
                            For Each oNodeEntry In oNodeRoot.selectNodes(oItem.wfClientValueProductsProduct)
                                If gcCCur(msGetText(oNodeEntry, oItem.wfClientValueProductsProductQuantity)) = 0 Then
                                    oItem.bHasProducts = False
                                End If
                            Next oNodeEntry
                        Else
                            oItem.bHasProducts = False
                        End If
                        If Not oItem.bHasProducts Then
                            oItem.sErrMessage = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropNoProductError, , True)
                            mlExecuteLastAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionRefresh
                        End If
                        oXML = Nothing
                        oNodeRoot = Nothing
                    End If

                    ' Order position ID checks run only when the max-order property is above zero,
                    ' no error exists yet, and the order position ID is configured as the
                    ' max-order field.
                    If oItem.oProp.glGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropPopupItemMaxOrder) > 0 Then
                        If oItem.sErrMessage = "" Then
                            If oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropOrderPosIDIsMaxOrderField) = -1 Then
                                oXML = moLoadXML(oItem)
                                oNodeRoot = oXML.selectSingleNode("//" & oItem.wfClientValueProductsRoot)

                                ' Both exception values are SQL conditions appended after "AND" in
                                ' database lookups. A product is checked only if it matches the
                                ' product condition and the customer does not match the customer
                                ' condition, wherever the condition is set.
                                sProducts = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropPopupItemMaxOrderExceptProducts, , False)
                                sFilterOrCust = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropPopupItemMaxOrderExceptCustomers, , False)
                                sFilterOrderPosID = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropOrderPosID)
                                sErrMsg = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropOrderPosIDUniqueError, , True)

                                oItem.bHasProducts = True
                                For Each oNodeEntry In oNodeRoot.selectNodes(oItem.wfClientValueProductsProduct)
                                    bIsOK = True
                                    ' The stored cart ID may be "12;3", so glCInt determines which
                                    ' number is used in the product lookup.
                                    lProductID = glCInt(msGetText(oNodeEntry, oItem.wfClientValueProductsProductID))
                                    If Not sProducts = "" Then
                                        If Not gbDBExists(oItem.oClientInfo, "ProductID", "tdProducts", "ProductID=" & lProductID & " AND " & sProducts) Then bIsOK = False
                                    End If
                                    If Not sFilterOrCust = "" Then
                                        If gbDBExists(oItem.oClientInfo, "CustomerID", "tdCustomers", "CustomerID=" & oItem.lCustomerID & " AND " & sFilterOrCust) Then bIsOK = False
                                    End If
                                    If bIsOK Then
                                        sProductDesc = msGetText(oNodeEntry, oItem.wfClientValueProductsProductName)

                                        ' wfMaxOrderNo checks nothing. wfMaxOrderOnlyAddIn only
                                        ' requires a non-empty order field. The two webshop types
                                        ' also require that the value is not already used in
                                        ' tdSalesOrderPos under the configured column.
                                        Select Case oItem.oProp.glGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropPopupItemMaxOrder)
                                            Case ASPWebShopEnum.wfEnumMaxOrderType.wfMaxOrderNo

                                            Case ASPWebShopEnum.wfEnumMaxOrderType.wfMaxOrderOnlyAddIn
                                                sOrderPosID = msGetText(oNodeEntry, oItem.wfClientValueProductsProductOrderField)
                                                If sOrderPosID = "" Then
                                                    ' The translated message has $1$ for the field name
                                                    ' and $2$ for the product description. A later
                                                    ' product's message replaces an earlier one rather
                                                    ' than adding to it.
                                                    sSubMsg = gsTranslateUserLanguage(oItem.oClientInfo, "Der Wert des Feldes $1$ wurde nicht überall gesetzt. ($2$)", oItem.sLanguage)
                                                    sSubMsg = Replace(sSubMsg, "$1$", sFilterOrderPosID)
                                                    sSubMsg = Replace(sSubMsg, "$2$", sProductDesc)
                                                    oItem.sErrMessage = sSubMsg
                                                    mlExecuteLastAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionRefresh
                                                End If

                                            Case ASPWebShopEnum.wfEnumMaxOrderType.wfMaxOrderOnlyWebshop, ASPWebShopEnum.wfEnumMaxOrderType.wfMaxOrderOnlyWebshopOrAddIn
                                                sOrderPosID = msGetText(oNodeEntry, oItem.wfClientValueProductsProductOrderField)
                                                If sOrderPosID = "" Then
                                                    sSubMsg = gsTranslateUserLanguage(oItem.oClientInfo, "Der Wert des Feldes $1$ wurde nicht überall gesetzt. ($2$)", oItem.sLanguage)
                                                    sSubMsg = Replace(sSubMsg, "$1$", sFilterOrderPosID)
                                                    sSubMsg = Replace(sSubMsg, "$2$", sProductDesc)
                                                    oItem.sErrMessage = sSubMsg
                                                    mlExecuteLastAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionRefresh
                                                End If
                                                ' The uniqueness lookup is skipped once any error is
                                                ' set, so after the first failure only empty-field
                                                ' checks continue for the remaining products.
                                                If oItem.sErrMessage = "" Then
                                                    ' The column name comes from the shop property as
                                                    ' is, while the compared value is quoted through
                                                    ' gsStr2Sql.
                                                    If gbDBExists(oItem.oClientInfo, "OrderPosID", "tdSalesOrderPos", sFilterOrderPosID & "=" & gsStr2Sql(sOrderPosID)) Then
                                                        sSubMsg = gsTranslateUserLanguage(oItem.oClientInfo, "Der Wert des Feldes $1$ wurde schon einmal verwendet. ($2$)", oItem.sLanguage)
                                                        sSubMsg = Replace(sSubMsg, "$1$", sFilterOrderPosID)
                                                        sSubMsg = Replace(sSubMsg, "$2$", sProductDesc)
                                                        oItem.sErrMessage = sSubMsg
                                                        mlExecuteLastAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionRefresh
                                                    End If
                                                End If
                                        End Select
                                    End If
                                Next oNodeEntry
                                oXML = Nothing
                                oNodeRoot = Nothing
                            End If
                        End If
                    End If
                End If

                ' Staying on the cart page repeats the stock check and recomputes bHasProducts the
                ' same way as above, but an empty cart sets no error message here.
                If lNextAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionDoneOK Then
                    If oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropStockCheck) = "-1" And oItem.sErrMessage = "" Then
                        If Not mbCheckQuantity(oItem) Then
                            oItem.sErrMessage = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropQuantity, , True)
                            mlExecuteLastAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionRefresh
                        End If
                    End If
                    oXML = moLoadXML(oItem)
                    oNodeRoot = oXML.selectSingleNode("//" & oItem.wfClientValueProductsRoot)
                    oItem.bHasProducts = True
                    If oNodeRoot.selectNodes(oItem.wfClientValueProductsProduct).length > 0 Then
                        For Each oNodeEntry In oNodeRoot.selectNodes(oItem.wfClientValueProductsProduct)
                            If gcCCur(msGetText(oNodeEntry, oItem.wfClientValueProductsProductQuantity)) = 0 Then
                                oItem.bHasProducts = False
                            End If
                        Next oNodeEntry
                    Else
                        oItem.bHasProducts = False
                    End If
                End If

            ' Posted address data is validated into a fresh address object and the customer is
            ' saved either way. On failure the customer is sent back to the order step only when
            ' moving forward to shipping, payment or final. Otherwise the message is cleared so
            ' moving elsewhere shows no error.
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionEnterAddress
                oXML = moLoadXML(oItem)
                oNodeRoot = oXML.selectSingleNode("//" & oItem.wfClientValueProductsRoot)
                oItem.bHasProducts = oNodeRoot.selectNodes(oItem.wfClientValueProductsProduct).length > 0
                oItem.oAddressInfo = New ASPWebShopAddressInfo
                ' On failure oAddressInfo stays on oItem with its data. On success it is released
                ' after saving.
                If Not oItem.oAddressInfo.gbValidateInput(oItem) Then
                    If oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionShipping Or oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPayment Or oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionFinal Then
                        mlExecuteLastAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionOrder
                    Else
                        oItem.oAddressInfo.sMsg = ""
                    End If
                    oItem.oAddressInfo.gSaveCustomer(oItem)
                Else
                    oItem.oAddressInfo.gSaveCustomer(oItem)
                    oItem.oAddressInfo = Nothing
                End If

            ' The payment data is validated and saved either way. A failure sends the customer
            ' back to payment only when heading to the final step, and oPaymentInfo stays on oItem
            ' in both branches.
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPayment
                oItem.oPaymentInfo = New ASPWebShopPaymentInfo
                If Not oItem.oPaymentInfo.gbValidateInput(oItem) Then
                    If oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionFinal Then
                        mlExecuteLastAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPayment
                    Else
                        oItem.oPaymentInfo.sMsg = ""
                    End If
                    oItem.oPaymentInfo.gSavePayment(oItem)
                Else
                    oItem.oPaymentInfo.gSavePayment(oItem)
                End If

            ' bShipping marks this as the delivery address. A failure sends the customer back to
            ' shipping only when heading to payment. The address object is released in both
            ' branches after saving.
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionReceiver
                oItem.oAddressInfo = New ASPWebShopAddressInfo
                oItem.oAddressInfo.bShipping = True
                If Not oItem.oAddressInfo.gbValidateInput(oItem) Then
                    If oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPayment Then
                        mlExecuteLastAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionShipping
                    Else
                        oItem.oAddressInfo.sMsg = ""
                    End If
                    oItem.oAddressInfo.gSaveCustomer(oItem)
                    oItem.oAddressInfo = Nothing
                Else
                    oItem.oAddressInfo.gSaveCustomer(oItem)
                    oItem.oAddressInfo = Nothing
                End If

            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionFinal
                ' The order runs only when moving on to the thanks page. On success the stored
                ' cart and payment values are cleared so a new cart starts empty.
                If lNextAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionThanks Then
                    If ASPWebShopProcessOrder.gbExecuteOrder(oItem, True) Then
                        gbClearClientValue(oItem.oClientInfo, oItem.wfClientValueProducts)
                        gbClearClientValue(oItem.oClientInfo, oItem.wfClientValuePayment)
                    End If

                    ' An order ID of -1 after execution sends the customer back to the cart with
                    ' Refresh.
                    If oItem.lOrderID = -1 Then mlExecuteLastAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionRefresh
                End If

            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPaymentAddin
                ' The order runs with False as its second argument. Its result is ignored and the
                ' method returns DoneOK.
                If lNextAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPaymentAddin Then
                    ASPWebShopProcessOrder.gbExecuteOrder(oItem, False)
                End If
            ' Same handling as address entry, except only a move towards shipping sends the
            ' customer back to the order step, and the cart is not reloaded.
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionOrderEdit

                oItem.oAddressInfo = New ASPWebShopAddressInfo
                If Not oItem.oAddressInfo.gbValidateInput(oItem) Then
                    If oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionShipping Then
                        mlExecuteLastAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionOrder
                    Else
                        oItem.oAddressInfo.sMsg = ""
                    End If
                    oItem.oAddressInfo.gSaveCustomer(oItem)
                Else
                    oItem.oAddressInfo.gSaveCustomer(oItem)
                    oItem.oAddressInfo = Nothing
                End If

            ' Same address validation as the order-edit case, used when returning from payment to
            ' the cart.
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPaymentReturnCart
                oItem.oAddressInfo = New ASPWebShopAddressInfo
                If Not oItem.oAddressInfo.gbValidateInput(oItem) Then
                    If oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionShipping Then
                        mlExecuteLastAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionOrder
                    Else
                        oItem.oAddressInfo.sMsg = ""
                    End If
                    oItem.oAddressInfo.gSaveCustomer(oItem)
                Else
                    oItem.oAddressInfo.gSaveCustomer(oItem)
                    oItem.oAddressInfo = Nothing
                End If

            ' Delivery-address variant of the return-to-cart flow, handled like the receiver case.
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionReceiverReturnCart
                oItem.oAddressInfo = New ASPWebShopAddressInfo
                oItem.oAddressInfo.bShipping = True
                If Not oItem.oAddressInfo.gbValidateInput(oItem) Then
                    If oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPayment Then
                        mlExecuteLastAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionShipping
                    Else
                        oItem.oAddressInfo.sMsg = ""
                    End If
                    oItem.oAddressInfo.gSaveCustomer(oItem)
                    oItem.oAddressInfo = Nothing
                Else
                    oItem.oAddressInfo.gSaveCustomer(oItem)
                    oItem.oAddressInfo = Nothing
                End If

            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionFinalReturnCart

                ' The cart and payment values are cleared whether or not gbExecuteFinal succeeds.
                ' The order ID value is cleared only when it fails.
                If lNextAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionThanks Then
                    If oItem.gbExecuteFinal() Then
                    Else
                        gbClearClientValue(oItem.oClientInfo, oItem.wfClientValueOrderID)
                    End If
                    gbClearClientValue(oItem.oClientInfo, oItem.wfClientValueProducts)
                    gbClearClientValue(oItem.oClientInfo, oItem.wfClientValuePayment)

                ElseIf lNextAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionDoneOK Then
                    mlExecuteLastAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPaymentAddin
                ElseIf lNextAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPaymentReturnCart Then
                    mlExecuteLastAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPaymentReturnCart
                End If

            ' Reached only while the last action still reads DoneError after the query-string
            ' override. A fixed message is set and the payment error step is returned.
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionDoneError
                oItem.sErrMessage = "Fehler im Zahlungssystem"
                mlExecuteLastAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPaymentError
        End Select
    End Function

    ''' <summary>
    ''' Builds the link to the action page opened by wfActionAGB, as an image link when an image is
    ''' configured and otherwise as a text link.
    ''' </summary>
    Private Shared Function msGetAGBLink(ByVal oItem As ASPWebShopItem) As String
        Dim sAGBLink As String
        Dim sImage As String
        Dim sImageAlt As String
        sAGBLink = oItem.oImageRef.gsGetImageInfo(oItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeCartAGB, False, "")
        ' The image info is expected as "image;alt text". Index 1 needs at least one semicolon in
        ' the returned string, or the Split lookup fails.
        sImage = Split(sAGBLink, ";")(0)
        sImageAlt = Split(sAGBLink, ";")(1)

        If Not sImage = "" Then
            msGetAGBLink = ASPWebShopLink.sGetImageLink(oItem, "", oItem.sGroup, oItem.sLanguage, ASPWebShopEnum.wfEnumActionType.wfActionAGB, sImage, sImageAlt, "")
        Else
            ' Without an image, the link text comes from the GTC text property. If that is empty,
            ' a fixed default text is used, translated into the user's language.
            sImageAlt = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropGTCText, 0, False)
            If sImageAlt = "" Then
                sImageAlt = "Allgemeine Geschäftsbedingungen"
                sImageAlt = gsTranslateUserLanguage(oItem.oClientInfo, sImageAlt, oItem.sLanguage)
            End If

            msGetAGBLink = ASPWebShopLink.gsGetLink(oItem, sImageAlt, "", oItem.sGroup, oItem.sLanguage, ASPWebShopEnum.wfEnumActionType.wfActionAGB, "")
        End If
    End Function


End Class
