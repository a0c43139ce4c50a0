/*
 * Produces a purchase turnover report for one year, broken down by period, for a report host that
 * calls it through IRptInterface. It can be limited to one supplier and compared with prior-year
 * or budget figures. Caption, header, body, footer and page count are each rebuilt from the same
 * XML parameter string, so they must read the same keys for the columns to line up. The body runs
 * one query over tdPeriods with correlated sums from the statistics or budget tables, while the
 * footer totals the whole year. Amounts are converted into the selected currency by a multiplier
 * spliced into the SQL.
 */
using System;
using dorrador.Sys;
using static dorrador.Sys.Data.Extensions;

using dorrador.BusinessTasks.Reporting.wfIRptInterface;

namespace dorrador.BusinessTasks.Reporting.PurchaseStat
{


	/// <summary>
	/// Exposed to COM under the ProgId in the attribute; it keeps no fields, so every call rebuilds
	/// its queries from sParams.
	/// </summary>
	[System.Runtime.InteropServices.ProgId("TurnoverSuppPer_NET.TurnoverSuppPer")]
	public class TurnoverSuppPer : IRptInterface
	{


		/// <summary>
		/// Builds the report title from the supplier text, the comparison choice and the currency.
		/// With no supplier text the generic period title is used; otherwise the supplier text sits
		/// between the two translated halves.
		/// </summary>
		public string gsGetRptCaption(Sys.Data.ClientInfo oClientInfo, string sParams)
		{

			string sCaption;
			string sTemp = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtSupplierExt", "");
			string sCompareMode = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
			if (sTemp.bIsNullOrEmpty())
			{
				sCaption = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Lieferantenumsätze nach Perioden");
			}
			else
			{
				sCaption = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Umsätze für Lieferanten");
				sCaption = sCaption + " " + sTemp + " " + Sys.Main.Dictionary.gsTranslate(oClientInfo, "nach Perioden");
			}
			// cboCompareValues "1" means a prior-year comparison and any other non-zero value
			// means plan figures; the note goes on a new line through the HTML break.
			if (sCompareMode != "0")
			{
				sCaption += "<BR>";
				if (sCompareMode == "1")
					sCaption = sCaption + " " + Sys.Main.Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Vorjahreswerten");
				else
					sCaption = sCaption + " " + Sys.Main.Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Planwerten");
			}
			// The rate info is taken for the client's current period, not the report year; it is
			// appended only when non-empty, and the closing bracket is added in either case.
			string sCurrency = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
			string sRateInfo = Sys.Main.Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency, 0);
			sCaption = sCaption + " (" + Sys.Main.Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
			if (sRateInfo.bIsNotNullOrEmpty())
			{
				sCaption = sCaption + " - " + Sys.Main.Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sRateInfo;
			}
			sCaption += " )";
			return sCaption;
		}


		/// <summary>
		/// Returns an empty string for every info string kind.
		/// </summary>
		public string gsGetRptInfoString(Sys.Data.ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			return "";
		}


