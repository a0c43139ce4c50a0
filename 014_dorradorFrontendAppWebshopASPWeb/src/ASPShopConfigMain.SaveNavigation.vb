' Persists the navigation-related dialogs of the shop configuration. Each mbSave method takes one
' dialog section node, reads controls from its DlgParams child by name, and writes styles, images,
' shop properties or tdWebShopContent rows for the shop held in the ASPWebShopItem. Font,
' background and option-button settings go through the shared helpers mSaveFontInfo,
' mSaveBackground and mSaveOptionButton. Per-entity texts, images and layout cells go through
' ASPShopConfigInfo objects built per call. mbSaveNavigationDesign drives mbSaveNavigationInfo for
' every position of three sections and then adjusts the saved rows directly in the database. A
' missing section node means nothing is saved and True is returned, while several methods return
' False when the section has no DlgParams.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Xml

Partial Public Class ASPShopConfigMain

    ''' <summary>
    ''' Stores the search page font and background under the SearchPage control prefix, and the
    ''' search button's image and text under SearchPageButton; a missing section is skipped and
    ''' still returns True.
    ''' </summary>
    Private Function mbSaveSearchPage(ByVal oSearchPage As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean
        If Not (oSearchPage Is Nothing) Then
            Dim oParams As XmlNode = oSearchPage.selectSingleNode("DlgParams")
            mSaveFontInfo(oShopItem, oParams, "SearchPage", oShopItem.wfTagStyleDetailSearchPage)
            mSaveBackground(oShopItem, oParams, "SearchPage", ASPWebShopEnum.wfEnumImageType.wfImageTypeSearchPageBackGround, oShopItem.wfTagStyleDetailSearchPageBackground)
            mSaveOptionButton(oShopItem, oParams, "SearchPageButton", ASPWebShopEnum.wfEnumImageType.wfImageTypeSearchPageButton, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextSearchPageButton)
            oParams = Nothing
        End If
        Return True
    End Function

    ''' <summary>
    ''' lPart builds the control prefix (AdditionalPart plus the number) and offsets the image type
    ''' from the AdditionalPart background base, so part 2 uses wfImageTypeAdditionalPartBackGround
    ''' + 2. The same prefix is read for font info twice, once into the part's style tag and once
    ''' into its font tag.
    ''' </summary>
    Private Function mbSaveAdditionalPart(ByVal oAdditionalPart As XmlNode, ByVal oShopItem As ASPWebShopItem, ByVal lPart As Integer) As Boolean
        If Not (oAdditionalPart Is Nothing) Then
            Dim oParams As XmlNode = oAdditionalPart.selectSingleNode("DlgParams")
            mSaveFontInfo(oShopItem, oParams, "AdditionalPart" & lPart, oShopItem.wfTagStyleAdditionalPart(lPart))
            mSaveFontInfo(oShopItem, oParams, "AdditionalPart" & lPart, oShopItem.wfTagStyleAdditionalPartFont(lPart))
            mSaveBackground(oShopItem, oParams, "AdditionalPart" & lPart, ASPWebShopEnum.wfEnumImageType.wfImageTypeAdditionalPartBackGround + lPart, oShopItem.wfTagStyleAdditionalPart(lPart))
            oParams = Nothing
        End If
        Return True
    End Function

    ''' <summary>
    ''' Replaces the shop's entire stored layout with the records in the section. Every
    ''' tdWebShopContent row of this shop is deleted first, so rows missing from the XML no longer
    ''' exist after the save.
    ''' </summary>
    Private Function mbSaveSpecialLayout(ByVal oSpecialLayout As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean
        Dim lColumnID As Integer
        Dim lContentID As Integer
        Dim lRowID As Integer
        Dim lType As Integer
        Dim oColumnChildNode As XmlNode
        Dim oRowChildNode As XmlNode
        Dim sContent As String = ""
        Dim sSQL As String
        Dim sNodeValue As String
        If Not (oSpecialLayout Is Nothing) Then
            ' delete all data from tdWebShopContent concerning this Shop
            glDBDelete(oShopItem.oClientInfo, "tdWebShopContent", "WebShopID=" & oShopItem.lShopID)
            ' Matches RECORD elements one level below any child of the section; each one becomes
            ' one inserted row.
            For Each oRowChildNode In oSpecialLayout.selectNodes("*/RECORD")
                ' The $n$ markers are filled from the record's child elements below. Content stays
                ' null in the insert because it is written separately once the row exists.
                sSQL = "INSERT tdWebShopContent (WebShopID,Type,ColumnID,RowID,ContentID,Content,RowTags,ColumnTags,NewRow,NewColumn,WidthSpan) "
                sSQL = sSQL & "VALUES ($1$,$2$,$3$,$4$,$5$,null,$7$,$8$,$9$,$10$,$11$)"
                For Each oColumnChildNode In oRowChildNode.childNodes
                    ' Field names are compared upper-cased, so element names match regardless of
                    ' case; elements with other names are ignored.
                    sNodeValue = UCase(oColumnChildNode.nodeName)
                    If sNodeValue = UCase("WebShopID") Then
                        ' The shop ID comes from the shop item, not from the record's text, so
                        ' rows are written under the current shop.
                        sSQL = Replace(sSQL, "$1$", oShopItem.lShopID)
                    ElseIf sNodeValue = UCase("Type") Then
                        ' Type, ColumnID, RowID and ContentID are also kept in variables because
                        ' together they form the key used to find the row again for the content
                        ' update.
                        sSQL = Replace(sSQL, "$2$", glCInt(oColumnChildNode.text))
                        lType = glCInt(oColumnChildNode.text)
                    ElseIf sNodeValue = UCase("ColumnID") Then
                        sSQL = Replace(sSQL, "$3$", glCInt(oColumnChildNode.text))
                        lColumnID = glCInt(oColumnChildNode.text)
                    ElseIf sNodeValue = UCase("RowID") Then
                        sSQL = Replace(sSQL, "$4$", glCInt(oColumnChildNode.text))
                        lRowID = glCInt(oColumnChildNode.text)
                    ElseIf sNodeValue = UCase("ContentID") Then
                        sSQL = Replace(sSQL, "$5$", glCInt(oColumnChildNode.text))
                        lContentID = glCInt(oColumnChildNode.text)
                    ElseIf sNodeValue = UCase("Content") Then
                        sContent = oColumnChildNode.text
                    ElseIf sNodeValue = UCase("RowTags") Then
                        ' Text columns pass through gsStr2Sql and numeric columns through glCInt
                        ' before they replace their marker.
                        sSQL = Replace(sSQL, "$7$", gsStr2Sql(oColumnChildNode.text))
                    ElseIf sNodeValue = UCase("ColumnTags") Then
                        sSQL = Replace(sSQL, "$8$", gsStr2Sql(oColumnChildNode.text))
                    ElseIf sNodeValue = UCase("NewRow") Then
                        sSQL = Replace(sSQL, "$9$", glCInt(oColumnChildNode.text))
                    ElseIf sNodeValue = UCase("NewColumn") Then
                        sSQL = Replace(sSQL, "$10$", glCInt(oColumnChildNode.text))
                    ElseIf sNodeValue = UCase("WidthSpan") Then
                        sSQL = Replace(sSQL, "$11$", gsStr2Sql(oColumnChildNode.text))
                    End If
                Next
                glDBExecute(oShopItem.oClientInfo, sSQL)
                ' Writes Content into the row just inserted through the memo helper, locating it
                ' by shop, type, column, row and content ID.
                gbUpdateMemo(oShopItem.oClientInfo, "tdWebShopContent", "Content", sContent, "WebShopID= " & oShopItem.lShopID & " and Type=" & lType & " AND ColumnID=" & lColumnID & " AND RowID=" & lRowID & " AND ContentID = " & lContentID)
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Saves the general navigation section. The background goes into the master header style and
    ''' the font into the header style. The single-navigation-table checkbox is stored as a shop
    ''' property, and the country change button is saved last.
    ''' </summary>
    Private Function mbSaveNavigationGeneral(ByVal oGeneral As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean
        Dim oParamsNode As XmlNode
        Dim oPropertyNode As XmlNode
        If Not (oGeneral Is Nothing) Then
            oParamsNode = oGeneral.selectSingleNode("DlgParams")
            If oParamsNode Is Nothing Then Return False
            mSaveBackground(oShopItem, oParamsNode, "Navigation", ASPWebShopEnum.wfEnumImageType.wfImageTypeNavigationBackGround, oShopItem.wfTagStyleMasterHeader)
            mSaveFontInfo(oShopItem, oParamsNode, "Navigation", oShopItem.wfTagStyleHeader)
            oPropertyNode = oParamsNode.selectSingleNode("chkSingleNavigationTable")
            oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesSingleNavigationTable, oPropertyNode.text)
            mSaveOptionButton(oShopItem, oParamsNode, "CountryChange", ASPWebShopEnum.wfEnumImageType.wfImageTypeChangeCountryButton, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextChangeCountryButton)
            oParamsNode = Nothing
        End If

        Return True
    End Function

    ''' <summary>
    ''' Saves one navigation action section as mbGetNavigationAction writes it: per entity of the
    ''' range its caption, the image of every language with its description, and (outside the
    ''' general range) its parameter; block texts also their show case, font, background and
    ''' cellpadding.
    ''' </summary>
    Private Function mbSaveNavigationAction(ByVal oGeneral As XmlNode, ByVal oShopItem As ASPWebShopItem, ByVal lMode As wfEnumNavigationActions) As Boolean
        Dim oParamsNode As XmlNode
        Dim oNode As XmlNode
        Dim oBM As ASPShopConfigInfo
        Dim lFirst As Integer
        Dim lLast As Integer
        ' A missing section counts as nothing to save; only a section without DlgParams is
        ' reported as a failure.
        If oGeneral Is Nothing Then Return True
        oParamsNode = oGeneral.selectSingleNode("DlgParams")
        If oParamsNode Is Nothing Then Return False
        ' Each mode maps to a fixed entity-ID range. General covers 60 entities and every other
        ' mode covers 16, e.g. products 2000 to 2015. A mode outside these cases leaves both
        ' bounds at 0, so the loop runs once, for entity 0.
        Select Case lMode
            Case wfEnumNavigationActions.wfNavigationActionsGeneral : lFirst = 1 : lLast = 60
            Case wfEnumNavigationActions.wfNavigationActionsExternal : lFirst = 1000 : lLast = 1015
            Case wfEnumNavigationActions.wfNavigationActionsProducts : lFirst = 2000 : lLast = 2015
            Case wfEnumNavigationActions.wfNavigationActionsCatalogs : lFirst = 3000 : lLast = 3015
            Case wfEnumNavigationActions.wfNavigationActionsForms : lFirst = 4000 : lLast = 4015
            Case wfEnumNavigationActions.wfNavigationActionsBlockTexts : lFirst = 5000 : lLast = 5015
        End Select
        For i As Integer = lFirst To lLast
            ' A fresh ASPShopConfigInfo per entity keeps the values of one entity from carrying
            ' into the next.
            oBM = New ASPShopConfigInfo
            oBM.lEntity = i
            oNode = oParamsNode.selectSingleNode("txtText" & i)
            If Not oNode Is Nothing Then
                oBM.sText = oNode.text
                ' The caption is saved only when its control exists. The description read next has
                ' no save call of its own and is passed along with gSaveImage below.
                oBM.gSavePropText(oShopItem)
            End If
            oNode = oParamsNode.selectSingleNode("txtDesc" & i)
            If Not oNode Is Nothing Then oBM.sImageDesc = oNode.text
            ' The internal language reads the unsuffixed control, and every other language reads
            ' the control with an underscore and the language ID appended. For example, entity
            ' 2003 in language xx reads txtImage2003_xx.
            For Each oLang As Object In oShopItem.colLanguages
                If gsCStr(oLang) = oShopItem.sLanguageInternal Then
                    oNode = oParamsNode.selectSingleNode("txtImage" & i)
                Else
                    oNode = oParamsNode.selectSingleNode("txtImage" & i & "_" & gsCStr(oLang))
                End If
                If Not oNode Is Nothing Then oBM.sImagePath(gsCStr(oLang)) = oNode.text
            Next
            ' gSaveImage runs for every entity in the range, even when no image control was found
            ' for any language.
            oBM.gSaveImage(oShopItem)
            ' General entities have neither a parameter nor a show case; every other mode saves
            ' both through gSaveParam.
            If lMode <> wfEnumNavigationActions.wfNavigationActionsGeneral Then
                oNode = oParamsNode.selectSingleNode("txtParam" & i)
                If Not oNode Is Nothing Then oBM.sParam = oNode.text
                oNode = oParamsNode.selectSingleNode("cboShowCase" & i)
                If Not oNode Is Nothing Then oBM.lShowCase = glCInt(oNode.text)
                oBM.gSaveParam(oShopItem)
            End If
        Next
        If lMode = wfEnumNavigationActions.wfNavigationActionsBlockTexts Then
            mSaveFontInfo(oShopItem, oParamsNode, "BlockText", oShopItem.wfTagStyleBlockText)
            mSaveBackground(oShopItem, oParamsNode, "BlockText", ASPWebShopEnum.wfEnumImageType.wfImageTypeBlockTextBackGround, oShopItem.wfTagStyleMasterBlockText)
            oNode = oParamsNode.selectSingleNode("txtBlockTextCellpadding")
            ' The cellpadding property is left unchanged when its control is absent.
            If Not oNode Is Nothing Then oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextBlockCellpadding, oNode.text)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Saves the navigation layout switch. Only when the switch is off or missing are the header
    ''' cells (Type=1) rebuilt for the three navigation sections Top, Middle and Bottom, from eight
    ''' position combos each.
    ''' </summary>
    Private Function mbSaveNavigationDesign(ByVal oGeneral As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean
        Dim bValue As Boolean
        Dim iFirstColumn As Integer
        Dim iLastColumn As Integer
        Dim lContentID As Integer
        Dim lRowID As Integer
        Dim oParamsNode As XmlNode
        Dim oPropertyNode As XmlNode
        Dim sWhereClause As String
        Dim sPrefix As String = ""
        Dim sSetClause As String
        If Not (oGeneral Is Nothing) Then
            oParamsNode = oGeneral.selectSingleNode("DlgParams")
            If oParamsNode Is Nothing Then Return False
            oPropertyNode = oParamsNode.selectSingleNode("chkLayout")
            ' A missing chkLayout is stored as "0", which then leads into the rebuild below.
            If oPropertyNode Is Nothing Then
                ' this should not happen
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesNavLayoutEnabled, "0")
                bValue = 0
            Else
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesNavLayoutEnabled, oPropertyNode.text)
                ' Any text other than "0" or empty counts as enabled and skips the rebuild.
                bValue = oPropertyNode.text <> "0" And oPropertyNode.text <> ""
            End If
            If Not (bValue) Then
                ' Clears all Type=1 rows of this shop before the positions are saved again.
                glDBDelete(oShopItem.oClientInfo, "tdWebShopContent", "WebShopID=" & oShopItem.lShopID & " AND Type=1")

                For lContentID = 1 To 3
                    ' 1 = oben, 2 = Mitte, 3 = Unten
                    Select Case lContentID
                        Case 1
                            sPrefix = "Top"
                        Case 2
                            sPrefix = "Middle"
                        Case 3
                            sPrefix = "Bottom"
                    End Select

                    For lRowID = 1 To 8
                        oPropertyNode = oParamsNode.selectSingleNode("cboPositionType" & sPrefix & lRowID)
                        If Not oPropertyNode Is Nothing Then
                            If oPropertyNode.text <> "0" Then
                                ' iFirstColumn keeps the first position in this section whose
                                ' combo is not "0". For example, Top combos 0, 0, 5, 7 give 3.
                                If iFirstColumn = 0 Then
                                    iFirstColumn = lRowID
                                End If
                                iLastColumn = lRowID

                            End If
                        End If
                        oPropertyNode = Nothing

                        ' The position number is passed as mbSaveNavigationInfo's lContentID and
                        ' the section number as its lRowID. Each saved cell therefore has RowID =
                        ' section (1 to 3) and ContentID = position (1 to 8).
                        mbSaveNavigationInfo(oParamsNode, oShopItem, lRowID, lContentID, sPrefix)
                    Next
                    ' Cells are saved with NewRow off, so this update marks only the first shown
                    ' position of the section as starting a new row (-1 is True). In the example
                    ' above, the row with RowID 1 and ContentID 3 is updated; when no position is
                    ' shown, the update targets ContentID 0.
                    sSetClause = "NewRow = -1"
                    sWhereClause = "WebShopID=$1$ AND Type=1" & _
                                   " AND ColumnID=2 and RowID=$2$ and contentid=$3$"
                    sWhereClause = Replace(sWhereClause, "$1$", gsCStr(oShopItem.lShopID))
                    sWhereClause = Replace(sWhereClause, "$2$", gsCStr(lContentID))
                    sWhereClause = Replace(sWhereClause, "$3$", gsCStr(iFirstColumn))
                    glDBUpdate(oShopItem.oClientInfo, "tdWebShopContent", sSetClause, sWhereClause)
                    ' Reset so that the next section starts its own search for a first position.
                    iFirstColumn = 0
                    iLastColumn = 0
                Next

            End If
            oParamsNode = Nothing
        End If
        Return True
    End Function

    ''' <summary>
    ''' Saves or removes the header cell in column 2 for one navigation position. The cell is saved
    ''' when the position combo is neither "0" nor an entity blocked by the edition check.
    ''' Otherwise, or when the combo control is missing, the cell at that position is deleted.
    ''' </summary>
    Private Function mbSaveNavigationInfo(ByVal oGeneral As XmlNode, ByVal oShopItem As ASPWebShopItem, ByVal lContentID As Integer, ByVal lRowID As Integer, ByVal sPrefix As String) As Boolean
        Try
            Dim bOK As Boolean
            Dim iColumnCount As Integer
            Dim oShopConfigInfo As New ASPShopConfigInfo
            Dim oGeneralNode As XmlNode


            oGeneralNode = oGeneral.selectSingleNode("cboPositionType" & sPrefix & lContentID)
            If Not oGeneralNode Is Nothing Then
                bOK = True

                ' check Type
                If Not gbCheckDBEditions(oShopItem.oClientInfo, "ECO2") Then
                    ' Without the ECO2 edition, entities in the extern, special catalog and
                    ' special form ranges are refused, which turns the save into a delete. The
                    ' combo text is compared as a string against gsCStr of each enum bound.
                    If ((oGeneralNode.text > gsCStr(ASPWebShopEnum.wfEnumWebEntity.wfWebEntityExtern)) And _
                        (oGeneralNode.text <= gsCStr(ASPWebShopEnum.wfEnumWebEntity.wfWebEntityMaxExternValue))) Or _
                       ((oGeneralNode.text >= gsCStr(ASPWebShopEnum.wfEnumWebEntity.wfWebEntitySpecialCatalog)) And _
                        (oGeneralNode.text <= gsCStr(ASPWebShopEnum.wfEnumWebEntity.wfWebEntityMaxSpecialCatalogsValue))) Or _
                       ((oGeneralNode.text >= gsCStr(ASPWebShopEnum.wfEnumWebEntity.wfWebEntitySpecialForm)) And _
                        (oGeneralNode.text <= gsCStr(ASPWebShopEnum.wfEnumWebEntity.wfWebEntityMaxSpecialFormsValue))) Then
                        bOK = False
                    End If
                End If

                If oGeneralNode.text <> "0" And bOK Then
                    With oShopConfigInfo
                        .lEntity = oGeneralNode.text

                        ' The content holds the entity as a $id$ marker, so a combo value of 12
                        ' gives $12$.
                        .sContent = "$" & oGeneralNode.text & "$"
                        .bNewColumn = True
                        .bNewRow = True
                        .lColumn = 2
                        .lContentID = lContentID
                        .lRow = lRowID
                        .lShopID = oShopItem.lShopID
                        .lType = ASPWebShopEnum.wfEnumEntityType.wfEntityTypeHeader
                        ' Reads the column count for this position. Non-numeric text gives colspan
                        ' 1, while "3" gives colspan="3". A missing control throws, and the Catch
                        ' below logs it and returns False.
                        oGeneralNode = oGeneral.selectSingleNode("txtColumnCount" & sPrefix & lContentID)
                        If IsNumeric(oGeneralNode.text) Then iColumnCount = CInt(oGeneralNode.text) Else iColumnCount = 1
                        .sTagColumn = "align=""Center"" colspan=""" & iColumnCount & """"
                        .sTagRow = "align=""Center"""
                        ' bNewRow is cleared again after being set above, so the value saved is
                        ' False.
                        .bNewRow = False
                    End With
                    oShopConfigInfo.gbSaveInfo(oShopItem)
                Else
                    ' set Info at correct position
                    With oShopConfigInfo
                        .lColumn = 2
                        .lContentID = lContentID
                        .lRow = lRowID
                        .lShopID = oShopItem.lShopID
                        .lType = ASPWebShopEnum.wfEnumEntityType.wfEntityTypeHeader
                    End With
                    oShopConfigInfo.gbDeleteInfo(oShopItem)
                End If
            Else
                With oShopConfigInfo
                    .lColumn = 2
                    .lContentID = lContentID
                    .lRow = lRowID
                    .lShopID = oShopItem.lShopID
                    .lType = ASPWebShopEnum.wfEnumEntityType.wfEntityTypeHeader
                End With
                oShopConfigInfo.gbDeleteInfo(oShopItem)
            End If

            oShopConfigInfo = Nothing
            Return True
        Catch excError As Exception
            ' Any failure while saving or deleting the cell is logged with the method name and
            ' reported as False instead of being rethrown.
            oShopItem.oClientInfo.LogSysEvent("mbSaveNavigationInfo " & excError.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves the backgrounds of ten memo page types, each read under its own Shop control prefix
    ''' and stored into the matching memo-type style tag.
    ''' </summary>
    Private Function mbSaveDetailElse(ByVal oGeneral As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean
        If Not (oGeneral Is Nothing) Then
            Dim oParameterNode As XmlNode = oGeneral.selectSingleNode("DlgParams")

            mSaveBackground(oShopItem, oParameterNode, "ShopAGB", ASPWebShopEnum.wfEnumImageType.wfImageTypeAGBBackGround, oShopItem.wfTagStyleMemoTypeAGB)
            mSaveBackground(oShopItem, oParameterNode, "ShopWRR", ASPWebShopEnum.wfEnumImageType.wfImageTypeWRRBackGround, oShopItem.wfTagStyleMemoTypeWRR)
            mSaveBackground(oShopItem, oParameterNode, "ShopNews", ASPWebShopEnum.wfEnumImageType.wfImageTypeNewsBackGround, oShopItem.wfTagStyleMemoTypeNews)
            mSaveBackground(oShopItem, oParameterNode, "ShopContact", ASPWebShopEnum.wfEnumImageType.wfImageTypeContactBackGround, oShopItem.wfTagStyleMemoTypeContact)
            mSaveBackground(oShopItem, oParameterNode, "ShopFeedback", ASPWebShopEnum.wfEnumImageType.wfImageTypeFeedbackBackGround, oShopItem.wfTagStyleMemoTypeFeedback)
            mSaveBackground(oShopItem, oParameterNode, "ShopHelp", ASPWebShopEnum.wfEnumImageType.wfImageTypeHelpBackGround, oShopItem.wfTagStyleMemoTypeHelp)
            mSaveBackground(oShopItem, oParameterNode, "ShopInfo", ASPWebShopEnum.wfEnumImageType.wfImageTypeInfoBackGround, oShopItem.wfTagStyleMemoTypeInfo)
            mSaveBackground(oShopItem, oParameterNode, "ShopJobs", ASPWebShopEnum.wfEnumImageType.wfImageTypeJobsBackGround, oShopItem.wfTagStyleMemoTypeJobs)
            mSaveBackground(oShopItem, oParameterNode, "ShopMess", ASPWebShopEnum.wfEnumImageType.wfImageTypeMessBackGround, oShopItem.wfTagStyleMemoTypeMess)
            mSaveBackground(oShopItem, oParameterNode, "ShopPress", ASPWebShopEnum.wfEnumImageType.wfImageTypePressBackGround, oShopItem.wfTagStyleMemoTypePress)
            oParameterNode = Nothing
        End If

        Return True
    End Function

    ''' <summary>
    ''' Saves the link list font and background first. It then saves font settings for six numbered
    ''' product groups and six selected ones. Each numbered setting uses the prefix with _n and the
    ''' base style tag with n appended, so group 2 is read from ProductGroup_2 into
    ''' wfTagStyleLinkList &amp; 2.
    ''' </summary>
    Private Function mbSaveProductGroups(ByVal oGeneral As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean
        If Not (oGeneral Is Nothing) Then
            Dim oParameterNode As XmlNode
            Dim iNo As Integer

            oParameterNode = oGeneral.selectSingleNode("DlgParams")
            If oParameterNode Is Nothing Then Return False

            mSaveFontInfo(oShopItem, oParameterNode, "ProductGroup", oShopItem.wfTagStyleLinkList)
            mSaveFontInfo(oShopItem, oParameterNode, "ProductGroup", oShopItem.wfTagStyleLinkListFont)
            mSaveBackground(oShopItem, oParameterNode, "ProductGroup", ASPWebShopEnum.wfEnumImageType.wfImageTypeLinkListBackGround, oShopItem.wfTagStyleMasterLinkList)

            ' 6 Productgroups are possible
            For iNo = 1 To 6
                mSaveFontInfo(oShopItem, oParameterNode, "ProductGroup_" & iNo, oShopItem.wfTagStyleLinkList & iNo)
                mSaveFontInfo(oShopItem, oParameterNode, "ProductGroup_" & iNo, oShopItem.wfTagStyleLinkListFont & iNo)
            Next

            ' 6 selected Productgroups are possible
            For iNo = 1 To 6
                mSaveFontInfo(oShopItem, oParameterNode, "ProductGroupSelected_" & iNo, oShopItem.wfTagStyleLinkListSelected & iNo)
                mSaveFontInfo(oShopItem, oParameterNode, "ProductGroupSelected_" & iNo, oShopItem.wfTagStyleLinkListFontSelected & iNo)
            Next

        End If
        Return True
    End Function

    ''' <summary>
    ''' Catalog options, the three subgroup detail positions and the all-catalogs image are saved
    ''' only with the ECO2 edition; without it, the product catalog property is cleared. Catalog
    ''' image height, width and the B2B catalog flag are saved in either case when their controls
    ''' are present.
    ''' </summary>
    Private Function mbSaveProductHierarchy(ByVal oHierarchy As XmlNode, ByVal oShopItem As ASPWebShopItem) As Boolean
        If Not (oHierarchy Is Nothing) Then
            Dim oParameterNode As XmlNode
            Dim oPropertyNode As XmlNode
            Dim iNo As Integer
            Dim oConstants As ASPShopConfigInfo
            Dim sPositionType As String
            Dim oTempNode As XmlNode
            Dim sCatalogOption As String
            Dim oLanguage As Object
            Dim sId As String

            oParameterNode = oHierarchy.selectSingleNode("DlgParams")
            If oParameterNode Is Nothing Then Return False

            If gbCheckDBEditions(oShopItem.oClientInfo, "ECO2") Then
                oPropertyNode = oParameterNode.selectSingleNode("optCatalog")
                sCatalogOption = oPropertyNode.text
                ' optCatalogText stores an empty catalog, and optCatalogCombo stores the chosen
                ' catalog or "0" when none is chosen. Any other option leaves the property
                ' unchanged.
                If sCatalogOption = "optCatalogText" Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesProductCatalog, "")
                ElseIf sCatalogOption = "optCatalogCombo" Then
                    oPropertyNode = oParameterNode.selectSingleNode("cboCatalog")
                    If oPropertyNode.text = "" Then
                        oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesProductCatalog, gsCStr(0))
                    Else
                        oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesProductCatalog, oPropertyNode.text)
                    End If
                End If

                oPropertyNode = oParameterNode.selectSingleNode("cboLinkList")
                If Not oPropertyNode Is Nothing Then
                    oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShowCatalog, oPropertyNode.text)
                End If


                For iNo = 1 To 3
                    oPropertyNode = oParameterNode.selectSingleNode("cboPositionType" & iNo)
                    If Not (oPropertyNode Is Nothing) Then
                        sPositionType = oPropertyNode.text
                        oConstants = New ASPShopConfigInfo
                        ' A position type other than "0" saves a subgroup entry in row 1, with the
                        ' column equal to the position number and the content $type$. A value of
                        ' "0" deletes the entry in that column instead.
                        If Not sPositionType = "0" Then
                            With oConstants
                                .bNewColumn = True
                                .bNewRow = False
                                .lColumn = iNo
                                .lContentID = 1
                                .lEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityNo
                                .lRow = 1
                                .lShopID = oShopItem.lShopID
                                .lType = ASPWebShopEnum.wfEnumEntityType.wfEntityTypeDetailSubGroups
                                .sContent = "$" & sPositionType & "$"
                                .sTagColumn = ""
                                .sTagRow = ""
                            End With
                            oConstants.gbSaveInfo(oShopItem)
                        Else
                            With oConstants
                                .lColumn = iNo
                                .lContentID = 1
                                .lRow = 1
                                .lShopID = oShopItem.lShopID
                                .lType = ASPWebShopEnum.wfEnumEntityType.wfEntityTypeDetailSubGroups
                            End With
                            oConstants.gbDeleteInfo(oShopItem)
                        End If
                    End If
                Next
                oPropertyNode = oParameterNode.selectSingleNode("txtImageProductGroupImageAll")
                ' A missing control clears the internal language's image by storing an empty path.
                If oPropertyNode Is Nothing Then
                    oShopItem.oImageRef.gbSetImage(oShopItem, "", "", ASPWebShopEnum.wfEnumImageType.wfImageTypeCatalogAllImages, oShopItem.sLanguageInternal)
                Else
                    oShopItem.oImageRef.gbSetImage(oShopItem, oPropertyNode.text, "", ASPWebShopEnum.wfEnumImageType.wfImageTypeCatalogAllImages, oShopItem.sLanguageInternal)
                End If

                For Each oLanguage In oShopItem.colLanguages
                    sId = gsCStr(oLanguage)
                    ' Other languages read the control suffixed with their ID and are changed only
                    ' when that control exists.
                    If Not (sId = oShopItem.sLanguageInternal) Then

                        oTempNode = oParameterNode.selectSingleNode("txtImageProductGroupImageAll" & "_" & sId)
                        If Not (oTempNode Is Nothing) Then
                            oShopItem.oImageRef.gbSetImage(oShopItem, oTempNode.text, "", ASPWebShopEnum.wfEnumImageType.wfImageTypeCatalogAllImages, sId)
                        End If
                    End If
                Next
            Else
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesProductCatalog, "")
            End If
            oPropertyNode = oParameterNode.selectSingleNode("txtCatalogHeight")
            If Not (oPropertyNode Is Nothing) Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesCatalogImageHeight, oPropertyNode.text)
            End If
            oPropertyNode = oParameterNode.selectSingleNode("txtCatalogWidth")
            If Not (oPropertyNode Is Nothing) Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesCatalogImageWidth, oPropertyNode.text)
            End If
            oPropertyNode = oParameterNode.selectSingleNode("chkB2BKatalogs")
            If Not (oPropertyNode Is Nothing) Then
                oShopItem.oProp.gbSetProperty(oShopItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesShowB2BKatalogs, oPropertyNode.text)
            End If
        End If
        Return True
    End Function

End Class
