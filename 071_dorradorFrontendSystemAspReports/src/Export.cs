/*
 * Serializes one smart report into an XML-style text document by reading its rows from several
 * database tables and writing every column as an element named after the column. A version block
 * comes first; it holds an export version, timestamps and an encrypted secret built from the
 * report ID and the client's session details. After it come the report's own columns, then page
 * settings, show conditions, condition combinations, sections with their fields, and formats with
 * their styles. Fields and formats each run one extra query per parent row, keyed by that row's
 * ID. If the permission check fails, an error is added to the client's error list and an empty
 * string is returned.
 */
namespace dorrador.FrontendSystem.AspReports
{
    using System;
    using dorrador.Sys.Data;
    using PublicEnums = dorrador.Sys.Data.PublicEnums;
    using dorrador.Sys.Main;
    using dorrador.Sys.Tools;
    using dorrador.Sys.Xml;
    using static SmartReportTools;

    /// <summary>
    /// Holds only static methods and keeps no state, so all context comes in through the ClientInfo
    /// argument.
    /// </summary>
    public class Export
    {
        /// <summary>
        /// Public entry point that always checks write permission before exporting, by delegating
        /// with bIgnorePermissions set to false.
        /// </summary>
        public static string gsGetSmartReportExport(ClientInfo oClientInfo, int lReportID)
        {
            return gsGetSmartReportExport(oClientInfo, lReportID, false);
        }

