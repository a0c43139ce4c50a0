/*
 * Estimates the outstanding value of open purchase orders whose delivery date falls in a liquidity
 * interval.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using System;

namespace dorrador.BusinessTasks.Accounting.AccountingLiquidity
{
    public class ChargeableOrders : BaseLiquidityMethod
    {
        public override decimal gcGetLiquidityValue(ClientInfo oClientInfo, DateTime dtDateFrom, DateTime dtDateTo, Calculation oParameter)
        {
            FastString fsTables = new FastString();
            fsTables.bAppend("tdPurchaseOrders INNER JOIN tdPurchaseOrderPos INNER JOIN tdPurchaseOrderMainPos");
            fsTables.bAppend(" ON tdPurchaseOrderMainPos.InitialOrderID=tdPurchaseOrderPos.OrderID AND tdPurchaseOrderPos.MainPosID=tdPurchaseOrderMainPos.MainPositionID");
            fsTables.bAppend(" ON tdPurchaseOrders.OrderID=tdPurchaseOrderMainPos.InitialOrderID");
            fsTables.bAppend(" LEFT JOIN tdPurchaseOrderPayments p ON p.OrderID=tdPurchaseOrders.OrderID AND p.IsDefault=-1");

            // Prices each main position's quantity difference State2-State3 at the position's
            // per-unit internal turnover. For example, State2 10 and State3 4 with turnover 500
            // over base quantity 10 give 6 × 50 = 300.
            string sSelect = "SUM(((tdPurchaseOrderMainPos.State2-tdPurchaseOrderMainPos.State3)*tdPurchaseOrderPos.InternalTurnover/tdPurchaseOrderPos.BaseQuantity)";
            string sWhere = "tdPurchaseOrders.Completed=0 AND tdPurchaseOrderPos.BaseQuantity<>0";
            sWhere += " AND tdPurchaseOrderMainPos.State2>tdPurchaseOrderMainPos.State3 AND tdPurchaseOrderMainPos.Completed2=0";
            if (!oParameter.AllDivisions)
                sWhere = sWhere.gsClauseAnd("tdPurchaseOrders.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
            // Zahlungsbedingung
            var sCol = "tdPurchaseOrders.DeliveryDate";
            // gsGetPaymentCoefficient returns an SQL fragment that continues the amount expression
            // inside SUM. Because sCol is passed by ref, it may also change which date column the
            // interval filter uses.
            string sPaymentCondition = gsGetPaymentCoefficient(ref sCol, "p", oParameter.PaymentCondition);
            sSelect = sSelect + sPaymentCondition + ")";
            // The interval includes its start and excludes its end; a start of DateTime.MinValue
            // removes the lower bound.
            if (dtDateFrom != DateTime.MinValue)
                sWhere = DataTools.gsClauseAnd(sWhere, sCol + ">=" + DataTools.gsDate2Sql(dtDateFrom));
            sWhere = DataTools.gsClauseAnd(sWhere, sCol + "<" + DataTools.gsDate2Sql(dtDateTo));
            return DataMethods.gcGetDBValue(oClientInfo, sSelect, fsTables.sString, sWhere);
        }
    }
}
