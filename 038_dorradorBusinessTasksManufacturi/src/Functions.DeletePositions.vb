' Deletes production order positions along with the rows in other tables that refer to them, and
' moves a position up or down among its siblings. The four-argument gbDeleteProductionOrderPos
' either removes a whole subtree, which it hands to the recursive overload, or removes a single
' position and moves its children up one level. Both delete paths clear follow-up orders, position
' states, print states, product planning, work plans and history by position ID. They then
' renumber PosIndex from 1 among the siblings affected. gbSetNewIndex swaps PosIndex with the
' neighbour directly above or below, which relies on that gap-free numbering; each function
' catches and logs its own exceptions and reports failure as False.
Imports wfSysData.DBField
Imports dorrador.BusinessTasks.Manufacturing.Components.PublicEnums
Imports dorrador.Sys.Data.PublicEnums
Imports wfSysMain.PublicEnums
Imports dorrador.Sys.Tools.StringFunctions
Imports wfSysTools.Collections

Partial Public Class Functions
    'gbDeleteProductionOrderPos
    '##ModelId=43DB71DF003C
    Public Shared Function gbDeleteProductionOrderPos(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lProductionOrderID As Integer _
                                                      , ByVal lProductionOrderPosID As Integer, ByVal lDeleteTypeID As Components.PublicEnums.wfEnumComponentDeleteTypes) As Boolean
        ' wfWithStructure removes the whole subtree. wfOnlyPosition moves
        ' the direct children up to the position's parent and removes only the position and
        ' its dependent rows.
        Try
            ' A delete type other than the two handled falls through the Select without deleting
            ' anything, and the function still returns True.
            Select Case lDeleteTypeID
                Case wfEnumComponentDeleteTypes.wfWithStructure
                    ' Three arguments resolve to the recursive overload with lParentID 0. That
                    ' overload catches and logs its own errors, and a False result is passed
                    ' on here.
                    If Not gbDeleteProductionOrderPos(oClientInfo, lProductionOrderID, lProductionOrderPosID) Then Return False
                Case wfEnumComponentDeleteTypes.wfOnlyPosition
                    Dim lindex As Integer
                    Dim lParentID As Integer
                    Dim orsProductionOrderPos As Sys.Data.Recordset
                    Dim orsChildPos As Sys.Data.Recordset
                    Dim orsWorkPlanPositions As Sys.Data.Recordset
                    Dim orsResourcePlanning As Sys.Data.Recordset
                    Dim orsHistoryPositions As Sys.Data.Recordset
                    'Parent der zu löschenden Position ermitteln und speichern
                    lParentID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "ParentID", "tdProductionOrderPositions", "ProductionOrderID=" & lProductionOrderID & " AND ProductionOrderPosID=" & lProductionOrderPosID, 0, wfEnumDataSources.wfDataSourceData)
                    'alle untergeordneten Positionen zur eigenenen laufenden Ebene hinzufügen
                    orsChildPos = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositions", "ProductionOrderID=" & lProductionOrderID & " AND ParentID=" & lProductionOrderPosID, "", "PosIndex", wfEnumDataSources.wfDataSourceData)
                    ' Children are reattached before the position row is deleted, so none is left
                    ' pointing at a removed parent. They keep their old PosIndex values here, and
                    ' the numbering is repaired further down.
                    Do While Not orsChildPos.EOF
                        'ParentID ändern
                        Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdProductionOrderPositions", "ParentID=" & lParentID _
                                                        , "ProductionOrderPosID=" & orsChildPos.Fields("ProductionOrderPosID").lValue)
                        orsChildPos.MoveNext()
                    Loop
                    orsChildPos.Close()
                    'Daten der zu löschenden Position ermitteln
                    orsProductionOrderPos = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositions", "ProductionOrderID=" & lProductionOrderID & " AND ProductionOrderPosID=" & lProductionOrderPosID, "", "", wfEnumDataSources.wfDataSourceData)
                    'Eigene Folgeauftragspositionen ebenfalls löschen
                    If orsProductionOrderPos.Fields("ReferenceProductionOrderID").lValue <> Nothing Then gbDeleteProductionOrder(oClientInfo, orsProductionOrderPos.Fields("ReferenceProductionOrderID").lValue)
                    'AtDOPS-Tabelle säubern
                    Call bDeleteProductionOrderPosStates(oClientInfo, orsProductionOrderPos.Fields("ProductionOrderPosID").lValue, 0)
                    'PrintStates-Tabelle säubern
                    Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdProductionOrderPrintStates", "ProductionOrderPosID=" & orsProductionOrderPos.Fields("ProductionOrderPosID").lValue)
                    'DOP löschen
                    Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdProductionOrderPositions", "ProductionOrderPosID=" & orsProductionOrderPos.Fields("ProductionOrderPosID").lValue)
                    'Ressourcenplanungen löschen
                    Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdProductPlanning", "OrderPosID=" & lProductionOrderPosID & " AND PlanningType=2 AND MainPosID=" & lProductionOrderID)
                    '### Ende der Abarbeitung einer Auftragsposition ###
                    orsProductionOrderPos.Close()
                    ' Renumbering runs over all children of the former parent, including the
                    ' promoted ones, ordered by their old PosIndex. Example: parent P has A(1),
                    ' X(2), B(3), and X has C(1), D(2). Deleting X only gives the order A/C(1),
                    ' D(2), B(3), so the result is A,C,D,B or C,A,D,B numbered 1 to 4. Ties keep
                    ' whatever order the database returns, and the promoted children are not
                    ' placed in X's old slot.
                    lindex = 1
                    'Untergeordnete Positionen neu indizieren
                    orsChildPos = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositions", "ProductionOrderID=" & lProductionOrderID & " AND ParentID=" & lParentID, "", "PosIndex", wfEnumDataSources.wfDataSourceData)
                    Do While Not orsChildPos.EOF
                        Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdProductionOrderPositions", "PosIndex=" & lindex _
                                                        , "ProductionOrderPosID=" & orsChildPos.Fields("ProductionOrderPosID").lValue)
                        lindex = lindex + 1
                        orsChildPos.MoveNext()
                    Loop
                    orsChildPos.Close()
                    'Arbeitspläne löschen
                    orsWorkPlanPositions = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdWorkPlanPositions", "ProductionOrderPosID=" & lProductionOrderPosID, "", "", wfEnumDataSources.wfDataSourceData)
                    ' Only the WorkPlanID of the first work plan position found is used to delete
                    ' from tdWorkPlans.
                    If Not orsWorkPlanPositions.EOF Then
                        Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdWorkPlans", "WorkPlanID=" & orsWorkPlanPositions.Fields("WorkPlanID").lValue)
                    End If
                    ' For each work plan position, its resource planning is removed first while
                    ' ResourcePlanID can still be read from the row, and then the row and its
                    ' times are deleted.
                    Do While Not orsWorkPlanPositions.EOF
                        'Ressourcenabwicklung löschen
                        Call BusinessTasks.Resources.ToolFunctions.gbDeletePlanning(oClientInfo, orsWorkPlanPositions.Fields("ResourcePlanID").lValue)
                        'Arbeitsplanposition löschen
                        Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdWorkPlanPositions", "WorkPlanPosID=" & orsWorkPlanPositions.Fields("WorkPlanPosID").lValue)
                        Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdWorkPlanPositionTimes", "WorkPlanPosID=" & orsWorkPlanPositions.Fields("WorkPlanPosID").lValue)
                        orsWorkPlanPositions.MoveNext()
                    Loop
                    orsWorkPlanPositions.Close()
                    'HistoryTables säubern
                    orsHistoryPositions = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "HistoryID", "tdProductionOrderHistoryPositions", "ProductionOrderPosID=" & lProductionOrderPosID, "HistoryID", "", wfEnumDataSources.wfDataSourceData)
                    ' A history header is deleted only when no other position still links to it.
                    ' The count excludes this position because its own link rows are removed only
                    ' after the loop.
                    Do While Not orsHistoryPositions.EOF
                        If Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tdProductionOrderHistoryPositions", "ProductionOrderPosID<>" & lProductionOrderPosID & " AND HistoryID=" & orsHistoryPositions.Fields("HistoryID").lValue, "*", wfEnumDataSources.wfDataSourceData) = 0 Then
                            Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdProductionOrderHistory", "HistoryID=" & orsHistoryPositions.Fields("HistoryID").lValue)
                        End If
                        orsHistoryPositions.MoveNext()
                    Loop
                    orsHistoryPositions.Close()
                    Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdProductionOrderHistoryPositions", "ProductionOrderPosID=" & lProductionOrderPosID)
                    ' Cost and time rows are keyed by state ID, so they are deleted per state
                    ' before the states themselves go at the next delete.
                    orsResourcePlanning = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositionStates", "ProductionOrderPosID=" & lProductionOrderPosID, "", "", wfEnumDataSources.wfDataSourceData)
                    Do While Not orsResourcePlanning.EOF
                        Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdProductionOrderPositionStateCosts", "ProductionOrderPosStateID=" & orsResourcePlanning.Fields("ProductionOrderPositionStateID").lValue)
                        Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdProductionOrderPositionStateTimes", "ProductionOrderPosStateID=" & orsResourcePlanning.Fields("ProductionOrderPositionStateID").lValue)
                        orsResourcePlanning.MoveNext()
                    Loop
                    orsResourcePlanning.Close()

                    Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdProductionOrderPositionStates", "ProductionOrderPosID=" & lProductionOrderPosID)
                    ' The remaining dependent tables are cleared by position ID. Serial/charge
                    ' references are removed whether this position is their target or their
                    ' source.
                    Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdProductionOrderPositionCosts", "ProductionOrderPosID=" & lProductionOrderPosID)
                    Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdProductionOrderPositionTimes", "ProductionOrderPosID=" & lProductionOrderPosID)
                    Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdProductionOrderPosCharges", "OrderPosID=" & lProductionOrderPosID)
                    Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdProductionOrderPosSerialNumbers", "OrderPosID=" & lProductionOrderPosID)
                    Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdProductionOrderSerialChargeReferences", "TargetProductionOrderPosID=" & lProductionOrderPosID)
                    Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdProductionOrderSerialChargeReferences", "SourceProductionOrderPosID=" & lProductionOrderPosID)
            End Select
            'mit true zurückkehren
            gbDeleteProductionOrderPos = True
        Catch ex As Exception
            'false setzen
            gbDeleteProductionOrderPos = False
            'Fehlermeldung
            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gbDeleteProductionOrderPos ID:" & lProductionOrderPosID & vbCrLf & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Recursive overload. A lParentID of 0 (Nothing) means top mode, which selects the single
    ''' named position. Any other value selects all children of lParentID. Callers that omit the
    ''' fourth argument get top mode.
    ''' </summary>
    Public Shared Function gbDeleteProductionOrderPos(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lProductionOrderID As Integer _
                                                    , ByVal lProductionOrderPosID As Integer, Optional ByVal lParentID As Integer = Nothing) As Boolean
        Dim lindex As Integer
        Dim lParentCurID As Integer
        Dim orsProductionOrderPos As Sys.Data.Recordset
        Dim orsChildPos As Sys.Data.Recordset
        Dim orsWorkPlanPositions As Sys.Data.Recordset
        Dim orsHistoryPositions As Sys.Data.Recordset
        Dim sSql As String

        Try
            'Daten der zu löschenden Position ermitteln
            If lParentID = Nothing Then
                ' In top mode the query matches by ProductionOrderPosID, so it returns at most one
                ' row and the ORDER BY has no effect.
                sSql = "SELECT * FROM tdProductionOrderPositions WHERE ProductionOrderID =" & lProductionOrderID & " AND ProductionOrderPosID=" & lProductionOrderPosID & " ORDER BY PosIndex"
            Else
                ' In recursive mode lParentID equals lProductionOrderPosID, so this selects the
                ' direct children of the position being processed.
                sSql = "SELECT * FROM tdProductionOrderPositions WHERE ProductionOrderID =" & lProductionOrderID & " AND ParentID=" & lParentID & " ORDER BY PosIndex"
            End If
            ' Each row first recurses with its own ID as parent, so descendants are removed
            ' depth-first before the row itself. The row's own ID is also passed down as
            ' position, so the cleanups below target that row at each level.
            orsProductionOrderPos = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql)
            'Parent der zu löschenden Position ermitteln und speichern
            If Not orsProductionOrderPos.EOF Then lParentCurID = orsProductionOrderPos.Fields("ParentID").lValue
            'wenn der Satz existiert
            Do While Not orsProductionOrderPos.EOF
                'Eigene Folgeauftragspositionen ebenfalls löschen
                If orsProductionOrderPos.Fields("ReferenceProductionOrderID").lValue <> 0 Then gbDeleteProductionOrder(oClientInfo, orsProductionOrderPos.Fields("ReferenceProductionOrderID").lValue)
                'Evtl. untergeordnete Positionen löschen
                If Not gbDeleteProductionOrderPos(oClientInfo, lProductionOrderID, orsProductionOrderPos.Fields("ProductionOrderPosID").lValue, orsProductionOrderPos.Fields("ProductionOrderPosID").lValue) Then orsProductionOrderPos.Close() : Return False
                'AtDOPS-Tabelle säubern
                Call bDeleteProductionOrderPosStates(oClientInfo, orsProductionOrderPos.Fields("ProductionOrderPosID").lValue, 0)
                'PrintStates-Tabelle säubern
                Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdProductionOrderPrintStates", "ProductionOrderPosID=" & orsProductionOrderPos.Fields("ProductionOrderPosID").lValue)
                'DOP löschen
                Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdProductionOrderPositions", "ProductionOrderPosID=" & orsProductionOrderPos.Fields("ProductionOrderPosID").lValue)
                'Ressourcenplanungen löschen
                Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdProductPlanning", "OrderPosID=" & orsProductionOrderPos.Fields("ProductionOrderPosID").lValue & " AND PlanningType=2 AND MainPosID=" & lProductionOrderID)

                '### Ende der Abarbeitung einer Auftragsposition ###
                orsProductionOrderPos.MoveNext()
            Loop
            ' For a leaf, the recursive call finds no rows, skips the loop and does no
            ' renumbering. It still runs the work plan and history cleanup for that leaf's ID.
            orsProductionOrderPos.Close()
            ' wenn die Hauptposition gelöscht wurde, dann die Positionsnummer neu
            ' setzen, sonst nicht.
            If lParentID = Nothing Then
                lindex = 1
                'Untergeordnete Positionen neu indizieren
                sSql = "SELECT * FROM tdProductionOrderPositions WHERE ProductionOrderID=" & lProductionOrderID & " AND ParentID=" & lParentCurID & " ORDER BY PosIndex"
                orsChildPos = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql)
                Do While Not orsChildPos.EOF
                    Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdProductionOrderPositions", "PosIndex=" & lindex _
                                                    , "ProductionOrderPosID=" & orsChildPos.Fields("ProductionOrderPosID").lValue)
                    lindex = lindex + 1
                    orsChildPos.MoveNext()
                Loop
                orsChildPos.Close()
            End If

            'Arbeitspläne löschen
            orsWorkPlanPositions = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdWorkPlanPositions", "ProductionOrderPosID=" & lProductionOrderPosID, "", "", wfEnumDataSources.wfDataSourceData)
            ' As above, only the first row's WorkPlanID is deleted from tdWorkPlans.
            If Not orsWorkPlanPositions.EOF Then
                Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdWorkPlans", "WorkPlanID=" & orsWorkPlanPositions.Fields("WorkPlanID").lValue)
            End If
            Do While Not orsWorkPlanPositions.EOF
                'Ressourcenabwicklung löschen
                Call BusinessTasks.Resources.ToolFunctions.gbDeletePlanning(oClientInfo, orsWorkPlanPositions.Fields("ResourcePlanID").lValue)
                'Arbeitsplanposition löschen
                Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdWorkPlanPositions", "WorkPlanPosID=" & orsWorkPlanPositions.Fields("WorkPlanPosID").lValue)
                Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdWorkPlanPositionTimes", "WorkPlanPosID=" & orsWorkPlanPositions.Fields("WorkPlanPosID").lValue)
                orsWorkPlanPositions.MoveNext()
            Loop
            orsWorkPlanPositions.Close()
            'HistoryTables säubern
            orsHistoryPositions = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "HistoryID", "tdProductionOrderHistoryPositions", "ProductionOrderPosID=" & lProductionOrderPosID, "HistoryID", "", wfEnumDataSources.wfDataSourceData)
            ' A history header is kept while another position still links to it. This position's
            ' links are deleted after the loop, so they are excluded from the count.
            Do While Not orsHistoryPositions.EOF
                If Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tdProductionOrderHistoryPositions", "ProductionOrderPosID<>" & lProductionOrderPosID & " AND HistoryID=" & orsHistoryPositions.Fields("HistoryID").lValue, "*", wfEnumDataSources.wfDataSourceData) = 0 Then
                    Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdProductionOrderHistory", "HistoryID=" & orsHistoryPositions.Fields("HistoryID").lValue)
                End If
                orsHistoryPositions.MoveNext()
            Loop
            orsHistoryPositions.Close()
            Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdProductionOrderHistoryPositions", "ProductionOrderPosID=" & lProductionOrderPosID)

            'mit true zurückkehren
            gbDeleteProductionOrderPos = True
        Catch ex As Exception
            'false setzen
            gbDeleteProductionOrderPos = False
            'Fehlermeldung
            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gbDeleteProductionOrderPos ID:" & lProductionOrderPosID & vbCrLf & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Swaps the position's PosIndex with the sibling (same order and ParentID) directly above or
    ''' below. The result is True only when both updates change at least one row. A missing
    ''' position, a position already at the top or bottom, and any exception all leave the result at
    ''' its default of False.
    ''' </summary>
    Public Shared Function gbSetNewIndex(ByVal oClientinfo As Sys.Data.ClientInfo, ByVal lProductionOrderPosID As Integer, ByVal bSetIndexUp As Boolean) As Boolean
        Dim lIndex As Integer
        Dim orsProductionOrderPos As Sys.Data.Recordset
        Dim sSql As String

        Try

            'pos-record holen
            orsProductionOrderPos = Sys.Data.DataMethods.grsGetDBRecordset(oClientinfo, "*", "tdProductionOrderPositions", "ProductionOrderPosID=" & lProductionOrderPosID, "", "", wfEnumDataSources.wfDataSourceData)
            ' A missing position leaves the function value unset, so the caller gets False.
            If Not orsProductionOrderPos.EOF Then
                'positionsnummer holen
                lIndex = orsProductionOrderPos.Fields("PosIndex").lValue

                If bSetIndexUp Then
                    'falls noch nicht ganz oben
                    If lIndex > 1 Then
                        ' Moving up from index 3: the sibling holding 2 is set to 3 first, then
                        ' this position is set to 2. If no sibling holds 2 because of a gap,
                        ' nothing changes and the result is False.
                        sSql = "UPDATE tdProductionOrderPositions SET PosIndex=" & lIndex & " WHERE ProductionOrderID=" & orsProductionOrderPos.Fields("ProductionOrderID").lValue & " AND ParentID=" & orsProductionOrderPos.Fields("ParentID").lValue & " AND PosIndex=" & lIndex - 1
                        If Sys.Data.DataMethods2.glDBExecute(oClientinfo, sSql) > 0 Then
                            sSql = "UPDATE tdProductionOrderPositions SET PosIndex=" & lIndex - 1 & " WHERE ProductionOrderPosID=" & lProductionOrderPosID
                            If Sys.Data.DataMethods2.glDBExecute(oClientinfo, sSql) > 0 Then
                                gbSetNewIndex = True
                            Else : gbSetNewIndex = False
                            End If
                        Else : gbSetNewIndex = False
                        End If
                    End If
                Else
                    'falls noch nicht ganz unten
                    If lIndex < Sys.Data.DataMethods.glGetDBValue(oClientinfo, "MAX(PosIndex)", "tdProductionOrderPositions", "ProductionOrderID=" & orsProductionOrderPos.Fields("ProductionOrderID").lValue & " AND ParentID=" & orsProductionOrderPos.Fields("ParentID").lValue, 0, wfEnumDataSources.wfDataSourceData) Then
                        ' Moving down from index 2: the sibling holding 3 is set to 2, then this
                        ' position is set to 3. This mirrors the upward case.
                        sSql = "UPDATE tdProductionOrderPositions SET PosIndex=" & lIndex & " WHERE ProductionOrderID=" & orsProductionOrderPos.Fields("ProductionOrderID").lValue & " AND ParentID=" & orsProductionOrderPos.Fields("ParentID").lValue & " AND PosIndex=" & lIndex + 1
                        If Sys.Data.DataMethods2.glDBExecute(oClientinfo, sSql) > 0 Then
                            sSql = "UPDATE tdProductionOrderPositions SET PosIndex=" & lIndex + 1 & " WHERE ProductionOrderPosID=" & lProductionOrderPosID
                            If Sys.Data.DataMethods2.glDBExecute(oClientinfo, sSql) > 0 Then
                                gbSetNewIndex = True
                            Else : gbSetNewIndex = False
                            End If
                        Else : gbSetNewIndex = False
                        End If
                    End If
                End If
            End If
            orsProductionOrderPos.Close()
        Catch ex As Exception
            ' The error is only logged, and the function value is not set here, so the caller
            ' receives False.
            oClientinfo.LogSysEvent("Error in wfProductionOrders.Functions.gbSetNewIndex ID:" & lProductionOrderPosID & " - " & ex.Message)
        End Try
    End Function

End Class
