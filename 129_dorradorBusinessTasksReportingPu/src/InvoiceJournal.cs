/*
 * Builds a paged purchase invoice journal for one booking year, with a caption, column header,
 * body rows, totals per tax key and a page count. Every query shares the filter from msGetClause.
 * It limits rows by year, order state and division, plus either a free number and date range
 * (print mode "1") or the range after the last processed order number and before the first order
 * not yet in state 3 (mode "2"). The body lists one row per order and tax entry, converting
 * foreign amounts to the selected currency. Header, body and footer add the same optional columns,
 * so their cells line up.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;

using static dorrador.Sys.Data.Extensions;
using static dorrador.Sys.Data.DataTools;
using static dorrador.Sys.Data.PublicEnums;
using static dorrador.Sys.Xml.XmlFunctions;
using static dorrador.Sys.Tools.DataTypeFunctions;
using static dorrador.Sys.Main.Dictionary;
using static dorrador.Sys.Data.DataMethods;
using static dorrador.Sys.Main.Settings;
using static dorrador.Sys.Main.GeneralProperties;
using static dorrador.Sys.Main.Currencies;
using static dorrador.Sys.Main.PublicEnums;
using static dorrador.Sys.Tools.StringFunctions;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.PurchaseOrders
{
    /// <summary>
    /// Implements the report interface, and every method reads its options as XML text from
    /// sParams.
    /// </summary>
    public class InvoiceJournal : IRptInterface
    {
        /// <summary>
        /// Starts with the translated journal name and the year. It adds the division description
        /// unless all divisions are chosen, then either the info-print marker or the part number,
        /// then the currency and any rate info. For example, year 2023 with stored last part 4 in
        /// EUR gives "... 2023 / Teil 5 (in EUR)", before translation.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sCaption;
            string sDivisionDesc;

            int theFrom;

            string sCurrency = gsGetXMLText(sParams, "cboCurrency");
            string sInfoCurrRate = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency, 0);
            int lYear = glCInt(gsGetXMLText(sParams, "cboYear"));

            sCaption = Dictionary.gsTranslate(oClientInfo, "Rechnungseingangsbuch") + " " + lYear.ToString();

            int Division;

            // Any non-empty checkbox value counts as checked. Division 0 then keys the general
            // property lookup, the same key msGetClause uses when all divisions are chosen.
            if (gsGetXMLText(sParams, "chkAllDivisions").bIsNotNullOrEmpty())
            {
                Division = 0;
            }
            else
            {
                Division = oClientInfo.oClientProperties.lDivisionNr;
                sDivisionDesc = DataMethods.gsGetDBValue(oClientInfo, "DivisionDesc", "tdDivisions", "DivisionID=" + Division.ToString(), "", wfEnumDataSources.wfDataSourceData);
                sCaption = sCaption + " - " + Dictionary.gsTranslate(oClientInfo, "Betriebsstätte") + " " + sDivisionDesc;
            }

            if (gsGetXMLText(sParams, "cboPrintMode") == "1")
                sCaption = sCaption + " - " + Dictionary.gsTranslate(oClientInfo, "Infodruck");
            else
            {
                // The last part is stored per division and year. Adding 1 names the part this run
                // would produce, so with the default 0 the caption shows part 1.
                theFrom = glGetGeneralProperty(oClientInfo, "PurchaseInvoiceJournal_LastPart", 0, Division, lYear) + 1;
                sCaption = sCaption + " / " + Dictionary.gsTranslate(oClientInfo, "Teil") + " " + theFrom.ToString();
            }

            sCaption = sCaption + " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
            if (sInfoCurrRate.bIsNotNullOrEmpty())
            {
                sCaption = sCaption + " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sInfoCurrRate;
            }
            sCaption += ")";

            return sCaption;
        }

        /// <summary>
        /// No info strings are offered, so every request gets an empty string.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }

        /// <summary>
        /// The column order here must match the printed SELECT columns in grsGetRptBody and the
        /// number of footer items. The Status column appears only in print mode "1", and the four
        /// order-currency columns only when chkShowOrderCurr is set.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRptHeader = new clsRptHeader();
            oRptHeader.gAddItem("50", "BelegNr.", wfEnumAligns.wfRptItemAlignStart, "");

            if (gsGetXMLText(sParams, "cboPrintMode") == "1")
                oRptHeader.gAddItem("30", "Status", wfEnumAligns.wfRptItemAlignStart, "");

            oRptHeader.gAddItem("20", "Art", wfEnumAligns.wfRptItemAlignStart, "");
            oRptHeader.gAddItem("50", "Datum", wfEnumAligns.wfRptItemAlignStart, "");
            oRptHeader.gAddItem("50", "LieferantenNr.", wfEnumAligns.wfRptItemAlignStart, "");
            oRptHeader.gAddItem("*", "Kurzbezeichnung", wfEnumAligns.wfRptItemAlignStart, "");
            oRptHeader.gAddItem("30", "Umsatzsteuer", wfEnumAligns.wfRptItemAlignStart, "", 2);
            oRptHeader.gAddItem("30", "WKZ", wfEnumAligns.wfRptItemAlignStart, "");
            oRptHeader.gAddItem("50", "Netto", wfEnumAligns.wfRptItemAlignEnd, "");
            oRptHeader.gAddItem("50", "Steuer", wfEnumAligns.wfRptItemAlignEnd, "");
            oRptHeader.gAddItem("50", "Brutto", wfEnumAligns.wfRptItemAlignEnd, "");

            if (gsGetXMLText(sParams, "chkShowOrderCurr").bIsNotNullOrEmpty())
            {
                oRptHeader.gAddItem("30", "Wkz. Beleg", wfEnumAligns.wfRptItemAlignStart, "");
                oRptHeader.gAddItem("50", "Netto Beleg", wfEnumAligns.wfRptItemAlignEnd, "");
                oRptHeader.gAddItem("50", "Steuer Beleg", wfEnumAligns.wfRptItemAlignEnd, "");
                oRptHeader.gAddItem("50", "Brutto Beleg", wfEnumAligns.wfRptItemAlignEnd, "");
            }

            // Column captions are German keys, and this call translates them.
            oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");

            return oRptHeader;
        }

        /// <summary>
        /// Reads one page of joined order and tax rows, then post-processes the page in place.
        /// Repeated order columns are blanked, and amounts in another currency are converted to the
        /// selected one.
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rsSource;
            Recordset rsResult;

            string sClause;
            string sOrderNr = "";
            string sCurrency;
            bool isInfoPrint;

            // Uses the same reporting page size as glGetRptPageCount, so the page numbers passed
            // in match the counted pages.
            int lPageSize = glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);

            isInfoPrint = (gsGetXMLText(sParams, "cboPrintMode") == "1");
            sCurrency = gsGetXMLText(sParams, "cboCurrency");

            // Amounts are multiplied by -1*Sign(Fincancials), so order types with negative
            // Fincancials show positive and the others negative. With PriceType -1, TaxBase is
            // taken as gross, giving net TaxBase-TaxValue; otherwise TaxBase is net and gross is
            // TaxBase+TaxValue. Example: PriceType -1, TaxBase 119, TaxValue 19, Fincancials -1
            // gives Netto 100, Steuer 19, Brutto 119.
            sClause = "SELECT tdPurchaseOrders.OrderID AS EntityPurchaseOrders, tdPurchaseOrders.OrderNumber, ";
            if (isInfoPrint)
                sClause += "CASE tdPurchaseOrders.OrderState WHEN 3 THEN 'OK' END AS State, ";
            sClause += "tdPurchaseOrders.OrderTypeInitials, ";
            sClause += "tdPurchaseOrders.BookingDate, tdPurchaseOrders.SupplierNumber, tdPurchaseOrders.Matchcode, ";
            // This unnamed column shows the tax key followed by the tax rate in parentheses.
            sClause += "CONVERT(VARCHAR,tdPurchaseOrderTaxes.TaxKey) + ' (' +  CONVERT(VARCHAR,tdPurchaseOrderTaxes.TaxRate) + '%)', " +
            " tdPurchaseOrders.CurrUnit, " +
            " CASE tdPurchaseOrders.PriceType WHEN -1 THEN (tdPurchaseOrderTaxes.TaxBase-tdPurchaseOrderTaxes.TaxValue)*-1*Sign(tdPurchaseOrderTypes.Fincancials) ELSE tdPurchaseOrderTaxes.TaxBase*-1*Sign(tdPurchaseOrderTypes.Fincancials) END AS TaxBase, " +
            "  tdPurchaseOrderTaxes.TaxValue*-1*Sign(tdPurchaseOrderTypes.Fincancials) AS TaxValue, " +
            " CASE tdPurchaseOrders.PriceType WHEN -1 THEN tdPurchaseOrderTaxes.TaxBase*-1*Sign(tdPurchaseOrderTypes.Fincancials) ELSE (tdPurchaseOrderTaxes.TaxBase+tdPurchaseOrderTaxes.TaxValue)*-1*Sign(tdPurchaseOrderTypes.Fincancials) END AS SumGross";

            // These columns repeat the same amount expressions under other names. The conversion
            // loop never touches them, so they keep the order's own currency while the main
            // columns may be converted.
            if (gsGetXMLText(sParams, "chkShowOrderCurr").bIsNotNullOrEmpty())
            {
                sClause += ", tdPurchaseOrders.CurrUnit AS CurrUnitOrder, " +
                " CASE tdPurchaseOrders.PriceType WHEN -1 THEN (tdPurchaseOrderTaxes.TaxBase-tdPurchaseOrderTaxes.TaxValue)*-1*Sign(tdPurchaseOrderTypes.Fincancials) ELSE tdPurchaseOrderTaxes.TaxBase*-1*Sign(tdPurchaseOrderTypes.Fincancials) END AS TaxBaseOrder, " +
                " tdPurchaseOrderTaxes.TaxValue*-1*Sign(tdPurchaseOrderTypes.Fincancials) AS TaxValueOrder, " +
                " CASE tdPurchaseOrders.PriceType WHEN -1 THEN tdPurchaseOrderTaxes.TaxBase*-1*Sign(tdPurchaseOrderTypes.Fincancials) ELSE (tdPurchaseOrderTaxes.TaxBase+tdPurchaseOrderTaxes.TaxValue)*-1*Sign(tdPurchaseOrderTypes.Fincancials) END AS SumGrossOrder";
            }

            // The loop reads hiddenCurrRate as the stored rate for conversion.
            sClause += ", tdPurchaseOrders.BookingPeriod AS hiddenBookingPeriod, tdPurchaseOrders.CurrRate AS hiddenCurrRate";

            sClause += " FROM tdPurchaseOrders, tdPurchaseOrderTypes, tdPurchaseOrderTaxes WHERE " +
            "(tdPurchaseOrders.OrderType=tdPurchaseOrderTypes.OrderType) AND " +
            "(tdPurchaseOrders.OrderID=tdPurchaseOrderTaxes.OrderID) AND (tdPurchaseOrderTypes.Fincancials <> 0) ";
            // Ordering by OrderNumber makes the tax rows of one order adjacent, and the blanking
            // loop depends on that.
            sClause = sClause + msGetClause(oClientInfo, sParams) + " ORDER BY tdPurchaseOrders.OrderNumber";


            rsSource = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sClause);
            // The loop writes into rsResult, the copy, and the paged source reference is dropped.
            rsResult = DataTools.grsCopyRecordset(rsSource);
            rsSource = null;


            while (!rsResult.EOF)
            {


                // The second and later tax rows of an order get their order columns cleared, so
                // only the first row shows them. sOrderNr starts empty for each page, so an order
                // split across pages shows its data again at the top of the next page.
                if (rsResult.get_Fields("OrderNumber").sValue == sOrderNr)
                {
                    rsResult.get_Fields("OrderNumber").Value = "";
                    rsResult.get_Fields("EntityPurchaseOrders").Value = 0;
                    if (isInfoPrint)
                        rsResult.get_Fields("State").Value = "";
                    rsResult.get_Fields("OrderTypeInitials").Value = "";
                    rsResult.get_Fields("BookingDate").Value = 0;
                    rsResult.get_Fields("SupplierNumber").Value = "";
                    rsResult.get_Fields("Matchcode").Value = "";

                }
                else
                    sOrderNr = rsResult.get_Fields("OrderNumber").sValue;

                // Rows already in the selected currency pass through unchanged. Otherwise the
                // stored rate is used, with NULL turned into 0.
                if (rsResult.get_Fields("CurrUnit").sValue != sCurrency)
                {

                    double dCurrRate;

                    if (IsDBNull(rsResult.get_Fields("hiddenCurrRate").Value))
                    {
                        dCurrRate = 0;
                    }
                    else
                        dCurrRate = rsResult.get_Fields("hiddenCurrRate").dValue;

                    rsResult.get_Fields("TaxValue").Value =
                        gcCurrConvert(oClientInfo, rsResult.get_Fields("TaxValue").cValue,
                        rsResult.get_Fields("BookingDate").dtValue,
                        rsResult.get_Fields("CurrUnit").sValue,
                        dCurrRate,
                        sCurrency, 0, true);


                    rsResult.get_Fields("TaxBase").Value =
                        gcCurrConvert(oClientInfo, rsResult.get_Fields("TaxBase").cValue,
                        rsResult.get_Fields("BookingDate").dtValue,
                        rsResult.get_Fields("CurrUnit").sValue,
                        dCurrRate,
                        sCurrency, 0, true);


                    // Gross is recomputed from the converted net and tax rather than converted
                    // separately, so the row adds up exactly.
                    rsResult.get_Fields("SumGross").Value =
                        rsResult.get_Fields("TaxValue").cValue + rsResult.get_Fields("TaxBase").cValue;


                    // After conversion WKZ shows the target currency, while CurrUnitOrder still
                    // holds the original.
                    rsResult.get_Fields("CurrUnit").Value = sCurrency;

                }

                rsResult.MoveNext();

            }

            return rsResult;
        }
        /// <summary>
        /// Called repeatedly, with sRepeatParam carrying state between calls. An empty value
        /// produces the grand total and sets "-1". Each later call totals the next distinct TaxKey
        /// above the value. When no key is left, the value is cleared and null is returned. Example
        /// with keys 1 and 9: "" gives the total, "-1" gives key 1, "1" gives key 9, and "9" gives
        /// null.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {

            clsRptFooter oRptFooter;
            Recordset rsResult;
            string sClause;
            string sWhere;
            string sCurrency;

            string sTaxKey = "";
            string sTaxRate = "";

            double dCurrRate;

            decimal Tax;
            decimal Base;


            sCurrency = gsGetXMLText(sParams, "cboCurrency");


            Tax = 0;
            Base = 0;

            sWhere = msGetClause(oClientInfo, sParams);

            // "-1" makes the next call's key query start below every key.
            if (sRepeatParam.bIsNullOrEmpty())
                sRepeatParam = "-1";
            else
            {
                // Only the first row, the smallest matching key above the previous one, is used.
                sClause = "SELECT DISTINCT tdPurchaseOrderTaxes.TaxKey, tdPurchaseOrderTaxes.TaxRate FROM tdPurchaseOrders, tdPurchaseOrderTypes, tdPurchaseOrderTaxes WHERE (tdPurchaseOrders.OrderType=tdPurchaseOrderTypes.OrderType) AND " +
                "(tdPurchaseOrders.OrderID=tdPurchaseOrderTaxes.OrderID) AND (tdPurchaseOrderTypes.Fincancials <> 0)" +
                " AND tdPurchaseOrderTaxes.TaxKey>" + glCInt(sRepeatParam).ToString() + sWhere + " ORDER BY tdPurchaseOrderTaxes.TaxKey";

                rsResult = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sClause);
                if (rsResult.EOF)
                {
                    sRepeatParam = "";
                    return null;
                }


                sTaxKey = rsResult.get_Fields("TaxKey").sValue;
                sTaxRate = rsResult.get_Fields("TaxRate").sValue;

                sRepeatParam = sTaxKey;

            }

            // Uses the same net and tax expressions and filter as the body, so the totals match
            // the listed rows; gross is Base+Tax.
            sClause = "SELECT tdPurchaseOrders.CurrUnit, " +
                "  CASE tdPurchaseOrders.PriceType WHEN -1 THEN (tdPurchaseOrderTaxes.TaxBase - tdPurchaseOrderTaxes.TaxValue)*-1*Sign(tdPurchaseOrderTypes.Fincancials) ELSE tdPurchaseOrderTaxes.TaxBase*-1*Sign(tdPurchaseOrderTypes.Fincancials) END AS TaxBase, " +
                " tdPurchaseOrderTaxes.TaxValue*-1*Sign(tdPurchaseOrderTypes.Fincancials) AS TaxValue, " +
                " tdPurchaseOrders.BookingPeriod, tdPurchaseOrders.BookingDate, tdPurchaseOrders.CurrRate " +
                "FROM tdPurchaseOrders, tdPurchaseOrderTypes, tdPurchaseOrderTaxes WHERE (tdPurchaseOrders.OrderType=tdPurchaseOrderTypes.OrderType) " +
                "AND (tdPurchaseOrders.OrderID=tdPurchaseOrderTaxes.OrderID) AND (tdPurchaseOrderTypes.Fincancials <> 0)";
            sClause = sClause + sWhere;
            // The key condition is added only on per-key passes; the grand total pass has an empty
            // sTaxKey.
            sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "tdPurchaseOrderTaxes.TaxKey=" + glCInt(sTaxKey).ToString(), sTaxKey.bIsNotNullOrEmpty());
            rsResult = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sClause);



            while (!rsResult.EOF)
            {

                // Rows in the selected currency are summed directly. Other rows are converted one
                // by one with their booking date and stored rate, so mixed currencies total
                // correctly.
                if (rsResult.get_Fields("CurrUnit").sValue == sCurrency)
                {
                    //Addieren
                    Tax = Tax + rsResult.get_Fields("TaxValue").cValue;
                    Base = Base + rsResult.get_Fields("TaxBase").cValue;
                }
                else
                {

                    if (IsDBNull(rsResult.get_Fields("CurrRate").Value))
                    {
                        dCurrRate = 0;
                    }
                    else
                        dCurrRate = rsResult.get_Fields("CurrRate").dValue;


                    Tax = Tax + Currencies.gcCurrConvert(oClientInfo, rsResult.get_Fields("TaxValue").cValue, rsResult.get_Fields("BookingDate").dtValue, rsResult.get_Fields("CurrUnit").sValue, dCurrRate, sCurrency, 0, true);
                    Base = Base + Currencies.gcCurrConvert(oClientInfo, rsResult.get_Fields("TaxBase").cValue, rsResult.get_Fields("BookingDate").dtValue, rsResult.get_Fields("CurrUnit").sValue, dCurrRate, sCurrency, 0, true);
                }

                rsResult.MoveNext();
            }

            // Item count and order must match goGetRptHeader. This includes the optional Status
            // item and the four trailing empty items for the order-currency columns.
            oRptFooter = new clsRptFooter();

            oRptFooter.gAddItem("", wfEnumAligns.wfRptItemAlignEnd, "");
            if (gsGetXMLText(sParams, "cboPrintMode") == "1")
                oRptFooter.gAddItem("", wfEnumAligns.wfRptItemAlignEnd, "");
            oRptFooter.gAddItem("", wfEnumAligns.wfRptItemAlignEnd, "");
            oRptFooter.gAddItem("", wfEnumAligns.wfRptItemAlignEnd, "");
            oRptFooter.gAddItem("", wfEnumAligns.wfRptItemAlignEnd, "");

            // The label falls in the Kurzbezeichnung column, giving either the grand total or the
            // share of one tax key and rate.
            if (sTaxKey.bIsNullOrEmpty())
                oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfEnumAligns.wfRptItemAlignEnd, "");
            else
                oRptFooter.gAddItem("(" + Dictionary.gsTranslate(oClientInfo, "davon mit Steuerschlüssel")
                        + " " + sTaxKey + "/" + sTaxRate + "%)", wfEnumAligns.wfRptItemAlignEnd, "");

            oRptFooter.gAddItem("", wfEnumAligns.wfRptItemAlignEnd, "");
            oRptFooter.gAddItem(sCurrency, wfEnumAligns.wfRptItemAlignStart, "");
            // Two decimals with group separators.
            oRptFooter.gAddItem(Format(Base, "#,##0.00"), wfEnumAligns.wfRptItemAlignEnd, "");
            oRptFooter.gAddItem(Format(Tax, "#,##0.00"), wfEnumAligns.wfRptItemAlignEnd, "");
            oRptFooter.gAddItem(Format(Base + Tax, "#,##0.00"), wfEnumAligns.wfRptItemAlignEnd, "");
            if (gsGetXMLText(sParams, "chkShowOrderCurr").bIsNotNullOrEmpty())
            {
                oRptFooter.gAddItem("", wfEnumAligns.wfRptItemAlignEnd, "");
                oRptFooter.gAddItem("", wfEnumAligns.wfRptItemAlignEnd, "");
                oRptFooter.gAddItem("", wfEnumAligns.wfRptItemAlignEnd, "");
                oRptFooter.gAddItem("", wfEnumAligns.wfRptItemAlignEnd, "");
            }

            return oRptFooter;
        }

        /// <summary>
        /// No group footers, so this always returns null.
        /// </summary>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        /// <summary>
        /// Counts the joined order and tax rows whose order type has bit 4 of StateOutput set,
        /// under the shared filter. The pages are the count divided by page size, rounded up, for
        /// example 101 rows at 50 per page gives (100/50)+1 = 3. Zero rows gives 0, and sInfoText
        /// is left untouched.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            Recordset rsResult;
            string sClause;
            int lRecords;


            sClause = "SELECT COUNT(*) FROM tdPurchaseOrders, tdPurchaseOrderTypes, tdPurchaseOrderTaxes WHERE (tdPurchaseOrders.OrderType=tdPurchaseOrderTypes.OrderType) AND " +
             "(tdPurchaseOrders.OrderID=tdPurchaseOrderTaxes.OrderID) AND (tdPurchaseOrderTypes.StateOutput&4" +
             " <> 0)";

            sClause += msGetClause(oClientInfo, sParams);
            rsResult = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sClause);

            lRecords = glCInt(rsResult.get_Fields(0).Value);

            if (lRecords > 0)
            {
                int PageSize = glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
                return ((lRecords - 1) / PageSize + 1);
            }
            else
            {
                return 0;
            }
        }

        /// <summary>
        /// Returns conditions that each begin with AND, so callers append them after a WHERE that
        /// already has conditions. Each caller depends on this.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause;
            string sFrom;
            string sTo;
            string sLastPart;

            string sDateFrom;
            string sDateTo;
            string sOrderNr;

            int nDivision = 0;

            //Buchungsperiode
            sClause = " AND tdPurchaseOrders.BookingPeriod/1000=" +
                 glCInt(gsGetXMLText(sParams, "cboYear")).ToString() + " AND OrderState>0 ";

            // Only an unchecked box restricts rows to the current division. nDivision stays 0
            // otherwise, matching the property key used in gsGetRptCaption.
            if (gsGetXMLText(sParams, "chkAllDivisions").bIsNullOrEmpty())
            {
                sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "tdPurchaseOrders.DivisionNr=" +
                    oClientInfo.oClientProperties.lDivisionNr.ToString());
                nDivision = oClientInfo.oClientProperties.lDivisionNr;
            }



            sFrom = gsGetXMLText(sParams, "txtOrderNrFromExt");
            sTo = gsGetXMLText(sParams, "txtOrderNrToExt");

            switch (gsGetXMLText(sParams, "cboPrintMode"))
            {
                // Each bound is added only when given, and the date bounds only when they parse as
                // dates. The order numbers pass through gs2Sql before going into the SQL.
                case "1":      //Kontrolldruck
                    sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "OrderNumber>=" + sFrom.gs2Sql(), sFrom.bIsNotNullOrEmpty());

                    sDateFrom = gsGetXMLText(sParams, "txtBookingDateFrom");
                    sDateTo = gsGetXMLText(sParams, "txtBookingDateTo");

                    sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "BookingDate>=" +
                        gsDate2Sql(sDateFrom), DataTypeFunctions.IsDate(sDateFrom));

                    sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "BookingDate<=" +
                        gsDate2Sql(sDateTo), DataTypeFunctions.IsDate(sDateTo));

                    sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "OrderNumber<=" +
                        sTo.gs2Sql(), sTo.bIsNotNullOrEmpty());
                    break;

                // Continues after the last processed order number stored for this division and
                // year. The run stops before the first order not yet in state 3, so only a
                // contiguous run of finished orders is included.
                case "2":      //Verarbeitung

                    sLastPart = GeneralProperties.gsGetGeneralProperty(oClientInfo,
                        "PurchaseInvoiceJournal_LastOrderNr", "", nDivision,
                        glCInt(gsGetXMLText(sParams, "cboYear")));

                    sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "OrderNumber>" + sLastPart.gs2Sql(), sLastPart.bIsNotNullOrEmpty());

                    // Receives the clause built so far, including the lower bound, so the search
                    // for unfinished orders starts after the last part.
                    sOrderNr = msFirstOrderNrNotOK(oClientInfo, sClause);

                    if (sOrderNr.bIsNullOrEmpty())
                    {
                        //Es gibt keine Belege, die noch nicht OK-verbucht sind.
                        if (sTo.bIsNotNullOrEmpty())
                            sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "OrderNumber<=" + sTo.gs2Sql());
                    }
                    else
                    {
                        //Es gibt noch Belege, die nicht OK-verbucht sind.

                        if (sTo.bIsNotNullOrEmpty())
                        {

                            // The user's upper bound wins only when it is below the first
                            // unfinished order. Example: last part R100 and first unfinished R105:
                            // To R110 gives OrderNumber<R105, so R101 to R104, while To R103 gives
                            // OrderNumber<=R103.
                            if (string.Compare(sTo, sOrderNr) < 0)
                                sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "OrderNumber<=" + sTo.gs2Sql());
                            else
                                sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "OrderNumber<" + sOrderNr.gs2Sql());
                        }
                        else
                            sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "OrderNumber<" + sOrderNr.gs2Sql());

                    }

                    // Any other print mode adds no number or date range.
                    break;
            }


            return sClause;

        }

        /// <summary>
        /// Finds the smallest order number that matches the clause, has OrderState below 3 and an
        /// order type with bit 4 of StateOutput set. It returns an empty string when none exists,
        /// since MIN then yields NULL.
        /// </summary>
        private string msFirstOrderNrNotOK(ClientInfo oClientInfo, string sClause)
        {
            Recordset rsResult;
            string sResult;


            sResult = "SELECT Min(tdPurchaseOrders.OrderNumber) FROM tdPurchaseOrders, tdPurchaseOrderTypes, tdPurchaseOrderTaxes WHERE (tdPurchaseOrders.OrderType=tdPurchaseOrderTypes.OrderType) AND " +
            "(tdPurchaseOrders.OrderID=tdPurchaseOrderTaxes.OrderID) AND (tdPurchaseOrderTypes.StateOutput&4" +
            "<>0) AND (tdPurchaseOrders.OrderState<3)" +
            sClause;

            rsResult = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sResult);

            if (!rsResult.EOF)
            {
                if (!IsDBNull(rsResult.get_Fields(0).Value))
                    return rsResult.get_Fields(0).sValue;
            }

            return "";
        }
    }
}
