Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.Sys.Main
Imports dorrador.Sys.Tools

' 010 GetTransferProducts: a customer's system asks (business-link method GetTransferProducts, as
' 075's entry hands it on through its BusinessLink2 row) for a product of this system and gets
' it with its descriptions and the rows of the customer's own price list; a product this system
' does not have comes back empty.
Public Class BusinessLinkGetTransferProductsTests

    Private Shared Sub mRemove(ByVal oClientInfo As ClientInfo)
        For Each s As String In {"tdPriceListProducts WHERE PriceListID=3710", "tdProductDesc WHERE ProductID=3700021",
                                 "tdProducts WHERE ProductID=3700021", "tdCustomers WHERE CustomerID=3700021"}
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM " & s)
        Next
    End Sub

    Private Shared Function msAsk(ByVal oClientInfo As ClientInfo, ByVal sProductID As String) As String
        Dim sResult As String = ""
        Dim oData As New DynamicObject()
        oData.Prop("Params") = sProductID
        oData.Prop("CustomerNumber") = "K-3721"
        oData.Prop("CallerNumber") = "K-3721"
        Assert.True(SysEvents.gbRaiseBeforeEventObject(oClientInfo, "BusinessLink2", "GetTransferProducts", "", oData, sResult), sResult)
        Return sResult
    End Function

    <Fact>
    Public Sub ACustomersSystemGetsTheProductWithItsOwnPrices()
        Dim oClientInfo = goSession("wf00000000-0000-0000-0000-000000000001")
        mRemove(oClientInfo)
        Try
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCustomers (CustomerID, CustomerNumber, AddressID, PriceListID) VALUES (3700021, 'K-3721', 0, 3710)")
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit) VALUES (3700021, 'P-37021', 'Winkel 37', 'Stk')")
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductDesc (ProductID, Language, Name1) VALUES (3700021, 'EN', 'Angle 37')")
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPriceListProducts (PriceListID, ProductID, Quantity, Price) VALUES (3710, 3700021, 1, 8.5), (3710, 3700021, 10, 7.25), (3711, 3700021, 1, 99)")

            Dim sResult As String = msAsk(oClientInfo, "3700021")
            Assert.StartsWith("<Info><tdProducts>", sResult)
            Assert.Contains("Winkel 37", sResult)
            Assert.Contains("Angle 37", sResult)
            Assert.Contains("8,5", sResult.Replace("8.5", "8,5"))
            Assert.Contains("7,25", sResult.Replace("7.25", "7,25"))
            Assert.DoesNotContain("99", sResult)

            ' A product this system does not have: every section comes back empty.
            sResult = msAsk(oClientInfo, "3700029")
            Assert.DoesNotContain("Winkel 37", sResult)
            Assert.DoesNotContain("8,5", sResult.Replace("8.5", "8,5"))
        Finally
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdPriceListProducts WHERE PriceListID=3711")
            mRemove(oClientInfo)
        End Try
    End Sub
End Class
