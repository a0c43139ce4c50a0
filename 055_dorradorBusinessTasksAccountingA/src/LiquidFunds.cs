/*
 * Computes the movement on the liquid-funds accounts from the booking journal over a date range,
 * as debit minus credit plus carry. It only considers impersonal accounts flagged IsFavorite=-1
 * with AccountType 4.
 */
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Accounting.AccountingLiquidity
{
    public class LiquidFunds : BaseLiquidityMethod
    {
        public override decimal gcGetLiquidityValue(Sys.Data.ClientInfo oClientInfo, System.DateTime dtDateFrom, System.DateTime dtDateTo, Calculation oParameter)
        {
            // Unlike the other journal-based methods, a missing start date gives 0 here instead of
            // an open-ended range.
            if (dtDateFrom == System.DateTime.MinValue)
                return 0;

            string sTable = "tdBookingJournalPos j INNER JOIN tdImpersonalAccounts ia ON j.Accountid=ia.Accountid";

            // The ia.AccountType condition filters the impersonal account master, while the
            // j.AccountType condition filters the journal lines.
            string sClause = "ia.IsFavorite=-1 AND ia.AccountType=4 AND j.AccountType=1";
            if (!oParameter.AllDivisions)
                sClause = sClause.gsClauseAnd("j.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());

            sClause = sClause.gsClauseAnd("j.BookingDate>=" + dtDateFrom.gs2Sql());
            sClause = sClause.gsClauseAnd("j.BookingDate<" + dtDateTo.gs2Sql());

            // Three queries with the same clause; for example debit 1000, credit 300 and carry 50
            // give 750.
            decimal cValueDebit = Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "SUM(j.DebitAmountInternal)", sTable, sClause);
            decimal cValueCredit = Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "SUM(j.CreditAmountInternal)", sTable, sClause);
            decimal cValueCarry = Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "SUM(j.BalanceCarryInternal)", sTable, sClause);

            return cValueDebit - cValueCredit + cValueCarry;

        }
    }
}
