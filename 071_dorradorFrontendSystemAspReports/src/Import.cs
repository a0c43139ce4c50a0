/*
 * Imports a smart report from an exported XML tree into the tdSmartReport tables, and can move one
 * report's layout onto another report's ID. goGetSmartReportImoprtXML turns a stored document's
 * bytes into a parsed XmlDocument. glImportSmartReport inserts rows in this order: the report row,
 * then formats with their styles, page settings, show conditions and their combinations, then
 * sections with their fields, field properties and field texts. The report, format, condition,
 * section and field rows get fresh record IDs, and dictionaries map each exported ID to its new
 * ID, so rows inserted later can point at rows inserted earlier; that order must be kept. Failures
 * add a translated message to oClientInfo.oErrors and return null or 0. gbReplaceReportLayout
 * deletes one report's rows and reassigns another report's rows to that ID, all inside one
 * transaction.
 */
using System;
using System.Collections.Generic;
using System.Text;
using dorrador.Sys.Xml;
using dorrador.Sys;
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;
using System.Xml;
using dorrador.Sys.Main;
using dorrador.Sys.Document;

namespace dorrador.FrontendSystem.AspReports
{
    /// <summary>
    /// Stateless static helpers; each call works only on its arguments and the database reached
    /// through oClientInfo.
    /// </summary>
    public class Import
    {

        /// <summary>
        /// Reads the binary data stored for lDocumentID, decodes it as UTF-8 and parses it. It
        /// returns the parsed document, or null after adding a translated error when the text is
        /// empty, parsing fails or the document has no root element.
        /// </summary>
        public static dorrador.Sys.Xml.XmlDocument goGetSmartReportImoprtXML(ClientInfo oClientInfo, Int32 lDocumentID)
        {
            dorrador.Sys.Xml.XmlDocument xmlReport = new dorrador.Sys.Xml.XmlDocument();
            String sFullReport;
            Byte[] binD;
            Encoding oEncoding = System.Text.Encoding.UTF8;

            binD = DocStorage.galGetBinaryData(oClientInfo, lDocumentID, false);
            // The bytes are read as UTF-8, so an export stored in another encoding yields altered
            // text for any non-ASCII characters.
            sFullReport = oEncoding.GetString(binD);

            //Report exists?
            if (String.IsNullOrEmpty(sFullReport))
            {
                // An empty byte array decodes to an empty string and ends the method here, before
                // any parsing is tried.
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der Daten"));
                return null;
            }

            //Parse...
            if (!xmlReport.loadXML(sFullReport))
            {
                // The parser's reason is appended to the translated message, so the user sees why
                // the XML was rejected.
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Auswerten der Daten") + ": " + xmlReport.parseError.reason);
                return null;
            }

            if (xmlReport == null)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler bei der Parameterübergabe"));
                return null;
            }

            // glImportSmartReport starts every lookup at documentElement, so a document without a
            // root element is refused here.
            if (xmlReport.documentElement == null)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler bei der Datenübergabe"));
                return null;
            }

