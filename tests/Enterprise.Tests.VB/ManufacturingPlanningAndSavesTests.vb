Imports System.IO
Imports Xunit
Imports dorrador.Sys.Data
Imports PO = dorrador.BusinessTasks.Manufacturing.ProductionOrders
Imports WP = dorrador.BusinessTasks.Manufacturing.Workprocesses
Imports dorrador.BusinessTasks.Manufacturing.WorkCenters

' 038's states that plan (a head state with CreateResourcePlan writes the order's work
' plan, its material state with InsertInPlanning the material's demand row), 052's work process
' saved with its times and costs and copied, 051's work center's resource with its type. No page
' of the repository sets a state or saves these, so they are run directly.
Public Class ManufacturingPlanningAndSavesTests

    ''' <summary>
    ''' Same seeded session as the other test files.
    ''' </summary>
    Private Const sClientID As String = "wf00000000-0000-0000-0000-000000000001"

    Private Shared Function moSession() As ClientInfo
        ' Sets sAppPath on the session that goSession returns, pointing it at the web folder four
        ' directories above the test binaries' directory.
        Dim oClientInfo = goSession(sClientID)
        oClientInfo.sAppPath = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "web"))
        Return oClientInfo
    End Function

    ''' <summary>
    ''' Runs the statements one by one in the given order. Return values are ignored, so a statement
    ''' that affects nothing does not stop the rest.
    ''' </summary>
    Private Shared Sub mExecute(oClientInfo As ClientInfo, ParamArray asSql() As String)
        For Each sSql In asSql
            DataMethods2.glDBExecute(oClientInfo, sSql)
        Next
    End Sub

    ' Bill 49021 (2 pieces of material 49022, work process 49021 with 10 minutes' setup) made into an
    ' order of 3; the planning state 49101 writes the work plan (its state row, start on the booking
    ' date, end 600 s later) and its material state 49102 the demand of 6 pieces.
    <Fact>
    Public Sub StateThatPlansWritesTheWorkPlanAndTheMaterialDemand()
        Dim oClientInfo = moSession()
        ' Order IDs are assigned by glCreateProductionOrder, so clean-up finds them through the
        ' component. It also finds positions through those orders.
        Dim sOrders = "(SELECT ProductionOrderID FROM tdProductionOrders WHERE ComponentID=49021)"
        Dim sPositions = "(SELECT ProductionOrderPosID FROM tdProductionOrderPositions WHERE ProductionOrderID IN " & sOrders & ")"
        ' Children are deleted before parents. Position times, costs and states go before
        ' positions, because sPositions reads tdProductionOrderPositions. Everything tied to
        ' orders goes before tdProductionOrders, which sOrders reads. Deleting a parent first
        ' would empty the subquery and leave its children behind.
        Dim asClean = {"DELETE FROM tdProductionStates WHERE StateID BETWEEN 49101 AND 49103", "DELETE FROM tdProductPlanning WHERE ProductID=49022",
            "DELETE FROM tdWorkPlans WHERE ProductionOrderID IN " & sOrders, "DELETE FROM tdProductionOrderHistoryPositions WHERE ProductionOrderID IN " & sOrders,
            "DELETE FROM tdProductionOrderPositionTimes WHERE ProductionOrderPosID IN " & sPositions,
            "DELETE FROM tdProductionOrderPositionCosts WHERE ProductionOrderPosID IN " & sPositions,
            "DELETE FROM tdProductionOrderPositionStates WHERE ProductionOrderPosID IN " & sPositions,
            "DELETE FROM tdProductionOrderPositions WHERE ProductionOrderID IN " & sOrders, "DELETE FROM tdProductionOrderStates WHERE ProductionOrderID IN " & sOrders,
            "DELETE FROM tdProductionOrders WHERE ComponentID=49021",
            "DELETE FROM tdComponentPos WHERE ComponentID=49021", "DELETE FROM tdComponents WHERE ComponentID=49021",
            "DELETE FROM tdWorkProcessTimes WHERE WorkProcessID=49021", "DELETE FROM tdWorkProcesses WHERE WorkProcessID=49021",
            "DELETE FROM tdComponentTimeTypes WHERE ComponentTimeTypeID=49021",
            "DELETE FROM tdProducts WHERE ProductID IN (49021, 49022)"}
        ' Cleans before seeding so leftovers from an aborted run do not clash with the fixed IDs.
        mExecute(oClientInfo, asClean)
        ' State 49101 is an order state with CreateResourcePlan. Its child 49102 applies to
        ' position type 2 (material) with InsertInPlanning. Its child 49103 applies to type 3
        ' (work process) and does neither. The bill holds 2 of product 49022 and once the work
        ' process, whose only time (600 s) is fixed for the whole order.
        mExecute(oClientInfo,
            "INSERT INTO tdProductionStates (StateID, StateDesc, StateIndex, PosTypeID, ParentStateID, IsOrderState, IsPosState, CreateResourcePlan, InsertInPlanning) VALUES " &
                "(49101, 'Geplant 49', 2, 0, 0, -1, 0, -1, 0), (49102, 'Material geplant 49', 2, 2, 49101, 0, -1, 0, -1), (49103, 'Arbeitsgang geplant 49', 2, 3, 49101, 0, -1, 0, 0)",
            "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit, ProductType) VALUES (49021, 'P-49021', 'Regal 49', 'Stk', 8), (49022, 'P-49022', 'Brett 49', 'Stk', 1)",
            "INSERT INTO tdWorkProcesses (WorkProcessID, WorkProcessNumber, Name1) VALUES (49021, 'AG-49021', 'Montage 49')",
            "INSERT INTO tdComponentTimeTypes (ComponentTimeTypeID, TimeDesc, IsFixedAll, IsTimePerUnit) VALUES (49021, 'Rüstzeit 49', -1, 0)",
            "INSERT INTO tdWorkProcessTimes (WorkProcessTimeID, WorkProcessID, TimeTypeID, TimeValue, TimeUnit, BaseTimeValue) VALUES (49021, 49021, 49021, 600, 's', 600)",
            "INSERT INTO tdComponents (ComponentID, DescriptionText, ProductID, ComponentUnit, BaseUnit, Status) VALUES (49021, 'Regal 49', 49021, 'Stk', 'Stk', 1)",
            "INSERT INTO tdComponentPos (ComponentPosID, ComponentID, ComponentPosTypeID, ReferenceKeyID, PosIndex, Quantity, ComponentPosUnit, BaseUnit) VALUES " &
                "(49021, 49021, 2, 49022, 1, 2, 'Stk', 'Stk'), (49022, 49021, 3, 49021, 2, 1, 'mal', 'mal')")
        ' Try/Finally makes the clean-up run even when an assertion fails.
        Try
            Dim lOrderID = PO.Functions.glCreateProductionOrder(oClientInfo, 0, 49021, 3D)
            Dim cCalcPrice As Decimal = 0
            ' The returned text is passed as the assertion message, so a refusal shows why the
            ' state could not be set.
            Dim sResult = PO.Functions.gsSetProductionOrderState(oClientInfo, lOrderID, 49101, 3D, cCalcPrice, True)
            Assert.True(sResult = "OK", sResult)

            ' tdWorkPlans.StateID holds the ID of the order's state row, not the state 49101, so
            ' that row is looked up first.
            Dim lStateRowID = DataMethods.glGetDBValue(oClientInfo, "ProductionOrderStateID", "tdProductionOrderStates", "ProductionOrderID=" & lOrderID & " AND StateID=49101")
            Dim rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdWorkPlans", "ProductionOrderID=" & lOrderID & " AND StateID=" & lStateRowID)
            Assert.False(rs.EOF)
            Assert.Equal(3D, rs.Fields("Quantity").cValue)
            Dim dtStart As Date = rs.Fields("StartDate").Value
            Assert.Equal(oClientInfo.oClientProperties.dtBookingDate.Date, dtStart.Date)
            ' The setup time is fixed for the whole order, so the order of 3 ends 600 s after its
            ' start and not 3 × 600 = 1800 s.
            Assert.Equal(dtStart.AddSeconds(600), CDate(rs.Fields("EndDate").Value))

            ' tdProductPlanning also keys on the position state row. That row is found by joining
            ' the order's positions to their states for state 49102.
            Dim lPosStateRowID = DataMethods.glGetDBValue(oClientInfo, "ps.ProductionOrderPositionStateID",
                "tdProductionOrderPositionStates ps INNER JOIN tdProductionOrderPositions p ON p.ProductionOrderPosID=ps.ProductionOrderPosID",
                "p.ProductionOrderID=" & lOrderID & " AND ps.StateID=49102")
            ' 2 pieces per unit × 3 units = 6, stored as −6 because it is a demand.
            Assert.Equal(-6D, DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdProductPlanning", "PlanningType=2 AND ProductID=49022 AND MainPosID=" & lOrderID & " AND StateID=" & lPosStateRowID))
        Finally
            mExecute(oClientInfo, asClean)
        End Try
    End Sub

    ' A new work process saved with its time (30 min) and cost (18.00) keeps them under its ID, and
    ' its copy has them.
    <Fact>
    Public Sub WorkProcessSavedWithTimesAndCostsKeepsThemAndItsCopyHasThem()
        Dim oClientInfo = moSession()
        ' IDs are assigned on save, so rows are found by the work process number.
        Dim sMine = "WorkProcessID IN (SELECT WorkProcessID FROM tdWorkProcesses WHERE WorkProcessNumber='AG-49')"
        ' tdWorkProcesses comes last because sMine reads it.
        Dim asTables = {"tdWorkProcessTimes", "tdWorkProcessCosts", "tdWorkProcessExternalProduction", "tdWorkProcesses"}
        For Each sTable In asTables
            DataMethods2.glDBDelete(oClientInfo, sTable, sMine)
        Next
        Dim oWorkProcess As New WP.WorkProcess
        ' gbNew comes before the members are set and the times and costs are added.
        Assert.True(oWorkProcess.gbNew(oClientInfo))
        oWorkProcess.oMember.Prop("WorkProcessNumber") = "AG-49"
        oWorkProcess.oMember.Prop("Name1") = "Schweißen 49"
        Dim oTime As New WP.WorkProcessTime
        oTime.gbNew(oClientInfo)
        oTime.oMember.Prop("TimeTypeID") = 9381
        oTime.oMember.Prop("TimeValue") = 1800
        oTime.oMember.Prop("TimeUnit") = "s"
        oWorkProcess.WorkProcessTimes.bAdd(oTime)
        Dim oCost As New WP.WorkProcessCost
        oCost.gbNew(oClientInfo)
        oCost.oMember.Prop("CostTypeID") = 9381
        oCost.oMember.Prop("CostValue") = 18
        oWorkProcess.WorkProcessCosts.bAdd(oCost)
        Assert.True(oWorkProcess.gbSave(oClientInfo, True), oClientInfo.oErrors.sErrText())

        ' A result above 0 is the copy's new ID. The error text becomes the assertion message
        ' otherwise.
        Dim lCopy = WP.Functions.mlCopyWorkprocess(oClientInfo, oWorkProcess.lWorkprocessID, "Schweißen Kopie", False)
        Assert.True(lCopy > 0, oClientInfo.oErrors.sErrText())
        ' The same checks run for the original and for the copy, so the copy must carry its own
        ' time and cost rows.
        For Each lID In {oWorkProcess.lWorkprocessID, lCopy}
            Assert.Equal(1800D, DataMethods.gcGetDBValue(oClientInfo, "BaseTimeValue", "tdWorkProcessTimes", "WorkProcessID=" & lID))
            Assert.Equal(18D, DataMethods.gcGetDBValue(oClientInfo, "CostValue", "tdWorkProcessCosts", "WorkProcessID=" & lID))
        Next
        For Each sTable In asTables
            DataMethods2.glDBDelete(oClientInfo, sTable, sMine)
        Next
    End Sub

    ' Each new work center's resource has the resource type "Arbeitsplatz" (made once, splitting
    ' allowed).
    <Fact>
    Public Sub WorkCentersResourcesHaveTheirType()
        Dim oClientInfo = moSession()
        ' Resources are reached through their work centers, whose numbers start with AP49-.
        Dim sMine = "ResourceID IN (SELECT ResourceID FROM tdWorkcenters WHERE WorkCenterNumber LIKE 'AP49-%')"
        ' Records whether the type already existed, so that clean-up deletes it only when this
        ' test created it.
        Dim bTypeBefore = DataMethods.gbDBExists(oClientInfo, "ResourceTypeID", "tdResourceTypes", "ResourceTypeDesc='Arbeitsplatz'")
        For Each sNo In {"1", "2"}
            Dim oWorkcenter As New Workcenter
            Assert.True(oWorkcenter.gbNew(oClientInfo))
            oWorkcenter.oMember.Prop("WorkCenterNumber") = "AP49-" & sNo
            oWorkcenter.oMember.Prop("Name1") = "Schweißplatz " & sNo
            Assert.True(oWorkcenter.gbSave(oClientInfo), oClientInfo.oErrors.sErrText())
        Next
        Dim lTypeID = DataMethods.glGetDBValue(oClientInfo, "ResourceTypeID", "tdResourceTypes", "ResourceTypeDesc='Arbeitsplatz'")
        Assert.NotEqual(0, lTypeID)
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "AllowSplitting", "tdResourceTypes", "ResourceTypeID=" & lTypeID))
        ' Both resources point to the one type ID read above, so the second save reused the type
        ' the first created.
        Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdResources", sMine & " AND ResourceTypeID=" & lTypeID))
        ' Resources are deleted before work centers because sMine reads tdWorkcenters.
        DataMethods2.glDBDelete(oClientInfo, "tdResources", sMine)
        DataMethods2.glDBDelete(oClientInfo, "tdWorkcenters", "WorkCenterNumber LIKE 'AP49-%'")
        If Not bTypeBefore Then DataMethods2.glDBDelete(oClientInfo, "tdResourceTypes", "ResourceTypeID=" & lTypeID)
    End Sub

    ' A cost whose value is mistyped ("abc") is refused; saved again with 18 it is inserted.
    <Fact>
    Public Sub WorkProcessCostRefusedOnceIsInsertedWhenSavedAgain()
        Dim oClientInfo = moSession()
        DataMethods2.glDBDelete(oClientInfo, "tdWorkProcessCosts", "WorkProcessID=49041")
        Dim oCost As New WP.WorkProcessCost
        oCost.gbNew(oClientInfo)
        oCost.oMember.Prop("WorkProcessID") = 49041
        oCost.oMember.Prop("CostTypeID") = 9381
        ' A non-numeric value, which makes gbSave return False.
        oCost.oMember.Prop("CostValue") = "abc"
        Assert.False(oCost.gbSave(oClientInfo))
        oCost.oMember.Prop("CostValue") = 18
        Assert.True(oCost.gbSave(oClientInfo), oClientInfo.oErrors.sErrText())
        Assert.Equal(18D, DataMethods.gcGetDBValue(oClientInfo, "CostValue", "tdWorkProcessCosts", "WorkProcessID=49041"))
        DataMethods2.glDBDelete(oClientInfo, "tdWorkProcessCosts", "WorkProcessID=49041")
    End Sub

    ' A work process resource saved with its (no) times and costs reports success.
    <Fact>
    Public Sub WorkProcessResourceSavedWithItsSubsReportsSuccess()
        Dim oClientInfo = moSession()
        DataMethods2.glDBDelete(oClientInfo, "tdWorkProcessResources", "WorkProcessID=49042")
        Dim oRes As New WP.WorkProcessRes
        oRes.oMember.Prop("Quantity") = 2
        Assert.True(oRes.gbSave(oClientInfo, 49042, 49042, True), oClientInfo.oErrors.sErrText())
        Assert.Equal(2D, DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdWorkProcessResources", "WorkProcessID=49042 AND ResourceID=49042"))
        DataMethods2.glDBDelete(oClientInfo, "tdWorkProcessResources", "WorkProcessID=49042")
    End Sub

    ' The external production saved with supplier 9662 and then with product 49043 keeps both.
    <Fact>
    Public Sub ExternalProductionSavedTwiceKeepsTheFirstChange()
        Dim oClientInfo = moSession()
        DataMethods2.glDBDelete(oClientInfo, "tdWorkProcessExternalProduction", "WorkProcessID=49043")
        ' Seeds supplier 9661 and product 0 so gbLoad has a row to read.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWorkProcessExternalProduction (WorkProcessID, ProductID, SupplierID) VALUES (49043, 0, 9661)")
        Dim oExtProd As New WP.WorkProcessExternalProduction
        Assert.True(oExtProd.gbLoad(oClientInfo, 49043))
        oExtProd.oMember.Prop("SupplierID") = 9662
        Assert.True(oExtProd.gbSave(oClientInfo, 49043), oClientInfo.oErrors.sErrText())
        oExtProd.oMember.Prop("ProductID") = 49043
        Assert.True(oExtProd.gbSave(oClientInfo, 49043), oClientInfo.oErrors.sErrText())
        Assert.Equal(9662, DataMethods.glGetDBValue(oClientInfo, "SupplierID", "tdWorkProcessExternalProduction", "WorkProcessID=49043"))
        Assert.Equal(49043, DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdWorkProcessExternalProduction", "WorkProcessID=49043"))
        DataMethods2.glDBDelete(oClientInfo, "tdWorkProcessExternalProduction", "WorkProcessID=49043")
    End Sub

End Class
