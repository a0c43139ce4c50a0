/*
 * Builds the HTML and JavaScript for the field-assignment step of an import dialog.
 * gsShowAssignment splits the caller's parameter string, loads the import data source description
 * from a client value and the assignment definition from an XML file on the server, and then
 * concatenates table sections whose kind depends on which wf* elements the definition contains.
 * Each section offers, per target field or entry, a combo of the import file's columns and a cell
 * for sample content; the combo lists are built lazily from the data source XML and cached in the
 * three instance fields. For constant lists, the values of one import column are read from the
 * converted XML file, and earlier assignments are read from and written back to a client value. A
 * CheckPage2 JavaScript validation function, derived from the same definition, is placed in front
 * of the markup.
 */
using System;
using System.Collections.Generic;
using System.Text;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.FrontendSystem.AspTools;

namespace dorrador.FrontendApp.ASPImport
{
    /// <summary>
    /// Instance state is limited to the cached combo lists, so one instance keeps the column list
    /// of the first data source document it was used with.
    /// </summary>
    public class Assignment
    {
        /// <summary>
        /// Option values of the column combo: the numbers taken from the FieldName&lt;n&gt; element
        /// names, joined with msSeperator; empty until mbSetComboSource runs.
        /// </summary>
        private string msComboValuesInt;
        /// <summary>
        /// Option texts that match msComboValuesInt position by position, taken from the texts of
        /// the FieldName&lt;n&gt; elements.
        /// </summary>
        private string msComboDescInt;
        /// <summary>
        /// Option texts for the hidden HiddenValues combo, taken from the XML-encoded FieldContent
        /// elements and padded so their count matches the FieldName entries.
        /// </summary>
        private string msComboDescHiddenInt;
        /// <summary>
        /// XPath of the dialog parameter node inside a stored assignment document, the same
        /// structure msShowAssignList writes.
        /// </summary>
        private const string wfDlgConfig = "//Call/Params/DlgParams";

        /// <summary>
        /// sParam is split on ';' into the virtual path of the assignment definition, an optional
        /// import column number and an optional menu key; for example "Assign.xml;3;Sub" yields
        /// nField 3 and sCurrentMenu "Sub", while "Assign.xml" alone yields nField 0 and no menu
        /// key. Returns the validation script, a space and then the concatenated HTML sections.
        /// </summary>
        public string gsShowAssignment(dorrador.Sys.Data.ClientInfo oClientInfo, string sParam, string sMenuID, System.Web.HttpServerUtility oServer)
        {
            //sParam - aus dem Skript auf der Filemaske wurde der Name der DataSource eingetragen

            int nField;
            string sCurrentMenu = null;
            string[] sParams = StringFunctions.Split(sParam, ";");

            // The data source description is stored as a client value under the menu ID plus
            // "ShowDataSource"; it supplies the FieldName and FieldContent entries for every
            // column combo rendered below.
            XmlDocument oXML = moLoadConfig(oClientInfo, sMenuID + "ShowDataSource" );
            //Hole die Struktur (Konfiguration) der Zuordnung
            string sFileName = oServer.MapPath(sParams[0]);

            // UBound gives the highest index, so > 0 means at least two parts and > 1 means at
            // least three.
            if (BasicFunctions.UBound(sParams) > 0)
            {
                // The second part selects the import column whose values feed the constant list in
                // msShowAssignList.
                nField = DataTypeFunctions.glCInt(sParams[1]);
                if (BasicFunctions.UBound(sParams) > 1)
                {
                    // Only a third part turns on the loading and saving of earlier constant
                    // assignments in msShowAssignList.
                    sCurrentMenu = sParams[2];
                }
            }
            else
            {
                // Without a second part, column 0 is used.
                nField = 0;
            }

            XmlDocument oXMLAssignConfig = moLoadAssignConfig(sFileName);
            StringBuilder sXML = new StringBuilder();

            //Prüfungen anzeigen
            if (oXMLAssignConfig.selectNodes("*/wfAssignCheck").length > 0)
            {
                // Check rows come first so their Yes/No combos appear above the assignment table;
                // msShowCondition emits matching early-return tests for them.
                sXML.Append(msShowCheck(ref oClientInfo, ref oXML, ref oXMLAssignConfig));
            }

            //Einzelne Feld zuordnen
            if (oXMLAssignConfig.selectNodes("*/wfField").length > 0)
            {
                // Single-field assignment and the list-style sections are exclusive: a definition
                // with any wfField element never renders its list sections.
                sXML.Append(msShowAssignment(ref oClientInfo, ref oXML, ref oXMLAssignConfig));
            }
            //Zuordnung von Listenfeldern
            else
            {
                //Feldzuordnung für Konstanten
                if (oXMLAssignConfig.selectNodes("*/wfListConst").length > 0)
                {
                    // Only this call passes sCurrentMenu; msShowAssignList itself decides from the
                    // definition which list section to render, preferring wfList over wfListConst
                    // over wfListCheck.
                    sXML.Append(msShowAssignList(ref oClientInfo, ref oXML, ref oXMLAssignConfig, ref sMenuID, ref nField,sCurrentMenu));
                }

                //Feldzuordnung
                if (oXMLAssignConfig.selectNodes("*/wfList").length > 0)
                {
                    // Uses the overload without a menu key, so no stored assignments are read or
                    // written by this call.
                    sXML.Append(msShowAssignList(ref oClientInfo, ref oXML, ref oXMLAssignConfig, ref sMenuID, ref nField));
                }

                //Attributezuordnung
                if (oXMLAssignConfig.selectNodes("*/wfListAttributes").length > 0)
                {
                    // Attribute rows come from the database through the TargetEntity and
                    // TargetSubType given in the definition.
                    sXML.Append(msShowAssignAtttributes(oClientInfo, oXML, oXMLAssignConfig, sMenuID, nField));
                }

                //Einträge
                if (oXMLAssignConfig.selectNodes("*/wfListEntries").length > 0)
                {
                    // Entry rows come from the table, key and description columns given in
                    // wfListEntries.
                    sXML.Append(msShowAssignEntries(oClientInfo, oXML, oXMLAssignConfig, sMenuID, nField));
                }
                //Fixe Checkboxen
                if (oXMLAssignConfig.selectNodes("*/wfListCheck").length > 0)
                {
                    // Same method as the constant and list calls; when neither wfList nor
                    // wfListConst is present it renders the wfListCheck radio buttons.
                    sXML.Append(msShowAssignList(ref oClientInfo, ref oXML, ref oXMLAssignConfig, ref sMenuID, ref nField));
                }
            }

            // The script is built after the sections but placed in front of them in the result.
            string sSkript = msShowCondition(ref oClientInfo, ref oXML, ref oXMLAssignConfig);
            return sSkript + " " + sXML.ToString();


        }

        /// <summary>
        /// Reads the XML text stored as a client value under the given key and parses it; callers
        /// use the keys with the suffixes ShowDataSource and GetDataSource.
        /// </summary>
        private XmlDocument moLoadConfig(ClientInfo oClientInfo, string sMenuID)
        {
            //Hole die Struktur (Konfiguration) der Import Datasource
            string sXML = ClientValues.gsGetClientValue(oClientInfo, sMenuID, "");
            XmlDocument oXML = new XmlDocument();
            oXML.loadXML(sXML);
            return oXML;
        }

        private XmlDocument moLoadAssignConfig(string sFileName)
        {
            //Hole die Struktur (Konfiguration) der Zuordnung
            XmlDocument oXML = new XmlDocument();
            // Loads the assignment definition from the physical path that gsShowAssignment
            // obtained through MapPath.
            oXML.load((sFileName));
            return oXML;
        }