        /// <summary>
        /// Internal overload whose bIgnorePermissions flag lets callers in the same assembly skip
        /// the permission check. When the check is skipped or passes, the result always starts with
        /// "&lt;SmartReport&gt;" and ends with "&lt;/SmartReport&gt;", even if the report ID
        /// matches no rows.
        /// </summary>
        internal static string gsGetSmartReportExport(ClientInfo oClientInfo, int lReportID, bool bIgnorePermissions)
        {
            // Exporting requires WritePermission, not just read access. The check is
            // short-circuited, so it never runs when bIgnorePermissions is true.
            if (!bIgnorePermissions && !Permissions.gbCheckPermission(oClientInfo, lReportID, Permissions.SmartReportPermissions.WritePermission, ""))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Sie sind nicht berechtigt diesen Smart Report zu exportieren."));
                // An empty string signals refusal. Callers must read oClientInfo.oErrors to tell
                // this apart from a successful export.
                return string.Empty;
            }
            // All output is appended to this single buffer in document order, and its string is
            // returned once at the end.
            FastString mstrExport = new FastString();
            mstrExport.bAppend("<SmartReport>" + StringFunctions.vbCrLf());
            // Plain text for the secret: the fixed salt, then the report ID, database name,
            // database version, current user, web root name and system version, each followed by
            // ";". For report 42 it begins with the salt and then "42;". It ties the export to the
            // session that produced it.
            string sExportSecretInfos = "<EXPORT_SECRET_SALT>" + lReportID.ToString() + ";" + oClientInfo.oClientProperties.get_sCurrentDatabase(false) + ";" + oClientInfo.oClientProperties.lDatabaseVersion.ToString() + ";" + oClientInfo.oClientProperties.sCurrentUser + ";" + SysOptions.get_sWebRootName(oClientInfo.bSSLRequest, oClientInfo.sAppName) + ";" + SysOptions.sVersion + ";";
            mstrExport.bAppend("<VersionInfos>" + StringFunctions.vbCrLf());
            mstrExport.bAppend("<ExportVersion>100</ExportVersion>" + StringFunctions.vbCrLf());
            // The readable timestamp and the tick count come from two separate DateTime.Now reads.
            mstrExport.bAppend("<ExportDateTime>" + DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss") + "</ExportDateTime>" + StringFunctions.vbCrLf());
            mstrExport.bAppend("<ExportTicks>" + DateTime.Now.Ticks.ToString() + "</ExportTicks>" + StringFunctions.vbCrLf());
            // The secret is encrypted with a fixed key string and then XML-encoded, so the
            // ciphertext can sit inside an element.
            mstrExport.bAppend("<ExportSecret>" + XmlFunctions.gsXMLEncode(XmlFunctions.gsXMLEncrypt(sExportSecretInfos, "<EXPORT_SECRET_KEY>")) + "</ExportSecret>" + StringFunctions.vbCrLf());
            mstrExport.bAppend("</VersionInfos>" + StringFunctions.vbCrLf());
            // Each column of the report row is written directly under SmartReport with no wrapping
            // element. For a column Name, the output is "<Name>", the gsXMLEncode'd value,
            // "</Name>" and a line break. Tag names are the raw column names and are not encoded.
            Recordset rsReport = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSmartReports", "ReportID=" + lReportID.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rsReport.EOF)
            {
                foreach (Field oField in rsReport.Fields)
                {
                    mstrExport.bAppend("<" + oField.Name + ">");
                    mstrExport.bAppend(XmlFunctions.gsXMLEncode(rsReport[oField.Name].sValue));
                    mstrExport.bAppend("</" + oField.Name + ">");
                    mstrExport.bAppend(StringFunctions.vbCrLf());
                }
                rsReport.MoveNext();
            }
            // Page settings rows are written flat inside PageSettings with no element per row. If
            // there are several rows, their columns simply follow one another.
            mstrExport.bAppend("<PageSettings>" + StringFunctions.vbCrLf());
            rsReport = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSmartREportPageSettings", "ReportID=" + lReportID.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rsReport.EOF)
            {
                foreach (Field oField in rsReport.Fields)
                {
                    mstrExport.bAppend("<" + oField.Name + ">");
                    mstrExport.bAppend(XmlFunctions.gsXMLEncode(rsReport[oField.Name].sValue));
                    mstrExport.bAppend("</" + oField.Name + ">");
                    mstrExport.bAppend(StringFunctions.vbCrLf());
                }
                rsReport.MoveNext();
            }
            mstrExport.bAppend("</PageSettings>" + StringFunctions.vbCrLf());
            mstrExport.bAppend("<ShowConditions>" + StringFunctions.vbCrLf());
            // Only conditions whose ConditionType is not 0 are exported. Each one gets its own
            // ShowCondition wrapper.
            rsReport = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSmartReportShowConditions", "ConditionType <> 0 AND ReportID=" + lReportID.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rsReport.EOF)
            {
                mstrExport.bAppend("<ShowCondition>" + StringFunctions.vbCrLf());
                foreach (Field oField in rsReport.Fields)
                {
                    mstrExport.bAppend("<" + oField.Name + ">");
                    mstrExport.bAppend(XmlFunctions.gsXMLEncode(rsReport[oField.Name].sValue));
                    mstrExport.bAppend("</" + oField.Name + ">");
                    mstrExport.bAppend(StringFunctions.vbCrLf());
                }
                mstrExport.bAppend("</ShowCondition>" + StringFunctions.vbCrLf());
                rsReport.MoveNext();
            }
            mstrExport.bAppend("</ShowConditions>" + StringFunctions.vbCrLf());
            mstrExport.bAppend("<ShowConditionCombinations>" + StringFunctions.vbCrLf());
            // Combinations have no report filter of their own here. They are found through an
            // inner join on ConditionID to conditions of this report. The select list is only C.*,
            // so only combination columns are written, and this join does not apply the
            // ConditionType filter.
            rsReport = DataMethods.grsGetDBRecordset(oClientInfo, "C.*", "tdSmartReportShowConditionCombinations C INNER JOIN tdSmartReportShowConditions S ON S.ConditionID=C.ConditionID", "S.ReportID=" + lReportID.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rsReport.EOF)
            {
                mstrExport.bAppend("<ShowConditionCombination>" + StringFunctions.vbCrLf());
                foreach (Field oField in rsReport.Fields)
                {
                    mstrExport.bAppend("<" + oField.Name + ">");
                    mstrExport.bAppend(XmlFunctions.gsXMLEncode(rsReport[oField.Name].sValue));
                    mstrExport.bAppend("</" + oField.Name + ">");
                    mstrExport.bAppend(StringFunctions.vbCrLf());
                }
                mstrExport.bAppend("</ShowConditionCombination>" + StringFunctions.vbCrLf());
                rsReport.MoveNext();
            }
            mstrExport.bAppend("</ShowConditionCombinations>" + StringFunctions.vbCrLf());
            mstrExport.bAppend("<Sections>" + StringFunctions.vbCrLf());
            // Each section is written with its columns, followed by a Fields block. That block is
            // filled by a query keyed on the current row's SectionID, so it must run before
            // rsReport.MoveNext.
            rsReport = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSmartReportSections", "ReportID=" + lReportID.ToString(), "", "ParentSectionID", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rsReport.EOF)
            {
                Recordset rsReport2;
                mstrExport.bAppend("<Section>" + StringFunctions.vbCrLf());
                foreach (Field oField in rsReport.Fields)
                {
                    mstrExport.bAppend("<" + oField.Name + ">");
                    mstrExport.bAppend(XmlFunctions.gsXMLEncode(rsReport[oField.Name].sValue));
                    mstrExport.bAppend("</" + oField.Name + ">");
                    mstrExport.bAppend(StringFunctions.vbCrLf());
                }
                mstrExport.bAppend("<Fields>" + StringFunctions.vbCrLf());
                // One query per section. Its SectionID comes from lValue on the outer recordset's
                // current row.
                rsReport2 = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSmartReportFields", "SectionID=" + rsReport["SectionID"].lValue.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                while (!rsReport2.EOF)
                {
                    // These two recordsets are declared per field row, and each holds the child
                    // rows of the current field.
                    Recordset rsReport3;
                    Recordset rsReport4;
                    mstrExport.bAppend("<Field>" + StringFunctions.vbCrLf());
                    foreach (Field oField in rsReport2.Fields)
                    {
                        mstrExport.bAppend("<" + oField.Name + ">");
                        mstrExport.bAppend(XmlFunctions.gsXMLEncode(rsReport2[oField.Name].sValue));
                        mstrExport.bAppend("</" + oField.Name + ">");
                        mstrExport.bAppend(StringFunctions.vbCrLf());
                    }
                    mstrExport.bAppend("<FieldProperties>" + StringFunctions.vbCrLf());
                    // Properties and texts are both looked up by the current field's FieldID, so
                    // each field row triggers two more queries. A section with 3 fields therefore
                    // costs 1 + 3 × 2 = 7 queries.
                    rsReport3 = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSmartReportFieldProperties", "FieldID=" + rsReport2["FieldID"].lValue.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    while (!rsReport3.EOF)
                    {
                        mstrExport.bAppend("<FieldProperty>" + StringFunctions.vbCrLf());
                        foreach (Field oField in rsReport3.Fields)
                        {
                            mstrExport.bAppend("<" + oField.Name + ">");
                            mstrExport.bAppend(XmlFunctions.gsXMLEncode(rsReport3[oField.Name].sValue));
                            mstrExport.bAppend("</" + oField.Name + ">");
                            mstrExport.bAppend(StringFunctions.vbCrLf());
                        }
                        mstrExport.bAppend("</FieldProperty>" + StringFunctions.vbCrLf());
                        rsReport3.MoveNext();
                    }
                    mstrExport.bAppend("</FieldProperties>" + StringFunctions.vbCrLf());
                    // Field texts follow the properties inside the same Field element. The order
                    // Field columns, FieldProperties, FieldTexts holds for every field.
                    mstrExport.bAppend("<FieldTexts>" + StringFunctions.vbCrLf());
                    rsReport4 = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSmartReportFieldTexts", "FieldID=" + rsReport2["FieldID"].lValue.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    while (!rsReport4.EOF)
                    {
                        mstrExport.bAppend("<FieldText>" + StringFunctions.vbCrLf());
                        foreach (Field oField in rsReport4.Fields)
                        {
                            mstrExport.bAppend("<" + oField.Name + ">");
                            mstrExport.bAppend(XmlFunctions.gsXMLEncode(rsReport4[oField.Name].sValue));
                            mstrExport.bAppend("</" + oField.Name + ">");
                            mstrExport.bAppend(StringFunctions.vbCrLf());
                        }
                        mstrExport.bAppend("</FieldText>" + StringFunctions.vbCrLf());
                        rsReport4.MoveNext();
                    }
                    mstrExport.bAppend("</FieldTexts>" + StringFunctions.vbCrLf());
                    mstrExport.bAppend("</Field>" + StringFunctions.vbCrLf());
                    rsReport2.MoveNext();
                }
                mstrExport.bAppend("</Fields>" + StringFunctions.vbCrLf());
                mstrExport.bAppend("</Section>" + StringFunctions.vbCrLf());
                rsReport.MoveNext();
            }
            mstrExport.bAppend("</Sections>" + StringFunctions.vbCrLf());
            mstrExport.bAppend("<Formats>" + StringFunctions.vbCrLf());
            // Formats repeat the nested pattern used for sections: format columns first, then a
            // FormatStyles block from a per-format query on FormatID.
            rsReport = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSmartReportFormats", "ReportID=" + lReportID.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rsReport.EOF)
            {
                Recordset rsReport5;
                mstrExport.bAppend("<Format>" + StringFunctions.vbCrLf());
                foreach (Field oField in rsReport.Fields)
                {
                    mstrExport.bAppend("<" + oField.Name + ">");
                    mstrExport.bAppend(XmlFunctions.gsXMLEncode(rsReport[oField.Name].sValue));
                    mstrExport.bAppend("</" + oField.Name + ">");
                    mstrExport.bAppend(StringFunctions.vbCrLf());
                }
                mstrExport.bAppend("<FormatStyles>" + StringFunctions.vbCrLf());
                // Styles are read for the format the outer recordset is on. rsReport.MoveNext only
                // runs after this inner loop has finished.
                rsReport5 = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSmartReportFormatStyles", "FormatID=" + rsReport["FormatID"].lValue.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                while (!rsReport5.EOF)
                {
                    mstrExport.bAppend("<FormatStyle>" + StringFunctions.vbCrLf());
                    foreach (Field oField in rsReport5.Fields)
                    {
                        mstrExport.bAppend("<" + oField.Name + ">");
                        mstrExport.bAppend(XmlFunctions.gsXMLEncode(rsReport5[oField.Name].sValue));
                        mstrExport.bAppend("</" + oField.Name + ">");
                        mstrExport.bAppend(StringFunctions.vbCrLf());
                    }
                    mstrExport.bAppend("</FormatStyle>" + StringFunctions.vbCrLf());
                    rsReport5.MoveNext();
                }
                mstrExport.bAppend("</FormatStyles>" + StringFunctions.vbCrLf());
                mstrExport.bAppend("</Format>" + StringFunctions.vbCrLf());
                rsReport.MoveNext();
            }
            // The closing tags here complete the nesting that each block opened earlier in the
            // method.
            mstrExport.bAppend("</Formats>" + StringFunctions.vbCrLf());
            mstrExport.bAppend("</SmartReport>" + StringFunctions.vbCrLf());
            // The returned string holds the whole document.
            return mstrExport.sString;
        }
    }
}
