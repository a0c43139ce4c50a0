Imports dorrador.Sys
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Main
Imports dorrador.FrontendSystem

''' <summary>
''' Builds the HTML for the shop's address step, for both the billing form and the delivery-address
''' form. The public functions fill oItem.oAddressInfo from posted form fields or the database,
''' render the markup through sGetAddress, and then persist the state with gSaveCustomer. Rendering
''' runs sGetAddress, then msGetAddressInfo, which emits header, detail and action-button sections
''' in that order. All state travels on the shared oItem, so these functions read values that
''' earlier calls set on it.
''' </summary>
Public Class ASPWebShopAddress

#Region "public Functions"

    ''' <summary>
    ''' Returns the whole address block as one HTML string. A new ASPWebShopAddressInfo is created
    ''' and read only when oItem.oAddressInfo is Nothing. When the caller has already set it, as all
    ''' three public loaders do, the bShipping argument is ignored and the existing object's
    ''' bShipping decides which form is drawn.
    ''' </summary>
    Public Shared Function sGetAddress(ByVal oItem As ASPWebShopItem, ByVal bShipping As Boolean) As String
        Dim sClose As String

        Dim oReturn As New FastString

#Region "Check Address"
        If oItem.oAddressInfo Is Nothing Then

            '***********************************************************************************
            'Description: Read Address
            '***********************************************************************************
            oItem.oAddressInfo = New ASPWebShopAddressInfo
            ' The default country is the CountryID of the tdCountries row flagged
            ' Webshopdefault=-1. It is set before gReadCustomer runs, so any country that call
            ' assigns replaces this default.
            oItem.oAddressInfo.sCountry = DataMethods.gsGetDBValue(oItem.oClientInfo, _
                                                                   "CountryID", "tdCountries", _
                                                                   "Webshopdefault=-1", "", _
                                                                   2)
            ' bShipping is assigned before gReadCustomer is called, so its value is already in
            ' place during that call.
            oItem.oAddressInfo.bShipping = bShipping
            ' Get Customer (Address)
            oItem.oAddressInfo.gReadCustomer(oItem)

        End If
#End Region

#Region "Add Address"
        ' The outer three-column table gives a 2% / 96% / 2% layout. Only the middle cell gets
        ' content.
        oReturn.bAppend("<TABLE width=""100%"">" & vbCrLf)
        oReturn.bAppend("<TR>" & vbCrLf)
        oReturn.bAppend("<TD width=""2%"">" & vbCrLf)
        oReturn.bAppend("</TD>" & vbCrLf)
        oReturn.bAppend("<TD width=""96%"">" & vbCrLf)
        oReturn.bAppend(msGetAddressInfo(oItem) & vbCrLf)
        oReturn.bAppend("</TD>" & vbCrLf)
        oReturn.bAppend("<TD width=""2%"">" & vbCrLf)
        oReturn.bAppend("</TD>" & vbCrLf)
        oReturn.bAppend("</TR>" & vbCrLf)
        oReturn.bAppend("</TABLE>" & vbCrLf)
#End Region

        ' Only renders. Nothing is saved here; the public callers run gSaveCustomer after this
        ' returns.
        sGetAddress = oReturn.sString

    End Function

    ''' <summary>
    ''' Handles a customer-number lookup posted from the billing form. It reads txtKdNummer and
    ''' txtPLZKdNr, which msGetAddressDetail renders while the stored customer ID is 0. A fresh
    ''' ASPWebShopAddressInfo is created, so nothing typed into the other address fields survives
    ''' this call.
    ''' </summary>
    Public Shared Function gsLoadAddress(ByVal oItem As ASPWebShopItem) As String
        Dim oParam As ASPWebShopFormParam

        oItem.oAddressInfo = New ASPWebShopAddressInfo
        oParam = oItem.colFormParameter.Item("txtKdNummer")
        oItem.oAddressInfo.sCustomerNumber = oParam.sValue

        oParam = oItem.colFormParameter.Item("txtPLZKdNr")
        oItem.oAddressInfo.sPostalCode = oParam.sValue
        ' An empty customer number skips the lookup. Instead it sets sMsg to the
        ' wfCustomerNumberMust text, which msGetAddressDetail shows as a highlighted row at the
        ' top of the form.
        If oItem.oAddressInfo.sCustomerNumber <> "" Then
            ' Only when the "FIL" edition is active are the customer and representative refreshed
            ' through mbRefreshCustomer. That happens before gGetCustomer reads the customer.
            If Permissions.Editions.gbCheckDBEditions(oItem.oClientInfo, "FIL") Then
                mbRefreshCustomer(oItem, oItem.oAddressInfo.sCustomerNumber)
            End If
            oItem.oAddressInfo.gGetCustomer(oItem, True)
        Else
            oItem.oAddressInfo.sMsg = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfCustomerNumberMust, 0, True)
        End If
        ' oAddressInfo is already set, so sGetAddress skips its own read and the False argument
        ' has no effect. The form uses the bShipping value of the new object.
        gsLoadAddress = sGetAddress(oItem, False)
        ' Save Customer (Address)
        oItem.oAddressInfo.gSaveCustomer(oItem)

    End Function

    ''' <summary>
    ''' Handles the button rendered next to a positive lDoubleCheckID. It loads the matched
    ''' customer's address into the form but without the customer's identity. It returns an empty
    ''' string, and saves nothing, when the posted ID fails any check.
    ''' </summary>
    Public Shared Function gsGetDouble(ByVal oItem As ASPWebShopItem) As String
        Dim lDoubleCheck As Integer
        Dim oParam As ASPWebShopFormParam
        Dim rsData As Recordset
        Dim oStored As New XmlDocument
        Dim oStoredNode As XmlNode

        ' This replaces the in-memory address info before validation. The early exits below
        ' therefore leave oItem.oAddressInfo empty but unsaved.
        oItem.oAddressInfo = New ASPWebShopAddressInfo

        oParam = oItem.colFormParameter.Item("txtDoubleCheckID")
        lDoubleCheck = DataTypeFunctions.glCInt(oParam.sValue)
        ' Only the customer that the address check found may be loaded: gbValidateInput keeps his ID
        ' as DoubleCheckID in the stored address.
        oStored.loadXML(ClientValues.gsGetClientValue(oItem.oClientInfo, oItem.wfClientValueAddress))
        oStoredNode = oStored.selectSingleNode("//" & oItem.wfClientValueAddressDoubleCheckID)
        ' Three rejections: a non-positive posted ID, no stored DoubleCheckID node, or text that
        ' differs. For example, a posted 57 passes only against stored text "57"; stored "057"
        ' fails because CStr(57) is "57".
        If lDoubleCheck <= 0 OrElse oStoredNode Is Nothing OrElse oStoredNode.text <> CStr(lDoubleCheck) Then
            gsGetDouble = ""
            Exit Function
        End If

        ' lDoubleCheck is an Integer and must be positive to get here, so the filter is a plain
        ' number such as "CustomerID=57". The join supplies the customer's number and postal code
        ' from the address table.
        rsData = DataMethods.grsGetDBRecordset(oItem.oClientInfo, "CustomerNumber,PostalCode", _
                                               "tdAddresses inner join tdCustomers on tdAddresses.AddressID = tdCustomers.AddressID", _
                                               "CustomerID=" & lDoubleCheck, "", "", wfEnumDataSources.wfDataSourceData)

        ' An ID that passed the stored-value check but matches no customer row also yields an
        ' empty result.
        If rsData.EOF Then
            gsGetDouble = ""
            Exit Function
        End If

        oItem.oAddressInfo.sCustomerNumber = rsData("CustomerNumber").sValue
        oItem.oAddressInfo.sPostalCode = rsData("PostalCode").sValue
        ' This is the same load sequence as in gsLoadAddress: an optional "FIL" refresh, then
        ' gGetCustomer, or the must-enter-number message when the number is empty.
        If oItem.oAddressInfo.sCustomerNumber <> "" Then
            If Permissions.Editions.gbCheckDBEditions(oItem.oClientInfo, "FIL") Then
                mbRefreshCustomer(oItem, oItem.oAddressInfo.sCustomerNumber)
            End If
            oItem.oAddressInfo.gGetCustomer(oItem, True)
        Else
            oItem.oAddressInfo.sMsg = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfCustomerNumberMust, 0, True)
        End If
        ' After loading, the identity is cleared: both customer IDs become 0 and the number
        ' becomes empty, while the address fields stay filled. msGetAddressDetail reassigns
        ' oItem.lCustomerID from the client value anyway, so this zero lasts only until rendering.
        oItem.lCustomerID = 0
        oItem.oAddressInfo.lCustomerID = 0
        oItem.oAddressInfo.sCustomerNumber = ""
        ' -2 marks a copied address. Outside the SMS shop it makes bPayStep true in
        ' msGetAddressDetail, so the fields render as read-only text. Because the value is
        ' negative, the form also posts txtDoubleCheckID back with -2.
        oItem.oAddressInfo.lDoubleCheckID = -2
        ' Get Customer (Address)
        gsGetDouble = sGetAddress(oItem, False)
        ' Save Customer (Address)
        oItem.oAddressInfo.gSaveCustomer(oItem)

    End Function

    ''' <summary>
    ''' Handles the delivery-address picker. It reads cboDeliveryAddresses, which msGetAddressDetail
    ''' renders only for a known customer. If the combo is missing or posts 0, an empty delivery
    ''' form is drawn and saved.
    ''' </summary>
    Public Shared Function gsLoadAddressDelivery(ByVal oItem As ASPWebShopItem) As String
        Dim oComboParam As ASPWebShopFormParam

        oItem.oAddressInfo = New ASPWebShopAddressInfo
        ' bShipping must be set here, because sGetAddress ignores its argument once oAddressInfo
        ' exists.
        oItem.oAddressInfo.bShipping = True

        oComboParam = oItem.colFormParameter.Item("cboDeliveryAddresses")

        If Not oComboParam Is Nothing Then
            ' glCInt turns the posted value into an ID. 0 means no address was chosen, so
            ' gGetDeliveryAddress is skipped.
            oItem.oAddressInfo.lDeliveryAddressID = DataTypeFunctions.glCInt(oComboParam.sValue)
            If oItem.oAddressInfo.lDeliveryAddressID <> 0 Then
                oItem.oAddressInfo.gGetDeliveryAddress(oItem)
            End If
        End If
        ' Get Delivery Address 
        gsLoadAddressDelivery = sGetAddress(oItem, True)

        ' Save Customer (Address)
        oItem.oAddressInfo.gSaveCustomer(oItem)

    End Function

