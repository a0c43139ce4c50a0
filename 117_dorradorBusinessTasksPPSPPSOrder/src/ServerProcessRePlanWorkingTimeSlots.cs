using System;
using System.Collections.Generic;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Resources;
using dorrador.BusinessTasks.PPS.PPSOrders;
using dorrador.BusinessTasks.Stock.StockMain;

namespace dorrador.BusinessTasks.PPS.PPSOrderTools
{
    /// <summary>
    /// Server process that re-plans the current user's rows in tsTempPPSPlanning. Each item is one
    /// EntryID; a forward move is tried first, and the backward check runs only when no forward
    /// date is found.
    /// </summary>
    public class ServerProcessRePlanWorkingTimeSlots : IServerProcess
    {
        public ServerProcessRePlanWorkingTimeSlots()
        {
            
        }

		#region IServerProcess-Interface

		/// <summary>
		/// Diese Prozedur wird am Beginn jeder Prozessausführung aufgerufen.
		/// </summary>
		/// <param name="oClientInfo"> Clientinformationen </param>
		/// <param name="sParams">Parameterzeichenfolge die dem Prozess zur Ausführung übergeben wird. Format: "parameter1=wert;parameter2=wert;"</param>
		/// <param name="oParams">Parameter die dem Prozess zur Ausführung übergeben werden.</param>
		/// <returns> False, wenn der Prozess abgebrochen werden soll. </returns>
		public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
		{
			return true;
		}

		/// <summary>
		/// Diese Prozedur wird am Ende der Ausführung des Prozesses aufgerufen.
		/// </summary>
		/// <param name="oClientInfo"> Clientinformationen </param>
		/// <param name="sParams">Parameterzeichenfolge die dem Prozess zur Ausführung übergeben wird. Format: "parameter1=wert;parameter2=wert;"</param>
		/// <param name="bCancel">Wenn true wird der Prozess abgebrochen.</param>
		/// <returns> False, wenn beim Ausführen Fehler aufgetreten sind. </returns>
		public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
		{
			return true;
		}


		/// <summary>
		/// Diese Prozedur wird nach der BeforeExecute-Funktion aufgerufen. Hier sollte die Liste der abzuarbeitenden Elemente zusammengestellt werden.
		/// </summary>
		/// <param name="oClientInfo"> Clientinformationen </param>
		/// <param name="sParams">Parameterzeichenfolge die dem Prozess zur Ausführung übergeben wird. Format: "parameter1=wert;parameter2=wert;"</param>
		/// <param name="sItemList">Dieser Parameter sollte mit dem Strichpunkt getrennte Liste der abzuarbeitenden Elemente erhalten. Die Elemente können auch hierachisch gegliedert werden (getrennt durch Schrägstrich).</param>
		/// <returns> False wenn beim Zusammenstellen oder vorbereiten schwere Fehler aufgetreten sind. </returns>
		public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
		{
			// Collects every temp planning row of the current user as a semicolon-separated list
			// of EntryIDs. An empty result yields an empty list, so no item is processed.
			FastRecordset rsItems = new FastRecordset();
			FastString fsItemList = new FastString();
			bool bFirst = true;
			QueryParams oParams = new QueryParams();
			oParams.AddParam("UserInitials", oClientInfo.oClientProperties.sCurrentUser);
			// Sorting by AllocFrom ascending makes earlier rows get re-planned first. Later rows
			// then see the already updated AllocTo values of their predecessors when they query
			// tsTempPPSPlanning.
			rsItems = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "EntryID", "tsTempPPSPlanning", "UserInitials=@UserInitials", oParams, "", "AllocFrom ASC");
			while (!rsItems.EOF)
			{
				if (bFirst) bFirst = false; else fsItemList.bAppend(";");
				fsItemList.bAppend(rsItems[0].sValue);
				rsItems.MoveNext();
			}
			sItemList = fsItemList.sString;
			return true;
		}

		/// <summary>
		/// Diese Prozedur wird vor der BeforeExecute-Funktion aufgerufen. Hier sollten Vorbereitungsarbeiten ausgeführt werden.
		/// </summary>
		/// <param name="oClientInfo"> Clientinformationen </param>
		/// <param name="sParams">Parameterzeichenfolge die dem Prozess zur Ausführung übergeben wird. Format: "parameter1=wert;parameter2=wert;"</param>
		/// <param name="oParams">Parameter die dem Prozess zur Ausführung übergeben werden.</param>
		/// <returns> False, wenn der Prozess abgebrochen werden soll. </returns>
		public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
		{
			return true;
		}

		/// <summary>
		/// Diese Prozedur wird vor der Ausführung des Prozesses aufgerufen.
		/// </summary>
		/// <param name="oClientInfo"> Clientinformationen </param>
		/// <param name="sParams">Parameterzeichenfolge die dem Prozess zur Ausführung übergeben wird. Format: "parameter1=wert;parameter2=wert;"</param>
		/// <returns> False, wenn beim Ausführen Fehler aufgetreten sind. </returns>
		public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
		{
			// Resources are cleared only when the PPS property ResetResourcesForPlanning is
			// non-zero. The forward and backward checks then pick a fresh resource from the group
			// or catalog.
			bool bResetResources = PPSOrderFunctions.glGetPPSProperty(oClientInfo, "ResetResourcesForPlanning") != 0;
			if (bResetResources)
			{
				string sWhere;
                QueryParams oParams = new QueryParams();
                oParams.AddParam("UserInitials", oClientInfo.oClientProperties.sCurrentUser);
                sWhere = "UserInitials=@UserInitials";
				sWhere = DataTools.gsClauseAnd(sWhere, "IsStarted=0");
				sWhere = DataTools.gsClauseAnd(sWhere, "(ResourceGroupID<>0 OR ResourceCatalogID<>0)");
				sWhere = DataTools.gsClauseAnd(sWhere, "IsReadOnly=0");
				// This must run before ResourceID is zeroed. It keeps the previous assignment of
				// every row of the user in TempResourceID, including started and read-only rows.
				DataMethods2.glDBUpdatePQ(oClientInfo, "tsTempPPSPlanning", "TempResourceID=ResourceID", "UserInitials=@UserInitials", oParams);
				// Only unstarted, writable rows that have a resource group or catalog lose their
				// ResourceID. Rows with a fixed resource keep it, because there is nothing to
				// choose from.
				DataMethods2.glDBUpdatePQ(oClientInfo, "tsTempPPSPlanning", "ResourceID=0", sWhere, oParams);
			}
			return true;
		}

