' Combines two production orders by reassigning rows from one order to the other, and records and
' undoes production-state changes through history rows. bCombineProductionOrders works
' recursively. A call with position ID 0 moves order-level data and then walks the child
' positions. Each pair of positions recurses into its own children and into any referenced
' sub-orders. gbCreateProductionOrderHistoryPos appends one history row per state change under a
' history ID. gbResetStateHistory later reads those rows newest-first, reverses the stock,
' resource, confirmation and planning effects of each state, and deletes the state rows, the
' history and its header.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Xml
Imports dorrador.BusinessTasks.Sys.SysMains
Imports dorrador.BusinessTasks.Resources

Partial Public Class Functions

#Region "Public ProductionOrder Functions"

#Region "Combine ProductionOrder Functions"

    ''' <summary>
    ''' Despite the parameter names, every update rewrites rows whose key equals the target ID so
    ''' they carry the source ID. The target order's data is therefore absorbed into the source
    ''' order, and the target order is left marked Combined with CombinedOrderID pointing at the
    ''' source. Positions are matched by their rank in PosIndex order under the given parent IDs.
    ''' Example: source 10 and target 20, both with position 0, pair target top-level positions
    ''' 201,202 with source positions 101,102. Returns False after logging if any step throws.
    ''' Nothing here undoes the updates that already ran.
    ''' </summary>
    Private Shared Function bCombineProductionOrders(ByVal oClientInfo As ClientInfo, ByVal lSourceProductionOrderID As Integer, _
                                                     ByVal lSourceProductionOrderPosID As Integer, ByVal lTargetProductionOrderID As Integer, _
                                                     ByVal lTargetProductionOrderPosID As Integer) As Boolean
        ' A failing recursive call returns False, which is turned into an exception below, so the
        ' failure reaches this handler at every recursion level.
        Try
            ' Order-level data is moved only on the whole-order call (position ID 0); the
            ' recursive position calls skip this block.
            If lSourceProductionOrderPosID = 0 Then
                ' Positions of any order that refer to the target order as their sub-order are
                ' redirected to the source order.
                glDBUpdate(oClientInfo, "tdProductionOrderPositions", "ReferenceProductionOrderID=" & lSourceProductionOrderID, _
                           "ReferenceProductionOrderID=" & lTargetProductionOrderID)

                ' Flags all positions still belonging to the target order as combined before their
                ' child data is moved away below.
                glDBUpdate(oClientInfo, "tdProductionOrderPositions", "Combined=-1", "ProductionOrderID=" & lTargetProductionOrderID)

                '.. Workplan to Main Production Order
                glDBUpdate(oClientInfo, "tdWorkplans", "ProductionOrderID=" & lSourceProductionOrderID, _
                           "ProductionOrderID=" & lTargetProductionOrderID)
                '.. update States     update the CombineID
                glDBUpdate(oClientInfo, "tdProductionOrderStates", "ProductionOrderID=" & lSourceProductionOrderID & ",CombinedFromId=" & lTargetProductionOrderID, _
                           "ProductionOrderID=" & lTargetProductionOrderID)

                ' Only type-2 planning rows at order level (OrderPosID=0) are moved here;
                ' position-level planning rows are moved per position inside the loop.
                glDBUpdate(oClientInfo, "tdProductPlanning", "MainPosID=" & lSourceProductionOrderID, _
                           "PlanningType=2 AND OrderPosID=0 AND MainPosID=" & lTargetProductionOrderID)

                ' Marks the target order itself last, recording which order it was merged into.
                glDBUpdate(oClientInfo, "tdProductionOrders", "Combined=-1,CombinedOrderID=" & lSourceProductionOrderID, _
                           "ProductionOrderID=" & lTargetProductionOrderID)
            End If

            ' With position ID 0 this reads the target's top-level positions (ParentID=0);
            ' otherwise it reads the children of the given target position.
            Dim rsTarget As Recordset = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositions", _
                                                          "ProductionOrderID=" & lTargetProductionOrderID & _
                                                          " AND ParentID=" & lTargetProductionOrderPosID, "", "PosIndex")

            ' Both recordsets are sorted by PosIndex so that the nth target row pairs with the nth
            ' source row; the loop advances both cursors together.
            Dim rsSource As Recordset = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositions", _
                                                          "ProductionOrderID=" & lSourceProductionOrderID & _
                                                          " AND ParentID=" & lSourceProductionOrderPosID, "", "PosIndex")

            ' The loop is driven only by the target cursor, so the pairing assumes the source has
            ' at least as many positions at this level.
            Do Until rsTarget.EOF
                ' A target position that points at a sub-order has its sub-order merged into the
                ' source position's sub-order, again as a whole-order call with position ID 0.
                If Not rsTarget.Fields("ReferenceProductionOrderID").lValue = 0 Then
                    'Sub ProductionOrder
                    If Not bCombineProductionOrders(oClientInfo, rsSource.Fields("ReferenceProductionOrderID").lValue, 0, _
                                                    rsTarget.Fields("ReferenceProductionOrderID").lValue, 0) Then _
                     Throw New Exception("Error in Combine Sub ProductionOrder")
                End If

                ' combine the positions
                If Not bCombineProductionOrders(oClientInfo, lSourceProductionOrderID, rsSource.Fields("ProductionOrderPosID").lValue, _
                                                lTargetProductionOrderID, rsTarget.Fields("ProductionOrderPosID").lValue) Then _
                 Throw New Exception("Error in Combine ProductionOrderPosition")

                ' The recursion above handles deeper child positions first; this level then moves
                ' the target position's state rows to the source position, recording the target
                ' position in CombinedFromId.
                glDBUpdate(oClientInfo, "tdProductionOrderPositionStates", _
                           "ProductionOrderPosID=" & rsSource.Fields("ProductionOrderPosID").lValue & _
                           ",CombinedFromId=" & rsTarget.Fields("ProductionOrderPosID").lValue & _
                           ",ProductionOrderID=" & lSourceProductionOrderID, _
                           "ProductionOrderPosID=" & rsTarget.Fields("ProductionOrderPosID").lValue)

                ' Type-2 planning rows for the target position are moved to the source position
                ' and source order together, so both keys stay consistent.
                glDBUpdate(oClientInfo, "tdProductPlanning", "OrderPosID=" & rsSource.Fields("ProductionOrderPosID").lValue & _
                           ",MainPosID=" & lSourceProductionOrderID, _
                           "PlanningType=2 AND OrderPosID=" & rsTarget.Fields("ProductionOrderPosID").lValue & _
                           " AND MainPosID=" & lTargetProductionOrderID)

                ' Workplan positions follow their production order position.
                glDBUpdate(oClientInfo, "tdWorkplanPositions", "ProductionOrderPosID=" & rsSource.Fields("ProductionOrderPosID").lValue, _
                           "ProductionOrderPosID=" & rsTarget.Fields("ProductionOrderPosID").lValue)

                ' The join supplies IsFixedAll from the time type, which decides whether each time
                ' row is moved or dropped.
                Dim rsPositionTimes As Recordset = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositionTimes popt INNER JOIN tdComponentTimeTypes ctt ON popt.TimeTypeID = ctt.ComponentTimeTypeID", _
                                                                     "popt.ProductionOrderPosID=" & rsTarget.Fields("ProductionOrderPosID").lValue)

                Do Until rsPositionTimes.EOF
                    ' Time rows whose type is not fixed are reassigned one by one by their own ID.
                    If Not rsPositionTimes.Fields("IsFixedAll").bValue Then
                        glDBUpdate(oClientInfo, "tdProductionOrderPositionTimes", "ProductionOrderPosID=" & rsSource.Fields("ProductionOrderPosID").lValue, _
                                   "OrderPosTimeID=" & rsPositionTimes.Fields("OrderPosTimeID").lValue)
                    Else
                        ' Time rows of a fixed type are deleted rather than merged into the source
                        ' position.
                        glDBDelete(oClientInfo, "tdProductionOrderPositionTimes", "OrderPosTimeID=" & rsPositionTimes.Fields("OrderPosTimeID").lValue)
                    End If

                    rsPositionTimes.MoveNext()
                Loop

                ' The same recordset variable is reused for the cost rows; the join supplies
                ' IsFixedAll from the cost type.
                rsPositionTimes = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositionCosts popc INNER JOIN tdCostTypes ct ON popc.CostTypeID = ct.CostTypeID", _
                                                    "popc.ProductionOrderPosID=" & rsTarget.Fields("ProductionOrderPosID").lValue)

                Do Until rsPositionTimes.EOF
                    ' Cost rows follow the same moved-or-deleted rule as the time rows above.
                    If Not rsPositionTimes.Fields("IsFixedAll").bValue Then
                        ' This update is keyed on the whole target position rather than on the
                        ' single cost row.
                        glDBUpdate(oClientInfo, "tdProductionOrderPositionCosts", "ProductionOrderPosID=" & rsSource.Fields("ProductionOrderPosID").lValue, _
                                   "ProductionOrderPosID=" & rsTarget.Fields("ProductionOrderPosID").lValue)
                    Else
                        ' Fixed cost rows are deleted by their own cost ID.
                        glDBDelete(oClientInfo, "tdProductionOrderPositionCosts", "OrderPosCostID=" & rsPositionTimes.Fields("OrderPosCostID").lValue)
                    End If

                    rsPositionTimes.MoveNext()
                Loop

                ' Serial numbers and charges use the column OrderPosID rather than
                ' ProductionOrderPosID.
                glDBUpdate(oClientInfo, "tdProductionOrderPosSerialNumbers", "OrderPosID=" & rsSource.Fields("ProductionOrderPosID").lValue, _
                           "OrderPosID=" & rsTarget.Fields("ProductionOrderPosID").lValue)

                glDBUpdate(oClientInfo, "tdProductionOrderPosCharges", "OrderPosID=" & rsSource.Fields("ProductionOrderPosID").lValue, _
                           "OrderPosID=" & rsTarget.Fields("ProductionOrderPosID").lValue)

                ' Both cursors move in step to keep the PosIndex pairing.
                rsTarget.MoveNext()
                rsSource.MoveNext()
            Loop

            rsSource.Close()
            rsTarget.Close()

            ' Reached only if no step threw, at this level and in every recursive call below it.
            bCombineProductionOrders = True

        Catch ex As Exception
            bCombineProductionOrders = False
            ' The log line carries all four IDs, so the failing recursion level can be identified.
            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.bCombineProductionOrders SourceID:" & lSourceProductionOrderID & _
                                    " SourcePosID:" & lSourceProductionOrderPosID & " TargetID:" & lTargetProductionOrderID & _
                                    " TargetPosID:" & lTargetProductionOrderPosID & " - " & ex.Message)
        End Try

    End Function

#End Region

#Region "History Functions"

    ''' <summary>
    ''' Appends one history row linking an order state or position state to a history ID. A history
    ''' ID of 0 is first replaced by the value cached in the session under
    ''' ProductionOrders/Functions/HistoryID. If that is also 0, a new history is created. Returns
    ''' True only when the insert reports at least one affected row. Exceptions are logged and yield
    ''' False.
    ''' </summary>
    Public Shared Function gbCreateProductionOrderHistoryPos(ByVal oClientInfo As ClientInfo, ByVal lHistoryID As Integer, _
                                                             ByVal lProductionOrderID As Integer, ByVal lProductionOrderPosID As Integer, _
                                                             ByVal lProductionStateID As Integer) As Boolean
        Try
            Dim sSQL As String
            Dim lID As Integer

            ' Resolving the ID this way lets consecutive state changes in one session share a
            ' single history, which gbResetStateHistory can later undo as a unit.
            If lHistoryID = 0 Then
                lHistoryID = oClientInfo.oSessionCache.glGetValue("ProductionOrders", "Functions", "HistoryID", 0)
                If lHistoryID = 0 Then
                    lHistoryID = glCreateProductionOrderHistory(oClientInfo)
                End If
            End If

            ' The new key comes from the record ID service, not from the database, so it is known
            ' before the insert runs.
            lID = RecordID.glGetNextRecordID(oClientInfo, "tdProductionOrderHistoryPositions")

            ' All values are integers, concatenated directly into the statement text.
            sSQL = "INSERT INTO tdProductionOrderHistoryPositions(" & _
                    "HistoryPosID,HistoryID,ProductionOrderID,ProductionOrderPosID,ProductionStateID" & _
                    ") VALUES(" & lID & "," & lHistoryID & "," & lProductionOrderID & "," & _
                    lProductionOrderPosID & "," & lProductionStateID & ")"

            ' The result is the affected row count; zero or less falls through to False.
            If glDBExecute(oClientInfo, sSQL) > 0 Then Return True

            Return False

        Catch ex As Exception
            gbCreateProductionOrderHistoryPos = False
            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gbCreateProductionOrderHistoryPos ID:" & lProductionOrderID & " PosID:" & _
                                     lProductionOrderPosID & " - " & ex.Message)
        End Try
    End Function

    ' reset all state changes in the StateHistory
    Public Shared Function gbResetStateHistory(ByVal oClientInfo As ClientInfo, ByVal lHistoryID As Integer) As Boolean
        ' Undoes every state change recorded under a history ID, newest history row first, so
        ' later states are reversed before earlier ones. It returns False if no rows exist, if a
        ' start-restricted state is first in its sequence, or if any stock, cost or database step
        ' fails. On the start-restricted early exit, rows already processed in this call stay
        ' undone while the remaining rows and the header are kept. True requires both the deletion
        ' of the history header and a successful cost recalculation.
        Try
            Dim rsHistory As Recordset
            Dim bNoStart As Boolean
            Dim bNoRelease As Boolean
            Dim bNoHandle As Boolean
            Dim dPlannedQuantity As Decimal
            Dim lStockSessionPosID As Integer
            Dim bNoConfirm As Boolean
            Dim bNoConfirmEnd As Boolean
            Dim lCurrentStateIndex As Integer
            Dim sProdAction As String
            Dim sStockAction As String
            Dim xmlProdAction As XmlDocument
            Dim xmlNode As XmlNode
            Dim lProductionOrderID As Integer
            Dim lStateID As Integer
            Dim lWorkPlanID As Integer
            Dim rsWorkPlanPos As Recordset
            Dim PlanningInfo As Planning


            ' HistoryPosID DESC gives the reverse order of recording.
            rsHistory = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderHistoryPositions", _
                                          "HistoryID=" & lHistoryID, "", "HistoryPosID DESC")

            ' An empty history is reported both as a client error and as a system event.
            If rsHistory.EOF Then
                gbResetStateHistory = False
                oClientInfo.oErrors.bAdd(0, "wfProductionOrders.Functions.gbResetStateHistory -> No PA-History found HistoryID:" & lHistoryID, "")
                oClientInfo.LogSysEvent("wfProductionOrders.Functions.gbResetStateHistory -> No PA-History found HistoryID:" & lHistoryID)
                Exit Function
            End If

            Do Until rsHistory.EOF

                ' The order ID of the newest history row is kept for the cost recalculation after
                ' the loop.
                If lProductionOrderID = 0 Then lProductionOrderID = rsHistory.Fields("ProductionOrderID").lValue

                'get the correct states which exist in the TDB
                If rsHistory.Fields("ProductionOrderPosID").lValue = 0 Then
                    ' Position ID 0 means the history row points at an order state row; otherwise
                    ' it points at a position state row. The StateID and planned quantity come
                    ' from whichever table applies.
                    lStateID = DataMethods.glGetDBValue(oClientInfo, "StateID", "tdProductionOrderStates", "ProductionOrderStateID=" & rsHistory.Fields("ProductionStateID").lValue)
                    dPlannedQuantity = DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdProductionOrderStates", "ProductionOrderStateID=" & rsHistory.Fields("ProductionStateID").lValue)
                Else
                    lStateID = DataMethods.glGetDBValue(oClientInfo, "StateID", "tdProductionOrderPositionStates", "ProductionOrderPositionStateID=" & rsHistory.Fields("ProductionStateID").lValue)
                    dPlannedQuantity = DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdProductionOrderPositionStates", "ProductionOrderPositionStateID=" & rsHistory.Fields("ProductionStateID").lValue)
                End If

                ' The StateIndex decides below whether this is the first state of the sequence.
                lCurrentStateIndex = glGetDBValue(oClientInfo, "StateIndex", "tdProductionStates", "StateID=" & lStateID)

                ' get the action of the ProductionState
                sProdAction = gsGetProductionStateAction(oClientInfo, rsHistory.Fields("ProductionOrderID").lValue, _
                                                         rsHistory.Fields("ProductionOrderPosID").lValue, _
                                                         lStateID, 0, False, False)

                ' A state with no action XML, or XML that fails to load, is skipped entirely. Its
                ' history row and state row are not deleted.
                If Not sProdAction = "" Then
                    xmlProdAction = New XmlDocument
                    If xmlProdAction.loadXML(sProdAction) Then
                        ' Each flag is the CBool of the node text. A missing node makes xmlNode
                        ' Nothing, which throws and ends the function through the handler.
                        xmlNode = xmlProdAction.selectSingleNode("//Start")
                        bNoStart = CBool(xmlNode.text)

                        xmlNode = xmlProdAction.selectSingleNode("//Resource")
                        bNoHandle = CBool(xmlNode.text)

                        xmlNode = xmlProdAction.selectSingleNode("//Release")

                        bNoRelease = CBool(xmlNode.text)

                        xmlNode = xmlProdAction.selectSingleNode("//Stock")
                        sStockAction = xmlNode.text

                        xmlNode = xmlProdAction.selectSingleNode("//Confirm")
                        bNoConfirm = CBool(xmlNode.text)

                        xmlNode = xmlProdAction.selectSingleNode("//End")
                        bNoConfirmEnd = CBool(xmlNode.text)

                        'Start Action on the first Step
                        If bNoStart And lCurrentStateIndex = 1 Then
                            gbResetStateHistory = False
                            Exit Function
                        End If

                        If bNoHandle Then
                            ' Resource cleanup is done only for order-level history rows. The
                            ' workplan is looked up by order and by the state row ID.
                            If rsHistory.Fields("ProductionOrderPosID").lValue = 0 Then
                                lWorkPlanID = DataMethods.glGetDBValue(oClientInfo, "WorkPlanID", "tdWorkPlans", "ProductionOrderID=" & rsHistory.Fields("ProductionOrderID").lValue & _
                                                                       " AND StateID=" & rsHistory.Fields("ProductionStateID").lValue)
                                ' The workplan positions are read before the workplan is deleted,
                                ' so they can still be walked afterwards.
                                rsWorkPlanPos = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdWorkPlanPositions", "WorkPlanID=" & lWorkPlanID)

                                If Not lWorkPlanID = 0 Then
                                    'remove the Workplan
                                    glDBDelete(oClientInfo, "tdWorkPlans", "WorkPlanID=" & lWorkPlanID)
                                End If

                                'remove the Resource
                                Do Until rsWorkPlanPos.EOF
                                    ' For each position, its resource plan is removed from
                                    ' allocation and deleted before the position and its times are
                                    ' removed.
                                    PlanningInfo = New Planning
                                    PlanningInfo.bInit(oClientInfo, rsWorkPlanPos.Fields("ResourcePlanID").lValue)
                                    PlanningInfo.bRemoveFromAlloc(oClientInfo)
                                    ToolFunctions.gbDeletePlanning(oClientInfo, rsWorkPlanPos.Fields("ResourcePlanID").lValue)

                                    glDBDelete(oClientInfo, "tdWorkPlanPositions", "WorkPlanPosID=" & rsWorkPlanPos.Fields("WorkPlanPosID").lValue)
                                    glDBDelete(oClientInfo, "tdWorkPlanPositionTimes", "WorkPlanPosID=" & rsWorkPlanPos.Fields("WorkPlanPosID").lValue)
                                    rsWorkPlanPos.MoveNext()
                                Loop
                            End If
                        End If

                        ' Any stock action text other than NO means a stock movement was booked
                        ' for this state and must be reversed.
                        If Not sStockAction = "NO" Then

                            If rsHistory.Fields("ProductionOrderPosID").lValue = 0 Then
                                ' The stock position is found by the order ID and the state row
                                ' ID. If none exists, the parent order state's ID is tried
                                ' instead.
                                lStockSessionPosID = DataMethods.glGetDBValue(oClientInfo, "PosID", "tdStockSessionPos", _
                                                                              "ReferenceInfo=" & rsHistory.Fields("ProductionOrderID").lValue & _
                                                                              " AND ReferenceStateID=" & rsHistory.Fields("ProductionStateID").lValue)
                                If lStockSessionPosID = 0 Then
                                    lStockSessionPosID = DataMethods.glGetDBValue(oClientInfo, "PosID", "tdStockSessionPos", _
                                                                                  "ReferenceInfo=" & rsHistory.Fields("ProductionOrderID").lValue & _
                                                                                  " AND ReferenceStateID=" & glGetParentProductionOrderStateID(oClientInfo, rsHistory.Fields("ProductionStateID").lValue, 0))
                                End If

                                ' Order-level serial numbers and charges are those with
                                ' OrderPosID=0.
                                glDBDelete(oClientInfo, "tdProductionOrderPosSerialNumbers", "OrderID=" & rsHistory.Fields("ProductionOrderID").lValue & _
                                           " AND OrderPosID=0")

                                ' delete the charges
                                glDBDelete(oClientInfo, "tdProductionOrderPosCharges", "OrderID=" & rsHistory.Fields("ProductionOrderID").lValue & _
                                           " AND OrderPosID=0")

                            Else

                                ' For a position, the stock position is referenced by the position
                                ' ID. The parent lookup passes the state row ID in the second
                                ' argument instead of the first.
                                lStockSessionPosID = DataMethods.glGetDBValue(oClientInfo, "PosID", "tdStockSessionPos", _
                                                                              "ReferenceInfo=" & rsHistory.Fields("ProductionOrderPosID").lValue & _
                                                                              " AND ReferenceStateID=" & rsHistory.Fields("ProductionStateID").lValue)

                                If lStockSessionPosID = 0 Then
                                    lStockSessionPosID = DataMethods.glGetDBValue(oClientInfo, "PosID", "tdStockSessionPos", _
                                                                                  "ReferenceInfo=" & rsHistory.Fields("ProductionOrderPosID").lValue & _
                                                                                  " AND ReferenceStateID=" & glGetParentProductionOrderStateID(oClientInfo, 0, rsHistory.Fields("ProductionStateID").lValue))
                                End If

                                glDBDelete(oClientInfo, "tdProductionOrderPosSerialNumbers", "OrderID=" & rsHistory.Fields("ProductionOrderID").lValue & _
                                           " AND OrderPosID=" & rsHistory.Fields("ProductionOrderPosID").lValue)

                                ' delete the charges
                                glDBDelete(oClientInfo, "tdProductionOrderPosCharges", "OrderID=" & rsHistory.Fields("ProductionOrderID").lValue & _
                                           " AND OrderPosID=" & rsHistory.Fields("ProductionOrderPosID").lValue)

                            End If

                            ' A missing stock position aborts the whole reset through the handler,
                            ' after the deletions above have already run.
                            If lStockSessionPosID = 0 Then
                                Throw New Exception("Warning in wfProductionOrders.Functions.gbResetStateHistory - Warning no Stockmovementposition found PosID:" & rsHistory.Fields("ProductionOrderID").lValue & _
                                      " POPosID:" & rsHistory.Fields("ProductionOrderPosID").lValue & " POStateID:" & rsHistory.Fields("ProductionStateID").lValue)

                            End If

                            ' Only PosID is set on the stock object before the direct removal.
                            Dim oStockSessionPos As New Stock.StockMain.StockSessionPos()
                            oStockSessionPos.oProperties.Prop("PosID") = lStockSessionPosID

                            ' A failed removal includes the client error text in the exception.
                            If Not oStockSessionPos.bRemovePositionDirect(oClientInfo) Then
                                Throw New Exception("Warning in wfProductionOrders.Functions.gbResetStateHistory - Warning no Stockmovementposition could'nt removed PosID:" & rsHistory.Fields("ProductionOrderID").lValue & _
                                   " POPosID:" & rsHistory.Fields("ProductionOrderPosID").lValue & " POStateID:" & rsHistory.Fields("ProductionStateID").lValue & _
                                   " StockPosID:" & lStockSessionPosID & " - " & oClientInfo.oErrors.sErrText)
                            End If
                        End If

                        ' Confirmed times are deleted only for position-level states.
                        If bNoConfirm Then
                            If Not rsHistory.Fields("ProductionOrderPosID").lValue = 0 Then
                                glDBDelete(oClientInfo, "tdProductionOrderPositionStateTimes", "ProductionOrderPosStateID=" & rsHistory.Fields("ProductionStateID").lValue)
                            End If
                        End If

                        ' Planning is recalculated for the state with Date.MinValue, the planned
                        ' quantity read earlier and the state row ID. This runs before the state
                        ' row is deleted.
                        gbDoProductionPlanning(oClientInfo, rsHistory.Fields("ProductionOrderID").lValue, rsHistory.Fields("ProductionOrderPosID").lValue, _
                                               lStateID, Date.MinValue, dPlannedQuantity, rsHistory.Fields("ProductionStateID").lValue, True)

                        ' The history row goes first, then the state row it referenced.
                        glDBDelete(oClientInfo, "tdProductionOrderHistoryPositions", "HistoryPosID=" & rsHistory.Fields("HistoryPosID").lValue)

                        If rsHistory.Fields("ProductionOrderPosID").lValue = 0 Then
                            glDBDelete(oClientInfo, "tdProductionOrderStates", "ProductionOrderStateID=" & rsHistory.Fields("ProductionStateID").lValue)
                        Else
                            glDBDelete(oClientInfo, "tdProductionOrderPositionStates", "ProductionOrderPositionStateID=" & rsHistory.Fields("ProductionStateID").lValue)
                        End If

                    End If
                End If

                rsHistory.MoveNext()
            Loop

            ' The function result becomes True only if the header delete removes a row. The cost
            ' step below can still turn it back to False.
            If glDBDelete(oClientInfo, "tdProductionOrderHistory", "HistoryID=" & lHistoryID) > 0 Then gbResetStateHistory = True

            ' reset the costs for the state
            If Not FunctionsCosts.gbSetStateCostOrder(oClientInfo, lProductionOrderID) Then
                gbResetStateHistory = False
                Exit Function
            End If

        Catch ex As Exception
            ' Any exception, including the stock warnings thrown above, ends here; steps already
            ' executed for earlier history rows are not reversed.
            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gbResetStateHistory ID:" & lHistoryID & " - " & ex.Message)
            gbResetStateHistory = False
        End Try

    End Function

#End Region

#End Region

End Class
