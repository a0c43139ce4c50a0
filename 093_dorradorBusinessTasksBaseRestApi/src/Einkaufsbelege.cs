/*
 * Lists purchase order headers from tdPurchaseOrders, keyed by po.OrderID, with readable status
 * texts, the manual state description and the order's attribute columns of entity 4000.
 * oGetRecordset assembles columns and tables, takes the filter from sGetClause unless only the
 * header is requested, and runs the SQL built by gsCreatePagedSQL. sGetClause narrows by division,
 * booking period and the PurchaseOrders permission clause rewritten onto alias po. It returns 1=2
 * when the configuration is missing or inactive. Errors while querying are logged and turn into a
 * null result.
 */
using System;

using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;
using dorrador.Sys.Data;
namespace dorrador.BusinessTasks.Base.RestApi
{
    /// <summary>
    /// Klasse zur Abfrage der Einkaufbelege
    /// </summary>
    public class Einkaufsbelege : IDataAccess
    {
        /// <summary>
        /// initialisiert die Instanz der Klasse
        /// </summary>
        public Einkaufsbelege()
        {
            sTypeName = "Einkaufsbelege";
        }

        /// <summary>
        /// Beschreibung der Schnittstelle
        /// </summary>
        /// <returns></returns>
        public override string gsGetSummary()
        {
            return "alle Einkaufsbelege mit definierten Filtern/Datensatzberechtigungen";
        }

        /// <summary>
        /// liefert den Konfigurationsdatentyp (in den Einstellungen eindeutige ID für die View/Entität)
        /// </summary>
        /// <returns></returns>
        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
        {
            // Returns the same configuration data type as EinkaufsbelegPositionen and
            // EK_OffeneBelege.
            return DataAccessMethods.wfEnumConnectionDataTypes.PurchaseOrder_Pos;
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
                // 1=2 matches no row, so a header-only call returns just the column layout.
                if (oQueryParams.bHeaderOnly)
                    sFilter = "1=2";
                else
                    sFilter = sGetClause(oClientInfo, oConnectionConfig);

                // Belegstatus maps OrderState 0 to 3 onto neu, verarbeitet, in Bearbeitung and
                // gedruckt. Any other value gives NULL because the CASE has no ELSE.
                // Preiskennzeichen is Netto only for pricetype 0. Every other value, including
                // NULL, gives Brutto, since a comparison with NULL is not true.
                string sCols, sTables, sPK;

                string sAttributeCols = "";
                // Order attribute columns of entity 4000 get the prefix Beleg_ and the alias
                // avOrder, matching the left join on EntityID=4000 below.
                sAttributeCols = DataAccessMethods.gsGetAttributeColumns(oClientInfo, 4000, "Beleg_", "avOrder");


                //Felder definieren
                sCols = " po.OrderID AS PK_BelegID, " + StringFunctions.vbCrLf() +
                    " CASE po.OrderState WHEN 0 THEN 'neu' WHEN 1 THEN 'verarbeitet' WHEN 2 THEN 'in Bearbeitung' WHEN 3 THEN 'gedruckt' END AS Belegstatus, " + StringFunctions.vbCrLf() +
                    " po.DivisionNr AS FK_BetriebsstaetteID, " + StringFunctions.vbCrLf() +
                    " po.ProjectID AS FK_ProjektID,OrderTypeDesc AS BelegartBeschreibung,OrderTypeInitials AS BelegartKurz, " + StringFunctions.vbCrLf() +
                    " OrderNumber AS Belegnummer, BookingDate AS BuchungsDatum, BookingPeriod AS Buchungsperiode,SupplierID AS FK_LieferantID,SupplierNumber AS Lieferantennummer, " + StringFunctions.vbCrLf() +
                    " SupplierGroup AS FK_LieferantengruppeKurz,po.RepresentativeID AS FK_VertreterID,po.RepresentativeGroup AS FK_VertretergruppeKurz, " + StringFunctions.vbCrLf() +
                    " po.UserName as FK_BearbeiterBenutzerKurz,Matchcode AS LieferantenKurzbezeichnung,AdressTitle AS LieferantenAnrede,po.Name1 AS Lieferantename,po.Name2 AS LieferantenameZusatz, " + StringFunctions.vbCrLf() +
                    " po.Street AS LieferantenStrasse, po.Street2 AS LieferantenStrasse2,po.Country AS LieferantenLand,po.PostalCode AS LieferantenPostleitzahl, po.City AS LieferantenOrt, " + StringFunctions.vbCrLf() +
                    " po.OrderSum AS BelegsummeExkl, po.OrderSumGross AS BelegsummeInkl, po.TaxSum AS Steuerbetrag, po.ShipmentCondition AS Versandart, " + StringFunctions.vbCrLf() +
                    " po.DeliveryCondition AS Lieferbedingung,CurrUnit AS Waehrung,po.CurrRate AS Waehrungskurs, " + StringFunctions.vbCrLf() +
                    " CASE WHEN po.pricetype=0 THEN 'Netto' ELSE 'Brutto' END as Preiskennzeichen,po.Language AS Sprache, po.Completed AS BelegAbgeschlossen, " + StringFunctions.vbCrLf() +
                    " po.VATNumber AS FK_UmsatzsteuerID,po.DeliveryDate AS BelegLieferdatum,po.ReferenceText AS Belegbetreff, po.ValidTo AS BelegGueltigBis, " + StringFunctions.vbCrLf() +
                    " po.TourID AS FK_TourID,po.ReferenceOrderID AS FK_VorgaengerbelegID,po.CostCenter AS FK_KostenstelleID, " + StringFunctions.vbCrLf() +
                    " po.CostObjective AS FK_KostentraegerID, po.StockSessionID AS FK_LagersitzungID,  " + StringFunctions.vbCrLf() +
                    " po.OrderCompleted AS BelegVollstaendigErfuellt, po.OrderCompleted1 AS BelegLieferungErfuellt, " + StringFunctions.vbCrLf() +
                    " pos.StateDesc AS ManuellerBelegstatus,MainReferenceNumber AS Referenz, " + StringFunctions.vbCrLf() +
                    " po.ContactID AS FK_AnsprechspartnerID, po.ContactName AS ZuHaendenText, " + StringFunctions.vbCrLf() +
                    "  po.WeightSum AS BeleggewichtKG,po.ReferenceSign AS IhrZeichen,  " + StringFunctions.vbCrLf() +
                    " po.orderdate AS BelegDatum ,po.CreationDate as Anlagedatum,po.CreationUser as FK_AnlagebenutzerKurz, " + StringFunctions.vbCrLf() +
                    " po.ChangeDate as Aenderungsdatum,po.ChangeUser as FK_AenderungsbenutzerKurz" + StringFunctions.vbCrLf() + sAttributeCols
                    ;

                //FROM kompletter wfinsight - die Tabellen kommen listenartig verbandet
                sTables = " tdPurchaseOrders po  WITH (NOLOCK) " + StringFunctions.vbCrLf() +
                    " LEFT JOIN tdPurchaseOrderStates pos  WITH (NOLOCK) ON po.ManualOrderState=pos.StateID " + StringFunctions.vbCrLf() +
                    " LEFT JOIN tdAttributeValues avOrder WITH (NOLOCK)  ON po.OrderID=avOrder.RecordID AND avOrder.EntityID=4000 "
                    ;

                //Primärschlüssel
                sPK = "po.OrderID"; 

                // Manual state and attributes are left-joined, so orders without them keep their
                // row with NULL in those columns. po.OrderID is the paging key, and the sort
                // argument is empty.
                Recordset rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo,gsCreatePagedSQL(sCols,sTables,sFilter,"",sPK,oQueryParams));

