' Builds the product-related sections of a shop configuration XML document, with one method each
' for the product hierarchy, product list, product detail and B2B login page. Each method creates
' a section element under the given root and gives it a single DlgParams child. It then fills that
' child with one element per dialog control, taking the text from the shop item's properties, its
' image references or stored configuration entries read through ASPShopConfigInfo. The helpers
' mSetFontInfo, mSetOptionButton and mSetBackground receive the same DlgParams node, so the order
' of calls fixes the order of the elements. Each method returns True on every path.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.Sys.Xml
Imports dorrador.BasisApp.ProductUnits.ProductUnitFunctions
Imports dorrador.BasisApp.Languages.LanguageFunctions
Imports dorrador.BasisApp.Sates.StateFunctions
Imports dorrador.IBasisApp.SalesDocuments
Imports System.Web

Partial Public Class ASPShopConfigMain

    ''' <summary>
    ''' Writes the ProductHierarchy section. Always returns True; any failure in the property or
    ''' image lookups propagates as an exception.
    ''' </summary>
    Private Function mbGetProductHierarchy(ByVal oXML As XmlDocument, ByVal oRoot As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean

        Dim iIndex As Integer


        Dim oDBValue As ASPShopConfigInfo

        Dim oDlg As XmlNode
        Dim oNode As XmlNode
        Dim oOption As XmlNode

        Dim sValue As String
        ' Declared as Object because colLanguages is iterated untyped; each entry is converted
        ' with gsCStr before use.
        Dim sLanguage As Object


        'Produkthierarchie
        '-----------------
        oNode = oXML.createElement("ProductHierarchy")
        oRoot.appendChild(oNode)

        'Dialogparameter
        oDlg = oXML.createElement("DlgParams")
        oNode.appendChild(oDlg)


        'optCatalog
        oOption = oXML.createElement("optCatalog")
        sValue = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesProductCatalog, 0, False)
        ' An empty catalog property selects the text option; any non-empty value selects the combo
        ' option.
        If sValue = "" Then
            oOption.text = "optCatalogText"
            oDlg.appendChild(oOption)
        Else
            oOption.text = "optCatalogCombo"
            oDlg.appendChild(oOption)
        End If

        'cboCatalog
        oOption = oXML.createElement("cboCatalog")
        ' The catalog value is written here even when empty, so cboCatalog is always present
        ' alongside optCatalog.
        oOption.text = sValue
        oDlg.appendChild(oOption)

        'cboLinkList
        oOption = oXML.createElement("cboLinkList")
        oOption.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShowCatalog, 0, False)
        oDlg.appendChild(oOption)

        'cboPositionType1 - cboPositionType3
        For iIndex = 1 To 3
            oDBValue = New ASPShopConfigInfo
            oDBValue.gbSetInfo(oShopItem, ASPWebShopEnum.wfEnumEntityType.wfEntityTypeDetailSubGroups, 1, iIndex, 1)
            oOption = oXML.createElement("cboPositionType" & CStr(iIndex))
            If Not oDBValue.sContent = "" Then
                ' Keeps three characters starting at the second, so stored content "x123" would
                ' give "123"; a missing entry falls back to "0".
                oOption.text = StringFunctions.Mid(oDBValue.sContent, 2, 3)
            Else
                oOption.text = "0"
            End If
            oDlg.appendChild(oOption)
        Next iIndex


        'txtImageProductGroupImageAll
        oOption = oXML.createElement("txtImageProductGroupImageAll")
        ' The empty language argument fetches the image path for the element without a language
        ' suffix.
        sValue = oShopItem.oImageRef.gsGetImagePath(oShopItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeCatalogAllImages, True, "")
        oOption.text = sValue
        oDlg.appendChild(oOption)

        ' Adds one suffixed element per configured language. With languages DE and EN and internal
        ' language DE, only txtImageProductGroupImageAll_EN is added, because the internal
        ' language is skipped.
        For Each sLanguage In oShopItem.colLanguages

            If Not (DataTypeFunctions.gsCStr(sLanguage) = oShopItem.sLanguageInternal) Then
                oOption = oXML.createElement("txtImageProductGroupImageAll_" & DataTypeFunctions.gsCStr(sLanguage))

                sValue = oShopItem.oImageRef.gsGetImagePath(oShopItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeCatalogAllImages, True, DataTypeFunctions.gsCStr(sLanguage))
                oOption.text = sValue
                oDlg.appendChild(oOption)
            End If

        Next

        'txtCatalogHeight
        oOption = oXML.createElement("txtCatalogHeight")
        oOption.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesCatalogImageHeight, 0, False)
        oDlg.appendChild(oOption)

        'txtCatalogWidth
        oOption = oXML.createElement("txtCatalogWidth")
        oOption.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesCatalogImageWidth, 0, False)
        oDlg.appendChild(oOption)

        'chkB2BKatalogs
        oOption = oXML.createElement("chkB2BKatalogs")
        oOption.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShowB2BKatalogs, 0, False)
        oDlg.appendChild(oOption)


        Return True

    End Function


    ''' <summary>
    ''' Writes the Products section. The section node variable is reused for the child elements
    ''' after DlgParams is attached, so new children belong on oDlg, not on oNode.
    ''' </summary>
    Private Function mbGetProducts(ByVal oXML As XmlDocument, ByVal oRoot As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean


        Dim i As Integer


        Dim oDBValue As ASPShopConfigInfo

        Dim oDlg As XmlNode
        Dim oNode As XmlNode


        ' Starts at zero as a local Integer and numbers only the filled position slots.
        Dim lCounter As Integer

        'Produktliste
        '------------
        oNode = oXML.createElement("Products")
        oRoot.appendChild(oNode)

        'Dialogparameter
        oDlg = oXML.createElement("DlgParams")
        oNode.appendChild(oDlg)

        ' Font, button and background helpers run before the checkbox and position elements, which
        ' sets their place in DlgParams.
        mSetFontInfo(oShopItem, oXML, oDlg, "ProductList", oShopItem.wfTagStyleDetailProductList)

        'optOrder
        mSetOptionButton(oShopItem, oXML, oDlg, "Order", ASPWebShopEnum.wfEnumImageType.wfImageTypeBasketProductList, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextOrderButton)

        'optDetail
        mSetOptionButton(oShopItem, oXML, oDlg, "Detail", ASPWebShopEnum.wfEnumImageType.wfImageTypeDetail, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextDetailButton)


        'Hintergrund
        mSetBackground(oShopItem, oXML, oDlg, "ProductList", ASPWebShopEnum.wfEnumImageType.wfImageTypeProductListBackGround, oShopItem.wfTagStyleDetailProductListBackground)

        'chkLayout
        oNode = oXML.createElement("chkLayout")
        ' oNode no longer refers to the Products section from here on; it now holds each new child
        ' element.
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesListLayoutEnabled, 0, False)
        oDlg.appendChild(oNode)

        'cboPosition1 - cboPosition18
        For i = 1 To 18

            oDBValue = New ASPShopConfigInfo
            oDBValue.gbSetInfo(oShopItem, ASPWebShopEnum.wfEnumEntityType.wfEntityTypeDetailProductList, 1, 1, i)
            ' Empty slots and slots holding only "&nbsp;" are skipped. lCounter counts only
            ' the filled slots, so the element names run without gaps whichever of the 18
            ' slots are set. For example, if only slots 2 and 5 are filled, they are written
            ' as cboPositionType1 and cboPositionType2.
            If Not oDBValue.sContent = "&nbsp;" And Not oDBValue.sContent = "" Then
                lCounter = lCounter + 1
                oNode = oXML.createElement("cboPositionType" & CStr(lCounter))
                If Not oDBValue.sContent = "" Then
                    ' Same three-character extraction as in the hierarchy loop, starting at the
                    ' second character.
                    oNode.text = StringFunctions.Mid(oDBValue.sContent, 2, 3)
                Else
                    oNode.text = "0"
                End If
                oDlg.appendChild(oNode)
            End If
        Next

        'chkSpaceLine
        oNode = oXML.createElement("chkSpaceLine")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesProductListSpaceLine, 0, False)
        oDlg.appendChild(oNode)

        'cboSortList
        oNode = oXML.createElement("cboSortList")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesSortList, 0, False)

        ' An unset sort property defaults to "ProductNumber", so the dialog always receives a sort
        ' key.
        If oNode.text = "" Then
            oNode.text = "ProductNumber"
        End If
        oDlg.appendChild(oNode)

        'txtListHeight
        oNode = oXML.createElement("txtListHeight")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesListImageHeight, 0, False)
        oDlg.appendChild(oNode)

        'txtListWidth
        oNode = oXML.createElement("txtListWidth")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesListImageWidth, 0, False)
        oDlg.appendChild(oNode)

        Return True
    End Function


    ''' <summary>
    ''' Writes the ProductDetails section. It has the same shape as the product list but adds
    ''' template and two additional-info blocks. Always returns True.
    ''' </summary>
    Private Function mbGetProductDetails(ByVal oXML As XmlDocument, ByVal oRoot As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean


        Dim oDlg As XmlNode
        Dim oNode As XmlNode

        'Produktdetail
        '-------------
        oNode = oXML.createElement("ProductDetails")
        oRoot.appendChild(oNode)

        'Dialogparameter
        oDlg = oXML.createElement("DlgParams")
        oNode.appendChild(oDlg)

        ' Font info for the main detail area is written first, ahead of the detail buttons and
        ' background.
        mSetFontInfo(oShopItem, oXML, oDlg, "ProductDetail", oShopItem.wfTagStyleDetailProductDetail)

        'optOrderDetail
        mSetOptionButton(oShopItem, oXML, oDlg, "OrderDetail", ASPWebShopEnum.wfEnumImageType.wfImageTypeBasketProductDetail, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextOrderDetailButton)

        'optDetailRefresh
        mSetOptionButton(oShopItem, oXML, oDlg, "DetailRefresh", ASPWebShopEnum.wfEnumImageType.wfImageTypeDetailRefresh, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextDetailRefreshButton)

        'Hintergrund
        mSetBackground(oShopItem, oXML, oDlg, "ProductDetail", ASPWebShopEnum.wfEnumImageType.wfImageTypeProductDetailBackGround, oShopItem.wfTagStyleDetailProductDetailBackground)

        'cboTemplate
        oNode = oXML.createElement("cboTemplate")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTemplateProduct, 0, False)
        oDlg.appendChild(oNode)
        ' Clearing oNode here and after the size elements only drops the local reference; the
        ' element stays in the document through oDlg.
        oNode = Nothing

        ' Each additional-info block gets both font settings and an option button under the same
        ' prefix, so the dialog can pair them by name.
        mSetFontInfo(oShopItem, oXML, oDlg, "AdditionalInfo1", oShopItem.wfTagStyleDetailProductDetailAdditionalInfo1)
        mSetOptionButton(oShopItem, oXML, oDlg, "AdditionalInfo1", ASPWebShopEnum.wfEnumImageType.wfImageTypeProductDetailAdditional1, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextDetailAdditional1)

        mSetFontInfo(oShopItem, oXML, oDlg, "AdditionalInfo2", oShopItem.wfTagStyleDetailProductDetailAdditionalInfo2)
        mSetOptionButton(oShopItem, oXML, oDlg, "AdditionalInfo2", ASPWebShopEnum.wfEnumImageType.wfImageTypeProductDetailAdditional2, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextDetailAdditional2)


        'txtDetailHeight
        oNode = oXML.createElement("txtDetailHeight")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesDetailImageHeight, 0, False)
        oDlg.appendChild(oNode)
        oNode = Nothing

        'txtDetailWidth
        oNode = oXML.createElement("txtDetailWidth")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesDetailImageWidth, 0, False)
        oDlg.appendChild(oNode)
        oNode = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Writes the B2BLoginPage section: font, background, template and logo paths per language.
    ''' Always returns True.
    ''' </summary>
    Private Function mbGetB2BLoginPage(ByVal oXML As XmlDocument, ByVal oRoot As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean

        Dim oDlg As XmlNode
        Dim oNode As XmlNode

        Dim sValue As String

        Dim sLanguage As Object


        'Login Page
        '----------
        oNode = oXML.createElement("B2BLoginPage")
        oRoot.appendChild(oNode)

        'Dialogparameter
        oDlg = oXML.createElement("DlgParams")
        oNode.appendChild(oDlg)

        mSetFontInfo(oShopItem, oXML, oDlg, "B2BLogin", oShopItem.wfTagStyleDetailB2BLoginPage)

        'Hintergrund
        mSetBackground(oShopItem, oXML, oDlg, "B2BLogin", ASPWebShopEnum.wfEnumImageType.wfImageTypeB2BLoginBackGround, oShopItem.wfTagStyleDetailB2BLoginBackground)

        'cboTemplate
        oNode = oXML.createElement("cboTemplate")
        oNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesB2BLoginTemplate, 0, False)
        oDlg.appendChild(oNode)
        oNode = Nothing

        oNode = oXML.createElement("txtImageB2BLoginLogo")
        ' The unsuffixed logo element is read with an empty language argument, as in the hierarchy
        ' image.
        sValue = oShopItem.oImageRef.gsGetImagePath(oShopItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeB2BLoginLogo, True, "")
        oNode.text = sValue
        oDlg.appendChild(oNode)

        ' The internal language is skipped because its logo is already in the unsuffixed element;
        ' every other language gets a txtImageB2BLoginLogo_ element with its own path.
        For Each sLanguage In oShopItem.colLanguages

            If Not (DataTypeFunctions.gsCStr(sLanguage) = oShopItem.sLanguageInternal) Then

                oNode = oXML.createElement("txtImageB2BLoginLogo_" & DataTypeFunctions.gsCStr(sLanguage))

                sValue = oShopItem.oImageRef.gsGetImagePath(oShopItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeB2BLoginLogo, True, DataTypeFunctions.gsCStr(sLanguage))
                oNode.text = sValue
                oDlg.appendChild(oNode)

            End If

        Next

        ' No failure path returns False; callers testing the result will always see True.
        Return True
    End Function

End Class
