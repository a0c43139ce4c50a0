/*
 * Sums purchase orders of financially relevant types that are not yet transferred to accounting,
 * negated as outflows. For each row, the sum is converted to the internal currency at its booking
 * date when its currency differs. The orders come from a derived table that unites orders with a
 * pending transfer record and orders with no transfer record at all.
 */
#region using

using System;
using System.Text;
using dorrador.Sys.Main;
using dorrador.Sys.Data;

using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;
#endregion

namespace dorrador.BusinessTasks.Accounting.AccountingLiquidity
{
    public class SupplierTransferredAccounts : BaseLiquidityMethod
    {
        public override decimal gcGetLiquidityValue(ClientInfo oClientInfo, DateTime dtDateFrom, DateTime dtDateTo, Calculation oParameter)
        {
            StringBuilder tables = new StringBuilder();

            // First branch: orders whose transfer record has status 0 or 2. The division filter
            // sits in the join so it restricts the transfer records.
            tables.Append("(select o.OrderSum,o.OrderType,o.SupplierID,o.CurrUnit,o.CurrRate,o.BookingDate,o.DivisionNr,o.OrderID from");
            tables.Append(" tdPurchaseOrders o INNER JOIN tdTransferAccounting ta");
            tables.Append(" ON o.OrderID=ta.ItemID AND ta.ItemType=2 AND ta.TransferStatus IN (0,2)");
            if (!oParameter.AllDivisions)
                tables.Append(" AND ta.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());

            tables.Append(" UNION ALL ");

            // Second branch: orders without any transfer record of item type 2.
            tables.Append("select o.OrderSum,o.OrderType,o.SupplierID,o.CurrUnit,o.CurrRate,o.BookingDate,o.DivisionNr,o.OrderID from");
            tables.Append(" tdPurchaseOrders o LEFT JOIN tdTransferAccounting ta ON o.OrderID=ta.ItemID AND ta.ItemType=2");
            tables.Append(" WHERE ta.ItemID is null) o");

            // Fincancials<>0 drops non-financial order types, so SIGN below is either 1 or -1.
            tables.Append(" INNER JOIN tdPurchaseOrderTypes t ON o.OrderType=t.OrderType AND t.Fincancials<>0");
            tables.Append(" LEFT JOIN tdPurchaseOrderPayments p ON p.OrderID=o.OrderID AND p.IsDefault=-1");

            String clause = String.Empty;

            if (!oParameter.AllDivisions) clause = clause.gsClauseAnd("o.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());

            String sDateTableField = "o.BookingDate";
            // Must precede the date filters, because it may rewrite sDateTableField through ref.
            String sTableField = BaseLiquidityMethod.gsGetPaymentCoefficient(ref sDateTableField, "p", oParameter.PaymentCondition);

            // Example: OrderSum 1000 with Fincancials 1 gives -1000, while a negative Fincancials
            // gives +1000.
            String fields = "(-o.OrderSum*SIGN(t.Fincancials)";
            fields = fields + sTableField + ") as OrderSum,o.CurrUnit,o.CurrRate,o.BookingDate";

                
            if (dtDateFrom != DateTime.MinValue) clause = clause.gsClauseAnd(sDateTableField + ">=" + DataTools.gsDate2Sql(dtDateFrom));
            clause = clause.gsClauseAnd(sDateTableField + "<" + DataTools.gsDate2Sql(dtDateTo));

            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, fields, tables.ToString(), clause, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            // The currency comparison ignores case. Rows in other currencies are converted with
            // their stored rate and booking date.
            String sCurrency = Currencies.gsCurrUnitInternal(oClientInfo, -1);
            Decimal dcValue = decimal.Zero;
            while (!rs.EOF)
            {
                if (String.Equals(sCurrency, rs["CurrUnit"].sValue, StringComparison.CurrentCultureIgnoreCase))
                    dcValue += rs["OrderSum"].cValue;
                else
                    dcValue += Currencies.gcCurrConvert(oClientInfo, rs["OrderSum"].cValue, rs["BookingDate"].dtValue, rs["CurrUnit"].sValue,
                    rs["CurrRate"].dValue, sCurrency, 0, true);

                rs.MoveNext();
            }

            return dcValue;
        }
    }
}
