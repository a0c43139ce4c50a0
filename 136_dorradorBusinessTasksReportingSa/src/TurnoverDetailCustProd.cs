/*
 * Builds a paged sales report of quantity, turnover and gross profit per customer and product from
 * tdStatSalesDetail. It answers the report interface's calls for caption, header, body pages, page
 * count, grand-total footer and per-customer group footer. Every data query uses the same join
 * from msGetTables and the same WHERE text from msGetClause, so body rows, page count and both
 * footers are filtered alike from the XML parameters. Money sums are converted into the
 * cboCurrency currency by placing the text from msGetCurrencyMultiplier inside each SUM
 * expression. The SalesRevenue task permission decides whether the gross-profit column is hidden
 * in the header and whether its footer totals are added.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using dorrador.Sys.Permissions;
using static dorrador.Sys.Data.PublicEnums;
using static dorrador.Sys.Main.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.SalesStat
{
    /// <summary>
    /// Umsätze nach Kunden und Artikeln
    /// </summary>
    /// <remarks>
    /// Umsätze nach Kunden und Artikeln - Parameter werden aus TaskParams
    /// ausgelesen und im Report gespeichert.
    /// Mitlaufsumme (Gruppenfuß) für Kunden und Summe am Reportende
    /// </remarks>
    public class TurnoverDetailCustProd : IRptInterface
    {

        /// <summary>
        /// Bestimmt die Caption des Reports in Abhängigkeit der Reportparameter
        /// </summary>
        /// <param name="oClientInfo">wfClient_Info - Structure</param>
        /// <param name="sParams">Reportparameter als XML-Ausdruck (gleicher Aufbau wie beim Aufruf des Reports)</param>
        /// <returns>Reportname</returns>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            // The caption is the translated title followed by the currency in parentheses, and the
            // rate part goes in only when gsCurrRateInfo returns text. For currency CHF with no
            // rate info the result reads as the title then " (in CHF )", with "in" translated.
            string sCaption = Dictionary.gsTranslate(oClientInfo, "Kunden-/Artikel-Detailumsätze");
            string sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            string sCurrDesc;

            // The rate info is looked up for the client's current period, the same period
            // msGetCurrencyMultiplier converts with, so caption and sums refer to one period.
            sCurrDesc = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency, 0.0);
            sCaption = sCaption + " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
            if (sCurrDesc.bIsNotNullOrEmpty())
                sCaption = sCaption + " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrDesc;
            sCaption += " )";

            return sCaption;
        }

        /// <summary>
        /// Bestimmt Infostrings zum Report in Abhängigkeit der Reportparameter
        /// </summary>
        /// <param name="oClientInfo">wfClient_Info - Structure</param>
        /// <param name="sParams">Reportparameter als XML-Ausdruck (gleicher Aufbau wie beim Aufruf des Reports)</param>
        /// <param name="nInfoString">wfEnumRptInfoStrings - Welcher Infostring wird benötigt</param>
        /// <returns>Infostring</returns>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
        {
            // es kann hier ein InfoString zurückgegeben werden, der im Report
            // einzelnen Überschriften/Zellen zugeordnet werden kann

            return "";
        }

        /// <summary>
        /// gibt den Info für den Kopf des Reports in Abhängigkeit der Reportparameter zurück
        /// </summary>
        /// <param name="oClientInfo">wfClient_Info - Structure</param>
        /// <param name="sParams">Reportparameter als XML-Ausdruck (gleicher Aufbau wie beim Aufruf des Reports)</param>
        /// <returns>wfRptHeader Objekt</returns>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {

            // Holds the style for the gross-profit column: the hidden header style when the user
            // lacks the SalesRevenue task permission, otherwise 0, meaning no extra style.
            wfEnumStyles sHideProfitStyle;
            clsRptHeader oHeader;

            // Rohergebnis nur anzeigen wenn dazu berechtigt
            if (Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", "") == false)
                sHideProfitStyle = wfEnumStyles.wfcRptHeaderHidden;
            else
                sHideProfitStyle = 0;

            // Kopfzeile Report
            oHeader = new clsRptHeader();

            // Fifteen columns are defined, and the first argument is the width, with "*" on the
            // product short name. Setting aside rptGroupValue, the two Entity ID aliases and
            // BaseDecimals, the columns selected in grsGetRptBody follow this same order. Both
            // footers also add their cells in this order, so a new column must be added in all of
            // these places.
            oHeader.gAddItem("100", "Kundennummer", wfEnumAligns.wfcRptHeaderAlignLeft, "", 0);                //1
            oHeader.gAddItem("220", "Kunde-Kurzbezeichnung", wfEnumAligns.wfcRptHeaderAlignLeft, "", 0);     //2
            oHeader.gAddItem("80", "Land-Kurzbez.", wfEnumAligns.wfcRptHeaderAlignLeft, "", 0);     //3
            oHeader.gAddItem("80", "Land", wfEnumAligns.wfcRptHeaderAlignLeft, "", 0);              //13
            oHeader.gAddItem("100", "Artikelnummer", wfEnumAligns.wfcRptHeaderAlignLeft, "", 0);             //4
            oHeader.gAddItem("*", "Artikel-Kurzbezeichnung", wfEnumAligns.wfcRptHeaderAlignLeft, "", 0);     //5
            oHeader.gAddItem("150", "Aritkel-Bezeichnung", wfEnumAligns.wfcRptHeaderAlignLeft, "", 0); //14
            oHeader.gAddItem("150", "Artikel-Bezeichnung(Zusatz)", wfEnumAligns.wfcRptHeaderAlignLeft, "", 0);    //15
            oHeader.gAddItem("40", "Herstellernr.", wfEnumAligns.wfcRptHeaderAlignLeft, "", 0);               //10
            oHeader.gAddItem("80", "EAN", wfEnumAligns.wfcRptHeaderAlignCenter, "", 0);           //11
            oHeader.gAddItem("80", "Zolltarifnummer", wfEnumAligns.wfcRptHeaderAlignCenter, "", 0);     //12
            oHeader.gAddItem("100", "Menge", wfEnumAligns.wfcRptHeaderAlignCenter, "", 0);              //6
            oHeader.gAddItem("40", "BME", wfEnumAligns.wfcRptHeaderAlignLeft, "", 0);             //7
            oHeader.gAddItem("100", "Umsatz", wfEnumAligns.wfcRptHeaderAlignCenter, "", 0);            //8
            // Only this column gets the permission-dependent style; the footers match it by
            // leaving out the gross-profit total when the permission is missing.
            oHeader.gAddItem("100", "Roherlös", wfEnumAligns.wfcRptHeaderAlignCenter, "", (int)sHideProfitStyle); //9

            // Translates the German captions given above for the client before the header is
            // returned.
            oHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            return oHeader;
        }


        /// <summary>
        /// gibt die Daten für die einzelen Ausgabezeilen des Reports in
        /// Abhängigkeit der Reportparameter zurück
        /// </summary>
        /// <param name="oClientInfo">wfClient_Info - Structure</param>
        /// <param name="sParams">Reportparameter als XML-Ausdruck (gleicher Aufbau wie beim Aufruf des Reports)</param>
        /// <param name="lPage">Seitennummer</param>
        /// <returns>Recordset</returns>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            int lPageSize;
            string sCurrentMultiplier;
            string sFields;
            string sTables;
            string sClause;
            string sOrder;
            string sGroupBy;
            Recordset rsRptBody;

            // Satzanzahl pro Seite
            lPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);

            // Current factor conversion currency (for SUM)
            sCurrentMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            // Turnover and Revenue are summed per group and wrapped in CONVERT(Money, …) after the
            // currency multiplier. If the multiplier text is " * 1.1", the turnover expression
            // becomes CONVERT(Money,SUM(Turnover)  * 1.1). Name1, Name2 and ManufacturerNumber are
            // taken with MIN because they are not in the GROUP BY; every other plain column is
            // listed there.
            sFields = "tdStatSalesDetail.CustomerID AS EntityCustomers, tdCustomers.CustomerNumber, tdAddresses.Matchcode, tdAddresses.Country, " +
                "tdCountries.CountryDesc," +
                "tdStatSalesDetail.ProductID AS EntityProducts, tdProducts.ProductNumber, tdProducts.Matchcode,  " +
                "MIN(tdProducts.Name1) , MIN(tdProducts.Name2),  MIN(tdProducts.ManufacturerNumber) , tdProducts.EANNumber," +
                "tdProducts.DutyRateNumber, SUM(Quantity) AS SumQuantity, tdProducts.BaseUnit,  " +
                "CONVERT(Money,SUM(Turnover) " + sCurrentMultiplier + ") AS SumTurnover,  CONVERT(Money,SUM(Revenue) " + sCurrentMultiplier + 
                ") AS SumRevenue, tdProducts.BaseDecimals";            
            // Tables and WHERE text come from the same helpers used by glGetRptPageCount and both
            // footers, so totals and page count describe exactly the rows paged here.
            sTables = msGetTables(oClientInfo, sParams);
            sClause = msGetClause(oClientInfo, sParams);
            // Every plain column of sFields must appear here for the SQL to be valid, so a new
            // plain column in sFields needs a matching entry. Rows are grouped by customer and
            // product ID together with the descriptive columns of the joined rows.
            sGroupBy = "tdStatSalesDetail.CustomerID, tdStatSalesDetail.ProductID, tdProducts.EANNumber, tdProducts.DutyRateNumber, " +
                "tdProducts.BaseUnit, tdProducts.BaseDecimals, tdAddresses.Matchcode, tdAddresses.Country, " +
                "tdCountries.CountryDesc, tdCustomers.CustomerNumber, tdProducts.Matchcode, tdProducts.ProductNumber";

            // Sortierung der Sätze
            sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "CustomerNumber");

            //bei Kundengruppierung muss zusaetzlich nach Kunde sortiert werden
            if (DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkGroupByCustomer", "")))
            {
                // With grouping on, the customer ID is put first as rptGroupValue. Each order
                // below starts with customer keys (or the customer's matchcode, then number and
                // ID), so all rows of one customer are adjacent for its group footer. For example,
                // cboOrder "Turnover" sorts by CustomerNumber, CustomerID, then SumTurnover
                // descending, so the largest product of each customer comes first.
                sFields = $"tdStatSalesDetail.CustomerID as rptGroupValue,{ sFields}";
                // CustomerID after CustomerNumber breaks ties between customers with equal
                // numbers. Any cboOrder value not listed reaches the default branch and is used as
                // the ORDER BY text unchanged.
                switch (sOrder)
                {
                    case "CustomerNumber":
                        sOrder = "tdCustomers.CustomerNumber, tdStatSalesDetail.CustomerID";
                        break;
                    case "CustomerMatchcode":
                        sOrder = "tdAddresses.Matchcode, tdCustomers.CustomerNumber, tdStatSalesDetail.CustomerID";
                        break;
                    case "ProductNumber":
                        sOrder = "tdCustomers.CustomerNumber, tdStatSalesDetail.CustomerID, tdProducts.ProductNumber";
                        break;
                    case "ProductMatchcode":
                        sOrder = "tdCustomers.CustomerNumber, tdStatSalesDetail.CustomerID, tdProducts.Matchcode";
                        break;
                    case "Quantity":
                        sOrder = "tdCustomers.CustomerNumber, tdStatSalesDetail.CustomerID, SumQuantity DESC";
                        break;
                    case "Turnover":
                        sOrder = "tdCustomers.CustomerNumber, tdStatSalesDetail.CustomerID, SumTurnover DESC";
                        break;
                    case "Revenue":
                        sOrder = "tdCustomers.CustomerNumber, tdStatSalesDetail.CustomerID, SumRevenue DESC";
                        break;
                    default:
                        break;
                }
            }
            else
            {
                // Without grouping, the measure orders sort descending by the summed alias defined
                // in sFields and break ties by customer and then product number. For example,
                // "Quantity" gives SumQuantity DESC, CustomerNumber, ProductNumber.
                switch (sOrder)
                {
                    case "CustomerNumber":
                        sOrder = "tdCustomers.CustomerNumber";
                        break;
                    case "CustomerMatchcode":
                        sOrder = "tdAddresses.Matchcode, tdCustomers.CustomerNumber";
                        break;
                    case "ProductNumber":
                        sOrder = "tdProducts.ProductNumber, tdCustomers.CustomerNumber";
                        break;
                    case "ProductMatchcode":
                        sOrder = "tdProducts.Matchcode, tdProducts.ProductNumber, tdCustomers.CustomerNumber";
                        break;
                    case "Quantity":
                        sOrder = "SumQuantity DESC, tdCustomers.CustomerNumber, tdProducts.ProductNumber ";
                        break;
                    case "Turnover":
                        sOrder = "SumTurnover DESC, tdCustomers.CustomerNumber, tdProducts.ProductNumber ";
                        break;
                    case "Revenue":
                        sOrder = "SumRevenue DESC, tdCustomers.CustomerNumber, tdProducts.ProductNumber ";
                        break;
                    default:
                        break;
                }
            }

            // Fetches only page lPage with lPageSize rows; glGetRptPageCount reads the same
            // page-size setting, so the page numbers it reports fit this call.
            rsRptBody = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTables, sClause, sGroupBy, sOrder, wfEnumDataSources.wfDataSourceData);

            // Walks every row of the fetched page once and replaces SumQuantity with text
            // formatted to that row's BaseDecimals. For example, a sum of 12 for a product with
            // BaseDecimals 2 is shown with two decimal places.
            while (!rsRptBody.EOF)
            {
                rsRptBody.get_Item("SumQuantity").Value = DataTypeFunctions.gsFormatNumber(rsRptBody.get_Item("SumQuantity").cValue, rsRptBody.get_Item("BaseDecimals").lValue);
                rsRptBody.MoveNext();
            }

            return rsRptBody;
        }


        /// <summary>
        /// bestimmt die Anzahl der Seiten des Reports in Abhängigkeit der Reportparameter
        /// </summary>
        /// <param name="oClientInfo">wfClient_Info - Structure</param>
        /// <param name="sParams">Reportparameter als XML-Ausdruck (gleicher Aufbau wie beim Aufruf des Reports)</param>
        /// <param name="sInfoText">String mit Report-Info, zB wie viele Sätze sind im Report</param>
        /// <returns>Seitenanzahl</returns>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            // GetPageSize ermittelt die Anzahl der Datensätze pro Seite. Dieser
            // wert kann angepasst werden.
            int lPageSize;
            // Starts at 0 so an empty result gives zero pages. It first holds the number of
            // customer/product rows and is then reused for the page count.
            int lRecordCount = 0;
            Recordset rsRptBody;

            lPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);

            // Only CustomerID is selected, but grouping by CustomerID and ProductID yields one row
            // per customer/product pair under the same tables and clause as the body, so
            // RecordCount counts those pairs.
            rsRptBody = DataMethods.grsGetDBRecordset(oClientInfo, "tdStatSalesDetail.CustomerID", msGetTables(oClientInfo,sParams ), msGetClause(oClientInfo, sParams), 
                "tdStatSalesDetail.CustomerID, tdStatSalesDetail.ProductID", "", wfEnumDataSources.wfDataSourceData);

            // Anzahl der Sätze berechnen
            if (!rsRptBody.EOF)
                lRecordCount = rsRptBody.RecordCount;

            // Rounds up to whole pages. With 101 rows and a page size of 50, (101 - 1) / 50 + 1 =
            // 3; exactly 100 rows give 99 / 50 + 1 = 2.
            if (lRecordCount > 0)
                lRecordCount = (lRecordCount - 1) / lPageSize + 1;

            return lRecordCount;
        }


        /// <summary>
        /// gibt den Fuß für den Report in Abhängigkeit der Reportparameter zurück (Zeile für Summe gesamt)
        /// </summary>
        /// <param name="oClientInfo">wfClient_Info - Structure</param>
        /// <param name="sParams">Reportparameter als XML-Ausdruck (gleicher Aufbau wie beim Aufruf des Reports)</param>
        /// <returns>wfRptFooter Objekt</returns>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            clsRptFooter myclsRptFooter;

            string sCurrentMultiplier;
            string sSelect;
            Recordset rsSQL;

            // Current factor conversion currency (for SUM)
            sCurrentMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            // Same money expressions as the body but with no GROUP BY, so the query totals all
            // filtered rows of every page, not just the page on screen.
            sSelect = "SUM(Quantity) AS SumQuantity, " +
                "CONVERT(Money,SUM(Turnover) " + sCurrentMultiplier + ") AS SumTurnover,  " +
                "CONVERT(Money,SUM(Revenue) " + sCurrentMultiplier + ") AS SumRevenue";

            rsSQL = DataMethods.grsGetDBRecordset(oClientInfo, sSelect, msGetTables(oClientInfo, sParams), msGetClause(oClientInfo, sParams), 
                "", "", wfEnumDataSources.wfDataSourceData);

            // No row from the query means no footer, and null is returned.
            if (rsSQL.EOF)
                return null;
            else
            {
                // Cells follow the header columns in order: five blanks, the translated "Gesamt"
                // label under the product short name, five blanks, the quantity under Menge, a
                // blank under BME, turnover under Umsatz and gross profit under Roherlös.
                myclsRptFooter = new clsRptFooter();

                // Dies sind die Daten, die am Reportende erscheinen sollen. Darunter kann
                // eine beliebige Anzahl von Zeilen sein

                myclsRptFooter.gAddItem("",wfEnumAligns.wfcRptHeaderAlignLeft);
                myclsRptFooter.gAddItem("", wfEnumAligns.wfcRptHeaderAlignLeft);
                myclsRptFooter.gAddItem("",  wfEnumAligns.wfcRptHeaderAlignLeft);
                myclsRptFooter.gAddItem("", wfEnumAligns.wfcRptHeaderAlignLeft);
                myclsRptFooter.gAddItem("", wfEnumAligns.wfcRptHeaderAlignLeft);
                myclsRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfEnumAligns.wfcRptHeaderAlignLeft);
                myclsRptFooter.gAddItem("", wfEnumAligns.wfcRptHeaderAlignLeft);
                myclsRptFooter.gAddItem("",  wfEnumAligns.wfcRptHeaderAlignLeft);
                myclsRptFooter.gAddItem("", wfEnumAligns.wfcRptHeaderAlignLeft);
                myclsRptFooter.gAddItem("", wfEnumAligns.wfcRptHeaderAlignLeft);
                myclsRptFooter.gAddItem("", wfEnumAligns.wfcRptHeaderAlignLeft);
                // The quantity pattern keeps up to four decimals with thousands grouping, and the
                // money patterns always show two decimals. For example, a turnover of 1234.5 is
                // formatted by "#,##0.00" with two decimals and grouping.
                myclsRptFooter.gAddItem(StringFunctions.Format(rsSQL.get_Fields("SumQuantity").cValue, "#,##0.####"), wfEnumAligns.wfcRptHeaderAlignCenter);
                myclsRptFooter.gAddItem("", wfEnumAligns.wfcRptHeaderAlignLeft);
                myclsRptFooter.gAddItem(StringFunctions.Format(rsSQL.get_Fields("SumTurnover").cValue, "#,##0.00"), wfEnumAligns.wfcRptHeaderAlignCenter);
                // Without the SalesRevenue permission this last cell is skipped, so the footer
                // then has fourteen cells, one fewer than the header.
                if (Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
                    myclsRptFooter.gAddItem(StringFunctions.Format(rsSQL.get_Fields("SumRevenue").cValue, "#,##0.00"), wfEnumAligns.wfcRptHeaderAlignCenter);

                return myclsRptFooter;
            }
        }

        /// <summary>
        /// gibt den Gruppenfuß für den Report in Abhängigkeit der Reportparameter und der Gruppe zurück (Zeile für Summe des Kunden)
        /// </summary>
        /// <param name="oClientInfo">wfClient_Info - Structure</param>
        /// <param name="sParams">Reportparameter als XML-Ausdruck (gleicher Aufbau wie beim Aufruf des Reports)</param>
        /// <param name="vntGroupValue">Kunden-ID der Gruppe</param>
        /// <returns>wfRptFooter Objekt</returns>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, Object vntGroupValue)
        {
            clsRptFooter myclsRptFooter;

            string sCurrentMultiplier;
            string sSelect;
            Recordset rsSQL;
            string sClause;

            // Current factor conversion currency (for SUM)
            sCurrentMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            // Same totals as the grand-total footer, narrowed to one customer by an extra
            // condition on the shared clause, so the sum covers that customer's rows on all pages.
            sSelect = "SUM(Quantity) AS SumQuantity, " +
                "CONVERT(Money,SUM(Turnover) " + sCurrentMultiplier + ") AS SumTurnover,  " +
                "CONVERT(Money,SUM(Revenue) " + sCurrentMultiplier + ") AS SumRevenue";
            sClause = msGetClause(oClientInfo, sParams);
            // The group value goes through glCInt before it enters the SQL, so the condition
            // compares CustomerID with a number. A group value of 42 adds
            // tdStatSalesDetail.CustomerID=42.
            sClause = sClause.gsClauseAnd("tdStatSalesDetail.CustomerID=" + DataTypeFunctions.glCInt(vntGroupValue).ToString());
            rsSQL = DataMethods.grsGetDBRecordset(oClientInfo, sSelect, msGetTables(oClientInfo, sParams), sClause, 
                "", "", wfEnumDataSources.wfDataSourceData);
           
            // As in goGetRptFooter, no row means no footer.
            if (rsSQL.EOF)
                return null;
            else
            {
                // The cells use the grand-total layout, with the translated "Summe" label in place
                // of "Gesamt" and the same permission rule for the gross-profit cell.
                myclsRptFooter = new clsRptFooter();

                // Dies sind die Daten, die am Gruppenende erscheinen sollen. Darunter kann
                // eine beliebige Anzahl von Zeilen sein

                myclsRptFooter.gAddItem("", wfEnumAligns.wfcRptHeaderAlignLeft);
                myclsRptFooter.gAddItem("", wfEnumAligns.wfcRptHeaderAlignLeft);
                myclsRptFooter.gAddItem("", wfEnumAligns.wfcRptHeaderAlignLeft);
                myclsRptFooter.gAddItem("", wfEnumAligns.wfcRptHeaderAlignLeft);
                myclsRptFooter.gAddItem("", wfEnumAligns.wfcRptHeaderAlignLeft);
                myclsRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Summe"), wfEnumAligns.wfcRptHeaderAlignLeft);
                myclsRptFooter.gAddItem("", wfEnumAligns.wfcRptHeaderAlignLeft);
                myclsRptFooter.gAddItem("", wfEnumAligns.wfcRptHeaderAlignLeft);
                myclsRptFooter.gAddItem("", wfEnumAligns.wfcRptHeaderAlignLeft);
                myclsRptFooter.gAddItem("", wfEnumAligns.wfcRptHeaderAlignLeft);
                myclsRptFooter.gAddItem("", wfEnumAligns.wfcRptHeaderAlignLeft);
                myclsRptFooter.gAddItem(StringFunctions.Format(rsSQL.get_Fields("SumQuantity").cValue, "#,##0.####"), wfEnumAligns.wfcRptHeaderAlignCenter);
                myclsRptFooter.gAddItem("", wfEnumAligns.wfcRptHeaderAlignLeft);
                myclsRptFooter.gAddItem(StringFunctions.Format(rsSQL.get_Fields("SumTurnover").cValue, "#,##0.00"), wfEnumAligns.wfcRptHeaderAlignCenter);
                if (Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
                    myclsRptFooter.gAddItem(StringFunctions.Format(rsSQL.get_Fields("SumRevenue").cValue, "#,##0.00"), wfEnumAligns.wfcRptHeaderAlignCenter);

                return myclsRptFooter;
            }
        }


        /// <summary>
        /// Bestimmt die Tabellen zum Zusammenstellen der Datensätze
        /// </summary>
        /// <param name="oClientInfo">wfClient_Info - Structure</param>
        /// <param name="sParams">Reportparameter als XML-Ausdruck (gleicher Aufbau wie beim Aufruf des Reports)</param>
        /// <returns>Tabellennamen</returns>
        private string msGetTables(ClientInfo oClientInfo, string sParams)
        {
            // Every join is a LEFT JOIN from tdStatSalesDetail, so a detail row stays even when
            // its product, customer, address or country row is missing; those columns are then
            // NULL. Filters on such columns, like the product group, drop those rows again.
            string sTables;

            // join conditions
            sTables = "tdStatSalesDetail  LEFT JOIN tdProducts ON tdStatSalesDetail.ProductID=tdProducts.ProductID " +
                " LEFT JOIN tdCustomers ON tdStatSalesDetail.CustomerID=tdCustomers.CustomerID " +                
                "LEFT JOIN tdAddresses ON tdCustomers.AddressID=tdAddresses.AddressID " +
                "LEFT JOIN tdCountries ON tdCountries.CountryID = tdAddresses.Country";
  
            return sTables;
        }


        /// <summary>
        /// Bestimmt die Filterkriterien der Tabellen zum Zusammenstellen der Datensätze
        /// </summary>
        /// <param name="oClientInfo">wfClient_Info - Structure</param>
        /// <param name="sParams">Reportparameter als XML-Ausdruck (gleicher Aufbau wie beim Aufruf des Reports)</param>
        /// <returns>codiertes SQL-Where-Statement</returns>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause;
            // Each semicolon-separated entry pairs a parameter name with a condition in which $1
            // stands for its value. It covers the ranges for product number, customer number and
            // sales period, and it is handed to gsBuildClauseFromXML with the parameters.
            string sListClause = "txtProductFromExt:ProductNumber>='$1';txtProductToExt:ProductNumber<='$1';" +
                "txtCustomerFromExt:CustomerNumber>='$1';txtCustomerToExt:CustomerNumber<='$1';" +
                "cboPeriodFrom:SalesPeriod>='$1';cboPeriodTo:SalesPeriod<='$1'";

            string sCustomerGroup;
            string groupName;
            string sProdGroup;
            DateTime dtFromDate, dtToDate;

            int lProdCatalogID;
            string strCatalogTree;
            string Clause;

            // The clause starts from the FilterClause parameter, and every later condition is
            // ANDed onto it.
            sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
            
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sListClause, sParams));
            
            // A lower date bound is added only when gbDate accepts the converted txtDateFrom
            // value.
            dtFromDate = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", ""));
            
            if (DataTypeFunctions.gbDate(dtFromDate))
                sClause = sClause.gsClauseAnd("SalesDate>=" + dtFromDate.gs2Sql());

            dtToDate = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLText(sParams, "txtDateTo", ""));
            
            // The upper bound is exclusive at midnight after the To date, so sales at any time on
            // that day still count: a To date of day D gives SalesDate < D+1.
            if (DataTypeFunctions.gbDate(dtToDate))
                sClause = sClause.gsClauseAnd("SalesDate<" + dtToDate.AddDays(1).gs2Sql());

            // The division condition on the client's lDivisionNr is passed with a flag that is
            // true only when chkAllDivisions is empty, tying that restriction to the box being
            // unset.
            sClause = DataTools.gsClauseAnd(sClause, "tdStatSalesDetail.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString(), XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty());

            sCustomerGroup = XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup", "");
            
            // With chkCustSubGroups unset, only the exact group matches. With it set, the group's
            // CustomerGroupTree path is looked up and every group whose tree starts with it
            // matches via LIKE path%. An empty path falls back to the exact group.
            if (sCustomerGroup.bIsNotNullOrEmpty())
            {
                if(XmlFunctions.gsGetXMLText(sParams, "chkCustSubGroups", "").bIsNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, "tdCustomers.CustomerGroup=" + sCustomerGroup.gs2Sql());
                else
                {
                    groupName = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups",
                        "CustomerGroupName=" + sCustomerGroup.gs2Sql(), "", wfEnumDataSources.wfDataSourceData);
                    if (groupName.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, "tdCustomers.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + (groupName + "%").gs2Sql() + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "tdCustomers.CustomerGroup=" + sCustomerGroup.gs2Sql());
                }
            }

            // Product groups follow the same exact-or-subtree rule, using tdProductGroups,
            // ProductGroupTree and chkProdSubGroups.
            sProdGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
            
            if (sProdGroup.bIsNotNullOrEmpty())
            {
                if (XmlFunctions.gsGetXMLText(sParams, "chkProdSubGroups", "").bIsNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup=" + sProdGroup.gs2Sql());
                else
                {
                    groupName = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups",
                        "ProductGroupName=" + sProdGroup.gs2Sql(), "", wfEnumDataSources.wfDataSourceData);
                    if (groupName.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (groupName + "%").gs2Sql() + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup=" + sProdGroup.gs2Sql());
                }
            }

            // A catalog ID of 0 adds no catalog filter. Otherwise a product must be listed in
            // tdProductCatalogProducts for that catalog. With chkSubCatalogs set, catalogs whose
            // CatalogTree starts with the chosen catalog's tree also count, and a missing tree
            // falls back to the single catalog.
            lProdCatalogID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtProductCatalog", ""));
            if (lProdCatalogID != 0)
            {
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubCatalogs", "").bIsNullOrEmpty())
                    sClause = sClause.gsClauseAnd(" EXISTS(SELECT * FROM tdProductCatalogProducts pcp WHERE tdProducts.ProductID=pcp.ProductID AND pcp.CatalogID=" + lProdCatalogID.ToString() + ")");
                else
                {
                    strCatalogTree = DataMethods.gsGetDBValue(oClientInfo, "CatalogTree", "tdProductCatalogs",
                        "CatalogID=" + lProdCatalogID.ToString(), "", wfEnumDataSources.wfDataSourceData);
                    if (strCatalogTree.bIsNullOrEmpty())
                        sClause = sClause.gsClauseAnd(" EXISTS(SELECT * FROM tdProductCatalogProducts pcp WHERE tdProducts.ProductID=pcp.ProductID AND pcp.CatalogID=" + lProdCatalogID.ToString() + ")");
                    else
                        sClause = sClause.gsClauseAnd(" EXISTS(SELECT * FROM tdProductCatalogProducts pcp " +
                            " INNER JOIN tdProductCatalogs pc ON pcp.CatalogID=pc.CatalogID " +
                            " WHERE tdProducts.ProductID=pcp.ProductID AND pc.CatalogID IN " +
                            "    (SELECT CatalogID FROM tdProductCatalogs WHERE CatalogTree LIKE " + (strCatalogTree + "%").gs2Sql() + "))");
                }
            }

            // Artikelsätze
            if (XmlFunctions.gsGetXMLText(sParams, "chkSplitSets", "").bIsNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "(CombinationsMark=0 OR CombinationsMark=1)");
            else
                sClause = DataTools.gsClauseAnd(sClause, "(CombinationsMark=0 OR CombinationsMark=2)");


            // Attributselektion
            Clause = XmlFunctions.gsGetXMLText(sParams, "AttributeClause", "");
            // AttributeClause is taken from the parameters as SQL and ANDed as it stands. The
            // CombinationsMark condition above always applies: it accepts marks 0 and 1 when
            // chkSplitSets is empty and 0 and 2 otherwise.
            sClause = DataTools.gsClauseAnd(sClause, Clause);

            // add client permissions
            Clause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products", "");
            // The product and customer entity permission clauses are each ANDed only when they
            // return text.
            if (Clause.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, Clause);
            
            Clause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers", "");
            if (Clause.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, Clause);

            // The finished clause and the parameters are passed to the "ReportClause" after-event
            // for the report named in the Report parameter. Whatever the Clause property holds
            // afterwards (empty if it is gone) becomes the result, so this step must stay last for
            // handlers to see every condition above.
            DynamicObject dynResult = new DynamicObject();
            dynResult.set_Prop("Params", sParams);
            dynResult.set_Prop("Clause", sClause);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", XmlFunctions.gsGetXMLText(sParams, "Report", ""), "", dynResult);
            sClause = dynResult.get_sProp("Clause", "");

            return sClause;
        }

        /// <summary>
        /// Bestimmt den Multiplikator zum Umrechnen der einzelnen Summen von Basiswährung
        /// </summary>
        /// <param name="oClientInfo">wfClient_Info - Structure</param>
        /// <param name="sParams">Reportparameter als XML-Ausdruck (gleicher Aufbau wie beim Aufruf des Reports)</param>
        /// <returns>Multiplikator</returns>
        private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
        {
            string sCurrency;
            string sCurrentMultiplier;
            string sInternalCurrency;
            int lInternalPeriod;
            double dInternalRate;

            // Current factor conversion currency (for SUM)
            sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            // Conversion always uses the client's current period, not the report's period range
            // from cboPeriodFrom/cboPeriodTo.
            lInternalPeriod = oClientInfo.oClientProperties.lCurrentPeriod;

            sInternalCurrency = Currencies.gsCurrUnitInternal(oClientInfo, lInternalPeriod);
            // When the chosen currency equals the internal one, the text stays empty and the sums
            // are left as stored. Otherwise the internal-to-chosen multiplier is appended as " * "
            // plus the text Str gives for the rate. A rate of 1.1 thus puts " * " and Str's text
            // for 1.1 directly after SUM(Turnover) in the caller's SQL.
            if (sCurrency == sInternalCurrency)
                sCurrentMultiplier = "";
            else
            {
                dInternalRate = Currencies.gdCurrConvertMultiplier(oClientInfo, lInternalPeriod,  sInternalCurrency, 0.0, sCurrency, 0.0);
                sCurrentMultiplier = " * " + DataTypeFunctions.Str(dInternalRate);
            }

            return sCurrentMultiplier;
        }

    }
}
