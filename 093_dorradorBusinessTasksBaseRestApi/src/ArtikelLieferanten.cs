/*
 * Builds the paged query for product supplier conditions: order number, prices, discounts and
 * delivery times per supplier and product. oGetRecordset reads tdProductSuppliers with the price
 * group description joined in, and takes its WHERE clause from sGetClause. The product limits are
 * expressed as a subquery on tdProducts, so supplier rows inherit the division and "Products"
 * permission filters of their product.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;


namespace dorrador.BusinessTasks.Base.RestApi
{

	public class ArtikelLieferanten : IDataAccess
	{
		/// <summary>
		/// Declared but not referenced by any code in this class.
		/// </summary>
		private const int lEntityID = 2000;


		public ArtikelLieferanten() : base()
		{
			sTypeName = nameof(ArtikelLieferanten);

		}

		public override string gsGetSummary()
		{
			return "Artikel-Lieferanten-Daten";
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
				// With 1=2, only the column structure of the supplier query is returned.
				if (oQueryParams.bHeaderOnly) sClause = "1=2";
				else sClause = sGetClause(oClientInfo, oConnectionConfig);

				string sSql = "ps.SupplierID AS FK_LieferantenID, ProductID AS FK_ArtikelID, ProductPurchaseNumber as Bestellnummer, ProductPurchaseName1 as Bezeichnung, " + StringFunctions.vbCrLf() +
				   " ProductPurchasename2 as BezeichnungZusatz, MinQuantity as Mindestbestellmenge, PriceUnit as Preiseinheit, ProcurementTime as LieferzeitInTage, " + StringFunctions.vbCrLf() +
					 " PriceDate as Konditionsdatum, CurrUnit as Währung, Price as EinzelpreiJeMengeneinheit, Discount as RabattInProzent, PurchaseUnit as Mengeneinheit, " + StringFunctions.vbCrLf() +
					 " PriceDecimals as DezimalstellenPreis, Comment as Kommentar, DescriptionText as Langtext, OrderUnit as Vorschlagseinheit, PriceGroupDesc as Rabattgruppe, " + StringFunctions.vbCrLf() +
					 " ExternalProduction as Fremdfertigung, BundleQuantity as Gebindemenge" + StringFunctions.vbCrLf();

				// The LEFT JOIN keeps supplier rows whose PriceGroup has no entry in
				// tdPriceGroupsProducts; their Rabattgruppe is NULL.
				string sSqlFrom = " tdProductSuppliers ps WITH (NOLOCK) " + StringFunctions.vbCrLf() +
					" LEFT JOIN tdPriceGroupsProducts pgp ON ps.PriceGroup=pgp.PriceGroupName ";

				// Ordering by supplier, then product, fixes the row sequence that the paging works
				// on.
				string sOrderBy = " ps.SupplierID,ps.ProductID";

				Recordset rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSql, sSqlFrom, sClause, "", sOrderBy, oQueryParams));

				return rs;
			}
			catch (System.Exception E)
			{
				// Errors are logged and reported as a null recordset.
				oClientInfo.LogSysEvent("API", "ArtikelLieferanten oGetRecordset", E);

				return null;
			}
		}

		private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
		{

			string sClause = "";

			if (oConnectionConfig == null) sClause = "1=2";
			else
			{

				// The feed needs an active connection and a non-empty owner; otherwise no rows are
				// returned. Only the products of the connection's division and the owner's record
				// permissions are served.
				if (oConnectionConfig.get_bProp("Active", false) == true && oConnectionConfig.get_sProp("Owner", "").Length > 0)
				{
					string sProductClause = "";
					if (oConnectionConfig.get_lProp("DivisionID", 0) > 0) sProductClause = DataTools.gsClauseAnd(sProductClause, "(Division IS NULL OR Division=0 OR Division=" + oConnectionConfig.get_lProp("DivisionID").ToString() + ")");
					string sEntityPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products", oConnectionConfig.get_sProp("Owner", ""));
					// Unlike the product query, the permission text is not rewritten to an alias,
					// because the subquery reads tdProducts under its own table name.
					if (sEntityPermissionClause.bIsNotNullOrEmpty()) sProductClause = DataTools.gsClauseAnd(sProductClause, sEntityPermissionClause);
					// If neither a division nor a permission clause applies, sProductClause stays
					// empty and the clause stays "", so every supplier row is returned.
					if (sProductClause.Length > 0) sClause = "ps.ProductID IN (SELECT ProductID FROM tdProducts WITH (NOLOCK) WHERE " + sProductClause + ")";
				}
				else sClause = "1=2";
			}

			return sClause;
		}

	}
}
