' Turns a component's position list into production order positions, and compares or walks the
' resulting orders. gbCreateProductionPos reads tdComponentPos rows one level at a time and saves
' each as a ProductionOrderPos. It recurses into child rows, and for component rows it may create
' a sub production order whose ID is stored on the position; it then sets start states and plan
' costs. sCheckProductionOrderString flattens an order tree, including referenced sub-orders, into
' a semicolon-delimited signature, and gsGetComparedProductionOrderIDs treats equal signatures as
' matching orders. gbGetSubPOs gathers referenced sub-order IDs into a comma-delimited string, and
' gbCreateProductionOrderPositionCosts writes work process and resource cost rows for one
' position.
Imports dorrador.Sys.Data
Imports dorrador.Sys.Tools
Imports dorrador.BusinessTasks.Manufacturing.Components
Imports dorrador.BusinessTasks.Manufacturing.Components.PublicEnums

Partial Public Class Functions


#Region "Public Functions"
#Region "gbCreateProductionPos"
        ''' <summary>
        ''' Copies the tdComponentPos rows of lSrcComponentID under lSrcParentID into production
        ''' order lDestProductionOrderID, one level per call, and recurses for non-component rows.
        ''' cQuantity is the multiplier from the levels above, and each row's base quantity times
        ''' cQuantity is passed down. Ordering 10 of an item whose row needs 2 base units therefore
        ''' passes 20 to that row's children, state and plan costs. Returns False if any save,
        ''' recursive call or plan cost step fails, or on an exception, which is logged and not
        ''' rethrown.
        ''' </summary>
        Public Shared Function gbCreateProductionPos(ByVal oClientInfo As ClientInfo, ByVal lSrcComponentID As Int32, ByVal lDestProductionOrderID As Int32, ByVal lDestPosID As Int32, ByVal cQuantity As Decimal, Optional ByVal lProductionProposalID As Int32 = 0, Optional ByVal lSrcParentID As Int32 = 0, Optional ByVal lNewParentID As Int32 = 0, Optional ByVal bSetNoStates As Boolean = False, Optional ByVal lContinueAtParentPosID As Int32 = 0, Optional ByVal lParentStateID As Int32 = 0, Optional ByVal bIsDateSimulation As Boolean = False) As Boolean

            Dim oProductionOrder As ProductionOrder = Nothing
            Dim oProductionOrderPos As ProductionOrderPos
            Dim lProductOrderID As Int32
            Dim lProductOrderPosID As Int32
            Dim lStateID As Int32
            Dim lPlanStateID As Int32
            Dim cUnitQuantity As Decimal

            Dim lVariantID As Int32
            Dim lSupplierID As Int32
            Dim rsProposal As Recordset
            Dim lProductID As Int32
            Try
                ' True unless a save, a lower level or the plan costs fail below.
                gbCreateProductionPos = True
                ' A history ID cached in the session is reused; when the cache yields 0, a new
                ' history is created here and its ID is passed to every state call below.
                lProductOrderID = oClientInfo.oSessionCache.glGetValue("ProductionOrders", "Functions", "HistoryID", 0)

                If lProductOrderID = 0 Then lProductOrderID = glCreateProductionOrderHistory(oClientInfo)

                ' A nonzero lContinueAtParentPosID replaces lSrcParentID, so the children of that
                ' source position are read and the top-level handling for lSrcParentID = 0 below
                ' no longer applies.
                If lContinueAtParentPosID <> 0 Then lSrcParentID = lContinueAtParentPosID

                Dim sSQL As String = "SELECT *  FROM tdComponentPos  WHERE ComponentID=" & lSrcComponentID & " AND ParentID=" & lSrcParentID & " ORDER BY PosIndex"
                Dim rs As Recordset = grsGetDBRecordsetDirect(oClientInfo, sSQL)
                Dim sXML As String

                While Not rs.EOF
                    oProductionOrderPos = New ProductionOrderPos
                    ' The position is created for the row's position type and filled from the
                    ' whole source row serialized as XML; the order-specific fields are then
                    ' overwritten below.
                    sXML = gsRecord2Xml(rs, True)
                    Call oProductionOrderPos.gbNew(oClientInfo, rs.Fields("ComponentPosTypeID").lValue)
                    Call oProductionOrderPos.gbInitFromXML(oClientInfo, sXML, False)

                    oProductionOrderPos.oMember.Prop("ProductionID") = lDestProductionOrderID
                    ' Reset to 0 so the copied source value is not kept; the new position's ID is
                    ' read from lProductionOrderPosID after gbSave.
                    oProductionOrderPos.oMember.Prop("ProductionPosID") = 0
                    oProductionOrderPos.oMember.Prop("ParentID") = lNewParentID

                    ' At the top level, the parent passed to gbSave (and used for every later row)
                    ' becomes lDestPosID, while the ParentID property above was already set from
                    ' the incoming lNewParentID. Deeper levels keep the lNewParentID they were
                    ' called with.
                    If lSrcParentID = 0 Then lNewParentID = lDestPosID

                    ' External or ask-external rows get a supplier. Work process rows take the
                    ' supplier and external product from tdWorkProcessExternalProduction, and fall
                    ' back to that product's MainSupplier when no supplier is set. Other rows use
                    ' the MainSupplier of the referenced product. Any missing value becomes the
                    ' default 0.
                    If gbIsExternalProduction(oClientInfo, rs.Fields("ExternalProduction").lValue) Or _
                            rs.Fields("AskExternal").bValue Then
                        If rs.Fields("ComponentPosTypeID").lValue = wfEnumComponentPosTypes.wfComponentPosWorkProcess Then
                            '*** check if special supplier for workprocess exists
                            lSupplierID = glGetDBValue(oClientInfo, "SupplierID", "tdWorkProcessExternalProduction", "WorkProcessID=" & rs.Fields("ReferenceKeyID").lValue, 0)
                            lProductID = glGetDBValue(oClientInfo, "ProductID", "tdWorkProcessExternalProduction", "WorkProcessID=" & rs.Fields("ReferenceKeyID").lValue, 0)
                            If lSupplierID = 0 Then
                                lSupplierID = glGetDBValue(oClientInfo, "MainSupplier", "tdProducts", "ProductID=" & lProductID, 0)
                            End If
                            oProductionOrderPos.oMember.Prop("SupplierID") = lSupplierID
                            oProductionOrderPos.oMember.Prop("ExtProductID") = lProductID

                        Else
                            oProductionOrderPos.oMember.Prop("ExtProductID") = 0
                            oProductionOrderPos.oMember.Prop("SupplierID") = glGetDBValue(oClientInfo, "MainSupplier", "tdProducts", "ProductID=" & rs.Fields("ReferenceKeyID").lValue, 0)
                        End If
                    End If

                    ' Components and materials convert the row quantity from ComponentPosUnit into
                    ' the product's base unit, while other types use the stored quantity. The
                    ' result is the per-unit factor for sub-orders, recursion, states and costs.
                    If rs.Fields("ComponentPosTypeID").lValue = wfEnumComponentPosTypes.wfComponentPosComponent Or _
                            rs.Fields("ComponentPosTypeID").lValue = wfEnumComponentPosTypes.wfComponentPosMaterial Then
                        'get component basequantity
                        Call Base.ProductUnits.ProductUnit.gbConvertToBaseUnit(oClientInfo, _
                                                               rs.Fields("Quantity").cValue, _
                                                               rs.Fields("ComponentPosUnit").sValue, _
                                                               rs.Fields("ReferenceKeyID").lValue, _
                                                               cUnitQuantity)
                    Else
                        cUnitQuantity = rs.Fields("Quantity").cValue
                    End If

                    oProductionOrderPos.oMember.Prop("ComponentBaseQuantity") = cUnitQuantity

                    ' On success, the new position ID becomes the parent for recursion and the
                    ' target of the state and cost calls. On failure, the error is recorded and
                    ' processing continues with the previous ID value.
                    If oProductionOrderPos.gbSave(oClientInfo, lDestProductionOrderID, lNewParentID, False, False) Then
                        lProductOrderPosID = oProductionOrderPos.lProductionOrderPosID
                    Else
                        '*** log error
                        gbCreateProductionPos = False
                        oClientInfo.oErrors.bAdd(0, "Error creating ProductionOrderPos - ComponentID:" & lSrcComponentID & " - ParentID:" & lNewParentID, "", 1, 0)
                    End If

                    If rs.Fields("ComponentPosTypeID").lValue = wfEnumComponentPosTypes.wfComponentPosComponent Then

                        ' Resolves the referenced product, variant and version to a tdComponents
                        ' ComponentID, which is what glCreateProductionOrder receives; the value
                        ' is 0 when nothing matches.
                        lVariantID = glGetDBValue(oClientInfo, "ComponentID", "tdComponents", "ProductID=" & rs.Fields("ReferenceKeyID").lValue & " AND VariantID=" & rs.Fields("ReferenceKeyVariantID").lValue & " AND VersionID=" & rs.Fields("ReferenceKeyVersionID").lValue, 0)

                        ' The proposal row for this component position decides whether a sub
                        ' production order is created at all.
                        rsProposal = ProductionProposals.Functions.grsGetProposal(oClientInfo, lProductionProposalID, rs.Fields("ComponentPosID").lValue)

                        If rsProposal.Fields("CreateProductionOrder").bValue Then
                            ' Both branches create the sub-order for cUnitQuantity * cQuantity
                            ' (for example 2 * 10 = 20) under the destination order. A fixed
                            ' reference omits the component position and source component
                            ' arguments that the other branch passes.
                            If rs.Fields("ReferenceIsFixed").bValue Then
                                'select supreproductionorder 
                                oProductionOrderPos.oMember.Prop("ReferenceProductionOrderID") = glCreateProductionOrder(oClientInfo, lProductionProposalID, lVariantID, cUnitQuantity * cQuantity, lDestProductionOrderID, , bSetNoStates, , , , bIsDateSimulation)

                            Else
                                oProductionOrderPos.oMember.Prop("ReferenceProductionOrderID") = glCreateProductionOrder(oClientInfo, lProductionProposalID, lVariantID, cUnitQuantity * cQuantity, lDestProductionOrderID, , bSetNoStates, rs.Fields("ComponentPosID").lValue, lSrcComponentID, , bIsDateSimulation)
                            End If
                        End If

                        ' Saved a second time so that the ReferenceProductionOrderID set above is
                        ' stored; this runs even when no sub-order was created.
                        If Not oProductionOrderPos.gbSave(oClientInfo, lDestProductionOrderID, lNewParentID, False, False) Then
                            'log error
                            gbCreateProductionPos = False
                            oClientInfo.oErrors.bAdd(0, "Error creating Sub ProductionOrderID", "", 1, 0)
                        End If
                    Else
                        ' Non-component rows recurse with this row as source parent and the new
                        ' position as parent, so their children are copied beneath them. Component
                        ' rows do not recurse here. lContinueAtParentPosID is not forwarded, so
                        ' deeper calls select by the ComponentPosID given.
                        If Not gbCreateProductionPos(oClientInfo, lSrcComponentID, lDestProductionOrderID, lDestPosID, cQuantity * cUnitQuantity, lProductionProposalID, rs.Fields("ComponentPosID").lValue, lProductOrderPosID, bSetNoStates, , lParentStateID, bIsDateSimulation) Then gbCreateProductionPos = False
                    End If

                    '*** Set State Start to Position
                    lStateID = glGetProductionStateID(oClientInfo, False, rs.Fields("ComponentPosTypeID").lValue, wfEnumProductionStateTypes.wfStart)
                    ' The start state is applied only when states are wanted. It records quantity
                    ' cQuantity * cUnitQuantity in history lProductOrderID under lParentStateID.
                    If Not bSetNoStates Then

                        Call glSetProductionOrderPosState(oClientInfo, lDestProductionOrderID, lProductOrderPosID, lStateID, cQuantity * cUnitQuantity, 0, , lProductOrderID, lParentStateID)

                        '*** Set Plan State for Plan CalculationCosts
                        lPlanStateID = glGetProductionStateID(oClientInfo, False, rs.Fields("ComponentPosTypeID").lValue, wfEnumProductionStateTypes.wfPlanCostState)

                        ' Plan costs are created only when the position type's plan cost state is
                        ' its start state; a failure returns False at once and skips the remaining
                        ' rows.
                        If lPlanStateID = lStateID Then
                            'create Plan Costs
                            If Not FunctionsCosts.gbSetPlanCostOrderPos(oClientInfo, lDestProductionOrderID, lProductOrderPosID, cQuantity * cUnitQuantity, False, False) Then
                                '*** error
                                gbCreateProductionPos = False
                                Exit Function
                            End If

                        End If
                    End If

                    rs.MoveNext()
                End While
                rs.Close()

            Catch ex As Exception
                gbCreateProductionPos = False
                oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gbCreateProductionPos:" & ex.Message)
            End Try

        End Function
#End Region

#Region "gsGetComparedProductionOrders"

        ''' <summary>
        ''' Returns the IDs from alCompareProductionOrderIDs whose signature equals that of
        ''' lSourceProductionOrderID, each followed by ";", with the source ID appended last. For
        ''' source 5 and candidates 5, 7 and 9 where only 7 matches, the result is "7;5". The source
        ''' is skipped in the list, a repeated candidate appears once per occurrence, and an
        ''' exception yields an empty string. The three flags decide whether cost types, time types
        ''' and resources count toward the signature.
        ''' </summary>
        Public Shared Function gsGetComparedProductionOrderIDs(ByVal oClientInfo As ClientInfo, ByVal lSourceProductionOrderID As Int32, ByVal alCompareProductionOrderIDs() As Int32, ByVal bCheckCostTypes As Boolean, ByVal bCheckTimeTypes As Boolean, ByVal bCheckResources As Boolean) As String
            Dim lProductionOrderID As Int32

            Dim bMatching As Boolean
            Dim sProductionORderString As String
            Dim sProductionORderStringCompare As String
            Dim sReturn As String
            Try
                sProductionORderString = ""
                sProductionORderStringCompare = ""
                sReturn = ""
                bMatching = False
                Dim sinfo As String = ""
                ' The source signature is built once and compared as a plain string against each
                ' candidate's signature.
                sProductionORderString = sCheckProductionOrderString(oClientInfo, lSourceProductionOrderID, 0, bCheckCostTypes, bCheckTimeTypes, bCheckResources)

                For Each lProductionOrderID In alCompareProductionOrderIDs
                    If lProductionOrderID <> lSourceProductionOrderID Then
                        bMatching = False
                        sProductionORderStringCompare = sCheckProductionOrderString(oClientInfo, lProductionOrderID, 0, bCheckCostTypes, bCheckTimeTypes, bCheckResources)
                        If sProductionORderString = sProductionORderStringCompare Then
                            sReturn = sReturn & lProductionOrderID & ";"
                        End If
                    End If
                Next
                sReturn = sReturn & lSourceProductionOrderID

                gsGetComparedProductionOrderIDs = sReturn
            Catch ex As Exception
                gsGetComparedProductionOrderIDs = ""
            End Try
        End Function

        ''' <summary>
        ''' Follows the RefTemplateID chain of a work process until a row has none (0) and returns
        ''' that last ID, so work processes derived from one template compare equal. Example: 12
        ''' refers to 8 and 8 has 0, so the result is 8.
        ''' </summary>
        Private Shared Function glGetWorkprocessRefTemplateID(ByVal oClientInfo As ClientInfo, ByVal lWorkProcessID As Int32) As Int32
            Dim lRefTemplateID As Int32 = glGetDBValue(oClientInfo, "RefTemplateID", "tdWorkProcesses", "WorkProcessID=" & lWorkProcessID, 0)
            If lRefTemplateID = 0 Then Return lWorkProcessID
            Return glGetWorkprocessRefTemplateID(oClientInfo, lRefTemplateID)
        End Function
