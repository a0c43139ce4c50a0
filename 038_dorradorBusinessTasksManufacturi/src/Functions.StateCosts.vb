' Computes production order costs per state and writes state-cost and state-time rows, all through
' database helpers reached via oClientInfo. The private routine prorates a position's cost rows to
' a quantity and copies each row into tdProductionOrderPositionStateCosts. The public cost
' function prices a quantity at a state from the stored state rows, then adds costs either from a
' referenced production order or, when dissolving, from child positions by recursion. The time
' setter lets a before-event handler adjust the values, then updates or inserts one time row.
Imports dorrador.Sys.Data, dorrador.Sys.Tools, dorrador.Sys.Main
Imports dorrador.BusinessTasks.PurchaseOrders.Functions
Imports dorrador.BusinessTasks.Logistics.Stock
Imports dorrador.BusinessTasks.Logistics
Imports dorrador.BusinessTasks.Basic.BaseProductUnit
Imports dorrador.BusinessTasks.Basic.EventFunctions
Imports dorrador.BusinessTasks.Manufacturing.ProductionOrderFunctions
Partial Public Class Functions

#Region "Private"
    ''' <summary>
    ''' Returns the share of the position's total costs for cQuantity and also inserts one
    ''' state-cost row per joined cost row. The divisor comes from the next state found by
    ''' glGetProductionOrderNextStateID, not from lProductionOrderPosStateID, which is used only as
    ''' the owner of the inserted rows. Every call inserts a new set of rows.
    ''' </summary>
    Private Shared Function cGetProductionOrderPosStatesCosts(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Int32, ByVal lProductionOrderPosID As Int32, ByVal lProductionOrderPosStateID As Int32, ByVal cQuantity As System.Decimal) As System.Decimal
        Try
            Dim lProductionOrderPosNextStateID As Int32
            Dim cPositionStateQty As System.Decimal
            Dim cCosts As System.Decimal
            Dim rs As Recordset
            Dim sSql As String
            lProductionOrderPosNextStateID = glGetProductionOrderNextStateID(oClientInfo, lProductionOrderID, lProductionOrderPosID, 0, False)

            'Alle Kosten zum aktuellen Status ermitteln
            cPositionStateQty = gcGetDBValue(oClientInfo, "Quantity", "tdProductionOrderPositionStates", "ProductionOrderPosID=" & lProductionOrderPosID & " AND StateID=" & lProductionOrderPosNextStateID, 0, wfEnumDataSources.wfDataSourceData)
            ' Sums CostValue over all cost rows of the position, whatever their type, with 0
            ' passed as the default.
            cCosts = gcGetDBValue(oClientInfo, "Sum(CostValue) as SumCostValue", "tdProductionOrderPositionCosts ", "ProductionOrderPosID=" & lProductionOrderPosID, 0, wfEnumDataSources.wfDataSourceData)

            If cPositionStateQty <> 0 Then
                ' Example: total costs 200, state quantity 50 and cQuantity 5 give 20. With a
                ' state quantity of 0 the return value stays at the Decimal default of 0.
                cGetProductionOrderPosStatesCosts = (cCosts / cPositionStateQty) * cQuantity
            End If

            'Jetzt noch die Kosen für den aktuellen Status und die Menge
            rs = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositionCosts inner join tdCostTypes on tdProductionOrderPositionCosts.CostTypeID = tdCostTypes.CostTypeID", "ProductionOrderPosID=" & lProductionOrderPosID, "", "", wfEnumDataSources.wfDataSourceData)
            While Not rs.EOF
                sSql = "INSERT INTO tdProductionOrderPositionStateCosts(POPosStateCostID,ProductionOrderPosStateID, CostTypeID, CostValue, ResourceID, IsResourceCost) VALUES("
                ' Each inserted row takes a fresh key from RecordID before its values are
                ' appended.
                sSql = sSql & RecordID.glGetNextRecordID(oClientInfo, "tdProductionOrderPositionStateCosts") & "," & lProductionOrderPosStateID & "," & rs.Fields("CostTypeID").lValue & ","
                ' Each cost row gets the same share as the total, e.g. CostValue 120 with state
                ' quantity 40 and cQuantity 10 gives 30, and 0 when the state quantity is 0. Str
                ' always writes a period as the decimal separator, so the SQL text does not depend
                ' on the culture.
                sSql = sSql & Str(If(cPositionStateQty <> 0, (rs.Fields("CostValue").cValue / cPositionStateQty) * cQuantity, 0D)) & ","
                sSql = sSql & rs.Fields("ResourceID").lValue & "," & rs.Fields("IsResourceCost").lValue & ")"

                ' Zero affected rows count as failure. The Catch logs and rethrows, and rows
                ' inserted in earlier passes of this loop are not undone here.
                If DataMethods2.glDBExecute(oClientInfo, sSql) = 0 Then
                    Throw New System.Exception("SQL Statement : " & sSql & " wurde nicht ausgeführt")
                End If


                rs.MoveNext()
            End While

            ' The recordset is closed only on the normal path.
            rs.Close()

        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.cGetProductionOrderPosStatesCosts:" & ex.Message)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Walks up ParentPosStateID links from a position state until it reaches one whose production
    ''' state has IsConfirm set, and returns that position-state ID. Example: state 7 is not
    ''' confirming and its parent 5 is, so the result is 5. It returns 0 when a state has no parent,
    ''' and also when an error is logged.
    ''' </summary>
    Private Shared Function lGetProductionOrderTimeStateID(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderStateID As Int32) As Int32
        Try

        Dim lProdOrderStateID As Int32
        Dim lParentPosStateID As Int32
        Dim bIsConfirm As Boolean

        ' Maps the position-state row to its production state ID, with 0 if the row is missing.
        lProdOrderStateID = glGetDBValue(oClientInfo, "StateID", "tdProductionOrderPositionStates", "ProductionOrderPositionStateID=" & lProductionOrderStateID, 0, wfEnumDataSources.wfDataSourceData)
        bIsConfirm = gbGetDBValue(oClientInfo, "IsConfirm", "tdProductionStates", "StateID=" & lProdOrderStateID, False, wfEnumDataSources.wfDataSourceData)
        If bIsConfirm Then lGetProductionOrderTimeStateID = lProductionOrderStateID : Exit Function

        lParentPosStateID = glGetDBValue(oClientInfo, "ParentPosStateID", "tdProductionOrderPositionStates", "ProductionOrderPositionStateID=" & lProductionOrderStateID, 0, wfEnumDataSources.wfDataSourceData)
        If lParentPosStateID <> 0 Then
            lGetProductionOrderTimeStateID = lGetProductionOrderTimeStateID(oClientInfo, lParentPosStateID)
        Else
            lGetProductionOrderTimeStateID = 0
            Exit Function
        End If
        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.cGetProductionOrderTimeStateID:" & ex.Message)

        End Try
    End Function

