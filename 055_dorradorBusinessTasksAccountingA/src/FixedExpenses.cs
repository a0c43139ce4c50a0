/*
 * Sums Quantity × ValuationPrice over project order positions whose project date falls in the
 * range. There is no division filter.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
namespace dorrador.BusinessTasks.Accounting.AccountingLiquidity
{
    public class FixedExpenses : BaseLiquidityMethod
    {
        public override decimal gcGetLiquidityValue(Sys.Data.ClientInfo oClientInfo, System.DateTime dtDateFrom, System.DateTime dtDateTo, Calculation oParameter)
        {
            // PosValue picks the date basis: 0 uses the project start and falls back to the end,
            // and any other value uses the end and falls back to the start.
            int alType = DataTypeFunctions.glCInt(oParameter.PosValue);
            string sdate;
            if (alType == 0)
            {
                sdate = "COALESCE(p.StartDate,p.EndDate)";
            }
            else
                sdate = "COALESCE(p.EndDate,p.StartDate)";

            string sClause = string.Empty;
            // A missing start date leaves only the exclusive upper bound.
            if (dtDateFrom != System.DateTime.MinValue)
                sClause = sClause.gsClauseAnd(sdate + ">=" + dtDateFrom.gs2Sql());
            sClause = sClause.gsClauseAnd(sdate + "<" + dtDateTo.gs2Sql());

            return DataMethods.gcGetDBValue(oClientInfo, "SUM(Quantity*ValuationPrice)", "tdProjectOrderPos op INNER JOIN tdProjects p ON op.ProjectID=p.ProjectID", sClause);

        }
    }
}
