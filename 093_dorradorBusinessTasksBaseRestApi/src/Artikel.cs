/*
 * Builds the paged query for the product master. The columns included depend on the connection:
 * Value1 selects the stock and price blocks, and Value2 adds language-specific texts.
 * oGetRecordset reads the user languages once and walks them twice. The first pass adds five text
 * columns per language, and the second pass adds the matching tdProductDesc join. Stock and price
 * values come from tdProductStockInfo, chosen by the connection's division for products that
 * depend on a division. The WHERE clause from sGetClause requires an active connection with an
 * owner and applies the division and "Products" permission filters.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;


namespace dorrador.BusinessTasks.Base.RestApi
{

	public class Artikel : IDataAccess
	{
		/// <summary>
		/// Used both for the attribute column list and for the tdAttributeValues join condition,
		/// which keeps the two in step.
		/// </summary>
		private const int lEntityID = 2000;


		public Artikel() : base()
		{
			sTypeName = nameof(Artikel);

		}

		public override string gsGetSummary()
		{
			return "kompletter Artikelstamm mit definierten Filtern/Datensatzberechtigungen";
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
				if (oQueryParams.bHeaderOnly) sClause = "1=2";
				else sClause = sGetClause(oClientInfo, oConnectionConfig);


				// Left null unless language output is on. Every later use of it is guarded by the
				// same bOutputLangSpec test.
				Recordset rsLanguages = null;
				string sAttributes = "";

				sAttributes = DataAccessMethods.gsGetAttributeColumns(oClientInfo, lEntityID, "Artikel_", "av");

				// Mode -1 (no config) and 3 add both stock and price columns, 1 adds only stock, 2
				// adds only prices. The default 0 adds neither, so a connection without Value1
				// gets no stock or price values.
				long lSetMode = -1;
				if (oConnectionConfig != null) lSetMode = oConnectionConfig.get_lProp("Value1", 0);

				bool bOutputLangSpec = false;
				// Without a connection config the language texts are included. With one, they are
				// included only when Value2 is set.
				if (oConnectionConfig != null) bOutputLangSpec = oConnectionConfig.get_bProp("Value2", false);
				else bOutputLangSpec = true;

				if (bOutputLangSpec == true) rsLanguages = DataMethods.grsGetDBRecordset(oClientInfo, "LanguageID", "tdUserLanguages", "", "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

				string sSql = "p.ProductID as PK_ArtikelID,ProductNumber as Artikelnummer, Matchcode as Kurzbezeichnung, MatchcodeAdd as KurzbezeichnungZusatz,  BaseUnit as Basismenge,  p.ProductGroup AS FK_ArtikelgruppeKurz, m.ManufacturerName AS Hersteller, p.ManufacturerNumber AS HerstellerArtikelNr, p.Name1 as Bezeichnung, p.Name2 as BezeichnungZusatz,pt.ProductTypeDesc as Artikeltyp, p.MainSupplier as FK_HauptlieferantID,  ProposalQuantity as Mindestdispositionsmenge, ABCCategory as ABC_Klasse,p.Inactive as Inaktiv,ps.StateDesc as Artikelstatus,  p.ProductStateText as Statustext,  p.OriginCountry as Ursprungsland,p.EANNumber as EANNummer,DutyRateNumber as Zolltarifnummer,  p.CreationDate as Anlagedatum,p.CreationUser as FK_AnlagebenutzerKurz,  p.ChangeDate as Aenderungsdatum,p.ChangeUser as FK_AenderungsbenutzerKurz,  (SELECT TOP 1 -1 FROM tdWebShopProducts wsp WHERE wsp.ProductID = p.Productid) AS IstWebshopartikel,  psi.MainWarehouse as FK_HauptlagerortID,ProductWeight as Gewicht,WeightUnit as Gewichteinheit, StockNotification as Meldebestand,  u1.UnitDesc AS VKME, u2.UnitDesc AS MEfuerPreisangaben, u3.UnitDesc AS Verkaufspreisbasis, SalesMinQuantity AS Mindestverkaufsmenge, SalesBundleQuantity AS Gebindemenge, PriceBaseUnitConversion AS PAngVMEenthBME, Taxation AS Steuerklasse"
; 

				// Each optional block starts with its own comma, so it can be appended to the list
				// whether or not the other block was added.
				if (lSetMode == -1 || lSetMode == 1 || lSetMode == 3) sSql += ",psi.Stock AS Gesamtlagerbestand " + StringFunctions.vbCrLf();

				if (lSetMode == -1 || lSetMode == 2 || lSetMode == 3) sSql += ", psi.MeanPurchasePrice as MittlererEKPreis,psi.LastPurchasePrice as LetzterEKPreis, " + StringFunctions.vbCrLf() +
							  " psi.AveragePurchasePrice as WertDurchscnnittlicherEK,psi.AverageStockPrice as WertDurchschnittlicherBestand, " + StringFunctions.vbCrLf() +
							  " psi.CalcPurchasePrice as KalkulatorischerEK,psi.CalcPurchasePrice2 as KalkulatorischerEK2, " + StringFunctions.vbCrLf() +
							  " psi.ValuationPrice as InternerWert, " + StringFunctions.vbCrLf() +
							  " psi.AverageManufacturingPrice WertDurchschnittlicheProduktion,psi.LastManufacturingPrice as WertLetzteProduktion " + StringFunctions.vbCrLf();

				if (bOutputLangSpec == true)
				{
					// For a language such as DE, this adds DE_Bezeichnung and the other DE_
					// columns, all read from the alias DE_PD that the second loop joins.
					while (rsLanguages.EOF == false)
					{
						string sLanguage = rsLanguages["LanguageID"].sValue;
						sSql += $", {sLanguage}_PD.Name1 AS {sLanguage}_Bezeichnung" + StringFunctions.vbCrLf();
						sSql += $", {sLanguage}_PD.Name2 AS {sLanguage}_BezeichnungZusatz" + StringFunctions.vbCrLf();
						sSql += $", {sLanguage}_PD.DescriptionText AS {sLanguage}_Langtext" + StringFunctions.vbCrLf();
						sSql += $" ,{sLanguage}_PD.DimensionText AS {sLanguage}_Dimensionstext" + StringFunctions.vbCrLf();
						sSql += $", {sLanguage}_PD.AdditionalText AS {sLanguage}_Zusatztext" + StringFunctions.vbCrLf();

						rsLanguages.MoveNext();
					}
				}


				// The attribute columns are appended last, after the optional stock, price and
				// language columns.
				sSql += sAttributes;

				int lDivisionNr = 0;
				// When there is no config, this stays 0, so every product reads the stock info row
				// of division 0.
				if (oConnectionConfig != null) lDivisionNr = oConnectionConfig.get_lProp("DivisionID", 0);

				// For a product with DivisionDependency -1 and DivisionID 4, the
				// tdProductStockInfo row of division 4 is joined. Any other product uses the row
				// of division 0. Only VariantID 0 rows are taken, which gives at most one stock
				// row per product and division.
				string sSqlFrom = " tdProducts p WITH (NOLOCK)  LEFT JOIN tdManufacturers m WITH (NOLOCK) ON p.ManufacturerID=m.ManufacturerID  LEFT JOIN tdAttributeValues av WITH (NOLOCK) ON p.ProductID=av.RecordID and av.EntityID=" + lEntityID + " LEFT JOIN tdProductTypes pt WITH (NOLOCK) ON p.ProductType=pt.ProductTypeID LEFT JOIN tdProductStates ps WITH (NOLOCK) ON p.ProductState=ps.StateID  LEFT JOIN  tdProductStockInfo psi ON p.ProductID=psi.ProductID AND CASE WHEN p.DivisionDependency=-1 THEN " + lDivisionNr.ToString() + " ELSE 0 END = psi.DivisionNr AND VariantID=0  LEFT JOIN tdUnits u1 WITH (NOLOCK) ON u1.UnitName = p.SalesUnit  LEFT JOIN tdUnits u2 WITH (NOLOCK) ON u2.UnitName = p.PriceBaseUnit  LEFT JOIN tdUnits u3 WITH (NOLOCK) ON u3.UnitName = p.SalesPriceUnit ";

				//Sprachspezifische Texte
				if (bOutputLangSpec == true)
				{
					// The first loop left the recordset at EOF, so it must be rewound. Without
					// this, no language join would be added, and the DE_PD-style aliases in the
					// select list would not resolve.
					rsLanguages.MoveFirst();
					while (rsLanguages.EOF == false)
					{
						string sLanguage = rsLanguages["LanguageID"].sValue;

						// The alias built here must match the prefix used in the select loop. The
						// language value is passed through gs2Sql for the comparison.
						sSqlFrom += $" LEFT JOIN tdProductDesc {sLanguage}_PD  ON p.ProductID={sLanguage}_PD.ProductID AND  {sLanguage}_PD.Language={sLanguage.gs2Sql()}" + StringFunctions.vbCrLf();

						rsLanguages.MoveNext();
					}


				}


				string sOrderBy = " p.ProductID";

				Recordset rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSql, sSqlFrom, sClause, "", sOrderBy, oQueryParams));

				return rs;
			}
			catch (System.Exception E)
			{
				// Any failure, including a language recordset that cannot be read, is logged and
				// returns null.
				oClientInfo.LogSysEvent("API", "Artikel oGetRecordset", E);

				return null;
			}
		}
		private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
		{
			string sClause = "";

			if (oConnectionConfig == null) sClause = "1=2";
			else
			{

				// Unlike the address queries, a product feed also needs a non-empty Owner. Without
				// one, it returns no rows.
				if (oConnectionConfig.get_bProp("Active", false) == true && oConnectionConfig.get_sProp("Owner", "").Length > 0)
				{
					if (oConnectionConfig.get_lProp("DivisionID", 0) > 0) sClause = DataTools.gsClauseAnd(sClause, "(p.Division IS NULL OR p.Division=0 OR p.Division=" + oConnectionConfig.get_lProp("DivisionID").ToString() + ")");

					//Einschränkungen auf bestimmte Datensätze
					string sEntityPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products", oConnectionConfig.get_sProp("Owner", ""));

					if (sEntityPermissionClause.bIsNotNullOrEmpty())
					{
						// tdProducts is aliased p in this query, so table-qualified references in
						// the permission text are rewritten to the alias.
						sClause = DataTools.gsClauseAnd(sClause, sEntityPermissionClause.Replace("tdProducts.", "p."));
					}
				}
				else sClause = "1=2";
			}

			return sClause;
		}

	}
}
