/*
 * Supplies the parts every report query is built from: a WHERE clause for a given table alias and
 * year choice, a currency multiplier fragment placed after each sum, and the ratio arithmetic
 * applied to finished values. Each call reads its settings again from the same XML parameter
 * string.
 */
#pragma warning disable 1591
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Reporting.SalesStat
{
	public partial class TurnoverPeriodProdVariants : dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
	{
		/// <summary>
		/// Generate Report Query-Clause
		/// </summary>
		private string msGetClause(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, bool bComparePeriods, string sComparePrefix, bool bBothPeriods)
		{
			// sComparePrefix is a table alias including its dot, such as "v5.", and is put before
			// every column, so the clause fits inside any correlated subquery. With compare value
			// "1", bBothPeriods takes precedence over bComparePeriods; with "0", both flags are
			// ignored.
			string sClause = string.Empty;
			string sClauseSR = string.Empty;
			string sCompareValues = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
			int lCompYear = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboYear", "").glCInt();

			switch (sCompareValues)
			{
				case "0":
					// For year 2023 this gives "(v1.SalesPeriod>=2023000 AND
					// v1.SalesPeriod<=2023999)".
					sClause = "(" + sComparePrefix + "SalesPeriod>=" + lCompYear.ToString() + "000 AND " + sComparePrefix + "SalesPeriod<=" + lCompYear.ToString() + "999)";
					break;

				case "1":
					if (bBothPeriods)
					{
						// Both ranges are combined with OR, so the main query sees the selected
						// year and the year before it.
						sClause = "((" + sComparePrefix + "SalesPeriod>=" + lCompYear.ToString() + "000 AND " + sComparePrefix + "SalesPeriod<=" + lCompYear.ToString() + "999) OR ";
						sClause += "(" + sComparePrefix + "SalesPeriod>=" + (lCompYear - 1).ToString() + "000 AND " + sComparePrefix + "SalesPeriod<=" + (lCompYear - 1).ToString() + "999))";
						break;
					}
					// bComparePeriods switches to the previous year, for example 2022000 to
					// 2022999 when 2023 is selected.
					if (bComparePeriods)
						sClause = "(" + sComparePrefix + "SalesPeriod>=" + (lCompYear - 1).ToString() + "000 AND " + sComparePrefix + "SalesPeriod<=" + (lCompYear - 1).ToString() + "999)";
					else
						sClause = "(" + sComparePrefix + "SalesPeriod>=" + lCompYear.ToString() + "000 AND " + sComparePrefix + "SalesPeriod<=" + lCompYear.ToString() + "999)";
					break;
			}

			int lProduct = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtProduct", "0").glCInt();
			if (lProduct != 0)
				sClause = sClause.gsClauseAnd(sComparePrefix + "PosProductID=" + lProduct);

			// Unless chkAllDivisions is set, rows are limited to the client's division or to rows
			// without a division.
			if (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
				sClause = sClause.gsClauseAnd("(" + sComparePrefix + "DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr + " OR " + sComparePrefix + "DivisionNr IS NULL)");

			// Without chkSplitSets, rows with CombinationsMark 2 are excluded; with it, rows with
			// mark 1 are excluded. Rows with 0 or NULL stay in both cases.
			if (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkSplitSets", "").bIsNullOrEmpty())
				sClause = sClause.gsClauseAnd("(" + sComparePrefix + "CombinationsMark=0 OR " + sComparePrefix + "CombinationsMark=1 OR " + sComparePrefix + "CombinationsMark IS NULL)");
			else
				sClause = sClause.gsClauseAnd("(" + sComparePrefix + "CombinationsMark=0 OR " + sComparePrefix + "CombinationsMark=2 OR " + sComparePrefix + "CombinationsMark IS NULL)");

			// Artikel-Mandanteneinschränkung
			sClauseSR = dorrador.Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products");

			// JOIN-Tabelle in StatViews
			if (sClauseSR.bIsNotNullOrEmpty())
			{
				// The permission clause names tdProducts, but every report query aliases that
				// table as p, so its prefix is rewritten before it is appended.
				sClauseSR = dorrador.Sys.Tools.StringFunctions.Replace(sClauseSR, "tdProducts.", "p.", true);
				sClause = sClause.gsClauseAnd(sClauseSR);
			}

			// Handlers for the "ReportClause" event receive the parameters and the clause and may
			// replace Clause. The value read back is returned, so an override applies to every
			// alias and period variant.
			dorrador.Sys.Tools.DynamicObject oParams = new dorrador.Sys.Tools.DynamicObject();
			oParams.set_Prop("Params", sParams);
			oParams.set_Prop("Clause", sClause);

			// Bedingung extern aus beliebigem Report überschreiben
			dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "Report", ""), "", oParams);

			sClause = oParams.get_sProp("Clause");

			return sClause;
		}

		/// <summary>
		/// Return Currency Multiplier from cboCurrency
		/// </summary>
		private string msGetCurrencyMultiplier(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			// Returns an empty string when the selected currency equals the internal base currency
			// of the client's current period. Otherwise it returns " * " and the conversion
			// multiplier. The current period's rate applies to all reported periods.
			string sCurrency = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
			string sBaseCurrency;
			int lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
			sBaseCurrency = dorrador.Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);

			if (sCurrency == sBaseCurrency)
				return "";
			else
				return " * " + dorrador.Sys.Main.Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, sBaseCurrency, 0, sCurrency, 0).Str();
		}

		/// <summary>
		/// Compare Values
		/// </summary>
		private decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode)
		{
			// 1 ... As Percentage (Reference Value is 100%)
			// 2 ... As The difference  (Reference Value is 0%)
			try
			{
				// In mode "1", 150 against 120 gives 150*100/120 = 125. In mode "2",
				// (150-120)*100/120 = 25. A zero reference throws DivideByZeroException, which the
				// catch turns into 0, and any other mode also returns 0.
				switch (sCompareMode)
				{
					case "1":
						return System.Convert.ToDecimal(cData * 100 / cDataComp);

					case "2":
						return System.Convert.ToDecimal((cData - cDataComp) * 100 / cDataComp);
				}
			}
			catch { };

			return 0;
		}

	}
}
