' Renders a product catalog tree as an HTML table of linked entries, expanding only the branch
' that leads to the currently active catalog. gsGetContent loads the images and the
' tdCMSProductCatalogs config into a DynamicObject, resolves format classes and finds the active
' catalog from status values -7 and -8. It then queries the first level of catalogs.
' msGetProductCatalog renders each row through msAddProductCatalog and recurses into the direct
' children of the active catalog and of its ancestors. The filters match direct children with the
' parent's CatalogTree followed by four single characters and a dot. The class fields are shared
' state: msFields is extended with a product count column before the queries, and mlIdentMargin
' grows while recursing to drive the indentation.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DynamicObjectTools
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.FrontendApp.CMS.ASPCMS
Imports dorrador.FrontendApp.CMS.ASPCMS.ASPCMSInfo
Imports dorrador.FrontendApp.CMS.ASPCMS.ASPCMSFunctions
Imports dorrador.BusinessTasks.CMS.CMSContentTypes.wfICMSContentTypes

Public Class ProductCatalogPage
  Implements ICMSContentTypeClass

  ''' <summary>
  ''' Ordinal positions of the columns in msFields; CatalogID, CatalogDesc, CatalogTree and
  ''' HasChilds come first and the product count column appended in gsGetContent becomes index 4, so
  ''' reordering msFields breaks these.
  ''' </summary>
  Private Const fldCatalogID As Integer = 0
  Private Const fldCatalogDesc As Integer = 1
  Private Const fldCatalogTree As Integer = 2
  Private Const fldCatalogProductHasChilds As Integer = 3
  Private Const fldCatalogProductCount As Integer = 4

  ''' <summary>
  ''' mlDefaultIdentMargin is the pixel step added per expanded level. mlIdentMargin is the current
  ''' left margin: it starts at 5 and is raised before recursing and lowered afterward.
  ''' </summary>
  Private ReadOnly mlDefaultIdentMargin As Integer = 10
  Private mlIdentMargin As Integer = 5
  ''' <summary>
  ''' HasChilds is -1 when another catalog's tree starts with this catalog's tree, and 0 otherwise.
  ''' The description falls back to pc.CatalogDesc when no row exists for the language.
  ''' </summary>
  Private msFields As String = "pc.CatalogID,isnull(pcd.CatalogDesc,pc.CatalogDesc) as CatalogDesc,pc.CatalogTree,Case When (SELECT TOP 1 CatalogID FROM tdProductCatalogs pc3 WHERE LEFT(pc3.CatalogTree, LEN(pc.CatalogTree)) = pc.CatalogTree AND pc3.CatalogID <> pc.CatalogID) > 0 Then -1 ELSE 0 END As HasChilds"

  ''' <summary>
  ''' The steps run in order: images, config, formats, filter, the columns, the active catalog, then
  ''' the top-level query and rendering. Every query reuses msFields as extended here.
  ''' </summary>
  Public Function gsGetContent(ByVal oInfo As Object, _
                               ByVal lContentID As Integer) As String Implements ICMSContentTypeClass.gsGetContent


    Dim sCode As New FastString
    Dim oCMSInfo As ASPCMSInfo = CType(oInfo, ASPCMSInfo)
    Dim oConfig As New DynamicObject

    Dim sDefaultImage As String = String.Empty
    Dim sSelectedImage As String = String.Empty
    Dim sEndImage As String = String.Empty
    Dim sSeperatorImage As String = String.Empty


    Dim sFilter As String = String.Empty
    Dim rsProductCatalog As FastRecordset
    Dim lActiveCatalogID As Integer
    Dim lActiveProductID As Integer
    Dim sActiveCatalogTree As String
    Dim sParentCatalogTree As String

    Try
      If mbGetContentImages(oCMSInfo, lContentID, sDefaultImage, sSelectedImage, sEndImage, sSeperatorImage) = False Then Throw New Exception(String.Empty)

      ' The config recordset is closed before its load result is checked, so it is released on
      ' both paths. A missing config throws and ends in the wfAppException below.
      Dim rsSourceData As Recordset
      rsSourceData = grsGetDBRecordset(oCMSInfo.oClientInfo, "*", "tdCMSProductCatalogs", "ContentID=" & gsCStr(lContentID), "", "", wfEnumDataSources.wfDataSourceData)
      Dim bConfigLoaded As Boolean = gbInit(oConfig, rsSourceData)
      rsSourceData.Close()
      If bConfigLoaded = False Then Throw New Exception()

      ' The images and the content id are kept in oConfig so the helpers read everything from one
      ' object; msGetProductCatalog uses ContentID for translation.
      oConfig.Prop("ContentID") = lContentID
      oConfig.Prop("DefaultImage") = sDefaultImage
      oConfig.Prop("SelectedImage") = sSelectedImage
      oConfig.Prop("EndImage") = sEndImage
      oConfig.Prop("SeparatorImage") = sSeperatorImage

      Dim formatItem As New ASPCMSFormat
      ' A missing format id falls back to 0 when passed to sGetFormat and sGetFont.
      oConfig.Prop("StandardFormatClass") = formatItem.sGetFormat(oCMSInfo, oConfig.lProp("StandardFormatID", 0))
      oConfig.Prop("SelectedFormatClass") = formatItem.sGetFormat(oCMSInfo, oConfig.lProp("SelectedFormatID", 0))
      oConfig.Prop("HeaderFormatClass") = formatItem.sGetFormat(oCMSInfo, oConfig.lProp("HeaderFormatID", 0))

      oConfig.Prop("StandardFormatClassFont") = formatItem.sGetFont(oCMSInfo, oConfig.lProp("StandardFormatID", 0))
      oConfig.Prop("SelectedFormatClassFont") = formatItem.sGetFont(oCMSInfo, oConfig.lProp("SelectedFormatID", 0))
      formatItem = Nothing


      ' The first level is either the direct children of MainProductCatalogID or the roots.
      ' Because "_" matches exactly one character in LIKE, a parent tree of "0003." matches
      ' "0003.0007." but not "0003.0007.0002.", and the root filter matches only five-character
      ' trees such as "0001.".
      If oConfig.lProp("MainProductCatalogID", 0) > 0 Then
        sParentCatalogTree = gsGetDBValue(oCMSInfo.oClientInfo, "CatalogTree", "tdProductCatalogs", "CatalogID=" & gsCStr(oConfig.lProp("MainProductCatalogID", 0)), "", wfEnumDataSources.wfDataSourceData)
        sFilter = "pc.CatalogTree LIKE " & gsStr2Sql(sParentCatalogTree & "____.")
      Else
        sFilter = "pc.CatalogTree LIKE " & gsStr2Sql("____.")
      End If

      ' The count subquery counts product links of the catalog and of every catalog whose tree
      ' starts with its tree. Otherwise the constant -1 is the value that msAddProductCatalog
      ' treats as "no count".
      If oConfig.bProp("ShowProductCount", False) = True Then
        msFields = msFields & _
          ",(SELECT Count(*) " & _
           "FROM tdProductCatalogs pc2 " & _
            "INNER JOIN tdProductCatalogProducts pcp2 " & _
             "ON pc2.CatalogID=pcp2.CatalogID " & _
           "WHERE " & _
            "LEFT(pc2.CatalogTree, LEN((SELECT CatalogTree FROM tdProductCatalogs WHERE CatalogID=pc.CatalogID))) = (SELECT CatalogTree FROM tdProductCatalogs WHERE CatalogID=pc.CatalogID))"
      Else
        msFields = msFields & ",-1 AS ProductCount"
      End If

      ' lActiveCatalogID, lActiveProductID ermitteln
      lActiveCatalogID = glStatusGetValue(oCMSInfo, -7)
      lActiveProductID = glStatusGetValue(oCMSInfo, -8)

      ' When a product is active but not linked to the active catalog, the catalog of one of its
      ' links is taken instead. With no link, the default of 0 applies.
      If lActiveProductID > 0 Then
        ' Check ob aktueller Katalog Produkt enthält
        If gbDBExists(oCMSInfo.oClientInfo, "CatalogID", "tdProductCatalogProducts", "ProductID=" & lActiveProductID & " AND CatalogID=" & lActiveCatalogID, wfEnumDataSources.wfDataSourceData) = False Then
          lActiveCatalogID = glGetDBValue(oCMSInfo.oClientInfo, "CatalogID", "tdProductCatalogProducts", "ProductID=" & lActiveProductID, 0, wfEnumDataSources.wfDataSourceData)
        End If
      End If

      ' The active tree is stored in status -13. If no catalog matches, it is empty, and then no
      ' row in msGetProductCatalog is treated as selected or as an ancestor.
      sActiveCatalogTree = gsGetDBValue(oCMSInfo.oClientInfo, "CatalogTree", "tdProductCatalogs", "CatalogID=" & lActiveCatalogID, "", wfEnumDataSources.wfDataSourceData)
      gbStatusSetValue(oCMSInfo, -13, sActiveCatalogTree)

      rsProductCatalog = gfrsGetFastRecordsetCache(oCMSInfo.oClientInfo, msFields, _
                                                   "tdProductCatalogs pc  left join tdProductCatalogDesc as pcd on pc.CatalogID = pcd.CatalogID  and Language=" & gsStr2Sql(oCMSInfo.sLanguage), _
                                                   sFilter, _
                                                   String.Empty, "pc.CatalogTree,CatalogDesc", wfEnumDataSources.wfDataSourceData)

      sCode.bAppend("<TABLE BORDER=0 CELLSPACING=0 CELLPADDING=0 height=100% width=100%>")
      ' The translated header is written back into the config, and the header row is emitted only
      ' if the text is non-empty.
      oConfig.Prop("HeaderDescription") = gsTranslatePortal(oCMSInfo, _
                                                            oConfig.sProp("HeaderDescription", ""), _
                                                            lContentID, _
                                                            ASPCMSInfo.wfEnumTranslationCategory.wfCMSContent)
      sCode.bAppend(msAddProductCatalogHeader(oConfig.sProp("HeaderDescription", ""), oConfig.sProp("HeaderFormatClass", "")))

      ' Each top-level row returns its own markup together with any expanded descendants.
      Do Until rsProductCatalog.EOF = True
        sCode.bAppend(msGetProductCatalog(oCMSInfo, _
                                          sActiveCatalogTree, _
                                          rsProductCatalog.Fields(fldCatalogID).lValue, _
                                          rsProductCatalog.Fields(fldCatalogTree).sValue, _
                                          rsProductCatalog.Fields(fldCatalogDesc).sValue, _
                                          rsProductCatalog.Fields(fldCatalogProductCount).lValue, _
                                          rsProductCatalog.Fields(fldCatalogProductHasChilds).bValue, _
                                          oConfig, _
                                          rsProductCatalog.EOF))
        rsProductCatalog.MoveNext()
      Loop
      rsProductCatalog.Close()

      ' A filler row at 100% height takes up the remaining table height below the entries.
      sCode.bAppend("<TR height=100%><TD></TD></TR>")
      sCode.bAppend("</TABLE>")

      oConfig.gbClear()

    Catch ex As Exception
      ' The failure text is combined with the content id.
      Throw New wfAppException("Fehler bei Content ProductCatalog (" & lContentID & "):" & ex.Message)
    End Try

    Return sCode.sString

  End Function

  ''' <summary>
  ''' There are three cases. Take an active tree of "0001.0004.". Row "0001." is an ancestor, so it
  ''' is rendered unselected and its children are listed one step further indented. Row "0001.0004."
  ''' is rendered selected and expanded. Row "0002." is rendered alone.
  ''' </summary>
  Private Function msGetProductCatalog(ByVal oCMSInfo As ASPCMSInfo, _
                                       ByVal sActiveCatalogTree As String, _
                                       ByVal lCatalogID As Integer, _
                                       ByVal sCatalogTree As String, _
                                       ByVal sCatalogDesc As String, _
                                       ByVal lProductCount As Integer, _
                                       ByVal bHasChilds As Boolean, _
                                       ByVal oConfig As DynamicObject, _
                                       ByVal bLastCatalog As Boolean) As String

    Dim oHTML As New FastString

    sCatalogDesc = gsTranslatePortal(oCMSInfo, _
                                     sCatalogDesc, _
                                     oConfig.lProp("ContentID", 0), _
                                     ASPCMSInfo.wfEnumTranslationCategory.wfCMSContent)

    If sActiveCatalogTree = sCatalogTree Then
      oHTML.bAppend(msAddProductCatalog(oCMSInfo, lCatalogID, sCatalogDesc, lProductCount, True, bHasChilds, oConfig, bLastCatalog))

      ' The margin is raised for the children's rows and restored after the loop, so siblings of
      ' this row keep their indent.
      mlIdentMargin = mlIdentMargin + mlDefaultIdentMargin
      Dim rsProductCatalog As FastRecordset
      rsProductCatalog = gfrsGetFastRecordsetCache(oCMSInfo.oClientInfo, msFields, _
                                                   "tdProductCatalogs pc  left join tdProductCatalogDesc as pcd on pc.CatalogID = pcd.CatalogID  and Language=" & gsStr2Sql(oCMSInfo.sLanguage), _
                                                   "pc.CatalogTree LIKE " & gsStr2Sql(sCatalogTree & "____."), _
                                                   String.Empty, "pc.CatalogTree,pc.CatalogDesc", wfEnumDataSources.wfDataSourceData)
      Do Until rsProductCatalog.EOF = True
        oHTML.bAppend(msGetProductCatalog(oCMSInfo, _
                                          sActiveCatalogTree, _
                                          rsProductCatalog.Fields(fldCatalogID).lValue, _
                                          rsProductCatalog.Fields(fldCatalogTree).sValue, _
                                          rsProductCatalog.Fields(fldCatalogDesc).sValue, _
                                          rsProductCatalog.Fields(fldCatalogProductCount).lValue, _
                                          rsProductCatalog.Fields(fldCatalogProductHasChilds).bValue, _
                                          oConfig, _
                                          rsProductCatalog.EOF))
        rsProductCatalog.MoveNext()
      Loop
      rsProductCatalog.Close()
      mlIdentMargin = mlIdentMargin - mlDefaultIdentMargin
    ElseIf Mid(sActiveCatalogTree, 1, sCatalogTree.Length) = sCatalogTree Then
      oHTML.bAppend(msAddProductCatalog(oCMSInfo, lCatalogID, sCatalogDesc, lProductCount, False, bHasChilds, oConfig, bLastCatalog))

      Dim rsProductCatalog As FastRecordset
      rsProductCatalog = gfrsGetFastRecordsetCache(oCMSInfo.oClientInfo, msFields, _
                                                   "tdProductCatalogs pc  left join tdProductCatalogDesc as pcd on pc.CatalogID = pcd.CatalogID  and Language=" & gsStr2Sql(oCMSInfo.sLanguage), _
                                                   "pc.CatalogTree LIKE " & gsStr2Sql(sCatalogTree & "____.") _
                                                   , String.Empty, "pc.CatalogTree,pc.CatalogDesc", wfEnumDataSources.wfDataSourceData)
      mlIdentMargin = mlIdentMargin + mlDefaultIdentMargin
      Do Until rsProductCatalog.EOF = True
        oHTML.bAppend(msGetProductCatalog(oCMSInfo, _
                                          sActiveCatalogTree, _
                                          rsProductCatalog.Fields(fldCatalogID).lValue, _
                                          rsProductCatalog.Fields(fldCatalogTree).sValue, _
                                          rsProductCatalog.Fields(fldCatalogDesc).sValue, _
                                          rsProductCatalog.Fields(fldCatalogProductCount).lValue, _
                                          rsProductCatalog.Fields(fldCatalogProductHasChilds).bValue, _
                                          oConfig, _
                                          rsProductCatalog.EOF))
        rsProductCatalog.MoveNext()
      Loop
      rsProductCatalog.Close()
      mlIdentMargin = mlIdentMargin - mlDefaultIdentMargin
    Else
      oHTML.bAppend(msAddProductCatalog(oCMSInfo, lCatalogID, sCatalogDesc, lProductCount, False, bHasChilds, oConfig, bLastCatalog))
    End If

    Return oHTML.sString
  End Function

  ''' <summary>
  ''' sFormatClass is inserted raw into the TR tag, so it must hold attribute text; an empty header
  ''' produces no row.
  ''' </summary>
  Private Function msAddProductCatalogHeader(ByVal sHeaderDescription As String, _
                                             ByVal sFormatClass As String) As String

    Dim oHTML As New FastString

    If sHeaderDescription.Length > 0 Then
      oHTML.bAppend("<TR align=""middle"" " & sFormatClass & "><TD>")
      oHTML.bAppend(sHeaderDescription)
      oHTML.bAppend("</TD></TR>")
    End If

    Return oHTML.sString

  End Function

  ''' <summary>
  ''' Parent catalogs use the default image and the Main targets, while leaves use the end image and
  ''' the End targets. A site target wins over a group target, and -1 means neither is set.
  ''' Selection replaces only the image, the format and the font, not the link target.
  ''' </summary>
  Private Function msAddProductCatalog(ByVal oCMSInfo As ASPCMSInfo, _
                                       ByVal lCatalogID As Integer, _
                                       ByVal sCatalogDesc As String, _
                                       ByVal lProductCount As Integer, _
                                       ByVal bSelected As Boolean, _
                                       ByVal bHasChilds As Boolean, _
                                       ByVal oConfig As DynamicObject, _
                                       ByVal bLastCatalog As Boolean) As String


    Dim oHTML As New FastString
    Dim sImage As String = String.Empty
    Dim sFormatClass As String = String.Empty
    Dim sFont As String = String.Empty
    Dim lTargetSiteID As Integer = -1
    Dim lTargetGroupID As Integer = -1

    If bHasChilds = True Then
      sImage = oConfig.sProp("DefaultImage", "")

      sFormatClass = oConfig.sProp("StandardFormatClass", "")
      sFont = oConfig.sProp("StandardFormatClassFont", "")

      If oConfig.lProp("MainTargetSiteID", 0) > 0 Then
        lTargetSiteID = oConfig.lProp("MainTargetSiteID", 0)
      ElseIf oConfig.lProp("MainTargetGroupID", 0) > 0 Then
        lTargetGroupID = oConfig.lProp("MainTargetGroupID", 0)
      End If
    Else
      sImage = oConfig.sProp("EndImage", "")

      sFormatClass = oConfig.sProp("StandardFormatClass", "")
      sFont = oConfig.sProp("StandardFormatClassFont", "")

      If oConfig.lProp("EndTargetSiteID", 0) > 0 Then
        lTargetSiteID = oConfig.lProp("EndTargetSiteID", 0)
      ElseIf oConfig.lProp("EndTargetGroupID", 0) > 0 Then
        lTargetGroupID = oConfig.lProp("EndTargetGroupID", 0)
      End If
    End If

    If bSelected = True Then
      sImage = oConfig.sProp("SelectedImage", "")
      sFormatClass = oConfig.sProp("SelectedFormatClass", "")
      sFont = oConfig.sProp("SelectedFormatClassFont", "")
    End If

    ' Status -7 is set to this catalog id and -8 left empty while gsActionCMS builds the HREF.
    ' gStatusLinkClear at the end removes them before the next entry.
    gStatusLinkSet(oCMSInfo, "-7;-8", gsCStr(lCatalogID) & ";", String.Empty, String.Empty)
    oHTML.bAppend("<TR valign=""middle"" " & sFormatClass & ">")
    oHTML.bAppend("<TD>")

    ' $Style1$ on the image and $Style2$ on the link are placeholders filled at the end, so the
    ' indent lands on the image when there is one and otherwise on the link.
    If sImage.Length > 0 Then
      oHTML.bAppend("<IMG SRC=""")
      oHTML.bAppend(gsGetPathPrefix(oCMSInfo))
      oHTML.bAppend(sImage)
      oHTML.bAppend("""" & " BORDER=""0"" $Style1$>")
      oHTML.bAppend("</IMG>&nbsp;")
    End If

    oHTML.bAppend("<A $Style2$" & " HREF=""")
    oHTML.bAppend(gsActionCMS(oCMSInfo, lTargetSiteID, lTargetGroupID))
    oHTML.bAppend(""">")

    oHTML.bAppend("<FONT " & sFont & ">")
    oHTML.bAppend(sCatalogDesc)

    oHTML.bAppend("</A>")
    ' -1 is the no-count value selected into the query when ShowProductCount is off.
    If lProductCount <> -1 Then
      oHTML.bAppend(" (")
      oHTML.bAppend(lProductCount)
      oHTML.bAppend(")")
    End If
    oHTML.bAppend("</FONT>")

    oHTML.bAppend("</TD></TR>")
    ' A separator row follows every entry whenever a separator image exists for the content.
    If oConfig.sProp("SeparatorImage", "").Length > 0 Then
      oHTML.bAppend("<TR Align=""center"" valign=""middle"" " & sFormatClass & "><TD>")
      oHTML.bAppend("<IMG SRC=""")
      oHTML.bAppend(gsGetPathPrefix(oCMSInfo))
      oHTML.bAppend(oConfig.sProp("SeparatorImage", ""))
      oHTML.bAppend("""" & " BORDER=""0"" style=""margin-top:2px;margin-bottom:2px;"">")
      oHTML.bAppend("</IMG>")
      oHTML.bAppend("</TD></TR>")
    End If

    gStatusLinkClear(oCMSInfo)

    Dim sReturn As String
    Dim sStyleAttribute As String
    sReturn = oHTML.sString
    ' Without IdentSubCatalogs every entry gets 5px. With it, the margin follows the depth: 5 for
    ' the first level, 15 for children of an expanded row, and 25 one level deeper.
    sStyleAttribute = " style=""margin-left:5px;"""
    If oConfig.bProp("IdentSubCatalogs", False) = True Then
      sStyleAttribute = " style=""margin-left:" & mlIdentMargin & "px;"""
    End If

    If sImage.Length > 0 Then
      sReturn = Replace(sReturn, "$Style1$", sStyleAttribute, True)
      sReturn = Replace(sReturn, "$Style2$", String.Empty, True)
    Else
      sReturn = Replace(sReturn, "$Style2$", sStyleAttribute, True)
      sReturn = Replace(sReturn, "$Style1$", String.Empty, True)
    End If

    Return sReturn

  End Function


  ''' <summary>
  ''' UseType 0, 2, 3 and 4 supply the default, selected, end and separator images for the display
  ''' language. Any image still empty is looked up again in the internal language when that differs.
  ''' The method returns True whether or not anything was found.
  ''' </summary>
  Private Function mbGetContentImages(ByVal oCMSInfo As ASPCMSInfo, _
                                      ByVal lContentID As Integer, _
                                      ByRef sDefaultImage As String, _
                                      ByRef sSelectedImage As String, _
                                      ByRef sEndImage As String, _
                                      ByRef sSeperatorImage As String) As Boolean

    ' The filters start with " AND" so they can be appended directly after each UseType condition.
    Dim sWhere As String = " AND ContentID=" & lContentID & " AND ShowLanguage=" & gsStr2Sql(oCMSInfo.sLanguage)

    sDefaultImage = gsGetDBValue(oCMSInfo.oClientInfo, "Image", "tdCMSImages", "UseType=0" & sWhere, "", wfEnumDataSources.wfDataSourceData)
    sSelectedImage = gsGetDBValue(oCMSInfo.oClientInfo, "Image", "tdCMSImages", "UseType=2" & sWhere, "", wfEnumDataSources.wfDataSourceData)
    sEndImage = gsGetDBValue(oCMSInfo.oClientInfo, "Image", "tdCMSImages", "UseType=3" & sWhere, "", wfEnumDataSources.wfDataSourceData)
    sSeperatorImage = gsGetDBValue(oCMSInfo.oClientInfo, "Image", "tdCMSImages", "UseType=4" & sWhere, "", wfEnumDataSources.wfDataSourceData)

    If oCMSInfo.sLanguageInternal <> oCMSInfo.sLanguage Then
      sWhere = " AND ContentID=" & lContentID & " AND ShowLanguage=" & gsStr2Sql(oCMSInfo.sLanguageInternal)
      If sDefaultImage.Length = 0 Then sDefaultImage = gsGetDBValue(oCMSInfo.oClientInfo, "Image", "tdCMSImages", "UseType=0" & sWhere, "", wfEnumDataSources.wfDataSourceData)
      If sSelectedImage.Length = 0 Then sSelectedImage = gsGetDBValue(oCMSInfo.oClientInfo, "Image", "tdCMSImages", "UseType=2" & sWhere, "", wfEnumDataSources.wfDataSourceData)
      If sEndImage.Length = 0 Then sEndImage = gsGetDBValue(oCMSInfo.oClientInfo, "Image", "tdCMSImages", "UseType=3" & sWhere, "", wfEnumDataSources.wfDataSourceData)
      If sSeperatorImage.Length = 0 Then sSeperatorImage = gsGetDBValue(oCMSInfo.oClientInfo, "Image", "tdCMSImages", "UseType=4" & sWhere, "", wfEnumDataSources.wfDataSourceData)
    End If

    Return True
  End Function
End Class
