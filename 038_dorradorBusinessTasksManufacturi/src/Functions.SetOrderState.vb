' Moves a production order forward to a new state and records it in tdProductionOrderStates.
' gsSetProductionOrderState works through the state rows from grsGetProductionOrderStates. For
' each row it raises a before-event, optionally schedules a work plan, updates the position
' states, gets a cost and runs the header state action. It then inserts a new order-state row and
' raises the after-event. Results are returned as "OK" or as error text, often shaped as
' "message$!$orderID$!$0", while event vetoes are added to oClientInfo.oErrors. Scrap is booked
' through gbStockScrapQuantity. grsGetProductionOrderPositionStates builds a recordset of
' position-state rows whose quantities are trimmed to cover a requested quantity.
Imports System.Data.SqlClient
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Tools
Imports dorrador.BusinessTasks.Stock.Stock
Imports dorrador.BusinessTasks.Stock.StockMain
Imports dorrador.BusinessTasks.Stock.StockVariants.mdlStockVariants
Imports dorrador.BusinessTasks.Stock.StockReservation.Functions
Imports dorrador.BusinessTasks.Stock.StockReservation
Imports dorrador.BusinessTasks.Manufacturing.WorkPlans
Imports dorrador.Sys.Main
Imports dorrador.BusinessTasks.BasicSetup.Numbers
Imports dorrador.BusinessTasks.BasicSetup.VariantData
Imports dorrador.Sys.Common
Imports dorrador.BusinessTasks.Manufacturing.ProductionTools
Imports dorrador.BusinessTasks.Manufacturing.ProductionTools.mdlProductionTools
Imports dorrador.Sys.Xml
Imports dorrador.BusinessTasks.Financials
Imports dorrador.BusinessTasks.Stock.StockMovement

Partial Public Class Functions

