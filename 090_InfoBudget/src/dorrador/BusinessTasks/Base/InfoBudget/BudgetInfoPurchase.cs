/*
 * Builds a twelve-row purchase budget report for one entity record and one year, and returns it as
 * XML. The shorter overload calls the full one and discards the currency rate text. The full
 * overload maps the entity to purchase budget and statistics tables and a record filter, then adds
 * the client's division unless the entity is Divisions. Only turnover and quantity are accepted.
 * One query over tdPeriods returns, per period, this year's budget, last year's budget and last
 * year's actuals, scaled by one currency factor.
 */
using System;
using System.Data;
using System.Runtime.InteropServices;

using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys;


namespace dorrador.BusinessTasks.Base.InfoBudget
{
    [ComVisible(true), Guid("9B1C112C-1A61-4793-B5E4-29A375004FC0")]
	public class BudgetInfoPurchase
	{
		#region Public and Friend Methods
		public static string gsXmlGetBudgetInfo(ClientInfo oClientInfo, string sEntity, string sRecordID, int lYear, int lBudget, string sCurrUnit)
		{
			string vsCurrInfo = "";
			return gsXmlGetBudgetInfo(oClientInfo, sEntity, sRecordID, lYear, lBudget, sCurrUnit, ref vsCurrInfo);
		}

		public static string gsXmlGetBudgetInfo(ClientInfo oClientInfo, string sEntity, string sRecordID, int lYear, int lBudget, string sCurrUnit, ref string sCurrInfo)
		{
			try
			{
				// A DB null record yields an empty string, as do a missing entity, a missing
				// record or record "0".
				if (DataTypeFunctions.IsDBNull(sRecordID)) return "";
				if (sEntity.bIsNullOrEmpty() || sRecordID.bIsNullOrEmpty() || sRecordID == "0") return "";
				string vsSQL;
				Recordset oRs;
				string vsXml, vsStatTable, vsBudgetTable;
				string sSQLBudget, sSQLBudgetPrev;
				string vsEntityClause;
				string vsField;
				string vsSQLTurnover;
				double dConvFactor;
				int lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
				// With lYear 0 the year comes from the current period, e.g. 2024003 gives 2024;
				// lBudget 0 means turnover.
				if (lYear == 0) lYear = DataTypeFunctions.glCInt(lPeriod / 1000d);
				if (lBudget == 0) lBudget = 1;
			
				vsStatTable = "tdStatPurchase" + sEntity;
				vsBudgetTable = "tdBudgetPurchase" + sEntity;
				switch (sEntity)
				{
					case "Suppliers":
						vsEntityClause = "SupplierID=" + DataTypeFunctions.glCInt(sRecordID);
						break;
					case "Products":
						vsEntityClause = "ProductID=" + DataTypeFunctions.glCInt(sRecordID);
						break;
					case "ProductGroups":
						// Unlike the sales report, product groups are filtered by group name only.
						vsEntityClause = "ProductGroup=" + sRecordID.gs2Sql();
						break;
					case "SupplierGroups":
						vsEntityClause = "SupplierGroup=" + sRecordID.gs2Sql();
						break;
					case "Divisions":
						// Divisions read actuals from a view instead of the statistics table.
						vsStatTable = "vwStatPurchase" + sEntity;
						vsEntityClause = "DivisionNr=" + DataTypeFunctions.glCInt(sRecordID);
						break;
					default:
						oClientInfo.LogSysEvent("wfBaseInfoBudget_BudgetInfoPurchase: illegal Entity");
						return "";
				}

				// The division filter is skipped for Divisions, whose clause already holds
				// DivisionNr.
				vsEntityClause = DataTools.gsClauseAnd(vsEntityClause, "DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr, sEntity != "Divisions");

				// Budget type 3 is logged as illegal here and returns an empty string.
				switch (lBudget)
				{
					case 1:
						vsField = "Turnover";
						break;
					case 2:
						vsField = "Quantity";
						break;
					default:
						oClientInfo.LogSysEvent("wfBaseInfoBudget_BudgetInfoPurchase: illegal BudgetType");
						return "";
				}

				// Quantities use factor 1 and clear the rate text.
				if (lBudget == 2)
				{
					dConvFactor = 1;
					sCurrInfo = "";
				}
				else
				{
					// The factor converts from the internal currency into sCurrUnit at the current
					// period.
					dConvFactor = Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, Currencies.gsCurrUnitInternal(oClientInfo, lPeriod), 0, sCurrUnit, 0);
					sCurrInfo = Currencies.gsCurrRateInfo(oClientInfo, lPeriod, sCurrUnit, 0);
				}

				// PurchasePeriod is matched to the outer Period; Period-1000 is the month one year
				// earlier.
				sSQLBudget = "SELECT SUM(" + vsField + "Budget) * " + DataTypeFunctions.Str(dConvFactor) + " FROM " + vsBudgetTable + " WHERE PurchasePeriod=Period" + "    AND " + vsEntityClause;
				sSQLBudgetPrev = "SELECT SUM(" + vsField + "Budget) * " + DataTypeFunctions.Str(dConvFactor) + " FROM " + vsBudgetTable + " WHERE PurchasePeriod=Period-1000" + "    AND " + vsEntityClause;
				vsSQLTurnover = "SELECT SUM(" + vsField + ") * " + DataTypeFunctions.Str(dConvFactor) + " FROM " + vsStatTable + " WHERE PurchasePeriod=Period-1000" + "    AND " + vsEntityClause;

				// The outer range, e.g. 2024001 to 2024012 for lYear 2024, gives one row per
				// period that exists in tdPeriods.
				vsSQL = "SELECT Period, " +
				"       (" + sSQLBudget + ") AS Turnover, " +
				"       (" + sSQLBudgetPrev + ") AS BudgetPrev, " +
				"       (" + vsSQLTurnover + ") AS TurnoverPrev " +
				" FROM tdPeriods " +
				" WHERE Period>=" + lYear + "001 AND Period<=" + lYear + "012 " +
				" ORDER BY Period";
	
				oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, vsSQL);
				vsXml = DataTools.gsRecordset2Xml(oRs);
				oRs.Close();

				return vsXml;
			}
			catch (Exception e)
			{
				oClientInfo.LogSysEvent("Error in gsXmlGetBudgetInfo (Purchase): " + e.Message);
				throw e;
			}
		}
		#endregion
	}
}
