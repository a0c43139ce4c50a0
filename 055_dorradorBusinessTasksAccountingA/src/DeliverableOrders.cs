/*
 * Estimates the open deliverable value of unfinished sales orders due in a liquidity interval, and
 * collects related reference orders. gcGetLiquidityValue gets one row per order with the value of
 * its outstanding quantities. It then reduces each order's amount by the share already covered by
 * its reference orders in number range RA. mGetReferenceOrders applies the same order filter up to
 * the calculation end date and returns the IDs of reference orders in a given number range.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using System;
using System.Collections.Generic;

namespace dorrador.BusinessTasks.Accounting.AccountingLiquidity
{
    public class DeliverableOrders : BaseLiquidityMethod
    {
        public override decimal gcGetLiquidityValue(ClientInfo oClientInfo, DateTime dtDateFrom, DateTime dtDateTo, Calculation oParameter)
        {
            #region AggregateReferenceOrders Logic
            FastString fsTables = new FastString();
            fsTables.bAppend("tdSalesOrders so ");
            fsTables.bAppend("INNER JOIN tdSalesOrderPos sop ON so.OrderID = sop.OrderID ");
            fsTables.bAppend("INNER JOIN tdSalesOrderMainPos somp ON sop.MainPosID = somp.MainPositionID AND somp.InitialOrderID=sop.OrderID ");
            fsTables.bAppend("LEFT JOIN tdSalesOrderPayments p ON p.OrderID=so.OrderID AND p.IsDefault=-1");

            // Values the quantity difference State1-State2 at the per-unit internal turnover. For
            // example, State1 8 and State2 3 with turnover 400 over base quantity 8 give 5 × 50 =
            // 250.
            string sSelect = "SUM((sop.InternalTurnover * (somp.State1-somp.State2)/sop.BaseQuantity)";
            string sWhere = "sop.BaseQuantity<>0 AND so.completed=0 AND somp.State1>somp.State2 AND somp.completed1=0 AND so.OrderID=somp.InitialOrderID";
            if (!oParameter.AllDivisions)
                sWhere = sWhere.gsClauseAnd("so.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
            // Zahlungsbedingung
            var sCol = "sop.DeliveryDate";
            // The payment fragment completes the SUM, and sCol may change to the date column that
            // is filtered on. The interval includes its start and excludes its end.
            string sPaymentCondition = gsGetPaymentCoefficient(ref sCol, "p", oParameter.PaymentCondition);
            sSelect = sSelect + sPaymentCondition + "),so.OrderID";
            if (dtDateFrom != DateTime.MinValue)
                sWhere = DataTools.gsClauseAnd(sWhere, sCol + ">=" + DataTools.gsDate2Sql(dtDateFrom));
            sWhere = DataTools.gsClauseAnd(sWhere, sCol + "<" + DataTools.gsDate2Sql(dtDateTo));
            // The SUM is grouped per so.OrderID, so frs[0] holds the order's amount and frs[1] its
            // ID.
            FastRecordset frs = DataMethods.gfrsGetFastRecordset(oClientInfo, sSelect, fsTables.sString, sWhere, "so.OrderID");
            decimal cValue = 0;
            while (!frs.EOF)
            {
                decimal cOrderSum = frs[0].cValue;
                int lOrderID = frs[1].lValue;
                decimal cCoeff = 1;
                var hOrders = new HashSet<int>();
                // Fills a new set for each order with every order referenced from it, so
                // references from different orders are not mixed.
                BusinessTasks.Sales.Orders.SalesOrderTools.GetAllReferenceOrders(oClientInfo, lOrderID, hOrders);
                if (hOrders.Count > 0)
                {
                    // sWhere is reused for the reference query; the main recordset was already
                    // opened with the interval filter.
                    sWhere = "t.NumberRange='RA'";
                    sWhere += " AND o.OrderID IN (";
                    sWhere += String.Join(",", hOrders);
                    sWhere += ")";
                    //Summe aller referenzauftraege bestimmen
                    decimal cSumOcOrders = DataMethods.gcGetDBValue(oClientInfo, "SUM(sop.InternalTurnover)", "tdSalesOrders o INNER JOIN tdSalesOrderTypes t ON o.OrderType=t.OrderType INNER JOIN tdSalesOrderPos sop ON o.OrderID = sop.OrderID", sWhere);
                    if (cSumOcOrders != 0)
                    {
                        decimal cOrderTurnover = DataMethods.gcGetDBValue(oClientInfo, "SUM(InternalTurnover)", "tdSalesOrderPos", "OrderID=" + lOrderID.ToString());
                        if (cOrderTurnover != 0)
                        {
                            // The coefficient is the part of the order turnover not yet covered by
                            // RA references. For example, 250 referenced out of 1000 gives 0.75,
                            // so an open 400 counts as 300. If the result falls outside 0 to 1,
                            // such as -0.2 when 1200 is referenced, the full amount is kept.
                            cCoeff = 1 - (cSumOcOrders / cOrderTurnover);
                            if (cCoeff > 1 || cCoeff < 0)
                                cCoeff = 1;
                        }
                    }
                }
                cValue += cOrderSum * cCoeff;
                frs.MoveNext();
            }
            return cValue;
            #endregion
        }
        /// <summary>
        /// Returns the IDs of orders in number range sNumberRange that are referenced from open
        /// deliverable orders due before oParameter.EndDate. The HashSet keeps a reference only
        /// once when several orders share it.
        /// </summary>
        internal static HashSet<int> mGetReferenceOrders(ClientInfo oClientInfo, Calculation oParameter, string sNumberRange)
        {
            FastString fsTables = new FastString();
            fsTables.bAppend("tdSalesOrders so ");
            fsTables.bAppend("INNER JOIN tdSalesOrderPos sop ON so.OrderID = sop.OrderID ");
            fsTables.bAppend("INNER JOIN tdSalesOrderMainPos somp ON sop.MainPosID = somp.MainPositionID AND somp.InitialOrderID=sop.OrderID ");
            fsTables.bAppend("LEFT JOIN tdSalesOrderPayments p ON p.OrderID=so.OrderID AND p.IsDefault=-1");

            string sSelect = "so.OrderID";
            // Unlike the value query, this one excludes positions with zero internal turnover and
            // has no lower date bound.
            string sWhere = "sop.BaseQuantity<>0 AND sop.InternalTurnover<>0 AND so.completed=0 AND somp.State1>somp.State2 AND somp.completed1=0 AND so.OrderID=somp.InitialOrderID";
            if (!oParameter.AllDivisions)
                sWhere = sWhere.gsClauseAnd("so.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
            // Zahlungsbedingung
            var sCol = "sop.DeliveryDate";
            // Called so that the end-date filter uses the same date column, sCol, as the value
            // calculation.
            string sPaymentCondition = gsGetPaymentCoefficient(ref sCol, "p", oParameter.PaymentCondition);
            sWhere = DataTools.gsClauseAnd(sWhere, sCol + "<" + DataTools.gsDate2Sql(oParameter.EndDate));
            FastRecordset frs = DataMethods.gfrsGetFastRecordset(oClientInfo, sSelect, fsTables.sString, sWhere, sSelect);
            var hResult = new HashSet<int>();
            while (!frs.EOF)
            {
                int lOrderID = frs[0].lValue;
                var hOrders = new HashSet<int>();
                BusinessTasks.Sales.Orders.SalesOrderTools.GetAllReferenceOrders(oClientInfo, lOrderID, hOrders);
                if (hOrders.Count > 0)
                {
                    // The number range goes through gs2Sql before it enters the condition.
                    sWhere = "t.NumberRange=" + sNumberRange.gs2Sql();
                    sWhere += " AND OrderID IN (";
                    sWhere += String.Join(",", hOrders);
                    sWhere += ")";
                    FastRecordset frsRefOrders = DataMethods.gfrsGetFastRecordset(oClientInfo, "OrderID", "tdSalesOrders o INNER JOIN tdSalesOrderTypes t ON o.OrderType=t.OrderType", sWhere);
                    // nun in hResult einfuegen
                    while (!frsRefOrders.EOF)
                    {
                        hResult.Add(frsRefOrders[0].lValue);
                        frsRefOrders.MoveNext();
                    }
                }
                frs.MoveNext();
            }
            return hResult;
        }
    }
}
