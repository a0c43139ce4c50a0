/*
 * Builds a year's purchase turnover report with one row per period, optionally filtered to one
 * division and optionally set against previous-year or plan figures. The report engine calls the
 * public members separately, and each one re-reads the fields it needs from the same XML parameter
 * string. The body selects the year's rows from tdPeriods and fills quantity and turnover through
 * correlated subqueries. Those subqueries come from msGetQuerySub and are narrowed by
 * msGetClauseSub and msGetPeriodClause, with an optional currency factor spliced into the SQL.
 * Header, body and footer all follow cboCompareValues and cboCompareMode, so their columns stay
 * aligned. Percentage columns are computed in C# by mcCompare after the data is fetched.
 */
using System;
using dorrador.Sys.Data;
//----------------------------------------------------------------------
namespace dorrador.BusinessTasks.Reporting.PurchaseStat
{
	public class TurnoverDivPer : wfIRptInterface.IRptInterface
	{
		public string gsGetRptCaption(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			string sCaption;
			// The caption looks up the division description from txtDivisionExt, while the SQL
			// filter in msGetClauseSub reads txtDivision.
			string sDivisionNr = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtDivisionExt", "");
			string sDivisionDesc;
			string sCompareValues = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
			if (sDivisionNr.bIsNullOrEmpty() == true)
				sCaption = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Betriebsstättenumsätze nach Perioden");
			else
			{
				sDivisionDesc = Sys.Main.Entities.gsGetEntityDesc(oClientInfo, "Divisions", sDivisionNr);
				sCaption = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Umsätze für Betriebsstätte");
				sCaption = sCaption + " " + sDivisionDesc + " " + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "nach Perioden");
			}
			// cboCompareValues "1" selects the previous-year wording, and any other non-zero value
			// selects the plan wording.
			if (sCompareValues != "0")
			{
				sCaption += "<BR>";
				if (sCompareValues == "1")
				  sCaption = sCaption + " " + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Vorjahreswerten");
				else
				  sCaption = sCaption + " " + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Planwerten");
			}
			string sCurrency = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
			// The rate info uses the client's current period, not the report year. It is appended
			// only when non-empty, so the caption ends either " (in X )" or " (in X - Kurs: info
			// )".
			string sCurrRateInfo = dorrador.Sys.Main.Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency, 0);			
			sCaption = sCaption + " (" + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
			if (sCurrRateInfo.bIsNotNullOrEmpty())
				sCaption = sCaption + " - " + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrRateInfo;
			sCaption += " )";
			return sCaption;
		}
		//........................................
		public string gsGetRptInfoString(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			// No info strings are provided, so every request gets an empty string.
			return "";
		}
		//........................................
		public wfIRptInterface.clsRptHeader goGetRptHeader(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			wfIRptInterface.clsRptHeader oRptHeader;
			bool bWithPercent;
			// Any non-zero compare mode adds a "%" column after each actual/comparison pair. This
			// matches the CompQuantity and CompTurnover fields the body adds under the same
			// condition.
			bWithPercent = (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0") != "0");
			oRptHeader = new dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader();
			// An unrecognised cboCompareValues value leaves the header with no columns. A "*"
			// width lets Bezeichnung take the remaining space.
			switch (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0"))
			{
				case "0":
					oRptHeader.gAddItem("100", "Periode", wfIRptInterface.PublicEnums.wfEnumAligns.HALIGN_LEFT, "");
					oRptHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.HALIGN_LEFT, "");
					oRptHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.HALIGN_RIGHT, "", mnQuantityStyle(oClientInfo));
					oRptHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.HALIGN_RIGHT, "");
					break;
				case "1":
					oRptHeader.gAddItem("70", "Periode", wfIRptInterface.PublicEnums.wfEnumAligns.HALIGN_LEFT, "");
					oRptHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.HALIGN_LEFT, "");
					oRptHeader.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.HALIGN_RIGHT, "", mnQuantityStyle(oClientInfo));
					oRptHeader.gAddItem("70", "Vergl.Menge", wfIRptInterface.PublicEnums.wfEnumAligns.HALIGN_RIGHT, "", mnQuantityStyle(oClientInfo));
					if (bWithPercent)
						oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.HALIGN_RIGHT, "", mnQuantityStyle(oClientInfo));
					oRptHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.HALIGN_RIGHT, "");
					oRptHeader.gAddItem("70", "Vergl.Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.HALIGN_RIGHT, "");
					if (bWithPercent)
						oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.HALIGN_RIGHT, "");
					break;
				case "2":
					oRptHeader.gAddItem("70", "Periode", wfIRptInterface.PublicEnums.wfEnumAligns.HALIGN_LEFT, "");
					oRptHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.HALIGN_LEFT, "");
					oRptHeader.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.HALIGN_RIGHT, "", mnQuantityStyle(oClientInfo));
					oRptHeader.gAddItem("70", "Planmenge", wfIRptInterface.PublicEnums.wfEnumAligns.HALIGN_RIGHT, "", mnQuantityStyle(oClientInfo));
					if (bWithPercent)
						oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.HALIGN_RIGHT, "", mnQuantityStyle(oClientInfo));
					oRptHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.HALIGN_RIGHT, "");
					oRptHeader.gAddItem("70", "Planumsatz", wfIRptInterface.PublicEnums.wfEnumAligns.HALIGN_RIGHT, "");
					if (bWithPercent)
						oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.HALIGN_RIGHT, "");
					break;
			}
			oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");
			return oRptHeader;
		}
		//........................................
		public Sys.Data.Recordset grsGetRptBody(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
		{
			Sys.Data.Recordset rs, rsTemp;
			string sSql = "";
			int lPageSize;
			string sCompareValues = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
			string sCompareMode = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
			lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			// sCurrFac is either empty or " * factor". It is placed inside CONVERT so that each
			// turnover sum is scaled before conversion to Money.
			string sCurrFac = msGetCurrencyMultiplier(oClientInfo, sParams);
			switch (sCompareValues)
			{
				case "0":
					// Normal report with just return values
					sSql = "SELECT Period,PeriodDesc,  "
						+ "  CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", 0) + ") ) AS SumQuantity, "
						+ "  CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", 0) + ") " + sCurrFac + ") AS SumTurnover "
						+ "FROM tdPeriods WHERE "
						+ msGetPeriodClause(oClientInfo, sParams, false, false)
						+ " ORDER BY Period";
					break;
				// Case "1" falls through to case "2". Convert.ToInt16(sCompareValues) passes 1 or
				// 2 as nMode, which makes msGetQuerySub build the previous-year or the plan
				// subquery.
				case "1":
					// Compared To Previous Year
				case "2":
					// Compared To Plan
					sSql = "SELECT Period,PeriodDesc,  "
						+ "  CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", 0) + ") ) AS SumQuantity, "
						+ "  CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", Convert.ToInt16(sCompareValues)) + ") ) AS SumQuantityBudget,";
					// CompQuantity and CompTurnover start as 0.0 placeholders so the recordset
					// already has fields to write into later. Their positions match the header's
					// order: Menge, comparison, %, Umsatz, comparison, %.
					if (sCompareMode != "0")
						sSql += " CONVERT(Money,0.0) AS CompQuantity,";
					sSql += " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", 0) + ") " + sCurrFac + ") AS SumTurnover, "
						+ " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", Convert.ToInt16(sCompareValues)) + ") " + sCurrFac + ") AS SumTurnoverBudget";
					if (sCompareMode != "0")
						sSql += ", CONVERT(Money,0.0) AS CompTurnover";
					sSql += " FROM tdPeriods WHERE "
						+ msGetPeriodClause(oClientInfo, sParams, false, false)
						+ " ORDER BY Period";
					break;
			}//.end Select
			// The page is fetched first; the comparison percentages are filled only after that and
			// only when both combo values are non-zero.
			rs = Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSql);
			// calculate comparison values, if necessary
			if (sCompareValues != "0" && sCompareMode != "0")
			{
				// Only when lPage is -1 is the fetched recordset swapped for a copy from
				// grsCopyRecordset before its fields are written. Other pages are written in
				// place.
				if (lPage == -1)
				{
					// We don't care about memory here, so we take the easy way
					rsTemp = Sys.Data.DataTools.grsCopyRecordset(rs);
					rs = null;
					rs = rsTemp;
				}
				// Each row's percentages come from that row's actual and comparison sums.
				// MoveFirst afterwards hands the caller a recordset positioned at its first row.
				while (!rs.EOF)
				{
					rs.get_Fields("CompQuantity").Value = mcCompare(rs.get_Fields("SumQuantity").cValue, rs.get_Fields("SumQuantityBudget").cValue, sCompareMode);
					rs.get_Fields("CompTurnover").Value = mcCompare(rs.get_Fields("SumTurnover").cValue, rs.get_Fields("SumTurnoverBudget").cValue, sCompareMode);
					rs.MoveNext();
				}
				rs.MoveFirst();
			}
			return rs;
		}
		//........................................
		public wfIRptInterface.clsRptFooter goGetRptFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			wfIRptInterface.clsRptFooter oRptFooter;
			Sys.Data.Recordset rsSum;
			Sys.Data.Recordset rsSumComp = null;
			string sCompareValues = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
			string sCompareMode = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
			string sSql;
			// The footer totals cover the whole year, not the current page. They query the
			// statistics view directly by PurchasePeriod, which is why msGetPeriodClause is called
			// with bPurchasePeriods true.
			string sCurrFac = msGetCurrencyMultiplier(oClientInfo, sParams);
			// H-O Report, calculate sums...
			// ... for actual period
			sSql = "SELECT "
				+ "  CONVERT(Money,SUM(Quantity) ) AS SumQuantity, "
				+ "  CONVERT(Money,SUM(Turnover) " + sCurrFac + ") AS SumTurnover "
				+ "FROM vwStatPurchaseDivisions AS tdSub "
				+ " WHERE " + msGetPeriodClause(oClientInfo, sParams, true, false)
				+ msGetClauseSub(oClientInfo, sParams);
			rsSum = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
			if (sCompareValues != "0")
			{
				// ... for comparison period
				if (sCompareValues == "1")
					sSql = "SELECT "
						+ "  CONVERT(Money,SUM(Quantity) ) AS SumQuantity, "
						+ "  CONVERT(Money,SUM(Turnover) " + sCurrFac + ") AS SumTurnover "
						+ "FROM vwStatPurchaseDivisions AS tdSub "
						+ " WHERE " + msGetPeriodClause(oClientInfo, sParams, true, true)
						+ msGetClauseSub(oClientInfo, sParams);
				else
					sSql = "SELECT "
						+ "  CONVERT(Money,SUM(QuantityBudget)) AS SumQuantity, "
						+ "  CONVERT(Money,SUM(TurnoverBudget) " + sCurrFac + ") AS SumTurnover "
						+ "FROM tdBudgetPurchaseDivisions AS tdSub "
						+ " WHERE " + msGetPeriodClause(oClientInfo, sParams, true, false)
						+ msGetClauseSub(oClientInfo, sParams);
				rsSumComp = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
			}

			oRptFooter = new wfIRptInterface.clsRptFooter();
			// The first two cells sit under Periode and Bezeichnung: an empty cell and the
			// translated "Gesamt" label.
			oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.HALIGN_RIGHT, "");
			oRptFooter.gAddItem(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.HALIGN_RIGHT, "");
			// Quantity cells are added only when the SingleQuantities property is non-zero.
			if (mbQuantity(oClientInfo) == true)
			{
				oRptFooter.gAddItem(Sys.Tools.StringFunctions.Format(rsSum.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.HALIGN_RIGHT, "");
				if (sCompareValues != "0")
				{
					oRptFooter.gAddItem(Sys.Tools.StringFunctions.Format(rsSumComp.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.HALIGN_RIGHT, "");
					// The footer percentage is computed from the two yearly totals, not summed
					// from the row percentages.
					if (sCompareMode != "0")
						oRptFooter.gAddItem(Sys.Tools.StringFunctions.Format(mcCompare(rsSum.get_Fields("SumQuantity").cValue, rsSumComp.get_Fields("SumQuantity").cValue, sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.HALIGN_RIGHT, "");
				}
			}
			oRptFooter.gAddItem(Sys.Tools.StringFunctions.Format(rsSum.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.HALIGN_RIGHT, "");
			if (sCompareValues != "0")
			{
				oRptFooter.gAddItem(Sys.Tools.StringFunctions.Format(rsSumComp.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.HALIGN_RIGHT, "");
				if (sCompareMode != "0")
					oRptFooter.gAddItem(Sys.Tools.StringFunctions.Format(mcCompare(rsSum.get_Fields("SumTurnover").cValue, rsSumComp.get_Fields("SumTurnover").cValue, sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.HALIGN_RIGHT, "");
			}
			return oRptFooter;
		}
		//........................................
		public int glGetRptPageCount(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			// The page count is a ceiling division of the year's tdPeriods rows. For example, 12
			// rows with page size 10 give (11 / 10) + 1 = 2 pages, and 0 rows give 0.
			int lCount = dorrador.Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tdPeriods", msGetPeriodClause(oClientInfo, sParams, false, false));
			if (lCount > 0)
				return ((lCount - 1) / lPageSize) + 1;
			else
				return 0;
		}
		//........................................
		public wfIRptInterface.clsRptFooter goGetRptGroupFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			// no groups here
			return null;
		}
		//***************************************************************************************************
		// private functions
		//***************************************************************************************************
		private string msGetPeriodClause(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, bool bPurchasePeriods, bool bPrevYear)
		{
			int lYear;
			// The year from cboYear is converted by glCInt. Period numbers are compared against
			// the year followed by "000".
			lYear = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboYear", ""));
			if (bPrevYear)
				lYear = lYear - 1;
			// For year Y the result is "Period>=Y000 AND Period<(Y+1)000". For instance, 100 gives
			// Period>=100000 AND Period<101000. bPurchasePeriods switches the column to
			// PurchasePeriod for queries against the statistics and budget tables.
			if (bPurchasePeriods)
				return " PurchasePeriod>=" + lYear.ToString() + "000 AND PurchasePeriod<" + (lYear + 1).ToString() + "000";
			else
				return " Period>=" + lYear.ToString() + "000 AND Period<" + (lYear + 1).ToString() + "000";
		}
		//..................................................................
		private string msGetQuerySub(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, string sField, short nMode)
		{
			string sSql;
			string sTable;
			// nMode 2 reads plan data: the field name gets the "Budget" suffix (Turnover becomes
			// TurnoverBudget) and the budget table is used. Modes 0 and 1 read actual data from
			// the statistics view.
			if (nMode == 2)
			{
				sField += "Budget";
				sTable = "tdBudgetPurchaseDivisions";
			}
			else
			{
				sTable = "vwStatPurchaseDivisions";
			}
			sSql = " SELECT SUM(" + sField + ") FROM " + sTable + " AS tdSub";
			// In mode 1 each tdPeriods row matches the purchase period 1000 lower, which is one
			// year earlier under the year-times-1000 numbering. For example, Period 101005 picks
			// up PurchasePeriod 100005. The result is correlated to the outer tdPeriods row, so it
			// only works inside the tdPeriods query.
			if (nMode == 1)
				sSql += " WHERE tdPeriods.Period = tdSub.PurchasePeriod+1000 ";
			else
				sSql += " WHERE tdPeriods.Period = tdSub.PurchasePeriod ";
			sSql += msGetClauseSub(oClientInfo, sParams);
			return sSql;
		}
		//..............................................
		private string msGetClauseSub(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			int lDivisionNr;
			string sSql = "";
			// A missing txtDivision defaults to 0, and 0 adds no filter. Any other number appends
			// "AND tdSub.DivisionNr = n", which relies on every caller aliasing its table as
			// tdSub.
			lDivisionNr = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtDivision", System.Convert.ToString(0)));
			if (lDivisionNr != 0)
				sSql = " AND tdSub.DivisionNr = " + lDivisionNr.ToString();
			return sSql;
		}
		//.......................................................
		private string msGetCurrencyMultiplier(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			string sCurrency = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
			string sCurrencyUnit;
			int lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
			sCurrencyUnit = dorrador.Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);
			// When the chosen currency equals the internal unit, no multiplier is emitted.
			// Otherwise the factor for the current period is rendered with Str and spliced into
			// the SQL as " * factor".
			if (sCurrency == sCurrencyUnit)
				return "";
			else
				return " * " + Sys.Tools.DataTypeFunctions.Str(dorrador.Sys.Main.Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, sCurrencyUnit, 0, sCurrency));
		}
		//.........................................................................
		private decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode)
		{
			// Mode "1" gives the actual value as a percentage of the comparison: 150 against 120
			// gives 125. Mode "2" gives the deviation: (150 - 120) * 100 / 120 = 25. A zero
			// comparison value throws on decimal division, which is caught, so the result is 0, as
			// it is for any other mode.
			try
			{
				switch (sCompareMode)
				{
					case "1":  // in Prozent
						return cData * 100 / cDataComp;
					case "2":  // als Differenz
						return ((cData - cDataComp) * 100 / cDataComp);
				}
			}
			catch { }
			return 0;
		}
		//........................................
		private bool mbQuantity(dorrador.Sys.Data.ClientInfo oClientInfo)
		{
			// This is true when the SingleQuantities value in tdGeneralProperties is non-zero. It
			// decides whether the footer emits quantity cells.
			if (dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'") != 0)
				return true;
			else
				return false;
		}
		//........................................
		private int mnQuantityStyle(dorrador.Sys.Data.ClientInfo oClientInfo)
		{
			// This reads the same SingleQuantities property but in the opposite sense: it returns
			// 8 when the property is zero, otherwise 0. The header passes the result as the
			// quantity columns' style.
			if (dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'") == 0)
				return 8;
			else
				return 0;
		}
	}
}
