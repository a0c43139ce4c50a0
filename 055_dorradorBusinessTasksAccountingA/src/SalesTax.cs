/*
 * Computes the sales tax balance for a booking period as three parts. The first is tax amounts of
 * tax type 1 minus those of tax type 2, signed by booking side. The second adds surcharge
 * positions, credits to the first total and debits to the second. The third subtracts the net
 * balance booked against VAT impersonal accounts. The same division and date clause is shared by
 * every query.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Eval;

namespace dorrador.BusinessTasks.Accounting.AccountingLiquidity
{
    public class SalesTax : BaseLiquidityMethod
    {
        public override decimal gcGetLiquidityValue(ClientInfo oClientInfo, DateTime dtDateFrom, DateTime dtDateTo, Calculation oParameter)
        {
            String sClause = "";

            if (!oParameter.AllDivisions) sClause = sClause.gsClauseAnd("j.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());

            if (dtDateFrom != DateTime.MinValue) sClause = sClause.gsClauseAnd("j.BookingDate>=" + dtDateFrom.gs2Sql());
            sClause = sClause.gsClauseAnd("j.BookingDate<" + dtDateTo.gs2Sql());

            String sTables = "tdBookingJournalPos j INNER JOIN tdBookingJournalPosTax jt ON j.PosID=jt.JournalPosID";
            // A null debit amount marks a credit-side booking, whose tax counts negative. sField2
            // mirrors this for the credit side.
            String sField = "SUM(CASE WHEN DebitAmountInternal IS NULL THEN - jt.TaxAmountInternal ELSE jt.TaxAmountInternal END)";
            String sField2 = "SUM(CASE WHEN CreditAmountInternal IS NULL THEN - jt.TaxAmountInternal ELSE jt.TaxAmountInternal END)";

            // Prepayment tax and tax key 0 are excluded. Type 1 feeds dcValue and type 2 feeds
            // dcValue1.
            Decimal dcValue = DataMethods.gcGetDBValue(oClientInfo, sField, sTables,
                                sClause.gsClauseAnd("jt.PrePayment=0 AND jt.TaxKey>0 AND jt.TaxType=1"), decimal.Zero, PublicEnums.wfEnumDataSources.wfDataSourceData);

            Decimal dcValue1 = DataMethods.gcGetDBValue(oClientInfo, sField2, sTables,
                                sClause.gsClauseAnd("jt.PrePayment=0 AND jt.TaxKey>0 AND jt.TaxType=2"), decimal.Zero, PublicEnums.wfEnumDataSources.wfDataSourceData);

            sTables = "tdBookingJournalPos j INNER JOIN tdTaxKeys tk ON j.OpenItemTaxKey=tk.TaxKey LEFT JOIN tdImpersonalAccounts i on j.ContraAccountType=1 AND j.ContraAccountID=i.AccountID";
            sField = "SUM(j.CreditAmountInternal)";
            sField2 = "SUM(j.DebitAmountInternal)";

            // Journal position types 8 and 10 with a tax key, whose contra account is absent or
            // not a VAT account.
            String sClauseSurcharge = sClause.gsClauseAnd("ISNULL(i.VATType,0)=0 AND j.OpenItemTaxKey>0 AND j.JournalPosType IN (8,10)"); //Aufschlag

            dcValue += DataMethods.gcGetDBValue(oClientInfo, sField, sTables, sClauseSurcharge, decimal.Zero, PublicEnums.wfEnumDataSources.wfDataSourceData);
            dcValue1 += DataMethods.gcGetDBValue(oClientInfo, sField2, sTables, sClauseSurcharge, decimal.Zero, PublicEnums.wfEnumDataSources.wfDataSourceData);



            sTables = "tdBookingJournalPos j INNER JOIN tdImpersonalAccounts i on j.ContraAccountType=1 AND j.ContraAccountID=i.AccountID";
            // Credit minus debit minus balance carry, with missing amounts counted as 0.
            sField = "SUM(ISNULL(j.CreditAmountInternal,0)-ISNULL(j.DebitAmountInternal,0)-ISNULL(j.BalanceCarryInternal,0))";

            Decimal dcValueOld = DataMethods.gcGetDBValue(oClientInfo, sField, sTables,
                                sClause.gsClauseAnd("i.VATType<>0"), decimal.Zero, PublicEnums.wfEnumDataSources.wfDataSourceData);
                                

            // Example: 1200 from type 1, 800 from type 2 and 100 on VAT accounts give
            // 1200-800-100=300.
            return dcValue - dcValue1 - dcValueOld;
        }

    }
}
