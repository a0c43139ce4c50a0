' Moves shop settings between an ASPWebShopItem and the XML parameter node of a configuration
' dialog, and rebuilds the shop's cached HTML. The mSet routines read image paths, the start
' action and CSS style values from the shop item and append them as child elements whose names are
' a control prefix plus sCtlName. The mSave routines look up those same element names and write
' the values back, so the names in each Set/Save pair must stay identical. mbSaveCache renders the
' shop's HTML fragments once per shop language and stores each in a memo column of
' tdWebshopLanguages.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Imports dorrador.Sys.Data
Imports dorrador.Sys.Xml
Imports dorrador.Sys
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Data.Fields
Imports dorrador.FrontendApp.Webshop
Imports dorrador.FrontendApp.Webshop.ASPWebshop.ASPWebShopEnum
Imports dorrador.Webshop
Imports dorrador.FrontendApp.Webshop.ASPWebshop.ASPWebShopFiles
Imports dorrador.FrontendApp.ERP
Imports dorrador.ERP.BaseData
Imports dorrador.BaseData
Imports dorrador.Components.Webshop
Imports dorrador.Addins.Webshop

Imports System.Xml.XPath
Imports dorrador.Sys.Windows
Imports dorrador.Components.Base
Imports dorrador.ERP.ArticleData.units
Imports dorrador.Products.ArticleData.prices
Imports dorrador.Sys.Util
Imports dorrador.Sys.Tools

Imports dorrador.Sys.Email.WebMailTools

