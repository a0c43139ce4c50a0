/*
 * Serves the project group table with the descriptions of each group's first- and second-level
 * ancestors. These are resolved through two self-joins on the ProjectGroupTree path. sGetClause
 * adds no real filter and only blocks a null or inactive configuration. Header-only calls get the
 * false predicate 1=2, and failures are logged and return null.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class Projektgruppen : IDataAccess
    {
        
        public Projektgruppen() :base() 
        {
            sTypeName = "Projektgruppen";
        }
        
        public override string gsGetSummary()
        {
            return "";
        }

        
        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return DataAccessMethods.wfEnumConnectionDataTypes.Projects;
        }


        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
        {
            try
            {

                //zusätzlichen WHERE Bedingungen
                string sWhere = "";
                // For header-only requests, 1=2 yields the column layout with no rows.
                if (oQueryParams.bHeaderOnly)
                    sWhere = "1=2";
                else
                   sWhere= sGetClause(oClientInfo, oConnectionConfig); 


                //Felder
                string sColumns = 
                    " pg.ProjectGroupName AS PK_ProjektgruppeKurz,pg.ProjectGroupDesc AS ProjektgruppeBeschreibung,pg.ProjectGroupTree AS ProjektgruppeBaum , pgMain.ProjectGroupDesc as ProjektgruppeErsteEbene,pgSub1.ProjectGroupDesc as ProjektgruppeZweiteEbene";


                //From
                string sFrom = "tdProjectGroups PG  WITH (NOLOCK) " + StringFunctions.vbCrLf() +
                    " LEFT JOIN tdProjectGroups pgMain WITH (NOLOCK) ON LEFT(pg.ProjectGroupTree,5)=pgmain.ProjectGroupTree AND LEN(ISNULL(pgMain.ProjectGroupTree,''))=5 " + StringFunctions.vbCrLf() +
                    " LEFT JOIN tdProjectGroups pgSub1 WITH (NOLOCK) ON LEFT(pg.ProjectGroupTree,10)=pgSub1.ProjectGroupTree AND LEN(ISNULL(pgSub1.ProjectGroupTree,''))=10 " + StringFunctions.vbCrLf();
              

                //eindeutiger Index für Abfrage-Paging
                string sUnique = " pg.ProjectGroupTree,pg.ProjectGroupName";


                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sColumns, sFrom, sWhere, "", sUnique, oQueryParams));
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("API", "Projektgruppen oGetRecordset", ex);
                return null;
            }
        }

        /// <summary>
        /// An active configuration returns an empty clause, so every group is visible regardless of
        /// division or owner.
        /// </summary>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            //zusätzlichen WHERE Bedingungen
            string sWhere = "";
            if (oConnectionConfig == null)
                sWhere = "1=2";
            else if (!oConnectionConfig.get_bProp("Active", false))
                sWhere = "1=2";

            return sWhere;
        }


    }
}
