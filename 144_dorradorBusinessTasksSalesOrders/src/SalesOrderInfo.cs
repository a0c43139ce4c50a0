/*
 * Decides whether a sales order may still be edited, checks that its positions carry enough
 * variant, serial-number and combination detail, and looks up follow-up orders for messages.
 * gbGetOrderInfoReadOnly reads the order header once and then runs a fixed sequence of permission,
 * event, journal, accounting, period and follow-up checks. It stops at the first check that blocks
 * and leaves that check's translated reason in sMsg. gbGetOrderInfoMissingVariants loads the full
 * order, walks its positions and hands nested combinations to a recursive helper that appends to
 * the same ID list. glGetNewFollowOrderID and gsGetNewFollowOrderMsg are separate lookups on
 * tdSalesOrders, and all methods are static with no shared state.
 */
namespace dorrador.BusinessTasks.Sales.Orders
{
	using System;
	using System.Data.Common;
	using dorrador.Sys.Data;
	using dorrador.Sys.Main;
	using dorrador.Sys.Permissions;
	using dorrador.Sys.Tools;
	using dorrador.Sys.Xml;
	using dorrador.BusinessTasks.OpenItems.TransferAccounting;


	/// <summary>
	/// Holds only static helpers, each taking the ClientInfo first and passing it on to every data,
	/// permission and translation call.
	/// </summary>
	public class SalesOrderInfo
	{
		/// <summary>
		/// Returns true when the order must be treated as read-only, with sMsg holding the reason,
		/// and false when it may be edited. A missing order row also yields false, so the return
		/// value alone does not separate it from an editable order. The checks run in a fixed order
		/// and the first blocking one wins; rights are checked before any database read.
		/// </summary>
		public static bool gbGetOrderInfoReadOnly(ClientInfo oClientInfo, int lOrderID, ref string sMsg)
		{
			var rsInfo = new Recordset();
			string sLastOrderNr = "";
			string sMsgTemp = "";
			bool bRetVal = false;

			SalesOrderType oOrderType;

			DynamicObject oEventArgs;

			// An ID of 0 stands for a new order, which additionally needs insert rights; update
			// rights are still checked below for new and existing orders alike.
			if (lOrderID == 0)
			{
				if (!Permissions.gbCheckDataPermissionInsert(oClientInfo, "BaseEdit_SalesOrders"))
				{
					sMsg = Dictionary.gsTranslate(oClientInfo, "Sie haben nicht das Recht, Belege zu erstellen.");
					return true;
				}
			}

			if (!Permissions.gbCheckDataPermissionUpdate(oClientInfo, "BaseEdit_SalesOrders"))
			{
				sMsg = Dictionary.gsTranslate(oClientInfo, "Sie haben nicht das Recht, Belege zu verändern.");
				return true;
			}
			else
			{
				// Clears any incoming text before the remaining checks.
				sMsg = "";
			}

			// Loads the header fields the later checks use; this single row serves every check
			// below.
			rsInfo = DataMethods.grsGetDBRecordset(oClientInfo,
													"OrderNumber,BookingPeriod,OrderType,OrderState,SalesOrderERPID,OrderSumGross,"
													+ "BookingDate,DivisionNr,InvoiceJournal,POSPointOfSaleID",
													"tdSalesOrders",
													"OrderID=" + lOrderID,
													"", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (rsInfo.EOF) return false;

			oOrderType = new SalesOrderType();
			// The order type's settings (state output, financials, warehouse stock, offer flag)
			// decide which of the following checks apply.
			oOrderType.gbInit(oClientInfo, rsInfo.get_Fields("OrderType").lValue);

			// *** Event beforeEvent raisen ***
			oEventArgs = new DynamicObject();
			oEventArgs.set_Prop("OrderID", lOrderID);
			oEventArgs.set_Prop("OrderType", oOrderType);
			// Gives event handlers the order ID and type before any built-in check. A failed raise
			// makes the order read-only with the handler's text appended. A handler that sets Exit
			// ends the check with its Result, where true means read-only and the message comes
			// from CompleteMessage or, if that is empty, from the standard heading plus Message.
			if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "OrderInfoReadOnly", "", oEventArgs, ref sMsg))
			{
				sMsgTemp = Dictionary.gsTranslate(oClientInfo, "Der Beleg kann nicht geändert werden!");
				sMsg = sMsgTemp + StringFunctions.vbCrLf() + sMsg + StringFunctions.vbCrLf();
				return true;
			}
			if (oEventArgs.get_bProp("Exit", false))
			{
				if (oEventArgs.get_bProp("Result", false))
				{
					sMsg = oEventArgs.get_sProp("CompleteMessage", "");
					if (sMsg.bIsNullOrEmpty())
					{
						sMsgTemp = Dictionary.gsTranslate(oClientInfo, "Der Beleg kann nicht geändert werden!");
						sMsg = sMsgTemp + StringFunctions.vbCrLf() + oEventArgs.get_sProp("Message", "") + StringFunctions.vbCrLf();
					}
				}
				return (oEventArgs.get_bProp("Result", false));
			}

