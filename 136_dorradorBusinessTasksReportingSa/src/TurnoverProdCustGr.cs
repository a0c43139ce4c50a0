/*
 * Builds a paged sales-statistics report of quantity, turnover and gross revenue per customer
 * group, optionally for one product. Every data query reads tdStatSalesDetail joined to
 * tdCustomerGroups and uses the same WHERE clause from msGetClause and the same currency factor
 * from msGetCurrencyMultiplier. As a result, the page count, the body pages and the footer totals
 * all describe one row set. The report engine calls the interface methods, and the column order
 * built in goGetRptHeader must match the body's data columns and the items added in
 * goGetRptFooter.
 */
using wfRpt = dorrador.BusinessTasks.Reporting.wfIRptInterface;
using wfPub = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using wfXML = dorrador.Sys.Xml.XmlFunctions;
using wfDict = dorrador.Sys.Main.Dictionary;
using wfSetting = dorrador.Sys.Main.Settings;
using wfPerm = dorrador.Sys.Permissions;
using wfData = dorrador.Sys.Data.DataTools;
using wfMethods = dorrador.Sys.Data.DataMethods;
using wfType = dorrador.Sys.Tools.DataTypeFunctions;
using wfString = dorrador.Sys.Tools.StringFunctions;
using wfIn_Kernel = dorrador.Sys.Main.PublicEnums;
using System.Collections.Generic;
using wfExt = dorrador.Sys.Data.Extensions;
using System;

namespace dorrador.BusinessTasks.Reporting.SalesStat
{
    /// <summary>
    /// Implements the reporting interface for customer-group turnover. Every method takes its
    /// filter and display options from the XML parameter string sParams.
    /// </summary>
    public   class TurnoverProdCustGr: wfRpt.IRptInterface
    {
        /// <summary>
        /// Builds the title from the product filter and the chosen currency. For example, with no
        /// product and currency EUR with no rate text, the result is the translated "all products"
        /// text followed by " (in EUR )".
        /// </summary>
        public string gsGetRptCaption(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            // Überschrift vom jeweiligen Report holen

            string sCaption;
            string sCurrUnitExt;
            string sCurrRate;
            int lProduct;
            string sProduct;

            // A nonzero product id selects the single-product title, which names the product
            // through its entity description.
            lProduct = wfType.glCInt(wfXML.gsGetXMLText(sParams, "txtProduct", ""));
            if (lProduct != 0)
            {
                sProduct = dorrador.Sys.Main.Entities.gsGetEntityDesc(oClientInfo, "Products", lProduct, 3);
                sCaption = wfString.Replace(wfDict.gsTranslate(oClientInfo, "Umsätze Artikel $1 nach Kundengruppen "), "$1", sProduct);
            }
            else
            {
                sCaption = wfDict.gsTranslate(oClientInfo, "Umsätze aller Artikel nach Kundengruppen");
            }
            sCurrUnitExt = wfXML.gsGetXMLText(sParams, "cboCurrency", "");
            // Rate text for the selected currency in the client's current period; it is appended
            // only when the call returns something.
            sCurrRate = dorrador.Sys.Main.Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrUnitExt, 0);
            sCaption += " (" + wfDict.gsTranslate(oClientInfo, "in") + " " + sCurrUnitExt;
            if (wfExt.bIsNotNullOrEmpty(sCurrRate)) sCaption += " - " + wfDict.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrRate;
            sCaption += " )";
            return sCaption;
        }
        /// <summary>
        /// Returns an empty string for every requested info string.
        /// </summary>
        public string gsGetRptInfoString(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, wfPub.wfEnumRptInfoStrings nInfoString)
        {

            return "";
        }
        public wfRpt.clsRptHeader goGetRptHeader(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            // Header des Reports zusammanstellen, bei Überschriften sollte Übersetzung vorhanden sein. EnumStyles sind möglich.

            wfRpt.clsRptHeader oRptKopf;
            wfPub.wfEnumStyles nStyle;

            // Style 0 leaves the revenue column visible; without the SalesRevenue task permission
            // it becomes a hidden cell.
            nStyle = 0;
            if (!wfPerm.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
                nStyle = wfPub.wfEnumStyles.ciHiddenCell;

            oRptKopf = new wfRpt.clsRptHeader();

            oRptKopf.gAddItem("100", "Kundengruppe", wfPub.wfEnumAligns.ciLeft);
            oRptKopf.gAddItem("*", "Bezeichnung");
            // Column order here, group, description, quantity, turnover and revenue, is the order
            // the body select and the footer items must follow.
            oRptKopf.gAddItem("100", "Menge", wfPub.wfEnumAligns.ciRight, "", 0);
            oRptKopf.gAddItem("100", "Umsatz", wfPub.wfEnumAligns.ciRight);

            // Only this column depends on the permission; the footer skips its revenue item under
            // the same check.
            oRptKopf.gAddItem("100", "Roherlös", wfPub.wfEnumAligns.ciRight, "", (int)nStyle);

            oRptKopf.gbTranslateDescriptions(oClientInfo);

            return oRptKopf;
        }
        /// <summary>
        /// Returns one page of rows, one per customer group, with currency-converted sums.
        /// </summary>
        public dorrador.Sys.Data.Recordset grsGetRptBody(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
        {
            // Recordset für die Reportzeilen.

            int lPageSize;
            dorrador.Sys.Data.Recordset oRs;
            string sSql;
            string sCurrMult;


            // aktuelle Anzahl an Records je Seite holen

            lPageSize = wfSetting.glGetPageSize(oClientInfo, wfIn_Kernel.wfEnumPageSize.wfPageSizeReporting);

            // Währung
            sCurrMult = msGetCurrencyMultiplier(oClientInfo, sParams);

            // Select in String zusammenbauen und alle Lookups explizit angeben

            string sOrder = wfXML.gsGetXMLText(sParams, "cboOrder", "CustomerGroup");
            // Any cboOrder value outside letters, digits, underscores, dots, spaces, commas and
            // square brackets falls back to ordering by CustomerGroup.
            if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", @"^[\w\.\s,\[\]]+$")) sOrder = "CustomerGroup";
            // The description is wrapped in MIN because only tdStatSalesDetail.CustomerGroup is in
            // GROUP BY. The currency factor is placed inside CONVERT, so with a factor of 1.5 the
            // SQL reads CONVERT(Money,SUM(Turnover)  * 1.5).
            sSql = "SELECT tdStatSalesDetail.CustomerGroup AS EntityCustomerGroups," +
                "    CustomerGroup,MIN(CustomerGroupDesc)," +
                "    SUM(Quantity) AS SumQuantity," +
                "   CONVERT(Money,SUM(Turnover) " + sCurrMult + ") AS SumTurnover," +
                        "   CONVERT(Money,SUM(Revenue) " + sCurrMult + ") AS SumRevenue" +
                " FROM tdStatSalesDetail "+
                " LEFT JOIN tdCustomerGroups ON " +
                "       tdStatSalesDetail.CustomerGroup=tdCustomerGroups.CustomerGroupName " +
                " WHERE " + msGetClause(oClientInfo, sParams) +
                " GROUP BY tdStatSalesDetail.CustomerGroup" +
                " ORDER BY " + sOrder;

             // Uses the same reporting page size as glGetRptPageCount, so page numbers from the
             // page count map onto these pages.
             oRs = wfMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSql);
            return oRs;
        }
        /// <summary>
        /// Builds the totals row; sRepeatParam is not used here.
        /// </summary>
        public wfRpt.clsRptFooter goGetRptFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            wfRpt.clsRptFooter oRptFooter;
            dorrador.Sys.Data.Recordset oRs;
            string sSql;
            string sCurrMult;


            sCurrMult = msGetCurrencyMultiplier(oClientInfo, sParams);

            // Footer je Reportseite zusammenbauen

            sSql = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrMult + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " + sCurrMult + ") AS SumRevenue" +
                " FROM tdStatSalesDetail "+
                " LEFT JOIN tdCustomerGroups ON " +
                "       tdStatSalesDetail.CustomerGroup=tdCustomerGroups.CustomerGroupName " +
                " WHERE " + msGetClause(oClientInfo, sParams);
           
