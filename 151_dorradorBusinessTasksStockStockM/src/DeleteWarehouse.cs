/*
 * Runs after a warehouse or main warehouse has been deleted as an entity. It takes the warehouse
 * ID from the params and removes the sub-warehouses below it depth-first, then the warehouse
 * itself, and finally releases its stock lock. Before any row is removed, a series of existence
 * checks runs against product, partner, stock, journal and inventory tables and the purchase
 * default warehouse setting. Any hit blocks that delete and yields a translated reason. A subtree
 * that cannot be fully removed keeps its parent from being deleted, and errors are returned
 * through the ref bError and sMsg pair.
 */
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using static dorrador.BusinessTasks.Stock.StockLock.StockLock;
namespace dorrador.BusinessTasks.Stock.StockMain
{
    public class DeleteWarehouse : ISysEvents
    {
        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bError, ref string sMsg)
        {
            int lWarehouseID;
            string sMsg2 = "";
            // Publisher and event name are compared lower-cased, so any casing matches; every
            // other event leaves bError and sMsg untouched.
            if (dorrador.Sys.Tools.StringFunctions.LCase(sPublisher) != "entitydelete")
                return;
            if (dorrador.Sys.Tools.StringFunctions.LCase(sEventName) != "warehouses" &&
                dorrador.Sys.Tools.StringFunctions.LCase(sEventName) != "mainwarehouses" )
                return;
            // Variablen initialisieren
            lWarehouseID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(sParams);
            // An ID of 0 ends processing without reporting an error.
            if (lWarehouseID == 0) return;
            // Childs loeschen
            if (!mbDeleteChilds(oClientInfo, lWarehouseID))
            {
                // The individual reasons from the children are dropped in mbDeleteChilds, so only
                // this general message reaches the caller and the parent warehouse stays.
                sMsg = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Es existieren zugeordnete Lagerplätze, die nicht gelöscht werden konnten");
                bError = true;
                return;
            }
            // Hauptsatz loeschen
            if (!mbDeleteWarehouse(oClientInfo, lWarehouseID, ref sMsg2))
            {
                sMsg = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Beim Löschen des Lagers ist folgender Fehler aufgetreten:");
                // sMsg2 has already been translated inside mbDeleteWarehouse and is appended
                // directly after the translated prefix.
                sMsg = sMsg + sMsg2;
                bError = true;
            }
            // Lock wegnehmen
            else if (!dorrador.BusinessTasks.Stock.StockLock.StockLock.gbResetLock(oClientInfo, lWarehouseID, "Warehouse"))
            {
                // This is reached only when the delete succeeded, because of the else-if.
                // mbDeleteWarehouse has already called gbResetLock for this ID, and only this
                // second call's result decides whether an error is reported.
                sMsg = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Beim Aufheben der Lagersperre ist ein Fehler aufgetreten.");
                bError = true;
            }
        }

