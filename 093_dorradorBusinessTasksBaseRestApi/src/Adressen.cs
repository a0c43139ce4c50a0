/*
 * Builds the paged SQL query that serves the address master data, with the address attribute
 * columns and the marketing attribute description added. oGetRecordset gets a WHERE clause from
 * sGetClause, adds it to a fixed select list and join, and hands all of it to gsCreatePagedSQL
 * from the base type. Header-only requests and inactive or missing connections get the never-true
 * condition 1=2, so columns come back without rows. For active connections, the rows are limited
 * by the connection's division and by the owner's record permissions for "Addresses".
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;


namespace dorrador.BusinessTasks.Base.RestApi
{

	public class Adressen : IDataAccess
	{
		/// <summary>
		/// Sets sTypeName through nameof, so renaming the class also changes that value.
		/// </summary>
		public Adressen() : base()
		{
			sTypeName = nameof(Adressen);

		}

		public override string gsGetSummary()
		{
			return "kompletter Adressstamm mit definierten Filtern/Datensatzberechtigungen";
		}

		/// <summary>
		/// Only PK_AdresseID and FK_AdressgruppeKurz have a description; any other name yields an
		/// empty string.
		/// </summary>
		public override string gsGetFieldSummary(string sFieldName)
		{

			switch (sFieldName)
			{
				case "PK_AdresseID":
					return "Eindeutige Adress-ID auf welche aus anderen Tabellen verwiesen wird";

				case "FK_AdressgruppeKurz":
					return "Kurzbezeichnung der Adressgruppe, Verweis auf Tabelle Adressgruppen";

				default:
					return "";
			}

		}

		public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
		{
			return DataAccessMethods.wfEnumConnectionDataTypes.Addresses;
		}


		/// <summary>
		/// Any exception while building or running the query is logged under "API" and turned into
		/// a null result, so callers must handle null rather than catch.
		/// </summary>
		protected override Sys.Data.Recordset oGetRecordset(Sys.Data.ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
		{
			try
			{
				string sClause = "";
				// 1=2 is never true, so the query still defines all result columns but returns no
				// rows.
				if (oQueryParams.bHeaderOnly) sClause = "1=2";
				else sClause = sGetClause(oClientInfo, oConnectionConfig);

				string sAttributes = "";
				// The entity number 1000 and the alias avAddress must match the tdAttributeValues
				// join in sSqlFrom, or the generated attribute columns point at a missing alias.
				sAttributes = DataAccessMethods.gsGetAttributeColumns(oClientInfo, 1000, "Adresse_", "avAddress");

				string sSql = "AddressID AS PK_AdresseID,AddressNumber AS AdressNummer, Matchcode AS AdressKurzbezeichnung, Name1 AS Name, Name2 AS NameZusatz, Street AS Strasse, Street2 AS StrasseZusatz, Country AS Land, PostalCode AS PLZ, City AS Ort, Language AS Sprache,  PhoneNr AS Telefon,PhoneNr2 AS Telefon2,FaxNr AS Telefax,EMail,Homepage,PhoneNrPrivate AS TelefonPrivat,MobilePhone AS Mobiltelefon, CarPhone AS Autotelefon,  ma.AttributeDesc AS Marketingkennzeichen, AdressSource AS Adressenherkunft , AddressGroup AS FK_AdressgruppeKurz,  DivisionNr AS FK_BetriebsstaetteID, a.InActive AS Inaktiv, AccessFlag AS Zugriffskennzeichen, AddrRepresentativeID AS FK_VertriebsbetreuerID,  MapLat as GeographischeBreite,MapLng as GeographischeLaenge, " + StringFunctions.vbCrLf() +
							  " a.CreationDate as Anlagedatum,a.CreationUser as FK_AnlagebenutzerKurz, " + StringFunctions.vbCrLf() +
							  " a.ChangeDate as Aenderungsdatum,a.ChangeUser as FK_AenderungsbenutzerKurz " + sAttributes;

				// All joins are LEFT JOINs, so an address without attribute values or without a
				// matching marketing attribute still appears, with NULLs in those columns.
				string sSqlFrom = " tdAddresses a WITH (NOLOCK)   LEFT JOIN tdAttributeValues avAddress  WITH (NOLOCK) ON a.AddressID=avAddress.RecordID and avAddress.EntityID=1000  LEFT JOIN tdMarketingAttributes ma   WITH (NOLOCK) ON a.MarketingAttribute=ma.AttributeName ";

				string sOrderBy = " AddressID";

				Recordset rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSql, sSqlFrom, sClause, "", sOrderBy, oQueryParams));

				return rs;
			}
			catch (System.Exception E)
			{
				oClientInfo.LogSysEvent("API", "Adressen oGetRecordset", E);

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

					// Addresses without a division (NULL or 0) stay visible in every division. For
					// example, DivisionID 3 lets through rows with DivisionNr NULL, 0 or 3.
					if (oConnectionConfig.get_lProp("DivisionID", 0) > 0) sClause = DataTools.gsClauseAnd(sClause, "(a.DivisionNr IS NULL OR a.DivisionNr=0 OR a.DivisionNr=" + oConnectionConfig.get_lProp("DivisionID").ToString() + ")");

					//Einschränkungen auf bestimmte Datensätze
					string sEntityPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Addresses", oConnectionConfig.get_sProp("Owner", ""));

					if (sEntityPermissionClause.bIsNotNullOrEmpty())
					{
						// The permission clause refers to tdAddresses by its table name, but the
						// query aliases that table as a, so the references are rewritten to the
						// alias for the SQL to resolve.
						sClause = DataTools.gsClauseAnd(sClause, sEntityPermissionClause.Replace("tdAddresses.", "a."));
					}
				}
				else sClause = "1=2";
			}

			return sClause;
		}

	}
}
