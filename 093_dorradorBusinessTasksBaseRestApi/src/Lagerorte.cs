/*
 * Lists warehouses with their type description and address reference for the REST data-access
 * layer. oGetRecordset picks a clause (header-only or from sGetClause) and passes the query parts
 * to gsCreatePagedSQL without grouping. DataMethods.grsGetDBRecordsetDirect then runs the result,
 * ordered by WarehouseID.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using System;
using System.Data.SqlClient;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class Lagerorte : IDataAccess
    {
        public Lagerorte()
        {
            sTypeName = "Lagerorte";
        }

        public override string gsGetSummary()
        {
            return "";
        }

        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return DataAccessMethods.wfEnumConnectionDataTypes.WarehouseStocks;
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

                string sColumns = @" WarehouseID AS PK_LagerortID, WarehouseDesc AS Lagerort,wt.WarehouseTypeDesc AS Lagertype,AddressID as FK_AdresseID ";

                // The inner join drops warehouses whose WarehouseType has no row in
                // tdWarehouseTypes. Here wt is the type table, not a warehouse.
                string sTables = @"tdWarehouses w WITH (NOLOCK) INNER JOIN tdWarehouseTypes wt WITH (NOLOCK) ON w.WarehouseType=wt.WarehouseTypeID 
";

                string sOrderBy = " WarehouseID ";

                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sColumns, sTables, sClause, "", sOrderBy, oQueryParams));
            }
            catch (Exception ex)
            {
                // Errors are logged under "API" and a null recordset is returned instead of
                // rethrowing.
                oClientInfo.LogSysEvent("API", "Lagerorte oGetRecordset", ex);
                return null;
            }
        }

        /// <summary>
        /// A null or inactive configuration yields "1=2", so only the column layout comes back.
        /// </summary>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sClause = "";
            if (oConnectionConfig == null)
                sClause = "1=2";
            else
            {
                if (oConnectionConfig.get_bProp("Active", false))
                {

                }
                else
                    sClause = "1=2";
            }
            return sClause;
        }
    }
}
