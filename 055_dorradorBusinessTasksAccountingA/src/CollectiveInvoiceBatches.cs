/*
 * Liquidity method that reports 0 for every interval, whatever the parameters or division setting.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using System;

namespace dorrador.BusinessTasks.Accounting.AccountingLiquidity
{
    public class CollectiveInvoiceBatches : BaseLiquidityMethod
    {
        public override decimal gcGetLiquidityValue(ClientInfo oClientInfo, DateTime dtDateFrom, DateTime dtDateTo, Calculation oParameter)
        {
            string sWhere = string.Empty;
            if (!oParameter.AllDivisions)
                sWhere = sWhere.gsClauseAnd("DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
            return 0;
        }
    }
}
