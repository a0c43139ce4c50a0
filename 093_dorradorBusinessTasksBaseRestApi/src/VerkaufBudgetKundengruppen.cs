/*
 * Serves sales budgets per customer group, division and period (turnover, quantity and gross
 * revenue) straight from one budget table, sorted by period, group and division. sGetClause
 * restricts the rows to the configured division and to the period condition built from the
 * connection's Value1 setting. Header requests and null or inactive configurations match no rows.
 */
using System;
using System.Net.Http;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class VerkaufBudgetKundengruppen:IDataAccess
    {
        public VerkaufBudgetKundengruppen() { sTypeName = "VerkaufBudgetKundengruppen"; }

        #region public
        public override string gsGetSummary()
        {
            return "Verkaufs-Budget pro Kundengruppe / abhängig der Einstellung mit aufgelösten Handelssets und definierten Filtern";
        }
        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return DataAccessMethods.wfEnumConnectionDataTypes.SalesBudgets;
        }
        #endregion

        #region private
        protected override dorrador.Sys.Data.Recordset oGetRecordset(dorrador.Sys.Data.ClientInfo oClientInfo, DynamicObject oConnectionConfig,QueryParams oQueryParams)
        {
            try
            {
				string sClause="";
                // A header request uses the never-true "1=2", so only the columns come back.
                if (oQueryParams.bHeaderOnly)
					sClause="1=2";
				else
					sClause = sGetClause(oClientInfo, oConnectionConfig);

                string sSQL = " SalesPeriod as Periode,CustomerGroup as FK_KundengruppeKurz,DivisionNr as FK_BetriebsstaetteID, TurnoverBudget as BudgetUmsatz,QuantityBudget as BudgetMenge,RevenueBudget as BudgetRoherloes" + StringFunctions.vbCrLf();
                string sTable = " tdBudgetSalesCustomerGroups  WITH (NOLOCK) ";
                string sSort = "SalesPeriod,CustomerGroup,DivisionNr";
				
				return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSQL, sTable, sClause, "", sSort, oQueryParams));
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("API","VerkaufBudgetKundengruppen oGetRecordset", ex);
                return null;
            }
        }
        /// <summary>
        /// A null or inactive configuration yields "1=2". Otherwise a DivisionID above zero adds an
        /// exact division match, so unlike the address export, rows without a division are
        /// excluded. The condition that sGetPeriodClause builds from Value1 on SalesPeriod is ANDed
        /// on in every active case.
        /// </summary>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sClause="";
            if (oConnectionConfig == null)
                sClause = "1=2";
            else if (oConnectionConfig.get_bProp("Active"))
            {
                if (oConnectionConfig.get_lProp("DivisionID") > 0)
                    sClause = DataTools.gsClauseAnd(sClause, "(DivisionNr=" + oConnectionConfig.get_lProp("DivisionID") + ")");

                sClause = DataTools.gsClauseAnd(sClause, DataAccessMethods.sGetPeriodClause(oClientInfo, oConnectionConfig.get_sProp("Value1"), "SalesPeriod", 0));
            }
			else
				sClause = "1=2";
			
			return sClause;
        }
        #endregion
    }
}
