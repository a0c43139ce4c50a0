/*
 * Serves "VerkaufBudgetBetriebsstaetten": sales budgets per period and division from
 * tdBudgetSalesDivisions. oGetRecordset takes its WHERE clause from sGetClause, or "1=2" for
 * header-only requests, and runs the paged query. sGetClause adds the division and period filters
 * plus the owner's division permissions, rewritten to this table's column.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using DataTools = dorrador.Sys.Data.DataTools;
using StringFunctions = dorrador.Sys.Tools.StringFunctions;

namespace dorrador.BusinessTasks.Base.RestApi
{
    /// <summary>
    /// alle Verkaufsbudgets pro Betriebsstätte in SQL-Datenbank
    /// </summary>
   public class VerkaufBudgetBetriebsstaetten : IDataAccess
    {
        public VerkaufBudgetBetriebsstaetten()
        {
            sTypeName = "VerkaufBudgetBetriebsstaetten";
        }

        /// <summary>
        /// gibt den Inhalt des Wertetyps zurück
        /// </summary>
        /// <returns>sTypeContent</returns>
        public override string gsGetSummary()
        {
            return "Verkaufs-Budget pro Betriebsstätte/Periode und definierten Filtern";
        }

        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return DataAccessMethods.wfEnumConnectionDataTypes.SalesBudgets;
        }

        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
        {
            try
            {
                string sWhere = "";
                if (oQueryParams.bHeaderOnly)
                    sWhere = "1=2";
                else
                {
                    sWhere = sGetClause(oClientInfo, oConnectionConfig);
                }
                // Output has period, division and the three budget figures. There is no product or
                // customer key.
                string sColumns = " SalesPeriod as Periode,DivisionNr as FK_BetriebsstaetteID, TurnoverBudget as BudgetUmsatz,QuantityBudget as BudgetMenge,RevenueBudget as BudgetRoherloes" + StringFunctions.vbCrLf();
                string sTables = " tdBudgetSalesDivisions " + " WITH (NOLOCK) ";
                string sSort = "SalesPeriod,DivisionNr";
                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sColumns, sTables, sWhere, "", sSort, oQueryParams));
                
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("API", "VerkaufBudgetBetriebsstaetten oGetRecordset", ex);
                return null;
            }
        }

        /// <summary>
        /// A null or inactive config gives "1=2". No CombinationsMark filter is applied for this
        /// type.
        /// </summary>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sBudgetClause = "";
            if (oConnectionConfig == null)
                sBudgetClause="1=2";
            else
                if (oConnectionConfig.get_bProp("Active", false))
                {
                    // The division filter applies only when DivisionID > 0. The period filter from
                    // Value1 is always added.
                    if (oConnectionConfig.get_lProp("DivisionID", 0) > 0)
                        sBudgetClause = DataTools.gsClauseAnd(sBudgetClause, "(DivisionNr=" + oConnectionConfig.get_lProp("DivisionID", 0) + ")");
                    //filtert die zum Budget gehörigen Perioden
                    sBudgetClause = DataTools.gsClauseAnd(sBudgetClause, DataAccessMethods.sGetPeriodClause(oClientInfo, oConnectionConfig.get_sProp("Value1", ""), "SalesPeriod"));
                    //Filter auf Daten der Betriebsstätte
                    string sEntityClause = dorrador.Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Divisions", oConnectionConfig.get_sProp("Owner", ""));
                    // The permission clause for "Divisions" is rewritten from
                    // tdDivisions.DivisionID to DivisionNr, because tdDivisions is not part of
                    // this query. Only that exact text is replaced.
                    if (sEntityClause.bIsNotNullOrEmpty())
                        sBudgetClause = DataTools.gsClauseAnd(sBudgetClause, sEntityClause.Replace("tdDivisions.DivisionID", "DivisionNr"));
                }
                else
                    sBudgetClause="1=2";
            return sBudgetClause;
        }
        
    }

}
