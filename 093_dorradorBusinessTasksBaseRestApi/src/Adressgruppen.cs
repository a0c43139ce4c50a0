/*
 * Builds the paged query for address groups, listing each group together with the descriptions of
 * its first and second tree levels. oGetRecordset takes its WHERE clause from sGetClause and
 * passes it, with the fixed select, join and order, to gsCreatePagedSQL. Active connections get no
 * row filter, while missing or inactive ones get the never-true 1=2.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;


namespace dorrador.BusinessTasks.Base.RestApi
{

	public class Adressgruppen : IDataAccess
	{
		public Adressgruppen() : base()
		{
			sTypeName = nameof(Adressgruppen);

		}

		public override string gsGetSummary()
		{
			return "";
		}

		public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
		{
			return DataAccessMethods.wfEnumConnectionDataTypes.Addresses;
		}


		protected override Sys.Data.Recordset oGetRecordset(Sys.Data.ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
		{
			try
			{
				string sClause = "";
				if (oQueryParams.bHeaderOnly) sClause = "1=2";
				else sClause = sGetClause(oClientInfo, oConnectionConfig);

				// AdressgruppeErsteEbene and AdressgruppeZweiteEbene come from the agMain and
				// agSub1 self-joins below and are NULL when no such level group exists.
				string sSql = " ag.AddressGroupName AS PK_AdressgruppeKurz,ag.AddressGroupDesc AS AdressgruppeBeschreibung,ag.AddressGroupTree AS AdressgruppeBaum , agMain.AddressGroupDesc as AdressgruppeErsteEbene,agSub1.AddressGroupDesc as AdressgruppeZweiteEbene";

				// The levels are matched by tree prefix. A group with a 15-character tree takes
				// the groups whose trees equal its first 5 and first 10 characters. A 5-character
				// group matches itself as agMain, but no tree of length 10 equals it, so its
				// agSub1 is NULL.
				string sSqlFrom = "tdAddressGroups ag  WITH (NOLOCK) " + StringFunctions.vbCrLf() +
					//Ebenen-Objekte
					" LEFT JOIN tdAddressGroups agMain WITH (NOLOCK) ON LEFT(ag.AddressGroupTree,5)=agmain.AddressGroupTree AND LEN(ISNULL(agMain.AddressGroupTree,''))=5 " + StringFunctions.vbCrLf() +
					" LEFT JOIN tdAddressGroups agSub1 WITH (NOLOCK) ON LEFT(ag.AddressGroupTree,10)=agSub1.AddressGroupTree AND LEN(ISNULL(agSub1.AddressGroupTree,''))=10 " + StringFunctions.vbCrLf()
					;

				// Sorting by the tree first keeps each group next to its subgroups in the paged
				// output.
				string sOrderBy = " ag.AddressGroupTree,ag.AddressGroupName";

				Recordset rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSql, sSqlFrom, sClause, "", sOrderBy, oQueryParams));

				return rs;
			}
			catch (System.Exception E)
			{
				oClientInfo.LogSysEvent("API", "Adressgruppen oGetRecordset", E);

				return null;
			}
		}

		private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
		{

			string sClause = "";

			if (oConnectionConfig == null) sClause = "1=2";
			else
			{

				// An active connection leaves the clause empty, so all address groups are returned
				// without division or permission limits.
				if (oConnectionConfig.get_bProp("Active", false) == true)
				{
				}
				else sClause = "1=2";
			}

			return sClause;
		}

	}
}