        /// <summary>
        /// Builds the CheckPage2 JavaScript function: each check combo can end validation early
        /// with true, and each wfField with wfCondition children adds a test that shows an alert
        /// and returns false. Control names are rebuilt with the same patterns msShowCheck and
        /// msShowAssignment use, so a change of naming on one side must be made on the other as
        /// well.
        /// </summary>
        private string msShowCondition(ref ClientInfo oClientInfo, ref XmlDocument oXML, ref XmlDocument oXMLAssignConfig)
        {
            XmlNode oTypeNode;
            StringBuilder sbScript = new StringBuilder();
            string sCtlName = "";
            string sCtlName2 = "";
            string sDesc = "";
            // The message is translated once through the dictionary; $1$ is later replaced by the
            // translated description of each field.
            string[] sMessage = new[] {
                    "Das Feld $1$ ist ein Pflichtfeld."
                };

            Dictionary.gbTranslateArray(oClientInfo, ref sMessage);
            //Prüfe Checkboxen
            if (oXMLAssignConfig.selectNodes("*/wfAssignCheck").length > 0)
            {
                // These tests are emitted before the field tests, so a check combo set to the
                // value 0 (No) returns true and skips every field condition after it.
                foreach (XmlNode oXMLNode in oXMLAssignConfig.selectNodes("*/wfAssignCheck"))
                {
                    // Without wfCheckData the combo name falls back to cbo_CheckDataCombo, the
                    // same rule msShowCheck uses when writing the combo.
                    if (oXMLNode.selectSingleNode("wfCheckData") == null)
                    { sCtlName = "cbo_CheckDataCombo"; }
                    else
                    { sCtlName = "cbo_" + oXMLNode.selectSingleNode("wfCheckData").text + "Combo"; }

                    sbScript.Append("oCtl = document.all.item(\"" + sCtlName + "\"); ");
                    sbScript.Append("if (oCtl.value=='0') {return true;} ");
                }
            }
            //Prüfe Zuordnung
            foreach (XmlNode oXMLNode in oXMLAssignConfig.selectNodes("*/wfField[wfCondition]"))
            {
                // Same name as the source-column combo in msShowAssignment; for example table
                // tdAddr and field City give cbo_tdAddr.City.
                sCtlName = "cbo_" + oXMLNode.selectSingleNode("wfDB/wfDBTable").text + "." + oXMLNode.selectSingleNode("wfDB/wfDBField").text;
                sDesc = Dictionary.gsTranslate(oClientInfo, oXMLNode.selectSingleNode("wfFieldDescription").text);
                // wfType decides which constant control accompanies the column combo: Combo gives
                // cbo_tdAddr.CityCombo and Text gives txtcbo_tdAddr.CityText, the names
                // msShowAssignment writes for those types.
                oTypeNode = oXMLNode.selectSingleNode("wfType");
                if (oTypeNode != null)
                {
                    switch (oTypeNode.text)
                    {
                        case "Combo":
                            sCtlName2 = sCtlName + "Combo";
                            break;
                        case "Text":
                            sCtlName2 = "txt" + sCtlName + "Text";
                            break;
                        default:
                            sCtlName2 = "";
                            break;
                    }
                }
                // A field may carry several wfCondition elements; each one appends its own test in
                // document order.
                foreach (XmlNode oConditionNode in oXMLNode.selectNodes("wfCondition"))
                {
                    switch (oConditionNode.text)
                    {
                        case "Number":
                            // The C# escapes produce the JavaScript source "[^\\d,]", i.e. the
                            // pattern [^\d,], which matches any character other than a digit or a
                            // comma.
                            sbScript.Append(" sEncode = \"[^\\\\d,]\"; ");
                            sbScript.Append(" re = new RegExp(sEncode,\"ig\"); ");
                            sbScript.Append("oCtl = document.all.item(\"" + sCtlName + "\");");
                            sbScript.Append("sValue = oCtl.value;");
                            if (sCtlName2.bIsNotNullOrEmpty())
                            {
                                sbScript.Append("oCtl2 = document.all.item(\"" + sCtlName2 + "\");");
                                sbScript.Append("sValue2 = oCtl2.value;");
                            }
                            // The constant is only tested when no import column is chosen, because
                            // a chosen column supplies the value instead.
                            sbScript.Append("if (sValue==''");
                            if (sCtlName2.bIsNotNullOrEmpty()) { sbScript.Append(" && sValue2!=''"); }
                            sbScript.Append(") {");
                            sbScript.Append(" r = sValue2.match(re); if (r!=null) {alert('Das Feld " + sDesc + " muß numerisch sein.');return false;}");
                            sbScript.Append(" r = sValue2.match(re); if (r!=null) {alert('" + StringFunctions.Replace(sMessage[0], "$1$", sDesc, true) + "');return false;}");
                            sbScript.Append("}");
                            break;
                        case "Null":
                            // Null requires a value from either side: the alert fires only when
                            // the column combo is empty and, where a constant control exists, the
                            // constant is empty as well.
                            sbScript.Append("oCtl = document.all.item(\"" + sCtlName + "\");");
                            sbScript.Append("sValue = oCtl.value;");
                            if (sCtlName2.bIsNotNullOrEmpty())
                            {
                                sbScript.Append("oCtl2 = document.all.item(\"" + sCtlName2 + "\");");
                                sbScript.Append("sValue2 = oCtl2.value;");
                            }
                            sbScript.Append("if (sValue==''");
                            if (sCtlName2.bIsNotNullOrEmpty()) { sbScript.Append(" && sValue2==''"); }

                            sbScript.Append(") {alert('" + StringFunctions.Replace(sMessage[0], "$1$", sDesc, true) + "');return false;}");
                            break;
                    }
                }
            }

            //Skript zur Prüfung der Seite aufbauen
            string sDecl = "var oCtl,oCtl2,sValue,sValue2,r,re,sEncode; ";
            //Der rückgabewert von true/false ist wichtig, da sonst
            //das onclick Event im HTML Code der Seite den Skript gleich wieder abbricht.
            string sScript = "<SCRIPT LANGUAGE=\"JavaScript\">";
            // The page refers to this script by the function name CheckPage2; the declarations are
            // emitted once at its top so all appended tests share the same variables.
            sScript += " function CheckPage2(){";
            sScript += sDecl;
            sScript += sbScript.ToString();
            // Reaching the end means no test failed, so the function returns true.
            sScript += " return true;}";
            sScript += " </SCRIPT>";
            return sScript;
        }

        /// <summary>
        /// Renders one row per wfAssignCheck with its description and a translated No/Yes combo
        /// holding the values 0 and -1, preselected to 0.
        /// </summary>
        private string msShowCheck(ref ClientInfo oClientInfo, ref XmlDocument oXML, ref XmlDocument oXMLAssignConfig)
        {
            StringBuilder sbSource = new StringBuilder("<TABLE width=\"100%\" border=\"1\">");
            string sDesc;
            string sCheckDesc;
            string sValues;
            string sCtlName;
            string sValue;
            sValues = "0;-1";
            // Texts and values line up by position: "0" is shown as No and "-1" as Yes.
            sDesc = Dictionary.gsTranslate(oClientInfo, "nein") + ";" + Dictionary.gsTranslate(oClientInfo, "ja");
            sValue = "0";
            foreach (XmlNode oXMLNode in oXMLAssignConfig.selectNodes("*/wfAssignCheck"))
            {
                if (oXMLNode.selectSingleNode("wfCheckDesc") == null)
                { sCheckDesc = Dictionary.gsTranslate(oClientInfo, "CheckDescription fehlt!"); }
                else
                { sCheckDesc = oXMLNode.selectSingleNode("wfCheckDesc").text; }

                if (oXMLNode.selectSingleNode("wfCheckData") == null)
                { sCtlName = "cbo_CheckDataCombo"; }
                else
                { sCtlName = "cbo_" + oXMLNode.selectSingleNode("wfCheckData").text + "Combo"; }

                sbSource.Append("<TR>");
                sbSource.Append("<TD width='72%'>");
                sbSource.Append(sCheckDesc);
                sbSource.Append("</TD>");
                sbSource.Append("<TD width='28%'>");
                sbSource.Append(AspCombo.gsWriteListCombo(oClientInfo, sCtlName, sValues, sDesc, "style=\"width:100%;\"", sValue, ";"));
                sbSource.Append("</TD>");
                sbSource.Append("</TR>");
            }
            sbSource.Append("</TABLE><br>");

            return sbSource.ToString();
        }

