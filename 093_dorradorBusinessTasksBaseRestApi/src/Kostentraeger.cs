/*
 * Lists cost objectives from tdCostObjectives as a REST data source bound to the accounting
 * connection settings. oGetRecordset runs one paged query sorted by CostObjectiveID. Its WHERE
 * text comes from sGetClause, or is the always-false 1=2 for a header-only request, which yields
 * columns without rows. A failure is logged under the API category and returns null.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class Kostentraeger : IDataAccess
    {
        public Kostentraeger()
        {
            this.sTypeName = "Kostentraeger";
        }

        public override string gsGetSummary()
        {
            return "Auflistung aller Kostenträger";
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
                string sSql = " CostObjectiveID as PK_KostentraegerID, CostObjectiveNumber as KostentraegerNummer, CostObjectiveDesc as KostentraegerBezeichnung," + StringFunctions.vbCrLf() +
                    " CostObjectiveGroup as KostentraegerGruppe, CostManager as FK_VerantwortlicherBenutzerKurz   " + StringFunctions.vbCrLf();
                string sFrom = " tdCostObjectives  WITH (NOLOCK) " + StringFunctions.vbCrLf();
                string sOrderBy = " CostObjectiveID ";
                // An empty WHERE text from sGetClause reaches gsCreatePagedSQL unchanged and
                // leaves the query unfiltered.
                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSql, sFrom, sClause, "", sOrderBy, oQueryParams));
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("API", "Kostentraeger oGetRecordset", ex);
                return null;
            }
        }

        /// <summary>
        /// Missing or inactive settings give 1=2. Active settings keep the clause empty, so no
        /// division or permission restriction applies and all rows are returned.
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
                }
                else
                    sClause = "1=2";
            }
            return sClause;
        }
    }
}
