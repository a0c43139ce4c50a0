/*
 * Sums internal debit amounts from the cost accounting journal for a booking date range,
 * optionally limited to the current division.
 */
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Accounting.AccountingLiquidity
{
    public class AccountingCost : BaseLiquidityMethod
    {
        public override decimal gcGetLiquidityValue(Sys.Data.ClientInfo oClientInfo, System.DateTime dtDateFrom, System.DateTime dtDateTo, Calculation oParameter)
        {
            string sTable = "tdBookingJournalCostAcc";
            string sField = "SUM(DebitAmountInternal)";
            string sClause = string.Empty;
            if (!oParameter.AllDivisions)
                sClause = sClause.gsClauseAnd("DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
            // With no start date, only the exclusive upper bound on BookingDate applies, so all
            // earlier bookings are included.
            if (dtDateFrom != System.DateTime.MinValue)
                sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "BookingDate>=" + dtDateFrom.gs2Sql());
            sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "BookingDate<" + dtDateTo.gs2Sql());

            return Sys.Data.DataMethods.gcGetDBValue(oClientInfo, sField, sTable, sClause);
        }
    }
}
