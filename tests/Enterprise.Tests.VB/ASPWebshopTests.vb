Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.Webshop.ASPWebshop

' 014 web shop: the product list of shop 14 for group WS14 shows product 1401 (language D) with its
' quantity field, and the visitor (a domestic end customer, tax 1) puts 2 of it into his cart
' ("cmdAdd" with that field): the cart, kept in his client values, holds them at the shop price
' list's 12.50 with 19% tax.
Public Class ASPWebshopTests

    <Fact>
    Public Sub ProductListRendersAndAddPutsTheProductIntoTheCart()
        Dim oItem As New ASPWebShopItem
        oItem.oClientInfo = goSession("wf00000000-0000-0000-0000-000000000001")
        oItem.lShopID = 14
        oItem.sLanguage = "D"
        oItem.lCustomerTax = 1
        oItem.colFormParameter = New dorrador.Sys.Tools.Collection
        oItem.sHTMLDetailProductListEntryCache = "@" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextProductName1 & "@ @" & ASPWebShopEnum.wfEnumTextShopTypes.wfTextBasket & "@"
        oItem.sGroup = "WS14"
        oItem.sParam = "WS14"
        ClientValues.gbClearClientValue(oItem.oClientInfo, "WebShop%")

        Dim sList = ASPWebShopProductList.gsGetProducts(oItem, False, 0, 0)
        Assert.True(sList.Contains("Webshop Lampe"), oItem.oClientInfo.oErrors.sErrText())
        Assert.Contains("name=""ProductID1401""", sList)

        For Each asField In {({oItem.wfShoppingCartAdd, "OK"}), ({"ProductID1401", "2"}), ({"HIDDEN1401", "Webshop Lampe"})}
            oItem.colFormParameter.Add(New ASPWebShopFormParam With {.sKey = asField(0), .sValue = asField(1)}, asField(0))
        Next
        ASPShopAction.gSetRunAction(oItem)
        ASPWebShopShoppingCart.gsGetDetail(oItem)
        Dim sCart = ClientValues.gsGetClientValue(oItem.oClientInfo, oItem.wfClientValueProducts, "")
        Assert.Contains("<ProductID>1401;</ProductID><Quantity>2</Quantity><Productname>Webshop Lampe</Productname><Price>14,88</Price>", sCart)
    End Sub

    ' One request of the visitor: the posted form fields, the shop's action from them, the cart page.
    Private Shared Function msPost(ByVal oItem As ASPWebShopItem, ParamArray asFields() As String) As String
        oItem.colFormParameter = New dorrador.Sys.Tools.Collection
        For i = 0 To asFields.Length - 1 Step 2
            oItem.colFormParameter.Add(New ASPWebShopFormParam With {.sKey = asFields(i), .sValue = asFields(i + 1)}, asFields(i))
        Next
        ASPShopAction.gSetRunAction(oItem)
        Return ASPWebShopShoppingCart.gsGetDetail(oItem)
    End Function

    ' A new visitor of shop 14 who has put 2 of product 1401 into his cart, in a session with
    ' today's booking date, as a login leaves it (the order is booked into today's period); his
    ' tax and prices are the template customer's, as the shop's page sets them.
    Private Shared Function moVisitorWithCart() As ASPWebShopItem
        Dim oItem As New ASPWebShopItem With {.lShopID = 14, .sLanguage = "D", .sGroup = "WS14"}
        oItem.oClientInfo = goSession("wf00000000-0000-0000-0000-000000000089")
        ClientValues.gbClearClientValue(oItem.oClientInfo, "WebShop%")
        ASPWebShopShoppingCart.gbSetTaxInformation(oItem, 1401)
        msPost(oItem, oItem.wfShoppingCartAdd, "OK", "ProductID1401", "2", "HIDDEN1401", "Webshop Lampe")
        Return oItem
    End Function

    ' He enters his address (page 2), chooses payment on invoice (page 7) and sends the order from
    ' the final page (8, "cmdThanks"): a new customer's sales order holds the product, the thanks
    ' page names its number, and sending the final page once more places no second order.
    <Fact>
    Public Sub FinalPageSendsTheCartAsASalesOrder()
        Dim oItem = moVisitorWithCart()
        msPost(oItem, oItem.wfShoppingCartPayment, "OK", "HIDDENCurrentAction", "2", "cboAddressTitel", "Herr", "txtName1", "Max Kunde",
               "txtStreet", "Hauptstr. 1", "txtPostalCode", "10115", "txtCity", "Berlin", "cboCountries", "DE")
        Dim sFinal = msPost(oItem, oItem.wfShoppingCartFinal, "OK", "HIDDENCurrentAction", "7", "optPayment", "1401")
        Assert.Contains("name=""" & oItem.wfShoppingCartThanks & """", sFinal)
        Dim sThanks = msPost(oItem, oItem.wfShoppingCartThanks, "OK", "HIDDENCurrentAction", "8", "cboMail", "1")
        Assert.True(oItem.lOrderID > 0, oItem.sErrMessage & oItem.oClientInfo.oErrors.sErrText())
        Assert.Contains(DataMethods.gsGetDBValue(oItem.oClientInfo, "OrderNumber", "tdSalesOrders", "OrderID=" & oItem.lOrderID), sThanks)
        Assert.Equal(2D, DataMethods.gcGetDBValue(oItem.oClientInfo, "Quantity", "tdSalesOrderPos", "OrderID=" & oItem.lOrderID & " AND ProductID=1401"))
        ' 2 at the net price 12.50 of the shop's price list plus 19% tax.
        Assert.Equal(29.75D, DataMethods.gcGetDBValue(oItem.oClientInfo, "OrderSumGross", "tdSalesOrders", "OrderID=" & oItem.lOrderID))
        Dim lOrders = DataMethods.glGetDBValue(oItem.oClientInfo, "count(*)", "tdSalesOrders", "1=1")
        msPost(oItem, oItem.wfShoppingCartThanks, "OK", "HIDDENCurrentAction", "8", "cboMail", "1")
        Assert.Equal(lOrders, DataMethods.glGetDBValue(oItem.oClientInfo, "count(*)", "tdSalesOrders", "1=1"))
    End Sub

    ' An address without a name is refused at the address step with the shop's message.
    <Fact>
    Public Sub AddressWithoutNameIsRefused()
        Dim oItem = moVisitorWithCart()
        msPost(oItem, oItem.wfShoppingCartPayment, "OK", "HIDDENCurrentAction", "2", "cboAddressTitel", "Herr",
               "txtStreet", "Hauptstr. 1", "txtPostalCode", "10115", "txtCity", "Berlin", "cboCountries", "DE")
        Assert.Equal("Das Feld 'Name' muss ausgefüllt werden.", oItem.oAddressInfo.sMsg)
    End Sub

    ' The configuration dialog shows the shop's contact topic (property 65), not its contact type (64).
    <Fact>
    Public Sub ConfigurationShowsTheShopsContactTopic()
        Dim oClientInfo = goSession("wf00000000-0000-0000-0000-000000000001")
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWebShopProperties (WebShopID, ShopProperty, ShopValue) VALUES (14, 64, '5'), (14, 65, '7')")
        Try
            Assert.Contains("<cboContactTopic>7</cboContactTopic>", New ASPShopConfigMain().gsXMLLoadConfiguration(oClientInfo, 14, "Configuration"))
        Finally
            DataMethods2.glDBDelete(oClientInfo, "tdWebShopProperties", "WebShopID=14 AND ShopProperty IN (64,65)")
        End Try
    End Sub

    ' The dialog shows the mail link (55) and meta tag (62, seeded -1) settings that its save writes and the shop reads.
    <Fact>
    Public Sub ConfigurationShowsTheMailLinkAndMetaTagSettings()
        Dim oClientInfo = goSession("wf00000000-0000-0000-0000-000000000001")
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdWebShopProperties SET ShopValue='-1' WHERE WebShopID=14 AND ShopProperty=55")
        Try
            Assert.Contains("<chkMailWithLink>-1</chkMailWithLink>", New ASPShopConfigMain().gsXMLLoadConfiguration(oClientInfo, 14, "Configuration"))
            Assert.Contains("<chkUseMetaTags>-1</chkUseMetaTags>", New ASPShopConfigMain().gsXMLLoadConfiguration(oClientInfo, 14, "Metatags"))
        Finally
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdWebShopProperties SET ShopValue='0' WHERE WebShopID=14 AND ShopProperty=55")
        End Try
    End Sub

    ' The language list of shop 14 links its own languages, not those of shop 1.
    <Fact>
    Public Sub LanguageListShowsTheShopsOwnLanguages()
        Dim oItem As New ASPWebShopItem With {.oClientInfo = goSession("wf00000000-0000-0000-0000-000000000001"), .lShopID = 14, .sLanguage = "D"}
        DataMethods2.glDBExecute(oItem.oClientInfo, "INSERT INTO tdUserLanguages (LanguageID, LanguageInternalID) VALUES ('XA', 7), ('XB', 8)")
        DataMethods2.glDBExecute(oItem.oClientInfo, "INSERT INTO tdWebshopLanguages (WebShopID, ShopLanguage) VALUES (14, 'XA'), (1, 'XB')")
        Try
            Dim sList = ASPWebShopLinks.msGetLanguages(oItem, ASPWebShopEnum.wfEnumEntityType.wfEntityTypeLinkList, "") & ASPWebShopLinks.msGetLanguagesHorizontal(oItem, ASPWebShopEnum.wfEnumEntityType.wfEntityTypeLinkList, "")
            Assert.Contains("Language=XA", sList)
            Assert.DoesNotContain("Language=XB", sList)
        Finally
            DataMethods2.glDBExecute(oItem.oClientInfo, "DELETE FROM tdWebshopLanguages WHERE ShopLanguage IN ('XA','XB')")
            DataMethods2.glDBExecute(oItem.oClientInfo, "DELETE FROM tdUserLanguages WHERE LanguageID IN ('XA','XB')")
        End Try
    End Sub
End Class