			// Prüfung auf Ausgangsrechnung
			if ((DataTypeFunctions.glCInt(DataTypeFunctions.Abs(oOrderType.lStateOutput)) & (int)SalesOrderType.enumOrderStateOutput.Invoice) != 0
				&& rsInfo.get_Fields("OrderState").lValue > 0)
			{
				// Applies only when the absolute state output has the Invoice bit and the order
				// state is above 0. The last number printed in the final invoice journal is kept
				// per year and division: division 0 is checked first, then the order's own
				// division. The year is the booking period divided by 1000, e.g. 1234005 gives
				// 1234.005 and so 1234. Numbers are compared as text; a stored number equal to or
				// greater than this order's number blocks editing, while an empty stored value
				// sorts before any non-empty number and blocks nothing.
				sLastOrderNr = GeneralProperties.gsGetGeneralProperty(oClientInfo, "InvoiceJournal_LastOrderNr", "", 0, DataTypeFunctions.glCInt(rsInfo.get_Fields("Bookingperiod").lValue / 1000.0));
				if (0 <= string.Compare(sLastOrderNr, rsInfo.get_Fields("OrderNumber").sValue))
				{
					sMsgTemp = Dictionary.gsTranslate(oClientInfo, "Der Beleg kann nicht geändert werden!");
					sMsg = sMsgTemp + StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, "Er ist bereits im endgültigen Rechnungsausgangsbuch gedruckt.");
					return true;
				}

