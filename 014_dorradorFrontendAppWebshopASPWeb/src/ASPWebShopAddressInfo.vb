' Holds one webshop customer address, either the main address or a shipping address as chosen by
' bShipping, and moves it between posted form parameters, an XML string kept as a client value,
' and the database address and customer tables. gbValidateInput fills the fields from the form, or
' through gReadCustomer from the stored XML when no address form was posted. It then checks
' required fields in a fixed order and may run a duplicate-address check that saves through
' gSaveCustomer. gSaveCustomer serialises the fields and shop attributes into a fresh XML document
' via mAddNode and mSaveDOM, and gReadCustomer parses it back with moLoadXML and msGetText, so
' both must use the same tag constants. gGetCustomer and gGetDeliveryAddress load fields from the
' database, and gbUpdateCustomer writes them into already existing address and customer rows and
' assigns new numbers.
Option Explicit On
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Data.ClientValues
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools.Collection
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Main
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Main.GeneralProperties
Imports dorrador.Sys.Main.BaseNumberFormat
Imports dorrador.Sys.Permissions.Editions
Imports dorrador.BusinessTasks.Base.General.DoubleCheck
Imports dorrador.BusinessTasks.Base.Attributes.AttributeFields
Imports dorrador.Sys.Xml

''' <summary>
''' One instance describes one address, but gbValidateInput reads the read-only flag and the
''' duplicate-check properties from oItem.oAddressInfo, so those come from the item's address
''' instance even when the method runs on another instance.
''' </summary>
Public Class ASPWebShopAddressInfo
    ''' <summary>
    ''' Stays 0 while the address is not linked to an existing customer; the e-mail, phone and
    ''' duplicate checks in gbValidateInput apply only then.
    ''' </summary>
    Public lCustomerID As Integer
    Public sCustomerNumber As String
    Public sAddrTitle As String
    Public sName1 As String
    Public sName2 As String
    Public sStreet As String
    Public sStreet2 As String
    Public sCountry As String
    Public sPostalCode As String
    Public sCity As String
    Public sPhoneNr As String
    Public sFaxNr As String
    Public sEmail As String
    Public sEmail2 As String
    Public sComment As String
    Public sPOBox As String
    Public sPOPostalcode As String
    Public sEmailAdresse As String             ' eMail address
    Public sEmailWebshop As String             ' eMail webshop (login)
    Public sUStID As String                     ' "Umsatzsteur ID"
    ''' <summary>
    ''' Selects which client value gReadCustomer and gSaveCustomer use, and switches off attribute
    ''' reading, the country tax lookup and the VAT ID, e-mail, phone and duplicate checks;
    ''' gReadCustomer resets it to False when the stored XML has no address root.
    ''' </summary>
    Public bShipping As Boolean
    ''' <summary>
    ''' When set, gbValidateInput never calls gReadCustomer, so only posted values are used.
    ''' </summary>
    Public bCreateReadOnly As Boolean
    ''' <summary>
    ''' Only gbValidateInput sets it, and only when an address form was posted; it decides whether a
    ''' shipping address is validated or wiped.
    ''' </summary>
    Private mbWantShipping As Boolean         ' Flag ob Lieferadresse gewünscht wurde
    ''' <summary>
    ''' AddressID that gGetDeliveryAddress loads; it must be set before that call.
    ''' </summary>
    Public lDeliveryAddressID As Integer
    ''' <summary>
    ''' 0 means the duplicate-address check has not run yet, -1 that it is done, and a positive
    ''' value is the CustomerID of an existing customer found by that check; it round-trips through
    ''' the stored XML and the txtDoubleCheckID form field.
    ''' </summary>
    Public lDoubleCheckID As Integer
    ''' <summary>
    ''' Holds the single user message from the last failed check or lookup; gGetCustomer and
    ''' gGetDeliveryAddress clear it on success, but a passing gbValidateInput leaves it as it was.
    ''' </summary>
    Public sMsg As String
    ''' <summary>
    ''' Default indexed property, so instance(oItem) returns the same collection as
    ''' oItem.oShopAttributes(oItem); this class keeps no attribute values of its own.
    ''' </summary>
    Default Public ReadOnly Property colAttributes( _
                ByVal oItem As ASPWebShopItem) As dorrador.Sys.Tools.Collection
        Get
            colAttributes = oItem.oShopAttributes(oItem)
        End Get
    End Property
    ''' <summary>
    ''' Looks up the description for the current sCountry code in tdCountries on every read, with
    ''' the code quoted by gsStr2Sql in the condition.
    ''' </summary>
    Public ReadOnly Property sCountryLong( _
                ByVal oItem As ASPWebShopItem) As String
        Get
            sCountryLong = _
                    gsGetDBValue(oItem.oClientInfo, _
                        "CountryDesc", "tdCountries", _
                            "CountryID=" & gsStr2Sql(Me.sCountry))
        End Get
    End Property
    ''' <summary>
    ''' Rebuilds the fields from the XML stored by gSaveCustomer in the client value that bShipping
    ''' selects. Each field comes from the child element with the matching tag constant, and
    ''' msGetText yields an empty string for a missing element, so a stored document lacking a tag
    ''' clears that field. When nothing is stored, moLoadXML returns an empty root, so the string
    ''' fields are emptied while lCustomerID and sCountry keep their values.
    ''' </summary>
    Public Sub gReadCustomer(ByVal oItem As ASPWebShopItem)
        Dim sValue As String, oDOM As XmlDocument, oNode As XmlNode
        Dim oAtt As ASPWebShopAttrib
        oDOM = moLoadXML(oItem, Me.bShipping)
        oNode = oDOM.selectSingleNode("//" & oItem.wfClientValueAddressRoot)
        If Not oNode Is Nothing Then
            sValue = msGetText(oNode, oItem.wfClientValueAddressCustomerID)
            ' CustomerID is only taken when present, so an earlier value survives an empty tag;
            ' CInt raises an error on non-numeric text.
            If sValue <> "" Then Me.lCustomerID = CInt(sValue)
            Me.sCustomerNumber = msGetText(oNode, oItem.wfClientValueAddressCustomerNumber)
            Me.sAddrTitle = msGetText(oNode, oItem.wfClientValueAddressAddrTitle)
            Me.sName1 = msGetText(oNode, oItem.wfClientValueAddressName1)
            Me.sName2 = msGetText(oNode, oItem.wfClientValueAddressName2)
            Me.sStreet = msGetText(oNode, oItem.wfClientValueAddressStreet)
            Me.sStreet2 = msGetText(oNode, oItem.wfClientValueAddressStreet2)
            sValue = msGetText(oNode, oItem.wfClientValueAddressCountry)
            ' An empty country tag keeps the current sCountry, such as one set before reading,
            ' instead of blanking it.
            If sValue <> "" Then Me.sCountry = sValue
            Me.sPostalCode = msGetText(oNode, oItem.wfClientValueAddressPostalCode)
            Me.sCity = msGetText(oNode, oItem.wfClientValueAddressCity)
            Me.sPhoneNr = msGetText(oNode, oItem.wfClientValueAddressPhoneNr)
            Me.sFaxNr = msGetText(oNode, oItem.wfClientValueAddressFaxNr)
            Me.sEmail = msGetText(oNode, oItem.wfClientValueAddressEmail)
            Me.sEmail2 = msGetText(oNode, oItem.wfClientValueAddressEmail2)
            Me.sComment = msGetText(oNode, oItem.wfClientValueAddressComment)
            Me.sPOBox = msGetText(oNode, oItem.wfClientValueAddressPOBox)
            Me.sPOPostalcode = msGetText(oNode, oItem.wfClientValueAddressPOPostalCode)
            Me.sEmailAdresse = msGetText(oNode, oItem.wfClientValueAddressEMailAddress)
            Me.sEmailWebshop = msGetText(oNode, oItem.wfClientValueAddressEMailWebshop)
            Me.sUStID = msGetText(oNode, oItem.wfClientValueAddressUstID)
            Me.lDoubleCheckID = glCInt(msGetText(oNode, oItem.wfClientValueAddressDoubleCheckID))
            ' Add attributes if you are not a B2Blogin
            If Not oItem.bIsB2BLogin Then
                ' The attribute values are stored in the item's shared attribute objects, and this
                ' loop does not test bShipping, so reading either address sets them.
                For Each oAtt In oItem.oShopAttributes(oItem)
                    oAtt.sValue = msGetText(oNode, oItem.wfClientValueAddressAttribute & oAtt.sKey)
                Next
            End If
        Else
            ' Reached only when the loaded document has no address root element; later saves and
            ' checks then treat this object as the main address.
            Me.bShipping = False
        End If
    End Sub
    ''' <summary>
    ''' Fills the fields from the posted form or from storage, reads shop attributes, then checks
    ''' required fields and returns False with sMsg set at the first missing one, so the order of
    ''' checks decides which single message the user sees. It may also call gSaveCustomer, both when
    ''' the duplicate check finds an existing customer and when it marks the address as checked.
    ''' </summary>
    Public Function gbValidateInput(ByVal oItem As ASPWebShopItem) As Boolean
        Dim oAtt As ASPWebShopAttrib, oParam As ASPWebShopFormParam
        Dim alLanguageArray() As String, alMailArray() As String
        Dim sDoubleCheckID As String
        Dim sHit As String = ""
        Dim oDynProp As dorrador.Sys.Tools.DynamicObject
        ' The two label lists differ only in slots 5 and 7: in the SMS shop slot 5 is the PO box
        ' postal code and slot 7 the postal code, elsewhere the reverse; the checks below pick
        ' labels by slot number, so this order matters.
        If oItem.sModulation = oItem.wfModulationSMSShop Then
            alLanguageArray = New String() { _
                    "Das Feld '$1' muss ausgefüllt werden.", _
                    "Anrede", "Name", "Straße", "Land", "Postfach PLZ", "Ort", "PLZ", "UStID", "E-Mail", "Telefon"}
        Else
            alLanguageArray = New String() { _
                    "Das Feld '$1' muss ausgefüllt werden.", _
                    "Anrede", "Name", "Straße", "Land", "PLZ", "Ort", "Postfach PLZ", "UStID", "E-Mail", "Telefon"}
        End If

        ' This must happen before any message is built; every message is slot 0 with $1 replaced
        ' by one later slot, so a missing Name1 gives slot 0 with slot 2 inserted.
        gbTranslateUserLanguageArray(oItem.oClientInfo, alLanguageArray, oItem.sLanguage)
        ' From here until error trapping is switched back on, any runtime error is skipped, so
        ' reading sValue from a missing form parameter leaves the field unchanged instead of
        ' failing.
        On Error Resume Next
        ' In the SMS shop the stored address is loaded first, so posted values overlay it and
        ' fields without a parameter keep their stored values.
        If oItem.sModulation = oItem.wfModulationSMSShop And Not Me.bCreateReadOnly Then
            Call gReadCustomer(oItem)
        End If

        ' The address title parameter serves as the marker that an address form was posted;
        ' without it the fields come from the stored XML.
        oParam = CType(oItem.colFormParameter("cboAddressTitel"), ASPWebShopFormParam)
        If oParam Is Nothing And Not Me.bCreateReadOnly Then
            Call gReadCustomer(oItem)
        Else
            ' oParam is reset before each lookup because, under Resume Next, a failing lookup
            ' would leave the previous parameter in place and its value would land in the wrong
            ' field.
            oParam = Nothing
            ' Lieferadresse gewünscht?
            On Error Resume Next
            ' A missing checkbox gives True for the main address and False for a shipping address;
            ' a posted checkbox gives True for both.
            oParam = CType(oItem.colFormParameter("chkShipping"), ASPWebShopFormParam)
            If oParam Is Nothing Then
                ' check if we have a shipping address from the start
                Me.mbWantShipping = Not Me.bShipping
            Else
                Me.mbWantShipping = True
            End If
            oParam = Nothing
            If Not Me.mbWantShipping Then
                ' A chosen entry in the delivery address list also counts as wanting shipping; an
                ' empty selection does not.
                oParam = CType(oItem.colFormParameter("cboDeliveryAddresses"), ASPWebShopFormParam)
                If Not oParam Is Nothing Then
                    ' Kontrolle ob eine Lieferadresse selektiert wurde
                    If oParam.sValue <> "" Then
                        Me.mbWantShipping = True
                    End If
                End If
                oParam = Nothing
            End If
            ' Alle Werte aus den Parametern in die Kundenadressvariablen schreiben
            oParam = CType(oItem.colFormParameter("cboAddressTitel"), ASPWebShopFormParam)
            ' These fields are read without a Nothing check; a missing parameter raises an error
            ' that is skipped, keeping the old value.
            Me.sAddrTitle = oParam.sValue
            oParam = Nothing
            oParam = CType(oItem.colFormParameter("txtName1"), ASPWebShopFormParam)
            Me.sName1 = oParam.sValue
            oParam = Nothing
            oParam = CType(oItem.colFormParameter("txtName2"), ASPWebShopFormParam)
            Me.sName2 = oParam.sValue
            oParam = Nothing
            oParam = CType(oItem.colFormParameter("txtStreet2"), ASPWebShopFormParam)
            Me.sStreet2 = oParam.sValue
            oParam = Nothing
            ' When no country list is posted, sCountry takes the item's customer country instead
            ' of keeping an older value.
            oParam = CType(oItem.colFormParameter("cboCountries"), ASPWebShopFormParam)
            If oParam Is Nothing Then
                ' Shipping-FormParams haben keine Internationale Modulation
                Me.sCountry = oItem.sCustomerCountry
            Else
                Me.sCountry = oParam.sValue
            End If
            oParam = Nothing
            oParam = CType(oItem.colFormParameter("txtCity"), ASPWebShopFormParam)
            Me.sCity = oParam.sValue
            oParam = Nothing
            oParam = CType(oItem.colFormParameter("txtTel"), ASPWebShopFormParam)
            Me.sPhoneNr = oParam.sValue
            oParam = Nothing
            oParam = CType(oItem.colFormParameter("txtFax"), ASPWebShopFormParam)
            Me.sFaxNr = oParam.sValue
            oParam = Nothing
            oParam = CType(oItem.colFormParameter("txtMail"), ASPWebShopFormParam)
            Me.sEmail = oParam.sValue
            oParam = Nothing
            oParam = CType(oItem.colFormParameter("txtMail2"), ASPWebShopFormParam)
            Me.sEmail2 = oParam.sValue
            oParam = Nothing
            oParam = CType(oItem.colFormParameter("txtMemo"), ASPWebShopFormParam)
            Me.sComment = oParam.sValue
            oParam = Nothing
            oParam = CType(oItem.colFormParameter("txtStreet"), ASPWebShopFormParam)
            ' From here the fields are optional in the form and are overwritten only when their
            ' parameter exists.
            If Not oParam Is Nothing Then Me.sStreet = oParam.sValue
            oParam = Nothing
            oParam = CType(oItem.colFormParameter("txtPostalCode"), ASPWebShopFormParam)
            If Not oParam Is Nothing Then Me.sPostalCode = oParam.sValue
            oParam = Nothing
            oParam = CType(oItem.colFormParameter("txtEUVATNumber"), ASPWebShopFormParam)
            If Not oParam Is Nothing Then
                Me.sUStID = oParam.sValue
            End If
            oParam = Nothing
            oParam = CType(oItem.colFormParameter("txtPOBox"), ASPWebShopFormParam)
            If Not oParam Is Nothing Then Me.sPOBox = oParam.sValue
            oParam = Nothing
            oParam = CType(oItem.colFormParameter("txtPOPostalCode"), ASPWebShopFormParam)
            If Not oParam Is Nothing Then Me.sPOPostalcode = oParam.sValue
            oParam = Nothing
            oParam = CType(oItem.colFormParameter("txtEMailAddress"), ASPWebShopFormParam)
            If Not oParam Is Nothing Then Me.sEmailAdresse = oParam.sValue
            oParam = Nothing
            oParam = CType(oItem.colFormParameter("txtEMailWebshop"), ASPWebShopFormParam)
            If Not oParam Is Nothing Then Me.sEmailWebshop = oParam.sValue
            oParam = Nothing
            oParam = CType(oItem.colFormParameter("txtDoubleCheckID"), ASPWebShopFormParam)
            If Not oParam Is Nothing Then
                ' A posted txtDoubleCheckID carries the duplicate-check state across requests;
                ' without it the value from storage or an earlier call stays.
                Me.lDoubleCheckID = glCInt(oParam.sValue)
            End If

        End If
        oParam = Nothing

        ' get user created attributes
        If Not Me.bShipping Then
            ' Runs on both the form path and the stored path. A boolean attribute is "-1" whenever
            ' Attrib_<key> is posted at all and "0" when it is missing, matching how browsers omit
            ' unchecked checkboxes; other types keep their value when the parameter is absent.
            For Each oAtt In oItem.oShopAttributes(oItem)
                oParam = Nothing

                oParam = CType(oItem.colFormParameter("Attrib_" & oAtt.sKey), ASPWebShopFormParam)
                If Not oParam Is Nothing Then
                    If oAtt.lType = ASPWebShopAttrib.wfEnumAttributeTypes.wfAttributeTypesBoolean Then
                        oAtt.sValue = "-1"
                    Else
                        oAtt.sValue = oParam.sValue
                    End If
                Else
                    If oAtt.lType = ASPWebShopAttrib.wfEnumAttributeTypes.wfAttributeTypesBoolean Then
                        oAtt.sValue = "0"
                    End If
                End If

                oParam = Nothing
            Next
        End If

        ' The result stays True unless a check below fails; each failing check sets sMsg and
        ' leaves at once, so at most one message is produced.
        gbValidateInput = True
        ' comment is not mustbe like name, street,... (but it's only text)
        oParam = Nothing
        ' An empty memo never clears the comment here, and a missing txtMemo raises an error that
        ' is still skipped because trapping is only restored afterwards; on the stored path this
        ' lets a posted memo replace the stored comment.
        oParam = CType(oItem.colFormParameter("txtMemo"), ASPWebShopFormParam)
        If oParam.sValue <> "" Then Me.sComment = oParam.sValue
        oParam = Nothing

        ' shipping is not mustbe like name, street,... (only if you want it)
        On Error GoTo 0
        ' Must-Fields
        If Not Me.bShipping Or (Me.mbWantShipping And Me.bShipping) Then
            ' The main address is always checked, a shipping address only when shipping was
            ' wanted; an unwanted shipping address goes to the wiping branch instead.
            If Me.sName1 = "" Then
                gbValidateInput = False
                Me.sMsg = Replace(alLanguageArray(0), "$1", alLanguageArray(2))
                Exit Function
            End If
            ' A PO box replaces street and postal code as a requirement: with sPOBox filled and
            ' sStreet empty the address passes as long as sPOPostalcode is filled.
            If Me.sPOBox = "" Then
                If Me.sStreet = "" Then
                    gbValidateInput = False
                    Me.sMsg = Replace(alLanguageArray(0), "$1", alLanguageArray(3))
                    Exit Function
                End If
                If Me.sPostalCode = "" Then
                    gbValidateInput = False
                    ' Label for a missing postal code: outside the SMS shop slot 5 gives PLZ; in
                    ' the SMS shop slot 7 gives PLZ when the item's address is read-only,
                    ' otherwise slot 5 gives Postfach PLZ.
                    If (oItem.oAddressInfo.bCreateReadOnly) And (oItem.sModulation = oItem.wfModulationSMSShop) Then
                        Me.sMsg = Replace(alLanguageArray(0), "$1", alLanguageArray(7))
                    Else
                        Me.sMsg = Replace(alLanguageArray(0), "$1", alLanguageArray(5))
                    End If
                    Exit Function
                End If
            Else
                If Me.sPOPostalcode = "" Then
                    gbValidateInput = False
                    ' Slot 7 is Postfach PLZ outside the SMS shop and PLZ inside it.
                    Me.sMsg = Replace(alLanguageArray(0), "$1", alLanguageArray(7))
                    Exit Function
                End If
            End If
            If Me.sCountry = "" Then
                gbValidateInput = False
                Me.sMsg = Replace(alLanguageArray(0), "$1", alLanguageArray(4))
                Exit Function
            End If
            If Me.sCity = "" Then
                gbValidateInput = False
                Me.sMsg = Replace(alLanguageArray(0), "$1", alLanguageArray(6))
                Exit Function
            End If

            ' wenn nach Eingabe einer UstID keine Mwst mehr für DE Kunden berechnet werden soll...
            If Not oItem.bIsB2BLogin And glGetClientValue(oItem.oClientInfo, oItem.wfClientValueChangeTax, 0) = -1 And Not Me.bShipping Then
                ' The VAT ID is required only for a non-B2B main address while the ChangeTax
                ' client value is -1.
                If Me.sUStID = "" Then
                    gbValidateInput = False
                    Me.sMsg = Replace(alLanguageArray(0), "$1", alLanguageArray(8))
                    Exit Function
                End If
            End If

            ' E-mail and phone are required only for a new customer's main address when the shop
            ' property is -1; any one of the three e-mail fields satisfies the e-mail check.
            If oItem.oProp.glGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfEMail, 0, False) = -1 And Me.lCustomerID = 0 And Not Me.bShipping Then
                If Me.sEmail = "" And Me.sEmail2 = "" And Me.sEmailAdresse = "" Then
                    gbValidateInput = False
                    Me.sMsg = Replace(alLanguageArray(0), "$1", alLanguageArray(9))
                    Exit Function
                End If
            End If
            If oItem.oProp.glGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfTel, 0, False) = -1 And Me.lCustomerID = 0 And Not Me.bShipping Then
                If Me.sPhoneNr = "" Then
                    gbValidateInput = False
                    Me.sMsg = Replace(alLanguageArray(0), "$1", alLanguageArray(10))
                    Exit Function
                End If
            End If

            ' The duplicate check runs only while lDoubleCheckID is 0, for a main address with no
            ' customer known on the item or here, when the CRM edition check passes and the
            ' DoubleCheckWebshop general property is -1.
            If Me.lDoubleCheckID = 0 And Not Me.bShipping And oItem.lCustomerID = 0 And Me.lCustomerID = 0 Then
                If gbCheckDBEditions(oItem.oClientInfo, "CRM") Then
                    If glGetGeneralProperty(oItem.oClientInfo, "DoubleCheckWebshop") = -1 Then
                        oDynProp = oItem.oAddressInfo.oGetDynProperties
                        ' gbDoubleCheck receives the address properties under entity 1000, the
                        ' entity number also used for address attribute values, and fills sHit;
                        ' each non-empty piece of the semicolon list is treated as an AddressID,
                        ' so a trailing semicolon is harmless.
                        Call gbDoubleCheck(oItem.oClientInfo, 1000, oDynProp, sHit)
                        alMailArray = Split(sHit, ";")
                        For Each sDoubleCheckID In alMailArray
                            If sDoubleCheckID <> "" Then
                                ' Neue Adresse nicht anlegen!
                                Me.lCustomerID = glGetDBValue(oItem.oClientInfo, "CustomerID", _
                                                              "tdCustomers INNER join tdAddresses on tdCustomers.AddressID = tdAddresses.AddressID", _
                                                              "tdCustomers.AddressID=" & CStr(glCInt(sDoubleCheckID)) & " AND tdCustomers.InActive=0 AND tdAddresses.InActive=0")
                                ' Only an active customer with an active address counts; the first
                                ' match links this address to it, stores its ID as lDoubleCheckID,
                                ' saves and fails validation with the already-registered text, so
                                ' a hit on customer 42 leaves lCustomerID and lDoubleCheckID both
                                ' 42.
                                If Me.lCustomerID <> 0 Then
                                    Me.lDoubleCheckID = Me.lCustomerID
                                    Call gSaveCustomer(oItem)

                                    gbValidateInput = False
                                    Me.sMsg = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfTAlreadyRegistered, 0, True)
                                    Exit Function
                                End If
                            End If

                        Next
                        ' Reached when no piece matched an active customer.
                        Me.lDoubleCheckID = -1      ' flag this address as done... so doublecheckwebshop is not raised again!
                        Call gSaveCustomer(oItem)   ' save lDoubleCheckID & eventually shipping address
                    End If
                End If
            Else
                ' A positive value is a customer found on an earlier call; since lCustomerID is
                ' then non-zero, a later call that keeps this state lands here, marks the check
                ' done and passes, so the user can continue after the already-registered message.
                If Me.lDoubleCheckID > 0 Then
                    Me.lDoubleCheckID = -1      ' flag this address as done... so doublecheckwebshop is not raised again!
                    Call gSaveCustomer(oItem)   ' save lDoubleCheckID & eventually shipping address
                End If
            End If
        Else
            ' An unwanted shipping address is wiped in memory and its stored client value is
            ' cleared, and validation returns True; lDoubleCheckID, lDeliveryAddressID and
            ' sComment are left as they are.
            If Me.bShipping Then
                Me.lCustomerID = 0
                Me.sAddrTitle = ""
                Me.sName1 = ""
                Me.sName2 = ""
                Me.sStreet = ""
                Me.sStreet2 = ""
                Me.sCountry = ""
                Me.sPostalCode = ""
                Me.sCity = ""
                Me.sPhoneNr = ""
                Me.sFaxNr = ""
                Me.sEmail = ""
                Me.sEmail2 = ""
                Me.sMsg = ""
                Me.sPOBox = ""
                Me.sPOPostalcode = ""
                Me.sEmailAdresse = ""
                Me.sEmailWebshop = ""
                Me.sUStID = ""
                Call gbClearClientValue(oItem.oClientInfo, oItem.wfClientValueAddressShipping)
            End If
        End If
    End Function
    ''' <summary>
    ''' Writes the fields and attributes into a new XML document and stores it in the main or
    ''' shipping client value, replacing the whole previous content. For the main address it then
    ''' copies the tax settings of the country's default customer onto the item. gReadCustomer reads
    ''' the same tags back.
    ''' </summary>
    Public Sub gSaveCustomer(ByVal oItem As ASPWebShopItem)
        Dim oDOM As XmlDocument, oAtt As ASPWebShopAttrib
        Dim lCountryCustomerID As Integer, rsCustomer As Recordset
        oDOM = moGetNewXML(oItem)
        Call mAddNode(oItem, oDOM, oItem.wfClientValueAddressCustomerID, CStr(Me.lCustomerID))
        Call mAddNode(oItem, oDOM, oItem.wfClientValueAddressCustomerNumber, Me.sCustomerNumber)
        Call mAddNode(oItem, oDOM, oItem.wfClientValueAddressAddrTitle, Me.sAddrTitle)
        Call mAddNode(oItem, oDOM, oItem.wfClientValueAddressName1, Me.sName1)
        Call mAddNode(oItem, oDOM, oItem.wfClientValueAddressName2, Me.sName2)
        Call mAddNode(oItem, oDOM, oItem.wfClientValueAddressStreet, Me.sStreet)
        Call mAddNode(oItem, oDOM, oItem.wfClientValueAddressStreet2, Me.sStreet2)
        Call mAddNode(oItem, oDOM, oItem.wfClientValueAddressCountry, Me.sCountry)
        Call mAddNode(oItem, oDOM, oItem.wfClientValueAddressPostalCode, Me.sPostalCode)
        Call mAddNode(oItem, oDOM, oItem.wfClientValueAddressCity, Me.sCity)
        Call mAddNode(oItem, oDOM, oItem.wfClientValueAddressPhoneNr, Me.sPhoneNr)
        Call mAddNode(oItem, oDOM, oItem.wfClientValueAddressFaxNr, Me.sFaxNr)
        Call mAddNode(oItem, oDOM, oItem.wfClientValueAddressEmail2, Me.sEmail2)
        Call mAddNode(oItem, oDOM, oItem.wfClientValueAddressComment, Me.sComment)
        Call mAddNode(oItem, oDOM, oItem.wfClientValueAddressPOBox, Me.sPOBox)
        Call mAddNode(oItem, oDOM, oItem.wfClientValueAddressPOPostalCode, Me.sPOPostalcode)
        Call mAddNode(oItem, oDOM, oItem.wfClientValueAddressEMailAddress, Me.sEmailAdresse)
        Call mAddNode(oItem, oDOM, oItem.wfClientValueAddressEMailWebshop, Me.sEmailWebshop)
        Call mAddNode(oItem, oDOM, oItem.wfClientValueAddressUstID, Me.sUStID)
        ' Storing lDoubleCheckID keeps the duplicate-check state, so a later gReadCustomer sees -1
        ' and the check is not repeated.
        Call mAddNode(oItem, oDOM, oItem.wfClientValueAddressDoubleCheckID, CStr(Me.lDoubleCheckID))

        ' for the old webshop we have a requirement to keep the customer webEmail is the copy of EMail when the customer enters a login
        ' for this reason we could not keep follow this new role by the systems
        If Me.sEmailAdresse = "" And Me.sEmailWebshop = "" Then
            ' The single Email tag is filled by priority: webshop login e-mail first, then
            ' sEmailAdresse, then sEmail; with sEmailAdresse set and sEmailWebshop empty,
            ' sEmailAdresse is stored and gReadCustomer later puts it into sEmail.
            Call mAddNode(oItem, oDOM, oItem.wfClientValueAddressEmail, Me.sEmail)
        Else
            If Me.sEmailWebshop = "" Then
                Call mAddNode(oItem, oDOM, oItem.wfClientValueAddressEmail, Me.sEmailAdresse)
            Else
                Call mAddNode(oItem, oDOM, oItem.wfClientValueAddressEmail, Me.sEmailWebshop)
            End If
        End If

        ' loop through the list of attributes
        For Each oAtt In oItem.oShopAttributes(oItem)
            ' Values come from the item's shared attribute objects, so a shipping save stores the
            ' same attribute values as the main address holds at that moment.
            Call mAddNode(oItem, oDOM, oItem.wfClientValueAddressAttribute & oAtt.sKey, oAtt.sValue)
        Next

        ' mSaveDOM picks the client value by bShipping, the same switch moLoadXML uses when
        ' reading.
        Call mSaveDOM(oItem, oDOM, Me.bShipping)

        If Not Me.bShipping Then
            ' Neue Abfrage im Land ob für dieses Land ein Anonymer Kunde hinterlegt ist und dann Kunden Daten kopieren
            lCountryCustomerID = glGetDBValue(oItem.oClientInfo, "DefaultCustomer", _
                                                "tdCountries", _
                                                "CountryID=" & gsStr2Sql(Me.sCountry))
            ' A country without a default customer (0) leaves the item's tax settings untouched.
            If lCountryCustomerID <> 0 Then
                rsCustomer = grsGetDBRecordset(oItem.oClientInfo, _
                                               "Taxation,TaxEUCountry,PriceType", _
                                               "tdCustomers", "CustomerID=" & CStr(lCountryCustomerID))
                If Not rsCustomer.EOF Then
                    oItem.lCustomerTax = rsCustomer.Fields("Taxation").lValue
                    ' Taxation 2 and 3 are normalised by the VAT ID: 3 with a VAT ID becomes 2, 2
                    ' without one becomes 3, and any other code such as 1 is copied unchanged;
                    ' gbUpdateCustomer applies the same 2/3 rule to the customer row.
                    If oItem.lCustomerTax = 2 Or oItem.lCustomerTax = 3 Then
                        If Me.sUStID <> "" Then
                            oItem.lCustomerTax = 2
                        Else
                            oItem.lCustomerTax = 3
                        End If
                    End If
                    oItem.sCustomerTaxEUCountry = rsCustomer.Fields("TaxEUCountry").sValue
                    ' PriceType is inverted into bNet, and all three values are also written to
                    ' client values so later requests see them.
                    oItem.bNet = Not rsCustomer.Fields("PriceType").bValue
                    Call gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueTax, oItem.lCustomerTax)
                    Call gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueTaxEUCountry, oItem.sCustomerTaxEUCountry)
                    Call gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueTaxPriceType, _
                                            glCInt(oItem.bNet))
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Loads an existing customer by sCustomerNumber and, unless bCheckPostalCode is False, accepts
    ''' it only when sPostalCode equals the stored postal code. On success the fields, attributes
    ''' and the item's customer country are filled and open webshop log rows are linked to the
    ''' customer; on failure only sMsg is set.
    ''' </summary>
    Public Sub gGetCustomer(ByVal oItem As ASPWebShopItem, Optional ByVal bCheckPostalCode As Boolean = True)
        Dim rsCustomer As Recordset, rsAddress As Recordset, oField As Field
        Dim oAtt As ASPWebShopAttrib, sFieldName As String, sSQL As String
        ' Mail prefers the webshop e-mail over the address e-mail via ISNULL; the left join keeps
        ' customers without a webshop row, whose WebEMail is then NULL.
        rsCustomer = grsGetDBRecordset(oItem.oClientInfo, "ISNULL(WebEMail, EMail) as Mail," & _
                                    "c.CustomerID as CustomerID," & _
                                    "c.AddressID as AddressID," & _
                                    "AddrTitle," & _
                                    "Name1,Name2,Street," & _
                                    "Street2,Country," & _
                                    "PostalCode,City," & _
                                    "PhoneNr,FaxNr," & _
                                    "POBox,POPostalCode," & _
                                    "EMail as EMailAddress,WebEMail as EMailWebshop,EUVATNumber", _
                                    "tdAddresses as a, " & _
                                    " tdCustomers as c left join tdWebshopCustomers as wc " & _
                                    " on c.customerID = wc.customerID", _
                                    "a.AddressID = c.AddressID " & _
                                    " AND CustomerNumber=" & gsStr2Sql(Me.sCustomerNumber))
        If Not rsCustomer.EOF Then
            ' Only the first returned row is used; on a mismatch the fields keep their previous
            ' values.
            If Me.sPostalCode = rsCustomer.Fields("PostalCode").sValue Or _
                        Not bCheckPostalCode Then
                Me.lCustomerID = CInt(rsCustomer.Fields("CustomerID").Value)
                Me.sAddrTitle = rsCustomer.Fields("AddrTitle").sValue
                Me.sName1 = rsCustomer.Fields("Name1").sValue
                Me.sName2 = rsCustomer.Fields("Name2").sValue
                Me.sStreet = rsCustomer.Fields("Street").sValue
                Me.sStreet2 = rsCustomer.Fields("Street2").sValue
                Me.sCountry = rsCustomer.Fields("Country").sValue
                Me.sPostalCode = rsCustomer.Fields("PostalCode").sValue
                Me.sCity = rsCustomer.Fields("City").sValue
                Me.sPhoneNr = rsCustomer.Fields("PhoneNr").sValue
                Me.sFaxNr = rsCustomer.Fields("FaxNr").sValue
                Me.sEmail = rsCustomer.Fields("Mail").sValue
                Me.sMsg = ""
                Me.sPOBox = rsCustomer.Fields("POBox").sValue
                Me.sPOPostalcode = rsCustomer.Fields("POPostalcode").sValue
                Me.sEmailAdresse = rsCustomer.Fields("EMailAddress").sValue
                Me.sEmailWebshop = rsCustomer.Fields("EMailWebshop").sValue
                Me.sUStID = rsCustomer.Fields("EUVATNumber").sValue
                oItem.sCustomerCountry = Me.sCountry
                ' Attribute values live in tdAttributeValues under entity 1000 with the AddressID
                ' as record, one column per attribute.
                rsAddress = grsGetDBRecordset(oItem.oClientInfo, "*", "tdAttributeValues", _
                                                "EntityID=1000 AND RecordID=" & rsCustomer.Fields("AddressID").Value)
                If Not rsAddress.EOF Then
                    For Each oField In rsAddress.Fields
                        ' Column names are lowercased and the five-letter attr_ prefix removed, so
                        ' a column ATTR_Color is looked up under the key color.
                        sFieldName = LCase(oField.Name)
                        If Left(sFieldName, 5) = "attr_" Then
                            sFieldName = Mid(sFieldName, 6)
                            oAtt = Nothing
                            ' Error trapping is enabled only around the lookup, so a column
                            ' without a matching shop attribute leaves oAtt Nothing and is
                            ' skipped.
                            On Error Resume Next
                            oAtt = CType(oItem.oShopAttributes(oItem)(sFieldName), ASPWebShopAttrib)
                            On Error GoTo 0
                            If Not oAtt Is Nothing Then
                                oAtt.sValue = CStr(oField.Value)
                            End If
                        End If
                    Next
                End If
                ' Update eventuel noch nicht geschehene Logzeile des Webshop Kunden (ohne Kundennummer)
                sSQL = "Update tsWebshopLog" & _
                            " set CustomerID=$1$ Where ClientID = $2$ and CustomerID= 0"
                ' Every log row of this client that still has CustomerID 0 is linked to this
                ' customer.
                sSQL = Replace(sSQL, "$1$", gsCStr(Me.lCustomerID))
                sSQL = Replace(sSQL, "$2$", gsStr2Sql(oItem.oClientInfo.sClientID))
                Call glDBExecute(oItem.oClientInfo, sSQL)
            Else
                Me.sMsg = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfTPostalCodeWrong, 0, True)
            End If
        Else
            Me.sMsg = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfTNoCustomer, 0, True)
        End If
    End Sub
    ''' <summary>
    ''' Loads the address fields for lDeliveryAddressID from tdAddresses and makes its country the
    ''' item's customer country. sEmail, lCustomerID and attributes are not changed, and if no row
    ''' exists nothing changes, sMsg included.
    ''' </summary>
    Public Sub gGetDeliveryAddress(ByVal oItem As ASPWebShopItem)
        Dim rsAddress As Recordset
        rsAddress = grsGetDBRecordset(oItem.oClientInfo, "EMail" & " as Mail," & _
                                    "AddressID,AddrTitle," & _
                                    "Name1,Name2,Street," & _
                                    "Street2,Country," & _
                                    "PostalCode," & _
                                    "City,PhoneNr," & _
                                    "FaxNr," & "POBox" & "," & "POPostalCode", _
                                    "tdAddresses as a ", "a.AddressID =" & CStr(Me.lDeliveryAddressID))
        If Not rsAddress.EOF Then
            Me.sAddrTitle = rsAddress.Fields("AddrTitle").sValue
            Me.sName1 = rsAddress.Fields("Name1").sValue
            Me.sName2 = rsAddress.Fields("Name2").sValue
            Me.sStreet = rsAddress.Fields("Street").sValue
            Me.sStreet2 = rsAddress.Fields("Street2").sValue
            Me.sCountry = rsAddress.Fields("Country").sValue
            Me.sPostalCode = rsAddress.Fields("PostalCode").sValue

            Me.sCity = rsAddress.Fields("City").sValue
            Me.sPhoneNr = rsAddress.Fields("PhoneNr").sValue
            Me.sFaxNr = rsAddress.Fields("FaxNr").sValue
            Me.sMsg = ""
            Me.sPOBox = rsAddress.Fields("POBox").sValue
            Me.sPOPostalcode = rsAddress.Fields("POPostalcode").sValue
            oItem.sCustomerCountry = Me.sCountry
        End If
    End Sub
    ''' <summary>
    ''' Writes the fields into the existing address and customer rows given by their IDs, assigns a
    ''' new customer number and address number from the webshop templates, saves the shop attributes
    ''' for the address and loads the customer's representative into the item. Every text is cut
    ''' with Left to a fixed length before quoting, so longer input is shortened rather than
    ''' rejected.
    ''' </summary>
    Public Function gbUpdateCustomer(ByVal oItem As ASPWebShopItem, ByVal lNewAddressID As Integer, _
                                        ByVal lNewCustomerID As Integer) As Boolean
        Dim sSQL As String, sAddressNumber As String
        Dim sBaseNumberFormat As String, oAtt As ASPWebShopAttrib
        sSQL = "UPDATE tdAddresses Set "
        sSQL = sSQL & "AddrTitle=" & gsStr2Sql(Left(Me.sAddrTitle, 10))
        sSQL = sSQL & ",Name1=" & gsStr2Sql(Left(Me.sName1, 50))
        sSQL = sSQL & ",Name2=" & gsStr2Sql(Left(Me.sName2, 50))
        sSQL = sSQL & ",Street=" & gsStr2Sql(Left(Me.sStreet, 50))
        sSQL = sSQL & ",Street2=" & gsStr2Sql(Left(Me.sStreet2, 50))
        sSQL = sSQL & ",Country=" & gsStr2Sql(Left(Me.sCountry, 5))
        sSQL = sSQL & ",PostalCode=" & gsStr2Sql(Left(Me.sPostalCode, 10))
        sSQL = sSQL & ",City=" & gsStr2Sql(Left(Me.sCity, 50))
        sSQL = sSQL & ",PhoneNr=" & gsStr2Sql(Left(Me.sPhoneNr, 30))
        sSQL = sSQL & ",FaxNr=" & gsStr2Sql(Left(Me.sFaxNr, 30))
        sSQL = sSQL & ",Email=" & gsStr2Sql(Left(Me.sEmail, 50))
        ' The match code joins Name1 and City with a comma and is cut to 50 characters, so Name1
        ' Shop and City Berlin give "Shop, Berlin".
        sSQL = sSQL & ",Matchcode=" & gsStr2Sql(Left(Me.sName1 & ", " & Me.sCity, 50))
        sSQL = sSQL & " WHERE AddressID=" & CStr(lNewAddressID)
        Call glDBExecute(oItem.oClientInfo, sSQL)
        ' The customer number is generated before the customer update because that update writes
        ' it; it is also kept in sCustomerNumber.
        sBaseNumberFormat = gsGetGeneralProperty(oItem.oClientInfo, _
                            "Template_WebshopCustomerNumber", "*")
        Me.sCustomerNumber = gsFormatBaseNumberNew(oItem.oClientInfo, sBaseNumberFormat, "Customers")
        sSQL = "UPDATE tdCustomers Set "
        sSQL = sSQL & "CustomerNumber=" & gsStr2Sql(Me.sCustomerNumber)
        sSQL = sSQL & ",EUVATNumber=" & gsStr2Sql(Left(Me.sUStID, 15))
        ' Taxation is set only for countries listed in tdTaxEUCountries, 2 with a VAT ID and 3
        ' without; for any other country the existing Taxation stays.
        If gbDBExists(oItem.oClientInfo, "CountryID", "tdTaxEUCountries", _
                    "CountryID=" & gsStr2Sql(Me.sCountry)) Then
            ' Wenn ein Eintrag in der tbl_TaxEuCoutries existiert, Prüfen ob die Eingabe der UStID erfolgte
            If Me.sUStID <> "" Then
                sSQL = sSQL & ",Taxation=2"
            Else
                sSQL = sSQL & ",Taxation=3"
            End If
        End If
        sSQL = sSQL & " WHERE CustomerID=" & CStr(lNewCustomerID)
        Call glDBExecute(oItem.oClientInfo, sSQL)

        ' The address number is generated after the customer update and written by a separate
        ' update of the same address row.
        sBaseNumberFormat = gsGetGeneralProperty(oItem.oClientInfo, _
                            "Template_WebshopAddressNumber", "*")
        sAddressNumber = gsFormatBaseNumberNew(oItem.oClientInfo, sBaseNumberFormat, _
                        "Addresses")
        sSQL = "UPDATE tdAddresses Set "
        sSQL = sSQL & "AddressNumber=" & gsStr2Sql(sAddressNumber)
        sSQL = sSQL & " WHERE AddressID=" & CStr(lNewAddressID)
        Call glDBExecute(oItem.oClientInfo, sSQL)

        ' Attributes are saved under entity 1000 for this address, the same place gGetCustomer
        ' reads them from.
        For Each oAtt In oItem.oShopAttributes(oItem)
            Call gbSetAttributeValue(oItem.oClientInfo, 1000, lNewAddressID, oAtt.sKey, oAtt.sValue)
        Next

        ' The item takes over the representative stored on the updated customer row.
        oItem.lRepresentativeID = glGetDBValue(oItem.oClientInfo, _
                     "Representative", "tdCustomers", _
                        "CustomerID=" & CStr(lNewCustomerID))
    End Function
    ''' <summary>
    ''' Builds a new object on every read with the address fields under tdAddresses column names;
    ''' gbValidateInput passes it to gbDoubleCheck. Email2, the customer fields and attributes are
    ''' not included.
    ''' </summary>
    Public ReadOnly Property oGetDynProperties() As dorrador.Sys.Tools.DynamicObject
        Get
            oGetDynProperties = New dorrador.Sys.Tools.DynamicObject
            oGetDynProperties.Prop("AddrTitle") = Me.sAddrTitle
            oGetDynProperties.Prop("Name1") = Me.sName1
            oGetDynProperties.Prop("Name2") = Me.sName2
            oGetDynProperties.Prop("Street") = Me.sStreet
            oGetDynProperties.Prop("Street2") = Me.sStreet2
            oGetDynProperties.Prop("Country") = Me.sCountry
            oGetDynProperties.Prop("PostalCode") = Me.sPostalCode
            oGetDynProperties.Prop("City") = Me.sCity
            oGetDynProperties.Prop("PhoneNr") = Me.sPhoneNr
            oGetDynProperties.Prop("FaxNr") = Me.sFaxNr
            oGetDynProperties.Prop("Email") = Me.sEmail
            oGetDynProperties.Prop("POBox") = Me.sPOBox
            oGetDynProperties.Prop("POPostalCode") = Me.sPOPostalcode

        End Get
    End Property
    ''' <summary>
    ''' Looks up sTag relative to oNode and returns its text, or an empty string when the element is
    ''' missing, so callers cannot tell a missing element from an empty one.
    ''' </summary>
    Private Function msGetText(ByVal oNode As XmlNode, ByVal sTag As String) As String
        Dim oTag As XmlNode
        msGetText = ""
        oTag = oNode.selectSingleNode(sTag)
        If Not oTag Is Nothing Then
            msGetText = oTag.text
        End If
        oTag = Nothing
    End Function
    ''' <summary>
    ''' Creates a document holding only the empty address root, the element gReadCustomer searches
    ''' for and mAddNode appends to.
    ''' </summary>
    Private Function moGetNewXML(ByVal oItem As ASPWebShopItem) As XmlDocument
        moGetNewXML = New XmlDocument
        moGetNewXML.loadXML("<" & oItem.wfClientValueAddressRoot & _
                            "></" & oItem.wfClientValueAddressRoot & ">")
    End Function
    ''' <summary>
    ''' Returns the stored main or shipping address as a document, or an empty root when nothing is
    ''' stored, so callers always receive a document.
    ''' </summary>
    Private Function moLoadXML(ByVal oItem As ASPWebShopItem, _
                        ByVal bShippingAddress As Boolean) As XmlDocument
        Dim oDOM As XmlDocument, sText As String
        oDOM = New XmlDocument
        If bShippingAddress Then
            sText = CStr(gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValueAddressShipping, ""))
        Else
            sText = CStr(gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValueAddress, ""))
        End If
        If sText <> "" Then
            ' Inhalt als DOM laden
            oDOM.loadXML(sText)
            moLoadXML = oDOM
            oDOM = Nothing
        Else
            ' DOM mit Root-Element anlegen
            moLoadXML = moGetNewXML(oItem)
        End If
    End Function
    ''' <summary>
    ''' Stores the serialised document in the same client value that moLoadXML reads for this
    ''' bShipping, replacing the previous content.
    ''' </summary>
    Private Sub mSaveDOM(ByVal oItem As ASPWebShopItem, _
                        ByVal oXML As XmlDocument, _
                        ByVal bShipping As Boolean)
        ' XML-String anhand Order-ID in Session-Variable speichern
        If bShipping Then
            gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueAddressShipping, oXML.xml)
        Else
            gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueAddress, oXML.xml)
        End If
    End Sub
    ''' <summary>
    ''' Appends a new child element with the value as text under the root; it never replaces an
    ''' existing tag, so each document is built from an empty root, as gSaveCustomer does.
    ''' </summary>
    Private Sub mAddNode(ByVal oItem As ASPWebShopItem, _
                        ByVal oXML As XmlDocument, _
                        ByVal sTag As String, _
                        ByVal sValue As String)
        Dim oRoot As XmlNode, oNode As XmlNode
        oRoot = oXML.selectSingleNode("//" & oItem.wfClientValueAddressRoot)
        oNode = oXML.createElement(sTag)
        oNode.text = sValue
        oRoot.appendChild(oNode)
    End Sub

End Class
