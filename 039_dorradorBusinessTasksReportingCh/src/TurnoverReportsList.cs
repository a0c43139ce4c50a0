/*
 * Builds a paged turnover list, grouped by one of six entity kinds, from the sales statistics
 * table tdStatSalesDetail. gbFillListView reads the filter settings through goGetParams. It asks
 * msGetClause for WHERE clauses, builds the columns, joins and grouping, and fetches one page of
 * rows. It then appends a total row and sets the total record count. When the previous-year
 * comparison is on, the page query matches rows in either period, and each period's sum per group
 * comes from a correlated subquery over a copy of the joins aliased st2.
 */
using System;
using dorrador.FrontendSystem;
using dorrador.FrontendSystem.AspTools;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using static dorrador.Sys.Tools.DataTypeFunctions;
using static dorrador.Sys.Data.DataMethods;
using static dorrador.Sys.Data.DataTools;
using static dorrador.Sys.Data.DynamicObjectTools;
using static dorrador.Sys.Tools.StringFunctions;
using static dorrador.Sys.Data.Extensions;
using static dorrador.Sys.Main.Currencies;
using static dorrador.Sys.Main.Dictionary;
using static dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.ChiefInfo
{
	/// <summary>
	/// Holds only static members, so no state is shared between calls.
	/// </summary>
	public class TurnoverReportsList
	{

		#region Show Modes

		/// <summary>
		/// Each show mode is an index into the six parallel arrays in gbFillListView, so the order
		/// here must match the order of those array entries.
		/// </summary>
		private const int lShowModeCustomers = 0;
		private const int lShowModeProducts = 1;
		private const int lShowModeCustomerGroups = 2;
		private const int lShowModeProductGroups = 3;
		private const int lShowModeRepresentatives = 4;
		private const int lShowModeRepresentativeGroups = 5;

		#endregion


		#region Time Modes

		/// <summary>
		/// Values read from cboTimeMode; a value outside these four leaves both dates at dtNull,
		/// and gbDate then decides whether any date bound is added.
		/// </summary>
		private const int lTimeModeIndividuell = 0;
		private const int lTimeModeCurrentYear = 1;
		private const int lTimeModeCurrentMonth = 2;
		private const int lTimeModeLastMonth = 3;

		#endregion
		

		#region gbFillListView

		/// <summary>
		/// Returns false only when oListView is null; otherwise it adds the columns, the page rows
		/// and a summary row, sets lRecordCountTotal and returns true.
		/// </summary>
		public static bool gbFillListView(ClientInfo oClientInfo, AspListView oListView)
		{
			DynamicObject oDynParams;
			int lShowMode;
			bool bCompareValues;
			string sOrderBy;
			string sClause, sClauseSales, sClauseSalesPrev;
			string sFrom, sColumns, sGroupBy;
			string sColumnsSales, sColumnsPrev;
			Recordset oRs;
			decimal cSumTurnover = 0;
			decimal cSumTurnoverPrev = 0;
			AspListViewCol oCol;
			AspListViewRow oRow;
			// These arrays are parallel: entry i of each belongs to show mode i, so adding a mode
			// means extending every array.
			string[] saNrCols = { "c.CustomerNumber", "p.ProductNumber", "st.CustomerGroup", "st.ProductGroup",
				"r.RepresentativeNumber", "st.RepresentativeGroup" };
			string[] saNrHeaders = { "Kundennr.", "Artikelnr.",
				"Kürzel", "Kürzel",
				"Vertreternr.", "Kürzel" };
			string[] saNameCols = { "ca.Matchcode", "p.Matchcode", "cg.CustomerGroupDesc", "pg.ProductGroupDesc",
				"ra.Matchcode", "rg.RepresentativeGroupDesc" };
			string[] saGroupCols = { "st.CustomerID", "st.ProductID", "st.CustomerGroup", "st.ProductGroup",
				"st.RepresentativeID", "st.RepresentativeGroup" };
			// Used as the GROUP BY list; it must cover every non-aggregate column that sColumns
			// selects for the same mode. Representative groups have only two entries here.
			string[] saColumns = { "st.CustomerID, c.CustomerNumber, ca.Matchcode",
				"st.ProductID, p.ProductNumber, p.Matchcode",
				"st.CustomerGroup, cg.CustomerGroupName, cg.CustomerGroupDesc",
				"st.ProductGroup, pg.ProductGroupName, pg.ProductGroupDesc",
				"st.RepresentativeID, r.RepresentativeNumber, ra.Matchcode",
				"st.RepresentativeGroup, rg.RepresentativeGroupDesc" };
			string[] saContextMenus = { "Customers", "Products", "CustomerGroups", "ProductGroups",
				"Representatives", "RepresentativeGroups" };

			if(oListView==null)
				return false;
			oDynParams=goGetParams(oClientInfo, oListView);
			lShowMode=oDynParams.get_lProp("cboShowMode", lShowModeCustomers);
			// Out-of-range modes fall back to customers, so indexing the six-entry arrays cannot
			// go out of bounds.
			if(lShowMode<0 || lShowMode>5)
				lShowMode=lShowModeCustomers;
			bCompareValues=oDynParams.get_bProp("chkCompareValues", false);
			// Column order is number, context menu, name, turnover, optional previous year, then
			// currency; the summary row below writes values by these positions.
			oListView.oCols.oAddCol(saNrCols[lShowMode], saNrHeaders[lShowMode], "100", wfEnumDataTypes.wfDataTypeString, wfEnumAligns.wfAlignLeft, false);
			oCol=oListView.oCols.oAddCol("cmdEntity", "", "20", wfEnumDataTypes.wfDataTypeString, wfEnumAligns.wfAlignCenter, false);
			oCol.lType=wfEnumAspListViewColTypes.wfColTypeContextMenu;
			oCol.sContextMenuName=saContextMenus[lShowMode];
			oCol.bEntityContextMenu=true;
			oListView.oCols.oAddCol(saNameCols[lShowMode], "Kurzbezeichnung", "*", wfEnumDataTypes.wfDataTypeString, wfEnumAligns.wfAlignLeft, false);
			oListView.oCols.oAddCol("SumTurnover", "Umsatz", "80", wfEnumDataTypes.wfDataTypeNumber, wfEnumAligns.wfAlignRight, false);
			if(bCompareValues)
				oListView.oCols.oAddCol("SumTurnoverPrev", "Vorjahr", "80", wfEnumDataTypes.wfDataTypeNumber, wfEnumAligns.wfAlignRight, false);
			oListView.oCols.oAddCol("CurrUnit", "Wkz", "40", wfEnumDataTypes.wfDataTypeString, wfEnumAligns.wfAlignLeft, false);
			sOrderBy=oDynParams.get_sProp("cboOrder", "");
			// "Number" and "Matchcode" sort by the current mode's column; any other value,
			// including empty, sorts by turnover descending.
			switch(sOrderBy)
			{
				case "Number": sOrderBy=saNrCols[lShowMode]; break;
				case "Matchcode": sOrderBy=saNameCols[lShowMode]; break;
				default: sOrderBy="SumTurnover DESC"; break;
			}
			// With comparison, the outer clause (bBoth) keeps rows from either period, so a group
			// with sales in only one period still appears. The two period clauses then limit each
			// subquery and each total to its own period.
			if(bCompareValues)
			{
				sClause=msGetClause(oClientInfo, oDynParams, true, false);
				sClauseSales=msGetClause(oClientInfo, oDynParams, false, false);
				sClauseSalesPrev=msGetClause(oClientInfo, oDynParams, false, true);
			}
			else
			{
				sClause=msGetClause(oClientInfo, oDynParams, false, false);
				sClauseSales=sClause;
				sClauseSalesPrev="";
			}
			sFrom="tdStatSalesDetail st "+
				" LEFT JOIN tdCustomers c ON st.CustomerID = c.CustomerID "+
				" LEFT JOIN tdProducts p ON st.ProductID = p.ProductID "+
				" LEFT JOIN tdRepresentatives r ON st.RepresentativeID = r.RepresentativeID "+
				" LEFT JOIN tdAddresses ca ON c.AddressID = ca.AddressID "+
				" LEFT JOIN tdAddresses ra ON r.AddressID = ra.AddressID "+
				" LEFT JOIN tdCustomerGroups cg ON cg.CustomerGroupName = st.CustomerGroup "+
				" LEFT JOIN tdProductGroups pg ON pg.ProductGroupName = st.ProductGroup "+
				" LEFT JOIN tdRepresentativeGroups rg ON rg.RepresentativeGroupName = st.RepresentativeGroup ";
			if(bCompareValues)
			{
				// Replacing " st " and " st." renames the statistics alias inside the copied joins
				// to st2, so each subquery can be tied to the outer row without the aliases
				// clashing.
				string sTableSales=Replace(sFrom, " st ", " st2 ", true);
				sTableSales=Replace(sTableSales, " st.", " st2.", true);
				string sClauseSub;
				sClauseSub=Replace(sClauseSalesPrev, "st.", "st2.", true);
				// Correlates the subquery to the outer group, e.g. for products it adds
				// "st.ProductID = st2.ProductID".
				sClauseSub=gsClauseAnd(sClauseSub, saGroupCols[lShowMode]+" = "+
					Replace(saGroupCols[lShowMode], "st.", "st2.", true));
				sColumnsPrev="(SELECT SUM(Turnover) FROM "+sTableSales+" WHERE "+sClauseSub+") AS SumTurnoverPrev, ";
				sClauseSub = Replace(sClauseSales, "st.", "st2.", true);
				sClauseSub = gsClauseAnd(sClauseSub, saGroupCols[lShowMode] + " = " + 
					Replace(saGroupCols[lShowMode], "st.", "st2.", true));
				sColumnsSales = "(SELECT SUM(Turnover) FROM " + sTableSales + " WHERE " + sClauseSub + ") AS SumTurnover, ";
			}
			else
			{
				sColumnsSales=" SUM(Turnover) AS SumTurnover, ";
				sColumnsPrev = "";
			}
			// The group column is selected twice. For customers this gives "st.CustomerID,
			// c.CustomerNumber, st.CustomerID, ca.Matchcode, ...", followed by the sums and the
			// internal currency unit as a literal.
			sColumns=saGroupCols[lShowMode]+", "+saNrCols[lShowMode]+", "+saGroupCols[lShowMode]+", "
				+saNameCols[lShowMode]+", "+sColumnsSales+sColumnsPrev
				+" "+Sys.Data.Extensions.gs2Sql(gsCurrUnitInternal(oClientInfo, -1))+" AS CurrUnit";
			sGroupBy=saColumns[lShowMode];
			// Fetches only the requested page, filtered by sClause and grouped per entity.
			oRs=grsGetDBRecordsetPage(oClientInfo, oListView.lPage, oListView.lPageSize, sColumns,
				sFrom, sClause, sGroupBy, sOrderBy, wfEnumDataSources.wfDataSourceData);
			oListView.oRows.SetRecordset(oRs, true);
			oRs.Close();
			// The grand total covers all matching rows, not just the page, and uses the
			// current-period clause so it equals the sum of the SumTurnover column.
			oRs=grsGetDBRecordset(oClientInfo, "SUM(Turnover) AS SumTurnover", sFrom, sClauseSales, "", "", wfEnumDataSources.wfDataSourceData);
			if(!oRs.EOF)
				cSumTurnover=oRs["SumTurnover"].cValue;
			if(bCompareValues)
			{
				// The previous-year total runs against the st-aliased joins, which matches
				// sClauseSalesPrev, whose column references still use the st. prefix.
				oRs=grsGetDBRecordset(oClientInfo, "SUM(Turnover) AS SumTurnover", sFrom, sClauseSalesPrev, "", "", wfEnumDataSources.wfDataSourceData);
				if (!oRs.EOF)
					cSumTurnoverPrev = oRs["SumTurnover"].cValue;
			}
			// Summary row keyed "-1": position 1 is the context-menu column and is left empty, 2
			// is the name column, 3 is turnover, and position 4 or 5 gets the currency, depending
			// on whether the previous-year column exists.
			oRow=oListView.oRows.oAddRow("-1");
			oRow.bSetEmpty(1);
			oRow.set_Value(2, gsTranslate(oClientInfo, "Summe"));
			oRow.bGroupStyle=true;
			oRow.set_Value(3, cSumTurnover);
			if(bCompareValues)
			{
				oRow.set_Value(4, cSumTurnoverPrev);
				oRow.set_Value(5, gsCurrUnitInternal(oClientInfo, -1));
			}
			else
				oRow.set_Value(4, gsCurrUnitInternal(oClientInfo, -1));
			// Counts distinct group values under the same clause as the page query, so paging is
			// based on the number of groups rather than on raw sales rows.
			oListView.lRecordCountTotal=glGetDBCount(oClientInfo, sFrom, sClause, "DISTINCT "+saGroupCols[lShowMode], wfEnumDataSources.wfDataSourceData);
			return true;
		}


		#endregion

		#region msGetClause

		/// <summary>
		/// Builds an AND-joined WHERE clause from the filter settings. With bBoth it matches either
		/// period, with bPrevYear only the previous year, otherwise only the current period. The
		/// clause refers to the c., ca. and p. aliases, so callers must include those joins.
		/// </summary>
		private static string msGetClause(ClientInfo oClientInfo, DynamicObject oDynParams, bool bBoth, bool bPrevYear)
		{
			string sClause;
			string sCustomerGroup;
			string sParentGroup;
			int lTimeMode;
			DateTime dtDateFrom;
			DateTime dtDateTo;
			string sClauseDates;
			string sClauseDatesPrev;
			DateTime dt;

			sClause="";
			if(!oDynParams.get_bProp("chkAllDivisions", false))
				sClause = gsClauseAnd(sClause, "st.DivisionNr="+oClientInfo.oClientProperties.lDivisionNr.ToString());
			// Rows with CombinationsMark 0 are always included; chkSplitSets chooses whether mark
			// 2 or mark 1 is added alongside them.
			if(oDynParams.get_bProp("chkSplitSets",false))
				sClause = gsClauseAnd(sClause, "(st.CombinationsMark=0 OR st.CombinationsMark=2)");
			else
				sClause = gsClauseAnd(sClause, "(st.CombinationsMark=0 OR st.CombinationsMark=1)");
			lTimeMode=oDynParams.get_lProp("cboTimeMode", lTimeModeIndividuell);
			dtDateFrom=dtNull;
			dtDateTo=dtNull;
			switch(lTimeMode)
			{
				case lTimeModeIndividuell:
					dtDateFrom=oDynParams.get_dtProp("txtDateFrom", new DateTime(0));
					dtDateTo=oDynParams.get_dtProp("txtDateTo", new DateTime(0));
					break;
				case lTimeModeCurrentYear:
					// The current year runs from January 1 through December 31 of today's year.
					dtDateFrom=DateSerial(DateTime.Today.Year, 1, 1);
					dtDateTo=DateSerial(DateTime.Today.Year, 12, 31);
					break;
				case lTimeModeCurrentMonth:
					dt=DateSerial(DateTime.Today.Year, DateTime.Today.Month, 1);
					dtDateFrom=dt;
					// The first of the month plus one month minus one day gives the month's last
					// day, whatever its length.
					dtDateTo=dtDateFrom.AddMonths(1).AddDays(-1);
					break;
				case lTimeModeLastMonth:
					dt=DateSerial(DateTime.Today.Year, DateTime.Today.Month, 1);
					// AddMonths(-1) moves January back to December of the previous year.
					dt=dt.AddMonths(-1);
					dtDateFrom=dt;
					dtDateTo=dtDateFrom.AddMonths(1).AddDays(-1);
					break;
			}
			// Seeding with "1=1" gives gsClauseAnd a left operand and keeps the bBoth OR
			// expression valid even when no date bound is set.
			sClauseDatesPrev="1=1";
			sClauseDates="1=1";
			if(gbDate(dtDateFrom))
			{
				sClauseDates = gsClauseAnd(sClauseDates, "st.SalesDate>=" + gsDate2Sql(dtDateFrom));
				// The lower bound is always moved back one year for the previous-year clause.
				dtDateFrom=dtDateFrom.AddYears(-1);
				sClauseDatesPrev = gsClauseAnd(sClauseDatesPrev, "st.SalesDate>=" + gsDate2Sql(dtDateFrom));
			}
			if(gbDate(dtDateTo))
			{
				// The exclusive upper bound of the next day includes sales at any time on the last
				// day.
				sClauseDates = gsClauseAnd(sClauseDates, "st.SalesDate<" + gsDate2Sql(dtDateTo.AddDays(1)));
				// The upper bound is moved back a year only when the previous-year clause will be
				// used.
				if(bPrevYear || bBoth)
					dtDateTo=dtDateTo.AddYears(-1);
				sClauseDatesPrev = gsClauseAnd(sClauseDatesPrev, "st.SalesDate<" + gsDate2Sql(dtDateTo.AddDays(1)));
			}
			if(bBoth)
			{
				sClause = gsClauseAnd(sClause, "("+ sClauseDates + " OR " + sClauseDatesPrev + ")");
			}
			else
			{
				if(bPrevYear)
					sClause = gsClauseAnd(sClause, sClauseDatesPrev);
				else
					sClause = gsClauseAnd(sClause, sClauseDates);
			}
			// One variable is reused for every text filter; each non-empty value adds an inclusive
			// bound, quoted through gsStr2Sql.
			sCustomerGroup=oDynParams.get_sProp("txtCustomerNumberFromExt", "");
			if(sCustomerGroup.bIsNotNullOrEmpty())
				sClause = gsClauseAnd(sClause, "c.CustomerNumber>=" + gsStr2Sql(sCustomerGroup));
			sCustomerGroup=oDynParams.get_sProp("txtCustomerNumberToExt", "");
			if(sCustomerGroup.bIsNotNullOrEmpty())
				sClause = gsClauseAnd(sClause, "c.CustomerNumber<=" + gsStr2Sql(sCustomerGroup));
			sCustomerGroup=oDynParams.get_sProp("txtCustomerMatchcodeFrom", "");
			if(sCustomerGroup.bIsNotNullOrEmpty())
				sClause = gsClauseAnd(sClause, "ca.Matchcode>=" + gsStr2Sql(sCustomerGroup));
			sCustomerGroup=oDynParams.get_sProp("txtCustomerMatchcodeTo", "");
			if(sCustomerGroup.bIsNotNullOrEmpty())
				sClause = gsClauseAnd(sClause, "ca.Matchcode<=" + gsStr2Sql(sCustomerGroup));
			sCustomerGroup=oDynParams.get_sProp("cboCustomerGroup", "");
			if(sCustomerGroup.bIsNotNullOrEmpty())
			{
				// An empty subgroup flag means an exact group match. Otherwise the group's tree
				// path is looked up and every group whose path starts with it is matched.
				if(oDynParams.get_sProp("chkCustomerSubGroups", "").bIsNullOrEmpty())
					sClause=gsClauseAnd(sClause, "c.CustomerGroup=" + gsStr2Sql(sCustomerGroup));
				else
				{
					sParentGroup=gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups",
						"CustomerGroupName=" + gsStr2Sql(sCustomerGroup), "", wfEnumDataSources.wfDataSourceData);
					// A group with no stored tree path falls back to the exact match.
					if(sParentGroup.bIsNotNullOrEmpty())
						sClause = gsClauseAnd(sClause,
							"c.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + gsStr2Sql(sParentGroup + "%") + ")");
					else
						sClause = gsClauseAnd(sClause, "c.CustomerGroup=" + gsStr2Sql(sCustomerGroup));
				}
			}
			// The product filters mirror the customer filters above, against the p. alias.
			sCustomerGroup=oDynParams.get_sProp("txtProductNumberFromExt", "");
			if(sCustomerGroup.bIsNotNullOrEmpty())
				sClause = gsClauseAnd(sClause, "p.ProductNumber>=" + gsStr2Sql(sCustomerGroup));
			sCustomerGroup=oDynParams.get_sProp("txtProductNumberToExt", "");
			if(sCustomerGroup.bIsNotNullOrEmpty())
				sClause = gsClauseAnd(sClause, "p.ProductNumber<=" + gsStr2Sql(sCustomerGroup));
			sCustomerGroup=oDynParams.get_sProp("txtProductMatchcodeFrom", "");
			if(sCustomerGroup.bIsNotNullOrEmpty())
				sClause = gsClauseAnd(sClause, "p.Matchcode>=" + gsStr2Sql(sCustomerGroup));
			sCustomerGroup=oDynParams.get_sProp("txtProductMatchcodeTo", "");
			if(sCustomerGroup.bIsNotNullOrEmpty())
				sClause = gsClauseAnd(sClause, "p.Matchcode<=" + gsStr2Sql(sCustomerGroup));
			sCustomerGroup=oDynParams.get_sProp("cboProductGroup", "");
			if(sCustomerGroup.bIsNotNullOrEmpty())
			{
				if(oDynParams.get_sProp("chkProductSubGroups", "").bIsNullOrEmpty())
					sClause=gsClauseAnd(sClause, "p.ProductGroup=" + gsStr2Sql(sCustomerGroup));
				else
				{
					sParentGroup=gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups",
						"ProductGroupName=" + gsStr2Sql(sCustomerGroup), "", wfEnumDataSources.wfDataSourceData);
					if(sParentGroup.bIsNotNullOrEmpty())
						sClause = gsClauseAnd(sClause,
							"p.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + gsStr2Sql(sParentGroup + "%") + ")");
					else
						sClause = gsClauseAnd(sClause, "p.ProductGroup=" + gsStr2Sql(sCustomerGroup));
				}
			}
			return sClause;
		}
		#endregion


		#region goGetParams

		/// <summary>
		/// oListView must not be null; gbFillListView checks this before calling. When sUserData is
		/// empty, the returned object stays empty, so every getter falls back to its default.
		/// </summary>
		public static DynamicObject goGetParams(ClientInfo oClientInfo, AspListView oListView)
		{
			string sUserData;
			DynamicObject oDynParams = new DynamicObject();

			sUserData=oListView.sUserData;
			if(sUserData.bIsNotNullOrEmpty())
				gbInit(oDynParams, sUserData);
			return oDynParams;
		}
		#endregion

	}
}
