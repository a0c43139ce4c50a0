/*
 * Delivers the customer master as a paged recordset, one row per customer. Each row carries the
 * customer's address, accounting and delivery fields plus dynamic attribute columns for both the
 * address and the customer. oGetRecordset assembles the columns and joins, takes the WHERE clause
 * from sGetClause, and runs the output of gsCreatePagedSQL through grsGetDBRecordsetDirect.
 * sGetClause turns a missing or inactive config into 1=2 and otherwise ANDs division and
 * permission filters for customers and addresses. A header-only request also uses 1=2, so only the
 * columns come back.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using static dorrador.BusinessTasks.Base.RestApi.DataAccessMethods;
using static dorrador.Sys.Data.Extensions;
using static dorrador.Sys.Data.DataMethods;
using static dorrador.Sys.Data.DataTools;
using static dorrador.Sys.Tools.StringFunctions;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class Kunden : IDataAccess
    {
        public Kunden()
        {
            sTypeName = "Kunden";
        }

        public override string gsGetSummary()
        {
            return "kompletter Kundenstamm mit definierten Filtern/Datensatzberechtigungen";
        }

        public override wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return wfEnumConnectionDataTypes.Customers;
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

                // Entity IDs 1000 and 1100 and the aliases avAddress and avCustomer must match the
                // tdAttributeValues joins in sTables. There, the same IDs and aliases restrict
                // each join to address or customer attributes.
                string sAddressAttributeColumns = gsGetAttributeColumns(oClientInfo, 1000, "Adresse_", "avAddress");
                string sCustomerAttributeColumns = gsGetAttributeColumns(oClientInfo, 1100, "Kunde_", "avCustomer");

                string sColumns = "CustomerID AS PK_KundeID,c.AddressID AS FK_AdresseID,CustomerNumber AS Kundennummer, a.Matchcode AS KundenKurzbezeichnung, c.MatchcodeAdd AS KundenKurzbezeichnungZusatz, " +
                    " a.Name1 AS Name, a.Name2 AS NameZusatz,a.PostalCode as PLZ,a.City as Ort, a.Country AS Land, " +
                    " c.CustomerGroup AS FK_KundengruppeKurz,DefaultShipmentAddress AS FK_StandardLieferanschriftAdresseID,InvoiceTo AS FK_RechnungsempfaengerKundeID, " +
                    " c.CurrencyUnit AS Waehrung, c.Representative AS FK_VertreterID, " +
                    " c.CostCenter AS FK_KostenstelleID, c.CostObjective AS FK_KostentraegerID, " +
                    " ABCCategory AS ABCKlasse,c.CreditLimit AS Kreditlimite,a.InActive AS AdresseInaktiv, " +
                    " c.InActive AS KundeInaktiv,c.CentralTransactor as FK_ZentralreguliererID, " +
                    " DeliveryCondDesc as Lieferbedingung,EUVATNumber as EU_USt_ID,Discount as RabattProzent, " + vbCrLf() +
                    " c.CreationDate as Anlagedatum,c.CreationUser as FK_AnlagebenutzerKurz, " + vbCrLf() +
                    " c.ChangeDate as Aenderungsdatum,c.ChangeUser as FK_AenderungsbenutzerKurz,";

                // Values other than -1, including 0 and NULL, show as 'Nein'. The attribute column
                // strings are appended right after this column with no separator, so any text they
                // return must bring its own leading comma.
                sColumns += " CASE WHEN c.IsFreezed = -1 THEN 'Ja' ELSE 'Nein' END AS Liefersperre " + sAddressAttributeColumns + sCustomerAttributeColumns;  

                // The delivery condition is joined by its name to read DeliveryCondDesc. Customers
                // without an address row are dropped by the INNER JOIN on tdAddresses.
                string sTables = " tdCustomers c  WITH (NOLOCK) " +
                      "  LEFT JOIN tdAttributeValues avCustomer  WITH (NOLOCK) ON c.Customerid=avCustomer.RecordID and avCustomer.EntityID=1100 " +
                      " INNER JOIN tdAddresses a  WITH (NOLOCK) ON c.AddressID=a.AddressID " +
                      " LEFT JOIN tdDeliveryConditions dc on c.DeliveryCondition=dc.DeliveryCondName " +
                      " LEFT JOIN tdAttributeValues avAddress WITH (NOLOCK) " +
                      " ON a.Addressid=avAddress.RecordID and avAddress.EntityID=1000 ";

                // Key handed to gsCreatePagedSQL along with the paging values in oQueryParams.
                string sPrimaryKey = " CustomerID";
                Recordset oRecordset = grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sColumns, sTables, sClause, "", sPrimaryKey, oQueryParams));

                return oRecordset;
            }
            catch (Exception e)
            {
                // Errors are logged and turned into a null result for the caller.
                oClientInfo.LogSysEvent("API", "Kunden oGetRecordset", e);
                return null;
            }
        }

        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sClause = "";
            if (oConnectionConfig == null)
                sClause = "1=2";
            else
            {
                if (oConnectionConfig.get_bProp("Active"))
                {
                    // Records without a division (NULL or 0) stay visible for every division. With
                    // DivisionID 3, a customer passes when its Division is NULL, 0 or 3, and the
                    // same rule applies to its address.
                    if (oConnectionConfig.get_lProp("DivisionID") > 0)
                    {
                        sClause = gsClauseAnd(sClause, "(c.Division IS NULL OR c.Division=0 OR c.Division=" + oConnectionConfig.get_lProp("DivisionID") + ")");
                        sClause = gsClauseAnd(sClause, "(a.DivisionNr IS NULL OR a.DivisionNr=0 OR a.DivisionNr=" + oConnectionConfig.get_lProp("DivisionID") + ")");
                    }

                    // Permission clauses name the tables tdCustomers and tdAddresses; the Replace
                    // calls rewrite them to this query's aliases c and a. Both the customer and
                    // the address clause must hold.
                    string sPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers", oConnectionConfig.get_sProp("Owner"));
                    if (sPermissionClause.bIsNotNullOrEmpty())
                        sClause = gsClauseAnd(sClause, sPermissionClause.Replace("tdCustomers.", "c."));

                    sPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Addresses", oConnectionConfig.get_sProp("Owner"));
                    if (sPermissionClause.bIsNotNullOrEmpty())
                        sClause = gsClauseAnd(sClause, sPermissionClause.Replace("tdAddresses.", "a."));
                }
                else
                    sClause = "1=2";
            }

            return sClause;
        }
    }
}
