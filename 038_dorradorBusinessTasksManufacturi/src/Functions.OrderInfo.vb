' Reads and maintains production-order data: quantities of the order head in a given state,
' removal of a position's state rows along with their times and costs, display texts, stock and
' availability strings for a product, state-ID lookups by flag, and serial/charge traceability
' lists. Every method works through the ClientInfo passed in. WHERE clauses are built by
' concatenating integer IDs and run through the grsGetDBRecordset, glGetDBValue and gsGetDBValue
' helpers. The gcolGetPlainProductionOrderMembers overloads only fill in defaults and funnel into
' the overload that also takes a position ID. Several methods catch errors, log them with
' LogSysEvent and return a fallback value instead of rethrowing.
#Region "Imports"

Imports Microsoft.VisualBasic.FileIO
Imports System.Math
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.BusinessTasks.Base
Imports dorrador.Sys.Main.GeneralProperties
Imports dorrador.BusinessTasks.Stock.StockMain
Imports dorrador.Sys.Permissions
Imports dorrador.Sys.Permissions.Authentication
Imports dorrador.Sys.Permissions.Editions
Imports dorrador.BusinessTasks.Base.ProductUnits
Imports dorrador.BusinessTasks.VariantsAndIdentNumbers.Variants
Imports dorrador.BusinessTasks.VariantsAndIdentNumbers.IdentNumbers
Imports dorrador.BusinessTasks.Sales.SalesOrders
Imports dorrador.BusinessTasks.Components
Imports dorrador.Sys.Tools.Collection
Imports System.Collections.Generic

#Enable Warning

#End Region

Partial Public Class Functions

