/*
 * Computes the weighted value of uncompleted sales opportunities whose (possibly payment-shifted)
 * date falls in the window. Each opportunity's internal order sum is scaled by its rating
 * percentage, by its sales phase percentage, and by a payment coefficient fragment. All of this is
 * summed in one database query.
 */
#region Using Directives

using System;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.BusinessTasks.Sales.Orders;
#endregion

namespace dorrador.BusinessTasks.Accounting.AccountingLiquidity
{
    public class SalesOpportunities : BaseLiquidityMethod
    {
        #region Public Methods

        public override decimal gcGetLiquidityValue(ClientInfo oClientInfo, DateTime dtDateFrom, DateTime dtDateTo, Calculation oParameter)
        {
            FastString fsTables = new FastString();
            fsTables.bAppend("tdSalesOpportunities o inner join tdSalesOpportunityRatings r on r.RatingID=o.OpportunityRating ");
            // LEFT JOINs keep opportunities that have no customer, no payment condition or no
            // sales phase. For these, the phase factor falls back to 1 through coalesce.
            fsTables.bAppend("LEFT JOIN tdCustomers c ON o.CustomerID = c.CustomerID LEFT JOIN tdPaymentConditions p ON c.PaymentConditions=p.ConditionID ");
            fsTables.bAppend("LEFT JOIN tdSalesOpportunitySalesPhases sp ON o.SalesPhaseID = sp.PhaseID");

            String sClause = "o.Completed=0";

            if (!oParameter.AllDivisions) sClause = sClause.gsClauseAnd("DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());

            String sDateTableField = "o.OpportunityDate";
            // The call may rewrite sDateTableField through ref and returns a fragment that goes
            // inside the SUM. The date filters therefore have to be built after it, using the
            // possibly changed field.
            String sTableField = BaseLiquidityMethod.gsGetPaymentCoefficient(ref sDateTableField, "p", oParameter.PaymentCondition);

            // Example: OrderSumInternal 10000, RatingValue 50 and PhaseRatingValue 80 give
            // 10000*0.5*0.8=4000. Without a phase the result is 5000.
            String sField = "SUM(o.OrderSumInternal * r.RatingValue/100 * coalesce(sp.PhaseRatingValue/100,1)" + sTableField + ")";

            // The lower bound applies only when a start date is given. The upper bound is
            // exclusive and always applied.
            if (dtDateFrom != DateTime.MinValue) sClause = sClause.gsClauseAnd(sDateTableField + ">=" + DataTools.gsDate2Sql(dtDateFrom));
            sClause = sClause.gsClauseAnd(sDateTableField + "<" + DataTools.gsDate2Sql(dtDateTo));

            return DataMethods.gcGetDBValue(oClientInfo, sField, fsTables.sString, sClause, decimal.Zero, PublicEnums.wfEnumDataSources.wfDataSourceData);
        }

        #endregion // Public Methods 
    }
}
