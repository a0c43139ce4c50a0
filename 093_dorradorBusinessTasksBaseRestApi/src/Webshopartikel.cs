/*
 * Returns the assignments of products to web shops from tdWebShopProducts as a paged recordset
 * ordered by product. The config only decides whether rows come back: it must exist, be active and
 * name an Owner, or the clause is 1=2. No further filter is applied.
 */
using System;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class Webshopartikel : IDataAccess
    {
        public Webshopartikel() { sTypeName = "Webshopartikel"; }
        public override string gsGetSummary() { return "Webshopartikel"; }

        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType() { return DataAccessMethods.wfEnumConnectionDataTypes.Products; }

        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
        {
            try
            {
                string sClause = "";
                // Header-only requests use 1=2 to get the columns without any rows.
                if (oQueryParams.bHeaderOnly) sClause = "1=2";
                else  sClause = sGetClause(oClientInfo, oConnectionConfig);

                string sSelect = " ProductID AS FK_ArtikelID,WebShopID AS FK_WebShopID ";

                string sFrom = " tdWebShopProducts wsp  WITH (NOLOCK)";
                string sOrderBy = " ProductID";

                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSelect, sFrom, sClause, "", sOrderBy, oQueryParams));
            }
            catch (Exception e)
            {
                // Errors are logged and null is returned.
                oClientInfo.LogSysEvent("API", "Webshopartikel oGetRecordset", e);
                return null;
            }
        }

        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sClause = "";
            if (oConnectionConfig == null) sClause = "1=2";
            else
            {
                // An active config with an Owner leaves the clause empty, so no permission filter
                // is applied and all assignments are returned.
                if (oConnectionConfig.get_bProp("Active", false) && oConnectionConfig.get_sProp("Owner").Length>0)
                {
                    
                }
                else 
                    sClause = "1=2";
            }

            return sClause;
        }

    }
}
