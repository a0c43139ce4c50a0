/*
 * Lists sales price list entries per product and variant, with their price list, price type,
 * currency, quantity and stock, as a paged recordset. oGetRecordset builds the select, from and
 * order-by parts and takes the filter from sGetClause unless only headers are requested. It then
 * passes these parts to gsCreatePagedSQL and grsGetDBRecordsetDirect. sGetClause needs an active
 * config with a non-empty Owner, and adds inactive-list, record-permission, price-list and
 * quantity filters.
 */
using System;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class Verkaufpreise : IDataAccess
    {
        public Verkaufpreise() { sTypeName = "Verkaufpreise"; }
        public override string gsGetSummary() { return "VK-Artikelpreise"; }

        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType() { return DataAccessMethods.wfEnumConnectionDataTypes.SalesPrices; }

        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
        {
            try
            { 
                string sClause = "";
                // The always-false 1=2 makes the query return no rows while keeping its column
                // list.
                if (oQueryParams.bHeaderOnly) sClause = "1=2";
                else sClause = sGetClause(oClientInfo, oConnectionConfig);
                string sSelect = "pl.PriceListDesc AS Preisliste,CASE WHEN ISNULL(PriceType,0)=0 THEN 'Netto' ELSE 'Butto' END AS Preiskennzeichen, CurrUnit AS Waehrung, plp.ProductID AS FK_ArtikelID, plp.VariantID AS FK_VarianteID, Quantity AS Menge, Price AS Preis, psi.Stock AS Bestand";
                // The LEFT JOIN keeps prices that have no stock row, which gives a null Bestand;
                // only stock for DivisionNr 0 is joined.
                string sFrom = "tdPriceListProducts plp WITH (NOLOCK)  "
                           + "INNER JOIN tdPriceLists pl WITH (NOLOCK) ON plp.PriceListID=pl.PriceListID " 
                           + " LEFT JOIN tdProductStockInfo psi WITH (NOLOCK) ON plp.ProductID = psi.ProductID AND psi.DivisionNr=0";
                string sOrderBy = " pl.PriceListID, plp.ProductID, plp.VariantID, plp.Quantity";

                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSelect, sFrom, sClause, "", sOrderBy, oQueryParams));
            }
            catch (Exception e)
            {
                // Errors are logged and null is returned, so callers must handle a null recordset.
                oClientInfo.LogSysEvent("API", "Verkaufpreise oGetRecordset", e);
                return null;
            }
        }

        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sClause = "";
            if (oConnectionConfig == null) sClause = "1=2";
            else
            {
                // If Active is not set or Owner is empty, the clause becomes 1=2 and no prices are
                // returned.
                if (oConnectionConfig.get_bProp("Active", false) && oConnectionConfig.get_sProp("Owner").Length > 0)
                {
                    sClause = DataTools.gsClauseAnd(sClause, "pl.inActive=0");
                    string sPLClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Pricelists", oConnectionConfig.get_sProp("Owner"));
                    // The permission clause names tdPriceLists, which this query aliases as pl, so
                    // the prefix is rewritten.
                    if (sPLClause.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, sPLClause.Replace("tdPriceLists.", "pl."));
                    // A Value1 above 0 restricts the result to one price list; Value2 restricts it
                    // to one quantity, but only when Value2 is non-empty and numeric.
                    if (oConnectionConfig.get_lProp("Value1") > 0) sClause = DataTools.gsClauseAnd(sClause, "pl.PriceListID=" + oConnectionConfig.get_lProp("Value1"));
                    if (oConnectionConfig.get_sProp("Value2").Length > 0 && DataTypeFunctions.IsNumeric(oConnectionConfig.get_sProp("Value2")))
                        sClause = DataTools.gsClauseAnd(sClause, "plp.Quantity=" + oConnectionConfig.get_lProp("Value2"));
                } 
                else sClause = "1=2";


            }

            return sClause;
        }
    }

}
