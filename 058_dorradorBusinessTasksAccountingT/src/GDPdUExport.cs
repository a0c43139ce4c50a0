/*
 * Builds an archive of configured database tables for a period range and stores it in
 * tdGDPdUExport. bCreateExport drives everything: it checks the period bounds and turns them into
 * dates and a list of period IDs. bPrepareFiles then writes one semicolon-delimited CSV per
 * enabled export table, plus an index.xml describing tables, columns and relations, into a
 * temporary folder. bCreateArchiv zips that folder and bWriteToDatabase saves the zip. A single
 * GDPdUExportParams instance, passed by ref, carries the caller's inputs and collects the derived
 * dates, period IDs, zip bytes and size between these steps.
 */
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.Zip;
using System;
using System.Collections.Generic;
using System.IO;

namespace dorrador.BusinessTasks.Accounting.Tools
{
    public class GDPdUExport
    {
        /// <summary>
        /// Written into sPathTEMP after all CSV files, and picked up by the archive filter because
        /// of its .xml extension.
        /// </summary>
        private const string sFileNameIndexXML = "index.xml";

        /// <summary>
        /// The caller fills the paths, names, period bounds and filters. bCreateExport fills
        /// dtPeriodFromDate, dtPeriodToDate, sPeriodIDList, abZIPBytes and lZIPSize.
        /// </summary>
        public class GDPdUExportParams
        {
            /// <summary>
            /// File names are appended to this path by plain string concatenation, so it has to end
            /// with a directory separator.
            /// </summary>
            public string sPathTEMP;
            public string sDTDFileName = "gdpdu-01-08-2002.dtd";
            /// <summary>
            /// Folder the DTD is copied from when sPathTEMP does not already contain it; it is
            /// concatenated with sDTDFileName the same way.
            /// </summary>
            public string sDTDPath;
            /// <summary>
            /// Prefix of the DOCTYPE system id, which is removed again from the text written to
            /// index.xml.
            /// </summary>
            public string sDTDPath_HTTP;
            /// <summary>
            /// Created inside sPathTEMP by bCreateArchiv and stored as ExportFileName.
            /// </summary>
            public string sZIPName;
            public byte[] abZIPBytes;
            /// <summary>
            /// Set from abZIPBytes.Length; bWriteToDatabase stores nothing unless it is greater
            /// than 0.
            /// </summary>
            public int lZIPSize;
            public string sExportName;
            public string sExportVersion;

            public string sPeriodFrom;
            public string sPeriodTo;
            /// <summary>
            /// Comma-separated period values from tdPeriods; bCreateExport appends to whatever it
            /// already holds and sets "0" when no row matched, so the IN lists built later are
            /// never empty.
            /// </summary>
            public string sPeriodIDList;
            public DateTime dtPeriodFromDate;
            public DateTime dtPeriodToDate;
            /// <summary>
            /// Comma-separated group IDs, filtered through sGetIDList before use in the table
            /// query.
            /// </summary>
            public string sExportGroups = "-1";
            /// <summary>
            /// -1 adds no division conditions; any other value adds "= value" wherever a
            /// DivisionColumn is configured, and it is stored as is in the export row.
            /// </summary>
            public int lDevisionNr = -1;
            public bool bContainsHeader;
            /// <summary>
            /// Decimal places used to round Number fields and, when not 0, written as Accuracy in
            /// the index.
            /// </summary>
            public int lValueDecimals;
        }

        /// <summary>
        /// Values of one tdGDPdUExportTable row, plus bHasColumns, which mGetColumnDefinition sets.
        /// </summary>
        private class GDPdUTableNodeParams
        {
            public int lExportTableID;
            public string sName;
            public string sDescription;
            public string sTable;
            public string sURL;
            /// <summary>
            /// True only when at least one enabled column row exists; otherwise the table gets
            /// neither an index entry nor a CSV file.
            /// </summary>
            public bool bHasColumns;
            public string sValidityFrom;
            public string sValidityTo;
            /// <summary>
            /// Required when SQLFilter is set, because that filter is applied as "Table.IndexColumn
            /// IN (filter)".
            /// </summary>
            public string sDBIndexColumn;
        }

        /// <summary>
        /// mGetColumnDefinition uses one instance for all columns and overwrites its fields for
        /// each one.
        /// </summary>
        private class GDPdUColumnNodeParams
        {
            public string sName;
            public string sDescription;
            public DataTypeFunctions.wfEnumDataTypes wfDataType;
            public int lMaxLength;
        }

