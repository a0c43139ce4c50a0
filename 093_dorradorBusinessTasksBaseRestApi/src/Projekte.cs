/*
 * Serves the project master from tdProjects with project state text and entity attributes under
 * entity id lEntityID. oGetRecordset builds the paged query. sGetClause limits rows by division
 * and by the Owner's record-level permission clause for Projects. Header-only calls, a null or
 * inactive config, or a missing Owner produce the false predicate 1=2, and errors return null.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class Projekte : IDataAccess
    {
        /// <summary>
        /// This value is used both for the attribute columns and for the av join condition, which
        /// keeps the two in agreement.
        /// </summary>
        private const int lEntityID = 6100;

        public Projekte() :base() 
        {
            sTypeName = "Projekte";
        }
        
        public override string gsGetSummary()
        {
            return "kompletter Projektstamm mit definierten Filtern/Datensatzberechtigungen"; 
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
                // 1=2 returns the column structure without rows for header-only requests.
                if (oQueryParams.bHeaderOnly)
                    sWhere = "1=2";
                else
                   sWhere= sGetClause(oClientInfo, oConnectionConfig); 

                //Attribute für Header-Level
                string sLines = "";
                // The attribute columns use the prefix Projekt_ on alias av and are appended after
                // the last fixed column.
                sLines = DataAccessMethods.gsGetAttributeColumns(oClientInfo, lEntityID, "Projekt_", "av");


                //Felder
                string sColumns = 
                    " ProjectID AS PK_ProjektID,DivisionNr AS FK_BetriebsstaetteID, CustomerID AS FK_KundeID, ProjectNumber AS Projektnummer, p.Matchcode AS Projektbezeichnung," + StringFunctions.vbCrLf() +
                    " IsCompleted AS Abgeschlossen, p.StartDate AS Startdatum, p.ProjectManager AS FK_VerantwortlicherBenutzerKurz , EndDate AS Enddatum, " + StringFunctions.vbCrLf() +
                    " BudgetHours AS GeplanteArbeitsstunden, p.ProjectGroup AS FK_ProjektgruppeKurz,ProjectStateDesc AS Projektstatus ,p.InActive AS Inaktiv," + StringFunctions.vbCrLf() +
                    " p.CreationDate as Anlagedatum,p.CreationUser as FK_AnlagebenutzerKurz, " + StringFunctions.vbCrLf() +
                    " p.ChangeDate as Aenderungsdatum,p.ChangeUser as FK_AenderungsbenutzerKurz " + sLines;


                //From
                string sFrom = " tdProjects p  WITH (NOLOCK)" + StringFunctions.vbCrLf() +
                    " LEFT JOIN tdAttributeValues av WITH (NOLOCK) ON p.ProjectID=av.RecordID and av.EntityID=" + lEntityID.ToString() + StringFunctions.vbCrLf() +
                    " LEFT JOIN tdProjectStates ps  WITH (NOLOCK) ON p.ProjectState=ps.ProjectStateName ";
              

                //eindeutiger Index für Abfrage-Paging
                string sUnique = " ProjectID";

                // ProjectID is the paging key. The empty argument adds no further sort order.
                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sColumns, sFrom, sWhere, "", sUnique, oQueryParams));
            }
            catch (Exception ex)
            {
                // The exception is logged under a fixed label, and the caller gets null.
                oClientInfo.LogSysEvent("API", "Projekte oGetRecordset", ex);
                return null;
            }
        }

        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            //zusätzlichen WHERE Bedingungen
            string sWhere = "";
            if (oConnectionConfig == null)
                sWhere = "1=2";
            else if (oConnectionConfig.get_bProp("Active", false) && oConnectionConfig.get_sProp("Owner", "").Length > 0)
            {
                //Configs prüfen
                long lNr = oConnectionConfig.get_lProp("DivisionID", 0);
                // With DivisionID 2, projects with DivisionNr NULL, 0 or 2 remain. A DivisionID of
                // 0 or less adds no condition.
                if (lNr > 0)
                    sWhere = DataTools.gsClauseAnd(sWhere, "(p.DivisionNr IS NULL OR p.DivisionNr=0 OR p.DivisionNr=" + lNr.ToString() + ")");

                string sPermission = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Projects", oConnectionConfig.get_sProp("Owner", ""));
                // The permission clause is written against tdProjects, so its qualifier is
                // replaced with the alias p used in sFrom.
                if (sPermission.bIsNotNullOrEmpty())
                    sWhere = DataTools.gsClauseAnd(sWhere, sPermission.Replace("tdProjects.", "p."));
             }
            else sWhere = "1=2";

            return sWhere;
        }


    }
}
