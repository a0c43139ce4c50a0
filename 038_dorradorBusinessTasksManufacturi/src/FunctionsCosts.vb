' Builds the cost rows of a production order in tdProductionOrderCosts, once as planned costs and
' once as costs taken from recorded position states. Both paths start at an order, walk its
' position tree from the top-level positions (ParentID=0) down through sub-positions, and branch
' on each position's type: material and component positions are costed from product cost types and
' valuation prices, work-process positions from their cost and time definitions. A component
' position can instead be dissolved, which restarts the same walk on the production order it
' references. Every cost line ends in gbInsertCostInformation, which merges lines with an equal
' key into one row by a quantity-weighted average. Plan rows carry position state 0 and state rows
' a nonzero state ID, so the state path can clear its own rows and still copy the plan rows.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.BusinessTasks.Manufacturing.Components
Imports dorrador.BusinessTasks.Purchase.Prices
Imports dorrador.Sys.Main
''' <summary>
''' Every member is Shared and works only through the ClientInfo passed in and the database. Order
''' still matters: the plan run deletes all rows of the order, state rows included, and the state
''' material path copies plan rows, so the plan run has to come before a state run whose rows should
''' be kept.
''' </summary>
Public Class FunctionsCosts
#Region "Enum"
    ''' <summary>
    ''' Values written to the RecordTypeID column; they are part of the merge key in
    ''' gbInsertCostInformation, so lines with the same cost type but a different record type stay
    ''' separate rows.
    ''' </summary>
    Enum wfEnumCostRecordType
        ''' <summary>
        ''' Used for plain material positions in the plan path and for every material or component
        ''' line in the state path.
        ''' </summary>
        wfProduct = 1
        wfWorkprocessTime = 2
        wfWorkprocessCost = 3
        wfWorkprocessRessourceCosts = 4
        wfWorkprocessRessourceTimes = 5
        ''' <summary>
        ''' Written only by the plan path, for component positions that are not dissolved.
        ''' </summary>
        wfComponent = 6
    End Enum

#End Region

