/*
 * Serves "VerkaufBudgetKunden": sales budgets per period, customer and division from
 * tdBudgetSalesCustomers, joined to tdCustomers. oGetRecordset uses sGetClause, or "1=2" for
 * header-only requests, and runs the paged query. sGetClause combines the division filter, the
 * Value1 period filter and the owner's customer permissions, with no CombinationsMark condition.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using DataTools = dorrador.Sys.Data.DataTools;
using StringFunctions = dorrador.Sys.Tools.StringFunctions;

namespace dorrador.BusinessTasks.Base.RestApi
{
    /// <summary>
    /// alle Verkaufsbudgets pro Kunde in SQL-Datenbank
    /// </summary>
   public class VerkaufBudgetKunden : IDataAccess
    {
        public VerkaufBudgetKunden()
        {
            sTypeName = "VerkaufBudgetKunden";
        }

        /// <summary>
        /// gibt den Inhalt des Wertetyps zurück
        /// </summary>
        /// <returns>sTypeContent</returns>
        public override string gsGetSummary()
        {
            return "Verkaufs-Budget pro Kunde/Betriebsstätte/Periode";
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

                string sColumns = " tdBudgetSalesCustomers.SalesPeriod as Periode,tdBudgetSalesCustomers.CustomerID as FK_KundeID,tdBudgetSalesCustomers.DivisionNr as FK_BetriebsstaetteID, tdBudgetSalesCustomers.TurnoverBudget as BudgetUmsatz,tdBudgetSalesCustomers.QuantityBudget as BudgetMenge,tdBudgetSalesCustomers.RevenueBudget as BudgetRoherloes" + StringFunctions.vbCrLf();
                // The INNER JOIN brings tdCustomers into scope for the customer permission clause.
                // Budget rows without a matching customer are not returned.
                string sTables = "tdBudgetSalesCustomers " + " WITH (NOLOCK) INNER JOIN tdCustomers  " + " WITH (NOLOCK) ON tdBudgetSalesCustomers.CustomerID=tdCustomers.CustomerID ";
                string sSort = "tdBudgetSalesCustomers.SalesPeriod,tdBudgetSalesCustomers.CustomerID,tdBudgetSalesCustomers.DivisionNr";
                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sColumns, sTables, sWhere, "", sSort, oQueryParams));
            }
            catch (Exception ex)
            {
                // The log source uses sTypeName, so it follows the name set in the constructor.
                oClientInfo.LogSysEvent("API", sTypeName + " oGetRecordset", ex);
                return null;
            }
        }

        /// <summary>
        /// A null or inactive config yields "1=2". Owner is not checked here, and a missing one is
        /// passed on as "".
        /// </summary>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sBudgetClause = "";
            if (oConnectionConfig == null)
                sBudgetClause="1=2";
            else
                if (oConnectionConfig.get_bProp("Active", false))
                {
                    // Columns are qualified with tdBudgetSalesCustomers because tdCustomers is
                    // also in the query. The period filter after this line uses the same qualified
                    // SalesPeriod.
                    if (oConnectionConfig.get_lProp("DivisionID", 0) > 0)
                        sBudgetClause = DataTools.gsClauseAnd(sBudgetClause, "(tdBudgetSalesCustomers.DivisionNr=" + oConnectionConfig.get_lProp("DivisionID", 0) + ")");
                    //filtert die zum Budget gehörigen Perioden
                    sBudgetClause = DataTools.gsClauseAnd(sBudgetClause, DataAccessMethods.sGetPeriodClause(oClientInfo, oConnectionConfig.get_sProp("Value1", ""), "tdBudgetSalesCustomers.SalesPeriod"));
                    //Filter auf Daten der Kunden
                    string sEntityClause = dorrador.Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers", oConnectionConfig.get_sProp("Owner", ""));
                    // The "Customers" permission clause is added only when it is not empty.
                    // Otherwise budgets are limited only by division and period.
                    if (sEntityClause.bIsNotNullOrEmpty())
                        sBudgetClause = DataTools.gsClauseAnd(sBudgetClause, sEntityClause);
                }
                else
                    sBudgetClause="1=2";
            return sBudgetClause;

        }
        
    }

}
