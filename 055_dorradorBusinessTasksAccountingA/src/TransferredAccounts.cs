/*
 * Base for transfer-based liquidity methods. It selects transfer records with status 0 or 2 joined
 * to a subclass-supplied order table, and sums each order's value signed by its type's StateOutput
 * with the payment coefficient fragment. Sums in foreign currencies are converted per row to the
 * internal currency.
 */
using System;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Accounting.AccountingLiquidity
{
    public abstract class TransferredAccounts : BaseLiquidityMethod
    {
        /// <summary>
        /// Join fragment placed after INNER JOIN. It must include its ON condition to ta and define
        /// the aliases o, t and c that the fields and payment join use.
        /// </summary>
        public abstract String Table { get; }

        public override decimal gcGetLiquidityValue(ClientInfo oClientInfo, DateTime dtDateFrom, DateTime dtDateTo, Calculation oParameter)
        {
            FastString fsTables = new FastString();

            fsTables.bAppend("tdTransferAccounting ta");
            fsTables.bAppend(" INNER JOIN ");
            fsTables.bAppend(Table);
            fsTables.bAppend(" LEFT JOIN tdPaymentConditions p ON c.PaymentConditions=p.ConditionID");

            String sClause = "ta.TransferStatus IN (0,2)";

            if (!oParameter.AllDivisions) sClause = sClause.gsClauseAnd("ta.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());

            String sDateTableField = "o.BookingDate";
            String sTableField = BaseLiquidityMethod.gsGetPaymentCoefficient(ref sDateTableField, "p", oParameter.PaymentCondition);

            // SIGN(t.StateOutput) makes the order sum count positive, negative or zero according
            // to the order type.
            String fields = "(o.OrderSum*SIGN(t.StateOutput)";
            fields = fields + sTableField + ") as OrderSum,o.CurrUnit,o.CurrRate,o.BookingDate";

            // The date filters use the field as possibly rewritten by gsGetPaymentCoefficient. The
            // end date is exclusive.
            if (dtDateFrom != DateTime.MinValue) sClause = sClause.gsClauseAnd(sDateTableField + ">=" + DataTools.gsDate2Sql(dtDateFrom));
            sClause = sClause.gsClauseAnd(sDateTableField + "<" + DataTools.gsDate2Sql(dtDateTo));

            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, fields, fsTables.sString, sClause, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Rows already in this currency are added unchanged. Others are converted at their
            // booking date and stored rate.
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
