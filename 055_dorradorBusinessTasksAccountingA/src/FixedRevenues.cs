/*
 * Sums Quantity × Price over project order positions whose project date falls in the range. Only
 * positions with UseInCalc set to -1 and not yet calculated count.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
namespace dorrador.BusinessTasks.Accounting.AccountingLiquidity
{
    public class FixedRevenues : BaseLiquidityMethod
    {
        public override decimal gcGetLiquidityValue(Sys.Data.ClientInfo oClientInfo, System.DateTime dtDateFrom, System.DateTime dtDateTo, Calculation oParameter)
        {
            // PosValue picks the date basis: 0 means start date first, any other value means end
            // date first, each falling back to the other when null.
            int alType = DataTypeFunctions.glCInt(oParameter.PosValue);
            string sdate;
            if (alType == 0)
            {
                sdate = "COALESCE(p.StartDate,p.EndDate)";
            }
            else
                sdate = "COALESCE(p.EndDate,p.StartDate)";

            // IsCalculated may be NULL or 0 for a position to count.
            string sClause = "op.UseInCalc=-1 and (op.IsCalculated IS NULL OR op.IsCalculated=0)";
            if (dtDateFrom != System.DateTime.MinValue)
                sClause = sClause.gsClauseAnd(sdate + ">=" + dtDateFrom.gs2Sql());
            sClause = sClause.gsClauseAnd(sdate + "<" + dtDateTo.gs2Sql());

            return DataMethods.gcGetDBValue(oClientInfo, "SUM(Quantity*Price)", "tdProjectOrderPos op INNER JOIN tdProjects p ON op.ProjectID=p.ProjectID", sClause);

        }
    }
}