            // The query has no GROUP BY and no paging, so it yields a single row of totals over
            // all rows matching the clause, whichever page is shown.
            oRs = wfMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);

            // und Footer

            oRptFooter = new wfRpt.clsRptFooter();
            // The empty first item and the "Gesamt" label sit under the group and description
            // columns, keeping the sums aligned with the header.
            oRptFooter.gAddItem("", wfPub.wfEnumAligns.ciRight, "");
            oRptFooter.gAddItem(wfDict.gsTranslate(oClientInfo, "Gesamt"), wfPub.wfEnumAligns.ciRight, "");
            oRptFooter.gAddItem(oRs.get_Fields("SumQuantity").cValue.ToString("#,##0.####"), wfPub.wfEnumAligns.ciRight, "");
            oRptFooter.gAddItem(oRs.get_Fields("SumTurnover").cValue.ToString("#,##0.00"), wfPub.wfEnumAligns.ciRight, "");
            // Leaves out the revenue total under the same permission check that hides the revenue
            // header column.
            if (wfPerm.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
                oRptFooter.gAddItem(oRs.get_Fields("SumRevenue").cValue.ToString("#,##0.00"), wfPub.wfEnumAligns.ciRight, "");
            return oRptFooter;
        }
        /// <summary>
        /// Counts distinct customer groups matching the clause, which is the number of body rows,
        /// and turns that count into pages.
        /// </summary>
        public int glGetRptPageCount(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            // Anzahl Seiten des Reports holen, anhand der Anzahl Recordsets geteilt durch aktuelle Anzahl Records je Seite.
            // sInfoText enthält ggf. Infos, die während der Anzahlberechnung angefallen sind (SQL-Syntaxfehler o.ä.).

            int lPageSize;
            int lRecords;

            lPageSize = wfSetting.glGetPageSize(oClientInfo, wfIn_Kernel.wfEnumPageSize.wfPageSizeReporting);


            // The join and clause repeat those of the body query, so the count matches the grouped
            // rows.
            lRecords = wfMethods.glGetDBCount(oClientInfo,"tdStatSalesDetail"+
                " LEFT JOIN tdCustomerGroups ON " +
                " tdStatSalesDetail.CustomerGroup=tdCustomerGroups.CustomerGroupName ",
                msGetClause(oClientInfo, sParams), "DISTINCT tdStatSalesDetail.CustomerGroup");

            // This is ceiling division: with a page size of 20, 40 groups give (39/20)+1 = 2 pages
            // and 41 give (40/20)+1 = 3. Zero groups give 0 pages.
            if (lRecords > 0)
                return ((lRecords - 1) / lPageSize) + 1;
            else
                return 0;
        }
        /// <summary>
        /// Produces no group footers for this report.
        /// </summary>
        public wfRpt.clsRptFooter goGetRptGroupFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            // Wenn Fußzeile für einen Begriff gewünscht, der im Sortierfeld der Sortierung steht,
            // wird von der Reportengine für jeden Sortierbegriff einzeln ermittelt.
            // Hier muß dann Fußzeile zusammengestellt und zurückgegeben werden.
            return null;
        }
        /// <summary>
        /// Builds the WHERE clause shared by the count, body and footer queries.
        /// </summary>
        private string msGetClause(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            // Where-Klausel zusammenbauen.

            string sSel;
            string sReportClause;
            string sXMLClause;

            // Each semicolon-separated entry pairs a parameter name with a clause fragment, where
            // $1 marks the parameter's value. Here they bound SalesPeriod from cboPeriodFrom and
            // cboPeriodTo.
            sXMLClause = "cboPeriodFrom:SalesPeriod>='$1';cboPeriodTo:SalesPeriod<='$1'";
            sSel = wfXML.gsBuildClauseFromXML(sXMLClause, sParams);
            sReportClause = wfXML.gsGetXMLText(sParams, "FilterClause", "");

            // An external FilterClause from the parameters is combined by AND with the period
            // bounds.
            sSel = wfData.gsClauseAnd(sReportClause, sSel);


            // Artikel
            int lProduct = wfType.glCInt(wfXML.gsGetXMLText(sParams, "txtProduct", "0"));
            // The third argument limits the product condition to a nonzero txtProduct. The product
            // id is an integer, so only its digits reach the SQL.
            sSel = wfData.gsClauseAnd(sSel, "tdStatSalesDetail.ProductID = " + lProduct.ToString(), (lProduct != 0));

            // zus. Filter an Mandant (lDivisionNr) anpassen
            sSel = wfData.gsClauseAnd(sSel, "tdStatSalesDetail.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString(), string.IsNullOrEmpty(wfXML.gsGetXMLText(sParams, "chkAllDivisions", "")));

            // Unterstückliste ausschließen/einschließen
            if (string.IsNullOrEmpty(wfXML.gsGetXMLText(sParams, "chkSplitSets", "")))
                sSel = wfData.gsClauseAnd(sSel, "(CombinationsMark=0 OR CombinationsMark=1)");
            else
                sSel = wfData.gsClauseAnd(sSel, "(CombinationsMark=0 OR CombinationsMark=2)");

            // Besides the earlier parts, the clause always carries a CombinationsMark condition (0
            // or 1 unless chkSplitSets is set, otherwise 0 or 2). It also restricts to the
            // client's DivisionNr unless chkAllDivisions has a value.
            return sSel;

        }

        /// <summary>
        /// Returns an SQL multiplication suffix that converts internal-currency sums into the
        /// currency chosen in cboCurrency.
        /// </summary>
        private string msGetCurrencyMultiplier(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            string sCurrMult;
            string sCurrIntern;
            string sCurrExt;
            int lPeriod;

            // Währung
            sCurrExt = wfXML.gsGetXMLText(sParams, "cboCurrency", "");
            // The current period of the client decides both the internal currency and the
            // conversion factor.
            lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
            sCurrIntern = dorrador.Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);

            // When the chosen currency equals the internal one, the suffix is empty and the sums
            // stay unscaled. Otherwise it is " * " followed by the multiplier as formatted by
            // wfType.Str.
            if (sCurrExt == sCurrIntern)
                sCurrMult = "";
            else
                sCurrMult = " * " + wfType.Str(dorrador.Sys.Main.Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, sCurrIntern, 0, sCurrExt, 0));

            return sCurrMult;
        }
    }
}
