/*
 * Unkeyed list of StockInfoJourWhouse lines for one journal main, appended with an empty key and
 * then searched by journal warehouse ID or read by position.
 */
using System.Collections;
using wfSysTools = dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Stock.StockMovement
{
    public class StockInfoJourWhouses : IEnumerable
    {
        private wfSysTools.Collection mcolStockInfoJourWarehouses;
        public bool bAdd(StockInfoJourWhouse oStockInfoJourWarehouse)
        {
            mcolStockInfoJourWarehouses.Add(oStockInfoJourWarehouse, "");
            return true;
        }

        /// <summary>
        /// Linear scan that returns true on the first line whose lJournalWarehouseID matches, and
        /// false when nothing matches or the list is empty.
        /// </summary>
        public bool bExists(int lJournalWarehouseID)
        {
            foreach (StockInfoJourWhouse oStockInfoJourWarehouse in this.mcolStockInfoJourWarehouses)
            {
                if (oStockInfoJourWarehouse.lJournalWarehouseID == lJournalWarehouseID)
                {
                    return true;
                }
            }
            return false;
        }

        public int lCount
        {
            get
            {
                return mcolStockInfoJourWarehouses.Count();
            }
        }

        /// <summary>
        /// Accessor form of oItem with the same bounds check.
        /// </summary>
        public StockInfoJourWhouse get_oItem(int lItem)
        {
            return oItem(lItem);
        }

        /// <summary>
        /// Returns the item at position lItem when lItem is below the current count, and null
        /// otherwise, so a caller reading by position must stop at null or at lCount.
        /// </summary>
        public StockInfoJourWhouse oItem(int lItem)
        {
            if (lItem < this.mcolStockInfoJourWarehouses.Count())
                return (StockInfoJourWhouse)mcolStockInfoJourWarehouses[lItem];
            else
                return null;
        }

        public IEnumerator GetEnumerator()
        {
            return mcolStockInfoJourWarehouses.GetEnumerator();
        }

        void Class_Initialize_Renamed()
        {
            mcolStockInfoJourWarehouses = new wfSysTools.Collection();
        }

        public StockInfoJourWhouses()
        {
            Class_Initialize_Renamed();
        }
    }
}