#End Region

#Region "Public"
    ''' <summary>
    ''' Prices cQuantity at state lStateID. The unit cost is SUM(CalcPrice) divided by SUM(Quantity)
    ''' over the matching state rows, e.g. 300 / 30 × 4 = 40. To that it adds the cost of a
    ''' referenced order or, with bDissolve, of the child positions. If an exception is logged, the
    ''' function returns 0 because the final assignment is skipped.
    ''' </summary>
    Public Shared Function gcGetProductionOrderStateCosts(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Int32, ByVal lProductionOrderPosID As Int32, ByVal cQuantity As System.Decimal, ByVal lStateID As Int32, ByVal bDissolve As Boolean) As System.Decimal
        Try
            Dim cCosts As System.Decimal
            Dim cCurrentQuantity As System.Decimal
            Dim cCalcQuantity As System.Decimal
            Dim lPosTypeStateID As Int32
            Dim lReferenceProductionOrderID As Int32

            ' A nonzero Int32 converts to True. With position 0, a header-level call, the
            ' position's own cost is skipped and the sum starts at 0.
            If lProductionOrderPosID Then
                cCosts = gcGetDBValue(oClientInfo, "SUM(CalcPrice)", "tdProductionOrderPositionStates", "ProductionOrderID=" & lProductionOrderID & " AND ProductionOrderPosID=" & lProductionOrderPosID & " AND StateID=" & lStateID, 0, wfEnumDataSources.wfDataSourceData)
                cCurrentQuantity = gcGetDBValue(oClientInfo, "SUM(Quantity)", "tdProductionOrderPositionStates", "ProductionOrderID=" & lProductionOrderID & " AND ProductionOrderPosID=" & lProductionOrderPosID & " AND StateID=" & lStateID, 0, wfEnumDataSources.wfDataSourceData)

                If cCurrentQuantity <> 0 Then
                    cCalcQuantity = (cCosts / cCurrentQuantity) * cQuantity
                Else
                    cCalcQuantity = 0
                End If

                'Wenn die Position einen Reservierten Fertigungsauftrag besitzt, dann werden die Kosten aus dem Reservierten Fertigungsauftrag übernommen
            End If


            ' With lProductionOrderPosID 0 this looks up position 0 and normally yields the
            ' default 0.
            lReferenceProductionOrderID = glGetDBValue(oClientInfo, "ReferenceProductionOrderID", "tdProductionOrderPositions", "ProductionOrderPosID=" & lProductionOrderPosID, 0, wfEnumDataSources.wfDataSourceData)

            ' A referenced order replaces child dissolution, so children are not walked when a
            ' reference exists. The referenced order is priced at header level (position 0) for
            ' cQuantity times ComponentBaseQuantity, e.g. 4 × 2.5 = 10, at the header state mapped
            ' from lStateID.
            If lReferenceProductionOrderID Then
                'Überprüfen ob der Status des Reservierten Fertigungsauftrags überhaupt hier zur Verfügung steht!
                cCalcQuantity = cCalcQuantity + gcGetProductionOrderStateCosts(oClientInfo, lReferenceProductionOrderID, 0, (cQuantity * gcGetDBValue(oClientInfo, "ComponentBaseQuantity", "tdProductionOrderPositions", "ProductionOrderPosID=" & lProductionOrderPosID, 0, wfEnumDataSources.wfDataSourceData)), glGetHeaderStateIDFromPosStateID(oClientInfo, lStateID), bDissolve)
            Else
                'Auflösung der Kinder des Fertigungsauftrags
                If bDissolve Then
                    Dim rs As Recordset
                    ' Selects only direct children. For a header call with position 0, these are
                    ' the positions whose ParentID is 0.
                    rs = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositions", "ProductionOrderID=" & lProductionOrderID & " AND ParentID=" & lProductionOrderPosID, "", "", wfEnumDataSources.wfDataSourceData)
                    While Not rs.EOF

                        'ok Status finden und im Child weitermachen
                        lPosTypeStateID = glGetPosTypeStateIDFromPosStateID(oClientInfo, lStateID, rs.Fields("ComponentPosTypeID").lValue)

                        ' Component positions recurse with bDissolve False, so only their own cost
                        ' and any referenced order count. Other position types recurse with True
                        ' and expand their own children. Quantities multiply down the levels, e.g.
                        ' 4 × 2 × 3 = 24 at the third level.
                        If rs.Fields("ComponentPosTypeID").lValue = wfEnumComponentPosTypes.wfComponentPosComponent Then
                            'Teilefertigungsauftrag
                            cCalcQuantity = cCalcQuantity + gcGetProductionOrderStateCosts(oClientInfo, lProductionOrderID, rs.Fields("ProductionOrderPosID").lValue, (cQuantity * rs.Fields("ComponentBaseQuantity").cValue), lPosTypeStateID, False)
                        Else
                            cCalcQuantity = cCalcQuantity + gcGetProductionOrderStateCosts(oClientInfo, lProductionOrderID, rs.Fields("ProductionOrderPosID").lValue, (cQuantity * rs.Fields("ComponentBaseQuantity").cValue), lPosTypeStateID, True)
                        End If
                        rs.MoveNext()
                    End While
                    rs.Close()
                End If


            End If

            gcGetProductionOrderStateCosts = cCalcQuantity

        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in wfProductionOrders.gcGetProductionOrderStateCosts:" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Packs the arguments into a DynamicObject so a before-event handler can inspect or change
    ''' them. All later SQL uses the object's values, not the parameters. It updates the time row
    ''' when PosStateTimeID is nonzero, which is the default 0 case otherwise, and inserts a row in
    ''' that case. It returns True only when at least one row is affected, and False on zero rows or
    ''' a logged exception.
    ''' </summary>
    Public Shared Function gbSetProductionOrderPosStateTime(ByVal oClientInfo As ClientInfo, ByVal lPosTimeID As Int32, ByVal lPosStateID As Int32, ByVal dtStartDate As Date, ByVal dtEndDate As Date, ByVal cTimeValue As Decimal, ByVal cQuantity As Decimal, Optional ByVal lPosStateTimeID As Int32 = 0) As Boolean
        Dim obj As DynamicObject
        Dim sErrMsg As String = ""
        Dim sSql As String
        Try
            obj = New DynamicObject
            obj.Prop("PosTimeID") = lPosTimeID
            obj.Prop("PosStateID") = lPosStateID
            obj.Prop("StartDate") = dtStartDate
            obj.Prop("EndDate") = dtEndDate
            obj.Prop("TimeValue") = cTimeValue
            obj.Prop("Quantity") = cQuantity
            obj.Prop("PosStateTimeID") = lPosStateTimeID

            ' A handler that returns False aborts through the exception. The Catch logs it and the
            ' Boolean result stays False.
            If Not SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ProductionOrder", "SetProductionOrderPosStateTime", "", obj, sErrMsg) Then
                Throw New System.Exception("RaiseBeforeEvent:" & sErrMsg)
            End If

            'Wenn die ID vom Status vorhanden ist, dann Update 
            If obj.lProp("PosStateTimeID", 0) <> 0 Then
                ' Str always uses a period for decimals and gsDate2Sql formats the dates. Missing
                ' properties fall back to 0 and Date.MinValue.
                sSql = "UPDATE tdProductionOrderPositionStateTimes SET TimeValue=" & Str(obj.cProp("TimeValue", 0)) & ", StartDate=" & gsDate2Sql(obj.dtProp("StartDate", Date.MinValue))
                sSql = sSql & ", EndDate=" & gsDate2Sql(obj.dtProp("EndDate", Date.MinValue)) & ", Quantity=" & Str(obj.cProp("Quantity", 0)) & " WHERE "
                ' The key column in this table is StatePosTimeID, matched against the object's
                ' PosStateTimeID.
                sSql = sSql & "StatePosTimeID=" & obj.lProp("PosStateTimeID", 0)
            Else
                ' The new key is stored back into the object before the INSERT text is built from
                ' it.
                obj.Prop("PosStateTimeID") = RecordID.glGetNextRecordID(oClientInfo, "tdProductionOrderPositionStateTimes")
                sSql = "INSERT tdProductionOrderPositionStateTimes(StatePosTimeID,ProductionOrderPosStateID,StartDate,EndDate,TimeValue,PosTimeID,Quantity) VALUES("
                sSql = sSql & obj.lProp("PosStateTimeID", 0) & "," & obj.lProp("PosStateID", 0) & ","
                sSql = sSql & gsDate2Sql(obj.dtProp("StartDate", Date.MinValue)) & "," & gsDate2Sql(obj.dtProp("EndDate", Date.MinValue)) & "," & Str(obj.cProp("TimeValue", 0)) & "," & obj.lProp("PosTimeID", 0) & "," & Str(obj.cProp("Quantity", 0)) & ")"
            End If

            If DataMethods2.glDBExecute(oClientInfo, sSql) > 0 Then
                gbSetProductionOrderPosStateTime = True
            Else
                gbSetProductionOrderPosStateTime = False
                Exit Function
            End If
        Catch ex As Exception
            ' The log shows the original parameter IDs, not any values a handler may have changed.
            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gbSetProductionOrderPosStateTime:" & "PosTimeID=" & lPosTimeID & " PosStateID=" & lPosStateID & " : " & ex.Message)
        End Try
    End Function

#End Region

End Class
