/*
 * Serves the full address master for the docuvita connection. Each address is joined with its
 * customer and supplier record, customer and supplier group, country, bank data, representative
 * and division. oGetRecordset builds the column list, table list and sort key as separate strings
 * and passes them, with the filter from sGetClause and oQueryParams, to gsCreatePagedSQL, whose
 * statement is then run. sGetClause turns the connection configuration into the WHERE condition:
 * for a null or inactive connection it is "1=2"; otherwise it is an optional division filter plus
 * the owner's permission rules for addresses, customers and suppliers.
 */
using System;
using System.Net.Http;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class DocuvitaAdressen : IDataAccess
    {
        public DocuvitaAdressen() { sTypeName = "DocuvitaAdressen"; }

        #region public
        public override string gsGetSummary()
        {
            return "kompletter Adressstamm mit Kunden- und Lieferantendaten für docuvita";
        }
        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return DataAccessMethods.wfEnumConnectionDataTypes.DocuvitaAddresses;
        }
        #endregion

        #region private
        protected override dorrador.Sys.Data.Recordset oGetRecordset(dorrador.Sys.Data.ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
        {
            try
            {
                string sClause = "";
                // "1=2" is never true, so a header request returns only the column layout and
                // sGetClause is not consulted.
                if (oQueryParams.bHeaderOnly)
                    sClause = "1=2";
                else
                    sClause = sGetClause(oClientInfo, oConnectionConfig);

                // Each CASE takes the customer's value when present and falls back to the
                // supplier's. An address that is both customer and supplier therefore shows the
                // customer's VAT ID, tax number, IBAN and representative.
                string sSQL = "a.AddressID AS PK_AdresseID, a.AddressNumber AS Adressnummer, CustomerNumber AS Kundennummer, " + 
                            "SupplierNumber AS Lieferantennummer, a.Name1 AS Name, a.Name2 AS NameZusatz, a.Street AS Strasse, " + 
                            "a.Street2 AS StraseZusatz, CountryDesc AS Land, a.PostalCode AS Postleitzahl, a.City AS Ort, " + 
                            "a.Matchcode AS Kurzbezeichnung, a.PhoneNr AS Telefon, a.EMail AS EMail, a.InActive AS Inaktiv, " + 
                            "CASE WHEN tdcustomers.EUVATNumber IS NOT NULL THEN tdcustomers.EUVATNumber WHEN tdSuppliers.EUVATNumber IS NOT NULL THEN tdSuppliers.EUVATNumber ELSE NULL END AS EUUStID, " +
                            "CASE WHEN tdcustomers.TaxNumber IS NOT NULL THEN tdcustomers.TaxNumber WHEN tdSuppliers.TaxNumber IS NOT NULL THEN tdSuppliers.TaxNumber ELSE NULL END AS Steuernummer, " +
                            "CASE WHEN tdBankData.BankIBAN IS NOT NULL THEN tdBankData.BankIBAN WHEN tdBankDataS.BankIBAN IS NOT NULL THEN tdBankDataS.BankIBAN ELSE NULL END AS IBAN, " +
                            "CustomerGroupDesc AS Kundengruppe, SupplierGroupDesc AS Lieferantengruppe, " +
                            "CASE WHEN a1.Matchcode IS NOT NULL THEN a1.Matchcode WHEN a2.Matchcode IS NOT NULL THEN a2.Matchcode ELSE NULL END AS Vertreter, tdDivisions.DivisionDesc AS Betriebsstaette";
                // All joins are LEFT joins, so an address appears even without customer, supplier,
                // bank or representative data. a1 and a2 are further copies of tdAddresses that
                // supply the representatives' matchcodes for the Vertreter column.
                string sTable = "tdAddresses a WITH (NOLOCK) " + 
                                "LEFT JOIN tdCustomers on a.AddressID = tdcustomers.AddressID " + 
                                "LEFT JOIN tdSuppliers on tdSuppliers.AddressID = a.AddressID " +                
                                "LEFT JOIN tdCustomerGroups on tdCustomerGroups.CustomerGroupName = tdCustomers.CustomerGroup " +
                                "LEFT JOIN tdSupplierGroups on tdSupplierGroups.SupplierGroupName = tdSuppliers.SupplierGroup " +
                                "LEFT JOIN tdCountries on tdCountries.CountryID = a.Country " +
                                "LEFT JOIN tdBankData on tdBankData.CustomerID = tdCustomers.CustomerID " +
                                "LEFT JOIN tdBankDataS on tdBankDataS.SupplierID = tdSuppliers.SupplierID " +
                                "LEFT JOIN tdRepresentatives r1 on r1.RepresentativeID = tdCustomers.Representative " +
                                "LEFT JOIN tdRepresentatives r2 on r2.RepresentativeID = tdSuppliers.Representative " +
                                "LEFT JOIN tdAddresses a1 on r1.AddressID = a1.AddressID " +
                                "LEFT JOIN tdAddresses a2 on r2.AddressID = a2.AddressID " +
                                "LEFT JOIN tdDivisions ON tdDivisions.DivisionID = a.DivisionNr";
                string sSort = " a.AddressID";
               
                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSQL, sTable, sClause, "", sSort, oQueryParams));
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("API", "DocuvitaAdressen oGetRecordset", ex);
                return null;
            }
        }
        /// <summary>
        /// A null or inactive configuration yields "1=2", which matches no rows. Otherwise the
        /// clause starts empty and each applicable condition is ANDed on, so it stays empty when
        /// the division is unset and no permission clause exists.
        /// </summary>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sClause = "";
            if (oConnectionConfig == null)
                sClause = "1=2";
            else if (oConnectionConfig.get_bProp("Active"))
            {
                // With DivisionID 3 the filter becomes (a.DivisionNr IS NULL OR a.DivisionNr=0 OR
                // a.DivisionNr=3), so addresses without a division stay visible alongside those of
                // division 3.
                if (oConnectionConfig.get_lProp("DivisionID")>0)
                    sClause=DataTools.gsClauseAnd(sClause,"(a.DivisionNr IS NULL OR a.DivisionNr=0 OR a.DivisionNr="+oConnectionConfig.get_lProp("DivisionID")+")");

                // The address permission clause names tdAddresses, which this query aliases as a,
                // so its prefix is rewritten. The customer and supplier clauses below are used as
                // returned because those tables are joined under their own names.
                string sPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Addresses", oConnectionConfig.get_sProp("Owner"));
                if (sPermissionClause.bIsNotNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, sPermissionClause.Replace("tdAddresses.","a."));

                sPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers", oConnectionConfig.get_sProp("Owner"));
                if (sPermissionClause.bIsNotNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, sPermissionClause);

                sPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Suppliers", oConnectionConfig.get_sProp("Owner"));
                if (sPermissionClause.bIsNotNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, sPermissionClause);
            }
            else
                sClause = "1=2";

            return sClause;
        }

        #endregion
    }
}
