/*
 * Serves suppliers' open items as a REST data source bound to the open-items-suppliers connection
 * settings. oGetRecordset selects dates, payment and cash discount terms, clarification state, and
 * sums in item and internal currency. It runs one paged query sorted by OpenItemID. sGetClause
 * supplies the WHERE text from a division filter and the owner's entity permission clauses; a
 * header-only request uses 1=2 instead. Unlike the customer variant, no reminder columns are
 * selected. A failure is logged and yields null.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class OffenePostenKreditoren : IDataAccess
    {
        public OffenePostenKreditoren()
        {
            this.sTypeName = "OffenePostenKreditoren";
        }

        public override string gsGetSummary()
        {
            return "Offene Posten Kreditoren";
        }

        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return DataAccessMethods.wfEnumConnectionDataTypes.OpenItemsSuppliers;
        }

        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
        {
            try
            {
                string sClause = "";
                // With 1=2 the query yields only the column layout, and sGetClause is not called.
                if (oQueryParams.bHeaderOnly)
                    sClause = "1=2";
                else
                    sClause = sGetClause(oClientInfo, oConnectionConfig);
                // The Intern columns read the Internal variants of the invoiced, paid and cash
                // discount sums, next to the same sums in the item currency Waehrung.
                string sSql = " OpenItemID as KreditorenOffenePostenID,OpenItemNr as [OP-Nummer], oicm.DivisionNr as FK_BetriebsstaetteID," + StringFunctions.vbCrLf() +
                    " Period as Buchungssperiode,oicm.SupplierID as PK_LieferantenID,InitialDate as Startdatum,DocumentNr as BelegNr,DueDate as Faelligkeitsdatum," + StringFunctions.vbCrLf() +
                    "  DueDateCashDiscount1 as FaelligkeitSkonto1,DueDateCashDiscount2 as FaelligkeitSkonto2, pc.ConditionShortDesc as Zahlungskondition,oicm.PaymentTarget as Zahlungsziel, " + StringFunctions.vbCrLf() +
                    " oicm.CashDiscountDuration1 as Skontotage1, oicm.CashDiscountDuration2 as Skontotage2," + StringFunctions.vbCrLf() +
                    " oicm.CashDiscountPercentage1 as SkontoProzent1, oicm.CashDiscountPercentage2 as SkontoProzent2," + StringFunctions.vbCrLf() +
                    " oicm.RepresentativeID as FK_VertreterID, oicm.CurrUnit as Waehrung,  " + StringFunctions.vbCrLf() +
                    " SumInvoiced as BetragVerrechnet,SumPayed as BetragBezahlt,SumCashDiscount as BetragSkonto, " + StringFunctions.vbCrLf() +
                    " SumInvoicedInternal as BetragVerrechnetIntern,SumPayedInternal as BetragBezahltIntern, SumCashDiscountInternal as BetragSkontoIntern," + StringFunctions.vbCrLf() +
                    " oicm.Completed as Ausgebucht,oicm.WaitState as Klaerung,oicm.MemoText as Memotext, oicm.TaxKey as Steuerschluessel" + StringFunctions.vbCrLf();
                // Inner joins to suppliers and addresses drop open items whose supplier or address
                // row is missing, and they provide the s and a aliases that the permission clauses
                // are rewritten to. A missing payment condition only leaves Zahlungskondition
                // NULL.
                string sFrom = " tdOpenItemsCredMain oicm WITH (NOLOCK) " + StringFunctions.vbCrLf() +
                    " LEFT JOIN tdPaymentConditions pc WITH (NOLOCK) on oicm.PaymentCondition=pc.ConditionID  " + StringFunctions.vbCrLf() +
                    " INNER JOIN tdSuppliers s ON oicm.SupplierID=s.SupplierID  " + StringFunctions.vbCrLf() +
                    " INNER JOIN tdAddresses a ON s.AddressID=a.AddressID  " + StringFunctions.vbCrLf();
                string sOrderBy = " OpenItemID";
                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSql, sFrom, sClause, "", sOrderBy, oQueryParams));
            }
            catch (Exception ex)
            {
                // Any failure is logged under the API category, and the caller gets null instead
                // of a recordset.
                oClientInfo.LogSysEvent("API", "OffenePostenKreditoren oGetRecordset", ex);
                return null;
            }
        }

        /// <summary>
        /// Missing or inactive settings give 1=2. Active settings begin with an empty clause and
        /// add each piece only when it applies, so with DivisionID 0 and no permission clauses all
        /// open items are returned.
        /// </summary>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sClause = "";
            if (oConnectionConfig == null)
                sClause = "1=2";
            else
                if (oConnectionConfig.get_bProp("Active"))
                {
                    // DivisionID 5, for example, adds (oicm.DivisionNr=5).
                    if (oConnectionConfig.get_lProp("DivisionID") > 0)
                        sClause = DataTools.gsClauseAnd(sClause, "(oicm.DivisionNr=" + oConnectionConfig.get_lProp("DivisionID").ToString() + ")");
                    // Each tdSuppliers. prefix in the owner's permission clause becomes s., so
                    // tdSuppliers.Field turns into s.Field and matches the aliased join. Empty
                    // clauses are skipped.
                    string swhere = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Suppliers", oConnectionConfig.get_sProp("Owner"));
                    if (swhere.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, swhere.Replace("tdSuppliers.", "s."));
                    // The address clause is remapped onto alias a, and the open-item clause below
                    // onto oicm, before each is added through gsClauseAnd.
                    swhere = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Addresses", oConnectionConfig.get_sProp("Owner"));
                    if (swhere.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, swhere.Replace("tdAddresses.", "a."));
                    swhere = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "OpenItemsCred", oConnectionConfig.get_sProp("Owner"));
                    if (swhere.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, swhere.Replace("tdOpenItemsCredMain.", "oicm."));
                }
                else
                    sClause = "1=2";
            return sClause;
        }
    }
}
