Imports dorrador.Sys
Imports dorrador.Sys.Main
Imports dorrador.Sys.Data
Imports dorrador.Sys.Data.PublicEnums
Imports dorrador.Sys.Data.DataTools
Imports dorrador.Sys.Data.DataMethods
Imports dorrador.Sys.Data.DataMethods2
Imports dorrador.Sys.Tools.StringFunctions
Imports dorrador.Sys.Tools.BasicFunctions
Imports dorrador.Sys.Tools.DataTypeFunctions
Imports dorrador.BusinessTasks.Stock
Imports dorrador.BusinessTasks.Stock.Variants.Functions
Imports dorrador.BusinessTasks.Manufacturing.Components
Imports dorrador.BusinessTasks.Manufacturing.Components.Functions
Imports dorrador.BusinessTasks.Manufacturing.ProductionOrders.Functions
Imports dorrador.BusinessTasks.Manufacturing.ProductionOrders.PublicEnums
Imports dorrador.BusinessTasks.Manufacturing.ProductionProposals.PublicEnums
Imports dorrador.BusinessTasks.Manufacturing.ProductionProposals.Functions
Imports dorrador.BusinessTasks.Resources
Imports dorrador.BusinessTasks.Resources.Functions
Imports dorrador.BusinessTasks.Manufacturing.ProductionTools.ProductionTools
Imports dorrador.BusinessTasks.Manufacturing.ProductionTools.PublicEnums