#Region "public functions"


    ''' <summary>
    ''' Setzt Produktionsauftrag vorwärts
    ''' </summary>
    ''' <returns>"OK" </returns>
    Public Shared Function gsSetProductionOrderState(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer, ByVal lStateID As Integer, ByVal cQuantity As Decimal, ByRef cCalcPrice As Decimal, _
                                                        ByVal bSetPos As Boolean, ByVal bValidate As Boolean, ByVal bResolveSubPO As Boolean, ByVal cParentFinalQuantity As Decimal, _
                                                        ByVal lHistoryID As Integer, ByVal lParentStateID As Integer, ByVal lParentPOPosStateID As Integer, _
                                                        ByVal lWorkPlanID As Integer, ByVal dtPlanningDate As Date, ByVal bForward As Boolean, _
                                                        ByVal lInWarehouseID As Integer, ByVal lOutWarehouseID As Integer, _
                                                        ByVal cScrapQuantity As Decimal, ByVal lScrapProductID As Integer, ByVal lScrapWarehouseID As Integer, ByVal sScrapVariantXML As String) As String


        Dim sResult As String = ""
        Dim sError As String
        Dim cOverallQuantity As Decimal
        Dim dtStartDate As Date
        Dim dtEndDate As Date
        Dim bNoQuantity As Boolean
        Dim rsPostState As Recordset = Nothing
        ' A zero quantity returns "OK" at once, without reading the database or raising events.
        If cQuantity = 0 Then
            gsSetProductionOrderState = "OK"
            Exit Function
        End If
        Dim oEP As New DynamicObject
        Try
            ' A finalized order is left unchanged and returns "OK", as its positions are.
            If Not gbGetDBValue(oClientInfo, "IsFinalized", "tdProductionOrders", "ProductionOrderID=" & lProductionOrderID, False) Then

                ' Each row drives one pass of the loop and supplies a Quantity and a
                ' ProductionOrderStateID. That ID becomes the ParentStateID of the row inserted
                ' further down.
                rsPostState = grsGetProductionOrderStates(oClientInfo, lProductionOrderID, lParentStateID, lStateID, cQuantity, lParentPOPosStateID)

                While Not rsPostState.EOF
                    ' Despite its name, this ends up holding either the ID of an existing
                    ' order-state row to update or a newly reserved ID for the INSERT below.
                    Dim lOldStateID As Integer = 0

                    ' A fresh event object is built for each row, so that ProductionOrderStateID,
                    ' Update and Insert set in an earlier pass do not leak into this one.
                    oEP = New DynamicObject
                    oEP.Prop("ProductionOrderID") = lProductionOrderID
                    oEP.Prop("StateID") = lStateID
                    oEP.Prop("Quantity") = rsPostState.Fields("Quantity").cValue
                    oEP.Prop("Validate") = bValidate
                    oEP.Prop("InWarehouseID") = lInWarehouseID
                    oEP.Prop("OutWarehouseID") = lOutWarehouseID
                    oEP.Prop("ScrapVariantXML") = sScrapVariantXML
                    oEP.Prop("ScrapWarehouseID") = lScrapWarehouseID
                    oEP.Prop("ScrapProductID") = lScrapProductID
                    oEP.Prop("ScrapQuantity") = cScrapQuantity

                    ' A handler can veto the state change. The message then goes to oErrors and an
                    ' empty string is returned, which differs from both "OK" and the error texts.
                    If Not gbRaiseBeforeEventObject(oClientInfo, "ProductionOrder", "SetState", "", oEP, sError) Then
                        oClientInfo.oErrors.bAdd(0, sError, "")
                        gsSetProductionOrderState = ""
                        Exit Function
                    End If

                    ' Handlers may change these values, so they are read back. Because the
                    ' parameters themselves are overwritten, the changed values also apply to
                    ' every later row and to the cost and scrap steps.
                    lInWarehouseID = oEP.lProp("InWarehouseID")
                    lOutWarehouseID = oEP.lProp("OutWarehouseID")
                    lScrapProductID = oEP.lProp("ScrapProductID")
                    lScrapWarehouseID = oEP.lProp("ScrapWarehouseID")
                    cScrapQuantity = oEP.cProp("ScrapQuantity")
                    sScrapVariantXML = oEP.sProp("ScrapVariantXML")

                    ' A nonzero NoQuantity on the state definition marks a state whose existing
                    ' row is reused rather than a new row being added.
                    bNoQuantity = (glGetDBValue(oClientInfo, "NoQuantity", "tdProductionStates", "StateID=" & lStateID) <> 0)

                    ' An existing row is looked up only for no-quantity states or for the start
                    ' state. The start state is found by appending ORDER BY to the filter, so the
                    ' first order state flagged IsStart by StateIndex is matched.
                    If bNoQuantity Or lStateID = glGetDBValue(oClientInfo, "StateID", "tdProductionStates", "IsOrderState=-1 AND IsStart=-1 ORDER BY StateIndex") Then
                        lOldStateID = glGetDBValue(oClientInfo, "ProductionOrderStateID", "tdProductionOrderStates", "ProductionOrderID=" & lProductionOrderID & " AND StateID=" & lStateID)
                    End If

                    ' If no row exists, a new ID is reserved here for the later INSERT. If the
                    ' start state already has a row, "OK" is returned with no change. A
                    ' no-quantity state instead has its quantity overwritten.
                    If lOldStateID = 0 Then
                        lOldStateID = glGetNextRecordID(oClientInfo, "tdProductionOrderStates")
                    Else
                        If Not bNoQuantity Then
                            gsSetProductionOrderState = "OK"
                            Exit Function
                        End If
                        If glDBUpdate(oClientInfo, "tdProductionOrderStates", _
                                     "Quantity=" & Str(rsPostState.Fields("Quantity").cValue), _
                                     "ProductionOrderStateID=" & lOldStateID) > 0 Then

                            ' The after-event sees Update=True and Insert=False, so handlers can
                            ' tell an overwrite from a new row.
                            oEP.Prop("ProductionOrderStateID") = lOldStateID
                            oEP.Prop("Update") = True
                            oEP.Prop("Insert") = False

                            If Not gbRaiseAfterEventObject(oClientInfo, "ProductionOrder", "SetState", "", oEP, sError) Then
                                oClientInfo.oErrors.bAdd(0, sError, "")
                                gsSetProductionOrderState = ""
                                Exit Function
                            End If

                            gsSetProductionOrderState = "OK"
                            Exit Function

                        Else
                            ' This failure text is returned without the "$!$" parts used by the
                            ' other error returns.
                            gsSetProductionOrderState = "Fehler beim setzen der neuen Menge ProductionOrderID:" & lProductionOrderID
                            Exit Function
                        End If
                    End If


                    ' Scheduling runs only when the order's MainProductionOrderID evaluates to
                    ' zero.
                    If gbGetDBValue(oClientInfo, "MainProductionOrderID", "tdProductionOrders", "ProductionOrderID=" & lProductionOrderID) = 0 Then

                        ' The CreateResourcePlan branch and the ContinuousScheduling branch follow
                        ' the same steps. The only difference is that the continuous branch passes
                        ' three extra True flags to gdtStartPlanning.
                        If gbGetDBValue(oClientInfo, "CreateResourcePlan", "tdProductionStates", "StateID=" & lStateID, False) Then
                            If lWorkPlanID = 0 Then
                                ' The booking date fills in a missing planning date only when a
                                ' work plan has to be created. If a work plan ID is passed in with
                                ' Date.MinValue, the planning date stays MinValue.
                                If dtPlanningDate = Date.MinValue Then
                                    dtPlanningDate = oClientInfo.oClientProperties.dtBookingDate
                                End If

                                ' The work plan is created for this row's quantity, not for
                                ' cQuantity.
                                lWorkPlanID = glCreateWorkplan(oClientInfo, lProductionOrderID, "", rsPostState.Fields("Quantity").cValue)

                            End If

                            If lWorkPlanID <> 0 Then
                                ' The work plan ID is stored in the session cache under
                                ' "ProductionOrders", a different section from the
                                ' "ProductionOrder" warehouse values set later.
                                oClientInfo.oSessionCache.gbSetValue("ProductionOrders", "Functions", "WorkplanID", lWorkPlanID)
                            End If

                            ' Planning forward treats the planning date as the start, and
                            ' gdtStartPlanning returns the end. Planning backward treats the
                            ' planning date as the end, and the call returns the start. For
                            ' example, backward from 10 March yields a start date that is earlier.
                            If bForward Then
                                dtStartDate = dtPlanningDate
                                dtEndDate = gdtStartPlanning(oClientInfo, lProductionOrderID, lWorkPlanID, rsPostState.Fields("Quantity").cValue, dtStartDate, dtEndDate, bForward, bValidate)
                            Else
                                dtEndDate = dtPlanningDate
                                dtStartDate = gdtStartPlanning(oClientInfo, lProductionOrderID, lWorkPlanID, rsPostState.Fields("Quantity").cValue, dtStartDate, dtEndDate, bForward, bValidate)
                            End If
                            ' The order header's dates are overwritten with the planned range.
                            glDBUpdate(oClientInfo, "tdProductionOrders", _
                                                    "StartDate=" & gsDateTime2Sql(dtStartDate) & _
                                               ",EndDate=" & gsDateTime2Sql(dtEndDate), _
                                               "ProductionOrderID=" & lProductionOrderID)
                            If lWorkPlanID <> 0 Then
                                ' The work plan's StateID receives lOldStateID, which is the
                                ' order-state row ID rather than the production StateID.
                                glDBUpdate(oClientInfo, "tdWorkplans", _
                                                                       "StateID=" & lOldStateID & _
                                                                  ",StartDate=" & gsDateTime2Sql(dtStartDate) & _
                                                                  ",EndDate=" & gsDateTime2Sql(dtEndDate), _
                                                                  "WorkPlanID=" & lWorkPlanID)
                            End If

                        ElseIf gbGetDBValue(oClientInfo, "ContinuousScheduling", "tdProductionStates", "StateID=" & lStateID, False) Then

                            ' The same defaulting and creation steps as in the resource-plan
                            ' branch.
                            If lWorkPlanID = 0 Then
                                If dtPlanningDate = Date.MinValue Then
                                    dtPlanningDate = oClientInfo.oClientProperties.dtBookingDate
                                End If

                                lWorkPlanID = glCreateWorkplan(oClientInfo, lProductionOrderID, "", rsPostState.Fields("Quantity").cValue)

                            End If

                            If lWorkPlanID <> 0 Then
                                oClientInfo.oSessionCache.gbSetValue("ProductionOrders", "Functions", "WorkplanID", lWorkPlanID)
                            End If

                            If bForward Then
                                dtStartDate = dtPlanningDate
                                ' The three trailing True flags are the only difference from the
                                ' resource-plan call above.
                                dtEndDate = gdtStartPlanning(oClientInfo, lProductionOrderID, lWorkPlanID, rsPostState.Fields("Quantity").cValue, dtStartDate, dtEndDate, bForward, bValidate, True, True, True)
                            Else
                                dtEndDate = dtPlanningDate
                                dtStartDate = gdtStartPlanning(oClientInfo, lProductionOrderID, lWorkPlanID, rsPostState.Fields("Quantity").cValue, dtStartDate, dtEndDate, bForward, bValidate, True, True, True)
                            End If
                            glDBUpdate(oClientInfo, "tdProductionOrders", _
                                                    "StartDate=" & gsDateTime2Sql(dtStartDate) & _
                                               ",EndDate=" & gsDateTime2Sql(dtEndDate), _
                                               "ProductionOrderID=" & lProductionOrderID)
                            If lWorkPlanID <> 0 Then
                                glDBUpdate(oClientInfo, "tdWorkplans", _
                                                                       "StateID=" & lOldStateID & _
                                                                  ",StartDate=" & gsDateTime2Sql(dtStartDate) & _
                                                                  ",EndDate=" & gsDateTime2Sql(dtEndDate), _
                                                                  "WorkPlanID=" & lWorkPlanID)
                            End If

                        End If
                    End If

                    ' Positions are advanced only when requested and when the state carries
                    ' quantities. The overall quantity is the state total already recorded plus
                    ' this row, unless the caller passes a parent's final quantity; for example,
                    ' 40 recorded plus a row of 10 gives 50.
                    If bSetPos And Not bNoQuantity Then
                        If cParentFinalQuantity = 0 Then
                            cOverallQuantity = gcGetProductionOrderOverallStateQuantity(oClientInfo, lProductionOrderID, 0, lStateID) + rsPostState.Fields("Quantity").cValue
                        Else
                            cOverallQuantity = cParentFinalQuantity
                        End If
                        ' The row's ProductionOrderStateID is handed on as the parent for the
                        ' position states. Any result other than "OK" is returned unchanged.
                        sError = gsSetProductionPosStates(oClientInfo, 0, rsPostState.Fields("Quantity").cValue, _
                                                          lStateID, cCalcPrice, lProductionOrderID, True, bValidate, bResolveSubPO, False, cOverallQuantity, _
                                                          lOldStateID, 0, rsPostState.Fields("ProductionOrderStateID").lValue, 0, 0)
                        If sError <> "OK" Then
                            gsSetProductionOrderState = sError
                            Exit Function
                        End If
                    Else
                        ' Without position updates the overall quantity is derived the same way,
                        ' and the step counts as successful.
                        cOverallQuantity = gcGetProductionOrderOverallStateQuantity(oClientInfo, lProductionOrderID, 0, lStateID) + rsPostState.Fields("Quantity").cValue
                        sError = "OK"
                    End If

                    ' The warehouses, including any values set by a handler, are placed in the
                    ' session cache for code that runs after this.
                    oClientInfo.oSessionCache.gbSetValue("ProductionOrder", "Functions", "InWarehouseID", lInWarehouseID)
                    oClientInfo.oSessionCache.gbSetValue("ProductionOrder", "Functions", "OutWarehouseID", lOutWarehouseID)


                    ' Costs are fetched only when the caller supplied no price. The quantity
                    ' passed is the whole request plus scrap, so 100 good plus 5 scrap gives 105.
                    ' Because cCalcPrice is ByRef, the caller gets this value back and later rows
                    ' reuse it.
                    If cCalcPrice = 0 Then
                        cCalcPrice = gcGetProductionOrderCosts(oClientInfo, lProductionOrderID, 0, lStateID, lOldStateID, cQuantity + cScrapQuantity)
                    End If

                    ' The header state action runs in validation mode too. Its result decides
                    ' whether anything is inserted.
                    sError = sSetHeaderStateAction(oClientInfo, lProductionOrderID, lStateID, rsPostState.Fields("Quantity").cValue, _
                                                   bValidate, cOverallQuantity, rsPostState.Fields("ProductionOrderStateID").lValue, _
                                                   lParentPOPosStateID, cCalcPrice, lOldStateID)

                    ' The recorded total is read again after the header action. Only the
                    ' difference to the overall target is inserted; a target of 50 with 40
                    ' recorded inserts 10. A zero or negative difference inserts nothing and
                    ' raises no after-event.
                    If sError = "OK" And Not bValidate Then
                        Dim cOldQuantity As Decimal = gcGetProductionOrderOverallStateQuantity(oClientInfo, lProductionOrderID, 0, lStateID)
                        Dim cNewQuantity As Decimal = cOverallQuantity - cOldQuantity
                        If cNewQuantity > 0 Then
                            ' The SQL is built by concatenation. Str formats decimals with a
                            ' period whatever the culture, which keeps numeric literals valid.
                            Dim sSQL As String = "INSERT tdProductionOrderStates(ProductionOrderStateID,ProductionOrderID,StateID,Quantity,StateDate,CalcPrice,ParentStateID,ParentPOPosStateID,StartDate,EndDate,ScrapQuantity)VALUES(" & _
                                                        lOldStateID & "," & lProductionOrderID & "," & lStateID & "," & Str(cNewQuantity) & "," & _
                                                        gsDateTime2Sql(Date.Now) & "," & Str(cCalcPrice) & "," & rsPostState.Fields("ProductionOrderStateID").lValue & "," & lParentPOPosStateID & "," & gsDateTime2Sql(dtStartDate) & "," & gsDateTime2Sql(dtEndDate) & "," & Str(cScrapQuantity) & ")"

                            ' After the insert, history, planning for today and the proposal state
                            ' are updated in that order. The after-event then runs with
                            ' Insert=True.
                            If glDBExecute(oClientInfo, sSQL) > 0 Then
                                gbCreateProductionOrderHistoryPos(oClientInfo, 0, lProductionOrderID, 0, lOldStateID)
                                gsSetProductionOrderState = "OK"
                                gbDoProductionPlanning(oClientInfo, lProductionOrderID, 0, lStateID, Date.Today, rsPostState.Fields("Quantity").cValue, lOldStateID, False)

                                Call gbSetProposalState(oClientInfo, lProductionOrderID, lStateID, rsPostState.Fields("Quantity").cValue)

                                oEP.Prop("ProductionOrderStateID") = lOldStateID
                                oEP.Prop("Update") = False
                                oEP.Prop("Insert") = True
                                oEP.Prop("ProductionOrderStateID") = lOldStateID

                                If Not gbRaiseAfterEventObject(oClientInfo, "ProductionOrder", "SetState", "", oEP, sError) Then
                                    oClientInfo.oErrors.bAdd(0, sError, "")
                                    Exit Function
                                End If

                            Else
                                ' A failed insert returns an "Error$!$" prefixed message and ends
                                ' processing of the remaining rows.
                                gsSetProductionOrderState = "Error$!$Fehler beim setzen des Kopfstatus ProductionOrderID:" & lProductionOrderID
                                Exit Function
                            End If
                        End If
                    Else

                        ' In validation mode, or when the header action fails, the loop stops
                        ' after the first row. Only that row is checked, and no scrap is booked.
                        If sError <> "OK" Then
                            gsSetProductionOrderState = sError & "$!$" & lProductionOrderID & "$!$0"
                            Exit Function
                        Else
                            gsSetProductionOrderState = sError
                            Exit Function
                        End If

                    End If

                    ' Scrap is booked against this pass's state ID and then zeroed, so later rows
                    ' do not book it again. If no row was inserted, the update inside
                    ' gbStockScrapQuantity matches nothing and no stock is moved.
                    If cScrapQuantity <> 0 Then
                        Call gbStockScrapQuantity(oClientInfo, lProductionOrderID, lOldStateID, lScrapProductID, lScrapWarehouseID, cScrapQuantity, sScrapVariantXML, cCalcPrice)
                        cScrapQuantity = 0
                    End If
                    rsPostState.MoveNext()
                End While
                ' The recordset is released here, so the Finally block finds Nothing after a
                ' normal finish and does not close it a second time.
                rsPostState.Close()
                rsPostState = Nothing
                gsSetProductionOrderState = "OK"
            Else
                gsSetProductionOrderState = "OK"
            End If
        Catch ex As Exception
            ' Exceptions come back in the same "message$!$orderID$!$0" shape that header-action
            ' errors use.
            gsSetProductionOrderState = ex.Message & "$!$" & lProductionOrderID & "$!$0"
        Finally
            ' This covers the early Exit Function paths inside the loop, which leave the recordset
            ' open.
            If rsPostState IsNot Nothing Then
                rsPostState.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes the scrap quantity onto an order-state row and posts a scrap stock movement for it.
    ''' The result is True only when the stock position is saved. It stays False after a veto, a
    ''' zero quantity, an unmatched state row or a failed save.
    ''' </summary>
    Public Shared Function gbStockScrapQuantity(ByVal oClientInfo As ClientInfo, _
                                                ByVal lProductionOrderID As Integer, _
                                                ByVal lProductionOrderStateID As Integer, _
                                                ByVal lScrapProductID As Integer, _
                                                ByVal lScrapWarehouseId As Integer, _
                                                ByVal cScrapQuantity As Decimal, _
                                                ByVal sScrapVariantXML As String, _
                                                ByVal cCalcPrice As Decimal) As Boolean
        Try
            Dim sError As String = ""
            Dim oEP As New DynamicObject
            oEP.Prop("ProductionOrderID") = lProductionOrderID
            oEP.Prop("ScrapVariantXML") = sScrapVariantXML
            oEP.Prop("ScrapWarehouseID") = lScrapWarehouseId
            oEP.Prop("ScrapProductID") = lScrapProductID
            oEP.Prop("ScrapQuantity") = cScrapQuantity
            oEP.Prop("ProductionOrderStateID") = lProductionOrderStateID

            ' The StockScrap before-event can veto the booking or replace the product, warehouse,
            ' quantity and variant XML, which are read back below.
            If Not gbRaiseBeforeEventObject(oClientInfo, "ProductionOrder", "StockScrap", "", oEP, sError) Then
                oClientInfo.oErrors.bAdd(0, sError, "")
                Exit Function
            End If

            lScrapProductID = oEP.lProp("ScrapProductID")
            lScrapWarehouseId = oEP.lProp("ScrapWarehouseID")
            cScrapQuantity = oEP.cProp("ScrapQuantity")
            sScrapVariantXML = oEP.sProp("ScrapVariantXML")

            ' A handler that sets the quantity to zero stops the booking.
            If cScrapQuantity <> 0 Then
                ' This overwrites the ScrapQuantity that was inserted with the state row. No stock
                ' is moved unless the row exists.
                If glDBUpdate(oClientInfo, "tdProductionOrderStates", _
                    "ScrapQuantity=" & Str(cScrapQuantity), _
                    "ProductionOrderStateID=" & lProductionOrderStateID) > 0 Then

                    ' With no scrap warehouse given, the main inbound warehouse of the scrap
                    ' product and variant is used.
                    If lScrapWarehouseId = 0 Then

                        Dim lVariantID As Integer = 0

                        If sScrapVariantXML <> "" Then
                            Dim oVariantDoc As New XmlDocument
                            ' If the XML does not load or holds no VariantID, variant 0 is used. Otherwise
                            ' the first VariantID element anywhere in the document supplies the variant.
                            If oVariantDoc.loadXML(sScrapVariantXML) Then

                                Dim oValueNode As XmlNode = oVariantDoc.selectSingleNode("//VariantID")
                                If oValueNode IsNot Nothing Then
                                    lVariantID = glCInt(oValueNode.text)
                                End If
                            End If
                        End If
                        lScrapWarehouseId = glGetMainWarehouseID(oClientInfo, lScrapProductID, lVariantID, wfEnumStockMovements.wfIN)
                    End If

                    ' The movement is posted into the stock session stored on the production
                    ' order.
                    Dim lStockSessionID As Integer = glGetDBValue(oClientInfo, "StockSessionID", "tdProductionOrders", "ProductionOrderID=" & lProductionOrderID)

                    Dim oStockSessionPos As New StockSessionPos
                    With oStockSessionPos.oProperties
                        .Prop("SessionID") = lStockSessionID
                        .Prop("ProductID") = lScrapProductID
                        .Prop("SourceWarehouseID") = 0
                        .Prop("TargetWarehouseID") = lScrapWarehouseId
                        .Prop("ReferenceStateID") = lProductionOrderStateID
                        .Prop("TargetWarehouseID") = lScrapWarehouseId
                        ' The unit price is the total price divided by the scrap quantity, which
                        ' is known to be nonzero here; 50 over 5 gives 10.
                        .Prop("Price") = cCalcPrice / cScrapQuantity
                        .Prop("SourceWarehouseID") = 0
                        .Prop("MovementType") = wfEnumStockMovements.wfScrapIN
                        .Prop("Quantity") = cScrapQuantity
                        ' The unit comes from the order's ComponentUnit, not from the scrap
                        ' product.
                        .Prop("Unit") = gsGetDBValue(oClientInfo, "ComponentUnit", "tdProductionOrders", "ProductionOrderID=" & lProductionOrderID)
                        .Prop("EditDate") = Date.Now
                        .Prop("MovementDate") = Date.Now
                        ' ReferenceInfo, ReferenceEntity and ReferenceStateID tie the movement to
                        ' the order and to its state row.
                        .Prop("ReferenceInfo") = lProductionOrderID
                        .Prop("ReferenceEntity") = "ProductionOrders"
                        .Prop("PosState") = Stock.StockMovement.PublicEnums.wfEnumStockPosStates.wfStockPosStateSaved

                        If sScrapVariantXML <> "" Then
                            .Prop("ProductInfo") = sScrapVariantXML
                        End If

                    End With
                    ' The position is saved directly in the order's session. On failure it is
                    ' removed again, and any error during removal is ignored, so the result stays
                    ' False.
                    Dim bValidate As Boolean = oStockSessionPos.bSavePositionDirect(oClientInfo, lStockSessionID, Stock.StockMovement.PublicEnums.wfEnumStockProcessModes.modDirect)
                    If bValidate Then
                        gbStockScrapQuantity = True
                    Else
                        Try
                            oStockSessionPos.bRemovePositionDirect(oClientInfo)
                        Catch ex As Exception

                        End Try
                    End If
                End If
            End If
        Catch ex As Exception
            ' Exceptions are only logged as a system event; nothing is added to oErrors.
            gbStockScrapQuantity = False

            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gbStockScrapQuantity:" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns position-state rows whose Quantity values, adjusted on the recordset, add up to the
    ''' quantity to move. At least one row is always returned, and Nothing is returned on an
    ''' exception.
    ''' </summary>
    Public Shared Function grsGetProductionOrderPositionStates(ByVal oClientInfo As ClientInfo, _
                                                        ByVal lProductionOrderID As Integer, _
                                                        ByVal lProductionOrderPosID As Integer, _
                                                        ByVal lParentProductionStateID As Integer, _
                                                        ByVal lStateID As Integer, _
                                                        ByVal cQuantity As Decimal, _
                                                        ByVal lParentHeadStateID As Integer) As Recordset

        Dim cVoucherQuantity As Decimal = 0
        Dim cSubPostStateQuantity As Decimal
        Dim rsPosState As Recordset
        Dim lDeleteIndex As Integer
        Dim lProdState As Integer
        Dim rsPostState As Recordset

        Try
            ' With a parent state given, only that row is used, and its quantity is replaced by
            ' the requested quantity.
            If lParentProductionStateID <> 0 Then
                rsPostState = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositionStates", "ProductionOrderPositionStateID=" & lParentProductionStateID)
                If Not rsPostState.EOF Then
                    rsPostState.Fields("Quantity").Value = cQuantity
                End If
            Else
                ' If the position's last state is already the target state, its rows are reused,
                ' and the first one takes the requested quantity.
                lProdState = glGetProductionOrderLastStateID(oClientInfo, lProductionOrderID, lProductionOrderPosID, lStateID)
                If lProdState = lStateID Then
                    rsPostState = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositionStates", "StateID=" & lStateID & " AND ProductionOrderPosID=" & lProductionOrderPosID)
                    If Not rsPostState.EOF Then
                        rsPostState.Fields("Quantity").Value = cQuantity
                    End If
                Else
                    ' Otherwise the rows of the last state, narrowed to a head state when one is
                    ' given, are consumed in order.
                    If lParentHeadStateID <> 0 Then
                        rsPostState = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositionStates", "StateID=" & lProdState & " AND ProductionOrderPosID=" & lProductionOrderPosID & " AND HeadStateID=" & lParentHeadStateID)
                    Else
                        rsPostState = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositionStates", "StateID=" & lProdState & " AND ProductionOrderPosID=" & lProductionOrderPosID)
                    End If
                    While Not rsPostState.EOF
                        ' Free quantity is the row quantity minus what child rows already took.
                        ' With cQuantity 25, a row of 30 with 10 taken yields 20. A next row with
                        ' 15 free is then capped to 5, making 25.
                        cSubPostStateQuantity = gcGetDBValue(oClientInfo, "SUM(Quantity)", "tdProductionOrderPositionStates", "ParentPosStateID=" & rsPostState.Fields("ProductionOrderPositionStateID").lValue)
                        If rsPostState.Fields("Quantity").cValue - cSubPostStateQuantity > 0 Then
                            rsPostState.Fields("Quantity").Value = rsPostState.Fields("Quantity").cValue - cSubPostStateQuantity
                            If cVoucherQuantity + rsPostState.Fields("Quantity").cValue > cQuantity Then
                                rsPostState.Fields("Quantity").Value = cQuantity - cVoucherQuantity
                            End If
                            cVoucherQuantity += rsPostState.Fields("Quantity").cValue
                            If Not rsPostState.EOF Then
                                rsPostState.MoveNext()
                            End If

                        Else
                            ' Rows with nothing free are removed from the recordset rather than
                            ' returned with zero.
                            rsPostState.Delete()

                            If Not rsPostState.EOF() And rsPostState.AbsolutePosition > 0 Then
                                rsPostState.MoveNext()
                            End If
                        End If

                        ' Once the request is covered, the rows after the current position are
                        ' deleted, although one row is always kept.
                        If cVoucherQuantity = cQuantity Then
                            lDeleteIndex = rsPostState.AbsolutePosition
                            While rsPostState.RecordCount > lDeleteIndex And rsPostState.RecordCount <> 1
                                rsPostState.Delete()
                                rsPostState.MoveNext()
                            End While
                            Exit While
                        End If

                    End While
                    rsPosState = rsPostState
                    ' Under a head state, any shortfall is added to the first row. Finding only 20
                    ' of 25 raises that row by 5.
                    If lParentHeadStateID <> 0 Then
                        If cVoucherQuantity < cQuantity Then
                            If rsPosState.RecordCount > 0 Then
                                rsPosState.MoveFirst()
                                rsPosState.Fields("Quantity").Value = rsPosState.Fields("Quantity").cValue + (cQuantity - cVoucherQuantity)
                            End If
                        End If
                    End If
                End If
            End If
            ' When nothing is found, a placeholder row is added carrying the parent state ID,
            ' which is zero outside the parent path, and the full quantity.
            If rsPostState.RecordCount > 0 Then
                rsPostState.MoveFirst()
            Else
                rsPostState.AddNew()
                rsPostState.Fields("ProductionOrderPositionStateID").Value = lParentProductionStateID
                rsPostState.Fields("Quantity").Value = cQuantity
            End If
            grsGetProductionOrderPositionStates = rsPostState
        Catch ex As Exception
            grsGetProductionOrderPositionStates = Nothing
        End Try
    End Function


#End Region


End Class
