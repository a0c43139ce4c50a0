/*
 * Builds a purchase turnover report per period for one year: the caption, column header, paged
 * body rows, a totals footer and a page count, all driven by XML parameters in sParams. The body
 * selects one row per tdPeriods entry in the chosen year and fills quantity and turnover through
 * correlated subqueries on tdStatPurchaseProducts, or on tdBudgetPurchaseProducts for plan values.
 * Product and division filters are shared through msGetClauseSub. When cboCompareValues is 1 or 2
 * a comparison column pair is added, and a non-zero cboCompareMode adds percentage columns that
 * mcCompare fills after the query runs. Header, body and footer build their columns in the same
 * order for each combination of these two settings.
 */
using System;
using dorrador.Sys.Data;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Xml;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;


namespace dorrador.BusinessTasks.Reporting.PurchaseStat
{

	/// <summary>
	/// Auswertung Umsätze nach Produkten und Perioden Einkauf
	/// </summary>
	public class TurnoverProdPer : wfIRptInterface.IRptInterface
	{
		/// <summary>
		/// Composes the HTML caption from a title, an optional comparison line after &lt;BR&gt;,
		/// and a bracket with the currency, exchange-rate info and, when a product ID is given,
		/// that product's base unit from tdProducts.
		/// </summary>
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{			

			string gsRetVal;			
			string sProductNumberExt, sProductNumberInt;
			string sCompareValues;

			// txtProductExt is only displayed, HTML-encoded, while txtProduct is the numeric ID
			// used for the base-unit lookup below.
			sProductNumberExt = XmlFunctions.gsGetXMLText(sParams, "txtProductExt", "");
			sProductNumberInt = XmlFunctions.gsGetXMLText(sParams, "txtProduct", "");
			sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");

			if (sProductNumberExt.bIsNullOrEmpty())
			{
				gsRetVal = Dictionary.gsTranslate(oClientInfo, "Artikelumsätze nach Perioden im Einkauf");
			}
			else
			{
				gsRetVal = Dictionary.gsTranslate(oClientInfo, "Umsätze für Artikel im Einkauf");
				gsRetVal = gsRetVal + " " + System.Net.WebUtility.HtmlEncode(sProductNumberExt) + "<br>" + Dictionary.gsTranslate(oClientInfo, "nach Perioden");
			}

            // Any value other than 0 adds the line; 1 reads as previous year and every other value
            // as plan.
            if (sCompareValues != "0")
            {
                gsRetVal += "<BR>";

                if (sCompareValues == "1")
                    gsRetVal = gsRetVal + " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Vorjahreswerten");
                else
                    gsRetVal = gsRetVal + " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Planwerten");
            }

