/*
 * Builds a paged purchase report of quantity and turnover per product group in a chosen currency,
 * optionally set against a comparison period of actual figures or against budget figures. The
 * report host passes every setting as an XML parameter string, and each public method reads the
 * fields it needs again. Caption, header, body, page count and footer therefore agree only because
 * they all switch on the same cboCompareValues and cboCompareMode values. msGetClause builds the
 * WHERE text shared by body, page count and footer, and msGetCurrencyMultiplier supplies the
 * factor placed inside every turnover sum. Header and footer cells must line up column by column,
 * including the optional quantity and percentage columns.
 */
using System;
using System.Text.RegularExpressions;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Reporting.PurchaseStat
{	
	/// <summary>
	/// Holds no fields, so every interface call works only from the client info and the parameter
	/// string it is given.
	/// </summary>
	public class TurnoverProGr : dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
	{
		
		/// <summary>
		/// Builds the caption from the translated title, the main period range, an optional second
		/// line naming the comparison kind and range, and the currency with its rate.
		/// </summary>
		public string gsGetRptCaption(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			string sPeriodFrom;
			string sPeriodTo;
			string sCompValues; // statistischer Vergleich
			
			// Berichtsbeschriftung
			string sCaption = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Artikelgruppenumsätze im Einkauf");
			sPeriodFrom = XmlFunctions.gsGetXMLText(sParams, "cboPeriodFrom");
			sPeriodTo = XmlFunctions.gsGetXMLText(sParams, "cboPeriodTo");
			sCaption = sCaption + Period.gsGetPeriodsCaption(oClientInfo, DataTypeFunctions.glCInt(sPeriodFrom), DataTypeFunctions.glCInt(sPeriodTo));
			sCompValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
			// "0" means no comparison, so only the main period appears in the caption.
			if (sCompValues != "0")
			{
				sPeriodFrom = XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodFrom");
				sPeriodTo = XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodTo");
				sCaption = sCaption + "<BR>";
				// Only "1" is labelled as actual values; any other non-zero value is labelled as
				// plan values.
				if (sCompValues == "1")
					sCaption = sCaption + " " + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Istwerten");
				else
					sCaption = sCaption + " " + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Planwerten");
				sCaption = sCaption + Period.gsGetPeriodsCaption(oClientInfo, DataTypeFunctions.glCInt(sPeriodFrom), DataTypeFunctions.glCInt(sPeriodTo));
			}
			//Währung
			string sCurrency, sRate;
			sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
			// The rate is looked up for the client's current period, not for the report period,
			// which matches the factor used in the SQL.
			sRate = dorrador.Sys.Main.Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency);
			sCaption = sCaption + " (" + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
			// Without rate information the caption ends with just the currency, e.g. "(in EUR )".
			if (sRate.bIsNotNullOrEmpty())
			{
				sCaption = sCaption + " - " + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sRate;
			}
			sCaption = sCaption + " )";

			return sCaption;
		}
		
		
		/// <summary>
		/// Returns an empty string for every info-string request.
		/// </summary>
		public string gsGetRptInfoString(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			return "";
		}
		
		
		/// <summary>
		/// Column layout depends on the comparison kind; any cboCompareValues other than 0, 1 or 2
		/// adds no columns at all.
		/// </summary>
		public clsRptHeader goGetRptHeader(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oHeader;
			// Percentage columns appear only when a comparison mode is chosen, matching the
			// CompQuantity and CompTurnover columns the body adds in the same case.
			bool bTimeValues = (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0") != "0");
			oHeader = new clsRptHeader();
			switch (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0"))
			{
			    case "0":
			        oHeader.gAddItem("100", "Artikelgruppe", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
			        oHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
			        // Quantity columns take their style from the SingleQuantities property; the
			        // footer writes quantity cells under the matching condition through
			        // mbQuantity.
			        oHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, nStyles: mnQuantityStyle(oClientInfo));
			        oHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			        break;
			    case "1":
			        oHeader.gAddItem("70", "ArtikelGr", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
			        oHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
			        oHeader.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, nStyles: mnQuantityStyle(oClientInfo));
			        oHeader.gAddItem("70", "Vergl.Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, nStyles: mnQuantityStyle(oClientInfo));
			        if (bTimeValues)
			            oHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, nStyles: mnQuantityStyle(oClientInfo));
			        oHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			        oHeader.gAddItem("70", "Vergl.Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			        if (bTimeValues)
			            oHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			        break;
			    case "2":
			        oHeader.gAddItem("70", "ArtikelGr", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
			        oHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
			        oHeader.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, nStyles: mnQuantityStyle(oClientInfo));
			        oHeader.gAddItem("70", "Planmenge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, nStyles: mnQuantityStyle(oClientInfo));
			        if (bTimeValues)
			            oHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, nStyles: mnQuantityStyle(oClientInfo));
			        oHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			        oHeader.gAddItem("70", "Planumsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			        if (bTimeValues)
			            oHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			        break;
			}
			// Descriptions are added as German keys and translated once after all columns exist.
			oHeader.gbTranslateDescriptions(oClientInfo);
			
			return oHeader;
		}
		
		
		/// <summary>
		/// Assembles one SELECT per comparison kind and fetches only the requested page; column
		/// order must match goGetRptHeader.
		/// </summary>
		public dorrador.Sys.Data.Recordset grsGetRptBody(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset recRptBody;
			int lPageSize;
			string sSQLSelect = "", sSQLFrom = "", sSQLWhere;
			string sGroupBY, sOrderBy = "";
			string sCompValues;
			string sConditions;
			string sComparisonMode;
			string sOwnCurrencyMultiplier;

			sSQLWhere = "";
			lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			sCompValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
			sComparisonMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
			
			// Each entry pairs a parameter field with a condition template using $1; this list
			// feeds the ON clause of the comparison join, and the same ranges are also applied in
			// the WHERE text by msGetClause.
			sConditions = "cboPeriodFrom:s.PurchasePeriod>=$1;cboPeriodTo:s.PurchasePeriod<=$1;cboComparePeriodFrom:b.PurchasePeriod>=$1;cboComparePeriodTo:b.PurchasePeriod<=$1";
			sGroupBY = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
			// cboOrder is spliced into ORDER BY, so only letters, digits, underscores, dots,
			// commas and spaces are accepted; anything else, including an empty value, falls back
			// to the group name.
			if (!Regex.IsMatch(sGroupBY, @"^[\w\.\, ]+$"))
				sGroupBY = "p.ProductGroupName";
			// Empty for the internal currency, otherwise a " * factor" suffix placed inside each
			// CONVERT around a turnover sum.
			sOwnCurrencyMultiplier = this.msGetCurrencyMultiplier(oClientInfo, sParams);

			switch (sCompValues)
			{
			    case "0":
			        sSQLSelect = "SELECT p.ProductGroupName AS EntityProductGroups, p.ProductGroupName, p.ProductGroupDesc, SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sOwnCurrencyMultiplier + ") AS SumTurnover";
			        sSQLFrom = "FROM tdStatPurchaseProductGroups AS s, tdProductGroups AS p";
			        // bComparePeriods false with bBody true takes the plain branch of msGetClause,
			        // which links s to p and restricts to the main period.
			        sSQLWhere = " WHERE " + msGetClause(oClientInfo, sParams, false, true);
			        sOrderBy = " GROUP BY p.ProductGroupName, p.ProductGroupDesc ORDER BY " + sGroupBY;
			        break;
			    case "1":
			    case "2":
			        sSQLSelect = "SELECT p.ProductGroupName AS EntityProductGroups, p.ProductGroupName, p.ProductGroupDesc, SUM(s.Quantity) AS SumQuantity, SUM(b.Quantity) AS SumQuantityBudget,";
			        switch (sComparisonMode)
			        {
			            case "1":
			                // Ratio mode: actual 150 against comparison 100 gives 150; a zero
			                // comparison sum yields NULL instead of a division error.
			                sSQLSelect += " CASE SUM(b.Quantity) WHEN 0 THEN NULL ELSE (SUM(s.Quantity)*100)/SUM(b.Quantity) END AS CompQuantity,";
			                break;
			            case "2":
			                // Deviation mode: 150 against 100 gives (150-100)*100/100 = 50; again
			                // NULL when the comparison sum is zero.
			                sSQLSelect += " CASE SUM(b.Quantity) WHEN 0 THEN NULL ELSE ((SUM(s.Quantity)-SUM(b.Quantity))*100)/SUM(b.Quantity) END AS CompQuantity,";
			                break;
			        }
			        sSQLSelect = sSQLSelect + " CONVERT(Money, SUM(s.Turnover) " + sOwnCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money, SUM(b.Turnover) " + sOwnCurrencyMultiplier + ") AS SumTurnoverBudget";
			        switch (sComparisonMode)
			        {
			            case "1":
			                sSQLSelect += ", CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE (SUM(s.Turnover)*100)/SUM(b.Turnover) END AS CompTurnover";
			                break;
			            case "2":
			                sSQLSelect += ", CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE ((SUM(s.Turnover)-SUM(b.Turnover))*100)/SUM(b.Turnover) END AS CompTurnover";
			                break;
			        }
			        // The full outer join keeps groups that have rows only in the main side or
			        // only in the comparison side; ISNULL picks whichever side exists to reach the
			        // group row.
			        sSQLFrom = "FROM tdProductGroups as p INNER JOIN (tdStatPurchaseProductGroups AS s FULL OUTER JOIN tdStatPurchaseProductGroups AS b ON (s.ProductGroup=b.ProductGroup AND s.DivisionNr=b.DivisionNr AND s.PurchasePeriod=b.PurchasePeriod";
			        // The period ranges are added to the ON clause, not only the WHERE, so that
			        // unmatched rows survive the outer join as NULL sides.
			        sSQLFrom = sSQLFrom.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sConditions, sParams)) + ")) ON p.ProductGroupName=ISNULL(s.ProductGroup, b.ProductGroup)";
			        sSQLWhere = " WHERE " + msGetClause(oClientInfo, sParams, true, true);
			        sOrderBy = " GROUP BY p.ProductGroupName, p.ProductGroupDesc ORDER BY " + sGroupBY;
			        break;
			    default:
			        // Ungültig
			        break;
			}
			
			// Budget comparison reuses the actual-comparison SQL by renaming the b columns and the
			// b table; b.Quantity and b.Turnover must appear only as those column references for
			// this text replacement to stay correct.
			if (sCompValues == "2")
			{
				sSQLSelect = dorrador.Sys.Tools.StringFunctions.Replace(sSQLSelect, "b.Quantity", "b.QuantityBudget");
				sSQLSelect = dorrador.Sys.Tools.StringFunctions.Replace(sSQLSelect, "b.Turnover", "b.TurnoverBudget");
				sSQLFrom = dorrador.Sys.Tools.StringFunctions.Replace(sSQLFrom, "tdStatPurchaseProductGroups AS b", "tdBudgetPurchaseProductGroups AS b");
			}

			// The query is paged by lPage and the reporting page size, the same size
			// glGetRptPageCount divides by.
			recRptBody = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQLSelect + " " + sSQLFrom + " " + sSQLWhere + " " + sOrderBy);
			
			return recRptBody;
		}

		
		/// <summary>
		/// Computes grand totals with separate queries instead of summing the paged body, so totals
		/// cover all pages.
		/// </summary>
		public clsRptFooter goGetRptFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			clsRptFooter oFooter;
			Recordset recTotal, recTotalComp = null;
			string sSQL;
			string sCompValues;
			string sComparisonMode;
			
			
			sCompValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
			sComparisonMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
			string strOwnCurrencyMultiplier = this.msGetCurrencyMultiplier(oClientInfo, sParams);
			
			// bBody false sends msGetClause to its plain branch, which filters the main period on
			// the unaliased PurchasePeriod.
			sSQL = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + strOwnCurrencyMultiplier + ") AS SumTurnover FROM tdStatPurchaseProductGroups AS s, tdProductGroups AS p WHERE " + msGetClause(oClientInfo, sParams, false, false);
			recTotal = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
			
			switch (sCompValues)
			{
			    case "1":
			        // Same table with the comparison period range, chosen by bComparePeriods true.
			        sSQL = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + strOwnCurrencyMultiplier + ") AS SumTurnover FROM tdStatPurchaseProductGroups AS s, tdProductGroups AS p WHERE " + msGetClause(oClientInfo, sParams, true, false);
			        recTotalComp = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
			        break;
			    case "2":
			        // Budget totals alias the budget table as s so msGetClause's s.ProductGroup
			        // and s.DivisionNr conditions still apply.
			        sSQL = "SELECT SUM(QuantityBudget) AS SumQuantity, CONVERT(Money,SUM(TurnoverBudget) " + strOwnCurrencyMultiplier + ") AS SumTurnover FROM tdBudgetPurchaseProductGroups AS s, tdProductGroups AS p WHERE " + msGetClause(oClientInfo, sParams, true, false);
			        recTotalComp = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
			        break;
			}
			
			oFooter = new clsRptFooter();
			// The first two cells sit under the group and description columns, with "Gesamt" under
			// the description.
			oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			oFooter.gAddItem(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			// Quantity cells are written only when mbQuantity is true, keeping the footer aligned
			// with the header's quantity columns.
			if(mbQuantity(oClientInfo))
			{
				oFooter.gAddItem(StringFunctions.Format(recTotal.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
				if (sCompValues != "0")
				{
					oFooter.gAddItem(StringFunctions.Format(recTotalComp.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
					// The percentage comes from mcCompare, so a zero comparison total shows 0.00
					// here, while body rows show NULL.
					if (sComparisonMode != "0")
						oFooter.gAddItem(StringFunctions.Format(mcCompare(recTotal.get_Fields("SumQuantity").cValue, recTotalComp.get_Fields("SumQuantity").cValue, sComparisonMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
				}
			}
			oFooter.gAddItem(StringFunctions.Format(recTotal.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			if (sCompValues != "0")
			{
				oFooter.gAddItem(StringFunctions.Format(recTotalComp.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
				if (sComparisonMode != "0")
					oFooter.gAddItem(StringFunctions.Format(mcCompare(recTotal.get_Fields("SumTurnover").cValue, recTotalComp.get_Fields("SumTurnover").cValue, sComparisonMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			}


			return oFooter;
		}


		/// <summary>
		/// Counts distinct product groups with the same joins and filters as the body, then
		/// converts the count to a number of pages.
		/// </summary>
		public int glGetRptPageCount(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int lPageSize;
			string sSQLSelect = "";
			string sSQLFrom = "";
			string sSQLWhere;
			string sCompValues;
			Recordset recQuery;
			int lSetCount;
			string sConditions;

			sSQLWhere = "";
			sCompValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
			lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			sConditions = "cboPeriodFrom:s.PurchasePeriod>=$1;cboPeriodTo:s.PurchasePeriod<=$1;cboComparePeriodFrom:b.PurchasePeriod>=$1;cboComparePeriodTo:b.PurchasePeriod<=$1";

			switch (sCompValues)
			{
			    case "0":
			        sSQLSelect = "SELECT COUNT(DISTINCT p.ProductGroupName)";
			        sSQLFrom = "FROM tdStatPurchaseProductGroups AS s, tdProductGroups AS p";
			        sSQLWhere = " WHERE " + msGetClause(oClientInfo, sParams, false, true);
			        break;
			    case "1":
			        sSQLSelect = "SELECT COUNT(DISTINCT p.ProductGroupName)";
			        sSQLFrom = "FROM tdProductGroups as p INNER JOIN (tdStatPurchaseProductGroups AS s FULL OUTER JOIN tdStatPurchaseProductGroups AS b ON (s.ProductGroup=b.ProductGroup AND s.DivisionNr=b.DivisionNr AND s.PurchasePeriod=b.PurchasePeriod";
			        sSQLFrom = sSQLFrom.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sConditions, sParams)) + ")) ON p.ProductGroupName=ISNULL(s.ProductGroup, b.ProductGroup)";
			        sSQLWhere = " WHERE " + msGetClause(oClientInfo, sParams, true, true);
			        break;
			    case "2":
			        sSQLSelect = "SELECT COUNT(DISTINCT p.ProductGroupName)";
			        sSQLFrom = "FROM tdProductGroups as p INNER JOIN (tdStatPurchaseProductGroups AS s FULL OUTER JOIN tdBudgetPurchaseProductGroups AS b ON (s.ProductGroup=b.ProductGroup AND s.DivisionNr=b.DivisionNr AND s.PurchasePeriod=b.PurchasePeriod";
			        sSQLFrom = sSQLFrom.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sConditions, sParams)) + ")) ON p.ProductGroupName=ISNULL(s.ProductGroup, b.ProductGroup)";
			        sSQLWhere = " WHERE " + msGetClause(oClientInfo, sParams, true, true);
			        break;
			    default:
			        // Ungültig
			        break;
			}

			recQuery = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQLSelect + " " + sSQLFrom + " " + sSQLWhere);
			
			lSetCount = DataTypeFunctions.glCInt(recQuery.get_Fields(0).Value);
			recQuery.Close();
			recQuery = null;
			// Ceiling division: 45 groups with page size 20 give 44/20+1 = 3 pages, 40 give
			// 39/20+1 = 2, and 0 gives 0.
			if (lSetCount > 0)
				return ((lSetCount - 1)/lPageSize + 1);
			else
				return 0;
			
		}
		
		
		/// <summary>
		/// Returns null, so the report has no group footers.
		/// </summary>
		public clsRptFooter goGetRptGroupFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}


		/// <summary>
		/// Builds the WHERE text. bComparePeriods with bBody produces the outer-join conditions on
		/// s and b; otherwise it produces the plain s-to-p link, with bComparePeriods choosing
		/// between the comparison range and the main range.
		/// </summary>
		private string msGetClause(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, bool bComparePeriods, bool bBody)
		{
			string sClause;
			string sConditions;
			string strProductGroup;

			// FilterClause may refer to tdProductGroups by name, but every query here aliases it
			// as p, so that prefix is rewritten.
			sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
			//der Prefix für tdProductGroups ist immer p.
			sClause = dorrador.Sys.Tools.StringFunctions.Replace(sClause, "tdProductGroups.", "p.");
			
			strProductGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
			if (strProductGroup.bIsNotNullOrEmpty())
			{
				// Without chkSubGroups only the selected group is matched exactly.
				if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
					sClause = sClause.gsClauseAnd("p.ProductGroupName=" + strProductGroup.gs2Sql());
				else
				{
					// With chkSubGroups the selected group's ProductGroupTree value is used as a
					// LIKE prefix, so every group whose tree starts with it is included; an empty
					// tree value falls back to the exact match.
					string sMatchClause = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + strProductGroup.gs2Sql());
					if (sMatchClause.bIsNotNullOrEmpty()) sClause = sClause.gsClauseAnd("p.ProductGroupName IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sMatchClause + "%").gs2Sql() + ")");
					else sClause = sClause.gsClauseAnd("p.ProductGroupName=" + strProductGroup.gs2Sql());
				}
			}
			
			// Both operands of & are plain bools, so this is true only for body and page-count
			// queries in comparison mode.
			if (bComparePeriods & bBody)
			{
				sConditions = "cboPeriodFrom:s.PurchasePeriod>=$1;cboPeriodTo:s.PurchasePeriod<=$1";
				// OR s.PurchasePeriod IS NULL keeps outer-join rows that exist only on the
				// comparison side; the second argument tells gsClauseAnd whether any main range
				// was built.
				sClause = sClause.gsClauseAnd("((" + XmlFunctions.gsBuildClauseFromXML(sConditions, sParams) + ") OR s.PurchasePeriod IS NULL)", XmlFunctions.gsBuildClauseFromXML(sConditions, sParams).bIsNotNullOrEmpty());
				sConditions = "cboComparePeriodFrom:b.PurchasePeriod>=$1;cboComparePeriodTo:b.PurchasePeriod<=$1";
				sClause = sClause.gsClauseAnd("((" + XmlFunctions.gsBuildClauseFromXML(sConditions, sParams) + ") OR b.PurchasePeriod IS NULL)", XmlFunctions.gsBuildClauseFromXML(sConditions, sParams).bIsNotNullOrEmpty());
				// Unless chkAllDivisions is set, both sides are limited to the client's division,
				// again allowing a NULL side from the outer join.
				if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
				{
					sClause = sClause.gsClauseAnd("(s.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr + " OR s.DivisionNr IS NULL)");
					sClause = sClause.gsClauseAnd("(b.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr + " OR b.DivisionNr IS NULL)");
				}
			}
			else
			{
				// Plain branch: links the statistics rows aliased s to their product group, since
				// these queries list both tables without a JOIN.
				sClause = sClause.gsClauseAnd("(s.ProductGroup=p.ProductGroupName)");
				// Footer comparison totals use the comparison range on the unaliased
				// PurchasePeriod column.
				if (bComparePeriods)
					sConditions = "cboComparePeriodFrom:PurchasePeriod>=$1;cboComparePeriodTo:PurchasePeriod<=$1";
				else
					sConditions = "cboPeriodFrom:PurchasePeriod>=$1;cboPeriodTo:PurchasePeriod<=$1";
				
				sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sConditions, sParams));
				// Division restriction on s only, as the plain branch has no b table.
				if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
					sClause = sClause.gsClauseAnd("s.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);
			}

			return sClause;
		}
		
		/// <summary>
		/// gibt den Multiplikator für die abweichende Währung zurück
		/// </summary>
		private string msGetCurrencyMultiplier(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			string sCurrency = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
			string sInternalCurrency = dorrador.Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);
			
			// A factor such as 1.1 turns CONVERT(Money,SUM(Turnover)) into
			// CONVERT(Money,SUM(Turnover) * 1.1); DataTypeFunctions.Str renders the factor for the
			// SQL text.
			if (sCurrency == sInternalCurrency) return "";
			else return " * " + DataTypeFunctions.Str(dorrador.Sys.Main.Currencies.gdCurrConvertMultiplier(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sInternalCurrency, 0, sCurrency, 0));
		}
		
		
		/// <summary>
		/// Footer counterpart of the SQL CASE expressions: "1" gives cData*100/cDataComp, "2" gives
		/// the deviation; division by zero throws on decimal and is caught, so it and any other
		/// mode return 0.
		/// </summary>
		private decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode)
		{
			try
			{
				switch (sCompareMode)
				{
				    case "1":
				        return (cData*100)/cDataComp;
				    case "2":
				        return (cData - cDataComp)*100/cDataComp;
				}
			}
			catch{}
			return 0M;
		}
		
		
		private bool mbQuantity(dorrador.Sys.Data.ClientInfo oClientInfo)
		{
			// True when the SingleQuantities property is non-zero.
			if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'") != 0) return true;
			else return false;
		}
		
		
		private int mnQuantityStyle(dorrador.Sys.Data.ClientInfo oClientInfo)
		{
			// Returns 8 exactly when mbQuantity would return false, so the header's quantity style
			// and the footer's quantity cells follow the same property value.
			if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'") == 0) return 8;
			else return 0;
		}
	}
}
