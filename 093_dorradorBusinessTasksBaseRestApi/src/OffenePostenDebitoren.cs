/*
 * Serves customers' open items as a REST data source bound to the open-items-customers connection
 * settings. oGetRecordset selects each item's dates, payment and cash discount terms, reminder
 * state, and sums in item and internal currency. It runs one paged query sorted by OpenItemID.
 * sGetClause supplies the WHERE text, combining a division filter with the entity permission
 * clauses of the settings' owner; a header-only request uses the always-false 1=2 instead. A
 * failure is logged and yields null.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class OffenePostenDebitoren : IDataAccess
    {
        public OffenePostenDebitoren()
        {
            this.sTypeName = "OffenePostenDebitoren";
        }

        public override string gsGetSummary()
        {
            return "Offene Posten Debitoren";
        }

        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return DataAccessMethods.wfEnumConnectionDataTypes.OpenItemsCustomers;
        }

        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
        {
            try
            {
                string sClause = "";
                // With 1=2 the query returns the column layout but no rows, and no permission
                // clauses are fetched.
                if (oQueryParams.bHeaderOnly)
                    sClause = "1=2";
                else
                    sClause = sGetClause(oClientInfo, oConnectionConfig);
                // Sums appear twice: in the item's currency, named by Waehrung, and with the
                // Intern suffix from the Internal columns.
                string sSql = " OpenItemID as DebitorenOffenePostenID,OpenItemNr as [OP-Nummer], oidm.DivisionNr as FK_BetriebsstaetteID," + StringFunctions.vbCrLf() +
                    " Period as Buchungssperiode,oidm.CustomerID as PK_KundeID,InitialDate as Startdatum,DocumentNr as BelegNr,DueDate as Faelligkeitsdatum," + StringFunctions.vbCrLf() +
                    "  DueDateCashDiscount1 as FaelligkeitSkonto1,DueDateCashDiscount2 as FaelligkeitSkonto2, pc.ConditionShortDesc as Zahlungskondition,oidm.PaymentTarget as Zahlungsziel, " + StringFunctions.vbCrLf() +
                    " oidm.CashDiscountDuration1 as Skontotage1, oidm.CashDiscountDuration2 as Skontotage2," + StringFunctions.vbCrLf() +
                    " oidm.CashDiscountPercentage1 as SkontoProzent1, oidm.CashDiscountPercentage2 as SkontoProzent2," + StringFunctions.vbCrLf() +
                    " oidm.RepresentativeID as FK_VertreterID, oidm.CurrUnit as Waehrung,  " + StringFunctions.vbCrLf() +
                    " SumInvoiced as BetragVerrechnet,SumPayed as BetragBezahlt,SumCashDiscount as BetragSkonto, " + StringFunctions.vbCrLf() +
                    " SumInvoicedInternal as BetragVerrechnetIntern,SumPayedInternal as BetragBezahltIntern, SumCashDiscountInternal as BetragSkontoIntern," + StringFunctions.vbCrLf() +
                    " oidm.Completed as Ausgebucht,oidm.WaitState as Klaerung,oidm.ReminderLevel as Mahnstufe,oidm.LastReminderDate as LetztesMahndatum,oidm.MemoText as Memotext, oidm.TaxKey as Steuerschluessel, " + StringFunctions.vbCrLf() +
                    " NoReminderUntil as KeineMahnungBis " + StringFunctions.vbCrLf();
                // The inner joins to customers and addresses drop open items whose customer or
                // address row is missing. They also supply the c and a aliases that sGetClause
                // rewrites the permission clauses to. The payment condition is a left join, so
                // Zahlungskondition is NULL when no condition matches.
                string sFrom = " tdOpenItemsDebtMain oidm WITH (NOLOCK) " + StringFunctions.vbCrLf() +
                   " LEFT JOIN tdPaymentConditions pc WITH (NOLOCK) on oidm.PaymentCondition=pc.ConditionID  " + StringFunctions.vbCrLf() +
                   " INNER JOIN tdCustomers c ON oidm.CustomerID=c.CustomerID  " + StringFunctions.vbCrLf() +
                   " INNER JOIN tdAddresses a ON c.AddressID=a.AddressID  " + StringFunctions.vbCrLf();
                string sOrderBy = " OpenItemID";
                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSql, sFrom, sClause, "", sOrderBy, oQueryParams));
            }
            catch (Exception ex)
            {
                // Any failure in building or running the query is logged under the API category,
                // and the caller gets null.
                oClientInfo.LogSysEvent("API", "OffenePostenDebitoren oGetRecordset", ex);
                return null;
            }
        }

        /// <summary>
        /// No settings or inactive settings give 1=2. Active settings start from an empty clause
        /// and add only the pieces that apply, so with DivisionID 0 and no permission clauses every
        /// open item is returned.
        /// </summary>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sClause = "";
            if (oConnectionConfig == null)
                sClause = "1=2";
            else
                if (oConnectionConfig.get_bProp("Active"))
                {
                    // DivisionID 7, for example, adds (oidm.DivisionNr=7).
                    if (oConnectionConfig.get_lProp("DivisionID") > 0)
                        sClause = DataTools.gsClauseAnd(sClause, "(oidm.DivisionNr=" + oConnectionConfig.get_lProp("DivisionID").ToString() + ")");
                    // Every tdCustomers. prefix in the owner's permission clause is replaced by
                    // c., so tdCustomers.Field becomes c.Field and refers to the aliased join. An
                    // empty clause is skipped.
                    string swhere = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers", oConnectionConfig.get_sProp("Owner"));
                    if (swhere.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, swhere.Replace("tdCustomers.", "c."));
                    // The address clause is mapped onto alias a, and below the open-item clause
                    // onto oidm; each non-empty piece is combined with the others through
                    // gsClauseAnd.
                    swhere = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Addresses", oConnectionConfig.get_sProp("Owner"));
                    if (swhere.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, swhere.Replace("tdAddresses.", "a."));
                    swhere = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "OpenItemsDebt", oConnectionConfig.get_sProp("Owner"));
                    if (swhere.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, swhere.Replace("tdOpenItemsDebtMain.", "oidm."));
            }
                else
                    sClause = "1=2";
            return sClause;
        }
    }
}
