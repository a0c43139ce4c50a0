Imports dorrador.BusinessTasks.ERPFrontend
Imports dorrador.BusinessTasks.Stock.StockMain
Imports dorrador.FrontendSystem.AspTools
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools.StringFunctions

Imports dorrador.Sys.Document.DocDocumentsT

''' -----------------------------------------------------------------------------
''' <summary>
''' Liste im Shop
''' </summary>
''' -----------------------------------------------------------------------------
Public Class ASPWebShopProductList
#Region "Properties"

#End Region

#Region "Methods"

#Region "Class management"

#End Region
    ''' <summary>
    ''' Wraps the product list in one table row whose cell fills the available height. Unless the
    ''' list is a hot-topic list, the row is preceded by the cached subgroup markup held on oItem.
    ''' The inner markup comes from msGetProductList, which either reuses the cached product list or
    ''' builds it through gsGetProducts.
    ''' </summary>
    Public Shared Function gsGetDetail(ByVal oItem As ASPWebShopItem, ByVal bHotTopic As Boolean) As String
        Dim sb As New Sys.Tools.FastString()

        ' Hot-topic lists leave out the subgroup block. Every other list starts with
        ' oItem.wfCacheSubGroups exactly as cached, with no change.
        If bHotTopic = False Then
            sb.bAppend(oItem.wfCacheSubGroups)
        End If

        sb.bAppend("<TR valign=""TOP"">")
        sb.bAppend("<TD Class=""" & oItem.wfStyleDetailProductListBackground & """ width=""100%"" height=""100%"" valign=""TOP"">")
        ' The add button posts the basket's step, as the cart's form posts its own (mSetDefaultAction, mlExecuteLastAction),
        ' so the cart it leads to knows its products and enables its order button.
        sb.bAppend("<INPUT TYPE=""HIDDEN"" name=""HIDDENCurrentAction"" Value=""" & ASPWebShopEnum.wfEnumShoppingCartActionRefresh.wfShoppingCartActionBasket & """ >")
        ' Everything inside the cell, including the navigation lines, the product rows and the
        ' footer, is produced by msGetProductList for the same hot-topic flag.
        sb.bAppend(msGetProductList(oItem, bHotTopic))
        sb.bAppend("</TD>")
        sb.bAppend("</TR>")

        Return sb.sString
    End Function

    Public Shared Function gsGetProductsEntry(ByVal oItem As ASPWebShopItem) As String

        ' The collection is keyed "row-column-content" and is filled in RowID, ColumnID, ContentID
        ' order. mlGetWidth depends on those keys for its lookups, and msGetProductInfo depends on
        ' that order when it opens and closes rows.
        Dim colContent As Sys.Tools.Collection = mcolGetShopConfig(oItem)

        '*** Breite auslesen
        Dim lWidth As Integer = mlGetWidth(oItem, colContent)

        ' The width is computed before rendering because mlGetWidth also sets oItem.lColumnCount,
        ' so the order of these two calls matters for anything that reads the column count.
        Return msGetProductInfo(oItem, colContent, lWidth)
    End Function

    ''' <summary>
    ''' Returns the HTML rows of one product list. lCrossSellingProduct 0 means an ordinary list
    ''' (group, catalog, hot topic or search). Otherwise lListMode picks related products (0) or
    ''' products sold together (1). The SQL is a template with markers ($Select$, $2$, $10$, $11$,
    ''' $20$, $30$, $40$, $1$) filled in a fixed order. It is then run whole or one page at a time,
    ''' and each row is rendered through msGetProductInfoCache with the template in
    ''' oItem.sHTMLDetailProductListEntryCache.
    ''' </summary>
    Public Shared Function gsGetProducts(ByVal oItem As ASPWebShopItem, ByVal bHotTopic As Boolean, ByVal lCrossSellingProduct As Integer, ByVal lListMode As Integer) As String
        Dim oDyn As New Sys.Tools.DynamicObject
        Dim sbProductList As New Sys.Tools.FastString
        Dim sSQL As String = ""
        Dim sWhere As String = ""
        Dim sCountSQL As String = ""
        Dim sFields As String = ""
        Dim sFieldClause As String = ""
        Dim sCatalogTree As String = ""
        Dim bUseSecureSearchFilter As Boolean
        Dim sSimplePrice As String = ""

        ' Only a search needs the field clause and the catalog tree. Every "____." segment is
        ' removed from the search group, so "____.A.B" becomes "A.B", which is later matched as a
        ' prefix with LIKE 'A.B%'.
        If oItem.sSearchProducts <> "" Then
            sFieldClause = msGetFieldClause(oItem)
            sCatalogTree = Replace(oItem.sSearchGroup, "____.", "")
        End If

        '*** Preistext
        Dim sPriceText() As String = {"Preis auf Anfrage"}
        Dim sProductListWhere As String

        Sys.Main.Dictionary.gbTranslateUserLanguageArray(oItem.oClientInfo, sPriceText, oItem.sLanguage)

        ' The subquery yields the smallest VariantID of a main variant of the product, or 0 when
        ' there is none. The rendering loop reads any nonzero value as "has variants", so only the
        ' zero/nonzero distinction matters.
        Dim sHasVariants As String = "HasVariants=IsNull((SELECT min(VariantID) From tdProductVariants WHERE tdProductVariants.ProductID=p.ProductID AND VariantID=MainVariantID),0)"
        Dim sProductListOrderBy As String
        ' The configured sort column may be a plain product column or an attribute column starting
        ' with "Attr_".
        sProductListOrderBy = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesProductListOrderBy, 0, False)
        Dim sAttributes As String
        ' For an attribute sort such as "Attr_Color", the column is added to the select list,
        ' tdAttributeValues rows of entity 2000 are joined by RecordID, and the ORDER BY becomes
        ' "tdAttributeValues.Attr_Color". The dot in that name later stops the "p." prefix from
        ' being added.
        If Left(sProductListOrderBy, 5) = "Attr_" Then
            sAttributes = "," & sProductListOrderBy
            ' Despite its name, sProductListWhere holds a join fragment. It is inserted at the
            ' $40$ marker after the manufacturer join, and stays empty for plain sorts.
            sProductListWhere = " LEFT JOIN tdAttributeValues on p.ProductID = tdAttributeValues.RecordID and EntityID = 2000 "
            sProductListOrderBy = "tdAttributeValues." + sProductListOrderBy
        Else
            sAttributes = ""
            sProductListWhere = ""
        End If

        ' In the internal language all texts come from the product and web-shop tables. Otherwise
        ' name1 falls back from pd to p, and name2 follows whichever source supplied name1, so
        ' both names come from the same row. The web description falls back from wspd to wsp. The
        ' pd and wspd aliases only exist because the $10$/$11$ replacements for foreign languages
        ' add those joins.
        If oItem.sLanguage = oItem.sLanguageInternal Then
            sFields = "p.PriceUnit, " _
                 & " p.BaseUnit, " _
                 & " wsp.ProductID as WebProductID," _
                 & " p.name1," _
                 & " p.name2," _
                 & " p.matchcode," _
                 & " p.MatchcodeAdd," _
                 & " wsp.WebDescription,wsp.NoPriceText," _
                 & "p.StockNotification," _
                 & "p.SalesUnit," _
                 & "p.ProcurementTime," _
                 & "p.Taxation," _
                 & "m.ManufacturerName," _
                 & "p.ERPAvailability," _
                 & "p.VariantPrices," _
                 & "IsCombination," _
                 & "p.ManufacturerNumber," _
                 & sHasVariants
            ' Editions "FIL,KFM" read stock from the product row itself. All other editions read
            ' psi.Stock from tdProductStockInfo, which the $11$ replacement joins for division 0
            ' and variant 0. The same choice is repeated in the foreign-language branch.
            If Sys.Permissions.Editions.gbCheckDBEditions(oItem.oClientInfo, "FIL,KFM") = True Then
                sFields &= ",p.Stock"
            Else
                sFields &= ",psi.Stock"
            End If
        Else
            sFields = "p.PriceUnit, p.BaseUnit, " _
                   & "wsp.ProductID as WebProductID," _
                   & " ISNULL(pd.name1,p.name1) as name1 , " _
                   & "name2 = case WHEN pd.Name1 IS NULL then p.name2 else pd.name2 end," _
                   & " p.matchcode , " _
                   & "p.MatchcodeAdd , " _
                   & "ISNULL( wspd.WebDescription, wsp.WebDescription) as WebDescription," _
                   & "wsp.NoPriceText," _
                   & "p.StockNotification," _
                   & "p.SalesUnit," _
                   & "p.ProcurementTime," _
                   & "p.Taxation," _
                   & "m.ManufacturerName," _
                   & "p.ERPAvailability," _
                   & "p.VariantPrices," _
                   & "IsCombination," _
                   & "p.ManufacturerNumber," _
                   & sHasVariants
            If Sys.Permissions.Editions.gbCheckDBEditions(oItem.oClientInfo, "FIL,KFM") = True Then
                sFields &= ",p.Stock"
            Else
                sFields &= ",psi.Stock"
            End If
        End If

        ' Attribute columns are appended last so the fixed column list above stays the same for
        ' every sort setting.
        sFields = sFields & sAttributes

        ' These properties are the context for the "ListSQL" before-event. A handler can read the
        ' shop item, the hot-topic flag and the cross-selling settings to decide on its own
        ' statement.
        oDyn.Prop("WebshopItem") = oItem
        oDyn.Prop("HotTopic") = bHotTopic
        oDyn.Prop("CrossSellingProduct") = lCrossSellingProduct
        oDyn.Prop("ListMode") = lListMode
        ' A handler that sets the "SQL" property replaces the whole generated statement. Its
        ' statement still passes through the paging code, which substitutes $Select$ with the
        ' field list or with Count(*). The rendering loop also reads WebProductID, HasVariants,
        ' Stock and the other named columns from it.
        Sys.Main.SysEvents.gbRaiseBeforeEventObject(oItem.oClientInfo, "Webshop", "ListSQL", "", oDyn)

        sSQL = oDyn.sProp("SQL")
        ' With an empty "SQL" property the statement is built here. First sWhere collects the
        ' filter terms, each starting with " AND", then a FROM/WHERE template is chosen, then the
        ' markers are replaced.
        If sSQL = "" Then

            ' Abfrage der gesamten Shopsuche
            If lCrossSellingProduct = 0 Then
                ' Without search text the list is a hot-topic list, a group list or a catalog
                ' list. With search text the search clause is used instead.
                If oItem.sSearchProducts = "" Then
                    If bHotTopic = True Then
                        ' Hot topics are selected by the flag value -1, independent of the current
                        ' group or catalog.
                        sWhere = " AND HotTopic=-1 "
                    Else
                        ' The $1$ placeholder is filled later with oItem.sParam, quoted by
                        ' gsStr2Sql. It compares with ProductGroup when no catalog is active, and
                        ' otherwise with CatalogID of the pcp table that the catalog template
                        ' joins. With an empty sGroup no group filter is added.
                        If oItem.sGroup <> "" Then
                            If oItem.sCatalog = "" Then
                                sWhere = " AND ProductGroup = $1$ "
                            Else
                                sWhere = " AND CatalogID = $1$ "
                            End If
                        End If
                    End If
                Else
                    ' Each searched column gets its own copy of the OR clause from
                    ' msGetFieldClause, and the copies are joined with OR. The $20$ in
                    ' "p$20$.name1" and "wsp$20$.WebDescription" is later replaced by "" or "d",
                    ' so in a foreign language the names and description are searched in pd and
                    ' wspd.
                    sWhere = " AND (" & Replace(sFieldClause, "$Field$", "p.ProductNumber") & " or " _
                             & Replace(sFieldClause, "$Field$", "p$20$.name1") & " or " _
                             & Replace(sFieldClause, "$Field$", "p$20$.name2") & " or " _
                             & Replace(sFieldClause, "$Field$", "p.matchcode") & " or " _
                             & Replace(sFieldClause, "$Field$", "p.MatchcodeAdd") & " or " _
                             & Replace(sFieldClause, "$Field$", "wsp$20$.WebDescription") & " "
                    ' Advanced search also matches the long and additional texts, but only in the
                    ' current language. The advanced templates join pd directly for that reason.
                    If oItem.bSearchAdvanced = True Then
                        sWhere = sWhere & " OR (" & Replace(sFieldClause, "$Field$", "pd.DescriptionText") & " AND pd.Language='" & oItem.sLanguage & "') "
                        sWhere = sWhere & " OR (" & Replace(sFieldClause, "$Field$", "pd.AdditionalText") & " AND pd.Language='" & oItem.sLanguage & "') "
                    End If
                    ' This closes the parenthesis opened at the start of the search clause, so all
                    ' column alternatives form one AND term and the later filters cannot split
                    ' them.
                    sWhere = sWhere & " ) "
                    ' Extra search terms from oItem.sSearchProductsAdd are appended as written, as
                    ' one more AND condition.
                    If oItem.sSearchProductsAdd <> "" Then
                        sWhere = sWhere & " AND " & oItem.sSearchProductsAdd
                    End If
                End If
            Else
                ' Cross-selling lists ignore group, catalog, hot topic and search text. Only the
                ' list mode decides the filter, and a mode other than 0 or 1 adds no cross-selling
                ' filter at all.
                Select Case lListMode
                    Case 0
                        ' Mode 0 selects sub-products related to the main product with relation
                        ' type 1. The pp alias comes from the $30$ replacement further down.
                        sWhere = " AND MainProductID= " & lCrossSellingProduct & " AND p.ProductID = pp.SubProductID and pp.RelationType=1"
                    Case 1
                        Dim lOrderTypeRelated As Integer = oItem.oProp.glGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesOrderTypeRelated)
                        ' Mode 1 first collects every order of the configured order type that
                        ' contains the product. Then it counts how often each other product
                        ' appears in those orders and keeps the ten with the highest counts. For
                        ' example, a product found in 7 such orders ranks above one found in 3.
                        sWhere = " AND p.Productid in  ( select top 10 ProductID from tdSalesOrderPos as sop inner join tdSalesOrders as so on sop.OrderID = so.OrderID " _
                                 & " where ProductID <> " & lCrossSellingProduct & " And OrderType = " & lOrderTypeRelated _
                                 & " and so.orderid in ( select distinct o.OrderID from tdSalesOrderPos as op inner join tdSalesOrders as o on op.OrderID = o.OrderID " _
                                 & " where ProductID = " & lCrossSellingProduct & " And OrderType = " & lOrderTypeRelated _
                                 & " ) group by ProductID order by count(so.orderid) desc )"
                End Select

            End If

            'OnlyB2B
            If oItem.bIsB2BLogin = False Then
                ' Shop users who are not logged in as B2B never see products flagged OnlyB2B. B2B
                ' logins may instead be limited to their customer catalogs by the filter below.
                sWhere = sWhere & " and OnlyB2B=0"
            Else
                ' The catalog filter flag is only read for B2B logins and otherwise keeps its
                ' default False.
                bUseSecureSearchFilter = Sys.Tools.DataTypeFunctions.gbCBool(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesCustomersOnlyViaB2BServer))
            End If


            ' SecurityFilter
            If bUseSecureSearchFilter Then
                ' The catalog filter takes one of three shapes, depending on which aliases the
                ' chosen FROM template provides.
                If oItem.sSearchProducts = "" Then
                    ' For hot topics or lists without a catalog, the customer's catalogs are
                    ' joined to their catalog products and matched against p.ProductID, because no
                    ' pcp alias is in the outer query.
                    If bHotTopic = True OrElse oItem.sCatalog = "" Then
                        sWhere &= " AND EXISTS (" &
                                    "Select *  " &
                                    "FROM tdWebshopCustomerProductCatalogs as wcpc " &
                                    " inner join tdProductCatalogs on " &
                                    " tdProductCatalogs.CatalogID=wcpc.CatalogID" &
                                    " inner join tdProductCatalogProducts on " &
                                    " tdProductCatalogs.CatalogID=tdProductCatalogProducts.CatalogID " &
                                    " WHERE wcpc.CustomerID=" & oItem.lCustomerID &
                                        " and tdProductCatalogProducts.ProductID = p.ProductID " &
                                    ")"
                    Else
                        ' In a catalog list the outer query already carries pcp, so it is enough
                        ' to require that the customer owns pcp.CatalogID.
                        sWhere &= " AND EXISTS (" &
                                    "Select *  " &
                                    "FROM tdWebshopCustomerProductCatalogs as wcpc " &
                                    " WHERE wcpc.catalogID = pcp.CatalogID AND " &
                                    " wcpc.CustomerID=" & oItem.lCustomerID &
                                  ")"
                    End If
                Else
                    ' For searches pcp exists only inside the catalog-tree EXISTS, so this filter
                    ' brings its own pcp and pc and links through wsp.ProductID.
                    sWhere &= " AND EXISTS (" &
                                "Select *  " &
                                "FROM tdWebshopCustomerProductCatalogs as wcpc, " &
                                    "tdProductCatalogProducts as pcp,tdProductCatalogs as pc" &
                                " WHERE wcpc.catalogID = pcp.CatalogID AND " &
                                    " pc.catalogID = pcp.CatalogID AND " &
                                    " wsp.ProductID=pcp.ProductID AND " &
                                    " wcpc.CustomerID=" & oItem.lCustomerID &
                              ")"
                End If
            End If

            ' Without a configured sort column the list is sorted by product number.
            If sProductListOrderBy = "" Then
                sProductListOrderBy = "ProductNumber"
            End If

            ' Unqualified column names get the product alias, so "Name1" becomes "p.Name1". Names
            ' that already contain a dot, such as "tdAttributeValues.Attr_Color" or
            ' "pcp.ProductSortOrder", are left as they are.
            If InStr(0, sProductListOrderBy, ".") = 0 Then sProductListOrderBy = "p." & sProductListOrderBy

            ' The advanced templates join pd themselves because the search clause refers to pd.
            ' They therefore contain no $10$ marker, which avoids a second pd join in foreign
            ' languages.
            If oItem.bSearchAdvanced = True Then
                If oItem.sCatalog = "" Then
                    ' Template markers: $Select$ is the column list or Count(*), $40$ takes the
                    ' manufacturer and attribute joins, $11$ the stock and translation joins (and
                    ' the representative join), $30$ the product-relation table, and $2$ the
                    ' collected " AND ..." filters after the fixed active-product condition.
                    sSQL = "select $Select$ from tdProducts p" _
                         & " left outer join tdProductDesc pd" _
                         & " on pd.ProductID=p.ProductID and pd.language='" & oItem.sLanguage & "' " _
                         & " inner join tdProductTypes as pt on pt.ProductTypeID = p.ProductType $40$, tdWebShopProducts wsp $11$ $30$ " _
                         & " Where p.ProductID=wsp.ProductID AND p.InActive = 0 $2$ " _
                         & " ORDER BY " & sProductListOrderBy
                Else
                    ' An advanced catalog list without search text uses the same statement as the
                    ' no-catalog case, so no pcp alias exists there.
                    If oItem.sSearchProducts = "" Then
                        sSQL = "select $Select$ from tdProducts p" _
                            & " left outer join tdProductDesc pd" _
                            & " on pd.ProductID=p.ProductID and pd.language='" & oItem.sLanguage & "' " _
                            & " inner join tdProductTypes as pt on pt.ProductTypeID = p.ProductType $40$, tdWebShopProducts wsp $11$ $30$ " _
                            & " Where p.ProductID=wsp.ProductID AND p.InActive = 0 $2$ " _
                            & " ORDER BY " & sProductListOrderBy
                    Else
                        ' An advanced search inside a catalog keeps only products that belong to
                        ' some catalog whose tree path starts with the search group's tree. For
                        ' example, the tree "A.B" matches "A.B" and "A.B.C".
                        sSQL = "select $Select$ from tdProducts p" _
                         & " left outer join tdProductDesc pd" _
                         & " on pd.ProductID=p.ProductID and pd.language='" & oItem.sLanguage & "' " _
                         & " inner join tdProductTypes as pt on pt.ProductTypeID = p.ProductType $40$, tdWebShopProducts wsp $11$ $30$" _
                         & " Where p.ProductID=wsp.ProductID AND p.InActive = 0 $2$ AND   " _
                         & "EXISTS (Select * FROM tdProductCatalogProducts as pcp,tdProductCatalogs as pc " _
                         & " WHERE pc.catalogID = pcp.CatalogID AND " _
                         & " wsp.ProductID=pcp.ProductID and catalogtree like " & Sys.Data.DataTools.gsStr2Sql(sCatalogTree & "%") & ")" _
                         & " ORDER BY " & sProductListOrderBy
                    End If
                End If
            Else
                ' Plain listing without a catalog: the $10$ marker allows the pd join for foreign
                ' languages, and the ORDER BY is appended right here.
                If oItem.sCatalog = "" Then
                    sSQL = "select $Select$ from tdProducts as p inner join tdProductTypes as pt on pt.ProductTypeID = p.ProductType $10$ $40$, tdWebShopProducts as wsp $11$ $30$ " _
                        & " Where p.ProductID=wsp.ProductID AND p.InActive = 0 $2$ "
                    sSQL = sSQL & " ORDER BY " & sProductListOrderBy
                Else
                    If oItem.sSearchProducts = "" Then
                        ' Hot topics inside a catalog are not limited to that catalog, so no pcp
                        ' join is added.
                        If bHotTopic = True Then
                            sSQL = "select $Select$ from tdProducts as p inner join tdProductTypes as pt on pt.ProductTypeID = p.ProductType $10$ $40$, tdWebShopProducts as wsp $11$ $30$" _
                                    & " Where p.ProductID=wsp.ProductID AND p.InActive = 0 $2$ "
                        Else
                            ' Related-product lists get pp from $30$ instead of the catalog table,
                            ' so the CatalogID filter is never combined with them.
                            If lCrossSellingProduct <> 0 And lListMode = 0 Then
                                sSQL = "select $Select$ from tdProducts as p " & _
                                " inner join tdProductTypes as pt on pt.ProductTypeID = p.ProductType $10$ $40$, tdWebShopProducts as wsp $11$ $30$" _
                                    & " Where p.ProductID=wsp.ProductID AND p.InActive = 0 $2$ "
                            Else
                                ' Ordinary catalog lists join tdProductCatalogProducts as pcp.
                                ' This is what the CatalogID = $1$ filter, the catalog security
                                ' filter and a sort column such as pcp.ProductSortOrder refer to.
                                sSQL = "select $Select$ from tdProducts as p " & _
                                " inner join tdProductTypes as pt on pt.ProductTypeID = p.ProductType $10$ $40$, tdWebShopProducts as wsp $11$, tdProductCatalogProducts as pcp $30$" _
                                    & " Where p.ProductID=wsp.ProductID AND p.InActive = 0 $2$ AND wsp.ProductID=pcp.ProductID "
                            End If
                        End If
                    Else
                        ' In catalog searches pcp lives only inside EXISTS, so a
                        ' pcp.ProductSortOrder sort cannot be used in the ORDER BY and is switched
                        ' to the product name.
                        sProductListOrderBy = Replace(sProductListOrderBy, "pcp.ProductSortOrder", "p.Name1")
                        sSQL = "select $Select$ from tdProducts as p " & _
                        " inner join tdProductTypes as pt on pt.ProductTypeID = p.ProductType $10$ $40$, tdWebShopProducts as wsp $11$ $30$ " _
                             & " Where p.ProductID=wsp.ProductID AND p.InActive = 0 $2$ AND  " _
                             & "EXISTS (Select *  " _
                             & "FROM tdProductCatalogProducts as pcp,tdProductCatalogs as pc  " _
                             & " WHERE pc.catalogID = pcp.CatalogID AND " _
                             & " wsp.ProductID=pcp.ProductID and  " _
                             & "catalogtree like " & Sys.Data.DataTools.gsStr2Sql(sCatalogTree & "%") & ")"
                    End If

                    ' Every catalog branch receives its ORDER BY here, after the branch-specific
                    ' template has been chosen.
                    sSQL = sSQL & " ORDER BY " & sProductListOrderBy
                End If
            End If
            'ModulationEinbauen
            If oItem.sModulation = oItem.wfModulationSMSShop Then
                sWhere = sWhere & " AND (representativeID=" & oItem.lRepresentativeID & " or representativeID is null) "
                ' The representative join is placed before a copy of the $11$ marker, so the later
                ' stock/translation replacement still finds it. This replacement must therefore
                ' run before the language-dependent one.
                sSQL = Replace(sSQL, "$11$", "left join tdProductRepresentatives as pr on pr.ProductID=wsp.ProductID $11$")
            End If
            ' The $1$ placeholder only appears in the group or catalog filter. It is replaced
            ' before sWhere is inserted, so a "$1$" in other inserted text is never touched.
            sWhere = Replace(sWhere, "$1$", Sys.Data.DataTools.gsStr2Sql(oItem.sParam))
            ' sWhere may be empty, in which case only the fixed conditions (active product and
            ' web-shop link) remain.
            sSQL = Replace(sSQL, "$2$", sWhere)
            ' Two steps: first $40$ becomes " $40$ " followed by the attribute join, and then that
            ' marker becomes the manufacturer join. The result is the manufacturer join followed
            ' by the optional attribute join, and both are present in every template because
            ' m.ManufacturerName is always selected.
            sSQL = Replace(sSQL, "$40$", " $40$ " & sProductListWhere)
            sSQL = Replace(sSQL, "$40$", "left join tdManufacturers as m ON p.ManufacturerID = m.ManufacturerID")
            ' In the internal language there is no pd join, psi is joined for division 0 and
            ' variant 0, and $20$ vanishes, so "p$20$.name1" turns into "p.name1".
            If oItem.sLanguage = oItem.sLanguageInternal Then
                sSQL = Replace(sSQL, "$10$", "")
                sSQL = Replace(sSQL, "$11$", " left join tdProductStockInfo as psi on psi.ProductID = wsp.ProductID AND psi.DivisionNr=0 AND VariantID=0")
                sSQL = Replace(sSQL, "$20$", "")

            Else
                ' In foreign languages pd and wspd are left-joined for the session language before
                ' psi, and $20$ becomes "d". The search then reads pd.name1, pd.name2 and
                ' wspd.WebDescription.
                sSQL = Replace(sSQL, "$10$", "left join tdProductDesc as pd ON p.ProductID = pd.ProductID AND pd.Language='" & oItem.sLanguage & "'")
                sSQL = Replace(sSQL, "$11$", "left join tdWebShopProductDesc as wspd ON wsp.ProductID=wspd.ProductID AND wspd.Language='" & oItem.sLanguage & "' left join tdProductStockInfo as psi on psi.ProductID = wsp.ProductID AND psi.DivisionNr=0  AND VariantID=0")
                sSQL = Replace(sSQL, "$20$", "d")
            End If


            ' The relation table is only added for related-product lists in mode 0. The
            ' sales-based mode 1 and ordinary lists simply drop the marker.
            If lCrossSellingProduct <> 0 Then
                Select Case lListMode
                    '0 = Produktbeziehungen
                    Case 0
                        sSQL = Replace(sSQL, "$30$", ", tdProductProducts as pp")
                    '1 = Verkäufe
                    Case 1
                        sSQL = Replace(sSQL, "$30$", "")
                End Select
            Else
                sSQL = Replace(sSQL, "$30$", "")
            End If

        End If

        '*** Anzahl Datensätze für Blätterfunktion
        Dim sRecords As String = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesProductListPageSize)
        ' An empty page size means no paging. A numeric text is normalised by CInt, so "20.6"
        ' becomes "21", and text that cannot be converted also falls back to "0".
        If sRecords = "" Then
            sRecords = "0"
        Else
            Try
                sRecords = Sys.Tools.DataTypeFunctions.gsCStr(CInt(sRecords))
            Catch
                sRecords = "0"
            End Try
        End If

        Dim oRs As Sys.Data.Recordset = Nothing

        ' Einlesen des RS, Nur die benötigten Datensätze..
        Try
            ' Without paging, or when oItem.bDetailOnly is set, the full statement runs once and
            ' is written to the system event log.
            If sRecords = "0" Or oItem.bDetailOnly = True Then
                sCountSQL = Replace(sSQL, "$Select$", sFields)
                oItem.oClientInfo.LogSysEvent(sCountSQL)
                oRs = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oItem.oClientInfo, sCountSQL)
            Else
                ' A missing page number starts at page 1. The value is written back to oItem for
                ' the navigation output.
                If oItem.sPage = "" Then oItem.sPage = "1"
                ' The count query reuses the same template with Count(*) in place of the columns.
                ' Its ORDER BY is cut off (the search ignores case) because a plain aggregate has
                ' nothing to order.
                sCountSQL = Replace(sSQL, "$Select$", " Count(*) as Records ")
                If InStr(1, sCountSQL, "ORDER BY", 1) > 0 Then
                    sCountSQL = Left(sCountSQL, InStr(1, sCountSQL, "ORDER BY", 1) - 1)
                End If
                oRs = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oItem.oClientInfo, sCountSQL)

                ' The page count is (records - 1) \ pageSize + 1. For example, 45 records at 20
                ' per page give 44\20 + 1 = 3, and 40 records give 39\20 + 1 = 2. Zero records
                ' also give one page, since -1\20 truncates to 0.
                oItem.sPages = Sys.Tools.DataTypeFunctions.gsCStr(Sys.Tools.DataTypeFunctions.glCInt(oRs.Fields("Records").lValue - 1) \ Sys.Tools.DataTypeFunctions.glCInt(sRecords) + 1)

                sCountSQL = Replace(sSQL, "$Select$", sFields)
                ' The page is read with the same full column list. sCountSQL now holds the data
                ' statement, which the transfer step below reruns.
                oRs = Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oItem.oClientInfo, CInt(oItem.sPage), CInt(sRecords), sCountSQL)
            End If
        Catch ex As Exception
            '[2008-06-13] Beim Abbruch der Liste alten Inhalt zurückgeben
            Return sbProductList.sString
        End Try

        ' Leerer Datensatz (Bei Suche Meldung, dass keine Ergebnisse
        ' gefunden wurden...
        If oRs.EOF Then
            ' An empty result sets the page to "0" even when paging computed a page count.
            oItem.sPage = "0"
            ' Cross-selling lists stay empty when nothing is found. Other lists get three centred
            ' rows, and only the middle one carries the translated "no results" text, and only
            ' when a search was run.
            If lCrossSellingProduct = 0 Then
                sbProductList.bAppend("<TR width=""100%"">")
                sbProductList.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ align=""Center"" width=""100%"">")
                sbProductList.bAppend("&nbsp;")
                sbProductList.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf)
                sbProductList.bAppend("</TR>")

                sbProductList.bAppend("<TR width=""100%"">")
                sbProductList.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ align=""Center"" width=""100%"">")
                If oItem.sSearchProducts <> "" Then
                    sbProductList.bAppend(Sys.Main.Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, "Die Suche lieferte keine Ergebnisse.", oItem.sLanguage))
                End If
                sbProductList.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf)
                sbProductList.bAppend("</TR>")

                sbProductList.bAppend("<TR width=""100%"">")
                sbProductList.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ align=""Center"" width=""100%"">")
                sbProductList.bAppend("&nbsp;")
                sbProductList.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf)
                sbProductList.bAppend("</TR>")
            End If

        End If

        ' Only edition FIL refreshes product data before rendering, and only when the general
        ' property "ProductList" is nonzero.
        If Sys.Permissions.Editions.gbCheckDBEditions(oItem.oClientInfo, "FIL") = True Then
            ' On connected webshops the product data is transferred first
            If Sys.Main.GeneralProperties.glGetGeneralProperty(oItem.oClientInfo, "ProductList", 0, False, False) <> 0 Then
                ' Each product in the current result is handed to mbTransfer, which may refresh
                ' stock or product data. The same statement is then run again so the rows below
                ' reflect the refreshed data. The second run uses the same paging branch as the
                ' first.
                While Not oRs.EOF
                    mbTransfer(oItem, oRs.Fields("WebProductID").lValue)
                    oRs.MoveNext()
                End While
                oRs = Nothing
                If sRecords = "0" Or oItem.bDetailOnly = True Then
                    oRs = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oItem.oClientInfo, sCountSQL)
                Else
                    oRs = Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oItem.oClientInfo, CInt(oItem.sPage), CInt(sRecords), sCountSQL)
                End If
            End If
        End If

        ' Renders one template instance per row. Before that it looks up the list price, the
        ' alternate-currency price, the detail button and the availability text.
        While Not oRs.EOF
            ' HasVariants carries a variant ID or 0, and only "nonzero" counts.
            Dim bHasVariants As Boolean = Sys.Tools.BasicFunctions.IIf(oRs.Fields("HasVariants").lValue = 0, False, True)
            Dim bVariantPrices As Boolean = oRs.Fields("VariantPrices").lValue <> 0
            Dim sPrice As String = ""
            Dim sPriceAlternate As String = ""
            Dim sDetail As String = ""
            Dim sQuantityAvailable As String = ""
            Dim sPriceTextk As String = ""
            Dim sPriceUnit As String = ""

            ' Both price calls take the same arguments except the third, which asks for the
            ' alternate price. sSimplePrice is handed to both calls and then to the template
            ' renderer.
            sPrice = ASPWebShopProductDetail.sGetPrices(oItem, False, False, oRs.Fields("WebProductID").lValue, "", False, sSimplePrice)
            sPriceAlternate = ASPWebShopProductDetail.sGetPrices(oItem, False, True, oRs.Fields("WebProductID").lValue, "", False, sSimplePrice)
            sDetail = msGetDetail(oItem, oRs.Fields("WebProductID").sValue)
            ' Availability uses the sales unit and falls back to the base unit when the product
            ' has no sales unit. The Stock column is passed in, but msGetQuantityAvailable reads
            ' the stock again itself.
            sQuantityAvailable = msGetQuantityAvailable(oItem, oRs.Fields("WebProductID").lValue, oRs.Fields("Stock").cValue, oRs.Fields("StockNotification").cValue, Sys.Tools.BasicFunctions.IIf(oRs.Fields("SalesUnit").sValue = "", oRs.Fields("BaseUnit").sValue, oRs.Fields("SalesUnit").sValue), oRs.Fields("ProcurementTime").lValue, oRs.Fields("ERPAvailability").cValue, oRs.Fields("IsCombination").bValue)
            ' sPriceUnit and sPriceTextk stay empty here, so msGetProductInfoCache takes its
            ' branch without a unit and the detail price is the bare price text.
            sbProductList.bAppend(msGetProductInfoCache(oItem, oItem.sHTMLDetailProductListEntryCache, oRs.Fields("WebProductID").sValue, oRs.Fields("Name1").sValue, oRs.Fields("Name2").sValue, oRs.Fields("WebDescription").sValue, sPrice, sPriceUnit, sPriceTextk, oRs.Fields("Matchcode").sValue, sDetail, sQuantityAvailable, sPriceAlternate, oRs.Fields("Taxation").lValue, oRs.Fields("ManufacturerName").sValue, bHasVariants, bVariantPrices, sSimplePrice, oRs.Fields("ManufacturerNumber").sValue) & Sys.Tools.StringFunctions.vbCrLf)
            oRs.MoveNext()
        End While

        oRs = Nothing

        Return sbProductList.sString
    End Function

    ''' <summary>
    ''' Builds the outer list table: an optional navigation line on top, the product rows in a
    ''' centred 96% cell, a stretching filler row, an optional navigation line at the bottom, and
    ''' the footer. Product rows and footer come from oItem's cached markup when bSaveforCache is
    ''' set, and are otherwise generated.
    ''' </summary>
    Private Shared Function msGetProductList(ByVal oItem As ASPWebShopItem, ByVal bHotTopic As Boolean) As String
        Dim sAlign As String
        Dim sPos As String
        Dim sRecords As String
        Dim sbProductList As New Sys.Tools.FastString

        '*** Anzahl Datensätze für Blätterfunktion
        sRecords = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesProductListPageSize)
        ' Same page-size normalisation as in gsGetProducts. A result of "0" suppresses both
        ' navigation lines.
        If sRecords = "" Then
            sRecords = "0"
        Else
            Try
                sRecords = Sys.Tools.DataTypeFunctions.gsCStr(CInt(sRecords))
            Catch
                sRecords = "0"
            End Try
        End If

        '*** Welcher Bereich wird angezeigt
        sPos = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesProductListNavLine)

        sbProductList.bAppend("<TABLE valign=""TOP"" border=""" & oItem.sDebugBorder & """ width=""100%"" height=""100%"" CELLSPACING=""0"" CELLPADDING=""0"" >" & Sys.Tools.StringFunctions.vbCrLf)
        ' The top line is shown for navigation positions "1" and "3", and the bottom line for "2"
        ' and "3". Any other value shows neither.
        If sRecords <> "0" And (sPos = "1" Or sPos = "3") Then
            ' The navigation row is enclosed in oItem's comment markers for lists that are not
            ' detail-only, so both lines carry the same start and end markup.
            sbProductList.bAppend(oItem.wfCommentStartNotDetailOnly)

            '*** Alignment
            sAlign = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesProductListNavLineAlign)
            ' Alignment codes 1, 2 and 3 become left, right and center. Any other value, including
            ' empty, is inserted into the cell tag unchanged.
            Select Case sAlign
                Case "1"
                    sAlign = " align = ""left"" "
                Case "2"
                    sAlign = " align = ""right"" "
                Case "3"
                    sAlign = " align = ""center"" "
            End Select

            sbProductList.bAppend("<TR valign=""TOP"">" & Sys.Tools.StringFunctions.vbCrLf)

            sbProductList.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ width=""2%"">" & Sys.Tools.StringFunctions.vbCrLf)
            sbProductList.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf)

            sbProductList.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ width=""96%"" " & sAlign & ">" & Sys.Tools.StringFunctions.vbCrLf)

            '*** Navigationsbuttons mit Tabelle
            sbProductList.bAppend("<TABLE border=""" & oItem.sDebugBorder & """ CELLSPACING=""0"" CELLPADDING=""0"" >" & Sys.Tools.StringFunctions.vbCrLf)
            sbProductList.bAppend("<TR>" & Sys.Tools.StringFunctions.vbCrLf)
            'First
            sbProductList.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ >" & Sys.Tools.StringFunctions.vbCrLf)
            ' Each button gets its image type, its fallback text property and the matching
            ' navigation value from oItem (first, previous, next, last). The page text in the
            ' middle uses oItem's page and page-count values.
            sbProductList.bAppend(msGetNavButton(oItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeMoveFirstButton, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextMoveFirstButton, oItem.wfCacheNavFirst, bHotTopic) & "&nbsp;")
            sbProductList.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf)
            'Prev
            sbProductList.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ >" & Sys.Tools.StringFunctions.vbCrLf)
            sbProductList.bAppend(msGetNavButton(oItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeMovePreviousButton, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextMovePreviousButton, oItem.wfCacheNavPrevious, bHotTopic) & "&nbsp;")
            sbProductList.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf)
            'Page
            sbProductList.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ >" & Sys.Tools.StringFunctions.vbCrLf)
            sbProductList.bAppend("<NOBR>")
            sbProductList.bAppend(Sys.Main.Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, "Seite", oItem.sLanguage) & "&nbsp;")
            sbProductList.bAppend(oItem.wfCacheNavPage & "&nbsp;")
            sbProductList.bAppend(Sys.Main.Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, "von", oItem.sLanguage) & "&nbsp;")
            sbProductList.bAppend(oItem.wfCacheNavPages & "&nbsp;")
            sbProductList.bAppend("</NOBR>")
            sbProductList.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf)
            'Next
            sbProductList.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ >" & Sys.Tools.StringFunctions.vbCrLf)
            sbProductList.bAppend(msGetNavButton(oItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeMoveNextButton, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextMoveNextButton, oItem.wfCacheNavNext, bHotTopic) & "&nbsp;")
            sbProductList.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf)
            'Last
            sbProductList.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ >" & Sys.Tools.StringFunctions.vbCrLf)
            sbProductList.bAppend(msGetNavButton(oItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeMoveLastButton, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextMoveLastButton, oItem.wfCacheNavLast, bHotTopic) & "&nbsp;")
            sbProductList.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf)
            sbProductList.bAppend("</TR>" & Sys.Tools.StringFunctions.vbCrLf)
            sbProductList.bAppend("</TABLE>" & Sys.Tools.StringFunctions.vbCrLf)

            sbProductList.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf)
            sbProductList.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ width=""2%"">" & Sys.Tools.StringFunctions.vbCrLf)
            sbProductList.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf)
            sbProductList.bAppend("</TR>" & Sys.Tools.StringFunctions.vbCrLf)
            sbProductList.bAppend(oItem.wfCommentEndNotDetailOnly)
        End If

        sbProductList.bAppend("<TR valign=""TOP"">" & Sys.Tools.StringFunctions.vbCrLf)
        sbProductList.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ width=""2%"">" & Sys.Tools.StringFunctions.vbCrLf)
        sbProductList.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf)
        sbProductList.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ width=""96%"">" & Sys.Tools.StringFunctions.vbCrLf)
        '*** Artikel
        'Füllt die Tabelle
        sbProductList.bAppend("<TABLE  border=""" & oItem.sDebugBorder & """  width=""100%"" CELLSPACING=""0"" CELLPADDING=""0"">" & Sys.Tools.StringFunctions.vbCrLf)
        'SaveFromCache?
        If oItem.bSaveforCache Then
            ' In cache mode the product rows are taken from oItem.wfCacheProductList and no
            ' database query runs.
            sbProductList.bAppend(oItem.wfCacheProductList)
        Else
            ' Ordinary list: cross-selling 0, so the list mode -1 is never checked in
            ' gsGetProducts.
            sbProductList.bAppend(gsGetProducts(oItem, bHotTopic, 0, -1) & Sys.Tools.StringFunctions.vbCrLf)
        End If
        sbProductList.bAppend("</TABLE>" & Sys.Tools.StringFunctions.vbCrLf)

        sbProductList.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf)
        sbProductList.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ width=""2%"">" & Sys.Tools.StringFunctions.vbCrLf)
        sbProductList.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf)
        sbProductList.bAppend("</TR>" & Sys.Tools.StringFunctions.vbCrLf)

        '*** Leerzeile einfügen
        sbProductList.bAppend("<TR> " & Sys.Tools.StringFunctions.vbCrLf)
        ' The filler row spans all three columns and takes the remaining height, which pushes the
        ' bottom navigation and footer down.
        sbProductList.bAppend("<TD colspan=""3"" height=""100%"">" & Sys.Tools.StringFunctions.vbCrLf)
        sbProductList.bAppend("&nbsp;")
        sbProductList.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf)
        sbProductList.bAppend("</TR>" & Sys.Tools.StringFunctions.vbCrLf)

        ' The bottom navigation repeats the top markup exactly. A change to one line has to be
        ' made in both.
        If sRecords <> "0" And (sPos = "2" Or sPos = "3") Then
            sbProductList.bAppend(oItem.wfCommentStartNotDetailOnly)

            '*** Alignment
            sAlign = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesProductListNavLineAlign)
            Select Case sAlign
                Case "1"
                    sAlign = " align = ""left"" "
                Case "2"
                    sAlign = " align = ""right"" "
                Case "3"
                    sAlign = " align = ""center"" "
            End Select

            sbProductList.bAppend("<TR>" & Sys.Tools.StringFunctions.vbCrLf)
            sbProductList.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ width=""2%"">" & Sys.Tools.StringFunctions.vbCrLf)
            sbProductList.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf)
            sbProductList.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ width=""96%"" " & sAlign & ">" & Sys.Tools.StringFunctions.vbCrLf)

            '*** Navigationsbuttons mit Tabelle
            sbProductList.bAppend("<TABLE border=""" & oItem.sDebugBorder & """ CELLSPACING=""0"" CELLPADDING=""0"" >" & Sys.Tools.StringFunctions.vbCrLf)
            sbProductList.bAppend("<TR>" & Sys.Tools.StringFunctions.vbCrLf)
            'First
            sbProductList.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ >" & Sys.Tools.StringFunctions.vbCrLf)
            sbProductList.bAppend(msGetNavButton(oItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeMoveFirstButton, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextMoveFirstButton, oItem.wfCacheNavFirst, bHotTopic) & "&nbsp;")
            sbProductList.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf)
            'Prev
            sbProductList.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ >" & Sys.Tools.StringFunctions.vbCrLf)
            sbProductList.bAppend(msGetNavButton(oItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeMovePreviousButton, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextMovePreviousButton, oItem.wfCacheNavPrevious, bHotTopic) & "&nbsp;")
            sbProductList.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf)
            'Page
            sbProductList.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ >" & Sys.Tools.StringFunctions.vbCrLf)
            sbProductList.bAppend("<NOBR>")
            sbProductList.bAppend(Sys.Main.Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, "Seite", oItem.sLanguage) & "&nbsp;")
            sbProductList.bAppend(oItem.wfCacheNavPage & "&nbsp;")
            sbProductList.bAppend(Sys.Main.Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, "von", oItem.sLanguage) & "&nbsp;")
            sbProductList.bAppend(oItem.wfCacheNavPages & "&nbsp;")
            sbProductList.bAppend("</NOBR>")
            sbProductList.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf)
            'Next
            sbProductList.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ >" & Sys.Tools.StringFunctions.vbCrLf)
            sbProductList.bAppend(msGetNavButton(oItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeMoveNextButton, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextMoveNextButton, oItem.wfCacheNavNext, bHotTopic) & "&nbsp;")
            sbProductList.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf)
            'Last
            sbProductList.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ >" & Sys.Tools.StringFunctions.vbCrLf)
            sbProductList.bAppend(msGetNavButton(oItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeMoveLastButton, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextMoveLastButton, oItem.wfCacheNavLast, bHotTopic) & "&nbsp;")
            sbProductList.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf)
            sbProductList.bAppend("</TR>" & Sys.Tools.StringFunctions.vbCrLf)
            sbProductList.bAppend("</TABLE>" & Sys.Tools.StringFunctions.vbCrLf)

            sbProductList.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf)
            sbProductList.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ width=""2%"">" & Sys.Tools.StringFunctions.vbCrLf)
            sbProductList.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf)
            sbProductList.bAppend("</TR>" & Sys.Tools.StringFunctions.vbCrLf)
            sbProductList.bAppend(oItem.wfCommentEndNotDetailOnly)
        End If
        sbProductList.bAppend("<TR>" & Sys.Tools.StringFunctions.vbCrLf)
        sbProductList.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ colspan=""3"">" & Sys.Tools.StringFunctions.vbCrLf)
        ' The footer follows the same cache switch as the product rows.
        If oItem.bSaveforCache Then
            sbProductList.bAppend(oItem.wfCacheFooter)
        Else
            sbProductList.bAppend(ASPWebShopFooter.gsGetFooter(oItem))
        End If
        sbProductList.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf)
        sbProductList.bAppend("</TR>" & Sys.Tools.StringFunctions.vbCrLf)

        sbProductList.bAppend("</TABLE>" & Sys.Tools.StringFunctions.vbCrLf)

        Return sbProductList.sString
    End Function

    ''' <summary>
    ''' Builds the add-to-basket control. When the basket image info has an image source, it is an
    ''' image input. Otherwise it is a submit button whose label comes from a shop property,
    ''' defaulting to "(Text)", converted by gsConvertInputValue. Both are named wfShoppingCartAdd.
    ''' </summary>
    Private Shared Function msGetBasket(ByVal oItem As ASPWebShopItem) As String
        Dim sButton As String
        Dim sResult As String
        Dim sPic As String
        Dim sPicBasket As String
        Dim sBasketAdd As String

        sPic = oItem.oImageRef.gsGetImageInfo(oItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeBasketProductList)
        ' The image info is split on ";" and the first part is the image source. Reading the
        ' second part requires the info text to contain at least one semicolon.
        sResult = Sys.Tools.StringFunctions.Split(sPic, ";")(0)
        sPicBasket = Sys.Tools.StringFunctions.Split(sPic, ";")(1)

        If sResult <> "" Then
            sButton = "<INPUT type=""Image"" Name=""$1$"" Src=""$2$""></INPUT>"

            sButton = Replace(sButton, "$1$", oItem.wfShoppingCartAdd)
            sButton = Replace(sButton, "$2$", sResult)
        Else
            sBasketAdd = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextBasketProductList)
            If sBasketAdd = "" Then sBasketAdd = "(Text)"
            sBasketAdd = oItem.gsConvertInputValue(sBasketAdd)
            sButton = "<INPUT type=""Submit"" Name=""$1$"" value=""$2$"" $3$ ></INPUT>"
            sButton = Replace(sButton, "$1$", oItem.wfShoppingCartAdd)
            sButton = Replace(sButton, "$2$", sBasketAdd)
            sButton = Replace(sButton, "$3$", ASPWebShopLink.gsGetButtonStyle(oItem, oItem.wfShoppingCartAdd))
        End If

        Return sButton
    End Function

    ''' <summary>
    ''' Builds the detail button for one product. Its name is wfProductDetail followed by the
    ''' product ID, so the posted name identifies which product's detail was requested. An image
    ''' input is used when an image is configured, and otherwise a submit button labelled from the
    ''' property, defaulting to "Detail".
    ''' </summary>
    Private Shared Function msGetDetail(ByVal oItem As ASPWebShopItem, ByVal sProductID As String) As String
        Dim sButton As String
        Dim sResult As String
        Dim sPic As String
        Dim sPicBasket As String
        Dim sDetail As String

        sPic = oItem.oImageRef.gsGetImageInfo(oItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeDetail)
        sResult = Sys.Tools.StringFunctions.Split(sPic, ";")(0)
        sPicBasket = Sys.Tools.StringFunctions.Split(sPic, ";")(1)

        If sResult <> "" Then
            sButton = "<INPUT type=""Image"" Name=""$1$"" Src=""$2$""></INPUT>"
            sButton = Replace(sButton, "$1$", oItem.wfProductDetail & sProductID)
            sButton = Replace(sButton, "$2$", sResult)
        Else
            sDetail = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextDetail)
            If sDetail = "" Then sDetail = "Detail"
            sButton = "<INPUT type=""Submit"" Name=""$1$"" value=""$2$"" $3$ ></INPUT>"
            sButton = Replace(sButton, "$1$", oItem.wfProductDetail & sProductID)
            sButton = Replace(sButton, "$2$", sDetail)
            sButton = Replace(sButton, "$3$", ASPWebShopLink.gsGetButtonStyle(oItem, oItem.wfProductDetail))
        End If

        Return sButton
    End Function

    ''' <summary>
    ''' Thin wrapper that links sDesc to the product-detail action for the current group and
    ''' language. sExternalDesc is passed on to gsGetLink as its last argument.
    ''' </summary>
    Private Shared Function msGetLinkDetail(ByVal oItem As ASPWebShopItem, ByVal sProductID As String, ByVal sDesc As String, ByVal sClass As String, ByVal sExternalDesc As String) As String
        Dim sLink As String

        sLink = ASPWebShopLink.gsGetLink(oItem, sDesc, sProductID, oItem.sGroup, oItem.sLanguage, ASPWebShopEnum.wfEnumActionType.wfActionProductDetails, sClass, sExternalDesc)

        Return sLink
    End Function

    ''' <summary>
    ''' Returns the availability markup for one product, wrapped in NOBR. It first determines an
    ''' available quantity from one of several sources, then renders it in the configured mode: as a
    ''' quantity with unit, as a classic image or text, or as a procurement-time text.
    ''' </summary>
    Private Shared Function msGetQuantityAvailable(ByVal oItem As ASPWebShopItem,
                                                   ByVal lProductID As Integer,
                                                   ByVal cStock As Decimal,
                                                   ByVal cStockNotification As Decimal,
                                                   ByVal sSalesUnit As String,
                                                   ByVal lProcurementTime As Integer,
                                                   ByVal cERPAvailability As Decimal,
                                                   ByVal bIsCombination As Boolean) As String
        Dim curQuantityAvailable As Decimal
        Dim cQuantityInSWE As Decimal
        Dim enQuantityAvailableMode As ASPWebShopEnum.wfEnumQuantityAvailableMode
        Dim sQuantityAvailable As New Sys.Tools.FastString
        Dim sImage As String
        Dim sPlanningsTyp As String = ""
        Dim sPlanningsTypStatement As String = ""
        Dim sFormattedUnit As String = ""
        Dim sQuantityAvailableMode As String = ""
        Dim sLabelTextQuantityAvailableWithProcurementTimeQuantity As String = ""

        ' The cStock argument is overwritten with a fresh stock lookup for division 0 in the sales
        ' unit, so the value passed by the caller is not used.
        cStock = StockProductInfo.gcGetProductStock(oItem.oClientInfo, lProductID, 0, sSalesUnit)

        ' Any value of this property other than "-1" selects plain stock. Combination products
        ' then use the combination stock instead.
        Dim bUseStockFromWebshop As Boolean = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopUseStockFromWebshopUser) <> "-1"
        If bUseStockFromWebshop Then
            curQuantityAvailable = If(bIsCombination, BusinessTasks.Base.General.ProductCombination.glProductCombinationStock(oItem.oClientInfo, lProductID, 0), cStock)
        Else
            ' With the property at "-1": edition FIL uses the ERP availability delivered with the
            ' row, combination products ask the combination calculation with both planning
            ' settings, and all other products subtract planned quantities from stock.
            If Sys.Permissions.Editions.gbCheckDBEditions(oItem.oClientInfo, "FIL") Then
                ' In connected WebShop
                curQuantityAvailable = cERPAvailability
            Else
                If bIsCombination Then
                    curQuantityAvailable = BusinessTasks.Base.General.ProductCombination.glProductCombinationAvailable(oItem.oClientInfo, lProductID,
                                                          oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesQuantityAvailableWithProcurementTimePlanningType),
                                                          oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesQuantityAvailableWithProcurementTimeLocationWithProcurementTime))
                Else
                    ' Setting for planning type 1: "" ignores it, "*" counts all entries, and a
                    ' number N counts entries due before today + N days. For example, "14" gives
                    ' "(planningtype=1 and DeliveryDate < today+14)". A value other than "", "*"
                    ' or a number makes CDbl throw.
                    sPlanningsTyp = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesQuantityAvailableWithProcurementTimePlanningType)
                    Select Case sPlanningsTyp
                        Case ""
                        Case "*"
                            sPlanningsTypStatement = "(planningtype=1)"
                        Case Else
                            sPlanningsTypStatement = "(planningtype=1"
                            sPlanningsTypStatement &= " and DeliveryDate < " & Sys.Data.DataTools.gsDate2Sql(Sys.Tools.DataTypeFunctions.DateAdd("d", CDbl(sPlanningsTyp), System.DateTime.Today)) & ")"
                    End Select

                    ' The same rule applies to planning type 0. The two parts are joined with OR,
                    ' so one or both planning types contribute to the sum.
                    sPlanningsTyp = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesQuantityAvailableWithProcurementTimeLocationWithProcurementTime)
                    Select Case sPlanningsTyp
                        Case ""
                        Case "*"
                            If sPlanningsTypStatement <> "" Then
                                sPlanningsTypStatement &= " OR "
                            End If
                            sPlanningsTypStatement &= "(planningtype=0)"

                        Case Else
                            If sPlanningsTypStatement <> "" Then
                                sPlanningsTypStatement &= " OR "
                            End If
                            sPlanningsTypStatement &= "(planningtype=0"
                            sPlanningsTypStatement &= " and DeliveryDate < " & Sys.Data.DataTools.gsDate2Sql(Sys.Tools.DataTypeFunctions.DateAdd("d", CDbl(sPlanningsTyp), System.DateTime.Today)) & ")"
                    End Select
                    ' With no planning setting active, stock is used unchanged. Otherwise the sum
                    ' of matching planned quantities for this product is subtracted. For example,
                    ' stock 50 minus planned 30 gives 20 available, and an empty sum defaults to
                    ' "0".
                    If sPlanningsTypStatement <> "" Then
                        sPlanningsTypStatement = "(" & sPlanningsTypStatement & ") AND ProductID=" & lProductID
                        curQuantityAvailable = DataMethods.gcGetDBValue(oItem.oClientInfo, "sum(Quantity)", "tdProductPlanning", sPlanningsTypStatement, "0")
                        curQuantityAvailable = cStock - curQuantityAvailable
                    Else
                        curQuantityAvailable = cStock
                    End If
                End If
            End If
        End If

        sQuantityAvailableMode = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextQuantityAvailableMode)

        ' An empty mode property means quantity mode. Otherwise the property is converted with
        ' CInt and matched against the mode enumeration.
        If sQuantityAvailableMode = "" Then
            enQuantityAvailableMode = ASPWebShopEnum.wfEnumQuantityAvailableMode.wfQuantityAvailableQuantity
        Else
            enQuantityAvailableMode = CInt(sQuantityAvailableMode)
        End If

        sQuantityAvailable.bAppend("<NOBR>")
        Select Case enQuantityAvailableMode
            Case ASPWebShopEnum.wfEnumQuantityAvailableMode.wfQuantityAvailableQuantity

                ' When the quantity cannot be converted to the sales unit, the whole result is an
                ' empty string without NOBR tags.
                If BusinessTasks.Base.ProductUnits.ProductUnit.gbConvertToTargetUnit(oItem.oClientInfo, curQuantityAvailable, sSalesUnit, lProductID, cQuantityInSWE) = False Then
                    Return ""
                End If

                sFormattedUnit = BusinessTasks.Base.ProductUnits.ProductUnit.gsFormatUnit(oItem.oClientInfo, lProductID, sSalesUnit, cQuantityInSWE)
                sQuantityAvailable.bAppend(sFormattedUnit & "&nbsp;" & Sys.Main.Dictionary.gsTranslateUserLanguage(oItem.oClientInfo, sSalesUnit, oItem.sLanguage))
            Case ASPWebShopEnum.wfEnumQuantityAvailableMode.wfQuantityAvailableClassic

                ' Cases are checked in order against the notification threshold. With threshold 5,
                ' a quantity of 0 shows the "none" image, 3 shows the notification image and 8
                ' shows the available image.
                Select Case curQuantityAvailable
                    Case Is <= 0
                        sImage = ""
                        ' Only products without a notification threshold try the special "none, no
                        ' notification" image first. If that yields nothing, the ordinary "none"
                        ' image or text is used.
                        If cStockNotification = 0 Then
                            sImage = msGetImage(oItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeAvailableQuantityNoNotification, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextAvailableQuantityNoNotification)
                        End If

                        If sImage = "" Then
                            sImage = msGetImage(oItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeAvailableQuantityNo, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextAvailableQuantityNo)
                        End If

                        sQuantityAvailable.bAppend(sImage)
                    Case Is <= cStockNotification
                        sQuantityAvailable.bAppend(msGetImage(oItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeAvailableQuantityNotification, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextAvailableQuantityNotification))
                    Case Is > cStockNotification
                        sQuantityAvailable.bAppend(msGetImage(oItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeAvailableQuantity, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextAvailableQuantity))
                End Select
            ' A positive quantity picks the "available" label and anything else the "not
            ' available" label. "$1$" in the label is replaced by the procurement time, so "in $1$
            ' days" with 10 becomes "in 10 days".
            Case ASPWebShopEnum.wfEnumQuantityAvailableMode.wfQuantityAvailableWithProcurementTimeQuantity
                If curQuantityAvailable > 0 Then
                    sLabelTextQuantityAvailableWithProcurementTimeQuantity = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextAvailableWithProcurementTimeQuantity)
                Else
                    sLabelTextQuantityAvailableWithProcurementTimeQuantity = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesTextAvailableWithProcurementTimeNoQuantity)
                End If

                sLabelTextQuantityAvailableWithProcurementTimeQuantity = Replace(sLabelTextQuantityAvailableWithProcurementTimeQuantity, "$1$", Sys.Tools.DataTypeFunctions.gsCStr(lProcurementTime))
                sQuantityAvailable.bAppend(sLabelTextQuantityAvailableWithProcurementTimeQuantity)
        End Select

        sQuantityAvailable.bAppend("</NOBR>")
        Return sQuantityAvailable.sString
    End Function

    ''' <summary>
    ''' Returns the configured image markup for the image type, or the text property when no image
    ''' exists. The result is returned through the function name.
    ''' </summary>
    Private Shared Function msGetImage(ByVal oItem As ASPWebShopItem, ByVal lImage As ASPWebShopEnum.wfEnumImageType, ByVal lProp As ASPWebShopEnum.wfEnumShopProperties) As String
        msGetImage = oItem.oImageRef.gsGetImage(oItem, lImage)
        If msGetImage = "" Then
            msGetImage = oItem.oProp.gsGetProperty(oItem, lProp)
        End If
    End Function

    Private Shared Function msGetProductInfo(ByVal oItem As ASPWebShopItem, ByVal colContent As Sys.Tools.Collection, ByVal lWidth As Integer) As String
        Dim sb As New Sys.Tools.FastString
        Dim oRs As Sys.Data.Recordset
        Dim sContent As String
        '*** Preistext
        Dim sPriceText() As String = {"je"}
        Dim bSWE As Boolean
        Dim lLastRow As Integer
        Dim lCellID As Integer = 1
        Dim oShopConfigInfo As ASPShopConfigInfo
        '*** Spaltentabellen  (Produktname, Bild, Farbe)
        Sys.Main.Dictionary.gbTranslateUserLanguageArray(oItem.oClientInfo, sPriceText, oItem.sLanguage)

        bSWE = False

        For Each oShopConfigInfo In colContent
            ' A cell marked as starting a new row opens a TR carrying the row's tag attributes and
            ' resets the cell counter used for the separator's colspan.
            If oShopConfigInfo.bNewRow Then
                ' lLastRow is 0 only before the first row, so the first row gets no closing tag.
                ' This assumes that configured row numbers are nonzero.
                If lLastRow <> 0 Then
                    sb.bAppend("</TR>")
                End If
                sb.bAppend("<TR width=""100%"" " & oShopConfigInfo.sTagRow & ">")
                bSWE = False
                lCellID = 1
                lLastRow = oShopConfigInfo.lRow
            Else
                lLastRow = oShopConfigInfo.lRow
            End If

            sContent = oShopConfigInfo.sContent

            '*** Select der arttribute als TextShop Attributes
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductNumber & "$") > 0 Then
                ' Enum values concatenate as their numbers, so each field marker looks like "$n$"
                ' and becomes "@n@". The check before each Replace only skips work, since Replace
                ' without a match changes nothing.
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductNumber & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductNumber & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductName1 & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductName1 & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductName1 & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductName2 & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductName2 & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductName2 & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextManufacturerNumber & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextManufacturerNumber & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextManufacturerNumber & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductSearch & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductSearch & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductSearch & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextImage & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextImage & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextImage & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextImageDetail & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextImageDetail & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextImageDetail & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductNameDetail & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductNameDetail & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductNameDetail & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductNameDetailLink & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductNameDetailLink & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductNameDetailLink & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductPrice & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductPrice & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductPrice & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductSimplePrice & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductSimplePrice & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductSimplePrice & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductPriceDetail & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductPriceDetail & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductPriceDetail & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextPricesDetail & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextPricesDetail & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextPricesDetail & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductPriceSWE & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductPriceSWE & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductPriceSWE & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductPriceAlternateCurrency & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductPriceAlternateCurrency & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductPriceAlternateCurrency & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextBasket & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextBasket & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextBasket & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextPurchaseInfo & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextPurchaseInfo & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextPurchaseInfo & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductDetail & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductDetail & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductDetail & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextQuantityAvailable & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextQuantityAvailable & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextQuantityAvailable & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextQuantityAvailableDetail & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextQuantityAvailableDetail & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextQuantityAvailableDetail & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextDescriptionLong & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextDescriptionLong & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextDescriptionLong & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextTaxClass & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextTaxClass & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextTaxClass & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextManufacturer & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextManufacturer & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextManufacturer & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextVariants & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextVariants & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextVariants & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextVariantDetail & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextVariantDetail & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextVariantDetail & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextScaledPrices & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextScaledPrices & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextScaledPrices & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextScaledPricesAdmin & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextScaledPricesAdmin & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextScaledPricesAdmin & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextScaledPricesSWE & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextScaledPricesSWE & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextScaledPricesSWE & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextScaledPricesAdminSWE & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextScaledPricesAdminSWE & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextScaledPricesAdminSWE & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextDimension & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextDimension & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextDimension & "@")
            End If
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextAdditionalInfo & "$") > 0 Then
                sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextAdditionalInfo & "$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextAdditionalInfo & "@")
            End If
            ' Attribute markers have the form "$n:Name:$". For each attribute name that targets
            ' entity 2000, the matching marker becomes "@n:Name:@". This needs one database query
            ' for every cell that contains an attribute marker.
            If InStr(1, sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextAttribute & ":") > 0 Then
                oRs = Sys.Data.DataMethods.grsGetDBRecordset(oItem.oClientInfo, "a.AttributeName", "tdAttributes as a inner join tdAttributeTargets as at on a.AttributeName=at.AttributeName", "AttributeEntity=2000")
                While Not oRs.EOF
                    sContent = Replace(sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextAttribute & ":" & oRs.Fields("AttributeName").sValue & ":$", "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextAttribute & ":" & oRs.Fields("AttributeName").sValue & ":@")
                    oRs.MoveNext()
                End While
            End If

            ' Every cell uses the product-list style plus the column's configured tag attributes.
            sb.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ " & oShopConfigInfo.sTagColumn & " >")
            sb.bAppend(sContent)
            sb.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf)
            ' The counter ends at cells-in-last-row + 1. For example, 4 cells give a separator
            ' colspan of 5.
            lCellID = lCellID + 1
            bSWE = False
        Next

        ' The last open row is closed here, even when the loop emitted no row.
        sb.bAppend("</TR>")

        '*** Trennlinie nach Produkt
        If oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesProductListSeparatorLine) = "-1" Then
            ' The separator row only appears when the property is "-1", and spans the counted
            ' columns of the last row.
            sb.bAppend("<TR width=""100%"">")
            sb.bAppend("<TD colspan = """ & lCellID & """ Class=""" & oItem.wfStyleDetailProductList & """>")
            sb.bAppend("&nbsp;")
            sb.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf)
            sb.bAppend("</TR>")
        End If

        Return sb.sString
    End Function

    Private Shared Function msGetProductInfoCache(ByVal oItem As ASPWebShopItem, ByVal sHTML As String, ByVal sProductID As String, ByVal sName1 As String, ByVal sName2 As String, ByVal sWebDescription As String, ByVal sPrice As String,
ByVal sPriceUnit As String, ByVal sUnit As String, ByVal sMatchcode As String, ByVal sDetail As String, ByVal sQuantityAvailable As String, ByVal sPriceAlternate As String, ByVal lTaxation As Integer, ByVal sManufacturer As String,
                                                  ByVal bHasVariants As Boolean, ByVal bVariantPrices As Boolean, ByVal sSimplePrice As String, ByVal sManufacturerNumber As String) As String
        Dim sb As Sys.Tools.FastString
        Dim oRs As Sys.Data.Recordset
        Dim sRowTags As String
        Dim sColumnTags As String
        Dim oField As Sys.Data.Field
        Dim sBasket As String
        Dim sName As String
        Dim sLinkSearchEngine As String
        Dim sProductID2 As String
        '*** Preistext
        Dim sPriceText() As String = {"je"}
        Dim sPriceText2 As String = ""
        Dim sDassePriceText As String = ""
        Dim sVariantComboField As String = ""


        '*** Preistext
        Sys.Main.Dictionary.gbTranslateUserLanguageArray(oItem.oClientInfo, sPriceText, oItem.sLanguage)

        ' Without a price unit both price texts are the bare prices. With one, "je" (translated)
        ' and the unit are appended. For example, "9.90", unit "100" and "pcs" give "9.90 je 100
        ' pcs".
        If sPriceUnit = "" Then
            sDassePriceText = sPrice
            sPriceText2 = sPriceAlternate
        Else
            sDassePriceText = sPrice & " " & sPriceText(0) & " " & sPriceUnit & " " & sUnit
            sPriceText2 = sPriceAlternate & " " & sPriceText(0) & " " & sPriceUnit & " " & sUnit
        End If

        ' The display name is chosen by oItem.gsProductName from the web description, both names
        ' and the matchcode. The same name goes into the hidden field, the links and the bold SMS
        ' name.
        sName = oItem.gsProductName(sWebDescription, sName1, sName2, sMatchcode)
        sLinkSearchEngine = oItem.gsGetLinkSearchEngine(ASPWebShopEnum.wfEnumActionType.wfActionProductDetails, sProductID)
        sb = New Sys.Tools.FastString
        sb.bAppend("<TABLE  border=""" & oItem.sDebugBorder & """  width=""100%"" CELLSPACING=""0"" CELLPADDING=""0"">" & Sys.Tools.StringFunctions.vbCrLf)
        sb.bAppend("<TR>")
        sb.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ width=""10%"" nobreak >")
        ' The quantity field's name ends with oItem.wfCacheProductID. The basket step later
        ' replaces that with the real product ID, so every product on the page posts its own
        ' quantity field, starting at 0.
        sb.bAppend("<INPUT size=""5"" name=""" + oItem.wfProductID + oItem.wfCacheProductID & """ Value=""0"" >")

        ' The hidden field carries the encoded product name under the same per-product suffix.
        sb.bAppend("<INPUT TYPE=""HIDDEN"" name=""HIDDEN" & oItem.wfCacheProductID & """ Value=""" & oItem.gsConvertInputValue(sName) & """ >")


        sb.bAppend("&nbsp;")
        sb.bAppend(sLinkSearchEngine)
        sb.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf)
        sb.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ width=""90%"">")
        ' @Content@ is the slot that the basket and purchase-info markers fill with the
        ' add-to-basket button.
        sb.bAppend("@Content@" & Sys.Tools.StringFunctions.vbCrLf)
        sb.bAppend("</TD>" & Sys.Tools.StringFunctions.vbCrLf)
        sb.bAppend("</TR>" & Sys.Tools.StringFunctions.vbCrLf)
        sb.bAppend("</TABLE>" & Sys.Tools.StringFunctions.vbCrLf)

        'Änderung zur Beseitigung eines DB-Selects
        If bHasVariants Then
            ' For products with variants, the quantity/button table is only kept when the template
            ' also shows a variant choice next to the basket or purchase info. If it is not kept,
            ' sVariantComboField stays empty, and replacing @Content@ in an empty string makes the
            ' basket marker render as nothing.
            If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextBasket & "@", CompareMethod.Text) > 0 And InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextVariants & "@", CompareMethod.Text) > 0 Then
                sVariantComboField = sb.sString
            End If
            ' Purchase info combined with either variant marker also keeps the table.
            If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextPurchaseInfo & "@", CompareMethod.Text) > 0 And (InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextVariants & "@", CompareMethod.Text) > 0 Or InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextVariantDetail & "@", CompareMethod.Text) > 0) Then
                sVariantComboField = sb.sString
            End If
            ' Products without variant prices also keep the table when the basket appears together
            ' with either the combo or the variant-detail marker.
            If Not bVariantPrices Then
                If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextBasket & "@", CompareMethod.Text) > 0 And (InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextVariants & "@", CompareMethod.Text) > 0 Or InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextVariantDetail & "@", CompareMethod.Text) > 0) Then
                    sVariantComboField = sb.sString
                End If
            End If
        Else
            ' Products without variants always get the quantity/button table.
            sVariantComboField = sb.sString
        End If

        '*** HTML erstellen
        If InStr(1, sHTML, "$SysEvent:", 1) > 0 Then
            ' When the template contains "$SysEvent:" (case ignored), it is passed to event
            ' handlers through oItem.sHTMLTransfer. The possibly changed text is read back, and
            ' the field is cleared so later products start empty.
            oItem.sHTMLTransfer = sHTML
            Sys.Main.SysEvents.gbRaiseBeforeEventObject(oItem.oClientInfo, "Webshop", "List", sProductID, oItem)
            sHTML = oItem.sHTMLTransfer
            oItem.sHTMLTransfer = ""
        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductNumber & "@", CompareMethod.Text) > 0 Then
            ' The product number is not among the list columns, so each product with this marker
            ' costs one extra database lookup. The search-link marker does the same.
            sProductID2 = Sys.Data.DataMethods.gsGetDBValue(oItem.oClientInfo, "ProductNumber", "tdProducts", "ProductID=" & sProductID)
            sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductNumber & "@", sProductID2)
        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductName1 & "@", CompareMethod.Text) > 0 Then
            sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductName1 & "@", sName1)
        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductName2 & "@", CompareMethod.Text) > 0 Then
            sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductName2 & "@", sName2)
        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextManufacturerNumber & "@", CompareMethod.Text) > 0 Then
            sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextManufacturerNumber & "@", sManufacturerNumber)
        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductSearch & "@", CompareMethod.Text) > 0 Then
            ' The product-number link text points to the product-detail action, and the display
            ' name is its last argument.
            sProductID2 = Sys.Data.DataMethods.gsGetDBValue(oItem.oClientInfo, "ProductNumber", "tdProducts", "ProductID=" & sProductID)
            sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductSearch & "@", msGetLinkDetail(oItem, sProductID, sProductID2, oItem.wfStyleDetailProductListFont, sName))
        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextImage & "@", CompareMethod.Text) > 0 Then
            sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextImage & "@", msGetImages(oItem, sProductID))
        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextImageDetail & "@", CompareMethod.Text) > 0 Then
            sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextImageDetail & "@", msGetImagesDetail(oItem, sProductID, sName))
        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductNameDetail & "@", CompareMethod.Text) > 0 Then
            ' Only the SMS shop shows the plain name in bold.
            If oItem.sModulation = oItem.wfModulationSMSShop Then
                sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductNameDetail & "@", "<B>" & sName & "</B>")
            Else
                sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductNameDetail & "@", sName)
            End If

        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductNameDetailLink & "@", CompareMethod.Text) > 0 Then
            sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductNameDetailLink & "@", msGetLinkDetail(oItem, sProductID, sName, oItem.wfStyleDetailProductListFont, sName))
        End If

        ' The internal-group marker is filled with the input-encoded display name.
        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextGroupIntern & "@", CompareMethod.Text) > 0 Then
            sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextGroupIntern & "@", oItem.gsConvertInputValue(sName))
        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductPrice & "@", CompareMethod.Text) > 0 Then
            sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductPrice & "@", sPrice)
        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductSimplePrice & "@", CompareMethod.Text) > 0 Then
            sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductSimplePrice & "@", sSimplePrice)
        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductPriceDetail & "@", CompareMethod.Text) > 0 Then
            ' Products with variant prices leave the detail price, the alternate-currency price,
            ' the detail availability and the variant detail blank, because these depend on the
            ' chosen variant. The SWE price marker is always filled.
            If bVariantPrices Then
                sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductPriceDetail & "@", "")
            Else
                sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductPriceDetail & "@", sDassePriceText)
            End If

        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductPriceSWE & "@", CompareMethod.Text) > 0 Then
            sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductPriceSWE & "@", sPriceText2)
        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductPriceAlternateCurrency & "@", CompareMethod.Text) > 0 Then
            If bVariantPrices Then
                sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductPriceAlternateCurrency & "@", "")
            Else
                sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductPriceAlternateCurrency & "@", sPriceText2)
            End If

        End If


        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextBasket & "@", CompareMethod.Text) > 0 Then
            ' The basket button goes into the form table's @Content@ slot, and the cache suffix
            ' becomes the product ID. The result is stored back, so a later purchase-info marker
            ' reuses the same markup: its @Content@ replace then finds nothing and the markup
            ' stays the same.
            sBasket = Replace(sVariantComboField, "@Content@", msGetBasket(oItem))
            sBasket = Replace(sBasket, oItem.wfCacheProductID, sProductID)
            sVariantComboField = sBasket
            sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextBasket & "@", sBasket)
        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextPurchaseInfo & "@", CompareMethod.Text) > 0 Then
            ' With variant prices the purchase info is dropped. The cache suffix is still replaced
            ' throughout the whole template, so quantity-field names already placed by the basket
            ' marker stay per product.
            If bVariantPrices Then
                sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextPurchaseInfo & "@", "")
                sHTML = Replace(sHTML, oItem.wfCacheProductID, sProductID)
            Else
                sBasket = Replace(sVariantComboField, "@Content@", msGetBasket(oItem))
                sBasket = Replace(sBasket, oItem.wfCacheProductID, sProductID)
                sVariantComboField = sBasket
                sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextPurchaseInfo & "@", sBasket)
            End If

        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductDetail & "@", CompareMethod.Text) > 0 Then
            sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductDetail & "@", sDetail)
        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextQuantityAvailable & "@", CompareMethod.Text) > 0 Then
            sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextQuantityAvailable & "@", sQuantityAvailable)
        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextQuantityAvailableDetail & "@", CompareMethod.Text) > 0 Then
            If bVariantPrices Then
                sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextQuantityAvailableDetail & "@", "")
            Else
                sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextQuantityAvailableDetail & "@", sQuantityAvailable)
            End If
        End If

        ' The tax text is the shop property whose ID is 20000 plus the taxation code, so taxation
        ' 2 reads property 20002.
        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextTaxClass & "@", CompareMethod.Text) > 0 Then
            sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextTaxClass & "@", msGetTaxClassText(oItem, sProductID, lTaxation))
        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextManufacturer & "@", CompareMethod.Text) > 0 Then
            sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextManufacturer & "@", sManufacturer)
        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextManufacturerNumber & "@", CompareMethod.Text) > 0 Then
            sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextManufacturerNumber & "@", sManufacturer)
        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextVariants & "@", CompareMethod.Text) > 0 Then
            ' Both variant markers render the same variant combo. The detail marker also requires
            ' that the product has no variant prices.
            If bHasVariants Then
                sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextVariants & "@", msGetVariantsCombo(oItem, sProductID))
            Else
                sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextVariants & "@", "")
            End If
        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextVariantDetail & "@", CompareMethod.Text) > 0 Then
            If bVariantPrices Then
                sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextVariantDetail & "@", "")
            Else
                If bHasVariants Then
                    sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextVariantDetail & "@", msGetVariantsCombo(oItem, sProductID))
                Else
                    sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextVariantDetail & "@", "")
                End If

            End If
        End If


        'Attribute
        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextAttribute & ":") > 0 Then
            ' All attribute values of this product are read at once. Each column whose lower-cased
            ' name starts with "attr_" fills the marker for the name without the prefix, so
            ' "Attr_Color" fills "@n:color:@". Without a stored row, those markers are cleared.
            oRs = Sys.Data.DataMethods.grsGetDBRecordset(oItem.oClientInfo, "*", "tdAttributeValues", "EntityID=2000 and RecordID=" + sProductID)
            For Each oField In oRs.Fields
                sName = Sys.Tools.StringFunctions.LCase(oField.Name)
                If Sys.Tools.StringFunctions.Left(sName, 5) = "attr_" Then
                    sName = Sys.Tools.StringFunctions.Mid(sName, 6)
                    If Not oRs.EOF Then
                        sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextAttribute & ":" & sName & ":@", oField.sValue, False)
                    Else
                        sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextAttribute & ":" & sName & ":@", "", False)
                    End If
                End If
            Next
        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextScaledPricesAdmin & "@", CompareMethod.Text) > 0 Then
            ' Scaled-price blocks take their row and column tags from the layout cell (type 5) of
            ' this shop whose content contains the $n$ marker. If no such cell exists, the marker
            ' is removed. The four blocks differ only in the admin flag (second argument) and the
            ' SWE flag (last argument).
            oRs = Sys.Data.DataMethods.grsGetDBRecordset(oItem.oClientInfo, "RowTags,ColumnTags", "tdWebShopContent", "Content like '%$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextScaledPricesAdmin & "$%' AND WebShopID=" & oItem.lShopID & " AND Type=5")
            If Not oRs.EOF Then
                sRowTags = oRs.Fields("RowTags").sValue
                sColumnTags = oRs.Fields("ColumnTags").sValue
                sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextScaledPricesAdmin & "@", ASPWebShopProductDetail.sGetScaledPrices(oItem, True, sRowTags, sColumnTags, " Class=""" & oItem.wfStyleDetailProductDetail & """ ", Sys.Tools.DataTypeFunctions.glCInt(sProductID), False))
            Else
                sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextScaledPricesAdmin & "@", "")
            End If
        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextScaledPrices & "@", CompareMethod.Text) > 0 Then
            oRs = Sys.Data.DataMethods.grsGetDBRecordset(oItem.oClientInfo, "RowTags,ColumnTags", "tdWebShopContent", "Content like '%$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextScaledPrices & "$%' AND WebShopID=" & oItem.lShopID & " AND Type=5")
            If Not oRs.EOF Then
                sRowTags = oRs.Fields("RowTags").sValue
                sColumnTags = oRs.Fields("ColumnTags").sValue
                sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextScaledPrices & "@", ASPWebShopProductDetail.sGetScaledPrices(oItem, False, sRowTags, sColumnTags, " Class=""" & oItem.wfStyleDetailProductDetail & """ ", Sys.Tools.DataTypeFunctions.glCInt(sProductID), False))
            Else
                sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextScaledPrices & "@", "")
            End If
        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextScaledPricesAdminSWE & "@", CompareMethod.Text) > 0 Then
            oRs = Sys.Data.DataMethods.grsGetDBRecordset(oItem.oClientInfo, "RowTags,ColumnTags", "tdWebShopContent", "Content like '%$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextScaledPricesAdminSWE & "$%' AND WebShopID=" & oItem.lShopID & " AND Type=5")
            If Not oRs.EOF Then
                sRowTags = oRs.Fields("RowTags").sValue
                sColumnTags = oRs.Fields("ColumnTags").sValue
                sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextScaledPricesAdminSWE & "@", ASPWebShopProductDetail.sGetScaledPrices(oItem, True, sRowTags, sColumnTags, " Class=""" & oItem.wfStyleDetailProductDetail & """ ", Sys.Tools.DataTypeFunctions.glCInt(sProductID), True))
            Else
                sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextScaledPricesAdminSWE & "@", "")
            End If
        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextScaledPricesSWE & "@", CompareMethod.Text) > 0 Then
            oRs = Sys.Data.DataMethods.grsGetDBRecordset(oItem.oClientInfo, "RowTags,ColumnTags", "tdWebShopContent", "Content like '%$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextScaledPricesSWE & "$%' AND WebShopID=" & oItem.lShopID & " AND Type=5")
            If Not oRs.EOF Then
                sRowTags = oRs.Fields("RowTags").sValue
                sColumnTags = oRs.Fields("ColumnTags").sValue
                sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextScaledPricesSWE & "@", ASPWebShopProductDetail.sGetScaledPrices(oItem, False, sRowTags, sColumnTags, " Class=""" & oItem.wfStyleDetailProductDetail & """ ", Sys.Tools.DataTypeFunctions.glCInt(sProductID), True))
            Else
                sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextScaledPricesSWE & "@", "")
            End If
        End If

        ' The detail price block is computed fresh from the product ID, independent of the list
        ' price passed in.
        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextPricesDetail & "@", CompareMethod.Text) > 0 Then
            sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextPricesDetail & "@", ASPWebShopProductDetail.sGetPrices(oItem, True, False, Sys.Tools.DataTypeFunctions.glCInt(sProductID), "", False))
        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextDescriptionLong & "@", CompareMethod.Text) > 0 Then
            ' Long texts come from tdProductDesc in the session language and fall back to the
            ' internal language when empty. The description, dimension and additional-text markers
            ' each cost one lookup.
            sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextDescriptionLong & "@", msGetTextLong(oItem, sProductID, "DescriptionText"))
        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextDimension & "@", CompareMethod.Text) > 0 Then
            sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextDimension & "@", msGetTextLong(oItem, sProductID, "DimensionText"))
        End If

        If InStr(1, sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextAdditionalInfo & "@", CompareMethod.Text) > 0 Then
            sHTML = Replace(sHTML, "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextAdditionalInfo & "@", msGetTextLong(oItem, sProductID, "AdditionalText"))
        End If

        ' The SQL markers in the template are resolved only after all field markers have been
        ' replaced.
        sHTML = ASPWebShopProductDetail.gsReplaceSQL(oItem, sHTML, Sys.Tools.DataTypeFunctions.glCInt(sProductID))

        '*** HTML erstellen
        If InStr(1, sHTML, "$SysEvent:", 1) > 0 Then
            ' The after-event sees the fully filled HTML through the same transfer field, again
            ' only when "$SysEvent:" is still present.
            oItem.sHTMLTransfer = sHTML
            Sys.Main.SysEvents.gbRaiseAfterEventObject(oItem.oClientInfo, "Webshop", "List", sProductID, oItem)
            sHTML = oItem.sHTMLTransfer
            oItem.sHTMLTransfer = ""
        End If

        Return sHTML

    End Function

    ''' <summary>
    ''' Loads every layout row of type 5 for this shop, in row, column and content order, into
    ''' ASPShopConfigInfo objects. The key "row-column-content" lets mlGetWidth look up single cells
    ''' such as "1-3-1".
    ''' </summary>
    Private Shared Function mcolGetShopConfig(ByVal oItem As ASPWebShopItem) As Sys.Tools.Collection
        Dim colTmp As New Sys.Tools.Collection
        Dim oCfgInfo As ASPShopConfigInfo
        Dim oRs As Sys.Data.Recordset
        Dim sSQL As String

        ' The shop ID is the only value in the statement that depends on the caller.
        sSQL = "SELECT * from tdWebshopContent where WebshopID=" & oItem.lShopID & " and Type=" & 5 & "Order by RowID,ColumnID,ContentID"
        oRs = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oItem.oClientInfo, sSQL)
        While Not oRs.EOF
            oCfgInfo = New ASPShopConfigInfo
            oCfgInfo.gbSetInfo2(oItem, oRs)
            ' The key is built from the values that gbSetInfo2 put into the object, not directly
            ' from the recordset.
            colTmp.Add(oCfgInfo, oCfgInfo.lRow & "-" & oCfgInfo.lColumn & "-" & oCfgInfo.lContentID)
            oRs.MoveNext()
        End While
        oRs = Nothing

        Return colTmp
    End Function

    ''' <summary>
    ''' Estimates a remaining width percentage from the first layout row only, and counts the field
    ''' markers there into oItem.lColumnCount. Columns 1 to 9 are checked with content position 1.
    ''' </summary>
    Private Shared Function mlGetWidth(ByVal oItem As ASPWebShopItem, ByVal colContent As Sys.Tools.Collection) As Integer
        Dim lCol As Integer
        Dim oCfgInfo As ASPShopConfigInfo
        Dim lTableWidth As Integer

        ' The column count is reset on every call, so it always reflects the current layout.
        oItem.lColumnCount = 0
        For lCol = 1 To 9
            ' A missing key is swallowed. oCfgInfo then stays Nothing, because it is set back to
            ' Nothing after each cell that is found.
            On Error Resume Next
            oCfgInfo = colContent.Item("1-" & lCol & "-1")
            On Error GoTo 0

            ' Each marker found in a cell adds its weight and one column, even when several
            ' markers share one cell. Names and the internal-group marker weigh 0, the price 25,
            ' the basket 20, and the other listed markers 15.
            If Not oCfgInfo Is Nothing Then
                If InStr(1, oCfgInfo.sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductNumber & "$", CompareMethod.Text) > 0 Then
                    lTableWidth = lTableWidth + 15
                    oItem.lColumnCount = oItem.lColumnCount + 1
                End If
                If InStr(1, oCfgInfo.sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductSearch & "$", CompareMethod.Text) > 0 Then
                    lTableWidth = lTableWidth + 15
                    oItem.lColumnCount = oItem.lColumnCount + 1
                End If
                If InStr(1, oCfgInfo.sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextImage & "$", CompareMethod.Text) > 0 Then
                    lTableWidth = lTableWidth + 15
                    oItem.lColumnCount = oItem.lColumnCount + 1
                End If
                If InStr(1, oCfgInfo.sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextImageDetail & "$", CompareMethod.Text) > 0 Then
                    lTableWidth = lTableWidth + 15
                    oItem.lColumnCount = oItem.lColumnCount + 1
                End If
                If InStr(1, oCfgInfo.sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductNameDetail & "$", CompareMethod.Text) > 0 Then
                    lTableWidth = lTableWidth + 0
                    oItem.lColumnCount = oItem.lColumnCount + 1
                End If
                If InStr(1, oCfgInfo.sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductNameDetailLink & "$", CompareMethod.Text) > 0 Then
                    lTableWidth = lTableWidth + 0
                    oItem.lColumnCount = oItem.lColumnCount + 1
                End If
                If InStr(1, oCfgInfo.sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductPrice & "$", CompareMethod.Text) > 0 Then
                    lTableWidth = lTableWidth + 25
                    oItem.lColumnCount = oItem.lColumnCount + 1
                End If
                If InStr(1, oCfgInfo.sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextBasket & "$", CompareMethod.Text) > 0 Then
                    lTableWidth = lTableWidth + 20
                    oItem.lColumnCount = oItem.lColumnCount + 1
                End If
                If InStr(1, oCfgInfo.sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductDetail & "$", CompareMethod.Text) > 0 Then
                    lTableWidth = lTableWidth + 15
                    oItem.lColumnCount = oItem.lColumnCount + 1
                End If
                If InStr(1, oCfgInfo.sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextQuantityAvailable & "$", CompareMethod.Text) > 0 Then
                    lTableWidth = lTableWidth + 15
                    oItem.lColumnCount = oItem.lColumnCount + 1
                End If
                If InStr(1, oCfgInfo.sContent, "$" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextGroupIntern & "$", CompareMethod.Text) > 0 Then
                    lTableWidth = lTableWidth + 0
                    oItem.lColumnCount = oItem.lColumnCount + 1
                End If
                oCfgInfo = Nothing
            End If
        Next

        ' The result is 100 minus the sum, or 20 when the sum is above 100. For example, number 15
        ' + image 15 + price 25 + basket 20 = 75 gives 25.
        If lTableWidth <= 100 Then
            lTableWidth = 100 - lTableWidth
        Else
            lTableWidth = 20
        End If


        Return lTableWidth
    End Function

    ''' <summary>
    ''' Lists the product's master documents for this shop, ordered by PosID, one table row each.
    ''' HTML documents become document links. Other documents use their shop-image icon document
    ''' when one is set and otherwise link themselves. A set but missing icon leaves the cell empty.
    ''' </summary>
    Private Shared Function msGetImages(ByVal oItem As ASPWebShopItem, ByVal sProductID As String) As String
        Dim sb As New Sys.Tools.FastString
        Dim oRs As Sys.Data.Recordset
        Dim oRsIcon As Sys.Data.Recordset
        Dim sSelect As String
        Dim sWidth As String = ""
        Dim sHeight As String = ""

        '***
        '*** wspd16
        '***
        sSelect = "d.DocumentID = wspd.DocumentID AND wspd.WebShopID = $1$ AND wspd.ProductID = $2$ AND Master=-1"
        ' The product ID is inserted as given, and the shop ID is converted to text first.
        sSelect = Replace(sSelect, "$1$", Sys.Tools.DataTypeFunctions.gsCStr(oItem.lShopID))
        sSelect = Replace(sSelect, "$2$", sProductID)

        oRs = Sys.Data.DataMethods.grsGetDBRecordset(oItem.oClientInfo, "wspd.DocumentID, ShowAsHTML,ShopImage", "tdWebShopProductDocuments as wspd,tdDocuments As d inner join tsDocumentTypes as dt on d.DocumentType=dt.DocumentTypeID", sSelect, , "PosID")

        'konstante Breite/Höhe im Shop
        sWidth = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesDocumentListImageWidth)
        ' sWidth ends up holding the width and the height attribute, so the one string is passed
        ' on as the size argument.
        If sWidth <> "" Then sWidth = " width=" & sWidth
        sHeight = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesDocumentListImageHeight)
        If sHeight <> "" Then sWidth = sWidth & " height=" & sHeight

        sb.bAppend("<TABLE border=" & oItem.sDebugBorder & ">")
        While Not oRs.EOF
            sb.bAppend("<TR>")
            sb.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ >")
            If oRs.Fields("ShowAsHTML").bValue Then
                sb.bAppend(gsGetDocumentLink(oItem.oClientInfo, ToolFunctions.gbSSLRequest(oItem.oRequest), oRs.Fields("DocumentID").lValue, True, "", "_blank", sWidth))
            Else
                ' With an icon, a non-HTML icon is linked on its own. An HTML icon's link markup
                ' is passed as the fourth argument when the main document's link is built.
                If oRs.Fields("ShopImage").lValue <> 0 Then
                    oRsIcon = Sys.Data.DataMethods.grsGetDBRecordset(oItem.oClientInfo, "DocumentID, ShowAsHTML", "tdDocuments As d inner join tsDocumentTypes as dt on d.DocumentType=dt.DocumentTypeID", "d.DocumentID=" & oRs.Fields("ShopImage").lValue)
                    If Not oRsIcon.EOF Then
                        If Not oRsIcon.Fields("ShowAsHTML").bValue Then
                            sb.bAppend(gsGetDocumentLink(oItem.oClientInfo, ToolFunctions.gbSSLRequest(oItem.oRequest), oRsIcon.Fields("DocumentID").lValue, True, "", "_blank"))
                        Else
                            sb.bAppend(gsGetDocumentLink(oItem.oClientInfo, ToolFunctions.gbSSLRequest(oItem.oRequest), oRs.Fields("DocumentID").lValue, True, gsGetDocumentLink(oItem.oClientInfo, ToolFunctions.gbSSLRequest(oItem.oRequest), oRsIcon.Fields("DocumentID").lValue, True, "", "_blank", sWidth), "_blank"))
                        End If
                    End If
                Else
                    sb.bAppend(gsGetDocumentLink(oItem.oClientInfo, ToolFunctions.gbSSLRequest(oItem.oRequest), oRs.Fields("DocumentID").lValue, True, "", "_blank", sWidth))
                End If
            End If
            sb.bAppend("</TD>")
            sb.bAppend("</TR>")
            oRs.MoveNext()
        End While
        sb.bAppend("</TABLE>")

        oRs = Nothing
        Return sb.sString
    End Function

    ''' <summary>
    ''' Like msGetImages, but it builds links itself from document paths under the shop's upload
    ''' folder. HTML documents become an image linking to the product detail, documents with an icon
    ''' become the icon image (for icon types 1, 5, 7 and 9) or the description text linking to the
    ''' file, and all others become a description link to the file.
    ''' </summary>
    Private Shared Function msGetImagesDetail(ByVal oItem As ASPWebShopItem, ByVal sProductID As String, ByVal sExternalDesc As String) As String
        Dim sb As New Sys.Tools.FastString
        Dim oRs As Sys.Data.Recordset
        Dim oRsIcon As Sys.Data.Recordset
        Dim sSelect As String
        Dim sLink As String = ""
        Dim sWidth As String = ""
        Dim sHeight As String = ""
        Dim sBaseDocDirectory As String

        ' The upload folder is derived from the current database name, encrypted with
        ' gsEncryptString, giving web root + "/CustomUpload/" + that text + "/".
        sBaseDocDirectory = oItem.oClientInfo.oClientProperties.sCurrentDatabase(False)
        sBaseDocDirectory = Sys.Tools.StringFunctions.gsEncryptString(sBaseDocDirectory)
        sBaseDocDirectory = oItem.sWebPageRoot & "/CustomUpload/" & sBaseDocDirectory & "/"

        '***
        '*** wspd16
        '***
        sSelect = "d.DocumentID = wspd.DocumentID AND wspd.WebShopID = $1$ AND wspd.ProductID = $2$ AND Master=-1"
        sSelect = Replace(sSelect, "$1$", Sys.Tools.DataTypeFunctions.gsCStr(oItem.lShopID))
        sSelect = Replace(sSelect, "$2$", sProductID)

        'konstante Breite/Höhe im Shop
        sWidth = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesDocumentListImageWidth)
        If sWidth <> "" Then sWidth = " width=" & sWidth
        sHeight = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfShopPropertiesDocumentListImageHeight)
        If sHeight <> "" Then sWidth = sWidth & " height=" & sHeight

        oRs = Sys.Data.DataMethods.grsGetDBRecordset(oItem.oClientInfo, "DocumentPath, d.DocumentType, DocumentDesc,ShopImage, ShowAsHTML", "tdWebShopProductDocuments as wspd,tdDocuments As d inner join tsDocumentTypes as dt on d.DocumentType=dt.DocumentTypeID", sSelect, , "PosID")

        sb.bAppend("<TABLE border=" & oItem.sDebugBorder & ">")
        While Not oRs.EOF
            sb.bAppend("<TR>")
            sb.bAppend("<TD Class=""" & oItem.wfStyleDetailProductList & """ >")
            If oRs.Fields("ShowAsHTML").bValue Then
                ' For HTML documents the inline image uses the document path under the upload
                ' folder and is wrapped in a product-detail link with the product name.
                sLink = msGetLinkDetail(oItem, sProductID, "<IMG border=0 " & sWidth & " SRC=""" & sBaseDocDirectory & oRs.Fields("DocumentPath").sValue & """>", oItem.wfStyleDetailProductListFont, sExternalDesc)
                sb.bAppend(sLink)
            Else
                If oRs.Fields("ShopImage").lValue <> 0 Then
                    oRsIcon = Sys.Data.DataMethods.grsGetDBRecordset(oItem.oClientInfo, "DocumentPath,DocumentType, DocumentDesc", "tdDocuments As d", "d.DocumentID=" & oRs.Fields("ShopImage").lValue)
                    If Not oRsIcon.EOF Then
                        ' Only for these icon document types is the icon shown as an image. For
                        ' any other type the main document's description text is the link label.
                        If oRsIcon.Fields("DocumentType").lValue = 1 Or oRsIcon.Fields("DocumentType").lValue = 5 Or oRsIcon.Fields("DocumentType").lValue = 7 Or oRsIcon.Fields("DocumentType").lValue = 9 Then
                            sb.bAppend(ASPWebShopLink.gsGetLink(oItem, "<IMG border=0  " & sWidth & " SRC=""" & sBaseDocDirectory & oRsIcon.Fields("DocumentPath").sValue & """>", sBaseDocDirectory & oRs.Fields("DocumentPath").sValue, oItem.sGroup, oItem.sLanguage, ASPWebShopEnum.wfEnumActionType.wfActionLink, ""))
                        Else
                            sb.bAppend(ASPWebShopLink.gsGetLink(oItem, oRs.Fields("DocumentDesc").sValue, sBaseDocDirectory & oRs.Fields("DocumentPath").sValue, oItem.sGroup, oItem.sLanguage, ASPWebShopEnum.wfEnumActionType.wfActionLink, ""))
                        End If
                    End If
                Else
                    sb.bAppend(ASPWebShopLink.gsGetLink(oItem, oRs.Fields("DocumentDesc").sValue, sBaseDocDirectory & oRs.Fields("DocumentPath").sValue, oItem.sGroup, oItem.sLanguage, ASPWebShopEnum.wfEnumActionType.wfActionLink, ""))
                End If
            End If
            sb.bAppend("</TD>")
            sb.bAppend("</TR>")
            oRs.MoveNext()
        End While
        sb.bAppend("</TABLE>")

        oRs = Nothing
        Return sb.sString
    End Function

    ''' <summary>
    ''' Returns the long description in the session language, falling back to the internal language
    ''' when it is empty and the two languages differ. It is the same lookup as msGetTextLong with
    ''' the field fixed to DescriptionText.
    ''' </summary>
    Private Shared Function msGetDescriptionLong(ByVal oItem As ASPWebShopItem, ByVal sProductID As String) As String
        Dim sText As String

        sText = Sys.Data.DataMethods.gsGetDBValue(oItem.oClientInfo, "DescriptionText", "tdProductDesc", "Language='" & oItem.sLanguage & "' AND ProductID=" & sProductID)
        If sText = "" And Not oItem.sLanguage = oItem.sLanguageInternal Then
            sText = Sys.Data.DataMethods.gsGetDBValue(oItem.oClientInfo, "DescriptionText", "tdProductDesc", "Language='" & oItem.sLanguageInternal & "' AND ProductID=" & sProductID)
        End If

        Return sText
    End Function

    ''' <summary>
    ''' The combo's name is oItem.wfMainVariantID followed by the product ID, so each product on the
    ''' page posts its own variant choice. Its entries come from the "VariantsMain" source filtered
    ''' by that product ID.
    ''' </summary>
    Private Shared Function msGetVariantsCombo(ByVal oItem As ASPWebShopItem, ByVal sProductID As String) As String
        Dim sText As String

        sText = AspCombo.gsWriteDataCombo(oItem.oClientInfo, oItem.wfMainVariantID & sProductID, "VariantsMain", "", sProductID, "", False)

        Return sText
    End Function

    ''' <summary>
    ''' The text is taken from the property numbered 20000 plus the taxation code. The product ID is
    ''' not used in the lookup.
    ''' </summary>
    Private Shared Function msGetTaxClassText(ByVal oItem As ASPWebShopItem, ByVal sProductID As String, ByVal lTaxation As Integer) As String
        Dim sText As String

        sText = oItem.oProp.gsGetProperty(oItem, 20000 + lTaxation)

        Return sText
    End Function

    ''' <summary>
    ''' Reads the given text column from tdProductDesc in the session language. It asks again in the
    ''' internal language only when the first result is empty and the two languages differ.
    ''' </summary>
    Private Shared Function msGetTextLong(ByVal oItem As ASPWebShopItem, ByVal sProductID As String, ByVal sTextField As String) As String
        Dim sText As String

        sText = Sys.Data.DataMethods.gsGetDBValue(oItem.oClientInfo, sTextField, "tdProductDesc", "Language='" & oItem.sLanguage & "' AND ProductID=" & sProductID)
        If sText = "" And Not oItem.sLanguage = oItem.sLanguageInternal Then
            sText = Sys.Data.DataMethods.gsGetDBValue(oItem.oClientInfo, sTextField, "tdProductDesc", "Language='" & oItem.sLanguageInternal & "' AND ProductID=" & sProductID)
        End If

        Return sText
    End Function

    ''' <summary>
    ''' Builds one navigation button for the list. A configured image gives an image link, and
    ''' otherwise the text property gives a text link. Both use the cache action type and oItem's
    ''' parameter, group and language values, with sPage as the target.
    ''' </summary>
    Public Shared Function msGetNavButton(ByVal oItem As ASPWebShopItem, ByVal lImage As ASPWebShopEnum.wfEnumImageType, ByVal lProp As ASPWebShopEnum.wfEnumShopProperties, ByVal sPage As String, ByVal bHotTopic As Boolean) As String
        Dim lPage As ASPWebShopEnum.wfEnumActionType
        Dim sResult As String
        Dim sPicBasket As String
        Dim sNavButton As String
        Dim sPicture As String
        lPage = ASPWebShopEnum.wfEnumActionType.wfActionTypeCache

        'Ermitteln, ob es ein vom Kunden festgelegtes Icon gibt.
        sPicture = oItem.oImageRef.gsGetImageInfo(oItem, lImage)
        ' The first part of the image info is the image source and the second is passed to the
        ' image link. The info text therefore needs a semicolon.
        sResult = Sys.Tools.StringFunctions.Split(sPicture, ";")(0)
        sPicBasket = Sys.Tools.StringFunctions.Split(sPicture, ";")(1)

        '*** Navigationselement bauen und zurückgeben
        If sResult <> "" Then
            sNavButton = ASPWebShopLink.sGetImageNavLink(oItem, oItem.wfCacheParam, oItem.wfCacheGroup, oItem.wfCacheLanguage, lPage, sResult, sPicBasket, sPage)
        Else
            sNavButton = oItem.oProp.gsGetProperty(oItem, lProp)
            sNavButton = ASPWebShopLink.gsGetNavLink(oItem, sNavButton, oItem.wfCacheParam, oItem.wfCacheGroup, oItem.wfCacheLanguage, lPage, sPage)
        End If
        Return sNavButton
    End Function

    ''' <summary>
    ''' Turns the search text into an OR clause over the placeholder $Field$. Terms are split on
    ''' "$;$" and single quotes are doubled. For example, "o'neil$;$cap" gives " ( $Field$ like
    ''' '%o''neil%' OR  $Field$ like '%cap%') ", and gsGetProducts then copies it once per searched
    ''' column.
    ''' </summary>
    Public Shared Function msGetFieldClause(ByVal oItem As ASPWebShopItem) As String
        Dim sWhere As String = ""
        Dim arrSearch() As String
        Dim lx As Integer

        arrSearch = Sys.Tools.StringFunctions.Split(oItem.sSearchProducts, "$;$")
        For lx = 0 To Sys.Tools.BasicFunctions.UBound(arrSearch)
            If sWhere <> "" Then sWhere = sWhere & " OR "
            ' Each term is matched as a substring. An empty term yields "like '%%'", which matches
            ' every non-null value.
            sWhere = sWhere & " $Field$ like '%" & Replace(arrSearch(lx), "'", "''") & "%'"
        Next
        sWhere = " (" & sWhere & ") "

        Return sWhere
    End Function

    ''' <summary>
    ''' Refreshes one product from the ERP side according to the bits of the general property
    ''' "ProductList". Bit 1 fetches document options. Bit 4 runs a full refresh and skips the stock
    ''' step. Bit 2 otherwise refreshes stock. Failures of each step are only logged, and the result
    ''' stays True.
    ''' </summary>
    Private Shared Function mbTransfer(ByVal oItem As ASPWebShopItem, ByVal lProductID As Integer) As Boolean
        Dim lFlags As Integer
        ' Any runtime error jumps to ErrExit, which logs a generic message and returns False.
        On Error GoTo ErrExit
        lFlags = Sys.Main.GeneralProperties.glGetGeneralProperty(oItem.oClientInfo, "ProductList")
        ' The flags are combined, so 3 runs the documents step and then the stock refresh, while 6
        ' runs only the full refresh because bit 4 is checked first.
        If (lFlags And 1) Then
            'Prüfen, ob Projektartikel oder nur verkaufsfähig bzw. übernehmen.
            If Not BusinessTasks.ERPFrontend.MainMethods.gbGetProductDocumentsOption(oItem.oClientInfo, lProductID, "", False, False) Then
                oItem.oClientInfo.LogSysEvent("Fehler bei ERPTransfer List - wfERPTransferDocuments Product:" & lProductID)
            End If
        End If
        If (lFlags And 4) Then
            If Not BusinessTasks.ERPFrontend.MainMethods.gbRefreshProduct(oItem.oClientInfo, lProductID) Then
                oItem.oClientInfo.LogSysEvent("Fehler bei ERPTransfer List - wfERPTransferComplete Product:" & lProductID & " " & oItem.oClientInfo.oErrors.sErrText())
            End If
            Return True
        ElseIf (lFlags And 2) Then
            ' Stock is only refreshed when bit 4 is not set, since the full refresh already
            ' returned.
            If Not BusinessTasks.ERPFrontend.MainMethods.gbGetProductStock(oItem.oClientInfo, lProductID) Then
                oItem.oClientInfo.LogSysEvent("Fehler bei ERPTransfer List - wfERPTransferAvailability Product:" & lProductID)
            End If
        End If
        Return True
' ErrExit is reached only through an error, because both regular paths return before it.
ErrExit:
        mbTransfer = False
        oItem.oClientInfo.LogSysEvent("Fehler bei ERPTransfer List")
    End Function

#End Region

End Class
