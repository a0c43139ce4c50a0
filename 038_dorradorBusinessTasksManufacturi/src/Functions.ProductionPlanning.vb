' Keeps the product planning table in step with state changes of production orders, and answers
' lookups on production states, warehouses and stock products. gbDoProductionPlanning reads the
' flags of a production state to choose whether a planning row is inserted, adjusted or reduced,
' and signs the quantity to match. It then finds the product and variant of the order or position,
' writes tdProductPlanning and passes the planning ID to gbSetPlanningDate.
' gsGetProductionStateAction turns the flags of the same state table into a PARAMS tag string,
' including the quantity still open for the state. glGetMainWarehouseID and gbIsStockProduct are
' standalone lookups, and all database access goes through oClientInfo, which also supplies the
' current division.
Imports dorrador.Sys.Common
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools.Functions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.UI
Imports dorrador.Sys.UI.Utils
Imports Microsoft.VisualBasic.Strings

Imports dorrador.BusinessTasks.Common
Imports dorrador.BusinessTasks.Common.CommonFunctions
Imports dorrador.BusinessTasks.Manufacturing.ProductionTools.ProductionTools
Imports dorrador.BusinessTasks.Manufacturing.Components

Imports dorrador.BusinessLogic

Partial Public Class Functions


    ''' <summary>
    ''' Applies a state change of a production order (lProductionOrderPosID = 0) or of one of its
    ''' positions to tdProductPlanning. lStateID selects the flags in tdProductionStates,
    ''' lProductionStateID is the concrete state record that planning rows are keyed by, and bReset
    ''' reverses an earlier call. The function returns True only on the external-production exit;
    ''' every other path reaches End Function and yields the Boolean default False.
    ''' </summary>
    Public Shared Function gbDoProductionPlanning(ByVal oClientInfo As ClientInfo, _
          ByVal lProductionOrderID As Integer, ByVal lProductionOrderPosID As Integer, _
          ByVal lStateID As Integer, ByVal dtStateDate As Date, _
          Optional ByVal cQuantity As Decimal = 0, Optional ByVal lProductionStateID As Integer = 0, Optional ByVal bReset As Boolean = False) As Boolean
        Dim lProductID As Integer
        Dim lVariantID As Integer
        Dim bChanged As Boolean
        Dim rs As Recordset
        Dim sSqlCmd As String = ""
        Dim sAction As String = ""
        Dim sUnit As String = ""


        ' Calculate Recordset quantities plus (IN) or minus (OUT)
        bChanged = False

        ' Each set flag overwrites sAction, so the last set flag wins, while the sign flips add
        ' up: with InsertInPlanning and UpdateOutPlanning both set, 10 becomes -10 and then 10
        ' again, with action UPDATE.
        rs = grsGetDBRecordset(oClientInfo, "*", "tdProductionStates", "StateID=" & lStateID)

        If Not rs.EOF Then
            If rs.Fields("InsertInPlanning").bValue Then
                ' Incoming quantities are stored negative in planning, while outgoing ones keep
                ' the sign they were passed with.
                cQuantity *= -1
                sAction = "INSERT"
                bChanged = True
            End If

            If rs.Fields("UpdateInPlanning").bValue Then
                cQuantity = cQuantity
                sAction = "UPDATE"
                bChanged = True
            End If

            If rs.Fields("InsertOutPlanning").bValue Then
                cQuantity = cQuantity
                sAction = "INSERT"
                bChanged = True
            End If

            If rs.Fields("UpdateOutPlanning").bValue Then
                cQuantity *= -1
                sAction = "UPDATE"
                bChanged = True
            End If
            If rs.Fields("RemovePlanning").bValue Then
                cQuantity = cQuantity
                sAction = "REMOVE"
                bChanged = True
            End If
        End If

        ' Closed even when no state row was found; bChanged then stays False and nothing is
        ' written.
        rs.Close()

        ' A reset undoes an earlier call: InsertInPlanning with 10 first inserted -10, and the
        ' reset call now sends +10 as REMOVE, so the row sums to 0 and is deleted. UPDATE and
        ' REMOVE keep their action and only change sign.
        If bReset Then
            cQuantity *= -1
            If sAction = "INSERT" Then
                sAction = "REMOVE"
            End If
        End If

        If bChanged Then

            ' Get Production Components ProductID and VariantID
            If lProductionOrderPosID = 0 Then
                ' At order level the product, variant and unit come from the component of the
                ' order.
                rs = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrders PO  INNER JOIN tdComponents C ON PO.ComponentID=C.ComponentID", "ProductionOrderID=" & lProductionOrderID)

                If Not rs.EOF Then
                    lProductID = rs.Fields("ProductID").lValue
                    lVariantID = rs.Fields("VariantID").lValue
                    sUnit = rs.Fields("ComponentUnit").sValue
                End If
                rs.Close()
            Else
                ' At position level the referenced product and variant of the position are used.
                rs = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositions", "ProductionOrderPosID=" & lProductionOrderPosID)

                If Not rs.EOF Then
                    lProductID = rs.Fields("ReferenceKeyID").lValue
                    lVariantID = rs.Fields("ReferenceKeyVariantID").lValue
                    sUnit = rs.Fields("ComponentPosUnit").sValue
                End If

                ' Bei Externer Position ausstieg 
                If gbIsExternalProductionInformation(oClientInfo, rs.Fields("ExternalProduction").lValue) Then
                    rs.Close()
                    Return True
                End If

                rs.Close()
            End If

            ' Finds the planning row for this order, position and concrete state, where 0 means
            ' there is none.
            Dim lPlanningID As Integer = glGetPlanningIDfromProductionStateID(oClientInfo, lProductionOrderID, lProductionOrderPosID, lProductionStateID)

            ' Wenn es bereits ein Planning Eintrag Gibt dann Update ausführen
            If (lPlanningID <> 0) And (sAction = "INSERT") Then sAction = "UPDATE"

            Select Case sAction
                Case "INSERT"
                    ' neue Planningdaten eintragen 
                    lPlanningID = glGetNextRecordID(oClientInfo, "tdProductPlanning")

                    ' The new row gets PlanningType 2, the client's division, the state date as
                    ' delivery date, the order ID as MainPosID and the concrete state ID as
                    ' StateID, the key later calls use to find it. Str writes a period as the
                    ' decimal separator in any culture, so the SQL literal stays valid.
                    sSqlCmd = "INSERT INTO tdProductPlanning(PlanningID,OrderPosID,PlanningType,DivisionNr,ProductID,DeliveryDate,Quantity,MainPosID,VariantID,StateID)" & _
                              "VALUES(" & lPlanningID & "," & lProductionOrderPosID & ",2," & oClientInfo.oClientProperties.lDivisionNr & "," & lProductID & "," & gsDateTime2Sql(dtStateDate) & "," & _
                              Str(cQuantity) & "," & lProductionOrderID & "," & lVariantID & "," & lProductionStateID & ")"

                    glDBExecute(oClientInfo, sSqlCmd)

                Case "UPDATE"
                    If lPlanningID <> 0 Then
                        ' The sum is clamped so the row never changes sign: existing 10 plus -4
                        ' gives 6 and is updated, while 10 plus -15 would be -5, so it becomes 0,
                        ' and a row at 0 is deleted rather than kept.
                        Dim cPlanningQuantity As Decimal = gcGetDBValue(oClientInfo, "Quantity", "tdProductPlanning", "PlanningID=" & lPlanningID)

                        If ((cPlanningQuantity > 0) And ((cQuantity + cPlanningQuantity) < 0)) Or _
                           ((cPlanningQuantity < 0) And ((cQuantity + cPlanningQuantity) > 0)) Then
                            cPlanningQuantity = 0
                        Else
                            cPlanningQuantity += cQuantity
                        End If

                        If cPlanningQuantity = 0 Then
                            glDBDelete(oClientInfo, "tdProductPlanning", "PlanningID=" & lPlanningID)
                        Else
                            glDBUpdate(oClientInfo, "tdProductPlanning", "Quantity=" & Str(cPlanningQuantity), "PlanningID=" & lPlanningID)
                        End If
                    Else
                        ' Wenn keine Eintragung mit Datum geloescht werden soll (OUT-State)
                        Dim nQuantity As Decimal = cQuantity
                        ' With no row of its own, the change is taken from the planning rows of
                        ' the position's material planning-out states instead.
                        Dim nOutProductionStateID As Integer = glGetProductionStateID(oClientInfo, False, wfEnumComponentPosTypes.wfComponentPosMaterial, wfEnumProductionStateTypes.wfPlanningOut)

                        Dim rsDel As Recordset = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositionStates", "StateID=" & nOutProductionStateID & " and ProductionOrderPosID=" & lProductionOrderPosID)

                        ' Each planning-out state of the position is matched to its planning row
                        ' through StateID, absorbs as much of nQuantity as it can and passes the
                        ' rest on. For example, -8 against rows holding 5 and 6 deletes the 5,
                        ' leaving -3, and updates the 6 to 3. Once nQuantity is 0, the remaining
                        ' rows are left unchanged.
                        While Not rsDel.EOF
                            If nQuantity <> 0 Then
                                Dim nDeletePlanningID As Integer = glGetDBValue(oClientInfo, "PlanningID", "tdProductPlanning", "StateID=" & rsDel("ProductionOrderPositionStateID").lValue)
                                Dim cDeletePlanningQuantity As Decimal = gcGetDBValue(oClientInfo, "Quantity", "tdProductPlanning", "PlanningID=" & nDeletePlanningID)
                                If cDeletePlanningQuantity <> 0 Then
                                    ' An exact cancellation such as 5 plus -5 goes through the
                                    ' else branch and ends with the row deleted and nQuantity at
                                    ' 0.
                                    If ((cDeletePlanningQuantity > 0) And ((nQuantity + cDeletePlanningQuantity) < 0)) Or _
                                       ((cDeletePlanningQuantity < 0) And ((nQuantity + cDeletePlanningQuantity) > 0)) Then
                                        nQuantity += cDeletePlanningQuantity
                                        cDeletePlanningQuantity = 0
                                    Else
                                        cDeletePlanningQuantity += nQuantity
                                        nQuantity = 0
                                    End If

                                    If cDeletePlanningQuantity = 0 Then
                                        glDBDelete(oClientInfo, "tdProductPlanning", "PlanningID=" & nDeletePlanningID)
                                    Else
                                        glDBUpdate(oClientInfo, "tdProductPlanning", "Quantity=" & Str(cDeletePlanningQuantity), "PlanningID=" & nDeletePlanningID)
                                    End If
                                End If
                            End If
                            rsDel.MoveNext()
                        End While
                        rsDel.Close()

                    End If

                ' Uses the same clamp-and-delete rule as UPDATE, but when the state has no
                ' planning row nothing is changed.
                Case "REMOVE"
                    If lPlanningID <> 0 Then
                        Dim cPlanningQuantity As Decimal = gcGetDBValue(oClientInfo, "Quantity", "tdProductPlanning", "PlanningID=" & lPlanningID)

                        If ((cPlanningQuantity > 0) And ((cQuantity + cPlanningQuantity) < 0)) Or _
                           ((cPlanningQuantity < 0) And ((cQuantity + cPlanningQuantity) > 0)) Then
                            cPlanningQuantity = 0
                        Else
                            cPlanningQuantity += cQuantity
                        End If

                        If cPlanningQuantity = 0 Then
                            glDBDelete(oClientInfo, "tdProductPlanning", "PlanningID=" & lPlanningID)
                        Else
                            glDBUpdate(oClientInfo, "tdProductPlanning", "Quantity=" & Str(cPlanningQuantity), "PlanningID=" & lPlanningID)
                        End If
                    End If
            End Select
            ' Runs for every action: after an insert it gets the new ID, and after a delete it
            ' gets the ID of the row just removed.
            gbSetPlanningDate(oClientInfo, lProductionOrderID, lProductionOrderPosID, lProductionStateID, Nothing, Nothing, lPlanningID)

        End If
    End Function

    ''' <summary>
    ''' Describes a production state as a PARAMS string. lStateID is either passed directly or read
    ''' from the concrete order state (bIsOrder, checked first) or position state (bIsOrderPos)
    ''' named by lProductionStateID.
    ''' </summary>
    Public Shared Function gsGetProductionStateAction(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer, _
                                                      Optional ByVal lProductionOrderPosId As Integer = 0, _
                                                      Optional ByVal lStateID As Integer = 0, _
                                                      Optional ByVal lProductionStateID As Integer = 0, _
                                                      Optional ByVal bIsOrder As Boolean = False, Optional ByVal bIsOrderPos As Boolean = False) As String
        Dim rs As Recordset
        Dim sString As String

        Try

            If bIsOrder Then
                lStateID = glGetDBValue(oClientInfo, "StateID", "tdProductionOrderStates", "ProductionOrderStateID=" & lProductionStateID)
            ElseIf bIsOrderPos Then
                lStateID = glGetDBValue(oClientInfo, "StateID", "tdProductionOrderPositionStates", "ProductionOrderPositionStateID=" & lProductionStateID)
            End If
            ' A missing state yields an error text that is still wrapped in PARAMS, whereas an
            ' exception returns the bare message, so callers see two different error shapes.
            rs = grsGetDBRecordset(oClientInfo, "*", "tdProductionStates", "StateID=" & lStateID)
            If rs.EOF Then
                sString = "<PARAMS>" & "Error no StateID" & "</PARAMS>"
                rs.Close()
                Return sString
            Else
                sString = "<PARAMS>"

                ' Boolean flags are written as -1 for true and 0 for false, the Visual Basic
                ' integer values of True and False.
                If rs.Fields("IsStart").bValue Then
                    sString += "<Start>-1</Start>"
                Else
                    sString += "<Start>0</Start>"
                End If

                If rs.Fields("CreateResourcePlan").bValue Then
                    sString += "<Resource>-1</Resource>"
                Else
                    sString += "<Resource>0</Resource>"
                End If

                If rs.Fields("IsRelease").bValue Then
                    sString += "<Release>-1</Release>"
                Else
                    sString += "<Release>0</Release>"
                End If

                If rs.Fields("ContinuousScheduling").bValue Then
                    sString += "<ContinuousScheduling>-1</ContinuousScheduling>"
                Else
                    sString += "<ContinuousScheduling>0</ContinuousScheduling>"
                End If

                If rs.Fields("IsConfirm").bValue Then
                    sString += "<Confirm>-1</Confirm>"
                Else
                    sString += "<Confirm>0</Confirm>"
                End If

                If rs.Fields("IsFinal").bValue Then
                    sString += "<End>-1</End>"
                Else
                    sString += "<End>0</End>"
                End If

                If rs.Fields("IsLocked").bValue Then
                    sString += "<Locked>-1</Locked>"
                Else
                    sString += "<Locked>0</Locked>"
                End If

                ' Only one stock mode is reported: IN wins over OUT, OUT wins over MOVE, and NO
                ' means none of them is set.
                If rs.Fields("StockIn").bValue Then
                    sString += "<Stock>IN</Stock>"
                ElseIf rs.Fields("StockOut").bValue Then
                    sString += "<Stock>OUT</Stock>"
                ElseIf rs.Fields("StockMove").bValue Then
                    sString += "<Stock>MOVE</Stock>"
                Else
                    sString += "<Stock>NO</Stock>"
                End If

                If rs.Fields("CheckMaxQuantity").bValue Then
                    sString += "<ChechMax>-1</ChechMax>"
                Else
                    sString += "<ChechMax>0</ChechMax>"
                End If

                ' With a concrete state record, the open quantity of that record is reported;
                ' otherwise the maximum for the state across the order or position is given.
                If lProductionStateID <> 0 Then
                    sString += "<MaxStateQuantity>" & gcGetOpenSingleStateQuantity(oClientInfo, lProductionStateID, bIsOrderPos) & "</MaxStateQuantity>"
                Else
                    sString += "<MaxStateQuantity>" & gcGetProductionOrderMaxStateQuantity(oClientInfo, lProductionOrderID, lProductionOrderPosId, lStateID) & "</MaxStateQuantity>"
                End If

                ' These two flags are written as their stored numbers, not mapped to -1 or 0.
                sString += "<IsPlanCostState>" & rs.Fields("IsPlanCostState").lValue & "</IsPlanCostState>"

                sString += "<IsCostState>" & rs.Fields("IsCostState").lValue & "</IsCostState>"

                sString += "</PARAMS>"

                rs.Close()
                Return sString
            End If

        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gsGetProductionStateAction ID:" & lProductionOrderID & " PosID:" & lProductionOrderPosId & " - " & ex.Message)
            Return ex.Message
        End Try


    End Function

    ''' <summary>
    ''' Finds the warehouse that manufacturing stock movements of a product use. The variant passed
    ''' in is overwritten with 0, so only the variant-independent stock info row is read.
    ''' </summary>
    Public Shared Function glGetMainWarehouseID(oClientInfo As ClientInfo, lProductID As Integer, lVariantID As Integer, Optional lStockMovement As wfEnumStockMovements = wfEnumStockMovements.wfOUT) As Integer
        Dim rs As Recordset
        Dim lResult As Integer

        lVariantID = 0 ' Temporär lVariantID erstma rausgenommen
        ' Products with a division dependency have per-division stock info, while all others use
        ' the shared row of division 0.
        If gbGetDBValue(oClientInfo, "DivisionDependency", "tdProducts", "ProductID=" & lProductID) Then
            rs = grsGetDBRecordset(oClientInfo, "*", "tdProductStockInfo", "ProductID=" & lProductID & " AND DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr & " AND VariantID=" & lVariantID)
        Else
            rs = grsGetDBRecordset(oClientInfo, "*", "tdProductStockInfo", "ProductID=" & lProductID & " AND DivisionNr=0 AND VariantID=" & lVariantID)
        End If

        If Not rs.EOF Then
            lResult = rs.Fields("MainWarehouse").lValue

            ' The main warehouse is the fallback, and a non-zero manufacturing warehouse for IN or
            ' OUT replaces it. Stock movements always get the main warehouse; for example,
            ' MainWarehouse 3 with ManufacturingWarehouseOut 0 returns 3 for OUT.
            Select Case lStockMovement
                Case wfEnumStockMovements.wfIN
                    If Not rs.Fields("ManufacturingWarehouseIn").lValue = 0 Then
                        lResult = rs.Fields("ManufacturingWarehouseIn").lValue
                    End If
                Case wfEnumStockMovements.wfOUT
                    If Not rs.Fields("ManufacturingWarehouseOut").lValue = 0 Then
                        lResult = rs.Fields("ManufacturingWarehouseOut").lValue
                    End If
                Case wfEnumStockMovements.wfSTOCKMOVEMENT


            End Select


        Else
            ' Returns 0 when the product has no stock info row.
            lResult = 0
        End If
        rs.Close()


        Return lResult

    End Function

    ''' <summary>
    ''' A product counts as a stock product when its product type has IsStock set; any error is
    ''' logged and reported as False.
    ''' </summary>
    Public Shared Function gbIsStockProduct(oClientInfo As ClientInfo, lProductID As Integer) As Boolean
        Try

            Dim ProductTypeID As Integer = glGetDBValue(oClientInfo, "ProductType", "tdProducts", "ProductID=" & lProductID)

            Return gbGetDBValue(oClientInfo, "IsStock", "tdProductTypes", "ProductTypeID=" & ProductTypeID)
        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gbIsStockProduct ProductID:" & lProductID & " - " & ex.Message)
            Return False
        End Try

    End Function


End Class
