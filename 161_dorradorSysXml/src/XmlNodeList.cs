using System.Collections;
using System.Xml;

namespace dorrador.Sys.Xml
{
    /// -----------------------------------------------------------------------------
    /// Project	 : Xml
    /// Class	 : XmlNodeList
    /// 
    /// -----------------------------------------------------------------------------
    /// <summary>
    /// XmlNodeList is a node list wrapper that returns Node objects
    /// instead of System.XML.XMLNode objects.
    /// </summary>
    /// -----------------------------------------------------------------------------
    public class XmlNodeList : IEnumerable
    {

        /// <summary>
        /// Cursor for nextNode only; the indexer and GetEnumerator never read or move it, so a walk
        /// with nextNode is unaffected by arbitrary item lookups or foreach loops.
        /// </summary>
        private System.Xml.XmlNodeList moNodeList;
        private int mlCurrent = 0;
        //'Cannot be shared, since it should be able to support walking of the collection using nextNode at the same time an arbitrary
        // item is called by the Item property.

        /// -----------------------------------------------------------------------------
        /// <summary>
        /// The constructor is called by an underlying Node object.
        /// </summary>
        /// <param name="oSysNodeList">An underlying (System.XML.XmlNode) NodeList object</param>
        /// -----------------------------------------------------------------------------
        public XmlNodeList(System.Xml.XmlNodeList oSysNodeList)
        {
            // The list is held by reference, not copied, so its Count and items are read live on
            // every access.
            this.moNodeList = oSysNodeList;
        }

        /// -----------------------------------------------------------------------------
        /// <summary>
        /// The item property returns the Node at the given index, or null if there is none.
        /// </summary>
        /// -----------------------------------------------------------------------------
        [System.Runtime.CompilerServices.IndexerName("item")]
        public dorrador.Sys.Xml.XmlNode this[int lIndex]
        {
            get
            {
                System.Xml.XmlNode oSysNode = null;

                // Any exception from the underlying list is swallowed, so an out-of-range or
                // negative index yields null rather than throwing.
                try
                {
                    oSysNode = moNodeList.Item(lIndex);
                }
                catch
                {
                }

                if (oSysNode == null)
                    return null;
                else
                {
                    // A new wrapper is built on each access, so two reads of the same index return
                    // different XmlNode objects.
                    return new dorrador.Sys.Xml.XmlNode(oSysNode);
                }
            }
        }

        /// -----------------------------------------------------------------------------
        /// <summary>
        /// The length property is used to iterate through a NodeList object.
        /// </summary>
        /// -----------------------------------------------------------------------------
        public int length
        {
            get
            {
                return moNodeList.Count;
            }
        }

        /// -----------------------------------------------------------------------------
        /// <summary>
        /// The nextNode property is used to iterate through a NodeList object returning
        /// the next Node item in the list.
        /// </summary>
        /// -----------------------------------------------------------------------------
        public dorrador.Sys.Xml.XmlNode nextNode
        {
            get
            {
                System.Xml.XmlNode oSysNode = null;

                // If Item throws, mlCurrent is not advanced, so the cursor stays put and later
                // calls retry the same index.
                try
                {
                    oSysNode = moNodeList.Item(mlCurrent);
                    // The cursor advances even when Item returns null past the end, so after
                    // exhausting a list of 3 it keeps growing (4, 5, ...) and there is no way to
                    // rewind.
                    mlCurrent = mlCurrent + 1;
                }
                catch
                {
                }

                if (oSysNode == null)
                    return null;
                else
                {
                    return new dorrador.Sys.Xml.XmlNode(oSysNode);
                }
            }
        }

        /// -----------------------------------------------------------------------------
        /// <summary>
        /// Satisfy Implementation For IEnumerable
        /// </summary>
        /// -----------------------------------------------------------------------------
        IEnumerator IEnumerable.GetEnumerator()
        {
            // Each foreach gets its own enumerator with an independent position, so nested or
            // repeated loops do not share state with nextNode.
            return new XmlNodeListEnumerator(moNodeList);
        }

        #region " private class XmlNodeListEnumerator : IEnumerator "

        private class XmlNodeListEnumerator : IEnumerator
        {

            private System.Xml.XmlNodeList moList;
            private int mlCurrent;

            public XmlNodeListEnumerator(System.Xml.XmlNodeList oSysNodeList)
            {
                this.moList = oSysNodeList;
                // Starts before the first item, as IEnumerator requires; MoveNext must run before
                // Current is valid.
                mlCurrent = -1;
            }

            public bool MoveNext()
            {
                // With Count 3 and mlCurrent 2, 3 > 3 is false, so the last valid position is
                // Count - 1.
                if (moList.Count > mlCurrent + 1)
                {
                    mlCurrent = mlCurrent + 1;
                    return true;
                }
                else
                    return false;
            }

            public object Current
            {
                get
                {
                    System.Xml.XmlNode oSysNode = null;

                    try
                    {
                        // Before MoveNext or after the end, mlCurrent is out of range and Current
                        // returns null instead of throwing.
                        oSysNode = moList.Item(mlCurrent);
                    }
                    catch
                    {
                    }

                    if (oSysNode == null)
                        return null;
                    else
                    {
                        return new dorrador.Sys.Xml.XmlNode(oSysNode);
                    }
                }
            }

            public void Reset()
            {
                mlCurrent = -1;
            }
        }

        #endregion

    }
}
