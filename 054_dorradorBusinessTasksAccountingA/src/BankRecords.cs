/*
 * Imports bank statements into staging tables and turns them into accounting bookings. Delimited
 * text files are read through stored import templates. camt.053 XML statements are split into one
 * batch per booking period, and single PayPal transactions are inserted one by one. Each of these
 * becomes rows of tdBankAccountImportRecords under a batch. After every insert gbScanInformation
 * clears and re-runs detection (rules, bank data, customer and supplier numbers, invoice numbers
 * and amounts), recording hits in BookingRecognition and open-item link rows. glCreateBookings
 * later turns a batch's unbooked rows into session positions and writes each position ID back.
 * SysEvents hooks are raised at each stage, and the class keeps no state of its own.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml.Serialization;
using dorrador.BusinessTasks.Accounting.Konfipay;
using dorrador.BusinessTasks.Accounting.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.FileObjects;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Accounting.AccountingImport
{
    /// <summary>
    /// All members are static and the only field is the table-name constant, so every call works
    /// purely through ClientInfo and the database rows it reads and writes.
    /// </summary>
    public class BankRecords
    {
        /// <summary>
        /// Name of the staging table that holds one row per imported bank movement; every insert,
        /// scan update and link deletion in this class addresses it, keyed by BankRecordID.
        /// </summary>
        const string sBankAccountImportRecords = "tdBankAccountImportRecords";

        /// <summary>
        /// Values compared with the Flag column of an import record; mAddPosition marks the session
        /// position for review when a record carries Error.
        /// </summary>
        public enum wfEnumFlags
        {
            None,
            Error
        }
        /// <summary>
        /// Convenience overload: the statement name doubles as document number and no booking
        /// session is attached. The batch ID produced by the full gbImport is written into this
        /// method's own parameter copy, so the caller does not receive it.
        /// </summary>
        public static bool gbImport(ClientInfo oClientInfo, string sFile, int lBankAccountID, int lImportFormat, int lBankRecordBatchID, string sStatementName, DateTime dtStatementDate)
        {
            return gbImport(oClientInfo, sFile, lBankAccountID, lImportFormat, ref lBankRecordBatchID, sStatementName, dtStatementDate, sStatementName, 0);
        }
        /// <summary>
        /// Same as the first overload but with an explicit document number; the created batch ID
        /// likewise stays local to this call.
        /// </summary>
        public static bool gbImport(ClientInfo oClientInfo, string sFile, int lBankAccountID, int lImportFormat, int lBankRecordBatchID, string sStatementName, DateTime dtStatementDate, string sDocumentNumber)
        {
            return gbImport(oClientInfo, sFile, lBankAccountID, lImportFormat, ref lBankRecordBatchID, sStatementName, dtStatementDate, sDocumentNumber, 0);
        }
        /// <summary>
        /// Overload that hands the created batch ID back through the ref parameter and links the
        /// batch to an existing booking session; the statement name is reused as document number.
        /// </summary>
        public static bool gbImport(ClientInfo oClientInfo, string sFile, int lBankAccountID, int lImportFormat, ref int lBankRecordBatchID, string sStatementName, DateTime dtStatementDate, int lSessionID)
        {
            return gbImport(oClientInfo, sFile, lBankAccountID, lImportFormat, ref lBankRecordBatchID, sStatementName, dtStatementDate, sStatementName, lSessionID);
        }
        /// <summary>
        /// Serialises one import template to XML so it can be read back by glImportFormat. The
        /// Settings element gets one child per selected column of tdImportTemplates, named after
        /// the column, and the Fields element lists the field names in OrderIndex order. Returns an
        /// empty string and records an error when no template has the given ID.
        /// </summary>
        public static string gsExportFormat(ClientInfo oClientInfo, int lFormat)
        {
            // Only these columns are exported; TemplateID is left out because glImportFormat
            // always assigns a fresh one.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "TemplateDesc,Seperator,SeperatorField,ContainsHeader,DecimalSign,TextEncoding,ChangeSign", "tdImportTemplates", "TemplateID=" + lFormat, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (rs.EOF)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler: Das gewählte Format wurde nicht gefunden."));
                return string.Empty;
            }

            XmlDocument xml = new XmlDocument();

            XmlNode template = xml.createElement("Template");
            xml.appendChild(template);

            XmlNode settings = xml.createElement("Settings");
            template.appendChild(settings);

            // Column names become element names, so the Settings children map one-to-one back onto
            // tdImportTemplates columns on import.
            foreach (Field field in rs.Fields)
            {
                XmlNode node = xml.createElement(field.Name);
                node.text = rs[field.Name].sValue;
                settings.appendChild(node);
            }

            XmlNode fields = xml.createElement("Fields");
            template.appendChild(fields);

            // Ordered by OrderIndex so the position of each FieldName element encodes its column
            // position in the text file; glImportFormat renumbers the accepted ones 1..n in
            // document order.
            Recordset fs = DataMethods.grsGetDBRecordset(oClientInfo, "FieldName", "tdImportTemplateFields", "TemplateID=" + lFormat, string.Empty, "OrderIndex", PublicEnums.wfEnumDataSources.wfDataSourceData);

            while (!fs.EOF)
            {
                XmlNode field = xml.createElement("FieldName");
                field.text = fs[0].sValue;
                fields.appendChild(field);

                fs.MoveNext();
            }

            return xml.formatedXml;
        }

        /// <summary>
        /// Creates a new import template from an XML file written by gsExportFormat and returns its
        /// new TemplateID, or 0 after adding an error. The file name is resolved inside the
        /// client's import folder by msGetFileName, which throws for names that resolve outside it.
        /// Every child of Template/Settings is copied as a column value, then a new ID, the
        /// BankRecord import type and creation data are added. Field names are accepted only when
        /// they are known bank record import fields or the &lt;EMPTY&gt; placeholder.
        /// </summary>
        public static int glImportFormat(ClientInfo oClientInfo, string sFileName)
        {
            string sFile = msGetFileName(oClientInfo, sFileName);
            string sInput;
            using (TextReader sr = new StreamReader(sFile))
            {
                sInput = sr.ReadToEnd();
            }

            // An empty file is rejected before any XML parsing is attempted.
            if (string.IsNullOrEmpty(sInput))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der Daten."));
                return 0;
            }

            XmlDocument xml = new XmlDocument();
            if (!xml.loadXML(sInput) || xml.documentElement == null)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler: ungültiges Dateiformat."));
                return 0;
            }

            // The XPath is absolute, so the document root must be Template for the settings to be
            // found.
            XmlNode settings = xml.documentElement.selectSingleNode("//Template/Settings");
            if (settings == null)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler: ungültiges Dateiformat."));
                return 0;
            }

            DynamicObject cfg = new DynamicObject();
            foreach (XmlNode node in settings.childNodes())
            {
                // Element text is XML-decoded before use; each element name becomes a column name
                // in the insert built below, so every exported element must still match a column
                // of tdImportTemplates.
                cfg.set_Prop(node.nodeName, XmlFunctions.gsXMLDecode(node.text));
            }

            // A fresh ID overrides any TemplateID present in the file, so the copy never collides
            // with an existing template.
            int lTemplateID = RecordID.glGetNextRecordID(oClientInfo, "tdImportTemplates");
            cfg.set_Prop("TemplateID", lTemplateID);
            cfg.set_Prop("ImportType", "BankRecord");
            cfg.set_Prop("CreationDate", DateTime.Now);
            cfg.set_Prop("CreationUser", oClientInfo.oClientProperties.sCurrentUser);

            // An exported description gets a translated copy suffix, e.g. "Bank CSV" becomes "Bank
            // CSV - Kopie"; without a description the file name without extension is used.
            string sTemplateDesc = cfg.get_sProp("TemplateDesc", "");
            if (string.IsNullOrEmpty(sTemplateDesc))
            {
                cfg.set_Prop("TemplateDesc", System.IO.Path.GetFileNameWithoutExtension(sFileName));
            } else
            {
                cfg.set_Prop("TemplateDesc", sTemplateDesc + " - " + Dictionary.gsTranslate(oClientInfo, "Kopie"));
            }

            string sSQL = DynamicObjectTools.gsBuildInsertExpression(oClientInfo, cfg, "tdImportTemplates");

            if (string.IsNullOrEmpty(sSQL))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler bei Erstellung des Insert Statement."));
                return 0;
            }

            // Exactly one inserted row counts as success; anything else returns 0 before any field
            // row is written.
            if (DataMethods2.glDBExecute(oClientInfo, sSQL) != 1)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern der Daten."));
                return 0;
            }

            XmlNodeList fields = xml.documentElement.selectNodes("//Template/Fields/FieldName");
            if (fields == null)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler: ungültiges Dateiformat."));
                return 0;
            }

            // Whitelist of field names valid for bank record imports; when this table has no rows,
            // no field rows are written and the template ID is still returned.
            Recordset rsFields = DataMethods.grsGetDBRecordset(oClientInfo, "FieldName", "tsImportFields", "ImportType='BankRecord'", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (!rsFields.EOF)
            {
                // Case-insensitive, so a field exported as "reftext" still matches "RefText".
                HashSet<string> fieldNames = new HashSet<string>(StringComparer.InvariantCultureIgnoreCase);
                while (!rsFields.EOF)
                {
                    fieldNames.Add(rsFields[0].sValue);
                    rsFields.MoveNext();
                }
                rsFields.Close();

                // fieldIndex advances only for accepted fields, so OrderIndex stays consecutive:
                // exported fields RefText, Unknown, ValuePayed are stored as RefText=1 and
                // ValuePayed=2.
                int fieldIndex = 0;
                sSQL = "INSERT INTO tdImportTemplateFields (TemplatePosID,FieldName,TemplateID,OrderIndex) ";
                sSQL += "VALUES (@TemplatePosID,@FieldName,@TemplateID,@OrderIndex)";
                // One parameter set serves every field row; TemplateID is fixed here and the other
                // three parameters are supplied again on each pass.
                QueryParams qry = new QueryParams("TemplateID", lTemplateID);

                foreach (XmlNode field in fields)
                {
                    // The <EMPTY> placeholder marks a source column to skip and is accepted
                    // through the equality test even though it is no known field name.
                    if (fieldNames.Contains(field.text) || string.Equals(field.text, "<EMPTY>"))
                    {
                        fieldIndex++;

                        int lTemplatePosID = RecordID.glGetNextRecordID(oClientInfo, "tdImportTemplateFields");
                        qry.AddParamInt("TemplatePosID", lTemplatePosID);
                        qry.AddParamString("FieldName", field.text);
                        qry.AddParamInt("OrderIndex", fieldIndex);
                        if (DataMethods2.glDBExecutePQ(oClientInfo, sSQL, qry) != 1)
                        {
                            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern der Daten."));
                            return 0;
                        }

                        // Removing the accepted name means a field name repeated in the file is
                        // stored only at its first position; <EMPTY> keeps passing through the
                        // equality test, so it can repeat.
                        fieldNames.Remove(field.text);
                    }
                }
            }
            return lTemplateID;
        }

        /// <summary>
        /// Imports a delimited text statement into a new batch and returns true when every line was
        /// stored and scanned. The template supplies separators, header flag, encoding, decimal
        /// sign and sign inversion; field positions come from tdImportTemplateFields ordered by
        /// OrderIndex. Processing stops at the first failing line, and lines already stored stay in
        /// their batch. Once the stream is open, the file is closed and deleted whatever happened,
        /// and the BankRecords/Import after-event receives the batch ID.
        /// </summary>
        public static bool gbImport(ClientInfo oClientInfo, string sFile, int lBankAccountID, int lImportFormat, ref int lBankRecordBatchID, string sStatementName, DateTime dtStatementDate, string sDocumentNumber, int lSessionID)
        {
            FileReader oStream = null;
            Recordset rsIFormat = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdImportTemplates", "TemplateID=" + lImportFormat, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Field definitions are read once for the whole file and rewound for each line by
            // mlInsertRecord.
            Recordset rsIFields = DataMethods.grsGetDBRecordset(oClientInfo, "FieldName,OrderIndex", "tdImportTemplateFields", "TemplateID=" + lImportFormat, "", "OrderIndex", PublicEnums.wfEnumDataSources.wfDataSourceData);
            // The always-false filter returns no rows but carries the column schema of the staging
            // table, which mlInsertRecord uses to trim values and build the insert.
            Recordset rsIRecords = DataMethods.grsGetDBRecordset(oClientInfo, "*", sBankAccountImportRecords, "1=2", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            bool bError = false;
            string sSeperator;
            string sFieldSeperator;
            string sDecimalSign;
            bool bContainsHeader;
            bool bChangeSign;
            int lEncoding;

            if (!rsIFormat.EOF)
            {
                // Stored separator codes are translated into the actual characters, see
                // msGetSeperator and msGetFieldSeperator.
                sSeperator = msGetSeperator(rsIFormat["Seperator"].sValue);
                sFieldSeperator = msGetFieldSeperator(rsIFormat["SeperatorField"].sValue);
                bContainsHeader = rsIFormat["ContainsHeader"].bValue;
                lEncoding = rsIFormat["TextEncoding"].lValue;
                sDecimalSign = rsIFormat["DecimalSign"].sValue;
                bChangeSign = rsIFormat["ChangeSign"].bValue;

            } else
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Unbekanntes Format:") + lImportFormat);
                return false;
            }

            // Opening the stream resolves the name through msGetFileName, which throws for a name
            // outside the import folder; that exception is not caught in this method.
            oStream = moGetTextStream(oClientInfo, sFile, lEncoding);

            if (oStream == null)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bitte wählen Sie Datei aus."));
                return false;
            }

            // The batch is created before the first line is read, so a file without data lines
            // still leaves an empty batch and hands its ID back.
            lBankRecordBatchID = glCreateBatch(oClientInfo, lBankAccountID, sStatementName, sDocumentNumber, dtStatementDate, lSessionID);

            string[] asLine;
            // The header line is read and discarded; masGetLineArray skips blank lines first, so
            // the header is the first non-blank line.
            if (bContainsHeader) asLine = masGetLineArray(ref oClientInfo, ref oStream, sSeperator, sFieldSeperator);

            bool bEOF = false;
            while (!bEOF)
            {
                try
                {
                    asLine = masGetLineArray(ref oClientInfo, ref oStream, sSeperator, sFieldSeperator);

                    // A null line array means end of file (or that only blank lines remain), which
                    // ends the loop normally.
                    if (asLine == null) break;

                    // Maps the split columns onto template fields and inserts the row; 0 signals
                    // that no record ID was produced.
                    int lRecordID = mlInsertRecord(oClientInfo, asLine, rsIFields, rsIRecords, lBankRecordBatchID, sDecimalSign, bChangeSign);
                    if (lRecordID == 0)
                    {
                        bError = true;
                        break;
                    }

                    // FreeText speichern
                    DataMethods2.gbUpdateMemo(oClientInfo, sBankAccountImportRecords, "MemoText", string.Join(sFieldSeperator + sSeperator + sFieldSeperator, asLine), "BankRecordID=" + lRecordID);

                    // The raw line was stored as MemoText just before, re-joined with the
                    // qualifier around each separator, e.g. columns a and b with ; and a double
                    // quote give a";"b. A scan failure stops the import like an insert failure.
                    if (!gbScanInformation(oClientInfo, lRecordID))
                    {
                        bError = true;
                        break;
                    }
                }
                catch (Exception e)
                {
                    // Any exception from reading, inserting or scanning is logged and its message
                    // added to the client's errors; the loop ends but the cleanup below still
                    // runs.
                    oClientInfo.LogSysEvent(e.ToString());
                    oClientInfo.oErrors.bAdd(e.Message);
                    bError = true;
                    break;
                }
            }

            // Closing before deletion releases the file handle so the delete can proceed.
            oStream.Close();
            mbFileDelete(oClientInfo, sFile);

            var output = new DynamicObject();
            output.set_Prop("BankRecordBatchID", lBankRecordBatchID);
            // Raised whether or not an error occurred, so handlers see the batch even when the
            // import stopped early.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "BankRecords", "Import", "", output);

            return !bError;
        }

        /// <summary>
        /// Builds an XmlSerializer for a camt.053 document type chosen by template ID, using the
        /// default namespace stored for that template. Template 3 selects the camt.053.001.04
        /// classes; every other ID selects camt.053.001.02.
        /// </summary>
        private static XmlSerializer mGetSerializer(ClientInfo oClientInfo, int lImportFormat)
        {
            string sNameSpace = DataMethods.gsGetDBValue(oClientInfo, "DefaultNamespace", "tdImportXMLTemplates", "TemplateID=" + lImportFormat, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            switch (lImportFormat)
            {
                case 3:
                    return new XmlSerializer(typeof(Camt05300104.Document), sNameSpace);
                default:
                    return new XmlSerializer(typeof(Camt05300102.Document), sNameSpace);
            }
        }

        /// <summary>
        /// Overload without a booking session; the batches created are not linked to a session.
        /// </summary>
        public static string gsXMLImport(ClientInfo oClientInfo, IDocument oDocument, Recordset rsImportRecords, ref int lBankRecordBatchID, ref int lBatches, bool bCheckExists)
        {
            return gsXMLImport(oClientInfo, oDocument, rsImportRecords, ref lBankRecordBatchID, ref lBatches, bCheckExists, 0);
        }

        /// <summary>
        /// Imports one parsed camt.053 statement and returns an empty string on success or a
        /// translated message. Bank account, statement name, document number, date and period are
        /// checked first. Each entry then goes into the batch for its booking period, so a
        /// statement spanning two months yields two batches with the same name. lBankRecordBatchID
        /// ends as the last batch created and lBatches grows per batch. Exceptions become the
        /// returned message; rows inserted before them remain, and the XMLImport after-event always
        /// receives the period-to-batch map.
        /// </summary>
        public static string gsXMLImport(ClientInfo oClientInfo, IDocument oDocument, Recordset rsImportRecords, ref int lBankRecordBatchID, ref int lBatches, bool bCheckExists, int lSessionID)
        {
            // Information Contents
            Dictionary<int, int> oNewImportBatches = new Dictionary<int, int>();
            string sMessage = string.Empty;
            try
            {
                // Daten prüfen

                // Hausbank // Bankverbindung des Kunden
                Account oBankAccount = oDocument.BankAccount;

                // Matches the statement's account against tdBankAccounts by IBAN or by account and
                // bank number, see lGetBankAccountID; 0 aborts the import.
                int lBankAccountID = lGetBankAccountID(oClientInfo, oBankAccount);
                if (lBankAccountID == 0) return String.Format(Dictionary.gsTranslate(oClientInfo, "Hausbank {0} nicht gefunden."), oBankAccount.ToString());

                // Kontoauszugsname
                string sName = oDocument.Identification;
                // The statement identification is required because it is stored as StatementName
                // and drives the duplicate check.
                if (string.IsNullOrEmpty(sName)) return Dictionary.gsTranslate(oClientInfo, "Name für den Kontoauszug nicht gefunden.");

                // Belegnummer
                string sDocumentNumber = string.Empty;

                // Belegnummer bestimmen
                int lIndex = DataMethods.glGetDBValue(oClientInfo, "DocumentNumberTag", "tdBankAccounts", "BankAccountID=" + lBankAccountID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                // DocumentNumberTag 1 on the bank account prefers the statement name as document
                // number; any other value prefers the document number. Either way the other one is
                // the fallback, and the message ID is the last resort.
                if (lIndex == 1)
                {
                    sDocumentNumber = oDocument.StatementName;
                    if (string.IsNullOrEmpty(sDocumentNumber))
                    {
                        sDocumentNumber = oDocument.DocumentNumber.ToString();
                    }
                } else
                {
                    sDocumentNumber = oDocument.DocumentNumber.ToString();
                    if (string.IsNullOrEmpty(sDocumentNumber))
                    {
                        sDocumentNumber = oDocument.StatementName;
                    }
                }
                if (string.IsNullOrEmpty(sDocumentNumber))
                {
                    sDocumentNumber = oDocument.MsgId;
                }

                // Datum
                DateTime dtDate = oDocument.StatementDate;
                // Without a statement date nothing is imported, because it is the fallback date
                // and period for entries lacking a usable booking date.
                if (dtDate == DataTypeFunctions.dtNull) return Dictionary.gsTranslate(oClientInfo, "Datum für den Kontoauszug nicht gefunden.");
                int lDatePeriod = Period.glDate2Period(oClientInfo, dtDate);
                // A period of 0 means the date lies in no configured accounting period.
                if (lDatePeriod == 0) return Dictionary.gsTranslate(oClientInfo, "Für das Kontoauszugsdatum konnte keine gültige Periode ermittelt werden.");

                // Prüfung bereits vorhandene Daten
                if (bCheckExists)
                {
                    // The duplicate check here is per bank account; a statement name already
                    // imported for the same account stops the import before any batch is created.
                    if (DataMethods.gbDBExistsPQ(oClientInfo, "1", "tdBankAccountImportBatches", "StatementName=@Identification AND BankAccountID=" + lBankAccountID, new QueryParams("Identification", sName), PublicEnums.wfEnumDataSources.wfDataSourceData))
                    {
                        return String.Format(Dictionary.gsTranslate(oClientInfo, "Der Kontoauszug '{0}' wurde bereits importiert."), sName);
                    }
                }

                // Read once; the sequence number and balances are written onto every batch this
                // statement creates.
                decimal? cElectronicSequenceNumber = oDocument.ElectronicSequenceNumber;

                // Einfügen Buchungssätze
                foreach (DynamicObject asLine in oDocument.ParameterList(oClientInfo))
                {
                    int lStatementPeriod = 0;
                    // An entry without a booking date, or whose booking date maps to no period,
                    // falls back to the statement date and its period and so joins that period's
                    // batch.
                    DateTime dtStatementDate = asLine.get_dtProp("BookingDate", new DateTime(0));
                    if (dtStatementDate > DateTime.MinValue)
                    {
                        lStatementPeriod = Period.glDate2Period(oClientInfo, dtStatementDate);
                    }
                    if (lStatementPeriod == 0)
                    {
                        dtStatementDate = dtDate;
                        lStatementPeriod = lDatePeriod;
                    }

                    // oNewImportBatches maps booking period to batch ID; a batch is created only
                    // the first time a period appears. Example: entries in periods 5, 6, 5 create
                    // two batches, and the third entry reuses the first.
                    if (!oNewImportBatches.ContainsKey(lStatementPeriod))
                    {
                        // Import-Stapel erstellen
                        lBankRecordBatchID = glCreateBatch(oClientInfo, lBankAccountID, sName, sDocumentNumber, dtStatementDate, lSessionID);
                        lBatches++;
                        oNewImportBatches.Add(lStatementPeriod, lBankRecordBatchID);
                        // Elctrnc Seq Nb
                        decimal? cCLBD = oDocument.ClosingBooked;
                        decimal? cPRCD = oDocument.PreviouslyClosedBooked;
                        // Only the values that are present are written, and no update is sent when
                        // none is present.
                        if ((cElectronicSequenceNumber.HasValue || cCLBD.HasValue || cPRCD.HasValue))
                        {
                            string sUpdateClause = string.Empty;
                            QueryParams qParam = new QueryParams();
                            if (cElectronicSequenceNumber.HasValue)
                            {
                                sUpdateClause += "ElctrncSeqNb=@ElctrncSeqNb";
                                qParam.AddParamCurr("ElctrncSeqNb", cElectronicSequenceNumber.Value);
                            }
                            if (cCLBD.HasValue)
                            {
                                // A comma is added only after an earlier assignment, so e.g. only
                                // CLBD and PRCD give "CLBD=@CLBD,PRCD=@PRCD".
                                if (!string.IsNullOrEmpty(sUpdateClause)) sUpdateClause += ",";
                                sUpdateClause += "CLBD=@CLBD";
                                qParam.AddParamCurr("CLBD", cCLBD.Value);
                            }
                            if (cPRCD.HasValue)
                            {
                                if (!string.IsNullOrEmpty(sUpdateClause)) sUpdateClause += ",";
                                sUpdateClause += "PRCD=@PRCD";
                                qParam.AddParamCurr("PRCD", cPRCD.Value);
                            }
                            sUpdateClause = "UPDATE tdBankAccountImportBatches SET " + sUpdateClause + " WHERE BankRecordBatchID=" + lBankRecordBatchID;
                            DataMethods2.glDBExecutePQ(oClientInfo, sUpdateClause, qParam);
                        }
                    }

                    int lRecordID;

                    // Each entry gets its own record ID; the entry object from ParameterList is
                    // extended in place with the key and batch columns.
                    lRecordID = RecordID.glGetNextRecordID(oClientInfo, sBankAccountImportRecords);
                    asLine.set_Prop("BankRecordID", lRecordID);
                    asLine.set_Prop("BankRecordBatchID", oNewImportBatches[lStatementPeriod]);
                    // Values are trimmed to the column sizes of the staging schema passed in
                    // rsImportRecords before the insert is built.
                    DynamicObjectTools.gbFixFieldLengths(oClientInfo, asLine, rsImportRecords);

                    string sSQL = DynamicObjectTools.gsBuildInsertExpression(oClientInfo, asLine, rsImportRecords, sBankAccountImportRecords, "");
                    // A failed insert is turned into an exception so the shared catch below
                    // reports it with the batch ID.
                    if (DataMethods2.glDBExecute(oClientInfo, sSQL) != 1) throw new Exception(Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern der Daten.") + " BankRecordBatchID = " + lBankRecordBatchID);

                    // Every entry is scanned right after its insert; a scan failure ends the
                    // import for the remaining entries.
                    if (!gbScanInformation(oClientInfo, lRecordID)) throw new Exception(Dictionary.gsTranslate(oClientInfo, "Fehler beim Überprüfen der Daten.") + " BankRecordID = " + lRecordID);
                }

            }
            catch (Exception e)
            {
                // Logged as an information entry; the caller only receives the translated prefix
                // plus the exception message.
                oClientInfo.LogSysEvent(e.ToString(), wfEnumEventLogEntryTypes.Information);
                sMessage = Dictionary.gsTranslate(oClientInfo, "Fehler:") + e.Message;
            }
            var output = new DynamicObject();
            output.set_Prop("CreatedBatches", oNewImportBatches);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "BankRecords", "XMLImport", "", output);

            return sMessage;
        }

        /// <summary>
        /// Stores one PayPal transaction as an import record of the given batch. Returns "1" when
        /// inserted and scanned, "0" when the transaction ID already exists, or a translated error
        /// text. The existence test uses a case-sensitive collation, so IDs differing only in
        /// letter case count as different transactions.
        /// </summary>
        public static string gsPayPalImport(ClientInfo oClientInfo, int lBankRecordBatchID, TransactionInfo oTransaction)
        {
            try
            {
                // tranaction Id prüfen
                QueryParams qry = new QueryParams("id", oTransaction.sTransactionId);
                if (!DataMethods.gbDBExistsPQ(oClientInfo, "BankRecordID", sBankAccountImportRecords, "paypal_transaction_id=@id COLLATE Latin1_General_CS_AS", qry, PublicEnums.wfEnumDataSources.wfDataSourceData))
                {
                    int lRecordID = RecordID.glGetNextRecordID(oClientInfo, sBankAccountImportRecords);
                    // Given name and surname are joined with a space only when both are present; a
                    // given name alone is used as is.
                    string name = oTransaction.sPayerGivenName;
                    if (!string.IsNullOrEmpty(name) && !string.IsNullOrEmpty(oTransaction.sPayerSurname))
                    {
                        name += " ";
                    }

                    name += oTransaction.sPayerSurname;

                    qry.AddParamInt("BankRecordID", lRecordID);
                    qry.AddParamInt("BankRecordBatchID", lBankRecordBatchID);
                    // Left() trims each value to the width of its target column: 50, 24, 35 or 10
                    // characters.
                    qry.AddParamString("FromName1", StringFunctions.Left(name, 50));
                    qry.AddParamString("FromName2", StringFunctions.Left(oTransaction.sPayerAlternateFullName, 50));
                    qry.AddParamString("PaypalAccountId", StringFunctions.Left(oTransaction.sPaypalAccountId, 24));
                    qry.AddParamString("PayerAccountId", StringFunctions.Left(oTransaction.sPayerAccountId, 50));
                    qry.AddParamString("CurrUnit", StringFunctions.Left(oTransaction.sCurrencyCode, 10));
                    qry.AddParamCurr("ValuePayed", oTransaction.cAmount);
                    qry.AddParamDate("BookingDate", oTransaction.dtTransactionInitiationDate);
                    qry.AddParamString("RefText1", StringFunctions.Left(oTransaction.sInvoiceId, 35));
                    qry.AddParamString("RefText2", StringFunctions.Left(oTransaction.sCustomField, 35));
                    qry.AddParamString("RefText3", StringFunctions.Left(oTransaction.sTransactionNote, 35));
                    qry.AddParamString("RefText4", StringFunctions.Left(oTransaction.sTransactionSubject, 35));
                    qry.AddParamString("RefText5", StringFunctions.Left(oTransaction.sPayerEmailAddress, 50));
                    // The transaction ID parameter @id is stored twice, as paypal_transaction_id
                    // and as PaymentRefInfo, so the reference-based open item search also sees it.
                    string sSQL = "INSERT INTO tdBankAccountImportRecords (BankRecordID,BankRecordBatchID,paypal_transaction_id,paypal_account_id,FromName1,FromName2,FromBankAccountNumber,CurrUnit,ValuePayed,BookingDate,RefText1,RefText2,RefText3,RefText4,RefText5,PaymentRefInfo) VALUES (@BankRecordID,@BankRecordBatchID,@id,@PaypalAccountId,@FromName1,@FromName2,@PayerAccountId,@CurrUnit,@ValuePayed,@BookingDate,@RefText1,@RefText2,@RefText3,@RefText4,@RefText5,@id)";
                    if (DataMethods2.glDBExecutePQ(oClientInfo, sSQL, qry) != 1) return Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern der Daten.") + " BankRecordBatchID = " + lBankRecordBatchID;

                    // FreeText speichern
                    StringBuilder sbMemoText = new StringBuilder();
                    // The RefText memo is the invoice ID followed by the non-empty custom field,
                    // note and subject, each preceded by one space.
                    sbMemoText.Append(oTransaction.sInvoiceId);
                    if (!string.IsNullOrEmpty(oTransaction.sCustomField))
                    {
                        sbMemoText.Append(" ");
                        sbMemoText.Append(oTransaction.sCustomField);
                    }
                    if (!string.IsNullOrEmpty(oTransaction.sTransactionNote))
                    {
                        sbMemoText.Append(" ");
                        sbMemoText.Append(oTransaction.sTransactionNote);
                    }
                    if (!string.IsNullOrEmpty(oTransaction.sTransactionSubject))
                    {
                        sbMemoText.Append(" ");
                        sbMemoText.Append(oTransaction.sTransactionSubject);
                    }
                    DataMethods2.gbUpdateMemo(oClientInfo, sBankAccountImportRecords, "RefText", sbMemoText.ToString(), "BankRecordID=" + lRecordID);

                    var output = new DynamicObject();
                    output.set_Prop("BankRecordBatchID", lBankRecordBatchID);
                    output.set_Prop("BankRecordID", lRecordID);
                    // The event is raised before scanning, so handlers see the freshly inserted
                    // record; the scan then clears and refills its assignments.
                    SysEvents.gbRaiseAfterEventObject(oClientInfo, "AccountingImportBankRecords", "PayPalImport", "", output);

                    // A scan failure returns an error text although the record is already
                    // inserted; calling again with the same transaction then returns "0".
                    if (!gbScanInformation(oClientInfo, lRecordID)) return Dictionary.gsTranslate(oClientInfo, "Fehler beim Überprüfen der Daten.") + " BankRecordID = " + lRecordID;

                    return "1";
                }
                return "0";
            }

            catch (Exception e)
            {
                oClientInfo.LogSysEvent(e.ToString(), wfEnumEventLogEntryTypes.Information);
                return Dictionary.gsTranslate(oClientInfo, "Fehler:") + e.Message;
            }
        }

        /// <summary>
        /// Imports a camt.053 statement already loaded as XML, with the duplicate check switched
        /// on. A namespace that no parser supports returns the collected error text instead.
        /// </summary>
        public static string gsXMLImport(ClientInfo oClientInfo, XmlDocument oXML, ref int lBatches, int lSessionID)
        {
            IDocument oDocument = mGetDocument(oClientInfo, oXML);

            if (oDocument == null)
            {
                return oClientInfo.oErrors.sErrText();
            }

            int lBankRecordBatchID = 0;
            // The always-false filter yields only the staging table's column schema, needed for
            // field trimming and insert building.
            Recordset rsImportRecords = DataMethods.grsGetDBRecordset(oClientInfo, "*", sBankAccountImportRecords, "1=2", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            return gsXMLImport(oClientInfo, oDocument, rsImportRecords, ref lBankRecordBatchID, ref lBatches, true, lSessionID);
        }

        /// <summary>
        /// Overload that skips the duplicate check.
        /// </summary>
        public static string gsXMLImport(ClientInfo oClientInfo, string sFileName, int lImportFormat, ref int lBankRecordBatchID)
        {
            return gsXMLImport(oClientInfo, sFileName, lImportFormat, ref lBankRecordBatchID, false);
        }

        /// <summary>
        /// Overload without a booking session.
        /// </summary>
        public static string gsXMLImport(ClientInfo oClientInfo, string sFileName, int lImportFormat, ref int lBankRecordBatchID, bool bCheckExists)
        {
            return gsXMLImport(oClientInfo, sFileName, lImportFormat, ref lBankRecordBatchID, bCheckExists, 0);
        }

        /// <summary>
        /// Parses a date text leniently. Empty input gives DateTime.MinValue. If the whole text
        /// does not parse, the part before the first dot is tried. If that also fails, the result
        /// is default(DateTime), which equals DateTime.MinValue.
        /// </summary>
        internal static DateTime mdtGetDate(string sValue)
        {
            if (string.IsNullOrEmpty(sValue)) return DateTime.MinValue;

            if (!DateTime.TryParse(sValue, out DateTime dt))
            {
                // wenn direkt Fehler mit . splitten
                DateTime.TryParse(sValue.Split('.')[0], out dt);
            }
            return dt;
        }

        /// <summary>
        /// Chooses the camt.053 parser by the document's default namespace, matching versions
        /// 001.02, 001.04 and 001.08 by substring. The document's XML text is encoded as UTF-8 into
        /// a memory stream and handed to the parser with a serializer for the same namespace.
        /// Unsupported namespaces add an error and return null.
        /// </summary>
        private static IDocument mGetDocument(ClientInfo oClientInfo, XmlDocument oXML)
        {
            string sNamespace = oXML.documentElement.getAttribute("xmlns");
            if (sNamespace.Contains(":camt.053.001.02"))
            {
                // FileStream wegen deadlocks // File wird im Webserver-Cache bereit gehalten
                using (MemoryStream stream = new MemoryStream(new UTF8Encoding().GetBytes(oXML.xml)))
                {
                    return new Camt053_001_02(stream, new XmlSerializer(typeof(Camt05300102.Document), sNamespace));
                }
            }
            else if (sNamespace.Contains(":camt.053.001.04"))
            {
                // FileStream wegen deadlocks // File wird im Webserver-Cache bereit gehalten
                using (MemoryStream stream = new MemoryStream(new UTF8Encoding().GetBytes(oXML.xml)))
                {
                    return new Camt053_001_04(stream, new XmlSerializer(typeof(Camt05300104.Document), sNamespace));
                }
            }
            else if (sNamespace.Contains(":camt.053.001.08"))
            {
                // FileStream wegen deadlocks // File wird im Webserver-Cache bereit gehalten
                using (MemoryStream stream = new MemoryStream(new UTF8Encoding().GetBytes(oXML.xml)))
                {
                    return new Camt053_001_08(stream, new XmlSerializer(typeof(Camt05300108.Document), sNamespace));
                }
            }
            else
            {
                oClientInfo.oErrors.bAdd(String.Format(Dictionary.gsTranslate(oClientInfo, "Fehler: Namensraum '{0}' ist nicht unterstützt."), sNamespace));
                return null;
            }
        }

        /// <summary>
        /// Parses a text fragment and delegates to the XmlDocument overload; text that is not
        /// well-formed XML yields null without adding an error.
        /// </summary>
        private static IDocument mGetDocument(ClientInfo oClientInfo, string sXml)
        {
            IDocument oDocument = null;
            XmlDocument oXML = new XmlDocument();
            if (oXML.loadXML(sXml))
            {
                return mGetDocument(oClientInfo, oXML);
            }
            return oDocument;
        }

        /// <summary>
        /// Reads a camt.053 file from the import folder, which may contain several Document
        /// elements, and imports each through the IDocument overload. The result starts with "Msg;"
        /// when the user must confirm, e.g. for an already imported statement, and with "OK;" (from
        /// gsGetMessage) when at least one document was imported without error. The file is deleted
        /// once at least one document succeeded. Unexpected exceptions produce a multi-line message
        /// and are logged.
        /// </summary>
        public static string gsXMLImport(ClientInfo oClientInfo, string sFileName, int lImportFormat, ref int lBankRecordBatchID, bool bCheckExists, int lSessionID)
        {
            StringBuilder sbMessage = new StringBuilder();
            try
            {
                // Datei prüfen //
                sFileName = msGetFileName(oClientInfo, sFileName);
                string sXML;
                using (TextReader oStream = new StreamReader(sFileName))
                {
                    sXML = oStream.ReadToEnd();
                }
                // must be set, otherwise raisetime complains
                if (sXML == null) sXML = string.Empty;

                // SysEvent (Parameter Rechnungsformat, FileName und Inhalt)
                var input = new DynamicObject();
                input.set_Prop("FileName", sFileName);
                input.set_Prop("Input", sXML);
                // ReadFile handlers may rewrite the content; the possibly changed Input property
                // is what gets parsed.
                SysEvents.gbRaiseAfterEventObject(oClientInfo, "AccountingImportBankRecords", "ReadFile", "", input);
                sXML = input.get_sProp("Input", "");

                // Statement auslesen und dem Document zuordnen
                Regex Documents = new Regex(@"\<Document(.|\n)*?<\/Document>\*?");
                MatchCollection DocumentMatches = Documents.Matches(sXML);
                int lMatchCount = DocumentMatches.Count;

                if (lMatchCount < 1)
                {
                    return Dictionary.gsTranslate(oClientInfo, "Kein Kontoauszug gefunden.");
                }
                IDocument oDocument = null;

                // Pre-check before any import: every match is parsed and its Identification looked
                // up among all batches, and the first hit returns a confirmation question worded
                // for one or several statements. Unlike the check in the IDocument overload, this
                // lookup does not filter by bank account.
                if (bCheckExists)
                {
                    foreach (Match match in DocumentMatches)
                    {
                        oDocument = mGetDocument(oClientInfo, match.Value);
                        if (oDocument == null)
                        {
                            // A parse failure ends the pre-check with a Msg; prefix carrying the
                            // collected error text.
                            return "Msg;" + oClientInfo.oErrors.sErrText();
                        }

                        if (!string.IsNullOrEmpty(oDocument.Identification))
                        {
                            if (DataMethods.gbDBExistsPQ(oClientInfo, "1", "tdBankAccountImportBatches", "StatementName=@Identification", new QueryParams("Identification", oDocument.Identification), PublicEnums.wfEnumDataSources.wfDataSourceData))
                            {
                                if (lMatchCount == 1) return "Msg;" + String.Format(Dictionary.gsTranslate(oClientInfo, "Der Kontoauszug '{0}' wurde bereits importiert. Möchten Sie dennoch fortfahren ?"), oDocument.Identification);
                                return "Msg;" + String.Format(Dictionary.gsTranslate(oClientInfo, "Mindestens einer von {0} Kontoauszügen wurde bereits importiert. Möchten Sie dennoch fortfahren ?"), lMatchCount);
                            }
                        }
                    }
                }

                // Counts batches created across all documents; passed by reference to each import
                // and then to gsGetMessage.
                int lBatches = 0;

                List<string> oErrors = new List<string>();

                Recordset rsImportRecords = DataMethods.grsGetDBRecordset(oClientInfo, "*", sBankAccountImportRecords, "1=2", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                foreach (Match match in DocumentMatches)
                {
                    // With exactly one match, the document parsed during the pre-check is reused;
                    // otherwise each match is parsed here.
                    if (lMatchCount != 1 || oDocument == null)
                    {
                        oDocument = mGetDocument(oClientInfo, match.Value);
                    }

                    // A document that fails to parse counts as one error and the remaining
                    // documents still run.
                    if (oDocument == null)
                    {
                        oErrors.Add(oClientInfo.oErrors.sErrText());
                        continue;
                    }


                    // The per-document duplicate check is off because the pre-check above already
                    // ran or the caller asked to skip it.
                    string sMessage = gsXMLImport(oClientInfo, oDocument, rsImportRecords, ref lBankRecordBatchID, ref lBatches, false, lSessionID);

                    if (!string.IsNullOrEmpty(sMessage)) oErrors.Add(sMessage);
                }

                // The file is removed only when fewer documents failed than were found: 3 matches
                // with 1 error delete it, 2 matches with 2 errors keep it.
                if (lMatchCount > oErrors.Count) FileSystem.DeleteFile(sFileName, true);

                sbMessage.Append(gsGetMessage(oClientInfo, oErrors, lMatchCount, lBatches));
            }
            catch (Exception e)
            {
                sbMessage.AppendLine(Dictionary.gsTranslate(oClientInfo, "Kontoauszug nicht eingelesen."));
                sbMessage.AppendLine(Dictionary.gsTranslate(oClientInfo, "Fehler") + ": " + e.Message);
                // The inner exception is added because XmlSerializer reports the underlying parse
                // problem there.
                if (e.InnerException != null && e.InnerException.Message.bIsNotNullOrEmpty())
                {
                    sbMessage.AppendLine(e.InnerException.Message);
                }
                oClientInfo.LogSysEvent(e.ToString(), wfEnumEventLogEntryTypes.Information);
            }
            return sbMessage.ToString();
        }

        /// <summary>
        /// Builds the result message for a multi-document import, prefixed with "OK;" when at least
        /// one document succeeded. With errors, the headline says "not completely read" when
        /// lTotalCount equals lBatches and "not read" otherwise, followed by each error line.
        /// Because lBatches counts period batches, one document split over two periods adds 2.
        /// Example: 3 documents, 2 batches, 1 error give "OK;" and "1 von 3 … nicht eingelesen:",
        /// since 3 − 2 = 1.
        /// </summary>
        public static string gsGetMessage(ClientInfo oClientInfo, List<string> oErrors, int lTotalCount, int lBatches)
        {
            StringBuilder sbMessage = new StringBuilder();

            if (lTotalCount > oErrors.Count) sbMessage.Append("OK;");

            if (oErrors.Count > 0)
            {
                if (lTotalCount == 1)
                {
                    if (lTotalCount == lBatches)
                        sbMessage.AppendLine(Dictionary.gsTranslate(oClientInfo, "Kontoauszug nicht vollständig eingelesen:"));
                    else
                        sbMessage.AppendLine(Dictionary.gsTranslate(oClientInfo, "Kontoauszug nicht eingelesen:"));
                } else
                {
                    if (lTotalCount == lBatches)
                        sbMessage.AppendLine(String.Format(Dictionary.gsTranslate(oClientInfo, "{0} von {1} Kontoauszüge nicht vollständig eingelesen:"), oErrors.Count, lTotalCount));
                    else
                        sbMessage.AppendLine(String.Format(Dictionary.gsTranslate(oClientInfo, "{0} von {1} Kontoauszüge nicht eingelesen:"), lTotalCount - lBatches, lTotalCount));
                }
                foreach (string sError in oErrors) sbMessage.AppendLine(sError);
            }
            else
            {
                // Without errors: 0 documents gives the "none found" text, 1 a singular success
                // text, more a counted success text.
                if (lTotalCount == 0)
                    sbMessage.AppendLine(Dictionary.gsTranslate(oClientInfo, "Kein Kontoauszug gefunden."));
                else if (lTotalCount == 1)
                    sbMessage.AppendLine(Dictionary.gsTranslate(oClientInfo, "Kontoauszug erfolgreich eingelesen."));
                else sbMessage.AppendLine(String.Format(Dictionary.gsTranslate(oClientInfo, "{0} Kontoauszüge erfolgreich eingelesen."), lTotalCount));
            }
            return sbMessage.ToString();
        }

        /// <summary>
        /// Finds the house bank account ID for a statement account. The IBAN is compared with all
        /// spaces removed on both sides, so stored "AB12 3456" matches "AB123456". When account and
        /// bank number are both given, the stored account number must end with the statement's
        /// number (LIKE '%number') and the bank number must be equal, again ignoring spaces. Both
        /// criteria are ORed, and the matching account ID or 0 is returned.
        /// </summary>
        private static int lGetBankAccountID(ClientInfo oClientinfo, Account oBankAccount)
        {
            string WhereStatement = string.Empty;
            if (!string.IsNullOrEmpty(oBankAccount.sIBAN)) WhereStatement = "replace(IBAN, ' ', '')=" + StringFunctions.Replace(oBankAccount.sIBAN, " ", "", true).gs2Sql();
            if (!string.IsNullOrEmpty(oBankAccount.sAccountNumber) && !string.IsNullOrEmpty(oBankAccount.sBankNumber))
            {
                if (!string.IsNullOrEmpty(WhereStatement)) WhereStatement += " OR ";
                WhereStatement += "(replace(AccountNumber, ' ', '') LIKE " + ("%" + StringFunctions.Replace(oBankAccount.sAccountNumber, " ", "", true)).gs2Sql() + " AND replace(BankNumber, ' ', '')=" + StringFunctions.Replace(oBankAccount.sBankNumber, " ", "", true).gs2Sql() + ")";
            }
            return DataMethods.glGetDBValue(oClientinfo, "BankAccountID", "tdBankAccounts", WhereStatement, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
        }

        /// <summary>
        /// Looks up a bank name by trimmed BIC; an empty BIC returns an empty string without a
        /// query.
        /// </summary>
        public static string gsGetBankName(ClientInfo oClientInfo, string sBankBIC)
        {
            if (string.IsNullOrEmpty(sBankBIC)) return string.Empty;

            return DataMethods.gsGetDBValue(oClientInfo, "BankName", "tsBankNumbers", "BankBic=" + sBankBIC.Trim().gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
        }

        /// <summary>
        /// Translates the stored separator code into the separator text: 0 tab, 1 semicolon, 2
        /// comma, 3 space; any other value is used literally.
        /// </summary>
        private static string msGetSeperator(string sSeperator)
        {
            switch (sSeperator)
            {
                case "0":
                    return StringFunctions.vbTab();
                case "1":
                    return ";";
                case "2":
                    return ",";
                case "3":
                    return " ";
                default:
                    return sSeperator;
            }
        }

        /// <summary>
        /// Translates the stored text-qualifier code: 0 none (empty string), 1 double quote, 2
        /// single quote; any other value is used literally.
        /// </summary>
        private static string msGetFieldSeperator(string sFieldSeperator)
        {
            switch (sFieldSeperator)
            {
                case "0":
                    return "";
                case "1":
                    return "\"";
                case "2":
                    return "'";
                default:
                    return sFieldSeperator;
            }
        }

        /// <summary>
        /// Reads a text file with an import template for preview without storing anything. Returns
        /// an object whose Rows property holds the number of data lines and whose Row1..RowN
        /// properties hold the split column arrays. A configured header line is skipped. Unknown
        /// template IDs or read errors add an error and return null.
        /// </summary>
        public static DynamicObject goGetFile(ClientInfo oClientInfo, string sFile, int lImportFormat)
        {
            DynamicObject oImportData = new DynamicObject();
            bool bContainsHeader;

            Recordset rsIFormat = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdImportTemplates", "TemplateID=" + lImportFormat, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            string sSeperator;
            string sFieldSeperator;
            int lEncoding;

            if (!rsIFormat.EOF)
            {
                sSeperator = msGetSeperator(rsIFormat["Seperator"].sValue);
                sFieldSeperator = msGetFieldSeperator(rsIFormat["SeperatorField"].sValue);
                bContainsHeader = rsIFormat["ContainsHeader"].bValue;
                lEncoding = rsIFormat["TextEncoding"].lValue;

            } else
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Unbekanntes Format:") + lImportFormat);
                return null;
            }

            FileReader oImportFile = moGetTextStream(oClientInfo, sFile, lEncoding);

            string[] asLine;
            if (bContainsHeader) asLine = masGetLineArray(ref oClientInfo, ref oImportFile, sSeperator, sFieldSeperator);

            // lRow rises before each read, so the read that hits end of file does not overwrite
            // Rows: two data lines leave Rows = 2 with Row1 and Row2.
            int lRow = 0;
            bool bEOF = false;
            while (!bEOF)
            {
                try
                {
                    lRow++;
                    asLine = masGetLineArray(ref oClientInfo, ref oImportFile, sSeperator, sFieldSeperator);

                    if (asLine == null) return oImportData;

                    oImportData.set_Prop("Rows", lRow);
                    oImportData.set_Prop("Row" + lRow, asLine);
                }
                catch (Exception e)
                {
                    oClientInfo.oErrors.bAdd(e.Message);
                    return null;
                }
            }

            return oImportData;
        }

        /// <summary>
        /// Loads the staging row of one bank record with all columns; the scan methods read it and
        /// keep their in-memory copy in step with their database updates.
        /// </summary>
        private static Recordset mGetImportRecords(ClientInfo oClientInfo, int lBankRecordID)
        {
            return DataMethods.grsGetDBRecordset(oClientInfo, "*", sBankAccountImportRecords, "BankRecordID=" + lBankRecordID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
        }

        /// <summary>
        /// Public entry for detection on one record: runs the scan, raises the ScanInformation
        /// after-event with the result, and returns the event's Return property, so a handler can
        /// override the outcome.
        /// </summary>
        public static bool gbScanInformation(ClientInfo oClientinfo, int lBankRecordID)
        {
            bool Result = mbScanInformation(oClientinfo, lBankRecordID);
            DynamicObject UserEvent = new DynamicObject();
            UserEvent.set_Prop("BankRecordID", lBankRecordID);
            UserEvent.set_Prop("Return", Result);
            SysEvents.gbRaiseAfterEventObject(oClientinfo, "BankRecords", "ScanInformation", "", UserEvent);
            return UserEvent.get_bProp("Return", false);
        }

        /// <summary>
        /// Clears earlier detection results and rebuilds them for one record. Rules run first, then
        /// bank data in the direction of the debit/credit flag, then customer number and debtor
        /// invoice numbers, then supplier number and creditor invoice numbers, then the PayPal
        /// e-mail. Each step writes to the database and the in-memory recordset, and later steps
        /// skip what earlier ones assigned. Returns false when clearing, loading or rules fail, or
        /// a sub-scan reports failure.
        /// </summary>
        private static bool mbScanInformation(ClientInfo oClientinfo, int lBankRecordID)
        {
            // Get-Scan-positionsinformation
            if (!gbClearScannedInformation(oClientinfo, lBankRecordID)) return false;

            // daten holen
            Recordset rsImportRecords = mGetImportRecords(oClientinfo, lBankRecordID);

            // Clearing ran before this check, so an unknown ID has already executed the clear
            // statements against no rows.
            if (rsImportRecords.EOF)
            {
                oClientinfo.oErrors.bAdd(Dictionary.gsTranslate(oClientinfo, "ScanInformation: es wurde kein Datensatz übergeben"));
                return false;
            }

            DynamicObject UserEvent = new DynamicObject();
            UserEvent.set_Prop("rs", rsImportRecords);
            // The before-event receives the recordset itself, so handlers can inspect or change
            // fields; setting Cancel ends with success and leaves the record cleared.
            SysEvents.gbRaiseBeforeEventObject(oClientinfo, "BankRecords", "ScanInformation", "", UserEvent);

            // Abbruch wenn EventGUser .Cancel gesetzt ist
            if (UserEvent.get_bProp("Cancel", false)) return true;

            // regeln ausführen
            if (!mbRunRules(oClientinfo, rsImportRecords)) return false;

            // A rule-assigned impersonal account wins over partner detection: any customer or
            // supplier and all open item links are removed and the remaining scans are skipped.
            if (rsImportRecords["ImpersonalAccountID"].lValue != 0)
            {
                string sFindStatement = "BankRecordID=" + lBankRecordID;
                // Bankinformationen nicht mehr benötigt, da Overheadkonto bebucht werden muss.
                DataMethods2.glDBUpdate(oClientinfo, sBankAccountImportRecords, "CustomerID=0, SupplierID=0", sFindStatement);
                DataMethods2.glDBDelete(oClientinfo, "tdBankAccountImportRecordOpenItems", sFindStatement);
                return true;
            }

            // Flag 1, s/S or - marks a debit, so suppliers are tried first; otherwise customers
            // first. mbScanBankData stops once either ID is set, so the first match wins.
            string sCreditDebitFlag = rsImportRecords["CreditDebitFlag"].sValue;
            if (sCreditDebitFlag == "1" || StringFunctions.LCase(sCreditDebitFlag) == "s" || sCreditDebitFlag == "-")
            {
                if (!mbScanSupplierBankData(oClientinfo, rsImportRecords)) return false;
                if (!mbScanCustomerBankData(oClientinfo, rsImportRecords)) return false;
            }
            else
            {
                if (!mbScanCustomerBankData(oClientinfo, rsImportRecords)) return false;
                if (!mbScanSupplierBankData(oClientinfo, rsImportRecords)) return false;
            }

            // When this property is on, open items are searched only in the record's division, or
            // the client's current division when the record has none.
            bool bNoOpenItemsOtherDivisions = GeneralProperties.gbGetGeneralProperty(oClientinfo, "Accounting_NoOpenItemsOtherDivisions", false);
            // Customer-side scans run only while no supplier is assigned and supplier-side scans
            // only while no customer is assigned, so a customer found here skips the supplier
            // scans below.
            if (rsImportRecords["SupplierID"].lValue == 0)
            {
                if (!mbScanCustomerNumber(oClientinfo, rsImportRecords)) return false;
                if (!mbScanOrderNumberDebt(oClientinfo, rsImportRecords, bNoOpenItemsOtherDivisions)) return false;
            }

            if (rsImportRecords["CustomerID"].lValue == 0)
            {
                if (!mbScanSupplierNumber(oClientinfo, rsImportRecords)) return false;
                if (!mbScanOrderNumberCred(oClientinfo, rsImportRecords, bNoOpenItemsOtherDivisions)) return false;
            }

            // Last resort for PayPal records, recognised by a non-empty transaction ID: the payer
            // e-mail stored in RefText5 is resolved to a customer, otherwise to a supplier, and
            // that side's open item scan is re-run.
            if (rsImportRecords["SupplierID"].lValue == 0 && rsImportRecords["CustomerID"].lValue == 0)
            {
                if (rsImportRecords["paypal_transaction_id"].sValue != "")
                {
                    string payerMail = rsImportRecords["RefText5"].sValue;
                    if (payerMail != "")
                    {
                        EMailAddress mail = new EMailAddress(payerMail);
                        mail.SetInfoFromEMail(oClientinfo);
                        rsImportRecords["CustomerID"].Value = mail.glGetCustomerID(oClientinfo);
                        // A supplier is looked up only when the e-mail resolves to no customer.
                        if (rsImportRecords["CustomerID"].lValue == 0)
                        {
                            rsImportRecords["SupplierID"].Value = mail.glGetSupplierID(oClientinfo);
                            if (rsImportRecords["SupplierID"].lValue > 0)
                            {
                                string transactionMethod = DataTools.gsStr2Sql(((int)wfBookingRecognition.PaypalTransactionId).ToString());
                                DataMethods2.glDBUpdate(oClientinfo, sBankAccountImportRecords, "SupplierID=" + rsImportRecords["SupplierID"].lValue + ",BookingRecognition=COALESCE(BookingRecognition + ';' + " + transactionMethod + ", " + transactionMethod + ")", "BankRecordID=" + rsImportRecords["BankRecordID"].lValue);
                                if (!mbScanOrderNumberCred(oClientinfo, rsImportRecords, bNoOpenItemsOtherDivisions)) return false;
                            }
                        } 
                        else
                        {
                            string transactionMethod = DataTools.gsStr2Sql(((int)wfBookingRecognition.PaypalTransactionId).ToString());
                            DataMethods2.glDBUpdate(oClientinfo, sBankAccountImportRecords, "CustomerID=" + rsImportRecords["CustomerID"].lValue + ",BookingRecognition=COALESCE(BookingRecognition + ';' + " + transactionMethod + ", " + transactionMethod + ")", "BankRecordID=" + rsImportRecords["BankRecordID"].lValue);
                            if (!mbScanOrderNumberDebt(oClientinfo, rsImportRecords, bNoOpenItemsOtherDivisions)) return false;
                        }
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Turns the unbooked records of an import batch into session positions and returns the
        /// session ID to show, or 0 after an error. Records count as unbooked while SessionPosID is
        /// null or 0, so repeated calls book only what is new. Division, journal, session and
        /// statement date are fixed once per batch, then each record goes through mAddPosition.
        /// lClarificationAccount is the impersonal account for records with neither partner nor
        /// rule account.
        /// </summary>
        public static int glCreateBookings(ClientInfo oClientinfo, int lBatchID, int lClarificationAccount)
        {
            // Buchungen Erzeugen // // gibt SessionID zurück
            Recordset rsBatch = DataMethods.grsGetDBRecordset(oClientinfo, "*", "tdBankAccountImportBatches INNER JOIN tdBankAccounts on tdBankAccounts.BankAccountID = tdBankAccountImportBatches.BankAccountID", "BankRecordBatchID=" + lBatchID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (rsBatch.EOF) return 0;

            // mAddPosition writes SessionPosID after saving, which removes a record from this
            // selection on the next run.
            Recordset rsData = DataMethods.grsGetDBRecordset(oClientinfo, "*", sBankAccountImportRecords, "BankRecordBatchID=" + lBatchID + " AND (SessionPosID is null or SessionPosID = 0)", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (rsData.EOF)
            {
                oClientinfo.oErrors.bAdd(Dictionary.gsTranslate(oClientinfo, "Es wurden keine neuen Einträge erzeugt"));
                return 0;
            }

            int lSessionID = rsBatch["SessionID"].lValue;
            // The division comes from the first unbooked record; 0 falls back to the session's
            // division and then to the client's current division.
            int lDivisionNr = rsData["DivisionNr"].lValue;
            if (lDivisionNr == 0)
            {
                if (lSessionID != 0)
                {
                    lDivisionNr = DataMethods.glGetDBValue(oClientinfo, "DivisionNr", "tdBookingSessions", "SessionID=" + lSessionID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                }
                if (lDivisionNr == 0) lDivisionNr = oClientinfo.oClientProperties.lDivisionNr;
            }

            int lBookingJournalID = 0;
            if (lSessionID != 0) lBookingJournalID = DataMethods.glGetDBValue(oClientinfo, "BookingJournalID", "tdBookingSessions", "SessionID=" + lSessionID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Journal from the linked session first, otherwise from the per-division setting;
            // without a journal no position is created.
            if (lBookingJournalID == 0) lBookingJournalID = DataMethods.glGetDBValue(oClientinfo, "SettingValue", "tdTransferAccountingSettings", "Setting='BookingJournalIDImportBankRecords' AND DivisionNr=" + lDivisionNr, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (lBookingJournalID == 0)
            {
                oClientinfo.oErrors.bAdd(Dictionary.gsTranslate(oClientinfo, "Das Buchungsjournal für die Übergabe der Kontoauszüge ist nicht konfiguriert."));
                return 0;
            }

            // When this property is on and the batch has no session, no common session is created
            // here: lSessionID stays 0 and mAddPosition finds or creates a session for each
            // record's own division.
            bool bNoOpenItemsOtherDivisions = GeneralProperties.gbGetGeneralProperty(oClientinfo, "Accounting_Bookings_UseOPDivisionNr");

            DateTime dtStatementDate = rsBatch["StatementDate"].dtValue;
            string sSessionDesc = null;
            if (lSessionID != 0) sSessionDesc = DataMethods.gsGetDBValue(oClientinfo, "SessionDesc", "tdBookingSessions", "SessionID=" + lSessionID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Default description: the translated word for bank statement, the bank account name
            // and the client's booking date.
            if (string.IsNullOrEmpty(sSessionDesc)) sSessionDesc = Dictionary.gsTranslate(oClientinfo, "Kontoauszug") + " " + rsBatch["BankAccountName"].sValue + " " + oClientinfo.oClientProperties.dtBookingDate.ToShortDateString();

            if (lSessionID == 0)
            {
                if (!bNoOpenItemsOtherDivisions)
                {
                    lSessionID = mlCreateSession(oClientinfo, lDivisionNr, sSessionDesc, dtStatementDate, lBookingJournalID);
                    if (lSessionID == 0) return 0;
                }
            }
            else
            {
                // With an existing session, its booking date replaces the statement date as the
                // fallback booking date of the positions.
                DateTime dtBookingDate = DataMethods.gdtGetDBValue(oClientinfo, "BookingDate", "tdBookingSessions", "SessionID=" + lSessionID, new DateTime(0), PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (dtBookingDate > DateTime.MinValue)
                {
                    dtStatementDate = dtBookingDate;
                }
            }

            // Division settings read once for all positions: NoPartialPayment flags positions
            // leaving an unsettled remainder, KeepBookingText uses the reference text as booking
            // text, OPAsDocumentNumber uses open item numbers as document number.
            bool bNoPartialPayment = DataMethods.gbGetDBValue(oClientinfo, "SettingValue", "tdTransferAccountingSettings", "Setting='NoPartialPaymentImportBankRecords' AND DivisionNr=" + lDivisionNr, false, PublicEnums.wfEnumDataSources.wfDataSourceData);
            bool bKeepBookingText = DataMethods.gbGetDBValue(oClientinfo, "SettingValue", "tdTransferAccountingSettings", "Setting='KeepBookingTextImportBankRecords' AND DivisionNr=" + lDivisionNr, false, PublicEnums.wfEnumDataSources.wfDataSourceData);
            bool bOPAsDocumentNumber = DataMethods.gbGetDBValue(oClientinfo, "SettingValue", "tdTransferAccountingSettings", "Setting='OPAsDocumentNumberImportBankRecords' AND DivisionNr=" + lDivisionNr, false, PublicEnums.wfEnumDataSources.wfDataSourceData);
            string sStatementName = rsBatch["StatementName"].sValue;
            string sDocumentNumber = rsBatch["DocumentNumber"].sValue;

            // With open item numbers as document number, the batch's number is dropped so
            // mAddPosition works from the settled open item numbers.
            if (bOPAsDocumentNumber)
            {
                sDocumentNumber = string.Empty;
            }
            int lImpersonalAccountID = rsBatch["ImpersonalAccountID"].lValue;
            string sCurrUnit = rsBatch["CurrUnit"].sValue;
            if (string.IsNullOrEmpty(sCurrUnit))
            {
                // Default currency for the positions when the batch has none; mAddPosition
                // replaces it per record with a record currency that exists in tdCurrencies.
                sCurrUnit = "EUR";
            }
            // lOPIndex is shared across all positions, so new open items numbered from one
            // document number get consecutive suffixes, see mAddNewOpenItem.
            int lOPIndex = 0;
            int lDivisionNrSession = 0;
            while (!rsData.EOF)
            {
                SessionPos oSessionPos = mAddPosition(oClientinfo, lSessionID, sSessionDesc, rsData, sDocumentNumber, dtStatementDate, lImpersonalAccountID, sCurrUnit, lClarificationAccount, ref lOPIndex, lBookingJournalID, bNoPartialPayment, bKeepBookingText, sStatementName, bOPAsDocumentNumber);
                // The first failing position stops the run and returns 0; positions saved before
                // it keep their SessionPosID.
                if (oSessionPos == null) return 0;
                // Remembers the session of a position in the client's current division, since with
                // per-division sessions positions can land in several sessions.
                if (oSessionPos.oMember.get_lProp("DivisionNr", 0) == oClientinfo.oClientProperties.lDivisionNr) lDivisionNrSession = oSessionPos.oMember.get_lProp("SessionID", 0);
                rsData.MoveNext();
            }

            // Falls back to the batch-level session, which is 0 when sessions were created per
            // division and no position fell into the current one.
            if (lDivisionNrSession == 0) lDivisionNrSession = lSessionID;

            return lDivisionNrSession;
        }

        /// <summary>
        /// Deletes an import batch with its records and open item links, provided none of its
        /// records is booked (SessionPosID &gt; 0). Link rows go first via a join on the batch's
        /// records, then the records, then the batch row, so no child row is left pointing at a
        /// deleted parent. Errors are added to the client's list and return false.
        /// </summary>
        public static bool gbDeleteImportBatch(ClientInfo oclientinfo, int lImportBankBatchID)
        {
            try
            {
                if (lImportBankBatchID == 0)
                {
                    oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Es wurde kein Importstapel übergeben."));
                    return false;
                }

                string sFindClause = "BankRecordBatchID=" + lImportBankBatchID;

                // A single booked record blocks the whole deletion.
                if (DataMethods.glGetDBCount(oclientinfo, sBankAccountImportRecords, sFindClause + " AND SessionPosID > 0", "*", PublicEnums.wfEnumDataSources.wfDataSourceData) > 0)
                {
                    oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Die Sitzung kann nicht geöscht werden, da hierzu schon Buchungen erzeugt wurden."));
                    return false;
                }

                // delete records
                DataMethods2.glDBDelete(oclientinfo, "tdBankAccountImportRecordOpenItems FROM tdBankAccountImportRecordOpenItems inner join tdBankAccountImportRecords on tdBankAccountImportRecordOpenItems.BankRecordID = tdBankAccountImportRecords.BankRecordID", sFindClause);
                DataMethods2.glDBDelete(oclientinfo, sBankAccountImportRecords, sFindClause);

                // delete batch
                DataMethods2.glDBDelete(oclientinfo, "tdBankAccountImportBatches", sFindClause);

                return true;
            }
            catch (Exception e)
            {
                oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Unbekannter Fehler beim Löschen des Stapels:") + e.Message);
                return false;
            }
        }

        /// <summary>
        /// Opens the import file as a text reader: encoding code 1 uses FileSystem.OpenTextFile,
        /// every other code FileSystem.OpenTextFileANSI. The name is resolved and checked by
        /// msGetFileName.
        /// </summary>
        private static FileReader moGetTextStream(ClientInfo oClientInfo, string sFile, int lEncoding)
        {
            string sFileName = msGetFileName(oClientInfo, sFile);

            switch (lEncoding)
            {
                case 1:
                    return FileSystem.OpenTextFile(sFileName);
                default:
                    return FileSystem.OpenTextFileANSI(sFileName);
            }
        }

        /// <summary>
        /// Resolves the name through msGetFileName before deleting, so only files inside the import
        /// folder are addressed; the return value is always true.
        /// </summary>
        private static bool mbFileDelete(ClientInfo oClientInfo, string sFile)
        {
            FileSystem.DeleteFile(msGetFileName(oClientInfo, sFile), true);
            return true;
        }
        private static string msGetFileName(ClientInfo oClientInfo, string sFile)
        {
            string sFileName = "";

            string sWebPageRoot = oClientInfo.sWebPageRoot;
            string sDocPath = oClientInfo.sDocPath;
            string sDB = oClientInfo.oClientProperties.get_sCurrentDatabase(false);

            string sImportFolder = Path.Combine(sDocPath, StringFunctions.gsEncryptString(sDB), "Import");
            sFileName = Path.Combine(sImportFolder, sFile);

            // The folder path ends in exactly one separator before the prefix test, so a sibling
            // folder whose name merely starts the same, such as Import2, does not pass.
            string sFullImportFolder = Path.GetFullPath(sImportFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            if (!Path.GetFullPath(sFileName).StartsWith(sFullImportFolder, StringComparison.OrdinalIgnoreCase))
            {
                throw new ArgumentException(Dictionary.gsTranslate(oClientInfo, "Ungültiger Dateiname."), nameof(sFile));
            }

            return sFileName;
        }
        /// <summary>
        /// Reads the next non-blank line and splits it into columns. With a text qualifier,
        /// separators inside a quoted section stay part of the value and the opening and closing
        /// quotes are dropped. If a line ends while a quoted section is open, the next physical
        /// line is appended and scanning continues. Returns null at end of stream or on a read
        /// error. Example with ; and a double quote: a;"b;c";d gives [a, b;c, d].
        /// </summary>
        private static string[] masGetLineArray(ref ClientInfo oClientInfo, ref FileReader oTextStream, string sSeperator, string sFieldSeperator)
        {
            string[] returnValue;

            string[] vLineArray = null;
            bool bHeading = false;
            int lArrPos = 0;
            int lCharPos = 0;
            string sSinglePosition;
            FastString oPosition = new FastString();

            string sLineText = null;
            // Leerzeilen überspringen / Zeile einlesen
            try
            {
                // Zeile Einlesen
                while (string.IsNullOrWhiteSpace(sLineText) && !oTextStream.EndOfStream)
                {
                    // Blank or whitespace-only lines are skipped, so the caller never receives an
                    // empty row.
                    sLineText = oTextStream.ReadLine();
                }
            }
            catch
            {
                // A read failure is treated like end of file.
                sLineText = null;
            }

            if (string.IsNullOrWhiteSpace(sLineText)) return null;

            // Without a column separator the line is split on the qualifier text instead, and no
            // quote handling applies.
            if (sSeperator.bIsNullOrEmpty())
            {
                returnValue = StringFunctions.Split(sLineText, sFieldSeperator);
                return returnValue;
            }
            // Schleife Zeichen + Separator
            bool bExit = false;
            while (!bExit)
            {
                lCharPos++;
                // Upper bound on the scan: it stops once the position runs 100 characters past the
                // current line length, which also ends the loop if appended lines keep a quoted
                // section open.
                if (lCharPos > (StringFunctions.Len(sLineText) + 100))
                {
                    break;
                }

                sSinglePosition = StringFunctions.Mid(sLineText, lCharPos, 1);
                // At one past the last character, an open quoted section pulls in the next
                // physical line, appended without a line break, and scanning goes on; otherwise
                // this is the last pass.
                if (lCharPos == StringFunctions.Len(sLineText) + 1)
                {
                    if (bHeading && sSinglePosition != sFieldSeperator)
                        sLineText += oTextStream.ReadLine();
                    else
                        bExit = true;
                }
                // The qualifier toggles the quoted state; inside a quoted section, a qualifier
                // directly followed by another qualifier is kept as a literal character instead of
                // closing the section.
                if (sSinglePosition == sFieldSeperator)
                {
                    // zweifacher Anführungszeichen ignorieren
                    if (bHeading == true)
                    {
                        if (StringFunctions.Len(sLineText) > lCharPos)
                        {
                            if (StringFunctions.Mid(sLineText, lCharPos + 1, 1) == sFieldSeperator)
                                oPosition.bAppend(sSinglePosition);
                            else
                                bHeading = false;
                        }
                        else
                            bHeading = false;
                    }
                    else
                    {
                        bHeading = true;
                    }
                }

                else if (sSinglePosition == sSeperator)
                {
                    if (bHeading == true)
                    {
                        oPosition.bAppend(sSinglePosition);
                    }
                    else
                    {
                        // Outside quotes a separator closes the current value: the array grows by
                        // one, earlier values are copied over and the collected text becomes the
                        // new last element.
                        lArrPos++;
                        string[] vPrevLineArray;
                        vPrevLineArray = vLineArray;
                        vLineArray = new string[lArrPos];
                        if (vPrevLineArray != null) Array.Copy(vPrevLineArray, vLineArray, Math.Min(lArrPos, vPrevLineArray.Length));
                        vLineArray[lArrPos - 1] = oPosition.sString;
                        oPosition = new FastString();
                    }
                }
                else
                {
                    oPosition.bAppend(sSinglePosition);
                }
            }

            // The text after the last separator becomes the final column, so a line with n
            // separators outside quotes yields n + 1 columns.
            lArrPos++;
            string[] vLineArrayBeforeLast;
            vLineArrayBeforeLast = vLineArray;
            vLineArray = new string[lArrPos];
            if (vLineArrayBeforeLast != null) Array.Copy(vLineArrayBeforeLast, vLineArray, Math.Min(lArrPos, vLineArrayBeforeLast.Length));
            vLineArray[lArrPos - 1] = oPosition.sString;

            return Sys.Tools.BasicFunctions.CopyArray(vLineArray);
        }

        /// <summary>
        /// Inserts a new import batch header and returns its new ID. StatementName and
        /// DocumentNumber are passed to the SQL formatter with limits 100 and 50, and the
        /// description is the bank account name followed by today's date, cut to 50 characters.
        /// </summary>
        public static int glCreateBatch(ClientInfo oClientInfo, int lAccountID, string sStatementName, string sDocumentNumber, DateTime dtStatementDate, int lSessionID)
        {
            int lBankRecordBatchID = RecordID.glGetNextRecordID(oClientInfo, "tdBankAccountImportBatches");
            string sBankAccountName = DataMethods.gsGetDBValue(oClientInfo, "BankAccountName", "tdBankAccounts", "BankAccountID=" + lAccountID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            string sSQL = string.Format("INSERT tdBankAccountImportBatches(BankRecordBatchID,UserInitials,ImportDate,BankAccountID,StatementName,DocumentNumber,StatementDate,BatchDesc,SessionID) VALUES({0},{1},{2},{3},{4},{5},{6},{7},{8})", lBankRecordBatchID, DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), DataTools.gsDateTime2Sql(DateTime.Now), lAccountID, sStatementName.gs2Sql(100), sDocumentNumber.gs2Sql(50), DataTools.gsDateTime2Sql(dtStatementDate), DataTools.gsStr2Sql(StringFunctions.Left(sBankAccountName + " " + DateTime.Today, 50)), lSessionID);
            DataMethods2.glDBExecute(oClientInfo, sSQL);
            return lBankRecordBatchID;
        }

        /// <summary>
        /// Builds one staging row from a split text line and inserts it, returning the new
        /// BankRecordID. Each template field takes the column at its 1-based OrderIndex; the first
        /// field whose index exceeds the column count ends the mapping, and since fields are
        /// ordered by OrderIndex the rest would be out of range too. Typed fields are converted,
        /// ValuePayed is derived or sign-corrected, RefText is assembled when missing, and RefText
        /// is stored as a memo after the insert.
        /// </summary>
        private static int mlInsertRecord(ClientInfo oClientinfo, string[] asRecord, Recordset rsImportFields, Recordset rsImportRecords, int lBankRecordBatchID, string sDecimalSign, bool bChangeSign)
        {
            // Datensatz einfügen
            DynamicObject rsData = new DynamicObject();

            bool bHasRefText = false;
            bool bHasValuePayed = false;
            // The field recordset is shared across lines and must be rewound for each one.
            rsImportFields.MoveFirst();

            // Auffüllen für Entsprechung bei ForeignTrade
            rsData.set_Prop("ValueDebit", 0);
            // Debit and credit start at 0 so both properties exist even when the template maps
            // neither, which the derivation below relies on.
            rsData.set_Prop("ValueCredit", 0);

            int lFields = asRecord.Length;

            while (!rsImportFields.EOF)
            {
                string sFieldName = rsImportFields["FieldName"].sValue;
                int lIdx = rsImportFields["OrderIndex"].lValue;

                // <EMPTY> marks a source column to skip; it uses up its position but sets no
                // property.
                if (sFieldName != "<EMPTY>")
                {
                    if (lIdx > lFields)
                    {
                        break;
                    }
                    rsData.set_Prop(sFieldName, asRecord[lIdx - 1]);
                }

                switch (sFieldName)
                {
                    case "RefText":
                        bHasRefText = true;
                        break;
                    case "ValuePayed":
                        bHasValuePayed = true;
                        break;
                }

                switch (sFieldName)
                {
                    case "TransactionCode":
                        int iValue = 0;
                        // A transaction code that is not an integer is logged and stored as 0.
                        if (!int.TryParse(rsData.get_sProp(sFieldName), out iValue)) oClientinfo.LogSysEvent(sFieldName + " falsch formatiert: " + rsData.get_sProp(sFieldName));
                        rsData.set_Prop(sFieldName, iValue);
                        break;
                    case "BookingDate":
                    case "ValutaDate":
                        string sDate = rsData.get_sProp(sFieldName);
                        // Dates are parsed by the general converter first; if that yields
                        // MinValue, compact forms are tried, e.g. 20240131 (yyyyMMdd) or 310124
                        // (ddMMyy). A date matching neither stays MinValue.
                        DateTime dtDate = DataTypeFunctions.gdtCDate(sDate);
                        if (dtDate == DateTime.MinValue)
                        {
                            string[] formats = { "yyyyMMdd", "ddMMyy" };
                            DateTime.TryParseExact(sDate, formats, CultureInfo.InvariantCulture, DateTimeStyles.None, out dtDate);
                        }
                        rsData.set_Prop(sFieldName, dtDate);
                        break;
                    case "ValueDebit":
                    case "ValueCredit":
                    case "ValuePayed":
                        // With a configured decimal sign, other separators are stripped first so
                        // the value parses in the current culture; amounts that still do not parse
                        // are logged and stored as 0.
                        if (sDecimalSign.bIsNotNullOrEmpty()) rsData.set_Prop(sFieldName, msReplaceDecimalSign(oClientinfo, rsData.get_sProp(sFieldName), sDecimalSign));
                        decimal cValue = 0m;
                        if (!decimal.TryParse(rsData.get_sProp(sFieldName), out cValue)) oClientinfo.LogSysEvent(sFieldName + " falsch formatiert: " + rsData.get_sProp(sFieldName));
                        rsData.set_Prop(sFieldName, cValue);
                        break;
                }

                rsImportFields.MoveNext();
            }


            // Without a ValuePayed column the amount comes from debit and credit: a non-zero debit
            // is used as is, otherwise a positive credit is negated and a negative one kept.
            // Example: debit 0, credit 25.00 gives ValuePayed −25.00.
            if (!bHasValuePayed)
            {
                decimal cDebit = rsData.get_cProp("ValueDebit", 0.0M);
                decimal cCredit = rsData.get_cProp("ValueCredit", 0.0M);
                if (cDebit > 0)
                    rsData.set_Prop("ValuePayed", cDebit);
                else if (cDebit < 0)
                    rsData.set_Prop("ValuePayed", cDebit);
                else if (cCredit > 0)
                    rsData.set_Prop("ValuePayed", -cCredit);
                else if (cCredit < 0)
                    rsData.set_Prop("ValuePayed", cCredit);
            }

            // Vorzeichen von ValuePayed
            if (((StringFunctions.LCase(rsData.get_sProp("CreditDebitFlag")) == "s" || rsData.get_sProp("CreditDebitFlag") == "-") && rsData.get_cProp("ValuePayed", 0) > 0))
                rsData.set_Prop("ValuePayed", -rsData.get_cProp("ValuePayed", 0));

            // Before this, a debit flag (s/S or -) turned a positive amount negative; ChangeSign
            // then flips the sign once more. Example: 40 with flag S becomes −40, and ends as 40
            // when ChangeSign is also on.
            if (bChangeSign) rsData.set_Prop("ValuePayed", -rsData.get_cProp("ValuePayed", 0));

            // RefText setzen wenn nicht besetzt mit fremdwährungstext
            if (!bHasRefText)
            {
                // Without a mapped RefText column, RefText is RefText1 through RefText14
                // concatenated without separators.
                StringBuilder oSb = new StringBuilder();
                for (int lRefTextNr = 1; lRefTextNr <= 14; lRefTextNr++) oSb.Append(rsData.get_sProp("RefText" + lRefTextNr));
                rsData.set_Prop("RefText", oSb.ToString());
            }

            // The record ID is drawn only after all conversions are done.
            int lRecordID = RecordID.glGetNextRecordID(oClientinfo, sBankAccountImportRecords);

            rsData.set_Prop("BankRecordID", lRecordID);
            rsData.set_Prop("BankRecordBatchID", lBankRecordBatchID);

            string sFieldlist = string.Empty;
            string sValuelist = string.Empty;

            // Values longer than their staging column are cut to fit the schema in
            // rsImportRecords.
            DynamicObjectTools.gbFixFieldLengths(oClientinfo, rsData, rsImportRecords);

            // RefText is excluded from the generated field and value lists and written by the memo
            // update after the insert.
            DynamicObjectTools.gbBuildInsertExpression(oClientinfo, rsData, rsImportRecords, "RefText", ref sFieldlist, ref sValuelist);

            string sSQL = "INSERT tdBankAccountImportRecords(" + sFieldlist + ") VALUES(" + sValuelist + ")";

            DataMethods2.glDBExecute(oClientinfo, sSQL);
            DataMethods2.gbUpdateMemo(oClientinfo, sBankAccountImportRecords, "RefText", rsData.get_sProp("RefText"), "BankRecordID=" + lRecordID);

            return lRecordID;
        }

        /// <summary>
        /// Applies the configured detection rules to one record. Rules come from a cached
        /// recordset, and a rule bound to another bank account is skipped. Conditions are evaluated
        /// in order: with AllConditions the loop stops at the first miss, otherwise at the first
        /// hit, and the last evaluated condition decides. Actions with value 0 are ignored;
        /// template and partner actions fill only empty fields, while division, cost and text
        /// actions overwrite. Always returns true.
        /// </summary>
        private static bool mbRunRules(ClientInfo oClientinfo, Recordset rsRecord)
        {
            int lBankRecordID = rsRecord["BankRecordID"].lValue;

            string sFromName = rsRecord["FromName1"].sValue + " " + rsRecord["FromName2"].sValue;
            string sFindClause = "BankRecordID=" + lBankRecordID;
            string sUpdateTable = sBankAccountImportRecords;
            Recordset rsRules = DataMethods.grsGetDBRecordsetCache(oClientinfo, "*", "tdImportDetectionRules", "", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            // The record's bank account comes from its batch, since the staging row only holds the
            // batch ID.
            int iBankAccountID = DataMethods.glGetDBValue(oClientinfo, "BankAccountID", "tdBankAccountImportBatches b inner join tdBankAccountImportRecords r on r.BankRecordBatchID=b.BankRecordBatchID", sFindClause, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rsRules.EOF)
            {
                bool bConditionsMet = false;
                bool bAllConditions = rsRules["AllConditions"].bValue;
                int lRuleID = rsRules["ImportDetectionRuleID"].lValue;
                int lBankAccountID = rsRules["BankAccountID"].lValue;

                // Filter on specific account
                if (lBankAccountID != 0 && lBankAccountID != iBankAccountID)
                {
                    rsRules.MoveNext();
                    continue;
                }

                // Only active conditions with a stored value are read. Blank values are skipped
                // below, so a rule whose conditions are all blank never fires because
                // bConditionsMet stays false.
                Recordset rsCondition = DataMethods.grsGetDBRecordsetCache(oClientinfo, "*", "tdImportDetectionRuleConditions", "SimpleConditionsValue IS NOT NULL AND UseCondition=-1 AND ImportDetectionRuleID=" + lRuleID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                while (!rsCondition.EOF)
                {
                    string sValue = rsCondition["SimpleConditionsValue"].sValue;

                    // skip up empty strings -- satisfies all 
                    if (string.IsNullOrWhiteSpace(sValue))
                    {
                        rsCondition.MoveNext();
                        continue;
                    }

                    // Bank identifiers and ValuePayed are compared as exact text; FromName (both
                    // name lines joined by a space) and RefText match case-insensitively as
                    // substrings. An unknown condition name leaves the previous result unchanged.
                    switch (rsCondition["DetectionConditionName"].sValue)
                    {
                        case "FromBankIBAN":
                            bConditionsMet = (sValue == rsRecord["FromBankIBAN"].sValue);
                            break;
                        case "FromBankAccountNumber":
                            bConditionsMet = (sValue == rsRecord["FromBankAccountNumber"].sValue);
                            break;
                        case "FromBankNumber":
                            bConditionsMet = (sValue == rsRecord["FromBankNumber"].sValue);
                            break;
                        case "FromName":
                            bConditionsMet = StringFunctions.InStr(0, sFromName, sValue, true) > 0;
                            break;
                        case "RefText":
                            bConditionsMet = StringFunctions.InStr(0, rsRecord["RefText"].sValue, sValue, true) > 0;
                            break;
                        case "ValuePayed":
                            bConditionsMet = (sValue == rsRecord["ValuePayed"].sValue);
                            break;
                        default:
                            break;
                    }

                    // out of condition loop if condition is met
                    if (bConditionsMet)
                    {
                        // Any-mode: one met condition decides. Example: A misses and B hits, so
                        // the loop stops at B with true.
                        if (bAllConditions == false) break;
                    }
                    else
                    {
                        // All-mode: one miss decides. Example: A hits and B misses, so the loop
                        // stops at B with false and the rule does not fire.
                        if (bAllConditions == true) break;
                    }

                    rsCondition.MoveNext();
                }

                if (bConditionsMet)
                {
                    // regel gefunden // massnahmen durchführen
                    Recordset rsAction = DataMethods.grsGetDBRecordsetCache(oClientinfo, "*", "tdImportDetectionRuleActions", "SimpleActionsValue IS NOT NULL AND UseAction=-1 AND ImportDetectionRuleID=" + lRuleID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (!rsAction.EOF)
                    {
                        bool bRunUpdate = false;
                        while (!rsAction.EOF)
                        {

                            int iDetectionActionsValue = rsAction["SimpleActionsValue"].lValue;
                            if (iDetectionActionsValue == 0)
                            {
                                rsAction.MoveNext();
                                continue;
                            }

                            switch (rsAction["DetectionActionName"].sValue)
                            {
                                case "TemplateID":
                                    // A template is set only when the record has none yet, and
                                    // this action alone leaves no recognition mark.
                                    if (rsRecord["TemplateID"].lValue == 0) DataMethods2.glDBUpdate(oClientinfo, sUpdateTable, "TemplateID=" + iDetectionActionsValue, sFindClause);
                                    break;
                                case "CustomerID":
                                    // Partner assignments are skipped for records already routed
                                    // to an impersonal account, and only the first rule that sets
                                    // a customer takes effect.
                                    if (rsRecord["ImpersonalAccountID"].lValue == 0)
                                    {
                                        // nur einmal eine Zuordnung vornehmen
                                        if (rsRecord["CustomerID"].lValue == 0)
                                        {
                                            if (DataMethods2.glDBUpdate(oClientinfo, sUpdateTable, "CustomerID=" + iDetectionActionsValue, sFindClause) == 1)
                                            {
                                                rsRecord["CustomerID"].Value = iDetectionActionsValue;
                                                bRunUpdate = true;
                                            }
                                        }
                                    }
                                    break;
                                case "SupplierID":
                                    if (rsRecord["ImpersonalAccountID"].lValue == 0)
                                    {
                                        // nur einmal eine Zuordnung vornehmen
                                        if (rsRecord["SupplierID"].lValue == 0)
                                        {
                                            if (DataMethods2.glDBUpdate(oClientinfo, sUpdateTable, "SupplierID=" + iDetectionActionsValue, sFindClause) == 1)
                                            {
                                                rsRecord["SupplierID"].Value = iDetectionActionsValue;
                                                bRunUpdate = true;
                                            }
                                        }
                                    }
                                    break;
                                case "OpenItemCredID":
                                    if (rsRecord["ImpersonalAccountID"].lValue == 0)
                                    {
                                        // Links the given creditor open item to the record and,
                                        // when no supplier is assigned yet, takes the supplier
                                        // from that open item.
                                        if (mbInsertOpenItemsRecord(oClientinfo, rsRecord, iDetectionActionsValue, wfClientType.Supplier))
                                        {
                                            if (rsRecord["SupplierID"].lValue == 0)
                                            {
                                                int iSupplierID = DataMethods.glGetDBValue(oClientinfo, "SupplierID", "tdOpenItemsCredMain", "OpenItemID=" + iDetectionActionsValue, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                                                if (iSupplierID > 0)
                                                {
                                                    if (DataMethods2.glDBUpdate(oClientinfo, sUpdateTable, "SupplierID=" + iSupplierID, sFindClause) == 1) rsRecord["SupplierID"].Value = iSupplierID;
                                                }
                                            }
                                            bRunUpdate = true;
                                        }
                                    }
                                    break;
                                case "OpenItemDebtID":
                                    if (rsRecord["ImpersonalAccountID"].lValue == 0)
                                    {
                                        // Links the given debtor open item to the record and, when
                                        // no customer is assigned yet, takes the customer from
                                        // that open item.
                                        if (mbInsertOpenItemsRecord(oClientinfo, rsRecord, iDetectionActionsValue, wfClientType.Customer))
                                        {
                                            if (rsRecord["CustomerID"].lValue == 0)
                                            {
                                                int lCustomerID = DataMethods.glGetDBValue(oClientinfo, "CustomerID", "tdOpenItemsDebtMain", "OpenItemID=" + iDetectionActionsValue, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                                                if (lCustomerID > 0)
                                                {
                                                    if (DataMethods2.glDBUpdate(oClientinfo, sUpdateTable, "CustomerID=" + lCustomerID, sFindClause) == 1) rsRecord["CustomerID"].Value = lCustomerID;
                                                }
                                            }
                                            bRunUpdate = true;
                                        }
                                    }
                                    break;
                                case "ImpersonalAccountID":
                                    // nur Buchungskonto eintragen und bei den Konten hoch lassen
                                    if (DataMethods2.glDBUpdate(oClientinfo, sUpdateTable, "ImpersonalAccountID=" + iDetectionActionsValue, sFindClause) == 1)
                                    {
                                        rsRecord["ImpersonalAccountID"].Value = iDetectionActionsValue;
                                        bRunUpdate = true;
                                    }
                                    break;
                                case "DivisionNr":
                                    if (DataMethods2.glDBUpdate(oClientinfo, sUpdateTable, "DivisionNr=" + iDetectionActionsValue, sFindClause) == 1)
                                    {
                                        rsRecord["DivisionNr"].Value = iDetectionActionsValue;
                                        bRunUpdate = true;
                                    }
                                    break;
                                case "CostCenterID":
                                    if (DataMethods2.glDBUpdate(oClientinfo, sUpdateTable, "CostCenterID=" + iDetectionActionsValue, sFindClause) == 1)
                                    {
                                        rsRecord["CostCenterID"].Value = iDetectionActionsValue;
                                        bRunUpdate = true;
                                    }
                                    break;
                                case "CostObjectiveID":
                                    if (DataMethods2.glDBUpdate(oClientinfo, sUpdateTable, "CostObjectiveID=" + iDetectionActionsValue, sFindClause) == 1)
                                    {
                                        rsRecord["CostObjectiveID"].Value = iDetectionActionsValue;
                                        bRunUpdate = true;
                                    }
                                    break;
                                case "BookingTextID":
                                    if (DataMethods2.glDBUpdate(oClientinfo, sUpdateTable, "BookingTextID=" + iDetectionActionsValue, sFindClause) == 1)
                                    {
                                        rsRecord["BookingTextID"].Value = iDetectionActionsValue;
                                        bRunUpdate = true;
                                    }
                                    break;
                            }

                            rsAction.MoveNext();
                        }
                        // Rules are recorded as their negative ID in BookingRecognition, e.g. rule
                        // 12 appends -12, which gsGetBookingRecognitionDescription later resolves
                        // to the rule's description.
                        if (bRunUpdate)
                        {
                            // Zuordungsinformation festhalten
                            // Regeln werden als negative ID abgelegt
                            string sBookingRecognition = (-1 * Math.Abs(lRuleID)).ToString();
                            mbUpdateBookingRecognition(oClientinfo, sBookingRecognition, sFindClause);
                        }
                    }
                }

                rsRules.MoveNext();
            }
            return true;
        }

        /// <summary>
        /// Looks for a customer number in the reference text and assigns the customer on the first
        /// number that resolves. The customer base number format supplies prefix, digit count and
        /// numeric flag. A type-1 detection prefix with its own digit count overrides count and
        /// numeric flag, while the number prefix always comes from the base format. Hits are
        /// recorded with recognition code 2, and the ScanCustomerNumber after-event receives the
        /// scanned text and the customer ID, 0 when none.
        /// </summary>
        private static bool mbScanCustomerNumber(ClientInfo oclientinfo, Recordset rsRecord)
        {
            // Bereits vollständig zugeordnet?
            if (rsRecord["CustomerID"].lValue != 0) return true;

            string sResult = "";
            int lCustomerID = 0;
            Recordset rsBaseNumbers = DataMethods.grsGetDBRecordset(oclientinfo, "Numeric,NumberPrefix,NumberDigits", "tdBaseNumberFormats", "EntityName='Customers'", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            bool bNumericBase = false;
            string sNumberPrefixBase = string.Empty;
            int lNumberDigitsBase = 0;

            if (!rsBaseNumbers.EOF)
            {
                bNumericBase = rsBaseNumbers["Numeric"].bValue;
                sNumberPrefixBase = rsBaseNumbers["NumberPrefix"].sValue;
                lNumberDigitsBase = rsBaseNumbers["NumberDigits"].lValue;
            }

            Recordset rsCustomerNumber = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdImportDetectionPrefixes", "DetectionPrefixType=1", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            string sField = rsRecord["RefText"].sValue;
            while (!rsCustomerNumber.EOF)
            {
                int lNumberDigits = rsCustomerNumber["NumberDigits"].lValue;
                bool bNumeric;
                string sNumberPrefix = sNumberPrefixBase;
                if (lNumberDigits > 0)
                    bNumeric = rsCustomerNumber["Numeric"].bValue;
                else
                {
                    lNumberDigits = lNumberDigitsBase;
                    bNumeric = bNumericBase;
                }

                // sResult is passed by reference and left unchanged when the detection prefix does
                // not occur, so a value from an earlier prefix can reach this iteration's check.
                mbScanField(oclientinfo, sField, rsCustomerNumber["DetectionPrefix"].sValue, bNumeric, sNumberPrefix, lNumberDigits, ref sResult);
                if (sResult.bIsNotNullOrEmpty())
                {
                    lCustomerID = mlGetCustomerID(oclientinfo, sResult);
                    if (lCustomerID != 0)
                    {
                        string customerNrMethod = DataTools.gsStr2Sql(((int)wfBookingRecognition.MatchedByCostumerID).ToString());
                        // COALESCE appends the code to existing recognition codes, or starts the
                        // list when the column is NULL.
                        DataMethods2.glDBUpdate(oclientinfo, sBankAccountImportRecords, "CustomerID=" + lCustomerID + ",BookingRecognition=COALESCE(BookingRecognition + ';' + " + customerNrMethod + ", " + customerNrMethod + ")", "BankRecordID=" + rsRecord["BankRecordID"].lValue);
                        rsRecord["CustomerID"].Value = lCustomerID;
                        break;
                    }
                }

                rsCustomerNumber.MoveNext();
            }

            DynamicObject UserEvent = new DynamicObject();
            UserEvent.set_Prop("Record", rsRecord);
            UserEvent.set_Prop("Result", sResult);
            UserEvent.set_Prop("CustomerID", lCustomerID);
            SysEvents.gbRaiseAfterEventObject(oclientinfo, "BankRecords", "ScanCustomerNumber", "", UserEvent);

            return true;
        }
        /// <summary>
        /// Supplier counterpart of mbScanCustomerNumber using type-2 detection prefixes. It stops
        /// at the first non-empty scan result and resolves only that one, matching either the
        /// supplier's reference number or supplier number.
        /// </summary>
        private static bool mbScanSupplierNumber(ClientInfo oclientinfo, Recordset rsRecord)
        {
            // Bereits vollständig zugeordnet?
            if (rsRecord["SupplierID"].lValue != 0) return true;

            string sResult = "";
            int lSupplierID = 0;
            Recordset rsBaseNumbers = DataMethods.grsGetDBRecordset(oclientinfo, "Numeric,NumberPrefix,NumberDigits", "tdBaseNumberFormats", "EntityName='Suppliers'", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            bool bNumericBase = false;
            string sNumberPrefixBase = string.Empty;
            int lNumberDigitsBase = 0;

            if (!rsBaseNumbers.EOF)
            {
                bNumericBase = rsBaseNumbers["Numeric"].bValue;
                sNumberPrefixBase = rsBaseNumbers["NumberPrefix"].sValue;
                lNumberDigitsBase = rsBaseNumbers["NumberDigits"].lValue;
            }

            Recordset rsSupplierNumber = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdImportDetectionPrefixes", "DetectionPrefixType=2", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            string sField = rsRecord["RefText"].sValue;
            while (!rsSupplierNumber.EOF)
            {
                int lNumberDigits = rsSupplierNumber["NumberDigits"].lValue;
                bool bNumeric;
                string sNumberPrefix = sNumberPrefixBase;
                if (lNumberDigits > 0)
                    bNumeric = rsSupplierNumber["Numeric"].bValue;
                else
                {
                    lNumberDigits = lNumberDigitsBase;
                    bNumeric = bNumericBase;
                }

                mbScanField(oclientinfo, sField, rsSupplierNumber["DetectionPrefix"].sValue, bNumeric, sNumberPrefix, lNumberDigits, ref sResult);
                if (sResult.bIsNotNullOrEmpty())
                {
                    break;
                }

                rsSupplierNumber.MoveNext();
            }



            if (sResult.bIsNotNullOrEmpty())
            {
                lSupplierID = mlGetSupplierID(oclientinfo, sResult);
                if (lSupplierID != 0)
                {
                    string supplierNrMethod = DataTools.gsStr2Sql(((int)wfBookingRecognition.MatchedBySupplierID).ToString());
                    DataMethods2.glDBUpdate(oclientinfo, sBankAccountImportRecords, "SupplierID=" + lSupplierID + ",BookingRecognition=COALESCE(BookingRecognition + ';' + " + supplierNrMethod + ", " + supplierNrMethod + ")", "BankRecordID=" + rsRecord["BankRecordID"].lValue);
                    rsRecord["SupplierID"].Value = lSupplierID;
                }
            }

            DynamicObject UserEvent = new DynamicObject();
            UserEvent.set_Prop("Record", rsRecord);
            UserEvent.set_Prop("Result", sResult);
            UserEvent.set_Prop("SupplierID", lSupplierID);
            SysEvents.gbRaiseAfterEventObject(oclientinfo, "BankRecords", "ScanSupplierNumber", "", UserEvent);

            return true;
        }
        /// <summary>
        /// Public rescan of creditor invoice numbers for one record; the division restriction comes
        /// from the general property.
        /// </summary>
        public static bool gbScanOrderNumberCred(ClientInfo oClientinfo, int lBankRecordID)
        {
            bool bNoOpenItemsOtherDivisions = GeneralProperties.gbGetGeneralProperty(oClientinfo, "Accounting_NoOpenItemsOtherDivisions");

            return mbScanOrderNumberCred(oClientinfo, mGetImportRecords(oClientinfo, lBankRecordID), bNoOpenItemsOtherDivisions);
        }
        /// <summary>
        /// Public rescan of debtor invoice numbers for one record; the division restriction comes
        /// from the general property.
        /// </summary>
        public static bool gbScanOrderNumberDebt(ClientInfo oClientinfo, int lBankRecordID)
        {
            bool bNoOpenItemsOtherDivisions = GeneralProperties.gbGetGeneralProperty(oClientinfo, "Accounting_NoOpenItemsOtherDivisions");

            return mbScanOrderNumberDebt(oClientinfo, mGetImportRecords(oClientinfo, lBankRecordID), bNoOpenItemsOtherDivisions);
        }

        /// <summary>
        /// Finds debtor open items for one record and links them. First, invoice numbers in RefText
        /// (or PaymentRefInfo when RefText is empty) are scanned via type-3 detection prefixes and
        /// the RG number range. If SearchReferenceText is on, open item ReferenceText is then
        /// searched by PaymentRefInfo, by prefixed text in RefText and by RefText1-4. Finally
        /// amounts are matched via msFindOpenItems. Links are made only for the record's customer,
        /// filled from the found open items when empty. Always returns true and raises
        /// ScanOrderNumberDebt.
        /// </summary>
        private static bool mbScanOrderNumberDebt(ClientInfo oClientinfo, Recordset rsRecord, bool bNoOpenItemsOtherDivisions)
        {
            string sField = rsRecord["RefText"].sValue;
            string sResult = string.Empty;
            string sOpenItems = string.Empty;
            int lDivisionNr = rsRecord["DivisionNr"].lValue;
            if (lDivisionNr == 0)
            {
                lDivisionNr = oClientinfo.oClientProperties.lDivisionNr;
            }

            if (sField.bIsNullOrEmpty()) sField = rsRecord["PaymentRefInfo"].sValue;

            if (sField.bIsNotNullOrEmpty())
            {
                // Base Parameters
                Recordset rsBaseNumbers = DataMethods.grsGetDBRecordset(oClientinfo, "NumberInitials,DigitsYear,DigitsNumber,DigitsDivision,DelimiterChar", "tdOrderNumberRanges", "OrderType=0 AND NumberRange='RG'", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                int lNumberDigits = 0;
                int lYearDigits = 0;
                int lDivisionDigits = 0;
                string sNumberPrefix = string.Empty;
                string sDelimiter = string.Empty;
                if (!rsBaseNumbers.EOF)
                {
                    sNumberPrefix = rsBaseNumbers["NumberInitials"].sValue;
                    lNumberDigits = rsBaseNumbers["DigitsNumber"].lValue;
                    lYearDigits = rsBaseNumbers["DigitsYear"].lValue;
                    lDivisionDigits = rsBaseNumbers["DigitsDivision"].lValue;
                    sDelimiter = rsBaseNumbers["DelimiterChar"].sValue;
                }

                // 1. Durchlauf mit Prefix -> Base Nr.
                Recordset rsReader = DataMethods.grsGetDBRecordset(oClientinfo, "*", "tdImportDetectionPrefixes", "DetectionPrefixType=3", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (!rsReader.EOF)
                {
                    while (!rsReader.EOF)
                    {
                        int lNumberDigitsPrefix = rsReader["NumberDigits"].lValue;
                        string sNumberPrefixPrefix = rsReader["DetectionPrefix"].sValue;
                        // Per prefix, the fixed-length prefix scan is tried first, and only if it
                        // adds nothing does the structured scan by number range run; results from
                        // all prefixes accumulate semicolon-separated in sResult.
                        if (!mbScanOrderField(oClientinfo, sField, sNumberPrefixPrefix, lNumberDigitsPrefix, sNumberPrefix, ref sResult, wfClientType.Customer))
                            mbScanOrderField(oClientinfo, sField, sNumberPrefixPrefix, sNumberPrefix, lNumberDigits, lYearDigits, lDivisionDigits, sDelimiter, ref sResult);
                        rsReader.MoveNext();
                    }
                    // 2. Durchlauf ohne Custom Prefix
                    if (sResult.bIsNullOrEmpty())
                    {
                        // Second pass, only when the first found nothing: a plain scan after each
                        // prefix without number range, numeric only when the prefix has a digit
                        // count, stopping at the first result.
                        rsReader.MoveFirst();
                        while (!rsReader.EOF)
                        {
                            int lNumberDigitsHardPrefix = rsReader["NumberDigits"].lValue;
                            string sOPNumberPrefix = rsReader["DetectionPrefix"].sValue;
                            mbScanField(oClientinfo, sField, sOPNumberPrefix, lNumberDigitsHardPrefix > 0 && rsReader["Numeric"].bValue, "", lNumberDigitsHardPrefix, ref sResult);
                            if (sResult.bIsNotNullOrEmpty())
                            {
                                break;
                            }

                            rsReader.MoveNext();
                        }

                    }
                }

                // Durch das Suchen nach Referenzfeldern kann es zu kollisionen kommen da versucht wird die Kundennummer als Reference-Wert zu übernehmen
                // Sucherrgebnis in OffenemPosten suchen
                if (sResult.bIsNotNullOrEmpty())
                {
                    // mit Kundennummer
                    sOpenItems = msGetOpenItemsDebt(oClientinfo, sResult, rsRecord["CustomerID"].lValue, false, bNoOpenItemsOtherDivisions, lDivisionNr);

                    // offeneposten gefunden ? // sonst auch erledigte offene posten
                    if (sOpenItems.bIsNullOrEmpty()) sOpenItems = msGetOpenItemsDebt(oClientinfo, sResult, rsRecord["CustomerID"].lValue, true, bNoOpenItemsOtherDivisions, lDivisionNr);
                }
            }

            // Hat nichts gefunden; Prüfung der Bankfelder, wenn gewünscht

            if (sOpenItems.bIsNullOrEmpty())
            {
                // Runs only when number scanning found no open item and SearchReferenceText is on.
                // The open items are then filtered by the record's customer, if any, and by
                // division when restricted.
                if (DataMethods.gbGetDBValue(oClientinfo, "PropertyValue", "tdImportDetectionGeneral", "PropertyName='SearchReferenceText'", false, PublicEnums.wfEnumDataSources.wfDataSourceData))
                {
                    string PaymentRefInfo = rsRecord["PaymentRefInfo"].sValue;
                    Recordset rsPrefixes = null;

                    string sClause = string.Empty;
                    int lCustomerID = rsRecord["CustomerID"].lValue;

                    if (lCustomerID != 0) sClause = sClause.gsClauseAnd("CustomerID=" + lCustomerID);
                    if (bNoOpenItemsOtherDivisions) sClause = sClause.gsClauseAnd("DivisionNr=" + lDivisionNr);

                    // PaymentRefInfo is compared with the open item's ReferenceText, first with
                    // each type-5 prefix put in front and then on its own; without type-5 prefixes
                    // only the plain comparison runs.
                    if (!PaymentRefInfo.bIsNullOrEmpty())
                    {
                        rsPrefixes = DataMethods.grsGetDBRecordset(oClientinfo, "*", "tdImportDetectionPrefixes", "DetectionPrefixType=5", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (rsPrefixes.EOF)
                        {
                            int lFind = DataMethods.glGetDBValue(oClientinfo, "OpenItemID", "tdOpenItemsDebtMain", sClause.gsClauseAnd("ReferenceText=" + PaymentRefInfo.gs2Sql()), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                            if (lFind != 0) sOpenItems = lFind.ToString();
                        }
                        else
                        {
                            // flexibles rechnungsformat > ref + 13 (300023713) xxx 300/23713
                            while (!rsPrefixes.EOF)
                            {
                                string sPrefix1 = rsPrefixes["DetectionPrefix"].sValue;
                                int iFind = DataMethods.glGetDBValue(oClientinfo, "OpenItemID", "tdOpenItemsDebtMain", sClause.gsClauseAnd("ReferenceText=" + (sPrefix1 + PaymentRefInfo).gs2Sql()), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                                if (iFind != 0)
                                {
                                    sOpenItems = iFind.ToString();
                                    break;
                                }

                                rsPrefixes.MoveNext();
                            }

                            // nix gefunden, dann ohne prefix suchen
                            if (sOpenItems.bIsNullOrEmpty())
                            {
                                int iFind = DataMethods.glGetDBValue(oClientinfo, "OpenItemID", "tdOpenItemsDebtMain", sClause.gsClauseAnd("ReferenceText=" + PaymentRefInfo.gs2Sql()), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                                if (iFind != 0) sOpenItems = iFind.ToString();
                            }
                        }
                    }
                    // Textkalsammer Prüfung
                    // flexibles rechnungsformat > ref + 15 (300023713) xxx 300/23713

                    if (sOpenItems.bIsNullOrEmpty())
                    {
                        // Next, each type-5 prefix is searched in RefText and the text after it
                        // becomes the reference. With a digit count, numeric prefixes collect that
                        // many digits and others cut to that length; without one, numeric prefixes
                        // keep the number part.
                        sField = rsRecord["RefText"].sValue;
                        if (!string.IsNullOrEmpty(sField))
                        {
                            if (rsPrefixes == null)
                            {
                                rsPrefixes = DataMethods.grsGetDBRecordset(oClientinfo, "*", "tdImportDetectionPrefixes", "DetectionPrefixType=5", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                            } else
                            {
                                rsPrefixes.MoveFirst();
                            }
                            while (!rsPrefixes.EOF)
                            {
                                // gem benutzerhandbuch muss nach allen nummero-prefixes ebenfalls geschaut werden
                                string sValue = string.Empty;
                                string sDetectionPrefix = rsPrefixes["DetectionPrefix"].sValue;
                                bool bNumeric = rsPrefixes["Numeric"].bValue;
                                if (!string.IsNullOrEmpty(sDetectionPrefix))
                                {
                                    int lPos = sField.IndexOf(sDetectionPrefix);
                                    if (lPos > -1)
                                    {
                                        lPos += sDetectionPrefix.Length;
                                        sValue = sField.Substring(lPos);
                                        if (!string.IsNullOrEmpty(sValue))
                                        {
                                            int iLen = rsPrefixes["NumberDigits"].lValue;
                                            if (iLen > 0)
                                            {
                                                if (bNumeric)
                                                {
                                                    char[] Chars = sValue.ToCharArray();
                                                    sValue = string.Empty;
                                                    int iFound = 0;
                                                    foreach (char c in Chars)
                                                    {
                                                        if (char.IsNumber(c))
                                                        {
                                                            sValue += c;
                                                            iFound++;
                                                            // Digits are collected across other characters until
                                                            // the count is reached, e.g. digit count 4 and text
                                                            // " 12-34x" give 1234.
                                                            if (iFound == iLen) break;
                                                        }
                                                    }
                                                }
                                                else
                                                {
                                                    if (sValue.Length > iLen)
                                                    {
                                                        sValue = sValue.Substring(0, iLen);
                                                    }
                                                }
                                            }
                                            else if (bNumeric)
                                            {
                                                sValue = StringFunctions.gsGetNumber(sValue);
                                            }
                                        }
                                    }
                                    if (!string.IsNullOrEmpty(sValue))
                                    {
                                        // Prüfung erst Rechnungsnummer
                                        int lFind = DataMethods.glGetDBValue(oClientinfo, "OpenItemID", "tdOpenItemsDebtMain", sClause.gsClauseAnd("ReferenceText=" + sValue.gs2Sql()), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                                        // If the extracted value alone matches no ReferenceText,
                                        // the prefix (reduced to its number part when numeric) is
                                        // put in front and tried again.
                                        if (lFind == 0)
                                        {
                                            // Nummernprefix hinzufügen
                                            if (bNumeric)
                                            {
                                                sDetectionPrefix = StringFunctions.gsGetNumber(sDetectionPrefix);
                                            }
                                            lFind = DataMethods.glGetDBValue(oClientinfo, "OpenItemID", "tdOpenItemsDebtMain", sClause.gsClauseAnd("ReferenceText=" + (sDetectionPrefix + sValue).gs2Sql()), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                                        }

                                        // wurde etwas gefunden ?
                                        if (lFind != 0)
                                        {
                                            sOpenItems = lFind.ToString();
                                            break;
                                        }
                                    }
                                }
                                rsPrefixes.MoveNext();
                            }
                        }
                    }
                    // ohne flexible Rechnungsnummer suchen
                    if (sOpenItems.bIsNullOrEmpty())
                    {
                        // Last reference attempt: RefText1 to RefText4 are each compared whole,
                        // skipping values of 31 or more characters.
                        for (int lCounter = 1; lCounter < 5; lCounter++)
                        {
                            PaymentRefInfo = rsRecord["RefText" + lCounter].sValue;
                            if (!string.IsNullOrEmpty(PaymentRefInfo) && PaymentRefInfo.Length < 31)
                            {
                                int lFind = DataMethods.glGetDBValue(oClientinfo, "OpenItemID", "tdOpenItemsDebtMain", sClause.gsClauseAnd("ReferenceText=" + PaymentRefInfo.gs2Sql()), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                                if (lFind != 0)
                                {
                                    sOpenItems = lFind.ToString();
                                    break;
                                }
                            }
                        }
                    }
                }
            }

            // Suche nach offenen Posten über den Betrag
            if (sOpenItems.bIsNullOrEmpty())
            {
                // Amount matching also replaces sResult, so the event then reports matched IDs
                // rather than scanned text; msFindOpenItems has already inserted its own link
                // rows.
                sOpenItems = msFindOpenItems(oClientinfo, rsRecord, wfClientType.Customer, bNoOpenItemsOtherDivisions);
                sResult = sOpenItems;
            }

            // gefunden OEPOS dann Datensatz erstellen
            if (sOpenItems.bIsNotNullOrEmpty())
            {
                int lBankRecordID = rsRecord["BankRecordID"].lValue;
                bool bRecordCreated = false;

                // Without a customer, the customer of the found open items is taken, so the links
                // below can be limited to that customer.
                if (rsRecord["CustomerID"].lValue == 0)
                {
                    int lCustomerID = DataMethods.glGetDBValue(oClientinfo, "CustomerID", "tdOpenItemsDebtMain", "OpenItemID IN (" + sOpenItems + ")", 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (lCustomerID > 0)
                    {
                        rsRecord["CustomerID"].Value = lCustomerID;
                        DataMethods2.glDBUpdate(oClientinfo, sBankAccountImportRecords, "CustomerID=" + lCustomerID, "BankRecordID=" + lBankRecordID);
                    }
                }

                if (rsRecord["CustomerID"].lValue > 0)
                {
                    StringBuilder sbClause = new StringBuilder("CustomerID=");
                    sbClause.Append(rsRecord["CustomerID"].lValue);
                    sbClause.Append(" AND OpenItemID IN (");
                    sbClause.Append(sOpenItems);
                    sbClause.Append(")");

                    FastRecordset rsFastOpenItems = DataMethods.gfrsGetFastRecordset(oClientinfo, "OpenItemID,DivisionNr", "tdOpenItemsDebtMain", sbClause.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // Only open items in the division of the first returned row are linked, and
                    // existing links are skipped, which keeps rows inserted by msFindOpenItems
                    // from being added twice.
                    if (!rsFastOpenItems.EOF)
                    {
                        int divisionNr = rsFastOpenItems[1].lValue;

                        while (!rsFastOpenItems.EOF)
                        {
                            if (divisionNr == rsFastOpenItems[1].lValue)
                            {
                                int iOpenItemID = rsFastOpenItems[0].lValue;

                                string sFindClause = "BankRecordID=" + lBankRecordID + " AND OpenItemType=0 AND OpenItemID=" + iOpenItemID;
                                if (!DataMethods.gbDBExists(oClientinfo, "BankRecordID", "tdBankAccountImportRecordOpenItems", sFindClause, PublicEnums.wfEnumDataSources.wfDataSourceData))
                                {
                                    if (mbInsertOpenItemsRecord(oClientinfo, rsRecord, iOpenItemID, wfClientType.Customer)) bRecordCreated = true;
                                }
                            }
                            rsFastOpenItems.MoveNext();
                        }
                    }
                }
                // Booking Recognition angeben
                if (bRecordCreated) mbUpdateBookingRecognition(oClientinfo, wfBookingRecognition.MatchedByOpenItem, "BankRecordID=" + lBankRecordID);
            }

            DynamicObject UserEvent = new DynamicObject();
            UserEvent.set_Prop("Record", rsRecord);
            UserEvent.set_Prop("Result", sResult);
            // Open item IDs reach the event semicolon-separated, the same separator used for
            // scanned numbers.
            UserEvent.set_Prop("OpenItems", sOpenItems.Replace(",", ";"));
            SysEvents.gbRaiseAfterEventObject(oClientinfo, "BankRecords", "ScanOrderNumberDebt", "", UserEvent);

            return true;
        }

        /// <summary>
        /// Creditor counterpart of mbScanOrderNumberDebt: RE number range of order type 1, type-4
        /// detection prefixes and supplier open items. The reference search compares PaymentRefInfo
        /// with the open item number and runs only when PaymentRefInfo is not empty; there is no
        /// prefix scan of RefText. Links are limited to the record's supplier.
        /// </summary>
        private static bool mbScanOrderNumberCred(ClientInfo oClientinfo, Recordset rsRecord, bool bNoOpenItemsOtherDivisions)
        {
            string sField = rsRecord["RefText"].sValue;
            string sResult = string.Empty;
            string sOpenItems = string.Empty;
            string sPaymentRefInfo = rsRecord["PaymentRefInfo"].sValue;
            int lDivisionNr = rsRecord["DivisionNr"].lValue;
            if (lDivisionNr == 0)
            {
                lDivisionNr = oClientinfo.oClientProperties.lDivisionNr;
            }

            if (sField.bIsNullOrEmpty()) sField = sPaymentRefInfo;

            if (sField.bIsNotNullOrEmpty())
            {
                // Base Parameters
                Recordset rsBaseNumbers = DataMethods.grsGetDBRecordset(oClientinfo, "NumberInitials,DigitsYear,DigitsNumber,DigitsDivision,DelimiterChar", "tdOrderNumberRanges", "OrderType=1 AND NumberRange='RE'", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                int lNumberDigits = 0;
                int lYearDigits = 0;
                int lDivisionDigits = 0;
                string sNumberPrefix = string.Empty;
                string sDelimiter = string.Empty;
                if (!rsBaseNumbers.EOF)
                {
                    sNumberPrefix = rsBaseNumbers["NumberInitials"].sValue;
                    lNumberDigits = rsBaseNumbers["DigitsNumber"].lValue;
                    lYearDigits = rsBaseNumbers["DigitsYear"].lValue;
                    lDivisionDigits = rsBaseNumbers["DigitsDivision"].lValue;
                    sDelimiter = rsBaseNumbers["DelimiterChar"].sValue;
                }

                // 1. Durchlauf mit Prefix -> Base Nr.
                Recordset rsReader = DataMethods.grsGetDBRecordset(oClientinfo, "*", "tdImportDetectionPrefixes", "DetectionPrefixType=4", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (!rsReader.EOF)
                {
                    while (!rsReader.EOF)
                    {
                        int lNumberDigitsPrefix = rsReader["NumberDigits"].lValue;
                        string sOPNumberPrefixPrefix = rsReader["DetectionPrefix"].sValue;
                        if (!mbScanOrderField(oClientinfo, sField, sOPNumberPrefixPrefix, lNumberDigitsPrefix, sNumberPrefix, ref sResult, wfClientType.Supplier))
                            mbScanOrderField(oClientinfo, sField, sOPNumberPrefixPrefix, sNumberPrefix, lNumberDigits, lYearDigits, lDivisionDigits, sDelimiter, ref sResult);
                        rsReader.MoveNext();
                    }
                    // 2. Durchlauf ohne Custom Prefix
                    if (sResult.bIsNullOrEmpty())
                    {
                        rsReader.MoveFirst();
                        while (!rsReader.EOF)
                        {
                            int lNumberDigitsHardPrefix = rsReader["NumberDigits"].lValue;
                            string sOPNumberPrefix = rsReader["DetectionPrefix"].sValue;
                            mbScanField(oClientinfo, sField, sOPNumberPrefix, lNumberDigitsHardPrefix > 0 && rsReader["Numeric"].bValue, "", lNumberDigitsHardPrefix, ref sResult);
                            if (sResult.bIsNotNullOrEmpty())
                            {
                                break;
                            }

                            rsReader.MoveNext();
                        }

                    }
                }
                // Sucherrgebnis in OffenemPosten suchen
                if (sResult.bIsNotNullOrEmpty())
                {
                    // mit lieferantennummer
                    sOpenItems = msGetOpenItemsCred(oClientinfo, sResult, rsRecord["SupplierID"].lValue, false, bNoOpenItemsOtherDivisions, lDivisionNr);
                    // offeneposten gefunden ?
                    if (sOpenItems.bIsNullOrEmpty()) sOpenItems = msGetOpenItemsCred(oClientinfo, sResult, rsRecord["SupplierID"].lValue, true, bNoOpenItemsOtherDivisions, lDivisionNr);
                }
            }

            // The reference search needs both an empty result so far and a PaymentRefInfo value.
            if (sOpenItems.bIsNullOrEmpty() && !string.IsNullOrEmpty(sPaymentRefInfo))
            { // Prüfung der Bankfelder, wenn gewünscht, sonst wir das Ergebnis nicht zugeordnet
                if (DataMethods.gbGetDBValue(oClientinfo, "PropertyValue", "tdImportDetectionGeneral", "PropertyName='SearchReferenceText'", false, PublicEnums.wfEnumDataSources.wfDataSourceData))
                {
                    string sClause = string.Empty;
                    int lSupplierID = rsRecord["SupplierID"].lValue;
                    if (lSupplierID != 0) sClause = sClause.gsClauseAnd("SupplierID=" + lSupplierID);
                    if (bNoOpenItemsOtherDivisions) sClause = sClause.gsClauseAnd("DivisionNr=" + lDivisionNr);



                    Recordset rsPrefixes = DataMethods.grsGetDBRecordset(oClientinfo, "*", "tdImportDetectionPrefixes", "DetectionPrefixType=5", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (rsPrefixes.EOF)
                    {
                        int lFind = DataMethods.glGetDBValue(oClientinfo, "OpenItemID", "tdOpenItemsCredMain", sClause.gsClauseAnd("OpenItemNr=" + sPaymentRefInfo.gs2Sql()), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (lFind != 0) sOpenItems = lFind.ToString();
                    }
                    else
                    {
                        // flexibles rechnungsformat
                        while (!rsPrefixes.EOF)
                        {
                            string sPrefix2 = rsPrefixes["DetectionPrefix"].sValue;
                            int lFind = DataMethods.glGetDBValue(oClientinfo, "OpenItemID", "tdOpenItemsCredMain", sClause.gsClauseAnd("OpenItemNr=" + (sPrefix2 + sPaymentRefInfo).gs2Sql()), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                            if (lFind != 0)
                            {
                                sOpenItems = lFind.ToString();
                                break;
                            }


                            rsPrefixes.MoveNext();
                        }
                        // nix gefunden, dann ohne prefix suchen
                        if (sOpenItems.bIsNullOrEmpty())
                        {
                            int lFind = DataMethods.glGetDBValue(oClientinfo, "OpenItemID", "tdOpenItemsCredMain", sClause.gsClauseAnd("OpenItemNr=" + sPaymentRefInfo.gs2Sql()), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                            if (lFind != 0) sOpenItems = lFind.ToString();
                        }
                    }
                }
            }

            // Suche nach offenen Posten über den Betrag
            if (sOpenItems.bIsNullOrEmpty())
            {
                // As on the debtor side, the amount match becomes the event's result and its link
                // rows already exist.
                sOpenItems = msFindOpenItems(oClientinfo, rsRecord, wfClientType.Supplier, bNoOpenItemsOtherDivisions);
                sResult = sOpenItems;
            }

            if (sOpenItems.bIsNotNullOrEmpty())
            {
                int lBankRecordID = rsRecord["BankRecordID"].lValue;
                bool bRecordCreated = false;
                if (rsRecord["SupplierID"].lValue == 0)
                {
                    int lSupplierID = DataMethods.glGetDBValue(oClientinfo, "SupplierID", "tdOpenItemsCredMain", "OpenItemID IN (" + sOpenItems + ")", 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (lSupplierID > 0)
                    {
                        rsRecord["SupplierID"].Value = lSupplierID;
                        DataMethods2.glDBUpdate(oClientinfo, sBankAccountImportRecords, "SupplierID=" + lSupplierID, "BankRecordID=" + lBankRecordID);
                    }
                }

                if (rsRecord["SupplierID"].lValue > 0)
                {
                    StringBuilder sbClause = new StringBuilder("SupplierID=");
                    sbClause.Append(rsRecord["SupplierID"].lValue);
                    sbClause.Append(" AND OpenItemID IN (");
                    sbClause.Append(sOpenItems);
                    sbClause.Append(")");

                    // Only open items in the division of the first returned row are linked;
                    // existing links with OpenItemType 1 are skipped.
                    FastRecordset rsFastOpenItems = DataMethods.gfrsGetFastRecordset(oClientinfo, "OpenItemID,DivisionNr", "tdOpenItemsCredMain", sbClause.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (!rsFastOpenItems.EOF)
                    {
                        int divisionNr = rsFastOpenItems[1].lValue;

                        while (!rsFastOpenItems.EOF)
                        {
                            if (divisionNr == rsFastOpenItems[1].lValue)
                            {
                                int iOpenItemID = rsFastOpenItems[0].lValue;

                                string sFindClause = "BankRecordID=" + lBankRecordID + " AND OpenItemType=1 AND OpenItemID=" + iOpenItemID;
                                if (!DataMethods.gbDBExists(oClientinfo, "BankRecordID", "tdBankAccountImportRecordOpenItems", sFindClause, PublicEnums.wfEnumDataSources.wfDataSourceData))
                                {
                                    if (mbInsertOpenItemsRecord(oClientinfo, rsRecord, iOpenItemID, wfClientType.Supplier)) bRecordCreated = true;
                                }
                            }
                            rsFastOpenItems.MoveNext();
                        }
                    }
                    // Booking Recognition angeben
                    if (bRecordCreated) mbUpdateBookingRecognition(oClientinfo, wfBookingRecognition.MatchedByOpenItem, "BankRecordID=" + lBankRecordID);
                }
            }

            DynamicObject UserEvent = new DynamicObject();
            UserEvent.set_Prop("Record", rsRecord);
            UserEvent.set_Prop("Result", sResult);
            UserEvent.set_Prop("OpenItems", sOpenItems.Replace(",", ";"));
            SysEvents.gbRaiseAfterEventObject(oClientinfo, "BankRecords", "ScanOrderNumberCred", "", UserEvent);

            return true;
        }

        /// <summary>
        /// Extracts the code following a prefix in a text and pads it to a fixed length. From each
        /// occurrence of sPrefix, spaces are skipped and characters collected (digits only when
        /// bNumeric) until lNumberDigits plus the number prefix length is reached. A digit count of
        /// -1 without number prefix stops at the first space after some text and returns the code
        /// unpadded. When the prefix does not occur, sResult is left unchanged. Example: prefix KD,
        /// 6 digits, text "KD 4711" gives 004711.
        /// </summary>
        private static bool mbScanField(ClientInfo oclientinfo, string sField, string sPrefix, bool bNumeric, string sNumberPrefix, int lNumberDigits, ref string sResult)
        {
            int lPos;
            bool bExit;
            string sChr;
            string sCode = "";
            int lDigits;

            int lEndCounter = 0;
            int lStartPos = 0;

            lDigits = lNumberDigits;
            if (sNumberPrefix.bIsNotNullOrEmpty()) lDigits += sNumberPrefix.Length;
            // At most 51 occurrences of the prefix are tried; the loop ends early once a code
            // other than the bare number prefix has been collected.
            while (!(lEndCounter > 50))
            {
                lEndCounter++;
                lPos = StringFunctions.InStr(lStartPos, sField, sPrefix, false);
                if (lPos == 0) return true;
                lPos += sPrefix.Length;
                lStartPos = lPos;
                bExit = false;
                while (!bExit)
                {
                    sChr = StringFunctions.Mid(sField, lPos, 1);

                    if (sChr != " ")
                    {
                        // Sonderläufe für OrderNumber nehmen
                        // Suche nach Prefix auf Überschneidung von Rechnungsnr mit Sonderschlüssel
                        if (sChr == sNumberPrefix && sCode.bIsNullOrEmpty() && sNumberPrefix.bIsNotNullOrEmpty())
                            sCode = sChr;
                        else if (bNumeric)
                        {
                            // In numeric mode the first non-digit ends the code for this
                            // occurrence.
                            if (StringFunctions.Asc(sChr) >= StringFunctions.Asc("0") && StringFunctions.Asc(sChr) <= StringFunctions.Asc("9"))
                                sCode += sChr;
                            else
                                break;
                        }
                        else
                            sCode += sChr;

                        // lDigits includes the number prefix length, so with number prefix K and 5
                        // digits collection stops after 6 characters.
                        if (sCode.Length >= lDigits && lDigits != -1)
                        {

                            break;
                        }
                    }
                    // muss identisch mit SearchInString
                    // steht in TsRechnungsnrTrenner - Wert ist jedoch immer Textrennzeichen ( ' ')
                    // & kann bei < 10.0.6 auch leerzeichen sein
                    // auf jeden fall muss bei < digits < 0 > gesucht werden bis ein trennzeichen vorhanden ist
                    else if (lNumberDigits == -1 && sCode.bIsNotNullOrEmpty())
                    {
                        break;
                    }
                    lPos++;
                    if (lPos > sField.Length)
                    {

                        break;
                    }
                }

                if (sCode.bIsNotNullOrEmpty() && sCode != sNumberPrefix)
                {
                    break;
                }
            }
            // The code is left-padded with zeros to lNumberDigits and prefixed with the number
            // prefix; a code already starting with the number prefix has it cut off before
            // padding.
            if (lDigits != -1)
            {
                // Sonderläufe für OrderNumber nehmen
                if (StringFunctions.Left(sCode, sNumberPrefix.Length) == sNumberPrefix && sNumberPrefix.bIsNotNullOrEmpty())
                    sResult = sNumberPrefix + StringFunctions.Right("000000000000000000000000000000000000" + StringFunctions.Mid(sCode, sNumberPrefix.Length), lNumberDigits);
                else
                    sResult = sNumberPrefix + StringFunctions.Right("000000000000000000000000000000000000" + sCode, lNumberDigits);
            }
            else
                sResult = sCode;
            return true;
        }



        /// <summary>
        /// Structured invoice number scan based on a number range. After the first occurrence of
        /// sPrefix it collects number prefix characters, digits and delimiters, then rebuilds each
        /// code as prefix, delimiter, division, year and number, each part left-padded with
        /// underscores. The underscores match any single character in the later LIKE lookup of
        /// msGetOpenItems, so shortened numbers still find their open item. Each distinct
        /// upper-cased code is appended to sResult, separated by semicolons. Always returns true.
        /// </summary>
        private static bool mbScanOrderField(ClientInfo oclientinfo, string sField, string sPrefix, string sNumberPrefix, int lNumberDigits, int lYearDigits, int lDivisionDigits, string sDelimiterChar, ref string sResult)
        {

            // Dieser setzt voraus das die OP-Nummern alle das gleiche Format haben

            int lPos;
            bool bExit;
            string sChr;
            string sCode = "";

            int lDigits;
            int lMaxDigits = 0;
            string[] asArray;
            string sNumber = "";
            string sYear = "";
            string sDivision = "";
            string sBuild;
            string sComma;

            string lastPosition = "";

            sComma = ",";

            // Expected code length: number and year digits, plus number prefix and delimiter when
            // a prefix exists, plus one delimiter per year or division part and the division
            // digits. Example: prefix RG, delimiter -, 4 year and 5 number digits and no division
            // give 5+4+2+1+1 = 13, as in RG-2024-00123.
            lDigits = lNumberDigits + lYearDigits;
            if (sNumberPrefix.bIsNotNullOrEmpty())
            {
                lDigits += sNumberPrefix.Length + sDelimiterChar.Length;
                lMaxDigits = sNumberPrefix.Length;
            }
            if (lYearDigits > 0) lDigits += sDelimiterChar.Length;
            if (lDivisionDigits > 0)
            {
                lDigits += sDelimiterChar.Length;
                lDigits += lDivisionDigits;
            }

            lPos = StringFunctions.InStr(0, sField, sPrefix, false);
            if (lPos == 0) return true;
            lPos += sPrefix.Length;

            while (lPos != 0)
            {
                sBuild = "";
                sCode = "";
                bExit = false;

                bool isLastPosition = false;
                while (!bExit)
                {
                    sChr = StringFunctions.Mid(sField, lPos, 1);

                    if (sChr != sComma)
                    {
                        // Characters that continue the number prefix, digits and the delimiter are
                        // collected; any other character ends the code.
                        if (sChr != " ")
                        {
                            // Sonderschlüssel
                            if (sCode + sChr == StringFunctions.Left(sNumberPrefix, (sCode + sChr).Length) && sNumberPrefix.bIsNotNullOrEmpty())
                                sCode += sChr;
                            else if (StringFunctions.Asc(sChr) >= StringFunctions.Asc("0") && StringFunctions.Asc(sChr) <= StringFunctions.Asc("9") || sDelimiterChar == sChr)
                                sCode += sChr;
                            else
                                break;

                            if (sCode.Length >= lDigits)
                            {
                                break;
                            }
                        }
                        else
                        {
                            // A space ends the code only once it is long enough without the number
                            // prefix; shorter codes continue past spaces.
                            if (sCode.Length >= lDigits - lMaxDigits)
                            {
                                break;
                            }
                        }
                    }
                    else
                    {
                        isLastPosition = true;
                        break;
                    }

                    lPos++;
                    if (lPos > sField.Length)
                    {

                        break;
                    }
                }

                if (sCode.bIsNotNullOrEmpty())
                {
                    if (sBuild.bIsNullOrEmpty())
                    {
                        if (StringFunctions.Left(sCode, sNumberPrefix.Length) == sNumberPrefix)
                            sCode = StringFunctions.Mid(sCode, sNumberPrefix.Length);
                        if (sDelimiterChar.bIsNotNullOrEmpty())
                        {
                            // Parts are taken from the right: last the number, before it the year,
                            // before that the division, each left-padded with underscores to its
                            // digit count. Example: RG-2024-123 with 4 year and 5 number digits
                            // becomes RG-2024-__123.
                            asArray = StringFunctions.Split(sCode, sDelimiterChar);
                            sNumber = asArray[asArray.Length - 1];
                            sNumber = StringFunctions.Right("______________________________" + sNumber, lNumberDigits);
                            if (asArray.Length > 1 && lYearDigits > 0)
                            {
                                sYear = asArray[asArray.Length - 2];
                                sYear = StringFunctions.Right("______________________________" + sYear, lYearDigits);
                            }
                            if (asArray.Length > 2 && lDivisionDigits > 0)
                            {
                                sDivision = asArray[asArray.Length - 3];
                                sDivision = StringFunctions.Right("______________________________" + sDivision, lDivisionDigits);
                            }
                            if (lDivisionDigits > 0) sBuild = sDivision + sDelimiterChar;
                            if (lYearDigits > 0) sBuild = sBuild + sYear + sDelimiterChar;
                            if (lNumberDigits > 0) sBuild += sNumber;
                        }
                        else
                            sBuild = StringFunctions.Right("______________________________" + sCode, lDigits - sNumberPrefix.Length);
                        sBuild = sNumberPrefix + sDelimiterChar + sBuild;
                    }
                    else if (lastPosition.Length >= sCode.Length)
                        sBuild = StringFunctions.Left(lastPosition, lastPosition.Length - sCode.Length) + sCode;
                    else
                        sBuild = sCode;
                    if (isLastPosition)
                        lastPosition = sBuild;
                    else
                        lastPosition = "";
                    sBuild = sBuild.ToUpper();
                    // Duplicates are skipped by a substring test on the accumulated result.
                    if (!sResult.Contains(sBuild))
                    {
                        if (sResult.bIsNotNullOrEmpty()) sResult = sResult + ";";
                        sResult = sResult + sBuild;
                    }
                }
                // Without a comma the search moves on to the next occurrence of sPrefix; after a
                // comma it continues right behind it, so a list such as 123,124 after one prefix
                // is read as separate codes.
                if (!isLastPosition)
                {
                    lPos = StringFunctions.InStr(lPos, sField, sPrefix, false);
                    if (lPos > 0) lPos = lPos + sPrefix.Length + 1;
                }
                else
                    lPos += 1;
            }
            return true;
        }

        /// <summary>
        /// Fixed-length scan for a custom detection prefix: each occurrence is read with the
        /// following lNumberDigits characters and added to sResult. If no open item number starts
        /// with the prefix, the prefix is cut off, and a remainder that is no open item number gets
        /// the base-prefix part of the prefix in front. Returns true only when a new number was
        /// added. Example: prefix XRG, base RG, 5 digits, text XRG12345 gives RG12345 when 12345 is
        /// unknown.
        /// </summary>
        private static bool mbScanOrderField(ClientInfo oClientinfo, string sField, string sNumberPrefix, int lNumberDigits, string sBaseNumberPrefix, ref string sResult, wfClientType lClient)
        {
            bool bReturn = false;
            if (!string.IsNullOrEmpty(sNumberPrefix) && !string.IsNullOrEmpty(sField) && lNumberDigits >= 1)
            {
                int lPrefixLength = sNumberPrefix.Length;
                int lAllDigits = lNumberDigits + lPrefixLength;
                int lSearchLength = sField.Length;
                // Prefix, base prefix and text are upper-cased, so matching ignores letter case
                // and results are stored in upper case.
                sNumberPrefix = sNumberPrefix.ToUpper();
                sBaseNumberPrefix = sBaseNumberPrefix.ToUpper();
                sField = sField.ToUpper();

                string sExtendedPrefix = string.Empty;
                bool bSplitted = false;

                // Prüfen ob Sonderprefix vorhanden ist
                string sTable;
                switch (lClient)
                {
                    case wfClientType.Customer:
                        sTable = "tdOpenItemsDebtMain";
                        break;
                    default:
                        sTable = "tdOpenItemsCredMain";
                        break;
                }
                var qParamOpenItemNr = new QueryParams("OpenItemNr", sNumberPrefix + "%");
                // If no open item number starts with the detection prefix, the prefix is no part
                // of real numbers and is handled as a separate marker.
                if (!DataMethods.gbDBExistsPQ(oClientinfo, "1", sTable, "OpenItemNr like @OpenItemNr", qParamOpenItemNr, PublicEnums.wfEnumDataSources.wfDataSourceData))
                {
                    bSplitted = true;

                    // relevanter Teil eines zusammengezogenen Prefix suchen
                    int iPrefixStart = sNumberPrefix.LastIndexOf(sBaseNumberPrefix);
                    if (iPrefixStart > -1)
                    {
                        sExtendedPrefix = sNumberPrefix.Substring(iPrefixStart, sBaseNumberPrefix.Length);
                        if (sExtendedPrefix != sBaseNumberPrefix) // kein check wenn nur Basis-Nummernprefix zur Verfügung steht
                        {
                            qParamOpenItemNr.AddParamString("OpenItemNr", sExtendedPrefix + "%");
                            if (!DataMethods.gbDBExistsPQ(oClientinfo, "1", sTable, "OpenItemNr like @OpenItemNr", qParamOpenItemNr, PublicEnums.wfEnumDataSources.wfDataSourceData))
                                sExtendedPrefix = string.Empty; // kein check, wenn nicht einmal das Basis-Nummernformat in der Datenbank vorhanden ist
                        }
                    }
                }

                int lStart = sField.IndexOf(sNumberPrefix, 0);
                while (lStart > -1)
                {
                    // An occurrence too close to the end for a full-length number ends the search,
                    // since later occurrences are even closer to the end.
                    if (lStart + lAllDigits > lSearchLength) return true;

                    string sInvoiceNumber = sField.Substring(lStart, lAllDigits).Trim();
                    if (!string.IsNullOrEmpty(sInvoiceNumber))
                    {
                        // Suche nach normalem Format bzw. ergänzter Basis-Nr.
                        if (bSplitted)
                        {
                            if (lPrefixLength <= sInvoiceNumber.Length)
                            {
                                // In marker mode the detection prefix is cut from the window,
                                // leaving only the number part.
                                sInvoiceNumber = sInvoiceNumber.Remove(0, lPrefixLength);
                            }
                            // A remainder that neither starts with the base prefix nor exists as
                            // an open item number gets the extended prefix in front.
                            if (!sInvoiceNumber.StartsWith(sBaseNumberPrefix))
                            {
                                qParamOpenItemNr.AddParamString("OpenItemNr", sInvoiceNumber);
                                if (!DataMethods.gbDBExistsPQ(oClientinfo, "1", sTable, "OpenItemNr=@OpenItemNr", qParamOpenItemNr, PublicEnums.wfEnumDataSources.wfDataSourceData))
                                {
                                    sInvoiceNumber = sExtendedPrefix + sInvoiceNumber;
                                }
                            }
                        }
                        // Suche nach Base-Nr
                        if (!sResult.Contains(sInvoiceNumber))
                        {
                            if (sResult.bIsNotNullOrEmpty()) sResult = sResult + ";";

                            sResult = sResult + sInvoiceNumber;
                            bReturn = true;
                        }
                    }
                    // The next search starts one character further, so overlapping occurrences are
                    // found too.
                    lStart = sField.IndexOf(sNumberPrefix, lStart + 1);
                }
            }
            return bReturn;
        }
        /// <summary>
        /// Customer ID for an exact customer number, or 0.
        /// </summary>
        private static int mlGetCustomerID(ClientInfo oclientinfo, string sCustomer)
        {
            return DataMethods.glGetDBValue(oclientinfo, "CustomerID", "tdCustomers", "CustomerNumber=" + sCustomer.gs2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
        }
        /// <summary>
        /// Supplier ID whose reference number or supplier number equals the text, or 0.
        /// </summary>
        private static int mlGetSupplierID(ClientInfo oclientinfo, string sSupplier)
        {
            return DataMethods.glGetDBValue(oclientinfo, "SupplierID", "tdSuppliers", sSupplier.gs2Sql() + " IN (ReferenceNumber,SupplierNumber)", 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
        }

        /// <summary>
        /// Debtor variant of msGetOpenItems.
        /// </summary>
        private static string msGetOpenItemsDebt(ClientInfo oClientinfo, string sOpenItemNumbers, int lCustomerID, bool bCompleted, bool bNoOpenItemsOtherDivisions, int lDivisionNr)
        {
            return msGetOpenItems(oClientinfo, sOpenItemNumbers, wfClientType.Customer, lCustomerID, bCompleted, bNoOpenItemsOtherDivisions, lDivisionNr);
        }

        /// <summary>
        /// Creditor variant of msGetOpenItems.
        /// </summary>
        private static string msGetOpenItemsCred(ClientInfo oClientinfo, string sOpenItemNumbers, int lSupplierID, bool bCompleted, bool bNoOpenItemsOtherDivisions, int lDivisionNr)
        {
            return msGetOpenItems(oClientinfo, sOpenItemNumbers, wfClientType.Supplier, lSupplierID, bCompleted, bNoOpenItemsOtherDivisions, lDivisionNr);
        }

        /// <summary>
        /// Resolves semicolon-separated open item numbers to a comma-separated list of open item
        /// IDs usable in an SQL IN clause. Each number is matched with LIKE, so underscores from
        /// mbScanOrderField act as wildcards; a number starting with a digit is retried with RG or
        /// RE in front. The search can be limited to the partner, to uncompleted open items and to
        /// one division, and numbers without a match are dropped.
        /// </summary>
        private static string msGetOpenItems(ClientInfo oClientinfo, string sOpenItemNumbers, wfClientType lClient, int lClientID, bool bCompleted, bool bNoOpenItemsOtherDivisions, int lDivisionNr)
        {
            string sClientIDName;
            string sTable;
            string sPrefix;

            switch (lClient)
            {
                case wfClientType.Customer:
                    sClientIDName = "CustomerID";
                    sTable = "tdOpenItemsDebtMain";
                    sPrefix = "RG";
                    break;
                default:
                    sClientIDName = "SupplierID";
                    sTable = "tdOpenItemsCredMain";
                    sPrefix = "RE";
                    break;
            }

            string sCondition = string.Empty;
            // The partner filter applies only for a known ID; with 0 all partners are searched.
            if (lClientID != 0) sCondition = " AND " + sClientIDName + "=" + lClientID;
            // bCompleted true drops this filter so completed open items are found too; callers try
            // uncompleted ones first.
            if (!bCompleted) sCondition += " AND Completed = 0";
            if (bNoOpenItemsOtherDivisions) sCondition = sCondition + " AND DivisionNr=" + lDivisionNr;

            // mehrere Nummern semikolonsepariert
            List<int> alOpenItemIDs = new List<int>();
            foreach (string sValue in StringFunctions.Split(sOpenItemNumbers, ";"))
            {
                string sOpenItem = sValue.Trim();

                if (!string.IsNullOrEmpty(sOpenItem))
                {
                    int lFind = DataMethods.glGetDBValue(oClientinfo, "OpenItemID", sTable, "OpenItemNr like " + sOpenItem.gs2Sql() + sCondition, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                    // Suchen mit Prefix bei Zahl
                    if (lFind == 0 && char.IsDigit(sOpenItem[0]))
                    {
                        lFind = DataMethods.glGetDBValue(oClientinfo, "OpenItemID", sTable, "OpenItemNr like " + (sPrefix + sOpenItem).gs2Sql() + sCondition, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    }

                    if (lFind > 0) alOpenItemIDs.Add(lFind);
                }
            }
            return string.Join(",", alOpenItemIDs);
        }

        /// <summary>
        /// Resets every detection result of one record (partners, impersonal account, template,
        /// division, recognition, booking text, cost assignments) and deletes its open item links,
        /// so a rescan starts from scratch. Exceptions are logged and return false.
        /// </summary>
        public static bool gbClearScannedInformation(ClientInfo oClientinfo, int lBankRecordID)
        {
            try
            {
                string FindClause = "BankRecordID=" + lBankRecordID;
                DataMethods2.glDBUpdate(oClientinfo, sBankAccountImportRecords, "CustomerID=0,SupplierID=0,ImpersonalAccountID=0,TemplateID=0,DivisionNr=0,BookingRecognition=NULL,BookingTextID=0,CostCenterID=0,CostObjectiveID=0", FindClause);
                DataMethods2.glDBDelete(oClientinfo, "tdBankAccountImportRecordOpenItems", FindClause);
            }
            catch (Exception e)
            {
                oClientinfo.LogSysEvent(e.ToString());
                return false;
            }
            return true;
        }

        /// <summary>
        /// Turns a record's recognition codes into readable text joined by "; ", showing each code
        /// once. A negative code is a rule ID, and its rule description goes to sTooltip, so with
        /// several rules the last one processed wins. Example: codes 2, -12, 2 give the
        /// customer-number and rule labels, with the description of rule 12 as tooltip.
        /// </summary>
        public static String gsGetBookingRecognitionDescription(ClientInfo oClientInfo, String[] aBookingRecognition, ref string sTooltip)
        {
            if (aBookingRecognition == null)
                return String.Empty;
            String BookingRecognition = String.Empty;
            foreach (String sRecognition in new HashSet<String>(aBookingRecognition))
            {
                int FoundAt = DataTypeFunctions.glCInt(sRecognition);
                if (FoundAt < 0)
                    sTooltip = DataMethods.gsGetDBValue(oClientInfo, "ImportDetectionRuleDesc", "tdImportDetectionRules", "ImportDetectionRuleID=" + Math.Abs(FoundAt), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (!string.IsNullOrEmpty(BookingRecognition))
                    BookingRecognition += "; ";
                BookingRecognition += msGetBookingRecognitionDescription(oClientInfo, FoundAt);
            }
            return BookingRecognition;
        }

        /// <summary>
        /// Maps a single recognition code to its translated label; negative codes are rule matches,
        /// and 0 or unknown positive codes give an empty string.
        /// </summary>
        private static string msGetBookingRecognitionDescription(ClientInfo oClientInfo, int lFoundAt)
        {
            switch (lFoundAt)
            {
                case (int)wfBookingRecognition.MatchedByOpenItem:
                    return Dictionary.gsTranslate(oClientInfo, "Beleg");
                case (int)wfBookingRecognition.MatchedByCostumerID:
                    return Dictionary.gsTranslate(oClientInfo, "Kundennummer");
                case (int)wfBookingRecognition.MatchedBySupplierID:
                    return Dictionary.gsTranslate(oClientInfo, "Lieferantennummer");
                case (int)wfBookingRecognition.MatchedByOpenItemDueDate:
                    return Dictionary.gsTranslate(oClientInfo, "Beleg nach Grundeinstellung: Fälligkeit");
                case (int)wfBookingRecognition.MatchedByOpenItemExactAmount:
                    return Dictionary.gsTranslate(oClientInfo, "Beleg nach Grundeinstellung: Genauer Betrag gem. ZKD");
                case (int)wfBookingRecognition.MatchedByBankData:
                    return Dictionary.gsTranslate(oClientInfo, "Bankverbindung");
                case (int)wfBookingRecognition.ManuallyAssigned:
                    return Dictionary.gsTranslate(oClientInfo, "Manuelle Zuordnung");
                case (int)wfBookingRecognition.PaypalTransactionId:
                    return Dictionary.gsTranslate(oClientInfo, "Paypal E-Mail");
                default:
                    if (lFoundAt < 0)
                        return Dictionary.gsTranslate(oClientInfo, "Buchungsregel");
                    else
                        return string.Empty;
            }
        }

        /// <summary>
        /// Returns a booking session for the division, description, statement period and journal.
        /// An existing one found by Methods.mlGetSessionId is reused, otherwise a new session is
        /// created with that journal, date, period and the manual process type. Returns 0 after an
        /// insert failure, with an error added.
        /// </summary>
        private static int mlCreateSession(ClientInfo oClientInfo, int lDivisionNr,
                                                        string sSessionDesc, DateTime dtStatementDate, int lJournalID)
        {
            int lSessionID = 0;

            int lBookingPeriod = Period.glDate2Period(oClientInfo, dtStatementDate);

            lSessionID = Methods.mlGetSessionId(oClientInfo, lDivisionNr, sSessionDesc, 0, lBookingPeriod, lJournalID);

            if (lSessionID == 0)
            {
                Session oSession = SessionMethods.goCreateNewSession(oClientInfo, sSessionDesc, 5);
                oSession.oMember.set_Prop("BookingJournalID", lJournalID);
                oSession.oMember.set_Prop("BookingDate", dtStatementDate);
                oSession.oMember.set_Prop("BookingPeriod", lBookingPeriod);
                oSession.oMember.set_Prop("ProcessType", (int)wfEnumProcessTypes.Manual);
                if (oSession.bInsert(oClientInfo)) lSessionID = oSession.oMember.get_lProp("SessionID", 0);
                else
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Erstellen der Buchungssitzung."));
                    return 0;
                }
            }

            return lSessionID;
        }

        /// <summary>
        /// Sets debit and credit accounts of a session position from the record's partner, rule
        /// account and sign; a negative ValuePayed is an outgoing payment (bNeg). Without a
        /// template, payments debit the partner or fallback account and credit the bank account,
        /// receipts the reverse. With a template, the partner fills the template side marked for
        /// its type, and the other side falls back to the bank account when empty. The amount is
        /// stored unsigned and a tax key is taken from an impersonal account.
        /// </summary>
        private static void mSetSessionPosAccounts(ClientInfo oClientInfo, SessionPos oSessionPos, Recordset rsRecord, int lBankAccountsImpersonalAccountID, int lClarificationAccount, ref bool bNeg)
        {
            decimal cValuePayed = rsRecord["ValuePayed"].cValue;
            bNeg = cValuePayed < 0;
            int lCustomerID = rsRecord["CustomerID"].lValue;
            int lSupplierID = rsRecord["SupplierID"].lValue;
            int lImpersonalAccountID = rsRecord["ImpersonalAccountID"].lValue;
            int lDivisionNr = rsRecord["DivisionNr"].lValue;
            if (lDivisionNr == 0)
            {
                lDivisionNr = oClientInfo.oClientProperties.lDivisionNr;
            }
            // Account used when no partner is known: the rule's impersonal account, otherwise the
            // clarification account passed in.
            int lDefaultImpersonalAccountID;
            // einfache buchung sobald es ein impersinales konto gibt:         A   S
            // buchungsvorlagen, die auf ein persönliches konto verweisen:    SA  AS
            if (lImpersonalAccountID > 0)
                lDefaultImpersonalAccountID = lImpersonalAccountID;
            else
                lDefaultImpersonalAccountID = lClarificationAccount;

            int lTemplateID = rsRecord["TemplateID"].lValue;

            // Without a rule template, the template comes from the division settings by partner
            // type and sign: Debt or DebtNeg for customers, Cred or CredNeg for suppliers; records
            // without a partner get none here.
            if (lTemplateID == 0)
            {
                if (lCustomerID != 0)
                {
                    if (bNeg)
                        lTemplateID = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='BookingTemplateIDImportBankRecordDebtNeg' AND DivisionNr=" + lDivisionNr, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    else
                        lTemplateID = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='BookingTemplateIDImportBankRecordDebt' AND DivisionNr=" + lDivisionNr, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                }
                else if (lSupplierID != 0)
                {
                    if (bNeg)
                        lTemplateID = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='BookingTemplateIDImportBankRecordCredNeg' AND DivisionNr=" + lDivisionNr, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    else
                        lTemplateID = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='BookingTemplateIDImportBankRecordCred' AND DivisionNr=" + lDivisionNr, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                }
            }
            // vorlage gefunden
            if (lTemplateID > 0)
            {
                oSessionPos.bInitTemplateValues(oClientInfo, lTemplateID);

                // This method uses account type 2 for customers, 3 for suppliers and 1 for
                // impersonal accounts; the partner goes on the side where the template expects its
                // type.
                if (lCustomerID != 0)
                {
                    if (oSessionPos.oMember.get_lProp("CreditAccountType", 0) == 2)
                    {
                        oSessionPos.oMember.set_Prop("CreditAccount", lCustomerID);
                        oSessionPos.oMember.set_Prop("DebitAccountType", 1);
                        // weglassen der imp Konten geht gar nicht
                        if (oSessionPos.oMember.get_lProp("DebitAccount", 0) == 0)
                            oSessionPos.oMember.set_Prop("DebitAccount", lBankAccountsImpersonalAccountID);
                    }
                    else if (oSessionPos.oMember.get_lProp("DebitAccountType", 0) == 2)
                    {
                        oSessionPos.oMember.set_Prop("DebitAccount", lCustomerID);
                        oSessionPos.oMember.set_Prop("CreditAccountType", 1);
                        // weglassen der imp Konten geht gar nicht
                        if (oSessionPos.oMember.get_lProp("CreditAccount", 0) == 0)
                            oSessionPos.oMember.set_Prop("CreditAccount", lBankAccountsImpersonalAccountID);
                    }
                }
                else if (lSupplierID != 0)
                {
                    if (oSessionPos.oMember.get_lProp("CreditAccountType", 0) == 3)
                    {
                        oSessionPos.oMember.set_Prop("CreditAccount", lSupplierID);
                        oSessionPos.oMember.set_Prop("DebitAccountType", 1);
                        // weglassen der imp Konten geht gar nicht
                        if (oSessionPos.oMember.get_lProp("DebitAccount", 0) == 0)
                            oSessionPos.oMember.set_Prop("DebitAccount", lBankAccountsImpersonalAccountID);
                    }
                    else if (oSessionPos.oMember.get_lProp("DebitAccountType", 0) == 3)
                    {
                        oSessionPos.oMember.set_Prop("DebitAccount", lSupplierID);
                        oSessionPos.oMember.set_Prop("CreditAccountType", 1);
                        // weglassen der imp Konten geht gar nicht
                        if (oSessionPos.oMember.get_lProp("CreditAccount", 0) == 0)
                            oSessionPos.oMember.set_Prop("CreditAccount", lBankAccountsImpersonalAccountID);
                    }
                }
                else
                {
                    // bestandsconto auf debit
                    oSessionPos.oMember.set_Prop("DebitAccountType", 1);
                    // Without a partner both sides are impersonal: payments debit the fallback
                    // account and credit the bank, receipts the reverse; accounts the template
                    // already set are kept.
                    if (oSessionPos.oMember.get_lProp("DebitAccount", 0) == 0)
                    {
                        if (bNeg)
                            oSessionPos.oMember.set_Prop("DebitAccount", lDefaultImpersonalAccountID);
                        else
                            oSessionPos.oMember.set_Prop("DebitAccount", lBankAccountsImpersonalAccountID);
                    }
                    oSessionPos.oMember.set_Prop("CreditAccountType", 1);
                    if (oSessionPos.oMember.get_lProp("CreditAccount", 0) == 0)
                    {
                        if (bNeg)
                            oSessionPos.oMember.set_Prop("CreditAccount", lBankAccountsImpersonalAccountID);
                        else
                            oSessionPos.oMember.set_Prop("CreditAccount", lDefaultImpersonalAccountID);
                    }

                }
            }
            else
            {
                // Example: ValuePayed −150 with supplier 42 and no template gives debit type 3
                // account 42, credit type 1 bank account, and BookingAmount 150.
                if (bNeg)
                {
                    // kreditor debitor > debit
                    if (lCustomerID != 0)
                    {
                        oSessionPos.oMember.set_Prop("DebitAccountType", 2);
                        oSessionPos.oMember.set_Prop("DebitAccount", lCustomerID);
                    }
                    else if (lSupplierID != 0)
                    {
                        oSessionPos.oMember.set_Prop("DebitAccountType", 3);
                        oSessionPos.oMember.set_Prop("DebitAccount", lSupplierID);
                    }
                    else
                    {
                        oSessionPos.oMember.set_Prop("DebitAccountType", 1);
                        oSessionPos.oMember.set_Prop("DebitAccount", lDefaultImpersonalAccountID);
                    }
                    oSessionPos.oMember.set_Prop("CreditAccountType", 1);
                    oSessionPos.oMember.set_Prop("CreditAccount", lBankAccountsImpersonalAccountID);

                }
                else
                {
                    if (lCustomerID != 0)
                    {
                        oSessionPos.oMember.set_Prop("CreditAccountType", 2);
                        oSessionPos.oMember.set_Prop("CreditAccount", lCustomerID);
                    }
                    else if (lSupplierID != 0)
                    {
                        oSessionPos.oMember.set_Prop("CreditAccountType", 3);
                        oSessionPos.oMember.set_Prop("CreditAccount", lSupplierID);
                    }
                    else
                    {
                        oSessionPos.oMember.set_Prop("CreditAccountType", 1);
                        oSessionPos.oMember.set_Prop("CreditAccount", lDefaultImpersonalAccountID);
                    }
                    oSessionPos.oMember.set_Prop("DebitAccountType", 1);
                    oSessionPos.oMember.set_Prop("DebitAccount", lBankAccountsImpersonalAccountID);
                }
                // Derives the remaining template values from the accounts just set.
                oSessionPos.bInitTemplateValuesFromAccounts(oClientInfo);
            }

            // sofern noch kein OP angegeben ist, wird je nach Buchungsart ein neuer gesetzt
            if (oSessionPos.oMember.get_lProp("OpenItemType", 0) == 0)
            {
                // A position with a partner account on either side gets open item type 2 unless
                // the template set one; purely impersonal postings keep 0.
                if (!(oSessionPos.oMember.get_lProp("CreditAccountType", 0) == 1 &&
                      oSessionPos.oMember.get_lProp("DebitAccountType", 0) == 1))
                    oSessionPos.oMember.set_Prop("OpenItemType", 2);
            }

            // darüber hinaus durch vorlage überschreiben lassen
            if (lDefaultImpersonalAccountID == 0) lDefaultImpersonalAccountID = lBankAccountsImpersonalAccountID;

            // The booking amount is always positive; the account sides carry the direction.
            if (bNeg) cValuePayed = DataTypeFunctions.Abs(cValuePayed);

            // drin lassen, da kein template gefunden wurde und ggf. kein kunde zugeordnet werden konnte.
            oSessionPos.oMember.set_Prop("BookingAmount", cValuePayed);


            // Tax key: the account's tax code when non-zero, otherwise its suggested tax key, read
            // from the fallback account, which here is the bank account when neither rule nor
            // clarification account was given.
            if (lDefaultImpersonalAccountID > 0)
            {
                string tax = DataMethods.gsGetDBValue(oClientInfo, "coalesce(NULLIF(TaxCode,0), TaxKeySuggestion)", "tdImpersonalAccounts", "AccountID=" + lDefaultImpersonalAccountID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (!string.IsNullOrEmpty(tax))
                {
                    int taxKey = DataTypeFunctions.glCInt(tax);
                    oSessionPos.oMember.set_Prop("TaxKey", taxKey);
                }
            }
        }
        /// <summary>
        /// Builds, fills and saves one session position for an import record and returns it, or
        /// null on failure (with an error added for exceptions). Dates, currency, booking text and
        /// accounts are set first. Then the open items linked during scanning are settled according
        /// to the open item type and the division's payment proposal setting, or a new open item is
        /// created. After saving, the position ID is written back to the record's SessionPosID.
        /// </summary>
        private static SessionPos mAddPosition(ClientInfo oClientInfo, int lSessionID, string sSessionDesc, Recordset rsRecord, string sDocumentNumber, DateTime dtStatementDate, int lBankAccountsImpersonalAccountID, string sCurrUnit, int lClarificationAccount, ref int lOPIndex, int lBookingJournalID, bool bNoPartialPayment, bool bKeepBookingText, string sStatementName, bool bOPAsDocumentNumber)
        {
            try
            {
                DateTime dtBookingDate = rsRecord["BookingDate"].dtValue;
                DateTime dtValutaDate = rsRecord["ValutaDate"].dtValue;
                // The booking date falls back to the valuta date, then the statement date, then
                // the client's booking date; a missing valuta date then takes the final booking
                // date.
                if (dtBookingDate == DataTypeFunctions.dtNull)
                {
                    dtBookingDate = dtValutaDate;
                    if (dtBookingDate == DataTypeFunctions.dtNull)
                    {
                        dtBookingDate = dtStatementDate;
                        if (dtBookingDate == DataTypeFunctions.dtNull)
                        {
                            dtBookingDate = oClientInfo.oClientProperties.dtBookingDate;
                        }
                    }
                }
                if (dtValutaDate == DataTypeFunctions.dtNull)
                {
                    dtValutaDate = dtBookingDate;
                }

                // A record currency is used only when it exists in tdCurrencies; otherwise the
                // batch currency passed in stays.
                string currUnit = rsRecord["CurrUnit"].sValue.Trim();
                if (!string.IsNullOrEmpty(currUnit))
                {
                    if (DataMethods.gbDBExistsPQ(oClientInfo, "1", "tdCurrencies", "CurrUnit=@CurrUnit", new QueryParams("CurrUnit", currUnit), PublicEnums.wfEnumDataSources.wfDataSourceData))
                    {
                        sCurrUnit = currUnit;
                    }
                }

                SessionPos oSessionPos = new SessionPos();
                oSessionPos.bInit();

                oSessionPos.oMember.set_Prop("UserName", oClientInfo.oClientProperties.sCurrentUser);
                oSessionPos.oMember.set_Prop("BookingJournalID", lBookingJournalID);
                oSessionPos.oMember.set_Prop("DocumentDate", dtValutaDate);
                oSessionPos.oMember.set_Prop("BookingDate", dtBookingDate);
                oSessionPos.oMember.set_Prop("BookingPeriod", Period.glDate2Period(oClientInfo, dtBookingDate));
                // The memo is the reference text, four spaces and the first payer name line.
                oSessionPos.oMember.set_Prop("BookingMemo", rsRecord["reftext"].sValue + "    " + rsRecord["FromName1"].sValue);
                oSessionPos.oMember.set_Prop("CurrUnit", sCurrUnit);
                oSessionPos.oMember.set_Prop("ValutaDate", dtValutaDate);


                // Buchungstext
                string sBookingText = null;
                // Booking text priority: rule-assigned text, then the reference text (at most 200
                // characters) when KeepBookingText is set, then the bank's own booking text.
                int lBookingTextID = rsRecord["BookingTextID"].lValue;
                if (lBookingTextID != 0)
                {
                    sBookingText = DataMethods.gsGetDBValue(oClientInfo, "BookingText", "tdBookingTexts", "BookingTextID=" + lBookingTextID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                }

                // Buchungstext keep
                if (bKeepBookingText && string.IsNullOrEmpty(sBookingText))
                {
                    sBookingText = StringFunctions.Left(rsRecord["reftext"].sValue, 200);
                }

                // Buchungstext Vorlage
                if (string.IsNullOrEmpty(sBookingText))
                {
                    sBookingText = StringFunctions.Left(rsRecord["BookingTextBank"].sValue, 200);
                }

                // Hier die Felder Fill Accounts setzen
                bool bNeg = false;
                mSetSessionPosAccounts(oClientInfo, oSessionPos, rsRecord, lBankAccountsImpersonalAccountID, lClarificationAccount, ref bNeg);

                if (!string.IsNullOrEmpty(sBookingText))
                {
                    oSessionPos.oMember.set_Prop("BookingText", sBookingText);
                }

                int lOpenItemType = oSessionPos.oMember.get_lProp("OpenItemType", 0);
                // Betrag
                decimal cAmount = oSessionPos.oMember.get_cProp("BookingAmount");
                // The unsigned amount from mSetSessionPosAccounts is rounded to the position
                // currency and converted at the valuta date into the internal currency of the
                // client's current period.
                cAmount = Currencies.gcCurrRound(oClientInfo, cAmount, sCurrUnit);
                oSessionPos.oMember.set_Prop("BookingAmount", cAmount);

                // Betrag im internen Waehungsformat
                string sCurrUnitInternal = Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);
                decimal cAmountInternal = Currencies.gcCurrConvert(oClientInfo, cAmount, dtValutaDate, sCurrUnit, 0, sCurrUnitInternal, 0, true);
                oSessionPos.oMember.set_Prop("BookingAmountInternal", cAmountInternal);
                oSessionPos.oMember.set_Prop("CurrUnitInternal", sCurrUnitInternal);

                // MwSt Betrag Berechnen
                if (oSessionPos.oMember.get_lProp("TaxType", 0) != 0 && !string.IsNullOrEmpty(oSessionPos.oMember.get_sProp("TaxKey", "")))
                {
                    // Tax is computed separately from the rounded amount and from the internal
                    // amount, each rounded in its own currency.
                    int lTaxKey = oSessionPos.oMember.get_lProp("TaxKey", 0);
                    oSessionPos.oMember.set_Prop("TaxAmount", Currencies.gcCurrRound(oClientInfo, Tax.gcGetTaxValue2(oClientInfo, lTaxKey, cAmount, false), sCurrUnit));
                    oSessionPos.oMember.set_Prop("TaxAmountInternal", Currencies.gcCurrRound(oClientInfo, Tax.gcGetTaxValue2(oClientInfo, lTaxKey, cAmountInternal, false), sCurrUnitInternal));
                }

                // Kostenstelle / Kostenträger
                int lCostCenterID = rsRecord["CostCenterID"].lValue;
                int lCostObjectiveID = rsRecord["CostObjectiveID"].lValue;
                // A rule-assigned cost center or objective replaces the default cost assignment.
                if (lCostCenterID != 0 || lCostObjectiveID != 0)
                {
                    oSessionPos.bAddCostAcc(oClientInfo, lCostCenterID, lCostObjectiveID, 0);
                }
                else
                {
                    oSessionPos.bAddDefaultCostAcc(oClientInfo);
                }

                int lBankRecordID = rsRecord["BankRecordID"].lValue;
                int lCustomerID = rsRecord["CustomerID"].lValue;
                int lDivisionNr = rsRecord["DivisionNr"].lValue;

                Recordset rsOpenItems = null;
                // Open items are read from the debtor side when a customer is assigned and from
                // the creditor side otherwise.
                if (lCustomerID > 0)
                    rsOpenItems = mrsGetOpenItemsRecordset(oClientInfo, wfClientType.Customer, lBankRecordID);
                else
                    rsOpenItems = mrsGetOpenItemsRecordset(oClientInfo, wfClientType.Supplier, lBankRecordID);

                // Without a record division, the first linked open item's division applies,
                // otherwise the client's current one.
                if (lDivisionNr == 0)
                {
                    if (!rsOpenItems.EOF) lDivisionNr = rsOpenItems["DivisionNr"].lValue;
                    else lDivisionNr = oClientInfo.oClientProperties.lDivisionNr;
                }

                // Payment proposal type of the division, 3 when not configured; 3 creates new open
                // items for unmatched amounts and 4 adds a waiting period to discount checks.
                int lVoucherSuggestionPosting = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='BookingOpenItemPaymentProposalType' AND DivisionNr=" + lDivisionNr, 3, PublicEnums.wfEnumDataSources.wfDataSourceData);
                // SessionID bestimmen

                if (lSessionID == 0)
                {
                    // A session ID of 0 means sessions are per division, so one is found or
                    // created for this record's division; 0 aborts the position.
                    oSessionPos.oMember.set_Prop("SessionID", mlCreateSession(oClientInfo, lDivisionNr, sSessionDesc, dtStatementDate, lBookingJournalID));
                    if (oSessionPos.oMember.get_lProp("SessionID", 0) == 0) return null;
                }
                else
                {
                    oSessionPos.oMember.set_Prop("SessionID", lSessionID);
                }
                oSessionPos.oMember.set_Prop("DivisionNr", lDivisionNr);

                // Belegnummer ermitteln // beim ersten Buchungssatz wird die Belegnummer noch nicht an die Sitzung gegeben, deshalb einmal holen
                if (string.IsNullOrEmpty(sDocumentNumber))
                {
                    // Without a document number, the session's next number is taken, and the
                    // statement name (50 characters) when the session gives none.
                    sDocumentNumber = SessionMethods.gsGetNextDocumentNumber(oClientInfo, lSessionID);
                    if (string.IsNullOrEmpty(sDocumentNumber))
                    {
                        sDocumentNumber = StringFunctions.Left(sStatementName, 50);
                    }
                }

                // offene Posten
                if (rsOpenItems.EOF)
                {
                    // Einmalbuchung verbuchen
                    if (lVoucherSuggestionPosting == 3)
                        mAddNewOpenItem(oClientInfo, oSessionPos, sDocumentNumber, ref lOPIndex);
                    else
                        oSessionPos.bInitDefaultPaymentOpenItems(oClientInfo);
                }
                else
                {
                    // cTmp is the amount still to distribute over the linked open items.
                    decimal cTmp = cAmount;
                    // geringere Beträge aufsplitten, damit auch alle OPs auf ausgeglichen gesetzt werden
                    switch (lOpenItemType)
                    {
                        // Open item types 1 and 3 book one entry from the first linked open item,
                        // with cash discount when it covers the difference.
                        case 1:
                        case 3:
                            if (oSessionPos.oMember.get_lProp("DivisionNr", 0) == lDivisionNr)
                                mAddNewOpenItem(oClientInfo, oSessionPos, rsOpenItems);
                            break;
                        // Type 2 spreads a payment over the linked open items of the position's
                        // division, applying cash discounts and the write-off tolerance.
                        case 2:
                            // Aufteilungen nur, wenn es mehr als eine relevante OP-Buchung gibt
                            decimal cWriteoffTolerance = DataMethods.gcGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='WriteoffTolerance' AND DivisionNr=" + lDivisionNr, 0.0M, PublicEnums.wfEnumDataSources.wfDataSourceData);
                            if (cWriteoffTolerance != 0)
                            {
                                cWriteoffTolerance = DataTypeFunctions.Abs(cWriteoffTolerance);
                            }
                            int lWaitingPeriod = 0;
                            if (lVoucherSuggestionPosting == 4) lWaitingPeriod = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting='WaitingPeriod' AND DivisionNr=" + lDivisionNr, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                            bool bRequireWriteoffOverPayment = false;
                            // First pass: if any linked open item in this division is already
                            // overpaid (negative rest), underpayments below are not treated as
                            // instalments.
                            while (!rsOpenItems.EOF)
                            {
                                if (lDivisionNr == rsOpenItems["DivisionNr"].lValue)
                                {
                                    if (rsOpenItems["SumInvoiced"].cValue - rsOpenItems["SumPayed"].cValue - rsOpenItems["SumCashDiscount"].cValue < 0)
                                    {
                                        bRequireWriteoffOverPayment = true;
                                        break;
                                    }
                                }
                                rsOpenItems.MoveNext();
                            }
                            // Second pass distributes cTmp until it is used up or the open items
                            // run out.
                            rsOpenItems.MoveFirst();
                            while (!rsOpenItems.EOF && cTmp != 0)
                            {
                                if (lDivisionNr == rsOpenItems["DivisionNr"].lValue)
                                {
                                    decimal cSumInvoiced = rsOpenItems["SumInvoiced"].cValue;
                                    decimal cSumCashDiscount = rsOpenItems["SumCashDiscount"].cValue;
                                    decimal cRestToPay = cSumInvoiced - rsOpenItems["SumPayed"].cValue - cSumCashDiscount;
                                    // The rest to pay is converted from the open item currency
                                    // into the position currency at the valuta date.
                                    cRestToPay = Currencies.gcCurrConvert(oClientInfo, cRestToPay, dtValutaDate, rsOpenItems["CurrUnit"].sValue, 0, sCurrUnit, 0, true);
                                    bool bWriteoffTolerance = false;
                                    if (cRestToPay != 0)
                                    {
                                        decimal cValue = 0;
                                        decimal cCashDiscount = 0;
                                        // An exact match of rest and remaining amount settles the
                                        // open item without discount.
                                        if (cRestToPay == cTmp)
                                        {
                                            cValue = cRestToPay;
                                            cTmp = 0;
                                        }
                                        else
                                        {
                                            // Skonto berechnen
                                            decimal cNewCashDiscount = 0;
                                            if (cRestToPay > 0)
                                            {
                                                decimal cCashDiscountPct = mcGetCashDiscountPercentage(oClientInfo, rsOpenItems, dtBookingDate, lWaitingPeriod);
                                                // New cash discount: the applicable percentage of
                                                // the invoice total minus discount already granted,
                                                // e.g. 1000 at 2% with none granted gives 20.
                                                // Rounding goes through the invoice total minus
                                                // discount in the open item currency.
                                                cNewCashDiscount = cSumInvoiced * cCashDiscountPct / 100 - cSumCashDiscount;
                                                cNewCashDiscount = cSumInvoiced - Currencies.gcCurrRound(oClientInfo, cSumInvoiced - cNewCashDiscount, rsOpenItems["CurrUnit"].sValue);
                                                cNewCashDiscount = Currencies.gcCurrConvert(oClientInfo, cNewCashDiscount, dtValutaDate, rsOpenItems["CurrUnit"].sValue, 0, sCurrUnit, 0, true);
                                            }

                                            decimal cRestToPaySkontoOurter = cRestToPay - cNewCashDiscount;

                                            // Example: rest 1000, discount 20, remaining payment
                                            // 980 settles the open item with PayedAmount 980 and
                                            // CashDiscount 20.
                                            if (cRestToPaySkontoOurter == cTmp)
                                            {
                                                cValue = cRestToPaySkontoOurter;
                                                cCashDiscount = cNewCashDiscount;
                                                cTmp = 0;
                                            }
                                            else
                                            {
                                                // From here the payment differs from both the full
                                                // rest and the discounted rest; cCashDiscount first
                                                // holds the whole difference.
                                                cCashDiscount = cRestToPay - cTmp;
                                                // wenn differenz innerhalb von Unterzahltoleranz liegt ohne skonto abzuziehen
                                                if (DataTypeFunctions.Abs(cRestToPay - cTmp) <= cWriteoffTolerance || DataTypeFunctions.Abs(cRestToPaySkontoOurter - cTmp) <= cWriteoffTolerance)
                                                {
                                                    // Within the tolerance of either the full or the
                                                    // discounted rest, the whole remainder is paid and
                                                    // the open item is marked completed.
                                                    bWriteoffTolerance = true;
                                                    cValue = cTmp;
                                                    cTmp = 0;
                                                }
                                                else
                                                {
                                                    // Rabatt von XX %
                                                    // kleiner als Skonto offen -> auf den ges skonto
                                                    if (cCashDiscount > 0 && cCashDiscount < cNewCashDiscount)
                                                    {
                                                        // A difference smaller than the allowed discount:
                                                        // the remainder is paid and the difference kept as
                                                        // discount.
                                                        cValue = cTmp;
                                                        cTmp = 0;
                                                    } // Skonto Unterzahlung bzw. Zahlung in Raten
                                                    else if (!bRequireWriteoffOverPayment && cRestToPaySkontoOurter > cTmp)
                                                    {
                                                        // An underpayment with no overpaid open item in the
                                                        // division counts as an instalment and is paid
                                                        // without discount.
                                                        cValue = cTmp;
                                                        cTmp = 0;
                                                        cCashDiscount = 0;
                                                    }
                                                    else
                                                    {
                                                        // Otherwise the full discounted rest is settled and
                                                        // the rest moves on. Example: 1500 over open items
                                                        // of 1000 and 500 without discount settles 1000
                                                        // here, then 500 matches the second exactly.
                                                        cValue = cRestToPaySkontoOurter;
                                                        cTmp -= cValue;
                                                        cCashDiscount = cNewCashDiscount;
                                                    }
                                                }
                                            }
                                        }

                                        // nicht leere OP buchen // erforderlich bei Gutschriften RG 120.00 ; GS -120 -> es wurde nur die Gutschrift verbucht
                                        if (cValue != 0)
                                        {
                                            // Each settled open item becomes its own entry on the
                                            // position, with amounts rounded to the position
                                            // currency.
                                            SessionPosOpenItem oOpenItem = new SessionPosOpenItem();
                                            oOpenItem.bInitCreation(oClientInfo, oSessionPos);
                                            oOpenItem.oMember.set_Prop("OpenItemNumber", rsOpenItems["OpenItemNr"].sValue);
                                            oOpenItem.oMember.set_Prop("SetCompleted", bWriteoffTolerance);
                                            oOpenItem.oMember.set_Prop("PayedAmount", Currencies.gcCurrRound(oClientInfo, cValue, sCurrUnit));
                                            oOpenItem.oMember.set_Prop("CashDiscount", Currencies.gcCurrRound(oClientInfo, cCashDiscount, sCurrUnit));
                                            oSessionPos.oOpenItems.bAdd(oOpenItem);
                                        }
                                    }
                                }
                                rsOpenItems.MoveNext();

                            }
                            // A positive amount left after all open items: type 3 books it as a
                            // new open item under the document number; otherwise the default
                            // payment proposal is tried, and if that fails the position is flagged
                            // when partial payments are not allowed.
                            if (cTmp > 0)
                            {
                                if (lVoucherSuggestionPosting == 3)
                                {
                                    // falls ein übertrag nicht zugeordnet werden kann, wird eine einmalbuchung erzeugt
                                    decimal cValueInternal = Currencies.gcCurrConvert(oClientInfo, cTmp, dtValutaDate, sCurrUnit, 0, sCurrUnitInternal, 0, true);
                                    mAddNewOpenItem(oClientInfo, oSessionPos, sDocumentNumber, cTmp, cValueInternal);
                                }
                                else if (oSessionPos.bInitDefaultPaymentOpenItems(oClientInfo))
                                {
                                    // angelegter OP-Vorschlag --> buchen
                                }
                                else
                                {
                                    if (bNoPartialPayment)
                                    {
                                        oSessionPos.oMember.set_Prop("PosState", 2);
                                        oSessionPos.oMember.set_Prop("PosStateText", "OP nicht vollständig ausgeglichen.");
                                    }
                                }
                            }
                            break;
                        // Type 4 spreads the amount without discount: a positive rest, or a
                        // negative rest larger than what remains, takes the whole remainder.
                        // Example: remaining 100 and rest −40 book −40 and leave 60; a next rest
                        // of 300 then books −60 and ends the loop.
                        case 4:
                            while (!rsOpenItems.EOF)
                            {
                                if (lDivisionNr == rsOpenItems["DivisionNr"].lValue)
                                {
                                    // Aufteilen auf nächste OPs // ignorieren Skonto
                                    decimal cRestToPay = rsOpenItems["SumInvoiced"].cValue - rsOpenItems["SumPayed"].cValue - rsOpenItems["SumCashDiscount"].cValue;
                                    cRestToPay = Currencies.gcCurrConvert(oClientInfo, cRestToPay, dtValutaDate, rsOpenItems["CurrUnit"].sValue, 0, sCurrUnit, 0, true);
                                    if (cRestToPay != 0)
                                    {
                                        if (cRestToPay > 0 || cRestToPay < 0 && -cRestToPay > cTmp)
                                            cRestToPay = -cTmp;

                                        cTmp += cRestToPay;
                                        SessionPosOpenItem oOpenItem = new SessionPosOpenItem();
                                        oOpenItem.bInitCreation(oClientInfo, oSessionPos);
                                        oOpenItem.oMember.set_Prop("OpenItemNumber", rsOpenItems["OpenItemNr"].sValue);
                                        oOpenItem.oMember.set_Prop("PayedAmount", cRestToPay);
                                        oSessionPos.oOpenItems.bAdd(oOpenItem);
                                    }

                                    if (cTmp == 0)
                                    {
                                        break;
                                    }
                                }
                                rsOpenItems.MoveNext();
                            }
                            break;
                    }
                }

                // The document number is limited to 50 characters and may be replaced below by the
                // settled open item numbers.
                oSessionPos.oMember.set_Prop("DocumentNumber", StringFunctions.Left(sDocumentNumber, 50));
                // With OPAsDocumentNumber, the numbers of all open item entries are joined by
                // semicolons, the leading one is dropped and the result is cut to 50 characters,
                // e.g. RG100;RG101.
                if (bOPAsDocumentNumber && oSessionPos.oOpenItems.lCount() > 0)
                {
                    StringBuilder sBuilder = new StringBuilder();
                    foreach (SessionPosOpenItem oOpenItem in oSessionPos.oOpenItems)
                    {
                        sBuilder.Append(";");
                        sBuilder.Append(oOpenItem.oMember.get_sProp("OpenItemNumber"));
                    }
                    string sNumber = sBuilder.ToString();

                    if (!string.IsNullOrEmpty(sNumber))
                    {
                        sNumber = sNumber.Substring(1);
                        if (!string.IsNullOrEmpty(sNumber))
                        {
                            oSessionPos.oMember.set_Prop("DocumentNumber", StringFunctions.Left(sNumber, 50));
                        }
                    }
                }

                // Flagging // markiert werden, wenn die Datei doppelt eingelesen wird
                if (rsRecord["Flag"].lValue == (int)wfEnumFlags.Error)
                {
                    // A record flagged as Error gets position state 2 with a manual-marking text,
                    // so it stays visible for review in the session.
                    oSessionPos.oMember.set_Prop("PosState", 2);
                    oSessionPos.oMember.set_Prop("PosStateText", "Manuell gekennzeichnet.");
                }

                // sobald Buchungssätze an PosID gekoppelt sind ist sessionID zweitrangig
                if (oSessionPos.bSave(oClientInfo, false, true))
                {
                    // Writing the position ID back marks the record as booked: glCreateBookings
                    // skips it afterwards and gbDeleteImportBatch refuses to delete its batch.
                    DataMethods2.glDBUpdate(oClientInfo, sBankAccountImportRecords, "SessionPosID=" + oSessionPos.oMember.get_lProp("PosID", 0), "BankRecordID=" + lBankRecordID);
                    return oSessionPos;
                }
            }
            catch (Exception e)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler bei erstellen der Buchung:" + e.Message));
            }

            return null;
        }

        /// <summary>
        /// Adds one open item entry for the first row of rsOpenItems. The open amount is converted
        /// to the position currency; when the booking amount is lower, the applicable cash discount
        /// is granted only if it covers the whole difference. Types 1/3 set the invoiced amount and
        /// 2/4 the payed amount, positive for 1 and 2, negative for 3 and 4. Example: open 500,
        /// booking 490, 2% on 500 give discount 10, covering the difference of 10.
        /// </summary>
        private static SessionPosOpenItem mAddNewOpenItem(ClientInfo oClientInfo, SessionPos oSessionPos, Recordset rsOpenItems)
        {
            SessionPosOpenItem oOpenItem = new SessionPosOpenItem();
            oOpenItem.bInitCreation(oClientInfo, oSessionPos);
            decimal cBookinAmount = oSessionPos.oMember.get_cProp("BookingAmount", 0m);
            int lOpenItemType = oSessionPos.oMember.get_lProp("OpenItemType", 0);
            string sCurrUnit = oSessionPos.oMember.get_sProp("CurrUnit", "");
            DateTime dtValutaDate = oSessionPos.oMember.get_dtProp("ValutaDate", new DateTime(0));
            DateTime dtBookingDate = oSessionPos.oMember.get_dtProp("BookingDate", new DateTime(0));
            if (dtValutaDate == DateTime.MinValue)
            {
                dtValutaDate = dtBookingDate;
            }

            oOpenItem.oMember.set_Prop("ValutaDate", dtValutaDate);
            oOpenItem.oMember.set_Prop("OpenItemNumber", rsOpenItems["OpenItemNr"].sValue);
            decimal cSumInvoiced = rsOpenItems["SumInvoiced"].cValue;
            decimal cSumCashDiscount = rsOpenItems["SumCashDiscount"].cValue;
            decimal cSumPayed = rsOpenItems["SumPayed"].cValue;
            decimal cOpenAmount = (cSumInvoiced - cSumPayed - cSumCashDiscount);
            cOpenAmount = Currencies.gcCurrConvert(oClientInfo, cOpenAmount, dtValutaDate, rsOpenItems["CurrUnit"].sValue, 0, sCurrUnit, 0, true);
            // ggf skonto abziehen
            decimal cCashDiscount = 0;
            decimal cDiscount = cOpenAmount - cBookinAmount;
            if (cDiscount > 0)
            {
                // vom gleichen typ, dann besser auch skonto erfüllen
                decimal cCashDiscountPercentage = mcGetCashDiscountPercentage(oClientInfo, rsOpenItems, dtBookingDate, 0);
                cCashDiscount = cSumInvoiced * cCashDiscountPercentage / 100 - cSumCashDiscount;
                cCashDiscount = Currencies.gcCurrConvert(oClientInfo, cCashDiscount, dtValutaDate, rsOpenItems["CurrUnit"].sValue, 0, sCurrUnit, 0, true);
                // <= intern soll skonto an rechnung OPS getätigt werden
                // dennoch noch die differenz verbuchen
                if (cDiscount <= cCashDiscount)
                    cCashDiscount = cDiscount;
                else
                    cCashDiscount = 0;
            }
            switch (lOpenItemType)
            {
                case 1:
                    oOpenItem.oMember.set_Prop("InvoicedAmount", cBookinAmount);
                    oOpenItem.oMember.set_Prop("CashDiscount", (cCashDiscount));
                    break;
                case 3:
                    oOpenItem.oMember.set_Prop("InvoicedAmount", -cBookinAmount);
                    oOpenItem.oMember.set_Prop("CashDiscount", (-cCashDiscount));
                    break;
                case 2:
                    oOpenItem.oMember.set_Prop("PayedAmount", cBookinAmount);
                    oOpenItem.oMember.set_Prop("CashDiscount", (cCashDiscount));
                    break;
                case 4:
                    oOpenItem.oMember.set_Prop("PayedAmount", -cBookinAmount);
                    oOpenItem.oMember.set_Prop("CashDiscount", (-cCashDiscount));
                    break;
            }

            oSessionPos.oOpenItems.bAdd(oOpenItem);

            return oOpenItem;
        }

        /// <summary>
        /// Adds a new open item for the whole booking amount, numbered from the document number and
        /// the shared counter: the first call uses the number itself, later ones number_2, number_3
        /// and so on. Left(…, 47) keeps the result at 50 characters or fewer while the counter
        /// stays below 100.
        /// </summary>
        private static SessionPosOpenItem mAddNewOpenItem(ClientInfo oClientInfo, SessionPos oSessionPos, string sDocumentNumber, ref int lOPIndex)
        {
            lOPIndex++;

            string sOpenItemNumber;
            if (lOPIndex > 1)
                sOpenItemNumber = StringFunctions.Left(sDocumentNumber, 47) + "_" + lOPIndex;
            else
                sOpenItemNumber = sDocumentNumber;

            SessionPosOpenItem oOpenItem = new SessionPosOpenItem();
            oOpenItem.bInitCreation(oClientInfo, oSessionPos);

            int lOpenItemType = oSessionPos.oMember.get_lProp("OpenItemType", 0);
            switch (lOpenItemType)
            {
                case 1:
                    oOpenItem.oMember.set_Prop("InvoicedAmount", oSessionPos.oMember.get_cProp("BookingAmount", 0));
                    oOpenItem.oMember.set_Prop("InvoicedAmountInternal", oSessionPos.oMember.get_cProp("BookingAmountInternal", 0));
                    break;
                case 3:
                    oOpenItem.oMember.set_Prop("InvoicedAmount", -oSessionPos.oMember.get_cProp("BookingAmount", 0));
                    oOpenItem.oMember.set_Prop("InvoicedAmountInternal", -oSessionPos.oMember.get_cProp("BookingAmountInternal", 0));
                    break;
                case 2:
                    oOpenItem.oMember.set_Prop("PayedAmount", oSessionPos.oMember.get_cProp("BookingAmount", 0));
                    oOpenItem.oMember.set_Prop("PayedAmountInternal", oSessionPos.oMember.get_cProp("BookingAmountInternal", 0));
                    break;
                case 4:
                    oOpenItem.oMember.set_Prop("PayedAmount", -oSessionPos.oMember.get_cProp("BookingAmount", 0));
                    oOpenItem.oMember.set_Prop("PayedAmountInternal", -oSessionPos.oMember.get_cProp("BookingAmountInternal", 0));
                    break;
            }

            oOpenItem.oMember.set_Prop("OpenItemNumber", sOpenItemNumber);

            oSessionPos.oOpenItems.bAdd(oOpenItem);

            return oOpenItem;
        }

        /// <summary>
        /// Adds a new open item for a given amount and its internal equivalent, used for the
        /// unassigned remainder of a payment; signs follow the open item type as in the other
        /// overloads.
        /// </summary>
        private static SessionPosOpenItem mAddNewOpenItem(ClientInfo oClientInfo, SessionPos oSessionPos, string sOpenItemNumber, decimal cAmount, decimal cAmountInternal)
        {
            SessionPosOpenItem oOpenItem = new SessionPosOpenItem();
            oOpenItem.bInitCreation(oClientInfo, oSessionPos);

            int lOpenItemType = oSessionPos.oMember.get_lProp("OpenItemType", 0);
            switch (lOpenItemType)
            {
                case 1:
                    oOpenItem.oMember.set_Prop("InvoicedAmount", cAmount);
                    oOpenItem.oMember.set_Prop("InvoicedAmountInternal", cAmountInternal);
                    break;
                case 3:
                    oOpenItem.oMember.set_Prop("InvoicedAmount", -cAmount);
                    oOpenItem.oMember.set_Prop("InvoicedAmountInternal", -cAmountInternal);
                    break;
                case 2:
                    oOpenItem.oMember.set_Prop("PayedAmount", cAmount);
                    oOpenItem.oMember.set_Prop("PayedAmountInternal", cAmountInternal);
                    break;
                case 4:
                    oOpenItem.oMember.set_Prop("PayedAmount", -cAmount);
                    oOpenItem.oMember.set_Prop("PayedAmountInternal", -cAmountInternal);
                    break;
            }

            oOpenItem.oMember.set_Prop("OpenItemNumber", sOpenItemNumber);
            oSessionPos.oOpenItems.bAdd(oOpenItem);

            return oOpenItem;
        }

        /// <summary>
        /// Adds an entry for a known open item ID, loaded as a debtor or creditor open item
        /// depending on which account side holds type 2 (customer) or type 3 (supplier). The
        /// maximum cash discount at the booking date is granted only when it covers the whole
        /// difference between open and booking amount.
        /// </summary>
        private static SessionPosOpenItem mAddNewOpenItem(ClientInfo oClientInfo, SessionPos oSessionPos, int lOpenItemID)
        {
            SessionPosOpenItem oOpenItem = new SessionPosOpenItem();
            oOpenItem.bInitCreation(oClientInfo, oSessionPos);

            OpenItems.Accounting.OpenItemInfo oOpenItemInfo = new OpenItems.Accounting.OpenItemInfo();
            if (lOpenItemID != 0)
            {
                if (oSessionPos.oMember.get_lProp("CreditAccountType", 0) == 2 || oSessionPos.oMember.get_lProp("DebitAccountType", 0) == 2 /* person is on credit category */)
                    oOpenItemInfo.bLoadOpenItemDebt(oClientInfo, lOpenItemID);
                else if (oSessionPos.oMember.get_lProp("CreditAccountType", 0) == 3 || oSessionPos.oMember.get_lProp("DebitAccountType", 0) == 3 /* person is on debit category */)
                    oOpenItemInfo.bLoadOpenItemCred(oClientInfo, lOpenItemID);
            }

            decimal cBookinAmount = oSessionPos.oMember.get_cProp("BookingAmount", 0m);
            int lOpenItemType = oSessionPos.oMember.get_lProp("OpenItemType", 0);

            decimal cCashDiscount = 0;
            if (oOpenItemInfo.bCustomer || oOpenItemInfo.bSupplier)
            {
                oOpenItem.oMember.set_Prop("OpenItemNumber", oOpenItemInfo.oMember.get_sProp("OpenItemNr", ""));
                string sCurrUnit = oSessionPos.oMember.get_sProp("CurrUnit", "");
                decimal cOpenAmount = oOpenItemInfo.cGetOpenAmount(sCurrUnit);
                if (cOpenAmount > 0)
                {
                    DateTime dtBookingDate = oSessionPos.oMember.get_dtProp("BookingDate", new DateTime(0));
                    // ggf skonto abziehen
                    cCashDiscount = oOpenItemInfo.cGetMaxCashDiscount(dtBookingDate, sCurrUnit);
                    decimal cDiscount = cOpenAmount - cBookinAmount;
                    if (cDiscount > 0)
                    {
                        if (cDiscount <= cCashDiscount)
                            cCashDiscount = cDiscount;
                        else
                            cCashDiscount = 0;
                    }
                }
            }
            switch (lOpenItemType)
            {
                case 1:
                    oOpenItem.oMember.set_Prop("InvoicedAmount", cBookinAmount);
                    oOpenItem.oMember.set_Prop("CashDiscount", (cCashDiscount));
                    break;
                case 3:
                    oOpenItem.oMember.set_Prop("InvoicedAmount", -cBookinAmount);
                    oOpenItem.oMember.set_Prop("CashDiscount", (-cCashDiscount));
                    break;
                case 2:
                    oOpenItem.oMember.set_Prop("PayedAmount", cBookinAmount);
                    oOpenItem.oMember.set_Prop("CashDiscount", (cCashDiscount));
                    break;
                case 4:
                    oOpenItem.oMember.set_Prop("PayedAmount", -cBookinAmount);
                    oOpenItem.oMember.set_Prop("CashDiscount", (-cCashDiscount));
                    break;
            }


            oSessionPos.oOpenItems.bAdd(oOpenItem);

            return oOpenItem;

        }

        /// <summary>
        /// Reads the open items linked to a bank record with their amounts, discount terms and
        /// currency, joining the link table to the debtor or creditor master table.
        /// </summary>
        private static Recordset mrsGetOpenItemsRecordset(ClientInfo oClientInfo, wfClientType lClientType, int lBankRecordID)
        {
            // PRE: Clientinfo/ClientType/BankRecordID wird gesetzt
            // POST: Importrecordset zurück
            string sTable;
            switch (lClientType)
            {
                case wfClientType.Customer:
                    sTable = "tdOpenItemsDebtMain";
                    break;
                default:
                    sTable = "tdOpenItemsCredMain";
                    break;
            }

            return DataMethods.grsGetDBRecordset(oClientInfo, "m.DivisionNr,OpenItemNr,m.OpenItemID,SplitValuePayed,CashDiscount,SumInvoicedInternal,SumPayedInternal,SumCashDiscountInternal,HasSumCashDiscountable,DueDateCashDiscount1,DueDateCashDiscount2,CashDiscountDuration1,CashDiscountDuration2,CashDiscountPercentage1,CashDiscountPercentage2,SumInvoicedCashDiscountable,SumInvoiced,SumPayed,SumCashDiscount,CurrUnit", "tdBankAccountImportRecordOpenItems oi INNER JOIN " + sTable + " m ON oi.OpenItemID = m.OpenItemID", "BankRecordID=" + lBankRecordID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
        }

        /// <summary>
        /// Applies the debtor booking template configured for the client's current division.
        /// </summary>
        private static bool mbInitTemplateValuesDebt(ClientInfo oClientInfo, SessionPos oSessionPos)
        {
            return mbInitTemplateValues(oClientInfo, oSessionPos, "BookingTemplateIDImportBankRecordDebt");
        }

        /// <summary>
        /// Applies the creditor booking template configured for the client's current division.
        /// </summary>
        private static bool mbInitTemplateValuesCred(ClientInfo oClientInfo, SessionPos oSessionPos)
        {
            return mbInitTemplateValues(oClientInfo, oSessionPos, "BookingTemplateIDImportBankRecordCred");
        }

        /// <summary>
        /// Looks up the template ID stored under the given setting for the client's current
        /// division, not the record's, and applies it to the position.
        /// </summary>
        private static bool mbInitTemplateValues(ClientInfo oClientInfo, SessionPos oSessionPos, string sSetting)
        {
            int lTemplateID = DataMethods.glGetDBValue(oClientInfo, "SettingValue", "tdTransferAccountingSettings", "Setting=" + sSetting.gs2Sql() + " AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

            return oSessionPos.bInitTemplateValues(oClientInfo, lTemplateID);
        }
        /// <summary>
        /// Bank-data match against supplier bank details.
        /// </summary>
        private static bool mbScanSupplierBankData(ClientInfo oClientinfo, Recordset rsRecord)
        {
            return mbScanBankData(oClientinfo, rsRecord, wfClientType.Supplier);
        }

        /// <summary>
        /// Bank-data match against customer bank details.
        /// </summary>
        private static bool mbScanCustomerBankData(ClientInfo oClientinfo, Recordset rsRecord)
        {
            return mbScanBankData(oClientinfo, rsRecord, wfClientType.Customer);
        }
        /// <summary>
        /// Assigns a customer or supplier by the payer's bank details when the matching AutoSearch
        /// property is on. Records that already have either partner are left alone. A hit is
        /// written with recognition code 6 and mirrored in the in-memory record.
        /// </summary>
        private static bool mbScanBankData(ClientInfo oClientinfo, Recordset rsRecord, wfClientType lClientType)
        {

            // Bereits vollständig zugeordnet?
            if (rsRecord["SupplierID"].lValue != 0 || rsRecord["CustomerID"].lValue != 0) return true;

            string sClientIDName;
            string sTable;
            switch (lClientType)
            {
                case wfClientType.Customer:
                    if (!DataMethods.gbGetDBValue(oClientinfo, "PropertyValue", "tdImportDetectionGeneral", "PropertyName='AutoSearchCustomerAccount'", false, PublicEnums.wfEnumDataSources.wfDataSourceData))
                        return true;
                    sClientIDName = "CustomerID";
                    sTable = "tdBankData";
                    break;
                default:
                    if (!DataMethods.gbGetDBValue(oClientinfo, "PropertyValue", "tdImportDetectionGeneral", "PropertyName='AutoSearchSupplierAccount'", false, PublicEnums.wfEnumDataSources.wfDataSourceData))
                        return true;
                    sClientIDName = "SupplierID";
                    sTable = "tdBankDataS";
                    break;
            }

            int lClientID = DataMethods.glGetDBValue(oClientinfo, sClientIDName, sTable, msGetScanBankDataClause(rsRecord), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (lClientID != 0)
            {
                string lookForeignBankAccMethod = DataTools.gsStr2Sql(((int)wfBookingRecognition.MatchedByBankData).ToString());
                DataMethods2.glDBUpdate(oClientinfo, sBankAccountImportRecords, sClientIDName + "=" + lClientID + ",BookingRecognition=COALESCE(BookingRecognition + ';' + " + lookForeignBankAccMethod + ", " + lookForeignBankAccMethod + ")", "BankRecordID=" + rsRecord["BankRecordID"].lValue);
                rsRecord[sClientIDName].Value = lClientID;
            }
            return true;
        }

        /// <summary>
        /// WHERE clause matching stored bank data by account and bank number together, or by IBAN
        /// alone, with spaces removed on both sides.
        /// </summary>
        private static String msGetScanBankDataClause(Recordset rsRecord)
        {
            return "(replace(BankAccountNumber, ' ', '')=replace(" + DataTools.gsStr2Sql(rsRecord["FromBankAccountNumber"].sValue) + ", ' ', '') AND replace(BankNumber, ' ', '')=replace(" + DataTools.gsStr2Sql(rsRecord["FromBankNumber"].sValue) + ", ' ', ''))" +
                "  OR (replace(BankIBAN, ' ', '')=replace(" + DataTools.gsStr2Sql(rsRecord["FromBankIBAN"].sValue) + ", ' ', ''))";
        }
        /// <summary>
        /// Normalises an amount text to the current culture's decimal point. Separators among . ,
        /// and ' other than the configured decimal sign are removed as grouping marks, then the
        /// decimal sign is replaced by the culture's point, read from the text of 0.1. Example:
        /// sign , and 1.234,56 give 1234.56 under a culture using a point.
        /// </summary>
        private static string msReplaceDecimalSign(ClientInfo oclientinfo, string sValue, string sDecimalSign)
        {
            string sDecimalPoint = StringFunctions.Mid(System.Convert.ToString(0.1), 2, 1);

            if (sDecimalSign != ".") sValue = StringFunctions.Replace(sValue, ".", "", true);
            if (sDecimalSign != ",") sValue = StringFunctions.Replace(sValue, ",", "", true);
            if (sDecimalSign != "'") sValue = StringFunctions.Replace(sValue, "'", "", true);
            sValue = StringFunctions.Replace(sValue, sDecimalSign, sDecimalPoint, true);
            return sValue;
        }

        /// <summary>
        /// Amount-based open item search for a record with an assigned partner, used after number
        /// scanning found nothing, and skipped when this side already has a link. Returns the
        /// comma-separated IDs it linked, or an empty string. DueDate mode first tries an exact
        /// amount and otherwise spreads the payment over open items by due date. The exact-amount
        /// modes link the first open item whose rest, with or without an applicable discount,
        /// equals the payment; other settings do nothing.
        /// </summary>
        private static string msFindOpenItems(ClientInfo oClientinfo, Recordset rsRecord, wfClientType lClientType, bool bNoOpenItemsOtherDivisions)
        {
            // entweder leer, oder die offenen Posten die zugeordnet werden könnten
            // wichtig: das Clientfeld bereits zugeordnet ist.

            string sClause = "BankRecordID=" + rsRecord["BankRecordID"].lValue;

            // kreditoren/debitoren check // OP bereits gefunden ?
            if (DataMethods.gbDBExists(oClientinfo, "BankRecordID", "tdBankAccountImportRecordOpenItems", sClause.gsClauseAnd("OpenItemType=" + (int)lClientType), PublicEnums.wfEnumDataSources.wfDataSourceData))
                return string.Empty;

            int iClientID;
            switch (lClientType)
            {
                case wfClientType.Customer:
                    iClientID = rsRecord["CustomerID"].lValue;
                    break;
                default:
                    iClientID = rsRecord["SupplierID"].lValue;
                    break;
            }

            // Without a partner there is no amount search, since candidate open items are selected
            // by partner.
            if (iClientID == 0) return string.Empty;

            int lDivisionNr = rsRecord["DivisionNr"].lValue;
            if (lDivisionNr == 0)
            {
                lDivisionNr = oClientinfo.oClientProperties.lDivisionNr;
            }

            // Wert
            string sCurrUnit = msGetCurrUnit(oClientinfo, rsRecord);
            decimal cValuePayedInternal = mcGetValuePayedInternal(oClientinfo, rsRecord, lClientType, sCurrUnit);
            // A zero amount cannot be matched; mcGetValuePayedInternal makes supplier amounts
            // positive, while customer amounts keep their sign.
            if (cValuePayedInternal == 0) return string.Empty;

            // Buchungsdatum
            DateTime dtBookingDate = mdtGetBookingDate(oClientinfo, rsRecord);
            int lVoucherSuggestionPosting = DataMethods.glGetDBValue(oClientinfo, "SettingValue", "tdTransferAccountingSettings", "Setting='BookingOpenItemPaymentProposalType' AND DivisionNr=" + lDivisionNr, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

            switch (lVoucherSuggestionPosting)
            {
                case (int)wfBookingOpenItemPaymentProposalType.DueDate:
                    List<int> oOpenItems = new List<int>();
                    // An exact match without waiting period is preferred; only if none exists are
                    // all uncompleted open items read in due-date order.
                    FastRecordset rsFastYOpenItemsDueDate = mfrsFindOpenItemsByCashPayed(oClientinfo, lClientType, iClientID, dtBookingDate, cValuePayedInternal, 0, bNoOpenItemsOtherDivisions, lDivisionNr);
                    if (rsFastYOpenItemsDueDate.EOF) rsFastYOpenItemsDueDate = mfrsFindOpenItemsDueDate(oClientinfo, lClientType, iClientID, dtBookingDate, cValuePayedInternal, bNoOpenItemsOtherDivisions, lDivisionNr);
                    bool bSumCreated = false;
                    while (!rsFastYOpenItemsDueDate.EOF)
                    {
                        // Rechnung mit Überzahlung: Rlgeingangsbuchung führt zu falschen Zuordnungen
                        decimal cOpenItemRestToPayInternal = rsFastYOpenItemsDueDate[1].cValue;
                        decimal cCashDiscountPercentage = rsFastYOpenItemsDueDate[2].cValue;
                        // An open item covering the remaining payment is linked with that payment
                        // and a discount grossed up from it, then the loop stops. Example: 980
                        // paid at 2% gives 980 × 2 / 98 = 20.
                        if (cOpenItemRestToPayInternal >= cValuePayedInternal)
                        {
                            // eigentliche Zahlung < rechnungsbetrag // nur OP erzeugen
                            decimal cCashDiscountNewInternal = (cValuePayedInternal) * cCashDiscountPercentage / (100 - cCashDiscountPercentage);
                            cCashDiscountNewInternal = Currencies.gcCurrRound(oClientinfo, cCashDiscountNewInternal, sCurrUnit);

                            if (mbInsertOpenItemsRecord(oClientinfo, rsRecord["BankRecordID"].lValue, rsFastYOpenItemsDueDate[0].lValue, lClientType, cValuePayedInternal, cCashDiscountNewInternal))
                            {
                                oOpenItems.Add(rsFastYOpenItemsDueDate[0].lValue);
                                bSumCreated = true;
                                break;
                            }
                        }
                        else
                        {
                            // Rechnungsbetrag < Eingangszahlung
                            // Signnum: Eingangszahlung -100 - Rechn. +500 > 200 offen
                            // wir wollen Postiv rechnen. 200 bleiben offen
                            cValuePayedInternal -= cOpenItemRestToPayInternal; // könnten 0 sein

                            // An open item smaller than the remaining payment is settled in full
                            // and the payment reduced before the next one. Example: 700 against
                            // rests 300 and 500 links 300 to the first and 400 to the second.
                            decimal cCashDiscountNewInternal = (cOpenItemRestToPayInternal) * cCashDiscountPercentage / (100 - cCashDiscountPercentage);
                            cCashDiscountNewInternal = Currencies.gcCurrRound(oClientinfo, cCashDiscountNewInternal, sCurrUnit);

                            if (mbInsertOpenItemsRecord(oClientinfo, rsRecord["BankRecordID"].lValue, rsFastYOpenItemsDueDate[0].lValue, lClientType, cOpenItemRestToPayInternal, cCashDiscountNewInternal))
                            {
                                oOpenItems.Add(rsFastYOpenItemsDueDate[0].lValue);
                                bSumCreated = true;
                            }
                        }
                        rsFastYOpenItemsDueDate.MoveNext();
                    }
                    if (bSumCreated)
                    {
                        // Recognition code 4 is stored once after all links of this mode.
                        mbUpdateBookingRecognition(oClientinfo, wfBookingRecognition.MatchedByOpenItemDueDate, sClause);
                        return string.Join(",", oOpenItems);
                    }
                    break;
                case (int)wfBookingOpenItemPaymentProposalType.ExactAmount:
                case (int)wfBookingOpenItemPaymentProposalType.ExactAmountWithWaitingPeriod:
                    int lWaitingPeriod = 0;
                    if (lVoucherSuggestionPosting == (int)wfBookingOpenItemPaymentProposalType.ExactAmountWithWaitingPeriod)
                        lWaitingPeriod = DataMethods.glGetDBValue(oClientinfo, "SettingValue", "tdTransferAccountingSettings", "Setting='WaitingPeriod' AND DivisionNr=" + lDivisionNr, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                    FastRecordset rsFastExactAmount = mfrsFindOpenItemsByCashPayed(oClientinfo, lClientType, iClientID, dtBookingDate, cValuePayedInternal, lWaitingPeriod, bNoOpenItemsOtherDivisions, lDivisionNr);
                    if (!rsFastExactAmount.EOF)
                    {
                        decimal cCashDiscountExactAmount = 0;
                        if (cValuePayedInternal > 0)
                        {
                            // The discount is grossed up from the payment only for positive
                            // amounts: payment × percentage / (100 − percentage).
                            cCashDiscountExactAmount = rsFastExactAmount[1].cValue * rsFastExactAmount[2].cValue / (100 - rsFastExactAmount[2].cValue);
                            cCashDiscountExactAmount = Currencies.gcCurrRound(oClientinfo, cCashDiscountExactAmount, sCurrUnit);
                        }
                        if (mbInsertOpenItemsRecord(oClientinfo, rsRecord["BankRecordID"].lValue, rsFastExactAmount[0].lValue, lClientType, cValuePayedInternal, cCashDiscountExactAmount))
                        {
                            mbUpdateBookingRecognition(oClientinfo, wfBookingRecognition.MatchedByOpenItemExactAmount, sClause);
                            // In the exact-amount modes only the earliest-due matching open item
                            // is linked.
                            return rsFastExactAmount[0].sValue;
                        }
                    }
                    break;
                default:
                    return string.Empty;
            }

            return string.Empty;
        }

        /// <summary>
        /// Returns the cash discount percentage valid at the booking date: the first tier while the
        /// booking date is at most lWaitingPeriod days after its due date, else the second tier,
        /// else 0. When only part of the invoice is discountable, the percentage is scaled by that
        /// share, e.g. 3% with 600 of 1000 discountable gives 1.8%.
        /// </summary>
        private static decimal mcGetCashDiscountPercentage(ClientInfo oClientinfo, Recordset rsRecord, DateTime dtBookingDate, int lWaitingPeriod)
        {
            decimal CashDiscountPercentage;
            if (DataTypeFunctions.DateDiff("d", rsRecord["DueDateCashDiscount1"].dtValue, dtBookingDate) <= lWaitingPeriod) CashDiscountPercentage = rsRecord["CashDiscountPercentage1"].cValue;
            else if (DataTypeFunctions.DateDiff("d", rsRecord["DueDateCashDiscount2"].dtValue, dtBookingDate) <= lWaitingPeriod) CashDiscountPercentage = rsRecord["CashDiscountPercentage2"].cValue;
            else return 0;

            // Mit Skonto Rechnen
            if (rsRecord["HasSumCashDiscountable"].bValue && rsRecord["SumInvoiced"].cValue != 0)
                CashDiscountPercentage = CashDiscountPercentage * rsRecord["SumInvoicedCashDiscountable"].cValue / rsRecord["SumInvoiced"].cValue;

            return CashDiscountPercentage;
        }

        /// <summary>
        /// Selects the open items of a partner whose Completed flag is not -1, ordered by due date,
        /// with their internal rest to pay reduced by the discount tier still valid at the booking
        /// date, and that tier's percentage. The share factor is the discountable sum over the
        /// invoice total when HasSumCashDiscountable is -1, else 1, and 1 when the total is 0.
        /// </summary>
        private static FastRecordset mfrsFindOpenItemsDueDate(ClientInfo oClientinfo, wfClientType lClientType, int lClientId, DateTime dtBookingDate, decimal cValuePayed, bool bNoOpenItemsOtherDivisions, int lDivisionNr)
        {
            string sTable;
            string sClause;
            string sSumInvRestInternal;
            string sHigherValue;
            string sBookingDate;
            FastString sExpression;
            string sAddClause;
            switch (lClientType)
            {
                case wfClientType.Customer:
                    sClause = "Completed<>-1 AND CustomerID=" + lClientId;
                    sTable = "tdOpenItemsDebtMain";
                    break;
                default:
                    sClause = "Completed<>-1 AND SupplierID=" + lClientId;
                    sTable = "tdOpenItemsCredMain";
                    break;
            }
            if (bNoOpenItemsOtherDivisions) sClause = sClause + " AND DivisionNr=" + lDivisionNr;
            sTable += " m INNER JOIN tdCurrencies c ON c.CurrUnit=m.CurrUnit";
            sSumInvRestInternal = "(SumInvoicedInternal-SumPayedInternal-SumCashDiscountInternal)";
            sHigherValue = "ISNULL((case HasSumCashDiscountable when -1 then SumInvoicedCashDiscountable else SumInvoiced end)/NULLIF(SumInvoiced,0),1)";
            sBookingDate = DataTools.gsDate2Sql(dtBookingDate);

            sExpression = new FastString();
            sExpression.bAppend("OpenItemID");
            sExpression.bAppend(",CASE");
            sExpression.bAppend(" WHEN DATEDIFF(dd, DueDateCashDiscount1," + sBookingDate + ") <=0 THEN " + sSumInvRestInternal + "*(1-" + sHigherValue + "*CashDiscountPercentage1/100)");
            sExpression.bAppend(" WHEN DATEDIFF(dd, DueDateCashDiscount2," + sBookingDate + ") <=0 THEN " + sSumInvRestInternal + "*(1-" + sHigherValue + "*CashDiscountPercentage2/100)");
            sExpression.bAppend(" ELSE " + sSumInvRestInternal);
            sExpression.bAppend(" END AS OpenItemRestToPay");
            sExpression.bAppend(",CASE");
            sExpression.bAppend(" WHEN DATEDIFF(dd, DueDateCashDiscount1," + sBookingDate + ") <=0 THEN CashDiscountPercentage1");
            sExpression.bAppend(" WHEN DATEDIFF(dd, DueDateCashDiscount2," + sBookingDate + ") <=0 THEN CashDiscountPercentage2");
            sExpression.bAppend(" ELSE " + 0.ToString());
            sExpression.bAppend(" END AS CashDiscountPercentage");

            // Ordered by due date so msFindOpenItems settles the earliest due open items first.
            sAddClause = "DueDate";

            return DataMethods.gfrsGetFastRecordset(oClientinfo, sExpression.sString, sTable, sClause, "", sAddClause, PublicEnums.wfEnumDataSources.wfDataSourceData);

        }

        /// <summary>
        /// Finds the earliest-due open item of a partner whose internal rest equals the payment
        /// after rounding to the currency's decimals. The rest may be reduced by the first or
        /// second discount tier within lWaitingPeriod days after its due date, or taken in full.
        /// Returns the ID, the payment and the matching percentage (0 for a full match). Example:
        /// rest 1000 with 2% in the first tier matches a payment of 980 with percentage 2.
        /// </summary>
        private static FastRecordset mfrsFindOpenItemsByCashPayed(ClientInfo oClientinfo, wfClientType lClientType, int lClientId, DateTime dtBookingDate, decimal cValuePayed, int lWaitingPeriod, bool bNoOpenItemsOtherDivisions, int lDivisionNr)
        {
            // Variablendeklaration
            FastString sClause = new FastString();
            // Formatted with the invariant culture and up to four decimals so the SQL literal
            // always uses a point, then rounded in SQL to the open item currency's decimals.
            string sValuePayed = "ROUND(" + cValuePayed.ToString("#0.00##", System.Globalization.CultureInfo.InvariantCulture) + ",c.CurrDecimals)";
            string sSumInvRestInternal = "(SumInvoicedInternal-SumPayedInternal-SumCashDiscountInternal)";
            string sOrderBy = "DueDate";

            // Tabelle Festlegen und Mandantenprüfung
            string sTable;
            switch (lClientType)
            {
                case wfClientType.Customer:
                    sClause.bAppend("CustomerID=" + lClientId);
                    sTable = "tdOpenItemsDebtMain";
                    break;
                default:
                    sClause.bAppend("SupplierID=" + lClientId);
                    sTable = "tdOpenItemsCredMain";
                    break;
            }
            if (bNoOpenItemsOtherDivisions) sClause.bAppend(" AND DivisionNr=" + lDivisionNr);

            // Faktorentabelle dran hängen
            sTable += " m INNER JOIN tdCurrencies c ON c.CurrUnit=m.CurrUnit";

            // Bookingdate konvertieren
            string sBookingDate = DataTools.gsDate2Sql(dtBookingDate);

            // Überweiser / Kreditor gegen offenen Posen ohne Rest
            // OpenItemRestToPay = cValuePayed

            string sHigherValue = "ISNULL((case HasSumCashDiscountable when -1 then SumInvoicedCashDiscountable else SumInvoiced end)/NULLIF(SumInvoiced,0),1)";

            sClause.bAppend(" AND Completed<>-1");
            sClause.bAppend(" AND ((");
            sClause.bAppend(" DATEDIFF(dd, DueDateCashDiscount1," + sBookingDate + ") <=(" + lWaitingPeriod + ") AND");
            sClause.bAppend(" ROUND(" + sSumInvRestInternal + "*(1-" + sHigherValue + "*CashDiscountPercentage1/100),c.CurrDecimals) = " + sValuePayed);
            sClause.bAppend(" )");
            sClause.bAppend(" OR");
            sClause.bAppend(" (");
            sClause.bAppend(" DATEDIFF(dd, DueDateCashDiscount2," + sBookingDate + ") <=(" + lWaitingPeriod + ") AND");
            sClause.bAppend(" ROUND(" + sSumInvRestInternal + "*(1-" + sHigherValue + "*CashDiscountPercentage2/100),c.CurrDecimals) = " + sValuePayed);
            sClause.bAppend(" )");
            sClause.bAppend(" OR");
            sClause.bAppend(" (ROUND(" + sSumInvRestInternal + ",c.CurrDecimals) = " + sValuePayed + "))");

            FastString sExpOpenItemNr = new FastString();
            // TOP 1 together with the due-date ordering returns only the earliest due match.
            sExpOpenItemNr.bAppend("TOP 1 " + "OpenItemID,");
            sExpOpenItemNr.bAppend(sValuePayed);

            sExpOpenItemNr.bAppend(",CASE WHEN DATEDIFF(dd, DueDateCashDiscount1,");
            sExpOpenItemNr.bAppend(sBookingDate);
            sExpOpenItemNr.bAppend(") <=(");
            sExpOpenItemNr.bAppend(lWaitingPeriod);
            sExpOpenItemNr.bAppend(") AND ROUND(");
            sExpOpenItemNr.bAppend(sSumInvRestInternal);
            sExpOpenItemNr.bAppend("*(1-" + sHigherValue + "*CashDiscountPercentage1/100),c.CurrDecimals)=");
            sExpOpenItemNr.bAppend(sValuePayed);

            sExpOpenItemNr.bAppend(" THEN CashDiscountPercentage1");
            sExpOpenItemNr.bAppend(" WHEN DATEDIFF(dd, DueDateCashDiscount2,");
            sExpOpenItemNr.bAppend(sBookingDate);
            sExpOpenItemNr.bAppend(") <=(");
            sExpOpenItemNr.bAppend(lWaitingPeriod);
            sExpOpenItemNr.bAppend(") AND ROUND(");
            sExpOpenItemNr.bAppend(sSumInvRestInternal);
            sExpOpenItemNr.bAppend("*(1-" + sHigherValue + "*CashDiscountPercentage2/100),c.CurrDecimals)=");
            sExpOpenItemNr.bAppend(sValuePayed);

            sExpOpenItemNr.bAppend(" THEN CashDiscountPercentage2");
            sExpOpenItemNr.bAppend(" ELSE " + 0.ToString());
            sExpOpenItemNr.bAppend(" END AS CashDiscountPercentage");


            return DataMethods.gfrsGetFastRecordset(oClientinfo, sExpOpenItemNr.sString, sTable, sClause.sString, "", sOrderBy, PublicEnums.wfEnumDataSources.wfDataSourceData);
        }

        /// <summary>
        /// Converts the record's ValuePayed into the internal currency, at the valuta date, else
        /// the booking date, else the date for the client's current period. Supplier amounts are
        /// made positive; customer amounts keep their sign, and zero returns without conversion.
        /// </summary>
        private static decimal mcGetValuePayedInternal(ClientInfo oClientinfo, Recordset rsRecord, wfClientType lOpenItemType, string sCurrUnit)
        {
            decimal cValuePayed = DataTypeFunctions.gcCCur(rsRecord["ValuePayed"].sValue);
            if (cValuePayed == 0) return 0;

            if (lOpenItemType == wfClientType.Supplier) cValuePayed = DataTypeFunctions.Abs(cValuePayed);
            string sCurrUnitInternal = Currencies.gsCurrUnitInternal(oClientinfo, oClientinfo.oClientProperties.lCurrentPeriod);

            DateTime dtValutaDate = rsRecord["ValutaDate"].dtValue;
            if (dtValutaDate == DataTypeFunctions.dtNull)
                dtValutaDate = rsRecord["BookingDate"].dtValue;
            if (dtValutaDate == DataTypeFunctions.dtNull)
                cValuePayed = Currencies.gcCurrConvert(oClientinfo, cValuePayed, Period.gdtPeriod2Date(oClientinfo, oClientinfo.oClientProperties.lCurrentPeriod), sCurrUnit, 0.0, sCurrUnitInternal, 0.0, true);
            else
                cValuePayed = Currencies.gcCurrConvert(oClientinfo, cValuePayed, dtValutaDate, sCurrUnit, 0.0, sCurrUnitInternal, 0.0, true);

            return cValuePayed;
        }

        /// <summary>
        /// Record currency in upper case, else the bank account's currency via batch and account,
        /// else EUR.
        /// </summary>
        private static String msGetCurrUnit(ClientInfo oClientinfo, Recordset rsRecord)
        {
            String sCurrUnit = rsRecord["CurrUnit"].sValue.Trim().ToUpper();
            if (string.IsNullOrEmpty(sCurrUnit))
            {
                string sTable = "tdBankAccountImportRecords r inner join tdBankAccountImportBatches b INNER JOIN tdBankAccounts a on a.BankAccountID= b.BankAccountID on r.BankRecordBatchID=b.BankRecordBatchID";
                sCurrUnit = DataMethods.gsGetDBValue(oClientinfo, "a.CurrUnit", sTable, "BankRecordID=" + rsRecord["BankRecordID"].lValue, "EUR", PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
            return sCurrUnit;
        }

        /// <summary>
        /// Record booking date, else the batch's statement date, else the current time.
        /// </summary>
        private static DateTime mdtGetBookingDate(ClientInfo oClientinfo, Recordset rsRecord)
        {
            DateTime dtBookingDate = rsRecord["BookingDate"].dtValue;
            if (dtBookingDate == DataTypeFunctions.dtNull)
            {
                string sTable = "tdBankAccountImportRecords r inner join tdBankAccountImportBatches b INNER JOIN tdBankAccounts a on a.BankAccountID= b.BankAccountID on r.BankRecordBatchID=b.BankRecordBatchID";
                dtBookingDate = DataMethods.gdtGetDBValue(oClientinfo, "b.StatementDate", sTable, "BankRecordID=" + rsRecord["BankRecordID"].lValue, new DateTime(0), PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (dtBookingDate == DataTypeFunctions.dtNull) dtBookingDate = System.DateTime.Now;

            }
            return dtBookingDate;
        }

        /// <summary>
        /// Stores an enum recognition code as its number.
        /// </summary>
        private static bool mbUpdateBookingRecognition(ClientInfo oClientinfo, wfBookingRecognition wfBookingRecognition, string sClause)
        {
            return mbUpdateBookingRecognition(oClientinfo, DataTypeFunctions.glCInt(wfBookingRecognition).ToString(), sClause);
        }

        /// <summary>
        /// Appends a code to the semicolon-separated BookingRecognition column. COALESCE covers the
        /// NULL left by gbClearScannedInformation, since NULL concatenated with text stays NULL in
        /// SQL Server. Example: existing 2 plus code 1 gives 2;1.
        /// </summary>
        private static bool mbUpdateBookingRecognition(ClientInfo oClientinfo, string sBookingRecognition, string sClause)
        {
            string sValue = sBookingRecognition.gs2Sql();
            DataMethods2.glDBUpdate(oClientinfo, sBankAccountImportRecords, "BookingRecognition=COALESCE(BookingRecognition + ';' + " + sValue + ", " + sValue + ")", sClause);

            return true;
        }

        /// <summary>
        /// Inserts one link between bank record and open item with split amount and discount;
        /// OpenItemType is the wfClientType value, 0 for customers and 1 for suppliers. Returns
        /// true when one row was inserted.
        /// </summary>
        private static bool mbInsertOpenItemsRecord(ClientInfo oClientinfo, int lBankRecordID, int lOpenItemID, wfClientType lOpenItemType, decimal cSplitValuePayed, decimal cCashDiscount)
        {
            return DataMethods2.glDBExecute(oClientinfo, string.Format("INSERT tdBankAccountImportRecordOpenItems(BankRecordID,OpenItemID,OpenItemType,SplitValuePayed,CashDiscount) VALUES({0},{1},{2},{3},{4})", lBankRecordID, lOpenItemID, DataTypeFunctions.glCInt(lOpenItemType), cSplitValuePayed.gs2Sql(), cCashDiscount.gs2Sql())) == 1;
        }

        /// <summary>
        /// Links an open item to a record. In the exact-amount modes the payment and a grossed-up
        /// discount are filled in only when this open item matches the payment exactly; otherwise
        /// both stay 0.
        /// </summary>
        private static bool mbInsertOpenItemsRecord(ClientInfo oClientinfo, Recordset rsRecord, int lOpenItemID, wfClientType lOpenItemType)
        {
            int lDivisionNr = rsRecord["DivisionNr"].lValue;
            if (lDivisionNr == 0)
            {
                lDivisionNr = oClientinfo.oClientProperties.lDivisionNr;
            }
            // The payment proposal type decides whether the link carries amounts; the other modes
            // insert it with zero split and discount.
            int lVoucherSuggestionPosting = DataMethods.glGetDBValue(oClientinfo, "SettingValue", "tdTransferAccountingSettings", "Setting='BookingOpenItemPaymentProposalType' AND DivisionNr=" + lDivisionNr, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            decimal cSplitValuePayed = 0;
            decimal cCashDiscount = 0;
            switch (lVoucherSuggestionPosting)
            {
                case (int)wfBookingOpenItemPaymentProposalType.ExactAmount:
                case (int)wfBookingOpenItemPaymentProposalType.ExactAmountWithWaitingPeriod:
                    // Wert
                    int lWaitingPeriod = 0;
                    if (lVoucherSuggestionPosting == (int)wfBookingOpenItemPaymentProposalType.ExactAmountWithWaitingPeriod)
                        lWaitingPeriod = DataMethods.glGetDBValue(oClientinfo, "SettingValue", "tdTransferAccountingSettings", "Setting='WaitingPeriod' AND DivisionNr=" + lDivisionNr, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    string sCurrUnit = msGetCurrUnit(oClientinfo, rsRecord);
                    decimal cValuePayedInternal = mcGetValuePayedInternal(oClientinfo, rsRecord, lOpenItemType, sCurrUnit);
                    // Buchungsdatum
                    DateTime dtBookingDate = mdtGetBookingDate(oClientinfo, rsRecord);

                    string sTable;
                    switch (lOpenItemType)
                    {
                        case wfClientType.Customer:
                            sTable = "tdOpenItemsDebtMain";
                            break;
                        default:
                            sTable = "tdOpenItemsCredMain";
                            break;
                    }
                    sTable += " m INNER JOIN tdCurrencies c ON c.CurrUnit=m.CurrUnit";

                    string sBookingDate = DataTools.gsDate2Sql(dtBookingDate);
                    string sValuePayed = "ROUND(" + cValuePayedInternal.ToString("#0.00##", System.Globalization.CultureInfo.InvariantCulture) + ",c.CurrDecimals)";
                    string sSumInvRestInternal = "(SumInvoicedInternal-SumPayedInternal-SumCashDiscountInternal)";

                    string sHigherValue = "ISNULL((case HasSumCashDiscountable when -1 then SumInvoicedCashDiscountable else SumInvoiced end)/NULLIF(SumInvoiced,0),1)";

                    FastString sExpression = new FastString();
                    sExpression.bAppend(sValuePayed);

                    sExpression.bAppend(",CASE WHEN DATEDIFF(dd, DueDateCashDiscount1,");
                    sExpression.bAppend(sBookingDate);
                    sExpression.bAppend(") <=(");
                    sExpression.bAppend(lWaitingPeriod);
                    sExpression.bAppend(") AND ROUND(");
                    sExpression.bAppend(sSumInvRestInternal);
                    sExpression.bAppend("*(1-" + sHigherValue + "*CashDiscountPercentage1/100),c.CurrDecimals)=");
                    sExpression.bAppend(sValuePayed);

                    sExpression.bAppend(" THEN CashDiscountPercentage1");
                    sExpression.bAppend(" WHEN DATEDIFF(dd, DueDateCashDiscount2,");
                    sExpression.bAppend(sBookingDate);
                    sExpression.bAppend(") <=(");
                    sExpression.bAppend(lWaitingPeriod);
                    sExpression.bAppend(") AND ROUND(");
                    sExpression.bAppend(sSumInvRestInternal);
                    sExpression.bAppend("*(1-" + sHigherValue + "*CashDiscountPercentage2/100),c.CurrDecimals)=");
                    sExpression.bAppend(sValuePayed);

                    sExpression.bAppend(" THEN CashDiscountPercentage2");
                    sExpression.bAppend(" ELSE " + 0.ToString());
                    sExpression.bAppend(" END AS CashDiscountPercentage");

                    FastString sClause = new FastString();
                    sClause.bAppend("OpenItemID=");
                    sClause.bAppend(lOpenItemID);
                    sClause.bAppend(" AND ((DATEDIFF(dd, DueDateCashDiscount1," + sBookingDate + ") <=(" + lWaitingPeriod + ") AND");
                    sClause.bAppend(" ROUND(" + sSumInvRestInternal + "*(1-" + sHigherValue + "*CashDiscountPercentage1/100),c.CurrDecimals) = " + sValuePayed + ")");
                    sClause.bAppend(" OR");
                    sClause.bAppend(" (DATEDIFF(dd, DueDateCashDiscount2," + sBookingDate + ") <=(" + lWaitingPeriod + ") AND");
                    sClause.bAppend(" ROUND(" + sSumInvRestInternal + "*(1-" + sHigherValue + "*CashDiscountPercentage2/100),c.CurrDecimals) = " + sValuePayed + ")");
                    sClause.bAppend(" OR");
                    sClause.bAppend(" (ROUND(" + sSumInvRestInternal + ",c.CurrDecimals) = " + sValuePayed + "))");

                    FastRecordset rsExactValues = DataMethods.gfrsGetFastRecordset(oClientinfo, sExpression.sString, sTable, sClause.sString, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (!rsExactValues.EOF)
                    {
                        cSplitValuePayed = rsExactValues[0].cValue;
                        decimal cCashDiscountPercentage = rsExactValues[1].cValue;
                        // Discount grossed up from the paid amount, e.g. 980 at 2% gives 20, both
                        // values rounded to the record currency.
                        cCashDiscount = cSplitValuePayed * cCashDiscountPercentage / (100 - cCashDiscountPercentage);
                        cCashDiscount = Currencies.gcCurrRound(oClientinfo, cCashDiscount, sCurrUnit);
                        cSplitValuePayed = Currencies.gcCurrRound(oClientinfo, cSplitValuePayed, sCurrUnit);
                    }


                    break;
                // Sonst leerwert
            }
            int lBankRecordID = rsRecord["BankRecordID"].lValue;
            return mbInsertOpenItemsRecord(oClientinfo, lBankRecordID, lOpenItemID, lOpenItemType, cSplitValuePayed, cCashDiscount);
        }

        /// <summary>
        /// Values of the BookingOpenItemPaymentProposalType division setting; mAddPosition tests
        /// the literals 3 and 4, which are NewOpenItem and ExactAmountWithWaitingPeriod here.
        /// </summary>
        public enum wfBookingOpenItemPaymentProposalType
        {
            None = 0,
            DueDate = 1,
            ExactAmount = 2,
            NewOpenItem = 3,
            ExactAmountWithWaitingPeriod = 4
        }
        /// <summary>
        /// Codes stored semicolon-separated in BookingRecognition; rule hits use negative rule IDs
        /// instead of these values.
        /// </summary>
        public enum wfBookingRecognition
        {
            None = 0,
            MatchedByOpenItem = 1,
            MatchedByCostumerID = 2,
            MatchedBySupplierID = 3,
            MatchedByOpenItemDueDate = 4,
            MatchedByOpenItemExactAmount = 5,
            MatchedByBankData = 6,
            ManuallyAssigned = 7,
            PaypalTransactionId = 8
        }
        /// <summary>
        /// Partner side of a record; its numeric value is stored as OpenItemType in
        /// tdBankAccountImportRecordOpenItems, 0 for debtors and 1 for creditors.
        /// </summary>
        public enum wfClientType
        {
            Customer,
            Supplier
        }

    }
}
