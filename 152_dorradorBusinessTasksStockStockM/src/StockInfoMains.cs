/*
 * Unkeyed list of StockInfoMain records for a movement, appended with an empty key and found by
 * lStockMainID through a linear scan.
 */
using System.Collections;
using wfSysTools = dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Stock.StockMovement
{
    public class StockInfoMains : IEnumerable
    {
        private wfSysTools.Collection mcolStockInfoMain;
        public bool bAdd(StockInfoMain oStockInfoMain)
        {
            mcolStockInfoMain.Add(oStockInfoMain, "");
            return true;
        }

        /// <summary>
        /// Returns the first entry with a matching lStockMainID, or null when none matches. Unlike
        /// the keyed variant and ident group collections, it never creates an entry on a miss.
        /// </summary>
        public StockInfoMain oItem(int lStockMainID)
        {
            foreach (StockInfoMain oStockInfoMain in mcolStockInfoMain)
            {
                if (oStockInfoMain.lStockMainID == lStockMainID)
                    return oStockInfoMain;
            }
            return null;
        }

        /// <summary>
        /// Same scan as oItem, but reports only whether a match exists; an empty list gives false.
        /// </summary>
        public bool bExists(int lStockMainID)
        {
            foreach (StockInfoMain oStockInfoMain in this.mcolStockInfoMain)
            {
                if (oStockInfoMain.lStockMainID == lStockMainID)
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
                return mcolStockInfoMain.Count();
            }
        }

        public IEnumerator GetEnumerator()
        {
            return mcolStockInfoMain.GetEnumerator();
        }

        void Class_Initialize_Renamed()
        {
            mcolStockInfoMain = new wfSysTools.Collection();
        }

        public StockInfoMains()
        {
            Class_Initialize_Renamed();
        }
    }
}