			string sCurrency;
			string sCurrRateInfo;
			sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
			sCurrRateInfo = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency);
			gsRetVal = gsRetVal + " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
			if (sCurrRateInfo.bIsNotNullOrEmpty()) gsRetVal = gsRetVal + " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrRateInfo;

			// The bracket opened above closes either with " )" or after the base unit, so both
			// branches must end with a closing parenthesis.
			if (sProductNumberInt.bIsNullOrEmpty())
				gsRetVal += " )";
			else
				gsRetVal = gsRetVal + ", " + Dictionary.gsTranslate(oClientInfo, "Basismengeneinheit") + " " +
							DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdProducts", "ProductID=" + DataTypeFunctions.glCInt(sProductNumberInt), "") + ")";
			return gsRetVal;
		}

		/// <summary>
		/// Liefert zusaetzliche Infos fuer Select-Fenster
		/// </summary>
		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString) 
		{
			return "";
		}

    
		/// <summary>
		/// Liefert Kopfzeileninformationen
		/// </summary>
		public wfIRptInterface.clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams) 
		{
			wfIRptInterface.clsRptHeader oHeader;
			wfIRptInterface.clsRptHeader clsHeader;
			bool bPercent;
    		
			// Any compare mode other than 0 adds a % column after each comparison column, matching
			// the CompQuantity and CompTurnover fields that grsGetRptBody selects under the same
			// condition.
			bPercent = (XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0") != "0");

			clsHeader = new wfIRptInterface.clsRptHeader();
            // With a comparison the fixed columns shrink from 100 to 70 and each % column takes
            // 60, leaving room for the extra columns.
            switch (XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0"))
			{
				case "0":
					clsHeader.gAddItem("100", "Periode", wfIRptInterface.PublicEnums.wfEnumAligns.eLeft);
					clsHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.eLeft);
					clsHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
					clsHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
					break;
				case "1":
					clsHeader.gAddItem("70", "Periode", wfIRptInterface.PublicEnums.wfEnumAligns.eLeft);
					clsHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.eLeft);
					clsHeader.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
					clsHeader.gAddItem("70", "Vergl.Menge", wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
					if (bPercent) clsHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
					clsHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
					clsHeader.gAddItem("70", "Vergl.Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
					if (bPercent) clsHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
					break;
				case "2":
					clsHeader.gAddItem("70", "Periode", wfIRptInterface.PublicEnums.wfEnumAligns.eLeft);
					clsHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.eLeft);
					clsHeader.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
					clsHeader.gAddItem("70", "Planmenge", wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
					if (bPercent) clsHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
					clsHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
					clsHeader.gAddItem("70", "Planumsatz", wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
					if (bPercent) clsHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
					break;
			}
			clsHeader.gbTranslateDescriptions(oClientInfo, "", "*");

			oHeader = clsHeader;
			return oHeader;
		}
    
		/// <summary>
		/// Liefert Datensatz fuer Reportausgabe
		/// </summary>
		public Sys.Data.Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage) 
		{
			Sys.Data.Recordset rsBody;
			Sys.Data.Recordset rs;	
			Sys.Data.Recordset rs2;			
			string sQuery;			
			int lPageSize;
			string sCompareValues;
			string sCompareMode;
            string sMultiplier;
			
			sQuery = "";
			lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
			sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
            // Either empty or a " * factor" suffix, appended inside each turnover CONVERT so the
            // sum is converted before it is cast to Money.
            sMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

			// Values other than 0, 1 and 2 leave sQuery empty.
			switch(sCompareValues)
			{
				case "0":
					sQuery = "SELECT Period,PeriodDesc,  CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", 0) + ") ) AS SumQuantity, CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", 0) +") " + sMultiplier +") AS SumTurnover FROM tdPeriods WHERE " + msGetPeriodClause(oClientInfo, sParams, false, false) + " ORDER BY Period";
					break;
                case "1":
				case "2":
	                // Convert.ToInt16(sCompareValues) passes 1 or 2 straight through as the
	                // msGetQuerySub mode: 1 shifts to previous-year periods, 2 switches to the
	                // budget table.
	                sQuery = "SELECT Period,PeriodDesc,  CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", 0) + ") ) AS SumQuantity, CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", Convert.ToInt16(sCompareValues)) + ") ) AS SumQuantityBudget,";
	                // The Comp columns are selected as zero so the recordset carries them; the
	                // loop below overwrites them row by row.
	                if (sCompareMode != "0")  sQuery += " CONVERT(Money,0.0) AS CompQuantity,";

	                sQuery +=  " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", 0) +") " + sMultiplier +") AS SumTurnover, CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", Convert.ToInt16(sCompareValues)) +") " + sMultiplier +") AS SumTurnoverBudget";
		            if (sCompareMode != "0")  sQuery +=  ", CONVERT(Money,0.0) AS CompTurnover";

					sQuery +=" FROM tdPeriods WHERE "+ msGetPeriodClause(oClientInfo, sParams, false, false) + " ORDER BY Period";
                    break;
			}

			rs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sQuery);

			// Percentages are computed in C# on the fetched rows, so only the rows of the
			// requested page are touched.
			if (sCompareValues != "0" && sCompareMode != "0")
			{
				// With lPage -1 the loop works on a copy made by DataTools.grsCopyRecordset
				// instead of on the fetched recordset.
				if(lPage == -1)
				{
					rs2 = DataTools.grsCopyRecordset(rs);
					rs = null;
					rs = rs2;
				}
				while(rs.EOF == false)
				{
					rs.get_Fields("CompQuantity").Value = mcCompare(rs.get_Fields("SumQuantity").cValue, rs.get_Fields("SumQuantityBudget").cValue, sCompareMode);
					rs.get_Fields("CompTurnover").Value = mcCompare(rs.get_Fields("SumTurnover").cValue, rs.get_Fields("SumTurnoverBudget").cValue, sCompareMode);
					rs.MoveNext();
				}
				// The loop leaves the cursor at EOF, so it is rewound before the recordset is
				// handed back.
				rs.MoveFirst();
			}

			rsBody = rs;
			return rsBody;
		}

		/// <summary>
		/// Liefert Zusatfuss fuer Selektionsbreich
		/// </summary>
		public wfIRptInterface.clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam) 
		{
			wfIRptInterface.clsRptFooter oFooter;
			wfIRptInterface.clsRptFooter clsFooter;
			Sys.Data.Recordset rs;
			Sys.Data.Recordset rs2 = null;			
			string sQuery;		
			string sCompareValues;
			string sCompareMode;
            string sMultiplier;

			sQuery = "";
			sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
			sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
            sMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

			// Totals are summed directly over the statistics table for the year's PurchasePeriod
			// range rather than added from the body rows, so the footer covers all pages.
			sQuery = "SELECT CONVERT(Money,SUM(Quantity) ) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sMultiplier +") AS SumTurnover FROM tdStatPurchaseProducts AS tdSub " +
						" WHERE " + msGetPeriodClause(oClientInfo, sParams, true, false) + msGetClauseSub(oClientInfo, sParams);
			rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQuery);
			
			if (sCompareValues != "0")
			{
				// Previous-year totals reuse the statistics table with bPrevYear set, shifting the
				// range back one year. Plan totals read QuantityBudget and TurnoverBudget for the
				// current year but alias them as SumQuantity and SumTurnover, so the reads below
				// are the same for both cases.
				if (sCompareValues == "1") sQuery = "SELECT CONVERT(Money,SUM(Quantity) ) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sMultiplier +") AS SumTurnover FROM tdStatPurchaseProducts AS tdSub " +
						" WHERE " + msGetPeriodClause(oClientInfo, sParams, true, true) + msGetClauseSub(oClientInfo, sParams);
				else sQuery = "SELECT CONVERT(Money,SUM(QuantityBudget) ) AS SumQuantity, CONVERT(Money,SUM(TurnoverBudget) " + sMultiplier +") AS SumTurnover FROM tdBudgetPurchaseProducts AS tdSub " +
						" WHERE " + msGetPeriodClause(oClientInfo, sParams, true, false) + msGetClauseSub(oClientInfo, sParams);
				rs2 = DataMethods.grsGetDBRecordsetDirect(oClientInfo, (sQuery));
			}

			// The first two cells sit under Periode and Bezeichnung; the value cells follow the
			// header order of quantity, comparison quantity, %, turnover, comparison turnover, %.
			clsFooter = new wfIRptInterface.clsRptFooter();
			clsFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
			clsFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
			clsFooter.gAddItem(StringFunctions.Format(rs.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
			// rs2 is only filled and only read when a comparison is selected.
			if (sCompareValues != "0")
			{				
				clsFooter.gAddItem(StringFunctions.Format(rs2.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
				if (sCompareMode != "0") clsFooter.gAddItem(StringFunctions.Format(mcCompare(rs.get_Fields("SumQuantity").cValue, rs2.get_Fields("SumQuantity").cValue, sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
			}
			clsFooter.gAddItem(StringFunctions.Format(rs.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
			if (sCompareValues != "0")
			{
				clsFooter.gAddItem(StringFunctions.Format(rs2.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
				if (sCompareMode != "0") clsFooter.gAddItem(StringFunctions.Format(mcCompare(rs.get_Fields("SumTurnover").cValue, rs2.get_Fields("SumTurnover").cValue, sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
			}

			oFooter = clsFooter;
			return oFooter;
		}

		/// <summary>
		/// Berechnet die Seitenanzahl des Reports (0=unbestimmt)
		/// </summary>
		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText) 
		{			
			// Counts the chosen year's periods and rounds up: 13 periods at page size 10 give (12
			// / 10) + 1 = 2 pages; no periods give 0.
			int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			int lCount = DataMethods.glGetDBCount(oClientInfo, "tdPeriods", msGetPeriodClause(oClientInfo, sParams, false, false));

			if(lCount > 0)
				return (((lCount - 1) / lPageSize) + 1);
			else
				return 0;
		}

		/// <summary>
		/// Liefert Zusatfuss fuer Selektionsbreich pro Gruppe
		/// </summary>
		public wfIRptInterface.clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue) 
		{
			// GroupFooter wird nicht genutzt
			return null;
		}

		/// <summary>
		/// Builds a year range on the period codes; for year 2024 it returns Period&gt;=2024000 AND
		/// Period&lt;2025000. bPurchasePeriods switches the column to PurchasePeriod for queries on
		/// the statistics tables, and bPrevYear moves the range back one year.
		/// </summary>
		private string msGetPeriodClause(ClientInfo oClientInfo, string sParams, bool bPurchasePeriods, bool bPrevYear)
		{
			int lYear;

			lYear = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboYear", ""));

            if (bPrevYear) lYear--;
            
			if (bPurchasePeriods)
				return " PurchasePeriod>=" + lYear + "000 AND PurchasePeriod<" + (lYear + 1) + "000";
			else
				return " Period>="+ lYear + "000 AND Period<" + (lYear + 1) + "000";
		}

		/// <summary>
		/// Liefert Datensatz fuer Summen bzw. Vergleichsdaten
		/// </summary>
		private string msGetQuerySub(ClientInfo oClientInfo, string sParams, string sField, short nMode)	
		{
			string sRetVal, sTable;			
					
			if (nMode == 2)
			{
				sField += "Budget";
				sTable = "tdBudgetPurchaseProducts";
			}
			else
			{
				sTable = "tdStatPurchaseProducts";
			}
			
			sRetVal = " SELECT SUM(" + sField +") FROM " + sTable + " AS tdSub";
			
			// PurchasePeriod+1000 moves a statistics period forward one year, so outer Period
			// 2024005 matches PurchasePeriod 2023005 and last year's value appears beside this
			// year's period.
			if(nMode == 1)
				sRetVal += " WHERE tdPeriods.Period = tdSub.PurchasePeriod+1000 ";
			else
				sRetVal += " WHERE tdPeriods.Period = tdSub.PurchasePeriod ";

			// The filter begins with AND because it extends the WHERE above.
			sRetVal += msGetClauseSub(oClientInfo, sParams);
			return sRetVal;

		}

		/// <summary>
		/// Liefert gemeinsame Teil der Select-Abfragen		 
		/// </summary>		
		private string msGetClauseSub(ClientInfo oClientInfo, string sParams)
		{
			int lProductID;
			string sRetVal = "";

			lProductID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtProduct", Convert.ToString(0)));
			
			// Product ID 0 means no product filter.
			if (lProductID != 0)
				sRetVal = " AND tdSub.ProductID = " + lProductID;

			// Unless chkAllDivisions is set, only the client's current division is counted.
			if(XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
				sRetVal = sRetVal + " AND tdSub.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr;

			return sRetVal;
		}	

		/// <summary>
        /// Gibt den zusaetzlichen SQL-Ausdruck zur Berechnung unterschiedlicher Waehrungen zurueck
		/// </summary>
		private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
		{
            string sCurrency;
            string sInternalCurrency;
            int period;
            sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
		    period = oClientInfo.oClientProperties.lCurrentPeriod;
		    sInternalCurrency = Currencies.gsCurrUnitInternal(oClientInfo, period);
            if (sCurrency == sInternalCurrency) return "";
            else return " * " + Sys.Tools.DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, period, sInternalCurrency, 0, sCurrency, 0));
		}

		/// <summary>
		/// Vergleichen, mit Rechenmethoden
		/// </summary>
		private decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode)
		{
			try 
			{
                switch (sCompareMode)
                {
                    case "1":
                        return ((cData *new decimal(100.0)) / cDataComp);
                    case "2":
                        return (((cData - cDataComp) * new decimal(100.0)) / cDataComp);
                }
			} 
			catch 
			{
			}
			return 0;
		}		
	}
}