        /// <summary>
        /// Renders the single-field table: per wfField a translated description, a column combo
        /// named cbo_&lt;wfDBTable&gt;.&lt;wfDBField&gt;, an example cell whose name is TDContent
        /// plus that combo name, and a constant control chosen by wfType. The hidden HiddenValues
        /// combo is appended once after the table.
        /// </summary>
        private string msShowAssignment(ref ClientInfo oClientInfo, ref XmlDocument oXML, ref XmlDocument oXMLAssignConfig)
        {
            StringBuilder sbSource = new StringBuilder();
            string sFieldValue;

            //Alle abzubildenden Felder
            sbSource.Append("<TABLE width=\"100%\" border=\"1\">");
            // The header's first cell stays empty above the field descriptions.
            sbSource.Append("<TR>");
            sbSource.Append("<TD width=\"25%\">");
            sbSource.Append("</TD>");
            sbSource.Append("<TD width=\"5%\">");
            sbSource.Append("<B>");
            sbSource.Append(Dictionary.gsTranslate(oClientInfo, "Feld Importdatei"));
            sbSource.Append("</B>");
            sbSource.Append("</TD>");
            sbSource.Append("<TD width=\"30%\">");
            sbSource.Append("<B>");
            sbSource.Append(Dictionary.gsTranslate(oClientInfo, "Beispiel"));
            sbSource.Append("</B>");
            sbSource.Append("</TD>");
            sbSource.Append("<TD width=\"25%\">");
            sbSource.Append("<B>");
            sbSource.Append(Dictionary.gsTranslate(oClientInfo, "Konstante"));
            sbSource.Append("</B>");
            sbSource.Append("</TD>");
            sbSource.Append("</TR>");

            foreach (XmlNode oNode in oXMLAssignConfig.selectNodes("*/wfField"))
            {
                // These values are declared inside the loop, so each field starts with empty
                // attributes and nothing carries over from the previous field.
                string sDefault = "";
                string sItemsAttr = "";
                string sItems = "";
                string sItemsDesc = "";
                string sEntityName = "";

                sbSource.Append("<TR>");
                sbSource.Append("<TD width=\"25%\">");
                sbSource.Append(Dictionary.gsTranslate(oClientInfo, oNode.selectSingleNode("wfFieldDescription").text));
                sbSource.Append("</TD>");
                string sCtlName = "cbo_" + oNode.selectSingleNode("wfDB/wfDBTable").text + "." + oNode.selectSingleNode("wfDB/wfDBField").text;
                sbSource.Append("<TD width=\"5%\">");
                // The change handler of this combo writes into the TDContent cell created next, so
                // both must be built from the same sCtlName.
                sbSource.Append(msShowFieldCombo(oClientInfo, sCtlName, oXML, true));
                sbSource.Append("</TD>");
                sbSource.Append("<TD width=\"30%\" name=\"TDContent" + sCtlName + "\" ID=\"TDContent" + sCtlName + "\">");
                sbSource.Append("&nbsp;");
                sbSource.Append("</TD>");
                XmlNode xmlChild = oNode.selectSingleNode("wfType");
                if (xmlChild != null)
                {
                    switch (xmlChild.text)
                    {
                        case "Combo":
                            // Attributes are read by name in any order, and attributes with other
                            // names are ignored.
                            int nAttrI = xmlChild.attributes().length - 1;
                            for (int i = 0; i <= nAttrI; i++)
                            {
                                switch (xmlChild.attributes()[i].nodeName)
                                {
                                    case "wfName":
                                        sItemsAttr = xmlChild.attributes()[i].nodeValue;
                                        break;
                                    case "wfDefault":
                                        sDefault = xmlChild.attributes()[i].nodeValue;
                                        break;
                                    case "wfFields":
                                        sItems = xmlChild.attributes()[i].nodeValue;
                                        break;
                                    case "wfDesc":
                                        sItemsDesc = xmlChild.attributes()[i].nodeValue;
                                        break;
                                    case "wfEntity":
                                        sEntityName = xmlChild.attributes()[i].nodeValue;
                                        break;
                                }
                            }
                            //Zuerst prüfen, ob im ersten Durchgang weiterhin leer ist
                            //Ist dies der Fall, wird dieser Wert ins Desc-Feld geschrieben
                            if (sItemsDesc.bIsNullOrEmpty())
                            { sItemsDesc = sItems; }

                            sbSource.Append("<TD width=\"25%\">");
                            // Without wfName the options come from the ';'-separated wfFields and
                            // wfDesc lists, e.g. wfFields "A;B" with no wfDesc shows A and B as
                            // both values and texts; with wfName a data combo of that name is
                            // written instead.
                            if (sItemsAttr.bIsNullOrEmpty())
                            {
                                // An entity button is added to the same cell, so the combo is
                                // narrowed to 90%.
                                if (sEntityName.bIsNullOrEmpty())
                                { sbSource.Append(AspCombo.gsWriteListCombo(oClientInfo, sCtlName + "Combo", sItems, sItemsDesc, "style=\"width:100%;\"", sDefault, ";")); }
                                else
                                { sbSource.Append(AspCombo.gsWriteListCombo(oClientInfo, sCtlName + "Combo", sItems, sItemsDesc, "style=\"width:90%;\"", sDefault, ";")); }
                            }
                            else
                            {
                                //Bei Pflichtfeldern wird keine leere Option angezeigt.
                                bool bRequiredValue = false;
                                // Any other wfRequired value, or no wfRequired element, keeps an
                                // empty option in the data combo.
                                if (oNode.selectSingleNode("wfRequired") != null)
                                { bRequiredValue = (oNode.selectSingleNode("wfRequired").nodeValue == "-1"); }
                                if (sEntityName.bIsNullOrEmpty())
                                { sbSource.Append(AspCombo.gsWriteDataCombo(oClientInfo, sCtlName + "Combo", sItemsAttr, "style=\"width:100%;\"", "", sDefault, !bRequiredValue)); }
                                else
                                { sbSource.Append(AspCombo.gsWriteDataCombo(oClientInfo, sCtlName + "Combo", sItemsAttr, "style=\"width:90%;\"", "", sDefault, !bRequiredValue)); }
                            }

                            // The button and its handler function use the control name with dots
                            // replaced by underscores, because a dot cannot appear in a JavaScript
                            // function name; the handler passes the unmodified combo name to
                            // gEntityMenuClickInt.
                            if (sEntityName.bIsNotNullOrEmpty())
                            {
                                sbSource.Append(AspCombo.gsWriteEntityButton(oClientInfo, "cmd" + StringFunctions.Replace(sCtlName, ".", "_", true) + "Combo", sEntityName, false, true, false, "style='vertical-align:top;margin-top:2px;margin-left:2px;'", true));
                                sbSource.Append("<script LANGUAGE=\"JavaScript\">  ");
                                sbSource.Append("function mnu" + StringFunctions.Replace(sCtlName, ".", "_", true) + "ComboClick(sMethod)");
                                sbSource.Append(" {  ");
                                sbSource.Append("gEntityMenuClickInt('cmd" + StringFunctions.Replace(sCtlName, ".", "_", true) + "Combo', '" + sEntityName + "', sMethod, '" + sCtlName + "Combo');");
                                sbSource.Append(" }  ");
                                sbSource.Append("</script> ");
                            }

                            sbSource.Append("</TD>");
                            break;
                        case "Text":
                            // In the Text case sItemsDesc is reused as the initial text of the
                            // input, taken from wfDefault.
                            sItemsDesc = "";
                            int nAttrTextI = xmlChild.attributes().length - 1;
                            for (int i = 0; i <= nAttrTextI; i++)
                            {
                                if (xmlChild.attributes()[i].nodeName == "wfDefault")
                                {
                                    sItemsDesc = xmlChild.attributes()[i].nodeValue;
                                    break;
                                }
                                if (xmlChild.attributes()[i].nodeName == "wfEntity")
                                {
                                    sEntityName = xmlChild.attributes()[i].nodeValue;
                                    break;
                                }
                            }

                            sbSource.Append("<TD width=\"25%\">");

                            // Without an entity the input is named txt<sCtlName>Text, the name
                            // msShowCondition tests.
                            if (sEntityName.bIsNullOrEmpty())
                            { sbSource.Append("<Input id=\"txt" + sCtlName + "Text\" name=\"txt" + sCtlName + "Text\" value=\"" + sItemsDesc + "\" style=\"width:100%;\"></Input>"); }
                            else
                            {
                                // Substring(3) drops the leading "cbo", so cbo_tdAddr.City becomes
                                // txt_tdAddr.City; the visible input gets the suffix Ext and the
                                // hidden input carries the bare name, which the search dialog call
                                // receives.
                                sCtlName = "txt" + sCtlName.Substring(3);
                                sbSource.Append("<Input id=\"" + sCtlName + "Ext\" name=\"" + sCtlName + "Ext\" value=\"" + sItemsDesc + "\" onchange=\"gbSysSearchDlgControlInt('" + sEntityName + "','" + sCtlName + "',false);\" style=\"width:95%;\"></Input>");
                                sbSource.Append("<Input type=\"HIDDEN\" id=\"" + sCtlName + "\" name=\"" + sCtlName + "\"></Input>");
                                string replacedControlName = StringFunctions.Replace(sCtlName, ".", "_", true);
                                sbSource.Append(AspCombo.gsWriteEntityButton(oClientInfo, "cmd" + replacedControlName, sEntityName, true, true, false, "style='vertical-align:top;margin-top:2px;margin-left:2px;'", true));
                                sbSource.Append("<script LANGUAGE=\"JavaScript\">  ");
                                sbSource.Append("function mnu" + replacedControlName + "Click(sMethod) ");
                                sbSource.Append(" {");
                                sbSource.Append("gEntityMenuClickInt('cmd" + replacedControlName + "', '" + sEntityName + "', sMethod, '" + sCtlName + "');");
                                sbSource.Append("} ");
                                sbSource.Append("</script> ");
                            }
                            sbSource.Append("</TD>");
                            break;
                        case "Boolean":
                            sbSource.Append("<TD width=\"25%\">");
                            // Boolean uses the same 0/-1 encoding for No/Yes as the check combos;
                            // sDefault is only filled in the Combo case, so here it is always
                            // empty.
                            sbSource.Append(AspCombo.gsWriteListCombo(oClientInfo, sCtlName + "Combo", "0;-1", Dictionary.gsTranslate(oClientInfo, "Nein") + ";" + Dictionary.gsTranslate(oClientInfo, "Ja"), "style=\"width:100%;\"", sDefault, ";"));
                            sbSource.Append("</TD>");
                            break;
                        default:
                            sbSource.Append("<TD width=\"25%\">");
                            sbSource.Append("&nbsp;");
                            sbSource.Append("</TD>");
                            break;
                    }
                }
                else
                {
                    // Without a wfType element the constant column is left blank.
                    sbSource.Append("<TD width=\"25%\">");
                    sbSource.Append("&nbsp;");
                    sbSource.Append("</TD>");
                }
                sbSource.Append("</TR>");
            }
            sbSource.Append("</TABLE>");

            // The hidden HiddenValues combo carries the FieldContent texts under the same option
            // values as the visible column combos.
            sFieldValue = msShowFieldCombo(oClientInfo, "HiddenValues", oXML, false);

            sbSource.Append(sFieldValue);

            return sbSource.ToString();
        }

