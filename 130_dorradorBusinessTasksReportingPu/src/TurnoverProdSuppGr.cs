/*
 * Builds a purchase-statistics report of quantity and turnover summed per supplier group,
 * optionally for one product, through the IRptInterface members. The caption, body, footer and
 * page count all share the same filter from msGetClause, so the paged rows, their totals and the
 * page count cover the same data. Body and footer both take their currency factor from
 * msGetCurrencyMultiplier and the current period, so converted rows and totals use the same rate.
 */
using System;
using System.Text.RegularExpressions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Reporting.PurchaseStat
{
    public class TurnoverProdSuppGr : IRptInterface
    {
        /// <summary>
        /// Gibt den Überschriftstext des Reports zurück  
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sReturn;
            // With a product text the caption names it, HTML-encoded; without one it covers all
            // products.
            string productExt = XmlFunctions.gsGetXMLText(sParams, "txtProductExt");
            if(productExt.bIsNotNullOrEmpty())
                sReturn = StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo, "Umsätze Artikel $1 nach Lieferantengruppen "), "$1", System.Net.WebUtility.HtmlEncode(productExt), true);
            else
                sReturn = Dictionary.gsTranslate(oClientInfo, "Umsätze aller Artikel nach Lieferantengruppen");
            string currencyCode = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");        
            // The rate is appended only when this returns a non-empty string, giving for example
            // "(in USD - Kurs: ...)", otherwise just "(in USD )".
            string currSTCRate = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod,currencyCode);
            sReturn += " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + currencyCode;
            if(currSTCRate.bIsNotNullOrEmpty())
                sReturn += " - "+ Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + currSTCRate;
            sReturn += " )";
            return sReturn;
        }
        
        /// <summary>
        /// Gibt einen zusätzlichen Infotext für den Kopf bzw. den Fuß des Reports zurück 
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // No extra info text is shown in the report head or foot.
            return "";
        }

        /// <summary>
        /// Gibt den Reportkopf zurück 
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oHeader = new clsRptHeader();

            // Four columns; the footer adds exactly four items in the same order, with the label
            // under the description column.
            oHeader.gAddItem("100", "Lieferantengruppe");
            oHeader.gAddItem("*", "Bezeichnung");
            oHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight);
            oHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight);

            oHeader.gbTranslateDescriptions(oClientInfo, "", "*");

            return oHeader;
        }

        /// <summary>
        /// Gibt den Reportrumpf zurück 
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            // The same page size is used by glGetRptPageCount, so page numbers here match the
            // computed page count.
            var lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            var currencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
            
            // Rows are grouped by supplier group only, so MIN picks one description per group from
            // the joined supplier group table.
            string sql = "SELECT tdStatPurchaseDetail.SupplierGroup AS EntitySupplierGroups, "
                         + "   SupplierGroup,MIN(SupplierGroupDesc), "
                         + "   SUM(Quantity) AS SumQuantity, "
                         + $"  CONVERT(Money,SUM(Turnover) {currencyMultiplier}) AS SumTurnover "
                         + "FROM tdStatPurchaseDetail "
                         + "LEFT JOIN tdSupplierGroups ON"
                         + "       tdStatPurchaseDetail.SupplierGroup=tdSupplierGroups.SupplierGroupName "
                         + " WHERE " + msGetClause(oClientInfo, sParams)
                         + " GROUP BY tdStatPurchaseDetail.SupplierGroup"
                         + " ORDER BY " + msGetOrder(sParams);
         
            return DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sql);
        }

        /// <summary>
        /// Gibt den Reportfuß zurück 
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
     
            var currencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
            
            // Same join and filter as the body but without GROUP BY, so the totals cover all
            // groups on all pages, not just the current page.
            string sql = "SELECT SUM(Quantity) AS SumQuantity,\r\n"
                         + $"   CONVERT(Money,SUM(Turnover) {currencyMultiplier}) AS SumTurnover\r\n"
                         + "FROM tdStatPurchaseDetail\r\n"
                         + "LEFT JOIN tdSupplierGroups ON\r\n"
                         + "       tdStatPurchaseDetail.SupplierGroup=tdSupplierGroups.SupplierGroupName "
                         + " WHERE " + msGetClause(oClientInfo, sParams);
            
            
            Recordset oRecord = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sql);
            
            clsRptFooter oFooter = new clsRptFooter();
            oFooter.gAddItem(""                                                , wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight);
            oFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt")     , wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight);
            // Both sums come from the single row this query returns and are formatted with two
            // decimals.
            oFooter.gAddItem(StringFunctions.Format(oRecord.get_Fields("SumQuantity").cValue, "#,##0.00")  , wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight);          
            oFooter.gAddItem(StringFunctions.Format(oRecord.get_Fields("SumTurnover").cValue, "#,##0.00")  , wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight);
            
            return oFooter;
        }

        /// <summary>
        /// Gibt die Anzahl Seiten des Reports zurück 
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting); 
            // Counting distinct supplier groups under the same join and clause matches the number
            // of grouped rows the body returns.
            int lCount = DataMethods.glGetDBCount(oClientInfo, "tdStatPurchaseDetail LEFT JOIN tdSupplierGroups ON " 
                                                               + " tdStatPurchaseDetail.SupplierGroup=tdSupplierGroups.SupplierGroupName ", msGetClause(oClientInfo, sParams),
                "DISTINCT tdStatPurchaseDetail.SupplierGroup");
            // Rounds up to whole pages: 45 groups with page size 20 give 44 / 20 + 1 = 3 pages, 40
            // groups give 2, and no groups give 0.
            if (lCount > 0)
                return (lCount - 1) / lPageSize + 1;
            else
                return 0;
        }

        /// <summary>
        /// Gibt den Gruppenfuß zurück 
        /// </summary>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            // The report has no group footers.
            return null;
        }

        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            // Any filter passed in is combined with the period range, the product and the division
            // conditions below.
            string clause = XmlFunctions.gsGetXMLText(sParams, "FilterClause");
            // Pairs the period-from and period-to parameters with lower and upper bounds on
            // PurchasePeriod, both inclusive.
            string xml_clause = "cboPeriodFrom:PurchasePeriod>='$1';cboPeriodTo:PurchasePeriod<='$1'";            
            clause = DataTools.gsClauseAnd(clause, XmlFunctions.gsBuildClauseFromXML(xml_clause, sParams));
            //Artikel
            int lngArtikel = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtProduct",Convert.ToString(0))); 
            // A missing product parameter defaults to 0, and 0 is passed as false, so no product
            // condition is added and all products are reported.
            clause = DataTools.gsClauseAnd(clause, "tdStatPurchaseDetail.ProductID = " + lngArtikel, lngArtikel != 0);
            //Clause Filiale
            clause = DataTools.gsClauseAnd(clause,"tdStatPurchaseDetail.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr, XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions","").bIsNullOrEmpty());
            return clause;
        }

        private string msGetOrder(string sParams)
        {
            // The order text is put directly into ORDER BY of the body query.
            string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "SupplierGroup");
            // Empty values or values with characters other than letters, digits, underscore, dot,
            // comma and space fall back to sorting by supplier group.
            if (string.IsNullOrEmpty(sOrder) || !Regex.IsMatch(sOrder, @"^[A-Za-z0-9_., ]+$"))
                return "SupplierGroup";
            return sOrder;
        }

        /// <summary>
        /// Turnover is treated as stored in the internal currency of the current period and
        /// multiplied into the selected currency.
        /// </summary>
        private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
        {
            string sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
            string sStcCurrency;
            int lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
            sStcCurrency = Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);
            // When the selected currency is the internal one, no multiplication is appended to the
            // SQL.
            if(sCurrency == sStcCurrency)
                return "";
            else
                return " * " + DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, sStcCurrency, 0, sCurrency, 0));
        }
    }
}