		/// <summary>
		/// Diese Prozedur wird für jedes Element der Liste aufgerufen die in der bGetItemList-Prozedur gefüllt wurde.
		/// 
		/// Die Planungspositionen sollen von Start auf Vorwärts- und/oder Rückwärts geprüft werden.
		/// 
		/// Dabei gibt es 4 zu prüfende Gründe aufgrund derer der AllocFrom-Wert VorwärtsVerschaben werden soll
		/// 
		/// 1. Wenn die Ressource besetzt ist, dann muss der AllocFrom-Wert der nächsten freien Zeit nach dem letzten Auftrag verschaben werden.
		/// 2. Wenn die Ressource nicht besetzt ist aber nicht verfügbar, dann muss der AllocFrom-Wert bis zur nächsten freien Zeit verschaben.
		/// 3. Der AllocFrom-Wert sollte nicht vor dem letzten AllocTo-Wert des Arbeitsganges im Auftrag sein.
		/// 4. Wenn noch keine Ressource für die Position zugewiesen wurde, muss geprüft werden ob eine im Ressourcengruppe oder Ressourcenkatalog existiert. Wenn nicht, auf nächste AllocFrom verschaben
		/// 
		/// Wenn der AllocFrom-Wert VorwärtsVerschaben werden muss, dann muss dieselbe Prüfung für alle parallellaufenenden Abeitsgänge durchgeführt werden.
		/// 
		/// Soll der Auftrag nicht VorwärtsVerschaben werden, wird eine gleichartige Prüfung zum rückwärts Verschaben durchgeführt.
		/// </summary>
		/// <param name="oClientInfo"> Clientinformationen </param>
		/// <param name="sParams">Parameterzeichenfolge die dem Prozess zur Ausführung übergeben wird. Format: "parameter1=wert;parameter2=wert;"</param>
		/// <param name="oParams">Parameter die dem Prozess zur Ausführung übergeben werden.</param>
		/// <param name="sItemID">Die ID der zu verarbeitenden Auftragsposition.</param>
		/// <returns> False wenn ein Fehler aufgetreten ist. </returns>
		public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
		{
			// The item ID is the EntryID built in bGetItemList.
			int lEntryID = DataTypeFunctions.glCInt(sItemID);
			Recordset rsPos;
            QueryParams oParamsQry = new QueryParams();
            oParamsQry.AddParam("EntryID", lEntryID);
            rsPos = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", "tsTempPPSPlanning", "EntryID=@EntryID", oParamsQry, "", "");

			// A missing row reports failure, while a started operation is left untouched and
			// counts as success.
			if (rsPos.EOF)
				return false;
			else if (rsPos["IsStarted"].bValue)
				return true;
			else
			{
				DateTime dtNewAllocFrom = DataTypeFunctions.dtNull;

				// DataTypeFunctions.dtNull is the "no move" result of both checks. The backward
				// check is consulted only when the forward check declines.
				dtNewAllocFrom = mdtCheckMoveForward(oClientInfo, rsPos);
				if (dtNewAllocFrom == DataTypeFunctions.dtNull)
					dtNewAllocFrom = mdtCheckMoveBackward(oClientInfo, rsPos);

				if (dtNewAllocFrom != DataTypeFunctions.dtNull)
				{
                    // oParamsQry already carries EntryID from the lookup above, so the update
                    // targets the same row.
                    oParamsQry.AddParamDateTime("AllocFrom", dtNewAllocFrom);
                    // The end is always recomputed as start plus AllocAmount seconds, so the
                    // duration is kept. Example: AllocFrom 08:00:00 with AllocAmount 5400 gives
                    // AllocTo 09:30:00. If the backward check picked a resource, rsPos holds the
                    // AllocAmount it just wrote.
                    oParamsQry.AddParamDateTime("AllocTo", dtNewAllocFrom.AddSeconds(rsPos["AllocAmount"].lValue));
                    DataMethods2.glDBUpdatePQ(oClientInfo, "tsTempPPSPlanning", "AllocFrom=@AllocFrom,AllocTo=@AllocTo", "EntryID=@EntryID", oParamsQry);
				}
			}

			return true;
		}

		#endregion

		#region privateProcedures