#End Region


#End Region

#Region "Friend Functions"
#Region "gbGetSubPOs"
        ''' <summary>
        ''' Collects the ReferenceProductionOrderID of every type 1 position of the order, and of
        ''' their sub-orders in turn, into oFast as ",12,15,". A new FastString starts with a comma,
        ''' so every ID is enclosed by commas and can be found by searching ",ID,". An ID already
        ''' present is not appended again, but its sub-orders are still walked. Always returns True.
        ''' </summary>
        Public Shared Function gbGetSubPOs(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Int32, ByRef oFast As FastString) As Boolean
            Dim lSubProductionOrderID As Int32
            Dim rs As Recordset

            If oFast Is Nothing Then
                oFast = New FastString
                oFast.bAppend(",")
            End If

            rs = grsGetDBRecordset(oClientInfo, "ReferenceProductionOrderID", "tdProductionOrderPositions", "ProductionOrderID=" & lProductionOrderID & " AND ComponentPosTypeID=1")
            While Not rs.EOF
                lSubProductionOrderID = rs.Item("ReferenceProductionOrderID").lValue

                '*** Eliminate Circular Reference in Documentation
                If StringFunctions.InStr(0, oFast.sString, "," & lSubProductionOrderID & ",", True) < 0 Then
                    oFast.bAppend(lSubProductionOrderID & ",")
                End If
                Call gbGetSubPOs(oClientInfo, lSubProductionOrderID, oFast)
                rs.MoveNext()
            End While

            gbGetSubPOs = True
        End Function
