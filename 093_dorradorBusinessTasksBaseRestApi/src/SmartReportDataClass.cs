/*
 * Exposes one SmartReport SQL source, named by sTypeName, as an API data set. The source's SQL
 * parts come from tdSmartReportSQLDataSource, are narrowed by OData filter parameters and are
 * wrapped by gsCreatePagedSQL. A null result means access was refused, the source is unknown or an
 * error occurred.
 */
using System;
using System.ComponentModel.Design;
using System.Data.SqlClient;
using System.Runtime.Remoting.Messaging;
using System.Security.Policy;
using System.Web.Http.OData;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.RestApi
{
	public class SmartReportDataClass : IDataAccess
	{

		public string sSourceDesc;
		public string sInfoText;

		public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
		{
			return DataAccessMethods.wfEnumConnectionDataTypes.SmartReportData;
		}

		public override string gsGetSummary()
		{
			return sInfoText;
		}

		protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
		{
			string sSourceName = sTypeName;

			try
			{
				// Strips the 21-character registration prefix, so SmartReportDataClass_Sales
				// becomes Sales.
				if (sSourceName.StartsWith("SmartReportDataClass_")) sSourceName = sSourceName.Substring(21);

				// Connections with IndividualDatasourcePermissions -1 may read only sources that
				// have an Active -1 row for them; without a config this check is skipped.
				if (oConnectionConfig != null && oConnectionConfig.get_lProp("APIConnectionID", 0) != 0)
				{
					if (DataMethods.glGetDBValue(oClientInfo, "IndividualDatasourcePermissions", "tdAPIConnections",
						"APIConnectionID=" + oConnectionConfig.get_lProp("APIConnectionID", 0).ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) == -1)
					{

						if (DataMethods.glGetDBValue(oClientInfo, "Active", "tdAPIConnectionSettingsSQLDataSources",
							"APIConnectionID=" + oConnectionConfig.get_lProp("APIConnectionID", 0).ToString() + " AND SourceName=" + sSourceName.gs2Sql()
							, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) != -1)
						{
							return null;
						}
					}

				}


				Recordset rsSR = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSmartReportSQLDataSource"
						, "SourceName=" + sSourceName.gs2Sql(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				if (rsSR.EOF) return null;

				string sSQLFields = rsSR["SQLFields"].sValue;
				string sSQLTables = rsSR["SQLTables"].sValue;
				// The clause 1=2 returns the columns with no rows. It is used for header-only
				// requests, a missing config or an inactive connection.
				string sSQLClause = "";
				if (oQueryParams.bHeaderOnly) sSQLClause = "1=2";
				else if (oConnectionConfig == null) sSQLClause = "1=2";
				else if (!oConnectionConfig.get_bProp("Active", false)) sSQLClause = "1=2";
				else sSQLClause = rsSR["SQLClause"].sValue;

				string sSQLOrderBy = rsSR["SQLOrderBy"].sValue;
                string sSQLGroupBy = rsSR["SQLGroupBy"].sValue;

				string sSQLExtraClause = "";

				// A filter whose field names a parameter of this source fills $ParamName$ in that
				// parameter's AddClause. The value's quotes are stripped and it is re-quoted for
				// SQL, and DATE values that do not parse become now. For example, AddClause
				// k.Nr=$Kunde$ with filter Kunde eq 'A1' gives k.Nr= followed by A1 quoted by
				// gs2Sql. Filters that name no parameter are ignored.
				var aFilters = this.goParseODataFilter(oQueryParams.sFilter);
				Recordset rsSR2 = DataMethods.grsGetDBRecordset(oClientInfo, "ParamName,CtlType,AddClause", "tdSmartReportSQLDataSourceParams"
					, "SourceName=" + sSourceName.gs2Sql(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				while (!rsSR2.EOF)
				{
					foreach (var item in aFilters)
					{
						if (item.Feld == rsSR2["ParamName"].sValue)
						{
							string sValue = item.Wert;
							if (sValue.StartsWith("'")) sValue = sValue.Substring(1);
							if (sValue.EndsWith("'")) sValue = sValue.Substring(0, sValue.Length - 1);

							switch (rsSR2["CtlType"].sValue)
							{
								case "DATE":
									if (DataTypeFunctions.IsDate(sValue)) sValue = DataTools.gsDate2Sql(DataTypeFunctions.gdtCDate(sValue));
									else sValue = DataTools.gsDate2Sql(DateTime.Now);
									break;
								default:
									sValue = sValue.gs2Sql();
									break;
							}

							string sAddClause = rsSR2["AddClause"].sValue.Replace("$" + rsSR2["ParamName"].sValue + "$", sValue);

							sSQLExtraClause = DataTools.gsClauseAnd(sSQLExtraClause, sAddClause);
						}
					}
					rsSR2.MoveNext();
				}

				if (sSQLExtraClause.Length > 0)
				{
					sSQLClause = DataTools.gsClauseAnd(sSQLClause, sSQLExtraClause);
				}

				Recordset rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSQLFields, sSQLTables, sSQLClause, sSQLGroupBy, sSQLOrderBy, oQueryParams));

				return rs;

			}
			catch (Exception ex)
			{
				// The error is logged and null is returned, which goCreateEDM then logs as RS is
				// nothing.
				oClientInfo.LogSysEvent("API","SmartReportDataClass " + sSourceName + " oGetRecordset", ex);
				return null;
			}

		}

	}
}
