/*
 * Deletes a sales order together with its dependent rows, resets a processed order's state and
 * accounting transfer, and saves commissions on orders that may be read-only. gbDeleteSalesOrder
 * runs its refusal checks and the first before-event outside the database transaction. All
 * deletions, the after-event and the delete journal then run inside one transaction, which is
 * committed at the end. Reopening a referenced order happens only after a successful commit.
 * gbResetOrder writes its updates directly, without a transaction, and gbSaveCommissions chooses
 * between a full save and a commissions-only save based on the order's read-only check.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.BusinessTasks.Base;

namespace dorrador.BusinessTasks.Sales.Orders {
	public partial class SalesOrderMethodsT {

		/// <summary>
		/// Returns false, with a message in oClientInfo.oErrors, when the order cannot be loaded or
		/// any guard refuses; otherwise it returns the result of the commit. Any exception is
		/// logged, the transaction is rolled back and the exception is rethrown to the caller.
		/// </summary>
		public static bool gbDeleteSalesOrder(ClientInfo oClientInfo, int lOrderID) {

			SalesOrderPos oOrderPos;

			int lDeleteID, lIndex;
			bool bRet;

			string sMsg = ""; string sStmt = "";

			
			try {


				//Objektzeiger anlegen
				SalesOrder oSalesOrder;
				oSalesOrder = new SalesOrder();


				if (!oSalesOrder.gbLoad(oClientInfo, lOrderID)) {
					return false;
				}

				// Read before anything is deleted, because after the commit this value is used to
				// reopen the referenced order.
				int lReferenceOrderID = oSalesOrder.oMember.get_lProp("ReferenceOrderID", 0);
				SalesOrderType oOrderType = new SalesOrderType();
				if (!oOrderType.gbInit(oClientInfo, oSalesOrder.oMember.get_lProp("OrderType", 0))) {
					return false;
				}

				//Prüfung auf Löschrechte Löschjournal für gebuchte Belege
				if (oSalesOrder.oMember.get_lProp("OrderState", 0) > 0) {
					// These guards apply only to processed orders (OrderState above 0). A number
					// range whose DeleteOrderMethod is 2 forbids deletion outright, and the delete
					// permission is checked only after that.
					if (DataMethods.glGetDBValue(oClientInfo, "DeleteOrderMethod", "tdOrderNumberRanges", "NumberRange=" + DataTools.gsStr2Sql(oOrderType.sNumberRange), 0) == 2) {
							oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Belege aus diesem Nummernkreis können nicht gelöscht werden."));
						return false;
					}

					if (!Permissions.gbCheckDataPermissionDelete(oClientInfo, "BaseEdit_SalesOrders")) {
							oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Sie haben nicht das Recht, Verkaufsbelege zu löschen."));
						return false;
					}
				}

				//Prüfen, ob Vertrag gelöscht werden darf
				if (oOrderType.sTypeInitials == "VL") {
					// Only orders whose type initials are VL are checked against contracts; such
					// an order listed as a contract template blocks deletion.
					if (DataMethods.gbDBExists(oClientInfo, "ContractID", "tdSalesOrderContracts", "OrderID=" + lOrderID.ToString())) {
							oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Der Beleg kann nicht gelöscht werden, da er als Vorlage für einen Vertrag eingetragen ist."));
						return false;
					}
				}

				//Prüfen, ob Zeitabrechung gelöscht werden darf
				if (DataMethods.gbDBExists(oClientInfo, "OrderID", "tdHRMOrders", "OrderID=" + lOrderID.ToString())) {
						oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Der Beleg kann nicht gelöscht werden, da er mit einer Zeitabrechnung verknüpft ist."));
					return false;
				}


				//Event auslösen
				if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "Delete", "", oSalesOrder, ref sMsg)) {
						oClientInfo.oErrors.bAdd(0, sMsg);
					return false;
				}

				// The Delete event runs before the transaction, so a handler can veto without any
				// rollback. Delete2 runs inside the transaction, so a refusal there must roll it
				// back.
				oClientInfo.oDataConn.gbBeginTrans(oClientInfo);


				//Event auslösen
				if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "Delete2", "", oSalesOrder, ref sMsg)) {
					oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
						oClientInfo.oErrors.bAdd(0, sMsg);
					return false;
				}


				// Any nonzero lFincancials means financial records are removed; a failure there
				// aborts the whole deletion.
				if (oOrderType.lFincancials != 0) {
					if (!SalesOrderFinancials.gbDeleteSalesOrderFinancials(oClientInfo, oSalesOrder, oOrderType)) {
						oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
						return false;
					}
				}

				//Statistik löschen
				if (oOrderType.lRevenueStat != 0) {
					// Revenue statistics are removed for any nonzero lRevenueStat, but the
					// customer's LastActivity is recomputed only when the value is positive.
					dorrador.BusinessTasks.Sales.Stat.SalesStat.gbDeleteSalesStat(oClientInfo, lOrderID);

					if (oOrderType.lRevenueStat > 0) {
						//Die Statistik ist vollständig. Nach dem Aufräumen können wir 
						//das letzte Aktivitätsdatum in der Kundentabelle setzen
						DateTime dtMaxBookingDate = DataMethods.gdtGetDBValue(oClientInfo, "MAX(so.BookingDate)", "tdSalesOrders so WITH (NOLOCK) INNER JOIN tdSalesOrderTypes sot WITH (NOLOCK) ON so.OrderType=sot.OrderType", " so.CustomerID=" + oSalesOrder.oMember.get_lProp("CustomerID", 0) + " AND sot.RevenueStat>0 AND so.OrderID<>" + oSalesOrder.oMember.get_lProp("OrderID", 0));
						// Example: a customer whose other revenue orders were booked on two dates
						// gets the later of those two dates. The order being deleted is excluded
						// by the OrderID filter because its row still exists at this point.
						DataMethods2.glDBUpdate(oClientInfo, "tdCustomers", "LastActivity=" + dtMaxBookingDate.gs2Sql(), "CustomerID=" + oSalesOrder.oMember.get_lProp("CustomerID", 0));
					}
				}

				// Sales history is deleted for every order type, unlike the statistics above.
				dorrador.BusinessTasks.Sales.Stat.SalesStat.gbDeleteSalesHistory(oClientInfo, lOrderID);


				//Positionen löschen
				for (lIndex = oSalesOrder.Positions.lCount() - 1; lIndex >= 0; --lIndex) {
					// Each position, from the last index down to 0, is flagged PosDeleted=-1 and
					// saved in delete mode with the order type. A single failed save rolls back
					// everything done so far in the transaction.
					oOrderPos = oSalesOrder.Positions[lIndex];
					oOrderPos.oMember.set_Prop("PosDeleted", -1);

					if (!mbSaveSalesOrderPos(oClientInfo, oSalesOrder, oOrderPos, true, oOrderType)) {
						oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
						return false;
					}
				}


				// A linked stock session is removed directly, and the result of that call is not
				// checked.
				if (oSalesOrder.oMember.get_lProp("StockSessionID", 0) != 0) {
					var stockSession = new dorrador.BusinessTasks.Stock.StockMain.StockSession();
					stockSession.bRemoveSessionDirect(oClientInfo, oSalesOrder.oMember.get_lProp("StockSessionID", 0));
				}

				//Steuerfelder löschen
				DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderTaxes", "OrderID=" + lOrderID.ToString());

				//Zahlunsbblöcke löschen
				DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderPayments", "OrderID=" + lOrderID.ToString());

				//Kunden
				DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderAddresses", "OrderID=" + lOrderID.ToString());

			    //Attribute löschen
				DataMethods2.glDBDelete(oClientInfo, "tdAttributeValues", "EntityID=3000 AND RecordID=" + lOrderID.ToString());

				// Stock reservations are removed only when lStateOutput is 1 and the WWS2048
				// edition check passes. The reservation is found through its reference to entity
				// 3000 and this order ID.
				if (oOrderType.lStateOutput == 1 && Editions.gbCheckDBEditions(oClientInfo, "WWS2048")) {
					//but only for output state SV
					//get reservation 
					int lReservationID = DataMethods.glGetDBValue(oClientInfo, "ReservationID", "tdStockReservations", "ShowReferenceEntityID=3000 AND ShowReferenceID=" + lOrderID.ToString(), 0);
					if (lReservationID != 0) {
						var oReservation = new dorrador.BusinessTasks.Stock.StockReservation.Reservation();
						if (oReservation.bLoad(oClientInfo, lReservationID))  oReservation.bDelete(oClientInfo);
					}

				}

				//Verbindungen zu Dokumenten löschen
				DataMethods2.glDBDelete(oClientInfo, "tdDocumentReferences", "ReferenceID=" + lOrderID.ToString() + " AND TypeID=8");

				//Auftrag löschen
				DataMethods2.glDBDelete(oClientInfo, "tdSalesOrders", "OrderID=" + lOrderID.ToString());

				//Aufgaben können noch da sein (zB auch wenn der Auftrag offen ist)
				Recordset oRS = DataMethods.grsGetDBRecordset(oClientInfo, "TaskID", "tsTasks", "TaskCommand = 'SalesOrders;" + lOrderID.ToString() + "'");
				// Tasks pointing at this order are matched by their command text; for example,
				// order 512 gives 'SalesOrders;512', the same format used for the reopen task
				// below. Each matching task is loaded and deleted.
				while (!oRS.EOF) {
					var appoitment = new dorrador.BusinessTasks.Base.General.Appointment();
					int lTaskID = oRS["TaskID"].lValue;
					if (appoitment.gbLoad(oClientInfo, lTaskID))  appoitment.gbDel();
					oRS.MoveNext();
				}


				//Event auslösen
				if (!SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrder", "Delete", "", oSalesOrder, ref sMsg)) {
					// A refusal from the after-event still rolls everything back, because the
					// transaction has not been committed yet.
					oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
						oClientInfo.oErrors.bAdd(0, sMsg);
					return false;
				}

				//Protokoll schreiben
				if (oSalesOrder.oMember.get_lProp("OrderState", 0) > 0) {
					// The journal entry is built from the order loaded in memory, because its
					// database row was already deleted above. It is written only for processed
					// orders (OrderState above 0).
					lDeleteID = RecordID.glGetNextRecordID(oClientInfo, "tdOrderDeleteJournal");
					sStmt = "INSERT INTO tdOrderDeleteJournal(DeleteID, NumberRange, OrderNumber, UserName, DeleteDate, OrderTypeDesc,CustomerNumber,Matchcode,OrderSumGross) " + "VALUES(" + lDeleteID.ToString() + "," + DataTools.gsStr2Sql(oOrderType.sNumberRange) + "," + DataTools.gsStr2Sql(oSalesOrder.oMember.get_sProp("OrderNumber", "")) + "," + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) + "," + DataTools.gsDateTime2Sql(DateTime.Now) + "," + DataTools.gsStr2Sql(oSalesOrder.oMember.get_sProp("OrderTypeDesc", "")) + "," + DataTools.gsStr2Sql(oSalesOrder.oMember.get_sProp("CustomerNumber", "")) + "," + DataTools.gsStr2Sql(oSalesOrder.oMember.get_sProp("Matchcode", "")) + "," + DataTypeFunctions.Str(oSalesOrder.oMember.get_cProp("OrderSumGross", 0.0m)) + ")";

					DataMethods2.glDBExecute(oClientInfo, sStmt);

					// An optional memo text left in this client value is attached to the new
					// journal entry and then cleared, so it is not reused for a later deletion.
					sStmt = ClientValues.gsGetClientValue(oClientInfo, "SalesOrderDeleteJournalMemoText", "");
					if (sStmt.bIsNotNullOrEmpty()) {
						DataMethods2.gbUpdateMemo(oClientInfo, "tdOrderDeleteJournal", "MemoText", sStmt, "DeleteID=" + lDeleteID.ToString());
						ClientValues.gbClearClientValue(oClientInfo, "SalesOrderDeleteJournalMemoText");
					}


				}

				bRet = oClientInfo.oDataConn.gbCommitTrans(oClientInfo);



				// Runs only after a successful commit, for lFincancials -4 with a reference order
				// that still exists. If reopening fails, the returned result is not changed;
				// instead a task due today is created for the current user, carrying the collected
				// error text.
				if (bRet && oOrderType.lFincancials == -4 && lReferenceOrderID != 0) {

					//ist der Auftrag noch da?
					if (DataMethods.gbDBExistsPQ(oClientInfo, "OrderID", "tdSalesOrders", 
                        "OrderID=@OrderID", new QueryParams("OrderID", lReferenceOrderID))) {
						bool bRes;
						bRes = SalesOrderTools.gbSetOrderNonCompleted(oClientInfo, lReferenceOrderID);
						if (!bRes) {
							//Fehlermeldung
							var task = new dorrador.BusinessTasks.Base.General.Task();
							task.gbNew(oClientInfo);
							task.oMember.set_Prop("UserName", oClientInfo.oClientProperties.sCurrentUser);
							task.oMember.set_Prop("CreatorName", oClientInfo.oClientProperties.sCurrentUser);
							task.oMember.set_Prop("TaskDate", DateTime.Today);
							task.oMember.set_Prop("TaskDueDate", DateTime.Today);
							task.oMember.set_Prop("CreationDate", DataTools.gsDateTime2Sql(DateTime.Now));
							task.oMember.set_Prop("TaskCommand", string.Format("{0};{1}", "SalesOrders", lReferenceOrderID));
							string Desc = Dictionary.gsTranslate(oClientInfo, "Auftrag $1 konnte nicht wieder eröffnet werden");
							Desc = StringFunctions.Replace(Desc, "$1", Entities.gsGetEntityDesc(oClientInfo, "SalesOrders", lReferenceOrderID), true);
							task.oMember.set_Prop("TaskDesc", Desc);
							Desc = Dictionary.gsTranslate(oClientInfo, "Nach dem Löschen der Schlussrechnung konnte der Auftrag nicht wieder eröffnet werden.") + StringFunctions.vbCrLf()
                                    + StringFunctions.vbCrLf() + oClientInfo.oErrors.sErrText() + StringFunctions.vbCrLf()
                                    + StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, "Bitte bearbeiten Sie den Auftrag manuell.");
							task.oMember.set_Prop("TaskText", Desc);
							task.glSave(oClientInfo, false, false);
						}
					}
				}

				return bRet;
			}
			 catch (Exception ex) {
				oClientInfo.LogSysEvent("Error in gbDeleteSalesOrder: " + ex.Message);
				oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
				throw ex;
			}
		}

		/// <summary>
		/// Returns false with a message for an unprocessed order (OrderState 0). Otherwise it
		/// clears tmpXmlOrder and sets OrderState to 1 unless the state is 3; for example, state 2
		/// becomes 1 and state 3 stays 3. These updates are written immediately, outside any
		/// transaction, so they remain even if the accounting step below fails.
		/// </summary>
		public static bool gbResetOrder(ClientInfo oClientInfo, int lOrderID, ref string sMsg) {
			int lState;
			string sSQLWhere;
			bool bNonCompleted;
			int lManualOrderState;
			DateTime dtBookingDate;
			int lDivisionNr;
			int lOrderType;
			SalesOrderType oOrderType;
			
			sSQLWhere = "OrderID=" + lOrderID.ToString();
			lState = DataMethods.glGetDBValue(oClientInfo, "OrderState", "tdSalesOrders", sSQLWhere);

			if (lState == 0) {
				sMsg = Dictionary.gsTranslate(oClientInfo, "Dieser Beleg wurde noch nicht verarbeitet und kann daher nicht zurückgesetzt werden.");
				return false;
			}

			DataMethods2.glDBUpdate(oClientInfo, "tdSalesOrders", "tmpXmlOrder=NULL", sSQLWhere);
			//reset error state
			if (lState != 3) DataMethods2.glDBUpdate(oClientInfo, "tdSalesOrders", "OrderState=1", sSQLWhere);


			oOrderType = new SalesOrderType();
			lOrderType = DataMethods.glGetDBValue(oClientInfo, "OrderType", "tdSalesOrders", sSQLWhere);
			oOrderType.gbInit(oClientInfo, lOrderType);

			// Order types without financials need no accounting transfer, so the reset ends here
			// with success.
			if (oOrderType.lFincancials == 0) return true;

			lManualOrderState = DataMethods.glGetDBValue(oClientInfo, "ManualOrderState", "tdSalesOrders",  sSQLWhere);

			//this might be a non completed order
			if (lManualOrderState == 0) {
				// A ManualOrderState of 0 counts as non-completed; otherwise the
				// TransferAccounting flag of that state decides.
				bNonCompleted = true;
			}
			else {
				bNonCompleted = DataMethods.glGetDBValue(oClientInfo, "TransferAccounting", "tdSalesOrderStates", "StateID=" + lManualOrderState.ToString()) != 0;
			}

			if (bNonCompleted) {
				lDivisionNr = DataMethods.glGetDBValue(oClientInfo, "DivisionNr", "tdSalesOrders", sSQLWhere);
				// A missing BookingDate falls back to new DateTime(0), which equals
				// DateTime.MinValue.
				dtBookingDate = DataMethods.gdtGetDBValue(oClientInfo, "BookingDate", "tdSalesOrders", sSQLWhere, new DateTime(0));

				// Queues an accounting transfer item for this order with its booking date and
				// division. On failure, the collected error text is returned through sMsg.
				if (!dorrador.BusinessTasks.OpenItems.TransferAccounting.AccTransfer.gbAddTransferItem(
					oClientInfo, 1, lOrderID, dtBookingDate, lDivisionNr)) {
					sMsg = oClientInfo.oErrors.sErrText();
					return false;
				}
			}
			return true;
		}

		/// <summary>
		/// When the read-only check returns false, the whole order is saved, and a nonzero save
		/// result counts as success. Otherwise only commissions may change, and only if the general
		/// property SalesOrdersMain_ChangeReadOnlyCommissions is set. Without that property, a
		/// translated notice is appended to the order's Message property and false is returned.
		/// </summary>
		public static bool gbSaveCommissions(ClientInfo oClientInfo, SalesOrder oSalesOrder) {

			//Prüfen, ob dieser Beleg noch geändert werden darf
			bool bOrderIsOpen;
			string sMsg = "";

			bOrderIsOpen = SalesOrderInfo.gbGetOrderInfoReadOnly(oClientInfo, oSalesOrder.lOrderID, ref sMsg);
			
			if (!bOrderIsOpen) {
				return (glSaveSalesOrder(oClientInfo, oSalesOrder, false) != 0);
			}
			else {
				if (!dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrdersMain_ChangeReadOnlyCommissions", false)) {
					oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Dieser Beleg kann nicht mehr geändert werden."));
					return false;
				}

				// The order is recalculated before commissions are saved. The commissions of each
				// position are then saved, the per-position results are not used, and true is
				// returned.
				SalesOrderMethods.gbRecalcOrder(oClientInfo, oSalesOrder);

				foreach (SalesOrderPos pPos in oSalesOrder.Positions) mbSavePosCommissions(oClientInfo, oSalesOrder, pPos);
				return true;
			}
		}
	}
}
