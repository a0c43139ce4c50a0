' Status handling for production orders and their positions: these shared methods spread a
' quantity across existing order state rows, pass a final state on to the production proposal of a
' main order, record a new position state, and price a state. glSetProductionOrderPosState ties
' them together: it inserts the position state row and then writes history, times, costs and
' planning. It also links a matching header state of a referenced order. When no price was passed
' in, it calls gcGetProductionOrderCosts, which stores the computed price back on the row that was
' just inserted. Cost calculation runs only for states flagged IsCostState in tdProductionStates,
' and event handlers may override the price before it is saved. Queries and inserts are built as
' SQL text by concatenating IDs and Str-formatted decimals.
Option Strict Off
Option Explicit On

Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.Recordset
Imports dorrador.Sys.Data.RecordID
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Tools.LogicalFunctions

Imports dorrador.Sys.Main.SysEvents


''' Weitere Funktionen für die Produktionsaufträge
Partial Public Class Functions

#Region "Statusfunktionen"
    ''' <summary>
    ''' Returns the state rows of a production order with each Quantity rewritten so that the rows
    ''' together account for cQuantity; the changes are made on the returned recordset. With a
    ''' parent state ID only that row is loaded; otherwise the state returned by
    ''' glGetProductionOrderLastStateID decides which rows are used. Any exception yields Nothing,
    ''' so callers must test for it.
    ''' </summary>
    Public Shared Function grsGetProductionOrderStates(oClientInfo As ClientInfo, lProductionOrderID As Integer, lParentProductionStateID As Integer, lStateID As Integer, cQuantity As Decimal, lParentPOPosStateID As Integer) As Recordset
        Dim rsStates As Recordset
        ' Running total of the quantities already assigned in the apportioning loop; it is
        ' compared with cQuantity both to stop the loop and to find the shortfall.
        Dim cStateQuantity As Decimal = 0
        Dim lProductionOrderStateID As Integer
        Dim rsStates1 As Recordset
        ' Sum of the quantities of the current row's child states, that is the rows whose
        ' ParentStateID points at it.
        Dim lQuantity As Decimal

        Try
            If lParentProductionStateID <> 0 Then
                'Auftrags-Status
                rsStates = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderStates", "ProductionOrderStateID=" & lParentProductionStateID)
                If Not rsStates.EOF Then
                    ' Only the current (first) row of the result is given the whole quantity.
                    rsStates("Quantity").Value = cQuantity
                End If
            Else
                ' Looks up a state ID for the order starting from lStateID. When it returns
                ' lStateID itself, the rows of that state are taken as they are; otherwise the
                ' rows of the returned state are apportioned below.
                lProductionOrderStateID = glGetProductionOrderLastStateID(oClientInfo, lProductionOrderID, 0, lStateID)
                If lProductionOrderStateID = lStateID Then
                    rsStates = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderStates", "StateID=" & lStateID & " AND ProductionOrderID=" & lProductionOrderID)
                    If Not rsStates.EOF Then
                        ' All rows already in the requested state are loaded, but only the first
                        ' one receives cQuantity.
                        rsStates("Quantity").Value = cQuantity
                    End If
                Else
                    ' A nonzero ParentPOPosStateID narrows the rows to those linked to that
                    ' position state.
                    If lParentPOPosStateID <> 0 Then
                        rsStates = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderStates", "StateID=" & lProductionOrderStateID & " AND ProductionOrderID=" & lProductionOrderID & " AND ParentPOPosStateID=" & lParentPOPosStateID)
                    Else
                        rsStates = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderStates", "StateID=" & lProductionOrderStateID & " AND ProductionOrderID=" & lProductionOrderID)
                    End If
                    Do While Not rsStates.EOF
                        'Einträge zusammenzählen
                        lQuantity = gcGetDBValue(oClientInfo, "SUM(Quantity)", "tdProductionOrderStates", "ParentStateID=" & rsStates("ProductionOrderStateID").lValue)

                        ' A row keeps only the part of its quantity not yet passed on to child
                        ' states, capped so the total does not exceed cQuantity. Example with
                        ' cQuantity 10: a row of 6 whose children sum to 2 keeps 4. The next row
                        ' of 8 without children would bring the total to 12, so it is cut to 10 -
                        ' 4 = 6. The total then reaches 10 and the loop ends.
                        If rsStates("Quantity").cValue - lQuantity > 0 Then
                            rsStates("Quantity").Value = rsStates("Quantity").cValue - lQuantity
                            If cStateQuantity + rsStates("Quantity").cValue > cQuantity Then
                                rsStates("Quantity").Value = cQuantity - cStateQuantity
                            End If
                            cStateQuantity = cStateQuantity + rsStates("Quantity").cValue
                            If rsStates.EOF = False Then
                                rsStates.MoveNext()
                            End If
                        Else
                            ' Rows with nothing left (remaining quantity zero or negative) are
                            ' removed from the recordset. The cursor is advanced afterwards only
                            ' when it is not at EOF and its position is above 0.
                            rsStates.Delete()
                            If rsStates.EOF = False And rsStates.AbsolutePosition > 0 Then
                                rsStates.MoveNext()
                            End If
                        End If
                        ' Once the target is reached, rows from the current position onward are
                        ' deleted while the record count exceeds that position and more than one
                        ' row remains; then the loop ends.
                        If cStateQuantity = cQuantity Then
                            Dim lPosition As Integer = rsStates.AbsolutePosition
                            If rsStates.RecordCount > 0 Then
                                Do While rsStates.RecordCount > lPosition And rsStates.RecordCount <> 1
                                    rsStates.Delete()
                                    rsStates.MoveNext()
                                Loop
                            End If

                            Exit Do
                        End If
                    Loop
                    rsStates1 = rsStates
                    ' If the rows could not cover cQuantity, the first row absorbs the shortfall.
                    ' Rows yielding 4 and 3 against 10 leave a total of 7, so the first row
                    ' becomes 4 + 3 = 7 and the rows sum to 10. With a ParentPOPosStateID this
                    ' step also runs when the total already matches, adding zero.
                    If lParentPOPosStateID <> 0 Or cStateQuantity < cQuantity Then
                        If rsStates1.RecordCount > 0 Then
                            rsStates1.MoveFirst()
                            rsStates1("Quantity").Value = rsStates1("Quantity").cValue + (cQuantity - cStateQuantity)
                        End If
                    End If
                End If
            End If

            ' An empty result gets one new row carrying lParentProductionStateID (0 on the
            ' apportioning path) and the whole cQuantity, so callers always receive at least one
            ' row unless an exception occurred.
            If rsStates.RecordCount > 0 Then
                rsStates.MoveFirst()
            Else
                rsStates.AddNew()
                rsStates("ProductionOrderStateID").Value = lParentProductionStateID
                rsStates("Quantity").Value = cQuantity
            End If
            grsGetProductionOrderStates = rsStates
        Catch ex As Exception
            grsGetProductionOrderStates = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Passes a state reached by a production order on to its production proposal, using the
    ''' proposal state flagged as both proposal state and final whose ParentStateID is lStateID.
    ''' Returns True for any main order (MainProductionOrderID 0), even when no proposal or matching
    ''' state exists. Returns False for a sub-order, and also when the order row is not found,
    ''' because the function value is never assigned then.
    ''' </summary>
    Public Shared Function gbSetProposalState(oClientInfo As ClientInfo, lProductionOrderID As Integer, lStateID As Integer, _
                                              cQuantity As Decimal) As Boolean
        Dim rsProductionOrder As Recordset
        Dim lProductionProposalID As Integer
        Dim lProposalStateID As Integer
        Dim oProductionProposal As dorrador.BusinessTasks.Manufacturing.ProductionProposals.ProductionProposal
        Dim bResult As String = ""

        rsProductionOrder = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrders", "ProductionOrderID=" & lProductionOrderID)
        If Not rsProductionOrder.EOF Then
            If rsProductionOrder("MainProductionOrderID").lValue = 0 Then
                lProductionProposalID = rsProductionOrder("ProductionProposalID").lValue
                If lProductionProposalID <> 0 Then
                    ' -1 is the stored value for true in these flag columns, as in the other
                    ' queries of this file.
                    lProposalStateID = glGetDBValue(oClientInfo, "StateID", "tdProductionStates", "ParentStateID=" & lStateID & " AND IsProposalState=-1 AND IsFinal=-1")
                    If lProposalStateID <> 0 Then
                        oProductionProposal = New dorrador.BusinessTasks.Manufacturing.ProductionProposals.ProductionProposal
                        oProductionProposal.gbLoad(oClientInfo, lProductionProposalID)
                        ' Neither the call's return value nor bResult is inspected, so this
                        ' method's result depends only on the order being a main order.
                        oProductionProposal.gbSetQuantityState(oClientInfo, lProductionProposalID, lProposalStateID, cQuantity, bResult, lProductionOrderID, 0)
                    End If
                End If
                gbSetProposalState = True
            Else
                gbSetProposalState = False
            End If
        End If
    End Function

    ''' <summary>
    ''' Records a new state for a production order position and returns the new
    ''' ProductionOrderPositionStateID. It returns 0 when the insert affected no row or when the
    ''' cost booking for a cost state fails; in the latter case the state row, history and planning
    ''' already written stay in place. cCalcPrice is ByRef: when passed as 0 it is filled from
    ''' gcGetProductionOrderCosts after the insert.
    ''' </summary>
    Public Shared Function glSetProductionOrderPosState(oClientInfo As ClientInfo, lProductionOrderID As Integer, lProductionOrderPosID As Integer, _
                                lStateID As Integer, cQuantity As Decimal, ByRef cCalcPrice As Decimal, _
                                Optional lParentStateID As Integer = 0, Optional lHistoryID As Integer = 0, Optional lHeadStateID As Integer = 0) As Integer

        Dim rsPos As Recordset
        Dim rsInfo As Recordset
        Dim lProductionOrderStateID As Integer
        Dim lReferenceProposalID As Integer
        Dim sSQL As String
        Dim bIsStart As Boolean
        Dim lStateIDTmp As Integer
        Dim lProductionStateID As Integer

        ' The history ID comes from the argument, else from the session cache, else from a newly
        ' created history.
        If lHistoryID = 0 Then
            lHistoryID = oClientInfo.oSessionCache.glGetValue("ProductionOrders", "Functions", "HistoryID", 0)
            If lHistoryID = 0 Then lHistoryID = glCreateProductionOrderHistory(oClientInfo)
        End If

        ' Without an explicit head state, the head state of the parent position state is
        ' inherited.
        If lHeadStateID = 0 Then
            lHeadStateID = glGetDBValue(oClientInfo, "HeadStateID", "tdProductionOrderPositionStates", "ProductionOrderPosID=" & lProductionOrderPosID & " AND ProductionOrderPositionStateID=" & lParentStateID)
        End If
        rsPos = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositions", "ProductionOrderPosID=" & lProductionOrderPosID)

        ' The ID is reserved before the insert so the same value can be written into history,
        ' planning, the reference link and the cost tables afterwards.
        lProductionOrderStateID = RecordID.glGetNextRecordID(oClientInfo, "tdProductionOrderPositionStates")
        ' True when lStateID is the start state configured for this position's component type;
        ' times and costs are created only on that state.
        bIsStart = glGetProductionStateID(oClientInfo, False, rsPos.Item("ComponentPosTypeID").lValue, wfEnumProductionStateTypes.wfStart) = lStateID
        'Statuseinträge anlegen
        sSQL = "INSERT tdProductionOrderPositionStates(ProductionOrderPositionStateID,ProductionOrderPosID,ProductionOrderID,StateID,Quantity,StateDate,CalcPrice,ParentPosStateID,HeadStateID)" & _
             "VALUES(" & lProductionOrderStateID & "," & lProductionOrderPosID & "," & lProductionOrderID & "," & lStateID & "," & _
             Str(cQuantity) & "," & gsDateTime2Sql(DateTime.Now) & "," & Str(cCalcPrice) & "," & lParentStateID & "," & lHeadStateID & ")"
        ' Str formats decimals with a period regardless of culture, which keeps the SQL literals
        ' valid. CalcPrice is written as passed in, and a price of 0 is replaced later by the
        ' computed one.
        If glDBExecute(oClientInfo, sSQL) > 0 Then

            ' History is written only after the insert succeeded, since it refers to the new state
            ' row.
            gbCreateProductionOrderHistoryPos(oClientInfo, lHistoryID, lProductionOrderID, lProductionOrderPosID, lProductionOrderStateID)

            If Not rsPos.EOF Then
                ' Only work-process positions entering the start state get time and cost rows,
                ' scaled to base units: 30 pieces on a ComponentBaseQuantity of 10 gives a factor
                ' of 3. ComponentBaseQuantity must be nonzero here, or the Decimal division
                ' throws.
                If rsPos("ComponentPosTypeID").lValue = wfEnumComponentPosTypes.wfComponentPosWorkProcess And bIsStart Then
                    gbCreateProductionOrderPositionTimes(oClientInfo, rsPos("ComponentPosID").lValue, lProductionOrderPosID, cQuantity / rsPos("ComponentBaseQuantity").cValue)
                    gbCreateProductionOrderPositionCosts(oClientInfo, rsPos("ComponentPosID").lValue, lProductionOrderPosID, cQuantity / rsPos("ComponentBaseQuantity").cValue)
                End If
            End If
            ' StateSet=-1 marks the position as having had a state set.
            glDBUpdate(oClientInfo, "tdProductionOrderPositions", "StateSet=-1", "ProductionOrderPosID=" & lProductionOrderPosID)
            ' The return value is set here, so later steps only need to overwrite it with 0 on
            ' failure.
            glSetProductionOrderPosState = lProductionOrderStateID
            gbDoProductionPlanning(oClientInfo, lProductionOrderID, lProductionOrderPosID, lStateID, Today, cQuantity, lProductionOrderStateID, False)
            ' ReferenceProductionOrderID names the order this position refers to; a header state
            ' of that order that matches this position state and quantity is linked back.
            lReferenceProposalID = glGetDBValue(oClientInfo, "ReferenceProductionOrderID", "tdProductionOrderPositions", "ProductionOrderPosID=" & lProductionOrderPosID)
            If lReferenceProposalID <> 0 Then
                lStateIDTmp = glGetHeaderStateIDFromPosStateID(oClientInfo, lStateID)
                ' Newest first, the first header state of the referenced order that has the mapped
                ' state and exactly this quantity and is not yet linked (ParentPOPosStateID 0)
                ' gets the new position state as parent. At most one row is linked.
                rsInfo = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderStates", "ProductionOrderID=" & lReferenceProposalID & " AND StateID=" & lStateIDTmp & " AND Quantity=" & Str(cQuantity), , "StateDate DESC")
                Do While Not rsInfo.EOF
                    If rsInfo("ParentPOPosStateID").lValue = 0 Then
                        glDBUpdate(oClientInfo, "tdProductionOrderStates", "ParentPOPosStateID=" & lProductionOrderStateID, "ProductionOrderStateID=" & rsInfo("ProductionOrderStateID").lValue)
                        Exit Do
                    Else
                        rsInfo.MoveNext()
                    End If
                Loop
            End If

            ' Pricing runs after the insert because gcGetProductionOrderCosts writes the computed
            ' CalcPrice onto the row with lProductionOrderStateID.
            If cCalcPrice = 0 Then
                cCalcPrice = gcGetProductionOrderCosts(oClientInfo, lProductionOrderID, lProductionOrderPosID, lStateID, lProductionOrderStateID, cQuantity)
            End If

            ' For cost states the cost booking also receives the confirm state of the same
            ' position type. If the booking fails the method returns 0, though the inserted state
            ' remains.
            If gbGetDBValue(oClientInfo, "IsCostState", "tdProductionStates", "StateID=" & lStateID) Then
                lProductionStateID = glGetDBValue(oClientInfo, "StateID", "tdProductionStates", "IsPosState=-1  and IsConfirm=-1  AND PosTypeID=" & rsPos("ComponentPosTypeID").lValue)

                If FunctionsCosts.gbSetStateCostOrderPos(oClientInfo, lProductionOrderID, lProductionOrderPosID, False, lStateID, lProductionStateID, False) = False Then
                    glSetProductionOrderPosState = 0
                    Exit Function
                Else
                End If
            Else
            End If
        Else
            glSetProductionOrderPosState = 0
        End If
    End Function

    ''' <summary>
    ''' Computes the cost of a state for a position (lProductionOrderPosID nonzero) or for the order
    ''' head, stores it as CalcPrice on the matching state row and returns it. For states not
    ''' flagged IsCostState nothing is computed, stored or raised, and the result is 0. Errors are
    ''' logged and rethrown.
    ''' </summary>
    Public Shared Function gcGetProductionOrderCosts(oClientInfo As ClientInfo, lProductionOrderID As Integer, _
                    lProductionOrderPosID As Integer, lStateID As Integer, _
                    lProductionOrderStateID As Integer, cQuantity As Decimal) As Decimal

        Dim lProductionProposalID As Integer
        Dim lComponentPosID As Integer
        Dim lProposalPosID As Integer
        Dim rsProposal As Recordset
        Dim rsTimeStates As Recordset
        Dim rsPos As Recordset
        Dim cCosts As Decimal
        Dim cCostsResult As Decimal
        Dim cPrice As Decimal
        Dim sSQL As String
        Dim sMessage As String = ""
        Dim oDO As DynamicObject
        Try
            If gbGetDBValue(oClientInfo, "IsCostState", "tdProductionStates", "StateID=" & lStateID) Then
                lProductionProposalID = glGetDBValue(oClientInfo, "ProductionProposalID", "tdProductionOrders", "ProductionOrderID=" & lProductionOrderID)
                ' For a head, lComponentPosID stays 0 and the proposal position comes from the
                ' order row.
                If lProductionOrderPosID <> 0 Then
                    lComponentPosID = glGetDBValue(oClientInfo, "ComponentPosID", "tdProductionOrderPositions", "ProductionOrderPosID=" & lProductionOrderPosID)
                    lProposalPosID = glGetDBValue(oClientInfo, "ProposalPosID", "tdProductionOrderPositions", "ProductionOrderPosID=" & lProductionOrderPosID)
                Else
                    lProposalPosID = glGetDBValue(oClientInfo, "ProposalPosID", "tdProductionOrders", "ProductionOrderiD=" & lProductionOrderID)
                End If
                'Vorganskopfinformationen
                rsProposal = dorrador.BusinessTasks.Manufacturing.ProductionProposals.Functions.grsGetProposal(oClientInfo, lProductionProposalID, lComponentPosID, lProposalPosID)
                'Materialkosten sind nur bei Position möglich.
                If lProductionOrderPosID <> 0 Then
                    rsPos = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositions", "ProductionOrderPosID=" & lProductionOrderPosID)
                    If Not rsPos.EOF Then
                        ' The type ID is read again from the database although rsPos holds the
                        ' same row. Types other than 1, 2 and 3 leave the result at 0 before the
                        ' event.
                        Select Case glGetDBValue(oClientInfo, "ComponentPosTypeID", "tdProductionOrderPositions", "ProductionOrderPosID=" & lProductionOrderPosID)
                            Case 1 'Material, Sonstiges, Zeit
                                Dim lReferenceOrderID As Integer = glGetDBValue(oClientInfo, "ReferenceProductionOrderID", "tdProductionOrderPositions", _
                                  "ProductionOrderPosID=" & lProductionOrderPosID)

                                ' Positions backed by a reference order carry no material cost of
                                ' their own, only state costs; cCosts is then still 0 from its
                                ' declaration.
                                If lReferenceOrderID = 0 Then
                                    cCosts = 0
                                    'Materialstückkosten aus dem Artikelstammsatz
                                    If gbGetDBValue(oClientInfo, "DivisionDependency", "tdProducts", "ProductID=" & rsPos("ReferenceKeyID").lValue) Then
                                        cPrice = gcGetDBValue(oClientInfo, "ValuationPrice", "tdProductStockInfo", _
                                                              "ProductID=" & rsPos("ReferenceKeyID").lValue & " AND VariantID=" & rsPos("ReferenceKeyVariantID").lValue & _
                                                              " AND DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr)
                                    Else
                                        cPrice = gcGetDBValue(oClientInfo, "ValuationPrice", "tdProductStockInfo", _
                                                              "ProductID=" & rsPos("ReferenceKeyID").lValue & " AND VariantID=" & rsPos("ReferenceKeyVariantID").lValue & _
                                                              " AND DivisionNr=0")
                                    End If
                                    ' Example: a ValuationPrice of 2.50 times quantity 4 gives
                                    ' 10.00 of material cost, to which the state costs are then
                                    ' added.
                                    cCosts = cPrice * cQuantity
                                End If
                                cCostsResult = cCosts + gcGetProductionOrderStateCosts(oClientInfo, lProductionOrderID, lProductionOrderPosID, cQuantity, lStateID, True)
                            Case 2 'Artikel
                                If gbGetDBValue(oClientInfo, "DivisionDependency", "tdProducts", "ProductID=" & rsPos("ReferenceKeyID").lValue) Then
                                    cPrice = gcGetDBValue(oClientInfo, "ValuationPrice", "tdProductStockInfo", _
                                                          "ProductID=" & rsPos("ReferenceKeyID").lValue & " AND VariantID=" & rsPos("ReferenceKeyVariantID").lValue & _
                                                          " AND DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr)
                                Else
                                    cPrice = gcGetDBValue(oClientInfo, "ValuationPrice", "tdProductStockInfo", _
                                                          "ProductID=" & rsPos("ReferenceKeyID").lValue & " AND VariantID=" & rsPos("ReferenceKeyVariantID").lValue & _
                                                          " AND DivisionNr=0")
                                End If
                                ' Articles are valued at price times quantity only, without state
                                ' costs.
                                cCostsResult = cPrice * cQuantity

                            Case 3 'Bereich Personaleinsatz
                                ' Personnel costs are calculated only when the proposal enables
                                ' CalcWorkProcessCosts; otherwise the result stays 0.
                                If rsProposal("CalcWorkProcessCosts").bValue Then
                                    rsTimeStates = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositionStateTimes popst INNER JOIN tdProductionOrderPositionTimes popt ON popst.PosTimeID=popt.OrderPosTimeID", "ProductionOrderPosStateID=" & lGetProductionOrderTimeStateID(oClientInfo, lProductionOrderStateID))
                                    cCostsResult = 0
                                    Do While Not rsTimeStates.EOF
                                        If rsTimeStates("WagePerTime").cValue <> 0 Then
                                            ' Each time entry costs its wage rate times the value
                                            ' gcTimeValue returns for TimeValue in WageTimeUnit,
                                            ' for example 30 × 1.5 = 45. Entries with a wage of 0
                                            ' are skipped and write no cost row.
                                            cCosts = rsTimeStates("WagePerTime").cValue * gcTimeValue(oClientInfo, rsTimeStates("TimeValue").cValue, rsTimeStates("WageTimeUnit").sValue)
                                            cCostsResult = cCostsResult + cCosts
                                            sSQL = "INSERT INTO tdProductionOrderPositionStateCosts(POPosStateCostID,ProductionOrderPosStateID, CostTypeID, CostValue, ResourceID, IsResourceCost, IsTimeCost)" & _
                                               " VALUES(" & glGetNextRecordID(oClientInfo, "tdProductionOrderPositionStateCosts") & "," & lProductionOrderStateID & "," & rsTimeStates("CostTypeID").lValue & ","
                                            sSQL = sSQL & Str(cCosts) & "," & rsTimeStates("ResourceID").lValue & "," & rsTimeStates("IsResourceTime").lValue & "," & "-1)"
                                            ' A cost row that was not inserted aborts the
                                            ' calculation. The exception reaches the catch below,
                                            ' which logs and rethrows it, and rows inserted for
                                            ' earlier entries stay.
                                            If glDBExecute(oClientInfo, sSQL) = 0 Then
                                                Throw New Exception("SQL Statement : " & sSQL & " wurde nicht ausgeführt")
                                            End If
                                        End If
                                        rsTimeStates.MoveNext()
                                    Loop
                                    ' The other state costs of the position state are added to the
                                    ' time costs.
                                    cCostsResult = cCostsResult + cGetProductionOrderPosStatesCosts(oClientInfo, lProductionOrderID, lProductionOrderPosID, lProductionOrderStateID, cQuantity)
                                End If
                                'Arbeitszeit ist kapazitätsneutral
                        End Select
                    End If

                    ' Handlers of CalcProductionOrderPositionCosts receive the order, position,
                    ' quantity and computed price.
                    oDO = New DynamicObject
                    oDO.Prop("ProductionOrderID") = lProductionOrderID
                    oDO.Prop("ProductionOrderPosID") = lProductionOrderPosID
                    oDO.Prop("Quantity") = cQuantity
                    oDO.Prop("CalcPrice") = cCostsResult
                    ' Handlers may change CalcPrice. The value after the event is both stored and
                    ' returned. A refusing handler only adds an error, and the price is still stored.
                    If gbRaiseBeforeEventObject(oClientInfo, "ProductionOrder", "CalcProductionOrderPositionCosts", "", oDO, sMessage) = False Then
                        oClientInfo.oErrors.bAdd(0, sMessage, "", wfEnumErrorTypes.wfErrorTypeError, 0)
                    End If

                    cCostsResult = oDO.cProp("CalcPrice", 0)
                    glDBUpdate(oClientInfo, "tdProductionOrderPositionStates", "CalcPrice=" & Str(oDO.cProp("CalcPrice", 0)), "ProductionOrderPositionStateID=" & lProductionOrderStateID)
                Else 'Kopf
                    ' The order row only serves to check that the order exists; if it does not,
                    ' the price stays 0 before the event.
                    rsPos = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrders", "ProductionOrderID=" & lProductionOrderID)
                    If Not rsPos.EOF Then
                        cCostsResult = gcGetProductionOrderStateCosts(oClientInfo, lProductionOrderID, lProductionOrderPosID, cQuantity, lStateID, True)
                    End If

                    ' The head event also passes the proposal's CalculationSchemeID.
                    oDO = New DynamicObject
                    oDO.Prop("ProductionOrderID") = lProductionOrderID
                    oDO.Prop("ProductionOrderPosID") = 0
                    oDO.Prop("Quantity") = cQuantity
                    oDO.Prop("CalcPrice") = cCostsResult
                    oDO.Prop("CalculationSchemeID") = rsProposal("CalculationSchemeID").lValue
                    If gbRaiseBeforeEventObject(oClientInfo, "ProductionOrder", "CalcProductionOrderCosts", "", oDO, sMessage) = False Then
                        oClientInfo.oErrors.bAdd(0, sMessage, "", wfEnumErrorTypes.wfErrorTypeError, 0)
                    End If

                    cCostsResult = oDO.cProp("CalcPrice", 0)
                    ' For a head, lProductionOrderStateID identifies a row of
                    ' tdProductionOrderStates rather than a position state.
                    glDBUpdate(oClientInfo, "tdProductionOrderStates", "CalcPrice=" & Str(oDO.cProp("CalcPrice", 0)), "ProductionOrderStateID=" & lProductionOrderStateID)
                End If
            End If
            ' Non-cost states reach this line with 0.
            Return cCostsResult
        Catch ex As Exception
            ' The method name is logged before the exception is rethrown, so the caller still sees
            ' the failure.
            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gcGetProductionOrderCosts:" & ex.Message)
            Throw ex
        End Try
    End Function

#End Region

End Class
