/*
 * Builds a contract stock report. It reads active contracts whose order types count for revenue
 * statistics, annualises each order's net amount and revenue, converts them into the chosen
 * currency and spreads them over day, week, month, quarter or year slots between a from date and a
 * to date. mlGetTimeRange fixes the number of slots from the parameters, and both
 * glGetRptPageCount and grsGetRptBody call it, so the page count and the slot array agree.
 * grsGetRptBody fills one Collection of Contract objects per slot, then turns the slots of the
 * requested page into a Recordset, either as one total row per period or as one row per contract.
 * goGetRptHeader, gsGetRptCaption and grsGetRptBody all read chkShowDetails, and msGetClause turns
 * the customer, contract, date, contract type and division parameters into SQL conditions.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.SalesContracts
{
    /// <summary>
    /// Implements the reporting interface without any fields, so every call works only from
    /// oClientInfo and the XML in sParams, and calls do not depend on each other's order.
    /// </summary>
    public class Stocks : dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
    {
        /// <summary>
        /// The caption has three translated parts: the title, whose longer variant is used when
        /// chkShowDetails has any text; the selected contract type or the phrase for all types; and
        /// the target currency in parentheses, with rate information when some exists.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            // Built up step by step, so each part is appended to the text of the part before it.
            string sCaption;


            // caption
            if (XmlFunctions.gsGetXMLText(sParams, "chkShowDetails").bIsNullOrEmpty()) sCaption = Dictionary.gsTranslate(oClientInfo, "Vertragsbestandsliste");

            else sCaption = Dictionary.gsTranslate(oClientInfo, "Vertragsbestandsliste mit Verträgen");

            // contract type
            string sManagementArea = XmlFunctions.gsGetXMLText(sParams, "cboContractTypeName");
            // A non-empty cboContractTypeName is shown verbatim after the translated phrase. The
            // same value filters the query in msGetClause, so the caption names the filter
            // actually applied.
            if (sManagementArea.bIsNotNullOrEmpty()) sCaption = sCaption + " " + Dictionary.gsTranslate(oClientInfo, "für den Vertragskreis:") + " " + sManagementArea;

            else sCaption = sCaption + " " + Dictionary.gsTranslate(oClientInfo, "für alle Vertragskreise");

            // currency information
            string sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
            // Rate information is looked up for the client's current period, not for the report
            // dates, and for the currency shown in the caption.
            string sRateInfo = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency);

            // The currency code is appended untranslated. For example, with EUR and no rate
            // information the tail reads "(in EUR )" once the closing part is added.
            sCaption = sCaption + " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;

            // An empty rate text adds nothing, so no dangling separator or label appears.
            if (sRateInfo.bIsNotNullOrEmpty()) sCaption = sCaption + " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sRateInfo;

            // The closing parenthesis is preceded by a space in both cases.
            sCaption += " )";

            // return caption
            return sCaption;
        }
        /// <summary>
        /// Answers only the group title request, passing back RptGroupValue from sParams unchanged.
        /// Every other info string request gets an empty string.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                return XmlFunctions.gsGetXMLText(sParams, "RptGroupValue");
            }
            return "";
        }
        /// <summary>
        /// Columns follow the layout that grsGetRptBody produces for the same chkShowDetails value.
        /// Summary mode has four columns and detail mode six. The period label, contract ID and
        /// customer ID fields of the detail recordset get no column here.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oItem = new clsRptHeader();

            // Starts as the enum's zero value and is passed as the style of both margin columns.
            // It becomes wfStyleHide when the user lacks the SalesRevenue task permission. Only
            // the header changes; the recordset from grsGetRptBody still carries Revenue and
            // RevenuePercent.
            wfIRptInterface.PublicEnums.wfEnumStyles nCreateBackup = 0;

            // The permission check runs before the columns are built, because both layouts use the
            // resulting style.
            if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue"))
            {
                nCreateBackup = wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHide;
            }

            // An empty chkShowDetails selects the summary layout, matching the test in
            // grsGetRptBody.
            if (XmlFunctions.gsGetXMLText(sParams, "chkShowDetails").bIsNullOrEmpty())
            {
                // Summary widths are percentage strings. The period label and turnover take most
                // of the width.
                oItem.gAddItem("40%", "Zeitraum");
                oItem.gAddItem("40%", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                // Both margin columns get the permission-dependent style through the fifth
                // argument.
                oItem.gAddItem("5%", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", (int)nCreateBackup);
                oItem.gAddItem("5%", "Roherlös %", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", (int)nCreateBackup);
            }
            else
            {
                // Detail widths are plain numbers, and Kurzbezeichnung is given "*" instead of a
                // number.
                oItem.gAddItem("50", "VertragsNr");
                oItem.gAddItem("50", "KundenNr");
                oItem.gAddItem("*", "Kurzbezeichnung");
                oItem.gAddItem("80", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                oItem.gAddItem("80", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", (int)nCreateBackup);
                oItem.gAddItem("80", "Roherlös %", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", (int)nCreateBackup);
            }

            // Descriptions are German keys and are translated for the client here, after all
            // columns are added.
            oItem.gbTranslateDescriptions(oClientInfo, "", "*");

            return oItem;
        }
        /// <summary>
        /// Builds one page of report rows. Data moves through three stages. First, each SQL row is
        /// annualised and converted. Second, it is spread over the slots in Daten according to
        /// cboTimerange. Third, the slots of the page become rows of rsList. lPage 1 is the first
        /// page and -1 returns every slot. Any other n returns slots (n-1)*pageSize+1 to
        /// n*pageSize, capped at the slot count.
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rsSQL;
            string sSQL = "";
            int lPageSize, lTotal;
            string sTimeRange;
            DateTime dtPeriodFrom, dtPeriodTo;
            // Hold the current contract row's annual amount and revenue, first in the order
            // currency and then in the report currency.
            decimal cOrderSumGross, cRevenue;
            // Per-day shares of the annual amounts (annual divided by 365), used for every partial
            // segment in all time ranges.
            decimal cDeltaValue = 0;
            decimal cDeltaRevenue = 0;
            decimal cDeltaValuePercent;
            // Number of days in a partial segment, counting both its first and last day.
            int iEmpty = 0;
            int lDayFrom, lDayTo, lYearFrom, lYearTo;
            int iPage, iMaxPage;
            Recordset rsList;
            decimal cValue, cRevenueSum, cRevenuePercent;
            // Reused. While a contract is distributed it is the start date of the current segment;
            // afterwards it is the period start used for the row labels.
            DateTime dtDay = DataTypeFunctions.dtNull;
            DateTime dtEnd;
            int I;
            string sCurrency;
            double cRate;
            int iPositionType;
            // Declared outside the row loop, so it keeps its value from one row to the next unless
            // PositionType sets it again.
            decimal cTerm = 0;

            // get params
            sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");

            // A missing or unparsable from date falls back to today.
            string sDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom");
            if (!DataTypeFunctions.IsDate(sDateFrom)) dtPeriodFrom = DateTime.Today;

            else dtPeriodFrom = DataTypeFunctions.gdtCDate(sDateFrom);

            string sDateTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo");
            // A missing to date defaults to five years after the from date. mlGetTimeRange uses
            // the same defaults, so lTotal matches the dates used here.
            if (!DataTypeFunctions.IsDate(sDateTo)) dtPeriodTo = DataTypeFunctions.DateAdd("yyyy", 5, dtPeriodFrom);

            else dtPeriodTo = DataTypeFunctions.gdtCDate(sDateTo);

            // Time range codes are "0" day, "1" week, "2" month, "3" quarter and "4" year. Any
            // other code makes mlGetTimeRange return 0, so nothing is distributed and no rows are
            // written.
            sTimeRange = XmlFunctions.gsGetXMLText(sParams, "cboTimerange");

            // determine range to report for
            lTotal = mlGetTimeRange(oClientInfo, sParams);

            // Slots are numbered from 1, so slot numbers index the array directly. Daten[1] is the
            // period that contains dtPeriodFrom and Daten[lTotal] the last period.
            Collection[] Daten = new Collection[(lTotal + 1)];
            for (I = 0; I <= lTotal; I++) Daten[I] = new Collection();

            // create rsSQL
            sSQL = "SELECT tdSalesOrderContracts.ContractTypeName, tdSalesOrderContracts.ContractID, tdSalesOrderContracts.ContractNumber, tdSalesOrderContracts.CustomerID, tdCustomers.CustomerNumber, tdAddresses.Matchcode, tdSalesOrderContracts.StartDate, tdSalesOrderContracts.EndDate, tdSalesOrders.CurrRate, tdSalesOrders.CurrUnit, tdSalesOrders.BookingDate, tdSalesOrders.OrderSumGross, tdSalesOrders.TaxSum, tdSalesOrderContractTerms.IntervallValue, tdSalesOrderContractTerms.IntervallType, tdSalesOrderContracts.PositionType,  (SELECT SUM(InternalRevenue) FROM tdSalesOrderPos WHERE tdSalesOrderPos.OrderID=tdSalesOrders.OrderID) AS Revenue,(SELECT CASE SUM(InternalTurnover) WHEN 0 THEN NULL ELSE (SUM(InternalRevenue)*100) / (SUM(InternalTurnover)) END FROM tdSalesOrderPos WHERE tdSalesOrderPos.OrderID=tdSalesOrders.OrderID) As RevenuePercent FROM (((((tdSalesOrderContracts INNER JOIN tdCustomers ON tdSalesOrderContracts.CustomerID = tdCustomers.CustomerID) INNER JOIN tdSalesOrders ON tdSalesOrderContracts.OrderID = tdSalesOrders.OrderID) INNER JOIN tdAddresses ON tdCustomers.AddressID = tdAddresses.AddressID) INNER JOIN tdSalesOrderContractOrders ON tdSalesOrderContracts.ContractID = tdSalesOrderContractOrders.ContractID) INNER JOIN tdSalesOrderTypes ON tdSalesOrderContractOrders.OrderType = tdSalesOrderTypes.OrderType) INNER JOIN tdSalesOrderContractTerms ON tdSalesOrderContractOrders.ContractTermID = tdSalesOrderContractTerms.TermID WHERE (((tdSalesOrderTypes.RevenueStat)=1) AND ((tdSalesOrderContracts.Active)=-1)) ";

            // The base query returns one row per active contract order whose order type has
            // RevenueStat 1. Each row carries customer and contract data, the order's currency,
            // booking date and totals, the term's interval value and the PositionType, and the sum
            // of InternalRevenue over the order's positions. User filters from msGetClause are
            // appended with AND.
            string sAdd = msGetClause(oClientInfo, sParams);

            if (sAdd.bIsNotNullOrEmpty()) sSQL = sSQL + " AND " + sAdd;

            // All matching rows are fetched at once. Paging happens only after distribution,
            // because one contract can feed slots on any page.
            rsSQL = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);


            // Each row is handled on its own; its amounts are spread over all slots it covers
            // before the next row is read.
            while (!rsSQL.EOF)
            {
                //Choose PositionType
                iPositionType = rsSQL.get_Fields("PositionType").lValue;
                int iIntervallType = rsSQL.get_Fields("IntervallType").lValue;

                // determine value for each day/week/month etc
                switch (iPositionType)
                {
                    //Day Position
                    case 0:
                        // cTerm is the number of position periods in a year and annualises one
                        // period's amount: 365 days, 52 weeks, 12 months, 4 quarters, 2 half years
                        // or 1 year.
                        cTerm = 365;
                        break;

                    //Week Position
                    case 1:
                        cTerm = 52;
                        break;

                    //Month Position
                    case 2:
                        cTerm = 12;
                        break;

                    //Quarter Position
                    case 3:
                        cTerm = 4;
                        break;

                    //HalfYear Position
                    case 4:
                        cTerm = 2;
                        break;

                    //Year Position
                    case 5:
                        cTerm = 1;
                        break;
                    // Any other PositionType leaves cTerm unchanged.
                    default:
                        break;
                }

                // Annual net amount equals periods per year times IntervallValue times the order
                // total without tax. For example, a monthly position (cTerm 12) with
                // IntervallValue 1, OrderSumGross 119 and TaxSum 19 gives 12 * 1 * 100 = 1200.
                cOrderSumGross = System.Convert.ToDecimal(
                    (cTerm * (Convert.ToDecimal(rsSQL.get_Fields("IntervallValue").cValue)) * (rsSQL.get_Item("OrderSumGross").cValue - rsSQL.get_Item("TaxSum").cValue)));

                // Revenue is annualised with the same factors, so the ratio of revenue to net
                // amount of the order is kept.
                cRevenue = System.Convert.ToDecimal((cTerm * (Convert.ToDecimal(rsSQL.get_Fields("IntervallValue").cValue)) * (rsSQL.get_Item("Revenue").cValue)));


                // A null CurrRate is passed to the conversion as 0.
                if (DataTypeFunctions.IsDBNull(rsSQL.get_Fields("CurrRate").Value)) cRate = 0;

                else cRate = rsSQL.get_Fields("CurrRate").dValue;


                // Both annual amounts are converted from the order currency at its booking date
                // into the report currency, so every slot holds values in one currency.
                cOrderSumGross = Currencies.gcCurrConvert(oClientInfo, cOrderSumGross, rsSQL.get_Fields("BookingDate").dtValue, rsSQL.get_Fields("CurrUnit").sValue, cRate, sCurrency, 0, true);
                cRevenue = Currencies.gcCurrConvert(oClientInfo, cRevenue, rsSQL.get_Fields("BookingDate").dtValue, rsSQL.get_Fields("CurrUnit").sValue, cRate, sCurrency, 0, true);

                // distribute value to appropriate day/week/month etc
                dtDay = rsSQL.get_Fields("StartDate").dtValue;

                // Every branch walks from the contract start, moved forward to dtPeriodFrom if
                // earlier, up to dtPeriodTo or the contract end, and writes one Contract per slot
                // it touches. In every branch, rows whose annual amount is 0 or less are skipped.
                switch (sTimeRange)
                {
                    // daily
                    case "0":
                        if (cOrderSumGross > 0)
                        {
                            // The daily share is one 365th of the annual amount. For example, 1200
                            // gives about 3.2877 per day, and the same for every day of a leap
                            // year.
                            cDeltaValue = decimal.Divide(cOrderSumGross, 365);
                            cDeltaRevenue = decimal.Divide(cRevenue, 365);
                            // The percentage is the annual revenue as a share of the annual
                            // amount, the same for every day of this contract. It is 0 when the
                            // daily amount is 0.
                            cDeltaValuePercent = cDeltaValue != 0 ? decimal.Divide(decimal.Multiply(cDeltaRevenue, 100), cDeltaValue) : 0;

                            // Contracts that started before the report period are counted from its
                            // first day.
                            if (dtDay < dtPeriodFrom) dtDay = dtPeriodFrom;

                            lDayFrom = mlDayOfYear(dtDay);
                            lDayTo = mlDayOfYear(dtPeriodFrom);
                            lYearFrom = DataTypeFunctions.Year(dtPeriodFrom);
                            lYearTo = DataTypeFunctions.Year(dtDay);


                            // Slot index of the first day is counted in days from dtPeriodFrom,
                            // 1-based, so leap years are counted with their real length.
                            lDayFrom = (DataTypeFunctions.DateDiff("d", dtPeriodFrom, dtDay)) + 1;


                            // One pass per day. The loop ends at dtPeriodTo or after the day that
                            // equals EndDate. For example, with a period from 1 March, a contract
                            // running 5 to 7 March fills slots 5, 6 and 7.
                            while (dtDay <= dtPeriodTo)
                            {
                                Contract oContract = new Contract();

                                oContract.ContractID = rsSQL.get_Fields("ContractID").lValue;
                                oContract.ContractNumber = rsSQL.get_Fields("ContractNumber").sValue;
                                oContract.ContractTypeName = rsSQL.get_Fields("ContractTypeName").sValue;
                                oContract.CustomerID = rsSQL.get_Fields("CustomerID").lValue;
                                oContract.CustomerNumber = rsSQL.get_Fields("CustomerNumber").sValue;
                                oContract.Matchcode = rsSQL.get_Fields("Matchcode").sValue;
                                oContract.OrderSumGross = cDeltaValue;
                                oContract.Revenue = cDeltaRevenue;
                                oContract.RevenuePercent = cDeltaValuePercent;
                                // lDayFrom grows by one on every pass, so a contract never lands
                                // twice in the same slot.
                                Daten[lDayFrom].Add(oContract, "");

                                lDayFrom = lDayFrom + 1;
                                oContract = null;

                                // If EndDate is not a date, the contract is treated as open-ended
                                // and runs until dtPeriodTo.
                                if (DataTypeFunctions.gbDate(rsSQL.get_Fields("EndDate").Value))
                                    if (DataTypeFunctions.DateAdd("d", 1, dtDay) >
                                        DataTypeFunctions.gdtCDate(rsSQL.get_Fields("EndDate").Value))
                                        break;

                                dtDay = DataTypeFunctions.DateAdd("d", 1, dtDay);
                            }
                        }
                        break;

                    //WEEKLY
                    case "1":
                        if (cOrderSumGross > 0)
                        {
                            // A full week gets one 52nd of the annual amount, while partial weeks
                            // get the 365th daily share per day. For example, an annual 5200 gives
                            // 100 for a full week and about 42.74 for a three-day week.
                            decimal OrderSumGrossWeek = decimal.Divide(cOrderSumGross, 52);
                            decimal RevenueWeek = decimal.Divide(cRevenue, 52);

                            cDeltaValue = decimal.Divide(cOrderSumGross, 365);
                            cDeltaRevenue = decimal.Divide(cRevenue, 365);

                            // Contracts that started before the report period start at
                            // dtPeriodFrom, even when that date falls mid-week.
                            if (dtDay < dtPeriodFrom) dtDay = dtPeriodFrom;
                            else while (dtDay < dtPeriodFrom) dtDay = DataTypeFunctions.DateAdd("ww", 1, dtDay);

                            // DatePart "ww" week numbers restart each year, so the year difference
                            // is added when the slot is computed.
                            lDayFrom = DataTypeFunctions.DatePart("ww", dtDay);
                            lDayTo = DataTypeFunctions.DatePart("ww", dtPeriodFrom);
                            lYearFrom = DataTypeFunctions.Year(dtPeriodFrom);
                            lYearTo = DataTypeFunctions.Year(dtDay);
                            // Late December days in week 1 count as week 53, as in mlGetTimeRange.
                            if (lDayFrom == 1 && DataTypeFunctions.Year(DataTypeFunctions.DateAdd("d", 4, dtDay)) != lYearTo) lDayFrom += 52;
                            if (lDayTo == 1 && DataTypeFunctions.Year(DataTypeFunctions.DateAdd("d", 4, dtPeriodFrom)) != lYearFrom) lDayTo += 52;


                            // Slot number is the week of dtDay minus the week of dtPeriodFrom,
                            // plus 1, plus 52 per year between them. For example, dtPeriodFrom in
                            // week 10 and dtDay in week 12 of the same year give slot 3.
                            lDayFrom = lDayFrom - lDayTo + 1 + (52 * (lYearTo - lYearFrom));

                            while (dtDay <= dtPeriodTo)
                            {

                                // Last segment: when one more week would go past EndDate, this
                                // slot covers dtDay to EndDate, capped at dtPeriodTo, and is paid
                                // per day.
                                if (DataTypeFunctions.gbDate(rsSQL.get_Fields("EndDate").Value) && DataTypeFunctions.DateAdd("ww", 1, dtDay) > DataTypeFunctions.gdtCDate(rsSQL.get_Fields("EndDate").Value))
                                {
                                    dtEnd = (DateTime)rsSQL.get_Fields("EndDate").Value;
                                    if (dtEnd > dtPeriodTo) dtEnd = dtPeriodTo;
                                    // For example, dtDay Monday and EndDate Wednesday give iEmpty
                                    // 3.
                                    iEmpty = (DataTypeFunctions.DateDiff("d", dtDay, dtEnd)) + 1;

                                    cValue = cDeltaValue * iEmpty;
                                    cRevenueSum = cDeltaRevenue * iEmpty;
                                }
                                else
                                {
                                    // A normal segment ends at the last day of dtDay's week, as
                                    // given by mdtEndOfWeek.
                                    dtEnd = mdtEndOfWeek(dtDay);
                                    // A segment cut off by dtPeriodTo is paid per day for the days
                                    // inside the period.
                                    if (dtEnd > dtPeriodTo)
                                    {
                                        dtEnd = dtPeriodTo;
                                        iEmpty = (DataTypeFunctions.DateDiff("d", dtDay, dtEnd)) + 1;
                                        cValue = cDeltaValue * iEmpty;
                                        cRevenueSum = cDeltaRevenue * iEmpty;
                                    }
                                    else if (dtDay == DataTypeFunctions.DateAdd("d", -6, mdtEndOfWeek(dtDay)))
                                    {
                                        // Only a segment that starts six days before its week end,
                                        // so that it covers all seven days, gets the full 52nd
                                        // share.
                                        cValue = OrderSumGrossWeek;
                                        cRevenueSum = RevenueWeek;
                                    }
                                    else
                                    {
                                        // A segment that starts mid-week, typically the first one
                                        // of a contract, is paid per day up to the week end.
                                        iEmpty = (DataTypeFunctions.DateDiff("d", dtDay, dtEnd)) + 1;
                                        cValue = cDeltaValue * iEmpty;
                                        cRevenueSum = cDeltaRevenue * iEmpty;
                                    }
                                }

                                // The slot percentage comes from this slot's own amounts. It is
                                // set to 0 when the amount is 0, so there is no division by zero.
                                if (cValue != 0)
                                {
                                    cRevenuePercent = decimal.Divide(cRevenueSum, cValue) * 100;
                                }
                                else
                                {
                                    cRevenuePercent = 0;
                                }

                                // do write	
                                Contract oContract = new Contract();
                                oContract.ContractID = rsSQL.get_Fields("ContractID").lValue;
                                oContract.ContractNumber = rsSQL.get_Fields("ContractNumber").sValue;
                                oContract.ContractTypeName = rsSQL.get_Fields("ContractTypeName").sValue;
                                oContract.CustomerID = rsSQL.get_Fields("CustomerID").lValue;
                                oContract.CustomerNumber = rsSQL.get_Fields("CustomerNumber").sValue;
                                oContract.Matchcode = rsSQL.get_Fields("Matchcode").sValue;
                                oContract.OrderSumGross = cValue;
                                oContract.Revenue = cRevenueSum;
                                oContract.RevenuePercent = cRevenuePercent;
                                // Each segment ends at a week end, or the loop stops after it, so
                                // the next pass writes to the following week's slot.
                                Daten[lDayFrom].Add(oContract, "");

                                lDayFrom = lDayFrom + 1;
                                oContract = null;

                                // Uses the same test as the last-segment branch, so the loop ends
                                // right after that final segment.
                                if (DataTypeFunctions.gbDate(rsSQL.get_Fields("EndDate").Value))
                                    if (DataTypeFunctions.DateAdd("ww", 1, dtDay) >
                                        DataTypeFunctions.gdtCDate(rsSQL.get_Fields("EndDate").Value))
                                        break;
                                // The next segment starts the day after this one ends. Whenever
                                // the loop goes on, that day is the first day of a week.
                                dtDay = DataTypeFunctions.DateAdd("d", 1, dtEnd);
                            }
                        }
                        break;

                    // monthly
                    case "2":
                        if (cOrderSumGross > 0)
                        {

                            // A full month gets one 12th of the annual amount, while partial
                            // months get the daily share per day. For example, an annual 1200
                            // gives 100 for a full month and, for a start on 15 January, 17 days
                            // worth about 55.89.
                            decimal OrderSumGrossMonth = decimal.Divide(cOrderSumGross, 12);
                            decimal RevenueMonth = decimal.Divide(cRevenue, 12);

                            // distribute value to appropriate day/week/month etc

                            cDeltaValue = decimal.Divide(cOrderSumGross, 365);
                            cDeltaRevenue = decimal.Divide(cRevenue, 365);


                            // Contracts that started before the report period begin at
                            // dtPeriodFrom, which may be mid-month.
                            if (dtDay < dtPeriodFrom) dtDay = dtPeriodFrom;
                            else while (dtDay < dtPeriodFrom)
                                    dtDay = DataTypeFunctions.DateAdd("m", 1, dtDay);


                            lDayFrom = DataTypeFunctions.Month(dtDay);
                            lDayTo = DataTypeFunctions.Month(dtPeriodFrom);
                            lYearFrom = DataTypeFunctions.Year(dtPeriodFrom);
                            lYearTo = DataTypeFunctions.Year(dtDay);

                            // Slot number is months since dtPeriodFrom's month, plus 1, plus 12
                            // per year. For example, a period from November 2024 and dtDay in
                            // February 2025 give 2 - 11 + 1 + 12 = 4.
                            lDayFrom = lDayFrom - lDayTo + 1 + (12 * (lYearTo - lYearFrom));

                            while (dtDay <= dtPeriodTo)
                            {

                                // When one more month would go past EndDate, this is the final
                                // segment, ending at EndDate or at dtPeriodTo if that comes first.
                                if (DataTypeFunctions.gbDate(rsSQL.get_Fields("EndDate").Value) && DataTypeFunctions.DateAdd("m", 1, dtDay) > DataTypeFunctions.gdtCDate(rsSQL.get_Fields("EndDate").Value))
                                {
                                    dtEnd = (DateTime)rsSQL.get_Fields("EndDate").Value;

                                    if (dtEnd > dtPeriodTo) dtEnd = dtPeriodTo;

                                    // If that end lies exactly one month minus a day after dtDay,
                                    // as with 1 March to 31 March, the final segment is paid as a
                                    // full month instead of per day.
                                    if (dtEnd == DataTypeFunctions.DateAdd("m", 1, dtDay).AddDays(-1))
                                    {
                                        cValue = OrderSumGrossMonth;
                                        cRevenueSum = RevenueMonth;
                                    }
                                    else
                                    {
                                        iEmpty = (DataTypeFunctions.DateDiff("d", dtDay, dtEnd)) + 1;
                                        cValue = cDeltaValue * iEmpty;
                                        cRevenueSum = cDeltaRevenue * iEmpty;
                                    }

                                }
                                else
                                {
                                    // Day 0 of the next month serves as the last day of dtDay's
                                    // month. For example, 15 January gives 31 January.
                                    dtEnd = DataTypeFunctions.DateSerial(DataTypeFunctions.Year(dtDay), DataTypeFunctions.Month(dtDay) + 1, 0);
                                    // A month cut off by dtPeriodTo is paid per day up to the
                                    // period end.
                                    if (dtEnd > dtPeriodTo)
                                    {
                                        dtEnd = dtPeriodTo;
                                        iEmpty = (DataTypeFunctions.DateDiff("d", dtDay, dtEnd)) + 1;
                                        cValue = cDeltaValue * iEmpty;
                                        cRevenueSum = cDeltaRevenue * iEmpty;
                                    }
                                    else if (dtDay == DataTypeFunctions.DateSerial(DataTypeFunctions.Year(dtDay), DataTypeFunctions.Month(dtDay), 1))
                                    {
                                        // A segment that starts on the 1st and runs to the month
                                        // end covers the whole month and gets the 12th share.
                                        cValue = OrderSumGrossMonth;
                                        cRevenueSum = RevenueMonth;
                                    }
                                    else
                                    {
                                        // A month entered after its 1st is paid per remaining day,
                                        // 17 days for a start on 15 January.
                                        iEmpty = (DataTypeFunctions.DateDiff("d", dtDay, dtEnd)) + 1;
                                        cValue = cDeltaValue * iEmpty;
                                        cRevenueSum = cDeltaRevenue * iEmpty;
                                    }
                                }

                                if (cValue != 0)
                                {
                                    cRevenuePercent = decimal.Divide(cRevenueSum, cValue) * 100;
                                }
                                else
                                {
                                    cRevenuePercent = 0;
                                }


                                // do write	
                                Contract oContract = new Contract();
                                oContract.ContractID = rsSQL.get_Fields("ContractID").lValue;
                                oContract.ContractNumber = rsSQL.get_Fields("ContractNumber").sValue;
                                oContract.ContractTypeName = rsSQL.get_Fields("ContractTypeName").sValue;
                                oContract.CustomerID = rsSQL.get_Fields("CustomerID").lValue;
                                oContract.CustomerNumber = rsSQL.get_Fields("CustomerNumber").sValue;
                                oContract.Matchcode = rsSQL.get_Fields("Matchcode").sValue;
                                oContract.OrderSumGross = cValue;
                                oContract.Revenue = cRevenueSum;
                                oContract.RevenuePercent = cRevenuePercent;
                                // Each segment ends at a month end or ends the loop, so the slot
                                // advances one month per pass.
                                Daten[lDayFrom].Add(oContract, "");

                                lDayFrom = lDayFrom + 1;
                                oContract = null;

                                // If EndDate is not a date, the contract continues until
                                // dtPeriodTo ends the loop.
                                if (DataTypeFunctions.gbDate(rsSQL.get_Fields("EndDate").Value))
                                    if (DataTypeFunctions.DateAdd("m", 1, dtDay) >
                                        DataTypeFunctions.gdtCDate(rsSQL.get_Fields("EndDate").Value))
                                        break;
                                // The next segment starts on the 1st of the following month.
                                dtDay = DataTypeFunctions.DateAdd("d", 1, dtEnd);
                            }
                        }
                        break;

                    //quarterly
                    case "3":
                        if (cOrderSumGross > 0)
                        {

                            // A full quarter gets a quarter of the annual amount, so 1200 gives
                            // 300.
                            decimal OrderSumGrossQ = decimal.Divide(cOrderSumGross, 4);
                            decimal RevenueQ = decimal.Divide(cRevenue, 4);

                            // distribute value to appropriate day/week/month etc

                            cDeltaValue = decimal.Divide(cOrderSumGross, 365);
                            cDeltaRevenue = decimal.Divide(cRevenue, 365);


                            // Contracts that started before the report period begin at
                            // dtPeriodFrom.
                            if (dtDay < dtPeriodFrom) dtDay = dtPeriodFrom;
                            else
                                while (dtDay < dtPeriodFrom)
                                    dtDay = DataTypeFunctions.DateAdd("q", 1, dtDay);

                            lDayFrom = DataTypeFunctions.DatePart("q", dtDay);
                            lDayTo = DataTypeFunctions.DatePart("q", dtPeriodFrom);
                            lYearFrom = DataTypeFunctions.Year(dtPeriodFrom);
                            lYearTo = DataTypeFunctions.Year(dtDay);

                            // Slot number is quarters since dtPeriodFrom's quarter, plus 1, plus 4
                            // per year. For example, Q4 2024 to Q2 2025 gives 2 - 4 + 1 + 4 = 3.
                            lDayFrom = lDayFrom - lDayTo + 1 + (4 * (lYearTo - lYearFrom));

                            while (dtDay <= dtPeriodTo)
                            {
                                // Unlike the monthly branch, the final segment is always paid per
                                // day, even when it spans a whole quarter. For example, 1 January
                                // to 31 March 2025 gives 90 days of 1200/365, about 295.89, not
                                // 300.
                                if (DataTypeFunctions.gbDate(rsSQL.get_Fields("EndDate").Value) && DataTypeFunctions.DateAdd("q", 1, dtDay) > DataTypeFunctions.gdtCDate(rsSQL.get_Fields("EndDate").Value))
                                {
                                    dtEnd = (DateTime)rsSQL.get_Fields("EndDate").Value;
                                    if (dtEnd > dtPeriodTo) dtEnd = dtPeriodTo;

                                    iEmpty = (DataTypeFunctions.DateDiff("d", dtDay, dtEnd)) + 1;
                                    cValue = cDeltaValue * iEmpty;
                                    cRevenueSum = cDeltaRevenue * iEmpty;
                                }
                                else
                                {
                                    // The segment normally ends at the last day of dtDay's
                                    // quarter.
                                    dtEnd = this.mdtQuarterLastDay(ref dtDay);
                                    if (dtEnd > dtPeriodTo)
                                    {
                                        dtEnd = dtPeriodTo;
                                        iEmpty = (DataTypeFunctions.DateDiff("d", dtDay, dtEnd)) + 1;
                                        cValue = cDeltaValue * iEmpty;
                                        cRevenueSum = cDeltaRevenue * iEmpty;
                                    }
                                    else if (dtDay == this.mdtQuarterFirstDay(ref dtDay))
                                    {
                                        // A segment that starts on the quarter's first day and
                                        // reaches its last day gets the full quarter share.
                                        cValue = OrderSumGrossQ;
                                        cRevenueSum = RevenueQ;
                                    }
                                    else
                                    {
                                        // A quarter entered mid-way is paid per remaining day up
                                        // to the quarter end.
                                        iEmpty = (DataTypeFunctions.DateDiff("d", dtDay, dtEnd)) + 1;
                                        cValue = cDeltaValue * iEmpty;
                                        cRevenueSum = cDeltaRevenue * iEmpty;
                                    }
                                }

                                if (cValue != 0)
                                {
                                    cRevenuePercent = decimal.Divide(cRevenueSum, cValue) * 100;
                                }
                                else
                                {
                                    cRevenuePercent = 0;
                                }


                                Contract oContract = new Contract();
                                oContract.ContractID = rsSQL.get_Fields("ContractID").lValue;
                                oContract.ContractNumber = rsSQL.get_Fields("ContractNumber").sValue;
                                oContract.ContractTypeName = rsSQL.get_Fields("ContractTypeName").sValue;
                                oContract.CustomerID = rsSQL.get_Fields("CustomerID").lValue;
                                oContract.CustomerNumber = rsSQL.get_Fields("CustomerNumber").sValue;
                                oContract.Matchcode = rsSQL.get_Fields("Matchcode").sValue;
                                oContract.OrderSumGross = cValue;
                                oContract.Revenue = cRevenueSum;
                                oContract.RevenuePercent = cRevenuePercent;
                                Daten[lDayFrom].Add(oContract, "");

                                lDayFrom = lDayFrom + 1;
                                oContract = null;

                                if (DataTypeFunctions.gbDate(rsSQL.get_Fields("EndDate").Value))
                                    if (DataTypeFunctions.DateAdd("q", 1, dtDay) >
                                        DataTypeFunctions.gdtCDate(rsSQL.get_Fields("EndDate").Value))
                                        break;
                                // The next segment starts on the first day of the following
                                // quarter.
                                dtDay = DataTypeFunctions.DateAdd("d", 1, dtEnd);
                            }
                        }
                        break;

                    // yearly
                    case "4":
                        if (cOrderSumGross > 0)
                        {
                            // A full calendar year gets the whole annual amount.
                            decimal OrderSumGrossY = decimal.Divide(cOrderSumGross, 1);
                            decimal RevenueY = decimal.Divide(cRevenue, 1);

                            // distribute value to appropriate day/week/month etc

                            cDeltaValue = decimal.Divide(cOrderSumGross, 365);
                            cDeltaRevenue = decimal.Divide(cRevenue, 365);


                            // Contracts that started before the report period begin at
                            // dtPeriodFrom.
                            if (dtDay < dtPeriodFrom) dtDay = dtPeriodFrom;
                            else while (dtDay < dtPeriodFrom)
                                    dtDay = DataTypeFunctions.DateAdd("yyyy", 1, dtDay);


                            lDayFrom = DataTypeFunctions.Year(dtDay);
                            lDayTo = DataTypeFunctions.Year(dtPeriodFrom);
                            // Slot number is the year difference plus 1. For example, a period
                            // from 2024 and dtDay in 2026 give slot 3.
                            lDayFrom = lDayFrom - lDayTo + 1;

                            while (dtDay <= dtPeriodTo)
                            {
                                // The final segment is paid per day. For example, 1 January to 30
                                // June 2025 is 181 days of 1200/365, about 595.07.
                                if (DataTypeFunctions.gbDate(rsSQL.get_Fields("EndDate").Value) && DataTypeFunctions.DateAdd("yyyy", 1, dtDay) > DataTypeFunctions.gdtCDate(rsSQL.get_Fields("EndDate").Value))
                                {
                                    dtEnd = (DateTime)rsSQL.get_Fields("EndDate").Value;

                                    if (dtEnd > dtPeriodTo) dtEnd = dtPeriodTo;

                                    iEmpty = (DataTypeFunctions.DateDiff("d", dtDay, dtEnd)) + 1;
                                    cValue = cDeltaValue * iEmpty;
                                    cRevenueSum = cDeltaRevenue * iEmpty;
                                }
                                else
                                {
                                    // The segment normally runs to 31 December of dtDay's year.
                                    dtEnd = mdtYearLastDay(ref dtDay);
                                    if (dtEnd > dtPeriodTo)
                                    {
                                        dtEnd = dtPeriodTo;
                                        iEmpty = (DataTypeFunctions.DateDiff("d", dtDay, dtEnd)) + 1;
                                        cValue = cDeltaValue * iEmpty;
                                        cRevenueSum = cDeltaRevenue * iEmpty;
                                    }
                                    else if (dtDay == DataTypeFunctions.DateSerial(DataTypeFunctions.Year(dtDay), 1, 1))
                                    {
                                        // Only a segment that starts on 1 January and reaches 31
                                        // December gets the full annual amount. For example, a
                                        // start on 1 July instead gives 184 days, about 604.93 for
                                        // 1200.
                                        cValue = OrderSumGrossY;
                                        cRevenueSum = RevenueY;
                                    }
                                    else
                                    {
                                        iEmpty = (DataTypeFunctions.DateDiff("d", dtDay, dtEnd)) + 1;
                                        cValue = cDeltaValue * iEmpty;
                                        cRevenueSum = cDeltaRevenue * iEmpty;
                                    }
                                }

                                if (cValue != 0)
                                {
                                    cRevenuePercent = decimal.Divide(cRevenueSum, cValue) * 100;
                                }
                                else
                                {
                                    cRevenuePercent = 0;
                                }


                                // do write	
                                Contract oContract = new Contract();
                                oContract.ContractID = rsSQL.get_Fields("ContractID").lValue;
                                oContract.ContractNumber = rsSQL.get_Fields("ContractNumber").sValue;
                                oContract.ContractTypeName = rsSQL.get_Fields("ContractTypeName").sValue;
                                oContract.CustomerID = rsSQL.get_Fields("CustomerID").lValue;
                                oContract.CustomerNumber = rsSQL.get_Fields("CustomerNumber").sValue;
                                oContract.Matchcode = rsSQL.get_Fields("Matchcode").sValue;
                                oContract.OrderSumGross = cValue;
                                oContract.Revenue = cRevenueSum;
                                oContract.RevenuePercent = cRevenuePercent;
                                Daten[lDayFrom].Add(oContract, "");

                                lDayFrom = lDayFrom + 1;
                                oContract = null;

                                if (DataTypeFunctions.gbDate(rsSQL.get_Fields("EndDate").Value))
                                    if (DataTypeFunctions.DateAdd("yyyy", 1, dtDay) >
                                        DataTypeFunctions.gdtCDate(rsSQL.get_Fields("EndDate").Value))
                                        break;
                                // The next segment starts on 1 January of the following year.
                                dtDay = DataTypeFunctions.DateAdd("d", 1, dtEnd);
                            }
                        }
                        break;
                }
                rsSQL.MoveNext();
            }
            rsSQL.Close();
            rsSQL = null;

            // lPageSize starts as the configured page size and is then turned into the last slot
            // index of the requested page.
            lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            iMaxPage = ((lTotal - 1) / lPageSize) + 1;
            // Page 1 covers slots 1 to the page size, with labels starting at dtPeriodFrom.
            if (lPage == 1)
            {
                iPage = 1;
                dtDay = dtPeriodFrom;
            }
            else if (lPage == -1)
            {
                // lPage -1 puts every slot on a single page.
                iPage = 1;
                lPageSize = lTotal;
                dtDay = dtPeriodFrom;
            }
            else
            {
                // Other pages cover slots (lPage-1)*size+1 to lPage*size. The label date moves
                // forward by the same number of time units. For example, a page size of 20 and
                // page 3 give slots 41 to 60 and, for months, a label date 40 months after
                // dtPeriodFrom.
                iPage = ((lPage - 1) * lPageSize) + 1;
                lPageSize = lPage * lPageSize;

                switch (sTimeRange)
                {
                    case "0":
                        dtDay = DataTypeFunctions.DateAdd("d", iPage - 1, dtPeriodFrom);
                        break;

                    case "1":
                        dtDay = DataTypeFunctions.DateAdd("ww", iPage - 1, dtPeriodFrom);
                        break;

                    case "2":
                        dtDay = DataTypeFunctions.DateAdd("m", iPage - 1, dtPeriodFrom);
                        break;

                    case "3":
                        dtDay = DataTypeFunctions.DateAdd("q", iPage - 1, dtPeriodFrom);
                        break;

                    case "4":
                        dtDay = DataTypeFunctions.DateAdd("yyyy", iPage - 1, dtPeriodFrom);
                        break;

                }

            }
            if (lPageSize > lTotal) lPageSize = lTotal;

            // The field layout depends on chkShowDetails and matches the columns that
            // goGetRptHeader builds.
            rsList = new Recordset();

            // setup rs for report
            if (XmlFunctions.gsGetXMLText(sParams, "chkShowDetails").bIsNullOrEmpty())
            {
                // create fields
                rsList.AddField(new Field(rsList, -1, "TimeRange", 30, DataTypeFunctions.wfEnumDataTypes.wfDataTypeString));
                // The summary layout has one text label per period and three numeric totals.
                rsList.AddField(new Field(rsList, -1, "Value", 8, DataTypeFunctions.wfEnumDataTypes.wfDataTypeNumber));
                rsList.AddField(new Field(rsList, -1, "Revenue", 8, DataTypeFunctions.wfEnumDataTypes.wfDataTypeNumber));
                rsList.AddField(new Field(rsList, -1, "RevenuePercent", 8, DataTypeFunctions.wfEnumDataTypes.wfDataTypeNumber));
            }
            else
            {
                // create fields
                rsList.AddField(new Field(rsList, -1, "rptGroupTimeRange", 30, DataTypeFunctions.wfEnumDataTypes.wfDataTypeString));
                // The detail layout repeats the period label on each row in rptGroupTimeRange and
                // carries contract and customer IDs next to their numbers.
                rsList.AddField(new Field(rsList, -1, "EntityContracts", 4, DataTypeFunctions.wfEnumDataTypes.wfDataTypeLong));
                rsList.AddField(new Field(rsList, -1, "ContractNumber", 30, DataTypeFunctions.wfEnumDataTypes.wfDataTypeString));
                rsList.AddField(new Field(rsList, -1, "EntityCustomers", 4, DataTypeFunctions.wfEnumDataTypes.wfDataTypeLong));
                rsList.AddField(new Field(rsList, -1, "CustomerNumber", 30, DataTypeFunctions.wfEnumDataTypes.wfDataTypeString));
                rsList.AddField(new Field(rsList, -1, "Matchcode", 50, DataTypeFunctions.wfEnumDataTypes.wfDataTypeString));
                rsList.AddField(new Field(rsList, -1, "Value", 8, DataTypeFunctions.wfEnumDataTypes.wfDataTypeNumber));
                rsList.AddField(new Field(rsList, -1, "Revenue", 8, DataTypeFunctions.wfEnumDataTypes.wfDataTypeNumber));
                rsList.AddField(new Field(rsList, -1, "RevenuePercent", 8, DataTypeFunctions.wfEnumDataTypes.wfDataTypeNumber));
            }


            for (I = iPage; I <= lPageSize; I += 1)
            {
                if (XmlFunctions.gsGetXMLText(sParams, "chkShowDetails").bIsNullOrEmpty())
                {
                    // Slot totals, reset for every period.
                    decimal ContractVSumGross = 0;
                    decimal ContractVRevenue = 0;

                    // do write
                    if (Daten[I].Count() != 0)
                    {
                        foreach (Contract oContract in Daten[I])
                        {
                            // All contracts in the slot are summed.
                            ContractVSumGross = ContractVSumGross + oContract.OrderSumGross;

                            ContractVRevenue = ContractVRevenue + oContract.Revenue;
                        }
                    }

                    rsList.AddNew();
                    switch (sTimeRange)
                    {
                        case "0":
                            // The daily label is the date itself, formatted as day.month.year.
                            rsList.get_Fields("TimeRange").Value = StringFunctions.Format(dtDay, "dd.MM.yyyy"); break;

                        case "1":
                            // The week label is the DatePart week number, the translated ".Woche"
                            // text, a space and the year of dtDay.
                            rsList.get_Fields("TimeRange").Value = System.Convert.ToString(DataTypeFunctions.DatePart("ww", dtDay)) + Dictionary.gsTranslate(oClientInfo, ".Woche") + " " + System.Convert.ToString(DataTypeFunctions.Year(dtDay)); break;

                        case "2":
                            rsList.get_Fields("TimeRange").Value = StringFunctions.Format(dtDay, "MMMM yyyy"); break;

                        case "3":
                            rsList.get_Fields("TimeRange").Value = System.Convert.ToString(DataTypeFunctions.DatePart("q", dtDay)) + Dictionary.gsTranslate(oClientInfo, ".Quartal") + " " + System.Convert.ToString(DataTypeFunctions.Year(dtDay)); break;

                        case "4":
                            // The yearly label is the plain year number.
                            rsList.get_Fields("TimeRange").Value = DataTypeFunctions.Year(dtDay); break;
                    }

                    // The total percentage comes from the summed amounts, not from averaging the
                    // contracts' percentages. For example, contracts with 100/30 and 50/5 give
                    // Value 150, Revenue 35 and about 23.33 percent.
                    if (ContractVSumGross != 0)
                    {
                        cRevenuePercent = decimal.Divide(ContractVRevenue, ContractVSumGross) * 100;
                    }
                    else
                    {
                        cRevenuePercent = 0;
                    }
                    rsList.get_Fields("Value").Value = ContractVSumGross;
                    rsList.get_Fields("Revenue").Value = ContractVRevenue;
                    rsList.get_Fields("RevenuePercent").Value = cRevenuePercent;

                }
                else
                {
                    // do write
                    if (Daten[I].Count() != 0)
                    {
                        // Detail mode writes one row per contract in the slot, each labelled with
                        // the slot's period.
                        foreach (Contract oContract in Daten[I])
                        {

                            rsList.AddNew();
                            switch (sTimeRange)
                            {
                                case "0":
                                    rsList.get_Fields("rptGroupTimeRange").Value = StringFunctions.Format(dtDay, "dd.MM.yyyy"); break;

                                case "1":
                                    rsList.get_Fields("rptGroupTimeRange").Value = System.Convert.ToString(DataTypeFunctions.DatePart("ww", dtDay)) + Dictionary.gsTranslate(oClientInfo, ".Woche") + " " + System.Convert.ToString(DataTypeFunctions.Year(dtDay)); break;

                                case "2":
                                    rsList.get_Fields("rptGroupTimeRange").Value = StringFunctions.Format(dtDay, "MMMM yyyy"); break;

                                case "3":
                                    rsList.get_Fields("rptGroupTimeRange").Value = System.Convert.ToString(DataTypeFunctions.DatePart("q", dtDay)) + Dictionary.gsTranslate(oClientInfo, ".Quartal") + " " + System.Convert.ToString(DataTypeFunctions.Year(dtDay)); break;

                                case "4":
                                    rsList.get_Fields("rptGroupTimeRange").Value = DataTypeFunctions.Year(dtDay); break;
                            }

                            // The contract and customer IDs go to the Entity fields, which have no
                            // header column.
                            rsList.get_Fields("EntityContracts").Value = oContract.ContractID;
                            rsList.get_Fields("ContractNumber").Value = oContract.ContractNumber;
                            rsList.get_Fields("EntityCustomers").Value = oContract.CustomerID;
                            rsList.get_Fields("CustomerNumber").Value = oContract.CustomerNumber;
                            rsList.get_Fields("Matchcode").Value = oContract.Matchcode;
                            // The values are the slot-specific share and percentage stored during
                            // distribution.
                            rsList.get_Fields("Value").Value = oContract.OrderSumGross;
                            rsList.get_Fields("Revenue").Value = oContract.Revenue;
                            rsList.get_Fields("RevenuePercent").Value = oContract.RevenuePercent;

                        }
                    }
                    else
                    {
                        // do write
                        rsList.AddNew();
                        // An empty slot still gets one row with its label, so every period of the
                        // page shows up in the detail list.
                        switch (sTimeRange)
                        {
                            case "0":
                                rsList.get_Fields("rptGroupTimeRange").Value = StringFunctions.Format(dtDay, "dd.MM.yyyy"); break;

                            case "1":
                                rsList.get_Fields("rptGroupTimeRange").Value = System.Convert.ToString(DataTypeFunctions.DatePart("ww", dtDay)) + Dictionary.gsTranslate(oClientInfo, ".Woche") + " " + System.Convert.ToString(DataTypeFunctions.Year(dtDay)); break;

                            case "2":
                                rsList.get_Fields("rptGroupTimeRange").Value = StringFunctions.Format(dtDay, "MMMM yyyy"); break;

                            case "3":
                                rsList.get_Fields("rptGroupTimeRange").Value = System.Convert.ToString(DataTypeFunctions.DatePart("q", dtDay)) + Dictionary.gsTranslate(oClientInfo, ".Quartal") + " " + System.Convert.ToString(DataTypeFunctions.Year(dtDay)); break;

                            case "4":
                                rsList.get_Fields("rptGroupTimeRange").Value = DataTypeFunctions.Year(dtDay); break;
                        }


                        // Only Value is set to 0 on this placeholder row; the other fields of the
                        // row are not assigned here.
                        rsList.get_Fields("Value").Value = 0;
                    }
                }

                // The label date moves one time unit forward, in step with I.
                switch (sTimeRange)
                {
                    case "0":
                        dtDay = DataTypeFunctions.DateAdd("d", 1, dtDay);
                        break;

                    case "1":
                        dtDay = DataTypeFunctions.DateAdd("ww", 1, dtDay);
                        break;

                    case "2":
                        dtDay = DataTypeFunctions.DateAdd("m", 1, dtDay);
                        break;

                    case "3":
                        dtDay = DataTypeFunctions.DateAdd("q", 1, dtDay);
                        break;

                    case "4":
                        dtDay = DataTypeFunctions.DateAdd("yyyy", 1, dtDay);
                        break;

                }


            }
            // The cursor is set back to the first row before the recordset is returned.
            rsList.MoveFirst();

            return rsList;
        }
        /// <summary>
        /// Returns the first day of datDateIn's quarter. Months 1 to 3 map to month 1, months 4 to
        /// 6 to month 4, and so on. For example, May gives Fix(4/3) = 1 and 1*3+1 = 4, which is 1
        /// April. The ref argument is only read.
        /// </summary>
        private DateTime mdtQuarterFirstDay(ref DateTime datDateIn)
        {
            double dblTemp;

            dblTemp = (double)(DataTypeFunctions.Month(datDateIn) - 1) / 3;
            return DataTypeFunctions.DateSerial((DataTypeFunctions.Year(datDateIn)), (((int)(DataTypeFunctions.Fix(dblTemp) * 3) + 1)), 1);
        }
        /// <summary>
        /// Returns the last day of the quarter as day 0 of the month after it. For example, May
        /// gives 1*3+4 = 7, and day 0 of July is 30 June.
        /// </summary>
        private DateTime mdtQuarterLastDay(ref DateTime datDateIn)
        {
            double dblTemp;

            dblTemp = (double)(DataTypeFunctions.Month(datDateIn) - 1) / 3;
            return DataTypeFunctions.DateSerial((DataTypeFunctions.Year(datDateIn)), ((int)(DataTypeFunctions.Fix(dblTemp) * 3) + 4), 0);
        }
        /// <summary>
        /// Returns 31 December of datDateIn's year; only the year of the argument is used.
        /// </summary>
        private DateTime mdtYearLastDay(ref DateTime datDateIn)
        {
            return DataTypeFunctions.DateSerial((DataTypeFunctions.Year(datDateIn)), 12, 31);
        }
        /// <summary>
        /// Adds 7 minus WeekDay(D) days, landing on the day for which WeekDay returns 7. A date
        /// already on that day is returned unchanged.
        /// </summary>
        private DateTime mdtEndOfWeek(DateTime D)
        {
            return DataTypeFunctions.DateAdd("d", 7 - DataTypeFunctions.WeekDay(D), D);
        }

        /// <summary>
        /// Day number within the year, with 1 January as 1. For example, 1 March 2024 gives 60 + 1
        /// = 61.
        /// </summary>
        private int mlDayOfYear(DateTime D)
        {
            return (DataTypeFunctions.DateDiff("d", DataTypeFunctions.DateSerial(DataTypeFunctions.Year(D), 1, 1), D)) + 1;
        }

        /// <summary>
        /// Counts the slots between the report dates for the chosen time range. It returns 0 for an
        /// unknown time range code or when the to date is before the from date. Date parsing and
        /// defaults are the same as in grsGetRptBody, so both agree on the dates.
        /// </summary>
        private int mlGetTimeRange(ClientInfo oClientInfo, string sParams)
        {
            string sFrom;
            string sTo;
            DateTime dtPeriodFrom;
            DateTime dtPeriodTo;
            string sTimeRange;
            int lWeekFrom, lWeekTo, lYearFrom, lYearTo, lReturn = 0;

            // determine range to report for
            sFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom");
            // An unparsable from date falls back to today, as in grsGetRptBody.
            if (DataTypeFunctions.IsDate(sFrom)) dtPeriodFrom = DataTypeFunctions.gdtCDate(sFrom); 
            
            else dtPeriodFrom = DateTime.Today;

            sTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo");
            // A missing to date defaults to five years after the from date.
            if (DataTypeFunctions.IsDate(sTo)) dtPeriodTo = DataTypeFunctions.gdtCDate(sTo); 
            
            else dtPeriodTo = DataTypeFunctions.DateAdd("yyyy", 5, dtPeriodFrom);

            sTimeRange = XmlFunctions.gsGetXMLText(sParams, "cboTimerange");

            switch (sTimeRange)
            {
                case "0":
                    // Days are counted inclusively. For example, 1 to 31 January gives 31.
                    lReturn = (DataTypeFunctions.DateDiff("d", dtPeriodFrom, dtPeriodTo)) + 1;
                    break;

                case "1":
                    lWeekFrom = DataTypeFunctions.DatePart("ww", dtPeriodFrom);
                    lWeekTo = DataTypeFunctions.DatePart("ww", dtPeriodTo);
                    lYearFrom = DataTypeFunctions.Year(dtPeriodFrom);
                    lYearTo = DataTypeFunctions.Year(dtPeriodTo);
                    // A to date in late December that DatePart puts into week 1 gets 52 added, so
                    // it counts as week 53.
                    if (lWeekTo == 1) { if (DataTypeFunctions.Year(DataTypeFunctions.DateAdd("d", 4, dtPeriodTo)) != DataTypeFunctions.Year(dtPeriodTo)) lWeekTo += 52; };
                    // Each year between the dates adds 54 weeks. Within one year, weeks 10 to 12
                    // give 3.
                    lReturn = lWeekTo - lWeekFrom + 1 + (54 * (lYearTo - lYearFrom));
                    break;

                case "2":
                    lWeekFrom = DataTypeFunctions.Month(dtPeriodFrom);
                    lWeekTo = DataTypeFunctions.Month(dtPeriodTo);
                    lYearFrom = DataTypeFunctions.Year(dtPeriodFrom);
                    lYearTo = DataTypeFunctions.Year(dtPeriodTo);

                    // For example, November 2024 to February 2025 gives 2 - 11 + 1 + 12 = 4.
                    lReturn = lWeekTo - lWeekFrom + 1 + (12 * (lYearTo - lYearFrom));
                    break;

                case "3":
                    lWeekFrom = DataTypeFunctions.DatePart("q", dtPeriodFrom);
                    lWeekTo = DataTypeFunctions.DatePart("q", dtPeriodTo);
                    lYearFrom = DataTypeFunctions.Year(dtPeriodFrom);
                    lYearTo = DataTypeFunctions.Year(dtPeriodTo);

                    // For example, Q4 2024 to Q1 2026 gives 1 - 4 + 1 + 8 = 6.
                    lReturn = lWeekTo - lWeekFrom + 1 + (4 * (lYearTo - lYearFrom));
                    break;


                case "4":
                    lWeekFrom = DataTypeFunctions.Year(dtPeriodFrom);
                    lWeekTo = DataTypeFunctions.Year(dtPeriodTo);

                    // For example, 2024 to 2026 gives 3 yearly slots.
                    lReturn = lWeekTo - lWeekFrom + 1;
                    break;


            }


            // return result
            if (dtPeriodTo < dtPeriodFrom) lReturn = 0;
            // A to date before the from date has already forced 0 here, whatever the switch
            // computed.
            return lReturn;
        }
        /// <summary>
        /// The report has no footer; null is returned and sRepeatParam is left unchanged.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }
        /// <summary>
        /// Implemented explicitly for the interface; there is no group footer either.
        /// </summary>
        clsRptFooter dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        /// <summary>
        /// Page count is the ceiling of slots over page size, done in integer arithmetic. For
        /// example, 31 daily slots and a page size of 20 give (30/20)+1 = 2. It returns 0 when
        /// there are no slots, and sInfoText is left unchanged.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize, lTotal;
            lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            lTotal = mlGetTimeRange(oClientInfo, sParams);

            if (lTotal > 0)
                return ((lTotal - 1) / lPageSize) + 1;
            else
                return 0;

        }

        /// <summary>
        /// Returns the filter conditions, joined with AND, that grsGetRptBody appends to the base
        /// query.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = "";

            // select filter
            string sFilter = "txtCustomerFromExt:tdCustomers.CustomerNumber>='$1';"
                + "txtCustomerToExt:tdCustomers.CustomerNumber<='$1'";
            // The customer number range is compared as text, with from and to handled separately
            // so either end can be left open.
            string sAdd = XmlFunctions.gsBuildClauseFromXML(sFilter, sParams);
            sClause = DataTools.gsClauseAnd(sClause, sAdd);

            // contract filter
            sFilter = "txtContractFromExt:tdSalesOrderContracts.ContractNumber>='$1';"
                + "txtContractToExt:tdSalesOrderContracts.ContractNumber<='$1'";
            // The contract number range is built the same way.
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sFilter, sParams));

            // add date time
            string sDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom");
            string sDateTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo");
            // Keeps contracts that overlap the period: those that end on or after the from date or
            // have no end date, and that start on or before the to date. Without entered dates no
            // date condition is added, and only the distribution loops enforce the default period.
            if (DataTypeFunctions.IsDate(sDateFrom)) sClause = DataTools.gsClauseAnd(sClause, "(tdSalesOrderContracts.EndDate >=" + DataTools.gsDate2Sql(sDateFrom) + " OR tdSalesOrderContracts.EndDate IS NULL)");
            if (DataTypeFunctions.IsDate(sDateTo)) sClause = DataTools.gsClauseAnd(sClause, "tdSalesOrderContracts.StartDate <=" + DataTools.gsDate2Sql(sDateTo));


            //Contract Type
            string sManagementArea = XmlFunctions.gsGetXMLText(sParams, "cboContractTypeName");
            // The contract type is matched exactly, with the value quoted through gs2Sql, the same
            // value the caption shows.
            if (sManagementArea.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, "tdSalesOrderContracts.ContractTypeName = " + sManagementArea.gs2Sql());

            // add other clauses
            if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions").bIsNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "tdSalesOrders.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());

            // Unless chkAllDivisions has text, the clause also limits orders to the client's
            // current division.
            return sClause;
        }
    }
}
