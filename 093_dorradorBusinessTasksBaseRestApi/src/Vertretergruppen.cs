/*
 * Returns representative groups with their description and tree key, plus the descriptions of
 * their first-level and second-level ancestors, as a paged recordset. sGetClause adds no filter
 * for an active config and returns 1=2 for a missing or inactive one. So when the config is
 * active, every group is listed.
 */
using System;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class Vertretergruppen : IDataAccess
    {
        public Vertretergruppen() { sTypeName = "Vertretergruppen"; }
        public override string gsGetSummary() { return ""; }

        /// <summary>
        /// Uses the same Representatives config data type as Vertreter.
        /// </summary>
        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType() { return DataAccessMethods.wfEnumConnectionDataTypes.Representatives; }

        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
        {
            try
            {
                string sClause = "";
                if (oQueryParams.bHeaderOnly) sClause = "1=2";
                else sClause = sGetClause(oClientInfo, oConnectionConfig);

                string sSelect = " rg.RepresentativeGroupName AS PK_Vertretergruppe,rg.RepresentativeGroupDesc AS VertretergruppeBeschreibung,rg.RepresentativeGroupTree AS VertretergruppeBaum "
                                + ", rgMain.RepresentativeGroupDesc as VertretergruppeErsteEbene,rgSub1.RepresentativeGroupDesc as VertretergruppeZweiteEbene";

                // The ancestors come from tree-key prefixes. A group with a 15-character tree key
                // joins rgMain on its first 5 characters and rgSub1 on its first 10, and each join
                // only matches groups whose own key has exactly that length. A 5-character group
                // matches itself as rgMain and has no rgSub1.
                string sFrom = "tdRepresentativeGroups rg  WITH (NOLOCK) " + StringFunctions.vbCrLf()
                                + " LEFT JOIN tdRepresentativeGroups rgMain WITH (NOLOCK) ON LEFT(rg.RepresentativeGroupTree,5)=rgmain.RepresentativeGroupTree AND LEN(ISNULL(rgMain.RepresentativeGroupTree,''))=5 " + StringFunctions.vbCrLf()
                                + " LEFT JOIN tdRepresentativeGroups rgSub1 WITH (NOLOCK) ON LEFT(rg.RepresentativeGroupTree,10)=rgSub1.RepresentativeGroupTree AND LEN(ISNULL(rgSub1.RepresentativeGroupTree,''))=10 " + StringFunctions.vbCrLf()
                               ;
                // Ordering by tree key puts a prefix key before the longer keys that start with
                // it, so parents come before their children.
                string sOrderBy = " rg.RepresentativeGroupTree,rg.RepresentativeGroupName";

                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSelect, sFrom, sClause, "", sOrderBy, oQueryParams));
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("API", "Vertretergruppen oGetRecordset", e);
                return null;
            }
        }

        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sClause = "";
            if (oConnectionConfig == null) sClause = "1=2";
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
