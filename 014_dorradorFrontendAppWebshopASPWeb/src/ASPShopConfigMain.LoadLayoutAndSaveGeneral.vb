' Carries shop configuration between an ASPWebShopItem and the XML of a settings dialog. The mbGet
' functions each append a named section with a DlgParams child to a given root and fill it with
' one element per dialog control. Values come from shop properties, image references and
' registered add-ins. The mbSave functions work the other way: they read a posted section's
' DlgParams children and write each control's text back through oShopItem.oProp.gbSetProperty, the
' memo store, or the shared mSave helpers. Option Strict Off is what allows late-bound calls such
' as selectSingleNode with an Object language key and For Each over colLanguages into a String.
Option Strict Off
Option Explicit On

Imports System.Web
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Attributes
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.SqlClient
Imports dorrador.Sys.ASPTools
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.FileHandling
Imports dorrador.Sys.Memos


Partial Public Class ASPShopConfigMain

    ''' <summary>
    ''' Builds the QuantityAvailable section in four parts: the selected display mode, four text and
    ''' image slots with per-language image variants, the two duration headers, and the remaining
    ''' flags and day counts. Every value is the stored property or image string, so an unset
    ''' property gives an empty element. The function has no path that returns False.
    ''' </summary>
    Private Function mbGetQuantityAvailable(ByVal oXML As dorrador.Sys.Xml.XmlDocument, ByVal oRoot As dorrador.Sys.Xml.XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean

        Dim oXMLNode As dorrador.Sys.Xml.XmlNode
        Dim oXMLLayoutNode As dorrador.Sys.Xml.XmlNode
        Dim oXMLParamNode As dorrador.Sys.Xml.XmlNode

        Dim sImageInfo As String
        Dim sImageInfos() As String
        Dim sImage As String
        Dim sDesc As String
        Dim sValue As String
        Dim i As Integer
        Dim lQuantityAvailableMode As ASPWebShopEnum.wfEnumQuantityAvailableMode

        sImage = ""
        sDesc = ""

        oXMLNode = oXML.createElement("QuantityAvailable")
        oRoot.appendChild(oXMLNode)

        oXMLParamNode = oXML.createElement("DlgParams")
        oXMLNode.appendChild(oXMLParamNode)

        oXMLLayoutNode = oXML.createElement("optQuantity")
        ' An unset property falls back to quantity mode. Any other stored text goes through CInt,
        ' so non-numeric text raises a conversion error instead of producing a default.
        sValue = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesQuantityAvailable)
        If sValue = "" Then
            lQuantityAvailableMode = ASPWebShopEnum.wfEnumQuantityAvailableMode.wfQuantityAvailableQuantity
        Else
            lQuantityAvailableMode = CType(CInt(sValue), ASPWebShopEnum.wfEnumQuantityAvailableMode)
        End If
        ' Maps the mode to the suffix of the radio button name. A stored number that matches none
        ' of the three cases leaves sValue holding that raw text, so a stored "7" produces
        ' "optQuantity7".
        Select Case lQuantityAvailableMode
            Case ASPWebShopEnum.wfEnumQuantityAvailableMode.wfQuantityAvailableQuantity
                sValue = "Available"
            Case ASPWebShopEnum.wfEnumQuantityAvailableMode.wfQuantityAvailableDuration
                sValue = "Duration"
            Case ASPWebShopEnum.wfEnumQuantityAvailableMode.wfQuantityAvailableYesNo
                sValue = "YesNo"
        End Select
        ' For example, duration mode gives the text "optQuantityDuration", which names the option
        ' control to select.
        oXMLLayoutNode.text = "optQuantity" & sValue
        oXMLParamNode.appendChild(oXMLLayoutNode)
        oXMLLayoutNode = Nothing

        ' The four slots rely on the text properties and image types being consecutive enum
        ' members starting at Text1 and QuantityAvailable1. For i = 3 the code reads
        ' wfShopPropertiesQuantityAvailableText1 + 2 and wfImageTypeQuantityAvailable1 + 2.
        For i = 1 To 4
            oXMLLayoutNode = oXML.createElement("txtText" & i)
            oXMLLayoutNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesQuantityAvailableText1 + i - 1)
            oXMLParamNode.appendChild(oXMLLayoutNode)
            oXMLLayoutNode = Nothing

            ' Merken wenigstens der Sprache eines Bildinfo, wegen Exclusion List
            sImageInfo = oShopItem.oImageRef.gsGetImageInfo(oShopItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeQuantityAvailable1 + i - 1, True, oShopItem.sLanguageInternal)
            If sImageInfo <> "" Then
                ' Image info is expected as "image;description". Index 0 becomes the image and
                ' index 1 the description.
                sImageInfos = dorrador.Sys.Tools.StringFunctions.Split(sImageInfo, ";")
                sImage = sImageInfos(0)
                sDesc = sImageInfos(1)
            Else
                ' Both values are cleared so that a slot without image info does not show the
                ' previous slot's image or description.
                sImage = ""
                sDesc = ""
            End If

            oXMLLayoutNode = oXML.createElement("txtImage" & i)
            oXMLLayoutNode.text = sImage
            oXMLParamNode.appendChild(oXMLLayoutNode)
            oXMLLayoutNode = Nothing

            oXMLLayoutNode = oXML.createElement("txtDesc" & i)
            oXMLLayoutNode.text = sDesc
            oXMLParamNode.appendChild(oXMLLayoutNode)
            oXMLLayoutNode = Nothing

            ' Adds image variants for every configured language except the internal one, which was
            ' already written above.
            For Each oLang As Object In oShopItem.colLanguages
                ' Languages are compared as strings through gsCStr, so the internal language is
                ' skipped only on an exact textual match.
                If dorrador.Sys.Tools.DataTypeFunctions.gsCStr(oLang) <> oShopItem.sLanguageInternal Then
                    ' zusätzliche Bilder in den zugelassenen Sprachen
                    sImageInfo = oShopItem.oImageRef.gsGetImageInfo(oShopItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeQuantityAvailable1 + i - 1, True, dorrador.Sys.Tools.DataTypeFunctions.gsCStr(oLang))
                    If sImageInfo <> "" Then
                        sImageInfos = dorrador.Sys.Tools.StringFunctions.Split(sImageInfo, ";")
                        sImage = sImageInfos(0)
                        sDesc = sImageInfos(1)
                    Else
                        ' Only the image is reset here, because only the image path is emitted for
                        ' each extra language.
                        sImage = ""
                    End If

                    ' For example, slot 2 in language "EN" produces the element txtImage2_EN.
                    oXMLLayoutNode = oXML.createElement("txtImage" & i & "_" & dorrador.Sys.Tools.DataTypeFunctions.gsCStr(oLang))
                    oXMLLayoutNode.text = sImage
                    oXMLParamNode.appendChild(oXMLLayoutNode)
                    oXMLLayoutNode = Nothing
                End If
            Next
        Next

        ' The two duration header texts are written once, outside the slot loop, as txtDuration0
        ' and txtDuration1.
        oXMLLayoutNode = oXML.createElement("txtDuration0")
        oXMLLayoutNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesQuantityAvailableText0Header)
        oXMLParamNode.appendChild(oXMLLayoutNode)
        oXMLLayoutNode = Nothing

        oXMLLayoutNode = oXML.createElement("txtDuration1")
        oXMLLayoutNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesQuantityAvailableText1Header)
        oXMLParamNode.appendChild(oXMLLayoutNode)
        oXMLLayoutNode = Nothing

        ' The checkbox and day-count values below are copied as stored, with no defaults. An unset
        ' property therefore yields an empty element that the dialog must interpret.
        oXMLLayoutNode = oXML.createElement("chkUserAvail")
        oXMLLayoutNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesQuantityAvailableUserDef)
        oXMLParamNode.appendChild(oXMLLayoutNode)
        oXMLLayoutNode = Nothing

        oXMLLayoutNode = oXML.createElement("txtDaysIn")
        oXMLLayoutNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesQuantityAvailableIn)
        oXMLParamNode.appendChild(oXMLLayoutNode)
        oXMLLayoutNode = Nothing

        oXMLLayoutNode = oXML.createElement("txtDaysOut")
        oXMLLayoutNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesQuantityAvailableOut)
        oXMLParamNode.appendChild(oXMLLayoutNode)
        oXMLLayoutNode = Nothing

        oXMLLayoutNode = oXML.createElement("chkRestrictOrder")
        oXMLLayoutNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesQuantityAvailableRestrictOrder)
        oXMLParamNode.appendChild(oXMLLayoutNode)
        oXMLLayoutNode = Nothing

        Return True

    End Function

    ''' <summary>
    ''' Builds the MainLayout section, whose DlgParams holds only the stored template selection in
    ''' cboTemplates. Always returns True.
    ''' </summary>
    Private Function mbGetMainLayout(ByVal oXML As dorrador.Sys.Xml.XmlDocument, ByVal oRoot As dorrador.Sys.Xml.XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean

        Dim oXMLNode As dorrador.Sys.Xml.XmlNode
        Dim oXMLLayoutNode As dorrador.Sys.Xml.XmlNode
        Dim oXMLParamNode As dorrador.Sys.Xml.XmlNode

        oXMLNode = oXML.createElement("MainLayout")
        oRoot.appendChild(oXMLNode)

        oXMLParamNode = oXML.createElement("DlgParams")
        oXMLNode.appendChild(oXMLParamNode)

        oXMLLayoutNode = oXML.createElement("cboTemplates")
        oXMLLayoutNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTemplates)
        oXMLParamNode.appendChild(oXMLLayoutNode)
        oXMLLayoutNode = Nothing

        Return True

    End Function

    ''' <summary>
    ''' Builds the AddIns section with one checkbox, image and description per add-in reported by
    ''' ASPWebShopAddIns.gsGetAddInNames, followed by the link-list option buttons. Each
    ''' ";"-separated entry serves two purposes: it is the element-name suffix, and through glCInt
    ''' it is the offset added to wfImageTypeAddIns. An entry "3" therefore yields chkCondition3,
    ''' txtImage3 and txtDesc3, built from image type wfImageTypeAddIns + 3.
    ''' </summary>
    Private Function mbGetAddIns(ByVal oXML As dorrador.Sys.Xml.XmlDocument, ByVal oRoot As dorrador.Sys.Xml.XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean

        Dim oXMLNode As dorrador.Sys.Xml.XmlNode
        Dim oXMLLayoutNode As dorrador.Sys.Xml.XmlNode
        Dim oXMLParamNode As dorrador.Sys.Xml.XmlNode
        Dim sImageInfo As String
        Dim sImageInfos() As String
        Dim sImage As String
        Dim sDesc As String
        Dim sAddIns() As String
        Dim sAddInNames As String
        Dim i As Integer
        Dim sLang As String
        Dim sImagePath As String

        sLang = ""

        oXMLNode = oXML.createElement("AddIns")
        oRoot.appendChild(oXMLNode)

        oXMLParamNode = oXML.createElement("DlgParams")
        oXMLNode.appendChild(oXMLParamNode)

        sAddInNames = ASPWebShopAddIns.gsGetAddInNames(oShopItem)
        sAddIns = dorrador.Sys.Tools.StringFunctions.Split(sAddInNames, ";")
        For i = 0 To dorrador.Sys.Tools.BasicFunctions.UBound(sAddIns)
            oXMLLayoutNode = oXML.createElement("chkCondition" & sAddIns(i))
            ' Every listed add-in is written as checked, using "-1", the numeric form of True in
            ' VB.
            oXMLLayoutNode.text = "-1"
            oXMLParamNode.appendChild(oXMLLayoutNode)
            oXMLLayoutNode = Nothing

            ' The empty language argument requests the add-in's image info without naming a
            ' language. The result is split as "image;description" like the quantity images.
            sImageInfo = oShopItem.oImageRef.gsGetImageInfo(oShopItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeAddIns + dorrador.Sys.Tools.DataTypeFunctions.glCInt(sAddIns(i)), True, "")
            If sImageInfo <> "" Then
                sImageInfos = dorrador.Sys.Tools.StringFunctions.Split(sImageInfo, ";")
                sImage = sImageInfos(0)
                sDesc = sImageInfos(1)
            Else
                ' Clearing both values keeps one add-in's image and description from carrying over
                ' to the next add-in.
                sImage = ""
                sDesc = ""
            End If

            oXMLLayoutNode = oXML.createElement("txtImage" & sAddIns(i))
            oXMLLayoutNode.text = sImage
            oXMLParamNode.appendChild(oXMLLayoutNode)
            oXMLLayoutNode = Nothing

            oXMLLayoutNode = oXML.createElement("txtDesc" & sAddIns(i))
            oXMLLayoutNode.text = sDesc
            oXMLParamNode.appendChild(oXMLLayoutNode)
            oXMLLayoutNode = Nothing

            ' sLang is a String loop variable over a collection of Objects, which relies on Option
            ' Strict Off for the implicit conversion.
            For Each sLang In oShopItem.colLanguages
                If sLang <> oShopItem.sLanguageInternal Then
                    ' zusätzliche Bilder in den zugelassenen Sprachen
                    sImagePath = oShopItem.oImageRef.gsGetImagePath(oShopItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeAddIns + dorrador.Sys.Tools.DataTypeFunctions.glCInt(sAddIns(i)), True, sLang)

                    oXMLLayoutNode = oXML.createElement("txtImage" & sAddIns(i) & "_" & sLang)
                    oXMLLayoutNode.text = sImagePath
                    oXMLParamNode.appendChild(oXMLLayoutNode)
                    oXMLLayoutNode = Nothing
                End If
            Next
        Next

        ' mSetOptionButton writes its controls into the same DlgParams node, after all add-in
        ' elements.
        mSetOptionButton(oShopItem, oXML, oXMLParamNode, "LinkListGroups", ASPWebShopEnum.wfEnumImageType.wfImageTypeLinkListGroups, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextLinklistGroups)
        mSetOptionButton(oShopItem, oXML, oXMLParamNode, "LinkListReports", ASPWebShopEnum.wfEnumImageType.wfImageTypeLinkListReports, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextLinklistReports)

        Return True

    End Function

    ''' <summary>
    ''' Builds the ListPages section: four paging option buttons, the navigation alignment and
    ''' visibility combos, and the rows-per-page value.
    ''' </summary>
    Private Function mbGetListPages(ByVal oXML As dorrador.Sys.Xml.XmlDocument, ByVal oRoot As dorrador.Sys.Xml.XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean

        Dim oXMLNode As dorrador.Sys.Xml.XmlNode
        Dim oXMLLayoutNode As dorrador.Sys.Xml.XmlNode
        Dim oXMLParamNode As dorrador.Sys.Xml.XmlNode

        oXMLNode = oXML.createElement("ListPages")
        oRoot.appendChild(oXMLNode)

        ' DlgParams is filled while still detached and is appended to ListPages only at the end.
        ' It must still be appended before returning, or the section reaches the dialog empty.
        oXMLParamNode = oXML.createElement("DlgParams")
        mSetOptionButton(oShopItem, oXML, oXMLParamNode, "MoveFirst", ASPWebShopEnum.wfEnumImageType.wfImageTypeMoveFirstButton, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextMoveFirstButton)
        mSetOptionButton(oShopItem, oXML, oXMLParamNode, "MovePrevious", ASPWebShopEnum.wfEnumImageType.wfImageTypeMovePreviousButton, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextMovePreviousButton)
        mSetOptionButton(oShopItem, oXML, oXMLParamNode, "MoveNext", ASPWebShopEnum.wfEnumImageType.wfImageTypeMoveNextButton, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextMoveNextButton)
        mSetOptionButton(oShopItem, oXML, oXMLParamNode, "MoveLast", ASPWebShopEnum.wfEnumImageType.wfImageTypeMoveLastButton, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextMoveLastButton)

        ' cboNavAlign
        oXMLLayoutNode = oXML.createElement("cboNavAlign")
        oXMLLayoutNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesNavAlign)
        ' An unset alignment defaults to "1", so the combo always receives a value.
        If oXMLLayoutNode.text = "" Then
            oXMLLayoutNode.text = dorrador.Sys.Tools.DataTypeFunctions.gsCStr(1)
        End If
        oXMLParamNode.appendChild(oXMLLayoutNode)

        ' cboNavShow
        oXMLLayoutNode = oXML.createElement("cboNavShow")
        oXMLLayoutNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesNavShow)
        ' Same default of "1" for navigation visibility when the property is unset.
        If oXMLLayoutNode.text = "" Then
            oXMLLayoutNode.text = dorrador.Sys.Tools.DataTypeFunctions.gsCStr(1)
        End If
        oXMLParamNode.appendChild(oXMLLayoutNode)

        oXMLLayoutNode = oXML.createElement("txtPageRows")
        ' The page-row count gets no default; an unset property yields an empty element.
        oXMLLayoutNode.text = oShopItem.oProp.gsGetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesPageRows)
        oXMLParamNode.appendChild(oXMLLayoutNode)

        oXMLNode.appendChild(oXMLParamNode)

        Return True

    End Function

    ''' <summary>
    ''' Stores one memo per configured language from child elements of oMemoNode that are named
    ''' after each language code. The result is that of the last gbSetMemoText call made. It stays
    ''' False when oMemoNode is Nothing or no language child exists. For example, with languages DE
    ''' and EN but only a DE child, the result is that of the DE save.
    ''' </summary>
    Private Function mbSaveMemo(ByVal oMemoNode As dorrador.Sys.Xml.XmlNode, ByVal oShopItem As ASPWebShopItem, ByVal lMemoType As ASPWebShopEnum.wfEnumMemoType) As Boolean

        Dim sMemo As String
        Dim oXMLChildNode As dorrador.Sys.Xml.XmlNode
        Dim vLang As Object

        ' Memos sichern
        If Not oMemoNode Is Nothing Then
            For Each vLang In oShopItem.colLanguages
                ' The language Object is passed directly as the XPath for selectSingleNode, which
                ' works here only because Option Strict Off allows the late-bound conversion.
                oXMLChildNode = oMemoNode.selectSingleNode(vLang)
                If Not oXMLChildNode Is Nothing Then
                    sMemo = msGetMemo(oXMLChildNode)
                    mbSaveMemo = oShopItem.oMemoRef.gbSetMemoText(oShopItem, lMemoType, sMemo, dorrador.Sys.Tools.DataTypeFunctions.gsCStr(vLang))
                End If
            Next
        End If

    End Function

    Private Function mbSaveLink(ByVal oLink As dorrador.Sys.Xml.XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean

        Dim oXMLParamNode As dorrador.Sys.Xml.XmlNode
        Dim oXMLChildNode As dorrador.Sys.Xml.XmlNode

        Dim sAddress As String
        Dim i As Short

        sAddress = ""

        If Not oLink Is Nothing Then
            oXMLParamNode = oLink.selectSingleNode("DlgParams")
            If Not oXMLParamNode Is Nothing Then
                ' txtAddress
                oXMLChildNode = oXMLParamNode.selectSingleNode("txtAddress")
                If Not oXMLChildNode Is Nothing Then
                    sAddress = oXMLChildNode.text
                End If
                If dorrador.Sys.Tools.StringFunctions.UCase(dorrador.Sys.Tools.StringFunctions.Left(sAddress, 7)) <> dorrador.Sys.Tools.StringFunctions.UCase("http://") AndAlso dorrador.Sys.Tools.StringFunctions.UCase(dorrador.Sys.Tools.StringFunctions.Left(sAddress, 8)) <> dorrador.Sys.Tools.StringFunctions.UCase("https://") Then
                    sAddress = "http://" & sAddress
                End If
                oXMLChildNode = Nothing

                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesLinkAddress, sAddress)

                ' Numbered addresses map to consecutive properties: txtAddress_4 is stored under
                ' wfShopPropertiesLinkAddress1 + 3.
                For i = 1 To 9
                    ' txtAddress_1...9
                    oXMLChildNode = oXMLParamNode.selectSingleNode("txtAddress_" & i)
                    If Not oXMLChildNode Is Nothing Then
                        sAddress = oXMLChildNode.text
                    End If
                    If dorrador.Sys.Tools.StringFunctions.UCase(dorrador.Sys.Tools.StringFunctions.Left(sAddress, 7)) <> dorrador.Sys.Tools.StringFunctions.UCase("http://") AndAlso dorrador.Sys.Tools.StringFunctions.UCase(dorrador.Sys.Tools.StringFunctions.Left(sAddress, 8)) <> dorrador.Sys.Tools.StringFunctions.UCase("https://") Then
                        sAddress = "http://" & sAddress
                    End If
                    oXMLChildNode = Nothing

                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesLinkAddress1 + i - 1, sAddress)
                Next

                ' txtHome
                oXMLChildNode = oXMLParamNode.selectSingleNode("txtHome")
                If Not oXMLChildNode Is Nothing Then
                    sAddress = oXMLChildNode.text
                End If
                If dorrador.Sys.Tools.StringFunctions.UCase(dorrador.Sys.Tools.StringFunctions.Left(sAddress, 7)) <> dorrador.Sys.Tools.StringFunctions.UCase("http://") AndAlso dorrador.Sys.Tools.StringFunctions.UCase(dorrador.Sys.Tools.StringFunctions.Left(sAddress, 8)) <> dorrador.Sys.Tools.StringFunctions.UCase("https://") Then
                    sAddress = "http://" & sAddress
                End If
                oXMLChildNode = Nothing

                ' The home address goes through the same prefix check before it is stored under
                ' wfShopPropertiesHomeAddress.
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesHomeAddress, sAddress)
            End If
        End If
        oXMLChildNode = Nothing
        Return True

    End Function

    ''' <summary>
    ''' Saves the shopping-cart section: font and background styles, AGB and WRR option buttons, SSL
    ''' flags, error-text styles, delivery date and the order-field settings. A missing section is
    ''' ignored. A present section must contain DlgParams, because its children are queried without
    ''' a check. Always returns True.
    ''' </summary>
    Private Function mbSaveShop(ByVal oShop As dorrador.Sys.Xml.XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean

        Dim oXMLParamNode As dorrador.Sys.Xml.XmlNode
        Dim oXMLChildNode As dorrador.Sys.Xml.XmlNode

        If Not oShop Is Nothing Then
            oXMLParamNode = oShop.selectSingleNode("DlgParams")

            ' Warenkorb
            mSaveFontInfo(oShopItem, oXMLParamNode, "CartTitel", oShopItem.wfTagStyleDetailShoppingCartTitel)
            mSaveFontInfo(oShopItem, oXMLParamNode, "CartHeader", oShopItem.wfTagStyleDetailShoppingCartHeader)
            ' The same "CartProducts" control group is applied to five style targets in turn:
            ' product, product font, sum, info text and action button. All five therefore take the
            ' values entered for the product controls.
            mSaveFontInfo(oShopItem, oXMLParamNode, "CartProducts", oShopItem.wfTagStyleDetailShoppingCartProduct)
            mSaveFontInfo(oShopItem, oXMLParamNode, "CartProducts", oShopItem.wfTagStyleDetailShoppingCartProductFont)
            mSaveFontInfo(oShopItem, oXMLParamNode, "CartProducts", oShopItem.wfTagStyleDetailShoppingCartSum)
            mSaveFontInfo(oShopItem, oXMLParamNode, "CartProducts", oShopItem.wfTagStyleDetailShoppingCartInfoText)
            mSaveFontInfo(oShopItem, oXMLParamNode, "CartProducts", oShopItem.wfTagStyleDetailShoppingCartActionButton)
            ' The cart and the ALL button each receive their own background image type and style
            ' target.
            mSaveBackground(oShopItem, oXMLParamNode, "Cart", ASPWebShopEnum.wfEnumImageType.wfImageTypeShoppingCartBackGround, oShopItem.wfTagStyleDetailShoppingCart)
            mSaveBackground(oShopItem, oXMLParamNode, "ButtonALL", ASPWebShopEnum.wfEnumImageType.wfImageTypeShoppingButtonALLBackGround, oShopItem.wfTagStyleDetailShoppingButtonALL)

            ' chkCartUseNoBorder
            oXMLChildNode = oXMLParamNode.selectSingleNode("chkCartUseNoBorder")
            If Not oXMLChildNode Is Nothing Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesCartUseNoBorder, oXMLChildNode.text)
            End If
            ' AGB
            mSaveOptionButton(oShopItem, oXMLParamNode, "CartAGB", ASPWebShopEnum.wfEnumImageType.wfImageTypeCartAGB, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextCartAGB)
            ' chkHideAGB
            oXMLChildNode = oXMLParamNode.selectSingleNode("chkHideAGB")
            If Not oXMLChildNode Is Nothing Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesCartHideAGB, oXMLChildNode.text)
            End If

            ' WRR
            mSaveOptionButton(oShopItem, oXMLParamNode, "CartWRR", ASPWebShopEnum.wfEnumImageType.wfImageTypeCartWRR, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextCartWRR)
            ' chkShowWRR
            oXMLChildNode = oXMLParamNode.selectSingleNode("chkShowWRR")
            If Not oXMLChildNode Is Nothing Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShowWRR, oXMLChildNode.text)
            End If

            ' chkSSLDefault
            oXMLChildNode = oXMLParamNode.selectSingleNode("chkSSLDefault")
            If Not oXMLChildNode Is Nothing Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesSSLDefault, oXMLChildNode.text)
            End If
            ' chkSSLDisallowed
            oXMLChildNode = oXMLParamNode.selectSingleNode("chkSSLDisallowed")
            If Not oXMLChildNode Is Nothing Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesSSLDisallowed, oXMLChildNode.text)
            End If

            ' CartErrorText
            mSaveFontInfo(oShopItem, oXMLParamNode, "CartErrorText", oShopItem.wfTagStyleDetailShoppingCartErrorText)
            mSaveFontInfo(oShopItem, oXMLParamNode, "CartErrorText", oShopItem.wfTagStyleDetailShoppingCartErrorTextFont)

            ' chkCheckCheckSum
            oXMLChildNode = oXMLParamNode.selectSingleNode("chkCheckCheckSum")
            If Not oXMLChildNode Is Nothing Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesCheckCheckSum, oXMLChildNode.text)
            End If

            ' chkShowDeliveryDate
            oXMLChildNode = oXMLParamNode.selectSingleNode("chkShowDeliveryDate")
            If Not oXMLChildNode Is Nothing Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesDeliveryDate, oXMLChildNode.text)
            End If
            ' txtDeliveryDateAddDays
            oXMLChildNode = oXMLParamNode.selectSingleNode("txtDeliveryDateAddDays")
            If Not oXMLChildNode Is Nothing Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesDeliveryDateAddDays, oXMLChildNode.text)
            End If

            ' chkShowOrderField
            oXMLChildNode = oXMLParamNode.selectSingleNode("chkShowOrderField")
            If Not oXMLChildNode Is Nothing Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesOrderField, oXMLChildNode.text)
            End If
            ' txtOrderFieldDesc
            oXMLChildNode = oXMLParamNode.selectSingleNode("txtOrderFieldDesc")
            If Not oXMLChildNode Is Nothing Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextOrderFieldText, oXMLChildNode.text)
            End If

            ' txtOrderFieldInternalName
            oXMLChildNode = oXMLParamNode.selectSingleNode("txtOrderFieldInternalName")
            If Not oXMLChildNode Is Nothing Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesOrderFieldPosFieldName, oXMLChildNode.text)
            End If

            ' txtOrderFieldCondition
            oXMLChildNode = oXMLParamNode.selectSingleNode("txtOrderFieldCondition")
            If Not oXMLChildNode Is Nothing Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesOrderFieldCondition, oXMLChildNode.text)
            End If
            ' cboOrderFieldCheckInput
            oXMLChildNode = oXMLParamNode.selectSingleNode("cboOrderFieldCheckInput")
            If Not oXMLChildNode Is Nothing Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesOrderFieldCheckInput, oXMLChildNode.text)
            End If

            ' txtOrderFieldConditionCustomer
            oXMLChildNode = oXMLParamNode.selectSingleNode("txtOrderFieldConditionCustomer")
            If Not oXMLChildNode Is Nothing Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesOrderFieldConditionCustomer, oXMLChildNode.text)
            End If
        End If
        oXMLChildNode = Nothing
        Return True

    End Function

    ''' <summary>
    ''' Saves the general section: start page, page background, search and status switches, cart
    ''' name, after-order action and main-layout settings. A present section must contain DlgParams,
    ''' chkSearch and chkStatus, because their text is read without a Nothing check. Always returns
    ''' True.
    ''' </summary>
    Private Function mbSaveGeneral(ByVal oGeneral As dorrador.Sys.Xml.XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean

        Dim oXMLParamNode As dorrador.Sys.Xml.XmlNode
        Dim oXMLChildNode As dorrador.Sys.Xml.XmlNode

        ' Allgemein
        If Not oGeneral Is Nothing Then
            oXMLParamNode = oGeneral.selectSingleNode("DlgParams")

            ' cboStart
            mSaveOptionCombo(oShopItem, oXMLParamNode, "Start", ASPWebShopEnum.wfEnumImageType.wfImageTypeStart)

            ' Body
            mSaveBackground(oShopItem, oXMLParamNode, "General", ASPWebShopEnum.wfEnumImageType.wfImageTypeBodyBackGround, oShopItem.wfStyleTypePage)

            ' chkSearch
            oXMLChildNode = oXMLParamNode.selectSingleNode("chkSearch")
            oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesSearchEnabled, oXMLChildNode.text)
            ' cboCartName
            oXMLChildNode = oXMLParamNode.selectSingleNode("cboCartName")
            ' Unlike most optional controls, a missing cart-name combo does not leave the property
            ' unchanged. It resets the cart name to "0".
            If oXMLChildNode Is Nothing Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesCartName, dorrador.Sys.Tools.DataTypeFunctions.gsCStr(0))
            Else
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesCartName, oXMLChildNode.text)
            End If
            ' cmdSearch
            mSaveOptionButton(oShopItem, oXMLParamNode, "Search", ASPWebShopEnum.wfEnumImageType.wfImageTypeSearchButton, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextSearchButton)

            ' chkStatus
            oXMLChildNode = oXMLParamNode.selectSingleNode("chkStatus")
            oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesStatusEnabled, oXMLChildNode.text)

            ' cboAfterOrder
            oXMLChildNode = oXMLParamNode.selectSingleNode("cboAfterOrder")
            ' A missing after-order combo likewise resets the property, here to "1".
            If oXMLChildNode Is Nothing Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesAfterOrder, dorrador.Sys.Tools.DataTypeFunctions.gsCStr(1))
            Else
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesAfterOrder, oXMLChildNode.text)
            End If

            ' chkSpecialMainLayout
            oXMLChildNode = oXMLParamNode.selectSingleNode("chkSpecialMainLayout")
            ' The remaining general controls are optional: a missing element leaves the stored
            ' property unchanged.
            If Not oXMLChildNode Is Nothing Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesSpecialMainLayout, oXMLChildNode.text)
            End If

            ' txtMainLayoutWidth
            oXMLChildNode = oXMLParamNode.selectSingleNode("txtMainLayoutWidth")
            If Not oXMLChildNode Is Nothing Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesMainWidth, oXMLChildNode.text)
            End If

            ' cboMainAlign
            oXMLChildNode = oXMLParamNode.selectSingleNode("cboMainAlign")
            If Not oXMLChildNode Is Nothing Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesMainAlign, oXMLChildNode.text)
            End If

            ' chkHideB2C
            oXMLChildNode = oXMLParamNode.selectSingleNode("chkHideB2C")
            If Not oXMLChildNode Is Nothing Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesHideB2C, oXMLChildNode.text)
            End If

            ' chkPaymentWithPrice
            oXMLChildNode = oXMLParamNode.selectSingleNode("chkPaymentWithPrice")
            If Not oXMLChildNode Is Nothing Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesPaymentWithPrice, oXMLChildNode.text)
            End If
            oXMLParamNode = Nothing
        End If
        Return True

    End Function

    ''' <summary>
    ''' Saves B2B login settings, but only for databases that pass the "ECO2" edition check. Without
    ''' that edition the login mode is forced to wfB2BLoginModeNo, whatever was posted. Nothing
    ''' happens when the section itself is missing. Always returns True.
    ''' </summary>
    Private Function mbSaveB2BLogin(ByVal oB2BLogin As dorrador.Sys.Xml.XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean

        Dim oXMLParamNode As dorrador.Sys.Xml.XmlNode
        Dim oXMLChildNode As dorrador.Sys.Xml.XmlNode

        If Not oB2BLogin Is Nothing Then
            ' The edition check runs before DlgParams is read, so without the edition none of the
            ' posted B2B controls are applied.
            If dorrador.Sys.Permissions.Editions.gbCheckDBEditions(oShopItem.oClientInfo, "ECO2") Then
                ' nur wenn ECO2 kann B2BLogin aktiviert werden
                oXMLParamNode = oB2BLogin.selectSingleNode("DlgParams")

                ' cboB2BLogin
                oXMLChildNode = oXMLParamNode.selectSingleNode("cboB2BLogin")
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesB2BLogin, oXMLChildNode.text)

                ' cmdB2BLogin
                mSaveOptionButton(oShopItem, oXMLParamNode, "B2BLogin", ASPWebShopEnum.wfEnumImageType.wfImageTypeB2BLoginButton, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextB2BLoginButton)

                ' cmdB2BLogoff
                mSaveOptionButton(oShopItem, oXMLParamNode, "B2BLogoff", ASPWebShopEnum.wfEnumImageType.wfImageTypeB2BLogoffButton, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextB2BLogoffButton)

                ' cmdGetPWD
                mSaveOptionButton(oShopItem, oXMLParamNode, "GetPWD", ASPWebShopEnum.wfEnumImageType.wfImageTypeB2BGetPWD, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextB2BGetPWD)

                ' cmdCreateReadOnly
                mSaveOptionButton(oShopItem, oXMLParamNode, "CreateReadOnly", ASPWebShopEnum.wfEnumImageType.wfImageTypeB2BGetCreateReadOnly, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextB2BGetCreateReadOnly)

                ' chkShowLinkList
                oXMLChildNode = oXMLParamNode.selectSingleNode("chkShowLinkList")
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShowLinklist, oXMLChildNode.text)

                ' chkPWDMailHTML
                oXMLChildNode = oXMLParamNode.selectSingleNode("chkPWDMailHTML")
                If Not oXMLChildNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesPWDMailHTML, oXMLChildNode.text)
                End If

                ' chkShowDeliveryAddresses
                oXMLChildNode = oXMLParamNode.selectSingleNode("chkShowDeliveryAddresses")
                If Not oXMLChildNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShowDeliveryAddresses, oXMLChildNode.text)
                End If
                oXMLParamNode = Nothing
            Else
                ' Writes the "no B2B login" mode as text through gsCStr, matching how the other
                ' properties are stored as strings.
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesB2BLogin, dorrador.Sys.Tools.DataTypeFunctions.gsCStr(ASPWebShopEnum.wfEnumB2BLoginMode.wfB2BLoginModeNo))
            End If
        End If
        Return True

    End Function

End Class
