' Turns the external-production parts of a production order into purchase orders and keeps linked
' sub production orders in step with their quantities. gbCreateExternalProductionPurchaseOrders
' walks the flat member list of an order. An external work step opens a purchase order, and the
' external component positions that follow it at a matching level are added to that order.
' Positions flagged AskExternal get a new linked sub production order, or have an existing one
' reset through gbSetProductionOrderStateInitQuantity. That method rewrites the next-state
' quantities of an order and its positions inside a transaction, recursing into referenced sub
' orders with multiplied quantities. The two check methods scan the same member list and report
' whether external positions exist or still need data.
Imports dorrador.Sys
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Tools
Imports dorrador.Sys.Tools.TypeFunctions.TypeConvert
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.BusinessTasks.Base.ProductUnits.Functions
Imports dorrador.BusinessTasks.Base.ProductUnits.ProductUnit
Imports dorrador.BusinessTasks.Manufacturing.Components.Functions
Imports System.Math
Imports dorrador.BusinessTasks.Base.Products

Imports dorrador.BusinessTasks.Base.Products.Functions
Imports dorrador.BusinessTasks.Manufacturing.Components
Imports dorrador.BusinessTasks.Manufacturing.ProductionTools
Imports dorrador.BusinessTasks.Manufacturing.ProductionProposals
Imports dorrador.BusinessTasks.Manufacturing.ProductionOrders.ProductionOrderConst
Imports dorrador.BusinessTasks.Sales.Orders
Imports dorrador.BusinessTasks.Purchase.Orders
Imports dorrador.BusinessTasks.Purchase.Orders.PublicEnums
Imports dorrador.BusinessTasks.Sales.Orders.PublicEnums
Imports dorrador.BusinessTasks.Stock.StockReservation

Imports dorrador.BusinessTasks.Themes

'************************************************************************************************
'*** 
'*** C l a s s   V a r i a b l e s  &  C o n s t a n t s    P u b l i c   F u n c t i o n s  
'***
'************************************************************************************************

Partial Public Class Functions

