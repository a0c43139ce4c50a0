/*
 * Builds a sales statistics report of quantity, turnover and gross revenue per period for one
 * product catalog and one year, following the IRptInterface members that a report host calls. The
 * caption, header, body, footer and page count all read the same XML parameter string and share
 * private helpers that build SQL fragments. The body selects one row per period from tdPeriods and
 * gets each figure from a correlated subquery on tdStatSalesDetail. The footer sums the same
 * detail rows for the whole year. When previous-year comparison is chosen, extra columns are
 * added, and an optional percentage column is computed in code from each pair of values.
 */
using System;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.Permissions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.SalesStat
{
	public class TurnoverProdCatPer : IRptInterface
	{
		/// <summary>
		/// Builds the report title from the catalog description looked up by the txtProductCatalog
		/// ID, put into the translated text in place of "$1". A line-break tag and the comparison
		/// note are added only for cboCompareValues "1". The currency suffix then adds the rate
		/// info only when Currencies returns a non-empty string.
		/// </summary>
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			int lCatalogID;
			string sResult;
			string sCatalogDesc;
			string sCompareValues;
			string sCurrency;
			string sCurrRateInfo;
			
			lCatalogID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtProductCatalog", ""));
			sCatalogDesc = DataMethods.gsGetDBValue(oClientInfo, "CatalogDesc", "tdProductCatalogs", "CatalogID=" + lCatalogID, "").ToString();
			sResult = StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo, "Umsätze Artikelkatalog $1 nach Perioden "), "$1", sCatalogDesc);
			
			sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
			if (sCompareValues != "0")
			{
				sResult += "<BR>";
				if (sCompareValues == "1")
					sResult += " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Vorjahreswerten");
			}
			
			sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
			sCurrRateInfo = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency, 0);
			sResult += " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
			if(sCurrRateInfo.bIsNotNullOrEmpty())
				sResult += " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrRateInfo;
			sResult += " )";
			
			return sResult;
		}
		
		
		
		
		/// <summary>
		/// Returns a translated prompt while no catalog is selected (the ID parses to 0) and an
		/// empty string otherwise; nInfoString is not examined.
		/// </summary>
		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			int lCatalogID;
			
			lCatalogID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtProductCatalog", ""));
			if (lCatalogID == 0)
				return Dictionary.gsTranslate(oClientInfo, "Bitte wählen Sie einen Artikelkatalog aus");
			
			return "";
		}
		
		
		
		
		/// <summary>
		/// The columns must match the column order of grsGetRptBody's query for the same
		/// cboCompareValues. Value "0" gives 5 columns; "1" gives 8, or 11 when cboCompareMode is
		/// not "0", because a "%" column follows each pair. Revenue columns keep their place but
		/// are styled invisible without the SalesRevenue permission. Quantity columns are styled
		/// invisible when the SingleQuantities property is 0.
		/// </summary>
		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oHeader;
			bool bCompareMode;
			wfIRptInterface.PublicEnums.wfEnumStyles nRevenueStyle = 0;
			
			
			bCompareMode = (XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0") != "0");
			
			if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue"))
				nRevenueStyle = wfIRptInterface.PublicEnums.wfEnumStyles.rptIsInvisble;
			
			oHeader = new clsRptHeader();
			switch (XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0"))
			{
				case "0":
					oHeader.gAddItem("100", "Periode", wfIRptInterface.PublicEnums.wfEnumAligns.rptLeft);
					oHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.rptLeft);
					oHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.rptRight, "",mnQuantityStyle(oClientInfo));
					oHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.rptRight);
					oHeader.gAddItem("100", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.rptRight, "", (int)nRevenueStyle);
					break;
				case "1":
					oHeader.gAddItem("70", "Periode", wfIRptInterface.PublicEnums.wfEnumAligns.rptLeft);
					oHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.rptLeft);
					oHeader.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.rptRight, "",mnQuantityStyle(oClientInfo));
					oHeader.gAddItem("70", "Vergl.Menge", wfIRptInterface.PublicEnums.wfEnumAligns.rptRight, "",mnQuantityStyle(oClientInfo));
					if (bCompareMode)
						oHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.rptRight, "",mnQuantityStyle(oClientInfo));
					oHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.rptRight);
					oHeader.gAddItem("70", "Vergl.Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.rptRight);
					if (bCompareMode)
						oHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.rptRight);
					oHeader.gAddItem("70", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.rptRight, "", (int)nRevenueStyle);
					oHeader.gAddItem("70", "Vergl.Erlös", wfIRptInterface.PublicEnums.wfEnumAligns.rptRight, "", (int)nRevenueStyle);
					if (bCompareMode)
						oHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.rptRight, "", (int)nRevenueStyle);
					break;
			}
			// Column labels are given in German and translated here in one pass.
			oHeader.gbTranslateDescriptions(oClientInfo);
			
			return oHeader;
		}
		

		/// <summary>
		/// Builds one SQL query whose driving table is tdPeriods restricted to the chosen year.
		/// Each sum column is a subquery matched on Period and filtered by msGetClauseSub, and the
		/// currency multiplier is appended inside the CONVERT so the sums come out in the report
		/// currency. In compare mode the Comp columns are selected as 0.0 placeholders and filled
		/// in by the loop below.
		/// </summary>
		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset rsBody, rsTemp;
			string sQuery = String.Empty;
			string sCurrencyMultiplier;
			short lCompareValues;
			string sCompareMode;
			int lPageSize;
			
			lCompareValues = (short)DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0"));
			sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
			// The same reporting page size is used by glGetRptPageCount, so page numbers agree
			// between the two.
			lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

			sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
			switch (lCompareValues)
			{
				case 0:
					sQuery = "SELECT Period,PeriodDesc, " +
						" CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", 0) + ") ) AS SumQuantity," +
						" CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", 0) + ") " +
						sCurrencyMultiplier + ") AS SumTurnover," +
						" CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Revenue", 0) + ") " +
						sCurrencyMultiplier + ") AS SumRevenue FROM tdPeriods WHERE " +
						msGetPeriodClause(oClientInfo, sParams, false, false) +
						" ORDER BY Period";
					break;
				case 1:
					sQuery = "SELECT Period,PeriodDesc, " +
						" CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", 0) + ") ) AS SumQuantity," +
						" CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", System.Convert.ToInt16(lCompareValues)) + ") ) AS SumQuantityBudget,";
					if (sCompareMode != "0")
						sQuery += " CONVERT(Money,0.0) AS CompQuantity,";
					
					sQuery += " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", 0) + ") " +
						sCurrencyMultiplier + ") AS SumTurnover," +
						" CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", System.Convert.ToInt16(lCompareValues)) + ") " +
						sCurrencyMultiplier + ") AS SumTurnoverBudget,";
					if (sCompareMode != "0")
						sQuery += " CONVERT(Money,0.0) AS CompTurnover,";
					
					sQuery += " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Revenue", 0) + ") " +
						sCurrencyMultiplier + ") AS SumRevenue," +
						" CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Revenue", System.Convert.ToInt16(lCompareValues)) + ") " +
						sCurrencyMultiplier + ") AS SumRevenueBudget";
					if (sCompareMode != "0")
						sQuery += ", CONVERT(Money,0.0) AS CompRevenue";
					sQuery += " FROM tdPeriods WHERE " +
						msGetPeriodClause(oClientInfo, sParams, false, false) +
						" ORDER BY Period";
					break;
			}
			rsBody = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sQuery);
			
			// calculate result for comparison columns
			if (lCompareValues != 0 && sCompareMode != "0")
			{
				// For lPage -1 the recordset is replaced by a copy from
				// DataTools.grsCopyRecordset, and the comparison fields are written into that
				// copy.
				if (lPage == -1)
				{
					rsTemp = DataTools.grsCopyRecordset(rsBody);
					rsBody = null;
					rsBody = rsTemp;
				}
				// Walks every row, writes the percentage of each current value against its
				// comparison value, then rewinds so the caller starts reading at the first row.
				// Example with mode "2": SumTurnover 120 and SumTurnoverBudget 100 give
				// CompTurnover 20.
				while (!rsBody.EOF)
				{
					rsBody.get_Fields("CompQuantity").Value = mcCompare(rsBody.get_Fields("SumQuantity").cValue, rsBody.get_Fields("SumQuantityBudget").cValue, sCompareMode);
					rsBody.get_Fields("CompTurnover").Value = mcCompare(rsBody.get_Fields("SumTurnover").cValue, rsBody.get_Fields("SumTurnoverBudget").cValue, sCompareMode);
					rsBody.get_Fields("CompRevenue").Value = mcCompare(rsBody.get_Fields("SumRevenue").cValue, rsBody.get_Fields("SumRevenueBudget").cValue, sCompareMode);
					rsBody.MoveNext();
				}
				rsBody.MoveFirst();
			}
			
			return rsBody;
		}




		/// <summary>
		/// Footer cells are added in the same order as the header columns: an empty cell under
		/// Periode, "Gesamt" under Bezeichnung, then the totals. The quantity cells are left out
		/// when SingleQuantities is 0, and the revenue cells are left out without the SalesRevenue
		/// permission. Totals are summed straight from tdStatSalesDetail over SalesPeriod for the
		/// year rather than from the body rows.
		/// </summary>
		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			clsRptFooter oFooter;
			Recordset rsFooter = null;
			Recordset rsFooterComp = null;
			string sQuery;
			string sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
			string sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
			string sCurrencyMultiplier;
			
			sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
			
			sQuery = "SELECT SUM(CONVERT(Money,Quantity) ) AS SumQuantity, " +
				"SUM(CONVERT(Money,Turnover))" + sCurrencyMultiplier + " AS SumTurnover, " +
				"SUM(CONVERT(Money,Revenue))" + sCurrencyMultiplier + " AS SumRevenue FROM tdStatSalesDetail AS tdSub " +
				" WHERE " + msGetPeriodClause(oClientInfo, sParams, true, false) + msGetClauseSub(oClientInfo, sParams);
			rsFooter = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQuery);
			if (sCompareValues != "0")
			{
				// For value "1", the comparison query uses the previous year's SalesPeriod range
				// with the same catalog, set and division filters.
				if (sCompareValues == "1")
					sQuery = "SELECT SUM(CONVERT(Money,Quantity) ) AS SumQuantity, " +
						"SUM(CONVERT(Money,Turnover))" + sCurrencyMultiplier + " AS SumTurnover, " +
						"SUM(CONVERT(Money,Revenue))" + sCurrencyMultiplier + " AS SumRevenue FROM tdStatSalesDetail AS tdSub " +
						" WHERE " + msGetPeriodClause(oClientInfo, sParams, true, true) + msGetClauseSub(oClientInfo, sParams);
				
				rsFooterComp = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQuery);
			}
			
			oFooter = new clsRptFooter();
			oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.rptRight);
			oFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.rptRight);
			if (mbQuantity(oClientInfo))
			{
				oFooter.gAddItem(StringFunctions.Format(rsFooter.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.rptRight);
				if (sCompareValues != "0")
				{
					oFooter.gAddItem(StringFunctions.Format(rsFooterComp.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.rptRight);
					if (sCompareMode != "0")
						oFooter.gAddItem(StringFunctions.Format(mcCompare(rsFooter.get_Fields("SumQuantity").cValue,
						                                                 rsFooterComp.get_Fields("SumQuantity").cValue,
						                                                 sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.rptRight);
				}
			}
			oFooter.gAddItem(StringFunctions.Format(rsFooter.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.rptRight);
			if (sCompareValues != "0")
			{
				oFooter.gAddItem(StringFunctions.Format(rsFooterComp.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.rptRight);
				if (sCompareMode != "0")
					oFooter.gAddItem(StringFunctions.Format(mcCompare(rsFooter.get_Fields("SumTurnover").cValue,
					                                                 rsFooterComp.get_Fields("SumTurnover").cValue,
					                                                 sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.rptRight);
			}
			if (Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue"))
			{
				oFooter.gAddItem(StringFunctions.Format(rsFooter.get_Fields("SumRevenue").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.rptRight);
				if (sCompareValues != "0")
				{
					oFooter.gAddItem(StringFunctions.Format(rsFooterComp.get_Fields("SumRevenue").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.rptRight);
					if (sCompareMode != "0")
						oFooter.gAddItem(StringFunctions.Format(mcCompare(rsFooter.get_Fields("SumRevenue").cValue,
						                                                 rsFooterComp.get_Fields("SumRevenue").cValue,
						                                                 sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.rptRight);
				}
			}
			return oFooter;
		}
		
		
		
		
		/// <summary>
		/// Returns 0 pages while no catalog is selected. Otherwise it counts the tdPeriods rows of
		/// the chosen year and rounds up to whole pages. Example: 12 periods with page size 10 give
		/// (11 / 10) + 1 = 2; 10 periods give (9 / 10) + 1 = 1.
		/// </summary>
		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int lPageSize;
			int lRecordCnt;
			int lCatalogID;
			
			lCatalogID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtProductCatalog", ""));
			if (lCatalogID == 0)
				return 0;
			
			lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			lRecordCnt = DataMethods.glGetDBCount(oClientInfo, "tdPeriods", msGetPeriodClause(oClientInfo, sParams, false, false), "*");
			
			if(lRecordCnt >0 )
				return((lRecordCnt - 1) / lPageSize) + 1;
			else
				return 0;

		}
		
		
		
		
		/// <summary>
		/// The report has no groups, so no group footer is produced.
		/// </summary>
		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}
		
		/// <summary>
		/// Selects periods of one year by range, with the year read from cboYear and lowered by one
		/// for bPrevYear. Example: year 2023 gives "Period&gt;=2023000 AND Period&lt;2024000".
		/// bSalesPeriods switches the column to SalesPeriod for queries that run directly on
		/// tdStatSalesDetail.
		/// </summary>
		private string msGetPeriodClause(ClientInfo oClientInfo, string sParams, bool bSalesPeriods, bool bPrevYear)
		{
			int lYear;
			
			lYear = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboYear", ""));
			if (bPrevYear)
				lYear--;
			
			if (bSalesPeriods)
				return " SalesPeriod>=" + lYear + "000 AND SalesPeriod<" + (lYear + 1) + "000";
			else
				return " Period>=" + lYear + "000 AND Period<" + (lYear + 1) + "000";
		}
		
		
		/// <summary>
		/// Returns the text of a correlated subquery that sums sField from tdStatSalesDetail,
		/// aliased tdSub, for the outer tdPeriods row. With nMode 1 a detail row matches the outer
		/// period one year later. For example, SalesPeriod 2022005 + 1000 matches Period 2023005,
		/// giving previous-year values.
		/// </summary>
		private string msGetQuerySub(ClientInfo oClientInfo, string sParams, string sField, short nMode)
		{
			string sSub;
			string sTable;
			
			sTable = "tdStatSalesDetail";
			sSub = " SELECT SUM(" + sField + ") FROM " + sTable + " AS tdSub";

			if (nMode == 1)
				sSub += " WHERE tdPeriods.Period = tdSub.SalesPeriod+1000 ";
			else
				sSub += " WHERE tdPeriods.Period = tdSub.SalesPeriod ";
			
			// The catalog, set and division filters are added here so body cells and footer totals
			// use the same row selection.
			sSub += msGetClauseSub(oClientInfo, sParams);
			
			return sSub;
		}
		
		
		
		
		/// <summary>
		/// Returns filter conditions that each start with " AND", so the result can be appended
		/// directly after an existing WHERE condition. Columns are referenced through the alias
		/// tdSub, which every caller must declare.
		/// </summary>
		private string msGetClauseSub(ClientInfo oClientInfo, string sParams)
		{
			string sClause = "";
			int lCatalogID;
			string sTreeCode;
			
			lCatalogID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtProductCatalog", ""));
			if (lCatalogID != 0)
			{
				// Without chkSubCatalogs only products linked directly to the selected catalog
				// count.
				if (XmlFunctions.gsGetXMLText(sParams, "chkSubCatalogs", "").bIsNullOrEmpty())
					sClause = sClause.gsClauseAnd(" AND EXISTS(SELECT * FROM tdProductCatalogProducts pcp WHERE tdSub.ProductID=pcp.ProductID AND pcp.CatalogID=" + lCatalogID + ")");
				else
				{
					// With chkSubCatalogs, every catalog whose CatalogTree starts with the
					// selected catalog's tree code is included. The filter falls back to direct
					// membership when that tree code is empty.
					sTreeCode = DataMethods.gsGetDBValue(oClientInfo, "CatalogTree", "tdProductCatalogs", "CatalogID=" + lCatalogID, "");
					if (sTreeCode.bIsNullOrEmpty())
						sClause = sClause.gsClauseAnd(" AND EXISTS(SELECT * FROM tdProductCatalogProducts pcp WHERE tdSub.ProductID=pcp.ProductID AND pcp.CatalogID=" + lCatalogID + ")");
					else
						sClause = sClause.gsClauseAnd(" AND EXISTS(SELECT * FROM tdProductCatalogProducts pcp "
						                              + " INNER JOIN tdProductCatalogs pc ON pcp.CatalogID=pc.CatalogID "
						                              + " WHERE tdSub.ProductID=pcp.ProductID AND pc.CatalogID IN "
						                              + "    (SELECT CatalogID FROM tdProductCatalogs WHERE CatalogTree LIKE " + (sTreeCode + "%").gs2Sql() + "))");
				}
			}
			
			// CombinationsMark 0 and NULL are always accepted; chkSplitSets chooses between also
			// accepting 1 (unchecked) or 2 (checked).
			if (XmlFunctions.gsGetXMLText(sParams, "chkSplitSets", "").bIsNullOrEmpty())
				sClause += " AND (tdSub.CombinationsMark=0 OR tdSub.CombinationsMark=1 OR tdSub.CombinationsMark IS NULL)";
			else
				sClause += " AND (tdSub.CombinationsMark=0 OR tdSub.CombinationsMark=2 OR tdSub.CombinationsMark IS NULL)";
			
			// Unless chkAllDivisions is set, only the client's current division is counted.
			if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
				sClause += " AND tdSub.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr;
			
			return sClause;
		}

		/// <summary>
		/// Returns an SQL fragment that is appended after a sum expression. It is empty when the
		/// report currency equals the internal currency for the client's current period. Otherwise
		/// it is " * " followed by the conversion factor from Currencies.gdCurrConvertMultiplier.
		/// </summary>
		private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
		{
			string sCurrencyUnit; // report currency unit
			string sCurrencyUnitValue; // database currency unit
			int lYear;
			double cFactor;
			
			sCurrencyUnit = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
			lYear = oClientInfo.oClientProperties.lCurrentPeriod;
			sCurrencyUnitValue = Currencies.gsCurrUnitInternal(oClientInfo, lYear);
			if (sCurrencyUnit == sCurrencyUnitValue) // no conversion needed
				return "";
			
			cFactor = Currencies.gdCurrConvertMultiplier(oClientInfo, lYear, sCurrencyUnitValue, 0, sCurrencyUnit, 0);
			return " * " + DataTypeFunctions.Str(cFactor);
		}
		
		
		
		/// <summary>
		/// Mode "1" gives the current value as a percentage of the comparison value, and mode "2"
		/// gives the percentage change. Example: 120 against 100 gives 120 in mode "1" and 20 in
		/// mode "2". Any other mode returns 0. A zero comparison value makes decimal division throw
		/// DivideByZeroException, which is caught here so the result falls through to 0.
		/// </summary>
		private decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode)
		{
			try
			{
				switch (sCompareMode)
				{
					case "1": // relative comparison
						return cData * 100 / cDataComp;
					case "2":
						return (cData - cDataComp) * 100 / cDataComp;
				}
			}
			catch (Exception ex) // exception: division by zero
			{
				ex.ToString();
			}
			
			return 0;
		}
		
		
		/// <summary>
		/// True when the SingleQuantities general property is non-zero, with a missing value read
		/// as 0. The footer uses it to decide whether to add the quantity cells.
		/// </summary>
		private bool mbQuantity(ClientInfo oClientInfo)
		{
			if(DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'", 0) != 0)
				return(true);
			
			return false;
		}
		
		/// <summary>
		/// Reads the same SingleQuantities property as mbQuantity and turns it into a header column
		/// style: invisible when the property is 0, and 0 (no style) otherwise.
		/// </summary>
		private int mnQuantityStyle(ClientInfo oClientInfo)
		{
			if(DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'", 0) == 0)
				return(((int)wfIRptInterface.PublicEnums.wfEnumStyles.rptIsInvisble));
			else
				return 0;
		}
	}
}
