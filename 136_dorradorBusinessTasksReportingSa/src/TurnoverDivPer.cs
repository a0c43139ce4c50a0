/*
 * Builds a yearly sales report with one row per period, showing quantity, turnover and gross
 * revenue. It can be limited to one division and can set previous-year or budget figures beside
 * the actual ones. The host calls each IRptInterface member on its own with the same XML parameter
 * string, so each member re-reads the options it needs: cboYear, cboCompareValues (0 none, 1
 * previous year, 2 budget), cboCompareMode and cboCurrency. The body selects the year's tdPeriods
 * rows and fills every value through a correlated subquery from msGetQuerySub, while the footer
 * runs separate total queries. Header, body and footer must keep the same column order and the
 * same conditions for the quantity, percentage and revenue columns.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using static dorrador.Sys.Main.PublicEnums;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using System;
namespace dorrador.BusinessTasks.Reporting.SalesStat
{
	/// <summary>
	/// Holds no fields; all state arrives with each call in oClientInfo and sParams.
	/// </summary>
	public class TurnoverDivPer : IRptInterface
	{
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			string sCaption = "";
			// The caption reads the division from txtDivisionExt and looks it up as text, while
			// the SQL filter in msGetClauseSub reads txtDivision.
			string sDivision = XmlFunctions.gsGetXMLText(sParams, "txtDivisionExt", "");
			string sComparePeriods = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
			if (sDivision.bIsNullOrEmpty())
			{
				sCaption = Dictionary.gsTranslate(oClientInfo, "Betriebsstättenumsätze nach Perioden");
			}
			else {
				var sDivDesc = Entities.gsGetEntityDesc(oClientInfo, "Divisions", sDivision, 2);
				sCaption = Dictionary.gsTranslate(oClientInfo, "Umsätze für Betriebsstätte");
				sCaption = sCaption + " " + sDivDesc + " " + Dictionary.gsTranslate(oClientInfo, "nach Perioden");
			}
			if (sComparePeriods != "0")
			{
				// The <BR> puts the comparison phrase on a second caption line; with
				// cboCompareValues "0" the caption stays on one line.
				sCaption += "<BR>";
				if (sComparePeriods == "1")
				{
					sCaption = sCaption + " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Vorjahreswerten");
				}
				else {
					sCaption = sCaption + " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Planwerten");
				}
			}
			var sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
			// The rate text is looked up for the client's current period, not the report year, and
			// is appended only when it is non-empty.
			var sRateInfo = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency, 0);
			sCaption = sCaption + " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
			if (sRateInfo.bIsNotNullOrEmpty())
			{
				sCaption = sCaption + " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sRateInfo;
			}
			sCaption += " )";

			return sCaption;
		}
		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
		{
			return "";
		}
		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oHeader;
			bool bCompare;
			wfEnumStyles nConfStyle;
			// bCompare comes from cboCompareMode, not cboCompareValues; it only decides whether a
			// % column follows each pair when a comparison is chosen.
			bCompare = (XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0") != "0");
			nConfStyle = 0;
			// Without SalesRevenue permission, the revenue columns get wfStyleHidden.
			if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
			{
				nConfStyle = wfEnumStyles.wfStyleHidden;
			}
			oHeader = new clsRptHeader();
			// With no comparison five columns are built; previous year or budget gives eight, or
			// eleven when bCompare adds the three % columns. Any other value leaves the header
			// empty.
			switch (XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0"))
			{
				case "0":
					oHeader.gAddItem("100", "Periode", wfEnumAligns.wfcLeft);
					oHeader.gAddItem("*", "Bezeichnung", wfEnumAligns.wfcLeft);
					// mnQuantityStyle returns 8 when the SingleQuantities property is 0, and the
					// footer leaves out its quantity cells in that same case.
					oHeader.gAddItem("100", "Menge", wfEnumAligns.wfcRight, "", mnQuantityStyle(oClientInfo));
					oHeader.gAddItem("100", "Umsatz", wfEnumAligns.wfcRight);
					oHeader.gAddItem("100", "Roherlös", wfEnumAligns.wfcRight, "", (int)nConfStyle);
					break;
				case "1":
					//  With Vorjahr comparison
					oHeader.gAddItem("70", "Periode", wfEnumAligns.wfcLeft);
					oHeader.gAddItem("*", "Bezeichnung", wfEnumAligns.wfcLeft);
					oHeader.gAddItem("70", "Menge", wfEnumAligns.wfcRight, "", mnQuantityStyle(oClientInfo));
					oHeader.gAddItem("70", "Vergl.Menge", wfEnumAligns.wfcRight, "", mnQuantityStyle(oClientInfo));
					if (bCompare) oHeader.gAddItem("60", "%", wfEnumAligns.wfcRight, "", mnQuantityStyle(oClientInfo));

					oHeader.gAddItem("70", "Umsatz", wfEnumAligns.wfcRight);
					oHeader.gAddItem("70", "Vergl.Umsatz", wfEnumAligns.wfcRight);
					if (bCompare) oHeader.gAddItem("60", "%", wfEnumAligns.wfcRight);
					oHeader.gAddItem("70", "Roherlös", wfEnumAligns.wfcRight, "", (int)nConfStyle);
					oHeader.gAddItem("70", "Vergl.Erlös", wfEnumAligns.wfcRight, "", (int)nConfStyle);
					if (bCompare) oHeader.gAddItem("60", "%", wfEnumAligns.wfcRight, "", (int)nConfStyle);
					break;
				case "2":
					// With Budget comparison
					oHeader.gAddItem("70", "Periode", wfEnumAligns.wfcLeft);
					oHeader.gAddItem("*", "Bezeichnung", wfEnumAligns.wfcLeft);
					oHeader.gAddItem("70", "Menge", wfEnumAligns.wfcRight, "", mnQuantityStyle(oClientInfo));
					oHeader.gAddItem("70", "Planmenge", wfEnumAligns.wfcRight, "", mnQuantityStyle(oClientInfo));
					if (bCompare) oHeader.gAddItem("60", "%", wfEnumAligns.wfcRight, "", mnQuantityStyle(oClientInfo));

					oHeader.gAddItem("70", "Umsatz", wfEnumAligns.wfcRight);
					oHeader.gAddItem("70", "Planumsatz", wfEnumAligns.wfcRight);
					if (bCompare) oHeader.gAddItem("60", "%", wfEnumAligns.wfcRight);
					oHeader.gAddItem("70", "Roherlös", wfEnumAligns.wfcRight, "", (int)nConfStyle);
					oHeader.gAddItem("70", "Planerlös", wfEnumAligns.wfcRight, "", (int)nConfStyle);
					if (bCompare) oHeader.gAddItem("60", "%", wfEnumAligns.wfcRight, "", (int)nConfStyle);
					break;
			}
			// Captions are added as German text and translated together here.
			oHeader.gbTranslateDescriptions(oClientInfo, "", "*");

			return oHeader;
		}
		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset oRsData;
			string sSQL = "";
			int lPageSize;
			string sComparePeriods = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
			string sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
			// The same reporting page size is used by glGetRptPageCount, so page numbers agree.
			lPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
			// Either empty or a " * rate" suffix. It is appended to turnover and revenue only,
			// never to quantity.
			var sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
			switch (sComparePeriods)
			{
				case "0":
					// Each Sum column is a subquery evaluated per tdPeriods row. The multiplier
					// follows the subquery's closing parenthesis, giving CONVERT(Money,(SELECT
					// SUM(...) ...) * rate).
					sSQL = "SELECT Period,PeriodDesc,  CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", 0) + ") ) AS SumQuantity, CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", 0) + ") " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Revenue", 0) + ") " + sCurrencyMultiplier + ") AS SumRevenue FROM tdPeriods WHERE " + msGetPeriodClause(oClientInfo, sParams, false, false) + " ORDER BY Period";
					break;
				case "1":
				case "2":
					// Convert.ToInt16 turns "1" or "2" into the msGetQuerySub mode. The *Budget
					// columns therefore hold previous-year values in mode 1 and budget values in
					// mode 2.
					sSQL = "SELECT Period,PeriodDesc,  CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", 0) + ") ) AS SumQuantity, CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", Convert.ToInt16(sComparePeriods)) + ") ) AS SumQuantityBudget,";
					// The CompX columns are selected as constant 0.0 only as slots for the
					// percentages computed below. They exist only when cboCompareMode is non-zero,
					// the same condition the loop checks.
					if (sCompareMode != "0") sSQL += " CONVERT(Money,0.0) AS CompQuantity,";
					sSQL += " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", 0) + ") " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", Convert.ToInt16(sComparePeriods)) + ") " + sCurrencyMultiplier + ") AS SumTurnoverBudget,";
					if (sCompareMode != "0") sSQL += " CONVERT(Money,0.0) AS CompTurnover,";
					sSQL += " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Revenue", 0) + ") " + sCurrencyMultiplier + ") AS SumRevenue, CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Revenue", Convert.ToInt16(sComparePeriods)) + ") " + sCurrencyMultiplier + ") AS SumRevenueBudget";
					if (sCompareMode != "0") sSQL += ", CONVERT(Money,0.0) AS CompRevenue";
					sSQL += " FROM tdPeriods WHERE " + msGetPeriodClause(oClientInfo, sParams, false, false) + " ORDER BY Period";
					break;
			}
			oRsData = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);
			if (sComparePeriods != "0" & sCompareMode != "0")
			{
				// Only the rows of the fetched page are filled, using mcCompare on each
				// actual/comparison pair.
				while (!oRsData.EOF)
				{
					oRsData.get_Fields("CompQuantity").Value = mcCompare(oRsData.get_Fields("SumQuantity").cValue, oRsData.get_Fields("SumQuantityBudget").cValue, sCompareMode);
					oRsData.get_Fields("CompTurnover").Value = mcCompare(oRsData.get_Fields("SumTurnover").cValue, oRsData.get_Fields("SumTurnoverBudget").cValue, sCompareMode);
					oRsData.get_Fields("CompRevenue").Value = mcCompare(oRsData.get_Fields("SumRevenue").cValue, oRsData.get_Fields("SumRevenueBudget").cValue, sCompareMode);
					oRsData.MoveNext();
				}
				// Rewinds so the caller reads the page from its first row.
				oRsData.MoveFirst();
			}

			return oRsData;
		}
		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			clsRptFooter oFooter;
			Recordset oRsSum;
			Recordset oRsSum2;
			string sGroupBy = "";
			string sComparePeriods = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
			string sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
			oRsSum2 = null;
			string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
			// Year totals are summed straight over the sales view by SalesPeriod, not through
			// tdPeriods, with the same division filter as the rows.
			sGroupBy = "SELECT CONVERT(Money,SUM(Quantity) ) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue FROM vwStatSalesDivisions AS tdSub  WHERE " + msGetPeriodClause(oClientInfo, sParams, true, false) + msGetClauseSub(oClientInfo, sParams);
			oRsSum = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sGroupBy);
			if (sComparePeriods != "0")
			{
				if (sComparePeriods == "1")
				{
					// bPrevYear shifts the range down one year, matching the +1000 offset the rows
					// use in mode 1.
					sGroupBy = "SELECT CONVERT(Money,SUM(Quantity) ) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue FROM vwStatSalesDivisions AS tdSub  WHERE " + msGetPeriodClause(oClientInfo, sParams, true, true) + msGetClauseSub(oClientInfo, sParams);
				}
				else {

					sGroupBy = "SELECT CONVERT(Money,SUM(QuantityBudget)) AS SumQuantity, CONVERT(Money,SUM(TurnoverBudget) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(RevenueBudget) " + sCurrencyMultiplier + ") AS SumRevenue FROM tdBudgetSalesDivisions AS tdSub  WHERE " + msGetPeriodClause(oClientInfo, sParams, true, false) + msGetClauseSub(oClientInfo, sParams);
				}
				// oRsSum2 stays null without a comparison, and every read of it below sits behind
				// the same sComparePeriods check.
				oRsSum2 = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sGroupBy);
			}
			oFooter = new clsRptFooter();
			// The first two cells sit under Periode and Bezeichnung. The rest must follow the
			// header's order and its quantity, % and SalesRevenue conditions.
			oFooter.gAddItem("", wfEnumAligns.wfcRight, "");
			oFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfEnumAligns.wfcRight, "");
			if (mbQuantity(oClientInfo))
			{
				oFooter.gAddItem(StringFunctions.Format(oRsSum.get_Fields("SumQuantity").cValue, "#,##0.00"), wfEnumAligns.wfcRight, "");
				if (sComparePeriods != "0")
				{
					oFooter.gAddItem(StringFunctions.Format(oRsSum2.get_Fields("SumQuantity").cValue, "#,##0.00"), wfEnumAligns.wfcRight, "");
					if (sCompareMode != "0") oFooter.gAddItem(StringFunctions.Format(mcCompare(oRsSum.get_Fields("SumQuantity").cValue, oRsSum2.get_Fields("SumQuantity").cValue, sCompareMode), "#,##0.00"), wfEnumAligns.wfcRight, "");
				}
			}
			oFooter.gAddItem(StringFunctions.Format(oRsSum.get_Fields("SumTurnover").cValue, "#,##0.00"), wfEnumAligns.wfcRight, "");
			if (sComparePeriods != "0")
			{
				oFooter.gAddItem(StringFunctions.Format(oRsSum2.get_Fields("SumTurnover").cValue, "#,##0.00"), wfEnumAligns.wfcRight, "");
				if (sCompareMode != "0") oFooter.gAddItem(StringFunctions.Format(mcCompare(oRsSum.get_Fields("SumTurnover").cValue, oRsSum2.get_Fields("SumTurnover").cValue, sCompareMode), "#,##0.00"), wfEnumAligns.wfcRight, "");
			}
			if (Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
			{
				oFooter.gAddItem(StringFunctions.Format(oRsSum.get_Fields("SumRevenue").cValue, "#,##0.00"), wfEnumAligns.wfcRight, "");
				if (sComparePeriods != "0")
				{
					oFooter.gAddItem(StringFunctions.Format(oRsSum2.get_Fields("SumRevenue").cValue, "#,##0.00"), wfEnumAligns.wfcRight, "");
					if (sCompareMode != "0") oFooter.gAddItem(StringFunctions.Format(mcCompare(oRsSum.get_Fields("SumRevenue").cValue, oRsSum2.get_Fields("SumRevenue").cValue, sCompareMode), "#,##0.00"), wfEnumAligns.wfcRight, "");
				}
			}

			return oFooter;
		}
		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int lPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
			// Counts with the same period clause as the body query, so the count matches the rows
			// being paged.
			int lRecCount = DataMethods.glGetDBCount(oClientInfo, "tdPeriods", msGetPeriodClause(oClientInfo, sParams, false, false), "*", wfEnumDataSources.wfDataSourceData);
			if (lRecCount > 0)
			{
				// Rounds up. For example, 12 periods with page size 10 gives 11/10+1 = 2, and
				// exactly 10 gives 9/10+1 = 1.
				return (lRecCount - 1) / lPageSize + 1;
			}
			else {
				return 0;
			}
		}
		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			// Returns null, so no group footers are supplied.
			return null;
		}

		private string msGetPeriodClause(ClientInfo oClientInfo, string sParams, bool bSalesPeriods, bool bPrevYear)
		{
			int lYear;
			lYear = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboYear", ""));
			// The year is lowered before the range is built, so both bounds move together.
			if (bPrevYear) lYear -= 1;
			if (bSalesPeriods)
			{
				// For cboYear 2023 this gives " SalesPeriod>=2023000 AND SalesPeriod<2024000".
				// Period numbers must therefore carry the year above their last three digits.
				return " SalesPeriod>=" + lYear.ToString() + "000 AND SalesPeriod<" + (lYear + 1).ToString() + "000";
			}
			else
			{
				return " Period>=" + lYear.ToString() + "000 AND Period<" + (lYear + 1).ToString() + "000";
			}
		}
		private string msGetQuerySub(ClientInfo oClientInfo, string sParams, string sField, short nMode)
		{
			string sQuery;
			string sTbl;
			if (nMode == 2)
			{
				// Budget mode reads the matching *Budget column from the budget table, e.g.
				// Turnover becomes TurnoverBudget.
				sField = sField + "Budget";
				sTbl = "tdBudgetSalesDivisions";
			}
			else {
				sTbl = "vwStatSalesDivisions";
			}
			sQuery = " SELECT SUM(" + sField + ") FROM " + sTbl + " AS tdSub";
			if (nMode == 1)
			{
				// Lines up last year's sales with this year's period row. For example, SalesPeriod
				// 2022005 + 1000 matches Period 2023005.
				sQuery += " WHERE tdPeriods.Period = tdSub.SalesPeriod+1000 ";
			}
			else {
				// tdPeriods refers to the outer query's row, so this text only works inside the
				// body SELECT on tdPeriods.
				sQuery += " WHERE tdPeriods.Period = tdSub.SalesPeriod ";
			}
			sQuery += msGetClauseSub(oClientInfo, sParams);

			return sQuery;
		}
		private string msGetClauseSub(ClientInfo oClientInfo, string sParams)
		{
			int lDivisionNr;
			string sClause = "";
			lDivisionNr = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtDivision", "0"));
			// A division number of 0, the default when txtDivision is missing, adds no filter, so
			// all divisions are summed.
			if (lDivisionNr != 0) sClause = " AND tdSub.DivisionNr = " + lDivisionNr.ToString();

			return sClause;
		}
		private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
		{
			string sDispCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
			string sMasterCurrency;
			int lPeriod;

			lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
			sMasterCurrency = Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);

			// When the display currency is the internal one, no factor is applied and the SQL sums
			// stay unchanged.
			if (sDispCurrency == sMasterCurrency)
			{
				return "";
			}
			else {
				// The factor converts from the internal currency to the display currency for the
				// client's current period and is embedded in the SQL as text.
				return " * " + DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, sMasterCurrency, 0, sDispCurrency, 0));
			}
		}
		/// <summary>
		/// Mode "1" gives actual as a percentage of comparison: 150 against 120 gives 125. Mode "2"
		/// gives the deviation: (150-120)*100/120 = 25.
		/// </summary>
		private decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode)
		{
			// A zero comparison value makes decimal division throw; the empty catch turns that
			// into 0.
			try
			{
				switch (sCompareMode)
				{
					case "1":
						return cData * 100 / cDataComp;
					case "2":
						return (cData - cDataComp) * 100 / (cDataComp);
				}
			}
			catch
			{
			}

			// Reached for any compare mode other than "1" or "2", and after a caught error.
			return 0;
		}
		private bool mbQuantity(ClientInfo oClientInfo)
		{
			// True when the SingleQuantities property is non-zero. It is the inverse of the
			// condition in mnQuantityStyle, which keeps footer and header quantity columns in
			// step.
			if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'", 0, wfEnumDataSources.wfDataSourceData) != 0)
				return true;
			else return false;
		}
		private int mnQuantityStyle(ClientInfo oClientInfo)
		{
			// Returns style 8 for the quantity columns when SingleQuantities is 0, and no style
			// otherwise.
			if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'", 0, wfEnumDataSources.wfDataSourceData) == 0)
				return 8;
			else return 0;
		}
	}
}
