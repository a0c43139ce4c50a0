/*
 * Lists resources with their type, group, assigned user, linked employee and attribute values of
 * entity 9500. oGetRecordset builds columns and tables around alias r and takes the filter from
 * sGetClause unless only headers are requested. It then runs the paged SQL from gsCreatePagedSQL.
 * Failures are logged and return null. sGetClause adds only the Resources permission clause, and
 * only when the configuration is active and names an Owner. Otherwise, and on any exception, it
 * yields 1=2.
 */
using System;
using dorrador.Sys.Permissions;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
namespace dorrador.BusinessTasks.Base.RestApi
{
    /// <summary>
    /// Klasse zur Abfrage der Ressourcendaten
    /// </summary>
    public class Ressource : IDataAccess
    {
        /// <summary>
        /// This one constant feeds both the attribute column lookup and the EntityID condition of
        /// the avResources join, so both refer to the same entity.
        /// </summary>
        private const int lEntityID = 9500; //id der Tabelle/Entität

        /// <summary>
        /// initialisiert die Instanz der Klasse
        /// </summary>
        public Ressource()
        {
            sTypeName = "Ressource";
        }
        /// <summary>
        /// Beschreibung der Schnittstelle
        /// </summary>
        /// <returns></returns>
        public override string gsGetSummary()
        {
            return "Ressource mit Infos zu Art der Ressource und Verbindung zum Mitarbeiter";
        }

        /// <summary>
        /// liefert den Konfigurationsdatentyp (in den Einstellungen eindeutige ID für die View/Entität)
        /// </summary>
        /// <returns></returns>
        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return DataAccessMethods.wfEnumConnectionDataTypes.ResourcesEmployees;
        }

        /// <summary>
        /// liefert die angeforderten Daten als Recordset
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="oConnectionConfig"></param>
        /// <param name="oQueryParams"></param>
        /// <returns></returns>
        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
        {
            try
            {
                
                string sFilter = "";
                // The always-false 1=2 returns the column layout without rows for header-only
                // requests.
                if (oQueryParams.bHeaderOnly)
                    sFilter = "1=2";
                else
                    sFilter = sGetClause(oClientInfo, oConnectionConfig);

                string sAttributeCols = "";
                sAttributeCols = DataAccessMethods.gsGetAttributeColumns(oClientInfo, lEntityID, "Ressource_", "avResources");

                //Felder definieren
                string sCols = "ResourceID as PK_RessourceID,ResourceTypeDesc as Ressourcentyp,ResourceDesc as Bezeichnung,rg.ResourceGroupDesc as Ressourcengruppe,UserInitials as ZugeordneterBenutzer,  CASE WHEN r.EntityName='Employees' THEN r.EntityID ELSE 0 END as FK_MitarbeiterID,InActive AS Inaktiv" + sAttributeCols;

                //kompletter wfinsight - die Tabellen kommen listenartig verbandet
                string sTables = " tdResources r WITH (NOLOCK) " +StringFunctions.vbCrLf() + 
                    " LEFT JOIN tdResourceGroups rg  WITH (NOLOCK) on r.ResourceGroupID=rg.ResourceGroupID " + 
                    " LEFT JOIN tdAttributeValues avResources WITH (NOLOCK) ON r.ResourceID=avResources.RecordID and avResources.EntityID=" + lEntityID .ToString() + StringFunctions.vbCrLf() +
                    " INNER JOIN tdResourceTypes rt WITH (NOLOCK) ON r.ResourceTypeID=rt.ResourceTypeID "
                    ;

                //Primärschlüssel definieren
                string sPK = " ResourceID ";

                // FK_MitarbeiterID carries r.EntityID only when EntityName is Employees, otherwise
                // 0. The INNER JOIN on tdResourceTypes drops resources whose type has no row,
                // while the group and attribute joins are LEFT. ResourceID is the paging key, and
                // the sort argument is empty.
                Recordset rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sCols, sTables, sFilter, "", sPK, oQueryParams));

                return rs;
            }
            catch (Exception e)
            {
                // Query errors are logged with this method's name, and the caller gets null.
                oClientInfo.LogSysEvent("API", "Ressource oGetRecordset", e);
                return null;
            }

        }

        /// <summary>
        /// liefert die Filterbedingung aus der Konfiguration inkl. Datensatzberechtigungen
        /// </summary>
        /// <param name="oConnectionConfig"></param>
        /// <returns></returns>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sFilter = "";
            // Any exception while reading the configuration or building the permission clause sets
            // the filter to 1=2, so no rows come back. The exception message is logged.
            try
            {
                //keine Config -> Abbruch
                if (oConnectionConfig == null)
                    sFilter = "1=2";
                else
                {
                    //Config aktiv?
                    if (oConnectionConfig.get_bProp("Active", false)
                        && oConnectionConfig.get_sProp("Owner", "").Length >0)
                    {
                        //Datensatzberechtigungen einhängen
                        string sPermissionsClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Resources", oConnectionConfig.get_sProp("Owner", ""));
                        // With an active configuration and an Owner but an empty permission
                        // clause, sFilter stays empty and no condition is added.
                        if (sPermissionsClause.bIsNotNullOrEmpty())
                        {
                            // Permission terms name tdResources. They are rewritten to the alias r
                            // used in FROM, so tdResources.X becomes r.X.
                            sPermissionsClause = sPermissionsClause.Replace("tdResources.", "r.");
                            sFilter = DataTools.gsClauseAnd(sFilter, sPermissionsClause);
                        }
                    }
                    else
                        sFilter = "1=2";
                }
            }
            catch(Exception ex)
            {
                sFilter = "1=2";
                oClientInfo.LogSysEvent("Fehler in Ressource:" + ex.Message);
            }
            return sFilter;
        }

    }

}