        /// <summary>
        /// Returns false with a message in oClientInfo.oErrors on empty bounds, on a failed period
        /// lookup, or on any failure while preparing, zipping or storing; returns true only after
        /// the zip is saved.
        /// </summary>
        public static bool bCreateExport(ClientInfo oClientInfo, ref GDPdUExportParams oGDPdUExportParams)
        {
            if (oGDPdUExportParams.sPeriodFrom.bIsNullOrEmpty())
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie eine Von-Periode an."));
                return false;
            }
            else if (oGDPdUExportParams.sPeriodTo.bIsNullOrEmpty())
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie eine Bis-Periode an."));
                return false;
            }

            try
            {
                // Both bounds are converted to int and then to dates; the calls differ only in the
                // last flag. The dates become the Validity range of every table in the index.
                oGDPdUExportParams.dtPeriodFromDate = Sys.Main.Period.gdtPeriod2Date(oClientInfo, DataTypeFunctions.glCInt(oGDPdUExportParams.sPeriodFrom), true);
                oGDPdUExportParams.dtPeriodToDate = Sys.Main.Period.gdtPeriod2Date(oClientInfo, DataTypeFunctions.glCInt(oGDPdUExportParams.sPeriodTo), false);

                // BETWEEN includes both bounds. If the matching rows hold the values 1, 2 and 3,
                // the list becomes "1, 2, 3".
                Sys.Data.Recordset oRST1 = DataMethods.grsGetDBRecordset(oClientInfo, "Period", "tdPeriods", "Period between " + oGDPdUExportParams.sPeriodFrom.gs2Sql() + " and " + oGDPdUExportParams.sPeriodTo.gs2Sql());
                while (!oRST1.EOF)
                {
                    // Adds the separator before every value except the first.
                    if (oGDPdUExportParams.sPeriodIDList.bIsNotNullOrEmpty())
                        oGDPdUExportParams.sPeriodIDList += ", ";
                    oGDPdUExportParams.sPeriodIDList += oRST1[0].lValue;
                    oRST1.MoveNext();
                }

                if (oGDPdUExportParams.sPeriodIDList.bIsNullOrEmpty())
                    oGDPdUExportParams.sPeriodIDList = "0";
            }
            catch
            {
                // Any exception from the conversion or the query lands here and is reported with
                // the raw inputs.
                oClientInfo.oErrors.bAdd("Angegebene Perioden fehlerhaft / '" + oGDPdUExportParams.sPeriodFrom + "' bis ' " + oGDPdUExportParams.sPeriodTo + "'");
                return false;
            }

