/*
 * Lists impersonal accounts with number, name, type description and currency as a REST data source
 * bound to the accounting connection settings. oGetRecordset runs one paged query sorted by
 * AccountID. The WHERE text is 1=2 for header-only requests and otherwise comes from sGetClause. A
 * failure is logged under the API category and yields null. gsGetSummary returns an empty
 * description.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class Sachkonten : IDataAccess
    {
        public Sachkonten()
        {
            this.sTypeName = "Sachkonten";
        }

        public override string gsGetSummary()
        {
            return "";
        }

        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return DataAccessMethods.wfEnumConnectionDataTypes.Accounting;
        }

        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
        {

            try
            {
                string sClause = "";
                if (oQueryParams.bHeaderOnly)
                    sClause = "1=2";
                else
                    sClause = sGetClause(oClientInfo, oConnectionConfig);
                string sSql = " ia.AccountID as PK_SachkontoID, ia.AccountNumber as Sachkontonummer, ia.AccountDesc as SachkontoName, iat.TypeDesc as Sachkontoart,  " + StringFunctions.vbCrLf() +
                    " ia.CurrUnit as Waehrung  " + StringFunctions.vbCrLf();
                // Because of the inner join, an account whose AccountType has no row in
                // tdImpersonalAccountTypes is left out.
                string sFrom = " tdImpersonalAccounts ia  WITH (NOLOCK) INNER JOIN tdImpersonalAccountTypes iat  WITH (NOLOCK) ON ia.AccountType=iat.TypeID " + StringFunctions.vbCrLf();
                string sOrderBy = " ia.AccountID ";
                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSql, sFrom, sClause, "", sOrderBy, oQueryParams));
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("API", "Sachkonten oGetRecordset", ex);
                return null;
            }
        }

        /// <summary>
        /// Missing or inactive settings give 1=2. With DivisionID 3, the filter keeps accounts of
        /// division 3 and also those whose DivisionNr is NULL or 0. With DivisionID 0 or below, the
        /// clause stays empty and all accounts are returned.
        /// </summary>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sClause = "";
            if (oConnectionConfig == null)
                sClause = "1=2";
            else
                if (oConnectionConfig.get_bProp("Active"))
                {
                    if (oConnectionConfig.get_lProp("DivisionID") > 0)
                        sClause = DataTools.gsClauseAnd(sClause, "(ia.DivisionNr IS NULL OR ia.DivisionNr=0 OR ia.DivisionNr=" + oConnectionConfig.get_lProp("DivisionID").ToString() + ")");
                }
                else
                    sClause = "1=2";
            return sClause;
        }
    }
}
