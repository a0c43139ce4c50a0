/*
 * Builds a paged purchase-turnover report with one row per supplier group, as stored on each
 * tdStatPurchaseDetail row, joined to tdSupplierGroups for the description. Caption, header, body,
 * footer and page count all read one XML parameter string, and the last three share the WHERE
 * clause from msGetClause. Turnover is scaled by the factor from msGetCurrencyMultiplier whenever
 * the chosen currency differs from the internal one. The 'SingleQuantities' property controls both
 * the hidden quantity column and the optional footer quantity cell. The clause here filters only
 * on speed input, period, product group and division.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

    //Internal
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Reporting.PurchaseStat 
{
    public class TurnoverProGrSuppGr : IRptInterface   
    {
        /// <summary>
        /// Apart from the wording "nach Lieferantengruppen", the caption is built like the
        /// per-supplier report's caption. A selected product group replaces $1.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sRptCaption;
            string p_sProdGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup");
            if (p_sProdGroup.bIsNotNullOrEmpty())
                sRptCaption = StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo, "Umsätze Artikelgruppe $1 nach Lieferantengruppen "), "$1", p_sProdGroup, true);
            else
                sRptCaption = Dictionary.gsTranslate(oClientInfo, "Umsätze aller Artikelgruppen nach Lieferantengruppen");

            // Currency and exchange rate 
            string p_sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
            // Rate information for the current period is appended only when it is non-empty,
            // inside the currency parentheses.
            string sExchangeRate = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, p_sCurrency, 0);

            sRptCaption += " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + p_sCurrency;
            if (sExchangeRate.bIsNotNullOrEmpty())
                sRptCaption += " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sExchangeRate;
            sRptCaption += " )";

            return sRptCaption;
        }
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }

        /// <summary>
        /// The four columns follow the order of the last four selected body columns: SupplierGroup,
        /// the description, SumQuantity and SumTurnover.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oHeader = new clsRptHeader();
            oHeader.gAddItem("100", "Lieferantengruppe", wfIRptInterface.PublicEnums.wfEnumAligns.wfeLeft);
            oHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfeLeft);
            // The quantity column is hidden when SingleQuantities is 0.
            oHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfeRight, "", mnQuantityStyle(oClientInfo));
            oHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfeRight);
            oHeader.gbTranslateDescriptions(oClientInfo);

            return oHeader;
        }


        /// <summary>
        /// Grouping is on the SupplierGroup stored in the detail rows, so SupplierGroup can be
        /// selected without an aggregate, while MIN() takes the joined description. The default
        /// order is SupplierGroup, and the currency multiplier text is appended inside CONVERT
        /// after SUM(Turnover).
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rs;
            string sSql;

            int p_nPagesize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            string p_sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            sSql = "SELECT tdStatPurchaseDetail.SupplierGroup AS EntitySupplierGroups,   " +
                   " SupplierGroup,MIN(SupplierGroupDesc),   " +
                   " SUM(Quantity) AS SumQuantity, " +
                   " CONVERT(Money,SUM(Turnover) " + p_sCurrencyMultiplier + ") AS SumTurnover" +
               " FROM tdStatPurchaseDetail" +
                    " LEFT JOIN tdSupplierGroups ON " +
                    "   tdStatPurchaseDetail.SupplierGroup=tdSupplierGroups.SupplierGroupName " +
               " WHERE " + msGetClause(oClientInfo, sParams) +
               " GROUP BY tdStatPurchaseDetail.SupplierGroup" +
               " ORDER BY " + msGetOrder(sParams, "SupplierGroup");
            // The reporting page size here must match the one glGetRptPageCount divides by.
            rs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, p_nPagesize, sSql);  // dynamic pagesize
            return rs;
        }

        /// <summary>
        /// This is the body query without GROUP BY, returning one row of grand totals under the
        /// same clause.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            clsRptFooter oFooter;
            Recordset rs;
            string sSql;
            string p_sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            sSql = "SELECT SUM(Quantity) AS SumQuantity, " +
                        " CONVERT(Money,SUM(Turnover) " + p_sCurrencyMultiplier + ") AS SumTurnover" +
                        " FROM tdStatPurchaseDetail" +
                        " LEFT JOIN tdSupplierGroups ON " +
                        "   tdStatPurchaseDetail.SupplierGroup=tdSupplierGroups.SupplierGroupName " +
                    " WHERE " + msGetClause(oClientInfo, sParams);
            rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
            oFooter = new clsRptFooter();

            // Summen           
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfeRight);
            oFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.wfeRight);
            // The quantity cell appears only when the header's quantity column is visible, which
            // keeps the footer cells aligned with the columns.
            if (mbQuantity(oClientInfo))
                oFooter.gAddItem(StringFunctions.Format(rs.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfeRight);
            oFooter.gAddItem(StringFunctions.Format(rs.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfeRight);

            return oFooter;
        }

        /// <summary>
        /// Pages are counted from the number of distinct SupplierGroup values under the body's
        /// clause. For example, 21 groups with a page size of 10 give (20 / 10) + 1 = 3. Zero
        /// groups give 0.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lRowCount;

            int p_nPagesize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            lRowCount = DataMethods.glGetDBCount(oClientInfo, "tdStatPurchaseDetail" +
                " LEFT JOIN tdSupplierGroups ON " +
                " tdStatPurchaseDetail.SupplierGroup=tdSupplierGroups.SupplierGroupName ",
                msGetClause(oClientInfo, sParams), "DISTINCT tdStatPurchaseDetail.SupplierGroup");

            if (lRowCount > 0)
                return ((lRowCount - 1) / p_nPagesize) + 1;    //at least 1 page of data 
            else
                return 0;
        }


        /// <summary>
        /// No group footers are produced.
        /// </summary>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, System.Object vntGroupValue)
        {
            return null;
        }

        // Procedures
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            // Further filters are ANDed onto the speed-input clause through gsClauseAnd.
            string sFromSp = XmlFunctions.gsGetXMLText(sParams, "FilterClause");   // Filter for SpeedInput fields

            // period filter
            {
                string sTranslation;

                // Only the period range is translated from parameters here. This report has no
                // supplier number range.
                sTranslation = "cboPeriodFrom:PurchasePeriod>='$1';" +
                               "cboPeriodTo:PurchasePeriod<='$1'";

                sFromSp = DataTools.gsClauseAnd(sFromSp, XmlFunctions.gsBuildClauseFromXML(sTranslation, sParams));
            }


            // produktgruppe 
            {
                string p_sProdGroup;

                // Unlike the per-supplier report, subgroup inclusion for product groups is
                // switched by chkSubGroups here.
                p_sProdGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
                if (p_sProdGroup.bIsNotNullOrEmpty())
                {
                    if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups").bIsNullOrEmpty())
                        sFromSp = DataTools.gsClauseAnd(sFromSp, "tdStatPurchaseDetail.ProductGroup=" + p_sProdGroup.gs2Sql());
                    else
                    {
                        // Alle zur Artikelgruppe gehörenden Zeilen
                        string p_sProdTreeBottom;
                        // With a ProductGroupTree path found, LIKE 'path%' includes the group and
                        // all descendants. Without one, only the exact group is matched.
                        p_sProdTreeBottom = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree",
                                                                           "tdProductGroups", "ProductGroupName=" + p_sProdGroup.gs2Sql());
                        if (p_sProdTreeBottom.bIsNotNullOrEmpty())
                            sFromSp = DataTools.gsClauseAnd(sFromSp, "tdStatPurchaseDetail.ProductGroup IN (SELECT ProductGroupName " +
                                              " FROM tdProductGroups WHERE ProductGroupTree LIKE " + (p_sProdTreeBottom + "%").gs2Sql() + ")");
                        else
                            sFromSp = DataTools.gsClauseAnd(sFromSp, "tdStatPurchaseDetail.ProductGroup=" + p_sProdGroup.gs2Sql());
                    }
                }
            }


            // Division
            sFromSp = DataTools.gsClauseAnd(sFromSp, "tdStatPurchaseDetail.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString(),
                                            XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions").bIsNullOrEmpty());

            
            // The clause ends with the division condition, which is added only when
            // chkAllDivisions is empty. It is shared by body, footer and page count.
            return sFromSp;
        }

        private string msGetOrder(string sParams, string sDefaultOrder)
        {
            // only column expressions are accepted as sort order
            string p_sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", sDefaultOrder);
            // Only column lists pass the check: identifiers, numbers or single-column aggregates,
            // each optionally followed by ASC or DESC. Anything else, or null, gives the default
            // "SupplierGroup".
            const string sCol = @"(?:[A-Za-z_][A-Za-z0-9_]*(?:\.[A-Za-z_][A-Za-z0-9_]*)*|[0-9]+)";
            const string sItem = @"(?:(?:MIN|MAX|SUM|COUNT|AVG)\(\s*" + sCol + @"\s*\)|" + sCol + @")(?:\s+(?:ASC|DESC))?";
            if (p_sOrder == null || !Regex.IsMatch(p_sOrder, @"^\s*" + sItem + @"(?:\s*,\s*" + sItem + @")*\s*$", RegexOptions.IgnoreCase))
                return sDefaultOrder;
            return p_sOrder;
        }

        /// <summary>
        /// The method returns "" when the requested currency is the internal one for the current
        /// period. Otherwise it returns " * " followed by the conversion factor from internal to
        /// requested currency, appended to each SUM(Turnover).
        /// </summary>
        private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
        {
            // Faktor für Währungsumrechnung
            string p_sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            string p_sCurrencyInternal;
            int p_lPeriodID = oClientInfo.oClientProperties.lCurrentPeriod;
            p_sCurrencyInternal = Currencies.gsCurrUnitInternal(oClientInfo, p_lPeriodID);
            if (p_sCurrency == p_sCurrencyInternal)   // nothing to do
                return "";
            else
                return " * " + DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, p_lPeriodID,
                                                    p_sCurrencyInternal, 0, p_sCurrency, 0));
        }

        /// <summary>
        /// This is true for a non-zero SingleQuantities value, and it gates the footer quantity
        /// cell.
        /// </summary>
        private bool mbQuantity(ClientInfo oClientInfo)
        {
            return (DataMethods.glGetDBValue(oClientInfo, "PropertyValue",
                 "tdGeneralProperties", "PropertyName='SingleQuantities'", 0) != 0);
        }

        /// <summary>
        /// This returns the hidden style under exactly the condition where mbQuantity is false, so
        /// header and footer agree.
        /// </summary>
        private int mnQuantityStyle(ClientInfo oClientInfo)
        {
            if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue",
                "tdGeneralProperties", "PropertyName='SingleQuantities'", 0) == 0)
                return (int)wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden;
            else
                return 0;
        }
    }
}