        /// <summary>
        /// Renders one row per database record described by wfListEntries, where Table, KeyField
        /// and DescField are required child elements and Clause and Order are optional. Each row's
        /// combo is named cbo_tdTableValues.Entry_&lt;key&gt;, e.g. key 12 gives
        /// cbo_tdTableValues.Entry_12, and the matching example cell carries TDContent in front of
        /// that name.
        /// </summary>
        private string msShowAssignEntries(ClientInfo oClientInfo, XmlDocument oXML, XmlDocument oXMLAssignConfig, string sMenuID, int nField)
        {
            XmlNode oEntries = oXMLAssignConfig.selectSingleNode("wfAssignment/wfListEntries");
            string sTable = oEntries.selectSingleNode("Table").text;
            string sKeyField = oEntries.selectSingleNode("KeyField").text;
            string sDescField = oEntries.selectSingleNode("DescField").text;
            XmlNode oTemp = oEntries.selectSingleNode("Clause");
            string sClause;
            if (oTemp == null)
            { sClause = ""; }
            else
            { sClause = oTemp.text; }

            oTemp = oEntries.selectSingleNode("Order");
            string sOrderBy;
            if (oTemp == null)
            { sOrderBy = ""; }
            else
            { sOrderBy = oTemp.text; }

            StringBuilder msSource = new StringBuilder("<TABLE width=\"100%\" border=\"1\">");
            msSource.Append("<TR>");
            msSource.Append("<TD width=\"25%\">");
            msSource.Append("<B>");
            msSource.Append(Dictionary.gsTranslate(oClientInfo, "Eintrag"));
            msSource.Append("</B>");
            msSource.Append("</TD>");
            msSource.Append("<TD width=\"5%\">");
            msSource.Append("<B>");
            msSource.Append(Dictionary.gsTranslate(oClientInfo, "Feld Importdatei"));
            msSource.Append("</B>");
            msSource.Append("</TD>");
            msSource.Append("<TD width=\"70%\">");
            msSource.Append("<B>");
            msSource.Append(Dictionary.gsTranslate(oClientInfo, "Beispiel"));
            msSource.Append("</B>");
            msSource.Append("</TD>");
            msSource.Append("</TR>");

            // Only the key and description columns are read; a missing Clause or Order is passed
            // on as empty text.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, sKeyField + "," + sDescField, sTable, sClause, "", sOrderBy, PublicEnums.wfEnumDataSources.wfDataSourceData);

            // With no records the section holds only the header row and the hidden combo.
            while (!rs.EOF)
            {
                msSource.Append("<TR>");
                msSource.Append("<TD>");
                // The first cell shows the description column of the record; the key column only
                // becomes part of the control name.
                msSource.Append(rs.get_Fields(sDescField).sValue);
                msSource.Append("</TD>");
                string sCtrlName = "cbo_tdTableValues.Entry_" + rs.get_Fields(sKeyField).sValue;
                msSource.Append("<TD width=\"5%\">");
                msSource.Append(msShowFieldCombo(oClientInfo, sCtrlName, oXML, true));
                msSource.Append("</TD>");
                msSource.Append("<TD width=\"30%\" name=\"TDContent" + sCtrlName + "\" ID=\"TDContent" + sCtrlName + "\">");
                msSource.Append("&nbsp;");
                msSource.Append("</TD>");
                msSource.Append("</TR>");

                rs.MoveNext();
            }

            msSource.Append("</TABLE>");
            msSource.Append(msShowFieldCombo(oClientInfo, "HiddenValues", oXML, false));

            return msSource.ToString();
        }