Partial Public Class ASPShopConfigMain

    ''' <summary>
    ''' Applies an image-or-text choice from the dialog, keyed by the "optAction" &amp; sCtlName
    ''' element, whose text is the full option name, e.g. "optActionStartImage" or
    ''' "optActionStartText" when sCtlName is "Start". Image stores the internal-language image from
    ''' txtImage&lt;ctl&gt;, blanks property lPropID, then sets other languages from
    ''' txtImage&lt;ctl&gt;_&lt;language&gt;. Text clears the internal-language image and stores the
    ''' text in lPropID. A missing action element or any other value changes nothing.
    ''' </summary>
    Private Sub mSaveOptionButton(ByVal oShopItem As ASPWebShopItem, ByVal oDlgParamsNode As XmlNode, ByVal sCtlName As String, ByVal lImageType As wfEnumImageType, ByVal lPropID As wfEnumShopProperties)
        Dim oActionNode As XmlNode = oDlgParamsNode.selectSingleNode("optAction" & sCtlName)
        If Not oActionNode Is Nothing Then
            Dim oNode As XmlNode
            Dim vLanguage As Object
            Select Case oActionNode.text
                Case "optAction" & sCtlName & "Image"
                    oNode = oDlgParamsNode.selectSingleNode("txtImage" & sCtlName)
                    If Not oNode Is Nothing Then
                        ' The empty third argument is passed the same way in every gbSetImage call
                        ' in this file.
                        oShopItem.oImageRef.gbSetImage(oShopItem, oNode.text, "", lImageType, oShopItem.sLanguageInternal)
                        oShopItem.oProp.gbSetProperty(oShopItem, lPropID, "")
                        ' Skips the internal language, which was set above from the element
                        ' without a language suffix. A language whose suffixed element is absent
                        ' keeps its current image.
                        For Each vLanguage In oShopItem.colLanguages
                            If DataTypeFunctions.gsCStr(vLanguage) <> oShopItem.sLanguageInternal Then
                                oNode = oDlgParamsNode.selectSingleNode("txtImage" & sCtlName & "_" & DataTypeFunctions.gsCStr(vLanguage))
                                If Not oNode Is Nothing Then oShopItem.oImageRef.gbSetImage(oShopItem, oNode.text, "", lImageType, DataTypeFunctions.gsCStr(vLanguage))
                            End If
                        Next
                    Else
                        ' Without a txtImage element, the internal image and the property are both
                        ' blanked. Other-language images are left unchanged.
                        oShopItem.oImageRef.gbSetImage(oShopItem, "", "", lImageType, oShopItem.sLanguageInternal)
                        oShopItem.oProp.gbSetProperty(oShopItem, lPropID, "")
                    End If
                ' The Text branch clears only the internal-language image. Images stored for other
                ' languages stay in place.
                Case "optAction" & sCtlName & "Text"
                    oNode = oDlgParamsNode.selectSingleNode("txtText" & sCtlName)
                    If Not oNode Is Nothing Then
                        oShopItem.oImageRef.gbSetImage(oShopItem, "", "", lImageType, oShopItem.sLanguageInternal)
                        oShopItem.oProp.gbSetProperty(oShopItem, lPropID, oNode.text)
                    Else
                        oShopItem.oImageRef.gbSetImage(oShopItem, "", "", lImageType, oShopItem.sLanguageInternal)
                        oShopItem.oProp.gbSetProperty(oShopItem, lPropID, "")
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Fills the dialog for an image-or-action combo. It writes txtImage&lt;ctl&gt; for the
    ''' internal language, txtImage&lt;ctl&gt;_&lt;language&gt; for each other language,
    ''' cboType&lt;ctl&gt; with the start action, and optAction&lt;ctl&gt; with the selected option.
    ''' Only sCtlName "Start" reads a start action (slot 1). For any other name, lStartAction keeps
    ''' its default zero and the optAction element gets empty text.
    ''' </summary>
    Private Sub mSetOptionCombo(ByVal oShopItem As ASPWebShopItem, ByVal oXML As XmlDocument, ByVal oDlgParamsNode As XmlNode, ByVal sCtlName As String, ByVal lImageType As wfEnumImageType)
        Dim lStartAction As wfEnumStartActionType
        Dim oNode As XmlNode
        ' The empty language argument is used for the internal language. The loop below passes
        ' each other language explicitly, matching the suffixed element names mSaveOptionCombo
        ' reads.
        Dim sPath As String = oShopItem.oImageRef.gsGetImagePath(oShopItem, lImageType, True, "")
        Dim vLanguage As Object

        Select Case sCtlName
            Case "Start"
                lStartAction = ASPWebShopStartAction.glGetStartAction(oShopItem, 1)
        End Select

        oNode = oXML.createElement("txtImage" & sCtlName)
        oNode.text = sPath
        oDlgParamsNode.appendChild(oNode)
        oNode = Nothing

        For Each vLanguage In oShopItem.colLanguages
            If DataTypeFunctions.gsCStr(vLanguage) <> oShopItem.sLanguageInternal Then
                sPath = oShopItem.oImageRef.gsGetImagePath(oShopItem, lImageType, True, DataTypeFunctions.gsCStr(vLanguage))
                oNode = oXML.createElement("txtImage" & sCtlName & "_" & DataTypeFunctions.gsCStr(vLanguage))
                oNode.text = sPath
                oDlgParamsNode.appendChild(oNode)
                oNode = Nothing
            End If
        Next

        ' The enum value is written as a string. mSaveOptionCombo compares it in string form and
        ' converts it back with CInt.
        oNode = oXML.createElement("cboType" & sCtlName)
        oNode.text = DataTypeFunctions.gsCStr(lStartAction)
        oDlgParamsNode.appendChild(oNode)
        oNode = Nothing

        oNode = oXML.createElement("optAction" & sCtlName)
        Select Case sCtlName
            Case "Start"
                ' Produces "optActionStartImage" when the stored action is the image action and
                ' "optActionStartAction" otherwise, which are the two values mSaveOptionCombo
                ' matches.
                oNode.text = "optAction" & sCtlName & BasicFunctions.IIf(lStartAction = wfEnumStartActionType.wfStartActionImage, "Image", "Action")
        End Select
        oDlgParamsNode.appendChild(oNode)
        oNode = Nothing
    End Sub

    ''' <summary>
    ''' Reverse of mSetOptionCombo. It expects optAction&lt;ctl&gt; to be present, and for the Image
    ''' choice txtImage&lt;ctl&gt;, because their text is read directly. Image stores the
    ''' per-language images and, for "Start", sets start action slot 1 to the image action. Action
    ''' stores the cboType&lt;ctl&gt; value as the start action.
    ''' </summary>
    Private Sub mSaveOptionCombo(ByVal oShopItem As ASPWebShopItem, ByVal oDlgParamsNode As XmlNode, ByVal sCtlName As String, ByVal lImageType As wfEnumImageType)
        Dim oActionNode As XmlNode = oDlgParamsNode.selectSingleNode("optAction" & sCtlName)
        Dim oNode As XmlNode
        Dim vLanguage As Object

        Select Case oActionNode.text
            Case "optAction" & sCtlName & "Image"
                oNode = oDlgParamsNode.selectSingleNode("txtImage" & sCtlName)
                oShopItem.oImageRef.gbSetImage(oShopItem, oNode.text, "", lImageType, oShopItem.sLanguageInternal)
                For Each vLanguage In oShopItem.colLanguages
                    If DataTypeFunctions.gsCStr(vLanguage) <> oShopItem.sLanguageInternal Then
                        oNode = oDlgParamsNode.selectSingleNode("txtImage" & sCtlName & "_" & DataTypeFunctions.gsCStr(vLanguage))
                        ' Languages without a suffixed element keep their existing image.
                        If Not oNode Is Nothing Then oShopItem.oImageRef.gbSetImage(oShopItem, oNode.text, "", lImageType, DataTypeFunctions.gsCStr(vLanguage))
                    End If
                Next
                Select Case sCtlName
                    Case "Start"
                        ' The start action is set after the images so that slot 1 points at the
                        ' image action whose images are now stored.
                        ASPWebShopStartAction.gbSetStartAction(oShopItem, wfEnumStartActionType.wfStartActionImage, 1)
                End Select
            Case "optAction" & sCtlName & "Action"
                oNode = oDlgParamsNode.selectSingleNode("cboType" & sCtlName)
                Select Case sCtlName
                    Case "Start"
                        ' The external action is recognised by comparing cboType's text with the
                        ' enum's string form. The Editions check against "ECO2" then decides which
                        ' of the two gbSetStartAction calls runs.
                        If oNode.text = DataTypeFunctions.gsCStr(wfEnumStartActionType.wfStartActionExternal) Then
                            If Not Editions.gbCheckDBEditions(oShopItem.oClientInfo, "ECO2") Then
                                ASPWebShopStartAction.gbSetStartAction(oShopItem, wfEnumStartActionType.wfStartActionExternal, 1)
                            Else
                                ASPWebShopStartAction.gbSetStartAction(oShopItem, CInt(oNode.text), 1)
                            End If
                        Else
                            ' Non-external choices are converted with CInt, so cboType must hold a
                            ' numeric enum value.
                            ASPWebShopStartAction.gbSetStartAction(oShopItem, CInt(oNode.text), 1)
                        End If
                End Select
        End Select

        oActionNode = Nothing
        oNode = Nothing
    End Sub

    ''' <summary>
    ''' Loads the style cache for sStyleClass once and passes it to every gsGetStyleInfo2 lookup,
    ''' then writes one element per CSS property. Checkbox elements hold "-1" for checked and "" for
    ''' unchecked. Matching is case-insensitive because values are upper-cased, so "bold" and "Bold"
    ''' both tick chkStyleBold.
    ''' </summary>
    Private Sub mSetFontInfo(ByVal oShopItem As ASPWebShopItem, ByVal oXML As XmlDocument, ByVal oDlgParamsNode As XmlNode, ByVal sCtlName As String, ByVal sStyleClass As String)
        Dim oNode As XmlNode
        Dim rsStyles As Recordset = ASPWebShopStyles.grsGetStyleCache(oShopItem, sStyleClass)

        oNode = oXML.createElement("cboFont" & sCtlName)
        oNode.text = ASPWebShopStyles.gsGetStyleInfo2(oShopItem, sStyleClass, "FONT-FAMILY", rsStyles)
        oDlgParamsNode.appendChild(oNode)

        oNode = oXML.createElement("cboFontSize" & sCtlName)
        oNode.text = ASPWebShopStyles.gsGetStyleInfo2(oShopItem, sStyleClass, "FONT-SIZE", rsStyles)
        oDlgParamsNode.appendChild(oNode)

        oNode = oXML.createElement("chkStyleBold" & sCtlName)
        Dim sValue As String
        If StringFunctions.UCase(ASPWebShopStyles.gsGetStyleInfo2(oShopItem, sStyleClass, "FONT-WEIGHT", rsStyles)) = "BOLD" Then
            oNode.text = "-1"
        Else
            oNode.text = ""
        End If
        oDlgParamsNode.appendChild(oNode)

        oNode = oXML.createElement("chkStyleItalic" & sCtlName)
        If StringFunctions.UCase(ASPWebShopStyles.gsGetStyleInfo2(oShopItem, sStyleClass, "FONT-STYLE", rsStyles)) = "ITALIC" Then
            oNode.text = "-1"
        Else
            oNode.text = ""
        End If
        oDlgParamsNode.appendChild(oNode)

        oNode = oXML.createElement("chkStyleUnderline" & sCtlName)
        If StringFunctions.UCase(ASPWebShopStyles.gsGetStyleInfo2(oShopItem, sStyleClass, "TEXT-DECORATION", rsStyles)) = "UNDERLINE" Then
            oNode.text = "-1"
        Else
            oNode.text = ""
        End If
        oDlgParamsNode.appendChild(oNode)

        oNode = oXML.createElement("txtColorFont" & sCtlName)
        sValue = ASPWebShopStyles.gsGetStyleInfo2(oShopItem, sStyleClass, "COLOR", rsStyles)
        oNode.text = sValue
        oDlgParamsNode.appendChild(oNode)
        oNode = Nothing

        oNode = oXML.createElement("txtColorFontBack" & sCtlName)
        sValue = ASPWebShopStyles.gsGetStyleInfo2(oShopItem, sStyleClass, "BACKGROUND-COLOR", rsStyles)
        oNode.text = sValue
        oDlgParamsNode.appendChild(oNode)
        oNode = Nothing

        oNode = oXML.createElement("cboAlignBack" & sCtlName)
        oNode.text = ASPWebShopStyles.gsGetStyleInfo2(oShopItem, sStyleClass, "TEXT-ALIGN", rsStyles)
        oDlgParamsNode.appendChild(oNode)

        oNode = oXML.createElement("cboDifferenceLeft" & sCtlName)
        ' A control name whose second-to-last character is "_" carries a trailing digit that
        ' selects property 2000 plus that digit. For example, "Group_3" has length 7, Mid at
        ' position 6 is "_", and property 2003 is read. Other names get an empty value. A
        ' non-digit last character after "_" would fail in CDbl.
        If StringFunctions.Mid(sCtlName, StringFunctions.Len(sCtlName) + 1 - 2, 1) = "_" Then
            sValue = oShopItem.oProp.gsGetProperty(oShopItem, CInt(2000 + CDbl(StringFunctions.Right(sCtlName, 1))), 0, False)
        Else
            sValue = ""
        End If
        oNode.text = sValue
        oDlgParamsNode.appendChild(oNode)
    End Sub

    ''' <summary>
    ''' Deletes the stored style for sStyleClass first, so the class ends up holding only what this
    ''' call writes. If oDlgParamsNode is Nothing, the style is just deleted. Each missing element
    ''' writes an empty value for its property rather than leaving the old one.
    ''' </summary>
    Private Sub mSaveFontInfo(ByVal oShopItem As ASPWebShopItem, ByVal oDlgParamsNode As XmlNode, ByVal sCtlName As String, ByVal sStyleClass As String)
        ASPWebShopStyles.gbDeleteStyle(oShopItem, sStyleClass)
        Dim oNode As XmlNode

        If oDlgParamsNode Is Nothing Then
        Else
            oNode = oDlgParamsNode.selectSingleNode("cboFont" & sCtlName)
            If Not oNode Is Nothing Then
                ASPWebShopStyles.gbSetStyleInfo(oShopItem, sStyleClass, "FONT-FAMILY", oNode.text, False)
            Else
                ASPWebShopStyles.gbSetStyleInfo(oShopItem, sStyleClass, "FONT-FAMILY", "", False)
            End If
            oNode = Nothing

            oNode = oDlgParamsNode.selectSingleNode("cboFontSize" & sCtlName)
            If Not oNode Is Nothing Then
                ASPWebShopStyles.gbSetStyleInfo(oShopItem, sStyleClass, "FONT-SIZE", oNode.text, False)
            Else
                ASPWebShopStyles.gbSetStyleInfo(oShopItem, sStyleClass, "FONT-SIZE", "", False)
            End If
            oNode = Nothing

            oNode = oDlgParamsNode.selectSingleNode("chkStyleBold" & sCtlName)
            If Not oNode Is Nothing Then
                ' Checked is "-1", the value mSetFontInfo writes. Unchecked bold stores an empty
                ' value.
                ASPWebShopStyles.gbSetStyleInfo(oShopItem, sStyleClass, "FONT-WEIGHT", BasicFunctions.IIf(oNode.text = "-1", "BOLD", ""), False)
            Else
                ASPWebShopStyles.gbSetStyleInfo(oShopItem, sStyleClass, "FONT-WEIGHT", "", False)
            End If
            oNode = Nothing

            oNode = oDlgParamsNode.selectSingleNode("chkStyleItalic" & sCtlName)
            If Not oNode Is Nothing Then
                ASPWebShopStyles.gbSetStyleInfo(oShopItem, sStyleClass, "FONT-STYLE", BasicFunctions.IIf(oNode.text = "-1", "ITALIC", ""), False)
            Else
                ASPWebShopStyles.gbSetStyleInfo(oShopItem, sStyleClass, "FONT-STYLE", "", False)
            End If
            oNode = Nothing

            oNode = oDlgParamsNode.selectSingleNode("chkStyleUnderline" & sCtlName)
            If Not oNode Is Nothing Then
                ' Unlike bold and italic, an unchecked underline stores "NONE". An empty value is
                ' stored only when the element is absent.
                ASPWebShopStyles.gbSetStyleInfo(oShopItem, sStyleClass, "TEXT-DECORATION", BasicFunctions.IIf(oNode.text = "-1", "UNDERLINE", "NONE"), False)
            Else
                ASPWebShopStyles.gbSetStyleInfo(oShopItem, sStyleClass, "TEXT-DECORATION", "", False)
            End If
            oNode = Nothing

            oNode = oDlgParamsNode.selectSingleNode("txtColorFont" & sCtlName)
            If Not oNode Is Nothing Then
                ASPWebShopStyles.gbSetStyleInfo(oShopItem, sStyleClass, "COLOR", oNode.text, False)
            Else
                ASPWebShopStyles.gbSetStyleInfo(oShopItem, sStyleClass, "COLOR", "", False)
            End If
            oNode = Nothing

            oNode = oDlgParamsNode.selectSingleNode("txtColorFontBack" & sCtlName)
            If Not oNode Is Nothing Then
                ASPWebShopStyles.gbSetStyleInfo(oShopItem, sStyleClass, "BACKGROUND-COLOR", oNode.text, False)
            Else
                ASPWebShopStyles.gbSetStyleInfo(oShopItem, sStyleClass, "BACKGROUND-COLOR", "", False)
            End If
            oNode = Nothing

            oNode = oDlgParamsNode.selectSingleNode("cboAlignBack" & sCtlName)
            If Not oNode Is Nothing Then
                ASPWebShopStyles.gbSetStyleInfo(oShopItem, sStyleClass, "TEXT-ALIGN", oNode.text, False)
            Else
                ASPWebShopStyles.gbSetStyleInfo(oShopItem, sStyleClass, "TEXT-ALIGN", "", False)
            End If
            oNode = Nothing

            oNode = oDlgParamsNode.selectSingleNode("cboDifferenceLeft" & sCtlName)
            ' Nothing is written when cboDifferenceLeft is absent. When it is present, the same
            ' "_digit" suffix rule as in mSetFontInfo picks the property; for example, "Group_3"
            ' writes the text to property 2003. Other names blank wfShopPropertiesLevelDifference
            ' instead.
            If Not oNode Is Nothing Then
                If StringFunctions.Mid(sCtlName, StringFunctions.Len(sCtlName) + 1 - 2, 1) = "_" Then
                    oShopItem.oProp.gbSetProperty(oShopItem, CInt(2000 + CDbl(StringFunctions.Right(sCtlName, 1))), oNode.text)
                Else
                    oShopItem.oProp.gbSetProperty(oShopItem, wfEnumShopProperties.wfShopPropertiesLevelDifference, "")
                End If
            End If
            oNode = Nothing

            ' A "FONT." class is saved a second time under the matching "A." class, e.g.
            ' "FONT.Title" becomes "A.Title", using the same dialog values. The recursion stops
            ' after one level because the new name no longer starts with "FONT.". The second call
            ' also deletes the "A." style before rewriting it.
            If StringFunctions.Left(sStyleClass, 5) = "FONT." Then
                sStyleClass = StringFunctions.Replace(sStyleClass, "FONT.", "A.", True)
                mSaveFontInfo(oShopItem, oDlgParamsNode, sCtlName, sStyleClass)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the shop's Modulation, then for each row of tdWebshopLanguages renders the header,
    ''' link list, product list, product list entry, subgroup entry, product detail, two additional
    ''' parts and styles. Each result goes into its own memo column of that language's row. It
    ''' returns True whenever it finishes; the shown code has no False path.
    ''' </summary>
    Private Function mbSaveCache(ByVal oShopItem As ASPWebShopItem) As Boolean
        oShopItem.sModulation = DataMethods.gsGetDBValue(oShopItem.oClientInfo, "Modulation", "tdWebshop", "WebShopID=" & oShopItem.lShopID, "", wfEnumDataSources.wfDataSourceData)
        Dim rsLanguages As Recordset = DataMethods.grsGetDBRecordset(oShopItem.oClientInfo, "ShopLanguage", "tdWebshopLanguages", "WebShopID=" & oShopItem.lShopID, "", "", wfEnumDataSources.wfDataSourceData)

        Do While Not rsLanguages.EOF
            oShopItem.sLanguage = DataTypeFunctions.gsCStr(rsLanguages.Fields("ShopLanguage").Value)
            ' bSaveforCache is raised for the whole set of renders of one language and lowered at
            ' the end of that language's iteration.
            oShopItem.bSaveforCache = True
            oShopItem.sShop = DataTypeFunctions.gsCStr(oShopItem.lShopID)
            ' sClientID is replaced with the cache client ID before rendering. The shown code does
            ' not restore it after the loop, so oClientInfo keeps the cache client ID when the
            ' method returns.
            oShopItem.oClientInfo.sClientID = oShopItem.wfCacheClientID

            Dim sHTML As String = ASPWebShopHeader.gsGetDetail(oShopItem)
            ' The row is selected by the numeric shop ID and the language, with single quotes
            ' doubled for the SQL literal. For example, a language value "x'y" becomes 'x''y'.
            DataMethods2.gbUpdateMemo(oShopItem.oClientInfo, "tdWebshopLanguages", "HTMLHeaderCache", sHTML, "WebShopID=" & oShopItem.lShopID & " AND ShopLanguage = '" & StringFunctions.Replace(oShopItem.sLanguage, "'", "''", True) & "'")

            sHTML = ASPWebShopLinkList.gsGetDetail(oShopItem)
            DataMethods2.gbUpdateMemo(oShopItem.oClientInfo, "tdWebshopLanguages", "HTMLLinkListCache", sHTML, "WebShopID=" & oShopItem.lShopID & " AND ShopLanguage = '" & StringFunctions.Replace(oShopItem.sLanguage, "'", "''", True) & "'")

            ' gsGetDetail is called twice with different lType values: wfActionProducts here for
            ' the product-list cache, and wfActionProductDetails below for the detail cache. lType
            ' is left at the last value after the loop.
            oShopItem.lType = wfEnumActionType.wfActionProducts
            sHTML = ASPWebShopDetail.gsGetDetail(oShopItem)
            DataMethods2.gbUpdateMemo(oShopItem.oClientInfo, "tdWebshopLanguages", "HTMLDetailProductListCache", sHTML, "WebShopID=" & oShopItem.lShopID & " AND ShopLanguage = '" & StringFunctions.Replace(oShopItem.sLanguage, "'", "''", True) & "'")

            sHTML = ASPWebShopProductList.gsGetProductsEntry(oShopItem)
            DataMethods2.gbUpdateMemo(oShopItem.oClientInfo, "tdWebshopLanguages", "HTMLDetailProductListEntryCache", sHTML, "WebShopID=" & oShopItem.lShopID & " AND ShopLanguage = '" & StringFunctions.Replace(oShopItem.sLanguage, "'", "''", True) & "'")

            ' Without a ProductCatalog property, an empty string is stored, which overwrites any
            ' earlier subgroup cache for this language.
            If oShopItem.oProp.gsGetProperty(oShopItem, wfEnumShopProperties.wfShopPropertiesProductCatalog, 0, False) = "" Then
                sHTML = ""
            Else
                sHTML = ASPWebShopSubGroups.gsGetSubGroupEntry(oShopItem)
            End If
            DataMethods2.gbUpdateMemo(oShopItem.oClientInfo, "tdWebshopLanguages", "HTMLDetailSubGroupEntryCache", sHTML, "WebShopID=" & oShopItem.lShopID & " AND ShopLanguage = '" & StringFunctions.Replace(oShopItem.sLanguage, "'", "''", True) & "'")

            oShopItem.lType = wfEnumActionType.wfActionProductDetails
            sHTML = ASPWebShopDetail.gsGetDetail(oShopItem)
            DataMethods2.gbUpdateMemo(oShopItem.oClientInfo, "tdWebshopLanguages", "HTMLDetailProductDetailCache", sHTML, "WebShopID=" & oShopItem.lShopID & " AND ShopLanguage = '" & StringFunctions.Replace(oShopItem.sLanguage, "'", "''", True) & "'")

            sHTML = ASPWebShopLinkList.gsGetDetailAddition(oShopItem, 1)
            DataMethods2.gbUpdateMemo(oShopItem.oClientInfo, "tdWebshopLanguages", "HTMLAdditionalPart1", sHTML, "WebShopID=" & oShopItem.lShopID & " AND ShopLanguage = '" & StringFunctions.Replace(oShopItem.sLanguage, "'", "''", True) & "'")

            sHTML = ASPWebShopLinkList.gsGetDetailAddition(oShopItem, 2)
            DataMethods2.gbUpdateMemo(oShopItem.oClientInfo, "tdWebshopLanguages", "HTMLAdditionalPart2", sHTML, "WebShopID=" & oShopItem.lShopID & " AND ShopLanguage = '" & StringFunctions.Replace(oShopItem.sLanguage, "'", "''", True) & "'")

            sHTML = ASPWebShopStyles.gsGetStyles(oShopItem)
            DataMethods2.gbUpdateMemo(oShopItem.oClientInfo, "tdWebshopLanguages", "HTMLStyles", sHTML, "WebShopID=" & oShopItem.lShopID & " AND ShopLanguage = '" & StringFunctions.Replace(oShopItem.sLanguage, "'", "''", True) & "'")

            oShopItem.bSaveforCache = False
            rsLanguages.MoveNext()
        Loop

        Return True
    End Function

    ''' <summary>
    ''' Navigation action codes 1 to 6. Each second-group name shares its value with a first-group
    ''' name, so both names compare equal.
    ''' </summary>
    Private Enum wfEnumNavigationActions
        wfNavigationActionsGeneral = 1
        wfNavigationActionsExternal = 2
        wfNavigationActionsProducts = 3
        wfNavigationActionsCatalogs = 4
        wfNavigationActionsForms = 5
        wfNavigationActionsBlockTexts = 6
        ' The names the navigation dialog's export uses.
        wfEnumNavigationActionsGeneral = wfNavigationActionsGeneral
        wfEnumNavigationActionsGeneralExternal = wfNavigationActionsExternal
        wfEnumNavigationActionsProducts = wfNavigationActionsProducts
        wfEnumNavigationActionsCatalogs = wfNavigationActionsCatalogs
        wfEnumNavigationActionsForms = wfNavigationActionsForms
        wfEnumNavigationActionBlockTexts = wfNavigationActionsBlockTexts
    End Enum

End Class
