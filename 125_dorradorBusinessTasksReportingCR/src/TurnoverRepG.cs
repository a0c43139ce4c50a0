/*
 * Builds a report of sales quantity, turnover and gross revenue per representative group,
 * optionally set against a comparison range taken from actual statistics (cboCompareValues "1") or
 * budget figures ("2"). The report host calls the IRptInterface members for the caption, the
 * header, the page count, the body pages and the footer. Each member rereads its options from the
 * same XML parameter string, so the header columns, the body SQL columns and the footer cells have
 * to stay in the same order. msGetClause supplies the shared WHERE filter, and
 * msGetCurrencyMultiplier supplies the conversion factor that is appended inside every money SUM.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using System;
using dorrador.Sys.Permissions;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{

    /// <summary>
    /// Holds no fields, so each interface call depends only on the ClientInfo and the sParams it
    /// receives.
    /// </summary>
    public class TurnoverRepG : IRptInterface
    {
        /// <summary>
        /// Builds the caption from the translated title and the main period range, then a second
        /// line for the comparison, then the currency with its rate. For example, cboCompareValues
        /// "2" adds "&lt;BR&gt; im Vergleich zu Planwerten" followed by the comparison periods.
        /// </summary>
        string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sCaption;
            string sPeriodFrom;
            string sPeriodTo;
            string sCompareValues;
            string sCurrency;
            string sCurrencyRate;

            // caption

            sCaption = Dictionary.gsTranslate(oClientInfo, "Vertretergruppenumsätze");

            // periods

            sPeriodFrom = XmlFunctions.gsGetXMLText(sParams, "cboPeriodFrom", "");
            // Missing periods default to an empty string and go through glCInt before the period
            // caption is built.
            sPeriodTo = XmlFunctions.gsGetXMLText(sParams, "cboPeriodTo", "");
            sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            // als Parameter übergeben
            sCaption = sCaption + Period.gsGetPeriodsCaption(oClientInfo, DataTypeFunctions.glCInt(sPeriodFrom), DataTypeFunctions.glCInt(sPeriodTo));

            // Any value other than "0" counts as a comparison; below, "1" picks the actual-values
            // label and every other value picks the plan label.
            if (sCompareValues != "0")
            {
                // Vergleichszeitraum
                sPeriodFrom = XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodFrom", "");
                sPeriodTo = XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodTo", "");

                // The HTML line break puts the comparison text on its own caption line.
                sCaption = sCaption + "<BR>";

                if (sCompareValues == "1")
                    sCaption = sCaption + " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Istwerten");
                else
                    sCaption = sCaption + " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Planwerten");

                sCaption = sCaption + Period.gsGetPeriodsCaption(oClientInfo, DataTypeFunctions.glCInt(sPeriodFrom), DataTypeFunctions.glCInt(sPeriodTo));
            }
            // Currency
            sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");

            // The rate info is looked up for the client's current period, not for the report
            // periods chosen in sParams.
            sCurrencyRate = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency, 0);

            sCaption = sCaption + " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;

            // The rate part is added only when the lookup returns text; the closing bracket below
            // is added either way.
            if (sCurrencyRate.bIsNotNullOrEmpty())
                sCaption = sCaption + " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrencyRate;

            sCaption = sCaption + " )";

            return sCaption;
        }

        /// <summary>
        /// Returns an empty string for every kind of info string.
        /// </summary>
        string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // Returns Default
            return "";
        }

        /// <summary>
        /// Lays out the columns as group, description, then quantity, turnover and revenue, each
        /// followed by its comparison value and an optional percentage. The footer fills its cells
        /// in this same sequence.
        /// </summary>
        clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRptHeader;
            bool bPercent;
            int nRevenueStyle = 0;

            // Without the "SalesRevenue" task permission, revenue columns get style 8 instead of
            // 0; the footer leaves out revenue cells in the same case.
            if (!dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue"))
                nRevenueStyle = 8;

            // Any compare mode other than "0" adds a "%" column after each comparison column.
            bPercent = (XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0") != "0");

            oRptHeader = new clsRptHeader();

            // A cboCompareValues value outside "0", "1" and "2" adds no columns at all.
            switch (XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0"))
            {
                case "0":
                    oRptHeader.gAddItem("100", "Vertretergruppe");
                    oRptHeader.gAddItem("*", "Bezeichnung");
                    oRptHeader.gAddItem("100", "Menge", PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    oRptHeader.gAddItem("100", "Umsatz", PublicEnums.wfEnumAligns.wfAlignRight);
                    oRptHeader.gAddItem("100", "Roherlös", PublicEnums.wfEnumAligns.wfAlignRight, "", nRevenueStyle);
                    break;
                // With comparison, the header has 8 columns, or 11 when percentages are on (2 text
                // columns plus 3 groups of 2 or 3).
                case "1":
                    oRptHeader.gAddItem("70", "VertreterGr");
                    oRptHeader.gAddItem("*", "Bezeichnung");
                    oRptHeader.gAddItem("70", "Menge", PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    oRptHeader.gAddItem("70", "Vergl.Menge", PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    if (bPercent)
                        oRptHeader.gAddItem("60", "%", PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    oRptHeader.gAddItem("70", "Umsatz", PublicEnums.wfEnumAligns.wfAlignRight);
                    oRptHeader.gAddItem("70", "Vergl.Umsatz", PublicEnums.wfEnumAligns.wfAlignRight);
                    if (bPercent)
                        oRptHeader.gAddItem("60", "%", PublicEnums.wfEnumAligns.wfAlignRight);
                    oRptHeader.gAddItem("70", "Roherlös", PublicEnums.wfEnumAligns.wfAlignRight, "", nRevenueStyle);
                    oRptHeader.gAddItem("70", "Vergl.Erlös", PublicEnums.wfEnumAligns.wfAlignRight, "", nRevenueStyle);
                    if (bPercent)
                        oRptHeader.gAddItem("60", "%", PublicEnums.wfEnumAligns.wfAlignRight, "", nRevenueStyle);
                    break;
                case "2":
                    oRptHeader.gAddItem("70", "VertreterGr");
                    oRptHeader.gAddItem("*", "Bezeichnung");
                    oRptHeader.gAddItem("70", "Menge", PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    oRptHeader.gAddItem("70", "Planmenge", PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    if (bPercent)
                        oRptHeader.gAddItem("60", "%", PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    oRptHeader.gAddItem("70", "Umsatz", PublicEnums.wfEnumAligns.wfAlignRight);
                    oRptHeader.gAddItem("70", "Planumsatz", PublicEnums.wfEnumAligns.wfAlignRight);
                    if (bPercent)
                        oRptHeader.gAddItem("60", "%", PublicEnums.wfEnumAligns.wfAlignRight);
                    oRptHeader.gAddItem("70", "Roherlös", PublicEnums.wfEnumAligns.wfAlignRight, "", nRevenueStyle);
                    oRptHeader.gAddItem("70", "Planerlös", PublicEnums.wfEnumAligns.wfAlignRight, "", nRevenueStyle);
                    if (bPercent)
                        oRptHeader.gAddItem("60", "%", PublicEnums.wfEnumAligns.wfAlignRight, "", nRevenueStyle);
                    break;
            }

            // Übersetzungen
            oRptHeader.gbTranslateDescriptions(oClientInfo);

            return oRptHeader;
        }
        /// <summary>
        /// Returns page lPage of the group rows; glGetRptPageCount must use the same FROM and WHERE
        /// logic so the page numbers agree.
        /// </summary>
        Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rsReport;
            int lRecordsPerPage;
            string sCompareValues, sCompareMode;
            string sSQL = "";
            string sWhereClauses;
            string sOrderBy;
            string sCurrencyMultiplier;

            lRecordsPerPage = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");

            // Each entry pairs a parameter name with a condition template in which $1 takes that
            // parameter's value. These conditions end up inside the join's ON clause.
            sWhereClauses = "cboPeriodFrom:s.SalesPeriod>=$1;cboPeriodTo:s.SalesPeriod<=$1;cboComparePeriodFrom:b.SalesPeriod>=$1;cboComparePeriodTo:b.SalesPeriod<=$1";
            sOrderBy = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
            // The sort text is used only if it consists of word characters, dots, whitespace,
            // commas and square brackets. For example, "p.RepresentativeGroupName DESC" is kept,
            // while any text containing ";" or a quote is replaced by "", which drops the ORDER
            // BY.
            if (!System.Text.RegularExpressions.Regex.IsMatch(sOrderBy ?? "", @"^[\w\.\s,\[\]]*$")) sOrderBy = "";

            // This is either "" or " * factor", and it is placed inside CONVERT, e.g.
            // "CONVERT(Money,SUM(Turnover)  * 1.5)".
            sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            switch (sCompareValues)
            {
                // The comma join of the statistics table s and the groups table p gets its join
                // condition s.RepresentativeGroup=p.RepresentativeGroupName from msGetClause's
                // non-comparison branch.
                case "0":
                    sSQL = "SELECT p.RepresentativeGroupName AS EntityRepresentativeGroups, p.RepresentativeGroupName, p.RepresentativeGroupDesc, SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue "
                        + "FROM tdStatSalesRepresentativeGroups AS s, tdRepresentativeGroups AS p "
                         + "WHERE " + msGetClause(oClientInfo, sParams, false, true)
                         + " GROUP BY p.RepresentativeGroupName, p.RepresentativeGroupDesc "
                         + (sOrderBy.bIsNotNullOrEmpty() ? "ORDER BY " + sOrderBy : "");
                    break;
                case "1":
                case "2":
                    // The comparison side is always written with alias b against the statistics
                    // columns; for plan comparison it is rewritten further down.
                    sSQL = "SELECT p.RepresentativeGroupName AS EntityRepresentativeGroups, p.RepresentativeGroupName, p.RepresentativeGroupDesc, SUM(s.Quantity) AS SumQuantity, SUM(b.Quantity) AS SumQuantityBudget,";

                    switch (sCompareMode)
                    {
                        // Mode "1" gives the actual sum as a percentage of the comparison sum,
                        // e.g. 150 against 120 gives 125. Mode "2" gives the deviation, e.g.
                        // (150-120)*100/120 = 25. A comparison sum of 0 yields NULL instead of a
                        // division.
                        case "1":
                            sSQL = sSQL + " CASE SUM(b.Quantity) WHEN 0 THEN NULL ELSE (SUM(s.Quantity)*100)/SUM(b.Quantity) END AS CompQuantity,";
                            break;
                        case "2":
                            sSQL = sSQL + " CASE SUM(b.Quantity) WHEN 0 THEN NULL ELSE ((SUM(s.Quantity)-SUM(b.Quantity))*100)/SUM(b.Quantity) END AS CompQuantity,";
                            break;
                    }

                    sSQL = sSQL + " CONVERT(Money, SUM(s.Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money, SUM(b.Turnover) " + sCurrencyMultiplier + ") AS SumTurnoverBudget,";

                    switch (sCompareMode)
                    {
                        case "1":
                            sSQL = sSQL + " CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE (SUM(s.Turnover)*100)/SUM(b.Turnover) END AS CompTurnover,";
                            break;
                        case "2":
                            sSQL = sSQL + " CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE ((SUM(s.Turnover)-SUM(b.Turnover))*100)/SUM(b.Turnover) END AS CompTurnover,";
                            break;
                    }

                    sSQL = sSQL + " CONVERT(Money, SUM(s.Revenue) " + sCurrencyMultiplier + ") AS SumRevenue, CONVERT(Money, SUM(b.Revenue) " + sCurrencyMultiplier + ") AS SumRevenueBudget";

                    switch (sCompareMode)
                    {
                        case "1":
                            sSQL = sSQL + ", CASE SUM(b.Revenue) WHEN 0 THEN NULL ELSE (SUM(s.Revenue)*100)/SUM(b.Revenue) END AS CompRevenue";
                            break;
                        case "2":
                            sSQL = sSQL + ", CASE SUM(b.Revenue) WHEN 0 THEN NULL ELSE ((SUM(s.Revenue)-SUM(b.Revenue))*100)/SUM(b.Revenue) END AS CompRevenue";
                            break;
                    }

                    // A full outer join pairs actual and comparison rows on group, division and
                    // period. Rows without a partner still appear with the other side NULL, and
                    // ISNULL then picks whichever side carries the group for the join to p.
                    sSQL = sSQL + " FROM tdRepresentativeGroups as p INNER JOIN (tdStatSalesRepresentativeGroups AS s FULL OUTER JOIN tdStatSalesRepresentativeGroups AS b ON (s.RepresentativeGroup=b.RepresentativeGroup AND s.DivisionNr=b.DivisionNr AND s.SalesPeriod=b.SalesPeriod";
                    // The period conditions are ANDed into the ON clause before both parentheses
                    // are closed, so rows outside a range stay unmatched instead of being dropped.
                    // The WHERE from msGetClause then keeps rows whose side is either in range or
                    // NULL.
                    sSQL = DataTools.gsClauseAnd(sSQL, XmlFunctions.gsBuildClauseFromXML(sWhereClauses, sParams))
                         + ")) ON p.RepresentativeGroupName=ISNULL(s.RepresentativeGroup, b.RepresentativeGroup) "
                         + "WHERE " + msGetClause(oClientInfo, sParams, true, true)
                         + " GROUP BY p.RepresentativeGroupName, p.RepresentativeGroupDesc "
                         + (sOrderBy.bIsNotNullOrEmpty() ? "ORDER BY " + sOrderBy : "");
                    break;
            }

            // Must run after the whole statement is built: text replacement switches b's value
            // columns and table to the budget versions. b.SalesPeriod, b.DivisionNr and
            // b.RepresentativeGroup keep their names, so the budget table needs those columns too.
            if (sCompareValues == "2")
            {
                sSQL = StringFunctions.Replace(sSQL, "b.Quantity", "b.QuantityBudget", true);
                sSQL = StringFunctions.Replace(sSQL, "b.Turnover", "b.TurnoverBudget", true);
                sSQL = StringFunctions.Replace(sSQL, "b.Revenue", "b.RevenueBudget", true);
                sSQL = StringFunctions.Replace(sSQL, "tdStatSalesRepresentativeGroups AS b", "tdBudgetSalesRepresentativeGroups AS b", true);

            }

            // Only lRecordsPerPage rows for the requested page are fetched.
            rsReport = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lRecordsPerPage, sSQL);

            return rsReport;
        }

        /// <summary>
        /// The totals are computed by separate aggregate queries, not from the body join, and
        /// sRepeatParam is left unchanged.
        /// </summary>
        clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            clsRptFooter oRptFooter;
            Recordset rsTotals;
            Recordset rsTotals2 = null;
            string sSQL;
            string sCompareValues, sCompareMode;
            string sCurrencyMultiplier;

            sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
            sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            // This query has no GROUP BY, so it returns one row of totals over the main periods
            // and the filter from msGetClause(false, false).
            sSQL = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue "
                   + "FROM tdStatSalesRepresentativeGroups AS s, tdRepresentativeGroups AS p WHERE "
                   + msGetClause(oClientInfo, sParams, false, false);

            rsTotals = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

            // For "0", rsTotals2 stays null and the cells below that read it are skipped.
            switch (sCompareValues)
            {
                case "1":
                        // The comparison totals reuse the non-join form of the filter with the
                        // comparison period range applied to the statistics table.
                        sSQL = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue "
                        + "FROM tdStatSalesRepresentativeGroups AS s, tdRepresentativeGroups AS p WHERE "
                        + msGetClause(oClientInfo, sParams, true, false);

                    rsTotals2 = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
                    break;
                case "2":
                    // The budget columns are aliased to the same names as the actuals, so the
                    // footer code reads SumQuantity, SumTurnover and SumRevenue from either
                    // recordset.
                    sSQL = "SELECT SUM(QuantityBudget) AS SumQuantity, CONVERT(Money,SUM(TurnoverBudget) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(RevenueBudget) " + sCurrencyMultiplier + ") AS SumRevenue "
                           + "FROM tdBudgetSalesRepresentativeGroups AS s, tdRepresentativeGroups AS p WHERE "
                           + msGetClause(oClientInfo, sParams, true, false);
                    rsTotals2 = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
                    break;
            }

            oRptFooter = new clsRptFooter();

            // The first cell is left empty to line up with the group column, and the "Gesamt"
            // label sits under the description column.
            oRptFooter.gAddItem("", PublicEnums.wfEnumAligns.wfAlignRight);

            oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), PublicEnums.wfEnumAligns.wfAlignRight);

            // Quantity cells appear only when the SingleQuantities property is set, which is the
            // same test that gives the header's quantity columns style 0.
            if (mbQuantity(oClientInfo))
            {
                oRptFooter.gAddItem(StringFunctions.Format(rsTotals.get_Fields("SumQuantity").cValue, "#,##0.00"), PublicEnums.wfEnumAligns.wfAlignRight);

                if (sCompareValues != "0")
                {
                    oRptFooter.gAddItem(StringFunctions.Format(rsTotals2.get_Fields("SumQuantity").cValue, "#,##0.00"), PublicEnums.wfEnumAligns.wfAlignRight);
                    // The footer percentage is computed in C# by mcCompare from the two totals,
                    // not in SQL as the body does.
                    if (sCompareMode != "0")
                        oRptFooter.gAddItem(StringFunctions.Format(mcCompare(rsTotals.get_Fields("SumQuantity").cValue, rsTotals2.get_Fields("SumQuantity").cValue, sCompareMode), "#,##0.00"), PublicEnums.wfEnumAligns.wfAlignRight);
                }
            }

            oRptFooter.gAddItem(StringFunctions.Format(rsTotals.get_Fields("SumTurnover").cValue, "#,##0.00"), PublicEnums.wfEnumAligns.wfAlignRight);

            if (sCompareValues != "0")
            {
                oRptFooter.gAddItem(StringFunctions.Format(rsTotals2.get_Fields("SumTurnover").cValue, "#,##0.00"), PublicEnums.wfEnumAligns.wfAlignRight);
                if (sCompareMode != "0")
                    oRptFooter.gAddItem(StringFunctions.Format(mcCompare(rsTotals.get_Fields("SumTurnover").cValue, rsTotals2.get_Fields("SumTurnover").cValue, sCompareMode), "#,##0.00"), PublicEnums.wfEnumAligns.wfAlignRight);
            }

            // Revenue cells need the same permission that gives the header's revenue columns style
            // 0.
            if (dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue"))
            {

                oRptFooter.gAddItem(StringFunctions.Format(rsTotals.get_Fields("SumRevenue").cValue, "#,##0.00"), PublicEnums.wfEnumAligns.wfAlignRight);

                if (sCompareValues != "0")
                {
                    oRptFooter.gAddItem(StringFunctions.Format(rsTotals2.get_Fields("SumRevenue").cValue, "#,##0.00"), PublicEnums.wfEnumAligns.wfAlignRight);
                    if (sCompareMode != "0")
                        oRptFooter.gAddItem(StringFunctions.Format(mcCompare(rsTotals.get_Fields("SumRevenue").cValue, rsTotals2.get_Fields("SumRevenue").cValue, sCompareMode), "#,##0.00"), PublicEnums.wfEnumAligns.wfAlignRight);
                }

            }
            return oRptFooter;
        }

        /// <summary>
        /// Counts the distinct group names using the same FROM and WHERE as the body. The plan case
        /// names the budget table directly instead of relying on text replacement, which works
        /// because only b.SalesPeriod and the join keys appear here.
        /// </summary>
        int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lCount;
            int lRecordsPerPage;
            string sCompareValues = "";
            string sSQL = "";
            Recordset rsCount;
            string sWhereClauses;

            sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            lRecordsPerPage = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            sWhereClauses = "cboPeriodFrom:s.SalesPeriod>=$1;cboPeriodTo:s.SalesPeriod<=$1;cboComparePeriodFrom:b.SalesPeriod>=$1;cboComparePeriodTo:b.SalesPeriod<=$1";

            switch (sCompareValues)
            {
                case "0":
                    sSQL = "SELECT COUNT(DISTINCT p.RepresentativeGroupName) "
                        + "FROM tdStatSalesRepresentativeGroups AS s, tdRepresentativeGroups AS p WHERE "
                        + msGetClause(oClientInfo, sParams, false, true);
                    break;
                case "1":
                    sSQL =
                           "SELECT COUNT(DISTINCT p.RepresentativeGroupName) "
                            + "FROM tdRepresentativeGroups as p INNER JOIN (tdStatSalesRepresentativeGroups AS s FULL OUTER JOIN tdStatSalesRepresentativeGroups AS b ON (s.RepresentativeGroup=b.RepresentativeGroup AND s.DivisionNr=b.DivisionNr AND s.SalesPeriod=b.SalesPeriod";
                    sSQL = DataTools.gsClauseAnd(sSQL, XmlFunctions.gsBuildClauseFromXML(sWhereClauses, sParams))
                            + ")) ON p.RepresentativeGroupName=ISNULL(s.RepresentativeGroup, b.RepresentativeGroup) "
                            + "WHERE " + msGetClause(oClientInfo, sParams, true, true);
                    break;
                case "2":
                    sSQL = "SELECT COUNT(DISTINCT p.RepresentativeGroupName) "
                        + "FROM tdRepresentativeGroups as p INNER JOIN (tdStatSalesRepresentativeGroups AS s FULL OUTER JOIN tdBudgetSalesRepresentativeGroups AS b ON (s.RepresentativeGroup=b.RepresentativeGroup AND s.DivisionNr=b.DivisionNr AND s.SalesPeriod=b.SalesPeriod";
                    sSQL = DataTools.gsClauseAnd(sSQL, XmlFunctions.gsBuildClauseFromXML(sWhereClauses, sParams))
                        + ")) ON p.RepresentativeGroupName=ISNULL(s.RepresentativeGroup, b.RepresentativeGroup) "
                        + "WHERE " + msGetClause(oClientInfo, sParams, true, true);
                    break;
            }

            rsCount = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
            // The query returns a single row; its first field is the count, and the recordset is
            // closed afterwards.
            lCount = Convert.ToInt32(rsCount.get_Fields(0).Value);
            rsCount.Close();
            rsCount = null;

            // This is a rounded-up division: 45 groups at 20 per page give (44/20)+1 = 3, 40
            // groups give (39/20)+1 = 2, and 0 groups give 0 pages.
            if (lCount > 0)
                return ((lCount - 1) / lRecordsPerPage) + 1;
            else
                return 0;
        }
        /// <summary>
        /// The report has no group footers and returns null.
        /// </summary>
        clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }
        /// <summary>
        /// Builds the WHERE text starting from the host's FilterClause, rewriting the
        /// tdRepresentativeGroups prefix to the alias p. bBody together with bComparePeriods
        /// selects the NULL-tolerant form needed by the outer join; every other combination gets
        /// the plain inner-join form.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams, bool bComparePeriods, bool bBody)
        {
            string sFilterClause;
            string sRepresentativeGroup;
            string sClause;
            string sSubstClause;

            sFilterClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause","");
            sFilterClause = StringFunctions.Replace(sFilterClause, "tdRepresentativeGroups.", "p.",true);

            // repräsentantengruppe
            sRepresentativeGroup = XmlFunctions.gsGetXMLText(sParams, "cboRepresentativeGroup", "");
            // When chkSubGroups is empty, only the selected group matches.
            if (sRepresentativeGroup.bIsNotNullOrEmpty())
            {
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
                    sFilterClause = DataTools.gsClauseAnd(sFilterClause, "p.RepresentativeGroupName=" + sRepresentativeGroup.gs2Sql());
                else
                {
                    // With subgroups, the selected group's tree value is read, and every group
                    // whose tree value starts with it is included through LIKE 'tree%'. If the
                    // tree value is empty, the filter falls back to an exact name match.
                    var sGroupTree = DataMethods.gsGetDBValue(oClientInfo, "RepresentativeGroupTree", "tdRepresentativeGroups", "RepresentativeGroupName=" + sRepresentativeGroup.gs2Sql());
                    if (sGroupTree.bIsNotNullOrEmpty())
                        sFilterClause = DataTools.gsClauseAnd(sFilterClause, "p.RepresentativeGroupName IN (SELECT RepresentativeGroupName FROM tdRepresentativeGroups WHERE RepresentativeGroupTree LIKE " + (sGroupTree + "%").gs2Sql() + ")");
                    else
                        sFilterClause = DataTools.gsClauseAnd(sFilterClause, "p.RepresentativeGroupName=" + sRepresentativeGroup.gs2Sql());
                }
            }
          
            // Both range filters and both division filters accept NULL on their side, because an
            // unmatched outer-join row has all columns of the missing side empty. The third
            // argument makes each range term depend on at least one bound being set.
            if (bComparePeriods && bBody)
            {
                sClause = "cboPeriodFrom:s.SalesPeriod>=$1;cboPeriodTo:s.SalesPeriod<=$1";
                sSubstClause = XmlFunctions.gsBuildClauseFromXML(sClause, sParams);
                sFilterClause = DataTools.gsClauseAnd(sFilterClause, "((" + sSubstClause + ") OR s.SalesPeriod IS NULL)", sSubstClause.bIsNotNullOrEmpty());

                sClause = "cboComparePeriodFrom:b.SalesPeriod>=$1;cboComparePeriodTo:b.SalesPeriod<=$1";
                sSubstClause = XmlFunctions.gsBuildClauseFromXML(sClause, sParams);
                sFilterClause = DataTools.gsClauseAnd(sFilterClause, "((" + sSubstClause + ") OR b.SalesPeriod IS NULL)", sSubstClause.bIsNotNullOrEmpty());

                // Unless chkAllDivisions is set, rows are limited to the client's current division
                // on both sides.
                if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
                {
                    sFilterClause = DataTools.gsClauseAnd(sFilterClause, "(s.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr + " OR s.DivisionNr IS NULL)");
                    sFilterClause = DataTools.gsClauseAnd(sFilterClause, "(b.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr + " OR b.DivisionNr IS NULL)");
                }
            }
            else
            {
                // In the inner-join form, one range is chosen by bComparePeriods. The footer's
                // comparison totals use this branch, so in plan mode the unqualified SalesPeriod
                // and the s alias refer to the budget table.
                sFilterClause = DataTools.gsClauseAnd(sFilterClause, "(s.RepresentativeGroup=p.RepresentativeGroupName)");

                if (bComparePeriods)
                    sClause = "cboComparePeriodFrom:SalesPeriod>=$1;cboComparePeriodTo:SalesPeriod<=$1";
                else
                    sClause = "cboPeriodFrom:SalesPeriod>=$1;cboPeriodTo:SalesPeriod<=$1";

                sFilterClause = DataTools.gsClauseAnd(sFilterClause, XmlFunctions.gsBuildClauseFromXML(sClause, sParams));
                if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
                    sFilterClause = DataTools.gsClauseAnd(sFilterClause, "s.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);
            }

            return sFilterClause;
        }
        /// <summary>
        /// Returns "" when the chosen currency equals the internal currency of the client's current
        /// period. Otherwise it returns " * " plus the conversion factor from internal to chosen
        /// currency, ready to append after a SUM.
        /// </summary>
        private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
        {
            string sCurrency;
            string sCurrencyIntern;
            int lPeriod;

            sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            // interne Währung
            lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;

            sCurrencyIntern = Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);

            if (sCurrency == sCurrencyIntern)
                return "";
            else
                return " * " + DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, sCurrencyIntern, 0, sCurrency));
        }
        /// <summary>
        /// Returns either a ratio or a deviation percentage. For example, 200 against 160 gives 125
        /// in mode "1" and 25 in mode "2". A zero comparison value makes decimal division throw;
        /// the exception is caught and 0 is returned, so the footer shows 0.00 where the SQL body
        /// shows NULL. Any other mode also returns 0.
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
                }
            }
            catch { }
            return 0;
        }

        // single quantities property use
        private bool mbQuantity(ClientInfo oClientInfo)
        {
            // A non-zero SingleQuantities property value turns on the footer's quantity cells.
            return (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'", 0) != 0);
        }

        /// <summary>
        /// Reads the same property as mbQuantity and turns it into a column style: 0 when set, 8
        /// otherwise, the same value the header uses for revenue without permission.
        /// </summary>
        private int mnQuantityStyle(ClientInfo oClientInfo)
        {
            if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'", 0) != 0)
                return 0;
            else
                return 8;
        }
    }

}
