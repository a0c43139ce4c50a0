using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.Sys.Main
{
    /// <summary>
    /// Builds the column and value lists of an INSERT, or the SET list of an UPDATE, from the
    /// values a dialog or an import sends (an XML element per field) and a table definition file
    /// (ie50/.../table*.xml):
    /// &lt;Table&gt;&lt;Field Name="Column" Type="Text|Number|Currency|Date|Boolean" Size="50"
    /// Required="-1" Node="txtColumn"/&gt;...&lt;/Table&gt;; Node defaults to Name. A field whose
    /// element is missing from the values is left out.
    /// </summary>
    public class TableDefFunctions
    {
        /// <summary>
        /// With bCheckRequired a Required field left empty fails with sErr. lOptions is taken in
        /// the callers' form (-1).
        /// </summary>
        public static bool gbBuildInsertExpression(ClientInfo oClientInfo, string sXmlValues, string sTableDefFile, ref string sFields, ref string sValues,
            ref string sErr, bool bCheckRequired = false, int lOptions = -1)
        {
            var oValues = new List<KeyValuePair<string, string>>();
            if (!mbReadValues(oClientInfo, sXmlValues, null, sTableDefFile, bCheckRequired, oValues, ref sErr)) return false;
            sFields = string.Join(",", oValues.Select(o => o.Key));
            sValues = string.Join(",", oValues.Select(o => o.Value));
            return true;
        }

        /// <summary>
        /// "Column=value,..." for the fields whose new value differs from the original one; ""
        /// when nothing changed.
        /// </summary>
        public static bool gbBuildUpdateExpression(ClientInfo oClientInfo, string sXmlOrigValues, string sXmlNewValues, string sTableDefFile, ref string sUpdate,
            ref string sErr, bool bCheckRequired = false, int lOptions = -1)
        {
            var oValues = new List<KeyValuePair<string, string>>();
            if (!mbReadValues(oClientInfo, sXmlNewValues, sXmlOrigValues, sTableDefFile, bCheckRequired, oValues, ref sErr)) return false;
            sUpdate = string.Join(",", oValues.Select(o => o.Key + "=" + o.Value));
            return true;
        }

        private static bool mbReadValues(ClientInfo oClientInfo, string sXmlNew, string sXmlOrig, string sTableDefFile, bool bCheckRequired,
            List<KeyValuePair<string, string>> oValues, ref string sErr)
        {
            XElement oDef, oNew, oOrig = null;
            try
            {
                oDef = XDocument.Load(sTableDefFile).Root;
                oNew = XDocument.Parse(sXmlNew).Root;
                if (sXmlOrig != null) oOrig = XDocument.Parse(sXmlOrig).Root;
            }
            catch (Exception oEx)
            {
                oClientInfo.LogSysEvent(oEx, "TableDefFunctions: ");
                sErr = oEx.Message;
                return false;
            }
            foreach (XElement oField in oDef.Elements("Field"))
            {
                string sName = (string)oField.Attribute("Name");
                string sNode = (string)oField.Attribute("Node") ?? sName;
                XElement oValue = oNew.Element(sNode);
                if (oValue == null) continue;
                if (bCheckRequired && DataTypeFunctions.glCInt((string)oField.Attribute("Required")) != 0 && oValue.Value.Trim() == "")
                {
                    sErr = StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo, "Bitte füllen Sie das Feld '$1' aus."), "$1", sName);
                    return false;
                }
                if (oOrig != null && (string)oOrig.Element(sNode) == oValue.Value) continue;
                oValues.Add(new KeyValuePair<string, string>(sName, msSqlValue((string)oField.Attribute("Type"), DataTypeFunctions.glCInt((string)oField.Attribute("Size")), oValue.Value)));
            }
            return true;
        }

        private static string msSqlValue(string sType, int lSize, string sValue)
        {
            switch (sType)
            {
                case "Number": return DataTypeFunctions.glCInt(sValue).ToString();
                case "Currency": return DataTypeFunctions.gcCCur(sValue).ToString(System.Globalization.CultureInfo.InvariantCulture);
                case "Boolean": return DataTypeFunctions.gbCBool(sValue) ? "-1" : "0";
                case "Date": return sValue.Trim() == "" ? "NULL" : DataTools.gsDate2Sql(DataTypeFunctions.gdtCDate(sValue));
                default: return lSize > 0 ? DataTools.gsStr2Sql(sValue, lSize) : DataTools.gsStr2Sql(sValue);
            }
        }
    }
}
