' Writes the product list, product detail and B2B login settings from a shop configuration dialog
' into an ASPWebShopItem. Each save method takes the DlgParams node below the node it is given.
' Font, button and background fields go to the mSaveFontInfo, mSaveOptionButton and
' mSaveBackground helpers, and the remaining fields become shop properties through
' oProp.gbSetProperty. Page layouts are stored as ASPShopConfigInfo rows: the product list builds
' them from up to nine position selectors, while the detail and B2B login pages copy the Param
' rows of a template's Detail.xml through msTemplateFile and mbSaveContentStyle. Every layout
' rebuild first deletes all stored rows of its entity type for the shop, so rows are replaced
' rather than merged.
Imports System
Imports System.Web
Imports dorrador.Sys
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.File
Imports dorrador.Sys.Tools.ErrorHandler
Imports dorrador.Components
Imports dorrador.Basic.Attributes
Imports dorrador.Basic.Units
Imports dorrador.Components.Cyclic
Imports dorrador.Basic.CurrencyFormats

Partial Public Class ASPShopConfigMain

    ''' <summary>
    ''' Saves the product list settings. It returns True in every case that ends normally; when
    ''' oGeneral is Nothing, nothing is written.
    ''' </summary>
    Private Function mbSaveProducts(ByVal oGeneral As Sys.Xml.XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean
        Dim lAddContent As Integer
        Dim lAddRow As Integer
        Dim oDlgInfo As Sys.Xml.XmlNode
        Dim oList As Sys.Xml.XmlNode
        Dim lCount As Integer
        Dim oContentInfo As ASPShopConfigInfo
        Dim oInfo As ASPShopConfigInfo
        Dim bTagList As Boolean
        Dim sTag As String
        Dim sContent As String = ""
        Dim lRowCount As Integer
        sTag = ""

        If Not (oGeneral Is Nothing) Then

            oDlgInfo = oGeneral.selectSingleNode("DlgParams")

            ' The same ProductList dialog fields are stored under two style tags, one for the list
            ' and one for its font.
            Me.mSaveFontInfo(oShopItem, oDlgInfo, "ProductList", oShopItem.wfTagStyleDetailProductList)
            Me.mSaveFontInfo(oShopItem, oDlgInfo, "ProductList", oShopItem.wfTagStyleDetailProductListFont)

            Me.mSaveOptionButton(oShopItem, oDlgInfo, "Order", ASPWebShopEnum.wfEnumImageType.wfImageTypeBasketProductList, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextOrderButton)
            Me.mSaveOptionButton(oShopItem, oDlgInfo, "Detail", ASPWebShopEnum.wfEnumImageType.wfImageTypeDetail, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextDetailButton)

            Me.mSaveBackground(oShopItem, oDlgInfo, "ProductList", ASPWebShopEnum.wfEnumImageType.wfImageTypeProductListBackGround, oShopItem.wfTagStyleDetailProductListBackground)

            ' chkLayout decides whether the column rows below are rebuilt. Any value other than
            ' "0" counts as enabled and skips the rebuild; a missing node is stored as "0" and
            ' triggers it.
            oList = oDlgInfo.selectSingleNode("chkLayout")

            If (oList Is Nothing) Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesListLayoutEnabled, "0")
                bTagList = False
            Else
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesListLayoutEnabled, oList.text)
                bTagList = (oList.text <> "0")
            End If


            ' With the layout switch off, the list columns are rebuilt from scratch: every
            ' DetailProductList row of this shop is deleted before the new rows are saved.
            If (Not bTagList) Then

                oContentInfo = New ASPShopConfigInfo()
                oContentInfo.lShopID = oShopItem.lShopID
                oContentInfo.lType = ASPWebShopEnum.wfEnumEntityType.wfEntityTypeDetailProductList
                oContentInfo.gbDeleteAllTypeInfo(oShopItem)
                lCount = 1

                ' First pass: sums the fixed percentage widths of the chosen columns, so that the
                ' remaining width can go to the description columns. lAddRow counts every position
                ' node present, including those set to "0".
                Do While lCount <= 9
                    oList = oDlgInfo.selectSingleNode("cboPositionType" & lCount)
                    If Not (oList Is Nothing) Then
                        sContent = oList.text
                        If (sContent <> "0") Then
                            Select Case sContent

                                Case gsCStr(ASPWebShopEnum.wfEnumWebEntityList.wfWebEntityListAvailableQuantity)
                                    lRowCount = lRowCount + 15
                                Case gsCStr(ASPWebShopEnum.wfEnumWebEntityList.wfWebEntityListDetailButton)
                                    lRowCount = lRowCount + 20
                                Case gsCStr(ASPWebShopEnum.wfEnumWebEntityList.wfWebEntityListImage)
                                    lRowCount = lRowCount + 15
                                Case gsCStr(ASPWebShopEnum.wfEnumWebEntityList.wfWebEntityListImageDetail)
                                    lRowCount = lRowCount + 15
                                Case gsCStr(ASPWebShopEnum.wfEnumWebEntityList.wfWebEntityListOrderButton)
                                    lRowCount = lRowCount + 20
                                Case gsCStr(ASPWebShopEnum.wfEnumWebEntityList.wfWebEntityListPrice)
                                    lRowCount = lRowCount + 25
                                Case gsCStr(ASPWebShopEnum.wfEnumWebEntityList.wfWebEntityListProductNumber)
                                    lRowCount = lRowCount + 15
                                Case gsCStr(ASPWebShopEnum.wfEnumWebEntityList.wfWebEntityListProductNumberDetail)
                                    lRowCount = lRowCount + 15
                                Case gsCStr(ASPWebShopEnum.wfEnumWebEntityList.wfWebEntityListPriceAlternate)
                                    lRowCount = lRowCount + 25
                            End Select
                        End If
                        lAddRow = lAddRow + 1

                    End If
                    oList = Nothing
                    lCount = lCount + 1
                Loop

                ' Description columns share what is left of 100%. For example, Price 25 + order
                ' button 20 + image 15 = 60, so each description column gets 40%. If the fixed
                ' widths exceed 100, descriptions fall back to 20%.
                If (lRowCount <= 100) Then
                    lRowCount = 100 - lRowCount
                Else
                    lRowCount = 20
                End If


                ' Second pass: writes one content row per selected position, in position order,
                ' using the widths from the first pass. A value that matches no case keeps the
                ' sTag of the previous position, or an empty tag for the first position.
                For lCount = 1 To 9

                    oList = oDlgInfo.selectSingleNode("cboPositionType" & lCount)
                    If Not (oList Is Nothing) Then
                        sContent = oList.text
                        oInfo = New ASPShopConfigInfo
                        If (sContent <> "0") Then

                            Select Case sContent
                                Case gsCStr(ASPWebShopEnum.wfEnumWebEntityList.wfWebEntityListAvailableQuantity)
                                    sTag = " Width=""15%"" COLSPAN=""1"" "
                                Case gsCStr(ASPWebShopEnum.wfEnumWebEntityList.wfWebEntityListDescription)
                                    sTag = " Width=""" & lRowCount & "%"" COLSPAN=""1"" "
                                Case gsCStr(ASPWebShopEnum.wfEnumWebEntityList.wfWebEntityListDescriptionDetail)
                                    sTag = " Width=""" & lRowCount & "%"" COLSPAN=""1"" "
                                Case gsCStr(ASPWebShopEnum.wfEnumWebEntityList.wfWebEntityListDetailButton)
                                    sTag = " Width=""20%"" COLSPAN=""1"" "
                                Case gsCStr(ASPWebShopEnum.wfEnumWebEntityList.wfWebEntityListImage)
                                    sTag = " Width=""15%"" COLSPAN=""1"" "
                                Case gsCStr(ASPWebShopEnum.wfEnumWebEntityList.wfWebEntityListImageDetail)
                                    sTag = " Width=""15%"" COLSPAN=""1"" "
                                Case gsCStr(ASPWebShopEnum.wfEnumWebEntityList.wfWebEntityListOrderButton)
                                    sTag = " Width=""20%"" COLSPAN=""1"" "
                                Case gsCStr(ASPWebShopEnum.wfEnumWebEntityList.wfWebEntityListPrice)
                                    sTag = " Width=""25%"" COLSPAN=""1"" "
                                Case gsCStr(ASPWebShopEnum.wfEnumWebEntityList.wfWebEntityListProductNumber)
                                    sTag = " Width=""15%"" COLSPAN=""1"" "
                                Case gsCStr(ASPWebShopEnum.wfEnumWebEntityList.wfWebEntityListDescriptionLong)
                                    sTag = " Width=""" & lRowCount & "%"" COLSPAN=""1"" "
                                Case gsCStr(ASPWebShopEnum.wfEnumWebEntityList.wfWebEntityListProductNumberDetail)
                                    sTag = " Width=""15%"" COLSPAN=""1"" "
                                Case gsCStr(ASPWebShopEnum.wfEnumWebEntityList.wfWebEntityListPriceAlternate)
                                    sTag = " Width=""25%"" COLSPAN=""1"" "
                            End Select


                            ' Content IDs are numbered consecutively across both content rows and
                            ' spacer rows.
                            lAddContent = lAddContent + 1

                            With oInfo
                                .bNewColumn = True
                                .bNewRow = False
                                .lColumn = 1
                                .lContentID = lAddContent
                                .lEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityNo
                                .lRow = 1
                                .lShopID = oShopItem.lShopID
                                .lType = ASPWebShopEnum.wfEnumEntityType.wfEntityTypeDetailProductList
                                ' The selector value is stored wrapped in dollar signs. This is
                                ' the same $code$ form that mbSaveContentStyle searches for in
                                ' template content.
                                .sContent = "$" & sContent & "$"
                                .sTagColumn = sTag
                                .sTagRow = ""
                            End With

                            oInfo.gbSaveInfo(oShopItem)

                            ' Adds an empty 1% spacer column after the content column. For
                            ' example, with three filled positions lAddContent runs 1 to 6, and 5
                            ' < 6 still holds, so the content rows get IDs 1, 3 and 5 and the
                            ' spacers get 2, 4 and 6.
                            If (lAddContent < 2 * lAddRow) Then
                                lAddContent = lAddContent + 1

                                ' The same oInfo object is saved again with its fields overwritten
                                ' for the spacer.
                                With oInfo
                                    .bNewColumn = True
                                    .bNewRow = False
                                    .lColumn = 1
                                    .lContentID = lAddContent
                                    .lEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityNo
                                    .lRow = 1
                                    .lShopID = oShopItem.lShopID
                                    .lType = ASPWebShopEnum.wfEnumEntityType.wfEntityTypeDetailProductList
                                    .sContent = ""
                                    .sTagColumn = " width=""1%"" "
                                    .sTagRow = ""
                                End With

                                oInfo.gbSaveInfo(oShopItem)
                            End If


                            mbSaveProducts = True

                        End If

                    End If

                Next

                ' chkSpaceLine is read only when the columns are rebuilt; with the layout enabled,
                ' the space line property is forced to 0.
                oList = oDlgInfo.selectSingleNode("chkSpaceLine")
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesProductListSpaceLine, oList.text)
            Else
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesProductListSpaceLine, gsCStr(0))
            End If

            ' A missing sort selector falls back to sorting by ProductNumber.
            oList = oDlgInfo.selectSingleNode("cboSortList")
            If Not oList Is Nothing Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesSortList, oList.text)
            Else
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesSortList, "ProductNumber")
            End If

            ' Image height and width are written only when the dialog sends them, so an absent
            ' field leaves the stored property unchanged.
            oList = oDlgInfo.selectSingleNode("txtListHeight")
            If Not oList Is Nothing Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesListImageHeight, oList.text)
            End If
            oList = Nothing
            oList = oDlgInfo.selectSingleNode("txtListWidth")
            If Not oList Is Nothing Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesListImageWidth, oList.text)
            End If
            oList = Nothing
        End If


        Return True
    End Function

    ''' <summary>
    ''' Saves the product detail settings. Like mbSaveProducts, it writes nothing for a Nothing node
    ''' and returns True.
    ''' </summary>
    Private Function mbSaveProductDetails(ByVal oGeneral As Sys.Xml.XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean
        Dim oDlgInfo As Sys.Xml.XmlNode
        Dim oList As Sys.Xml.XmlNode
        Dim oDoc As Sys.Xml.XmlDocument
        Dim sTemplatePath As String
        Dim lEditionID As Integer

        If Not (oGeneral Is Nothing) Then

            oDlgInfo = oGeneral.selectSingleNode("DlgParams")

            Me.mSaveFontInfo(oShopItem, oDlgInfo, "ProductDetail", oShopItem.wfTagStyleDetailProductDetail)

            Me.mSaveOptionButton(oShopItem, oDlgInfo, "OrderDetail", ASPWebShopEnum.wfEnumImageType.wfImageTypeBasketProductDetail, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextOrderDetailButton)
            Me.mSaveOptionButton(oShopItem, oDlgInfo, "DetailRefresh", ASPWebShopEnum.wfEnumImageType.wfImageTypeDetailRefresh, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextDetailRefreshButton)

            Me.mSaveBackground(oShopItem, oDlgInfo, "ProductDetail", ASPWebShopEnum.wfEnumImageType.wfImageTypeProductDetailBackGround, oShopItem.wfTagStyleDetailProductDetailBackground)

            ' The template name selected in the dialog. The detail layout is reloaded only when
            ' this name differs from the stored TemplateProduct property.
            oList = oDlgInfo.selectSingleNode("cboTemplate")
            sTemplatePath = oList.text

            lEditionID = 0
            If (oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTemplateProduct, lEditionID, False) <> oList.text) Then
                ' An empty template name skips loading but is still stored, so clearing the
                ' selection leaves the existing DetailProduct rows untouched.
                If (oList.text <> "") Then
                    oDoc = New Sys.Xml.XmlDocument
                    oList = oDlgInfo.selectSingleNode("txtRootPath")
                    ' Forward slashes in the root path become backslashes before msTemplateFile
                    ' appends the template name and \Detail.xml. The first Param node of that file
                    ' holds the layout rows.
                    oDoc.load(msTemplateFile(Replace(oList.text, "/", "\", True), sTemplatePath))
                    oList = oDoc.selectSingleNode("//Param")
                    Me.mbSaveContentStyle(oShopItem, oList, ASPWebShopEnum.wfEnumEntityType.wfEntityTypeDetailProduct)
                End If

                ' The name is read from the dialog again because oList may now point at the
                ' template's Param node. It is stored only after the layout was rewritten, so a
                ' failing load keeps the old name, and the next save tries again.
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTemplateProduct, oDlgInfo.selectSingleNode("cboTemplate").text)
            End If

            ' Each of the two additional info blocks gets its own font and button settings, keyed
            ' by AdditionalInfo1 and AdditionalInfo2.
            Me.mSaveFontInfo(oShopItem, oDlgInfo, "AdditionalInfo1", oShopItem.wfTagStyleDetailProductDetailAdditionalInfo1)
            Me.mSaveOptionButton(oShopItem, oDlgInfo, "AdditionalInfo1", ASPWebShopEnum.wfEnumImageType.wfImageTypeProductDetailAdditional1, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextDetailAdditional1)

            Me.mSaveFontInfo(oShopItem, oDlgInfo, "AdditionalInfo2", oShopItem.wfTagStyleDetailProductDetailAdditionalInfo2)
            Me.mSaveOptionButton(oShopItem, oDlgInfo, "AdditionalInfo2", ASPWebShopEnum.wfEnumImageType.wfImageTypeProductDetailAdditional2, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextDetailAdditional2)

            ' The detail image size is written only for the fields present in the dialog.
            oList = oDlgInfo.selectSingleNode("txtDetailHeight")
            If Not oList Is Nothing Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesDetailImageHeight, oList.text)
            End If
            oList = Nothing
            oList = oDlgInfo.selectSingleNode("txtDetailWidth")
            If Not oList Is Nothing Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesDetailImageWidth, oList.text)
            End If
            oList = Nothing

        End If
        oList = Nothing
        Return True

    End Function

    ''' <summary>
    ''' Saves the B2B login page. Unlike the product detail page, a non-empty template is reloaded
    ''' on every save, not only when it changes.
    ''' </summary>
    Private Function mbSaveB2BLoginPage(ByVal oB2BLoginPage As Sys.Xml.XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean
        Dim oDlgInfo As Sys.Xml.XmlNode
        Dim oList As Sys.Xml.XmlNode
        Dim oDoc As Sys.Xml.XmlDocument
        Dim sTemplatePath As String
        Dim oLang As Object
        Dim oListLang As Sys.Xml.XmlNode

        If Not (oB2BLoginPage Is Nothing) Then

            oDlgInfo = oB2BLoginPage.selectSingleNode("DlgParams")

            Me.mSaveFontInfo(oShopItem, oDlgInfo, "B2BLogin", oShopItem.wfTagStyleDetailB2BLoginPage)

            Me.mSaveBackground(oShopItem, oDlgInfo, "B2BLogin", ASPWebShopEnum.wfEnumImageType.wfImageTypeB2BLoginBackGround, oShopItem.wfTagStyleDetailB2BLoginBackground)

            oList = oDlgInfo.selectSingleNode("cboTemplate")
            sTemplatePath = oList.text

            ' Here the template name, not the root path, has its forward slashes turned into
            ' backslashes before the two are joined.
            sTemplatePath = Replace(sTemplatePath, "/", "\", True)

            If (oList.text <> "") Then
                oDoc = New Sys.Xml.XmlDocument
                oList = oDlgInfo.selectSingleNode("txtRootPath")
                oDoc.load(msTemplateFile(oList.text, sTemplatePath))
                oList = oDoc.selectSingleNode("//Param")
                Me.mbSaveContentStyle(oShopItem, oList, ASPWebShopEnum.wfEnumEntityType.wfEntityTypeDetailB2BLogin)
            End If

            ' Read from the dialog again because oList now points at the template's Param node
            ' whenever a template was loaded.
            oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesB2BLoginTemplate, oDlgInfo.selectSingleNode("cboTemplate").text)

            ' The logo for the internal language is always written; a missing field clears it to
            ' an empty image.
            oList = oDlgInfo.selectSingleNode("txtImageB2BLoginLogo")
            If oList Is Nothing Then
                oShopItem.oImageRef.gbSetImage(oShopItem, "", "", ASPWebShopEnum.wfEnumImageType.wfImageTypeB2BLoginLogo, oShopItem.sLanguageInternal)
            Else
                oShopItem.oImageRef.gbSetImage(oShopItem, oList.text, "", ASPWebShopEnum.wfEnumImageType.wfImageTypeB2BLoginLogo, oShopItem.sLanguageInternal)
            End If

            ' Each other language reads its logo from a field named txtImageB2BLoginLogo_ followed
            ' by the language code. A missing field leaves that language's logo as it was.
            For Each oLang In oShopItem.colLanguages
                If Not (gsCStr(oLang) = oShopItem.sLanguageInternal) Then
                    oListLang = oDlgInfo.selectSingleNode("txtImageB2BLoginLogo_" & gsCStr(oLang))
                    If Not oListLang Is Nothing Then
                        oShopItem.oImageRef.gbSetImage(oShopItem, oListLang.text, "", ASPWebShopEnum.wfEnumImageType.wfImageTypeB2BLoginLogo, gsCStr(oLang))
                    End If
                End If
            Next

        End If
        oList = Nothing
        Return True

    End Function


    ''' <summary>
    ''' Builds the path of a template's Detail.xml. Throws ArgumentException for any segment of the
    ''' template name that contains a colon, or that consists only of dots and spaces with at least
    ''' two dots, such as "..". The root is joined without a separator, so it must end with one:
    ''' root "D:\Templates\" and template "Blue" give "D:\Templates\Blue\Detail.xml".
    ''' </summary>
    Private Shared Function msTemplateFile(ByVal sRootPath As String, ByVal sTemplatePath As String) As String
        For Each sPart As String In sTemplatePath.Split("\"c, "/"c)
            If (sPart.IndexOf(":"c) >= 0) OrElse (sPart.Contains("..") AndAlso sPart.Trim("."c, " "c).Length = 0) Then
                Throw New ArgumentException("Invalid template name.", "sTemplatePath")
            End If
        Next
        Return sRootPath & sTemplatePath & "\Detail.xml"
    End Function

    ''' <summary>
    ''' Replaces all stored rows of lContentType for the shop with the child nodes of oContent, one
    ''' row per node. Deletion comes first. A child that lacks an expected element, or has a
    ''' non-numeric ID or non-boolean flag, makes the call throw after the deletion, leaving only
    ''' the rows saved before it.
    ''' </summary>
    Private Function mbSaveContentStyle(ByVal oShopItem As ASPWebShopItem, ByVal oContent As Sys.Xml.XmlNode, ByVal lContentType As ASPWebShopEnum.wfEnumEntityType) As Boolean
        Dim oInfo As New ASPShopConfigInfo
        Dim oList As Sys.Xml.XmlNode

        oInfo.lType = lContentType
        oInfo.lShopID = oShopItem.lShopID

        oInfo.gbDeleteAllTypeInfo(oShopItem)

        ' One oInfo object is reused for every row, and the fields below are overwritten on each
        ' pass. lEntity is never set here and keeps its initial value.
        For Each oList In oContent.childNodes

            With oInfo
                .lShopID = oShopItem.lShopID
                .lType = lContentType
                .lColumn = CInt(oList.selectSingleNode("ColumnID").text)
                .lRow = CInt(oList.selectSingleNode("RowID").text)

                .lContentID = CInt(oList.selectSingleNode("ContentID").text)
                .sContent = oList.selectSingleNode("Content").text

                ' When the client's database editions do not include ECO2, the placeholders $110$,
                ' $129$, $111$ and $130$ are removed from the content before saving; all other
                ' placeholders are kept.
                If Not gbCheckDBEditions(oShopItem.oClientInfo, "ECO2") Then
                    If InStr(1, .sContent, "$" & 110 & "$", True) > 0 Then
                        .sContent = Replace(.sContent, "$" & 110 & "$", "", True)
                    End If

                    If InStr(1, .sContent, "$" & 129 & "$", True) > 0 Then
                        .sContent = Replace(.sContent, "$" & 129 & "$", "", True)
                    End If

                    If InStr(1, .sContent, "$" & 111 & "$", True) > 0 Then
                        .sContent = Replace(.sContent, "$" & 111 & "$", "", True)
                    End If

                    If InStr(1, .sContent, "$" & 130 & "$", True) > 0 Then
                        .sContent = Replace(.sContent, "$" & 130 & "$", "", True)
                    End If
                End If

                .sTagRow = oList.selectSingleNode("RowTags").text
                .sTagColumn = oList.selectSingleNode("ColumnTags").text

                .bNewRow = CBool(oList.selectSingleNode("NewRow").text)
                .bNewColumn = CBool(oList.selectSingleNode("NewColumn").text)
            End With

            oInfo.gbSaveInfo(oShopItem)
        Next


        oInfo = Nothing

        Return True

    End Function

End Class
