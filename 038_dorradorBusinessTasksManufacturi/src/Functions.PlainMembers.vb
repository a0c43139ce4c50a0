' Flattens production-order trees into flat collections of dynamic objects, one object per listed
' row. Each object carries every column of its source record plus looked-up display values and a
' dotted level string such as "1.2.". The public entry points create the collection and pass it to
' private recursive helpers, which append to it in depth-first order. Position lists follow child
' positions through ParentID and, when asked, referenced sub-orders. Head lists follow sub-orders
' through MainProductionOrderID, and serial/charge tracing follows source references back from a
' target position.
Imports dorrador.BusinessTasks.Main.Functions
Imports dorrador.BusinessTasks.Stock.Main
Imports dorrador.BusinessTasks.Stock.Functions
Imports dorrador.BusinessTasks.Stock.Proposals
Imports dorrador.BusinessTasks.Stock.Orders

Imports dorrador.BusinessTasks.Purchase.Orders.OrderProposals

Imports dorrador.BusinessTasks.Production.Proposals
Imports dorrador.BusinessTasks.Production.Proposals.Functions
Imports dorrador.BusinessTasks.Production.Orders.Functions

Imports dorrador.BusinessTasks.Manufacturing.Components
Imports dorrador.BusinessTasks.Manufacturing.Components.PublicEnums
Imports dorrador.BusinessTasks.Manufacturing.WorkPlans
Imports dorrador.BusinessTasks.Manufacturing.BaseProductUnits
Imports dorrador.BusinessTasks.Manufacturing.ProductionTools
Imports dorrador.BusinessTasks.Marketing.SalesOrders

Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data.cCacheFunctions

Imports System.Math


Partial Public Class Functions


