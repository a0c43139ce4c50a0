Imports System.IO
Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.BusinessTasks.Manufacturing.ProductionOrders

' 038 Manufacturing.ProductionOrders on the database that db/setup.sh prepares (its section in
' db/schema.sql), from the session a successful login leaves: a production order made from the
' bill of materials of component 9381 (3 pieces of material 9382 each).
Public Class ProductionOrdersTests

    ''' <summary>
    ''' The same client as ProductionOrderWorkProcessTests, whose sessions take their application
    ''' path from gsAppPath.
    ''' </summary>
    Private Const sClientID As String = "wf00000000-0000-0000-0000-000000000001"

    ' The application path of the web start (web/), whose table definitions the order and position
    ' saves read.
    Friend Shared Function gsAppPath() As String
        ' Walks four directories up from the test binaries' directory, so the result depends on
        ' the build output staying at that depth.
        Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "web"))
    End Function

    ''' <summary>
    ''' Orders 10 pieces of the seeded component 9381, whose bill needs 3 pieces of material per
    ''' piece.
    ''' </summary>
    <Fact>
    Public Sub OrderIsCreatedFromTheBillOfMaterialsWithThePositionStartStates()
        Dim oClientInfo = goSession(sClientID)
        oClientInfo.sAppPath = gsAppPath()

        Dim lOrderID = Functions.glCreateProductionOrder(oClientInfo, 0, 9381, 10D)
        ' A non-positive ID means creation failed; the error text is then shown.
        Assert.True(lOrderID > 0, oClientInfo.oErrors.sErrText())
        ' The order takes its unit from the component.
        Assert.Equal("Stk", DataMethods.gsGetDBValue(oClientInfo, "ComponentUnit", "tdProductionOrders", "ProductionOrderID=" & lOrderID))
        ' The material position starts with 3 per piece, the head with the order's quantity.
        Dim lPosID = DataMethods.glGetDBValue(oClientInfo, "ProductionOrderPosID", "tdProductionOrderPositions", "ProductionOrderID=" & lOrderID)
        ' The material position's overall quantity is 10 × 3 = 30.
        Assert.Equal(30D, Functions.gcGetProductionOrderOverallStateQuantity(oClientInfo, lOrderID, lPosID))
        ' The position's start state row is read without any further filter, since the order has a
        ' single position.
        Assert.Equal(9382, DataMethods.glGetDBValue(oClientInfo, "StateID", "tdProductionOrderPositionStates", "ProductionOrderPosID=" & lPosID))
        Assert.Equal(10D, Functions.gcGetProductionOrderOverallStateQuantity(oClientInfo, lOrderID))
    End Sub

    <Fact>
    Public Sub StateDeleteIsRefusedWhileAPositionUsesIt()
        Dim oClientInfo = goSession(sClientID)
        ' Removes leftovers of an earlier run, so the inserts below don't collide with them.
        DataMethods2.glDBDelete(oClientInfo, "tdProductionStates", "StateID=9383")
        DataMethods2.glDBDelete(oClientInfo, "tdProductionOrderPositionStates", "ProductionOrderPositionStateID=938301")
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductionStates (StateID, StateDesc, StateIndex, PosTypeID, IsPosState) VALUES (9383, 'Geprüft', 2, 2, -1)")
        ' A position state row (for position 0) that uses state 9383, which makes the state count
        ' as in use.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductionOrderPositionStates (ProductionOrderPositionStateID, ProductionOrderPosID, StateID, Quantity) VALUES (938301, 0, 9383, 1)")
        Dim oEvents As New ProductionStateEvents, bError As Boolean, sMsg As String = ""

        ' The OnAfter delete handler refuses while a position state uses 9383: bError is set and
        ' the state row stays.
        oEvents.OnAfter(oClientInfo, "ProductionStates", "Delete", "9383", bError, sMsg)
        Assert.True(bError)
        Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdProductionStates", "StateID=9383"))

        ' Removes the only row that uses the state.
        DataMethods2.glDBDelete(oClientInfo, "tdProductionOrderPositionStates", "ProductionOrderPositionStateID=938301")
        ' bError is reset, so the second result cannot be the first call's leftover.
        bError = False
        oEvents.OnAfter(oClientInfo, "ProductionStates", "Delete", "9383", bError, sMsg)
        Assert.False(bError)
        ' This time the handler itself removes the state, as the count of 0 shows.
        Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdProductionStates", "StateID=9383"))
    End Sub

    <Fact>
    Public Sub SalesOrderPositionOfAManufacturedProductGetsItsProductionOrder()
        Dim oClientInfo = goSession(sClientID)
        oClientInfo.sAppPath = gsAppPath()
        Dim lDivisionNr = oClientInfo.oClientProperties.lDivisionNr
        ' Deletes an earlier run's order for sales position 938401, so the lookups below find only
        ' this run's order.
        DataMethods2.glDBDelete(oClientInfo, "tdProductionOrders", "SalesOrderPosID=938401")
        ' With PPSCreateDirectPO set to -1 for the division, the save handler creates production
        ' orders; the Finally block removes the property.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdGeneralProperties (PropertyName, DivisionNr, PropertyValue) VALUES ('PPSCreateDirectPO', " & lDivisionNr & ", '-1')")
        Try
            ' The sales order and position are only built in memory, never saved. The position
            ' gets its ID, product 9384 of product type 8 and a base quantity of 4.
            Dim oOrder As New dorrador.BusinessTasks.Sales.Orders.SalesOrder, oPos As New dorrador.BusinessTasks.Sales.Orders.SalesOrderPos
            oOrder.oMember.Prop("OrderType") = 9381
            oPos.oMember.Prop("OrderPosID") = 938401
            oPos.oMember.Prop("ProductID") = 9384
            oPos.oMember.Prop("ProductType") = 8
            oPos.oMember.Prop("BaseQuantity") = 4D
            oOrder.Positions.bAdd(oPos)
            Dim bError As Boolean, sMsg As String = ""

            ' Calls the after-save handler of SalesOrder directly with the in-memory order.
            Call New ProductionOrderEvents().OnAfter(oClientInfo, "SalesOrder", "Save", "1", oOrder, bError, sMsg)

            Assert.False(bError, sMsg)
            Dim lOrderID = DataMethods.glGetDBValue(oClientInfo, "ProductionOrderID", "tdProductionOrders", "SalesOrderPosID=938401")
            Assert.True(lOrderID > 0)
            ' The handler writes the new order's ID back into the in-memory position and into the
            ' tdSalesOrderPos row.
            Assert.Equal(lOrderID, CInt(oPos.oMember.lProp("ProductionOrderID")))
            Assert.Equal(lOrderID, DataMethods.glGetDBValue(oClientInfo, "ProductionOrderID", "tdSalesOrderPos", "OrderPosID=938401"))
            Dim lPosID = DataMethods.glGetDBValue(oClientInfo, "ProductionOrderPosID", "tdProductionOrderPositions", "ProductionOrderID=" & lOrderID)
            ' The production order's position carries 8 as its overall quantity.
            Assert.Equal(8D, Functions.gcGetProductionOrderOverallStateQuantity(oClientInfo, lOrderID, lPosID))
        Finally
            DataMethods2.glDBDelete(oClientInfo, "tdGeneralProperties", "PropertyName='PPSCreateDirectPO'")
        End Try
    End Sub

    <Fact>
    Public Sub ConfirmationOfAPositionTakesItsQuantityFromTheStartState()
        Dim oClientInfo = goSession(sClientID)
        oClientInfo.sAppPath = gsAppPath()
        Dim lOrderID = Functions.glCreateProductionOrder(oClientInfo, 0, 9381, 10D)
        Dim lPosID = DataMethods.glGetDBValue(oClientInfo, "ProductionOrderPosID", "tdProductionOrderPositions", "ProductionOrderID=" & lOrderID)
        ' The start state is the position's only state row right after creation.
        Dim lStartID = DataMethods.glGetDBValue(oClientInfo, "ProductionOrderPositionStateID", "tdProductionOrderPositionStates", "ProductionOrderPosID=" & lPosID)

        ' 12 of the 30 pieces of material are reported.
        Dim lConfirmID = Functions.glSetProductionOrderPosState(oClientInfo, lOrderID, lPosID, 9385, 12D, 0D, lStartID)

        Assert.True(lConfirmID > 0, oClientInfo.oErrors.sErrText())
        ' The 12 reported pieces are now open in the reported state 9385.
        Assert.Equal(12D, Functions.gcGetProductionOrderOpenStateQuantity(oClientInfo, lOrderID, lPosID))
        ' The start state keeps 30 − 12 = 18 open.
        Assert.Equal(18D, Functions.gcGetOpenSingleStateQuantity(oClientInfo, lStartID, True))
        ' The overall quantity stays 30: reporting moves pieces between states instead of adding
        ' to them.
        Assert.Equal(30D, Functions.gcGetProductionOrderOverallStateQuantity(oClientInfo, lOrderID, lPosID))
    End Sub

    <Fact>
    Public Sub PlanCostsOfTheOrderAreRebuiltFromTheMaterialCostTypes()
        Dim oClientInfo = goSession(sClientID)
        oClientInfo.sAppPath = gsAppPath()
        ' Creates an order of 10 pieces of 9381.
        Dim lOrderID = Functions.glCreateProductionOrder(oClientInfo, 0, 9381, 10D)

        ' A second run replaces the first one's records instead of adding to them.
        Assert.True(FunctionsCosts.gbSetPlanCostOrder(oClientInfo, lOrderID, 10D))
        ' If the second run added rows instead of replacing them, the count below would be 2.
        Assert.True(FunctionsCosts.gbSetPlanCostOrder(oClientInfo, lOrderID, 10D))

        ' Selects the plan record (RecordTypeID 1) for cost type 9381 at order level, where the
        ' position state is 0.
        Dim sWhere = "ProductionOrderID=" & lOrderID & " AND RecordTypeID=1 AND CostTypeID=9381 AND ProductionOrderPosStateID=0"
        Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdProductionOrderCosts", "ProductionOrderID=" & lOrderID))
        ' The planned quantity is 10 pieces × 3 material = 30.
        Assert.Equal(30D, DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdProductionOrderCosts", sWhere))
        Assert.Equal(2.5D, DataMethods.gcGetDBValue(oClientInfo, "CostValue", "tdProductionOrderCosts", sWhere))
    End Sub

    ' A finalized order ends on the finalize date it is given, as its positions and allocations do.
    <Fact>
    Public Sub FinalizedOrderEndsOnTheFinalizeDate()
        Dim oClientInfo = goSession(sClientID)
        oClientInfo.sAppPath = gsAppPath()
        Dim lOrderID = Functions.glCreateProductionOrder(oClientInfo, 0, 9381, 2D)
        Try
            Dim dtFinalize As New Date(2037, 5, 20, 10, 0, 0)
            ' The finalize call takes the date explicitly; the order's EndDate must equal it
            ' exactly.
            Assert.True(Functions.gbFinalizeProductionOrder(oClientInfo, lOrderID, dtFinalize))
            Assert.Equal(dtFinalize, DataMethods.gdtGetDBValue(oClientInfo, "EndDate", "tdProductionOrders", "ProductionOrderID=" & lOrderID))
        Finally
            ' Deletes the order whether or not the assertions passed.
            Functions.gbDeleteProductionOrder(oClientInfo, lOrderID)
        End Try
    End Sub

    ' Deleting one of two orders that produced a proposal in the same state leaves the proposal to
    ' the other order.
    <Fact>
    Public Sub DeletedOrderLeavesTheProposalThatAnotherOrderProducedInTheSameState()
        Dim oClientInfo = goSession(sClientID)
        oClientInfo.sAppPath = gsAppPath()
        Dim lOrderID = Functions.glCreateProductionOrder(oClientInfo, 0, 9381, 2D)
        Dim lOtherID = Functions.glCreateProductionOrder(oClientInfo, 0, 9381, 2D)
        Try
            ' Adds a state flagged Produced and a proposal of 4 pieces of material 9382. It then
            ' adds two state rows of 2 pieces each, one referencing each order.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductionStates (StateID, StateDesc, StateIndex, IsOrderState, Produced) VALUES (938601, 'Produziert', 5, -1, -1)")
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductionProposals (ProposalID, ProductID, Quantity) VALUES (938601, 9382, 4)")
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductionProposalStates (ProposalID, StateID, Quantity, ReferenceID) VALUES " &
                "(938601, 938601, 2, " & lOrderID & "), (938601, 938601, 2, " & lOtherID & ")")

            Assert.True(Functions.gbDeleteProductionOrder(oClientInfo, lOrderID))
            ' Both the proposal and the other order's state row survive the delete.
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdProductionProposals", "ProposalID=938601"))
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdProductionProposalStates", "ProposalID=938601"))
        Finally
            ' Deletes the second order and every row of the test proposal and state.
            Functions.gbDeleteProductionOrder(oClientInfo, lOtherID)
            DataMethods2.glDBDelete(oClientInfo, "tdProductionProposalStates", "ProposalID=938601")
            DataMethods2.glDBDelete(oClientInfo, "tdProductionProposals", "ProposalID=938601")
            DataMethods2.glDBDelete(oClientInfo, "tdProductionStates", "StateID=938601")
        End Try
    End Sub

    ' Without a quantity the positions of the sub-orders take theirs from their states too: of the
    ' 6 pieces of material of 3 assemblies (2 sub-assemblies of 1 piece each), 4 are confirmed.
    <Fact>
    Public Sub PositionsOfSubOrdersWithoutAQuantityTakeTheirStateQuantity()
        Dim oClientInfo = goSession(sClientID)
        oClientInfo.sAppPath = gsAppPath()
        ' The same cleanup statements run before setup, to clear an earlier run, and again in
        ' Finally.
        Dim asClean = {"DELETE FROM tdComponentPos WHERE ComponentID IN (938602, 938603)", "DELETE FROM tdComponents WHERE ComponentID IN (938602, 938603)",
            "DELETE FROM tdProducts WHERE ProductID IN (938602, 938603)"}
        ' Assembly 938602 holds 2 of the fixed sub-assembly 938603, which holds 1 piece of
        ' material 9382. An order of 3 therefore makes a sub-order with 6 pieces of material.
        For Each sSql In asClean.Concat({
            "INSERT INTO tdProducts (ProductID, ProductNumber, BaseUnit) VALUES (938602, 'P-938602', 'Stk'), (938603, 'P-938603', 'Stk')",
            "INSERT INTO tdComponents (ComponentID, DescriptionText, ProductID, ComponentUnit, BaseUnit) VALUES (938602, 'Baugruppe 86', 938602, 'Stk', 'Stk'), (938603, 'Unterbaugruppe 86', 938603, 'Stk', 'Stk')",
            "INSERT INTO tdComponentPos (ComponentPosID, ComponentID, ComponentPosTypeID, ReferenceKeyID, PosIndex, Quantity, ComponentPosUnit, BaseUnit, ReferenceIsFixed) VALUES " &
                "(938602, 938602, 1, 938603, 1, 2, 'Stk', 'Stk', -1), (938603, 938603, 2, 9382, 1, 1, 'Stk', 'Stk', 0)"})
            DataMethods2.glDBExecute(oClientInfo, sSql)
        Next
        Dim lOrderID = Functions.glCreateProductionOrder(oClientInfo, 0, 938602, 3D)
        Try
            ' The sub-order is found through the main order's ID stored on it.
            Dim lSubID = DataMethods.glGetDBValue(oClientInfo, "ProductionOrderID", "tdProductionOrders", "MainProductionOrderID=" & lOrderID)
            Dim lPosID = DataMethods.glGetDBValue(oClientInfo, "ProductionOrderPosID", "tdProductionOrderPositions", "ProductionOrderID=" & lSubID)
            Dim lStartID = DataMethods.glGetDBValue(oClientInfo, "ProductionOrderPositionStateID", "tdProductionOrderPositionStates", "ProductionOrderPosID=" & lPosID)
            ' Reports 4 of the 6 pieces in state 9385.
            Assert.True(Functions.glSetProductionOrderPosState(oClientInfo, lSubID, lPosID, 9385, 4D, 0D, lStartID) > 0, oClientInfo.oErrors.sErrText())

            ' Lists the main order's material positions. The sub-order's position is the one
            ' returned, with CalcQuantity 4 taken from its state.
            Dim rs = Functions.grsProductionOrderPositions(oClientInfo, lOrderID, dorrador.BusinessTasks.Manufacturing.Components.PublicEnums.wfEnumComponentPosTypes.wfComponentPosMaterial, True)
            rs.MoveFirst()
            Assert.False(rs.EOF)
            Assert.Equal(lPosID, rs.Fields("ProductionOrderPosID").lValue)
            Assert.Equal(4D, rs.Fields("CalcQuantity").cValue)
        Finally
            ' Deletes the main order; the bill rows are removed by the cleanup loop that follows.
            Functions.gbDeleteProductionOrder(oClientInfo, lOrderID, True, "")
            For Each sSql In asClean
                DataMethods2.glDBExecute(oClientInfo, sSql)
            Next
        End Try
    End Sub


    ' Deleting a position with its structure also removes the planning and work-plan rows of the
    ' position below it.
    <Fact>
    Public Sub PositionDeletedWithItsStructureTakesTheRowsOfItsChildren()
        Dim oClientInfo = goSession(sClientID)
        oClientInfo.sAppPath = gsAppPath()
        Dim lOrderID = Functions.glCreateProductionOrder(oClientInfo, 0, 9381, 1D)
        Dim lPosID = DataMethods.glGetDBValue(oClientInfo, "ProductionOrderPosID", "tdProductionOrderPositions", "ProductionOrderID=" & lOrderID)
        Try
            ' Adds a child position 938701 under the order's position. A planning row is linked to
            ' it through OrderPosID, and a work plan row through ProductionOrderPosID.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductionOrderPositions (ProductionOrderPosID, ProductionOrderID, ParentID, PosIndex) VALUES (938701, " & lOrderID & ", " & lPosID & ", 1)")
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductPlanning (PlanningID, OrderPosID, PlanningType, MainPosID) VALUES (938701, 938701, 2, " & lOrderID & ")")
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWorkPlanPositions (WorkPlanPosID, ProductionOrderPosID) VALUES (938701, 938701)")

            Assert.True(Functions.gbDeleteProductionOrderPos(oClientInfo, lOrderID, lPosID, dorrador.BusinessTasks.Manufacturing.Components.PublicEnums.wfEnumComponentDeleteTypes.wfWithStructure))
            ' Both the parent and the child position are gone.
            Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdProductionOrderPositions", "ProductionOrderPosID IN (938701, " & lPosID & ")"))
            ' The child's planning row is gone.
            Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdProductPlanning", "PlanningID=938701"))
            ' The child's work plan row is gone.
            Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tdWorkPlanPositions", "WorkPlanPosID=938701"))
        Finally
            Functions.gbDeleteProductionOrder(oClientInfo, lOrderID)
            ' Removes the test rows directly in case the delete left any of them.
            DataMethods2.glDBDelete(oClientInfo, "tdProductionOrderPositions", "ProductionOrderPosID=938701")
            DataMethods2.glDBDelete(oClientInfo, "tdProductPlanning", "PlanningID=938701")
            DataMethods2.glDBDelete(oClientInfo, "tdWorkPlanPositions", "WorkPlanPosID=938701")
        End Try
    End Sub

    ' A cost type of the material without a quantity rule gets quantity 0, not the 30 of the type before it.
    <Fact>
    Public Sub PlanCostTypeWithoutAQuantityRuleGetsNoQuantity()
        Dim oClientInfo = goSession(sClientID)
        oClientInfo.sAppPath = gsAppPath()
        ' Adds cost type 26600001 with cost value 4 to material 9382. The insert is outside Try,
        ' but Finally removes it again.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductCostTypes (ProductID, CostTypeID, CostValue) VALUES (9382, 26600001, 4)")
        Dim lOrderID = Functions.glCreateProductionOrder(oClientInfo, 0, 9381, 10D)
        Try
            Assert.True(FunctionsCosts.gbSetPlanCostOrder(oClientInfo, lOrderID, 10D))
            ' This row gets quantity 0 and does not inherit the 30 of the cost type before it.
            Assert.Equal(0D, DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdProductionOrderCosts", "ProductionOrderID=" & lOrderID & " AND CostTypeID=26600001"))
        Finally
            Functions.gbDeleteProductionOrder(oClientInfo, lOrderID)
            DataMethods2.glDBDelete(oClientInfo, "tdProductCostTypes", "ProductID=9382 AND CostTypeID=26600001")
        End Try
    End Sub

    ' Saving a date assignment (order type 4) links the position's production order and marks it simulated.
    <Fact>
    Public Sub DateAssignmentLinksThePositionsProductionOrder()
        Dim oClientInfo = goSession(sClientID)
        oClientInfo.sAppPath = gsAppPath()
        Dim lOrderID = Functions.glCreateProductionOrder(oClientInfo, 0, 9381, 1D)
        Try
            Dim oOrder As New dorrador.BusinessTasks.Sales.Orders.SalesOrder, oPos As New dorrador.BusinessTasks.Sales.Orders.SalesOrderPos
            ' Order type 4. The position carries the existing production order's ID, and the
            ' handler links that order to the position.
            oOrder.oMember.Prop("OrderType") = 4
            oPos.oMember.Prop("OrderPosID") = 938902
            oPos.oMember.Prop("ProductionOrderID") = lOrderID
            oOrder.Positions.bAdd(oPos)
            Dim bError As Boolean, sMsg As String = ""
            Call New ProductionOrderEvents().OnAfter(oClientInfo, "SalesOrder", "Save", "1", oOrder, bError, sMsg)
            Assert.Equal(938902, DataMethods.glGetDBValue(oClientInfo, "SalesOrderPosID", "tdProductionOrders", "ProductionOrderID=" & lOrderID))
            ' The handler marks the linked order with -1 in IsDateSimulation.
            Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "IsDateSimulation", "tdProductionOrders", "ProductionOrderID=" & lOrderID))
        Finally
            Functions.gbDeleteProductionOrder(oClientInfo, lOrderID)
        End Try
    End Sub

    ' Saving the serial entry of ident group 5 leaves the position's entry of ident group 3 alone.
    <Fact>
    Public Sub SavedSerialEntryLeavesTheOtherIdentGroupsOfThePosition()
        Dim oClientInfo = goSession(sClientID)
        oClientInfo.sAppPath = gsAppPath()
        ' Two serial entries of the same order and position, in ident groups 3 and 5.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductionOrderPosSerialNumbers (OrderID, OrderPosID, IdentGroup) VALUES (938903, 938903, 3), (938903, 938903, 5)")
        Try
            Dim oSerial As New ProductionOrderPosSerial
            oSerial.gbNew(oClientInfo)
            oSerial.oMember.Prop("VariantID") = 0
            oSerial.oMember.Prop("IdentGroup") = 5
            ' Saves a new entry of ident group 5 for the same order and position.
            Assert.True(oSerial.gbSave(oClientInfo, 938903, 938903), oClientInfo.oErrors.sErrText())
            ' The group 3 row is still there, so the save replaces only rows of its own ident
            ' group.
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdProductionOrderPosSerialNumbers", "OrderID=938903 AND IdentGroup=3"))
        Finally
            DataMethods2.glDBDelete(oClientInfo, "tdProductionOrderPosSerialNumbers", "OrderID=938903")
        End Try
    End Sub

    ' Position A (2 per piece) has the sub-assembly position B (2 per A, own order S). Booking 2 and
    ' then 1 of A in state X passes 4 and then 2 more to S.
    <Fact>
    Public Sub PositionBookedTwicePassesItsChildsShareToTheSubOrder()
        Dim oClientInfo = goSession(sClientID)
        oClientInfo.sAppPath = gsAppPath()
        Dim asClean = {"DELETE FROM tdComponentPos WHERE ComponentID IN (939001, 939002)", "DELETE FROM tdComponents WHERE ComponentID IN (939001, 939002)",
            "DELETE FROM tdProducts WHERE ProductID IN (939001, 939002)", "DELETE FROM tdProductionStates WHERE StateID BETWEEN 939001 AND 939004"}
        ' 939001 is the order state. 939002 (material positions) and 939003 (assembly positions)
        ' follow it. 939004 is the start state of assembly positions and follows the seeded 9381.
        For Each sSql In asClean.Concat({
            "INSERT INTO tdProducts (ProductID, ProductNumber, BaseUnit) VALUES (939001, 'P-939001', 'Stk'), (939002, 'P-939002', 'Stk')",
            "INSERT INTO tdComponents (ComponentID, DescriptionText, ProductID, ComponentUnit, BaseUnit) VALUES (939001, 'Baugruppe 90', 939001, 'Stk', 'Stk'), (939002, 'Unterbaugruppe 90', 939002, 'Stk', 'Stk')",
            "INSERT INTO tdComponentPos (ComponentPosID, ComponentID, ParentID, ComponentPosTypeID, ReferenceKeyID, PosIndex, Quantity, ComponentPosUnit, BaseUnit, ReferenceIsFixed) VALUES " &
                "(939001, 939001, 0, 2, 9382, 1, 2, 'Stk', 'Stk', 0), (939002, 939001, 939001, 1, 939002, 1, 2, 'Stk', 'Stk', -1), (939003, 939002, 0, 2, 9382, 1, 1, 'Stk', 'Stk', 0)",
            "INSERT INTO tdProductionStates (StateID, StateDesc, StateIndex, PosTypeID, ParentStateID, IsOrderState, IsPosState, IsStart) VALUES " &
                "(939001, 'Gerichtet 90', 7, 0, 0, -1, 0, 0), (939002, 'Material gerichtet 90', 7, 2, 939001, 0, -1, 0), (939003, 'Baugruppe gerichtet 90', 7, 1, 939001, 0, -1, 0), (939004, 'Baugruppe angelegt 90', 1, 1, 9381, 0, -1, -1)"})
            DataMethods2.glDBExecute(oClientInfo, sSql)
        Next
        ' Creates an order of 3, which makes sub-order S for component 939002.
        Dim lOrderID = Functions.glCreateProductionOrder(oClientInfo, 0, 939001, 3D)
        Try
            Dim lSubID = DataMethods.glGetDBValue(oClientInfo, "ProductionOrderID", "tdProductionOrders", "MainProductionOrderID=" & lOrderID)
            ' ParentID 0 picks position A, the top position of the main order.
            Dim lPosID = DataMethods.glGetDBValue(oClientInfo, "ProductionOrderPosID", "tdProductionOrderPositions", "ProductionOrderID=" & lOrderID & " AND ParentID=0")
            ' Books A twice, first 2 and then 1, in its state 939002.
            For Each cQuantity In {2D, 1D}
                Dim sResult = Functions.gsSetProductionPosStates(oClientInfo, lPosID, cQuantity, 939002, 0D, lOrderID, True, False, True)
                Assert.True(sResult = "OK", sResult)
            Next
            ' S collects 2 × 2 + 1 × 2 = 6 across its rows in 939001. The second booking adds to
            ' the first instead of replacing it.
            Assert.Equal(6D, DataMethods.gcGetDBValue(oClientInfo, "SUM(Quantity)", "tdProductionOrderStates", "ProductionOrderID=" & lSubID & " AND StateID=939001"))
        Finally
            Functions.gbDeleteProductionOrder(oClientInfo, lOrderID, True, "")
            For Each sSql In asClean
                DataMethods2.glDBExecute(oClientInfo, sSql)
            Next
        End Try
    End Sub

    ' A plan cost of 2.5 pieces is carried over to the actual costs as 2.5 pieces.
    <Fact>
    Public Sub PlanCostIsCarriedOverWithItsFractionalQuantity()
        Dim oClientInfo = goSession(sClientID)
        ' A plan cost row (record type 1) with a quantity of 2.5 for order and position 939101.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductionOrderCosts (ProductionCostID, RecordTypeID, ProductionOrderID, ProductionOrderPosID, CostTypeID, CostValue, Quantity) VALUES (939101, 1, 939101, 939101, 26600001, 4, 2.5)")
        Try
            Assert.True(FunctionsCosts.gbInsertStateCostInformationMaterial(oClientInfo, 939101, 939101, 5, 9382, 1D, 1D, False))
            ' The filter on ProductionOrderPosStateID=1 reads the row that the call wrote, not the
            ' plan row, which was inserted without that column. Its quantity stays 2.5 and is not
            ' rounded to whole pieces.
            Assert.Equal(2.5D, DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdProductionOrderCosts", "ProductionOrderID=939101 AND ProductionOrderPosStateID=1"))
        Finally
            DataMethods2.glDBDelete(oClientInfo, "tdProductionOrderCosts", "ProductionOrderID=939101")
        End Try
    End Sub

    ' A time of 1.5 hours is saved as 5400 seconds.
    <Fact>
    Public Sub PositionTimeOfOneAndAHalfHoursIsSavedIn5400Seconds()
        Dim oClientInfo = goSession(sClientID)
        oClientInfo.sAppPath = gsAppPath()
        ' A time unit with factor 3600 and IsDivide 0, removed again in Finally.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdTimeUnits (UnitName, UnitFactor, IsDivide) VALUES ('Std93', 3600, 0)")
        Try
            Dim oTime As New ProductionOrderPositionTime
            oTime.gbNew(oClientInfo)
            oTime.oMember.Prop("TimeValue") = 1.5D
            oTime.oMember.Prop("TimeUnit") = "Std93"
            ' Saves the time for position 939301; on failure the error text is shown.
            Assert.True(oTime.gbSave(oClientInfo, 939301), oClientInfo.oErrors.sErrText())
            ' With IsDivide 0 the value is multiplied by the factor: 1.5 × 3600 = 5400 seconds.
            Assert.Equal(5400D, DataMethods.gcGetDBValue(oClientInfo, "BaseTimeValue", "tdProductionOrderPositionTimes", "ProductionOrderPosID=939301"))
        Finally
            DataMethods2.glDBDelete(oClientInfo, "tdProductionOrderPositionTimes", "ProductionOrderPosID=939301")
            DataMethods2.glDBDelete(oClientInfo, "tdTimeUnits", "UnitName='Std93'")
        End Try
    End Sub
End Class