        /// <summary>
        /// Lists the attributes assigned to one entity and subtype by joining tdAttributes with
        /// tdAttributeTargets; the TargetEntity and TargetSubType child elements are both required.
        /// Each row shows AttributeDesc and a combo named
        /// cbo_tdAttributeValues.Attr_&lt;AttributeName&gt;.
        /// </summary>
        private string msShowAssignAtttributes(ClientInfo oClientInfo, XmlDocument oXML, XmlDocument oXMLAssignConfig, string sMenuID, int nField)
        {
            XmlNode oAttributes = oXMLAssignConfig.selectSingleNode("wfAssignment/wfListAttributes");
            string sFields = "tdAttributes.AttributeName, tdAttributes.AttributeDesc, tdAttributes.AttributeType";
            string sTable = "tdAttributes INNER JOIN tdAttributeTargets ON tdAttributes.AttributeName = tdAttributeTargets.AttributeName";
            XmlNode oTemp = oAttributes.selectSingleNode("TargetEntity");
            // The element texts go into the clause unquoted, so e.g. TargetEntity 5 and
            // TargetSubType 2 give AttributeEntity=5 joined by gsClauseAnd with EntitySubType=2.
            string sClause = "AttributeEntity=" + oTemp.text;
            oTemp = oAttributes.selectSingleNode("TargetSubType");
            sClause = DataTools.gsClauseAnd(sClause, "EntitySubType=" + oTemp.text);

            StringBuilder sbSource = new StringBuilder("<TABLE width=\"100%\" border=\"1\">");
            sbSource.Append("<TR>");
            sbSource.Append("<TD width=\"25%\">");
            sbSource.Append("<B>");
            sbSource.Append(Dictionary.gsTranslate(oClientInfo, "Kennzeichen"));
            sbSource.Append("</B>");
            sbSource.Append("</TD>");
            sbSource.Append("<TD width=\"5%\">");
            sbSource.Append("<B>");
            sbSource.Append(Dictionary.gsTranslate(oClientInfo, "Feld Importdatei"));
            sbSource.Append("</B>");
            sbSource.Append("</TD>");
            sbSource.Append("<TD width=\"70%\">");
            sbSource.Append("<B>");
            sbSource.Append(Dictionary.gsTranslate(oClientInfo, "Beispiel"));
            sbSource.Append("</B>");
            sbSource.Append("</TD>");
            sbSource.Append("</TR>");

            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTable, sClause, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            while (!rs.EOF)
            {
                sbSource.Append("<TR>");
                sbSource.Append("<TD>");
                sbSource.Append(rs.get_Fields("AttributeDesc").sValue);
                sbSource.Append("</TD>");
                string sCtrlName = "cbo_tdAttributeValues.Attr_" + rs.get_Fields("AttributeName").sValue;
                sbSource.Append("<TD width=\"5%\">");
                sbSource.Append(msShowFieldCombo(oClientInfo, sCtrlName, oXML, true));
                sbSource.Append("</TD>");
                sbSource.Append("<TD width=\"30%\" name=\"TDContent" + sCtrlName + "\" ID=\"TDContent" + sCtrlName + "\">");
                sbSource.Append("&nbsp;");
                sbSource.Append("</TD>");
                sbSource.Append("</TR>");

                rs.MoveNext();
            }

            sbSource.Append("</TABLE>");
            sbSource.Append(msShowFieldCombo(oClientInfo, "HiddenValues", oXML, false));

            return sbSource.ToString();
        }

        /// <summary>
        /// Overload without a menu key: the constant list then neither reads nor stores earlier
        /// assignments.
        /// </summary>
        private string msShowAssignList(ref ClientInfo oClientInfo, ref XmlDocument oXML, ref XmlDocument oXMLAssignConfig, ref string sMenuID, ref int nField)
        {
            return msShowAssignList(ref oClientInfo, ref oXML, ref oXMLAssignConfig, ref sMenuID, ref nField, null);
        }

