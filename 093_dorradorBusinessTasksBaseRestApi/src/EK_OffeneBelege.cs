/*
 * Lists purchase orders that still have undelivered base quantity, summarizing each order's
 * positions and main positions with MIN and SUM. oGetRecordset builds the column, table, filter
 * and sort strings and passes them with the paging parameters to gsCreatePagedSQL. It then runs
 * the resulting SQL through DataMethods.grsGetDBRecordsetDirect. The filter comes from sGetClause,
 * which reads Active, DivisionID, Value1 and Owner from the connection configuration. When the
 * configuration is missing or inactive it falls back to the always-false condition 1=2.
 */
using System;
using dorrador.Sys.Permissions;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.RestApi
{
    /// <summary>
    /// Klasse zur Abfrage der Einkaufsbelege
    /// </summary>
    public class EK_OffeneBelege : IDataAccess
    {
        /// <summary>
        /// initialisiert die Instanz der Klasse
        /// </summary>
        public EK_OffeneBelege()
        {
            sTypeName = "EK_OffeneBelege";
        }

        /// <summary>
        /// Beschreibung der Schnittstelle
        /// </summary>
        /// <returns></returns>
        public override string gsGetSummary()
        {
            return "alle offenen Belege mit definierten Filtern/Datensatzberechtigungen";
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
        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig,QueryParams oQueryParams)
        {
            try 
            {

                //Filter
                string sFilter = "";
                // 1=2 is false for every row, so a header-only call returns the column layout
                // without data and skips the configuration and permission lookups in sGetClause.
                if (oQueryParams.bHeaderOnly)
                    sFilter = "1=2";
                else
                    sFilter = sGetClause(oClientInfo, oConnectionConfig);

                //Felder definieren
                string sCols = "MIN(tdPurchaseOrders.OrderNumber) AS Belegnummer, MIN(tdPurchaseOrders.ReferenceOrderNumber) AS 'Ihr Beleg', MIN(tdPurchaseOrders.ReferenceText) AS 'Betreff', MIN(tdProjects.ProjectNumber) AS Projektnummer, MIN(tdPurchaseOrders.BookingDate) AS Buchungsdatum, MIN(tdPurchaseOrders.SupplierNumber) AS Lieferantennummer, MIN(tdPurchaseOrders.Matchcode) AS Kurzbezeichnung, MIN(tdPurchaseOrders.DeliveryDate) AS Lieferdatum, MIN(tdRepresentatives.RepresentativeNumber) AS Vertreternummer, SUM(tdPurchaseOrderPos.PriceS + ISNULL(tdPurchaseOrderPos.DiscountS, 0)) AS Belegbetrag, MIN(tdPurchaseOrders.CurrUnit) AS Währung, SUM(tdPurchaseOrderPos.InternalTurnover * ((tdPurchaseOrderMainPos.State1 - tdPurchaseOrderMainPos.State2) / tdPurchaseOrderPos.BaseQuantity)) As Offen, MIN(du.UserName) AS Bearbeiter, MIN(ps.StateDesc) AS Status";

                //FROM kompletter wfinsight - die Tabellen kommen listenartig verbandet
                string sTables = "tdPurchaseOrders INNER JOIN tdPurchaseOrderPos ON tdPurchaseOrders.OrderID = tdPurchaseOrderPos.OrderID INNER JOIN tdPurchaseOrderMainPos ON tdPurchaseOrderPos.MainPosID = tdPurchaseOrderMainPos.MainPositionID AND tdPurchaseOrderMainPos.InitialOrderID = tdPurchaseOrders.OrderID INNER JOIN tdPurchaseOrderTypes ON tdPurchaseOrders.OrderType = tdPurchaseOrderTypes.OrderType LEFT JOIN tdProjects ON tdPurchaseOrders.ProjectID = tdProjects.ProjectID LEFT JOIN tdRepresentatives ON tdPurchaseOrders.RepresentativeID = tdRepresentatives.RepresentativeID LEFT JOIN tdProducts ON tdPurchaseOrderPos.ProductID = tdProducts.ProductID LEFT JOIN tsDatabaseUsers du ON tdPurchaseOrders.UserName = du.UserInitials LEFT JOIN tdPurchaseOrderStates ps ON tdPurchaseOrders.ManualOrderState = ps.StateID ";

                //Sortierung/PK 
                string sPK = "tdPurchaseOrders.OrderID";
                // The INNER JOINs above require a matching order type and a main position whose
                // InitialOrderID is this order. Project, representative, product, user and manual
                // state are left-joined, so a missing one yields NULL in its column. OrderID
                // serves as both the sort column and the key passed for paging.
                string sOrdFld = "tdPurchaseOrders.OrderID ";

                // Header values come through MIN and amounts through SUM over the positions. In
                // Belegbetrag a missing DiscountS counts as 0, so PriceS 100 with DiscountS NULL
                // adds 100 rather than NULL. Offen scales each position's InternalTurnover by its
                // main position's open share (State1 - State2) / BaseQuantity, for example 6 of 10
                // base units still open.
                Recordset rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo,gsCreatePagedSQL(sCols,sTables,sFilter,sOrdFld,sPK,oQueryParams));

                return rs;
            }
            catch(Exception e)
            {
                // Any failure while building or running the query is logged under the API category
                // with this method's name, and the caller receives null instead of an exception.
                oClientInfo.LogSysEvent("API","EK_OffeneBelege oGetRecordset",e);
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
                    //Basisbedingungen für offenen Beleg
                    sFilter = "(tdPurchaseOrders.OrderID = tdPurchaseOrderMainPos.InitialOrderID) AND tdPurchaseOrders.Completed = 0 AND tdPurchaseOrders.OrderCompleted1 = 0 AND tdPurchaseOrders.OrderCompleted = 0 AND tdPurchaseOrderTypes.StateOutput = 1 AND tdPurchaseOrderMainPos.State1 > tdPurchaseOrderMainPos.State2 AND tdPurchaseOrderMainPos.Completed1 = 0 AND tdPurchaseOrderPos.BaseQuantity > 0";

                    //Betriebsstätte
                    if (oConnectionConfig.get_lProp("DivisionID",0)>0)
                        sFilter = DataTools.gsClauseAnd(sFilter, "(tdPurchaseOrders.DivisionNr=" + oConnectionConfig.get_lProp("DivisionID", 0).ToString() + ")");

                    //Zeitraum prüfen
                    sFilter = DataTools.gsClauseAnd(sFilter, DataAccessMethods.sGetPeriodClause(oClientInfo,
                        oConnectionConfig.get_sProp("Value1",""),
                        "tdPurchaseOrders.BookingPeriod",0));

                    //Datensatzberechtigungen einhängen
                    string sPermissionsClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "PurchaseOrders", oConnectionConfig.get_sProp("Owner",""));
                    // The PurchaseOrders permission clause is appended without rewriting, because
                    // this query names tdPurchaseOrders without an alias. An empty clause adds no
                    // restriction.
                    if (sPermissionsClause.bIsNotNullOrEmpty())
                        sFilter = DataTools.gsClauseAnd(sFilter, sPermissionsClause);

                }
                else
                    sFilter = "1=2";
            }
            // For an active configuration the filter starts with the open-order conditions. These
            // are: order and delivery not completed, order type with StateOutput = 1, main
            // position not completed with State1 > State2, and BaseQuantity > 0. The last one also
            // keeps the Offen column from dividing by zero. Division (only when DivisionID > 0),
            // booking period from Value1 and permissions are then added to it.
            return sFilter;
        }
    }
}
