/*
 * Base type for liquidity calculation methods, plus the shared helpers those methods use.
 * Subclasses override gcGetLiquidityValue to return an amount for a half-open range from
 * dtDateFrom up to but excluding dtDateTo; the base version returns 0. Instances come from the
 * factory overloads. A numeric method ID picks a built-in class, and other IDs are resolved
 * through a row in tdLiquidityMethods. gsGetPaymentCoefficient shifts a SQL date expression by
 * payment terms and returns a discount multiplier. gcGetLiquidityPeriodicValue totals a recurring
 * amount over the occurrences that fall inside the range.
 */
using System;
using System.Text;

namespace dorrador.BusinessTasks.Accounting.AccountingLiquidity
{
    public class BaseLiquidityMethod
    {
        /// <summary>
        /// Default used for method ID 0; contributes nothing, so a position without a real method
        /// evaluates to 0.
        /// </summary>
        public virtual decimal gcGetLiquidityValue(Sys.Data.ClientInfo oClientInfo, System.DateTime dtDateFrom, System.DateTime dtDateTo, Calculation oParameter)
        {
            return 0;
        }


        /// <summary>
        /// Fixed table mapping method IDs 0 through 23 to built-in classes; a new built-in method
        /// needs both a class and a case here.
        /// </summary>
        internal static BaseLiquidityMethod goGetLiquidityMethodInstance(int lMethodID)
        {
            switch (lMethodID)
            {
                case 0:
                    return new BaseLiquidityMethod();
                case 1:
                    return new CustomerOpenItems();
                case 2:
                    return new SupplierOpenItems();
                case 3:
                    return new Accounting.AccountingLiquidity.Contracts();
                case 4:
                    return new Accounting.AccountingLiquidity.PeriodicBooking();
                case 5:
                    return new Accounting.AccountingLiquidity.SalesOrdersChargeableOrders();
                case 6:
                    return new Accounting.AccountingLiquidity.SupplierTransferredAccounts();
                case 7:
                    return new Accounting.AccountingLiquidity.CustomerTransferredAccounts();
                case 8:
                    return new Accounting.AccountingLiquidity.SalesTax();
                case 9:
                    return new Accounting.AccountingLiquidity.ChargeableOrders();
                case 10:
                    return new Accounting.AccountingLiquidity.DeliverableOrders();
                case 11:
                    return new Accounting.AccountingLiquidity.OpenOffers();
                case 12:
                    return new Accounting.AccountingLiquidity.SalesOpportunities();
                case 13:
                    return new Accounting.AccountingLiquidity.PurchaseProposals();

                case 14:
                    return new Accounting.AccountingLiquidity.PurchaseOpenBlanketOrders();
                case 15:
                    return new Accounting.AccountingLiquidity.SalesOpenBlanketOrders();
                case 16:
                    return new Accounting.AccountingLiquidity.BudgetSalesProducts();
                case 17:
                    return new Accounting.AccountingLiquidity.BudgetPurchaseProducts();
                case 18:
                    return new Accounting.AccountingLiquidity.AccountingCost();
                case 19:
                    return new Accounting.AccountingLiquidity.AccountSheet();
                case 20:
                    return new Accounting.AccountingLiquidity.FixedRevenues();
                case 21:
                    return new Accounting.AccountingLiquidity.FixedExpenses();
                case 22:
                    return new Accounting.AccountingLiquidity.LiquidFunds();
                case 23:
                    return new Accounting.AccountingLiquidity.RACustomerOpenItems();


                // Unknown IDs return null rather than throwing, so the other overload can look
                // them up in the database.
                default:
                    return null;
            }
        }

