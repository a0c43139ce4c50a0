/*
 * Creates a commission batch that proposes moving production-order material from each product's
 * main warehouse into the order's commission stock warehouse. bOpenServerProcess validates the
 * description, takes an exclusive lock, inserts the batch header and stores its ID as a client
 * value. bOpenBatch puts the commission state into the parameter object. bGetItemList selects
 * order IDs from the XML filters. bProcessItem walks each order's position tree and writes batch
 * positions and reference rows for whatever is still missing. bCloseServerProcess deletes the
 * batch on cancel or when it ended up empty, then releases the lock; each item that fails returns
 * false after mClearBatch has deleted the whole batch.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using dorrador.Sys;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Stock.StockVariants;
using dorrador.BusinessTasks.Stock.StockMain;
using dorrador.BusinessTasks.PPS.PPSOrders;
using dorrador.BusinessTasks.Base.ProductUnits;

namespace dorrador.BusinessTasks.PPS.PPSOrderTools
{
	/// <summary>
	/// Keeps no fields. The batch ID passes between calls through a per-client value, and the
	/// commission state passes through the parameter object given to bOpenBatch and bProcessItem.
	/// </summary>
	public class ServerProcessCreateNewCommissionBatch :
		IServerProcess
	{
		#region Constants
		/// <summary>
		/// Name of the exclusive system lock, with key "*", that bOpenServerProcess takes before
		/// creating the header. bCloseServerProcess releases it, as does the header-insert failure
		/// path; mClearBatch does not.
		/// </summary>
		private const string PROCESSLOCKNAME = "PPSProcessCreateNewCommission";
		/// <summary>
		/// Client value key that carries the new batch ID from bOpenServerProcess to bProcessItem
		/// and bCloseServerProcess. Reads fall back to 0 when it is not set.
		/// </summary>
		private const string CLIENTVALUE_BATCHID = "PPSCreateCommissionNewBatchID";

        /// <summary>
        /// Stock movement type that marks removal bookings. Both the used-quantity query in
        /// mcGetFreeCommissionStockQuantity and the deduction loop in mbCheckPPSOrderPosition
        /// filter tdStockSessionPos on it.
        /// </summary>
        private const int STOCKMOVEMENT_PPS_REMOVE = 18;
		#endregion
        #region Methods
        /// <summary>
        /// Does no per-batch work and always reports success; deleting empty or cancelled batches
        /// happens in bCloseServerProcess.
        /// </summary>
        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }


		public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
		{
			// Read before any clearing, so the empty-batch check below still targets the same
			// batch after a cancel has cleared the client value. Without a stored value this is 0.
			int lBatchID = ClientValues.glGetClientValue(oClientInfo, CLIENTVALUE_BATCHID, 0);
			if (bCancel)
			{
				DataMethods2.glDBDelete(oClientInfo, "tdPPSCommissionBatches", "CommissionBatchID=" + lBatchID.ToString());
				DataMethods2.glDBDelete(oClientInfo, "tdPPSCommissionBatchPos", "CommissionBatchID=" + lBatchID.ToString());
				// Removes every reference row whose batch position no longer exists in any batch,
				// not only this one, so it has to run after the position delete above.
				DataMethods2.glDBDelete(oClientInfo, "tdPPSCommissionBatchPosReferences", "CommissionBatchPosID NOT IN (SELECT CommissionBatchPosID FROM tdPPSCommissionBatchPos)");
				ClientValues.gbClearClientValue(oClientInfo, CLIENTVALUE_BATCHID);
			}

			// Prüfen, ob der Datensatz leer ist und löschen
			if (DataMethods.glGetDBCount(oClientInfo, "tdPPSCommissionBatchPos", "CommissionBatchID=" + lBatchID.ToString()) == 0)
			{
				// Runs on a normal close too: a batch for which no item produced a position is
				// dropped instead of being left as an empty header.
				DataMethods2.glDBDelete(oClientInfo, "tdPPSCommissionBatches", "CommissionBatchID=" + lBatchID.ToString());
				DataMethods2.glDBDelete(oClientInfo, "tdPPSCommissionBatchPos", "CommissionBatchID=" + lBatchID.ToString());
				DataMethods2.glDBDelete(oClientInfo, "tdPPSCommissionBatchPosReferences", "CommissionBatchPosID NOT IN (SELECT CommissionBatchPosID FROM tdPPSCommissionBatchPos)");
				ClientValues.gbClearClientValue(oClientInfo, CLIENTVALUE_BATCHID);
			}

			// Released on both the cancel path and the normal path, ending the exclusive hold
			// taken in bOpenServerProcess.
			SysLocks.gReleaseSysLock(oClientInfo, PROCESSLOCKNAME, "*");
			return true;
		}


		/// <summary>
		/// Produces the semicolon-separated order IDs to process. Candidates come from msGetClause.
		/// When the order's config enables DefaultKeepTogetherStandardComponents, or
		/// KeepTogetherState followed by the commission state number, the open orders whose
		/// MainPPSOrderID points to the candidate are appended right after it. Example: candidates
		/// 7 and 9, with 7 kept together and open linked order 12, give "7;12;9". A linked order
		/// that also matches the filter is listed again as a candidate.
		/// </summary>
		public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
		{
			FastString sCurItemList = new FastString();
			// True only before the first candidate, so the separator goes between entries and
			// never leads the list. Linked orders always follow an ID and write their own
			// separator.
			bool bElse = true;
            string sTable;
            string sClause;
            string sFields;

			// StateID of a state action with CommissionCheck set, or 0 when none exists. It picks
			// which KeepTogetherState property is read for each candidate.
			int lComState = DataMethods.glGetDBValue(oClientInfo, "StateID", "tdPPSStateActions", "CommissionCheck<>0", 0);

			// Kanditaten-Recordset ermitteln
            sTable = "tdPPSOrders";
            sClause = msGetClause(oClientInfo, sParams);
			sFields="PPSOrderID,PPSOrderConfigID";

            Recordset rsCandidates =  DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTable, sClause);
            while (!rsCandidates.EOF)
            {
                if (!bElse)
                    sCurItemList.bAppend(";");

                sCurItemList.bAppend(rsCandidates["PPSOrderID"].lValue);

                bool bKeepTogether = false;

                if (PPSOrderFunctions.glGetPPSProperty(oClientInfo, "DefaultKeepTogetherStandardComponents", rsCandidates["PPSOrderConfigID"].sValue) != 0)
                    bKeepTogether = true;

                if (!bKeepTogether && PPSOrderFunctions.glGetPPSProperty(oClientInfo, "KeepTogetherState" + lComState.ToString(), rsCandidates["PPSOrderConfigID"].sValue) != 0)
					bKeepTogether = true;

				if (bKeepTogether)
				{
                    // Kunden-/Vormontageaufträge anhängen
                    sClause = "MainPPSOrderID=" + rsCandidates["PPSOrderID"].lValue.ToString();
					// sClause is overwritten here. The candidate recordset was already opened with
					// the filter clause, so this only shapes the linked-order query, which returns
					// only orders not yet closed.
					sClause = DataTools.gsClauseAnd(sClause, "IsClosed=0");
                    Recordset rsLinkedOrders = DataMethods.grsGetDBRecordset(oClientInfo, "PPSOrderID", "tdPPSOrders", sClause);
                    while (!rsLinkedOrders.EOF)
					{
						sCurItemList.bAppend(";");
						sCurItemList.bAppend(rsLinkedOrders["PPSOrderID"].sValue);
						rsLinkedOrders.MoveNext();
					}
				}


				bElse = false;
				rsCandidates.MoveNext();
			}

			sItemList = sCurItemList.sString;

			return true;
		}


		/// <summary>
		/// Stores the commission state ID as CommissionState. bProcessItem reads it back and hands
		/// it to the position checks, which use it as the State column number.
		/// </summary>
		public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
		{
			oParams.set_Prop("CommissionState", DataMethods.glGetDBValue(oClientInfo, "StateID", "tdPPSStateActions", "CommissionCheck<>0", 0));
			return true;
		}


		/// <summary>
		/// Order matters. The description is validated before the lock is taken, so an empty
		/// description returns false without holding the lock. Once the lock is held, a failed
		/// header insert releases it again. On success the new ID is stored as a client value for
		/// the later calls.
		/// </summary>
		public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
		{
            string sError = "";

			string sBatchDesc = XmlFunctions.gsGetXMLText(sParams, "//txtBatchDesc", "");
            if (String.IsNullOrEmpty(sBatchDesc))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie eine gültige Stapelbezeichnung an!"));
                return false;
            }

			if (!SysLocks.gbSetSysLock(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumSysLockTypes.wfSysLockTypeExclusive, PROCESSLOCKNAME, "*", ref sError))
			{
				oClientInfo.oErrors.bAdd(sError);
				return false;
			}

            string sSQL="INSERT INTO tdPPSCommissionBatches(CommissionBatchID, CommissionBatchDesc, CreationUser, CreationDate, DivisionNr)" + 
				"VALUES($1$,$2$,$3$,$4$,$5$)";
				
			// Drawn from RecordID before the insert, so the same value is both written into the
			// header and stored as the client value afterwards.
			int lBatchID = RecordID.glGetNextRecordID(oClientInfo, "tdPPSCommissionBatches");
            sSQL = StringFunctions.Replace(sSQL, "$1$", lBatchID, false);
            sSQL = StringFunctions.Replace(sSQL, "$2$", sBatchDesc.gs2Sql(), false);
            sSQL = StringFunctions.Replace(sSQL, "$3$", oClientInfo.oClientProperties.sCurrentUser.gs2Sql(), false);
            sSQL= StringFunctions.Replace(sSQL, "$4$", System.DateTime.Now.gs2Sql(true), true);
			sSQL= StringFunctions.Replace(sSQL, "$5$", oClientInfo.oClientProperties.lDivisionNr, false);

			// A result of 0 counts as no row written.
			if (DataMethods2.glDBExecute(oClientInfo, sSQL) == 0)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Ein neuer Stapel konnte nicht angelegt werden."));
				SysLocks.gReleaseSysLock(oClientInfo, PROCESSLOCKNAME, "*");
				return false;
			}

			ClientValues.gbSetClientValue(oClientInfo, CLIENTVALUE_BATCHID, lBatchID);

			return true;
        }


		/// <summary>
		/// Handles one order ID from the item list. The order is loaded with its position tree. A
		/// failed load or an undeterminable commission warehouse deletes the whole batch and
		/// returns false. Each top-level position is checked recursively, and the first failure
		/// stops the loop; the batch has already been cleared inside the check by then.
		/// </summary>
		public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
		{
			PPSOrder oOrder = new PPSOrder();
			int lBatchID = ClientValues.glGetClientValue(oClientInfo, CLIENTVALUE_BATCHID, 0);
			// Defaults to 0 if bOpenBatch did not set it, in which case the checks read State0 and
			// State1.
			int lComState = oParams.get_lProp("CommissionState", 0);


			// Auftrag nachladen
			if (!oOrder.bLoad(oClientInfo, DataTypeFunctions.glCInt(sItemID), false, true))
			{
				mClearBatch(oClientInfo, lBatchID);
				return false;
			}


			// Every position of the order targets this one warehouse. A result of 0 aborts the
			// whole batch, not only this order.
			int lCommissionStockWarehouseID = PPSOrderFunctions.glGetCommissionStockWarehouseID(oClientInfo, oOrder.lPPSOrderID);
			if (lCommissionStockWarehouseID == 0)
			{
				string sError = Dictionary.gsTranslate(oClientInfo, "Es konnte kein Bereitstellungslager für das Material von Auftrag $1 bestimmt werden.");
				sError = StringFunctions.Replace(sError, "$1", oOrder.oMember.get_sProp("PPSOrderNumber", ""));
				oClientInfo.oErrors.bAdd(sError);
				mClearBatch(oClientInfo, lBatchID);
				return false;
			}


			foreach (PPSOrderPos oPos in oOrder.oPositions)
			{
				if (!mbCheckPPSOrderPosition(oClientInfo, oOrder, oPos, lComState, lCommissionStockWarehouseID, lBatchID))
					return false;
			}

			return true;
		}


		/// <summary>
		/// Builds the WHERE clause for candidate orders from the XML form values. The base
		/// condition requires an open order with a positive State column for the commission state
		/// in tdPPSOrderStates. Each filter that is filled in is ANDed on, and unless
		/// chkAllDivisions is set, only the current division is included.
		/// </summary>
		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
			string sPPSOrderIDFromExt;
			string sPPSOrderIDToExt;
			int lSalesOrderID;
			int lProjectID;
			string sProductIDFromExt;
			string sProductIDToExt;
			string sProductGroup;
			bool bWithSubProductGroups;

			string sClause = "";
			int lComState = DataMethods.glGetDBValue(oClientInfo, "StateID", "tdPPSStateActions", "CommissionCheck<>0", 0);
            string sPPSOrderIDs = "";

			// Each field is read in its own try, so a missing or unreadable node only disables its
			// own filter and leaves the other filters intact.
			try { sPPSOrderIDFromExt = XmlFunctions.gsGetXMLText(sParams, "//txtPPSOrderIDFromExt", ""); } catch { sPPSOrderIDFromExt = ""; }
			try { sPPSOrderIDToExt = XmlFunctions.gsGetXMLText(sParams, "//txtPPSOrderIDToExt", ""); } catch { sPPSOrderIDToExt = ""; }
			try { lSalesOrderID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "//txtSalesOrderID", "")); } catch { lSalesOrderID = 0; }
			try { lProjectID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "//txtProjectID", "")); } catch { lProjectID = 0; }
			try { sProductIDFromExt = XmlFunctions.gsGetXMLText(sParams, "//txtProductIDFromExt", ""); } catch { sProductIDFromExt = ""; }
			try { sProductIDToExt = XmlFunctions.gsGetXMLText(sParams, "//txtProductIDToExt", ""); } catch { sProductIDToExt = ""; }
			try { sProductGroup = XmlFunctions.gsGetXMLText(sParams, "//cboProductGroup", ""); } catch { sProductGroup = ""; }
			try { bWithSubProductGroups = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "//chkWithSubProductGroups", "")); } catch { bWithSubProductGroups = false; }
            try { sPPSOrderIDs = XmlFunctions.gsGetXMLText(sParams, "//txtPPSOrderIDs", ""); } catch { sPPSOrderIDs = ""; }
            bool bAllDivisions;
            try { bAllDivisions = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "//chkAllDivisions", "")); }catch { bAllDivisions = false; }

			// Abschlussstatus prüfen
			sClause = "EXISTS(SELECT * FROM tdPPSOrderStates WHERE PPSOrderID=tdPPSOrders.PPSOrderID AND State" + lComState.ToString() + ">0)";
			// Example: with commission state 5, the base clause requires State5>0 for the order
			// and is then narrowed to IsClosed=0.
			sClause = DataTools.gsClauseAnd(sClause, "IsClosed=0");

			// From and To bounds on PPSOrderNumber are both inclusive, and either one may be given
			// alone.
			if (sPPSOrderIDFromExt.Length > 0)
                sClause = DataTools.gsClauseAnd(sClause, "PPSOrderNumber>=" + sPPSOrderIDFromExt.gs2Sql());

            if (sPPSOrderIDToExt.Length > 0)
                sClause = DataTools.gsClauseAnd(sClause, "PPSOrderNumber<=" + sPPSOrderIDToExt.gs2Sql());

            // Matches orders attached to any position of that sales order through SalesOrderPosID
            // or MainSalesOrderPosID, or orders whose ReferenceSalesOrderID equals it. The OR
            // group is parenthesised before being ANDed on.
            if (lSalesOrderID > 0)
            {
                // Zu Kundenauftrag oder gesammelter Kundenauftrag
                string sSubClause = "EXISTS(SELECT * FROM tdSalesOrderPos WHERE OrderID=" + lSalesOrderID.ToString() + " AND (OrderPosID=tdPPSOrders.SalesOrderPosID OR OrderPosID=tdPPSOrders.MainSalesOrderPosID))";
                sSubClause = sSubClause + "OR ISNULL(tdPPSOrders.ReferenceSalesOrderID,0)=" + lSalesOrderID.ToString();
                sClause = DataTools.gsClauseAnd(sClause, "(" + sSubClause + ")");
            }

            if (lProjectID > 0)
                sClause = DataTools.gsClauseAnd(sClause, "ProjectID=" + lProjectID.ToString());

            if (sProductIDFromExt.Length > 0)
                sClause = DataTools.gsClauseAnd(sClause, "EXISTS(SELECT * FROM tdProducts WHERE ProductNumber>=" + sProductIDFromExt.gs2Sql() + " AND ProductID=tdPPSOrders.ProductID)");

            if (sProductIDToExt.Length > 0)
                sClause = DataTools.gsClauseAnd(sClause, "EXISTS(SELECT * FROM tdProducts WHERE ProductNumber<=" + sProductIDToExt.gs2Sql() + " AND ProductID=tdPPSOrders.ProductID)");

			if (sProductGroup.Length > 0)
			{
				// Subgroups are matched by prefix: the first n characters of each group's
				// ProductGroupTree are compared with the selected group's tree of length n.
				// Example: tree "0102" matches "0102" and "010205" but not "0103".
				if (bWithSubProductGroups)
				{
					string sProductGroupTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sProductGroup.gs2Sql(), "");
					sClause = DataTools.gsClauseAnd(sClause, "EXISTS(SELECT * FROM tdProducts p INNER JOIN tdProductGroups pg ON p.ProductGroup=pg.ProductGroupName WHERE LEFT(pg.ProductGroupTree," + StringFunctions.Len(sProductGroupTree).ToString() + ")=" + sProductGroupTree.gs2Sql() + " AND p.ProductID=tdPPSOrders.ProductID)");
				}
				else
					sClause = DataTools.gsClauseAnd(sClause, "EXISTS(SELECT * FROM tdProducts WHERE ProductGroup=" + sProductGroup.gs2Sql() + " AND ProductID=tdPPSOrders.ProductID)");
			}

            // Split on ';', and each entry passes through glCInt, so only its integer form reaches
            // the IN list.
            if (sPPSOrderIDs.Length > 0)
            {
                List<string> lstPPSOrderIDs = new List<string>();
                foreach (string sPPSOrderID in sPPSOrderIDs.Split(';'))
                    lstPPSOrderIDs.Add(DataTypeFunctions.glCInt(sPPSOrderID).ToString());
                sClause = DataTools.gsClauseAnd(sClause, "PPSOrderID IN (" + string.Join(",", lstPPSOrderIDs) + ")");
            }

            if (!bAllDivisions)
                sClause = DataTools.gsClauseAnd(sClause, "DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);

			return sClause;
		}


		/// <summary>
		/// Returns free stock in base units: warehouse stock minus what batches for open orders
		/// still have to deliver. The outstanding amount is the proposed quantity in batch
		/// references for this product and variant, minus removals already booked from this
		/// warehouse against type 2 component positions. Example: stock 10, created 8 and used 3
		/// give 10 − (8 − 3) = 5. A negative result is returned as 0.
		/// </summary>
		private decimal mcGetFreeCommissionStockQuantity(ClientInfo oClientInfo, int lCommissionWarehouseID, int lProductID, int lVariantID)
		{
            decimal cStockQuantity;
            decimal cCreatedQuantity = 0;
            decimal cUsedQuantity = 0;

			// Bestand im Vorschlagslager
            cStockQuantity = StockProductInfo.gcGetWarehouseStock(oClientInfo, lProductID, lVariantID, lCommissionWarehouseID);

			// Bereits erzeugtes Material im Vorschlagslager
            Recordset rsCreated = DataMethods.grsGetDBRecordset(oClientInfo, "ProposeQuantity,ProposeUnit",
                                                "tdPPSCommissionBatchPos pcbp INNER JOIN tdPPSCommissionBatchPosReferences pcbpr ON pcbp.CommissionBatchPosID=pcbpr.CommissionBatchPosID INNER JOIN tdPPSOrderPositions pop ON pcbpr.PPSOrderPosID=pop.PPSOrderPosID INNER JOIN tdPPSOrders po ON pop.PPSOrderID=po.PPSOrderID",
                                                "po.IsClosed=0 AND pcbp.ProductID=" + lProductID.ToString() + " AND pcbp.MainVariantID=" + lVariantID.ToString());

            while (!rsCreated.EOF)
            {
                decimal cBaseQuantity = 0;
				// Each row is converted with its own unit, so references in mixed units add up in
				// the product's base unit.
				ProductUnit.gbConvertToBaseUnit(oClientInfo, rsCreated["ProposeQuantity"].cValue, rsCreated["ProposeUnit"].sValue, lProductID, ref cBaseQuantity);

				cCreatedQuantity += cBaseQuantity;
                rsCreated.MoveNext();
            }

			// Verbuchtes Material im Vorschlagslager
            Recordset rsUsed = DataMethods.grsGetDBRecordset(oClientInfo, "ssp.Quantity,ssp.Unit", "tdPPSOrderPositions pop INNER JOIN tdPPSOrders po ON po.PPSOrderID=pop.PPSOrderID INNER JOIN tdStockSessionPos ssp ON ssp.ReferenceEntity='PPSOrderPositions' AND CAST(pop.PPSOrderPosID as nvarchar(max))=ssp.ReferenceInfo",
                                                "po.IsClosed=0 AND pop.ComponentPosTypeID=2 AND pop.ReferenceKeyID=" + lProductID.ToString() + " AND pop.ReferenceKeyVariantID=" + lVariantID.ToString() + " AND ssp.SourceWarehouseID=" + lCommissionWarehouseID.ToString() + " AND ssp.MovementType=" + STOCKMOVEMENT_PPS_REMOVE.ToString());

            while (!rsUsed.EOF)
            {
                decimal cBaseQuantity = 0;
				ProductUnit.gbConvertToBaseUnit(oClientInfo, rsUsed["Quantity"].cValue, rsUsed["Unit"].sValue, lProductID, ref cBaseQuantity);

				cUsedQuantity += cBaseQuantity;
                rsUsed.MoveNext();
            }

			decimal cFreeStock = cStockQuantity - (cCreatedQuantity - cUsedQuantity);
            if (cFreeStock < 0)
                cFreeStock = 0;

            return cFreeStock;
		}


		/// <summary>
		/// Writes one batch position and one reference row in a single transaction. Unless
		/// bSingleEntry is set, an existing position of this batch with the same product, variant
		/// and warehouses is reused and its quantity raised; with bSingleEntry a new position is
		/// always inserted. After commit, the CreateNewBatchPos event receives BatchPosID and the
		/// commit result as Res, and the Res value read back afterwards is returned. An exception
		/// rolls back and returns false.
		/// </summary>
		private bool mbCreateNewBatchPos(ClientInfo oClientInfo, int lBatchID, int lProductID, int lVariantID, decimal cBaseQuantity, string sBaseUnit, int lSourceWarehouseID, int lTargetWarehouseID,
													int lPPSOrderPosID, int lPPSOrderID, decimal cProposeQuantity, string sProposeUnit, bool bSingleEntry, string sProductInfo = "")
		{
			int lCommissionBatchPosID = 0;

			try
			{
				oClientInfo.oDataConn.gbBeginTrans(oClientInfo);

				// The caller sets bSingleEntry for charge and serial-number products, so their
				// proposals stay in separate positions, each with its own ProductInfo. When
				// positions are merged, the existing ProductInfo is left unchanged.
				if (!bSingleEntry)
					lCommissionBatchPosID = DataMethods.glGetDBValue(oClientInfo, "CommissionBatchPosID", "tdPPSCommissionBatchPos", "CommissionBatchID=" + lBatchID.ToString() + " AND ProductID=" + lProductID.ToString() +
												" AND MainVariantID=" + lVariantID.ToString() + " AND SourceWarehouseID=" + lSourceWarehouseID.ToString() +
												" AND TargetWarehouseID=" + lTargetWarehouseID.ToString(), 0);

				string sSQL;

				// Anlegen
				if (lCommissionBatchPosID == 0)
				{
					sSQL = "INSERT INTO tdPPSCommissionBatchPos(CommissionBatchPosID,CommissionBatchID,ProductID,MainVariantID,ProductInfo,BaseQuantity,BaseUnit,Quantity,Unit,SourceWarehouseID,TargetWarehouseID)" +
						"VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$,$10$,$11$)";
					// On insert, Quantity and Unit start equal to the base values; they differ
					// only after a later merge converts the total into the position's stored Unit.
					lCommissionBatchPosID = RecordID.glGetNextRecordID(oClientInfo, "tdPPSCommissionBatchPos");
					sSQL = StringFunctions.Replace(sSQL, "$1$", lCommissionBatchPosID);
					sSQL = StringFunctions.Replace(sSQL, "$2$", lBatchID);
					sSQL = StringFunctions.Replace(sSQL, "$3$", lProductID);
					sSQL = StringFunctions.Replace(sSQL, "$4$", lVariantID);
					sSQL = StringFunctions.Replace(sSQL, "$5$", sProductInfo.gs2Sql());
					sSQL = StringFunctions.Replace(sSQL, "$6$", cBaseQuantity.gs2Sql());
					sSQL = StringFunctions.Replace(sSQL, "$7$", sBaseUnit.gs2Sql());
					sSQL = StringFunctions.Replace(sSQL, "$8$", cBaseQuantity.gs2Sql());
					sSQL = StringFunctions.Replace(sSQL, "$9$", sBaseUnit.gs2Sql());
					sSQL = StringFunctions.Replace(sSQL, "$10$", lSourceWarehouseID);
					sSQL = StringFunctions.Replace(sSQL, "$11$", lTargetWarehouseID);

					DataMethods2.glDBExecute(oClientInfo, sSQL);
				}
				else
				{
					Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "BaseQuantity,Unit", "tdPPSCommissionBatchPos", "CommissionBatchPosID=" + lCommissionBatchPosID.ToString());
					// Example of a merge: existing BaseQuantity 4 plus 3 gives 7, which is then
					// converted from the base unit into the position's Unit to refresh Quantity.
					decimal cTotalBaseQuantity = rs["BaseQuantity"].cValue + cBaseQuantity;
					decimal cTotalQuantity = 0;

					ProductUnit.gbConvertToTargetUnit(oClientInfo, cTotalBaseQuantity, rs["Unit"].sValue, lProductID, ref cTotalQuantity);

					sSQL = "BaseQuantity=" + cTotalBaseQuantity.gs2Sql() + ",Quantity" + "=" + cTotalQuantity.gs2Sql();
					DataMethods2.glDBUpdate(oClientInfo, "tdPPSCommissionBatchPos", sSQL, "CommissionBatchPosID=" + lCommissionBatchPosID.ToString());
				}

                // Voschlagsliste/Positionen
                sSQL = "INSERT INTO tdPPSCommissionBatchPosReferences(BatchPosReferenceID,CommissionBatchPosID,PPSOrderPosID,PPSOrderID,ProposeQuantity,ProposeUnit,BaseQuantity,BaseUnit,Quantity,Unit)" + 
					"VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$,$10$)";

                // Each successful call adds a new reference row, even when the position was
                // merged, so the per-order-position split is kept. ProposeQuantity and ProposeUnit
                // hold the caller's proposal, while BaseQuantity and Quantity hold the amount
                // actually batched.
                sSQL = StringFunctions.Replace(sSQL, "$1$", RecordID.glGetNextRecordID(oClientInfo, "tdPPSCommissionBatchPosReferences"));
                sSQL = StringFunctions.Replace(sSQL, "$2$", lCommissionBatchPosID);
                sSQL = StringFunctions.Replace(sSQL, "$3$", lPPSOrderPosID);
                sSQL = StringFunctions.Replace(sSQL, "$4$", lPPSOrderID);
                sSQL = StringFunctions.Replace(sSQL, "$5$", cProposeQuantity.gs2Sql());
                sSQL = StringFunctions.Replace(sSQL, "$6$", sProposeUnit.gs2Sql());
                sSQL = StringFunctions.Replace(sSQL, "$7$", cBaseQuantity.gs2Sql());
                sSQL = StringFunctions.Replace(sSQL, "$8$", sBaseUnit.gs2Sql());
                sSQL = StringFunctions.Replace(sSQL, "$9$", cBaseQuantity.gs2Sql());
                sSQL = StringFunctions.Replace(sSQL, "$10$", sBaseUnit.gs2Sql());

				DataMethods2.glDBExecute(oClientInfo, sSQL);

				// The commit result goes into the event parameters instead of being returned
				// directly.
				bool bResult = oClientInfo.oDataConn.gbCommitTrans(oClientInfo);

				DynamicObject oParams = new DynamicObject();
				oParams.set_Prop("BatchPosID", lCommissionBatchPosID);
				oParams.set_Prop("Res", bResult);

				SysEvents.gbRaiseAfterEventObject(oClientInfo, "PPSCreateNewCommissionBatch", "CreateNewBatchPos", "", oParams);

				bResult = oParams.get_bProp("Res", false);

				return bResult;
			}
			catch
			{
				oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
				return false;
			}
		}


		/// <summary>
		/// Deletes the header, its positions and every reference row left without a position, then
		/// clears the stored batch ID so later calls read 0. It does not release the process lock.
		/// </summary>
		private void mClearBatch(ClientInfo oClientInfo, int lBatchID)
		{
			DataMethods2.glDBDelete(oClientInfo, "tdPPSCommissionBatches", "CommissionBatchID=" + lBatchID.ToString());
			DataMethods2.glDBDelete(oClientInfo, "tdPPSCommissionBatchPos", "CommissionBatchID=" + lBatchID.ToString());
			DataMethods2.glDBDelete(oClientInfo, "tdPPSCommissionBatchPosReferences", "CommissionBatchPosID NOT IN (SELECT CommissionBatchPosID FROM tdPPSCommissionBatchPos)");
			ClientValues.gbClearClientValue(oClientInfo, CLIENTVALUE_BATCHID);
		}


		/// <summary>
		/// Works out recursively, for material and serial-number-string positions, how much base
		/// quantity still has to move into the commission warehouse, and records it in the batch;
		/// other position types are only descended into. Needed = State&lt;n&gt; − State&lt;n+1&gt;
		/// converted to the base unit, minus what batches already hold net of removals, minus free
		/// commission stock when PPSUseFreeCommissionStock is set. Example: State5 10, State6 4 and
		/// 2 already batched leave 4; free stock 1 leaves 3. Each early true return in this branch
		/// also skips this position's sub-positions.
		/// </summary>
		private bool mbCheckPPSOrderPosition(ClientInfo oClientInfo, PPSOrder oPPSOrder, PPSOrderPos oPos, int lComState, int lCommissionStockWarehouseID, int lBatchID)
		{
			if (oPos.lComponentPosTypeID == PPSEnums.wfEnumPPSOrderPosTypes.ecpt_Material || oPos.lComponentPosTypeID == PPSEnums.wfEnumPPSOrderPosTypes.ecpt_SerialnumberString)
			{
				decimal cQuantity = 0;
                decimal cSumBatchQuantity = 0;
                decimal cBaseQuantity = 0;
                string sVariantXML = "";
                bool bMainVariant = false;
                int lMainWarehouseID;

                Recordset rsCommissionWarehouses;

                // Prüfen, ob Rückgabe
                bool bIsReturn = DataMethods.gbGetDBValue(oClientInfo, "IsStockReturn", "tdComponentPosExternalProductionTypes", "ExternalProductionTypeID=" + oPos.oMember.get_lProp("ExternalProduction", 0).ToString(), false);
                if (bIsReturn)
                    return true;


				// Variantenprodukt?
                bool bIsCharge = DataMethods.gbDBExists(oClientInfo, "*", "tdProductDimensions pd INNER JOIN tdDimensions d ON pd.DimensionID=d.DimensionID INNER JOIN tdDimensionTypes dt ON dt.DimensionTypeID=d.DimensionType", "IsCharge<>0 AND pd.ProductID=" + oPos.oMember.get_lProp("ReferenceKeyID", 0));
				bool bIsSerialNumber = DataMethods.gbDBExists(oClientInfo, "*", "tdProductDimensions pd INNER JOIN tdDimensions d ON pd.DimensionID=d.DimensionID INNER JOIN tdDimensionTypes dt ON dt.DimensionTypeID=d.DimensionType", "IsSerialNumber<>0 AND pd.ProductID=" + oPos.oMember.get_lProp("ReferenceKeyID", 0));
				decimal cUnitDecimals = DataMethods.gcGetDBValue(oClientInfo, "BaseDecimals", "tdProducts", "ProductID=" + oPos.oMember.get_lProp("ReferenceKeyID", 0));
                StockProductInfo.gbGetMainVariantInfo(oClientInfo, oPos.oMember.get_lProp("ReferenceKeyID", 0), ref bMainVariant);

				// Anzahl in Komm.-Stapeln bestimmen
				cQuantity = DataMethods.gcGetDBValue(oClientInfo, "SUM(pcbpr.BaseQuantity)", 
						"tdPPSCommissionBatchPos pcbp INNER JOIN tdPPSCommissionBatchPosReferences pcbpr ON pcbp.CommissionBatchPosID=pcbpr.CommissionBatchPosID", "pcbpr.PPSOrderPosID=" + oPos.oMember.get_lProp("PPSOrderPosID", 0));

				// ggf. Enthnahme aus Stapeln abziehen
                rsCommissionWarehouses = DataMethods.grsGetDBRecordset(oClientInfo, "DISTINCT pcbp.TargetWarehouseID",
                                        "tdPPSCommissionBatchPos pcbp INNER JOIN tdPPSCommissionBatchPosReferences pcbpr ON pcbp.CommissionBatchPosID=pcbpr.CommissionBatchPosID",
                                        "pcbpr.PPSOrderPosID=" + oPos.oMember.get_lProp("PPSOrderPosID", 0));

                // Removals are counted only from warehouses that were targets of batch positions
                // for this order position. Subtracting them raises the remaining need by the
                // amount already taken out again.
                while (!rsCommissionWarehouses.EOF)
                {
                    Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdStockSessionPos", "MovementType=" + STOCKMOVEMENT_PPS_REMOVE.ToString() + " AND ReferenceEntity='PPSOrderPositions' AND ReferenceInfo=" + oPos.oMember.get_lProp("PPSOrderPosID", 0).ToString().gs2Sql() + " AND SourceWarehouseID=" + rsCommissionWarehouses["TargetWarehouseID"].lValue.ToString());
                    while (!rs.EOF)
                    {
                        decimal cDeductQuantity = 0;
				        // Each booking is converted with its own quantity, unit and ProductID.
				        ProductUnit.gbConvertToBaseUnit(oClientInfo, rs["Quantity"].cValue, rs["Unit"].sValue, rs["ProductID"].lValue, ref cDeductQuantity);

				        cQuantity -= cDeductQuantity;
                        rs.MoveNext();
                    }

                    rsCommissionWarehouses.MoveNext();
                }
				// The clamp keeps removals that exceed the batched total from pushing the need
				// above the state difference.
				if (cQuantity <= 0)
					cQuantity = 0;

				// Gesamtanzahl
				cSumBatchQuantity = oPos.oStates.get_cProp("State" + lComState.ToString(), 0) - oPos.oStates.get_cProp("State" + (lComState + 1).ToString(), 0);


				// An BaseUnit anpassen
				ProductUnit.gbConvertToBaseUnit(oClientInfo, cSumBatchQuantity, oPos.oMember.get_sProp("PosUnit", ""), oPos.oMember.get_lProp("ReferenceKeyID", 0), ref cBaseQuantity);

				// cBaseQuantity now holds the amount still missing, in base units; zero or less
				// means earlier batches already cover it.
				cBaseQuantity -= cQuantity;
				if (cBaseQuantity <= 0)
					return true;


				// Noch freier Bestand im Bereitstellungslager
                decimal cDiffQuantity = cBaseQuantity;
                // cDiffQuantity can go to zero or below here, because free stock is not capped at
                // the need. No batch position is created in that case.
                if (PPSOrderFunctions.glGetPPSProperty(oClientInfo, "PPSUseFreeCommissionStock", -1, oPPSOrder.oMember.get_lProp("PPSOrderConfigID", 0)) != 0)
                    cDiffQuantity -= mcGetFreeCommissionStockQuantity(oClientInfo, lCommissionStockWarehouseID, oPos.oMember.get_lProp("ReferenceKeyID", 0), oPos.oMember.get_lProp("ReferenceKeyVariantID", 0));
                if (cDiffQuantity <= 0)
                    return true;

                // Source warehouse for the batch position. When it is the commission warehouse
                // itself, there is nothing to move.
                lMainWarehouseID = StockProductInfo.glGetMainWarehouseID(oClientInfo, oPos.oMember.get_lProp("ReferenceKeyID", 0), oPos.oMember.get_lProp("ReferenceKeyVariantID", 0));

                if (lMainWarehouseID == lCommissionStockWarehouseID)
                    return true;

				// Variant XML is built for charge or serial-number products and for positions with
				// an assigned variant. It is stored as the batch position's ProductInfo.
				if (bIsCharge || bIsSerialNumber || oPos.oMember.get_lProp("ReferenceKeyVariantID",0)>0)
				{
					VariantInfo oVariantInfo = new VariantInfo();
                    oVariantInfo.oMember.set_Prop("AddQuantity", cDiffQuantity);
					oVariantInfo.oMember.set_Prop("ProductID", oPos.oMember.get_lProp("ReferenceKeyID", 0));
					oVariantInfo.oMember.set_Prop("AllIdents", -1);
					oVariantInfo.oMember.set_Prop("HasVariants", DataTypeFunctions.glCInt(bMainVariant|bIsCharge|bIsSerialNumber));
					oVariantInfo.oMember.set_Prop("HasSerialNumbers", DataTypeFunctions.glCInt(bIsSerialNumber));
					oVariantInfo.oMember.set_Prop("Quantity", cDiffQuantity);
					oVariantInfo.oMember.set_Prop("QuantitySelected",0);
					oVariantInfo.oMember.set_Prop("Unit", oPos.oMember.get_sProp("BaseUnit", ""));
					oVariantInfo.oMember.set_Prop("UnitDecimals", cUnitDecimals);
					oVariantInfo.oMember.set_Prop("ProductNumber", DataMethods.gsGetDBValue(oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + oPos.oMember.get_lProp("ReferenceKeyID", 0).ToString()));
					oVariantInfo.oMember.set_Prop("ShowSingle", -1);

					// Chargenzugewiesen? Dann als Vorschlagsmenge übernehmen
					if (oPos.oMember.get_lProp("ReferenceKeyVariantID", 0) > 0)
					{
						// An assigned variant is prefilled as the proposal with the full quantity
						// that still has to move.
						VariantInfoPos oVariantInfoPos = new VariantInfoPos();
						oVariantInfoPos.cQuantity = cDiffQuantity;
						oVariantInfoPos.lVariantID = oPos.oMember.get_lProp("ReferenceKeyVariantID", 0);
						oVariantInfo.VariantPositions.Add(oVariantInfoPos);
					}

					sVariantXML = oVariantInfo.sXML();
				}


				// Batch-Position anlegen
				if (!mbCreateNewBatchPos(oClientInfo, lBatchID, oPos.oMember.get_lProp("ReferenceKeyID", 0), oPos.oMember.get_lProp("ReferenceKeyVariantID", 0), cDiffQuantity,
					oPos.oMember.get_sProp("BaseUnit", ""), lMainWarehouseID, lCommissionStockWarehouseID, oPos.oMember.get_lProp("PPSOrderPosID", 0), oPos.oMember.get_lProp("PPSOrderID", 0), cBaseQuantity, oPos.oMember.get_sProp("BaseUnit", ""), bIsCharge|bIsSerialNumber, sVariantXML))
				{
					// A failure to save the proposal discards the whole batch, not only this
					// order's positions, and the false return stops every enclosing loop.
					oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Materialvorschlag konnte nicht gespeichert werden"));
					mClearBatch(oClientInfo, lBatchID);
					return false;
				}
			}

			// Sub-positions are visited for every position type, and the first failing child stops
			// the walk; the batch has already been cleared by then.
			foreach (PPSOrderPos oSubPos in oPos.oPositions)
			{
				if (!mbCheckPPSOrderPosition(oClientInfo, oPPSOrder, oSubPos, lComState, lCommissionStockWarehouseID, lBatchID))
					return false;
			}

			return true;
		}
        #endregion
	}
}
