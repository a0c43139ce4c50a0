' Computes remaining production time for a production order position time, and deletes production
' orders together with their dependent records. The time path starts in gcGetTimePosQuantity: it
' takes the quantity recorded in the position's last state, converts it to time in
' gcGetTimeTypeTimeValue using the time type's rules, and subtracts the confirmed time summed by
' gcGetConfirmedStateTimeValue. The deletion path has two entry points.
' gbDeleteProductionOrderStates clears statistics, states and history for an order and the orders
' combined into it, and recurses into referenced sub-orders. The gbDeleteProductionOrder overloads
' all end in the five-argument version, which also checks permission, raises before and after
' events, and removes stock sessions, work plans, planning allocations and proposals. Both
' deletion routines collect child IDs from a table before deleting that table's rows, so child
' records are removed before their parents.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2

Imports dorrador.Sys.Main
Imports dorrador.Sys.Main.BusinessComponent
Imports dorrador.Sys.Main.Dictionary
Imports dorrador.Sys.Main.SysEvents

Imports dorrador.Sys.Permissions.Permissions

Imports dorrador.Sys.Resources
Imports dorrador.Sys.Resources.ToolFunctions

Imports dorrador.BusinessTasks.Resources
Imports dorrador.BusinessTasks.Resources.ToolFunctions

Imports dorrador.BusinessTasks.Purchases
Imports dorrador.BusinessTasks.Purchases.ToolFunctions

Imports dorrador.BusinessTasks.Sales


