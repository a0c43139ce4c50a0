/*
 * Serves "VerkaufBudgetArtikelgruppen": sales budgets per period, product group and division from
 * tdBudgetSalesProductGroups. oGetRecordset gets its filter from sGetClause, or "1=2" for
 * header-only requests, then passes it to gsCreatePagedSQL. The filter applies the division, the
 * Value1 period setting and the Value2 CombinationsMark choice, but no permission clause.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using DataTools = dorrador.Sys.Data.DataTools;
using StringFunctions = dorrador.Sys.Tools.StringFunctions;

namespace dorrador.BusinessTasks.Base.RestApi
{
    /// <summary>
    /// alle Verkaufsbudgetartikelgruppen in SQL-Datenbank
    /// </summary>
   public class VerkaufBudgetArtikelgruppen : IDataAccess
    {
        public VerkaufBudgetArtikelgruppen()
        {
            sTypeName = "VerkaufBudgetArtikelgruppen";
        }

        /// <summary>
        /// gibt den Inhalt des Wertetyps zurück
        /// </summary>
        /// <returns>sTypeContent</returns>
        public override string gsGetSummary()
        {
            return "Verkaufs-Budget pro Artikelgruppe/Betriebsstätte/Periode / abhängig der Einstellung mit aufgelösten Handelssets und definierten Filtern";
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

                // Column names are unqualified because only one table is queried.
                string sColumns = " SalesPeriod as Periode,ProductGroup as FK_ArtikelgruppeKurz,DivisionNr as FK_BetriebsstaetteID, TurnoverBudget as BudgetUmsatz,QuantityBudget as BudgetMenge,RevenueBudget as BudgetRoherloes" + StringFunctions.vbCrLf();
                // No join is used, so the filters in sGetClause can only refer to this table's
                // columns.
                string sTables = " tdBudgetSalesProductGroups " + " WITH (NOLOCK) ";
                string sSort = "SalesPeriod,ProductGroup,DivisionNr";
                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sColumns, sTables, sWhere, "", sSort, oQueryParams));
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("API", "VerkaufBudgetArtikelgruppen oGetRecordset", ex);
                return null;
            }
        }

        /// <summary>
        /// A null or inactive config gives "1=2". Otherwise the division filter is added only when
        /// DivisionID &gt; 0, and the period and CombinationsMark conditions are always added.
        /// </summary>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sBudgetClause = "";
            if (oConnectionConfig == null)
                sBudgetClause="1=2";
            else
                if (oConnectionConfig.get_bProp("Active", false))
                {
                    // For example, DivisionID 4 adds "(DivisionNr=4)". With "SplitSetsYes" in
                    // Value2, rows with CombinationsMark 1 are left out, and with any other
                    // Value2, rows with 2 are left out.
                    if (oConnectionConfig.get_lProp("DivisionID", 0) > 0)
                        sBudgetClause = DataTools.gsClauseAnd(sBudgetClause, "(DivisionNr=" + oConnectionConfig.get_lProp("DivisionID", 0) + ")");
                    //filtert die zum Budget gehörigen Perioden
                    sBudgetClause = DataTools.gsClauseAnd(sBudgetClause, DataAccessMethods.sGetPeriodClause(oClientInfo, oConnectionConfig.get_sProp("Value1", ""), "SalesPeriod"));
                    //splitten oder nicht der Handelssets
                    if (oConnectionConfig.get_sProp("Value2", "")=="SplitSetsYes")
                        sBudgetClause = DataTools.gsClauseAnd(sBudgetClause, "(CombinationsMark IS NULL OR CombinationsMark = 0  Or CombinationsMark = 2)");
                    else
                        sBudgetClause = DataTools.gsClauseAnd(sBudgetClause, "(CombinationsMark IS NULL OR CombinationsMark = 0  Or CombinationsMark = 1)");
                }
                else
                    sBudgetClause="1=2";
            return sBudgetClause;

        }
        
    }

}