#Region "Public Functions"

    ''' <summary>
    ''' Sets the quantity of the order's next state, and of each position's next state, from
    ''' cQuantity, recursing into referenced sub orders, all inside a transaction begun here. It
    ''' returns True after commit. It returns False after rollback when an exception occurs or a
    ''' recursive call fails. With cQuantity of zero or less nothing is written, but the transaction
    ''' is still begun and committed and True is returned.
    ''' </summary>
    Public Shared Function gbSetProductionOrderStateInitQuantity(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Int32, ByVal cQuantity As Decimal, ByVal bRecalcTimeCosts As Boolean) As Boolean
        Dim lSubOrderID As Int32
        Try
            oClientInfo.oDataConn.gbBeginTrans(oClientInfo)
            ' The state is looked up with a position argument of 0. The position loop below asks
            ' again for each position's own next state.
            Dim lProdStateID As Int32 = glGetProductionOrderNextStateID(oClientInfo, lProductionOrderID, 0, 0, False)

            If cQuantity > 0 Then
                'Init Prodordstatescreation
                Dim rs As Sys.Data.Recordset = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderStates",
                                                                                                "ProductionOrderID=" & lProductionOrderID & " AND StateID=" & lProdStateID, "", "", wfEnumDataSources.wfDataSourceData)
                Do While Not rs.EOF
                    glDBUpdate(oClientInfo, "tdProductionOrderStates",
                                    "Quantity=" & Str(cQuantity), "ProductionOrderStateID=" & rs.Fields("ProductionOrderStateID").lValue)
                    rs.MoveNext()
                Loop
                'Init positions

                Dim colMembers As Sys.Tools.Collection = gcolGetPlainProductionOrderMembers(oClientInfo, lProductionOrderID, 1, 0, False, False)
                For Each oMember As DynamicObject In colMembers
                    ' A position that points to a sub order pushes the scaled quantity into that
                    ' order first. The recursive call begins its own transaction on the same
                    ' connection. If it returns False, this level rolls back and returns False.
                    If oMember.lProp("ReferenceProductionOrderID") <> 0 Then
                        If Not gbSetProductionOrderStateInitQuantity(oClientInfo, oMember.lProp("ReferenceProductionOrderID"), cQuantity * oMember.cProp("CalcBaseQuantity"), bRecalcTimeCosts) Then
                            gbSetProductionOrderStateInitQuantity = False
                            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)
                            Exit Function
                        End If
                    End If
                    ' Each position gets its own next state ID, which selects the position state
                    ' rows to rewrite.
                    lProdStateID = glGetProductionOrderNextStateID(oClientInfo, lSubOrderID, oMember.lProp("ProductionOrderPosID"), 0, False)
                    Dim rsP As Sys.Data.Recordset = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositionStates",
                                                                                            "ProductionOrderPosID=" & oMember.lProp("ProductionOrderPosID") & " AND StateID=" & lProdStateID, "", "", wfEnumDataSources.wfDataSourceData)
                    ' lCnt keeps only the first matching row. That row receives the scaled
                    ' quantity and every further row for the same position and state is deleted,
                    ' so at most one row remains. If no row matches, nothing is inserted.
                    Dim lCnt As Int32 = 1
                    Do While Not rsP.EOF
                        If lCnt = 1 Then
                            glDBUpdate(oClientInfo, "tdProductionOrderPositionStates",
                                            "Quantity=" & Str(cQuantity * oMember.cProp("CalcBaseQuantity")), "ProductionOrderPositionStateID=" & rsP.Fields("ProductionOrderPositionStateID").lValue)
                            lCnt = 2
                        Else
                            glDBDelete(oClientInfo, "tdProductionOrderPositionStates",
                                            "ProductionOrderPositionStateID=" & rsP.Fields("ProductionOrderPositionStateID").lValue)
                        End If
                        rsP.MoveNext()
                    Loop
                    ' Times and costs are rebuilt for the new quantity from the position's
                    ' ComponentPosID. Rows whose WorkProcessTimeID or WorkProcessCostID is -1 are
                    ' excluded by the delete filters and so survive the rebuild.
                    If bRecalcTimeCosts Then
                        glDBDelete(oClientInfo, "tdProductionOrderPositionTimes", "ProductionOrderPosID=" & oMember.lProp("ProductionOrderPosID") & " AND WorkProcessTimeID<>-1")
                        gbCreateProductionOrderPositionTimes(oClientInfo, oMember.lProp("ComponentPosID"), oMember.lProp("ProductionOrderPosID"), cQuantity * oMember.cProp("CalcBaseQuantity"))
                        glDBDelete(oClientInfo, "tdProductionOrderPositionCosts", "ProductionOrderPosID=" & oMember.lProp("ProductionOrderPosID") & " AND WorkProcessCostID<>-1")
                        gbCreateProductionOrderPositionCosts(oClientInfo, oMember.lProp("ComponentPosID"), oMember.lProp("ProductionOrderPosID"), cQuantity * oMember.cProp("CalcBaseQuantity"))
                    End If
                Next
            End If
            ' The commit is reached only when every recursive call and every write succeeded
            ' without an exception.
            oClientInfo.oDataConn.gbCommitTrans(oClientInfo)
            Return True
        Catch ex As Exception
            gbSetProductionOrderStateInitQuantity = False
            ' The rollback undoes this call's writes. The log line records the order, lSubOrderID
            ' and the quantity before the function ends with False.
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo)

            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gbSetProductionOrderStateInitQuantity:ProductionOrderID=" & lProductionOrderID & " SubOrderID:" & lSubOrderID & " Quantity:" & cQuantity & " - " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Creates purchase orders for the external-production members of an order. An
    ''' lProductionOrderPosID of 0 handles every member; any other value handles only that position.
    ''' It opens no transaction, so orders saved before an early Exit Function stay saved, and those
    ''' exits return False. Finishing the loop returns True, as does an empty member result.
    ''' </summary>
    Public Shared Function gbCreateExternalProductionPurchaseOrders(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Int32, lProductionOrderPosID As Int32, ByVal cQuantity As Decimal) As Boolean
        Try
            ' Members are fetched for cQuantity. CalcBaseQuantity is therefore used directly as
            ' the purchase quantity below, without the multiplication done in
            ' gbSetProductionOrderStateInitQuantity.
            Dim colMembers As Sys.Tools.Collection = gcolGetPlainProductionOrderMembers(oClientInfo, lProductionOrderID, cQuantity, 0, False, False)
            If Not colMembers Is Nothing Then
                Dim oMember As DynamicObject
                Dim lNewSubProdOrdID As Int32
                Dim lComponentID As Int32
                Dim oPurchaseOrder As PurchaseOrder = Nothing
                Dim oPurchaseOrderPos As PurchaseOrderPos = Nothing
                Dim lSupplierID As Int32
                ' bCreateNew stays False until the first external work step has opened an order.
                Dim bCreateNew As Boolean
                Dim sText As String = ""
                ' sOldLevel holds the level of the last external work step with "&nbsp;" removed.
                ' It is the prefix that later component positions must match to join that step's
                ' order.
                Dim sOldLevel As String = ""
                For Each oMember In colMembers
                    ' And and Or do not short-circuit in VB, but both operands are plain
                    ' comparisons, so the filter is simply "all members" or "the one matching
                    ' position".
                    If (lProductionOrderPosID <> 0 And oMember.lProp("ProductionOrderPosID") = lProductionOrderPosID) Or lProductionOrderPosID = 0 Then
                        Select Case oMember.lProp("ComponentPosTypeID")
                            Case Components.PublicEnums.wfEnumComponentPosTypes.wfComponentPosComponent
                                If gbIsExternalProduction(oClientInfo, oMember.lProp("ExternalProduction")) Then
                                    ' This guard gives the Length calls in the comparison below a
                                    ' string to work on when the stored level is Nothing.
                                    If sOldLevel Is Nothing Then
                                        sOldLevel = "&nbsp;"
                                    End If
                                    ' A new purchase order is started when none is open, when
                                    ' no external work step has opened one yet (bCreateNew
                                    ' stays False until then, so each external method position
                                    ' before that gets its own order), or when this position's
                                    ' level does not start with the stored level. Levels are
                                    ' compared with "&nbsp;" removed, over the shorter length.
                                    ' For example, a stored "11" and a member level
                                    ' "&nbsp;&nbsp;112" give "112", whose first two characters
                                    ' are "11", so the position joins the open order.
                                    If oPurchaseOrder Is Nothing Or Not bCreateNew Or sOldLevel <> Left(Replace(oMember.sProp("Level", ""), "&nbsp;", "", True), Min(sOldLevel.Length, Replace(oMember.sProp("Level", ""), "&nbsp;", "", True).Length)) Then
                                        ' Before a new order replaces the open one, the open order
                                        ' is saved. If the first save, with True, returns 0,
                                        ' PPSExternalMessageCode is set to 1 on the client and the
                                        ' order is saved again with False. The same pattern is
                                        ' used after an external work step and after the loop.
                                        If Not oPurchaseOrder Is Nothing Then
                                            If glSavePurchaseOrder(oClientInfo, oPurchaseOrder, True) = 0 Then
                                                gbSetClientValue(oClientInfo, "PPSExternalMessageCode", 1)
                                                glSavePurchaseOrder(oClientInfo, oPurchaseOrder, False)
                                            End If
                                        End If
                                        sText = ""
                                        oPurchaseOrder = New PurchaseOrder
                                        oPurchaseOrder.gbNew(oClientInfo)
                                        oPurchaseOrder.gbInitOrderType(oClientInfo, 2)
                                        ' The supplier is the MainSupplier of the referenced
                                        ' product. When it is 0 the event is logged and the
                                        ' function returns False, and the new order, which has no
                                        ' positions yet, is never saved.
                                        lSupplierID = glGetDBValue(oClientInfo, "MainSupplier", "tdProducts", "ProductID=" & oMember.lProp("ReferenceKeyID"), 0, wfEnumDataSources.wfDataSourceData)
                                        If lSupplierID <> 0 Then
                                            gbSetSupplier(oClientInfo, oPurchaseOrder, lSupplierID)
                                        Else
                                            oClientInfo.LogSysEvent("wfProductionOrders.Functions.gbCreateExternalProductionPurchaseOrders:MainSupplierID=0 at ProductionOrderPosID=" & oMember.lProp("ProductionOrderPosID"))
                                            Exit Function
                                        End If
                                    End If
                                    oPurchaseOrderPos = New PurchaseOrderPos
                                    oPurchaseOrderPos.gbNew(oClientInfo, wfEnumPurchasePosTypes.wfPurchasePosTypeArticle)
                                    gbSetProduct(oClientInfo, oPurchaseOrder, oPurchaseOrderPos, oMember.lProp("ReferenceKeyID"), True)
                                    Dim cQty As Decimal
                                    ' CalcBaseQuantity is converted into the unit the new position
                                    ' took from its product, using the base unit. The result is
                                    ' returned in cQty.
                                    gbConvertToTargetUnit(oClientInfo, oMember.cProp("CalcBaseQuantity"), oPurchaseOrderPos.oMember.sProp("unit"), oMember.lProp("ReferenceKeyID"), cQty, oPurchaseOrderPos.oMember.sProp("baseunit"))
                                    oPurchaseOrderPos.oMember.Prop("Quantity") = cQty
                                    ' The filter names only the position, not a state, so a single
                                    ' ProductionOrderPositionStateID is read for the link.
                                    oPurchaseOrderPos.oMember.Prop("ProductionOrderPosStateID") = glGetDBValue(oClientInfo, "ProductionOrderPositionStateID", "tdProductionOrderPositionStates", "ProductionOrderPosID=" & oMember.lProp("ProductionOrderPosID"), 0, wfEnumDataSources.wfDataSourceData)
                                    oPurchaseOrderPos.oMember.Prop("ExternalProduction") = -1
                                    oPurchaseOrderPos.oMember.Prop("PosNumber") = 1
                                    oPurchaseOrder.Positions.bAdd(oPurchaseOrderPos)
                                Else
                                    ' A component that is not external but is flagged AskExternal
                                    ' is produced through a sub production order instead of being
                                    ' purchased.
                                    If oMember.bProp("AskExternal") Then
                                        If oMember.lProp("ReferenceProductionOrderID") = 0 Then
                                            ' The component is found by the product, version and
                                            ' variant of the member. Its sub order is created for
                                            ' CalcBaseQuantity under the order that owns the
                                            ' position. The new order ID is stored in
                                            ' ReferenceProductionOrderID, so a later run takes the
                                            ' Else branch for the same position.
                                            lComponentID = glGetDBValue(oClientInfo, "ComponentID", "tdComponents", "ProductID=" & oMember.lProp("ReferenceKeyID") & " AND VersionID=" & oMember.lProp("ReferenceKeyVersionID") & " AND VariantID=" & oMember.lProp("ReferenceKeyVariantID"), 0, wfEnumDataSources.wfDataSourceData)
                                            lNewSubProdOrdID = glCreateProductionOrder(oClientInfo, 0, lComponentID, oMember.cProp("CalcBaseQuantity"), glGetDBValue(oClientInfo, "ProductionOrderID", "tdProductionOrderPositions", "ProductionOrderPosID=" & oMember.lProp("ProductionOrderPosID"), 0, wfEnumDataSources.wfDataSourceData), 0, False, 0, 0, 0, False)
                                            glDBUpdate(oClientInfo, "tdProductionOrderPositions", "ReferenceProductionOrderID=" & lNewSubProdOrdID, "ProductionOrderPosID=" & oMember.lProp("ProductionOrderPosID"))
                                        Else
                                            ' An already linked sub order has its state quantities
                                            ' reset, with times and costs recalculated. A failure
                                            ' is turned into an exception so the Catch block logs
                                            ' it and returns False.
                                            If Not gbSetProductionOrderStateInitQuantity(oClientInfo, oMember.lProp("ReferenceProductionOrderID"), oMember.cProp("CalcBaseQuantity"), True) Then
                                                Throw New Exception("see Eventlog entry before : gbCreateExternalProductionPurchaseOrders->gbSetProductionOrderStateInitQuantity")
                                            End If
                                        End If
                                    End If
                                End If
                            Case Components.PublicEnums.wfEnumComponentPosTypes.wfComponentPosWorkProcess
                                ' Every external work step saves any open order and starts a fresh
                                ' one. The following external component positions are added to
                                ' this order while their level starts with this step's level.
                                If gbIsExternalProduction(oClientInfo, oMember.lProp("ExternalProduction")) Then
                                    If Not oPurchaseOrder Is Nothing Then
                                        If glSavePurchaseOrder(oClientInfo, oPurchaseOrder, True) = 0 Then
                                            gbSetClientValue(oClientInfo, "PPSExternalMessageCode", 1)
                                            glSavePurchaseOrder(oClientInfo, oPurchaseOrder, False)
                                        End If
                                    End If
                                    ' The position text combines the translated label
                                    ' "Arbeitsgang:", the work process name, two HTML line breaks
                                    ' and the work process description.
                                    sText = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Arbeitsgang:") & gsGetDBValue(oClientInfo, "Name1", "tdWorkProcesses", "WorkProcessID=" & oMember.lProp("ReferenceKeyID"), "", wfEnumDataSources.wfDataSourceData)
                                    sText &= "<br><br>" & gsGetDBValue(oClientInfo, "DescriptionText", "tdWorkProcesses", "WorkProcessID=" & oMember.lProp("ReferenceKeyID"), "", wfEnumDataSources.wfDataSourceData)
                                    bCreateNew = True
                                    oPurchaseOrder = New PurchaseOrder
                                    oPurchaseOrder.gbNew(oClientInfo)
                                    oPurchaseOrder.gbInitOrderType(oClientInfo, 2)
                                    ' Unlike component orders, the supplier comes from the
                                    ' member's own SupplierID. A value of 0 logs and ends the
                                    ' function with False.
                                    If oMember.lProp("SupplierID") <> 0 Then
                                        gbSetSupplier(oClientInfo, oPurchaseOrder, oMember.lProp("SupplierID"))
                                    Else
                                        oClientInfo.LogSysEvent("wfProductionOrders.Functions.gbCreateExternalProductionPurchaseOrders:SupplierID=0 at ProductionOrderPosID=" & oMember.lProp("ProductionOrderPosID"))
                                        Exit Function
                                    End If

                                    ' The purchased product is the member's ExtProductID. When
                                    ' that is 0, the ProductID configured for the work process in
                                    ' tdWorkprocessExternalProduction is used instead. Only the
                                    ' zero case acts: it logs and returns False.
                                    Dim lExtProdID As Int32 = oMember.lProp("ExtProductID")
                                    If lExtProdID = 0 Then
                                        lExtProdID = glGetDBValue(oClientInfo, "ProductID", "tdWorkprocessExternalProduction", "WorkProcessID=" & oMember.lProp("ReferenceKeyID"), 0, wfEnumDataSources.wfDataSourceData)
                                    End If
                                    If lExtProdID <> 0 Then
                                    Else
                                        oClientInfo.LogSysEvent("wfProductionOrders.Functions.gbCreateExternalProductionPurchaseOrders:WorkproessProductID=0 at ProductionOrderPosID=" & oMember.lProp("ProductionOrderPosID"))
                                        Exit Function
                                    End If
                                    oPurchaseOrderPos = New PurchaseOrderPos
                                    oPurchaseOrderPos.gbNew(oClientInfo, wfEnumPurchasePosTypes.wfPurchasePosTypeArticle)
                                    gbSetProduct(oClientInfo, oPurchaseOrder, oPurchaseOrderPos, lExtProdID, True)
                                    Dim cQty As Decimal
                                    gbConvertToTargetUnit(oClientInfo, oMember.cProp("CalcBaseQuantity"), oPurchaseOrderPos.oMember.sProp("unit"), lExtProdID, cQty, oPurchaseOrderPos.oMember.sProp("baseunit"))
                                    oPurchaseOrderPos.oMember.Prop("Quantity") = cQty
                                    oPurchaseOrderPos.oMember.Prop("ProductionOrderPosStateID") = glGetDBValue(oClientInfo, "ProductionOrderPositionStateID", "tdProductionOrderPositionStates", "ProductionOrderPosID=" & oMember.lProp("ProductionOrderPosID"), 0, wfEnumDataSources.wfDataSourceData)
                                    oPurchaseOrderPos.oMember.Prop("ExternalProduction") = -1
                                    oPurchaseOrderPos.oMember.Prop("PosText") = sText
                                    oPurchaseOrderPos.oMember.Prop("PosNumber") = 1
                                    oPurchaseOrder.Positions.bAdd(oPurchaseOrderPos)
                                    ' The level of this work step, without "&nbsp;", is stored
                                    ' so that later external method positions under it can be
                                    ' added to this order.
                                    sOldLevel = Replace(oMember.sProp("Level", ""), "&nbsp;", "", True)
                                End If
                        End Select
                    End If
                Next
                ' The last open order is saved after the loop with the same retry pattern, because
                ' nothing later would save it.
                If Not oPurchaseOrder Is Nothing Then
                    If glSavePurchaseOrder(oClientInfo, oPurchaseOrder, True) = 0 Then
                        gbSetClientValue(oClientInfo, "PPSExternalMessageCode", 1)
                        glSavePurchaseOrder(oClientInfo, oPurchaseOrder, False)
                    End If
                End If
            End If
            ' This is also reached when the member collection is Nothing, so an order without
            ' members yields True.
            gbCreateExternalProductionPurchaseOrders = True
        Catch ex As Exception
            gbCreateExternalProductionPurchaseOrders = False
            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gbCreateExternalProductionPurchaseOrders:ProductionOrderID=" & lProductionOrderID & " PosID:" & lProductionOrderPosID & " Quantity:" & cQuantity & " - " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Returns True as soon as any member is external production. It returns False when none is,
    ''' when there are no members, or on an exception, which is not logged. Members are fetched with
    ''' the fourth argument True, unlike in the creation routine.
    ''' </summary>
    Public Shared Function gbCheckExternalProductionPositions(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderId As Int32) As Boolean
        Try
            Dim colMembers As Sys.Tools.Collection = gcolGetPlainProductionOrderMembers(oClientInfo, lProductionOrderId, 1, 0, True, False)
            If Not colMembers Is Nothing Then
                For Each oMember As DynamicObject In colMembers
                    If gbIsExternalProduction(oClientInfo, oMember.lProp("ExternalProduction")) Then
                        gbCheckExternalProductionPositions = True
                        Exit Function
                    End If
                Next
            End If
            gbCheckExternalProductionPositions = False
        Catch ex As Exception
            gbCheckExternalProductionPositions = False
        End Try
    End Function
    ''' <summary>
    ''' Runs the full check with the AskExternal test switched on.
    ''' </summary>
    Public Shared Function gbCheckProductionOrderExternalProductionPositions(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderId As Int32) As Boolean
        Return gbCheckProductionOrderExternalProductionPositions(oClientInfo, lProductionOrderId, True)
    End Function
    ''' <summary>
    ''' Returns True when a member needs attention. That is either an external member whose type
    ''' lacks required data, or, when bWithAskCheck is set, any member flagged AskExternal, external
    ''' or not. It returns False otherwise, and also after a logged exception.
    ''' </summary>
    Public Shared Function gbCheckProductionOrderExternalProductionPositions(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderId As Int32, ByVal bWithAskCheck As Boolean) As Boolean
        Try
            Dim bOK As Boolean
            Dim colMembers As Sys.Tools.Collection = gcolGetPlainProductionOrderMembers(oClientInfo, lProductionOrderId, 1, 0, True, False)
            If Not colMembers Is Nothing Then
                For Each oMember As DynamicObject In colMembers
                    If gbIsExternalProduction(oClientInfo, oMember.lProp("ExternalProduction")) Then
                        ' bOK is reset for each external member. A type not listed in the Select
                        ' keeps False and therefore counts as incomplete. For example, an external
                        ' work step with SupplierID 5 and ExtProductID 0 makes the function return
                        ' True.
                        bOK = False
                        Select Case oMember.lProp("ComponentPosTypeID")
                            Case Components.PublicEnums.wfEnumComponentPosTypes.wfComponentPosComponent
                                If oMember.lProp("SupplierID") <> 0 Then
                                    bOK = True
                                End If
                            Case Components.PublicEnums.wfEnumComponentPosTypes.wfComponentPosMaterial
                                If oMember.lProp("SupplierID") <> 0 Then
                                    bOK = True
                                End If
                            Case Components.PublicEnums.wfEnumComponentPosTypes.wfComponentPosText
                                bOK = True
                            Case Components.PublicEnums.wfEnumComponentPosTypes.wfComponentPosWorkProcess
                                ' Both values must be nonzero on the member itself. The
                                ' tdWorkprocessExternalProduction lookup used when creating orders
                                ' is not consulted here.
                                If oMember.lProp("SupplierID") <> 0 And oMember.lProp("ExtProductID") <> 0 Then
                                    bOK = True
                                End If
                        End Select
                        If Not bOK Then
                            gbCheckProductionOrderExternalProductionPositions = True
                            Exit Function
                        End If
                    End If
                    ' The AskExternal test runs for every member after the external test. A member
                    ' flagged AskExternal ends the scan with True even when all external data is
                    ' complete.
                    If bWithAskCheck Then
                        If oMember.bProp("AskExternal") Then
                            gbCheckProductionOrderExternalProductionPositions = True
                            Exit Function
                        End If
                    End If
                Next
            End If
            gbCheckProductionOrderExternalProductionPositions = False
        Catch ex As Exception
            gbCheckProductionOrderExternalProductionPositions = False
            oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gbCheckProductionOrderExternalProductionPositions:ProductionOrderID=" & lProductionOrderId & " - " & ex.Message)
        End Try
    End Function

#End Region


End Class