            return xmlReport;
        }

        /// <summary>
        /// Convenience overload that passes no template, so the XML is loaded from the stored
        /// document lDocumentID.
        /// </summary>
        public static Int32 glImportSmartReport(ClientInfo oClientInfo, Int32 lDocumentID, String sNewReportName)
        {
            return glImportSmartReport(oClientInfo, lDocumentID, sNewReportName, null);
        }
        /// <summary>
        /// Returns the new ReportID, or 0 after adding an error. A non-null oTemplateXml takes
        /// precedence and lDocumentID is then ignored. With no template and lDocumentID &lt;= 0,
        /// nothing is loaded and the method returns 0 at once. Each row is built as a DynamicObject
        /// whose properties are named after the XML child elements, so the element names must match
        /// the table's column names.
        /// </summary>
        public static Int32 glImportSmartReport(ClientInfo oClientInfo, Int32 lDocumentID, String sNewReportName, dorrador.Sys.Xml.XmlDocument oTemplateXml)
        {
            dorrador.Sys.Xml.XmlDocument xmlReport = null;
            if (oTemplateXml != null)
                xmlReport = oTemplateXml;
            else if (lDocumentID > 0)
                xmlReport = goGetSmartReportImoprtXML(oClientInfo, lDocumentID);

            if (xmlReport == null)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Importieren. Es wurde kein XmlDocument übergeben bzw. es konnte keines erzeugt werden."));
                return 0;
            }

            // Read Data into classes...
            Int32 lReportID = RecordID.glGetNextRecordID(oClientInfo, "tdSmartReports");
            dorrador.Sys.Xml.XmlNode xmlNode = xmlReport.documentElement;

            String sDBFields, sDBValues;
            DynamicObject doTemp = new DynamicObject();

            // Maps each exported SectionID to its new ID. For example, an exported SectionID 5
            // that receives 1042 makes fields, child sections and embedded field-text code that
            // refer to 5 be stored with 1042.
            Dictionary<Int32, Int32> dictSectionTranlation = new Dictionary<Int32, Int32>();
            // Maps exported FormatIDs to new IDs. Format styles and FORMAT* field properties use
            // it, so all formats are inserted before any section or field.
            Dictionary<Int32, Int32> dictFormatTranslation = new Dictionary<Int32, int>();
            // Maps exported ConditionIDs to new IDs. It stays empty when the export has no
            // ShowConditions node, and every later lookup into it is then skipped or fails as
            // described at each use.
            Dictionary<Int32, Int32> dictShowConditionTranslation = new Dictionary<Int32, int>();

            // Check Version Information
            xmlNode = xmlReport.documentElement.selectSingleNode("//VersionInfos");
            String sCurVersion = xmlNode.selectSingleNode("ExportVersion").text;
            String sSecret = XmlFunctions.gsXMLDecode(XmlFunctions.gsXMLDecrypt(xmlNode.selectSingleNode("ExportSecret").text, "<export-secret-key>"));
            String sExportDate = xmlNode.selectSingleNode("ExportDateTime").text;
            String sExportTicks = xmlNode.selectSingleNode("ExportTicks").text;
            
            // xmlNode still points at VersionInfos, so it is reset to the root before the report's
            // own columns are read.
            xmlNode = xmlReport.documentElement;
 
            //Smart Report Information
            foreach (dorrador.Sys.Xml.XmlNode n in xmlNode.childNodes())
            {
                // The container elements are handled by the blocks below. Every other direct child
                // of the root becomes one column value of the report row, XML-decoded and keyed by
                // its element name.
                if (n.nodeName == "Formats" || n.nodeName == "Sections" || n.nodeName == "VersionInfos" || n.nodeName == "ShowConditionCombinations" || n.nodeName == "ShowConditions" || n.nodeName == "PageSettings") continue;
                doTemp.set_Prop(n.nodeName, XmlFunctions.gsXMLDecode(n.text));
            }

            // A null or empty sNewReportName keeps the ReportDesc that came from the export.
            if (!String.IsNullOrEmpty(sNewReportName)) doTemp.set_Prop("ReportDesc", sNewReportName);
            // The exported ReportID is overwritten with the freshly allocated one, so the new row
            // never takes the source report's ID.
            doTemp.set_Prop("ReportID", lReportID);
            doTemp.set_Prop("Owner", "*");

            //Speichern...
            sDBFields = String.Empty; sDBValues = String.Empty;
            // The builder receives the collected properties together with a one-row recordset of
            // the target table. It fills sDBFields and sDBValues with the column list and value
            // list for the INSERT below. The same build-then-insert pair repeats for every table
            // in this method.
            if (!DynamicObjectTools.gbBuildInsertExpression(oClientInfo, doTemp, DataMethods.grsGetDBRecordset(oClientInfo, "TOP 1 *", "tdSmartReports", "", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData), String.Empty, ref sDBFields, ref sDBValues))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Importieren. Es konnte kein neuer Bericht importiert werden."));
                return 0;
            }
            // Exactly one affected row counts as success; any other count stops the import with 0.
            if (DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSmartReports (" + sDBFields + ") VALUES (" + sDBValues + ")") != 1)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Importieren. Es konnte kein neuer Bericht erzeugt werden."));
                return 0;
            }

            //Formats...
            xmlNode = xmlReport.documentElement.selectSingleNode("//Formats");
            // Formats must be processed before sections, because field properties translate format
            // references through dictFormatTranslation.
            foreach (dorrador.Sys.Xml.XmlNode nFormat in xmlNode.childNodes())
            {
                doTemp = new DynamicObject();
                dorrador.Sys.Xml.XmlNode nFormatStyles;
                foreach (dorrador.Sys.Xml.XmlNode n in nFormat.childNodes())
                {
                    // The nested FormatStyles list is not a column; its styles are inserted after
                    // their parent format row exists.
                    if (n.nodeName == "FormatStyles") continue;
                    doTemp.set_Prop(n.nodeName, XmlFunctions.gsXMLDecode(n.text));
                }
                // Dictionary.Add throws if the export repeats a FormatID. For example, exported
                // FormatID 3 mapped to the next tdSmartReportFormats ID 870 is stored here as 3 ->
                // 870.
                dictFormatTranslation.Add(doTemp.get_lProp("FormatID"), RecordID.glGetNextRecordID(oClientInfo, "tdSmartReportFormats"));

                doTemp.set_Prop("ReportID", lReportID);
                // The lookup still reads the exported FormatID from doTemp, then overwrites it
                // with the new ID.
                doTemp.set_Prop("FormatID", dictFormatTranslation[doTemp.get_lProp("FormatID")]);

                //Speichern...
                sDBFields = String.Empty; sDBValues = String.Empty;
                if (!DynamicObjectTools.gbBuildInsertExpression(oClientInfo, doTemp, DataMethods.grsGetDBRecordset(oClientInfo, "TOP 1 *", "tdSmartReportFormats", "", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData), String.Empty, ref sDBFields, ref sDBValues))
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Importieren. Ein Format konnte nicht importiert werden."));
                    return 0;
                }
                if (DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSmartReportFormats (" + sDBFields + ") VALUES (" + sDBValues + ")") != 1)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Importieren. Ein Format konnte nicht erzeugt werden."));
                    return 0;
                }

                //FormatStyles...
                nFormatStyles = nFormat.selectSingleNode("FormatStyles");
                // The styles keep their other exported values; only FormatID is rewritten below.
                foreach (dorrador.Sys.Xml.XmlNode nFormatStyle in nFormatStyles.childNodes())
                {
                    doTemp = new DynamicObject();
                    foreach (dorrador.Sys.Xml.XmlNode n in nFormatStyle.childNodes())
                        doTemp.set_Prop(n.nodeName, XmlFunctions.gsXMLDecode(n.text));

                    // Each style carries its own exported FormatID. An ID with no entry in
                    // dictFormatTranslation makes the indexer throw KeyNotFoundException.
                    doTemp.set_Prop("FormatID", dictFormatTranslation[doTemp.get_lProp("FormatID")]);

                    //Speichern...
                    sDBFields = String.Empty; sDBValues = String.Empty;
                    if (!DynamicObjectTools.gbBuildInsertExpression(oClientInfo, doTemp, DataMethods.grsGetDBRecordset(oClientInfo, "TOP 1 *", "tdSmartReportFormatStyles", "", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData), String.Empty, ref sDBFields, ref sDBValues))
                    {
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Importieren. Ein Formatstyle konnte nicht importiert werden."));
                        return 0;
                    }
                    if (DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSmartReportFormatStyles (" + sDBFields + ") VALUES (" + sDBValues + ")") != 1)
                    {
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Importieren. Ein Formatstyle konnte nicht erzeugt werden."));
                        return 0;
                    }
                }

            }

            //PageSettings...
            doTemp = new DynamicObject();
            // Page settings form a single row. It gets the new ReportID and a new SettingID and is
            // inserted before any conditions or sections.
            xmlNode = xmlReport.documentElement.selectSingleNode("//PageSettings");
            foreach (dorrador.Sys.Xml.XmlNode n in xmlNode.childNodes())
                doTemp.set_Prop(n.nodeName, XmlFunctions.gsXMLDecode(n.text));

            doTemp.set_Prop("ReportID", lReportID);
            doTemp.set_Prop("SettingID", RecordID.glGetNextRecordID(oClientInfo, "tdSmartReportPageSettings"));

            //Speichern...
            sDBFields = String.Empty; sDBValues = String.Empty;
            if (!DynamicObjectTools.gbBuildInsertExpression(oClientInfo, doTemp, DataMethods.grsGetDBRecordset(oClientInfo, "TOP 1 *", "tdSmartReportPageSettings", "", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData), String.Empty, ref sDBFields, ref sDBValues))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Importieren. Die Standard Seiteneinstellungen konnten nicht importiert werden."));
                return 0;
            }
            if (DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSmartReportPageSettings (" + sDBFields + ") VALUES (" + sDBValues + ")") != 1)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Importieren. Die Standard Seiteneinstellungen konnten nicht erzeugt werden."));
                return 0;
            }

            //Anzeigebedingungen
            doTemp = new DynamicObject();
            // ShowConditions is optional; without it no condition rows are written and
            // dictShowConditionTranslation stays empty.
            xmlNode = xmlReport.documentElement.selectSingleNode("//ShowConditions");
            if (xmlNode != null)
            {
                foreach (dorrador.Sys.Xml.XmlNode nCondition in xmlNode.childNodes())
                {
                    doTemp = new DynamicObject();
                    foreach (dorrador.Sys.Xml.XmlNode n in nCondition.childNodes())
                        doTemp.set_Prop(n.nodeName, XmlFunctions.gsXMLDecode(n.text));

                    // Condition IDs come from
                    // SmartReportTools.ShowConditions.glGetNextShowConditionID rather than
                    // RecordID. A repeated exported ConditionID makes Add throw.
                    dictShowConditionTranslation.Add(doTemp.get_lProp("ConditionID"), SmartReportTools.ShowConditions.glGetNextShowConditionID(oClientInfo));
                    doTemp.set_Prop("ReportID", lReportID);
                    doTemp.set_Prop("ConditionID", dictShowConditionTranslation[doTemp.get_lProp("ConditionID")]);

                    //Speichern...
                    sDBFields = String.Empty; sDBValues = String.Empty;
                    if (!DynamicObjectTools.gbBuildInsertExpression(oClientInfo, doTemp, DataMethods.grsGetDBRecordset(oClientInfo, "TOP 1 *", "tdSmartReportShowConditions", "", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData), String.Empty, ref sDBFields, ref sDBValues))
                    {
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Importieren. Die Anzeigebedingungen konnten nicht importiert werden."));
                        return 0;
                    }
                    if (DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSmartReportShowConditions (" + sDBFields + ") VALUES (" + sDBValues + ")") != 1)
                    {
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Importieren. Eine Anzeigebedingungen konnten nicht erzeugt werden."));
                        return 0;
                    }

                }
            }

            //Anzeigebedingungen
            doTemp = new DynamicObject();
            // Combinations are read after all conditions so that both of their condition
            // references can be translated.
            xmlNode = xmlReport.documentElement.selectSingleNode("//ShowConditionCombinations");
            if (xmlNode != null)
            {
                foreach (dorrador.Sys.Xml.XmlNode nCombination in xmlNode.childNodes())
                {
                    doTemp = new DynamicObject();
                    foreach (dorrador.Sys.Xml.XmlNode n in nCombination.childNodes())
                        doTemp.set_Prop(n.nodeName, XmlFunctions.gsXMLDecode(n.text));

                    // ConditionID must name a condition imported above, or the indexer throws.
                    // CombinationConditionID is translated only when it is known; any other value,
                    // for example 0, is stored unchanged.
                    doTemp.set_Prop("ConditionID", dictShowConditionTranslation[doTemp.get_lProp("ConditionID")]);
                    if (dictShowConditionTranslation.ContainsKey(doTemp.get_lProp("CombinationConditionID")))
                        doTemp.set_Prop("CombinationConditionID", dictShowConditionTranslation[doTemp.get_lProp("CombinationConditionID")]);

                    //Speichern...
                    sDBFields = String.Empty; sDBValues = String.Empty;
                    if (!DynamicObjectTools.gbBuildInsertExpression(oClientInfo, doTemp, DataMethods.grsGetDBRecordset(oClientInfo, "TOP 1 *", "tdSmartReportShowConditionCombinations", "", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData), String.Empty, ref sDBFields, ref sDBValues))
                    {
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Importieren. Die Kombinations-Anzeigebedingungen konnten nicht importiert werden."));
                        return 0;
                    }
                    if (DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSmartReportShowConditionCombinations (" + sDBFields + ") VALUES (" + sDBValues + ")") != 1)
                    {
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Importieren. Eine Kombinations-Anzeigebedingungen konnten nicht erzeugt werden."));
                        return 0;
                    }
                }
            }

            //Sektionen...
            doTemp = new DynamicObject();
            // Sections are processed after formats and conditions, so their own references and
            // their fields' references can already be translated.
            xmlNode = xmlReport.documentElement.selectSingleNode("//Sections");
            foreach (dorrador.Sys.Xml.XmlNode nSection in xmlNode.childNodes())
            {
                doTemp = new DynamicObject();
                dorrador.Sys.Xml.XmlNode nFields;
                foreach (dorrador.Sys.Xml.XmlNode n in nSection.childNodes())
                {
                    // Fields are inserted after their section row, because each field needs the
                    // section's new ID.
                    if (n.nodeName == "Fields") continue;
                    doTemp.set_Prop(n.nodeName, XmlFunctions.gsXMLDecode(n.text));
                }
                // The new SectionID is recorded before the insert, so later sections naming this
                // one as their parent can be translated.
                dictSectionTranlation.Add(doTemp.get_lProp("SectionID"), RecordID.glGetNextRecordID(oClientInfo, "tdSmartReportSections"));

                doTemp.set_Prop("ReportID", lReportID);
                doTemp.set_Prop("SectionID", dictSectionTranlation[doTemp.get_lProp("SectionID")]);
                // A ParentSectionID of 0 or less means no parent and stays unchanged. A positive
                // value must belong to a section that appears earlier in the export, otherwise the
                // indexer throws KeyNotFoundException.
                if (doTemp.get_lProp("ParentSectionID") > 0)
                    doTemp.set_Prop("ParentSectionID", dictSectionTranlation[doTemp.get_lProp("ParentSectionID")]);
                // PageBreakCondition and ShowConditionID are rewritten only when they match an
                // imported condition; other values are kept as exported.
                if (dictShowConditionTranslation.ContainsKey(doTemp.get_lProp("PageBreakCondition")))
                    doTemp.set_Prop("PageBreakCondition", dictShowConditionTranslation[doTemp.get_lProp("PageBreakCondition")]);
                if (dictShowConditionTranslation.ContainsKey(doTemp.get_lProp("ShowConditionID")))
                    doTemp.set_Prop("ShowConditionID", dictShowConditionTranslation[doTemp.get_lProp("ShowConditionID")]);

                //Speichern...
                sDBFields = String.Empty; sDBValues = String.Empty;
                if (!DynamicObjectTools.gbBuildInsertExpression(oClientInfo, doTemp, DataMethods.grsGetDBRecordset(oClientInfo, "TOP 1 *", "tdSmartReportSections", "", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData), String.Empty, ref sDBFields, ref sDBValues))
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Importieren. Eine Sektion konnte nicht importiert werden."));
                    return 0;
                }
                if (DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSmartReportSections (" + sDBFields + ") VALUES (" + sDBValues + ")") != 1)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Importieren. Eine Sektion konnte nicht erzeugt werden."));
                    return 0;
                }

                //Felder...
                nFields = nSection.selectSingleNode("Fields");
                // Every section is expected to contain a Fields element, because its children are
                // enumerated without a null check.
                foreach (dorrador.Sys.Xml.XmlNode nField in nFields.childNodes())
                {
                    doTemp = new DynamicObject();
                    dorrador.Sys.Xml.XmlNode nFieldProperties, nFieldTexts;
                    foreach (dorrador.Sys.Xml.XmlNode n in nField.childNodes())
                    {
                        // Properties and texts are child rows, inserted after the field row below.
                        if (n.nodeName == "FieldProperties" || n.nodeName == "FieldTexts") continue;
                        doTemp.set_Prop(n.nodeName, XmlFunctions.gsXMLDecode(n.text));
                    }
                    // The field's new ID is kept in lFieldID rather than in a dictionary, because
                    // only this field's own properties and texts refer to it.
                    Int32 lFieldID = RecordID.glGetNextRecordID(oClientInfo, "tdSmartReportFields");

                    doTemp.set_Prop("FieldID", lFieldID);
                    // The exported SectionID of the field is translated again here; it must be a
                    // section already inserted by this import.
                    doTemp.set_Prop("SectionID", dictSectionTranlation[doTemp.get_lProp("SectionID")]);
                    doTemp.set_Prop("ReportID", lReportID);
                    // As with sections, a ShowConditionID is rewritten only when it matches an
                    // imported condition.
                    if (dictShowConditionTranslation.ContainsKey(doTemp.get_lProp("ShowConditionID")))
                        doTemp.set_Prop("ShowConditionID", dictShowConditionTranslation[doTemp.get_lProp("ShowConditionID")]);

                    //Speichern...
                    sDBFields = String.Empty; sDBValues = String.Empty;
                    if (!DynamicObjectTools.gbBuildInsertExpression(oClientInfo, doTemp, DataMethods.grsGetDBRecordset(oClientInfo, "TOP 1 *", "tdSmartReportFields", "", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData), String.Empty, ref sDBFields, ref sDBValues))
                    {
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Importieren. Ein Feld konnte nicht importiert werden."));
                        return 0;
                    }
                    if (DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSmartReportFields (" + sDBFields + ") VALUES (" + sDBValues + ")") != 1)
                    {
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Importieren. Ein Feld konnte nicht erzeugt werden."));
                        return 0;
                    }

                    //FieldsProperties...
                    nFieldProperties = nField.selectSingleNode("FieldProperties");
                    foreach (dorrador.Sys.Xml.XmlNode nProp in nFieldProperties.childNodes())
                    {
                        doTemp = new DynamicObject();
                        foreach (dorrador.Sys.Xml.XmlNode n in nProp.childNodes())
                            doTemp.set_Prop(n.nodeName, XmlFunctions.gsXMLDecode(n.text));

                        doTemp.set_Prop("FieldID", lFieldID);
                        // Properties whose uppercased name starts with FORMAT hold a format ID,
                        // except FORMATNUMBER. For example, a property named "Format1" with value
                        // 3 becomes 870, while a FORMATNUMBER value is copied unchanged.
                        if (doTemp.get_sProp("PropertyName", "").ToUpper().StartsWith("FORMAT") && doTemp.get_sProp("PropertyName", "").ToUpper() != "FORMATNUMBER")
                        {
                            // A value that is not an exported FormatID is left as it was.
                            if (dictFormatTranslation.ContainsKey(doTemp.get_lProp("PropertyValue")))
                                doTemp.set_Prop("PropertyValue", dictFormatTranslation[doTemp.get_lProp("PropertyValue")]);
                        }

                        //Speichern...
                        sDBFields = String.Empty; sDBValues = String.Empty;
                        if (!DynamicObjectTools.gbBuildInsertExpression(oClientInfo, doTemp, DataMethods.grsGetDBRecordset(oClientInfo, "TOP 1 *", "tdSmartReportFieldProperties", "", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData), String.Empty, ref sDBFields, ref sDBValues))
                        {
                            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Importieren. Eine Feldeinstellung konnte nicht importiert werden."));
                            return 0;
                        }
                        if (DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSmartReportFieldProperties (" + sDBFields + ") VALUES (" + sDBValues + ")") != 1)
                        {
                            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Importieren. Eine Feldeinstellung konnte nicht erzeugt werden."));
                            return 0;
                        }
                    }

                    //FieldText...
                    nFieldTexts = nField.selectSingleNode("FieldTexts");
                    // FieldTexts may be absent, unlike FieldProperties, which is enumerated
                    // without a check.
                    if (nFieldTexts != null)
                    {
                        foreach (dorrador.Sys.Xml.XmlNode nFieldText in nFieldTexts.childNodes())
                        {
                            doTemp = new DynamicObject();
                            foreach (dorrador.Sys.Xml.XmlNode n in nFieldText.childNodes())
                                doTemp.set_Prop(n.nodeName, XmlFunctions.gsXMLDecode(n.text));

                            doTemp.set_Prop("FieldID", lFieldID);

                            //Speichern...
                            sDBFields = String.Empty; sDBValues = String.Empty;
                            if (!DynamicObjectTools.gbBuildInsertExpression(oClientInfo, doTemp, DataMethods.grsGetDBRecordset(oClientInfo, "TOP 1 *", "tdSmartReportFieldTexts", "", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData), String.Empty, ref sDBFields, ref sDBValues))
                            {
                                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Importieren. Ein Feldtext konnte nicht importiert werden."));
                                return 0;
                            }

                            // we need to replace SectionID numbers in embedded dataland code,
                            // as these are not replaced via xml searching tools!
                            SmartReportTools.FieldTools.gReplaceSectionIdInDatacode(ref sDBValues, 0, ref dictSectionTranlation);

                            // The section-ID rewrite edits the value list text, so it must run
                            // after gbBuildInsertExpression has filled sDBValues and before this
                            // INSERT uses it.
                            if (DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSmartReportFieldTexts (" + sDBFields + ") VALUES (" + sDBValues + ")") != 1)
                            {
                                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Importieren. Ein Feldtext konnte nicht erzeugt werden."));
                                return 0;
                            }
                        }
                    }
                }

            }
            // The new ReportID is returned only after every nested row has been inserted;
            // gbReplaceReportLayout can take it as lNewLayoutReportID.
            return lReportID;
        }

        /// <summary>
        /// Puts the layout of report lNewLayoutReportID under the ID lReplaceReportID. All rows of
        /// lReplaceReportID are deleted, then the six tables with a ReportID column are relabelled
        /// from the new ID to the replaced one. For example, with new 57 and replace 12, the rows
        /// of 12 are removed and the rows of 57 then carry 12, including the tdSmartReports row
        /// itself. Returns false after rolling back if anything throws.
        /// </summary>
        public static Boolean gbReplaceReportLayout(ClientInfo oClientInfo, Int32 lNewLayoutReportID, Int32 lReplaceReportID)
        {
            // Element löschen + ReportID des neuen Reports austauschen
            List<String> lstSourceTables = new List<String>();
            // These tables carry ReportID directly. Styles, combinations, field properties and
            // field texts are reached only through their parent rows, so they follow the relabel
            // without being updated.
            lstSourceTables.Add("tdSmartReports");
            lstSourceTables.Add("tdSmartReportFormats");
            lstSourceTables.Add("tdSmartReportSections");
            lstSourceTables.Add("tdSmartReportFields");
            lstSourceTables.Add("tdSmartReportShowConditions");
            lstSourceTables.Add("tdSmartReportPageSettings");

            // The same parameterised filter serves both the deletes (with lReplaceReportID) and
            // the updates (with lNewLayoutReportID).
            String sWhere = "ReportID=@ReportID";
            // The target ID is an Int32 and is written into the SET clause as text.
            String sUpdateSet = "ReportID=" + lReplaceReportID.ToString();
            // Deletes and updates share one transaction, so the target report is never left empty
            // without its new layout.
            oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
            try
            {
                // The four child-table deletes must come first, because their subqueries find rows
                // through the report's formats, conditions, sections and fields. Once those parent
                // rows are deleted, the subqueries would match nothing.
                QueryParams oQueryParams = new QueryParams("ReportID", lReplaceReportID);
                // delete elements beofre they are deleted with the main table
                DataMethods2.glDBDeletePQ(oClientInfo, "tdSmartReportFormatStyles", "FormatID IN (SELECT FormatID FROM tdSmartReportFormats WHERE ReportID=@ReportID)", oQueryParams);
                DataMethods2.glDBDeletePQ(oClientInfo, "tdSmartReportShowConditionCombinations", "ConditionID IN (SELECT ConditionID FROM tdSmartReportShowConditions WHERE ReportID=@ReportID)", oQueryParams);
                // Field properties and texts are found through fields of the report's sections,
                // not through a ReportID of their own.
                DataMethods2.glDBDeletePQ(oClientInfo, "tdSmartReportFieldProperties", "FieldID IN(SELECT FieldID FROM tdSmartReportFields WHERE SectionID IN (SELECT SectionID FROM tdSmartReportSections WHERE ReportID=@ReportID))", oQueryParams);
                DataMethods2.glDBDeletePQ(oClientInfo, "tdSmartReportFieldTexts", "FieldID IN (SELECT FieldID FROM tdSmartReportFields WHERE SectionID IN (SELECT SectionID FROM tdSmartReportSections WHERE ReportID=@ReportID))", oQueryParams);
                foreach (String sTable in lstSourceTables)
                {
                    // The parent tables are cleared only after all of their dependent rows are
                    // gone.
                    DataMethods2.glDBDeletePQ(oClientInfo, sTable, sWhere, oQueryParams);
                }

                //Ersetze ReportID des "neuen Layouts" mit der alten ReportID
                oQueryParams = new QueryParams("ReportID", lNewLayoutReportID);
                // The update runs only after the deletes, so the relabelled rows do not sit beside
                // the old rows of the same ReportID.
                foreach (String sTable in lstSourceTables)
                {
                    DataMethods2.glDBUpdatePQ(oClientInfo, sTable, sUpdateSet, sWhere, oQueryParams);
                }

            }
            catch (Exception)
            {
                // Any exception undoes all deletes and updates made so far, and the caller gets
                // false.
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                return false;
            }

            // The commit is reached only when every delete and update has completed without
            // throwing.
            oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
            return true;
        }
    }
}
