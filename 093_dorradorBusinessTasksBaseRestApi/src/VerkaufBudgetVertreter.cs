/*
 * Serves sales budgets per representative, division and period, sorted by those three. The budget
 * table is inner-joined to tdRepresentatives, so a budget whose representative has no row there is
 * left out. Every column is qualified with its table name. For an active connection sGetClause
 * combines division, period and representative permission filters.
 */
using System;
using System.Net.Http;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class VerkaufBudgetVertreter:IDataAccess
    {
        public VerkaufBudgetVertreter() { sTypeName = "VerkaufBudgetVertreter"; }

        #region public
        public override string gsGetSummary()
        {
            return "Verkaufs-Budget pro Vertreter/Betriebsstätte/Periode";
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
                if (oQueryParams.bHeaderOnly)
					sClause="1=2";
				else
					sClause = sGetClause(oClientInfo, oConnectionConfig);
                
				string sSQL = " tdBudgetSalesRepresentatives.SalesPeriod as Periode,tdBudgetSalesRepresentatives.RepresentativeID as FK_VertreterID,tdBudgetSalesRepresentatives.DivisionNr as FK_BetriebsstaetteID, tdBudgetSalesRepresentatives.TurnoverBudget as BudgetUmsatz,tdBudgetSalesRepresentatives.QuantityBudget as BudgetMenge,tdBudgetSalesRepresentatives.RevenueBudget as BudgetRoherloes" + StringFunctions.vbCrLf();
                string sTable = "tdBudgetSalesRepresentatives  WITH (NOLOCK) INNER JOIN tdRepresentatives  WITH (NOLOCK)  ON tdBudgetSalesRepresentatives.RepresentativeID=tdRepresentatives.RepresentativeID ";
                string sSort = "tdBudgetSalesRepresentatives.SalesPeriod,tdBudgetSalesRepresentatives.RepresentativeID,tdBudgetSalesRepresentatives.DivisionNr";

				return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSQL, sTable, sClause, "", sSort, oQueryParams));
            }
            catch (Exception ex)
            {
                // The error is logged under the type name set in the constructor.
                oClientInfo.LogSysEvent("API", sTypeName+" oGetRecordset", ex);
                return null;
            }
        }
        /// <summary>
        /// A null or inactive configuration yields "1=2". Otherwise an optional exact division
        /// match and the Value1 period condition are built first. gsReplaceClientInfos then runs
        /// over these two conditions only, and the owner's Representatives permission clause is
        /// added afterwards, so it does not pass through that replacement.
        /// </summary>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sClause="";
            if (oConnectionConfig == null)
                sClause = "1=2";
            else if (oConnectionConfig.get_bProp("Active"))
            {
                if (oConnectionConfig.get_lProp("DivisionID") > 0)
                    sClause = DataTools.gsClauseAnd(sClause, "(tdBudgetSalesRepresentatives.DivisionNr=" + oConnectionConfig.get_lProp("DivisionID") + ")");

                // Value1 from the configuration goes to sGetPeriodClause with the table-qualified
                // SalesPeriod column, and the last argument is 0, as in the other budget exports.
                sClause = DataTools.gsClauseAnd(sClause, DataAccessMethods.sGetPeriodClause(oClientInfo, oConnectionConfig.get_sProp("Value1"), "tdBudgetSalesRepresentatives.SalesPeriod", 0));

                sClause = DataTools.gsReplaceClientInfos(oClientInfo, sClause);

                string sPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Representatives", oConnectionConfig.get_sProp("Owner"));
                if (sPermissionClause.bIsNotNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, sPermissionClause);
            }
			else
				sClause = "1=2";
			
			return sClause;
        }
        #endregion
    }
}
