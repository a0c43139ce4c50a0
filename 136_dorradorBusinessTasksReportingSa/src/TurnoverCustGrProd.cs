/*
 * Builds a paged sales report of quantity, turnover and gross revenue per product from
 * tdStatSalesDetail. The rows can be filtered by product range, period, customer and product
 * group, catalog, division and product permissions. The body, footer and page count all take their
 * WHERE text from msGetClause, so the totals and page count cover exactly the rows the body lists.
 * goGetRptHeader must run before grsGetRptBody on the same instance, because it fills the
 * attribute SQL fragments that the body splices into its query.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using System.Windows.Forms;

namespace dorrador.BusinessTasks.Reporting.SalesStat
{
    using wfSysData = dorrador.Sys.Data;
    using wfSysMain = dorrador.Sys.Main;
    using wfSysPermissions = dorrador.Sys.Permissions;
    using wfSysTools = dorrador.Sys.Tools;
    using wfSysXml = dorrador.Sys.Xml;

    using wfIRptInterface = dorrador.BusinessTasks.Reporting.wfIRptInterface;
    
    public class TurnoverCustGrProd : wfIRptInterface.IRptInterface
    {
        #region IRptInterface Members

        /// <summary>
        /// The title names the selected customer group, or all groups when cboCustomerGroup is
        /// empty, followed by the cboCurrency value in parentheses. The rate text from
        /// gsCurrRateInfo is added only when it is non-empty.
        /// </summary>
        public string gsGetRptCaption(wfSysData.ClientInfo oClientInfo,
            string sParams)
        {
            string sRetVal;
            string sCustomerGroupCaption = wfSysXml.XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup", "");
            if (sCustomerGroupCaption.bIsNotNullOrEmpty())
            {
                sRetVal = wfSysTools.StringFunctions.Replace(
                    wfSysMain.Dictionary.gsTranslate(oClientInfo, "Umsätze Kundengruppe $1 nach Artikeln "),
                    "$1", sCustomerGroupCaption);
            }
            else
            {
                sRetVal = wfSysMain.Dictionary.gsTranslate(oClientInfo, "Umsätze aller Kundengruppen nach Artikeln");
            }
            
            string sCurrencyCaption = wfSysXml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            string sCaption = wfSysMain.Currencies.gsCurrRateInfo(oClientInfo,
                oClientInfo.oClientProperties.lCurrentPeriod, sCurrencyCaption);
            sRetVal += " (" + wfSysMain.Dictionary.gsTranslate(oClientInfo, "in") +
                " " + sCurrencyCaption;
            if (sCaption.bIsNotNullOrEmpty()) sRetVal += " - " + wfSysMain.Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCaption;
            sRetVal += " )";

            return sRetVal;
        }

        public string gsGetRptInfoString(wfSysData.ClientInfo oClientInfo,
            string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }

        /// <summary>
        /// Adds nine fixed columns and then the attribute columns. goGetRptFooter adds its total
        /// cells in this same column order.
        /// </summary>
        public wfIRptInterface.clsRptHeader goGetRptHeader(wfSysData.ClientInfo oClientInfo,
            string sParams)
        {
            wfIRptInterface.PublicEnums.wfEnumStyles nAmountStyle = 
                0;
            // Style 0 is kept unless the SalesRevenue task permission is missing, in which case
            // the Roherlös column gets the hidden style. goGetRptFooter checks the same permission
            // before adding the revenue total.
            if (!wfSysPermissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
                nAmountStyle = wfIRptInterface.PublicEnums.wfEnumStyles.eHiddenColumn;
            
            wfIRptInterface.clsRptHeader oRetVal = new wfIRptInterface.clsRptHeader();
            oRetVal.gAddItem("100", "Artikelnummer", wfIRptInterface.PublicEnums.wfEnumAligns.eLeft);
            oRetVal.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.eLeft);
            oRetVal.gAddItem("150", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.eLeft);
            oRetVal.gAddItem("150", "Bezeichnung(Zusatz)", wfIRptInterface.PublicEnums.wfEnumAligns.eLeft);
            oRetVal.gAddItem("100", "HSt-Nr.", wfIRptInterface.PublicEnums.wfEnumAligns.eLeft);
            oRetVal.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
            oRetVal.gAddItem("60", "BME", wfIRptInterface.PublicEnums.wfEnumAligns.eLeft);
            oRetVal.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
            oRetVal.gAddItem("100", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.eRight, 
                "", (int)nAmountStyle);

            // Through the ref arguments, this stores the attribute select, table and group-by SQL
            // fragments in the instance fields that grsGetRptBody concatenates into its query.
            wfIRptInterface.ReportingTools.gAddAttributeColumns(oClientInfo, 2000, oRetVal, true, 
                "tdStatSalesDetail.ProductID", 
                ref sAttrFields, ref sAttrTables, ref sAttrGroupFields);

            oRetVal.gbTranslateDescriptions(oClientInfo, "", "*");
            return oRetVal;
        }
        /// <summary>
        /// These stay null until goGetRptHeader runs. C# concatenates null as an empty string, so
        /// without the header call the body query simply has no attribute parts.
        /// </summary>
        private string sAttrFields;
        private string sAttrGroupFields;
        private string sAttrTables;

        /// <summary>
        /// Returns one row per ProductID. MIN() picks that product's texts from the joined
        /// tdProducts row, and SUM() totals quantity, turnover and revenue for every matching
        /// detail row.
        /// </summary>
        public wfSysData.Recordset grsGetRptBody(wfSysData.ClientInfo oClientInfo,
            string sParams, int lPage)
        {
            wfSysData.Recordset orsRetVal;

            string sSql;
            int lPageSize =
                wfSysMain.Settings.glGetPageSize(oClientInfo,
                wfSysMain.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
 
            // cboOrder is inserted as raw ORDER BY text, so it is kept only if it consists of word
            // characters, dots, spaces, commas, brackets and MIN/MAX/SUM/AVG/COUNT calls on a
            // single name. For example, "MIN(Matchcode) DESC, SumQuantity" passes. Any quote,
            // semicolon or other symbol makes it fall back to MIN(ProductNumber).
            string sOrder = wfSysXml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", "MIN(ProductNumber)");
            if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", @"^([\w\.\s,\[\]]|\b(MIN|MAX|SUM|AVG|COUNT)\(\s*[\w\.\[\]]+\s*\))+$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)) sOrder = "MIN(ProductNumber)";
            // The currency factor goes inside CONVERT. For example, with a multiplier of " * 1.2"
            // the column becomes CONVERT(Money,SUM(Turnover)  * 1.2). tdProducts is joined because
            // the clause filters on its columns.
            sSql = "SELECT tdStatSalesDetail.ProductID AS EntityProducts,    MIN(ProductNumber)," +
                "MIN(Matchcode),    MIN(tdProducts.Name1), MIN(tdProducts.Name2)," +
                "MIN(tdProducts.ManufacturerNumber),   SUM(Quantity) AS SumQuantity,   MIN(tdProducts.BaseUnit),    CONVERT(Money,SUM(Turnover) " +
                sCurrencyMultiplier + ") AS SumTurnover,   CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue " +
                sAttrFields + " " +
                "FROM tdStatSalesDetail " + 
                sAttrTables +
                " LEFT JOIN tdProducts ON  tdStatSalesDetail.ProductID=tdProducts.ProductID  WHERE " +
                msGetClause(oClientInfo, sParams) + " GROUP BY tdStatSalesDetail.ProductID " + sAttrGroupFields + " ORDER BY " +
                sOrder;

            orsRetVal = wfSysData.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSql);

            return orsRetVal;
        }

        /// <summary>
        /// Gets the grand totals with one ungrouped query over the same join and clause as the
        /// body. The cells then line up under the header: a blank under Artikelnummer, "Gesamt"
        /// under Kurzbezeichnung, three blanks, the quantity, a blank for BME, the turnover, and
        /// finally the revenue.
        /// </summary>
        public wfIRptInterface.clsRptFooter goGetRptFooter(wfSysData.ClientInfo oClientInfo,
            string sParams, ref string sRepeatParam)
        {
            string sSql;

            wfIRptInterface.clsRptFooter oRetVal;
            wfSysData.Recordset orsTmp;

            string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            sSql = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + 
                sCurrencyMultiplier + ") AS SumTurnover, " +
                "CONVERT(Money,SUM(Revenue) " +
                sCurrencyMultiplier + ") AS SumRevenue FROM tdStatSalesDetail LEFT JOIN tdProducts ON       tdStatSalesDetail.ProductID=tdProducts.ProductID  WHERE " + msGetClause(oClientInfo, sParams);

            orsTmp = wfSysData.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
            oRetVal = new wfIRptInterface.clsRptFooter();
            oRetVal.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.eLeft);
			oRetVal.gAddItem(wfSysMain.Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.eLeft);
            oRetVal.gAddItem("" , wfIRptInterface.PublicEnums.wfEnumAligns.eLeft);
            oRetVal.gAddItem("" , wfIRptInterface.PublicEnums.wfEnumAligns.eLeft);
            oRetVal.gAddItem("" , wfIRptInterface.PublicEnums.wfEnumAligns.eLeft);
            oRetVal.gAddItem(wfSysTools.StringFunctions.Format(orsTmp.get_Fields("SumQuantity").cValue, "#,##0.00"),
                wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
            oRetVal.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.eLeft);
            oRetVal.gAddItem(wfSysTools.StringFunctions.Format(orsTmp.get_Fields("SumTurnover").cValue, "#,##0.00"),
                wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
            // The revenue total is added only with the SalesRevenue permission, which matches the
            // hidden Roherlös column in the header.
            if (wfSysPermissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
                oRetVal.gAddItem(wfSysTools.StringFunctions.Format(orsTmp.get_Fields("SumRevenue").cValue, "#,##0.00"),
                    wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
                
            return oRetVal;
        }

        /// <summary>
        /// Counts distinct ProductIDs, which equals the number of grouped body rows, and rounds up
        /// to whole pages. For example, 45 products at page size 20 give (44 / 20) + 1 = 3 pages.
        /// No products gives 0 pages.
        /// </summary>
        public int glGetRptPageCount(wfSysData.ClientInfo oClientInfo,
            string sParams, ref string sInfoText)
        {

            int lPageSize =
                wfSysMain.Settings.glGetPageSize(oClientInfo,
                wfSysMain.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            int lTmp =
                wfSysData.DataMethods.glGetDBCount(oClientInfo, "tdStatSalesDetail LEFT JOIN tdProducts ON  tdStatSalesDetail.ProductID=tdProducts.ProductID ", msGetClause(oClientInfo, sParams), "DISTINCT tdStatSalesDetail.ProductID");

            if (lTmp > 0)
                return ((lTmp - 1) / lPageSize) + 1;
            return 0;
        }

        public wfIRptInterface.clsRptFooter goGetRptGroupFooter(wfSysData.ClientInfo oClientInfo,
            string sParams, object vntGroupValue)
        {
            return null;
        }
        #endregion

        #region Helper-Methods

        /// <summary>
        /// Starts from any FilterClause passed in sParams and ANDs each further condition onto it.
        /// </summary>
        private string msGetClause(wfSysData.ClientInfo oClientInfo, string sParams)
        {
            string sClause = wfSysXml.XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
            string sXmlClause;

            // Each "tag:condition" pair maps a parameter to a condition with $1 as the value
            // placeholder, giving inclusive ranges for product number and sales period.
            sXmlClause = "txtProductFromExt:ProductNumber>='$1';txtProductToExt:ProductNumber<='$1';cboPeriodFrom:SalesPeriod>='$1';cboPeriodTo:SalesPeriod<='$1'";
            sClause = wfSysData.DataTools.gsClauseAnd(sClause, wfSysXml.XmlFunctions.gsBuildClauseFromXML(sXmlClause, sParams));

            // The fallback here is "0" rather than empty. So when cboCustomerGroup yields nothing,
            // rows are still limited to group "0", while the caption, which uses an empty
            // fallback, names all groups.
            string sCustomerGroup = wfSysXml.XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup", "0");
            string sTmp;
            if (sCustomerGroup.bIsNotNullOrEmpty())
            {
                // Without chkCustSubGroups, only the exact group matches. With it, every group
                // whose CustomerGroupTree starts with this group's path is included; for example,
                // path "01" also covers "0105". An empty tree value falls back to the exact match.
                if (wfSysXml.XmlFunctions.gsGetXMLText(sParams, "chkCustSubGroups", "").bIsNullOrEmpty())
                    sClause = wfSysData.DataTools.gsClauseAnd(sClause, "tdStatSalesDetail.CustomerGroup=" + sCustomerGroup.gs2Sql());
                else
                {
                    sTmp = wfSysData.DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree",
                        "tdCustomerGroups", "CustomerGroupName=" + sCustomerGroup.gs2Sql());
                    if (sTmp.bIsNotNullOrEmpty())
                        sClause = wfSysData.DataTools.gsClauseAnd(sClause,
                            "tdStatSalesDetail.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " +
                            (sTmp + "%").gs2Sql() + ")");
                    else
                        sClause = wfSysData.DataTools.gsClauseAnd(sClause, "tdStatSalesDetail.CustomerGroup=" + sCustomerGroup.gs2Sql());
                }
            }
            // The flag passed with the division condition is true only when chkAllDivisions is
            // empty. This ties the limit to the client's current division to that checkbox.
            sClause = wfSysData.DataTools.gsClauseAnd(sClause, "tdStatSalesDetail.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString(),
                        wfSysXml.XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty());
            // Reuses sCustomerGroup to hold the product group. The same exact-or-subtree logic
            // then runs against ProductGroupTree and tdProducts.ProductGroup.
            sCustomerGroup = wfSysXml.XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
            if (sCustomerGroup.bIsNotNullOrEmpty())
            {
                if (wfSysXml.XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
                    sClause = wfSysData.DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup=" + sCustomerGroup.gs2Sql());
                else
                {
                    sTmp = wfSysData.DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree",
                        "tdProductGroups", "ProductGroupName=" + sCustomerGroup.gs2Sql());
                    if (sTmp.bIsNotNullOrEmpty())
                        sClause = wfSysData.DataTools.gsClauseAnd(sClause,
                            "tdProducts.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " +
                            (sTmp + "%").gs2Sql() + ")");
                    else
                        sClause = wfSysData.DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup=" + sCustomerGroup.gs2Sql());
                }
            }
            // A catalog number of 0 adds no catalog filter. Without chkSubCatalogs, or when the
            // catalog has no CatalogTree, products must be linked to that catalog itself.
            // Otherwise they may be linked to any catalog whose tree path starts with its path.
            int lCatalog = wfSysTools.DataTypeFunctions.glCInt(wfSysXml.XmlFunctions.gsGetXMLText(sParams, "txtProductCatalog", ""));
            if (lCatalog != 0)
            {
                if (wfSysXml.XmlFunctions.gsGetXMLText(sParams, "chkSubCatalogs", "").bIsNullOrEmpty())
                    sClause = sClause.gsClauseAnd(
                        " EXISTS(SELECT * FROM tdProductCatalogProducts pcp WHERE tdProducts.ProductID=pcp.ProductID AND pcp.CatalogID=" +
                        lCatalog.ToString() + ")");
                else
                {
                    sTmp = wfSysData.DataMethods.gsGetDBValue(oClientInfo, "CatalogTree",
                        "tdProductCatalogs", "CatalogID=" + lCatalog.ToString());
                    if (sTmp.bIsNullOrEmpty())
                        sClause = sClause.gsClauseAnd(
                            " EXISTS(SELECT * FROM tdProductCatalogProducts pcp WHERE tdProducts.ProductID=pcp.ProductID AND pcp.CatalogID=" +
                            lCatalog.ToString() + ")");
                    else
                        sClause = sClause.gsClauseAnd(
                            " EXISTS(SELECT * FROM tdProductCatalogProducts pcp " +
                            " INNER JOIN tdProductCatalogs pc ON pcp.CatalogID=pc.CatalogID " + 
                            " WHERE tdProducts.ProductID=pcp.ProductID AND pc.CatalogID IN " +
                            "    (SELECT CatalogID FROM tdProductCatalogs WHERE CatalogTree LIKE " +
                            (sTmp + "%").gs2Sql() + "))");
                }
            }

            // Rows with CombinationsMark 0 always count. Mark 1 is added when chkSplitSets is
            // empty, and mark 2 when it is set.
            if (wfSysXml.XmlFunctions.gsGetXMLText(sParams, "chkSplitSets", "").bIsNullOrEmpty())
                sClause = wfSysData.DataTools.gsClauseAnd(sClause, "(CombinationsMark=0 OR CombinationsMark=1)");
            else
                sClause = wfSysData.DataTools.gsClauseAnd(sClause, "(CombinationsMark=0 OR CombinationsMark=2)");
				
			// The product entity-permission clause is ANDed in only when one is returned.
			string sPermClause = wfSysPermissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products", "");
			if (sPermClause.bIsNotNullOrEmpty())
				sClause = wfSysData.DataTools.gsClauseAnd(sClause, sPermClause);

            return sClause;
        }

        /// <summary>
        /// Returns an empty string when cboCurrency equals the internal currency of the current
        /// period, so the sums stay unscaled. Otherwise it returns " * " followed by the conversion
        /// factor from the internal currency to the chosen one.
        /// </summary>
        private string msGetCurrencyMultiplier(wfSysData.ClientInfo oClientInfo, string sParams)
        {
            string sRetVal;
            string sCurr = wfSysXml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            string sCurrInt;
            int lPeriodNr = oClientInfo.oClientProperties.lCurrentPeriod;

            sCurrInt = wfSysMain.Currencies.gsCurrUnitInternal(oClientInfo, lPeriodNr);

            if (sCurr == sCurrInt)
                return "";
            sRetVal = " * " + wfSysTools.DataTypeFunctions.Str(
                wfSysMain.Currencies.gdCurrConvertMultiplier(oClientInfo,
                lPeriodNr, sCurrInt, 0, sCurr, 0));

            return sRetVal;
        }
        #endregion
    }
}
