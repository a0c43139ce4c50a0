/*
 * Returns the central regulators from tdCentralTransactors as a paged recordset ordered by ID,
 * with their name, description and linked customer ID. oGetRecordset takes its filter from
 * sGetClause, which reuses the Owner's record permissions for customers.
 */
using System;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class Zentralregulierer : IDataAccess
    {
        public Zentralregulierer() { sTypeName = "Zentralregulierer"; }
        public override string gsGetSummary() { return "kompletter Zentralreguliererstamm mit definierten Filtern/Datensatzberechtigungen";   }

        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType() { return DataAccessMethods.wfEnumConnectionDataTypes.Customers; }

        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
        {
            try
            {
                string sClause = "";
                // The always-false 1=2 returns the columns without rows for header-only requests.
                if (oQueryParams.bHeaderOnly) sClause = "1=2";
                else  sClause = sGetClause(oClientInfo, oConnectionConfig);

                string sSelect = "TransactorID as PK_ZentralreguliererID,TransactorName as Zentralregulierer,TransactorDesc as Bezeichnung,TransactorCustomerID as FK_KundenID ";
                // There are no joins here, so the customer appears only as its ID.
                string sFrom = " tdCentralTransactors WITH (NOLOCK)  ";
                string sOrderBy = " TransactorID";

                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSelect, sFrom, sClause, "", sOrderBy, oQueryParams));
            }
            catch (Exception e)
            {
                // Errors are logged and null is returned.
                oClientInfo.LogSysEvent("API", "Zentralregulierer oGetRecordset", e);
                return null;
            }
        }

        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sClause = "";
            // A missing or inactive configuration blocks rows; an active one returns the regulators
            // whose customer the owner's record permissions allow.
            if (oConnectionConfig == null) sClause = "1=2";
            else
            {
                if (oConnectionConfig.get_bProp("Active", false))
                {
                    // The customer permission clause runs inside a subquery on tdCustomers under
                    // its own table name, so it needs no alias rewrite. An empty permission clause
                    // leaves the regulators unfiltered.
                    string sPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers", oConnectionConfig.get_sProp("Owner"));
                    if (sPermissionClause.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, "TransactorCustomerID IN (SELECT CustomerID FROM tdCustomers WITH (NOLOCK) WHERE " + sPermissionClause + ")");
                }
                else
                    sClause = "1=2";
            }

            return sClause;
        }
    }

}
