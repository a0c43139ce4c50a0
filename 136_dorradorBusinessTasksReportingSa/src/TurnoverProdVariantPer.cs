/*
 * Builds a sales report for one product, and optionally one main variant, with one row per period
 * of the year chosen in cboYear, showing quantity, turnover and gross revenue, optionally next to
 * the prior year's figures. All inputs arrive as XML in sParams and are read with XmlFunctions in
 * each method. The body and footer build SQL text with $...$ placeholders that are then replaced
 * according to cboCompareValues and cboCompareMode, and msGetClause supplies every WHERE
 * condition. The header columns, the body's column order and the footer's cell order all depend on
 * those same two settings and on the SalesRevenue permission, so they must be changed together.
 */
using System;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.Reporting.SalesStat
{
    public class TurnoverProdVariantPer : IRptInterface
    {
        /// <summary>
        /// Assembles the title from translated fragments: product heading, comparison suffix after
        /// a line break, then a bracket with currency, rate and, when a product is set, its base
        /// unit read from tdProducts.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string functionReturnValue = null;
            string sProductExt = XmlFunctions.gsGetXMLText(sParams, "txtProductExt");
            string sProduct = XmlFunctions.gsGetXMLText(sParams, "txtProduct");
            string sCompare = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            // With no txtProductExt text, the generic variant heading is used instead of naming
            // the product.
            if (sProductExt.bIsNullOrEmpty())
            {
                functionReturnValue = Dictionary.gsTranslate(oClientInfo, "Artikelvariantenumsätze nach Perioden");
            }
            else
            {
                functionReturnValue = Dictionary.gsTranslate(oClientInfo, "Umsätze für Artikel");
                functionReturnValue = functionReturnValue + " " + sProductExt + " " + Dictionary.gsTranslate(oClientInfo, "nach Perioden");
            }
            // cboCompareValues "1" gives the prior-year wording; any other non-zero value gives
            // the plan wording.
            if (sCompare != "0")
            {
                functionReturnValue += "<BR>";
                if (sCompare == "1")
                {
                    functionReturnValue = functionReturnValue + " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Vorjahreswerten");
                }
                else
                {
                    functionReturnValue = functionReturnValue + " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Planwerten");
                }
            }
            string sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
            // The rate is looked up for the client's current period, the same period
            // msGetCurrencyMultiplier uses, so the shown rate matches the factor applied in the
            // SQL.
            string sRate = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency);
            functionReturnValue = functionReturnValue + " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
            if (sRate.bIsNotNullOrEmpty())
            {
                functionReturnValue = functionReturnValue + " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sRate;
            }
            // Both branches close the bracket opened for the currency text; with a product the
            // base unit goes inside it.
            if (sProduct.bIsNullOrEmpty())
            {
                functionReturnValue += " )";
            }
            else
            {
                functionReturnValue = functionReturnValue + ", " + Dictionary.gsTranslate(oClientInfo, "Basismengeneinheit ") + " " + DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdProducts", "ProductID=" + sProduct.glCInt().ToString()) + ")";
            }
            return functionReturnValue;
        }
        /// <summary>
        /// Returns the same text whatever nInfoString is: a translated prompt when txtProduct is
        /// missing or parses to 0, otherwise an empty string.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
        {
            int lProduct = XmlFunctions.gsGetXMLText(sParams, "txtProduct", "0").glCInt();
            if (lProduct == 0)
            {
                return Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie einen Artikel ein!");
            }
            else
            {
                return string.Empty;
            }
        }
        /// <summary>
        /// Defines the visible columns, whose order must match the body's SQL column order: Period,
        /// description, quantity, turnover, revenue, with compare and percentage columns
        /// interleaved after each measure.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRptHeader = new clsRptHeader();

            // The percentage columns exist only when cboCompareMode is not "0", which matches the
            // body and footer adding the computed QuantityCompare, TurnoverCompare and
            // RevenueCompare columns only in modes "1" and "2".
            bool bCompareRate = (XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0") != "0");
            wfEnumStyles nStyle = 0;
            // Without the SalesRevenue permission the revenue columns stay in the header but get
            // the hidden style, so column positions still line up with the body rows.
            if (!dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue"))
            {
                nStyle = wfEnumStyles.wfStyleHidden;
            }

            // Only "0" and "1" add columns; any other value leaves the header empty.
            switch (XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0"))
            {
                case "0":
                    oRptHeader.gAddItem("100", "Periode");
                    oRptHeader.gAddItem("*", "Bezeichnung");
                    oRptHeader.gAddItem("100", "Menge", wfEnumAligns.nAlignRight);
                    oRptHeader.gAddItem("100", "Umsatz", wfEnumAligns.nAlignRight);
                    oRptHeader.gAddItem("100", "Roherlös", wfEnumAligns.nAlignRight, "", (int)nStyle);
                    break;
                case "1":
                    oRptHeader.gAddItem("70", "Periode");
                    oRptHeader.gAddItem("*", "Bezeichnung");
                    oRptHeader.gAddItem("70", "Menge", wfEnumAligns.nAlignRight);
                    oRptHeader.gAddItem("70", "Vergl.Menge", wfEnumAligns.nAlignRight);
                    if (bCompareRate) oRptHeader.gAddItem("60", "%", wfEnumAligns.nAlignRight);
                    oRptHeader.gAddItem("70", "Umsatz", wfEnumAligns.nAlignRight);
                    oRptHeader.gAddItem("70", "Vergl.Umsatz", wfEnumAligns.nAlignRight);
                    if (bCompareRate) oRptHeader.gAddItem("60", "%", wfEnumAligns.nAlignRight);
                    oRptHeader.gAddItem("70", "Roherlös", wfEnumAligns.nAlignRight, "", (int)nStyle);
                    oRptHeader.gAddItem("70", "Vergl.Erlös", wfEnumAligns.nAlignRight, "", (int)nStyle);
                    if (bCompareRate) oRptHeader.gAddItem("60", "%", wfEnumAligns.nAlignRight, "", (int)nStyle);
                    break;
            }

            // Column captions are passed through translation after all items are added.
            oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");

            return oRptHeader;
        }

        /// <summary>
        /// Returns one page of rows for the periods of the chosen year, with sums from
        /// vwStatSalesVariants joined onto tdPeriods.
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset oRecordsetBody;

            // The page size comes from the reporting setting; glGetRptPageCount uses the same
            // setting so page numbers agree.
            int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting).glCInt();
            string sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            string sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
            string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
            // The LEFT JOIN keeps every period of the year even with no sales, leaving its sums
            // empty. Product, variant and standard filters go into the join condition with prefix
            // v1., while the WHERE only limits pe.Period to the year. sCurrencyMultiplier is
            // placed inside CONVERT, for example "Sum(Turnover)  * 1.2". The placeholders after
            // Quantity and Turnover are followed by further columns, so text put there must end in
            // a comma; the one after Revenue is last, so its text must start with one.
            string sSQL = "SELECT pe.Period,pe.PeriodDesc,Sum(Quantity) As Quantity,$QuantityCompare$" + "CONVERT(Money,Sum(Turnover) " + sCurrencyMultiplier + ") As Turnover,$TurnoverCompare$" + "CONVERT(Money,Sum(Revenue) " + sCurrencyMultiplier + ") As Revenue$RevenueCompare$ " + "FROM tdPeriods pe LEFT JOIN vwStatSalesVariants v1 ON v1.SalesPeriod=pe.Period AND " + msGetClause(oClientInfo, sParams, false, false, false, "v1.", true, true) + "WHERE " + msGetClause(oClientInfo, sParams, true, false, false, "pe.", false, false) + " GROUP BY pe.Period,pe.PeriodDesc ORDER BY pe.Period";
            string sCompareSQL;
            string sCompareClauseProduct;
            string sCompareClauseTurnover;
            string sCompareClauseRevenue;

            // With no comparison the placeholders are removed, leaving just Period, PeriodDesc,
            // Quantity, Turnover and Revenue.
            switch (sCompareValues)
            {
                case "0":
                    sSQL = dorrador.Sys.Tools.StringFunctions.Replace(sSQL, "$QuantityCompare$", string.Empty, true);
                    sSQL = dorrador.Sys.Tools.StringFunctions.Replace(sSQL, "$TurnoverCompare$", string.Empty, true);
                    sSQL = dorrador.Sys.Tools.StringFunctions.Replace(sSQL, "$RevenueCompare$", string.Empty, true);
                    break;
                case "1":
                    // Each subquery is correlated to the outer row: pe.Period-1000 is the same
                    // period one year earlier, because periods are numbered year times 1000 plus a
                    // sequence, for example 7012 compared with 6012. msGetClause with
                    // bComparePeriod also limits SalesPeriod to the prior year's range.
                    sCompareClauseProduct = "(SELECT Sum(Quantity) FROM vwStatSalesVariants v5 WHERE v5.SalesPeriod=pe.Period-1000 AND " + msGetClause(oClientInfo, sParams, true, true, true, "v5.", true, true) + ") As SumQuantityCompare,$Compare$";
                    sCompareClauseTurnover = "(SELECT CONVERT(Money,Sum(TurnOver) " + sCurrencyMultiplier + ") FROM vwStatSalesVariants v6 WHERE v6.SalesPeriod=pe.Period-1000 AND " + msGetClause(oClientInfo, sParams, true, true, true, "v6.", true, true) + ") As SumTurnoverCompare,$Compare$";
                    sCompareClauseRevenue = ",(SELECT CONVERT(Money,Sum(Revenue) " + sCurrencyMultiplier + ") FROM vwStatSalesVariants v7 WHERE v7.SalesPeriod=pe.Period-1000 AND " + msGetClause(oClientInfo, sParams, true, true, true, "v7.", true, true) + ") As SumRevenueCompare$Compare$";

                    switch (sCompareMode)
                    {
                        case "0":
                            sCompareClauseProduct = dorrador.Sys.Tools.StringFunctions.Replace(sCompareClauseProduct, "$Compare$", string.Empty, true);
                            sCompareClauseTurnover = dorrador.Sys.Tools.StringFunctions.Replace(sCompareClauseTurnover, "$Compare$", string.Empty, true);
                            sCompareClauseRevenue = dorrador.Sys.Tools.StringFunctions.Replace(sCompareClauseRevenue, "$Compare$", string.Empty, true);
                            break;
                        case "1":
                        case "2":
                            // Modes "1" and "2" add empty placeholder columns right after each
                            // compare sum, so the loop below can write the computed percentages
                            // into them.
                            sCompareClauseProduct = dorrador.Sys.Tools.StringFunctions.Replace(sCompareClauseProduct, "$Compare$", "'' As QuantityCompare,", true);
                            sCompareClauseTurnover = dorrador.Sys.Tools.StringFunctions.Replace(sCompareClauseTurnover, "$Compare$", "'' As TurnoverCompare,", true);
                            sCompareClauseRevenue = dorrador.Sys.Tools.StringFunctions.Replace(sCompareClauseRevenue, "$Compare$", ",'' As RevenueCompare", true);
                            break;
                    }
                    sSQL = dorrador.Sys.Tools.StringFunctions.Replace(sSQL, "$QuantityCompare$", sCompareClauseProduct, true);
                    sSQL = dorrador.Sys.Tools.StringFunctions.Replace(sSQL, "$TurnoverCompare$", sCompareClauseTurnover, true);
                    sSQL = dorrador.Sys.Tools.StringFunctions.Replace(sSQL, "$RevenueCompare$", sCompareClauseRevenue, true);
                    break;
            }

            // Only the requested page is fetched; the compare values are then computed per row in
            // code rather than in SQL.
            oRecordsetBody = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);

            while (!oRecordsetBody.EOF)
            {
                // The field exists only when compare mode "1" or "2" built the extra columns, so
                // the loop leaves the rows unchanged otherwise.
                if (oRecordsetBody.Fields.get_bItemExists("QuantityCompare"))
                {
                    // mcCompare yields 0 when the prior-year sum is zero, and the result is stored
                    // as formatted text in the empty string column.
                    oRecordsetBody.get_Item("QuantityCompare").Value = mcCompare(oRecordsetBody.get_Item("Quantity").cValue, oRecordsetBody.get_Item("SumQuantityCompare").cValue, sCompareMode).Format("#,##0.00");
                    oRecordsetBody.get_Item("TurnoverCompare").Value = mcCompare(oRecordsetBody.get_Item("Turnover").cValue, oRecordsetBody.get_Item("SumTurnoverCompare").cValue, sCompareMode).Format("#,##0.00");
                    oRecordsetBody.get_Item("RevenueCompare").Value = mcCompare(oRecordsetBody.get_Item("Revenue").cValue, oRecordsetBody.get_Item("SumRevenueCompare").cValue, sCompareMode).Format("#,##0.00");
                }
                oRecordsetBody.MoveNext();
            }
            // The loop leaves the cursor at EOF, so it is rewound before the recordset is returned
            // to the caller.
            oRecordsetBody.MoveFirst();

            return oRecordsetBody;
        }

        /// <summary>
        /// Builds one totals row over the whole chosen year, not just the current page, with one
        /// cell per visible header column in the same order.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            clsRptFooter oRptFooter = new clsRptFooter();
            string sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            string sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
            string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            // Unlike the body, the sums come straight from the view without tdPeriods, and the
            // period filter is applied to v1.SalesPeriod for the chosen year.
            string sSQL = "SELECT Sum(v1.Quantity) As SumQuantity,CONVERT(Money,Sum(v1.Turnover) " + sCurrencyMultiplier + ") As SumTurnover,CONVERT(Money,Sum(v1.Revenue) " + sCurrencyMultiplier + ") As SumRevenue $Compare$ FROM vwStatSalesVariants v1 WHERE " + msGetClause(oClientInfo, sParams, true, true, false, "v1.", true, true);
            string sCompareClause;
            Recordset oRecordsetFooter;
            switch (sCompareValues)
            {
                case "0":
                    sSQL = dorrador.Sys.Tools.StringFunctions.Replace(sSQL, "$Compare$", string.Empty, true);
                    break;
                case "1":
                    // These subqueries are not correlated; each returns the prior-year total under
                    // the same product and standard filters, and the comma rules match those in
                    // the body SQL.
                    sCompareClause = ",(SELECT Sum(Quantity) FROM vwStatSalesVariants v5 WHERE " + msGetClause(oClientInfo, sParams, true, true, true, "v5.", true, true) + ") As SumQuantityCompare,$QuantityCompare$" + "(SELECT CONVERT(Money,Sum(TurnOver) " + sCurrencyMultiplier + ") FROM vwStatSalesVariants v6 WHERE " + msGetClause(oClientInfo, sParams, true, true, true, "v6.", true, true) + ") As SumTurnoverCompare,$TurnoverCompare$" + "(SELECT CONVERT(Money,Sum(Revenue) " + sCurrencyMultiplier + ") FROM vwStatSalesVariants v7 WHERE " + msGetClause(oClientInfo, sParams, true, true, true, "v7.", true, true) + ") As SumRevenueCompare$RevenueCompare$ ";
                    switch (sCompareMode)
                    {
                        case "0":
                            sCompareClause = dorrador.Sys.Tools.StringFunctions.Replace(sCompareClause, "$QuantityCompare$", string.Empty, true);
                            sCompareClause = dorrador.Sys.Tools.StringFunctions.Replace(sCompareClause, "$TurnoverCompare$", string.Empty, true);
                            sCompareClause = dorrador.Sys.Tools.StringFunctions.Replace(sCompareClause, "$RevenueCompare$", string.Empty, true);
                            break;
                        case "1":
                        case "2":
                            sCompareClause = dorrador.Sys.Tools.StringFunctions.Replace(sCompareClause, "$QuantityCompare$", "'' As QuantityCompare,", true);
                            sCompareClause = dorrador.Sys.Tools.StringFunctions.Replace(sCompareClause, "$TurnoverCompare$", "'' As TurnoverCompare,", true);
                            sCompareClause = dorrador.Sys.Tools.StringFunctions.Replace(sCompareClause, "$RevenueCompare$", ",'' As RevenueCompare", true);
                            break;
                    }
                    sSQL = dorrador.Sys.Tools.StringFunctions.Replace(sSQL, "$Compare$", sCompareClause, true);
                    break;
            }
            // The query always returns exactly one aggregate row, so fields are read without
            // moving the cursor.
            oRecordsetFooter = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
            // The first two cells sit under the period and description columns; the second holds
            // the translated total label.
            oRptFooter.gAddItem(string.Empty, wfEnumAligns.nAlignRight);
            oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfEnumAligns.nAlignRight);
            oRptFooter.gAddItem(oRecordsetFooter.get_Item("SumQuantity").cValue.Format("#,##0.00"), wfEnumAligns.nAlignRight);
            if (sCompareValues != "0")
            {
                oRptFooter.gAddItem(oRecordsetFooter.get_Item("SumQuantityCompare").cValue.Format("#,##0.00"), wfEnumAligns.nAlignRight);
                // The percentage cell is added only when a compare mode is set, matching the extra
                // % column in the header.
                if (sCompareMode != "0") oRptFooter.gAddItem(mcCompare(oRecordsetFooter.get_Item("SumQuantity").cValue, oRecordsetFooter.get_Item("SumQuantityCompare").cValue, sCompareMode).Format("#,##0.00"), wfEnumAligns.nAlignRight);
            }
            oRptFooter.gAddItem(oRecordsetFooter.get_Item("SumTurnover").cValue.Format("#,##0.00"), wfEnumAligns.nAlignRight);
            if (sCompareValues != "0")
            {
                oRptFooter.gAddItem(oRecordsetFooter.get_Item("SumTurnoverCompare").cValue.Format("#,##0.00"), wfEnumAligns.nAlignRight);
                if (sCompareMode != "0") oRptFooter.gAddItem(mcCompare(oRecordsetFooter.get_Item("SumTurnover").cValue, oRecordsetFooter.get_Item("SumTurnoverCompare").cValue, sCompareMode).Format("#,##0.00"), wfEnumAligns.nAlignRight);
            }
            // Without the SalesRevenue permission the revenue cells are left out entirely, while
            // the header keeps those columns with a hidden style.
            if (dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue"))
            {
                oRptFooter.gAddItem(oRecordsetFooter.get_Fields("SumRevenue").cValue.Format("#,##0.00"), wfEnumAligns.nAlignRight);
                if (sCompareValues != "0")
                {
                    oRptFooter.gAddItem(oRecordsetFooter.get_Item("SumRevenueCompare").cValue.Format("#,##0.00"), wfEnumAligns.nAlignRight);
                    if (sCompareMode != "0") oRptFooter.gAddItem(mcCompare(oRecordsetFooter.get_Item("SumRevenue").cValue, oRecordsetFooter.get_Item("SumRevenueCompare").cValue, sCompareMode).Format("#,##0.00"), wfEnumAligns.nAlignRight);
                }
            }
            return oRptFooter;
        }
        /// <summary>
        /// Counts periods of the chosen year in tdPeriods and turns that into pages; with no
        /// product the count stays 0 and so does the result. Example: 12 periods and page size 10
        /// give (11 / 10) + 1 = 2 pages.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)

        {
            int lProduct = XmlFunctions.gsGetXMLText(sParams, "txtProduct", "0").glCInt();

            int lPageCount = 0;
            int lPageSize = 0;
            if (lProduct != 0)
            {
                lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting).glCInt();
                lPageCount = DataMethods.glGetDBCount(oClientInfo, "tdPeriods", msGetPeriodClause(oClientInfo, sParams, string.Empty, false, false));
            }
            if (lPageCount > 0)
            {
                return ((lPageCount - 1) / lPageSize) + 1;
            }
            else
            {
                return 0;
            }
        }
        /// <summary>
        /// The report has no grouping, so no group footer is produced.
        /// </summary>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        #region Private Routines

        /// <summary>
        /// Builds a range on the period number for one year: for cboYear "7" it yields
        /// Period&gt;=7000 AND Period&lt;=7999. bSalesPeriod switches the column to SalesPeriod of
        /// the view, and bPreviousYear moves the range one year back.
        /// </summary>
        private string msGetPeriodClause(ClientInfo oClientInfo, string sParams, string sPrefix, bool bSalesPeriod, bool bPreviousYear)
        {
            int lYear = XmlFunctions.gsGetXMLText(sParams, "cboYear", "").glCInt();
            if (bPreviousYear) lYear -= 1;
            if (bSalesPeriod)
            {
                return sPrefix + "SalesPeriod>=" + lYear.ToString() + "000 AND " + sPrefix + "SalesPeriod<=" + lYear.ToString() + "999";
            }
            else
            {
                return sPrefix + "Period>=" + lYear.ToString() + "000 AND " + sPrefix + "Period<=" + lYear.ToString() + "999";
            }
        }

        /// <summary>
        /// Combines the optional year range, product and variant filters and the standard division
        /// and set filters, all with sPrefix, into one AND-joined condition.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams, bool bWithPeriod, bool bSalesPeriod, bool bComparePeriod, string sPrefix, bool bWithProduct, bool bWithStdClause)
        {
            string sClause = string.Empty;
            // When bWithPeriod is false the clause starts empty, as in the body's join condition,
            // where the year limit is applied to the pe side instead.
            if (bWithPeriod) sClause = msGetPeriodClause(oClientInfo, sParams, sPrefix, bSalesPeriod, bComparePeriod);

            if (bWithProduct)
            {
                int lProduct = XmlFunctions.gsGetXMLText(sParams, "txtProduct", "0").glCInt();
                int lMainVariant = XmlFunctions.gsGetXMLText(sParams, "cboMainVariantID", "0").glCInt();
                if (lProduct != 0)
                {
                    // The main variant filter is added only together with a product; a variant
                    // without a product is ignored.
                    sClause = sClause.gsClauseAnd(sPrefix + "PosProductID=" + lProduct.ToString());
                    if (lMainVariant != 0)
                    {
                        sClause = sClause.gsClauseAnd(sPrefix + "MainVariantID=" + lMainVariant.ToString());
                    }
                }
                else
                {
                    // With no product the condition "1=2" matches nothing, so the body returns
                    // empty sums and the footer returns an empty total instead of figures for all
                    // products.
                    sClause = sClause.gsClauseAnd("1=2");
                }
            }
            if (bWithStdClause)
            {
                // Unless chkAllDivisions is set, rows are limited to the client's own division or
                // to rows with no division.
                if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions").bIsNullOrEmpty())
                {
                    sClause = sClause.gsClauseAnd("(" + sPrefix + "DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString() + " OR " + sPrefix + "DivisionNr IS NULL)");
                }
                // CombinationsMark 0 or NULL is always included; the chkSplitSets flag chooses
                // whether mark 1 or mark 2 rows are counted as well.
                if (XmlFunctions.gsGetXMLText(sParams, "chkSplitSets").bIsNullOrEmpty())
                {
                    sClause = sClause.gsClauseAnd("(" + sPrefix + "CombinationsMark=0 OR " + sPrefix + "CombinationsMark=1 OR " + sPrefix + "CombinationsMark IS NULL)");
                }
                else
                {
                    sClause = sClause.gsClauseAnd("(" + sPrefix + "CombinationsMark=0 OR " + sPrefix + "CombinationsMark=2 OR " + sPrefix + "CombinationsMark IS NULL)");
                }
            }
            // The clause is passed to any handlers of the "ReportClause" event for this report
            // name, and the value they leave in the "Clause" property replaces the built clause.
            DynamicObject oDynObj = new DynamicObject();
            oDynObj.set_Prop("Params", sParams);
            oDynObj.set_Prop("Clause", sClause);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", XmlFunctions.gsGetXMLText(sParams, "Report", ""), "", oDynObj);
            sClause = oDynObj.get_sProp("Clause", "");
            return sClause;
        }

        /// <summary>
        /// Returns SQL text to append to a sum: empty when the chosen currency is the internal unit
        /// of the current period, otherwise " * " followed by the conversion factor from the
        /// internal unit to that currency.
        /// </summary>
        private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
        {
            string sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
            string sCurrencyInternal;

            int lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
            sCurrencyInternal = Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);
            if (sCurrency == sCurrencyInternal)
            {
                return "";
            }
            else
            {
                return " * " + Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, sCurrencyInternal, 0d, sCurrency, 0d).Str();
            }
        }

        /// <summary>
        /// Mode "1" gives the value as a percent of the comparison value, for example 150 against
        /// 120 gives 125; mode "2" gives the change in percent, for the same figures (150 - 120) *
        /// 100 / 120 = 25. A zero comparison value makes decimal division throw, which is caught,
        /// and any other mode falls through, so both return 0.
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
            catch
            {
                // Division by zero error
            }
            return 0;
        }

        #endregion

    }

}