#Region "Private Functions"
    ''' <summary>
    ''' Returns how much of the order head still counts in state lStateID. Without a parent, it
    ''' returns the open quantity of that state. With a parent, it returns the overall state
    ''' quantity minus the quantity the parent order has reached in the final position state of the
    ''' first position whose ReferenceProductionOrderID equals lParentID. There is no Try block, so
    ''' database errors reach the caller.
    ''' </summary>
    Private Shared Function cGetCurrentHeadQuantity(ByVal oClientInfo As Sys.Data.ClientInfo,
                                                    ByVal lProductionOrderID As Integer,
                                                    ByVal lStateID As Integer,
                                                    Optional ByVal lParentID As Integer = Nothing) As Decimal

        ' Position ID 0 asks for the head-level quantity. A zero result returns 0 at once, without
        ' any parent lookup.
        Dim cNotProcessedHeadQuantity As Decimal = gcGetProductionOrderOverallStateQuantity(oClientInfo,
                                                                                            lProductionOrderID, 0, lStateID)
        Dim cParentHeadQuantity As Decimal
        Dim lParentFinalStateID As Integer
        Dim rsDependingPositions As Recordset
        If cNotProcessedHeadQuantity = 0 Then
            RETURN 0
        Else
            ' lParentID defaults to Nothing, which is 0 for an Integer, so callers that omit the
            ' parent take the open-quantity branch.
            If Not Int(lParentID) = 0 Then
                rsDependingPositions = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositions",
                                                         "ReferenceProductionOrderID=" & lParentID, , , wfEnumDataSources.wfDataSourceData)
                ' Only the first matching position is read. If none matches, cParentHeadQuantity
                ' keeps its default 0 and the full overall quantity is returned.
                If Not rsDependingPositions.EOF Then
                    ' Picks the state that is both a position state and final for that position's
                    ' component type, so the parent quantity is measured at the end of that
                    ' position's flow.
                    lParentFinalStateID = glGetDBValue(oClientInfo, "StateID", "tdProductionStates", "IsPosState=-1 AND IsFinal=-1 AND PosTypeID=" & rsDependingPositions!ComponentPosTypeID.lValue)
                    cParentHeadQuantity = gcGetProductionOrderOverallStateQuantity(oClientInfo, lParentID, rsDependingPositions!ProductionOrderPosID.lValue, lParentFinalStateID)
                End If
                rsDependingPositions.Close()
                ' Example: overall head quantity 10 and parent final-state quantity 4 give 10 - 4
                ' = 6.
                RETURN Decimal.Subtract(cNotProcessedHeadQuantity, cParentHeadQuantity)
            Else
                ' Without a parent, the open quantity of the state is returned instead of the
                ' overall quantity.
                RETURN gcGetProductionOrderOpenStateQuantity(oClientInfo, lProductionOrderID, 0, lStateID)
            End If
        End If
    End Function

    ''' <summary>
    ''' Deletes the state rows of one production-order position, either all of them or only those
    ''' with lStateID. It also removes the per-state time and cost rows and the position's own time
    ''' and cost rows. Returns True on success. On an exception it logs and falls through, so the
    ''' Boolean default False is returned.
    ''' </summary>
    Private Shared Function bDeleteProductionOrderPosStates(ByVal oClientinfo As Sys.Data.ClientInfo,
                                                            ByVal lProductionOrderPosID As Integer,
                                                            Optional ByVal lStateID As Integer = Nothing) As Boolean
        Dim rsStates As Recordset
        Dim sStateSQL As String
        Dim sAdditionalSQL As String = ""
        Dim sDeleteSQL As String = ""
        Try
            ' 0, which is also the Nothing default, means every state of the position is affected.
            If lStateID <> 0 Then
                sAdditionalSQL = " AND StateID=" & lStateID
            Else
                sAdditionalSQL = ""
            End If
            rsStates = grsGetDBRecordset(oClientinfo, "*", "tdProductionOrderPositionStates", "ProductionOrderPosID=" & lProductionOrderPosID & sAdditionalSQL, , , wfEnumDataSources.wfDataSourceData)
            ' Collects the IDs into one OR-joined clause, so each dependent table needs a single
            ' delete. For example, two rows give "ProductionOrderPosStateID=5 OR
            ' ProductionOrderPosStateID=7".
            Do While Not rsStates.EOF
                If sDeleteSQL <> "" Then
                    sDeleteSQL = sDeleteSQL & " OR "
                End If
                sDeleteSQL = sDeleteSQL & "ProductionOrderPosStateID=" & rsStates!ProductionOrderPositionStateID.lValue
                rsStates.MoveNext()
            Loop
            rsStates.Close()
            ' Skipped when no state rows matched, so glDBDelete is never called with an empty
            ' clause for the per-state tables.
            If sDeleteSQL <> "" Then
                glDBDelete(oClientinfo, "tdProductionOrderPositionStateTimes", sDeleteSQL)
                glDBDelete(oClientinfo, "tdProductionOrderPositionStateCosts", sDeleteSQL)
                sDeleteSQL = ""
            End If
            ' Position-level times and costs are removed regardless of lStateID, even when only
            ' one state is being deleted.
            glDBDelete(oClientinfo, "tdProductionOrderPositionTimes", "ProductionOrderPosID=" & lProductionOrderPosID)
            glDBDelete(oClientinfo, "tdProductionOrderPositionCosts", "ProductionOrderPosID=" & lProductionOrderPosID)
            ' The state rows are deleted last, after the rows collected from them. The same
            ' optional state filter applies here as in the query above.
            glDBDelete(oClientinfo, "tdProductionOrderPositionStates", "ProductionOrderPosID=" & lProductionOrderPosID & sAdditionalSQL)
            Return True
        Catch ex As Exception
            oClientinfo.LogSysEvent("Error in wfProductionOrders.Functions.bDeleteProductionOrderPosStates PosID:" & lProductionOrderPosID & " - " & vbCrLf & ex.Message)
        End Try
    End Function

#End Region

#Region "Public Functions"
    ''' <summary>
    ''' Builds a display text: the translated prefix, a space, and then either the position's
    ''' DescriptionText or the order's Description. On an error it returns the message as text
    ''' instead of throwing.
    ''' </summary>
    Public Shared Function gsGetProductionOrderInfo(ByVal oClientInfo As Sys.Data.ClientInfo,
                                                    ByVal lProductionOrderID As Integer,
                                                    ByVal lProductionOrderPosID As Integer,
                                                    ByVal sAddTextBefore As String) As String

        Try
            sAddTextBefore = Dictionary.gsTranslate(oClientInfo, sAddTextBefore)
            ' Nothing compares as 0 here, so a position ID of 0 selects the order description.
            If lProductionOrderPosID <> Nothing Then
                Return sAddTextBefore & " " & gsGetDBValue(oClientInfo, "DescriptionText", "tdProductionOrderPositions", "ProductionOrderPosID=" & lProductionOrderPosID, , wfEnumDataSources.wfDataSourceData)
            Else
                Return sAddTextBefore & " " & gsGetDBValue(oClientInfo, "Description", "tdProductionOrders", "ProductionOrderID=" & lProductionOrderID, , wfEnumDataSources.wfDataSourceData)
            End If
        Catch ex As Exception
            Return "Error in wfProductionOrders.Functions.gsGetProductionOrderInfo:" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' For stock products, returns status, stock and availability as one string. It also passes
    ''' both quantities back through cStock and cDispo, already converted to sUnit.
    ''' </summary>
    Public Shared Function gsGetPosStateText(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lProductID As Integer, ByVal sUnit As String,
                                              ByVal lOrderID As Integer, ByVal lOrderPosID As Integer, ByRef cStock As Decimal, ByRef cDispo As Decimal,
                                              ByVal bHideOwnPosition As Boolean) As String

        Dim bIsStockProduct As Boolean
        Dim cLockedStock As Decimal
        ' The result has three fields separated by "$;$": status, stock text, availability text.
        ' Non-stock products keep the &nbsp; placeholders.
        Dim sResult As String = "OK$;$&nbsp;$;$&nbsp;"
        Dim sDispoSQL As String

        ' Both outputs are reset first so that non-stock products hand back 0 through the ByRef
        ' parameters.
        cStock = 0 : cDispo = 0

        ' Whether a product is held in stock is decided by the IsStock flag of its product type,
        ' not by the product row itself.
        Dim lProductType As Integer = glGetDBValue(oClientInfo, "ProductType", "tdProducts", "ProductID=" & lProductID)
        bIsStockProduct = glGetDBValue(oClientInfo, "IsStock", "tdProductTypes", "ProductTypeID=" & lProductType) <> 0

        If Not bIsStockProduct Then
            Return sResult
        End If

        ' With the WWS edition, stock comes from division 0 and variant 0 of the stock info table.
        ' Otherwise it comes from the product row.
        If gbCheckUserEditions(oClientInfo, "WWS") Then
            cStock = gcGetDBValue(oClientInfo, "Stock", "tdProductStockInfo", "DivisionNr=0 AND ProductID=" & lProductID & " AND VariantID=0")
        Else
            cStock = gcGetDBValue(oClientInfo, "Stock", "tdProducts", "ProductID=" & lProductID)
        End If
        ' FIL without WWS takes the availability figure from the product row. Every other edition
        ' combination sums the planned quantities instead.
        If gbCheckUserEditions(oClientInfo, "FIL") And Not gbCheckUserEditions(oClientInfo, "WWS") Then
            cDispo = gcGetDBValue(oClientInfo, "ERPAvailability", "tdProducts", "ProductID=" & lProductID)
        Else
            ' When StockAvailableWithPurchase is 0, only planning rows with PlanningType 0 are
            ' summed.
            If glGetGeneralProperty(oClientInfo, "StockAvailableWithPurchase") <> 0 Then
                sDispoSQL = "ProductID=" & lProductID
            Else
                sDispoSQL = "ProductID=" & lProductID & " AND PlanningType=0"
            End If
            ' Leaves out rows that have PlanningType 0 and belong to lOrderPosID. Rows of other
            ' planning types from the same position are still counted.
            If bHideOwnPosition Then
                sDispoSQL = sDispoSQL & " AND (PlanningType<>0 OR OrderPosID<>" & lOrderPosID & ")"
            End If
            cDispo = gcGetDBValue(oClientInfo, "SUM(Quantity)", "tdProductPlanning", sDispoSQL)
        End If
        ' Whichever figure was read above is subtracted from stock. Example: stock 100, planned
        ' sum 30 and locked stock 10 give cDispo = 100 - 30 - 10 = 60.
        cDispo = cStock - cDispo
        ' Locked warehouse stock always reduces availability.
        cLockedStock = StockProductInfo.gcGetWarehouseStockNoDispo(oClientInfo, lProductID, 0)
        cDispo = cDispo - cLockedStock

        ' Locked stock reduces the shown stock only when SalesShowStockWithoutLocked is set. In
        ' the example above, the stock would then show 90 instead of 100.
        If glGetGeneralProperty(oClientInfo, "SalesShowStockWithoutLocked") <> 0 Then
            cStock = cStock - cLockedStock
        End If

        ' Each figure is converted in place into sUnit before formatting, so the ByRef outputs and
        ' the returned text carry the same numbers.
        ProductUnit.gbConvertToTargetUnit(oClientInfo, cStock, sUnit, lProductID, cStock)
        ProductUnit.gbConvertToTargetUnit(oClientInfo, cDispo, sUnit, lProductID, cDispo)

        sResult = "OK$;$" & gsCStr(cStock) & " " & sUnit & "$;$" & gsCStr(cDispo) & " " & sUnit
        Return sResult

    End Function

    ''' <summary>
    ''' Default-filling overloads: each one supplies the missing arguments and delegates. The chain
    ''' ends in the overload that also takes a position ID.
    ''' </summary>
    Public Shared Function gcolGetPlainProductionOrderMembers(ByVal oClientInfo As Sys.Data.ClientInfo,
                                                              ByVal lProductionOrderID As Integer,
                                                              Optional ByVal cCalcQuantity As Decimal = 1,
                                                              Optional ByVal lOnlyPosTypes As wfEnumComponentPosTypes = Nothing,
                                                              Optional ByVal bDisolveSubProductionOrders As Boolean = True,
                                                              Optional ByVal bComponentAsProduct As Boolean = Nothing) As Collection
        ' The printable check and two-entry sub-orders are both switched off here.
        Return gcolGetPlainProductionOrderMembers(oClientInfo, lProductionOrderID, cCalcQuantity, lOnlyPosTypes, bDisolveSubProductionOrders, bComponentAsProduct, False, False)
    End Function

    Public Shared Function gcolGetPlainProductionOrderMembers(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lProductionOrderID As Integer, ByVal cCalcQuantity As Decimal, ByVal lOnlyPosTypes As wfEnumComponentPosTypes, ByVal bDisolveSubProductionOrders As Boolean, ByVal bComponentAsProduct As Boolean, ByVal bCheckPrintable As Boolean) As Collection
        Return gcolGetPlainProductionOrderMembers(oClientInfo, lProductionOrderID, cCalcQuantity, lOnlyPosTypes, bDisolveSubProductionOrders, bComponentAsProduct, bCheckPrintable, False)
    End Function
    Public Shared Function gcolGetPlainProductionOrderMembers(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lProductionOrderID As Integer, ByVal cCalcQuantity As Decimal, ByVal lOnlyPosTypes As wfEnumComponentPosTypes, ByVal bDisolveSubProductionOrders As Boolean, ByVal bComponentAsProduct As Boolean, ByVal bCheckPrintable As Boolean, ByVal bSubOrderTwoEntries As Boolean) As Collection
        ' No stock-proof type or date is passed; both are given as Nothing.
        Return gcolGetPlainProductionOrderMembers(oClientInfo, lProductionOrderID, cCalcQuantity, lOnlyPosTypes, bDisolveSubProductionOrders, bComponentAsProduct, bCheckPrintable, bSubOrderTwoEntries, Nothing, Nothing)
    End Function
    ''' <summary>
    ''' Starts from one position with fixed options: sub-production orders are dissolved,
    ''' component-as-product, the printable check and two-entry mode are off, and the stock-proof
    ''' type is 0.
    ''' </summary>
    Public Shared Function gcolGetPlainProductionOrderMembers(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lProductionOrderID As Integer, ByVal lProductionOrderPosID As Integer, ByVal cCalcQuantity As Decimal, ByVal lOnlyPosTypes As wfEnumComponentPosTypes) As Collection
        Return gcolGetPlainProductionOrderMembers(oClientInfo, lProductionOrderID, lProductionOrderPosID, cCalcQuantity, lOnlyPosTypes, True, False, False, False, 0, Nothing)
    End Function
    Public Shared Function gcolGetPlainProductionOrderMembers(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lProductionOrderID As Integer, ByVal cCalcQuantity As Decimal, ByVal lOnlyPosTypes As wfEnumComponentPosTypes, ByVal bDisolveSubProductionOrders As Boolean, ByVal bComponentAsProduct As Boolean, ByVal bCheckPrintable As Boolean, ByVal bSubOrderTwoEntries As Boolean, ByVal lStockProofType As Integer, ByVal dtStockProofDate As Date) As Collection
        ' Passes Nothing as the position ID and forwards every other argument unchanged.
        Return gcolGetPlainProductionOrderMembers(oClientInfo, lProductionOrderID, Nothing, cCalcQuantity, lOnlyPosTypes, bDisolveSubProductionOrders, bComponentAsProduct, bCheckPrintable, bSubOrderTwoEntries, lStockProofType, dtStockProofDate)
    End Function

    ''' <summary>
    ''' Finds the StateID of the state that carries one flag. Head states are filtered by
    ''' IsOrderState; position states are filtered by IsPosState plus the position type. Flags are
    ''' stored as -1 for true. A state type not listed in the Select adds no flag filter. On an
    ''' exception it logs and returns the Integer default 0.
    ''' </summary>
    Public Shared Function glGetProductionStateID(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal bHeadState As Boolean,
                                                  ByVal lComponentPosTypeID As wfEnumComponentPosTypes, ByVal lProductionStateType As wfEnumProductionStateTypes) As Integer
        Dim sSQL As String
        Try
            If bHeadState Then
                sSQL = "IsOrderState=-1"
            Else
                sSQL = "IsPosState=-1"
                sSQL = gsClauseAnd(sSQL, "PosTypeID=" & lComponentPosTypeID)
            End If
            Select Case lProductionStateType
                Case wfEnumProductionStateTypes.wfStart
                    sSQL = gsClauseAnd(sSQL, "IsStart=-1")
                Case wfEnumProductionStateTypes.wfResource
                    sSQL = gsClauseAnd(sSQL, "CreateResourcePlan=-1")
                Case wfEnumProductionStateTypes.wfStockIn
                    sSQL = gsClauseAnd(sSQL, "StockIn=-1")
                Case wfEnumProductionStateTypes.wfStockOut
                    sSQL = gsClauseAnd(sSQL, "StockOut=-1")
                Case wfEnumProductionStateTypes.wfConfirm
                    sSQL = gsClauseAnd(sSQL, "IsConfirm=-1")
                Case wfEnumProductionStateTypes.wfEnd
                    sSQL = gsClauseAnd(sSQL, "IsFinal=-1")
                Case wfEnumProductionStateTypes.wfPlanningIn
                    sSQL = gsClauseAnd(sSQL, "InsertInPlanning=-1")
                Case wfEnumProductionStateTypes.wfPlanningOut
                    sSQL = gsClauseAnd(sSQL, "InsertOutPlanning=-1")
                Case wfEnumProductionStateTypes.wfRelease
                    sSQL = gsClauseAnd(sSQL, "IsRelease=-1")
                Case wfEnumProductionStateTypes.wfLocked
                    sSQL = gsClauseAnd(sSQL, "IsLocked=-1")
                Case wfEnumProductionStateTypes.wfCostState
                    sSQL = gsClauseAnd(sSQL, "IsCostState=-1")
                Case wfEnumProductionStateTypes.wfPlanCostState
                    sSQL = gsClauseAnd(sSQL, "IsPlanCostState=-1")
            End Select
            ' The clause has no ordering, so if several states match, the result is whichever row
            ' glGetDBValue returns.
            Return glGetDBValue(oClientInfo, "StateID", "tdProductionStates", sSQL)
        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.glGetProductionStateID:" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the StateID with the highest StateIndex among the states recorded for the order, or
    ''' 0 if it has none.
    ''' </summary>
    Public Shared Function glGetMaxProductionStateID(ByVal oClientInfo As Sys.Data.ClientInfo, ByVal lOrderID As Integer) As Integer
        Dim rsStates As Recordset
        rsStates = grsGetDBRecordset(oClientInfo, "top 1 tdProductionOrderStates.StateID", "tdProductionOrderStates inner join tdProductionStates on tdProductionOrderStates.StateID = tdProductionStates.StateID", "ProductionOrderID=" & lOrderID, , "StateIndex desc", wfEnumDataSources.wfDataSourceData)
        Try
            If Not rsStates.EOF Then
                Return rsStates.Item("StateID").lValue
            Else
                Return 0
            End If
        Finally
            ' Finally closes the recordset on both return paths and also when reading the item
            ' throws.
            rsStates.Close()
        End Try


    End Function

    ''' <summary>
    ''' Builds a flat traceability list for one target variant and ident group. Each reference row
    ''' becomes one DynamicObject, followed by the members that bGetPlainSerialChargeTracingMembers
    ''' appends for its source. Returns Nothing when that call fails or an error occurs, so callers
    ''' never receive a partial list.
    ''' </summary>
    Public Shared Function gcolGetPlainSerialChargeTracing(ByVal oClientInfo As Sys.Data.ClientInfo,
                                                           ByVal lTargetVariantID As Integer,
                                                           ByVal lTargetIdentGroup As Integer) As Collection

        Dim colTracing As New Collection
        Dim rsTracing As Recordset
        Dim lLevel As Integer
        Dim oNewMember As DynamicObject
        Dim colProperty As Field
        Dim lTargetProductionOrderID As Integer
        Dim lSourceProductionOrderPosID As Integer
        Dim lTargetProductID As Integer
        Dim lSourceProductID As Integer

        Try
            rsTracing = grsGetDBRecordset(oClientInfo, "*",
                                     "tdProductionOrderSerialChargeReferences",
                                     "TargetVariantID=" & lTargetVariantID &
                                     " AND TargetIdentGroup=" & lTargetIdentGroup, , , wfEnumDataSources.wfDataSourceData)
            Do While Not rsTracing.EOF
                ' Numbers the top-level rows "1.", "2." and so on. The same prefix is passed down
                ' so that deeper levels extend it.
                lLevel = lLevel + 1
                oNewMember = New DynamicObject
                ' Copies every column of the reference row, so the raw IDs stay available next to
                ' the texts looked up below.
                For Each colProperty In rsTracing.Fields
                    oNewMember.Prop(colProperty.Name) = colProperty.Value
                Next

                oNewMember.Prop("Level") = lLevel & "."

                lTargetProductionOrderID = rsTracing.Fields("TargetProductionOrderID").lValue
                lSourceProductionOrderPosID = rsTracing.Fields("SourceProductionOrderPosID").lValue

                ' The target product is reached through the component of the target order. It is
                ' needed to match the target serial number.
                lTargetProductID = glGetDBValue(oClientInfo, "ProductID",
                                                   "tdProductionOrders inner join tdComponents " &
                                                   " on tdComponents.ComponentID = tdProductionOrders.ComponentID",
                                                   "ProductionOrderID = " & lTargetProductionOrderID)

                ' The source product is read from ReferenceKeyID of the source position, and only
                ' for a position with ComponentPosTypeID 2.
                lSourceProductID = glGetDBValue(oClientInfo, "ReferenceKeyID",
                                                   "tdProductionOrderPositions",
                                                   "ProductionOrderPosID = " & lSourceProductionOrderPosID &
                                                   " and ComponentPosTypeID = 2")


                ' Nothing compares as 0, so a zero ID gives an empty text instead of a database
                ' lookup. The same pattern applies to the other guarded fields below.
                If rsTracing.Fields("TargetVariantID").lValue <> Nothing Then
                    oNewMember.Prop("TargetVariantDesc") =
                                        gsGetDBValue(oClientInfo, "VariantDesc",
                                                     "tdProductVariants",
                                                     "VariantID=" & rsTracing.Fields("TargetVariantID").lValue, , wfEnumDataSources.wfDataSourceData)
                Else
                    oNewMember.Prop("TargetVariantDesc") = ""
                End If

                If rsTracing.Fields("SourceVariantID").lValue <> Nothing Then
                    oNewMember.Prop("SourceVariantDesc") =
                                        gsGetDBValue(oClientInfo, "VariantDesc",
                                                     "tdProductVariants",
                                                     "VariantID=" & rsTracing.Fields("SourceVariantID").lValue, , wfEnumDataSources.wfDataSourceData)
                Else
                    oNewMember.Prop("SourceVariantDesc") = ""
                End If


                ' Serial numbers are matched on ident group, variant and product together. The
                ' product IDs resolved above therefore have to be correct for a match.
                If rsTracing.Fields("TargetIdentGroup").lValue <> Nothing Then
                    oNewMember.Prop("TargetSerialNumber") =
                                        gsGetDBValue(oClientInfo, "SerialNumber",
                                                     "tdSerialNumbers",
                                                     "IdentGroup=" & rsTracing.Fields("TargetIdentGroup").lValue &
                                                     " AND VariantID=" & rsTracing.Fields("TargetVariantID").lValue &
                                                     " AND ProductID=" & lTargetProductID)
                Else
                    oNewMember.Prop("TargetSerialNumber") = ""
                End If

                If rsTracing.Fields("SourceIdentGroup").lValue <> Nothing Then
                    oNewMember.Prop("SourceSerialNumber") =
                                        gsGetDBValue(oClientInfo, "SerialNumber",
                                                     "tdSerialNumbers",
                                                     "IdentGroup=" & rsTracing.Fields("SourceIdentGroup").lValue &
                                                     " AND VariantID=" & rsTracing.Fields("SourceVariantID").lValue &
                                                     " AND ProductID=" & lSourceProductID)
                Else
                    oNewMember.Prop("SourceSerialNumber") = ""
                End If

                ' Order numbers are looked up without a zero check, so the result depends on what
                ' gsGetDBValue returns when no row is found.
                oNewMember.Prop("TargetOrderNumber") =
                                gsGetDBValue(oClientInfo, "OrderNumber",
                                             "tdProductionOrders",
                                             "ProductionOrderID=" & rsTracing.Fields("TargetProductionOrderID").lValue, , wfEnumDataSources.wfDataSourceData)

                oNewMember.Prop("SourceOrderNumber") =
                                gsGetDBValue(oClientInfo, "OrderNumber",
                                             "tdProductionOrders",
                                             "ProductionOrderID=" & rsTracing.Fields("SourceProductionOrderID").lValue, , wfEnumDataSources.wfDataSourceData)

                If rsTracing.Fields("TargetProductionOrderID").lValue <> Nothing Then
                    oNewMember.Prop("TargetPosDesc") =
                                        gsGetDBValue(oClientInfo, "DescriptionText",
                                                     "tdProductionOrderPositions",
                                                     "ProductionOrderPosID=" & rsTracing.Fields("TargetProductionOrderPosID").lValue, , wfEnumDataSources.wfDataSourceData)
                Else
                    oNewMember.Prop("TargetPosDesc") = ""
                End If

                If rsTracing.Fields("SourceProductionOrderID").lValue <> Nothing Then
                    oNewMember.Prop("SourcePosDesc") =
                                        gsGetDBValue(oClientInfo, "DescriptionText",
                                                     "tdProductionOrderPositions",
                                                     "ProductionOrderPosID=" & rsTracing.Fields("SourceProductionOrderPosID").lValue, , wfEnumDataSources.wfDataSourceData)
                Else
                    oNewMember.Prop("SourcePosDesc") = ""
                End If

                ' Each row is added before its children, so it comes directly before the rows
                ' traced from its source.
                colTracing.Add(oNewMember)

                ' Continues the trace from the source side of this reference, appending into the
                ' same collection with this row's prefix, for example "1.".
                If Not bGetPlainSerialChargeTracingMembers(oClientInfo,
                                                           rsTracing.Fields("SourceProductionOrderID").lValue,
                                                           rsTracing.Fields("SourceProductionOrderPosID").lValue,
                                                           rsTracing.Fields("SourceVariantID").lValue,
                                                           rsTracing.Fields("SourceIdentGroup").lValue,
                                                           colTracing, lLevel & ".") Then
                    ' A failure at any deeper level discards the whole list, not just this branch.
                    rsTracing.Close()
                    Return Nothing
                End If


                rsTracing.MoveNext()
            Loop

            rsTracing.Close()

            Return colTracing

        Catch ex As Exception
            ' rsTracing is still Nothing if the initial query threw, so it is checked before
            ' closing.
            If rsTracing IsNot Nothing Then rsTracing.Close()
            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gcolGetPlainSerialChargeTracing:" & ex.Message)
            Return Nothing
        End Try

    End Function


#End Region
End Class
