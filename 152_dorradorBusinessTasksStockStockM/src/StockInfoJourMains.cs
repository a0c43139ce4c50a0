/*
 * Unkeyed, append-only list of StockInfoJourMain entries for one StockInfo. bAdd stores each item
 * with an empty key and always returns true, so entries can only be reached by enumeration, and
 * lCount gives their number.
 */
using System;
using System.Collections;
using wfSysTools = dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Stock.StockMovement
{
    public class StockInfoJourMains : IEnumerable
    {
        private wfSysTools.Collection mcolStockInfoJourMain;
        public bool bAdd(StockInfoJourMain oStockInfoJourMain)
        {
            mcolStockInfoJourMain.Add(oStockInfoJourMain, "");
            return true;
        }

        public IEnumerator GetEnumerator()
        {
            return mcolStockInfoJourMain.GetEnumerator();
        }

        public int lCount
        {
            get
            {
                return mcolStockInfoJourMain.Count();
            }
        }

        void Class_Initialize_Renamed()
        {
            mcolStockInfoJourMain = new wfSysTools.Collection();
        }

        public StockInfoJourMains()
        {
            Class_Initialize_Renamed();
        }
    }
}