Partial Public Class Functions


	''' -----------------------------------------------------------------------------
	''' <summary>
	''' </summary>
	''' <param name="oClientInfo"></param>
	''' <param name="lProductionOrderID"></param>
	''' <param name="lPosTypeID"></param>
	''' <param name="bWithSubPO"></param>
	''' <param name="cQuantity"></param>
	''' <returns></returns>
	''' <remarks>
	''' </remarks>
	''' <history>
	''' 	04.06.2010	Created
	''' </history>
	''' -----------------------------------------------------------------------------
	Public Shared Function grsProductionOrderPositions(ByVal oClientInfo As ClientInfo, _
														ByVal lProductionOrderID As Integer, _
														ByVal lPosTypeID As Components.PublicEnums.wfEnumComponentPosTypes, _
														ByVal bWithSubPO As Boolean, _
														Optional ByVal cQuantity As Decimal = -1) As Recordset

		' Returns the positions of one type of a production order with an added CalcQuantity
		' column.
		Dim rsPO As Recordset, rsSubPO As Recordset
		rsSubPO = Nothing
		rsPO = Nothing
		Select Case lPosTypeID
			Case Components.PublicEnums.wfEnumComponentPosTypes.wfComponentPosMaterial
				' convert(money,0) only creates a writable CalcQuantity column that the loop
				' below fills. Product and primary product positions join tdProducts, work
				' process positions join tdWorkProcesses, and all are sorted by PosIndex.
				rsPO = grsGetDBRecordset(oClientInfo, "cpt.DescriptionText,pop.*,p.*,convert(money,0) as CalcQuantity", _
									 	"tdProductionOrderPositions pop,tdProducts p,tdComponentPosTypes cpt", _
									 	"cpt.ComponentPosTypeID=pop.ComponentPosTypeID AND ProductID=ReferenceKeyID AND ProductionOrderID=" & lProductionOrderID & " AND cpt.ComponentPosTypeID=" & lPosTypeID, _
									 	"", "PosIndex")
			Case Components.PublicEnums.wfEnumComponentPosTypes.wfComponentPosWorkProcess
				rsPO = grsGetDBRecordset(oClientInfo, "cpt.DescriptionText,pop.*,wp.*,convert(money,0) as CalcQuantity", _
									 	"tdProductionOrderPositions pop,tdWorkProcesses wp,tdComponentPosTypes cpt", _
									 	"cpt.ComponentPosTypeID=pop.ComponentPosTypeID AND WorkProcessID=ReferenceKeyID AND ProductionOrderID=" & lProductionOrderID & " AND cpt.ComponentPosTypeID=" & lPosTypeID, _
									 	"", "PosIndex")
			Case Components.PublicEnums.wfEnumComponentPosTypes.wfComponentPosComponent
				rsPO = grsGetDBRecordset(oClientInfo, "cpt.DescriptionText,pop.*,p.*,convert(money,0) as CalcQuantity", _
									 	"tdProductionOrderPositions pop,tdProducts p,tdComponentPosTypes cpt", _
									 	"cpt.ComponentPosTypeID=pop.ComponentPosTypeID AND ProductID=ReferenceKeyID AND ProductionOrderID=" & lProductionOrderID & " AND cpt.ComponentPosTypeID=" & lPosTypeID, _
									 	"", "PosIndex")
			Case Components.PublicEnums.wfEnumComponentPosTypes.wfComponentPosText
				' Text positions reference nothing.
				rsPO = grsGetDBRecordset(oClientInfo, "cpt.DescriptionText,pop.*,convert(money,0) as CalcQuantity", _
									 	"tdProductionOrderPositions pop,tdComponentPosTypes cpt", _
									 	"cpt.ComponentPosTypeID=pop.ComponentPosTypeID AND ProductionOrderID=" & lProductionOrderID & " AND cpt.ComponentPosTypeID=" & lPosTypeID, _
									 	"", "PosIndex")
		End Select
		Do While Not rsPO.EOF
			' -1 marks that no quantity was given. The row's quantity is then read from the
			' recorded states at the position's next state, computed from the start
			' (lLastStateID 0) with info states included.
			If cQuantity = -1 Then
				rsPO.Fields("CalcQuantity").Value = gcGetProductionOrderOverallStateQuantity(oClientInfo, lProductionOrderID, rsPO.Fields("ProductionOrderPosID").lValue, _
								glGetProductionOrderNextStateID(oClientInfo, lProductionOrderID, rsPO.Fields("ProductionOrderPosID").lValue, 0, False))
			Else
				' With an explicit quantity each row gets that quantity times its
				' ComponentBaseQuantity, e.g. 10 × 2.5 = 25.
				rsPO.Fields("CalcQuantity").Value = cQuantity * rsPO.Fields("ComponentBaseQuantity").cValue
			End If
			rsPO.MoveNext()
		Loop
		' Rewinds after the fill loop so the caller reads from the first row.
		rsPO.MoveFirst()
		If bWithSubPO Then
			' Only positions with a ReferenceProductionOrderID other than 0 stand for a sub
			' order.
			rsSubPO = grsGetDBRecordset(oClientInfo, "ReferenceProductionOrderID,ComponentBaseQuantity", _
									"tdProductionOrderPositions", _
									"ProductionOrderID=" & lProductionOrderID & " AND ReferenceProductionOrderID<>0", _
									"", "")
			Do While Not rsSubPO.EOF()
				' Sub orders are read recursively with bWithSubPO True, so every level below
				' is appended as well. The quantity passed down is the referencing position's
				' ComponentBaseQuantity times cQuantity, or -1 when none was given. A base of 4 on an order for 10 gives
				' 40, and a sub-order row with a base of 0.5 then shows 20.
				gbCopyIntoRecordset(grsProductionOrderPositions(oClientInfo, rsSubPO.Fields("ReferenceProductionOrderID").lValue, _
								lPosTypeID, True, If(cQuantity = -1, -1, rsSubPO.Fields("ComponentBaseQuantity").cValue * cQuantity)), rsPO)
				rsSubPO.MoveNext()
			Loop
			rsSubPO.Close()
		End If
		Return rsPO
	End Function

	Public Shared Function grsProductionOrder(ByVal oClientInfo As ClientInfo, _
											ByVal lProductionOrderID As Integer) As Recordset
		' The inner joins drop an order whose component or product row is missing, and the
		' result is then empty.
		Return grsGetDBRecordset(oClientInfo, "*", _
				"tdProductionOrders po INNER JOIN tdComponents c ON po.ComponentID= c.ComponentID INNER JOIN tdProducts p ON c.ProductID = p.ProductID", _
				"po.ProductionOrderID=" & lProductionOrderID, "", "")
	End Function

#Region "Quantity Functions"

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''   Errechnet die Stückzahl eines Fertigungsauftrages die in keinem Folgezustand vorhanden ist.
	'''   Dabei werden die Stücksalden aller Zustände zusammengerechnet die Rückmeldezustände sind 
	'''   und weder Abschluss- noch Mengenlosezustand.
	'''   Wenn eine PosID angegeben wird, werden die Salden über die Positionen gerechnet.
	''' </summary>
	''' <param name="oClientInfo">Die ClientInfo</param>
	''' <param name="lProductionOrderID">Die ProductionOrderID des Fertigungsauftrages</param>
	''' <param name="lProductionOrderPosID">Die optionale ProductionOrderPosID der Position des Fertigungsauftrages</param>
	''' <param name="lStateID">Die optionale StateID</param>
	''' <returns>Die Stückzahl des Fertigungsauftrages die keinem Zustand zugeordnet ist</returns>
	''' <remarks></remarks>
	''' <history>
	'''     09.10.2006      Created
	''' </history>
	''' -----------------------------------------------------------------------------
	Public Shared Function gcGetProductionOrderOpenStateQuantity(ByVal oClientInfo As ClientInfo, _
															 ByVal lProductionOrderID As Integer, _
															 Optional ByVal lProductionOrderPosID As Integer = 0, _
															 Optional ByVal lStateID As Integer = 0) As Decimal
		Return ProductionTools.ProductionTools.gcGetProductionOrderOpenStateQuantity(oClientInfo, lProductionOrderID, lProductionOrderPosID, lStateID)
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''   Errechnet die Stückzahl eines Fertigungsauftrages die in keinem Folgezustand vorhanden ist.
	'''   Dabei werden die Stücksalden aller Zustände zusammengerechnet die auch Folgezustände sein dürfen.
	'''   Wenn eine PosID angegeben wird, werden die Salden über die Positionen gerechnet.
	''' </summary>
	''' <param name="oClientInfo">Die ClientInfo</param>
	''' <param name="lProductionOrderID">Die ProductionOrderID des Fertigungsauftrages</param>
	''' <param name="lProductionOrderPosID">Die optionale ProductionOrderPosID der Position des Fertigungsauftrages</param>
	''' <param name="lNewStateID">Die optionale StateID</param>
	''' <returns>Die Stückzahl des Fertigungsauftrages</returns>
	''' <remarks></remarks>
	''' <history>
	'''     09.10.2006      Created
	''' </history>
	''' -----------------------------------------------------------------------------
	Public Shared Function gcGetProductionOrderMaxStateQuantity(ByVal oClientInfo As ClientInfo, _
															 ByVal lProductionOrderID As Integer, _
															 Optional ByVal lProductionOrderPosID As Integer = 0, _
															 Optional ByVal lNewStateID As Integer = 0) As Decimal
		Return ProductionTools.ProductionTools.gcGetProductionOrderMaxStateQuantity(oClientInfo, lProductionOrderID, lProductionOrderPosID, lNewStateID)
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''   Errechnet die Stückzahl eines Fertigungsauftrages
	'''   Dabei werden die Stücksalden aller Zustände zusammengerechnet.
	'''   Wenn eine PosID angegeben wird, werden die Salden über die Positionen gerechnet.
	''' </summary>
	''' <param name="oClientInfo">Die ClientInfo</param>
	''' <param name="lProductionOrderID">Die ProductionOrderID des Fertigungsauftrages</param>
	''' <param name="lProductionOrderPosID">Die optionale ProductionOrderPosID der Position des Fertigungsauftrages</param>
	''' <param name="lNewStateID">Die optionale StateID</param>
	''' <remarks></remarks>
	''' <history>
	'''     09.10.2006      Created
	''' </history>
	''' -----------------------------------------------------------------------------
	Public Shared Function gcGetProductionOrderOverallStateQuantity(ByVal oClientInfo As ClientInfo, _
															 ByVal lProductionOrderID As Integer, _
															 Optional ByVal lProductionOrderPosID As Integer = 0, _
															 Optional ByVal lNewStateID As Integer = 0) As Decimal
		Return ProductionTools.ProductionTools.gcGetProductionOrderOverallStateQuantity(oClientInfo, lProductionOrderID, lProductionOrderPosID, lNewStateID)
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''   Errechnet die Stückzahl eines Fertigungsauftrages die keinem 
	'''   Einzelzustand zugeordnet ist
	''' </summary>
	''' <param name="oClientInfo">Die ClientInfo</param>
	''' <param name="lProductionStateID">Die Einzelzustands-ID</param>
	''' <param name="bIsPos">Kennzeichnung ob es sich um einen Positionszustand handelt oder einen Kopfzustand.</param>
	''' <returns>Die Stückzahl des Fertigungsauftrages die keinem Zustand zugeordnet ist</returns>
	''' <remarks>
	'''   Die Stückzahlermittlung wird so lange durchgeführt, bis im Fertigungsauftrag mehr als 
	'''   ein Element existiert, bzw als die zustandsbezogene Stückzahl der Startmenge entspricht.
	''' </remarks>
	''' <history>
	'''   09.10.2006     Created
	''' </history>
	''' -----------------------------------------------------------------------------
	Public Shared Function gcGetOpenSingleStateQuantity(ByVal oClientInfo As ClientInfo, _
													ByVal lProductionStateID As Integer, _
													ByVal bIsPos As Boolean) As Decimal
		Return ProductionTools.ProductionTools.gcGetOpenSingleStateQuantity(oClientInfo, lProductionStateID, bIsPos)
	End Function

