/*
 * Serves project budget usage rows, joined to their budget and budget group, for the Projects
 * connection type. The rows are not keyed by a project alias of their own. sGetClause therefore
 * builds division and entity-permission conditions against tdProjects alias p and wraps them in a
 * ProjectID subquery. oGetRecordset pages the result by ProjectBudgetsUsageID.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class Projektbudgets : IDataAccess
    {
        public Projektbudgets() :base() 
        {
            sTypeName = "Projektbudgets";
        }
        
        public override string gsGetSummary()
        {
            return "Budget-Einträge zu den Projekten"; 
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
                // Header-only requests get the false predicate 1=2 and return only the column
                // layout.
                if (oQueryParams.bHeaderOnly)
                    sWhere = "1=2";
                else
                   sWhere= sGetClause(oClientInfo, oConnectionConfig); 

                //Felder
                string sColumns = 
                    " ProjectID AS FK_ProjektID, BudgetNumber as Budgetnummer,BudgetGroupNumber AS Budgetgruppennummer,BudgetGroupDesc AS BudgetGruppenbezeichnung," + StringFunctions.vbCrLf() +
                    " BudgetUsageDesc as Beschreibung,pbu.ProductID AS FK_ZugeordneterArtikel,BudgetManager AS FK_VerantwortlicherBenutzerKurz,BudgetUsageAmount as BudgetBetrag ";


                //From
                string sFrom = " tdProjectBudgetsUsage pbu WITH (NOLOCK)" + StringFunctions.vbCrLf() +
                    " INNER JOIN tdProjectBudgets pb  WITH (NOLOCK)ON pbu.BudgetID=pb.BudgetID " + StringFunctions.vbCrLf() +
                    " LEFT JOIN tdProjectBudgetGroups pbg on pb.BudgetGroupID=pbg.BudgetGroupID ";
              

                //eindeutiger Index für Abfrage-Paging
                string sUnique = " ProjectBudgetsUsageID";

                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sColumns, sFrom, sWhere, "", sUnique, oQueryParams));
            }
            catch (Exception ex)
            {
                // The log label is fixed text rather than sTypeName, and null is returned.
                oClientInfo.LogSysEvent("API", "Projektbudgets oGetRecordset", ex);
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
                if (lNr > 0)
                    sWhere = DataTools.gsClauseAnd(sWhere, "(p.DivisionNr IS NULL OR p.DivisionNr=0 OR p.DivisionNr=" + lNr.ToString() + ")");

                // The entity-permission clause for Projects is computed for the Owner. Its
                // tdProjects. qualifiers are rewritten to p. because the subquery names the table
                // p.
                string sPermission = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Projects", oConnectionConfig.get_sProp("Owner", ""));
                if (sPermission.bIsNotNullOrEmpty())
                    sWhere = DataTools.gsClauseAnd(sWhere, sPermission.Replace("tdProjects.", "p."));

                // The subquery is built only when at least one condition exists. If there is no
                // division and no permission clause, sWhere stays empty and all budget rows are
                // returned.
                if (sWhere.Length>0)
                    sWhere = "pbu.ProjectID IN (SELECT ProjectID FROM tdProjects p WHERE " + sWhere+")";
             }
            else sWhere = "1=2";

            return sWhere;
        }


    }
}
