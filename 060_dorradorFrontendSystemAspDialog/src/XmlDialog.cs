/*
 * Builds a dialog from an XML template and draws it as an HTML table. bInit must run first: it
 * keeps the client context, loads the template and sets up the dialog layout from the root
 * element. It then turns each ROW element into an XmlDialogRow and each FIELD element into an
 * XmlDialogField, copying the field's attributes and then its child elements into the field's
 * property bag. sHTML then parses sValues and looks up each field's value by its Name, using the
 * field's Default when there is none, and writes a label cell and a value cell per field.
 */
using System.Collections.Generic;
using System.Text;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.FrontendSystem.AspDialog
{
    /// <summary>
    /// A dialog template (ROW nodes holding FIELD nodes, each field's child nodes and attributes
    /// in oMember) filled with the values of sValues (&lt;VALUES&gt;&lt;Name&gt;value...) and drawn as
    /// an HTML table: label and value per field, or an input per field unless bPrintMode.
    /// </summary>
    public class XmlDialog
    {
        /// <summary>
        /// Filled by bInit in document order of the ROW elements; sHTML writes one table row per
        /// entry.
        /// </summary>
        public List<XmlDialogRow> Rows = new List<XmlDialogRow>();
        public LayoutClass oLayout = new LayoutClass();
        /// <summary>
        /// XML whose elements are named after field Names; an empty string means no values, so
        /// every field shows its Default.
        /// </summary>
        public string sValues = "";
        /// <summary>
        /// When true, values are written as plain cell text instead of input elements.
        /// </summary>
        public bool bPrintMode;
        /// <summary>
        /// Set by bInit and used by sHTML for each field's layout call, so it is null until bInit
        /// has run.
        /// </summary>
        private ClientInfo moClientInfo;

        public bool bInit(ClientInfo oClientInfo, string sTemplate)
        {
            moClientInfo = oClientInfo;
            // Clearing first lets one instance be set up again with another template without
            // keeping the old rows.
            Rows.Clear();
            XmlDocument oXml = DialogTools.moGetDialogTemplate(oClientInfo, sTemplate);
            // A missing template returns false with Rows empty; oLayout is not set up again in
            // that case.
            if (oXml == null)
                return false;
            oLayout.gbInitDialogLayout(oClientInfo, oXml.documentElement);
            // The // axis finds ROW elements at any depth, so nested rows end up in one flat list
            // in document order.
            XmlNodeList oRows = oXml.selectNodes("//ROW");
            for (int i = 0; i < oRows.length; i++)
            {
                XmlDialogRow oRow = new XmlDialogRow();
                XmlNodeList oFields = oRows[i].selectNodes("FIELD");
                for (int j = 0; j < oFields.length; j++)
                {
                    XmlDialogField oField = new XmlDialogField { oNode = oFields[j] };
                    XmlAttributesList oAttributes = oFields[j].attributes();
                    for (int k = 0; k < oAttributes.length; k++)
                        oField.oMember.set_Prop(oAttributes[k].nodeName, oAttributes[k].text);
                    XmlNodeList oProps = oFields[j].childNodes();
                    for (int k = 0; k < oProps.length; k++)
                        oField.oMember.set_Prop(oProps[k].nodeName, oProps[k].text);
                    oRow.Fields.Add(oField);
                }
                Rows.Add(oRow);
            }
            return true;
        }

        public string sHTML()
        {
            XmlDocument oValues = new XmlDocument();
            // An empty sValues becomes an empty VALUES root, so the lookups below find nothing
            // instead of parsing an empty string.
            oValues.loadXML(sValues == "" ? "<VALUES/>" : sValues);
            StringBuilder sb = new StringBuilder("<table class=\"" + oLayout.sDialogTable + "\">");
            foreach (XmlDialogRow oRow in Rows)
            {
                sb.Append("<tr>");
                foreach (XmlDialogField oField in oRow.Fields)
                {
                    // The layout is set up again from this field's node before its class names are
                    // read, so each field's cells use that field's styling.
                    oLayout.gbInitFieldLayout(moClientInfo, oField.oNode);
                    string sName = oField.oMember.get_sProp("Name", "");
                    // A field without a Name skips the lookup; otherwise the first element with
                    // that name anywhere in the values is used, e.g. Name City matches //City.
                    XmlNode oValue = sName == "" ? null : oValues.selectSingleNode("//" + sName);
                    // Encoded once here, so the print cell and the input's value attribute carry
                    // the same escaped text.
                    string sValue = XmlFunctions.gsXMLEncode(oValue == null ? oField.oMember.get_sProp("Default", "") : oValue.text);
                    sb.Append("<td class=\"" + oLayout.sTxtLabelField + "\">" + XmlFunctions.gsXMLEncode(oField.oMember.get_sProp("Desc", "")) + "</td>");
                    // In print mode the value is cell text; otherwise it is an input named after
                    // the field, so a posted form returns it under the Name that sHTML looks up.
                    if (bPrintMode)
                        sb.Append("<td class=\"" + oLayout.sDlgField + "\">" + sValue + "</td>");
                    else
                        sb.Append("<td class=\"" + oLayout.sDlgField + "\"><input class=\"" + oLayout.sEntryField + "\" name=\"" + sName + "\" value=\"" + sValue + "\"></td>");
                }
                sb.Append("</tr>");
            }
            return sb.Append("</table>").ToString();
        }
    }

    public class XmlDialogRow
    {
        public List<XmlDialogField> Fields = new List<XmlDialogField>();
    }

    public class XmlDialogField
    {
        /// <summary>
        /// Holds the FIELD element's attributes and child texts; sHTML reads Name, Default and Desc
        /// from it.
        /// </summary>
        public DynamicObject oMember = new DynamicObject();
        /// <summary>
        /// The template node, kept so that sHTML can pass it to the per-field layout setup.
        /// </summary>
        internal XmlNode oNode;
    }
}