#End Region

        ''' <summary>
        ''' Builds a signature of the positions under lParentID with a depth-first walk in PosIndex
        ''' order. Each row adds its fields followed by the signature of its own children, so equal
        ''' strings mean equal structure, order and base quantities. Type 1 rows first include the
        ''' full signature of the referenced sub-order, if any. Type 4 rows add nothing themselves,
        ''' but their children are still walked. An exception is logged and yields an empty string.
        ''' </summary>
        Private Shared Function sCheckProductionOrderString(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Int32, ByVal lParentID As Int32, ByVal bCheckCostTypes As Boolean, ByVal bCheckTimeTypes As Boolean, ByVal bCheckResources As Boolean) As String

            Dim sReturn As New FastString

            Dim rsPOPos As Recordset
            Dim rs As Recordset
            Try


                '****Get ProductionSOrderPos
                rsPOPos = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositions", _
                             "ProductionOrderID=" & lProductionOrderID & " AND ParentID=" & lParentID, , "PosIndex")

                While Not rsPOPos.EOF

                    Select Case rsPOPos.Fields("ComponentPosTypeID").lValue
                        Case 1
                            If Not rsPOPos.Fields("ReferenceProductionOrderID").lValue = 0 Then
                                sReturn.bAppend(sCheckProductionOrderString(oClientInfo, rsPOPos.Fields("ReferenceProductionOrderID").lValue, 0, bCheckCostTypes, bCheckTimeTypes, bCheckResources))
                            End If
                            sReturn.bAppend(rsPOPos.Fields("ReferenceKeyID").sValue)
                            sReturn.bAppend(";")
                            sReturn.bAppend(rsPOPos.Fields("ReferenceKeyVariantID").sValue)
                            sReturn.bAppend(";")
                            sReturn.bAppend(rsPOPos.Fields("ComponentBaseQuantity").sValue)
                            sReturn.bAppend(";")
                            sReturn.bAppend(rsPOPos.Fields("ComponentPosTypeID").sValue)
                            sReturn.bAppend(";")
                        Case 2
                            sReturn.bAppend(rsPOPos.Fields("ReferenceKeyID").sValue)
                            sReturn.bAppend(";")
                            sReturn.bAppend(rsPOPos.Fields("ReferenceKeyVariantID").sValue)
                            sReturn.bAppend(";")
                            sReturn.bAppend(rsPOPos.Fields("ComponentBaseQuantity").sValue)
                            sReturn.bAppend(";")
                            sReturn.bAppend(rsPOPos.Fields("ComponentPosTypeID").sValue)
                            sReturn.bAppend(";")

                        Case 4

                        Case 3
                            ' Type 3 rows use the root template of the work process instead of its
                            ' own ID, so copies of one template match. Cost and time rows are
                            ' appended in the order the database returns them, with resources only
                            ' when bCheckResources is set.
                            sReturn.bAppend(glGetWorkprocessRefTemplateID(oClientInfo, rsPOPos.Fields("ReferenceKeyID").lValue).ToString)
                            sReturn.bAppend(";")
                            sReturn.bAppend(rsPOPos.Fields("ReferenceKeyVariantID").sValue)
                            sReturn.bAppend(";")
                            sReturn.bAppend(rsPOPos.Fields("ComponentBaseQuantity").sValue)
                            sReturn.bAppend(";")
                            sReturn.bAppend(rsPOPos.Fields("ComponentPosTypeID").sValue)
                            sReturn.bAppend(";")

                            If bCheckCostTypes Then
                                rs = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositionCosts", _
                                                    "ProductionOrderPosID=" & rsPOPos.Fields("ProductionOrderPosID").lValue)

                                While Not rs.EOF
                                    sReturn.bAppend(rs.Fields("CostTypeID").sValue)
                                    sReturn.bAppend(";")
                                    If bCheckResources Then
                                        sReturn.bAppend(rs.Fields("ResourceID").sValue)
                                        sReturn.bAppend(";")
                                    End If
                                    rs.MoveNext()
                                End While
                            End If
                            If bCheckTimeTypes Then
                                rs = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositionTimes", _
                                                        "ProductionOrderPosID=" & rsPOPos.Fields("ProductionOrderPosID").lValue)

                                While Not rs.EOF
                                    sReturn.bAppend(rs.Fields("TimeTypeID").sValue)
                                    sReturn.bAppend(";")
                                    If bCheckResources Then
                                        sReturn.bAppend(rs.Fields("ResourceID").sValue)
                                        sReturn.bAppend(";")
                                        sReturn.bAppend(rs.Fields("ResourceGroupID").sValue)
                                        sReturn.bAppend(";")
                                    End If
                                    rs.MoveNext()
                                End While
                            End If

                    End Select

                    ' The child positions of every row type are appended after the row itself,
                    ' using the same flags.
                    sReturn.bAppend(sCheckProductionOrderString(oClientInfo, lProductionOrderID, rsPOPos.Fields("ProductionOrderPosID").lValue, bCheckCostTypes, bCheckTimeTypes, bCheckResources))
                    rsPOPos.MoveNext()
                End While
                rsPOPos.Close()

                sCheckProductionOrderString = sReturn.sString
            Catch ex As Exception
                oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.sCheckProductionOrderString:" & ex.Message)
                sCheckProductionOrderString = ""
            End Try
        End Function


#Region "gbCreateProductionOrderPositionCosts"
        ''' <summary>
        ''' Creates ProductionOrderPositionCost rows for one production order position in two
        ''' passes: first the work process costs, then the resource costs of the referenced work
        ''' process. With a nonzero lComponentPosID the cost definitions are joined to that
        ''' component position; otherwise they come from the production order position, whose
        ''' ComponentBaseQuantity is read as Quantity. Returns False on the first failed save,
        ''' skipping any remaining rows, and True after both passes.
        ''' </summary>
        Public Shared Function gbCreateProductionOrderPositionCosts(ByVal oClientInfo As ClientInfo, ByVal lComponentPosID As Int32, ByVal lProductionOrderPosID As Int32, ByVal cQuantity As Decimal) As Boolean
            Dim rs As Recordset
            Dim oProductionOrderPositionCost As ProductionOrderPositionCost
            If Not (lComponentPosID = 0) Then
                rs = grsGetDBRecordset(oClientInfo, "*", "tdComponentPos cp " & _
                            " INNER JOIN tdWorkprocessCosts wp ON cp.ReferenceKeyID=wp.WorkprocessID " & _
                            " INNER JOIN tdCostTypes ct ON wp.CostTypeID=ct.CostTypeID", "cp.ComponentPosID=" & lComponentPosID)
            Else
                rs = grsGetDBRecordset(oClientInfo, "pop.ComponentBaseQuantity as Quantity,ct.*,wp.*", "tdProductionOrderPositions pop " & _
                            " INNER JOIN tdWorkprocessCosts wp ON pop.ReferenceKeyID=wp.WorkprocessID " & _
                            " INNER JOIN tdCostTypes ct ON wp.CostTypeID=ct.CostTypeID", "pop.ProductionOrderPosID=" & lProductionOrderPosID)
            End If


            While Not rs.EOF
                oProductionOrderPositionCost = New ProductionOrderPositionCost
                oProductionOrderPositionCost.gbNew(oClientInfo)
                oProductionOrderPositionCost.oMember.Prop("CostValue") = 0
                ' The cost flags are applied in this order, and a later one overwrites an earlier
                ' one. With cQuantity 10, Quantity 3 and CostValue 2, fixed-all gives 2,
                ' fixed-per-process gives 20 and cost-per-unit gives 60. A row with both
                ' per-process and per-unit set keeps 60, and with no flag set the value stays 0.
                If rs.Fields("IsFixedAll").bValue Then
                    oProductionOrderPositionCost.oMember.Prop("CostValue") = rs.Fields("CostValue").cValue
                End If
                If rs.Fields("IsFixedPerProcess").bValue Then
                    oProductionOrderPositionCost.oMember.Prop("CostValue") = cQuantity * rs.Fields("CostValue").cValue
                End If
                If rs.Fields("IsCostPerUnit").bValue Then
                    oProductionOrderPositionCost.oMember.Prop("CostValue") = cQuantity * rs.Fields("Quantity").cValue * rs.Fields("CostValue").cValue
                End If
                If rs.Fields("IsCalculated").bValue Then
                    ' The formula receives the order quantity and the total base quantity
                    ' cQuantity * Quantity, and the formula text is also kept on the cost row.
                    oProductionOrderPositionCost.oMember.Prop("CostValue") = gcCalculateFormula(oClientInfo, rs.Fields("CostCalculation").sValue, cQuantity, cQuantity * rs.Fields("Quantity").cValue)
                    oProductionOrderPositionCost.oMember.Prop("CostCalculation") = rs.Fields("CostCalculation").sValue
                End If

                oProductionOrderPositionCost.oMember.Prop("CostTypeID") = rs.Fields("CostTypeID").lValue
                ' Work process costs are marked as non-resource costs with no resource.
                oProductionOrderPositionCost.oMember.Prop("IsResourceCost") = 0
                oProductionOrderPositionCost.oMember.Prop("ResourceID") = 0
                oProductionOrderPositionCost.oMember.Prop("WorkProcessCostID") = rs.Fields("WorkProcessCostID").lValue

                If Not oProductionOrderPositionCost.gbSave(oClientInfo, lProductionOrderPosID) Then
                    gbCreateProductionOrderPositionCosts = False
                    oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gbCreateProductionOrderPositionCosts :PosID=" & lProductionOrderPosID)
                    Exit Function
                End If
                rs.MoveNext()
            End While
            rs.Close()

            If Not (lComponentPosID = 0) Then
                ' In the component branch of the resource cost query, tdResources is left-joined,
                ' so costs without a matching resource row are kept.
                rs = grsGetDBRecordset(oClientInfo, "*", "tdComponentPos cp " & _
                            " INNER JOIN tdWorkprocessResourceCosts wp ON cp.ReferenceKeyID=wp.WorkprocessID " & _
                            " LEFT JOIN tdResources r ON r.ResourceID=wp.ResourceID " & _
                            " INNER JOIN tdCostTypes ct ON wp.CostTypeID=ct.CostTypeID", "cp.ComponentPosID=" & lComponentPosID)
            Else
                rs = grsGetDBRecordset(oClientInfo, "pop.ComponentBaseQuantity as Quantity,ct.*,wp.*", "tdProductionOrderPositions pop " & _
                             " INNER JOIN tdWorkprocessResourceCosts wp ON pop.ReferenceKeyID=wp.WorkprocessID " & _
                             " INNER JOIN tdCostTypes ct ON wp.CostTypeID=ct.CostTypeID", "pop.ProductionOrderPosID=" & lProductionOrderPosID)
            End If

            While Not rs.EOF
                oProductionOrderPositionCost = New ProductionOrderPositionCost
                oProductionOrderPositionCost.gbNew(oClientInfo)
                oProductionOrderPositionCost.oMember.Prop("CostValue") = 0
                If rs.Fields("IsFixedAll").bValue Then
                    oProductionOrderPositionCost.oMember.Prop("CostValue") = rs.Fields("CostValue").cValue
                End If
                If rs.Fields("IsFixedPerProcess").bValue Then
                    oProductionOrderPositionCost.oMember.Prop("CostValue") = cQuantity * rs.Fields("CostValue").cValue
                End If
                If rs.Fields("IsCostPerUnit").bValue Then
                    oProductionOrderPositionCost.oMember.Prop("CostValue") = cQuantity * rs.Fields("Quantity").cValue * rs.Fields("CostValue").cValue

                End If
                If rs.Fields("IsCalculated").bValue Then
                    oProductionOrderPositionCost.oMember.Prop("CostCalculation") = rs.Fields("CostCalculation").sValue
                    oProductionOrderPositionCost.oMember.Prop("CostValue") = gcCalculateFormula(oClientInfo, rs.Fields("CostCalculation").sValue, cQuantity, cQuantity * rs.Fields("Quantity").cValue)
                End If

                oProductionOrderPositionCost.oMember.Prop("CostTypeID") = rs.Fields("CostTypeID").lValue
                ' -1 is the Visual Basic integer value of True and marks a resource cost; here
                ' WorkProcessCostID holds the resource cost definition ID.
                oProductionOrderPositionCost.oMember.Prop("IsResourceCost") = -1
                oProductionOrderPositionCost.oMember.Prop("ResourceID") = rs.Fields("ResourceID").lValue
                oProductionOrderPositionCost.oMember.Prop("WorkProcessCostID") = rs.Fields("WorkProcessResourceCostID").lValue

                If Not oProductionOrderPositionCost.gbSave(oClientInfo, lProductionOrderPosID) Then
                    gbCreateProductionOrderPositionCosts = False
                    oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gbCreateProductionOrderPositionCosts:PosID=" & lProductionOrderPosID)
                    Exit Function
                End If
                rs.MoveNext()
            End While
            rs.Close()
            gbCreateProductionOrderPositionCosts = True

        End Function
#End Region

#End Region

End Class
