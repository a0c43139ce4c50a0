/*
 * Builds a twelve-row sales budget report for one entity record and one year, and returns it as
 * XML. The shorter overload calls the full one and discards the currency rate text. The full
 * overload checks the entity, then picks a budget table, a statistics table and a WHERE clause for
 * the record. Unless the entity is Divisions, it also filters by the client's division. It picks
 * the summed field from the budget type and runs one query over tdPeriods. Three correlated
 * subqueries per period give this year's budget, last year's budget and last year's actuals, all
 * scaled by the same currency factor.
 */
using System;
using System.Runtime.InteropServices;

using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys;


namespace dorrador.BusinessTasks.Base.InfoBudget
{
    [ComVisible(true), Guid("ADAEC71E-1332-460F-BBEC-D48C722F452C")]
	public class BudgetInfo
	{
		#region Public and Friend Methods
		/// <summary>
		/// Passes a local string as the ref argument, so callers that don't need the rate text get
		/// only the XML.
		/// </summary>
		public static string gsXmlGetBudgetInfo(ClientInfo oClientInfo, string sEntity, string sRecordID, int lYear, int lBudget, string sCurrUnit)
		{
			string vsCurrInfo = "";
			return gsXmlGetBudgetInfo(oClientInfo, sEntity, sRecordID, lYear, lBudget, sCurrUnit, ref vsCurrInfo);
		}
		public static string gsXmlGetBudgetInfo(ClientInfo oClientInfo, string sEntity, string sRecordID, int lYear, int lBudget, string sCurrUnit, ref string sCurrInfo)
		{
			try
			{
				// A missing entity or record, or record "0", yields an empty string before any
				// database access.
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
				// With lYear 0 the year comes from the current period, e.g. 2024003 / 1000 gives
				// 2024; lBudget 0 means turnover.
				if (lYear == 0) lYear = DataTypeFunctions.glCInt(lPeriod / 1000d);
				if (lBudget == 0) lBudget = 1;
			
				// Table names are a fixed prefix plus the entity name; Divisions replaces the
				// statistics table with a view below.
				vsStatTable = "tdStatSales" + sEntity;
				vsBudgetTable = "tdBudgetSales" + sEntity;
				switch (sEntity)
				{
					case "Customers":
						// Numeric keys go through glCInt, so the clause holds an integer literal;
						// group names go through gs2Sql instead.
						vsEntityClause = "CustomerID=" + DataTypeFunctions.glCInt(sRecordID);
						break;
					case "Products":
						vsEntityClause = "ProductID=" + DataTypeFunctions.glCInt(sRecordID);
						break;
					case "ProductGroups":
						vsEntityClause = "ProductGroup=" + sRecordID.gs2Sql() + " AND (CombinationsMark=0 OR CombinationsMark=2)";
						break;
					case "CustomerGroups":
						vsEntityClause = "CustomerGroup=" + sRecordID.gs2Sql();
						break;
					case "Representatives":
						vsEntityClause = "RepresentativeID=" + DataTypeFunctions.glCInt(sRecordID);
						break;
					case "RepresentativeGroups":
						vsEntityClause = "RepresentativeGroup=" + sRecordID.gs2Sql();
						break;
					case "Divisions":
						vsStatTable = "vwStatSales" + sEntity;
						vsEntityClause = "DivisionNr=" + DataTypeFunctions.glCInt(sRecordID);
						break;
					case "SalesDistricts":
						vsEntityClause = "SalesDistrictID=" + DataTypeFunctions.glCInt(sRecordID);
						break;
					default:
						oClientInfo.LogSysEvent("wfBaseInfoBudget10_BudgetInfo: illegal Entity");
						return "";
				}

				// The flag is false for Divisions, whose clause already filters DivisionNr by the
				// record itself.
				vsEntityClause = DataTools.gsClauseAnd(vsEntityClause, "DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr, sEntity != "Divisions");

				switch (lBudget)
				{
					case 1:
						vsField = "Turnover";
						break;
					case 2:
						vsField = "Quantity";
						break;
					case 3:
						vsField = "Revenue";
						break;
					default:
						oClientInfo.LogSysEvent("wfBaseInfoBudget10_BudgetInfo: illegal BudgetType");
						return "";
				}

				// Quantities are not currency values, so they use factor 1 and the rate text is
				// cleared.
				if (lBudget == 2)
				{
					dConvFactor = 1;
					sCurrInfo = "";
				}
				else
				{
					// The multiplier converts from the internal currency of the current period
					// into sCurrUnit, and is applied inside every subquery.
					dConvFactor = Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, Currencies.gsCurrUnitInternal(oClientInfo, lPeriod), 0, sCurrUnit, 0);
					sCurrInfo = Currencies.gsCurrRateInfo(oClientInfo, lPeriod, sCurrUnit, 0);
				}

				// Each subquery is correlated to the outer Period column; Period-1000 is the same
				// month one year earlier, e.g. 2024003 matches 2023003.
				sSQLBudget = "SELECT SUM(" + vsField + "Budget) * " + DataTypeFunctions.Str(dConvFactor) + " FROM " + vsBudgetTable + " WHERE SalesPeriod=Period" + "    AND " + vsEntityClause;
				sSQLBudgetPrev = "SELECT SUM(" + vsField + "Budget) * " + DataTypeFunctions.Str(dConvFactor) + " FROM " + vsBudgetTable + " WHERE SalesPeriod=Period-1000" + "    AND " + vsEntityClause;
				vsSQLTurnover = "SELECT SUM(" + vsField + ") * " + DataTypeFunctions.Str(dConvFactor) + " FROM " + vsStatTable + " WHERE SalesPeriod=Period-1000" + "    AND " + vsEntityClause;

				// The range is built by string concatenation, e.g. lYear 2024 gives 2024001 to
				// 2024012. The budget column is named Turnover even when Quantity or Revenue is
				// summed.
				vsSQL = "SELECT Period, " +
				"       (" + sSQLBudget + ") AS Turnover, " +
				"       (" + sSQLBudgetPrev + ") AS BudgetPrev, " +
				"       (" + vsSQLTurnover + ") AS TurnoverPrev " +
				" FROM tdPeriods " +
				" WHERE Period>=" + lYear + "001 AND Period<=" + lYear + "012 " +
				" ORDER BY Period";
	
				// The recordset is closed once its rows are in the XML string.
				oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, vsSQL);
				vsXml = DataTools.gsRecordset2Xml(oRs);
				oRs.Close();

				return vsXml;
			}
			catch (Exception e)
			{
				// Errors are logged and then passed on to the caller.
				oClientInfo.LogSysEvent("Error in gsXmlGetBudgetInfo: " + e.Message);
				throw e;
			}
		}
		#endregion
	}
}
