using System.Collections.Generic;
using System.Xml;
using dorrador.Sys.Data;

namespace dorrador.Sys.Filter
{
    /// <summary>
    /// A filter over several entities, as the filter dialogs store it:
    /// &lt;CombinedFilter&gt;&lt;Addresses&gt;&lt;Selection&gt;1,2&lt;/Selection&gt;&lt;/Addresses&gt;...&lt;/CombinedFilter&gt;.
    /// Each child of the root is one item named by its element; an item selects either keys
    /// (Selection, a comma list) or rows by a clause (Query), and may carry its filter definition
    /// (FilterDef) and an attribute clause with its table (AttributesQuery, AttributesTable).
    /// </summary>
    public class CombinedFilter
    {
        private readonly List<CombinedFilterItem> mItems = new List<CombinedFilterItem>();

        public bool bInit(ClientInfo oClientInfo, string sFilter)
        {
            mItems.Clear();
            if (string.IsNullOrEmpty(sFilter)) return true;
            XmlDocument oXml = new XmlDocument();
            try { oXml.LoadXml(sFilter); }
            catch (XmlException) { return false; }
            foreach (XmlNode oNode in oXml.DocumentElement.ChildNodes)
                if (oNode is XmlElement) mItems.Add(new CombinedFilterItem((XmlElement)oNode));
            return true;
        }

        public int lItemCount { get { return mItems.Count; } }

        /// <summary>The item at the zero-based index.</summary>
        public CombinedFilterItem oItem(int lIndex) { return mItems[lIndex]; }
    }

    public class CombinedFilterItem
    {
        public string sItem, sItemKeys, sQuery, sFilterDef, sAttributesQuery, sAttributesTable;

        internal CombinedFilterItem(XmlElement oNode)
        {
            sItem = oNode.Name;
            sItemKeys = mText(oNode, "Selection");
            sQuery = mText(oNode, "Query");
            sFilterDef = oNode["FilterDef"] == null ? "" : oNode["FilterDef"].InnerXml;
            sAttributesQuery = mText(oNode, "AttributesQuery");
            sAttributesTable = mText(oNode, "AttributesTable");
        }

        private static string mText(XmlElement oNode, string sName)
        {
            return oNode[sName] == null ? "" : oNode[sName].InnerText;
        }

        /// <summary>The item selects keys (sItemKeys) rather than rows by a clause.</summary>
        public bool bKeySelect { get { return sItemKeys.Length > 0; } }

        public string sFilterQuery { get { return sQuery; } }
    }
}
