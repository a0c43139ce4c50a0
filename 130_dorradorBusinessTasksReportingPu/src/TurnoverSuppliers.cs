/*
 * Builds a supplier purchase-turnover report for the reporting framework: the caption, the column
 * header, one page of per-supplier rows, a totals footer and the page count, all read from the
 * same XML parameter string. cboCompareValues chooses plain figures ("0"), a comparison with
 * actual values of a second period range ("1"), or a comparison with budget values ("2").
 * cboCompareMode adds a ratio ("1") or a percent difference ("2") column. Body and page count
 * share msGetClause for filters, groups, divisions and permissions, and body and footer share
 * msGetCurrencyMultiplier for currency conversion. Header and footer add their items in the order
 * of the body's value columns, so a column added in one place needs the matching change in the
 * others.
 */
using System;
using System.Text.RegularExpressions;
using System.Data.Common;

using dorrador.Sys;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Permissions;
using static dorrador.Sys.Main.PublicEnums;
using static dorrador.Sys.Data.PublicEnums;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.PurchaseStat
{
	public class TurnoverSuppliers: IRptInterface
	{
        /// <summary>
        /// Joins the translated title, the main period range, an optional second line with the
        /// comparison range, and the currency with its rate. For example, compare value "2" adds a
        /// "&lt;BR&gt;" break, the plan-values phrase and the captions for cboComparePeriodFrom/To.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sCaption;
            string sTemp, sCurr;
            string sPeriodFrom, sPeriodTo;

            sCaption = Dictionary.gsTranslate(oClientInfo, "Lieferantenumsätze");

            // von/bis in caption
            sPeriodFrom = XmlFunctions.gsGetXMLText(sParams, "cboPeriodFrom");
            sPeriodTo = XmlFunctions.gsGetXMLText(sParams, "cboPeriodTo");
            // Any value other than "0" counts as a comparison; "1" means actual values, and every
            // other value is shown as plan values.
            sTemp = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            sCaption += Period.gsGetPeriodsCaption(oClientInfo, DataTypeFunctions.glCInt(sPeriodFrom), DataTypeFunctions.glCInt(sPeriodTo));

            // mit Szenario
            if (sTemp != "0")
            {
                sPeriodFrom = XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodFrom");
                sPeriodTo = XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodTo");

                sCaption += "<BR>";

                if (sTemp == "1")
                    sCaption += " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Istwerten");
                else
                    sCaption += " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Planwerten");

                sCaption += Period.gsGetPeriodsCaption(oClientInfo, DataTypeFunctions.glCInt(sPeriodFrom), DataTypeFunctions.glCInt(sPeriodTo));

            }

            // Währung
            sCurr = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            // The rate is looked up for the client's current period, not for the report periods;
            // an empty result leaves out the rate part of the caption.
            sTemp = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurr, 0);

            sCaption += " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurr;
            if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sTemp))
                sCaption += " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sTemp;
            sCaption += " )";

            return sCaption;
        }

        // Caption Zeilen
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
        {
            // No info strings are produced for this report.
            return "";
        }

		/// <summary>
		/// Builds the header: supplier number, short name and e-mail, followed by the value columns
		/// for the chosen compare value. The percent columns appear only when cboCompareMode is not
		/// "0", in line with the CompQuantity and CompTurnover columns of the body query.
		/// </summary>
		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oHeaderRow;
			bool bComparePerc;

			bComparePerc = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode",  "0") != "0";

			oHeaderRow = new clsRptHeader();
			oHeaderRow.gAddItem("100", "Lieferantennr", wfEnumAligns.eftALeft);
			oHeaderRow.gAddItem("*", "Kurzbezeichnung", wfEnumAligns.eftALeft);
			oHeaderRow.gAddItem("120", "E-Mail", wfEnumAligns.eftALeft, "", 0);

			// An unrecognised compare value adds no value columns, which leaves only the three
			// supplier columns.
			switch (XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0"))
			{
				case "0":
					oHeaderRow.gAddItem("100", "Menge", wfEnumAligns.eftARight, "", mnQuantityStyle(oClientInfo));
					oHeaderRow.gAddItem("100", "Umsatz", wfEnumAligns.eftARight);
					break;
				case "1":
					oHeaderRow.gAddItem("70", "Menge", wfEnumAligns.eftARight, "", mnQuantityStyle(oClientInfo));
					oHeaderRow.gAddItem("70", "Vergl.Menge", wfEnumAligns.eftARight, "", mnQuantityStyle(oClientInfo));
					if (bComparePerc) oHeaderRow.gAddItem("60", "%", wfEnumAligns.eftARight, "", mnQuantityStyle(oClientInfo));
					oHeaderRow.gAddItem("70", "Umsatz", wfEnumAligns.eftARight);
					oHeaderRow.gAddItem("70", "Vergl.Umsatz", wfEnumAligns.eftARight);
					if (bComparePerc) oHeaderRow.gAddItem("60", "%", wfEnumAligns.eftARight);
					break;
				case "2":
					oHeaderRow.gAddItem("70", "Menge", wfEnumAligns.eftARight, "", mnQuantityStyle(oClientInfo));
					oHeaderRow.gAddItem("70", "Planmenge", wfEnumAligns.eftARight, "", mnQuantityStyle(oClientInfo));
					if (bComparePerc) oHeaderRow.gAddItem("60", "%", wfEnumAligns.eftARight, "", mnQuantityStyle(oClientInfo));
					oHeaderRow.gAddItem("70", "Umsatz", wfEnumAligns.eftARight);
					oHeaderRow.gAddItem("70", "Planumsatz", wfEnumAligns.eftARight);
					if (bComparePerc) oHeaderRow.gAddItem("60", "%", wfEnumAligns.eftARight);
					break;
			}

			oHeaderRow.gbTranslateDescriptions(oClientInfo);

			return oHeaderRow;
		}


        /// <summary>
        /// Returns page lPage of the per-supplier rows, using the reporting page size from the
        /// settings. An unrecognised compare value leaves the SQL string empty.
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rsData;
			int lPageSize;
            string sSQL, sCompare, sCompareMode, sOrder, sCurrMultiplier;

			lPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
			
			sCompare = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues",  "0");
			sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode",  "0");
			sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "SupplierNumber");
			// sOrder is spliced into the SQL as text, so only letters, digits, underscore, dot,
			// comma and space are accepted; anything else falls back to SupplierNumber.
			if (sOrder == null || !Regex.IsMatch(sOrder, @"^[A-Za-z0-9_., ]+$"))
				sOrder = "SupplierNumber";
			sCurrMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

			// Each entry pairs a parameter with a condition in which $1 stands for its value. The
			// resulting conditions go into the ON clause of the outer join below, so s and b rows
			// are cut to their own period ranges before they are matched.
			string sClient = "cboPeriodFrom:s.PurchasePeriod>=$1;cboPeriodTo:s.PurchasePeriod<=$1;cboComparePeriodFrom:b.PurchasePeriod>=$1;cboComparePeriodTo:b.PurchasePeriod<=$1";

            switch (sCompare)
            {
                case "0":
                    // In plain mode the three tables are comma-joined; the join conditions and the
                    // period filter come from the detail branch of msGetClause.
                    sSQL = "SELECT c.SupplierID AS EntitySuppliers, c.SupplierNumber, a.Matchcode, a.EMail, " +
                        " SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrMultiplier + ") AS SumTurnover " +
                        " FROM tdStatPurchaseSuppliers AS s, tdSuppliers AS c, tdAddresses AS a WHERE " +
                        msGetClause(oClientInfo, sParams, false, true) + " GROUP BY" +
                    " c.SupplierID, c.SupplierNumber, a.Matchcode, a.EMail ORDER BY " + sOrder;
                    break;
                case "1":
                case "2":
                    // In compare mode s holds the report-period rows and b holds the comparison
                    // rows of the same supplier, division and period.
                    sSQL = "SELECT c.SupplierID AS EntitySuppliers, c.SupplierNumber, a.Matchcode, a.EMail, " +
                    " SUM(s.Quantity) AS SumQuantity, SUM(b.Quantity) AS SumQuantityBudget,";

                    switch (sCompareMode)
                    {
                        case "1":
                            // The ratio is in percent. The CASE returns NULL when the comparison
                            // sum is 0, which prevents division by zero. For example, 150 against
                            // 120 gives 125.
                            sSQL += " CASE SUM(b.Quantity) WHEN 0 THEN NULL ELSE (SUM(s.Quantity)*100)/SUM(b.Quantity) END AS CompQuantity,";
                            break;
                        case "2":
                            // The percent difference: 150 against 120 gives (150-120)*100/120 =
                            // 25; 100 against 120 gives about -16.7.
                            sSQL += " CASE SUM(b.Quantity) WHEN 0 THEN NULL ELSE ((SUM(s.Quantity)-SUM(b.Quantity))*100)/SUM(b.Quantity) END AS CompQuantity,";
                            break;
                    }

                    sSQL += " CONVERT(Money, SUM(s.Turnover) " + sCurrMultiplier + ") AS SumTurnover, CONVERT(Money, SUM(b.Turnover) " + sCurrMultiplier + ") AS SumTurnoverBudget";

                    switch (sCompareMode)
                    {
                        case "1":
                            sSQL += ", CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE (SUM(s.Turnover)*100)/SUM(b.Turnover) END AS CompTurnover";
                            break;
                        case "2":
                            sSQL += ", CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE ((SUM(s.Turnover)-SUM(b.Turnover))*100)/SUM(b.Turnover) END AS CompTurnover";
                            break;
                    }

                    // The full outer join keeps suppliers that have rows on only one side. Because
                    // of this, ISNULL in the ON clause picks whichever side supplies the supplier
                    // id.
                    sSQL += " FROM (tdAddresses AS a INNER JOIN tdSuppliers as c ON a.AddressID=c.AddressID) INNER JOIN" +
                        " (tdStatPurchaseSuppliers AS s FULL OUTER JOIN tdStatPurchaseSuppliers AS b ON" +
                            " (s.SupplierID=b.SupplierID AND s.DivisionNr=b.DivisionNr AND" +
                            " s.PurchasePeriod=b.PurchasePeriod";
                    // The period conditions are ANDed inside the still-open ON parenthesis; the
                    // two closing parentheses follow afterwards.
                    sSQL = DataTools.gsClauseAnd(sSQL, XmlFunctions.gsBuildClauseFromXML(sClient, sParams)) + ")) " +
                        "ON c.SupplierID=ISNULL(s.SupplierID, b.SupplierID) WHERE " +
                        msGetClause(oClientInfo, sParams, true, true) + " GROUP BY" +
                        " c.SupplierID, c.SupplierNumber, a.Matchcode, a.EMail " +
                        " ORDER BY " + sOrder;
                    break;
                default:
                    sSQL = "";
                    break;
            }
			
			// For budget comparison, plain text replacement turns the actual-versus-actual query
			// into actual-versus-budget: the b columns and the b table are renamed. A new b
			// reference added above must have a counterpart in the budget table or be covered by
			// these replacements.
			if (sCompare == "2")
			{
				sSQL = StringFunctions.Replace(sSQL, "b.Quantity", "b.QuantityBudget", true);
				sSQL = StringFunctions.Replace(sSQL, "b.Turnover", "b.TurnoverBudget", true);
				sSQL = StringFunctions.Replace(sSQL, "tdStatPurchaseSuppliers AS b", "tdBudgetPurchaseSuppliers AS b", true);
			}
			
            rsData = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);

            return rsData;
        }


        /// <summary>
        /// Computes the totals from separate aggregate queries rather than from the body rows: one
        /// query for the report period and, for "1" or "2", one for the comparison period. Neither
        /// query joins the two sides.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            clsRptFooter oFooterRow;
            Recordset rsData;
            Recordset rsDataComp = null;
            string sSQL, sCompare, sCompareMode, sCurrMultiplier;

            sCompare = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
            sCurrMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            // msGetClause with (false, false) uses the detail branch with the main period range.
            sSQL = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrMultiplier + ") AS SumTurnover FROM tdStatPurchaseSuppliers AS s, tdSuppliers AS c, tdAddresses AS a"
                + " WHERE " + msGetClause(oClientInfo, sParams, false, false);
            rsData = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

            switch (sCompare)
            {
                case "1":
                    sSQL = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrMultiplier + ") AS SumTurnover FROM tdStatPurchaseSuppliers AS s, tdSuppliers AS c, tdAddresses AS a "
                    + " WHERE " + msGetClause(oClientInfo, sParams, true, false);
                    rsDataComp = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
                    break;
                case "2":
                    // The budget columns are aliased to SumQuantity and SumTurnover, so the
                    // formatting code below reads both recordsets the same way.
                    sSQL = "SELECT SUM(QuantityBudget) AS SumQuantity, CONVERT(Money,SUM(TurnoverBudget) " + sCurrMultiplier + ") AS SumTurnover FROM tdBudgetPurchaseSuppliers AS s, tdSuppliers AS c, tdAddresses AS a"
                    + " WHERE " + msGetClause(oClientInfo, sParams, true, false);
                    rsDataComp = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
                    break;
            }

            oFooterRow = new clsRptFooter();
            // The three leading cells sit under the supplier number, short name and e-mail
            // columns, with "Gesamt" under the short name.
            oFooterRow.gAddItem("", wfEnumAligns.eftARight);
            oFooterRow.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfEnumAligns.eftARight);
            oFooterRow.gAddItem("", wfEnumAligns.eftARight);
            // Quantity totals are shown only when the SingleQuantities general property is
            // nonzero.
            if (mbQuantity(oClientInfo))
            {
                oFooterRow.gAddItem(StringFunctions.Format(rsData.get_Fields("SumQuantity").cValue, "#,##0.00"), wfEnumAligns.eftARight);
                if (sCompare != "0")
                {
                    oFooterRow.gAddItem(StringFunctions.Format(rsDataComp.get_Fields("SumQuantity").cValue, "#,##0.00"), wfEnumAligns.eftARight);

                    // The footer percentage is computed in C# by mcCompare with the same formulas
                    // as the SQL CASE. Where the SQL gives NULL for a zero comparison, mcCompare
                    // gives 0.
                    if (sCompareMode != "0")
                        oFooterRow.gAddItem(StringFunctions.Format(mcCompare(rsData.get_Fields("SumQuantity").cValue,
                    rsDataComp.get_Fields("SumQuantity").cValue, sCompareMode), "#,##0.00")
                    , wfEnumAligns.eftARight);
                }
            }
            oFooterRow.gAddItem(StringFunctions.Format(rsData.get_Fields("SumTurnover").cValue, "#,##0.00"), wfEnumAligns.eftARight);
            if (sCompare != "0")
            {
                oFooterRow.gAddItem(StringFunctions.Format(rsDataComp.get_Fields("SumTurnover").cValue, "#,##0.00"), wfEnumAligns.eftARight);
                if (sCompareMode != "0")
                    oFooterRow.gAddItem(StringFunctions.Format(mcCompare(rsData.get_Fields("SumTurnover").cValue,
                rsDataComp.get_Fields("SumTurnover").cValue, sCompareMode), "#,##0.00")
                , wfEnumAligns.eftARight);
            }

            return oFooterRow;
        }

        // Anzahl Seiten
		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int lPageSize, lPages;
			string sSQL, sCompare;

			sInfoText = "";
            sCompare = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
			lPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);

            string cClient = "cboPeriodFrom:s.PurchasePeriod>=$1;cboPeriodTo:s.PurchasePeriod<=$1;cboComparePeriodFrom:b.PurchasePeriod>=$1;cboComparePeriodTo:b.PurchasePeriod<=$1";

			switch (sCompare)
			{
				case "0":
					sSQL = "SELECT COUNT(DISTINCT c.SupplierID) FROM tdStatPurchaseSuppliers AS s, tdSuppliers AS c, tdAddresses AS a WHERE " + msGetClause(oClientInfo, sParams, false, true);
					break;
				case "1":
					sSQL = "SELECT COUNT(DISTINCT c.SupplierID) FROM tdSuppliers as c INNER JOIN" +
					" (tdStatPurchaseSuppliers AS s FULL OUTER JOIN tdStatPurchaseSuppliers AS b ON" +
					" (s.SupplierID=b.SupplierID AND s.DivisionNr=b.DivisionNr AND" +
					" s.PurchasePeriod=b.PurchasePeriod";
                    sSQL = DataTools.gsClauseAnd(sSQL, XmlFunctions.gsBuildClauseFromXML(cClient, sParams)) + ")) " +
					"ON c.SupplierID=ISNULL(s.SupplierID, b.SupplierID) WHERE " +
					msGetClause(oClientInfo, sParams, true, true);
					break;
                case "2":
                    // Unlike the body, the budget case names tdBudgetPurchaseSuppliers directly in
                    // the join instead of relying on text replacement.
                    sSQL = "SELECT COUNT(DISTINCT c.SupplierID) FROM tdSuppliers as c INNER JOIN" +
                    " (tdStatPurchaseSuppliers AS s FULL OUTER JOIN tdBudgetPurchaseSuppliers AS b ON" +
                    " (s.SupplierID=b.SupplierID AND s.DivisionNr=b.DivisionNr AND" +
                    " s.PurchasePeriod=b.PurchasePeriod";
                    sSQL = DataTools.gsClauseAnd(sSQL, XmlFunctions.gsBuildClauseFromXML(cClient, sParams)) + ")) " +
                    "ON c.SupplierID=ISNULL(s.SupplierID, b.SupplierID) WHERE " +
                    msGetClause(oClientInfo, sParams, true, true);
                    break;
                default:
                    sSQL = "";
                    break;
			}

			Recordset rsData = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
			// At this point lPages holds the supplier count, not the page count.
			lPages = DataTypeFunctions.glCInt(rsData.get_Fields(0).Value);
            rsData.Close();
			rsData = null;
			// Rounds up: 45 suppliers with a page size of 20 gives (44/20)+1 = 3 pages, and 40
			// gives (39/20)+1 = 2; no suppliers gives 0.
			if (lPages > 0)
				return ((lPages - 1) / lPageSize) + 1;
			else
				return 0;
		}

		/// <summary>
		/// This report has no group footers.
		/// </summary>
		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}


		/// <summary>
		/// Builds the WHERE clause. It is called with (true, true) for the outer-join queries of
		/// body and page count, (false, true) for plain body and page count, and (false, false) or
		/// (true, false) for the footer's main and comparison totals.
		/// </summary>
		private string msGetClause(ClientInfo oClientInfo, string sParams, bool bComparePeriods, bool bBody)
		{
			string sClause, sTemp, sTree;

			// FilterSettings
			sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
			// The filter clause refers to full table names; these are rewritten to the aliases c
			// and a used in every query here.
			sClause = StringFunctions.Replace(sClause, "tdSuppliers.", "c.", true);
			sClause = StringFunctions.Replace(sClause, "tdAddresses.", "a.", true);

			// Globaler Filter
			string sClient = "txtSupplierFromExt:SupplierNumber>='$1';txtSupplierToExt:SupplierNumber<='$1'";
			sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sClient, sParams));

			// Gruppe
			sTemp = XmlFunctions.gsGetXMLText(sParams, "cboSupplierGroup", "");
			if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sTemp))
			{
				// Without chkSubGroups only the exact group matches.
				if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "")))
				{
					sClause = DataTools.gsClauseAnd(sClause, "c.SupplierGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sTemp));
				}
				else
				{
					// With subgroups the group's tree value is looked up. Every group whose tree
					// value starts with it is matched, including the group itself. If no tree
					// value is found, the filter falls back to an exact match.
					sTree = DataMethods.gsGetDBValue(oClientInfo, "SupplierGroupTree", "tdSupplierGroups",
								"SupplierGroupName=" + dorrador.Sys.Data.Extensions.gs2Sql(sTemp), "", wfEnumDataSources.wfDataSourceData);
					if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sTree))
						sClause = DataTools.gsClauseAnd(sClause, "c.SupplierGroup IN (SELECT SupplierGroupName FROM tdSupplierGroups WHERE SupplierGroupTree LIKE " + dorrador.Sys.Data.Extensions.gs2Sql(sTree + "%") + ")");
					else
						sClause = DataTools.gsClauseAnd(sClause, "c.SupplierGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sTemp));
				}
			}

			//nicht für Details
			if (bComparePeriods && bBody)
			{
				// Period limits are already applied in the ON clause. Here a row must either fall
				// in range or have that side NULL, because the full outer join leaves s or b empty
				// for suppliers with values on one side only.
				sClient = "cboPeriodFrom:s.PurchasePeriod>=$1;cboPeriodTo:s.PurchasePeriod<=$1";
				sTemp = XmlFunctions.gsBuildClauseFromXML(sClient, sParams);
				sClause = DataTools.gsClauseAnd(sClause, "((" + sTemp + ") OR s.PurchasePeriod IS NULL)", dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sTemp));

				sClient = "cboComparePeriodFrom:b.PurchasePeriod>=$1;cboComparePeriodTo:b.PurchasePeriod<=$1";
				sTemp = XmlFunctions.gsBuildClauseFromXML(sClient, sParams);
				sClause = DataTools.gsClauseAnd(sClause, "((" + sTemp + ") OR b.PurchasePeriod IS NULL)", dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sTemp));

				// Without chkAllDivisions both sides are limited to the client's current division,
				// again allowing a NULL side.
				if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "")))
				{
					sClause = DataTools.gsClauseAnd(sClause, "(s.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString() + " OR s.DivisionNr IS NULL)");
					sClause = DataTools.gsClauseAnd(sClause, "(b.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString() + " OR b.DivisionNr IS NULL)");
				}
			}
			//Details, mit und ohne Vergleich
			else
			{
				// The detail branch joins by conditions instead of JOIN syntax. The only
				// statistics table is s, so PurchasePeriod is left unqualified, and
				// bComparePeriods just chooses which range parameters apply to it.
				sClause = DataTools.gsClauseAnd(sClause, "(s.SupplierID=c.SupplierID AND c.AddressID=a.AddressID)");
				if (bComparePeriods)
					sClient = "cboComparePeriodFrom:PurchasePeriod>=$1;cboComparePeriodTo:PurchasePeriod<=$1";
				else
					sClient = "cboPeriodFrom:PurchasePeriod>=$1;cboPeriodTo:PurchasePeriod<=$1";
				sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sClient, sParams));

				if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "")))
					sClause = DataTools.gsClauseAnd(sClause, "s.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
			}

			// Berechtigung
			sTemp = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Suppliers");
			if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sTemp))
			{
				sTemp = StringFunctions.Replace(sTemp, "tdSuppliers.", "c.", false);
				sClause = DataTools.gsClauseAnd(sClause, sTemp);
			}

			return sClause;
		}


		/// <summary>
		/// Returns text that is spliced right after SUM(...) inside CONVERT. It is empty when the
		/// chosen currency is the internal one for the current period; otherwise it is " * "
		/// followed by the conversion factor, so a factor of 1.5 gives CONVERT(Money,SUM(Turnover)
		/// * 1.5). The rate always comes from the current period, not from the report periods.
		/// </summary>
		private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
		{
			string sCurr, sCompCurr;
			int lPeriod;

			sCurr = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
			lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
			sCompCurr = Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);

			if (sCurr == sCompCurr)
				return "";
			else
				return " * " + DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, sCompCurr, 0, sCurr, 0));
		}


		/// <summary>
		/// Mode "1" gives the ratio in percent and mode "2" gives the percent difference, so 80
		/// against 100 gives 80 or -20. A zero cDataComp makes the decimal division throw, which is
		/// caught, and the method returns 0; any other mode also returns 0.
		/// </summary>
		private decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode)
		{
			try
			{
				switch (sCompareMode)
				{
					case "1":
						return (cData * 100) / cDataComp;
					case "2":
						return ((cData - cDataComp) * 100) / cDataComp;
				}
			}
			catch { }
			return 0;
		}


		/// <summary>
		/// True when the SingleQuantities entry in tdGeneralProperties holds a nonzero value; the
		/// footer uses this to decide whether quantity totals are shown.
		/// </summary>
		private bool mbQuantity(ClientInfo oClientInfo)
		{
			return DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'", 0, wfEnumDataSources.wfDataSourceData) != 0;
		}


		/// <summary>
		/// Both branches return 0, so every quantity header column gets style 0 whatever the
		/// SingleQuantities property holds.
		/// </summary>
		private int mnQuantityStyle(ClientInfo oClientInfo)
		{
			if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'", 0, wfEnumDataSources.wfDataSourceData) == 0)
				return 0;
			else
				return 0;
		}
	}

}
