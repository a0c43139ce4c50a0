/*
 * Builds a purchase turnover report for one selected year, broken down by period and optionally
 * limited to a product group, and supplies it to the reporting framework through the IRptInterface
 * methods. Every method reads its settings from the same XML parameter string: year, product
 * group, currency, compare values and compare mode. The body selects the year's rows from
 * tdPeriods and fills each one with correlated sums from the purchase statistics or budget table,
 * then works out the comparison percentages in code. The footer sums the same filters over the
 * whole year. The header, body and footer each build their columns from cboCompareValues and
 * cboCompareMode in the same order.
 */
using System;
using System.Collections.Generic;
//
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;
using static dorrador.Sys.Data.Extensions;
using static dorrador.Sys.Tools.DataTypeFunctions;
using static dorrador.Sys.Tools.StringFunctions;
using static dorrador.Sys.Data.DataMethods;
using static dorrador.Sys.Data.DataTools;
using static dorrador.Sys.Xml.XmlFunctions;
using static dorrador.Sys.Main.Settings;
using static dorrador.Sys.Main.Dictionary;
using static dorrador.Sys.Main.PublicEnums;
using static dorrador.Sys.Data.PublicEnums;
//
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

/*
	Umsatzstatistik nach Artikelgruppen und Perioden (Einkauf)
*/

namespace dorrador.BusinessTasks.Reporting.PurchaseStat
{

	/// <summary>
	/// Holds no fields, so each call derives everything from oClientInfo and sParams and the
	/// methods can be called in any order.
	/// </summary>
	public class TurnoverProGrPer : IRptInterface
	{