        /// <summary>
        /// Empty, so the delete itself is never cancelled by this handler.
        /// </summary>
        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bCancel, ref string sMsg)
        {
        }

        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref string sMsg)
        {
        }

        private static bool mbDeleteWarehouse(ClientInfo oClientInfo, int lWarehouseID, ref string sMsg)
        {
            // The message is cleared first so that the emptiness test below reflects only the
            // checks of this call.
            sMsg = "";
            // Pruefen, ob Loeschen moeglich ist
            if (DataMethods.gbDBExists(oClientInfo, "Warehouse", "tdProducts", "Warehouse=" + lWarehouseID.ToString(), PublicEnums.wfEnumDataSources.wfDataSourceData))
                sMsg = "Dieses Lager ist im Artikelstamm als Hauptlager eingetragen.";
            // Each check overwrites sMsg, so when several apply, the last matching one decides the
            // message; a warehouse with stock and an open inventory reports the open inventory.
            if (DataMethods.gbDBExists(oClientInfo, "MainWarehouse", "tdProductStockInfo", "MainWarehouse=" + lWarehouseID.ToString(), PublicEnums.wfEnumDataSources.wfDataSourceData))
                sMsg = "Dieses Lager ist im Artikelstamm als Hauptlager hinterlegt.";
            if (DataMethods.gbDBExists(oClientInfo, "DefaultWarehouse", "tdDivisions", "DefaultWarehouse=" + lWarehouseID.ToString(), PublicEnums.wfEnumDataSources.wfDataSourceData))
                sMsg = "Dieses Lager ist als Standardlager bei einer Betriebsstätte hinterlegt.";
            if (DataMethods.gbDBExists(oClientInfo, "DefaultWarehouse", "tdSuppliers", "DefaultWarehouse=" + lWarehouseID.ToString(), PublicEnums.wfEnumDataSources.wfDataSourceData))
                sMsg = "Dieses Lager ist als Standardlager bei einem Lieferanten hinterlegt.";
            if (DataMethods.gbDBExists(oClientInfo, "DefaultWarehouse", "tdCustomers", "DefaultWarehouse=" + lWarehouseID.ToString(), PublicEnums.wfEnumDataSources.wfDataSourceData))
                sMsg = "Dieses Lager ist als Standardlager bei einem Kunden hinterlegt.";
            if (DataMethods.gbDBExists(oClientInfo, "WarehouseID", "tdStockWarehouses", "WarehouseID=" + lWarehouseID.ToString(), PublicEnums.wfEnumDataSources.wfDataSourceData))
                sMsg = "Auf diesem Lager ist ein Artikelbestand.";
            if (DataMethods.gbDBExists(oClientInfo, "WarehouseID", "tdStockJournalWarehouse", "WarehouseID=" + lWarehouseID.ToString(), PublicEnums.wfEnumDataSources.wfDataSourceData))
                sMsg = "Auf diesem Lager wurde schon eine Lagerbuchung durchgeführt.";
            // Only inventories with IsClosed=0 block the delete; closed ones do not.
            if (DataMethods.gbDBExists(oClientInfo, "WarehouseID", "tdInventory", "IsClosed=0 AND WarehouseID=" + lWarehouseID.ToString(), PublicEnums.wfEnumDataSources.wfDataSourceData))
                sMsg = "Für dieses Lager ist eine Inventur geöffnet.";
            // The join ties positions to their inventory header, so a position in an open
            // inventory blocks the delete even when the header names another warehouse.
            if ( DataMethods.gbDBExists(oClientInfo, "p.WarehouseID", "tdInventory i INNER JOIN tdInventoryPos p ON i.InventoryID=p.InventoryID", "i.IsClosed=0 AND p.WarehouseID=" + lWarehouseID.ToString(), PublicEnums.wfEnumDataSources.wfDataSourceData))
                sMsg = "Für dieses Lager existiert eine offene Inventurposition.";

            // Pruefen, ob das zu loeschende Lager als Standardlager eingetragen ist
            int standardWarehouseID = GeneralProperties.glGetGeneralProperty(oClientInfo, "Purchase_DefaultWarehouse", null, 0, 0);
            // The setting is read with default 0, and this check comes last, so it overrides any
            // earlier message.
            if (standardWarehouseID == lWarehouseID)
                sMsg = "Dieses Lager ist in den Grundlagen als Standardwareneingangslager hinterlegt.";

            // wenn nichts gefunden
            if (sMsg.bIsNullOrEmpty())
            {
                // Dimension and division rows are removed before the warehouse row. The return
                // values are not examined, so the method reports success once the checks pass.
                DataMethods2.glDBDelete(oClientInfo, "tdWarehouseDimensions", "WarehouseID=" + lWarehouseID.ToString());
                DataMethods2.glDBDelete(oClientInfo, "tdWarehouseDivisions", "WarehouseID=" + lWarehouseID.ToString());
                DataMethods2.glDBDelete(oClientInfo, "tdWarehouses", "WarehouseID=" + lWarehouseID.ToString());
                gbResetLock(oClientInfo, lWarehouseID, "Warehouse");
                return true;
            }
            else
            {
                // The reason is translated only here, which is why the checks store the German
                // source text.
                sMsg = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, sMsg);
                return false;
            }
        }

        /// <summary>
        /// Deletes every direct child found by ParentID. Each child's own subtree is handled first
        /// through recursion, and the child is only deleted when its subtree succeeded.
        /// </summary>
        private static bool mbDeleteChilds(ClientInfo oClientInfo, int lWarehouseID)
        {
            Recordset rsData;
            bool bOK = true;
            string sMsg = "";

            rsData = DataMethods.grsGetDBRecordset(oClientInfo, "WarehouseID", "tdWarehouses", "ParentID=" + lWarehouseID.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rsData.EOF)
            {
                // A failing subtree sets bOK to false, but the loop goes on with the siblings, so
                // some children may be removed while others stay.
                if (mbDeleteChilds(oClientInfo, rsData[0].lValue))
                {
                    if (!mbDeleteWarehouse(oClientInfo, rsData[0].lValue, ref sMsg))
                        bOK = false;
                }
                else
                {
                    bOK = false;
                }
                rsData.MoveNext();
            }
            // Example: warehouse 10 has children 11 and 12, and 12 holds stock. Child 11 is
            // deleted and 12 is kept, the method returns false, and OnAfter leaves 10 in place.
            return bOK;
        }
    }
}
