/*
 * Serves "VerkaufBudgetArtikel": sales budget rows per period, product and division from
 * tdBudgetSalesProducts, with turnover, quantity and revenue budgets. oGetRecordset uses the
 * clause from sGetClause, or "1=2" for header-only requests, then builds and runs the paged query.
 * sGetClause limits rows by division, by the period setting in Value1, by the owner's product
 * permissions and by a CombinationsMark filter chosen through Value2.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using DataTools = dorrador.Sys.Data.DataTools;
using StringFunctions = dorrador.Sys.Tools.StringFunctions;

namespace dorrador.BusinessTasks.Base.RestApi
{
    /// <summary>
    /// alle Verkaufs-Budgets pro Artikel
    /// </summary>
    public class VerkaufBudgetArtikel:IDataAccess
    {
        public VerkaufBudgetArtikel()
        {
            sTypeName = "VerkaufBudgetArtikel";
        }

        /// <summary>
        /// gibt den Inhalt des Wertetyps zurück
        /// </summary>
        /// <returns>sTypeContent</returns>
        public override string gsGetSummary()
        {
            return "Verkaufs-Budget pro Artikel/Betriebsstätte/Periode und abhängig der Einstellung mit aufgelösten Handelssets und definierten Filtern";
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

                string sColumns = " tdBudgetSalesProducts.SalesPeriod as Periode,tdBudgetSalesProducts.ProductID as FK_ArtikelID,tdBudgetSalesProducts.DivisionNr as FK_BetriebsstaetteID, tdBudgetSalesProducts.TurnoverBudget as BudgetUmsatz,tdBudgetSalesProducts.QuantityBudget as BudgetMenge,tdBudgetSalesProducts.RevenueBudget as BudgetRoherloes" + StringFunctions.vbCrLf();
                // The INNER JOIN puts tdProducts in scope for the product permission clause.
                // Budget rows whose ProductID has no product are dropped.
                string sTables = "tdBudgetSalesProducts " + " WITH (NOLOCK) INNER JOIN tdProducts " + " WITH (NOLOCK) ON tdBudgetSalesProducts.ProductID=tdProducts.ProductID ";
                string sSort = "tdBudgetSalesProducts.SalesPeriod,tdBudgetSalesProducts.ProductID,tdBudgetSalesProducts.DivisionNr";
                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sColumns, sTables, sWhere, "", sSort, oQueryParams));
            }
            catch (Exception ex)
            {
                // The log source is built from sTypeName, so it follows the name set in the
                // constructor.
                oClientInfo.LogSysEvent("API", sTypeName + " oGetRecordset", ex);
                return null;
            }
        }

        /// <summary>
        /// A null or inactive config gives "1=2". Unlike the product types, Owner is not required
        /// here. If it is missing, "" is passed to the permission lookup.
        /// </summary>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sBudgetClause = "";
            if (oConnectionConfig == null)
                sBudgetClause="1=2";
            else
                if (oConnectionConfig.get_bProp("Active", false))
                {
                    // A DivisionID of 0 or below adds no division filter. After this, the period
                    // clause built by sGetPeriodClause from the Value1 setting is always added on
                    // SalesPeriod.
                    if (oConnectionConfig.get_lProp("DivisionID", 0) > 0)
                        sBudgetClause = DataTools.gsClauseAnd(sBudgetClause, "(tdBudgetSalesProducts.DivisionNr=" + oConnectionConfig.get_lProp("DivisionID", 0) + ")");
                    //filtert die zum Budget gehörigen Perioden
                    sBudgetClause = DataTools.gsClauseAnd(sBudgetClause, DataAccessMethods.sGetPeriodClause(oClientInfo, oConnectionConfig.get_sProp("Value1", ""), "tdBudgetSalesProducts.SalesPeriod"));
                    //Filter auf Daten der Artikel
                    string sEntityClause = dorrador.Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products", oConnectionConfig.get_sProp("Owner", ""));
                    // The permission clause is added only when it is not empty. Then the exact
                    // value "SplitSetsYes" in Value2 keeps CombinationsMark NULL, 0 or 2, and any
                    // other value, including a missing one, keeps NULL, 0 or 1.
                    if (sEntityClause.bIsNotNullOrEmpty())
                        sBudgetClause = DataTools.gsClauseAnd(sBudgetClause, sEntityClause);
                    //splitten oder nicht der Handelssets
                    if (oConnectionConfig.get_sProp("Value2", "")=="SplitSetsYes")
                        sBudgetClause = DataTools.gsClauseAnd(sBudgetClause, "(tdBudgetSalesProducts.CombinationsMark IS NULL OR tdBudgetSalesProducts.CombinationsMark = 0  Or tdBudgetSalesProducts.CombinationsMark = 2)");
                    else
                        sBudgetClause = DataTools.gsClauseAnd(sBudgetClause, "(tdBudgetSalesProducts.CombinationsMark IS NULL OR tdBudgetSalesProducts.CombinationsMark = 0  Or tdBudgetSalesProducts.CombinationsMark = 1)");
                }
                else
                    sBudgetClause="1=2";
            // In the active case the clause always has at least the period and CombinationsMark
            // parts.
            return sBudgetClause;

        }
        
    }

}
