' Builds the HTML fragments that surround the shop page: header, footer, link-list and
' additional-part areas, product-group lists, the catalog hierarchy, a shopping-cart summary combo
' and block texts. gsGetLinks reads layout records from tdWebshopContent, nests them in tables by
' column and row, and swaps $n$ placeholders in each record for markup from the private helpers
' msGetImage, msGetSimpleImage, msGetLanguages and msSetExternalSites. Every method is Shared and
' keeps no state of its own. Settings, styles, cached strings and the database connection come
' from the ASPWebShopItem passed in. gsGetProductHierarchie also writes sSearchGroup back to that
' item. Markup is collected in a FastString and returned as one string.
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Main
Imports dorrador.Sys.Main.Dictionary

Imports dorrador.FrontendSystem.AspTools
Imports dorrador.FrontendApp.Webshop.ASPWebshop.ASPWebShopEnum

  '  Verwaltet die Verbindungsteile auf der Homepage (Menüs etc.)
Public Class ASPWebShopLinks

    ' Erzeugt eine Anzahl von <TD>'s in der TopInfoTable ( Orientierung = 1 )
  Public Shared Function gsGetLinks(ByVal oItem As ASPWebShopItem, ByVal lEntityType As wfEnumEntityType, Optional ByVal lPart As Integer = 0) As String
    ' Reads the content records of one area type for the shop and emits a table row holding one
    ' outer cell. Each record adds a cell whose content has had its placeholders expanded. Column
    ' and row changes are found by comparing each record's ColumnID and RowID with those of the
    ' record before, so the query ordering is part of the logic. With lEntityType
    ' wfEntityTypeAdditionalPart, lPart picks which additional part is read and which style it
    ' gets.
    Dim sSQL As String
    Dim oFS As New FastString
    Dim rs As Recordset
    Dim lColumnID As Integer
    Dim lRowID As Integer
    Dim lCount As Integer
    Dim sCol As String = ""
    Dim sLinksTD As String
    Dim bTableCell As Boolean
    Dim sInfoTD As String
    Dim sRowTags As String = ""

    Dim sBackGround As String
    Dim sColumnTags As String

    sColumnTags = ""
    sRowTags = ""
    sInfoTD = ""
    sLinksTD = ""
    sBackGround = ""

    ' The background attribute is emitted only when an image path exists. The Pelbevio modulation
    ' adds a no-repeat style after it, whether or not a background was found.
    sBackGround = oItem.oImageRef.gsGetImagePath(oItem, wfEnumImageType.wfImageTypeLinkListBackGround, False)
    If sBackGround <> "" Then sBackGround = " Background=""" & sBackGround & """"
    If oItem.sModulation = oItem.wfModulationPelbevio Then
      sBackGround = sBackGround & " Style={background-repeat:no-repeat;} "
    End If

    ' $1$ and $2$ here are SQL template slots, filled before the content placeholders are handled.
    ' The ORDER BY is required because the column and row change checks below only compare against
    ' the previous record.
    sSQL = "SELECT * from tdWebshopContent where WebshopID=$1$ and Type=$2$ order by ColumnID,RowID"
    sSQL = Replace(sSQL, "$1$", gsCStr(oItem.lShopID))
    ' Additional parts are stored under Type 50 plus the part index, so lPart 3 reads the rows
    ' with Type 53. All other area types use their enum value directly.
    If lEntityType <> wfEnumEntityType.wfEntityTypeAdditionalPart Then
      sSQL = Replace(sSQL, "$2$", gsCStr(lEntityType))
    Else
      sSQL = Replace(sSQL, "$2$", 50 + lPart)
    End If

    ' sLinksTD styles the single outer cell and sInfoTD styles the cells for the records. Only a
    ' header can switch on the extra bTableCell nesting, and only when the shop property reads
    ' exactly "-1". A footer gets no classes.
    Select Case lEntityType
      Case wfEnumEntityType.wfEntityTypeFooter
        sInfoTD = ""
        sLinksTD = ""
        bTableCell = False

      Case wfEnumEntityType.wfEntityTypeHeader
        sInfoTD = "Class=""" & oItem.wfStyleHeader & """ "
        sLinksTD = "Class=""" & oItem.wfStyleMasterHeader & """ "
        bTableCell = (oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesTableCell) = "-1")

      Case wfEnumEntityType.wfEntityTypeLinkList
        sInfoTD = "Class=""" & oItem.wfStyleLinkList & """ "
        sLinksTD = "Class=""" & oItem.wfStyleMasterLinkList & """ "
        bTableCell = False

      Case wfEnumEntityType.wfEntityTypeAdditionalPart
        sInfoTD = "Class=""" & oItem.wfStyleAdditionalPart(lPart) & """ "
        sLinksTD = sInfoTD
        bTableCell = False
    End Select

    ' The styles and the query are already fixed at this point, so from here on an additional part
    ' is handled like a link list. The link-list type is what msGetImage and the language lists
    ' receive.
    If lEntityType = wfEnumEntityType.wfEntityTypeAdditionalPart Then
      lEntityType = wfEnumEntityType.wfEntityTypeLinkList
    End If

    ' These opening tags are matched by the closing sequence after the loop, which ends with the
    ' "vorletzter" and "letzter" marks. Any change here must be mirrored there.
    oFS.bAppend ("<TR>" & vbCrLf)
    oFS.bAppend ("<TD " & sLinksTD & " >" & vbCrLf)


    oFS.bAppend("<TABLE cellPadding=""0"" cellSpacing=""0"" Border=""" & oItem.sDebugBorder & """ width=""100%"" height=""100%"" " & sBackGround & ">" & vbCrLf)

    ' The extra row, cell and table opened in table-cell mode are closed by the matching
    ' bTableCell block after the loop.
    If bTableCell Then
      oFS.bAppend ("<TR>" & vbCrLf)
      oFS.bAppend ("<TD>" & vbCrLf)
      oFS.bAppend ("<TABLE cellPadding=""0"" cellSpacing=""0"" Border=""" & oItem.sDebugBorder & """ width=""100%"" height=""100%"">" & vbCrLf)
    End If

    rs = grsGetDBRecordsetDirect(oItem.oClientInfo, sSQL)
    Do Until rs.EOF
      sCol = rs.Fields("Content").sValue

      ' Content containing any "$" is taken as placeholder content and is not translated. Plain
      ' text is translated into the shop item's current language before output.
      If InStr(1, sCol, "$") = 0 Then
        sCol = gsTranslateUserLanguage(oItem.oClientInfo, sCol, oItem.sLanguage)
      End If

      ' lColumnID starts at 0, so the first record never closes a column. When ColumnID differs
      ' from a non-zero previous value, the current row and column table are closed and a new 99%
      ' wide cell is opened with its own table and row. In table-cell mode a further inner cell,
      ' table and row are opened as well.
      If lColumnID <> rs.Fields("ColumnID").lValue And lColumnID <> &H0 Then
        oFS.bAppend ("</TR>" & vbCrLf)
        oFS.bAppend ("</TABLE></TD>" & vbCrLf)
        oFS.bAppend ("<TD width=""99%"">" & vbCrLf)
        oFS.bAppend ("<TABLE cellPadding=""0"" cellSpacing=""0"" Border=""" & oItem.sDebugBorder & """ width=""100%"" height=""100%"">" & vbCrLf)
        oFS.bAppend ("<TR>" & vbCrLf)
        If bTableCell Then
          oFS.bAppend ("<TD width=""100%"">" & vbCrLf)
          oFS.bAppend ("<TABLE cellPadding=""0"" cellSpacing=""0"" Border=""" & oItem.sDebugBorder & """ width=""100%"" height=""100%"">" & vbCrLf)
          oFS.bAppend ("<TR>" & vbCrLf)
        End If
      End If

      ' NewRow and NewColumn are flags that count as set when they equal -1. The open row is
      ' closed only when the column did not change, because a column change has already emitted
      ' "</TR>".
      If rs.Fields("NewRow").lValue = -1 Then
        If lColumnID = rs.Fields("ColumnID").lValue Then
          oFS.bAppend ("</TR>" & vbCrLf)
        End If
        ' In table-cell mode, a new RowID (after the first) closes the inner table and its
        ' surrounding cell and row. It then opens a fresh row, an sInfoTD cell and a borderless
        ' table for the following records.
        If lRowID <> rs.Fields("RowID").lValue And lRowID <> &H0 And bTableCell Then
          oFS.bAppend ("</TABLE>" & vbCrLf)
          oFS.bAppend ("</TD>" & vbCrLf)
          oFS.bAppend ("</TR>" & vbCrLf)

          oFS.bAppend ("<TR>" & vbCrLf)
          oFS.bAppend ("<TD " & sInfoTD & " >" & vbCrLf)
          oFS.bAppend ("<TABLE cellPadding=""0"" cellSpacing=""0"" Border=""0"" width=""100%"">" & vbCrLf)
        End If
        ' RowTags and ColumnTags come from the record and are written into the tag as raw
        ' attribute text.
        sRowTags = rs.Fields("RowTags").sValue

        oFS.bAppend ("<TR " & sRowTags & ">" & vbCrLf)

      End If

      ' A record whose content contains "$4$" (built from the literal 4) gets a top-aligned cell.
      ' Every record closes a cell after its content, even when NewColumn did not open one.
      If rs.Fields("NewColumn").lValue = -1 Then
        sColumnTags = rs.Fields("ColumnTags").sValue
        If InStr(1, sCol, "$" & 4 & "$") > 0 Then
          oFS.bAppend ("<TD valign=""TOP"" " & sInfoTD & " " & sColumnTags & ">" & vbCrLf)
        Else
          oFS.bAppend ("<TD " & sInfoTD & " " & sColumnTags & ">" & vbCrLf)
        End If
      End If
      ' These are stored only after the change checks above, so the next record is compared with
      ' this one.
      lColumnID = rs.Fields("ColumnID").lValue
      lRowID = rs.Fields("RowID").lValue


      ' Each token is tested with InStr before Replace. That way the image lookup and the
      ' tdWebShopEntitySites query in msSetExternalSites run only for tokens present in the
      ' content. msSetExternalSites then fills in the external-site markers left by the generated
      ' link, using the entity that matches the token.
      If InStr(1, sCol, "$3$") > 0 Then
        sCol = Replace(sCol, "$3$", msGetImage(oItem, "", wfEnumActionType.wfActionAGB, lEntityType, wfEnumImageType.wfImageTypeAGB, wfEnumShopProperties.wfShopPropertiesTextAGB))
        sCol = msSetExternalSites(oItem, wfEnumWebEntity.wfWebEntityAGB, sCol)
      End If

      If InStr(1, sCol, "$53$") > 0 Then
        sCol = Replace(sCol, "$53$", msGetImage(oItem, "", wfEnumActionType.wfActionWRR, lEntityType, wfEnumImageType.wfImageTypeWRR, wfEnumShopProperties.wfShopPropertiesTextWRR))
        sCol = msSetExternalSites(oItem, wfEnumWebEntity.wfWebEntityWRR, sCol)
      End If

      If InStr(1, sCol, "$2$") > 0 Then
        sCol = Replace(sCol, "$2$", msGetImage(oItem, "", wfEnumActionType.wfActionShoppingCart, lEntityType, wfEnumImageType.wfImageTypeBasket, wfEnumShopProperties.wfShopPropertiesTextBasket))
        sCol = msSetExternalSites(oItem, wfEnumWebEntity.wfWebEntityShoppingCart, sCol)
      End If
      If InStr(1, sCol, "$1$") > 0 Then
        sCol = Replace(sCol, "$1$", msGetImage(oItem, "", wfEnumActionType.wfActionStart, lEntityType, wfEnumImageType.wfImageTypeHome, wfEnumShopProperties.wfShopPropertiesTextHome))
        sCol = msSetExternalSites(oItem, wfEnumWebEntity.wfWebEntityHome, sCol)
      End If
      ' Unlike the other tokens, "$4$" replaces the whole content with the cached complete link
      ' list. For example, "Menu $4$" becomes just the cached list, and its external-site markers
      ' are then resolved for the product-group entity.
      If InStr(1, sCol, "$4$") > 0 Then
        sCol = oItem.wfCacheLinkListComplete
        sCol = msSetExternalSites(oItem, wfEnumWebEntity.wfWebEntityProductgroups, sCol)
      End If

      If InStr(1, sCol, "$9$") > 0 Then
        ' The language list gets the record's cell class and column tags as attributes for each of
        ' its rows. The horizontal variant puts them on its single row.
        sCol = Replace(sCol, "$9$", msGetLanguages(oItem, lEntityType, sInfoTD & " " & sColumnTags))
        sCol = msSetExternalSites(oItem, wfEnumWebEntity.wfWebEntityLanguages, sCol)
      End If
      If InStr(1, sCol, "$42$") > 0 Then
        sCol = Replace(sCol, "$42$", msGetLanguagesHorizontal(oItem, lEntityType, sInfoTD & " " & sColumnTags))
        sCol = msSetExternalSites(oItem, wfEnumWebEntity.wfWebEntityLanguagesHorizontal, sCol)
      End If
      ' The logo and the general link list pass a catalog or document ID taken from a shop
      ' property as the link parameter. Most other fixed tokens pass an empty parameter.
      If InStr(1, sCol, "$5$") > 0 Then
        Dim sLogo As String
        sLogo = oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesIDLogo)
        sCol = Replace(sCol, "$5$", msGetImage(oItem, sLogo, wfEnumActionType.wfActionService, lEntityType, wfEnumImageType.wfImageTypeLogo, wfEnumShopProperties.wfShopPropertiesTextLogo))
        sCol = msSetExternalSites(oItem, wfEnumWebEntity.wfWebEntityLogo, sCol)
      End If
      If InStr(1, sCol, "$6$") > 0 Then
        sCol = Replace(sCol, "$6$", msGetImage(oItem, "", wfEnumActionType.wfActionNews, lEntityType, wfEnumImageType.wfImageTypeNews, wfEnumShopProperties.wfShopPropertiesTextNews))
        sCol = msSetExternalSites(oItem, wfEnumWebEntity.wfWebEntityNews, sCol)
      End If
      If InStr(1, sCol, "$7$") > 0 Then
        sCol = Replace(sCol, "$7$", msGetImage(oItem, "", wfEnumActionType.wfActionContact, lEntityType, wfEnumImageType.wfImageTypeContact, wfEnumShopProperties.wfShopPropertiesTextContact))
        sCol = msSetExternalSites(oItem, wfEnumWebEntity.wfWebEntityContact, sCol)
      End If
      If InStr(1, sCol, "$8$") > 0 Then
        Dim sLinkCatalogID As String
        sLinkCatalogID = oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesIDLinkList)
        sCol = Replace(sCol, "$8$", msGetImage(oItem, sLinkCatalogID, wfEnumActionType.wfActionService, lEntityType, wfEnumImageType.wfImageTypeLink, wfEnumShopProperties.wfShopPropertiesTextService))
        sCol = msSetExternalSites(oItem, wfEnumWebEntity.wfWebEntityLink, sCol)
      End If

      ' Handles nine numbered link tokens whose web-entity, image-type and text-property values
      ' all count up from their "1" members. For example, lCount 3 uses wfWebEntityLink1 + 2 as
      ' the token number, image type wfImageTypeLink1 + 2 and property wfShopPropertiesIDLinkList1
      ' + 2. This relies on each enum's members being consecutive.
      For lCount = 1 To 9
        If InStr(1, sCol, "$" & wfEnumWebEntity.wfWebEntityLink1 + lCount - 1 & "$") > 0 Then
          Dim sLinkCatalogID As String
          sLinkCatalogID = oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesIDLinkList1 + lCount - 1)
          sCol = Replace(sCol, "$" & wfEnumWebEntity.wfWebEntityLink1 + lCount - 1 & "$", msGetImage(oItem, sLinkCatalogID, wfEnumActionType.wfActionService, lEntityType, wfEnumImageType.wfImageTypeLink1 + lCount - 1, wfEnumShopProperties.wfShopPropertiesTextLinkList1 + lCount - 1))
          sCol = msSetExternalSites(oItem, wfEnumWebEntity.wfWebEntityLink1 + lCount - 1, sCol)
        End If

      Next
      If InStr(1, sCol, "$10$") > 0 Then
        sCol = Replace(sCol, "$10$", msGetImage(oItem, "", wfEnumActionType.wfActionHotTopic, lEntityType, wfEnumImageType.wfImageTypeHotTopic, wfEnumShopProperties.wfShopPropertiesTextHotTopic))
        sCol = msSetExternalSites(oItem, wfEnumWebEntity.wfWebEntityHotTopic, sCol)
      End If

      ' These tokens insert plain images (Bild1 to Bild10) with no link and no external-site step.
      ' A token whose image has neither path nor name is replaced by an empty string.
      If InStr(1, sCol, "$11$") > 0 Then
        sCol = Replace(sCol, "$11$", msGetSimpleImage(oItem, wfEnumImageType.wfImageTypeBild1))
      End If

      If InStr(1, sCol, "$12$") > 0 Then
        sCol = Replace(sCol, "$12$", msGetSimpleImage(oItem, wfEnumImageType.wfImageTypeBild2))
      End If

      If InStr(1, sCol, "$13$") > 0 Then
        sCol = Replace(sCol, "$13$", msGetSimpleImage(oItem, wfEnumImageType.wfImageTypeBild3))
      End If

      If InStr(1, sCol, "$14$") > 0 Then
        sCol = Replace(sCol, "$14$", msGetSimpleImage(oItem, wfEnumImageType.wfImageTypeBild4))
      End If

      If InStr(1, sCol, "$15$") > 0 Then
        sCol = Replace(sCol, "$15$", msGetSimpleImage(oItem, wfEnumImageType.wfImageTypeBild5))
      End If

      If InStr(1, sCol, "$20$") > 0 Then
        sCol = Replace(sCol, "$20$", msGetSimpleImage(oItem, wfEnumImageType.wfImageTypeBild6))
      End If

      If InStr(1, sCol, "$21$") > 0 Then
        sCol = Replace(sCol, "$21$", msGetSimpleImage(oItem, wfEnumImageType.wfImageTypeBild7))
      End If

      If InStr(1, sCol, "$22$") > 0 Then
        sCol = Replace(sCol, "$22$", msGetSimpleImage(oItem, wfEnumImageType.wfImageTypeBild8))
      End If

      If InStr(1, sCol, "$23$") > 0 Then
        sCol = Replace(sCol, "$23$", msGetSimpleImage(oItem, wfEnumImageType.wfImageTypeBild9))
      End If

      If InStr(1, sCol, "$24$") > 0 Then
        sCol = Replace(sCol, "$24$", msGetSimpleImage(oItem, wfEnumImageType.wfImageTypeBild10))
      End If

      If InStr(1, sCol, "$19$") > 0 Then
        sCol = Replace(sCol, "$19$", msGetImage(oItem, "", wfEnumActionType.wfActionFeedback, lEntityType, wfEnumImageType.wfImageTypeFeedback, wfEnumShopProperties.wfShopPropertiesTextFeedback))
        sCol = msSetExternalSites(oItem, wfEnumWebEntity.wfWebEntityFeedback, sCol)
      End If

      If InStr(1, sCol, "$25$") > 0 Then
        sCol = Replace(sCol, "$25$", msGetImage(oItem, "", wfEnumActionType.wfActionHelp, lEntityType, wfEnumImageType.wfImageTypeHelp, wfEnumShopProperties.wfShopPropertiesTextHelp))
        sCol = msSetExternalSites(oItem, wfEnumWebEntity.wfWebEntityHelp, sCol)
      End If

      If InStr(1, sCol, "$26$") > 0 Then
        sCol = Replace(sCol, "$26$", msGetImage(oItem, "", wfEnumActionType.wfActionInfo, lEntityType, wfEnumImageType.wfImageTypeInfo, wfEnumShopProperties.wfShopPropertiesTextInfo))
        sCol = msSetExternalSites(oItem, wfEnumWebEntity.wfWebEntityInfo, sCol)
      End If
      If InStr(1, sCol, "$28$") > 0 Then
        sCol = Replace(sCol, "$28$", msGetImage(oItem, "", wfEnumActionType.wfActionJobs, lEntityType, wfEnumImageType.wfImageTypeJobs, wfEnumShopProperties.wfShopPropertiesTextJobs))
        sCol = msSetExternalSites(oItem, wfEnumWebEntity.wfWebEntityJobs, sCol)
      End If
      If InStr(1, sCol, "$29$") > 0 Then
        sCol = Replace(sCol, "$29$", msGetImage(oItem, "", wfEnumActionType.wfActionMess, lEntityType, wfEnumImageType.wfImageTypeMess, wfEnumShopProperties.wfShopPropertiesTextMess))
        sCol = msSetExternalSites(oItem, wfEnumWebEntity.wfWebEntityMess, sCol)
      End If
      If InStr(1, sCol, "$30$") > 0 Then
        sCol = Replace(sCol, "$30$", msGetImage(oItem, "", wfEnumActionType.wfActionPress, lEntityType, wfEnumImageType.wfImageTypePress, wfEnumShopProperties.wfShopPropertiesTextPress))
        sCol = msSetExternalSites(oItem, wfEnumWebEntity.wfWebEntityPress, sCol)
      End If
      If InStr(1, sCol, "$27$") > 0 Then
        sCol = Replace(sCol, "$27$", msGetImage(oItem, "", wfEnumActionType.wfActionShowDetail, lEntityType, wfEnumImageType.wfImageTypeShowDetail, wfEnumShopProperties.wfShopPropertiesTextShowDetail))
        sCol = msSetExternalSites(oItem, wfEnumWebEntity.wfWebEntityShowDetail, sCol)
      End If
      If InStr(1, sCol, "$31$") > 0 Then
        sCol = Replace(sCol, "$31$", msGetImage(oItem, "", wfEnumActionType.wfActionSearchPage, lEntityType, wfEnumImageType.wfImageTypeSearchPage, wfEnumShopProperties.wfShopPropertiesTextSearchPage))
        sCol = msSetExternalSites(oItem, wfEnumWebEntity.wfWebEntitySearchPage, sCol)
      End If


      ' These tokens insert strings prepared in advance on the shop item. The separator token
      ' "$47$" is the only one of them built on each call. None of them runs through
      ' msSetExternalSites.
      If InStr(1, sCol, "$43$") > 0 Then
        sCol = Replace(sCol, "$43$", oItem.wfCacheB2BLogin)
      End If
      If InStr(1, sCol, "$50$") > 0 Then
        sCol = Replace(sCol, "$50$", oItem.wfCacheReport)
      End If
      If InStr(1, sCol, "$45$") > 0 Then
        sCol = Replace(sCol, "$45$", oItem.wfCacheSearch)
      End If
      If InStr(1, sCol, "$48$") > 0 Then
        sCol = Replace(sCol, "$48$", oItem.wfCacheSearchAlways)
      End If
      If InStr(1, sCol, "$46$") > 0 Then
        sCol = Replace(sCol, "$46$", oItem.wfCacheProductGroup)
      End If
      If InStr(1, sCol, "$49$") > 0 Then
        sCol = Replace(sCol, "$49$", oItem.wfCacheProductGroupAlways)
      End If
      If InStr(1, sCol, "$44$") > 0 Then
        sCol = Replace(sCol, "$44$", oItem.wfCacheChangeB2B)
      End If
      If InStr(1, sCol, "$47$") > 0 Then
        sCol = Replace(sCol, "$47$", ASPWebShopLinkList.gsGetSeperator(oItem))
      End If
      If InStr(1, sCol, "$52$") > 0 Then
        sCol = Replace(sCol, "$52$", oItem.wfCacheSeperatorWhenChangeB2B)
      End If
      If InStr(1, sCol, "$51$") > 0 Then
        sCol = Replace(sCol, "$51$", oItem.wfCacheSeperatorWhenSearch)
      End If

      ' Each of the four loops maps a range of sixteen web-entity numbers to tokens. The same
      ' offset from the range start selects the image type and the text property, and the entity
      ' parameter comes from oEntityParams. For example, wfWebEntityPara1 + 2 uses image
      ' wfImageTypePara1 + 2 and text wfShopPropertiesTextPara1 + 2. The loop counter doubles as
      ' the token number and as the entity passed to msSetExternalSites.
      For lCount = wfEnumWebEntity.wfWebEntityPara1 To wfEnumWebEntity.wfWebEntityPara16
        If InStr(1, sCol, "$" & lCount & "$") > 0 Then
          sCol = Replace(sCol, "$" & lCount & "$", msGetImage(oItem, oItem.oEntityParams.gsGetParam(oItem, lCount), wfEnumActionType.wfActionExtern, lEntityType, wfEnumImageType.wfImageTypePara1 + lCount - wfEnumWebEntity.wfWebEntityPara1, wfEnumShopProperties.wfShopPropertiesTextPara1 + lCount - wfEnumWebEntity.wfWebEntityPara1))
          sCol = msSetExternalSites(oItem, lCount, sCol)
        End If
      Next

      ' Same scheme, with product-detail links for the Product1 to Product16 entities.
      For lCount = wfEnumWebEntity.wfWebEntityProduct1 To wfEnumWebEntity.wfWebEntityProduct16
        If InStr(1, sCol, "$" & lCount & "$") > 0 Then
          sCol = Replace(sCol, "$" & lCount & "$", msGetImage(oItem, oItem.oEntityParams.gsGetParam(oItem, lCount), wfEnumActionType.wfActionProductDetails, lEntityType, wfEnumImageType.wfImageTypeProduct1 + lCount - wfEnumWebEntity.wfWebEntityProduct1, wfEnumShopProperties.wfShopPropertiesTextProduct1 + lCount - wfEnumWebEntity.wfWebEntityProduct1))
          sCol = msSetExternalSites(oItem, lCount, sCol)
        End If
      Next


      ' Same scheme, with product-list links for the Products1 to Products16 entities.
      For lCount = wfEnumWebEntity.wfWebEntityProducts1 To wfEnumWebEntity.wfWebEntityProducts16
        If InStr(1, sCol, "$" & lCount & "$") > 0 Then
          sCol = Replace(sCol, "$" & lCount & "$", msGetImage(oItem, oItem.oEntityParams.gsGetParam(oItem, lCount), wfEnumActionType.wfActionProducts, lEntityType, wfEnumImageType.wfImageTypeProducts1 + lCount - wfEnumWebEntity.wfWebEntityProducts1, wfEnumShopProperties.wfShopPropertiesTextProducts1 + lCount - wfEnumWebEntity.wfWebEntityProducts1))
          sCol = msSetExternalSites(oItem, lCount, sCol)
        End If
      Next

      ' Same scheme, with form links for the Form1 to Form16 entities.
      For lCount = wfEnumWebEntity.wfWebEntityForm1 To wfEnumWebEntity.wfWebEntityForm16
        If InStr(1, sCol, "$" & lCount & "$") > 0 Then
          sCol = Replace(sCol, "$" & lCount & "$", msGetImage(oItem, oItem.oEntityParams.gsGetParam(oItem, lCount), wfEnumActionType.wfActionForm, lEntityType, wfEnumImageType.wfImageTypeForm1 + lCount - wfEnumWebEntity.wfWebEntityForm1, wfEnumShopProperties.wfShopPropertiesTextForm1 + lCount - wfEnumWebEntity.wfWebEntityForm1))
          sCol = msSetExternalSites(oItem, lCount, sCol)
        End If
      Next



      oFS.bAppend (sCol & vbCrLf)

      oFS.bAppend ("</TD>" & vbCrLf)
      rs.MoveNext()
    Loop

    ' Closes, in reverse order, the extra nesting level opened before the loop when table-cell
    ' mode is on.
    If bTableCell Then
      oFS.bAppend ("</TR>" & vbCrLf)
      oFS.bAppend ("</TABLE>" & vbCrLf)
      oFS.bAppend ("</TD>" & vbCrLf)
    End If
    oFS.bAppend ("</TR>" & vbCrLf) 'vorletzter
    oFS.bAppend ("</TABLE>" & vbCrLf)
    oFS.bAppend ("</TD>" & vbCrLf)

    oFS.bAppend (" </TR>" & vbCrLf) 'letzter

    gsGetLinks = oFS.sString
  End Function
  ''' <summary>
  ''' Lists every product group that has at least one active product assigned to a webshop, with
  ''' descriptions localized through a left join that falls back to the base description. Link lists
  ''' and additional parts get one row per group plus a spacer row. A header gets a single row with
  ''' one cell per group, whose widths add up to 100%.
  ''' </summary>
  Public Shared Function gsGetProductGroups(ByVal oItem As ASPWebShopItem, ByVal lEntityType As wfEnumEntityType, ByVal sInfoTD As String) As String
    Dim sSQL As String
    Dim oFS As New FastString
    Dim rs As Recordset
    Dim lCount As Integer
    Dim lGroups As Integer
    Dim sClass As String
    Dim sFont As String
    Dim sTDWidth As String


    ' The group count is only used to split the header width among the cells.
    lGroups = mlGetProductGroupsCount(oItem)


    sSQL = "select distinct(ISNULL(pgd.ProductGroupDesc, pg.ProductGroupDesc)) as ProductGroupDesc,pg.ProductGroupName " &
            "from tdProducts as p, " &
            " tdWebShopProducts as wsp, " &
            " tdProductGroups as pg " &
            " left join tdProductGroupDesc as pgd on pgd.Language=" & gsStr2Sql(oItem.sLanguage) & " and pg.ProductGroupName= pgd.ProductGroupName " &
            "Where p.ProductID=wsp.ProductID  And pg.ProductGroupName = p.ProductGroup AND p.InActive = 0 " &
            "order by ProductGroupDesc"

    ' A header wraps all group cells in one row, opened here and closed after the loop. The list
    ' layouts open their own rows for each group.
    oFS.bAppend("<FORM Method=""POST"" Action=""" + oItem.sAction + """ >" & vbCrLf)
    oFS.bAppend("<TABLE BORDER=""" & oItem.sDebugBorder & """ CELLSPACING=""1"" CELLPADDING=""0"" WIDTH=""100%"">")

    If lEntityType = wfEnumEntityType.wfEntityTypeHeader Then
      oFS.bAppend ("<TR>")
    End If

    rs = grsGetDBRecordsetDirect(oItem.oClientInfo, sSQL)
    Do Until rs.EOF

      ' The group currently shown on the item uses the selected class and font. The suffix "1"
      ' then makes the level-1 variant, so a class "LinkList" becomes "LinkList1", matching the
      ' level suffixes used in the hierarchy.
      If oItem.sGroup = rs.Fields("ProductGroupName").sValue Then
        sClass = oItem.wfStyleLinkListSelected
        sFont = oItem.wfStyleLinkListFontSelected
      Else
        sClass = oItem.wfStyleLinkList
        sFont = oItem.wfStyleLinkListFont
      End If

      sClass = sClass & 1
      sFont = sFont & 1

      Select Case lEntityType
        Case wfEnumEntityType.wfEntityTypeAdditionalPart, wfEnumEntityType.wfEntityTypeLinkList
          Dim sTmpGroup As String
          oFS.bAppend("<TR class=""" & sClass & """><TD class=""" & sClass & """>")
          ' In list layouts the group name is URL-encoded before it is used as both link
          ' parameters. The header variant passes the raw name.
          sTmpGroup = oItem.oServer.UrlEncode(rs.Fields("ProductGroupName").sValue)
          oFS.bAppend(ASPWebShopLink.gsGetLink(oItem, "<NOBR>" & rs.Fields("ProductGroupDesc").sValue & "</NOBR>", sTmpGroup, sTmpGroup, oItem.sLanguage, wfEnumActionType.wfActionProducts, sFont))
          oFS.bAppend("</TD></TR>")
          oFS.bAppend("<TR class=""" & sClass & """><TD class=""" & sClass & """>")
          oFS.bAppend(ASPWebShopLink.gsGetSpace)
          oFS.bAppend("</TD></TR>")

        Case wfEnumEntityType.wfEntityTypeHeader
          lCount = lCount + 1

          ' Every cell but the last gets the rounded even share, and the last takes the remainder,
          ' so the widths sum to 100. For example, 3 groups give CInt(33.33) = 33% for the first
          ' two cells and 100 - 2 * 33 = 34% for the third.
          If lCount < lGroups Then
            sTDWidth = CStr(CInt(100 / lGroups)) & "%"
          Else
            sTDWidth = CStr(100 - (lGroups - 1) * CInt(100 / lGroups)) & "%"
          End If
          oFS.bAppend("<TD Width=" & sTDWidth & " " & sInfoTD & ">")
          oFS.bAppend(ASPWebShopLink.gsGetLink(oItem, rs.Fields("ProductGroupDesc").sValue, rs.Fields("ProductGroupName").sValue, rs.Fields("ProductGroupName").sValue, oItem.sLanguage, wfEnumActionType.wfActionProducts, sFont))
          oFS.bAppend ("</TD>")

      End Select

      rs.MoveNext()
    Loop

    If lEntityType = wfEnumEntityType.wfEntityTypeHeader Then
      oFS.bAppend ("</TR>")
    End If

    oFS.bAppend("</TABLE>")
    oFS.bAppend("</FORM>" & vbCrLf)

    gsGetProductGroups = oFS.sString
  End Function

  ''' <summary>
  ''' Fills sCartCombo with a list combo of the basket rows headed by a translated position count,
  ''' and fills sCartSum with the basket total. The basket detail string must contain the "$-2-$"
  ''' separator, because the part after it is read as the sum.
  ''' </summary>
  Public Shared Function gbGetCartInfo(ByVal oItem As ASPWebShopItem, ByRef sCartCombo As String, ByRef sCartSum As String) As Boolean

    Dim sHTML As String
    Dim sTmp As String = ""

    Dim asValues() As String
    Dim asRows() As String

    Dim lMax As Integer
    Dim i As Integer
    Dim s(2) As String

    s(0) = "Warenkorb:"
    s(1) = "Warenwert:"
    s(2) = "*** derzeit $1$ Positionen ***"
    gbTranslateUserLanguageArray(oItem.oClientInfo, s, oItem.sLanguage)

    ' The basket string has the form "rows$-2-$sum" with rows split by "$-1-$". For example,
    ' "A$-1-$B$-2-$9,90" gives the rows A and B and the sum "9,90".
    sHTML = ASPWebShopShoppingCart.gsGetBasketProductDetail(oItem, True)
    asValues = Split(sHTML, "$-2-$")
    asRows = Split(asValues(0), "$-1-$")
    ' Die Rows die Werte substituieren
    sHTML = Replace(asValues(0), "$-1-$", ";")
    ' An array with no elements (UBound -1) counts as zero positions; otherwise the count is
    ' UBound + 1. In the example, two rows give "$1$" replaced by 2 in the header line.
    lMax = UBound(asRows)
    If lMax = -1 Then lMax = 0 Else lMax = lMax + 1
    s(2) = Replace(s(2), "$1$", gsCStr(lMax))
    ' The header line leads the combo entries. The For loop builds one "l" value for each entry,
    ' counting the header: two rows give the text "header;A;B" and the values "l;l;l".
    If sHTML <> "" Then
      sHTML = ";" & sHTML
    End If
    For i = 1 To lMax + 1
      If sTmp <> "" Then sTmp = sTmp & ";"
      sTmp = sTmp & "l"
    Next
    sHTML = s(2) & sHTML

    sCartCombo = AspCombo.gsWriteListCombo(oItem.oClientInfo, "cboInfoProducts", sTmp, sHTML, "", "", ";")
    sCartSum = asValues(1)

  End Function

  ''' <summary>
  ''' Emits the catalog tree as indented link rows. CatalogTree codes are dot-terminated segments
  ''' that the SQL LIKE pattern "____." matches as four characters each. Without a hierarchy or an
  ''' active group, only top-level catalogs are listed. Otherwise the children of catalog lHierarchy
  ''' are listed, plus the children of each level along the path down to the active catalog.
  ''' sSearchGroup on the item is set to the pattern for the next level down.
  ''' </summary>
  Public Shared Function gsGetProductHierarchie(ByVal oItem As ASPWebShopItem, ByVal lEntityType As wfEnumEntityType, ByVal sInfoTD As String, ByVal lHierarchy As Integer) As String
    Dim sSQL As String
    Dim oFS As New FastString
    Dim rs As Recordset
    Dim sClass As String = ""
    Dim sString As String = ""
    Dim sSearch As String = ""
    Dim sSearchTree As String
    Dim sSearchGroup As String = ""
    Dim sActiveParent As String = ""
    Dim sActive As String
    Dim sActualCatalogTree As String = ""
    Dim sActualChild As String = ""
    Dim lMaxValue As String = ""
    Dim lMaxLevels As Integer
    Dim lDifference As Integer
    Dim sFont As String = ""
    Dim sTemp As String = ""
    Dim i As Integer
    Dim arrGroup As String()
    Dim arrActiveGroup As String()
    Dim j As Integer
    Dim sLink As String
    Dim sModulation As String
    Dim bCheckCustomerCatalogs As Boolean

    Dim iItemWidth As Integer

    ' The item's current group is treated here as a CatalogID, not as a product group name.
    sActive = oItem.sGroup
    sSearchTree = " catalogtree like $1$ "

    ' The customer-catalog restriction applies only to B2B logins whose shop property converts to
    ' True.
    If oItem.bIsB2BLogin Then
      bCheckCustomerCatalogs = gbCBool(oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesCustomerCatalog))
    End If


    If lHierarchy = 0 And sActive = "" Then
      sSearch = " catalogtree like '____.'"
      oItem.sSearchGroup = "____."
    Else
      If sActive = "" Then
        sSearch = " catalogtree like $2$"
      Else
        sSearch = " ($1$ catalogtree like $2$) AND catalogtree like $3$"
      End If
      ' lMaxLevels is the segment count of the parent tree and serves as the base for the
      ' indentation level of every row. For example, "0001." splits into "0001" and "", so UBound
      ' gives 1, and the child pattern becomes "0001.____.".
      sActiveParent = gsGetDBValue(oItem.oClientInfo, "CatalogTree", "tdProductCatalogs", "CatalogID=" & lHierarchy)
      arrGroup = Split(sActiveParent, ".")
      lMaxLevels = UBound(arrGroup)
      If lMaxLevels = -1 Then lMaxLevels = 0
      sActiveParent = sActiveParent & "____."
      oItem.sSearchGroup = sActiveParent
      sSearch = Replace(sSearch, "$2$", gsStr2Sql(sActiveParent))
      sSearch = Replace(sSearch, "$3$", gsStr2Sql(sActiveParent & "%"))
    End If


    If sActive <> "" Then
      sActualChild = sActive
      sActualChild = gsGetDBValue(oItem.oClientInfo, "CatalogTree", "tdProductCatalogs", "CatalogID=" & gsStr2Sql(sActualChild))

      oItem.sSearchGroup = sActualChild & "____."

      arrActiveGroup = Split(sActiveParent, ".")
      arrGroup = Split(sActualChild, ".")

      ' Adds one child pattern for each level from the parent down to the active catalog. With
      ' parent pattern "0001.____." (UBound 2) and active tree "0001.0002.0003." (UBound 3), i
      ' runs from 1 to 2. That yields the patterns "0001.0002.____." and "0001.0002.0003.____.",
      ' which are ORed with the parent's child pattern. The whole filter is still limited to trees
      ' starting with "0001.____.".
      For i = UBound(arrActiveGroup) - 1 To UBound(arrGroup) - 1
        sActualCatalogTree = ""
        If sSearchGroup <> "" Then
          sSearchGroup = sSearchGroup & " or "
        End If
        For j = 0 To i
          If sActualCatalogTree <> "" Then
            sActualCatalogTree = sActualCatalogTree & "."
          End If
          sActualCatalogTree = sActualCatalogTree & arrGroup(j)
        Next
        sActualCatalogTree = sActualCatalogTree & ".____."
        sSearchGroup = sSearchGroup & Replace(sSearchTree, "$1$", gsStr2Sql(sActualCatalogTree))

      Next
      If sSearchGroup = "" Then
        sSearch = Replace(sSearch, "$1$", sSearchGroup)
      Else
        sSearch = Replace(sSearch, "$1$", sSearchGroup & " OR")
      End If
    End If

    ' Keeps only catalogs assigned to the logged-in customer in tdWebshopCustomerProductCatalogs.
    ' This relies on the alias pc used in both query variants below.
    If bCheckCustomerCatalogs Then
      sSearch = sSearch & " AND EXISTS (Select *  FROM tdWebshopCustomerProductCatalogs as wcpc  WHERE wcpc.catalogID = pc.CatalogID AND  wcpc.CustomerID=" & oItem.lCustomerID & ")"
    End If

    ' For the internal language the base descriptions and images are read directly. For other
    ' languages the left join supplies a translated description and image ID and falls back to the
    ' base values with ISNULL.
    If oItem.sLanguage = oItem.sLanguageInternal Then
      sSQL = "select pc.CatalogID, pc.CatalogName, pc.CatalogDesc, pc.DocumentIDSmall, pc.CatalogTree  from tdProductCatalogs as pc  Where" & sSearch & " order by catalogtree"
    Else
      sSQL = "select pc.CatalogID, pc.CatalogName, ISNULL(pcd.CatalogDesc,pc.CatalogDesc) as CatalogDesc,ISNULL(pcd.DocumentIDSmall,pc.DocumentIDSmall) as DocumentIDSmall, pc.CatalogTree  from tdProductCatalogs as pc left join tdProductCatalogDesc as pcd ON pc.CatalogID=pcd.CatalogID AND pcd.Language=" & gsStr2Sql(oItem.sLanguage) & " Where" & sSearch & " order by catalogtree"

    End If

    oFS.bAppend("<!-- START ProductHierarchie -->" & vbCrLf)
    oFS.bAppend("<TABLE BORDER=""" & oItem.sDebugBorder & """ CELLSPACING=""1"" CELLPADDING=""0"" width=""100%"">" & vbCrLf)

    oFS.bAppend ("<FORM Method=""POST"" Action=""" + oItem.sAction + """ >" & vbCrLf)

    rs = grsGetDBRecordsetDirect(oItem.oClientInfo, sSQL)

    Do Until rs.EOF

      If oItem.sGroup = rs.Fields("CatalogID").sValue Then
        oFS.bAppend ("<TR class=""" + oItem.wfStyleLinkListSelected + """>" & vbCrLf)
        oFS.bAppend ("<TD class=""" + oItem.wfStyleLinkListSelected + """>" & vbCrLf)
      Else
        oFS.bAppend ("<TR class=""" + oItem.wfStyleLinkList + """>" & vbCrLf)
        oFS.bAppend ("<TD class=""" + oItem.wfStyleLinkList + """>" & vbCrLf)
      End If

      arrGroup = Split(rs.Fields("CatalogTree").sValue, ".")
      ' The indentation level is the row's segment count minus the parent's. With lMaxLevels 1,
      ' the row "0001.0002." gets level 1 and "0001.0002.0003.0004." gets level 3. The level is
      ' appended to the style names.
      lDifference = UBound(arrGroup) - lMaxLevels

      If oItem.sGroup = rs.Fields("CatalogID").sValue Then
        sClass = oItem.wfStyleLinkListSelected & lDifference
        sFont = oItem.wfStyleLinkListFontSelected & lDifference
      Else
        sClass = oItem.wfStyleLinkList & lDifference
        sFont = oItem.wfStyleLinkListFont & lDifference
      End If

      ' The per-level property sets how many spacer pairs indent the entry, and an empty value
      ' counts as 0. With "2", four 3% spacer cells are written, and after the loop iItemWidth is
      ' 5, so the text cell gets 100 - 4 * 3 = 88%. With 0 the loop body is skipped and the text
      ' cell gets 100%.
      lMaxValue = oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesHierarchieLevelTypeStart + lDifference)

      If lMaxValue = "" Then
        lMaxValue = "0"
      End If

      sModulation = oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesModulation)

      ' Shop modulation 500 renders a text link from the description, falling back to the catalog
      ' name, with the description also passed as an extra link argument. Modulation 501 renders
      ' the catalog's small image document. Any other value leaves sString as it was after the
      ' previous record.
      If sModulation = gsCStr(500) Then
        sString = rs.Fields("CatalogDesc").sValue
        sLink = rs.Fields("CatalogDesc").sValue
        If sString = "" Then
          sString = rs.Fields("CatalogName").sValue
        End If
        sString = "<NOBR>" & sString & "</NOBR>"
        sString = ASPWebShopLink.gsGetLink(oItem, sString, rs.Fields("CatalogID").sValue,
                                         rs.Fields("CatalogID").sValue, oItem.sLanguage, wfEnumActionType.wfActionProducts, sFont, sLink)

      ElseIf sModulation = gsCStr(501) Then
        sString = msGetHierarchyImage(oItem, rs.Fields("DocumentIDSmall").sValue, rs.Fields("CatalogID").lValue, sClass)
      End If

      ' The search-engine link text is written after the row's layout table, inside the same outer
      ' cell.
      sTemp = oItem.gsGetLinkSearchEngine(wfEnumActionType.wfActionProducts, rs.Fields("CatalogID").sValue)

      oFS.bAppend ("<TABLE BORDER=""" & oItem.sDebugBorder & """ CELLSPACING=""0"" CELLPADDING=""0"" width=""100%"" >" & vbCrLf)
      oFS.bAppend ("<TR class=""" & sClass & """>" & vbCrLf)
      oFS.bAppend ("<TD class=""" & sClass & """ width=""3%"">" & vbCrLf)
      oFS.bAppend (ASPWebShopLink.gsGetSpace)
      oFS.bAppend ("</TD>" & vbCrLf)
      oFS.bAppend ("<TD class=""" & sClass & """ width=""94%"">" & vbCrLf)
      oFS.bAppend ("<NOBR>" & vbCrLf)
      oFS.bAppend ("<TABLE BORDER=""" & oItem.sDebugBorder & """ CELLSPACING=""0"" CELLPADDING=""0"" Width=""100%"">" & vbCrLf)
      oFS.bAppend ("<TR class=""" & sClass & """>" & vbCrLf)
      For iItemWidth = 1 To 2 * CInt(lMaxValue)
        oFS.bAppend ("<TD class=""" & sClass & """ width=""3%"" >" & vbCrLf)
        oFS.bAppend (ASPWebShopLink.gsGetSpace)
        oFS.bAppend ("</TD>" & vbCrLf)
      Next
      oFS.bAppend ("<TD class=""" & sClass & """ width=""" & CStr(100 - (iItemWidth - 1) * 3) & "%"" >" & vbCrLf)
      oFS.bAppend (sString)
      oFS.bAppend ("</TD>" & vbCrLf)
      oFS.bAppend ("</TR>" & vbCrLf)
      oFS.bAppend ("</TABLE>" & vbCrLf)
      oFS.bAppend ("</NOBR>" & vbCrLf)
      oFS.bAppend ("</TD>" & vbCrLf)
      oFS.bAppend ("<TD class=""" & sClass & """ width=""3%"">" & vbCrLf)
      oFS.bAppend (ASPWebShopLink.gsGetSpace & vbCrLf)
      oFS.bAppend ("</TD>" & vbCrLf)
      oFS.bAppend ("</TR>" & vbCrLf)
      oFS.bAppend ("</TABLE>" & vbCrLf)
      oFS.bAppend (sTemp & vbCrLf)
      oFS.bAppend ("</TD>" & vbCrLf)
      oFS.bAppend ("</TR>" & vbCrLf)
      rs.MoveNext()
    Loop

    oFS.bAppend ("</FORM>" & vbCrLf)
    oFS.bAppend ("</TABLE>")
    oFS.bAppend ("<!-- END ProductHierarchie -->" & vbCrLf)

    gsGetProductHierarchie = oFS.sString
  End Function

  ''' <summary>
  ''' Replaces the block-text tokens BlockText1 to BlockText16 in sHTML. A visible block becomes a
  ''' one-cell table holding its image, or its text property when no image is configured. A hidden
  ''' block's token is removed.
  ''' </summary>
  Public Shared Function gsReplaceBlockTexts(ByVal oItem As ASPWebShopItem, ByVal sHTML As String) As String

    Dim sAttributes As String = ""
    Dim lCount As Integer
    Dim lVisibility As Integer
    Dim sOrgHTML As String
    Dim sImage As String
    Dim sText As String
    Dim sBlockTextText As String
    Dim sInfoText As String
    Dim sBackGround As String
    Dim sCellpadding As String

    ' The background attribute is always added, and it is empty when no background image is
    ' configured.
    sBackGround = " Background=""" & oItem.oImageRef.gsGetImagePath(oItem, wfEnumImageType.wfImageTypeBlockTextBackGround, False) & """"
    sCellpadding = oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesBlockTextCellPadding)

    ' An empty padding property gives CELLPADDING 0, and any other value is used as given.
    If sCellpadding <> "" Then
      sAttributes = " Style = """" "
      sAttributes = " CELLPADDING=""" & sCellpadding & """ "
    Else
      sAttributes = " CELLPADDING=""0"" "
    End If

    sBlockTextText = "<TABLE BORDER=""0"" CELLSPACING=""0""  " & sAttributes & sBackGround & " width=""100%"" >" & vbCrLf &
                      "<TR><TD CLASS=""" & oItem.wfStyleMasterBlockText & """ width=""100%"">" & vbCrLf &
                      "$Info$</TD></TR></TABLE>"

    ' Tokens are searched in the text as it is being rewritten, so each block is replaced at most
    ' once per call.
    sOrgHTML = sHTML

    For lCount = wfEnumWebEntity.wfWebEntityBlockText1 To wfEnumWebEntity.wfWebEntityBlockText16

      If InStr(1, sOrgHTML, "$" & lCount & "$") > 0 Then

        lVisibility = oItem.oEntityParams.glGetShowCase(oItem, lCount)

        ' A visibility of -1 marks the block as hidden. Customer-only blocks need a non-zero
        ' lCustomerID, catalog blocks need the products action, and product-detail blocks need the
        ' product-details action. Other show-case values pass unchanged and are shown if they are
        ' not below 0.
        Select Case lVisibility
          Case wfEnumShowCase.wfShowCaseAll   'Alle
          Case wfEnumShowCase.wfShowCaseCustomer   'Nur für angemeldete
            If oItem.lCustomerID = 0 Then lVisibility = -1
          Case wfEnumShowCase.wfShowCaseCatalogDetails   'Nur für Katalog
            If oItem.lType <> wfEnumActionType.wfActionProducts Then lVisibility = -1
          Case wfEnumShowCase.wfShowCaseProductDetails   'Nur für Produkt-Detail
            If oItem.lType <> wfEnumActionType.wfActionProductDetails Then lVisibility = -1
        End Select

        If lVisibility > -1 Then

          ' The image type and the text property use the same offset from BlockText1, so block 3
          ' reads wfImageTypeBlockTextImage1 + 2 and wfShopPropertiesIDBlockTextText1 + 2.
          sImage = msGetSimpleImage(oItem, wfEnumImageType.wfImageTypeBlockTextImage1 + lCount - wfEnumWebEntity.wfWebEntityBlockText1)
          sInfoText = oItem.oProp.gsGetProperty(oItem, wfEnumShopProperties.wfShopPropertiesIDBlockTextText1 + lCount - wfEnumWebEntity.wfWebEntityBlockText1)

          If sImage = "" Then
            sText = "<font class=""" & oItem.wfStyleBlockTextFont & """ >" & sInfoText & "</font>"
          Else
            sText = sImage
          End If
          sOrgHTML = Replace(sOrgHTML, "$" & lCount & "$", Replace(sBlockTextText, "$Info$", sText))
        Else
          sOrgHTML = Replace(sOrgHTML, "$" & lCount & "$", "")
        End If
      End If
    Next

    gsReplaceBlockTexts = sOrgHTML
  End Function

#Region "private"

  ''' <summary>
  ''' Vertical list with one link per language of the shop oItem.lShopID.
  ''' </summary>
  Public Shared Function msGetLanguages(ByVal oItem As ASPWebShopItem, ByVal lEntityType As wfEnumEntityType, ByVal sInfoTD As String) As String
    Dim oFS As New FastString
    Dim rs As Recordset

    oFS.bAppend("<TABLE BORDER=""" & oItem.sDebugBorder & """ CELLSPACING=""1"" CELLPADDING=""0"" >")
    ' Each shop language joined to its user-language record becomes one link with the cache action
    ' and the literal "$CacheParam$" as its parameter. LanguageInternalID is added to the cache
    ' image type and the text property, so internal ID 2 reads wfImageTypeCache + 2. LanguageID is
    ' passed as the link's target language.
    rs = grsGetDBRecordsetPQ(oItem.oClientInfo, "LanguageInternalID,LanguageID",
                           "tdWebshopLanguages as wsl, tdUserlanguages as us", "Webshopid=@ShopID and wsl.ShopLanguage = us.LanguageID", New QueryParams("ShopID", oItem.lShopID), , , wfEnumDataSources.wfDataSourceData)
    Do Until rs.EOF
      oFS.bAppend("<TR " & sInfoTD & "><TD class=""" & oItem.wfStyleLinkList & """>")
      oFS.bAppend(msGetImage(oItem, "$CacheParam$", wfEnumActionType.wfActionTypeCache, lEntityType, wfEnumImageType.wfImageTypeCache + rs.Fields("LanguageInternalID").lValue, wfEnumShopProperties.wfShopPropertiesTextCache + rs.Fields("LanguageInternalID").lValue, rs.Fields("LanguageID").sValue))
      oFS.bAppend("</TD></TR>")
      rs.MoveNext()
    Loop
    oFS.bAppend("</TABLE>")

    msGetLanguages = oFS.sString
  End Function
  ''' <summary>
  ''' Produces the same language links as msGetLanguages, laid out in a single table row with one
  ''' cell per language instead of one row each.
  ''' </summary>
  Public Shared Function msGetLanguagesHorizontal(ByVal oItem As ASPWebShopItem, ByVal lEntityType As wfEnumEntityType, ByVal sInfoTD As String) As String
    Dim oFS As New FastString
    Dim rs As Recordset

    oFS.bAppend("<TABLE BORDER=""" & oItem.sDebugBorder & """ CELLSPACING=""1"" CELLPADDING=""0"" >")
    rs = grsGetDBRecordsetPQ(oItem.oClientInfo, "LanguageInternalID,LanguageID",
                           "tdWebshopLanguages as wsl, tdUserlanguages as us", "Webshopid=@ShopID and wsl.ShopLanguage = us.LanguageID", New QueryParams("ShopID", oItem.lShopID), , , wfEnumDataSources.wfDataSourceData)
    oFS.bAppend("<TR " & sInfoTD & ">")
    Do Until rs.EOF
      oFS.bAppend("<TD class=""" & oItem.wfStyleLinkList & """>")
      oFS.bAppend(msGetImage(oItem, "$CacheParam$", wfEnumActionType.wfActionTypeCache, lEntityType, wfEnumImageType.wfImageTypeCache + +rs.Fields("LanguageInternalID").lValue, wfEnumShopProperties.wfShopPropertiesTextCache + +rs.Fields("LanguageInternalID").lValue, rs.Fields("LanguageID").sValue))
      oFS.bAppend("</TD>")
      rs.MoveNext()
    Loop
    oFS.bAppend("</TR>")
    oFS.bAppend("</TABLE>")

    msGetLanguagesHorizontal = oFS.sString
  End Function
  ''' <summary>
  ''' Returns an image link when the image type has a path, otherwise a text link labelled with the
  ''' text property, or "(Text)" when that is empty. Product-list links use sParam for both link
  ''' parameters; other actions pass the cached group as the second. sLanguage picks the link's
  ''' language and defaults to the item's language. The image itself is always looked up in the
  ''' item's language.
  ''' </summary>
  Private Shared Function msGetImage(ByVal oItem As ASPWebShopItem,
                                      ByVal sParam As String,
                                      ByVal lType As wfEnumActionType,
                                      ByVal lEntityType As wfEnumEntityType,
                                      ByVal lImageType As wfEnumImageType,
                                      ByVal lTextType As wfEnumShopProperties,
                                      Optional ByVal sLanguage As String = "") As String
    Dim sImageName As String
    Dim sImageInfo As String
    Dim sText As String
    Dim sImagePath As String

    If sLanguage = "" Then sLanguage = oItem.sLanguage
    sImageInfo = oItem.oImageRef.gsGetImageInfo(oItem, lImageType, False, oItem.sLanguage)
    ' The image info must have the form "path;name" and contain at least one ";", because the
    ' second part is read directly.
    sImagePath = Split(sImageInfo, ";")(0)
    sImageName = Split(sImageInfo, ";")(1)
    sText = oItem.oProp.gsGetProperty(oItem, lTextType)

    If sImagePath <> "" Then

      If lType = wfEnumActionType.wfActionProducts Then
        msGetImage = ASPWebShopLink.sGetImageLink(oItem, sParam, sParam, sLanguage, lType, sImagePath, sImageName, "", sText)
      Else
        msGetImage = ASPWebShopLink.sGetImageLink(oItem, sParam, oItem.wfCacheGroup, sLanguage, lType, sImagePath, sImageName, "", sText)
      End If
    Else
      If sText = "" Then sText = "(Text)"
      If lType = wfEnumActionType.wfActionProducts Then
        msGetImage = ASPWebShopLink.gsGetLink(oItem, sText, sParam, sParam, sLanguage, lType, "", sText)
      Else
        msGetImage = ASPWebShopLink.gsGetLink(oItem, sText, sParam, oItem.wfCacheGroup, sLanguage, lType, "", sText)
      End If
    End If

  End Function
  ''' <summary>
  ''' Returns a bare IMG tag for the image type, with the name as alt text, or an empty string when
  ''' both path and name are empty. The $5$ and $6$ slots belong only to this local template and are
  ''' unrelated to the content placeholders.
  ''' </summary>
  Private Shared Function msGetSimpleImage(ByVal oItem As ASPWebShopItem,
                                      ByVal lImageType As wfEnumImageType) As String
    Dim sTemp As String
    Dim sImageName As String
    Dim sImagePath As String
    Dim sImageInfo As String

    sImageInfo = oItem.oImageRef.gsGetImageInfo(oItem, lImageType, False, oItem.sLanguage)
    sImagePath = Split(sImageInfo, ";")(0)
    sImageName = Split(sImageInfo, ";")(1)
    sTemp = ""

    If sImagePath = "" And sImageName = "" Then
      Return ""
    Else
      sTemp = "<IMG SRC=""$5$"" ALT=""$6$"" BORDER=""0"">"
      sTemp = Replace(sTemp, "$5$", sImagePath)
      sTemp = Replace(sTemp, "$6$", sImageName)
    End If
    Return sTemp
  End Function
  ''' <summary>
  ''' Counts the distinct base group descriptions of active products assigned to a webshop. The
  ''' single row of the aggregate query is read without an EOF check.
  ''' </summary>
  Private Shared Function mlGetProductGroupsCount(ByVal oItem As ASPWebShopItem) As Integer
    Dim sSQL As String
    Dim rs As Recordset

    sSQL = "select count(distinct(pg.ProductGroupDesc)) as CountProductGroups " _
          & "from tdProducts as p, tdProductGroups as pg, tdWebShopProducts as wsp " _
          & "Where p.ProductID=wsp.ProductID And pg.ProductGroupName = p.ProductGroup AND p.InActive = 0"
    rs = grsGetDBRecordsetDirect(oItem.oClientInfo, sSQL)
    mlGetProductGroupsCount = rs.Fields("CountProductGroups").lValue
  End Function
  ''' <summary>
  ''' Renders the catalog's small document in a table, or an empty table when no document ID is
  ''' given. Document paths are resolved under CustomUpload in a folder named after the encrypted
  ''' current database name. Documents marked ShowAsHTML become an image link to the catalog's
  ''' product list; others become a text link with the document path as the link target.
  ''' </summary>
  Private Shared Function msGetHierarchyImage(ByVal oItem As ASPWebShopItem,
                                      ByVal lImageID As String,
                                      ByVal lCatalogID As Integer,
                                      ByVal sLevelClass As String) As String
    Dim rs As Recordset
    Dim oFS As New FastString
    Dim sAlternativePath As String

    rs = Nothing

    sAlternativePath = oItem.oClientInfo.oClientProperties.sCurrentDatabase
    sAlternativePath = gsEncryptString(sAlternativePath)
    sAlternativePath = oItem.sWebPageRoot & "/CustomUpload/" & sAlternativePath & "/"

    If lImageID <> "" Then
      rs = grsGetDBRecordset(oItem.oClientInfo, "DocumentPath, d.DocumentType, DocumentDesc, ShowAsHTML", "tdDocuments As d inner join tsDocumentTypes as dt on d.DocumentType=dt.DocumentTypeID", "d.DocumentID = " & lImageID, , , wfEnumDataSources.wfDataSourceData)
    End If

    oFS.bAppend ("<TABLE>")

    If Not rs Is Nothing Then
      Do Until rs.EOF
        oFS.bAppend ("<TR Class=""" & sLevelClass & """>")
        oFS.bAppend ("<TD Class=""" & sLevelClass & """ >")
        If rs.Fields("ShowAsHTML").bValue Then
          oFS.bAppend (ASPWebShopLink.sGetImageLink(oItem, gsCStr(lCatalogID), gsCStr(lCatalogID), oItem.sLanguage, wfEnumActionType.wfActionProducts, sAlternativePath & rs.Fields("DocumentPath").sValue, rs.Fields("DocumentDesc").sValue))
        Else
          oFS.bAppend (ASPWebShopLink.gsGetLink(oItem, rs.Fields("DocumentDesc").sValue, sAlternativePath & rs.Fields("DocumentPath").sValue, oItem.sGroup, oItem.sLanguage, wfEnumActionType.wfActionLink))
        End If

        oFS.bAppend ("</TD>")
        oFS.bAppend ("</TR>")

        rs.MoveNext()
      Loop
    End If

    oFS.bAppend ("</TABLE>")
    rs = Nothing

    msGetHierarchyImage = oFS.sString

  End Function

  ''' <summary>
  ''' Resolves the external-site markers that generated links carry for one web entity. A configured
  ''' non-zero site ID turns a marker into a query suffix, so SiteIDLinkList 7 turns the link-list
  ''' marker into "&amp;ExternalLinkList=7". A missing record or an ID of 0 removes the marker. Each
  ''' call runs one query for the shop and entity.
  ''' </summary>
  Private Shared Function msSetExternalSites(ByVal oItem As ASPWebShopItem, ByVal lWebEntity As wfEnumWebEntity, ByVal sContent As String) As String

    Dim rs As Recordset
    Dim sReturn As String

    sReturn = sContent
    rs = grsGetDBRecordset(oItem.oClientInfo, "SiteIDLinkList,SiteIDDetail", "tdWebShopEntitySites", "ShopID=" & oItem.lShopID & " AND WebEntity=" & lWebEntity, , , wfEnumDataSources.wfDataSourceData)

    If rs.EOF Then
      sReturn = Replace(sReturn, oItem.wfCacheExternalDetail, "")
      sReturn = Replace(sReturn, oItem.wfCacheExternalLinkList, "")

    Else
      If rs.Fields("SiteIDLinkList").lValue = 0 Then
        sReturn = Replace(sReturn, oItem.wfCacheExternalLinkList, "")
      Else
        sReturn = Replace(sReturn, oItem.wfCacheExternalLinkList, "&ExternalLinkList=" & rs.Fields("SiteIDLinkList").sValue)
      End If

      If rs.Fields("SiteIDDetail").lValue = 0 Then
        sReturn = Replace(sReturn, oItem.wfCacheExternalDetail, "")
      Else
        sReturn = Replace(sReturn, oItem.wfCacheExternalDetail, "&ExternalDetail=" & rs.Fields("SiteIDDetail").sValue)
      End If
    End If


    msSetExternalSites = sReturn

  End Function


#End Region


End Class
