' Moves shop layout settings between the shop item and XML "DlgParams" dialog nodes. Each mbSave*
' function takes one dialog section, finds its DlgParams child and reads named child controls into
' shop properties, images, styles or database rows. If the section or its DlgParams is missing, it
' saves nothing and still returns True. For images, the value for the internal language is saved
' first. Then each other entry of colLanguages is handled with controls named with a "_<language>"
' suffix. mSetBackground and mSetOptionButton go the other way: they build DlgParams child nodes
' from the current settings, and mSaveBackground reads back the same control names that
' mSetBackground writes.
Option Strict Off
Option Explicit On

Imports dorrador.BasicTypes
Imports dorrador.Sys
Imports dorrador.Sys.Data

Imports dorrador.Sys.Xml

Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.Attributes.Tools

Partial Public Class ASPShopConfigMain

#Region " Save Config "

    Private Function mbSaveLanguage(ByVal oLanguage As dorrador.Sys.Xml.XmlNode, _
                                    ByVal oShopItem As ASPWebShopItem) As Boolean
        ' $1$ takes the numeric shop ID unquoted, and $2$ takes the language ID inside a quoted
        ' SQL string literal.
        Const sSQLBase As String = "INSERT INTO tdWebShopLanguages(WebShopID,ShopLanguage) VALUES($1$,'$2$')"
        Dim sSQL As String
        Dim iLanguage As Integer
        Dim oControl As XmlNode

        ' Only the shop ID is filled in here, so sSQL keeps the $2$ placeholder. Each loop pass
        ' replaces $2$ into sTemp, which leaves sSQL reusable for the next language.
        sSQL = dorrador.Sys.Tools.StringFunctions.Replace(sSQLBase, "$1$", gsCStr(oShopItem.lShopID), True)
        If Not (oLanguage Is Nothing) Then
            Dim oDlgParams As XmlNode
            oDlgParams = oLanguage.selectSingleNode("DlgParams")
            If Not (oDlgParams Is Nothing) Then
                Dim oNode As XmlNode
                Dim lID As String
                ' All language rows for the shop are removed before the loop, and only checked
                ' languages are inserted again, so unchecked languages drop out. If there is no
                ' section or DlgParams node, the table is left as it was.
                glDBDelete(oShopItem.oClientInfo, "tdWebshopLanguages", "WebShopID=" & CStr(oShopItem.lShopID))
                For Each oNode In oDlgParams.childNodes
                    ' The 11-character prefix "chkLanguage" marks a language checkbox, and the
                    ' rest of the name is the ID. For example, "chkLanguage7" gives lID "7".
                    If Left(oNode.nodeName, 11) = "chkLanguage" Then
                        Dim sTemp As String
                        Dim sImage As String
                        Dim sDescription As String
                        Dim sText As String
                        lID = Right(oNode.nodeName, Len(oNode.nodeName) - 11)
                        ' "-1" is the checked value; only checked languages get a database row.
                        ' The texts and images below are still saved for every chkLanguage node,
                        ' checked or not.
                        If oNode.text = "-1" Then
                            ' Single quotes in the ID are doubled because the ID is placed inside
                            ' a quoted SQL literal.
                            sTemp = dorrador.Sys.Tools.StringFunctions.Replace(sSQL, "$2$", dorrador.Sys.Tools.StringFunctions.Replace(lID, "'", "''", True), True)
                            glDBExecute(oShopItem.oClientInfo, sTemp)
                        End If
                        ' txtLanguage, txtText, txtImage and txtDesc with the same ID suffix must
                        ' exist. selectSingleNode gives Nothing for a missing node, and reading
                        ' .text on Nothing throws. CInt also throws on non-numeric text.
                        oControl = oDlgParams.selectSingleNode("txtLanguage" & lID)
                        iLanguage = CInt(oControl.text)
                        oControl = oDlgParams.selectSingleNode("txtText" & lID)
                        sText = oControl.text
                        oControl = oDlgParams.selectSingleNode("txtImage" & lID)
                        sImage = oControl.text
                        oControl = oDlgParams.selectSingleNode("txtDesc" & lID)
                        sDescription = oControl.text
                        ' The numeric language value is offset by 3000 and used both as the image
                        ' type and as the property ID. For example, txtLanguage "2" gives type and
                        ' property 3002.
                        oShopItem.oImageRef.gbSetImage(oShopItem, sImage, sDescription, CType(3000 + iLanguage, ASPWebShopEnum.wfEnumImageType), oShopItem.sLanguageInternal)
                        oShopItem.oProp.gbSetProperty(oShopItem, CType(3000 + iLanguage, ASPWebShopEnum.wfEnumShopProperties), sText)
                        ' store translated image
                        Dim oLanguageObject As Object
                        ' For each other language, the image comes from txtImage<id>_<language>.
                        ' If that control is missing, an empty path is passed instead, and no
                        ' description is stored for these languages.
                        For Each oLanguageObject In oShopItem.colLanguages
                            If gsCStr(oLanguageObject) <> oShopItem.sLanguageInternal Then
                                oControl = oDlgParams.selectSingleNode("txtImage" & lID & "_" & gsCStr(oLanguageObject))
                                If Not (oControl Is Nothing) Then
                                    sImage = oControl.text
                                    oShopItem.oImageRef.gbSetImage(oShopItem, _
                                                                   sImage, "", CType(3000 + iLanguage, ASPWebShopEnum.wfEnumImageType), gsCStr(oLanguageObject))
                                Else
                                    oShopItem.oImageRef.gbSetImage(oShopItem, _
                                                                   "", "", CType(3000 + iLanguage, ASPWebShopEnum.wfEnumImageType), gsCStr(oLanguageObject))
                                End If
                            End If
                        Next
                    End If
                Next
            End If
        End If
        oControl = Nothing
        ' The function always returns True; any failure shows up as an exception instead.
        Return True
    End Function

    Private Function mbSaveExternalSites(ByVal oExternalSites As XmlNode, _
                                         ByVal oShopItem As ASPWebShopItem) As Boolean
        Dim lLinkList As Integer
        Dim lDetail As Integer
        Dim lID As Integer
        Dim oDlgParams As XmlNode
        Dim oControl As XmlNode
        Dim sSQL As String

        If Not (oExternalSites Is Nothing) Then
            oDlgParams = oExternalSites.selectSingleNode("DlgParams")
            If Not (oDlgParams Is Nothing) Then
                ' Only entity numbers 1 to 60 and, in the second loop, 1000 to 1015 are handled;
                ' rows for other entity numbers are never touched.
                For lID = 1 To 60
                    oControl = oDlgParams.selectSingleNode("cboExternalLinkList" & lID)
                    If Not (oControl Is Nothing) Then
                        lLinkList = glCInt(oControl.text)
                    Else
                        lLinkList = 0
                    End If
                    ' The control name uses a lowercase "detail", and XML element names are
                    ' matched case-sensitively, so the dialog must use exactly this spelling.
                    oControl = oDlgParams.selectSingleNode("cboExternaldetail" & lID)
                    If Not (oControl Is Nothing) Then
                        ' Empty detail text is mapped to "0" before conversion, so a blank
                        ' selection counts as no site.
                        lDetail = glCInt(dorrador.Sys.Tools.BasicFunctions.IIf((oControl.text = ""), "0", oControl.text))
                    Else
                        lDetail = 0
                    End If
                    ' The row for this shop and entity is deleted on every pass. If both values
                    ' end up zero, the entity is left with no row.
                    glDBDelete(oShopItem.oClientInfo, "tdWebShopEntitySites", "ShopID=" & CStr(oShopItem.lShopID) & " AND WebEntity=" & CStr(lID))
                    ' A row is written when either site ID is nonzero. For example, a link list of
                    ' 5 with detail 0 on entity 12 inserts (shop, 12, 5, 0).
                    If lLinkList <> 0 Or lDetail <> 0 Then
                        sSQL = "INSERT INTO tdWebShopEntitySites(ShopID,WebEntity,SiteIDLinkList,SiteIDDetail) Values($1$,$2$,$3$,$4$)"
                        sSQL = dorrador.Sys.Tools.StringFunctions.Replace(sSQL, "$1$", gsCStr(oShopItem.lShopID), True)
                        sSQL = dorrador.Sys.Tools.StringFunctions.Replace(sSQL, "$2$", gsCStr(lID), True)
                        sSQL = dorrador.Sys.Tools.StringFunctions.Replace(sSQL, "$3$", gsCStr(lLinkList), True)
                        sSQL = dorrador.Sys.Tools.StringFunctions.Replace(sSQL, "$4$", gsCStr(lDetail), True)
                        glDBExecute(oShopItem.oClientInfo, sSQL)
                    End If
                Next
                ' Same delete-then-insert logic as the first loop, applied to the second range of
                ' entity numbers.
                For lID = 1000 To 1015
                    oControl = oDlgParams.selectSingleNode("cboExternalLinkList" & lID)
                    If Not (oControl Is Nothing) Then
                        lLinkList = glCInt(oControl.text)
                    Else
                        lLinkList = 0
                    End If
                    oControl = oDlgParams.selectSingleNode("cboExternaldetail" & lID)
                    If Not (oControl Is Nothing) Then
                        lDetail = glCInt(oControl.text)
                    Else
                        lDetail = 0
                    End If
                    glDBDelete(oShopItem.oClientInfo, "tdWebShopEntitySites", "ShopID=" & CStr(oShopItem.lShopID) & " AND WebEntity=" & CStr(lID))
                    If lLinkList <> 0 Or lDetail <> 0 Then
                        sSQL = "INSERT INTO tdWebShopEntitySites(ShopID,WebEntity,SiteIDLinkList,SiteIDDetail) Values($1$,$2$,$3$,$4$)"
                        sSQL = dorrador.Sys.Tools.StringFunctions.Replace(sSQL, "$1$", gsCStr(oShopItem.lShopID), True)
                        sSQL = dorrador.Sys.Tools.StringFunctions.Replace(sSQL, "$2$", gsCStr(lID), True)
                        sSQL = dorrador.Sys.Tools.StringFunctions.Replace(sSQL, "$3$", gsCStr(lLinkList), True)
                        sSQL = dorrador.Sys.Tools.StringFunctions.Replace(sSQL, "$4$", gsCStr(lDetail), True)
                        glDBExecute(oShopItem.oClientInfo, sSQL)
                    End If
                Next
            End If
        End If
        Return True
    End Function

    Private Function mbSaveMainLayout(ByVal oTemplate As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean
        Dim oDlgParams As XmlNode
        Dim oControl As XmlNode

        If Not (oTemplate Is Nothing) Then
            oDlgParams = oTemplate.selectSingleNode("DlgParams")
            If Not (oDlgParams Is Nothing) Then
                ' cboTemplates must exist whenever DlgParams does; its text is stored unchanged as
                ' the template property.
                oControl = oDlgParams.selectSingleNode("cboTemplates")
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTemplate, oControl.text)
                oControl = Nothing
            End If
        End If
        oControl = Nothing
        Return True
    End Function

    Private Function mbSaveAddIns(ByVal oAddIns As XmlNode, _
                                  ByVal oShopItem As ASPWebShopItem) As Boolean
        Dim oNode As XmlNode
        Dim oDlgParams As XmlNode
        Dim oControl As XmlNode
        Dim sImage As String = ""
        Dim sDescription As String = ""
        Dim sTranslatedImage As String = ""
        Dim sID As String
        If Not (oAddIns Is Nothing) Then
            oDlgParams = oAddIns.selectSingleNode("DlgParams")
            If Not (oDlgParams Is Nothing) Then
                ' All add-ins of the shop are deleted first, and only the checked conditions below
                ' are added back.
                ASPWebShopAddIns.gDeleteAddIns(oShopItem)
                For Each oNode In oDlgParams.childNodes
                    ' The 12-character prefix "chkCondition" is stripped to get the add-in ID. For
                    ' example, "chkCondition15" gives "15".
                    If Left(oNode.nodeName, 12) = "chkCondition" Then
                        ' Unlike the language section, images and descriptions are saved only for
                        ' checked add-ins.
                        If oNode.text = "-1" Then
                            sID = Right(oNode.nodeName, Len(oNode.nodeName) - 12)
                            ASPWebShopAddIns.gbAdd(oShopItem, CInt(sID))
                            oControl = oDlgParams.selectSingleNode("txtImage" & sID)
                            sImage = oControl.text
                            oControl = oDlgParams.selectSingleNode("txtDesc" & sID)
                            sDescription = oControl.text
                            ' The image type is 4000 plus the add-in ID, so add-in 15 uses type
                            ' 4015. The ID goes through CDbl and then CInt for the addition.
                            oShopItem.oImageRef.gbSetImage(oShopItem, _
                                                           sImage, sDescription, CType(CInt(4000 + CDbl(sID)), ASPWebShopEnum.wfEnumImageType), oShopItem.sLanguageInternal)
                            Dim oLanguageObject As Object
                            For Each oLanguageObject In oShopItem.colLanguages
                                If gsCStr(oLanguageObject) <> oShopItem.sLanguageInternal Then
                                    oControl = oDlgParams.selectSingleNode("txtImage" & sID & "_" & gsCStr(oLanguageObject))
                                    If Not (oControl Is Nothing) Then
                                        sTranslatedImage = oControl.text
                                    End If
                                    ' If no translated control exists, the empty sTranslatedImage
                                    ' is passed for that language.
                                    oShopItem.oImageRef.gbSetImage(oShopItem, _
                                                                   sTranslatedImage, "", CType(CInt(4000 + CDbl(sID)), ASPWebShopEnum.wfEnumImageType), gsCStr(oLanguageObject))
                                    ' Resetting the variable after each language stops one
                                    ' language's image from carrying over to the next language
                                    ' that lacks a control.
                                    sTranslatedImage = ""
                                End If
                            Next
                        End If
                    End If
                Next
                ' The two link-list option buttons are saved after the add-in loop, and only when
                ' DlgParams exists.
                mSaveOptionButton(oShopItem, oDlgParams, "LinkListGroups", ASPWebShopEnum.wfEnumImageType.wfImageTypeLinkListGroups, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextLinklistGroups)
                mSaveOptionButton(oShopItem, oDlgParams, "LinkListReports", ASPWebShopEnum.wfEnumImageType.wfImageTypeLinkListReports, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextLinklistReports)
            End If
        End If
        oControl = Nothing
        Return True
    End Function

    Private Function mbSaveQuantityAvailable(ByVal oQuantityAvailable As XmlNode, _
                                             ByVal oShopItem As ASPWebShopItem) As Boolean
        Dim i As Integer
        Dim oDlgParams As XmlNode
        Dim oControl As XmlNode
        Dim sDescription As String
        Dim sTranslatedDescription As String
        Dim sImage As String

        If Not (oQuantityAvailable Is Nothing) Then
            oDlgParams = oQuantityAvailable.selectSingleNode("DlgParams")
            If Not (oDlgParams Is Nothing) Then

                ' optQuantity holds the name of the selected option. An unknown text matches no
                ' Case, so lMode keeps its default zero value, and that value is stored.
                oControl = oDlgParams.selectSingleNode("optQuantity")
                Dim lMode As ASPWebShopEnum.wfEnumQuantityAvailableMode
                Select Case oControl.text
                    Case "optQuantityAvailable"
                        lMode = ASPWebShopEnum.wfEnumQuantityAvailableMode.wfQuantityAvailableQuantity

                    Case "optQuantityDuration"
                        lMode = ASPWebShopEnum.wfEnumQuantityAvailableMode.wfQuantityAvailableDuration

                    Case "optQuantityYesNo"
                        lMode = ASPWebShopEnum.wfEnumQuantityAvailableMode.wfQuantityAvailableYesNo
                End Select
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesQuantityAvailable, gsCStr(lMode))

                ' There are four fixed slots: slot i uses property 1018+i-1 and image type 34+i-1.
                ' For example, i = 3 gives property 1020 and image type 36.
                For i = 1 To 4
                    oControl = oDlgParams.selectSingleNode("txtText" & i)
                    ' A slot is skipped when its txtText control is missing. When txtText exists,
                    ' txtImage and txtDesc must exist too.
                    If Not (oControl Is Nothing) Then
                        ' store translation
                        oControl.text = gsCStr(oShopItem.oProp.gbSetProperty(oShopItem, CType(1018 + i - 1, ASPWebShopEnum.wfEnumShopProperties), oControl.text))
                        ' The control's own text is overwritten with the string form of
                        ' gbSetProperty's result, so the DlgParams node is changed as a side
                        ' effect.
                        oControl = oDlgParams.selectSingleNode("txtImage" & i)
                        sImage = oControl.text
                        oControl = oDlgParams.selectSingleNode("txtDesc" & i)
                        sDescription = oControl.text
                        oShopItem.oImageRef.gbSetImage(oShopItem, _
                                                       sImage, sDescription, CType(34 + i - 1, ASPWebShopEnum.wfEnumImageType), oShopItem.sLanguageInternal)
                        Dim oLanguageObject As Object
                        For Each oLanguageObject In oShopItem.colLanguages
                            If gsCStr(oLanguageObject) <> oShopItem.sLanguageInternal Then
                                oControl = oDlgParams.selectSingleNode("txtImage" & i & "_" & gsCStr(oLanguageObject))
                                If Not (oControl Is Nothing) Then
                                    ' If a language has no translated image control, sImage keeps
                                    ' its previous value, either the main image or the previous
                                    ' language's image.
                                    sImage = oControl.text
                                End If
                                ' Each language's description is produced by translating the main
                                ' description, not read from a control.
                                sTranslatedDescription = gsTranslateUserLanguage(oShopItem.oClientInfo, sDescription, gsCStr(oLanguageObject))
                                oShopItem.oImageRef.gbSetImage(oShopItem, _
                                                               sImage, sTranslatedDescription, CType(34 + i - 1, ASPWebShopEnum.wfEnumImageType), gsCStr(oLanguageObject))
                            End If
                        Next
                    End If
                Next

                ' txtDuration0 and txtDuration1 are required. The four controls after them are
                ' optional and are skipped when absent.
                oControl = oDlgParams.selectSingleNode("txtDuration0")
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextQuantityAvailableNow, oControl.text)
                oControl = oDlgParams.selectSingleNode("txtDuration1")
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextQuantityAvailableDelay, oControl.text)

                oControl = oDlgParams.selectSingleNode("chkUserAvail")
                If Not (oControl Is Nothing) Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesQuantityAvail, oControl.text)
                End If
                oControl = oDlgParams.selectSingleNode("txtDaysIn")
                If Not (oControl Is Nothing) Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesQuantityAvailIn, oControl.text)
                End If
                oControl = oDlgParams.selectSingleNode("txtDaysOut")
                If Not (oControl Is Nothing) Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesQuantityAvailOut, oControl.text)
                End If
                oControl = oDlgParams.selectSingleNode("chkRestrictOrder")
                If Not (oControl Is Nothing) Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesRestrictOrder, oControl.text)
                End If
            End If
        End If

        oControl = Nothing

        Return True
    End Function

    Private Function msGetMemo(ByVal oNode As XmlNode) As String
        Dim i As Integer
        Dim oChild As XmlNode

        ' Returns the data of the first child whose node type is 4, which is a CDATA section in
        ' DOM numbering. Text and element children are ignored, and "" is returned when no CDATA
        ' child exists.
        For i = 0 To oNode.childNodes().length - 1
            ' The node type is compared in its string form, "4".
            If gsCStr(oNode.childNodes().item(i).nodeType) = "4" Then
                oChild = oNode.childNodes().item(i)
                Return oChild.data
            End If
        Next
        Return ""
    End Function

    Private Sub mSetBackground(ByVal oShopItem As ASPWebShopItem, _
                               ByVal oXML As XmlDocument, _
                               ByVal oDlgParamsNode As XmlNode, _
                               ByVal sCtlName As String, _
                               ByVal lImageType As ASPWebShopEnum.wfEnumImageType, _
                               ByVal sStyleName As String)

        Dim oNode As XmlNode
        Dim sImage As String
        Dim bEnabled As Boolean
        Dim sColor As String

        ' The main-language image path is requested with an empty language argument, and
        ' per-language paths follow under suffixed names. mSaveBackground reads these same names
        ' back.
        oNode = oXML.createElement("txtImageBack" & sCtlName)
        sImage = oShopItem.oImageRef.gsGetImagePath(oShopItem, lImageType, True, "")
        oNode.text = sImage
        oDlgParamsNode.appendChild(oNode)

        ' store translated image
        Dim oLanguage As Object
        For Each oLanguage In oShopItem.colLanguages
            If gsCStr(oLanguage) <> oShopItem.sLanguageInternal Then
                oNode = oXML.createElement("txtImageBack" & sCtlName & "_" & gsCStr(oLanguage))
                sImage = oShopItem.oImageRef.gsGetImagePath(oShopItem, lImageType, True, gsCStr(oLanguage))
                oNode.text = sImage
                oDlgParamsNode.appendChild(oNode)
            End If
        Next

        ' The background colour, width and border all come from the style named by sStyleName.
        ' sColor is reused for the width value.
        oNode = oXML.createElement("txtColorBack" & sCtlName)
        sColor = ASPWebShopStyles.gsGetStyleInfo(oShopItem, sStyleName, "BACKGROUND-COLOR")
        oNode.text = sColor
        oDlgParamsNode.appendChild(oNode)


        oNode = oXML.createElement("txtWidth" & sCtlName)
        sColor = ASPWebShopStyles.gsGetStyleInfo(oShopItem, sStyleName, "width")
        oNode.text = sColor
        oDlgParamsNode.appendChild(oNode)

        oNode = oXML.createElement("chkNoBorder" & sCtlName)
        ' Only a border value of exactly "none" gives "-1"; any other value gives "0". This
        ' matches mSaveBackground, which turns "-1" back into "none".
        bEnabled = (ASPWebShopStyles.gsGetStyleInfo(oShopItem, sStyleName, "border") = "none")
        If bEnabled Then
            oNode.text = "-1"
        Else
            oNode.text = "0"
        End If
        oDlgParamsNode.appendChild(oNode)
    End Sub

    Private Sub mSaveBackground(ByVal oShopItem As ASPWebShopItem, _
                                ByVal oDlgParamsNode As XmlNode, _
                                ByVal sCtlName As String, _
                                ByVal lImageType As ASPWebShopEnum.wfEnumImageType, _
                                ByVal sStyleName As String)
        Dim oControl As XmlNode
        Dim sImage As String = ""
        Dim sDescription As String = ""
        Dim sValue As String = ""

        ' If the image control is missing, an empty path is still stored for the internal
        ' language. The description is always empty.
        oControl = oDlgParamsNode.selectSingleNode("txtImageBack" & sCtlName)
        If Not (oControl Is Nothing) Then
            sImage = oControl.text
            sDescription = ""
        End If
        oControl = Nothing
        oShopItem.oImageRef.gbSetImage(oShopItem, _
                                       sImage, sDescription, lImageType, oShopItem.sLanguageInternal)
        ' store translated image
        Dim oLanguage As Object
        ' A translated image is stored only when its control exists; otherwise this call leaves
        ' that language's image untouched.
        For Each oLanguage In oShopItem.colLanguages
            If gsCStr(oLanguage) <> oShopItem.sLanguageInternal Then
                oControl = oDlgParamsNode.selectSingleNode("txtImageBack" & _
                                                           sCtlName & "_" & gsCStr(oLanguage))
                If Not (oControl Is Nothing) Then
                    oShopItem.oImageRef.gbSetImage(oShopItem, _
                                                   oControl.text, sDescription, lImageType, gsCStr(oLanguage))
                End If
            End If
        Next


        ' If the colour control is missing, sValue is still "", and that empty value is passed to
        ' gbSetStyleInfo.
        oControl = oDlgParamsNode.selectSingleNode("txtColorBack" & sCtlName)
        If Not (oControl Is Nothing) Then
            sValue = oControl.text
        End If
        ASPWebShopStyles.gbSetStyleInfo(oShopItem, sStyleName, "BACKGROUND-COLOR", sValue, True)
        oControl = Nothing

        ' sValue is reset to "" when the control is missing, so an earlier value cannot leak into
        ' the width.
        oControl = oDlgParamsNode.selectSingleNode("txtWidth" & sCtlName)
        If Not (oControl Is Nothing) Then
            sValue = oControl.text
        Else
            sValue = ""
        End If
        ASPWebShopStyles.gbSetStyleInfo(oShopItem, sStyleName, "width", sValue, True)
        oControl = Nothing

        ' "-1" becomes border "none". Anything else, including a missing control, passes "" as the
        ' border value.
        oControl = oDlgParamsNode.selectSingleNode("chkNoBorder" & sCtlName)
        If Not (oControl Is Nothing) Then
            If oControl.text = "-1" Then
                sValue = "none"
            Else
                sValue = ""
            End If
        Else
            sValue = ""
        End If
        ASPWebShopStyles.gbSetStyleInfo(oShopItem, sStyleName, "border", sValue, True)


    End Sub

    Private Sub mSetOptionButton(ByVal oShopItem As ASPWebShopItem, _
                                 ByVal oXML As XmlDocument, _
                                 ByVal oDlgParamsNode As XmlNode, _
                                 ByVal sCtlName As String, _
                                 ByVal lImageType As ASPWebShopEnum.wfEnumImageType, _
                                 ByVal lPropID As ASPWebShopEnum.wfEnumShopProperties)
        Dim sText As String
        Dim sImage As String
        Dim oControl As XmlNode
        Dim lUserDefinedTextSetting As Integer = 0

        ' Text and image are exclusive for the main language: an image path is loaded only when
        ' the text property is empty, otherwise txtImage is left empty.
        sText = oShopItem.oProp.gsGetProperty(oShopItem, lPropID, lUserDefinedTextSetting, False)
        If sText = "" Then
            sImage = oShopItem.oImageRef.gsGetImagePath(oShopItem, lImageType, True, "")
        Else
            sImage = ""
        End If
        oControl = oXML.createElement("txtText" & sCtlName)
        oControl.text = sText
        oDlgParamsNode.appendChild(oControl)
        oControl = Nothing

        oControl = oXML.createElement("txtImage" & sCtlName)
        oControl.text = sImage
        oDlgParamsNode.appendChild(oControl)
        oControl = Nothing
        ' store translated image
        Dim oLanguage As Object
        ' Translated image paths are always loaded for the other languages, whether or not text is
        ' set.
        For Each oLanguage In oShopItem.colLanguages
            If gsCStr(oLanguage) <> oShopItem.sLanguageInternal Then
                sImage = oShopItem.oImageRef.gsGetImagePath(oShopItem, _
                                                            lImageType, True, gsCStr(oLanguage))
                oControl = oXML.createElement("txtImage" & sCtlName & "_" & gsCStr(oLanguage))
                oControl.text = sImage
                oDlgParamsNode.appendChild(oControl)
                oControl = Nothing
            End If
        Next


        ' Records which mode is active. For example, sCtlName "LinkListGroups" with text set gives
        ' "optActionLinkListGroupsText", and with no text gives "optActionLinkListGroupsImage".
        oControl = oXML.createElement("optAction" & sCtlName)
        oControl.text = "optAction" & sCtlName & IIf(sText = "", "Image", "Text")
        oDlgParamsNode.appendChild(oControl)
        oControl = Nothing
    End Sub

#End Region  ' Save Config

End Class
