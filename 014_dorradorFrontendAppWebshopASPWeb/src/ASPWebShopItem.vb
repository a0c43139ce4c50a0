' Carries the state of one web shop request and supplies the helpers that the shop's rendering and
' ordering code reads from it. Callers fill the public fields (client info, HTTP objects, action,
' shop, language, customer and tax data) and then read derived values such as price list, currency
' unit, sign and decimals. Those values are looked up in the database on first use and cached in
' private fields, so the fields they depend on must be set first. Most of the class is fixed
' strings: placeholder tokens left in generated HTML for later substitution, form control and
' command names, client value keys, and CSS class names and selectors. The remaining methods build
' links and buttons, escape and strip HTML, choose product names, price products for anonymous or
' B2B customers and hand the final order step to ASPWebShopProcessOrder.
Imports System.Web

Imports dorrador.Sys.Main
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.File
Imports dorrador.Sys.Xml
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Email

Imports dorrador.BusinessTasks.ArticleManagement.Attributes.Attributes
Imports dorrador.BusinessTasks.Sales.Prices
Imports dorrador.BusinessTasks.Sales.Orders
Imports dorrador.BusinessTasks.Base.General
Imports dorrador.BusinessTasks.Base.Units
Imports dorrador.BusinessTasks.Base.MailTools
Imports dorrador.BusinessTasks.Stock
Imports dorrador.BusinessTasks.SysDocument

Imports dorrador.FrontendApp.Webshop.Modulation
Imports dorrador.FrontendApp.Webshop.AddIn
Imports dorrador.FrontendApp.Webshop.ASPWebshop.ASPWebShopEnum