				sLastOrderNr = GeneralProperties.gsGetGeneralProperty(oClientInfo, "InvoiceJournal_LastOrderNr", "", rsInfo.get_Item("DivisionNr").lValue, DataTypeFunctions.glCInt(rsInfo.get_Fields("Bookingperiod").lValue / 1000.0));
				if (0 <= string.Compare(sLastOrderNr, rsInfo.get_Fields("OrderNumber").sValue))
				{
					sMsgTemp = Dictionary.gsTranslate(oClientInfo, "Der Beleg kann nicht geändert werden!");
					sMsg = sMsgTemp + StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, "Er ist bereits im endgültigen Rechnungsausgangsbuch gedruckt.");
					return true;
				}
			}

			// Prüfung auf gedrucktes Rechnungsjournal
			if (rsInfo.get_Item("InvoiceJournal").bValue)
			{
				// The per-order InvoiceJournal flag blocks editing regardless of the number
				// comparison above.
				sMsgTemp = Dictionary.gsTranslate(oClientInfo, "Der Beleg kann nicht geändert werden!");
				sMsg = sMsgTemp + StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, "Er ist bereits im endgültigen Rechnungsausgangsbuch gedruckt.");
				return true;
			}

			// Prüfung auf Finanzbuchhaltung
			if (oOrderType.lFincancials != 0)
			{
				// Any nonzero financials setting, positive or negative, triggers the
				// accounting-transfer check.
				if (!AccTransfer.gbTransferItemChangeable(oClientInfo, 1, lOrderID))
				{
					sMsgTemp = Dictionary.gsTranslate(oClientInfo, "Der Beleg kann nicht geändert werden!");
					sMsg = sMsgTemp + StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, "Er ist bereits an die Finanzbuchhaltung übergeben worden.");
					return true;
				}
			}

			// Keine Ausgangsrechnung existiert noch Offene Posten
			if (oOrderType.lFincancials < 0)
			{
				// Only negative financials settings reach this check, and holders of the
				// SalesOrderChangePayed task skip it. The order's debtor open item (BookingSource
				// 0) blocks editing when something was invoiced and the item is either flagged
				// completed or has an open amount of zero, computed as invoiced minus paid minus
				// cash discount. For example, 100 invoiced, 97 paid and 3 discount leaves 0 and
				// blocks. When no open item exists, nothing is blocked.
				if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesOrderChangePayed", "", "Vollständig bezahlte Rechnungen ändern"))
				{
					var rsOP = DataMethods.grsGetDBRecordset(oClientInfo,
						"Completed, SumInvoicedInternal, "
						+ " (SumInvoicedInternal-SumPayedInternal-SumCashDiscountInternal) AS OpenAmount",
						"tdOpenItemsDebtMain", "BookingSource=0 AND BookingID=" + lOrderID,
						"", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					if (!rsOP.EOF)
					{
						if (rsOP.get_Item("SumInvoicedInternal").cValue > decimal.Zero
							&& (rsOP.get_Item("Completed").bValue || rsOP.get_Item("OpenAmount").cValue == decimal.Zero))
						{
							sMsgTemp = Dictionary.gsTranslate(oClientInfo, "Der Beleg kann nicht geändert werden!");
							sMsg = sMsgTemp + StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, "Der Offene Posten wurde bereits vollständig bezahlt.");
							return true;
						}
					}
				}
			}

			// Prüfung auf Zentralregulierung
			if (DataMethods.gbDBExists(oClientInfo, "OrderID", "tdCentralTransactorBatchItems", "OrderID=" + lOrderID,
										PublicEnums.wfEnumDataSources.wfDataSourceData))
			{
				// Any row for this order in the central-settlement batch items makes it read-only,
				// whatever the user's rights.
				sMsgTemp = Dictionary.gsTranslate(oClientInfo, "Der Beleg kann nicht geändert werden!");
				sMsg = sMsgTemp + StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, "Er wurde bereits an einen Zentralregulier abgerechnet.");
				return true;
			}

			// Prüfung auf Belegstatus für Vertriebsbelege
			if (rsInfo.get_Fields("OrderState").lValue == 1)
			{
				// For state 1 orders, the general task permission lets the user through at once.
				// Otherwise each matching category asks for its own permission: first offer, then
				// the FreeOrder, Delivery and Invoice bits of the absolute state output, then
				// financials. The !bRetVal guards stop at the first missing permission, so a
				// single denied category is enough to block, and a type matching no category is
				// allowed.
				if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesOrders_ChangeSavedOrders", ""))
				{
					int lStateOut = DataTypeFunctions.glCInt(DataTypeFunctions.Abs(oOrderType.lStateOutput));

					bRetVal = false;
					if (oOrderType.bIsOffer) bRetVal = !Permissions.gbCheckTaskPermission(oClientInfo, "SalesOrders_ChangeSaved_Offers");

					if (!bRetVal && (lStateOut & (int)SalesOrderType.enumOrderStateOutput.FreeOrder) != 0)
						bRetVal = !Permissions.gbCheckTaskPermission(oClientInfo, "SalesOrders_ChangeSaved_Orders");
					if (!bRetVal && (lStateOut & (int)SalesOrderType.enumOrderStateOutput.Delivery) != 0)
						bRetVal = !Permissions.gbCheckTaskPermission(oClientInfo, "SalesOrders_ChangeSaved_Deliveries");
					if (!bRetVal && (lStateOut & (int)SalesOrderType.enumOrderStateOutput.Invoice) != 0)
						bRetVal = !Permissions.gbCheckTaskPermission(oClientInfo, "SalesOrders_ChangeSaved_Invoices");
					// Financials types need the invoice permission even when the Invoice bit of
					// the state output is clear.
					if (!bRetVal && oOrderType.lFincancials != 0)
						bRetVal = !Permissions.gbCheckTaskPermission(oClientInfo, "SalesOrders_ChangeSaved_Invoices");
					if (bRetVal)
					{
						sMsgTemp = Dictionary.gsTranslate(oClientInfo, "Der Beleg kann nicht geändert werden!");
						sMsg = sMsgTemp + StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, "Sie haben nicht die Berechtigung, verarbeitete Belege zu ändern.");
						return true;
					}
				}
			}
			else
			{
				if (rsInfo.get_Fields("OrderState").lValue == 3)
				{
					// Runs the same category chain as for state 1, but with the permissions for
					// printed orders, when the state is 3.
					if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesOrders_ChangePrintedOrders", ""))
					{
						int lStateOut = DataTypeFunctions.glCInt(DataTypeFunctions.Abs(oOrderType.lStateOutput));

						bRetVal = false;
						if (oOrderType.bIsOffer) bRetVal = !Permissions.gbCheckTaskPermission(oClientInfo, "SalesOrders_ChangePrinted_Offers");

						if (!bRetVal && (lStateOut & (int)SalesOrderType.enumOrderStateOutput.FreeOrder) != 0)
							bRetVal = !Permissions.gbCheckTaskPermission(oClientInfo, "SalesOrders_ChangePrinted_Orders");
						if (!bRetVal && (lStateOut & (int)SalesOrderType.enumOrderStateOutput.Delivery) != 0)
							bRetVal = !Permissions.gbCheckTaskPermission(oClientInfo, "SalesOrders_ChangePrinted_Deliveries");
						if (!bRetVal && (lStateOut & (int)SalesOrderType.enumOrderStateOutput.Invoice) != 0)
							bRetVal = !Permissions.gbCheckTaskPermission(oClientInfo, "SalesOrders_ChangePrinted_Invoices");
						if (!bRetVal && oOrderType.lFincancials != 0)
							bRetVal = !Permissions.gbCheckTaskPermission(oClientInfo, "SalesOrders_ChangePrinted_Invoices");
						if (bRetVal)
						{
							sMsgTemp = Dictionary.gsTranslate(oClientInfo, "Der Beleg kann nicht geändert werden!");
							sMsg = sMsgTemp + StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, "Sie haben nicht die Berechtigung, gedruckte Belege zu ändern.");
							return true;
						}
					}
				}
			}

			// Prüfung auf Geschäftsjahreswechsel
			int lFiscYear = DataTypeFunctions.glCInt(StringFunctions.Left(rsInfo.get_Item("BookingPeriod").sValue, 4));
			// The fiscal year is the first four characters of the booking period; a period that
			// yields 0, and any order in state 0, skip the year write check.
			if (lFiscYear > 0 && rsInfo.get_Fields("OrderState").lValue != 0)
			{
				if (!Permissions.gbCheckYearPermissionWrite(oClientInfo, lFiscYear))
				{
					sMsgTemp = Dictionary.gsTranslate(oClientInfo, "Der Beleg kann nicht geändert werden!");
					sMsg = sMsgTemp + StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, "Sie haben nicht die Berechtigung, Belege dieses Geschäftsjahres zu ändern.");
					return true;
				}
			}

			// Entity Permissions
			if (!EntityPermissions.gbGetEntityWritePermission(oClientInfo, "SalesOrders", lOrderID))
			{
				sMsgTemp = Dictionary.gsTranslate(oClientInfo, "Der Beleg kann nicht geändert werden!");
				sMsg = sMsgTemp + StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, "Sie haben nicht die Berechtigung, diesen Datensatz zu ändern.");
				return true;
			}

			// Prüfung Dokumentensperre
			int lLockType = DataMethods.glGetDBValue(oClientInfo, "LockType", "tdSalesOrderLocks", "OrderID=" + lOrderID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
			// Any nonzero lock type blocks editing. Its description from the lock-type table is
			// translated and becomes the reason, so an unknown lock type gives an empty reason
			// line.
			if (lLockType != 0)
			{
				string msLockDesc = DataMethods.gsGetDBValue(oClientInfo, "LockTypeDesc", "tdSalesOrderLockTypes", "LockTypeID=" + lLockType, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
				sMsgTemp = Dictionary.gsTranslate(oClientInfo, "Der Beleg kann nicht geändert werden!");
				sMsg = sMsgTemp + StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, msLockDesc);
				return true;
			}

			// Finanzbuchhaltung
			bRetVal = !(oOrderType.lStateOutput == 0 && oOrderType.lWarehouseStock == 0) || oOrderType.lFincancials != 0;

			// From here on, bRetVal means the locked-period check applies. It starts true when the
			// type has state output, warehouse stock or financials. A FreeOrder type drops out
			// when the ChangeOrdersInLockedPeriods property is set, and any type listed in
			// AllowedSalesOrderTypesInLockedPeriods drops out as well.
			if (bRetVal)
			{
				// *** Permission ***
				if (oOrderType.lStateOutput == (int)SalesOrderType.enumOrderStateOutput.FreeOrder)
				{
					bRetVal = !GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrders_ChangeOrdersInLockedPeriods", false);
				}
				string sAllowedOrderTypes = GeneralProperties.gsGetGeneralProperty(oClientInfo, "AllowedSalesOrderTypesInLockedPeriods");
				if (sAllowedOrderTypes.bIsNotNullOrEmpty())
				{
					// Wrapping the list in semicolons makes matching exact: "5;12" becomes
					// ";5;12;", so type 12 finds ";12;" while type 1 looks for ";1;" and does not
					// match.
					sAllowedOrderTypes = ";" + sAllowedOrderTypes + ";";
					if (sAllowedOrderTypes.Contains(";" + oOrderType.lOrderType + ";")) bRetVal = false;
				}
			}

			// *** Period locked ***
			if (bRetVal && rsInfo.get_Item("OrderState").lValue > 0
				&& Period.gbPeriodLocked(oClientInfo, rsInfo.get_Fields("Bookingperiod").lValue))
			{
				// Reached only when the period check still applies, the order is past state 0 and
				// its booking period is locked.
				sMsgTemp = Dictionary.gsTranslate(oClientInfo, "Der Beleg kann nicht geändert werden!");
				sMsg = sMsgTemp + StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, "Die Buchungsperiode ist gesperrt.") + StringFunctions.vbCrLf();
				return true;
			}

			// Keine Auftragsbestätigung vorhanden
			if (oOrderType.lStateOutput == (int)SalesOrderType.enumOrderStateOutput.FreeOrder)
			{
				// For FreeOrder types, a main position with State2 above 0 means part of the order
				// has been processed further; without the transferred-orders task this blocks
				// editing.
				if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesOrders_ChangeTransferedOrders", ""))
				{
					bool mbOrdersAvailable = false;
					mbOrdersAvailable = DataMethods.gbDBExists(oClientInfo, "mp.MainPositionID", "tdSalesOrderPos p "
								+ " INNER JOIN tdSalesOrderMainPos mp ON p.MainPosID=mp.MainPositionID",
								"p.OrderID=" + lOrderID + " AND mp.State2>0 ",
								PublicEnums.wfEnumDataSources.wfDataSourceData);

					if (mbOrdersAvailable)
					{
						sMsgTemp = Dictionary.gsTranslate(oClientInfo, "Der Beleg kann nicht geändert werden!");
						sMsg = sMsgTemp + StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, "Sie haben nicht die Berechtigung, bereits weiterverarbeitete Auftragsbelege zu ändern.");
						return true;
					}
				}
			}

			// Neuer Auftrag vorhanden - für Positionen ohne Referenzposition
			if (oOrderType.lStateOutput == (int)SalesOrderType.enumOrderStateOutput.FreeOrder)
			{
				// Users who passed the previous check can still be stopped here. The order counts
				// as completely processed when some main position has State2 above 0 and none
				// remains with State2 below State1 and Completed1 equal to 0. For example, State1
				// 10 and State2 10 on every position is complete and blocks, while State2 4 on one
				// uncompleted position is still pending and lets the edit through.
				if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesOrders_ChangeCompleteTransferedOrders"))
				{
					bool mbOrdersAvailable = false, mbPendindOrders = false;

					mbOrdersAvailable = DataMethods.gbDBExists(oClientInfo, "mp.MainPositionID", "tdSalesOrderPos p "
									   + " INNER JOIN tdSalesOrderMainPos mp ON p.MainPosID=mp.MainPositionID",
									   "p.OrderID=" + lOrderID + " AND mp.State2>0 ",
										PublicEnums.wfEnumDataSources.wfDataSourceData);
					mbPendindOrders = !DataMethods.gbDBExists(oClientInfo, "mp.MainPositionID", "tdSalesOrderPos p "
									  + " INNER JOIN tdSalesOrderMainPos mp ON p.MainPosID=mp.MainPositionID",
									  "p.OrderID=" + lOrderID + " AND (mp.State2<mp.State1) AND mp.Completed1=0 ",
									  PublicEnums.wfEnumDataSources.wfDataSourceData);

					if (mbOrdersAvailable && mbPendindOrders)
					{
						sMsgTemp = Dictionary.gsTranslate(oClientInfo, "Der Beleg kann nicht geändert werden!");
						sMsg = sMsgTemp + StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, "Sie haben nicht die Berechtigung, bereits vollständig weiterverarbeitete Auftragsbelege zu ändern.");
						return true;
					}
				}
			}

			// Neue Lieferung oder neuer Lieferschein vorhanden - für Positionen ohne Referenzposition
			if (oOrderType.lStateOutput == (int)SalesOrderType.enumOrderStateOutput.Deliverynotes
				|| oOrderType.lStateOutput == (int)SalesOrderType.enumOrderStateOutput.Delivery)
			{
				// Delivery types are blocked once any of their positions is referenced by another
				// position through ReferencePosID, unless the user has the transferred-deliveries
				// task.
				if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesOrders_ChangeTransferedDeliveries", ""))
				{
					bool bLiefBelegeVorhanden = false;
					bLiefBelegeVorhanden = DataMethods.gbDBExists(oClientInfo, "p2.OrderPosID", "tdSalesOrderPos p "
							+ " INNER JOIN tdSalesOrderPos p2 ON p.OrderPosID=p2.ReferencePosID", "p.OrderID=" + lOrderID,
							PublicEnums.wfEnumDataSources.wfDataSourceData);
					if (bLiefBelegeVorhanden)
					{
						sMsgTemp = Dictionary.gsTranslate(oClientInfo, "Der Beleg kann nicht geändert werden!");
						sMsg = sMsgTemp + StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, "Sie haben nicht die Berechtigung, bereits weiterverarbeitete Lieferbelege zu ändern.");
						return true;
					}
				}
			}

			// Prüfung auf Belegstatus für Auftrags- und Lieferschein-Belege
			if (rsInfo.get_Item("OrderState").lValue == 1 || rsInfo.get_Item("OrderState").lValue == 3)
			{
				// Prüfung auf Positionszuordnung zu Kassenbelegen
				if (rsInfo.get_Item("POSPointOfSaleID").lValue > 0)
				{
					// Saved or printed orders entered through a point of sale can't be edited when
					// the type's absolute state output includes the Invoice bit.
					if ((DataTypeFunctions.glCInt(DataTypeFunctions.Abs(oOrderType.lStateOutput)) & (int)SalesOrderType.enumOrderStateOutput.Invoice) == (int)SalesOrderType.enumOrderStateOutput.Invoice)
					{
						sMsgTemp = Dictionary.gsTranslate(oClientInfo, "Der Beleg kann nicht geändert werden.");
						sMsg = sMsgTemp + StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, "Er wurde im Kassenmodul erfasst.");
						return true;
					}
				}
			}
			// No check blocked, so the order is editable.
			return false;
		}

		/// <summary>
		/// Searches a combination tree depth-first for lOrderPosCombID. Each element is compared
		/// before its children are searched, and only elements with CombinationsMark 1 are
		/// descended into. The first match ends the search, and null is returned if nothing
		/// matches. lOrderPosCombID is passed by reference but is not changed.
		/// </summary>
		public static SalesOrderPosComb goGetSalesOrderPosComb(ClientInfo oClientInfo, Collection oSalesOrderPosComb, ref int lOrderPosCombID)
		{
			SalesOrderPosComb oRetVal = null;

			foreach (var oSalesOrderPosComb2 in oSalesOrderPosComb)
			{
				SalesOrderPosComb oSalesOrderPosComb3 = (SalesOrderPosComb)oSalesOrderPosComb2;

				if (oSalesOrderPosComb3.oMember.get_lProp("OrderPosCombID") == lOrderPosCombID)
				{
					oRetVal = oSalesOrderPosComb3;
					break;
				}

				if (oSalesOrderPosComb3.oMember.get_lProp("CombinationsMark") == 1)
				{
					oRetVal = SalesOrderInfo.goGetSalesOrderPosComb(oClientInfo, oSalesOrderPosComb3.Combinations, ref lOrderPosCombID);
					if (oRetVal != null)
					{
						break;
					}
				}
			}
			return oRetVal;
		}

		public static bool gbGetOrderInfoMissingVariants(ClientInfo oClientInfo, int lOrderID, ref string sOrderPosIDs)
		{
			// Runs the same check while skipping combinations.
			return gbGetOrderInfoMissingVariants(oClientInfo, lOrderID, ref sOrderPosIDs, false);
		}

		/// <summary>
		/// Returns true when every considered position has complete detail; otherwise it returns
		/// false, with sOrderPosIDs holding the failing IDs separated by semicolons. Plain IDs
		/// denote positions, and "C-pos-comb" entries denote combinations. A position can be listed
		/// twice when both its variants and its serial numbers fall short. If the order can't be
		/// loaded, the result is false with an empty list.
		/// </summary>
		public static bool gbGetOrderInfoMissingVariants(ClientInfo oClientInfo, int lOrderID, ref string sOrderPosIDs, bool bWithCombinations)
		{
			var oSalesOrder = new SalesOrder();
			decimal cSumVar;
			bool lStock, lChargeSerialNumbers;

			sOrderPosIDs = "";

			if (!oSalesOrder.gbLoad(oClientInfo, lOrderID, false)) return false;

			// Both flags come from the order's type and decide which checks apply to every
			// position.
			lStock = DataMethods.gbGetDBValue(oClientInfo, "WarehouseStock", "tdSalesOrderTypes", "OrderType=" + oSalesOrder.oMember.get_lProp("OrderType"), false, PublicEnums.wfEnumDataSources.wfDataSourceData);
			lChargeSerialNumbers = DataMethods.gbGetDBValue(oClientInfo, "CheckSerialCharge", "tdSalesOrderTypes", "OrderType=" + oSalesOrder.oMember.get_lProp("OrderType"), false, PublicEnums.wfEnumDataSources.wfDataSourceData);

			foreach (SalesOrderPos oSalesOrderPos in oSalesOrder.Positions)
			{
				// Only position types below 3 that are not deleted are checked.
				if ((oSalesOrderPos.oMember.get_lProp("PosType") < 3) && (oSalesOrderPos.oMember.get_lProp("PosDeleted") == 0))
				{
					if (lStock | lChargeSerialNumbers)
					{
						// Variant quantities must be complete when the type keeps stock, or, on
						// serial/charge-checking types, when the product has a charge dimension.
						// Sums are compared as absolute values, so a base quantity of -5 split
						// into variants of 2 and 3 sums to 5 and passes.
						if (lStock || SalesOrderInfo.bIsChargeProduct(oClientInfo, oSalesOrderPos.oMember.get_lProp("ProductID")))
						{
							// Varianten
							if (oSalesOrderPos.oMember.get_lProp("HasVariants") != 0)
							{
								cSumVar = 0;
								foreach (SalesOrderPosVar oSalesOrderPosVar in oSalesOrderPos.Variants)
									cSumVar += oSalesOrderPosVar.oMember.get_cProp("BaseQuantity");
								if (System.Math.Abs(cSumVar) != System.Math.Abs(oSalesOrderPos.oMember.get_cProp("BaseQuantity")))
									sOrderPosIDs = sOrderPosIDs + ";" + oSalesOrderPos.oMember.get_lProp("OrderPosID");
							}
						}
						// SerialNumbers
						if (oSalesOrderPos.oMember.get_lProp("HasSerialNumbers") != 0)
						{
							// Each unit needs one serial number across all variants, so a base
							// quantity of -3 needs exactly 3 numbers.
							cSumVar = 0;
							foreach (SalesOrderPosVar oSalesOrderPosVar in oSalesOrderPos.Variants)
								cSumVar += oSalesOrderPosVar.SerialNumbers.Count();
							if (cSumVar != System.Math.Abs(oSalesOrderPos.oMember.get_cProp("BaseQuantity")))
								sOrderPosIDs = sOrderPosIDs + ";" + oSalesOrderPos.oMember.get_lProp("OrderPosID");
						}

					}
					// HauptVarianten
					else if (oSalesOrderPos.oMember.get_lProp("HasMainVariants") != 0)
					{
						// Main variants are checked only on types with neither stock nor
						// serial/charge checking.
						cSumVar = 0;
						foreach (SalesOrderPosVar oSalesOrderPosVar in oSalesOrderPos.Variants)
							cSumVar += oSalesOrderPosVar.oMember.get_cProp("BaseQuantity");
						if (System.Math.Abs(cSumVar) != System.Math.Abs(oSalesOrderPos.oMember.get_cProp("BaseQuantity")))
							sOrderPosIDs = sOrderPosIDs + ";" + oSalesOrderPos.oMember.get_lProp("OrderPosID");
					}

					// Kombinationen (optional)
					if (bWithCombinations && oSalesOrderPos.Combinations.Count() > 0)
					{
						// Nested combinations receive the stock flag only, so their serial numbers
						// are checked only on stock types.
						SalesOrderInfo.mbGetOrderInfoMissingVariantsComb(oClientInfo, oSalesOrderPos.Combinations, ref sOrderPosIDs, lStock, oSalesOrderPos.oMember.get_lProp("OrderPosID"));
					}
				}
			}

			// Ersten Separator entfernen
			if (sOrderPosIDs.bIsNotNullOrEmpty()) sOrderPosIDs = StringFunctions.Mid(sOrderPosIDs, 2);
			// An empty list after trimming the leading separator means nothing is missing.
			return sOrderPosIDs.bIsNullOrEmpty();
		}

		/// <summary>
		/// Applies the position checks to each combination and its subcombinations, comparing
		/// against BaseQuantityS. Failures are appended as "C-" entries keyed by the parent
		/// position ID and the combination ID, e.g. "C-17-4". Recursion passes on the same
		/// top-level position ID, so deeply nested combinations still name their root position. The
		/// return value is always true.
		/// </summary>
		private static bool mbGetOrderInfoMissingVariantsComb(ClientInfo oClientInfo, Collection colComb, ref string sOrderPosIDs, bool bStock, int lOrderPosID)
		{
			decimal cSumVar;

			cSumVar = 0;
			foreach (SalesOrderPosComb oSalesOrderPosComb in colComb)
			{
				// Varianten oder Seriell- und Chargennummern 
				if (bStock)
				{
					// Varianten
					if (oSalesOrderPosComb.oMember.get_lProp("HasVariants") != 0)
					{
						// Unlike the top-level check, stock types test variants here without
						// looking for a charge product.
						cSumVar = 0;
						foreach (SalesOrderPosCombVar oSalesOrderPosVar in oSalesOrderPosComb.Variants)
							cSumVar = cSumVar + oSalesOrderPosVar.oMember.get_cProp("BaseQuantity");
						if (System.Math.Abs(cSumVar) != System.Math.Abs(oSalesOrderPosComb.oMember.get_cProp("BaseQuantityS")))
							sOrderPosIDs = sOrderPosIDs + ";C-" + lOrderPosID + "-" + oSalesOrderPosComb.oMember.get_lProp("OrderPosCombID");
					}
					// SerialNumbers
					if (oSalesOrderPosComb.oMember.get_lProp("HasSerialNumbers") != 0)
					{
						cSumVar = 0;
						foreach (SalesOrderPosCombVar oSalesOrderPosVar in oSalesOrderPosComb.Variants)
							cSumVar += oSalesOrderPosVar.SerialNumbers.Count();
						if (cSumVar != System.Math.Abs(oSalesOrderPosComb.oMember.get_cProp("BaseQuantityS")))
							sOrderPosIDs = sOrderPosIDs + ";C-" + lOrderPosID + "-" + oSalesOrderPosComb.oMember.get_lProp("OrderPosCombID");
					}
				}
				// HauptVarianten
				else if (oSalesOrderPosComb.oMember.get_lProp("HasMainVariants") != 0)
				{
					cSumVar = 0;
					foreach (SalesOrderPosCombVar oSalesOrderPosVar in oSalesOrderPosComb.Variants)
						cSumVar = cSumVar + oSalesOrderPosVar.oMember.get_cProp("BaseQuantity");
					if (System.Math.Abs(cSumVar) != System.Math.Abs(oSalesOrderPosComb.oMember.get_cProp("BaseQuantityS")))
						sOrderPosIDs = sOrderPosIDs + ";C-" + lOrderPosID + "-" + oSalesOrderPosComb.oMember.get_lProp("OrderPosCombID");
				}

				// Untergeordnete Kombination
				if (oSalesOrderPosComb.oMember.get_lProp("CombinationsMark") == 1)
				{
					// Descends only when CombinationsMark is 1, as goGetSalesOrderPosComb does.
					SalesOrderInfo.mbGetOrderInfoMissingVariantsComb(oClientInfo, oSalesOrderPosComb.Combinations, ref sOrderPosIDs, bStock, lOrderPosID);
				}
			}

			return true;
		}

		/// <summary>
		/// Returns the lowest order ID that references lOrderID and is in state 0 or 2; the 0
		/// passed as default stands for no value found. The SQL Server NOLOCK hint reads without
		/// waiting on other transactions' locks, so uncommitted rows can be seen.
		/// </summary>
		public static int glGetNewFollowOrderID(ClientInfo oClientInfo, int lOrderID)
		{
			int lOrderIDN;
			lOrderIDN = DataMethods.glGetDBValue(oClientInfo, "MIN(OrderID)", "tdSalesOrders WITH (NOLOCK) ", "OrderState IN (0,2) AND ReferenceOrderID=" + lOrderID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
			return lOrderIDN;
		}

		public static string gsGetNewFollowOrderMsg(ClientInfo oClientInfo, int lOrderID)
		{

			string sMsg, sUser;
			DateTime dtCreationDate;

			// The state of the order passed in picks the template: state 0 names the creator and
			// creation date, and any other state names the order number.
			int lOrderState = DataMethods.glGetDBValue(oClientInfo, "OrderState", "tdSalesOrders", "OrderID=" + lOrderID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

			if (lOrderState == 0)
				sMsg = "Der Beleg kann nicht weiterverarbeitet werden, da es bereits einen neuen, noch nicht verarbeiteten Beleg vom Typ \"$1\" gibt, der am $3 vom Benutzer \"$2\" angelegt wurde.";
			else
				sMsg = "Der Beleg kann nicht weiterverarbeitet werden, da es bereits einen noch nicht verarbeiteten Beleg vom Typ \"$1\" mit der Nummer \"$4\" gibt.";
			// Translation happens before substitution, so the dictionary sees the text with its $
			// placeholders; every placeholder is replaced even when the chosen template lacks it.
			sMsg = Dictionary.gsTranslate(oClientInfo, sMsg);

			sMsg = StringFunctions.Replace(sMsg, "$1", DataMethods.gsGetDBValue(oClientInfo, "OrderTypeDesc", "tdSalesOrders", "OrderID=" + lOrderID, "", PublicEnums.wfEnumDataSources.wfDataSourceData), true);
			sUser = DataMethods.gsGetDBValue(oClientInfo, "CreationUser", "tdSalesOrders", "OrderID=" + lOrderID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			// Falls back to UserName when no creation user is stored.
			if (sUser.bIsNullOrEmpty()) sUser = DataMethods.gsGetDBValue(oClientInfo, "UserName", "tdSalesOrders", "OrderID=" + lOrderID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			sMsg = StringFunctions.Replace(sMsg, "$2", User.gsGetUserDesc(oClientInfo, sUser), true);
			// A missing creation date falls back to DateTime(0), the minimum DateTime value.
			dtCreationDate = DataMethods.gdtGetDBValue(oClientInfo, "CreationDate", "tdSalesOrders", "OrderID=" + lOrderID, new DateTime(0), PublicEnums.wfEnumDataSources.wfDataSourceData);
			sMsg = StringFunctions.Replace(sMsg, "$3", dtCreationDate.ToShortDateString(), true);

			string sOrderNr = DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdSalesOrders", "OrderID=" + lOrderID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			sMsg = StringFunctions.Replace(sMsg, "$4", sOrderNr, true);

			return sMsg;
		}

		/// <summary>
		/// True when the product has at least one dimension whose dimension type has IsCharge equal
		/// to -1; only the existence of such a row is tested.
		/// </summary>
		private static bool bIsChargeProduct(ClientInfo oClientInfo, int lProductID)
		{
			var rsProDim = new FastRecordset();

			rsProDim = DataMethods.gfrsGetFastRecordset(oClientInfo, "pd.DimensionID", "tdProductDimensions pd INNER JOIN tdDimensions d ON pd.DimensionID=d.DimensionID INNER JOIN tdDimensionTypes dt ON d.DimensionType=dt.DimensionTypeID",
				"pd.ProductID=" + lProductID + " AND dt.IsCharge=-1", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			return !rsProDim.EOF;
		}

	}
}
