' Copies the values of a shop configuration dialog, delivered as XML, onto an ASPWebShopItem. Each
' mbSave function takes one dialog section, looks up its DlgParams child and maps named child
' nodes onto shop properties through oShopItem.oProp.gbSetProperty, or onto list records through
' the payment condition, shipment and attribute helpers. A checkbox counts as checked when its
' text is "-1". The list sections are rebuilt rather than merged: existing entries are deleted,
' then one entry is added per checked box, keyed by the part of the node name after a fixed
' prefix. If a section or its DlgParams node is Nothing, nothing is written, and every path that
' returns gives True.
Imports dorrador.Sys
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions

Partial Public Class ASPShopConfigMain


#Region "Save Configuration"


#Region "save Config"

    ''' <summary>
    ''' Writes the general settings. Nodes wrapped in a Nothing check are optional: when absent,
    ''' most leave the stored property as it was, while the order types, several checkboxes and the
    ''' contact settings get an explicit fallback. The unchecked lookups (position type, shipping
    ''' description and price, e-mail, shop description, root path, shop name, online flag) must be
    ''' present, or reading .text raises before any later setting is saved.
    ''' </summary>
    Private Function mbSaveConfiguration(ByVal oConfiguration As XmlNode, _
                                    ByVal oShopItem As ASPWebShopItem) As Boolean

        Dim oDlg As XmlNode
        Dim oNode As XmlNode

        Dim sParts() As String
        Dim sRootPath As String

        If Not oConfiguration Is Nothing Then
            oDlg = oConfiguration.selectSingleNode("DlgParams")
            If Not oDlg Is Nothing Then
                oNode = oDlg.selectSingleNode("cboPositionType")
                ' Only the first ";"-separated part becomes the price list ID, so a value of
                ' "12;Retail" stores "12". The node must exist and its text must give at least one
                ' part for sParts(0) to be read.
                sParts = StringFunctions.Split(oNode.text, ";")

                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesPriceListID, sParts(0))

                oNode = oDlg.selectSingleNode("txtShippingDesc")
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShippingText, oNode.text)

                oNode = oDlg.selectSingleNode("chkShipmentNet")
                ' Optional field: when the dialog has no such node, the property keeps its current
                ' value instead of being cleared.
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShippingNet, oNode.text)
                End If

                oNode = oDlg.selectSingleNode("txtShippingPrice")
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShippingPrice, oNode.text)

                oNode = oDlg.selectSingleNode("txtShippingPrice1")
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShippingPrice1, oNode.text)
                End If

                oNode = oDlg.selectSingleNode("txtShippingPrice2")
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShippingPrice2, oNode.text)
                End If

                oNode = oDlg.selectSingleNode("txtShippingPrice3")
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShippingPrice3, oNode.text)
                End If

                oNode = oDlg.selectSingleNode("txtShippingPrice4")
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShippingPrice4, oNode.text)
                End If


                oNode = oDlg.selectSingleNode("txtShippingLimit")
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShippingLimit, oNode.text)
                End If

                oNode = oDlg.selectSingleNode("txtShippingLimit1")
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShippingLimit1, oNode.text)
                End If

                oNode = oDlg.selectSingleNode("txtShippingLimit2")
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShippingLimit2, oNode.text)
                End If

                oNode = oDlg.selectSingleNode("txtShippingLimit3")
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShippingLimit3, oNode.text)
                End If

                oNode = oDlg.selectSingleNode("txtShippingLimit4")
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShippingLimit4, oNode.text)
                End If

                oNode = oDlg.selectSingleNode("cboShippingCalculationType")
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShippingCalculationType, oNode.text)
                End If

                ' Required like the shipping description: this lookup has no Nothing check.
                oNode = oDlg.selectSingleNode("txtEMail")
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesEMailShopOwner, oNode.text)

                oNode = oDlg.selectSingleNode("txtEMailFrom")
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesEMailFrom, oNode.text)
                End If

                oNode = oDlg.selectSingleNode("txtShopDescription")
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextShopDescription, oNode.text)

                ' The root path is read before the shop name because gbSetShopName receives both
                ' together. Moving the name lookup above this line would pass an unset path.
                oNode = oDlg.selectSingleNode("txtRootPath")
                sRootPath = oNode.text

                oNode = oDlg.selectSingleNode("txtShopName")
                ASPWebShopConfig.gbSetShopName(oShopItem, oNode.text, sRootPath)

                oNode = oDlg.selectSingleNode("chkOnline")
                ' CBool accepts the dialog's numeric checkbox text, so "-1" gives True and "0"
                ' gives False. Text that is neither numeric nor "True"/"False" raises a conversion
                ' error here.
                ASPWebShopConfig.gbSetShopOnline(oShopItem, CBool(oNode.text))

                oNode = oDlg.selectSingleNode("cboAlternateCurrency")
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesPriceAlternate, oNode.text)
                End If

                oNode = oDlg.selectSingleNode("chkChangeTax")
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesChangeTax, oNode.text)
                End If

                ' Unlike the plain optional fields, the order type is always written. A missing
                ' combo stores the fallback "7", so the property is never left out after a save.
                oNode = oDlg.selectSingleNode("cboOrderType")
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesOrderType, oNode.text)
                Else
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesOrderType, "7")
                End If

                ' Same pattern as the order type, with the fallback "20" when the payment order
                ' type combo is absent.
                oNode = oDlg.selectSingleNode("cboOrderTypePayment")
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesOrderTypePayment, oNode.text)
                Else
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesOrderTypePayment, "20")
                End If

                ' This and the following checkboxes store "0" when absent. A dialog that lacks the
                ' control therefore switches the option off rather than keeping an earlier value.
                oNode = oDlg.selectSingleNode("chkCompleteEMail")
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesCompleteEMail, oNode.text)
                Else
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesCompleteEMail, "0")
                End If

                ' No fallback here, so an absent node leaves the stored value untouched, unlike
                ' the checkboxes around it.
                oNode = oDlg.selectSingleNode("txtAffility")
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesAffility, oNode.text)
                End If

                oNode = oDlg.selectSingleNode("chkShowBorder")
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShowBorder, oNode.text)
                Else
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShowBorder, "0")
                End If

                oNode = oDlg.selectSingleNode("chkCreateB2BLogin")
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesAutoCreateB2BLogin, oNode.text)
                Else
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesAutoCreateB2BLogin, "0")
                End If

                oNode = oDlg.selectSingleNode("chkEMailMandetory")
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesEMailMandetory, oNode.text)
                Else
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesEMailMandetory, "0")
                End If

                oNode = oDlg.selectSingleNode("chkPhoneMandetory")
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesPhoneMandetory, oNode.text)
                Else
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesPhoneMandetory, "0")
                End If

                oNode = oDlg.selectSingleNode("chkMailWithLink")
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesMailWithLink, oNode.text)
                Else
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesMailWithLink, "0")
                End If

                oNode = oDlg.selectSingleNode("txtMinOrderSum")
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesMinOrderSum, oNode.text)
                End If


                'chkCreateContact
                oNode = oDlg.selectSingleNode("chkCreateContact")
                ' The contact flag controls three dependent settings. When it is "-1", type, topic
                ' and result are copied from their combos. Any other value, or a missing checkbox,
                ' clears all three to "" so stale contact settings do not outlive a disabled
                ' option.
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesCreateContact, oNode.text)

                    ' Only the literal "-1" counts as checked; "1" or "True" take the clearing
                    ' branch below.
                    If oNode.text = "-1" Then
                        oNode = Nothing
                        ' Each dependent combo is optional even when the option is on; a missing
                        ' one keeps its previous value.
                        oNode = oDlg.selectSingleNode("cboContactType")
                        If Not oNode Is Nothing Then
                            oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesCreateContactType, oNode.text)
                        End If

                        'cboContactTopic
                        oNode = Nothing
                        oNode = oDlg.selectSingleNode("cboContactTopic")
                        If Not oNode Is Nothing Then
                            oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesCreateContactTopic, oNode.text)
                        End If

                        'cboContactResult
                        oNode = Nothing
                        oNode = oDlg.selectSingleNode("cboContactResult")
                        If Not oNode Is Nothing Then
                            oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesCreateContactResult, oNode.text)
                        End If
                    Else
                        ' The flag itself was already stored above; only the three dependent
                        ' properties are emptied here.
                        oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesCreateContactType, "")
                        oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesCreateContactResult, "")
                        oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesCreateContactTopic, "")
                    End If
                Else
                    ' With no checkbox at all, the flag is forced to "0" and the dependents are
                    ' cleared, matching the unchecked case.
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesCreateContact, "0")
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesCreateContactType, "")
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesCreateContactResult, "")
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesCreateContactTopic, "")
                End If
            End If
        End If

        oNode = Nothing
        ' True is returned whether or not any node was found, so callers cannot tell from the
        ' result whether a save took place.
        Return True
    End Function

#End Region

#Region "save ListPages"

    ''' <summary>
    ''' Saves the list-page layout: rows per page, the four paging buttons and the navigation
    ''' alignment and visibility. Every node is optional, and a missing one leaves its property
    ''' unchanged.
    ''' </summary>
    Private Function mbSaveListPages(ByVal oListPages As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean

        Dim oDlg As XmlNode
        Dim oNode As XmlNode
        If Not oListPages Is Nothing Then
            oDlg = oListPages.selectSingleNode("DlgParams")
            If Not oDlg Is Nothing Then
                oNode = oDlg.selectSingleNode("txtPageRows")
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesRowsPage, oNode.text)
                End If

                oNode = Nothing
                ' Each paging button goes through mSaveOptionButton with its own control base
                ' name, image type and caption property. The four calls differ only in those three
                ' arguments.
                mSaveOptionButton(oShopItem, oDlg, "MoveFirst", ASPWebShopEnum.wfEnumImageType.wfImageTypeMoveFirstButton, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextMoveFirstButton)
                mSaveOptionButton(oShopItem, oDlg, "MovePrevious", ASPWebShopEnum.wfEnumImageType.wfImageTypeMovePreviousButton, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextMovePreviousButton)
                mSaveOptionButton(oShopItem, oDlg, "MoveNext", ASPWebShopEnum.wfEnumImageType.wfImageTypeMoveNextButton, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextMoveNextButton)
                mSaveOptionButton(oShopItem, oDlg, "MoveLast", ASPWebShopEnum.wfEnumImageType.wfImageTypeMoveLastButton, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextMoveLastButton)


                oNode = oDlg.selectSingleNode("cboNavAlign")
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesNavAlign, oNode.text)
                End If
                oNode = Nothing

                oNode = oDlg.selectSingleNode("cboNavShow")
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesNavShow, oNode.text)
                End If
                oNode = Nothing
            End If
        End If
        oNode = Nothing
        Return True

    End Function

