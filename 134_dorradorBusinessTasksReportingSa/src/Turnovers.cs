/*
 * Builds a contract turnover report: it reads filter settings from the XML parameter string,
 * queries orders linked to contract batches whose order type counts as revenue, converts each
 * order's net sum into the chosen currency and sorts it into a day, week, month, quarter or year
 * bucket by batch creation date. mlGetTimeRange turns the date range into a bucket count that both
 * grsGetRptBody and glGetRptPageCount use, so the page count and the body rows stay in step.
 * msGetClause builds the SQL filter that grsGetRptBody appends. The caption, header and body all
 * switch between a summed layout and a per-contract layout on the same chkShowDetails test. Paging
 * runs over periods, not over contracts.
 */
using System;
using dorrador.Sys.Xml;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using static dorrador.Sys.Tools.DataTypeFunctions;

namespace dorrador.BusinessTasks.Reporting.SalesContracts
{
    /// <summary>
    /// Holds no fields, so every call works only from its arguments and re-reads all settings from
    /// sParams.
    /// </summary>
    public class Turnovers : wfIRptInterface.IRptInterface
    {
        /// <summary>
        /// Builds the caption from three parts in order: the title for the layout, then the
        /// contract type or an all-types phrase, then the currency with optional rate info in
        /// parentheses. Each fixed German text goes through gsTranslate before it is joined.
        /// </summary>
        public string gsGetRptCaption(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {

            string rptCaption;
            // An empty chkShowDetails value means the summed layout and any non-empty value means
            // the detail layout. goGetRptHeader and grsGetRptBody use the same test, so changing
            // it here alone would mismatch caption and columns.
            if ((XmlFunctions.gsGetXMLText(sParams, "chkShowDetails", "").bIsNullOrEmpty()))
                rptCaption = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Vertragsumsatzliste");
            else
                rptCaption = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Vertragsumsatzsliste mit Verträgen");

            string ContractTyp = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboContractTypeName", "");
            if (ContractTyp.bIsNotNullOrEmpty())
                rptCaption = rptCaption + " " + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "für den Vertragskreis:") + " " + ContractTyp;
            else
                rptCaption = rptCaption + " " + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "für alle Vertragskreise");

