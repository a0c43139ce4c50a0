/*
 * Keeps StockInfoWarehouse objects in a dorrador.Sys.Tools.Collection created by the constructor,
 * and offers adding, existence checks, lookup by ID, a count and enumeration. Items are added
 * without a key, so each lookup walks the whole collection comparing one field, and the first
 * match enumerated wins.
 */
namespace dorrador.BusinessTasks.Stock.StockMovement
{
    using dorrador.Sys.Tools;
    using System;
    using System.Collections;
    using System.Runtime.InteropServices;

    [ProgId("wfStockMovement.StockInfoWarehouses")]
    public class StockInfoWarehouses : IEnumerable
    {
        private dorrador.Sys.Tools.Collection mcolStockInfoWarehouses = null;

        private void Class_Initialize_Renamed()
        {
            this.mcolStockInfoWarehouses = new dorrador.Sys.Tools.Collection();
        }

        public bool bAdd(StockInfoWarehouse oStockInfoWarehouse)
        {
            // Always returns true; nothing stops a second entry with the same lStockWarehouseID,
            // and oItem would then return whichever one is enumerated first.
            this.mcolStockInfoWarehouses.Add(oStockInfoWarehouse, "", -1, -1);
            return true;
        }

        public bool bExists(int lStockWarehouseID)
        {
            foreach (StockInfoWarehouse warehouse in this.mcolStockInfoWarehouses)
            {
                if (warehouse.lStockWarehouseID == lStockWarehouseID)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Compares the warehouse ID, not the stock-warehouse record ID, so it is true when any
        /// entry for that warehouse exists.
        /// </summary>
        public bool bExistWarehouseID(int lWarehouseID)
        {
            foreach (StockInfoWarehouse warehouse in this.mcolStockInfoWarehouses)
            {
                if (warehouse.lWarehouseID == lWarehouseID)
                {
                    return true;
                }
            }
            return false;
        }

        public StockInfoWarehouse get_oItem(int lStockWarehouseID)
        {
            return this.oItem(lStockWarehouseID);
        }

        public IEnumerator GetEnumerator()
        {
            return this.mcolStockInfoWarehouses.GetEnumerator();
        }

        /// <summary>
        /// Returns null when no entry matches, so callers must check the result before using it.
        /// </summary>
        public StockInfoWarehouse oItem(int lStockWarehouseID)
        {
            foreach (StockInfoWarehouse warehouse in this.mcolStockInfoWarehouses)
            {
                if (warehouse.lStockWarehouseID == lStockWarehouseID)
                {
                    return warehouse;
                }
            }
            return null;
        }

        public int lCount =>
            this.mcolStockInfoWarehouses.Count();

        public StockInfoWarehouses() =>
            this.Class_Initialize_Renamed();
    }
}