        /// <summary>
        /// Resolution order: ID 0 gives the base method, then the built-in table, then a row in
        /// tdLiquidityMethods. Problems are recorded in oClientInfo.oErrors, and null is returned
        /// instead of an exception.
        /// </summary>
        internal static BaseLiquidityMethod goGetLiquidityMethodInstance(Sys.Data.ClientInfo oClientInfo, int lMethodID)
        {
            if (lMethodID == 0)
                return new BaseLiquidityMethod(); 

            BaseLiquidityMethod oMethod = goGetLiquidityMethodInstance(lMethodID);
            if (oMethod != null)
                return oMethod;

            // Only reached for IDs missing from the built-in table; the row names the assembly and
            // full type to create and the edition required.
            Sys.Data.Recordset oRS = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdLiquidityMethods", "MethodID=" + lMethodID.ToString(), "", "");

            string sError = string.Empty;
            if (oRS.EOF)
            {
                sError = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Method nicht gefunden") + ": MethodID=" + lMethodID.ToString();
            }
            else if (dorrador.Sys.Permissions.Editions.gbCheckUserEditions(oClientInfo, oRS["Edition"].sValue) == false)
            {
                sError = string.Format(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Sie haben keine Berechtigungen für '{0}' Method"), oRS["MethodDescription"].sValue);
            }
            else
            {
                try
                {
                    // If the created object is not a BaseLiquidityMethod, the cast throws; the
                    // catch turns that, like a load failure, into an error text and leaves oMethod
                    // null.
                    oMethod = (BaseLiquidityMethod)Sys.Tools.BasicFunctions.CreateObject(oRS["BusinessTask"].sValue, oRS["BusinessTaskFullName"].sValue);
                }
                catch (Exception ex)
                {
                    sError = ex.ToString();
                }
            }

            // Errors are collected, not thrown, so callers must check for a null result.
            if (!string.IsNullOrEmpty(sError))
                oClientInfo.oErrors.bAdd(sError);


            return oMethod;
        }
        /// <summary>
        /// Rewrites sDate in place to add the payment term, and returns a SQL fragment that
        /// multiplies an amount by the matching cash discount. Example: sTable "p", sDate
        /// "o.InvoiceDate" and condition 2 give sDate
        /// "DATEADD(day,ISNULL(p.CashDiscountDuration1,0),o.InvoiceDate)" and the return value
        /// "*(1-ISNULL(p.CashDiscountPercent1,0)/100)".
        /// </summary>
        internal static string gsGetPaymentCoefficient(ref string sDate, string sTable, int lPaymentCondition)
        {
            // Conditions 0 and any value outside 1 to 3 leave sDate unchanged and return an empty
            // multiplier.
            if (lPaymentCondition == 0)
                return string.Empty;

            string sCoefficient;
            StringBuilder sbDate = new StringBuilder();

            switch (lPaymentCondition)
            {
                case 2:
                    sbDate.Append(".CashDiscountDuration1,0),");
                    // The discount fragment names alias p whatever sTable is, so the caller's
                    // query must expose the payment condition columns under p.
                    sCoefficient = "*(1-ISNULL(p.CashDiscountPercent1,0)/100)";
                    break;

                case 3:
                    sbDate.Append(".CashDiscountDuration2,0),");
                    sCoefficient = "*(1-ISNULL(p.CashDiscountPercent2,0)/100)";
                    break;

                case 1:
                    sbDate.Append(".PaymentTarget,0),");
                    // Condition 1 only moves the date by the payment target; no discount is
                    // applied to the amount.
                    sCoefficient = string.Empty;
                    break;

                default:
                    return string.Empty;
            }

            // Both inserts go to position 0, so the later one ends up first, giving the prefix
            // "DATEADD(day,ISNULL(" followed by the table name.
            sbDate.Insert(0, sTable);
            sbDate.Insert(0, "DATEADD(day,ISNULL(");

            sbDate.Append(sDate);
            sbDate.Append(")");
            sDate = sbDate.ToString();

            return sCoefficient;

            // 2 - Skonto 1,Zahlungsziel 1
            // 3 - Skonto 2,Zahlungsziel 2
            // 1 - Zahlungsziel

        }
        #region cGetLiquidityPeriodicValue

        /// <summary>
        /// Sums cValue once for each occurrence of a recurring item inside the range from
        /// dtDateFrom up to but excluding dtDateTo. Occurrences start at dtStartDate and repeat by
        /// lInterval. An empty dtEndDate means open-ended; otherwise dtEndDate counts as inclusive.
        /// </summary>
        internal static decimal gcGetLiquidityPeriodicValue(Sys.Data.ClientInfo oClientInfo, System.DateTime dtDateFrom, System.DateTime dtDateTo, System.DateTime dtStartDate, System.DateTime dtEndDate, PublicEnums.wfInterval lInterval, decimal cValue)
        {
            // A zero amount or a missing range start yields 0; so do interval values not handled
            // by the switch.
            if ((cValue == 0) || (dtDateFrom == DateTime.MinValue))
                return 0;
            bool bEndDateEmpty = dtEndDate == DateTime.MinValue;

            // Excludes items whose own period is inverted, that start after the range ends, or
            // that end before it begins.
            if ((!bEndDateEmpty && dtStartDate > dtEndDate) ||
                dtStartDate > dtDateTo ||
                (!bEndDateEmpty && dtEndDate < dtDateFrom))
                return 0;

            DateTime dtTemp;
            decimal cTotal = 0;

            switch (lInterval)
            {
                // A one-time item counts only when its start date lies inside the half-open range.
                case PublicEnums.wfInterval.Einmal:
                    if (dtStartDate >= dtDateFrom && dtStartDate < dtDateTo)
                        cTotal = cValue;
                    break;

                // Daily items: clip the range to the item's own period, then multiply the number
                // of days by the amount.
                case PublicEnums.wfInterval.Tag:

                    if (dtDateFrom < dtStartDate)
                        dtDateFrom = dtStartDate;

                    // Moving the end one day later makes the item's last day inclusive; for
                    // example, from day 1 and an end on day 3, dtDateTo becomes day 4, DateDiff
                    // gives 3 and the total is 3 × cValue.
                    if (bEndDateEmpty == false && dtEndDate < dtDateTo)
                        dtDateTo = dtEndDate.AddDays(1);

                    long lDiff = Microsoft.VisualBasic.DateAndTime.DateDiff(Microsoft.VisualBasic.DateInterval.Day, dtDateFrom, dtDateTo, Microsoft.VisualBasic.FirstDayOfWeek.Monday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1);
                    if (lDiff > 0)
                        cTotal = lDiff * cValue;

                    break;

                case PublicEnums.wfInterval.Woche:
                    // DateInterval.Weekday counts whole weeks, so dtTemp jumps close to dtDateFrom
                    // in steps of 7 days from the start instead of walking every week.
                    long lDiffWoche = Microsoft.VisualBasic.DateAndTime.DateDiff(Microsoft.VisualBasic.DateInterval.Weekday, dtStartDate, dtDateFrom, Microsoft.VisualBasic.FirstDayOfWeek.Monday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1);
                    if (lDiffWoche > 0)
                        dtTemp = dtStartDate.AddDays(lDiffWoche * 7);
                    else
                        dtTemp = dtStartDate;

                    if (bEndDateEmpty == false && dtEndDate < dtDateTo)
                        dtDateTo = dtEndDate.AddDays(1);

                    // The loop counts each weekly occurrence from the jump point up to the clipped
                    // end; the check skips any occurrence still before dtDateFrom.
                    for (; dtTemp < dtDateTo; dtTemp = dtTemp.AddDays(7))
                    {
                        if (dtTemp >= dtDateFrom)
                            cTotal += cValue;
                    }

                    break;

                case PublicEnums.wfInterval.Monat:
                    // DateDiff by month counts month boundaries; the jump keeps the start's day of
                    // month and lands at or before dtDateFrom, so the check below decides whether
                    // the first step counts.
                    long lDiffMonat = Microsoft.VisualBasic.DateAndTime.DateDiff(Microsoft.VisualBasic.DateInterval.Month, dtStartDate, dtDateFrom, Microsoft.VisualBasic.FirstDayOfWeek.Monday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1);
                    if (lDiffMonat > 0)
                        dtTemp = dtStartDate.AddMonths(Convert.ToInt32(lDiffMonat));
                    else
                        dtTemp = dtStartDate;

                    if (bEndDateEmpty == false && dtEndDate < dtDateTo)
                        dtDateTo = dtEndDate.AddDays(1);

                    for (; dtTemp < dtDateTo; dtTemp = dtTemp.AddMonths(1))
                    {
                        if (dtTemp >= dtDateFrom)
                            cTotal += cValue;
                    }

                    break;

                case PublicEnums.wfInterval.Quartal:

                    // Quarters are handled as 3-month steps, so occurrences fall on the start date
                    // plus multiples of three months.
                    long lDiffQuartal = Microsoft.VisualBasic.DateAndTime.DateDiff(Microsoft.VisualBasic.DateInterval.Quarter, dtStartDate, dtDateFrom, Microsoft.VisualBasic.FirstDayOfWeek.Monday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1);
                    if (lDiffQuartal > 0)
                        dtTemp = dtStartDate.AddMonths(Convert.ToInt32(lDiffQuartal * 3));
                    else
                        dtTemp = dtStartDate;

                    if (bEndDateEmpty == false && dtEndDate < dtDateTo)
                        dtDateTo = dtEndDate.AddDays(1);

                    for (; dtTemp < dtDateTo; dtTemp = dtTemp.AddMonths(3))
                    {
                        if (dtTemp >= dtDateFrom)
                            cTotal += cValue;
                    }

                    break;

                case PublicEnums.wfInterval.Halbjahr:

                    // The jump is a whole number of years from half the year difference, with
                    // Convert.ToInt32 rounding to even. The 6-month loop below then steps forward
                    // and counts only occurrences at or after dtDateFrom.
                    long lDiffHalbjahr = Microsoft.VisualBasic.DateAndTime.DateDiff(Microsoft.VisualBasic.DateInterval.Year, dtStartDate, dtDateFrom, Microsoft.VisualBasic.FirstDayOfWeek.Monday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1);
                    if (lDiffHalbjahr > 0)
                        dtTemp = dtStartDate.AddYears(Convert.ToInt32(lDiffHalbjahr / 2d));
                    else
                        dtTemp = dtStartDate;

                    if (bEndDateEmpty == false && dtEndDate < dtDateTo)
                        dtDateTo = dtEndDate.AddDays(1);

                    for (; dtTemp < dtDateTo; dtTemp = dtTemp.AddMonths(6))
                    {
                        if (dtTemp >= dtDateFrom)
                            cTotal += cValue;
                    }

                    break;

                case PublicEnums.wfInterval.Jahr:

                    // Yearly items jump by the full year difference, which keeps the anniversary
                    // of dtStartDate, and then step one year at a time.
                    long lDiffJahr = Microsoft.VisualBasic.DateAndTime.DateDiff(Microsoft.VisualBasic.DateInterval.Year, dtStartDate, dtDateFrom, Microsoft.VisualBasic.FirstDayOfWeek.Monday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1);
                    if (lDiffJahr > 0)
                        dtTemp = dtStartDate.AddYears(Convert.ToInt32(lDiffJahr));
                    else
                        dtTemp = dtStartDate;

                    if (bEndDateEmpty == false && dtEndDate < dtDateTo)
                        dtDateTo = dtEndDate.AddDays(1);

                    for (; dtTemp < dtDateTo; dtTemp = dtTemp.AddYears(1))
                    {
                        if (dtTemp >= dtDateFrom)
                            cTotal += cValue;
                    }

                    break;

                // Interval values without a case contribute nothing.
                default:
                    return 0;

            }
            return cTotal;

        }
        #endregion
    }
}
