Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.Sales.Orders

' 038 ProductionOrderEvents through its tsSysEvents rows (SalesOrder/Save after, SalesOrder/Delete
' before): a saved sales order (type 2) of a manufactured product (issue 28's product 2800021,
' ProductType 8, released bill 2800021 with 2 pieces of material 2800022) gets its production
' order; the order's delete removes it; a product without a released bill stops the save.
Public Class ProductionOrderFromSalesOrderTests

    Private Const sClientID As String = "wf00000000-0000-0000-0000-000000000001"

    Private Shared Function glSaveOrder(oClientInfo As ClientInfo, lProductID As Integer, ByRef sMessage As String) As Integer
        Dim oOrder = SalesOrderMethods2.goCreateSalesOrder(oClientInfo, 2, "", 2800021)
        oOrder.oMember.Prop("DeliveryDate") = Date.Today
        Dim oPos As New SalesOrderPos
        oPos.gbNew(oClientInfo, dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct)
        Assert.True(SalesOrderPosMethods.gbSetProduct(oClientInfo, oOrder, oPos, lProductID, True), oClientInfo.oErrors.sErrText())
        oPos.oMember.Prop("Quantity") = 3D
        oOrder.Positions.bAdd(oPos, -1)
        SalesOrderMethods.gbRecalcOrder(oClientInfo, oOrder)
        Dim lOrderID = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, True)
        sMessage = oOrder.oMember.sProp("Message", "")
        Return lOrderID
    End Function

    <Fact>
    Public Sub SavedSalesOrderGetsTheProductionOrderOfItsPositionAndItsDeleteRemovesIt()
        Dim oClientInfo = goSession(sClientID)
        oClientInfo.sAppPath = ProductionOrdersTests.gsAppPath()
        For Each sSql In {"DELETE FROM tdComponentPos WHERE ComponentID=2800021", "DELETE FROM tdComponents WHERE ComponentID=2800021",
            "DELETE FROM tdProductCustomerPrices WHERE CustomerID=2800021", "DELETE FROM tdProductCustomers WHERE CustomerID=2800021",
            "DELETE FROM tdCustomers WHERE CustomerID=2800021", "DELETE FROM tdAddresses WHERE AddressID=2800021", "DELETE FROM tdProducts WHERE ProductID IN (2800021,2800022,2800023)",
            "DELETE FROM tdGeneralProperties WHERE PropertyName='PPSCreateDirectPO'",
            "INSERT INTO tdTaxMatrix (TaxProduct,TaxBusinessPartner,SalesTax,TaxGroup,TaxGroupThreshold) " &
                "SELECT 1,1,-1,1,1 WHERE NOT EXISTS (SELECT 1 FROM tdTaxMatrix WHERE TaxProduct=1 AND TaxBusinessPartner=1 AND SalesTax=-1)",
            "INSERT INTO tdAddresses (AddressID, Name1, Country, Matchcode) VALUES (2800021, 'Kunde 28-21', 'DE', 'K28-21')",
            "INSERT INTO tdCustomers (CustomerID, AddressID, CustomerNumber, CurrencyUnit, Taxation, PaymentConditions) VALUES (2800021, 2800021, 'K-2800021', 'EUR', 1, 9470)",
            "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit, SalesUnit, Taxation, ProductType, ProductGroup) VALUES " &
                "(2800021, 'P-2800021', 'Gefertigt', 'Stk', 'Stk', 1, 8, 'Waren'), (2800022, 'P-2800022', 'Material', 'Stk', 'Stk', 1, 1, 'Waren'), (2800023, 'P-2800023', 'Ohne Stückliste', 'Stk', 'Stk', 1, 8, 'Waren')",
            "INSERT INTO tdProductCustomers (CustomerID, ProductID, PriceDecimals, CurrUnit) VALUES (2800021, 2800021, 2, 'EUR'), (2800021, 2800023, 2, 'EUR')",
            "INSERT INTO tdProductCustomerPrices (CustomerID, ProductID, Quantity, Price) VALUES (2800021, 2800021, 1, 50), (2800021, 2800023, 1, 50)",
            "INSERT INTO tdComponents (ComponentID, DescriptionText, ProductID, ComponentUnit, BaseUnit, Status) VALUES (2800021, 'Baugruppe 28', 2800021, 'Stk', 'Stk', 1)",
            "INSERT INTO tdComponentPos (ComponentPosID, ComponentID, ComponentPosTypeID, ReferenceKeyID, PosIndex, Quantity, ComponentPosUnit, BaseUnit) VALUES " &
                "(2800021, 2800021, 2, 2800022, 1, 2, 'Stk', 'Stk')",
            "INSERT INTO tdGeneralProperties (PropertyName, DivisionNr, PropertyValue) VALUES ('PPSCreateDirectPO', " & oClientInfo.oClientProperties.lDivisionNr & ", '-1')"}
            DataMethods2.glDBExecute(oClientInfo, sSql)
        Next
        Try
            Dim sMessage As String = ""
            Dim lOrderID = glSaveOrder(oClientInfo, 2800021, sMessage)
            Assert.True(lOrderID > 0, sMessage)
            Dim lOrderPosID = DataMethods.glGetDBValue(oClientInfo, "OrderPosID", "tdSalesOrderPos", "OrderID=" & lOrderID & " AND ProductID=2800021")
            Dim lProductionOrderID = DataMethods.glGetDBValue(oClientInfo, "ProductionOrderID", "tdProductionOrders", "SalesOrderPosID=" & lOrderPosID)
            Assert.True(lProductionOrderID > 0)
            Assert.Equal(2800021, DataMethods.glGetDBValue(oClientInfo, "ComponentID", "tdProductionOrders", "ProductionOrderID=" & lProductionOrderID))
            Assert.Equal(lProductionOrderID, DataMethods.glGetDBValue(oClientInfo, "ProductionOrderID", "tdSalesOrderPos", "OrderPosID=" & lOrderPosID))
            ' 3 pieces of 2 pieces of material.
            Dim lPosID = DataMethods.glGetDBValue(oClientInfo, "ProductionOrderPosID", "tdProductionOrderPositions", "ProductionOrderID=" & lProductionOrderID)
            Assert.Equal(6D, dorrador.BusinessTasks.Manufacturing.ProductionOrders.Functions.gcGetProductionOrderOverallStateQuantity(oClientInfo, lProductionOrderID, lPosID))

            ' The untouched production order goes with the sales order.
            Assert.True(SalesOrderMethodsT.gbDeleteSalesOrder(oClientInfo, lOrderID), oClientInfo.oErrors.sErrText())
            Assert.False(DataMethods.gbDBExists(oClientInfo, "ProductionOrderID", "tdProductionOrders", "ProductionOrderID=" & lProductionOrderID))

            ' Without a released bill of materials the save is refused.
            Assert.Equal(0, glSaveOrder(oClientInfo, 2800023, sMessage))
            Assert.Contains("P-2800023", sMessage)
        Finally
            DataMethods2.glDBDelete(oClientInfo, "tdGeneralProperties", "PropertyName='PPSCreateDirectPO'")
        End Try
    End Sub

End Class