                return rs;
            }
            catch(Exception e)
            {
                // Errors are logged with this method's name, and null replaces the recordset.
                oClientInfo.LogSysEvent("API","Einkaufsbelege oGetRecordset",e);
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
                        sFilter = DataTools.gsClauseAnd(sFilter, "(po.DivisionNr=" + oConnectionConfig.get_lProp("DivisionID", 0).ToString() + ")");

                    //Zeitraum prüfen
                    sFilter = DataTools.gsClauseAnd(sFilter, DataAccessMethods.sGetPeriodClause(oClientInfo,
                        oConnectionConfig.get_sProp("Value1",""),
                        "po.BookingPeriod",0));

                    //Datensatzberechtigungen einhängen
                    string sPermissionsClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "PurchaseOrders", oConnectionConfig.get_sProp("Owner",""));
                    if (sPermissionsClause.bIsNotNullOrEmpty())
                    {
                        // Permission terms name tdPurchaseOrders. The textual replacement maps
                        // them to the alias po used in FROM, so tdPurchaseOrders.X becomes po.X.
                        sPermissionsClause = sPermissionsClause.Replace("tdPurchaseOrders.", "po.");
                        sFilter = DataTools.gsClauseAnd(sFilter, sPermissionsClause);
                    }
                }
                else
                    sFilter = "1=2";
            }
            // No base conditions are added, so completed orders are not excluded. Only division
            // (when DivisionID > 0), the booking period clause from Value1 and permissions narrow
            // the result.
            return sFilter;
        }

    }

}
