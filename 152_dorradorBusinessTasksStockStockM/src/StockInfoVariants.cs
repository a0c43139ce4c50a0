/*
 * Keyed collection of StockInfoVariant objects stored under "ID" plus the variant ID. Lookup gets
 * the stored variant or creates and stores one.
 */
using dorrador.Sys.Data;
using System;
using System.Collections;
using wfSysTools = dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Stock.StockMovement
{
    public class StockInfoVariants : IEnumerable
    {
        private wfSysTools.Collection mcolStockVariants;
        /// <summary>
        /// Returns true whenever the underlying add does not throw; unlike
        /// StockInfoIdentGroups.bAdd, exceptions are not caught here.
        /// </summary>
        public bool bAdd(StockInfoVariant oStockInfoVariant)
        {

            mcolStockVariants.Add(oStockInfoVariant, "ID" + oStockInfoVariant.lVariantID.ToString());
            return true;
        }

        /// <summary>
        /// Returns the stored variant, or creates one with this ID, adds it and returns it, so
        /// repeated calls with the same ID share one object. Null is returned only if bAdd reports
        /// failure.
        /// </summary>
        public StockInfoVariant oItem(int lVariantID)
        {
            StockInfoVariant oStockInfoVariant = null;
            try
            {
                oStockInfoVariant = (StockInfoVariant)mcolStockVariants["ID" + lVariantID];
            }
            catch { }
            if (oStockInfoVariant == null)
            {
                oStockInfoVariant = new StockInfoVariant();
                oStockInfoVariant.lVariantID = lVariantID;
                if (!bAdd(oStockInfoVariant))
                {
                    return null;
                }
            }

            return oStockInfoVariant;
        }

        /// <summary>
        /// Copies the whole movement's new and old quantities onto variant 0. The variant is
        /// created if missing, and any quantities it already held are overwritten.
        /// </summary>
        public bool bInsertDefaultVariant(StockInfo oStockInfo)
        {
            StockInfoVariant oStockInfoVariant = oItem(0);
            oStockInfoVariant.cNewQuantity = oStockInfo.cNewQuantity;
            oStockInfoVariant.cOldQuantity = oStockInfo.cOldQuantity;
            return true;
        }

        public int lCount
        {
            get
            {
                return mcolStockVariants.Count();
            }
        }

        public IEnumerator GetEnumerator()
        {
            return mcolStockVariants.GetEnumerator();
        }

        void Class_Initialize_Renamed()
        {
            mcolStockVariants = new wfSysTools.Collection();
        }

        public StockInfoVariants()
        {
            Class_Initialize_Renamed();
        }
    }
}