Public Class ASPWebShopItem
	''' <summary>
	''' Key text passed to gsXMLEncrypt by gsEncrypt and to gsXMLDecrypt by gsDecrypt. Changing it
	''' means gsDecrypt no longer uses the key that gsEncrypt used for values stored earlier.
	''' </summary>
	Const wfKeyPassword As String = "Kennwortverschluesselung"

	''' <summary>
	''' Backing field for oMail. It is created on the first read of oMail and then reused for as
	''' long as this item lives.
	''' </summary>
	Private moMailInt As EmailClient
	''' <summary>
	''' These two info objects are never created in this class and stay Nothing until a caller
	''' assigns them.
	''' </summary>
	Public oAddressInfo As ASPWebShopAddressInfo
	Public oPaymentInfo As ASPWebShopPaymentInfo

	''' <summary>
	''' oClientInfo goes into every database, property, translation and client value call in this
	''' class. It must be assigned before the first read of any lazily computed property, such as
	''' lPriceList, sCurr, colLanguages, sLanguageInternal or sWebPageRootFinal.
	''' </summary>
	Public oClientInfo As ClientInfo
	Public oRequest As HttpRequest
	Public oServer As HttpServerUtility
	Public oResponse As HttpResponse
	Public sAction As String
	Public sModulation As String
	''' <summary>
	''' Starts as "tdWebShopContent". The clause field below has no default and starts as Nothing.
	''' </summary>
	Public sProductDetailContentTable As String = "tdWebShopContent"
	Public sProductDetailContentTableClause As String
	Public bSaveforCache As Boolean
	Public sHTMLHeaderCache As String
	Public sHTMLLinkListCache As String
	Public sHTMLDetailProductListCache As String
	Public sHTMLDetailProductListEntryCache As String
	Public sHTMLDetailSubGroupEntryCache As String
	Public sHTMLDetailProductDetailCache As String
	Public sHTMLDetailAdditionalPart1Cache As String
	Public sHTMLDetailAdditionalPart2Cache As String
	Public sHTMLStyleCache As String
	Public sShop As String
	Public lShopID As Integer
	Public lType As wfEnumActionType
	Public sParam As String
	Public sGroup As String
	Public lReport As String
	Public sPage As String
	Public sPages As String
	Public bDetailOnly As Boolean
	Public bNoLinkList As Boolean
	Public sVariant As String
	Public colFormParameter As Collection

	''' <summary>
	''' bNet chooses the price type that gcGetProductPrice passes to SalesPrices.gcGetProductPrice2:
	''' True passes 1 and False passes 2. It has no effect on the B2B path.
	''' </summary>
	Public bNet As Boolean
	Public bShipmentNet As Boolean
	Public sShipmentType As String
	Public bPaymentNet As Boolean
	Public colTaxSums As Collection
	Public bHasProducts As Boolean
	''' <summary>
	''' bIsB2BLogin switches sCurr, sCurrSign and lCurrDecimals to the customer fields below. It
	''' also sends gcGetProductPrice down the customer price plus discount path, except under the
	''' SMSShop modulation.
	''' </summary>
	Public bIsB2BLogin As Boolean
	Public bIsReadOnlyAccount As Boolean
	Public lAction As wfEnumShoppingCartActionRefresh
	Public lLastShoppingAction As wfEnumShoppingCartActionRefresh
	Public lOrderID As Integer
	''' <summary>
	''' lCustomerID selects customer prices and discounts in gcGetProductPrice and the row read by
	''' lAddressID. sCustomerCurrUnit and bCustomerPriceType go into the B2B price lookup.
	''' lCustomerTax and sCustomerTaxEUCountry are used on both price paths.
	''' </summary>
	Public lCustomerID As Integer
	Public sCustomerCurrUnit As String
	''' <summary>
	''' Returned by sCurrSign and lCurrDecimals instead of the price list values whenever
	''' bIsB2BLogin is True.
	''' </summary>
	Public sCustomerCurrSign As String
	Public bCustomerPriceType As Boolean
	Public lCustomerTax As Integer
	Public sCustomerTaxEUCountry As String
	Public lCustomerCurrDecimals As Integer
	Public sCustomerCountry As String
	Public lRepresentativeID As Integer
	Public sErrMessage As String
	Public bMail As Boolean
	Public bTextOnly As Boolean
	Public sSearchProducts As String
	Public sSearchProductsAdd As String
	Public bSearchAdvanced As Boolean
	Public sSearchGroup As String
	Public bSearchSubGroups As Boolean
	Public bIsSearchLinkList As Boolean
	Public sCatalog As String
	Public sLanguage As String
	Public bNoUseInternalLanguage As Boolean
	Public lStartAction As wfEnumStartActionType
	Public lExternalLinkList As Integer
	Public lExternalDetail As Integer
	Public lColumnCount As Integer
	''' <summary>
	''' Filled as a side effect of reading sCurrAlternate. They stay 0 and Nothing until that
	''' property has been read with an alternate currency configured.
	''' </summary>
	Public lCurrDecimalsAlternate As Integer
	Public sCurrSignAlternate As String
	Public sHTMLTransfer As String
	Public sHTMLMetatag As String

	Private msSearchText As String
	Public ReadOnly Property sSearchText() As String
		Get
			' Translated once, with the value sLanguage has at the first read. A later change of
			' sLanguage does not change the cached text. Only an empty translation result leads to
			' a new translation on the next read.
			If msSearchText = "" Then msSearchText = Dictionary.gsTranslateUserLanguage(oClientInfo, "(Ihre Suche)", sLanguage)
			Return msSearchText
		End Get
	End Property

    Public ReadOnly Property oMail() As EmailClient
        Get
            ' Lazily created and then shared, so settings made on the client through one read are
            ' seen by the next read.
            If moMailInt Is Nothing Then moMailInt = New EmailClient()
            Return moMailInt
        End Get
    End Property

    Public ReadOnly Property oMail2() As MailTools
        Get
            ' Unlike oMail, each read returns a new MailTools instance, so nothing set on one read
            ' carries over to the next.
            Return New MailTools()
        End Get
    End Property

	''' <summary>
	''' oProp, oMemoRef, oImageRef, oEntityParams and oShopAttributes all follow the same pattern.
	''' Each is created on its first read and kept for this item, so every caller going through one
	''' item shares one instance.
	''' </summary>
	Private moProp As ASPWebShopProperties
    Public ReadOnly Property oProp() As ASPWebShopProperties
        Get
            If moProp Is Nothing Then
                moProp = New ASPWebShopProperties
            End If
            Return moProp
        End Get
    End Property

    Private moMemoRef As ASPWebShopMemoRef
    Friend ReadOnly Property oMemoRef() As ASPWebShopMemoRef
        Get
            If moMemoRef Is Nothing Then
                moMemoRef = New ASPWebShopMemoRef
            End If
            Return moMemoRef
        End Get
    End Property

    Private moImageRef As ASPWebShopImageRef
    Friend ReadOnly Property oImageRef() As ASPWebShopImageRef
        Get
            If moImageRef Is Nothing Then
                moImageRef = New ASPWebShopImageRef
            End If
            Return moImageRef
        End Get
    End Property

    Private moEntityParams As ASPWebShopEntityParams
    Friend ReadOnly Property oEntityParams() As ASPWebShopEntityParams
        Get
            If moEntityParams Is Nothing Then
                moEntityParams = New ASPWebShopEntityParams
            End If
            Return moEntityParams
        End Get
    End Property


	Private moShopAttributes As ASPWebShopAttributes

	Friend ReadOnly Property oShopAttributes() As ASPWebShopAttributes
		Get
			If moShopAttributes Is Nothing Then
				moShopAttributes = New ASPWebShopAttributes
			End If
			Return moShopAttributes
		End Get
	End Property

	Private moModulationB2BLogin As Modulation.wfIWebshopModulation.IB2BLogin
	Friend ReadOnly Property oModulationB2BLogin() As Modulation.wfIWebshopModulation.IB2BLogin
		Get
			If moModulationB2BLogin Is Nothing Then
				' An empty modulation falls back to the "wf" prefix. For example, sModulation
				' "Filiale" asks for
				' "dorrador.FrontendApp.Webshop.Modulation.FilialeWebshop.B2BLogin" from
				' "FilialeWebshop".
				Dim sModu As String = sModulation
				If sModu = "" Then sModu = "wf"
				' Errors are suppressed only for the modulation-specific attempt, so a missing
				' specific class leaves the field Nothing instead of throwing.
				On Error Resume Next
				moModulationB2BLogin = CreateObject(sModu & "Webshop", "dorrador.FrontendApp.Webshop." & "Modulation." & sModu & "Webshop.B2BLogin")
				On Error GoTo 0

				' The fallback type name has no modulation prefix in its namespace and runs with
				' normal error handling, so if it also cannot be created, the error reaches the
				' caller.
				If moModulationB2BLogin Is Nothing Then
					'... und wieder Fehlertoleranz herstellen
					moModulationB2BLogin = CreateObject(sModu & "Webshop", "dorrador.FrontendApp.Webshop.Modulation.Webshop.B2BLogin")
				End If

			End If
			Return moModulationB2BLogin
		End Get
	End Property

	Private mlPriceList As Integer
	Public Property lPriceList() As Integer
		Get
			' 0 means "not yet resolved". Resolution stores -1 when neither source gives a price
			' list, and that value is nonzero, so the lookup is not repeated on later reads.
			If mlPriceList = 0 Then
				Dim lPrice As Integer
				' The client value comes first, and the default -1 marks it as unset; the shop
				' property is used only then. For example, client value 4 gives 4, an unset client
				' value with property "7" gives 7, and both missing gives -1. CInt throws on a
				' non-numeric property text.
				lPrice = glCInt(gvntGetClientValue(oClientInfo, wfClientValuePriceListID, -1))
				If lPrice = -1 Then
					Dim sPriceList As String
					sPriceList = oProp.gsGetProperty(Me, wfEnumShopProperties.wfEnumPriceListID)
					If sPriceList = "" Then
						mlPriceList = -1
					Else
						mlPriceList = CInt(sPriceList)
					End If
				Else
					mlPriceList = lPrice
				End If
				' Assigning sCurr runs its setter, so resolving the price list also loads the
				' currency sign and decimals of that list from tdCurrencies.
				sCurr = gsGetDBValue(oClientInfo, "CurrUnit", "tdPriceLists", "PriceListID=" & mlPriceList)
			End If
			Return mlPriceList
		End Get
		Set(ByVal value As Integer)
			' -1 puts the property back into the unresolved state 0 and clears the currency, so
			' the next read resolves the price list again from the client value and the shop
			' property.
			If value = -1 Then
				mlPriceList = 0
				sCurr = ""
			Else
				mlPriceList = value
				' Any other value is stored as is, and its currency unit, sign and decimals are
				' reloaded at once through the sCurr setter.
				sCurr = gsGetDBValue(oClientInfo, "CurrUnit", "tdPriceLists", "PriceListID=" & mlPriceList)
			End If
		End Set
	End Property

	Private msCurr As String
	Private msCurrSign As String
	Private mlCurrDecimals As Integer
	Public Property sCurr() As String
		Get
			' B2B customers use their own currency unit when one is set. The cached msCurr is
			' never returned on this path.
			If bIsB2BLogin = True Then
				If sCustomerCurrUnit = "" Then
					' Assigning lPriceList runs its setter, which also sets msCurr, the sign and
					' the decimals. The unit is then read again from tdPriceLists for the return
					' value.
					lPriceList = glCInt(oProp.gsGetProperty(Me, wfEnumShopProperties.wfEnumPriceListID))
					Return gsGetDBValue(oClientInfo, "CurrUnit", "tdPriceLists", "PriceListID=" & lPriceList)
				Else
					Return sCustomerCurrUnit
				End If
			Else
				' For anonymous visitors the unit is cached in msCurr. The first read loads it
				' through the lPriceList setter, so later reads take the cached branch.
				If msCurr = "" Then
					lPriceList = glCInt(oProp.gsGetProperty(Me, wfEnumShopProperties.wfEnumPriceListID))
					Return gsGetDBValue(oClientInfo, "CurrUnit", "tdPriceLists", "PriceListID=" & lPriceList)
				Else
					Return msCurr
				End If
			End If

		End Get
		Set(ByVal Value As String)
			' The unit is stored first, and then CurrDecimals and CurrSign are read from
			' tdCurrencies. The unit is placed inside single quotes in the condition. An empty
			' unit clears both values without a query.
			msCurr = Value
			If Value = "" Then
				mlCurrDecimals = 0
				msCurrSign = ""
			Else
				Dim oRS As Recordset
				oRS = grsGetDBRecordset(oClientInfo, _
				  "CurrDecimals, CurrSign", _
				  "tdCurrencies", _
				  "CurrUnit='" & msCurr & "'")
				mlCurrDecimals = oRS.Fields("CurrDecimals").lValue
				msCurrSign = oRS.Fields("CurrSign").sValue
			End If

		End Set
	End Property


	Private msCurrAlternate As String
	Public ReadOnly Property sCurrAlternate() As String
		Get
			' "0" marks "looked up, nothing configured", so later reads return "" without reading
			' the property again. A configured alternate currency is re-read from the property and
			' from tdCurrencies on every access.
			If msCurrAlternate = "0" Then
				Return ""
			Else
				msCurrAlternate = oProp.gsGetProperty(Me, wfEnumShopProperties.wfEnumCurrencyAlternate)
				' Assigning to the property's own name sets the getter's return value, which the
				' following lines also read as the unit to look up.
				sCurrAlternate = msCurrAlternate
				If sCurrAlternate <> "" Then
					Dim oRS As Recordset
					oRS = grsGetDBRecordset(oClientInfo, _
					  "CurrDecimals, CurrSign", _
					  "tdCurrencies", _
					  "CurrUnit='" & sCurrAlternate & "'")
					lCurrDecimalsAlternate = oRS.Fields("CurrDecimals").lValue
					sCurrSignAlternate = oRS.Fields("CurrSign").sValue
				End If
				' An empty property value is turned into the "0" marker only after the lookup step
				' has been skipped, so the very first read also returns "".
				If msCurrAlternate = "" Then msCurrAlternate = "0"
			End If

		End Get
	End Property


	Public ReadOnly Property sCurrSign() As String
		Get
			' For anonymous visitors the sign comes from the sCurr setter, so it is empty until
			' sCurr or lPriceList has been set or resolved.
			If bIsB2BLogin Then
				Return sCustomerCurrSign
			Else
				Return msCurrSign
			End If
		End Get
	End Property

	Public ReadOnly Property lCurrDecimals() As Integer
		Get
			' This follows the same source rule as sCurrSign: the customer decimals under B2B,
			' otherwise the decimals loaded by the sCurr setter, which are 0 until then.
			If bIsB2BLogin Then
				Return lCustomerCurrDecimals
			Else
				Return mlCurrDecimals
			End If
		End Get
	End Property

	''' <summary>
	''' Default property indexed by an item. It reads AddressID from tdCustomers for the argument's
	''' lCustomerID through the argument's oClientInfo, not this instance's, so item(other) looks up
	''' the other item's customer.
	''' </summary>
	Default Public ReadOnly Property lAddressID(ByVal oItem As ASPWebShopItem) As Integer
		Get
			Return glGetDBValue(oItem.oClientInfo, "AddressID", "tdCustomers", "CustomerID=" & oItem.lCustomerID)
		End Get
	End Property

	'================================ CONST
	'------------------------------ const ASPWebSHop
	Public ReadOnly Property sWebPageRoot() As String
		Get
			' Placeholder text left in generated paths and replaced later. wfWebshopFile and
			' wfPortalFile put it in front of their paths when bComplete is True.
			Return "$WebPageRoot$"
		End Get
	End Property

	Public ReadOnly Property sMemoBookmark() As String
		Get
            ' Fixed URL-shaped marker strings. Like the three replace markers below, each getter
            ' returns a literal and never builds it from request data.
            Return "http://shop.aspx/"
		End Get
	End Property

	Public ReadOnly Property sPortalBookmark() As String
		Get
			Return "http://cms.aspx"
		End Get
	End Property


	Public ReadOnly Property sReplacePathApp() As String
		Get
			Return "http://replaceapp/"
		End Get
	End Property

	Public ReadOnly Property sReplacePathDoc() As String
		Get
			Return "http://replacedoc/"
		End Get
	End Property

	Public ReadOnly Property sReplaceEmpty() As String
		Get
			Return "http://replaceempty"
		End Get
	End Property


	Public ReadOnly Property sShopName() As String
		Get
			' Placeholder rather than the shop name held in sShop. wfWebshopFile inserts it into
			' the paths of external shop folders.
			Return "$ShopName$"
		End Get
	End Property

	Public ReadOnly Property sDebugBorder() As String
		Get
			' Property read errors are ignored. An error leaves the result Nothing, which compares
			' equal to "", so both an error and an empty property give "0".
			On Error Resume Next
			sDebugBorder = oProp.gsGetProperty(Me, wfEnumShopProperties.wfEnumDebugBorder)
			If sDebugBorder = "" Then
				sDebugBorder = "0"
			End If
			On Error GoTo 0
		End Get
	End Property

	Private msWebPageRootFinal As String
	Public ReadOnly Property sWebPageRootFinal() As String
		Get
			If msWebPageRootFinal = "" Then
				' This is the real web root from the client info, unlike the sWebPageRoot
				' placeholder. It is cached once a non-empty value has been read.
				msWebPageRootFinal = oClientInfo.sWebPageRoot
			End If
			Return msWebPageRootFinal
		End Get
	End Property

	Private mcolLanguages As Collection
	Public ReadOnly Property colLanguages() As Collection
		Get
			If mcolLanguages Is Nothing Then
				' Loaded once from every row of tdUserLanguages, with no condition, as LanguageID
				' strings in recordset order. An empty table gives an empty collection that is
				' still cached.
				mcolLanguages = New Collection
				Dim oRS As Recordset
				oRS = grsGetDBRecordset(oClientInfo, "LanguageID", "tdUserLanguages", "")
				Do While Not oRS.EOF
					mcolLanguages.Add(CStr(oRS.Fields("LanguageID").Value), "", -1, -1)
					oRS.MoveNext()
				Loop
			End If
			Return mcolLanguages
		End Get
	End Property

	Private msLanguageInternal As String
	Public ReadOnly Property sLanguageInternal() As String
		Get
			' Read from the general property "InternalLanguage" with "D" passed in the call. The
			' result is cached only when it is not empty.
			If msLanguageInternal = "" Then msLanguageInternal = GeneralProperties.gsGetGeneralProperty(oClientInfo, "InternalLanguage", "D", 0, 0)
			Return msLanguageInternal
		End Get
	End Property


	''' <summary>
	''' Modulation names compared with sModulation. gcGetProductPrice uses the SMSShop name to keep
	''' B2B logins on the price list path.
	''' </summary>
	Public ReadOnly Property wfModulationSMSShop() As String
		Get
			Return "SMSShop"
		End Get
	End Property

	Public ReadOnly Property wfModulationFiliale() As String
		Get
			Return "Filiale"
		End Get
	End Property

	Public ReadOnly Property wfModulationCondomi() As String
		Get
			Return "Condomi"
		End Get
	End Property

	Public ReadOnly Property wfModulationPelbevio() As String
		Get
			Return "Pelbevio"
		End Get
	End Property

	' The captions the thank-you page marks its parts with (HTML comments).
	Public ReadOnly Property wfStyleCaptionShoppingCartHeader() As String
		Get
			Return "ShoppingCartHeader"
		End Get
	End Property

	Public ReadOnly Property wfStyleCaptionShoppingCartThanks() As String
		Get
			Return "ShoppingCartThanks"
		End Get
	End Property

	Public ReadOnly Property wfWebshopFile(Optional ByVal bComplete As Boolean = True) As String
		Get
			' Delegates with an empty description, so this overload always yields
			' "/Shop/Shop.aspx", prefixed with the root placeholder when bComplete is True.
			Return wfWebshopFile(bComplete, "")
		End Get
	End Property

	Public ReadOnly Property wfWebshopFile(ByVal bComplete As Boolean, ByVal sExternalDesc As String) As String
		Get

			' The external folder property is read even when sExternalDesc is empty.
			Dim lExternal As Integer = glCInt(oProp.gsGetProperty(Me, wfEnumShopProperties.wfEnumExternalFolder))
			Dim strReturn As String
			' An external path needs both a description and a nonzero external folder property.
			' For example, property 1 and description "Detail" with bComplete give
			' "$WebPageRoot$/Shop/$ShopName$/Detail.aspx", while property 0 gives
			' "$WebPageRoot$/Shop/Shop.aspx".
			If sExternalDesc = "" Or lExternal = 0 Then
				strReturn = "/Shop/Shop.aspx"
			Else
				strReturn = "/Shop/" & sShopName & "/" & sExternalDesc & ".aspx"
			End If
			If bComplete Then Return sWebPageRoot & strReturn
			Return strReturn
		End Get
	End Property

	Public ReadOnly Property wfPortalFile(Optional ByVal bComplete As Boolean = True) As String
		Get
			' Same root rule as wfWebshopFile: True gives "$WebPageRoot$/CMS/CMS.aspx" and False
			' gives "/CMS/CMS.aspx".
			If bComplete Then
				Return sWebPageRoot & "/CMS/CMS.aspx"
			Else
				Return "/CMS/CMS.aspx"
			End If
		End Get
	End Property

	''' <summary>
	''' Form field names for the product, order field, delivery date, variant, main variant and memo
	''' inputs.
	''' </summary>
	Public ReadOnly Property wfProductID() As String
		Get
			Return "ProductID"
		End Get
	End Property

	Public ReadOnly Property wfOrderField() As String
		Get
			Return "OrderField"
		End Get
	End Property
	Public ReadOnly Property wfDeliveryDate() As String
		Get
			Return "DeliveryDate"
		End Get
	End Property
	Public ReadOnly Property wfProductIDVariant() As String
		Get
			Return "ProductVariantID"
		End Get
	End Property
	Public ReadOnly Property wfMainVariantID() As String
		Get
			Return "MainVariantID"
		End Get
	End Property
	Public ReadOnly Property wfProductMemo() As String
		Get
			Return "ProductMemo"
		End Get
	End Property


	''' <summary>
	''' Names of the B2B login text inputs, user and password.
	''' </summary>
	Public ReadOnly Property wfB2BLoginInput() As String
		Get
			Return "txtB2BLoginInput"
		End Get
	End Property

	Public ReadOnly Property wfB2BLoginPWD() As String
		Get
			Return "txtB2BLoginPWD"
		End Get
	End Property

	Public ReadOnly Property wfIgnoreShoppingCartSwitch() As String
		Get
			Return "IgnoreShoppingCartSwitch"
		End Get
	End Property

	''' <summary>
	''' Tokens wrapped in $ or @ are written into cached HTML and links and swapped for real values
	''' later. gsGetLinkShoppingCart, for example, leaves $ClientID$, $CacheGroup$ and
	''' $CacheLanguage$ in its link.
	''' </summary>
	Public ReadOnly Property wfCacheSSL() As String
		Get
			Return "@SSLChecked@"
		End Get
	End Property

	Public ReadOnly Property wfCacheGroup() As String
		Get
			Return "$CacheGroup$"
		End Get
	End Property

	Public ReadOnly Property wfCacheShopID() As String
		Get
			Return "$CacheShopID$"
		End Get
	End Property
	Public ReadOnly Property wfCacheLanguage() As String
		Get
			Return "$CacheLanguage$"
		End Get
	End Property
	Public ReadOnly Property wfCacheParam() As String
		Get
			Return "$CacheParam$"
		End Get
	End Property
	Public ReadOnly Property wfCacheType() As String
		Get
			Return "$CacheType$"
		End Get
	End Property
	Public ReadOnly Property wfCacheClientID() As String
		Get
			Return "$ClientID$"
		End Get
	End Property
	Public ReadOnly Property wfCacheProductGroup() As String
		Get
			Return "@ProductGroup@"
		End Get
	End Property

	''' <summary>
	''' Further @ tokens, for link list, search, report, B2B, separator, sub-group, product list,
	''' footer, product and external markers. The two external markers are appended to the end of
	''' the shopping cart link.
	''' </summary>
	Public ReadOnly Property wfCacheLinkListComplete() As String
		Get
			Return "@LinkListComplete@"
		End Get
	End Property

	Public ReadOnly Property wfCacheProductGroupAlways() As String
		Get
			Return "@ProductGroupAlways@"
		End Get
	End Property

	Public ReadOnly Property wfCacheSearch() As String
		Get
			Return "@Search@"
		End Get
	End Property
	Public ReadOnly Property wfCacheSearchAlways() As String
		Get
			Return "@SearchAlways@"
		End Get
	End Property
	Public ReadOnly Property wfCacheReport() As String
		Get
			Return "@Report@"
		End Get
	End Property

	Public ReadOnly Property wfCacheChangeB2B() As String
		Get
			Return "@ChangeB2B@"
		End Get
	End Property
	Public ReadOnly Property wfCacheSeperator() As String
		Get
			Return "@Seperator@"
		End Get
	End Property
	Public ReadOnly Property wfCacheSeperatorWhenChangeB2B() As String
		Get
			Return "@SeperatorWhenChangeB2B@"
		End Get
	End Property
	Public ReadOnly Property wfCacheSeperatorWhenSearch() As String
		Get
			Return "@SeperatorWhenSearch@"
		End Get
	End Property
	Public ReadOnly Property wfCacheB2BLogin() As String
		Get
			Return "@B2BLogin@"
		End Get
	End Property
	Public ReadOnly Property wfCacheSubGroups() As String
		Get
			Return "@SubGroups@"
		End Get
	End Property
	Public ReadOnly Property wfCacheProductList() As String
		Get
			Return "@ProductList@"
		End Get
	End Property
	Public ReadOnly Property wfCacheFooter() As String
		Get
			Return "@Footer@"
		End Get
	End Property

	Public ReadOnly Property wfCacheProductID() As String
		Get
			Return "@ProductID@"
		End Get
	End Property

	Public ReadOnly Property wfCacheExternalDetail() As String
		Get
			Return "@ExternalDetail@"
		End Get
	End Property

	Public ReadOnly Property wfCacheExternalLinkList() As String
		Get
			Return "@ExternalLinkList@"
		End Get
	End Property
	''' <summary>
	''' Tokens for paging navigation: first, previous, next, last, the move action, and the current
	''' and total page numbers.
	''' </summary>
	Public ReadOnly Property wfCacheNavFirst() As String
		Get
			Return "$MoveFirst$"
		End Get
	End Property
	Public ReadOnly Property wfCacheNavPrevious() As String
		Get
			Return "$MovePrevious$"
		End Get
	End Property
	Public ReadOnly Property wfCacheNavNext() As String
		Get
			Return "$MoveNext$"
		End Get
	End Property
	Public ReadOnly Property wfCacheNavLast() As String
		Get
			Return "$MoveLast$"
		End Get
	End Property
	Public ReadOnly Property wfCacheNavAction() As String
		Get
			Return "$MoveAction$"
		End Get

	End Property

	Public ReadOnly Property wfCacheNavPage() As String
		Get
			Return "$NavPage$"
		End Get

	End Property
	Public ReadOnly Property wfCacheNavPages() As String
		Get
			Return "$NavPages$"
		End Get
	End Property

	Public ReadOnly Property wfCacheMetatag() As String
		Get
			Return "$Metatag$"
		End Get
	End Property

	''' <summary>
	''' Opening and closing text of an HTML comment. Output placed between them is hidden by the
	''' browser.
	''' </summary>
	Public ReadOnly Property wfCommentStartNotDetailOnly() As String
		Get
			Return "<!-- Not DetailOnly"
		End Get
	End Property

	Public ReadOnly Property wfCommentEndNotDetailOnly() As String
		Get
			Return "Not DetailOnly -->"
		End Get
	End Property

	''' <summary>
	''' Keys for the per-client value store. gvntGetClientValue reads it and gbSetClientValue writes
	''' it. In this class, lPriceList reads the price list key, and gbExecuteFinal reads the
	''' temporary order key and writes the order ID key.
	''' </summary>
	Public ReadOnly Property wfClientValuePaymentReference() As String
		Get
			Return "PaymentReference"
		End Get
	End Property
	Public ReadOnly Property wfClientValueAffilinet() As String
		Get
			Return "Affilinet"
		End Get
	End Property
	Public ReadOnly Property wfClientValueOrderID() As String
		Get
			Return "WebShopOrderID"
		End Get
	End Property

	Public ReadOnly Property wfClientValueOrderIDTemp() As String
		Get
			Return "WebShopOrderIDTemp"
		End Get
	End Property

	Public ReadOnly Property wfClientValueOrderManual() As String
		Get
			Return "WebShopOrderManual"
		End Get
	End Property
	Public ReadOnly Property wfClientValueMailType() As String
		Get
            Return "WebShopMailType"
        End Get
	End Property
	Public ReadOnly Property wfClientValueSearch() As String
		Get
			Return "WebShopSearch"
		End Get
	End Property
	Public ReadOnly Property wfClientValueSearchPage() As String
		Get
			Return "WebShopSearchPage"
		End Get
	End Property
	Public ReadOnly Property wfClientValueChangeTax() As String
		Get
			Return "WebShopChangeTax"
		End Get
	End Property

	Public ReadOnly Property wfClientValueLoginInfo() As String
		Get
			Return "WebShopLoginInfo"
		End Get
	End Property

	Public ReadOnly Property wfClientValueCustomerID() As String
		Get
			Return "WebShopCustomerID"
		End Get
	End Property

	Public ReadOnly Property wfClientValueTax() As String
		Get
			Return "WebShopTax"
		End Get
	End Property

	Public ReadOnly Property wfClientValueTaxEUCountry() As String
		Get
			Return "WebShopCustomerTaxEUCountry"
		End Get
	End Property

	Public ReadOnly Property wfClientValueCustomerCountry() As String
		Get
			Return "WebShopCustomerCountry"
		End Get
	End Property

	Public ReadOnly Property wfClientValueShipmentType() As String
		Get
			Return "WebShopShipmentTYpe"
		End Get
	End Property


	Public ReadOnly Property wfClientValueTaxPriceType() As String
		Get
			Return "WebShopCustomerTaxPriceType"
		End Get
	End Property


	Public ReadOnly Property wfClientValueReadOnlyAccount() As String
		Get
			Return "WebShopReadOnlyAccount"
		End Get
	End Property

	Public ReadOnly Property wfClientValueRepresentativeID() As String
		Get
			Return "RepresentativeID"
		End Get
	End Property
	Public ReadOnly Property wfClientValuePriceListID() As String
		Get
			Return "WebShopPriceListID"
		End Get
	End Property

	''' <summary>
	''' Key for the stored product entries, followed by the names of their root, product and
	''' per-product fields (ID, quantity, name, price, decimals, delivery date, order field, memo,
	''' main variant).
	''' </summary>
	Public ReadOnly Property wfClientValueProducts() As String
		Get
			Return "WebShopProducts"
		End Get
	End Property

	Public ReadOnly Property wfClientValueProductsRoot() As String
		Get
			Return "Products"
		End Get
	End Property

	Public ReadOnly Property wfClientValueProductsProduct() As String
		Get
			Return "Product"
		End Get
	End Property


	Public ReadOnly Property wfClientValueProductsProductID() As String
		Get
			Return "ProductID"
		End Get
	End Property


	Public ReadOnly Property wfClientValueProductsProductQuantity() As String
		Get
			Return "Quantity"
		End Get
	End Property

	Public ReadOnly Property wfClientValueProductsProductName() As String
		Get
			Return "Productname"
		End Get
	End Property

	Public ReadOnly Property wfClientValueProductsProductPrice() As String
		Get
			Return "Price"
		End Get
	End Property

	Public ReadOnly Property wfClientValueProductsProductPriceDecimals() As String
		Get
			Return "PriceDecimals"
		End Get
	End Property

	Public ReadOnly Property wfClientValueProductsProductDeliveryDate() As String
		Get
			Return "DeliveryDate"
		End Get
	End Property

	Public ReadOnly Property wfClientValueProductsProductOrderField() As String
		Get
			Return "OrderField"
		End Get
	End Property

	Public ReadOnly Property wfClientValueProductsProductDecimals() As String
		Get
			Return "Decimals"
		End Get
	End Property

	Public ReadOnly Property wfClientValueProductsProductMemo() As String
		Get
			Return "ProductMemo"
		End Get
	End Property
	Public ReadOnly Property wfClientValueProductsProductMainVariant() As String
		Get
			Return "ProductMainVariant"
		End Get
	End Property

	''' <summary>
	''' Keys for the billing and shipping address values, followed by the names of the address root
	''' and its fields.
	''' </summary>
	Public ReadOnly Property wfClientValueAddress() As String
		Get
			Return "WebShopAddress"
		End Get
	End Property
	Public ReadOnly Property wfClientValueAddressShipping() As String
		Get
			Return "WebShopAddressShipping"
		End Get
	End Property
	Public ReadOnly Property wfClientValueAddressRoot() As String
		Get
			Return "Address"
		End Get
	End Property


	Public ReadOnly Property wfClientValueAddressCustomerID() As String
		Get
			Return "CustomerID"
		End Get
	End Property

	Public ReadOnly Property wfClientValueAddressCustomerNumber() As String
		Get
			Return "CustomerNumber"
		End Get
	End Property

	Public ReadOnly Property wfClientValueAddressAddrTitle() As String
		Get
			Return "AddrTitle"
		End Get
	End Property

	Public ReadOnly Property wfClientValueAddressName1() As String
		Get
			Return "Name1"
		End Get
	End Property

	Public ReadOnly Property wfClientValueAddressName2() As String
		Get
			Return "Name2"
		End Get
	End Property

	Public ReadOnly Property wfClientValueAddressStreet() As String
		Get
			Return "Street"
		End Get
	End Property


	Public ReadOnly Property wfClientValueAddressStreet2() As String
		Get
			Return "Street2"
		End Get
	End Property

	Public ReadOnly Property wfClientValueAddressCountry() As String
		Get
			Return "Country"
		End Get
	End Property

	Public ReadOnly Property wfClientValueAddressPostalCode() As String
		Get
			Return "PostalCode"
		End Get
	End Property

	Public ReadOnly Property wfClientValueAddressCity() As String
		Get
			Return "City"
		End Get
	End Property

	Public ReadOnly Property wfClientValueAddressPhoneNr() As String
		Get
			Return "PhoneNr"
		End Get
	End Property

	Public ReadOnly Property wfClientValueAddressFaxNr() As String
		Get
			Return "FaxNr"
		End Get
	End Property

	Public ReadOnly Property wfClientValueAddressEmail() As String
		Get
			Return "EMail"
		End Get
	End Property

	Public ReadOnly Property wfClientValueAddressEmail2() As String
		Get
			Return "EMail2"
		End Get
	End Property

	Public ReadOnly Property wfClientValueAddressComment() As String
		Get
			Return "Comment"
		End Get
	End Property

	Public ReadOnly Property wfClientValueAddressPOPostalCode() As String
		Get
			Return "POPostalCode"
		End Get
	End Property

    Public ReadOnly Property wfClientValueAddressEMailAddress() As String
        Get
            Return "EMailWebshop"
        End Get
    End Property

    Public ReadOnly Property wfClientValueAddressEMailWebshop() As String
        Get
            Return "EMailAddress"
        End Get
    End Property

	Public ReadOnly Property wfClientValueAddressPOBox() As String
		Get
			Return "POBox"
		End Get
	End Property

	Public ReadOnly Property wfClientValueAddressUstID() As String
		Get
			Return "UstID"
		End Get
	End Property

	''' <summary>
	''' Prefix ending in an underscore, to which a suffix is appended to form a full name.
	''' </summary>
	Public ReadOnly Property wfClientValueAddressAttribute() As String
		Get
			Return "Attribute_"
		End Get
	End Property


    Public ReadOnly Property wfClientValueAddressDoubleCheckID() As String
        Get
            Return "DoubleCheckID"
        End Get
    End Property

	''' <summary>
	''' Key for the payment values, followed by the names of the payment root, the payment type and
	''' the card and bank fields.
	''' </summary>
	Public ReadOnly Property wfClientValuePayment() As String
		Get
			Return "WebShopPayment"
		End Get
	End Property

	Public ReadOnly Property wfClientValuePaymentRoot() As String
		Get
			Return "Payment"
		End Get
	End Property

	Public ReadOnly Property wfClientValuePaymentType() As String
		Get
			Return "PaymentType"
		End Get
	End Property

	Public ReadOnly Property wfClientValuePaymentCreditCardTyp() As String
		Get
			Return "CreditCardTyp"
		End Get
	End Property

	Public ReadOnly Property wfClientValuePaymentCreditCardValidToMonth() As String
		Get
			Return "CreditCardValidToMonth"
		End Get
	End Property

	Public ReadOnly Property wfClientValuePaymentCreditCardValidToYear() As String
		Get
			Return "CreditCardValidToYear"
		End Get
	End Property

	Public ReadOnly Property wfClientValuePaymentCreditCardOwner() As String
		Get
			Return "CreditCardOwner"
		End Get
	End Property

	Public ReadOnly Property wfClientValuePaymentCreditCardNumber() As String
		Get
			Return "CreditCardNumber"
		End Get
	End Property

	Public ReadOnly Property wfClientValuePaymentCreditCardCheckNumber() As String
		Get
			Return "CreditCardCheckNumber"
		End Get
	End Property

	Public ReadOnly Property wfClientValuePaymentBank() As String
		Get
			Return "Bank"
		End Get
	End Property
	Public ReadOnly Property wfClientValuePaymentBankNumber() As String
		Get
			Return "BankNumber"
		End Get
	End Property
	Public ReadOnly Property wfClientValuePaymentBankAccountNumber() As String
		Get
			Return "BankAccountNumber"
		End Get
	End Property
	Public ReadOnly Property wfClientValuePaymentBankAccountOwner() As String
		Get
			Return "BankAccountOwner"
		End Get
	End Property


	'------------------------------ Cmd
	Public ReadOnly Property wfProductDetail() As String
		Get
			Return "cmdProductDetail"
		End Get
	End Property

	Public ReadOnly Property wfShoppingCartRefresh() As String
		Get
			Return "cmdRefresh"
		End Get
	End Property
	Public ReadOnly Property wfShoppingCartShipping() As String
		Get
			Return "cmdShipping"
		End Get
	End Property
	Public ReadOnly Property wfShoppingCartPayment() As String
		Get
			Return "cmdPayment"
		End Get
	End Property
	Public ReadOnly Property wfShoppingCartLoadAddress() As String
		Get
			Return "cmdLoadAddress"
		End Get
	End Property

	Public ReadOnly Property wfShoppingCartGetDouble() As String
		Get
			Return "cmdGetDouble"
		End Get
	End Property
	Public ReadOnly Property wfShoppingCartLoadAddressDelivery() As String
		Get
			Return "cmdLoadAddressDelivery"
		End Get
	End Property

	Public ReadOnly Property wfShoppingCartOrder() As String
		Get
			Return "cmdOrder"
		End Get
	End Property

	Public ReadOnly Property wfShoppingCartThanks() As String
		Get
			Return "cmdThanks"
		End Get
	End Property


	Public ReadOnly Property wfShoppingCartFinal() As String
		Get
			Return "cmdFinal"
		End Get
	End Property

	Public ReadOnly Property wfShoppingCartAdd() As String
		Get
			Return "cmdAdd"
		End Get
	End Property
	Public ReadOnly Property wfShoppingCartDelCart() As String
		Get
			Return "cmdDelCart"
		End Get
	End Property

	Public ReadOnly Property wfShoppingCartShopError() As String
		Get
			Return "cmdShopError"
		End Get
	End Property

	Public ReadOnly Property wfShoppingCartShopPaymentError() As String
		Get
			Return "cmdShopPaymentError"
		End Get
	End Property

	Public ReadOnly Property wfShoppingCartShopPaymentReturnCart() As String
		Get
			Return "cmdShopPaymentReturnCart"
		End Get
	End Property
	Public ReadOnly Property wfShoppingCartShopShow() As String
		Get
			Return "cmdShopShow"
		End Get
	End Property

	Public ReadOnly Property wfProductSearch() As String
		Get
			Return "cmdProductSearch"
		End Get
	End Property

	Public ReadOnly Property wfChangeCountry() As String
		Get
			Return "cmdChangeCountry"
		End Get
	End Property


	Public ReadOnly Property wfSearchPage() As String
		Get
			Return "cmdSearchPage"
		End Get
	End Property

	Public ReadOnly Property wftxtSearchPage() As String
		Get
			Return "txtSearchPage"
		End Get
	End Property

	''' <summary>
	''' The three search-direct names end in an underscore and are used as prefixes, with a suffix
	''' appended per field.
	''' </summary>
	Public ReadOnly Property wfchkSearchDirect() As String
		Get
			Return "chkSearchDirect_"
		End Get
	End Property


	Public ReadOnly Property wftxtSearchDirect() As String
		Get
			Return "txtSearchDirect_"
		End Get
	End Property

	Public ReadOnly Property wfcboSearchDirect() As String
		Get
			Return "cboSearchDirect_"
		End Get
	End Property

	Public ReadOnly Property wfchkSearchPageSubgroups() As String
		Get
			Return "chkSearchPageSubgroups"
		End Get
	End Property
	Public ReadOnly Property wfB2BLogin() As String
		Get
			Return "cmdB2BLogin"
		End Get
	End Property
	Public ReadOnly Property wfB2BLogoff() As String
		Get
			Return "cmdB2BLogoff"
		End Get
	End Property

	Public ReadOnly Property wfB2BGetPWD() As String
		Get
			Return "cmdB2BGetPwd"
		End Get
	End Property
	Public ReadOnly Property wfB2BCreateReadOnly() As String
		Get
			Return "cmdB2BCreateReadOnly"
		End Get
	End Property
	Public ReadOnly Property wfSendFeedback() As String
		Get
			Return "cmdSendFeedback"
		End Get
	End Property

	Public ReadOnly Property wfcboChangeCountry() As String
		Get
			Return "cboChangeCountry"
		End Get
	End Property

	Public ReadOnly Property wfchkChangeCountryUStID() As String
		Get
			Return "chkChangeCountryUStID"
		End Get
	End Property

	''' <summary>
	''' Names of the shipment and payment selection lists. Unlike the other names here, they keep
	''' the "wf" prefix in the returned text.
	''' </summary>
	Public ReadOnly Property wfcboShipments() As String
		Get
			Return "wfcboShipments"
		End Get
	End Property

	Public ReadOnly Property wfcboPayments() As String
		Get
			Return "wfcboPayments"
		End Get
	End Property


	'------------------------------ Style
	Public ReadOnly Property wfStyleTypePage() As String
		Get
			' CSS class names used on page elements. The wfTagStyle group further down returns the
			' matching element.class selectors.
			Return "BODY.clsBodyPage"
		End Get
	End Property

	Public ReadOnly Property wfStyleMemoTypeAGB() As String
		Get
			Return "clsTDDetailAGB"
		End Get
	End Property
	Public ReadOnly Property wfStyleMemoTypeWRR() As String
		Get
			Return "clsTDDetailWRR"
		End Get
	End Property
	Public ReadOnly Property wfStyleMemoTypeContact() As String
		Get
			Return "clsTDDetailContact"
		End Get
	End Property
	Public ReadOnly Property wfStyleMemoTypeNews() As String
		Get
			Return "clsTDDetailNews"
		End Get
	End Property
	Public ReadOnly Property wfStyleMemoTypeFeedback() As String
		Get
			Return "clsTDDetailFeedback"
		End Get
	End Property
	Public ReadOnly Property wfStyleMemoTypeHelp() As String
		Get
			Return "clsTDDetailHelp"
		End Get
	End Property
	Public ReadOnly Property wfStyleMemoTypeInfo() As String
		Get
			Return "clsTDDetailInfo"
		End Get
	End Property
	Public ReadOnly Property wfStyleMemoTypeJobs() As String
		Get
			Return "clsTDDetailJobs"
		End Get
	End Property
	Public ReadOnly Property wfStyleMemoTypeMess() As String
		Get
			Return "clsTDDetailMess"
		End Get
	End Property
	Public ReadOnly Property wfStyleMemoTypePress() As String
		Get
			Return "clsTDDetailPress"
		End Get
	End Property

	Public ReadOnly Property wfStyleDetailShoppingCart() As String
		Get
			Return "clsTDDetailShoppingCart"
		End Get
	End Property

	Public ReadOnly Property wfStyleDetailShoppingCartTitel() As String
		Get
			Return "clsTDDetailShoppingCartTitel"
		End Get
	End Property

	Public ReadOnly Property wfStyleDetailShoppingCartHeader() As String
		Get
			Return "clsTDDetailShoppingCartHeader"
		End Get
	End Property
	Public ReadOnly Property wfStyleDetailShoppingCartProduct() As String
		Get
			Return "clsTDDetailShoppingCartProduct"
		End Get
	End Property

	Public ReadOnly Property wfStyleDetailShoppingCartProductFont() As String
		Get
			Return "clsTDDetailShoppingCartProductFont"
		End Get
	End Property

	Public ReadOnly Property wfStyleDetailShoppingCartSum() As String
		Get
			Return "clsTDDetailShoppingCartSum"
		End Get
	End Property

	Public ReadOnly Property wfStyleDetailShoppingCartInfoText() As String
		Get
			Return "clsTDDetailShoppingCartInfoText"
		End Get
	End Property

	Public ReadOnly Property wfStyleDetailShoppingCartActionButton() As String
		Get
			Return "clsTDDetailShoppingCartActionButton"
		End Get
	End Property

	Public ReadOnly Property wfStyleDetailShoppingCartErrorText() As String
		Get
			Return "clsTDDetailShoppingCartErrorText"
		End Get
	End Property

	Public ReadOnly Property wfStyleDetailShoppingCartErrorTextFont() As String
		Get
			Return "clsTDDetailShoppingCartErrorTextFont"
		End Get
	End Property

	Public ReadOnly Property wfStyleMasterHeader() As String
		Get
			Return "clsTDMasterHeader"
		End Get
	End Property

	Public ReadOnly Property wfStyleMasterLinkList() As String
		Get
			Return "clsTDMasterLinkList"
		End Get
	End Property

	Public ReadOnly Property wfStyleLinkList() As String
		Get
			Return "clsTDLinkList"
		End Get
	End Property


    Public ReadOnly Property wfStyleAdditionalPart(ByVal lPart As Integer) As String
        Get
            ' The part number is appended as text, so lPart 2 gives "clsTDAdditionalPart2". The
            ' font variant below follows the same rule.
            Return "clsTDAdditionalPart" & lPart
        End Get
    End Property

    Public ReadOnly Property wfStyleAdditionalPartFont(ByVal lPart As Integer) As String
        Get
            Return "clsTDAdditionalPartFont" & lPart
        End Get
    End Property

	Public ReadOnly Property wfStyleLinkListSelected() As String
		Get
			Return "clsTDLinkListSelected"
		End Get
	End Property

	Public ReadOnly Property wfStyleLinkListFont() As String
		Get
			Return "clsTDLinkListFont"
		End Get
	End Property

	Public ReadOnly Property wfStyleLinkListFontSelected() As String
		Get
			Return "clsTDLinkListFontSelected"
		End Get
	End Property


	Public ReadOnly Property wfStyleHeader() As String
		Get
			Return "clsTDHeader"
		End Get
	End Property

	Public ReadOnly Property wfStyleDetailProductDetailBackground() As String
		Get
			Return "clsTDDetailProductDetailBackground"
		End Get
	End Property

	Public ReadOnly Property wfStyleDetailProductDetail() As String
		Get
			Return "clsTDDetailProductDetail"
		End Get
	End Property

	Public ReadOnly Property wfStyleDetailProductDetailAdditionalInfo1() As String
		Get
			Return "clsTDDetailProductDetailAdditionalInfo1"
		End Get
	End Property

	Public ReadOnly Property wfStyleDetailProductDetailAdditionalInfo2() As String
		Get
			Return "clsTDDetailProductDetailAdditionalInfo2"
		End Get
	End Property

	Public ReadOnly Property wfStyleDetailB2BLoginBackground() As String
		Get
			Return "clsTDDetailB2BLoginBackground"
		End Get
	End Property

	Public ReadOnly Property wfStyleDetailB2BLoginDetail() As String
		Get
			Return "clsTDDetailB2BLoginPage"
		End Get
	End Property

	Public ReadOnly Property wfStyleDetailProductListBackground() As String
		Get
			Return "clsTDDetailProductListBackground"
		End Get
	End Property

	Public ReadOnly Property wfStyleDetailProductList() As String
		Get
			Return "clsTDDetailProductList"
		End Get
	End Property


	Public ReadOnly Property wfStyleDetailProductListFont() As String
		Get
			Return "clsTDDetailProductListFont"
		End Get
	End Property

	Public ReadOnly Property wfStyleDetailSearchPageDetail() As String
		Get
			Return "clsTDDetailSearchPage"
		End Get
	End Property

	Public ReadOnly Property wfStyleDetailSearchPageBackground() As String
		Get
			Return "clsTDDetailSearchPageBackground"
		End Get
	End Property

	Public ReadOnly Property wfStyleMasterBlockText() As String
		Get
			Return "clsTDMasterBlockText"
		End Get
	End Property

	Public ReadOnly Property wfStyleMasterBlockTextFont() As String
		Get
			Return "clsTDMasterBlockTextFont"
		End Get
	End Property

	Public ReadOnly Property wfStyleBlockText() As String
		Get
			Return "clsTDBlockText"
		End Get
	End Property

	Public ReadOnly Property wfStyleBlockTextFont() As String
		Get
			Return "clsTDBlockTextFont"
		End Get
	End Property

	'------------------------------ TagStyle
	Public ReadOnly Property wfTagStyleMemoTypeAGB() As String
		Get
			' Selectors in element.class form (TD. or FONT.) for the class names above.
			' "Internal.ButtonALL" is the one entry that uses a different prefix.
			Return "TD.clsTDDetailAGB"
		End Get
	End Property
	Public ReadOnly Property wfTagStyleMemoTypeWRR() As String
		Get
			Return "TD.clsTDDetailWRR"
		End Get
	End Property
	Public ReadOnly Property wfTagStyleMemoTypeContact() As String
		Get
			Return "TD.clsTDDetailContact"
		End Get
	End Property
	Public ReadOnly Property wfTagStyleMemoTypeNews() As String
		Get
			Return "TD.clsTDDetailNews"
		End Get
	End Property
	Public ReadOnly Property wfTagStyleMemoTypeFeedback() As String
		Get
			Return "TD.clsTDDetailFeedback"
		End Get
	End Property
	Public ReadOnly Property wfTagStyleMemoTypeHelp() As String
		Get
			Return "TD.clsTDDetailHelp"
		End Get
	End Property
	Public ReadOnly Property wfTagStyleMemoTypeInfo() As String
		Get
			Return "TD.clsTDDetailInfo"
		End Get
	End Property
	Public ReadOnly Property wfTagStyleMemoTypeJobs() As String
		Get
			Return "TD.clsTDDetailJobs"
		End Get
	End Property
	Public ReadOnly Property wfTagStyleMemoTypeMess() As String
		Get
			Return "TD.clsTDDetailMess"
		End Get
	End Property
	Public ReadOnly Property wfTagStyleMemoTypePress() As String
		Get
			Return "TD.clsTDDetailPress"
		End Get
	End Property

	Public ReadOnly Property wfTagStyleDetailShoppingCart() As String
		Get
			Return "TD.clsTDDetailShoppingCart"
		End Get
	End Property

	Public ReadOnly Property wfTagStyleDetailShoppingButtonALL() As String
		Get
			Return "Internal.ButtonALL"
		End Get
	End Property

	Public ReadOnly Property wfTagStyleDetailShoppingCartTitel() As String
		Get
			Return "TD.clsTDDetailShoppingCartTitel"
		End Get
	End Property
	Public ReadOnly Property wfTagStyleDetailShoppingCartHeader() As String
		Get
			Return "TD.clsTDDetailShoppingCartHeader"
		End Get
	End Property
	Public ReadOnly Property wfTagStyleDetailShoppingCartProduct() As String
		Get
			Return "TD.clsTDDetailShoppingCartProduct"
		End Get
	End Property

	Public ReadOnly Property wfTagStyleDetailShoppingCartProductFont() As String
		Get
			Return "FONT.clsTDDetailShoppingCartProductFont"
		End Get
	End Property

	Public ReadOnly Property wfTagStyleDetailShoppingCartSum() As String
		Get
			Return "TD.clsTDDetailShoppingCartSum"
		End Get
	End Property

	Public ReadOnly Property wfTagStyleDetailShoppingCartInfoText() As String
		Get
			Return "TD.clsTDDetailShoppingCartInfoText"
		End Get
	End Property

	Public ReadOnly Property wfTagStyleDetailShoppingCartActionButton() As String
		Get
			Return "TD.clsTDDetailShoppingCartActionButton"
		End Get
	End Property

	Public ReadOnly Property wfTagStyleDetailShoppingCartErrorText() As String
		Get
			Return "TD.clsTDDetailShoppingCartErrorText"
		End Get
	End Property

	Public ReadOnly Property wfTagStyleDetailShoppingCartErrorTextFont() As String
		Get
			Return "FONT.clsTDDetailShoppingCartErrorTextFont"
		End Get
	End Property

	Public ReadOnly Property wfTagStyleMasterHeader() As String
		Get
			Return "TD.clsTDMasterHeader"
		End Get
	End Property

	Public ReadOnly Property wfTagStyleMasterLinkList() As String
		Get
			Return "TD.clsTDMasterLinkList"
		End Get
	End Property


    Public ReadOnly Property wfTagStyleMasterAdditionalPart(ByVal lPart As Integer) As String
        Get
            ' The part number is appended, so lPart 1 gives "TD.clsTDMasterAdditionalPart1". The
            ' other numbered selectors below work the same way.
            Return "TD.clsTDMasterAdditionalPart" & lPart
        End Get
    End Property

    Public ReadOnly Property wfTagStyleMasterBlockText() As String
        Get
            Return "TD.clsTDMasterBlockText"
        End Get
    End Property

    Public ReadOnly Property wfTagStyleLinkList() As String
		Get
			Return "TD.clsTDLinkList"
		End Get
	End Property

	Public ReadOnly Property wfTagStyleLinkListSelected() As String
		Get
			Return "TD.clsTDLinkListSelected"
		End Get
	End Property

	Public ReadOnly Property wfTagStyleLinkListFont() As String
		Get
			Return "FONT.clsTDLinkListFont"
		End Get
	End Property


	Public ReadOnly Property wfTagStyleLinkListFontSelected() As String
		Get
			Return "FONT.clsTDLinkListFontSelected"
		End Get
	End Property


	Public ReadOnly Property wfTagStyleHeader() As String
		Get
			Return "TD.clsTDHeader"
		End Get
	End Property

	Public ReadOnly Property wfTagStyleDetailProductDetailBackground() As String
		Get
			Return "TD.clsTDDetailProductDetailBackground"
		End Get
	End Property

	Public ReadOnly Property wfTagStyleDetailProductDetail() As String
		Get
			Return "TD.clsTDDetailProductDetail"
		End Get
	End Property


	Public ReadOnly Property wfTagStyleDetailProductDetailAdditionalInfo1() As String
		Get
			Return "TD.clsTDDetailProductDetailAdditionalInfo1"
		End Get
	End Property

    Public ReadOnly Property wfTagStyleDetailProductDetailAdditionalInfo2() As String
        Get
            Return "TD.clsTDDetailProductDetailAdditionalInfo2"
        End Get
    End Property

    Public ReadOnly Property wfTagStyleDetailProductListBackground() As String
		Get
			Return "TD.clsTDDetailProductListBackground"
		End Get
	End Property
	
    Public ReadOnly Property wfTagStyleDetailProductList() As String
		Get
			Return "TD.clsTDDetailProductList"
		End Get
	End Property

	Public ReadOnly Property wfTagStyleDetailProductListFont() As String
		Get
			Return "FONT.clsTDDetailProductListFont"
		End Get
	End Property

	Public ReadOnly Property wfTagStyleDetailB2BLoginPage() As String
		Get
			Return "TD.clsTDDetailB2BLoginPage"
		End Get
	End Property

	Public ReadOnly Property wfTagStyleDetailB2BLoginBackground() As String
		Get
			Return "TD.clsTDDetailB2BLoginBackground"
		End Get
	End Property

	Public ReadOnly Property wfTagStyleDetailSearchPage() As String
		Get
			Return "TD.clsTDDetailSearchPage"
		End Get
	End Property
	Public ReadOnly Property wfTagStyleDetailSearchPageBackground() As String
		Get
			Return "TD.clsTDDetailSearchPageBackground"
		End Get
	End Property


	Public ReadOnly Property wfTagStyleAdditionalPart(ByVal lPart As Integer) As String
		Get
			Return "TD.clsTDAdditionalPart" & lPart
		End Get
	End Property

	Public ReadOnly Property wfTagStyleAdditionalPartFont(ByVal lPart As Integer) As String
		Get
			Return "FONT.clsTDAdditionalPartFont" & lPart
		End Get
	End Property

	Public ReadOnly Property wfTagStyleBlockText() As String
		Get
			Return "TD.clsTDBlockText"
		End Get
	End Property

	Public ReadOnly Property wfTagStyleBlockTextFont() As String
		Get
			Return "FONT.clsTDBlockTextFont"
		End Get
	End Property


	Private moOrderProcessInt As ASPWebShopProcessOrder
	Private ReadOnly Property moOrderProcess() As ASPWebShopProcessOrder
		Get
			' Created on first read and kept for this item.
			If moOrderProcessInt Is Nothing Then moOrderProcessInt = New ASPWebShopProcessOrder
			Return moOrderProcessInt
		End Get
	End Property


	Public Function gsConvertInputValue(ByVal sString As String) As String
		' Only double quotes are replaced with &quot;, so the value can sit inside a double-quoted
		' HTML attribute. Other characters such as <, > and & pass through unchanged.
		Return Replace(sString, Chr(34), "&quot;")
	End Function

	Public Function gsConvertInputValue2(ByVal sString As String) As String
		' An empty value becomes &nbsp;, so a table cell or label still renders. It contains no
		' quotes, so escaping leaves it unchanged.
		If sString = "" Then
			sString = "&nbsp;"
		End If

		Return gsConvertInputValue(sString)
	End Function

	Public Function gsConvert2Plain(ByVal sHTML As String) As String
		Dim bTag As Boolean
		Dim i As Integer
		Dim sChar As String
		Dim sTemp As String
		Dim lLen As Integer

		' &nbsp; is replaced before the scan, so it comes out as a plain space instead of a stray
		' entity.
		sTemp = Replace(sHTML, "&nbsp;", " ")

		gsConvert2Plain = ""

		lLen = Len(sTemp)

		' bTag starts False, turns True at each '>' and False at each '<', so only characters
		' between a '>' and the next '<' are kept, and the brackets are dropped. For
		' "<b>Hi</b>&nbsp;there" the scan keeps "Hi" and " there", giving "Hi there".
		For i = 1 To lLen
			sChar = Mid(sTemp, i, 1)
			If sChar = "<" Then bTag = False
			If sChar = ">" Then bTag = True
			If bTag And sChar <> ">" Then
				gsConvert2Plain = gsConvert2Plain & sChar
			End If
		Next

	End Function

	Public Function gsDecrypt(ByVal sPWD As String) As String
		' Uses the same class key as gsEncrypt, so the two are meant to be used as a pair.
		Return gsXMLDecrypt(sPWD, wfKeyPassword)
	End Function

	Public Function gsEncrypt(ByVal sPWD As String) As String
		Return gsXMLEncrypt(sPWD, wfKeyPassword)
	End Function

	Public Function gcGetProductPrice(ByVal lProductID As Integer, ByVal cQuantity As Decimal, Optional ByVal sQuantityUnit As String = "", Optional ByVal sVariant As String = "", Optional ByRef lDecimals As Integer = 0, Optional ByRef dtDeliveryDate As Date = Nothing) As Decimal
		Dim cPrice As Decimal

		Dim lVariantID As Integer
		' An empty variant becomes -1, which is passed on as "no variant". A non-numeric variant
		' text makes CInt throw.
		If sVariant = "" Then
			lVariantID = -1
		Else
			lVariantID = CInt(sVariant)
		End If

		' With no unit given, the product's sales unit is used, falling back to its base unit
		' through the isnull in the selected column.
		If sQuantityUnit = "" Then
			sQuantityUnit = gsGetDBValue(oClientInfo, "isnull(Salesunit,baseunit) as SalesUnit", "tdProducts", "ProductID=" & lProductID)
		End If

		' Anonymous visitors, and every visitor under the SMSShop modulation, are priced from the
		' resolved price list with today's date. Reading lPriceList may resolve it and load the
		' currency on the way. lDecimals and dtDeliveryDate are passed on by reference.
		If Not bIsB2BLogin Or sModulation = wfModulationSMSShop Then
			gcGetProductPrice = SalesPrices.gcGetProductPrice2( _
			  oClientInfo, _
			  lPriceList, _
			  lProductID, _
			  cQuantity, _
			  System.DateTime.Today, _
			  lDecimals, _
			  sQuantityUnit, _
			  lCustomerTax, _
			  sCustomerTaxEUCountry, _
			  IIf(bNet, 1, 2), _
			  lVariantID, _
			  dtDeliveryDate _
			)

		Else


			' The B2B path first picks the tax group for the product and the customer's tax
			' settings, then a tax key.
			Dim lTaxGroup As Integer
			lTaxGroup = Tax.glGetTaxGroup(oClientInfo, True, lProductID, lCustomerTax, sCustomerTaxEUCountry, -1)

			Dim lTaxKey As Integer
			' An unset delivery date (Date Nothing, the minimum date) takes the tax key valid
			' today; otherwise the key for the delivery date is used. The price and the discount
			' below are still looked up for today.
			If dtDeliveryDate = Nothing Then
				lTaxKey = Tax.glGetTaxKey(oClientInfo, lTaxGroup, sCustomerTaxEUCountry, Date.Today)
			Else
				lTaxKey = Tax.glGetTaxKey(oClientInfo, lTaxGroup, sCustomerTaxEUCountry, dtDeliveryDate)
			End If

			' Customer-specific price in the customer's currency and price type, for the quantity,
			' unit and variant given. The local cPrice is used only on this path.
			cPrice = SalesPrices.gcGetProductPrice( _
			  oClientInfo, _
			  lCustomerID, _
			  lProductID, _
			  cQuantity, _
			  sCustomerCurrUnit, _
			  bCustomerPriceType, _
			  Date.Today, _
			  lTaxKey, _
			  lDecimals, _
			  0, _
			  sQuantityUnit, _
			  lVariantID _
			)
			' The discount is a percentage taken off the customer price. For example, price 80
			' with discount 10 returns 80 * (100 - 10) / 100 = 72.
			Return cPrice * (100 - SalesPrices.gcGetProductDiscount(oClientInfo, lCustomerID, lProductID, cQuantity, Date.Today, True, sQuantityUnit, -1)) / 100

		End If
	End Function

	Public Function gbExecuteFinal() As Boolean
		' Without an order ID, the temporary order ID is taken from the client values, with 0 if
		' missing, and stored under the final order key before the shared final step runs.
		If lOrderID = 0 Then
			lOrderID = glCInt(gvntGetClientValue(oClientInfo, wfClientValueOrderIDTemp, 0))
			gbSetClientValue(oClientInfo, wfClientValueOrderID, lOrderID)
		End If
		Return ASPWebShopProcessOrder.gbExecuteFinal(Me, lOrderID)
	End Function


	Public Function gsGetSubmitButton(ByVal oItem As ASPWebShopItem, ByVal sButtonName As String, ByVal lImage As wfEnumImageType, ByVal lProp As wfEnumShopProperties) As String
		Dim sButton As String

		' The image info is split on ';' into source and alt text. The text must contain at least
		' one ';', otherwise indexing element (1) throws.
		Dim sImageInfo As String = oItem.oImageRef.gsGetImageInfo(oItem, lImage, False, "")
		Dim sSrc As String = Split(sImageInfo, ";")(0)
		Dim sAlt As String = Split(sImageInfo, ";")(1)

		' An image source gives an image input that submits under sButtonName. Otherwise a text
		' submit button is built from the shop property, with "(Text)" for an empty caption,
		' quotes escaped, and the style returned by ASPWebShopLink.gsGetButtonStyle.
		If sSrc <> "" Then
			sButton = "<INPUT type=""Image"" Name=""$1$"" Src=""$2$""></INPUT>"
			sButton = Replace(sButton, "$1$", sButtonName)
			sButton = Replace(sButton, "$2$", sSrc)
		Else
			Dim sText As String = oItem.oProp.gsGetProperty(oItem, lProp)
			If sText = "" Then sText = "(Text)"
			sText = oItem.gsConvertInputValue(sText)
			sButton = "<INPUT type=""Submit"" Name=""$1$"" value=""$2$"" $3$></INPUT>"
			sButton = Replace(sButton, "$1$", sButtonName)
			sButton = Replace(sButton, "$2$", sText)
			sButton = Replace(sButton, "$3$", ASPWebShopLink.gsGetButtonStyle(oItem, sButtonName))
		End If

		Return sButton
	End Function

	Public Function gsProductName(ByVal sWebDescription As String, ByVal sName1 As String, _
	  ByVal sName2 As String, ByVal sMatchcode As String) As String


		' Order of preference: web description, then "Name1, Name2", then whichever name is set,
		' then the match code. For example, ("", "Hammer", "500g", "H500") gives "Hammer, 500g",
		' and ("", "", "", "H500") gives "H500".
		If sWebDescription = "" Then
			If sName1 = "" Then
				If sName2 = "" Then
					Return sMatchcode
				Else
					Return sName2
				End If
			Else
				If sName2 <> "" Then
					Return sName1 & ", " & sName2
				Else
					Return sName1
				End If
			End If
		Else
			Return sWebDescription
		End If

	End Function



	Public Function gsGetLinkShoppingCart(ByVal sParam As String, Optional ByVal lLastAction As Integer = 11) As String
		Dim sLink As String
		' The link ends with a double quote after the two external tokens, so it is built to close
		' an attribute value that the caller opens. The client ID, group and language stay as
		' cache tokens for later substitution.
		sLink = wfWebshopFile(True) & _
		  "?ClientID=$1$&Shop=$3$&Type=$4$&Param=$5$&Group=$6$&Language=$7$" & _
		  wfCacheExternalLinkList & wfCacheExternalDetail & """"
		sLink = Replace(sLink, "$1$", wfCacheClientID)
		sLink = Replace(sLink, "$3$", sShop)
		sLink = Replace(sLink, "$4$", gsCStr(wfEnumActionType.wfActionShoppingCart))
		sLink = Replace(sLink, "$6$", wfCacheGroup)
		' $5$ is replaced after $6$ but before $7$, so a literal $7$ inside sParam would also
		' become the language token. For example, sParam "ProductID=5" with the default action
		' gives "Param=ProductID=5&LastAction=11".
		sLink = Replace(sLink, "$5$", sParam & "&LastAction=" & lLastAction)
		sLink = Replace(sLink, "$7$", wfCacheLanguage)
		gsGetLinkShoppingCart = sLink

	End Function


	Public Function gsGetLinkSearchEngine(ByVal lType As wfEnumActionType, ByVal sParam As String) As String
		Dim bNewLine As Boolean
		Dim sLink As String

		sLink = ""
		bNewLine = False

		gsGetLinkSearchEngine = ""

	End Function


	''' <summary>
	''' Appends one entry of variant ID, quantity and description separated by "$,$". Entries are
	''' separated by "$;$", which is added only when earlier entries exist.
	''' </summary>
	Public Function sShoppingCartVariantInfo(ByVal sVariantInfo As String, ByVal lVariantID As Integer, ByVal cQuantity As Decimal, ByVal sVariantDesc As String) As String
		If sVariantInfo <> "" Then sVariantInfo = sVariantInfo & "$;$"
		' For example, "" with (7, 2, "Red") gives "7$,$2$,$Red", and adding (9, 1, "Blue") gives
		' "7$,$2$,$Red$;$9$,$1$,$Blue". The decimal quantity is turned into text with the current
		' culture, so 2.5 may appear as "2,5".
		Return sVariantInfo & lVariantID & "$,$" & cQuantity & "$,$" & sVariantDesc

	End Function

End Class
