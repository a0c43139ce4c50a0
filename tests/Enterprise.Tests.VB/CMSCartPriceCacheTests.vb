Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.CMS.ASPCMS

' The CMS pages, posted as CMS.aspx posts them (ASPCMSMain.gsGetPage): the cart's
' prices from 147's price cache with the discount of a replaced list.
Public Class CMSCartPriceCacheTests

    Private Shared Sub mExec(oClientInfo As ClientInfo, ParamArray asSQL() As String)
        For Each sSQL In asSQL
            DataMethods2.glDBExecute(oClientInfo, sSQL)
        Next
    End Sub

    ' Customer 1401 (the CMS shop's) has list 4201, replaced by 4202 since 2020: 10 % on 3000001
    ' (4.50), 20 % on 3000002 (7.00). With the price cache on, the cart's prices come from
    ' tdPriceCache; a row of another booking date (50 % on 3000002) empties it and is worked out anew.
    <Fact>
    Public Sub CartPricesAreCachedWithTheDiscountOfTheReplacingList()
        Dim oInfo = CMSTests.goCMSInfo()
        Dim oClientInfo = oInfo.oClientInfo
        Dim asCleanUp = {"UPDATE tdCustomers SET DiscountListID=NULL WHERE CustomerID=1401", "UPDATE tdProducts SET GetsDiscount=0 WHERE ProductID IN (3000001, 3000002)",
            "DELETE FROM tdDiscountListReplace WHERE DiscountListID=4201", "DELETE FROM tdDiscountListProducts WHERE DiscountListID IN (4201, 4202)",
            "DELETE FROM tdDiscountLists WHERE DiscountListID IN (4201, 4202)", "DELETE FROM tdPriceCache", "DELETE FROM tdGeneralProperties WHERE PropertyName='UsePriceCache'"}
        mExec(oClientInfo, asCleanUp)
        mExec(oClientInfo, "UPDATE tdProducts SET GetsDiscount=-1 WHERE ProductID IN (3000001, 3000002)",
            "INSERT INTO tdDiscountLists (DiscountListID, DiscountListDesc) VALUES (4201, 'Händler'), (4202, 'Händler neu')",
            "UPDATE tdCustomers SET DiscountListID=4201 WHERE CustomerID=1401",
            "INSERT INTO tdDiscountListProducts (DiscountID, DiscountListID, ProductID, Quantity, Discount) VALUES (420101, 4201, 3000001, 0, 5), (420102, 4202, 3000001, 0, 10), (420103, 4202, 3000002, 0, 20)",
            "INSERT INTO tdDiscountListReplace (DiscountListID, ReplaceListID, DateFrom) VALUES (4201, 4202, '2020-01-01')",
            "INSERT INTO tdGeneralProperties (PropertyName, PropertyValue) VALUES ('UsePriceCache', '-1')",
            "INSERT INTO tdPriceCache (CustomerID, ProductID, VariantID, Quantity, Price, Discount, CacheDate) VALUES (1401, 3000002, 0, 1, 7, 50, '2020-01-01')")
        ClientValues.gbClearClientValue(oClientInfo, "Portal_ShoppingCart")
        Try
            CMSShoppingCartTests.mPost(oInfo, 29, "FormSiteTypeClass17", "29", "cmdShoppingCartAdd", "OK", "txtCartQuantityAdd3000001_0", "2", "txtCartQuantityAdd3000002_0", "1")
            Assert.Matches(">Summe:&nbsp;13[.,]70&nbsp;<", ASPCMSMain.gsGetPage(oInfo, 292, 1))
            Assert.Equal(10D, DataMethods.gcGetDBValue(oClientInfo, "Discount", "tdPriceCache", "CustomerID=1401 AND ProductID=3000001 AND Quantity=2", 0))
            Assert.Equal(20D, DataMethods.gcGetDBValue(oClientInfo, "Discount", "tdPriceCache", "CustomerID=1401 AND ProductID=3000002 AND Quantity=1", 0))
        Finally
            ClientValues.gbClearClientValue(oClientInfo, "Portal_ShoppingCart")
            mExec(oClientInfo, asCleanUp)
        End Try
    End Sub

End Class
