/*
 * Returns the representative master data as a paged recordset, joined with each representative's
 * address, commission group and the attribute values of both. oGetRecordset builds the column
 * list, appends dynamic attribute columns and applies the filter from sGetClause. sGetClause
 * narrows the rows by division and by the Owner's record permissions for representatives and
 * addresses. It yields 1=2 when the config is missing or inactive.
 */
using System;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class Vertreter : IDataAccess
    {
        public Vertreter() { sTypeName = "Vertreter"; }
        public override string gsGetSummary() { return "kompletter Vertreterstamm mit definierten Filtern/Datensatzberechtigungen";   }

        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType() { return DataAccessMethods.wfEnumConnectionDataTypes.Representatives; }

        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
        {
            try
            {
                string sClause = "";
                // Header-only requests use the always-false 1=2, which returns the columns but no
                // rows.
                if (oQueryParams.bHeaderOnly) sClause = "1=2";
                else  sClause = sGetClause(oClientInfo, oConnectionConfig);

                string sAttCols1 = "";
                // Attribute columns are generated for entity 1000 under the alias avAddress and
                // for 1500 under avRepresentative. These aliases and IDs must match the LEFT JOINs
                // in sFrom.
                sAttCols1 = DataAccessMethods.gsGetAttributeColumns(oClientInfo, 1000, "Adresse_", "avAddress");
                string sAttCols2 = "";
                sAttCols2 = DataAccessMethods.gsGetAttributeColumns(oClientInfo, 1500, "Vertreter_", "avRepresentative");

                string sSelect = "RepresentativeID as PK_VertreterID,r.AddressID AS FK_AdresseID,RepresentativeNumber as Vertreternummer, a.Matchcode AS VertreterKurzbezeichnung,"
                                + " r.MatchcodeAdd AS VertreterKurzbezeichnungZusatz, "
                                + " a.Name1 AS Name, a.Name2 AS NameZusatz,a.PostalCode as PLZ,a.City as Ort, a.Country AS Land, "
                                + " r.RepresentativeGroup AS FK_VertretergruppeKurz, "
                                +" r.CostCenter AS FK_KostenstelleID, r.CostObjective AS FK_KostentraegerID, "
                                + " a.InActive AS AdresseInaktiv, r.InActive AS VertreterInaktiv,CommissionGroupDesc as Provisionsgruppe "
                                + sAttCols1 + sAttCols2;
                // The INNER JOIN drops representatives whose address row is missing. The LEFT
                // JOINs keep representatives that have no attribute values or no commission group.
                string sFrom = " tdRepresentatives r  WITH (NOLOCK)  "
                                + " LEFT JOIN tdAttributeValues avRepresentative WITH (NOLOCK) ON r.RepresentativeID=avRepresentative.RecordID and avRepresentative.EntityID=1500 "
                                + " INNER JOIN tdAddresses a  WITH (NOLOCK) ON r.AddressID=a.AddressID "
                                + " LEFT JOIN tdAttributeValues avAddress WITH (NOLOCK) "
                                + " ON a.Addressid=avAddress.RecordID and avAddress.EntityID=1000 "
                                + " LEFT JOIN tdCommissionGroups cg WITH (NOLOCK) on r.CommissionGroup=cg.CommissionGroupName ";
                string sOrderBy = " RepresentativeID";

                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSelect, sFrom, sClause, "", sOrderBy, oQueryParams));
            }
            catch (Exception e)
            {
                // Failures are logged and null is returned instead of a recordset.
                oClientInfo.LogSysEvent("API", "Vertreter oGetRecordset", e);
                return null;
            }
        }

        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sClause = "";
            if (oConnectionConfig == null) sClause = "1=2";
            else
            {
                if (oConnectionConfig.get_bProp("Active", false))
                {
                    // When DivisionID is set, representatives and addresses with a null, zero or
                    // matching division pass. For example, DivisionID 3 keeps rows whose Division
                    // is NULL, 0 or 3, on both tables.
                    if (oConnectionConfig.get_lProp("DivisionID") > 0)
                    {
                        sClause = DataTools.gsClauseAnd(sClause, "(r.Division IS NULL OR r.Division=0 OR r.Division=" + oConnectionConfig.get_lProp("DivisionID") + ")");
                        sClause = DataTools.gsClauseAnd(sClause, "(a.DivisionNr IS NULL OR a.DivisionNr=0 OR a.DivisionNr=" + oConnectionConfig.get_lProp("DivisionID") + ")");


                    }

                    // Permission clauses refer to full table names, which are rewritten to the r
                    // and a aliases used in this query. Owner is passed as read, even when it is
                    // empty.
                    string sEntClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Representatives", oConnectionConfig.get_sProp("Owner"));
                    if (sEntClause.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, sEntClause.Replace("tdRepresentatives.", "r."));
                    //eng abhängige Adressfilter
                    sEntClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Addresses", oConnectionConfig.get_sProp("Owner"));
                    if (sEntClause.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, sEntClause.Replace("tdAddresses.", "a."));
                }
                else
                    sClause = "1=2";
            }

            return sClause;
        }
    }

}
