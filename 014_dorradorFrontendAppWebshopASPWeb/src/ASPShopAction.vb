' Turns a posted webshop form into an action for the current request. gSetRunAction checks which
' button keys are among the item's form parameters and sets the action type (lType) and cart step
' (lAction). It then calls gSetSearchInfo, which decides whether a product search runs, keeps the
' search as a small XML string in the client values, and for the search page builds an extra SQL
' filter through msGetSearchAdd. Every method reads and writes the same ASPWebShopItem, so the
' order of the checks decides which setting wins. mSetDefaultAction and mbLoadSearch restore
' earlier state: the last cart step from a hidden field, and the last search from stored client
' values.
Imports System.Text.RegularExpressions
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

''' <summary>
''' Has only shared members and keeps no state of its own; all results are written to the
''' ASPWebShopItem passed in.
''' </summary>
Public Class ASPShopAction

    ''' <summary>
    ''' The checks run in a fixed order and each match overwrites lType and lAction, so when several
    ''' button keys are posted the last match wins; posting both the refresh and the order key ends
    ''' as Order.
    ''' </summary>
    Public Shared Sub gSetRunAction(ByVal oItem As ASPWebShopItem)
        ' Under Resume Next, a lookup of a missing key that raises an error skips its assignment.
        ' Resetting oParam to Nothing before each lookup is therefore what makes the following
        ' check fail; without the reset, an earlier hit would carry into every later check.
        On Error Resume Next
        Dim oParam As ASPWebShopFormParam
        oParam = oItem.colFormParameter(oItem.wfShoppingCartRefresh)
        If Not oParam Is Nothing Then
            oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionShoppingCart
            oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionRefresh
        End If
        oParam = Nothing
        oParam = oItem.colFormParameter(oItem.wfShoppingCartOrder)
        If Not oParam Is Nothing Then
            oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionShoppingCart
            oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionOrder
        End If
        oParam = Nothing
        oParam = oItem.colFormParameter(oItem.wfShoppingCartDelCart)
        If Not oParam Is Nothing Then
            oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionShoppingCart
            oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionDelCart
        End If
        oParam = Nothing
        oParam = oItem.colFormParameter(oItem.wfShoppingCartAdd)
        If Not oParam Is Nothing Then
            oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionShoppingCart
            oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionAdd
        End If
        oParam = Nothing
        oParam = oItem.colFormParameter(oItem.wfShoppingCartLoadAddress)
        If Not oParam Is Nothing Then
            oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionShoppingCart
            oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionLoadAddress
        End If
        oParam = Nothing
        oParam = oItem.colFormParameter(oItem.wfShoppingCartGetDouble)
        If Not oParam Is Nothing Then
            oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionShoppingCart
            oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionGetDouble
        End If
        oParam = Nothing
        oParam = oItem.colFormParameter(oItem.wfShoppingCartLoadAddressDelivery)
        If Not oParam Is Nothing Then
            oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionShoppingCart
            oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionLoadAddressDelivery
        End If
        oParam = Nothing
        oParam = oItem.colFormParameter(oItem.wfShoppingCartShipping)
        If Not oParam Is Nothing Then
            oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionShoppingCart
            oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionShipping
        End If
        oParam = Nothing
        oParam = oItem.colFormParameter(oItem.wfShoppingCartPayment)
        If Not oParam Is Nothing Then
            oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionShoppingCart
            oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPayment
        End If
        oParam = Nothing
        oParam = oItem.colFormParameter(oItem.wfShoppingCartFinal)
        If Not oParam Is Nothing Then
            oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionShoppingCart
            oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionFinal
        End If
        oParam = Nothing
        oParam = oItem.colFormParameter(oItem.wfShoppingCartThanks)
        If Not oParam Is Nothing Then
            oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionShoppingCart
            ' The payment info is created and filled from the customer only on the first Thanks
            ' request; later requests reuse the existing object.
            If oItem.oPaymentInfo Is Nothing Then
                oItem.oPaymentInfo = New ASPWebShopPaymentInfo
                oItem.oPaymentInfo.gReadCustomer(oItem)
            End If
            ' A true result reads the order ID from the client values, with 0 as the default. A
            ' nonzero ID goes to the thanks step and 0 goes to the payment add-in step. A false
            ' result goes straight to thanks.
            If oItem.oPaymentInfo(oItem) Then
                oItem.lOrderID = glGetClientValue(oItem.oClientInfo, oItem.wfClientValueOrderID, 0)
                If oItem.lOrderID Then
                    oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionThanks
                Else
                    oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPaymentAddin
                End If
            Else
                oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionThanks
            End If
        End If
        oParam = Nothing
        oParam = oItem.colFormParameter(oItem.wfShoppingCartShopError)
        If Not oParam Is Nothing Then
            oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionShoppingCart
            oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionShopError
        End If
        oParam = Nothing
        oParam = oItem.colFormParameter(oItem.wfShoppingCartShopShow)
        If Not oParam Is Nothing Then
            oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionShoppingCart
            oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionDoneOK
        End If
        oParam = Nothing
        ' The B2B and feedback keys set their own action types rather than the cart type, with
        ' lAction set to DoneOK.
        oParam = oItem.colFormParameter(oItem.wfB2BLogin)
        If Not oParam Is Nothing Then
            oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionStart
            oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionDoneOK
        End If
        oParam = Nothing
        oParam = oItem.colFormParameter(oItem.wfB2BGetPWD)
        If Not oParam Is Nothing Then
            oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionSendPWD
            oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionDoneOK
        End If
        oParam = Nothing
        oParam = oItem.colFormParameter(oItem.wfB2BLogoff)
        If Not oParam Is Nothing Then
            oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionB2BLogoff
            oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionDoneOK
        End If
        oParam = Nothing
        oParam = oItem.colFormParameter(oItem.wfSendFeedback)
        If Not oParam Is Nothing Then
            oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionSendFeedback
            oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionDoneOK
        End If
        oParam = Nothing
        ' A country change is handled as a cart step so the cart is recalculated.
        oParam = oItem.colFormParameter(oItem.wfChangeCountry)
        If Not oParam Is Nothing Then
            oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionShoppingCart
            oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionRecalcChangeCountry
        End If
        oParam = Nothing
        ' Any key starting with the product-detail prefix selects the detail view, and the rest of
        ' the key becomes sParam; with prefix P, the key P123 gives sParam "123". If several keys
        ' match, the last one wins.
        For Each oParam In oItem.colFormParameter
            If Left$(oParam.sKey, Len(oItem.wfProductDetail)) = oItem.wfProductDetail Then
                oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionProductDetails
                oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionNone
                oItem.sParam = Mid$(oParam.sKey, Len(oItem.wfProductDetail) + 1)
            End If
        Next


        '### now we have to check if there's a search to run  ###
        gSetSearchInfo(oItem)
        On Error GoTo 0
    End Sub
    '######################################################################
    Public Shared Sub gSetSearchInfo(ByVal oItem As ASPWebShopItem)
        ' Runs after gSetRunAction and may replace its lType and lAction. Search text comes from
        ' three sources in this order: the posted txtSearch field, the stored simple search, and
        ' the stored search-page search.
        On Error Resume Next
        Dim oParam As ASPWebShopFormParam
        Dim bRedoSearch As Boolean
        Dim bGoSearch As Boolean
        Dim bantCountSearchdirect As Boolean
        Dim sSearch As String
        Dim sTemp As String
        ' we have to check the searchtext
        For Each oParam In oItem.colFormParameter
            ' A posted product-ID field with any value other than "0" marks a direct product
            ' request; this matters only in the error branch further down.
            If Left$(oParam.sKey, Len(oItem.wfProductID)) = oItem.wfProductID Then
                If oParam.sValue <> "0" Then
                    bantCountSearchdirect = True
                End If

            End If
        Next

        ' If txtSearch is missing, the error skips this whole assignment and sSearchProducts keeps
        ' its previous value.
        oItem.sSearchProducts = CType(oItem.colFormParameter("txtSearch"), ASPWebShopFormParam).sValue
        oParam = Nothing
        oParam = oItem.colFormParameter(oItem.wfProductSearch)
        If Not oParam Is Nothing Then
            ' The search button starts a new search only when the text is non-empty and differs
            ' from the item's sSearchText; otherwise the stored search is considered.
            If Not oItem.sSearchProducts = oItem.sSearchText And Not oItem.sSearchProducts = "" Then
                oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionProducts
                oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionNone
                bGoSearch = True
            Else
                ' if empty we have to check if we have searchpage
                mbLoadSearch(oItem, oItem.wfClientValueSearch)
                ' If nothing is stored either, the last cart step is restored from the hidden
                ' field and the start page is shown. Otherwise the stored search is replayed
                ' without saving it again.
                If oItem.sSearchProducts = "" Then
                    mSetDefaultAction(oItem)
                    oItem.sSearchProducts = ""
                    oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionStart
                Else
                    oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionProducts
                    oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionNone
                    bRedoSearch = True
                End If
            End If
        Else
            ' Without the search button, search text alone starts a search, but only if no earlier
            ' check has already chosen an action.
            If Not oItem.sSearchProducts = "" And oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionNone Then
                oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionProducts
                bGoSearch = True
            Else
                ' A direct product request that ended in DoneError is turned into a cart Add. An
                ' add-in may claim the request first; if it sets an action type, the method
                ' returns at once and no search handling runs.
                If bantCountSearchdirect And oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionDoneError Then
                    If oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionNone Then
                        ASPWebShopAddIns.gbSetAddDefaultInAction(oItem)
                        If oItem.lType <> ASPWebShopEnum.wfEnumActionType.wfActionNone Then
                            Exit Sub
                        End If
                    End If
                    oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionShoppingCart
                    oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionAdd
                End If
                ' Loads the stored simple search, which may replace the posted text; it is
                ' replayed only if it is non-empty and differs from sSearchText.
                mbLoadSearch(oItem, oItem.wfClientValueSearch)
                If Not oItem.sSearchProducts = "" And Not oItem.sSearchProducts = oItem.sSearchText Then
                    bRedoSearch = True
                Else
                    If Not bantCountSearchdirect And oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionStart Then
                        oItem.sSearchProducts = ""
                        If oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionStart Then
                            oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionStart
                        End If
                    End If
                End If
            End If
        End If
        ' The checkbox flags are read from the form only when the stored search is not being
        ' replayed, because mbLoadSearch has already set them from the stored XML.
        If Not bRedoSearch Then
            ' search checks
            oParam = Nothing
            oParam = oItem.colFormParameter("chkSearchAdvanced")
            If Not oParam Is Nothing Then
                oItem.bSearchAdvanced = True
            Else
                oItem.bSearchAdvanced = False
            End If
            oParam = Nothing
            oParam = oItem.colFormParameter("chkSearchSubGroups")
            If Not oParam Is Nothing Then
                oItem.bSearchSubGroups = True
            Else
                oItem.bSearchSubGroups = False
            End If
        End If
        ' Saves the new search so later requests can replay it through mbLoadSearch. The text is
        ' XML-escaped, so "a<b" is stored as "a&lt;b", and the two flags are stored through
        ' glCInt. This form has no SearchAdd element.
        If bGoSearch Then
            ' save param
            oItem.sPage = "1"
            sSearch = "<Search>"
            sSearch = sSearch & "<Param>"
            sSearch = sSearch & System.Security.SecurityElement.Escape(oItem.sSearchProducts)
            sSearch = sSearch & "</Param>"
            sSearch = sSearch & "<Advanced>"
            sSearch = sSearch & glCInt(oItem.bSearchAdvanced)
            sSearch = sSearch & "</Advanced>"
            sSearch = sSearch & "<Sub>"
            sSearch = sSearch & glCInt(oItem.bSearchSubGroups)
            sSearch = sSearch & "</Sub>"
            sSearch = sSearch & "</Search>"
            gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueSearch, sSearch)
        End If
        ' Without subgroup search, a new product search clears the current group so the search is
        ' not limited to it.
        If oItem.bSearchSubGroups = False Then
            If oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionProducts Then
                If Not oItem.sSearchProducts = oItem.sSearchText Then
                    oItem.sGroup = ""
                End If
            End If
        End If
        ' Any remaining search text marks the result as a search link list.
        If Not oItem.sSearchProducts = "" Then
            oItem.bIsSearchLinkList = True
        End If
        ' Any posted key containing "SearchDirect_" (case-insensitive) adds an empty search-page
        ' parameter if there is none, so that the search-page branch below runs even without its
        ' own button.
        For Each oParam In oItem.colFormParameter
            If InStr(1, oParam.sKey, "SearchDirect_", True) > 0 Then
                oParam = Nothing
                oParam = oItem.colFormParameter(oItem.wfSearchPage)
                If oParam Is Nothing Then
                    oParam = New ASPWebShopFormParam
                    oParam.sKey = oItem.wfSearchPage
                    oParam.sValue = ""
                    oItem.colFormParameter.Add(oParam, oParam.sKey)
                End If
            End If
        Next
        ' now check if we have a searchpage!
        oParam = Nothing
        ' The search-page branch always uses advanced mode and takes its text from the search-page
        ' text field instead of txtSearch.
        oParam = oItem.colFormParameter(oItem.wfSearchPage)
        If Not oParam Is Nothing Then
            Dim iSearch As Int32
            Dim aSearchText As String()
            oItem.sSearchProducts = ""
            oItem.bSearchAdvanced = True
            oParam = Nothing
            oParam = oItem.colFormParameter(oItem.wfchkSearchPageSubgroups)
            If Not oParam Is Nothing Then
                oItem.bSearchSubGroups = True
            Else
                oItem.bSearchSubGroups = False
                oItem.sGroup = ""
            End If
            sTemp = CType(oItem.colFormParameter(oItem.wftxtSearchPage), ASPWebShopFormParam).sValue
            ' Empty pieces are dropped and the rest are joined again with "$;$", so "a$;$$;$b"
            ' becomes "a$;$b", and each kept piece resets the page to 1.
            aSearchText = Split(sTemp, "$;$")
            For iSearch = 0 To UBound(aSearchText)
                If Not aSearchText(iSearch) = "" Then
                    If Not oItem.sSearchProducts = "" Then
                        oItem.sSearchProducts = oItem.sSearchProducts & "$;$"
                    End If
                    oItem.sSearchProducts = oItem.sSearchProducts & aSearchText(iSearch)
                    bGoSearch = True
                    oItem.sPage = "1"
                End If
            Next
            ' Builds the extra SQL filter from the direct search fields. With filters but no text,
            ' "%" is used as the text so that the filters alone still select products.
            oItem.sSearchProductsAdd = msGetSearchAdd(oItem)
            If oItem.sSearchProducts = "" And Not oItem.sSearchProductsAdd = "" Then
                oItem.sSearchProducts = "%"
            End If
            oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionProducts
            oItem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionNone
            sSearch = "<Search>"
            sSearch = sSearch & "<Param>"
            sSearch = sSearch & System.Security.SecurityElement.Escape(oItem.sSearchProducts)
            sSearch = sSearch & "</Param>"
            sSearch = sSearch & "<Advanced>"
            sSearch = sSearch & glCInt(oItem.bSearchAdvanced)
            sSearch = sSearch & "</Advanced>"
            sSearch = sSearch & "<Sub>"
            sSearch = sSearch & glCInt(oItem.bSearchSubGroups)
            sSearch = sSearch & "</Sub>"
            sSearch = sSearch & "<SearchAdd>"
            sSearch = sSearch & System.Security.SecurityElement.Escape(oItem.sSearchProductsAdd)
            sSearch = sSearch & "</SearchAdd>"
            sSearch = sSearch & "</Search>"
            ' Stored under the search-page client value with the extra filter. The simple stored
            ' search is cleared so that a later request does not replay both kinds.
            gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueSearchPage, sSearch)
            gbClearClientValue(oItem.oClientInfo, oItem.wfClientValueSearch)
        Else
            ' If no search page was posted and there is still no text, the last search-page search
            ' is restored from the client values.
            If oItem.sSearchProducts = "" Then
                mbLoadSearch(oItem, oItem.wfClientValueSearchPage)
            End If
        End If
        On Error GoTo 0
    End Sub
    ''' <summary>
    ''' Restores the cart step saved in the hidden field HIDDENCurrentAction. It also adds the
    ''' matching button key to the form parameters, so that later lookups by that key behave as if
    ''' the button had been posted.
    ''' </summary>
    Private Shared Sub mSetDefaultAction(ByVal oitem As ASPWebShopItem)
        Dim oparam As ASPWebShopFormParam

        oitem.lLastShoppingAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionNone
        ' If the hidden field is missing or not numeric, the error skips the assignment and the
        ' value stays None, so the Select below does nothing.
        On Error Resume Next
        oparam = oitem.colFormParameter.Item("HIDDENCurrentAction")
        oitem.lLastShoppingAction = CInt(oparam.sValue)
        On Error GoTo 0
        ' Only Add, Order, Shipping, Payment, Final and Thanks are restored. Final and Thanks set
        ' lAction to Payment while adding their own button key.
        Select Case oitem.lLastShoppingAction
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionAdd
                oitem.lType = ASPWebShopEnum.wfEnumActionType.wfActionShoppingCart
                oitem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionAdd
                oparam = New ASPWebShopFormParam
                oparam.sKey = oitem.wfShoppingCartAdd
                oparam.sValue = oitem.wfShoppingCartAdd
                ' Resume Next around Add ignores the error that occurs when the key is already in
                ' the collection.
                On Error Resume Next
                oitem.colFormParameter.Add(oparam, oparam.sKey)
                On Error GoTo 0
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionOrder
                oitem.lType = ASPWebShopEnum.wfEnumActionType.wfActionShoppingCart
                oitem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionOrder
                oparam = New ASPWebShopFormParam
                oparam.sKey = oitem.wfShoppingCartOrder
                oparam.sValue = oitem.wfShoppingCartOrder
                On Error Resume Next
                oitem.colFormParameter.Add(oparam, oparam.sKey)
                On Error GoTo 0
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionShipping
                oitem.lType = ASPWebShopEnum.wfEnumActionType.wfActionShoppingCart
                oitem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionShipping
                oparam = New ASPWebShopFormParam
                oparam.sKey = oitem.wfShoppingCartShipping
                oparam.sValue = oitem.wfShoppingCartShipping
                On Error Resume Next
                oitem.colFormParameter.Add(oparam, oparam.sKey)
                On Error GoTo 0
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPayment
                oitem.lType = ASPWebShopEnum.wfEnumActionType.wfActionShoppingCart
                oitem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPayment
                oparam = New ASPWebShopFormParam
                oparam.sKey = oitem.wfShoppingCartPayment
                oparam.sValue = oitem.wfShoppingCartPayment
                On Error Resume Next
                oitem.colFormParameter.Add(oparam, oparam.sKey)
                On Error GoTo 0
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionFinal
                oitem.lType = ASPWebShopEnum.wfEnumActionType.wfActionShoppingCart
                oitem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPayment
                oparam = New ASPWebShopFormParam
                oparam.sKey = oitem.wfShoppingCartFinal
                oparam.sValue = oitem.wfShoppingCartFinal
                On Error Resume Next
                oitem.colFormParameter.Add(oparam, oparam.sKey)
                On Error GoTo 0
            Case ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionThanks
                oitem.lType = ASPWebShopEnum.wfEnumActionType.wfActionShoppingCart
                oitem.lAction = ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionPayment
                oparam = New ASPWebShopFormParam
                oparam.sKey = oitem.wfShoppingCartThanks
                oparam.sValue = oitem.wfShoppingCartThanks
                On Error Resume Next
                oitem.colFormParameter.Add(oparam, oparam.sKey)
                On Error GoTo 0

        End Select


    End Sub
    ''' <summary>
    ''' Reads a stored search XML from the client value named by sType and copies its text, flags
    ''' and extra filter onto the item. An empty stored value changes nothing. The result is True
    ''' whenever the method returns; errors from reading Param, Advanced or Sub are not caught here
    ''' and go to the caller.
    ''' </summary>
    Private Shared Function mbLoadSearch(ByVal oItem As ASPWebShopItem, ByVal sType As String) As Boolean
        Dim xmlDocTemp As New Sys.Xml.XmlDocument
        Dim sTemp As String
        sTemp = gsGetClientValue(oItem.oClientInfo, sType, "")
        If Not sTemp = "" Then
            xmlDocTemp.loadXML(sTemp)
            oItem.sSearchProducts = xmlDocTemp.selectSingleNode("//*/Param").text
            oItem.bSearchAdvanced = gbCBool(xmlDocTemp.selectSingleNode("//*/Advanced").text)
            oItem.bSearchSubGroups = gbCBool(xmlDocTemp.selectSingleNode("//*/Sub").text)
            ' SearchAdd is read inside Try because the simple search XML written in gSetSearchInfo
            ' has no SearchAdd element; a failed read gives an empty filter.
            Try
                oItem.sSearchProductsAdd = xmlDocTemp.selectSingleNode("//*/SearchAdd").text
            Catch
                oItem.sSearchProductsAdd = ""
            End Try
        End If
        Return True
    End Function


    ''' <summary>
    ''' Builds an SQL condition from the posted direct search fields. Checkbox keys start with
    ''' wfchkSearchDirect, text keys with wftxtSearchDirect and combo keys with wfcboSearchDirect,
    ''' and the rest of each key names the field. The "$;$"-separated values of one field are joined
    ''' with OR inside parentheses, and the groups of different fields are joined with AND. The
    ''' condition refers to the aliases p and wsp.
    ''' </summary>
    Private Shared Function msGetSearchAdd(ByVal oItem As ASPWebShopItem) As String
        Dim sTemp As String = ""
        Dim oParam As ASPWebShopFormParam
        Dim j As Integer
        Dim sKey As String = ""
        Dim sSearchText As String = ""
        Dim sKeyTemp As String = ""
        Dim aSearch() As String
        Dim lDBFieldType As Integer
        Dim bHasParam As Boolean

        For Each oParam In oItem.colFormParameter
            ' Parameters with an empty value add nothing.
            If oParam.sValue <> "" Then
                ' is param of type "Radio"?
                If Left$(oParam.sKey, Len(oItem.wfchkSearchDirect)) = oItem.wfchkSearchDirect Then
                    ' get field name
                    sKey = Mid$(oParam.sKey, Len(oItem.wfchkSearchDirect) + 1)
                    sKeyTemp = sKey
                    sSearchText = oParam.sValue
                    ' Example: a checkbox field Attribute_Color with value "red$;$blue" gives " (
                    ' EXISTS(... like '%red%') OR  EXISTS(... like '%blue%') ) ", each pattern
                    ' passed through gsStr2Sql.
                    aSearch = Split(sSearchText, "$;$")
                    If Not sKey = "" Then
                        bHasParam = False
                        For j = 0 To aSearch.Length - 1
                            sSearchText = aSearch(j)
                            sKey = sKeyTemp
                            ' Checkboxes only apply to Attribute_ fields. A field whose values are
                            ' all skipped leaves bHasParam False and adds no parentheses.
                            If sSearchText = "" Or Left$(sKey, Len("Attribute_")) <> "Attribute_" Then Continue For
                            ' The first accepted value opens the group, with " AND (" if an
                            ' earlier group exists; later values are joined with " OR ".
                            If bHasParam Then
                                sTemp = sTemp & " OR "
                            Else
                                If sTemp <> "" Then
                                    sTemp = sTemp & " AND ("
                                Else
                                    sTemp = sTemp & " ( "
                                End If
                            End If
                            bHasParam = True
                            ' A checked box posts "on", which is searched as "-1".
                            If sSearchText = "on" Then sSearchText = "-1"
                            If Left$(sKey, Len("Attribute_")) = "Attribute_" Then
                                sKey = Mid$(sKey, Len("Attribute_") + 1)
                                ' Everything except word characters is removed before the name is
                                ' joined into the column name Attr_<name>, because that part is
                                ' not passed through gsStr2Sql.
                                sKey = System.Text.RegularExpressions.Regex.Replace(sKey, "\W", "")
                                sTemp = sTemp & " EXISTS (Select * FROM tdAttributeValues as av WHERE  p.ProductID=av.RecordID and EntityID=2000 and Attr_" & sKey & " like " & gsStr2Sql("%" & sSearchText & "%") & ")"
                            End If
                        Next
                        If bHasParam Then sTemp = sTemp & " ) "
                    End If
                End If
                If Left$(oParam.sKey, Len(oItem.wftxtSearchDirect)) = oItem.wftxtSearchDirect Then
                    ' get field name
                    sKey = Mid$(oParam.sKey, Len(oItem.wftxtSearchDirect) + 1)
                    sKeyTemp = sKey
                    sSearchText = oParam.sValue
                    aSearch = Split(sSearchText, "$;$")
                    If Not sKey = "" Then
                        bHasParam = False
                        For j = 0 To aSearch.Length - 1
                            sKey = sKeyTemp
                            sSearchText = aSearch(j)
                            ' Text fields accept Attribute_ fields plus ProductNumber,
                            ' ProductCatalogs and Manufacturers; any other name is skipped.
                            If sSearchText = "" Or Not (Left$(sKey, Len("Attribute_")) = "Attribute_" Or sKey = "ProductNumber" Or sKey = "ProductCatalogs" Or sKey = "Manufacturers") Then Continue For
                            If bHasParam Then
                                sTemp = sTemp & " OR "
                            Else
                                If sTemp <> "" Then
                                    sTemp = sTemp & " AND ("
                                Else
                                    sTemp = sTemp & " ( "
                                End If
                            End If
                            bHasParam = True
                            If Left$(sKey, Len("Attribute_")) = "Attribute_" Then
                                sKey = Mid$(sKey, Len("Attribute_") + 1)
                                sKey = System.Text.RegularExpressions.Regex.Replace(sKey, "\W", "")
                                ' read db-fieldtype
                                lDBFieldType = glGetDBValue(oItem.oClientInfo, "AttributeType", "tdAttributes", "AttributeName=" & gsStr2Sql(sKey), 0, PublicEnums.wfEnumDataSources.wfDataSourceData)
                                ' The attribute type stored in tdAttributes chooses the
                                ' comparison: 1 compares with the value converted by glCInt, 3
                                ' with the value converted by gsDate2Sql, and any other type,
                                ' including 2, uses a like match.
                                Select Case lDBFieldType
                                    Case 1
                                        sTemp = sTemp & " EXISTS (Select * FROM tdAttributeValues as av WHERE  p.ProductID=av.RecordID and EntityID=2000 and Attr_" & sKey & " = " & glCInt(sSearchText) & ")"
                                    Case 3
                                        sTemp = sTemp & " EXISTS (Select * FROM tdAttributeValues as av WHERE  p.ProductID=av.RecordID and EntityID=2000 and Attr_" & sKey & " = " & gsDate2Sql(sSearchText) & ")"
                                    Case 2 ' STR
                                        sTemp = sTemp & " EXISTS (Select * FROM tdAttributeValues as av WHERE  p.ProductID=av.RecordID and EntityID=2000 and Attr_" & sKey & " like " & gsStr2Sql("%" & sSearchText & "%") & ")"
                                    Case Else
                                        sTemp = sTemp & " EXISTS (Select * FROM tdAttributeValues as av WHERE  p.ProductID=av.RecordID and EntityID=2000 and Attr_" & sKey & " like " & gsStr2Sql("%" & sSearchText & "%") & ")"

                                End Select
                            Else
                                ' search in product-specific fields
                                Select Case sKey
                                    ' Text searches on product fields use a like match with "%" on
                                    ' both sides; catalogs are matched by description and
                                    ' manufacturers by name.
                                    Case "ProductNumber"
                                        sTemp = sTemp & " p.ProductNumber like " & gsStr2Sql("%" & sSearchText & "%")
                                    Case "ProductCatalogs"
                                        sTemp = sTemp & " EXISTS (Select * FROM tdProductCatalogProducts as pcp1,tdProductCatalogs as pc1   WHERE pc1.catalogID = pcp1.CatalogID AND   wsp.ProductID=pcp1.ProductID  and catalogDesc like " & gsStr2Sql("%" & sSearchText & "%") & ")"
                                    Case "Manufacturers"
                                        sTemp = sTemp & " EXISTS (Select * FROM tdManufacturers as m1  WHERE  p.Manufacturerid=m1.Manufacturerid  and ManufacturerName like " & gsStr2Sql("%" & sSearchText & "%") & ")"
                                End Select
                            End If
                        Next
                        If bHasParam Then sTemp = sTemp & " ) "
                    End If
                End If
                ' Combo fields accept Attribute_ fields, ProductCatalogs and Manufacturers. The
                ' combo value is used as an ID, not as text to search for.
                If Left$(oParam.sKey, Len(oItem.wfcboSearchDirect)) = oItem.wfcboSearchDirect Then
                    ' check, for which field this combobox is intended to.
                    sKey = Mid$(oParam.sKey, Len(oItem.wfcboSearchDirect) + 1)
                    sKeyTemp = sKey
                    sSearchText = oParam.sValue
                    aSearch = Split(sSearchText, "$;$")
                    If Not sKey = "" Then
                        bHasParam = False
                        For j = 0 To aSearch.Length - 1
                            sKey = sKeyTemp
                            sSearchText = aSearch(j)
                            If sSearchText = "" Or Not (Left$(sKey, Len("Attribute_")) = "Attribute_" Or sKey = "ProductCatalogs" Or sKey = "Manufacturers") Then Continue For
                            If bHasParam Then
                                sTemp = sTemp & " OR "
                            Else
                                If sTemp <> "" Then
                                    sTemp = sTemp & " AND ("
                                Else
                                    sTemp = sTemp & " ( "
                                End If
                            End If
                            bHasParam = True
                            ' is this an extended attribute?
                            If Left$(sKey, Len("Attribute_")) = "Attribute_" Then
                                sKey = Mid$(sKey, Len("Attribute_") + 1)
                                sKey = System.Text.RegularExpressions.Regex.Replace(sKey, "\W", "")
                                sTemp = sTemp & " EXISTS (Select * FROM tdAttributeValues as av WHERE  p.ProductID=av.RecordID and EntityID=2000 and Attr_" & sKey & " like " & gsStr2Sql("%" & sSearchText & "%") & ")"
                            Else
                                ' no; is a combobox for normal db-field
                                Select Case sKey
                                    Case "ProductCatalogs"
                                        ' Catalogs and manufacturers are compared by equality on
                                        ' their ID, with the posted value passed through
                                        ' gsStr2Sql.
                                        sTemp = sTemp & " EXISTS (Select * FROM tdProductCatalogProducts as pcp1,tdProductCatalogs as pc1   WHERE pc1.catalogID = pcp1.CatalogID AND   wsp.ProductID=pcp1.ProductID  and pc1.catalogID = " & gsStr2Sql(sSearchText) & ")"
                                    Case "Manufacturers"
                                        sTemp = sTemp & " p.Manufacturerid = " & gsStr2Sql(sSearchText)
                                End Select
                            End If
                        Next
                        If bHasParam Then sTemp = sTemp & " ) "
                    End If
                End If
            End If
            ' Cleared after each parameter so that no field name or value carries over into the
            ' next one.
            sSearchText = ""
            sKeyTemp = ""
            sKey = ""
        Next
        ' Returns an empty string when no direct field gave a value, and gSetSearchInfo uses that
        ' empty result to tell whether any filter exists.
        Return sTemp
    End Function
End Class
