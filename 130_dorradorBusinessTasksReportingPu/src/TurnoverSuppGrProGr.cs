/*
 * Builds a purchase turnover report with one row per product group, drawn from
 * tdStatPurchaseDetail and joined to tdProductGroups for descriptions. The rows can be narrowed by
 * period range, free filter clause, supplier group (optionally with its subgroups) and division.
 * msGetClause supplies the same WHERE text to the body, footer and page count, so the totals and
 * page numbers match the rows. The body's sort order comes from cboOrder after a pattern check.
 * Turnover is scaled into the chosen currency by a multiplier string built from the current
 * period's rate.
 */
using System;
using System.Text.RegularExpressions;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;

namespace dorrador.BusinessTasks.Reporting.PurchaseStat
{
    public class TurnoverSuppGrProGr : IRptInterface
    {
        /// <summary>
        /// Builds the title from the selected supplier group, then appends the currency and, when
        /// one is available, the current period's rate.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sReturn;
            string nSupplierGroup = XmlFunctions.gsGetXMLText(sParams, "cboSupplierGroup", "");
            if (nSupplierGroup.bIsNotNullOrEmpty())
                sReturn = StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo, "Umsätze Lieferantengruppe $1 nach Artikelgruppen "), "$1", nSupplierGroup, true);
            else
                sReturn = Dictionary.gsTranslate(oClientInfo, "Umsätze aller Lieferantengruppen nach Artikelgruppen");
            string sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            string sCurrencyRate = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency, 0);
            sReturn = sReturn + " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
            if (sCurrencyRate.bIsNotNullOrEmpty())
                sReturn = sReturn + " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrencyRate;
            sReturn = sReturn + " )";
            return sReturn;
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }

        /// <summary>
        /// Defines four fixed columns that must match the order of the body's SELECT list and of
        /// the footer cells. The quantity column gets a style from mnQuantityStyle.
        /// </summary>
        public wfIRptInterface.clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            wfIRptInterface.clsRptHeader oRptHeader;

            oRptHeader = new wfIRptInterface.clsRptHeader();
            oRptHeader.gAddItem("100", "Artikelgruppe", wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignLeft, "", 0);
            oRptHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignLeft, "", 0);
            oRptHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignRight, "", mnQuantityStyle(oClientInfo));
            oRptHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignRight, "", 0);

            oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");

            return oRptHeader;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset oRs;
            string sSQL;
            int lPageSize;

            lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            // Groups the detail rows by product group. MIN(ProductGroupDesc) gives one description
            // per group without adding it to the GROUP BY. The LEFT JOIN keeps detail rows whose
            // product group has no entry in tdProductGroups, and those rows get a NULL
            // description.
            sSQL = "SELECT tdStatPurchaseDetail.ProductGroup AS EntityProductGroups, " +
                   "   ProductGroup,MIN(ProductGroupDesc), " +
                   "   SUM(Quantity) AS SumQuantity, " +
                   "  CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover" +
                   " FROM tdStatPurchaseDetail LEFT JOIN tdProductGroups ON " +
                   "       tdStatPurchaseDetail.ProductGroup=tdProductGroups.ProductGroupName " +
                   " WHERE " + msGetClause(oClientInfo, sParams) +
                   " GROUP BY tdStatPurchaseDetail.ProductGroup ORDER BY " + msGetOrder(sParams);
            oRs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);
            return oRs;
        }

        /// <summary>
        /// Adds up the same filtered rows as the body, without grouping. The quantity total is only
        /// shown when SingleQuantities is non-zero.
        /// </summary>
        public wfIRptInterface.clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            wfIRptInterface.clsRptFooter oRptFooter;
            Recordset oRsWork;
            string sSQL;

            string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            sSQL = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier
                + ") AS SumTurnover FROM tdStatPurchaseDetail LEFT JOIN tdProductGroups ON " +
                   "       tdStatPurchaseDetail.ProductGroup=tdProductGroups.ProductGroupName " +
                   " WHERE " + msGetClause(oClientInfo, sParams);
            oRsWork = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
            oRptFooter = new wfIRptInterface.clsRptFooter();
            oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignRight, "");
            oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignRight, "");
            if (mbQuantity(oClientInfo))
                oRptFooter.gAddItem(StringFunctions.Format(oRsWork.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignRight, "");
            oRptFooter.gAddItem(StringFunctions.Format(oRsWork.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfenAlignRight, "");
            return oRptFooter;
        }

        /// <summary>
        /// Counts distinct product groups, which is one per body row, under the same join and
        /// clause. It then rounds up to pages, so 21 groups with a page size of 20 gives 2 pages.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize;
            int lCount;

            lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            lCount = DataMethods.glGetDBCount(oClientInfo, "tdStatPurchaseDetail LEFT JOIN tdProductGroups ON " +
                                                           "  tdStatPurchaseDetail.ProductGroup=tdProductGroups.ProductGroupName ",
                                                            msGetClause(oClientInfo, sParams), "DISTINCT tdStatPurchaseDetail.ProductGroup");
            if (lCount > 0)
                return (lCount - 1) / lPageSize + 1;
            else
                return 0;
        }

        /// <summary>
        /// Joins conditions with DataTools.gsClauseAnd, starting from the caller's FilterClause.
        /// The period bounds apply only for those cboPeriodFrom and cboPeriodTo values that
        /// gsBuildClauseFromXML finds and puts in place of $1.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause;
            string sFilter;
            string sSupplierGroup;
            string sTree;

            sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
            sFilter = "cboPeriodFrom:PurchasePeriod>='$1';cboPeriodTo:PurchasePeriod<='$1'";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sFilter, sParams));
            sSupplierGroup = XmlFunctions.gsGetXMLText(sParams, "cboSupplierGroup", "");
            if (sSupplierGroup.bIsNotNullOrEmpty())
            {
                // Without chkSubGroups only the exact group matches. With it, every group whose
                // tree value starts with this group's tree value matches. Equality is used again
                // if the group has no tree value.
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, "tdStatPurchaseDetail.SupplierGroup=" + sSupplierGroup.gs2Sql());
                else
                {
                    sTree = (DataMethods.gsGetDBValue(oClientInfo, "SupplierGroupTree", "tdSupplierGroups", "SupplierGroupName=" + sSupplierGroup.gs2Sql(), ""));
                    if (sTree.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, "tdStatPurchaseDetail.SupplierGroup IN (SELECT SupplierGroupName FROM tdSupplierGroups WHERE SupplierGroupTree LIKE " + (sTree + "%").gs2Sql() + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "tdStatPurchaseDetail.SupplierGroup=" + sSupplierGroup.gs2Sql());
                }
            }

            // The last argument tells gsClauseAnd whether to add the division condition: it is
            // added only when chkAllDivisions is empty.
            sClause = DataTools.gsClauseAnd(sClause, "tdStatPurchaseDetail.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr, XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty());
            return sClause;
        }

        /// <summary>
        /// Accepts cboOrder only as a comma-separated list of terms. Each term is a column, a
        /// table.column, or a one-argument function call, with optional ASC or DESC. For example,
        /// "SumTurnover DESC, ProductGroup" passes. Anything else, such as text containing quotes
        /// or semicolons, falls back to ProductGroup.
        /// </summary>
        private string msGetOrder(string sParams)
        {
            string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "ProductGroup");
            string sTerm = @"\s*(\w+(\.\w+)?|\w+\(\w+(\.\w+)?\))(\s+(ASC|DESC))?\s*";
            if (sOrder != null && Regex.IsMatch(sOrder, "^" + sTerm + "(," + sTerm + ")*$", RegexOptions.IgnoreCase))
                return sOrder;
            return "ProductGroup";
        }

        /// <summary>
        /// Returns "" when the chosen currency is the internal unit. Otherwise it returns " *
        /// factor" at the current period's rate, which is appended inside the turnover CONVERT.
        /// </summary>
        private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
        {
            string nCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            string nCurrencyIntern;
            int lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;

            nCurrencyIntern = Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);
            if (nCurrency == nCurrencyIntern)
                return "";
            else
                return " * " + DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, nCurrencyIntern, 0, nCurrency, 0));
        }

        private bool mbQuantity(ClientInfo oClientInfo)
        {
            if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'") != 0)
                return true;
            else
                return false;
        }

        /// <summary>
        /// Returns 8 when SingleQuantities is 0 and 0 otherwise. The header uses it as the style of
        /// the quantity column.
        /// </summary>
        private int mnQuantityStyle(ClientInfo oClientInfo)
        {
            if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'") == 0)
                return 8;
            else
                return 0;
        }

        public wfIRptInterface.clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }
    }
}