#Region "Plan Methods"
    ' Main function for gathering the cost information
    Public Shared Function gbSetPlanCostOrder(ByVal oclientinfo As ClientInfo, ByVal lProductionOrderID As Integer) As Boolean
        ' Without an explicit quantity, the order's overall state quantity from
        ' Functions.gcGetProductionOrderOverallStateQuantity becomes the parent quantity of the
        ' top-level positions, and dissolving is off.
        Dim cQuantity As Decimal
        cQuantity = Functions.gcGetProductionOrderOverallStateQuantity(oclientinfo, lProductionOrderID, 0, 0)
        Return gbSetPlanCostOrder(oclientinfo, lProductionOrderID, cQuantity)
    End Function
    ''' <summary>
    ''' Same quantity lookup as the overload above, but the caller chooses whether component
    ''' positions are dissolved into their referenced orders.
    ''' </summary>
    Public Shared Function gbSetPlanCostOrder(ByVal oclientinfo As ClientInfo, ByVal lProductionOrderID As Integer, ByVal bDissolve As Boolean) As Boolean
        Dim cQuantity As Decimal
        cQuantity = Functions.gcGetProductionOrderOverallStateQuantity(oclientinfo, lProductionOrderID, 0, 0)
        Return gbSetPlanCostOrder(oclientinfo, lProductionOrderID, cQuantity, bDissolve)
    End Function

    ''' <summary>
    ''' Explicit starting quantity, with component positions costed as single lines instead of being
    ''' dissolved.
    ''' </summary>
    Public Shared Function gbSetPlanCostOrder(ByVal oclientinfo As ClientInfo, ByVal lProductionOrderID As Integer, ByVal cQuantity As Decimal) As Boolean
        Return gbSetPlanCostOrder(oclientinfo, lProductionOrderID, cQuantity, False)
    End Function
    ''' <summary>
    ''' Clears every cost row of the order, then costs each top-level position and, through
    ''' recursion, its whole sub-tree, starting with cQuantity as parent quantity. The first
    ''' position that fails stops the loop and returns False.
    ''' </summary>
    Public Shared Function gbSetPlanCostOrder(ByVal oclientinfo As ClientInfo, ByVal lProductionOrderID As Integer, ByVal cQuantity As Decimal, ByVal bDissolve As Boolean) As Boolean
        Dim rsProductionOrderPositions As Recordset
        Dim lProductionOrderPosID As Integer

        ' Clearing first is needed because gbInsertCostInformation averages into any row with a
        ' matching key; rows from an earlier run would otherwise be blended into the new values
        ' instead of being replaced.
        If Not gbDeleteCostInformation(oclientinfo, lProductionOrderID) Then
            Return False
        End If

        ' ParentID=0 selects only the top-level positions; sub-positions are reached through
        ' gbSetPlanCostOrderPos, so each position is costed once per run.
        rsProductionOrderPositions = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdProductionOrderPositions", "ProductionOrderID=" & lProductionOrderID & " AND ParentID=0", "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

        Do While Not rsProductionOrderPositions.EOF
            lProductionOrderPosID = rsProductionOrderPositions("ProductionOrderPosID").lValue
            ' bWithSubPos is passed as True, so the full tree below each top-level position is
            ' processed.
            If Not gbSetPlanCostOrderPos(oclientinfo, lProductionOrderID, lProductionOrderPosID, cQuantity, True, bDissolve) Then
                Return False
            End If
            rsProductionOrderPositions.MoveNext()
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Costs one position and, if bWithSubPos is set, recurses into its direct children. Quantities
    ''' multiply down the tree: each child gets this position's parent quantity times this
    ''' position's ComponentBaseQuantity. A missing position returns True without writing anything.
    ''' </summary>
    Public Shared Function gbSetPlanCostOrderPos(ByVal oclientinfo As ClientInfo, ByVal lProductionOrderID As Integer, ByVal lProductionOrderPosID As Integer, ByVal cQuantityParent As Decimal, ByVal bWithSubPos As Boolean, ByVal bDissolve As Boolean) As Boolean
        Dim rsProductionOrderPositions As Recordset
        Dim rsSubPositions As Recordset

        rsProductionOrderPositions = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdProductionOrderPositions", "ProductionOrderPosID=" & lProductionOrderPosID, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        ' first Do this for the main Position
        If rsProductionOrderPositions.EOF Then Return True
        ' The position itself is costed with the quantity handed down from above; only its
        ' children get the multiplied quantity.
        If Not gbSetPlanCostInfo(oclientinfo, rsProductionOrderPositions, cQuantityParent, bDissolve) Then
            Return False
        End If
        If bWithSubPos Then
            ' Children are looked up within the same order by ParentID equal to this position's
            ' ID.
            rsSubPositions = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdProductionOrderPositions", "ProductionOrderID=" & lProductionOrderID & " AND ParentID=" & lProductionOrderPosID, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
            Do While Not rsSubPositions.EOF
                ' Example: an order quantity of 5 and this position's ComponentBaseQuantity of 2
                ' give each child a parent quantity of 10, and a grandchild below a child with
                ' base quantity 3 would get 30.
                If Not gbSetPlanCostOrderPos(oclientinfo, lProductionOrderID, rsSubPositions("ProductionOrderPosID").lValue, cQuantityParent * rsProductionOrderPositions("ComponentBaseQuantity").cValue, bWithSubPos, bDissolve) Then
                    Return False
                End If

                rsSubPositions.MoveNext()
            Loop
        End If
        Return True
    End Function
    ''' <summary>
    ''' Dispatches one position row by ComponentPosTypeID to the material, work-process or component
    ''' handling. An EOF recordset, or a position type not listed in the Select, writes nothing and
    ''' still returns True.
    ''' </summary>
    Public Shared Function gbSetPlanCostInfo(ByVal oclientinfo As ClientInfo, ByVal rs As Recordset, ByVal cQuantityParent As Decimal, ByVal bDissolve As Boolean) As Boolean
        Dim cQuantity As Decimal
        Dim wfEnumComponentType As Components.PublicEnums.wfEnumComponentPosTypes
        Dim lProductionOrderID As Integer
        Dim lProductionOrderPosID As Integer
        Dim lReferenceKeyID As Integer
        Dim lReferenceProductionOrderID As Integer

        If Not rs.EOF Then
            lProductionOrderID = rs("ProductionOrderID").lValue
            lProductionOrderPosID = rs("ProductionOrderPosID").lValue
            ' ComponentBaseQuantity is this position's own quantity per parent unit; the insert
            ' methods multiply it by cQuantityParent for per-unit cost types.
            cQuantity = rs("ComponentBaseQuantity").cValue
            lReferenceKeyID = rs("ReferenceKeyID").lValue
            lReferenceProductionOrderID = rs("ReferenceProductionOrderID").lValue
            ' The Integer column value is assigned to the enum variable, so any type ID without a
            ' matching Case simply falls through the Select.
            wfEnumComponentType = rs("ComponentPosTypeID").lValue
            Select Case wfEnumComponentType
                Case Components.PublicEnums.wfEnumComponentPosTypes.wfComponentPosMaterial
                    If Not gbInsertPlanCostInformationMaterial(oclientinfo, lProductionOrderID, lProductionOrderPosID, lReferenceKeyID, cQuantity, cQuantityParent, False) Then Return False
                Case Components.PublicEnums.wfEnumComponentPosTypes.wfComponentPosWorkProcess
                    If Not gbInsertPlanCostInformationWorkProcess(oclientinfo, lProductionOrderID, lProductionOrderPosID, lReferenceKeyID, cQuantity, cQuantityParent) Then Return False
                Case Components.PublicEnums.wfEnumComponentPosTypes.wfComponentPosComponent
                    ' When dissolving, the component's own production order is costed recursively
                    ' instead of one component line being written. Its top-level positions receive
                    ' this position's base quantity as parent quantity, not the multiplied one,
                    ' and because gbSetPlanCostOrder begins with gbDeleteCostInformation the
                    ' referenced order's existing rows are cleared first.
                    If bDissolve Then
                        If Not gbSetPlanCostOrder(oclientinfo, lReferenceProductionOrderID, cQuantity, True) Then
                            Return False
                        End If
                    Else
                        ' Without dissolving, the component is costed like a product, with
                        ' ReferenceKeyID as the product ID and bComponent switching the record
                        ' type to wfComponent.
                        If Not gbInsertPlanCostInformationMaterial(oclientinfo, lProductionOrderID, lProductionOrderPosID, lReferenceKeyID, cQuantity, cQuantityParent, True) Then Return False
                    End If
            End Select
        End If
        Return True
    End Function

    ''' <summary>
    ''' Writes plan lines for one product in two passes: first the cost types assigned directly to
    ''' the product with their stored CostValue, then the calculation default cost types the product
    ''' does not define itself, valued through gcGetDefaultProductValue. All lines carry position
    ''' state 0 and resource 0.
    ''' </summary>
    Public Shared Function gbInsertPlanCostInformationMaterial(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer, ByVal lProductionOrderPosID As Integer, ByVal lProductID As Integer, ByVal cQuantity As Decimal, ByVal cParentQuantity As Decimal, ByVal bComponent As Boolean) As Boolean
        Dim cQuantityCost As Decimal
        Dim rsCostTypes As Recordset
        Dim lWfEnumCostRecordType As wfEnumCostRecordType
        ' bComponent affects only the record type; the product lookups and values are the same for
        ' both cases.
        If bComponent Then
            lWfEnumCostRecordType = wfEnumCostRecordType.wfComponent
        Else
            lWfEnumCostRecordType = wfEnumCostRecordType.wfProduct
        End If
        rsCostTypes = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductCostTypes inner join tdCostTypes on tdProductCostTypes.CostTypeID = tdCostTypes.CostTypeID", "ProductID=" & lProductID, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

        Do While Not rsCostTypes.EOF
            ' Quantity rule used by every plan loop: the flags are tested in order, so the last
            ' true one wins, and with no flag set the quantity stays 0. Example: base quantity 2
            ' and parent quantity 5 give 1 for fixed-all, 5 for fixed-per-process and 10 for
            ' per-unit.
            cQuantityCost = 0
            If rsCostTypes("IsFixedAll").bValue Then cQuantityCost = 1
            If rsCostTypes("isFixedperprocess").bValue Then cQuantityCost = cParentQuantity
            If rsCostTypes("isCostperUnit").bValue Then cQuantityCost = cQuantity * cParentQuantity
            ' Passing 1 as wage base time and 0 as wage cost value keeps CostValue as given,
            ' because gbInsertCostInformation only replaces the cost when its last argument is
            ' nonzero.
            If Not gbInsertCostInformation(oClientInfo, lWfEnumCostRecordType, lProductionOrderID, lProductionOrderPosID, 0, rsCostTypes("CostTypeID").lValue, rsCostTypes("CostValue").cValue, cQuantityCost, 0, 1, 0) Then Return False
            rsCostTypes.MoveNext()
        Loop
        ' The LEFT JOIN restricted to this product, together with "ProductID is null", keeps only
        ' default cost types that have no entry for this product, so a cost type already written
        ' by the first pass is not written again here.
        rsCostTypes = DataMethods.grsGetDBRecordset(oClientInfo, "ValuationID,tdCostTypes.*,UseProductionPos", "tdCalculationCostTypeDefaults  LEFT JOIN tdProductCostTypes  ON tdProductCostTypes.CostTypeID = tdCalculationCostTypeDefaults.CostTypeID  and ProductID=" & lProductID & " INNER JOIN tdCostTypes ON tdCostTypes.CostTypeID = tdCalculationCostTypeDefaults.CostTypeID ", "ProductID is null", "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        Do While Not rsCostTypes.EOF
            Dim cCostTypeValue As Decimal
            ' The price follows the ValuationID selected by this query; cQuantity is the
            ' unmultiplied base quantity and is also what the supplier price lookup receives.
            cCostTypeValue = gcGetDefaultProductValue(oClientInfo, rsCostTypes, lProductID, cQuantity)
            cQuantityCost = 0
            If rsCostTypes("IsFixedAll").bValue Then cQuantityCost = 1
            If rsCostTypes("isFixedperprocess").bValue Then cQuantityCost = cParentQuantity
            If rsCostTypes("isCostperUnit").bValue Then cQuantityCost = cQuantity * cParentQuantity
            If Not gbInsertCostInformation(oClientInfo, lWfEnumCostRecordType, lProductionOrderID, lProductionOrderPosID, 0, rsCostTypes("CostTypeID").lValue, cCostTypeValue, cQuantityCost, 0, 1, 0) Then Return False
            rsCostTypes.MoveNext()
        Loop
        Return True
    End Function
    ''' <summary>
    ''' Writes plan lines for one work process from four definition tables in a fixed order: process
    ''' costs, resource costs, process times and resource times. Cost lines use CostValue directly;
    ''' time lines pass 0 as cost and let gbInsertCostInformation derive it from a time value and a
    ''' wage factor. Resource lines carry ResourceID, so one cost type on different resources stays
    ''' in separate rows.
    ''' </summary>
    Public Shared Function gbInsertPlanCostInformationWorkProcess(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer, ByVal lProductionOrderPosID As Integer, ByVal lWorkProcessID As Integer, ByVal cQuantity As Decimal, ByVal cParentQuantity As Decimal) As Boolean
        Dim rsCostTypes As Recordset
        Dim cQuantityCost As Decimal, cTimeFactorCost As Decimal, cTimeCost As Decimal

        ' Process Costs
        rsCostTypes = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdWorkProcessCosts inner join tdCostTypes on tdWorkProcessCosts.CostTypeID = tdCostTypes.CostTypeID", "WorkProcessID=" & lWorkProcessID, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        Do While Not rsCostTypes.EOF
            cQuantityCost = 0
            If rsCostTypes("IsFixedAll").bValue Then cQuantityCost = 1
            If rsCostTypes("isFixedperprocess").bValue Then cQuantityCost = cParentQuantity
            If rsCostTypes("isCostperUnit").bValue Then cQuantityCost = cQuantity * cParentQuantity
            ' The record type keeps process cost lines apart from resource cost lines of the same
            ' cost type, since both use resource 0 or a ResourceID in the key.
            If Not gbInsertCostInformation(oClientInfo, wfEnumCostRecordType.wfWorkprocessCost, lProductionOrderID, lProductionOrderPosID, 0, rsCostTypes("CostTypeID").lValue, rsCostTypes("CostValue").cValue, cQuantityCost, 0, 1, 0) Then Return False
            rsCostTypes.MoveNext()
        Loop

        ' Resource Costs
        rsCostTypes = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdWorkProcessResourceCosts inner join tdCostTypes on tdWorkProcessResourceCosts.CostTypeID = tdCostTypes.CostTypeID", "WorkProcessID=" & lWorkProcessID, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        Do While Not rsCostTypes.EOF
            cQuantityCost = 0
            If rsCostTypes("IsFixedAll").bValue Then cQuantityCost = 1
            If rsCostTypes("isFixedperprocess").bValue Then cQuantityCost = cParentQuantity
            If rsCostTypes("isCostperUnit").bValue Then cQuantityCost = cQuantity * cParentQuantity
            ' ResourceID enters the merge key, so each resource gets its own row for the same cost
            ' type.
            If Not gbInsertCostInformation(oClientInfo, wfEnumCostRecordType.wfWorkprocessRessourceCosts, lProductionOrderID, lProductionOrderPosID, 0, rsCostTypes("CostTypeID").lValue, rsCostTypes("CostValue").cValue, cQuantityCost, rsCostTypes("ResourceID").lValue, 1, 0) Then Return False
            rsCostTypes.MoveNext()
        Loop

        ' Process Times
        rsCostTypes = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdWorkProcessTimes inner join tdCostTypes on tdWorkProcessTimes.CostTypeID = tdCostTypes.CostTypeID", "WorkProcessID=" & lWorkProcessID, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        Do While Not rsCostTypes.EOF
            ' Each time row must reference an existing time type and cost type whose quantity
            ' flags match; otherwise mbCheckTimeCostTypes records the error and the whole plan run
            ' ends with False.
            If Not mbCheckTimeCostTypes(oClientInfo, rsCostTypes("TimeTypeID").lValue, rsCostTypes("CostTypeID").lValue) Then
                Return False
            End If
            cQuantityCost = 0
            cTimeCost = 0
            ' Defaults are no time cost and a factor of 1; a row with WagePerTime 0 keeps them,
            ' and since the wage product is only used when the last argument is nonzero, its
            ' CostValue ends up as the 0 passed in.
            cTimeFactorCost = 1
            If Not rsCostTypes.Fields("WagePerTime").cValue = 0 Then
                ' BaseTimeValue is the time share and Functions.gcTimeValue turns WagePerTime in
                ' WageTimeUnit into the factor; gbInsertCostInformation multiplies the two, so a
                ' BaseTimeValue of 2 with a factor of 30 gives a CostValue of 60.
                cTimeCost = rsCostTypes.Fields("BaseTimeValue").cValue
                cTimeFactorCost = Functions.gcTimeValue(oClientInfo, rsCostTypes.Fields("WagePerTime").cValue, rsCostTypes.Fields("WageTimeUnit").sValue)
            End If
            If rsCostTypes("IsFixedAll").bValue Then cQuantityCost = 1
            If rsCostTypes("isFixedperprocess").bValue Then cQuantityCost = cParentQuantity
            If rsCostTypes("isCostperUnit").bValue Then cQuantityCost = cQuantity * cParentQuantity

            ' Resource 0 and the wfWorkprocessTime record type keep these rows apart from resource
            ' time rows of the same cost type.
            If Not gbInsertCostInformation(oClientInfo, wfEnumCostRecordType.wfWorkprocessTime, lProductionOrderID, lProductionOrderPosID, 0, rsCostTypes("CostTypeID").lValue, 0, cQuantityCost, 0, cTimeFactorCost, cTimeCost) Then Return False
            rsCostTypes.MoveNext()
        Loop

        ' Resource Times
        rsCostTypes = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdWorkProcessResourceTimes inner join tdCostTypes on tdWorkProcessResourceTimes.CostTypeID = tdCostTypes.CostTypeID", "WorkProcessID=" & lWorkProcessID, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        Do While Not rsCostTypes.EOF
            ' The same time type and cost type check applies to resource times; a mismatch aborts
            ' the run.
            If Not mbCheckTimeCostTypes(oClientInfo, rsCostTypes("TimeTypeID").lValue, rsCostTypes("CostTypeID").lValue) Then
                Return False
            End If
            cQuantityCost = 0
            cTimeCost = 0
            cTimeFactorCost = 1
            If Not rsCostTypes.Fields("WagePerTime").cValue = 0 Then
                cTimeCost = rsCostTypes.Fields("BaseTimeValue").cValue
                cTimeFactorCost = Functions.gcTimeValue(oClientInfo, rsCostTypes.Fields("WagePerTime").cValue, rsCostTypes.Fields("WageTimeUnit").sValue)
            End If
            If rsCostTypes("IsFixedAll").bValue Then cQuantityCost = 1
            If rsCostTypes("isFixedperprocess").bValue Then cQuantityCost = cParentQuantity
            If rsCostTypes("isCostperUnit").bValue Then cQuantityCost = cQuantity * cParentQuantity
            ' Same time calculation as the process times, but keyed by ResourceID and written as
            ' wfWorkprocessRessourceTimes.
            If Not gbInsertCostInformation(oClientInfo, wfEnumCostRecordType.wfWorkprocessRessourceTimes, lProductionOrderID, lProductionOrderPosID, 0, rsCostTypes("CostTypeID").lValue, 0, cQuantityCost, rsCostTypes("ResourceID").lValue, cTimeFactorCost, cTimeCost) Then Return False
            rsCostTypes.MoveNext()
        Loop

        Return True
    End Function
