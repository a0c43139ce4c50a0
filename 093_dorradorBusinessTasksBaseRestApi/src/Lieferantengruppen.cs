/*
 * Lists supplier groups with their tree path and the descriptions of the first two tree levels
 * that each group sits under or at. It uses the same sequence as the other data-access classes: a
 * clause, then paged SQL through gsCreatePagedSQL, then a direct recordset.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using System;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class Lieferantengruppen : IDataAccess
    {
        public Lieferantengruppen()
        {
            sTypeName = "Lieferantengruppen";
        }

        public override string gsGetSummary()
        {
            return "";
        }

        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
        {
            // Uses the same Suppliers configuration type as the supplier listing.
            return DataAccessMethods.wfEnumConnectionDataTypes.Suppliers;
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

                string sColumns = @" sg.SupplierGroupName AS PK_LieferantengruppeKurz,sg.SupplierGroupDesc AS LieferantengruppeBeschreibung,sg.SupplierGroupTree AS LieferantengruppeBaum , sgMain.SupplierGroupDesc as LieferantengruppeErsteEbene,sgSub1.SupplierGroupDesc as LieferantengruppeZweiteEbene";

                // Level groups are found by prefix. sgMain is the group whose tree equals the
                // first 5 characters and is exactly 5 long. sgSub1 is the group whose tree equals
                // the first 10 characters and is exactly 10 long. For tree "AAAAABBBBBCCCCC" these
                // are "AAAAA" and "AAAAABBBBB". A 5-character tree finds itself as first level and
                // no second level. ISNULL turns a missing tree into length 0.
                string sTables = @"tdSupplierGroups sg  WITH (NOLOCK) 
 LEFT JOIN tdSupplierGroups sgMain WITH (NOLOCK) ON LEFT(sg.SupplierGroupTree,5)=sgmain.SupplierGroupTree AND LEN(ISNULL(sgMain.SupplierGroupTree,''))=5 
 LEFT JOIN tdSupplierGroups sgSub1 WITH (NOLOCK) ON LEFT(sg.SupplierGroupTree,10)=sgSub1.SupplierGroupTree AND LEN(ISNULL(sgSub1.SupplierGroupTree,''))=10 
";

                // Sorting by tree puts each parent before its children, since a prefix sorts ahead
                // of the longer strings that start with it.
                string sOrderBy = " sg.SupplierGroupTree,sg.SupplierGroupName";

                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sColumns, sTables, sClause, "", sOrderBy, oQueryParams));
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("API", "Lieferantengruppen oGetRecordset", ex);
                return null;
            }
        }

        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sClause = "";
            // A null or inactive configuration yields "1=2", which returns no rows.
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
