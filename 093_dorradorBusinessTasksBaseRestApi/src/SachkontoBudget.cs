/*
 * Builds the paged query for budget entries per general ledger account from tdAccountBudgetPos.
 * oGetRecordset takes the WHERE clause from sGetClause and passes it to gsCreatePagedSQL. For an
 * active connection, the clause always limits rows to AccountType 0, to one budget given by
 * Value2, and to the periods that sGetPeriodClause derives from Value1. When DivisionID is set, it
 * also limits rows to that division.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;


namespace dorrador.BusinessTasks.Base.RestApi
{

	public class SachkontoBudget : IDataAccess
	{
		public SachkontoBudget() : base()
		{
			sTypeName = nameof(SachkontoBudget);

		}

		public override string gsGetSummary()
		{
			return "Budget-Einträge pro Sachkonto mit definierten Filtern";
		}

		
		public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
		{
			return DataAccessMethods.wfEnumConnectionDataTypes.Accounting;
		}


		protected override Sys.Data.Recordset oGetRecordset(Sys.Data.ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
		{
			try
			{
				string sClause = "";
				// Header-only requests use 1=2 and return no rows.
				if (oQueryParams.bHeaderOnly) sClause = "1=2";
				else sClause = sGetClause(oClientInfo, oConnectionConfig);

				string sSql = " AccountID as FK_SachkontoID,BookingPeriod as Periode,DivisionNr as FK_BetriebsstaetteID, BudgetValueDebit as BudgetSoll,  " + StringFunctions.vbCrLf() +
							  " BudgetValueCredit as BudgetHaben, BudgetValueCarry as BudgetVortrag  " + StringFunctions.vbCrLf();

				string sSqlFrom = " tdAccountBudgetPos  WITH (NOLOCK) " + StringFunctions.vbCrLf();
				// BudgetID is not in the select list but still sets the primary order, ahead of
				// period and account.
				string sOrderBy = "BudgetID,BookingPeriod,AccountID";

				Recordset rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSql, sSqlFrom, sClause, "", sOrderBy, oQueryParams));

				return rs;
			}
			catch (System.Exception E)
			{
				// Errors are logged and returned as null.
				oClientInfo.LogSysEvent("API", "SachkontoBudget oGetRecordset", E);

				return null;
			}
		}

		private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
		{

			string sClause = "";

			if (oConnectionConfig == null) sClause = "1=2";
			else
			{

				if (oConnectionConfig.get_bProp("Active", false) == true)
				{

					// Every active feed is limited to AccountType 0.
					sClause = DataTools.gsClauseAnd(sClause, "AccountType=0");

					// This is an exact match. Unlike the address and product feeds, entries with
					// division NULL or 0 are not let through.
					if (oConnectionConfig.get_lProp("DivisionID", 0) > 0) sClause = DataTools.gsClauseAnd(sClause, "(DivisionNr=" + oConnectionConfig.get_lProp("DivisionID").ToString() + ")");

					// Value1 is passed unchanged to sGetPeriodClause, which builds the condition
					// on the BookingPeriod column.
					sClause = DataTools.gsClauseAnd(sClause, DataAccessMethods.sGetPeriodClause(oClientInfo, oConnectionConfig.get_sProp("Value1", ""), "BookingPeriod"));

					// When Value2 is missing, its default 0 produces BudgetID=0, so only budget 0
					// is returned.
					sClause = DataTools.gsClauseAnd(sClause, "BudgetID=" + oConnectionConfig.get_lProp("Value2", 0).ToString());

				}
				else sClause = "1=2";
			}

			return sClause;
		}

	}
}
