' Renders, as HTML table markup, the list of child catalogs of the current group for a webshop
' detail page. gsGetSubGroupEntry reads the shop's sub-entry content configuration and builds a
' row template in which $n$ placeholders become @n@ markers. msGetGroups queries the child
' catalogs of oItem.sGroup and fills the template held in oItem.sHTMLDetailSubGroupEntryCache once
' per catalog through msGetSubGroupInfoCache, adding a link, images and description text.
' gsGetDetail is the outer entry point and wraps that list in nested tables through
' msGetSubGroups. All state comes from the ASPWebShopItem passed to each shared method.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.FrontendApp.Webshop


Public Class ASPWebShopSubGroups

    ''' <summary>
    ''' Returns one table row holding the sub-group list, or an empty string when the block is
    ''' turned off.
    ''' </summary>
    Public Shared Function gsGetDetail(ByVal oItem As ASPWebShopItem) As String
        Dim s As New FastString
        Dim bIsSubGroupEntry As Boolean

        ' An empty template would give rows with no content, so the block is skipped in that case.
        bIsSubGroupEntry = (oItem.sHTMLDetailSubGroupEntryCache <> "")

        ' And, unlike AndAlso, evaluates both operands, so the property lookup runs even when the
        ' template is empty; any non-empty property value turns the block on.
        If bIsSubGroupEntry And (oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfProdWshowsubgroups, 0, False) <> "") Then
            '===== cell showing new group on the left side
            s.bAppend("<TR>")
            s.bAppend("<TD valign=""TOP"" Class=""" & oItem.wfStyleDetailProductListBackground & """ width=""100%"" >")
            s.bAppend(msGetSubGroups(oItem))
            s.bAppend("</TD>")
            s.bAppend("</TR>")
        End If
        Return s.sString
    End Function 'gsGetDetail

    ''' <summary>
    ''' Builds a 2% / 96% / 2% three-cell layout and puts the rows from msGetGroups into an inner
    ''' table in the middle cell. The inner table gets no rows of its own, so every row must come
    ''' complete from msGetGroups.
    ''' </summary>
    Private Shared Function msGetSubGroups(ByVal oItem As ASPWebShopItem) As String
        Dim s As New FastString

        s.bAppend("<TABLE BORDER=" & oItem.sDebugBorder & " width=""100%"" CELLSPACING=""0"" CELLPADDING=""0"" >" & StringFunctions.vbCrLf())
        s.bAppend("<TR>" & StringFunctions.vbCrLf())
        s.bAppend("<TD " & "Class=""" & oItem.wfStyleDetailProductList & """ width=""2%"">" & StringFunctions.vbCrLf())
        s.bAppend("</TD>" & StringFunctions.vbCrLf())
        s.bAppend("<TD " & "Class=""" & oItem.wfStyleDetailProductList & """ width=""96%"">" & StringFunctions.vbCrLf())
        s.bAppend("<TABLE BORDER=" & oItem.sDebugBorder & "  width=""100%"" CELLSPACING=""0"" CELLPADDING=""0"">" & StringFunctions.vbCrLf())

        s.bAppend(msGetGroups(oItem))

        s.bAppend("</TABLE>" & StringFunctions.vbCrLf())
        s.bAppend("</TD>" & StringFunctions.vbCrLf())
        s.bAppend("<TD " & "Class=""" & oItem.wfStyleDetailProductList & """ width=""2%"">" & StringFunctions.vbCrLf())
        s.bAppend("</TD>" & StringFunctions.vbCrLf())
        s.bAppend("</TR>" & StringFunctions.vbCrLf())
        s.bAppend("</TABLE>" & StringFunctions.vbCrLf())
        Return s.sString
    End Function 'msGetSubGroups

    Public Shared Function msGetGroups(ByVal oItem As ASPWebShopItem) As String
        Dim bCustomerCatalogs As Boolean
        Dim s As New FastString
        Dim rs As Recordset
        Dim sCatalogDesc As String
        Dim sCatalogDescription As String
        Dim sConditionCatalogTree As String
        Dim sConditionCatalogTree2 As String
        Dim sImage As String
        Dim sImageAll As String
        Dim sSQL As String
        Dim szCatalogTree As String

        ' While a product search is active no child catalogs are listed, although msGetSubGroups
        ' still emits its empty wrapping tables.
        If oItem.sSearchProducts <> "" Then Return ""

        ' $1$ is replaced below with the quoted LIKE pattern.
        sConditionCatalogTree = "catalogtree like $1$"
        ' With no current group the tree prefix stays empty, so the pattern below selects
        ' top-level catalogs.
        If oItem.sGroup = "" Then
            szCatalogTree = ""
        Else
            szCatalogTree = DataMethods.gsGetDBValue(oItem.oClientInfo, "CatalogTree", "tdProductCatalogs", "CatalogID=" & DataTools.gsStr2Sql(oItem.sGroup), "", PublicEnums.wfEnumDataSources.wfDataSourceData)
        End If

        ' In a LIKE pattern each underscore matches one character, so the pattern matches only the
        ' parent tree followed by four characters and a dot. For example, with tree 'AB.' the
        ' value 'AB.XYZW.' matches, but 'AB.XYZW.QRST.' (a grandchild) does not.
        sConditionCatalogTree = StringFunctions.Replace(sConditionCatalogTree, "$1$", DataTools.gsStr2Sql(szCatalogTree & "____."), True)

        ' For non-B2B logins bCustomerCatalogs keeps its default False, so no customer filter is
        ' added.
        If oItem.bIsB2BLogin Then
            bCustomerCatalogs = DataTypeFunctions.gbCBool(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfProdB2BCustomerCatalogs, 0, False))
        End If

        If bCustomerCatalogs Then
            ' The subquery refers to the alias pc, which only the SELECT statements below define,
            ' so this fragment only works when appended to them.
            sConditionCatalogTree2 = " AND EXISTS (Select *  FROM tdWebshopCustomerProductCatalogs as wcpc " & _
                        " WHERE wcpc.catalogID = pc.CatalogID AND  wcpc.CustomerID=" & oItem.lCustomerID & ")"
            sConditionCatalogTree = sConditionCatalogTree & sConditionCatalogTree2
        End If

        If oItem.sGroup <> "" Then
            ' The long description of the current group itself, in the visitor's language, becomes
            ' a heading row above the child rows.
            sCatalogDescription = DataMethods.gsGetDBValue(oItem.oClientInfo, "DescriptionTextLong", _
                                 "tdProductCatalogDesc", "CatalogID=" & DataTools.gsStr2Sql(oItem.sGroup) & _
                                 " AND Language=" & DataTools.gsStr2Sql(oItem.sLanguage), _
                                 "", PublicEnums.wfEnumDataSources.wfDataSourceData)
            If sCatalogDescription <> "" Then
                s.bAppend("<TR width=""100%"">")
                s.bAppend(msGetCatalogText(oItem, sCatalogDescription) & StringFunctions.vbCrLf())
                s.bAppend("</TR>")
            End If
        End If

        ' In the internal language the base catalog columns are used as they are. The left join
        ' still supplies DescriptionText, or NULL when no description row exists.
        If oItem.sLanguage = oItem.sLanguageInternal Then
            sSQL = "select " & "pc.CatalogID, pc.CatalogName, " & _
                                   "pc.CatalogDesc, pc.DocumentIDLarge,pcd.DescriptionText " & _
                                   " from tdProductCatalogs as pc left join tdProductCatalogDesc as pcd " & _
                                   "ON pc.CatalogID=pcd.CatalogID AND pcd.Language=" & DataTools.gsStr2Sql(oItem.sLanguage) & _
                                   " Where " & _
                                   sConditionCatalogTree & _
                                   " order by catalogtree"
        Else
            ' In other languages the translated CatalogDesc and DocumentIDLarge win, and ISNULL
            ' falls back to the base catalog values when the translation row or column is missing.
            sSQL = "select " & "pc.CatalogID, pc.CatalogName, " & _
                                   "ISNULL(pcd.CatalogDesc,pc.CatalogDesc) as CatalogDesc," & _
                                   "ISNULL(pcd.DocumentIDLarge,pc.DocumentIDLarge) as DocumentIDLarge," & _
                                   "pcd.DescriptionText " & _
                                   " from tdProductCatalogs as pc left join tdProductCatalogDesc as pcd " & _
                                   "ON pc.CatalogID=pcd.CatalogID AND pcd.Language=" & DataTools.gsStr2Sql(oItem.sLanguage) & _
                                   " Where " & _
                                   sConditionCatalogTree & _
                                   " order by catalogtree"
        End If

        ' Rows arrive in catalogtree order, so siblings are rendered in tree order.
        rs = DataMethods.grsGetDBRecordsetDirect(oItem.oClientInfo, sSQL)

        Do While Not rs.EOF
            sCatalogDesc = rs.Fields("CatalogDesc").sValue
            sCatalogDescription = rs.Fields("DescriptionText").sValue

            ' A catalog with no short description is shown by its name.
            If sCatalogDesc = "" Then sCatalogDesc = rs.Fields("CatalogName").sValue

            ' The single-image cell is built only when a large document is assigned; otherwise the
            ' @image@ marker is replaced with an empty string.
            If Not DataTypeFunctions.IsDBNull(rs.Fields("DocumentIDLarge").Value) Then
                sImage = msGetHierarchyImage(oItem, rs.Fields("DocumentIDLarge").lValue, rs.Fields("CatalogID").lValue, sCatalogDesc)
            Else
                sImage = ""
            End If

            ' The all-images cell is built for every catalog, whatever its document column holds.
            sImageAll = msGetHierarchyImageAll(oItem, rs.Fields("CatalogID").lValue, sCatalogDesc)

            ' The visible text links to the product list of this catalog. NOBR keeps the link on
            ' one line, and from here on sCatalogDesc holds the markup instead of the plain text.
            sCatalogDesc = "<NOBR>" & ASPWebShopLink.gsGetLink(oItem, sCatalogDesc, CStr(rs.Fields("CatalogID").sValue), _
                      CStr(rs.Fields("CatalogID").sValue), _
                      oItem.sLanguage, ASPWebShopEnum.wfEnumActionType.wfActionProducts, _
                      oItem.wfStyleDetailProductListFont, sCatalogDesc) & "</NOBR>"

            s.bAppend("<TR width=""100%"">")
            ' Each catalog gets a fresh copy of the cached template with its markers filled in.
            ' The template's own cells may close this row and open a new one (see
            ' msGetProductInfo).
            s.bAppend(msGetSubGroupInfoCache(oItem, oItem.sHTMLDetailSubGroupEntryCache, sCatalogDesc, sImageAll, sImage, sCatalogDescription) & StringFunctions.vbCrLf())
            s.bAppend("</TR>")

            rs.MoveNext()
        Loop

        Return s.sString
    End Function 'msGetGroups

    'cache functions ab hier
    Public Shared Function gsGetSubGroupEntry(ByVal oItem As ASPWebShopItem) As String
        Dim colContent As Collection

        colContent = mcolGetShopConfig(oItem)

        Return msGetProductInfo(oItem, colContent)
    End Function 'gsGetSubGroupEntry

    ''' <summary>
    ''' Loads every content entry of this shop for the sub-entry page type and keys each by row,
    ''' column and content ID.
    ''' </summary>
    Private Shared Function mcolGetShopConfig(ByVal oItem As ASPWebShopItem) As Collection
        Dim col As Collection
        Dim oInfo As ASPShopConfigInfo
        Dim rs As Recordset
        Dim sSQL As String

        col = New Collection
        sSQL = "SELECT * from tdWebshopContent where WebshopID=" & oItem.lShopID & " and Type=" & ASPWebShopEnum.wfEnumShopPages.wfShopDetailsSubEntry
        rs = DataMethods.grsGetDBRecordsetDirect(oItem.oClientInfo, sSQL)
        Do While Not rs.EOF

            oInfo = New ASPShopConfigInfo
            oInfo.gbSetInfo2(oItem, rs)
            ' The key has the form row-column-contentID. For example, row 1, column 2, content 1
            ' gives "1-2-1", which is the form msGetProductInfo looks up.
            col.Add(oInfo, oInfo.lRow & "-" & oInfo.lColumn & "-" & oInfo.lContentID, -1, -1)

            rs.MoveNext()
        Loop

        rs = Nothing
        Return col
    End Function 'mcolGetShopConfig

    ''' <summary>
    ''' Builds two buffers. s holds the cells of one table row, while bb holds full-width
    ''' catalog-description rows, each ending in &lt;/TR&gt;&lt;TR&gt;. Because msGetGroups wraps
    ''' the result in &lt;TR&gt;…&lt;/TR&gt;, the bb rows close the caller's row first and open the
    ''' one that the cells in s then fill.
    ''' </summary>
    Private Shared Function msGetProductInfo(ByVal oItem As ASPWebShopItem, ByVal colContent As Collection) As String
        Dim oInfo As ASPShopConfigInfo
        Dim sHTML As String
        Dim s As New FastString
        Dim bb As New FastString
        Dim i As Int32
        Dim lColCount As Int32

        ' lColCount counts the content cells placed in row 1 so far and sets the colspan of the
        ' description rows.
        lColCount = 0

        'gleich am Start Spacer
        s.bAppend("<TD " & "width=""20%"" " & "Class=""" & oItem.wfStyleDetailProductList & """ >")
        s.bAppend("</TD>" & StringFunctions.vbCrLf())


        'first row
        For i = 1 To 3 ' 3 columns
            'gets column to display at the configured position
            On Error Resume Next
            ' A missing key raises an error that On Error Resume Next swallows, so oInfo stays
            ' Nothing and the column is skipped.
            oInfo = CType(colContent.Item("1-" & i & "-1"), ASPShopConfigInfo)
            On Error GoTo 0
            If Not oInfo Is Nothing Then
                'main description
                If StringFunctions.InStr(1, oInfo.sContent, "$" & CInt(ASPWebShopEnum.wfEnumProductProperties.wfProdMaindesc) & "$", True) > 0 Then
                    ' The whole configured content is copied with only this marker turned into
                    ' @n@. Each branch below starts again from the raw content, so content holding
                    ' two markers gives two cells.
                    sHTML = StringFunctions.Replace(oInfo.sContent, "$" & CInt(ASPWebShopEnum.wfEnumProductProperties.wfProdMaindesc) & "$", _
                                            "@" & CInt(ASPWebShopEnum.wfEnumProductProperties.wfProdMaindesc) & "@", True _
                                            )
                    ' Columns 2 and 3 get a spacer cell before their content cell.
                    If i <> 1 Then 'nur Zelle mit Inhalt erzeugen
                        s.bAppend("<TD nobreak " & "Class=""" & oItem.wfStyleDetailProductList & """ " & oInfo.sTagColumn & " >")
                        s.bAppend(ASPWebShopLink.gsGetSpace())
                        s.bAppend("</TD>" & StringFunctions.vbCrLf())
                    End If


                    s.bAppend("<TD " & "Class=""" & oItem.wfStyleDetailProductList & """  " & oInfo.sTagColumn & " >")
                    s.bAppend(sHTML)
                    s.bAppend("</TD>" & StringFunctions.vbCrLf())

                    ' Only content cells are counted, not the spacers in front of them.
                    lColCount = lColCount + 1
                End If

                'main image
                If StringFunctions.InStr(1, oInfo.sContent, "$" & CInt(ASPWebShopEnum.wfEnumProductProperties.wfProdImage) & "$", True) > 0 Then
                    sHTML = StringFunctions.Replace(oInfo.sContent, "$" & CInt(ASPWebShopEnum.wfEnumProductProperties.wfProdImage) & "$", _
                                            "@" & CInt(ASPWebShopEnum.wfEnumProductProperties.wfProdImage) & "@", True _
                                            )
                    If i <> 1 Then 'nur Zelle mit Inhalt erzeugen
                        s.bAppend("<TD " & "Class=""" & oItem.wfStyleDetailProductList & """  " & oInfo.sTagColumn & " >")
                        s.bAppend(ASPWebShopLink.gsGetSpace())
                        s.bAppend("</TD>" & StringFunctions.vbCrLf())
                    End If

                    s.bAppend("<TD " & "Class=""" & oItem.wfStyleDetailProductList & """  " & oInfo.sTagColumn & " >")
                    s.bAppend(sHTML)
                    s.bAppend("</TD>" & StringFunctions.vbCrLf())
                    lColCount = lColCount + 1
                End If

                'all images
                If StringFunctions.InStr(1, oInfo.sContent, "$" & CInt(ASPWebShopEnum.wfEnumProductProperties.wfProdAllImages) & "$", True) > 0 Then
                    sHTML = StringFunctions.Replace(oInfo.sContent, "$" & CInt(ASPWebShopEnum.wfEnumProductProperties.wfProdAllImages) & "$", _
                                            "@" & CInt(ASPWebShopEnum.wfEnumProductProperties.wfProdAllImages) & "@", True _
                                            )
                    If i <> 1 Then 'nur Zelle mit Inhalt erzeugen
                        s.bAppend("<TD " & "Class=""" & oItem.wfStyleDetailProductList & """  " & oInfo.sTagColumn & " >")
                        s.bAppend(ASPWebShopLink.gsGetSpace())
                        s.bAppend("</TD>" & StringFunctions.vbCrLf())
                    End If

                    s.bAppend("<TD " & "Class=""" & oItem.wfStyleDetailProductList & """  " & oInfo.sTagColumn & " >")
                    s.bAppend(sHTML)
                    s.bAppend("</TD>" & StringFunctions.vbCrLf())
                    lColCount = lColCount + 1
                End If

                'catalog main description
                If StringFunctions.InStr(1, oInfo.sContent, "$" & CInt(ASPWebShopEnum.wfEnumProductProperties.wfProdCatalogdesc) & "$", True) > 0 Then
                    sHTML = StringFunctions.Replace(oInfo.sContent, "$" & CInt(ASPWebShopEnum.wfEnumProductProperties.wfProdCatalogdesc) & "$", _
                                            "@" & CInt(ASPWebShopEnum.wfEnumProductProperties.wfProdCatalogdesc) & "@", True _
                                            )
                    If i <> 1 Then 'nur Zelle mit Inhalt erzeugen
                        ' A catalog description goes into bb rather than s, so it becomes its own
                        ' row ahead of the row of cells.
                        bb.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """>")
                        bb.bAppend(ASPWebShopLink.gsGetSpace())
                        bb.bAppend("</TD>" & StringFunctions.vbCrLf())
                    End If

                    ' The colspan uses the cells counted before this column. For example, if
                    ' column 1 held the main description and column 2 a catalog description, the
                    ' colspan is 1 + 1 = 2.
                    bb.bAppend("<TD width=""80%"" colspan=" & (lColCount + 1) & " Class=""" & oItem.wfStyleDetailProductList & """  " & oInfo.sTagColumn & " >")
                    bb.bAppend(sHTML)
                    bb.bAppend("</TD>" & StringFunctions.vbCrLf())

                    'gleich am Start Spacer
                    bb.bAppend("<TD " & "Class=""" & oItem.wfStyleDetailProductList & """ >")
                    bb.bAppend("</TD>" & StringFunctions.vbCrLf())
                    ' The row closes here and the next one opens, so later cells in s land in a
                    ' fresh row.
                    bb.bAppend("</TR>" & StringFunctions.vbCrLf())
                    bb.bAppend("<TR>" & StringFunctions.vbCrLf())
                End If
            End If
            ' Resetting is needed because a failed lookup in the next pass leaves oInfo unchanged;
            ' without the reset, the previous column's entry would be rendered again.
            oInfo = Nothing
        Next i

        'gleich am Start Spacer
        s.bAppend("<TD width=""80%"" Class=""" & oItem.wfStyleDetailProductList & """ >")
        s.bAppend("</TD>" & StringFunctions.vbCrLf())

        'second row
        For i = 1 To 3 ' 3 columns
            'gets column to display at the configured position
            On Error Resume Next
            ' Row 2 entries are checked only for the catalog-description marker; the other markers
            ' configured there produce nothing.
            oInfo = CType(colContent.Item("2-" & i & "-1"), ASPShopConfigInfo)
            On Error GoTo 0
            If Not oInfo Is Nothing Then
                'catalog main description
                If StringFunctions.InStr(1, oInfo.sContent, "$" & CInt(ASPWebShopEnum.wfEnumProductProperties.wfProdCatalogdesc) & "$", True) > 0 Then
                    sHTML = StringFunctions.Replace(oInfo.sContent, "$" & CInt(ASPWebShopEnum.wfEnumProductProperties.wfProdCatalogdesc) & "$", _
                                            "@" & CInt(ASPWebShopEnum.wfEnumProductProperties.wfProdCatalogdesc) & "@", True _
                                            )

                    If i <> 1 Then 'nur Zelle mit Inhalt erzeugen
                        bb.bAppend("<TD " & "Class=""" & oItem.wfStyleDetailProductList & """>")
                        bb.bAppend(ASPWebShopLink.gsGetSpace())
                        bb.bAppend("</TD>" & StringFunctions.vbCrLf())
                    End If

                    ' By now lColCount holds the full row 1 count. For example, with three content
                    ' cells in row 1 the colspan is 4.
                    bb.bAppend("<TD width=""80%"" colspan=" & (lColCount + 1) & " Class=""" & oItem.wfStyleDetailProductList & """  " & oInfo.sTagColumn & " >")
                    bb.bAppend(sHTML)
                    bb.bAppend("</TD>" & StringFunctions.vbCrLf())

                    'gleich am Start Spacer
                    bb.bAppend("<TD " & "Class=""" & oItem.wfStyleDetailProductList & """ >")
                    bb.bAppend("</TD>" & StringFunctions.vbCrLf())
                    bb.bAppend("</TR>" & StringFunctions.vbCrLf())
                    bb.bAppend("<TR>" & StringFunctions.vbCrLf())
                End If
            End If
            oInfo = Nothing
        Next i
        ' The description rows come first, followed by the cells of s.
        Return bb.sString & s.sString
    End Function 'msGetProductInfo

    Private Shared Function msGetSubGroupInfoCache(ByVal oItem As ASPWebShopItem, ByVal sHTML As String, ByVal sDesc As String, ByVal sImageAll As String, ByVal sImage As String, ByVal sCatalogDesc As String) As String
        '400 main description
        '401 main image
        '402 all images
        '403 catalog main description

        If StringFunctions.InStr(1, sHTML, "@" & CInt(ASPWebShopEnum.wfEnumProductProperties.wfProdMaindesc) & "@", True) > 0 Then
            sHTML = StringFunctions.Replace(sHTML, "@" & CInt(ASPWebShopEnum.wfEnumProductProperties.wfProdMaindesc) & "@", sDesc, True)
        End If

        If StringFunctions.InStr(1, sHTML, "@" & CInt(ASPWebShopEnum.wfEnumProductProperties.wfProdImage) & "@", True) > 0 Then
            sHTML = StringFunctions.Replace(sHTML, "@" & CInt(ASPWebShopEnum.wfEnumProductProperties.wfProdImage) & "@", sImage, True)
        End If

        If StringFunctions.InStr(1, sHTML, "@" & CInt(ASPWebShopEnum.wfEnumProductProperties.wfProdAllImages) & "@", True) > 0 Then
            sHTML = StringFunctions.Replace(sHTML, "@" & CInt(ASPWebShopEnum.wfEnumProductProperties.wfProdAllImages) & "@", sImageAll, True)
        End If

        If StringFunctions.InStr(1, sHTML, "@" & CInt(ASPWebShopEnum.wfEnumProductProperties.wfProdCatalogdesc) & "@", True) > 0 Then
            sHTML = StringFunctions.Replace(sHTML, "@" & CInt(ASPWebShopEnum.wfEnumProductProperties.wfProdCatalogdesc) & "@", sCatalogDesc, True)
        End If


        Return sHTML
    End Function 'msGetSubGroupInfoCache

    ''' <summary>
    ''' Builds a small table with one row for each document row returned for lImageID. The image is
    ''' either a linked picture that leads to the catalog's product list or a plain link to the
    ''' document.
    ''' </summary>
    Private Shared Function msGetHierarchyImage(ByVal oItem As ASPWebShopItem, ByVal lImageID As Long, ByVal lCatalogID As Int32, ByVal sDesc As String) As String
        Dim rs As Recordset
        Dim s As New FastString
        Dim szWebImage As String = ""
        Dim sImageSize As String = ""
        Dim sImageSizeH As String = ""
        Dim sImageSizeW As String = ""


        ' The image base path is the web root, then CustomUpload, then the encrypted name of the
        ' current database, ending with a slash so that DocumentPath can be appended directly.
        szWebImage = oItem.oClientInfo.oClientProperties.sCurrentDatabase(False)
        szWebImage = StringFunctions.gsEncryptString(szWebImage)
        szWebImage = oItem.sWebPageRoot & "/CustomUpload/" & szWebImage & "/"

        ' Width and height are each optional. If both properties are empty, sImageSize stays empty
        ' and the image keeps its natural size.
        sImageSizeW = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfProdImageWidthCatalog, 0, False)
        If sImageSizeW <> "" Then sImageSize = " width=" & sImageSizeW

        sImageSizeH = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfProdImageHeightCatalog, 0, False)
        If sImageSizeH <> "" Then sImageSize = sImageSize & " height=" & sImageSizeH


        ' The join with tsDocumentTypes supplies ShowAsHTML, which decides how the document is
        ' rendered.
        rs = DataMethods.grsGetDBRecordset(oItem.oClientInfo, _
                    "DocumentPath, d.DocumentType, DocumentDesc, ShowAsHTML", _
                    "tdDocuments As d inner join tsDocumentTypes as dt on d.DocumentType=dt.DocumentTypeID", _
                    "d.DocumentID = " & lImageID, _
                    "", "", PublicEnums.wfEnumDataSources.wfDataSourceData)

        s.bAppend("<TABLE BORDER=" & oItem.sDebugBorder & ">")

        Do While Not rs.EOF
            s.bAppend("<TR>")
            s.bAppend("<TD " & "Class=""" & oItem.wfStyleDetailProductList & """ >")
            ' Documents marked ShowAsHTML become an image that links to this catalog's product
            ' list.
            If rs.Fields("ShowAsHTML").bValue Then
                s.bAppend(ASPWebShopLink.sGetImageLink(oItem, DataTypeFunctions.gsCStr(lCatalogID), DataTypeFunctions.gsCStr(lCatalogID), oItem.sLanguage, ASPWebShopEnum.wfEnumActionType.wfActionProducts, szWebImage & rs.Fields("DocumentPath").sValue, rs.Fields("DocumentDesc").sValue, sImageSize, sDesc))
            Else
                ' Any other document becomes a text link straight to the file path. This link
                ' carries oItem.sGroup instead of the catalog ID.
                s.bAppend(ASPWebShopLink.gsGetLink(oItem, rs.Fields("DocumentDesc").sValue, _
                             szWebImage & rs.Fields("DocumentPath").sValue, _
                             oItem.sGroup, _
                             oItem.sLanguage, ASPWebShopEnum.wfEnumActionType.wfActionLink, _
                             "", sDesc) _
                             )
            End If

            s.bAppend("</TD>")
            s.bAppend("</TR>")
            rs.MoveNext()
        Loop

        s.bAppend("</TABLE>")

        rs = Nothing

        Return s.sString
    End Function 'msGetHierarchyImage

    ''' <summary>
    ''' Wraps the catalog's all-images link in a one-cell table so that it fits into a template cell
    ''' like the single image does.
    ''' </summary>
    Private Shared Function msGetHierarchyImageAll(ByVal oItem As ASPWebShopItem, ByVal lCatalogID As Int32, ByVal sDesc As String) As String
        Dim s As New FastString

        s.bAppend("<TABLE BORDER=" & oItem.sDebugBorder & ">")
        s.bAppend("<TR>")
        s.bAppend("<TD " & "Class=""" & oItem.wfStyleDetailProductList & """ >")
        s.bAppend(ASPWebShopLink.sGetImageLink2(oItem, DataTypeFunctions.gsCStr(lCatalogID), DataTypeFunctions.gsCStr(lCatalogID), oItem.sLanguage, ASPWebShopEnum.wfEnumActionType.wfActionProducts, ASPWebShopEnum.wfEnumImageType.wfImageTypeCatalogAllImages, sDesc))
        s.bAppend("</TD>")
        s.bAppend("</TR>")
        s.bAppend("</TABLE>")

        Return s.sString
    End Function 'msGetHierarchyImageAll

    ''' <summary>
    ''' Renders the current group's long description as a row spanning the configured first-row
    ''' cells plus two more.
    ''' </summary>
    Private Shared Function msGetCatalogText(ByVal oItem As ASPWebShopItem, ByVal sDescriptionText As String) As String
        Dim i As Int32
        Dim s As New FastString

        ' Counts the RowID 1 entries of the sub-entry page type for WebshopID 1. For example,
        ' three entries give colspan 3 + 2 = 5.
        i = DataMethods.glGetDBCount(oItem.oClientInfo, "tdWebshopContent", _
                                     "WebshopID=1 and Type=" & ASPWebShopEnum.wfEnumShopPages.wfShopDetailsSubEntry & _
                                     " AND RowID=1", _
                                     "*", PublicEnums.wfEnumDataSources.wfDataSourceData)
        s.bAppend("<TR>")
        ' The extra two columns of the span match the leading and trailing spacer cells that
        ' msGetProductInfo adds around row 1.
        s.bAppend("<TD colspan=" & (i + 2) & " " & "Class=""" & oItem.wfStyleDetailProductList & """ >")
        s.bAppend(sDescriptionText)
        s.bAppend("</TD>")
        s.bAppend("</TR>")
        Return s.sString
    End Function 'msGetCatalogText

End Class
