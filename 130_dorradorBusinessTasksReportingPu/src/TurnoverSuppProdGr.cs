/*
 * Builds a purchase-statistics report of supplier turnover summed per product group, with one
 * method each for the caption, column header, paged body, grand-total footer and page count, all
 * reading the same XML parameter string. The body, footer and page count share one WHERE clause
 * from msGetClause, so paging and totals match the listed rows. Turnover is scaled by a currency
 * multiplier whenever the chosen currency differs from the internal one. Whether quantities are
 * shown depends on the SingleQuantities general property, which is read from the database on every
 * call.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using System;

//SuppTurnover by Productgroups

namespace dorrador.BusinessTasks.Reporting.PurchaseStat
{
    public class TurnoverSuppProdGr : IRptInterface
    {
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
           
            string sCaption = "";

            // The caption uses the supplier's display text from txtSupplierExt, while the filter
            // in msGetClause uses the numeric ID from txtSupplier.
            string sSupplierName = XmlFunctions.gsGetXMLText(sParams, "txtSupplierExt");
            if (sSupplierName.bIsNotNullOrEmpty())
                sCaption = StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo, "Umsätze Lieferant $1 nach Artikelgruppen "), "$1", sSupplierName, true);
            else
                sCaption = Dictionary.gsTranslate(oClientInfo, "Umsätze aller Lieferanten nach Artikelgruppen");

            string sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency","");
            // The rate is looked up for the client's current period, not for the reported period
            // range.
            string sExchangeRate = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency);
            sCaption = sCaption + " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;

            if (sExchangeRate.bIsNotNullOrEmpty())
                sCaption = sCaption + " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sExchangeRate;

            // This closes the parenthesis opened above whether or not a rate was appended, e.g.
            // "... nach Artikelgruppen (in X )" when no rate exists.
            sCaption += " )";

            
            return sCaption;
        }
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // Returns an empty string for every kind of info string.
            return "";
        }
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRptHeader = new clsRptHeader();
            oRptHeader.gAddItem("100", "Artikelgruppe");
            oRptHeader.gAddItem("*", "Bezeichnung");
            // The quantity column's style comes from mnQuantityStyle: 8 when SingleQuantities is
            // 0, otherwise 0.
            oRptHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.RightTop, "", mnQuantityStyle(oClientInfo));  
            oRptHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.RightTop);                          
            // Column titles are added as German source texts and translated in one pass here.
            oRptHeader.gbTranslateDescriptions(oClientInfo);                            
            return (oRptHeader);
        }
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rsData;
            int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            string sSQL;
            // This is either empty or " * n". It is placed inside CONVERT after SUM(Turnover), so
            // the summed turnover is converted before the cast to Money.
            string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            // ProductGroup is selected twice, once under the alias EntityProductGroups. Because
            // the grouping is on ProductGroup only, MIN(ProductGroupDesc) picks a single
            // description per group. The LEFT JOIN keeps purchase rows whose group has no entry in
            // tdProductGroups.
            sSQL = "SELECT tdStatPurchaseDetail.ProductGroup AS EntityProductGroups, "
                + "   ProductGroup,MIN(ProductGroupDesc), "
                + "   SUM(Quantity) AS SumQuantity,CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover"
                + " FROM tdStatPurchaseDetail "
                + " LEFT JOIN tdProductGroups ON tdStatPurchaseDetail.ProductGroup=tdProductGroups.ProductGroupName "
                + " WHERE " + msGetClause(oClientInfo, sParams)
                + " GROUP BY tdStatPurchaseDetail.ProductGroup"
                + " ORDER BY " + msGetOrder(sParams);
        
            // Fetches only page lPage, using the reporting page size.
            rsData = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);
            return (rsData);
        }
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            clsRptFooter oRptFooter;
            Recordset rsSQL;
            string sSQL;
            string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
            
            // Uses the same FROM and WHERE as the body but has no GROUP BY, so it returns one
            // grand-total row.
            sSQL = "SELECT SUM(Quantity) AS SumQuantity, "
                + "CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover "
                + " FROM tdStatPurchaseDetail "
                + " LEFT JOIN tdProductGroups ON tdStatPurchaseDetail.ProductGroup=tdProductGroups.ProductGroupName "
                + " WHERE " + msGetClause(oClientInfo, sParams);
            
            rsSQL = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

            oRptFooter = new clsRptFooter();
            // The first two cells line up with the group and description columns.
            oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.RightTop);
            oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.RightTop);
            // The quantity total is added only when SingleQuantities is non-zero; otherwise the
            // footer has one fewer cell than the header.
            if (mbQuantity(oClientInfo))
                oRptFooter.gAddItem(StringFunctions.Format(rsSQL.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.RightTop);
            oRptFooter.gAddItem(StringFunctions.Format(rsSQL.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.RightTop);
            return (oRptFooter);
        }

        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            // Counts distinct product groups under the same clause, which matches the number of
            // grouped body rows.
            int lCount = dorrador.Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tdStatPurchaseDetail "
                + "LEFT JOIN tdProductGroups ON " +
                " tdStatPurchaseDetail.ProductGroup=tdProductGroups.ProductGroupName ", msGetClause(oClientInfo
                 , sParams), "DISTINCT tdStatPurchaseDetail.ProductGroup");

            // This is ceiling division: with 45 groups and a page size of 20, (44)/20+1 gives 3;
            // with 40 groups it gives 2. No rows gives 0 pages.
            if (lCount > 0)                
                return ((lCount - 1) / lPageSize + 1);
            else
                return (0);
        }

        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            // This report has no group footers.
            return (null);
        }

        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
            // Each entry pairs a parameter name with a condition template, and
            // gsBuildClauseFromXML fills $1 from that parameter's value.
            string sClauseDate = "cboPeriodFrom:PurchasePeriod>='$1';"
                + "cboPeriodTo:PurchasePeriod<='$1'";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sClauseDate, sParams));
            // A missing txtSupplier defaults to "0", and the flag below then skips the supplier
            // condition.
            int lSupplier = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtSupplier", Convert.ToString(0)));
            sClause = DataTools.gsClauseAnd(sClause, "tdStatPurchaseDetail.SupplierID = " + Convert.ToString(lSupplier), lSupplier != 0);
            // Restricts the report to the client's division unless chkAllDivisions holds any
            // value.
            sClause = DataTools.gsClauseAnd(sClause, "tdStatPurchaseDetail.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString(),
                XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty());
            return (sClause);
        }

        private string msGetOrder(string sParams)
        {
            // The value is inserted directly into ORDER BY. For that reason the loop below falls
            // back to ProductGroup on null or on any character other than letters, digits,
            // underscore, space, comma or period. For example, "SumTurnover DESC" passes, while
            // "SumTurnover;x" returns ProductGroup.
            string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "ProductGroup");
            if (sOrder == null)
                return ("ProductGroup");
            foreach (char cChar in sOrder)
            {
                if (!char.IsLetterOrDigit(cChar) && cChar != '_' && cChar != ' ' && cChar != ',' && cChar != '.')
                    return ("ProductGroup");
            }
            return (sOrder);
        }

        private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
        {
            string sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
            string sCurrencyInternal;
            int lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
            sCurrencyInternal = Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);
            // If the selected currency is the internal one, no scaling is applied. Otherwise the
            // multiplier from the internal to the selected currency for the current period is
            // appended as " * " plus its numeric text.
            if (sCurrency== sCurrencyInternal)
                return ("");
            else
                return " * " + DataTypeFunctions.Str(dorrador.Sys.Main.Currencies.gdCurrConvertMultiplier(oClientInfo
                    , lPeriod, sCurrencyInternal, 0d, sCurrency));
            
        }

        private bool mbQuantity(ClientInfo oClientInfo)
        {
            bool bShowSingleQuantities;
            // A property value of 0 hides quantity totals, and any other value shows them.
            if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'") == 0)
                bShowSingleQuantities = false;
            else
                bShowSingleQuantities = true;
            return (bShowSingleQuantities);
        }

        private int mnQuantityStyle(ClientInfo oClientInfo)
        {
            // Runs the same query as mbQuantity but maps the result to a header style number
            // instead of a flag.
            if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'") == 0)
               return 8;
            else
                return 0;
        }
    }
}