#End Region

#Region "private Functions"
    ''' <summary>
    ''' Builds the framed block: a title row, then a nested table holding the heading, the address
    ''' fields and the navigation buttons. The SMS shop titles it "Rechnungsadresse", other shops
    ''' "Adressinformationen", and the title is then translated.
    ''' </summary>
    Private Shared Function msGetAddressInfo(ByVal oItem As ASPWebShopItem) As String
        Const cFunctionName As String = "msGetAddressInfo"
        Dim sStaticText() As String
        Dim oFs As New FastString

        ' A one-element array is used so the title goes through the same array translation call as
        ' the larger label sets.
        If oItem.sModulation = oItem.wfModulationSMSShop Then
            ReDim sStaticText(0)
            sStaticText(0) = "Rechnungsadresse"
        Else
            ReDim sStaticText(0)
            sStaticText(0) = "Adressinformationen"
        End If

        ' Get Static Text
        Dictionary.gbTranslateUserLanguageArray(oItem.oClientInfo, sStaticText, oItem.sLanguage)

        With oFs
            .bAppend("<TABLE width=""100%"">" & vbCrLf)
            .bAppend("<!-- BEGIN Überschrift -->" & vbCrLf)
            .bAppend("<TR>" & vbCrLf)
            .bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartTitel & """ align=""CENTER"" width=""100%"">" & vbCrLf)
            .bAppend(sStaticText(0) & vbCrLf)
            .bAppend("</TD>" & vbCrLf)
            .bAppend("</TR>" & vbCrLf)
            .bAppend("<!-- END Überschrift -->" & vbCrLf)
            .bAppend("<TR >" & vbCrLf)
            .bAppend("<TD width=""100%"">" & vbCrLf)
            .bAppend("<TABLE " & ASPWebShopLink.gsGetTableStyle(oItem, "Main") & " CELLSPACING=""1"" CELLPADDING=""1"" WIDTH=""100%"">" & vbCrLf)
            .bAppend("<!-- BEGIN Kopfzeile -->" & vbCrLf)
            ' Section order matters for shared state. msGetAddressDetail overwrites
            ' oItem.lCustomerID from the client value. msGetAddressActionButton replaces
            ' oItem.oPaymentInfo, so rendering this block also resets the payment info held on
            ' oItem.
            .bAppend(msGetAddressHeader(oItem))
            .bAppend("<!-- END Kopfzeile -->" & vbCrLf)
            .bAppend("<!-- BEGIN Address -->" & vbCrLf)
            .bAppend(msGetAddressDetail(oItem))
            .bAppend("<!-- END Address -->" & vbCrLf)
            .bAppend("<!-- BEGIN Summenzeilen -->" & vbCrLf)
            .bAppend(msGetAddressActionButton(oItem))
            .bAppend("<!-- END Summenzeilen -->" & vbCrLf)
            .bAppend("</TABLE>" & vbCrLf)
            .bAppend("</TD>" & vbCrLf)
            .bAppend("</TR>" & vbCrLf)
            .bAppend("</TABLE>" & vbCrLf)
        End With

        msGetAddressInfo = oFs.sString

    End Function

    ''' <summary>
    ''' Emits the single heading row. The heading comes from the shop property wfHDLDelivery for the
    ''' delivery form and wfHDLAddress for the billing form.
    ''' </summary>
    Private Shared Function msGetAddressHeader(ByVal oItem As ASPWebShopItem) As String
        Const cFunctionName As String = "msGetAddressHeader"
        Dim oFs As New FastString

        With oFs
            ' ********************************************************************************
            ' Kopfzeile mit allen Ueberschriften
            ' ********************************************************************************
            .bAppend("<TR>" & vbCrLf)
            .bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartHeader & """ width=""5%"">" & vbCrLf)
            If oItem.oAddressInfo.bShipping Then
                .bAppend(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfHDLDelivery, 0, True) & vbCrLf)
            Else
                .bAppend(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfHDLAddress, 0, True) & vbCrLf)
            End If
            .bAppend("</TD>" & vbCrLf)
            .bAppend("</TR>" & vbCrLf)
        End With

        msGetAddressHeader = oFs.sString

    End Function

    ''' <summary>
    ''' Renders the field rows in one of two modes. When bPayStep is true, values are written as
    ''' text through gsConvertInputValue2; otherwise they are written as named inputs that the next
    ''' post reads. Billing-only rows are the customer-number block, e-mail, tax ID, attributes,
    ''' memo and the required-fields note. The delivery form adds the delivery picker and the
    ''' chkShipping checkbox instead.
    ''' </summary>
    Private Shared Function msGetAddressDetail(ByVal oItem As ASPWebShopItem) As String
        Const cFunctionName As String = "msGetAddressDetail"

        Dim sStaticText() As String
        Dim sExplainText() As String
        Dim oFs As New FastString
        Dim bZusatz As Boolean
        Dim bPayStep As Boolean
        Dim bPOBox As Boolean
        Dim sChangeAddress As String
        Dim sPayCondition As String
        Dim rsData As Recordset
        Dim sKeyValues As String, sDescValues As String
        Dim oAttrib As ASPWebShopAttrib
        Dim bHideAddrRow As Boolean

        ' A value of "-1" in wfAddressChangeToOrder suppresses the whole customer-number block. A
        ' value of "-1" in wfPaymentConditions enables the saved-delivery-address picker on the
        ' delivery form.
        sChangeAddress = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfAddressChangeToOrder, 0, False)
        sPayCondition = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPaymentConditions, 0, False)

        ' Both label sets hold 20 entries, 0 to 19, and the code below picks labels by index. The
        ' sets differ only at 17 and 18: the SMS shop uses street wording there, other shops use
        ' PO-box wording. Index 1 is empty in both.
        If oItem.sModulation = oItem.wfModulationSMSShop Then
            ReDim sStaticText(19)
            sStaticText(0) = "Kundennummer"
            sStaticText(1) = ""
            sStaticText(2) = "Anrede"
            sStaticText(3) = "Name *"
            sStaticText(4) = "Name (Zusatz)"
            sStaticText(5) = "Straße *"
            sStaticText(6) = "Straße (Zusatz)"
            sStaticText(7) = "Land *"
            sStaticText(8) = "PLZ *, Ort *"
            sStaticText(9) = "Telefon"
            sStaticText(10) = "Telefax"
            sStaticText(11) = "E-Mail"
            sStaticText(12) = "Bemerkung"
            sStaticText(13) = "Die mit * markierten Felder <B>müssen</B> angegeben werden."
            sStaticText(14) = "PLZ"
            sStaticText(15) = "Abweichende Lieferadresse"
            sStaticText(16) = "Zusätzliche E-Mail-Adresse"
            sStaticText(17) = "Straße *"
            sStaticText(18) = "PLZ *, Ort *"
            sStaticText(19) = "UStID *"
        Else
            ReDim sStaticText(19)
            sStaticText(0) = "Kundennummer"
            sStaticText(1) = ""
            sStaticText(2) = "Anrede"
            sStaticText(3) = "Name *"
            sStaticText(4) = "Name (Zusatz)"
            sStaticText(5) = "Straße *"
            sStaticText(6) = "Straße (Zusatz)"
            sStaticText(7) = "Land *"
            sStaticText(8) = "PLZ *, Ort *"
            sStaticText(9) = "Telefon"
            sStaticText(10) = "Telefax"
            sStaticText(11) = "E-Mail"
            sStaticText(12) = "Bemerkung"
            sStaticText(13) = "Die mit * markierten Felder <B>müssen</B> angegeben werden."
            sStaticText(14) = "PLZ"
            sStaticText(15) = "Abweichende Lieferadresse"
            sStaticText(16) = "Zusätzliche E-Mail-Adresse"
            sStaticText(17) = "Postfach *"
            sStaticText(18) = "Postfach PLZ *, Ort *"
            sStaticText(19) = "UStID *"
        End If

        ' Labels for the delivery-address picker: the row caption and the text of the load button.
        ReDim sExplainText(1)
        sExplainText(0) = "Lieferadressen"
        sExplainText(1) = "Adresse einlesen"
        ' Get Static Text
        Dictionary.gbTranslateUserLanguageArray(oItem.oClientInfo, sStaticText, oItem.sLanguage)
        Dictionary.gbTranslateUserLanguageArray(oItem.oClientInfo, sExplainText, oItem.sLanguage)

        ' A property value of -1 makes the field required. The asterisk is appended after
        ' translation, so the dictionary still sees the plain label; "E-Mail" is translated first
        ' and then becomes, for example, "E-Mail *".
        If oItem.oProp.glGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfAddressEMailMust, 0, False) = -1 Then
            sStaticText(11) = sStaticText(11) & " *"
        End If
        If oItem.oProp.glGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfAddressPhoneMust, 0, False) = -1 Then
            sStaticText(9) = sStaticText(9) & " *"
        End If

        If oItem.sModulation <> oItem.wfModulationSMSShop Then
            ' This is only computed outside the SMS shop; there it keeps its default False, so the
            ' fields stay editable. For example, a billing form with customer number "1001", or
            ' with lDoubleCheckID -2 from gsGetDouble, becomes read-only.
            bPayStep = (oItem.oAddressInfo.sCustomerNumber <> "" Or oItem.oAddressInfo.lDoubleCheckID = -2) And Not oItem.oAddressInfo.bShipping
        End If

        ' The customer ID comes from the client value store on every render, with a default of 0.
        ' bZusatz is true only for ID 0 and switches on the editable number, postal code and load
        ' button.
        oItem.lCustomerID = DataTypeFunctions.glCInt(ClientValues.gvntGetClientValue(oItem.oClientInfo, _
                                                     oItem.wfClientValueCustomerID, 0))
        bZusatz = (oItem.lCustomerID = 0)

        ' PO-box mode needs a non-empty sPOBox and the billing form. It swaps the street label to
        ' index 17 and the postal label to index 18, and swaps the inputs to txtPOBox and
        ' txtPOPostalcode.
        bPOBox = Not (oItem.oAddressInfo.sPOBox = "") And Not oItem.oAddressInfo.bShipping

        ' ********************************************************************************
        ' Address Detail
        ' ********************************************************************************


        With oFs
            .bAppend("<TR>" & vbCrLf)
            .bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & vbCrLf)
            .bAppend("<TABLE " & ASPWebShopLink.gsGetTableStyle(oItem, "Main") & " CELLSPACING=""1"" CELLPADDING=""1"" WIDTH=""100%"">" & vbCrLf)
            ' A pending message, such as the customer-number message set by the loaders, spans all
            ' three columns. It is yellow in the SMS shop and red elsewhere.
            If oItem.oAddressInfo.sMsg <> "" Then
                .bAppend("<TR>" & vbCrLf)
                .bAppend("<TD align=""Center"" colspan=""3"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""100%"">" & vbCrLf)
                .bAppend("<B>" & vbCrLf)
                If oItem.sModulation = oItem.wfModulationSMSShop Then
                    .bAppend("<FONT Color=YELLOW>" & vbCrLf)
                Else
                    .bAppend("<FONT Color=RED>" & vbCrLf)
                End If
                .bAppend(oItem.oAddressInfo.sMsg & vbCrLf)
                .bAppend("</FONT>" & vbCrLf)
                .bAppend("</B>" & vbCrLf)
                .bAppend("</TD>" & vbCrLf)
                .bAppend("</TR>" & vbCrLf)
            End If
            If Not oItem.oAddressInfo.bShipping Then
                ' ********************************************************************************
                ' Address Fields
                ' ********************************************************************************
                If oItem.oAddressInfo.lDoubleCheckID > 0 Then
                    ' A positive lDoubleCheckID renders the wfShoppingCartGetDouble button plus a
                    ' hidden txtDoubleCheckID. gsGetDouble later compares that posted value with
                    ' the stored DoubleCheckID.
                    .bAppend("<TR>" & vbCrLf)
                    .bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """width=""30%"">" & vbCrLf)
                    .bAppend("&nbsp;" & vbCrLf)
                    .bAppend("</TD>" & vbCrLf)

                    .bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """width=""55%"">" & vbCrLf)
                    .bAppend("<input type=""submit""  value=""" & _
                             oItem.gsConvertInputValue(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfCmdGetDouble, 0, True)) & _
                             """  name=""" & oItem.wfShoppingCartGetDouble & """  " & _
                             ASPWebShopLink.gsGetButtonStyle(oItem, oItem.wfShoppingCartGetDouble) & " >")

                    'this is a "HIDDEN" row, not two "Hidden" and one "text" 
                    .bAppend("<INPUT Type=""HIDDEN"" Name=""txtDoubleCheckID"" Value=""" & oItem.gsConvertInputValue(CStr(oItem.oAddressInfo.lDoubleCheckID)) & """ ID=""txtDoubleCheckID"">")

                    .bAppend("</TD>" & vbCrLf)
                    .bAppend("</TR>" & vbCrLf)
                End If
                ' Drawn unless wfAddressChangeToOrder is "-1".
                If sChangeAddress <> "-1" Then
                    .bAppend("<TR>" & vbCrLf)
                    .bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """width=""30%"">" & vbCrLf)
                    .bAppend(sStaticText(0) & vbCrLf)
                    .bAppend("</TD>" & vbCrLf)

                    .bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """width=""55%"">" & vbCrLf)
                    If bZusatz Then
                        ' we have to change the number
                        .bAppend("<INPUT Name=""txtKdNummer"" Value=""" & oItem.gsConvertInputValue(oItem.oAddressInfo.sCustomerNumber) & """ ID=""txtKdNummer"">")
                    Else
                        ' For a known customer the number is posted in a hidden field and shown as
                        ' text, so txtKdNummer still reaches the server but cannot be edited.
                        .bAppend("<INPUT Type=""HIDDEN"" Name=""txtKdNummer"" Value=""" & oItem.gsConvertInputValue(oItem.oAddressInfo.sCustomerNumber) & """ ID=""txtKdNummer"">")
                        .bAppend(oItem.gsConvertInputValue2(oItem.oAddressInfo.sCustomerNumber))
                    End If
                    .bAppend("</INPUT>" & vbCrLf)
                    .bAppend("</TD>" & vbCrLf)
                    .bAppend("</TR>" & vbCrLf)
                    If bZusatz Then
                        ' CustomerNumber needed !
                        .bAppend("<TR>" & vbCrLf)
                        ' A postal-code input and a load button are added only for customer ID 0.
                        ' gsLoadAddress reads this pair as txtKdNummer and txtPLZKdNr.
                        .bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """width=""30%"">" & vbCrLf)
                        .bAppend(sStaticText(14) & vbCrLf)
                        .bAppend("</TD>" & vbCrLf)

                        .bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """width=""55%"">" & vbCrLf)
                        ' The postal code is prefilled only when a customer number is present, so
                        ' a number-less form starts with an empty postal code.
                        If oItem.gsConvertInputValue(oItem.oAddressInfo.sCustomerNumber) = "" Then
                            .bAppend("<INPUT Name=""txtPLZKdNr"" Value="""" ID=""txtPLZKdNr""></INPUT>" & vbCrLf)
                        Else
                            .bAppend("<INPUT Name=""txtPLZKdNr"" Value=""" & oItem.gsConvertInputValue(oItem.oAddressInfo.sPostalCode) & """ ID=""txtPLZKdNr""></INPUT>" & vbCrLf)
                        End If
                        .bAppend("</TD>" & vbCrLf)
                        .bAppend("</TR>" & vbCrLf)

                        ' ********************************************************************************
                        ' Additional Fields -> Update
                        ' ********************************************************************************
                        .bAppend("<TR>" & vbCrLf)
                        .bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """width=""30%"">" & vbCrLf)
                        .bAppend("&nbsp;" & vbCrLf)
                        .bAppend("</TD>" & vbCrLf)

                        .bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """width=""55%"">" & vbCrLf)
                        ' The button posts under the name wfShoppingCartLoadAddress; its caption
                        ' is the wfCmdLoadAddress property.
                        .bAppend("<input type=""submit""  value=""" & _
                                 oItem.gsConvertInputValue(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfCmdLoadAddress, 0, True)) & _
                                 """  name=""" & oItem.wfShoppingCartLoadAddress & """  " & _
                                 ASPWebShopLink.gsGetButtonStyle(oItem, oItem.wfShoppingCartLoadAddress) & " >")

                        .bAppend("</TD>" & vbCrLf)
                        .bAppend("</TR>" & vbCrLf)
                    End If
                    ' The note row appears only when the wfCustomerNumberNote property is
                    ' non-empty. The property is fetched again to write its text.
                    If oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfCustomerNumberNote, 0, True) <> "" Then
                        .bAppend("<TR>" & vbCrLf)

                        .bAppend("<TD colspan=3  Class=""" & oItem.wfStyleDetailShoppingCartHeader & """ width=""100%"">" & vbCrLf)
                        ' ********************************************************************************
                        ' Additional Fields -> Hint
                        ' ********************************************************************************
                        .bAppend(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfCustomerNumberNote, 0, True) & vbCrLf)
                        .bAppend("</TD>" & vbCrLf)
                        .bAppend("</TR>" & vbCrLf)
                    End If

                End If
            Else
                ' *************************************************************************
                ' Delivery Address
                ' *************************************************************************
                If sPayCondition = "-1" And Not bZusatz Then
                    ' Already Customer -> Show Delivery Addresses
                    .bAppend("<TR>" & vbCrLf)
                    ' The picker appears only when wfPaymentConditions is "-1" and the stored
                    ' customer ID is non-zero. The combo lists DeliveryAddresses for lCustomerID,
                    ' and the button posts wfShoppingCartLoadAddressDelivery for
                    ' gsLoadAddressDelivery to read.
                    .bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """width=""30%"">" & vbCrLf)
                    .bAppend(sExplainText(0) & vbCrLf)
                    .bAppend("</TD>" & vbCrLf)

                    .bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """width=""55%"">" & vbCrLf)
                    .bAppend(AspTools.AspCombo.gsWriteDataCombo(oItem.oClientInfo, "cboDeliveryAddresses", "DeliveryAddresses", "", oItem.lCustomerID, "", True))
                    .bAppend("</INPUT>" & vbCrLf)
                    .bAppend("</TD>" & vbCrLf)
                    .bAppend("</TR>" & vbCrLf)

                    .bAppend("<TR>" & vbCrLf)
                    .bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """width=""30%"">" & vbCrLf)
                    .bAppend("&nbsp;" & vbCrLf)
                    .bAppend("</TD>" & vbCrLf)

                    .bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """width=""55%"">" & vbCrLf)
                    .bAppend("<input type=""submit""  value=""" & _
                             sExplainText(1) & _
                             """  name=""" & oItem.wfShoppingCartLoadAddressDelivery & """  " & _
                             ASPWebShopLink.gsGetButtonStyle(oItem, oItem.wfShoppingCartLoadAddressDelivery) & " >")

                    .bAppend("</TD>" & vbCrLf)
                    .bAppend("</TR>" & vbCrLf)

                End If

                ' The chkShipping row is always drawn on the delivery form. The box starts checked
                ' when sName1 is non-empty, which is the case once a delivery address has been
                ' loaded or entered.
                .bAppend("<TR>" & vbCrLf)
                .bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """width=""30%"">" & vbCrLf)
                .bAppend(sStaticText(15) & vbCrLf)
                .bAppend("</TD>" & vbCrLf)

                .bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """width=""55%"">" & vbCrLf)
                If oItem.oAddressInfo.sName1 = "" Then
                    .bAppend("<input type=""checkbox"" name=""chkShipping"">")
                Else
                    .bAppend("<input type=""checkbox"" checked name=""chkShipping"">")
                End If
                .bAppend("</TD>" & vbCrLf)
                .bAppend("</TR>" & vbCrLf)
            End If

            .bAppend("<TR>" & vbCrLf)
            .bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""20%"">" & vbCrLf)
            ' A negative ID on the billing form, for example -2 after gsGetDouble, is posted back
            ' here. Positive IDs are posted in the double-check row instead, so a billing form
            ' carries txtDoubleCheckID at most once, and not at all for 0.
            If oItem.oAddressInfo.lDoubleCheckID < 0 And Not oItem.oAddressInfo.bShipping Then
                ' ********************************************************************************
                ' Additional Fields -> Not ready check for Customerdatas
                ' ********************************************************************************
                .bAppend("<INPUT Type=""HIDDEN"" Name=""txtDoubleCheckID"" Value=""" & oItem.gsConvertInputValue(CStr(oItem.oAddressInfo.lDoubleCheckID)) & """ ID=""txtDoubleCheckID"">")
            End If
            .bAppend(sStaticText(2) & vbCrLf)
            .bAppend("</TD>" & vbCrLf)
            .bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""30%"">" & vbCrLf)
            ' In pay step the title is shown as text; otherwise the AddressTitles combo preselects
            ' the current sAddrTitle.
            If bPayStep Then
                .bAppend(oItem.gsConvertInputValue2(oItem.oAddressInfo.sAddrTitle))
            Else
                .bAppend(AspTools.AspCombo.gsWriteDataCombo(oItem.oClientInfo, "cboAddressTitel", "AddressTitles", "", "", oItem.gsConvertInputValue(oItem.oAddressInfo.sAddrTitle), True))
            End If
            .bAppend("" & vbCrLf)
            .bAppend("</TD>" & vbCrLf)
            .bAppend("</TR>" & vbCrLf)

            .bAppend("<TR>" & vbCrLf)
            .bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""20%"">" & vbCrLf)
            .bAppend(sStaticText(3) & vbCrLf)
            .bAppend("</TD>" & vbCrLf)
            .bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""30%"">" & vbCrLf)
            If bPayStep Then
                .bAppend(oItem.gsConvertInputValue2(oItem.oAddressInfo.sName1))
            Else
                .bAppend("<INPUT Size=""35"" Value=""" & oItem.gsConvertInputValue(oItem.oAddressInfo.sName1) & """ Name=""txtName1"" ID=""txtName1""></INPUT>" & vbCrLf)
            End If
            .bAppend("</TD>" & vbCrLf)
            .bAppend("</TR>" & vbCrLf)

            .bAppend("<TR>" & vbCrLf)
            .bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""20%"">" & vbCrLf)
            .bAppend(sStaticText(4) & vbCrLf)
            .bAppend("</TD>" & vbCrLf)
            .bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""30%"">" & vbCrLf)
            If bPayStep Then
                .bAppend(oItem.gsConvertInputValue2(oItem.oAddressInfo.sName2))
            Else
                .bAppend("<INPUT Size=""35"" Value=""" & oItem.gsConvertInputValue(oItem.oAddressInfo.sName2) & """ Name=""txtName2"" ID=""txtName2""></INPUT>" & vbCrLf)
            End If
            .bAppend("</TD>" & vbCrLf)
            .bAppend("</TR>" & vbCrLf)

            .bAppend("<TR>" & vbCrLf)
            .bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""20%"">" & vbCrLf)
            ' The street row doubles as the PO-box row. bPOBox selects both the label and which
            ' value or input is used.
            If bPOBox Then
                .bAppend(sStaticText(17) & vbCrLf)
            Else
                .bAppend(sStaticText(5) & vbCrLf)
            End If
            .bAppend("</TD>" & vbCrLf)
            .bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""30%"">" & vbCrLf)
            If bPayStep Then
                If bPOBox Then
                    .bAppend(oItem.gsConvertInputValue2(oItem.oAddressInfo.sPOBox))
                Else
                    .bAppend(oItem.gsConvertInputValue2(oItem.oAddressInfo.sStreet))
                End If
            Else
                If bPOBox Then
                    .bAppend("<INPUT Size=""35"" Value=""" & oItem.gsConvertInputValue(oItem.oAddressInfo.sPOBox) & """ Name=""txtPOBox"" ID=""txtPOBox""></INPUT>" & vbCrLf)
                Else
                    .bAppend("<INPUT Size=""35"" Value=""" & oItem.gsConvertInputValue(oItem.oAddressInfo.sStreet) & """ Name=""txtStreet"" ID=""txtStreet""></INPUT>" & vbCrLf)
                End If
            End If
            .bAppend("</TD>" & vbCrLf)
            .bAppend("</TR>" & vbCrLf)

            .bAppend("<TR>" & vbCrLf)
            .bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""20%"">" & vbCrLf)
            .bAppend(sStaticText(6) & vbCrLf)
            .bAppend("</TD>" & vbCrLf)
            .bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""30%"">" & vbCrLf)
            ' In PO-box mode the second street line is left empty, in both the text and the input
            ' form.
            If bPayStep Then
                If bPOBox Then
                    .bAppend(oItem.gsConvertInputValue2(""))
                Else
                    .bAppend(oItem.gsConvertInputValue2(oItem.oAddressInfo.sStreet2))
                End If
            Else
                If bPOBox Then
                    .bAppend("<INPUT Size=""35"" Name=""txtStreet2"" ID=""txtStreet2""></INPUT>" & vbCrLf)
                Else
                    .bAppend("<INPUT Size=""35"" Value=""" & oItem.gsConvertInputValue(oItem.oAddressInfo.sStreet2) & """ Name=""txtStreet2"" ID=""txtStreet2""></INPUT>" & vbCrLf)
                End If
            End If
            .bAppend("</TD>" & vbCrLf)
            .bAppend("</TR>" & vbCrLf)

            .bAppend("<TR>" & vbCrLf)
            .bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""20%"">" & vbCrLf)
            .bAppend(sStaticText(7) & vbCrLf)
            .bAppend("</TD>" & vbCrLf)
            .bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""70%"">" & vbCrLf)
            ' Three cases for the country row. In pay step the CountryDesc for sCountry is looked
            ' up, with quotes doubled so O'X becomes O''X. With no CustomerCountry client value,
            ' the editable combo preselects sCountry or falls back to the Webshopdefault=-1
            ' country. Otherwise the combo gets "  " as its third argument and the unconverted
            ' sCountry.
            If ClientValues.gsGetClientValue(oItem.oClientInfo, oItem.wfClientValueCustomerCountry, "") = "" Then
                If bPayStep Then
                    .bAppend(oItem.gsConvertInputValue2(DataMethods.gsGetDBValue(oItem.oClientInfo, "CountryDesc", "tdCountries", "CountryID='" & Replace(oItem.oAddressInfo.sCountry, "'", "''") & "'", "", wfEnumDataSources.wfDataSourceData)))
                Else
                    If oItem.oAddressInfo.sCountry <> "" Then
                        .bAppend(AspTools.AspCombo.gsWriteDataCombo(oItem.oClientInfo, "cboCountries", "WebshopCountries", "", "", oItem.gsConvertInputValue(oItem.oAddressInfo.sCountry), False, "", "", oItem.sLanguage))
                    Else
                        .bAppend(AspTools.AspCombo.gsWriteDataCombo(oItem.oClientInfo, "cboCountries", "WebshopCountries", "", "", oItem.gsConvertInputValue(DataMethods.gsGetDBValue(oItem.oClientInfo, "CountryID", "tdCountries", "Webshopdefault=-1", "", wfEnumDataSources.wfDataSourceData)), False, "", "", oItem.sLanguage))
                    End If
                End If
            Else
                If bPayStep Then
                    .bAppend(oItem.gsConvertInputValue2(DataMethods.gsGetDBValue(oItem.oClientInfo, "CountryDesc", "tdCountries", "CountryID='" & Replace(oItem.oAddressInfo.sCountry, "'", "''") & "'", "", wfEnumDataSources.wfDataSourceData)))
                Else
                    .bAppend(AspTools.AspCombo.gsWriteDataCombo(oItem.oClientInfo, "cboCountries", "WebshopCountries", "  ", "", oItem.oAddressInfo.sCountry, False, "", "", oItem.sLanguage))
                End If
            End If
            .bAppend("</TD>" & vbCrLf)
            .bAppend("</TR>" & vbCrLf)

            ' Postleitzahlen Fields
            .bAppend("<TR>" & vbCrLf)
            .bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""20%"">" & vbCrLf)
            ' Postal code and city share a nested two-cell table. In PO-box mode the code cell
            ' uses sPOPostalcode and txtPOPostalcode.
            If bPOBox Then
                .bAppend(sStaticText(18) & vbCrLf)
            Else
                .bAppend(sStaticText(8) & vbCrLf)
            End If
            .bAppend("</TD>" & vbCrLf)
            .bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""70%"">" & vbCrLf)
            .bAppend("<TABLE BORDER=""0"" CELLSPACING=""0"" CELLPADDING=""0"" WIDTH=""100%"">" & vbCrLf)

            .bAppend("<TR>" & vbCrLf)
            .bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""5%"">" & vbCrLf)
            If bPayStep Then
                If bPOBox Then
                    ' The &nbsp; is appended before gsConvertInputValue2 runs, so the separator
                    ' goes through the same call as the postal code.
                    .bAppend(oItem.gsConvertInputValue2(oItem.oAddressInfo.sPOPostalcode & "&nbsp;"))
                Else
                    .bAppend(oItem.gsConvertInputValue2(oItem.oAddressInfo.sPostalCode & "&nbsp;"))
                End If
            Else
                If bPOBox Then
                    .bAppend("<INPUT size=""7"" Value=""" & oItem.gsConvertInputValue(oItem.oAddressInfo.sPOPostalcode) & """ Name=""txtPOPostalcode"" ID=""txtPOPostalcode""></INPUT>" & vbCrLf)
                Else
                    .bAppend("<INPUT size=""7"" Value=""" & oItem.gsConvertInputValue(oItem.oAddressInfo.sPostalCode) & """ Name=""txtPostalCode"" ID=""txtPostalCode""></INPUT>" & vbCrLf)
                End If
            End If
            .bAppend("</TD>" & vbCrLf)

            .bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""95%"">" & vbCrLf)
            If bPayStep Then
                .bAppend(oItem.gsConvertInputValue2(oItem.oAddressInfo.sCity))
            Else
                .bAppend("<INPUT Size=""23"" Value=""" & oItem.gsConvertInputValue(oItem.oAddressInfo.sCity) & """ Name=""txtCity"" ID=""txtCity""></INPUT>" & vbCrLf)
            End If
            .bAppend("</TD>" & vbCrLf)
            .bAppend("</TR>" & vbCrLf)
            .bAppend("</TABLE>" & vbCrLf)
            .bAppend("</TD>" & vbCrLf)
            .bAppend("</TR>" & vbCrLf)
            .bAppend("<TR>" & vbCrLf)
            .bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""20%"">" & vbCrLf)
            .bAppend(sStaticText(9) & vbCrLf)
            .bAppend("</TD>" & vbCrLf)
            .bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""30%"">" & vbCrLf)
            If bPayStep Then
                .bAppend(oItem.gsConvertInputValue2(oItem.oAddressInfo.sPhoneNr))
            Else
                .bAppend("<INPUT Size=""35"" Value=""" & oItem.gsConvertInputValue(oItem.oAddressInfo.sPhoneNr) & """ Name=""txtTel"" ID=""txtTel""></INPUT>" & vbCrLf)
            End If
            .bAppend("</TD>" & vbCrLf)
            .bAppend("</TR>" & vbCrLf)

            .bAppend("<TR>" & vbCrLf)
            .bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""20%"">" & vbCrLf)
            .bAppend(sStaticText(10) & vbCrLf)
            .bAppend("</TD>" & vbCrLf)
            .bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""30%"">" & vbCrLf)
            If bPayStep Then
                .bAppend(oItem.gsConvertInputValue2(oItem.oAddressInfo.sFaxNr))
            Else
                .bAppend("<INPUT Size=""35"" Value=""" & oItem.gsConvertInputValue(oItem.oAddressInfo.sFaxNr) & """ Name=""txtFax"" ID=""txtFax""></INPUT>" & vbCrLf)
            End If
            .bAppend("</TD>" & vbCrLf)
            .bAppend("</TR>" & vbCrLf)

            ' Only the billing form gets the e-mail, extra e-mail, tax ID, attribute, memo and
            ' required-field rows.
            If Not oItem.oAddressInfo.bShipping Then
                .bAppend("<TR>" & vbCrLf)
                .bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""20%"">" & vbCrLf)
                .bAppend(sStaticText(11) & vbCrLf)
                .bAppend("</TD>" & vbCrLf)
                .bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""80%"">" & vbCrLf)
                ' The SMS shop always shows the e-mail as text, even outside pay step.
                If bPayStep Or oItem.sModulation = oItem.wfModulationSMSShop Then
                    .bAppend(oItem.gsConvertInputValue2(oItem.oAddressInfo.sEmail))
                Else
                    .bAppend("<INPUT Size=""35"" Value=""" & oItem.gsConvertInputValue(oItem.oAddressInfo.sEmail) & """ Name=""txtMail"" ID=""txtMail""></INPUT>" & vbCrLf)
                End If
                .bAppend("</TD>" & vbCrLf)
                .bAppend("</TR>" & vbCrLf)
                If oItem.sModulation = oItem.wfModulationSMSShop Then
                    .bAppend("<TR>" & vbCrLf)
                    .bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""20%"">" & vbCrLf)
                    .bAppend(sStaticText(16) & vbCrLf)
                    .bAppend("</TD>" & vbCrLf)
                    .bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""80%"">" & vbCrLf)
                    If bPayStep Then
                        .bAppend(oItem.gsConvertInputValue2(oItem.oAddressInfo.sEmail2))
                    Else
                        .bAppend("<INPUT Size=""35"" Value=""" & oItem.gsConvertInputValue(oItem.oAddressInfo.sEmail2) & """ Name=""txtMail2"" ID=""txtMail2""></INPUT>" & vbCrLf)
                    End If
                    .bAppend("</TD>" & vbCrLf)
                    .bAppend("</TR>" & vbCrLf)
                End If
                ' The tax-ID row needs the ChangeTax client value set to -1 and a session that is
                ' not a B2B login.
                If ClientValues.glGetClientValue(oItem.oClientInfo, oItem.wfClientValueChangeTax, 0) = -1 And Not oItem.bIsB2BLogin Then
                    .bAppend("<TR>" & vbCrLf)
                    .bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""20%"">" & vbCrLf)
                    .bAppend(sStaticText(19) & vbCrLf)
                    .bAppend("</TD>" & vbCrLf)
                    .bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""80%"">" & vbCrLf)
                    If bPayStep Then
                        .bAppend(oItem.gsConvertInputValue2(oItem.oAddressInfo.sUStID))
                    Else
                        .bAppend("<INPUT Size=""35"" Value=""" & oItem.gsConvertInputValue(oItem.oAddressInfo.sUStID) & """ Name=""txtEUVATNumber"" ID=""txtEUVATNumber""></INPUT>" & vbCrLf)
                    End If
                    .bAppend("</TD>" & vbCrLf)

                    .bAppend("</TR>" & vbCrLf)

                End If
                ' Attributes
                bHideAddrRow = bPayStep
                For Each oAttrib In oItem.oAddressInfo.colAttributes(oItem)
                    If oAttrib.bOrderAttrib Then
                        bPayStep = False
                    Else
                        bPayStep = bHideAddrRow
                    End If
                    .bAppend("<TR>" & vbCrLf)
                    .bAppend("<TD Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""20%"">" & vbCrLf)
                    .bAppend(Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, oAttrib.sDesc, oItem.sLanguage) & vbCrLf)
                    .bAppend("</TD>" & vbCrLf)
                    .bAppend("<TD colspan=""2"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""80%"">" & vbCrLf)
                    ' Number, text, date, time and timestamp share one text input; booleans and
                    ' lists get their own controls. An attribute of any other type gets an empty
                    ' value cell.
                    Select Case oAttrib.lType
                        Case ASPWebShopAttrib.wfEnumAttributeTypes.atNumber, _
                             ASPWebShopAttrib.wfEnumAttributeTypes.atText, _
                             ASPWebShopAttrib.wfEnumAttributeTypes.atDate, _
                             ASPWebShopAttrib.wfEnumAttributeTypes.atTime, _
                             ASPWebShopAttrib.wfEnumAttributeTypes.atTimestamp
                            If bPayStep Then
                                .bAppend(oItem.gsConvertInputValue2(oAttrib.sValue))
                            Else
                                ' Inputs are named "Attrib_" plus sKey, so an attribute with key
                                ' Size posts as Attrib_Size.
                                .bAppend("<INPUT Value=""" & oItem.gsConvertInputValue(oAttrib.sValue) & """ Name=""Attrib_" & oAttrib.sKey & """ ID=""Attrib_" & oAttrib.sKey & """></INPUT>" & vbCrLf)
                            End If
                        Case ASPWebShopAttrib.wfEnumAttributeTypes.atBoolean
                            If bPayStep Then
                                ' Boolean attributes store "-1" for checked. In pay step the
                                ' checkbox is rendered disabled instead of as text.
                                If oAttrib.sValue = "-1" Then
                                    .bAppend("<INPUT disabled checked type=""checkbox"" Value="""" Name=""Attrib_" & oAttrib.sKey & """ ID=""Attrib_" & oAttrib.sKey & """></INPUT>" & vbCrLf)
                                Else
                                    .bAppend("<INPUT disabled type=""checkbox"" Value="""" Name=""Attrib_" & oAttrib.sKey & """ ID=""Attrib_" & oAttrib.sKey & """></INPUT>" & vbCrLf)
                                End If
                            Else
                                If oAttrib.sValue = "-1" Then
                                    .bAppend("<INPUT checked type=""checkbox"" Value="""" Name=""Attrib_" & oAttrib.sKey & """ ID=""Attrib_" & oAttrib.sKey & """></INPUT>" & vbCrLf)
                                Else
                                    .bAppend("<INPUT type=""checkbox"" Value="""" Name=""Attrib_" & oAttrib.sKey & """ ID=""Attrib_" & oAttrib.sKey & """></INPUT>" & vbCrLf)
                                End If
                            End If
                        Case ASPWebShopAttrib.wfEnumAttributeTypes.atList
                            ' Quotes in the key are doubled before filtering tdAttributesLists.
                            ' The values and their translations are joined with a leading
                            ' separator: rows A and B give keys ";A;B". gsWriteListCombo receives
                            ' both strings with ";" as the separator. No rows leaves both strings
                            ' empty.
                            rsData = DataMethods.grsGetDBRecordset(oItem.oClientInfo, "ListValue", "tdAttributesLists", "AttributeName= '" & Replace(oAttrib.sKey, "'", "''") & "'", "", "", wfEnumDataSources.wfDataSourceData)
                            sKeyValues = ""
                            sDescValues = ""
                            Do While Not rsData.EOF
                                sKeyValues = sKeyValues & ";" & rsData.Fields("ListValue").sValue
                                sDescValues = sDescValues & ";" & Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, rsData.Fields("ListValue").sValue, oItem.sLanguage)
                                rsData.MoveNext()
                            Loop
                            If bPayStep Then
                                .bAppend(oItem.gsConvertInputValue2(oAttrib.sValue))
                            Else
                                .bAppend(AspTools.AspCombo.gsWriteListCombo(oItem.oClientInfo, "Attrib_" & oAttrib.sKey, sKeyValues, sDescValues, "", oAttrib.sValue, ";"))
                            End If
                    End Select
                    .bAppend("</TD>" & vbCrLf)
                    .bAppend("</TR>" & vbCrLf)

                Next oAttrib
                ' ********************************************************************************
                ' Memo
                ' ********************************************************************************
                bPayStep = bHideAddrRow
                ' bPayStep is restored after the attribute loop. The memo textarea is always
                ' editable, regardless of pay step.
                .bAppend("<TR>" & vbCrLf)
                .bAppend("<TD colspan=""3"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""100%"">" & vbCrLf)
                .bAppend(sStaticText(12) & vbCrLf)
                .bAppend("</TD>" & vbCrLf)
                .bAppend("</TR>" & vbCrLf)
                .bAppend("<TR>" & vbCrLf)
                .bAppend("<TD colspan=""3"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""100%"">" & vbCrLf)
                .bAppend("<TextArea cols=""40"" Rows=""5"" STYLE=""width:100%;"" Name=""txtMemo"" ID=""txtMemo"">" & oItem.gsConvertInputValue(oItem.oAddressInfo.sComment) & "</TextArea>" & vbCrLf)
                .bAppend("</TD>" & vbCrLf)
                .bAppend("</TR>" & vbCrLf)
                ' ********************************************************************************
                ' Pflichtfelder
                ' ********************************************************************************
                .bAppend("<TR>" & vbCrLf)
                .bAppend("<TD colspan=""3"" Class=""" & oItem.wfStyleDetailShoppingCartProduct & """ width=""100%"">" & vbCrLf)
                ' This closes the billing form with the translated required-fields note from index
                ' 13.
                .bAppend(sStaticText(13) & vbCrLf)
                .bAppend("</TD>" & vbCrLf)
                .bAppend("</TR>" & vbCrLf)
            End If

            .bAppend("</TABLE>" & vbCrLf)
            .bAppend("</TD>" & vbCrLf)
            .bAppend("</TR>" & vbCrLf)
        End With

        msGetAddressDetail = oFs.sString

    End Function

    ''' <summary>
    ''' Renders the back and next buttons. The next button's name, which is the command posted,
    ''' depends on a payment-step flag computed from freshly read payment info. This flag is
    ''' separate from msGetAddressDetail's bPayStep. Calling it replaces oItem.oPaymentInfo as a
    ''' side effect.
    ''' </summary>
    Private Shared Function msGetAddressActionButton(ByVal oItem As ASPWebShopItem) As String
        Const cFunctionName As String = "msGetAddressActionButton"
        Dim oFs As New FastString
        Dim sStaticText() As String
        Dim bPayStep As Boolean
        Dim sBackCmd As String, sDirectCmd As String

        ReDim sStaticText(1)
        sStaticText(0) = "Zurück"
        sStaticText(1) = "Weiter"
        ' Get Static Text
        Dictionary.gbTranslateUserLanguageArray(oItem.oClientInfo, sStaticText, oItem.sLanguage)

        With oFs
            ' ********************************************************************************
            ' Zwischensummen
            ' ********************************************************************************
            .bAppend("<TR>" & vbCrLf)
            .bAppend("<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """>" & vbCrLf)
            .bAppend("<TABLE BORDER=""0"" CELLSPACING=""1"" CELLPADDING=""0"" WIDTH=""100%"">" & vbCrLf)
            .bAppend("<TR >" & vbCrLf)
            .bAppend("<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """ width=""5%""></td>")
            ' The customer ID is read again from the client value store. Customer ID 0 adds a
            ' gbValidateInput check to the decision chain; a known customer with a plain payment
            ' type goes straight to False.
            If DataTypeFunctions.glCInt(ClientValues.gvntGetClientValue(oItem.oClientInfo, _
                                                    oItem.wfClientValueCustomerID, 0)) = 0 Then
                oItem.oPaymentInfo = New ASPWebShopPaymentInfo
                oItem.oPaymentInfo.gReadCustomer(oItem)
                ' Checked in order: an empty or "0" payment type, or a credit card, means the
                ' payment step is still needed (True). A payment system means False. For ID 0,
                ' valid input gives False and invalid input gives True.
                If oItem.oPaymentInfo.sPaymentType = "" Or oItem.oPaymentInfo.sPaymentType = "0" Then
                    ' look for Shipping Cost  
                    bPayStep = True
                ElseIf oItem.oPaymentInfo.bIsPaymentSystem(oItem) Then
                    ' Paysystem selected
                    bPayStep = False
                ElseIf oItem.oPaymentInfo.bCreditCard(oItem) Then
                    ' Credit Card selected 
                    bPayStep = True
                ElseIf oItem.oPaymentInfo.gbValidateInput(oItem) Then
                    bPayStep = False
                Else
                    bPayStep = True
                End If
            Else
                oItem.oPaymentInfo = New ASPWebShopPaymentInfo
                oItem.oPaymentInfo.gReadCustomer(oItem)
                If oItem.oPaymentInfo.sPaymentType = "" Or oItem.oPaymentInfo.sPaymentType = "0" Then
                    ' look for Shipping Cost  
                    bPayStep = True
                ElseIf oItem.oPaymentInfo.bIsPaymentSystem(oItem) Then
                    ' Paysystem selected
                    bPayStep = False
                ElseIf oItem.oPaymentInfo.bCreditCard(oItem) Then
                    ' Credit Card selected 
                    bPayStep = True
                Else
                    bPayStep = False
                End If
            End If

            ' Delivery form: back goes to wfShoppingCartOrder. Both gsGetCondition branches pick
            ' wfShoppingCartPayment when bPayStep is true and wfShoppingCartFinal otherwise, so
            ' only bPayStep decides the command.
            If oItem.oAddressInfo.bShipping Then
                ' Shipping Address
                sBackCmd = oItem.wfShoppingCartOrder
                If ASPWebShopPayCondition.gsGetCondition(oItem) <> "" Then
                    ' Shopcondition
                    If bPayStep Then
                        sDirectCmd = oItem.wfShoppingCartPayment
                    Else
                        sDirectCmd = oItem.wfShoppingCartFinal
                    End If
                Else
                    ' No Shopcondition
                    If bPayStep Then
                        sDirectCmd = oItem.wfShoppingCartPayment
                    Else
                        sDirectCmd = oItem.wfShoppingCartFinal
                    End If

                End If
            Else
                ' Payment Address
                sBackCmd = oItem.wfShoppingCartShopShow
                ' Billing form: back goes to wfShoppingCartShopShow. The SMS shop goes straight to
                ' payment or final. Other shops always continue to the delivery form via
                ' wfShoppingCartShipping.
                If oItem.sModulation = oItem.wfModulationSMSShop Then
                    If bPayStep Then
                        sDirectCmd = oItem.wfShoppingCartPayment
                    Else
                        sDirectCmd = oItem.wfShoppingCartFinal
                    End If
                Else
                    sDirectCmd = oItem.wfShoppingCartShipping
                End If

            End If

            ' Each button's name is the command string it posts, and gsGetButtonStyle is keyed by
            ' that same name. The captions are the translated "Zurück" and "Weiter".
            .bAppend("<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """ align=""center"" width=""30%"">" & _
                      "<input type=""submit""  value=""" & sStaticText(0) & _
                      """  name=""" & sBackCmd & """  " & _
                      ASPWebShopLink.gsGetButtonStyle(oItem, sBackCmd) & " ></td>")
            .bAppend("<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """ align=""center"" width=""30%"">" & _
                      "<input type=""submit""  value=""" & sStaticText(1) & _
                      """  name=""" & sDirectCmd & """  " & _
                      ASPWebShopLink.gsGetButtonStyle(oItem, sDirectCmd) & " ></td>")
            .bAppend("<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """ width=""5%""></td>")

            .bAppend("</TR>" & vbCrLf)
            .bAppend("</TABLE>" & vbCrLf)
            .bAppend("</td>" & vbCrLf)
            .bAppend("</TR>" & vbCrLf)
        End With

        msGetAddressActionButton = oFs.sString

    End Function

    ''' <summary>
    ''' Calls gbRefreshCustomer and then gbRefreshRepresentative for the customer number, both with
    ''' 0 as the second argument. The return value is the result of the second call only. Both
    ''' callers ignore it.
    ''' </summary>
    Private Shared Function mbRefreshCustomer(ByVal oItem As ASPWebShopItem, ByVal sCustomerNumber As String) As Boolean
        mbRefreshCustomer = BusinessTasks.ERPFrontend.MainMethods.gbRefreshCustomer(oItem.oClientInfo, 0, sCustomerNumber)
        mbRefreshCustomer = BusinessTasks.ERPFrontend.MainMethods.gbRefreshRepresentative(oItem.oClientInfo, 0, sCustomerNumber)

    End Function
#End Region

End Class