#Region "Enumerations"

    ''' <summary>
    ''' Stock movement directions. wfMOVE and wfSTOCKMOVEMENT share the value 3, so either name
    ''' gives the same integer and code cannot tell them apart after conversion.
    ''' </summary>
    Public Enum wfEnumStockMovements
        wfIN = 1
        wfOUT = 2
        wfMOVE = 3
        wfSTOCKMOVEMENT = 3
        ' Movement types (tdStockMovementTypes) that gbStockMovement books: 18 takes out, 19 puts
        ' in with a price, 2 transfers.
        wfProduced = 18
        ''' <summary>
        ''' wfPoduced2 and wfScrapIN both equal 19, so a comparison against one also matches the
        ''' other.
        ''' </summary>
        wfPoduced2 = 19
        wfPoduced3 = 2
        wfScrapIN = 19
    End Enum

    ''' <summary>
    ''' Production state flags. Each value is a distinct power of two, so several states can be
    ''' combined in one integer with Or and tested with And. For example, wfStart Or wfRelease gives
    ''' 17.
    ''' </summary>
    Public Enum wfEnumProductionStateTypes
        wfStart = 1
        wfResource = 2
        wfConfirm = 4
        wfEnd = 8
        wfRelease = 16
        wfLocked = 32
        wfStockIn = 64
        wfStockOut = 128
        wfStockMove = 256
        wfPlanningIn = 512
        wfPlanningOut = 1024
        wfCostState = 2048
        wfPlanCostState = 4096
    End Enum

#End Region

#Region "Serial Charge Tracing"

    ''' <summary>
    ''' Walks serial/charge references backwards from a target position, adding one object per
    ''' reference row to colMembers. It then recurses with that row's source order, position,
    ''' variant and ident group as the new target, so the list runs from the given target down
    ''' through all of its sources. Recursion stops on a branch when a source has no reference rows
    ''' of its own. It returns True when the whole walk succeeds and False when any level fails or
    ''' throws.
    ''' </summary>
    Private Shared Function bGetPlainSerialChargeTracingMembers(oClientInfo As Sys.Data.ClientInfo, ByVal lTargetProductionOrderID As Integer, ByVal lTargetProductionOrderPosID As Integer, ByVal lTargetVariantID As Integer, ByVal lTargetIdentGroup As Integer, ByVal colMembers As Sys.Tools.Collection, ByVal sLevel As String) As Boolean
        Dim oOrderMembers As New Sys.Tools.Collection
        Dim lLevel As Integer
        Dim oField As Sys.Data.Field
        Dim oProductionOrderMember As Sys.Tools.DynamicObject
        Dim rsData As Sys.Data.Recordset = Nothing
        Try
            ' The target is matched on all four keys (order, position, variant and ident group),
            ' so a different serial number of the same position yields a separate chain.
            rsData = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderSerialChargeReferences", _
                                              "TargetProductionOrderID=" & lTargetProductionOrderID _
                                              & " AND TargetProductionOrderPosID=" & lTargetProductionOrderPosID _
                                              & " AND TargetVariantID=" & lTargetVariantID _
                                              & " AND TargetIdentGroup=" & lTargetIdentGroup, _
                                              , , wfEnumDataSources.wfDataSourceData)
            Dim lSourcePosID As Integer
            Dim lSourceProductID As Integer
            Dim lTargetProductID As Integer

            While Not rsData.EOF
                ' lLevel counts the reference rows at this depth. It is appended to sLevel for the
                ' next call, so the second row under "1." passes "1.2." downward.
                lLevel = lLevel + 1
                oProductionOrderMember = New Sys.Tools.DynamicObject

                ' Copies every column of the reference row under its own name before the derived
                ' display properties are added.
                For Each oField In rsData.Fields
                    oProductionOrderMember.Prop(oField.Name) = oField.Value
                Next

                lSourcePosID = rsData.Fields("SourceProductionOrderPosID").lValue

                ' The product of the target order is found through its component. It depends only
                ' on the parameter, so it is the same for every row in this loop and is needed to
                ' pick the target serial number.
                lTargetProductID = glGetDBValue(oClientInfo, "ProductID", "tdProductionOrders inner join tdComponents " & _
                                " on tdComponents.ComponentID = tdProductionOrders.ComponentID", "ProductionOrderID = " & lTargetProductionOrderID, , wfEnumDataSources.wfDataSourceData)

                ' The source product comes from the source position's ReferenceKeyID, and only
                ' when that position has ComponentPosTypeID 2.
                lSourceProductID = glGetDBValue(oClientInfo, "ReferenceKeyID", "tdProductionOrderPositions", "ProductionOrderPosID = " & lSourcePosID & " and ComponentPosTypeID = 2", , wfEnumDataSources.wfDataSourceData)

                ' Variant descriptions are looked up only for non-zero variant IDs. Zero means no
                ' variant, and an empty string is stored instead of querying.
                If rsData.Fields("TargetVariantID").lValue <> 0 Then
                    oProductionOrderMember.Prop("TargetVariantDesc") = gsGetDBValue(oClientInfo, "VariantDesc", "tdProductVariants", "VariantID=" & rsData.Fields("TargetVariantID").lValue, , wfEnumDataSources.wfDataSourceData)
                Else
                    oProductionOrderMember.Prop("TargetVariantDesc") = ""
                End If

                If rsData.Fields("SourceVariantID").lValue <> 0 Then
                    oProductionOrderMember.Prop("SourceVariantDesc") = gsGetDBValue(oClientInfo, "VariantDesc", "tdProductVariants", "VariantID=" & rsData.Fields("SourceVariantID").lValue, , wfEnumDataSources.wfDataSourceData)
                Else
                    oProductionOrderMember.Prop("SourceVariantDesc") = ""
                End If

                ' A serial number is identified by ident group, variant and product together. This
                ' is why the target product was looked up first.
                If rsData.Fields("TargetIdentGroup").lValue <> 0 Then
                    oProductionOrderMember.Prop("TargetSerialNumber") = gsGetDBValue(oClientInfo, "SerialNumber", "tdSerialNumbers", "IdentGroup=" & rsData.Fields("TargetIdentGroup").lValue & " AND VariantID=" & rsData.Fields("TargetVariantID").lValue & " AND ProductID=" & lTargetProductID, , wfEnumDataSources.wfDataSourceData)
                Else
                    oProductionOrderMember.Prop("TargetSerialNumber") = ""
                End If

                ' The source side uses the same three-key match with the source product taken from
                ' the source position.
                If rsData.Fields("SourceIdentGroup").lValue <> 0 Then
                    oProductionOrderMember.Prop("SourceSerialNumber") = gsGetDBValue(oClientInfo, "SerialNumber", "tdSerialNumbers", "IdentGroup=" & rsData.Fields("SourceIdentGroup").lValue & " AND VariantID=" & rsData.Fields("SourceVariantID").lValue & " AND ProductID=" & lSourceProductID, , wfEnumDataSources.wfDataSourceData)
                Else
                    oProductionOrderMember.Prop("SourceSerialNumber") = ""
                End If

                ' Order numbers are fetched for both sides without a zero check, unlike the
                ' descriptions around them.
                oProductionOrderMember.Prop("TargetOrderNumber") = gsGetDBValue(oClientInfo, "OrderNumber", "tdProductionOrders", "ProductionOrderID=" & rsData.Fields("TargetProductionOrderID").lValue, , wfEnumDataSources.wfDataSourceData)
                oProductionOrderMember.Prop("SourceOrderNumber") = gsGetDBValue(oClientInfo, "OrderNumber", "tdProductionOrders", "ProductionOrderID=" & rsData.Fields("SourceProductionOrderID").lValue, , wfEnumDataSources.wfDataSourceData)

                ' The position description is guarded by the order ID but read by the position ID
                ' of the same side.
                If rsData.Fields("TargetProductionOrderID").lValue <> 0 Then
                    oProductionOrderMember.Prop("TargetPosDesc") = gsGetDBValue(oClientInfo, "DescriptionText", "tdProductionOrderPositions", "ProductionOrderPosID=" & rsData.Fields("TargetProductionOrderPosID").lValue, , wfEnumDataSources.wfDataSourceData)
                Else
                    oProductionOrderMember.Prop("TargetPosDesc") = ""
                End If

                If rsData.Fields("SourceProductionOrderID").lValue <> 0 Then
                    oProductionOrderMember.Prop("SourcePosDesc") = gsGetDBValue(oClientInfo, "DescriptionText", "tdProductionOrderPositions", "ProductionOrderPosID=" & rsData.Fields("SourceProductionOrderPosID").lValue, , wfEnumDataSources.wfDataSourceData)
                Else
                    oProductionOrderMember.Prop("SourcePosDesc") = ""
                End If

                ' The object is added before the recursive call. Each reference therefore appears
                ' ahead of the references found beneath its source.
                colMembers.Add(oProductionOrderMember)

                'next level
                If Not bGetPlainSerialChargeTracingMembers(oClientInfo, rsData.Fields("SourceProductionOrderID").lValue, rsData.Fields("SourceProductionOrderPosID").lValue, rsData.Fields("SourceVariantID").lValue, rsData.Fields("SourceIdentGroup").lValue, colMembers, sLevel & CStr(lLevel) & ".") Then GoTo EndOfFunction

                ' The cursor advances only after the whole sub-chain of the current row has been
                ' collected.
                rsData.MoveNext()
            End While

            ' Reached only when every row and every nested call succeeded. Otherwise the GoTo
            ' above leaves the result at its default False, and the Finally block still closes
            ' rsData.
            bGetPlainSerialChargeTracingMembers = True

        Catch ex As Exception
            ' On an exception the error is logged with the target keys and False is returned; it
            ' is not rethrown.
            bGetPlainSerialChargeTracingMembers = False
            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.bGetPlainSerialChargeTracingMembers TargetOrderID:" & lTargetProductionOrderID & " - TargetOrderPosID:" & lTargetProductionOrderPosID & " - " & ex.Message)
        Finally
            If rsData IsNot Nothing Then rsData.Close()
        End Try
EndOfFunction:

    End Function

#End Region

#Region "Plain Production Order Members"

    ''' <summary>
    ''' Get all Flat Entity in Production Order. Has to a base for Profit Tracing
    ''' </summary>
    ''' <param name="oClientInfo">Client Info Object</param>
    ''' <param name="lProductionOrderID">ID of Production Order</param>
    ''' <param name="lProductionOrderPosID">Actual Position of entity with ID</param>
    ''' <param name="cCalcQuantity">Quantity in stock Unit</param>
    ''' <param name="lOnlyPosTypes">Only positions of this type</param>
    ''' <returns>Collection of Dynamic Object with found entity</returns>
    ''' 
    Public Shared Function gcolGetPlainProductionOrderMembers(ByVal oClientInfo As Sys.Data.ClientInfo, _
                                                           ByVal lProductionOrderID As Integer, ByVal lProductionOrderPosID As Integer, _
                                                           ByVal cCalcQuantity As Decimal, _
                                                           ByVal lOnlyPosTypes As Components.PublicEnums.wfEnumComponentPosTypes, _
                                                           ByVal bDisolveSubProductionOrders As Boolean, _
                                                           ByVal bComponentAsProduct As Boolean, ByVal bCheckPrintable As Boolean, _
                                                           ByVal bSubOrderTwoEntries As Boolean, ByVal lStockProofType As Integer, _
                                                           ByVal dtStockProofDate As DateTime) As Sys.Tools.Collection

        ' rsData here only checks that the order exists. The positions are read by the helper.
        Dim colMembers As Sys.Tools.Collection, rsData As Sys.Data.Recordset = Nothing

        Try
            rsData = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrders", "ProductionOrderID=" & lProductionOrderID)
            ' An unknown order ID returns Nothing rather than an empty collection.
            If rsData.EOF Then
                gcolGetPlainProductionOrderMembers = Nothing : Exit Function
            End If

            colMembers = New Sys.Tools.Collection

            ' An Integer compared with Nothing is compared with 0, so any non-zero position ID
            ' starts the listing at that single position.
            If lProductionOrderPosID <> Nothing Then
                ' With bDirectCall set, the helper reads the one position by its own ID. Its
                ' bRootCall flag is then not used for the query, while its children are still
                ' followed as usual. The two skipped arguments take their defaults: no parent
                ' position and level "1.".
                bGetPlainProductionOrderMembersPos(oClientInfo, lProductionOrderPosID, colMembers, bDisolveSubProductionOrders, bComponentAsProduct, lOnlyPosTypes, True, False, ,, 1, cCalcQuantity, bCheckPrintable, bSubOrderTwoEntries, lStockProofType, dtStockProofDate, True)
            Else
                ' Without a position, the helper lists the order's top-level positions
                ' (ParentID=0) because bRootCall is True. The parent base quantity starts at 1, so
                ' top-level BaseQuantity equals the position's own ComponentBaseQuantity.
                bGetPlainProductionOrderMembersPos(oClientInfo, lProductionOrderID, colMembers, bDisolveSubProductionOrders, bComponentAsProduct, lOnlyPosTypes, True, False, ,, 1, cCalcQuantity, bCheckPrintable, bSubOrderTwoEntries, lStockProofType, dtStockProofDate)
            End If

            gcolGetPlainProductionOrderMembers = colMembers

        Catch ex As Exception
            ' The helper rethrows after logging, so any failure deep in the tree discards the
            ' partly filled collection and returns Nothing.
            gcolGetPlainProductionOrderMembers = Nothing
        Finally
            If rsData IsNot Nothing Then rsData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Função usada para fazer uma listagem de störke
    ''' Usada Recursivamente
    ''' </summary>
    ''' <param name="lOnlyPosTypes">Somente Posições de certo tipo Ex: Só Produtos ou Sub-Ordens</param>
    ''' <param name="cCalcQuantity">Quantidade da Unidade Base</param>
    Private Shared Function bGetPlainProductionOrderMembersPos(oClientInfo As Sys.Data.ClientInfo, _
                                                                ByVal lParentID As Integer, ByVal colMembers As Sys.Tools.Collection, _
                                                                Optional ByVal bDisolveSubProductionOrders As Boolean = True, _
                                                                Optional ByVal bComponentAsProduct As Boolean = False, _
                                                                Optional ByVal lOnlyPosTypes As Components.PublicEnums.wfEnumComponentPosTypes = 0, _
                                                                Optional ByVal bRootCall As Boolean = False, Optional ByVal bIsFixed As Boolean = False, _
                                                                Optional ByVal lParentPosID As Integer = Nothing, Optional ByVal sParentLevel As String = "1.", _
                                                                            Optional ByVal cParentBaseQuantity As Decimal = 1, Optional ByVal cCalcQuantity As Decimal = 1, _
                                                                Optional ByVal bCheckPrintable As Boolean = True, Optional ByVal bSubOrdersTwoEntries As Boolean = False, _
                                                                Optional ByVal lStockProofType As Integer = 0, _
                                                                Optional ByVal dtStockProofDate As DateTime = Nothing, Optional ByVal bDirectCall As Boolean = False) As Boolean

        ' Appends one object per selected position of a level to colMembers in PosIndex order. For
        ' each position it first adds the position itself and then descends into it. It descends
        ' into child positions when the position has any, or into a referenced sub-order when
        ' bDisolveSubProductionOrders is set. Quantities multiply down the tree through
        ' cParentBaseQuantity.
        Dim rsData As Sys.Data.Recordset
        Dim lLevel As Integer = 1
        Dim cTreeStateQuantity As Decimal

        Try

            ' Three query shapes exist. A direct call reads one position by ID, a root call reads
            ' the top-level positions of an order, and otherwise the children of a parent position
            ' are read. The subquery column SubProductionOrderPosID holds one child position ID,
            ' or nothing when the position has no children. It decides the recursion below.
            If bDirectCall = False Then
                If bRootCall Then
                    rsData = grsGetDBRecordset(oClientInfo, "*, (select top 1 productionorderposid from tdProductionOrderPositions as possub where possub.ParentID=tdProductionOrderPositions.productionorderposid) as SubProductionOrderPosID", "tdProductionOrderPositions", "ProductionOrderID=" & lParentID & " AND ParentID=0 ", , "PosIndex", wfEnumDataSources.wfDataSourceData)
                Else
                    rsData = grsGetDBRecordset(oClientInfo, "*, (select top 1 productionorderposid from tdProductionOrderPositions as possub where possub.ParentID=tdProductionOrderPositions.productionorderposid) as SubProductionOrderPosID", "tdProductionOrderPositions", "ParentID=" & lParentID, , "PosIndex", wfEnumDataSources.wfDataSourceData)
                End If
            Else
                rsData = grsGetDBRecordset(oClientInfo, "*, (select top 1 productionorderposid from tdProductionOrderPositions as possub where possub.ParentID=tdProductionOrderPositions.productionorderposid) as SubProductionOrderPosID", "tdProductionOrderPositions", "ProductionOrderPosID=" & lParentID & " ORDER BY PosIndex", , , wfEnumDataSources.wfDataSourceData)
            End If

            Dim lReleasedStateID As Integer

            While Not rsData.EOF

                ' The released state is the position-type state flagged as start, position state
                ' and index 1. Flags are stored as -1 for true.
                lReleasedStateID = glGetDBValue(oClientInfo, "StateID", "tdProductionStates", "IsStart=-1 AND StateIndex=1 AND IsPosState=-1 AND PosTypeID=" & rsData.Fields("ComponentPosTypeID").lValue)

                ' A row is listed when no type filter is set (0) or when its type matches. A
                ' component referencing a sub-order is also listed when sub-orders are not
                ' dissolved and components should appear as products.
                If (lOnlyPosTypes = 0 Or lOnlyPosTypes = rsData.Fields("ComponentPosTypeID").lValue Or _
                                                                (rsData.Fields("ReferenceProductionOrderID").lValue <> Nothing And Not bDisolveSubProductionOrders And bComponentAsProduct And rsData.Fields("ComponentPosTypeID").lValue = wfEnumComponentPosTypes.wfComponentPosComponent)) Then

                    Dim oOrderMember As New Sys.Tools.DynamicObject
                    ' Quantity is the summed quantity booked on this position in its released
                    ' state.
                    cTreeStateQuantity = gcGetDBValue(oClientInfo, "SUM(Quantity)", "tdProductionOrderPositionStates", "StateID=" & lReleasedStateID & " AND ProductionOrderPosID=" & rsData.Fields("ProductionOrderPosID").lValue)
                    oOrderMember.Prop("Quantity") = cTreeStateQuantity
                    ' BaseQuantity multiplies down the tree. A position with base 2 under a parent
                    ' path of 3 gets 6, and with cCalcQuantity 10 its CalcBaseQuantity is 60.
                    oOrderMember.Prop("BaseQuantity") = rsData.Fields("ComponentBaseQuantity").cValue * cParentBaseQuantity
                    oOrderMember.Prop("CalcBaseQuantity") = rsData.Fields("ComponentBaseQuantity").cValue * cParentBaseQuantity * cCalcQuantity

                    Dim oField As Sys.Data.Field
                    For Each oField In rsData.Fields
                        oOrderMember.Prop(oField.Name) = oField.Value
                    Next

                    ' The entity name per position type is read through the cache, since it
                    ' repeats for every row of the same type.
                    oOrderMember.Prop("Entity") = gsGetDBValueCache(oClientInfo, "EntityName", "tdComponentPosTypes", "ComponentPosTypeID=" & rsData.Fields("ComponentPosTypeID").lValue)

                    ' Text positions have no referenced key, so their own text serves as the
                    ' reference number.
                    If rsData.Fields("ComponentPosTypeID").lValue = wfEnumComponentPosTypes.wfComponentPosText Then
                        oOrderMember.Prop("ReferenceNumber") = rsData.Fields("DescriptionText").sValue
                    Else
                        oOrderMember.Prop("ReferenceNumber") = Components.Functions.gsGetTypeNumber(oClientInfo, rsData.Fields("ComponentPosTypeID").lValue, rsData.Fields("ReferenceKeyID").lValue)
                    End If

                    ' "&nbsp;" is an HTML non-breaking space, so this text is built for HTML
                    ' output. The second entry under "1." reads "1.2&nbsp;".
                    oOrderMember.Prop("Level") = sParentLevel & CStr(lLevel) & "&nbsp;"
                    ' TreeLevel reads order-position-parent-referencing position, for example
                    ' "5-12-0-0" for a top-level position. The last part is the position in a
                    ' higher order that led into a dissolved sub-order, and 0 at the start.
                    oOrderMember.Prop("TreeLevel") = rsData.Fields("ProductionOrderID").sValue & "-" & rsData.Fields("ProductionOrderPosID").sValue & "-" & rsData.Fields("ParentID").sValue & "-" & lParentPosID

                    ' Only material and component positions refer to a product. They get product
                    ' names, EAN, last purchase price for the client's division and a stock figure
                    ' for the proof date and type.
                    If rsData.Fields("ComponentPosTypeID").lValue = wfEnumComponentPosTypes.wfComponentPosMaterial Or rsData.Fields("ComponentPosTypeID").lValue = wfEnumComponentPosTypes.wfComponentPosComponent Then
                        oOrderMember.Prop("ComponentPosUnit") = rsData.Fields("ComponentPosUnit").sValue
                        oOrderMember.Prop("Name1") = gsGetDBValue(oClientInfo, "Name1", "tdProducts", "ProductID=" & rsData.Fields("ReferenceKeyID").lValue, , wfEnumDataSources.wfDataSourceData)
                        oOrderMember.Prop("Name2") = gsGetDBValue(oClientInfo, "Name2", "tdProducts", "ProductID=" & rsData.Fields("ReferenceKeyID").lValue, , wfEnumDataSources.wfDataSourceData)
                        oOrderMember.Prop("EANNumber") = gsGetDBValue(oClientInfo, "EANNumber", "tdProducts", "ProductID=" & rsData.Fields("ReferenceKeyID").lValue, , wfEnumDataSources.wfDataSourceData)
                        oOrderMember.Prop("LastPurchasePrice") = gcGetDBValue(oClientInfo, "LastPurchasePrice", "tdProductStockInfo", "ProductID=" & rsData.Fields("ReferenceKeyID").lValue & " AND DivisionNr=" & oClientInfo.oClientProperties.lDivisionNr, 0)
                        oOrderMember.Prop("StockProofQuantity") = ProductionTools.ProductionTools.gcGetProductStock(oClientInfo, _
                                                                                                    rsData.Fields("ReferenceKeyID").lValue, _
                                                                                                    rsData.Fields("ReferenceKeyVariantID").lValue, _
                                                                                                    dtStockProofDate, _
                                                                                                    lStockProofType, _
                                                                                                    rsData.Fields("ProductionOrderID").lValue, _
                                                                                                    rsData.Fields("ProductionOrderPosID").lValue)

                    Else
                        ' Other position types get the fixed unit "mal", empty product texts and a
                        ' stock proof quantity of 0.
                        oOrderMember.Prop("ComponentPosUnit") = "mal"
                        oOrderMember.Prop("Name1") = ""
                        oOrderMember.Prop("Name2") = ""
                        oOrderMember.Prop("EANNumber") = ""
                        oOrderMember.Prop("StockProofQuantity") = 0
                    End If

                    ' When bCheckPrintable is set, only positions flagged IsPrintable are added.
                    ' Without it every selected position is added.
                    If (bCheckPrintable And rsData.Fields("IsPrintable").bValue) Or Not bCheckPrintable Then
                        colMembers.Add(oOrderMember)
                    End If

                End If

                ' A position without a sub-order reference descends into its own children, but
                ' only when the subquery found at least one. The referencing position ID from the
                ' caller is kept unchanged.
                If rsData.Fields("ReferenceProductionOrderID").lValue = Nothing Then
                    If rsData.Fields("SubProductionOrderPosID").lValue <> Nothing Then
                        ' The child level prefix extends the current one, so children of "1.2" are
                        ' numbered "1.2.1", "1.2.2" and so on. The parent base quantity is
                        ' multiplied by this position's base quantity.
                        Call bGetPlainProductionOrderMembersPos(oClientInfo, rsData.Fields("ProductionOrderPosID").lValue, colMembers, bDisolveSubProductionOrders, bComponentAsProduct, lOnlyPosTypes, , bIsFixed, lParentPosID, sParentLevel & CStr(lLevel) & ".", rsData.Fields("ComponentBaseQuantity").cValue * cParentBaseQuantity, cCalcQuantity, bCheckPrintable, bSubOrdersTwoEntries, lStockProofType, dtStockProofDate)
                    End If
                Else
                    'check disolve
                    If bDisolveSubProductionOrders = True Then
                        ' Dissolving re-enters as a root call on the referenced order, listing its
                        ' top-level positions. This position's ID is passed as the referencing
                        ' position for TreeLevel.
                        Call bGetPlainProductionOrderMembersPos(oClientInfo, rsData.Fields("ReferenceProductionOrderID").lValue, colMembers, bDisolveSubProductionOrders, bComponentAsProduct, lOnlyPosTypes, True, bIsFixed, rsData.Fields("ProductionOrderPosID").lValue, sParentLevel & CStr(lLevel) & ".", rsData.Fields("ComponentBaseQuantity").cValue * cParentBaseQuantity, cCalcQuantity, bCheckPrintable, bSubOrdersTwoEntries, lStockProofType, dtStockProofDate)
                    End If
                End If

                ' The counter advances only for rows that count as printable. Rows skipped by
                ' bCheckPrintable share their number with the next printed row. For example,
                ' printed, hidden, printed gives 1.1 and 1.2. Rows skipped only by the type filter
                ' still advance it.
                If (bCheckPrintable And rsData.Fields("IsPrintable").bValue) Or Not bCheckPrintable Then
                    lLevel = lLevel + 1
                End If

                rsData.MoveNext()
            End While

            ' Reached only when the loop finishes. On an exception the error is logged and
            ' rethrown to the caller.
            rsData.Close()
            rsData = Nothing

        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.bGetPlainProductionOrderMembersPos:" & ex.Message)
            Throw
        End Try

    End Function

#End Region


#Region "Plain Production Order Head Members"

    ''' <summary>
    ''' Get all Flat Production Order Head and subs. No datailed position
    ''' </summary>
    ''' <param name="oClientInfo">Client Info Object</param>
    ''' <param name="lProductionOrderID">ID of Production Order</param>
    ''' <returns>Collection of Dynamic Object with found entity</returns>
    ''' 
    Public Shared Function gcolGetPlainProductionOrderHeads(ByVal oClientInfo As Sys.Data.ClientInfo, _
                                                           ByVal lProductionOrderID As Integer, ByVal cCalcQuantity As Decimal) As Sys.Tools.Collection

        ' Lists an order head and all of its sub-order heads, without positions, starting at level
        ' "1.".
        Dim colMembers As Sys.Tools.Collection

        Try

            colMembers = New Sys.Tools.Collection
            ' The helper logs its own errors and does not rethrow. A failure deep in the tree
            ' therefore still returns the heads collected so far.
            bGetPlanProductionOrderHeadMembers(oClientInfo, lProductionOrderID, colMembers, "1.")



            gcolGetPlainProductionOrderHeads = colMembers

        Catch ex As Exception
            gcolGetPlainProductionOrderHeads = Nothing
        End Try

    End Function

    'Recursive
    Private Shared Function bGetPlanProductionOrderHeadMembers(oClientInfo As Sys.Data.ClientInfo, _
                                                               ByVal lProductionOrderID As Integer, _
                                                               ByVal colMembers As Sys.Tools.Collection, _
                                                               Optional ByVal sParentLevel As String = "1.") As Boolean
        ' Adds the head of one order and then recurses into every order whose
        ' MainProductionOrderID points to it. The result is a depth-first list of heads.
        Dim oProductionOrderMember As Sys.Tools.DynamicObject
        Dim rsData As Sys.Data.Recordset = Nothing
        Dim rsDataSub As Sys.Data.Recordset = Nothing
        Dim oField As Sys.Data.Field
        Dim lLevel As Integer


        Try

            oProductionOrderMember = New Sys.Tools.DynamicObject

            ' The head row is joined with its component and product, so product columns are copied
            ' into the object too.
            rsData = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrders po INNER JOIN tdComponents c ON po.ComponentID = c.ComponentID INNER JOIN tdProducts p ON c.ProductID = p.ProductID", "ProductionOrderID=" & lProductionOrderID)

            ' An order ID with no head row adds nothing and raises no error.
            If Not rsData.EOF Then
                For Each oField In rsData.Fields
                    oProductionOrderMember.Prop(oField.Name) = oField.Value
                Next

                ' The recordset is closed and cleared before recursing. This keeps only one head
                ' recordset open per level, and the Finally block does not close it a second time.
                rsData.Close()
                rsData = Nothing

                ' The head's Level is the prefix it was given. The root reads "1.", its sub-orders
                ' "1.1." and "1.2.", and a sub-order of the first reads "1.1.1.".
                oProductionOrderMember.Prop("Level") = sParentLevel
                colMembers.Add(oProductionOrderMember)

                rsDataSub = grsGetDBRecordset(oClientInfo, "ProductionOrderID", "tdProductionOrders", "MainProductionOrderID=" & lProductionOrderID)

                While Not rsDataSub.EOF

                    lLevel = lLevel + 1

                    ' A failing sub-order is logged inside its own call, and the loop continues
                    ' with the next one.
                    bGetPlanProductionOrderHeadMembers(oClientInfo, rsDataSub.Fields("ProductionOrderID").lValue, colMembers, sParentLevel & CStr(lLevel) & ".")

                    rsDataSub.MoveNext()

                End While

                rsDataSub.Close()
                rsDataSub = Nothing
            End If

        Catch ex As Exception
            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.bGetPlanProductionOrderHeadMembers ID:" & lProductionOrderID & " - " & ex.Message)
        Finally
            If rsData IsNot Nothing Then rsData.Close()
            If rsDataSub IsNot Nothing Then rsDataSub.Close()
        End Try


    End Function