        /// <summary>
        /// Renders one list section, choosing its source by precedence: wfAssignment/wfList, else
        /// wfAssignment/wfListConst, else wfAssignment/wfListCheck. List rows map each database
        /// record to an import column; Const rows map each value of import column nField to a
        /// target taken from a database table, a fixed list or an entity; Check rows are radio
        /// buttons. A non-empty sCurrentMenu turns on reading and rewriting of the stored constant
        /// assignments.
        /// </summary>
        private string msShowAssignList(ref ClientInfo oClientInfo, ref XmlDocument oXML, ref XmlDocument oXMLAssignConfig, ref string sMenuID, ref int nField, string sCurrentMenu)
        {
            StringBuilder sbSource = new StringBuilder();
            string sKeyField = "";
            string sTable = "";
            string sClause = "";
            string sField = "";
            string sConstFields = "";
            string sValue = "";
            string sEntity = "";
            bool bEntityText = false;
            string sCtrlName;
            string sListType;
            bool IsRequired = false;
            XmlNode oAssign = oXMLAssignConfig.selectSingleNode("wfAssignment/wfList");
            // Data source used for the queries unless the wfDB element carries a wfType attribute,
            // whose number is cast to this enum.
            PublicEnums.wfEnumDataSources nSource = PublicEnums.wfEnumDataSources.wfDataSourceData;

            if (oAssign != null)
            {
                sListType = "List";
                // For lists, wfDBField is the label column and wfDBID the key column whose value
                // completes each row's combo name.
                sKeyField = oAssign.selectSingleNode("wfDB/wfDBField").text;
                sTable = oAssign.selectSingleNode("wfDB/wfDBTable").text;
                sField = oAssign.selectSingleNode("wfDB/wfDBID").text;

                if (oAssign.selectSingleNode("wfDB/wfDBClause") == null)
                { sClause = ""; }
                else
                { sClause = oAssign.selectSingleNode("wfDB/wfDBClause").text; }

                XmlNode oNonCacheAttr = oAssign.selectSingleNode("wfDB").attributes().get_getNamedItem("wfType");
                if (oNonCacheAttr != null)
                { nSource = (PublicEnums.wfEnumDataSources)DataTypeFunctions.glCInt(oNonCacheAttr.text); }
            }
            else
            {
                //Hole das Konfigurations Datasource
                oAssign = oXMLAssignConfig.selectSingleNode("wfAssignment/wfListConst");
                if (oAssign != null)
                {
                    //Typ Konstante
                    sListType = "Const";

                    // A constant list comes either from a database table (wfDB) or from fixed
                    // ';'-separated values in wfField with matching descriptions in wfDesc.
                    if (oAssign.selectSingleNode("wfDB") != null)
                    {
                        //Fixe Datenbankconstante
                        sKeyField = oAssign.selectSingleNode("wfDB/wfDBField").text;
                        sTable = oAssign.selectSingleNode("wfDB/wfDBTable").text;
                        sField = oAssign.selectSingleNode("wfDB/wfDBID").text;
                        // wfDBEntityButton names an entity; with it each target gets an entity
                        // button, and with wfType Text the target becomes a search input instead
                        // of a combo.
                        if (oAssign.selectSingleNode("wfDB/wfDBEntityButton") != null) { sEntity = oAssign.selectSingleNode("wfDB/wfDBEntityButton").text; }
                        if (!string.IsNullOrEmpty(sEntity))
                        {
                            XmlNode oTypeNode = oAssign.selectSingleNode("wfDB/wfType");
                            bEntityText = (oTypeNode != null && oTypeNode.text == "Text");
                        }
                        if (oAssign.selectSingleNode("wfDB/wfDBClause") == null) { sClause = ""; }
                        else { sClause = oAssign.selectSingleNode("wfDB/wfDBClause").text; }

                        // IsRequired is set only when wfRequired has the text 0; it makes both
                        // option lists begin with an empty entry.
                        if (oAssign.selectSingleNode("wfDB/wfRequired") != null) { IsRequired = (oAssign.selectSingleNode("wfDB/wfRequired").text == "0"); }

                        // The wfDefault attribute of wfDBID becomes the preselected target for
                        // values with no stored assignment; without it a single space is used.
                        XmlNode oDefaultAttr = oAssign.selectSingleNode("wfDB/wfDBID").attributes().get_getNamedItem("wfDefault");
                        if (oDefaultAttr == null) { sValue = " "; } else { sValue = oDefaultAttr.text; }
                        oDefaultAttr = null;

                        XmlNode oNonCacheAttr = oAssign.selectSingleNode("wfDB").attributes().get_getNamedItem("wfType");
                        if (oNonCacheAttr != null) { nSource = (PublicEnums.wfEnumDataSources)DataTypeFunctions.glCInt(oNonCacheAttr.text); }
                    }
                    else
                    {
                        //Fixe Tabelleneinträge
                        sConstFields = oAssign.selectSingleNode("wfField").text;
                        sKeyField = oAssign.selectSingleNode("wfDesc").text;
                        sTable = "";
                        sField = "";
                        sClause = "";
                        sValue = " ";
                    }
                }
                else
                {
                    oAssign = oXMLAssignConfig.selectSingleNode("wfAssignment/wfListCheck");
                    sListType = "Check";
                }
            }

            // Applied for every list type; an empty clause stays empty, and only the
            // $CurrentLanguage$ placeholder is replaced.
            sClause = msSetPlaceholders(oClientInfo, sClause);

            //Alle anzuzeigenden Felder (von/an)
            sbSource.Append("<TABLE width=\"100%\" border=\"1\">");
            sbSource.Append("<TR>");

            // The header row differs per list type: two columns for constants, one for checks and
            // three for lists.
            switch (sListType)
            {
                case "Const":
                    sbSource.Append("<TD width=\"25%\">");
                    sbSource.Append("<B>");
                    sbSource.Append(Dictionary.gsTranslate(oClientInfo, "Wert aus Importdatei"));
                    sbSource.Append("</B>");
                    sbSource.Append("</TD>");
                    sbSource.Append("<TD width=\"75%\">");
                    sbSource.Append("<B>");
                    sbSource.Append(Dictionary.gsTranslate(oClientInfo, ""));
                    sbSource.Append("</B>");
                    sbSource.Append("</TD>");
                    break;
                case "Check":
                    sbSource.Append("<TD width=\"100%\">");
                    sbSource.Append("<B>");
                    sbSource.Append(Dictionary.gsTranslate(oClientInfo, "Treffen Sie Ihre Auswahl"));
                    sbSource.Append("</B>");
                    sbSource.Append("</TD>");
                    break;
                case "List":
                    sbSource.Append("<TD width=\"25%\">");
                    sbSource.Append("<B>");
                    sbSource.Append(Dictionary.gsTranslate(oClientInfo, ""));
                    sbSource.Append("</B>");
                    sbSource.Append("</TD>");
                    sbSource.Append("<TD width=\"5%\">");
                    sbSource.Append("<B>");
                    sbSource.Append(Dictionary.gsTranslate(oClientInfo, "Feld Importdatei"));
                    sbSource.Append("</B>");
                    sbSource.Append("</TD>");
                    sbSource.Append("<TD width=\"100%\">");
                    sbSource.Append("<B>");
                    sbSource.Append(Dictionary.gsTranslate(oClientInfo, "Beispiel"));
                    sbSource.Append("</B>");
                    sbSource.Append("</TD>");
                    break;
            }
            sbSource.Append("</TR>");

            switch (sListType)
            {
                case "Const":
                    //Zugeordnetes Feld aus Datenbank lesen
                    string sEntValues = string.Empty;
                    string sEntDesc = string.Empty;

                    // Rows are read from the table unless the entity is offered as a text input,
                    // in which case no option lists are needed.
                    if (sTable.bIsNotNullOrEmpty() && !bEntityText)
                    {
                        // The query is ordered by the ID column; e.g. a record with ID 7 and key
                        // text Berlin adds the value 7 with the text "7 - Berlin".
                        Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, sField + "," + sKeyField, sTable, sClause, "", sField, nSource);
                        while (!rs.EOF)
                        {
                            // The separator goes between entries; with IsRequired the first entry
                            // is preceded by a separator on both lists, which adds an empty
                            // leading option.
                            if (sEntDesc.bIsNotNullOrEmpty())
                            {
                                sEntDesc += msSeperator;
                                sEntValues += msSeperator;
                            }
                            else
                            {
                                if (IsRequired)
                                {
                                    sEntDesc = msSeperator;
                                    sEntValues = msSeperator;
                                }
                            }
                            sEntDesc = sEntDesc + rs.get_Fields(0).sValue + " - " + rs.get_Fields(1).sValue;
                            sEntValues += rs.get_Fields(0).sValue;
                            rs.MoveNext();
                        }
                    }
                    else
                    {
                        //Es wird keine Tabelle gelesen, also werden direkt die Constanten und deren Bedeutung verwendet.
                        sEntDesc = StringFunctions.Replace(sKeyField, ";", msSeperator, true);
                        sEntValues = StringFunctions.Replace(sConstFields, ";", msSeperator, true);
                    }

                    // The source side is the values of import column nField from the converted
                    // file; with no values the section keeps only its header.
                    Collection colValues = mcolLoadValues(ref oClientInfo, ref sMenuID, ref nField);
                    if (colValues.Count() > 0)
                    {
                        //Bisher gespeicherte Werte holen
                        string sKey = null;
                        StringBuilder sCnv = null;
                        Dictionary<string, string> oAssignments = null;
                        // With a menu key the stored assignments are loaded first and a new dialog
                        // document is built alongside the rows, which replaces the stored one
                        // after the loop.
                        if (!string.IsNullOrEmpty(sCurrentMenu))
                        {
                            // The client value key combines the menu ID with the menu key from the
                            // parameter string.
                            sKey = sMenuID + sCurrentMenu;
                            sCnv = new StringBuilder();
                            oAssignments = moGetAssignments(ref oClientInfo, sKey);
                            sCnv.Append("<Call><Params><DlgParams>");
                        }

                        // Rows are numbered from 1 in the order mcolLoadValues returns the values,
                        // so txtTarget_n and cboSource_n belong to the n-th value.
                        int nCount = 0;
                        // Values without a stored assignment start with the default target from
                        // wfDefault or a single space.
                        string sCurrentValue = sValue;
                        foreach (string sConstValue in colValues)
                        {
                            nCount = nCount + 1;
                            string sCtlName = "cboSource_" + nCount.ToString();
                            string sCtrlTxt = "txtTarget_" + nCount.ToString();

                            if (!string.IsNullOrEmpty(sCurrentMenu))
                            {
                                // Stored assignments are looked up by source value rather than row
                                // number, so they still match when the order or set of values in
                                // the import file changes.
                                if (!oAssignments.TryGetValue(sConstValue, out sCurrentValue))
                                {
                                    sCurrentValue = sValue;
                                }

                                //XML erzeugen
                                sCnv.Append("<");
                                sCnv.Append(sCtrlTxt);
                                sCnv.Append(">");
                                // The source value is XML-encoded as element text of txtTarget_n;
                                // moGetAssignments reads it back as the dictionary key.
                                sCnv.Append(XmlFunctions.gsXMLEncode(sConstValue));
                                sCnv.Append("</");
                                sCnv.Append(sCtrlTxt);
                                sCnv.Append(">");

                                sCnv.Append("<");
                                sCnv.Append(sCtlName);
                                sCnv.Append(">");
                                // The chosen target is stored as the text of cboSource_n, the
                                // element moGetAssignments pairs with txtTarget_n.
                                sCnv.Append(sCurrentValue);
                                sCnv.Append("</");
                                sCnv.Append(sCtlName);
                                sCnv.Append(">");
                            }

                            //Importquelldaten
                            sbSource.Append("<TR>");
                            sbSource.Append("<TD width=\"25%\">");
                            // The source value is shown HTML-encoded, next to a hidden txtTarget_n
                            // input holding the current target, with double quotes turned into
                            // &quot; for the attribute.
                            sbSource.Append(System.Web.HttpUtility.HtmlEncode(sConstValue));
                            sbSource.Append("<Input type=\"Hidden\" id=\"" + sCtrlTxt + "\" name=\"" + sCtrlTxt + "\" value=\"" + StringFunctions.Replace(sCurrentValue, "\"", "&quot;", true) + "\"  ></Input>");
                            sbSource.Append("</TD>");
                            sbSource.Append("<TD width=\"75%\">");
                            // Möglichkeit geschaffen:Auswahlliste bzw. Texteingabe von Entity bzw. Constante
                            //erlaubt.

                            if (sEntity.bIsNullOrEmpty())
                            {
                                // Plain combo of target values, preselecting the stored or default
                                // target.
                                sbSource.Append(AspCombo.gsWriteListCombo(oClientInfo, sCtlName, sEntValues, sEntDesc, "style=\"width:100%;\"", sCurrentValue, msSeperator));
                            }
                            else
                            {
                                if (bEntityText)
                                {
                                    // The value is trimmed (the default is a single space) and
                                    // kept only if the entity yields a description for it;
                                    // otherwise both the visible text and the hidden value stay
                                    // empty.
                                    sCurrentValue = sCurrentValue.Trim();
                                    string sEntityValue = string.Empty;
                                    if (!string.IsNullOrEmpty(sCurrentValue))
                                    {
                                        sEntityValue = Entities.gsGetEntityDesc(oClientInfo, sEntity, sCurrentValue, wfEnumEntityDescType.wfEnumEntityDescDefault);
                                        if (sEntityValue.bIsNullOrEmpty())
                                        {
                                            sCurrentValue = string.Empty;
                                        }
                                    }

                                    // The visible input (suffix Ext) shows the description and
                                    // opens the search for the entity on change; the hidden input
                                    // with the row's own name holds the entity key.
                                    string sCtlName2 = sCtlName;
                                    sbSource.Append("<Input id=\"" + sCtlName2 + "Ext\" name=\"" + sCtlName2 + "Ext\" value=\"" + StringFunctions.Replace(sEntityValue, "\"", "&quot;", true) + "\" onchange=\"gbSysSearchDlgControlInt('" + sEntity + "','" + sCtlName2 + "',false);\" style=\"width:95%;\"></Input>");
                                    sbSource.Append("<Input type=\"HIDDEN\" id=\"" + sCtlName2 + "\" name=\"" + sCtlName2 + "\" value='" + System.Web.HttpUtility.HtmlEncode(sCurrentValue) + "'></Input>");

                                    // Row names cboSource_n contain no dots, so the replacement
                                    // leaves them unchanged here.
                                    string sCtlNameReplaced = StringFunctions.Replace(sCtlName2, ".", "_", true);
                                    sbSource.Append(AspCombo.gsWriteEntityButton(oClientInfo, "cmd" + sCtlNameReplaced, sEntity, true, true, false, "style='vertical-align:top;margin-top:2px;margin-left:2px;'", true));
                                    sbSource.Append("<script LANGUAGE=\"JavaScript\"> ");
                                    sbSource.Append("function mnu" + sCtlNameReplaced + "Click(sMethod) ");
                                    sbSource.Append(" {");
                                    sbSource.Append("gEntityMenuClickInt('cmd" + sCtlNameReplaced + "', '" + sEntity + "', sMethod, '" + sCtlName2 + "');");
                                    sbSource.Append("} ");
                                    sbSource.Append("</script> ");
                                }
                                else
                                {
                                    // Combo narrowed to 95% to leave room for the entity button
                                    // written next in the same cell.
                                    sbSource.Append(AspCombo.gsWriteListCombo(oClientInfo, sCtlName, sEntValues, sEntDesc, "style=\"width:95%;\"", sCurrentValue, msSeperator));
                                    string sCtlNameReplaced = StringFunctions.Replace(sCtlName, ".", "_", true);
                                    sbSource.Append(AspCombo.gsWriteEntityButton(oClientInfo, "cmd" + sCtlNameReplaced, sEntity, false, true, false, "style='vertical-align:top;margin-top:2px;margin-left:2px;'", true));
                                    sbSource.Append("<script LANGUAGE=\"JavaScript\">  ");
                                    sbSource.Append("function mnu" + sCtlNameReplaced + "Click(sMethod) ");
                                    sbSource.Append(" {");
                                    sbSource.Append("gEntityMenuClickInt('cmd" + sCtlNameReplaced + "Combo', '" + sEntity + "', sMethod, '" + sCtlName + "');");
                                    sbSource.Append("} ");
                                    sbSource.Append("</script> ");
                                }
                            }

                            sbSource.Append("</TD>");
                            sbSource.Append("</TR>");
                        }

                        // Closing elements complete the document; HIDDENID records the menu key,
                        // and the result overwrites the client value moGetAssignments read, so the
                        // next call starts from these assignments.
                        if (!string.IsNullOrEmpty(sCurrentMenu))
                        {
                            sCnv.Append("<HiddenValues></HiddenValues><HIDDENID>");
                            sCnv.Append(sCurrentMenu);
                            sCnv.Append("</HIDDENID></DlgParams></Params></Call>");

                            ClientValues.gbSetClientValue(oClientInfo, sKey, sCnv.ToString());
                        }
                    }
                    break;
                case "Check":
                    // All radio buttons share the name optSource so only one can be chosen; each
                    // id appends the entry's wfCheckID attribute, and a wfDefault attribute of any
                    // value marks the button as checked.
                    foreach (XmlNode oXMLNode in oAssign.selectNodes("wfCheckEntry"))
                    {
                        XmlNode oDefaultAttr = oXMLNode.attributes().get_getNamedItem("wfDefault");
                        if (oDefaultAttr != null) { sValue = " Checked "; }
                        else { sValue = " "; }
                        XmlNode oCheckID = oXMLNode.attributes().get_getNamedItem("wfCheckID");
                        sCtrlName = "optSource";

                        sbSource.Append("<TR>");
                        sbSource.Append("<TD width=\"100%\">");
                        sbSource.Append("<Input type=\"radio\" " + sValue + " id=\"" + sCtrlName + oCheckID.text + "\" name=\"" + sCtrlName + "\" >");
                        // The element text of the entry is translated and used as the button's
                        // label.
                        sbSource.Append(Dictionary.gsTranslate(oClientInfo, oXMLNode.text));
                        sbSource.Append("</Input>");
                        sbSource.Append("</TD>");
                        sbSource.Append("</TR>");
                    }
                    break;
                case "List":
                    //Tabellenfelder sammeln
                    Recordset rsCached = DataMethods.grsGetDBRecordset(oClientInfo, sField + "," + sKeyField, sTable, sClause, "", sField, nSource);
                    while (!rsCached.EOF)
                    {
                        sbSource.Append("<TR>");
                        sbSource.Append("<TD width=\"25%\">");
                        sbSource.Append(rsCached.get_Fields(sKeyField).sValue);
                        sbSource.Append("</TD>");
                        sCtrlName = "cboSource_" + rsCached.get_Fields(sField).sValue;
                        sbSource.Append("<TD width=\"5%\">");
                        sbSource.Append(msShowFieldCombo(oClientInfo, sCtrlName, oXML, true));
                        sbSource.Append("</TD>");
                        sbSource.Append("<TD width=\"100%\" name=\"TDContent" + sCtrlName + "\" ID=\"TDContent" + sCtrlName + "\">");
                        sbSource.Append("&nbsp;");
                        sbSource.Append("</TD>");
                        sbSource.Append("</TR>");
                        rsCached.MoveNext();
                    }
                    break;
            }

