' Keeps production orders in step with sales order positions, and does nothing when PPS orders are
' in use. Before a sales order or a single position is removed, OnBefore passes each position to
' sCheckDeletePO. That routine deletes linked production orders that have not moved on, or returns
' a message that cancels the event. After a save, OnAfter links existing production orders to
' their positions and sets or clears the date simulation flag on them and their sub-orders. When a
' general property allows it, OnAfter instead creates a production order from the released
' component. bSetState and msGetSubOrders both walk order trees recursively, but follow different
' links: position references and MainProductionOrderID.
Imports dorrador.Sys
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Main.GeneralProperties
Imports dorrador.BusinessTasks
Imports dorrador.BusinessTasks.Sales
Imports dorrador.BusinessTasks.Sales.Orders
Imports dorrador.BusinessTasks.Manufacturing
Imports dorrador.BusinessTasks.Manufacturing.Components
Imports dorrador.BusinessTasks.Manufacturing.WorkPlans
Imports dorrador.BusinessTasks.Stock
Imports dorrador.BusinessTasks.PPS.PPSOrders

''' <summary>
''' Event subscriber for the ISysEvents2 hooks. It holds no state, so every call works only from its
''' arguments and the database.
''' </summary>
Public Class ProductionOrderEvents
    Implements ISysEvents2

    ''' <summary>
    ''' Runs before the publisher's action and can veto it through bCancel and sMsg. It dispatches
    ''' on sPublisher only; sEventName and sParams are not read.
    ''' </summary>
    Public Sub OnBefore( _
                        ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, _
                        ByVal sPublisher As String, _
                        ByVal sEventName As String, _
                        ByVal sParams As String, _
                        ByVal oParam As Object, _
                        ByRef bCancel As Boolean, _
                        ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents2.OnBefore


' when deleting a salesorderpos or a complete salesorder, handle deletion of corresponding production orders

        If PPSOrderFunctions.gbGetUsePPSOrders(oClientInfo) = True Then Exit Sub

        ' The type expected in oParam depends on the publisher. A different type makes DirectCast
        ' throw, and nothing in this method catches that.
        Select Case sPublisher
            Case "SalesOrder"
                Dim oSalesOrder As SalesOrder
                oSalesOrder = DirectCast(oParam, SalesOrder)

                Dim oSalesOrderPos As SalesOrderPos
                ' Positions are checked in order, and the first message stops the walk. Production
                ' orders of positions checked before that point have already been deleted by then.
                For Each oSalesOrderPos In oSalesOrder.Positions
                    sMsg = sCheckDeletePO(oClientInfo, oSalesOrderPos)
                    If sMsg <> "" Then
                        bCancel = True
                        Exit Sub
                    Else
                        ' bCancel is reset on every clean position, so it stays False only when
                        ' all positions pass.
                        bCancel = False
                    End If
                Next

            Case "SalesOrderPos"
                Dim oDynObj As DynamicObject
                oDynObj = DirectCast(oParam, DynamicObject)
                Dim oSalesOrderPos As SalesOrderPos
                ' For a single position the publisher wraps the position in a DynamicObject under
                ' the property name "SalesOrderPos".
                oSalesOrderPos = DirectCast(oDynObj.vntProp("SalesOrderPos"), SalesOrderPos)

                sMsg = sCheckDeletePO(oClientInfo, oSalesOrderPos)
                If sMsg <> "" Then
                    bCancel = True
                Else
                    bCancel = False
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Returns "" when the position can go. Returns a translated message when a linked production
    ''' order has progressed or its deletion fails. Each linked order that passes the check is
    ''' unlinked and deleted on the way.
    ''' </summary>
    Private Function sCheckDeletePO(ByVal oClientInfo As ClientInfo, _
                                    ByVal oSalesOrderPos As SalesOrderPos) As String
        Dim lProductionOrderID As Integer
        Dim rs As Recordset
        sCheckDeletePO = ""
        ' Finds every production order whose SalesOrderPosID equals the position's OrderPosID. A
        ' position can have several.
        rs = grsGetDBRecordset(oClientInfo, "ProductionOrderID", "tdProductionOrders", "SalesOrderPosID=" & oSalesOrderPos.oMember.lProp("OrderPosID"))
        If rs.EOF = False Then
            Do Until rs.EOF
                ' The next state after the initial one is looked up once and used by both quantity
                ' queries below, so both are measured against the same state.
                lProductionOrderID = glGetProductionOrderNextStateID(oClientInfo, rs.Fields("ProductionOrderID").lValue, 0, 0, False)
                ' Progress is detected by comparing the overall quantity with the quantity still
                ' open. For example, overall 10 against open 10 allows deletion, while overall 10
                ' against open 6 blocks it.
                If gcGetProductionOrderOverallStateQuantity(oClientInfo, rs.Fields("ProductionOrderID").lValue, 0, lProductionOrderID) <> gcGetProductionOrderOpenStateQuantity(oClientInfo, rs.Fields("ProductionOrderID").lValue, 0, lProductionOrderID) Then
                    sCheckDeletePO = gsTranslate(oClientInfo, "Die Verkaufsbelegposition kann nicht gelöscht werden, da sie mit einem bereits weiterverarbeiteten Produktionsauftrag verknüpft ist")
                    Exit Function
                Else
                    ' The link to the sales position is cleared before deletion, so the production
                    ' order is no longer tied to the position being removed.
                    glDBUpdate(oClientInfo, "tdProductionOrders", "SalesOrderPosID=0", "ProductionOrderID=" & rs.Fields("ProductionOrderID").lValue)
                    ' The function's own result is handed in as the message argument. A non-empty
                    ' value afterwards ends the walk and is returned to OnBefore.
                    gbDeleteProductionOrder(oClientInfo, rs.Fields("ProductionOrderID").lValue, True, sCheckDeletePO, True)
                    If sCheckDeletePO <> "" Then
                        Exit Function
                    End If
                End If
                rs.MoveNext()
            Loop
        Else
            ' No linked production orders means nothing blocks deletion, and the result stays "".
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Informational events need no handling here.
    ''' </summary>
    Public Sub OnInfo( _
                ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, _
                ByVal sPublisher As String, _
                ByVal sEventName As String, _
                ByVal sParams As String, _
                ByVal oParam As Object, _
                ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents2.OnInfo

    End Sub

    ''' <summary>
    ''' Runs after the publisher's action. It reports a problem through bError and sMsg only when no
    ''' released component exists for a product; other failures are only logged.
    ''' </summary>
    Public Sub OnAfter( _
        ByVal oClientInfo As dorrador.Sys.Data.ClientInfo, _
        ByVal sPublisher As String, _
        ByVal sEventName As String, _
        ByVal sParams As String, _
        ByVal oParam As Object, _
        ByRef bError As Boolean, _
        ByRef sMsg As String) Implements dorrador.Sys.Main.ISysEvents2.OnAfter

        Dim lProductionOrderID As Integer
        Dim bAssignIsDate As Boolean = False

        ' With PPS orders active this handler leaves production orders untouched, the same as
        ' OnBefore.
        If PPSOrderFunctions.gbGetUsePPSOrders(oClientInfo) = True Then Exit Sub

        Try
            ' A parameter of "0" skips all processing.
            If sParams = "0" Then
                Exit Sub
            End If
            Dim oOrder As SalesOrder = DirectCast(oParam, SalesOrder)
            ' Order type 4 selects the date assignment branch below instead of the normal linking.
            bAssignIsDate = (oOrder.oMember.lProp("OrderType") = 4)

            ' Work is done only when the order's type is marked with StateOutput=1, or when the
            ' date assignment branch applies.
            If gbDBExists(oClientInfo, "StateOutput", "tdSalesOrderTypes", "OrderType=" & oOrder.oMember.lProp("OrderType") & " AND StateOutput=1") Or bAssignIsDate Then

                Dim oOrderPos As SalesOrderPos

                For Each oOrderPos In oOrder.Positions
                    ' Positions that already have PPSOrderCreated set are left alone.
                    If oOrderPos.oMember.lProp("PPSOrderCreated") = 0 Then
                        If bAssignIsDate = False Then
                            If oOrderPos.oMember.lProp("ProductionOrderID") <> 0 Then
                                If oOrderPos.oMember.lProp("ReferencePosID") <> 0 Then 'only for parent order
                                    glDBUpdate(oClientInfo, "tdProductionOrders", "IsDateSimulation=0,SalesOrderPosID=" & oOrderPos.oMember.lProp("OrderPosID"), "ProductionOrderID=" & oOrderPos.oMember.lProp("ProductionOrderID"))
                                End If

                                ' Clears the simulation flag through the position-reference tree;
                                ' the next line clears it through the MainProductionOrderID tree.
                                ' Together they cover sub-orders reached by either link.
                                bSetState(oClientInfo, oOrderPos.oMember.lProp("ProductionOrderID"))
                                glDBUpdate(oClientInfo, "tdProductionOrders", "IsDateSimulation=0", "ProductionOrderID IN(" & msGetSubOrders(oClientInfo, oOrderPos.oMember.lProp("ProductionOrderID")) & ")")

                                ' The position link is written again for every position with a
                                ' production order, whatever its ReferencePosID.
                                glDBUpdate(oClientInfo, "tdProductionOrders", "SalesOrderPosID=" & oOrderPos.oMember.lProp("OrderPosID"), "ProductionOrderID=" & oOrderPos.oMember.lProp("ProductionOrderID"))
                                ' The production order's initial state quantity is set from the
                                ' position's BaseQuantity.
                                gbSetProductionOrderStateInitQuantity(oClientInfo, oOrderPos.oMember.lProp("ProductionOrderID"), oOrderPos.oMember.cProp("BaseQuantity"), True)

                            Else
                                ' Direct creation is switched on per division through a general
                                ' property.
                                If gbGetGeneralProperty(oClientInfo, "PPSCreateDirectPO", False, oClientInfo.oClientProperties.lDivisionNr, 0) Then
                                    If oOrderPos.oMember.lProp("ProductionOrderID") = 0 And oOrderPos.oMember.lProp("ProductType") = 8 Then

                                        Dim lVariantID As Integer
                                        ' The first variant of the position chooses the component
                                        ' version. Without variants the ID is 0.
                                        If Not oOrderPos.Variants Is Nothing Then
                                            If oOrderPos.Variants.Count() > 0 Then
                                                Dim oOrderPosVar As SalesOrderPosVar = DirectCast(oOrderPos.Variants(0), SalesOrderPosVar)
                                                lVariantID = oOrderPosVar.oMember.lProp("VariantID")
                                            Else
                                                lVariantID = 0
                                            End If
                                        Else
                                            lVariantID = 0
                                        End If


                                        Dim lComponentID As Integer
                                        ' A value above 0 is the ID of the released component for
                                        ' this product and variant.
                                        lComponentID = Components.Functions.glGetReleaseComponent(oClientInfo, oOrderPos.oMember.lProp("ProductID"), lVariantID)

                                        If lComponentID > 0 Then
                                            Dim cBaseQuantity As Decimal

                                            cBaseQuantity = oOrderPos.oMember.cProp("BaseQuantity")
                                            ' The new production order is created for the
                                            ' position's BaseQuantity and tied to its OrderPosID.
                                            ' The lines that follow store the link in both
                                            ' directions.
                                            lProductionOrderID = glCreateProductionOrder(oClientInfo, _
                                                                                         0, _
                                                                                         lComponentID, _
                                                                                         cBaseQuantity, _
                                                                                         0, _
                                                                                         0, _
                                                                                         False, _
                                                                                         0, _
                                                                                         0, _
                                                                                         oOrderPos.oMember.lProp("OrderPosID"), _
                                                                                         False)
                                            '77 update Salesorderpos
                                            glDBUpdate(oClientInfo, "tdSalesOrderPos", "ProductionOrderID=" & lProductionOrderID, "OrderPosID=" & oOrderPos.oMember.lProp("OrderPosID"))
                                            oOrderPos.oMember.Prop("ProductionOrderID") = lProductionOrderID 'else BaseQuantity is set to 1 after recalc

                                            '88 update ProductionOrder
                                            glDBUpdate(oClientInfo, "tdProductionOrders", "SalesOrderPosID=" & oOrderPos.oMember.lProp("OrderPosID"), "ProductionOrderID=" & lProductionOrderID)

                                        Else
                                            ' A missing released component stops the whole
                                            ' handler. Later positions are not processed, while
                                            ' changes already written for earlier positions
                                            ' remain.
                                            bError = True
                                            sMsg = gsTranslate(oClientInfo, "Für die Stückliste $1$: $2$ gibt es keine freigegebene Version.")
                                            ' The placeholders are filled from the product record.
                                            ' If no product row is found, the message keeps $1$
                                            ' and $2$ as they are.
                                            Dim rs As Recordset = grsGetDBRecordset(oClientInfo, "ProductNumber, Matchcode", "tdProducts", "ProductID=" & oOrderPos.oMember.lProp("ProductID"))
                                            If rs.EOF = False Then
                                                sMsg = StringFunctions.Replace(sMsg, "$1$", rs.Item("ProductNumber").sValue, True)
                                                sMsg = StringFunctions.Replace(sMsg, "$2$", rs.Item("Matchcode").sValue, True)
                                            End If
                                            Exit Sub
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            ' In the date assignment branch, the production order is linked and
                            ' its whole MainProductionOrderID tree is marked with
                            ' IsDateSimulation=-1.
                            If oOrderPos.oMember.lProp("ProductionOrderID") <> 0 Then
                                glDBUpdate(oClientInfo, "tdProductionOrders", "SalesOrderPosID=" & oOrderPos.oMember.lProp("OrderPosID"), "ProductionOrderID=" & oOrderPos.oMember.lProp("ProductionOrderID"))
                                glDBUpdate(oClientInfo, "tdProductionOrders", "IsDateSimulation=-1", "ProductionOrderID IN(" & msGetSubOrders(oClientInfo, oOrderPos.oMember.lProp("ProductionOrderID")) & ")")
                            End If
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            ' Any exception is only logged. bError and sMsg stay as they were, so the caller is
            ' not told of the failure.
            oClientInfo.LogSysEvent("Error in wfProductionOrders.ProductionOrderEvents.OnAfter:" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Clears IsDateSimulation depth first: referenced sub-orders are handled before the order
    ''' itself. An exception at any level is logged with the ID of the order that failed.
    ''' </summary>
    Private Function bSetState(ByVal oClientInfo As ClientInfo, _
                               ByVal lProductionOrderID As Integer) As Boolean
        Try
            ' Sub-orders are found through ReferenceProductionOrderID in the order's positions;
            ' rows with 0 are excluded.
            Dim rs As Recordset = grsGetDBRecordset(oClientInfo, "ReferenceProductionOrderID", "tdProductionOrderPositions", "ProductionOrderID=" & lProductionOrderID & " AND ReferenceProductionOrderID<>0")
            Do Until rs.EOF
                bSetState(oClientInfo, rs.Fields("ReferenceProductionOrderID").lValue)
                rs.MoveNext()
            Loop
            rs.Close()
            glDBUpdate(oClientInfo, "tdProductionOrders", "IsDateSimulation=0", "ProductionOrderID=" & lProductionOrderID)
        Catch ex As Exception
            bSetState = False
            oClientInfo.LogSysEvent("Error in wfProductionOrders.ProductionOrderEvents.bSetState PO-ID:" & lProductionOrderID & StringFunctions.vbCrLf() & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds a comma list of the order and all its descendants through MainProductionOrderID, with
    ''' children first and the order's own ID last. For order 5 with subs 7 and 9, where 7 has sub
    ''' 11, the result is "11,7,9,5". The list is never empty, so callers can place it straight into
    ''' an IN( ) clause.
    ''' </summary>
    Private Function msGetSubOrders(ByVal oClientInfo As ClientInfo, _
                                    ByVal lProductionOrderID As Integer) As String
        Dim rs As Recordset
        Dim sOrders As String = ""

        rs = grsGetDBRecordset(oClientInfo, "ProductionOrderID", "tdProductionOrders", "MainProductionOrderID=" & lProductionOrderID)
        Do Until rs.EOF
            If sOrders <> "" Then
                sOrders = sOrders & "," & msGetSubOrders(oClientInfo, rs.Fields("ProductionOrderID").lValue)
            Else
                sOrders = msGetSubOrders(oClientInfo, rs.Fields("ProductionOrderID").lValue)
            End If
            rs.MoveNext()
        Loop
        If sOrders <> "" Then
            sOrders = sOrders & "," & lProductionOrderID
        Else
            sOrders = lProductionOrderID.ToString
        End If
        rs.Close()
        Return sOrders
    End Function

End Class
