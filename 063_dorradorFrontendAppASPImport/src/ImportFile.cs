/*
 * Reads a delimited text import file chosen in a dialog whose settings arrive as XML under
 * //Call/Params/DlgParams. gsShowFile renders the first rows as an HTML preview table.
 * gbConvertFile turns the whole file into an XML document saved in the import folder's Converted
 * subfolder. Both entry points load the settings from a client value keyed by the menu ID and open
 * the file in the chosen encoding. They then pull records through gasGetLineArray, which also
 * stores the raw line in the shared static msCurrentLine for the logging methods and
 * glCountDelimiter to read afterwards.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using dorrador;
using dorrador.Sys;
using dorrador.Sys.FileObjects;
using dorrador.Sys.Xml;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using static dorrador.Sys.Tools.StringFunctions;
using dorrador.Sys.Main;


namespace dorrador.FrontendApp.ASPImport
{
    public partial class ImportFile
    {
        /// <summary>
        /// Resolves the import folder: the client value ImportFilePath if set, otherwise the
        /// document path, then the encrypted current database name, then Import. Either way the
        /// result ends in a backslash, so callers append file or folder names directly. A
        /// configured path that already ends in a backslash gets a second one.
        /// </summary>
        internal static string mGetImportFilePath(ClientInfo oClientInfo)
        {
            string sDocPathImport;
            string sBasePath;
            string sDatabase;

            sDocPathImport = ClientValues.gsGetClientValue(oClientInfo, "ImportFilePath", "");
            if (string.IsNullOrEmpty(sDocPathImport))
            {
                sBasePath = oClientInfo.sDocPath;
                // The database name goes through gsEncryptString before becoming a folder name, so
                // the folder on disk carries that result, not the plain name.
                sDatabase = StringFunctions.gsEncryptString(oClientInfo.oClientProperties.get_sCurrentDatabase(false));
                sDocPathImport = sBasePath + @"\" + sDatabase + @"\Import" + @"\";
            }
            else
            {
                sDocPathImport = sDocPathImport + @"\";
            }

            return sDocPathImport;
        }
        
        /// <summary>
        /// Saves the converted XML into the folder "Converted"
        /// </summary>
        /// <param name="oXML"></param>
        /// <param name="oXMLConverted"></param>
        /// <returns></returns>
        public static bool mbSaveFile(ClientInfo oClientInfo, XmlDocument oXML, XmlDocument oXMLConverted)
        {
            string sSourceFileName;
            string[] asSourceFileName;

            string sDocPathImport;


            // msGetSourceFileName swallows lookup errors and returns an empty string instead.
            sSourceFileName = msGetSourceFileName(oClientInfo, ref oXML);
            // Keeps only the text before the first dot and adds .xml, so a source named
            // data.v2.csv is saved as data.xml.
            asSourceFileName = StringFunctions.Split(sSourceFileName, ".");
            sSourceFileName = asSourceFileName[0] + ".xml";

            sDocPathImport = mGetImportFilePath(oClientInfo);

            string sDocPathImportConverted = sDocPathImport + @"Converted";
            // A creation failure is swallowed by mbCreateFolder, so a missing folder only shows
            // when save runs. The method returns true on every path that does not throw.
            mbCreateFolder(ref sDocPathImportConverted);

            sSourceFileName = sDocPathImportConverted + @"\" + sSourceFileName;
            oXMLConverted.save(sSourceFileName, true);

            return true;
        }


        public static bool gbGetFirstLine(ref ClientInfo oClientInfo, ref dorrador.Sys.Xml.XmlDocument oXML)
        {
            // A chkFirstLine value of "-1" means the first line holds the field names. This method
            // assumes the node exists.
            return oXML.selectSingleNode("//Call/Params/DlgParams/chkFirstLine").text == "-1";
        }

        /// <summary>
        /// Returns the fields of the next non-blank record, or null at end of stream or when
        /// reading fails, with msCurrentLine cleared in both cases. Both delimiters and the cleanup
        /// flag are read again from the dialog XML on every call.
        /// </summary>
        public static string[] gasGetLineArray(ref ClientInfo oClientInfo, ref XmlDocument oXML, ref FileReader oTextStream)
        {
            if (oTextStream.EndOfStream)
            {
                msCurrentLine = string.Empty;
                return null;
            }
            else
            {
                string sLine = string.Empty;
                string fieldDelimiter = msGetFieldDelimiter(oClientInfo, oXML);
                string fieldContentDelimiter = msGetFieldContentDelimiter(oClientInfo, oXML);
                bool cleanupControlsChars = mbCleanupControlsChars(oClientInfo, oXML);
                try
                {
                    sLine = oTextStream.ReadLine();
                    // With control-character cleanup enabled the line goes through
                    // msCleanupControlsChars. Otherwise it goes through msTrimLine, which keeps a
                    // different character set.
                    if (string.IsNullOrEmpty(sLine))
                        sLine = string.Empty;
                    else if (cleanupControlsChars)
                        sLine = msCleanupControlsChars(oClientInfo, sLine);
                    else
                        sLine = msTrimLine(sLine);
                    // Lines that are empty after cleaning are skipped by recursing, one stack
                    // level per consecutive blank line.
                    if (string.IsNullOrEmpty(sLine))
                    {
                        return gasGetLineArray(ref oClientInfo, ref oXML, ref oTextStream);
                    }
                    // Set before any continuation lines are joined below, so for a quoted field
                    // that spans lines msCurrentLine holds only the first physical line.
                    msCurrentLine = sLine;
                }
                catch
                {
                    msCurrentLine = string.Empty;
                    return null;
                }

                if (string.IsNullOrEmpty(fieldContentDelimiter))
                {
                    // With no content delimiter the line is split plainly. The delimiter padding
                    // from gsCharToString is appended first, so the split returns extra trailing
                    // entries beyond the real fields.
                    sLine = sLine + StringFunctions.gsCharToString(fieldDelimiter, 5);
                    return StringFunctions.Split(sLine, fieldDelimiter);
                }
                else
                {
                    // New, with field content delimiter
                    bool bolEndString = false;
                    FastString sbLine = new FastString();
                    // True while the scan is inside a content-delimited field.
                    bool bFieldContentCount = false;
                    string strChar;
                    int lPos = 0;
                    int lFieldCount = 0;
                    string[] strFields = null;
                    // Set after a doubled content delimiter has been emitted, so the second of the
                    // pair is skipped instead of closing the field.
                    bool bZwischenzeichen = false;

                    // Walks the line one character at a time, counting positions from 1. A content
                    // delimiter toggles between inside and outside a quoted field, and a doubled
                    // one inside a field adds one literal delimiter. A field delimiter outside
                    // quotes closes the current field. Example with ; and ": a;"b;c";"d""e" yields
                    // a, b;c and d"e.
                    while (bolEndString == false)
                    {
                        lPos = lPos + 1;

                        strChar = StringFunctions.Mid(sLine, lPos, 1);

                        // At one position past the end, an open quoted field with more input left
                        // pulls in the next physical line after a line break, and scanning
                        // continues into it. Otherwise this is the last pass.
                        if (lPos == StringFunctions.Len(sLine) + 1)
                        {
                            if (bFieldContentCount == true && strChar != fieldContentDelimiter && !oTextStream.EndOfStream)
                            {
                                String newLine = oTextStream.ReadLine();
                                if (cleanupControlsChars)
                                    newLine = msCleanupControlsChars(oClientInfo, newLine);
                                sLine = sLine + StringFunctions.vbCrLf() + newLine;
                            }
                            else
                                bolEndString = true;
                        }

                        if (strChar == fieldContentDelimiter)
                        {
                            if (bFieldContentCount == true)
                            {
                                if (StringFunctions.Len(sLine) >= lPos)
                                {
                                    if (bZwischenzeichen == true)
                                    {
                                        bZwischenzeichen = false;
                                    }
                                    else if (StringFunctions.Mid(sLine, lPos + 1, 1) == fieldContentDelimiter)
                                    {
                                        sbLine.bAppend(strChar);
                                        bZwischenzeichen = true;
                                    }
                                    else
                                    {
                                        bFieldContentCount = false;
                                    }
                                }
                                else
                                    bFieldContentCount = false;
                            }
                            else
                                bFieldContentCount = true;
                        }
                        else if (strChar == fieldDelimiter)
                        {
                            if (bFieldContentCount == true)
                                sbLine.bAppend(strChar);
                            else
                            {
                                // The array grows by one slot for each closed field.
                                Array.Resize(ref strFields, lFieldCount + 1);
                                strFields[lFieldCount] = sbLine.sString;
                                lFieldCount = lFieldCount + 1;
                                sbLine = new FastString();
                            }
                        }
                        else
                        {
                            sbLine.bAppend(strChar);
                        }
                    }
                    // The last field is never followed by a delimiter, so the array is rebuilt
                    // with one more slot and the pending buffer is stored there. A line with no
                    // unquoted field delimiter yields a single field.
                    var tmp = strFields;

                    strFields = new string[lFieldCount + 1];
                    if (tmp != null)
                        Array.Copy(tmp, strFields, Math.Min(lFieldCount + 1, tmp.Length));
                    strFields[lFieldCount] = sbLine.sString;
                    return BasicFunctions.CopyArray(strFields);
                }
            }
        }

        /// <summary>
        /// Logs msCurrentLine for the given import into tdBaseImportErrorLines under the next
        /// record ID for that table, with no description. It records whatever gasGetLineArray read
        /// last.
        /// </summary>
        public static void gProtokollErrorline(ClientInfo oClientInfo, int lImportID)
        {
            string sSQL;
            int lNext;

            lNext = RecordID.glGetNextRecordID(oClientInfo, "tdBaseImportErrorLines");
            sSQL = "INSERT INTO tdBaseImportErrorLines(ImportErrorID,ImportID,ImportLine) VALUES (" + lNext.ToString() + "," + lImportID.ToString() + "," + DataTools.gsStr2Sql(msCurrentLine) + ")";
            DataMethods2.glDBExecute(oClientInfo, sSQL);
        }

        /// <summary>
        /// Works like gProtokollErrorline but also stores a description passed through gs2Sql with
        /// a length argument of 100. Returns true only when exactly one row was inserted.
        /// </summary>
        public static bool gbProtokollErrorline(ClientInfo oClientInfo, int lImportID, string sDescription)
        {
            string sSQL;
            int lNext;

            lNext = RecordID.glGetNextRecordID(oClientInfo, "tdBaseImportErrorLines");
            sSQL = "INSERT INTO tdBaseImportErrorLines(ImportErrorID,ImportID,ImportLine,Description) VALUES (" + lNext.ToString() + "," + lImportID.ToString() + "," + msCurrentLine.gs2Sql() + "," + sDescription.gs2Sql(100) + ")";

            return DataMethods2.glDBExecute(oClientInfo, sSQL) == 1;
        }

        /// <summary>
        /// Records msCurrentLine in tdBaseImportDuplicateLines, which has its own ID sequence.
        /// Returns true only when exactly one row was inserted.
        /// </summary>
        public static bool gbProtokollDuplicateline(ClientInfo oClientInfo, int lImportID, string sDescription)
        {
            string sSQL;
            int lNext;

            lNext = RecordID.glGetNextRecordID(oClientInfo, "tdBaseImportDuplicateLines");
            sSQL = "INSERT INTO tdBaseImportDuplicateLines(ID,ImportID,ImportLine,Description) VALUES (" + lNext.ToString() + "," + lImportID.ToString() + "," + msCurrentLine.gs2Sql() + "," + sDescription.gs2Sql(100) + ")";

            return DataMethods2.glDBExecute(oClientInfo, sSQL) == 1;
        }


        /// <summary>
        /// Removes only the error-line entries for this import. Entries in
        /// tdBaseImportDuplicateLines stay.
        /// </summary>
        public static void gDeleteProtokoll(ClientInfo oClientInfo, int lImportID)
        {
            DataMethods2.glDBDelete(oClientInfo, "tdBaseImportErrorLines", "ImportID=" + lImportID.ToString());
        }
        
        /// <summary>
        /// The dialog settings are cached as an XML string in the client value named by the menu ID
        /// followed by GetDataSource. sMenuID is passed by ref but not changed.
        /// </summary>
        private static XmlDocument moLoadConfig(ref ClientInfo oClientInfo, ref string sMenuID)
        {
            string sXML;
            XmlDocument oXML = new XmlDocument();

            sXML = ClientValues.gsGetClientValue(oClientInfo, sMenuID + "GetDataSource", "");
            oXML.loadXML(sXML);
            return oXML;
        }

        private static FileReader moOpenFile(ref string sFileName, string sEncoding)
        {
            // Encoding names match case-insensitively. ANSI, an empty value (which
            // msGetFieldEncoding returns on failure) and any unrecognised name all open the file
            // as ANSI.
            switch (sEncoding.ToUpper())
            {
                case "UTF-8":
                    return FileSystem.OpenTextFile(sFileName);

                case "ANSI":
                    return FileSystem.OpenTextFileANSI(sFileName);

                case "UTF-16":
                    return FileSystem.OpenTextFileUnicode(sFileName);

                default:
                    return FileSystem.OpenTextFileANSI(sFileName);
            }
        }

        /// <summary>
        /// trys to reade filename from xml
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="oXML"></param>
        /// <returns>empty string on error</returns>
        private static string msGetSourceFileName(ClientInfo oClientInfo, ref XmlDocument oXML)
        {
            // Any failure, such as a missing txtSource node, yields an empty string instead of an
            // exception.
            string sFileName = "";

            try
            {
                sFileName = msGetSourceFileName(oXML);
            }
            catch
            {
            }

            return sFileName;
        }

        /// <summary>
        /// Unlike the overload above, this one lets lookup failures reach the caller.
        /// </summary>
        private static string msGetSourceFileName(XmlDocument oXML)
        {
            return oXML.selectSingleNode("//Call/Params/DlgParams/txtSource").text;
        }
        /// <summary>
        /// Removes only the converted XML copy in the Converted subfolder, not the uploaded source
        /// file. Every error, including a missing setting or file, is ignored. The name comes from
        /// Path.ChangeExtension, which replaces only the last extension.
        /// </summary>
        internal static void mDeleteSourceFiles(ClientInfo oClientInfo, XmlDocument oXML)
        {
            try
            {
                //Delete converted file
                string sSourceFileName = msGetSourceFileName(oXML);
                string sDocPathImport = mGetImportFilePath(oClientInfo);
                FileSystem.DeleteFile(System.IO.Path.Combine(sDocPathImport, "Converted", System.IO.Path.ChangeExtension(sSourceFileName, "xml")), false);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// The dialog stores the separator as a numeric character code, which is turned into a
        /// one-character string; a value of 59 gives ";".
        /// </summary>
        private static string msGetFieldDelimiter(ClientInfo oClientInfo, XmlDocument oXML)
        {
            return Chr(DataTypeFunctions.glCInt(oXML.selectSingleNode("//Call/Params/DlgParams/cboSeperator").text)).ToString();
        }


        /// <summary>
        /// Returns the encoding name from cboEncoding, or an empty string if the node is missing,
        /// which moOpenFile then treats as ANSI.
        /// </summary>
        private static string msGetFieldEncoding(ClientInfo oClientInfo, XmlDocument oXML)
        {
            string sCodePage = "";

            try
            {
                //Codepage einlesen
                sCodePage = oXML.selectSingleNode("//Call/Params/DlgParams/cboEncoding").text;
            }
            catch (Exception)
            {
            }

            return sCodePage;
        }


        /// <summary>
        /// A missing node counts as off, so settings without this checkbox use the msTrimLine path.
        /// </summary>
        private static bool mbCleanupControlsChars(ClientInfo oClientInfo, XmlDocument oXML)
        {
            XmlNode oXMLNode = oXML.selectSingleNode("//Call/Params/DlgParams/chkCleanupControlsChars");
            if (oXMLNode != null)
                return oXMLNode.text == "-1";
            return false;
        }


        /// <summary>
        /// An empty value means no field content delimiter, which sends gasGetLineArray down the
        /// plain split. Any other value is a character code, as with cboSeperator. Unlike
        /// chkCleanupControlsChars, this node must exist.
        /// </summary>
        private static string msGetFieldContentDelimiter(ClientInfo oClientInfo, XmlDocument oXML)
        {
            string fieldCharStr = oXML.selectSingleNode("//Call/Params/DlgParams/cboSeperatorField").text;

            if (fieldCharStr.bIsNullOrEmpty())
                //empty for backward compatibility 10.02.002
                return "";
            else
                return Chr(DataTypeFunctions.glCInt(fieldCharStr)).ToString();
        }

       
        /// <summary>
        /// Returns the first records of the import file as HTML table for the properties dialog
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sMenuID"></param>
        public static string gsShowFile(ClientInfo oClientInfo, string sMenuID)
        {
            // Loading the settings and opening the file happen before the try, so a failure there
            // leaves no stream to dispose.
            XmlDocument oXML = moLoadConfig(ref oClientInfo, ref sMenuID);
            FileReader oTextStream = goGetTextStream(oClientInfo, oXML);

            try
            {
                return msShowFile(ref oClientInfo, ref oXML, ref oTextStream);
            }
            finally
            {
                (oTextStream as IDisposable)?.Dispose();
            }
        }
        
        /// <summary>
        /// Counts field delimiters in msCurrentLine that lie outside content-delimited sections,
        /// flipping state at each content delimiter; a;"b;c";d gives 2. With no content delimiter
        /// the toggle character is Chr(0), so every field delimiter counts unless the line holds
        /// NUL characters. Call it after a read.
        /// </summary>
        public static int glCountDelimiter(ClientInfo oClientInfo, XmlDocument oXML)
        {
            string sField;
            char cField = Chr(0);
            string sFieldContent;
            char cFieldContent = Chr(0);
            int lCount = 0;
            bool boGood = true;

            sField = msGetFieldDelimiter(oClientInfo, oXML);
            if (sField.bIsNotNullOrEmpty())
                cField = sField[0];

            sFieldContent = msGetFieldContentDelimiter(oClientInfo, oXML);
            if (sFieldContent.bIsNotNullOrEmpty())
                cFieldContent = sFieldContent[0];

            for (int i = 0; i <= msCurrentLine.Length - 1; i++)
            {
                if (msCurrentLine[i] == cFieldContent)
                {
                    boGood = !boGood;
                }
                else if (msCurrentLine[i] == cField)
                    if (boGood)
                        lCount = lCount + 1;
            }

            return lCount;
        }
        
        public static FileReader goGetTextStream(ClientInfo oClientInfo, XmlDocument oXML)
        {
            // The txtSource file name is appended directly, which relies on the trailing backslash
            // from mGetImportFilePath.
            string sFileName = mGetImportFilePath(oClientInfo) + msGetSourceFileName(oClientInfo, ref oXML);

            return moOpenFile(ref sFileName, msGetFieldEncoding(oClientInfo, oXML));
        }
        
        /// <summary>
        /// Converts the whole file to XML and saves it. Returns true unless something throws, and
        /// the stream is disposed in either case.
        /// </summary>
        public static bool gbConvertFile(ClientInfo oClientInfo, string sMenuID)
        {
            XmlDocument oXML = moLoadConfig(ref oClientInfo, ref sMenuID);
            FileReader oTextStream = goGetTextStream(oClientInfo, oXML);

            try
            {
                XmlDocument oXMLConverted = moConvertFunction(ref oClientInfo, ref oXML, ref oTextStream);
                mbSaveFile(oClientInfo, oXML, oXMLConverted);
            }
            finally
            {
                (oTextStream as IDisposable)?.Dispose();
            }

            return true;
        }

        
        /// <summary>
        /// Clears the cached client values belonging to the Products or Addresses import. Any other
        /// menu ID clears nothing, and the result is always true.
        /// </summary>
        public static bool gbDeleteCache(ClientInfo oClientInfo, string sMenuID)
        {
            switch (sMenuID)
            {
                case "Products":
                    ClientValues.gbClearClientValue(oClientInfo, "ProductsBaseProduct");
                    ClientValues.gbClearClientValue(oClientInfo, "ProductsBaseProductIntraCommodity");
                    ClientValues.gbClearClientValue(oClientInfo, "ProductsDiscountList");
                    ClientValues.gbClearClientValue(oClientInfo, "ProductsDiscountListScales");
                    ClientValues.gbClearClientValue(oClientInfo, "ProductsPriceList");
                    ClientValues.gbClearClientValue(oClientInfo, "ProductsPriceListScales");
                    ClientValues.gbClearClientValue(oClientInfo, "ProductsPriceUnit");
                    ClientValues.gbClearClientValue(oClientInfo, "ProductsShowDataSource");
                    ClientValues.gbClearClientValue(oClientInfo, "ProductsStart");
                    ClientValues.gbClearClientValue(oClientInfo, "ProductsTax");
                    ClientValues.gbClearClientValue(oClientInfo, "ProductsProductCatalog");
                    break;
                case "Addresses":
                    ClientValues.gbClearClientValue(oClientInfo, "AddressesBaseAddresses");
                    ClientValues.gbClearClientValue(oClientInfo, "AddressesLanguage");
                    ClientValues.gbClearClientValue(oClientInfo, "AddressesBaseProspects");
                    ClientValues.gbClearClientValue(oClientInfo, "AddressesBaseCustomers");
                    ClientValues.gbClearClientValue(oClientInfo, "AddressesCurrency");
                    ClientValues.gbClearClientValue(oClientInfo, "AddressesDiscountList");
                    ClientValues.gbClearClientValue(oClientInfo, "AddressesLanguage");
                    ClientValues.gbClearClientValue(oClientInfo, "AddressesPriceList");
                    ClientValues.gbClearClientValue(oClientInfo, "AddressesPriceType");
                    ClientValues.gbClearClientValue(oClientInfo, "AddressesShowDataSource");
                    ClientValues.gbClearClientValue(oClientInfo, "AddressesStart");
                    ClientValues.gbClearClientValue(oClientInfo, "AddressesTax");
                    break;
            }
            return true;
        }
        
        /// <summary>
        /// Builds the preview. Up to wfShowRows records are read into asLines at indices 1 upward,
        /// with index 0 unused. The table gets one row per field name and one column per record.
        /// </summary>
        private static string msShowFile(ref ClientInfo oClientInfo, ref XmlDocument oXML, ref FileReader oTextStream)
        {
            string sHTML;
            string[] asLine = null;
            string[][] asLines = new string[DataTypeFunctions.glCInt(wfShowRows) + 1][];
            string sFieldDelimiter;
            // Line (string) - Array
            string[] asFields;
            int l, i;


            // Translated labels: index 0 is the prefix for generated field names, 1 the name
            // column heading, 2 the record column heading.
            string[] strTranslate = { "Feld", "Feldbezeichnung", "Datensatz" };
            Dictionary.gbTranslateArray(oClientInfo, ref strTranslate);

            sFieldDelimiter = msGetFieldDelimiter(oClientInfo, oXML);

            // When the first line holds field names, it is consumed here before the data rows are
            // read.
            if (gbGetFirstLine(ref oClientInfo, ref oXML))
                asLine = gasGetLineArray(ref oClientInfo, ref oXML, ref oTextStream);

            for (l = 1; l <= DataTypeFunctions.glCInt(wfShowRows); l++)
            {
                try
                {
                    // Read line in Buffer
                    asFields = gasGetLineArray(ref oClientInfo, ref oXML, ref oTextStream);

                    // ... and add it in the Line-Buffer-Array
                    asLines[l] = asFields;
                }
                catch
                {
                    // Do nothing, could be due to differing line length
                }
            }

            // With no header line, names are built from the first record's field count as the
            // translated Feld prefix plus a 1-based number, e.g. Feld1;Feld2;Feld3. asLine is
            // rebuilt on every pass and is complete after the last one.
            if (!gbGetFirstLine(ref oClientInfo, ref oXML))
            {
                string strTemp = "";
                asFields = asLines[1];
                for (i = 0; i <= BasicFunctions.UBound(asFields); i++)
                {
                    if (strTemp.bIsNotNullOrEmpty())
                        strTemp = strTemp + sFieldDelimiter;
                    strTemp = strTemp + strTranslate[0] + (i + 1).ToString();
                    asLine = StringFunctions.Split(strTemp, sFieldDelimiter);
                }
            }

            // HTML-Ausgabe erstellen
            sHTML = "<TABLE width=\"100%\" border=\"1\">";

            // Feldnamenzeile
            sHTML += "<TR>";

            // Spaltentitel
            sHTML += "<TD width=\"25%\">";
            sHTML += "<B>";
            sHTML += strTranslate[1];
            sHTML += "</B>";
            sHTML += "</TD>";

            //Ueberschrifte Print-Datensaetze
            for (l = 1; l <= DataTypeFunctions.glCInt(wfShowRows); l++)
            {
                sHTML += "<TD width=\"25%\">";
                sHTML += "<B>";
                sHTML += strTranslate[2] + " " + l.ToString();
                sHTML += "</B>";
                sHTML += "</TD>";
            }

            sHTML += "</B>";
            sHTML += "</TR>";

            // Schleife durch Felder
            for (i = 0; i <= BasicFunctions.UBound(asLine); i++)
            {
                // Feldzeile
                sHTML += "<TR>";

                // Fieldname as Spaltentitel
                sHTML += "<TD>";
                sHTML += "<B>";
                // The number of table rows follows asLine, so data fields beyond the last name are
                // not shown. The name is XML-encoded for display, and the hidden inputs
                // FieldName{i} and FieldContent{i} hold it and the first record's value
                // HTML-encoded. An index error silently drops the rest of this cell.
                try
                {
                    sHTML += XmlFunctions.gsXMLEncode(asLine[i]);
                    sHTML += "<INPUT type=hidden id=\"FieldName" + i.ToString() + "\" name=\"FieldName" + i.ToString() + "\" Value= \"" + System.Net.WebUtility.HtmlEncode(asLine[i]) + "\"></INPUT>";
                    sHTML += "<INPUT type=hidden id=\"FieldContent" + i.ToString() + "\" name=\"FieldContent" + i.ToString() + "\" Value= \"" + System.Net.WebUtility.HtmlEncode(asLines[1][i]) + "\"></INPUT>";
                }
                catch
                {
                    // Do Nothing
                }
                sHTML += "</B>";
                sHTML += "</TD>";

                //Print-Datensaetze
                for (l = 1; l <= DataTypeFunctions.glCInt(wfShowRows); l++)
                {
                    // Wert
                    sHTML += "<TD>";
                    try
                    {
                        // A record shorter than the name list, or a record that was never read,
                        // leaves its cell empty through the catch.
                        sHTML += XmlFunctions.gsXMLEncode(asLines[l][i]);
                    }
                    catch
                    {
                        // Do Nothing
                    }
                    sHTML += "</TD>";
                }

                sHTML += "</TR>";
            }
            // Tabelle schliessen
            sHTML += "</TABLE>";

            return sHTML;
        }

        /// <summary>
        /// Writes every record as a Content element under //ImportFile/Records, then adds one
        /// Fieldname element with the header names directly under ImportFile. The shape is
        /// &lt;ImportFile&gt;&lt;Records&gt;&lt;Content&gt;&lt;Field
        /// ID="0"&gt;…&lt;/Field&gt;…&lt;/Content&gt;…&lt;/Records&gt;&lt;Fieldname&gt;…&lt;/Fieldname&gt;&lt;/ImportFile&gt;.
        /// </summary>
        private static XmlDocument moConvertFunction(ref ClientInfo oClientInfo, ref XmlDocument oXML, ref FileReader oTextStream)
        {
            FastString sbLine = new FastString();
            string[] asLine = null;
            // Line (string) - Array
            string[] asFields;
            int i;
            string sFieldDelimiter, sXML;
            XmlDocument oXMLConverted;
            XmlNode oXMLMasterNode, oXMLNode;
            int iMaxFields = 0;
            string[] strTranslate = { "Feld" };
            Dictionary.gbTranslateArray(oClientInfo, ref strTranslate);

            sXML = @"<ImportFile><Records></Records></ImportFile>";
            oXMLConverted = new XmlDocument();
            oXMLConverted.loadXML(sXML);
            oXMLMasterNode = oXMLConverted.selectSingleNode("//ImportFile");
            oXMLNode = oXMLConverted.selectSingleNode("//ImportFile/Records");

            sFieldDelimiter = msGetFieldDelimiter(oClientInfo, oXML);

            // A header line is consumed first and becomes the Fieldname list.
            if (gbGetFirstLine(ref oClientInfo, ref oXML))
                asLine = gasGetLineArray(ref oClientInfo, ref oXML, ref oTextStream);

            bool boLastLine = false;
            // The loop ends only when something inside the try throws. gasGetLineArray returns
            // null at end of stream. An error on any line likewise stops the conversion, keeping
            // the records read so far.
            while (!boLastLine)
            {
                try
                {
                    // Read line in Buffer
                    asFields = gasGetLineArray(ref oClientInfo, ref oXML, ref oTextStream);

                    // Fields are trimmed before they are stored, which the preview does not do.
                    for (i = 0; i <= BasicFunctions.UBound(asFields); i++)
                        asFields[i] = StringFunctions.Trim(asFields[i]);

                    // iMaxFields keeps the largest upper bound seen, so generated names cover the
                    // widest record. Records with 3 and 5 fields give bounds 2 and 4, hence Feld1
                    // to Feld5.
                    if (iMaxFields < BasicFunctions.UBound(asFields))
                        iMaxFields = BasicFunctions.UBound(asFields);

                    // ... and add it in the Line-Buffer-Array
                    mbInsertArray(asFields, oXMLConverted, oXMLNode, "Content");
                }
                catch
                {
                    boLastLine = true;
                    // Do nothing, could be due to differing line length
                }
            }

            // With no header line the names come from iMaxFields across all records, not from the
            // first record as in the preview.
            if (!gbGetFirstLine(ref oClientInfo, ref oXML))
            {
                sbLine = new FastString();
                int loopTo = iMaxFields;
                for (i = 0; i <= loopTo; i++)
                {
                    if (sbLine.sString.bIsNotNullOrEmpty())
                        sbLine.bAppend(sFieldDelimiter);
                    sbLine.bAppend(strTranslate[0] + (i + 1).ToString());
                    asLine = StringFunctions.Split(sbLine.sString, sFieldDelimiter);
                }
            }

            mbInsertArray(asLine, oXMLConverted, oXMLMasterNode, "Fieldname");
            return oXMLConverted;
        }

      
        /// <summary>
        /// Appends a new sTag element to oMasterNode and one Field child per array entry, each with
        /// a 0-based ID attribute. Always returns true.
        /// </summary>
        private static bool mbInsertArray(string[] asArray, XmlDocument oXML, XmlNode oMasterNode, string sTag)
        {
            int l;
            XmlNode oXMLOrigin = oXML.createElement(sTag);
            oMasterNode.appendChild(oXMLOrigin);

            XmlNode oXMLField, oXMLAttribute;

            for (l = 0; l <= BasicFunctions.UBound(asArray); l++)
            {
                oXMLField = oXML.createElement("Field");
                oXMLField.text = asArray[l];
                oXMLAttribute = oXML.createAttribute("ID");
                oXMLAttribute.text = DataTypeFunctions.gsCStr(l);
                oXMLField.attributes().setNamedItem(oXMLAttribute);
                oXMLOrigin.appendChild(oXMLField);
            }
            return true;
        }

        /// <summary>
        /// Returns false instead of throwing when the folder cannot be created. The only caller
        /// here ignores the result.
        /// </summary>
        private static bool mbCreateFolder(ref string sPath)
        {
            try
            {
                FileSystem.CreateFolder(sPath);
                return true;
            }
            catch
            {
                return false;
            }
        }

        // Entfernt Control-Zeichen (ausser Tab)
        private static string msCleanupControlsChars(ClientInfo oClientInfo, string sText)
        {
            try
            {
                // Drops every character for which char.IsControl is true, including CR and LF,
                // except tab. On any exception the error is logged and the text is returned
                // unchanged.
                return new string(sText.Where(ch => !char.IsControl(ch) || ch == Chr(9)).ToArray());
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent(e.ToString());
            }
            return sText;
        }

        // Entfernt Zeichen ausserhalb der erlaubten Bereiche
        public static string msTrimLine(string sText)
        {
            // Keeps characters whose Asc value is 7 to 15 or 32 to 255 and drops all others, such
            // as codes 0 to 6 and 16 to 31. The default branch's ranges are contiguous, so
            // together they act as one 32 to 255 test. The result is built by concatenating one
            // character at a time.
            string sTextResult = "";

            for (int i = 0; i <= sText.Length - 1; i++)
            {
                switch (Asc(sText[i]))
                {
                    case 7:
                    case 8:
                    case 9:
                    case 10:
                    case 11:
                    case 12:
                    case 13:
                    case 14:
                    case 15:
                        {
                            sTextResult = sTextResult + sText[i];

                            break;
                        }

                    default:
                        {
                            if (32 <= Asc(sText[i]) & Asc(sText[i]) <= 47)
                                sTextResult = sTextResult + sText[i];
                            else if (48 <= Asc(sText[i]) & Asc(sText[i]) <= 57)
                                sTextResult = sTextResult + sText[i];
                            else if (58 <= Asc(sText[i]) & Asc(sText[i]) <= 64)
                                sTextResult = sTextResult + sText[i];
                            else if (65 <= Asc(sText[i]) & Asc(sText[i]) <= 90)
                                sTextResult = sTextResult + sText[i];
                            else if (91 <= Asc(sText[i]) & Asc(sText[i]) <= 96)
                                sTextResult = sTextResult + sText[i];
                            else if (97 <= Asc(sText[i]) & Asc(sText[i]) <= 122)
                                sTextResult = sTextResult + sText[i];
                            else if (123 <= Asc(sText[i]) & Asc(sText[i]) <= 127)
                                sTextResult = sTextResult + sText[i];
                            else if (128 <= Asc(sText[i]) & Asc(sText[i]) <= 255)
                                sTextResult = sTextResult + sText[i];

                            break;
                        }
                }
            }

            return sTextResult;
        }

    }
}