#End Region

#Region "Production Order Members for Proposals"

    ''' <summary>
    ''' Translates a unit text into the given language once per session. The result is kept in the
    ''' session cache under the section "Manufacturing", the key "GlobalTranslation" plus the
    ''' language, and the unit text as the entry.
    ''' </summary>
    Private Shared Function gsGetComponentUnit(oClientInfo As Sys.Data.ClientInfo, sComponentUnit As String, sLanguage As String) As String
        Dim sTranslatedUnit As String

        ' A cache hit returns the stored translation without calling the dictionary.
        If oClientInfo.oSessionCache.gbExistsValue("Manufacturing", "GlobalTranslation" & sLanguage, sComponentUnit) Then
            gsGetComponentUnit = oClientInfo.oSessionCache.gsGetValue("Manufacturing", "GlobalTranslation" & sLanguage, sComponentUnit, "")
        Else
            ' On a miss the dictionary translates the unit and the result is stored, so later
            ' calls for the same unit and language are served from the cache.
            sTranslatedUnit = Sys.Main.Dictionary.gsTranslateUserLanguage(oClientInfo, sComponentUnit, sLanguage)
            oClientInfo.oSessionCache.gbSetValue("Manufacturing", "GlobalTranslation" & sLanguage, sComponentUnit, sTranslatedUnit)
            gsGetComponentUnit = sTranslatedUnit
        End If
    End Function


#End Region

End Class
