/*
 * Estimates income from sales contracts for a liquidity interval in two ways. gcGetLiquidityValue,
 * the override, selects active contracts still running in the interval's year and adds each
 * contract's value for the interval's month, as returned by GetSalesContractValues; for day and
 * week intervals it counts a contract only in the interval that matches its start.
 * mcGetLiquidityValue instead sums contract order turnover in SQL and applies the discount and
 * delay of the chosen payment condition. It then converts the amount from the position's billing
 * interval to the contract term's interval and lets gcGetLiquidityPeriodicValue spread it over the
 * interval.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using Microsoft.VisualBasic;
using System;

namespace dorrador.BusinessTasks.Accounting.AccountingLiquidity
{
    public class Contracts : BaseLiquidityMethod
    {
        /// <summary>
        /// An interval without a start date yields 0, because the year and month to read both come
        /// from dtDateFrom.
        /// </summary>
        public override decimal gcGetLiquidityValue(ClientInfo oClientInfo, System.DateTime dtDateFrom, System.DateTime dtDateTo, Calculation oParameter)
        {
            if (dtDateFrom == System.DateTime.MinValue)
                return 0;
            int lYear = dtDateFrom.Year;
            // Keeps contracts that have no end date or end after January 1 of the interval's year,
            // so a contract that ended earlier in the same year is still selected.
            string sCond = "Active=-1 AND (EndDate IS NULL OR EndDate>" + DataTools.gsDate2Sql(DataTypeFunctions.DateSerial(lYear, 1, 1)) + ")";
            var frs = DataMethods.gfrsGetFastRecordset(oClientInfo, "ContractID,StartDate", "tdSalesOrderContracts", sCond, "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            decimal cValue = 0;
            if (!frs.EOF)
            {
                // Indexed by month number 1 to 12; only the slot for dtDateFrom's month is filled
                // and read.
                decimal[] oValues = new decimal[14];
                while (!frs.EOF)
                {
                    System.DateTime dtDate = frs[1].dtValue;
                    // For day intervals, a contract that starts in the interval's month counts
                    // only on its start day. A contract that starts in any other month counts only
                    // in an interval starting on the first of the month.
                    if (oParameter.DateInterval == DateInterval.Day)
                    {
                        if (dtDate.Year == dtDateFrom.Year && dtDate.Month == dtDateFrom.Month)
                        {
                            if (dtDateFrom.Day != dtDate.Day)
                            { frs.MoveNext(); continue; }
                        }
                        else if (dtDateFrom.Day != 1)
                        { frs.MoveNext(); continue; }
                    }
                    else if (oParameter.DateInterval == DateInterval.Weekday)
                    {
                        // For week intervals the same rule works by week. DayOfWeek counts Sunday
                        // as 0, so AddDays(1 - DayOfWeek) maps a Wednesday to the Monday two days
                        // earlier and a Sunday to the following day. Contracts from other months
                        // count only in an interval starting on day 1 to 7.
                        if (dtDate.Year == dtDateFrom.Year && dtDate.Month == dtDateFrom.Month)
                        {
                            if (dtDate.AddDays(1 - (int)dtDate.DayOfWeek) != dtDateFrom.AddDays(1 - (int)dtDateFrom.DayOfWeek))
                            { frs.MoveNext(); continue; }
                        }
                        else if (dtDateFrom.Day > 7)
                        { frs.MoveNext(); continue; }
                    }
                    // Reached for every selected contract when the interval is neither Day nor
                    // Weekday.
                    int lOrderID = frs[0].lValue;
                    // The result is also indexed by month number; a null result adds nothing for
                    // this contract.
                    var ValuesResult = dorrador.BusinessTasks.Sales.Contracts.SalesValues.GetSalesContractValues(oClientInfo, lOrderID, lYear);
                    if (ValuesResult != null)
                    {
                        oValues[dtDateFrom.Month] += ValuesResult[dtDateFrom.Month];
                    }
                    frs.MoveNext();
                }
                cValue = oValues[dtDateFrom.Month];
            }
            return cValue;
        }

        /// <summary>
        /// Reads turnover grouped by contract dates, position interval, term interval and
        /// order-type sign, together with the payment columns for the chosen condition. Each row is
        /// discounted, converted and spread on its own before it is added to the total.
        /// </summary>
        private decimal mcGetLiquidityValue(ClientInfo oClientInfo, System.DateTime dtDateFrom, System.DateTime dtDateTo, Calculation oParameter)
        {
            if (dtDateFrom == System.DateTime.MinValue)
                return 0;
            FastString fsTables = new FastString();
            fsTables.bAppend("tdSalesOrderContracts oc INNER JOIN tdSalesOrders o ON oc.OrderID=o.OrderID ");
            fsTables.bAppend("INNER JOIN tdSalesOrderContractOrders oco ON oc.ContractID=oco.ContractID ");
            fsTables.bAppend("INNER JOIN tdSalesOrderContractTerms ct ON ct.TermID=oco.ContractTermID ");
            fsTables.bAppend("INNER JOIN tdSalesOrderPos sop ON sop.OrderID=oc.OrderID AND PosType IN (1,2) ");
            // Joins only order types whose StateOutput has bit 4 set in its absolute value.
            // SIGN(StateOutput) in the select makes turnover negative for a negative StateOutput,
            // which is why StateOutput is also grouped.
            fsTables.bAppend("INNER JOIN tdSalesOrderTypes sot ON sot.OrderType=oco.OrderType AND (ABS(sot.StateOutput) & 4) !=0 ");
            fsTables.bAppend("LEFT JOIN tdSalesOrderPayments p ON p.OrderID=o.OrderID AND p.IsDefault=-1");

            FastString fsSelect = new FastString();
            fsSelect.bAppend("SUM(InternalTurnover) * SIGN(sot.StateOutput) AS Turnover");
            fsSelect.bAppend(",oc.StartDate,oc.EndDate,oc.PositionType,ct.IntervallType");

            FastString fsGroup = new FastString();
            fsGroup.bAppend("oc.StartDate,oc.EndDate,oc.PositionType,ct.IntervallType,sot.StateOutput");
            // Cash discount 1 or 2 selects that discount's days and percent, DueDate uses the
            // payment target with no discount, and any other condition gives neither delay nor
            // discount.
            switch ((PublicEnums.wfPaymentCondition)oParameter.PaymentCondition)
            {
                case PublicEnums.wfPaymentCondition.DueDateCashDiscount1:
                    fsSelect.bAppend(",CashDiscountDuration1 AS DiscountDuration,CashDiscountPercent1 AS DiscountPercent");
                    fsGroup.bAppend(",CashDiscountDuration1,CashDiscountPercent1");
                    break;
                case PublicEnums.wfPaymentCondition.DueDateCashDiscount2:
                    fsSelect.bAppend(",CashDiscountDuration2 AS DiscountDuration,CashDiscountPercent2 AS DiscountPercent");
                    fsGroup.bAppend(",CashDiscountDuration2,CashDiscountPercent2");
                    break;
                case PublicEnums.wfPaymentCondition.DueDate:
                    fsSelect.bAppend(",PaymentTarget AS DiscountDuration,0 AS DiscountPercent");
                    fsGroup.bAppend(",PaymentTarget");
                    break;
                default:
                    fsSelect.bAppend(",0 AS DiscountDuration,0 AS DiscountPercent");
                    break;
            }

            string sWhere = "oc.IsCanceled=0 and oc.Active=-1";
            if (!oParameter.AllDivisions)
                sWhere = sWhere.gsClauseAnd("o.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
            // Overlap test: the contract starts on or before the interval end, and it either has
            // no end or ends on or after the interval start.
            sWhere = DataTools.gsClauseAnd(sWhere, "oc.StartDate<=" + DataTools.gsDate2Sql(dtDateTo));
            sWhere = DataTools.gsClauseAnd(sWhere, "(oc.EndDate IS NULL OR oc.EndDate>=" + DataTools.gsDate2Sql(dtDateFrom) + ")");

            Recordset rec = DataMethods.grsGetDBRecordset(oClientInfo, fsSelect.sString, fsTables.sString, sWhere, fsGroup.sString);
            decimal cTotal = 0;
            while (!rec.EOF)
            {
                decimal cTurnover = rec["Turnover"].cValue;
                PublicEnums.wfInterval lPosInterval = (PublicEnums.wfInterval)rec["PositionType"].lValue;
                PublicEnums.wfInterval lContractInterval = (PublicEnums.wfInterval)rec["IntervallType"].lValue;
                decimal cDiscountPercent = rec["DiscountPercent"].cValue;
                int lDiscountDuration = rec["DiscountDuration"].lValue;

                // Reduces turnover by the discount percent; for example, 2 percent on 1000 leaves
                // 980.
                cTurnover *= 1 - (cDiscountPercent / 100);

                System.DateTime dtLiquidtyFrom = rec["StartDate"].dtValue;
                System.DateTime dtLiquidtyTo = rec["EndDate"].dtValue;
                // Moves the contract period later by the discount or payment-target days; a date
                // equal to DateTime.MinValue is left unshifted.
                if (dtLiquidtyFrom != System.DateTime.MinValue)
                    dtLiquidtyFrom = dtLiquidtyFrom.AddDays(lDiscountDuration);
                if (dtLiquidtyTo != System.DateTime.MinValue)
                    dtLiquidtyTo = dtLiquidtyTo.AddDays(lDiscountDuration);

                // Converts turnover from the position's interval to the contract term's interval.
                // For example, 1200 per year on a monthly term becomes 100, and 100 per month on a
                // quarterly term becomes 300. Pairs without a case keep the amount unchanged.
                if (lContractInterval != lPosInterval)
                {
                    switch (lPosInterval)
                    {
                        case PublicEnums.wfInterval.Jahr:
                            switch (lContractInterval)
                            {
                                case PublicEnums.wfInterval.Halbjahr:
                                    cTurnover /= 2;
                                    break;
                                case PublicEnums.wfInterval.Quartal:
                                    cTurnover /= 4;
                                    break;
                                case PublicEnums.wfInterval.Monat:
                                    cTurnover /= 12;
                                    break;
                            }
                            break;
                        case PublicEnums.wfInterval.Halbjahr:
                            switch (lContractInterval)
                            {
                                case PublicEnums.wfInterval.Jahr:
                                    cTurnover *= 2;
                                    break;
                                case PublicEnums.wfInterval.Quartal:
                                    cTurnover /= 2;
                                    break;
                                case PublicEnums.wfInterval.Monat:
                                    cTurnover /= 6;
                                    break;
                            }
                            break;
                        case PublicEnums.wfInterval.Quartal:
                            switch (lContractInterval)
                            {
                                case PublicEnums.wfInterval.Jahr:
                                    cTurnover *= 4;
                                    break;
                                case PublicEnums.wfInterval.Halbjahr:
                                    cTurnover *= 2;
                                    break;
                                case PublicEnums.wfInterval.Monat:
                                    cTurnover /= 3;
                                    break;
                            }
                            break;
                        case PublicEnums.wfInterval.Monat:
                            switch (lContractInterval)
                            {
                                case PublicEnums.wfInterval.Jahr:
                                    cTurnover *= 12;
                                    break;
                                case PublicEnums.wfInterval.Halbjahr:
                                    cTurnover *= 6;
                                    break;
                                case PublicEnums.wfInterval.Quartal:
                                    cTurnover *= 3;
                                    break;
                            }
                            break;
                        case PublicEnums.wfInterval.Woche:
                            switch (lContractInterval)
                            {
                                case PublicEnums.wfInterval.Jahr:
                                    cTurnover *= 52;
                                    break;
                                case PublicEnums.wfInterval.Halbjahr:
                                    cTurnover *= 26;
                                    break;
                                case PublicEnums.wfInterval.Quartal:
                                    cTurnover *= 13;
                                    break;
                                case PublicEnums.wfInterval.Monat:
                                    cTurnover = cTurnover * 52 / 12;
                                    break;
                            }
                            break;
                        case PublicEnums.wfInterval.Tag:
                            switch (lContractInterval)
                            {
                                case PublicEnums.wfInterval.Jahr:
                                    cTurnover *= 365;
                                    break;
                                case PublicEnums.wfInterval.Halbjahr:
                                    cTurnover = cTurnover * 365 / 2;
                                    break;
                                case PublicEnums.wfInterval.Quartal:
                                    cTurnover = cTurnover * 365 / 4;
                                    break;
                                case PublicEnums.wfInterval.Monat:
                                    // A daily amount on a monthly term uses the day count of
                                    // dtDateFrom's month; for example, 10 a day in a 30-day month
                                    // gives 300.
                                    cTurnover *= System.DateTime.DaysInMonth(dtDateFrom.Year, dtDateFrom.Month);
                                    break;
                                case PublicEnums.wfInterval.Woche:
                                    cTurnover *= 7;
                                    break;
                            }
                            break;
                    }
                    // From here the amount counts as an amount per contract interval when it is
                    // spread.
                    lPosInterval = lContractInterval;
                }
                // gcGetLiquidityPeriodicValue receives the interval, the shifted contract period,
                // the interval kind and the converted amount; its result is what this row adds to
                // the total.
                cTurnover = gcGetLiquidityPeriodicValue(oClientInfo, dtDateFrom, dtDateTo, dtLiquidtyFrom, dtLiquidtyTo, lPosInterval, cTurnover);
                cTotal += cTurnover;
                rec.MoveNext();
            }
            rec.Close();
            return cTotal;
        }
    }
}
