/*
 * Lists purchase order positions with their order header, product type, product, main position,
 * tax key and position attributes of entity 4100, keyed by pop.OrderPosID. oGetRecordset builds
 * the column and table strings and takes the filter from sGetClause unless only the header is
 * requested. It hands everything to gsCreatePagedSQL and executes the result with
 * grsGetDBRecordsetDirect. sGetClause needs an active configuration: it excludes positions without
 * a product, narrows by division and booking period, and rewrites the order and product permission
 * clauses onto the aliases po and p. A missing or inactive configuration yields 1=2 and thus no
 * rows.
 */
using System;
using dorrador.Sys.Permissions;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.RestApi
{
    /// <summary>
    /// Klasse zur Abfrage der Einkaufsbelegpositionen
    /// </summary>
    public class EinkaufsbelegPositionen : IDataAccess
    {

        /// <summary>
        /// initialisiert die Instanz der Klasse
        /// </summary>
        public EinkaufsbelegPositionen()
        {
            sTypeName = "EinkaufsbelegPositionen";
        }


        /// <summary>
        /// Beschreibung der Schnittstelle
        /// </summary>
        /// <returns></returns>
        public override string gsGetSummary()
        {
            return "alle Einkaufsbelegpositionen mit definierten Filtern/Datensatzberechtigungen";
        }

        /// <summary>
        /// liefert den Konfigurationsdatentyp (in den Einstellungen eindeutige ID für die View/Entität)
        /// </summary>
        /// <returns></returns>
        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return DataAccessMethods.wfEnumConnectionDataTypes.PurchaseOrder_Pos;
        }

        /// <summary>
        /// liefert die angeforderten Daten als Recordset
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="oConnectionConfig"></param>
        /// <param name="oQueryParams"></param>
        /// <returns></returns>
        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
        {
            try
            {
                string sFilter = "";
                // A header-only request uses the always-false 1=2, returning the columns without
                // rows and without building the permission filter.
                if (oQueryParams.bHeaderOnly)
                    sFilter = "1=2";
                else
                    sFilter = sGetClause(oClientInfo, oConnectionConfig);

                // Several columns fall back to the order header through ISNULL. A position without
                // its own RepresentativeID, RepresentativeGroup or DeliveryDate shows the order's
                // value instead. The ordered, delivered and invoiced base quantities and their
                // completion flags come from the main position, so positions sharing one main
                // position show the same figures.
                string sCols, sTables, sPK;

                string sAttributeCols = "";
                // Attribute columns of entity 4100 get the prefix BelegPos_ and read from alias
                // avOrderPos. The FROM below left-joins that alias with EntityID=4100, so
                // positions without attribute values still appear with NULLs there.
                sAttributeCols = DataAccessMethods.gsGetAttributeColumns(oClientInfo, 4100, "BelegPos_", "avOrderPos");


                //Felder definieren
                sCols = " pop.OrderPosID AS PK_BelegPosID,pop.OrderID AS FK_BelegID, pop.ProductID AS FK_ArtikelID,pop.ProductNumber AS ArtikelNummer, " + StringFunctions.vbCrLf() +
                    " pop.ProductGroup AS FK_ArtikelgruppeKurz, " + StringFunctions.vbCrLf() +
                    " ProductTypeDesc AS Artikeltyp,ISNULL(pop.RepresentativeID,po.representativeid) AS FK_VertreterID, " + StringFunctions.vbCrLf() +
                    " ISNULL(pop.RepresentativeGroup,po.RepresentativeGroup) AS Vertretergruppe,pop.InternalTurnover AS UmsatzInterneWaehrung, " + StringFunctions.vbCrLf() +
                    " pop.Turnover AS UmsatzBelegwaehrung,pop.BaseQuantity AS Basismenge,pop.Name1 AS PosBezeichnung,pop.Name2 AS PosBezeichnungZusatz, " + StringFunctions.vbCrLf() +
                    " pop.Quantity AS Menge,pop.Unit AS Mengeneinheit,pop.Price AS Einzelpreis,pop.PriceS AS PreisGesamt,pop.Discount AS RabattProzent, " + StringFunctions.vbCrLf() +
                    " pop.DiscountS AS RabattBetrag,pop.TaxKey AS Steuerschluessel, tk.TaxKeyDesc AS SteuerschluesselBezeichnung, " + StringFunctions.vbCrLf() +
                    " ISNULL(pop.DeliveryDate,po.DeliveryDate) AS Lieferdatum, pop.DeliveryDateConfirmationText AS Lieferbestaetigungstext, pop.BaseUnit AS Basismengeneinheit, " + StringFunctions.vbCrLf() +
                    " pop.CostCenter AS FK_KostenstelleID,pop.CostObjective AS FK_KostentraegerID, " + StringFunctions.vbCrLf() +
                    " pop.PosCompleted AS VollstandigErfuellt,pop. PosCompleted1 AS LieferungErfuellt, " + StringFunctions.vbCrLf() +
                    //Informationen zu Mengen auf Mainposition (nur einmal pro Hauptposition, wichtig für den Belegstatus)
                    " pomp.State1 as BasismengeBestellt,pomp.State2 as BasismengeGeliefert,pomp.State3 as BasismengeVerrechnet," + StringFunctions.vbCrLf() +
                    " pomp.Completed1 as PositionVollstaendigGeliefert,pomp.Completed2 as PositionVollstaendigVerrechnet, " + StringFunctions.vbCrLf() +
                    " pop.Weight AS ArtikelEinzelgewicht,pop.WeightUnit AS ArtikelGewichtseinheit,pop.WeightS AS ArtikelGesamtgewicht, " + StringFunctions.vbCrLf() +
                    " pomp.MainPositionID as FK_HauptPosID " + StringFunctions.vbCrLf() + sAttributeCols
                    ;

                //FROM kompletter wfinsight - die Tabellen kommen listenartig verbandet
                sTables = " tdPurchaseOrders po  WITH (NOLOCK) INNER JOIN tdPurchaseOrderPos pop WITH (NOLOCK)  ON po.OrderID=pop.OrderID  " + StringFunctions.vbCrLf() +
                    " INNER JOIN tdProductTypes pt  WITH (NOLOCK) ON pop.ProductType=pt.ProductTypeID " + StringFunctions.vbCrLf() +
                    " INNER JOIN tdProducts p  WITH (NOLOCK) ON pop.ProductID=p.ProductID " + StringFunctions.vbCrLf() +
                    " LEFT JOIN tdPurchaseOrderMainPos pomp  WITH (NOLOCK) ON pop.MainPosID=pomp.MainPositionID " + StringFunctions.vbCrLf() +
                    " LEFT JOIN tdTaxKeys tk  WITH (NOLOCK) ON pop.TaxKey=tk.TaxKey " + StringFunctions.vbCrLf() +
                    " LEFT JOIN tdAttributeValues avOrderPos WITH (NOLOCK)  ON pop.OrderposID=avOrderpos.RecordID AND avOrderPos.EntityID=4100 "
                    ;

                //Primärschlüssel
                sPK = "pop.OrderPosID"; 

                // The INNER JOINs on tdProductTypes and tdProducts drop positions whose product
                // type or product has no matching row. Main position and tax key are left-joined
                // and give NULL when absent. pop.OrderPosID is the key passed for paging, and no
                // sort column is given.
                Recordset rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sCols, sTables, sFilter, "", sPK, oQueryParams));

                return rs;
            }
            catch (Exception e)
            {
                // Any exception is logged with this method's name, and null is returned to the
                // caller.
                oClientInfo.LogSysEvent("API", "EinkaufsbelegPositionen oGetRecordset", e);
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
                if (oConnectionConfig.get_bProp("Active", false))
                {
                    //kein Artikel? (Fehlbestellung bzw. Endkundenänderung/Schlüsselung)
                    sFilter = DataTools.gsClauseAnd(sFilter, "pop.ProductID>0");

                    //Betriebsstätte
                    if (oConnectionConfig.get_lProp("DivisionID", 0) > 0)
                        sFilter = DataTools.gsClauseAnd(sFilter, "(po.DivisionNr=" + oConnectionConfig.get_lProp("DivisionID", 0).ToString() + ")");

                    //Zeitraum prüfen
                    sFilter = DataTools.gsClauseAnd(sFilter, DataAccessMethods.sGetPeriodClause(oClientInfo,
                        oConnectionConfig.get_sProp("Value1", ""),
                        "po.BookingPeriod", 0));

                    //Datensatzberechtigungen einhängen
                    string sPermissionsClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "PurchaseOrders", oConnectionConfig.get_sProp("Owner", ""));
                    if (sPermissionsClause.bIsNotNullOrEmpty())
                    {
                        // The FROM names the order table po, so order permission terms are
                        // rewritten by plain text replacement. Every occurrence of
                        // tdPurchaseOrders. changes, so tdPurchaseOrders.X becomes po.X.
                        sPermissionsClause = sPermissionsClause.Replace("tdPurchaseOrders.", "po.");
                        sFilter = DataTools.gsClauseAnd(sFilter, sPermissionsClause);
                    }

                    //Datensatzberechtigung auf Artikel
                    sPermissionsClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products", oConnectionConfig.get_sProp("Owner", ""));
                    if (sPermissionsClause.bIsNotNullOrEmpty())
                    {
                        // Product permission terms are rewritten to alias p. Because p is
                        // inner-joined, the condition is checked against the product of every
                        // position.
                        sPermissionsClause = sPermissionsClause.Replace("tdProducts.", "p.");
                        sFilter = DataTools.gsClauseAnd(sFilter, sPermissionsClause);
                    }
                }
                else
                    sFilter = "1=2";
            }
            // For an active configuration the filter starts with pop.ProductID>0, so positions
            // without a product never appear. Division (only when DivisionID > 0), the booking
            // period from Value1 and the two permission clauses follow. An empty permission clause
            // adds nothing.
            return sFilter;
        }

    }

}
