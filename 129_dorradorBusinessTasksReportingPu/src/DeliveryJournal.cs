/*
 * Builds a paged goods-receipt journal of purchase orders whose order type has StateOutput 2 or 6,
 * with every amount shown in the currency picked in cboCurrency. The reporting host calls the
 * IRptInterface methods: the caption, header, body page, footer and page count are each computed
 * on their own from the same XML parameter string. The body, footer and page count all add the
 * same filter from msGetClause, so the rows, pages and totals cover one set of orders. No state is
 * kept between calls; each method reads its parameters and queries the database again.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using static dorrador.Sys.Main.PublicEnums;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Reporting.PurchaseOrders
{
    public class DeliveryJournal : IRptInterface
    {
        #region Interfacemethods
        /// <summary>
        /// Builds the translated title, then the target currency, then the rate info for the
        /// client's current period if there is any, then the division when not all divisions are
        /// selected.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sRet;
            string sCurrencyUnit = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
            // Rate info is looked up for the client's current period, not for the booking dates of
            // the rows, so it describes the selected currency only at that period.
            string sCurr = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrencyUnit);

            sRet = Dictionary.gsTranslate(oClientInfo, "Wareneingangsbuch");
            sRet += " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrencyUnit;
            // With currency EUR and non-empty rate info the title reads "Wareneingangsbuch (in EUR
            // - Kurs: <info>)"; with empty info the " - Kurs" part is left out.
            if (sCurr.bIsNotNullOrEmpty())
                sRet += " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurr;
            sRet += ")";

            // The division part of the title appears in exactly the case where msGetClause adds
            // the DivisionNr filter, so the caption matches the rows.
            if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions").bIsNullOrEmpty())
            {
                int lDivNr = oClientInfo.oClientProperties.lDivisionNr;
                // The division number comes from the client properties as an int, so the built
                // condition is a plain number.
                string sDivDesc = DataMethods.gsGetDBValue(oClientInfo, "DivisionDesc", "tdDivisions", "DivisionID=" + lDivNr.ToString(), "", wfEnumDataSources.wfDataSourceData);
                sRet = sRet + " - " + Dictionary.gsTranslate(oClientInfo, "Betriebsstätte") + " " + sDivDesc;
            }
            return sRet;
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }


        /// <summary>
        /// Defines 11 columns, and the footer adds exactly 11 items in the same order. The widths
        /// are strings, and "*" gives Kurzbezeichnung the remaining width.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRptHeader = new clsRptHeader();
            oRptHeader.gAddItem("50", "Belegnr.", wfEnumAligns.wfAlignLeft, "", 0);
            oRptHeader.gAddItem("30", "Projektnr.", wfEnumAligns.wfAlignLeft, "", 0);
            oRptHeader.gAddItem("30", "Belegart", wfEnumAligns.wfAlignLeft, "", 0);
            oRptHeader.gAddItem("120", "Betriebsstätte", wfEnumAligns.wfAlignLeft, "", 512);
            oRptHeader.gAddItem("50", "Datum", wfEnumAligns.wfAlignLeft, "", 0);
            oRptHeader.gAddItem("50", "Lieferantennr.", wfEnumAligns.wfAlignLeft, "", 0);
            oRptHeader.gAddItem("*", "Kurzbezeichnung", wfEnumAligns.wfAlignLeft, "", 0);
            oRptHeader.gAddItem("30", "Vertreternr.", wfEnumAligns.wfAlignLeft, "", 0);
            oRptHeader.gAddItem("50", "Netto", wfEnumAligns.wfAlignRight, "", 0);
            oRptHeader.gAddItem("50", "Brutto", wfEnumAligns.wfAlignRight, "", 0);
            oRptHeader.gAddItem("100", "Ihr Beleg", wfEnumAligns.wfAlignLeft, "", 512);

            oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");

            return oRptHeader;
        }

        /// <summary>
        /// Returns one page of orders, sorted by date and number, with net and gross amounts
        /// converted row by row into the selected currency.
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset oBodyRS;
            Recordset oRetRS;
            string sCurrencyUnit;
            string sSQL;

            int lLinesOnPage = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
            sCurrencyUnit = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
            // Net is not stored: OrderSum is computed as OrderSumGross minus TaxSum. The 11
            // selected columns without an Entity or hidden prefix line up in order with the 11
            // header items.
            sSQL = "SELECT tdPurchaseOrders.OrderID AS "
                + "EntityPurchaseOrders, tdPurchaseOrders.OrderNumber, "
                + " tdProjects.ProjectNumber, tdPurchaseOrders.OrderTypeInitials, d.DivisionDesc,  tdPurchaseOrders.BookingDate, "
                + "tdPurchaseOrders.SupplierNumber, tdPurchaseOrders.Matchcode, tdRepresentatives.RepresentativeNumber, "
                + "tdPurchaseOrders.CurrUnit AS hiddenCurrUnit, tdPurchaseOrders.OrderSumGross-tdPurchaseOrders.TaxSum AS OrderSum, "
                + "tdPurchaseOrders.OrderSumGross, tdPurchaseOrders.ReferenceOrderNumber, "
                + "tdPurchaseOrders.CurrRate AS hiddenCurrRate, "
                + "tdPurchaseOrders.BookingPeriod AS hiddenBookingPeriod "

                + "FROM tdPurchaseOrders "
                + "INNER JOIN tdPurchaseOrderTypes ON tdPurchaseOrders.OrderType=tdPurchaseOrderTypes.OrderType "
                + " LEFT JOIN tdProjects ON tdPurchaseOrders.ProjectID=tdProjects.ProjectID "
                + " LEFT JOIN tdRepresentatives ON tdPurchaseOrders.RepresentativeID=tdRepresentatives.RepresentativeID "
                + " LEFT JOIN tdDivisions d ON tdPurchaseOrders.DivisionNr = d.DivisionID "
                + " WHERE ((tdPurchaseOrderTypes.StateOutput = 2) OR (tdPurchaseOrderTypes.StateOutput = 6))";

            // The shared filter is ANDed after the StateOutput condition, so date, division and
            // permission limits apply on top of it.
            sSQL = DataTools.gsClauseAnd(sSQL, msGetClause(oClientInfo, sParams));
            // The ORDER BY is appended after the filter so that it closes the statement, and it
            // gives each page number a fixed slice of the rows.
            sSQL += " ORDER BY tdPurchaseOrders.BookingDate, tdPurchaseOrders.OrderNumber";
            oBodyRS = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lLinesOnPage, sSQL);

            // convert currencies so that all is calculated in one currency
            oRetRS = DataTools.grsCopyRecordset(oBodyRS);
            oBodyRS = null;
            // Conversion writes the new amounts into the copied recordset, overwriting OrderSum
            // and OrderSumGross in place. Rows already in the target currency keep their stored
            // values.
            while (!oRetRS.EOF)
            {
                // only need if order is in a different currency as the one selected
                if (!(oRetRS.get_Fields("hiddenCurrUnit").sValue == sCurrencyUnit))
                {
                    // A NULL stored rate is passed to the converter as 0. The booking date and the
                    // row's own currency go along with it.
                    double dExchangeRate = DataTypeFunctions.IsDBNull(oRetRS.get_Fields("hiddenCurrRate").Value) ? 0 : oRetRS.get_Fields("hiddenCurrRate").dValue;
                    oRetRS.get_Fields("OrderSum").Value = Currencies.gcCurrConvert(oClientInfo, oRetRS.get_Fields("OrderSum").cValue, oRetRS.get_Fields("BookingDate").dtValue, oRetRS.get_Fields("hiddenCurrUnit").sValue, dExchangeRate, sCurrencyUnit, 0, true);
                    oRetRS.get_Fields("OrderSumGross").Value = Currencies.gcCurrConvert(oClientInfo, oRetRS.get_Fields("OrderSumGross").cValue, oRetRS.get_Fields("BookingDate").dtValue, oRetRS.get_Fields("hiddenCurrUnit").sValue, dExchangeRate, sCurrencyUnit, 0, true);
                }

                oRetRS.MoveNext();
            }
            return oRetRS;
        }

        /// <summary>
        /// Totals every matching order, not only the current page, by running the filtered query
        /// without paging and summing into decimals.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            clsRptFooter oFooter;
            Recordset oRS;
            string sSQL;
            string sCurrencyUnit;
            double dExchangeRate;
            decimal dOrderSum;
            decimal dOrderSumGross;

            sCurrencyUnit = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
            // user wants total sum in a single currency,
            // so we need to convert all orders

            sSQL = "SELECT tdPurchaseOrders.CurrUnit, tdPurchaseOrders.OrderSumGross-tdPurchaseOrders.TaxSum AS OrderSum, "
                + "tdPurchaseOrders.OrderSumGross, "
                + "tdPurchaseOrders.CurrRate, tdPurchaseOrders.BookingPeriod, tdPurchaseOrders.BookingDate "
                + "FROM tdPurchaseOrders, tdPurchaseOrderTypes "
                + "WHERE (tdPurchaseOrders.OrderType=tdPurchaseOrderTypes.OrderType) AND ((tdPurchaseOrderTypes.StateOutput = 2) OR (tdPurchaseOrderTypes.StateOutput = 6))";
            // The filter here is the same one the body and the page count use, so the totals match
            // the rows listed across all pages.
            sSQL = DataTools.gsClauseAnd(sSQL, msGetClause(oClientInfo, sParams));
            oRS = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
            dOrderSum = default;
            dOrderSumGross = default;
            // Rows in the selected currency are added as stored. Other rows are converted first,
            // using the same arguments as the body, so the footer sums equal the converted body
            // values.
            while (!oRS.EOF)
            {
                // only if same currency?
                if (oRS.get_Fields("CurrUnit").sValue == sCurrencyUnit)
                {
                    dOrderSum = dOrderSum + oRS.get_Fields("OrderSum").cValue;
                    dOrderSumGross = dOrderSumGross + oRS.get_Fields("OrderSumGross").cValue;
                }
                else
                {
                    dExchangeRate = DataTypeFunctions.IsDBNull(oRS.get_Fields("CurrRate").Value) ? 0 : oRS.get_Fields("CurrRate").dValue;
                    dOrderSum = dOrderSum + Currencies.gcCurrConvert(oClientInfo, oRS.get_Fields("OrderSum").cValue, oRS.get_Fields("BookingDate").dtValue, oRS.get_Fields("CurrUnit").sValue, dExchangeRate, sCurrencyUnit, 0, true);
                    dOrderSumGross = dOrderSumGross + Currencies.gcCurrConvert(oClientInfo, oRS.get_Fields("OrderSumGross").cValue, oRS.get_Fields("BookingDate").dtValue, oRS.get_Fields("CurrUnit").sValue, dExchangeRate, sCurrencyUnit, 0, true);
                }
                oRS.MoveNext();
            }

            // Six blank cells skip Belegnr. through Lieferantennr., "Gesamt" sits under
            // Kurzbezeichnung, the currency under Vertreternr., the two sums under Netto and
            // Brutto, and a blank under Ihr Beleg.
            oFooter = new clsRptFooter();
            oFooter.gAddItem("", wfEnumAligns.wfAlignRight, "");
            oFooter.gAddItem("", wfEnumAligns.wfAlignRight, "");
            oFooter.gAddItem("", wfEnumAligns.wfAlignRight, "");
            oFooter.gAddItem("", wfEnumAligns.wfAlignRight, "");
            oFooter.gAddItem("", wfEnumAligns.wfAlignRight, "");
            oFooter.gAddItem("", wfEnumAligns.wfAlignRight, "");
            oFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfEnumAligns.wfAlignRight, "");
            oFooter.gAddItem(sCurrencyUnit, wfEnumAligns.wfAlignLeft, "");
            oFooter.gAddItem(StringFunctions.Format(dOrderSum, "#,##0.00"), wfEnumAligns.wfAlignRight, "");
            oFooter.gAddItem(StringFunctions.Format(dOrderSumGross, "#,##0.00"), wfEnumAligns.wfAlignRight, "");
            oFooter.gAddItem("", wfEnumAligns.wfAlignRight, "");
            return oFooter;
        }

        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        /// <summary>
        /// Counts the filtered orders and divides them into pages of the configured reporting page
        /// size.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            Recordset oRS;
            int lCount;
            int lLinesOnPage;
            string sSQL;

            // Anzal Datensatze holen:
            sSQL = "SELECT COUNT(*) FROM tdPurchaseOrders, tdPurchaseOrderTypes "
                + "WHERE (tdPurchaseOrders.OrderType=tdPurchaseOrderTypes.OrderType) AND ((tdPurchaseOrderTypes.StateOutput = 2"
                + ") OR (tdPurchaseOrderTypes.StateOutput = 6))";
            sSQL = DataTools.gsClauseAnd(sSQL, msGetClause(oClientInfo, sParams));
            oRS = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
            lCount = DataTypeFunctions.glCInt(oRS.get_Fields(0).Value);
            if (lCount > 0)
            {
                // Anzahl Datensätze auf Seiten verteilen:
                lLinesOnPage = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
                // Integer division rounded up: 25 rows at 10 per page give (25-1)/10+1 = 3, and 20
                // rows give 19/10+1 = 2. A count of 0 returns 0 above, with no division.
                return (lCount - 1) / lLinesOnPage + 1; // Aufrunden!
            }
            else
            {
                return 0;
            }
        }
        #endregion
        #region privatemethods
        /// <summary>
        /// Builds the WHERE fragment shared by body, footer and page count from the booking dates,
        /// the division option and the entity permissions; with no matching input it returns an
        /// empty string.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = "";
            string sBookingDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtBookingDateFrom");
            string sBookingDateTo = XmlFunctions.gsGetXMLText(sParams, "txtBookingDateTo");
            // Each date bound is added only when its text parses as a date. Otherwise that side of
            // the range stays open.
            sClause = DataTools.gsClauseAnd(sClause, "BookingDate>=" + DataTools.gsDate2Sql(sBookingDateFrom), DataTypeFunctions.IsDate(sBookingDateFrom));
            sClause = DataTools.gsClauseAnd(sClause, "BookingDate<=" + DataTools.gsDate2Sql(sBookingDateTo), DataTypeFunctions.IsDate(sBookingDateTo));
            if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions").bIsNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);
            // The permission clause for "PurchaseOrders" is appended only when it is non-empty,
            // further narrowing the orders this client may see.
            string sEntityClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "PurchaseOrders", "");
            if (sEntityClause.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, sEntityClause);
            return sClause;
        }
        #endregion
    }
}
