' Builds the full HTML page of the web shop for one request and writes it to the response.
' gbWriteTable collects the posted form fields and reads the shop, type, parameter, group and
' language from the query string, or from the last PathInfo segment when Shop and ClientID are
' both empty. It then settles the action type through database lookups, shop actions and a B2B
' login gate, and loads the language's HTML templates into the shared ASPWebShopItem through
' mSetShopInfo. Next it builds a skeleton of dollar-delimited placeholders, either from
' msGetLinks, msGetCompleteList or a default table, and replaces each placeholder and cache token
' in a fixed order. When chkSSL is posted over plain HTTP, the finished page is stored in the
' client value "WebShopCache" and the browser is redirected; a request of the cache action type
' writes that stored page instead of building one.
Option Strict Off
Option Explicit On
Imports System.Web
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Main
Imports dorrador.Sys.Document
Imports dorrador.FrontendSystem.AspTools

''' <summary>
''' Every helper here receives the same ASPWebShopItem, which carries the request objects, the
''' resolved action state and the cached templates from one step to the next.
''' </summary>
Public Class ASPWebShopTable

    ''' <summary>
    ''' Runs the whole page pipeline for one request and returns True when it finishes. Any
    ''' exception thrown outside the local Try blocks propagates to the caller. On the non-HTTPS
    ''' chkSSL path the response ends at Redirect.
    ''' </summary>
    Public Function gbWriteTable(ByVal oClientInfo As ClientInfo, ByVal oRequest As HttpRequest, _
                                 ByVal oServer As HttpServerUtility, ByVal oResponse As HttpResponse) As Boolean

        Dim sKey As String

        Dim asItems() As String
        Dim asGroups() As String
        Dim asPath() As String

        Dim bShowComplete As Boolean

        Dim colFormParam As Collection
        Dim i As Integer
        Dim oTemp As DynamicObject

        ' Collects the page skeleton before any placeholder is resolved. Its text is copied into
        ' sHTMLAll at the end of the build.
        Dim sHTML As New FastString

        Dim sFormParam As ASPWebShopFormParam = Nothing

        Dim oItem As ASPWebShopItem

        Dim sAction, sRes, sParam, sAdd As String

        Dim sSSL As String

        Dim sBodyInfo As String

        Dim dSdate1, dSdate2 As DateTime

        Dim sLanguage As String = ""

        Dim sPath As String
        Dim sHTMLAll As String

        sRes = ""

        Dim sClientID As String

        sClientID = ""
        sSSL = ""

        Dim sSearchProducts As String

        Dim sDeep As String

        oTemp = New DynamicObject()

        Dim sLanguageActiveIntern As String = ""

        dSdate1 = DateTime.Now

        ' The item is the shared state of the request. Request, server and response are attached
        ' first because the form loop below reads the form through oItem.oRequest.
        oItem = New ASPWebShopItem()
        With oItem
            .oRequest = oRequest
            .oServer = oServer
            .oResponse = oResponse
        End With


        ' Posted form values, keyed by field name. The finished collection is handed to the item
        ' as colFormParameter, and the chkSSL lookup near the end reads from it.
        colFormParam = New Collection()

        ' For each posted field name, all of its values are joined with "$;$". For example, the
        ' values "a" and "b" become "a$;$b".
        For Each sKey In oItem.oRequest.Form
            sFormParam = New ASPWebShopFormParam()
            asItems = Split(sKey, ".")
            ' A name starting with CMD, in any case, is keyed only by the text before its first
            ' dot. An image button's "cmdX.x" and "cmdX.y" therefore both map to "cmdX". The
            ' second Add raises a duplicate-key error, which is swallowed, so the first value
            ' posted is the one kept.
            If UCase(Left(sKey, 3)) = "CMD" Then
                sFormParam.sKey = asItems(0)
                sParam = ""
                asGroups = oItem.oRequest.Form.GetValues(sKey)
                For i = 0 To UBound(asGroups)
                    If sParam <> "" Then
                        sParam = sParam & "$;$"
                    End If
                    sParam = sParam & asGroups(i)
                Next i
                sFormParam.sValue = sParam
                Try 'Achtung Testzweck
                    colFormParam.Add(sFormParam, asItems(0))
                Catch
                End Try
            Else
                ' Any other field is keyed by its full name, and its Add is not wrapped in Try.
                sFormParam.sKey = sKey
                sParam = ""
                asGroups = oItem.oRequest.Form.GetValues(sKey)
                For i = 0 To UBound(asGroups)
                    If (sParam <> "") Then
                        sParam = sParam & "$;$"
                    End If
                    sParam = sParam & asGroups(i)
                Next i
                sFormParam.sValue = sParam
                colFormParam.Add(sFormParam, sFormParam.sKey)
            End If
            ' Resetting here guarantees that sFormParam is Nothing after the loop. The chkSSL test
            ' near the end relies on this: if the lookup there throws for a missing key, no
            ' leftover field is mistaken for the checkbox.
            sFormParam = Nothing
        Next sKey

        With oItem
            .oClientInfo = oClientInfo
            .sShop = oItem.oRequest.QueryString("Shop")
            sClientID = oItem.oRequest.QueryString("ClientID")

            ' When set, the page body becomes the flat list of catalogs and products built by
            ' msGetCompleteList, in place of the normal layout.
            bShowComplete = gbCBool(oItem.oRequest.QueryString("ShowComplete"))

            ' Legacy addressing encodes everything in the page name. For example, PathInfo
            ' "/a/7__Shop1__9__45__EN.asp" is cut at the first dot and then at the last slash,
            ' giving "7__Shop1__9__45__EN". Splitting that on "__" yields the shop "Shop1", the
            ' type 9, the param "45" and the language "EN"; element 0 is ignored. Too few parts or
            ' a non-numeric type throw, and the exception is swallowed, so whatever fields were
            ' set before the failure stay set.
            If .sShop = "" And sClientID = "" Then
                ' For Legacy
                Try
                    ' Pfad der gerufenen Page lesen
                    sPath = oItem.oRequest.PathInfo
                    ' Pagename rausnehmen
                    asPath = Split(sPath, ".")
                    ' Any dot in the directory part of the path also cuts here, because the split
                    ' on "." happens before the split on "/".
                    sPath = asPath(0)
                    ' Pfadteile aufziehen
                    asPath = Split(sPath, "/")
                    ' den letzten Pfadteil lesen
                    sPath = asPath(asPath.Length - 1)
                    ' Nach Berechnung des Namens (ClientID__Shop__Type__Param.asp)
                    asPath = Split(sPath, "__")
                    ' Daten lesen und darstellen
                    .sShop = asPath(1)
                    .lType = CInt(asPath(2))
                    .sParam = asPath(3)
                    .sLanguage = asPath(4)
                    ' For a product listing, the legacy parameter is also the group, which later
                    ' steps read from sGroup.
                    If .lType = ASPWebShopEnum.wfEnumActionType.wfActionProducts Then
                        .sGroup = .sParam
                    End If
                Catch ex As Exception

                End Try
            Else
                .sParam = oItem.oRequest.QueryString("Param")
                .sGroup = oItem.oRequest.QueryString("Group")
                ' CInt needs a numeric Type on this path. An empty or non-numeric value raises an
                ' exception that is not caught here.
                .lType = CInt(oItem.oRequest.QueryString("Type"))
                .sLanguage = oItem.oRequest.QueryString("Language")
                .sPage = oItem.oRequest.QueryString("Page")
            End If
            ' Deep carries a readable key, used only when Param is empty: a product number for
            ' product and detail types, or a catalog name for product listings.
            sDeep = oItem.oRequest.QueryString("Deep")

            If sDeep <> "" Then
                Select Case .lType
                    Case ASPWebShopEnum.wfEnumActionType.wfActionProductDetails, ASPWebShopEnum.wfEnumActionType.wfActionProduct
                        If .sParam = "" Then
                            ' The product number is resolved to a ProductID, but only among
                            ' products that also have a row in tdWebshopProducts. The default 0
                            ' comes back as the string "0", which means no match.
                            .sParam = gsCStr(glGetDBValue(oClientInfo, "tdProducts.ProductID", "tdProducts inner join tdWebshopProducts on tdProducts.productID = tdWebshopProducts.ProductID", "tdProducts.ProductNumber=" & gsStr2Sql(sDeep), 0, wfEnumDataSources.wfDataSourceData))
                            ' No match falls back to the start page with an empty parameter. A
                            ' match always ends up as the product detail type, even when the
                            ' request asked for wfActionProduct.
                            If .sParam = "0" Then
                                .lType = ASPWebShopEnum.wfEnumActionType.wfActionStart
                                .sParam = ""
                            Else
                                .lType = ASPWebShopEnum.wfEnumActionType.wfActionProductDetails
                            End If
                        End If
                    Case ASPWebShopEnum.wfEnumActionType.wfActionProducts
                        If .sParam = "" Then
                            ' The catalog name is resolved to a CatalogID, which serves as both
                            ' parameter and group. An unknown name falls back to the start page.
                            .sParam = gsCStr(glGetDBValue(oClientInfo, "CatalogID", "tdProductCatalogs", "CatalogName=" & gsStr2Sql(sDeep), 0, wfEnumDataSources.wfDataSourceData))
                            .sGroup = .sParam
                            If .sParam = "0" Then
                                .lType = ASPWebShopEnum.wfEnumActionType.wfActionStart
                                .sParam = ""
                            Else
                                .lType = ASPWebShopEnum.wfEnumActionType.wfActionProducts
                            End If
                        End If
                End Select
            End If

            Select Case .lType
                Case ASPWebShopEnum.wfEnumActionType.wfActionProductDetails
                    ' Every detail request is checked against the shop's product list. The
                    ' parameter is rewritten to the ProductID found, or to "0" when the numeric
                    ' form of the parameter matches no webshop product.
                    .sParam = gsCStr(glGetDBValue(oClientInfo, "tdProducts.ProductID", "tdProducts inner join tdWebshopProducts on tdProducts.productID = tdWebshopProducts.ProductID", "tdProducts.ProductID=" & glCInt(.sParam), 0, wfEnumDataSources.wfDataSourceData))
                    ' A missing product shows the product list of the current group when one is
                    ' known, and the start page otherwise.
                    If .sParam = "0" Then
                        If .sGroup <> "" Then
                            .lType = ASPWebShopEnum.wfEnumActionType.wfActionProducts
                            .sParam = .sGroup
                        Else
                            .lType = ASPWebShopEnum.wfEnumActionType.wfActionStart
                            .sParam = ""
                        End If
                    End If
            End Select

            .lReport = gsCStr(0)

            ' Without a language, the item's internal language is tried first. If that language's
            ' entry in colLanguages gives an empty string, the ShopLanguage of a
            ' tdWebShopLanguages row read with no filter is taken. An exception during that lookup
            ' leaves the internal language in place.
            If .sLanguage = "" Then
                .sLanguage = oItem.sLanguageInternal
                Try
                    sLanguage = gsCStr(oItem.colLanguages(.sLanguage))
                    If sLanguage = "" Then
                        .sLanguage = gsGetDBValue(oClientInfo, "ShopLanguage", _
                                                  "tdWebShopLanguages", "", _
                                                  "", wfEnumDataSources.wfDataSourceData)
                    End If
                Catch

                End Try
            Else
                ' A requested language with no tdWebShopLanguages row goes through the same
                ' fallback as a missing language.
                If Not gbDBExists(oClientInfo, "ShopLanguage", "tdWebShopLanguages", _
                                  "ShopLanguage=" & gsStr2Sql(.sLanguage), 2) Then
                    .sLanguage = oItem.sLanguageInternal
                    Try
                        sLanguage = gsCStr(oItem.colLanguages(.sLanguage))
                        If sLanguage = "" Then
                            .sLanguage = gsGetDBValue(oClientInfo, "ShopLanguage", _
                                                      "tdWebShopLanguages", "", _
                                                      "", wfEnumDataSources.wfDataSourceData)
                        End If
                    Catch

                    End Try
                End If
            End If
            ' These flags are reset for every page render. The parsed form collection is handed
            ' over for the action handlers and the chkSSL check.
            .bMail = False
            .bTextOnly = False
            .colFormParameter = colFormParam
            ' These IDs of external sites replace the link list or detail part with fetched
            ' content. A value of 0 means none. For the start page, mSetExternalSiteIDs can still
            ' override them with nonzero IDs.
            If (oRequest.QueryString("ExternalDetail") <> "") Then
                .lExternalDetail = glCInt(oRequest.QueryString("ExternalDetail"))
            Else
                .lExternalDetail = 0
            End If
            If (oRequest.QueryString("ExternalLinklist") <> "") Then
                .lExternalLinkList = glCInt(oRequest.QueryString("ExternalLinklist"))
            Else
                .lExternalLinkList = 0
            End If
            ' DetailOnly is set only when the parameter is present, so otherwise the item keeps
            ' its own default. Any nonzero number turns it on.
            If gsCStr(oRequest.QueryString("DetailOnly")) <> "" Then
                .bDetailOnly = glCInt(oRequest.QueryString("DetailOnly")) <> 0
            End If


        End With
        ' This must run after the language is final, because the shop row and all HTML templates
        ' are chosen by sLanguage. When no shop row qualifies, lShopID stays -1.
        mSetShopInfo(oItem)

        ' With no stored tax client value, the tax settings come from gbSetTaxInformation, using
        ' the customer in the Template_WebShopCustomer property. Otherwise the tax, net-price
        ' flag, country, price list and shipment type are restored from the client values of
        ' earlier requests.
        If ClientValues.gsGetClientValue(oItem.oClientInfo, oItem.wfClientValueTax, "") = "" Then
            ASPWebShopShoppingCart.gbSetTaxInformation(oItem, GeneralProperties.glGetGeneralProperty(oItem.oClientInfo, "Template_WebShopCustomer"))
        Else
            oItem.lCustomerTax = ClientValues.glGetClientValue(oItem.oClientInfo, oItem.wfClientValueTax)
            oItem.sCustomerTaxEUCountry = ClientValues.gsGetClientValue(oItem.oClientInfo, oItem.wfClientValueTaxEUCountry)
            ' A stored price type is read as a number, and any nonzero value means net prices.
            oItem.bNet = ClientValues.glGetClientValue(oItem.oClientInfo, oItem.wfClientValueTaxPriceType) <> 0
            oItem.sCustomerCountry = ClientValues.gsGetClientValue(oItem.oClientInfo, oItem.wfClientValueCustomerCountry)
            oItem.lPriceList = ClientValues.glGetClientValue(oItem.oClientInfo, oItem.wfClientValuePriceListID, 0)
            oItem.sShipmentType = ClientValues.gsGetClientValue(oItem.oClientInfo, oItem.wfClientValueShipmentType, "")
        End If
        ' The country falls back first to the country flagged Webshopdefault=-1, then to the first
        ' country by description. The ordering is passed inside the table argument because no
        ' filter is given.
        If oItem.sCustomerCountry = "" Then
            oItem.sCustomerCountry = gsGetDBValue(oItem.oClientInfo, "CountryID", _
                                                  "tdCountries", "Webshopdefault=-1", _
                                                  "", wfEnumDataSources.wfDataSourceData)
        End If
        If oItem.sCustomerCountry = "" Then
            oItem.sCustomerCountry = gsGetDBValue(oItem.oClientInfo, "CountryID", _
                                                  "tdCountries order by CountryDesc", "", _
                                                  "", wfEnumDataSources.wfDataSourceData)
        End If

        colFormParam = Nothing

        ' A cache request skips all action handling and layout building. Its HTML comes from the
        ' client value stored by an earlier chkSSL redirect.
        If Not oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionCache Then
            ' The language is remembered so that a change made by an action handler can be
            ' detected, and the templates reloaded, further down.
            sLanguageActiveIntern = oItem.sLanguage
            ' With no explicit type, the action is derived by ASPShopAction.gSetRunAction, and
            ' lType is re-checked after each step. A successful B2B logoff leads to the start
            ' page. A type that is still none gets an add-in default, then becomes a product
            ' listing if search text is present.
            If oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionNone Then
                ASPShopAction.gSetRunAction(oItem)
                If oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionB2BLogoff Then 'Abmeldeaktion
                    If ASPWebShopB2B.gbRunLogoff(oItem) Then
                        oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionStart
                    End If
                End If
                If oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionNone Then
                    ASPWebShopAddIns.gbSetAddDefaultInAction(oItem)
                End If
                If oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionNone And oItem.sSearchProducts <> "" Then
                    oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionProducts
                End If
            Else
                ' An explicit product listing clears the stored search client value.
                If oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionProducts Then
                    ClientValues.gbClearClientValue(oItem.oClientInfo, oItem.wfClientValueSearch)
                End If
                ' Add-in requests also go through gSetRunAction and the logoff check, like
                ' requests with no type.
                If oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionAddin Then
                    ASPShopAction.gSetRunAction(oItem)
                    If oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionB2BLogoff Then 'Abmeldeaktion
                        If ASPWebShopB2B.gbRunLogoff(oItem) Then
                            oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionStart
                        End If
                    End If
                End If
            End If
            ' Without a valid B2B login, every type except the public pages named here is replaced
            ' by the B2B login page. The public pages are AGB, contact, info, jobs, mess, press,
            ' link, news, feedback, password mail, service and WRR.
            If Not ASPWebShopB2B.gbLoginOK(oItem) Then
                If Not oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionAGB Then
                    If Not oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionContact Then
                        If Not oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionInfo Then
                            If Not oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionJobs Then
                                If Not oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionMess Then
                                    If Not oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionPress Then
                                        If Not oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionLink Then
                                            If Not oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionNews Then
                                                If Not oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionFeedback Then
                                                    If Not oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionSendPWD Then
                                                        If Not oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionService Then
                                                            If Not oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionWRR Then
                                                                oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionB2BLogin
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' The templates are reloaded only when an action changed the language, because
            ' mSetShopInfo queries the database.
            If Not sLanguageActiveIntern = oItem.sLanguage Then
                mSetShopInfo(oItem)
            End If
            ' The add-in default gets another chance if the type is still none after the login
            ' gate.
            If oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionNone Then
                ASPWebShopAddIns.gbSetAddDefaultInAction(oItem)
            End If
            ' The start page reads its configured start action. A start action of subgroups turns
            ' the page into the product list of the default group, provided that property is set.
            ' The external site IDs are looked up from the start action in either case.
            If oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionStart Then
                oItem.lStartAction = glGetDBValue(oItem.oClientInfo, "ActionID", "tdWebShopStartAction", "WebShopID=" & CStr(oItem.lShopID), 0, wfEnumDataSources.wfDataSourceData)
                If oItem.lStartAction = ASPWebShopEnum.wfEnumStartActionType.wfStartActionSubGroups Then
                    oItem.sParam = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropWebshopDefaultGroupID, 0)
                    If oItem.sParam <> "" Then
                        oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionProducts
                        oItem.sGroup = oItem.sParam
                    End If
                End If
                mSetExternalSiteIDs(oItem)
            End If
            ' Product details may use a catalog-specific detail template in place of the shop-wide
            ' one.
            If oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionProductDetails Then
                mSetShopInfoProductDetail(oItem)
            End If

            ' The form target is built from cache tokens, not real values, and the later
            ' replacements turn them into the current client, shop, group and language. Type is
            ' always none and Param always empty, so a posted form is dispatched from its form
            ' fields. Only Page is URL-encoded here.
            sAction = oItem.wfWebshopFile & "?ClientID=$1$&Shop=$2$&Type=$3$&Param=$4$&Group=$5$&Language=$6$&Page=$7$"
            sAction = Replace(sAction, "$1$", oItem.wfCacheClientID)
            sAction = Replace(sAction, "$2$", oItem.wfCacheShopID)
            sAction = Replace(sAction, "$3$", gsCStr(ASPWebShopEnum.wfEnumActionType.wfActionNone))
            sAction = Replace(sAction, "$4$", "")
            sAction = Replace(sAction, "$5$", oItem.wfCacheGroup)
            sAction = Replace(sAction, "$6$", oItem.wfCacheLanguage)
            sAction = Replace(sAction, "$7$", HttpUtility.UrlEncode(gsCStr(oItem.sPage)))

            'Tabelle für Start Seite aufbauen
            If oItem.lShopID = -1 Then
                sHTML.bAppend(msWriteEmptyShop(oItem))
            Else
                sBodyInfo = msGetBodyInfo(oItem)
                sHTML.bAppend("<HEAD>" & StringFunctions.vbCrLf)
                sHTML.bAppend("<meta HTTP-EQUIV=""Content-Type"" CONTENT=""text/html; CHARSET=utf-8"">" & StringFunctions.vbCrLf)
                ' This marker is filled near the end with the "Head" text that HeadTag event
                ' handlers supply, or removed if they supply none.
                sHTML.bAppend("$EventHeadTag$" & StringFunctions.vbCrLf)
                ' This metatag token is resolved later, from sHTMLMetatag when that is set and
                ' from msGetMetatag otherwise.
                sHTML.bAppend(oItem.wfCacheMetatag & StringFunctions.vbCrLf)
                sHTML.bAppend("</HEAD>" & StringFunctions.vbCrLf)
                If oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropWebShopTitle) <> "" Then
                    sHTML.bAppend("<TITLE>" & StringFunctions.vbCrLf)
                    sHTML.bAppend(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropWebShopTitle))
                    sHTML.bAppend("</TITLE>" & StringFunctions.vbCrLf)
                End If
                sHTML.bAppend("<BODY " & sBodyInfo & " LEFTMARGIN=""0"" RIGHTMARGIN=""0"" BOTTOMMARGIN=""0""  TOPMARGIN=""0"" >" & StringFunctions.vbCrLf)
                ' The item needs the form target before any part is rendered, because the detail,
                ' search and country-change forms all post to oItem.sAction.
                oItem.sAction = sAction
                ' A non-empty complete list takes the place of the layout, because msGetLinks is
                ' then skipped and the list is appended as the body.
                If bShowComplete Then
                    sRes = msGetCompleteList(oItem)
                End If
                ' Without a Company property, the style block comes from the HTMLStyles template
                ' or is generated. With one, the CustomDataBase property text is appended in its
                ' place.
                If oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropCompany) = "" Then
                    If Not oItem.sHTMLStyleCache = "" Then
                        sHTML.bAppend(oItem.sHTMLStyleCache)
                    Else
                        sHTML.bAppend(ASPWebShopStyles.gsGetStyles(oItem))
                    End If
                Else
                    sHTML.bAppend(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropCustomDataBase))
                End If

                ' msGetLinks returns an empty string when content layouts are not allowed or none
                ' exist. The default three-part table is then built below.
                If sRes = "" Then
                    sRes = msGetLinks(oItem)
                End If
                ' In DetailOnly mode the default table is always used, even when a layout exists,
                ' so that header and link list can be left out.
                If sRes <> "" And Not (oItem.bDetailOnly) Then
                    sHTML.bAppend(sRes)
                Else
                    sAdd = ""
                    Dim strBorderAlign As String
                    ' The BorderAlign property is used as the table width, and an alignment is
                    ' added only when it is set. For example, "800" and "center" give width="800"
                    ' align="center". With no BorderAlign the width is 100%.
                    strBorderAlign = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropBorderAlign, 0)
                    If strBorderAlign <> "" Then
                        Dim strAlign As String
                        strAlign = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropBorderAlignment, 0)
                        sAdd = " align=""" & strAlign & """ "
                    Else
                        strBorderAlign = "100%"
                    End If

                    sHTML.bAppend("<TABLE cellPadding=""0"" cellSpacing=""0"" border=""" & oItem.sDebugBorder & """ width=""" & strBorderAlign & """ " & sAdd & " height=""100%"" class=""clsTABLEShop"">" & StringFunctions.vbCrLf)
                    ' DetailOnly leaves out the header row and the link list cell, so only the
                    ' detail placeholder remains.
                    If Not oItem.bDetailOnly Then
                        sHTML.bAppend("<TR>")
                        sHTML.bAppend("<!-- BEGIN Header -->" & StringFunctions.vbCrLf)
                        sHTML.bAppend("<TD colspan=2 CLASS=""" & oItem.wfStyleMasterHeader & """ VALIGN=""TOP""  width=""100%"">" & StringFunctions.vbCrLf)
                        ' Each part is marked by its wfEnumDetailPart value between dollar signs.
                        ' The passes after the build search for exactly this form.
                        sHTML.bAppend("$" & ASPWebShopEnum.wfEnumDetailPart.wfDetailPartHeader & "$")
                        sHTML.bAppend("</TD>" & StringFunctions.vbCrLf)
                        sHTML.bAppend("<!-- END Header -->" & StringFunctions.vbCrLf)
                        sHTML.bAppend("</TR>")
                    End If
                    sHTML.bAppend("<TR valign=""TOP"">")
                    sHTML.bAppend("<TD height=""100%"" valign=""TOP"">")
                    sHTML.bAppend("<TABLE cellPadding=""0"" cellSpacing=""0"" border=""" & oItem.sDebugBorder & """ width=""" & "100%" & """ height=""100%"">" & StringFunctions.vbCrLf)
                    sHTML.bAppend("<TR>")
                    If Not oItem.bDetailOnly Then
                        sHTML.bAppend("<!-- BEGIN LinkList -->" & StringFunctions.vbCrLf)
                        sHTML.bAppend("<TD valign=""TOP"" WIDTH=""20%"" height=""90%"" >" & StringFunctions.vbCrLf)
                        sHTML.bAppend("$" & ASPWebShopEnum.wfEnumDetailPart.wfDetailPartLinkList & "$")
                        sHTML.bAppend("</TD>" & StringFunctions.vbCrLf)
                        sHTML.bAppend("<!-- END LinkList -->" & StringFunctions.vbCrLf)
                    End If
                    sHTML.bAppend("<!-- BEGIN Detail -->" & StringFunctions.vbCrLf)
                    sHTML.bAppend("<TD WIDTH=""80%"" height=""90%"" valign=""TOP"">" & StringFunctions.vbCrLf)
                    sHTML.bAppend("$" & ASPWebShopEnum.wfEnumDetailPart.wfDetailPartDetail & "$")
                    sHTML.bAppend("</TD>" & StringFunctions.vbCrLf)
                    sHTML.bAppend("<!-- END Detail -->" & StringFunctions.vbCrLf)
                    sHTML.bAppend("</TR>")
                    sHTML.bAppend("</TABLE>")
                    sHTML.bAppend("</TD>")
                    sHTML.bAppend("</TR>")
                    sHTML.bAppend("</TABLE>" & StringFunctions.vbCrLf)
                End If
                sHTML.bAppend("</BODY>" & StringFunctions.vbCrLf)
            End If
        Else
            ' The stored page still goes through every placeholder and token replacement below.
            sHTML.bAppend(ClientValues.gsGetClientValue(oClientInfo, "WebShopCache"))
        End If

        ' Placeholders are resolved in a fixed order on the growing string. A part inserted early,
        ' such as a header template, may itself contain later placeholders like search or detail,
        ' and these still get filled. Moving a step after a later one would leave such
        ' placeholders unresolved.
        sHTMLAll = sHTML.sString

        ' In HTMLALL den Text für HTMLHeaderCache (cmdAction = 601) auflösen.
        If InStr(1, sHTMLAll, "$" & ASPWebShopEnum.wfEnumDetailPart.wfDetailPartHeader & "$") > 0 Then
            ' A non-empty header template is preferred over the generated header. For the Condomi
            ' modulation its $Extern$ marker is filled with the content of external site 3, and
            ' the cache client token is replaced with the real client ID.
            If Not oItem.sHTMLHeaderCache = "" Then
                sRes = oItem.sHTMLHeaderCache
                If oItem.sModulation = oItem.wfModulationCondomi Then
                    sRes = Replace(sRes, "$Extern$", msGetExternalSite(oItem, 3, False))
                End If
                sRes = Replace(sRes, oItem.wfCacheClientID, oItem.oClientInfo.sClientID)
            Else
                sRes = ASPWebShopHeader.gsGetDetail(oItem)
            End If
            ' The header passes through the link list's dynamic replacement, using the master
            ' header class.
            sRes = ASPWebShopLinkList.gsGetReplaceDynamic(oItem, sRes, "Class=" & Chr(34) & oItem.wfStyleMasterHeader & Chr(34) & " ", oItem.wfStyleMasterHeader)
            sHTMLAll = Replace(sHTMLAll, "$" & ASPWebShopEnum.wfEnumDetailPart.wfDetailPartHeader & "$", sRes)
        End If

        ' In HTMLALL den Text für HTMLLinkListCache (cmdAction = 602) auflösen.
        If InStr(1, sHTMLAll, "$" & ASPWebShopEnum.wfEnumDetailPart.wfDetailPartLinkList & "$") > 0 Then
            sRes = ""
            ' With DetailOnly or bNoLinkList set, the placeholder is still removed, replaced by an
            ' empty string.
            If Not oItem.bDetailOnly And Not oItem.bNoLinkList Then
                If Not oItem.sHTMLLinkListCache = "" Then
                    If oItem.lExternalLinkList = 0 Then
                        ' The client token is replaced in the item's own field, because
                        ' gsGetDetailCache receives only the item and a part index.
                        oItem.sHTMLLinkListCache = Replace(oItem.sHTMLLinkListCache, oItem.wfCacheClientID, oItem.oClientInfo.sClientID)
                        sRes = ASPWebShopLinkList.gsGetDetailCache(oItem, 0)
                    Else
                        ' A configured external link list replaces the cached template with the
                        ' fetched content of that site.
                        sRes = msGetExternalSite(oItem, oItem.lExternalLinkList, True)
                    End If
                Else
                    sRes = ASPWebShopLinkList.gsGetDetail(oItem)
                End If
            End If
            sHTMLAll = Replace(sHTMLAll, "$" & ASPWebShopEnum.wfEnumDetailPart.wfDetailPartLinkList & "$", sRes)
        End If

        If InStr(1, sHTMLAll, "$" & ASPWebShopEnum.wfEnumDetailPart.wfDetailPartAdd1Begin & "$") > 0 Then
            If Not oItem.bDetailOnly Then
                ' Additional parts 1 and 2 come only from their cached templates, and an empty
                ' template removes the placeholder.
                If Not oItem.sHTMLDetailAdditionalPart1Cache = "" Then
                    oItem.sHTMLDetailAdditionalPart1Cache = Replace(oItem.sHTMLDetailAdditionalPart1Cache, oItem.wfCacheClientID, oItem.oClientInfo.sClientID)
                    sRes = ASPWebShopLinkList.gsGetDetailCache(oItem, 1)
                Else
                    sRes = ""
                End If
            End If
            sHTMLAll = Replace(sHTMLAll, "$" & ASPWebShopEnum.wfEnumDetailPart.wfDetailPartAdd1Begin & "$", sRes)
        End If

        'Detailinhalt f.HotJobs 2.Teil holen

        If InStr(1, sHTMLAll, "$" & ASPWebShopEnum.wfEnumDetailPart.wfDetailPartAdd2Begin & "$") > 0 Then
            If Not oItem.bDetailOnly Then
                If Not oItem.sHTMLDetailAdditionalPart2Cache = "" Then
                    oItem.sHTMLDetailAdditionalPart2Cache = Replace(oItem.sHTMLDetailAdditionalPart2Cache, oItem.wfCacheClientID, oItem.oClientInfo.sClientID)
                    sRes = ASPWebShopLinkList.gsGetDetailCache(oItem, 2)
                Else
                    sRes = ""
                End If
            End If
            sHTMLAll = Replace(sHTMLAll, "$" & ASPWebShopEnum.wfEnumDetailPart.wfDetailPartAdd2Begin & "$", sRes)
        End If

        ' The search part is wrapped in its own POST form to sAction, with the search page
        ' background image on its table.
        If InStr(1, sHTMLAll, "$" & ASPWebShopEnum.wfEnumDetailPart.wfDetailPartSearch & "$") > 0 Then
            If Not oItem.bDetailOnly Then
                If Not oItem.sHTMLDetailAdditionalPart2Cache = "" Then
                    oItem.sHTMLDetailAdditionalPart2Cache = Replace(oItem.sHTMLDetailAdditionalPart2Cache, oItem.wfCacheClientID, oItem.oClientInfo.sClientID)
                    sSearchProducts = " Background=""" & oItem.oImageRef.gsGetImagePath(oItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeSearchPageBackGround) & """"
                    sRes = "<FORM Method=""POST"" Action=""" & oItem.sAction & """ >"
                    sRes = sRes & "<TABLE Width=""" & "100%" & """ height=""" & "100%" & """ cellPadding=""0"" cellSpacing=""0"" border=""" & oItem.sDebugBorder & """" & sSearchProducts & ">" & StringFunctions.vbCrLf
                    sRes = sRes & ASPWebShopSearch.gsGetDetail(oItem)
                    sRes = sRes & "</TABLE>" & StringFunctions.vbCrLf
                    sRes = sRes & "</FORM>" & StringFunctions.vbCrLf
                Else
                    sRes = ""
                End If
            End If
            sHTMLAll = Replace(sHTMLAll, "$" & ASPWebShopEnum.wfEnumDetailPart.wfDetailPartSearch & "$", sRes)
        End If
        ' With a cached product list template, the detail part is either an external site or is
        ' rendered from templates according to the type. Product lists, product details and hot
        ' topic lists use the cached renderers, and other types try the generic detail first.
        ' Without that template, the generic detail is used with the plain product list as a
        ' fallback.
        If InStr(1, sHTMLAll, "$" & ASPWebShopEnum.wfEnumDetailPart.wfDetailPartDetail & "$") > 0 Then
            If Not oItem.sHTMLDetailProductListCache = "" Then
                If oItem.lExternalDetail <> 0 Then
                    sRes = msGetExternalSite(oItem, oItem.lExternalDetail, False)
                Else
                    ' Both list templates get the real client ID before rendering, because the
                    ' renderers read them from the item.
                    oItem.sHTMLDetailProductListCache = Replace(oItem.sHTMLDetailProductListCache, oItem.wfCacheClientID, oItem.oClientInfo.sClientID)
                    oItem.sHTMLDetailProductListEntryCache = Replace(oItem.sHTMLDetailProductListEntryCache, oItem.wfCacheClientID, oItem.oClientInfo.sClientID)
                    Select Case oItem.lType
                        Case ASPWebShopEnum.wfEnumActionType.wfActionProducts
                            sRes = ASPWebShopDetail.gsGetDetailCacheProductList(oItem, False)
                        Case ASPWebShopEnum.wfEnumActionType.wfActionProductDetails
                            sRes = ASPWebShopDetail.gsGetDetailCacheProductDetail(oItem)
                        Case ASPWebShopEnum.wfEnumActionType.wfActionHotTopic
                            sRes = ASPWebShopDetail.gsGetDetailCacheProductList(oItem, True)
                        Case Else
                            Dim sDetail As String
                            sDetail = ASPWebShopDetail.gsGetDetail(oItem)
                            If sDetail <> "" Then
                                sRes = sDetail
                            Else
                                If oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionHotTopic Then
                                    sRes = ASPWebShopDetail.gsGetDetailCacheProductList(oItem, True)
                                Else
                                    sRes = ASPWebShopDetail.gsGetDetailCacheProductList(oItem, False)
                                End If
                            End If
                    End Select
                End If
            Else
                Dim sDetail As String
                sDetail = ASPWebShopDetail.gsGetDetail(oItem)
                If sDetail <> "" Then
                    sRes = sDetail
                Else
                    sRes = ASPWebShopDetail.gsGetDetailCacheProductList(oItem, False)
                End If
            End If
            ' The detail part is always wrapped in a POST form to sAction, so that buttons inside
            ' it post back into the shop.
            sRes = "<FORM Method=""POST"" Action=""" & oItem.sAction & """ >" & StringFunctions.vbCrLf & sRes
            sRes = sRes & "</FORM>" & StringFunctions.vbCrLf

            sHTMLAll = Replace(sHTMLAll, "$" & ASPWebShopEnum.wfEnumDetailPart.wfDetailPartDetail & "$", sRes)
        End If

        'Ist Multilingual
        sHTMLAll = gsTranslateContent(oClientInfo, sHTMLAll, oItem.sLanguage)
        'Tausch Als-Button In A-TAG

        sHTMLAll = ASPWebShopLinks.gsReplaceBlockTexts(oItem, sHTMLAll)

        'Pageobject Events zum Programminhalt anbieten
        If InStr(1, sHTMLAll, "$SysEvent:") > 0 Then
            oItem.sHTMLTransfer = sHTMLAll
            SysEvents.gbRaiseAfterEventObject(oItem.oClientInfo, "Webshop", "Global", "", oItem)
            sHTMLAll = oItem.sHTMLTransfer
            oItem.sHTMLTransfer = ""
        End If

        ' The country selector is rendered only when the page contains its placeholder. Rendering
        ' it also stores the customer country as a client value.
        If InStr(1, sHTMLAll, "$" & ASPWebShopEnum.wfEnumDetailPart.wfDetailPartChangeCountry & "$") > 0 Then sHTMLAll = Replace(sHTMLAll, "$" & ASPWebShopEnum.wfEnumDetailPart.wfDetailPartChangeCountry & "$", msGetCountryChange(oItem))

        ' One call to gbGetCartInfo serves both placeholders. The values of sCartID and
        ' sCountProducts after the call are inserted, and they stay empty strings if the call does
        ' not set them.
        If InStr(1, sHTMLAll, "$" & ASPWebShopEnum.wfEnumDetailPart.wfDetailPartCartID & "$") > 0 _
        Or InStr(1, sHTMLAll, "$" & ASPWebShopEnum.wfEnumDetailPart.wfDetailPartcountProducts & "$") > 0 _
        Then
            Dim sCartID, sCountProducts As String
            sCartID = "" : sCountProducts = ""
            ASPWebShopLinks.gbGetCartInfo(oItem, sCartID, sCountProducts)
            sHTMLAll = Replace(sHTMLAll, "$" & ASPWebShopEnum.wfEnumDetailPart.wfDetailPartCartID & "$", sCartID)
            sHTMLAll = Replace(sHTMLAll, "$" & ASPWebShopEnum.wfEnumDetailPart.wfDetailPartcountProducts & "$", sCountProducts)
        End If

        'Aktueller Client soll angezeigt werden
        sHTMLAll = Replace(sHTMLAll, oItem.wfCacheClientID, oItem.oClientInfo.sClientID)
        sHTMLAll = Replace(sHTMLAll, oItem.wfCacheShopID, gsCStr(oItem.lShopID))
        ' The memo bookmark token becomes the page root followed by the BookmarkSettings property.
        sHTMLAll = Replace(sHTMLAll, oItem.sMemoBookmark, _
                           oItem.sWebPageRoot & oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropBookmarkSettings))

        sHTMLAll = Replace(sHTMLAll, oItem.sPortalBookmark, oItem.wfPortalFile)

        ' Path tokens are turned into the application root, with a trailing slash, and into the
        ' document image prefix. The empty token is simply removed.
        sHTMLAll = Replace(sHTMLAll, oItem.sReplacePathApp, oItem.sWebPageRoot & "/")
        sHTMLAll = Replace(sHTMLAll, oItem.sReplacePathDoc, ASPWebShopImages.sGetPathPrefix(oItem, True))
        sHTMLAll = Replace(sHTMLAll, oItem.sReplaceEmpty, "")

        ' External-site tokens have no content left at this point and are removed.
        sHTMLAll = Replace(sHTMLAll, oItem.wfCacheExternalDetail, "")
        sHTMLAll = Replace(sHTMLAll, oItem.wfCacheExternalLinkList, "")

        If oItem.sHTMLMetatag <> "" Then
            sHTMLAll = Replace(sHTMLAll, oItem.wfCacheMetatag, oItem.sHTMLMetatag)
        Else
            sHTMLAll = Replace(sHTMLAll, oItem.wfCacheMetatag, msGetMetatag(oItem))
        End If
        ' HeadTag handlers receive the item in a DynamicObject and can return markup in its "Head"
        ' property. An empty default removes $EventHeadTag$.
        Dim objParams As New DynamicObject
        objParams.Prop("WebshopItem") = oItem
        SysEvents.gbRaiseAfterEventObject(oItem.oClientInfo, "Webshop", "HeadTag", "", objParams)
        sHTMLAll = Replace(sHTMLAll, "$EventHeadTag$", objParams.sProp("Head", ""))

        ' The two NotDetailOnly comment tokens are stripped only when not in DetailOnly mode and
        ' Page is not "0". In all other cases they stay in the output.
        If Not oItem.bDetailOnly And Not oItem.sPage = "0" Then
            sHTMLAll = Replace(sHTMLAll, oItem.wfCommentStartNotDetailOnly, "")
            sHTMLAll = Replace(sHTMLAll, oItem.wfCommentEndNotDetailOnly, "")
        End If

        ' Paging tokens are filled only for a page other than "" or "0". With Page "3" and Pages
        ' "5", first is 1, previous 2, next 4 and last 5. With Page "5", next stays 5 because 6 >=
        ' 5. A non-numeric page counts as 1, and an empty page count becomes "1".
        If oItem.sPage <> "" And oItem.sPage <> "0" Then
            Dim lPage2 As Integer
            Try
                lPage2 = CInt(oItem.sPage)
            Catch
                lPage2 = 1
            End Try
            sHTMLAll = Replace(sHTMLAll, oItem.wfCacheNavFirst, gsCStr(1))
            sHTMLAll = Replace(sHTMLAll, oItem.wfCacheNavPrevious, gsCStr(IIf(lPage2 = 1, 1, lPage2 - 1)))
            If oItem.sPages = "" Then
                oItem.sPages = "1"
            End If
            sHTMLAll = Replace(sHTMLAll, oItem.wfCacheNavNext, gsCStr(IIf(lPage2 + 1 >= glCInt(oItem.sPages), glCInt(oItem.sPages), lPage2 + 1)))
            sHTMLAll = Replace(sHTMLAll, oItem.wfCacheNavLast, oItem.sPages)
            ' While a search is active, the navigation links carry type none, so the next page is
            ' dispatched from the search form. Otherwise they carry the product or hot topic list
            ' type.
            If oItem.sSearchProducts <> "" Then
                sHTMLAll = Replace(sHTMLAll, oItem.wfCacheNavAction, gsCStr(ASPWebShopEnum.wfEnumActionType.wfActionNone))
            Else
                If Not oItem.lType = ASPWebShopEnum.wfEnumActionType.wfActionHotTopic Then
                    sHTMLAll = Replace(sHTMLAll, oItem.wfCacheNavAction, gsCStr(ASPWebShopEnum.wfEnumActionType.wfActionProducts))
                Else
                    sHTMLAll = Replace(sHTMLAll, oItem.wfCacheNavAction, gsCStr(ASPWebShopEnum.wfEnumActionType.wfActionHotTopic))
                End If
            End If
            sHTMLAll = Replace(sHTMLAll, oItem.wfCacheNavPage, HttpUtility.HtmlEncode(oItem.sPage))
            sHTMLAll = Replace(sHTMLAll, oItem.wfCacheNavPages, oItem.sPages)
        End If
        ' The $Doc references are resolved here. Each branch below resolves them again after its
        ' own replacements.
        sHTMLAll = DocDocumentsT.gsFillDocuments(oItem.oClientInfo, sHTMLAll, ToolFunctions.gbSSLRequest(oItem.oRequest), True, "$Doc", True)

        ' Hard-coded legacy links to /Shop/Shop.asp are pointed at the BookmarkSettings property.
        sHTMLAll = Replace(sHTMLAll, "/Shop/Shop.asp?", oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropBookmarkSettings) & "?")

        ' Stand alone für Änderung der Landesversion
        Try
            ' The indexer throws when chkSSL was not posted, and the exception leaves sFormParam
            ' as Nothing. A checked chkSSL box is what leads into the branch below.
            sFormParam = CType(oItem.colFormParameter("chkSSL"), ASPWebShopFormParam)
        Catch
        End Try
        If Not sFormParam Is Nothing Then
            ' Over plain HTTP, the finished page is stored in the WebShopCache client value and
            ' the browser is sent to the root from sWebRootName(True, …) with the layout type. The
            ' one-argument Redirect ends the response, so the statements after it do not run for
            ' this request.
            If oItem.oRequest.ServerVariables.Item("HTTPS") <> "on" Then
                ClientValues.gbSetClientValue(oClientInfo, "WebShopCache", sHTMLAll)
                oItem.oResponse.Redirect(SysOptions.sWebRootName(True, oItem.oClientInfo.sAppName) & oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropBookmarkSettings) & "?Type=" & ASPWebShopEnum.wfEnumLayout.wfLayoutWebShop10 & "&ClientID=" & oItem.oClientInfo.sClientID & "&Language=" & oItem.sLanguage)
            Else
                ' Over HTTPS, the remaining tokens are filled and the page is written. Unlike the
                ' normal branch, the SSL token is not replaced here and line breaks are kept.
                sHTMLAll = Replace(sHTMLAll, oItem.sWebPageRoot, oItem.sWebPageRootFinal)
                sHTMLAll = Replace(sHTMLAll, oItem.wfCacheGroup, HttpUtility.HtmlEncode(oItem.sGroup))
                sHTMLAll = Replace(sHTMLAll, oItem.wfCacheLanguage, HttpUtility.HtmlEncode(oItem.sLanguage))
                sHTMLAll = Replace(sHTMLAll, oItem.wfCacheParam, HttpUtility.HtmlEncode(oItem.sParam))
                If oItem.sSearchProducts <> "" Then
                    sHTMLAll = Replace(sHTMLAll, oItem.wfCacheType, gsCStr(ASPWebShopEnum.wfEnumActionType.wfActionNone))
                Else
                    sHTMLAll = Replace(sHTMLAll, oItem.wfCacheType, gsCStr(oItem.lType))
                End If
                sHTMLAll = DocDocumentsT.gsFillDocuments(oItem.oClientInfo, sHTMLAll, ToolFunctions.gbSSLRequest(oItem.oRequest), True, "$Doc", True)
                oItem.oResponse.Write(sHTMLAll)
            End If
        Else

            Dim bMultiCurrency As Integer
            Dim bMultiCurrencyActivated As Boolean
            Dim bUSTCondition As Integer
            Dim bUSTConditionActivated As Boolean
            Dim sCustomerCategory As String

            ' Both flags become 0 or 1 so they can be added to the cart's column count. With
            ' multi-currency on and the country check off, colspan is 6 + 1 + 0 = 7.
            bMultiCurrencyActivated = gbCBool(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropActivateMultiCurrency))
            If bMultiCurrencyActivated Then
                bMultiCurrency = 1
            Else
                bMultiCurrency = 0
            End If
            bUSTConditionActivated = gbCBool(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropActivateCountrySelect))
            If bUSTConditionActivated Then
                ' The customer category property is an SQL condition appended to the customer
                ' lookup. Customers that match it do not get the country-select column.
                sCustomerCategory = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropcboCustomerCategory)
                If sCustomerCategory <> "" Then
                    If gbDBExists(oItem.oClientInfo, "CustomerID", "tdCustomers", "CustomerID=" & oItem.lCustomerID & " AND " & sCustomerCategory, wfEnumDataSources.wfDataSourceData) Then
                        bUSTConditionActivated = False
                    End If
                End If
            End If
            If bUSTConditionActivated Then
                bUSTCondition = 1
            Else
                bUSTCondition = 0
            End If
            ' The SSL checkbox row is offered only when the cboLanguages property is not "-1" and
            ' the request is not already HTTPS. When the form is submitted, the chkSSL field it
            ' posts triggers the stored-page redirect above on the following request.
            If oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropcboLanguages) <> "-1" Then
                If oItem.oRequest.ServerVariables.Item("HTTPS") = "on" Then
                    sSSL = ""
                Else
                    sSSL = sSSL & "<TR>" & StringFunctions.vbCrLf
                    sSSL = sSSL & "<td Class=""" & oItem.wfStyleDetailShoppingCartActionButton & """ colspan=" & CStr(6 + bMultiCurrency + bUSTCondition) & ">" & StringFunctions.vbCrLf
                    sSSL = sSSL & "<input type=""checkbox"" name=""chkSSL"" "
                    If oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropCheckSSL) = "-1" Then
                        sSSL = sSSL & " checked "
                    End If
                    sSSL = sSSL & " >"
                    sSSL = sSSL & gsTranslateUserLanguage(oClientInfo, "Bestellung über sichere Datenübertragung (SSL)", oItem.sLanguage) & "</INPUT>"
                    sSSL = sSSL & "</td>" & StringFunctions.vbCrLf
                    sSSL = sSSL & "</TR>" & StringFunctions.vbCrLf
                End If
            Else
                sSSL = ""
            End If

            sHTMLAll = Replace(sHTMLAll, oItem.wfCacheSSL, sSSL)
            sHTMLAll = Replace(sHTMLAll, oItem.sWebPageRoot, oItem.sWebPageRootFinal)
            ' The shop name token becomes the WebShopName general property.
            sHTMLAll = Replace(sHTMLAll, oItem.sShopName, GeneralProperties.gsGetGeneralProperty(oItem.oClientInfo, "WebShopName"))
            sHTMLAll = Replace(sHTMLAll, oItem.wfCacheGroup, HttpUtility.HtmlEncode(oItem.sGroup))
            sHTMLAll = Replace(sHTMLAll, oItem.wfCacheLanguage, HttpUtility.HtmlEncode(oItem.sLanguage))
            sHTMLAll = Replace(sHTMLAll, oItem.wfCacheParam, HttpUtility.HtmlEncode(oItem.sParam))
            ' While a search is active, the type token is none, for the same reason as the
            ' navigation action above.
            If oItem.sSearchProducts <> "" Then
                sHTMLAll = Replace(sHTMLAll, oItem.wfCacheType, gsCStr(ASPWebShopEnum.wfEnumActionType.wfActionNone))
            Else
                sHTMLAll = Replace(sHTMLAll, oItem.wfCacheType, gsCStr(oItem.lType))
            End If
            sHTMLAll = DocDocumentsT.gsFillDocuments(oItem.oClientInfo, sHTMLAll, ToolFunctions.gbSSLRequest(oItem.oRequest), True, "$Doc", True)
            ' Line breaks are removed from the page unless the Refresh property is "-1".
            If oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropRefresh) <> "-1" Then
                sHTMLAll = Replace(sHTMLAll, StringFunctions.vbCrLf, "")
            End If
            ' Replace compares case-sensitively here, so only an uppercase "<FORM " gets the
            ' zero-margin style.
            sHTMLAll = Replace(sHTMLAll, "<FORM ", "<FORM style=""margin:0;"" ")
            oItem.oResponse.Write(sHTMLAll)
        End If

        dSdate2 = DateTime.Now
        Return True
    End Function

    ''' <summary>
    ''' Loads the shop ID and all HTML templates for the current language in up to three attempts.
    ''' The first looks for an online shop in sLanguage and the second for an online shop in the
    ''' internal language. The third, run only when the current user is not "Shop", takes a shop in
    ''' the internal language whether or not it is online. If all attempts fail, lShopID stays -1
    ''' and the template fields keep their earlier values.
    ''' </summary>
    Private Sub mSetShopInfo(ByVal oItem As ASPWebShopItem)

        Dim rs As Recordset
        Dim sSql As String

        sSql = "SELECT Modulation, tdWebshopLanguages.* " & _
               " FROM      tdWebshop,tdWebshopLanguages " & _
               " WHERE     IsOnline = -1 " & _
               " AND       ShopLanguage= " & gsStr2Sql(oItem.sLanguage) & _
               " AND tdWebshop.webshopID = tdWebShopLanguages.WebshopID"
        rs = grsGetDBRecordsetDirect(oItem.oClientInfo, sSql)
        ' The -1 is preset so that failing every lookup leaves the empty-shop marker that
        ' gbWriteTable tests.
        oItem.lShopID = -1
        If Not rs.EOF Then
            oItem.lShopID = rs.Fields("WebShopID").lValue
            oItem.sHTMLHeaderCache = rs.Fields("HTMLHeaderCache").sValue
            oItem.sHTMLLinkListCache = rs.Fields("HTMLLinkListCache").sValue
            oItem.sHTMLDetailProductListCache = rs.Fields("HTMLDetailProductListCache").sValue
            oItem.sHTMLDetailProductListEntryCache = rs.Fields("HTMLDetailProductListEntryCache").sValue
            oItem.sHTMLDetailProductDetailCache = rs.Fields("HTMLDetailProductDetailCache").sValue
            oItem.sHTMLDetailAdditionalPart1Cache = rs.Fields("HTMLAdditionalPart1").sValue
            oItem.sHTMLDetailAdditionalPart2Cache = rs.Fields("HTMLAdditionalPart2").sValue
            oItem.sHTMLStyleCache = rs.Fields("HTMLStyles").sValue
            oItem.sHTMLDetailSubGroupEntryCache = rs.Fields("HTMLDetailSubGroupEntryCache").sValue
            oItem.sModulation = rs.Fields("Modulation").sValue
        Else 'Ersatzsprache bei fehlender Übersetzung
            sSql = "SELECT Modulation, tdWebshopLanguages.* " & _
                   " FROM      tdWebshop,tdWebshopLanguages " & _
                   " WHERE     IsOnline = -1 " & _
                   " AND       ShopLanguage= " & gsStr2Sql(oItem.sLanguageInternal) & _
               " AND tdWebshop.webshopID = tdWebShopLanguages.WebshopID"
            rs = grsGetDBRecordsetDirect(oItem.oClientInfo, sSql)
            If Not rs.EOF Then
                oItem.lShopID = rs.Fields("WebShopID").lValue
                oItem.sHTMLHeaderCache = rs.Fields("HTMLHeaderCache").sValue
                oItem.sHTMLLinkListCache = rs.Fields("HTMLLinkListCache").sValue
                oItem.sHTMLDetailProductListCache = rs.Fields("HTMLDetailProductListCache").sValue
                oItem.sHTMLDetailProductListEntryCache = rs.Fields("HTMLDetailProductListEntryCache").sValue
                oItem.sHTMLDetailProductDetailCache = rs.Fields("HTMLDetailProductDetailCache").sValue
                oItem.sHTMLDetailAdditionalPart1Cache = rs.Fields("HTMLAdditionalPart1").sValue
                oItem.sHTMLDetailAdditionalPart2Cache = rs.Fields("HTMLAdditionalPart2").sValue
                oItem.sHTMLStyleCache = rs.Fields("HTMLStyles").sValue
                oItem.sHTMLDetailSubGroupEntryCache = rs.Fields("HTMLDetailSubGroupEntryCache").sValue
                oItem.sModulation = rs.Fields("Modulation").sValue
            Else
                ' For any user other than "Shop", the online flag is dropped from the lookup.
                If oItem.oClientInfo.oClientProperties.sCurrentUser <> "Shop" Then
                    sSql = "SELECT Modulation, tdWebshopLanguages.* " & _
                           " FROM      tdWebshop,tdWebshopLanguages " & _
                           " WHERE      ShopLanguage= " & gsStr2Sql(oItem.sLanguageInternal) & _
                           " AND tdWebshop.webshopID = tdWebShopLanguages.WebshopID"
                    rs = grsGetDBRecordsetDirect(oItem.oClientInfo, sSql)
                    If Not rs.EOF Then
                        oItem.lShopID = rs.Fields("WebShopID").lValue
                        oItem.sHTMLHeaderCache = rs.Fields("HTMLHeaderCache").sValue
                        oItem.sHTMLLinkListCache = rs.Fields("HTMLLinkListCache").sValue
                        oItem.sHTMLDetailProductListCache = rs.Fields("HTMLDetailProductListCache").sValue
                        oItem.sHTMLDetailProductListEntryCache = rs.Fields("HTMLDetailProductListEntryCache").sValue
                        oItem.sHTMLDetailProductDetailCache = rs.Fields("HTMLDetailProductDetailCache").sValue
                        oItem.sHTMLDetailAdditionalPart1Cache = rs.Fields("HTMLAdditionalPart1").sValue
                        oItem.sHTMLDetailAdditionalPart2Cache = rs.Fields("HTMLAdditionalPart2").sValue
                        oItem.sHTMLStyleCache = rs.Fields("HTMLStyles").sValue
                        oItem.sHTMLDetailSubGroupEntryCache = rs.Fields("HTMLDetailSubGroupEntryCache").sValue
                        oItem.sModulation = rs.Fields("Modulation").sValue
                    End If
                End If
            End If
        End If

        ' The default catalog is set on every call, whatever the outcome of the lookups.
        oItem.sCatalog = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropWebshopDefaultGroupID)

    End Sub

    ''' <summary>
    ''' Replaces the product detail template with the current catalog's own template for this
    ''' language. This happens only when the catalog is marked SpecialProductLayout -1 and its
    ''' template is non-empty.
    ''' </summary>
    Private Sub mSetShopInfoProductDetail(ByVal oItem As ASPWebShopItem)
        Dim rs As Recordset
        Dim sSql As String

        ' The group is concatenated into the SQL unquoted, so it must be non-empty and numeric.
        If oItem.sGroup <> "" And IsNumeric(oItem.sGroup) Then
            sSql = "SELECT tdWebShopLanguagesCatalogs.* " & _
                   " FROM      tdWebShopLanguagesCatalogs,tdProductCatalogs " & _
                   " WHERE     tdWebShopLanguagesCatalogs.CatalogID = " & oItem.sGroup & _
                   " AND       ShopLanguage= " & gsStr2Sql(oItem.sLanguage) & _
                   " AND       tdProductCatalogs.SpecialProductLayout " & _
                       " = -1 AND       tdProductCatalogs.CatalogID = tdWebShopLanguagesCatalogs.CatalogID"
            rs = grsGetDBRecordsetDirect(oItem.oClientInfo, sSql)
            If Not rs.EOF Then
                If Not rs.Fields("HTMLDetailProductDetailCache").sValue = "" Then
                    oItem.sHTMLDetailProductDetailCache = rs.Fields("HTMLDetailProductDetailCache").sValue
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the fixed German under-construction page, naming the company from the DatabaseDesc
    ''' general property. It has no HEAD section and uses no shop templates.
    ''' </summary>
    Private Function msWriteEmptyShop(ByVal oItem As ASPWebShopItem) As String

        Dim sHTML As New FastString
        Dim sStyleTextInfo As String
        Dim sCompany As String

        sStyleTextInfo = " Style=""{FONT-SIZE:20pt}"""

        sCompany = GeneralProperties.gsGetGeneralProperty(oItem.oClientInfo, "DatabaseDesc")
        sHTML.bAppend("<BODY>" & StringFunctions.vbCrLf)
        sHTML.bAppend("<TABLE cellPadding=""0"" cellSpacing=""0"" border=""0"" width=""100%"" height = ""100%"">" & StringFunctions.vbCrLf)
        sHTML.bAppend("<TR valign=""Center"">")
        sHTML.bAppend("<TD align=""Center"" " & sStyleTextInfo & " >")
        sHTML.bAppend("Der Shop der Firma")
        sHTML.bAppend("</TD>")
        sHTML.bAppend("</TR>")
        sHTML.bAppend("<TR valign=""Center"">")
        sHTML.bAppend("<TD align=""Center"" " & sStyleTextInfo & " >")
        sHTML.bAppend("<B>" & sCompany & "</B>")
        sHTML.bAppend("</TD>")
        sHTML.bAppend("</TR>")
        sHTML.bAppend("<TR valign=""Center"">")
        sHTML.bAppend("<TD align=""Center"" " & sStyleTextInfo & " >")
        sHTML.bAppend("befindet sich derzeit im Aufbau / Umbau.")
        sHTML.bAppend("</TD>")
        sHTML.bAppend("</TR>")
        sHTML.bAppend("<TR valign=""Center"">")
        sHTML.bAppend("<TD align=""Center"" " & sStyleTextInfo & " >")
        sHTML.bAppend("Bitte besuchen Sie uns zu einem späteren Zeitpunkt wieder.")
        sHTML.bAppend("</TD>")
        sHTML.bAppend("</TR>")
        sHTML.bAppend("<TR valign=""Center"">")
        sHTML.bAppend("<TD align=""Center"" " & sStyleTextInfo & " >")
        sHTML.bAppend("Vielen Dank!")
        sHTML.bAppend("</TD>")
        sHTML.bAppend("</TR>")
        sHTML.bAppend("<TR valign=""Center"">")
        sHTML.bAppend("<TD align=""Center"">")
        sHTML.bAppend("<IMG SRC=""" & oItem.sWebPageRoot & "/Images/UnderConst.gif" & """>")
        sHTML.bAppend("</TD>")
        sHTML.bAppend("</TR>")
        sHTML.bAppend("</TABLE>" & StringFunctions.vbCrLf)
        sHTML.bAppend("</BODY>" & StringFunctions.vbCrLf)
        msWriteEmptyShop = sHTML.sString

    End Function

    ''' <summary>
    ''' Combines the background image and the page background color into BODY attributes. With image
    ''' "bg.gif" and color "#FFF" the result is ` background="bg.gif"  bgcolor="#FFF" `. With
    ''' neither, it is an empty string.
    ''' </summary>
    Private Function msGetBodyInfo(ByVal oItem As ASPWebShopItem) As String

        Dim sBodyInfo As String = ""
        Dim sBodyMasterStyle As String
        Dim sImagePath As String
        sImagePath = oItem.oImageRef.gsGetImagePath(oItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeBodyBackGround)
        sBodyMasterStyle = ASPWebShopStyles.gsGetStyleInfo(oItem, oItem.wfStyleTypePage, "BACKGROUND-COLOR")
        If sImagePath <> "" Then
            sBodyInfo = " background=" & Chr(34) & sImagePath & Chr(34) & " "
        End If
        If sBodyMasterStyle <> "" Then
            sBodyInfo = sBodyInfo & " bgcolor=" & Chr(34) & sBodyMasterStyle & Chr(34) & " "
        End If

        Return sBodyInfo

    End Function
    ''' <summary>
    ''' Looks up the site's URL in tdWebShopExternalSites and returns whatever gsWebRequest fetches
    ''' from it. That content is inserted into the page unchanged. bLinkList does not affect the
    ''' result.
    ''' </summary>
    Private Function msGetExternalSite(ByVal oItem As ASPWebShopItem, _
                                       ByVal lSiteID As Integer, ByVal bLinkList As Boolean _
                                      ) As String

        Dim sHTML As String
        Dim sTmp As String
        Dim sSiteUrl As String
        sHTML = ""
        sSiteUrl = gsGetDBValue(oItem.oClientInfo, "SiteUrl", "tdWebShopExternalSites", "SiteID=" & lSiteID.ToString, "", wfEnumDataSources.wfDataSourceData)

        sTmp = BasicFunctions.gsWebRequest(sSiteUrl)

        sHTML = sHTML & sTmp

        Return sHTML

    End Function

    ''' <summary>
    ''' Maps the start action to a web entity and reads that entity's external site IDs for this
    ''' shop. Only nonzero IDs replace the values taken from the query string. For unmapped start
    ''' actions nothing is read.
    ''' </summary>
    Private Sub mSetExternalSiteIDs(ByVal oItem As ASPWebShopItem)
        Dim rs As Recordset
        Dim nWebEntity As ASPWebShopEnum.wfEnumWebEntity

        Select Case oItem.lStartAction
            Case ASPWebShopEnum.wfEnumStartActionType.wfStartActionNews
                nWebEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityNews
            Case ASPWebShopEnum.wfEnumStartActionType.wfStartActionTop
                nWebEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityHotTopic
            Case ASPWebShopEnum.wfEnumStartActionType.wfStartActionContact
                nWebEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityContact
            Case ASPWebShopEnum.wfEnumStartActionType.wfStartActionHotJobs
                ' For HotJobs the literal entity value 1001 is used, because this start action has
                ' no named constant here.
                nWebEntity = 1001
            Case ASPWebShopEnum.wfEnumStartActionType.wfStartActionSubGroups
                nWebEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityProductgroups
            Case Else
                nWebEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityNo
        End Select

        If Not nWebEntity = ASPWebShopEnum.wfEnumWebEntity.wfWebEntityNo Then
            rs = grsGetDBRecordset(oItem.oClientInfo, "SiteIDLinkList,SiteIDDetail", "tdWebShopEntitySites", "ShopID=" & CStr(oItem.lShopID) & " AND WebEntity=" & CStr(nWebEntity), "", "", wfEnumDataSources.wfDataSourceData)
            If Not rs.EOF Then
                If Not rs.Fields("SiteIDLinkList").lValue = 0 Then
                    oItem.lExternalLinkList = rs.Fields("SiteIDLinkList").lValue
                End If
                If Not rs.Fields("SiteIDDetail").lValue = 0 Then
                    oItem.lExternalDetail = rs.Fields("SiteIDDetail").lValue
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Renders the country-change form, or an empty string for a B2B login. Each call also stores
    ''' the current customer country as a client value, so the selection survives the postback.
    ''' </summary>
    Private Shared Function msGetCountryChange(ByVal oItem As ASPWebShopItem) As String
        Dim sHTML As String = ""
        If oItem.bIsB2BLogin Then Return ""
        sHTML = sHTML & "<TABLE BORDER=""" & oItem.sDebugBorder & """ CELLSPACING=""1"" CELLPADDING=""0"" >"
        sHTML = sHTML & "<FORM Method=""POST"" Action=""" & oItem.sAction & """ >"
        sHTML = sHTML & "<TR class=""" & oItem.wfStyleHeader & """>"
        sHTML = sHTML & "<TD class=""" & oItem.wfStyleHeader & """>"
        sHTML = sHTML & AspCombo.gsWriteDataCombo(oItem.oClientInfo, oItem.wfcboChangeCountry, "WebshopCountries", "", "", oItem.sCustomerCountry, False)
        sHTML = sHTML & "</TD>"
        ClientValues.gbSetClientValue(oItem.oClientInfo, oItem.wfClientValueCustomerCountry, oItem.sCustomerCountry)
        ' The UStID checkbox appears only when the CheckUSTid property is "-1" and no customer ID
        ' is stored. It is checked when the stored change-tax value equals True, which is -1 under
        ' this comparison.
        If oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropCheckUSTid) = "-1" _
        And glCInt(ClientValues.gvntGetClientValue(oItem.oClientInfo, oItem.wfClientValueCustomerID, "0")) = 0 Then
            sHTML = sHTML & "<TD class=""" & oItem.wfStyleHeader & """>"
            sHTML &= "<INPUT Type=""CHECKBOX"" id=""" & oItem.wfchkChangeCountryUStID & """ Name=""" & oItem.wfchkChangeCountryUStID & """ "
            If ClientValues.glGetClientValue(oItem.oClientInfo, oItem.wfClientValueChangeTax, 0) = True Then
                sHTML &= " CHECKED "
            End If
            sHTML &= ">"
            sHTML &= gsTranslateUserLanguage(oItem.oClientInfo, "UStID", oItem.sLanguage)
            sHTML = sHTML & "</INPUT>"
            sHTML = sHTML & "</TD>"
        End If
        sHTML = sHTML & "<TD class=""" & oItem.wfStyleHeader & """>"
        sHTML &= msGetChangeCountryButton(oItem)
        sHTML = sHTML & "</TD>"
        sHTML = sHTML & "</TR>"
        sHTML = sHTML & "</FORM>"
        sHTML = sHTML & "</TABLE>"
        Return sHTML

    End Function
    ''' <summary>
    ''' Image info is expected as "path;alternate text", for example "btn.gif;Change". A path gives
    ''' an image input. Without one, a submit button is shown whose text comes from
    ''' ChangeCountryText, or "(Text)" when that property is empty. Both inputs use the
    ''' wfChangeCountry name.
    ''' </summary>
    Private Shared Function msGetChangeCountryButton(ByVal oItem As ASPWebShopItem) As String
        Dim sHTML, sChangeCountryButtonImage, sImageAlternate As String
        sImageAlternate = oItem.oImageRef.gsGetImageInfo(oItem, ASPWebShopEnum.wfEnumImageType.wfImageTypeChangeCountryButton)
        ' Index 1 needs at least one semicolon in the image info.
        sChangeCountryButtonImage = StringFunctions.Split(sImageAlternate, ";")(0)
        sImageAlternate = StringFunctions.Split(sImageAlternate, ";")(1)
        If Not sChangeCountryButtonImage = "" Then
            sHTML = "<INPUT type=""Image"" Name=""$1$"" Src=""$2$""></INPUT>"
            sHTML = Replace(sHTML, "$1$", oItem.wfChangeCountry)
            sHTML = Replace(sHTML, "$2$", sChangeCountryButtonImage)
        Else
            Dim sTxt As String
            sTxt = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropChangeCountryText, 0)
            If sTxt = "" Then
                sTxt = "(Text)"
            End If
            sTxt = oItem.gsConvertInputValue(sTxt)
            sHTML = "<INPUT type=""Submit"" Name=""$1$"" value=""$2$"" $3$ ></INPUT>"
            sHTML = Replace(sHTML, "$1$", oItem.wfChangeCountry)
            sHTML = Replace(sHTML, "$2$", sTxt)
            sHTML = Replace(sHTML, "$3$", ASPWebShopLink.gsGetButtonStyle(oItem, oItem.wfChangeCountry))
        End If
        Return sHTML

    End Function

    ''' <summary>
    ''' Emits one meta tag per row of Metatagtype 0, but only when the TagsAuto property is true.
    ''' Rows with a NULL TagValue are skipped.
    ''' </summary>
    Private Shared Function msGetMetatag(ByVal oItem As ASPWebShopItem) As String
        Dim sHTML As String = ""
        If gbCBool(oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropTagsAuto)) Then
            Dim rs As Recordset = grsGetDBRecordset(oItem.oClientInfo, "*", "tdWebshopMetatags", "Metatagtype=0", "", "", wfEnumDataSources.wfDataSourceData)
            While Not rs.EOF
                If Not DataTypeFunctions.IsDBNull(rs.Fields("TagValue").Value) Then
                    sHTML &= "<meta Name=""" & rs.Fields("tagName").sValue & """ CONTENT=""" & rs.Fields("TagValue").sValue & """ > " & StringFunctions.vbCrLf
                End If
                rs.MoveNext()
            End While
        End If
        Return sHTML
    End Function

    ''' <summary>
    ''' Builds the page skeleton from the tdWebshopContent layout rows, ordered by column and row.
    ''' It returns "" when content is not allowed (the ContentAllowed property is not "-1") or when
    ''' there are no rows.
    ''' </summary>
    Private Shared Function msGetLinks(ByVal oItem As ASPWebShopItem) As String

        Dim iLastColumn As Integer
        Dim sHTML As New FastString
        Dim rs As Recordset
        Dim sSqlFromWhere As String
        Dim sColumnTags As String
        Dim sRowTags As String
        Dim sValue As String
        Dim sWhere As String
        Dim sAdd As String = ""

        Dim sStartValue As String = ""
        Dim sEndValue As String = ""

        Dim sWidth As String

        If Not oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropContentAllowed) = "-1" Then
            Return ""
        End If

        sSqlFromWhere = "SELECT * from tdWebshopContent where WebshopID=$1$ and Type=$2$ order by ColumnID,RowID"
        sSqlFromWhere = Replace(sSqlFromWhere, "$1$", gsCStr(oItem.lShopID))
        sSqlFromWhere = Replace(sSqlFromWhere, "$2$", gsCStr(ASPWebShopEnum.wfEnumEntityType.wfEntityTypeMainLayout))

        sWidth = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropBorderAlign, 0)
        If sWidth <> "" Then
            Dim sAlign As String
            sAlign = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropBorderAlignment, 0)
            sAdd = " align=""" & sAlign & """ "
        Else
            sWidth = "100%"
        End If

        ' The outer table is opened before the query, so an empty result returns "" and discards
        ' it.
        sHTML.bAppend("<TABLE cellPadding=""0"" cellSpacing=""0"" border=""" & oItem.sDebugBorder & """ width=""" & sWidth & """ " & sAdd & " height=""100%"" >" & StringFunctions.vbCrLf)
        rs = grsGetDBRecordsetDirect(oItem.oClientInfo, sSqlFromWhere)
        If rs.EOF Then
            Return ""
        Else
            ' Rows come ordered by ColumnID then RowID, and iLastColumn starts at 0. Take rows
            ' (1,1), (1,2) and (2,1), each with NewRow and NewColumn at -1. Row (1,1) opens TR and
            ' TD. Row (1,2) closes the row and opens a new TR. Row (2,1) closes the row, the
            ' nested table and the cell, then opens a classed TD with a new nested table.
            While Not rs.EOF

                sValue = rs.Fields("Content").sValue
                ' Content containing a "$" is not translated, so placeholders survive intact.
                If StringFunctions.InStr(1, sValue, "$") = 0 Then
                    sValue = gsTranslateUserLanguage(oItem.oClientInfo, sValue, oItem.sLanguage)
                End If
                sAdd = ""
                ' When content holds more than one placeholder, the last matching check decides
                ' the class and the comment markers, so Add2 takes precedence over all others.
                If StringFunctions.InStr(1, sValue, "$" & ASPWebShopEnum.wfEnumDetailPart.wfDetailPartDetail & "$") > 0 Then
                    sAdd = " Class=""" & oItem.wfStyleDetailProductDetail & """ "
                    sStartValue = "<!-- Start Detail -->"
                    sEndValue = "<!-- End Detail -->"
                End If
                If StringFunctions.InStr(1, sValue, "$" & ASPWebShopEnum.wfEnumDetailPart.wfDetailPartHeader & "$") > 0 Then
                    sAdd = " Class=""" & oItem.wfStyleHeader & """ "
                    sStartValue = "<!-- Start Header -->"
                    sEndValue = "<!-- End Header -->"
                End If
                If StringFunctions.InStr(1, sValue, "$" & ASPWebShopEnum.wfEnumDetailPart.wfDetailPartLinkList & "$") > 0 Then
                    sAdd = " Class=""" & oItem.wfStyleMasterLinkList & """ "
                    sStartValue = "<!-- Start Linklist -->"
                    sEndValue = "<!-- End Linklist -->"
                End If
                If StringFunctions.InStr(1, sValue, "$" & ASPWebShopEnum.wfEnumDetailPart.wfDetailPartAdd1Begin & "$") > 0 Then
                    sAdd = " Class=""" & oItem.wfStyleAdditionalPart(1) & """ "
                    sStartValue = "<!-- Start Add1 -->"
                    sEndValue = "<!-- End Add1 -->"
                End If
                If StringFunctions.InStr(1, sValue, "$" & ASPWebShopEnum.wfEnumDetailPart.wfDetailPartAdd2Begin & "$") > 0 Then
                    sAdd = " Class=""" & oItem.wfStyleAdditionalPart(2) & """ "
                    sStartValue = "<!-- Start Add2 -->"
                    sEndValue = "<!-- End Add2 -->"
                End If
                sColumnTags = rs.Fields("ColumnTags").sValue
                sRowTags = rs.Fields("RowTags").sValue
                sWhere = "ColumnID=$1$ and RowID=$2$ and Type=" & ASPWebShopEnum.wfEnumLayout.wfLayoutLinks & " and WebShopID=$3$"
                sWhere = Replace(sWhere, "$1$", rs.Fields("ColumnID").sValue)
                sWhere = Replace(sWhere, "$2$", rs.Fields("RowID").sValue)
                sWhere = Replace(sWhere, "$3$", gsCStr(oItem.lShopID))
                sHTML.bAppend(sStartValue & StringFunctions.vbCrLf)
                If Not iLastColumn = rs.Fields("ColumnID").lValue And iLastColumn <> 0 Then
                    sHTML.bAppend("</TR>" & StringFunctions.vbCrLf)
                    sHTML.bAppend("</TABLE></TD>" & StringFunctions.vbCrLf)
                    sHTML.bAppend("<TD " & sAdd & "  " & sColumnTags & ">" & StringFunctions.vbCrLf)
                    sHTML.bAppend("<TABLE Border=""0"" width=""" & "100%" & """>" & StringFunctions.vbCrLf)
                End If

                ' The flags are compared with True, which is -1 here, so only a stored -1 counts.
                If rs.Fields("NewRow").lValue = True Then
                    If iLastColumn = rs.Fields("ColumnID").lValue Then
                        sHTML.bAppend("</TR>" & StringFunctions.vbCrLf)
                    End If
                    sHTML.bAppend("<TR " & sRowTags & ">" & StringFunctions.vbCrLf)
                End If


                If rs.Fields("NewColumn").lValue = True Then
                    sHTML.bAppend("<TD " & sColumnTags & ">" & StringFunctions.vbCrLf)
                End If

                iLastColumn = rs.Fields("ColumnID").lValue

                sHTML.bAppend(sValue & StringFunctions.vbCrLf)
                sHTML.bAppend("</TD>" & StringFunctions.vbCrLf)
                sHTML.bAppend(sEndValue & StringFunctions.vbCrLf)

                rs.MoveNext()
            End While
            sHTML.bAppend("</TR>" & StringFunctions.vbCrLf)
            sHTML.bAppend("</TABLE>" & StringFunctions.vbCrLf)
            msGetLinks = sHTML.sString
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Repeatedly replaces the first $TRA$…$TRE$ pair with the translation of the text between
    ''' them. For "a$TRA$Hallo$TRE$b", i is 2 and iLast is 12, giving "a" &amp; translate("Hallo")
    ''' &amp; "b". A $TRA$ with no end marker loses "TRA$" and keeps a "$", so the loop always ends.
    ''' </summary>
    Public Function gsTranslateContent(ByVal oclientinfo As ClientInfo, ByVal sHTML As String, ByVal sLanguage As String) As String

        Dim i As Integer
        Dim iLast As Integer
        Dim sTranslation As String

        i = StringFunctions.InStr(1, sHTML, "$TRA$", True)
        While i > 0
            sTranslation = ""
            iLast = StringFunctions.InStr(1, sHTML, "$TRE$", True)
            If iLast > 0 Then
                sTranslation = Dictionary.gsTranslateUserLanguage(oclientinfo, StringFunctions.Mid(sHTML, i + 5, iLast - i - 5), sLanguage)
                sHTML = StringFunctions.Left(sHTML, i - 1) & sTranslation & StringFunctions.Mid(sHTML, iLast + 5)
            Else
                sHTML = StringFunctions.Left(sHTML, i) & StringFunctions.Mid(sHTML, i + 5)
            End If
            i = StringFunctions.InStr(1, sHTML, "$TRA$", True)
        End While

        Return sHTML

    End Function

    ''' <summary>
    ''' Lists every catalog below the default group, followed by every active webshop product, each
    ''' with a link. Links use "Shop=" and the current database in place of the client and shop
    ''' tokens, so they work without a session client ID.
    ''' </summary>
    Private Function msGetCompleteList(ByVal oItem As ASPWebShopItem) As String

        Dim sHTML As New FastString
        Dim rs As Recordset
        Dim sSQL As String
        Dim sValue As String
        Dim sCatalogTree As String
        Dim sID As String
        Dim sParam As String

        sID = oItem.oProp.gsGetProperty(oItem, ASPWebShopEnum.wfEnumShopProperties.wfPropWebshopDefaultGroupID)
        sCatalogTree = gsGetDBValue(oItem.oClientInfo, "CatalogTree", "tdProductCatalogs", "CatalogID=" & CStr(glCInt(sID)), "", wfEnumDataSources.wfDataSourceData)
        ' In LIKE each underscore matches one character. A catalog whose tree is T plus four
        ' characters and a dot, followed by anything, is therefore treated as a descendant.
        sParam = " catalogtree like " & gsStr2Sql(sCatalogTree & "____.%")
        ' For other languages, the description and small image come from tdProductCatalogDesc,
        ' falling back to the catalog's own values when no translation exists.
        If oItem.sLanguage = oItem.sLanguageInternal Then
            sSQL = "select pc.CatalogID, pc.CatalogName, pc.CatalogDesc, pc.DocumentIDSmall, pc.CatalogTree " & _
                   " from tdProductCatalogs as pc " & _
                   " Where" & sParam & " order by catalogtree"
        Else
            sSQL = "select pc.CatalogID, pc.CatalogName, ISNULL(pcd.CatalogDesc,pc.CatalogDesc) as CatalogDesc," & _
                   "ISNULL(pcd.DocumentIDSmall,pc.DocumentIDSmall) as DocumentIDSmall, pc.CatalogTree " & _
                   " from tdProductCatalogs as pc left join tdProductCatalogDesc as pcd ON pc.CatalogID=pcd.CatalogID " & _
                   "AND pcd.Language=" & gsStr2Sql(oItem.sLanguage) & " Where" & sParam & " order by catalogtree"
        End If
        rs = grsGetDBRecordsetDirect(oItem.oClientInfo, sSQL)

        sHTML.bAppend("<TABLE>")

        While Not rs.EOF
            ' An empty description falls back to the catalog name.
            sValue = rs.Fields("CatalogDesc").sValue
            If sValue = "" Then
                sValue = rs.Fields("CatalogName").sValue
            End If
            sHTML.bAppend("<TR>")
            sHTML.bAppend("<TD>")
            sHTML.bAppend(sValue)
            sHTML.bAppend("</TD>")
            sValue = ASPWebShopLink.gsGetLink(oItem, sValue, rs.Fields("CatalogID").sValue, rs.Fields("CatalogID").sValue, oItem.sLanguage, ASPWebShopEnum.wfEnumActionType.wfActionProducts, "", sValue)
            sValue = Replace(sValue, "ClientID=" & oItem.wfCacheClientID, "Shop=" & oItem.oClientInfo.oClientProperties.sCurrentDatabase)
            sValue = Replace(sValue, "&Shop=" & oItem.wfCacheShopID, "")
            sHTML.bAppend("<TD>")
            sHTML.bAppend(sValue)
            sHTML.bAppend("</TD>")
            sHTML.bAppend("</TR>")
            rs.MoveNext()
        End While
        ' Products are included only if active and present in tdWebShopProducts. Each shows its
        ' matchcode, or name1 when that is empty.
        sSQL = "select p.name1, p.name2, p.matchcode, p.MatchcodeAdd, " & _
               "wsp.WebDescription,p.ProductID from tdProducts as p INNER join tdWebShopProducts as wsp on " & _
               "p.ProductID=wsp.ProductID  Where p.InActive = 0 " & _
               " ORDER BY p.ProductID"
        rs = grsGetDBRecordsetDirect(oItem.oClientInfo, sSQL)
        While Not rs.EOF
            sValue = rs.Fields("matchcode").sValue
            If sValue = "" Then
                sValue = rs.Fields("name1").sValue
            End If
            sHTML.bAppend("<TR>")
            sHTML.bAppend("<TD>")
            sHTML.bAppend(sValue)
            sHTML.bAppend("</TD>")
            sValue = ASPWebShopLink.gsGetLink(oItem, sValue, rs.Fields("ProductID").sValue, "0", oItem.sLanguage, ASPWebShopEnum.wfEnumActionType.wfActionProductDetails, "", sValue)
            sValue = Replace(sValue, "ClientID=" & oItem.wfCacheClientID, "Shop=" & oItem.oClientInfo.oClientProperties.sCurrentDatabase)
            sValue = Replace(sValue, "&Shop=" & oItem.wfCacheShopID, "")
            sHTML.bAppend("<TD>")
            sHTML.bAppend(sValue)
            sHTML.bAppend("</TD>")
            sHTML.bAppend("</TR>")
            rs.MoveNext()
        End While
        sHTML.bAppend("</TABLE>")
        Return sHTML.sString
    End Function

End Class