            sbSource.Append("</TABLE>");
            // Every section type ends with its own hidden HiddenValues combo.
            sbSource.Append(msShowFieldCombo(oClientInfo, "HiddenValues", oXML, false));

            return sbSource.ToString();
        }

        /// <summary>
        /// Reads a stored dialog document and returns pairs of source value and target value. A
        /// document that loadXML cannot parse, or one without //Call/Params/DlgParams, yields an
        /// empty dictionary.
        /// </summary>
        private Dictionary<string, string> moGetAssignments(ref ClientInfo oClientInfo, string sKey)
        {
            //1. Daten laden
            var oAssignments = new Dictionary<string, string>();
            string sCnv = ClientValues.gsGetClientValue(oClientInfo, sKey, "");
            XmlDocument oCnv = new XmlDocument();
            if (oCnv.loadXML(sCnv))
            {
                XmlNode oCnvNode = oCnv.selectSingleNode(wfDlgConfig);
                if (oCnvNode != null)
                {
                    foreach (XmlNode oCnvChild in oCnvNode.childNodes())
                    {
                        // Only children whose names start with txt, in any case, are sources; the
                        // text from the 11th character on follows the ten characters of
                        // txtTarget_, so txtTarget_3 yields 3 and is paired with cboSource_3.
                        if (StringFunctions.UCase(StringFunctions.Left(oCnvChild.nodeName, 3)) == "TXT")
                        {
                            //Wert aus Datei
                            string sCnvFieldName = "cboSource_" + StringFunctions.Mid(oCnvChild.nodeName, 11);
                            XmlNode oCnvField = oCnv.selectSingleNode("//Call/Params/DlgParams/" + sCnvFieldName);
                            if (oCnvField != null)
                            {
                                // If the same source value appears twice, the first stored target
                                // is kept.
                                if (!oAssignments.ContainsKey(oCnvChild.text))
                                    oAssignments.Add(oCnvChild.text, oCnvField.text);    //Ziel          //Quelle
                            }
                        }
                    }
                }
            }

            return oAssignments;
        }

