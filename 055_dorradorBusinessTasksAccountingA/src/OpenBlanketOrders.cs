/*
 * Sums the positive order values of blanket orders that are not completed and whose estimated
 * payment date falls in the range. Subclasses supply the tables, which must expose alias so, and
 * the value expression.
 */
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Accounting.AccountingLiquidity
{
    public abstract class OpenBlanketOrders : BaseLiquidityMethod
    {
        public abstract string Tables { get; }
        public abstract string Field { get; }

        public override decimal gcGetLiquidityValue(Sys.Data.ClientInfo oClientInfo, System.DateTime dtDateFrom, System.DateTime dtDateTo, Calculation oParameter)
        {
            string sClause = "so.OrderCompleted=0";
            if (!oParameter.AllDivisions)
                sClause = sClause.gsClauseAnd("so.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());

            // The estimated payment date is the midpoint between OrderDateFrom and OrderDateTo,
            // with whole-day integer division; for example a 9-day span gives an offset of 4. When
            // the midpoint is NULL it falls back to either date, then to the database's current
            // date.
            string sPaymentDate = "COALESCE(DATEADD(dd,(DATEDIFF(dd,OrderDateFrom,OrderDateTo))/2,OrderDateFrom),OrderDateFrom,OrderDateTo,GETDATE())";

            if (dtDateFrom != System.DateTime.MinValue)
                sClause = DataTools.gsClauseAnd(sClause, sPaymentDate + ">=" + DataTools.gsDate2Sql(dtDateFrom));
            sClause = DataTools.gsClauseAnd(sClause, sPaymentDate + "<" + DataTools.gsDate2Sql(dtDateTo));

            // Only the first selected column is read, so Field must yield the order value as its
            // first expression.
            FastRecordset oRS = DataMethods.gfrsGetFastRecordset(oClientInfo, Field, Tables, sClause);

            decimal cValue = 0;
            while (!oRS.EOF)
            {
                decimal cOrderValue = oRS[0].cValue;
                // Zero and negative order values are skipped rather than netted against positive
                // ones.
                if (cOrderValue > 0)
                    cValue += oRS[0].cValue;

                oRS.MoveNext();
            }
            return cValue;
        }

    }
}
