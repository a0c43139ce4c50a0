/*
 * Holds one stock main record of a movement: current quantity, price, date and unit, a
 * negative-stock flag, the linked journal main, quantities still to add or remove, and quantities
 * already booked. The values read at load time are kept in the fields with the Load suffix, beside
 * extra fields in oStockInfoFields and oStockInfoFieldsLoad. Warehouse details live in
 * oStockInfoWarehouses, created on first access.
 */
using System;
using wfSysTools = dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Stock.StockMovement
{
    public class StockInfoMain
    {
        public int lStockMainID;
        public int lProductID;
        public decimal cQuantity;
        public decimal cPrice;
        public System.DateTime dtMovementDate;
        public string sUnit;
        public bool bNegativeStock;
        public int lJournalMainID;
        public decimal cQuantityToAdd;
        public decimal cQuantityToRemove;
        public decimal cQuantityAdded;
        public decimal cQuantityRemoved;
        public decimal cQuantityAddedLoad;
        public decimal cQuantityRemovedLoad;
        public decimal cPriceLoad;
        public DateTime dtMovementDateLoad;
        public string sUnitLoad;

        StockInfoWarehouses moStockInfoWarehousesInt;

        public StockInfoWarehouses oStockInfoWarehouses
        {
            get
            {
                if (moStockInfoWarehousesInt == null)
                    moStockInfoWarehousesInt = new StockInfoWarehouses();
                return moStockInfoWarehousesInt;
            }
        }

        /// <summary>
        /// Drops the warehouse collection; the next read of oStockInfoWarehouses then creates a new
        /// empty one.
        /// </summary>
        void Class_Terminate_Renamed()
        {
            moStockInfoWarehousesInt = null;
        }

        public wfSysTools.DynamicObject oStockInfoFields = new wfSysTools.DynamicObject();

        public wfSysTools.DynamicObject oStockInfoFieldsLoad = new wfSysTools.DynamicObject();
    }
}
