' Builds the shopping-cart submit page of a CMS add-in. It reads its settings from the
' tdCMSSiteTypeShoppingCartSubmit row for a site type, and it shares state with the page through
' the oInfo.oCMSInfos property bag. gbInitSiteType loads the cart for the configured status and
' adds up its position prices into ShoppingCart_* properties. It adds tax only in tax mode 0,
' formats the sums in the customer's currency, and then raises an init event. gbRunAction runs
' only in the before phase, and the buttons posted in the form choose what it does. A submit
' checks the acceptance checkboxes and the cart contents and then sends the user to a normal or
' B2B target. Otherwise it deletes the cart or updates its shipment and payment choices. Errors go
' into ShoppingCartSubmit_ErrorText before an event is raised.
Imports dorrador.BusinessTasks.CMS.CMSAddIn.wfICMSAddin
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Main
Imports dorrador.Sys.Main.Currencies
Imports dorrador.Sys.Main.SysEvents
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.CollectionFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.FrontendApp
Imports dorrador.FrontendApp.CMS
Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.FrontendApp.CMS.ASPCMS.ASPCMSInfo
Imports dorrador.FrontendApp.CMS.ASPCMS.ASPCMSFunctions
Imports dorrador.BusinessTasks.CMS.CMSShoppingCart
Imports dorrador.BusinessTasks.CMS.CMSShoppingCart.ShoppingCartFunctions
Imports dorrador.Sys.Xml
Imports dorrador.BusinessTasks.CMS.CMSShoppingCart.ShoppingCart

