/*
 * Builds a paged report of sales quantity, turnover and gross revenue per division. It produces
 * the caption, column header, body rows, totals footer and page count, and every method re-reads
 * its settings from the same XML parameter string; no state is kept between calls.
 * cboCompareValues picks the layout: "0" shows plain figures, "1" compares them with actual values
 * of a comparison period, and "2" compares them with budget values. cboCompareMode adds percent
 * columns: "1" gives a ratio and "2" gives a deviation. The private helpers supply the WHERE
 * filters (msGetClause), the currency factor for money sums and the SingleQuantities switch.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Permissions;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;


namespace dorrador.BusinessTasks.Reporting.SalesStat
{
    /// <summary>
    /// Report provider that builds all its SQL as text, combining fixed table aliases (c for
    /// divisions, s for actual sales, b for the comparison side) with fragments generated from the
    /// XML parameters.
    /// </summary>
    public class TurnoverDivisions : IRptInterface
    {
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sCaption;
            string sClause;
            string sCompareValues;
            int lPeriodFrom;
            int lPeriodTo;
            // The caption starts with the translated title, followed by the text for the main
            // period range read from cboPeriodFrom and cboPeriodTo.
            sCaption = Dictionary.gsTranslate(oClientInfo, "Betriebsstättenumsätze");

            sClause = XmlFunctions.gsGetXMLText(sParams, "cboPeriodFrom", "");
            lPeriodFrom = DataTypeFunctions.glCInt(sClause);
            sClause = XmlFunctions.gsGetXMLText(sParams, "cboPeriodTo", "");
            lPeriodTo = DataTypeFunctions.glCInt(sClause);
            sCaption += Period.gsGetPeriodsCaption(oClientInfo, lPeriodFrom, lPeriodTo);

            // Prüfen ob ein Vergleichszeitraum angezeigt wird
            sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            // Any value other than "0" adds a second line for the comparison range. "1" is
            // labelled as actual values, and every other non-zero value is labelled as plan
            // values.
            if (sCompareValues != "0")
            {
                sClause = XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodFrom", "");
                lPeriodFrom = DataTypeFunctions.glCInt(sClause);
                sClause = XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodTo", "");
                lPeriodTo = DataTypeFunctions.glCInt(sClause);
                sCaption += "<BR>";
                if (sCompareValues == "1")
                    sCaption += " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Istwerten");
                else
                    sCaption += " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Planwerten");
                sCaption += Period.gsGetPeriodsCaption(oClientInfo, lPeriodFrom, lPeriodTo);
            }

            // The currency part of the caption takes its rate information from the client's
            // current period, not from the report periods. The rate text is left out when it is
            // empty.
            string sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            string sCurrRateInfo = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency, 0);
            sCaption += " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
            if (sCurrRateInfo.bIsNotNullOrEmpty())
            {
                sCaption += " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrRateInfo;
            }
            sCaption += " )";
            return sCaption;
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }

        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRptHeader;
            bool bCompareAmount;
            // Stays 0, the default style, unless the user lacks the SalesRevenue permission, in
            // which case the revenue columns are marked Invisible.
            wfIRptInterface.PublicEnums.wfEnumStyles nNegativeStyle = 0;

            // Percent columns are added only when a compare mode is chosen. This matches the body,
            // which emits Comp* columns only for modes "1" and "2".
            bCompareAmount = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0") != "0";
            if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
                nNegativeStyle = wfIRptInterface.PublicEnums.wfEnumStyles.Invisible;

            oRptHeader = new clsRptHeader();

            // The three layouts differ in column count and width. Comparison layouts use width 70,
            // plus 60 for each percent column, while the plain layout uses width 100. An
            // unrecognised value adds no columns at all.
            switch (XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0"))
            {
                case "1":
                    oRptHeader.gAddItem("70", "Betriebsst.", wfIRptInterface.PublicEnums.wfEnumAligns.Left);
                    oRptHeader.gAddItem("*", "Beschreibung", wfIRptInterface.PublicEnums.wfEnumAligns.Left);
                    oRptHeader.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", mnQuantityStyle(oClientInfo));
                    oRptHeader.gAddItem("70", "Vergl.Menge", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", mnQuantityStyle(oClientInfo));
                    // Quantity-related columns get the style from mnQuantityStyle, which hides
                    // them when SingleQuantities is 0, but they are still added to the header.
                    if (bCompareAmount)
                        oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", mnQuantityStyle(oClientInfo));
                    oRptHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                    oRptHeader.gAddItem("70", "Vergl.Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                    if (bCompareAmount)
                        oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                    oRptHeader.gAddItem("70", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", (int)nNegativeStyle);
                    oRptHeader.gAddItem("70", "Vergl.Erlös", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", (int)nNegativeStyle);
                    if (bCompareAmount)
                        oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", (int)nNegativeStyle);
                    break;

                case "2":
                    oRptHeader.gAddItem("70", "Betriebsst.", wfIRptInterface.PublicEnums.wfEnumAligns.Left);
                    oRptHeader.gAddItem("*", "Beschreibung", wfIRptInterface.PublicEnums.wfEnumAligns.Left);
                    oRptHeader.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", mnQuantityStyle(oClientInfo));
                    oRptHeader.gAddItem("70", "Planmenge", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", mnQuantityStyle(oClientInfo));
                    if (bCompareAmount)
                        oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", mnQuantityStyle(oClientInfo));
                    oRptHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                    oRptHeader.gAddItem("70", "Planumsatz", wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                    if (bCompareAmount)
                        oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                    oRptHeader.gAddItem("70", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", (int)nNegativeStyle);
                    oRptHeader.gAddItem("70", "Planerlös", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", (int)nNegativeStyle);
                    if (bCompareAmount)
                        oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", (int)nNegativeStyle);
                    break;

                // Plain layout with one column each for quantity, turnover and revenue, matching
                // the SumQuantity, SumTurnover and SumRevenue columns of the "0" body query.
                case "0":
                    oRptHeader.gAddItem("100", "Betriebsstätte", wfIRptInterface.PublicEnums.wfEnumAligns.Left);
                    oRptHeader.gAddItem("*", "Beschreibung", wfIRptInterface.PublicEnums.wfEnumAligns.Left);
                    oRptHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", mnQuantityStyle(oClientInfo));
                    oRptHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                    oRptHeader.gAddItem("100", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", (int)nNegativeStyle);
                    break;
            }
            oRptHeader.gbTranslateDescriptions(oClientInfo,"", "*");
            return oRptHeader;
        }

        public Sys.Data.Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Sys.Data.Recordset rsDBRecordset;
            int lPageSize;
            string sCompareValues;
            string sCompareMode;
            string sClause = "";
            string sOrder;

            // Page size and lPage together select the slice of grouped rows returned by the paged
            // fetch at the end.
            lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
            // cboOrder is pasted directly after ORDER BY. Any value containing characters outside
            // letters, digits, underscore, dot, comma and space (for example a semicolon or quote)
            // falls back to DivisionID, while "SumTurnover DESC" is kept.
            sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "DivisionID");
            if (sOrder == null || !Regex.IsMatch(sOrder, @"^[A-Za-z0-9_., ]+$"))
                sOrder = "DivisionID";
            // Either empty or a " * factor" suffix that is placed inside each CONVERT(Money,
            // SUM(...)) expression, so money sums are scaled before conversion.
            string sMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            string sClauseMapping;
            // Period ranges for both sides of the outer join. The same mapping is also used by
            // glGetRptPageCount, so body and page count filter identically.
            sClauseMapping = "cboPeriodFrom:s.SalesPeriod>=$1;cboPeriodTo:s.SalesPeriod<=$1;cboComparePeriodFrom:b.SalesPeriod>=$1;cboComparePeriodTo:b.SalesPeriod<=$1";

            switch (sCompareValues)
            {
                case "1":
                case "2":
                    // The comparison SELECT always returns SumQuantity/SumQuantityBudget,
                    // SumTurnover/SumTurnoverBudget and SumRevenue/SumRevenueBudget. The Comp*
                    // percent columns appear only for modes "1" and "2".
                    sClause = "SELECT ";
                    sClause += " c.DivisionID AS EntityDivisions, c.DivisionID, c.DivisionDesc, SUM(s.Quantity) AS SumQuantity, SUM(b.Quantity) AS SumQuantityBudget,";

                    switch (sCompareMode)
                    {
                        case "1":
                            // CASE returns NULL when the comparison sum is 0, which avoids a
                            // division by zero in SQL. With s=150 and b=100, mode "1" gives 150
                            // and mode "2" gives 50.
                            sClause += " CASE SUM(b.Quantity) WHEN 0 THEN NULL ELSE (SUM(s.Quantity)*100)/SUM(b.Quantity) END AS CompQuantity,";
                            break;

                        case "2":
                            sClause += " CASE SUM(b.Quantity) WHEN 0 THEN NULL ELSE ((SUM(s.Quantity)-SUM(b.Quantity))*100)/SUM(b.Quantity) END AS CompQuantity,";
                            break;
                    }

                    // A trailing comma is appended here only because more columns always follow.
                    // The revenue line below opens with its own comma, because it may be the last
                    // column.
                    sClause += " CONVERT(Money, SUM(s.Turnover) " + sMultiplier + ") AS SumTurnover, CONVERT(Money, SUM(b.Turnover) " + sMultiplier + ") AS SumTurnoverBudget,";

                    switch (sCompareMode)
                    {
                        case "1":
                            sClause += " CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE (SUM(s.Turnover)*100)/SUM(b.Turnover) END AS CompTurnover,";
                            break;

                        case "2":
                            sClause += " CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE ((SUM(s.Turnover)-SUM(b.Turnover))*100)/SUM(b.Turnover) END AS CompTurnover,";
                            break;
                    }

                    sClause += " CONVERT(Money, SUM(s.Revenue) " + sMultiplier + ") AS SumRevenue, CONVERT(Money, SUM(b.Revenue) " + sMultiplier + ") AS SumRevenueBudget";

                    switch (sCompareMode)
                    {
                        case "1":
                            sClause += ", CASE SUM(b.Revenue) WHEN 0 THEN NULL ELSE (SUM(s.Revenue)*100)/SUM(b.Revenue) END AS CompRevenue";
                            break;

                        case "2":
                            sClause += ", CASE SUM(b.Revenue) WHEN 0 THEN NULL ELSE ((SUM(s.Revenue)-SUM(b.Revenue))*100)/SUM(b.Revenue) END AS CompRevenue";
                            break;
                    }
                    break;

                case "0":
                    sClause = "SELECT ";
                    // Plain mode uses unqualified column names, since only the s view carries
                    // Quantity, Turnover and Revenue in that query.
                    sClause += "c.DivisionID AS EntityDivisions, c.DivisionID, c.DivisionDesc, SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " + sMultiplier + ") AS SumRevenue";
                    break;
            }

            // Compare Values
            switch (sCompareValues)
            {
                case "1":
                case "2":
                    // A FULL OUTER JOIN pairs actual and comparison rows by division and period.
                    // This keeps a division that has values on only one side, and ISNULL picks
                    // whichever side's DivisionNr exists for joining to tdDivisions.
                    sClause += " FROM tdDivisions as c " +
                        "INNER JOIN (vwStatSalesDivisions AS s FULL OUTER JOIN vwStatSalesDivisions AS b ON (s.DivisionNr=b.DivisionNr AND s.SalesPeriod=b.SalesPeriod";
                    // The period range conditions are also added to the ON condition of the outer
                    // join, not only to the WHERE clause.
                    sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClauseMapping, sParams));
                    sClause += ")) ON c.DivisionID=ISNULL(s.DivisionNr, b.DivisionNr)";
                    // bComparePeriods and bBody are both true, so msGetClause lets rows whose s or
                    // b side is NULL pass the period filters.
                    sClause += " WHERE " + msGetClause(oClientInfo, sParams, true, true);
                    sClause += " GROUP BY c.DivisionID, c.DivisionDesc ORDER BY " + sOrder;

                    // The budget variant is produced by text replacement on the finished query.
                    // b's value columns become their *Budget counterparts and b's source becomes
                    // tdBudgetSalesDivisions, while b.SalesPeriod and b.DivisionNr stay unchanged
                    // and must exist in that table.
                    if (sCompareValues == "2") //Budget view
                    {
                        sClause = StringFunctions.Replace(sClause, "b.Quantity", "b.QuantityBudget", true);
                        sClause = StringFunctions.Replace(sClause, "b.Turnover", "b.TurnoverBudget", true);
                        sClause = StringFunctions.Replace(sClause, "b.Revenue", "b.RevenueBudget", true);
                        sClause = StringFunctions.Replace(sClause, "vwStatSalesDivisions AS b", "tdBudgetSalesDivisions AS b", true);
                    }
                    break;

                case "0":
                    // A comma join of sales and divisions. The matching condition
                    // s.DivisionNr=c.DivisionID comes from the non-compare branch of msGetClause.
                    sClause += " FROM vwStatSalesDivisions AS s, tdDivisions AS c";
                    sClause += " WHERE " + msGetClause(oClientInfo, sParams, false, true);
                    sClause += " GROUP BY c.DivisionID, c.DivisionDesc ORDER BY " + sOrder;
                    break;
            }

            // Returns only the requested page of the grouped, ordered result.
            rsDBRecordset = Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sClause);
            return rsDBRecordset;
        }

        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            clsRptFooter oRptFooter;
            Sys.Data.Recordset rsDBRecordset;
            Sys.Data.Recordset rsDBRecordsetComp = null;
            string sCompareValues;
            string sCompareMode;
            string sClause;

            sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
            string sMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            // Footer totals have no GROUP BY, so each query returns a single row summed over all
            // filtered divisions. bBody=false makes msGetClause use the explicit join condition
            // and the main period range.
            sClause = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) "
                           + sMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " 
                           + sMultiplier + ") AS SumRevenue FROM vwStatSalesDivisions AS s, tdDivisions AS c "
                           + "WHERE " + msGetClause(oClientInfo, sParams, false, false);
            rsDBRecordset = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sClause);

            // Only modes "1" and "2" fetch a comparison total. In mode "2" the budget columns are
            // aliased to the same names as the actual ones, so the code below reads both
            // recordsets with identical field names.
            switch (sCompareValues)
            {
                case "1":
                    sClause = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) "
                           + sMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) "
                           + sMultiplier + ") AS SumRevenue FROM vwStatSalesDivisions AS s, tdDivisions AS c  "
                           + "WHERE " + msGetClause(oClientInfo, sParams, true, false);
                    rsDBRecordsetComp = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sClause);
                    break;

                case "2":
                    sClause = "SELECT SUM(QuantityBudget) AS SumQuantity, CONVERT(Money,SUM(TurnoverBudget) "
                        + sMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(RevenueBudget) "
                        + sMultiplier + ") AS SumRevenue FROM tdBudgetSalesDivisions AS s, tdDivisions AS c " +
                        "WHERE " + msGetClause(oClientInfo, sParams, true, false);
                    rsDBRecordsetComp = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sClause);
                    break;
            }

            // The first two cells sit under the division and description columns: an empty cell,
            // then the translated total label.
            oRptFooter = new clsRptFooter();
            oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.Right, "");
            oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
            // Quantity cells are left out entirely when SingleQuantities is 0, whereas the header
            // keeps those columns and marks them Invisible.
            if (mbQuantity(oClientInfo))
            {
                oRptFooter.gAddItem(StringFunctions.Format(rsDBRecordset.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                if (sCompareValues != "0")
                {
                    oRptFooter.gAddItem(StringFunctions.Format(rsDBRecordsetComp.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                    // The footer percentages are computed by mcCompare from the two totals, not by
                    // summing row percentages. A zero comparison total therefore shows 0.00, where
                    // body rows show NULL.
                    if (sCompareMode != "0")
                        oRptFooter.gAddItem(StringFunctions.Format(mcCompare(rsDBRecordset.get_Fields("SumQuantity").cValue, rsDBRecordsetComp.get_Fields("SumQuantity").cValue, sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                }
            }
            oRptFooter.gAddItem(StringFunctions.Format(rsDBRecordset.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
            if (sCompareValues != "0")
            {
                oRptFooter.gAddItem(StringFunctions.Format(rsDBRecordsetComp.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                if (sCompareMode != "0")
                    oRptFooter.gAddItem(StringFunctions.Format(mcCompare(rsDBRecordset.get_Fields("SumTurnover").cValue, rsDBRecordsetComp.get_Fields("SumTurnover").cValue, sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
            }

            // Revenue totals appear only with the SalesRevenue permission, the same check that
            // hides the revenue columns in the header.
            if (Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
            {
                oRptFooter.gAddItem(StringFunctions.Format(rsDBRecordset.get_Fields("SumRevenue").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                if (sCompareValues != "0")
                {
                    oRptFooter.gAddItem(StringFunctions.Format(rsDBRecordsetComp.get_Fields("SumRevenue").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                    if (sCompareMode != "0")
                        oRptFooter.gAddItem(StringFunctions.Format(mcCompare(rsDBRecordset.get_Fields("SumRevenue").cValue, rsDBRecordsetComp.get_Fields("SumRevenue").cValue, sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.Right);
                }
            }
            
            return oRptFooter;
        }

        /// <summary>
        /// The count queries use the same FROM and WHERE shapes as grsGetRptBody, so the page count
        /// matches the body's paging. The result is ceiling(count / page size): 45 divisions with
        /// page size 20 give (44/20)+1 = 3, and 40 give (39/20)+1 = 2.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize;
            Sys.Data.Recordset rsDBRecordset;
            int lRecordCount;
            string sDBClause = "";
            string sCompareValues;
            sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            string sClauseMapping;
            sClauseMapping = "cboPeriodFrom:s.SalesPeriod>=$1;cboPeriodTo:s.SalesPeriod<=$1;cboComparePeriodFrom:b.SalesPeriod>=$1;cboComparePeriodTo:b.SalesPeriod<=$1";

            switch (sCompareValues)
            {
                case "0":
                    // COUNT(DISTINCT c.DivisionID) counts the groups the body's GROUP BY would
                    // produce, not the raw joined rows.
                    sDBClause = "SELECT COUNT(DISTINCT c.DivisionID) FROM vwStatSalesDivisions AS s, tdDivisions AS c WHERE " + msGetClause(oClientInfo, sParams, false, true);
                    break;

                case "1":
                    sDBClause = "SELECT COUNT(DISTINCT c.DivisionID) FROM tdDivisions as c " + "INNER JOIN (vwStatSalesDivisions AS s FULL OUTER JOIN vwStatSalesDivisions AS b ON (s.DivisionNr=b.DivisionNr AND s.SalesPeriod=b.SalesPeriod";
                    sDBClause = sDBClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClauseMapping, sParams));
                    sDBClause += ")) ON c.DivisionID=ISNULL(s.DivisionNr, b.DivisionNr) WHERE " + msGetClause(oClientInfo, sParams, true, true);
                    break;

                case "2":
                    // Names the budget table directly rather than using the text replacement done
                    // in the body. Only the table is swapped here, because the count does not
                    // touch the value columns.
                    sDBClause = "SELECT COUNT(DISTINCT c.DivisionID) FROM tdDivisions as c " + "INNER JOIN (vwStatSalesDivisions AS s FULL OUTER JOIN tdBudgetSalesDivisions AS b ON (s.DivisionNr=b.DivisionNr AND s.SalesPeriod=b.SalesPeriod";
                    sDBClause = sDBClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClauseMapping, sParams));
                    sDBClause += ")) ON c.DivisionID=ISNULL(s.DivisionNr, b.DivisionNr) WHERE " + msGetClause(oClientInfo, sParams, true, true);
                    break;
            }

            rsDBRecordset = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sDBClause);
            lRecordCount = rsDBRecordset.get_Fields(0).lValue;
            rsDBRecordset.Close();
            // No matching divisions gives 0 pages rather than 1.
            if (lRecordCount > 0)
                return ((lRecordCount - 1) / lPageSize) + 1;
            else
                return 0;
        }

        /// <summary>
        /// Group footers are not used by this report, so null is returned.
        /// </summary>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        /// <summary>
        /// Builds the WHERE condition shared by body, footer and page count. The division range
        /// always applies. bComparePeriods together with bBody selects the outer-join form, while
        /// every other combination selects the comma-join form, where bComparePeriods picks which
        /// period range to apply.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams, bool bComparePeriods, bool bBody)
        {
            string sClause;
            string sClauseMapping;
            string sClause_Add;

            // The seed "1=1" gives every later gsClauseAnd a left operand, even when no parameter
            // produces a condition.
            sClause = "1=1";
            sClauseMapping = "txtDivisionFromExt:DivisionID>='$1';txtDivisionToExt:DivisionID<='$1'";
            sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClauseMapping, sParams));
            // The outer-join form: each side's period range is ORed with "SalesPeriod IS NULL" for
            // that side, so rows that exist only on the other side of the full outer join are not
            // filtered out. Each wrap is guarded by whether the built range is non-empty.
            if (bComparePeriods & bBody)
            {
                sClauseMapping = "cboPeriodFrom:s.SalesPeriod>=$1;cboPeriodTo:s.SalesPeriod<=$1";
                sClause_Add = XmlFunctions.gsBuildClauseFromXML(sClauseMapping, sParams);
                sClause = sClause.gsClauseAnd("((" + sClause_Add + ") OR s.SalesPeriod IS NULL)", sClause_Add.bIsNotNullOrEmpty());
                sClauseMapping = "cboComparePeriodFrom:b.SalesPeriod>=$1;cboComparePeriodTo:b.SalesPeriod<=$1";
                sClause_Add = XmlFunctions.gsBuildClauseFromXML(sClauseMapping, sParams);
                sClause = sClause.gsClauseAnd("((" + sClause_Add + ") OR b.SalesPeriod IS NULL)", sClause_Add.bIsNotNullOrEmpty());
            }
            else
            {
                // The comma-join form needs the explicit link between sales rows and divisions.
                // The period column is left unqualified, because in these queries only s has
                // SalesPeriod.
                sClause = sClause.gsClauseAnd("(s.DivisionNr=c.DivisionID)");
                if (bComparePeriods)
                    sClauseMapping = "cboComparePeriodFrom:SalesPeriod>=$1;cboComparePeriodTo:SalesPeriod<=$1";
                else
                    sClauseMapping = "cboPeriodFrom:SalesPeriod>=$1;cboPeriodTo:SalesPeriod<=$1";

                sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClauseMapping, sParams));
            }

            string sEntityClause;
            // Division-level entity permissions are expressed against tdDivisions. Because every
            // query here aliases that table as c, the prefix is rewritten to "c." before the
            // condition is added.
            sEntityClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Divisions", "");
            if (sEntityClause.bIsNotNullOrEmpty())
            {
                sEntityClause = StringFunctions.Replace(sEntityClause, "tdDivisions.", "c.", false);
                sClause = sClause.gsClauseAnd(sEntityClause);
            }

            return sClause;
        }

        /// <summary>
        /// Returns an empty string when the selected currency equals the internal one, which leaves
        /// sums unchanged. Otherwise it returns " * " followed by the conversion factor, which is
        /// always taken at the client's current period.
        /// </summary>
        private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
        {
            string sSelectedCurrency;
            string sInternalCurrency;
            int lPeriod;

            sSelectedCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
            sInternalCurrency = Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);

            if (sSelectedCurrency == sInternalCurrency)
                return "";
            else
                return " * " + DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, sInternalCurrency, 0, sSelectedCurrency, 0));
        }

        /// <summary>
        /// Mode "1" returns the ratio in percent and mode "2" returns the deviation in percent.
        /// With 120 against 100, mode "1" gives 120 and mode "2" gives 20.
        /// </summary>
        private decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode)
        {

            // A zero comparison value makes the decimal division throw. The empty catch turns that
            // into 0, and any other mode also ends at the final return of 0.
            try
            {
                switch (sCompareMode)
                {
                    case "1":
                        return cData * 100 / cDataComp;
                    case "2":
                        return (cData - cDataComp) * 100 / cDataComp;
                }

            }
            catch
            {
            }
            return 0;
        }

        /// <summary>
        /// True when the SingleQuantities general property is non-zero. Each call queries the
        /// database again.
        /// </summary>
        private bool mbQuantity(ClientInfo oClientInfo)
        {
            if (Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) != 0)
                return true;
            else
                return false;
        }
        /// <summary>
        /// The inverse check to mbQuantity. It returns the Invisible style when SingleQuantities is
        /// 0 and the default style 0 otherwise, and the header calls it once per quantity column.
        /// </summary>
        private int mnQuantityStyle(ClientInfo oClientInfo)
        {
            if (Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) == 0)
                return (int)wfIRptInterface.PublicEnums.wfEnumStyles.Invisible;
            else
                return 0;
        }
    }
}
