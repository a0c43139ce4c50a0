/*
 * Sums budgeted turnover from a product budget table whose rows are keyed by accounting period
 * rather than by date. Subclasses supply the table and the period column. The date range is turned
 * into period numbers via glDate2Period, and the upper period is exclusive.
 */
using System;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Accounting.AccountingLiquidity
{
    public abstract class BudgetProducts : BaseLiquidityMethod
    {
        /// <summary>
        /// Table queried by gcGetLiquidityValue, and the period column compared against the
        /// converted dates.
        /// </summary>
        public abstract string Tables { get; }
        public abstract string Field { get; }

        public override decimal gcGetLiquidityValue(Sys.Data.ClientInfo oClientInfo, System.DateTime dtDateFrom, System.DateTime dtDateTo, Calculation oParameter)
        {
            string sField = "SUM(TurnoverBudget)";
            string sClause = string.Empty;
            if (!oParameter.AllDivisions)
                sClause = sClause.gsClauseAnd("DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
            // With no start date, every period before the end period counts.
            if (dtDateFrom != DateTime.MinValue)
            {
                int lPeriodFrom = Sys.Main.Period.glDate2Period(oClientInfo, dtDateFrom);
                sClause = Sys.Data.DataTools.gsClauseAnd(sClause, Field + ">=" + lPeriodFrom.ToString());
            }
            int lPeriodTo = Sys.Main.Period.glDate2Period(oClientInfo, dtDateTo);
            sClause = Sys.Data.DataTools.gsClauseAnd(sClause, Field + "<" + lPeriodTo.ToString());

            return Sys.Data.DataMethods.gcGetDBValue(oClientInfo, sField, Tables, sClause);

        }
    }
}
