/*
 * Persists the dependent parts of a sales order and manages its stock session. It writes the
 * order's SA- and PA-prefixed address block, position variants and serial numbers, and nested
 * position combinations with their own variants. It also writes commissions and "attribute_"
 * properties, most of them by deleting the old rows and inserting fresh ones. Combination trees
 * are walked recursively wherever an item's CombinationsMark is 1, and mbSetPosCombinationIDs must
 * run before mbSavePosCombinations because the inserts are built from the IDs it stamps onto each
 * member. mBackupOrderValues and mRestoreOrderValues form a pair that copies key IDs into Backup_
 * properties on the same objects and writes them back.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.BusinessTasks.Stock.StockMovement;
using dorrador.BusinessTasks.Stock.StockReservation;
using dorrador.BusinessTasks.CRM.Marketing;
using dorrador.BusinessTasks.Base.Attributes;
using dorrador.BusinessTasks.Sales.Prices;
using dorrador.BusinessTasks.Stock.StockMain;
using dorrador.BusinessTasks.Base.ProductUnits;
using System.Collections.Generic;
using dorrador.BusinessTasks.Base.General;

namespace dorrador.BusinessTasks.Sales.Orders
{
	public partial class SalesOrderMethodsT
	{
		/// <summary>
		/// Keeps one tdSalesOrderAddresses row per order in step with the SA/PA properties: it
		/// updates the existing row, inserts one when none exists, or deletes it when all tested
		/// fields are empty. It returns true on every path.
		/// </summary>
		private static bool mbSaveAdditionalAddresses(
			ClientInfo oClientInfo,
			SalesOrder oSalesOrder)
		{
			string sSQLQuery;
			string qGetCondition;
			string sSAName1;
			string sSAName2;
			string sSAStreet;
			string sSAStreet2;
			string sSACountry;
			string sSAPostalCode;
			string sSACity;
			string sPAName1;
			string sPAName2;
			string sPAStreet;
			string sPAStreet2;
			string sPACountry;
			string sPAPostalCode;
			string sPACity;

			string sFields;
			string sValues;

			DynamicObject oArguments;

			// Each value is read once, so the emptiness test and the SQL built below use the same
			// strings.
			sSAName1 = oSalesOrder.oMember.get_sProp("SAName1");
			sSAName2 = oSalesOrder.oMember.get_sProp("SAName2");
			sSAStreet = oSalesOrder.oMember.get_sProp("SAStreet");
			sSAStreet2 = oSalesOrder.oMember.get_sProp("SAStreet2");
			sSACountry = oSalesOrder.oMember.get_sProp("SACountry");
			sSAPostalCode = oSalesOrder.oMember.get_sProp("SAPostalCode");
			sSACity = oSalesOrder.oMember.get_sProp("SACity");

			sPAName1 = oSalesOrder.oMember.get_sProp("PAName1");
			sPAName2 = oSalesOrder.oMember.get_sProp("PAName2");
			sPAStreet = oSalesOrder.oMember.get_sProp("PAStreet");
			sPAStreet2 = oSalesOrder.oMember.get_sProp("PAStreet2");
			sPACountry = oSalesOrder.oMember.get_sProp("PACountry");
			sPAPostalCode = oSalesOrder.oMember.get_sProp("PAPostalCode");
			sPACity = oSalesOrder.oMember.get_sProp("PACity");

			// The condition is shared by the exists check, the update and the delete; lOrderID is
			// numeric and is concatenated unquoted.
			qGetCondition = "OrderID=" + oSalesOrder.lOrderID.ToString();

			// Country and contact fields are not part of this test. Example: an order with only
			// SACountry filled fails the test and its address row is deleted.
			if (sSAName1.bIsNotNullOrEmpty() ||
				sSAName2.bIsNotNullOrEmpty() ||
				sSAStreet.bIsNotNullOrEmpty() ||
				sSAStreet2.bIsNotNullOrEmpty() ||
				sSAPostalCode.bIsNotNullOrEmpty() ||
				sSACity.bIsNotNullOrEmpty() ||
				sPAName1.bIsNotNullOrEmpty() ||
				sPAName2.bIsNotNullOrEmpty() ||
				sPAStreet.bIsNotNullOrEmpty() ||
				sPAStreet2.bIsNotNullOrEmpty() ||
				sPAPostalCode.bIsNotNullOrEmpty() ||
				sPACity.bIsNotNullOrEmpty())
			{
				// The presence of a row for this OrderID decides between UPDATE and INSERT.
				if (DataMethods.gbDBExists(oClientInfo, "OrderID", "tdSalesOrderAddresses", qGetCondition, PublicEnums.wfEnumDataSources.wfDataSourceData))
				{
					// Builds only the SET list; string values go through gsStr2Sql, while contact
					// IDs are written as plain integers.
					sSQLQuery =
						"SAName1=" + DataTools.gsStr2Sql(sSAName1) +
						",SAName2=" + DataTools.gsStr2Sql(sSAName2) +
						",SAStreet=" + DataTools.gsStr2Sql(sSAStreet) +
						",SAStreet2=" + DataTools.gsStr2Sql(sSAStreet2) +
						",SACountry=" + DataTools.gsStr2Sql(sSACountry) +
						",SAPostalCode=" + DataTools.gsStr2Sql(sSAPostalCode) +
						",SACity=" + DataTools.gsStr2Sql(sSACity) +
						",SAContactID=" + oSalesOrder.oMember.get_lProp("SAContactID").ToString() +
						",SAContactName=" + oSalesOrder.oMember.get_sProp("SAContactName").gs2Sql();

					sSQLQuery +=
						",PAName1=" + DataTools.gsStr2Sql(sPAName1) +
						",PAName2=" + DataTools.gsStr2Sql(sPAName2) +
						",PAStreet=" + DataTools.gsStr2Sql(sPAStreet) +
						",PAStreet2=" + DataTools.gsStr2Sql(sPAStreet2) +
						",PACountry=" + DataTools.gsStr2Sql(sPACountry) +
						",PAPostalCode=" + DataTools.gsStr2Sql(sPAPostalCode) +
						",PACity=" + DataTools.gsStr2Sql(sPACity) +
						",PAContactID=" + oSalesOrder.oMember.get_lProp("PAContactID").ToString() +
						",PAContactName=" + oSalesOrder.oMember.get_sProp("PAContactName").gs2Sql();

					// The arguments object lets before-event handlers see the order and rewrite
					// the SET list under "Qry".
					oArguments = new DynamicObject();
					oArguments.set_Prop("SalesOrder", oSalesOrder);
					oArguments.set_Prop("Qry", sSQLQuery);

					//$EVENT Existing method call$
					SysEvents.gbRaiseBeforeEventObject(
						oClientInfo,
						"SalesOrderMethodsT", "SaveAdditionalAddressesUpdate",
						"",
						oArguments);

					// The query is read back after the event, so a handler's rewrite replaces the
					// list built above; an untouched value leaves it as built.
					sSQLQuery = oArguments.get_sProp("Qry");

					DataMethods2.glDBUpdate(oClientInfo, "tdSalesOrderAddresses", sSQLQuery, qGetCondition);
				}
				else
				{
					// OrderID is the last field, matching the last value appended to sValues.
					sFields =
						"SAName1,SAName2,SAStreet,SAStreet2,SACountry,SAPostalCode,SACity,SAContactID,SAContactName" +
						",PAName1,PAName2,PAStreet,PAStreet2,PACountry,PAPostalCode,PACity,PAContactID,PAContactName,OrderID";

					// These 19 values must stay in the same order as the 19 names in sFields: nine
					// SA fields, nine PA fields, then OrderID.
					sValues =
						DataTools.gsStr2Sql(sSAName1) + "," + DataTools.gsStr2Sql(sSAName2) + "," + DataTools.gsStr2Sql(sSAStreet) + "," + DataTools.gsStr2Sql(sSAStreet2) + "," +
						DataTools.gsStr2Sql(sSACountry) + "," + DataTools.gsStr2Sql(sSAPostalCode) + "," + DataTools.gsStr2Sql(sSACity) + "," +
						oSalesOrder.oMember.get_lProp("SAContactID").ToString() + ", " + oSalesOrder.oMember.get_sProp("SAContactName").gs2Sql() + ", " +
						DataTools.gsStr2Sql(sPAName1) + "," + DataTools.gsStr2Sql(sPAName2) + "," + DataTools.gsStr2Sql(sPAStreet) + "," + DataTools.gsStr2Sql(sPAStreet2) + "," +
						DataTools.gsStr2Sql(sPACountry) + "," + DataTools.gsStr2Sql(sPAPostalCode) + "," + DataTools.gsStr2Sql(sPACity) + "," +
						oSalesOrder.oMember.get_lProp("PAContactID").ToString() + ", " + oSalesOrder.oMember.get_sProp("PAContactName").gs2Sql() + ", " +
						oSalesOrder.lOrderID.ToString();

					sSQLQuery = "INSERT INTO tdSalesOrderAddresses(" + sFields + ") VALUES (" + sValues + ")";

					oArguments = new DynamicObject();
					oArguments.set_Prop("SalesOrder", oSalesOrder);
					oArguments.set_Prop("Qry", sSQLQuery);
					// Fields and Values are offered separately from the full statement, so a
					// handler can extend the column list without parsing the query.
					oArguments.set_Prop("Fields", sFields);
					oArguments.set_Prop("Values", sValues);

					//$EVENT Existing method call$
					SysEvents.gbRaiseBeforeEventObject(
						oClientInfo,
						"SalesOrderMethodsT", "SaveAdditionalAddressesInsert",
						"",
						oArguments);

					// If a handler changed Fields or Values, the statement is rebuilt from them
					// and any change to Qry is ignored; a rewritten Qry is used only when both
					// stayed unchanged.
					if (sFields != oArguments.get_sProp("Fields") || sValues != oArguments.get_sProp("Values"))
					{
						sFields = oArguments.get_sProp("Fields");
						sValues = oArguments.get_sProp("Values");

						sSQLQuery = "INSERT INTO tdSalesOrderAddresses(" + sFields + ") VALUES (" + sValues + ")";
					}
					else
					{
						sSQLQuery = oArguments.get_sProp("Qry");
					}

					DataMethods2.glDBExecute(oClientInfo, sSQLQuery);
				}
			}
			else
			{
				// With no address data left, any earlier row for the order is removed, so clearing
				// the fields also clears the table.
				DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderAddresses", qGetCondition);
			}

			return true;
		}

		/// <summary>
		/// Copies the order's ID, Completed, OrderState and StockSessionID, and for each position
		/// its IDs, main-position link, stock and reservation links and commission IDs, into
		/// Backup_ properties on the same members. Combinations are included only for positions
		/// whose CombinationsMark is 1.
		/// </summary>
		private static void mBackupOrderValues(
			ClientInfo oClientInfo,
			SalesOrder oSalesOrder)
		{
			oSalesOrder.oMember.set_Prop("Backup_OrderID", oSalesOrder.oMember.get_lProp("OrderID"));
			oSalesOrder.oMember.set_Prop("Backup_Completed", oSalesOrder.oMember.get_lProp("Completed"));
			oSalesOrder.oMember.set_Prop("Backup_OrderState", oSalesOrder.oMember.get_lProp("OrderState"));
			oSalesOrder.oMember.set_Prop("Backup_StockSessionID", oSalesOrder.oMember.get_lProp("StockSessionID"));

			foreach (SalesOrderPos oSalesOrderPos in oSalesOrder.Positions)
			{
				oSalesOrderPos.oMember.set_Prop("Backup_OrderID", oSalesOrderPos.oMember.get_lProp("OrderID"));
				oSalesOrderPos.oMember.set_Prop("Backup_OrderPosID", oSalesOrderPos.oMember.get_lProp("OrderPosID"));

				oSalesOrderPos.oMember.set_Prop("Backup_MainPosID", oSalesOrderPos.oMember.get_lProp("MainPosID"));
				oSalesOrderPos.oMember.set_Prop("Backup_MainPosQuantity", oSalesOrderPos.oMember.get_cProp("MainPosQuantity"));

				oSalesOrderPos.oMember.set_Prop("Backup_StockPosID", oSalesOrderPos.oMember.get_lProp("StockPosID"));
				oSalesOrderPos.oMember.set_Prop("Backup_ReservationPosID", oSalesOrderPos.oMember.get_lProp("ReservationPosID"));

				if( oSalesOrderPos.oMember.get_lProp( "CombinationsMark" ) == 1 )
					mBackupOrderPosCombValues( oSalesOrderPos.Combinations );

				foreach (SalesOrderPosComm oSalesPosComm in oSalesOrderPos.Commissions)
				{
					oSalesPosComm.oMember.set_Prop("Backup_CommissionID", oSalesPosComm.oMember.get_lProp("CommissionID"));
				}
			}
		}

		/// <summary>
		/// Recurses through a combination tree: each item with CombinationsMark 1 descends into its
		/// own Combinations, so every depth is covered. The collection is not checked for null
		/// here.
		/// </summary>
		private static void mBackupOrderPosCombValues(Collection colComb)
		{
			foreach(SalesOrderPosComb oSalesOrderPosComb in colComb)
			{
				oSalesOrderPosComb.oMember.set_Prop("Backup_OrderPosCombID", oSalesOrderPosComb.oMember.get_lProp("OrderPosCombID"));
				oSalesOrderPosComb.oMember.set_Prop("Backup_OrderPosID", oSalesOrderPosComb.oMember.get_lProp("OrderPosID"));
				oSalesOrderPosComb.oMember.set_Prop("Backup_OrderID", oSalesOrderPosComb.oMember.get_lProp("OrderID"));
				oSalesOrderPosComb.oMember.set_Prop("Backup_ParentID", oSalesOrderPosComb.oMember.get_lProp("ParentID"));

				oSalesOrderPosComb.oMember.set_Prop("Backup_MainPosQuantity", oSalesOrderPosComb.oMember.get_cProp( "MainPosQuantity" ) );

				oSalesOrderPosComb.oMember.set_Prop("Backup_StockPosID", oSalesOrderPosComb.oMember.get_cProp("StockPosID"));
				oSalesOrderPosComb.oMember.set_Prop("Backup_ReservationPosID", oSalesOrderPosComb.oMember.get_cProp("ReservationPosID"));

				if( oSalesOrderPosComb.oMember.get_lProp( "CombinationsMark" ) == 1 )
					mBackupOrderPosCombValues( oSalesOrderPosComb.Combinations );

			}
		}

		/// <summary>
		/// Reverses mBackupOrderValues property by property, so it relies on the Backup_ values
		/// written by that method on the same objects. Which combination subtrees are restored
		/// depends on the CombinationsMark values at restore time.
		/// </summary>
		private static void mRestoreOrderValues(
			ClientInfo oClientInfo,
			SalesOrder oSalesOrder)
		{
			oSalesOrder.oMember.set_Prop("OrderID", oSalesOrder.oMember.get_lProp("Backup_OrderID"));
			oSalesOrder.oMember.set_Prop("Completed", oSalesOrder.oMember.get_lProp("Backup_Completed"));
			oSalesOrder.oMember.set_Prop("OrderState", oSalesOrder.oMember.get_lProp("Backup_OrderState"));
			oSalesOrder.oMember.set_Prop("StockSessionID", oSalesOrder.oMember.get_lProp("Backup_StockSessionID"));

			foreach (SalesOrderPos oSalesOrderPos in oSalesOrder.Positions)
			{
				oSalesOrderPos.oMember.set_Prop("OrderID", oSalesOrderPos.oMember.get_lProp("Backup_OrderID"));
				oSalesOrderPos.oMember.set_Prop("OrderPosID", oSalesOrderPos.oMember.get_lProp("Backup_OrderPosID"));

				oSalesOrderPos.oMember.set_Prop("MainPosID", oSalesOrderPos.oMember.get_lProp("Backup_MainPosID"));
				oSalesOrderPos.oMember.set_Prop("MainPosQuantity", oSalesOrderPos.oMember.get_cProp("Backup_MainPosQuantity"));

				oSalesOrderPos.oMember.set_Prop("StockPosID", oSalesOrderPos.oMember.get_lProp("Backup_StockPosID"));
				oSalesOrderPos.oMember.set_Prop("ReservationPosID", oSalesOrderPos.oMember.get_lProp("Backup_ReservationPosID"));

				if( oSalesOrderPos.oMember.get_lProp( "CombinationsMark" ) == 1 )
					mRestoreOrderPosCombValues( oSalesOrderPos.Combinations );

				foreach (SalesOrderPosComm oSalesPosComm in oSalesOrderPos.Commissions)
				{
					oSalesPosComm.oMember.set_Prop("CommissionID", oSalesPosComm.oMember.get_lProp("Backup_CommissionID"));
				}
			}
		}
		/// <summary>
		/// Mirrors mBackupOrderPosCombValues level by level, writing each Backup_ value back to its
		/// original property.
		/// </summary>
		private static void mRestoreOrderPosCombValues(Collection colComb)
		{
			foreach(SalesOrderPosComb oSalesOrderPosComb in colComb)
			{
				oSalesOrderPosComb.oMember.set_Prop("OrderPosCombID", oSalesOrderPosComb.oMember.get_lProp("Backup_OrderPosCombID"));
				oSalesOrderPosComb.oMember.set_Prop("OrderPosID", oSalesOrderPosComb.oMember.get_lProp("Backup_OrderPosID"));
				oSalesOrderPosComb.oMember.set_Prop("OrderID", oSalesOrderPosComb.oMember.get_lProp("Backup_OrderID"));
				oSalesOrderPosComb.oMember.set_Prop("ParentID", oSalesOrderPosComb.oMember.get_lProp("Backup_ParentID"));
				
				oSalesOrderPosComb.oMember.set_Prop("MainPosQuantity", oSalesOrderPosComb.oMember.get_cProp("Backup_MainPosQuantity"));

				oSalesOrderPosComb.oMember.set_Prop("StockPosID", oSalesOrderPosComb.oMember.get_cProp("Backup_StockPosID"));
				oSalesOrderPosComb.oMember.set_Prop("ReservationPosID", oSalesOrderPosComb.oMember.get_cProp("Backup_ReservationPosID"));

				if( oSalesOrderPosComb.oMember.get_lProp( "CombinationsMark" ) == 1 )
					mRestoreOrderPosCombValues( oSalesOrderPosComb.Combinations );
			}
		}

		/// <summary>
		/// Sets every combination's MainPosQuantity to its BaseQuantityS throughout the tree. It
		/// returns false only when the top-level collection is null; results of the recursive calls
		/// are ignored.
		/// </summary>
		private static bool mbSetPosCombinationMainQuantity(ClientInfo oClientInfo, SalesOrder oSalesOrder, Collection colComb)
		{
			if (colComb == null) 
				return false;

			foreach(SalesOrderPosComb oSalesOrderPosComb in colComb)
			{
				oSalesOrderPosComb.oMember.set_Prop("MainPosQuantity", oSalesOrderPosComb.oMember.get_cProp("BaseQuantityS"));

				if( oSalesOrderPosComb.oMember.get_lProp( "CombinationsMark" ) == 1 )
					mbSetPosCombinationMainQuantity( oClientInfo, oSalesOrder, oSalesOrderPosComb.Combinations );
			}

			return true;
		}
		/// <summary>
		/// Stamps keys and tree links on a combination tree before it is saved. Each item gets the
		/// position and order IDs, its zero-based PosIndex among its siblings and lParentID as
		/// ParentID. Children receive their parent's OrderPosCombID as lParentID. Example: with
		/// three siblings where the second has two children, the siblings get PosIndex 0, 1 and 2;
		/// the children get 0 and 1 and the second sibling's ID as ParentID.
		/// </summary>
		private static bool mbSetPosCombinationIDs(ClientInfo oClientInfo, SalesOrder oSalesOrder, int lOrderPosID, Collection colComb,int lParentID)
		{
			if (colComb == null) return false;

			int lOrderPosCombID;
			int lPosIndex = 0;

			foreach(SalesOrderPosComb oSalesOrderPosComb in colComb)
			{
				lOrderPosCombID = oSalesOrderPosComb.oMember.get_lProp("OrderPosCombID");

				// Only items still at 0 draw a new ID from tdSalesOrderPosCombinations, so saving
				// again keeps existing IDs.
				if (lOrderPosCombID == 0)
				{
					lOrderPosCombID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderPosCombinations");
					oSalesOrderPosComb.oMember.set_Prop("OrderPosCombID", lOrderPosCombID);
				}

				oSalesOrderPosComb.oMember.set_Prop("OrderPosID", lOrderPosID);
				oSalesOrderPosComb.oMember.set_Prop("OrderID", oSalesOrder.lOrderID);
				oSalesOrderPosComb.oMember.set_Prop("PosIndex", lPosIndex);
				oSalesOrderPosComb.oMember.set_Prop("ParentID", lParentID);

				if( oSalesOrderPosComb.oMember.get_lProp( "CombinationsMark" ) == 1 )
					mbSetPosCombinationIDs( oClientInfo, oSalesOrder, lOrderPosID, oSalesOrderPosComb.Combinations, lOrderPosCombID );

				// Each recursion level has its own lPosIndex, so numbering a child level does not
				// disturb this level's count.
				lPosIndex = lPosIndex + 1;
			}
			
			return true;
		}
		/// <summary>
		/// Writes a combination tree to the database. A call with lParentID 0 is the top of the
		/// tree and first clears all combination, combination-variant and combination-serial rows
		/// of the position; recursive calls only insert. For each item it inserts the row, then its
		/// children, then its variants.
		/// </summary>
		private static bool mbSavePosCombinations(ClientInfo oClientInfo, SalesOrder oSalesOrder,SalesOrderPos oSalesPos, int lParentID, Collection colComb)
		{
			// Clearing only at the top matters because recursive calls pass a nonzero parent ID;
			// deleting by OrderPosID there would remove rows already inserted for this position.
			if (0 == lParentID)
			{
				DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderPosCombSerialNumbers", "OrderPosID=" + oSalesPos.oMember.get_lProp("OrderPosID").ToString());
				DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderPosCombVariants", "OrderPosID=" + oSalesPos.oMember.get_lProp("OrderPosID").ToString());
				DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderPosCombinations", "OrderPosID=" + oSalesPos.oMember.get_lProp("OrderPosID").ToString());
			}

			// The delete runs before this check, so a null collection still clears the position's
			// stored combinations and returns true.
			if (colComb == null) return true;

			string qInsert;
			string sFields;
			string sValues;

			// The condition "1=2" matches no row, so the recordset supplies the table's columns
			// without data; gbBuildInsertExpression receives it alongside each member.
			Recordset rsSalesPosComb = DataMethods.grsGetDBRecordset(
				oClientInfo,
				"*",
				"tdSalesOrderPosCombinations", "1=2", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			foreach(SalesOrderPosComb oSalesOrderPosComb in colComb)
			{
				sFields = "";
				sValues = "";

				// When the expression cannot be built, no row is inserted, but children and
				// variants of the item are still processed.
				if (DynamicObjectTools.gbBuildInsertExpression(oClientInfo, oSalesOrderPosComb.oMember, rsSalesPosComb, "", ref sFields, ref sValues))
				{
					qInsert = "INSERT INTO tdSalesOrderPosCombinations(" + sFields + ") VALUES (" + sValues + ")";

					DataMethods2.glDBExecute(oClientInfo, qInsert);
				}

				// The parent row is inserted before its children are handled, and the children
				// receive this item's OrderPosCombID as their parent.
				if (1 == oSalesOrderPosComb.oMember.get_lProp("CombinationsMark"))
				{
					mbSavePosCombinations(oClientInfo, oSalesOrder, oSalesPos, oSalesOrderPosComb.oMember.get_lProp("OrderPosCombID"), oSalesOrderPosComb.Combinations);
				}

				// Either flag triggers the variant save, because serial numbers are stored per
				// variant.
				if (0 != oSalesOrderPosComb.oMember.get_lProp("HasVariants") ||
					0 != oSalesOrderPosComb.oMember.get_lProp("HasSerialNumbers"))
					mbSavePosCombVariants(oClientInfo, oSalesOrder, oSalesPos, oSalesOrderPosComb);
			}

			rsSalesPosComb.Close();

			return true;
		}
		/// <summary>
		/// Replaces the variant and serial number rows of one position. It deletes both sets by
		/// OrderPosID, inserts one variant row per item in Variants and, when the position's
		/// HasSerialNumbers is nonzero, one serial number row per entry of that variant. It returns
		/// true.
		/// </summary>
		private static bool mbSavePosVariants(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos)
		{
			string qInsert;
			int lOrderPosID;

			lOrderPosID = oSalesPos.oMember.get_lProp("OrderPosID");

			DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderPosSerialNumbers", "OrderPosID=" + lOrderPosID.ToString());
			DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderPosVariants", "OrderPosID=" + lOrderPosID.ToString());

			foreach(SalesOrderPosVar oSalesPosVar in oSalesPos.Variants)
			{
				// IDs are written as plain integers and decimal quantities and weight through
				// gs2Sql.
				qInsert = "INSERT INTO tdSalesOrderPosVariants(OrderPosID,VariantID,Quantity,BaseQuantity,VariantWeight)VALUES(" +
					lOrderPosID.ToString() + "," +
					oSalesPosVar.oMember.get_lProp("VariantID").ToString() + "," +
					oSalesPosVar.oMember.get_cProp("Quantity").gs2Sql() + "," +
					oSalesPosVar.oMember.get_cProp("BaseQuantity").gs2Sql() + "," +
					oSalesPosVar.oMember.get_cProp("VariantWeight").gs2Sql() + ")";

				DataMethods2.glDBExecute(oClientInfo, qInsert);

				// The serial number flag is read from the position, not from the variant.
				if (0 != oSalesPos.oMember.get_lProp("HasSerialNumbers"))
				{
					// Each serial number entry is converted with glCInt and stored as IdentGroup
					// for this position and variant.
					foreach( object vvar in oSalesPosVar.SerialNumbers)
					{
						qInsert = "INSERT INTO tdSalesOrderPosSerialNumbers(OrderPosID,VariantID,IdentGroup)VALUES(" +
							lOrderPosID.ToString() + "," +
							oSalesPosVar.oMember.get_lProp("VariantID").ToString() + "," +
							DataTypeFunctions.glCInt(vvar).ToString() + ")";

						DataMethods2.glDBExecute(oClientInfo, qInsert);
					}
				}
			}

			return true;
		}
		/// <summary>
		/// Does the same for a single combination, keyed by its combination ID. Its rows carry both
		/// OrderPosID and OrderPosCombID, and the delete touches only this combination's rows.
		/// </summary>
		private static bool mbSavePosCombVariants(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos, SalesOrderPosComb oSalesPosComb)
		{
			string qInsert;

			int lOrderPosID;
			int lOrderPosCombID;

			lOrderPosID = oSalesPos.oMember.get_lProp("OrderPosID");
			lOrderPosCombID = oSalesPosComb.oMember.get_lProp("OrderPoscombID");

			DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderPosCombSerialNumbers", "OrderPosCombID=" + lOrderPosCombID.ToString());
			DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderPosCombVariants", "OrderPosCombID=" + lOrderPosCombID.ToString());

			foreach(SalesOrderPosCombVar oSalesCombPosVar in oSalesPosComb.Variants)
			{
				qInsert = "INSERT INTO tdSalesOrderPosCombVariants(OrderPosID,OrderPosCombID,VariantID,Quantity,BaseQuantity,VariantWeight)VALUES(" +
					lOrderPosID.ToString() + "," +
					lOrderPosCombID.ToString() + "," +
					oSalesCombPosVar.oMember.get_lProp("VariantID").ToString() + "," +
					oSalesCombPosVar.oMember.get_cProp("Quantity").gs2Sql() + "," +
					oSalesCombPosVar.oMember.get_cProp("BaseQuantity").gs2Sql() + "," +
					oSalesCombPosVar.oMember.get_cProp("VariantWeight").gs2Sql() + ")";

				DataMethods2.glDBExecute(oClientInfo, qInsert);

				// Here the serial number flag comes from the combination, not from the position.
				if (0 != oSalesPosComb.oMember.get_lProp("HasSerialNumbers"))
				{
					foreach(object vvar in oSalesCombPosVar.SerialNumbers)
					{
						qInsert = "INSERT INTO tdSalesOrderPosCombSerialNumbers(OrderPosID,OrderPosCombID,VariantID,IdentGroup)VALUES(" +
							lOrderPosID.ToString() + "," + lOrderPosCombID.ToString() + "," +
							oSalesCombPosVar.oMember.get_lProp("VariantID").ToString() + "," +
							DataTypeFunctions.glCInt(vvar).ToString() + ")";

						DataMethods2.glDBExecute(oClientInfo, qInsert);
					}
				}
			}

			return true;
		}
		/// <summary>
		/// Synchronises tdSalesOrderPosCommissions for one position with the in-memory commissions.
		/// Example: memory holds IDs 5 and 0, the table holds 5 and 7; the delete removes 7, the
		/// entry with 0 gets a new ID and is inserted, and 5 is updated.
		/// </summary>
		private static bool mbSavePosCommissions(
			ClientInfo oClientInfo,
			SalesOrder oSalesOrder,
			SalesOrderPos oSalesPos)
		{
			string sSQLQuery;
			string sFields;
			string sValues;
			int lOrderPosID;
			string sKeepRecordIDs = "";
			decimal cPaymentSum;

			lOrderPosID = oSalesPos.oMember.get_lProp("OrderPosID");

			// Only nonzero IDs are collected, because new commissions still carry 0.
			foreach (SalesOrderPosComm oSalesPosComm in oSalesPos.Commissions)
			{
				if (oSalesPosComm.oMember.get_lProp("CommissionID") != 0)
				{
					if (sKeepRecordIDs.bIsNotNullOrEmpty())
						sKeepRecordIDs += ",";

					sKeepRecordIDs += oSalesPosComm.oMember.get_lProp("CommissionID").ToString();
				}
			}

			// With no kept IDs the suffix stays empty and every row of the position is deleted.
			if(sKeepRecordIDs.bIsNotNullOrEmpty())
				sKeepRecordIDs = " AND CommissionID NOT IN (" + sKeepRecordIDs + ")";

			DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderPosCommissions", "OrderPosID=" + lOrderPosID.ToString() + sKeepRecordIDs);

			foreach (SalesOrderPosComm oSalesPosComm in oSalesPos.Commissions)
			{
				sFields = "" ;
                sValues = "" ;
				// Keys are stamped on the member before the insert expression is built from it.
				oSalesPosComm.oMember.set_Prop("OrderPosID", lOrderPosID);
				oSalesPosComm.oMember.set_Prop("OrderID", oSalesOrder.lOrderID);

				// New IDs are drawn after the delete, so the NOT IN list above never covers them.
				if (oSalesPosComm.oMember.get_lProp("CommissionID") == 0)
				{
					oSalesPosComm.oMember.set_Prop("CommissionID", RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderPosCommissions"));
				}

				// Looking up the row by position and commission decides between insert and update;
				// when it is empty, the recordset also supplies the column layout for the insert.
				Recordset rsRecordset = DataMethods.grsGetDBRecordset(
						oClientInfo,
						"*",
						"tdSalesOrderPosCommissions",
						"OrderPosID=" + lOrderPosID.ToString() + " AND CommissionID=" + oSalesPosComm.oMember.get_lProp("CommissionID").ToString(), "", "",
						PublicEnums.wfEnumDataSources.wfDataSourceData);

				if (rsRecordset.EOF)
				{
					DynamicObjectTools.gbBuildInsertExpression(oClientInfo, oSalesPosComm.oMember, rsRecordset, "", ref sFields, ref sValues);

					sSQLQuery = "INSERT INTO tdSalesOrderPosCommissions(" + sFields + ") VALUES (" + sValues + ")";
					DataMethods2.glDBExecute(oClientInfo, sSQLQuery);
					rsRecordset.Close();
				}
				else
				{
					rsRecordset.Close();

					// The SET list ends with a comma so that the PaymentCompleted value chosen
					// below can be appended; decimals are formatted with DataTypeFunctions.Str.
					sSQLQuery = "OrderID=" + oSalesOrder.lOrderID.ToString() +
						",Representative=" + oSalesPosComm.oMember.get_lProp("Representative").ToString() +
						",CommissionBase=" + oSalesPosComm.oMember.get_lProp("CommissionBase").ToString() +
						",CommissionDueType=" + oSalesPosComm.oMember.get_lProp("CommissionDueType").ToString() +
						",CommissionGroup=" + DataTools.gsStr2Sql(oSalesPosComm.oMember.get_sProp("CommissionGroup")) +
						",GroupRate=" + DataTypeFunctions.Str(oSalesPosComm.oMember.get_cProp("GroupRate")) +
						",IndividualRate=" + DataTypeFunctions.Str(oSalesPosComm.oMember.get_cProp("IndividualRate")) +
						",IndividualValue=" + DataTypeFunctions.Str(oSalesPosComm.oMember.get_cProp("IndividualValue")) +
						",Commission=" + DataTypeFunctions.Str(oSalesPosComm.oMember.get_cProp("Commission")) +
						",";

					// PaymentSum is read from the stored row by CommissionID, with 0 as the
					// default.
					cPaymentSum = DataMethods.gcGetDBValue(oClientInfo, "PaymentSum", "tdSalesOrderPosCommissions", "CommissionID=" + oSalesPosComm.oMember.get_lProp("CommissionID").ToString(), 0m, PublicEnums.wfEnumDataSources.wfDataSourceData);

					// Example: Commission 120 and PaymentSum -120 compare equal after Abs, giving
					// -1; raising the commission to 150 gives 0.
					if (oSalesPosComm.oMember.get_cProp("Commission") != DataTypeFunctions.Abs(cPaymentSum))
						sSQLQuery += "PaymentCompleted=0";
					else
						sSQLQuery += "PaymentCompleted=-1";

					DataMethods2.glDBUpdate(oClientInfo, "tdSalesOrderPosCommissions", sSQLQuery, "OrderPosID=" + lOrderPosID.ToString() + " AND CommissionID=" + oSalesPosComm.oMember.get_lProp("CommissionID").ToString());
				}
			}

			return true;
		}

		/// <summary>
		/// Creates a stock session for the order and stores its SessionID on the order. It does
		/// nothing and returns true when the order type moves no stock or the database editions
		/// check fails.
		/// </summary>
		private static bool mbCreateStockSession(
			ClientInfo oClientInfo,
			SalesOrder oSalesOrder,
			SalesOrderType oType)
		{
			bool bResult;

			// Returning true here lets the caller go on saving an order type that moves no stock.
			if (oType.lWarehouseStock == 0)
			{
				return true;
			}

			if (!Editions.gbCheckDBEditions(oClientInfo, "WWS,KFM"))
			{
				return true;
			}

			StockSession oStockSession = new StockSession();
			DynamicObject oStockSessionProperties = oStockSession.oProperties;

			// The order's current StockSessionID is handed to the session, which is 0 when
			// mCheckStockSession has reset it.
			oStockSessionProperties.set_Prop("SessionID", oSalesOrder.oMember.get_lProp("StockSessionID"));
			oStockSessionProperties.set_Prop("SessionDesc", Dictionary.gsTranslate(oClientInfo, "Verkaufsbeleg") + " " + oSalesOrder.oMember.get_sProp("OrderNumber"));
			oStockSessionProperties.set_Prop("EditDate", oClientInfo.oClientProperties.dtBookingDate);
			// MovementDate comes from the order's BookingDate, with DateTime(0) as the default,
			// while EditDate uses the client's booking date.
			oStockSessionProperties.set_Prop("MovementDate", oSalesOrder.oMember.get_dtProp("BookingDate", new DateTime(0)));
			oStockSessionProperties.set_Prop("UserName", oClientInfo.oClientProperties.sCurrentUser);
			oStockSessionProperties.set_Prop("DivisionNr", oSalesOrder.oMember.get_lProp("DivisionNr"));
			// The sign of lWarehouseStock chooses the movement type. Example: 1 gives
			// wfMovementTypeLeafin and -1 gives wfMovementTypeInward.
			oStockSessionProperties.set_Prop("MovementType", BasicFunctions.IIf(oType.lWarehouseStock > 0, (int)dorrador.BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockMovementTypes.wfMovementTypeLeafin, (int)dorrador.BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockMovementTypes.wfMovementTypeInward));
			// The mbSaveOnWarning flag on the order becomes ProcessMode 1; otherwise it is 0.
			oStockSessionProperties.set_Prop("ProcessMode", BasicFunctions.IIf(oSalesOrder.oMember.get_bProp("mbSaveOnWarning"), 1, 0));
			oStockSessionProperties.set_Prop("ReadOnly", -1);

			// StockSessionID on the order is overwritten only on success, and the result is
			// returned unchanged.
			bResult = oStockSession.bCreateSessionDirect(oClientInfo);

			if (bResult)
				oSalesOrder.oMember.set_Prop("StockSessionID", oStockSession.oProperties.get_lProp("SessionID"));

			return bResult;
		}
		/// <summary>
		/// Drops the order's stock session when it holds no positions. It returns early when
		/// StockSessionID is 0 or any tdStockSessionPos row carries that SessionID. Otherwise it
		/// deletes the session row and resets StockSessionID to 0.
		/// </summary>
		private static void mCheckStockSession(
			ClientInfo oClientInfo,
			SalesOrder oSalesOrder)
		{
			int lSessionID;

			lSessionID = oSalesOrder.oMember.get_lProp("StockSessionID");

			if (lSessionID == 0)
				return;

			if (DataMethods.gbDBExists(oClientInfo, "PosID", "tdStockSessionPos", "SessionID=" + lSessionID.ToString(), PublicEnums.wfEnumDataSources.wfDataSourceData))
				return;

			DataMethods2.glDBDelete(oClientInfo, "tdStockSessions", "SessionID=" + lSessionID.ToString());

			oSalesOrder.oMember.set_Prop("StockSessionID", 0);
		}

		/// <summary>
		/// Stores the "attribute_" properties of the order header, when oSalesPos is null, or of
		/// one position. The header uses entity 3000 with OrderID and a position uses 3100 with
		/// OrderPosID. The skip-delete flag is always read from the order, even for positions.
		/// </summary>
		private static bool mbSaveAttributes(
			ClientInfo oClientInfo,
			SalesOrder oSalesOrder,
			SalesOrderPos oSalesPos)
		{
			DynamicObject oMember;

			DynamicObjectProperty oProperty;
			string sAttributeName;
			string sCondition;

			int lEntityID;
			int lRecordID;

			int lCounter;

			if (oSalesPos == null)
			{
				oMember = oSalesOrder.oMember;

				lEntityID = 3000;
				lRecordID = oSalesOrder.oMember.get_lProp("OrderID", 0);
			}
			else
			{
				oMember = oSalesPos.oMember;

				lEntityID = 3100;
				lRecordID = oSalesPos.oMember.get_lProp("OrderPosID", 0);
			}

			// If this value is true, existing attribute values won't be removed.
			if (!oSalesOrder.oMember.get_bProp("PartnerAddOn_SkipDeleteAttributes"))
			{
				sCondition = "EntityID=" + lEntityID.ToString() + " AND RecordID=" + lRecordID.ToString();

				// Remove the attribute values
				DataMethods2.glDBDelete(oClientInfo, "tdAttributeValues", sCondition);
			}

			// Every property is inspected; the first ten characters of its name are lower-cased,
			// so the prefix matches in any case.
			for (lCounter = 0; lCounter <= oMember.lPropertyCount - 1; lCounter++)
			{
				oProperty = oMember.get_oProperty(lCounter);

				if (StringFunctions.LCase(StringFunctions.Left(oProperty.sName, 10)) == "attribute_")
				{
					// DBNull and empty values are skipped, so after the delete above a cleared
					// attribute leaves no stored value.
					if (!DataTypeFunctions.IsDBNull(oProperty.vntValue))
					{
						if ((DataTypeFunctions.gsCStr(oProperty.vntValue)).bIsNotNullOrEmpty())
						{
							// Example: "Attribute_Colour" is stored under "Colour"; the rest of
							// the name keeps its case.
							sAttributeName = oProperty.sName.Substring(10);

							AttributeFields.gbSetAttributeValue(
								oClientInfo, lEntityID, lRecordID,
								sAttributeName, oProperty.vntValue);
						}
					}
				}
			}

			// The method returns true in all cases and ignores the result of gbSetAttributeValue.
			return true;
		}
	}
}
