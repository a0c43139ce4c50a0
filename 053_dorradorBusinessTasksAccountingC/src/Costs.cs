/*
 * Keeps Cost objects in a keyed Collection, created on first use and keyed by "ID" plus each
 * cost's CostID property. The string indexer returns null for a missing key, and bAdd relies on
 * that to skip costs already held. bClear drops the collection, so later reads recreate it empty.
 */
using System.Collections;
using System.Runtime.CompilerServices;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Accounting.Cost
{
    public class Costs : IEnumerable
    {
        private Collection mcolCosts;

        [IndexerName("oItem")]
        public Cost this[int lIndex]
        {
            get
            {
                if (mcolCosts == null)
                    mcolCosts = new Collection();
                return (Cost)mcolCosts[lIndex];
            }
        }

        [IndexerName("oItem")]
        public Cost this[string sKey]
        {
            get
            {
                if (mcolCosts == null)
                    mcolCosts = new Collection();
                // Checking the key first means a missing key yields null, which bAdd uses as its
                // duplicate test.
                if (mcolCosts.get_bItemExists(sKey))
                    return (Cost)mcolCosts[sKey];

                return null;
            }
        }

        public int lCount()
        {
            if (mcolCosts == null)
                return 0;
            return mcolCosts.Count();
        }

        public bool bAdd(Cost oCost, int lPos = -1)
        {
            if (mcolCosts == null)
                mcolCosts = new Collection();
            // A CostID of "42" gives key "ID42"; a second cost with that key is not added, yet
            // bAdd still returns true.
            string sKey = "ID" + oCost.oMember.get_sProp("CostID", "");
            if (this[sKey] == null)
            {
                // The default lPos of -1, or any position past Count, appends the cost at the end.
                if (lPos < 0 || lPos > mcolCosts.Count())
                    mcolCosts.Add(oCost, sKey);
                else
                    mcolCosts.Add(oCost, sKey, lPos);
            }
            return true;
        }

        public bool bRemove(int lIndex)
        {
            if (mcolCosts == null)
                return false;
            if (lIndex > mcolCosts.Count())
                return false;
            mcolCosts.Remove(lIndex);
            return true;
        }

        public IEnumerator GetEnumerator()
        {
            if (mcolCosts == null)
                mcolCosts = new Collection();
            return mcolCosts.GetEnumerator();
        }

        public bool bClear()
        {
            // With the field null, lCount returns 0 without recreating the collection.
            mcolCosts = null;
            return true;
        }
    }
}
