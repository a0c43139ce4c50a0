/*
 * Looks up the product and gives the new count position a table-wide key and a running number
 * inside the inventory. It then inserts the position with the warehouse's current stock as its
 * system balance, so a later count is compared against the stock at the time the position was
 * added.
 */
using System;
using dorrador.BusinessTasks.Stock.StockMain;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Stock.StockInventory
{
    /// <summary>
    /// Adds count positions to an open inventory.
    /// </summary>
    public class InventoryOpen
    {
        /// <summary>
        /// Adds a position for a product in a warehouse with its current stock as system balance.
        /// Returns the new PosID, or 0 when the product is unknown or the insert failed.
        /// </summary>
        public int lAddInventoryPosition(ClientInfo oClientInfo, int lInventoryID, int lWarehouseID, object vProductID)
        {
            try
            {
                // A value glCInt cannot read as a product becomes 0, which the check two lines
                // down turns into a return of 0.
                int lProductID = DataTypeFunctions.glCInt(vProductID);
                string sUnit = DataMethods.gsGetDBValue(oClientInfo, "StockUnit", "tdProducts", "ProductID=" + lProductID);
                if (lProductID == 0 || !DataMethods.gbDBExists(oClientInfo, "ProductID", "tdProducts", "ProductID=" + lProductID))
                    return 0;
                int lPosID = RecordID.glGetNextRecordID(oClientInfo, "tdInventoryPos");
                QueryParams oParams = new QueryParams();
                oParams.AddParam("PosID", lPosID);
                oParams.AddParam("InventoryID", lInventoryID);
                // Positions are numbered per inventory, one above the highest so far. For example,
                // an inventory whose highest InventoryPosID is 3 gets 4, while PosID above is the
                // key across the whole table.
                oParams.AddParam("InventoryPosID", DataMethods.glGetDBValue(oClientInfo, "MAX(InventoryPosID)", "tdInventoryPos", "InventoryID=" + lInventoryID) + 1);
                oParams.AddParam("ProductID", lProductID);
                oParams.AddParam("WarehouseID", lWarehouseID);
                oParams.AddParam("BalanceSystem", StockProductInfo.gcGetWarehouseStock(oClientInfo, lProductID, 0, lWarehouseID));
                oParams.AddParam("Unit", sUnit);
                // Unit is bound twice, so InventoryUnit starts out equal to the product's
                // StockUnit.
                DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdInventoryPos (PosID, InventoryID, InventoryPosID, ProductID, WarehouseID, BalanceSystem, Unit, InventoryUnit) " +
                    "VALUES (@PosID, @InventoryID, @InventoryPosID, @ProductID, @WarehouseID, @BalanceSystem, @Unit, @Unit)", oParams);
                return lPosID;
            }
            catch (Exception ex)
            {
                // Any exception ends in the same 0 as an unknown product, so only the system event
                // log tells the two apart.
                oClientInfo.LogSysEvent("InventoryOpen.lAddInventoryPosition: " + ex.Message);
                return 0;
            }
        }
    }
}
