' Finishes an order for the current client session. It fills an ASPWebShopItem with the request
' objects and with tax, price list, country and shipment values stored for the session. It only
' proceeds when the order ID matches the session's temporary order ID, then runs the item's final
' execution and sets a manual-order flag on success. Runtime errors are caught by an On Error
' handler and logged as system events.
Imports System.Web
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data.ClientValues
Imports dorrador.Sys.Main.GeneralProperties

Public Class ASPProcessOrder

	Public Function gbProcessOrder(ByVal oClientInfo As Sys.Data.ClientInfo, _
								   ByVal lShopID As Integer, _
								   ByVal sLanguage As String, _
								   ByVal lOrderID As Integer, _
								   ByVal oRequest As System.Web.HttpRequest, _
								   ByVal oServer As System.Web.HttpServerUtility, _
								   ByVal oResponse As System.Web.HttpResponse) As Boolean

		On Error GoTo L0

		Dim oWebShopItem As New ASPWebShopItem
		oWebShopItem.oRequest = oRequest
		oWebShopItem.oServer = oServer
		oWebShopItem.oResponse = oResponse
		With oWebShopItem
			.oClientInfo = oClientInfo
			.sShop = gsCStr(lShopID)
			.lShopID = lShopID
			.sParam = ""
			.sGroup = ""
			.lType = ASPWebShopEnum.wfEnumActionType.wfActionAddin
			.sLanguage = sLanguage
		End With
		oWebShopItem.lCustomerTax = glGetClientValue(oWebShopItem.oClientInfo, oWebShopItem.wfClientValueTax, 0)
		oWebShopItem.sCustomerTaxEUCountry = gsGetClientValue(oWebShopItem.oClientInfo, oWebShopItem.wfClientValueTaxEUCountry, "")
		oWebShopItem.bNet = CBool(glGetClientValue(oWebShopItem.oClientInfo, oWebShopItem.wfClientValueTaxPriceType, 0))
		oWebShopItem.sCustomerCountry = gsGetClientValue(oWebShopItem.oClientInfo, oWebShopItem.wfClientValueCustomerCountry, "")
		oWebShopItem.lPriceList = glGetClientValue(oWebShopItem.oClientInfo, oWebShopItem.wfClientValuePriceListID, 0)
		oWebShopItem.sShipmentType = gsGetClientValue(oWebShopItem.oClientInfo, oWebShopItem.wfClientValueShipmentType, "")
		' Only the order ID that matches the session's temporary ID is processed; any other
		' returns False without touching the manual-order flag.
		Dim lTempID As Integer = CInt(gvntGetClientValue(oClientInfo, oWebShopItem.wfClientValueOrderIDTemp, 0))
		If Not (lOrderID = lTempID) Then
			Return False
		End If
		' The flag is cleared before executing, so a failed run leaves it unset and only a
		' successful run sets it to -1.
		gbClearClientValue(oClientInfo, oWebShopItem.wfClientValueOrderManual)
		oWebShopItem.lOrderID = lOrderID
		If oWebShopItem.gbExecuteFinal() Then
			gbProcessOrder = True
			gbSetClientValue(oClientInfo, oWebShopItem.wfClientValueOrderManual, -1)
		Else
			gbProcessOrder = False
		End If

		' Logged after both success and failure, using the item's error message.
		oClientInfo.LogSysEvent("Shopfehler:" & oWebShopItem.sErrMessage)
		Exit Function

L0:
		' Any runtime error in the method jumps here; oClientInfo is checked first because the
		' error may stem from it being Nothing.
		If Not oClientInfo Is Nothing Then oClientInfo.LogSysEvent("Shopfehler:" & Err.Description)
		Return False
	End Function


End Class
