/*
 * Produces a paged sales report of quantity, turnover and revenue per product and variant, either
 * for one customer or for all customers, by implementing the report interface. Each interface
 * method reads its own values from the same XML parameter string. The body, footer and page count
 * all end their SQL with the WHERE clause from msGetClause, so they filter the same rows of
 * vwStatSalesVariants. The body and footer also splice in the factor from msGetCurrencyMultiplier,
 * so amounts are converted to the chosen currency inside SQL. The footer adds its items in the
 * order of the header columns, so the totals fall under Menge, Umsatz and Roherlös.
 */
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Reporting.SalesStat
{
    public class TurnoverCustProdVariants : wfIRptInterface.IRptInterface
    {
        /// <summary>
        /// Builds the title from the customer text, the currency and the rate info. With no
        /// customer, currency EUR and no rate text, the result is the translation of "Umsätze aller
        /// Kunden nach Artikeln" followed by " (in EUR )".
        /// </summary>
        public string gsGetRptCaption(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            string sCap;
            //Header text
            string sCustomerText = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtCustomerExt");
            string sCurrency = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
            //set currency text
            string sCurrText = dorrador.Sys.Main.Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency, 0);
            // An empty customer text selects the generic title for all customers. Otherwise "$1"
            // in the translated template is replaced with the customer text.
            if (sCustomerText.bIsNotNullOrEmpty())
                sCap = dorrador.Sys.Tools.StringFunctions.Replace(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Umsätze Kunde $1 nach Artikeln "),
                                                  "$1", sCustomerText, true);
            else
                sCap = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Umsätze aller Kunden nach Artikeln");
            sCap = sCap + " (" + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
            // The rate part is added only when gsCurrRateInfo returns text for the current period
            // and the chosen currency.
            if (sCurrText.bIsNotNullOrEmpty())
                sCap = sCap + " - " + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrText;
            sCap = sCap + " )";
            return sCap;
        }

        /// <summary>
        /// This report returns no info text for any kind of info string.
        /// </summary>
        public string gsGetRptInfoString(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }

        public wfIRptInterface.clsRptHeader goGetRptHeader(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            wfIRptInterface.clsRptHeader oRptHeader = new wfIRptInterface.clsRptHeader();
            //permission check
            wfIRptInterface.PublicEnums.wfEnumStyles lStyle = 0;
            if (!dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
                lStyle = wfIRptInterface.PublicEnums.wfEnumStyles.wfRptStyleStrikeThru;
            oRptHeader.gAddItem("100", "Artikelnummer", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft);
            oRptHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft);
            oRptHeader.gAddItem("120", "Artikelgruppe", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft, "", wfIRptInterface.PublicEnums.wfEnumStyles.wfRptStyleOption1);
            oRptHeader.gAddItem("100", "Variante", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft);
            oRptHeader.gAddItem("80", "EAN", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft, "", wfIRptInterface.PublicEnums.wfEnumStyles.wfRptStyleOption1);
            oRptHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight, "", 0);
            oRptHeader.gAddItem("40", "BME", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft, "", wfIRptInterface.PublicEnums.wfEnumStyles.wfRptStyleOption1);
            oRptHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight);
            oRptHeader.gAddItem("100", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight, "", (int)lStyle);
            // Descriptions are translated once, after all columns are added, so the German texts
            // above serve as dictionary keys.
            oRptHeader.gbTranslateDescriptions(oClientInfo);
            return oRptHeader;
        }

        public dorrador.Sys.Data.Recordset grsGetRptBody(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
        {
            int lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
            // The sort expression is pasted into ORDER BY as it stands. The pattern allows only
            // word characters, dots, whitespace and commas, so "p.Matchcode DESC" is kept, while
            // anything with quotes, semicolons or dashes falls back to the product number.
            string sOrder = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", "p.ProductNumber");
            if (sOrder != null && !System.Text.RegularExpressions.Regex.IsMatch(sOrder, @"^[\w\.\s,]*$"))
                sOrder = "p.ProductNumber";
            // Rows are grouped per product and variant description. The EAN comes from the variant
            // row if one joins, otherwise from the product. The variant join only takes rows that
            // are not expired and whose VariantID equals both the sale's MainVariantID and its own
            // MainVariantID. With a multiplier of " * 1.1", the turnover column becomes
            // CONVERT(Money,SUM(Turnover) * 1.1). Every non-aggregated select column appears in
            // GROUP BY.
            string sSQL2 = "SELECT v1.PosProductID As EntityProducts, p.ProductNumber,p.Matchcode, pg.ProductGroupDesc, v1.VariantDesc, "
                + " ISNULL(pv.EANNumber, p.EANNUmber) AS EANNUmber,SUM(Quantity) As SumQuantity, p.BaseUnit,CONVERT(Money,SUM(Turnover) "
                + sCurrencyMultiplier + ") As SumTurnover,CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") As SumRevenue, p.BaseDecimals"
                + " FROM vwStatSalesVariants v1 LEFT JOIN tdProducts p ON p.ProductID=v1.PosProductID" +
                " LEFT JOIN tdProductVariants pv ON p.ProductID = pv.ProductID AND pv.IsExpired = 0 AND pv.VariantID = v1.MainVariantID" +
                " AND pv.VariantID = pv.MainVariantID" +
                " LEFT JOIN tdProductGroups pg ON p.ProductGroup=pg.ProductGroupName"
                + " WHERE " + msGetClause(oClientInfo, sParams) + " GROUP BY v1.PosProductID,p.ProductNumber,p.Matchcode,v1.VariantDesc,"
                + " ISNULL(pv.EANNumber, p.EANNUmber), pg.ProductGroupDesc, p.BaseDecimals, p.BaseUnit ORDER BY " + sOrder;

            // Only page lPage of lPageSize rows is loaded, so the formatting loop below touches
            // just that page.
            dorrador.Sys.Data.Recordset rs = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL2);
            // SumQuantity is replaced by a string formatted with the product's own BaseDecimals.
            // That is why BaseDecimals is selected, even though it has no header column.
            while (!rs.EOF)
            {
                rs.get_Fields("SumQuantity").Value = dorrador.Sys.Tools.DataTypeFunctions.gsFormatNumber(rs.get_Fields("SumQuantity").cValue, rs.get_Fields("BaseDecimals").lValue);

                rs.MoveNext();
            }
            return rs;
        }

        /// <summary>
        /// The totals come from one ungrouped query over every row the clause matches, not only the
        /// current page. It uses the same clause and currency factor as the body.
        /// </summary>
        public wfIRptInterface.clsRptFooter goGetRptFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            wfIRptInterface.clsRptFooter oRptFooter = new wfIRptInterface.clsRptFooter();
            dorrador.Sys.Data.Recordset rs;
            string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
            string sSQL = "SELECT SUM(Quantity) AS SumQuantity," +
                "CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover," +
                "CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue " +
                "FROM vwStatSalesVariants v1 LEFT JOIN tdProducts p ON p.ProductID=v1.PosProductID WHERE " + msGetClause(oClientInfo, sParams);
            rs = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
            //footer text
            oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight);
            oRptFooter.gAddItem(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Gesamt")
                                , wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight);
            oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight);
            oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight);
            oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight);
            // The quantity total always uses two decimals, whatever BaseDecimals the individual
            // products have.
            oRptFooter.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rs.get_Fields("SumQuantity").cValue, "#,##0.00")
                                , wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight);
            oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight);
            oRptFooter.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rs.get_Fields("SumTurnover").cValue, "#,##0.00")
                                , wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight);
            // Without SalesRevenue permission the revenue total is left out, so the footer has one
            // item fewer than the header.
            if (dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
                oRptFooter.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rs.get_Fields("SumRevenue").cValue, "#,##0.00")
                                , wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight);
            return oRptFooter;
        }

        /// <summary>
        /// The page count is the number of distinct product and main-variant pairs, rounded up to
        /// whole pages. For example, 45 pairs with a page size of 20 give (45 - 1) / 20 + 1 = 3
        /// pages. No rows give 0.
        /// </summary>
        public int glGetRptPageCount(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            dorrador.Sys.Data.FastRecordset rs =
                dorrador.Sys.Data.DataMethods.gfrsGetFastRecordsetDirect(oClientInfo,
                                 "SELECT DISTINCT v1.PosProductID,v1.MainVariantID FROM vwStatSalesVariants v1 LEFT JOIN tdProducts p ON p.ProductID=v1.PosProductID WHERE " + msGetClause(oClientInfo, sParams));
            int lRecordCount = rs.RecordCount;
            rs.Close();
            if (lRecordCount > 0)
                return (lRecordCount - 1) / lPageSize + 1;
            else
                return 0;
        }

        /// <summary>
        /// This report has no group footers.
        /// </summary>
        public wfIRptInterface.clsRptFooter goGetRptGroupFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        /// <summary>
        /// Builds the shared WHERE text by ANDing the free filter clause, ranges from the
        /// parameters, and the customer, division, product group, set and entity-permission
        /// conditions.
        /// </summary>
        private string msGetClause(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            string sClause = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "FilterClause");
            // The incoming filter names the product table as tdProducts. The queries alias it as
            // p, so the name is rewritten to match.
            sClause = dorrador.Sys.Tools.StringFunctions.Replace(sClause, "tdProducts", "p", true);
            // Each entry pairs a parameter name with a condition template, in which $1 takes the
            // parameter's value. This covers the product number range and the sales period range.
            string sMapping2 = "txtProductFromExt:p.ProductNumber>='$1';txtProductToExt:p.ProductNumber<='$1';" +
                "cboPeriodFrom:v1.SalesPeriod>='$1';cboPeriodTo:v1.SalesPeriod<='$1'";
            sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, dorrador.Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sMapping2, sParams));
            // A missing or zero customer number adds no customer condition, which yields the
            // all-customers report.
            int lCustomer = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtCustomer", "0"));
            sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "v1.CustomerID = " + lCustomer.ToString(), (lCustomer != 0));
            // The division filter applies only while chkAllDivisions is empty, which limits the
            // report to the user's current division.
            sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "v1.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString(),
                                    dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions").bIsNullOrEmpty());

            string sProductGroup = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboProductGroup");
            // Without chkSubGroups the product group must match exactly. With it, every group
            // whose ProductGroupTree starts with the chosen group's tree value is included, e.g. a
            // tree value "01.02" matches via LIKE '01.02%'.
            if (sProductGroup.bIsNotNullOrEmpty())
                if (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkSubGroups").bIsNullOrEmpty())
                    sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "p.ProductGroup=" + sProductGroup.gs2Sql());
                else
                {
                    string sProductGroupTree = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree",
                        "tdProductGroups", "ProductGroupName=" + sProductGroup.gs2Sql(), "",
                        dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // If the chosen group has no tree value, the code falls back to an exact group
                    // match.
                    if (sProductGroupTree.bIsNotNullOrEmpty())
                        sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "p.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sProductGroupTree + "%").gs2Sql() + ")");
                    else
                        sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "p.ProductGroup=" + sProductGroup.gs2Sql());
                }


            // One of the two CombinationsMark conditions is added on every call. Which one depends
            // only on whether chkSplitSets is set.
            if (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkSplitSets").bIsNullOrEmpty())
                sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "(CombinationsMark=0 OR CombinationsMark=1)");
            else
                sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "(CombinationsMark=0 OR CombinationsMark=2)");

            string sEntityClause = dorrador.Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products");
            if (sEntityClause.bIsNotNullOrEmpty())
            {
                // The permission clause refers to tdProducts.; it is rewritten to the p. alias
                // that these queries use.
                sEntityClause = dorrador.Sys.Tools.StringFunctions.Replace(sEntityClause, "tdProducts.", "p.", true);
                sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, sEntityClause);
            }
            return sClause;
        }

        /// <summary>
        /// Returns the SQL text that multiplies a sum into the chosen currency. It is empty when
        /// the chosen currency equals the internal currency of the current period, which leaves the
        /// sums unchanged.
        /// </summary>
        private string msGetCurrencyMultiplier(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            string sCurrencyFrom = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
            string sCurrencyTo;
            int lPeriodNr = oClientInfo.oClientProperties.lCurrentPeriod;
            sCurrencyTo = dorrador.Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, lPeriodNr);
            if (sCurrencyFrom == sCurrencyTo)
                return "";
            else
                return " * " + dorrador.Sys.Tools.DataTypeFunctions.Str(
                               dorrador.Sys.Main.Currencies.gdCurrConvertMultiplier(
                                  oClientInfo, lPeriodNr, sCurrencyTo, 0, sCurrencyFrom, 0));
        }
    }
}
