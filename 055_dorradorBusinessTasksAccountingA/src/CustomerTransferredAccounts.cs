/*
 * Sums the amounts of financially relevant sales orders for liquidity, in the internal currency.
 * gcGetLiquidityValue covers orders whose date column falls in an interval and that are either
 * waiting in the accounting transfer with status 0 or 2, or have no transfer record at all.
 * mcGetLiquidityValue sums a given list of type 24 orders without a date filter. Both methods flip
 * OrderSum by the sign of the order type's Fincancials and convert foreign-currency rows one at a
 * time.
 */
using System;
using System.Linq;
using System.Text;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Accounting.AccountingLiquidity
{
    public class CustomerTransferredAccounts : BaseLiquidityMethod
    {
        public override decimal gcGetLiquidityValue(ClientInfo oClientInfo, DateTime dtDateFrom, DateTime dtDateTo, Calculation oParameter)
        {
            StringBuilder SB = new StringBuilder();
            // The derived table o combines orders that have an ItemType 1 transfer row with status
            // 0 or 2 and orders that have no ItemType 1 transfer row at all.
            SB.Append("(select o.OrderID,o.OrderSum,o.OrderType,o.CustomerID,o.CurrUnit,o.CurrRate,o.BookingDate,o.DivisionNr from");
            SB.Append(" tdSalesOrders o INNER JOIN tdTransferAccounting ta");
            SB.Append(" ON o.OrderID=ta.ItemID AND ta.ItemType=1 AND ta.TransferStatus IN (0,2)");
            if (!oParameter.AllDivisions)
                SB.Append(" AND ta.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
            SB.Append(" UNION ALL ");
            SB.Append("select o.OrderID,o.OrderSum,o.OrderType,o.CustomerID,o.CurrUnit,o.CurrRate,o.BookingDate,o.DivisionNr from");
            SB.Append(" tdSalesOrders o LEFT JOIN tdTransferAccounting ta ON o.OrderID=ta.ItemID AND ta.ItemType=1");
            SB.Append(" WHERE ta.ItemID is null) o");
            SB.Append(" INNER JOIN tdSalesOrderTypes t ON o.OrderType=t.OrderType AND t.Fincancials<>0");
            SB.Append(" LEFT JOIN tdSalesOrderPayments p ON p.OrderID=o.OrderID AND p.IsDefault=-1");

            string sWhere = string.Empty;
            if (!oParameter.AllDivisions)
                sWhere = sWhere.gsClauseAnd("o.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
            // Zahlungsbedingung
            var sCol = "o.BookingDate";
            string sPaymentCondition = gsGetPaymentCoefficient(ref sCol, "p", oParameter.PaymentCondition);
            // With a positive Fincancials, OrderSum 100 becomes -100, and with a negative one it
            // becomes +100, before the payment fragment is applied.
            string sSelect = "(-o.OrderSum*SIGN(t.Fincancials)";
            sSelect = sSelect + sPaymentCondition + ") as OrderSum,o.CurrUnit,o.CurrRate,o.BookingDate,o.OrderID";
            if (dtDateFrom != DateTime.MinValue)
                sWhere = DataTools.gsClauseAnd(sWhere, sCol + ">=" + DataTools.gsDate2Sql(dtDateFrom));
            sWhere = DataTools.gsClauseAnd(sWhere, sCol + "<" + DataTools.gsDate2Sql(dtDateTo));
            Recordset rec = DataMethods.grsGetDBRecordset(oClientInfo, sSelect, SB.ToString(), sWhere);

            string sCurrUnit = Currencies.gsCurrUnitInternal(oClientInfo, -1);
            decimal cTotal = 0;
            while (!rec.EOF)
            {
                // Rows already in the internal currency, compared without regard to case, are
                // added as they are. Other rows go through gcCurrConvert using the booking date
                // and the row's stored rate.
                if (string.Equals(sCurrUnit, rec["CurrUnit"].sValue, StringComparison.CurrentCultureIgnoreCase))
                    cTotal += rec["OrderSum"].cValue;
                else
                    cTotal += Currencies.gcCurrConvert(oClientInfo, rec["OrderSum"].cValue, rec.get_Fields("BookingDate").dtValue, rec["CurrUnit"].sValue, rec["CurrRate"].dValue, sCurrUnit, 0, true);
                rec.MoveNext();
            }
            return cTotal;
        }

        /// <summary>
        /// Sums the given comma-separated orders, limited to order type 24 and, unless AllDivisions
        /// is set, to the user's division, with no date filter.
        /// </summary>
        internal static decimal mcGetLiquidityValue(ClientInfo oClientInfo, Calculation oParameter, string sOrderIDs)
        {
            StringBuilder SB = new StringBuilder();
            SB.Append("tdSalesOrders o");
            SB.Append(" INNER JOIN tdSalesOrderTypes t ON o.OrderType=t.OrderType AND t.Fincancials<>0");
            SB.Append(" LEFT JOIN tdSalesOrderPayments p ON p.OrderID=o.OrderID AND p.IsDefault=-1");
            // Each piece is trimmed and turned into an integer by glCInt, so only numbers reach
            // the IN list; for example, "12, 15" becomes "12,15".
            string sSafeOrderIDs = string.Join(",", (sOrderIDs ?? string.Empty).Split(',').Select(s => DataTypeFunctions.glCInt(s.Trim())));
            string sWhere = "o.OrderType=24 AND o.OrderID IN (" + sSafeOrderIDs + ")";
            if (!oParameter.AllDivisions)
                sWhere = sWhere.gsClauseAnd("o.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
            // Zahlungsbedingung
            var sCol = "o.BookingDate";
            string sPaymentCondition = BaseLiquidityMethod.gsGetPaymentCoefficient(ref sCol, "p", oParameter.PaymentCondition);
            string sSelect = "(-o.OrderSum*SIGN(t.Fincancials)" + sPaymentCondition + ") as OrderSum,o.CurrUnit,o.CurrRate,o.BookingDate";
            Recordset rec = DataMethods.grsGetDBRecordset(oClientInfo, sSelect, SB.ToString(), sWhere);
            decimal cTotal = 0;
            // An empty result returns 0 without looking up the internal currency.
            if (!rec.EOF)
            {
                string sCurrUnit = Currencies.gsCurrUnitInternal(oClientInfo, -1);
                while (!rec.EOF)
                {
                    if (string.Equals(sCurrUnit, rec["CurrUnit"].sValue, StringComparison.CurrentCultureIgnoreCase))
                        cTotal += rec["OrderSum"].cValue;
                    else
                        cTotal += Currencies.gcCurrConvert(oClientInfo, rec["OrderSum"].cValue, rec.get_Fields("BookingDate").dtValue, rec["CurrUnit"].sValue, rec["CurrRate"].dValue, sCurrUnit, 0, true);
                    rec.MoveNext();
                }
            }
            return cTotal;
        }
    }
}