#End Region

#Region "State Methods"
    ''' <summary>
    ''' State costing without dissolving component positions.
    ''' </summary>
    Public Shared Function gbSetStateCostOrder(ByVal oclientinfo As ClientInfo, ByVal lProductionOrderID As Integer) As Boolean
        Return gbSetStateCostOrder(oclientinfo, lProductionOrderID, False)
    End Function
    ''' <summary>
    ''' Walks the order's top-level positions like gbSetPlanCostOrder, but does not clear the
    ''' order's rows up front; each position's state rows are cleared inside gbSetStateCostOrderPos.
    ''' For every top-level position the cost state and the confirmation time state are looked up
    ''' for that position's type.
    ''' </summary>
    Public Shared Function gbSetStateCostOrder(ByVal oclientinfo As ClientInfo, ByVal lProductionOrderID As Integer, ByVal bDissolve As Boolean) As Boolean
        Dim rsProductionOrderPositions As Recordset
        Dim lProductionOrderPosID As Integer
        Dim lStateID As Integer
        Dim lTimeStateID As Integer

        rsProductionOrderPositions = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdProductionOrderPositions", "ProductionOrderID=" & lProductionOrderID & " AND ParentID=0", "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

        Do While Not rsProductionOrderPositions.EOF
            lProductionOrderPosID = rsProductionOrderPositions("ProductionOrderPosID").lValue
            ' The cost state is the production state flagged as position state and cost state for
            ' this position type; recorded states with this StateID supply quantities and cost
            ' values.
            lStateID = DataMethods.glGetDBValue(oclientinfo, "StateID", "tdProductionStates", "IsPosState=-1 " & _
                                                " and IsCostState=-1 " & _
                                                " AND PosTypeID=" & rsProductionOrderPositions.Fields("ComponentPosTypeID").lValue, 0, _
                                                Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
            ' The time state is looked up separately, flagged as position state and confirmation;
            ' recorded times are read under this ID while costs are read under lStateID.
            lTimeStateID = DataMethods.glGetDBValue(oclientinfo, "StateID", "tdProductionStates", "IsPosState=-1 " & _
                                                " and IsConfirm=-1 " & _
                                                " AND PosTypeID=" & rsProductionOrderPositions.Fields("ComponentPosTypeID").lValue, 0, _
                                                Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
            ' bWithSubPos is True, so sub-positions are costed through the recursion in the
            ' overload below.
            If Not gbSetStateCostOrderPos(oclientinfo, lProductionOrderID, lProductionOrderPosID, True, lStateID, lTimeStateID, bDissolve) Then
                Return False
            End If
            rsProductionOrderPositions.MoveNext()
        Loop
        Return True
    End Function

    Public Shared Function gbSetStateCostOrderPos(ByVal oclientinfo As ClientInfo, ByVal lProductionOrderID As Integer, ByVal lProductionOrderPosID As Integer, ByVal bWithSubPos As Boolean) As Boolean
        'this methods is for the autostate
        Dim lPosTypeID As Integer
        Dim lStateID As Integer
        Dim lTimeStateID As Integer

        ' Only the position type is read here; both state IDs are then derived from it the same
        ' way as in gbSetStateCostOrder.
        lPosTypeID = DataMethods.glGetDBValue(oclientinfo, "ComponentPosTypeID", "tdProductionOrderPositions", "ProductionOrderPosID=" & lProductionOrderPosID, 0, _
                                            Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        lStateID = DataMethods.glGetDBValue(oclientinfo, "StateID", "tdProductionStates", "IsPosState=-1 " & _
                                            " and IsCostState=-1 " & _
                                            " AND PosTypeID=" & lPosTypeID, 0, _
                                            Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        lTimeStateID = DataMethods.glGetDBValue(oclientinfo, "StateID", "tdProductionStates", "IsPosState=-1  and IsConfirm=-1  AND PosTypeID=" & lPosTypeID, 0, _
                                            Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

        ' Delegates with bDissolve False, so component positions are costed from their own state
        ' records and never dissolved from this entry point.
        gbSetStateCostOrderPos = gbSetStateCostOrderPos(oclientinfo, lProductionOrderID, lProductionOrderPosID, bWithSubPos, lStateID, lTimeStateID, False)

    End Function
    ''' <summary>
    ''' Clears this position's state rows, costs the position from its recorded states, then
    ''' recurses into its direct children. For each child the cost state ID is looked up again from
    ''' the child's position type, while lTimeStateID is passed on unchanged from the caller.
    ''' </summary>
    Public Shared Function gbSetStateCostOrderPos(ByVal oclientinfo As ClientInfo, ByVal lProductionOrderID As Integer, ByVal lProductionOrderPosID As Integer, ByVal bWithSubPos As Boolean, ByVal lStateID As Integer, ByVal lTimeStateID As Integer, ByVal bDissolve As Boolean) As Boolean
        Dim rsProductionOrderPositions As Recordset
        Dim rsSubPositions As Recordset

        ' Only rows with a nonzero ProductionOrderPosStateID are removed, so plan rows (state 0)
        ' survive; they must, because gbInsertStateCostInformationMaterial copies them. Clearing
        ' also keeps new state lines from being averaged into rows of an earlier run.
        If Not gbDeleteStateCostInformationPos(oclientinfo, lProductionOrderPosID) Then Return False

        ' Deleting happens before this lookup, so a position that no longer exists still has its
        ' state rows removed before True is returned.
        rsProductionOrderPositions = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdProductionOrderPositions", "ProductionOrderPosID=" & lProductionOrderPosID, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        ' first Do this for the main Position
        If rsProductionOrderPositions.EOF Then Return True
        If Not gbSetStateCostInfo(oclientinfo, rsProductionOrderPositions, lStateID, lTimeStateID, bDissolve) Then Return False

        If bWithSubPos Then
            rsSubPositions = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdProductionOrderPositions", "ProductionOrderID=" & lProductionOrderID & " AND ParentID=" & lProductionOrderPosID, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

            Do While Not rsSubPositions.EOF
                ' The child's own type decides its cost state, so a work-process child under a
                ' component position is costed under the cost state defined for work processes.
                lStateID = DataMethods.glGetDBValue(oclientinfo, "StateID", "tdProductionStates", "IsPosState=-1 " & _
                                                  " and IsCostState=-1 " & _
                                                  " AND PosTypeID=" & rsSubPositions.Fields("ComponentPosTypeID").lValue, 0, _
                                                  Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
                If Not gbSetStateCostOrderPos(oclientinfo, lProductionOrderID, rsSubPositions("ProductionOrderPosID").lValue, bWithSubPos, lStateID, lTimeStateID, bDissolve) Then
                    Return False
                End If

                rsSubPositions.MoveNext()
            Loop
        End If
        Return True
    End Function

    ''' <summary>
    ''' Dispatches one position row by type like gbSetPlanCostInfo, but takes quantities and prices
    ''' from recorded position states instead of the base quantity. Material and undissolved
    ''' component positions get one insert call per state record; work-process positions are handled
    ''' as a whole for the given cost and time states.
    ''' </summary>
    Public Shared Function gbSetStateCostInfo(ByVal oclientinfo As ClientInfo, ByVal rs As Recordset, ByVal lStateID As Integer, ByVal lTimeStateID As Integer, ByVal bDissolve As Boolean) As Boolean
        Dim cQuantity As Decimal, cCostValue As Decimal
        Dim wfEnumComponentType As Components.PublicEnums.wfEnumComponentPosTypes
        Dim lProductionOrderID As Integer
        Dim lProductionOrderPosID As Integer
        Dim lReferenceKeyID As Integer
        Dim lReferenceProductionOrderID As Integer
        Dim lProductionOrderPositionStateID As Integer
        Dim rsState As Recordset

        If Not rs.EOF Then
            lProductionOrderID = rs("ProductionOrderID").lValue
            lProductionOrderPosID = rs("ProductionOrderPosID").lValue
            lReferenceKeyID = rs("ReferenceKeyID").lValue
            wfEnumComponentType = rs("ComponentPosTypeID").lValue
            lReferenceProductionOrderID = rs("ReferenceProductionOrderID").lValue
            Select Case wfEnumComponentType
                Case Components.PublicEnums.wfEnumComponentPosTypes.wfComponentPosMaterial
                    ' One row per recorded state of this position under the cost state; with no
                    ' recorded states nothing is written for the position.
                    rsState = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdProductionOrderPositionStates", "ProductionOrderPosID=" & lProductionOrderPosID & " AND StateID=" & lStateID, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
                    Do While Not rsState.EOF
                        cQuantity = rsState("Quantity").cValue
                        ' Unit price from the recorded total: a CalcPrice of 50 for a Quantity of
                        ' 4 gives 12.5 per unit, written with quantity 4.
                        cCostValue = rsState("CalcPrice").cValue / rsState("Quantity").cValue
                        lProductionOrderPositionStateID = rsState("ProductionOrderPositionStateID").lValue
                        ' Each state record passes its own ProductionOrderPositionStateID, which
                        ' becomes part of the merge key for the lines that take the recorded
                        ' price.
                        If Not gbInsertStateCostInformationMaterial(oclientinfo, lProductionOrderID, lProductionOrderPosID, lProductionOrderPositionStateID, lReferenceKeyID, cQuantity, cCostValue, False) Then Return False
                        rsState.MoveNext()
                    Loop
                Case Components.PublicEnums.wfEnumComponentPosTypes.wfComponentPosWorkProcess
                    If Not gbInsertStateCostInformationWorkProcess(oclientinfo, lProductionOrderID, lProductionOrderPosID, lStateID, lTimeStateID) Then Return False
                Case Components.PublicEnums.wfEnumComponentPosTypes.wfComponentPosComponent
                    If bDissolve Then
                        ' Recurses into the referenced order's state costs; unlike the plan path
                        ' no quantity is handed down, since quantities come from that order's own
                        ' state records.
                        If Not gbSetStateCostOrder(oclientinfo, lReferenceProductionOrderID, True) Then
                            Return False
                        End If
                    Else
                        ' An undissolved component is costed from its state records exactly like a
                        ' material position, only with bComponent set.
                        rsState = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdProductionOrderPositionStates", "ProductionOrderPosID=" & lProductionOrderPosID & " AND StateID=" & lStateID, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
                        Do While Not rsState.EOF
                            cQuantity = rsState("Quantity").cValue
                            cCostValue = rsState("CalcPrice").cValue / rsState("Quantity").cValue
                            lProductionOrderPositionStateID = rsState("ProductionOrderPositionStateID").lValue
                            If Not gbInsertStateCostInformationMaterial(oclientinfo, lProductionOrderID, lProductionOrderPosID, lProductionOrderPositionStateID, lReferenceKeyID, cQuantity, cCostValue, True) Then Return False
                            rsState.MoveNext()
                        Loop
                    End If
            End Select
        End If
        Return True
    End Function
    ''' <summary>
    ''' Writes state lines for one recorded material state in two passes. First, every default cost
    ''' type flagged UseProductionPos gets the recorded unit price and quantity; second, the
    ''' position's plan rows for the remaining cost types are copied. All lines are written as
    ''' wfProduct.
    ''' </summary>
    Public Shared Function gbInsertStateCostInformationMaterial(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer, ByVal lProductionOrderPosID As Integer, ByVal lProductionOrderPositionStateID As Integer, ByVal lProductID As Integer, ByVal cQuantity As Decimal, ByVal cCostValue As Decimal, ByVal bComponent As Boolean) As Boolean
        Dim rsCostTypes As Recordset

        ' This query is not filtered by product, so the flagged default cost types take the
        ' recorded price for every material or component position.
        rsCostTypes = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCalculationCostTypeDefaults", "UseProductionPos=-1", "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        Do While Not rsCostTypes.EOF

            ' Keying by lProductionOrderPositionStateID gives each state record its own row, so
            ' recorded prices of different state records are not averaged together.
            If Not gbInsertCostInformation(oClientInfo, wfEnumCostRecordType.wfProduct, lProductionOrderID, lProductionOrderPosID, lProductionOrderPositionStateID, rsCostTypes("CostTypeID").lValue, cCostValue, cQuantity, 0, 1, 0) Then Return False
            rsCostTypes.MoveNext()
        Loop

        ' Plan rows are those with ProductionOrderPosStateID 0; the join keeps cost types that are
        ' either no default at all or a default without UseProductionPos, so the recorded price is
        ' not written twice for one cost type.
        rsCostTypes = DataMethods.grsGetDBRecordset(oClientInfo, "tdProductionOrderCosts.*", "tdProductionOrderCosts  left join tdCalculationCostTypeDefaults on  tdCalculationCostTypeDefaults.CostTypeID = tdProductionOrderCosts.CostTypeID", "ProductionOrderPosID = " & lProductionOrderPosID & " and ProductionOrderPosStateID = 0 and (UseProductionPos=0 or  UseProductionPos is null)", "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        Do While Not rsCostTypes.EOF
            ' All copies use state ID 1, so they share a key. The function runs once per state
            ' record, and with several records the plan quantity is added again each time: a plan
            ' row of 3 at 2.00 copied twice ends as one row of quantity 6 at 2.00.
            If Not gbInsertCostInformation(oClientInfo, wfEnumCostRecordType.wfProduct, lProductionOrderID, lProductionOrderPosID, 1, rsCostTypes("CostTypeID").lValue, rsCostTypes("CostValue").cValue, rsCostTypes("Quantity").cValue, 0, 1, 0) Then Return False
            rsCostTypes.MoveNext()
        Loop
        Return True

    End Function


    ''' <summary>
    ''' Builds state lines for one work-process position in four blocks: process costs and resource
    ''' costs from state cost records under lCostStateID, then process times and resource times from
    ''' state time records under lTimeStateID. Every line uses position state ID 1, so lines with
    ''' the same cost type and resource across several state records merge in
    ''' gbInsertCostInformation.
    ''' </summary>
    Public Shared Function gbInsertStateCostInformationWorkProcess(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer, ByVal lProductionOrderPosID As Integer, ByVal lCostStateID As Integer, ByVal lTimeStateID As Integer) As Boolean
        Dim cQuantityCost As Decimal, cConfirmQuantityCost As Decimal, cQuantity As Decimal, cQuantityBaseTime As Decimal, cSumConfirmQuantity As Decimal, cQuantityResourceCost As Decimal
        Dim lCount As Integer
        Dim sColumns As String, sTables As String
        lCount = DataMethods.glGetDBValue(oClientInfo, "count(*)", "tdProductionOrderPositionStates", "ProductionOrderPosID=" & lProductionOrderPosID & " AND StateID=" & lCostStateID, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        ' Total recorded quantity under the cost state; it is the quantity of every per-unit cost
        ' type in both cost blocks.
        cSumConfirmQuantity = DataMethods.gcGetDBValue(oClientInfo, "Sum(Quantity)", "tdProductionOrderPositionStates", "ProductionOrderPosID=" & lProductionOrderPosID & " AND StateID=" & lCostStateID, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        'here the PPS is the anchor to all quantity's if times and costs are summed up

        sColumns = "tdProductionOrderPositionStates.ProductionOrderPosID, sum(Quantity) as Quantity, min(ComponentBaseQuantity) as ComponentBaseQuantity," & _
                    "sum(tdProductionOrderPositionStateCosts.Costvalue) as Costvalue,tdProductionOrderPositionStateCosts.CostTypeID, min(isfixedall) as isfixedall," & _
                    "min(isfixedPerProcess) as isfixedPerProcess,min(iscostperunit) as iscostperunit,ReferenceKeyID"
        ' Grouping by position, cost type and ReferenceKeyID sums CostValue and Quantity over all
        ' state records, and min() collapses the flags to one value per group.
        sTables = "tdProductionOrderPositionStates inner join tdProductionOrderPositionStateCosts " & _
                    "ON tdProductionOrderPositionStateCosts.ProductionOrderPosStateID = tdProductionOrderPositionStates.ProductionOrderPositionStateID " & _
                    "inner join tdCostTypes on tdProductionOrderPositionStateCosts.CostTypeID = tdCostTypes.CostTypeID " & _
                    "inner join tdProductionOrderPositions on tdProductionOrderPositions.ProductionOrderPosID = tdProductionOrderPositionStates.ProductionOrderPosID"
        Dim rs As Recordset
        ' istimecost=0 and isResourceCost=0 leave only plain process costs; resource-based costs
        ' are handled in the third block.
        rs = DataMethods.grsGetDBRecordset(oClientInfo, sColumns, sTables, "tdProductionOrderPositionStates.ProductionOrderPosID=" & lProductionOrderPosID & " AND tdProductionOrderPositionStates.StateID=" & lCostStateID & " and istimecost=0 AND isResourceCost = 0", "tdProductionOrderPositionStates.ProductionOrderPosID,tdProductionOrderPositionStateCosts.CostTypeID,ReferenceKeyID", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        Do While Not rs.EOF
            cQuantity = 0
            If rs("IsFixedAll").bValue Then cQuantity = 1
            ' A fixed-per-process cost counts runs: summed Quantity divided by
            ' ComponentBaseQuantity, so 20 recorded units at a base quantity of 4 give 5.
            If rs("isFixedperprocess").bValue Then cQuantity = rs("Quantity").cValue / rs("ComponentBaseQuantity").cValue
            If rs("isCostperUnit").bValue Then cQuantity = cSumConfirmQuantity
            ' The summed cost is spread back to a unit value: a summed CostValue of 100 over 5
            ' runs is written as 20 with quantity 5, so CostValue times Quantity in the row equals
            ' the recorded total.
            If Not gbInsertCostInformation(oClientInfo, wfEnumCostRecordType.wfWorkprocessCost, lProductionOrderID, lProductionOrderPosID, 1, rs("CostTypeID").lValue, rs("CostValue").cValue / cQuantity, cQuantity, 0, 1, 0) Then Return False
            rs.MoveNext()
        Loop

        lCount = DataMethods.glGetDBValue(oClientInfo, "count(*)", "tdProductionOrderPositionStates", "ProductionOrderPosID=" & lProductionOrderPosID & " AND StateID=" & lTimeStateID, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

        sColumns = "tdCostTypes.IsFixedAll,tdCostTypes.isFixedperprocess,tdCostTypes.isCostperUnit,tdCostTypes.CostTypeID,tdWorkProcessTimes.WagePerTime,tdWorkProcessTimes.WageTimeUnit,tdProductionOrderPositionStateTimes.TimeValue,tdProductionOrderPositionStateTimes.Quantity,tdProductionOrderPositionTimes.ResourceID"
        ' Time records are joined to their position time and to the work-process time definition,
        ' which supplies the wage and the cost type.
        sTables = "tdProductionOrderPositionStateTimes inner join tdProductionOrderPositionTimes " & _
                    "on tdProductionOrderPositionTimes.OrderPosTimeID= tdProductionOrderPositionStateTimes.PosTimeID " & _
                    "inner join tdWorkProcessTimes on tdWorkProcessTimes.WorkProcessTimeID = tdProductionOrderPositionTimes.WorkProcessTimeID inner join tdProductionOrderPositionStates " & _
                    "on tdProductionOrderPositionStates.ProductionOrderPositionStateID = tdProductionOrderPositionStateTimes.ProductionOrderPosStateID " & _
                    "inner join tdCostTypes on tdWorkProcessTimes.CostTypeID = tdCostTypes.CostTypeID"
        ' These rows are not grouped, so each recorded time becomes its own insert, and rows with
        ' equal keys merge by weighted average.
        rs = DataMethods.grsGetDBRecordset(oClientInfo, sColumns, sTables, "tdProductionOrderPositionStates.ProductionOrderPosID=" & lProductionOrderPosID & " AND tdProductionOrderPositionStates.StateID=" & lTimeStateID & " AND tdProductionOrderPositionTimes.IsResourceTime = 0", "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        Do While Not rs.EOF
            cConfirmQuantityCost = DataMethods.gcGetDBValue(oClientInfo, "sum(tdProductionOrderPositionStateTimes.Quantity)", "tdProductionOrderPositionStateTimes inner join tdProductionOrderPositionTimes " & _
                    "on tdProductionOrderPositionTimes.OrderPosTimeID= tdProductionOrderPositionStateTimes.PosTimeID " & _
                    "inner join tdWorkProcessTimes on tdWorkProcessTimes.WorkProcessTimeID = tdProductionOrderPositionTimes.WorkProcessTimeID inner join tdProductionOrderPositionStates " & _
                    "on tdProductionOrderPositionStates.ProductionOrderPositionStateID = tdProductionOrderPositionStateTimes.ProductionOrderPosStateID " & _
                    "inner join tdCostTypes on tdWorkProcessTimes.CostTypeID = tdCostTypes.CostTypeID", "tdProductionOrderPositionStates.ProductionOrderPosID=" & lProductionOrderPosID & " AND tdProductionOrderPositionStates.StateID=" & lTimeStateID & " AND tdProductionOrderPositionTimes.IsResourceTime = 0 AND tdCostTypes.CostTypeID = " & rs("CostTypeID").lValue, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
            cQuantity = 0
            cQuantityBaseTime = 0
            ' Fixed-all counts once; fixed-per-process and per-unit both use the time record's own
            ' Quantity.
            If rs("IsFixedAll").bValue Then
                cQuantity = 1
                cConfirmQuantityCost = 1
            End If
            If rs("isFixedperprocess").bValue Then
                cQuantity = rs("Quantity").cValue
            End If
            If rs("isCostperUnit").bValue Then
                cQuantity = rs("Quantity").cValue
                cConfirmQuantityCost = 1
            End If
            ' Wage factor from WagePerTime and WageTimeUnit, as in the plan path.
            cQuantityBaseTime = Functions.gcTimeValue(oClientInfo, rs.Fields("WagePerTime").cValue, rs.Fields("WageTimeUnit").sValue)
            ' Time share per counted quantity: a TimeValue of 90 over a Quantity of 3 gives 30.
            cQuantityCost = rs.Fields("TimeValue").cValue / cQuantity

            ' The time share goes in as cWageBaseTime and the wage factor as cWageCostValue, the
            ' reverse of the plan path; gbInsertCostInformation multiplies them, so the CostValue
            ' is the same product either way. A factor of 0 leaves CostValue at the 0 passed in.
            If Not gbInsertCostInformation(oClientInfo, wfEnumCostRecordType.wfWorkprocessTime, lProductionOrderID, lProductionOrderPosID, 1, rs("CostTypeID").lValue, 0, cQuantity, rs("ResourceID").lValue, cQuantityCost, cQuantityBaseTime) Then Return False
            rs.MoveNext()
        Loop

        ' Process Cost Resource Based
        sColumns = "tdProductionOrderPositionStates.ProductionOrderPosID, sum(Quantity) as Quantity, min(ComponentBaseQuantity) as ComponentBaseQuantity," & _
                    "sum(tdProductionOrderPositionStateCosts.Costvalue) as Costvalue,tdProductionOrderPositionStateCosts.CostTypeID, min(isfixedall) as isfixedall," & _
                    "min(isfixedPerProcess) as isfixedPerProcess,min(iscostperunit) as iscostperunit,ReferenceKeyID,resourceID"
        ' Same join as the process cost block; resourceID is added to the selection and the
        ' grouping so each resource gets its own sums.
        sTables = "tdProductionOrderPositionStates inner join tdProductionOrderPositionStateCosts " & _
                    "ON tdProductionOrderPositionStateCosts.ProductionOrderPosStateID = tdProductionOrderPositionStates.ProductionOrderPositionStateID " & _
                    "inner join tdCostTypes on tdProductionOrderPositionStateCosts.CostTypeID = tdCostTypes.CostTypeID " & _
                    "inner join tdProductionOrderPositions on tdProductionOrderPositions.ProductionOrderPosID = tdProductionOrderPositionStates.ProductionOrderPosID"

        ' isResourceCost = -1 selects exactly the resource-based costs left out of the first
        ' block.
        rs = DataMethods.grsGetDBRecordset(oClientInfo, sColumns, sTables, "tdProductionOrderPositionStates.ProductionOrderPosID=" & lProductionOrderPosID & " AND tdProductionOrderPositionStates.StateID=" & lCostStateID & " and istimecost=0 AND isResourceCost = -1", "tdProductionOrderPositionStates.ProductionOrderPosID,tdProductionOrderPositionStateCosts.CostTypeID,ReferenceKeyID,resourceID", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        Do While Not rs.EOF
            cQuantity = 0
            If rs("IsFixedAll").bValue Then cQuantity = 1
            ' Same run count as in the process cost block: summed Quantity divided by
            ' ComponentBaseQuantity.
            If rs("isFixedperprocess").bValue Then cQuantity = rs("Quantity").cValue / rs("ComponentBaseQuantity").cValue
            If rs("isCostperUnit").bValue Then cQuantity = cSumConfirmQuantity
            ' Same unit spreading as the process cost block, keyed additionally by ResourceID and
            ' written as wfWorkprocessRessourceCosts.
            If Not gbInsertCostInformation(oClientInfo, wfEnumCostRecordType.wfWorkprocessRessourceCosts, lProductionOrderID, lProductionOrderPosID, 1, rs("CostTypeID").lValue, rs("CostValue").cValue / cQuantity, cQuantity, rs("ResourceID").lValue, 1, 0) Then Return False
            rs.MoveNext()
        Loop

        sColumns = "tdCostTypes.IsFixedAll,tdCostTypes.isFixedperprocess,tdCostTypes.isCostperUnit,tdCostTypes.CostTypeID,tdWorkProcessResourceTimes.WagePerTime,tdWorkProcessResourceTimes.WageTimeUnit,tdProductionOrderPositionStateTimes.TimeValue,tdProductionOrderPositionStateTimes.Quantity,tdProductionOrderPositionTimes.ResourceID"
        ' Resource times are joined through tdWorkProcessResourceTimes, matched on the position
        ' time's WorkProcessTimeID column.
        sTables = "tdProductionOrderPositionStateTimes inner join tdProductionOrderPositionTimes " & _
                    "on tdProductionOrderPositionTimes.OrderPosTimeID= tdProductionOrderPositionStateTimes.PosTimeID " & _
                    "inner join tdWorkProcessResourceTimes on tdWorkProcessResourceTimes.WorkProcessResourceTimeID = tdProductionOrderPositionTimes.WorkProcessTimeID  inner join tdProductionOrderPositionStates " & _
                    "on tdProductionOrderPositionStates.ProductionOrderPositionStateID = tdProductionOrderPositionStateTimes.ProductionOrderPosStateID " & _
                    "inner join tdCostTypes on tdWorkProcessResourceTimes.CostTypeID = tdCostTypes.CostTypeID"
        ' IsResourceTime = -1 selects the resource times left out of the process time block.
        rs = DataMethods.grsGetDBRecordset(oClientInfo, sColumns, sTables, "tdProductionOrderPositionStates.ProductionOrderPosID=" & lProductionOrderPosID & " AND tdProductionOrderPositionStates.StateID=" & lTimeStateID & " AND tdProductionOrderPositionTimes.IsResourceTime = -1", "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        Do While Not rs.EOF
            cQuantityResourceCost = DataMethods.gcGetDBValue(oClientInfo, "sum(tdProductionOrderPositionStateTimes.Quantity)", "tdProductionOrderPositionStateTimes inner join tdProductionOrderPositionTimes " & _
                    "on tdProductionOrderPositionTimes.OrderPosTimeID= tdProductionOrderPositionStateTimes.PosTimeID " & _
                    "inner join tdWorkProcessResourceTimes on tdWorkProcessResourceTimes.WorkProcessResourceTimeID = tdProductionOrderPositionTimes.WorkProcessTimeID  inner join tdProductionOrderPositionStates " & _
                    "on tdProductionOrderPositionStates.ProductionOrderPositionStateID = tdProductionOrderPositionStateTimes.ProductionOrderPosStateID " & _
                    "inner join tdCostTypes on tdWorkProcessResourceTimes.CostTypeID = tdCostTypes.CostTypeID", "tdProductionOrderPositionStates.ProductionOrderPosID=" & lProductionOrderPosID & " AND tdProductionOrderPositionStates.StateID=" & lTimeStateID & " AND tdProductionOrderPositionTimes.IsResourceTime = -1 and tdCostTypes.CostTypeID=" & rs("CostTypeID").lValue, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
            cQuantity = 0
            cQuantityBaseTime = 0
            ' Fixed-all counts once; the other two flags use the time record's own Quantity, as
            ' for process times.
            If rs("IsFixedAll").bValue Then
                cQuantity = 1
                cQuantityResourceCost = 1
            End If
            If rs("isFixedperprocess").bValue Then
                cQuantity = rs("Quantity").cValue
            End If
            If rs("isCostperUnit").bValue Then
                cQuantity = rs("Quantity").cValue
                cQuantityResourceCost = 1

            End If
            cQuantityBaseTime = Functions.gcTimeValue(oClientInfo, rs.Fields("WagePerTime").cValue, rs.Fields("WageTimeUnit").sValue)

            ' Time share per counted quantity, multiplied with the wage factor in
            ' gbInsertCostInformation.
            cQuantityCost = rs.Fields("TimeValue").cValue / cQuantity

            ' Resource time lines are keyed by the position time's ResourceID and written as
            ' wfWorkprocessRessourceTimes.
            If Not gbInsertCostInformation(oClientInfo, wfEnumCostRecordType.wfWorkprocessRessourceTimes, lProductionOrderID, lProductionOrderPosID, 1, rs("CostTypeID").lValue, 0, cQuantity, rs("ResourceID").lValue, cQuantityCost, cQuantityBaseTime) Then Return False
            rs.MoveNext()
        Loop

        Return True
    End Function
#End Region


    ''' <summary>
    ''' Single write path for every cost line. A line is identified by order, record type, position,
    ''' position state, cost type and resource; a new key becomes a new row and an existing key is
    ''' merged into its row. Returns False without writing when the order ID or cost type ID is 0,
    ''' or after logging when a database call throws.
    ''' </summary>
    Public Shared Function gbInsertCostInformation(ByVal oClientInfo As ClientInfo, ByVal lRecordTypeID As wfEnumCostRecordType, ByVal lProductionOrderID As Integer, ByVal lProductionOrderPosID As Integer, ByVal lProductionOrderPosStateID As Integer, ByVal lCostTypeID As Integer, ByVal cCostValue As Decimal, ByVal cQuantity As Decimal, ByVal lResourceID As Integer, ByVal cWageBaseTime As Decimal, ByVal cWageCostValue As Decimal) As Boolean
        Dim sKriterium As String
        Dim lID As Integer
        Dim rs As Recordset
        Dim sSQL As String
        Dim sSet As String
        Dim cInitCost As Decimal
        Dim cInitQuantity As Decimal
        ' A nonzero wage cost value replaces cCostValue by the product of the two wage arguments,
        ' e.g. 2 and 30 give 60; with 0 the passed cCostValue is kept.
        If Not cWageCostValue = 0 Then
            ' Function is called by time calc! Hours * Wage
            cCostValue = cWageBaseTime * cWageCostValue
        End If

        ' Lines without an order are refused, which makes the recursive callers stop and return
        ' False as well.
        If lProductionOrderID = 0 Then
            Return False
        End If
        If lCostTypeID = 0 Then
            'If no CostType DONT Write Data to database!!
            Return False
        Else
            ' Lookup and write sit inside the Try so a database error becomes a logged False for
            ' the recursive callers instead of an exception.
            Try
                'Key-Kriterium für Daten bestimmen
                lID = DataMethods.glGetDBValue(oClientInfo, "ProductionCostID", "tdProductionOrderCosts", "ProductionOrderID=" & _
                                                lProductionOrderID & " AND RecordTypeID=" & lRecordTypeID & _
                                                " AND ProductionOrderPosID=" & lProductionOrderPosID & _
                                                " AND ProductionOrderPosStateID=" & lProductionOrderPosStateID & _
                                                " AND CostTypeID=" & lCostTypeID & _
                                                " AND ResourceID=" & lResourceID, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

                ' GET DATA FROM DB TO CALC AVERAGE
                If lID = 0 Then
                    ' INSERT Data into Table -> tdProductionOrderCosts
                    '    ProductionCostID, RecordTypeID, ProductionOrderID, ProductionOrderPosID, ProductionOrderPosStateID, CostTypeID, CostValue, Quantity, ResourceID
                    '    $1$               $2$           $3$               $4$                    $5$                        $6$         $7$        $8$       $9$

                    sSQL = "INSERT tdProductionOrderCosts (ProductionCostID, RecordTypeID, ProductionOrderID, ProductionOrderPosID, ProductionOrderPosStateID, CostTypeID, CostValue, Quantity, ResourceID) " & _
                            "VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$)"
                    ' The new row's ProductionCostID comes from RecordID.glGetNextRecordID for
                    ' tdProductionOrderCosts.
                    sSQL = StringFunctions.Replace(sSQL, "$1$", RecordID.glGetNextRecordID(oClientInfo, "tdProductionOrderCosts"), True)
                    sSQL = StringFunctions.Replace(sSQL, "$2$", CInt(lRecordTypeID), True)
                    sSQL = StringFunctions.Replace(sSQL, "$3$", lProductionOrderID, True)
                    sSQL = StringFunctions.Replace(sSQL, "$4$", lProductionOrderPosID, True)
                    sSQL = StringFunctions.Replace(sSQL, "$5$", lProductionOrderPosStateID, True)
                    sSQL = StringFunctions.Replace(sSQL, "$6$", lCostTypeID, True)
                    ' Decimal values go through DataTypeFunctions.Str before being placed in the
                    ' SQL text; the integer values are inserted as they are.
                    sSQL = StringFunctions.Replace(sSQL, "$7$", DataTypeFunctions.Str(cCostValue), True)
                    sSQL = StringFunctions.Replace(sSQL, "$8$", DataTypeFunctions.Str(cQuantity), True)
                    sSQL = StringFunctions.Replace(sSQL, "$9$", lResourceID, True)
                    DataMethods2.glDBExecute(oClientInfo, sSQL)
                Else
                    ' UPDATE Table ... AVERAGE CALCULATION

                    sKriterium = "ProductionCostID = " & lID

                    ' Reads the stored cost and quantity for the weighted average; if no row comes
                    ' back, both stay 0 and the new values are taken over.
                    rs = DataMethods.grsGetDBRecordset(oClientInfo, "CostValue,Quantity", "tdProductionOrderCosts", sKriterium, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)

                    If Not rs.EOF Then
                        cInitQuantity = rs("Quantity").cValue
                        cInitCost = rs("CostValue").cValue
                    End If

                    ' Weighted-average merge: a row of 10 at 3.00 merged with 5 at 6.00 becomes
                    ' (10*3 + 5*6) / 15 = 4.00 with Quantity 15; the average is computed here, the
                    ' quantity is added in SQL.
                    sSet = "CostValue = " & DataTypeFunctions.Str((((cInitQuantity * cInitCost) + (cCostValue * cQuantity)) / (cQuantity + cInitQuantity))) & ",Quantity = Quantity + " & DataTypeFunctions.Str(cQuantity)
                    DataMethods2.glDBUpdate(oClientInfo, "tdProductionOrderCosts", sSet, sKriterium)
                End If

                Return True
            Catch ex As Exception
                ' The logged text still names the method as mbInsertCostInformation.
                oClientInfo.LogSysEvent("Error mbInsertCostInformation:" & ex.Message)
                Return False
            End Try

        End If

    End Function

    Public Shared Function gbDeleteCostInformation(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer) As Boolean
        ' Removes every cost row of the order, plan and state rows alike; the result of glDBDelete
        ' is not inspected, so the method returns True.
        DataMethods2.glDBDelete(oClientInfo, "tdProductionOrderCosts", "ProductionOrderID=" & lProductionOrderID)
        Return True
    End Function
    Public Shared Function gbDeleteStateCostInformationPos(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderPosID As Integer) As Boolean
        ' Removes only this position's state rows, leaving its plan rows with
        ' ProductionOrderPosStateID 0 in place.
        DataMethods2.glDBDelete(oClientInfo, "tdProductionOrderCosts", "ProductionOrderPosID=" & lProductionOrderPosID & " AND ProductionOrderPosStateID<>0")
        Return True
    End Function

    ''' <summary>
    ''' Returns a product's price for a calculation default cost type, chosen by the ValuationID
    ''' column of the current row of rs. IDs -1 and 1 to 8 pick a price column of
    ''' tdProductStockInfo, 1000 asks for the main supplier's price, and any other ID returns 0.
    ''' </summary>
    Public Shared Function gcGetDefaultProductValue(ByVal oclientinfo As ClientInfo, ByVal rs As Recordset, ByVal lProductID As Integer, ByVal cQuantity As Decimal) As Decimal
        Dim lValuationID As Integer
        Dim sField As String = ""
        Dim bWithDivision As Boolean
        Dim bSupplier As Boolean
        Dim cCostValue As Decimal

        ' rs must contain a ValuationID column, as the default cost type query in
        ' gbInsertPlanCostInformationMaterial selects.
        lValuationID = rs("ValuationID").lValue
        If lValuationID = -1 Then
            sField = "ValuationPrice"
        ElseIf lValuationID = 2 Then
            sField = "AverageStockPrice"
        ElseIf lValuationID = 3 Then
            sField = "LastPurchasePrice"
        ElseIf lValuationID = 4 Then
            sField = "AveragePurchasePrice"
        ElseIf lValuationID = 1 Then
            sField = "MeanPurchasePrice"
        ElseIf lValuationID = 5 Then
            sField = "CalcPurchasePrice"
        ElseIf lValuationID = 6 Then
            sField = "AverageManufacturingPrice"
        ElseIf lValuationID = 7 Then
            sField = "LastManufacturingPrice"

        ElseIf lValuationID = 8 Then
            sField = "CalcPurchasePrice2"
        ElseIf lValuationID = 1000 Then
            bSupplier = True
        Else
            sField = ""
        End If
        ' An empty field name means no stock price column applies, so only the supplier case or
        ' the default 0 remains.
        If Not sField = "" Then
            ' A division-dependent product is read for the client's current division, any other
            ' product for division 0; only the VariantID 0 row is used.
            bWithDivision = DataMethods.gbGetDBValue(oclientinfo, "DivisionDependency", "tdProducts", "ProductID=" & lProductID, False, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
            cCostValue = DataMethods.gcGetDBValue(oclientinfo, sField, "tdProductStockInfo", "ProductID=" & lProductID & " AND VariantID=0 AND DivisionNr=" & BasicFunctions.IIf(bWithDivision, oclientinfo.oClientProperties.lDivisionNr, 0), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        End If
        ' Supplier valuation skips the stock info lookup, since sField stays empty for ID 1000.
        If bSupplier Then
            'Main Supplier Price
            cCostValue = mcGetSupplierPrice(oclientinfo, lProductID, cQuantity)
        End If

        Return cCostValue
    End Function

    ''' <summary>
    ''' Prices the product at its main supplier: the supplier's taxation and EU country give a tax
    ''' group and tax key, then the purchase price in the internal currency of the current period
    ''' and the supplier discount are read for the booking date and quantity. Returns the price
    ''' reduced by the discount percentage.
    ''' </summary>
    Private Shared Function mcGetSupplierPrice(ByVal oClientInfo As ClientInfo, _
                                               ByVal lProductID As Integer, _
                                               ByVal cQuantity As Decimal) As Decimal
        Dim lSupplierID As Integer
        Dim cPrice As Decimal
        Dim cDiscount As Decimal
        Dim lTaxationID As Integer
        Dim sTaxEUCountryID As String = ""
        Dim sCurrency As String
        Dim lTaxGroupID As Integer
        Dim lTaxKey As Integer
        Dim rs As Recordset

        rs = DataMethods.grsGetDBRecordset(oClientInfo, "MainSupplier", "tdProducts", _
                                     "ProductID=" & lProductID, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        If Not rs.EOF Then
            lSupplierID = rs("MainSupplier").lValue
        End If
        ' Without a main supplier the function leaves through Exit Function and returns the
        ' Decimal default 0.
        If lSupplierID = 0 Then
            Exit Function
        End If

        rs = Nothing
        ' If the supplier row is missing, taxation stays 0 and the EU country stays empty for the
        ' tax lookups.
        rs = DataMethods.grsGetDBRecordset(oClientInfo, "taxation,taxeucountry", _
                                         "tdSuppliers", "SupplierID=" & lSupplierID, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        If Not rs.EOF Then
            lTaxationID = rs("taxation").lValue
            sTaxEUCountryID = rs("taxeucountry").sValue
        End If
        rs = Nothing

        ' The price is requested in the internal currency of the client's current period.
        sCurrency = Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod)

        ' The tax group comes from the product and the supplier's taxation settings; the tax key
        ' then depends on that group, the EU country and the booking date.
        lTaxGroupID = Tax.glGetTaxGroup(oClientInfo, False, lProductID, _
                                        lTaxationID, sTaxEUCountryID, -1)
        lTaxKey = Tax.glGetTaxKey(oClientInfo, lTaxGroupID, sTaxEUCountryID, _
                                  oClientInfo.oClientProperties.dtBookingDate)

        ' The literal arguments are passed on to PurchasePrices.gcGetProductPrice as they stand.
        cPrice = PurchasePrices.gcGetProductPrice(oClientInfo, lSupplierID, _
                                                  lProductID, cQuantity, sCurrency, False, _
                                                  oClientInfo.oClientProperties.dtBookingDate, _
                                                  lTaxKey, 4, 0, "", -1)

        ' Discount is read for the same supplier, product, quantity and booking date as the price.
        cDiscount = PurchasePrices.gcGetProductDiscount(oClientInfo, lSupplierID, lProductID, cQuantity, _
                                                        oClientInfo.oClientProperties.dtBookingDate, _
                                                        True, "", -1)

        ' The discount is a percentage: a price of 20 with a discount of 10 gives 20 * 90 / 100 =
        ' 18.
        Return cPrice * (100 - cDiscount) / 100

    End Function

    ''' <summary>
    ''' Checks that a time row's time type and cost type both exist and agree on their quantity
    ''' flags. Each failure logs a translated message, adds it to oErrors and leaves through Exit
    ''' Function, which returns the Boolean default False; only a full match reaches the final
    ''' assignment and returns True.
    ''' </summary>
    Private Shared Function mbCheckTimeCostTypes(ByVal oclientinfo As ClientInfo, _
                                                 ByVal lTimeTypeID As Integer, _
                                                 ByVal lCostTypeID As Integer) As Boolean
        Dim rsTimeTypes As Recordset
        Dim rsCostTypes As Recordset
        Dim sErrorMessage As String

        rsTimeTypes = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdComponentTimeTypes", "ComponentTimeTypeID=" & lTimeTypeID, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        ' A missing time type is reported with its ID in the $1$ placeholder.
        If rsTimeTypes.EOF Then
            'Error: TimeType doesn't exist
            sErrorMessage = Dictionary.gsTranslate(oclientinfo, "Der verwendete Zeittyp existiert nicht mehr. (ID: $1$)")
            sErrorMessage = StringFunctions.Replace(sErrorMessage, "$1$", lTimeTypeID, True)
            oclientinfo.LogSysEvent(sErrorMessage)
            oclientinfo.oErrors.bAdd(sErrorMessage)
            Exit Function
        End If
        rsCostTypes = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdCostTypes", "CostTypeID=" & lCostTypeID, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
        ' A missing cost type is reported the same way, with the cost type ID.
        If rsCostTypes.EOF Then
            'Error: ComponentCostType doesn't exist
            sErrorMessage = Dictionary.gsTranslate(oclientinfo, "Der verwendete Kostentyp existiert nicht mehr. (ID: $1$)")
            sErrorMessage = StringFunctions.Replace(sErrorMessage, "$1$", lCostTypeID, True)
            oclientinfo.LogSysEvent(sErrorMessage)
            oclientinfo.oErrors.bAdd(sErrorMessage)
            Exit Function
        End If
        ' All three flag pairs are compared as stored values: fixed-all, fixed-per-process, and
        ' the time type's per-unit flag against the cost type's per-unit flag. Any difference
        ' fails the check.
        If rsTimeTypes("IsFixedAll").lValue <> rsCostTypes("IsFixedAll").lValue Or _
                rsTimeTypes("IsFixedPerProcess").lValue <> rsCostTypes("IsFixedPerProcess").lValue Or _
                rsTimeTypes("IsTimePerUnit").lValue <> rsCostTypes("IsCostPerUnit").lValue Then
            'Configurations don't fit
            sErrorMessage = Dictionary.gsTranslate(oclientinfo, "Der Konfiguration des Kostentyps passt nicht zu der des Zeittyps. (Kostentyp: $3$ ID: $1$, Zeittyp: $4$ ID: $2$)")
            ' Placeholders are filled as cost type ID, time type ID, cost type description and
            ' time type description, so both sides of the mismatch appear in the message.
            sErrorMessage = StringFunctions.Replace(sErrorMessage, "$1$", lCostTypeID, True)
            sErrorMessage = StringFunctions.Replace(sErrorMessage, "$2$", lTimeTypeID, True)
            sErrorMessage = StringFunctions.Replace(sErrorMessage, "$3$", rsCostTypes("CostDesc").sValue, True)
            sErrorMessage = StringFunctions.Replace(sErrorMessage, "$4$", rsTimeTypes("TimeDesc").sValue, True)
            oclientinfo.LogSysEvent(sErrorMessage)
            oclientinfo.oErrors.bAdd(sErrorMessage)
            Exit Function
        End If
        ' Reached only when both types exist and all three flags agree.
        mbCheckTimeCostTypes = True
    End Function

End Class