		/// <summary>
		/// Es wird geprüft, ob die Position VorwärtsVerschoben werden soll. Wenn ja, auf welchen Datum.
		/// </summary>
		/// <returns> Der neue dtAllocFrom-Wert. </returns>
		private DateTime mdtCheckMoveForward(ClientInfo oClientInfo, Recordset rsPos)
		{
			FastRecordset rsPos2 = new FastRecordset();
            FastRecordset rsPos3 = new FastRecordset();
            QueryParams oParams = new QueryParams();
			decimal cAvailableQuantity;
			int lNewResourceID = 0;
            oParams.AddParamInt("EntryID", rsPos["EntryID"].lValue);
            oParams.AddParamInt("ResourceID", rsPos["ResourceID"].lValue);
            oParams.AddParamInt("ResourceGroupID", rsPos["ResourceGroupID"].lValue);
            oParams.AddParamDateTime("AllocFrom", rsPos["AllocFrom"].dtValue);
            oParams.AddParamDateTime("AllocTo", rsPos["AllocTo"].dtValue);
            oParams.AddParamInt("PPSOrderPosTimeID", rsPos["PPSOrderPosTimeID"].lValue);
            oParams.AddParamInt("PPSOrderPosID", rsPos["PPSOrderPosID"].lValue);
            oParams.AddParamInt("PPSOrderID", rsPos["PPSOrderID"].lValue);
            oParams.AddParamDateTime("TempAllocFrom", rsPos["TempAllocFrom"].dtValue);
            oParams.AddParam("UserInitials", oClientInfo.oClientProperties.sCurrentUser);

			// With an assigned resource, the predecessor is searched by TempAllocFrom against the
			// current AllocFrom on the same resource.
			if (rsPos["ResourceID"].lValue > 0)
			{
				rsPos2 = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "TOP 1 EntryID,AllocFrom,AllocTo,AllocAmount", "tsTempPPSPlanning", "ResourceID=@ResourceID AND TempAllocFrom<@AllocFrom AND UserInitials=@UserInitials", oParams, "", "TempAllocFrom DESC");
				if (rsPos2.EOF)
					return DataTypeFunctions.dtNull;

				// The predecessor on the resource still runs past this row's start, so a forward
				// move is not possible here.
				if (rsPos2[2].dtValue > rsPos["AllocFrom"].dtValue)
					return DataTypeFunctions.dtNull;
			}
			else
			{
				rsPos2 = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "TOP 1 EntryID,AllocFrom,AllocTo,AllocAmount", "tsTempPPSPlanning", "TempAllocFrom<@TempAllocFrom AND PPSOrderID=@PPSOrderID AND UserInitials=@UserInitials", oParams, "", "TempAllocFrom DESC");
				if (rsPos2.EOF)
					return DataTypeFunctions.dtNull;
			}

			// This is the previous operation of the same order. The row must not start before that
			// operation ends, so the move is refused when it ends at or after the current
			// AllocFrom.
			rsPos3 = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "TOP 1 EntryID,AllocFrom,AllocTo,AllocAmount", "tsTempPPSPlanning", "TempAllocFrom<@TempAllocFrom AND PPSOrderID=@PPSOrderID AND UserInitials=@UserInitials", oParams, "", "TempAllocFrom DESC");
			if (!rsPos3.EOF && rsPos3[2].dtValue >= rsPos["AllocFrom"].dtValue)
				return DataTypeFunctions.dtNull;

			if (rsPos["ResourceID"].lValue > 0)
			{
				// The interval checked starts one second after the predecessor's AllocTo and spans
				// the row's AllocAmount. The row's AllocAmount must fit into the
				// availability found there.
				cAvailableQuantity = ToolFunctions.gdGetAvailableAmountInIntervall(oClientInfo, rsPos["ResourceID"].lValue, rsPos2[2].dtValue.AddSeconds(1), rsPos2[2].dtValue.AddSeconds((double)rsPos["AllocAmount"].lValue + 1), "100", true, true, rsPos["AllocationPlanID"].lValue, false);
				if (cAvailableQuantity < rsPos["AllocAmount"].cValue)
					return DataTypeFunctions.dtNull;
			}
			else if (PPSOrderFunctions.glGetPPSProperty(oClientInfo, "ResetResourcesForPlanning") != 0
					&& (rsPos["ResourceGroupID"].lValue > 0 || rsPos["ResourceCatalogID"].lValue > 0))
			{
				// A candidate resource is searched only when resources were reset for planning and
				// the row has a group or catalog. A result of 0 means none is free, so no move is
				// made.
				lNewResourceID = mlGetPosResourceForForwarding(oClientInfo, rsPos, rsPos2[2].dtValue.AddSeconds(1));
				if (lNewResourceID == 0)
					return DataTypeFunctions.dtNull;
			}
           
			// A result of zero or less means at least one stock component is short at the new
			// start, which blocks the move.
			cAvailableQuantity = mcGetAvailableQuantity(oClientInfo, rsPos, rsPos2[2].dtValue.AddSeconds(1), oParams);
			if (cAvailableQuantity <= 0)
				return DataTypeFunctions.dtNull;
			else
			{
				if (lNewResourceID > 0)
				{
					// The chosen resource is written to the record and to the table only after all
					// checks passed, so a declined move leaves ResourceID unchanged.
					rsPos["ResourceID"].Value = lNewResourceID;
					oParams.AddParam("NewResourceID", lNewResourceID);
					DataMethods2.glDBUpdatePQ(oClientInfo, "tsTempPPSPlanning", "ResourceID=@NewResourceID", "EntryID=@EntryID", oParams);
				}

				// The new start is one second after the predecessor's end. Example: a predecessor
				// ending at 10:00:00 gives 10:00:01.
				return rsPos2[2].dtValue.AddSeconds(1);
			}
		}

		/// <summary>
		/// Es wird geprüft, ob die Position RückwärtsVerschoben werden soll. Wenn ja, auf welchen Datum.
		/// </summary>
		/// <returns> Der neue dtAllocFrom-Wert. </returns>
		private DateTime mdtCheckMoveBackward(ClientInfo oClientInfo, Recordset rsPos)
		{
			FastRecordset rsPos2 = new FastRecordset();
            FastRecordset rsPos3;
            QueryParams oParams = new QueryParams();
            DateTime dtAvDate;
			int lNewResourceID = 0;

            oParams.AddParamInt("EntryID", rsPos["EntryID"].lValue);
            oParams.AddParamInt("ResourceID", rsPos["ResourceID"].lValue);
            oParams.AddParamInt("ResourceGroupID", rsPos["ResourceGroupID"].lValue);
            oParams.AddParamDateTime("AllocFrom", rsPos["AllocFrom"].dtValue);
            oParams.AddParamDateTime("AllocTo", rsPos["AllocTo"].dtValue);
            oParams.AddParamInt("PPSOrderPosTimeID", rsPos["PPSOrderPosTimeID"].lValue);
            oParams.AddParamInt("PPSOrderPosID", rsPos["PPSOrderPosID"].lValue);
            oParams.AddParamInt("PPSOrderID", rsPos["PPSOrderID"].lValue);
            oParams.AddParamDateTime("TempAllocFrom", rsPos["TempAllocFrom"].dtValue);
            oParams.AddParam("UserInitials", oClientInfo.oClientProperties.sCurrentUser);

			if (rsPos["ResourceID"].lValue > 0)
                rsPos2 = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "TOP 1 EntryID,AllocFrom,AllocTo,AllocAmount", "tsTempPPSPlanning", "ResourceID=@ResourceID AND TempAllocFrom<@AllocFrom AND UserInitials=@UserInitials", oParams, "", "TempAllocFrom DESC");
			else
                rsPos2 = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "TOP 1 EntryID,AllocFrom,AllocTo,AllocAmount", "tsTempPPSPlanning", "TempAllocFrom<@TempAllocFrom AND PPSOrderID=@PPSOrderID AND UserInitials=@UserInitials", oParams, "", "TempAllocFrom DESC");

			DateTime dtNewAllocFrom;
			// Without a predecessor, the current start is the base, and the row is never pulled
			// earlier than its AllocFrom.
			if (rsPos2.EOF)
				dtNewAllocFrom = rsPos["AllocFrom"].dtValue;
			else
				dtNewAllocFrom = rsPos2[2].dtValue;

			if (dtNewAllocFrom < rsPos["AllocFrom"].dtValue)
				dtNewAllocFrom = rsPos["AllocFrom"].dtValue;

			rsPos3 = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "TOP 1 EntryID,AllocFrom,AllocTo,AllocAmount", "tsTempPPSPlanning", "TempAllocFrom<@TempAllocFrom AND PPSOrderID=@PPSOrderID AND UserInitials=@UserInitials", oParams, "", "TempAllocFrom DESC");
			// The end of the previous step of the same order pushes the start later when it is not
			// before it.
			if (!rsPos3.EOF && rsPos3[2].dtValue >= dtNewAllocFrom)
				dtNewAllocFrom = rsPos3[2].dtValue;

			// This pushes the start to the date when all stock components are expected to be
			// available, or when their procurement time allows.
			dtAvDate = mdtGetNextAvailableQuantityDate(oClientInfo, rsPos, dtNewAllocFrom, oParams);
			if (dtAvDate > dtNewAllocFrom)
				dtNewAllocFrom = dtAvDate;

			if (rsPos["ResourceID"].lValue > 0)
			{
				// The row is moved to the start of the assigned resource's working time on its
				// day (121 gives it as a time of day), unless that lies before the computed start.
				dtAvDate = dtNewAllocFrom.Date + ToolFunctions.gdtGetAvailableBoundaryDate(oClientInfo, rsPos["ResourceID"].lValue, dtNewAllocFrom, true, false, 100).TimeOfDay;
				if (dtAvDate > dtNewAllocFrom)
					dtNewAllocFrom = dtAvDate;
			}
			else if (PPSOrderFunctions.glGetPPSProperty(oClientInfo, "ResetResourcesForPlanning") != 0
					&& (rsPos["ResourceGroupID"].lValue > 0 || rsPos["ResourceCatalogID"].lValue > 0))
			{
				DateTime dtNewEndDate = DataTypeFunctions.dtNull;
				// dtNewAllocFrom is passed by ref and is overwritten with the chosen start. When
				// lNewResourceID stays 0, it comes back as the method's dtNull end value, so the
				// comparison below then returns dtNull.
				mGetPosResourceBackwarding(oClientInfo, rsPos, dtNewAllocFrom, ref lNewResourceID, ref dtNewAllocFrom, ref dtNewEndDate);

				if (lNewResourceID > 0)
				{
					// The duration becomes the calendar span from the chosen start to the chosen
					// end in seconds, which can differ from the pure working Duration.
					rsPos["AllocAmount"].Value = (dtNewEndDate - dtNewAllocFrom).TotalSeconds;
                    oParams.AddParam("NewResourceID", lNewResourceID);
                    oParams.AddParam("AllocAmount", rsPos["AllocAmount"].lValue);
                    DataMethods2.glDBUpdatePQ(oClientInfo, "tsTempPPSPlanning", "ResourceID=@NewResourceID,AllocAmount=@AllocAmount", "EntryID=@EntryID", oParams);
				}
			}

			if (dtNewAllocFrom > rsPos["AllocFrom"].dtValue)
				return dtNewAllocFrom;
			else
				return DataTypeFunctions.dtNull;
		}

		/// <summary>
		/// Ermittelt den Lagerbestand des Produktes abzüglich der bis dahin entstehenden Bedarfe.
		/// </summary>
		/// <param name="rsPos">Die zu überprüfende Auftragsposition.</param>
		private decimal mcGetAvailableQuantity(ClientInfo oClientInfo, Recordset rsPos, DateTime dtPlanningDate, QueryParams oQueryParams)
		{
			FastRecordset rsPos2;
			decimal cAvailableQuantity = decimal.MaxValue, cQuantity;
			bool bInHistory = false, bConfirmed = false, bAll = false;
			string sWhere = "";

			oQueryParams.AddParam("PlanningDate", dtPlanningDate);
			oQueryParams.AddParam("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);

			sWhere = "DeliveryDate<=@PlanningDate";
			// The position's own planning entry of type 6 is excluded, so its own demand does not
			// count against it.
			sWhere = DataTools.gsClauseAnd(sWhere, "NOT (MainPosID=@PPSOrderID AND OrderPosID=@PPSOrderPosID AND PlanningType=6)");
			// bInHistory, bConfirmed and bAll are fixed to false here. Therefore only types 0 and
			// 6 within the client's division are counted.
			if (bInHistory)
			{
				if (bConfirmed)
					sWhere = DataTools.gsClauseAnd(sWhere, "EXISTS(PlanningType=0 OR (PlanningType IN (1,6) AND IsConfirmed<>0))");
				else
					sWhere = DataTools.gsClauseAnd(sWhere, "PlanningType IN (0,1,6)");
			}
			else
			{
				if (bConfirmed)
					sWhere = DataTools.gsClauseAnd(sWhere, "EXISTS(PlanningType=0 OR (PlanningType=6 AND IsConfirmed<>0))");
				else
					sWhere = DataTools.gsClauseAnd(sWhere, "PlanningType IN (0,6)");
			}
			if (!bAll)
				sWhere = DataTools.gsClauseAnd(sWhere, "DivisionNr=@DivisionNr");


			rsPos2 = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "pop.ReferenceKeyID,pop.ReferenceKeyVariantID,pop.BaseQuantity,pop.BaseUnit", "tdPPSOrderPositions pop INNER JOIN tdProducts p ON pop.ReferenceKeyID=p.ProductID",
														"p.ProductType IN (SELECT ProductTypeID FROM tdProductTypes WHERE IsStock<>0) AND pop.ExternalProduction=1 AND pop.ComponentPosTypeID=2 AND pop.PPSOrderID=@PPSOrderID AND pop.ParentPosID=@PPSOrderPosID",
														oQueryParams, "", "OrderPosIndex ASC");
			while (!rsPos2.EOF)
			{
				oQueryParams.AddParam("ProductID", rsPos2[0].lValue);
				oQueryParams.AddParam("VariantID", rsPos2[1].lValue);
				// SUM returns 0 when no planning rows exist, so stock alone decides.
				cQuantity = DataMethods.gcGetDBValuePQ(oClientInfo, "SUM(Quantity)", "tdProductPlanning", DataTools.gsClauseAnd(sWhere, "ProductID=@ProductID AND VariantID=@VariantID"), oQueryParams, 0);

				decimal cAvQty = StockProductInfo.gcGetProductStock(oClientInfo, rsPos2[0].lValue, rsPos2[1].lValue, rsPos2[3].sValue);
				if (cAvQty - cQuantity < cAvailableQuantity)
					cAvailableQuantity = cAvQty - cQuantity;

				// Once any component is at or below zero, the result cannot get better. The loop
				// stops, but the per-product parameters are still removed so that the caller's
				// shared parameter object stays clean.
				if (cAvailableQuantity <= decimal.Zero)
				{
					oQueryParams.RemoveParam("ProductID");
					oQueryParams.RemoveParam("VariantID");
					break;
				}
				oQueryParams.RemoveParam("ProductID");
				oQueryParams.RemoveParam("VariantID");
				rsPos2.MoveNext();
			}

			oQueryParams.RemoveParam("PlanningDate");
			oQueryParams.RemoveParam("DivisionNr");

			return cAvailableQuantity;
		}


		/// <summary>
		/// 
		/// Ermittelt den nächsten Zeitpunkt, zu dem sich der Lagerbestand des zugewiesenen Produktes erhöhen wird abzüglich der bis dahin entstehenden Bedarfe.
		/// 
		/// Von dem Datum dtPlanningStartDate wird geprüft ob zu jedem Komponentenprodukt die Menge der Auftragsposition verfügbar ist.
		/// 
		/// Dabei werden Planungen einbezogen, die vor dem Bestimmungszeitpunkt liegen.
		/// 
		/// Wenn dies nicht der Fall ist, wird das nächste Liefertermin von dort aus betrachtet. Wenn der Lieferzeitpunkt verschoben wird, wird 
		/// auch die Liefertermine anderer geprüfter Komponenten angepasst.
		/// 
		/// Wenn die Verfügbarkeit der Komponenten bei keinen Lieferzeitpunkt gewährleistet werden kann, wird der Liefertermin der Wareneingangsbestellungen einbezogen.
		/// 
		/// Es wird auch geprüft, ob die Beschaffungszeit der Produktkomponente zum Zeitpunkt der neuen Bewertung noch gewährleistet werden kann. Wenn nicht,
		/// wird das Datum entsprechend angepasst.
		/// </summary>
		/// <param name="rsPos">Die zu überprüfende Auftragsposition.</param>
		private DateTime mdtGetNextAvailableQuantityDate(ClientInfo oClientInfo, Recordset rsPos, DateTime dtPlanningStartDate, QueryParams oQueryParams)
		{
			FastRecordset rsPos2;
			decimal cAvailableQuantity;
			bool bInHistory = false, bConfirmed = false, bAll = false;
			string sWhere = "";
            QueryParams oParams = new QueryParams();

            oParams.AddParamDateTime("PlanningStartDate", dtPlanningStartDate);
            oParams.AddParam("PPSOrderID", rsPos["PPSOrderID"].lValue);
            oParams.AddParam("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);
            oParams.AddParam("PPSOrderPosID", rsPos["PPSOrderPosID"].lValue);

            // A type 6 planning entry is dated by the temp plan's AllocFrom when it has one, and
            // by its DeliveryDate otherwise.
            sWhere = "ISNULL(tmp.AllocFrom,pp.DeliveryDate)<@PlanningStartDate";
			// Unlike mcGetAvailableQuantity, this excludes all type 6 entries of the same order,
			// not just those of this position.
			sWhere = DataTools.gsClauseAnd(sWhere, "NOT (MainPosID=@PPSOrderID AND PlanningType=6)");
			if (bInHistory)
			{
				if (bConfirmed)
					sWhere = DataTools.gsClauseAnd(sWhere, "EXISTS(PlanningType=0 OR (PlanningType IN (1,6) AND IsConfirmed<>0))");
				else
					sWhere = DataTools.gsClauseAnd(sWhere, "PlanningType IN (0,1,6)");
			}
			else
			{
				if (bConfirmed)
					sWhere = DataTools.gsClauseAnd(sWhere, "EXISTS(PlanningType=0 OR (PlanningType=6 AND IsConfirmed<>0))");
				else
					sWhere = DataTools.gsClauseAnd(sWhere, "PlanningType IN (0,6)");
			}
			if (!bAll)
				sWhere = DataTools.gsClauseAnd(sWhere, "DivisionNr=@DivisionNr");


			rsPos2 = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "pop.ReferenceKeyID,pop.ReferenceKeyVariantID,pop.BaseQuantity,pop.BaseUnit", "tdPPSOrderPositions pop INNER JOIN tdProducts p ON pop.ReferenceKeyID=p.ProductID",
														"p.ProductType IN (SELECT ProductTypeID FROM tdProductTypes WHERE IsStock<>0) AND pop.ExternalProduction=1 AND pop.ComponentPosTypeID=2 AND pop.PPSOrderID=@PPSOrderID AND pop.ParentPosID=@PPSOrderPosID",
														oParams, "", "OrderPosIndex ASC");
			while (!rsPos2.EOF)
			{
				oParams.AddParam("ProductID", rsPos2[0].lValue);
				oParams.AddParam("VariantID", rsPos2[1].lValue);
				decimal cQuantity = DataMethods.gcGetDBValuePQ(oClientInfo, "SUM(pp.Quantity)", "tdProductPlanning pp LEFT JOIN tsTempPPSPlanning tmp ON pp.PlanningType=6 AND pp.MainPosID=tmp.PPSOrderID",
																			DataTools.gsClauseAnd(sWhere, "pp.ProductID=@ProductID AND pp.VariantID=@VariantID"), oParams, 0);
				decimal cAvQty = StockProductInfo.gcGetProductStock(oClientInfo, rsPos2[0].lValue, rsPos2[1].lValue, rsPos2[3].sValue);
				cAvailableQuantity = cAvQty - cQuantity;

				// Only a component whose available quantity is below the position's BaseQuantity
				// triggers the search for a later date.
				if (cAvailableQuantity < rsPos2[2].cValue)
				{
					bool bContinue = false;

					string sWhere2 = "DeliveryDate>@PlanningStartDate";
					sWhere2 = DataTools.gsClauseAnd(sWhere2, "ProductID=@ProductID");
					sWhere2 = DataTools.gsClauseAnd(sWhere2, "VariantID=@VariantID");
					sWhere2 = DataTools.gsClauseAnd(sWhere2, "PlanningType IN (0,1,6)");
					if (!bAll)
						sWhere2 = DataTools.gsClauseAnd(sWhere2, "DivisionNr=@DivisionNr");
					FastRecordset rsPos3 = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "DeliveryDate,Quantity", "tdProductPlanning", sWhere2, oParams, "", "DeliveryDate ASC,PlanningID ASC");
					while (!rsPos3.EOF)
					{
						cAvailableQuantity = cAvailableQuantity - rsPos3[1].cValue;
						if (cAvailableQuantity >= rsPos2[2].cValue)
						{
							// The date only ever moves later. A matching delivery that is not
							// after the current date leaves it unchanged, and the search
							// continues.
							if (dtPlanningStartDate < rsPos3[0].dtValue)
							{
								dtPlanningStartDate = rsPos3[0].dtValue;
								bContinue = true;
								break;
							}
						}
						rsPos3.MoveNext();
					}

					if (!bContinue)
					{
						// ProcurementTime is read in days, and 0 is used when the product row has
						// no value.
						decimal cProcTime = DataMethods.gcGetDBValuePQ(oClientInfo, "ProcurementTime", "tdProducts", "ProductID=@ProductID", oParams, 0);
						DateTime dtDate = dtPlanningStartDate;
						DateTime dtSystem = DateTime.Now;
						dtSystem = dtSystem.AddDays((double)cProcTime);
						// Example: with ProcurementTime 3 and now Monday 14:00, any date before
						// Thursday is moved to Thursday 00:00. Dates already later stay as they
						// are.
						if (dtDate < dtSystem.Date)
						{
							dtSystem = DateTime.Now;
							dtSystem = dtSystem.AddDays((double)cProcTime);
							dtPlanningStartDate = dtSystem.Date;
						}
					}
				}

				rsPos2.MoveNext();
			}

			return dtPlanningStartDate;
		}


		/// <summary>
		/// Ermittelt für die einzuplanende Position eine Ressource mit ihrer StartAllocDate. Routine kommt bei Rückwärtsplanung zu Anwendung.
		/// </summary>
		/// <param name="rsPos">Die zu überprüfende Auftragsposition.</param>
		private void mGetPosResourceBackwarding(ClientInfo oClientInfo, Recordset rsPos, DateTime dtActStartDate, ref int lNewResourceID, ref DateTime dtNewStartDate, ref DateTime dtNewEndDate)
		{
			FastRecordset rsPos2 = new FastRecordset(), rsPos3;
			PPSResource oPPSResource;
			System.DateTime dtStartDate, dtEndDate;
			decimal cAvailableAmount, cRemainingDuration;
			int idx;

            QueryParams oParams = new QueryParams();
            oParams.AddParam("ResourceGroupID", rsPos["ResourceGroupID"].lValue);
            oParams.AddParam("ResourceCatalogID", rsPos["ResourceCatalogID"].lValue);
            oParams.AddParam("UserInitials", oClientInfo.oClientProperties.sCurrentUser);
            oParams.AddParam("PPSOrderPosID", rsPos["PPSOrderPosID"].lValue);
			// When both a group and a catalog are set, the catalog list replaces the group list.
			if (rsPos["ResourceGroupID"].lValue > 0)
				rsPos2 = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "ResourceID", "tdResources", "InActive=0 AND ResourceGroupID=@ResourceGroupID", oParams);

			if (rsPos["ResourceCatalogID"].lValue > 0)
			{
				int lResourceID2;
				FastRecordset rsPos4;

				// The resource already held by this position in the user's plan is put first, then
				// the other catalog resources, with that resource excluded so it is not listed
				// twice.
				lResourceID2 = DataMethods.glGetDBValuePQ(oClientInfo, "ResourceID", "tsTempPPSPlanning", "UserInitials=@UserInitials AND PPSOrderPosiD=@PPSOrderPosID", oParams, 0);
                oParams.AddParam("ResourceID", lResourceID2);
                rsPos4 = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "ResourceID", "tdResourceCatalogResources", "ResourceCatalogID=@ResourceCatalogID AND ResourceID<>@ResourceID", oParams);
				rsPos2 = DataMethods.gfrsGetFastRecordset(oClientInfo, "ResourceID", "tdResourceCatalogResources", "1=2");
				if (lResourceID2 != 0)
				{
					rsPos2.AddNew();
					rsPos2.SetValue(0, lResourceID2);
				}

				while (!rsPos4.EOF)
				{
					rsPos2.AddNew();
					rsPos2.SetValue(0, rsPos4[0].lValue);
					rsPos4.MoveNext();
				}
			}

			rsPos2.MoveFirst();
			lNewResourceID = 0;
			// MaxValue is the "nothing found yet" sentinel, so any real end date wins the first
			// comparison.
			dtNewStartDate = System.DateTime.MaxValue;
			dtNewEndDate = DataTypeFunctions.dtNull;

			while (!rsPos2.EOF)
			{
                oParams.AddParam("ResourceID", rsPos2[0].lValue);
                rsPos3 = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "AllocFrom,AllocTo", "tsTempPPSPlanning", "UserInitials=@UserInitials AND ResourceID=@ResourceID", oParams, "", "TempAllocFrom ASC");

				oPPSResource = new PPSResource();
				oPPSResource.bLoad(oClientInfo, rsPos2[0].lValue);

				// Gibt es für die aktuelle Ressource genügend Kapazität?
				bool bAvailable = false;
				while (!rsPos3.EOF)
				{
                    oParams.AddParamDate("AllocFrom", rsPos3[0].dtValue);
                    // AllocTo is exclusive, and the window runs through the whole day of the
                    // allocation's end.
                    oParams.AddParamDate("AllocTo", rsPos3[1].dtValue.AddDays(1));

					cAvailableAmount = DataMethods.gcGetDBValuePQ(oClientInfo, "MaxAvailableSeconds-ISNULL(SUM(AllocAmount),0)",
																 "tsTempPPSPlanningResources tr LEFT JOIN tstempppsplanning p ON tr.ResourceID=p.ResourceID AND AllocFrom>=@AllocFrom AND AllocTo<@AllocTo",
																 "tr.UserInitials=@UserInitials AND tr.ResourceID=@ResourceID AND tr.AllocationDate>=@AllocFrom AND tr.AllocationDate<@AllocTo GROUP BY tr.MaxAvailableSeconds", oParams, 0);
					dtStartDate = rsPos3[1].dtValue;
					dtEndDate = oPPSResource.gdtGetStartEndDate(oClientInfo, dtStartDate, rsPos["Duration"].lValue);

                    oParams.AddParamDateTime("StartDate", dtStartDate);
                    oParams.AddParamDateTime("EndDate", dtEndDate);
					// A gap qualifies when nothing of this user overlaps it on the resource, the
					// remaining capacity exceeds Duration, and it starts no earlier than
					// dtActStartDate. Only the first qualifying gap per resource is used.
					if (!DataMethods.gbDBExistsPQ(oClientInfo, "*", "tsTempPPSPlanning", "UserInitials=@UserInitials AND ResourceID=@ResourceID AND AllocFrom<@EndDate AND AllocTo>@StartDate", oParams) && cAvailableAmount > rsPos["Duration"].cValue && dtStartDate >= dtActStartDate)
					{
						bAvailable = true;
						if (dtEndDate < dtNewStartDate)
						{
							lNewResourceID = rsPos2[0].lValue;
							dtNewStartDate = dtEndDate;
							dtNewEndDate = dtStartDate;
						}
						break;
					}
					rsPos3.MoveNext();
				}

				// Wenn nicht, vorwärts terminieren
				if (!bAvailable)
				{
					DateTime dtLastAvailDate;
					cRemainingDuration = rsPos["Duration"].cValue;
					idx = 0;
					DateTime dtNextAvailDate = DataTypeFunctions.dtNull;
					// Forward scheduling starts at the later of the resource's last allocation end
					// and dtActStartDate.
					if (rsPos3.RecordCount == 0)
						dtLastAvailDate = dtActStartDate;
					else
					{
						rsPos3.MoveLast();
						dtLastAvailDate = rsPos3[1].dtValue;
						if (dtLastAvailDate < dtActStartDate)
							dtLastAvailDate = dtActStartDate;
					}
					// The search is bounded to 1001 days, so a resource without working time
					// cannot loop forever.
					while (cRemainingDuration != 0 && idx <= 1000)
					{
						DateTime dtFirstAvail;
						if (idx == 0)
							dtFirstAvail = oPPSResource.gdtGetFirstAvailable(oClientInfo, dtLastAvailDate);
						else
							dtFirstAvail = oPPSResource.gdtGetFirstAvailable(oClientInfo, new DateTime(dtLastAvailDate.AddDays(idx).Year, dtLastAvailDate.AddDays(idx).Month, dtLastAvailDate.AddDays(idx).Day, 0, 0, 0));
						DateTime dtLastAvail = oPPSResource.gdtGetLastAvailable(oClientInfo, new DateTime(dtLastAvailDate.AddDays(idx).Year, dtLastAvailDate.AddDays(idx).Month, dtLastAvailDate.AddDays(idx).Day, 23, 59, 59));

						// A day without a working window is skipped.
						if (dtLastAvail < dtFirstAvail)
						{
							idx++;
							continue;
						}

						cAvailableAmount = mcGetAvailableAmount(oClientInfo, oPPSResource, dtFirstAvail, dtLastAvail);
						if (cAvailableAmount < 0.0M)
						{
							idx++;
							continue;
						}

                        oParams.AddParamDateTime("FirstDate", dtFirstAvail);
                        oParams.AddParamDateTime("EndDate", dtLastAvail);
                        decimal cActAvail = cAvailableAmount - DataMethods.gcGetDBValuePQ(oClientInfo, "ISNULL(SUM(AllocAmount),0)", "tsTempPPSPlanning", "UserInitials=@UserInitials AND ResourceID=@ResourceID AND AllocFrom>=@FirstDate AND AllocTo<=@EndDate", oParams, 0);
						// The remaining duration fits into this day, so the end date is computed
						// and the loop for this resource ends.
						if (cActAvail > cRemainingDuration)
						{
							DateTime dtNextAvail;
							// When the whole duration fits on the first usable day, the start is
							// one working second after dtLastAvailDate minus one second. Otherwise
							// the start is the first day that contributed capacity.
							if (dtNextAvailDate == DataTypeFunctions.dtNull)
								dtNextAvail = oPPSResource.gdtGetStartEndDate(oClientInfo, dtLastAvailDate, 1).AddSeconds(-1);
							else
								dtNextAvail = dtNextAvailDate;

							// The last-allocation time is used on its own day; later days are
							// counted from midnight.
							if (dtLastAvailDate.Date == new DateTime(dtLastAvailDate.AddDays(idx).Year, dtLastAvailDate.AddDays(idx).Month, dtLastAvailDate.AddDays(idx).Day).Date)
								dtEndDate = oPPSResource.gdtGetStartEndDate(oClientInfo, dtLastAvailDate, DataTypeFunctions.gdCDbl(cRemainingDuration));
							else
								dtEndDate = oPPSResource.gdtGetStartEndDate(oClientInfo, new DateTime(dtLastAvailDate.AddDays(idx).Year, dtLastAvailDate.AddDays(idx).Month, dtLastAvailDate.AddDays(idx).Day), DataTypeFunctions.gdCDbl(cRemainingDuration));

							if (dtNextAvail >= dtActStartDate && dtNewStartDate > dtEndDate)
							{
								dtNewStartDate = dtEndDate;
								dtNewEndDate = dtNextAvail;
								lNewResourceID = rsPos2[0].lValue;
							}
							break;
						}
						else if (cActAvail > 0.0M)
						{
							// A partly free day uses up its capacity and records the first
							// contributing day as the start.
							cRemainingDuration = cRemainingDuration - cActAvail;
							if (idx == 0)
								dtNextAvailDate = dtLastAvailDate;
							else if (dtNextAvailDate == DataTypeFunctions.dtNull)
								dtNextAvailDate = oPPSResource.gdtGetStartEndDate(oClientInfo, dtLastAvailDate.Date.AddDays(idx), 1).AddSeconds(-1);
						}

						idx++;
					}
				}

				rsPos2.MoveNext();
			}
			// The slot variables were filled the other way round, so start and end are swapped
			// back here.
			DateTime dtBestEndDate = dtNewStartDate;
			dtNewStartDate = dtNewEndDate;
			dtNewEndDate = dtBestEndDate;
		}

		/// <summary>
		/// Routine kommt bei Vorwärtsplanung zu Anwendung.
		/// 
		/// Wenn die Ressource einmalig neu zugewiesen wurde, dann wird geprüft, ob mit der gleichen Ressource ein
		/// verfügbarer Zeitraum vom ebenfalls letzten AllocTo-Wert bis zum AllocTo-Wert+AllocAmount-Wert. Wenn nicht,
		/// wird erneut nach einer anderen Ressource gesucht.
		/// </summary>
		/// <param name="rsPos">Die zu überprüfende Auftragsposition.</param>
		private int mlGetPosResourceForForwarding(ClientInfo oClientInfo, Recordset rsPos, DateTime dtNewEndDate)
		{
			FastRecordset rsPos2 = new FastRecordset();

            QueryParams oParams = new QueryParams();
            oParams.AddParam("UserInitials", oClientInfo.oClientProperties.sCurrentUser);
            oParams.AddParam("ResourceGroupID", rsPos["ResourceGroupID"].lValue);
            oParams.AddParam("ResourceCatalogID", rsPos["ResourceCatalogID"].lValue);
            oParams.AddParam("PPSOrderPosID", rsPos["PPSOrderPosID"].lValue);
            oParams.AddParamDateTime("NewEndDateFrom", dtNewEndDate.AddSeconds(rsPos["AllocAmount"].dValue));
            oParams.AddParamDateTime("NewEndDateTo", dtNewEndDate);

			if (rsPos["ResourceGroupID"].lValue > 0)
				rsPos2 = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "ResourceID", "tdResources", "InActive=0 AND ResourceGroupID=@ResourceGroupID", oParams);

			if (rsPos["ResourceCatalogID"].lValue > 0)
			{
				int lResourceID2;
				FastRecordset rsPos4;

				// The same candidate order as in the backward routine: the position's current
				// resource first, then the rest of the catalog.
				lResourceID2 = DataMethods.glGetDBValuePQ(oClientInfo, "ResourceID", "tsTempPPSPlanning", "UserInitials=@UserInitials AND PPSOrderPosiD=@PPSOrderPosID", oParams, 0);
                oParams.AddParam("ResourceID", lResourceID2);
                rsPos4 = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "ResourceID", "tdResourceCatalogResources", "ResourceCatalogID=@ResourceCatalogID AND ResourceID<>@ResourceID", oParams);

				rsPos2 = DataMethods.gfrsGetFastRecordset(oClientInfo, "ResourceID", "tdResourceCatalogResources", "1=2");
				if (lResourceID2 != 0)
				{
					rsPos2.AddNew();
					rsPos2.SetValue(0, lResourceID2);
				}

				while (!rsPos4.EOF)
				{
					rsPos2.AddNew();
					rsPos2.SetValue(0, rsPos4[0].lValue);
					rsPos4.MoveNext();
				}
			}

			rsPos2.MoveFirst();
			while (!rsPos2.EOF)
			{
                oParams.AddParam("ResourceID", rsPos2[0].lValue);
				if (!DataMethods.gbDBExistsPQ(oClientInfo, "*", "tsTempPPSPlanning", "UserInitials=@UserInitials AND ResourceID=@ResourceID AND AllocFrom<=@NewEndDateFrom AND AllocTo>@NewEndDateTo", oParams))
				{
					return rsPos2[0].lValue;
				}

				rsPos2.MoveNext();
			}

			return 0;
		}

		/// <summary>
		/// Sums the working seconds of the resource's time model between dtStartDate and dtEndDate.
		/// Example: a Wednesday slot from 08:00 to 16:00, with the range starting Wednesday 10:00
		/// and ending Thursday, contributes 21600 seconds for that day. If more than 10000 slots
		/// are visited, an error is logged and 0 is returned.
		/// </summary>
		private decimal mcGetAvailableAmount(ClientInfo oclientinfo, PPSResource oPPSResource, DateTime dtStartDate, DateTime dtEndDate)
		{
			decimal cAvailableAmount;
			int i;
			int iWeek, inDays;
			Recordset rsTimeSlots;
			double dSeconds = 0;

			int iTimeModelID = oPPSResource.glTimeModelID(oclientinfo);
			inDays = dtEndDate.Subtract(dtStartDate.Date).Days;

			DateTime dtDate1, dtDate2;
			int iNumLoops = 0;
			for (i = 0; i <= inDays; i++)
			{
				// The time model numbers weekdays from Monday as 1 to Sunday as 7.
				switch (dtStartDate.AddDays(i).DayOfWeek)
				{
				case DayOfWeek.Monday:
					iWeek = 1;
					break;
				case DayOfWeek.Tuesday:
					iWeek = 2;
					break;
				case DayOfWeek.Wednesday:
					iWeek = 3;
					break;
				case DayOfWeek.Thursday:
					iWeek = 4;
					break;
				case DayOfWeek.Friday:
					iWeek = 5;
					break;
				case DayOfWeek.Saturday:
					iWeek = 6;
					break;
				case DayOfWeek.Sunday:
					iWeek = 7;
					break;
				default:
					iWeek = 0;
					break;
				}

				// A date-specific entry overrides the weekday pattern for that date, even when the
				// entry is not available. In that case, only its available rows count, which can
				// be none.
				if (DataMethods.gsGetDBValueCache(oclientinfo, "TimeModelEntryID", "tdTimeModelEntries", "TimeModelID=" + iTimeModelID.ToString() + " AND IsDay=-1 AND IsDate=" + DataTools.gsDate2Sql(dtStartDate.AddDays(i).Date), "0") != "0")
					rsTimeSlots = DataMethods.grsGetDBRecordsetCache(oclientinfo, "*", "tdTimeModelEntries", "TimeModelID=" + iTimeModelID.ToString() + " AND IsDay=-1 AND Available=-1 AND IsDate=" + DataTools.gsDate2Sql(dtStartDate.AddDays(i).Date), "", "FromTime");
				else
					rsTimeSlots = DataMethods.grsGetDBRecordsetCache(oclientinfo, "*", "tdTimeModelEntries", "TimeModelID=" + iTimeModelID.ToString() + " AND IsDay=" + iWeek.ToString() + " AND Available=-1", "", "FromTime");

				while (!rsTimeSlots.EOF)
				{
					dtDate1 = dtStartDate.AddDays(i).Date.AddTicks(rsTimeSlots["FromTime"].dtTimeValue.Ticks);
					if (dtDate1 < dtStartDate)
						dtDate1 = dtStartDate;

					dtDate2 = rsTimeSlots["ToTime"].dtValue;
					// A ToTime stored as 1.1.1900 marks a slot ending on the following day, so its
					// time is added to the next midnight.
					if (dtDate2 == DataTypeFunctions.gdtCDate("1.1.1900"))
						dtDate2 = dtStartDate.Date.AddDays(i).AddDays(1).AddTicks(rsTimeSlots["ToTime"].dtTimeValue.Ticks);
					else
						dtDate2 = dtStartDate.Date.AddDays(i).AddTicks(rsTimeSlots["ToTime"].dtTimeValue.Ticks);

					if (dtDate2 > dtEndDate)
						dtDate2 = dtEndDate;

					// Within a single day, the slot is clipped to the requested range by the four
					// overlap cases below.
					if (inDays == 0)
					{
						if (dtStartDate < dtDate2 && dtEndDate > dtDate1)
							dSeconds += (dtDate2 - dtDate1).TotalSeconds;

						if (dtStartDate > dtDate2 && dtEndDate > dtDate1)
							dSeconds += (dtDate2 - dtStartDate).TotalSeconds;

						if (dtStartDate < dtDate2 && dtEndDate < dtDate1)
							dSeconds += (dtEndDate - dtDate1).TotalSeconds;

						if (dtStartDate > dtDate2 && dtEndDate < dtDate1)
							dSeconds += (dtEndDate - dtStartDate).Seconds;
					}
					else if (i == 0)
					{
						if (dtStartDate < dtDate2)
						{
							if (dtStartDate < dtDate1)
								dSeconds += (dtDate2 - dtDate1).TotalSeconds;
							else
								dSeconds += (dtDate2 - dtStartDate).TotalSeconds;
						}
					}
					else if (i == inDays)
					{
						if (dtEndDate > dtDate1)
						{
							if (dtEndDate > dtDate2)
								dSeconds += (dtDate2 - dtDate1).TotalSeconds;
							else
								dSeconds += (dtEndDate - dtDate1).TotalSeconds;
						}
					}
					else
						dSeconds += (dtDate2 - dtDate1).TotalSeconds;

					iNumLoops = iNumLoops + 1;
					if (iNumLoops > 10000)
					{
						oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Es konnte kein verfügbarer Zeitbereich bestimmt werden"));
						cAvailableAmount = 0.0M;
						return cAvailableAmount;
					}

					rsTimeSlots.MoveNext();
				}
			}

			cAvailableAmount = DataTypeFunctions.gcCCur(dSeconds);

			return cAvailableAmount;
		}

		#endregion
	}
}