            // The three steps depend on each other in this order: files must exist before zipping,
            // and the zip bytes before storing. A false result or an exception stops the chain.
            try
            {
                // The return value is not checked because this method returns true or throws, and
                // the catch below reports the exception.
                bPrepareFiles(oClientInfo, ref oGDPdUExportParams);
                if (!bCreateArchiv(oClientInfo, ref oGDPdUExportParams) || !bWriteToDatabase(oClientInfo, ref oGDPdUExportParams))
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Das Archiv konnte nicht erstellt oder gespeichert werden."));
                    return false;
                }
            }
            catch (Exception e)
            {
                // Configuration errors thrown by bPrepareFiles carry the ExportTableID in their
                // message, so it reaches the user here.
                oClientInfo.oErrors.bAdd(e.Message);
                return false;
            }

            return true;

        }

        /// <summary>
        /// Creates the temporary folder and builds the index skeleton. For each enabled table in
        /// the selected groups it adds a Table element and writes the CSV, then copies the DTD and
        /// writes index.xml. Configuration problems are thrown as exceptions rather than returned.
        /// </summary>
        public static bool bPrepareFiles(ClientInfo oClientInfo, ref GDPdUExportParams oParam)
        {
            Directory.CreateDirectory(oParam.sPathTEMP);

            #region Create Index XML
            // Supplier data comes from the general properties with DivisionNr=0 and FiscalYear=0;
            // the location is assembled as "Street, PostalCode City".
            string sDatabase = DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "(DivisionNr=0 AND FiscalYear=0) AND PropertyName='DatabaseDesc'");
            string sLocation = DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "(DivisionNr=0 AND FiscalYear=0) AND PropertyName='Street'");
            sLocation += ", " + DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "(DivisionNr=0 AND FiscalYear=0) AND PropertyName='PostalCode'");
            sLocation += " " + DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "(DivisionNr=0 AND FiscalYear=0) AND PropertyName='City'");

            string sXML = "<?xml version=\"1.0\" encoding=\"UTF-8\"?>" +
                   "<DataSet>" +
                   "<Version>" + oParam.sExportVersion + "</Version>" +
                   "<DataSupplier>" +
                   "<Name>" + XmlFunctions.gsXMLEncode(sDatabase) + "</Name>" +
                   "<Location>" + XmlFunctions.gsXMLEncode(sLocation) + "</Location>" +
                   "<Comment>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "Datenträgerüberlassung nach GDPdU")) + "</Comment>" +
                   "</DataSupplier>" +
                   "<Media>" +
                   "<Name>Medium 1 von 1</Name>" +
                   "</Media>" +
                   "</DataSet>";

            var oXMLDoc = new XmlDocument();
            oXMLDoc.loadXML(sXML);
            // Root name DataSet, system id made of the HTTP prefix and the DTD name; it is placed
            // after the first child node, the XML declaration.
            var oXMLDocType = oXMLDoc.createDocumentType("DataSet", null, oParam.sDTDPath_HTTP + oParam.sDTDFileName, null);

            oXMLDoc.InsertAfter(oXMLDocType, oXMLDoc.ChildNodes(0));

            // Children of DataSet are Version, DataSupplier and Media, so index 2 is Media and
            // every Table element is appended under it.
            Sys.Xml.XmlNode oXMLDocNoteParent = oXMLDoc.documentElement.childNodes()[2];

            // sGetIDList reduces the group list to integers, and only rows with Enabled=1 are
            // exported.
            var oRST1 = DataMethods.grsGetDBRecordset(oClientInfo, "GDPdUExportTableID, ExportName, ExportDesc, DBTableName, DBTableIndexColumn, ExportFileName, PeriodColumn, DivisionColumn, SQLFilter",
                                                                          "tdGDPdUExportTable",
                                                                          "GDPdUExportGroupID IN ( " + sGetIDList(oParam.sExportGroups) + ") AND Enabled=1");
            while (!oRST1.EOF)
            {
                var oGDPdUTableNodeParams = new GDPdUTableNodeParams();
                oGDPdUTableNodeParams.lExportTableID = oRST1["GDPdUExportTableID"].lValue;
                oGDPdUTableNodeParams.sName = oRST1["ExportName"].sValue;
                oGDPdUTableNodeParams.sTable = oRST1["DBTableName"].sValue;
                oGDPdUTableNodeParams.sDescription = oRST1["ExportDesc"].sValue;
                oGDPdUTableNodeParams.sDBIndexColumn = oRST1["DBTableIndexColumn"].sValue;
                oGDPdUTableNodeParams.sURL = oRST1["ExportFileName"].sValue;
                // The dd.MM.yyyy pattern matches the DD.MM.YYYY Format element that
                // mGetTableDefinition writes.
                oGDPdUTableNodeParams.sValidityFrom = StringFunctions.Format(oParam.dtPeriodFromDate, "dd.MM.yyyy");
                oGDPdUTableNodeParams.sValidityTo = StringFunctions.Format(oParam.dtPeriodToDate, "dd.MM.yyyy");

                // A missing name, table or description aborts the whole export, not just this
                // table.
                if (oGDPdUTableNodeParams.sName.bIsNullOrEmpty())
                    throw new Exception("Konfiguration fehlerhaft: EntityName / ExportTableID=" + oGDPdUTableNodeParams.lExportTableID.ToString());
                if (oGDPdUTableNodeParams.sTable.bIsNullOrEmpty())
                    throw new Exception("Konfiguration fehlerhaft: tsEntities.DBTableName / ExportTableID=" + oGDPdUTableNodeParams.lExportTableID.ToString());
                if (oGDPdUTableNodeParams.sDescription.bIsNullOrEmpty())
                    throw new Exception("Konfiguration fehlerhaft: tsEntities.ItemDescription / ExportTableID=" + oGDPdUTableNodeParams.lExportTableID.ToString());

                // "Journal" becomes "Journal.csv" and "Journal.csv" stays unchanged; the
                // comparison is case-sensitive, so "Journal.CSV" becomes "Journal.CSV.csv".
                if (!oGDPdUTableNodeParams.sURL.EndsWith(".csv"))
                    oGDPdUTableNodeParams.sURL += ".csv";

                var oTableNode = new XmlDocument();
                var sTableColumns = string.Empty;
                List<string> oTableColumnsDescription = null;
                // The full exception is logged, and the one rethrown carries only the table ID.
                try
                {
                    mGetTableDefinition(oClientInfo, oParam, ref oGDPdUTableNodeParams, ref oTableNode, ref sTableColumns, ref oTableColumnsDescription);
                }
                catch (Exception e)
                {
                    oClientInfo.LogSysEvent(e.ToString());
                    throw new Exception("Konfiguration fehlerhaft / ExportTableID=" + oGDPdUTableNodeParams.lExportTableID.ToString());
                }

                #region Append to MetaFile
                if (oGDPdUTableNodeParams.bHasColumns)
                {
                    // ImportNode deep-copies the Table element out of its separate document so it
                    // can be appended to oXMLDoc.
                    oXMLDocNoteParent.appendChild(oXMLDoc.ImportNode(oTableNode.documentElement, true));
                }
                #endregion

                #region Write Export Data
                if (oGDPdUTableNodeParams.bHasColumns)
                {
                    // mGetRelationClausePart appends related tables to this comma-separated list,
                    // joined implicitly through conditions it adds to sSQLClause.
                    var sSQLTable = oGDPdUTableNodeParams.sTable; //Table List
                    var sSQLClause = string.Empty; //Where-Clause
                    mGetRelationClausePart(oClientInfo, oGDPdUTableNodeParams.lExportTableID, oGDPdUTableNodeParams.sTable, oParam.lDevisionNr, oParam.sPeriodIDList, ref sSQLClause, ref sSQLTable);
                    if (oRST1["SQLFilter"].sValue.bIsNotNullOrEmpty())
                    {
                        if (oGDPdUTableNodeParams.sDBIndexColumn.bIsNullOrEmpty())
                            throw new Exception("Konfiguration fehlerhaft: tsEntities.DBIndexField / ExportTableID=" + oGDPdUTableNodeParams.lExportTableID.ToString());

                        // " AND " is added before this filter when the relation part left conditions.
                        if (sSQLClause.bIsNotNullOrEmpty())
                            sSQLClause += " AND ";
                        // The SQLFilter text becomes the contents of IN ( ... ), so it must yield
                        // values of the index column.
                        sSQLClause += oRST1["DBTableName"].sValue + "." + oGDPdUTableNodeParams.sDBIndexColumn + " IN ( " + oRST1["SQLFilter"].sValue + ") ";
                    }

                    // Restricts rows to the period values resolved in bCreateExport.
                    if (oRST1["PeriodColumn"].sValue.bIsNotNullOrEmpty())
                    {
                        if (sSQLClause.bIsNotNullOrEmpty())
                            sSQLClause += " AND ";
                        sSQLClause += oRST1["DBTableName"].sValue + "." + oRST1["PeriodColumn"].sValue + " IN ( " + oParam.sPeriodIDList + ")";
                    }
                    if (oRST1["DivisionColumn"].sValue.bIsNotNullOrEmpty() && oParam.lDevisionNr > -1)
                    {
                        if (sSQLClause.bIsNotNullOrEmpty())
                            sSQLClause += " AND ";
                        sSQLClause += oRST1["DBTableName"].sValue + "." + oRST1["DivisionColumn"].sValue + " = " + oParam.lDevisionNr;
                    }

                    // sTableColumns lists the primary key columns first and then the others, each
                    // qualified with the table name, in the same order as the header names.
                    var oRST2 = DataMethods.grsGetDBRecordset(oClientInfo, sTableColumns, sSQLTable, sSQLClause);

                    var oSB = new System.Text.StringBuilder();
                    // Per-column cache, filled on the first row and keyed by field.Index, telling
                    // whether a value is quoted.
                    bool?[] oNeedStringFormat = new bool?[1000];
                    if (oParam.bContainsHeader && oTableColumnsDescription != null)
                    {
                        oSB.Append(string.Join(";", oTableColumnsDescription));
                        oSB.Append(StringFunctions.vbCrLf());
                    }
                    while (!oRST2.EOF)
                    {
                        foreach (Sys.Data.Field field in oRST2.Fields)
                        {
                            // Date, DateTime, Int and Number values are written bare; every other
                            // type is quoted, with inner double quotes turned into single quotes,
                            // so He said "x" is written as "He said 'x'".
                            if (!oNeedStringFormat[field.Index].HasValue)
                                oNeedStringFormat[field.Index] = field.Type != DataTypeFunctions.wfEnumDataTypes.wfDataTypeDateTime
                                                                    && field.Type != DataTypeFunctions.wfEnumDataTypes.wfDataTypeDate
                                                                    && field.Type != DataTypeFunctions.wfEnumDataTypes.wfDataTypeInt
                                                                    && field.Type != DataTypeFunctions.wfEnumDataTypes.wfDataTypeNumber;

                            if (oNeedStringFormat[field.Index].Value)
                                oSB.Append("\"" + field.sValue.Replace("\"", "'") + "\";");
                            else
                            {
                                string value;
                                // Math.Round uses round-half-to-even by default, so 2.125 with 2
                                // decimals becomes 2.12.
                                if (field.Type == DataTypeFunctions.wfEnumDataTypes.wfDataTypeNumber)
                                    value = DataTypeFunctions.gsCStr(System.Math.Round(field.cValue, oParam.lValueDecimals));
                                else
                                    value = field.sValue;

                                // Every field, the last one included, is followed by a semicolon,
                                // so each line ends with the delimiter.
                                oSB.Append(value + ";");
                            }
                        }

                        oSB.Append(StringFunctions.vbCrLf());

                        oRST2.MoveNext();
                    }

                    // File.WriteAllText overwrites an existing file and writes UTF-8 without a
                    // byte order mark, matching the UTF8 element in the index.
                    File.WriteAllText(oParam.sPathTEMP + oGDPdUTableNodeParams.sURL, oSB.ToString());
                }
                #endregion

                oRST1.MoveNext();
            }

            // The DTD is copied only when it is missing, so a copy already in the folder is kept.
            if (!File.Exists(oParam.sPathTEMP + oParam.sDTDFileName))
                File.Copy(oParam.sDTDPath + oParam.sDTDFileName, oParam.sPathTEMP + oParam.sDTDFileName);
            if (File.Exists(oParam.sPathTEMP + sFileNameIndexXML))
                File.Delete(oParam.sPathTEMP + sFileNameIndexXML);

            // Removing the HTTP prefix leaves the DOCTYPE pointing to the bare DTD file name,
            // which sits next to index.xml in the archive.
            File.WriteAllText(oParam.sPathTEMP + sFileNameIndexXML, StringFunctions.Replace(oXMLDoc.innerXml_Original, oParam.sDTDPath_HTTP, "", true));

            #endregion

            return true;
        }

        /// <summary>
        /// Keeps only entries that parse as integers: " 3, x,5" gives "3, 5", while null or no
        /// valid entry gives "-1". Only numbers therefore reach the group IN clause.
        /// </summary>
        private static string sGetIDList(string sIDList)
        {
            var oIDs = new List<string>();
            foreach (var sID in (sIDList ?? string.Empty).Split(','))
            {
                int lID;
                if (int.TryParse(sID.Trim(), out lID))
                    oIDs.Add(lID.ToString());
            }
            return oIDs.Count > 0 ? string.Join(", ", oIDs) : "-1";
        }

        /// <summary>
        /// Follows the relations from the columns of one export table to their destination tables.
        /// A destination with a filter, period or division condition is added to sSQLTable, and
        /// "(source.col = dest.col) AND (conditions)" is added to sSQLClause. It then recurses into
        /// every destination, with or without conditions, to follow chains of relations. Both
        /// accumulators are passed by ref through all levels.
        /// </summary>
        private static void mGetRelationClausePart(ClientInfo oClientInfo, int lExportTableID, string sTable, int lDevisionNr, string sPeriodIDList, ref string sSQLClause, ref string sSQLTable)
        {
            var oRST2 = DataMethods.grsGetDBRecordset(oClientInfo, "SourceCol.Name as SourceCol, DestCol.Name as DestCol, DestTab.ExportName, DBTableName, DestTab.PeriodColumn, DestTab.DivisionColumn, DestTab.SQLFilter as DestFilter, DestTab.GDPdUExportTableID AS DestTableID",
                                                                                             "tdGDPdUExportTableRelation Relation,tdGDPdUExportColumn SourceCol,tdGDPdUExportColumn DestCol,tdGDPdUExportTable DestTab",
                                                                                             "SourceCol.GDPdUExportTableID=" + lExportTableID + " AND Relation.GDPdUExportColumnID_From=SourceCol.GDPdUExportColumnID AND Relation.GDPdUExportColumnID_To=DestCol.GDPdUExportColumnID AND DestTab.GDPdUExportTableID=DestCol.GDPdUExportTableID");
            while (!oRST2.EOF)
            {
                //SQLFilter
                var sSQLPart = string.Empty;
                // Here the destination filter is applied to the related column DestCol, not to an
                // index column as for the main table.
                if (oRST2["DestFilter"].sValue.bIsNotNullOrEmpty())
                    sSQLPart = oRST2["DBTableName"].sValue + "." + oRST2["DestCol"].sValue + " IN ( " + oRST2["DestFilter"].sValue + ") ";

                //PeriodColumn
                if (oRST2["PeriodColumn"].sValue.bIsNotNullOrEmpty())
                {
                    if (sSQLPart.bIsNotNullOrEmpty())
                        sSQLPart += " AND ";
                    sSQLPart += oRST2["DBTableName"].sValue + "." + oRST2["PeriodColumn"].sValue + " IN ( " + sPeriodIDList + " )";
                }

                //DivisionColumns
                if (oRST2["DivisionColumn"].sValue.bIsNotNullOrEmpty() && lDevisionNr > -1)
                {
                    if (sSQLPart.bIsNotNullOrEmpty())
                        sSQLPart += " AND ";
                    sSQLPart += oRST2["DBTableName"].sValue + "." + oRST2["DivisionColumn"].sValue + " = " + lDevisionNr;
                }

                // Example: Journal.AccountID related to Accounts.ID, Accounts having PeriodColumn
                // Period and the list "5, 6", appends ", Accounts" and "( (
                // Journal.AccountID=Accounts.ID ) AND ( Accounts.Period IN ( 5, 6 ) ) ) ".
                if (sSQLPart.bIsNotNullOrEmpty())
                {
                    sSQLTable += ", " + oRST2["DBTableName"].sValue;
                    if (sSQLClause.bIsNotNullOrEmpty())
                        sSQLClause += " AND ";
                    sSQLClause += "( " +
                                  "( " + sTable + "." + oRST2["SourceCol"].sValue + "=" + oRST2["DBTableName"].sValue + "." + oRST2["DestCol"].sValue + " ) " +
                                  "AND ( " + sSQLPart + " ) " +
                                  ") ";
                }

                // Recurses with the destination table as the new source, so its own relations are
                // joined through its table name.
                mGetRelationClausePart(oClientInfo, oRST2["DestTableID"].lValue, oRST2["DBTableName"].sValue, lDevisionNr, sPeriodIDList, ref sSQLClause, ref sSQLTable);

                oRST2.MoveNext();
            }
        }

        /// <summary>
        /// Zips the files in sPathTEMP whose names end in .dtd, .txt, .csv or .xml into sZIPName,
        /// then reads the zip back into abZIPBytes. On failure, abZIPBytes is set to an empty array
        /// and lZIPSize to 0, so bWriteToDatabase stores nothing.
        /// </summary>
        private static bool bCreateArchiv(ClientInfo oClientInfo, ref GDPdUExportParams oParam)
        {
            if (ZipFunctions.gbCreateZip(oClientInfo, "", oParam.sPathTEMP, ".*\\.(dtd|txt|csv|xml)$", oParam.sZIPName))
            {
                oParam.abZIPBytes = File.ReadAllBytes(oParam.sPathTEMP + oParam.sZIPName);
                oParam.lZIPSize = oParam.abZIPBytes.Length;

                // Errors while deleting are ignored, so the result depends only on the zip having
                // been created and read.
                try { Directory.Delete(oParam.sPathTEMP, true); } catch { }

                return true;
            }
            else
            {
                oParam.abZIPBytes = new byte[0];
                oParam.lZIPSize = 0;

                return false;
            }
        }

        /// <summary>
        /// Takes the next ID for tdGDPdUExport and inserts the metadata row, then writes the zip
        /// into that row by ID in a second statement. Returns false without touching the database
        /// when lZIPSize is 0.
        /// </summary>
        private static bool bWriteToDatabase(ClientInfo oClientInfo, ref GDPdUExportParams oParam)
        {
            if (oParam.lZIPSize > 0)
            {
                var lGDPdUExportID = RecordID.glGetNextRecordID(oClientInfo, "tdGDPdUExport");

                // DivisionNr is stored as -1 when no division was selected.
                DataMethods2.glDBExecute(oClientInfo, $"insert into tdGDPdUExport ( GDPdUExportID, Name, Version, DivisionNr, PeriodFrom, PeriodTo,  ExportFileName, ExportFileSize, CreationUser ) values ({lGDPdUExportID}, " +
                                                                                      $"{DataTools.gsStr2Sql(oParam.sExportName)}, " +
                                                                                      $"{DataTools.gsStr2Sql(oParam.sExportVersion)}, " +
                                                                                      $"{oParam.lDevisionNr}, " +
                                                                                      $"{DataTools.gsStr2Sql(oParam.sPeriodFrom)}, " +
                                                                                      $"{DataTools.gsStr2Sql(oParam.sPeriodTo)}, " +
                                                                                      $"{DataTools.gsStr2Sql(oParam.sZIPName)}, " +
                                                                                      $"{oParam.abZIPBytes.Length}, " +
                                                                                      $"{DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser)})");

                DataMethods2.gbUpdateBinary(oClientInfo, "tdGDPdUExport",
                                                            "ExportFile",
                                                            oParam.abZIPBytes,
                                                            "GDPdUExportID=" + lGDPdUExportID);

                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// Builds the Table element with URL, name, description, validity range and file format.
        /// The format sets UTF-8, a decimal comma, no digit grouping, a start line, a semicolon
        /// delimiter and a double-quote encapsulator. The start line is 2 with a header and 1
        /// without, so readers skip the header line.
        /// </summary>
        private static void mGetTableDefinition(ClientInfo oClientInfo, GDPdUExportParams oParam, ref GDPdUTableNodeParams oTParam, ref XmlDocument oXmlDoc, ref string sTableColumns, ref List<string> oTableColumnsDescription)
        {
            oXmlDoc.loadXML(
                        "<Table>" +
                        "<URL>" + oTParam.sURL + "</URL>" +
                        "<Name>" + oTParam.sName + "</Name>" +
                        "<Description>" + oTParam.sDescription + "</Description>" +
                        "<Validity>" +
                        "<Range>" +
                        "<From>" + oTParam.sValidityFrom + "</From>" +
                        "<To>" + oTParam.sValidityTo + "</To>" +
                        "</Range>" +
                        "<Format>DD.MM.YYYY</Format>" +
                        "</Validity>" +
                        "<UTF8/>" +
                        "<DecimalSymbol>,</DecimalSymbol>" +
                        "<DigitGroupingSymbol></DigitGroupingSymbol>" +
                        "<Range>" +
                        "<From>" + (oParam.bContainsHeader ? "2" : "1") + "</From>" +
                        "</Range>" +
                        "<VariableLength>" +
                        "<ColumnDelimiter>;</ColumnDelimiter>" +
                        "<TextEncapsulator>\"</TextEncapsulator>" +
                        "</VariableLength>" +
                        "</Table>");

            // Column and foreign key elements are appended under the VariableLength element built
            // above.
            mGetColumnDefinition(oClientInfo, oParam, ref oTParam, ref oXmlDoc, ref sTableColumns, ref oTableColumnsDescription);
        }

        /// <summary>
        /// Reads the enabled columns of the table and builds three things in one order: the column
        /// elements of the index, the select list sTableColumns and the header names. Primary key
        /// columns come first as VariablePrimaryKey, then the rest as VariableColumn, followed by
        /// one ForeignKey per relation. oTableColumnsDescription is always replaced with a new
        /// list, while sTableColumns is appended to.
        /// </summary>
        private static void mGetColumnDefinition(ClientInfo oClientInfo, GDPdUExportParams oParam, ref GDPdUTableNodeParams oTabParam, ref XmlDocument oXmlDoc, ref string sTableColumns, ref List<string> oTableColumnsDescription)
        {

            //Column: Get Columns + RelationCols------------------------------------
            Sys.Xml.XmlNode oNode;
            var oColParam = new GDPdUColumnNodeParams();

            oTableColumnsDescription = new List<string>();
            var oRST1 = DataMethods.grsGetDBRecordset(oClientInfo, "Name,NameExport,Description",
                                                                       "tdGDPdUExportColumn",
                                                                       "Enabled=1 AND GDPdUExportTableID=" + oTabParam.lExportTableID);

            // The primary key check below tests each column name against this text with IndexOf.
            var sCols = DataTools.gsGetPrimaryKeyFields(oClientInfo, oTabParam.sTable);

            var oXMLDocNodeParent = oXmlDoc.selectSingleNode("//VariableLength");

            if (!oRST1.EOF)
            {
                // Set as soon as one enabled column row exists; bPrepareFiles then adds the table
                // to the index and writes its CSV.
                oTabParam.bHasColumns = true;
                while (!oRST1.EOF)
                {
                    if (sCols.IndexOf(oRST1["Name"].sValue) > -1)
                    {
                        oNode = oXmlDoc.createElement("VariablePrimaryKey");
                        // Only the field type of this one-row query is used, to pick the element
                        // type in the index.
                        Sys.Data.Recordset oRST2 = DataMethods.grsGetDBRecordset(oClientInfo, "TOP 1 " + oRST1["Name"].sValue, oTabParam.sTable);

                        // NameExport, when set, replaces Name in the index and header, while the
                        // query still selects the column by Name.
                        if (oRST1["NameExport"].sValue.bIsNotNullOrEmpty())
                            oColParam.sName = oRST1["NameExport"].sValue;
                        else
                            oColParam.sName = oRST1["Name"].sValue;
                        oColParam.sDescription = oRST1["Description"].sValue;
                        oColParam.wfDataType = oRST2[0].Type;

                        mGetColumnNode(ref oXmlDoc, ref oNode, oColParam, oParam.lValueDecimals);

                        oXMLDocNodeParent.appendChild(oNode);

                        if (!sTableColumns.bIsNullOrEmpty())
                            sTableColumns += ", ";
                        var tmp = oTabParam.sTable + "." + oRST1["Name"].sValue;
                        sTableColumns += tmp;
                        oTableColumnsDescription.Add(oColParam.sName);
                    }

                    oRST1.MoveNext();
                }

                //VariableKeys kommen wg WHERE synctaktisch vor den VariableColumns
                oRST1.MoveFirst();
                while (!oRST1.EOF)
                {
                    if (sCols.IndexOf(oRST1["Name"].sValue) == -1)
                    {
                        oNode = oXmlDoc.createElement("VariableColumn");
                        var oRST2 = DataMethods.grsGetDBRecordset(oClientInfo, "TOP 1 " + oRST1["Name"].sValue, oTabParam.sTable);

                        if (oRST1["NameExport"].sValue.bIsNotNullOrEmpty())
                            oColParam.sName = oRST1["NameExport"].sValue;
                        else
                            oColParam.sName = oRST1["Name"].sValue;

                        oColParam.sDescription = oRST1["Description"].sValue;
                        oColParam.wfDataType = oRST2[0].Type;

                        mGetColumnNode(ref oXmlDoc, ref oNode, oColParam, oParam.lValueDecimals);

                        oXMLDocNodeParent.appendChild(oNode);

                        if (!sTableColumns.bIsNullOrEmpty())
                            sTableColumns += ", ";
                        var tmp = oTabParam.sTable + "." + oRST1["Name"].sValue;
                        sTableColumns += tmp;
                        oTableColumnsDescription.Add(oColParam.sName);
                    }

                    oRST1.MoveNext();
                }
            }

            // Uses the same relation join as mGetRelationClausePart, but reads only the source
            // column name and the destination ExportName.
            var oRST3 = DataMethods.grsGetDBRecordset(oClientInfo, "SourceCol.Name, DestTab.ExportName, DestTab.PeriodColumn, DestTab.DivisionColumn, DestTab.SQLFilter",
                                                                       "tdGDPdUExportTableRelation Relation, tdGDPdUExportColumn SourceCol, tdGDPdUExportColumn DestCol, tdGDPdUExportTable DestTab",
                                                                       "SourceCol.GDPdUExportTableID=" + oTabParam.lExportTableID + " AND Relation.GDPdUExportColumnID_From = SourceCol.GDPdUExportColumnID AND Relation.GDPdUExportColumnID_To = DestCol.GDPdUExportColumnID AND DestTab.GDPdUExportTableID = DestCol.GDPdUExportTableID");

            while (!oRST3.EOF)
            {
                // lastChild is the ForeignKey just appended, so its Name (source column) and
                // References (destination export name) nest inside it.
                oNode = oXmlDoc.createElement("ForeignKey");
                oXMLDocNodeParent.appendChild(oNode);

                oNode = oXmlDoc.createElement("Name");
                oNode.text = oRST3[0].sValue;
                oXMLDocNodeParent.lastChild().appendChild(oNode);

                oNode = oXmlDoc.createElement("References");
                oNode.text = oRST3[1].sValue;
                oXMLDocNodeParent.lastChild().appendChild(oNode);

                oRST3.MoveNext();
            }
        }

        /// <summary>
        /// Appends Name, Description and one type element to oNode: Int and Number become Numeric,
        /// Date and DateTime become Date, any other type AlphaNumeric. An Accuracy child is added
        /// only for Number with non-zero decimals, so Number with 2 gives
        /// &lt;Numeric&gt;&lt;Accuracy&gt;2&lt;/Accuracy&gt;&lt;/Numeric&gt;, while Int gets a
        /// plain &lt;Numeric/&gt;.
        /// </summary>
        private static void mGetColumnNode(ref XmlDocument oXmlDoc, ref XmlNode oNode, GDPdUColumnNodeParams oColParam, int lValueDecimals)
        {
            Sys.Xml.XmlNode oNewNode = oXmlDoc.createElement("Name");
            oNewNode.text = oColParam.sName;
            oNode.appendChild(oNewNode);

            oNewNode = oXmlDoc.createElement("Description");
            oNewNode.text = oColParam.sDescription;
            oNode.appendChild(oNewNode);

            string sNodeName;
            switch (oColParam.wfDataType)
            {
                case DataTypeFunctions.wfEnumDataTypes.wfDataTypeInt:
                case DataTypeFunctions.wfEnumDataTypes.wfDataTypeNumber:
                    sNodeName = "Numeric";
                    break;
                case DataTypeFunctions.wfEnumDataTypes.wfDataTypeDateTime:
                case DataTypeFunctions.wfEnumDataTypes.wfDataTypeDate:
                    sNodeName = "Date";
                    break;
                default:
                    sNodeName = "AlphaNumeric";
                    break;
            }
            oNewNode = oXmlDoc.createElement(sNodeName);

            oNode.appendChild(oNewNode);

            if (lValueDecimals != 0 && oColParam.wfDataType == DataTypeFunctions.wfEnumDataTypes.wfDataTypeNumber)
            {
                var oNewNode2 = oXmlDoc.createElement("Accuracy");
                oNewNode2.text = lValueDecimals.ToString();
                oNewNode.appendChild(oNewNode2);
            }
        }
    }
}
