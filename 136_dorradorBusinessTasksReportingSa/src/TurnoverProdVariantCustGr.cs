/*
 * Produces a paged sales report for one product, and optionally one main variant, with quantity,
 * turnover and revenue grouped by customer group. It implements the report interface. The body,
 * footer and page count all filter vwStatSalesVariants with msGetClause. The body and footer
 * convert amounts to the chosen currency through msGetCurrencyMultiplier. A product is required:
 * without one, the info string asks for it, and the clause adds "1=2", so every query matches no
 * rows.
 */
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Reporting.SalesStat
{
    public class TurnoverProdVariantCustGr : wfIRptInterface.IRptInterface
    {
        /// <summary>
        /// Builds the title from the product text and the currency, plus the rate info when
        /// present. An empty product text gives the generic title for all products.
        /// </summary>
        public string gsGetRptCaption(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            string sCap;
            //Header text
            string sProductText = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtProductExt");
            string sCurrency = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
            //set currency text
            string sCurrText = dorrador.Sys.Main.Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency, 0);
            if (sProductText.bIsNotNullOrEmpty())
                sCap = dorrador.Sys.Tools.StringFunctions.Replace(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Umsätze Artikel $1 nach Kundengruppen "),
                                                  "$1", sProductText, true);
            else
                sCap = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Umsätze aller Artikel nach Kundengruppen");
            sCap = sCap + " (" + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
            if (sCurrText.bIsNotNullOrEmpty())
                sCap = sCap + " - " + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrText;
            sCap = sCap + " )";
            return sCap;
        }

        /// <summary>
        /// Returns a translated prompt while txtProduct is missing or converts to 0. Otherwise it
        /// returns an empty string; this matches the "1=2" condition in msGetClause.
        /// </summary>
        public string gsGetRptInfoString(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            int lProduct = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtProduct", "0"));
            if (lProduct == 0)
                return dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie einen Artikel ein!");
            else
                return string.Empty;
        }

        public wfIRptInterface.clsRptHeader goGetRptHeader(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            wfIRptInterface.clsRptHeader oRptHeader = new wfIRptInterface.clsRptHeader();
            //permission check
            wfIRptInterface.PublicEnums.wfEnumStyles lStyle = 0;
            // Without SalesRevenue permission, the Roherlös column header gets the strike-through
            // style.
            if (!dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
                lStyle = wfIRptInterface.PublicEnums.wfEnumStyles.wfRptStyleStrikeThru;
            oRptHeader.gAddItem("100", "Kundengruppe", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft);
            oRptHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignLeft);
            oRptHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight);
            oRptHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight);
            oRptHeader.gAddItem("100", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight, "", (int)lStyle);
            oRptHeader.gbTranslateDescriptions(oClientInfo);
            return oRptHeader;
        }

        public dorrador.Sys.Data.Recordset grsGetRptBody(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
        {
            int lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
            // The sort expression goes straight into ORDER BY. A value with characters other than
            // word characters, dots, whitespace or commas is replaced by CustomerGroup.
            string sOrder = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", "CustomerGroup");
            if (sOrder != null && !System.Text.RegularExpressions.Regex.IsMatch(sOrder, @"^[\w\.\s,]*$"))
                sOrder = "CustomerGroup";
            // The query groups by customer group and its description. The LEFT JOIN keeps customer
            // groups that have no row in tdCustomerGroups, with a null description.
            string sSQL2 = "SELECT v1.CustomerGroup As EntityCustomerGroups,v1.CustomerGroup,cg.CustomerGroupDesc,SUM(Quantity) As SumQuantity,"
                + "CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") As SumTurnover,CONVERT(Money,SUM(Revenue) "
                + sCurrencyMultiplier + ") As SumRevenue"
                + " FROM vwStatSalesVariants v1 LEFT JOIN tdCustomerGroups cg ON cg.CustomerGroupName=v1.CustomerGroup WHERE " + msGetClause(oClientInfo, sParams)
                + " GROUP BY v1.CustomerGroup,cg.CustomerGroupDesc ORDER BY " + sOrder;
            // The page is returned directly; quantities keep their database values.
            return dorrador.Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL2);
        }

        /// <summary>
        /// The totals are computed over all matching rows, not just the current page. There are
        /// five items, one per header column, or four without revenue permission.
        /// </summary>
        public wfIRptInterface.clsRptFooter goGetRptFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            wfIRptInterface.clsRptFooter oRptFooter = new wfIRptInterface.clsRptFooter();
            dorrador.Sys.Data.Recordset rs;
            string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
            string sSQL = "SELECT SUM(Quantity) AS SumQuantity,"
                + "CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover,"
                + "CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue "
                + "FROM vwStatSalesVariants v1 LEFT JOIN tdCustomerGroups cg ON cg.CustomerGroupName=v1.CustomerGroup WHERE "
                + msGetClause(oClientInfo, sParams);
            rs = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
            //footer text
            oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight);
            oRptFooter.gAddItem(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight);
            // Each total is formatted with thousands grouping and two decimals, e.g. 1234.5
            // becomes 1,234.50 under a culture that uses commas as group separators.
            oRptFooter.gAddItem(rs.get_Fields("SumQuantity").cValue.ToString("#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight);
            oRptFooter.gAddItem(rs.get_Fields("SumTurnover").cValue.ToString("#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight);
            if (dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
                oRptFooter.gAddItem(rs.get_Fields("SumRevenue").cValue.ToString("#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRptAlignRight);

            return oRptFooter;
        }

        /// <summary>
        /// The page count uses distinct customer groups, which matches the body's grouping. For
        /// example, 5 groups with a page size of 20 give (5 - 1) / 20 + 1 = 1 page.
        /// </summary>
        public int glGetRptPageCount(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            dorrador.Sys.Data.FastRecordset rs =
                dorrador.Sys.Data.DataMethods.gfrsGetFastRecordsetDirect(oClientInfo,
                                                    "SELECT DISTINCT v1.CustomerGroup FROM vwStatSalesVariants v1 LEFT JOIN tdCustomerGroups cg ON cg.CustomerGroupName=v1.CustomerGroup WHERE " + msGetClause(oClientInfo, sParams));
            int lRecordCount = rs.RecordCount;
            rs.Close();
            if (lRecordCount > 0)
                return (lRecordCount - 1) / lPageSize + 1;
            else
                return 0;
        }

        public wfIRptInterface.clsRptFooter goGetRptGroupFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        private string msGetClause(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            string sClause = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "FilterClause");
            // The free filter names tdCustomerGroups; it is rewritten to the cg alias used in
            // every query here.
            sClause = dorrador.Sys.Tools.StringFunctions.Replace(sClause, "tdCustomerGroups", "cg", true);
            // The period range is mapped to SalesPeriod without a table prefix.
            string sMapping2 = "cboPeriodFrom:SalesPeriod>='$1';cboPeriodTo:SalesPeriod<='$1'";
            sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, dorrador.Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sMapping2, sParams));
            int lProduct = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtProduct", "0"));
            int lMainVariantID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboMainVariantID", "0"));
            // The main-variant filter is added only together with a product. With no product,
            // "1=2" makes every query return nothing, so the page count is 0.
            if (lProduct != 0)
            {
                sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "v1.PosProductID=" + lProduct.ToString());
                if (lMainVariantID != 0)
                    sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "v1.MainVariantID=" + lMainVariantID.ToString());
            }
            else
                sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "1=2");
            // The division condition applies unless chkAllDivisions is set.
            sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "v1.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString(),
                                    dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions").bIsNullOrEmpty());
            // Exactly one CombinationsMark condition is added: 0 or 1 by default, and 0 or 2 when
            // chkSplitSets is set.
            if (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkSplitSets").bIsNullOrEmpty())
                sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "(CombinationsMark=0 OR CombinationsMark=1)");
            else
                sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "(CombinationsMark=0 OR CombinationsMark=2)");
            return sClause;
        }

        /// <summary>
        /// Returns an empty string when the chosen currency equals the internal currency of the
        /// current period. Otherwise it returns " * " and the conversion factor, which the queries
        /// place after SUM(Turnover) and SUM(Revenue).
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
