/*
 * Values open, chargeable sales order positions: the quantity ordered but not yet covered (State2
 * minus State3) priced at the position's unit turnover. The values are grouped per order, and each
 * order's sum is then reduced by the share already billed through referenced orders in number
 * range 'RA'. mGetReferenceOrders applies the same position filter with only an upper date bound.
 * It collects the IDs of referenced orders in a given number range, without computing values.
 */
using System;
using System.Collections.Generic;

using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.BusinessTasks.Sales.Orders;



namespace dorrador.BusinessTasks.Accounting.AccountingLiquidity
{
    public class SalesOrdersChargeableOrders : BaseLiquidityMethod
    {
        #region Public Methods
        /// <summary>
        /// Queries one summed row per order, then walks the rows and multiplies each sum by an
        /// order-specific coefficient before accumulating.
        /// </summary>
        public override decimal gcGetLiquidityValue(ClientInfo oClientInfo, DateTime dtDateFrom, DateTime dtDateTo, Calculation oParameter)
        {
            FastString fsTables = new FastString();

            fsTables.bAppend("tdSalesOrders so ");
            fsTables.bAppend("INNER JOIN tdSalesOrderPos sop ON so.OrderID = sop.OrderID ");
            fsTables.bAppend("INNER JOIN tdSalesOrderMainPos somp ON sop.MainPosID = somp.MainPositionID ");
            fsTables.bAppend("INNER JOIN tdSalesOrderTypes sot ON so.OrderType = sot.OrderType ");
            fsTables.bAppend("LEFT JOIN tdSalesOrderPayments p ON p.OrderID=so.OrderID AND p.IsDefault=-1");

            // Unit turnover times open quantity. The SUM is left open so that the payment
            // coefficient fragment can be appended before it is closed, and OrderID is added as
            // the second column.
            String sField = "SUM((somp.State2 - somp.State3) * sop.InternalTurnover / sop.BaseQuantity";
            FastString sbClause = new FastString();

            // BaseQuantity<>0 protects the division, and State2>State3 keeps only positions with a
            // positive open quantity.
            sbClause.bAppend("so.Completed=0 AND somp.Completed2=0 AND sop.BaseQuantity <> 0 AND somp.State2 > somp.State3");
            sbClause.bAppend(" AND sot.StateOutput IN (2,3)");
            // Excludes positions that are referenced by a position of a financially relevant order
            // type covering at least their full base quantity.
            sbClause.bAppend(" AND NOT EXISTS (SELECT OrderPosID");
            sbClause.bAppend(" FROM tdSalesOrderPos sop2");
            sbClause.bAppend(" INNER JOIN tdSalesOrders so2 ON sop2.OrderID=so2.OrderID");
            sbClause.bAppend(" INNER JOIN tdSalesOrderTypes sot2 ON so2.OrderType=sot2.OrderType");
            sbClause.bAppend(" WHERE sop2.ReferencePosID=sop.OrderPosID AND sop2.BaseQuantity>=sop.BaseQuantity AND sot2.Fincancials<>0)");

            if (!oParameter.AllDivisions)
            {
                sbClause.bAppend(" AND so.DivisionNr=");
                sbClause.bAppend(oClientInfo.oClientProperties.lDivisionNr);
            }

            String sDateTableField = "sop.DeliveryDate";
            // Must run before the date clause is built, because it may replace sDateTableField
            // through ref.
            String sTableField = BaseLiquidityMethod.gsGetPaymentCoefficient(ref sDateTableField, "p", oParameter.PaymentCondition);

            sField = sField + sTableField + "),so.OrderID";

            String sClause = String.Empty;

            if (dtDateFrom != DateTime.MinValue)
            {
                sClause = sDateTableField + ">=" + DataTools.gsDate2Sql(dtDateFrom);
            }

            sClause = sClause.gsClauseAnd(sDateTableField + "<" + DataTools.gsDate2Sql(dtDateTo));

            // Grouping by so.OrderID yields one row per order: column 0 holds the summed open
            // value and column 1 the order ID.
            FastRecordset frsBooking = DataMethods.gfrsGetFastRecordset(oClientInfo, sField, fsTables.sString,
                sbClause.sString.gsClauseAnd(sClause), "so.OrderID", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            Decimal dcValue = decimal.Zero;

            while (!frsBooking.EOF)
            {
                Decimal dcSum = frsBooking[0].cValue;
                Int32 lOrderID = frsBooking[1].lValue;

                //Refrenz prüfen, wenn nein dann 100% offen
                Decimal dcCoefficient1 = decimal.One;

                // A new set for each order, so references from one order do not leak into the
                // next.
                HashSet<int> setOrders = new HashSet<int>();
                SalesOrderTools.GetAllReferenceOrders(oClientInfo, lOrderID, setOrders);

                // With no referenced orders, the coefficient stays 1 and the whole open sum
                // counts.
                if (setOrders.Count > 0)
                {
                    String sWhere = "t.NumberRange='RA'";
                    sWhere += " AND o.OrderID IN (";
                    sWhere += String.Join(",", setOrders);
                    sWhere += ")";

                    // Sums the internal turnover of all referenced orders in number range 'RA'.
                    Decimal dcDeliveryNoteValue = DataMethods.gcGetDBValue(oClientInfo, "SUM(sop.InternalTurnover)", "tdSalesOrders o INNER JOIN tdSalesOrderTypes t ON o.OrderType=t.OrderType INNER JOIN tdSalesOrderPos sop ON o.OrderID = sop.OrderID",
                        sWhere, decimal.Zero, PublicEnums.wfEnumDataSources.wfDataSourceData);

                    if (dcDeliveryNoteValue != decimal.Zero)
                    {
                        // The total turnover of every position of the order, not just the open
                        // ones, is the base of the ratio.
                        Decimal dcOrderSum = DataMethods.gcGetDBValue(oClientInfo, "SUM(InternalTurnover)", "tdSalesOrderPos", "OrderID=" + lOrderID.ToString(), decimal.Zero, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (dcOrderSum != decimal.Zero)
                        {
                            // Example: RA value 250 and order sum 1000 give 1-250/1000=0.75, so an
                            // open sum of 400 contributes 300.
                            dcCoefficient1 = decimal.One - dcDeliveryNoteValue / dcOrderSum;
                            // A ratio outside 0..1 occurs when the RA value exceeds the order sum
                            // or has the opposite sign. The coefficient then falls back to 1.
                            if (dcCoefficient1 > decimal.One || dcCoefficient1 < decimal.Zero)
                                dcCoefficient1 = decimal.One;
                        }
                    }
                }

                dcValue += dcSum * dcCoefficient1;

                frsBooking.MoveNext();
            }

            return dcValue;
        }
        #endregion // Public Methods

        /// <summary>
        /// Returns the distinct IDs of orders in sNumberRange that are referenced by any order with
        /// open chargeable positions. The filter matches the valuation query, plus
        /// InternalTurnover&lt;&gt;0. The period ends at oParameter.EndDate, with no lower bound.
        /// </summary>
        internal static HashSet<int> mGetReferenceOrders(ClientInfo oClientInfo, Calculation oParameter, String sNumberRange)
        {
            //Erst mal alle holen die liefern
            FastString fsTables = new FastString();

            fsTables.bAppend("tdSalesOrders so ");
            fsTables.bAppend("INNER JOIN tdSalesOrderPos sop ON so.OrderID = sop.OrderID ");
            fsTables.bAppend("INNER JOIN tdSalesOrderMainPos somp ON sop.MainPosID = somp.MainPositionID ");
            fsTables.bAppend("INNER JOIN tdSalesOrderTypes sot ON so.OrderType = sot.OrderType ");
            fsTables.bAppend("LEFT JOIN tdSalesOrderPayments p ON p.OrderID=so.OrderID AND p.IsDefault=-1");

            String sField = "so.OrderID";
            FastString sbClause = new FastString();

            sbClause.bAppend("so.Completed=0 AND sop.InternalTurnover<>0 AND somp.Completed2=0 AND sop.BaseQuantity <> 0 AND somp.State2 > somp.State3");
            sbClause.bAppend(" AND sot.StateOutput IN (2,3)");
            sbClause.bAppend(" AND NOT EXISTS (SELECT OrderPosID");
            sbClause.bAppend(" FROM tdSalesOrderPos sop2");
            sbClause.bAppend(" INNER JOIN tdSalesOrders so2 ON sop2.OrderID=so2.OrderID");
            sbClause.bAppend(" INNER JOIN tdSalesOrderTypes sot2 ON so2.OrderType=sot2.OrderType");
            sbClause.bAppend(" WHERE sop2.ReferencePosID=sop.OrderPosID AND sop2.BaseQuantity>=sop.BaseQuantity AND sot2.Fincancials<>0)");

            if (!oParameter.AllDivisions)
            {
                sbClause.bAppend(" AND so.DivisionNr=");
                sbClause.bAppend(oClientInfo.oClientProperties.lDivisionNr);
            }

            String sDateTableField = "sop.DeliveryDate";
            // Called only for its effect on sDateTableField, which the end-date filter below uses.
            String sTableField = BaseLiquidityMethod.gsGetPaymentCoefficient(ref sDateTableField, "p", oParameter.PaymentCondition);

            sbClause.bAppend(" AND ");
            sbClause.bAppend(sDateTableField);
            sbClause.bAppend("<");
            sbClause.bAppend(DataTools.gsDate2Sql(oParameter.EndDate));

            // Rows are not grouped, so an order appears once per matching position. The HashSet
            // absorbs the repeated IDs this produces.
            FastRecordset frsBooking = DataMethods.gfrsGetFastRecordset(oClientInfo, sField, fsTables.sString,
                sbClause.sString, sField, "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            sbClause = null;

            HashSet<int> setResult = new HashSet<int>();

            while (!frsBooking.EOF)
            {
                HashSet<int> setOrders = new HashSet<int>();
                SalesOrderTools.GetAllReferenceOrders(oClientInfo, frsBooking[0].lValue, setOrders);

                if (setOrders.Count > 0)
                {
                    // The number range is passed through gs2Sql before being embedded in the
                    // filter.
                    String sWhere = "t.NumberRange=" + sNumberRange.gs2Sql();
                    sWhere += " AND OrderID IN (";
                    sWhere += String.Join(",", setOrders);
                    sWhere += ")";

                    FastRecordset frsOrdersReferenced = DataMethods.gfrsGetFastRecordset(oClientInfo, "OrderID", "tdSalesOrders o INNER JOIN tdSalesOrderTypes t ON o.OrderType=t.OrderType",
                        sWhere, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    while (!frsOrdersReferenced.EOF)
                    {
                        setResult.Add(frsOrdersReferenced[0].lValue);
                        frsOrdersReferenced.MoveNext();
                    }
                }

                frsBooking.MoveNext();
            }

            return setResult;

        }
    }
}
