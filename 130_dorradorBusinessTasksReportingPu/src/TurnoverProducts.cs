/*
 * Builds a paged purchase turnover report per product, optionally set against comparison figures:
 * actual values from other periods (cboCompareValues "1") or plan values (cboCompareValues "2").
 * The parameter XML in sParams drives every method: msGetClause assembles the shared WHERE clause,
 * and msGetCurrencyMultiplier supplies the currency factor spliced into each turnover SUM.
 * goGetRptHeader must run before grsGetRptBody on the same instance, because it fills the
 * attribute-column fields that the body query splices into its SELECT, FROM and GROUP BY.
 * glGetRptPageCount counts distinct products with the same join logic as the body, and
 * goGetRptFooter runs separate total queries whose cells line up with the header columns.
 */
using System;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using dorrador.BusinessTasks.Reporting.PurchaseStat;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Reporting.PurchaseStat
{
    public class TurnoverProducts : IRptInterface
    {
        /// <summary>
        /// Builds the report title from the translated base caption and the main period range. When
        /// comparing, it adds a "&lt;BR&gt;" and the comparison period range. It then appends the
        /// chosen currency and, if available, its rate.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string functionReturnValue;

            string sCaption;
            string sCompareValues;
            int lPeriodFrom;
            int lPeriodTo;

            sCaption = Dictionary.gsTranslate(oClientInfo, "Artikelumsätze Einkauf");

            // glCInt turns the XML text into the period numbers that gsGetPeriodsCaption formats;
            // a missing cboPeriodFrom/To node defaults to an empty string before the conversion.
            lPeriodFrom = Sys.Tools.DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboPeriodFrom", ""));
            lPeriodTo = Sys.Tools.DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboPeriodTo", ""));
            sCaption = sCaption + Period.gsGetPeriodsCaption(oClientInfo, lPeriodFrom, lPeriodTo);

            sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            // Any value other than "0" counts as a comparison; "1" gets the actual-values wording
            // and every other non-zero value gets the plan-values wording.
            if (sCompareValues != "0")
            {
                lPeriodFrom = Sys.Tools.DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodFrom", ""));
                lPeriodTo = Sys.Tools.DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodTo", ""));
                sCaption = sCaption + "<BR>";
                if (sCompareValues == "1")
                    sCaption = sCaption + " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Istwerten");
                else
                    sCaption = sCaption + " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Planwerten");

                sCaption = sCaption + Period.gsGetPeriodsCaption(oClientInfo, lPeriodFrom, lPeriodTo);
            }

            string sCurrency;
            string sRate;

            sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            // The rate shown is looked up for the client's current period and the report currency,
            // not for the report's own period range.
            sRate = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency);
            sCaption = sCaption + " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
            // The rate part is added only when a rate text comes back, so the caption ends as "(in
            // X)" or "(in X - Kurs: R)".
            if (sRate.bIsNotNullOrEmpty())
                sCaption = sCaption + " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sRate;
            sCaption = sCaption + " )";

            functionReturnValue = sCaption;

            return functionReturnValue;
        }

        /// <summary>
        /// Returns an empty string for every requested info string kind.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            string functionReturnValue;

            functionReturnValue = "";

            return functionReturnValue;

        }


        /// <summary>
        /// Column layout depends on cboCompareValues and cboCompareMode. The order of the added
        /// items matches the column order of the body recordset; for example, "1" with a compare
        /// mode gives quantity, comparison quantity, unit, %, turnover, comparison turnover and %,
        /// which is the order of SumQuantity, SumQuantityBudget, BaseUnit, CompQuantity,
        /// SumTurnover, SumTurnoverBudget and CompTurnover.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {

            clsRptHeader functionReturnValue = default;

            string sCompareValues;
            bool bCompare;

            // The % columns appear only when cboCompareMode is not "0". The body adds
            // CompQuantity/CompTurnover only for modes "1" and "2", so the header and recordset
            // widths stay in step.
            bCompare = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0") != "0";
            functionReturnValue = new clsRptHeader();
            sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            // An unexpected cboCompareValues value matches no case and leaves only the attribute
            // columns added below.
            switch (sCompareValues ?? "")
            {
                case "0":
                    {
                        // Vergleichswerte: KEINE
                        functionReturnValue.gAddItem("100", "Artikelnummer", wfEnumAligns.alLeft);
                        functionReturnValue.gAddItem("*", "Kurzbezeichnung");
                        functionReturnValue.gAddItem("150", "Kurzbez.(Zusatz)", wfEnumAligns.alLeft, "", 0);
                        functionReturnValue.gAddItem("150", "Bezeichnung", wfEnumAligns.alLeft, "", 0);
                        functionReturnValue.gAddItem("150", "Bezeichnung(Zusatz)", wfEnumAligns.alLeft, "", 0);
                        functionReturnValue.gAddItem("100", "Menge", wfEnumAligns.alRight);
                        functionReturnValue.gAddItem("40", "BME", wfEnumAligns.alLeft);
                        functionReturnValue.gAddItem("100", "Umsatz", wfEnumAligns.alRight);
                        break;
                    }

                case "1":
                    {
                        // Vergleichswerte: ISTWERTE
                        functionReturnValue.gAddItem("70", "ArtikelNr", wfEnumAligns.alLeft);
                        functionReturnValue.gAddItem("*", "Kurzbezeichnung");
                        functionReturnValue.gAddItem("150", "Kurzbez.(Zusatz)", wfEnumAligns.alLeft, "", 0);
                        functionReturnValue.gAddItem("150", "Bezeichnung", wfEnumAligns.alLeft, "", 0);
                        functionReturnValue.gAddItem("150", "Bezeichnung(Zusatz)", wfEnumAligns.alLeft, "", 0);
                        functionReturnValue.gAddItem("70", "Menge", wfEnumAligns.alRight);
                        functionReturnValue.gAddItem("70", "Vergl.Menge", wfEnumAligns.alRight);
                        functionReturnValue.gAddItem("40", "BME", wfEnumAligns.alLeft);
                        if (bCompare)
                            functionReturnValue.gAddItem("60", "%", wfEnumAligns.alRight);
                        functionReturnValue.gAddItem("70", "Umsatz", wfEnumAligns.alRight);
                        functionReturnValue.gAddItem("70", "Vergl.Umsatz", wfEnumAligns.alRight);
                        if (bCompare)
                            functionReturnValue.gAddItem("60", "%", wfEnumAligns.alRight);
                        break;
                    }

                case "2":
                    {
                        // Vergleichswerte: PLANWERTE
                        functionReturnValue.gAddItem("70", "ArtikelNr", wfEnumAligns.alLeft);
                        functionReturnValue.gAddItem("*", "Kurzbezeichnung");
                        functionReturnValue.gAddItem("150", "Kurzbez.(Zusatz)", wfEnumAligns.alLeft, "", 0);
                        functionReturnValue.gAddItem("150", "Bezeichnung", wfEnumAligns.alLeft, "", 0);
                        functionReturnValue.gAddItem("150", "Bezeichnung(Zusatz)", wfEnumAligns.alLeft, "", 0);
                        functionReturnValue.gAddItem("70", "Menge", wfEnumAligns.alRight);
                        functionReturnValue.gAddItem("70", "Planmenge", wfEnumAligns.alRight);
                        functionReturnValue.gAddItem("40", "BME", wfEnumAligns.alLeft);
                        if (bCompare)
                            functionReturnValue.gAddItem("60", "%", wfEnumAligns.alRight);
                        functionReturnValue.gAddItem("70", "Umsatz", wfEnumAligns.alRight);
                        functionReturnValue.gAddItem("70", "Planumsatz", wfEnumAligns.alRight);
                        if (bCompare)
                            functionReturnValue.gAddItem("60", "%", wfEnumAligns.alRight);
                        break;
                    }
            }

            // Appends product attribute columns to the header and, through the ref arguments,
            // fills the three instance fields with the SQL fragments for those attributes, keyed
            // on p.ProductID.
            ReportingTools.gAddAttributeColumns(oClientInfo, 2000, functionReturnValue, true, "p.ProductID", ref sAttrFields, ref sAttrTable, ref sAttrGroupFields);
            // Translation runs after all items exist, so the attribute columns are translated too.
            functionReturnValue.gbTranslateDescriptions(oClientInfo);

            return functionReturnValue;

        }

        /// <summary>
        /// Shared state between goGetRptHeader, which writes these fragments, and grsGetRptBody,
        /// which concatenates them into its query; they stay empty if the header was not built
        /// first on this instance.
        /// </summary>
        string sAttrFields = "";
        string sAttrGroupFields = "";
        string sAttrTable = "";


        /// <summary>
        /// Returns one page of the report rows. The SELECT grows to match the header's columns and
        /// is run through the paging data method with the reporting page size.
        /// </summary>
        public Sys.Data.Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Sys.Data.Recordset functionReturnValue = default;

            int lPagesize;
            string sCompareValues;
            string sCompareMode;
            string sSql = "";
            string sValueClause;
            string sOrderClause;
            string sCurrencyMultiplier;


            lPagesize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");

            // Period limits are written into the join condition for the comparison query:
            // cboPeriodFrom/To restrict the s side and cboComparePeriodFrom/To restrict the b
            // side. $1 is filled from the matching parameter node.
            sValueClause = "cboPeriodFrom:s.PurchasePeriod>=$1;cboPeriodTo:s.PurchasePeriod<=$1;cboComparePeriodFrom:b.PurchasePeriod>=$1;cboComparePeriodTo:b.PurchasePeriod<=$1";

            sOrderClause = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
            // The sort text from the parameters is used only if it consists of word characters,
            // dots, whitespace, commas and square brackets; for example "p.Name1 DESC" is kept,
            // while "p.Name1;" falls back to p.ProductNumber.
            if (!System.Text.RegularExpressions.Regex.IsMatch(sOrderClause ?? "", @"^[\w\.\s,\[\]]+$")) sOrderClause = "p.ProductNumber";

            // Either empty or " * factor", placed inside CONVERT(Money, SUM(...) ...) so each
            // turnover sum is scaled into the report currency.
            sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            switch (sCompareValues ?? "")
            {
                // Without comparison, statistic rows are joined to products implicitly through the
                // "(s.ProductID=p.ProductID)" term that msGetClause adds in its non-comparison
                // branch.
                case "0":
                    {
                        // Vergleichswerte: KEINE
                        sSql = "SELECT p.ProductID AS EntityProducts, p.ProductNumber, p.Matchcode, p.MatchcodeAdd, p.Name1, p.Name2, SUM(Quantity) AS SumQuantity, p.BaseUnit, " +
                               "CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover " + sAttrFields + " " +
                               "FROM tdStatPurchaseProducts AS s, tdProducts AS p" + sAttrTable + " " +
                               "WHERE " + msGetClause(oClientInfo, sParams, false) + " " +
                               "GROUP BY p.ProductID, p.ProductNumber, p.Matchcode, p.MatchcodeAdd, p.Name1, p.Name2, p.BaseUnit" + sAttrGroupFields + " " +
                               "ORDER BY " + sOrderClause;

                        break;
                    }

                case "1":
                case "2":
                    {
                        // Vergleichswerte: ISTWERTE oder PLANWERTE
                        sSql = "SELECT p.ProductID AS EntityProducts, p.ProductNumber, p.Matchcode, p.MatchcodeAdd, p.Name1, p.Name2, SUM(s.Quantity) AS SumQuantity, SUM(b.Quantity) AS SumQuantityBudget, p.BaseUnit,";
                        // Mode "1" gives the ratio as a percentage of the comparison value and
                        // mode "2" the relative difference; for example, 120 against 100 yields
                        // 120 or 20. A comparison sum of 0 gives NULL instead of a division by
                        // zero.
                        switch (sCompareMode ?? "")
                        {
                            case "1":
                                {
                                    sSql = sSql + " CASE SUM(b.Quantity) WHEN 0 THEN NULL ELSE (SUM(s.Quantity)*100)/SUM(b.Quantity) END AS CompQuantity,";
                                    break;
                                }

                            case "2":
                                {
                                    sSql = sSql + " CASE SUM(b.Quantity) WHEN 0 THEN NULL ELSE ((SUM(s.Quantity)-SUM(b.Quantity))*100)/SUM(b.Quantity) END AS CompQuantity,";
                                    break;
                                }
                        }

                        // Both turnover sums go through the same currency multiplier, so actual
                        // and comparison values share one currency.
                        sSql = sSql + " CONVERT(Money, SUM(s.Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money, SUM(b.Turnover) " + sCurrencyMultiplier + ") AS SumTurnoverBudget";
                        switch (sCompareMode ?? "")
                        {
                            case "1":
                                {
                                    sSql = sSql + ", CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE (SUM(s.Turnover)*100)/SUM(b.Turnover) END AS CompTurnover";
                                    break;
                                }

                            case "2":
                                {
                                    sSql = sSql + ", CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE ((SUM(s.Turnover)-SUM(b.Turnover))*100)/SUM(b.Turnover) END AS CompTurnover";
                                    break;
                                }
                        }

                        sSql = sSql + sAttrFields;

                        // The full outer join pairs current and comparison rows only when product,
                        // division and period all match, so a product with figures on just one
                        // side still appears. ISNULL then takes the product ID from whichever side
                        // exists.
                        sSql = sSql + " FROM tdProducts as p INNER JOIN (tdStatPurchaseProducts AS s " +
                                        "FULL OUTER JOIN tdStatPurchaseProducts AS b ON (s.ProductID=b.ProductID AND s.DivisionNr=b.DivisionNr AND s.PurchasePeriod=b.PurchasePeriod";
                        // The period range terms are ANDed into the still open ON condition before
                        // the two closing parentheses.
                        sSql = sSql.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sValueClause, sParams)) + ")) " +
                               "ON p.ProductID=ISNULL(s.ProductID, b.ProductID)" + sAttrTable + " " +
                               "WHERE " + msGetClause(oClientInfo, sParams, true) + " " +
                               "GROUP BY p.ProductID, p.ProductNumber, p.Matchcode, p.MatchcodeAdd, p.Name1, p.Name2, p.BaseUnit" + sAttrGroupFields + " " +
                               "ORDER BY " + sOrderClause;

                        break;
                    }

                default:
                    {
                        break;
                    }
            }

            // For plan comparison, the comparison query text is rewritten: b's columns become the
            // budget columns and b's table becomes the budget table. The s side keeps reading the
            // statistic table.
            if (sCompareValues == "2")
            {
                sSql = Sys.Tools.StringFunctions.Replace(sSql, "b.Quantity", "b.QuantityBudget", true);
                sSql = Sys.Tools.StringFunctions.Replace(sSql, "b.Turnover", "b.TurnoverBudget", true);
                sSql = Sys.Tools.StringFunctions.Replace(sSql, "tdStatPurchaseProducts AS b", "tdBudgetPurchaseProducts AS b", true);
            }

            // lPage selects which page of lPagesize rows is returned.
            functionReturnValue = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPagesize, sSql);
            return functionReturnValue;

        }


        /// <summary>
        /// Builds the "Gesamt" totals row. The first query sums the main periods. A second query,
        /// rsComp, sums the comparison periods: from the statistic table for "1" and from the
        /// budget table for "2". The cells are then laid out to match the header columns.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            clsRptFooter functionReturnValue = default;

            string sSql;
            string sCompareValues;
            string sCompareMode;
            Recordset rs;
            Recordset rsComp = null;
            string sCurrencyMultiplier;


            sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
            sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            // bBody false sends msGetClause into its simple branch: s is joined to p by ProductID,
            // and the main period range filters the unqualified PurchasePeriod.
            sSql = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover " +
                   "FROM tdStatPurchaseProducts AS s, tdProducts AS p " +
                   "WHERE " + msGetClause(oClientInfo, sParams, false, false);
            rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);

            switch (sCompareValues ?? "")
            {
                case "1":
                    {
                        // ISTWERTE
                        sSql = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover " +
                               "FROM tdStatPurchaseProducts AS s, tdProducts AS p " +
                               "WHERE " + msGetClause(oClientInfo, sParams, true, false);
                        rsComp = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
                        break;
                    }

                case "2":
                    {
                        // PLANWERTE
                        sSql = "SELECT SUM(QuantityBudget) AS SumQuantity, CONVERT(Money,SUM(TurnoverBudget) " + sCurrencyMultiplier + ") AS SumTurnover " +
                               "FROM tdBudgetPurchaseProducts AS s, tdProducts AS p " +
                               "WHERE " + msGetClause(oClientInfo, sParams, true, false);
                        rsComp = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
                        break;
                    }
            }

            functionReturnValue = new clsRptFooter();
            // Five leading cells cover the product number and four name columns, with the
            // translated "Gesamt" label in the second cell.
            functionReturnValue.gAddItem("", wfEnumAligns.alRight);
            functionReturnValue.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfEnumAligns.alRight);
            functionReturnValue.gAddItem("", wfEnumAligns.alRight);
            functionReturnValue.gAddItem("", wfEnumAligns.alRight);
            functionReturnValue.gAddItem("", wfEnumAligns.alRight);

            functionReturnValue.gAddItem(StringFunctions.Format(rs.get_Fields("SumQuantity").cValue, "#,##0.00"), wfEnumAligns.alRight);

            if (sCompareValues != "0")
                functionReturnValue.gAddItem(StringFunctions.Format(rsComp.get_Fields("SumQuantity").cValue, "#,##0.00"), wfEnumAligns.alRight);

            // Blank cell under the base unit column.
            functionReturnValue.gAddItem("", wfEnumAligns.alRight);

            // The footer percentage uses mcCompare with the same formula as the SQL CASE, applied
            // to the totals rather than summed from the rows.
            if (sCompareValues != "0" & sCompareMode != "0")
                functionReturnValue.gAddItem(StringFunctions.Format(mcCompare(rs.get_Fields("SumQuantity").cValue, rsComp.get_Fields("SumQuantity").cValue, sCompareMode), "#,##0.00"), wfEnumAligns.alRight);

            functionReturnValue.gAddItem(StringFunctions.Format(rs.get_Fields("SumTurnover").cValue, "#,##0.00"), wfEnumAligns.alRight);

            if (sCompareValues != "0")
            {
                functionReturnValue.gAddItem(StringFunctions.Format(rsComp.get_Fields("SumTurnover").cValue, "#,##0.00"), wfEnumAligns.alRight);

                if (sCompareMode != "0")
                    functionReturnValue.gAddItem(StringFunctions.Format(mcCompare(rs.get_Fields("SumTurnover").cValue, rsComp.get_Fields("SumTurnover").cValue, sCompareMode), "#,##0.00"), wfEnumAligns.alRight);
            }

            return functionReturnValue;

        }

        /// <summary>
        /// Counts distinct products with the same join and WHERE logic as the body, then converts
        /// that count into a page count.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int functionReturnValue = default;

            string sSql = "";
            int lCount;
            int lPagesize;
            string sCompareValues;
            Recordset rs;

            string sValueClause;


            sValueClause = "cboPeriodFrom:s.PurchasePeriod>=$1;cboPeriodTo:s.PurchasePeriod<=$1;cboComparePeriodFrom:b.PurchasePeriod>=$1;cboComparePeriodTo:b.PurchasePeriod<=$1";
            sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            lPagesize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            switch (sCompareValues ?? "")
            {
                // The default arguments of msGetClause select the simple branch with the main
                // periods, matching the body's no-comparison query.
                case "0":
                    {
                        // Vergleichswerte: KEINE
                        sSql = "SELECT COUNT(DISTINCT p.ProductID) " +
                               "FROM tdStatPurchaseProducts AS s, tdProducts AS p " +
                               "WHERE " + msGetClause(oClientInfo, sParams);
                        break;
                    }

                case "1":
                    {
                        // Vergleichswerte: ISTWERTE
                        sSql = "SELECT COUNT(DISTINCT p.ProductID) " +
                               "FROM tdProducts as p INNER JOIN (tdStatPurchaseProducts AS s " +
                               "FULL OUTER JOIN tdStatPurchaseProducts AS b ON (s.ProductID=b.ProductID AND s.DivisionNr=b.DivisionNr AND s.PurchasePeriod=b.PurchasePeriod";
                        sSql = sSql.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sValueClause, sParams)) + ")) " +
                               "ON p.ProductID=ISNULL(s.ProductID, b.ProductID) " +
                               "WHERE " + msGetClause(oClientInfo, sParams, true);
                        break;
                    }

                // Same as the actual-values count, except that b reads the budget table directly
                // instead of being rewritten afterwards.
                case "2":
                    {
                        // Vergleichswerte: PLANWERTE
                        sSql = "SELECT COUNT(DISTINCT p.ProductID) " +
                               "FROM tdProducts as p INNER JOIN (tdStatPurchaseProducts AS s " +
                               "FULL OUTER JOIN tdBudgetPurchaseProducts AS b ON (s.ProductID=b.ProductID AND s.DivisionNr=b.DivisionNr AND s.PurchasePeriod=b.PurchasePeriod";
                        sSql = sSql.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sValueClause, sParams)) + ")) " +
                               "ON p.ProductID=ISNULL(s.ProductID, b.ProductID) " +
                               "WHERE " + msGetClause(oClientInfo, sParams, true);
                        break;
                    }
            }

            rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
            lCount = Sys.Tools.DataTypeFunctions.glCInt(rs.get_Fields(0).Value);
            rs.Close();
            rs = null;

            // Ceiling division: 45 products with a page size of 20 give (44 / 20) + 1 = 3 pages,
            // and 0 products give 0 pages.
            if (lCount > 0)
                functionReturnValue = (lCount - 1) / lPagesize + 1;
            else
                functionReturnValue = 0;

            return functionReturnValue;

        }

        /// <summary>
        /// Returns null, so no group footer is supplied.
        /// </summary>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        /// <summary>
        /// Builds the WHERE clause shared by all queries. It combines the caller's filter and
        /// attribute clauses (rewritten from tdProducts. to the p alias), the product number range,
        /// the product group, the period and division limits, and entity permissions.
        /// bComparePeriods with bBody selects the full outer join form; otherwise s is joined to p
        /// here and one period range is used.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams, bool bComparePeriods = false, bool bBody = true)
        {
            string functionReturnValue;
            string sClause;
            string sSubClause;
            string sMetaClause;
            string sProductGroup;


            // Filter aus Berichtsaufruf
            sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");

            // Feldname-Umsetzungen
            sClause = Sys.Tools.StringFunctions.Replace(sClause, "tdProducts.", "p.", true);

            // Clauses aus Parametermaske
            sMetaClause = "txtProductFromExt:ProductNumber>='$1';txtProductToExt:ProductNumber<='$1'";
            // Each gsClauseAnd call adds one more condition to the combined clause built so far.
            sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sMetaClause, sParams));

            // Übrige Where-Clauses
            sClause = sClause.gsClauseAnd(Sys.Tools.StringFunctions.Replace(XmlFunctions.gsGetXMLText(sParams, "AttributeClause", ""), "tdProducts.", "p.", true));

            // Produktgruppe mit allen Untergruppen beachten
            sProductGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
            // With chkSubGroups empty, only the exact group matches. Otherwise the group's
            // ProductGroupTree value is used as a LIKE prefix; for example, a tree of "A.B"
            // matches every group whose tree starts with "A.B".
            if (sProductGroup.bIsNotNullOrEmpty())
            {
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
                    sClause = sClause.gsClauseAnd("p.ProductGroup=" + sProductGroup.gs2Sql());
                else
                {
                    // Baum holen und SubSelect daraus machen
                    string sGroupTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sProductGroup.gs2Sql());
                    // If the group has no tree value, the exact group match is used instead.
                    if (sGroupTree.bIsNotNullOrEmpty())
                        sClause = sClause.gsClauseAnd("p.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sGroupTree + "%").gs2Sql() + ")");
                    else
                        sClause = sClause.gsClauseAnd("p.ProductGroup=" + sProductGroup.gs2Sql());
                }
            }

            // ggf. Filter auf Periode
            if (bComparePeriods & bBody)
            {
                sMetaClause = "cboPeriodFrom:s.PurchasePeriod>=$1;cboPeriodTo:s.PurchasePeriod<=$1";
                sSubClause = XmlFunctions.gsBuildClauseFromXML(sMetaClause, sParams);
                // The "OR s.PurchasePeriod IS NULL" keeps rows where the full outer join found no
                // current-side record. The second argument passes whether a period sub-clause
                // exists.
                sClause = sClause.gsClauseAnd("((" + sSubClause + ") OR s.PurchasePeriod IS NULL)", sSubClause.bIsNotNullOrEmpty());

                sMetaClause = "cboComparePeriodFrom:b.PurchasePeriod>=$1;cboComparePeriodTo:b.PurchasePeriod<=$1";
                sSubClause = XmlFunctions.gsBuildClauseFromXML(sMetaClause, sParams);
                // The same applies to the comparison side, so products with only current figures
                // survive the b period filter.
                sClause = sClause.gsClauseAnd("((" + sSubClause + ") OR b.PurchasePeriod IS NULL)", sSubClause.bIsNotNullOrEmpty());
                // ggf. Filter auf aktuelle Division
                if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
                {
                    // Both sides get the division limit with an IS NULL alternative, again for
                    // rows that exist on only one side of the join.
                    sClause = sClause.gsClauseAnd("(s.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString() + " OR s.DivisionNr IS NULL)");
                    sClause = sClause.gsClauseAnd("(b.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString() + " OR b.DivisionNr IS NULL)");
                }
            }
            else
            {
                // Non-body queries use an implicit join, so this term links the statistic or
                // budget table s to the products p.
                sClause = sClause.gsClauseAnd("(s.ProductID=p.ProductID)");
                if (bComparePeriods)
                    sMetaClause = "cboComparePeriodFrom:PurchasePeriod>=$1;cboComparePeriodTo:PurchasePeriod<=$1";
                else
                    sMetaClause = "cboPeriodFrom:PurchasePeriod>=$1;cboPeriodTo:PurchasePeriod<=$1";
                sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sMetaClause, sParams));
                // ggf. Filter auf aktuelle Division
                if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
                    sClause = sClause.gsClauseAnd("s.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
            }

            // Mandanten- und/oder Bereichseinschränkungen holen
            string clauseEntityPermissionClause = Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products", "");
            if (clauseEntityPermissionClause.bIsNotNullOrEmpty())
            {
                clauseEntityPermissionClause = Sys.Tools.StringFunctions.Replace(clauseEntityPermissionClause, "tdProducts.", "p.", false);
                sClause = sClause.gsClauseAnd(clauseEntityPermissionClause);
            }

            functionReturnValue = sClause;

            return functionReturnValue;
        }

        /// <summary>
        /// Returns an empty string when the report currency equals the internal currency of the
        /// client's current period. Otherwise it returns " * " followed by the conversion
        /// multiplier as text, ready to append inside a SUM expression.
        /// </summary>
        private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
        {
            string functionReturnValue;

            string sClientCurrency;
            string sReportCurrency;
            int lClientPeriod;

            sReportCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            lClientPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
            sClientCurrency = Currencies.gsCurrUnitInternal(oClientInfo, lClientPeriod);

            if (sReportCurrency == sClientCurrency)
                functionReturnValue = "";
            else
                functionReturnValue = " * " + Sys.Tools.DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, lClientPeriod, sClientCurrency, 0, sReportCurrency));

            return functionReturnValue;

        }

        /// <summary>
        /// Mode "1" gives cData as a percentage of cDataComp and mode "2" the percentage change;
        /// for example, 120 against 100 gives 120 or 20. Any other mode, or a cDataComp of 0 (whose
        /// division exception is swallowed by the catch), returns 0.
        /// </summary>
        private decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode)
        {
            decimal functionReturnValue = default;

            try
            {
                switch (sCompareMode ?? "")
                {
                    case "1":
                        {
                            functionReturnValue = cData * 100 / cDataComp;
                            break;
                        }

                    case "2":
                        {
                            functionReturnValue = ((cData - cDataComp) * 100) / cDataComp;
                            break;
                        }
                }
            }
            catch
            {
            }

            return functionReturnValue;
        }
    }
}
