/*
 * Builds a semicolon-separated list of "StockMainID:ProductID:WarehouseID" entries for the stock
 * rows a product can be taken from. gsGetBalanceIDs reads its filters from the property object and
 * assembles the column list, FROM clause and WHERE clause as SQL text. It then reads matching rows
 * ordered by parent warehouse priority, warehouse priority, main ID and warehouse ID. Each
 * candidate warehouse passes through mbCheckLock, which caches lock results in mcolLocks for the
 * duration of one call. With ident groups the query runs in blocks of 50; without them, all
 * warehouses of one main ID are merged into a single entry.
 */
using System;
using dorrador.BusinessTasks.Stock.Valuation.wfIStockValuation;
using dorrador.BusinessTasks.Stock.StockLock;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Stock.Valuation.ValuationGroup
{
	public class ValuationGroup : IStockValuation
	{
		/// <summary>
		/// Number of ident groups placed in one IN list per query.
		/// </summary>
		private const short wfMaxIdentsSQL = 50;

		/// <summary>
		/// Cache of lock results keyed "WarehouseID-ProductID", filled by mbCheckLock.
		/// </summary>
		Collection mcolLocks;


		public string gsGetBalanceIDs(ClientInfo oClientInfo, DynamicObject oProps)
		{
			dorrador.Sys.Data.Recordset oRs; 
			int lProductID;
			int lWarehouseID;
			int lMainID;
			string sCondition;
			FastString sFastResult = new FastString();
			int lAktMainID = 0;
			bool bRemoveFromNegative;
			string sIdents;
			int lVariantID;
			string[] sIdentsArray;
			string sMovementExcusion;
			string sTables;
			string sFields;
			string sIdentString = "";
			int i, j, k;

			try
			{
				// Resets the lock cache so results from an earlier call are not reused.
				mcolLocks = new Collection();
				lProductID = oProps.get_lProp("ProductID", 0);
				lWarehouseID = oProps.get_lProp("SourceWarehouseID", 0);
				bRemoveFromNegative = oProps.get_bProp("RemoveFromNegative", false);

				lVariantID = oProps.get_lProp("VariantID", 0);
				sIdents = oProps.get_sProp("IdentGroups", "");
				sIdentsArray = StringFunctions.Split(sIdents, ";");

				sMovementExcusion = oProps.get_sProp("MovementExclusion", "");

				int iWithdrawalProcedure = oProps.get_lProp("StockWithDrawalProcedure", 0);

				bool bWithSubWarehouses = oProps.get_bProp("WithSubWarehouses", false);	
				string sSubWarehouses = oProps.get_sProp("SubWarehouses", "");

				// sTables holds the selected columns and sFields the FROM clause with its joins;
				// both are passed to the recordset call.
				sTables = "tdStockWarehouses.StockMainID,tdStockMain.ProductID,tdStockWarehouses.WarehouseID,whMain.WarehousePrio,tdWarehouses.WarehousePrio";
			    sFields = "tdStockMain,tdStockWarehouses";
				// The serial number table is joined only when ident groups are given, matching the
				// join condition added further down.
				if (sIdents.bIsNotNullOrEmpty()) sFields += ",tdStockSerialNumbers";
				sFields += ",tdWarehouses";
				sFields += " LEFT JOIN tdWarehouses whmain ON tdWarehouses.MainParentID=whmain.WarehouseID ";
				sCondition = "ProductID=" + lProductID.ToString();
				sCondition += " AND tdStockMain.StockMainID=tdStockWarehouses.StockMainID";
				sCondition += " AND tdWarehouses.WarehouseID = tdStockWarehouses.WarehouseID";
				// Keeps only warehouses that belong to the client's division, either directly or
				// through their main parent warehouse.
				sCondition += " AND EXISTS(SELECT wd.DivisionID FROM tdWarehouseDivisions wd " +
					" WHERE wd.DivisionID=" + oClientInfo.oClientProperties.lDivisionNr.ToString() +
					"   AND (wd.WarehouseID=tdWarehouses.WarehouseID OR wd.WarehouseID=tdWarehouses.MainParentID))";
				// Unless removal from negative stock is allowed, only rows with positive quantity
				// qualify.
				if (!bRemoveFromNegative) sCondition += " AND WarehouseQuantity>0";

				if (lVariantID != 0) sCondition += " AND tdStockWarehouses.VariantID=" + lVariantID.ToString();

				if (lWarehouseID != 0)
				{
					// aktueller Lagerplatz vorgegeben
					if (bWithSubWarehouses)// Parent-Chlid Bereich
					{
						// Long lists are stored as a user preference wrapped in commas and matched
						// with PATINDEX; e.g. stored ",12,15," finds warehouse 15 by searching for
						// ",15,".
						if (StringFunctions.Len(sSubWarehouses) > 800)
						{
							dorrador.Sys.Main.User.gbSetUserPreference(oClientInfo, "WarehouseSubWarehouses", ","
								+ sSubWarehouses + ",");
							sCondition += " AND PATINDEX('%,' + convert(nvarchar,tdStockWarehouses.Warehouseid) + ',%', (SELECT TOP 1 PrefValue FROM tsUserPreferences WHERE Preference='WarehouseSubWarehouses' AND UserName=" +
								oClientInfo.oClientProperties.sCurrentUser.gs2Sql() +
								"))>0";
						}
						else
							sCondition += " AND tdStockWarehouses.WarehouseID IN (" + msNumericList(sSubWarehouses) + ")";
					}
					else
						sCondition += " AND tdStockWarehouses.WarehouseID=" + lWarehouseID.ToString();
				}
				else
				{
					// alle Lagerplätze durchsuchen
					string sUseTypes = ToolFunctions.gsAutoUseTypes(oClientInfo);

					// The always-false condition makes the query return no rows when no usable
					// warehouse types exist.
					if (sUseTypes.bIsNullOrEmpty()) sCondition += " AND 1=2";	// kein Durchsuchen möglich
					else
					{
						sCondition += " AND tdWarehouses.WarehouseType IN (" + sUseTypes + ")";
						// auch Mutterlagerplatz beachten
						sCondition += " AND (whmain.WarehouseType IS NULL OR whmain.WarehouseType IN (" + sUseTypes + "))";
					}
				}
				if (sIdents.bIsNotNullOrEmpty())
				{
					sCondition += " AND tdStockWarehouses.StockWarehouseID=tdStockSerialNumbers.StockWarehouseID";
					// $1$ is a placeholder replaced by each block of quoted idents before the
					// query runs.
					sCondition += " AND IdentGroup IN ($1$)";
				}
				// gesperrte Lagerplätze entfernen
				string sBlockedTypes = ToolFunctions.gsBlockedTypes(oClientInfo);
				if (sBlockedTypes.bIsNotNullOrEmpty())
				{
					sCondition += " AND tdWarehouses.WarehouseType NOT IN (" + sBlockedTypes + ")";
					// auch Mutterlagerplatz beachten
					sCondition += " AND (whmain.WarehouseType IS NULL OR whmain.WarehouseType NOT IN (" + sBlockedTypes + "))"; 
				}
				// ISNULL sorts sub-warehouses by their parent's priority and falls back to their
				// own priority when they have no parent.
				string sOrder="ISNULL(whMain.WarehousePrio,tdWarehouses.WarehousePrio),tdWarehouses.WarehousePrio,tdStockWarehouses.StockMainID,tdStockWarehouses.WarehouseID";
				// da es evtl 1000 Idents geben kann, muss in 50er-Blöcken geteilt werden.
				if (sIdents.bIsNotNullOrEmpty())
				{
					for (j = 0; j <= BasicFunctions.UBound(sIdentsArray); j += wfMaxIdentsSQL)
					{
						sIdentString = "";
						// k is the last index of the current block; e.g. with 120 idents (UBound
						// 119) the blocks are 0–49, 50–99 and 100–119.
						k = (BasicFunctions.IIf(((BasicFunctions.UBound(sIdentsArray) > j + wfMaxIdentsSQL - 1)), j + wfMaxIdentsSQL - 1, BasicFunctions.UBound(sIdentsArray)));
						for (i = j; i <= k; i++)
						{
							if (sIdentString.bIsNotNullOrEmpty()) sIdentString += ",";
							sIdentString += sIdentsArray[i].gs2Sql();
						}

						oRs = DataMethods.grsGetDBRecordset(oClientInfo, sTables, sFields,
							StringFunctions.Replace(sCondition, "$1$", sIdentString, true), sTables, sOrder, PublicEnums.wfEnumDataSources.wfDataSourceData);
						// nur den ersten verwendeten Main-Artikei nehmen, da von evtl. mehreren nur einer zutrifft, wenn eine
						// Variante eines anderen Artikels bevorzugt werden soll
						while (!oRs.EOF)
						{
							// lAktMainID starts at 0 and survives across blocks, so only directly
							// repeated main IDs are skipped; the same main ID in a later block can
							// be added again.
							if (lAktMainID != oRs.get_Fields("StockMainID").lValue)
							{
								if (!mbCheckLock(oClientInfo, sMovementExcusion, lProductID, oRs.get_Fields("WarehouseID").lValue))
								{
									if (sFastResult.sString.bIsNotNullOrEmpty()) sFastResult.bAppend(";");
									sFastResult.bAppend(oRs.get_Fields("StockMainID").lValue.ToString() + ":"
									+ lProductID.ToString() + ":" + oRs.get_Fields("WarehouseID").lValue.ToString());
									// Set only for unlocked rows, so when a warehouse is locked
									// the next row with the same main ID is still tried.
									lAktMainID = oRs.get_Fields("StockMainID").lValue;
								}
							}
							oRs.MoveNext();
						}
					}
				}
				else
				{
					bool bFirst;
					DynamicObject oProp;
					Collection colLgr = new Collection();

					oRs = DataMethods.grsGetDBRecordset(oClientInfo, sTables, sFields,
							sCondition, sTables, sOrder, PublicEnums.wfEnumDataSources.wfDataSourceData);
					while (!oRs.EOF)
					{
						lMainID = oRs.get_Fields("StockMainID").lValue;
						lWarehouseID = oRs.get_Fields("WarehouseID").lValue;
						if (!mbCheckLock(oClientInfo, sMovementExcusion, lProductID, lWarehouseID))
						{
							// Entries keyed "M"+MainID keep the order in which main IDs were first
							// seen.
							if (!colLgr.get_bItemExists("M" + lMainID.ToString()))
							{
								oProp = new DynamicObject();
								oProp.set_Prop("WhID", lWarehouseID);
								oProp.set_Prop("MainID", lMainID);
								colLgr.Add(oProp, "M" + lMainID.ToString());
							}
							else
							{
								oProp = (DynamicObject)colLgr["M" + lMainID.ToString()];
								// Further warehouses are appended with underscores; e.g. main 7 in
								// warehouses 3 and 5 yields "7:ProductID:3_5".
								oProp.set_Prop("WhID", oProp.get_sProp("WhID", "") + "_" + lWarehouseID.ToString());
							}
						}
						oRs.MoveNext();
					}
					bFirst = true;
					foreach (DynamicObject oDynProp in colLgr)
					{
						if (bFirst) bFirst = false;
						else sFastResult.bAppend(";");

						sFastResult.bAppend(oDynProp.get_sProp("MainID", "") + ":"
						+ lProductID.ToString() + ":" + oDynProp.get_sProp("WhID", ""));
					}
				}

				return (sFastResult.sString);
			}
			catch
			{
				// Any failure, including a failed query, yields an empty result.
				return "";
			}
		}

		/// <summary>
		/// Keeps only the parts that parse as integers; e.g. "4, x,9" becomes "4,9". With no valid
		/// part it returns "NULL", so the IN list matches nothing.
		/// </summary>
		private static string msNumericList(string sList)
		{
			string sResult = "";
			foreach (string sPart in (sList ?? "").Split(','))
			{
				int lID;
				if (int.TryParse(sPart.Trim(), out lID))
				{
					if (sResult.Length > 0) sResult += ",";
					sResult += lID.ToString();
				}
			}
			return sResult.Length > 0 ? sResult : "NULL";
		}

		/// <summary>
		/// Returns the cached lock state for the warehouse and product; if the lookup fails, it
		/// asks StockLock, caches the answer and returns it.
		/// </summary>
		private bool mbCheckLock(ClientInfo oClientInfo, string sMovementExclusion, int lProductID, int lWarehouseID)
		{
			bool bValue;
			try
			{
				bValue = mcolLocks[lWarehouseID.ToString() + "-" + lProductID.ToString()].gbCBool();
			}
			catch
			{
				bValue = StockLock.StockLock.gbLocked(oClientInfo, sMovementExclusion, lWarehouseID, lProductID);
				this.mcolLocks.Add(bValue, lWarehouseID.ToString() + "-" + lProductID.ToString());
			}
			return bValue;
		}
	}
}
