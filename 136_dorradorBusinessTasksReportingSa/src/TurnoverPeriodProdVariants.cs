/*
 * Builds a sales-by-period report of product variants from the XML parameters in sParams: its
 * caption, header columns, one page of body rows, a grand-total footer, a page count and one
 * footer per period group. Every statistics query reads vwStatSalesVariants joined to tdProducts
 * as p and is filtered through msGetClause. The body and the page count therefore see the same
 * grouped row set. When cboCompareValues is "1", previous-year compare columns are added, and a
 * cboCompareMode other than "0" adds a ratio column after each one. The header, the body and both
 * footers must produce these columns in the same order.
 */
#pragma warning disable 1591
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Reporting.SalesStat
{
	public partial class TurnoverPeriodProdVariants : dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
	{
		/// <summary>
		/// Gibt das Reportcaption zurück
		/// </summary>
		public string gsGetRptCaption(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			// The caption has a title, an optional second line with the comparison note, and a
			// bracket with the currency, an optional rate and, when a product is chosen, its base
			// unit. Only the fixed fragments pass through the dictionary; the product text,
			// currency code and rate are inserted as they are.
			string sCaption;
			string sCurrency;
			string sCurrencyRate;
			string sProductExt;
			string sProduct;

			sProductExt = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtProductExt", "");
			sProduct = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtProduct", "");
			string sCompareValues = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");

			sCurrency = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
			// The rate text is taken for the client's current period, not for the reported year.
			// An empty result leaves the rate segment out below.
			sCurrencyRate = dorrador.Sys.Main.Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency, 0);

			// Without a product text the generic title is used; with txtProductExt "X" the caption
			// reads "Umsätze für Artikel X nach Perioden" after translation.
			if (sProductExt.bIsNullOrEmpty())
				sCaption = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Artikelumsätze nach Perioden");
			else
			{
				sCaption = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Umsätze für Artikel");
				sCaption = $"{sCaption} {sProductExt} {dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "nach Perioden")}";
			}

			// Any compare value other than "0" starts a second caption line, but only "1" adds the
			// previous-year note. Other values leave that line empty before the currency part.
			if (sCompareValues != "0")
			{
				sCaption += "<BR>";

				if (sCompareValues == "1")
					sCaption += $" {dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Vorjahreswerten")}";
			}

			// The bracket opened here is closed by exactly one of the two branches at the end.
			sCaption = sCaption + " (" + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
			if (sCurrencyRate.bIsNotNullOrEmpty())
				sCaption = sCaption + " - " + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrencyRate;
			// With a product ID, its base unit is read from tdProducts and written before the
			// closing bracket. glCInt makes the ID numeric before it goes into the lookup clause.
			if (sProduct.bIsNullOrEmpty())
				sCaption += " )";
			else
				sCaption = sCaption + ", " + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Basismengeneinheit ") + " " + dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdProducts", "ProductID=" + sProduct.glCInt(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) + ")";

			return sCaption;
		}

		/// <summary>
		/// Gibt den Reportinfotext abhängig vom Aufrufer zurück
		/// </summary>
		public string gsGetRptInfoString(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			// Text is returned only when a group value is passed; otherwise the result is an empty
			// string.
			string sReturnText = string.Empty;
			string sRptGroupValue = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "");
			// RptGroupValue carries the period of the current group. It is quoted with gsStr2Sql
			// before its description is looked up in tdPeriods.
			if (!string.IsNullOrEmpty(sRptGroupValue))
				sReturnText = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Periode") + " " + dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "PeriodDesc", "tdPeriods", "Period=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sRptGroupValue), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			return sReturnText;
		}

		/// <summary>
		/// Gibt die Informationen für den Reportheader zurück 
		/// </summary>
		public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader goGetRptHeader(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			//Zurückzugebendes Objekt erstellen
			dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader oHeaderInfo = new dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader();

			// This uses the same rule as the footers: any compare mode other than "0" puts a ratio
			// column after each compare column.
			bool bShowPercent = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0") != "0";
			// nRevMngType stays 0 unless the user lacks SalesRevenue permission. It is passed as
			// the style of every revenue column, so those columns are marked private rather than
			// removed, and the header keeps as many columns as the body query returns.
			dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumStyles nRevMngType = 0;

			// Hide Report Column "Revenue" if no Permission
			if (!dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue",""))
				nRevMngType = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumStyles.txtReportPrivate;

			// The columns follow the body query's select order from ProductNumber on: number,
			// matchcode, variant, then quantity, turnover and revenue. In compare mode each of the
			// three is followed by its compare sum and optional ratio. A compare value other than
			// "0" or "1" adds no columns at all.
			switch (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0"))
			{
				// Plain layout: the description takes the "*" width, and every other column is 100
				// wide.
				case "0":
					oHeaderInfo.gAddItem("100", "Artikelnummer", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Left);
					oHeaderInfo.gAddItem("*", "Bezeichnung", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Left);
					oHeaderInfo.gAddItem("100", "Variante", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Left);
					oHeaderInfo.gAddItem("100", "Menge", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
					oHeaderInfo.gAddItem("100", "Umsatz", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
					oHeaderInfo.gAddItem("100", "Roherlös", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", (int)nRevMngType);
					break;

				// Comparison layout: most columns are 70 wide and each optional ratio column is
				// 60. The variant column stays at 100.
				case "1":
					oHeaderInfo.gAddItem("70", "Artikelnummer", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Left);
					oHeaderInfo.gAddItem("*", "Bezeichnung", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Left);
					oHeaderInfo.gAddItem("100", "Variante", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Left);
					oHeaderInfo.gAddItem("70", "Menge", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
					oHeaderInfo.gAddItem("70", "Vergl.Menge", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
					if (bShowPercent)
						oHeaderInfo.gAddItem("60", "%", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
					oHeaderInfo.gAddItem("70", "Umsatz", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
					oHeaderInfo.gAddItem("70", "Vergl.Umsatz", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
					if (bShowPercent)
						oHeaderInfo.gAddItem("60", "%", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
					// The compare revenue and its ratio get the same private style as the revenue
					// itself, so a user without permission sees none of the three.
					oHeaderInfo.gAddItem("70", "Roherlös", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", (int)nRevMngType);
					oHeaderInfo.gAddItem("70", "Vergl.Erlös", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", (int)nRevMngType);
					if (bShowPercent)
						oHeaderInfo.gAddItem("60", "%", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", (int)nRevMngType);
					break;
			}

			// Translation runs once, after all columns are added, so the German descriptions above
			// act as dictionary keys.
			oHeaderInfo.gbTranslateDescriptions(oClientInfo);

			return oHeaderInfo;
		}

		/// <summary>
		///  Gibt den Inhalt der gewählten Seite zurück
		/// </summary>
		public dorrador.Sys.Data.Recordset grsGetRptBody(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
		{
			// Fetches one page of detail rows with a single SQL statement. It then fills the ratio
			// columns row by row in C#, because mcCompare computes them rather than the database.
			dorrador.Sys.Data.Recordset rstData;
			// glGetRptPageCount reads the same page size, so the page numbers it reports match the
			// pages fetched here.
			int lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

			// get parameters
			string sCompareMode = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
			// The multiplier is either empty or " * rate". It is spliced after every Sum(...)
			// inside CONVERT(Money, ...), so turnover and revenue come out in the chosen currency.
			string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
			string sCompareValues = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
			// lCompYear is joined with "000", so for 2023 the query tests SalesPeriod against
			// 2023000. Rows of both years are grouped per period, product and variant. A
			// previous-year row gets rptGroupValue shifted by +1000 onto the matching
			// selected-year period (2022007 becomes 2023007). HAVING drops it when the same
			// product and variant has rows in period+1000, so each pair appears once per period,
			// even if it sold only last year. Quantity, Turnover and Revenue use the selected-year
			// clause, so such shifted rows get NULL current values.
			int lCompYear = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboYear", "").glCInt();

			// get data
			string sSql = "SELECT CASE WHEN v1.SalesPeriod<=" + lCompYear.ToString() + "000 THEN v1.SalesPeriod + 1000 ELSE v1.SalesPeriod END As rptGroupValue," +
				"p.ProductNumber,p.Matchcode,v1.VariantDesc,(SELECT Sum(v2.Quantity) " +
				"FROM vwStatSalesVariants v2 LEFT JOIN tdProducts p ON p.ProductID=v2.PosProductID WHERE v2.PosProductID=v1.PosProductID AND v2.MainVariantID=v1.MainVariantID AND (v2.SalesPeriod=v1.SalesPeriod) " +
				"AND " + msGetClause(oClientInfo, sParams, false, "v2.", false) + ") As Quantity," +
				"$QuantityCompare$(SELECT CONVERT(Money,Sum(v3.Turnover) " + sCurrencyMultiplier + ") " +
				"FROM vwStatSalesVariants v3 LEFT JOIN tdProducts p ON p.ProductID=v3.PosProductID WHERE v3.PosProductID=v1.PosProductID AND v3.MainVariantID=v1.MainVariantID AND (v3.SalesPeriod=v1.SalesPeriod) " +
				"AND " + msGetClause(oClientInfo, sParams, false, "v3.", false) + ") As Turnover," +
				"$TurnoverCompare$(SELECT CONVERT(Money,Sum(v4.Revenue) " + sCurrencyMultiplier + ") " +
				"FROM vwStatSalesVariants v4 LEFT JOIN tdProducts p ON p.ProductID=v4.PosProductID WHERE v4.PosProductID=v1.PosProductID AND v4.MainVariantID=v1.MainVariantID AND (v4.SalesPeriod=v1.SalesPeriod) " +
				"AND " + msGetClause(oClientInfo, sParams, false, "v4.", false) + ") As Revenue$RevenueCompare$ " +
				"FROM vwStatSalesVariants v1 LEFT JOIN tdProducts p ON p.ProductID=v1.PosProductID WHERE " + msGetClause(oClientInfo, sParams, true, "v1.", true) +
				" GROUP BY v1.SalesPeriod,v1.PosProductID,p.ProductNumber,p.Matchcode,v1.MainVariantID,v1.VariantDesc " +
				"HAVING CASE WHEN v1.SalesPeriod<=" + lCompYear.ToString() + "000 THEN " +
				"(SELECT Count(*) FROM vwStatSalesVariants v8 WHERE (v8.SalesPeriod=v1.SalesPeriod+1000) AND v8.PosProductID=v1.PosProductID " +
				"AND v8.MainVariantID=v1.MainVariantID AND " + msGetClause(oClientInfo, sParams, false, "v8.", false) + ") ELSE 0 END = 0 " +
				"ORDER BY rptGroupValue,p.ProductNumber,v1.VariantDesc";

			// Each $...Compare$ marker sits right after a current-value column. Replacing it
			// yields the order Quantity, SumQuantityCompare, optional QuantityCompare, Turnover,
			// and so on, matching the header.
			switch (sCompareValues)
			{
				case "0":
					sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$QuantityCompare$", string.Empty, true);
					sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$TurnoverCompare$", string.Empty, true);
					sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$RevenueCompare$", string.Empty, true);
					break;

				// Each compare subquery reads the previous-year period of the row's group
				// (rptGroupValue - 1000) with the previous-year clause.
				case "1":
					// For a selected-year row the compare period is SalesPeriod-1000; for a
					// shifted previous-year row it is SalesPeriod itself. This fragment ends with
					// a comma because the Turnover subquery follows it directly in the main select
					// list.
					string sSqlCompare = "(SELECT Sum(Quantity) FROM vwStatSalesVariants v5 " +
						"LEFT JOIN tdProducts p ON p.ProductID=v5.PosProductID WHERE v5.PosProductID=v1.PosProductID AND v5.MainVariantID=v1.MainVariantID " +
						" AND (v5.SalesPeriod=CASE WHEN v1.SalesPeriod<=" + lCompYear.ToString() + "000 THEN v1.SalesPeriod ELSE v1.SalesPeriod - 1000 END) AND " + msGetClause(oClientInfo, sParams, true, "v5.", false) + ") As SumQuantityCompare,$Compare$";
					string sSqlCompareT = "(SELECT CONVERT(Money,Sum(TurnOver) " + sCurrencyMultiplier + ") FROM vwStatSalesVariants v6 " +
						"LEFT JOIN tdProducts p ON p.ProductID=v6.PosProductID WHERE v6.PosProductID=v1.PosProductID AND v6.MainVariantID=v1.MainVariantID AND (v6.SalesPeriod=CASE WHEN v1.SalesPeriod<=" + lCompYear.ToString() + "000 THEN v1.SalesPeriod ELSE v1.SalesPeriod - 1000 END) AND " +
						msGetClause(oClientInfo, sParams, true, "v6.", false) + ") As SumTurnoverCompare,$Compare$";
					// The revenue fragment starts with a comma instead, since its marker stands
					// after "As Revenue" at the end of the select list.
					string sSqlCompareR = ",(SELECT CONVERT(Money,Sum(Revenue) " + sCurrencyMultiplier + ") FROM vwStatSalesVariants v7 " +
						"LEFT JOIN tdProducts p ON p.ProductID=v7.PosProductID WHERE v7.PosProductID=v1.PosProductID AND v7.MainVariantID=v1.MainVariantID AND (v7.SalesPeriod=CASE WHEN v1.SalesPeriod<=" + lCompYear.ToString() + "000 THEN v1.SalesPeriod ELSE v1.SalesPeriod - 1000 END) AND " +
						msGetClause(oClientInfo, sParams, true, "v7.", false) + ") As SumRevenueCompare$Compare$";

					// Mode "0" only drops the inner marker. Modes "1" and "2" add an empty string
					// column after each compare sum, a slot that the loop below overwrites with
					// the ratio.
					switch (sCompareMode)
					{
						case "0":
							sSqlCompareT = dorrador.Sys.Tools.StringFunctions.Replace(sSqlCompareT, "$Compare$", string.Empty, true);
							sSqlCompareR = dorrador.Sys.Tools.StringFunctions.Replace(sSqlCompareR, "$Compare$", string.Empty, true);
							sSqlCompare = dorrador.Sys.Tools.StringFunctions.Replace(sSqlCompare, "$Compare$", string.Empty, true);
							break;

						case "1":
						case "2":
							sSqlCompare = dorrador.Sys.Tools.StringFunctions.Replace(sSqlCompare, "$Compare$", "'' As QuantityCompare,", true);
							sSqlCompareT = dorrador.Sys.Tools.StringFunctions.Replace(sSqlCompareT, "$Compare$", "'' As TurnoverCompare,", true);
							sSqlCompareR = dorrador.Sys.Tools.StringFunctions.Replace(sSqlCompareR, "$Compare$", ",'' As RevenueCompare", true);
							break;
					}

					sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$QuantityCompare$", sSqlCompare, true);
					sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$TurnoverCompare$", sSqlCompareT, true);
					sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$RevenueCompare$", sSqlCompareR, true);
					break;
			}

			// The recordset holds page lPage of the ordered result: group value, then product
			// number, then variant text.
			rstData = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSql);
			while (!rstData.EOF)
			{
				// The ratio slot exists only when both comparison and a ratio mode are chosen. For
				// quantity 150 against 120 it holds 125 in mode "1" and 25 in mode "2", formatted
				// as "#,##0.00".
				if (rstData.Fields.get_bItemExists("QuantityCompare"))
				{
					rstData["QuantityCompare"].Value = dorrador.Sys.Tools.StringFunctions.Format(mcCompare(rstData["Quantity"].cValue, rstData["SumQuantityCompare"].cValue, sCompareMode), "#,##0.00"); ;
					rstData["TurnoverCompare"].Value = dorrador.Sys.Tools.StringFunctions.Format(mcCompare(rstData["Turnover"].cValue, rstData["SumTurnoverCompare"].cValue, sCompareMode), "#,##0.00"); ;
					rstData["RevenueCompare"].Value = dorrador.Sys.Tools.StringFunctions.Format(mcCompare(rstData["Revenue"].cValue, rstData["SumRevenueCompare"].cValue, sCompareMode), "#,##0.00"); ;
				}
				rstData.MoveNext();
			}

			// The loop leaves the cursor at EOF. Without rewinding, the caller would receive a
			// recordset positioned at its end.
			rstData.MoveFirst();
			return rstData;
		}

		/// <summary>
		/// Gibt die Informationen für den Reportfooter zurück 
		/// </summary>
		public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter goGetRptFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{

			// Builds the total line for the whole selected year, not just the current page, with
			// one aggregate query. When comparing, the previous-year totals are added as
			// uncorrelated subqueries.
			dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter oFooterInfo = new dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter();

			string sCompareMode = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
			string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
			string sCompareValues = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");

			// Only the selected-year clause is used here, so rows shown in the body solely for
			// previous-year sales add nothing to SumQuantity, SumTurnover or SumRevenue.
			string sSql = "SELECT Sum(v1.Quantity) As SumQuantity,CONVERT(Money,Sum(v1.Turnover) " + sCurrencyMultiplier + ") As SumTurnover,CONVERT(Money,Sum(v1.Revenue) " + sCurrencyMultiplier + ") As SumRevenue $Compare$ FROM vwStatSalesVariants v1 " + " LEFT JOIN tdProducts p ON p.ProductID=v1.PosProductID WHERE " + msGetClause(oClientInfo, sParams, false, "v1.", false);

			switch (sCompareValues)
			{
				case "0":
					sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$Compare$", string.Empty, true);
					break;

				case "1":
					// The three fragments are concatenated into $Compare$ in order. With mode "1"
					// the result is ",(...) As SumQuantityCompare,'' As QuantityCompare,(...) As
					// SumTurnoverCompare,'' As TurnoverCompare,(...) As SumRevenueCompare,'' As
					// RevenueCompare".
					string sSqlCompare = ",(SELECT Sum(Quantity) FROM vwStatSalesVariants v5  LEFT JOIN tdProducts p ON p.ProductID=v5.PosProductID WHERE " + msGetClause(oClientInfo, sParams, true, "v5.", false) + ") As SumQuantityCompare,$QuantityCompare$";

					string sSqlCompareT = "(SELECT CONVERT(Money,Sum(TurnOver) " + sCurrencyMultiplier + ") FROM vwStatSalesVariants v6 " +
						" LEFT JOIN tdProducts p ON p.ProductID=v6.PosProductID WHERE " + msGetClause(oClientInfo, sParams, true, "v6.", false) + ") As SumTurnoverCompare,$TurnoverCompare$";

					string sSqlCompareR = "(SELECT CONVERT(Money,Sum(Revenue) " + sCurrencyMultiplier + ") FROM vwStatSalesVariants v7 " +
						" LEFT JOIN tdProducts p ON p.ProductID=v7.PosProductID WHERE " + msGetClause(oClientInfo, sParams, true, "v7.", false) + ") As SumRevenueCompare$RevenueCompare$ ";

					switch (sCompareMode)
					{
						case "0":
							sSqlCompare = dorrador.Sys.Tools.StringFunctions.Replace(sSqlCompare, "$QuantityCompare$", string.Empty, true);
							sSqlCompareT = dorrador.Sys.Tools.StringFunctions.Replace(sSqlCompareT, "$TurnoverCompare$", string.Empty, true);
							sSqlCompareR = dorrador.Sys.Tools.StringFunctions.Replace(sSqlCompareR, "$RevenueCompare$", string.Empty, true);
							break;

						case "1":
						case "2":
							sSqlCompare = dorrador.Sys.Tools.StringFunctions.Replace(sSqlCompare, "$QuantityCompare$", "'' As QuantityCompare,", true);
							sSqlCompareT = dorrador.Sys.Tools.StringFunctions.Replace(sSqlCompareT, "$TurnoverCompare$", "'' As TurnoverCompare,", true);
							sSqlCompareR = dorrador.Sys.Tools.StringFunctions.Replace(sSqlCompareR, "$RevenueCompare$", ",'' As RevenueCompare", true);
							break;
					}
					sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$Compare$", sSqlCompare + sSqlCompareT + sSqlCompareR, true);
					break;
			}

			// An aggregate without GROUP BY returns exactly one row, so the fields below are read
			// without an EOF check.
			dorrador.Sys.Data.Recordset rstData = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);

			// Two empty cells and the "Gesamt" label fill the number, description and variant
			// columns, so each sum lines up under its numeric header column.
			oFooterInfo.gAddItem(string.Empty, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
			oFooterInfo.gAddItem(string.Empty, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
			oFooterInfo.gAddItem(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Gesamt"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
			oFooterInfo.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rstData["SumQuantity"].cValue, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
			// A compare value other than "0" adds the compare sum; a compare mode other than "0"
			// then adds the ratio, as in the header.
			if (sCompareValues != "0")
			{
				oFooterInfo.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rstData["SumQuantityCompare"].cValue, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
				// The ratio is taken from the totals, not averaged over row ratios. For example,
				// 1500 against 1200 gives 125 in mode "1". The empty QuantityCompare column from
				// the query is never read here.
				if (sCompareMode != "0")
					oFooterInfo.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(mcCompare(rstData["SumQuantity"].cValue, rstData["SumQuantityCompare"].cValue, sCompareMode), "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
			}
			oFooterInfo.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rstData["SumTurnover"].cValue, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
			if (sCompareValues != "0")
			{
				oFooterInfo.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rstData["SumTurnoverCompare"].cValue, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
				if (sCompareMode != "0")
					oFooterInfo.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(mcCompare(rstData["SumTurnover"].cValue, rstData["SumTurnoverCompare"].cValue, sCompareMode), "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
			}
			// Without SalesRevenue permission the revenue cells are left out entirely, while the
			// header keeps those columns with private style.
			if (dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue",""))
			{
				oFooterInfo.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rstData["SumRevenue"].cValue, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
				if (sCompareValues != "0")
				{
					oFooterInfo.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rstData["SumRevenueCompare"].cValue, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
					if (sCompareMode != "0")
						oFooterInfo.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(mcCompare(rstData["SumRevenue"].cValue, rstData["SumRevenueCompare"].cValue, sCompareMode), "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
				}
			}

			return oFooterInfo;
		}

		/// <summary>
		/// Gibt die Anzahl der Seiten des Reportes zurück
		/// </summary>
		public int glGetRptPageCount(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			// Counts the grouped rows of the body query, using the same FROM, WHERE, GROUP BY and
			// HAVING text. Any change to the body's filters or grouping must be repeated here, or
			// the page count will no longer match the pages.
			int lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			dorrador.Sys.Data.Recordset rstData = null;
			int lRetCount = 0;
			int lCompYear = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboYear", "").glCInt();

			string sSql = "SELECT 1 FROM vwStatSalesVariants v1 LEFT JOIN tdProducts p ON p.ProductID=v1.PosProductID WHERE " + msGetClause(oClientInfo, sParams, true, "v1.", true) +
				" GROUP BY v1.SalesPeriod,v1.PosProductID,p.ProductNumber,p.Matchcode,v1.MainVariantID,v1.VariantDesc " +
				"HAVING CASE WHEN v1.SalesPeriod<=" + lCompYear.ToString() + "000 THEN " +
				"(SELECT Count(*) FROM vwStatSalesVariants v8 WHERE (v8.SalesPeriod=v1.SalesPeriod+1000) AND v8.PosProductID=v1.PosProductID " +
				"AND v8.MainVariantID=v1.MainVariantID AND " + msGetClause(oClientInfo, sParams, false, "v8.", false) + ") ELSE 0 END = 0";


			rstData = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
			lRetCount = rstData.RecordCount;
			rstData.Close();

			// Ceiling division: 101 rows with page size 50 give 100/50+1 = 3 pages, 100 rows give
			// 99/50+1 = 2, and no rows give 0.
			if (lRetCount > 0)
				return (lRetCount - 1) / lPageSize + 1;
			else
				return 0;
		}

		/// <summary>
		/// Gibt die Summenzeile für die aktuelle Gruppe zurück
		/// </summary>
		public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter goGetRptGroupFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			// Sums one period group. vntGroupValue is a body row's rptGroupValue, which is always
			// a selected-year period. The compare subqueries read the period 1000 lower, so group
			// 2023007 is compared with 2022007.
			dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter oFooterInfo = new dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter();

			string sCompareMode = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
			string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
			string sCompareValues = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
			// The group value is made an integer because it is both written into the SQL text and
			// used in the -1000 arithmetic.
			int lGroupValue = vntGroupValue.glCInt();

			// The selected-year clause plus the exact period keeps these sums equal to the body
			// rows of the group. Shifted previous-year-only rows add only to the compare sums.
			string sSql = "SELECT Sum(v1.Quantity) As SumQuantity,CONVERT(Money,Sum(v1.Turnover) " + sCurrencyMultiplier + ") As SumTurnover,CONVERT(Money,Sum(v1.Revenue) " + sCurrencyMultiplier + ") As SumRevenue $Compare$ " +
				"FROM vwStatSalesVariants v1 LEFT JOIN tdProducts p ON p.ProductID=v1.PosProductID WHERE " + msGetClause(oClientInfo, sParams, false, "v1.", false) +
				" AND v1.SalesPeriod=" + lGroupValue.ToString();

			switch (sCompareValues)
			{
				case "0":
					sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$Compare$", string.Empty, true);
					break;

				case "1":
					// The compare fragments use the same comma placement and marker replacement as
					// in goGetRptFooter, giving the same column names.
					string sSqlCompare = ",(SELECT Sum(Quantity) FROM vwStatSalesVariants v5  LEFT JOIN tdProducts p ON p.ProductID=v5.PosProductID " +
						"WHERE v5.SalesPeriod=" + (lGroupValue - 1000).ToString() + " AND " + msGetClause(oClientInfo, sParams, true, "v5.", false) + ") As SumQuantityCompare,$QuantityCompare$";
					string sSqlCompareT = "(SELECT CONVERT(Money,Sum(TurnOver) " + sCurrencyMultiplier + ") FROM vwStatSalesVariants v6 " +
						" LEFT JOIN tdProducts p ON p.ProductID=v6.PosProductID WHERE v6.SalesPeriod=" + (lGroupValue - 1000).ToString() + " AND " + msGetClause(oClientInfo, sParams, true, "v6.", false) + ") As SumTurnoverCompare,$TurnoverCompare$";
					string sSqlCompareR = "(SELECT CONVERT(Money,Sum(Revenue) " + sCurrencyMultiplier + ") FROM vwStatSalesVariants v7 " +
						" LEFT JOIN tdProducts p ON p.ProductID=v7.PosProductID WHERE v7.SalesPeriod=" + (lGroupValue - 1000).ToString() + " AND " + msGetClause(oClientInfo, sParams, true, "v7.", false) + ") As SumRevenueCompare$RevenueCompare$ ";

					switch (sCompareMode)
					{
						case "0":
							sSqlCompare = dorrador.Sys.Tools.StringFunctions.Replace(sSqlCompare, "$QuantityCompare$", string.Empty, true);
							sSqlCompareT = dorrador.Sys.Tools.StringFunctions.Replace(sSqlCompareT, "$TurnoverCompare$", string.Empty, true);
							sSqlCompareR = dorrador.Sys.Tools.StringFunctions.Replace(sSqlCompareR, "$RevenueCompare$", string.Empty, true);
							break;

						case "1":
						case "2":
							sSqlCompare = dorrador.Sys.Tools.StringFunctions.Replace(sSqlCompare, "$QuantityCompare$", "'' As QuantityCompare,", true);
							sSqlCompareT = dorrador.Sys.Tools.StringFunctions.Replace(sSqlCompareT, "$TurnoverCompare$", "'' As TurnoverCompare,", true);
							sSqlCompareR = dorrador.Sys.Tools.StringFunctions.Replace(sSqlCompareR, "$RevenueCompare$", ",'' As RevenueCompare", true);
							break;
					}
					sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$Compare$", sSqlCompare + sSqlCompareT + sSqlCompareR, true);
					break;
			}

			dorrador.Sys.Data.Recordset rstData = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);

			// The layout matches the grand-total footer except for the "Summe" label, so both
			// footers must change together with the header.
			oFooterInfo.gAddItem(string.Empty, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
			oFooterInfo.gAddItem(string.Empty, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
			oFooterInfo.gAddItem(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Summe"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
			oFooterInfo.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rstData["SumQuantity"].cValue, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
			if (sCompareValues != "0")
			{
				oFooterInfo.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rstData["SumQuantityCompare"].cValue, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
				if (sCompareMode != "0")
					oFooterInfo.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(mcCompare(rstData["SumQuantity"].cValue, rstData["SumQuantityCompare"].cValue, sCompareMode), "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
			}
			oFooterInfo.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rstData["SumTurnover"].cValue, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
			if (sCompareValues != "0")
			{
				oFooterInfo.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rstData["SumTurnoverCompare"].cValue, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
				if (sCompareMode != "0")
					oFooterInfo.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(mcCompare(rstData["SumTurnover"].cValue, rstData["SumTurnoverCompare"].cValue, sCompareMode), "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
			}

			// Hide Report Column "Revenue" if no Permissions
			if (dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue","")) 
			{
				// As in the grand-total footer, revenue cells appear only with SalesRevenue
				// permission, each followed by its optional compare and ratio cells.
				oFooterInfo.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rstData["SumRevenue"].cValue, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
				if (sCompareValues != "0")
				{
					oFooterInfo.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rstData["SumRevenueCompare"].cValue, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
					if (sCompareMode != "0")
						oFooterInfo.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(mcCompare(rstData["SumRevenue"].cValue, rstData["SumRevenueCompare"].cValue, sCompareMode), "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right);
				}
			}
			return oFooterInfo;
		}

	}
}
