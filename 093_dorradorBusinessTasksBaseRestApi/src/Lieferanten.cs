/*
 * Returns supplier master data joined with its address and with attribute columns for both.
 * oGetRecordset appends columns generated by DataAccessMethods.gsGetAttributeColumns to a fixed
 * column list. It combines them with the supplier, address and attribute-value joins and the
 * clause from sGetClause, then pages the query by SupplierID through gsCreatePagedSQL. sGetClause
 * limits rows by division and by supplier and address permissions for the configured Owner.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using System;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class Lieferanten : IDataAccess
    {
        public Lieferanten()
        {
            sTypeName = "Lieferanten";
        }

        public override string gsGetSummary()
        {
            return "Lieferantenstamm mit definierten Filtern/Datensatzberechtigungen";
        }

        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return DataAccessMethods.wfEnumConnectionDataTypes.Suppliers;
        }

        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
        {
            try
            {

                string sClause = "";
                if (oQueryParams.bHeaderOnly)
                    sClause = "1=2";
                else
                    sClause = sGetClause(oClientInfo, oConnectionConfig);

                string sAttSupplier = "";
                // Each gsGetAttributeColumns call receives an entity number, a column-name prefix
                // and a table alias. The alias and number have to agree with the tdAttributeValues
                // joins in sTables (avAddress with 1000, avSupplier with 1200), otherwise the
                // generated columns point at the wrong or a missing alias.
                sAttSupplier = DataAccessMethods.gsGetAttributeColumns(oClientInfo, 1000, "Adresse_", "avAddress");
                string sAttAdress = "";
                sAttAdress = DataAccessMethods.gsGetAttributeColumns(oClientInfo, 1200, "Lieferant_", "avSupplier");
                string sColumns = @"SupplierID AS PK_LieferantID,s.AddressID AS FK_AdresseID,SupplierNumber AS Lieferantennummer, a.Matchcode AS LieferantenKurzbezeichnung, s.MatchcodeAdd AS LieferantenKurzbezeichnungZusatz,  a.Name1 AS Name, a.Name2 AS NameZusatz,a.PostalCode as PLZ,a.City as Ort, a.Country AS Land,  s.SupplierGroup AS FK_LieferantengruppeKurz,  s.CurrencyUnit AS Waehrung, s.Representative AS FK_VertreterID,  s.CostCenter AS FK_KostenstelleID, s.CostObjective AS FK_KostentraegerID,  ABCCategory AS ABCKlasse,a.InActive AS AdresseInaktiv,  s.InActive AS LieferantInaktiv,DefaultDiscount as StandardRabattProzent,  s.CreationDate as Anlagedatum,s.CreationUser as FK_AnlagebenutzerKurz, 
s.ChangeDate as Aenderungsdatum,s.ChangeUser as FK_AenderungsbenutzerKurz " + sAttSupplier + sAttAdress;

                // Attribute values are left joined, so suppliers without attributes remain. The
                // inner join on tdAddresses drops suppliers whose AddressID has no address row.
                string sTables = @" tdSuppliers s WITH (NOLOCK)   LEFT JOIN tdAttributeValues avSupplier  WITH (NOLOCK) ON s.SupplierID=avSupplier.RecordID and avSupplier.EntityID=1200  INNER JOIN tdAddresses a  WITH (NOLOCK) ON s.AddressID=a.AddressID  LEFT JOIN tdAttributeValues avAddress WITH (NOLOCK)  ON a.Addressid=avAddress.RecordID and avAddress.EntityID=1000 ";


                string sOrderBy = " SupplierID";

                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sColumns, sTables, sClause, "", sOrderBy, oQueryParams));
            }
            catch (Exception ex)
            {
                // Failures are logged under "API" with the method name, and null is returned to
                // the caller.
                oClientInfo.LogSysEvent("API", "Lieferanten oGetRecordset", ex);
                return null;
            }
        }

        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sClause = "";
            // A null or inactive configuration yields "1=2", which returns no rows.
            if (oConnectionConfig == null)
                sClause = "1=2";
            else
            {
                if (oConnectionConfig.get_bProp("Active", false))
                {
                    // Records with a NULL or 0 division pass for every division. With DivisionID 4
                    // the supplier filter becomes "(s.Division IS NULL OR s.Division=0 OR
                    // s.Division=4)", and the address filter is the same on a.DivisionNr.
                    if (oConnectionConfig.get_lProp("DivisionID", 0) > 0)
                    {
                        sClause = DataTools.gsClauseAnd(sClause, "(s.Division IS NULL OR s.Division=0 OR s.Division=" + oConnectionConfig.get_lProp("DivisionID", 0) + ")");
                        sClause = DataTools.gsClauseAnd(sClause, "(a.DivisionNr IS NULL OR a.DivisionNr=0 OR a.DivisionNr=" + oConnectionConfig.get_lProp("DivisionID", 0) + ")");
                    }
                    // Permission clauses are fetched for both the Suppliers and Addresses entities
                    // with the same Owner. Each is rewritten from its table name to the alias used
                    // in sTables and combined with the others, so a row has to pass both.
                    string sOwner = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Suppliers", oConnectionConfig.get_sProp("Owner", ""));
                    if (sOwner.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, sOwner.Replace("tdSuppliers.", "s."));
                    sOwner = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Addresses", oConnectionConfig.get_sProp("Owner", ""));
                    if (sOwner.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, sOwner.Replace("tdAddresses.", "a."));
                }
                else
                    sClause = "1=2";
            }
            return sClause;
        }
    }
}