Partial Public Class Functions

    ''' <summary>Gibt den aktuellen Status einer Zeit zurück</summary>
    Public Shared Function gcGetTimePosQuantity(ByVal oClientInfo As ClientInfo, _
                                                ByVal lStateID As Integer, _
                                                ByVal lOrderPosID As Integer, _
                                                ByVal lOrderPosTimeID As Integer) As Decimal
        Dim cMaxStateQuantity As Decimal
        Dim cConfirmedQuantity As Decimal
        Dim cMaxStateTime As Decimal
        Dim cConfirmedStateTime As Decimal
        Dim lOrderID As Integer

        ' The order ID is looked up from the position because the last-state lookup on the next
        ' line needs both the order and the position.
        lOrderID = glGetDBValue(oClientInfo, "ProductionOrderID", "tdProductionOrderPositions", "ProductionOrderPosID=" & lOrderPosID)


        'Menge aus letztem Status
        lStateID = glGetProductionOrderLastStateID(oClientInfo, lOrderID, lOrderPosID, lStateID)
        ' Both grouping columns are fixed by the filter, so at most one aggregated row comes back,
        ' holding the summed quantity of the last state.
        With grsGetDBRecordset(oClientInfo, "SUM(Quantity) as MaxQuantity", "tdProductionOrderPositionStates", "ProductionOrderPosID=" & lOrderPosID & " AND StateID=" & lStateID, "ProductionOrderPosID,StateID", "")
            If Not .EOF Then
                cMaxStateQuantity = .Fields("MaxQuantity").cValue
            Else
                ' Nothing assigned to a Decimal is zero, so a position with no rows in its last
                ' state is converted to time for quantity 0.
                cMaxStateQuantity = Nothing
            End If
            .Close()
        End With


        ' Example: last-state quantity 40 converts to a time of 20; if confirmations already sum
        ' to 12, the function returns 8.
        cConfirmedStateTime = gcGetTimeTypeTimeValue(oClientInfo, lOrderPosTimeID, cMaxStateQuantity)

        cConfirmedQuantity = gcGetConfirmedStateQuantity(oClientInfo, lOrderPosTimeID)

        ' The result is the time for the last-state quantity less the summed TimeValue of all
        ' confirmations for this position time.
        gcGetTimePosQuantity = cConfirmedStateTime - gcGetConfirmedStateTimeValue(oClientInfo, lOrderPosTimeID)

    End Function


    ''' <summary>Gibt die Zeit aus bestätigten Ergebnissen zurück</summary>
    Public Shared Function gcGetConfirmedStateTimeValue(ByVal oClientInfo As ClientInfo, _
                                                  ByVal lOrderPosTimeID As Integer) As Decimal
        Dim oRs As Recordset

        ' Starts at zero so that a position time with no confirmation rows yields 0 instead of
        ' failing.
        gcGetConfirmedStateTimeValue = 0
        With grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositionStateTimes", "PosTimeID=" & lOrderPosTimeID)
            Do While Not .EOF
                ' Adds the TimeValue of every state-time row booked against this position time,
                ' with no filter on state.
                gcGetConfirmedStateTimeValue = gcGetConfirmedStateTimeValue + .Fields("TimeValue").cValue

                .MoveNext()
            Loop
            .Close()
        End With

    End Function

    ''' <summary>Gibt die Menge der bestätigten Ergebnisse zurück</summary>
    Public Shared Function gcGetConfirmedStateQuantity(ByVal oClientInfo As ClientInfo, _
                                                       ByVal lOrderPosTimeID As Integer) As Decimal
        Dim oRs As Recordset

        ' Reads the same rows as gcGetConfirmedStateTimeValue but sums Quantity instead of
        ' TimeValue, and returns 0 when there are none.
        gcGetConfirmedStateQuantity = 0
        With grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositionStateTimes", "PosTimeID=" & lOrderPosTimeID)
            Do While Not .EOF
                gcGetConfirmedStateQuantity = gcGetConfirmedStateQuantity + .Fields("Quantity").cValue

                .MoveNext()
            Loop
            .Close()
        End With

    End Function


    ''' <summary>Gibt die Zeit aus der Ausgabemenge und dem Fertigungszustand zurück</summary>
    Public Shared Function gcGetTimeTypeTimeValue(ByVal oClientInfo As ClientInfo, _
                                                  ByVal lOrderPosTimeID As Integer, _
                                                  ByVal cQuantity As Decimal) As Decimal
        Dim oRs As Recordset
        Dim lStartStateID As Integer
        Dim cPosQuantity As Decimal
        Dim cTimeValue As Decimal
        Dim bConfirm As Boolean
        Dim cConfirmedQuantity As Decimal = 0

        ' The join returns the position time, its time type (flags, base time, unit, formula) and
        ' its position's base quantity and position type in one row, keyed by OrderPosTimeID.
        With grsGetDBRecordset(oClientInfo, "ct.*,pop.ComponentBaseQuantity,popt.*,pop.ComponentPosTypeID", "tdProductionOrderPositionTimes popt " & _
                                "INNER JOIN tdComponentTimeTypes ct ON popt.TimeTypeID = ct.ComponentTimeTypeID " & _
                                "INNER JOIN tdProductionOrderPositions pop ON popt.ProductionOrderPosID = pop.ProductionOrderPosID", _
                                "OrderPosTimeID=" & lOrderPosTimeID)

            'Zeiten für die Komponente
            If Not .EOF Then
                'Start-Status
                lStartStateID = glGetDBValue(oClientInfo, "StateID", "tdProductionStates", "IsPosState=-1 AND IsStart=-1 AND PosTypeID=" & .Fields("ComponentPosTypeID").lValue & " ORDER BY StateIndex")
                ' cPosQuantity is the total quantity booked in the position type's start state. It
                ' defaults to zero when no such rows exist, and it is the denominator for the
                ' proportional modes below.
                cPosQuantity = gcGetDBValue(oClientInfo, "SUM(Quantity)", "tdProductionOrderPositionStates", "ProductionOrderPosID=" & .Fields("ProductionOrderPosID").lValue & " AND StateID=" & lStartStateID, Decimal.Zero)

                ' A time type flagged IsFixedAll uses its base time regardless of quantity. This
                ' assignment sits outside the quantity check, so it applies even when the start
                ' quantity is zero.
                If .Fields("IsFixedAll").bValue Then
                    cTimeValue = .Fields("BaseTimeValue").cValue
                End If

                ' Guards against dividing by a zero start quantity. When it is zero, only the
                ' fixed-all value, or 0, can be returned.
                If cPosQuantity > Decimal.Zero Then

                    ' The flags are checked in sequence, so when several are set the last matching
                    ' one wins. Example: quantity 30, start quantity 60, base time 120 gives
                    ' 30/60*120 = 60.
                    If .Fields("IsFixedPerProcess").bValue Then
                        cTimeValue = cQuantity / cPosQuantity * .Fields("BaseTimeValue").cValue
                    End If

                    ' Uses the same proportional formula as IsFixedPerProcess, so both flags give
                    ' identical results here.
                    If .Fields("IsTimePerUnit").bValue Then
                        cTimeValue = cQuantity / cPosQuantity * .Fields("BaseTimeValue").cValue
                    End If

                    If .Fields("IsCalculated").bValue Then
                        ' The formula receives the quantity relative to the component's base
                        ' quantity and the raw quantity. Its result is then converted through
                        ' gcBaseTimeValue using the time type's BaseTimeUnit.
                        cTimeValue = gcBaseTimeValue(oClientInfo, gcCalculateFormula(oClientInfo, .Fields("TimeCalculation").sValue, cQuantity / .Fields("ComponentBaseQuantity").cValue, cQuantity), .Fields("BaseTimeUnit").sValue)
                    End If

                End If

            Else
                ' A missing position time yields 0 for the caller; the event log records the
                ' missing ID.
                cTimeValue = Nothing

                oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gcGetTimeTypeTimeValue : ProductionOrderPositionTime not found ID:" & lOrderPosTimeID)
            End If
            .Close()
        End With

        gcGetTimeTypeTimeValue = cTimeValue

    End Function


    ''' <summary>Löscht die Statistik eines Produktionsauftrags incl. Kombinierter Aufträge</summary>
    Public Shared Function gbDeleteProductionOrderStates(ByVal oClientInfo As ClientInfo, _
                                                         ByVal lProductionOrderID As Integer) As Boolean
        Dim sFilter As String = ""
        Dim oRsPosStates As Recordset
        Dim sCombinedOrders As String
        Dim lSalesOrderID As Integer

        ' Any exception is caught below and turned into False. Deletions already executed before
        ' the failure are not undone here.
        Try
            'Statistiken
            oRsPosStates = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositionStates", "ProductionOrderID=" & lProductionOrderID)
            ' Builds an OR filter from all state IDs of this order, for example
            ' "ProductionOrderPosStateID=5 OR ProductionOrderPosStateID=9".
            Do While Not oRsPosStates.EOF
                If Not sFilter = "" Then sFilter += " OR "
                sFilter += "ProductionOrderPosStateID=" & oRsPosStates.Fields("ProductionOrderPositionStateID").lValue

                oRsPosStates.MoveNext()
            Loop
            oRsPosStates.Close()

            ' An empty filter means the order has no states, so the dependent time and cost
            ' deletes are skipped instead of running without a condition.
            If Not sFilter = "" Then
                glDBDelete(oClientInfo, "tdProductionOrderPositionStateTimes", sFilter)
                glDBDelete(oClientInfo, "tdProductionOrderPositionStateCosts", sFilter)
                ' Cleared so the variable can be reused for the position filter built in the next
                ' loop.
                sFilter = ""
            End If

            'Kombinierten Aufträge?
            sCombinedOrders = lProductionOrderID
            ' sCombinedOrders starts with this order's ID and gains every order whose
            ' CombinedOrderID points to it, for example "7,12,15". That list is used in the IN
            ' clauses below.
            oRsPosStates = grsGetDBRecordset(oClientInfo, "ProductionOrderID", "tdProductionOrders", "CombinedOrderID=" & lProductionOrderID)
            Do While Not oRsPosStates.EOF
                sCombinedOrders += "," & oRsPosStates.Fields("ProductionOrderID").sValue
                oRsPosStates.MoveNext()
            Loop
            oRsPosStates.Close()

            'Statuse
            oRsPosStates = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositions", "ProductionOrderID IN(" & sCombinedOrders & ")")
            ' Position states are deleted per position for every order in the combined list, not
            ' only for the requested one.
            Do While Not oRsPosStates.EOF
                'Positionsstati
                bDeleteProductionOrderPosStates(oClientInfo, oRsPosStates.Fields("ProductionOrderPosID").lValue, 0)
                If Not sFilter = "" Then sFilter += " OR "
                sFilter += "ProductionOrderPosID=" & oRsPosStates.Fields("ProductionOrderPosID").lValue

                'Positionen in Unteraufträge?
                If oRsPosStates.Fields("ReferenceProductionOrderID").lValue <> 0 Then
                    ' Recurses with the same cleanup for an order referenced by a position. The
                    ' recursive result is ignored, so a failing sub-order does not stop the
                    ' parent.
                    gbDeleteProductionOrderStates(oClientInfo, oRsPosStates.Fields("ReferenceProductionOrderID").lValue)
                End If

                oRsPosStates.MoveNext()
            Loop
            oRsPosStates.Close()

            'Status
            glDBDelete(oClientInfo, "tdProductionOrderStates", "ProductionOrderID IN(" & sCombinedOrders & ")")

            'Postionsstati
            glDBDelete(oClientInfo, "tdProductionOrderPositionStates", "ProductionOrderID IN(" & sCombinedOrders & ")")

            'Verkaufsauftragsgeschichte
            oRsPosStates = grsGetDBRecordset(oClientInfo, "HistoryID", "tdProductionOrderHistoryPositions", "ProductionOrderID IN(" & sCombinedOrders & ")", "HistoryID")
            ' History headers are found through their position rows, so the headers are deleted
            ' first and the position rows, which supply the IDs, are deleted afterwards.
            Do While Not oRsPosStates.EOF
                glDBDelete(oClientInfo, "tdProductionOrderHistory", "HistoryID=" & oRsPosStates.Fields("HistoryID").lValue)
                oRsPosStates.MoveNext()
            Loop
            glDBDelete(oClientInfo, "tdProductionOrderHistoryPositions", "ProductionOrderID IN(" & sCombinedOrders & ")")
            oRsPosStates.Close()

            ' True is returned only when every step completed without an exception.
            gbDeleteProductionOrderStates = True

        Catch Exc As Exception
            gbDeleteProductionOrderStates = False

            ' The failure is only logged and reported as False; no warning text is available to
            ' the caller from this routine.
            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gbDeleteProductionOrderStates ID:" & lProductionOrderID & " - " & Exc.Message)
        End Try
    End Function

    ''' <summary>Löscht einen Produktionsauftrag</summary>
    Public Shared Function gbDeleteProductionOrder(ByVal oClientInfo As ClientInfo, _
                                                        ByVal lProductionOrderID As Integer) As Boolean
        ' Short form: sub-orders are kept, any warning text is discarded, and the sales reference
        ' check stays on through the next overload.
        Return gbDeleteProductionOrder(oClientInfo, lProductionOrderID, False, "")
    End Function

    ''' <summary>Löscht einen Produktionsauftrag</summary>
    Public Shared Function gbDeleteProductionOrder(ByVal oClientInfo As ClientInfo, _
                                                        ByVal lProductionOrderID As Integer, _
                                                        ByVal bDeleteSubPO As Boolean, _
                                                        ByRef sWarning As String) As Boolean
        ' Defaults bCheckSalesRef to True, so callers of this form are subject to the sales-order
        ' permission check.
        Return gbDeleteProductionOrder(oClientInfo, lProductionOrderID, bDeleteSubPO, sWarning, True)
    End Function
    ''' <summary>Löscht einen Produktionsauftrag</summary>
    Public Shared Function gbDeleteProductionOrder(ByVal oClientInfo As ClientInfo, _
                                                        ByVal lProductionOrderID As Integer, _
                                                        ByVal bDeleteSubPO As Boolean, _
                                                        ByRef sWarning As String, _
                                                        ByVal bCheckSalesRef As Boolean) As Boolean

        Dim sFilter As String = ""
        Dim oRsPosStates As Recordset
        Dim oRsPos As Recordset
        Dim oRsTime As Recordset
        Dim sCombinedOrders As String
        Dim lSalesOrderID As Integer

        Dim oPlanning As Planning
        Dim oRsOrder As Recordset
        Dim lPropStockSessionID As Integer

        Dim sErrNummer As String
        Dim sErrLokal As String
        Dim oError As ErrObject
        Dim oStockSession As BusinessTasks.Stock.StockMain.StockSession
        Dim bValue As Boolean
        Dim dynObj As dorrador.Sys.Tools.DynamicObject

        Dim sMessage As String = ""

        Try

            ' The dynamic object carries the order ID and the sub-order flag to the before-event
            ' handlers.
            dynObj = New dorrador.Sys.Tools.DynamicObject
            dynObj.prop("ProductionOrderID") = lProductionOrderID
            dynObj.prop("DeleteSubPO") = bDeleteSubPO

            ' Without the DeletePOWithSalesOrder permission, an order linked to a sales order
            ' position is refused with a translated warning. This happens before any event is
            ' raised or any record is touched.
            If bCheckSalesRef Then
                bValue = gbCheckTaskPermission(oClientInfo, "DeletePOWithSalesOrder")
                If Not bValue Then
                    If Not glGetDBValue(oClientInfo, "SalesOrderPosID", "tdProductionOrders", "ProductionOrderID=" & lProductionOrderID) = 0 Then
                        sWarning = gsTranslate(oClientInfo, "Der Produktionsauftrag ist mit einem Verkaufsbeleg verknüpft und kann nur über die Verkaufsbelegerfassung gelöscht werden")
                        Return False
                    End If
                End If
            End If

            ' A handler can veto the deletion by returning False. The veto is thrown into the
            ' Catch block, which replaces sMessage with the generic warning and only logs the
            ' handler's text.
            bValue = gbRaiseBeforeEventObject(oClientInfo, "ProductionOrder", "DeleteProductionOrder", "", dynObj, sMessage)
            If bValue = False Then
                Throw New Exception("Error in wfProductionOrders.Functions.gbDeleteProductionOrder-BeforeEvent ProductionOrderID:" & lProductionOrderID & " - " & sMessage)
            End If
            'Partie löschen
            lPropStockSessionID = glGetDBValue(oClientInfo, "StockSessionID", "tdProductionOrders", "ProductionOrderID=" & lProductionOrderID)
            ' A stock session linked to the order is removed first. Failing to remove it is logged
            ' as a warning but does not stop the deletion.
            If Not lPropStockSessionID = 0 Then
                oStockSession = New BusinessTasks.Stock.StockMain.StockSession
                If Not oStockSession.bRemoveSessionDirect(oClientInfo, lPropStockSessionID) Then
                    oClientInfo.LogSysEvent("Warning in wfProductionOrders.Functions.gbDeleteProductionOrder - Stocksession couldn't removed StockSessionID:" & lPropStockSessionID)
                End If
            End If

            'Statistiken
            oRsPosStates = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositionStates", "ProductionOrderID=" & lProductionOrderID)
            ' Collects the order's state IDs into an OR filter to delete state times and costs,
            ' exactly as gbDeleteProductionOrderStates does.
            Do While Not oRsPosStates.EOF
                If Not sFilter = "" Then sFilter += " OR "
                sFilter += "ProductionOrderPosStateID=" & oRsPosStates.Fields("ProductionOrderPositionStateID").lValue

                oRsPosStates.MoveNext()
            Loop
            oRsPosStates.Close()

            If Not sFilter = "" Then
                glDBDelete(oClientInfo, "tdProductionOrderPositionStateTimes", sFilter)
                glDBDelete(oClientInfo, "tdProductionOrderPositionStateCosts", sFilter)
                sFilter = ""
            End If

            'Kombinierten Aufträge?
            sCombinedOrders = lProductionOrderID
            ' Builds the same comma list of this order plus its combined orders. The record set
            ' stays open until after the serial and charge references are deleted.
            oRsPosStates = grsGetDBRecordset(oClientInfo, "ProductionOrderID", "tdProductionOrders", "CombinedOrderID=" & lProductionOrderID)
            Do While Not oRsPosStates.EOF
                sCombinedOrders += "," & oRsPosStates.Fields("ProductionOrderID").sValue
                oRsPosStates.MoveNext()
            Loop

            'Seriennummermarkierungen löschen
            glDBDelete(oClientInfo, "tdProductionOrderSerialChargeReferences", "TargetProductionOrderID IN(" & sCombinedOrders & ") OR SourceProductionOrderID IN(" & sCombinedOrders & ")")

            glDBDelete(oClientInfo, "tdProductionOrderSerialChargeReferences", "TargetProductionOrderID=" & lProductionOrderID & " OR SourceProductionOrderID=" & lProductionOrderID)
            oRsPosStates.Close()

            'Statusse
            oRsPos = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositions", "ProductionOrderID IN(" & sCombinedOrders & ")")
            Do While Not oRsPos.EOF
                'Positionsstati
                bDeleteProductionOrderPosStates(oClientInfo, oRsPos.Fields("ProductionOrderPosID").lValue, 0)
                ' This filter gathers every position of the combined orders; it is used after the
                ' loop to delete their times and costs.
                If Not sFilter = "" Then sFilter += " OR "
                sFilter += "ProductionOrderPosID=" & oRsPos.Fields("ProductionOrderPosID").lValue


                'Positionen in Unteraufträge?
                If bDeleteSubPO Then
                    ' Referenced sub-orders are deleted only when the caller asked for it;
                    ' otherwise they remain and only the link through this position disappears.
                    If oRsPos.Fields("ReferenceProductionOrderID").lValue <> 0 Then
                        ' Passing True deletes the whole chain of sub-orders. A failing
                        ' sub-order leaves its text in the shared sWarning and stops the parent.
                        If Not gbDeleteProductionOrder(oClientInfo, oRsPos.Fields("ReferenceProductionOrderID").lValue, True, sWarning) Then
                            ' The position record set is closed before the early return. Deletions
                            ' already done for the parent, including its statistics and serial
                            ' references, remain.
                            oRsPos.Close()
                            Return False
                        End If
                    End If
                End If

                'Arbeitsplan Löschen
                oRsTime = grsGetDBRecordset(oClientInfo, "*", "tdWorkPlanPositions", "ProductionOrderPosID=" & oRsPos.Fields("ProductionOrderPosID").lValue)
                ' The work plan header is deleted using the WorkPlanID of the first matching work
                ' plan position row only.
                If Not oRsTime.EOF Then
                    glDBDelete(oClientInfo, "tdWorkPlans", "WorkPlanID=" & oRsTime.Fields("WorkPlanID").lValue)
                End If
                Do While Not oRsTime.EOF
                    ' Each work plan position's resource plan is loaded and its allocation
                    ' released before gbDeletePlanning removes the plan. The position and its
                    ' times are deleted afterwards.
                    oPlanning = New Planning
                    oPlanning.bInit(oClientInfo, oRsTime.Fields("ResourcePlanID").lValue)
                    oPlanning.bRemoveFromAlloc(oClientInfo)
                    gbDeletePlanning(oClientInfo, oRsTime.Fields("ResourcePlanID").lValue)
                    glDBDelete(oClientInfo, "tdWorkPlanPositions", "WorkPlanPosID=" & oRsTime.Fields("WorkPlanPosID").lValue)
                    glDBDelete(oClientInfo, "tdWorkPlanPositionTimes", "WorkPlanPosID=" & oRsTime.Fields("WorkPlanPosID").lValue)

                    oRsTime.MoveNext()
                Loop

                oRsPos.MoveNext()
            Loop
            oRsPos.Close()

            'Postionsstati
            If Not sFilter = "" Then
                ' Runs only when the combined orders had positions, which keeps these deletes from
                ' running with an empty condition.
                glDBDelete(oClientInfo, "tdProductionOrderPositionTimes", sFilter)
                glDBDelete(oClientInfo, "tdProductionOrderPositionCosts", sFilter)
                sFilter = ""
            End If

            'Status
            glDBDelete(oClientInfo, "tdProductionOrderStates", "ProductionOrderID IN(" & sCombinedOrders & ")")

            glDBDelete(oClientInfo, "tdProductionOrderPositionStates", "ProductionOrderID IN(" & sCombinedOrders & ")")

            'FA-Kopfinformationen
            glDBDelete(oClientInfo, "tdProductionOrderPositions", "ProductionOrderID IN(" & sCombinedOrders & ")")
            ' Order headers are deleted after positions, states, work plans and statistics, so
            ' nothing that was looked up through them is still needed.
            glDBDelete(oClientInfo, "tdProductionOrders", "ProductionOrderID IN(" & sCombinedOrders & ")")

            'Vorschlagsterminierung
            glDBDelete(oClientInfo, "tdProductPlanning", "MainPosID IN(" & sCombinedOrders & ") AND PlanningType=2")

            'ESAppendix
            glDBDelete(oClientInfo, "tdProductionOrderPosSerialNumbers", "OrderID IN(" & sCombinedOrders & ")")
            glDBDelete(oClientInfo, "tdProductionOrderPosCharges", "OrderID IN(" & sCombinedOrders & ")")

            ' The WHERE clause is embedded in the table argument. It selects proposal states,
            ' joined with production states having Produced=-1, that reference any order in the
            ' combined list.
            oRsPos = grsGetDBRecordset(oClientInfo, "pp.*", "tdProductionProposalStates pp " & _
                                       "INNER JOIN tdProductionStates ps " & _
                                       "ON pp.StateID=ps.StateID " & _
                                       "WHERE Produced=-1 AND " & _
                                       "ReferenceID IN(" & sCombinedOrders & ")")
            Do While Not oRsPos.EOF
                ' Each matched state is deleted by proposal, state and reference. The record set
                ' still holds the rows, so the second pass below can reuse their ProposalIDs.
                glDBDelete(oClientInfo, "tdProductionProposalStates", "ProposalID=" & oRsPos.Fields("ProposalID").lValue & _
                                                                " AND StateID=" & oRsPos.Fields("StateID").lValue & _
                                                                " AND ReferenceID IN(" & sCombinedOrders & ")")

                oRsPos.MoveNext()
            Loop

            ' This pass re-reads the same rows after their state records were deleted. A
            ' proposal's positions and header go only when no state of another order
            ' still points at it.
            oRsPos.MoveFirst()
            Do While Not oRsPos.EOF
                If glGetDBCount(oClientInfo, "tdProductionProposalStates", "ProposalID=" & oRsPos.Fields("ProposalID").lValue & _
                                                                " AND ReferenceID NOT IN(" & sCombinedOrders & ")") = 0 Then


                    ' Positions are deleted before their proposal header.
                    glDBDelete(oClientInfo, "tdProductionProposalPositions", "ProposalID=" & oRsPos.Fields("ProposalID").lValue)

                    glDBDelete(oClientInfo, "tdProductionProposals", "ProposalID=" & oRsPos.Fields("ProposalID").lValue)

                End If

                oRsPos.MoveNext()
            Loop
            oRsPos.Close()


            'Verkaufsauftragsgeschichte
            oRsPosStates = grsGetDBRecordset(oClientInfo, "HistoryID", "tdProductionOrderHistoryPositions", "ProductionOrderID IN(" & sCombinedOrders & ")", "HistoryID")
            ' History headers and positions are deleted in the same order as in
            ' gbDeleteProductionOrderStates.
            Do While Not oRsPosStates.EOF
                glDBDelete(oClientInfo, "tdProductionOrderHistory", "HistoryID=" & oRsPosStates.Fields("HistoryID").lValue)
                oRsPosStates.MoveNext()
            Loop
            glDBDelete(oClientInfo, "tdProductionOrderHistoryPositions", "ProductionOrderID IN(" & sCombinedOrders & ")")
            oRsPosStates.Close()

            ' Sales order positions pointing at the requested order are unlinked by setting their
            ' ProductionOrderID to 0. Only the requested ID is matched, not the combined orders.
            glDBUpdate(oClientInfo, "tdSalesOrderPos", "ProductionOrderID=0", "ProductionOrderID=" & lProductionOrderID)

            ' A fresh object with the same two properties is passed to the after-event handlers.
            dynObj = New dorrador.Sys.Tools.DynamicObject
            dynObj.prop("ProductionOrderID") = lProductionOrderID
            dynObj.prop("DeleteSubPO") = bDeleteSubPO

            ' A False from the after event is thrown into the Catch block, so the function returns
            ' False even though all deletions have already run.
            bValue = gbRaiseAfterEventObject(oClientInfo, "ProductionOrder", "DeleteProductionOrder", "", dynObj, sMessage)
            If bValue = False Then
                Throw New Exception("Error in wfProductionOrders.Functions.gbDeleteProductionOrder-BeforeEvent ProductionOrderID:" & lProductionOrderID & " - " & sMessage)
            End If

            ' True is returned only when every step, including both events, completed without an
            ' exception.
            gbDeleteProductionOrder = True

        Catch Exc As Exception
            gbDeleteProductionOrder = False
            ' Any failure, including a veto or a failed sub-order, ends with this generic
            ' translated warning. It overwrites earlier text in sWarning, and the exception
            ' message goes only to the log.
            sWarning = gsTranslate(oClientInfo, "Fehler beim Löschen des Produktionsauftrags - Bitte wenden Sie sich an Ihren Systemadministrator")

            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gbDeleteProductionOrder ID:" & lProductionOrderID & " - " & Exc.Message)
        End Try

    End Function

End Class
