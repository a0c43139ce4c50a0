/*
 * Keeps a position's ordered children, which can be ComponentPos or Component objects, in a
 * Collection created on first add or enumeration. bClear discards the Collection, so the next use
 * starts empty.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Manufacturing.Components {
    public class ComponentPositions : System.Collections.IEnumerable {
        Collection mcolPositions;
        [System.Runtime.CompilerServices.IndexerName("oItem")]
        public object this[int lIndex] {
            get {
                return mcolPositions[lIndex];
            }
        }

        /// <summary>
        /// Returns 0 when nothing was ever added or after bClear.
        /// </summary>
        public int lCount() {
            if (mcolPositions == null) {
                return 0;
            }
            return mcolPositions.Count();
        }
        
        /// <summary>
        /// A negative position, or one beyond the current count, appends at the end. Otherwise the
        /// entry goes to lPos. No key is used, so duplicates are allowed.
        /// </summary>
        public bool bAdd(ComponentPos oComponentPos, int lPos = -1) {
            if (mcolPositions == null) {
                mcolPositions = new Collection();
            }
            if (lPos < 0 || lPos > mcolPositions.Count()) {
                mcolPositions.Add(oComponentPos, "", -1, -1);
            }
            else {
                mcolPositions.Add(oComponentPos, "", lPos, -1);
            }


            return true;
        }

        public bool bAddComp(Component oComponent, int lPos = -1) {
            if (mcolPositions == null) {
                mcolPositions = new Collection();
            }
            if (lPos < 0 || lPos > mcolPositions.Count()) {
                mcolPositions.Add(oComponent, "", -1, -1);
            }
            else {
                mcolPositions.Add(oComponent, "", lPos, -1);
            }

            return true;
        }

        /// <summary>
        /// Returns false when there is no list or lIndex exceeds the count; otherwise the
        /// Collection removes the entry.
        /// </summary>
        public bool bRemove(int lIndex) {
            if (mcolPositions == null) {
                return false;
            }
            if (lIndex > mcolPositions.Count()) {
                return false;
            }
            mcolPositions.Remove(lIndex);

            return true;

        }
        
        /// <summary>
        /// Creating an empty list here lets foreach run over a position that has no children.
        /// </summary>
        public System.Collections.IEnumerator GetEnumerator() {
            if (mcolPositions == null) {
                mcolPositions = new Collection();
            }
            return mcolPositions.GetEnumerator();
        }
        public bool bClear() {
            mcolPositions = null;
            return true;
        }
    }
}