#End Region

#Region "State Functions"

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''   Ermittelt den Kopfzustand (Pos=0) eines Positionszustandes eines bestimmten 
	'''   Vorgangs eines Fertigungsauftrages
	''' </summary>
	''' <param name="lStateID">Die ID des Positions- bzw. Kopfzustandes</param>
	''' <param name="oClientInfo">Die ClientInfo</param>
	''' <returns>Die StateID des Kopfzustandes oder 0</returns>
	''' <remarks></remarks>
	''' <history>
	''' 	09.10.2006 	Created
	''' </history>
	''' -----------------------------------------------------------------------------
	Public Shared Function glGetHeaderStateIDFromPosStateID(ByVal oClientInfo As ClientInfo, _
															ByVal lStateID As Integer) As Integer
		' Only position states (IsPosState=-1) are mapped to their ParentStateID.
		Return glGetDBValue(oClientInfo, "ParentStateID", "tdProductionStates", _
							"StateID=" & lStateID & " AND IsPosState=-1", lStateID)
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''   Ermittelt den Eltern-Status eines Status des Auftragskopfes
	''' </summary>
	''' <param name="oClientInfo">Die ClientInfo</param>
	''' <param name="lProductionOrderStateID">Die ProductionOrderStateID des Status</param>
	''' <param name="lProductionOrderPosStateID">Die ProductionOrderPosStateID des Positionsstatus</param>
	''' <returns>Die ProductionOrderStateID des Elternstatus bzw. 0 oder die ProductionOrderStateID des übergeordneten Auftragskopfes</returns>
	''' <remarks></remarks>
	''' <history>
	''' 	07.04.2006	Optimiert 
	''' </history>
	''' -----------------------------------------------------------------------------
	Public Shared Function glGetParentProductionOrderStateIDAtStateID(ByVal oClientInfo As ClientInfo, _
															   ByVal lProductionOrderStateID As Integer, _
															   ByVal lProductionOrderPosStateID As Integer, _
															   ByVal lStateID As Integer) As Integer
		' Walks up the parent chain one level per call until it reaches a state whose StateID
		' equals lStateID, and returns that record's ID. A position state chain is followed
		' only through position states, and a header chain only through header states. 0 means
		' the chain ended without a match.
		Dim lProductionOrderStateID2 As Integer
		If lProductionOrderPosStateID <> 0 Then
			' In this branch the returned ID is a ProductionOrderPositionStateID, though it is
			' stored in lProductionOrderStateID2.
			lProductionOrderStateID2 = glGetParentProductionOrderStateID(oClientInfo, lProductionOrderStateID, lProductionOrderPosStateID)
			If lProductionOrderStateID2 <> 0 Then
				If glGetDBValue(oClientInfo, "StateID", "tdProductionOrderPositionStates", "ProductionOrderPositionStateID=" & lProductionOrderStateID2) = lStateID Then
					Return lProductionOrderStateID2
				Else
					Return glGetParentProductionOrderStateIDAtStateID(oClientInfo, 0, lProductionOrderStateID2, lStateID)
				End If
			Else
				Return 0
			End If
		Else
			lProductionOrderStateID2 = glGetParentProductionOrderStateID(oClientInfo, lProductionOrderStateID, lProductionOrderPosStateID)
			If lProductionOrderStateID2 <> 0 Then
				If glGetDBValue(oClientInfo, "StateID", "tdProductionOrderStates", "ProductionOrderStateID=" & lProductionOrderStateID2) = lStateID Then
					Return lProductionOrderStateID2
				Else
					Return glGetParentProductionOrderStateIDAtStateID(oClientInfo, lProductionOrderStateID2, 0, lStateID)
				End If
			Else
				Return 0
			End If
		End If
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''     Ermittelt den Eltern-Status eines Status des Auftragskopfes
	''' </summary>
	''' <param name="lProductionOrderStateID">Die ProductionOrderStateID des Status</param>
	''' <param name="lProductionOrderPosStateID">Die ProductionOrderPosStateID des Positionsstatus</param>
	''' <returns>Die ProductionOrderStateID des Elternstatus bzw. 0 oder die ProductionOrderStateID des übergeordneten Auftragskopfes</returns>
	''' <remarks></remarks>
	''' <history>
	'''     05.09.2005    Created (procGetProductionOrderStateParent)
	'''     01.06.2007    Variante in wfProductionOrders.Functions verschoben
	''' </history>
	''' -----------------------------------------------------------------------------
	Public Shared Function glGetParentProductionOrderStateID(ByVal oClientInfo As ClientInfo, _
															   ByVal lProductionOrderStateID As Integer, _
															   ByVal lProductionOrderPosStateID As Integer) As Integer
		' A position state ID other than 0 takes precedence, and the header ID is then
		' ignored.
		If lProductionOrderPosStateID <> 0 Then
			Return glGetDBValue(oClientInfo, "ParentPosStateID", "tdProductionOrderPositionStates", _
								"ProductionOrderPositionStateID=" & lProductionOrderPosStateID)
		Else
			Return glGetDBValue(oClientInfo, "ParentStateID", "tdProductionOrderStates", _
								"ProductionOrderStateID=" & lProductionOrderStateID)
		End If
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	''' </summary>
	''' <param name="oClientInfo"></param>
	''' <param name="lStateID"></param>
	''' <param name="lPosTypeID"></param>
	''' <returns></returns>
	''' <remarks>
	''' </remarks>
	''' <history>
	''' </history>
	''' -----------------------------------------------------------------------------
	Public Shared Function glGetPosTypeStateIDFromPosStateID(ByVal oClientInfo As ClientInfo, _
															  ByVal lStateID As Integer, _
															  ByVal lPosTypeID As Integer) As Integer
		' Maps a state to the state of another position type at the same StateIndex. Returns
		' the given ID unchanged when it already belongs to that type, and -1 when the state
		' does not exist.
		Dim rsPT As Recordset
		rsPT = grsGetDBRecordset(oClientInfo, "*", "tdProductionStates", _
								"StateID=" & lStateID, _
								"", "")
		If Not rsPT.EOF Then
			If rsPT.Fields("PosTypeID").lValue = lPosTypeID Then
				Return lStateID
			Else
				Return glGetDBValue(oClientInfo, "StateID", "tdProductionStates", _
								"IsPosState=-1 AND StateIndex=" & rsPT.Fields("StateIndex").lValue & _
								" AND PosTypeID=" & lPosTypeID)
			End If
		Else
			Return -1
		End If
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''   Ermittelt den nächsten natürlichen Mengenzustand der zu setzen ist, oder -1 wenn
	'''   die Stückzahl ausgehend von einem übergebenen Zustand komplett in einen oder mehrere 
	'''   Folgezustände umgesetzt wurde.
	'''   Wird kein Zustand bergeben so wird der 1. Zustand des Fertigungsauftrages verwendet.
	''' </summary>
	''' <param name="oClientInfo">Die ClientInfo</param>
	''' <param name="lProductionOrderID">Die ID des Produktionsauftrages</param>
	''' <param name="lProductionOrderPosID">Die optionale ProductionOrderPosID</param>
	''' <param name="lLastStateID">Die optionale ID des bereits gesetzten Reportingstatus</param>
	''' <param name="bSkipInfoState">kennzeichnet ob die InfoZustände bei der Ermittlung ausgeschlossen werden sollen</param>
	''' <returns>Die ID des nächsten Zustandes oder -1</returns>
	''' <remarks>
	'''   <list type="bullet">
	'''     <item>Es wird zuerst ein bereits übergebener Zustand mit vollständiger Stückzahl gesucht.</item>
	'''     <item>Wird ein noch nicht komplett übertragener Zustand gefunden, so wird entweder
	'''           nur der Folgezustand als Vorbelegung zurückgegeben oder Folgestatus, auf denen
	'''           die volle Resterstückzahl ist, ausgelassen.</item>
	''' </list>
	''' </remarks>
	''' <history>
	'''     09.10.2006      Created
	'''     29.11.2010      Güteprüfungszustand wird übersprungen wenn Gesamtmenge entnehmbar.
	'''     08.02.2015      Infozustand fehlen fälschlicherweise bei mehrstufigen Fertigungen.
	''' </history>
	''' -----------------------------------------------------------------------------
	Public Shared Function glGetProductionOrderNextStateID(ByVal oClientInfo As ClientInfo, _
											   ByVal lProductionOrderID As Integer, _
											   Optional ByVal lProductionOrderPosID As Integer = 0, _
											   Optional ByVal lLastStateID As Integer = 0, _
											   Optional ByVal bSkipInfoState As Boolean = False) As Integer
		Return ProductionTools.ProductionTools.glGetProductionOrderNextStateID(oClientInfo, lProductionOrderID, lProductionOrderPosID, lLastStateID, bSkipInfoState)
	End Function

