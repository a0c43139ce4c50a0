/*
 * Serves sales budgets per representative group, division and period from a single budget table,
 * sorted by period, group and division. Header requests and null or inactive configurations get
 * "1=2" and match nothing. Otherwise an optional exact division match is ANDed with a period
 * condition derived from the connection's Value1 setting.
 */
using System;
using System.Net.Http;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class VerkaufBudgetVertretergruppen:IDataAccess
    {
        public VerkaufBudgetVertretergruppen() { sTypeName = "VerkaufBudgetVertretergruppen"; }

        #region public
        public override string gsGetSummary()
        {
            return "Verkaufs-Budget pro Vertretergruppe / Betriebsstätte / Periode";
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
                // The never-true "1=2" returns the column layout without rows for header requests.
                if (oQueryParams.bHeaderOnly)
					sClause="1=2";
				else
					sClause = sGetClause(oClientInfo, oConnectionConfig);
                
				string sSQL = " SalesPeriod as Periode,RepresentativeGroup as FK_VertretergruppeKurz,DivisionNr as FK_BetriebsstaetteID, TurnoverBudget as BudgetUmsatz,QuantityBudget as BudgetMenge,RevenueBudget as BudgetRoherloes" + StringFunctions.vbCrLf();
                string sTable = " tdBudgetSalesRepresentativeGroups WITH (NOLOCK) ";
                string sSort = "SalesPeriod,RepresentativeGroup,DivisionNr";
				
				return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSQL, sTable, sClause, "", sSort, oQueryParams));
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("API", "VerkaufBudgetVertretergruppen oGetRecordset", ex);
                return null;
            }
        }
        /// <summary>
        /// sGetClause starts empty and ANDs on the division condition only when DivisionID is above
        /// zero. The sGetPeriodClause condition on SalesPeriod is always added for an active
        /// connection.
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
