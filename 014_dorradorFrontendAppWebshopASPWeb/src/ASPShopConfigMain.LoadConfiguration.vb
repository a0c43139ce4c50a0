' Builds a shop's settings into XML sections, each holding one child element per dialog control.
' Every mbGet method takes the same document, a root node and the shop item. Each appends one
' named section to the root, with a single DlgParams child, and fills DlgParams with elements
' named after controls (txt, chk and cbo prefixes). Most element text comes from the shop item's
' property store through oProp.gsGetProperty. Other values come from database lookups or from the
' pay-condition, shipment, attribute, memo and image helpers. The methods share only the document
' they are given, so the order in which they are called decides only the order of sections under
' the root.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data

Imports dorrador.BasicAccounting
Imports dorrador.SalesPrices
Imports dorrador.Sys.Xml
Imports dorrador.BasicLogistics.UnitLib
Imports dorrador.LanguageTools
Imports dorrador.Attributes
Imports dorrador.IPayment
Imports dorrador.IWebshopModulation
Partial Public Class ASPShopConfigMain

    ''' <summary>
    ''' Writes the general shop settings into a Configuration section. oNode is reused: first for
    ''' the section itself, then for each control element. The section stays reachable through oRoot
    ''' and oDlgParamsNode after oNode is reassigned.
    ''' </summary>
    Private Function mbGetConfiguration(ByVal oXML As dorrador.Sys.Xml.XmlDocument, ByVal oRoot As dorrador.Sys.Xml.XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean

        Dim oNode As XmlNode
        Dim oDlgParamsNode As XmlNode

        Dim sCurrCode As String
        Dim sListID As String


        ' The section is attached to the root before it is filled, so later appends to DlgParams
        ' land directly in the caller's document.
        oNode = oXML.createElement("Configuration")
        oRoot.appendChild(oNode)

        oDlgParamsNode = oXML.createElement("DlgParams")
        oNode.appendChild(oDlgParamsNode)

        'Preisliste
        oNode = oXML.createElement("cboPositionType")
        ' The stored price list ID is read as text. It is used both as part of the dialog value
        ' and, unquoted, inside the WHERE clause of the currency lookup below.
        sListID = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.PriceListID)
        ' An empty ID becomes "0" so the condition reads "PriceListID=0" rather than an incomplete
        ' "PriceListID=".
        If sListID = "" Then
            sListID = "0"
        End If
        ' DB Feld sListID --> "PriceListID"
        sCurrCode = dorrador.Sys.Data.DataMethods.gsGetDBValue(oShopItem.oClientInfo, "CurrUnit", "tdPriceLists", "PriceListID=" & sListID, "", PublicEnums.wfEnumDataSources.wfDataSourceData)


        ' The combo value packs two fields separated by a semicolon. For example, list 3 gives
        ' "3;" followed by that list's CurrUnit value. A reader of this element must split on ";"
        ' to get the ID back.
        oNode.text = sListID & ";" & sCurrCode
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        'Shipments net
        oNode = oXML.createElement("chkShipmentNet")
        ' From here on, most elements copy one shop property unchanged as text. No conversion or
        ' defaulting happens unless a step says otherwise.
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShipmentsNetprices)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        'Shipment 1
        oNode = oXML.createElement("txtShippingDesc")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShippingDesc)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        ' The base price and the four numbered prices are written as five separate elements, each
        ' with its own property ID. The same holds for the limit elements below.
        oNode = oXML.createElement("txtShippingPrice")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShipmentPrice)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        oNode = oXML.createElement("txtShippingPrice1")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShipmentPrice1)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        oNode = oXML.createElement("txtShippingPrice2")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShipmentPrice2)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        oNode = oXML.createElement("txtShippingPrice3")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShipmentPrice3)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        oNode = oXML.createElement("txtShippingPrice4")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShipmentPrice4)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing


        oNode = oXML.createElement("txtShippingLimit")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShipmentLimit)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        oNode = oXML.createElement("txtShippingLimit1")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShipmentLimit1)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        oNode = oXML.createElement("txtShippingLimit2")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShipmentLimit2)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        oNode = oXML.createElement("txtShippingLimit3")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShipmentLimit3)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        oNode = oXML.createElement("txtShippingLimit4")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShipmentLimit4)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        ''EMail
        oNode = oXML.createElement("txtEMail")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.MailRecipient)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        ''EMail From
        oNode = oXML.createElement("txtEMailFrom")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.MailRecipientFrom)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        ''Shop Description
        oNode = oXML.createElement("txtShopDescription")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShopDescription)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        ''Shop Name
        oNode = oXML.createElement("txtShopName")
        ' The shop name comes from the ASPWebShopConfig helper rather than the property store.
        oNode.text = ASPWebShopConfig.gsGetShopName(oShopItem)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        ''xmlShop online
        oNode = oXML.createElement("chkOnline")
        ' The online flag is read through ASPWebShopConfig as a number, and gsCStr turns it into
        ' element text.
        oNode.text = gsCStr(ASPWebShopConfig.glGetShopOnline(oShopItem))
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        ''Alternate Currency
        oNode = oXML.createElement("cboAlternateCurrency")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShopAlternateCurrency)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        ''Tax Change
        oNode = oXML.createElement("chkChangeTax")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShopChangeTax)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        ''OrderType
        oNode = oXML.createElement("cboOrderType")
        ' An empty stored order type is replaced by "7" so the combo always gets a value. A
        ' non-empty one is read a second time and copied as is.
        If oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShopOrderType) = "" Then
            oNode.text = "7"
        Else
            oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShopOrderType)
        End If

        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        ''OrderType Payment
        oNode = oXML.createElement("cboOrderTypePayment")
        ' The payment order type follows the same rule: empty becomes "7", anything else is
        ' copied.
        If oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShopOrderTypePayment) = "" Then
            oNode.text = "7"
        Else
            oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShopOrderTypePayment)
        End If

        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        ''EMail full
        oNode = oXML.createElement("chkCompleteEMail")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.CompleteEMail)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        ''Advertism ID
        oNode = oXML.createElement("txtAffility")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.AffilityID)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        ''Show Border
        oNode = oXML.createElement("chkShowBorder")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.AutoChangeBorder)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        ''create B2BLogin
        oNode = oXML.createElement("chkCreateB2BLogin")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.CreateB2BLogin)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        ''EMail mandatory
        oNode = oXML.createElement("chkEMailMandetory")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShopEMailMandetory)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        ''Phone mandatory
        oNode = oXML.createElement("chkPhoneMandetory")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShopPhoneMandetory)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        ''Pdf via Email
        oNode = oXML.createElement("chkMailWithLink")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.pdfViaEmail)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        ''create Contact
        oNode = oXML.createElement("chkCreateContact")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShopCreateContact)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        ''Contact Type
        oNode = oXML.createElement("cboContactType")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShopContactType)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        ''Contact Topic
        oNode = oXML.createElement("cboContactTopic")
        ' This property uses the wf-prefixed enum member rather than a short name. It is still a
        ' single property read like its neighbours.
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesCreateContactTopic)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        ''Contact Result
        oNode = oXML.createElement("cboContactResult")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShopContactResult)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing


        ''Shipping Calculation Type
        oNode = oXML.createElement("cboShippingCalculationType")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShippingCalculationType)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing

        ''Min Order Sum
        oNode = oXML.createElement("txtMinOrderSum")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.MinOrderSum)
        oDlgParamsNode.appendChild(oNode)

        oNode = Nothing


        ' The result is always True. No step here reports failure through the return value.
        Return True

    End Function

    ''' <summary>
    ''' Writes the Payment section. Enabled pay conditions become checkbox elements, followed by
    ''' PayPal and IPayment account fields.
    ''' </summary>
    Private Function mbGetPayment(ByVal oXML As dorrador.Sys.Xml.XmlDocument, ByVal oRoot As dorrador.Sys.Xml.XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean

        Dim lIndex As Integer
        Dim oNode As XmlNode
        Dim oDlgParamsNode As XmlNode
        Dim sCondition As String
        Dim sOptions() As String

        oNode = oXML.createElement("Payment")
        oRoot.appendChild(oNode)

        oDlgParamsNode = oXML.createElement("DlgParams")
        oNode.appendChild(oDlgParamsNode)

        ' The condition helper returns the enabled options as one semicolon-separated string.
        ' Split breaks it into the suffixes used for element names.
        sCondition = ASPWebShopPayCondition.gsGetCondition(oShopItem)
        sOptions = Split(sCondition, ";")

        ' Each option becomes its own element named "chkCondition" plus the option text, with "-1"
        ' (the VB value of True) marking it checked. For example, "1;4" yields chkCondition1 and
        ' chkCondition4. Options not in the string get no element at all.
        For lIndex = 0 To UBound(sOptions)
            oNode = oXML.createElement("chkCondition" & sOptions(lIndex))
            oNode.text = "-1"
            oDlgParamsNode.appendChild(oNode)
            oNode = Nothing
        Next

        ' Unlike the loop, these account fields do not reset oNode to Nothing. Each is simply
        ' reassigned by the next createElement.
        oNode = oXML.createElement("txtPayPalEMail")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShopPayPalEMail)
        oDlgParamsNode.appendChild(oNode)

        oNode = oXML.createElement("cboPayPalCurrency")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShopPayPalCurrency)
        oDlgParamsNode.appendChild(oNode)

        oNode = oXML.createElement("txtIPaymentAccountID")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.IPaymentAccountID)
        oDlgParamsNode.appendChild(oNode)

        oNode = oXML.createElement("txtIPaymentUserID")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.IPaymentUserID)
        oDlgParamsNode.appendChild(oNode)

        oNode = oXML.createElement("txtIPaymentPwd")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.IPaymentPwd)
        oDlgParamsNode.appendChild(oNode)

        Return True

    End Function

    ''' <summary>
    ''' Writes the Shipment section, using the same split-and-mark pattern as the payment
    ''' conditions. Names are formed as "chkShipment" plus each option from the shipment helper's
    ''' semicolon list.
    ''' </summary>
    Private Function mbGetShipment(ByVal oXML As dorrador.Sys.Xml.XmlDocument, ByVal oRoot As dorrador.Sys.Xml.XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean

        Dim lIndex As Integer
        Dim oNode As XmlNode
        Dim oDlgParamsNode As XmlNode
        Dim sCondition As String
        Dim sOptions() As String

        oNode = oXML.createElement("Shipment")
        oRoot.appendChild(oNode)

        oDlgParamsNode = oXML.createElement("DlgParams")
        oNode.appendChild(oDlgParamsNode)

        sCondition = ASPWebshopShipment.gsGetShipment(oShopItem)
        sOptions = Split(sCondition, ";")

        ' Every listed shipment option gets "-1". This section carries no other elements.
        For lIndex = 0 To UBound(sOptions)
            oNode = oXML.createElement("chkShipment" & sOptions(lIndex))
            oNode.text = "-1"
            oDlgParamsNode.appendChild(oNode)
            oNode = Nothing
        Next

        Return True

    End Function

    ''' <summary>
    ''' Writes the OrderAttributes section. Each semicolon-separated entry from the attribute helper
    ''' becomes an element "chkOrderAttribute" plus the entry, set to "-1".
    ''' </summary>
    Private Function mbGetOrderAttributes(ByVal oXML As dorrador.Sys.Xml.XmlDocument, ByVal oRoot As dorrador.Sys.Xml.XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean

        Dim lIndex As Integer
        Dim oNode As XmlNode
        Dim oDlgParamsNode As XmlNode
        Dim sCondition As String
        Dim sOptions() As String


        oNode = oXML.createElement("OrderAttributes")
        oRoot.appendChild(oNode)

        oDlgParamsNode = oXML.createElement("DlgParams")
        oNode.appendChild(oDlgParamsNode)


        sCondition = ASPWebShopAttributes.gsGetOrderAttributes(oShopItem)
        sOptions = Split(sCondition, ";")

        For lIndex = 0 To UBound(sOptions)
            oNode = oXML.createElement("chkOrderAttribute" & sOptions(lIndex))
            oNode.text = "-1"
            oDlgParamsNode.appendChild(oNode)
            oNode = Nothing
        Next

        Return True

    End Function

    ''' <summary>
    ''' Writes one text element per tax class found in tdTaxProducts. The property read for each
    ''' class is derived from its TaxID, so the set of elements follows the table contents rather
    ''' than a fixed list.
    ''' </summary>
    Private Function mbGetTaxClass(ByVal oXML As dorrador.Sys.Xml.XmlDocument, ByVal oRoot As dorrador.Sys.Xml.XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean

        Dim oNode As XmlNode
        Dim oDlgParamsNode As XmlNode
        Dim rsTaxClasses As Recordset
        Dim lID As Integer


        oNode = oXML.createElement("TaxClass")
        oRoot.appendChild(oNode)

        oDlgParamsNode = oXML.createElement("DlgParams")
        oNode.appendChild(oDlgParamsNode)


        ' All TaxID values are fetched without a filter, so every row of tdTaxProducts produces an
        ' element.
        rsTaxClasses = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oShopItem.oClientInfo, "TaxID", "tdTaxProducts", "", "", "TaxID")


        ' When the recordset has no rows, the loop body never runs and the DlgParams element stays
        ' empty.
        While Not rsTaxClasses.EOF

            ' The element name uses the ID as text (sValue), while the property ID below uses it
            ' as a number (lValue). The same TaxID therefore ties the name to the stored text.
            oNode = oXML.createElement("txtTaxClass" & CStr(rsTaxClasses.Fields("TaxID").sValue))
            ' The property ID is the TextTaxClasses enum value plus the TaxID. For example, TaxID
            ' 2 reads property TextTaxClasses + 2 into txtTaxClass2.
            lID = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextTaxClasses + rsTaxClasses.Fields("TaxID").lValue
            oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, lID)
            oDlgParamsNode.appendChild(oNode)
            oNode = Nothing

            ' Without MoveNext the loop would never reach EOF.
            rsTaxClasses.MoveNext()
        End While

        Return True

    End Function

    ''' <summary>
    ''' Writes the Metatags section with two flags: whether meta tags are used and whether the
    ''' routing path is used. Each is copied straight from its property.
    ''' </summary>
    Private Function mbGetMetatags(ByVal oXML As dorrador.Sys.Xml.XmlDocument, ByVal oRoot As dorrador.Sys.Xml.XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean

        Dim oNode As XmlNode
        Dim oDlgParamsNode As XmlNode

        '---------------------
        oNode = oXML.createElement("Metatags")
        oRoot.appendChild(oNode)

        oDlgParamsNode = oXML.createElement("DlgParams")
        oNode.appendChild(oDlgParamsNode)
        '---------------------

        ''Metatags
        oNode = oXML.createElement("chkUseMetaTags")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShopMetaTags)
        oDlgParamsNode.appendChild(oNode)

        oNode = oXML.createElement("chkUseRoutingPath")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.ShopUseRoutingPath)
        oDlgParamsNode.appendChild(oNode)

        '----------------------------

        Return True

    End Function

    ''' <summary>
    ''' Writes the MessageText section. For every message-text property ID it emits three elements:
    ''' the plain text, a memo flag, and per-language memo texts wrapped in CDATA.
    ''' </summary>
    Private Function mbGetMessageText(ByVal oXML As dorrador.Sys.Xml.XmlDocument, ByVal oRoot As dorrador.Sys.Xml.XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean

        Dim siConfig As Integer
        Dim oNode As XmlNode
        Dim oCDataNode As XmlNode
        Dim oDlgParamsNode As XmlNode
        Dim oXMLTextNode As XmlNode
        Dim oXMLTextPartNode As XmlNode
        Dim oLangNode As XmlNode
        Dim sLanguage As Object
        Dim iEnumProp As Integer

        '----------------------------

        oNode = oXML.createElement("MessageText")
        oRoot.appendChild(oNode)

        oDlgParamsNode = oXML.createElement("DlgParams")
        oNode.appendChild(oDlgParamsNode)

        ' Every property ID in the range from TextErrNoAGB to TextGetDoubleMsgText (the message
        ' texts) is exported. The order of the enum therefore decides which texts appear here.
        For iEnumProp = ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextErrNoAGB To ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextGetDoubleMsgText
            ''Text
            oXMLTextNode = oXML.createElement("txtProp" & CStr(iEnumProp))
            ' siConfig is passed along with the property ID. It is declared once outside the loop,
            ' so the chkMemo element below carries whatever value it holds after this read for the
            ' same ID.
            oXMLTextNode.text = oShopItem.oProp.gsGetProperty(oShopItem, iEnumProp, siConfig)
            oDlgParamsNode.appendChild(oXMLTextNode)
            ''Html
            oXMLTextNode = oXML.createElement("chkMemo" & CStr(iEnumProp))
            ' For property ID N, the three elements are named txtPropN, chkMemoN and txtXmlMemoN.
            ' That keeps each text's parts linked by the shared numeric suffix.
            oXMLTextNode.text = gsCStr(siConfig)
            oDlgParamsNode.appendChild(oXMLTextNode)
            ''Html Text
            oXMLTextNode = oXML.createElement("txtXmlMemo" & CStr(iEnumProp))
            ' txtXml groups the language children so that all memo texts for one property sit
            ' under a single txtXmlMemoN element.
            oXMLTextPartNode = oXML.createElement("txtXml")

            ' Each language in the shop item's colLanguages becomes a child element named by the
            ' language string. So two languages give two children under txtXml for every property.
            For Each sLanguage In oShopItem.colLanguages
                oLangNode = oXML.createElement(CStr(sLanguage))
                ' The memo text goes into a CDATA section so that any markup in it is stored as
                ' text rather than parsed as child elements.
                oCDataNode = oXML.createCDataSection(ASPWebShopMemoRef.sGetMemoText(oShopItem, iEnumProp, gsCStr(sLanguage)))
                oLangNode.appendChild(oCDataNode)
                oXMLTextPartNode.appendChild(oLangNode)
            Next

            ' The language group is attached only after all languages have been added, then the
            ' finished txtXmlMemo element goes into DlgParams.
            oXMLTextNode.appendChild(oXMLTextPartNode)
            oDlgParamsNode.appendChild(oXMLTextNode)

            oXMLTextNode = Nothing
        Next

        Return True

    End Function

    ''' <summary>
    ''' Writes the Language section. For each language configured for this shop it emits an enabled
    ''' flag, a text, an image title and description, and image titles for the shop's other
    ''' languages.
    ''' </summary>
    Private Function mbGetLanguage(ByVal oXML As dorrador.Sys.Xml.XmlDocument, ByVal oRoot As dorrador.Sys.Xml.XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean

        Dim oNode As XmlNode
        Dim oDlgParamsNode As XmlNode
        Dim sLanguageInternal As String
        Dim lLanguageInternal As Integer
        Dim oRsLanguage As Recordset
        Dim sTitle As String
        Dim sDesc As String
        Dim sImage() As String
        Dim sLanguage As Object

        oNode = oXML.createElement("Language")
        oRoot.appendChild(oNode)

        oDlgParamsNode = oXML.createElement("DlgParams")
        oNode.appendChild(oDlgParamsNode)

        ' Only languages whose WebShopID matches this shop item's lShopID are read, so other
        ' shops' language rows produce nothing.
        oRsLanguage = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oShopItem.oClientInfo, "ShopLanguage", "tdWebshopLanguages", "WebShopID=" & CStr(oShopItem.lShopID), "", "")

        ' For each row, the language code is mapped to a numeric internal ID through
        ' tdUserLanguages. That number is added to enum bases to find both the text property and
        ' the image type for the language.
        While Not oRsLanguage.EOF

            ''Sprachenfeld
            sLanguageInternal = oRsLanguage.Fields("ShopLanguage").sValue
            ' DB Feld sLanguageInternal --> LanguageInternalID
            lLanguageInternal = glGetDBValue(oShopItem.oClientInfo, "LanguageInternalID", "tdUserLanguages", "LanguageID='" & sLanguageInternal & "'")

            '---------------------

            ''Text
            oNode = oXML.createElement("chkLanguage" & sLanguageInternal)
            ' Every configured language is marked "-1", which is VB's True, because only existing
            ' rows reach this point.
            oNode.text = "-1"
            oDlgParamsNode.appendChild(oNode)

            oNode = Nothing

            oNode = oXML.createElement("txtText" & sLanguageInternal)
            ' The text property ID is the TextLanguage base plus the internal language ID looked
            ' up above.
            oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextLanguage + lLanguageInternal)
            oDlgParamsNode.appendChild(oNode)

            ' The image info for type ImageType_Language plus the internal ID comes back as one
            ' string, with the title and description separated by ";".
            sTitle = oShopItem.oImageRef.gsGetImageInfo(oShopItem, ASPWebShopEnum.wfEnumImageType.ImageType_Language + lLanguageInternal, True)
            If sTitle <> "" Then
                ' Index 0 is the title and index 1 the description. For example, "Title;Desc"
                ' becomes txtImage "Title" and txtDesc "Desc".
                sImage = Split(sTitle, ";")
                sTitle = sImage(0)
                sDesc = sImage(1)

            Else
                ' With no image info, both elements are still written, but empty, so the dialog
                ' always finds them.
                sTitle = ""
                sDesc = ""
            End If

            oNode = oXML.createElement("txtImage" & sLanguageInternal)
            oNode.text = sTitle
            oDlgParamsNode.appendChild(oNode)

            oNode = oXML.createElement("txtDesc" & sLanguageInternal)
            oNode.text = sDesc
            oDlgParamsNode.appendChild(oNode)

            For Each sLanguage In oShopItem.colLanguages
                ' The shop item's own sLanguageInternal is skipped here, so only the other
                ' languages get a suffixed element. The unsuffixed image elements above come from
                ' the call made without a language argument.
                If gsCStr(sLanguage) <> oShopItem.sLanguageInternal Then

                    ' Here the same image type is read for one specific language, and only the
                    ' title part before ";" is kept.
                    sTitle = oShopItem.oImageRef.gsGetImageInfo(oShopItem, ASPWebShopEnum.wfEnumImageType.ImageType_Language + lLanguageInternal, True, gsCStr(sLanguage))
                    If sTitle <> "" Then
                        sImage = Split(sTitle, ";")
                        sTitle = sImage(0)

                    Else
                        sTitle = ""
                    End If

                    ' The element name combines the row's language and the other language, e.g.
                    ' txtImage followed by the row language, "_" and the other language code.
                    oNode = oXML.createElement("txtImage" & sLanguageInternal & "_" & gsCStr(sLanguage))
                    oNode.text = sTitle
                    oDlgParamsNode.appendChild(oNode)

                End If
            Next

            ' MoveNext advances to the shop's next language row. Without it the While loop would
            ' never end.
            oRsLanguage.MoveNext()
        End While

        Return True

    End Function

End Class
