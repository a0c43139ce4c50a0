Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.Webshop.ASPWebshop

' 014 web shop: the product list of shop 14 for group WS14 shows product 1401 (language D) with its
' quantity field, and the visitor puts 2 of it into his cart ("cmdAdd" with that field): the cart,
' kept in his client values, holds them at the shop price list's 12.50 with 19% tax.
Public Class ASPWebshopTests

    <Fact>
    Public Sub ProductListRendersAndAddPutsTheProductIntoTheCart()
        Dim oItem As New ASPWebShopItem
        oItem.oClientInfo = goSession("wf00000000-0000-0000-0000-000000000001")
        oItem.lShopID = 14
        oItem.sLanguage = "D"
        oItem.colFormParameter = New dorrador.Sys.Tools.Collection
        oItem.sHTMLDetailProductListEntryCache = "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductName1 & "@ @" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextBasket & "@"
        oItem.sGroup = "WS14"
        oItem.sParam = "WS14"
        ClientValues.gbClearClientValue(oItem.oClientInfo, oItem.wfClientValueProducts)

        Dim sList = ASPWebShopProductList.gsGetProducts(oItem, False, 0, 0)
        Assert.True(sList.Contains("Webshop Lampe"), oItem.oClientInfo.oErrors.sErrText())
        Assert.Contains("name=""ProductID1401""", sList)

        For Each asField In {({oItem.wfShoppingCartAdd, "OK"}), ({"ProductID1401", "2"}), ({"HIDDEN1401", "Webshop Lampe"})}
            oItem.colFormParameter.Add(New ASPWebShopFormParam With {.sKey = asField(0), .sValue = asField(1)}, asField(0))
        Next
        ASPShopAction.gSetRunAction(oItem)
        ASPWebShopShoppingCart.gsGetDetail(oItem)
        Dim sCart = ClientValues.gsGetClientValue(oItem.oClientInfo, oItem.wfClientValueProducts, "")
        Assert.Contains("<ProductID>1401;</ProductID><Quantity>2</Quantity><Productname>Webshop Lampe</Productname><Price>14.88</Price>", sCart)
    End Sub
End Class