#End Region

#Region "Ressource Functions"

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''   Schließt einen Fertigungsauftrag ab
	''' </summary>
	''' <param name="oClientInfo">Die ClientInfo</param>
	''' <param name="lProductionOrderID">Die ID des abzuschließenden Fertigungsauftrages</param>
	''' <returns>True wenn der Fertigungsauftrag abgeschlossen wurde, false bei Fehler oder
	'''          wenn die ID nicht übergeben wurde oder der Fertigungsauftrag noch nicht mit
	'''          gleicher Stückzahl an den internen Mandanten abgeliefert wurde oder bereits 
	'''          abgeschlossen ist.</returns>
	''' <remarks>
	''' </remarks>
	''' <history>
	'''   01.02.2007     Created
	'''   02.10.2010     Neuer Parameter Finalisierungsdatum, Eventbehandlung
	''' </history>
	''' -----------------------------------------------------------------------------
	Public Shared Function gbFinalizeProductionOrder(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer) As Boolean
		' Uses the current time as the finalize date.
		Return gbFinalizeProductionOrder(oClientInfo, lProductionOrderID, Date.Now)
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''   Schließt einen Fertigungsauftrag ab
	''' </summary>
	''' <param name="oClientInfo">Die ClientInfo</param>
	''' <param name="lProductionOrderID">Die ID des abzuschließenden Fertigungsauftrages</param>
	''' <returns>True wenn der Fertigungsauftrag abgeschlossen wurde, false bei Fehler oder
	'''          wenn die ID nicht übergeben wurde oder der Fertigungsauftrag noch nicht mit
	'''          gleicher Stückzahl an den internen Mandanten abgeliefert wurde oder bereits 
	'''          abgeschlossen ist.</returns>
	''' <remarks>
	''' </remarks>
	''' <history>
	'''   01.02.2007     Created
	'''   02.10.2010     Neuer Parameter Finalisierungsdatum, Eventbehandlung
	''' </history>
	''' -----------------------------------------------------------------------------
	Public Shared Function gbSetProductionOrderFinal(ByVal oClientInfo As ClientInfo, ByVal lProductionOrderID As Integer) As Boolean
		' Same as gbFinalizeProductionOrder with the current time as the finalize date.
		Return gbFinalizeProductionOrder(oClientInfo, lProductionOrderID, Date.Now)
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''   Schließt einen Fertigungsauftrag ab
	''' </summary>
	''' <param name="oClientInfo">Die ClientInfo</param>
	''' <param name="lProductionOrderID">Die ID des abzuschließenden Fertigungsauftrages</param>
	''' <param name="dtFinalizeDate">Das Datum der Abschließung</param>
	''' <returns>True wenn der Fertigungsauftrag abgeschlossen wurde, false bei Fehler oder
	'''          wenn die ID nicht übergeben wurde oder der Fertigungsauftrag noch nicht mit
	'''          gleicher Stückzahl an den internen Mandanten abgeliefert wurde oder bereits 
	'''          abgeschlossen ist.</returns>
	''' <remarks>
	''' </remarks>
	''' <history>
	'''   01.02.2007     Created
	'''   02.10.2010     Neuer Parameter Finalisierungsdatum, Eventbehandlung
	''' </history>
	''' -----------------------------------------------------------------------------
	Public Shared Function gbFinalizeProductionOrder(ByVal oClientInfo As ClientInfo, _
													 ByVal lProductionOrderID As Integer, _
													 ByVal dtFinalizeDate As Date) As Boolean
		Dim bRetVal As Boolean						'Der Erfolgsstatus

		Dim oEventObj As New Sys.Tools.DynamicObject
		Dim strReport As String = ""
		Dim rsMO As Recordset

		Try
			'Eventprocessing Start
			oEventObj.Prop("ProductionOrderID") = lProductionOrderID
			oEventObj.Prop("FinalizeDate") = dtFinalizeDate

			' A before-event handler can veto. The order then stays untouched, an error is
			' added and False is returned.
			If Not SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ProductionOrder", "FinalizeProductionOrder", "", oEventObj, strReport) Then
				bRetVal = False
				oClientInfo.oErrors.bAdd(0, "Error in wfProductionOrder.Functions.gbFinalizeProductionOrder BeforeEventCall:" & strReport, "", wfEnumErrorTypes.wfErrorTypeError, 0)
				GoTo functionReturn
			End If

			' Any matching order row makes the update count, whether or not it was finalized
			' before. An unknown ID updates nothing and returns False with the plans
			' untouched. EndDate, positions and allocations below all
			' use dtFinalizeDate.
			If glDBUpdate(oClientInfo, "tdProductionOrders", "IsFinalized=-1,EndDate=" & gsDateTime2Sql(dtFinalizeDate), _
							"ProductionOrderID=" & lProductionOrderID) > 0 Then

				' Removes the header-level planning rows (OrderPosID=0, PlanningType 2) of
				' this order. Position rows are removed per position in
				' gbFinalizeProductionOrderPositions.
				glDBDelete(oClientInfo, "tdProductPlanning", "OrderPosID=0 " & _
					   "AND MainPosID=" & lProductionOrderID & " AND PlanningType=2")

				' Position ID 0 selects the top-level positions (ParentID=0), and the called
				' function walks the rest of the tree.
				If gbFinalizeProductionOrderPositions(oClientInfo, lProductionOrderID, 0, dtFinalizeDate) Then
					' Orders whose MainProductionOrderID is this order are finalized with the
					' same date. Their results do not change this order's return value.
					rsMO = grsGetDBRecordset(oClientInfo, "ProductionOrderID", "tdProductionOrders", _
						"MainProductionOrderID=" & lProductionOrderID)
					Do While Not rsMO.EOF
						gbFinalizeProductionOrder(oClientInfo, rsMO.Fields("ProductionOrderID").lValue, dtFinalizeDate)
						rsMO.MoveNext()
					Loop
					rsMO.Close()
					bRetVal = True
				Else
					bRetVal = False
				End If
			Else
				bRetVal = False
			End If

			'Eventprocessing
			oEventObj.Prop("Finalized") = bRetVal

			' A failing after-event only adds an error; the return value keeps the outcome of
			' the finalization.
			If Not SysEvents.gbRaiseAfterEventObject(oClientInfo, "ProductionOrder", "FinalizeProductionOrder", "", oEventObj, strReport) Then
				oClientInfo.oErrors.bAdd(0, "Error in wfProductionOrder.Functions.gbFinalizeProductionOrder AfterEventCall:" & strReport, "", wfEnumErrorTypes.wfErrorTypeError, 0)
			End If

		Catch e As Exception
			bRetVal = False
			' The exception is logged and rethrown, so callers get the exception rather than
			' False.
			oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gbFinalizeProductionOrder ID:" & lProductionOrderID & e.Message)
			Throw e
		End Try

functionReturn:
		Return bRetVal
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''   Schließt die Fertigungsauftragspositionen eines Produktionsauftrages ab
	'''   und schließt alle damit verbundenen Arbeitsfolgepositionen ab, setzt also 
	'''   alle damit verbundenen Ressourcenallokationen mit Ende zum Finalisierungsdatum.
	''' </summary>
	''' <param name="oClientInfo">Die ClientInfo</param>
	''' <param name="lProductionOrderID">Die ProductionOrderID des Fertigungsauftrages</param>
	''' <param name="lProductionOrderPosID">Optional die ProductionOrderPosID die abzuschließen ist</param>
	''' <param name="dtFinalizeDate">Das Datum der Finalisierung (wird auch für aktuelle Allokationen gesetzt)</param>
	''' <returns>False bei Fehlern, true wenn der Vorgang erfolgreich durchgeführt wurde.</returns>
	''' <remarks>
	'''   Alle Ressourcenallokations mit Start oder Ende >= Finalisierungsdatum werden bereinigt
	'''   um keine Ressourcenblockade bei Fertigstellung zu produzieren.
	'''   Hierzu müssen auch untergeordnete Aufträge finalisiert werden.
	''' </remarks>
	''' <history>
	''' 	18.01.2007	Created
	'''   02.10.2010     Neuer Parameter Finalisierungsdatum, Eventbehandlung, Bereinigung Kapazitätsplanung
	'''   04.09.2011     Parameter Fertigunsauftragspositions-ID
	''' </history>
	''' -----------------------------------------------------------------------------
	Public Shared Function gbFinalizeProductionOrderPositions(ByVal oClientInfo As ClientInfo, _
														 ByVal lProductionOrderID As Integer, _
														 ByVal lProductionOrderPosID As Integer, _
														 ByVal dtFinalizeDate As Date) As Boolean
		Dim bRetVal As Boolean					'Der Erfolgsstauts
		Dim rsPO As Recordset = Nothing			'Das Recordset der Positionen
		Dim rsWPP As Recordset					'Das Recordset der Arbeitsfolgepositionen
		Dim rsRAL As Recordset					'Das Recordset der Ressourcenallokationen
		Dim objCal As Resources.Calendar		'Die Resource
		Dim objPln As Resources.Planning		'Die Resourcenplanung der Resource
		Dim lPlanID As Integer					'Die ID des Planes

		Try
			rsPO = grsGetDBRecordset(oClientInfo, "*", "tdProductionOrderPositions", _
									"ProductionOrderID=" & lProductionOrderID & _
									" AND ParentID=" & lProductionOrderPosID, _
									"", "")
			Do While Not rsPO.EOF
				'Isoliert Bestandsplanung löschen
				glDBDelete(oClientInfo, "tdProductPlanning", _
						   "OrderPosID=" & rsPO.Fields("ProductionOrderPosID").lValue & _
						   " AND MainPosID=" & lProductionOrderID & _
						   " AND PlanningType=2")

				' Child positions (ParentID = this position) are finalized first, depth first,
				' before this position's own work plan is trimmed. A failing child stops the
				' whole walk with False, and the rows after it on this level are not
				' processed.
				If gbFinalizeProductionOrderPositions(oClientInfo, _
													  rsPO.Fields("ProductionOrderID").lValue, _
													  rsPO.Fields("ProductionOrderPosID").lValue, _
													  dtFinalizeDate) Then

					' Only work process positions own workplan positions with resource plans.
					If rsPO.Fields("ComponentPosTypeID").lValue = Components.PublicEnums.wfEnumComponentPosTypes.wfComponentPosWorkProcess Then

						rsWPP = grsGetDBRecordset(oClientInfo, "*", "tdWorkplanPositions", _
												"ProductionOrderPosID=" & rsPO.Fields("ProductionOrderPosID").lValue, _
												"", "")
						Do While Not rsWPP.EOF
							lPlanID = rsWPP.Fields("ResourcePlanID").lValue
							' ResourcePlanID 0 means the workplan position has no plan, and it
							' is left as it is.
							If lPlanID <> 0 Then
								rsRAL = grsGetDBRecordset(oClientInfo, "*", "tdResourceAllocation", "AllocationPlanID=" & lPlanID)
								' Each allocation of the plan is compared with dtFinalizeDate.
								' One starting at or after it is removed, one running across
								' it is cut to end at it, and one already ended stays. With a
								' finalize time of 10:00, a block 08:00–12:00 becomes
								' 08:00–10:00, a block 11:00–13:00 is removed and a block
								' 06:00–09:00 is kept.
								Do While Not rsRAL.EOF
									'Alle zukünftigen Allokationsblöcke löschen und aktuelle beenden
									If rsRAL.Fields("AllocFrom").dtValue >= dtFinalizeDate Then
										'Die gesamte Allokation aufheben
										objPln = New Resources.Planning()
										' A new Planning object is set up on the plan for each
										' allocation it removes.
										objPln.bInit(oClientInfo, lPlanID, "", 0)
										objPln.bRemoveFromAlloc(oClientInfo,
																rsRAL.Fields("AllocationPlanID").lValue,
																rsRAL.Fields("PlanningAllocationID").lValue,
																rsRAL.Fields("CalendarID").lValue)
									ElseIf rsRAL.Fields("AllocTo").dtValue >= dtFinalizeDate Then
										'Die Ressource laufend blockieren
										objCal = New Resources.Calendar
										' If the calendar entry cannot be loaded, the
										' allocation is left unchanged.
										If objCal.bInit(oClientInfo, rsRAL.Fields("CalendarID").lValue, rsRAL.Fields("AllocationID").lValue) Then
											objCal.AllocTo = dtFinalizeDate
											objCal.bMove(Resources.Calendar.wfEnumCalMoving.forwards)
										End If
									End If

									rsRAL.MoveNext()
								Loop
								rsRAL.Close()

								'Alle zukünftigen geplanten Blöcke löschen
								If rsWPP.Fields("StartDate").dtValue >= dtFinalizeDate Then
									' A workplan position starting at or after the date loses
									' its whole plan and its own row. One running across the
									' date only gets its EndDate set to it, and an ended one
									' is kept.
									objPln = New Resources.Planning()
									objPln.bInit(oClientInfo, lPlanID, "", 0)
									objPln.bDelete()
									glDBDelete(oClientInfo, "tdWorkplanPositions", "WorkplanPosID=" & rsWPP.Fields("WorkplanPosID").lValue)
								ElseIf rsWPP.Fields("EndDate").dtValue >= dtFinalizeDate Then
									'Arbeitsfolgeposition abschließen; - Bereinigung der Anzeige
									glDBUpdate(oClientInfo, "tdWorkplanPositions", _
											   "EndDate=" & gsDateTime2Sql(dtFinalizeDate), _
											   "WorkplanPosID=" & rsWPP.Fields("WorkplanPosID").lValue)
								End If
							End If
							rsWPP.MoveNext()
						Loop
						rsWPP.Close()
					End If
				Else
					bRetVal = False
					' Skips bRetVal = True so that the failure is returned.
					GoTo functionReturn
				End If

				rsPO.MoveNext()
			Loop

			bRetVal = True
		Catch e As Exception
			' Unlike gbFinalizeProductionOrder, errors here are logged and turned into False,
			' not rethrown.
			bRetVal = False
			oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.gbFinalizeProductionOrderPositions ID:" & lProductionOrderPosID & e.Message)
		Finally
			If rsPO IsNot Nothing Then rsPO.Close()
		End Try

