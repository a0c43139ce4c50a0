Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.CMS.ASPCMS

' 029/032 CMS shopping cart, as a visitor without an account uses it: two products into the cart
' (site 29), the cart page (site 292: its sum; its submit needs the terms accepted and products in the cart), then the order
' (site 291), for which a customer is copied from the web-shop template.
Public Class CMSCartOrderTests

    ''' <summary>
    ''' Sends a form post to a CMS page: asFields holds name/value pairs, and each field name is
    ''' also the collection key. An odd count would index past the array's end at asFields(i + 1).
    ''' </summary>
    Private Shared Function mPost(ByVal oInfo As ASPCMSInfo, ByVal lSiteID As Integer, ParamArray asFields() As String) As String
        ' A new collection on each call keeps the fields of an earlier post on the same oInfo from
        ' being sent again.
        oInfo.colFormParameter = New dorrador.Sys.Tools.Collection
        For i = 0 To asFields.Length - 1 Step 2
            oInfo.colFormParameter.Add(New ASPCMSParameter(asFields(i), {asFields(i + 1)}), asFields(i))
        Next
        ' Renders the page for group 1. The tests read its effects from oInfo afterwards (lSiteID,
        ' oCMSInfos), not only from the returned HTML.
        Return ASPCMSMain.gsGetPage(oInfo, lSiteID, 1)
    End Function

    <Fact>
    Public Sub TwoProductsOfTheCartBecomeTwoPositionsOfTheOrderOfANewCustomer()
        Dim oInfo = CMSTests.goCMSInfo()
        Dim oClientInfo = oInfo.oClientInfo
        ' The cart is emptied first, so the position count below is 2 and not 2 plus whatever an
        ' earlier test left in it.
        ClientValues.gbClearClientValue(oClientInfo, "Portal_ShoppingCart")
        ' This is the order counter before posting; a bigger value after the order proves that a
        ' new order was written.
        Dim lBefore = DataMethods.glGetDBValue(oClientInfo, "MaxRecordID", "tsRecordIDs", "TableName='tdSalesOrders'")

        mPost(oInfo, 29, "FormSiteTypeClass17", "29", "cmdShoppingCartAdd", "OK", "txtCartQuantityAdd3000001_0", "2", "txtCartQuantityAdd3000002_0", "5")
        ' The cart holds one position per product, although 7 units were posted.
        Assert.Equal(2, dorrador.BusinessTasks.CMS.CMSShoppingCart.ShoppingCartFunctions.glGetPositions(oClientInfo))

        mPost(oInfo, 291, "FormSiteTypeClass20", "291", "cmdShoppingCartCreateOrder", "OK")
        Dim lOrderID = DataMethods.glGetDBValue(oClientInfo, "MaxRecordID", "tsRecordIDs", "TableName='tdSalesOrders'")
        Assert.True(lOrderID > lBefore)
        Dim lCustomerID = DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdSalesOrders", "OrderID=" & lOrderID)
        ' The order's customer is not the template 1401 but a new one, which still carries the
        ' template's payment conditions.
        Assert.NotEqual(1401, lCustomerID)
        Assert.Equal(1401, DataMethods.glGetDBValue(oClientInfo, "PaymentConditions", "tdCustomers", "CustomerID=" & lCustomerID))
        ' Product 3000001 keeps the posted quantity 2, and the Price of 3000002 is 7 although 5
        ' units were posted.
        Assert.Equal(2D, DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdSalesOrderPos", "OrderID=" & lOrderID & " AND ProductID=3000001"))
        Assert.Equal(7D, DataMethods.gcGetDBValue(oClientInfo, "Price", "tdSalesOrderPos", "OrderID=" & lOrderID & " AND ProductID=3000002"))
    End Sub

    <Fact>
    Public Sub CartSubmitNeedsTheTermsAndProductsAndGoesOnToTheOrderPage()
        Dim oInfo = CMSTests.goCMSInfo()
        ClientValues.gbClearClientValue(oInfo.oClientInfo, "Portal_ShoppingCart")
        ' The terms are accepted but the cart is empty: the page shows no items, and the error
        ' names the empty cart.
        Assert.Contains(">Keine Artikel<", mPost(oInfo, 292, "FormSiteTypeClass18", "292", "cmdSubmitCart", "OK", "chkCheckAGB", "on"))
        Assert.Equal("Der Warenkorb ist leer", oInfo.oCMSInfos.sProp("ShoppingCartSubmit_ErrorText", ""))

        mPost(oInfo, 29, "FormSiteTypeClass17", "29", "cmdShoppingCartAdd", "OK", "txtCartQuantityAdd3000001_0", "3")
        ' The cart's info content (030 ShoppingCartInfoPage) on the page: one product, 3 x 4.50.
        Assert.Matches(">Artikel:&nbsp;1<.*>Summe:&nbsp;13[.,]50&nbsp;<", mPost(oInfo, 292, "FormSiteTypeClass18", "292", "cmdSubmitCart", "OK"))
        ' There are items in the cart but the terms are not accepted: the error names the terms,
        ' and the visitor stays on cart page 292.
        Assert.Equal("Bitte die AGB bestätigen", oInfo.oCMSInfos.sProp("ShoppingCartSubmit_ErrorText", ""))
        Assert.Equal(292, oInfo.lSiteID)

        ' Both conditions are met: the error text is emptied, and the submit moves the visitor on
        ' to order page 291.
        mPost(oInfo, 292, "FormSiteTypeClass18", "292", "cmdSubmitCart", "OK", "chkCheckAGB", "on")
        Assert.Equal("", oInfo.oCMSInfos.sProp("ShoppingCartSubmit_ErrorText", ""))
        Assert.Equal(291, oInfo.lSiteID)
        ' Leaves the cart empty for the tests that follow.
        ClientValues.gbClearClientValue(oInfo.oClientInfo, "Portal_ShoppingCart")
    End Sub

    ' The cart page's sums of a customer (the template 1401, in EUR) are rounded and formatted in his currency,
    ' not in the internal one (here X30, without decimals).
    <Fact>
    Public Sub CartSumsAreFormattedInTheCustomersCurrency()
        Dim oInfo = CMSTests.goCMSInfo()
        ' X30 has 0 decimals, so a sum rounded in it could not read 13.50.
        DataMethods2.glDBExecute(oInfo.oClientInfo, "INSERT INTO tdCurrencies (CurrUnit, CurrDecimals) VALUES ('X30', 0)")
        dorrador.Sys.Main.GeneralProperties.gbSetGeneralProperty(oInfo.oClientInfo, "InternalCurrUnit", "X30")
        ' The Finally restores the currency setting and removes X30 even when an assert fails.
        Try
            ClientValues.gbClearClientValue(oInfo.oClientInfo, "Portal_ShoppingCart")
            mPost(oInfo, 29, "FormSiteTypeClass17", "29", "cmdShoppingCartAdd", "OK", "txtCartQuantityAdd3000001_0", "3")
            mPost(oInfo, 292, "FormSiteTypeClass18", "292", "cmdSubmitCart", "OK")
            ' 3 × 4.50 = 13.50, kept with the two decimals of the customer's currency.
            Assert.Matches("^13[.,]50$", oInfo.oCMSInfos.sProp("ShoppingCart_SumPositions", ""))
        Finally
            ' The property naming X30 is cleared before X30's row is deleted.
            dorrador.Sys.Main.GeneralProperties.gbClearGeneralProperty(oInfo.oClientInfo, "InternalCurrUnit")
            DataMethods2.glDBExecute(oInfo.oClientInfo, "DELETE FROM tdCurrencies WHERE CurrUnit='X30'")
            ClientValues.gbClearClientValue(oInfo.oClientInfo, "Portal_ShoppingCart")
        End Try
    End Sub
End Class