#End Region

#Region "save payment"
    ''' <summary>
    ''' Rebuilds the accepted payment conditions from the dialog's checkboxes, then stores the
    ''' optional PayPal and IPayment fields. The deletion runs only when DlgParams exists, so a
    ''' missing section keeps the old conditions.
    ''' </summary>
    Private Function mbSavePayment(ByVal oPayment As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean
        Dim oDlg As XmlNode
        Dim oOpt As XmlNode
        Dim oChild As XmlNode

        If Not oPayment Is Nothing Then
            oDlg = oPayment.selectSingleNode("DlgParams")
            If Not oDlg Is Nothing Then
                'Hinterlegte Bedingungen löschen
                ASPWebShopPayCondition.gDeleteCondtions(oShopItem)

                ' Every child is scanned, so the number of conditions is whatever the dialog
                ' sends; names without the 12-character "chkCondition" prefix are ignored.
                For Each oChild In oDlg.childNodes
                    If Left(oChild.nodeName, 12) = "chkCondition" Then
                        If oChild.text = "-1" Then
                            ' The condition key is the text after the prefix. For "chkCondition5"
                            ' the length is 13, so Right takes 13 - 12 = 1 character and gAdd
                            ' receives "5".
                            ASPWebShopPayCondition.gAdd(oShopItem, Right(oChild.nodeName, Len(oChild.nodeName) - 12))
                        End If
                    End If
                Next



                ' The gateway fields are optional; each missing node leaves its stored value as it
                ' was.
                oOpt = oDlg.selectSingleNode("txtPayPalEMail")
                If Not oOpt Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesPayPalEMail, oOpt.text)
                End If

                oOpt = oDlg.selectSingleNode("cboPayPalCurrency")
                If Not oOpt Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesPayPalCurrency, oOpt.text)
                End If

                oOpt = oDlg.selectSingleNode("txtIPaymentAccountID")
                If Not oOpt Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesIPaymentAccountID, oOpt.text)
                End If

                oOpt = oDlg.selectSingleNode("txtIPaymentUserID")
                If Not oOpt Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesIPaymentUserID, oOpt.text)
                End If

                oOpt = oDlg.selectSingleNode("txtIPaymentPwd")
                If Not oOpt Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesIPaymentPwdID, oOpt.text)
                End If

            End If
        End If
        oOpt = Nothing

        Return True
    End Function

#End Region

#Region "Save Shipment"
    ''' <summary>
    ''' Rebuilds the shipment list the same way as the payment conditions: delete all, then add one
    ''' entry per checked "chkShipment" box. The 11-character prefix is stripped, so "chkShipment42"
    ''' with text "-1" adds "42".
    ''' </summary>
    Private Function mbSaveShipment(ByVal oShipment As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean
        Dim oDlg As XmlNode
        Dim oOpt As XmlNode
        Dim oChild As XmlNode

        If Not oShipment Is Nothing Then
            oDlg = oShipment.selectSingleNode("DlgParams")
            If Not oDlg Is Nothing Then
                'Hinterlegte Bedingungen löschen
                ASPWebshopShipment.gDeleteShipment(oShopItem)

                For Each oChild In oDlg.childNodes
                    If Left(oChild.nodeName, 11) = "chkShipment" Then
                        If oChild.text = "-1" Then
                            ASPWebshopShipment.gAdd(oShopItem, Right(oChild.nodeName, Len(oChild.nodeName) - 11))
                        End If
                    End If
                Next

            End If
        End If
        oOpt = Nothing

        Return True

    End Function

#End Region
#Region "Save OrderAttibutes"
    ''' <summary>
    ''' Rebuilds the order attribute list from "chkOrderAttribute" checkboxes. The prefix is 17
    ''' characters, so "chkOrderAttribute3" with text "-1" passes "3" to gAddOrderAttribute after
    ''' all existing attributes were deleted.
    ''' </summary>
    Private Function mbSaveOrderAttributes(ByVal oAttibuteNode As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean
        Dim oDlg As XmlNode
        Dim oOpt As XmlNode
        Dim oChild As XmlNode

        If Not oAttibuteNode Is Nothing Then
            oDlg = oAttibuteNode.selectSingleNode("DlgParams")
            If Not oDlg Is Nothing Then
                'Hinterlegte Bedingungen löschen
                ASPWebShopAttributes.gDeleteOrderAttribute(oShopItem)

                For Each oChild In oDlg.childNodes
                    If Left(oChild.nodeName, 17) = "chkOrderAttribute" Then
                        If oChild.text = "-1" Then
                            ASPWebShopAttributes.gAddOrderAttribute(oShopItem, Right(oChild.nodeName, Len(oChild.nodeName) - 17))
                        End If
                    End If
                Next

            End If
        End If
        oOpt = Nothing

        Return True

    End Function

#End Region

#Region "save TaxClass"

    ''' <summary>
    ''' Stores one tax class value per "txtTaxClass" node. Nothing is deleted first, so classes
    ''' absent from the dialog keep their stored values.
    ''' </summary>
    Private Function mbSaveTaxClass(ByVal oTaxClass As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean

        Dim oDlg As XmlNode
        Dim oOpt As XmlNode
        Dim oChild As XmlNode
        If Not oTaxClass Is Nothing Then
            oDlg = oTaxClass.selectSingleNode("DlgParams")
            If Not oDlg Is Nothing Then
                For Each oChild In oDlg.childNodes
                    If Left(oChild.nodeName, 11) = "txtTaxClass" Then
                        ' The property ID is 20000 plus the numeric suffix: "txtTaxClass3" gives
                        ' 20000 + 3 = 20003, cast to the property enum. The suffix must parse as a
                        ' number for CDbl to succeed.
                        oShopItem.oProp.gbSetProperty(oShopItem, CType(20000 + CDbl(Right(oChild.nodeName, Len(oChild.nodeName) - 11)), ASPWebShopEnum.wfEnumShopProperties), oChild.text)
                    End If

                Next

            End If
        End If

        oOpt = Nothing
        Return True
    End Function


#End Region

#Region "Metatag"
    ''' <summary>
    ''' Saves the search-engine and routing-path switches. Both nodes are optional and left
    ''' unchanged when missing, with no "0" fallback.
    ''' </summary>
    Private Function mbSaveMetatags(ByVal oMetatag As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean

        Dim oDlg As XmlNode
        Dim oNode As XmlNode

        If Not oMetatag Is Nothing Then
            oDlg = oMetatag.selectSingleNode("DlgParams")

            If Not oDlg Is Nothing Then
                oNode = oDlg.selectSingleNode("chkUseMetaTags")
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShowSearchEngine, oNode.text)
                End If
                oNode = oDlg.selectSingleNode("chkUseRoutingPath")
                If Not oNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesUseRoutingPath, oNode.text)
                End If

            End If

        End If
        oNode = Nothing
        Return True
    End Function
#End Region

#Region "message text"
    ''' <summary>
    ''' Handles two families of dialog nodes. "txtProp" nodes set a property named by their suffix.
    ''' "chkMemo" nodes flag a memo by number and then either load its text for every shop language
    ''' or blank it for every language.
    ''' </summary>
    Private Function mbSaveMessageText(ByVal oMessageText As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean
        Dim oDlg As XmlNode
        Dim oOpt As XmlNode
        Dim oLanguageNode As XmlNode
        Dim oNode As XmlNode
        Dim oChild As XmlNode
        Dim sLanguage As String
        If Not oMessageText Is Nothing Then
            oDlg = oMessageText.selectSingleNode("DlgParams")
            If Not oDlg Is Nothing Then
                For Each oChild In oDlg.childNodes
                    'update die Proeprties
                    If Left(oChild.nodeName, 7) = "txtProp" Then
                        ' Here the property key is the suffix string itself, not an enum value:
                        ' "txtPropTitle" writes its text to the property "Title".
                        oShopItem.oProp.gbSetProperty(oShopItem, Right(oChild.nodeName, Len(oChild.nodeName) - 7), oChild.text)
                    End If

                    If Left(oChild.nodeName, 7) = "chkMemo" Then
                        With oShopItem.oProp
                            ' The checkbox state is stored as an integer against the memo key, so
                            ' the text must convert to Integer ("-1" or "0").
                            .gbUpdateValue2(oShopItem, Right(oChild.nodeName, Len(oChild.nodeName) - 7), CType(oChild.text, Integer))

                        End With

                        ' A checked memo ("-1") loads text from the XML memo editor. Any other
                        ' number takes the Else branch, which writes "" for every language.
                        If CDbl(oChild.text) = -1 Then
                            'XML-Format
                            oLanguageNode = oDlg.selectSingleNode("txtXmlMemo" & Right(oChild.nodeName, Len(oChild.nodeName) - 7) & "/txtXml")
                            For Each sLanguage In oShopItem.colLanguages
                                ' Each language in colLanguages selects a child of the same name,
                                ' so the editor must hold one element per shop language.
                                oOpt = oLanguageNode.selectSingleNode(sLanguage)
                                ' The memo number is the "chkMemo" suffix converted with CInt, and
                                ' msGetMemo turns the language node into the text stored for that
                                ' language.
                                oShopItem.oMemoRef.gbSetMemoText(oShopItem, CInt(Right(oChild.nodeName, Len(oChild.nodeName) - 7)), msGetMemo(oOpt), gsCStr(sLanguage))
                            Next

                        Else
                            For Each sLanguage In oShopItem.colLanguages
                                ' Clearing goes through the same setter with an empty string for
                                ' each language, so an unchecked memo keeps no leftover text in
                                ' any language.
                                oShopItem.oMemoRef.gbSetMemoText(oShopItem, CInt(Right(oChild.nodeName, Len(oChild.nodeName) - 7)), "", gsCStr(sLanguage))
                            Next
                        End If
                    End If
                Next


            End If
        End If
        oNode = Nothing
        Return True
    End Function
#End Region
#End Region


End Class
