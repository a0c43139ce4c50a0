/*
 * Returns purchase turnover detail bookings per order position, or per position and variant once
 * variant assignments exist, together with attribute columns of the order and the position.
 * oGetRecordset first asks gbDBExists whether any detail row has a variant row. That single flag
 * then chooses the variant column, the FROM source and the key list, so the three stay consistent.
 * sGetClause builds the condition from division, period and two permission clauses, or returns 1=2
 * when the configuration is missing or inactive. The assembled parts go through gsCreatePagedSQL
 * with the paging parameters and are executed by grsGetDBRecordsetDirect.
 */
using System;
using dorrador.Sys.Permissions;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.RestApi
{
    /// <summary>
    /// Klasse zur Abfrage der Einkaufs-Umsatzdetailbuchungen
    /// </summary>
    public class EinkaufUmsatzdetails : IDataAccess
    {
        /// <summary>
        /// initialisiert die Instanz der Klasse
        /// </summary>
        public EinkaufUmsatzdetails()
        {
            sTypeName = "EinkaufUmsatzdetails";
        }
 
    
        /// <summary>
        /// Beschreibung der Schnittstelle
        /// </summary>
        /// <returns></returns>
        public override string gsGetSummary()
        {
            return "alle Einkaufs-Umsatzbuchungen mit definierten Filtern/Datensatzberechtigungen";
        }

        /// <summary>
        /// liefert den Konfigurationsdatentyp (in den Einstellungen eindeutige ID für die View/Entität)
        /// </summary>
        /// <returns></returns>
        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return DataAccessMethods.wfEnumConnectionDataTypes.PurchaseOrderStats;
        }

        /// <summary>
        /// liefert die angeforderten Daten als Recordset
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="oConnectionConfig"></param>
        /// <param name="oQueryParams"></param>
        /// <returns></returns>
        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig,QueryParams oQueryParams)
        {
            try 
            {
                //Filter
                string sFilter = "";
                //Basis-Filter/Datensatzberechtigungen - nur abfragen, wenn kein Datenabruf pro Beleg (zu langsam) 
                if (oQueryParams.bHeaderOnly)
                    sFilter = "1=2";
                else
                    sFilter = sGetClause(oClientInfo, oConnectionConfig);

                string sAttributeColsOrder = "";
                // Order attribute columns use entity 4000, the prefix Beleg_ and the alias
                // avOrder. The FROM clause below left-joins that alias with EntityID=4000, so the
                // alias given here must match that join.
                sAttributeColsOrder = DataAccessMethods.gsGetAttributeColumns(oClientInfo, 4000, "Beleg_", "avOrder");
                string sAttributeColsOrderPos = "";
                // Position attribute columns work the same way with entity 4100, the prefix
                // BelegPos_ and the left-joined alias avOrderPos.
                sAttributeColsOrderPos = DataAccessMethods.gsGetAttributeColumns(oClientInfo, 4100, "BelegPos_", "avOrderPos");

                string sCols, sTables, sPk;

                // The check queries tdStatPurchaseDetail joined to tdPurchaseOrderPosVariants in
                // the data source. A single position with a variant row is enough to switch the
                // whole query to the variant shape.
                bool bVariantExists = DataMethods.gbDBExists(oClientInfo, "spd.OrderPosid", "tdStatPurchaseDetail spd INNER JOIN tdPurchaseOrderPosVariants sopv ON spd.OrderPosID=sopv.OrderPosID", "", wfEnumDataSources.wfDataSourceData);

                // Without variants FK_VarianteID is the constant 0, so the column is present in
                // both shapes. With variants the FROM becomes a derived table that joins
                // vwStatPurchaseVariants to the detail rows on OrderPosID and renames PosProductID
                // to ProductID. That table is aliased spd, so every spd reference here, in the
                // joins and in sGetClause resolves in either shape. Period, product, supplier,
                // division, turnover and quantity then come from the variant view.
                sCols = "PurchaseDate AS BelegDatum,spd.PurchasePeriod AS Periode,  " + StringFunctions.vbCrLf() +
                    "spd. ProductID AS FK_ArtikelID," + DataTypeFunctions.gsCStr(BasicFunctions.IIf(bVariantExists, "spd.MainVariantID as FK_VarianteID","0 as FK_VarianteID" )) + ", " + StringFunctions.vbCrLf() +
                    " spd.SupplierID AS FK_LieferantID,spd.RepresentativeID AS FK_VertreterID, " + StringFunctions.vbCrLf() +
                    " spd.ProductGroup AS FK_ArtikelgruppeKurz, spd.SupplierGroup AS FK_LieferantengruppeKurz, " + StringFunctions.vbCrLf() +
                    " spd.RepresentativeGroup AS FK_VertretergruppeKurz,spd.OrderID as FK_BelegID,spd.OrderPosID as FK_BelegPosID," + StringFunctions.vbCrLf() +
                    " spd.DivisionNr as FK_BetriebsstaetteID, spd.Turnover AS Umsatz, spd.Quantity AS Menge  " + StringFunctions.vbCrLf() + sAttributeColsOrder + StringFunctions.vbCrLf() + sAttributeColsOrderPos;

                //Umsatzdetailtabelle bestimmen (Umsatzdetailtabelle+Variantenzuordnung)
                if (bVariantExists)
                    sTables = " ( SELECT spd.PurchaseDate,spv.PurchasePeriod, " + StringFunctions.vbCrLf() +
                        " spv.PosProductID as ProductID,spv.MainVariantID, " + StringFunctions.vbCrLf() +
                        " spv.SupplierID, spd.RepresentativeID,  " + StringFunctions.vbCrLf() +
                        " spv.ProductGroup, spd.SupplierGroup, " + StringFunctions.vbCrLf() +
                        " spd.RepresentativeGroup, spd.OrderID, spv.OrderPosID, " + StringFunctions.vbCrLf() +
                        " spv.DivisionNr, spv.Turnover, spv.Quantity  " + StringFunctions.vbCrLf() +
                        "   FROM vwStatPurchaseVariants spv WITH (NOLOCK) " + StringFunctions.vbCrLf() +
                        "     INNER JOIN tdStatPurchaseDetail spd  WITH (NOLOCK) ON spv.OrderPosID=spd.OrderPosID) as spd " + StringFunctions.vbCrLf()
                        ;
                else
                    sTables = " tdStatPurchaseDetail spd WITH (NOLOCK) " + StringFunctions.vbCrLf();

                //Artikeldaten für Artikelgruppenprüfung
                sTables = sTables + " LEFT JOIN tdProducts p WITH (NOLOCK)  ON spd.ProductID=p.ProductID " + StringFunctions.vbCrLf() +
                    " LEFT JOIN tdAttributeValues avOrder WITH (NOLOCK)  ON spd.OrderID=avOrder.RecordID AND avOrder.EntityID=4000 " + StringFunctions.vbCrLf() +
                    " LEFT JOIN tdAttributeValues avOrderPos WITH (NOLOCK)  ON spd.OrderposID=avOrderpos.RecordID AND avOrderPos.EntityID=4100 "
                    ;

                //Feldliste für den Primärschlüssel 
                sPk = " OrderPosID" + DataTypeFunctions.gsCStr(BasicFunctions.IIf(bVariantExists, ",MainVariantID","").ToString());

                // The key list is OrderPosID alone, or OrderPosID plus MainVariantID in the
                // variant shape, because the derived table can then return one row per variant of
                // a position. The sort argument is empty.
                Recordset rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo,gsCreatePagedSQL(sCols,sTables,sFilter,"",sPk,oQueryParams));

                return rs;
            }
            catch(Exception e)
            {
                // Errors are logged with this method's name and null is returned instead of a
                // recordset.
                oClientInfo.LogSysEvent("API","EinkaufUmsatzdetails oGetRecordset",e);
                return null;
            }

        }

        /// <summary>
        /// liefert die Filterbedingung (Datensatzberechtigungen, Zeitraum)
        /// </summary>
        /// <param name="oConnectionConfig"></param>
        /// <returns></returns>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            //Filter
            string sFilter = "";
            //keine Config -> Abbruch
            if (oConnectionConfig == null)
                sFilter = "1=2";
            else
            {
                //Config aktiv?
                if (oConnectionConfig.get_bProp("Active",false))
                {
                    //Betriebsstätte
                    if (oConnectionConfig.get_lProp("DivisionID",0)>0)
                        sFilter = DataTools.gsClauseAnd(sFilter, "(spd.DivisionNr=" + oConnectionConfig.get_lProp("DivisionID", 0).ToString() + ")");

                    //Zeitraum prüfen
                    sFilter = DataTools.gsClauseAnd(sFilter, DataAccessMethods.sGetPeriodClause(oClientInfo,
                        oConnectionConfig.get_sProp("Value1",""),
                        "spd.PurchasePeriod",0));

                    //Datensatzberechtigungen einhängen
                    string sPermissionsClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "PurchaseOrders", oConnectionConfig.get_sProp("Owner",""));
                    if (sPermissionsClause.bIsNotNullOrEmpty())
                    {
                        // tdPurchaseOrders is not part of this FROM, so the order permission
                        // clause runs inside a subquery over tdPurchaseOrders. A detail row passes
                        // when its OrderID is among the permitted orders.
                        sFilter = DataTools.gsClauseAnd(sFilter, "spd.OrderID IN (SELECT OrderID FROM tdPurchaseOrders WHERE " + sPermissionsClause + ")");
                    }

                    //Datensatzberechtigung auf Artikel
                    sPermissionsClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products", oConnectionConfig.get_sProp("Owner",""));
                    if (sPermissionsClause.bIsNotNullOrEmpty())
                    {
                        // Product permission terms name tdProducts columns. The textual
                        // replacement points them at the left-joined alias p, so tdProducts.X
                        // becomes p.X.
                        sPermissionsClause = sPermissionsClause.Replace("tdProducts.", "p.");
                        sFilter = DataTools.gsClauseAnd(sFilter, sPermissionsClause);
                    }

                }
                else
                    sFilter = "1=2";
            }
            // There are no base conditions here. An active configuration with DivisionID 0 and no
            // permission clauses leaves at most the period clause from Value1.
            return sFilter;
        }

    }
}
