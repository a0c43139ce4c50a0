/*
 * Builds the paged query for contact persons, with their attribute columns and the descriptions of
 * title, position, group and department. oGetRecordset takes its WHERE clause from sGetClause,
 * joins the lookup tables, and passes everything to gsCreatePagedSQL from the base type.
 * Header-only requests and missing or inactive connections get 1=2, which returns columns but no
 * rows. Active connections are limited to contacts of addresses in the configured division and to
 * the owner's record permissions for "Contacts".
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.Base.RestApi
{

	public class Ansprechpartner : IDataAccess
	{
		public Ansprechpartner() : base()
		{
			sTypeName = nameof(Ansprechpartner);

		}

		public override string gsGetSummary()
		{
			return "Ansprechpartner mit definierten Filtern/Datensatzberechtigungen";
		}

		/// <summary>
		/// Descriptions exist only for the three names in the switch; any other field name yields
		/// an empty string.
		/// </summary>
		public override string gsGetFieldSummary(string sFieldName)
		{

			switch (sFieldName)
			{
				case "PK_ContactID":
					return "Eindeutige Ansprechpartner-ID auf welche aus anderen Tabellen verwiesen wird";

				case "FK_AddresseID":
					return "Verweis auf die Adresse";

				case "FK_NewsletterReferenzID":
					return "Verweis auf das Dokument oder den Kontakt (je nach NewsletterReferenzArt)";

				default:
					return "";
			}

		}

		public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
		{
			return DataAccessMethods.wfEnumConnectionDataTypes.Addresses;
		}


		/// <summary>
		/// Errors are logged under "API" and reported as a null recordset instead of an exception.
		/// </summary>
		protected override Sys.Data.Recordset oGetRecordset(Sys.Data.ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
		{
			try
			{
				string sClause = "";
				if (oQueryParams.bHeaderOnly) sClause = "1=2";
				else sClause = sGetClause(oClientInfo, oConnectionConfig);

				string sAttributes = "";
				// Entity number 1050 and alias avContact must agree with the tdAttributeValues
				// join in sSqlFrom, just as in the address query.
				sAttributes = DataAccessMethods.gsGetAttributeColumns(oClientInfo, 1050, "ASP_", "avContact");

				// NewsletterAnmeldung maps states 0, 1 and 2 to text, and NewsletterReferenzArt
				// maps 6000 and 7400 to text. Any other value yields NULL. Birthday, anniversary
				// and registration date are cast to DATE, which drops their time part.
				string sSql = "ContactID AS PK_AnsprechpartnerID,AddressID as FK_AddresseID,ContactNumber AS Nummer, c.Matchcode AS Kurzbezeichnung, AddrTitle AS Anrede, ContactTitle AS TitelKurz, ContactTitleDesc AS Titel,FirstName as Vorname,LastName as Nachname, Language AS Sprache,  ContactGroup AS GruppeKurz,cg.ContactGroupDesc as Gruppe,Department AS AbteilungKurz,ContactDepartmentDesc AS Abteilung,  PhoneNr AS Telefon,PhoneNr2 AS Telefon2,FaxNr AS Telefax,EMail,Homepage,PhoneNrPrivate AS TelefonPrivat,MobilePhone AS Mobiltelefon, CarPhone AS Autotelefon,  Position AS PositionKurz, ContactPositionDesc AS Position , PositionText AS Positionstext,FormOfAddress as Briefanrede,ContactName as ZuHaenden,  c.InActive AS Inaktiv,MainContact as Hauptansprechpartner,  Communication1 as Kommunikation1,Communication2 as Kommunikation2,Communication3 as Kommunikation3,Communication4 as Kommunikation4,  CompanyStreet as AbwStrasse,CompanyCountry as AbwLand,CompanyPostalCode as AbwPLZ,CompanyCity as AbwOrt,   Street as Strasse,Country as Land,PostalCode as PLZ,City as Ort,CAST(BirthDate as DATE)  as Geburtstag,CAST(Anniversary as DATE) as Jahrestag,MemoText as Memo,  c.NoNewsletters As NewsletterAusschliessen,  (SELECT CASE WHEN c.NewsletterRegistrationState=0 THEN 'Noch nicht erfasst' WHEN c.NewsletterRegistrationState=1 THEN 'Ja' WHEN c.NewsletterRegistrationState=2 THEN 'Nein' END) AS NewsletterAnmeldung, CAST(c.NewsletterRegistrationDate AS DATE) AS NewsletterDatumAnAbmeldung, (SELECT CASE WHEN c.NewsletterReferenceType=6000 THEN 'Kontakt' WHEN c.NewsletterReferenceType=7400 THEN 'Dokument' END) AS NewsletterReferenzArt, c.NewsletterReferenceID AS FK_NewsletterReferenzID,c.NewsletterRegistrationComment AS NewsletterTextAnmeldung, c.CreationDate as Anlagedatum,c.CreationUser as FK_AnlagebenutzerKurz,  c.ChangeDate as Aenderungsdatum,c.ChangeUser as FK_AenderungsbenutzerKurz " + sAttributes;

				// Every lookup table is LEFT JOINed, so a contact whose title, position, group or
				// department code has no match is still returned, with NULL descriptions.
				string sSqlFrom = " tdContacts c WITH (NOLOCK)   LEFT JOIN tdAttributeValues avContact  WITH (NOLOCK) ON c.ContactID=avContact.RecordID and avContact.EntityID=1050 " + StringFunctions.vbCrLf() +
					" LEFT JOIN tdContactTitles ct WITH (NOLOCK)  ON c.ContactTitle=ct.ContactTitleName " + StringFunctions.vbCrLf() +
					" LEFT JOIN tdContactPositions cp  WITH (NOLOCK) ON c.Position=cp.ContactPositionName " + StringFunctions.vbCrLf() +
					" LEFT JOIN tdContactGroups cg WITH (NOLOCK) ON c.ContactGroup=cg.ContactGroupName " + StringFunctions.vbCrLf() +
					" LEFT JOIN tdContactDepartments cd WITH (NOLOCK)  ON c.Department=cd.ContactDepartmentName " + StringFunctions.vbCrLf();


				// ContactID gives gsCreatePagedSQL the row order that the pages are cut from.
				string sOrderBy = " ContactID";

				Recordset rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSql, sSqlFrom, sClause, "", sOrderBy, oQueryParams));

				return rs;
			}
			catch (System.Exception E)
			{
				oClientInfo.LogSysEvent("API", "Ansprechpartner oGetRecordset", E);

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

					// The contacts are filtered by division through their address, by a subquery
					// on tdAddresses. Addresses with DivisionNr NULL or 0 pass for any division.
					// With DivisionID 2, only contacts of addresses in division NULL, 0 or 2
					// remain.
					if (oConnectionConfig.get_lProp("DivisionID", 0) > 0) sClause = DataTools.gsClauseAnd(sClause, "AddressID IN (SELECT AddressID FROM tdAddresses WHERE DivisionNr IS NULL OR DivisionNr=0 OR DivisionNr=" + oConnectionConfig.get_lProp("DivisionID").ToString() + ")");

					//Einschränkungen auf bestimmte Datensätze
					string sEntityPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Contacts", oConnectionConfig.get_sProp("Owner", ""));

					if (sEntityPermissionClause.bIsNotNullOrEmpty())
					{
						// The permission text uses the table name tdContacts, which is out of
						// scope once the table is aliased c, so it is rewritten to the alias.
						sClause = DataTools.gsClauseAnd(sClause, sEntityPermissionClause.Replace("tdContacts.", "c."));
					}
				}
				else sClause = "1=2";
			}

			return sClause;
		}

	}
}