		/// <summary>
		/// The first line depends on whether a product group is chosen. A compare line follows a
		/// &lt;BR&gt; only when cboCompareValues is not "0": "1" means previous year and any other
		/// value means plan. The currency and its rate info close the caption.
		/// </summary>
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams) {

			// Rueckgabe der Caption fuer Listendruck etc.

			string functionReturnValue = null;
			string sProductGroup;
			string sCompareMode;
			string sCurrency;
			string sCurrUnitPM;

			sCompareMode = gsGetXMLText(sParams, "cboCompareValues", "0");

			sProductGroup = gsGetXMLText(sParams, "cboProductGroup", "");
			if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sProductGroup)) {
				functionReturnValue = Replace(gsTranslate(oClientInfo, "Umsätze Artikelgruppe $1 nach Perioden im Einkauf"), "$1", sProductGroup, true);
			} else {
				functionReturnValue = gsTranslate(oClientInfo, "Umsätze aller Artikelgruppen nach Perioden im Einkauf");
			}

			if (sCompareMode != "0") {
				functionReturnValue = functionReturnValue + "<BR>";
				if (sCompareMode == "1") {
					functionReturnValue = functionReturnValue + " " + gsTranslate(oClientInfo, "im Vergleich zu Vorjahreswerten");
				} else {
					functionReturnValue = functionReturnValue + " " + gsTranslate(oClientInfo, "im Vergleich zu Planwerten");
				}
			}

			sCurrency = gsGetXMLText(sParams, "cboCurrency", "");
			// The rate info is taken for the client's current period, not for the report year.
			sCurrUnitPM = dorrador.Sys.Main.Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency);
			functionReturnValue = functionReturnValue + " (" + gsTranslate(oClientInfo, "in") + " " + sCurrency;
			if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sCurrUnitPM)) {
				functionReturnValue = functionReturnValue + " - " + gsTranslate(oClientInfo, "Kurs") + ": " + sCurrUnitPM;
			}
			functionReturnValue = functionReturnValue + " )";
			return functionReturnValue;

		}

		/// <summary>
		/// Returns an empty string for every nInfoString.
		/// </summary>
		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString) {

			// Rueckgabe von Werten fuer bedingte Texte etc.

			string functionReturnValue = null;

			functionReturnValue = "";

			return functionReturnValue;

		}

		/// <summary>
		/// The percent columns follow cboCompareMode, while the column set follows
		/// cboCompareValues. With compare values "0" no comparison or percent column appears, even
		/// if a compare mode is set, and an unknown compare value leaves the header without
		/// columns.
		/// </summary>
		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams) {

			clsRptHeader oRptHeader;
			bool boCompare;

			boCompare = (gsGetXMLText(sParams, "cboCompareMode", "0") != "0");

			oRptHeader = new clsRptHeader();
			switch (gsGetXMLText(sParams, "cboCompareValues", "0")) {
				case "0":
					oRptHeader.gAddItem("100", "Periode", 0, "", 0);
					oRptHeader.gAddItem("*", "Bezeichnung", 0, "", 0);
					// Quantity columns get their style from mnQuantityStyle, which depends on the
					// SingleQuantities setting.
					oRptHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
					oRptHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 0);
					break;
				case "1":
					oRptHeader.gAddItem("70", "Periode", 0, "", 0);
					oRptHeader.gAddItem("*", "Bezeichnung", 0, "", 0);
					oRptHeader.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
					oRptHeader.gAddItem("70", "Vergl.Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
					if (boCompare) {
						oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
					}
					oRptHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 0);
					oRptHeader.gAddItem("70", "Vergl.Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 0);
					if (boCompare) {
						oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 0);
					}
					break;
				case "2":
					oRptHeader.gAddItem("70", "Periode", 0, "", 0);
					oRptHeader.gAddItem("*", "Bezeichnung", 0, "", 0);
					oRptHeader.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
					oRptHeader.gAddItem("70", "Planmenge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
					if (boCompare) {
						oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
					}
					oRptHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 0);
					oRptHeader.gAddItem("70", "Planumsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 0);
					if (boCompare) {
						oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 0);
					}
					break;
			}
			oRptHeader.gbTranslateDescriptions(oClientInfo);

			return oRptHeader;

		}

		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage) {

			Recordset rsData;
			Recordset rsDataComp;
			string sSql = "";
			int lPageSize;
			string sCompareValues;
			string sCompareMode;
			string sCurrMultiplier;

			sCompareValues = gsGetXMLText(sParams, "cboCompareValues", "0");
			sCompareMode = gsGetXMLText(sParams, "cboCompareMode", "0");
			lPageSize = glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			sCurrMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

			// Each sum is a correlated subquery per tdPeriods row (see msGetQuerySub), so a period
			// without purchases still appears, with a null sum. The currency multiplier is applied
			// to the turnover sums only.
			switch (sCompareValues) {
				case "0":
					sSql = " SELECT Period,PeriodDesc, " + " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity") + ") ) AS SumQuantity, " + " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover") + ") " + sCurrMultiplier + ") AS SumTurnover " + " FROM tdPeriods WHERE " + msGetPeriodClause(oClientInfo, sParams) + " ORDER BY Period";
					break;
				case "1":
				case "2":
					// The numeric compare value picks the msGetQuerySub mode: "1" sums the
					// previous year and "2" sums the budget. CompQuantity and CompTurnover are
					// selected as 0.0 placeholders only when a compare mode is set, so the loop
					// below has fields to overwrite.
					sSql = " SELECT Period,PeriodDesc, " + " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity") + ") ) AS SumQuantity, " + " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", Convert.ToInt16(sCompareValues)) + ") ) AS SumQuantityBudget," + (sCompareMode == "0" ? "" : " CONVERT(Money,0.0) AS CompQuantity,") + " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover") + ") " + sCurrMultiplier + ") AS SumTurnover, " + " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", Convert.ToInt16(sCompareValues)) + ") " + sCurrMultiplier + ") AS SumTurnoverBudget" + (sCompareMode == "0" ? "" : ", CONVERT(Money,0.0) AS CompTurnover") + " FROM tdPeriods WHERE " + msGetPeriodClause(oClientInfo, sParams) + " ORDER BY Period";
					break;
			}
			rsData = grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSql);

			// When lPage is -1, the rows are first copied with grsCopyRecordset, and the copy is
			// filled and returned instead. MoveFirst rewinds the result so the caller reads it
			// from the first row.
			if (sCompareValues != "0" && sCompareMode != "0") {
				if (lPage == -1) {
					rsDataComp = grsCopyRecordset(rsData);
					rsData = null;
					rsData = rsDataComp;
				}
				while (!rsData.EOF) {
					rsData.get_Fields("CompQuantity").Value = mcCompare(rsData.get_Fields("SumQuantity").cValue, rsData.get_Fields("SumQuantityBudget").cValue, sCompareMode);
					rsData.get_Fields("CompTurnover").Value = mcCompare(rsData.get_Fields("SumTurnover").cValue, rsData.get_Fields("SumTurnoverBudget").cValue, sCompareMode);
					rsData.MoveNext();
				}
				rsData.MoveFirst();
			}

			return rsData;

		}

		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam) {

			clsRptFooter oRptFooter;
			Recordset rsGrandTotals;
			Recordset rsGrandTotalsComp = null;
			string sSql;
			string sCompareValues;
			string sCompareMode;
			string sCurrMultiplier;

			sCompareValues = gsGetXMLText(sParams, "cboCompareValues", "0");
			sCompareMode = gsGetXMLText(sParams, "cboCompareMode", "0");
			sCurrMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

			// Sums the statistics table directly over the year's PurchasePeriod range rather than
			// per period, with the same product group, division and currency filters as the body.
			sSql = " SELECT CONVERT(Money,SUM(Quantity) ) AS SumQuantity, " + " CONVERT(Money,SUM(Turnover) " + sCurrMultiplier + ") AS SumTurnover" + " FROM tdStatPurchaseProductGroups AS tdSub " + " WHERE " + msGetPeriodClause(oClientInfo, sParams, true) + msGetClauseSub(oClientInfo, sParams);
			rsGrandTotals = grsGetDBRecordsetDirect(oClientInfo, sSql);

			// Compare value "1" sums the previous year of the statistics table. Any other non-zero
			// value sums the budget table for the report year.
			if (sCompareValues != "0") {
				if (sCompareValues == "1") {
					sSql = " SELECT CONVERT(Money,SUM(Quantity) ) AS SumQuantity, " + " CONVERT(Money,SUM(Turnover) " + sCurrMultiplier + ") AS SumTurnover" + " FROM tdStatPurchaseProductGroups AS tdSub " + " WHERE " + msGetPeriodClause(oClientInfo, sParams, true, true) + msGetClauseSub(oClientInfo, sParams);
				} else {
					sSql = " SELECT CONVERT(Money,SUM(QuantityBudget) ) AS SumQuantity, " + " CONVERT(Money,SUM(TurnoverBudget) " + sCurrMultiplier + ") AS SumTurnover" + " FROM tdBudgetPurchaseProductGroups AS tdSub " + " WHERE " + msGetPeriodClause(oClientInfo, sParams, true) + msGetClauseSub(oClientInfo, sParams);
				}
				rsGrandTotalsComp = grsGetDBRecordsetDirect(oClientInfo, sSql);
			}

			oRptFooter = new clsRptFooter();
			// The first two items fill the Periode and Bezeichnung columns, so the totals line up
			// under the value columns.
			oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			oRptFooter.gAddItem(gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			// Quantity totals and their comparison are added only when SingleQuantities is
			// non-zero.
			if (mbQuantity(oClientInfo)) {
				oRptFooter.gAddItem(Format(rsGrandTotals.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
				if (sCompareValues != "0") {
					oRptFooter.gAddItem(Format(rsGrandTotalsComp.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
					if (sCompareMode != "0") {
						oRptFooter.gAddItem(Format(mcCompare(rsGrandTotals.get_Fields("SumQuantity").cValue, rsGrandTotalsComp.get_Fields("SumQuantity").cValue, sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
					}
				}
			}
			// The turnover total and its comparison are always added, reusing the compare mode
			// rules of the quantity block.
			oRptFooter.gAddItem(Format(rsGrandTotals.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			if (sCompareValues != "0") {
				oRptFooter.gAddItem(Format(rsGrandTotalsComp.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
				if (sCompareMode != "0") {
					oRptFooter.gAddItem(Format(mcCompare(rsGrandTotals.get_Fields("SumTurnover").cValue, rsGrandTotalsComp.get_Fields("SumTurnover").cValue, sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
				}
			}

			return oRptFooter;

		}

		/// <summary>
		/// Counts the year's tdPeriods rows and rounds up to whole pages. For example, 25 rows with
		/// a page size of 10 give (24 / 10) + 1 = 3 pages, and no rows give 0.
		/// </summary>
		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText) {

			// Diese Methode muss >0 liefern, wenn mehrere physische Seiten pro Group-Wechsel
			// anstehen!

			int lPageSize;
			int lRecCount;

			lPageSize = glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			lRecCount = glGetDBCount(oClientInfo, "tdPeriods", msGetPeriodClause(oClientInfo, sParams), "*", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (lRecCount > 0) {
				return Convert.ToInt32((lRecCount - 1) / lPageSize) + 1;
			} else {
				return 0;
			}

		}

		/// <summary>
		/// Always returns null, so nothing is shown after each group.
		/// </summary>
		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue) {

			// Diese Methode muss nur ausgefuellt werden, wenn nach dem Body noch etwas darzustellen ist,
			// das innerhalb des Bodys nicht berechnet werden kann (z.B. Text oder Grand-Total)

			return null;

		}

		/// <summary>
		/// Periods are compared as numbers made of the year followed by three digits. For example,
		/// year 12 gives " Period&gt;=12000 AND Period&lt;13000". bPurchasePeriods switches the
		/// clause to PurchasePeriod for queries on the statistics or budget table without
		/// tdPeriods, and bPrevYear moves the range back one year.
		/// </summary>
		private string msGetPeriodClause(ClientInfo oClientInfo, string sParams, bool bPurchasePeriods = false, bool bPrevYear = false) {

			int lYear;

			lYear = DataTypeFunctions.glCInt(gsGetXMLText(sParams, "cboYear", ""));
			if (bPrevYear) {
				lYear = lYear - 1;
			}

			if (bPurchasePeriods) {
				return " PurchasePeriod>=" + lYear + "000" + " AND PurchasePeriod<" + (lYear + 1) + "000";
			} else {
				return " Period>=" + lYear + "000" + " AND Period<" + (lYear + 1) + "000";
			}

		}

		/// <summary>
		/// Returns a subquery tied to the outer tdPeriods row. Mode 0 sums actual purchases of the
		/// same period. Mode 1 sums the previous year by matching PurchasePeriod+1000, so purchase
		/// period 11003 lands in report period 12003. Mode 2 reads the field with the Budget suffix
		/// from the budget table.
		/// </summary>
		private string msGetQuerySub(ClientInfo oClientInfo, string sParams, string sField, short nMode = 0) {

			string sReturn;
			string sTable;

			if (nMode == 2) {
				sField = sField + "Budget";
				sTable = "tdBudgetPurchaseProductGroups";
			} else {
				sTable = "tdStatPurchaseProductGroups";
			}

			sReturn = " SELECT SUM(" + sField + ") FROM " + sTable + " AS tdSub";
			if (nMode == 1) {
				sReturn = sReturn + " WHERE tdPeriods.Period = tdSub.PurchasePeriod+1000 ";
			} else {
				sReturn = sReturn + " WHERE tdPeriods.Period = tdSub.PurchasePeriod ";
			}
			sReturn = sReturn + msGetClauseSub(oClientInfo, sParams);

			return sReturn;

		}

		/// <summary>
		/// The result is either empty or starts with " AND", so it must follow an existing WHERE
		/// condition. With chkSubGroups set, the group's ProductGroupTree value is used as a LIKE
		/// prefix, which includes every group whose tree starts with it. If that tree value is
		/// empty, the filter falls back to the single group.
		/// </summary>
		private string msGetClauseSub(ClientInfo oClientInfo, string sParams) {

			string functionReturnValue = null;
			string sReturn = "";
			string sProductGroups;
			string sProductGroupsFrom;

			sProductGroups = gsGetXMLText(sParams, "cboProductGroup", "");
			if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sProductGroups)) {
				if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(gsGetXMLText(sParams, "chkSubGroups", ""))) {
					sReturn = " AND tdSub.ProductGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sProductGroups);
				} else {
					sProductGroupsFrom = gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + dorrador.Sys.Data.Extensions.gs2Sql(sProductGroups));
					if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sProductGroupsFrom)) {
						sReturn = " AND tdSub.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + dorrador.Sys.Data.Extensions.gs2Sql(sProductGroupsFrom + "%") + ")";
					} else {
						sReturn = " AND tdSub.ProductGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sProductGroups);
					}
				}
			}

			// Unless chkAllDivisions is set, only rows of the client's current division are
			// summed.
			if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(gsGetXMLText(sParams, "chkAllDivisions", ""))) {
				sReturn = sReturn + " AND tdSub.DivisionNr=" + Convert.ToString(oClientInfo.oClientProperties.lDivisionNr);
			}

			functionReturnValue = sReturn;

			return functionReturnValue;

		}

		/// <summary>
		/// Returns "" when the chosen currency equals the internal currency of the current period.
		/// Otherwise it returns " * factor", which callers append inside the turnover CONVERT;
		/// quantities never get it.
		/// </summary>
		private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams) {

			// Ermittelt den Umrechnungsfaktor von der gewuenschten Fremdwaehrung zur Interwaehrung

			string functionReturnValue = null;
			string sInputCurrency;
			string sCurrentCurrency;
			int lPeriod;

			sInputCurrency = gsGetXMLText(sParams, "cboCurrency", "");
			lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
			sCurrentCurrency = dorrador.Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);

			if (sInputCurrency == sCurrentCurrency) {
				functionReturnValue = "";
			} else {
				functionReturnValue = " * " + Str(dorrador.Sys.Main.Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, sCurrentCurrency, 0d, sInputCurrency, 0d));
			}

			return functionReturnValue;

		}

		/// <summary>
		/// Mode "1" gives the share in percent and mode "2" gives the deviation in percent. For
		/// example, cData 50 and cDataComp 200 give 25 and -75. A zero cDataComp makes the decimal
		/// division throw, which is caught and yields 0; any other mode also yields 0.
		/// </summary>
		private decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode) {

			try {
				switch (sCompareMode) {
					case "1":
						return (cData * 100) / cDataComp;
					case "2":
						return ((cData - cDataComp) * 100) / cDataComp;
				}
			} catch {
			}

			return 0;

		}

		/// <summary>
		/// Returns true when SingleQuantities is non-zero. The footer uses this to decide whether
		/// to add quantity totals.
		/// </summary>
		private bool mbQuantity(ClientInfo oClientInfo) {

			// Sind Mengenangaben zugelassen?
			if (glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'") != 0) {
				return true;
			} else {
				return false;
			}

		}

		/// <summary>
		/// Returns 8 when SingleQuantities is zero and 0 otherwise, the opposite test to
		/// mbQuantity. The header passes the result as the style of every quantity column and
		/// quantity percent column.
		/// </summary>
		private int mnQuantityStyle(ClientInfo oClientInfo) {

			// Sind Mengenangaben zugelassen?
			if (glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'") == 0) {
				return 8;
			} else {
				return 0;
			}

		}

	}

}