Public Class ShoppingCartSubmit
Implements wfICMSAddin.ICMSAddin
Implements wfICMSAddin.ICMSAddinInit

    ''' <summary>
    ''' This value is added to the "FormMode_" property key and the "FormSiteTypeClass" form
    ''' parameter name, which gives "FormMode_18" and "FormSiteTypeClass18"; gbRunAction declares a
    ''' local constant with the same value.
    ''' </summary>
    Private Const wfMySiteTypeClassID As Short = 18

    Private Enum wfEnumSiteClassModeID As Integer
        ''' <summary>
        ''' Mode value 1 is stored in FormMode_18 when the cart has no positions.
        ''' </summary>
        wfSiteClassModeIDEmpty = 1
    End Enum

    Public Function gbInitSiteType(ByVal oCMSInfo As Object, ByVal lSiteTypeID As Integer) As Boolean Implements wfICMSAddin.ICMSAddinInit.gbInitSiteType
        Dim oShoppingCart As New ShoppingCart
        Dim oShoppingCartPos As ShoppingCartPos
        Dim oInfo As ASPCMSInfo
        Dim oRsSSCS As Recordset
        Dim lCartStatusID As Integer
        Dim lCustomerID As Integer
        Dim lTaxMode As Integer
        Dim csComplete As Decimal
        Dim lAddressStatusID As Integer
        Dim sCountry As String = ""
        '--------------------
        Dim sCurrencyUnit As String = ""
        Dim sCurrSign As String = ""
        '--------------------
        Dim csSingle As Decimal
        Dim optIn As DynamicObject
        Dim colTaxes As Collection
        Dim sEventReturn As String = ""
        optIn = New dorrador.Sys.Tools.DynamicObject()
        oInfo = CType(oCMSInfo, ASPCMSInfo)

        ' The country passed to the tax calculation comes from the address status XML. The status
        ' ID is looked up in the create-order settings, and a value of 0 skips the lookup. Any
        ' load or parse error is swallowed, so the country stays empty.
        lAddressStatusID = glGetDBValue(oInfo.oClientInfo, "SAddressStatusID", "tdCMSSiteTypeShoppingCartCreateOrder", "SiteTypeID=" & gsCStr(lSiteTypeID))
        If (Not lAddressStatusID = 0) Then
            Try
                Dim oStatusStruct As New XmlDocument
                Dim sCurrentStatus As String
                Dim oElementPropInfo As XmlNode
                Dim oNode As XmlNode

                sCurrentStatus = gsStatusGetValue(oInfo, lAddressStatusID)
                If (Not sCurrentStatus = "") Then
                    oStatusStruct.loadXML(sCurrentStatus)
                    oElementPropInfo = oStatusStruct.documentElement
                    oNode = Nothing
                    If Not (oElementPropInfo Is Nothing) Then
                        For Each oNode In oElementPropInfo.childNodes()
                            ' The node name is upper-cased, so the match ignores case; if several
                            ' children match, the last one wins.
                            If (UCase(oNode.nodeName) = "SACOUNTRY") Then sCountry = oNode.text()
                        Next
                    End If
                End If
            Catch ex As Exception
            End Try
        End If

        ' When no settings row exists, lCartStatusID stays 0 and the cart is loaded and filtered
        ' with ID 0.
        oRsSSCS = grsGetDBRecordset(oInfo.oClientInfo, "*", "tdCMSSiteTypeShoppingCartSubmit", "SiteTypeID=" & lSiteTypeID)
        If (Not oRsSSCS.EOF) Then
            lCartStatusID = glStatusGetValue(oInfo, oRsSSCS!CartStatusID.lValue)
        End If

        oShoppingCart.gbLoad(oInfo.oClientInfo, lCartStatusID)

        ' An empty cart sets the empty mode (1); otherwise the property is removed, so the page
        ' sees no mode at all.
        If (glGetPositions(oInfo.oClientInfo, lCartStatusID, 1) = 0) Then
            oInfo.oCMSInfos.Prop("FormMode_" & wfMySiteTypeClassID) = wfEnumSiteClassModeID.wfSiteClassModeIDEmpty
        Else
            oInfo.oCMSInfos.gbRemoveProperty("FormMode_" & wfMySiteTypeClassID)
        End If

        lCustomerID = glGetCustomerID(oInfo.oClientInfo)

        ' The loop below adds to these properties by reading them back through cProp, so they must
        ' be cleared first or the previous request's totals would be added onto.
        oInfo.oCMSInfos.gbRemoveProperty("ShoppingCart_SumComplete")
        oInfo.oCMSInfos.gbRemoveProperty("ShoppingCart_SumPositions")
        oInfo.oCMSInfos.gbRemoveProperty("ShoppingCart_SumPosAdd")
        oInfo.oCMSInfos.gbRemoveProperty("ShoppingCart_SumAdditionals")
        oInfo.oCMSInfos.gbRemoveProperty("ShoppingCart_ShipmentCondition")
        oInfo.oCMSInfos.gbRemoveProperty("ShoppingCart_ShipmentConditionPrice")
        oInfo.oCMSInfos.gbRemoveProperty("ShoppingCart_PaymentType")
        oInfo.oCMSInfos.gbRemoveProperty("ShoppingCart_PaymentTypePrice")
        oInfo.oCMSInfos.gbRemoveProperty("ShoppingCart_SumCompleteCurr")
        oInfo.oCMSInfos.gbRemoveProperty("ShoppingCart_SumPositionsCurr")
        oInfo.oCMSInfos.gbRemoveProperty("ShoppingCart_SumPosAddCurr")
        oInfo.oCMSInfos.gbRemoveProperty("ShoppingCart_SumAdditionalsCurr")
        oInfo.oCMSInfos.gbRemoveProperty("ShoppingCart_ShipmentConditionCurr")
        oInfo.oCMSInfos.gbRemoveProperty("ShoppingCart_ShipmentConditionPriceCurr")
        oInfo.oCMSInfos.gbRemoveProperty("ShoppingCart_PaymentTypeCurr")
        oInfo.oCMSInfos.gbRemoveProperty("ShoppingCart_PaymentTypeCurr")

        ' Only positions whose CartID equals the status cart ID count. Example: a normal position
        ' of 10.00 and an additional shipment position of 4.90 give SumComplete 14.90,
        ' SumPositions 10.00, SumAdditionals 4.90 and ShipmentConditionPrice 4.90.
        For Each oShoppingCartPos In oShoppingCart.Positions
            If (oShoppingCartPos.Members.lProp("CartID") = lCartStatusID) Then
                csSingle = oShoppingCartPos.gcGetPrice(oInfo.oClientInfo, lCustomerID, False)
                oInfo.oCMSInfos.Prop("ShoppingCart_SumComplete") = oInfo.oCMSInfos.cProp("ShoppingCart_SumComplete") + csSingle
                If (oShoppingCartPos.Members.lProp("Hidden_Additional") = 0) Then
                    oInfo.oCMSInfos.Prop("ShoppingCart_SumPositions") = oInfo.oCMSInfos.cProp("ShoppingCart_SumPositions") + csSingle
                Else
                    oInfo.oCMSInfos.Prop("ShoppingCart_SumAdditionals") = oInfo.oCMSInfos.cProp("ShoppingCart_SumAdditionals") + csSingle
                End If
                ' Comparing an integer with True matches only the numeric value -1. If several
                ' positions are flagged, the name and price of the last one are kept.
                If (oShoppingCartPos.Members.lProp("Hidden_ShipmentCondition") = True) Then
                    oInfo.oCMSInfos.Prop("ShoppingCart_ShipmentCondition") = oShoppingCartPos.Members.sProp("ShipmentCondition")
                    oInfo.oCMSInfos.Prop("ShoppingCart_ShipmentConditionPrice") = csSingle
                End If
                If (oShoppingCartPos.Members.lProp("Hidden_PaymentType") = True) Then
                    oInfo.oCMSInfos.Prop("ShoppingCart_PaymentType") = oShoppingCartPos.Members.sProp("PaymentType")
                    oInfo.oCMSInfos.Prop("ShoppingCart_PaymentTypePrice") = csSingle
                End If
            End If
        Next

        ' This is computed before tax is added; in the example above it is 10.00 + 4.90 = 14.90.
        oInfo.oCMSInfos.Prop("ShoppingCart_SumPosAdd") = oInfo.oCMSInfos.cProp("ShoppingCart_SumPositions") + oInfo.oCMSInfos.cProp("ShoppingCart_SumAdditionals")

        ' csComplete and lTaxMode start at zero here, and the code below reads whatever values
        ' they hold after this call.
        colTaxes = gcolTaxes(oInfo.oClientInfo, oShoppingCart, csComplete, lTaxMode, 0, sCountry)

        ' Tax is added to the total only in mode 0; with the example, 14.90 plus a csComplete of
        ' 2.83 gives 17.73. Other modes leave the total unchanged.
        If (lTaxMode = 0) Then oInfo.oCMSInfos.Prop("ShoppingCart_SumComplete") = oInfo.oCMSInfos.cProp("ShoppingCart_SumComplete") + csComplete


        ' The currency unit comes from the customer record; a customer ID of 0 still queries with
        ' CustomerID=0.
        sCurrencyUnit = gsGetDBValue(oInfo.oClientInfo, "CurrencyUnit", "tdCustomers", "CustomerID=" & lCustomerID)
        ' Only the complete sum is cash-rounded before formatting; the other sums are just
        ' formatted. After these lines the properties hold formatted text instead of numbers.
        oInfo.oCMSInfos.Prop("ShoppingCart_SumComplete") = gsCurrFormat(oInfo.oClientInfo, gcCurrRoundCash(oInfo.oClientInfo, oInfo.oCMSInfos.cProp("ShoppingCart_SumComplete"), sCurrencyUnit), sCurrencyUnit, -1)
        oInfo.oCMSInfos.Prop("ShoppingCart_SumPositions") = gsCurrFormat(oInfo.oClientInfo, oInfo.oCMSInfos.cProp("ShoppingCart_SumPositions"), sCurrencyUnit, -1)
        oInfo.oCMSInfos.Prop("ShoppingCart_SumPosAdd") = gsCurrFormat(oInfo.oClientInfo, oInfo.oCMSInfos.cProp("ShoppingCart_SumPosAdd"), sCurrencyUnit, -1)
        oInfo.oCMSInfos.Prop("ShoppingCart_SumAdditionals") = gsCurrFormat(oInfo.oClientInfo, oInfo.oCMSInfos.cProp("ShoppingCart_SumAdditionals"), sCurrencyUnit, -1)
        oInfo.oCMSInfos.Prop("ShoppingCart_ShipmentConditionPrice") = gsCurrFormat(oInfo.oClientInfo, oInfo.oCMSInfos.cProp("ShoppingCart_ShipmentConditionPrice"), sCurrencyUnit, -1)
        oInfo.oCMSInfos.Prop("ShoppingCart_PaymentTypePrice") = gsCurrFormat(oInfo.oClientInfo, oInfo.oCMSInfos.cProp("ShoppingCart_PaymentTypePrice"), sCurrencyUnit, -1)
        '------------------------------------------------------------------------------
        ' Single quotes are doubled so the currency unit stays inside the SQL string literal.
        sCurrSign = gsGetDBValue(oInfo.oClientInfo, "CurrSign", "tdCurrencies", "CurrUnit='" & Replace(sCurrencyUnit, "'", "''") & "'")

        ' These Curr variants read back the formatted values stored above, format them again, and
        ' append a space and the currency sign.
        oInfo.oCMSInfos.Prop("ShoppingCart_SumCompleteCurr") = gsCurrFormat(oInfo.oClientInfo, gcCurrRoundCash(oInfo.oClientInfo, oInfo.oCMSInfos.cProp("ShoppingCart_SumComplete"), sCurrencyUnit), sCurrencyUnit, -1) & " " & sCurrSign
        oInfo.oCMSInfos.Prop("ShoppingCart_SumPositionsCurr") = gsCurrFormat(oInfo.oClientInfo, oInfo.oCMSInfos.cProp("ShoppingCart_SumPositions"), sCurrencyUnit, -1) & " " & sCurrSign
        oInfo.oCMSInfos.Prop("ShoppingCart_SumPosAddCurr") = gsCurrFormat(oInfo.oClientInfo, oInfo.oCMSInfos.cProp("ShoppingCart_SumPosAdd"), sCurrencyUnit, -1) & " " & sCurrSign
        oInfo.oCMSInfos.Prop("ShoppingCart_SumAdditionalsCurr") = gsCurrFormat(oInfo.oClientInfo, oInfo.oCMSInfos.cProp("ShoppingCart_SumAdditionals"), sCurrencyUnit, -1) & " " & sCurrSign
        oInfo.oCMSInfos.Prop("ShoppingCart_ShipmentConditionPriceCurr") = gsCurrFormat(oInfo.oClientInfo, oInfo.oCMSInfos.cProp("ShoppingCart_ShipmentConditionPrice"), sCurrencyUnit, -1) & " " & sCurrSign
        oInfo.oCMSInfos.Prop("ShoppingCart_PaymentTypePriceCurr") = gsCurrFormat(oInfo.oClientInfo, oInfo.oCMSInfos.cProp("ShoppingCart_PaymentTypePrice"), sCurrencyUnit, -1) & " " & sCurrSign

        ' The event handlers get the loaded cart and the CMS info through this dynamic object.
        optIn.Prop("ShoppingCart") = oShoppingCart
        optIn.Prop("CMSInfo") = oInfo
        'Event Init CMS AddIn ShoppingCartSubmit 
        If Not gbRaiseAfterEventObject(oInfo.oClientInfo, "CMSAddinInit", "ShoppingCartSubmit", CStr(lSiteTypeID), optIn, sEventReturn) Then
            ' When the event fails, the error is recorded and logged and the function returns its
            ' default False; only a successful event returns True.
            oInfo.oClientInfo.oErrors.bAdd(wfEnumModules.wfSysWeb, sEventReturn)
            oInfo.oClientInfo.LogSysEvent("CMS AddinInit Fehler gbRaiseAfterEventObject Int ShoppingCartSubmit:" & sEventReturn)
        Else
            gbInitSiteType = True
        End If

    End Function

    Public Function gbRunAction(ByVal oCMSInfo As Object, ByVal bAfter As Boolean) As Boolean Implements wfICMSAddin.ICMSAddin.gbRunAction
        Dim bCheckAGB, bCheckWRR, bCheckProducts As Boolean
        Dim bSubmitCart, bDeleteCart, bUpdateCart As Boolean
        Dim oInfo As ASPCMSInfo
        Dim oParameter As ASPCMSParameter
        Dim lFormSiteTypeClass, lSiteTypeID, lCustomerID As Integer
        Dim lTargetSubmitSiteID, lTargetSubmitSiteGroupID As Integer
        Dim lB2BTargetSubmitSiteID, lB2BTargetSubmitSiteGroupID As Integer
        Dim oRsSSCS As Recordset
        Dim sErrorText As String = ""
        Dim sErrTextAGB, sErrTextWRR, sErrTextProducts As String

        Dim lCartStatusID As Integer
        Const wfMySiteTypeClassID As Short = 18
        Dim sEventReturn As String = ""
        Dim s_Land As String = ""


        oInfo = CType(oCMSInfo, ASPCMSInfo)
        'SETTING PARAMETER
        ' -----------------
        If bAfter Then
            ' All the work happens in the before phase; the after call does nothing and reports
            ' success.
            Return True
        End If

        Try
            ' The posted value is a layout ID, which the next lookup turns into a site type. A
            ' missing parameter throws, and the catch turns that into 0.
            oParameter = CType(oInfo.colFormParameter("FormSiteTypeClass" & wfMySiteTypeClassID), ASPCMSParameter)
            lFormSiteTypeClass = oParameter.sFirstValue
        Catch ex As Exception
            lFormSiteTypeClass = 0
        End Try

        oParameter = Nothing


        lSiteTypeID = glGetDBValue(oInfo.oClientInfo, "SiteTypeID", "tdCMSLayouts", "LayoutID=" & lFormSiteTypeClass)

        ' This is set before the settings lookup, because mbUpdateShoppingCart reads it later to
        ' find the payment status.
        oInfo.lCurrentSiteTypeID = lSiteTypeID
        oRsSSCS = grsGetDBRecordset(oInfo.oClientInfo, "*", "tdCMSSiteTypeShoppingCartSubmit", "SiteTypeID=" & lSiteTypeID)

        ' Without a settings row for the site type, the method does nothing and reports success.
        If oRsSSCS.EOF() Then Return True

        ' A non-zero customer ID here is one of the conditions for choosing the B2B target below.
        lCustomerID = oInfo.oCMSInfos.lProp("Global_CustomerID")

        lTargetSubmitSiteID = oRsSSCS.Fields("TargetSubmitSiteID").lValue
        lTargetSubmitSiteGroupID = oRsSSCS.Fields("TargetSubmitSiteGroupID").lValue

        lB2BTargetSubmitSiteID = oRsSSCS.Fields("B2BTargetSubmitSiteID").lValue
        lB2BTargetSubmitSiteGroupID = oRsSSCS.Fields("B2BTargetSubmitSiteGroupID").lValue
        'FORMPARAMETER
        '-------------
        bCheckAGB = oRsSSCS.Fields("CheckAGB").bValue
        sErrTextAGB = oRsSSCS.Fields("ErrTextAGB").sValue

        bCheckWRR = oRsSSCS.Fields("CheckWRR").bValue
        sErrTextWRR = oRsSSCS.Fields("ErrTextWRR").sValue

        bCheckProducts = oRsSSCS.Fields("CheckProducts").bValue
        sErrTextProducts = oRsSSCS.Fields("ErrTextProducts").sValue

        lCartStatusID = glStatusGetValue(oInfo, oRsSSCS!CartStatusID.lValue)

        Try
            ' Only whether the button parameter exists matters; Item throws when the key is
            ' missing, and the catch clears the flag.
            oParameter = CType(oInfo.colFormParameter.Item("cmdSubmitCart"), ASPCMSParameter)
            bSubmitCart = True
        Catch ex As Exception
            bSubmitCart = False
        End Try

        oParameter = Nothing

        Try
            ' The SSL variant also counts as a submit and sets the SSL switch; when it is missing,
            ' bSubmitCart keeps the value set above.
            oParameter = CType(oInfo.colFormParameter.Item("cmdSubmitCartSSL"), ASPCMSParameter)
            oInfo.oCMSInfos.Prop("SSLSwitch") = -1
            bSubmitCart = True
        Catch ex As Exception

        End Try

        oParameter = Nothing

        Try
            oParameter = CType(oInfo.colFormParameter.Item("cmdDeleteCart"), ASPCMSParameter)
            bDeleteCart = True
        Catch ex As Exception
            bDeleteCart = False
        End Try

        oParameter = Nothing

        Try
            oParameter = CType(oInfo.colFormParameter.Item("cmdUpdateCart"), ASPCMSParameter)
            bUpdateCart = True
        Catch ex As Exception
            bUpdateCart = False
        End Try

        oParameter = Nothing

        Try
            ' This checkbox sets the SSL switch whatever action is chosen.
            oParameter = CType(oInfo.colFormParameter.Item("chkChangeCartSSL"), ASPCMSParameter)
            If (gbCBool(oParameter.sFirstValue)) Then
                oInfo.oCMSInfos.Prop("SSLSwitch") = -1
            End If
        Catch ex As Exception

        End Try

        oParameter = Nothing

        If (s_Land = "") Then
            s_Land = "DE"
        End If

        ' Submit takes priority over delete, and delete over update. When no button was posted,
        ' the update branch runs.
        If (bSubmitCart) Then
            '*****************************************************************
            'TRANSLATION
            '-----------
            sErrTextAGB = gsTranslateUserLanguage(oInfo.oClientInfo, sErrTextAGB, oInfo.sLanguage, gsTranslationCategory(oInfo, wfEnumTranslationCategory.wfTCShoppingCart, lSiteTypeID))
            sErrTextWRR = gsTranslateUserLanguage(oInfo.oClientInfo, sErrTextWRR, oInfo.sLanguage, gsTranslationCategory(oInfo, wfEnumTranslationCategory.wfTCShoppingCart, lSiteTypeID))
            sErrTextProducts = gsTranslateUserLanguage(oInfo.oClientInfo, sErrTextProducts, oInfo.sLanguage, gsTranslationCategory(oInfo, wfEnumTranslationCategory.wfTCShoppingCart, lSiteTypeID))
            '*****************************************************************
            'CHECK ALL
            '----------
            sErrorText = msCheckShoppingCart(oInfo, bCheckAGB, sErrTextAGB, bCheckWRR, sErrTextWRR)
            If ((sErrorText = "") And (bCheckProducts)) Then
                If Not (mbCheckForProducts(oInfo, lCartStatusID)) Then
                    sErrorText = sErrTextProducts
                End If
            End If
            If (Not (sErrorText = "")) Then
                sErrorText = gsTranslateUserLanguage(
                    oInfo.oClientInfo, sErrorText, oInfo.sLanguage,
                    gsTranslationCategory(oInfo, wfEnumTranslationCategory.wfTCShoppingCart, lSiteTypeID))
            Else

                ' The B2B target is used when a customer is known and either B2B ID is set. If
                ' only one is set, the other is still copied as 0. Otherwise the normal target
                ' site and group are used.
                If Not (lCustomerID = 0) And ((Not lB2BTargetSubmitSiteID = 0) Or (Not lB2BTargetSubmitSiteGroupID = 0)) Then

                    oInfo.lSiteID = lB2BTargetSubmitSiteID
                    oInfo.lGroupID = lB2BTargetSubmitSiteGroupID

                Else

                    oInfo.lSiteID = lTargetSubmitSiteID
                    oInfo.lGroupID = lTargetSubmitSiteGroupID

                End If


                '*****************************************************************
                oInfo.lCurrentSiteID = oInfo.lSiteID
                ' The current site and group are kept equal to the redirect target, so the page
                ' renders the target.
                oInfo.lCurrentGroupID = oInfo.lGroupID

            End If
        Else

            If (bDeleteCart) Then
                ' A failed delete or update returns True at once, which skips the error property
                ' and the event below.
                If Not (mbDeleteShoppingCart(oInfo, lCartStatusID)) Then
                    Return True
                End If
            Else
                If Not (mbUpdateShoppingCart(oInfo, lCartStatusID)) Then
                    Return True
                End If
            End If
        End If

        If Not (sErrorText = "") Then
            sErrorText = gsTranslateUserLanguage(oInfo.oClientInfo, sErrorText, oInfo.sLanguage, gsTranslationCategory(oInfo, wfEnumTranslationCategory.wfTCShoppingCart, lSiteTypeID))
        End If

        ' Success stores an empty text, which replaces any earlier error.
        oInfo.oCMSInfos.Prop("ShoppingCartSubmit_ErrorText") = sErrorText

        'Event CMS AfterRunAction Addin ShoppingCartSubmit 
        If Not gbRaiseAfterEventObject(oInfo.oClientInfo, "CMSAddin", "ShoppingCartSubmit", CStr(lSiteTypeID), oInfo, sEventReturn) Then
            ' When the event fails, the error is recorded and logged, and the function ends with
            ' its default False.
            oInfo.oClientInfo.oErrors.bAdd(wfEnumModules.wfSysWeb, sEventReturn)
            oInfo.oClientInfo.LogSysEvent("CMS Addin Fehler gbRaiseAfterEventObject Int ShoppingCartSubmit:" & sEventReturn)
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' Returns the error text of the first required checkbox that was not accepted, or an empty
    ''' string. A missing checkbox counts as not accepted: with bCheckAGB set and chkCheckAGB not
    ''' posted, sErrTextAGB is returned.
    ''' </summary>
    Private Function msCheckShoppingCart(ByVal oInfo As ASPCMSInfo, ByVal bCheckAGB As Boolean, ByVal sErrTextAGB As String, ByVal bCheckWRR As Boolean, ByVal sErrTextWRR As String) As String
        Dim bAccept, bAcceptWRR As Boolean
        Dim oParameter As ASPCMSParameter

        Try
            oParameter = CType(oInfo.colFormParameter.Item("chkCheckAGB"), ASPCMSParameter)
            bAccept = gbCBool(oParameter.sFirstValue)
        Catch ex As Exception
            bAccept = False
        End Try

        oParameter = Nothing

        Try
            oParameter = CType(oInfo.colFormParameter.Item("chkCheckWRR"), ASPCMSParameter)
            bAcceptWRR = gbCBool(oParameter.sFirstValue)
        Catch ex As Exception
            bAcceptWRR = False
        End Try

        oParameter = Nothing

        If ((bCheckAGB) And Not (bAccept)) Then
            Return sErrTextAGB
        End If

        If ((bCheckWRR) And Not (bAcceptWRR)) Then
            Return sErrTextWRR
        End If

        Return ""

    End Function

    Private Function mbDeleteShoppingCart(ByVal oInfo As ASPCMSInfo, ByVal lCartID As Integer) As Boolean
        Dim oShoppingCart As New ShoppingCart

        ' A new cart object is used only to delete the cart by ID, and its result is returned as
        ' is.
        Return oShoppingCart.gbDelete(oInfo.oClientInfo, lCartID)
    End Function


    ''' <summary>
    ''' Applies the posted shipment condition and then the payment type. The payment type is handled
    ''' only when a shipment condition was posted and set, because bResult starts False. Every path
    ''' returns True.
    ''' </summary>
    Private Function mbUpdateShoppingCart(ByVal oInfo As ASPCMSInfo, ByVal lcartID As Integer) As Boolean
        Dim sCondition, sPaymenttype As String
        Dim bResult As Boolean
        Dim oShoppingCart As New ShoppingCart
        Dim oParameter As ASPCMSParameter

        sCondition = ""
        sPaymenttype = ""
        Try
            oParameter = CType(oInfo.colFormParameter.Item("cboShipmentCondition"), ASPCMSParameter)
            sCondition = oParameter.sFirstValue
        Catch ex As Exception

        End Try

        oParameter = Nothing

        If Not (sCondition = "") Then
            bResult = ShoppingCartFunctions.gbSetShippingCondition(oInfo.oClientInfo, sCondition, lcartID)
        End If

        If (bResult) Then

            Try
                oParameter = CType(oInfo.colFormParameter.Item("cboPaymentType"), ASPCMSParameter)
                sPaymenttype = oParameter.sFirstValue
            Catch ex As Exception

            End Try

            oParameter = Nothing

            If Not (sPaymenttype = "") Then
                bResult = ShoppingCartFunctions.gbSetPaymentType(oInfo.oClientInfo, sPaymenttype, lcartID)
                If (bResult) Then
                    Dim lPaymentStatusID As Integer
                    Dim sPaymentStatusValues As String
                    ' The payment status ID is read with the current site type set in gbRunAction.
                    ' The payment type is XML-escaped, so "A&B" is stored as
                    ' <Values><PaymentType>A&amp;B</PaymentType></Values>.
                    lPaymentStatusID = glGetDBValue(oInfo.oClientInfo, "PaymentStatusID", "tdCMSSiteTypeShoppingCartSubmit", "SiteTypeID=" & oInfo.lCurrentSiteTypeID)
                    sPaymentStatusValues = "<Values><PaymentType>" & Global.System.Security.SecurityElement.Escape(sPaymenttype) & "</PaymentType></Values>"
                    Call gbStatusSetValue(oInfo, lPaymentStatusID, sPaymentStatusValues)
                End If
            End If

        End If

        Return True


    End Function


    Private Function mbCheckForProducts(ByVal oInfo As ASPCMSInfo, ByVal lCartID As Integer) As Boolean

        ' True when the count returned for this cart is above zero.
        Return (ShoppingCartFunctions.glGetPositions(oInfo.oClientInfo, lCartID, 1) > 0)

    End Function

    ''' <summary>
    ''' Loads the cart and copies each posted parameter whose key starts with "SalesOrder_" into the
    ''' cart members, without the prefix, then saves. A failed load or save returns False.
    ''' </summary>
    Private Shared Function gbSetIndividualCartFields(ByVal oInfo As ASPCMSInfo, ByVal lCartID As Integer) As Boolean
        Dim oShoppingCart As New ShoppingCart
        Dim oParameter As ASPCMSParameter
        Dim oItem As Object

        If Not (oShoppingCart.gbLoad(oInfo.oClientInfo, lCartID)) Then Return False

        oParameter = Nothing
        For Each oItem In oInfo.colFormParameter
            oParameter = CType(oItem, ASPCMSParameter)
            ' The prefix is 11 characters, so Mid starts at position 12: "SalesOrder_Remark"
            ' becomes member "Remark".
            If (Left(oParameter.sKey, "SalesOrder_".Length) = "SalesOrder_") Then
                oShoppingCart.Members.Prop(Mid(oParameter.sKey, ("SalesOrder_".Length) + 1)) = oParameter.sFirstValue
            End If
        Next

        If Not (oShoppingCart.gbSave(oInfo.oClientInfo)) Then Return False

        Return True
    End Function

End Class