        /// <summary>
        /// Collects the texts of the Field elements with ID equal to nField under any Content
        /// element of the converted import file, in document order, each added with its text as
        /// key.
        /// </summary>
        private Collection mcolLoadValues(ref ClientInfo oClientInfo, ref string sMenuID, ref int nField)
        {
            Collection colValues = new Collection();
            bool bExistsEmpty = false;

            //Daten aus Datei lesen
            XmlDocument oXMLConverted = new XmlDocument();
            oXMLConverted.load((msGetConvertedFileName(ref oClientInfo, ref sMenuID)));
            // nField is inserted as a string into the XPath predicate, e.g. 3 selects
            // Field[@ID="3"].
            foreach (XmlNode oContent in oXMLConverted.selectNodes("//*/Content/Field[@ID=\"" + nField + "\"]"))
            {
                // Non-empty texts are always offered to the collection, an empty text only as long
                // as bExistsEmpty is still false.
                if (oContent.text.bIsNotNullOrEmpty() || (oContent.text.bIsNullOrEmpty() && (!bExistsEmpty)))
                {
                    // The text doubles as the collection key; a failing Add is ignored and the
                    // loop goes on with the next element.
                    try { colValues.Add(oContent.text, oContent.text, -1, -1); }
                    catch { }
                    if (oContent.text.bIsNullOrEmpty()) { bExistsEmpty = true; }
                }
            }

            return colValues;
        }

        /// <summary>
        /// Derives the converted file path: the txtSource entry of the client value with suffix
        /// GetDataSource is cut at its first dot and given the extension .xml, then placed in the
        /// Converted folder of the import path; e.g. data.csv becomes data.xml there, and a.b.csv
        /// becomes a.xml.
        /// </summary>
        private string msGetConvertedFileName(ref ClientInfo oClientInfo, ref string sMenuID)
        {
            //Lade alle Datenquelleninformationen
            XmlDocument oXMLSource = moLoadConfig(oClientInfo, sMenuID + "GetDataSource");

            // txtSource must be present in the GetDataSource document, since its text is read
            // directly.
            string sFile = oXMLSource.selectSingleNode("//Call/Params/DlgParams/txtSource").text;
            string[] sFiles = StringFunctions.Split(sFile, ".");
            sFile = sFiles[0] + ".xml";
            string sPath = ImportFile.mGetImportFilePath(oClientInfo);

            return System.IO.Path.Combine(sPath, "Converted", sFile);
        }

        /// <summary>
        /// Writes a column combo from the cached lists. With bWithScript it is visible and its
        /// onchange calls SetDemoText with the combo name and the matching TDContent cell id;
        /// otherwise it is hidden and shows the FieldContent texts instead of the column names
        /// under the same option values.
        /// </summary>
        private string msShowFieldCombo(ClientInfo oClientInfo, string sCtlName, XmlDocument oXML, bool bWithScript)
        {
            string sFunction;
            if (bWithScript)
            {
                sFunction = " onchange=\"SetDemoText('" + sCtlName + "','TDContent" + sCtlName + "');\" ";
                return AspCombo.gsWriteListCombo(oClientInfo, sCtlName, msComboValues(ref oXML), msComboDesc(ref oXML), sFunction, "", msSeperator);
            }
            else
            {
                sFunction = " style=\"display:none\" ";
                return AspCombo.gsWriteListCombo(oClientInfo, sCtlName, msComboValues(ref oXML), msComboDescHidden(ref oXML), sFunction, "", msSeperator);
            }
        }

        /// <summary>
        /// Fills the three caches from the FieldName&lt;n&gt; and FieldContent children of
        /// Call/Params/DlgParams in document order and returns true. Because the text lists start
        /// as a single space, each list begins with an empty-valued option: FieldName1 Name and
        /// FieldName2 City give the values &lt;sep&gt;1&lt;sep&gt;2 and the texts '
        /// '&lt;sep&gt;Name&lt;sep&gt;City.
        /// </summary>
        private bool mbSetComboSource(ref XmlDocument oXML)
        {
            string sNumber = "";

            msComboValuesInt = "";
            msComboDescInt = " ";
            msComboDescHiddenInt = " ";

            int nDescI = 0;
            int nContentI = 0;
            XmlNode oXmlParams = oXML.selectSingleNode("Call/Params/DlgParams");
            foreach (XmlNode oNode in oXmlParams.childNodes())
            {
                if (StringFunctions.Left(oNode.nodeName, 9) == "FieldName")
                {
                    // The number is the rest of the name after the nine characters of FieldName,
                    // e.g. FieldName12 gives 12.
                    sNumber = StringFunctions.Right(oNode.nodeName, StringFunctions.Len(oNode.nodeName) - 9);
                    if (msComboDescInt.bIsNotNullOrEmpty())
                    {
                        msComboDescInt += msSeperator;
                        msComboValuesInt += msSeperator;
                    }
                    msComboDescInt += oNode.text;
                    msComboValuesInt += sNumber;
                    nDescI = nDescI + 1;
                }

                if (StringFunctions.Left(oNode.nodeName, 12) == "FieldContent")
                {
                    if (msComboDescHiddenInt.bIsNotNullOrEmpty())
                    {
                        msComboDescHiddenInt += msSeperator;
                        sNumber += msSeperator;
                    }
                    // Sample contents are XML-encoded before they become option texts of the
                    // hidden combo.
                    msComboDescHiddenInt += XmlFunctions.gsXMLEncode(oNode.text);
                    nContentI = nContentI + 1;
                }
            }

            // Pads the hidden list with empty entries until it has as many entries as there are
            // FieldName elements, so the option positions of both combos line up.
            while (nContentI < nDescI)
            {
                nContentI = nContentI + 1;
                if (msComboDescHiddenInt.bIsNotNullOrEmpty())
                { msComboDescHiddenInt += msSeperator; }
                msComboDescHiddenInt = msComboDescHiddenInt ?? "";
            }

            return true;
        }

        /// <summary>
        /// Builds the cache on first use only; once filled it is reused for every later call on
        /// this instance, whatever document is passed.
        /// </summary>
        private string msComboValues(ref XmlDocument oXML)
        {
            if (msComboValuesInt.bIsNullOrEmpty())
            { mbSetComboSource(ref oXML); }

            return msComboValuesInt;
        }

        /// <summary>
        /// Same lazy rule as msComboValues; filling one cache fills all three.
        /// </summary>
        private string msComboDesc(ref XmlDocument oXML)
        {
            if (msComboDescInt.bIsNullOrEmpty())
            { mbSetComboSource(ref oXML); }

            return msComboDescInt;
        }

        /// <summary>
        /// Same lazy rule; the hidden texts start as a single space, so this cache is only built
        /// here if it was emptied.
        /// </summary>
        private string msComboDescHidden(ref XmlDocument oXML)
        {
            if (msComboDescHiddenInt.bIsNullOrEmpty())
            { mbSetComboSource(ref oXML); }

            return msComboDescHiddenInt;
        }

        /// <summary>
        /// Separator for every combo list built here: the control character with code 1, passed to
        /// AspCombo so entries are split on it rather than on ';'.
        /// </summary>
        private string msSeperator
        {
            get
            {
                return StringFunctions.Chr(1).ToString();
            }
        }

        /// <summary>
        /// Replaces $CurrentLanguage$ with the current language, doubling single quotes as in SQL
        /// string literals; e.g. Lang='$CurrentLanguage$' with language de gives Lang='de', and a
        /// null language gives an empty value.
        /// </summary>
        private static string msSetPlaceholders(ClientInfo oClientInfo, string sClause)
        {
            return sClause.Replace("$CurrentLanguage$", (oClientInfo.oClientProperties.sCurrentLanguage ?? "").Replace("'", "''"));
        }
    }

}
