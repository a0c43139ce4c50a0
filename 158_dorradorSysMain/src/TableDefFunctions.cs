using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.Sys.Main
{
    /// <summary>
    /// The INSERT column and value lists, or the SET list of an UPDATE, built from the values a
    /// dialog or an import sends and a table definition file (ie50/.../table*.xml: one element per
    /// column with DBTYPE, REQUIRED, MESSAGE, UNIQUE), as DataTools of Sys.Data builds them. The
    /// flag of the callers says that the values come from dialog controls (txtColumn); lOptions is
    /// the dialog row (-1: none). A failure leaves "Missing;Column", "NoInt;Column" ... in sErr.
    /// </summary>
    public class TableDefFunctions
    {
        public static bool gbBuildInsertExpression(ClientInfo oClientInfo, string sXmlValues, string sTableDefFile, ref string sFields, ref string sValues,
            ref string sErr, bool bDialogCtl = false, int lOptions = -1)
        {
            return DataTools.gbBuildInsertExpression(sXmlValues, sTableDefFile, ref sFields, ref sValues, ref sErr, bDialogCtl, lOptions) && sErr == "";
        }

        public static bool gbBuildUpdateExpression(ClientInfo oClientInfo, string sXmlOrigValues, string sXmlNewValues, string sTableDefFile, ref string sUpdate,
            ref string sErr, bool bDialogCtl = false, int lOptions = -1)
        {
            return DataTools.gbBuildUpdateExpression(sXmlOrigValues, sXmlNewValues, sTableDefFile, ref sUpdate, ref sErr, bDialogCtl, lOptions) && sErr == "";
        }
    }

    /// <summary>A table definition file (see TableDefFunctions) and its columns.</summary>
    public class TableDef
    {
        private XmlDocument moXml;
        public List<TableDefField> Fields = new List<TableDefField>();

        public bool bInit(ClientInfo oClientInfo, string sTableDefFile)
        {
            moXml = new XmlDocument();
            if (!moXml.load(sTableDefFile)) return false;
            foreach (XmlNode oNode in moXml.documentElement.childNodes())
                Fields.Add(new TableDefField { sName = oNode.nodeName, lUnique = DataTypeFunctions.glCInt(oNode.gsGetXMLSubNodeText("UNIQUE", "0")) });
            return true;
        }

        public XmlDocument goGetTableDefXml()
        {
            return moXml;
        }
    }

    public class TableDefField
    {
        public string sName;
        /// <summary>UNIQUE: 1 unique, 2 unique where filled.</summary>
        public int lUnique;
    }
}
