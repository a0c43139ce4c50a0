/*
 * Presents the attributes of one node as a list. The indexer, name lookup and enumerator all read
 * the same System.Xml attribute collection and wrap each hit in a new XmlNode, giving null instead
 * of throwing when nothing matches. setNamedItem writes through to that collection, so its change
 * shows in the owning element and in later reads here.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Xml;

namespace dorrador.Sys.Xml
{
    public class XmlAttributesList : IEnumerable
    {
        private XmlAttributeCollection moAttrCol;
        private int mlCurrent = 0;

        public XmlAttributesList(XmlAttributeCollection oSysAttrCol)
        {
            this.moAttrCol = oSysAttrCol;
        }

        /// <summary>
        /// IndexerName makes the compiled indexer property be named item. A failed or out-of-range
        /// lookup, such as index 5 on an element with three attributes, is swallowed and gives
        /// null.
        /// </summary>
        [System.Runtime.CompilerServices.IndexerName("item")]
        public XmlNode this[int lIndex]
        {
            get
            {
                System.Xml.XmlNode oRetNode = null;
                try
                {
                    oRetNode = this.moAttrCol.Item(lIndex);
                }
                catch { }

                if (oRetNode == null)
                    return null;
                else
                    return new XmlNode(oRetNode);
            }

        }

        public XmlNode getNamedItem(string sName)
        {
            return this.get_getNamedItem(sName);
        }

        /// <summary>
        /// Looks up by qualified name. A miss or a lookup error gives null, never a wrapper around
        /// null.
        /// </summary>
        public XmlNode get_getNamedItem(string sName)
        {
            System.Xml.XmlNode oRetNode = null;
            try
            {
                oRetNode = this.moAttrCol.GetNamedItem(sName);
            }
            catch { }

            if (oRetNode == null)
                return null;
            else
                return new dorrador.Sys.Xml.XmlNode(oRetNode);
        }

        /// <summary>
        /// Any exception while reading Count is reported as zero attributes.
        /// </summary>
        public Int32 length
        {
            get
            {
                try
                {
                    return this.moAttrCol.Count;
                }
                catch
                {
                    return 0;
                }
            }
        }

        /// <summary>
        /// Adds the attribute, or replaces one with the same name. The caller's wrapper is
        /// returned, not the replaced attribute.
        /// </summary>
        public XmlNode setNamedItem(XmlNode oNode)
        {
            this.moAttrCol.SetNamedItem(oNode.moNode);
            return oNode;
        }

        #region "Enumerator"
        IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return new XmlNodeListEnumerator(this.moAttrCol);
        }

        /// <summary>
        /// Each GetEnumerator call gets its own cursor, which starts before the first item at -1.
        /// </summary>
        private class XmlNodeListEnumerator : System.Collections.IEnumerator
        {
            private XmlAttributeCollection moList;
            private int mlCurrent;

            public XmlNodeListEnumerator(XmlAttributeCollection oSysNodeList)
            {
                this.moList = oSysNodeList;
                this.mlCurrent = -1;
            }

            /// <summary>
            /// Count is read on every step, so adding or removing attributes during a loop changes
            /// how far the loop runs.
            /// </summary>
            public bool MoveNext()
            {
                if (this.moList.Count > this.mlCurrent + 1)
                {
                    this.mlCurrent++;
                    return true;
                }

                return false;
            }

            /// <summary>
            /// Builds a new wrapper on each read. Before the first MoveNext the index is -1 and the
            /// lookup gives null.
            /// </summary>
            public System.Object Current
            {
                get
                {
                    System.Xml.XmlNode oRetNode = null;
                    try
                    {
                        oRetNode = this.moList.Item(this.mlCurrent);
                    }
                    catch { }

                    if (oRetNode == null)
                        return null;
                    else
                        return new XmlNode(oRetNode);
                }
            }

            public void Reset()
            {
                this.mlCurrent = -1;
            }
        }
        #endregion
    }
}
