/*
 * Builds the paged query for product groups, giving each group the descriptions of its first and
 * second tree level and its inactive flag. oGetRecordset gets the WHERE clause from sGetClause and
 * passes it, with a fixed select, two self-joins and an order, to gsCreatePagedSQL. Active
 * connections see every group, while missing or inactive connections get the never-true 1=2.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;


namespace dorrador.BusinessTasks.Base.RestApi
{

	public class Artikelgruppen : IDataAccess
	{
		public Artikelgruppen() : base()
		{
			sTypeName = nameof(Artikelgruppen);

		}

		public override string gsGetSummary()
		{
			return "";
		}

		public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
		{
			return DataAccessMethods.wfEnumConnectionDataTypes.Products;
		}


		protected override Sys.Data.Recordset oGetRecordset(Sys.Data.ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
		{
			try
			{
				string sClause = "";
				// A header-only request returns the columns without rows.
				if (oQueryParams.bHeaderOnly) sClause = "1=2";
				else sClause = sGetClause(oClientInfo, oConnectionConfig);

				string sSql = " pg.ProductGroupName AS PK_ArtikelgruppeKurz,pg.ProductGroupDesc AS ArtikelgruppeBeschreibung,pg.ProductGroupTree AS ArtikelgruppeBaum , pgMain.ProductGroupDesc as ArtikelgruppeErsteEbene,pgSub1.ProductGroupDesc as ArtikelgruppeZweiteEbene, pg.inactive as Inaktiv";

				// Level matching works by tree prefix: LEFT(tree,5) finds the group whose tree is
				// exactly 5 characters long, and LEFT(tree,10) the one that is exactly 10 long. A
				// top-level group matches itself as pgMain and has a NULL pgSub1.
				string sSqlFrom = "tdProductGroups PG  WITH (NOLOCK) " + StringFunctions.vbCrLf() +
					//Ebenen-Objekte
					" LEFT JOIN tdProductGroups pgMain WITH (NOLOCK) ON LEFT(pg.ProductGroupTree,5)=pgmain.ProductGroupTree AND LEN(ISNULL(pgMain.ProductGroupTree,''))=5 " + StringFunctions.vbCrLf() +
					" LEFT JOIN tdProductGroups pgSub1 WITH (NOLOCK) ON LEFT(pg.ProductGroupTree,10)=pgSub1.ProductGroupTree AND LEN(ISNULL(pgSub1.ProductGroupTree,''))=10 " + StringFunctions.vbCrLf()
					;

				// Sorting by tree puts each group directly before its subgroups.
				string sOrderBy = " pg.ProductGroupTree,pg.ProductGroupName";

				Recordset rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSql, sSqlFrom, sClause, "", sOrderBy, oQueryParams));

				return rs;
			}
			catch (System.Exception E)
			{
				// Errors are logged under "API" and yield null.
				oClientInfo.LogSysEvent("API", "Artikelgruppen oGetRecordset", E);

				return null;
			}
		}

		private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
		{

			string sClause = "";

			if (oConnectionConfig == null) sClause = "1=2";
			else
			{

				// No division or record permission filter applies to product groups. An active
				// connection returns them all.
				if (oConnectionConfig.get_bProp("Active", false) == true)
				{
				}
				else sClause = "1=2";
			}

			return sClause;
		}

	}
}
