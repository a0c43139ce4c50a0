Imports System.Threading.Tasks
Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.Sales.Orders
Imports dorrador.BusinessTasks.Manufacturing.ProductionOrders

' 038's production order of a sales order whose product (type 8) has a released bill
' with two materials (2 boards at 15.85, 12 screws at 0.50) and work process AG-41 (10 min setup,
' 45 s a piece, 30 s a piece on press 41; wages 36.00 and 60.00 an hour; 12.50 fixed setup cost).
' The head states are the seeded Angelegt (9381) and Freigegeben (26600002) and Fertig 41 (stock
' in, costed); each position type gets its released, confirmed and finished states.
Public Class ProductionOrderWorkProcessTests

    ''' <summary>
    ''' Every session here logs into this one client; the test rows below use fixed IDs, so a rerun
    ''' meets its own earlier rows unless they are deleted first.
    ''' </summary>
    Private Const sClientID As String = "wf00000000-0000-0000-0000-000000000001"
    ''' <summary>
    ''' The six states that mCreateBill inserts: the finished head state 4190104, plus the released,
    ''' confirmed and finished states of the material positions (PosTypeID 2) and the work process
    ''' positions (PosTypeID 3). Some of them name the seeded 26600002 or 4190104 as their parent,
    ''' so the tests remove them again from the shared state table after use.
    ''' </summary>
    Private Const sStates As String = "StateID IN (4190104, 4190112, 4190114, 4190122, 4190123, 4190124)"

    ''' <summary>
    ''' Opens the client's session and sets its application path to the web start. The sales order
    ''' and production order saves read their table definitions from there.
    ''' </summary>
    Private Shared Function moSession() As ClientInfo
        Dim oClientInfo = goSession(sClientID)
        oClientInfo.sAppPath = ProductionOrdersTests.gsAppPath()
        Return oClientInfo
    End Function

    ''' <summary>
    ''' Runs the statements one by one, in the order given, without checking the results. Callers
    ''' rely on that order: they delete rows before inserting rows with the same IDs, and they
    ''' insert the rows that others point to first.
    ''' </summary>
    Private Shared Sub mExecute(oClientInfo As ClientInfo, ParamArray asSql() As String)
        For Each sSql In asSql
            DataMethods2.glDBExecute(oClientInfo, sSql)
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the bill from nothing. It first deletes every row carrying the fixed test IDs, so
    ''' that nothing left by an earlier or aborted run collides with the inserts. It then inserts
    ''' the states, time and cost types, resource, work process with its times and costs, products
    ''' with stock prices, and the component with its positions. Orders, stock moves and costs made
    ''' from the bill by earlier runs are not touched.
    ''' </summary>
    Private Shared Sub mCreateBill(oClientInfo As ClientInfo)
        ' A -1 sets a flag. 4190104 is final, books stock in and costs; 4190112 books stock out
        ' and 4190112/4190122 follow 26600002; 4190114/4190124 are final cost states under
        ' 4190104. The units 'min' (60) and 'h' (3600) are added only if missing. The setup time
        ' of 10 min is stored as 600 s, fixed for the whole order. The piece time is 45 s and the
        ' press time 30 s per unit. Type 2 rows: 2 boards, 12 screws per shelf. The type 3 row
        ' references the work process.
        mExecute(oClientInfo, "DELETE FROM tdProductionStates WHERE " & sStates,
            "DELETE FROM tdComponentPos WHERE ComponentID=4190001", "DELETE FROM tdComponents WHERE ComponentID=4190001",
            "DELETE FROM tdWorkProcessTimes WHERE WorkProcessID=4190001", "DELETE FROM tdWorkProcessResourceTimes WHERE WorkProcessID=4190001",
            "DELETE FROM tdWorkProcessResources WHERE WorkProcessID=4190001", "DELETE FROM tdWorkProcessResourceCosts WHERE WorkProcessID=4190001",
            "DELETE FROM tdWorkProcessCosts WHERE WorkProcessID=4190001",
            "DELETE FROM tdWorkProcesses WHERE WorkProcessID=4190001", "DELETE FROM tdResources WHERE ResourceID=4190001",
            "DELETE FROM tdCostTypes WHERE CostTypeID BETWEEN 4190101 AND 4190103", "DELETE FROM tdComponentTimeTypes WHERE ComponentTimeTypeID IN (4190101, 4190102)",
            "DELETE FROM tdProductStockInfo WHERE ProductID BETWEEN 4190001 AND 4190003", "DELETE FROM tdProducts WHERE ProductID BETWEEN 4190001 AND 4190003",
            "INSERT INTO tdProductionStates (StateID, StateDesc, StateIndex, PosTypeID, ParentStateID, IsOrderState, IsPosState, IsConfirm, IsFinal, StockIn, StockOut, IsCostState) VALUES " &
                "(4190104, 'Fertig 41', 4, 0, 0, -1, 0, 0, -1, -1, 0, -1), (4190112, 'Material entnommen 41', 2, 2, 26600002, 0, -1, 0, 0, 0, -1, 0), " &
                "(4190114, 'Material fertig 41', 4, 2, 4190104, 0, -1, 0, -1, 0, 0, -1), (4190122, 'Arbeitsgang freigegeben 41', 2, 3, 26600002, 0, -1, 0, 0, 0, 0, 0), " &
                "(4190123, 'Arbeitsgang rückgemeldet 41', 3, 3, 0, 0, -1, -1, 0, 0, 0, 0), (4190124, 'Arbeitsgang fertig 41', 4, 3, 4190104, 0, -1, 0, -1, 0, 0, -1)",
            "INSERT INTO tdTimeUnits (UnitName, UnitFactor) VALUES ('min', 60), ('h', 3600) ON CONFLICT DO NOTHING",
            "INSERT INTO tdComponentTimeTypes (ComponentTimeTypeID, TimeDesc, IsFixedAll, IsTimePerUnit) VALUES (4190101, 'Rüstzeit 41', -1, 0), (4190102, 'Stückzeit 41', 0, -1)",
            "INSERT INTO tdCostTypes (CostTypeID, CostTypeDesc, IsFixedAll, IsCostPerUnit) VALUES (4190101, 'Lohn 41', 0, -1), (4190102, 'Presse 41', 0, -1), (4190103, 'Rüsten 41', -1, 0)",
            "INSERT INTO tdResources (ResourceID, ResourceDesc) VALUES (4190001, 'Presse 41')",
            "INSERT INTO tdWorkProcesses (WorkProcessID, WorkProcessNumber, Name1) VALUES (4190001, 'AG-41', 'Montage 41')",
            "INSERT INTO tdWorkProcessTimes (WorkProcessTimeID, WorkProcessID, TimeTypeID, TimeValue, TimeUnit, BaseTimeValue, CostTypeID, WagePerTime, WageTimeUnit) VALUES " &
                "(4190001, 4190001, 4190101, 10, 'min', 600, 4190101, 36, 'h'), (4190002, 4190001, 4190102, 45, 's', 45, 4190101, 36, 'h')",
            "INSERT INTO tdWorkProcessResources (WorkProcessID, ResourceID, Quantity) VALUES (4190001, 4190001, 1)",
            "INSERT INTO tdWorkProcessResourceTimes (WorkProcessResourceTimeID, WorkProcessID, ResourceID, TimeTypeID, TimeValue, TimeUnit, BaseTimeValue, CostTypeID, WagePerTime, WageTimeUnit) VALUES " &
                "(4190001, 4190001, 4190001, 4190102, 30, 's', 30, 4190102, 60, 'h')",
            "INSERT INTO tdWorkProcessCosts (WorkProcessCostID, WorkProcessID, CostTypeID, CostValue) VALUES (4190001, 4190001, 4190103, 12.5)",
            "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit, SalesUnit, Taxation, ProductType, ProductGroup, StockWithDrawalProcedure, RevenueBase, AllowNegative) VALUES " &
                "(4190001, 'P-4190001', 'Regal 41', 'Stk', 'Stk', 1, 8, 'Waren', 1, 6, 1), (4190002, 'P-4190002', 'Brett 41', 'Stk', 'Stk', 1, 1, 'Waren', 1, 1, 1), " &
                "(4190003, 'P-4190003', 'Schraube 41', 'Stk', 'Stk', 1, 1, 'Waren', 1, 1, 1)",
            "INSERT INTO tdProductStockInfo (ProductID, VariantID, DivisionNr, MainWarehouse, ValuationPrice, MeanPurchasePrice) VALUES " &
                "(4190001, 0, 0, 9522, 0, 0), (4190002, 0, 0, 9522, 15.85, 15.85), (4190003, 0, 0, 9522, 0.5, 0.5)",
            "INSERT INTO tdComponents (ComponentID, DescriptionText, ProductID, ComponentUnit, BaseUnit, Status) VALUES (4190001, 'Regal 41', 4190001, 'Stk', 'Stk', 1)",
            "INSERT INTO tdComponentPos (ComponentPosID, ComponentID, ComponentPosTypeID, ReferenceKeyID, PosIndex, Quantity, ComponentPosUnit, BaseUnit) VALUES " &
                "(4190001, 4190001, 2, 4190002, 1, 2, 'Stk', 'Stk'), (4190002, 4190001, 2, 4190003, 2, 12, 'Stk', 'Stk'), (4190003, 4190001, 3, 4190001, 3, 1, 'mal', 'mal')")
    End Sub

    ' The job: the saved sales order makes the production order with its head state, the work
    ' process's times (setup once, piece and press times for 3 pieces) and its fixed cost; the
    ' release books the materials out, the finish costs the order (material 113.10, wages
    ' (600 s + 135 s) at 36.00/h = 7.35, press 90 s at 60.00/h = 1.50, setup 12.50) and books the
    ' product in at these costs.
    <Fact>
    Public Sub SalesOrderMakesTheOrderWithTimesCostsAndStateAndReleaseAndFinishBookAndCostIt()
        ' Uses the same session throughout, so every row below is written and read through one
        ' client.
        Dim oClientInfo = moSession()
        ' The bill must exist before the sales order is saved, because the production order is
        ' made from it during the save.
        mCreateBill(oClientInfo)
        ' Sets up customer 4190001 with a price of 250 per piece. A tax matrix row is added only
        ' when no matching row exists. PPSCreateDirectPO is set to -1 for the session's division,
        ' which is what makes the sales order save create the production order. Each of these rows
        ' is deleted first, so a rerun does not add duplicates.
        mExecute(oClientInfo, "DELETE FROM tdProductCustomerPrices WHERE CustomerID=4190001", "DELETE FROM tdProductCustomers WHERE CustomerID=4190001",
            "DELETE FROM tdCustomers WHERE CustomerID=4190001", "DELETE FROM tdAddresses WHERE AddressID=4190001",
            "DELETE FROM tdGeneralProperties WHERE PropertyName='PPSCreateDirectPO'",
            "INSERT INTO tdTaxMatrix (TaxProduct,TaxBusinessPartner,SalesTax,TaxGroup,TaxGroupThreshold) " &
                "SELECT 1,1,-1,1,1 WHERE NOT EXISTS (SELECT 1 FROM tdTaxMatrix WHERE TaxProduct=1 AND TaxBusinessPartner=1 AND SalesTax=-1)",
            "INSERT INTO tdAddresses (AddressID, Name1, Country, Matchcode) VALUES (4190001, 'Kunde 41', 'DE', 'K41')",
            "INSERT INTO tdCustomers (CustomerID, AddressID, CustomerNumber, CurrencyUnit, Taxation, PaymentConditions) VALUES (4190001, 4190001, 'K-4190001', 'EUR', 1, 9470)",
            "INSERT INTO tdProductCustomers (CustomerID, ProductID, PriceDecimals, CurrUnit) VALUES (4190001, 4190001, 2, 'EUR')",
            "INSERT INTO tdProductCustomerPrices (CustomerID, ProductID, Quantity, Price) VALUES (4190001, 4190001, 1, 250)",
            "INSERT INTO tdGeneralProperties (PropertyName, DivisionNr, PropertyValue) VALUES ('PPSCreateDirectPO', " & oClientInfo.oClientProperties.lDivisionNr & ", '-1')")
        Try
            Dim oOrder = SalesOrderMethods2.goCreateSalesOrder(oClientInfo, 2, "", 4190001)
            oOrder.oMember.Prop("DeliveryDate") = Date.Today
            ' A product position is made new and filled from the shelf; gbSetProduct must succeed,
            ' and its error text becomes the failure message.
            Dim oPos As New SalesOrderPos
            oPos.gbNew(oClientInfo, dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct)
            Assert.True(SalesOrderPosMethods.gbSetProduct(oClientInfo, oOrder, oPos, 4190001, True), oClientInfo.oErrors.sErrText())
            oPos.oMember.Prop("Quantity") = 3D
            oOrder.Positions.bAdd(oPos, -1)
            ' Recalculates the order from its position before the save. A save result above 0
            ' means the order was stored; otherwise the order's Message property explains why.
            SalesOrderMethods.gbRecalcOrder(oClientInfo, oOrder)
            Assert.True(SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, True) > 0, oOrder.oMember.sProp("Message", ""))

            ' MAX picks this run's production order, because orders that earlier runs made for
            ' component 4190001 are not deleted by these tests.
            Dim lOrderID = DataMethods.glGetDBValue(oClientInfo, "MAX(ProductionOrderID)", "tdProductionOrders", "ComponentID=4190001")
            ' The work process position is the one with ComponentPosTypeID 3. The bill has exactly
            ' one such row.
            Dim lWPPosID = DataMethods.glGetDBValue(oClientInfo, "ProductionOrderPosID", "tdProductionOrderPositions", "ProductionOrderID=" & lOrderID & " AND ComponentPosTypeID=3")
            Dim sTimes = "tdProductionOrderPositionTimes", sPos = "ProductionOrderPosID=" & lWPPosID
            ' The setup time is taken once whatever the quantity: 10 min gives 600 s.
            Assert.Equal(600D, DataMethods.gcGetDBValue(oClientInfo, "BaseTimeValue", sTimes, sPos & " AND TimeTypeID=4190101"))
            ' The piece time scales with the quantity: 45 s × 3 = 135 s. IsResourceTime=0 keeps
            ' out the press row, which shares time type 4190102.
            Assert.Equal(135D, DataMethods.gcGetDBValue(oClientInfo, "BaseTimeValue", sTimes, sPos & " AND TimeTypeID=4190102 AND IsResourceTime=0"))
            ' The press time also scales per piece: 30 s × 3 = 90 s.
            Assert.Equal(90D, DataMethods.gcGetDBValue(oClientInfo, "BaseTimeValue", sTimes, sPos & " AND IsResourceTime=-1"))
            ' The fixed setup cost of 12.50 is counted once for the order, not 3 times.
            Assert.Equal(12.5D, DataMethods.gcGetDBValue(oClientInfo, "SUM(CostValue)", "tdProductionOrderPositionCosts", sPos))
            ' The head starts in the seeded state Angelegt 9381 with the full quantity of 3.
            Assert.Equal(3D, DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdProductionOrderStates", "ProductionOrderID=" & lOrderID & " AND StateID=9381"))

            ' cCalcPrice is filled by the state call. After the finish it holds the costed total
            ' checked below.
            Dim cCalcPrice As Decimal = 0
            ' Releases all 3 pieces to 26600002. The material state 4190112 follows it and books
            ' the materials out.
            Dim sResult = Functions.gsSetProductionOrderState(oClientInfo, lOrderID, 26600002, 3D, cCalcPrice, True)
            Assert.True(sResult = "OK", sResult)
            ' The release and the finish both book into the stock session whose ID is stored on
            ' the order. The finish assertions reuse this ID, read after the release.
            Dim lSessionID = DataMethods.glGetDBValue(oClientInfo, "StockSessionID", "tdProductionOrders", "ProductionOrderID=" & lOrderID)
            Dim sMoves = "SessionID=" & lSessionID & " AND MovementType="
            ' The boards: 2 per shelf × 3 shelves = 6.
            Assert.Equal(6D, DataMethods.gcGetDBValue(oClientInfo, "SUM(Quantity)", "tdStockSessionPos", sMoves & "18 AND ProductID=4190002"))
            ' The screws: 12 per shelf × 3 shelves = 36.
            Assert.Equal(36D, DataMethods.gcGetDBValue(oClientInfo, "SUM(Quantity)", "tdStockSessionPos", sMoves & "18 AND ProductID=4190003"))

            ' Finishes all 3 pieces in 4190104, which costs the order and books the shelves in.
            sResult = Functions.gsSetProductionOrderState(oClientInfo, lOrderID, 4190104, 3D, cCalcPrice, True)
            Assert.True(sResult = "OK", sResult)
            ' The materials cost 6 × 15.85 = 95.10 plus 36 × 0.50 = 18.00, giving 113.10. Adding
            ' 7.35 wages, 1.50 press time and 12.50 setup gives 134.45 for the whole order.
            Assert.Equal(134.45D, cCalcPrice)
            Assert.Equal(134.45D, DataMethods.gcGetDBValue(oClientInfo, "CalcPrice", "tdProductionOrderStates", "ProductionOrderID=" & lOrderID & " AND StateID=4190104"))
            Assert.Equal(3D, DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdStockSessionPos", sMoves & "19 AND ProductID=4190001"))
            ' The booking price is per piece: 134.45 / 3 = 44.81666…, stored as 44.8167.
            Assert.Equal(44.8167D, DataMethods.gcGetDBValue(oClientInfo, "Price", "tdStockSessionPos", sMoves & "19 AND ProductID=4190001"))
        Finally
            ' Removes the test states and the property even when an assertion failed. The bill
            ' rows stay until the next mCreateBill.
            mExecute(oClientInfo, "DELETE FROM tdProductionStates WHERE " & sStates, "DELETE FROM tdGeneralProperties WHERE PropertyName='PPSCreateDirectPO'")
        End Try
    End Sub

    ' A finalized order is left as it is: no state is set on it any more.
    <Fact>
    Public Sub FinalizedOrderTakesNoFurtherState()
        Dim oClientInfo = moSession()
        ' Creates an order of 2 for the seeded component 9381 and finalizes it before any state is
        ' set.
        Dim lOrderID = Functions.glCreateProductionOrder(oClientInfo, 0, 9381, 2D)
        Assert.True(Functions.gbFinalizeProductionOrder(oClientInfo, lOrderID))
        Dim cCalcPrice As Decimal = 0
        ' The call still returns "OK", so only the missing state row shows that the order was left
        ' unchanged.
        Assert.Equal("OK", Functions.gsSetProductionOrderState(oClientInfo, lOrderID, 26600002, 2D, cCalcPrice, True))
        Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdProductionOrderStates", "ProductionOrderID=" & lOrderID & " AND StateID=26600002"))
    End Sub

    ' The head of an order made without states is released from its first state on: the walk
    ' back over its states ends at the state it goes on from.
    <Fact>
    Public Sub OrderWithoutStatesIsReleasedAndTheWalkBackEnds()
        Dim oClientInfo = moSession()
        ' A component with no product and no bill positions, recreated on each run.
        mExecute(oClientInfo, "DELETE FROM tdComponents WHERE ComponentID=4190002",
            "INSERT INTO tdComponents (ComponentID, DescriptionText, ComponentUnit, BaseUnit) VALUES (4190002, 'Leer 41', 'Stk', 'Stk')")
        ' These extra arguments create the order without any state rows, as the count below
        ' confirms.
        Dim lOrderID = Functions.glCreateProductionOrder(oClientInfo, 0, 4190002, 2D, 0, 0, True)
        Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdProductionOrderStates", "ProductionOrderID=" & lOrderID))
        ' Running the release on a task with a 60-second Wait turns a walk back that never ends
        ' into a failed assertion instead of a hung test run.
        Dim oRelease = Task.Run(Function()
                                    Dim cCalcPrice As Decimal = 0
                                    Return Functions.gsSetProductionOrderState(oClientInfo, lOrderID, 26600002, 2D, cCalcPrice, False)
                                End Function)
        Assert.True(oRelease.Wait(60000))
        Assert.Equal("OK", oRelease.Result)
        ' The release records a Freigegeben state with the order's 2 pieces, even though the order
        ' had no earlier state.
        Assert.Equal(2D, DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdProductionOrderStates", "ProductionOrderID=" & lOrderID & " AND StateID=26600002"))
    End Sub

    ' Positions, times, costs and a confirmed time made from the bill report success; a position
    ' costed before its next state has a quantity gets a share of 0 instead of failing.
    <Fact>
    Public Sub PositionsTimesAndCostsReportSuccessAndCostNothingWithoutANextStateQuantity()
        Dim oClientInfo = moSession()
        mCreateBill(oClientInfo)
        ' Creates an order of 3 shelves. The positions, times and costs are then created by direct
        ' calls, each checked through its Boolean result.
        Dim lOrderID = Functions.glCreateProductionOrder(oClientInfo, 0, 4190001, 3D, 0, 0, True)
        Assert.True(Functions.gbCreateProductionPos(oClientInfo, 4190001, lOrderID, 0, 3D))
        ' MAX takes the newest work process position of this order.
        Dim lPosID = DataMethods.glGetDBValue(oClientInfo, "MAX(ProductionOrderPosID)", "tdProductionOrderPositions", "ProductionOrderID=" & lOrderID & " AND ComponentPosTypeID=3")
        Assert.True(Functions.gbCreateProductionOrderPositionTimes(oClientInfo, 4190003, lPosID, 3D))
        Assert.True(Functions.gbCreateProductionOrderPositionCosts(oClientInfo, 4190003, lPosID, 3D))
        ' The position's first state row is the start state. The costing and the confirmation
        ' below both refer to it.
        Dim lStartID = DataMethods.glGetDBValue(oClientInfo, "ProductionOrderPositionStateID", "tdProductionOrderPositionStates", "ProductionOrderPosID=" & lPosID)
        ' Without any quantity in a next state, the share of cost for 4190124 comes out as 0
        ' instead of the call failing.
        Assert.Equal(0D, Functions.gcGetProductionOrderCosts(oClientInfo, lOrderID, lPosID, 4190124, lStartID, 3D))
        ' With -1 as the fallback value, a missing sum can't pass as the expected 0.
        Assert.Equal(0D, DataMethods.gcGetDBValue(oClientInfo, "SUM(CostValue)", "tdProductionOrderPositionStateCosts", "ProductionOrderPosStateID=" & lStartID, -1D))
        Dim oXml As New dorrador.Sys.Xml.XmlDocument, lTimeID = DataMethods.glGetDBValue(oClientInfo, "MAX(OrderPosTimeID)", "tdProductionOrderPositionTimes", "ProductionOrderPosID=" & lPosID)
        ' Reports 2 minutes actually spent for 3 pieces. The ID holds "0;" followed by the
        ' position time's ID.
        oXml.loadXML("<Items><Item><ID>0;" & lTimeID & "</ID><TimeActual>2</TimeActual><Quantity>3</Quantity><TimeUnits>min</TimeUnits></Item></Items>")
        Assert.True(Functions.gbSetWorkProcessConfirms(oClientInfo, lStartID, oXml))
        ' The reported time is stored in seconds: 2 × 60 (the factor of 'min') = 120.
        Assert.Equal(120D, DataMethods.gcGetDBValue(oClientInfo, "TimeValue", "tdProductionOrderPositionStateTimes", "PosTimeID=" & lTimeID))
        ' Drops the test states again.
        mExecute(oClientInfo, "DELETE FROM tdProductionStates WHERE " & sStates)
    End Sub

    ' 052's copy of a work process takes its times (the base time reckoned from value and unit),
    ' resource times and resource costs.
    <Fact>
    Public Sub CopiedWorkProcessTakesItsTimesAndResourceTimesAndCosts()
        Dim oClientInfo = moSession()
        mCreateBill(oClientInfo)
        ' Adds a resource cost of 2 so that the copy has one to take; it is deleted again at the
        ' end.
        mExecute(oClientInfo, "INSERT INTO tdWorkProcessResourceCosts (WorkProcessResourceCostID, WorkProcessID, ResourceID, CostTypeID, CostValue) VALUES (4190001, 4190001, 4190001, 4190102, 2)")
        Dim lCopy = dorrador.BusinessTasks.Manufacturing.Workprocesses.Functions.mlCopyWorkprocess(oClientInfo, 4190001, "Montage Kopie", False)
        ' A copy ID of 0 or less means the copy failed; the error text is then shown.
        Assert.True(lCopy > 0, oClientInfo.oErrors.sErrText())
        ' The copied setup time keeps the unit 'min', and its base value is worked out again as 10
        ' × 60 = 600.
        Assert.Equal(600D, DataMethods.gcGetDBValue(oClientInfo, "BaseTimeValue", "tdWorkProcessTimes", "WorkProcessID=" & lCopy & " AND TimeUnit='min'"))
        ' The copied press time keeps its 30 s.
        Assert.Equal(30D, DataMethods.gcGetDBValue(oClientInfo, "BaseTimeValue", "tdWorkProcessResourceTimes", "WorkProcessID=" & lCopy & " AND ResourceID=4190001"))
        Assert.Equal(2D, DataMethods.gcGetDBValue(oClientInfo, "CostValue", "tdWorkProcessResourceCosts", "WorkProcessID=" & lCopy & " AND ResourceID=4190001"))
        ' Deletes the copy from each work process table, including external production rows, so
        ' copies do not pile up over runs.
        For Each sTable In {"tdWorkProcessTimes", "tdWorkProcessResourceTimes", "tdWorkProcessResourceCosts", "tdWorkProcessResources", "tdWorkProcessCosts", "tdWorkProcessExternalProduction", "tdWorkProcesses"}
            DataMethods2.glDBDelete(oClientInfo, sTable, "WorkProcessID=" & lCopy)
        Next
        ' Removes the extra resource cost from the original work process along with the test
        ' states.
        mExecute(oClientInfo, "DELETE FROM tdWorkProcessResourceCosts WHERE WorkProcessID=4190001", "DELETE FROM tdProductionStates WHERE " & sStates)
    End Sub

End Class
