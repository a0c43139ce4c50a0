' Serves a shop's configuration as XML sections and stores edited sections back, then prebuilds
' per-language catalog detail HTML. Loading builds a shop item for the requested shop in its
' internal language, caches its properties, and lets one section helper fill a single Param
' element, which is returned as text. Saving looks up every known section under Call/Params/Param
' in a fixed order, hands each to its save helper, and then refreshes the shop cache once. The
' special-detail save rebuilds the language rows of one catalog for shop 1 and stores the rendered
' detail HTML in each row.
Option Explicit On
Imports dorrador.Sys.Data
Imports dorrador.Sys.Xml.Tools
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Data.Tools
Imports dorrador.Sys.Data.XMLTools
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Permissions

Partial Public Class ASPShopConfigMain


    ''' <summary>
    ''' Returns the XML for the one configuration section named by sKey, built inside a fresh Param
    ''' root. Every section helper receives the same document, root node and prepared shop item, and
    ''' writes its values under that root.
    ''' </summary>
    Public Function gsXMLLoadConfiguration(ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, ByVal lShopID As Integer, ByVal sKey As String) As String
        Try
            Dim oXMLDOM As New dorrador.Sys.Xml.XmlDocument
            Dim oShop As New ASPWebSHopItem
            Dim oXMLNode As dorrador.Sys.Xml.XmlNode

            oShop.lShopID = lShopID
            oShop.oClientInfo = oClientInfo
            ' The language flag and internal language are set before gbCacheProperty runs, so the
            ' cache step sees the final shop ID, client and language.
            oShop.bNoUseInternalLanguage = True
            oShop.sLanguage = oShop.sLanguageInternal
            ' The Param root is the only container the helpers get. Their output ends up in the
            ' returned text only through this node.
            oXMLDOM.loadXML("<Param></Param>")
            oXMLNode = oXMLDOM.selectSingleNode("//Param")
            ' Properties are cached once, before the dispatch below, so whichever helper runs can
            ' read them from the shop item.
            oShop.oProp.gbCacheProperty(oShop)


            ' Keys are matched as literal strings. A key with no Case, such as "Foo", runs no
            ' helper, and the method returns the bare Param document with no content.
            Select Case sKey
                Case "AGB"
                    ' All memo-backed sections share mbGetMemo. Only the section name and the memo
                    ' type passed with it differ.
                    mbGetMemo(oXMLDOM, oXMLNode, oShop, "AGB", ASPWebShopEnum.wfEnumMemoType.wfMemoTypeAGB)
                Case "WRR"
                    mbGetMemo(oXMLDOM, oXMLNode, oShop, "WRR", ASPWebShopEnum.wfEnumMemoType.wfMemoTypeWRR)
                Case "News"
                    mbGetMemo(oXMLDOM, oXMLNode, oShop, "News", ASPWebShopEnum.wfEnumMemoType.wfMemoTypeNews)
                Case "Contact"
                    mbGetMemo(oXMLDOM, oXMLNode, oShop, "Contact", ASPWebShopEnum.wfEnumMemoType.wfMemoTypeContact)
                Case "Mail"
                    mbGetMemo(oXMLDOM, oXMLNode, oShop, "Mail", ASPWebShopEnum.wfEnumMemoType.wfMemoTypeMailFooter)
                Case "Help"
                    mbGetMemo(oXMLDOM, oXMLNode, oShop, "Help", ASPWebShopEnum.wfEnumMemoType.wfMemoTypeHelp)
                Case "Info"
                    mbGetMemo(oXMLDOM, oXMLNode, oShop, "Info", ASPWebShopEnum.wfEnumMemoType.wfMemoTypeInfo)
                Case "ShoppingCart"
                    mbGetShoppingCart(oXMLDOM, oXMLNode, oShop)
                Case "Link"
                    mbGetLink(oXMLDOM, oXMLNode, oShop)
                Case "General"
                    mbGetGeneral(oXMLDOM, oXMLNode, oShop)
                Case "NavigationActionGeneral"
                    ' The six navigation action keys use one helper. The enum value picks which
                    ' group of actions is read.
                    mbGetNavigationAction(oXMLDOM, oXMLNode, oShop, wfEnumNavigationActions.wfNavigationActionsGeneral)
                Case "NavigationActionExternal"
                    mbGetNavigationAction(oXMLDOM, oXMLNode, oShop, wfEnumNavigationActions.wfNavigationActionsExternal)
                Case "NavigationActionProducts"
                    mbGetNavigationAction(oXMLDOM, oXMLNode, oShop, wfEnumNavigationActions.wfNavigationActionsProducts)
                Case "NavigationActionCatalogs"
                    mbGetNavigationAction(oXMLDOM, oXMLNode, oShop, wfEnumNavigationActions.wfNavigationActionsCatalogs)
                Case "NavigationActionForms"
                    mbGetNavigationAction(oXMLDOM, oXMLNode, oShop, wfEnumNavigationActions.wfNavigationActionsForms)
                Case "NavigationActionBlockTexts"
                    mbGetNavigationAction(oXMLDOM, oXMLNode, oShop, wfEnumNavigationActions.wfNavigationActionsBlockTexts)
                Case "NavigationDesign"
                    mbGetNavigationDesign(oXMLDOM, oXMLNode, oShop)
                Case "NavigationGeneral"
                    mbGetNavigationGeneral(oXMLDOM, oXMLNode, oShop)
                Case "ExternalSites"
                    mbGetExternalSites(oXMLDOM, oXMLNode, oShop)
                Case "ProductGroups"
                    mbGetProductGroups(oXMLDOM, oXMLNode, oShop)
                Case "ProductHierarchy"
                    mbGetProductHierarchy(oXMLDOM, oXMLNode, oShop)
                Case "Products"
                    mbGetProducts(oXMLDOM, oXMLNode, oShop)
                Case "ProductDetails"
                    mbGetProductDetails(oXMLDOM, oXMLNode, oShop)
                Case "Configuration"
                    mbGetConfiguration(oXMLDOM, oXMLNode, oShop)
                Case "MainLayout"
                    mbGetMainLayout(oXMLDOM, oXMLNode, oShop)
                Case "DetailElse"
                    mbGetDetailElse(oXMLDOM, oXMLNode, oShop)
                Case "Payment"
                    mbGetPayment(oXMLDOM, oXMLNode, oShop)
                Case "Shipment"
                    mbGetShipment(oXMLDOM, oXMLNode, oShop)
                Case "B2BLogin"
                    mbGetB2BLogin(oXMLDOM, oXMLNode, oShop)
                Case "B2BLoginPage"
                    mbGetB2BLoginPage(oXMLDOM, oXMLNode, oShop)
                Case "Language"
                    mbGetLanguage(oXMLDOM, oXMLNode, oShop)
                Case "QuantityAvailable"
                    mbGetQuantityAvailable(oXMLDOM, oXMLNode, oShop)
                Case "AddIns"
                    mbGetAddIns(oXMLDOM, oXMLNode, oShop)
                Case "PWDMessage"
                    mbGetMemo(oXMLDOM, oXMLNode, oShop, "PWDMessage", ASPWebShopEnum.wfEnumMemoType.wfMemoTypePWDMessage)
                Case "Feedback"
                    mbGetMemo(oXMLDOM, oXMLNode, oShop, "Feedback", ASPWebShopEnum.wfEnumMemoType.wfMemoTypeFeedback)
                Case "ListPages"
                    mbGetListPages(oXMLDOM, oXMLNode, oShop)
                Case "Jobs"
                    mbGetMemo(oXMLDOM, oXMLNode, oShop, "Jobs", ASPWebShopEnum.wfEnumMemoType.wfMemoTypeJobs)
                Case "Mess"
                    mbGetMemo(oXMLDOM, oXMLNode, oShop, "Mess", ASPWebShopEnum.wfEnumMemoType.wfMemoTypeMess)
                Case "Press"
                    mbGetMemo(oXMLDOM, oXMLNode, oShop, "Press", ASPWebShopEnum.wfEnumMemoType.wfMemoTypePress)
                Case "Thanks"
                    mbGetMemo(oXMLDOM, oXMLNode, oShop, "Thanks", ASPWebShopEnum.wfEnumMemoType.wfMemoTypeThanks)
                Case "SearchPage"
                    mbGetSearchPage(oXMLDOM, oXMLNode, oShop)
                Case "TaxClass"
                    mbGetTaxClass(oXMLDOM, oXMLNode, oShop)
                Case "MessageText"
                    mbGetMessageText(oXMLDOM, oXMLNode, oShop)
                Case "Metatags"
                    mbGetMetatags(oXMLDOM, oXMLNode, oShop)
                Case "AdditionalPart1"
                    ' Both additional parts use one helper. The trailing 1 or 2 selects the part,
                    ' so a third part would need both a new Case and a new index.
                    mbGetAdditionalPart(oXMLDOM, oXMLNode, oShop, 1)
                Case "AdditionalPart2"
                    mbGetAdditionalPart(oXMLDOM, oXMLNode, oShop, 2)
                Case "OrderAttributes"
                    mbGetOrderAttributes(oXMLDOM, oXMLNode, oShop)
            End Select

            ' The whole document is serialised, not just the section, so the caller always gets
            ' the Param wrapper around the helper's output.
            Return oXMLDOM.xml
        Catch ex As Exception
            ' This value is never returned, because the Throw follows directly. Callers see only a
            ' wfAppException whose message is the German prefix plus the original message, and the
            ' original exception is not attached.
            gsXMLLoadConfiguration = ""
            Throw New dorrador.Sys.Tools.wfAppException("Fehler bei XML Laden:" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Writes back every configuration section found in a Call/Params/Param request for one shop,
    ''' then refreshes the shop cache. On success the result is True. Any failure is logged and
    ''' rethrown rather than reported as False.
    ''' </summary>
    Public Function gbSaveConfiguration(ByVal oClientInfo As ClientInfo, ByVal lShopID As Integer, ByVal oXMLDOM As dorrador.Sys.Xml.XmlDocument) As Boolean
        Dim oNode As dorrador.Sys.Xml.XmlNode = Nothing
        Dim oShop As ASPWebShopItem = Nothing

        Try
            oShop = New ASPWebShopItem
            oShop.lShopID = lShopID
            oShop.oClientInfo = oClientInfo
            ' Unlike loading, no property cache is built here, and only the shop, client and
            ' internal language are set before the section saves.
            oShop.sLanguage = oShop.sLanguageInternal
            ' A Nothing document skips every section, but the cache refresh after the If still
            ' runs.
            If Not oXMLDOM Is Nothing Then
                ' Each lookup targets one section under Call/Params/Param. A section missing from
                ' the request yields Nothing, which is passed to its helper unchanged.
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/AGB")
                ' The result is overwritten by every helper call, so individual helper results
                ' never decide the outcome. Only the final True, or the exception path, does.
                gbSaveConfiguration = mbSaveMemo(oNode, oShop, ASPWebShopEnum.wfEnumMemoType.wfMemoTypeAGB)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/WRR")
                gbSaveConfiguration = mbSaveMemo(oNode, oShop, ASPWebShopEnum.wfEnumMemoType.wfMemoTypeWRR)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/News")
                gbSaveConfiguration = mbSaveMemo(oNode, oShop, ASPWebShopEnum.wfEnumMemoType.wfMemoTypeNews)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/Contact")
                gbSaveConfiguration = mbSaveMemo(oNode, oShop, ASPWebShopEnum.wfEnumMemoType.wfMemoTypeContact)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/Mail")
                gbSaveConfiguration = mbSaveMemo(oNode, oShop, ASPWebShopEnum.wfEnumMemoType.wfMemoTypeMailFooter)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/Help")
                gbSaveConfiguration = mbSaveMemo(oNode, oShop, ASPWebShopEnum.wfEnumMemoType.wfMemoTypeHelp)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/Info")
                gbSaveConfiguration = mbSaveMemo(oNode, oShop, ASPWebShopEnum.wfEnumMemoType.wfMemoTypeInfo)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/ShoppingCart")
                gbSaveConfiguration = mbSaveShop(oNode, oShop)

                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/Link")
                gbSaveConfiguration = mbSaveLink(oNode, oShop)

                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/General")
                gbSaveConfiguration = mbSaveGeneral(oNode, oShop)

                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/NavigationActionGeneral")
                gbSaveConfiguration = mbSaveNavigationAction(oNode, oShop, wfEnumNavigationActions.wfNavigationActionsGeneral)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/NavigationActionExternal")
                gbSaveConfiguration = mbSaveNavigationAction(oNode, oShop, wfEnumNavigationActions.wfNavigationActionsExternal)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/NavigationActionProducts")
                gbSaveConfiguration = mbSaveNavigationAction(oNode, oShop, wfEnumNavigationActions.wfNavigationActionsProducts)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/NavigationActionCatalogs")
                gbSaveConfiguration = mbSaveNavigationAction(oNode, oShop, wfEnumNavigationActions.wfNavigationActionsCatalogs)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/NavigationActionForms")
                gbSaveConfiguration = mbSaveNavigationAction(oNode, oShop, wfEnumNavigationActions.wfNavigationActionsForms)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/NavigationActionBlockTexts")
                gbSaveConfiguration = mbSaveNavigationAction(oNode, oShop, wfEnumNavigationActions.wfNavigationActionsBlockTexts)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/NavigationDesign")
                gbSaveConfiguration = mbSaveNavigationDesign(oNode, oShop)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/NavigationGeneral")
                gbSaveConfiguration = mbSaveNavigationGeneral(oNode, oShop)

                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/ProductGroups")
                gbSaveConfiguration = mbSaveProductGroups(oNode, oShop)

                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/ProductHierarchy")
                gbSaveConfiguration = mbSaveProductHierarchy(oNode, oShop)

                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/Products")
                gbSaveConfiguration = mbSaveProducts(oNode, oShop)

                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/ProductDetails")
                gbSaveConfiguration = mbSaveProductDetails(oNode, oShop)

                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/Configuration")
                gbSaveConfiguration = mbSaveConfiguration(oNode, oShop)

                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/MainLayout")
                gbSaveConfiguration = mbSaveMainLayout(oNode, oShop)

                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/DetailElse")
                gbSaveConfiguration = mbSaveDetailElse(oNode, oShop)

                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/Payment")
                gbSaveConfiguration = mbSavePayment(oNode, oShop)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/Shipment")
                gbSaveConfiguration = mbSaveShipment(oNode, oShop)

                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/B2BLogin")
                gbSaveConfiguration = mbSaveB2BLogin(oNode, oShop)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/B2BLoginPage")
                gbSaveConfiguration = mbSaveB2BLoginPage(oNode, oShop)

                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/Language")
                gbSaveConfiguration = mbSaveLanguage(oNode, oShop)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/QuantityAvailable")
                gbSaveConfiguration = mbSaveQuantityAvailable(oNode, oShop)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/AddIns")
                gbSaveConfiguration = mbSaveAddIns(oNode, oShop)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/PWDMessage")
                gbSaveConfiguration = mbSaveMemo(oNode, oShop, ASPWebShopEnum.wfEnumMemoType.wfMemoTypePWDMessage)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/Feedback")
                gbSaveConfiguration = mbSaveMemo(oNode, oShop, ASPWebShopEnum.wfEnumMemoType.wfMemoTypeFeedback)

                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/ExternalSites")
                gbSaveConfiguration = mbSaveExternalSites(oNode, oShop)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/ListPages")
                gbSaveConfiguration = mbSaveListPages(oNode, oShop)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/Jobs")
                gbSaveConfiguration = mbSaveMemo(oNode, oShop, ASPWebShopEnum.wfEnumMemoType.wfMemoTypeJobs)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/Mess")
                gbSaveConfiguration = mbSaveMemo(oNode, oShop, ASPWebShopEnum.wfEnumMemoType.wfMemoTypeMess)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/Press")
                gbSaveConfiguration = mbSaveMemo(oNode, oShop, ASPWebShopEnum.wfEnumMemoType.wfMemoTypePress)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/Thanks")
                gbSaveConfiguration = mbSaveMemo(oNode, oShop, ASPWebShopEnum.wfEnumMemoType.wfMemoTypeThanks)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/SearchPage")
                gbSaveConfiguration = mbSaveSearchPage(oNode, oShop)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/TaxClass")
                gbSaveConfiguration = mbSaveTaxClass(oNode, oShop)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/MessageText")
                gbSaveConfiguration = mbSaveMessageText(oNode, oShop)
                ' SpecialLayout is saved here but has no matching key in gsXMLLoadConfiguration.
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/SpecialLayout")
                gbSaveConfiguration = mbSaveSpecialLayout(oNode, oShop)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/Metatags")
                gbSaveConfiguration = mbSaveMetatags(oNode, oShop)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/AdditionalPart1")
                gbSaveConfiguration = mbSaveAdditionalPart(oNode, oShop, 1)
                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/AdditionalPart2")
                gbSaveConfiguration = mbSaveAdditionalPart(oNode, oShop, 2)

                oNode = oXMLDOM.selectSingleNode("//Call/Params/Param/OrderAttributes")
                gbSaveConfiguration = mbSaveOrderAttributes(oNode, oShop)

            End If

            ' The cache is refreshed once, after all sections, so it reflects every change in the
            ' request. An exception in any earlier section skips this refresh. Sections saved
            ' before that exception are not undone by this method.
            mbSaveCache(oShop)

            gbSaveConfiguration = True

        Catch ex As Exception
            gbSaveConfiguration = False
            ' The message is logged first. If a section lookup had already happened, the XML of
            ' the last selected node is logged too, which shows the section being handled, or the
            ' last one looked up.
            oShop.oClientInfo.LogSysEvent(ex.Message)
            If Not oNode Is Nothing Then oShop.oClientInfo.LogSysEvent(oNode.xml)
            ' The error is rethrown with a German prefix, so the False set just above never
            ' reaches the caller.
            Throw New dorrador.Sys.Tools.wfAppException("Fehler bei XML speichern:" & ex.Message)
        End Try


    End Function
    ''' <summary>
    ''' Rebuilds the per-language rows of one catalog for shop 1 and stores rendered product-detail
    ''' HTML in each. It returns True when all languages succeed, and False when sID is not a whole
    ''' number or any step throws.
    ''' </summary>
    Public Function gbSaveSpecialDetail(ByVal oClientInfo As ClientInfo, ByVal sEntity As String, ByVal sID As String) As Boolean
        Dim oShop As ASPWebShopItem = Nothing
        Dim lCatalogID As Long
        ' The text must parse as a Long before any database work. For example "42" passes, while
        ' "12a" returns False with nothing deleted. Only the original string sID is used
        ' afterwards.
        If Not Long.TryParse(sID, lCatalogID) Then Return False
        Try

            oShop = New ASPWebShopItem
            ' The shop is fixed to ID 1 here, matching the literal WebShopID=1 in the delete
            ' below.
            oShop.lShopID = 1
            oShop.oClientInfo = oClientInfo
            oShop.sLanguage = oShop.sLanguageInternal
            ' Modulation is read from the tdWebshop row of this shop before rendering, so the
            ' detail generator sees it.
            oShop.sModulation = gsGetDBValue(oShop.oClientInfo, "Modulation", "tdWebshop", "WebshopID=" & oShop.lShopID, "", wfEnumDataSources.wfDataSourceData)

            ' Every language row of the shop drives one iteration of the loop below.
            Dim oRecLanguages As Recordset = grsGetDBRecordset(oShop.oClientInfo, "ShopLanguage", "tdWebshopLanguages", "WebShopID=" & oShop.lShopID, "", "", wfEnumDataSources.wfDataSourceData)


            ' Existing rows for this catalog are removed first, so the inserts below cannot create
            ' duplicates for a language. If the language list is empty, the catalog is left with
            ' no rows.
            glDBDelete(oClientInfo, "tdWebshopLanguagesCatalogs", "WebShopID=1 AND CatalogID=" & sID)

            Do While Not oRecLanguages.EOF
                Dim sDetail As String = ""
                oShop.sLanguage = gsCStr(oRecLanguages("ShopLanguage").Value)
                ' bSaveforCache stays True only while this language's detail is rendered, and is
                ' reset at the end of each iteration.
                oShop.bSaveforCache = True
                oShop.sShop = gsCStr(oShop.lShopID)
                ' The client ID is switched to the shop's cache client ID before rendering, and it
                ' is not restored after the loop.
                oShop.oClientInfo.sClientID = oShop.wfCacheClientID
                ' The $n$ placeholders are filled by text replacement. With shop 1, language "en"
                ' and sID "42" this becomes VALUES(1,'en',42).
                Dim sSql As String = "INSERT INTO tdWebshopLanguagesCatalogs(WebShopID,ShopLanguage,CatalogID) VALUES($1$,'$2$',$3$)"
                sSql = Replace(sSql, "$1$", gsCStr(oShop.lShopID))
                sSql = Replace(sSql, "$2$", oShop.sLanguage)
                sSql = Replace(sSql, "$3$", sID)

                glDBExecute(oClientInfo, sSql)


                oShop.lType = ASPWebShopEnum.wfEnumActionType.wfActionProductDetails

                ' Only the entity "ProductCatalogs" sets the content table. Any other entity keeps
                ' whatever table the shop item already holds.
                If sEntity = "ProductCatalogs" Then
                    oShop.sProductDetailContentTable = "tdWebShopContentCatalogs"

                End If
                ' The catalog ID is passed as the content table clause, so the detail is rendered
                ' for this catalog.
                oShop.sProductDetailContentTableClause = sID
                sDetail = ASPWebShopDetail.gsGetDetail(oShop)


                ' The update's WHERE matches the row inserted just above, by shop, language and
                ' catalog. The insert must therefore come first, or no row would receive the HTML.
                gbUpdateMemo(oShop.oClientInfo, "tdWebshopLanguagesCatalogs", "HTMLDetailProductDetailCache", sDetail, "WebShopID=" & oShop.lShopID & " AND ShopLanguage = '" & oShop.sLanguage & "' AND CatalogID=" & sID)
                oShop.bSaveforCache = False
                ' The loop advances only after the update, so each language gets exactly one
                ' insert and one cache update.
                oRecLanguages.MoveNext()
            Loop

            ' True is also returned when the shop has no languages, in which case only the delete
            ' took effect.
            Return True



        Catch ex As Exception
            ' Unlike the other methods, errors here are logged and not rethrown, so callers must
            ' check the Boolean result.
            gbSaveSpecialDetail = False
            oShop.oClientInfo.LogSysEvent(ex.Message)
        End Try

    End Function
End Class
