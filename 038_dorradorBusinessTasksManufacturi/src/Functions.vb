' Creates production orders, optionally split into lots of a maximum size, and builds their start
' states. gsCreateProductionOrders cuts a quantity into chunks and hands each chunk to the
' glCreateProductionOrder overloads, which all end in the twelve-parameter version. That version
' saves a ProductionOrder, adds scrap to the quantity when the proposal settings ask for it, sets
' the order's start state, builds positions through gbCreateProductionPos and raises an
' after-event. gbCreateProductionOrderStates sets an existing order's start state, then
' gbCreateProductionPosStates walks its position tree recursively, recomputing each position's
' quantity from stored states and descending into referenced orders.
#Region "Imports"
Imports dorrador.BusinessTasks.Manufacturing.Components.PublicEnums
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Main.SysEvents
Imports dorrador.Sys.Tools
#End Region ' Imports

Partial Public Class Functions
	''' <summary>
	''' Returns the IDs of the created orders joined with ";". Example: quantity 250 with max lot
	''' size 100 gives three orders of 100, 100 and 50, so the result looks like "id1;id2;id3".
	''' </summary>
	Public Shared Function gsCreateProductionOrders(ByVal oClientInfo As ClientInfo, ByVal lProductionProposalID As Integer, Optional ByVal lComponentID As Integer = 0, Optional ByVal cQuantity As Decimal = 0D, Optional ByVal cMaxLotSize As Decimal = -1D) As String
		Dim sRetVal As String = ""
		Dim cSubTotalQuantity As Decimal = 0
		' True only when a positive maximum not above the quantity was given. Otherwise the whole
		' quantity goes into one order.
		Dim bUseMaxLotSize As Boolean
		' -1 means no maximum; a maximum larger than the quantity, or of 0 or less, also gives a single order.
		If cMaxLotSize <> -1D Then
			bUseMaxLotSize = True
			If cMaxLotSize > cQuantity OrElse cMaxLotSize <= 0D Then bUseMaxLotSize = False
		Else
			bUseMaxLotSize = False
		End If
		' Each pass adds one order, and cSubTotalQuantity tracks how much has been assigned so
		' far. A quantity of 0 or less skips the loop and returns an empty string.
		Do While cSubTotalQuantity < cQuantity
			If bUseMaxLotSize Then
				' Hole Stück zu je Maxlosgröße
				If cSubTotalQuantity + cMaxLotSize < cQuantity Then
					cSubTotalQuantity += cMaxLotSize
				Else
					' Es ist nicht alles zu gleich großen Teilen aufteilbar. Deshalb entsteht ein Auftrag mit einem kleineren Rest
					cMaxLotSize = cQuantity - cSubTotalQuantity
					cSubTotalQuantity = cQuantity
				End If
			Else
				' Single-order case: the whole quantity goes into one order and the loop ends
				' after this pass.
				cMaxLotSize = cQuantity
				cSubTotalQuantity = cQuantity
			End If
			' The separator is added before every ID except the first. An order whose creation
			' fails contributes its return value of 0 to the list.
			If sRetVal <> "" Then sRetVal += ";"
			' The optional-argument overload is used, so the variant is passed as 0 and later
			' looked up from the proposal or component.
			sRetVal &= glCreateProductionOrder(oClientInfo, lProductionProposalID, lComponentID, cMaxLotSize, 0, 0, False, 0, 0, 0, False)
		Loop
		Return sRetVal
	End Function

	''' <summary>
	''' Forwards with lVariantID = 0, so the main overload reads the variant from the proposal or
	''' the component instead.
	''' </summary>
	Public Shared Function glCreateProductionOrder(ByVal oClientInfo As ClientInfo, ByVal lProductionProposalID As Integer, Optional ByVal lComponentID As Integer = 0, Optional ByVal cQuantity As Decimal = 0, Optional ByVal lMainProductionOrderID As Integer = 0, Optional ByVal lProposalProductionPosID As Integer = 0, Optional ByVal bSetNoStates As Boolean = False, Optional ByVal lContinueAtParentPosID As Integer = 0, Optional ByVal lContinueComponentID As Integer = 0, Optional ByVal lSalesOrderPosID As Integer = 0, Optional ByVal bIsDateSimulation As Boolean = False) As Integer
		Return glCreateProductionOrder(oClientInfo, lProductionProposalID, 0, lComponentID, cQuantity, lMainProductionOrderID, lProposalProductionPosID, bSetNoStates, lContinueAtParentPosID, lContinueComponentID, lSalesOrderPosID, bIsDateSimulation)
	End Function

	''' <summary>
	''' Same as the overload below, with no sales order position (0).
	''' </summary>
	Public Shared Function glCreateProductionOrder(ByVal oClientInfo As ClientInfo, ByVal lProductionProposalID As Integer, ByVal lVariantID As Integer, ByVal lComponentID As Integer, ByVal cQuantity As Decimal, ByVal lMainProductionOrderID As Integer, ByVal lProposalProductionPosID As Integer, ByVal bSetNoStates As Boolean, ByVal lContinueAtParentPosID As Integer, ByVal lContinueComponentID As Integer) As Integer
		Return glCreateProductionOrder(oClientInfo, lProductionProposalID, lVariantID, lComponentID, cQuantity, lMainProductionOrderID, lProposalProductionPosID, bSetNoStates, lContinueAtParentPosID, lContinueComponentID, 0)
	End Function

	''' <summary>
	''' Same as the main overload, with bIsDateSimulation = False.
	''' </summary>
	Public Shared Function glCreateProductionOrder(ByVal oClientInfo As ClientInfo, ByVal lProductionProposalID As Integer, ByVal lVariantID As Integer, ByVal lComponentID As Integer, ByVal cQuantity As Decimal, ByVal lMainProductionOrderID As Integer, ByVal lProposalProductionPosID As Integer, ByVal bSetNoStates As Boolean, ByVal lContinueAtParentPosID As Integer, ByVal lContinueComponentID As Integer, ByVal lSalesOrderPosID As Integer) As Integer
		Return glCreateProductionOrder(oClientInfo, lProductionProposalID, lVariantID, lComponentID, cQuantity, lMainProductionOrderID, lProposalProductionPosID, bSetNoStates, lContinueAtParentPosID, lContinueComponentID, lSalesOrderPosID, False)
	End Function

	''' <summary>
	''' Returns the new ProductionOrderID, or 0 when saving fails or an exception is caught. Both
	''' branches below follow the same steps: fill and save the order, set its start state unless
	''' bSetNoStates is set, create the position tree, then raise the after-event.
	''' </summary>
	Public Shared Function glCreateProductionOrder(ByVal oClientInfo As ClientInfo, ByVal lProductionProposalID As Integer, ByVal lVariantID As Integer, ByVal lComponentID As Integer, ByVal cQuantity As Decimal, ByVal lMainProductionOrderID As Integer, ByVal lProposalProductionPosID As Integer, ByVal bSetNoStates As Boolean, ByVal lContinueAtParentPosID As Integer, ByVal lContinueComponentID As Integer, ByVal lSalesOrderPosID As Integer, ByVal bIsDateSimulation As Boolean) As Integer

		Dim lRetVal As Integer
		Dim sError As String = ""

		Try
			Dim cScrapQuantity As Decimal
			Dim cScrapPercentage As Decimal
			Dim lHistoryID As Integer
			Dim lProductionOrderID As Integer
			Dim lProductionStateID As Integer
			Dim oProductionOrder As ProductionOrder

			'Wenn ein Sachnummernfernungsantrag vorhanden ist
			If lProductionProposalID <> 0 Then

				' Proposal branch. It differs from the branch below by storing the proposal and
				' sales order position, taking scrap settings and variant from this proposal, and
				' passing the proposal ID on to the position creation.
				oProductionOrder = New ProductionOrder()
				oProductionOrder.oMember.Prop("ComponentID") = lComponentID
				oProductionOrder.oMember.Prop("MainProductionOrderID") = lMainProductionOrderID
				' Unit is read from tdComponents, and the read falls back to "" when the component
				' is not found.
				oProductionOrder.oMember.Prop("ComponentUnit") = gsGetDBValue(oClientInfo, "ComponentUnit", "tdComponents", "ComponentID=" & oProductionOrder.oMember.lProp("ComponentID", 0), "", wfEnumDataSources.wfDataSourceData)
				oProductionOrder.oMember.Prop("ProductionProposalID") = lProductionProposalID
				oProductionOrder.oMember.Prop("SalesOrderPosID") = lSalesOrderPosID
				oProductionOrder.oMember.Prop("IsDateSimulation") = bIsDateSimulation

				' Scrap settings are copied from the component row onto the order. When no row
				' matches, these properties stay unset.
				Dim rsComponent As Recordset = grsGetDBRecordset(oClientInfo, "*", "tdComponents", "ComponentID=" & lComponentID, "", "", wfEnumDataSources.wfDataSourceData)
				If Not rsComponent.EOF Then
					oProductionOrder.oMember.Prop("ScrapPercentage") = rsComponent.Fields("ScrapPercentage").cValue
					oProductionOrder.oMember.Prop("ScrapProductID") = rsComponent.Fields("ScrapProductID").lValue
					oProductionOrder.oMember.Prop("ScrapVariantID") = rsComponent.Fields("ScrapVariantID").lValue
				End If
				rsComponent.Close()

				' Proposal flags decide whether scrap is calculated and whether it is added to the
				' quantity that the states and positions receive.
				Dim rsProposal As Recordset = ProductionProposals.Functions.grsGetProposal(oClientInfo, lProductionProposalID, 0)

				If rsProposal.Fields("CalcScrapQuantity").bValue Then
					' Extra-Ausschuß
					cScrapPercentage = gcGetDBValue(oClientInfo, "ScrapPercentage", "tdComponents", "ComponentID=" & lComponentID, 0D, wfEnumDataSources.wfDataSourceData)
					' Example: quantity 200 at 5 % scrap gives 10. With AddScrapQuantity set, 210
					' is used for the order state, the positions and the event.
					cScrapQuantity = (cQuantity * cScrapPercentage) / 100
					If rsProposal.Fields("AddScrapQuantity").bValue Then
						cQuantity += cScrapQuantity
					End If
				End If

				rsProposal.Close()

				' the variant needs to be stored at the production order level in order to do proper sorting
				If lVariantID = 0 Then
					' Without an explicit variant, the proposal's VariantID is used, falling back
					' to 0.
					oProductionOrder.oMember.Prop("VariantID") = glGetDBValue(oClientInfo, "VariantID", "tdProductionProposals", "ProposalID=" & lProductionProposalID, 0, wfEnumDataSources.wfDataSourceData)
				Else
					oProductionOrder.oMember.Prop("VariantID") = lVariantID
				End If

				' When the save fails, lProductionOrderID stays 0, no states or positions are
				' created, and the method still raises the event and returns 0.
				If oProductionOrder.gbSave(oClientInfo, False) Then

					' Start state for a component-type position, used as the order's first state.
					lProductionStateID = glGetProductionStateID(oClientInfo, True, wfEnumComponentPosTypes.wfComponentPosComponent, wfEnumProductionStateTypes.wfStart)
					lProductionOrderID = oProductionOrder.lProductionOrderID
					If Not bSetNoStates Then
						' A history ID kept in the session cache is reused, so orders created in
						' one session can share one history entry. A new one is created when the
						' cache yields 0.
						lHistoryID = oClientInfo.oSessionCache.glGetValue("ProductionOrders", "Functions", "HistoryID", 0)
						If lHistoryID = 0 Then
							lHistoryID = glCreateProductionOrderHistory(oClientInfo)
						End If
						' Sets StateSet to -1 on the order. gbCreateProductionOrderStates checks
						' this flag.
						glDBUpdate(oClientInfo, "tdProductionOrders", "StateSet=-1", "ProductionOrderID=" & lProductionOrderID)
						gsSetProductionOrderState(oClientInfo, lProductionOrderID, lProductionStateID, cQuantity, 0D, False, False, True, 0D, lHistoryID, 0, 0, 0, Date.MinValue, True, 0, 0)
					End If
					' First state row of the order, passed to the positions. If bSetNoStates
					' skipped the state, this falls back to 0.
					Dim lProductionOrderPosStateID As Integer = glGetDBValue(oClientInfo, "ProductionOrderStateID", "tdProductionOrderStates", "ProductionOrderID=" & lProductionOrderID, 0, wfEnumDataSources.wfDataSourceData)
					' In continuation mode, the tree is built from lContinueComponentID under the
					' given parent position instead of from the order's own component.
					If lContinueAtParentPosID <> 0 Then
						gbCreateProductionPos(oClientInfo, lContinueComponentID, lProductionOrderID, 0, cQuantity, lProductionProposalID, 0, 0, bSetNoStates, lContinueAtParentPosID, lProductionOrderPosStateID, bIsDateSimulation)
					Else
						gbCreateProductionPos(oClientInfo, lComponentID, lProductionOrderID, 0, cQuantity, lProductionProposalID, 0, 0, bSetNoStates, lContinueAtParentPosID, lProductionOrderPosStateID, bIsDateSimulation)
					End If
				End If
			Else
				' Es liegt kein Sachnummernfreigabeantrag vor
				oProductionOrder = New ProductionOrder()
				oProductionOrder.oMember.Prop("ProductionProposalID") = 0
				oProductionOrder.oMember.Prop("ComponentID") = lComponentID
				oProductionOrder.oMember.Prop("MainProductionOrderID") = lMainProductionOrderID
				oProductionOrder.oMember.Prop("IsDateSimulation") = bIsDateSimulation
				oProductionOrder.oMember.Prop("ComponentUnit") = gsGetDBValue(oClientInfo, "ComponentUnit", "tdComponents", "ComponentID=" & oProductionOrder.oMember.lProp("ComponentID", 0), "", wfEnumDataSources.wfDataSourceData)

				Dim rsComponent As Recordset = grsGetDBRecordset(oClientInfo, "*", "tdComponents", "ComponentID=" & lComponentID, "", "", wfEnumDataSources.wfDataSourceData)
				If Not rsComponent.EOF Then
					oProductionOrder.oMember.Prop("ScrapPercentage") = rsComponent.Fields("ScrapPercentage").cValue
					oProductionOrder.oMember.Prop("ScrapProductID") = rsComponent.Fields("ScrapProductID").lValue
					oProductionOrder.oMember.Prop("ScrapVariantID") = rsComponent.Fields("ScrapVariantID").lValue
				End If
				rsComponent.Close()

				' With no proposal, scrap flags come from grsGetProposal called with proposal ID
				' 0.
				Dim rsProposal As Recordset = ProductionProposals.Functions.grsGetProposal(oClientInfo, 0, 0)

				If rsProposal.Fields("CalcScrapQuantity").bValue Then
					' Extra-Ausschuß
					cScrapPercentage = gcGetDBValue(oClientInfo, "ScrapPercentage", "tdComponents", "ComponentID=" & lComponentID, 0D, wfEnumDataSources.wfDataSourceData)
					cScrapQuantity = (cQuantity * cScrapPercentage) / 100
					If rsProposal.Fields("AddScrapQuantity").bValue Then
						cQuantity += cScrapQuantity
					End If
				End If

				rsProposal.Close()

				If lVariantID = 0 Then
					' Without an explicit variant, the component's own VariantID is used.
					oProductionOrder.oMember.Prop("VariantID") = glGetDBValue(oClientInfo, "VariantID", "tdComponents", "ComponentID=" & lComponentID, 0, wfEnumDataSources.wfDataSourceData)
				Else
					oProductionOrder.oMember.Prop("VariantID") = lVariantID
				End If

				If oProductionOrder.gbSave(oClientInfo, False) Then

					lProductionStateID = glGetProductionStateID(oClientInfo, True, wfEnumComponentPosTypes.wfComponentPosComponent, wfEnumProductionStateTypes.wfStart)
					lProductionOrderID = oProductionOrder.lProductionOrderID
					If Not bSetNoStates Then
						lHistoryID = oClientInfo.oSessionCache.glGetValue("ProductionOrders", "Functions", "HistoryID", 0)
						If lHistoryID = 0 Then
							lHistoryID = glCreateProductionOrderHistory(oClientInfo)
						End If
						glDBUpdate(oClientInfo, "tdProductionOrders", "StateSet=-1", "ProductionOrderID=" & lProductionOrderID)
						gsSetProductionOrderState(oClientInfo, lProductionOrderID, lProductionStateID, cQuantity, 0D, False, False, True, 0D, lHistoryID, 0, 0, 0, Date.MinValue, True, 0, 0)
					End If
					Dim lProductionOrderPosStateID As Integer = glGetDBValue(oClientInfo, "ProductionOrderStateID", "tdProductionOrderStates", "ProductionOrderID=" & lProductionOrderID, 0, wfEnumDataSources.wfDataSourceData)
					If lContinueAtParentPosID <> 0 Then
						' Proposal ID 0 is passed, so the positions carry no proposal either.
						gbCreateProductionPos(oClientInfo, lContinueComponentID, lProductionOrderID, 0, cQuantity, 0, 0, 0, bSetNoStates, lContinueAtParentPosID, lProductionOrderPosStateID, bIsDateSimulation)
					Else
						gbCreateProductionPos(oClientInfo, lComponentID, lProductionOrderID, 0, cQuantity, 0, 0, 0, bSetNoStates, lContinueAtParentPosID, lProductionOrderPosStateID, bIsDateSimulation)
					End If
				End If
			End If

			' Event payload: the final ID (0 if saving failed), the quantity including any added
			' scrap, and the order object itself.
			Dim oProductionOrderVars As New DynamicObject()
			oProductionOrderVars.Prop("ProductionOrderID") = lProductionOrderID
			oProductionOrderVars.Prop("Quantity") = cQuantity
			oProductionOrderVars.Prop("ProductionOrder") = oProductionOrder

			' A failing after-event is only recorded in oClientInfo.oErrors. The created order's
			' ID is still returned.
			If Not gbRaiseAfterEventObject(oClientInfo, "ProductionOrder", "CreateProductionOrder", "", oProductionOrderVars, sError) Then
				oClientInfo.oErrors.bAdd(0, sError, "", wfEnumErrorTypes.wfErrorTypeError, 0)
			End If

			lRetVal = lProductionOrderID
		Catch e As Exception

			' Any exception in the steps above ends in a logged system event and a return of 0.
			lRetVal = 0
			oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.glCreateProductionOrder:" & e.Message)

		End Try

		Return lRetVal

	End Function

	''' <summary>
	''' Sets the start state on an existing order, optionally links a sales order position, and then
	''' builds all position states. Returns False and logs if anything throws.
	''' </summary>
	Public Shared Function gbCreateProductionOrderStates(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer, Optional ByVal cQuantity As Decimal = 0, Optional ByVal lSalesOrderPosID As Integer = 0, Optional ByVal lParentStateID As Integer = 0) As Boolean

		Dim bRetVal As Boolean

		Try

			' Picks the order start state with the lowest StateIndex, falling back to 0 when none
			' exists.
			Dim lProductionStateID As Integer = glGetDBValue(oClientInfo, "StateID", "tdProductionStates", "IsOrderState=-1 AND IsStart=-1 ORDER BY StateIndex", 0, wfEnumDataSources.wfDataSourceData)

			' Both branches write the same state. Only an order still at StateSet = 0 is then
			' marked with -1, matching what glCreateProductionOrder does.
			If glGetDBValue(oClientInfo, "StateSet", "tdProductionOrders", "ProductionOrderID=" & lProductionOrderID, 0, wfEnumDataSources.wfDataSourceData) = 0 Then
				gsSetProductionOrderState(oClientInfo, lProductionOrderID, lProductionStateID, cQuantity, 0D, False, False, True, 0D, 0, 0, 0, 0, Date.MinValue, True, 0, 0)
				glDBUpdate(oClientInfo, "tdProductionOrders", "StateSet=-1", "ProductionOrderID=" & lProductionOrderID)
			Else
				gsSetProductionOrderState(oClientInfo, lProductionOrderID, lProductionStateID, cQuantity, 0D, False, False, True, 0D, 0, 0, 0, 0, Date.MinValue, True, 0, 0)
			End If
			' Sales order position 0 leaves the order's existing link unchanged.
			If lSalesOrderPosID <> 0 Then
				glDBUpdate(oClientInfo, "tdProductionOrders", "SalesOrderPosID=" & lSalesOrderPosID, "ProductionOrderID=" & lProductionOrderID)
			End If


			' Position ID 0 starts the walk at the root level of the order's position tree.
			gbCreateProductionPosStates(oClientInfo, lProductionOrderID, 0, cQuantity, lParentStateID)
			bRetVal = True

		Catch e As Exception

			bRetVal = False
			oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gbCreateProductionPosStates:" & e.Message)

		End Try

		Return bRetVal

	End Function

	''' <summary>
	''' For one position, replaces its start state with a quantity derived from stored states, then
	''' recurses over its child positions. Returns False and logs on an exception.
	''' </summary>
	Public Shared Function gbCreateProductionPosStates(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer, ByVal lProductionOrderPosID As Integer, ByVal cQuantity As Decimal, Optional ByVal lParentStateID As Integer = 0) As Boolean

		Dim bRetVal As Boolean

		Try

			Dim lContinueComponentID, lContinueAtStateID, lProductionOrderPosStateID As Integer
			' Stückliste checken
			' Nur Hauptposition suchen, sonst sind auch untergeordnete Positionen dabei
			Dim sQuery As String = "SELECT * FROM tdProductionOrderPositions WHERE ProductionOrderID=" & lProductionOrderID & " AND ProductionOrderPosID=" & lProductionOrderPosID & " ORDER BY PosIndex"

			' Only the first matching row is used for the position's own state.
			Dim rs As Recordset = grsGetDBRecordsetDirect(oClientInfo, sQuery)

			' ParentID 0 means the position hangs directly under the order, so its quantity comes
			' from the order states. Otherwise it comes from the parent position's states.
			Dim lContinueAtParentPosID As Integer = rs.Fields("ParentID").lValue
			If lContinueAtParentPosID = 0 Then
				' Since the query filters on ProductionOrderID, this is the same ID as
				' lProductionOrderID.
				lContinueComponentID = rs.Fields("ProductionOrderID").lValue
				lContinueAtStateID = glGetProductionStateID(oClientInfo, True, wfEnumComponentPosTypes.wfComponentPosComponent, wfEnumProductionStateTypes.wfStart)
				' The incoming cQuantity is discarded. Example: order start states summing to 210
				' with ComponentBaseQuantity 2 give 420 for this position.
				cQuantity = gcGetDBValue(oClientInfo, "SUM(Quantity) as Quantity", "tdProductionOrderStates", "ProductionOrderID=" & lContinueComponentID & " AND StateID=" & lContinueAtStateID, 0D, wfEnumDataSources.wfDataSourceData)
				' Die gewünschte Mengeneinheit muss so umgerechnet werden, dass die Quantity in der Basismengeneinheit ist
				cQuantity = cQuantity * rs.Fields("ComponentBaseQuantity").cValue
				' The existing start state of this position is deleted before the new one is set,
				' so a rerun replaces the state rather than adding a second one.
				lProductionOrderPosStateID = glGetProductionStateID(oClientInfo, False, rs.Fields("ComponentPosTypeID").lValue, wfEnumProductionStateTypes.wfStart)
				' zu löschender Zustand
				bDeleteProductionOrderPosStates(oClientInfo, rs.Fields("ProductionOrderPosID").lValue, lProductionOrderPosStateID)
				glSetProductionOrderPosState(oClientInfo, lProductionOrderID, rs.Fields("ProductionOrderPosID").lValue, lProductionOrderPosStateID, cQuantity, 0D, 0, 0, lParentStateID)
			Else
				' Zustand ohne Zählung des Start-Fortschrittes
				lContinueAtStateID = glGetProductionStateID(oClientInfo, False, glGetDBValue(oClientInfo, "ComponentPosTypeID", "tdProductionOrderPositions", "ProductionOrderPosID=" & lContinueAtParentPosID, 0, wfEnumDataSources.wfDataSourceData), wfEnumProductionStateTypes.wfStart)
				' Sums the parent position's quantities at the parent type's start state, falling
				' back to 0 when there are none.
				cQuantity = gcGetDBValue(oClientInfo, "SUM(Quantity) as Quantity", "tdProductionOrderPositionStates", "ProductionOrderPosID=" & lContinueAtParentPosID & " AND StateID=" & lContinueAtStateID, 0D, wfEnumDataSources.wfDataSourceData)
				' Die gewünschte Mengeneinheit muss so umgerechnet werden, dass die Quantity in der Basismengeneinheit ist
				cQuantity = cQuantity * rs.Fields("ComponentBaseQuantity").cValue
				' As in the root case, the start state depends on this position's
				' ComponentPosTypeID.
				lProductionOrderPosStateID = glGetProductionStateID(oClientInfo, False, rs.Fields("ComponentPosTypeID").lValue, wfEnumProductionStateTypes.wfStart)
				' zu löschender Zustand
				bDeleteProductionOrderPosStates(oClientInfo, rs.Fields("ProductionOrderPosID").lValue, lProductionOrderPosStateID)
				glSetProductionOrderPosState(oClientInfo, lProductionOrderID, rs.Fields("ProductionOrderPosID").lValue, lProductionOrderPosStateID, cQuantity, 0D, 0, 0, lParentStateID)
			End If
			rs.Close()

			' Positionen des Auftrages suchen
			sQuery = "SELECT * FROM tdProductionOrderPositions WHERE ProductionOrderID=" & lProductionOrderID & " AND ParentID=" & lProductionOrderPosID & " ORDER BY PosIndex"

			' Children are processed in PosIndex order. An empty result ends the walk at this
			' level.
			rs = grsGetDBRecordsetDirect(oClientInfo, sQuery)
			' Für alle Positionen, die hierzu eine Subposition habe oder selbst Unterposition sind,
			' dabei die gleiche Position zurück liefern
			Do While Not rs.EOF
				' A child that references another production order is handled through that order's
				' own state creation, receiving base quantity × this position's quantity, e.g. 3 ×
				' 420 = 1260.
				If rs.Fields("ReferenceProductionOrderID").lValue <> 0 Then
					gbCreateProductionOrderStates(oClientInfo, rs.Fields("ReferenceProductionOrderID").lValue, rs.Fields("ComponentBaseQuantity").cValue * cQuantity, 0, 0)
				Else
					' Recursion within the same order. The quantity passed here is replaced on
					' entry by the sum of this position's states times the child's base quantity.
					gbCreateProductionPosStates(oClientInfo, lProductionOrderID, rs.Fields("ProductionOrderPosID").lValue, rs.Fields("ComponentBaseQuantity").cValue * cQuantity, lParentStateID)
				End If
				rs.MoveNext()
			Loop
			rs.Close()

			bRetVal = True

		Catch e As Exception

			' An exception here ends this level only. Results of nested calls are not checked by
			' the loop above.
			bRetVal = False
			oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gbCreateProductionPosStates:" & e.Message)

		End Try

		Return bRetVal

	End Function

End Class
