Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.BusinessTasks.Sales.Prices
Imports dorrador.BusinessTasks.Sales.Orders
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Document
Imports dorrador.Sys.Xml
Imports dorrador.FrontendSystem.AspTools

''' <summary>
''' Groups the shared steps of webshop checkout. gbExecuteOrder builds and saves a sales order from
''' the cart kept in client values. gbExecuteFinal later finalizes an order that was saved earlier.
''' Both then optionally pass orders to the ERP system, send the order mails and prepare a tracking
''' tag. All state travels in the ASPWebShopItem argument (client info, address and payment info,
''' order and customer IDs, error message), so the helpers must run in the order the public
''' functions call them.
''' </summary>
Public Class ASPWebShopProcessOrder

#Region "Public Functions"

    ''' <summary>
    ''' Finalizes an order that an earlier gbExecuteOrder call saved with bFinal = False. It returns
    ''' False only when the order cannot be loaded, the final save fails or the payment timeout
    ''' triggers. A failed mail still returns True but leaves a message in sErrMessage. Any
    ''' exception after the final save is only logged, so the function still returns True.
    ''' </summary>
    Public Shared Function gbExecuteFinal(ByVal oItem As ASPWebShopItem, ByVal lOrderID As Integer) As Boolean


        Dim oOrder As New dorrador.BusinessTasks.Sales.Orders.SalesOrder
        Dim bOK As Boolean
        Dim dStart As Date
        Dim dEnd As Date
        Dim dTimeOut As Double
        Dim dDiff As TimeSpan
        Dim colAdditionalEMails As New dorrador.Sys.Tools.Collection

        ' A failed load sets the error text and falls through to the end, where bOK is still
        ' False. The function therefore returns False.
        If Not oOrder.gbLoad(oItem.oClientInfo, lOrderID) Then
            gbExecuteFinal = False
            oItem.sErrMessage = dorrador.Sys.Main.Dictionary.gsTranslate(oItem.oClientInfo, "Die OrderID konnte nicht geladen werden.")
        Else
            ' The customer ID is taken from the loaded order, not from the session. mbMail and the
            ' mail bodies read oItem.lCustomerID to look up the customer number.
            oItem.lCustomerID = oOrder.oMember.lProp("CustomerID", 0)

            ' A client value other than 0 under wfClientValueOrderManual skips the whole final
            ' step: no save, ERP transfer, mail or tracking tag. The function still returns True.
            If gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValueOrderManual, 0) = 0 Then

                ' The clock starts before the final save, so the time used by the save and by the
                ' ERP transfer both count against PaymentTimeout.
                dStart = Date.Now
                ' The True flag saves the order in its final state. A returned ID of 0 means the
                ' save failed.
                If SalesOrderMethodsT.glSaveSalesOrder(oItem.oClientInfo, oOrder, True) = 0 Then
                    gbExecuteFinal = False
                    oItem.sErrMessage = dorrador.Sys.Main.Dictionary.gsTranslate(oItem.oClientInfo, "Die endgültige Verarbeitung des Beleges ist fehlgeschlagen.")
                    Exit Function
                End If

                Try

                    ' ERP transfer runs only when the database edition check for "FIL" passes.
                    ' mbTransferOrderERP itself also checks the ERPAutoWebshop option.
                    If Sys.Permissions.Editions.gbCheckDBEditions(oItem.oClientInfo, "FIL") Then
                        mbTransferOrderERP(oItem, lOrderID)
                    End If

                    ' A PaymentTimeout of 0 (the default when the property is missing) turns the
                    ' timeout check off, because of the dTimeOut <> 0 term below.
                    dTimeOut = gvntGetGeneralProperty(oItem.oClientInfo, "PaymentTimeout", 0)
                    dEnd = Date.Now
                    dDiff = dEnd.Subtract(dStart)
                    ' Example: with PaymentTimeout = 60 and 75.456 seconds elapsed, the order is
                    ' cancelled by mAutoStorno. It receives 75.46 after rounding to two places,
                    ' and the function returns False with the auto-cancel message.
                    If dDiff.TotalSeconds > dTimeOut And dTimeOut <> 0 Then
                        mAutoStorno(oItem, Math.Round(dDiff.TotalSeconds, 2), oOrder)
                        gbExecuteFinal = False
                        oItem.sErrMessage = dorrador.Sys.Main.Dictionary.gsTranslate(oItem.oClientInfo, "Autostorno wegen Zeitüberschreitung")
                        Exit Function
                    End If

                    ' No additional product-specific addresses are collected here, so
                    ' colAdditionalEMails stays empty. mbMail gets no mail type, so it falls back
                    ' to the type stored by gbExecuteOrder, or to text mode.
                    If Not mbMail(oItem, colAdditionalEMails) Then
                        gbExecuteFinal = True
                        oItem.sErrMessage = dorrador.Sys.Main.Dictionary.gsTranslate(oItem.oClientInfo, "Die E-Mails konnten nicht verschickt werden.")
                        Exit Function
                    End If

                    ' Prepares the tracking image tag in a client value. Its result is not
                    ' checked.
                    mbWriteAffilinet(oItem, oOrder)

                Catch exp As Exception
                    ' The exception text itself is not logged, only a fixed message followed by
                    ' the customer ID.
                    oItem.oClientInfo.LogSysEvent("Fehler nach Webshopbelegverarbeitung" & oItem.lCustomerID)
                End Try


            End If
            bOK = True
        End If

        gbExecuteFinal = bOK
    End Function

    ''' <summary>
    ''' Removes the order whose ID is stored in the wfClientValueOrderID client value, if any, and
    ''' clears that value. It always returns True and leaves oItem.lOrderID at 0, whether or not an
    ''' order existed.
    ''' </summary>
    Public Shared Function gbDeleteOrder(ByVal oItem As ASPWebShopItem) As Boolean
        oItem.lOrderID = gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValueOrderID, 0)
        ' The integer ID is used as a condition, so any non-zero ID, including a negative one,
        ' triggers the delete.
        If oItem.lOrderID Then
            ' The result of the delete is not checked, and the client value is cleared regardless.
            SalesOrderMethodsT.gbDeleteSalesOrder(oItem.oClientInfo, oItem.lOrderID)
            gbClearClientValue(oItem.oClientInfo, oItem.wfClientValueOrderID)
        End If
        oItem.lOrderID = 0
        gbDeleteOrder = True
    End Function

    ''' <summary>
    ''' Builds a new sales order from the cart XML in the client values and saves it. With bFinal =
    ''' True it also transfers the order to the ERP system, sends the mails and writes the tracking
    ''' tag. With bFinal = False it only remembers the chosen mail type for gbExecuteFinal. Every
    ''' failure between the begin of the transaction and the save rolls back, sets sErrMessage and
    ''' returns False.
    ''' </summary>
    Public Shared Function gbExecuteOrder(ByVal oItem As ASPWebShopItem, ByVal bFinal As Boolean) As Boolean

        Dim oOrder As New dorrador.BusinessTasks.Sales.Orders.SalesOrder
        Dim colAdditionalEMails As New dorrador.Sys.Tools.Collection
        Dim lOrderID As Integer
        Dim dLastLoginDate As Date
        Dim bOK As Boolean
        Dim lOrderType As Integer
        Dim oAttrib As ASPWebShopAttrib
        Dim sError As String
        Dim sWhere As String
        Dim sMailType As String
        Dim oDeliveryAddress As ASPWebShopAddressInfo
        Dim oCustomerAddress As ASPWebShopAddressInfo


        ' An empty cart is not an error: the function returns True and marks lOrderID with -1 so
        ' callers can tell that no order was created.
        If gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValueProducts, "") = "" Then
            gbExecuteOrder = True
            oItem.lOrderID = -1
            Exit Function
        End If

        ' The previous order is deleted before the transaction begins, so a later rollback does
        ' not bring it back.
        gbDeleteOrder(oItem)
        oItem.oClientInfo.oDataConn.gbBeginTrans(oItem.oClientInfo)

        If Not oOrder.gbNew(oItem.oClientInfo) Then
            oItem.sErrMessage = gsTranslateUserLanguage(oItem.oClientInfo, "Fehler bei Beleginitialisierung", oItem.sLanguage)
            gbExecuteOrder = False
            oItem.oClientInfo.oDataConn.gbRollbackTrans(oItem.oClientInfo)
            Exit Function
        End If

        ' The customer must be resolved before mbSetBankData, because the bank data rows are keyed
        ' by oItem.lCustomerID. A result of 0 is only logged and processing continues.
        oItem.lCustomerID = mlGetCustomerID(oItem)
        If oItem.lCustomerID = 0 Then
            oItem.oClientInfo.LogSysEvent("Kundennummer konnte nicht erzeugt werden - möglicherweise fehlt der Einmalkunde")
        End If

        sError = ""
        ' mbSetBankData returns False either with a translated message in sError (no bank name
        ' given) or with sError empty. The empty case gets the generic customer message below.
        If Not mbSetBankData(oItem, sError) Then
            If sError = "" Then
                oItem.sErrMessage = gsTranslateUserLanguage(oItem.oClientInfo, "Fehler beim Kunden setzen", oItem.sLanguage)
            Else
                oItem.sErrMessage = sError
            End If
            gbExecuteOrder = False
            oItem.oClientInfo.oDataConn.gbRollbackTrans(oItem.oClientInfo)
            Exit Function
        End If

        If Not SalesOrderMethods.gbSetCustomer(oItem.oClientInfo, oOrder, oItem.lCustomerID) Then
            oItem.sErrMessage = gsTranslateUserLanguage(oItem.oClientInfo, "Fehler beim Kunden setzen", oItem.sLanguage)
            gbExecuteOrder = False
            oItem.oClientInfo.oDataConn.gbRollbackTrans(oItem.oClientInfo)
            Exit Function
        End If

        ' Only attributes flagged as order attributes are copied to the order header, each under
        ' the key "Attribute_" followed by the attribute's key.
        For Each oAttrib In oItem.oShopAttributes(oItem)

            If oAttrib.bOrderAttrib Then
                oOrder.oMember.Prop("Attribute_" & oAttrib.sKey) = oAttrib.sValue
            End If
        Next

        oOrder.oMember.Prop("CurrUnit") = oItem.sCurr

        ' Retail logins and the SMS shop take the price type from the shop's price list row in
        ' tdPriceLists. Other B2B logins use the customer's own price type stored on the item.
        If Not oItem.bIsB2BLogin Or oItem.sModulation = oItem.wfModulationSMSShop Then
            oOrder.oMember.Prop("PriceType") = glGetDBValue(oItem.oClientInfo, "PriceType", "tdPriceLists", "PriceListID=" & oItem.lPriceList)
        Else
            oOrder.oMember.Prop("PriceType") = oItem.bCustomerPriceType
        End If
        oOrder.oMember.Prop("MemoText") = oItem.oAddressInfo.sComment
        oOrder.oMember.Prop("ShipmentCondition") = oItem.sShipmentType

        ' A fresh payment info replaces the one mbSetBankData may have created, and it is reread
        ' from the customer. Later steps (order type, payment condition, credit card, payment
        ' position in msSetPositions) all read this instance.
        oItem.oPaymentInfo = New ASPWebShopPaymentInfo
        oItem.oPaymentInfo.gReadCustomer(oItem)

        ' Orders paid through a payment system use the external-debit order type when one is
        ' configured. A value of 0 there falls back to the normal shop order type.
        If Not oItem.oPaymentInfo.bIsPaymentSystem(oItem) Then
            lOrderType = CInt(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfOrderType))
        Else
            lOrderType = glCInt(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfOrderTypeExternalDebit))
            If lOrderType = 0 Then
                lOrderType = CInt(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfOrderType))
            End If
        End If
        ' The order type must be set before positions are added. msSetPositions runs only after
        ' this step succeeds.
        If Not oOrder.gbInitOrderType(oItem.oClientInfo, lOrderType) Then
            oItem.sErrMessage = gsTranslateUserLanguage(oItem.oClientInfo, "Fehler beim OrderType setzen", oItem.sLanguage)
            gbExecuteOrder = False
            oItem.oClientInfo.oDataConn.gbRollbackTrans(oItem.oClientInfo)
            Exit Function
        End If

        ' msSetPositions returns an empty string on success and a translated message on the first
        ' failure. That message becomes sErrMessage directly.
        oItem.sErrMessage = msSetPositions(oItem, oOrder, colAdditionalEMails)
        If oItem.sErrMessage <> "" Then
            gbExecuteOrder = False
            oItem.oClientInfo.LogSysEvent("Fehler bei Positionen setzen" & oItem.sErrMessage)
            oItem.oClientInfo.oDataConn.gbRollbackTrans(oItem.oClientInfo)
            Exit Function
        End If

        'Einstellen der Zahlungskondition / Kreditkartendaten
        If oItem.oPaymentInfo.sPaymentType <> "" Then
            ' The payment type text is converted to an integer payment condition ID, so it must be
            ' numeric whenever it is not empty.
            If Not SalesOrderMethods.gbSetPayment(oItem.oClientInfo, oOrder, CInt(oItem.oPaymentInfo.sPaymentType)) Then
                oItem.sErrMessage = gsTranslateUserLanguage(oItem.oClientInfo, "Fehler beim Setzen der Zahlungskondition des Orders", oItem.sLanguage)
                gbExecuteOrder = False
                oItem.oClientInfo.oDataConn.gbRollbackTrans(oItem.oClientInfo)
                Exit Function
            End If

            'Setzen der Kreditkartendaten
            If oItem.oPaymentInfo.bCreditCard(oItem) Then

                ' The expiry is packed as year times 1000 plus month, with "20" put before the
                ' year text. Example: year "31" and month "4" give CInt("2031") * 1000 + 4 =
                ' 2031004.
                Dim lNCOValue As Integer
                lNCOValue = CInt("20" & glCInt(oItem.oPaymentInfo.sCreditCardValidToYear)) * 1000 +
                glCInt(oItem.oPaymentInfo.sCreditCardValidToMonth)
                ' The card data goes to the item returned by Payments.oItem(Nothing). The result
                ' of gbSetCreditCard is not checked.
                oOrder.Payments.oItem(Nothing).gbSetCreditCard(oItem.oClientInfo, _
                                                                oItem.oPaymentInfo.sCreditCardTyp, _
                                                                oItem.oPaymentInfo.sCreditCardNumber, _
                                                                lNCOValue, "", _
                                                                oItem.oPaymentInfo.sCreditCardOwner, oItem.oPaymentInfo.sCreditCardCheckNumber)

            End If

        End If

        'Adresse initialisieren
        oItem.oAddressInfo = New ASPWebShopAddressInfo
        ' bShipping = True makes gReadCustomer load the delivery address instead of the customer
        ' address.
        oItem.oAddressInfo.bShipping = True
        oItem.oAddressInfo.gReadCustomer(oItem)

        ' A delivery address is written only when it has a first name line. Otherwise the order
        ' keeps the customer's own address.
        If oItem.oAddressInfo.sName1 <> "" Then

            oDeliveryAddress = oItem.oAddressInfo

            ' In the SMS shop the delivery address is set without postal code and city.
            If oItem.sModulation = oItem.wfModulationSMSShop Then
                oDeliveryAddress.sPostalCode = ""
                oDeliveryAddress.sCity = ""
            End If

            If Not SalesOrderMethods.gbSetDeliveryAddress(oItem.oClientInfo, oOrder, oDeliveryAddress.sName1, oDeliveryAddress.sName2, oDeliveryAddress.sStreet, oDeliveryAddress.sStreet2, oDeliveryAddress.sPostalCode, oDeliveryAddress.sCity, oDeliveryAddress.sCountry) Then
                oItem.sErrMessage = gsTranslateUserLanguage(oItem.oClientInfo, "Fehler beim Setzen der Lieferanschrift", oItem.sLanguage)
                gbExecuteOrder = False
                oItem.oClientInfo.oDataConn.gbRollbackTrans(oItem.oClientInfo)
                Exit Function
            End If

            ' -1 is the true value used throughout this code for flag fields, here telling the
            ' order to show the separate delivery address.
            oOrder.oMember.Prop("ShowDeliveryAddress") = -1

            oDeliveryAddress = Nothing
        End If

        ' In the SMS shop the customer address (bShipping = False) is copied field by field into
        ' the order header.
        If oItem.sModulation = oItem.wfModulationSMSShop Then

            oItem.oAddressInfo.bShipping = False
            oItem.oAddressInfo.gReadCustomer(oItem)

            oCustomerAddress = oItem.oAddressInfo

            oOrder.oMember.Prop("Name1") = oCustomerAddress.sName1
            oOrder.oMember.Prop("Name2") = oCustomerAddress.sName2

            ' A post office box wins over the street address when its postal code is filled: the
            ' box goes into Street and its postal code into PostalCode.
            If oCustomerAddress.sPOPostalcode <> "" Then
                oOrder.oMember.Prop("PostalCode") = oCustomerAddress.sPOPostalcode
                oOrder.oMember.Prop("Street") = oCustomerAddress.sPOBox
            Else
                oOrder.oMember.Prop("Street") = oCustomerAddress.sStreet
                oOrder.oMember.Prop("PostalCode") = oCustomerAddress.sPostalCode
            End If

            oOrder.oMember.Prop("Street2") = oCustomerAddress.sStreet2
            oOrder.oMember.Prop("City") = oCustomerAddress.sCity
            oOrder.oMember.Prop("Country") = oCustomerAddress.sCountry

            oCustomerAddress = Nothing
        End If

        If oItem.lRepresentativeID <> 0 Then
            oOrder.oMember.Prop("RepresentativeID") = oItem.lRepresentativeID
        End If

        ' Totals are recalculated after all positions, payment and addresses are in place and
        ' before the save, so the saved sums include the shipping and payment positions.
        If Not SalesOrderMethods.gbRecalcOrder(oItem.oClientInfo, oOrder) Then
            oItem.sErrMessage = gsTranslateUserLanguage(oItem.oClientInfo, "Fehler beim Recalc des Orders", oItem.sLanguage)
            gbExecuteOrder = False
            oItem.oClientInfo.oDataConn.gbRollbackTrans(oItem.oClientInfo)
            Exit Function
        End If

        ' The returned ID is stored in the client value before it is checked for 0. A failed save
        ' therefore also leaves 0 in the final or the temporary order ID value.
        lOrderID = SalesOrderMethodsT.glSaveSalesOrder(oItem.oClientInfo, oOrder, bFinal)
        If bFinal Then
            ' Final orders go to wfClientValueOrderID, which gbDeleteOrder later reads. Non-final
            ' orders go to wfClientValueOrderIDTemp, which this file does not read.
            gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueOrderID, lOrderID)
        Else
            gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueOrderIDTemp, lOrderID)
        End If

        If lOrderID = 0 Then
            oItem.sErrMessage = gsTranslateUserLanguage(oItem.oClientInfo, "Fehler Speichern der Orders", oItem.sLanguage)

            oItem.oClientInfo.LogSysEvent("Fehler Speichern der Orders" & oItem.sErrMessage & " --- " & oOrder.oMember.sProp("Message"))

            gbExecuteOrder = False
            oItem.oClientInfo.oDataConn.gbRollbackTrans(oItem.oClientInfo)
            Exit Function
        End If

        oItem.lOrderID = lOrderID

        ' Finds the most recent login row of this customer that has no order yet, then links it to
        ' the new order by its exact LoginDate.
        sWhere = "ClientID = '$2$' and OrderID=0 and CustomerID=$3$"
        sWhere = Replace(sWhere, "$2$", oItem.oClientInfo.sClientID)
        sWhere = Replace(sWhere, "$3$", gsCStr(oItem.lCustomerID))
        dLastLoginDate = gdtGetDBValue(oItem.oClientInfo, "max(logindate)", "tsWebshoplog", sWhere)
        sWhere = "Update tsWebshopLog set OrderID = $1$ Where " & sWhere & " AND LoginDate=$4$"
        sWhere = Replace(sWhere, "$1$", gsCStr(lOrderID))
        sWhere = Replace(sWhere, "$4$", gsDateTime2Sql(dLastLoginDate))
        glDBExecute(oItem.oClientInfo, sWhere)

        ' Opens a new log row for the same client and shop with no customer and no order.
        ' mlGetCustomerID later fills its CustomerID. The time is set one second ahead, so it
        ' sorts after the row just linked.
        sWhere = "Insert Into tsWebshopLog(ClientID,LoginDate,WebshopID) Values('$1$',$2$,$3$)"
        sWhere = Replace(sWhere, "$1$", oItem.oClientInfo.sClientID)
        sWhere = Replace(sWhere, "$2$", gsDateTime2Sql(DateAdd("s", 1, Date.Now)))
        sWhere = Replace(sWhere, "$3$", gsCStr(oItem.lShopID))
        glDBExecute(oItem.oClientInfo, sWhere)

        ' The customer address is reread and saved back together with the customer number from
        ' tdCustomers. This happens inside the transaction, just before the commit.
        oItem.oAddressInfo = New ASPWebShopAddressInfo
        oItem.oAddressInfo.bShipping = False
        oItem.oAddressInfo.gReadCustomer(oItem)
        oItem.oAddressInfo.sCustomerNumber = gsGetDBValue(oItem.oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" & oItem.lCustomerID)
        oItem.oAddressInfo.gSaveCustomer(oItem)

        ' From here on the order is committed. The ERP transfer and mails below are outside the
        ' transaction and cannot undo it.
        oItem.oClientInfo.oDataConn.gbCommitTrans(oItem.oClientInfo)

        If bFinal Then

            ' The mail type comes from the form field "cboMail". In mbMail, "0" selects HTML and
            ' "1" selects plain text.
            sMailType = oItem.colFormParameter("cboMail").sValue

            If Sys.Permissions.Editions.gbCheckDBEditions(oItem.oClientInfo, "FIL") Then
                mbTransferOrderERP(oItem, lOrderID)
            End If

            ' The mail result is assigned here but then replaced by the True at the end of the
            ' function.
            gbExecuteOrder = mbMail(oItem, colAdditionalEMails, sMailType)
            mbWriteAffilinet(oItem, oOrder)

        Else

            sMailType = oItem.colFormParameter("cboMail").sValue
            ' Stores the chosen mail type so that mbMail, called without a type from
            ' gbExecuteFinal, can read it back.
            gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueMailType, sMailType)

        End If

        gbExecuteOrder = True
    End Function

    ''' <summary>
    ''' Sends a short error notice to the shop's contact address. The customer's e-mail from the
    ''' current customer address is used as sender. The mail lists the client ID, the current time,
    ''' the shop URL built from the registry web root and the user agent. It returns the result of
    ''' the send.
    ''' </summary>
    Public Shared Function gbSendErrorMail(ByVal oItem As ASPWebShopItem) As Boolean
        Dim aText() As String = {"Fehler bei Bestellung", "Bei Speichern einer Bestellung ist es zu einem Fehler gekommen"}
        Dim sBody As String
        Dim sFrom As String
        Dim sTo As String = ""
        Dim sDefaultURL As String

        ' Translates the subject and text array in place into the user's language. Only the first
        ' entry is used, as the subject.
        gbTranslateUserLanguageArray(oItem.oClientInfo, aText, oItem.sLanguage)

        oItem.oAddressInfo = New ASPWebShopAddressInfo
        oItem.oAddressInfo.gReadCustomer(oItem)

        sFrom = oItem.oAddressInfo.sEmail
        sTo = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfCEMail)
        ' Resume Next lets the body be built even if reading the registry or the request fails.
        ' Parts that fail are simply left out or empty.
        On Error Resume Next
        sDefaultURL = gvntGetRegistryValue("Options", "WebRootName")
        sDefaultURL = sDefaultURL & "/Shop/" & ASPWebShopConfig.gsGetShopName(oItem)

        sBody = "ClientID: " & oItem.oClientInfo.sClientID & vbCrLf
        sBody = sBody & "Datum: " & Date.Now & vbCrLf
        sBody = sBody & "Server: " & sDefaultURL & vbCrLf
        sBody = sBody & "System: " & oItem.oRequest.ServerVariables("HTTP_USER_AGENT") & vbCrLf

        On Error GoTo 0

        If Not oItem.oMail.bSendDirect(oItem.oClientInfo, sTo, sFrom, aText(0), sBody) Then
            gbSendErrorMail = False
            Exit Function
        End If

        gbSendErrorMail = True
    End Function

    ''' <summary>
    ''' Notifies the shop's contact address that a customer's payment failed. The mail includes the
    ''' time, the user agent, an optional error text from the payment return and the customer's
    ''' name, street, country, postal code, city and e-mail. It returns the result of the send.
    ''' </summary>
    Public Shared Function gbSendPaymentErrorMail(ByVal oItem As ASPWebShopItem) As Boolean
        Dim aText() As String = {"Fehler bei Bezahlung", _
                                 "Bei der Durchführung einer Bezahlung ist ein Fehler aufgetraten.", _
                                 "Ein Kunde wollte bei Ihnen eine Bestellung durchführen, jedoch schlug der Zahlvorgang fehl.", _
                                 "Datum:", "System:", "Fehler:", "Name:", "Straße:", "Land:", "PLZ / Ort:", _
                                 "E-Mail"}

        Dim sBody As String
        Dim sFrom As String
        Dim sTo As String = ""

        gbTranslateUserLanguageArray(oItem.oClientInfo, aText, oItem.sLanguage)

        oItem.oAddressInfo = New ASPWebShopAddressInfo
        oItem.oAddressInfo.gReadCustomer(oItem)

        sFrom = oItem.oAddressInfo.sEmail
        sTo = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfCEMail)
        On Error Resume Next

        ' The indices follow the aText array above: 2 is the intro sentence, 3 to 10 are the field
        ' labels, and 0 is the subject.
        sBody = aText(2) & vbCrLf & vbCrLf
        sBody = sBody & aText(3) & " " & Date.Now & vbCrLf
        sBody = sBody & aText(4) & " " & oItem.oRequest.ServerVariables("HTTP_USER_AGENT") & vbCrLf
        ' The "Fehler:" line is added only when the payment return carried a non-empty
        ' ret_errormsg query parameter.
        If oItem.oRequest.QueryString("ret_errormsg") <> "" Then
            sBody = sBody & vbCrLf
            sBody = sBody & aText(5) & " " & oItem.oRequest.QueryString("ret_errormsg") & vbCrLf
        End If
        sBody = sBody & vbCrLf
        sBody = sBody & aText(6) & " " & oItem.oAddressInfo.sName1 & vbCrLf
        sBody = sBody & aText(7) & " " & oItem.oAddressInfo.sStreet & vbCrLf
        sBody = sBody & aText(8) & " " & oItem.oAddressInfo.sCountry & vbCrLf
        sBody = sBody & aText(9) & " " & oItem.oAddressInfo.sPostalCode & " " & oItem.oAddressInfo.sCity & vbCrLf
        sBody = sBody & aText(10) & " " & oItem.oAddressInfo.sEmail & vbCrLf

        On Error GoTo 0

        If Not oItem.oMail.bSendDirect(oItem.oClientInfo, sTo, sFrom, aText(0), sBody) Then
            gbSendPaymentErrorMail = False
            Exit Function
        End If

        gbSendPaymentErrorMail = True
    End Function

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Returns the customer to order for. An existing customer ID from the address info is used as
    ''' is. Otherwise the function either reuses a duplicate found by the CRM double check or
    ''' creates a customer from the "Template_WebShopCustomer" template and fills it with the
    ''' entered address. In both cases the open webshop log rows of the client are tagged with the
    ''' result. It may return 0 when no customer could be created.
    ''' </summary>
    Private Shared Function mlGetCustomerID(ByVal oItem As ASPWebShopItem) As Integer

        Dim lCustomerID As Integer
        Dim bDouble As Boolean
        Dim sWhere As String = ""
        Dim sDoubleInfo As String = ""
        Dim lDouble As Integer
        Dim oDynProperties As dorrador.Sys.Tools.DynamicObject


        oItem.oAddressInfo = New ASPWebShopAddressInfo
        oItem.oAddressInfo.gReadCustomer(oItem)

        If oItem.oAddressInfo.lCustomerID = 0 Then

            'Doublecheck ausführen
            If oItem.oAddressInfo.lDoubleCheckID = ASPWebShopEnum.wfEnumDoubleCheck.wfDoubleBestellungIntern Then
                If Sys.Permissions.Editions.gbCheckDBEditions(oItem.oClientInfo, "CRM") Then
                    If glGetGeneralProperty(oItem.oClientInfo, "DoubleCheckWebshop") = -1 Then
                        oDynProperties = oItem.oAddressInfo.oGetDynProperties
                        ' The search uses the address's dynamic properties with 1000 as its second
                        ' argument. Its answer is a semicolon-separated string whose first field
                        ' is the found customer ID, or a non-numeric or zero value when none was
                        ' found.
                        dorrador.BusinessTasks.Base.General.DoubleCheck.gbDoubleCheck(oItem.oClientInfo, 1000, oDynProperties, sDoubleInfo)
                        Dim InfoSplit() As String
                        InfoSplit = StringFunctions.Split(sDoubleInfo, ";")
                        ' A non-zero first field marks a duplicate. That customer is reused as is,
                        ' and its address is not overwritten below.
                        If glCInt(InfoSplit(0)) Then
                            lDouble = glCInt(InfoSplit(0))
                            bDouble = True
                        End If
                    End If
                End If
            End If

            If lDouble = 0 Then
                ' Without a duplicate, a new customer is copied from the template for the entered
                ' country. A returned 0 leaves lDouble at 0, and the function then returns 0.
                lDouble = dorrador.BusinessTasks.Base.General.CustomerServicesT.glCopyCustomerTemplate2(oItem.oClientInfo, "Template_WebShopCustomer", oItem.oAddressInfo.sCountry, True)
            End If

            ' Only a newly created customer gets the entered address written into its address
            ' record, found through tdCustomers.AddressID.
            If lDouble <> 0 And bDouble = False Then
                Dim lAddressID As Integer
                lAddressID = glGetDBValue(oItem.oClientInfo, "AddressID", "tdCustomers", "CustomerID=" & lDouble)
                oItem.oAddressInfo.gbUpdateCustomer(oItem, lAddressID, lDouble)
                ' When the shop property for keeping customers is "-1", the new customer is linked
                ' to this shop. Resume Next ignores a failing insert.
                If oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfObtainCustomers) = "-1" Then
                    sWhere = "Insert Into tdWebshopCustomers(CustomerID,WebshopID) Values($1$,$2$)"
                    sWhere = Replace(sWhere, "$1$", gsCStr(lDouble))
                    sWhere = Replace(sWhere, "$2$", gsCStr(oItem.lShopID))
                    On Error Resume Next
                    glDBExecute(oItem.oClientInfo, sWhere)
                    On Error GoTo 0
                End If
            End If

            ' Every log row of the client without a customer gets this customer. When no row was
            ' updated, a new log row is inserted for the shop with the current time.
            sWhere = "Update tsWebshopLog set CustomerID=$1$ Where ClientID = '$2$' and CustomerID= 0"
            sWhere = Replace(sWhere, "$1$", gsCStr(lDouble))
            sWhere = Replace(sWhere, "$2$", gsCStr(oItem.oClientInfo.sClientID))
            If glDBExecute(oItem.oClientInfo, sWhere) = 0 Then
                sWhere = "Insert Into tsWebshopLog(ClientID,LoginDate,WebshopID,CustomerID) Values('$1$',$2$,$3$,$4$)"
                sWhere = Replace(sWhere, "$1$", oItem.oClientInfo.sClientID)
                sWhere = Replace(sWhere, "$2$", gsDateTime2Sql(Date.Now))
                sWhere = Replace(sWhere, "$3$", gsCStr(oItem.lShopID))
                sWhere = Replace(sWhere, "$4$", gsCStr(lDouble))
                glDBExecute(oItem.oClientInfo, sWhere)
            End If

            lCustomerID = lDouble
        Else
            lCustomerID = oItem.oAddressInfo.lCustomerID

            sWhere = "Update tsWebshopLog set CustomerID=$1$ Where ClientID = '$2$' and CustomerID= 0"
            sWhere = Replace(sWhere, "$1$", gsCStr(lCustomerID))
            sWhere = Replace(sWhere, "$2$", gsCStr(oItem.oClientInfo.sClientID))
            If glDBExecute(oItem.oClientInfo, sWhere) = 0 Then
                sWhere = "Insert Into tsWebshopLog(ClientID,LoginDate,WebshopID,CustomerID) Values('$1$',$2$,$3$,$4$)"
                sWhere = Replace(sWhere, "$1$", oItem.oClientInfo.sClientID)
                sWhere = Replace(sWhere, "$2$", gsDateTime2Sql(Date.Now))
                sWhere = Replace(sWhere, "$3$", gsCStr(oItem.lShopID))
                sWhere = Replace(sWhere, "$4$", gsCStr(lCustomerID))
                glDBExecute(oItem.oClientInfo, sWhere)
            End If

        End If

        mlGetCustomerID = lCustomerID
    End Function

    ''' <summary>
    ''' Makes sure a bank data row exists for the customer's account when the payment info has a
    ''' bank account. It needs oItem.lCustomerID to be set first. It returns True when there is no
    ''' account, when a row already matches customer, bank number and account number, or after
    ''' inserting a new row. It returns False with a message when a new account lacks a bank name.
    ''' </summary>
    Private Shared Function mbSetBankData(ByVal oItem As ASPWebShopItem, ByRef sError As String) As Boolean
        Dim lBankDataID As Integer
        Dim sSQL As String

        If oItem.oPaymentInfo Is Nothing Then
            oItem.oPaymentInfo = New ASPWebShopPaymentInfo
        End If
        oItem.oPaymentInfo.gReadCustomer(oItem)

        If oItem.oPaymentInfo.bHasBankAccount(oItem) Then

            lBankDataID = glGetDBValue(oItem.oClientInfo, "BankDataID", "tdBankData", "CustomerID=" & oItem.lCustomerID & " and BankNumber=" & gsStr2Sql(oItem.oPaymentInfo.sBankNumber) & " and BankAccountNumber = " & gsStr2Sql(oItem.oPaymentInfo.sBankAccountNumber))

            ' A new row needs a bank name. Exit Function here returns False, the default value,
            ' with sError set.
            If lBankDataID = 0 Then
                ' keine weiteren Prüfungen, da rollbackneuanlage über ERP wenn Kontonummer evt. fehlerhaft
                If oItem.oPaymentInfo.sBank = "" Then
                    sError = gsTranslateUserLanguage(oItem.oClientInfo, "Bitte geben Sie eine Bank an.", oItem.sLanguage)
                    Exit Function
                End If
                ' The new row gets its ID from the record ID generator and is written with
                ' BankCollection = -1 and DefaultBank = 0.
                lBankDataID = RecordID.glGetNextRecordID(oItem.oClientInfo, "tdBankData")
                sSQL = "Insert tdBankData(BankDataID,CustomerID,Bank,BankNumber,BankAccountNumber,BankAccountOwner,BankCollection,DefaultBank)"
                sSQL = sSQL & " Values($1$,$2$,$3$,$4$,$5$,$6$,-1,0)"
                sSQL = Replace(sSQL, "$1$", gsCStr(lBankDataID))
                sSQL = Replace(sSQL, "$2$", gsCStr(oItem.lCustomerID))
                sSQL = Replace(sSQL, "$3$", gsStr2Sql(oItem.oPaymentInfo.sBank))
                sSQL = Replace(sSQL, "$4$", gsStr2Sql(oItem.oPaymentInfo.sBankNumber))
                sSQL = Replace(sSQL, "$5$", gsStr2Sql(oItem.oPaymentInfo.sBankAccountNumber))
                sSQL = Replace(sSQL, "$6$", gsStr2Sql(oItem.oPaymentInfo.sBankAccountOwner))
                glDBExecute(oItem.oClientInfo, sSQL)
            End If
        End If

        mbSetBankData = True
    End Function

    ''' <summary>
    ''' Turns each product node of the cart XML into an order position and collects the extra
    ''' notification addresses for matching products. It then appends one shipping position and,
    ''' when the shop enables it, one payment position. It returns "" on success or a translated
    ''' message at the first failure, leaving the order partly filled. Positions are numbered from 1
    ''' in the order they are added.
    ''' </summary>
    Private Shared Function msSetPositions(ByVal oItem As ASPWebShopItem, ByVal oOrder As dorrador.BusinessTasks.Sales.Orders.SalesOrder, ByRef colAdditionalEMails As dorrador.Sys.Tools.Collection) As String
        Dim oXMLFile As dorrador.Sys.Xml.XmlDocument
        Dim oXMLProducts As dorrador.Sys.Xml.XmlNode
        Dim oXMLProduct As dorrador.Sys.Xml.XmlNode
        Dim oPos As dorrador.BusinessTasks.Sales.Orders.SalesOrderPos
        Dim sID As String = ""
        Dim sIdent() As String
        Dim dQuantity As Decimal
        Dim dPrice As Decimal
        Dim lPriceDecimals As Integer
        Dim dMengenFaktor As Decimal
        Dim lPosIndex As Integer
        Dim sData As String
        Dim sData2 As String
        Dim dDeliveryDate As Date
        Dim sTmp As String
        Dim dPricePosition As Decimal
        Dim dPricePositions As Decimal
        Dim dPriceRelevant As Decimal
        Dim dShippingDiscount As Decimal
        Dim lShipmentConditionProductID As Integer
        Dim lProductID As Integer
        Dim sVariants As String
        Dim lPaymentConditionProductID As Integer
        Dim sMemo As String
        Dim oRSTemp As Recordset
        Dim sOrderField As String
        Dim sProductGroup As String
        Dim sProductNumber As String
        Dim aEMails() As String
        Dim lIndex As Integer
        Dim lProcessStatus As Short

        ' The cart XML comes from the same client value that gbExecuteOrder checked for emptiness,
        ' so a document with content is expected here.
        oXMLFile = moLoadXML(oItem)
        oXMLProducts = oXMLFile.selectSingleNode("//" & oItem.wfClientValueProductsRoot)

        ' The notification rules are read once. The recordset is rewound after each product, so
        ' every product is compared with every rule.
        oRSTemp = grsGetDBRecordset(oItem.oClientInfo, "ProductNumberPrefix , ProductGroup, EMailAddress", "tdWebShopEMails")
        lPosIndex = 1

        For Each oXMLProduct In oXMLProducts.selectNodes(oItem.wfClientValueProductsProduct)
            ' The product ID field may carry more parts separated by semicolons. Only the first
            ' part is used as the numeric product ID.
            sIdent = Split(msGetText(oXMLProduct, oItem.wfClientValueProductsProductID), ";")
            sID = sIdent(0)
            ' The quantity and price must be valid decimal text, because CDec throws on anything
            ' else and this function has no handler.
            dQuantity = CDec(msGetText(oXMLProduct, oItem.wfClientValueProductsProductQuantity))
            dPrice = CDec(msGetText(oXMLProduct, oItem.wfClientValueProductsProductPrice))
            lPriceDecimals = CType(msGetText(oXMLProduct, oItem.wfClientValueProductsProductPriceDecimals), Decimal)
            sMemo = msGetText(oXMLProduct, oItem.wfProductMemo)
            sData = msGetText(oXMLProduct, oItem.wfClientValueProductsProductName)
            sVariants = msGetText(oXMLProduct, oItem.wfClientValueProductsProductMainVariant)
            dDeliveryDate = gdtCDate(msGetText(oXMLProduct, oItem.wfClientValueProductsProductDeliveryDate))
            sOrderField = msGetText(oXMLProduct, oItem.wfClientValueProductsProductOrderField)

            oPos = New dorrador.BusinessTasks.Sales.Orders.SalesOrderPos

            If Not oPos.gbNew(oItem.oClientInfo, dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct) Then
                msSetPositions = gsTranslateUserLanguage(oItem.oClientInfo, "Fehler bei Positionsinitialisierung", oItem.sLanguage)
                Exit Function
            End If

            If Not dorrador.BusinessTasks.Sales.Orders.SalesOrderPosMethods.gbSetProduct(oItem.oClientInfo, oOrder, oPos, CInt(sID)) Then
                msSetPositions = gsTranslateUserLanguage(oItem.oClientInfo, "Fehler bei Setzen des Produktes: " & sID, oItem.sLanguage)
                Exit Function
            End If

            'prüfen ob weitere Emailadressen eingetragen werden muss
            If Not oRSTemp.EOF Then
                ' The product group and product number come from the product just set on the
                ' position, not from the XML.
                sProductGroup = oPos.oMember.sProp("ProductGroup")
                sProductNumber = oPos.oMember.sProp("ProductNumber")
                While Not oRSTemp.EOF
                    ' 1 means the rule has no criteria yet, -1 means it matches so far and 0 means
                    ' it failed. Only -1 adds the rule's addresses. Example: a rule with prefix
                    ' "AB" and group "X" matches product "ab-100" in group "x", since both checks
                    ' ignore case. A rule with both fields null stays at 1 and never adds
                    ' addresses.
                    lProcessStatus = 1
                    If Not IsDBNull(oRSTemp.Fields("ProductNumberPrefix").Value) Then

                        If UCase(Left(sProductNumber, Len(CStr(oRSTemp.Fields("ProductNumberPrefix").Value)))) = UCase(CStr(oRSTemp.Fields("ProductNumberPrefix").Value)) Then
                            lProcessStatus = -1
                        Else
                            lProcessStatus = 0
                        End If
                    End If
                    If Not IsDBNull(oRSTemp.Fields("ProductGroup").Value) Then
                        If UCase(sProductGroup) = UCase(CStr(oRSTemp.Fields("ProductGroup").Value)) Then
                            Select Case lProcessStatus
                                Case -1
                                    lProcessStatus = -1
                                Case 0
                                    lProcessStatus = 0
                                ' A rule with only a product group matches when the group is
                                ' equal.
                                Case 1
                                    lProcessStatus = -1
                            End Select
                        Else
                            lProcessStatus = 0
                        End If
                    End If

                    ' An exception while splitting or adding is swallowed. It also ends the loop
                    ' over the remaining addresses of that rule row.
                    Try
                        If lProcessStatus = -1 Then
                            aEMails = Split(CStr(oRSTemp.Fields("EMailAddress").Value), ";")
                            For lIndex = 0 To UBound(aEMails)
                                colAdditionalEMails.Add(Trim(aEMails(lIndex)), Trim(aEMails(lIndex)))
                            Next
                        End If
                    Catch
                    End Try

                    oRSTemp.MoveNext()
                End While
                oRSTemp.MoveFirst()
            End If
            '=================================================================================================

            oPos.oMember.Prop("Quantity") = dQuantity
            ' The discount is reset to 0 and the cart price overrides the price that gbSetProduct
            ' may have filled, so the order uses the price shown in the cart.
            oPos.oMember.Prop("Discount") = 0
            oPos.oMember.Prop("Price") = dPrice
            oPos.oMember.Prop("PosIndex") = lPosIndex
            oPos.oMember.Prop("PosNumber") = lPosIndex
            oPos.oMember.Prop("PriceDecimals") = lPriceDecimals

            If sMemo <> "" Then
                ' The memo from the cart is wrapped in a DIV to be stored as position text.
                oPos.oMember.Prop("PosText") = "<DIV>" & sMemo & "</DIV>"
            End If

            ' Comparing with Nothing tests for the default date, so an empty or unparsable
            ' delivery date in the XML (as returned by gdtCDate) leaves the position's date unset.
            If dDeliveryDate <> Nothing Then
                dorrador.BusinessTasks.Sales.Orders.SalesOrderPosMethods.gbSetDeliveryDate(oItem.oClientInfo, oOrder, oPos, dDeliveryDate)
            End If

            ' The cart's order field value goes into the position field named by the
            ' wfOrderFieldKey shop property. It is dropped when that property is empty.
            If sOrderField <> "" Then
                sTmp = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfOrderFieldKey)
                If sTmp <> "" Then
                    oPos.oMember.Prop(sTmp) = sOrderField
                End If
            End If


            ' The price applies per PriceUnit items, and a PriceUnit of 0 or no product row counts
            ' as 1. Example: quantity 3 at price 10 with PriceUnit 100 adds 3 * 10 / 100 = 0.3 to
            ' the sum. That sum drives the shipping and payment charges below.
            dMengenFaktor = gcGetDBValue(oItem.oClientInfo, "PriceUnit", "tdProducts", "ProductID=" & sID, 0)
            If dMengenFaktor = 0 Then dMengenFaktor = 1

            dPricePosition = (dQuantity * dPrice) / dMengenFaktor
            dPricePositions = dPricePositions + dPricePosition

            ' Variants are attached before the position is added to the order.
            If Not mbSetVariants(oItem, oOrder, oPos, sVariants) Then
                msSetPositions = gsTranslateUserLanguage(oItem.oClientInfo, "Fehler beim Hinzufügen der Varianteninformationen", oItem.sLanguage)
                Exit Function
            End If

            If Not oOrder.Positions.bAdd(oPos) Then
                msSetPositions = gsTranslateUserLanguage(oItem.oClientInfo, "Fehler beim Hinzufügen der Position: " & sID, oItem.sLanguage)
                Exit Function
            End If
            oPos = Nothing
            lPosIndex = lPosIndex + 1
        Next

        ' A non-zero product ID in this shop property switches the shipping line to a discount
        ' position. Zero means a priced shipping position.
        lShipmentConditionProductID = oItem.oProp.glGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShipmentConditionProductID)

        ' Computes the shipping charge from the summed net position value. An exception counts as
        ' 0, and in that case no shipping position is added at all.
        Try
            dPriceRelevant = ASPWebShopShoppingCart.gcGetShippingValue(oItem, dPricePositions, dShippingDiscount)
        Catch
            dPriceRelevant = 0
        End Try

        ' The position name is the translated shipping label from the shop properties, followed by
        ' the chosen shipment condition's name when one is selected.
        sData = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShipping)
        sData = gsTranslateUserLanguage(oItem.oClientInfo, sData, oItem.sLanguage)
        If oItem.sShipmentType <> "" Then
            sData2 = gsGetDBValue(oItem.oClientInfo, "ShipmentCondName", "tdShipmentConditions", "ShipmentCondName=" & gsStr2Sql(oItem.sShipmentType))
            sData = sData & " " & sData2
        End If

        'Die Versandposition hinzufügen
        If dPriceRelevant <> 0 Then
            ' The shipment condition may name its own product. Without one, a manual position uses
            ' the product from the general property Sales_ManualPosProduct.
            lProductID = glGetDBValue(oItem.oClientInfo, "ShipmentCondProductID", "tdShipmentConditions", "ShipmentCondName=" & gsStr2Sql(oItem.sShipmentType))
            oPos = New dorrador.BusinessTasks.Sales.Orders.SalesOrderPos

            If lShipmentConditionProductID = 0 Then

                If lProductID = 0 Then

                    If Not oPos.gbNew(oItem.oClientInfo, dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeManual) Then
                        msSetPositions = gsTranslateUserLanguage(oItem.oClientInfo, "Fehler beim Initialisieren der Versandposition: ", oItem.sLanguage)
                        Exit Function
                    End If

                    sID = gsGetGeneralProperty(oItem.oClientInfo, "Sales_ManualPosProduct", -1)
                Else
                    If Not oPos.gbNew(oItem.oClientInfo, dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct) Then
                        msSetPositions = gsTranslateUserLanguage(oItem.oClientInfo, "Fehler beim Initialisieren der Versandposition: ", oItem.sLanguage)
                        Exit Function
                    End If
                    sID = gsCStr(lProductID)
                End If

                ' -1 is the default for a missing Sales_ManualPosProduct property and stops with
                ' "Einmalartikel nicht gefunden".
                If glCInt(sID) <> -1 Then
                    If Not dorrador.BusinessTasks.Sales.Orders.SalesOrderPosMethods.gbSetProduct(oItem.oClientInfo, oOrder, oPos, CInt(sID), True) Then
                        msSetPositions = gsTranslateUserLanguage(oItem.oClientInfo, "Fehler beim Setzen der Vesandposition: " & sID, oItem.sLanguage)
                        Exit Function
                    End If
                Else
                    msSetPositions = gsTranslateUserLanguage(oItem.oClientInfo, "Einmalartikel nicht gefunden", oItem.sLanguage)
                    Exit Function
                End If

                ' Quantity 1 at the computed charge. The True passed to gbSetProduct above marks
                ' the call as the shipping product.
                oPos.oMember.Prop("Quantity") = 1
                oPos.oMember.Prop("Price") = dPriceRelevant

                ' Only manual positions get the label as name. Product positions keep their
                ' product's name. In text mode a colon is appended so the plain mail reads "label:
                ' amount".
                If lProductID = 0 Then
                    If oItem.bTextOnly Then
                        oPos.oMember.Prop("Name1") = sData & ": "
                    Else
                        oPos.oMember.Prop("Name1") = sData
                    End If
                    oPos.oMember.Prop("Name2") = ""
                End If
            Else
                If Not oPos.gbNew(oItem.oClientInfo, dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeDiscount) Then
                    msSetPositions = gsTranslateUserLanguage(oItem.oClientInfo, "Fehler beim Setzen des Versandrabattes: " & sID, oItem.sLanguage)
                    Exit Function
                End If
                ' The discount amount is taken from dShippingDiscount, as left by
                ' gcGetShippingValue.
                oPos.oMember.Prop("Discount") = dShippingDiscount
                oPos.oMember.Prop("Name1") = sData

            End If

            oPos.oMember.Prop("PosIndex") = lPosIndex
            lPosIndex = lPosIndex + 1

            If Not oOrder.Positions.bAdd(oPos) Then
                msSetPositions = gsTranslateUserLanguage(oItem.oClientInfo, "Fehler beim Hinzufügen der Versandposition", oItem.sLanguage)
                Exit Function
            End If
            oPos = Nothing

        End If
        '-------------------------------------------------------------------------------

        'Die Zahlungsposition hinzufügen
        '--------------------------------------------------------------------------------
        sData = ""
        ' The payment position is considered only when the shop property wfPayment is "-1", and
        ' added only when the computed charge is non-zero.
        sTmp = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPayment)
        If sTmp = "-1" Then
            Try
                dPriceRelevant = ASPWebShopShoppingCart.gcGetPaymentValue(oItem, dPricePositions)
            Catch
                dPriceRelevant = 0
            End Try

            If dPriceRelevant <> 0 Then
                If oItem.oPaymentInfo.sPaymentType <> "" Then
                    ' The payment condition's description becomes the name of a manual payment
                    ' position. With no payment type it stays empty.
                    sData = gsGetDBValue(oItem.oClientInfo, "ConditionDesc", "tdPaymentConditions", "ConditionID=" & gsCStr(glCInt(oItem.oPaymentInfo.sPaymentType)))
                End If

                ' A payment condition with its own product makes a product position. Otherwise a
                ' manual position uses Sales_ManualPosProduct, as the shipping position does.
                lPaymentConditionProductID = glGetDBValue(oItem.oClientInfo, "PaymentCondProductID", "tdPaymentConditions", "ConditionID=" & gsCStr(glCInt(oItem.oPaymentInfo.sPaymentType)))
                oPos = New dorrador.BusinessTasks.Sales.Orders.SalesOrderPos
                If lPaymentConditionProductID = 0 Then

                    If Not oPos.gbNew(oItem.oClientInfo, dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeManual) Then
                        msSetPositions = gsTranslateUserLanguage(oItem.oClientInfo, "Fehler beim Initialisieren der Zahlungsposition: ", oItem.sLanguage)
                        Exit Function
                    End If

                    sID = gsGetGeneralProperty(oItem.oClientInfo, "Sales_ManualPosProduct", -1)

                Else
                    'setzen des Artikels aus tdPaymentConditions
                    If Not oPos.gbNew(oItem.oClientInfo, dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct) Then
                        msSetPositions = gsTranslateUserLanguage(oItem.oClientInfo, "Fehler beim Initialisieren der Zahlungsposition: ", oItem.sLanguage)
                        Exit Function
                    End If
                    sID = gsCStr(lPaymentConditionProductID)
                End If

                If glCInt(sID) <> -1 Then
                    If Not dorrador.BusinessTasks.Sales.Orders.SalesOrderPosMethods.gbSetProduct(oItem.oClientInfo, oOrder, oPos, CInt(sID), True) Then
                        msSetPositions = gsTranslateUserLanguage(oItem.oClientInfo, "Fehler beim Setzen der Zahlungsposition: " & sID, oItem.sLanguage)
                        Exit Function
                    End If
                Else
                    msSetPositions = gsTranslateUserLanguage(oItem.oClientInfo, "Einmalartikel nicht gefunden", oItem.sLanguage)
                    Exit Function
                End If

                oPos.oMember.Prop("Quantity") = 1
                oPos.oMember.Prop("Price") = dPriceRelevant

                If lPaymentConditionProductID = 0 Then
                    If oItem.bTextOnly Then
                        oPos.oMember.Prop("Name1") = sData & ": "
                    Else
                        oPos.oMember.Prop("Name1") = sData
                    End If
                    oPos.oMember.Prop("Name2") = ""
                End If
                ' The payment position takes the next index after the products and the shipping
                ' line.
                oPos.oMember.Prop("PosIndex") = lPosIndex
                lPosIndex = lPosIndex + 1

                If Not oOrder.Positions.bAdd(oPos) Then
                    msSetPositions = gsTranslateUserLanguage(oItem.oClientInfo, "Fehler beim Hinzufügen der Zahlungsposition", oItem.sLanguage)
                    Exit Function

                End If
                oPos = Nothing
            End If
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Adds the variants encoded in sVariants to the position. Pairs are separated by "$;$" and ID
    ''' and quantity by "$,$". Example: "12$,$2$;$15$,$1" adds variant 12 with quantity 2 and
    ''' variant 15 with quantity 1. An empty string adds nothing and returns True. Any exception,
    ''' such as a pair without "$,$", is logged and returns False.
    ''' </summary>
    Private Shared Function mbSetVariants(ByVal oItem As ASPWebShopItem, ByVal oOrder As dorrador.BusinessTasks.Sales.Orders.SalesOrder, ByVal oPos As dorrador.BusinessTasks.Sales.Orders.SalesOrderPos, ByVal sVariants As String) As Boolean

        Dim sVariantsSplit() As String
        Dim sVariantSplit() As String
        Dim lVariant As Integer
        Dim oPosVar As dorrador.BusinessTasks.Sales.Orders.SalesOrderPosVar

        Try
            If sVariants <> "" Then

                sVariantsSplit = Split(sVariants, "$;$")

                For lVariant = 0 To UBound(sVariantsSplit)

                    sVariantSplit = Split(sVariantsSplit(lVariant), "$,$")

                    oPosVar = New dorrador.BusinessTasks.Sales.Orders.SalesOrderPosVar

                    oPosVar.oMember.Prop("VariantID") = sVariantSplit(0)
                    oPosVar.oMember.Prop("Quantity") = sVariantSplit(1)
                    oPos.Variants.Add(oPosVar)
                    oPosVar = Nothing

                Next

            End If

            mbSetVariants = True

        Catch exp As Exception
            oItem.oClientInfo.LogSysEvent("unbekannter Fehler msSetVariants" & exp.Message)
            mbSetVariants = False
        End Try


    End Function

    ''' <summary>
    ''' Loads the cart XML from the client value into a new document. An empty value gives an empty
    ''' document without calling loadXML.
    ''' </summary>
    Private Shared Function moLoadXML(ByVal oItem As ASPWebShopItem) As dorrador.Sys.Xml.XmlDocument

        Dim oXML As New dorrador.Sys.Xml.XmlDocument
        Dim sXML As String

        sXML = gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValueProducts, "")

        If sXML <> "" Then
            oXML.loadXML(sXML)
        End If

        moLoadXML = oXML

    End Function

    ''' <summary>
    ''' Returns the text of the child node selected by sTag. The node must exist: when
    ''' selectSingleNode returns Nothing, reading .text throws a NullReferenceException, and
    ''' msSetPositions does not catch it.
    ''' </summary>
    Private Shared Function msGetText(ByVal oNode As dorrador.Sys.Xml.XmlNode, ByVal sTag As String) As String
        Dim oX As dorrador.Sys.Xml.XmlNode

        oX = oNode.selectSingleNode(sTag)

        msGetText = oX.text
        oX = Nothing
    End Function

    ''' <summary>
    ''' Sends the order confirmation to the customer and the new-order notice to the shop. The
    ''' customer mail is saved through MailTools.gbSaveMail; the shop and extra notices are sent
    ''' with bSendDirect. It returns False at the first failed save or send, leaving oItem.bMail
    ''' True and the stored mail type in place. On success it clears both.
    ''' </summary>
    Private Shared Function mbMail(ByVal oItem As ASPWebShopItem, ByRef colAdditionalEMails As dorrador.Sys.Tools.Collection, Optional ByVal sMailType As String = "") As Boolean

        Dim sShopEMail As String = ""
        Dim sRecipientEMail As String = ""
        Dim sMailBodyOwner As String = ""
        Dim sMailBodyCustomer As String = ""
        Dim sMailBodyCustomerTo As String = ""
        Dim sMailBodyCustomerFrom As String = ""
        Dim sOwnerTo As String = ""
        Dim sCustomerNumber As String = ""
        Dim sOrderNumber As String = ""
        Dim sPaymentNumber As String = ""
        Dim aText() As String
        Dim sSupportEMail As String
        Dim lMailID As Integer
        Dim i As Integer
        Dim oMailAddress As Object

        ' The address info is read only when none is loaded. gbExecuteOrder leaves the customer
        ' address loaded, while gbExecuteFinal starts without one.
        If oItem.oAddressInfo Is Nothing Then
            oItem.oAddressInfo = New ASPWebShopAddressInfo
            oItem.oAddressInfo.bShipping = False
            oItem.oAddressInfo.gReadCustomer(oItem)
        End If

        sCustomerNumber = gsGetDBValue(oItem.oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" & oItem.lCustomerID)
        sOrderNumber = gsGetDBValue(oItem.oClientInfo, "OrderNumber", "tdSalesOrders", "OrderID=" & oItem.lOrderID)
        sPaymentNumber = ""
        On Error Resume Next
        ' A missing or unreadable payment reference leaves the number empty instead of failing.
        sPaymentNumber = gsCStr(gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValuePaymentReference, ""))
        On Error GoTo 0

        ' Without an explicit type the one stored by gbExecuteOrder is used. When none was stored,
        ' "1" (plain text) is the default. Types other than "0" and "1" leave the bodies empty.
        If sMailType = "" Then
            Dim oTemp As Object
            oTemp = gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValueMailType, "")
            If oTemp = "" Then
                sMailType = gsCStr(1)
            Else
                sMailType = oTemp
            End If
        End If

        aText = {"Ihre Bestellung", "Neue Webshop-Bestellung"}
        gbTranslateUserLanguageArray(oItem.oClientInfo, aText, oItem.sLanguage)

        sShopEMail = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfCEMail)
        sRecipientEMail = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfRecipientEmail)
        sMailBodyCustomerTo = oItem.oAddressInfo.sEmail
        ' In the SMS shop the second e-mail address stands in when the first one is empty.
        If oItem.sModulation = oItem.wfModulationSMSShop Then
            If oItem.oAddressInfo.sEmail2 <> "" And sMailBodyCustomerTo = "" Then
                sMailBodyCustomerTo = oItem.oAddressInfo.sEmail2
            End If
        End If

        sSupportEMail = gvntGetSetting(oItem.oClientInfo, "EMail_Support")

        ' bMail stays True while the bodies are built, which lets the code that renders the order
        ' summary know it is producing mail content.
        oItem.bMail = True

        ' Without a customer address no confirmation is saved. When wfRecipientEmailAdd is "-1",
        ' the HTML confirmation is still built so it can go to the shop.
        If sMailBodyCustomerTo <> "" Then
            sMailBodyCustomerFrom = sMailBodyCustomerTo
            ' Formats the customer address together with the customer's name. In the SMS shop a
            ' differing second address is appended after a semicolon.
            sMailBodyCustomerFrom = dorrador.BusinessTasks.Base.MailTools.MailTools.gsGetEMailAddress(sMailBodyCustomerFrom, oItem.oAddressInfo.sName1, oItem(oItem), 0)
            If oItem.sModulation = oItem.wfModulationSMSShop Then
                If oItem.oAddressInfo.sEmail2 <> "" And oItem.oAddressInfo.sEmail2 <> sMailBodyCustomerTo Then
                    If sMailBodyCustomerTo = "" Then
                        sMailBodyCustomerFrom = oItem.oAddressInfo.sEmail2
                    Else
                        sMailBodyCustomerFrom = sMailBodyCustomerTo & ";" & oItem.oAddressInfo.sEmail2
                    End If
                End If
            End If

            Select Case sMailType
                Case "0"
                    'HTML Template
                    sMailBodyCustomer = msGetMailBodyHTML(oItem)
                Case "1"
                    ' bTextOnly is switched on only while the text body is built. msSetPositions
                    ' and the summary code read it to shape names as plain text.
                    oItem.bTextOnly = True
                    sMailBodyCustomer = msGetMailBodyText(oItem)
                    oItem.bTextOnly = False
            End Select
            ' The same three placeholders are replaced in both bodies: customer number, order
            ' number and payment reference.
            sMailBodyCustomer = Replace(sMailBodyCustomer, "$Kundennummer$", sCustomerNumber)
            sMailBodyCustomer = Replace(sMailBodyCustomer, "$Belegnummer$", sOrderNumber)
            sMailBodyCustomer = Replace(sMailBodyCustomer, "$Zahlungsnummer$", sPaymentNumber)

            ' When the shop uses the mail system's save mode, the mail mode, preview and
            ' attachment properties are passed as well. Both calls use the translated "Ihre
            ' Bestellung" plus the order number as subject.
            If gbCBool(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfUseMailwesenSaveMail)) Then

                If Not dorrador.BusinessTasks.Base.MailTools.MailTools.gbSaveMail(oItem.oClientInfo, lMailID, i, sShopEMail, sMailBodyCustomerFrom, "", "", aText(0) & ": " & gsGetDBValue(oItem.oClientInfo, "OrderNumber", "tdSalesOrders", "OrderID=" & oItem.lOrderID), sMailBodyCustomer, glCInt(sMailType), True, aText(0) & ": " & gsGetDBValue(oItem.oClientInfo, "OrderNumber", "tdSalesOrders", "OrderID=" & oItem.lOrderID), oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfMailMode), oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfMailPreview), oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfMailAttachments)) Then
                    mbMail = False
                    Exit Function
                End If
            Else
                If Not dorrador.BusinessTasks.Base.MailTools.MailTools.gbSaveMail(oItem.oClientInfo, lMailID, i, sShopEMail, sMailBodyCustomerFrom, "", "", aText(0) & ": " & gsGetDBValue(oItem.oClientInfo, "OrderNumber", "tdSalesOrders", "OrderID=" & oItem.lOrderID), sMailBodyCustomer, glCInt(sMailType), True) Then
                    mbMail = False
                    Exit Function
                End If
            End If
        Else
            If oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfRecipientEmailAdd) = "-1" Then
                sMailBodyCustomer = msGetMailBodyHTML(oItem)
            End If
        End If

        ' The shop notice is sent only when the shop has a contact address. The customer address
        ' is reread first, as the delivery read may have replaced it.
        If sShopEMail <> "" Then
            oItem.oAddressInfo.bShipping = False
            oItem.oAddressInfo.gReadCustomer(oItem)
            ' The sender slot of the notice is filled from the configured recipient address, else
            ' the customer's address, else the support setting. In the SMS shop the second
            ' customer address wins over support.
            If sRecipientEMail = "" Then
                If sMailBodyCustomerTo <> "" Then
                    sOwnerTo = sMailBodyCustomerTo
                Else
                    sOwnerTo = sSupportEMail
                    If oItem.sModulation = oItem.wfModulationSMSShop Then
                        If oItem.oAddressInfo.sEmail2 <> "" Then
                            sOwnerTo = oItem.oAddressInfo.sEmail2
                        End If
                    End If
                End If
            Else
                sOwnerTo = sRecipientEMail
            End If
            Select Case sMailType
                Case "0"
                    'HTML Template
                    sMailBodyOwner = msGetMailBodyHTMLOwner(oItem)
                Case "1"
                    oItem.bTextOnly = True
                    sMailBodyOwner = msGetMailBodyTextOwner(oItem)
                    oItem.bTextOnly = False
            End Select
            sMailBodyOwner = Replace(sMailBodyOwner, "$Kundennummer$", sCustomerNumber)
            sMailBodyOwner = Replace(sMailBodyOwner, "$Belegnummer$", sOrderNumber)
            sMailBodyOwner = Replace(sMailBodyOwner, "$Zahlungsnummer$", sPaymentNumber)

            ' bSendDirect takes the recipient first and the sender second, as in gbSendErrorMail.
            ' So the notice goes to the shop address with sOwnerTo as sender. When
            ' wfRecipientEmailAdd is "-1", the shop gets the customer's body instead of the short
            ' owner body.
            If oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfRecipientEmailAdd) <> "-1" Then
                If Not oItem.oMail.bSendDirect(oItem.oClientInfo, sShopEMail, sOwnerTo, aText(1), sMailBodyOwner, CShort(sMailType)) Then
                    mbMail = False
                    Exit Function
                End If
            Else
                If Not oItem.oMail.bSendDirect(oItem.oClientInfo, sShopEMail, sOwnerTo, aText(1), sMailBodyCustomer, CShort(sMailType)) Then
                    mbMail = False
                    Exit Function
                End If
            End If

            ' Each address collected by msSetPositions receives the short owner body with the same
            ' sender. The first failed send stops the loop.
            For Each oMailAddress In colAdditionalEMails
                If Not oItem.oMail.bSendDirect(oItem.oClientInfo, gsCStr(oMailAddress), sOwnerTo, aText(1), sMailBodyOwner, CShort(sMailType)) Then
                    mbMail = False
                    Exit Function
                End If
            Next
        End If

        oItem.bMail = False
        gbClearClientValue(oItem.oClientInfo, oItem.wfClientValueMailType)

        mbMail = True

    End Function

    ''' <summary>
    ''' Builds the short HTML notice for the shop: a translated headline and a two-row table with
    ''' the customer number and order number looked up from tdCustomers and tdSalesOrders.
    ''' </summary>
    Private Shared Function msGetMailBodyHTMLOwner(ByVal oItem As ASPWebShopItem) As String
        Dim oText As New dorrador.Sys.Tools.FastString
        Dim sHTML As String
        Dim aText() As String


        aText = {"Sie haben eine neue Bestellung erhalten.", "Kundennummer:", "Belegnummer:"}
        gbTranslateUserLanguageArray(oItem.oClientInfo, aText, oItem.sLanguage)

        oText.bAppend("<HTML>" & vbCrLf)
        oText.bAppend("<BODY>" & vbCrLf)
        oText.bAppend(aText(0) & vbCrLf)
        oText.bAppend("<TABLE width=""100%"">" & vbCrLf)
        oText.bAppend("<TR>" & vbCrLf)
        oText.bAppend("<TD width=""5%"">" & vbCrLf)
        oText.bAppend("<NOBR>" & aText(1) & "</NOBR>" & vbCrLf)
        oText.bAppend("</TD>" & vbCrLf)
        oText.bAppend("<TD width=""95%"">" & vbCrLf)
        oText.bAppend("<B>" & gsGetDBValue(oItem.oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" & oItem.lCustomerID) & "</B>" & vbCrLf)
        oText.bAppend("</TD>" & vbCrLf)
        oText.bAppend("</TR>" & vbCrLf)
        oText.bAppend("<TR>" & vbCrLf)
        oText.bAppend("<TD width=""5%"">" & vbCrLf)
        oText.bAppend("<NOBR>" & aText(2) & "</NOBR>" & vbCrLf)
        oText.bAppend("</TD>" & vbCrLf)
        oText.bAppend("<TD width=""95%"">" & vbCrLf)
        oText.bAppend("<B>" & gsGetDBValue(oItem.oClientInfo, "OrderNumber", "tdSalesOrders", "OrderID=" & oItem.lOrderID) & "</B>" & vbCrLf)
        oText.bAppend("</TD>" & vbCrLf)
        oText.bAppend("</TR>" & vbCrLf)
        oText.bAppend("</TABLE>" & vbCrLf)
        oText.bAppend("</BODY>" & vbCrLf)
        oText.bAppend("</HTML>" & vbCrLf)

        sHTML = oText.sString

        msGetMailBodyHTMLOwner = sHTML
    End Function

    ''' <summary>
    ''' Builds the HTML confirmation for the customer. It holds the same header table as the owner
    ''' notice, followed by the order summary from ASPWebShopFinal and the shop's mail footer memo.
    ''' </summary>
    Private Shared Function msGetMailBodyHTML(ByVal oItem As ASPWebShopItem) As String
        Dim oText As New dorrador.Sys.Tools.FastString
        Dim sHTML As String
        Dim aText() As String

        aText = {"Hiermit bestätigen wir Ihnen den Eingang folgender Bestellung.", "Ihre Kundennummer lautet:", "Ihre Belegnummer lautet:"}
        gbTranslateUserLanguageArray(oItem.oClientInfo, aText, oItem.sLanguage)

        oText.bAppend("<HTML>" & vbCrLf)
        oText.bAppend("<BODY>" & vbCrLf)
        oText.bAppend(aText(0) & vbCrLf)
        oText.bAppend("<TABLE width=""100%"">" & vbCrLf)
        oText.bAppend("<TR>" & vbCrLf)
        oText.bAppend("<TD width=""5%"" nowrap >" & vbCrLf)
        oText.bAppend("<NOBR>" & aText(1) & "</NOBR>" & vbCrLf)
        oText.bAppend("</TD>" & vbCrLf)
        oText.bAppend("<TD width=""95%"">" & vbCrLf)
        oText.bAppend("<B>" & gsGetDBValue(oItem.oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" & oItem.lCustomerID) & "</B>" & vbCrLf)
        oText.bAppend("</TD>" & vbCrLf)
        oText.bAppend("</TR>" & vbCrLf)
        oText.bAppend("<TR>" & vbCrLf)
        oText.bAppend("<TD width=""5%"" nowrap >" & vbCrLf)
        oText.bAppend("<NOBR>" & aText(2) & "</NOBR>" & vbCrLf)
        oText.bAppend("</TD>" & vbCrLf)
        oText.bAppend("<TD width=""95%"">" & vbCrLf)
        oText.bAppend("<B>" & gsGetDBValue(oItem.oClientInfo, "OrderNumber", "tdSalesOrders", "OrderID=" & oItem.lOrderID) & "</B>" & vbCrLf)
        oText.bAppend("</TD>" & vbCrLf)
        oText.bAppend("</TR>" & vbCrLf)
        oText.bAppend("</TABLE>" & vbCrLf)
        oText.bAppend(ASPWebShopFinal.gsGetFinal(oItem))
        oText.bAppend(ASPWebShopMemoRef.sGetMemoText(oItem, ASPWebShopEnum.wfEnumMemoType.wfMemoTypeMailFooter, oItem.sLanguage))
        oText.bAppend("</BODY>" & vbCrLf)
        oText.bAppend("</HTML>" & vbCrLf)

        sHTML = oText.sString

        ' The summary and footer contain the cache tokens used for web pages. Here they are
        ' replaced with mail values: the client ID and external link tokens are removed, and the
        ' shop token becomes the current database name. Page root, group, language, parameter and
        ' action type get this request's values.
        sHTML = Replace(sHTML, oItem.wfCacheClientID, "")
        sHTML = Replace(sHTML, oItem.wfCacheShopID, oItem.oClientInfo.oClientProperties.sCurrentDatabase(False))
        sHTML = Replace(sHTML, oItem.sMemoBookmark, oItem.wfWebshopFile(True))
        sHTML = Replace(sHTML, oItem.wfCacheExternalDetail, "")
        sHTML = Replace(sHTML, oItem.wfCacheExternalLinkList, "")
        sHTML = Replace(sHTML, oItem.sWebPageRoot, SysOptions.sWebRootName(False, oItem.oClientInfo.sAppName))
        sHTML = Replace(sHTML, oItem.wfCacheGroup, oItem.sGroup)
        sHTML = Replace(sHTML, oItem.wfCacheLanguage, oItem.sLanguage)
        sHTML = Replace(sHTML, oItem.wfCacheParam, oItem.sParam)
        ' When a product search is active, the action type token becomes wfActionNone, so links in
        ' the mail do not repeat the search.
        If oItem.sSearchProducts <> "" Then
            sHTML = Replace(sHTML, oItem.wfCacheType, gsCStr(ASPWebShopEnum.wfEnumActionType.wfActionNone))
        Else
            sHTML = Replace(sHTML, oItem.wfCacheType, gsCStr(oItem.lType))
        End If
        ' Document references in the HTML are filled last, using whether the current request came
        ' over SSL.
        sHTML = DocDocumentsT.gsFillDocuments(oItem.oClientInfo, sHTML, ToolFunctions.gbSSLRequest(oItem.oRequest))

        msGetMailBodyHTML = sHTML
    End Function

    ''' <summary>
    ''' Builds the plain text shop notice with the same three translated lines as the HTML owner
    ''' notice.
    ''' </summary>
    Private Shared Function msGetMailBodyTextOwner(ByVal oItem As ASPWebShopItem) As String
        Dim oText As New dorrador.Sys.Tools.FastString
        Dim aText() As String

        aText = {"Sie haben eine neue Bestellung erhalten.", "Kundennummer:", "Belegnummer:"}
        gbTranslateUserLanguageArray(oItem.oClientInfo, aText, oItem.sLanguage)

        oText.bAppend(aText(0) & vbCrLf)
        oText.bAppend(aText(1))
        oText.bAppend(gsGetDBValue(oItem.oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" & oItem.lCustomerID) & vbCrLf)
        oText.bAppend(aText(2))
        oText.bAppend(gsGetDBValue(oItem.oClientInfo, "OrderNumber", "tdSalesOrders", "OrderID=" & oItem.lOrderID) & vbCrLf)

        msGetMailBodyTextOwner = oText.sString
    End Function

    ''' <summary>
    ''' Builds the plain text confirmation: the header lines, then the order summary and the mail
    ''' footer converted to plain text with gsConvert2Plain.
    ''' </summary>
    Private Shared Function msGetMailBodyText(ByVal oItem As ASPWebShopItem) As String
        Dim oText As New dorrador.Sys.Tools.FastString
        Dim aText() As String

        aText = {"Hiermit bestätigen wir Ihnen den Eingang folgender Bestellung.", "Ihre Kundennummer lautet:", "Ihre Belegnummer lautet:"}
        gbTranslateUserLanguageArray(oItem.oClientInfo, aText, oItem.sLanguage)

        oText.bAppend(aText(0) & vbCrLf)
        oText.bAppend(aText(1) & " ")
        oText.bAppend(gsGetDBValue(oItem.oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" & oItem.lCustomerID) & vbCrLf)
        oText.bAppend(aText(2) & " ")
        oText.bAppend(gsGetDBValue(oItem.oClientInfo, "OrderNumber", "tdSalesOrders", "OrderID=" & oItem.lOrderID) & vbCrLf)
        oText.bAppend(oItem.gsConvert2Plain(ASPWebShopFinal.gsGetFinal(oItem)))
        oText.bAppend(vbCrLf)
        oText.bAppend(oItem.gsConvert2Plain(ASPWebShopMemoRef.sGetMemoText(oItem, ASPWebShopEnum.wfEnumMemoType.wfMemoTypeMailFooter, oItem.sLanguage)))

        msGetMailBodyText = oText.sString
    End Function

    ''' <summary>
    ''' Transfers orders to the ERP system when the ERP option ERPAutoWebshop is on. It first
    ''' retries every order of the current division and shop order type that has no ERP ID and is in
    ''' state 1 or 3, then the given order if that list did not include it. Each failed transfer is
    ''' reported by mail with the last error text, and the loop continues.
    ''' </summary>
    Private Shared Function mbTransferOrderERP(ByVal oItem As ASPWebShopItem, ByVal lOrderID As Integer) As Boolean

        Dim rsTemp As Recordset
        Dim bInsertedAlready As Boolean = False

        If Not dorrador.BusinessTasks.ERPFrontend.Tools.gbERPOption(oItem.oClientInfo, "ERPAutoWebshop") Then

            mbTransferOrderERP = True
            Exit Function
        End If

        ' The order type in this filter is the normal shop order type, so orders saved under the
        ' external-debit order type are not picked up in this retry list.
        rsTemp = grsGetDBRecordset(oItem.oClientInfo, "OrderID,OrderNumber", "tdSalesOrders", "DivisionNr=" & oItem.oClientInfo.oClientProperties.lDivisionNr & " AND OrderType=" & oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfOrderType) & " AND SalesOrderERPID IS NULL AND (OrderState=1 or OrderState=3)")

        While Not rsTemp.EOF

            'Auftrag nochmal übertragen
            If rsTemp.Fields("OrderID").Value = lOrderID Then
                ' When the current order is in the list, it is transferred inside the loop, and
                ' the bInsertedAlready flag prevents a second insert below.
                bInsertedAlready = True
            End If

            If Not dorrador.BusinessTasks.ERPFrontend.MainMethods.gbInsertOrder(oItem.oClientInfo, rsTemp.Fields("OrderID").lValue) Then
                mbSendErrorTransferMail(oItem, rsTemp.Fields("Ordernumber").Value, oItem.oClientInfo.oErrors.sErrText)
            End If

            rsTemp.MoveNext()
        End While

        If Not bInsertedAlready Then
            If Not dorrador.BusinessTasks.ERPFrontend.MainMethods.gbInsertOrder(oItem.oClientInfo, lOrderID) Then
                mbSendErrorTransferMail(oItem, gsGetDBValue(oItem.oClientInfo, "OrderNumber", "tdSalesOrders", "OrderID=" & lOrderID), oItem.oClientInfo.oErrors.sErrText)
            End If
        End If

        rsTemp.Close()

    End Function

    ''' <summary>
    ''' Mails an ERP transfer failure to the shop's contact address with the order number, the error
    ''' text, the time, the shop URL and the user agent. It returns the send result.
    ''' </summary>
    Private Shared Function mbSendErrorTransferMail(ByVal oItem As ASPWebShopItem, ByVal sOrderNumber As String, ByVal sErrorText As String) As Boolean
        Dim aText() As String = {"Fehler bei ERP Übergabe", _
                                 "Bei der Übergabe einer bisher nicht übergebenen Bestellung ist es zu folgendem Fehler gekommen:", _
                                 "Belegnummer:"}
        Dim sBody As String = ""
        Dim sFrom As String = ""
        Dim sTo As String = ""
        Dim sDefaultURL As String = ""

        gbTranslateUserLanguageArray(oItem.oClientInfo, aText, oItem.sLanguage)

        sTo = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfCEMail)

        ' Resume Next lets the mail go out even if reading the registry or the request fails while
        ' the body is built.
        On Error Resume Next
        sDefaultURL = gvntGetRegistryValue("Options", "WebRootName")
        sDefaultURL = sDefaultURL & "/Shop/" & ASPWebShopConfig.gsGetShopName(oItem)

        sBody = sBody & aText(2) & sOrderNumber & vbCrLf
        sBody = sBody & aText(1) & vbCrLf
        sBody = sBody & "Datum: " & Date.Now & vbCrLf
        sBody = sBody & sErrorText & vbCrLf
        sBody = sBody & "Server: " & sDefaultURL & vbCrLf
        sBody = sBody & "System: " & oItem.oRequest.ServerVariables("HTTP_USER_AGENT") & vbCrLf
        On Error GoTo 0

        If Not oItem.oMail.bSendDirect(oItem.oClientInfo, sTo, sFrom, aText(0), sBody) Then
            mbSendErrorTransferMail = False
            Exit Function
        End If

        mbSendErrorTransferMail = True
    End Function

    ''' <summary>
    ''' Stores a tracking image tag in a client value when the shop has a partner number configured.
    ''' The tag's placeholders take the partner number, the order number and the net amount (gross
    ''' minus tax, so gross 119 and tax 19 give 100), plus the order currency. It always returns
    ''' True.
    ''' </summary>
    Private Shared Function mbWriteAffilinet(ByVal oItem As ASPWebShopItem, ByVal oOrder As dorrador.BusinessTasks.Sales.Orders.SalesOrder) As Boolean
        Dim sAffilinet As String = "<IMG src=""http://partners.webmasterplan.com/registersale.asp?site=$1$&order=$2$&Price=$3$&curr=$4$"" Width=1 height=1>"
        Dim sAffilinetNr As String

        sAffilinetNr = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfAffilinetNr)
        If sAffilinetNr <> "" Then
            sAffilinet = Replace(sAffilinet, "$1$", sAffilinetNr)
            sAffilinet = Replace(sAffilinet, "$2$", gsGetDBValue(oItem.oClientInfo, "OrderNumber", "tdSalesOrders", "OrderID=" & oItem.lOrderID))
            sAffilinet = Replace(sAffilinet, "$3$", gsCStr(oOrder.oMember.cProp("OrderSumGross") - oOrder.oMember.cProp("TaxSum")))
            sAffilinet = Replace(sAffilinet, "$4$", oOrder.oMember.sProp("CurrUnit"))
            gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueAffilinet, sAffilinet)
        End If

        mbWriteAffilinet = True
    End Function

    ''' <summary>
    ''' Cancels a finalized order that took too long. Every position is marked deleted, and a text
    ''' position records the translated reason (cut to 35 characters) with the elapsed seconds, for
    ''' example "...: 75.46Sek.". The order is saved again as final and passed to the ERP system.
    ''' Each failure is logged and ends the routine without further steps.
    ''' </summary>
    Private Shared Sub mAutoStorno(ByVal oItem As ASPWebShopItem, ByVal dDiff As Double, ByVal oOrder As dorrador.BusinessTasks.Sales.Orders.SalesOrder)

        Dim lOrderID As Integer
        Dim oPos As dorrador.BusinessTasks.Sales.Orders.SalesOrderPos

        For Each oPos In oOrder.Positions
            oPos.oMember.Prop("PosDeleted") = -1
        Next

        oPos = New dorrador.BusinessTasks.Sales.Orders.SalesOrderPos

        If Not oPos.gbNew(oItem.oClientInfo, dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeText) Then
            oItem.oClientInfo.LogSysEvent("Autostorno - Pos Init")
            Exit Sub
        End If

        oPos.oMember.Prop("Name1") = Left(gsTranslateUserLanguage(oItem.oClientInfo, "Autostorno - Zeitüberschreitung: ", oItem.sLanguage), 35) & CStr(dDiff) & "Sek."
        If Not oOrder.Positions.bAdd(oPos) Then
            oItem.oClientInfo.LogSysEvent("Autostorno - Pos hinzufügen")
            Exit Sub
        End If

        ' The order is saved as final with its positions deleted, so the cancellation is stored on
        ' the order.
        lOrderID = SalesOrderMethodsT.glSaveSalesOrder(oItem.oClientInfo, oOrder, True)

        If lOrderID = 0 Then
            oItem.oClientInfo.LogSysEvent("Autostorno - Belegspeicherung")
            Exit Sub
        End If

        ' The cancelled order is passed to the ERP system under the same "FIL" edition check as in
        ' the normal flow.
        If Sys.Permissions.Editions.gbCheckDBEditions(oItem.oClientInfo, "FIL") Then
            mbTransferOrderERP(oItem, lOrderID)
        End If

    End Sub

#End Region

End Class
