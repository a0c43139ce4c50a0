Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.Sales.Orders

' 038 ProductionOrderEvents through its tsSysEvents rows (SalesOrder/Save after, SalesOrder/Delete
' before): a saved sales order (type 2) of a manufactured product (product 2800021,
' ProductType 8, released bill 2800021 with 2 pieces of material 2800022 and the sub-assembly 2800024
' of its own released bill) gets its production order, whose sub-assembly position keeps the
' sub-assembly's production order; the order's delete removes both; a product without a released
' bill stops the save.
Public Class ProductionOrderFromSalesOrderTests

    ''' <summary>
    ''' Checks the production orders that the sales order save and delete events create and remove.
    ''' Each test first clears and then inserts its own customer, products, bills of materials, work
    ''' process rows and the PPSCreateDirectPO property for the session's division, all under fixed
    ''' IDs. glSaveOrder builds and saves a type 2 order with one product position, and returns the
    ''' new ID together with the order's Message text. The first test follows the production order
    ''' and its sub-assembly order until the sales order delete removes them, then has a save
    ''' refused. The second test moves a production order to a releasing state and checks the
    ''' purchase order this creates for the outside work step.
    ''' </summary>
    Private Const sClientID As String = "wf00000000-0000-0000-0000-000000000001"

    ''' <summary>
    ''' Customer 2800021 has prices only for the products the tests insert, and lProductID chooses
    ''' the position's product. If the product cannot be set, the test fails with the session's
    ''' error text.
    ''' </summary>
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
        ' A refused save returns 0, and the reason is left in the order's Message property, which
        ' is passed back through sMessage.
        sMessage = oOrder.oMember.sProp("Message", "")
        Return lOrderID
    End Function

    <Fact>
    Public Sub SavedSalesOrderGetsTheProductionOrderOfItsPositionAndItsDeleteRemovesIt()
        Dim oClientInfo = goSession(sClientID)
        oClientInfo.sAppPath = ProductionOrdersTests.gsAppPath()
        ' Deleting before inserting lets a rerun after a failure start from the same rows. The tax
        ' matrix row is added only if it is missing and is never removed.
        For Each sSql In {"DELETE FROM tdComponentPos WHERE ComponentID IN (2800021,2800024)", "DELETE FROM tdComponents WHERE ComponentID IN (2800021,2800024)",
            "DELETE FROM tdProductCustomerPrices WHERE CustomerID=2800021", "DELETE FROM tdProductCustomers WHERE CustomerID=2800021",
            "DELETE FROM tdCustomers WHERE CustomerID=2800021", "DELETE FROM tdAddresses WHERE AddressID=2800021", "DELETE FROM tdProducts WHERE ProductID IN (2800021,2800022,2800023,2800024)",
            "DELETE FROM tdGeneralProperties WHERE PropertyName='PPSCreateDirectPO'",
            "INSERT INTO tdTaxMatrix (TaxProduct,TaxBusinessPartner,SalesTax,TaxGroup,TaxGroupThreshold) " &
                "SELECT 1,1,-1,1,1 WHERE NOT EXISTS (SELECT 1 FROM tdTaxMatrix WHERE TaxProduct=1 AND TaxBusinessPartner=1 AND SalesTax=-1)",
            "INSERT INTO tdAddresses (AddressID, Name1, Country, Matchcode) VALUES (2800021, 'Kunde 28-21', 'DE', 'K28-21')",
            "INSERT INTO tdCustomers (CustomerID, AddressID, CustomerNumber, CurrencyUnit, Taxation, PaymentConditions) VALUES (2800021, 2800021, 'K-2800021', 'EUR', 1, 9470)",
            "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit, SalesUnit, Taxation, ProductType, ProductGroup) VALUES " &
                "(2800021, 'P-2800021', 'Gefertigt', 'Stk', 'Stk', 1, 8, 'Waren'), (2800022, 'P-2800022', 'Material', 'Stk', 'Stk', 1, 1, 'Waren'), (2800023, 'P-2800023', 'Ohne Stückliste', 'Stk', 'Stk', 1, 8, 'Waren'), (2800024, 'P-2800024', 'Schublade', 'Stk', 'Stk', 1, 8, 'Waren')",
            "INSERT INTO tdProductCustomers (CustomerID, ProductID, PriceDecimals, CurrUnit) VALUES (2800021, 2800021, 2, 'EUR'), (2800021, 2800023, 2, 'EUR')",
            "INSERT INTO tdProductCustomerPrices (CustomerID, ProductID, Quantity, Price) VALUES (2800021, 2800021, 1, 50), (2800021, 2800023, 1, 50)",
            "INSERT INTO tdComponents (ComponentID, DescriptionText, ProductID, ComponentUnit, BaseUnit, Status) VALUES (2800021, 'Baugruppe 28', 2800021, 'Stk', 'Stk', 1), (2800024, 'Schublade 28', 2800024, 'Stk', 'Stk', 1)",
            "INSERT INTO tdComponentPos (ComponentPosID, ComponentID, ComponentPosTypeID, ReferenceKeyID, PosIndex, Quantity, ComponentPosUnit, BaseUnit, ReferenceIsFixed) VALUES " &
                "(2800021, 2800021, 2, 2800022, 1, 2, 'Stk', 'Stk', 0), (2800022, 2800021, 1, 2800024, 2, 1, 'Stk', 'Stk', -1), (2800024, 2800024, 2, 2800022, 1, 1, 'Stk', 'Stk', 0)",
            "INSERT INTO tdGeneralProperties (PropertyName, DivisionNr, PropertyValue) VALUES ('PPSCreateDirectPO', " & oClientInfo.oClientProperties.lDivisionNr & ", '-1')"}
            DataMethods2.glDBExecute(oClientInfo, sSql)
        Next
        Try
            Dim sMessage As String = ""
            ' Product 2800021's released bill (Status 1) holds 2 pieces of material 2800022 as
            ' type 2 and one sub-assembly 2800024 as type 1; the sub-assembly has its own bill
            ' with 1 piece of the material.
            Dim lOrderID = glSaveOrder(oClientInfo, 2800021, sMessage)
            Assert.True(lOrderID > 0, sMessage)
            Dim lOrderPosID = DataMethods.glGetDBValue(oClientInfo, "OrderPosID", "tdSalesOrderPos", "OrderID=" & lOrderID & " AND ProductID=2800021")
            ' The production order is found through the sales position's ID, and the position
            ' stores the order's ID in turn.
            Dim lProductionOrderID = DataMethods.glGetDBValue(oClientInfo, "ProductionOrderID", "tdProductionOrders", "SalesOrderPosID=" & lOrderPosID)
            Assert.True(lProductionOrderID > 0)
            Assert.Equal(2800021, DataMethods.glGetDBValue(oClientInfo, "ComponentID", "tdProductionOrders", "ProductionOrderID=" & lProductionOrderID))
            Assert.Equal(lProductionOrderID, DataMethods.glGetDBValue(oClientInfo, "ProductionOrderID", "tdSalesOrderPos", "OrderPosID=" & lOrderPosID))
            ' 3 pieces of 2 pieces of material.
            Dim lPosID = DataMethods.glGetDBValue(oClientInfo, "ProductionOrderPosID", "tdProductionOrderPositions", "ProductionOrderID=" & lProductionOrderID & " AND ComponentPosTypeID=2")
            ' Passing the position ID reads the quantity of that one position, 3 ordered pieces ×
            ' 2 = 6.
            Assert.Equal(6D, dorrador.BusinessTasks.Manufacturing.ProductionOrders.Functions.gcGetProductionOrderOverallStateQuantity(oClientInfo, lProductionOrderID, lPosID))

            ' The sub-assembly's own production order (3 pieces), kept by its position.
            Dim lSubOrderID = DataMethods.glGetDBValue(oClientInfo, "ProductionOrderID", "tdProductionOrders", "MainProductionOrderID=" & lProductionOrderID)
            ' The sub-order points to the main order through MainProductionOrderID, and the main
            ' order's type 1 position references the sub-order.
            Assert.Equal(2800024, DataMethods.glGetDBValue(oClientInfo, "ComponentID", "tdProductionOrders", "ProductionOrderID=" & lSubOrderID))
            Assert.Equal(lSubOrderID, DataMethods.glGetDBValue(oClientInfo, "ReferenceProductionOrderID", "tdProductionOrderPositions", "ProductionOrderID=" & lProductionOrderID & " AND ComponentPosTypeID=1"))
            ' Without a position ID the quantity of the whole order is read: 3 ordered pieces × 1
            ' sub-assembly = 3.
            Assert.Equal(3D, dorrador.BusinessTasks.Manufacturing.ProductionOrders.Functions.gcGetProductionOrderOverallStateQuantity(oClientInfo, lSubOrderID))

            ' The untouched production order goes with the sales order, its sub-assembly's with it.
            Assert.True(SalesOrderMethodsT.gbDeleteSalesOrder(oClientInfo, lOrderID), oClientInfo.oErrors.sErrText())
            ' A single IN check covers both orders, so finding either one fails the test.
            Assert.False(DataMethods.gbDBExists(oClientInfo, "ProductionOrderID", "tdProductionOrders", "ProductionOrderID IN (" & lProductionOrderID & "," & lSubOrderID & ")"))

            ' Without a released bill of materials the save is refused.
            Assert.Equal(0, glSaveOrder(oClientInfo, 2800023, sMessage))
            ' The refusal message names the product number of the product that has no bill.
            Assert.Contains("P-2800023", sMessage)
        Finally
            ' Only the property is removed here; the other rows stay until the next run's deletes.
            DataMethods2.glDBDelete(oClientInfo, "tdGeneralProperties", "PropertyName='PPSCreateDirectPO'")
        End Try
    End Sub

    ' The production order of a sales order keeps its outside work step's supplier and
    ' product (work process 6000021 of an external production type, bought as product 6000023 from
    ' supplier 9661); a state that releases (the seeded Freigegeben 26600002, with its work-step
    ' state 6000022) buys it: a purchase order of that supplier whose position names the work
    ' process and its description.
    <Fact>
    Public Sub ReleasingStateBuysTheOutsideWorkStepOfTheSalesOrdersProductionOrder()
        Dim oClientInfo = goSession(sClientID)
        oClientInfo.sAppPath = ProductionOrdersTests.gsAppPath()
        ' Purchase and production rows are found through product 6000023 and component 6000021,
        ' because their own IDs are generated during the test.
        Dim sPurchase = "OrderID IN (SELECT OrderID FROM tdPurchaseOrderPos WHERE ProductID=6000023)"
        Dim sOrders = "ProductionOrderID IN (SELECT ProductionOrderID FROM tdProductionOrders WHERE ComponentID=6000021)"
        ' The production order, which has gone on, goes first; then the sales order can go.
        Dim asOrders = {"DELETE FROM tdProductionOrderPositionStates WHERE " & sOrders, "DELETE FROM tdProductionOrderHistoryPositions WHERE " & sOrders,
            "DELETE FROM tdProductionOrderPositions WHERE " & sOrders, "DELETE FROM tdProductionOrderStates WHERE " & sOrders,
            "DELETE FROM tdProductionOrders WHERE ComponentID=6000021"}
        ' Purchase taxes and purchase orders are found through their positions, so they must be
        ' deleted before tdPurchaseOrderPos.
        Dim asClean = asOrders.Concat({"DELETE FROM tdPurchaseOrderTaxes WHERE " & sPurchase, "DELETE FROM tdPurchaseOrders WHERE " & sPurchase,
            "DELETE FROM tdPurchaseOrderPos WHERE ProductID=6000023", "DELETE FROM tdComponentPos WHERE ComponentID=6000021",
            "DELETE FROM tdComponents WHERE ComponentID=6000021", "DELETE FROM tdWorkProcessExternalProduction WHERE WorkProcessID=6000021",
            "DELETE FROM tdWorkProcesses WHERE WorkProcessID=6000021", "DELETE FROM tdComponentPosExternalProductionTypes WHERE ExternalProductionTypeID=6000021",
            "DELETE FROM tdProductSuppliers WHERE ProductID=6000023", "DELETE FROM tdProductCustomerPrices WHERE CustomerID=2800021",
            "DELETE FROM tdProductCustomers WHERE CustomerID=2800021", "DELETE FROM tdCustomers WHERE CustomerID=2800021",
            "DELETE FROM tdAddresses WHERE AddressID=2800021", "DELETE FROM tdProducts WHERE ProductID IN (6000021,6000023)",
            "DELETE FROM tdGeneralProperties WHERE PropertyName='PPSCreateDirectPO'", "DELETE FROM tdProductionStates WHERE StateID=6000022"}).ToArray()
        ' The component position is type 3 with ExternalProduction 6000021, an external production
        ' type for type 3. The work process is bought as product 6000023 from supplier 9661 at
        ' price 8, and state 6000022 is a position state under 26600002.
        For Each sSql In asClean.Concat({
            "INSERT INTO tdProductionStates (StateID, StateDesc, StateIndex, PosTypeID, ParentStateID, IsPosState) VALUES (6000022, 'Arbeitsgang freigegeben 60', 2, 3, 26600002, -1)",
            "INSERT INTO tdTaxMatrix (TaxProduct,TaxBusinessPartner,SalesTax,TaxGroup,TaxGroupThreshold) " &
                "SELECT 1,1,-1,1,1 WHERE NOT EXISTS (SELECT 1 FROM tdTaxMatrix WHERE TaxProduct=1 AND TaxBusinessPartner=1 AND SalesTax=-1)",
            "INSERT INTO tdAddresses (AddressID, Name1, Country, Matchcode) VALUES (2800021, 'Kunde 28-21', 'DE', 'K28-21')",
            "INSERT INTO tdCustomers (CustomerID, AddressID, CustomerNumber, CurrencyUnit, Taxation, PaymentConditions) VALUES (2800021, 2800021, 'K-2800021', 'EUR', 1, 9470)",
            "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit, SalesUnit, Taxation, ProductType, ProductGroup) VALUES " &
                "(6000021, 'P-6000021', 'Gehäuse 60', 'Stk', 'Stk', 1, 8, 'Waren'), (6000023, 'P-6000023', 'Lackierung 60', 'Stk', 'Stk', 96, 1, 'Waren')",
            "INSERT INTO tdProductCustomers (CustomerID, ProductID, PriceDecimals, CurrUnit) VALUES (2800021, 6000021, 2, 'EUR')",
            "INSERT INTO tdProductCustomerPrices (CustomerID, ProductID, Quantity, Price) VALUES (2800021, 6000021, 1, 80)",
            "INSERT INTO tdProductSuppliers (ProductID, SupplierID, Price, Discount) VALUES (6000023, 9661, 8, 0)",
            "INSERT INTO tdComponentPosExternalProductionTypes (ExternalProductionTypeID, ComponentPosTypeID, IsExternalProduction) VALUES (6000021, 3, -1)",
            "INSERT INTO tdWorkProcesses (WorkProcessID, WorkProcessNumber, Name1, DescriptionText) VALUES (6000021, 'AG-60', 'Lackieren 60', 'Pulverbeschichtung RAL 7016')",
            "INSERT INTO tdWorkProcessExternalProduction (WorkProcessID, ProductID, SupplierID) VALUES (6000021, 6000023, 9661)",
            "INSERT INTO tdComponents (ComponentID, DescriptionText, ProductID, ComponentUnit, BaseUnit, Status) VALUES (6000021, 'Gehäuse 60', 6000021, 'Stk', 'Stk', 1)",
            "INSERT INTO tdComponentPos (ComponentPosID, ComponentID, ComponentPosTypeID, ReferenceKeyID, PosIndex, Quantity, ComponentPosUnit, BaseUnit, ExternalProduction) VALUES " &
                "(6000021, 6000021, 3, 6000021, 1, 1, 'mal', 'mal', 6000021)",
            "INSERT INTO tdGeneralProperties (PropertyName, DivisionNr, PropertyValue) VALUES ('PPSCreateDirectPO', " & oClientInfo.oClientProperties.lDivisionNr & ", '-1')"})
            DataMethods2.glDBExecute(oClientInfo, sSql)
        Next
        Try
            Dim sMessage As String = ""
            Dim lSalesOrderID = glSaveOrder(oClientInfo, 6000021, sMessage)
            Assert.True(lSalesOrderID > 0, sMessage)
            ' MAX picks the newest production order of component 6000021, the one this save
            ' created.
            Dim lOrderID = DataMethods.glGetDBValue(oClientInfo, "MAX(ProductionOrderID)", "tdProductionOrders", "ComponentID=6000021")
            Assert.Equal(9661, DataMethods.glGetDBValue(oClientInfo, "SupplierID", "tdProductionOrderPositions", "ProductionOrderID=" & lOrderID))
            ' Creating the production order does not buy anything yet; no purchase position exists
            ' before the state change.
            Assert.False(DataMethods.gbDBExists(oClientInfo, "OrderID", "tdPurchaseOrderPos", "ProductID=6000023"))

            Dim cCalcPrice As Decimal = 0
            ' Sets state 26600002 for quantity 3; the call returns the text OK on success, and any
            ' other text becomes the failure message.
            Dim sResult = dorrador.BusinessTasks.Manufacturing.ProductionOrders.Functions.gsSetProductionOrderState(oClientInfo, lOrderID, 26600002, 3D, cCalcPrice, True)
            Assert.True(sResult = "OK", sResult)
            Dim lPurchaseID = DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdPurchaseOrderPos", "ProductID=6000023")
            Assert.Equal(9661, DataMethods.glGetDBValue(oClientInfo, "SupplierID", "tdPurchaseOrders", "OrderID=" & lPurchaseID))
            ' The purchase quantity follows the 3 ordered pieces at one work step each.
            Assert.Equal(3D, DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdPurchaseOrderPos", "ProductID=6000023"))
            ' The position text ends with the work process name, two <br>, and its description.
            Assert.EndsWith("Lackieren 60<br><br>Pulverbeschichtung RAL 7016", DataMethods.gsGetDBValue(oClientInfo, "PosText", "tdPurchaseOrderPos", "ProductID=6000023"))
            ' asOrders is the leading part of asClean and runs here so that the sales order delete
            ' below can succeed.
            For Each sSql In asOrders
                DataMethods2.glDBExecute(oClientInfo, sSql)
            Next
            Assert.True(SalesOrderMethodsT.gbDeleteSalesOrder(oClientInfo, lSalesOrderID), oClientInfo.oErrors.sErrText())
        Finally
            ' Rows that are already gone make these DELETEs match nothing, so running the whole
            ' list again does no harm.
            For Each sSql In asClean
                DataMethods2.glDBExecute(oClientInfo, sSql)
            Next
        End Try
    End Sub

End Class
