/*
 * Keyed collection of StockInfoIdentGroup objects stored under the key "ID" followed by the ident
 * group number, so lookups and removals need only that number.
 */
using System;
using System.Collections;
using wfSysTools = dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Stock.StockMovement
{
    public class StockInfoIdentGroups : IEnumerable
    {
        private wfSysTools.Collection mcolStockInfoIdentGroup;
        /// <summary>
        /// Always returns true; any exception from the underlying add is caught and ignored.
        /// </summary>
        public bool bAdd(StockInfoIdentGroup oStockInfoIdentGroup)
        {
            try
            {
                mcolStockInfoIdentGroup.Add(oStockInfoIdentGroup, "ID" + oStockInfoIdentGroup.lIdentGroup.ToString());
            }
            catch { }
            return true;
        }

        /// <summary>
        /// Removes by the same "ID"-plus-number key; exceptions are ignored and true is always
        /// returned.
        /// </summary>
        public bool bRemove(int lIdentGroup)
        {
            try
            {
                mcolStockInfoIdentGroup.Remove("ID" + lIdentGroup.ToString());
            }
            catch { }
            return true;
        }

        /// <summary>
        /// Never returns null. On a miss it returns a fresh StockInfoIdentGroup with lIdentGroup 0
        /// that is not put into the collection; StockInfoVariant.bSetIdentGroups relies on that 0
        /// to detect a new entry and adds it itself. Example: oItem(42) on an empty collection
        /// returns an object with lIdentGroup 0.
        /// </summary>
        public StockInfoIdentGroup oItem(int lIdentGroup)
        {
            StockInfoIdentGroup oStockInfoIdentGroup = null;
            try
            {
                oStockInfoIdentGroup = (StockInfoIdentGroup)mcolStockInfoIdentGroup["ID" + lIdentGroup];
            }
            catch { }
            if (oStockInfoIdentGroup == null)
                oStockInfoIdentGroup = new StockInfoIdentGroup();
            return oStockInfoIdentGroup;
        }

        public int lCount
        {
            get
            {
                return mcolStockInfoIdentGroup.Count();
            }
        }

        public IEnumerator GetEnumerator()
        {
            return mcolStockInfoIdentGroup.GetEnumerator();
        }

        void Class_Initialize_Renamed()
        {
            mcolStockInfoIdentGroup = new wfSysTools.Collection();
        }

        public StockInfoIdentGroups()
        {
            Class_Initialize_Renamed();
        }
    }
}
