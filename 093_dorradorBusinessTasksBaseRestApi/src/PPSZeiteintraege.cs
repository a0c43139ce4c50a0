/*
 * Serves PPS time entries from tdPPSOrderWorkplanPositions, joined to resources, time types, work
 * processes, resource groups, resource catalogs and order positions. oGetRecordset builds the
 * query, and sGetClause builds its filter. The filter narrows rows by division and, without the
 * task permission for all resources, to the resource of the connection owner. As in the other
 * sources, a header-only request or an inactive configuration yields no rows, and failures are
 * logged and return null.
 */
using System;
using dorrador.Sys;
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.RestApi
{ 
    public class PPSZeiteintraege : IDataAccess
    {
        public PPSZeiteintraege() :base() 
        {
            sTypeName = "PPSZeiteintraege";
        }


        public override string gsGetSummary()
        {
            // The summary states the owner-only visibility rule that sGetClause enforces.
            return "Erfasste PPS-Zeiteinträge"+ " / falls die Funktions-Berechtigung \"Zeitverfolgung (Alle Ressourcen sichtbar)\" nicht gesetzt ist, werden nur die Einträge vom Verbindungs-Eigentümer angezeigt"; 
        }

        
        /// <summary>
        /// The keys correspond to the aliases in sColumns, and an unknown name returns an empty
        /// string.
        /// </summary>
        public override string gsGetFieldSummary(string sFieldName)
        {
            switch (sFieldName)
            {
                case "PK_PPSZeiteintragID": return "Eindeutige PPS-Zeiteintrag-ID auf welche aus anderen Tabellen verwiesen wird";
                case "FK_ArbeitsplanID": return "Verweis auf den Arbeitsplan"; 
                case "FK_MaterialUndArbeitsgangID": return "Verweis auf das Material und den Arbeitsgang";
                case "FK_RessourceID": return "Verweis auf die Ressource"; 
                case "FK_ArbeitszeitID": return "Verweis auf die Arbeitszeit";
                case "FK_ArbeitsgangID": return "Verweis auf den Arbeitsgang";
                case "FK_JournalPositionID": return "Verweis auf die Journalposition"; 
                case "FK_RessourcenKatalogID": return "Verweis auf den Ressourcen-Katalog"; 

                default: 
                    return "";
            }
            
        }


        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return DataAccessMethods.wfEnumConnectionDataTypes.PPS;
        }


        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
        {
            try
            {
                //zusätzlichen WHERE Bedingungen
                string sWhere = "";
                // 1=2 returns the column layout with no rows for header-only calls.
                if (oQueryParams.bHeaderOnly)
                    sWhere = "1=2";
                else
                   sWhere= sGetClause(oClientInfo, oConnectionConfig); 

                //Felder
                string sColumns = "PPSOrderWorkplanPosID AS PK_PPSZeiteintragID," +
                    "PPSOrderWorkplanID AS FK_ArbeitsplanID,powp.PPSOrderPosID AS FK_MaterialUndArbeitsgangID," +
                   "powp.ResourceID as FK_RessourceID, r.ResourceDesc AS Ressource, PPSOrderPosTimeID AS FK_ArbeitszeitID,htt.TimeTypeDesc AS Zeittyp,powp.WorkProcessID AS FK_ArbeitsgangID,wp.Name1 AS Arbeitsgang,Duration AS Dauer,Startdate AS Startdatum,EndDate AS Enddatum,PPSJournalPosID AS FK_JournalPositionID,rg.ResourceGroupDesc AS Ressourcengruppe,powp.ResourceCatalogID AS FK_RessourcenKatalogID,rc.ResourceCatalogName AS Ressourcenkatalog";


                //From
                string sFrom = "tdPPSOrderWorkplanPositions powp WITH (NOLOCK) LEFT JOIN tdResources r WITH (NOLOCK) ON powp.ResourceID = r.ResourceID " +
                       "LEFT JOIN tdHiringTimeTypes htt WITH (NOLOCK) ON powp.TimeTypeID = htt.TimeTypeID " +
                        "LEFT JOIN tdWorkProcesses wp WITH (NOLOCK) ON powp.WorkProcessID = wp.WorkProcessID " +
                        "LEFT JOIN tdResourceGroups rg WITH (NOLOCK) ON powp.ResourceGroupID = rg.ResourceGroupID " +
                     "LEFT JOIN tdResourceCatalogs rc WITH (NOLOCK) ON powp.ResourceCatalogID = rc.ResourceCatalogID " +
                        "LEFT JOIN tdPPSOrderPositions pop WITH (NOLOCK) ON powp.PPSOrderPosID = pop.PPSOrderPosID";
              

               
                //eindeutiger Index für Abfrage-Paging
                string sUnique = "PPSOrderWorkplanPosID";


                // PPSOrderWorkplanPosID identifies each time entry, so it serves as the paging
                // key.
                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sColumns, sFrom, sWhere, "", sUnique, oQueryParams));
            }
            catch (Exception ex)
            {
                // The exception is logged under sTypeName, and null is returned to the caller.
                oClientInfo.LogSysEvent("API", sTypeName + " oGetRecordset", ex);
                return null;
            }
        }

        /// <summary>
        /// Null or inactive config gives 1=2. Otherwise the division and resource conditions are
        /// added independently.
        /// </summary>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            //zusätzlichen WHERE Bedingungen
            string sWhere = "";
            if (oConnectionConfig == null)
                sWhere = "1=2";
            else if (oConnectionConfig.get_bProp("Active", false))
            {
                //Configs prüfen
                long lNr = oConnectionConfig.get_lProp("DivisionID", 0);
                // The division condition uses alias pop, which comes from the last LEFT JOIN. A
                // time entry with no matching order position has pop.PPSOrderID NULL and fails the
                // IN test. Such an entry is therefore dropped whenever DivisionID is above 0.
                if (lNr > 0)
                    sWhere = DataTools.gsClauseAnd(sWhere, "pop.PPSOrderID IN (SELECT PPSOrderID FROM tdPPSOrders WHERE DivisionNr IS NULL OR DivisionNr=0 OR DivisionNr=" + lNr.ToString() + ")");

                //alle Ressourcen sichtbar?
                if (!Permissions.gbCheckTaskPermission(oClientInfo, "TimeInputAllRessources", oConnectionConfig.get_sProp("Owner", ""), "Zeitverfolgung (Alle Ressourcen sichtbar)"))
                {
                    //Ressource des aktuellen Nutzers ermitteln
                    int iResourceID = DataMethods.glGetDBValue(oClientInfo, "ResourceID", "tdResources", "UserInitials=" + DataTools.gsStr2Sql(oConnectionConfig.get_sProp("Owner", "")), -1, PublicEnums.wfEnumDataSources.wfDataSourceData);

                    //nur die vom Owner
                    sWhere = DataTools.gsClauseAnd(sWhere, "powp.ResourceID=" + iResourceID.ToString());
                }
            }
            else sWhere = "1=2";

            return sWhere;
        }


    }
}
