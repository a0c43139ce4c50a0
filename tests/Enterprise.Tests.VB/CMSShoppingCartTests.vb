Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.CMS.ASPCMS

' 029 shopping cart: a visitor logged in as customer 9470 puts product 9471 into his cart (site
' 29) and orders it (site 291): the cart becomes a sales order of the customer.
Public Class CMSShoppingCartTests

    ''' <summary>
    ''' Like the login helper, this replaces the form collection on each post. It adds no class
    ''' field of its own, so callers pass it among the name/value pairs. The site ID is a parameter
    ''' because the cart and order steps use sites 29 and 291.
    ''' </summary>
    Friend Shared Sub mPost(ByVal oInfo As ASPCMSInfo, ByVal lSiteID As Integer, ParamArray asFields() As String)
        oInfo.colFormParameter = New dorrador.Sys.Tools.Collection
        For i = 0 To asFields.Length - 1 Step 2
            oInfo.colFormParameter.Add(New ASPCMSParameter(asFields(i), {asFields(i + 1)}), asFields(i))
        Next
        ASPCMSMain.gsGetPage(oInfo, lSiteID, 1)
    End Sub

    <Fact>
    Public Sub CartIsFilledAndTurnedIntoASalesOrder()
        Dim oInfo = CMSTests.goCMSInfo()
        Dim oClientInfo = oInfo.oClientInfo
        ' The cart lives in the client value Portal_ShoppingCart, so clearing it makes the
        ' position count start from zero.
        ClientValues.gbClearClientValue(oClientInfo, "Portal_ShoppingCart")
        ' AccountType 1000 together with AccountID and Global_CustomerID logs the visitor in as
        ' customer 9470 without the login page.
        oInfo.oCMSInfos.Prop("AccountType") = 1000
        oInfo.oCMSInfos.Prop("AccountID") = 9470
        oInfo.oCMSInfos.Prop("Global_CustomerID") = 9470
        ' This is the highest sales order ID before ordering; a new order shows as this number
        ' growing, for example from 500 to 501.
        Dim lBefore = DataMethods.glGetDBValue(oClientInfo, "MaxRecordID", "tsRecordIDs", "TableName='tdSalesOrders'")

        ' The quantity field name carries product 9471; posting 3 must give exactly one cart
        ' position.
        mPost(oInfo, 29, "FormSiteTypeClass17", "29", "cmdShoppingCartAdd", "OK", "txtCartQuantityAdd9471_0", "3")
        Assert.Equal(1, dorrador.BusinessTasks.CMS.CMSShoppingCart.ShoppingCartFunctions.glGetPositions(oClientInfo))

        mPost(oInfo, 291, "FormSiteTypeClass20", "291", "cmdShoppingCartCreateOrder", "OK")
        Dim lOrderID = DataMethods.glGetDBValue(oClientInfo, "MaxRecordID", "tsRecordIDs", "TableName='tdSalesOrders'")
        ' The session's error text is the assert's message, so a failed order shows its reason.
        Assert.True(lOrderID > lBefore, oClientInfo.oErrors.sErrText())
        Assert.Equal(9470, DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdSalesOrders", "OrderID=" & lOrderID))
        ' Quantity is read as a Decimal, hence the literal 3D.
        Assert.Equal(3D, DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdSalesOrderPos", "OrderID=" & lOrderID & " AND ProductID=9471"))
    End Sub

    ' A cart member and a position value holding an ampersand come back after the cart is saved.
    <Fact>
    Public Sub CartKeepsValuesWithAnAmpersandThroughSaveAndLoad()
        Dim oClientInfo = CMSTests.goCMSInfo().oClientInfo
        ClientValues.gbClearClientValue(oClientInfo, "Portal_ShoppingCart")
        Try
            Dim oCart As New dorrador.BusinessTasks.CMS.CMSShoppingCart.ShoppingCart
            oCart.Members.Prop("Remark") = "Tassen & Becher"
            ' The position is addressed by 9471 and 0 through oPosition, the same call that reads
            ' it back after loading.
            oCart.oPosition(oClientInfo, 9471, 0).Members.Prop("Note") = "Rot & Blau"
            Assert.True(oCart.gbSave(oClientInfo))
            ' A new cart object proves that the values come from what gbSave stored, not from the
            ' first object.
            oCart = New dorrador.BusinessTasks.CMS.CMSShoppingCart.ShoppingCart
            oCart.gbLoad(oClientInfo)
            Assert.Equal("Tassen & Becher", oCart.Members.sProp("Remark", ""))
            Assert.Equal("Rot & Blau", oCart.oPosition(oClientInfo, 9471, 0).Members.sProp("Note", ""))
        Finally
            ClientValues.gbClearClientValue(oClientInfo, "Portal_ShoppingCart")
        End Try
    End Sub
End Class
