/*
 * Lists cost centers from tdCostCenter as a REST data source bound to the accounting connection
 * settings. oGetRecordset runs one paged query sorted by CostCenterID. Its WHERE text comes from
 * sGetClause, or is the always-false 1=2 for a header-only request, which returns the columns but
 * no rows. A failure is logged under the API category and yields null.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class Kostenstellen : IDataAccess
    {
        public Kostenstellen()
        {
            this.sTypeName = "Kostenstellen";
        }

        public override string gsGetSummary()
        {
            return "Auflistung aller Kostenstellen";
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
                string sSql = " CostCenterID as PK_KostenstelleID,CostCenterNumber as KostenstelleNummer,   " + StringFunctions.vbCrLf() +
                    " CostCenterDesc as KostenstelleBezeichnung,CostCenterGroup as KostenstelleGruppe, CostManager as FK_VerantwortlicherBenutzerKurz " + StringFunctions.vbCrLf();
                string sFrom = " tdCostCenter  WITH (NOLOCK) " + StringFunctions.vbCrLf();
                string sOrderBy = " CostCenterID ";
                // The WHERE text may be empty here, in which case gsCreatePagedSQL receives no
                // filter at all.
                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSql, sFrom, sClause, "", sOrderBy, oQueryParams));
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("API", "Kostenstellen oGetRecordset", ex);
                return null;
            }
        }

        /// <summary>
        /// Returns 1=2 for missing or inactive settings. Active settings leave the clause empty, so
        /// no division or permission filter applies and every cost center is returned.
        /// </summary>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sClause = "";
            if (oConnectionConfig == null)
                sClause = "1=2";
            else
            {
                if (oConnectionConfig.get_bProp("Active"))
                {
                    // statische Kostenstellen haben keinen eigenen Permission-Clause
                }
                else
                    sClause = "1=2";
            }
            return sClause;
        }
    }
}
