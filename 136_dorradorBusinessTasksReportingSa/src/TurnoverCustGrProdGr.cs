/*
 * Builds a paged sales report of quantity, turnover and gross revenue per product group from
 * tdStatSalesDetail. The rows are filtered by sales period, customer group with optional
 * subgroups, division and CombinationsMark. The body, footer and page count share msGetClause, so
 * the totals and page count match the listed rows. The SingleQuantities general property decides
 * whether quantity is shown: the header reads it in mnQuantityStyle and the footer reads it in
 * mbQuantity. Revenue visibility follows the SalesRevenue permission in both places.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using System.Collections.Generic;
using System.Windows.Forms;

namespace dorrador.BusinessTasks.Reporting.SalesStat
{
    using wfSysData = dorrador.Sys.Data;
    using wfSysMain = dorrador.Sys.Main;
    using wfSysPermissions = dorrador.Sys.Permissions;
    using wfSysTools = dorrador.Sys.Tools;
    using wfSysXml = dorrador.Sys.Xml;
    
    using wfIRptInterface = dorrador.BusinessTasks.Reporting.wfIRptInterface;

    public class TurnoverCustGrProdGr : wfIRptInterface.IRptInterface
    {
        #region IRptInterface Members

        /// <summary>
        /// Same caption scheme as the per-product report, worded "nach Artikelgruppen". The rate
        /// text is appended only when gsCurrRateInfo returns some.
        /// </summary>
        public string gsGetRptCaption(wfSysData.ClientInfo oClientInfo,
            string sParams)
        {
            string sRetVal;
            string sCustomerGroupCaption = wfSysXml.XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup", "");
            if (sCustomerGroupCaption.bIsNotNullOrEmpty())
            {
                sRetVal = wfSysTools.StringFunctions.Replace(
                    wfSysMain.Dictionary.gsTranslate(oClientInfo, "Umsätze Kundengruppe $1 nach Artikelgruppen "),
                    "$1", sCustomerGroupCaption);
            }
            else
            {
                sRetVal = wfSysMain.Dictionary.gsTranslate(oClientInfo, "Umsätze aller Kundengruppen nach Artikelgruppen");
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
        /// Defines five columns; goGetRptFooter adds its cells in the same order. Menge is hidden
        /// when SingleQuantities is 0, and Roherlös is hidden without the SalesRevenue permission.
        /// </summary>
        public wfIRptInterface.clsRptHeader goGetRptHeader(wfSysData.ClientInfo oClientInfo,
            string sParams)
        {
            wfIRptInterface.PublicEnums.wfEnumStyles nAmountStyle = 
                0;
            if (!wfSysPermissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
                nAmountStyle = wfIRptInterface.PublicEnums.wfEnumStyles.eHiddenColumn;

            wfIRptInterface.clsRptHeader oRetVal = new wfIRptInterface.clsRptHeader();
            oRetVal.gAddItem("100", "Artikelgruppe", wfIRptInterface.PublicEnums.wfEnumAligns.eLeft);
            oRetVal.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.eLeft);
            oRetVal.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.eRight, "",
                mnQuantityStyle(oClientInfo));
            oRetVal.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
            oRetVal.gAddItem("100", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.eRight, "", (int)nAmountStyle);
            
            oRetVal.gbTranslateDescriptions(oClientInfo, "", "*");

            return oRetVal;
        }

        /// <summary>
        /// Returns one row per ProductGroup value of the detail rows. The description comes from
        /// the joined tdProductGroups row through MIN(), and the money sums are scaled by the
        /// currency multiplier.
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

            string sOrder = wfSysXml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", "ProductGroup");
            // This check allows no parentheses. So "SumTurnover DESC" is kept, while
            // "MIN(ProductGroupDesc)" or any text with quotes or semicolons falls back to
            // ProductGroup.
            if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", @"^[\w\.\s,\[\]]+$")) sOrder = "ProductGroup";
            sSql = "SELECT tdStatSalesDetail.ProductGroup AS EntityProductGroups," +
                "    ProductGroup," + 
                "MIN(ProductGroupDesc),    SUM(Quantity) AS SumQuantity,   CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier +
                ") AS SumTurnover,   CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + 
                ") AS SumRevenue "+
                "FROM tdStatSalesDetail LEFT JOIN tdProductGroups ON       tdStatSalesDetail.ProductGroup=tdProductGroups.ProductGroupName  WHERE " +
                msGetClause(oClientInfo, sParams) + " GROUP BY tdStatSalesDetail.ProductGroup ORDER BY " +
                sOrder;

            orsRetVal = wfSysData.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSql);

            return orsRetVal;
        }

        /// <summary>
        /// Totals come from one ungrouped query over the same join and clause as the body. The row
        /// starts with a blank under Artikelgruppe and "Gesamt" under Bezeichnung.
        /// </summary>
        public wfIRptInterface.clsRptFooter goGetRptFooter(wfSysData.ClientInfo oClientInfo,
            string sParams, ref string sRepeatParam)
        {
            string sSql;

            wfIRptInterface.clsRptFooter oRetVal;
            wfSysData.Recordset orsTmp;

            string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            sSql = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, " +
                "CONVERT(Money,SUM(Revenue) " +
                sCurrencyMultiplier + ") AS SumRevenue FROM tdStatSalesDetail LEFT JOIN tdProductGroups ON       tdStatSalesDetail.ProductGroup=tdProductGroups.ProductGroupName  WHERE " + msGetClause(oClientInfo, sParams);

            orsTmp = wfSysData.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
            oRetVal = new wfIRptInterface.clsRptFooter();
            oRetVal.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.eLeft);
			oRetVal.gAddItem(wfSysMain.Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.eLeft);
            // The quantity total is added under the same property test that keeps the header's
            // Menge column visible.
            if (mbQuantity(oClientInfo))
                oRetVal.gAddItem(wfSysTools.StringFunctions.Format(orsTmp.get_Fields("SumQuantity").cValue, "#,##0.00"),
                    wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
            oRetVal.gAddItem(wfSysTools.StringFunctions.Format(orsTmp.get_Fields("SumTurnover").cValue, "#,##0.00"),
                wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
            // The revenue total appears only with the SalesRevenue permission, matching the
            // header's Roherlös style.
            if (wfSysPermissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
                oRetVal.gAddItem(wfSysTools.StringFunctions.Format(orsTmp.get_Fields("SumRevenue").cValue, "#,##0.00"),
                    wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
                
            return oRetVal;
        }

        /// <summary>
        /// Counts distinct product groups under the body's join and clause and rounds up. For
        /// example, 21 groups at page size 20 give (20 / 20) + 1 = 2 pages. Zero groups gives 0
        /// pages.
        /// </summary>
        public int glGetRptPageCount(wfSysData.ClientInfo oClientInfo,
            string sParams, ref string sInfoText)
        {

            int lPageSize =
                wfSysMain.Settings.glGetPageSize(oClientInfo,
                wfSysMain.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            int lTmp =
                wfSysData.DataMethods.glGetDBCount(oClientInfo, "tdStatSalesDetail LEFT JOIN tdProductGroups ON  tdStatSalesDetail.ProductGroup=tdProductGroups.ProductGroupName ", msGetClause(oClientInfo, sParams), "DISTINCT tdStatSalesDetail.ProductGroup");

            if (lTmp > 0) return ((lTmp-1) / lPageSize) + 1;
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
        /// Starts from FilterClause and ANDs on the period range. There are no product-range,
        /// product-group, catalog or permission filters here.
        /// </summary>
        private string msGetClause(wfSysData.ClientInfo oClientInfo, string sParams)
        {
            string sClause = wfSysXml.XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
            string sXmlClause;
            sXmlClause = "cboPeriodFrom:SalesPeriod>='$1';cboPeriodTo:SalesPeriod<='$1'";
            sClause = wfSysData.DataTools.gsClauseAnd(sClause, wfSysXml.XmlFunctions.gsBuildClauseFromXML(sXmlClause, sParams));

            // With the "0" fallback, a missing cboCustomerGroup still restricts rows to group "0".
            // Here the subgroup switch is read from chkSubGroups, and it includes every group
            // whose tree path starts with this group's path.
            string sCustomerGroup = wfSysXml.XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup", "0");
            if (sCustomerGroup.bIsNotNullOrEmpty())
            {
                if (wfSysXml.XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
                    sClause = wfSysData.DataTools.gsClauseAnd(sClause, "tdStatSalesDetail.CustomerGroup=" + sCustomerGroup.gs2Sql());
                else
                {
                    string sTmp = wfSysData.DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", 
                        "tdCustomerGroups", "CustomerGroupName=" + sCustomerGroup.gs2Sql());
                    if (sTmp.bIsNotNullOrEmpty())
                        sClause = wfSysData.DataTools.gsClauseAnd(sClause, 
                            "tdStatSalesDetail.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " +
                            (sTmp + "%").gs2Sql() + ")");
                    else
                        sClause = wfSysData.DataTools.gsClauseAnd(sClause, "tdStatSalesDetail.CustomerGroup=" + sCustomerGroup.gs2Sql());
                }
            }

            // The division limit depends on a flag that is true only when chkAllDivisions is
            // empty.
            sClause = wfSysData.DataTools.gsClauseAnd(sClause, "tdStatSalesDetail.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString(),
                        wfSysXml.XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty());

            // Mark 0 always counts, plus mark 1 when chkSplitSets is empty or mark 2 when it is
            // set.
            if (wfSysXml.XmlFunctions.gsGetXMLText(sParams, "chkSplitSets", "").bIsNullOrEmpty())
                sClause = wfSysData.DataTools.gsClauseAnd(sClause, "(CombinationsMark=0 OR CombinationsMark=1)");
            else
                sClause = wfSysData.DataTools.gsClauseAnd(sClause, "(CombinationsMark=0 OR CombinationsMark=2)");

            return sClause;
        }

        /// <summary>
        /// Returns an empty string when the chosen currency is the internal one for the current
        /// period. Otherwise it returns " * " and the conversion factor that the body and footer
        /// append to their money sums.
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

        /// <summary>
        /// True when the SingleQuantities property value is non-zero.
        /// </summary>
        private bool mbQuantity(wfSysData.ClientInfo oClientInfo)
        {
            if (wfSysData.DataMethods.glGetDBValue(oClientInfo, "PropertyValue", 
                    "tdGeneralProperties", "PropertyName='SingleQuantities'") != 0)
                return true;
            else
                return false;
        }

        /// <summary>
        /// Uses the opposite test to mbQuantity, so the header hides Menge exactly when the footer
        /// leaves out the quantity total.
        /// </summary>
        private int mnQuantityStyle(wfSysData.ClientInfo oClientInfo)
        {
            if (wfSysData.DataMethods.glGetDBValue(oClientInfo, "PropertyValue",
                    "tdGeneralProperties", "PropertyName='SingleQuantities'") == 0)
                return (int)wfIRptInterface.PublicEnums.wfEnumStyles.eHiddenColumn;
            else
                return 0;
        }
        
        #endregion
    }
}
