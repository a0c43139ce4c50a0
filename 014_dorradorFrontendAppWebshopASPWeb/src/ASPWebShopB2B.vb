Option Strict Off
Option Explicit On 

Imports dorrador.Sys.Tools
Imports dorrador.FrontendApp.Webshop.ASPWebshop.ASPWebShopEnum
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.FrontendApp.Webshop.ASPWebshop.ASPWebShopLink
Imports dorrador.Sys.Main
Imports dorrador.Sys.Email

''' <summary>
''' Decides per request whether a shop visitor may go on under the shop's B2B login mode, mails a
''' customer their password, and ends a login. gbLoginOK reads the mode property and, for the
''' Expected and Optional modes, calls mbCheckLogin. mbCheckLogin calls the login modulation object
''' and raises the Webshop Login after-event. It confirms the customer still has a
''' tdWebshopCustomers row, loads currency, tax and country data onto oItem, and writes the customer
''' ID, read-only flag, representative and country into client values. Those client values are the
''' state shared between requests: later gbLoginOK calls read them back, and gbRunLogoff clears them
''' and inserts a tsWebshopLog row that mbCheckLogin later tags with the customer ID.
''' </summary>
Public Class ASPWebShopB2B
    '
    Public Shared Function gbLoginOK(ByVal oItem As ASPWebShopItem) As Boolean

        'Internal connect
        Dim sB2BLoginMode As String
        Dim bOK As Boolean
        Dim rs As Recordset
        Dim sB2BLoginNumber As String

        With oItem
            ' The mode is a string property and is compared against the enum values converted to
            ' strings. An empty property falls back to the No mode, which the Case Else accepts.
            sB2BLoginMode = .oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesB2BLogin)
            'Default
            If sB2BLoginMode = "" Then
                sB2BLoginMode = gsCStr(wfEnumB2BLoginMode.wfB2BLoginModeNo)
            End If
            Select Case sB2BLoginMode
                ' In Expected mode the visitor passes only if a login number is already stored in
                ' the client values or if mbCheckLogin succeeds on this request.
                Case gsCStr(wfEnumB2BLoginMode.wfB2BLoginModeExpected)
                    'Customer must be recognized via Webshop Login
                    sB2BLoginNumber = gsCStr(ClientValues.gvntGetClientValue(oItem.oClientInfo, .wfClientValueLoginInfo, ""))
                    'Have we a customer login set already?
                    If sB2BLoginNumber = "" Then
                        ' The string mode is passed where mbCheckLogin declares the enum type;
                        ' with Option Strict Off it is converted implicitly.
                        bOK = mbCheckLogin(oItem, sB2BLoginMode)
                        If bOK = False Then
                            'Wenn sie sich noch nicht angemeldet haben, anbieten, dass sie sich anmelden
                            If .oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesNoLinkList) = "-1" Then
                                ' After a failed login, a NoLinkList property of "-1" hides the
                                ' link list for this page.
                                .bNoLinkList = True
                            End If
                        End If
                        gbLoginOK = bOK
                    Else
                        'Already logged in
                        gbLoginOK = True
                        ' unsauber ohne LastCustomerID
                        .bIsB2BLogin = True
                        ' mbCheckLogin stored these client values when the login succeeded, so
                        ' this branch restores the identity without checking credentials again.
                        .lCustomerID = glCInt(ClientValues.gvntGetClientValue(oItem.oClientInfo, .wfClientValueCustomerID))
                        .bIsReadOnlyAccount = ClientValues.gvntGetClientValue(oItem.oClientInfo, .wfClientValueReadOnlyAccount, 0)
                        .lRepresentativeID = glCInt(ClientValues.gvntGetClientValue(oItem.oClientInfo, .wfClientValueRepresentativeID))
                        ' The currency, price type, tax and country fields live on oItem, not in
                        ' client values, so they are loaded again on every request from the stored
                        ' customer ID. The inner joins need a matching currency row and address
                        ' row.
                        rs = grsGetDBRecordset(oItem.oClientInfo, "CurrencyUnit,PriceType,TaxEUCountry,Taxation,CurrSign,CurrDecimals,Country", "tdCustomers inner join tdCurrencies on CurrencyUnit=currunit" & _
                                               " INNER JOIN tdAddresses ON tdAddresses.AddressID =tdCustomers.AddressID", "customerID=" & oItem.lCustomerID, , , wfEnumDataSources.wfDataSourceData)
                        .sCustomerCurrUnit = rs.Fields("CurrencyUnit").sValue
                        .sCustomerTaxEUCountry = rs.Fields("TaxEUCountry").sValue
                        .bCustomerPriceType = rs.Fields("PriceType").bValue
                        .lCustomerTax = rs.Fields("Taxation").lValue
                        .sCustomerCurrSign = rs.Fields("CurrSign").sValue
                        .lCustomerCurrDecimals = rs.Fields("CurrDecimals").lValue
                        .sCustomerCountry = rs.Fields("Country").sValue
                        rs = Nothing
                    End If
                ' In Optional mode mbCheckLogin may identify the customer for personal prices, but
                ' its result is discarded and the visitor always passes.
                Case gsCStr(wfEnumB2BLoginMode.wfB2BLoginModeOptional)
                    'Personal prices? Check login via Webshop Login
                    Call mbCheckLogin(oItem, sB2BLoginMode)
                    gbLoginOK = True
                ' The No mode and any unrecognised mode value let every visitor through.
                Case Else
                    gbLoginOK = True
            End Select
        End With

    End Function

    ''' <summary>
    ''' Finds a customer by number, creates and stores an encrypted password if none exists, and
    ''' mails the number and the decrypted password to the customer. It returns False with a
    ''' translated message in oItem.sErrMessage if there is no number, no matching customer, no mail
    ''' address or no sender. A failed send also returns False but sets no message. The number comes
    ''' from sCustomer or, when that is empty, from the login input form field.
    ''' </summary>
    Public Shared Function gbSendPWD(ByVal oItem As ASPWebShopItem, Optional ByVal sCustomer As String = "") As Boolean
        Dim sCustomerMail As String = ""
        Dim sTextMailBody As String
        Dim oFormParam As ASPWebShopFormParam
        Dim rs As Recordset
        Dim lCustomerID As String
        Dim sPassword As String
        Dim sCustomerNumber As String
        Dim sSender As String = ""
        Dim sMailBody As String = ""
        Dim sCustomerPwd As String = ""
        Dim sPasswordQuery As String = ""

        If sCustomer = "" Then
            'Parameter holen
            On Error Resume Next
            oFormParam = oItem.colFormParameter(oItem.wfB2BLoginInput)
            If Not oFormParam Is Nothing Then
                sCustomerNumber = oFormParam.sValue
                oFormParam = Nothing
            End If
            On Error GoTo 0
        Else
            sCustomerNumber = sCustomer
        End If
        If sCustomerNumber = "" Then
            gbSendPWD = False
            oItem.sErrMessage = gsTranslateUserLanguage(oItem.oClientInfo, "Bitte geben Sie Ihre Kundennummer an.", oItem.sLanguage)
            Exit Function
        End If
        'Mailadresse aus weiteren Tabellen holen falls vorhanden
        rs = grsGetDBRecordset(oItem.oClientInfo, "c.CustomerID,ISNULL(WebEMail, EMail) as Mail", "tdAddresses as a, tdCustomers as c left join tdWebshopCustomers as wc on c.customerID = wc.customerID", _
                                        "c.AddressID=a.AddressID AND c.CustomerNumber='" & Replace(sCustomerNumber, "'", "''") & "'", _
                                        "", , wfEnumDataSources.wfDataSourceData)

        'Test ob auch EOF
        If rs.EOF Then
            ' No customer row matched the number (quotes in it were doubled for the SQL literal),
            ' so no password can be sent.
            gbSendPWD = False
            oItem.sErrMessage = gsTranslateUserLanguage(oItem.oClientInfo, "Die Kundennummer ist nicht freigegeben.", oItem.sLanguage)
            Exit Function
        End If
        'Mailadresse
        sCustomerMail = rs.Fields("Mail").sValue
        ' The query's ISNULL prefers WebEMail from the left-joined tdWebshopCustomers row and
        ' falls back to the address EMail; only when both give nothing does the request stop here.
        If sCustomerMail = "" Then
            gbSendPWD = False
            oItem.sErrMessage = gsTranslateUserLanguage(oItem.oClientInfo, "Es ist keine E-Mail Adresse hinterlegt, um Ihnen das Kennwort zuzusenden.", oItem.sLanguage)
            Exit Function
        End If
        'Test ob Material Bestellungen erlaubt, sonst Fehlermeldung
        ' sSender wird hier gesetzt (Absender ist immer die Sender-Adresse aus WebshopBO)
        sSender = gsCStr(oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesSenderMailMaterialOrders))
        ' The sender address comes from the material-orders sender property. Without it the mail
        ' cannot be sent, so the user only gets a generic message.
        If sSender = "" Then
            gbSendPWD = False
            oItem.sErrMessage = gsTranslateUserLanguage(oItem.oClientInfo, "Aus technischen Gründen konnte Ihnen das Kennwort nicht zugesendet werden. Bitte wenden Sie sich an den Shopbetreiber.", oItem.sLanguage)
            Exit Function
        End If
        'Kennwort ermitteln
        lCustomerID = rs.Fields("CustomerID").sValue

        ' The stored password is kept encrypted; an empty result means the customer has none yet.
        sPassword = gsGetDBValue(oItem.oClientInfo, "CustomerPWD", "tdWebshopCustomerPassword", "CustomerID=" & lCustomerID, , wfEnumDataSources.wfDataSourceData)
        If sPassword = "" Then
            ' A new password from gsCreatePassword(10) is encrypted before it is inserted. Both
            ' paths therefore reach the decrypt below with an encrypted value.
            sPassword = gsCreatePassword(10)
            sPassword = oItem.gsEncrypt(sPassword)
            ' The placeholders are filled by plain text replacement: the ID goes in unquoted and
            ' the encrypted password inside quotes.
            sPasswordQuery = "INSERT tdWebshopCustomerPassword(CustomerID,CustomerPWD) VALUES($1$,'$2$')"
            sPasswordQuery = Replace(sPasswordQuery, "$1$", lCustomerID)
            sPasswordQuery = Replace(sPasswordQuery, "$2$", sPassword)

            glDBExecute(oItem.oClientInfo, sPasswordQuery)
        End If
        '
        sPassword = oItem.gsDecrypt(sPassword)

        'Parameter in die Mailnachricht übernehmen
        sMailBody &= "<TABLE>"
        ' The default body is a two-row HTML table with the customer number and the password. It
        ' is kept only if the memo text below has no $PWD$.
        sMailBody &= "<TR>"
        sMailBody &= "<TD>"
        sMailBody &= gsTranslateUserLanguage(oItem.oClientInfo, "Kundennummer:", oItem.sLanguage)
        sMailBody &= "</TD>"
        sMailBody &= "<TD>"
        sMailBody &= sCustomerNumber & vbCrLf
        sMailBody &= "</TD>"
        sMailBody &= "</TR>"

        sMailBody &= "<TR>"
        sMailBody &= "<TD>"
        sMailBody &= gsTranslateUserLanguage(oItem.oClientInfo, "Kennwort:", oItem.sLanguage)
        sMailBody &= "</TD>"
        sMailBody &= "<TD>"
        sMailBody &= sPassword & vbCrLf
        sMailBody &= "</TD>"
        sMailBody &= "</TR>"
        sMailBody &= "</TABLE>"

        'Mail Body für die Bestellung laden
        sTextMailBody = ASPWebShopMemoRef.sGetMemoText(oItem, wfEnumMemoType.wfMemoTypePWDMessage, oItem.sLanguage)
        'Hinweis: Die Abfrage nach "$User$" (der Parameter $User$, der hier nicht mehr ersetzt wird, da er von Floskel-Umbau auf $PWD$ umgestellt wurde) kann früheste Ende 2020 entfallen.
        If InStr(1, sTextMailBody, "$PWD$") > 0 Then
            'Parameter hinter Memotext ersetzen
            sTextMailBody = Replace(sTextMailBody, "$User$", sCustomerNumber)
            ' A memo text containing $PWD$ replaces the table completely. $User$ is still replaced
            ' for older texts, so "Number $User$" with customer 10042 becomes "Number 10042".
            sTextMailBody = Replace(sTextMailBody, "$PWD$", sPassword)
            sMailBody = sTextMailBody
        Else
            'Parameter an Mailtext hängen
            sMailBody &= sTextMailBody
        End If

        ' XHTML Mails
        If oItem.oProp.glGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesSendMailAsHTML) = -1 Then
            ' A SendMailAsHTML property of -1 sends the body as HTML; any other value sends a
            ' plain-text conversion of the body.
            If Not (oItem.oMail.bSendDirect(oItem.oClientInfo, sCustomerMail, sSender, gsTranslateUserLanguage(oItem.oClientInfo, "Kennwortanforderung", oItem.sLanguage), sMailBody, wfEnumBodyFormat.wfBodyFormatHTML, True, False, wfEnumImportance.wfImportanceNormal, "", "", 0)) Then
                gbSendPWD = False
                Exit Function
            End If
        Else
            Dim sMailBodyWithoutXHTML As String
            ' The body holds HTML from the table or from the memo, so it is converted to plain
            ' text for the text-format mail.
            sMailBodyWithoutXHTML = oItem.gsConvert2Plain(sMailBody)
            If Not (oItem.oMail.bSendDirect(oItem.oClientInfo, sCustomerMail, sSender, gsTranslateUserLanguage(oItem.oClientInfo, "Kennwortanforderung", oItem.sLanguage), sMailBodyWithoutXHTML, wfEnumBodyFormat.wfBodyFormatText, True, False, wfEnumImportance.wfImportanceNormal, "", "", 0)) Then
                gbSendPWD = False
                Exit Function
            End If
        End If
        ' On success sErrMessage holds the recipient address instead of an error, so a caller that
        ' gets True can read where the mail went.
        oItem.sErrMessage = sCustomerMail
        gbSendPWD = True

    End Function
    '
    Public Shared Function gbRunLogoff(ByVal oItem As ASPWebShopItem) As Boolean
        ' Clears the cart products and the login-related client values. The next gbLoginOK then
        ' finds no login number, and mbCheckLogin finds no stored customer ID to check again.
        Call ClientValues.gbClearClientValue(oItem.oClientInfo, oItem.wfClientValueProducts)
        Call ClientValues.gbClearClientValue(oItem.oClientInfo, oItem.wfClientValueLoginInfo)
        Call ClientValues.gbClearClientValue(oItem.oClientInfo, oItem.wfClientValueCustomerID)
        Call ClientValues.gbClearClientValue(oItem.oClientInfo, oItem.wfClientValueReadOnlyAccount)
        Call ClientValues.gbClearClientValue(oItem.oClientInfo, oItem.wfClientValueRepresentativeID)
        ' Loginpreise löschen damit sie vom WebEngine neu gesetzt werden kann
        Call ClientValues.gbClearClientValue(oItem.oClientInfo, oItem.wfClientValuePriceListID)
        Call ClientValues.gbClearClientValue(oItem.oClientInfo, oItem.wfClientValuePaymentType)
        ' Address löschen
        Call ClientValues.gbClearClientValue(oItem.oClientInfo, oItem.wfClientValueAddress)
        Call ClientValues.gbClearClientValue(oItem.oClientInfo, oItem.wfClientValueAddressShipping)

        Call ClientValues.gbClearClientValue(oItem.oClientInfo, oItem.wfClientValueCustomerCountry)
        ' Payment Info
        Call ClientValues.gbClearClientValue(oItem.oClientInfo, oItem.wfClientValuePayment)

        Dim sSQL As String
        ' Inserts a new log row for this client and shop with the current time. CustomerID is not
        ' written here; mbCheckLogin later sets it on this client's rows whose CustomerID is 0.
        sSQL = "Insert Into tsWebshopLog(ClientID,LoginDate,WebshopID) Values('$1$',$2$,$3$)"
        sSQL = Replace(sSQL, "$1$", oItem.oClientInfo.sClientID)
        sSQL = Replace(sSQL, "$2$", gsDateTime2Sql(Date.Now))
        sSQL = Replace(sSQL, "$3$", gsCStr(oItem.lShopID))
        glDBExecute(oItem.oClientInfo, sSQL)
        ' Returns True whatever the clear and insert calls returned.
        Return True
    End Function
    '
    Private Shared Function mbCheckLogin(ByVal oItem As ASPWebShopItem, ByVal lB2BLoginMode As ASPWebShopEnum.wfEnumB2BLoginMode) As Boolean
        ' Runs the check for the mode. On success with a nonzero customer ID it loads customer
        ' data onto oItem, stores the identity in client values, tags the log rows and, after a
        ' fresh credential check, recalculates the cart. A failed check or a customer ID of 0
        ' leaves the Boolean result at its default False.
        Dim bCheckLoginOK As Boolean
        Dim oFormParam As ASPWebShopFormParam
        Dim sLoginInfo As String
        Dim bIsB2BLogin As Boolean
        Dim rs As Recordset
        Dim sSQL As String
        '
        Dim obj As New DynamicObject
        Dim sErrMessage As String = ""

        bIsB2BLogin = False
        Select Case lB2BLoginMode
            Case wfEnumB2BLoginMode.wfB2BLoginModeExpected
                'Customer has to log in with login information
                bCheckLoginOK = oItem.oModulationB2BLogin.gbCheckLoginExpected(oItem)
                ' This flag is set even when the check fails; it only has an effect further down,
                ' where bCheckLoginOK must also be true.
                bIsB2BLogin = True
                'ClientValue -> Customername
            Case wfEnumB2BLoginMode.wfB2BLoginModeOptional
                'Customer can or cannot login with his login
                'information to see his personal prices
                sLoginInfo = gsCStr(ClientValues.gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValueLoginInfo, ""))
                'Parameter holen
                On Error Resume Next 'Notwendig wenn Parameter im Modus Optional
                ' If the field was not posted, oFormParam stays Nothing and the Else branch below
                ' uses the stored client values.
                oFormParam = oItem.colFormParameter(oItem.wfB2BLogin)
                On Error GoTo 0
                ' Depot: Kennwort und Kundennummer bleiben über Logouts gespeichert. Deshalb werden auch passende Parameter mit optionalem Logon geprüft!
                If Not oFormParam Is Nothing Or (sLoginInfo = "" And ClientValues.glGetClientValue(oItem.oClientInfo, oItem.wfClientValueCustomerID, 0) <> 0) Then
                    ' The check runs again when a login form was posted, or when no login number
                    ' is stored but a nonzero customer ID still is.
                    bCheckLoginOK = oItem.oModulationB2BLogin.gbCheckLoginOptional(oItem)
                    If bCheckLoginOK Then
                        bIsB2BLogin = True
                    End If
                Else
                    'Kunde ist bereits angemeldet (Gespeicherter Clientvalue ist benutzen)
                    bCheckLoginOK = True
                    ' No credential check happens here. For an anonymous visitor (no form, no
                    ' login number, customer ID 0) lCustomerID becomes 0, and the function returns
                    ' False below even though bCheckLoginOK is True.
                    oItem.lCustomerID = glCInt(ClientValues.gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValueCustomerID, 0))
                    oItem.bIsReadOnlyAccount = ClientValues.gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValueReadOnlyAccount, 0)
                    oItem.lRepresentativeID = glCInt(ClientValues.gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValueRepresentativeID, 0))

                    oItem.sCustomerCountry = ClientValues.gsGetClientValue(oItem.oClientInfo, oItem.wfClientValueCustomerCountry, "")
                End If
        End Select
        'Event nach Login
        obj.Prop("Account") = oItem.lCustomerID
        obj.Prop("Result") = bCheckLoginOK

        ' Event handlers receive the account and the check result. If raising the event fails, the
        ' error is logged and the login fails even after a passing check.
        If Not gbRaiseAfterEventObject(oItem.oClientInfo, "Webshop", "Login", "", obj, sErrMessage) Then
            oItem.oClientInfo.LogSysEvent("Webshop Fehler gbRaiseAfterEventObject Webshop Login:" & sErrMessage)
            mbCheckLogin = False
            Exit Function
        End If

        ' Only a passing check with a real customer ID goes on; otherwise no client values are
        ' written.
        If (bCheckLoginOK And oItem.lCustomerID <> 0) Then
            oItem.bIsB2BLogin = True
            ' Check ob customer NOCH eWebshopZugriff hat
            If Not gbDBExists(oItem.oClientInfo, "customerID", "tdWebshopCustomers", "customerID=" & oItem.lCustomerID, wfEnumDataSources.wfDataSourceData) Then
                Call ClientValues.gbClearClientValue(oItem.oClientInfo, oItem.wfClientValueLoginInfo)
                oItem.sErrMessage = gsTranslateUserLanguage(oItem.oClientInfo, "Die Anmeldeinformationen sind nicht gültig! Bitte wenden Sie sich an den Shop-Betreiber.", oItem.sLanguage)
                mbCheckLogin = False
                Exit Function
            End If

            ' Loads the same customer fields that gbLoginOK reloads on later requests from the
            ' stored customer ID.
            rs = grsGetDBRecordset(oItem.oClientInfo, "CurrencyUnit,PriceType,TaxEUCountry,Taxation,CurrSign,CurrDecimals,Country,PaymentConditions", "tdCustomers inner join tdCurrencies on CurrencyUnit=currunit" & _
                                                          " INNER JOIN tdAddresses on tdAddresses.AddressID=tdCustomers.AddressID", "customerID=" & oItem.lCustomerID, "", "", wfEnumDataSources.wfDataSourceData)
            oItem.sCustomerCurrUnit = rs.Fields("CurrencyUnit").sValue
            oItem.sCustomerCountry = rs.Fields("Country").sValue
            oItem.sCustomerTaxEUCountry = rs.Fields("TaxEUCountry").sValue
            oItem.bCustomerPriceType = rs.Fields("PriceType").bValue
            oItem.lCustomerTax = rs.Fields("Taxation").lValue
            oItem.sCustomerCurrSign = rs.Fields("CurrSign").sValue
            oItem.lCustomerCurrDecimals = rs.Fields("CurrDecimals").lValue
            ' A ReusePaymentOptions property of "-1" reads the customer's payment data into a new
            ' payment info object and saves it.
            If oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesReusePaymentOptions) = "-1" Then
                'read customer payment info
                oItem.oPaymentInfo = New ASPWebShopPaymentInfo
                oItem.oPaymentInfo.gReadCustomer(oItem)
                oItem.oPaymentInfo.gSavePayment(oItem)
            End If
            rs = Nothing
            ' gbLoginOK and the optional-mode Else branch read these values on later requests. The
            ' read-only flag is stored through CInt, so True is stored as -1.
            Call ClientValues.gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueCustomerCountry, oItem.sCustomerCountry)
            Call ClientValues.gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueCustomerID, oItem.lCustomerID)
            Call ClientValues.gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueReadOnlyAccount, CInt(oItem.bIsReadOnlyAccount))
            Call ClientValues.gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueRepresentativeID, oItem.lRepresentativeID)
            ' Preise neu berechnen wenn sich der Steuercustomer ändert
            Call ClientValues.gbClearClientValue(oItem.oClientInfo, oItem.wfClientValueChangeTax)
            ' Einfach in die Tabelle update. S' ist uns jetzt total egal, ob das ein Pseudo-Customer ist

            sSQL = "Update tsWebshopLog set CustomerID=$1$ Where ClientID = '$2$' and CustomerID = 0"
            ' Tags this client's log rows that still have CustomerID 0, such as the row
            ' gbRunLogoff inserts, with the logged-in customer.
            sSQL = Replace(sSQL, "$1$", gsCStr(oItem.lCustomerID))
            sSQL = Replace(sSQL, "$2$", oItem.oClientInfo.sClientID)
            glDBExecute(oItem.oClientInfo, sSQL)
            ' Only a fresh credential check reaches this point: Expected mode, or Optional mode
            ' when gbCheckLoginOptional succeeded. The Else branch that reuses client values skips
            ' the recalculation.
            If bIsB2BLogin Then
                'Preise berechnen (z. B. Netto Preis)
                Call ASPWebShopShoppingCart.mbRecalc(oItem)
                ' A new payment info object replaces any one created above and takes the
                ' customer's payment setting before it is saved.
                oItem.oPaymentInfo = New ASPWebShopPaymentInfo
                Call oItem.oPaymentInfo.gSetCustomerPayment(oItem)
                'write customer payment info
                oItem.oPaymentInfo.gSavePayment(oItem)
            End If

            mbCheckLogin = True
        End If
    End Function

End Class