		/// <summary>
		/// Defines the visible columns; their order must match the body's SELECT list and the
		/// footer's item order.
		/// </summary>
		public Reporting.wfIRptInterface.clsRptHeader goGetRptHeader(Sys.Data.ClientInfo oClientInfo, string sParams)
		{

			bool bPercentColumn = false;
			Reporting.wfIRptInterface.clsRptHeader oRptHeader = default(Reporting.wfIRptInterface.clsRptHeader);
			// The percentage columns depend on cboCompareMode, while the comparison columns depend
			// on cboCompareValues; grsGetRptBody adds CompQuantity and CompTurnover under the same
			// two conditions.
			if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0") != "0")
				bPercentColumn = true;
			oRptHeader = new Reporting.wfIRptInterface.clsRptHeader();
			// "0" gives four wide columns; "1" and "2" narrow them to make room for the comparison
			// and optional percentage columns. Any other value adds no columns at all.
			switch (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0"))
			{
				case "0":
					oRptHeader.gAddItem("100", "Periode", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
					oRptHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
					// Quantity columns take their style from mnQuantityStyle, which depends on the
					// SingleQuantities property.
					oRptHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", mnQuantityStyle(oClientInfo));
					oRptHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", 0);
					break;
				case "1":
					oRptHeader.gAddItem("70", "Periode", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
					oRptHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
					oRptHeader.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", mnQuantityStyle(oClientInfo));
					oRptHeader.gAddItem("70", "Vergl.Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", mnQuantityStyle(oClientInfo));
					if (bPercentColumn)
						oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", mnQuantityStyle(oClientInfo));
					oRptHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", 0);
					oRptHeader.gAddItem("70", "Vergl.Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", 0);
					if (bPercentColumn)
						oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", 0);
					break;
				case "2":
					oRptHeader.gAddItem("70", "Periode", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
					oRptHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
					oRptHeader.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", mnQuantityStyle(oClientInfo));
					oRptHeader.gAddItem("70", "Planmenge", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", mnQuantityStyle(oClientInfo));
					if (bPercentColumn)
						oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", mnQuantityStyle(oClientInfo));
					oRptHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", 0);
					oRptHeader.gAddItem("70", "Planumsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", 0);
					if (bPercentColumn)
						oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", 0);
					break;
			}
			oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");
			return oRptHeader;
		}


		/// <summary>
		/// Returns one page of rows, one per period of the chosen year, with sums from correlated
		/// subqueries against the statistics or budget tables.
		/// </summary>
		public Sys.Data.Recordset grsGetRptBody(Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
		{


			Sys.Data.Recordset rsResult = default(Sys.Data.Recordset);
			Sys.Data.Recordset rsSumData = default(Sys.Data.Recordset);
			string sSQL = "";
			int lPageSize = 0;
			string sSumCompareValues = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
			string sCompareMode = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
			lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			string sCurrMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
			// For "1" the comparison subqueries use nMode 1, which is the statistics table shifted
			// by one year; for "2" they use nMode 2, which is the budget table. Any other value
			// leaves sSQL empty.
			switch (sSumCompareValues)
			{
				case "0":
					sSQL = "SELECT Period,PeriodDesc," + " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", 0) + ") ) AS SumQuantity," + " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", 0) + ") " + sCurrMultiplier + ") AS SumTurnover FROM tdPeriods" + " WHERE " + msGetPeriodClause(oClientInfo, sParams, false, false) + " ORDER BY Period";
					break;
				case "1":
				case "2":
					sSQL = "SELECT Period,PeriodDesc," + " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", 0) + ") ) AS SumQuantity," + " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", Convert.ToInt16(sSumCompareValues)) + ") ) AS SumQuantityBudget,";
					// CompQuantity and CompTurnover are selected as zero placeholders so the
					// fields exist; they are overwritten row by row below.
					if (sCompareMode != "0")
						sSQL += " CONVERT(Money,0.0) AS CompQuantity,";
					sSQL = sSQL + " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", 0) + ") " + sCurrMultiplier + ") AS SumTurnover," + " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", Convert.ToInt16(sSumCompareValues)) + ") " + sCurrMultiplier + ") AS SumTurnoverBudget";
					if (sCompareMode != "0")
						sSQL += ", CONVERT(Money,0.0) AS CompTurnover";
					sSQL = sSQL + " FROM tdPeriods WHERE " + msGetPeriodClause(oClientInfo, sParams, false, false) + " ORDER BY Period";
					break;
			}
			rsResult = Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);
			// Percentages are computed in C# with mcCompare rather than in SQL, so a zero
			// comparison value yields 0 through its catch.
			if (sSumCompareValues != "0" && sCompareMode != "0")
			{
				// For lPage -1 the fields are written into a copy made by grsCopyRecordset, and
				// that copy is what gets returned.
				if (lPage == -1)
				{
					rsSumData = Sys.Data.DataTools.grsCopyRecordset(rsResult);
					rsResult = null;
					rsResult = rsSumData;
				}
				while (!rsResult.EOF)
				{
					rsResult.get_Fields("CompQuantity").Value = mcCompare(rsResult.get_Fields("SumQuantity").cValue, rsResult.get_Fields("SumQuantityBudget").cValue, sCompareMode);
					rsResult.get_Fields("CompTurnover").Value = mcCompare(rsResult.get_Fields("SumTurnover").cValue, rsResult.get_Fields("SumTurnoverBudget").cValue, sCompareMode);
					rsResult.MoveNext();
				}
				// Rewinds so the caller starts reading at the first row.
				rsResult.MoveFirst();
			}
			return rsResult;
		}


		/// <summary>
		/// Builds the totals row for the whole year, independent of paging. The items follow the
		/// header: a blank under Periode, the translated label under Bezeichnung, then quantity,
		/// turnover, and their comparison and percentage values.
		/// </summary>
		public Reporting.wfIRptInterface.clsRptFooter goGetRptFooter(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			Reporting.wfIRptInterface.clsRptFooter oRptFooter = default(Reporting.wfIRptInterface.clsRptFooter);
			Sys.Data.Recordset rsSumData = default(Sys.Data.Recordset);
			Sys.Data.Recordset rsComparison = null;

			string sSumCompareValues = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
			string sCompareMode = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
			string sSQL;
			string sCurrMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
			// Totals apply PurchasePeriod bounds directly to tdStatPurchaseSuppliers, with the
			// same supplier and division filters as the body subqueries.
			sSQL = "SELECT CONVERT(Money,SUM(Quantity) ) AS SumQuantity," + " CONVERT(Money,SUM(Turnover) " + sCurrMultiplier + ") AS SumTurnover" + " FROM tdStatPurchaseSuppliers AS tdSub" + " WHERE " + msGetPeriodClause(oClientInfo, sParams, true, false) + msGetClauseSub(oClientInfo, sParams);
			rsSumData = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
			if (sSumCompareValues != "0")
			{
				// Prior-year totals move the year bounds back by one; budget totals read the
				// Budget columns of tdBudgetPurchaseSuppliers for the same year. rsComparison
				// stays null when cboCompareValues is "0", and every later use is guarded by that
				// same check.
				if (sSumCompareValues == "1")
					sSQL = "SELECT CONVERT(Money,SUM(Quantity) ) AS SumQuantity," + " CONVERT(Money,SUM(Turnover) " + sCurrMultiplier + ") AS SumTurnover" + " FROM tdStatPurchaseSuppliers AS tdSub" + " WHERE " + msGetPeriodClause(oClientInfo, sParams, true, true) + msGetClauseSub(oClientInfo, sParams);
				else
					sSQL = "SELECT CONVERT(Money,SUM(QuantityBudget) ) AS SumQuantity," + " CONVERT(Money,SUM(TurnoverBudget) " + sCurrMultiplier + ") AS SumTurnover" + " FROM tdBudgetPurchaseSuppliers AS tdSub" + " WHERE " + msGetPeriodClause(oClientInfo, sParams, true, false) + msGetClauseSub(oClientInfo, sParams);
				rsComparison = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
			}
			oRptFooter = new Reporting.wfIRptInterface.clsRptFooter();
			oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
			oRptFooter.gAddItem(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
			// Quantity cells are emitted only when the SingleQuantities property is non-zero.
			if (mbQuantity(oClientInfo))
			{
				oRptFooter.gAddItem(Sys.Tools.StringFunctions.Format(rsSumData.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
				if (sSumCompareValues != "0")
				{
					oRptFooter.gAddItem(Sys.Tools.StringFunctions.Format(rsComparison.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
					if (sCompareMode != "0")
						oRptFooter.gAddItem(Sys.Tools.StringFunctions.Format(mcCompare(rsSumData.get_Fields("SumQuantity").cValue, rsComparison.get_Fields("SumQuantity").cValue, sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
				}
			}
			oRptFooter.gAddItem(Sys.Tools.StringFunctions.Format(rsSumData.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
			if (sSumCompareValues != "0")
			{
				oRptFooter.gAddItem(Sys.Tools.StringFunctions.Format(rsComparison.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
				if (sCompareMode != "0")
					oRptFooter.gAddItem(Sys.Tools.StringFunctions.Format(mcCompare(rsSumData.get_Fields("SumTurnover").cValue, rsComparison.get_Fields("SumTurnover").cValue, sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
			}
			return oRptFooter;
		}


		/// <summary>
		/// Counts the periods of the chosen year and rounds up to whole pages. For example, 25
		/// periods with a page size of 10 give (25 - 1) / 10 + 1 = 3, and no periods give 0.
		/// </summary>
		public int glGetRptPageCount(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{

			int lPageSize;
			int lRecordCount;
			lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			lRecordCount = Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tdPeriods", msGetPeriodClause(oClientInfo, sParams, false, false));
			if (lRecordCount > 0)
				return (lRecordCount - 1) / lPageSize + 1;
			else
				return 0;
		}


		public Reporting.wfIRptInterface.clsRptFooter goGetRptGroupFooter(Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}


		/// <summary>
		/// Returns a range condition on Period, or on PurchasePeriod when bPurchasePeriods is set,
		/// covering one year by appending three zeros to the year. For cboYear 2023 it yields
		/// Period&gt;=2023000 AND Period&lt;2024000; bPrevYear first lowers the year to 2022.
		/// </summary>
		private string msGetPeriodClause(Sys.Data.ClientInfo oClientInfo, string sParams, bool bPurchasePeriods, bool bPrevYear)
		{

			int lYear = 0;
			lYear = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboYear", ""));
			if (bPrevYear)
				lYear -= 1;
			if (bPurchasePeriods)
				return " PurchasePeriod>=" + lYear.ToString() + "000 AND PurchasePeriod<" + (lYear + 1).ToString() + "000";
			else
				return " Period>=" + lYear.ToString() + "000 AND Period<" + (lYear + 1).ToString() + "000";
		}


		/// <summary>
		/// Builds a scalar subquery summing sField, correlated to the outer tdPeriods row. nMode 2
		/// switches to the Budget field of tdBudgetPurchaseSuppliers. nMode 1 matches
		/// PurchasePeriod+1000, so outer period 2024005 picks up PurchasePeriod 2023005, one year
		/// earlier in the ranges of msGetPeriodClause.
		/// </summary>
		private string msGetQuerySub(Sys.Data.ClientInfo oClientInfo, string sParams, string sField, short nMode)
		{

			string sSQL;
			string sTable;
			if (nMode == 2)
			{
				sField += "Budget";
				sTable = "tdBudgetPurchaseSuppliers";
			}
			else
				sTable = "tdStatPurchaseSuppliers";
			sSQL = " SELECT SUM(" + sField + ")" + " FROM " + sTable + " AS tdSub";
			if (nMode == 1)
				sSQL += " WHERE tdPeriods.Period = tdSub.PurchasePeriod+1000 ";
			else
				sSQL += " WHERE tdPeriods.Period = tdSub.PurchasePeriod ";
			sSQL += msGetClauseSub(oClientInfo, sParams);
			return sSQL;
		}


		/// <summary>
		/// Returns extra conditions that each start with " AND", so the result must follow an
		/// existing WHERE condition. A supplier id of 0 adds no supplier filter, and the division
		/// filter applies unless chkAllDivisions has a value.
		/// </summary>
		private string msGetClauseSub(Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			int lSupplierID = 0;
			string sClause = "";
			lSupplierID = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtSupplier", Convert.ToString(0)));
			if (lSupplierID != 0)
				sClause = " AND tdSub.SupplierID = " + lSupplierID.ToString();
			if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
				sClause = sClause + " AND tdSub.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr;
			return sClause;
		}


		/// <summary>
		/// Returns an SQL fragment that converts a summed amount into the selected currency. It is
		/// empty when the selected currency equals the internal one for the current period;
		/// otherwise it is " * " followed by the multiplier as text from Str, placed after the sum
		/// inside CONVERT.
		/// </summary>
		private string msGetCurrencyMultiplier(Sys.Data.ClientInfo oClientInfo, string sParams)
		{

			string sCurrSelected = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
			string sCurrInternal;
			int lPeriod;

			lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
			sCurrInternal = Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);
			if (sCurrSelected == sCurrInternal)
			{
				return "";
			}
			else
			{
				return " * " + Sys.Tools.DataTypeFunctions.Str(Sys.Main.Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, sCurrInternal, 0, sCurrSelected, 0));
			}
		}


		/// <summary>
		/// Mode "1" returns cData as a percentage of cDataComp, so 150 against 200 gives 75. Mode
		/// "2" returns the deviation, so 150 against 200 gives -25. Any other mode, or a zero
		/// cDataComp whose division throws, falls through to 0.
		/// </summary>
		private decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode)
		{
			try
			{
				switch (sCompareMode)
				{
					case "1":
						return cData * 100 / cDataComp;
					case "2":
						return (cData - cDataComp) * 100 / cDataComp;
					default:
						break;
				}
			}
			catch
			{
			}
			return 0;
		}


		/// <summary>
		/// True when SingleQuantities in tdGeneralProperties is non-zero; mnQuantityStyle reads the
		/// same property with the opposite test.
		/// </summary>
		private bool mbQuantity(Sys.Data.ClientInfo oClientInfo)
		{
			if (Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'", 0) != 0)
				return true;
			else
				return false;
		}


		/// <summary>
		/// Style for quantity columns: 8 when SingleQuantities is 0, otherwise 0.
		/// </summary>
		private int mnQuantityStyle(Sys.Data.ClientInfo oClientInfo)
		{
			if (Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'", 0) == 0)
				return 8;
			else
				return 0;
		}
	}
}
