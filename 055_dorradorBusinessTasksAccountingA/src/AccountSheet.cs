/*
 * Computes an account's balance change from the booking journal for one account over a date range,
 * as debit minus credit plus carried-forward balance. With no start date, the range starts at the
 * first accounting period of the end date's year.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Accounting.AccountingLiquidity
{
    public class AccountSheet : BaseLiquidityMethod
    {
        public override decimal gcGetLiquidityValue(Sys.Data.ClientInfo oClientInfo, System.DateTime dtDateFrom, System.DateTime dtDateTo, Calculation oParameter)
        {
            // The position value holds the account ID; 0, including a value glCInt cannot turn
            // into a number, means no account and yields 0.
            int lAccountID = DataTypeFunctions.glCInt(oParameter.PosValue);
            if (lAccountID == 0)
                return 0;

            string sClause = "j.AccountType=1 AND j.AccountID=" + lAccountID.ToString();
            if (!oParameter.AllDivisions)
                sClause = sClause.gsClauseAnd("j.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
            // For year Y the period bounds are the strings Y followed by 000 and Y followed by
            // 999; if no period row exists, January 1 of Y is the default.
            if (dtDateFrom == System.DateTime.MinValue)
            {
                int lYear = dtDateTo.Year;
                Sys.Data.QueryParams oParams = new Sys.Data.QueryParams("PeriodStart", lYear.ToString() + "000");
                oParams.AddParamString("PeriodEnd", lYear.ToString() + "999");
                dtDateFrom = Sys.Data.DataMethods.gdtGetDBValuePQ(oClientInfo, "MIN(StartDate)", "tdPeriods", "Period>=@PeriodStart AND Period<=@PeriodEnd", oParams, new System.DateTime(dtDateTo.Year, 1, 1));
            }

            sClause = sClause.gsClauseAnd("j.BookingDate>=" + dtDateFrom.gs2Sql());
            sClause = sClause.gsClauseAnd("j.BookingDate<" + dtDateTo.gs2Sql());


            string sTable = "tdBookingJournalPos j";

            decimal cValueDebit = Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "SUM(j.DebitAmountInternal)", sTable, sClause);
            decimal cValueCredit = Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "SUM(j.CreditAmountInternal)", sTable, sClause);
            decimal cValueCarry = Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "SUM(j.BalanceCarryInternal)", sTable, sClause);

            // Three separate queries share one clause; for example debit 500, credit 200 and carry
            // 100 give 400.
            return cValueDebit - cValueCredit + cValueCarry;

        }
    }
}
