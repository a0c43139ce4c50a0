/*
 * Holds an ordered set of print position designs in a collection that is created lazily and
 * exposes typed index access, a count, add, remove, clear and enumeration. Add and enumeration
 * create the collection when it is null, while count and remove treat null as empty.
 */
using System;
using System.Collections.Generic;

namespace dorrador.FrontendApp.ASPManufacturing
{
    public class ProductionOrderPrintPositions : System.Collections.IEnumerable
    {
        #region Members
        /// <summary>
        /// Stays null until bAdd or GetEnumerator creates it, and bClear sets it back to null.
        /// </summary>
        dorrador.Sys.Tools.Collection mcolPositions;
        #endregion

        #region Properties
        [System.Runtime.CompilerServices.IndexerName("oItem")]
        public ProductionOrderPrintPosDesign this[int lIndex]
        {
            get { return (ProductionOrderPrintPosDesign)this.mcolPositions[lIndex]; }
        }

        public int lCount()
        {
            if (this.mcolPositions == null) return 0;
            else return this.mcolPositions.Count();
        }
        #endregion

        #region Methods
        public bool bAdd(ProductionOrderPrintPosDesign oProductionOrderPrintPos, int lPos = -1)
        {
            if (this.mcolPositions == null) this.mcolPositions = new dorrador.Sys.Tools.Collection();

            // A negative position, or one past the current count, falls back to the -1 call; for
            // example, lPos 5 with 3 items takes that path.
            if (lPos < 0 || lPos > this.mcolPositions.Count()) this.mcolPositions.Add(oProductionOrderPrintPos, "", -1, -1);
            else this.mcolPositions.Add(oProductionOrderPrintPos, "", lPos, -1);
            return true;
        }

        public bool bRemove(int lIndex)
        {
            if (this.mcolPositions == null) return false;
            // Only indexes above the count are refused, and then nothing changes.
            if (lIndex > this.mcolPositions.Count()) return false;
            this.mcolPositions.Remove(lIndex);

            return true;
        }

        #region Iterator
        public System.Collections.IEnumerator GetEnumerator()
        {
            // Creating the collection here lets a foreach over a fresh or cleared list run without
            // dereferencing null.
            if (this.mcolPositions == null) this.mcolPositions = new dorrador.Sys.Tools.Collection();
            return this.mcolPositions.GetEnumerator();
        }
        #endregion

        public bool bClear()
        {
            // Drops the whole collection instead of emptying it, and the next add or enumeration
            // builds a new one.
            this.mcolPositions = null;
            return true;
        }
        #endregion
    }
}
