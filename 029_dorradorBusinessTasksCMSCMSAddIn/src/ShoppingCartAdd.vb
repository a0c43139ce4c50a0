Imports dorrador.Sys.Main.Sysevents
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools

''' <summary>
''' Shopping-cart add-in that the CMS calls for a query page. gbRunAction reads the page's layout
''' and cart settings, then dispatches to mbAdd or mbDelete depending on which command button was
''' posted. mGetProductInfo fills the cart, variant and unit values from companion form fields named
''' after the product ID.
''' </summary>
Public Class ShoppingCartAdd
    Implements CMS.CMSAddIn.wfICMSAddin.ICMSAddin

    ''' <summary>
    ''' Appended to "FormSiteTypeClass" to build the form key that carries this add-in's layout ID,
    ''' giving "FormSiteTypeClass17".
    ''' </summary>
    Const wfMySiteTypeClassID As Short = 17

    ''' <summary>
    ''' Acts only in the before phase. Every path returns True, so add or delete failures do not
    ''' stop the caller; they surface only through the client error list and event handlers.
    ''' </summary>
    Public Function gbRunAction(ByVal oCMSInfo As Object,
                                ByVal bAfter As Boolean) As Boolean Implements CMS.CMSAddIn.wfICMSAddin.ICMSAddin.gbRunAction

        'Datei wird für Aktion beim Aufruf der Query-Seite
        'benötigt
        'Programmcode muss hier stehen

        Dim oInfo As dorraDor.FrontendApp.CMS.ASPCMS.ASPCMSInfo = CType(oCMSInfo, dorraDor.FrontendApp.CMS.ASPCMS.ASPCMSInfo)
        Dim oParam As FrontendApp.CMS.ASPCMS.ASPCMSParameter
        Dim lLayoutID As Integer
        Dim lSiteTypeID As Integer
        Dim lTargetSiteID As Integer
        Dim lTargetGroupID As Integer
        Dim ors As Recordset
        Dim bAddQuantity As Boolean
        Dim blnAdd As Boolean
        Dim blnDel As Boolean

        ' The after phase returns True at once without touching the cart.
        If bAfter Then
            Return True
        End If

        Try
            ' A missing form key throws from the collection lookup, and so does a non-numeric
            ' value; the catch turns both into layout 0.
            oParam = CType(oInfo.colFormParameter("FormSiteTypeClass" & wfMySiteTypeClassID), dorraDor.FrontendApp.CMS.ASPCMS.ASPCMSParameter)
            lLayoutID = CInt(oParam.sFirstValue)
        Catch ex As Exception
            lLayoutID = 0
        End Try
        oParam = Nothing

        ' Reads the layout's SiteTypeID, passing 0 as the fallback value, so an unknown layout
        ' normally yields site type 0.
        lSiteTypeID = glGetDBValue(oInfo.oClientInfo, "SiteTypeID", "tdCMSLayouts",
                                   "LayoutID=" & lLayoutID, 0, wfEnumDataSources.wfDataSourceData)

        'Aktuellen SiteTypeWert in CMSInfo editieren
        oInfo.lCurrentSiteTypeID = lSiteTypeID

        ' Reads the per-site-type settings: whether quantities add up or replace, and where to go
        ' after a successful add.
        ors = grsGetDBRecordset(oInfo.oClientInfo, "*", "tdCMSSiteTypeShoppingCartAdd",
                               "SiteTypeID=" & lSiteTypeID, "", "",
                               wfEnumDataSources.wfDataSourceData)

        ' A fixed target site wins over a target site group. With neither set, or with no settings
        ' row, the visitor stays on the current site and group. Example: TargetAddSiteID=0 and
        ' TargetAddSiteGroupID=5 give site 0 and group 5.
        If Not ors.EOF Then
            ' True means the posted quantity is added to what is already in the cart. False means
            ' it replaces the cart quantity, and 0 removes the position (see mbAdd).
            bAddQuantity = ors.Fields("AddQuantity").bValue

            If ors.Fields("TargetAddSiteID").lValue <> 0 Then
                lTargetSiteID = ors.Fields("TargetAddSiteID").lValue
                lTargetGroupID = 0
            ElseIf ors.Fields("TargetAddSiteGroupID").lValue <> 0 Then
                lTargetSiteID = 0
                lTargetGroupID = ors.Fields("TargetAddSiteGroupID").lValue
            Else
                lTargetSiteID = oInfo.lSiteID
                lTargetGroupID = oInfo.lGroupID
            End If
        Else
            lTargetSiteID = oInfo.lSiteID
            lTargetGroupID = oInfo.lGroupID
        End If

        'Add 
        Try
            ' Only the presence of the button matters. The lookup throws when the key is absent,
            ' and that is how the catch yields False.
            oParam = CType(oInfo.colFormParameter("cmdShoppingCartAdd"), dorraDor.FrontendApp.CMS.ASPCMS.ASPCMSParameter)
            blnAdd = True
        Catch ex As Exception
            blnAdd = False
        End Try
        oParam = Nothing

        Try
            oParam = CType(oInfo.colFormParameter("cmdShoppingCartDelete"), dorraDor.FrontendApp.CMS.ASPCMS.ASPCMSParameter)
            blnDel = True
        Catch ex As Exception
            blnDel = False
        End Try
        oParam = Nothing

        ' Navigation to the configured target happens only when mbAdd reports success. The
        ' Current* fields are set as well, so the rest of the request works with the target site
        ' and group.
        If blnAdd Then
            If mbAdd(oInfo, bAddQuantity, lSiteTypeID) Then
                oInfo.lSiteID = lTargetSiteID
                oInfo.lGroupID = lTargetGroupID
                oInfo.lCurrentSiteID = oInfo.lSiteID
                oInfo.lCurrentGroupID = oInfo.lGroupID
            End If
        End If

        ' Add and delete are independent: if both buttons were posted, both run, add first. The
        ' result of mbDelete is not acted on.
        If blnDel Then
            If mbDelete(oInfo) Then
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Walks every posted form parameter and treats each as at most one cart position. Two inputs
    ''' are recognized: quantity fields named
    ''' "txtCartQuantityAdd&lt;ProductID&gt;_&lt;VariantID&gt;" and the product search field
    ''' "txtCartProductSearch". An exception anywhere in the loop ends processing with True.
    ''' </summary>
    Private Function mbAdd(ByVal oInfo As FrontendApp.CMS.ASPCMS.ASPCMSInfo,
                           ByVal bAddQuantity As Boolean,
                           ByVal lSiteTypeID As Integer) As Boolean
        Dim oParam As FrontendApp.CMS.ASPCMS.ASPCMSParameter
        Dim oQuantityParam As FrontendApp.CMS.ASPCMS.ASPCMSParameter
        Dim lProductID As Integer
        Dim lVariantID As Integer
        Dim lCartID As Integer
        Dim bCurr As Decimal
        Dim arrValues() As String
        Dim sKey As String
        Dim sBIKCustomerNumber As String
        Dim sProduct As String
        Dim sUnit As String = ""
        Dim oObj As New DynamicObject
        Dim sErrorDescription As String = ""

        Try

            For Each oParam In oInfo.colFormParameter
                oObj = New DynamicObject
                ' Example: key "txtCartQuantityAdd123_4" with value "2" gives product 123, variant
                ' 4, quantity 2. Key "txtCartQuantityAdd123" sets product 123, then throws on the
                ' missing second part, so the variant stays 0 while the quantity is still read.
                If StringFunctions.Left(oParam.sKey, StringFunctions.Len("txtCartQuantityAdd")) = "txtCartQuantityAdd" Then

                    ' 20090113 -- Optimierung um Bestellungen von mehr als 9 Produkten je Seite zu unterstützen 
                    sKey = StringFunctions.Mid(oParam.sKey, StringFunctions.Len("txtCartQuantityAdd") + 1)
                    arrValues = StringFunctions.Split(sKey, "_")
                    Try
                        ' A first part that converts to 0 leaves the product ID at the 0 it was
                        ' reset to, so no quantity is read.
                        If DataTypeFunctions.glCInt(arrValues(0)) <> 0 Then
                            lProductID = DataTypeFunctions.glCInt(arrValues(0))
                            lVariantID = DataTypeFunctions.glCInt(arrValues(1))
                        End If
                    Catch ex As Exception

                    End Try

                    If lProductID <> 0 Then
                        ' The field text is parsed as a decimal quantity. A negative value is
                        ' later applied as its absolute value.
                        bCurr = DataTypeFunctions.gcCCur(oParam.sFirstValue)
                    End If
                End If

                ' Handlers of the "ShoppingCartAdd" before-event may resolve the typed text to
                ' ProductID, VariantID and Quantity on oObj. Anything they leave unset falls back
                ' to form values and a product-number lookup.
                If oParam.sKey = "txtCartProductSearch" Then

                    oObj.Prop("Key") = oParam.sFirstValue
                    oObj.Prop("CMSInfo") = oInfo

                    lProductID = 0
                    lVariantID = 0

                    If Not gbRaiseBeforeEventObject(oInfo.oClientInfo, "CMSAddin", "ShoppingCartAdd", oParam.sKey, oObj, sErrorDescription) Then
                        oinfo.oClientInfo.oErrors.bAdd(0, sErrorDescription, "", wfEnumErrorTypes.wfErrorTypeError, 0)
                        oInfo.oClientInfo.LogSysEvent("CMS Addin Fehler gbRaiseBeforeEventObject ShoppingCartCreateOrder:" & sErrorDescription)
                        ' Exit Function leaves mbAdd with its default result, False, so
                        ' gbRunAction does not navigate to the target.
                        Exit Function
                    End If

                    lProductID = oObj.lProp("ProductID", 0)
                    lVariantID = oObj.lProp("VariantID", 0)

                    If oObj.bPropExists("Quantity") Then
                        bCurr = oObj.cProp("Quantity", Decimal.Zero)
                    Else
                        Try
                            ' The plain key "txtCartQuantityAdd", without a product suffix,
                            ' supplies the quantity for a search. A missing, unparsable or 0 value
                            ' becomes 1.
                            oQuantityParam = CType(oInfo.colFormParameter("txtCartQuantityAdd"), dorraDor.FrontendApp.CMS.ASPCMS.ASPCMSParameter)
                            bCurr = DataTypeFunctions.gcCCur(oQuantityParam.sFirstValue)
                            If bCurr = 0 Then bCurr = 1
                        Catch ex As Exception
                            bCurr = 1
                        End Try
                        oQuantityParam = Nothing
                    End If

                    If lProductID = 0 Then

                        ' The typed text is formatted as a product number before it is compared
                        ' with ProductNumber. Only products that also have a tdWebshopProducts row
                        ' can match.
                        sBIKCustomerNumber = Sys.Main.BaseNumberFormat.gsFormatBaseNumberSearch(oInfo.oClientInfo, oParam.sFirstValue, "Products")

                        lProductID = DataMethods.glGetDBValue(oInfo.oClientInfo, "tdProducts.ProductID",
                                                               "tdProducts inner join tdWebshopProducts on tdProducts.ProductID = tdWebshopProducts.ProductID",
                                                               "ProductNumber=" & DataTools.gsStr2Sql(sBIKCustomerNumber),
                                                               0, wfEnumDataSources.wfDataSourceData)

                        ' With no match, a message translated into the user language is stored in
                        ' oCMSInfos for the page to show. Returning True counts as success, so
                        ' gbRunAction still navigates to the target.
                        If lProductID = 0 Then
                            sProduct = "Es wurde kein Artikel bei der Suche gefunden."
                            sProduct = Sys.Main.Dictionary.gsTranslateUserLanguage(oInfo.oClientInfo, sProduct,
                                                                               oInfo.sLanguage,
                                                                               FrontendApp.CMS.ASPCMS.ASPCMSFunctions.gsTranslationCategory(oInfo, FrontendApp.CMS.ASPCMS.ASPCMSInfo.wfEnumTranslationCategory.wfASPCMSCategorySystem, lSiteTypeID))

                            ' Fehlermeldung hinzufügen
                            oInfo.oCMSInfos.Prop("ShoppingCartAdd_ErrorText") = sProduct
                            Return True
                        End If

                        ' A product with a dimension flagged Mandetory=-1 gets its product ID
                        ' cleared, so nothing is added from the search. Otherwise the variant is
                        ' forced to 0.
                        If Not gbDBExists(oInfo.oClientInfo, "ProductID",
                                          "tdProductDimensions inner join tdDimensions on tdProductDimensions.DimensionID = tdDimensions.DimensionID",
                                          "ProductID=" & lProductID & " and Mandetory=-1",
                                          wfEnumDataSources.wfDataSourceData) Then
                            lVariantID = 0
                        Else
                            lProductID = 0
                        End If
                    End If
                End If

                ' Runs for every parameter, not only cart ones. It fills CartID and unit, and the
                ' variant when that is still 0, from companion fields named after the product ID.
                mGetProductInfo(oInfo, lProductID, lVariantID, lCartID, sUnit)

                oObj = New DynamicObject
                oObj.Prop("CMSInfo") = oInfo
                oObj.Prop("ProductID") = lProductID
                oObj.Prop("VariantID") = lVariantID
                oObj.Prop("CartID") = lCartID
                oObj.Prop("Unit") = sUnit
                ' Handlers receive the absolute quantity. A handler may still return a negative
                ' value, which the cart calls below pass through Abs again.
                oObj.Prop("Quantity") = DataTypeFunctions.Abs(bCurr)

                'Query Informationen neu führen
                If Not gbRaiseBeforeEventObject(oInfo.oClientInfo, "CMSAddin", "ShoppingCartAddPosition", "", oObj, sErrorDescription) Then
                    oInfo.oClientInfo.oErrors.bAdd(0, sErrorDescription, "", wfEnumErrorTypes.wfErrorTypeError, 0)
                    oInfo.oClientInfo.LogSysEvent("CMS Addin Fehler gbRaiseAfterEventObject ShoppingCartAddPosition:" & sErrorDescription)
                    Return False
                End If

                lProductID = oObj.lProp("ProductID", 0)
                lVariantID = oObj.lProp("VariantID", 0)
                lCartID = oObj.lProp("CartID", 0)
                sUnit = oObj.sProp("Unit", "")
                bCurr = oObj.cProp("Quantity", Decimal.Zero)

                ' Quantity rules: with bAddQuantity, the absolute value is added and 0 does
                ' nothing. Otherwise the absolute value replaces the cart quantity and 0 deletes
                ' the position. Example: a posted -3 in add mode adds 3.
                If lProductID <> 0 Then
                    If bAddQuantity Then
                        If bCurr <> 0 Then
                            If Not CMSShoppingCart.ShoppingCartFunctions.gbAddProduct(oInfo.oClientInfo, lProductID, lVariantID, DataTypeFunctions.Abs(bCurr), sUnit, lCartID) Then
                                Return False
                            End If
                        End If
                    Else
                        If bCurr <> 0 Then
                            If Not CMSShoppingCart.ShoppingCartFunctions.gbSetQuantity(oInfo.oClientInfo,
                                                                lProductID, lVariantID,
                                                                DataTypeFunctions.Abs(bCurr),
                                                                sUnit, lCartID) Then
                                Return False
                            End If
                        Else
                            If Not CMSShoppingCart.ShoppingCartFunctions.gbDeleteProduct(oInfo.oClientInfo, lProductID, lVariantID, lCartID) Then
                                Return False
                            End If
                        End If
                    End If
                    '20090122 -- Zusatzfelder der Position eintragen 
                    ' Der Wert kommt in der Form: CartPos_Eigenschaft_ProductID_VariantID
                    For Each oPosParam As FrontendApp.CMS.ASPCMS.ASPCMSParameter In oInfo.colFormParameter
                        ' Example: "CartPos_Note_123_4" with product 123 and variant 4 sets
                        ' property "Note" to the posted text. The name is the text between
                        ' "CartPos_" and the next underscore, so a property name cannot contain
                        ' "_".
                        If (StringFunctions.Left(oPosParam.sKey, StringFunctions.Len("CartPos_")) = "CartPos_" And
                            (StringFunctions.Right(oPosParam.sKey, StringFunctions.Len("_" & lProductID)) = "_" & lProductID Or
                             StringFunctions.Right(oPosParam.sKey, StringFunctions.Len("_" & lProductID & "_" & lVariantID)) = "_" & lProductID & "_" & lVariantID)) Then
                            ' Also die Spalte und den Wert auslesen
                            Dim sProperty As String = StringFunctions.Mid(oPosParam.sKey, StringFunctions.Len("CartPos_") + 1)
                            Dim sSplit() As String
                            sSplit = StringFunctions.Split(sProperty, "_")
                            sProperty = sSplit(0)

                            ' Kann aktuell nur Strings...
                            Dim sValue As String = oPosParam.sFirstValue

                            ' und setzen
                            If sProperty <> "" And lProductID <> 0 Then
                                CMSShoppingCart.ShoppingCartFunctions.gbSetProperty(oInfo.oClientInfo, lProductID, lVariantID, lCartID, sProperty, sValue)
                            End If
                        End If

                    Next

                    ' After-handlers see the final values. A refusal returns False even though the
                    ' cart has already been changed.
                    oObj = New DynamicObject
                    oObj.Prop("CMSInfo") = oInfo
                    oObj.Prop("ProductID") = lProductID
                    oObj.Prop("VariantID") = lVariantID
                    oObj.Prop("CartID") = lCartID
                    oObj.Prop("Unit") = sUnit
                    oObj.Prop("Quantity") = DataTypeFunctions.Abs(bCurr)

                    'Query Informationen neu führen
                    If Not gbRaiseAfterEventObject(oInfo.oClientInfo, "CMSAddin", "ShoppingCartAddPosition", "", oObj, sErrorDescription) Then
                        oInfo.oClientInfo.oErrors.bAdd(0, sErrorDescription, "", wfEnumErrorTypes.wfErrorTypeError, 0)
                        oInfo.oClientInfo.LogSysEvent("CMS Addin Fehler gbRaiseAfterEventObject ShoppingCartAddPosition:" & sErrorDescription)
                        Return False
                    End If

                End If

                ' Reset so the next parameter starts without a product, cart or unit. bCurr is
                ' kept until a later quantity overwrites it.
                lProductID = 0
                lVariantID = 0
                lCartID = 0
                sUnit = ""
            Next
        Catch ex As Exception

        End Try

        oParam = Nothing
        Return True

    End Function

    ''' <summary>
    ''' Adds each posted "txtCartQuantityAdd&lt;ProductID&gt;_&lt;VariantID&gt;" field with a
    ''' non-zero quantity, always in add mode, passing an empty unit to gbAddProduct. Only the
    ''' after-event is raised for each position, and exceptions are not caught here.
    ''' </summary>
    Private Function mbAddAll(ByVal oInfo As FrontendApp.CMS.ASPCMS.ASPCMSInfo,
                              ByVal lSiteTypeID As Integer) As Boolean
        Dim oParam As FrontendApp.CMS.ASPCMS.ASPCMSParameter
        Dim lProductID As Integer
        Dim lVariantID As Integer
        Dim lCartID As Integer
        Dim bCurr As Decimal
        Dim arrValues() As String
        Dim sKey As String
        Dim sUnit As String = ""
        Dim oObj As New DynamicObject
        Dim sErrorDescription As String = ""

        For Each oParam In oInfo.colFormParameter
            If StringFunctions.Left(oParam.sKey, StringFunctions.Len("txtCartQuantityAdd")) = "txtCartQuantityAdd" Then
                'CartID mit übergeben..
                sKey = StringFunctions.Mid(oParam.sKey, StringFunctions.Len("txtCartQuantityAdd") + 1)
                arrValues = StringFunctions.Split(sKey, "_")
                ' A parse error clears both product and quantity. The variant is read in a
                ' separate Try, so a key without "_" keeps its product with variant 0.
                Try
                    If DataTypeFunctions.glCInt(arrValues(0)) <> 0 Then
                        lProductID = DataTypeFunctions.glCInt(arrValues(0))
                    End If
                    If lProductID <> 0 Then
                        bCurr = DataTypeFunctions.gcCCur(oParam.sFirstValue)
                    End If
                Catch ex As Exception
                    lProductID = 0
                    bCurr = 0
                End Try
                Try
                    If DataTypeFunctions.glCInt(arrValues(0)) <> 0 Then
                        lVariantID = DataTypeFunctions.glCInt(arrValues(1))
                    End If
                Catch ex As Exception
                    lVariantID = 0
                End Try

                ' CartID and unit are cleared before mGetProductInfo, so each position reads its
                ' own companion fields. The looked-up unit reaches only the event, not
                ' gbAddProduct.
                lCartID = 0
                sUnit = ""
                mGetProductInfo(oInfo, lProductID, lVariantID, lCartID, sUnit)

                If bCurr <> 0 Then
                    If Not CMSShoppingCart.ShoppingCartFunctions.gbAddProduct(oInfo.oClientInfo, lProductID, lVariantID, DataTypeFunctions.Abs(bCurr), "", lCartID) Then
                        Return False
                    End If
                    oObj = New DynamicObject
                    oObj.Prop("CMSInfo") = oInfo
                    oObj.Prop("ProductID") = lProductID
                    oObj.Prop("VariantID") = lVariantID
                    oObj.Prop("CartID") = lCartID
                    oObj.Prop("Unit") = sUnit
                    oObj.Prop("Quantity") = DataTypeFunctions.Abs(bCurr)

                    If Not gbRaiseAfterEventObject(oInfo.oClientInfo, "CMSAddin", "ShoppingCartAddPosition", "", oObj, sErrorDescription) Then
                        oInfo.oClientInfo.oErrors.bAdd(0, sErrorDescription, "", wfEnumErrorTypes.wfErrorTypeError, 0)
                        oInfo.oClientInfo.LogSysEvent("CMS Addin Fehler gbRaiseAfterEventObject ShoppingCartAddPosition:" & sErrorDescription)
                        Return False
                    End If
                End If
            End If

        Next

        Return True
    End Function

    ''' <summary>
    ''' Deletes a single position. The first "txtCartQuantityAdd" key in the form decides product
    ''' and variant, and the loop stops there. Example: "txtCartQuantityAdd123_4" removes product
    ''' 123, variant 4 from the cart named by txtCartID123 or txtCartID. Returns True when no
    ''' product could be read.
    ''' </summary>
    Private Function mbDelete(ByVal oInfo As FrontendApp.CMS.ASPCMS.ASPCMSInfo) As Boolean
        Dim oParam As FrontendApp.CMS.ASPCMS.ASPCMSParameter
        Dim lProductID As Integer
        Dim lVariantID As Integer
        Dim lCartID As Integer
        Dim arrValues() As String
        Dim sKey As String
        Dim sUnit As String = ""

        Try
            For Each oParam In oInfo.colFormParameter
                If StringFunctions.Left(oParam.sKey, StringFunctions.Len("txtCartQuantityAdd")) = "txtCartQuantityAdd" Then
                    'CartID mit übergeben..
                    sKey = StringFunctions.Mid(oParam.sKey, StringFunctions.Len("txtCartQuantityAdd") + 1)
                    arrValues = StringFunctions.Split(sKey, "_")
                    Try
                        lProductID = DataTypeFunctions.glCInt(arrValues(0))
                        lVariantID = DataTypeFunctions.glCInt(arrValues(1))
                    Catch ex As Exception

                    End Try
                    Exit For
                End If
            Next

        Catch ex As Exception

        End Try
        oParam = Nothing

        If lProductID <> 0 Then
            ' Called to obtain the cart ID, and the variant when the key had none. The unit is
            ' read but the delete does not use it.
            mGetProductInfo(oInfo, lProductID, lVariantID, lCartID, sUnit)
            If Not CMSShoppingCart.ShoppingCartFunctions.gbDeleteProduct(oInfo.oClientInfo, lProductID, lVariantID, lCartID) Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Fills the out values from form fields keyed by product ID. Missing keys throw and are
    ''' ignored, leaving the incoming value unchanged. Example: product 123 with txtCartID123=7
    ''' gives cart 7.
    ''' </summary>
    Private Sub mGetProductInfo(ByVal oinfo As FrontendApp.CMS.ASPCMS.ASPCMSInfo, _
                                ByVal lProductid As Integer, _
                                ByRef lVariantID As Integer, _
                                ByRef lCartID As Integer, _
                                ByRef sUnit As String)

        Dim oparam As dorrador.FrontendApp.CMS.ASPCMS.ASPCMSParameter

        Try
            oparam = CType(oinfo.colFormParameter("txtCartID" & lProductid), dorrador.FrontendApp.CMS.ASPCMS.ASPCMSParameter)
            lCartID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(oparam.sFirstValue)
        Catch ex As Exception

        End Try
        ' The per-product cart field wins. The plain "txtCartID" is read only when that left the
        ' cart ID at 0.
        If lCartID = 0 Then
            Try
                oparam = CType(oinfo.colFormParameter("txtCartID"), dorrador.FrontendApp.CMS.ASPCMS.ASPCMSParameter)
                lCartID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(oparam.sFirstValue)
            Catch ex As Exception

            End Try
        End If

        ' The variant fields are read only when the caller has no variant yet. The text field
        ' "txtCartVariantIDAdd<ProductID>" wins over the combo field
        ' "cboCartVariantIDAdd<ProductID>".
        If lVariantID = 0 Then
            Try
                oparam = CType(oinfo.colFormParameter("txtCartVariantIDAdd" & lProductid), dorrador.FrontendApp.CMS.ASPCMS.ASPCMSParameter)
                lVariantID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(oparam.sFirstValue)
            Catch ex As Exception

            End Try
        End If

        If lVariantID = 0 Then
            Try
                oparam = CType(oinfo.colFormParameter("cboCartVariantIDAdd" & lProductid), dorrador.FrontendApp.CMS.ASPCMS.ASPCMSParameter)
                lVariantID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(oparam.sFirstValue)
            Catch ex As Exception

            End Try
        End If

        ' The unit is overwritten only when "cboCartUnitAdd<ProductID>" exists. Otherwise the
        ' caller's value stays, and every caller passes "".
        Try
            oparam = CType(oinfo.colFormParameter("cboCartUnitAdd" & lProductid), dorrador.FrontendApp.CMS.ASPCMS.ASPCMSParameter)
            sUnit = oparam.sFirstValue
        Catch ex As Exception

        End Try
    End Sub

End Class