            string sCurrency = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            // Rate info is looked up for the client's current period and the report currency. When
            // it comes back empty, the rate part is left out and only the currency name appears in
            // the parentheses.
            string sCurrencyRateInfo = dorrador.Sys.Main.Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency, 0);
            rptCaption = rptCaption + " (" + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
            if (sCurrencyRateInfo.bIsNotNullOrEmpty())
                rptCaption = rptCaption + " - " + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrencyRateInfo;
            // The closing parenthesis gets a leading space, so a caption without rate info ends as
            // "(in EUR )" when the translation leaves "in" unchanged.
            rptCaption += " )";
            return rptCaption;
        }

        /// <summary>
        /// Answers only the group-title request, echoing whatever RptGroupValue the caller put into
        /// sParams. Every other info string comes back empty.
        /// </summary>
        public string gsGetRptInfoString(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
                return XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "");
            else
                return "";
        }

        /// <summary>
        /// The column set must match the fields grsGetRptBody creates for the same chkShowDetails
        /// value.
        /// </summary>
        public wfIRptInterface.clsRptHeader goGetRptHeader(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            wfIRptInterface.clsRptHeader oHeader = new wfIRptInterface.clsRptHeader();

            if (XmlFunctions.gsGetXMLText(sParams, "chkShowDetails", "").bIsNullOrEmpty())
            {
                // Summed layout: two half-width columns, period and turnover, matching the
                // TimeRange and Value fields.
                oHeader.gAddItem("50%", "Zeitraum", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlgLeft);
                oHeader.gAddItem("50%", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlgRight);
            }
            else
            {
                // Detail layout: the description column gets width "*" and the others get "50".
                // The period is not a column here; it is the group value of the rptGroupTimeRange
                // field.
                oHeader.gAddItem("50", "Vertragsnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlgLeft);
                oHeader.gAddItem("50", "Kundennr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlgLeft);
                oHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlgLeft);
                oHeader.gAddItem("50", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlgRight);
            }
            // Column descriptions are given in German and translated in one pass after every
            // column has been added.
            oHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            return oHeader;
        }

        /// <summary>
        /// Returns one page of report rows. lPage 1 is the first page, -1 returns every period, and
        /// any other value is a 1-based page number. All matching orders are loaded and bucketed on
        /// every call, whatever page is asked for.
        /// </summary>
        public Recordset grsGetRptBody(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset oSourceRs;
            string sSQL, sQueryClause;
            int lPageSize;
            string sTimeRange;
            int lLoop;
            System.DateTime dtRangeStart, dtRangeEnd, dtDate = DataTypeFunctions.dtNull;
            string sCurrency;
            string sDateFrom;
            string sDateTo;
            decimal cValue;
            int lTimeColumn = 0;
            int lFirstRow, lLastRow, lRowLoop;
            Recordset oReturn;
            double lCurrRate;
            decimal sum;

            // Währung
            sCurrency = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");

            // Von - Bis Datum
            sDateFrom = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", "");
            // The defaults are the first and last day of the booking date's year. mlGetTimeRange
            // repeats this logic, and the two must agree or bucket indexes and the bucket count
            // will diverge.
            if (IsDate(sDateFrom))
                dtRangeStart = gdtCDate(sDateFrom);
            else
                dtRangeStart = DateSerial(Year(oClientInfo.oClientProperties.dtBookingDate), 1, 1); // Anfang Geschäftsjahr

            sDateTo = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtDateTo", "");
            if (IsDate(sDateTo))
                dtRangeEnd = gdtCDate(sDateTo);
            else
                dtRangeEnd = DateSerial(Year(oClientInfo.oClientProperties.dtBookingDate), 12, 31); // Ende Geschäftsjahr

            // Codes "0" to "4" select day, week, month, quarter and year. For any other code the
            // bucket count is 0 and no period rows are produced.
            sTimeRange = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboTimerange", "");
            // The array is sized one larger than the bucket count so that period numbers
            // 1..olTimerange can be used directly as indexes.
            var olTimerange = mlGetTimeRange(oClientInfo, sParams);
            Collection[] Timeranges = new Collection[olTimerange + 1];
            for (lLoop = 0; lLoop <= olTimerange; lLoop++)
                Timeranges[lLoop] = new Collection();

            // Query bauen
            sSQL = " SELECT tdSalesOrderContracts.ContractID, tdSalesOrderContracts.ContractNumber, tdSalesOrderContracts.ContractTypeName "
                 + ", tdSalesOrderContractBatches.CreationDate, tdSalesOrders.CustomerID, tdSalesOrders.CustomerNumber, tdSalesOrders.Matchcode "
                 + ", tdSalesOrders.OrderID, tdSalesOrders.OrderNumber, tdSalesOrders.CurrRate, tdSalesOrders.CurrUnit, tdSalesOrders.BookingDate"
                 + ", tdSalesOrders.OrderSumGross - tdSalesOrders.TaxSum AS OrderSumGross  ";

            // Joins contract results to their batch (for CreationDate), order, contract and order
            // type. RevenueStat = 1 keeps only order types flagged for revenue. The OrderSumGross
            // column is gross minus tax, so the report sums net values.
            sSQL += " FROM (((tdSalesOrderContractResults INNER JOIN tdSalesOrderContractBatches ON tdSalesOrderContractResults.ContractBatchID = tdSalesOrderContractBatches.ContractBatchID) "
                  + " INNER JOIN tdSalesOrders ON tdSalesOrderContractResults.OrderID = tdSalesOrders.OrderID) "
                  + " INNER JOIN tdSalesOrderContracts ON tdSalesOrderContractResults.ContractID = tdSalesOrderContracts.ContractID) "
                  + " INNER JOIN tdSalesOrderTypes ON tdSalesOrders.OrderType = tdSalesOrderTypes.OrderType \r\n"
                  + " WHERE (((tdSalesOrderTypes.RevenueStat)=1)) ";

            // Kriterien für die Auswertung
            sQueryClause = msGetClause(oClientInfo, sParams);
            // msGetClause can return an empty string, in which case the query stays limited to the
            // revenue condition.
            if (sQueryClause.bIsNotNullOrEmpty())
                sSQL += " AND " + sQueryClause;

            oSourceRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
            // Umsätze den entsprechenden Timeranges zuordnen
            while (!oSourceRs.EOF)
            {
                // A null CurrRate is passed on to the conversion as 0 instead of as a database
                // null.
                if (IsDBNull(oSourceRs.get_Fields("CurrRate").Value))
                    lCurrRate = 0;
                else
                    lCurrRate = oSourceRs.get_Fields("CurrRate").dValue;

                dtDate = (System.DateTime)oSourceRs.get_Fields("CreationDate").Value;
                // Converts each order's net sum from its own currency unit, at its booking date
                // and stored rate, into the report currency before it is bucketed.
                cValue = dorrador.Sys.Main.Currencies.gcCurrConvert(oClientInfo, oSourceRs.get_Fields("OrderSumGross").cValue, oSourceRs.get_Fields("BookingDate").dtValue, oSourceRs.get_Fields("CurrUnit").sValue, lCurrRate, sCurrency, 0, true);

                // The bucket number counts from 1 at the period of the range start. Example for
                // months: a range starting in November and a date in February of the next year
                // give 2 - 11 + 1 + 12 = 4 (Nov, Dec, Jan, Feb).
                switch (sTimeRange)
                {
                    case "0":
                        lTimeColumn = DateDiff("d", dtRangeStart, dtDate) + 1;
                        break;
                    case "1":
                        // Every year is taken as 52 weeks. mlWeek turns a late-December date that
                        // reports week 1 into 53. Example: start in week 50 and date in week 2 of
                        // the next year give 2 - 50 + 1 + 52 = 5.
                        lTimeColumn = mlWeek(dtDate) - mlWeek(dtRangeStart) + 1 + 52 * (Year(dtDate) - Year(dtRangeStart));
                        break;
                    case "2":
                        lTimeColumn = Month(dtDate) - Month(dtRangeStart) + 1 + 12 * (Year(dtDate) - Year(dtRangeStart));
                        break;
                    case "3":
                        // (month + 2) / 3, truncated, maps a month to its quarter. For example,
                        // May gives 7 / 3 = 2.33, truncated to 2.
                        lTimeColumn = (Convert.ToInt32(Fix((Month(dtDate) + 2) / 3.0d)) - Convert.ToInt32(Fix((Month(dtRangeStart) + 2) / 3.0d))) + 1 + 4 * (Year(dtDate) - Year(dtRangeStart));
                        break;
                    case "4":
                        lTimeColumn = (Year(dtDate) - Year(dtRangeStart)) + 1;
                        break;
                }
                // One entry is made per order row, so a contract with several orders in a period
                // appears several times in the detail layout.
                Contract Contract = new Contract();
                Contract.ContractID = oSourceRs.get_Fields("ContractID").lValue;
                Contract.ContractNumber = oSourceRs.get_Fields("ContractNumber").sValue;
                Contract.ContractTypeName = oSourceRs.get_Fields("ContractTypeName").sValue;
                Contract.CustomerID = oSourceRs.get_Fields("CustomerID").lValue;
                Contract.CustomerNumber = oSourceRs.get_Fields("CustomerNumber").sValue;
                Contract.Matchcode = oSourceRs.get_Fields("Matchcode").sValue;
                Contract.OrderSumGross = cValue;
                // Entries outside the bucket range are dropped. With default dates msGetClause
                // adds no date filter, so this check alone keeps orders from other years out of
                // the report.
                if (lTimeColumn >= 0 && lTimeColumn <= olTimerange)
                    Timeranges[lTimeColumn].Add(Contract, "", -1, -1);
                Contract = null;
                oSourceRs.MoveNext();
            }
            oSourceRs.Close();
            oSourceRs = null;
            lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            // Rows are periods. Example: with a page size of 20, page 3 covers periods 41..60, and
            // dtDate starts 40 periods after the range start so that labels line up with bucket
            // indexes. In the detail layout a page can hold more records than the page size,
            // because each period expands into its contracts.
            if (lPage == 1)
            {
                lFirstRow = 1;
                lLastRow = lPageSize;
                dtDate = dtRangeStart;
            }
            else if (lPage == -1)
            {
                lFirstRow = 1;
                lLastRow = olTimerange;
                dtDate = dtRangeStart;
            }
            else
            {
                lFirstRow = ((lPage - 1) * lPageSize) + 1;
                lLastRow = (lPage * lPageSize);
                switch (sTimeRange)
                {
                    case "0":
                        dtDate = DateAdd("d", lFirstRow - 1, dtRangeStart);
                        break;
                    case "1":
                        dtDate = DateAdd("ww", lFirstRow - 1, dtRangeStart);
                        break;
                    case "2":
                        dtDate = DateAdd("m", lFirstRow - 1, dtRangeStart);
                        break;
                    case "3":
                        dtDate = DateAdd("q", lFirstRow - 1, dtRangeStart);
                        break;
                    case "4":
                        dtDate = DateAdd("yyyy", lFirstRow - 1, dtRangeStart);
                        break;
                }
            }
            // The last page and the lPage -1 case are clipped to the bucket count. A count of 0
            // leaves the row loop empty.
            if (lLastRow > olTimerange)
                lLastRow = olTimerange;

            // The field set follows chkShowDetails so that it matches the header columns.
            oReturn = new Recordset();
            //  Resultatsrecordset aufbauen
            if (XmlFunctions.gsGetXMLText(sParams, "chkShowDetails", "").bIsNullOrEmpty())
            {
                oReturn.AddField(new Field(oReturn, -1, "TimeRange", 30, DataTypeFunctions.wfEnumDataTypes.wfString));
                oReturn.AddField(new Field(oReturn, -1, "Value", 8, DataTypeFunctions.wfEnumDataTypes.wfCurrency));
            }
            else
            {
                // The contract and customer IDs go into the Entity fields, and the visible numbers
                // and Matchcode go into separate fields.
                oReturn.AddField(new Field(oReturn, -1, "rptGroupTimeRange", 30, DataTypeFunctions.wfEnumDataTypes.wfString));
                oReturn.AddField(new Field(oReturn, -1, "EntityContracts", 4, DataTypeFunctions.wfEnumDataTypes.wfDataTypeLong));
                oReturn.AddField(new Field(oReturn, -1, "ContractNumber", 30, DataTypeFunctions.wfEnumDataTypes.wfString));
                oReturn.AddField(new Field(oReturn, -1, "EntityCustomers", 4, DataTypeFunctions.wfEnumDataTypes.wfDataTypeLong));
                oReturn.AddField(new Field(oReturn, -1, "CustomerNumber", 30, DataTypeFunctions.wfEnumDataTypes.wfString));
                oReturn.AddField(new Field(oReturn, -1, "Matchcode", 50, DataTypeFunctions.wfEnumDataTypes.wfString));
                oReturn.AddField(new Field(oReturn, -1, "Value", 8, DataTypeFunctions.wfEnumDataTypes.wfCurrency));
            }
            // dtDate always holds the start of period lRowLoop. It is moved forward one unit at
            // the bottom of the loop, so labels and bucket indexes advance together.
            for (lRowLoop = lFirstRow; lRowLoop <= lLastRow; lRowLoop++)
            {
                if (XmlFunctions.gsGetXMLText(sParams, "chkShowDetails", "").bIsNullOrEmpty())
                {
                    // The sum is reset for each period, and a row is added even when the bucket is
                    // empty, so every period in the range shows up, with 0 when it has no
                    // turnover.
                    sum = 0;
                    if (Timeranges[lRowLoop].Count() != 0)
                    {
                        foreach (Contract Contract in Timeranges[lRowLoop])
                            sum += Contract.OrderSumGross;
                    }
                    oReturn.AddNew();
                    switch (sTimeRange)
                    {
                        case "0":
                            // Labels per mode are: the day as dd.MM.yyyy; the week number with a
                            // translated ".Woche" suffix and the year; the month name and year;
                            // the quarter with ".Quartal" and the year; or the bare year.
                            oReturn.get_Fields("TimeRange").Value = StringFunctions.Format(dtDate, "dd.MM.yyyy");
                            break;
                        case "1":
                            oReturn.get_Fields("TimeRange").Value = Convert.ToString(DatePart("ww", dtDate)) + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, ".Woche") + " " + Convert.ToString(Year(dtDate));
                            break;
                        case "2":
                            oReturn.get_Fields("TimeRange").Value = StringFunctions.Format(dtDate, "MMMM yyyy");
                            break;
                        case "3":
                            oReturn.get_Fields("TimeRange").Value = Convert.ToString(DatePart("q", dtDate)) + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, ".Quartal") + " " + Convert.ToString(Year(dtDate));
                            break;
                        case "4":
                            oReturn.get_Fields("TimeRange").Value = DataTypeFunctions.Year(dtDate);
                            break;
                    }
                    oReturn.get_Fields("Value").Value = sum;
                }
                else
                {
                    // In the detail layout every entry in the bucket becomes its own record, each
                    // carrying the period label, so the caller can group by rptGroupTimeRange.
                    if (Timeranges[lRowLoop].Count() != 0)
                    {
                        foreach (Contract Contract in Timeranges[lRowLoop])
                        {
                            oReturn.AddNew();
                            switch (sTimeRange)
                            {
                                case "0":
                                    oReturn.get_Fields("rptGroupTimeRange").Value = StringFunctions.Format(dtDate, "dd.MM.yyyy");
                                    break;
                                case "1":
                                    oReturn.get_Fields("rptGroupTimeRange").Value = Convert.ToString(DatePart("ww", dtDate)) + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, ".Woche") + " " + Convert.ToString(Year(dtDate));
                                    break;
                                case "2":
                                    oReturn.get_Fields("rptGroupTimeRange").Value = StringFunctions.Format(dtDate, "MMMM yyyy");
                                    break;
                                case "3":
                                    oReturn.get_Fields("rptGroupTimeRange").Value = Convert.ToString(DatePart("q", dtDate)) + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, ".Quartal") + " " + Convert.ToString(Year(dtDate));
                                    break;
                                case "4":
                                    oReturn.get_Fields("rptGroupTimeRange").Value = DataTypeFunctions.Year(dtDate);
                                    break;
                            }
                            oReturn.get_Fields("EntityContracts").Value = Contract.ContractID;
                            oReturn.get_Fields("ContractNumber").Value = Contract.ContractNumber;
                            oReturn.get_Fields("EntityCustomers").Value = Contract.CustomerID;
                            oReturn.get_Fields("CustomerNumber").Value = Contract.CustomerNumber;
                            oReturn.get_Fields("Matchcode").Value = Contract.Matchcode;
                            oReturn.get_Fields("Value").Value = Contract.OrderSumGross;
                        }
                    }
                    else
                    {
                        // An empty period still gets one record, holding only the label and a
                        // value of 0, so the period group is not missing from the output.
                        oReturn.AddNew();
                        switch (sTimeRange)
                        {
                            case "0":
                                oReturn.get_Fields("rptGroupTimeRange").Value = StringFunctions.Format(dtDate, "dd.MM.yyyy");
                                break;
                            case "1":
                                oReturn.get_Fields("rptGroupTimeRange").Value = Convert.ToString(DatePart("ww", dtDate)) + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, ".Woche") + " " + Convert.ToString(Year(dtDate));
                                break;
                            case "2":
                                oReturn.get_Fields("rptGroupTimeRange").Value = StringFunctions.Format(dtDate, "MMMM yyyy");
                                break;
                            case "3":
                                oReturn.get_Fields("rptGroupTimeRange").Value = Convert.ToString(DatePart("q", dtDate)) + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, ".Quartal") + " " + Convert.ToString(Year(dtDate));
                                break;
                            case "4":
                                oReturn.get_Fields("rptGroupTimeRange").Value = DataTypeFunctions.Year(dtDate);
                                break;
                        }
                        oReturn.get_Fields("Value").Value = 0;
                    }
                }
                // Moves dtDate forward by exactly one unit of the selected mode. The same unit
                // codes are used in the page-start DateAdd above.
                switch (sTimeRange)
                {
                    case "0":
                        dtDate = DateAdd("d", 1, dtDate);
                        break;
                    case "1":
                        dtDate = DateAdd("ww", 1, dtDate);
                        break;
                    case "2":
                        dtDate = DateAdd("m", 1, dtDate);
                        break;
                    case "3":
                        dtDate = DateAdd("q", 1, dtDate);
                        break;
                    case "4":
                        dtDate = DateAdd("yyyy", 1, dtDate);
                        break;
                }
            }


            // The cursor is moved back to the first record so that the caller reads the page from
            // its start.
            oReturn.MoveFirst();

            return oReturn;
        }

        /// <summary>
        /// This report has no page footer.
        /// </summary>
        public clsRptFooter goGetRptFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        /// <summary>
        /// This report has no group footer. The method is implemented explicitly on the interface.
        /// </summary>
        wfIRptInterface.clsRptFooter wfIRptInterface.IRptInterface.goGetRptGroupFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        /// <summary>
        /// Returns the ceiling of periods divided by page size, using integer arithmetic. Example:
        /// 365 days with a page size of 50 give 364 / 50 + 1 = 8 pages. A reversed range or an
        /// unknown mode gives 0 pages.
        /// </summary>
        public int glGetRptPageCount(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            int lTimeRange = mlGetTimeRange(oClientInfo, sParams);

            if (lTimeRange > 0)
                return (lTimeRange - 1) / lPageSize + 1;
            else
                return 0;
        }


        /// <summary>
        /// Week of the year; late December dates reported as week 1 count as week 53, as in
        /// mlGetTimeRange.
        /// </summary>
        private static int mlWeek(DateTime dtDate)
        {
            // Example: a 30 December that DatePart reports as week 1 lies, four days later, in a
            // new year, so it is numbered 1 + 52 = 53.
            return DatePart("ww", dtDate) + ((DatePart("ww", dtDate) == 1 && Year(DateAdd("d", 4, dtDate)) != Year(dtDate)) ? 52 : 0);
        }

        /// <summary>
        /// Counts the periods between the start and end dates in the selected unit, including both
        /// ends. It uses the same defaults and unit codes as grsGetRptBody, whose bucket array size
        /// and page clipping depend on this value.
        /// </summary>
        private int mlGetTimeRange(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            string sDateFrom;
            string sDateTo;
            string sTimeRange;
            System.DateTime dtRangeFrom, dtRangeTo;
            int iWeekFrom;
            int iWeekTo;
            int iYearFrom;
            int iYearTo;
            int lValue = 0;

            // Von - Bis Datum
            sDateFrom = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", "");
            if (IsDate(sDateFrom))
                dtRangeFrom = gdtCDate(sDateFrom);
            else
                dtRangeFrom = DateSerial(Year(oClientInfo.oClientProperties.dtBookingDate), 1, 1); // Anfang Geschäftsjahr

            sDateTo = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtDateTo", "");
            if (IsDate(sDateTo))
                dtRangeTo = gdtCDate(sDateTo);
            else
                dtRangeTo = DateSerial(Year(oClientInfo.oClientProperties.dtBookingDate), 12, 31); // Ende Geschäftsjahr

            sTimeRange = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboTimerange", "");

            switch (sTimeRange)
            {
                case "0":
                    // Tag
                    lValue = DateDiff("d", dtRangeFrom, dtRangeTo) + 1;
                    break;
                case "1":
                    // Woche
                    iWeekFrom = DatePart("ww", dtRangeFrom);
                    iWeekTo = DatePart("ww", dtRangeTo);
                    iYearFrom = Year(dtRangeFrom);
                    iYearTo = Year(dtRangeTo);

                    // Example: for a range from 1 January to a 31 December that reports week 1,
                    // the end becomes week 53, so 53 - 1 + 1 = 53 weeks are counted. Without this
                    // step the count would be 1.
                    if (iWeekTo == 1)
                    {
                        // Wenn die Kalenderwoche 1 zurückgibt kann noch mehr paar Tage zu dieser Woche gehören, nämlich sie kann
                        // bis zu 6 Tage zuvor beginnen also in Kw 52 oder KW 53
                        if (Year(DateAdd("d", 4, dtRangeTo)) != Year(dtRangeTo))
                            iWeekTo = iWeekTo + 52;
                    }

                    // Years are counted as 52 weeks here too, to match the bucketing formula in
                    // grsGetRptBody.
                    lValue = iWeekTo - iWeekFrom + 1 + 52 * (iYearTo - iYearFrom);
                    break;
                case "2":
                    // Monat
                    iWeekFrom = Month(dtRangeFrom);
                    iWeekTo = Month(dtRangeTo);
                    iYearFrom = Year(dtRangeFrom);
                    iYearTo = Year(dtRangeTo);
                    // The iWeek variables are reused to hold months. Example: January to December
                    // of the same year gives 12 - 1 + 1 = 12.
                    lValue = iWeekTo - iWeekFrom + 1 + 12 * (iYearTo - iYearFrom);
                    break;
                case "3":
                    // Quartal
                    iWeekFrom = DatePart("q", dtRangeFrom);
                    iWeekTo = DatePart("q", dtRangeTo);
                    iYearFrom = Year(dtRangeFrom);
                    iYearTo = Year(dtRangeTo);
                    // Example: a range from quarter 3 to quarter 1 of the next year gives 1 - 3 +
                    // 1 + 4 = 3.
                    lValue = iWeekTo - iWeekFrom + 1 + 4 * (iYearTo - iYearFrom);
                    break;
                case "4":
                    // Jahr
                    iYearFrom = Year(dtRangeFrom);
                    iYearTo = Year(dtRangeTo);
                    lValue = iYearTo - iYearFrom + 1;
                    break;
            }
            // A reversed range yields 0 whatever the mode, so the page count is 0 and the body
            // produces no rows.
            if (dtRangeTo < dtRangeFrom)
                lValue = 0;

            return lValue;
        }

        /// <summary>
        /// Builds the SQL filter by ANDing conditions that are derived from the parameter controls.
        /// It returns an empty string when no filter applies.
        /// </summary>
        private string msGetClause(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            string sReturn = "";
            string sControlMapping;
            string sValue;
            string sDateFrom;
            string sDateTo;

            // Kontrolle 2 Kunden
            sControlMapping = "txtCustomerFromExt:tdSalesOrders.CustomerNumber>='$1';"
                            + "txtCustomerToExt:tdSalesOrders.CustomerNumber<='$1'";
            // Each mapping entry names a parameter control and a comparison that holds a $1
            // placeholder. gsBuildClauseFromXML resolves these against sParams, and the customer
            // number range is bound on both ends.
            sReturn = DataTools.gsClauseAnd(sReturn, dorrador.Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sControlMapping, sParams));

            // Kontrolle 2 Verträge
            sControlMapping = "txtContractFromExt:tdSalesOrderContracts.ContractNumber>='$1';"
                            + "txtContractToExt:tdSalesOrderContracts.ContractNumber<='$1'";
            // The contract number range is handled the same way as the customer range.
            sReturn = DataTools.gsClauseAnd(sReturn, dorrador.Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sControlMapping, sParams));

            // Kontrolle 2 Datum
            sDateFrom = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", "");
            sDateTo = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtDateTo", "");
            // The SQL filters on creation date only when a valid date was entered. Default ranges
            // are enforced afterwards by the bucket bounds check in grsGetRptBody.
            if (IsDate(sDateFrom))
                sReturn = DataTools.gsClauseAnd(sReturn, "tdSalesOrderContractBatches.CreationDate >=" + DataTools.gsDate2Sql(sDateFrom));
            if (IsDate(sDateTo))
                sReturn = DataTools.gsClauseAnd(sReturn, "tdSalesOrderContractBatches.CreationDate <=" + DataTools.gsDate2Sql(sDateTo));

            // Vertragsart
            sValue = XmlFunctions.gsGetXMLText(sParams, "cboContractTypeName", "");
            // The contract type is compared for equality and passed through gs2Sql.
            if (sValue.bIsNotNullOrEmpty())
                sReturn = DataTools.gsClauseAnd(sReturn, "tdSalesOrderContracts.ContractTypeName = " + sValue.gs2Sql());

            // Division nach Standardvorlage filtern
            if (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
                sReturn = DataTools.gsClauseAnd(sReturn, "tdSalesOrders.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);

            // An empty result makes grsGetRptBody skip the AND.
            return sReturn;
        }


    }

}