functionReturn:
		Return bRetVal
	End Function


	''' -----------------------------------------------------------------------------
	''' <summary>
	'''   Ermittelt ob ein Fertigungsauftrag mit allen seinen Positionen abgeschlossen ist
	''' </summary>
	''' <param name="oClientInfo">Die ClientInfo</param>
	''' <param name="lProductionOrderID">Die ProductionOrderID des Fertigungsauftrages</param>
	''' <param name="lProductionOrderPosID">Optional, die ProductionOrderPos</param>
	''' <returns>True wenn ein Abschlusszustand gesetzt ist, sonst False.</returns>
	''' <remarks></remarks>
	''' <history>
	''' 	26.01.2006	Created
	''' </history>
	''' -----------------------------------------------------------------------------
	Public Shared Function gbIsProductionOrderStateFinal(ByVal oClientInfo As ClientInfo, _
													 ByVal lProductionOrderID As Integer, _
													 ByVal lProductionOrderPosID As Integer) As Boolean
		Dim lStateID As Integer

		Try
			If lProductionOrderPosID = 0 Then
				' Depends on a state flagged IsFinal, NoQuantity and IsOrderState; with none
				' configured the result is False. The order counts as final once that state
				' was recorded for it at least once.
				lStateID = glGetDBValue(oClientInfo, "StateID", "tdProductionStates", _
										"IsFinal=-1 AND NoQuantity=-1 AND IsOrderState=-1")
				If lStateID = 0 Then
					Return False
				Else
					If glGetDBCount(oClientInfo, "tdProductionOrderStates", _
								"StateID=" & lStateID & " AND ProductionOrderID=" & lProductionOrderID) _
									> 0 Then
						Return True
					End If
				End If
			Else
				' Same rule for positions, using the state flagged IsPosState instead of
				' IsOrderState.
				lStateID = glGetDBValue(oClientInfo, "StateID", "tdProductionStates", _
										"IsFinal=-1 AND NoQuantity=-1 AND IsPosState=-1")
				If lStateID = 0 Then
					Return False
				Else
					If glGetDBCount(oClientInfo, "tdProductionOrderPositionStates", _
								"StateID=" & lStateID & " AND ProductionOrderPosID=" & lProductionOrderPosID) _
									> 0 Then
						Return True
					End If
				End If
			End If
		Catch e As Exception
			Throw e
		End Try
		Return False
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''  Ermittelt für einen Fertigungsauftrag den letzten Zustand eines Mengenzustandes
	'''  mit spezifizierter Stückzahl 
	''' </summary>
	''' <param name="oClientInfo">Die ClientInfo</param>
	''' <param name="lProductionOrderID">Die ProductionOrderID des Fertigungsauftrages</param>
	''' <param name="lProductionOrderPosID">Die ProductionOrderPos</param>
	''' <param name="lStateID">Die StateID des gesuchten Status</param>
	''' <param name="cQuantity">Die Stückzahl</param>
	''' <returns>Die ID des letzten Mengenzustandes oder eines Status ohne Mengen darunter.</returns>
	''' <remarks></remarks>
	''' <history>
	''' 	26.01.2006	Created
	''' </history>
	''' -----------------------------------------------------------------------------
	Public Shared Function glGetProductionOrderProductionStateID(ByVal oClientInfo As ClientInfo, _
													 ByVal lProductionOrderID As Integer, _
													 ByVal lProductionOrderPosID As Integer, _
													 ByVal lStateID As Integer, _
													 ByVal cQuantity As Decimal) As Integer
		Dim rsPS As Recordset

		Try
			' A position ID other than 0 searches the position states; 0 searches the order
			' header states.
			If lProductionOrderPosID <> 0 Then
				' Only a state with exactly this quantity matches. Str always writes a period
				' as decimal separator, whatever the culture, plus a leading space for
				' non-negative numbers: 10.5 becomes " 10.5".
				rsPS = grsGetDBRecordset(oClientInfo, _
									"ProductionOrderPositionStateID AS ProductionStateID", _
									"tdProductionOrderPositionStates", _
									"ProductionOrderPosID=" & lProductionOrderPosID & _
									" AND StateID=" & lStateID & _
									" AND Quantity=" & Str(cQuantity), _
									"", "StateDate DESC")
			Else
				rsPS = grsGetDBRecordset(oClientInfo, _
									"ProductionOrderStateID AS ProductionStateID", _
									"tdProductionOrderStates", _
									"ProductionOrderID=" & lProductionOrderID & _
									" AND StateID=" & lStateID & _
									" AND Quantity=" & Str(cQuantity), _
									"", "StateDate DESC")
			End If
			' Rows come newest first (StateDate DESC), so the most recent matching state is
			' returned. With no row the function ends without a Return and yields 0, the same
			' as on error.
			If Not rsPS.EOF Then
				Return rsPS.Fields("ProductionStateID").lValue
			End If
		Catch e As Exception
			oClientInfo.LogSysEvent("Error in wfProductionOrders.Functions.glGetProductionOrderProductionStateID  ID:" & _
									lProductionOrderID & " PosID:" & lProductionOrderPosID & " - " & e.Message)
			Return 0
		End Try
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''   Ermittelt den letzten relevanten Status des Auftragskopfes oder einer Position
	''' </summary>
	''' <param name="oClientInfo">Die ClientInfo</param>
	''' <param name="lProductionOrderID">Die ProductionOrderID des Fertigungsauftrages</param>
	''' <param name="lProductionOrderPosID">Die ProductionOrderPosID</param>
	''' <param name="lLastStateID">Der letzte Status für die Mengenermittlungsoperation bei Mengenlosvorgängen</param>
	''' <returns>Die Zustands-ID der letzten gesetzten Status (fortgeschrittenster Status des Auftrages 
	'''          oder 0 wenn auf dem Auftrag nie ein Zustand gesetzt wurde).</returns>
	''' <remarks></remarks>
	''' <history>
	''' 	26.01.2007	Created
	''' </history>
	''' -----------------------------------------------------------------------------
	Public Shared Function glGetProductionOrderLastStateID(ByVal oClientInfo As ClientInfo, _
														   ByVal lProductionOrderID As Integer, _
														   ByVal lProductionOrderPosID As Integer, _
														   Optional ByVal lLastStateID As Integer = 0) As Integer
		' The trailing 0 is fixed here, so callers of this wrapper cannot set that argument.
		Return ProductionTools.ProductionTools.glGetProductionOrderLastStateID(oClientInfo, lProductionOrderID, lProductionOrderPosID, lLastStateID, 0)
	End Function

	''' -----------------------------------------------------------------------------
	''' <summary>
	'''   Ermittelt für den Kopfzustand bzw. einen Positionszustand des Fertigungsauftrags
	'''   den letzten Status der eine Freigabe einer Position nach sich zieht
	''' </summary>
	''' <param name="oClientInfo">Die ClientInfo</param>
	''' <param name="bIsPosState">Kennzeichen ob ein Kopfstatus ermittelt werden soll (False) oder ein Positionsstatus</param>
	''' <param name="lPosTypeID">Optional die ID eines Positionstyps für eine Kalkulationsposition</param>
	''' <returns>Die ZustandsID des letzten natürlichen Mengenrückmeldestatus mit Freigabe als Folgevorgang</returns>
	''' <remarks></remarks>
	''' <history>
	''' 	26.01.2006	Created
	'''   22.12.2016  PosTypeID ergänzt.
	''' </history>
	''' -----------------------------------------------------------------------------
	Public Shared Function glGetProductionOrderReleaseStateID(ByVal oClientInfo As ClientInfo, _
													   Optional ByVal bIsPosState As Boolean = False, _
													   Optional ByVal lPosTypeID As Integer = 0) As Integer
		Dim rsST As Recordset

		If bIsPosState = True Then
			' Only quantity states (NoQuantity=0) with IsRelease count. Sorted by StateIndex,
			' the first row, the one with the lowest index, is returned. Position states are
			' also filtered by PosTypeID, which defaults to 0.
			rsST = grsGetDBRecordset(oClientInfo, "StateID", "tdProductionStates", _
									 "IsPosState=-1 AND NoQuantity=0 AND IsRelease=-1 AND PosTypeID=" & lPosTypeID, "", "StateIndex")
		Else
			rsST = grsGetDBRecordset(oClientInfo, "StateID", "tdProductionStates", _
									 "IsOrderState=-1 AND NoQuantity=0 AND IsRelease=-1", "", "StateIndex")
		End If
		' -1 means no release state is configured for this kind of state.
		If rsST.EOF Then
			Return -1
		Else
			glGetProductionOrderReleaseStateID = rsST.Fields("StateID").lValue
			rsST.Close()
		End If
	End Function

	''' <summary>
	''' Reads every Item node of the XML and records its actual time and quantity on the given
	''' production order position state. The ID holds semicolon-separated parts: part 0 is the
	''' calendar ID, part 1 the component position state ID and part 3, when present, the
	''' employee ID. "12;345" gives employee 0; part 2 is not read here.
	''' </summary>
	Public Shared Function gbSetWorkProcessConfirms(ByVal oClientInfo As ClientInfo, _
													ByVal lProductionOrderPosStateID As Integer, _
											  	    ByVal oXML As Sys.XML.XmlDocument) As Boolean
		Dim xnItem As Sys.XML.XmlNode, xnVal As Sys.XML.XmlNode
		Dim lComponentPosStateID As Integer, lCalendarID As Integer, lEmployeeID As Integer
		Dim cQuantity As Decimal, cTimeActual As Decimal
		Dim strIDSplit() As String, strTimeUnit As String

		For Each xnItem In oXML.selectNodes("//Item")
			xnVal = xnItem.selectSingleNode("ID")
			If Not xnVal Is Nothing Then
				strIDSplit = Split(xnVal.text, ";")
				If UBound(strIDSplit) > 0 Then
					lCalendarID = CInt(strIDSplit(0))
					lComponentPosStateID = CInt(strIDSplit(1))
					If UBound(strIDSplit) > 2 Then
						lEmployeeID = CInt(strIDSplit(3))
					Else
						lEmployeeID = 0
					End If
				Else
					Continue For
				End If

				xnVal = xnItem.selectSingleNode("TimeActual")
				If Not xnVal Is Nothing Then
					' CDec parses with the current culture, so the decimal separator in the
					' XML must match it.
					cTimeActual = CDec(xnVal.text)
					xnVal = xnItem.selectSingleNode("Quantity")
					If Not xnVal Is Nothing Then
						cQuantity = CDec(xnVal.text)
						xnVal = xnItem.selectSingleNode("TimeUnits")
						If Not xnVal Is Nothing Then
							strTimeUnit = xnVal.text
							'Die Zeiteinheit in eine Basiszeiteinheit umwandeln.
							cTimeActual = gcBaseTimeValue(oClientInfo, cTimeActual, strTimeUnit)
							' Items with a quantity of 0 or less record no time.
							If cQuantity > 0 Then
								' Start and end are passed as empty DateTime values
								' (DateTime.MinValue); only the duration and the quantity
								' carry data.
								gbSetProductionOrderPosStateTime(oClientInfo, lComponentPosStateID, lProductionOrderPosStateID,
																New System.DateTime, New System.DateTime, cTimeActual, cQuantity, 0)
							End If
						End If
					End If
				End If
			End If
		Next
		Return True
	End Function

#End Region

End Class
