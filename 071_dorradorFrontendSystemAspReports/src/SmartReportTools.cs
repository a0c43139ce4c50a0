using System;
using System.Collections.Generic;
using System.Linq;
using dorrador.Sys;
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.DataViews;
using dorrador.Sys.Permissions;
using dorrador.Sys.Document;
using System.Threading;
using Data = dorrador.Sys.Data;

namespace dorrador.FrontendSystem.AspReports
{
    /// <summary>
    /// Static-only container; the nested classes group the helpers by the table family they edit,
    /// and they call each other freely, for example FieldTools.glCopyField uses FormatTools and
    /// ShowConditions, and DataTools uses SectionTools and goGenerateReportPageObject.
    /// </summary>
    public class SmartReportTools
    {
        #region Smart Reports
        /// <summary>
        /// Deletes the report through the generic entity layer under the entity name SmartReports;
        /// that layer fills sErrorDetails by reference, and the text is copied into
        /// oClientInfo.oErrors so callers find the reason in the same place as for the other
        /// methods here.
        /// </summary>
        public static bool gbDeleteSmartReport(Sys.Data.ClientInfo oClientInfo, int lSmartReportID)
        {
            string sErrorDetails = string.Empty;

            if (Sys.Main.EntitiesT.gbDeleteEntity(oClientInfo, "SmartReports", lSmartReportID, ref sErrorDetails) == false)
            {
                oClientInfo.oErrors.bAdd(sErrorDetails);
                return (false);
            }

            return true;
        }

        /// <summary>
        /// Gatekeeper called at the start of most editing methods in this file. The three checks
        /// run in a fixed order and stop at the first failure with a translated message: the report
        /// row must exist in tdSmartReports, it must not be a standard report, and the current user
        /// must hold write permission. A missing report therefore never reaches the permission
        /// check.
        /// </summary>
        public static bool gbEditable(Sys.Data.ClientInfo oClientInfo, int lReportID)
        {
            QueryParams oParams = new QueryParams();
            oParams.AddParam("ReportID", lReportID);

            // Parameterised existence test on the ReportID column; a report ID of 0 or any unknown
            // ID fails here.
            if (Data.DataMethods.gbDBExistsPQ(oClientInfo, "ReportID", "tdSmartReports", "tdSmartReports.ReportID=@ReportID", oParams, PublicEnums.wfEnumDataSources.wfDataSourceData)
                == false)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Der Bericht existiert nicht"));
                return false;
            }
            // Standard reports are rejected before the permission check, so even a user with write
            // permission cannot edit one; the message points the user to making a copy instead.
            if (Permissions.gbIsStandardReport(oClientInfo, lReportID) == true)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Dies ist ein Standard (System) Bericht und darf nicht bearbeitet werden. Falls Sie diesen Bericht dennoch anpassen wollen, können Sie unter Druck/ SmartReports/ Berichte eine Kopie erstellen."));
                return false;
            }

            // Write permission goes through Permissions.gbCheckPermission with WritePermission;
            // the empty string is the default user argument.
            if (Permissions.gbCheckPermission(oClientInfo, lReportID, Permissions.SmartReportPermissions.WritePermission, "") == false)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Sie haben nicht die nötige Berechtigung um diesen Bericht zu bearbeiten."));
                return false;
            }

            return true;
        }

        /// <summary>
        /// Instantiates the reporting-page business object named by sReportPageName. The
        /// tsReportingPage row supplies a component name, a class name and an optional full class
        /// name; the object is created with BasicFunctions.CreateObject and cast to IRptInterface.
        /// DataTools.gbGetSectionDataSourceFields uses it to read header texts and a sample body
        /// row for data sources of type 2.
        /// </summary>
        public static BusinessTasks.Reporting.wfIRptInterface.IRptInterface goGenerateReportPageObject(Sys.Data.ClientInfo oClientInfo, string sReportPageName)
        {
            BusinessTasks.Reporting.wfIRptInterface.IRptInterface oRPTObject = null;
            string sComponentName = String.Empty;
            string sClassName = String.Empty;
            string sFullClassName = String.Empty;

            QueryParams oParams = new QueryParams("RPTName", sReportPageName);

            FastRecordset oFRs = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo,
                "BusinessComponent,BusinessTask,BusinessTaskFullName",
                "tsReportingPage",
                "ReportingName=@RPTName",
                oParams,
                "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Columns are read by position, so the order here must match the select list: 0
            // BusinessComponent, 1 BusinessTask, 2 BusinessTaskFullName.
            sComponentName = oFRs[0].sValue;
            sClassName = oFRs[1].sValue;
            sFullClassName = oFRs[2].sValue;

            // Without a stored full name one is derived from the fixed Reporting namespace prefix
            // below, the component name without a leading 'wfrpt' (checked case-insensitively,
            // five characters dropped) and the class name. Example: component 'wfRptSales' with
            // task 'clsSalesPage' gives the prefix plus 'Sales.clsSalesPage'; component 'Stock'
            // keeps its full name, giving the prefix plus 'Stock.clsSalesPage'.
            if (String.IsNullOrEmpty(sFullClassName))
            {
                sFullClassName = "dorrador.BusinessTasks.Reporting.";
                if (sComponentName.ToLower().StartsWith("wfrpt"))
                    sFullClassName += sComponentName.Substring(5);
                else
                    sFullClassName += sComponentName;
                sFullClassName += "." + sClassName;
            }

            // Any exception from creating the object or from the cast ends in a null return
            // without an entry in oErrors, so callers must test for null themselves, as
            // gbGetSectionDataSourceFields does.
            try
            {
                oRPTObject = (BusinessTasks.Reporting.wfIRptInterface.IRptInterface)BasicFunctions.CreateObject(sComponentName, sFullClassName);
            }
            catch
            {
                return null;
            }
             
             return oRPTObject;
        }
        #endregion
        
        #region Report
        /// <summary>
        /// Saves report-level columns: after the edit check it loads the full current row, lets
        /// DynamicObjectTools build an update expression from oDyn and that row with ReportID as
        /// the key column, and writes only when the expression is non-empty. An oDyn with nothing
        /// to change returns true without touching the database.
        /// </summary>
        public static bool gbSaveReportValue(ClientInfo oClientInfo, int lReportID, DynamicObject oDyn)
        {
            if (gbEditable(oClientInfo, lReportID) == false)
                return false;
            string sUpdateExpression = string.Empty;

            QueryParams oParams = new QueryParams();
            oParams.AddParam("ReportID", lReportID);

            Recordset oRs = Data.DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*",
                "tdSmartReports",
                "ReportId=@ReportId",
                oParams, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            // A missing row here means the report vanished after gbEditable succeeded; the method
            // stops before building any SQL.
            if (oRs == null || oRs.EOF)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln des zu ändernden Berichts."));
                return false;
            }

            // The builder's return value is not evaluated here; only whether it produced text
            // decides whether an update runs.
            DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oDyn, oRs, "ReportID", ref sUpdateExpression);
            if (string.IsNullOrEmpty(sUpdateExpression) == false)
            {
                // Exactly one affected row counts as success; zero rows, or more than one, is
                // reported as a save error.
                if (Data.DataMethods2.glDBUpdatePQ(oClientInfo, "tdSmartReports",
                        sUpdateExpression, "ReportID=@ReportID", oParams) != 1)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern von Berichtseigenschaften."));
                    return false;
                }
            }

            return true;
        }
        #endregion

        #region Report Page
        /// <summary>
        /// Creates or updates the single page-settings row of a report and returns its SettingID,
        /// or 0 on failure. The row is found by ReportID; if none exists, a new SettingID is drawn
        /// and a bare row with only ReportID and SettingID is inserted first, so the later update
        /// always has a target. sXMLValues is dialog-format XML whose elements become the column
        /// values.
        /// </summary>
        public static int glSaveReportPageSettings(Sys.Data.ClientInfo oClientInfo, int lReportID, string sXMLValues)
        {
            if (gbEditable(oClientInfo, lReportID) == false)
                return 0;

            // The default 0 stands for 'no settings row yet' and triggers the insert below.
            int lSettingID = Data.DataMethods.glGetDBValue(oClientInfo, "SettingID", "tdSmartReportPageSettings", "ReportID=" + lReportID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (lSettingID == 0)
            {
                lSettingID = RecordID.glGetNextRecordID(oClientInfo, "tdSmartReportPageSettings");

                // The insert happens before the XML is parsed, so a parse failure further down
                // still leaves this bare row behind, and a later call finds and reuses it.
                string sSQLString = "INSERT INTO tdSmartReportPageSettings (ReportID, SettingID) VALUES (" + lReportID.ToString() + "," + lSettingID.ToString() + ")";
                Data.DataMethods2.glDBExecute(oClientInfo, sSQLString);
            }

            string sUpdateExpression = string.Empty;

            // Loaded after the possible insert so that a freshly created row is found as well; the
            // expression builder needs this row alongside the new values.
            Recordset rsSettings = Data.DataMethods.grsGetDBRecordset(oClientInfo, "*",
                                              "tdSmartReportPageSettings",
                                              "SettingID=" + lSettingID.ToString(), "", "",
                                              PublicEnums.wfEnumDataSources.wfDataSourceData);


            DynamicObject oDynValues = new DynamicObject();
            // The dialog XML is first converted by XmlFunctions.gsXmlConvertFromDialog and then
            // loaded into the DynamicObject; if loading fails the method returns 0 even though the
            // settings row already exists.
            if (!DynamicObjectTools.gbInit(oDynValues, XmlFunctions.gsXmlConvertFromDialog(sXMLValues)))
            {
                 oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern der Seiteneinstellungen. Parameter konnten nicht initialisiert werden."));
                 return 0;
            }

            // SettingID and ReportID are passed as the key columns for the expression.
            DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oDynValues, rsSettings, "SettingID,ReportID", ref sUpdateExpression);

            // The update count is not checked; once an expression exists the method reports
            // success by returning the SettingID.
            if (!String.IsNullOrEmpty(sUpdateExpression))
                DataMethods2.glDBUpdate(oClientInfo, "tdSmartReportPageSettings", sUpdateExpression, "SettingID=" + lSettingID.ToString());

            return lSettingID;
        }
        #endregion

        #region Momentos
        /// <summary>
        /// Erzeugt bei Bedarf auf Basis des aktuellen Berichts eine Momento
        /// </summary>
        /// <param name="oArgs">DynamicObject mit ClientInfo, ReportID und ClearAll</param>
        public static void gbCreateReportMomento(object oArgs)
        {
            // Thread-pool entry point matching WaitCallback: oArgs is the DynamicObject assembled
            // by gbCreateReportMomentoAsync. Its ClientInfo, ReportID and ClearAll are unpacked
            // with the defaults null, 0 and false and handed to the typed overload.
            ClientInfo oClientInfo;
            int lReportID;
            bool bClearAllMomentos = false;

            DynamicObject oParams = (DynamicObject)oArgs;

            oClientInfo = (ClientInfo)oParams.get_oProp("ClientInfo", null);
            lReportID = oParams.get_lProp("ReportID", 0);
            bClearAllMomentos = oParams.get_bProp("ClearAll", false);

            // The bool result is discarded because a WaitCallback cannot return anything; on this
            // path failures are invisible to the original caller.
            gbCreateReportMomento(oClientInfo, lReportID, bClearAllMomentos);
        }

        /// <summary>
        /// Erzeugt bei Bedarf auf Basis des aktuellen Berichts eine Momento
        /// </summary>
        public static bool gbCreateReportMomento(Sys.Data.ClientInfo oClientInfo, int lReportID, Boolean bClearAllMomentos = false)
        {
            // The passed ClientInfo only supplies client ID and application name. All database
            // work below uses the session object that ClientLogin.goGetClientInfo returns for
            // them, so the copy created by the async wrapper is not the object that reads and
            // writes the momento rows.
            ClientInfo oMainThreadClient = null;
            oMainThreadClient = Data.ClientLogin.goGetClientInfo(oClientInfo.sClientID, oClientInfo.sAppName);

            // ClearAll removes the whole history of the report first, so afterwards only the
            // snapshot inserted below exists and the trimming step is skipped.
            if (bClearAllMomentos)
                DataMethods2.glDBDelete(oMainThreadClient, "tdSmartReportMomentoes", "ReportiD=" + lReportID.ToString());

            // The client value SmartReportCurrentMomento_<ReportID> holds an EntryID marking the
            // current position in the history. When it is set, every entry with a higher EntryID
            // is deleted and the marker cleared before the new snapshot is added. Example: entries
            // 10, 11 and 12 with marker 11 leave 10 and 11, and the new snapshot follows them.
            int lCurMomentoEntry = ClientValues.glGetClientValue(oMainThreadClient, 
                "SmartReportCurrentMomento_" + lReportID.ToString(), 0);

            if (lCurMomentoEntry > 0)
            {
                ClientValues.gbClearClientValue(oMainThreadClient, "SmartReportCurrentMomento_" + lReportID.ToString());
                DataMethods2.glDBDelete(oMainThreadClient, "tdSmartReportMomentoes", "ReportiD=" + lReportID.ToString() + " AND EntryID > " + lCurMomentoEntry.ToString());
            }

            // The snapshot is the report's full export text from Export.gsGetSmartReportExport,
            // stored as a quoted literal in ReportXML.
            string sExportData = Export.gsGetSmartReportExport(oMainThreadClient, lReportID, true);
            
            // The EntryID comes from RecordID.glGetNextRecordID; the marker logic above and the
            // trimming below both treat a higher EntryID as a newer snapshot.
            DataMethods2.glDBExecute(oMainThreadClient, "INSERT INTO tdSmartReportMomentoes (EntryID, ReportID, ReportXML) VALUES ( " +
                RecordID.glGetNextRecordID(oMainThreadClient, "tdSmartReportMomentoes").ToString() + "," + lReportID.ToString() + "," + sExportData.gs2Sql() + ")");

            if (!bClearAllMomentos)
            {
                // Ältere Momentos entfernen, max sollten 15 Momentos vorhanden sein
                FastRecordset frsRecords = DataMethods.gfrsGetFastRecordset(oMainThreadClient, "EntryID", "tdSmartReportMomentoes",
                    "ReportID=" + lReportID.ToString(),
                    "", "EntryID DESC", PublicEnums.wfEnumDataSources.wfDataSourceData);
                // Trimming starts only when there are more than 15 entries; exactly 15 are left
                // alone. The rows arrive newest first because of the EntryID DESC order.
                if (!frsRecords.EOF && frsRecords.RecordCount > 15)
                {
                    while (!frsRecords.EOF)
                    {
                        // Rows at AbsolutePosition 15 and beyond are deleted one by one by their
                        // EntryID while the loop keeps walking the already loaded recordset, so
                        // the newest entries at the lower positions stay.
                        if (frsRecords.AbsolutePosition >= 15)
                            DataMethods2.glDBDelete(oMainThreadClient, "tdSmartReportMomentoes", "EntryID=" + frsRecords[0].lValue.ToString());

                        frsRecords.MoveNext();
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Fire-and-forget variant. It packs a copy of the ClientInfo from
        /// ClientLogin.goGetClientInfoCopy, the report ID and the ClearAll flag into a
        /// DynamicObject and queues gbCreateReportMomento(object) on the thread pool. It returns
        /// true as soon as the work item is queued, before the snapshot exists, and errors raised
        /// on the worker never reach the caller's oErrors.
        /// </summary>
        public static bool gbCreateReportMomentoAsync(Sys.Data.ClientInfo oClientInfo, int lReportID, Boolean bClearAllMomentos = false)
        {
            DynamicObject oDyn = new DynamicObject();
            oDyn.set_Prop("ClientInfo", ClientLogin.goGetClientInfoCopy(oClientInfo));
            oDyn.set_Prop("ReportID", lReportID);
            oDyn.set_Prop("ClearAll", bClearAllMomentos);

            ThreadPool.QueueUserWorkItem(new WaitCallback(gbCreateReportMomento), oDyn);
            return true;
        }

        #endregion

        /// <summary>
        /// Wraps the web-portal print parameter string in a wfXML root element and decrypts it with
        /// XmlFunctions.gsXMLDecrypt using the fixed key literal given here; the decrypted text is
        /// returned as is.
        /// </summary>
        public static string gsDecryptWebportalPrintParams(string sParams)
        {
            string sValue = XmlFunctions.gsXMLDecrypt("<wfXML>" + sParams + "</wfXML>", "<print-params-key>");
            return sValue;
        }


        #region FormatTools
        /// <summary>
        /// Manages named formats of a report: each row in tdSmartReportFormats owns any number of
        /// tag/content pairs in tdSmartReportFormatStyles, and gsGetFormatCSSClass renders them as
        /// one CSS rule named after the format. Edits go through gbEditable like the other designer
        /// helpers.
        /// </summary>
        public class FormatTools
        {
            /// <summary>
            /// Fills a font drop-down as two parallel semicolon lists: sCboSrc gets the display
            /// names and sCboData the CSS font-family values at the same positions. Both strings
            /// are appended to, not reset, and every entry starts with ';', so starting from empty
            /// strings yields a leading empty entry. Six built-in fonts come first, then every row
            /// of tdPrintFormFonts.
            /// </summary>
            public static void gGetFontCombo(ClientInfo oClientInfo, ref string sCboSrc, ref string sCboData)
            {
                sCboSrc += ";Arial;Verdana;Times New Roman;Georgia;Courier New;Lucida";
                // http://www.w3schools.com/cssref/pr_font_font-family.asp

                // -- Browser safe fonts:
                sCboData += ";Arial, Helvetica, sans-serif";
                sCboData += ";Verdana, Geneva, sans-serif";
                sCboData += ";'Times New Roman', Times, serif";
                sCboData += ";Georgia, serif";
                sCboData += ";'Courier New', Courier, monospace";
                sCboData += ";'Lucida Sans Unicode', 'Lucida Grande', sans-serif";

                // -- Rest:
                FastRecordset oFRs = Data.DataMethods.gfrsGetFastRecordset(oClientInfo, "FontName,FontDesc", "tdPrintFormFonts",
                                                "", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                // Database fonts reverse the select order: FontDesc (index 1) becomes the display
                // text and FontName (index 0) the value, keeping the two lists aligned item by
                // item.
                while (!oFRs.EOF)
                {
                    sCboSrc += ";" + oFRs[1].sValue;
                    sCboData += ";" + oFRs[0].sValue;
                    oFRs.MoveNext();
                }
            }

            /// <summary>
            /// Deletes a format and its style rows. Style rows go first; success is judged only by
            /// the format row, so a FormatID without a format row reports an error after any
            /// matching style rows have already been removed.
            /// </summary>
            public static bool gbDeleteFormat(ClientInfo oClientInfo, int lReportID, int lFormatID)
            {
                if (gbEditable(oClientInfo, lReportID) == false)
                    return false;

                QueryParams oParams = new QueryParams("FormatID", lFormatID);

                DataMethods2.glDBDeletePQ(oClientInfo, "tdSmartReportFormatStyles", "FormatID=@FormatID", oParams);

                int lRC = DataMethods2.glDBDeletePQ(oClientInfo, "tdSmartReportFormats", "FormatID=@FormatID", oParams);
                if (lRC == 0)
                {
                    oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Löschen des Formats"));
                    return false;
                }

                return true;
            }

            /// <summary>
            /// Saves columns of one format row from oDyn, with FormatID and ReportID passed as key
            /// columns to the expression builder.
            /// </summary>
            public static bool gbSaveFormatValue(ClientInfo oClientInfo, int lReportID, int lFormatID, DynamicObject oDyn)
            {
                if (gbEditable(oClientInfo, lReportID) == false)
                    return false;

                string sUpdateExpression = string.Empty;

                Recordset oRs = Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSmartReportFormats",
                                                                     "FormatID=" + lFormatID.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (oRs == null || oRs.EOF)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln des zu ändernden Formats."));
                    return false;
                }

                // Unlike gbSaveReportValue, a false result from the expression builder is reported
                // as an error here.
                if (DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oDyn, oRs, "FormatID,ReportID", ref sUpdateExpression) == false)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern einer Formateinstellung"));
                    return false;
                }

                if (string.IsNullOrEmpty(sUpdateExpression) == false)
                {
                    // Exactly one updated row counts as success.
                    if (Data.DataMethods2.glDBUpdate(oClientInfo, "tdSmartReportFormats",
                            sUpdateExpression, "FormatID=" + lFormatID.ToString()) != 1)
                    {
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern einer Formateinstellung"));
                        return false;
                    }
                }

                return true;
            }

            /// <summary>
            /// Checks that a format name can serve as a CSS class name and, on request, that it is
            /// unique within the report. The name may contain only digits, ASCII letters, '_' and
            /// '-', must not start with a digit or with '-' followed by a digit, and must not be
            /// blank. Examples: 'Header_2' passes, '2col' and '-1x' fail the start rule, 'Sum
            /// total' fails the character rule.
            /// </summary>
            public static bool gbCheckFormatName(ClientInfo oClientInfo, int lReportID, string sFormatName,
                                                bool bCheckForUniqueName = false, int lFormatID = 0)
            {
                RegEx oRegExNoBad = new RegEx("[^0-9a-zA-Z_-]");
                RegEx oRegExGoodStart = new RegEx("^(-[0-9]|[0-9])");
                RegEx oRegExMinus = new RegEx("-");

                if (oRegExNoBad.bMatches(sFormatName) || oRegExGoodStart.bMatches(sFormatName) || string.IsNullOrWhiteSpace(sFormatName)
                    || sFormatName.Contains(" "))
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,
                        "Der Formatname enthält ein ungültiges Zeichen oder verstößt gegen die Namenskonvention für CSS-Klassen. " + 
                        "Erlaubte Zeichen sind: 0-9 A-z _ - (ohne Leerzeichen)."));
                    return false;
                }

                // Uniqueness is checked per report. Passing the format's own lFormatID excludes
                // that row, so renaming a format to its current name passes. Example: report 5 has
                // 'Title' as FormatID 20; checking 'Title' with lFormatID 20 succeeds, while
                // checking it with lFormatID 21 fails.
                if (bCheckForUniqueName)
                {
                    QueryParams oParams = new QueryParams();
                    oParams.AddParam("ReportID", lReportID);
                    oParams.AddParam("FormatName", sFormatName);
                    string sWhereClause = "ReportID=@ReportID AND FormatName=@FormatName";
                    if (lFormatID > 0)
                    {
                        sWhereClause += " AND FormatID <> @FormatID";
                        oParams.AddParam("FormatID", lFormatID);
                    }
                    if (Data.DataMethods.gbDBExistsPQ(oClientInfo, 
                        "FormatID", "tdSmartREportFormats", 
                        sWhereClause, oParams,
                        PublicEnums.wfEnumDataSources.wfDataSourceData))
                    {
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo,
                            "Es gibt in diesem Bericht bereits ein Format mit dem Name '" + sFormatName + "'. Ihre Änderung wurde nicht gespeichert!"));
                        return false;
                    }
                }

                return true;
            }
            /// <summary>
            /// Stores one style tag of a format, inserting a row only when no row for that FormatID
            /// and StyleTag exists. Empty content deletes an existing row and is a no-op when none
            /// exists. Otherwise a missing row is inserted with only the keys, and both cases share
            /// the same content update. A failed update adds an error, but the method still returns
            /// true, so callers must look at oErrors to detect it.
            /// </summary>
            public static bool gbSaveFormatStyleValue(ClientInfo oClientInfo, int lReportID,
                                                    int lFormatID, string sStyleTag, string sStyleContent)
            {
                if (gbEditable(oClientInfo, lReportID) == false)
                    return false;

                string sWhereClause = "FormatID=@FormatID AND StyleTag=@StyleTag";
                QueryParams oParams = new QueryParams();
                oParams.AddParam("FormatID", lFormatID);
                oParams.AddParam("StyleTag", sStyleTag);

                bool bExists = Data.DataMethods.gbDBExistsPQ(oClientInfo,
                    "FormatID", "tdSmartReportFormatStyles",
                    sWhereClause, oParams, PublicEnums.wfEnumDataSources.wfDataSourceData);

                // Empty content means 'remove this style'.
                if (string.IsNullOrEmpty(sStyleContent))
                {
                    if (bExists == false)
                        return true;

                    if (string.IsNullOrEmpty(sStyleTag) == false)
                        DataMethods2.glDBDeletePQ(oClientInfo, "tdSmartReportFormatStyles", sWhereClause, oParams);

                    return true;
                }

                // The insert creates the row with only FormatID and StyleTag, so new and existing
                // rows go through the single update below.
                if (bExists == false)
                {
                    string sSQLInsert = "INSERT INTO tdSmartReportFormatStyles (FormatID, StyleTag) VALUES (" + 
                                            lFormatID.ToString() + "," + sStyleTag.gs2Sql() + ")";

                    DataMethods2.glDBExecute(oClientInfo, sSQLInsert);
                }

                // The content is embedded as a quoted literal via gs2Sql, while the where clause
                // stays parameterised.
                string sUpdateValue = "StyleContent=" + sStyleContent.gs2Sql();

                if (DataMethods2.glDBUpdatePQ(oClientInfo, "tdSmartReportFormatStyles",
                        sUpdateValue, sWhereClause, oParams) == 0)
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern einer Formatierungs-Eigenschaft"));

                return true;
            }

            /// <summary>
            /// Creates a format in a report and returns its new FormatID, or 0. If the name is
            /// already used in the report, '-' and the new ID are appended, e.g. 'Title' with new
            /// ID 57 becomes 'Title-57'. With lSourceFormatID &gt; 0, the source's style rows and
            /// FormatDesc are copied afterwards through gbSaveFormatStyleValue and
            /// gbSaveFormatValue, each of which runs the edit check again.
            /// </summary>
            public static int glCreateNewFormat(Sys.Data.ClientInfo oClientInfo, int lReportID, string sNewFormatName, int lSourceFormatID = 0)
            {
                if (gbEditable(oClientInfo, lReportID) == false)
                    return 0;

                if (string.IsNullOrEmpty(sNewFormatName))
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Erstellen eines neuen Formats. Es wurde kein Formatname angegeben"));
                    return 0;
                }

                string sFormatName = sNewFormatName;
                // The ID is drawn before the duplicate check because it doubles as the suffix for
                // a clashing name.
                int lFormatID = RecordID.glGetNextRecordID(oClientInfo, "tdSmartReportFormats");
                if (Data.DataMethods.gbDBExists(oClientInfo, "*", "tdSmartReportFormats",
                        "ReportID=" + lReportID.ToString() + " AND FormatName=" + sFormatName.gs2Sql(), PublicEnums.wfEnumDataSources.wfDataSourceData))
                    sFormatName += "-" + lFormatID.ToString();

                string sSQLInsert = "INSERT INTO tdSmartReportFormats (FormatID, ReportID, FormatName) VALUES (" +
                                     lFormatID.ToString() + "," + lReportID.ToString() + "," + sFormatName.gs2Sql() +
                                 ")";

                // A result of 0 means no row was created; the drawn ID is then left unused.
                if (DataMethods2.glDBExecute(oClientInfo, sSQLInsert) == 0)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Erstellen eines neuen Formats. Es konnte kein neuer Datensatz angelegt werden"));
                    return 0;
                }

                // Copying through gbSaveFormatStyleValue means source styles with empty content
                // are skipped rather than stored.
                if (lSourceFormatID > 0)
                { 
                    // -- Set Properties like source
                    FastRecordset frsStyles = Data.DataMethods.gfrsGetFastRecordset(oClientInfo, "StyleTag, StyleContent", "tdSmartReportFormatStyles", "FormatID=" + lSourceFormatID.ToString(),
                                                   "","", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    while (!frsStyles.EOF)
                    {
                        SmartReportTools.FormatTools.gbSaveFormatStyleValue(oClientInfo, lReportID, lFormatID, frsStyles[0].sValue, frsStyles[1].sValue);

                        frsStyles.MoveNext();
                    }
                    frsStyles.Close();

                    // FormatDesc lives on the format row itself, not in the style table, so it is
                    // read and written separately.
                    string sDesc = Data.DataMethods.gsGetDBValue(oClientInfo, "FormatDesc", "tdSmartReportFormats", "FormatID=" + lSourceFormatID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    DynamicObject oDyn = new DynamicObject();
                    oDyn.set_Prop("FormatDesc", sDesc);
                    gbSaveFormatValue(oClientInfo, lReportID, lFormatID, oDyn);
                }

                return lFormatID;
            }

            /// <summary>
            /// Renders a format's style rows as inline CSS declarations 'tag: content; ' in the
            /// order the cached query returns them. Commas in values become dots, except for
            /// font-family, whose value is a comma-separated font list. Example: rows (font-size,
            /// '10,5pt') and (font-family, 'Arial, sans-serif') give 'font-size: 10.5pt;
            /// font-family: Arial, sans-serif; ' followed by the box-sizing declaration.
            /// </summary>
            public static string gsGetFormatStyleString(ClientInfo oClientInfo, int lFormatID)
            {
                var oParams = new QueryParams("FormatID", lFormatID);
                FastString sBuf = new FastString();

                var oFRs = Data.DataMethods.gfrsGetFastRecordsetCachePQ(oClientInfo, "StyleTag, StyleContent", "tdSmartReportFormatStyles", 
                                            "FormatID=@FormaTID", oParams, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                while (!oFRs.EOF)
                {
                    sBuf.bAppend(oFRs[0].sValue);
                    sBuf.bAppend(": ");
                    if (oFRs[0].sValue == "font-family")
                        sBuf.bAppend(oFRs[1].sValue);
                    else
                        sBuf.bAppend(oFRs[1].sValue.Replace(",", "."));
                    sBuf.bAppend("; ");
                    oFRs.MoveNext();
                }

                string sValue = sBuf.sString;
                // box-sizing is appended unconditionally, so a format without styles still yields
                // ' box-sizing: border-box; '.
                sValue += " box-sizing: border-box; ";

                return sValue;
            }

            /// <summary>
            /// Report ID 0 means the class name is the bare format name without a report prefix.
            /// </summary>
            public static string gsGetFormatCSSClass(ClientInfo oClientInfo, int lFormatID)
            {
                return gsGetFormatCSSClass(oClientInfo, lFormatID, 0);
            }
            /// <summary>
            /// fügt noch die Reportid an, sonst kann es zu Konflikten kommen
            /// </summary>
            public static string gsGetFormatCSSClass(ClientInfo oClientInfo, int lFormatID, int lReportID)
            {
                // Builds a complete CSS rule from the format name and gsGetFormatStyleString. With
                // lReportID > 0 the class becomes 'srClass-<ReportID>-<FormatName>', so equally
                // named formats of different reports stay distinct. Example: format 'Title' in
                // report 12 gives '.srClass-12-Title', a line break, ' { ', the declarations, and
                // ' } ' with another line break.
                FastString oBuf = new FastString();

                QueryParams oParams = new QueryParams("FormatID", lFormatID);

                // The name comes from a cached lookup; an unknown FormatID yields the empty
                // default and thus a selector of just '.'.
                string sClassName = Data.DataMethods.gsGetDBValueCachePQ(oClientInfo, "FormatName", "tdSmartReportFormats",
                    "FormatID=@FormatID", oParams, "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (lReportID > 0)
                {
                    sClassName = "srClass-" + lReportID.ToString() + "-" + sClassName;
                }
                    
                oBuf.bAppend(".");
                oBuf.bAppend(sClassName + StringFunctions.vbCrLf());
                oBuf.bAppend(" { ");
                oBuf.bAppend(gsGetFormatStyleString(oClientInfo, lFormatID));
                oBuf.bAppend(" } " + StringFunctions.vbCrLf());

                return oBuf.sString;
            }
        }
        #endregion

        #region FieldTools
        /// <summary>
        /// Aktionen für Felder in Sections von SmartReports
        /// </summary>
        public class FieldTools
        {
            /// <summary>
            /// Löscht das Feld mit der übergebenen ID
            /// </summary>
            public static bool gbDeleteField(ClientInfo oClientInfo, int lReportID, int lFieldID)
            {
                // Removes the field's rows from tdSmartReportFieldProperties and then from
                // tdSmartReportFields; only the second delete decides the result, so an unknown
                // FieldID fails with an error.
                if (gbEditable(oClientInfo, lReportID) == false)
                    return false;
                QueryParams oParams = new QueryParams("FieldID", lFieldID);

                DataMethods2.glDBDeletePQ(oClientInfo, "tdSmartReportFieldProperties", "FieldID=@FieldID", oParams);       

                int lRC = DataMethods2.glDBDeletePQ(oClientInfo, "tdSmartReportFields", "FieldID=@FieldID", oParams);       
                if (lRC == 0)
                {
                    oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Löschen des Feldes"));
                    return false;
                }

                return true;
            }

            /// <summary>
            /// Setzt bestimme Eigenschaften von Feldern 
            /// </summary>
            public static bool gbSetFieldTextValue(ClientInfo oClientInfo, int lReportID, int lFieldID,
                                                    string sLanguageID, string sTextName, string sTextContent)
            {
                // Creates, updates or deletes one text of a field, keyed by FieldID, TextName and
                // LanguageID, where '*' stands for a language-neutral text. The result is true
                // only when exactly one row was affected.
                if (gbEditable(oClientInfo, lReportID) == false)
                    return false;

                if (lFieldID == 0 || string.IsNullOrEmpty(sTextName))
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Übergeben der Parameter zum Speichern eines Feld-Textes"));
                    return false;
                }

                // An empty language maps to '*', the same key gsGetDataCode falls back to.
                if (string.IsNullOrEmpty(sLanguageID))
                    sLanguageID = "*";

                QueryParams oParams = new QueryParams("FieldID", lFieldID);
                oParams.AddParam("TextName", sTextName);
                oParams.AddParam("LanguageID", sLanguageID);

                string sWhereClause = "TextName=@TextName AND FieldID=@FieldID AND LanguageID=@LanguageID";
                String sTable = "tdSmartReportFieldTexts";

                if (Data.DataMethods.gbDBExistsPQ(oClientInfo, "FieldID", sTable, sWhereClause, oParams, PublicEnums.wfEnumDataSources.wfDataSourceData) == false)
                {
                    string sSQLInsert = "INSERT INTO tdSmartReportFieldTexts (FieldID, TextName, LanguageID, TextContent) VALUES (" +
                        lFieldID.ToString() + "," + sTextName.gs2Sql() + "," + sLanguageID.gs2Sql() + "," + sTextContent.gs2Sql() + ")";
                    // Insert path: a missing row is created with whatever content was passed, even
                    // empty content, unlike the existing-row path below.
                    return DataMethods2.glDBExecute(oClientInfo, sSQLInsert) == 1;
                }
                else
                {
                    // For an existing text, non-empty content updates the row and empty content
                    // removes it instead of storing an empty string.
                    if (string.IsNullOrEmpty(sTextContent) == false)
                    {
                        string sSQLUpdate = "TextContent=" + sTextContent.gs2Sql();
                        return DataMethods2.glDBUpdatePQ(oClientInfo, sTable, sSQLUpdate, sWhereClause, oParams) == 1;
                    }
                    else
                    {
                        return DataMethods2.glDBDeletePQ(oClientInfo, sTable, sWhereClause, oParams) == 1;
                    }
                }
            }

            /// <summary>
            /// Speichert eine Feldeigenschaft. Existiert sie noch nicht, so wird sie in der Datenbank angelegt
            /// (tdSmartReportFieldProperties), anschließend wird der Wert gesetzt.
            /// </summary>
            public static bool gbSetFieldPropertyValue(ClientInfo oClientInfo, int lReportID, int lFieldID, string sPropertyName, string sPropertyValue)
            {
                // Upsert of a single field property: it first ensures a row with FieldID and
                // PropertyName exists, then writes PropertyValue through a parameterised update. A
                // zero lFieldID or an empty property name is rejected. The update count is not
                // checked, so the method returns true once the parameters are valid and the edit
                // check has passed.
                if (gbEditable(oClientInfo, lReportID) == false)
                    return false;

                if (lFieldID == 0 || string.IsNullOrEmpty(sPropertyName))
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Übergeben der Parameter zum Speichern einer Feld-Einstellung"));
                    return false;
                }

                String sWhereClause, sSQLUpdate;
                String sField = "PropertyValue";
                String sTable = "tdSmartReportFieldProperties";

                QueryParams oParams = new QueryParams("FieldID", lFieldID);
                oParams.AddParam("PropertyName", sPropertyName);

                sWhereClause = "FieldID=@FieldID AND PropertyName=@PropertyName";

                if (DataMethods.gbDBExistsPQ(oClientInfo, sField, sTable, sWhereClause, oParams, PublicEnums.wfEnumDataSources.wfDataSourceData) == false)
                {
                    string sSQLInsert = "INSERT INTO tdSmartReportFieldProperties(FieldID,PropertyName) " +
                                            " VALUES (" + lFieldID.ToString() + ", " + sPropertyName.gs2Sql() + ") ";

                    DataMethods2.glDBExecute(oClientInfo, sSQLInsert, PublicEnums.wfEnumDataSources.wfDataSourceData, true);
                }

                sSQLUpdate = sField + "=" + sPropertyValue.gs2Sql();

                DataMethods2.glDBUpdatePQ(oClientInfo, sTable, sSQLUpdate, sWhereClause, oParams);
                return true;
            }

            /// <summary>
            /// Speichert die Grundlegenden Eigenschaften für Felder: Breite, Höhe, Top, Left
            /// </summary>
            public static bool gbSaveFieldDetailValue(Sys.Data.ClientInfo oClientInfo, int lReportID, int lFieldID, DynamicObject oDyn)
            {
                // Saves the geometry and other columns of a field from oDyn. Width, height, top
                // and left are normalised first, Invert is turned into -1 or 0, and then an update
                // expression keyed on FieldID is built against the current row. The DynamicObject
                // is modified in place, which matters to callers that reuse it.
                if (gbEditable(oClientInfo, lReportID) == false)
                    return false;

                string sUpdateExpression = string.Empty;

                QueryParams oParams = new QueryParams();
                oParams.AddParam("FieldID", lFieldID);

                Recordset rsField = Data.DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", 
                                                                     "tdSmartReportFields",
                                                                     "FieldID=@FieldID",
                                                                     oParams, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (rsField == null || rsField.EOF)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln des zu ändernden Feldes."));
                    return false;
                }

                // -- Check and Round Values:
                foreach (DynamicObjectProperty oProp in oDyn)
                {
                    switch (oProp.sName)
                    {
                        case "FieldWidth":
                        case "FieldHeight":
                        case "FieldTop":
                        case "FieldLeft":

                            // The culture's decimal separator is read by formatting 0.1 and taking
                            // the second character (Mid is 1-based), e.g. ',' under a German
                            // culture. Dots in the incoming text are replaced with it, so '12.5'
                            // parses as twelve and a half. The value is then rounded to 4
                            // decimals, e.g. 12.34567 becomes 12.3457.
                            string sDecimalSeperator = Sys.Tools.StringFunctions.Mid(Convert.ToString(.1), 2, 1);
                            oDyn.set_Prop(oProp.sName, oDyn.get_sProp(oProp.sName, "").Replace(".", sDecimalSeperator));
                            oDyn.set_Prop(oProp.sName, DataTypeFunctions.gcRound(oDyn[oProp.sName, 0], 4));
                            break;
                    }
                }

                // Invert is converted only when the caller supplied it: true becomes -1 and false
                // becomes 0, the same -1 convention gbGetSectionDataSourceFields uses when it
                // queries IsMainDataSource=-1.
                if (string.IsNullOrEmpty(oDyn.get_sProp("Invert", "")) == false)
                {
                    if (oDyn.get_bProp("Invert", false))
                        oDyn.set_Prop("Invert", -1);
                    else
                        oDyn.set_Prop("Invert", 0);
                }

                DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oDyn, rsField, "FieldID", ref sUpdateExpression);
                if (string.IsNullOrEmpty(sUpdateExpression) == false)
                {
                    if (Data.DataMethods2.glDBUpdatePQ(oClientInfo, "tdSmartReportFields",
                            sUpdateExpression, "FieldID=@FieldID", oParams) != 1)
                    {
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern von Feldeigenschaften."));
                        return false;
                    }
                }

                return true;
            }

            /// <summary>
            /// Inserts an empty field of a type into a section and returns the new FieldID, or 0.
            /// Position and size are not set here; gbAutoAdjustField or a copy supplies them. The
            /// description is the type's TypeDesc plus '-' and the new ID, e.g. type 'Text' with ID
            /// 345 gives 'Text-345'.
            /// </summary>
            public static int glAddField(ClientInfo oClientInfo, int lReportID, int lSectionID, int lFieldTypeID)
            {
                if (gbEditable(oClientInfo, lReportID) == false)
                    return 0;

                // Both the type and the section are required; 0 for either stops the method before
                // an ID is drawn.
                if (lFieldTypeID == 0 || lSectionID == 0)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Beim Erstellen eines neuen Feldes ist ein Fehler aufgetreten. Es konnte nicht alle nötigen Parameter geladen werden."));
                    return 0;
                }

                int lFieldID = RecordID.glGetNextRecordID(oClientInfo, "tdSmartReportFields");
                string sFieldDesc = DataMethods.gsGetDBValue(oClientInfo, "TypeDesc", "tdSmartReportFieldTypes", "TypeID=" + lFieldTypeID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                sFieldDesc += "-" + lFieldID.ToString();

                string sInsertString = "INSERT INTO tdSmartReportFields (FieldID, SectionID, ReportID, FieldType, FieldDesc) VALUES ("
                                        + lFieldID.ToString()
                                        + "," + lSectionID.ToString()
                                        + "," + lReportID.ToString()
                                        + "," + lFieldTypeID.ToString() + ","
                                        + sFieldDesc.gs2Sql() + ")";

                // Exactly one inserted row counts as success.
                if (DataMethods2.glDBExecute(oClientInfo, sInsertString) != 1)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bein Erstellen eines neuen Feldes ist ein Fehler aufgetreten."));
                    return 0;
                }

                return lFieldID;

            }

            /// <summary>
            /// Positioniert ein Feld automatisch. Höhe/ Positionierung so, dass es sauber angelegt wurde.
            /// </summary>
            /// <param name="lReportID">ID des Rerporst zu dem das feld gehöret</param>
            /// <param name="lFieldID">ID des neuen Feldes</param>
            public static bool gbAutoAdjustField(Sys.Data.ClientInfo oClientInfo, int lReportID, int lFieldID)
            {
                // Zero for width and height selects the defaults: width 20, and a height taken
                // from the neighbouring field or 5.
                return gbAutoAdjustField(oClientInfo, lReportID, lFieldID, 0, 0);
            }


            /// <summary>
            /// Positioniert ein Feld automatisch. Höhe/ Positionierung so, dass es sauber angelegt wurde.
            /// Wird cForcedFieldWidth und cForcedFieldHeight übergeben so wird die Breite bzw. Höhe des Feldes ntsprechend gesetzt
            /// </summary>
            /// <param name="lReportID">ID des Rerporst zu dem das feld gehöret</param>
            /// <param name="lFieldID">ID des neuen Feldes</param>
            /// <param name="cForcedFieldWidth">Forciert eine eindeutige Breite des feldes. Default-Breite ist 20mm</param>
            /// <param name="cForcedFieldHeight">Forciert eine eindeutige Höhe des Feldes. Default-Höhe ist 5mm</param>
            public static bool gbAutoAdjustField(Sys.Data.ClientInfo oClientInfo, int lReportID, int lFieldID, decimal cForcedFieldWidth, decimal cForcedFieldHeight)
            {
                // Places a field next to the lowest, right-most other field of its section, or at
                // the top left when it is the first. Only the width gets its default here; a
                // height of 0 is kept and means 'derive it' in the branches below. The edit check
                // happens only in the final gbSaveFieldDetailValue call, after the reads.
                if (cForcedFieldWidth == 0) cForcedFieldWidth = 20;
                decimal cPosTop, cPosLeft, cFieldHeight, cFieldWidth;
                DynamicObject oDyn = new DynamicObject();

                QueryParams oParams = new QueryParams("FieldID", lFieldID);
                // The section is looked up from the field itself; the same parameter set then
                // gains SectionID and later ReportID.
                int lSectionID = DataMethods.glGetDBValuePQ(oClientInfo, "SectionID", "tdSmartREportFields", "FieldID=@FieldID", oParams, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                oParams.AddParam("SectionID", lSectionID);

                // Sorting by bottom edge, then right edge, both descending, puts first the field
                // that ends lowest and, among equally low fields, the one reaching furthest right;
                // only this first row is used.
                FastRecordset oFRSFields = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, 
                    "FieldTop,FieldLeft, FieldWidth,FieldHeight",
                    "tdSmartReportFields",
                    "SectionID=@SectionID AND FieldID<>@FieldID",
                    oParams, "", "(FieldTop + FieldHeight) desc, (FieldLeft + FieldWidth) desc", 
                    PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (oFRSFields.EOF == false)
                {
                    // -- Prüfe zunächst mit welchem Offset das nächste Feld platziert werden soll beetwen 2 Feldern
                    oParams.AddParam("ReportID", lReportID );
                    // The width available for a line is the report width, divided by the column
                    // count when the section has more than one column, e.g. 190 with 2 columns
                    // gives 95.
                    decimal cReportWidth = DataMethods.gcGetDBValuePQ(oClientInfo, "ReportWidth", "tdSmartREports", "ReportID=@ReportID", oParams, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    int lColumnCount = DataMethods.glGetDBValuePQ(oClientInfo, "ColumnCount", "tdSmartReportSections", "SectionID=@SectionID", oParams, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (lColumnCount > 1)
                        cReportWidth = cReportWidth / lColumnCount;

                    // -- Linke Position des neuen Feldes ist in jedem Fall rechts vom letzten
                    cPosLeft = oFRSFields[1].cValue + oFRSFields[2].cValue;
                    // -- Wenn das Feld hinter dem letztem Feld noch passt, 
                    if ((cReportWidth - cPosLeft) >= cForcedFieldWidth)
                    {
                        cFieldWidth = cForcedFieldWidth;
                        cFieldHeight = cForcedFieldHeight > 0 ? cForcedFieldHeight : oFRSFields[3].cValue;
                        cPosTop = oFRSFields[0].cValue;
                    }
                    else
                    {
                        // New line: directly below the reference field, starting at the left edge,
                        // with the forced height or 5.
                        cPosTop = oFRSFields[0].cValue + oFRSFields[3].cValue;
                        cFieldHeight = cForcedFieldHeight > 0 ? cForcedFieldHeight : 5;
                        cFieldWidth = cForcedFieldWidth;
                        cPosLeft = 0;
                    }
                }
                else
                {
                    // -- Wenn es noch keine Felder gibt, dann:
                    cFieldHeight = cForcedFieldHeight > 0 ? cForcedFieldHeight : 5;
                    cFieldWidth = cForcedFieldWidth;
                    cPosLeft = 0;
                    cPosTop = 0;
                }

                oDyn.set_Prop("FieldTop", cPosTop);
                oDyn.set_Prop("FieldLeft", cPosLeft);
                oDyn.set_Prop("FieldHeight", cFieldHeight);
                oDyn.set_Prop("FieldWidth", cFieldWidth);

                // Saving through gbSaveFieldDetailValue applies the same rounding and edit check
                // as manual edits.
                return gbSaveFieldDetailValue(oClientInfo, lReportID, lFieldID, oDyn);
            }

            /// <summary>
            /// Copies a field into a target section of a target report and returns the new FieldID,
            /// or 0. The copy is a new field of the same type from glAddField that receives the
            /// source's detail columns, then its properties and texts. A ShowConditionID is
            /// remapped into the target report, and format properties can be recreated there by
            /// name when bTryCopyFormat is set. If the detail save fails, the half-created field is
            /// deleted again.
            /// </summary>
            public static int glCopyField(Sys.Data.ClientInfo oClientInfo, int lTargetReportID, int lTargetSectionID, int lSourceFieldID, bool bTryCopyFormat = false)
            {

                if (gbEditable(oClientInfo, lTargetReportID) == false)
                    return 0;

                if (lTargetSectionID == 0 || lSourceFieldID == 0)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Übergeben von Parametern. Das Feld konnte nicht kopiert werden."));
                    return 0;
                }

       
                QueryParams oParams = new QueryParams("FieldID", lSourceFieldID);
                oParams.AddParam("TargetReportID", lTargetReportID);


                // This column list decides which field columns are copied; a new column in
                // tdSmartReportFields is carried over only if it is added here.
                Recordset oRsSource = DataMethods.grsGetDBRecordsetPQ(oClientInfo, 
                    "FieldType,FieldLeft,FieldTop,FieldWidth,FieldHeight,FieldDesc,FieldLevel,ShowConditionID,Invert,HeightType,PositionType,FieldSplitting", 
                    "tdSmartReportFields", 
                    "FieldID=@FieldID",
                    oParams, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (oRsSource.EOF)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Kopieren eines Feldes. Das Quell-Feld konnte nicht ermittelt werden."));
                    return 0;
                }
                
                // The type comes from the source; the description glAddField generates is then
                // overwritten by the source's FieldDesc in the detail save below.
                int lTargetFieldID = glAddField(oClientInfo, lTargetReportID, lTargetSectionID, oRsSource.get_Item("FieldType").lValue);

                if (lTargetFieldID == 0)
                    return 0;

                DynamicObject oValuesObject = new DynamicObject();
                // The DynamicObject gets one property per selected column of the source row, so it
                // can be passed straight to gbSaveFieldDetailValue.
                DynamicObjectTools.gbInit(oValuesObject, oRsSource);
                // A positive ShowConditionID is replaced by the ID that
                // ShowConditions.glCopyShowCondition returns for the target report, which is 0 if
                // that copy failed.
                if (oValuesObject.get_lProp("ShowConditionID", 0) > 0)
                    oValuesObject.set_Prop("ShowConditionID", ShowConditions.glCopyShowCondition(oClientInfo, oValuesObject.get_lProp("ShowConditionID", 0), lTargetReportID));

                if (gbSaveFieldDetailValue(oClientInfo, lTargetReportID, lTargetFieldID, oValuesObject) == false)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Kopieren eines Feldes. Die Feldeinstellungen konnten nicht gesetzt werden."));
                    gbDeleteField(oClientInfo, lTargetReportID, lTargetFieldID);
                    return 0;
                }

                // oParams still carries the source FieldID, so this reads the source field's
                // properties.
                FastRecordset oFRProperties = Data.DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "PropertyName,PropertyValue", "tdSmartReportFieldProperties", 
                    "FieldID=@FieldID", oParams, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);


                // When bTryCopyFormat is true, properties whose upper-cased name starts with
                // FORMAT, except FORMATNUMBER, are mapped by format name: an existing format of
                // that name in the target report is reused, otherwise one is created with the
                // source's styles. If the value is not positive, the name is empty or creation
                // fails, the property is not written at all. With bTryCopyFormat false, these
                // properties are copied verbatim through the else branch.
                while (!oFRProperties.EOF)
                {
                    // -- Check if Format:
                    if (oFRProperties[0].sValue.ToUpper().StartsWith("FORMAT")
                        && oFRProperties[0].sValue.ToUpper() != "FORMATNUMBER"
                        && bTryCopyFormat)
                    {
                        if (oFRProperties[1].lValue > 0)
                        {                        
                            // -- TryFormatCopy
                            string sFormatName = DataMethods.gsGetDBValuePQ(oClientInfo, "FormatName", "tdSmartReportFormats", 
                                 "FormatID=@FormatID", new QueryParams("FormatID", oFRProperties[1].lValue),
                                 "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                            if (!string.IsNullOrEmpty(sFormatName))
                            {
                                // -- Check if Format with Name available
                                int lTargetFormatID = 0;
                                lTargetFormatID = DataMethods.glGetDBValue(oClientInfo, "FormatID", "tdSmartReportFormats", "FormatName=" +
                                    sFormatName.gs2Sql() + " AND ReportID=" + lTargetReportID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                                // glCreateNewFormat also copies styles and description from the
                                // source format; since the name was just found absent in the
                                // target, it keeps the name unchanged.
                                if (lTargetFormatID == 0)
                                    lTargetFormatID = SmartReportTools.FormatTools.glCreateNewFormat(oClientInfo, lTargetReportID, sFormatName, oFRProperties[1].lValue);

                                if (lTargetFormatID > 0)
                                {
                                    gbSetFieldPropertyValue(oClientInfo, lTargetReportID, lTargetFieldID, oFRProperties[0].sValue, lTargetFormatID.ToString());
                                    // After a successful mapping the whole error list of
                                    // oClientInfo is cleared, not only the messages from this
                                    // format lookup.
                                    oClientInfo.oErrors.bClear();
                                }
                            }
                        }
                    }
                    else
                        gbSetFieldPropertyValue(oClientInfo, lTargetReportID, lTargetFieldID, oFRProperties[0].sValue, oFRProperties[1].sValue);

                    oFRProperties.MoveNext();
                }

                // Texts are copied per language; indices 2, 1 and 3 are LanguageID, TextName and
                // TextContent. Because the target field has no texts yet, each goes through the
                // insert path of gbSetFieldTextValue, which also stores empty content.
                FastRecordset oFRSTexts = Data.DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "FieldID,TextName,LanguageID,TextContent", "tdSmartReportFieldTexts",
                    "FieldID=@FieldID", oParams, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);


                while (!oFRSTexts.EOF)
                {
                    gbSetFieldTextValue(oClientInfo, lTargetReportID, lTargetFieldID,
                                                oFRSTexts[2].sValue,
                                                oFRSTexts[1].sValue,
                                                oFRSTexts[3].sValue);
                    oFRSTexts.MoveNext();
                }

                return lTargetFieldID;
            }

            /// <summary>
            /// Rewrites section IDs inside placeholders of the form
            /// '$|SEC-DS-PARAM|&lt;SectionID&gt;|&lt;ParamName&gt;$', using oDictSectionIDs to map
            /// old to new IDs. Each call handles one placeholder, found by a case-insensitive
            /// search starting at lStartIndex, and recurses from the end of that placeholder until
            /// none is left. IDs absent from the map stay as they are.
            /// </summary>
            public static void gReplaceSectionIdInDatacode(ref string sValue, int lStartIndex, ref Dictionary<int,int> oDictSectionIDs)
            {
                string sDSParam = "$|SEC-DS-PARAM|";

                lStartIndex = sValue.IndexOf(sDSParam, lStartIndex, StringComparison.CurrentCultureIgnoreCase);
                if (lStartIndex == -1)
                    return;

                // A missing closing '$' gives -1, which fails the test below and ends the
                // processing.
                int iEndIndex = sValue.IndexOf("$", lStartIndex + sDSParam.Length, StringComparison.CurrentCultureIgnoreCase);

                string sOriginalPlaceholder = string.Empty;
                string sNewDSParam = string.Empty;
                int lSectionIDToChange = 0;

                if (iEndIndex > lStartIndex)
                {
                    // Example: '$|SEC-DS-PARAM|12|DateFrom$' splits on '|' into '$',
                    // 'SEC-DS-PARAM', '12' and 'DateFrom$', so the section ID is element 2. With
                    // 12 mapped to 140 the rejoined text is '$|SEC-DS-PARAM|140|DateFrom$', one
                    // character longer.
                    sOriginalPlaceholder = sValue.Substring(lStartIndex, iEndIndex - lStartIndex + 1);
                    string[] aDSParams = sOriginalPlaceholder.Split('|');

                    // With fewer than three parts the placeholder is left untouched, but the
                    // recursion below still moves on to the next one.
                    if (aDSParams.Length > 2)
                    {
                        lSectionIDToChange = DataTypeFunctions.glCInt(aDSParams[2]);  //Aus der String Dimension 2 holen , das ist die relevante SektionsID

                        if (oDictSectionIDs.ContainsKey(lSectionIDToChange))
                        {
                            aDSParams[2] = oDictSectionIDs[lSectionIDToChange].ToString();

                            sNewDSParam = aDSParams.Aggregate<string>((x, y) => x + "|" + y); //Neuen String aufbauen

                            sValue = sValue.Remove(lStartIndex, iEndIndex - lStartIndex + 1); //Datacode bis zum nächsten Placeholder löschen
                            sValue = sValue.Insert(lStartIndex, sNewDSParam); //Neue ID in Datacode einfügen
                            // The end index is shifted by the length difference, so the recursive
                            // search starts at the closing '$' of the rewritten placeholder; in
                            // the example above it moves by one.
                            iEndIndex += (sNewDSParam.Length - sOriginalPlaceholder.Length);  //Länge ist anders da SectionIDs verschiedene Stellen haben können 
                        }
                    }

                    //Noch ein Placeholder im Datacode? Wenn ja, rekursiv weiter arbeiten
                    gReplaceSectionIdInDatacode(ref sValue, iEndIndex, ref oDictSectionIDs);
                }
                else
                    return;
            }

            /// <summary>
            /// Finds the data code of a field in three steps, each used only when the previous one
            /// returned nothing: the DataCode text in the requested language, then a DataCode text
            /// of the field in any language, then the DataCode entry in
            /// tdSmartReportFieldProperties. An empty or '*' language skips the first step. All
            /// lookups use cached queries, and the result is empty if nothing is stored.
            /// </summary>
            public static string gsGetDataCode(Sys.Data.ClientInfo oClientInfo, int lFieldID, string sLanguageID)
            {
                if (string.IsNullOrEmpty(sLanguageID))
                    sLanguageID = "*";

                QueryParams oParams = new QueryParams("FieldID", lFieldID);
                oParams.AddParam("LanguageID", sLanguageID);

                string sDataCode = string.Empty;
                if (sLanguageID != "*")
                    sDataCode = DataMethods.gsGetDBValueCachePQ(oClientInfo, "TextContent", "tdSmartReportFieldTexts", 
                                "TextName='DataCode' AND FieldID=@FieldID AND LanguageID=@LanguageID", oParams, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (string.IsNullOrEmpty(sDataCode))
                    sDataCode = DataMethods.gsGetDBValueCachePQ(oClientInfo, "TextContent", "tdSmartReportFieldTexts",
                                "TextName='DataCode' AND FieldID=@FieldID", oParams, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (string.IsNullOrEmpty(sDataCode))
                    sDataCode = DataMethods.gsGetDBValueCache(oClientInfo, "PropertyValue", "tdSmartReportFieldProperties", 
                                "PropertyName='DataCode' AND FieldID=" + lFieldID.ToString() , "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                return sDataCode;
            }
        }
        #endregion

        #region SectionTools
        /// <summary>
        /// Section maintenance: detail values, ordering by PosIndex within section type and parent,
        /// deletion together with fields, adding plain and reference sections, recursive copying,
        /// and reading data-source parameters and parameter lists for position blocks.
        /// </summary>
        public class SectionTools
        {
            /// <summary>
            /// Returns one parameter value from a section's data-source parameters, or an empty
            /// string. Fixed parameter XML on the section wins. Without it, design mode or the
            /// designer-parameter flag selects the section's own parameter XML; otherwise the
            /// client value SmartReportDataParams_&lt;SectionID&gt; supplies it. The chosen XML is
            /// converted from dialog format and the element named sParamName is read.
            /// </summary>
            public static string gsGetDataSourceParamValue(ClientInfo oClientInfo, SmartReport oSmartReport, 
                int lSectionID, string sParamName)
            {
                string sResultValue = string.Empty;
                if (lSectionID == 0 || string.IsNullOrWhiteSpace(sParamName))
                    return sResultValue;

                // The section is searched in the report object's section list, not in the
                // database, so only sections loaded into oSmartReport are found.
                var oSection = oSmartReport.ReportSections.Find(x => x.lSectionID == lSectionID);
                if (oSection == null)
                    return sResultValue;

                string sSourceParams = oSection.sFixDataSourceParamsXML;
                if (string.IsNullOrEmpty(sSourceParams))
                {
                    // -- Im DesignMode spiegeln die ClientValues nicht unbedingt was in der Section steht
                    if (oSmartReport.bDesignMode || oSmartReport.bUseDesignerDataSourceParams)
                        sSourceParams = oSection.sDataSourceParams;
                    else
                        sSourceParams = ClientValues.gsGetClientValue(oClientInfo, "SmartReportDataParams_" + lSectionID.ToString(), "");
                }

                if (!string.IsNullOrWhiteSpace(sSourceParams))
                    sResultValue = XmlFunctions.gsGetXMLText(XmlFunctions.gsXmlConvertFromDialog(sSourceParams), sParamName, "");

                return sResultValue;
            }

            /// <summary>
            /// Collects the parameters of a data source '&lt;type&gt;;&lt;name&gt;' as two parallel
            /// semicolon lists: sIDs gets each parameter name, sDescs '(name) description'. Type 1
            /// reads a data view's clause dialog, 3 a SQL data source's parameter XML, 4 the same
            /// for a business object prefixed '$BO$', and 2 a dialog template file. Both outputs
            /// are reset first and stay empty for unknown types or unloadable XML. Example:
            /// parameters DateFrom and DateTo give ';DateFrom;DateTo' and ';(DateFrom)
            /// From;(DateTo) To'.
            /// </summary>
            public static void gGetPositionblockParameterXML(ClientInfo oClientInfo,
                                                               string sDataSource, ref string sIDs, ref string sDescs)
            {
                sIDs = string.Empty;
                sDescs = string.Empty;

                // Without ';' there is no type/name pair, so both lists stay empty.
                if (sDataSource.Contains(";") == false)
                    return;

                int lDataSourceType = DataTypeFunctions.glCInt(sDataSource.Split(';')[0]);
                string sDataSourceName = sDataSource.Split(';')[1];
                // Two documents are used: the framework XmlDocument serves as the load check,
                // since its loadXML and load return false on failure, and System.Xml.XmlDocument
                // then does the element search.
                XmlDocument oXMLDoc = new XmlDocument();
                System.Xml.XmlDocument oDocLocal = new System.Xml.XmlDocument();

                string sXML = string.Empty;
                string sTemplate = string.Empty;

                switch (lDataSourceType)
                {
                    // -- DataView
                    case 1:
                        sXML = DataView.DataViewTools.gsGetClauseDialogXML(oClientInfo, DataTypeFunctions.glCInt(sDataSourceName));
                        break;

                    // -- Klassische Auswertung
                    case 3:
                        sXML = SmartReportTools.DataTools.gsGetSQLDataSourceParamXML(oClientInfo, sDataSourceName);
                        break;

                    case 2:
                        // For reporting pages only the dialog template name is looked up here; the
                        // file itself is loaded below from the application's ie50 folder.
                        sTemplate = Data.DataMethods.gsGetDBValue(oClientInfo, "TemplateName", "tsReportingPageDialogs",
                            "ReportingName=" + sDataSourceName.gs2Sql(), string.Empty, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        break;
                    // -- BusinessObject
                    case 4:
                        sXML = SmartReportTools.DataTools.gsGetSQLDataSourceParamXML(oClientInfo, "$BO$" + sDataSourceName);
                        break;

                    default: break;
                }

                if (string.IsNullOrEmpty(sTemplate))
                {
                    if (string.IsNullOrEmpty(sXML))
                        return;

                    if (oXMLDoc.loadXML(sXML) == false)
                        return;

                    oDocLocal.LoadXml(sXML);
                }
                else
                {
                    sTemplate = oClientInfo.sAppPath + "/ie50/" + sTemplate;
                    if (oXMLDoc.load(sTemplate) == false)
                        return;

                    oDocLocal.Load(sTemplate);
                }

                // Every NAME element marks one parameter; its parent holds NAME and the optional
                // TYPE and DESC, which default to empty strings.
                var oElements = oDocLocal.GetElementsByTagName("NAME");

                foreach (System.Xml.XmlNode oXMLElement in oElements)
                {

                    var oParent = oXMLElement.ParentNode;

                    string sName = oParent.SelectSingleNode("NAME").InnerText;   // -- Define ValueName to lookup in XML
                    string sType = oParent.SelectSingleNode("TYPE") == null ? string.Empty : oParent.SelectSingleNode("TYPE").InnerText;   // -- Define ValueName to lookup in XML
                    string sDesc = oParent.SelectSingleNode("DESC") == null ? string.Empty : oParent.SelectSingleNode("DESC").InnerText;   // -- Define ValueName to lookup in XML

                    // Label entries are display-only and are left out of both lists.
                    if (sType.ToLower() == "label")
                        continue;

                    sIDs += ";" + sName;
                    sDescs += ";(" + sName + ") " + sDesc;
                }
            }

            /// <summary>
            /// Saves a section's columns from oDyn with SectionID as key. SectionHeight is
            /// normalised to the current culture's decimal separator and rounded to 4 decimals,
            /// like field geometry. Setting IsMainDataSource to true first clears the flag on every
            /// section of the report, so after the update at most one section carries it.
            /// </summary>
            public static bool gbSaveSectionDetailValues(Sys.Data.ClientInfo oClientInfo, int lReportID, int lSectionID, DynamicObject oDyn)
            {
                if (gbEditable(oClientInfo, lReportID) == false)
                    return false;

                string sUpdateExpression = string.Empty;

                QueryParams oParams = new QueryParams();
                oParams.AddParam("SectionID", lSectionID);

                Recordset rsSection = Data.DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", 
                                            "tdSmartReportSections",
                                            "SectionID=@SectionID",
                                             oParams, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (rsSection == null || rsSection.EOF)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln der zu ändernden Sektion."));
                    return false;
                }


                foreach (DynamicObjectProperty oProp in oDyn)
                {
                    switch (oProp.sName)
                    {
                        case "SectionHeight":
                            // '12.5' becomes '12,5' under a culture that uses a comma, and gcRound
                            // then keeps four decimals.
                            oDyn.set_Prop(oProp.sName, oDyn.get_sProp(oProp.sName, "").Replace(".", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator));
                            oDyn.set_Prop(oProp.sName, DataTypeFunctions.gcRound(oDyn[oProp.sName, 0], 4));
                            break;

                        // The reset also hits the section being saved; the update below then
                        // writes the new true value for it. If that update fails, no section of
                        // the report keeps the flag.
                        case "IsMainDataSource":
                            {
                                // -- Unset other Sections:
                                if (oDyn.get_bProp(oProp.sName, false))
                                    Data.DataMethods2.glDBUpdate(oClientInfo, "tdSmartReportSections", "IsMainDataSource=0", "ReportID=" + lReportID.ToString());
                                break;
                            }
                    }

                }

                DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oDyn, rsSection, "SectionID", ref sUpdateExpression);
                if (string.IsNullOrEmpty(sUpdateExpression) == false)
                {
                    // Exactly one updated section row counts as success.
                    if (Data.DataMethods2.glDBUpdatePQ(oClientInfo, "tdSmartReportSections",
                            sUpdateExpression, "SectionID=@SectionID", oParams) != 1)
                    {
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern von Sektionseigenschaften."));
                        return false;
                    }
                }

                return true;
            }

            /// <summary>
            /// Resets the Position Index in DB for a given report
            /// </summary>
            private static bool mbResetSectionPosIndex(Sys.Data.ClientInfo oClientInfo, int lReportID)
            {
                // Renumbers PosIndex to 1, 2, 3 ... within each combination of section type and
                // parent, keeping the existing order. For each type in tdSmartReportSectionTypes
                // it walks the report's sections sorted by ParentSectionID, then PosIndex, and
                // restarts the counter whenever the parent changes. Example: sections of one type
                // under parent 0 at positions 1, 3 and 4 become 1, 2 and 3, closing the gap a
                // deletion left.
                FastRecordset frSections = DataMethods.gfrsGetFastRecordset(oClientInfo, "TypeID", "tdSmartReportSectionTypes", 
                                                                        "", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                int lParentNr = 0;
                while(!frSections.EOF)
                {
                    // The counter restarts for each section type as well as for each new parent.
                    int lPos = 1;
                    FastRecordset frObjects = DataMethods.gfrsGetFastRecordset(oClientInfo, "SectionID, ParentSectionID", "tdSmartReportSections",
                                                                            "ReportID=" + lReportID.ToString() + " AND SectionType=" + frSections[0].lValue.ToString(),
                                                                            "", "ParentSectionID, PosIndex", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    while (!frObjects.EOF)
                    {
                        if (lParentNr != frObjects[1].lValue)
                        {
                            lPos = 1;
                            lParentNr = frObjects[1].lValue;
                        }

                        // Each section is updated individually by its SectionID.
                        DataMethods2.glDBUpdate(oClientInfo, "tdSmartReportSections", "PosIndex=" + lPos.ToString(), "SectionID=" + frObjects[0].lValue.ToString());

                        lPos += 1;
                        frObjects.MoveNext();
                    }

                    frSections.MoveNext();
                }

                return true;
            }
            /// <summary>
            /// Verschiebt die Sektion in dem angegebenen Report um eine Position nach oben bzw. unten.
            /// </summary>
            public static bool gbMoveSection(Sys.Data.ClientInfo oClientInfo, int lReportID, int lSectionID, bool bUp)
            {
                // Swaps the section's PosIndex with that of the section of the same type in the
                // same report at the adjacent position: one lower for up, one higher for down.
                // Example: moving up from position 3 gives this section 2, and the one previously
                // at 2 gets 3. Both updates run unconditionally with the values computed here.
                if (gbEditable(oClientInfo, lReportID) == false)
                    return false;

                QueryParams oParams = new QueryParams();
                oParams.AddParam("SectionID1", lSectionID);
                oParams.AddParam("ReportID", lReportID);

                int lSectionType = DataMethods.glGetDBValuePQ(oClientInfo, "SectionType", "tdSmartReportSections",
                    "SectionID=@SectionID1 AND ReportID=@ReportID", oParams, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                oParams.AddParam("SectionType", lSectionType);

                int lCurPos = DataMethods.glGetDBValuePQ(oClientInfo, "PosIndex", "tdSmartReportSections",
                    "ReportID=@ReportID AND SectionID=@SectionID1", oParams, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                int lOldPos = lCurPos;

                if (bUp)
                    lCurPos -= 1;
                else
                    lCurPos += 1;

                // The neighbour is found by report, section type and target PosIndex; a missing
                // neighbour yields the default 0, which matches no row in the second update.
                int lNewSectionID = DataMethods.glGetDBValuePQ(oClientInfo, "SectionID", "tdSmartReportSections",
                    "ReportID=@ReportID AND SectionType=@SectionType AND PosIndex=" + lCurPos.ToString(), oParams, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                oParams.AddParam("SectionID2", lNewSectionID);


                string sUpdateValue = "PosIndex=" + lCurPos.ToString();
                DataMethods2.glDBUpdatePQ(oClientInfo, "tdSmartReportSections",
                    sUpdateValue, "ReportID=@ReportID AND SectionID=@SectionID1", oParams);

                sUpdateValue = "PosIndex=" + lOldPos.ToString();
                DataMethods2.glDBUpdatePQ(oClientInfo, "tdSmartReportSections",
                    sUpdateValue, "ReportID=@ReportID AND SectionID=@SectionID2", oParams);

                return true;
            }

            /// <summary>
            /// Löscht eine Sektion im gegebenen Report
            /// </summary>
            public static bool gbDeleteSection(Sys.Data.ClientInfo oClientInfo, int lReportID, int lSectionID)
            {
                // Deletes a section together with its direct child sections, the rows whose
                // ParentSectionID is this section, and the fields and field properties of all of
                // them, then renumbers what remains. Children of those children are not part of
                // this query.
                if (gbEditable(oClientInfo, lReportID) == false)
                    return false;

                QueryParams oParams = new QueryParams();
                oParams.AddParam("SectionID", lSectionID);
                oParams.AddParam("ReportID", lReportID);

                FastRecordset frDependents = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo,
                                    "SectionID", "tdSmartReportSections", "ReportID=@ReportID AND (SectionID=@SectionID OR ParentSectionID=@SectionID)", oParams,
                                    "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);


                // No rows means the section itself is gone, so nothing is deleted.
                if (frDependents.EOF)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln der zu löschenden Sektion. Die Sektion ist nicht mehr vorhanden."));
                    return false;
                }

                while (!frDependents.EOF)
                {
                    // -- Remove Fields in Section:
                    if (Data.DataMethods.gbDBExists(oClientInfo, "*", "tdSmartReportSections", "ReportID=" + lReportID.ToString() +
                                                     " AND SectionID=" + frDependents[0].lValue.ToString() , PublicEnums.wfEnumDataSources.wfDataSourceData))
                    {
                        // Field properties go first because they are found through the FieldIDs of
                        // the field rows deleted next.
                        DataMethods2.glDBDelete(oClientInfo, "tdSmartReportFieldProperties",
                         "FieldID IN (SELECT FieldID FROM tdSmartReportFields WHERE " + 
                         " ReportID=" + lReportID.ToString() + " AND SectionID=" + frDependents[0].lValue.ToString() + ")");

                        DataMethods2.glDBDelete(oClientInfo, "tdSmartReportFields", "ReportID=" + lReportID.ToString() +
                                                 " AND SectionID=" + frDependents[0].lValue.ToString());
                    }

                    frDependents.MoveNext();
                }

                // Renumbering runs only when section rows were actually deleted; a failed delete
                // adds an error, yet the method still returns true.
                if (DataMethods2.glDBDeletePQ(oClientInfo, "tdSmartReportSections",
                    "ReportID=@ReportID AND (SectionID=@SectionID OR ParentSectionID=@SectionID)", oParams) == 0)
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Beim Löschen der Sektion ist ein Fehler aufgetreten."));
                else
                    mbResetSectionPosIndex(oClientInfo, lReportID);

                return true;
            }

            /// <summary>
            /// Fügt dem Report eine neue Sektion hinzu, die auf die übergebene Sektion verweist
            /// </summary>
            /// <param name="lRefSectionID">ID der Sektion, auf die verwiesen wird</param>
            /// <param name="lParentSectionID">ID der Elternsektion, standardmäßig 0, Ausnahme: Sektion ist Feldgruppe dann muss ID eingetragen werden </param>
            public static int glAddReferenceSection(Sys.Data.ClientInfo oClientInfo, int lReportID, int lRefSectionID, int lParentSectionID = 0)
            {
                // Adds a section that shows another section by reference and returns its ID, or 0.
                // The new section takes the referenced section's type, height and description, and
                // stores that section's GUID in ReferenceGUID;
                // DataTools.gbGetSectionDataSourceFields follows this link to read the data source
                // of the referenced section.
                if (gbEditable(oClientInfo, lReportID) == false || lRefSectionID == 0)
                    return 0;

                var oRsRefSection = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSmartReportSections", "SectionID=" + lRefSectionID.ToString(), "", "",
                    PublicEnums.wfEnumDataSources.wfDataSourceData);

                // The referenced section may belong to another report, so read permission is
                // checked on the report that owns it.
                if (SmartReportTools.Permissions.gbCheckPermission(oClientInfo, oRsRefSection.get_Item("ReportID").lValue, Permissions.SmartReportPermissions.ReadPermission) == false)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Refernzieren nicht möglich. Sie haben für den Quellbericht keine Leseberechtigung."));
                    return 0;
                }

                int lSectionID = glAddSection(oClientInfo, lReportID, oRsRefSection.get_Item("SectionType").lValue, lParentSectionID);
                if (lSectionID == 0)
                    return 0;

                // gsGetSectionGUID assigns a GUID to the referenced section on first use, so
                // sections stored without one can still be referenced.
                string sGUID = SectionTools.gsGetSectionGUID(oClientInfo, lRefSectionID);

                Data.DataMethods2.glDBUpdate(oClientInfo, "tdSmartReportSections",
                                            "SectionHeight=" + oRsRefSection.get_Item("SectionHeight").cValue.gs2Sql() +
                                            ", ReferenceGUID = " + sGUID.gs2Sql() +
                                            ", SectionDesc=" + oRsRefSection.get_Item("SectionDesc").sValue.gs2Sql(),
                   "SectionID=" + lSectionID.ToString());

                return lSectionID;
            }

            /// <summary>
            /// Fügt dem Report eine neue Sektion der gewünschten SectionTypeID hinzu
            /// </summary>
            /// <param name="lSectionTypeID">ID der hinzuzufügenden Sektion</param>
            /// <param name="lParentSectionID">ID der Elternsektion, standardmäßig 0, Ausnahme: Sektion ist Feldgruppe dann muss ID eingetragen werden </param>
            public static int glAddSection(Sys.Data.ClientInfo oClientInfo, int lReportID, int lSectionTypeID, int lParentSectionID = 0)
            {
                
                // Inserts a new section of a type after its siblings and returns its ID, or 0. The
                // parent is kept only for types 6, 7 and 8; every other type is stored with parent
                // 0. Type 7 may appear only once below a given parent. The description is the
                // type's TypeDesc, and the height starts at 15.
                if (gbEditable(oClientInfo, lReportID) == false)
                    return 0;

                if (lSectionTypeID == 0)
                    return 0;
                int lLocalParentSectionID = lParentSectionID;
                
                // Type 7 with a parent is refused when that parent already has a section of this
                // type; type 7 without a parent falls through to the last branch and gets parent 0
                // anyway.
                if ( (lSectionTypeID == 7) && (lParentSectionID > 0))
                {
                    if (Data.DataMethods.gbDBExists(oClientInfo, "*", "tdSmartReportSections",
                        "ParentSectionID=" + lParentSectionID.ToString() + " AND SectionType=" + lSectionTypeID.ToString(), PublicEnums.wfEnumDataSources.wfDataSourceData))
                    {
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Diese Sektion kann nur einmal in einem Positionsblock vorhanden sein."));
                        return 0;
                    }
                }
                else if (((lSectionTypeID == 8) || (lSectionTypeID == 6)))
                {
                    // Fieldgroups und Row kann eine ParentSection sein
                }
                else
                {
                    //Nur bei Fieldgroups und Row können andere Sections von anderen Abhängen, deshalb Parent immer auf 0
                    lLocalParentSectionID = 0;
                }

                int lSectionID = RecordID.glGetNextRecordID(oClientInfo, "tdSmartReportSections");

                
                QueryParams oParams = new QueryParams();

                oParams.AddParam("SectionTypeID", lSectionTypeID);
                oParams.AddParam("ParentID", lLocalParentSectionID);
                oParams.AddParam("ReportID", lReportID);
                FastRecordset frSectTypeDesc = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "TypeDesc",
                                                                                    "tdSmartReportSectionTypes",
                                                                                    "TypeID=@SectionTypeID",
                                                                                    oParams, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                int lPosIndex;

                // The new position is one past the highest PosIndex among sections of the same
                // report, type and parent; when the lookup returns the default 0, the section gets
                // position 1. Example: siblings at 1 and 2 give 3.
                lPosIndex = DataMethods.glGetDBValuePQ(oClientInfo, "MAX(PosIndex)", "tdSmartReportSections",
                    "ReportID=@ReportID AND SectionType=@SectionTypeID AND ParentSectionID=@ParentID", oParams, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                lPosIndex++;


                decimal cHeight = 15;


                string sInsertString = "INSERT INTO tdSmartReportSections (SectionID, ReportID, SectionType, SectionDesc, " +
                    "PosIndex, SectionHeight, ParentSectionID) VALUES ( "
                    + lSectionID.ToString() +
                    "," + lReportID.ToString() + "," + lSectionTypeID.ToString() + "," + frSectTypeDesc[0].sValue.gs2Sql() +
                    "," + lPosIndex.ToString() +
                    "," + cHeight.gs2Sql() + "," + lLocalParentSectionID.ToString() + ")";

                // Exactly one inserted row counts as success.
                if (DataMethods2.glDBExecutePQ(oClientInfo, sInsertString, oParams) != 1)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Dem Bericht konnte keine neue Sektion hinzugefügt werden."));
                    return 0;
                }

                return lSectionID;
            }
            /// <summary>
            /// Copy a given Section by ID  to a given report.
            /// - Sections contained by the source section will also be copied (including their possible subordinate sections)
            /// - If parameter bCopyFields = true, the fields of all sections will also be copied. With Optional Parameter can be decided if FormatsShould be tried to copy as well
            /// </summary>
            public static int glCopySection(ClientInfo oClientInfo, int lTargetReportID, int lTargetParentSectionID, int lSourceSectionID, bool bCopyFields = false, bool bTryCopyFieldFormats = false)
            {
                // Copies a section into a target report below lTargetParentSectionID and returns
                // the new ID, or 0. It needs write permission on the target and read permission on
                // the source report. It creates the section with glAddSection, transfers the
                // stored columns, remaps condition IDs and optionally copies fields. It then calls
                // itself for every child of the source section, with the new section as parent, so
                // the whole subtree is copied.
                if (gbEditable(oClientInfo, lTargetReportID) == false)
                    return 0;

                // An unknown source section yields report 0, which skips the permission check; the
                // empty recordset below then catches it.
                int lSourceReportID = DataMethods.glGetDBValue(oClientInfo, "ReportID", "tdSmartReportSections", "SectionID=" + lSourceSectionID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (lSourceReportID > 0 && SmartReportTools.Permissions.gbCheckPermission(oClientInfo, lSourceReportID, Permissions.SmartReportPermissions.ReadPermission) == false)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Kopieren nicht möglich. Sie haben für den Quellbericht keine Leseberechtigung."));
                    return 0;
                }

                QueryParams oParams = new QueryParams("SectionID", lSourceSectionID);

                // This list decides which section columns travel with the copy. ReferenceGUID is
                // included, so a copied reference section points to the same referenced section.
                // The section's own GUID is not, so the copy gets a fresh one when
                // gsGetSectionGUID is first asked.
                Recordset rsSource = Data.DataMethods.grsGetDBRecordsetPQ(oClientInfo, "SectionType,SectionHeight,SectionDesc,DataSource,DataSourceParams,GroupColumn,GroupColumnDesc,ColumnCount,ColorRotation,PageBreak,PageBreakCondition,PageBreakConditionInvert,ShowConditionID,Invert,IsMainDataSource,FixSortColumn,FixSortDirection,ReferenceGUID", 
                                                "tdSmartReportSections", "SectionID=@SectionID", oParams, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (rsSource.EOF)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln der zu kopierenden Sektion"));
                    return 0;
                }

                // glAddSection applies its parent rules, so the target parent is kept only for the
                // section types that allow one.
                int lNewSectionID = SectionTools.glAddSection(oClientInfo, lTargetReportID ,
                     rsSource.get_Item("SectionType").lValue, lTargetParentSectionID);

                if (lNewSectionID == 0)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Kopieren einer Sektion"));
                    return 0;
                }

                DynamicObject oValuesObject = new DynamicObject();
                DynamicObjectTools.gbInit(oValuesObject, rsSource);


                // Both condition columns hold show-condition IDs. glCopyShowCondition returns an
                // ID valid in the target report: the unchanged ID when it already belongs there or
                // is dynamic, and 0 when copying fails. The detail save that follows is not
                // checked for success.
                if (oValuesObject.get_lProp("PageBreakCondition", 0) > 0) 
                    oValuesObject.set_Prop("PageBreakCondition", ShowConditions.glCopyShowCondition(oClientInfo, oValuesObject.get_lProp("PageBreakCondition", 0), lTargetReportID));
                if (oValuesObject.get_lProp("ShowConditionID", 0) > 0)
                    oValuesObject.set_Prop("ShowConditionID", ShowConditions.glCopyShowCondition(oClientInfo, oValuesObject.get_lProp("ShowConditionID", 0), lTargetReportID));

                // -- Attach Source Information to obtain same values
                gbSaveSectionDetailValues(oClientInfo, lTargetReportID, lNewSectionID, oValuesObject);

                if (bCopyFields)
                {
                    // oParams holds the source SectionID, so this lists the source section's
                    // fields, each copied into the new section with glCopyField.
                    FastRecordset oFRs = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "FieldID", "tdSmartReportFields", "SectionID=@SectionID", oParams, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    while (!oFRs.EOF)
                    {
                        SmartReportTools.FieldTools.glCopyField(oClientInfo, lTargetReportID, lNewSectionID, oFRs[0].lValue, bTryCopyFieldFormats);
                        oFRs.MoveNext();
                    }
                }
                // Child sections are found by ParentSectionID of the source and copied recursively
                // beneath the new section.
                FastRecordset oFRsChildSections = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "SectionID", "tdSmartReportSections", "ParentSectionID=@ParentSectionID", new QueryParams("ParentSectionID", lSourceSectionID), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                while (!oFRsChildSections.EOF)
                {
                    glCopySection(oClientInfo, lTargetReportID, lNewSectionID, oFRsChildSections[0].lValue, bCopyFields, bTryCopyFieldFormats);
                    oFRsChildSections.MoveNext();
                }

                return lNewSectionID;
            }

            public static string gsGetSectionGUID(Sys.Data.ClientInfo oClientInfo, int lSectionID)
            {
                // Returns the section's GUID, creating and storing a new one when the column is
                // empty, so later calls get the same value.
                QueryParams oParams = new QueryParams("SectionID", lSectionID);

                String sGUID = DataMethods.gsGetDBValuePQ(oClientInfo, "GUID", "tdSmartReportSections", "SectionID=@SectionID", oParams, "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (string.IsNullOrEmpty(sGUID))
                {
                    sGUID = System.Guid.NewGuid().ToString();
                    DataMethods2.glDBUpdatePQ(oClientInfo, "tdSmartReportSections", "GUID=" + sGUID.gs2Sql(), "SectionID=@SectionID", oParams);
                }

                return sGUID;
            }
        }
        #endregion
        #region ShowConditions
        /// <summary>
        /// Show conditions are referenced by fields and sections through ShowConditionID and
        /// PageBreakCondition. A condition row may carry combinations in
        /// tdSmartReportShowConditionCombinations that point to further conditions through
        /// CombinationConditionID, which is why copying recurses.
        /// </summary>
        public class ShowConditions
        {
            /// <summary>
            /// True when the condition ID already belongs to the target report.
            /// </summary>
            public static bool gbShowConditionExists(Sys.Data.ClientInfo oClientInfo, int lConditionID, int lTargetReportID)
            {
                QueryParams oParams = new QueryParams("ReportID", lTargetReportID);
                oParams.AddParam("ConditionID", lConditionID);

                return DataMethods.gbDBExistsPQ(oClientInfo, "*", "tdSmartReportShowConditions", "ConditionID=@ConditionID AND ReportID=@ReportID"
                    , oParams, PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
            /// <summary>
            /// Makes a show condition available in a target report and returns the ID to use there,
            /// or 0 on failure. A condition that already exists in the target, or has ConditionType
            /// 0, returns the source ID unchanged. A condition owned by a report requires read
            /// permission on that report. Otherwise the row is copied with a new ID and the target
            /// ReportID, and its combinations are copied, with the conditions they reference copied
            /// in turn.
            /// </summary>
            public static int glCopyShowCondition(Sys.Data.ClientInfo oClientInfo, 
                                                    int lSourceConditionID, int lTargetReportID)
            {
                if (gbShowConditionExists(oClientInfo, lSourceConditionID, lTargetReportID))
                    return lSourceConditionID;

                    // -- Prüfe zunächst ob Anzeigebedingung bereits angelegt worden ist, um doppeltes Kopieren bei Verweisen sicher ausszuschließen:
                int lSourceConditionInTargetID = ClientValues.glGetClientValue(oClientInfo, 
                    "SR_ShowCondition_Transfere_" + lTargetReportID.ToString() + "_" + lSourceConditionID.ToString(), 0);

                // The client value SR_ShowCondition_Transfere_<TargetReportID>_<SourceConditionID>
                // remembers an earlier copy in this session; it is used only if that copy still
                // exists in the target, so a stale entry leads to a fresh copy.
                if ((lSourceConditionInTargetID > 0) && gbShowConditionExists(oClientInfo, lSourceConditionInTargetID, lTargetReportID))
                    return lSourceConditionInTargetID;


                // These parameters carry the source ConditionID and are used later to read the
                // source combinations.
                QueryParams oParams = new QueryParams("TargetReportID", lTargetReportID);
                oParams.AddParam("ConditionID", lSourceConditionID);


                Recordset oRsMainCondition = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", "tdSmartReportShowConditions",
                    "ConditionID=@ConditionID", new QueryParams("ConditionID", lSourceConditionID), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (oRsMainCondition.EOF)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Kopieren einer Anzeigebedingung"));
                    return 0;
                }

                // -- Dynamische Bedingung, muss nicht kopiert werden:
                if (oRsMainCondition.get_Item("ConditionType").lValue == 0)
                    return lSourceConditionID;

                // -- By Reference Copy's will not be copied!!! :
                if (oRsMainCondition.get_Item("ReportID").lValue > 0
                    && SmartReportTools.Permissions.gbCheckPermission(oClientInfo, oRsMainCondition.get_Item("ReportID").lValue, Permissions.SmartReportPermissions.ReadPermission) == false)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Eine Anzeigebedingung kann nicht kopiert werden, da Sie für den Quellbericht keine Leseberechtigungen besitzen."));
                    return 0;
                }

                DynamicObject oDynValues = new DynamicObject();
                DynamicObjectTools.gbInit(oDynValues, oRsMainCondition);

                // New IDs come from glGetNextShowConditionID, which keeps them at or above 1000.
                int lNewConditionID = glGetNextShowConditionID(oClientInfo);
                oDynValues.set_Prop("ConditionID", lNewConditionID);
                oDynValues.set_Prop("ReportID", lTargetReportID);

                string sFields = string.Empty;
                string sValues = string.Empty;
                // The one-row query on the table is passed so the builder knows the table's
                // columns; the values come from oDynValues with the new ConditionID and target
                // ReportID.
                if (DynamicObjectTools.gbBuildInsertExpression(oClientInfo, oDynValues, DataMethods.grsGetDBRecordset(oClientInfo, "Top 1 *", "tdSmartReportShowConditions", "", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData),
                                            string.Empty, ref sFields, ref sValues) == false)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Kopieren einer Anzeigebedingung"));
                    return 0;
                }

                if (DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSmartReportShowConditions (" + sFields + ") VALUES (" + sValues + ")") != 1)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Kopieren. Eine Anzeigebedingungen konnten nicht kopiert werden."));
                    return 0;
                }
                // The mapping is stored before the combinations are copied. If a combination
                // refers back to this condition, the recursive call finds the mapping and the
                // already inserted row and reuses the new ID instead of copying again.
                ClientValues.gbSetClientValue(oClientInfo, "SR_ShowCondition_Transfere_" + lTargetReportID.ToString() + "_" + lSourceConditionID.ToString(), lNewConditionID);

                Recordset oRsCombinations = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "C.*,S.ConditionType", "tdSmartReportShowConditionCombinations C INNER JOIN tdSmartreportShowConditions S ON C.ConditionID = S.ConditionID",
                           "C.ConditionID=@ConditionID", oParams, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (oRsCombinations.EOF)
                    return lNewConditionID;

                // -- Iterate Combinations
                while (!oRsCombinations.EOF)
                {
                    sFields = string.Empty;
                    sValues = string.Empty;

                    oDynValues = new DynamicObject();
                    // Each combination row is copied with its ConditionID pointing to the new
                    // condition.
                    DynamicObjectTools.gbInit(oDynValues, oRsCombinations);
                    oDynValues.set_Prop("ConditionID", lNewConditionID);

                    // -- If the combined Condition is MainCondition, copy it also
                    if (oRsCombinations.get_Item("ConditionType").lValue != 0)
                        oDynValues.set_Prop("CombinationConditionID", glCopyShowCondition(oClientInfo, oDynValues.get_lProp("CombinationConditionID", 0), lTargetReportID));

                    if (DynamicObjectTools.gbBuildInsertExpression(oClientInfo, oDynValues, DataMethods.grsGetDBRecordset(oClientInfo, "TOP 1 *", "tdSmartReportShowConditionCombinations", "", "", "",
                        PublicEnums.wfEnumDataSources.wfDataSourceData), ("ConditionType"), ref sFields, ref sValues) == false)
                    {
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Kopieren einer Kombinations-Bedingung"));
                        return 0;
                    }

                    // Exactly one inserted row per combination counts as success; the first
                    // failure stops the copy and returns 0.
                    if (DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSmartReportShowConditionCombinations (" + sFields + ") VALUES (" + sValues + ")") != 1)
                    {
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Kopieren. Eine Kombinations-Anzeigebedingungen konnten nicht erzeugt werden."));
                        return 0;
                    }
                    oRsCombinations.MoveNext();
                }

                return lNewConditionID;
            }
            /// <summary>
            /// Draws the next show-condition ID and keeps IDs at or above 1000. If the counter
            /// returns a smaller value, the counter row in tsRecordIDs is raised to 1000 and a
            /// second ID is drawn, and the smaller ID is discarded. Example: a draw of 42 raises
            /// the counter to 1000, and the second draw is returned.
            /// </summary>
            public static int glGetNextShowConditionID(Sys.Data.ClientInfo oClientInfo)
            {
                int lRC = RecordID.glGetNextRecordID(oClientInfo, "tdSmartReportShowConditions");
                if (lRC < 1000)
                {
                    DataMethods2.glDBUpdate(oClientInfo, "tsRecordIDs", "MaxRecordID=1000", "TableName = 'tdSmartReportShowConditions' AND MaxRecordID < 1000");
                    lRC = RecordID.glGetNextRecordID(oClientInfo, "tdSmartReportShowConditions");
                }

                return lRC;
            }
            
            public static bool gbSaveShowCondition(Sys.Data.ClientInfo oClientInfo, int lReportID, int lConditionID, DynamicObject oDynValues)
            {
                // Saves a show condition's columns from oDynValues, with ConditionID,
                // ConditionType and ReportID passed as key columns. The edit check runs on
                // lReportID, while the row is selected by ConditionID alone. An empty expression
                // counts as success.
                if (gbEditable(oClientInfo, lReportID) == false)
                    return false;
                
                Recordset oRsCondition = DataMethods.grsGetDBRecordset(oClientInfo, "*","tdSmartReportShowConditions", 
                    "ConditionID=" + lConditionID.ToString(),"", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                string sUpdateExpression = string.Empty;
                DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oDynValues, oRsCondition, "ConditionID, ConditionType, ReportID", ref sUpdateExpression);
                if (string.IsNullOrEmpty(sUpdateExpression))
                    return true;
                
                // Exactly one updated row counts as success.
                if (DataMethods2.glDBUpdate(oClientInfo, "tdSmartReportShowConditions", sUpdateExpression, 
                    "ConditionID=" + lConditionID.ToString()) != 1)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Beim Speichern der Anzeigebedingung ist ein Fehler aufgetreten."));
                    return false;
                }

                return true;
            }
            /// <summary>
            /// Appends six value placeholders and their German labels to the caller's two lists,
            /// each entry prefixed with ';'. The IDs include their '$' delimiters. Always returns
            /// true.
            /// </summary>
            public static bool getGetShowConditionsValuePlaceholderCbo(ref string sIDs, ref string sDescs)
            {
                sIDs += ";$PreviousRecordValue$";
                sDescs += ";" + "Vorheriger Datensatz Wert";

                sIDs += ";$NextRecordValue$";
                sDescs += ";" + "Nächster Datensatz Wert";

                sIDs += ";$CurrentUser$";
                sDescs += ";" + "Aktueller Benutzer";

                sIDs += ";$CurrentTime$";
                sDescs += ";" + "Aktuelle Uhrzeit";

                sIDs += ";$CurrentDate$";
                sDescs += ";" + "Aktuelles Datum";

                sIDs += ";$CurrentDateTime$";
                sDescs += ";" + "Aktuelles Datum m. Uhrzeit";

                return true;

            }
            /// <summary>
            /// Appends seven system parameter names and their German labels to the caller's two
            /// lists, each prefixed with ';'; unlike the placeholder list these names carry no '$'.
            /// Always returns true.
            /// </summary>
            public static bool gsGetShowConditionSysParams(ref string sIDs, ref string sDescs)
            {
                sIDs += ";CurrentUser";
                sDescs += ";" + "Aktueller Benutzer";

                sIDs += ";DevisionNumber";
                sDescs += ";" + "Betriebsstätte";

                sIDs += ";Language";
                sDescs += ";" + "Sprache";

                sIDs += ";CurrentPageNumber";
                sDescs += ";" + "Aktuelle Seitennummer";

                sIDs += ";CurrentRecordNumber";
                sDescs += ";" + "Aktueller Datensatznummer";

                sIDs += ";CurrentDate";
                sDescs += ";" + "Aktuelles Datum (ohne Uhrzeit)";

                sIDs += ";AvailableHeight";
                sDescs += ";" + "Verfügbare Höhe (in MM)";

                return true;

            }

            #region SectionDataSources
            /// <summary>
            /// Turns a data-source string '&lt;type&gt;;&lt;name&gt;' into '&lt;type label&gt;:
            /// &lt;description&gt;'. Types 1 to 4 look up the data view, reporting page, SQL data
            /// source or business object, and a missing row shows 'ERROR! NOT FOUND'. Example:
            /// '3;Invoices' gives 'SQL: ' followed by that source's SourceDesc. A string without
            /// ';' throws at the Split index, and a type outside 1 to 4 throws at the final
            /// dictionary lookup.
            /// </summary>
            public static string gsGetDataSourceDesc(ClientInfo oClientInfo, string sDataSourceString)
            {
                string sResult = string.Empty;

                int lType = DataTypeFunctions.glCInt(sDataSourceString.Split(';')[0]);
                string sName = sDataSourceString.Split(';')[1];
                // The labels for types 2 and 4 are translated; the data-view and SQL labels are
                // fixed.
                Dictionary<int, string> oDataSourceTypes = new Dictionary<int, string>();
                oDataSourceTypes.Add(1, "DataView");
                oDataSourceTypes.Add(2, Dictionary.gsTranslate(oClientInfo, "Bericht"));
                oDataSourceTypes.Add(3, "SQL");
                oDataSourceTypes.Add(4, Dictionary.gsTranslate(oClientInfo, "Objekt"));


                switch (lType)
                {
                    case 1:
                        sResult = Data.DataMethods.gsGetDBValue(oClientInfo, "UserDataviewDesc", "tsUserDataViews", "UserDataViewID=" +
                            DataTypeFunctions.glCInt(sName).ToString(), "ERROR! NOT FOUND", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        break;

                    case 2:
                        sResult = Data.DataMethods.gsGetDBValue(oClientInfo, "ReportingDesc", "tsReportingPage", "ReportingName=" + sName.gs2Sql(),
                            "ERROR! NOT FOUND", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        break;

                    case 3:
                        sResult = Data.DataMethods.gsGetDBValue(oClientInfo, "SourceDesc", "tdSmartReportSQLDataSource", "SourceName=" + sName.gs2Sql(),
                            "ERROR! NOT FOUND", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        break;
                    case 4:
                        sResult = Data.DataMethods.gsGetDBValue(oClientInfo, "ObjectDesc", "tdSmartReportBusinessObjects", "ObjectName=" + sName.gs2Sql(),
                            "ERROR! NOT FOUND", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        break;

                    default: break;
                }

                return oDataSourceTypes[lType] + ": " + sResult;
            } 

            /// <summary>
            /// Holt alle Datenquellen zurück die in Sektionen bisher definiert worden sind
            /// </summary>
            /// <param name="lReportID">ID des Reports </param>
            public static bool gbGetReportDataSources(Sys.Data.ClientInfo oClientInfo, int lReportID, ref string sIds, ref string sDescs)
            {
                // Same as the full overload, without the main-data-source entry.
                return gbGetReportDataSources(oClientInfo, lReportID, false, ref sIds, ref sDescs);
            }

            /// <summary>
            /// Holt alle Datenquellen zurück die bisher in Sektionen definiert worden sind
            /// </summary>
            /// <param name="lReportID">ID des Reports </param>
            /// <param name="bAppendMainDataSource">Angabe ob auch die Hauptdatenquelle als Dropdown eingesetzt werden soll</param>
            public static bool gbGetReportDataSources(Sys.Data.ClientInfo oClientInfo, int lReportID, bool bAppendMainDataSource, ref string sIds, ref string sDescs)
            {
                // Lists the data sources of the report's sections in PosIndex order. Each ID is
                // '<type>|<name>', using a pipe because ';' separates entries, and each
                // description is '[<section description>] <type label>: <source description>'. The
                // lists are appended to; a report without any source instead overwrites them with
                // ID '0' and a message, and still returns true. Example: section 'Positions' with
                // '3;Invoices' adds ';3|Invoices'.
                FastRecordset oFRs = DataMethods.gfrsGetFastRecordset(oClientInfo, "SectionID, SectionDesc, DataSource", "tdSmartReportSections",
                    "DataSource IS NOT NULL AND ReportID=" + lReportID.ToString(), "", "PosIndex", PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (oFRs.EOF)
                {
                    sIds = "0";
                    sDescs = Dictionary.gsTranslate(oClientInfo, "Der Bericht verfügt über keine Positionsblöcke mit zugewiesenen Datenquellen.");
                    return true;
                }

                int lType;
                string sName;
                string sBO = string.Empty;
                // -- Get DataSourceParams:
                while (!oFRs.EOF)
                {
                    lType = DataTypeFunctions.glCInt(oFRs[2].sValue.Split(';')[0]);
                    sName = oFRs[2].sValue.Split(';')[1];

                    sBO = gsGetDataSourceDesc(oClientInfo, oFRs[2].sValue);

                    sIds += ";" + lType.ToString() + "|" + sName;
                    sDescs += ";[" + oFRs[1].sValue + "] " + sBO;
                    oFRs.MoveNext();
                }

                // The fixed ID SmartReportMainDataSource is appended after all section entries.
                if (bAppendMainDataSource)
                {
                    sIds += ";SmartReportMainDataSource";
                    sDescs += ";{ Hauptdatenquelle (erster Datensatz) }";
                }
                return true;
            }
            #endregion
        }
        #endregion
        #region DataTools
        /// <summary>
        /// Data-code and data-source machinery: resolving placeholders and formats in data codes,
        /// executing them, listing the fields of section data sources, and building the SQL of
        /// standard reports and SQL data sources with parameter, permission and attribute
        /// expansion.
        /// </summary>
        public class DataTools
        {

            #region Helper functions for Placeholder On-Replace


            public static string gsTRA_GUID = "251b8400-e19d-11d4-a716-487657440088";
            public static string gsTRE_GUID = "750a8400-e23b-14d4-a316-446695411001";
            
            /// <summary>
            /// Builds the number-format drop-down as two parallel lists, translated descriptions
            /// and IDs, each entry ending with ';'. The IDs correspond to cases in
            /// gsFormatPlaceholderValue; cases 6, 13 and 16 exist there but are not offered here.
            /// Both outputs are overwritten, and the description list is the first parameter.
            /// </summary>
            public static void gGetFormatNumberCombo(Sys.Data.ClientInfo oClientInfo, ref string sCboDescs, ref string sCboIDs)
            {
                FastString oDescsBuf = new FastString();
                FastString oIDsBuf = new FastString();

                oIDsBuf.bAppend("1;");
                oDescsBuf.bAppend("1) " + Dictionary.gsTranslate(oClientInfo, "0 wenn leer") + ";");
                oIDsBuf.bAppend("2;");
                oDescsBuf.bAppend("2) " + Dictionary.gsTranslate(oClientInfo, "0 oder Betrag mit 2 Nachkommastellen") + ";");
                oIDsBuf.bAppend("3;");
                oDescsBuf.bAppend("3) " + Dictionary.gsTranslate(oClientInfo, "Datum") + ";");
                oIDsBuf.bAppend("4;");
                oDescsBuf.bAppend("4) " + Dictionary.gsTranslate(oClientInfo, "leer oder Betrag mit 2 Nachkommastellen") + ";");
                oIDsBuf.bAppend("5;");
                oDescsBuf.bAppend("5) " + Dictionary.gsTranslate(oClientInfo, "leer oder Ganzzahl") + ";");
                oIDsBuf.bAppend("7;");
                oDescsBuf.bAppend("7) " + Dictionary.gsTranslate(oClientInfo, "nur Vorkommastellen") + ";");
                oIDsBuf.bAppend("8;");
                oDescsBuf.bAppend("8) " + Dictionary.gsTranslate(oClientInfo, "nur Nachkommastellen") + ";");
                oIDsBuf.bAppend("9;");
                oDescsBuf.bAppend("9) " + Dictionary.gsTranslate(oClientInfo, "ersetzt Komma durch Punkt") + ";");
                oIDsBuf.bAppend("10;");
                oDescsBuf.bAppend("10) " + Dictionary.gsTranslate(oClientInfo, "0 oder Betrag mit Tausenderzeichen") + ";");
                oIDsBuf.bAppend("11;");
                oDescsBuf.bAppend("11) " + Dictionary.gsTranslate(oClientInfo, "leer oder Betrag mit Tausenderzeichen") + ";");
                oIDsBuf.bAppend("12;");
                oDescsBuf.bAppend("12) " + Dictionary.gsTranslate(oClientInfo, "Übersetzung durch Korrespondenzwö.") + ";");
                oIDsBuf.bAppend("14;");
                oDescsBuf.bAppend("14) " + Dictionary.gsTranslate(oClientInfo, "0 oder Betrag ohne Formatierung") + ";");
                oIDsBuf.bAppend("15;");
                oDescsBuf.bAppend("15) " + Dictionary.gsTranslate(oClientInfo, "leer oder Betrag ohne Formatierung") + ";");
                oIDsBuf.bAppend("17;");
                oDescsBuf.bAppend("17) " + Dictionary.gsTranslate(oClientInfo, "ersetzt Zeilenumbrüche druch <br>") + ";");
                oIDsBuf.bAppend("18;");
                oDescsBuf.bAppend("18) " + Dictionary.gsTranslate(oClientInfo, "Datum als Kalenderwoche (KW/YYYY)") + ";");
                oIDsBuf.bAppend("19;");
                oDescsBuf.bAppend("19) " + Dictionary.gsTranslate(oClientInfo, "alles in Großbuchstaben") + ";");
                oIDsBuf.bAppend("20;");
                oDescsBuf.bAppend("20) " + Dictionary.gsTranslate(oClientInfo, "leer oder Datum") + ";");
                oIDsBuf.bAppend("21;");
                oDescsBuf.bAppend("21) " + Dictionary.gsTranslate(oClientInfo, "Datum als Kalenderwoche (KW/YY)") + ";");
                oIDsBuf.bAppend("22;");
                oDescsBuf.bAppend("22) " + Dictionary.gsTranslate(oClientInfo, "als SQL-Abfrage String") + ";");
                oIDsBuf.bAppend("23;");
                oDescsBuf.bAppend("23) " + Dictionary.gsTranslate(oClientInfo, "mit allen Leerzeichen") + ";");
                oIDsBuf.bAppend("24;");
                oDescsBuf.bAppend("24) " + Dictionary.gsTranslate(oClientInfo, "Sekunden als Zeitspanne") + ";");
                oIDsBuf.bAppend("25;");
                oDescsBuf.bAppend("25) " + Dictionary.gsTranslate(oClientInfo, "Sekunden als Zeitspanne (ohne Tage)") + ";");

                sCboIDs = oIDsBuf.sString;
                sCboDescs = oDescsBuf.sString;
            }
            /// <summary>
            /// Parst DataCode raus und ersetzt die Platzhalter
            /// </summary>
            /// <param name="sDataCode">DataCode </param>
            /// <param name="rsData">Optionaler RS</param>
            public static string gsGetDataCodeValue(ClientInfo oClientInfo, string sDataCode, ref bool bError, Recordset rsData = null)
            {
                // The overloads chain to the full version below; this one passes no data source
                // and no section.
                return gsGetDataCodeValue(oClientInfo, sDataCode, ref bError, string.Empty, rsData);
            }

            /// <summary>
            /// Parst DataCode raus und ersetzt die Platzhalter
            /// </summary>
            /// <param name="sDataCode">DataCode </param>
            /// <param name="sDataSource">Optional Datasource, Optional aus ersteller sicht.</param>
            /// <param name="rsData">Optionaler RS</param>
            public static string gsGetDataCodeValue(ClientInfo oClientInfo, string sDataCode, ref bool bError,
                                                    string sDataSource, Recordset rsData = null)
            {
                // Adds the data source, still without a section.
                return gsGetDataCodeValue(oClientInfo, sDataCode, ref bError, sDataSource, null, rsData);
            }

            /// <summary>
            /// Parst DataCode raus und ersetzt die Platzhalter
            /// </summary>
            /// <param name="sDataCode">DataCode </param>
            /// <param name="sDataSource">Optional Datasource, Optional aus ersteller sicht.</param>
            /// <param name="rsData">Optionaler RS</param>
            public static string gsGetDataCodeValue(ClientInfo oClientInfo, string sDataCode, ref bool bError,
                                              string sDataSource, ReportSection oSection, Recordset rsData = null)
            {
                // Adds the section and defaults the language to the current client language.
                return gsGetDataCodeValue(oClientInfo, sDataCode, ref bError, sDataSource, oSection, oClientInfo.oClientProperties.sCurrentLanguage, rsData);
            }
            /// <summary>
            /// Parst DataCode raus und ersetzt die Platzhalter
            /// </summary>
            /// <param name="sDataCode">DataCode </param>
            /// <param name="sDataSource">Optional Datasource, Optional aus ersteller sicht.</param>
            /// <param name="rsData">Optionaler RS</param>
            public static string gsGetDataCodeValue(ClientInfo oClientInfo, string sDataCode, ref bool bError,
                                              string sDataSource, ReportSection oSection, string sLanguage, Recordset rsData = null)
            {
                // Resolves a data code into its final value. Handlers of the
                // SmartReports/ResolveDataCode event run first and can return a value outright
                // (Resolved), return a value that only needs placeholder resolution
                // (ResolvedWithPlaceholders), or replace the code and continue
                // (ResolvedAndContinue). Otherwise placeholders are filled from rsData, the text
                // is executed, $TRA2$...$TRE2$ blocks are translated, and print-tool conditions
                // are applied. On failure bError is set and the return value is an error message.
                string sDataCodeInternal = sDataCode;
                string sResult = string.Empty;

                DynamicObject oDyn = new DynamicObject();
                oDyn.set_Prop("DataCode", sDataCodeInternal);
                oDyn.set_Prop("Recordset", rsData);
               
                // A data source '<type>;<name>' is passed to handlers as separate DataSourceType
                // and DataSource properties.
                if (!string.IsNullOrWhiteSpace(sDataSource) && sDataSource.Contains(";"))
                {
                    var asDataSource = sDataSource.Split(';');
                    oDyn.set_Prop("DataSourceType", asDataSource[0]);
                    oDyn.set_Prop("DataSource", asDataSource[1]);
                }

                SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SmartReports", "ResolveDataCode", string.Empty, oDyn);
                sResult = oDyn.get_sProp("Value", "");
                // bError is taken from the event even when nothing was resolved; a handler that
                // only sets Error makes the method stop after placeholder resolution and return
                // the resolved code without executing it.
                bError = oDyn.get_bProp("Error", false);

                if (oDyn.get_bProp("Resolved", false))
                {
                    return sResult;
                }
                else if (oDyn.get_bProp("ResolvedWithPlaceholders", false))
                {
                    return gsResolveDataCodePlaceholder(oClientInfo, sResult, ref bError,
                        sDataSource, oSection , sLanguage, rsData);
                }
                else if (oDyn.get_bProp("ResolvedAndContinue", false))
                {
                    sDataCodeInternal = sResult;
                }
                
                // -- Replace Placeholders mit Recordset values
                sDataCodeInternal = gsResolveDataCodePlaceholder(oClientInfo, sDataCodeInternal, ref bError, sDataSource, oSection, sLanguage, rsData);
                
                // After a placeholder error the returned text is the error message from
                // gsResolveDataCodePlaceholder.
                if (bError)
                    return sDataCodeInternal;

                // -- Resolve DataFunction $SQL$
                dynamic oDataFunction = BasicFunctions.CreateObject("dorrador.FrontendApp.Print", "dorrador.FrontendApp.Print.DataFunctions");
                // The data-function object is created by name and used through dynamic, so gbInit
                // and gsExecuteSQL are bound at run time; a failed init ends with a translated
                // error message.
                if (!oDataFunction.gbInit(oClientInfo, "SmartReports", 0))
                {
                    bError = true;
                    return Dictionary.gsTranslate(oClientInfo, "Fehler beim Auflösen eines DataCodes. Es konnte kein DataFunction-Objekt iniziert werden.");
                }
                try
                {
                    // -- Exceute Function                
                    sResult = oDataFunction.gsExecuteSQL(sDataCodeInternal);
                    // The data function reports errors through the client value
                    // SmartReoportDCError (spelled as here) rather than by throwing; the value is
                    // read and cleared so the next call starts clean, and its text is returned
                    // translated.
                    string sLastErrorInDataFunction = ClientValues.gsGetClientValue(oClientInfo, "SmartReoportDCError", "");
                    if (!string.IsNullOrEmpty(sLastErrorInDataFunction))
                    {
                        ClientValues.gbClearClientValue(oClientInfo, "SmartReoportDCError");
                        bError = true;
                        return Dictionary.gsTranslate(oClientInfo, sLastErrorInDataFunction);
                    }
                }
                catch (Exception ex)
                {
                    bError = true;
                    return Dictionary.gsTranslate(oClientInfo, "Fehler beim Ausführen des DataCodes") +": " + ex.Message;
                }

                // The loop below handles the translation markers that survived execution, one pair
                // per pass: the text between $TRA2$ and the next $TRE2$ is translated into
                // sLanguage with Dictionary.gsTranslateUserLanguage. Example: 'Total:
                // $TRA2$Summe$TRE2$' becomes 'Total: ' plus the translation of 'Summe'. If no end
                // marker follows, the start marker is already removed and the loop ends.
                int lStartIndex = 0;
                int lEndIndex = 0;

                // -- Reolve Translations for indices after execution:
                while (sResult.Contains("$TRA2$"))
                {
                    lEndIndex = 0;
                    lStartIndex = 0;
                    lStartIndex = sResult.IndexOf("$TRA2$", lStartIndex);
                    sResult = sResult.Remove(lStartIndex, "$TRA2$".Length);

                    lEndIndex = sResult.IndexOf("$TRE2$", lStartIndex);
                    // IndexOf returns -1 when no end marker follows, which is below the start
                    // index.
                    if (lEndIndex < lStartIndex)
                    {
                        break;
                    }

                    string sPlaceholder =  sResult.Substring(lStartIndex, lEndIndex - lStartIndex);

                    // -- Remove Placeholders
                    sResult = sResult.Remove(lStartIndex, (lEndIndex - lStartIndex) + "$TRE2$".Length);

                    // -- Insert Placeholders
                    sResult = sResult.Insert(lStartIndex, Dictionary.gsTranslateUserLanguage(oClientInfo, sPlaceholder, sLanguage) );
                }

                // The last step hands the text to the print tools' gsCheckConditions through
                // SmartReportFunctions.goCallPrintTools and returns the result as a string.
                sResult = (string)SmartReportFunctions.goCallPrintTools("gsCheckConditions", oClientInfo, sResult);

                return sResult;
            }


            /// <summary>
            /// Holt bei DataCodes die Platzhalter aus dem übergebene DataCode-String und ersetzt sie mit deren Klartext.
            /// Bsp: $CustomerName$ Produce $ProductPrice,2$ EUR ==> Fahrrad Produce 12.34 EUR
            /// </summary>
            public static string gsResolveDataCodePlaceholder(ClientInfo oClientInfo, string sDataCodeString, ref bool bError, Recordset rsData = null)
            {
                // Shortest overload: empty data source and no section.
                return gsResolveDataCodePlaceholder(oClientInfo, sDataCodeString, ref bError, string.Empty, rsData);
            }

            public static string gsResolveDataCodePlaceholder(ClientInfo oClientInfo, string sDataCodeString, ref bool bError,
                                                                   string sDataSource, Recordset rsData = null)
            {
                return gsResolveDataCodePlaceholder(oClientInfo, sDataCodeString, ref bError, string.Empty, null, rsData);
            }

            public static string gsResolveDataCodePlaceholder(ClientInfo oClientInfo, string sDataCodeString, ref bool bError,
                                                                   string sDataSource, ReportSection oSection, Recordset rsData = null)
            {
                return gsResolveDataCodePlaceholder(oClientInfo, sDataCodeString, ref bError, sDataCodeString, oSection, oClientInfo.oClientProperties.sCurrentLanguage ,rsData); 
            }


            public static string gsResolveDataCodePlaceholder(ClientInfo oClientInfo, string sDataCodeString, ref bool bError,
                                                                string sDataSource, ReportSection oSection, string sLanguage, Recordset rsData = null)
            {
                // Replaces $...$ placeholders with values from the current record of rsData and
                // returns the new text, or an error message with bError set. $CurrentRecordNumber$
                // is replaced first with the 1-based record position, or 0 without a recordset.
                // Plain column placeholders become SQL literals because the result is executed as
                // SQL later; formatted ones are inserted as formatted text.
                int lCurrentRecN = 0;
                if (rsData != null)
                    lCurrentRecN = rsData.AbsolutePosition + 1;

                sDataCodeString = sDataCodeString.Replace("$CurrentRecordNumber$", lCurrentRecN.ToString());

                // Without a recordset any remaining '$' is an error, including translation
                // markers.
                if (sDataCodeString.Contains("$") && rsData == null)
                {
                    bError = true;
                    return Dictionary.gsTranslate(oClientInfo, "Der DataCode enhält Platzhalter ($ ... $) welche nicht aufgelöst werden können, da keine Datenquelle vorhanden ist.");
                }

                int iStartIndex;
                int iEndIndex = -1;
                string sPlaceholder;
                string sReplacement = string.Empty;

                // Scanning pairs '$' characters from left to right: iEndIndex marks the end of the
                // previous placeholder, and the next one is searched after it. The loop ends when
                // no '$' is left after that point.
                while (sDataCodeString.Contains("$"))
                {
                    if (sDataCodeString.Length <= iEndIndex + 1)
                    {
                        break;
                    }
                    iStartIndex = sDataCodeString.IndexOf("$", iEndIndex + 1);
                    if (iStartIndex == -1)
                    {
                        break;
                    }
                    iEndIndex = sDataCodeString.IndexOf("$", iStartIndex + 1);
                    // An opening '$' without a partner is an error, e.g. 'Price 5$' finds the '$'
                    // at the end and no closing one.
                    if (iEndIndex <= iStartIndex)
                    {
                        bError = true;
                        return Dictionary.gsTranslate(oClientInfo, "Der DataCode enhält unvollständige Platzhalter (Start $-Zeichen aber kein End $-Zeichen).");
                    }

                    sPlaceholder = sDataCodeString.Substring(iStartIndex, iEndIndex - iStartIndex);
                    // The surrounding '$' are stripped. The markers TRA2, TRE2 and FF are then
                    // skipped and stay in the text; because they are themselves '$'-delimited,
                    // '$TRA2$Summe$TRE2$' is read as TRA2 and then TRE2, and 'Summe' is never
                    // treated as a column.
                    sPlaceholder = sPlaceholder.Replace("$", string.Empty);

                    // -- Verarbeite Übersetzungen erst später
                    if (sPlaceholder.ToUpper() == "TRA2" || sPlaceholder.ToUpper() == "TRE2" || sPlaceholder.ToUpper() == "FF")
                        continue;

                    // A suffix ',<number>' selects a format and is stripped to get the column
                    // name, e.g. 'Amount,2' reads column Amount with format 2, while 'Amount' has
                    // no format.
                    int lFormat = glGetDataCodePlacehodlerFormat(sPlaceholder);
                    string sColumn = (sPlaceholder);
                    if (lFormat > -1)
                        sColumn = sPlaceholder.Substring(0, sPlaceholder.LastIndexOf("," + lFormat.ToString()));

                    try
                    {
                        string sIntercepted = null;
                        // With a section, handlers of SmartReportField/GetDataValue get the first
                        // chance to supply the value for the column.
                        if (oSection != null)
                        {
                            // -- Intercept
                            DynamicObject oDynIntercept = new DynamicObject();
                            oDynIntercept.set_Prop("SmartReport", oSection.oReport);
                            oDynIntercept.set_Prop("Section", oSection);
                            oDynIntercept.set_Prop("DataSource", oSection.sDataSource);
                            oDynIntercept.set_Prop("DataSourceType", oSection.DatasourceType);
                            oDynIntercept.set_Prop("DataField", sColumn);
                            oDynIntercept.set_Prop("Recordset", rsData);
                            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SmartReportField", "GetDataValue", "", oDynIntercept);
                            sIntercepted = oDynIntercept.get_sProp("Value", "");

                            // Section-parameter placeholders read a parameter of another section
                            // instead of a column. Example: '$|SEC-DS-PARAM|12|DateFrom$' gives
                            // column '|SEC-DS-PARAM|12|DateFrom', which splits into an empty part,
                            // 'SEC-DS-PARAM', '12' and 'DateFrom', so parameter DateFrom of
                            // section 12 is read and replaces any handler value.
                            if (sPlaceholder.StartsWith("|SEC-DS-PARAM|"))
                            {
                                string[] asSectionParam = sColumn.Split('|');
                                sIntercepted = SectionTools.gsGetDataSourceParamValue(oClientInfo, oSection.oReport,
                                    DataTypeFunctions.glCInt(asSectionParam[2]), asSectionParam[3]);

                            }

                            
                            if (!string.IsNullOrWhiteSpace(sIntercepted))
                            {
                                // A non-empty supplied value is wrapped in a one-field, one-row
                                // in-memory recordset named like the column, so
                                // gsFormatPlaceholderValue applies the same format rules as to
                                // real data.
                                var rsFake = new Recordset();
                                rsFake.AddField( new Field(rsFake, -1, sColumn, sIntercepted.Length+1, DataTypeFunctions.wfEnumDataTypes.wfString));
                                rsFake.AddNew();
                                rsFake.get_Item(sColumn).Value = sIntercepted;
                                sReplacement = gsFormatPlaceholderValue( oClientInfo, rsFake, sPlaceholder, oSection);
                            }
                        }
                        // Without a supplied value the column is read and formatted from rsData
                        // itself.
                        if (string.IsNullOrWhiteSpace(sIntercepted))
                            sReplacement = gsFormatPlaceholderValue( oClientInfo, rsData, sPlaceholder, oSection);


                        // Only a placeholder that is exactly an existing column name, and so has
                        // no format suffix, becomes a SQL literal. Date, date-time and time
                        // columns go through gs2Sql, the latter two with their time part;
                        // long-integer and currency columns stay raw numbers; everything else is
                        // quoted by gs2Sql.
                        if (rsData.Fields.get_bItemExists(sPlaceholder))
                        {

                            if (!gbDataCodePlacehodlerHasFormat(sPlaceholder))
                            {
                                switch (rsData.get_Item(sPlaceholder).Type)
                                {
                                    case DataTypeFunctions.wfEnumDataTypes.wfDate:
                                        sReplacement = rsData.get_Item(sPlaceholder).dtValue.gs2Sql();
                                        break;
                                    case DataTypeFunctions.wfEnumDataTypes.wfDateTime:
                                        sReplacement = rsData.get_Item(sPlaceholder).dtValue.gs2Sql(true);
                                        break;
                                    case DataTypeFunctions.wfEnumDataTypes.wfTime:
                                        sReplacement = rsData.get_Item(sPlaceholder).dtTimeValue.gs2Sql(true);
                                        break;
                                    case DataTypeFunctions.wfEnumDataTypes.wfLongInteger:
                                    case DataTypeFunctions.wfEnumDataTypes.wfCurrency:
                                        break;

                                    default:
                                        sReplacement = sReplacement.gs2Sql();
                                        break;
                                }
                            }
                        }

                        // The end index is moved by the length difference, so the next search
                        // starts right after the inserted value. Example: '$Qty$ x' with Qty 12
                        // has placeholder length 5 and replacement length 2, so iEndIndex 4
                        // becomes 1 and the search continues at index 2.
                        int lScopeL = ("$" + sPlaceholder + "$").Length;
                        int nNewScopeL = sReplacement.Length;

                        iEndIndex = iEndIndex + nNewScopeL - lScopeL;

                        // Replace swaps every occurrence of this placeholder at once, so repeated
                        // uses of the same column need only one lookup.
                        sDataCodeString = sDataCodeString.Replace("$" + sPlaceholder + "$", sReplacement);
                    }
                    catch (Exception)
                    {
                        // Any exception while reading or formatting, e.g. an unknown column, ends
                        // the whole resolution with a message naming the placeholder.
                        bError = true;
                        return Dictionary.gsTranslate(oClientInfo, "Der DataCode enhält einen Platzhalter welcher nicht aufgelöst werden konnte. Platzhalter: $") + sPlaceholder + "$";
                    }

                }


                return sDataCodeString;
            }


            /// <summary>
            /// Fomatiert einen bestimmten Datecode-Wert anhand der Format-Angabe im Wert
            /// </summary>
            public static string gsFormatPlaceholderValue(ClientInfo oClientInfo, Recordset rsData, string sPlaceholder, ReportSection oSection = null)
            {
                // Reads a column from rsData and applies the format number given as a ',<n>'
                // suffix in the placeholder; without a suffix the raw string value is returned. A
                // failed read sets bIsNull and leaves the value empty, which most numeric formats
                // then keep. Where .NET formatting is used, the output follows the current
                // culture.
                bool bIsNull = false;
                string sResolvedValue = string.Empty;

                int lFormat = glGetDataCodePlacehodlerFormat(sPlaceholder);
                if (lFormat > -1)
                    sPlaceholder = sPlaceholder.Substring(0, sPlaceholder.LastIndexOf("," + lFormat.ToString()));

                try
                {
                    sResolvedValue = rsData.get_Item(sPlaceholder).sValue;
                }
                catch
                {
                    bIsNull = true;
                    sResolvedValue = string.Empty;
                }

                if (lFormat == -1)
                    return sResolvedValue;

                // Parsed once up front; only formats 24 and 25 use it. Format 1 below turns an
                // empty value, including one from a failed read, into '0'.
                int lTimeSpanInSeconds = DataTypeFunctions.glCInt(sResolvedValue);
                // -- Change FormatType
                switch (lFormat)
                {
                    // 1) 0 wenn leer
                    case 1:
                        // -- When Empty set to 0
                        sResolvedValue = string.IsNullOrEmpty(sResolvedValue) ? "0" : sResolvedValue;
                        break;
                    // 2) 0,00 €
                    case 2:
                        // Format 2: the value as currency with two decimals; a failed read stays
                        // empty.
                        if (!bIsNull)
                            sResolvedValue = DataTypeFunctions.gcCCur(rsData.get_Item(sPlaceholder).sValue).gsFormatNumber(2);
                        break;
                    // 3) Date
                    case 3:
                        // Format 3: a valid date through gsCStr of the date value; non-dates and
                        // failed reads give an empty string.
                        sResolvedValue = (!DataTypeFunctions.gbDate(sResolvedValue)) || bIsNull ? string.Empty : DataTypeFunctions.gsCStr(rsData.get_Item(sPlaceholder).dtValue);
                        break;
                    // 4) 0,00 € oder leer
                    case 4:
                        // Format 4: like format 2, but a zero amount becomes empty.
                        if (!bIsNull)
                            sResolvedValue = DataTypeFunctions.gcCCur(rsData.get_Item(sPlaceholder).sValue) == 0 ?
                                    string.Empty : DataTypeFunctions.gcCCur(rsData.get_Item(sPlaceholder).sValue).gsFormatNumber(2);
                        break;
                    // 5) <Nummer>
                    case 5:
                        // Format 5: integer text, with 0 becoming empty.
                        if (!bIsNull)
                            sResolvedValue = DataTypeFunctions.glCInt(rsData.get_Item(sPlaceholder).sValue) == 0 ?
                                string.Empty : DataTypeFunctions.glCInt(rsData.get_Item(sPlaceholder).sValue).ToString();
                        break;
                    // 6) unverändert
                    case 6:
                        break;
                    // 7) 0
                    case 7:
                        // Format 7: the integer part via Fix, which truncates toward zero, e.g.
                        // 12.75 gives 12 and -12.75 gives -12.
                        if (!bIsNull)
                            sResolvedValue = DataTypeFunctions.gsCStr(DataTypeFunctions.Fix(DataTypeFunctions.gcCCur(rsData.get_Item(sPlaceholder).sValue)));
                        break;

                    // 8) 00
                    case 8:
                        // Format 8: the last two characters of the two-decimal formatting, i.e.
                        // the decimal digits, e.g. 12.75 gives '75' and 3 gives '00'.
                        if (!bIsNull)
                            sResolvedValue = StringFunctions.Right(DataTypeFunctions.gcCCur(rsData.get_Item(sPlaceholder).sValue).gsFormatNumber(2), 2);
                        break;
                    // 9) ersetzt Komma durch Punkt
                    case 9:
                        // Format 9: commas become dots and apostrophes vanish, e.g. 1'234,5
                        // becomes 1234.5.
                        sResolvedValue = sResolvedValue.Replace(",", ".").Replace("'", string.Empty);
                        break;
                    // 10) 0,00x
                    case 10:
                        // Format 10: group separators with two to four decimals through the .NET
                        // pattern '#,##0.00##', e.g. 1234.5 gives 1,234.50 and 1234.56789 gives
                        // 1,234.5679 under an English culture.
                        if (!bIsNull)
                            sResolvedValue = DataTypeFunctions.gcCCur(rsData.get_Item(sPlaceholder).sValue).ToString("#,##0.00##");
                        break;
                    // 11) 0,00x od. leer
                    case 11:
                        // Format 11: like format 10, but zero becomes empty.
                        if (!bIsNull)
                            sResolvedValue = DataTypeFunctions.gcCCur(rsData.get_Item(sPlaceholder).sValue) == 0 ?
                                    string.Empty : DataTypeFunctions.gcCCur(rsData.get_Item(sPlaceholder).sValue).ToString("#,##0.00##");
                        break;
                    // 12) Übersetzen
                    case 12:
                        // Format 12: translation into the report's print language, applied only
                        // when a section is known.
                        if (oSection != null)
                            sResolvedValue = Dictionary.gsTranslateUserLanguage(oClientInfo, sResolvedValue, oSection.oReport.sPrintLanguage);
                        break;
                    // 13) Übersetzen - v2
                    case 13:
                        // Format 13: translation with Dictionary.gsTranslate, into the print
                        // language when a section is known and into the current client language
                        // otherwise.
                        if (oSection != null)
                            sResolvedValue = Dictionary.gsTranslate(oClientInfo, sResolvedValue, oSection.oReport.sPrintLanguage);
                        else
                            sResolvedValue = Dictionary.gsTranslate(oClientInfo, sResolvedValue, oClientInfo.oClientProperties.sCurrentLanguage);
                        break;


                    // 14) 0,0000x
                    case 14:
                        // Format 14: the currency value through gsCStr, without grouping.
                        if (!bIsNull)
                            sResolvedValue = DataTypeFunctions.gsCStr(DataTypeFunctions.gcCCur(rsData.get_Item(sPlaceholder).sValue));
                        break;
                    // 15) 0,0000x oder leer
                    case 15:
                        // Format 15: like format 14, but zero becomes empty.
                        if (!bIsNull)
                            sResolvedValue = DataTypeFunctions.gcCCur(rsData.get_Item(sPlaceholder).sValue) == 0 ?
                                    string.Empty : DataTypeFunctions.gsCStr(DataTypeFunctions.gcCCur(rsData.get_Item(sPlaceholder).sValue));
                        break;
                    // 16) unverändert
                    case 16:
                        break;
                    // 17) ersetzt Zeilenumbuch durch <br>
                    case 17:
                        // Format 17: line breaks become <br> for HTML output.
                        sResolvedValue = sResolvedValue.Replace(StringFunctions.vbCrLf(), "<br>");
                        break;
                    // 18) KW
                    case 18:
                        // Format 18: calendar week with a four-digit year from gsDateToWeek;
                        // non-dates keep their text.
                        if (DataTypeFunctions.gbDate(sResolvedValue) && !bIsNull)
                            sResolvedValue = DataTypeFunctions.gsDateToWeek(rsData.get_Item(sPlaceholder).dtValue, 4);
                        break;
                    // 19) ToUpper
                    case 19:
                        // Format 19: HTML-encoded via gsEncodeStringHTML, then upper-cased.
                        sResolvedValue = StringFunctions.UCase(StringFunctions.gsEncodeStringHTML(sResolvedValue));
                        break;
                    // 20) Datum oder leer
                    case 20:
                        // Format 20: the short date string of the current culture, empty for
                        // non-dates.
                        sResolvedValue = (!DataTypeFunctions.gbDate(sResolvedValue)) || bIsNull ? string.Empty : rsData.get_Item(sPlaceholder).dtValue.ToShortDateString();
                        break;
                    // 21) KW/YY
                    case 21:
                        // Format 21: like format 18 with a two-digit year.
                        if (DataTypeFunctions.gbDate(sResolvedValue) && !bIsNull)
                            sResolvedValue = DataTypeFunctions.gsDateToWeek(rsData.get_Item(sPlaceholder).dtValue, 2);
                        break;
                    // 22) Replace " with ' wegen sql desktop probleme beim as result datagrid
                    case 22:
                        // Format 22: double quotes become single quotes, then every single quote
                        // is doubled, e.g. say "it's" becomes say ''it''s''.
                        sResolvedValue = sResolvedValue.Replace("\"", "'");
                        sResolvedValue = sResolvedValue.Replace("'", "''");
                        break;

                    // 23) Replace doppelte Leerzeichen with &nbsp;
                    case 23:
                        // Format 23: each pair of spaces becomes '&nbsp; ', e.g. four spaces
                        // become '&nbsp; &nbsp; '.
                        sResolvedValue = sResolvedValue.Replace("  ", "&nbsp; ");
                        break;
                    // 24) Sekunden zu HH:mm:ss
                    case 24:
                        // Format 24: seconds as a TimeSpan in the constant 'c' format, e.g. 3725
                        // gives 01:02:05 and 90000 gives 1.01:00:00; zero or negative input gives
                        // 00:00:00.
                        if (lTimeSpanInSeconds > 0)
                        {
                            TimeSpan timeSpan = new TimeSpan(0, 0, lTimeSpanInSeconds);
                            sResolvedValue = timeSpan.ToString("c");
                        }
                        else
                            sResolvedValue = "00:00:00";
                        break;
                    // 25) Sekunden zu  HH:mm:ss (ohne Tage)
                    case 25:
                        if (lTimeSpanInSeconds > 0)
                        {
                            TimeSpan timeSpan = new TimeSpan(0, 0, lTimeSpanInSeconds);
                            // Format 25: days are folded into the hours, so 90000 seconds give
                            // 25:00:00 instead of a day prefix.
                            sResolvedValue = ((timeSpan.Hours + (timeSpan.Days * 24)).ToString("00") + ":"
                                + timeSpan.Minutes.ToString("00") + ":"
                                + timeSpan.Seconds.ToString("00"));
                        }
                        else
                            sResolvedValue = "00:00:00";
                        break;
                }

                return sResolvedValue;
            }


            /// <summary>
            /// Returns true if the Datacode-Placeholder has a format: <ColumnName>,<FormatID>
            /// </summary>
            public static bool gbDataCodePlacehodlerHasFormat(string sPlaceholder)
            {
                // True exactly when glGetDataCodePlacehodlerFormat finds a numeric suffix.
                return !(glGetDataCodePlacehodlerFormat(sPlaceholder) == -1);
            }

            /// <summary>
            /// Returns the datacode placeholder format id:
            /// Returns -1 if placeholder has no Format like: <ColumnName>,<FormatID>
            /// </summary>
            public static int glGetDataCodePlacehodlerFormat(string sPlaceholder)
            {
                // The part after the last comma counts only when that comma is not the first
                // character and the part is numeric. Examples: 'Amount,2' gives 2 and 'A,1,5'
                // gives 5, while ',2', 'Amount,' and 'Amount,x' give -1.
                int lIndex = sPlaceholder.LastIndexOf(',');
                if (lIndex <= 0)
                    return -1;

                string sFormat = sPlaceholder.Substring(lIndex + 1);
                if (string.IsNullOrWhiteSpace(sFormat) || !DataTypeFunctions.IsNumeric(sFormat))
                    return -1;

                return DataTypeFunctions.glCInt(sFormat);
            }

            /// <summary>
            /// Holt aus dem bereichs-Kommando für den übergebenen Positionsblock
            /// die DataSource-Felder zurück und gibt sie mit Haupt-Column-Namen
            /// als sDescs key-Werte in sIDs
            /// </summary>
            /// <param name="lPositionContainerSectionID">ID der SectionID des Positionscontainers, für den die Felder abgeholt werden sollen</param>
            public static bool gbGetSectionDataSourceFields( ClientInfo oClientInfo, int lPositionContainerSectionID,
                                                            ref string sIDs, ref string sDescs)
            {
                // Report ID 0: only the given section is used.
                return gbGetSectionDataSourceFields(oClientInfo, lPositionContainerSectionID, 0, ref sIDs, ref sDescs);
            }


            /// <summary>
            /// Holt aus dem bereichs-Kommando für den übergebenen Positionsblock
            /// die DataSource-Felder zurück und gibt sie mit Haupt-Column-Namen
            /// als sDescs key-Werte in sIDs
            /// </summary>
            /// <param name="lPositionContainerSectionID">ID der SectionID des Positionscontainers, für den die Felder abgeholt werden sollen</param>
            /// <param name="lReportID">ID des Berichts, für welchen die Felder abgeholt werden sollen</param>
            public static bool gbGetSectionDataSourceFields(ClientInfo oClientInfo, int lPositionContainerSectionID, int lReportID,
                                                            ref string sIDs, ref string sDescs)
            {
                // Lists the fields of a section's data source as two parallel semicolon lists,
                // names in sIDs and descriptions in sDescs. Section 0 with a report ID selects the
                // report's main-data-source section (IsMainDataSource -1), and a reference section
                // is replaced by the section it references. Successful branches append to the
                // lists; failures in the report-page and SQL branches overwrite them with a single
                // error entry and return false.
                if (lPositionContainerSectionID == 0 && lReportID > 0)
                    lPositionContainerSectionID = Data.DataMethods.glGetDBValue(oClientInfo, "SectionID", "tdSmartReportSections",
                          "ReportID=" + lReportID.ToString() + " AND IsMainDataSource=-1", 0, Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (lPositionContainerSectionID == 0)
                    return false;

                // The self-join follows ReferenceGUID to the section whose GUID matches, so a
                // reference section lists the data source of the referenced one.
                int lLocalSectionId = Data.DataMethods.glGetDBValue(oClientInfo, "Ref.SectionID", "tdSmartReportSections S "
                    + "INNER JOIN tdSmartReportSections Ref ON S.ReferenceGUID = Ref.GUID",
                                         "ISNULL(S.ReferenceGUID, '') <> '' AND  S.SectionID=" + lPositionContainerSectionID.ToString(), 0, Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (lLocalSectionId > 0)
                    lPositionContainerSectionID = lLocalSectionId;

                FastRecordset frs = Data.DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "DataSource,DataSourceParams", "tdSmartREportSections",
                                                                            "SectionID=@SectionID", new QueryParams("SectionID", lPositionContainerSectionID), "", "",
                                                                            Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (frs.EOF)
                    return false;

                // -- Check if Datasource has been set:
                string sDataSource = frs[0].sValue;

                if (string.IsNullOrEmpty(sDataSource))
                    return false;

                // The stored data source has the form '<type>;<name>'; the type selects the branch
                // below, and an unknown type adds nothing but still returns true.
                var asDataSource = sDataSource.Split(';');

                // This translated text becomes the single entry of both lists when a branch fails.
                string sSourceName = Dictionary.gsTranslate(oClientInfo, "{Fehler bei Feldermittlung}");
                switch (asDataSource[0])
                {
                    // -- Dataview
                    case "1":

                        // Data view: every table of the user data view contributes its fields,
                        // with IDs '<DataViewName>_<FieldName>' and descriptions '[<table
                        // description>] <field description>'. A data view without tables returns
                        // false with the lists unchanged.
                        int lUserDataViewID = DataTypeFunctions.glCInt(asDataSource[1]);
                        FastRecordset fRs = Data.DataMethods.gfrsGetFastRecordset(oClientInfo, "DataViewName", "tsUserDataViewTables",
                            "UserDataViewID=" + lUserDataViewID.ToString(), "", "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (fRs.EOF)
                            return false;

                        while (!fRs.EOF)
                        {
                            var oFields = DataViewTools.gcolGetUserDataViewFields(oClientInfo, lUserDataViewID, fRs[0].sValue, "*");
                            if (oFields != null)
                            {
                                var sDataViewDesc = Data.DataMethods.gsGetDBValue(oClientInfo, "DataViewDesc", "tsDataViewTables", "DataViewName=" + fRs[0].sValue.gs2Sql(), "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                                foreach (DynamicObject oField in oFields)
                                {
                                    sIDs += ";" + fRs[0].sValue + "_" + oField.get_sProp("FieldName", "");
                                    sDescs += ";[" + sDataViewDesc + "] " + oField.get_sProp("FieldDesc", "");
                                }
                            }

                            fRs.MoveNext();
                        }
                        break;

                    // -- StandardReport
                    case "2":
                        string sReport = asDataSource[1];
                        QueryParams oParams = new QueryParams("RPTName", sReport);
                        string sGRPText = Dictionary.gsTranslate(oClientInfo, "Gruppe") + ": ";

                        if (string.IsNullOrEmpty(sReport) || !Data.DataMethods.gbDBExistsPQ(oClientInfo, "*", "tsReportingPage",
                            "", oParams, Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                        {
                            sIDs = ";" + sSourceName;
                            sDescs = ";" + sSourceName;
                            return false;
                        }

                        //Prüfen ob Standard Report
                        if (Data.DataMethods.gbDBExists(oClientInfo, "*", "tsReportingPageStd",
                            "ReportingName=" + sReport.gs2Sql(), Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                        {

                            // Standard reports are read from their stored comma-separated
                            // FieldList and Headers. Fields containing 'AS Entity' contribute
                            // their alias as both ID and description and use no header; every
                            // other field takes the next header. Example: FieldList
                            // 'A.No,A.Name,A.ID AS EntityID' with Headers 'Number,Name' gives IDs
                            // ';A.No;A.Name;EntityID' and descriptions ';Number;Name;EntityID'.
                            FastRecordset oRsClause = Data.DataMethods.gfrsGetFastRecordset(oClientInfo, "FieldList,Headers", "tsReportingPageStd",
                                "ReportingName=" + sReport.gs2Sql(), "", "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                            if (!oRsClause.EOF)
                            {

                                string[] asHeaders = oRsClause[1].sValue.Split(',');
                                string[] asFields = oRsClause[0].sValue.Split(',');
                                int entityCounter = -1;
                                string tempField = string.Empty;

                                for (int i = 0; i <= asFields.Length - 1; i++)
                                {
                                    if (asFields[i].Contains("AS Entity"))
                                    {
                                        tempField = asFields[i].Substring(asFields[i].IndexOf(" AS ") + 4).Trim();
                                        sIDs += ";" + tempField;
                                        sDescs += ";" + tempField;
                                    }
                                    else
                                    {
                                        sIDs += ";" + asFields[i].Trim();
                                        entityCounter++;
                                        sDescs += ";" + asHeaders[entityCounter];
                                    }
                                }
                            }
                            break;
                        }

                        // Other reporting pages are instantiated and asked for their header items
                        // and a one-row body recordset, whose column names become the IDs.
                        var oReferenceObject = goGenerateReportPageObject(oClientInfo, sReport);
                        if (oReferenceObject == null)
                        {
                            sIDs = ";" + sSourceName;
                            sDescs = ";" + sSourceName;
                            return false;
                        }

                        var oReferenceHeader = oReferenceObject.goGetRptHeader(oClientInfo, asDataSource[1]);
                        int lReferenceHeaderCount = oReferenceHeader == null ? 0 : oReferenceHeader.gcolGetItems().Count();
                        Recordset rsBodyData = oReferenceObject.grsGetRptBody(oClientInfo, asDataSource[1], 1);
                        int lFieldCount = -1;

                        for (int i = 0; i <= rsBodyData.Fields.Count() - 1; i++)
                        {
                            string sFieldName = rsBodyData.get_Fields(i).Name;
                            string sFieldDesc = rsBodyData.get_Fields(i).Name;

                            // Unnamed columns get '$$$_INDEX_$$$<i>' as their ID;
                            // gsGetRecordsetValue and gsGetRSValue read such IDs back by column
                            // index.
                            if (string.IsNullOrEmpty(sFieldName))
                                sFieldName = ("$$$_INDEX_$$$" + i.ToString());

                            // Columns starting with rptgroup, hidden or entity are skipped and do
                            // not advance lFieldCount, so header items line up with the listed
                            // columns only.
                            if ( sFieldName.ToLower().StartsWith("rptgroup")
                                || sFieldName.ToLower().StartsWith("hidden") 
                                || sFieldName.ToLower().StartsWith("entity"))
                                continue;
                            
                            lFieldCount++;

                            // Header descriptions are matched by the count of listed columns;
                            // without a matching header the column name is used, and an empty one
                            // becomes '[Feld: <i> ]'.
                            if (oReferenceHeader != null && lFieldCount < lReferenceHeaderCount)
                                sFieldDesc = (oReferenceHeader.gcolGetItems()[lFieldCount] as BusinessTasks.Reporting.wfIRptInterface.clsRptHeaderItem).sDesc;

                            if (string.IsNullOrEmpty(sFieldDesc))
                                sFieldDesc = "[Feld: " + i.ToString() + " ]";

                            sIDs += ";" + sFieldName;
                            sDescs += ";" + sFieldDesc;
                        }

                        break;

                    case "3":
                        string sSQLDataSource = asDataSource[1];
                        if (string.IsNullOrEmpty(sSQLDataSource))
                        {
                            sIDs = ";" + sSourceName;
                            sDescs = ";" + sSourceName;
                            return false;
                        }

                        // SQL data source: the query is built with the section's stored parameters
                        // and run for one row, only to learn the column names.
                        string sQuery = gsGetSQLSourceQuery(oClientInfo, sSQLDataSource, frs[1].sValue);

                        if (string.IsNullOrEmpty(sQuery))
                        {
                            sIDs = ";" + sSourceName;
                            sDescs = ";" + sSourceName;
                            return false;
                        }

                        Data.Recordset rsData = null;

                        try
                        {
                            rsData = Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, 1, 1, sQuery);
                        }
                        catch
                        {
                            sIDs = ";" + sSourceName;
                            sDescs = ";" + sSourceName;
                            return false;
                        }

                        foreach (Field oField in rsData.Fields)
                        {
                            sIDs += ";" + oField.Name;
                            sDescs += ";" + oField.Name;
                        }

                        // Custom fields defined for this SQL source are added with the prefix CF_,
                        // but only when the edition and the add-in module named in their row are
                        // available.
                        var rsCustomFields = Data.DataMethods.grsGetDBRecordset(oClientInfo, "FieldName, FieldDesc, Edition, PartnerID, ModuleID", "tdSmartReportCustomFields",
                            "DataSourceType=3 AND DataSource="
                            + sSQLDataSource.gs2Sql(), "", "FieldDesc", PublicEnums.wfEnumDataSources.wfDataSourceData);

                        while (!rsCustomFields.EOF)
                        {
                            if (Sys.Permissions.Editions.gbCheckDBEditions(oClientInfo, 
                                    rsCustomFields.get_Item("Edition").sValue)
                                && Sys.Permissions.AddInModules.gbModuleAvailable(oClientInfo,
                                        rsCustomFields.get_Item("PartnerID").sValue,
                                        rsCustomFields.get_Item("ModuleID").sValue))
                            {
                                sIDs += ";CF_" 
                                    + rsCustomFields.get_Item(0).sValue;
                                sDescs += ";" + Dictionary.gsTranslate(oClientInfo, 
                                    rsCustomFields.get_Item(1).sValue);
                            }

                            rsCustomFields.MoveNext();
                        }



                        break;
                    // -- BusinessObject
                    case "4":
                        string sBO = asDataSource[1];

                        // Business objects list their fields themselves; the result of
                        // BusinessObjectData.gbGetFields is returned directly.
                        return BusinessObjectData.gbGetFields(oClientInfo, sBO, ref sIDs, ref sDescs);
                }

                return true;
            }

            /// <summary>
            /// Builds and runs the query of a standard report from tsReportingPageStd and returns
            /// up to lRowCount rows, or all rows when lRowCount is 0 or less. sParams is the dialog
            /// XML: it feeds the clause template and the filter and attribute clauses, and
            /// OrderFieldControl names the element that holds the sort column. On a query error a
            /// message with report name and exception text is added and null is returned.
            /// </summary>
            public static Recordset grsGetStdReportRecordset(ClientInfo oClientInfo, string sReportName, string sParams, int lRowCount)
            {
                FastRecordset oRs = Data.DataMethods.gfrsGetFastRecordset(oClientInfo, "FieldList,DefaultClause,TableNames,OrderFieldControl,Grouping,SettingClause,GroupByClause",
                       "tsReportingPageStd", "ReportingName=" + sReportName.gs2Sql(),
                                     "", "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                Recordset oRsGetStdReport = null;
                string sFieldList;
                string sDefaultClause;
                string sTableNames;
                string sOrder = string.Empty;
                string sWhere;
                string sGroupBy = string.Empty;
                string sExecQuery = string.Empty;
                string sGroupByClause = string.Empty;
                int lMaxRowCount = lRowCount > 0 ? lRowCount : int.MaxValue;

                sFieldList = oRs[0].sValue;
                sTableNames = oRs[2].sValue;
                sDefaultClause = oRs[1].sValue;
                // Despite the variable names, index 5 is SettingClause, which serves as the clause
                // template, and index 6 is GroupByClause.
                sGroupByClause = oRs[5].sValue;
                sGroupBy = oRs[6].sValue;
                string oGroupFieldControl = oRs[3].sValue;

                // Without OrderFieldControl there is no ORDER BY.
                if (!string.IsNullOrEmpty(oGroupFieldControl))
                    sOrder = XmlFunctions.gsGetXMLText(sParams, oGroupFieldControl);

                sWhere = msGetStdReportClause(oClientInfo, sParams, sGroupByClause, sDefaultClause);

                // Fields, tables and GROUP BY get the session placeholders here; the
                // template-built part of the clause gets them inside msGetStdReportClause.
                sFieldList = msReplacePlaceHolders(oClientInfo, sFieldList);
                sTableNames = msReplacePlaceHolders(oClientInfo, sTableNames);
                sGroupBy = msReplacePlaceHolders(oClientInfo, sGroupBy);

                // Assembled as SELECT fields FROM tables, followed by WHERE, GROUP BY and ORDER
                // BY, each only when its part is non-empty.
                sExecQuery = "SELECT " + sFieldList + " FROM " + sTableNames;

                if (sWhere.bIsNotNullOrEmpty())
                    sExecQuery = sExecQuery + " WHERE " + sWhere;

                if (sGroupBy.bIsNotNullOrEmpty())
                    sExecQuery += " GROUP BY " + sGroupBy;

                if (sOrder.bIsNotNullOrEmpty())
                    sExecQuery += " ORDER BY " + sOrder;

                try
                {
                    oRsGetStdReport = Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, 1, lMaxRowCount, sExecQuery);
                }
                catch (Exception ex)
                {
                    oClientInfo.oErrors.bAdd("Beim Laden der Daten (Berichts Datenquelle) ist ein Fehler aufgetreten."
                                                + StringFunctions.vbCrLf() + "Bericht: " + sReportName + StringFunctions.vbCrLf() + ex.Message);
                    return oRsGetStdReport;
                }

                return oRsGetStdReport;
            }

            /// <summary>
            /// Combines the WHERE conditions in a fixed order: the stored default clause, the
            /// clause built from the template and dialog values, the FilterClause element of
            /// sParams, and the AttributeClause element, each joined with AND when both sides are
            /// non-empty. Example: default 'A.Active=1' and dialog result 'A.Qty&gt;5' give
            /// 'A.Active=1 AND A.Qty&gt;5'. Session placeholders are replaced only in the
            /// template-built part.
            /// </summary>
            private static string msGetStdReportClause(ClientInfo oClientInfo, string sParams, string sClauseTemplate, string sDefaultClause)
            {
                // -- Baut die Filter Bedingungen aus dem Bedingungs-Dialog zusammen
                string sClause = XmlFunctions.gsBuildClauseFromXML(sClauseTemplate, sParams);
                sClause = msReplacePlaceHolders(oClientInfo, sClause);

                if (sDefaultClause.bIsNotNullOrEmpty() && sClause.bIsNotNullOrEmpty())
                    sClause = sDefaultClause + " AND " + sClause;
                else
                    sClause = sDefaultClause + sClause;

                // -- Baut die Filter Bedingungen aus dem Setting auf
                string sSettingClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause");

                if (sSettingClause.bIsNotNullOrEmpty() && sClause.bIsNotNullOrEmpty())
                    sClause = sClause +  " AND " + sSettingClause;
                else
                    sClause = sClause + sSettingClause;


                // -- Baut die Attribut Bedingung auf
                sClause = sClause.gsClauseAnd(XmlFunctions.gsGetXMLText(sParams, "AttributeClause"));

                return sClause;
            }

            /// <summary>
            /// Replaces the four session tokens $DivisionNr$, $User$, $Database$ and $Language$
            /// with the client properties. The values are inserted as they are, so any quoting must
            /// already surround the token in the stored SQL.
            /// </summary>
            private static string msReplacePlaceHolders(ClientInfo oClientInfo, string sClause)
            {

                sClause = StringFunctions.Replace(sClause, "$DivisionNr$", oClientInfo.oClientProperties.lDivisionNr);
                sClause = StringFunctions.Replace(sClause, "$User$", oClientInfo.oClientProperties.sCurrentUser);
                sClause = StringFunctions.Replace(sClause, "$Database$", oClientInfo.oClientProperties.get_sCurrentDatabase(false));
                sClause = StringFunctions.Replace(sClause, "$Language$", oClientInfo.oClientProperties.sCurrentLanguage);


                return sClause;
            }

            /// <summary>
            /// Reads a column value by name, or by index for IDs of the form
            /// '$$$_INDEX_$$$&lt;i&gt;', e.g. '$$$_INDEX_$$$3' reads column 3. Unlike gsGetRSValue
            /// it has no fallback and no exception handling.
            /// </summary>
            public static string gsGetRecordsetValue(Recordset rs, string sField)
            {

                string sValue = string.Empty;

                if (sField.StartsWith("$$$_INDEX_$$$") )
                {
                    sField = sField.Replace("$$$_INDEX_$$$", string.Empty);
                    sValue =  rs.get_Item(DataTypeFunctions.glCInt(sField)).sValue;
                }
                else
                    sValue =  rs.get_Item(sField).sValue; 


                return sValue;
            }
            /// <summary>
            /// Holt den Wert des übergebenen Felds (Name) aus einem Recordset zurück
            /// </summary>
            internal static string gsGetRSValue(Recordset rs, string sColumn, ReportSection oSection = null)
            {
                // Returns a column value as text, or empty for a null or exhausted recordset.
                // Index IDs are read by position. A missing named column is requested from
                // SmartReportField/GetDataValue handlers when a section is given, and any
                // exception yields an empty string.
                if ((rs == null) || (rs.EOF))
                    return string.Empty;

                string sResult = string.Empty;

                try
                {
                    if (sColumn.StartsWith("$$$_INDEX_$$$"))
                    {
                        sColumn = sColumn.Replace("$$$_INDEX_$$$", string.Empty);
                        sResult =  rs.get_Item(DataTypeFunctions.glCInt(sColumn)).sValue;
                    }
                    else
                    {
                        if (rs.Fields.get_bItemExists(sColumn))
                            sResult = rs.get_Item(sColumn).sValue;
                        else
                        {
                            if (oSection != null)
                            {
                                // A section with a parent is replaced by that parent before the
                                // event is raised, so handlers see the enclosing section; if the
                                // parent is not in the report's list, the following lines throw
                                // and the catch returns empty.
                                if (oSection.lParentSectionID > 0)
                                    oSection = oSection.oReport.ReportSections.Find(x => x.lSectionID == oSection.lParentSectionID);

                                DynamicObject oDyn = new DynamicObject();
                                oDyn.set_Prop("SmartReport", oSection.oReport);
                                oDyn.set_Prop("Section", oSection);
                                oDyn.set_Prop("DataSource", oSection.sDataSource);
                                oDyn.set_Prop("DataSourceType", oSection.DatasourceType);
                                oDyn.set_Prop("DataField", sColumn);
                                oDyn.set_Prop("Recordset", rs);
                                SysEvents.gbRaiseBeforeEventObject(oSection.oReport.oClientInfo, "SmartReportField", "GetDataValue", "", oDyn);
                                sResult = oDyn.get_sProp("Value", "");
                            }
                        }
                    }
                }
                catch
                { }

                return sResult;
            }

            /// <summary>
            /// Holt den Dezimalwert des übergebenen Felds (Name) aus einem Recordset zurück
            /// </summary>
            internal static decimal gcGetRSValue(Recordset rs, string sColumn, ReportSection oSection = null)
            {
                // Decimal twin of gsGetRSValue with the same lookup and fallback rules; failures
                // and empty recordsets give 0.
                if ((rs == null) || (rs.EOF))
                    return 0;

                decimal cResult = 0;

                try
                {
                    if (sColumn.StartsWith("$$$_INDEX_$$$"))
                    {
                        sColumn = sColumn.Replace("$$$_INDEX_$$$", string.Empty);
                        cResult = rs.get_Item(DataTypeFunctions.glCInt(sColumn)).cValue;
                    }
                    else
                    {
                        if (rs.Fields.get_bItemExists(sColumn))
                            cResult = rs.get_Item(sColumn).cValue;
                        else
                        {
                            if (oSection != null)
                            {
                                if (oSection.lParentSectionID > 0)
                                    oSection = oSection.oReport.ReportSections.Find(x => x.lSectionID == oSection.lParentSectionID);


                                DynamicObject oDyn = new DynamicObject();
                                oDyn.set_Prop("SmartReport", oSection.oReport);
                                oDyn.set_Prop("Section", oSection);
                                oDyn.set_Prop("DataSource", oSection.sDataSource);
                                oDyn.set_Prop("DataSourceType", oSection.DatasourceType);
                                oDyn.set_Prop("DataField", sColumn);
                                oDyn.set_Prop("Recordset", rs);
                                SysEvents.gbRaiseBeforeEventObject(oSection.oReport.oClientInfo, "SmartReportField", "GetDataValue", "", oDyn);
                                cResult = oDyn["Value", 0];
                            }
                        }
                    }
                }
                catch
                { }

                return cResult;
            }


            public static string gsGetSQLSourceQuery(ClientInfo oClientInfo, string sSQLDataSourceName, string sParamsXML)
            {
                // No print language and no fixed sort.
                return gsGetSQLSourceQuery(oClientInfo, sSQLDataSourceName, sParamsXML, string.Empty);
            }

            /// <summary>
            /// Gibt den aufgebauten String einer Datenquelle back auf datenbank basis.
            /// </summary>
            public static string gsGetSQLSourceQuery(ClientInfo oClientInfo, string sSQLDataSourceName, string sParamsXML, string sPrintLanguage)
            {
                // No fixed sort column.
                return gsGetSQLSourceQuery(oClientInfo, sSQLDataSourceName, sParamsXML, sPrintLanguage, string.Empty, false);
            }

            /// <summary>
            /// Gibt den aufgebauten String einer Datenquelle back auf datenbank basis.
            /// </summary>
            public static string gsGetSQLSourceQuery(Sys.Data.ClientInfo oClientInfo, string sSQLDataSourceName, string sParamsXML, string sPrintLanguage,
                                                        string sFixSortColumn, bool bFixSortDirection)
            {
                // Builds the SELECT statement of a SQL data source from its row in
                // tdSmartReportSQLDataSource; an unknown name gives an empty string. Values from
                // sParamsXML fill '$<ParamName>$' tokens and enable optional clauses, and entity
                // permission clauses are ANDed in. '$Attributes_...$' tokens expand into attribute
                // columns and joins, and session tokens are added under names not already set.
                // Handlers of SmartReport/BuildSQLSourceQuery may rewrite the finished text.
                string sSQLQuery = string.Empty;

                var oParams = new QueryParams("SourceName", sSQLDataSourceName);

                FastRecordset oFRs = Data.DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, 
                        "SQLFields,SQLTables,SQLClause,SQLOrderBy,SQLGroupBy,SQLEntityPermissions", 
                        "tdSmartReportSQLDataSource", 
                        "SourceName=@SourceName", oParams, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (oFRs.EOF)
                    return sSQLQuery;
                #region DataSourceQuery Building

                Recordset oRsParams = Data.DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*",
                                                    "tdSmartReportSQLDataSourceParams",
                                                    "SourceName=@SourceName", oParams, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);



                Dictionary<string, string> oAddClauses = new Dictionary<string, string>();

                string sSQLFields = oFRs[0].sValue;
                string sSQLTables = oFRs[1].sValue;
                string sSQLClause = oFRs[2].sValue;
                string sSQLOrderBy = oFRs[3].sValue;
                string sSQLGroupBy = oFRs[4].sValue;
                string sSQLPermission = oFRs[5].sValue;


                // A fixed sort column replaces the stored ORDER BY, and bFixSortDirection appends
                // ' desc '.
                if (!string.IsNullOrEmpty(sFixSortColumn))
                {
                    sSQLOrderBy = sFixSortColumn;
                    if (bFixSortDirection)
                        sSQLOrderBy += (" desc ");
                }

                // Without parameter XML no '$<ParamName>$' token is filled and no AddClause is
                // added.
                if (!string.IsNullOrEmpty(sParamsXML))
                {
                    sParamsXML = XmlFunctions.gsXmlConvertFromDialog(sParamsXML);
                    var oLocalParamsXML = new Sys.Xml.XmlDocument();
                    if (oLocalParamsXML.loadXML(sParamsXML))
                    {
                        while (!oRsParams.EOF)
                        {
                            // Entity parameters with UseEntityExt are read from the element with
                            // 'Ext' appended, e.g. parameter CustomerID from CustomerIDExt, while
                            // the token stays '$CustomerID$'.
                            bool bUseExt = !string.IsNullOrEmpty(oRsParams.get_Item("EntityName").sValue)
                                                && oRsParams.get_Item("UseEntityExt").bValue;


                            string sParamName = oRsParams.get_Item("ParamName").sValue;

                            var oXMLNode = oLocalParamsXML.selectSingleNode("//" + sParamName + (bUseExt ? "Ext" : string.Empty));
                            string sValue = string.Empty;

                            // An AddClause is applied only when the dialog supplied the parameter;
                            // without the element the parameter is skipped entirely and its token
                            // stays in the query.
                            if (!string.IsNullOrEmpty(oRsParams.get_Item("AddClause").sValue))
                            {
                                if (oXMLNode == null)
                                {
                                    oRsParams.MoveNext();
                                    continue;
                                }
                                else
                                    sSQLClause = sSQLClause.gsClauseAnd(oRsParams.get_Item("AddClause").sValue);
                            }

                            if (oXMLNode != null)
                            {
                                // DATE parameters are parsed to a date, and every value becomes a
                                // SQL literal via gs2Sql before it replaces the token.
                                if (oRsParams.get_Item("CtlType").sValue == "DATE")
                                    sValue = DataTypeFunctions.gdtCDate(oXMLNode.text).gs2Sql();
                                else
                                    sValue = oXMLNode.text.gs2Sql();

                                // Dictionary.Add throws if two parameter rows share a ParamName
                                // and both are present in the XML.
                                oAddClauses.Add("$" + sParamName + "$", sValue);
                            }

                            oRsParams.MoveNext();
                        }
                    }
                }
                
                // SQLEntityPermissions lists entries 'Entity' or 'Entity,Alias' separated by ';'.
                // Each entity's permission clause is ANDed into the WHERE clause. With an alias,
                // the entity's table name followed by '.' is replaced by the alias, e.g.
                // 'Customers,C' with table tdCustomers turns 'tdCustomers.' into 'C.' in that
                // clause.
                if (!string.IsNullOrEmpty(sSQLPermission))
                {
                    string[] asSQLPermission = sSQLPermission.Split(';');
                    string sEtityName;
                    string sTableAlias;
                    foreach (string sKeyPair in asSQLPermission)
                    {

                        if (sKeyPair.Contains(","))
                        {
                            sEtityName = sKeyPair.Split(',')[0];
                            sTableAlias = sKeyPair.Split(',')[1];
                        }
                        else
                        {
                            sEtityName = sKeyPair;
                            sTableAlias = string.Empty;
                        }


                        string sEntityPermissionClause = "";

                        sEntityPermissionClause = dorrador.Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, sEtityName);
                        if (!string.IsNullOrEmpty(sEntityPermissionClause))
                        {
                            // -- Wenn der Haupttable-Name vor der Berecihtigung ergänzt werden maß, wird das jetzt durchgeführt:
                            if (!string.IsNullOrEmpty(sTableAlias))
                            {
                                var sTable = Data.DataMethods.gsGetDBValuePQ(oClientInfo, "DBTableName", "tsEntities", "EntityName=@EntityName", new QueryParams("EntityName", sEtityName), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                                sTable+=".";

                                if (!sTableAlias.EndsWith("."))
                                    sTableAlias+=".";

                                sEntityPermissionClause = sEntityPermissionClause.Replace(sTable, sTableAlias);
                            }


                            sSQLClause = sSQLClause.gsClauseAnd(sEntityPermissionClause);
                        }
                    }
                }

                // Each '$Attributes_<Entity>$' or '$Attributes_<Entity>_<Alias>$' token is
                // expanded: the attribute columns are appended to the end of the field list and
                // the joins to the table list, then the token is removed. Example:
                // 'A.No,$Attributes_Customers$' becomes 'A.No,' followed by the attribute columns.
                // A token without a closing '$' stops the loop.
                while (sSQLFields.Contains("$Attributes_"))
                {
                    int iStart = sSQLFields.IndexOf("$Attributes_");
                    int iEnd = sSQLFields.IndexOf("$", iStart + 1);
                    if (iEnd < 1)
                    {
                        break;
                    }
                    string sPlaceholder = sSQLFields.Substring(iStart, iEnd - iStart + 1);
                    string sAddFields = string.Empty;
                    string sAddTables = string.Empty;

                    if (gbResolveAttributePlaceholder(oClientInfo, sPlaceholder, ref sAddFields, ref sAddTables))
                    {
                        sSQLFields += sAddFields;
                        sSQLTables += sAddTables;
                    }

                    // The token is removed even when expansion fails, so an unknown entity simply
                    // drops it.
                    sSQLFields = sSQLFields.Replace(sPlaceholder, string.Empty);

                }
                // Leading and trailing commas left around removed tokens are trimmed before
                // assembly.
                sSQLFields = sSQLFields.Trim();
                while (sSQLFields.StartsWith(","))
                    sSQLFields = sSQLFields.TrimStart(',');

                while (sSQLFields.EndsWith(","))
                    sSQLFields = sSQLFields.TrimEnd(',');
                sSQLQuery = "SELECT " + sSQLFields + " FROM " + sSQLTables;


                if (!string.IsNullOrEmpty(sSQLClause))
                    sSQLQuery = sSQLQuery + " WHERE " + sSQLClause;

                if (!string.IsNullOrEmpty(sSQLGroupBy))
                    sSQLQuery = sSQLQuery + " GROUP BY " + sSQLGroupBy;

                if (!string.IsNullOrEmpty(sSQLOrderBy))
                    sSQLQuery = sSQLQuery + " ORDER BY " + sSQLOrderBy;


                // Session tokens are added only when no parameter of that name was set, so a
                // parameter named DivisionNr takes precedence; the print language falls back to
                // the client language.
                if (!oAddClauses.ContainsKey("$DivisionNr$"))
                    oAddClauses.Add("$DivisionNr$", oClientInfo.oClientProperties.lDivisionNr.gs2Sql());

                if (!oAddClauses.ContainsKey("$BookingDate$"))
                    oAddClauses.Add("$BookingDate$", oClientInfo.oClientProperties.dtBookingDate.gs2Sql());

                if (!oAddClauses.ContainsKey("$CurrentUser$"))
                    oAddClauses.Add("$CurrentUser$", oClientInfo.oClientProperties.sCurrentUser.gs2Sql());

                if (!oAddClauses.ContainsKey("$PrintLanguage$"))
                    oAddClauses.Add("$PrintLanguage$", string.IsNullOrEmpty(sPrintLanguage) ? oClientInfo.oClientProperties.sCurrentLanguage.gs2Sql()
                                                                                           : sPrintLanguage.gs2Sql());
                
                // Every token is replaced by plain string replacement throughout the whole query.
                foreach (string sKey in oAddClauses.Keys)
                    sSQLQuery = sSQLQuery.Replace(sKey, oAddClauses[sKey]);

                
                var oParamet = new DynamicObject();
                oParamet.set_Prop("SQLQuery", sSQLQuery);
                oParamet.set_Prop("PrintLanguage", sPrintLanguage);
                oParamet.set_Prop("SourceName", sSQLDataSourceName);
                oParamet.set_Prop("ParamsXML", sParamsXML);
                oParamet.set_Prop("ResolvedPlaceholders", oAddClauses);

                // Handlers receive the query, the print language, the source name, the converted
                // parameter XML and the token map; whatever they leave in SQLQuery is returned.
                SysEvents.gbRaiseAfterEventObject(oClientInfo, "SmartReport", "BuildSQLSourceQuery", sSQLDataSourceName, oParamet);

                sSQLQuery = oParamet.get_sProp("SQLQuery", "");
                #endregion
                return sSQLQuery;
            }

            /// <summary>
            /// Resolves the given "SmartReport-Attribute-Placeholder" with a query. Returns by reference additional query necessary metadata
            /// </summary>
            public static bool gbResolveAttributePlaceholder(Sys.Data.ClientInfo oClientInfo, string sPlaceholder,
                                                                ref string sAddFields, ref string sAddTables)
            {
                // Splits a token like '$Attributes_Customers_C$' on '_' into 'Attributes', the
                // entity name and an optional alias. The entity row from the global cache gives
                // ID, description, index field and table; an unknown entity returns false. Each
                // attribute targeted at the entity adds a column
                // 'wfAttr_<EntityID>.Attr_<AttributeName>' labelled '[Kennz. <entity description>]
                // <attribute description>'. An entity without attributes also returns false.
                var asPlaceholder = sPlaceholder.Replace("$", string.Empty).Split('_');
                var sEntityName = asPlaceholder[1];
                string sEntityRecordID;

                var oRsEntity = Data.DataMethods.grsGetDBRecordsetGlobalCache(oClientInfo, "EntityID,ItemDescription,DBIndexField,DBTableName",
                                                "tsEntities",
                                                "EntityName = " + sEntityName.gs2Sql(), "", "",
                                                PublicEnums.wfEnumDataSources.wfDataSourceData);

                int lEntityID = oRsEntity.get_Item("EntityID").lValue;
                if (lEntityID == 0)
                    return false;

                // The record-ID expression is '<alias or table>.<index field>', so an alias C
                // gives 'C.' plus the entity's index field.
                if (asPlaceholder.Length == 3)
                    sEntityRecordID = asPlaceholder[2];
                else
                    sEntityRecordID = oRsEntity.get_Item("DBTableName").sValue;

                sEntityRecordID = sEntityRecordID + "." + oRsEntity.get_Item("DBIndexField").sValue;
                FastRecordset oAttributes = Data.DataMethods.gfrsGetFastRecordset(oClientInfo, "tdAttributes.AttributeName,tdAttributes.AttributeDesc",
                                                                "tdAttributes INNER JOIN tdAttributeTargets ON tdAttributeTargets.AttributeName " +
                                                                "= tdAttributes.AttributeName " +
                                                                "AND tdAttributeTargets.AttributeEntity = " + lEntityID.ToString(), "",
                                                                "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (oAttributes.EOF)
                    return false;

                while (!oAttributes.EOF)
                {
                    // Columns are separated by commas and the trailing comma is trimmed
                    // afterwards; the caller concatenates the result directly to its field list.
                    sAddFields += "wfAttr_" + lEntityID.ToString() + ".Attr_" + oAttributes[0].sValue + " AS '[Kennz. "
                        + oRsEntity.get_Item("ItemDescription").sValue + "] " + oAttributes[1].sValue + "',";
                    oAttributes.MoveNext();
                }
                sAddFields = sAddFields.TrimEnd(',');
                // One LEFT JOIN to tdAttributeValues per entity links record ID and entity ID, so
                // records without attribute values are kept and their attribute columns come back
                // NULL.
                sAddTables += " LEFT JOIN tdAttributeValues wfAttr_" + lEntityID.ToString() + " ON wfAttr_" +
                              lEntityID.ToString() + ".RecordID=" + sEntityRecordID + " AND wfAttr_" +
                              lEntityID.ToString() + ".EntityID=" + lEntityID.ToString() + " ";

                return true;
            }

            /// <summary>
            /// Return XML-Parameter-Dialog-Template by SQL-Data-SourceName
            /// </summary>
            public static string gsGetSQLDataSourceParamXML(Sys.Data.ClientInfo oClientInfo, string sSourceName)
            {
                // No record ID and no entity.
                return gsGetSQLDataSourceParamXML(oClientInfo, sSourceName, string.Empty, string.Empty);
            }
            /// <summary>
            /// Return XML-Parameter-Dialog-Template by SQL-Data-SourceName
            /// </summary>
            public static string gsGetSQLDataSourceParamXML(Sys.Data.ClientInfo oClientInfo, string sSourceName, string sRecordIDValue)
            {
                // No entity.
                return gsGetSQLDataSourceParamXML(oClientInfo, sSourceName, sRecordIDValue, string.Empty);
            }
            /// <summary>
            /// Return XML-Parameter-Dialog-Template by SQL-Data-SourceName
            /// </summary>
            public static string gsGetSQLDataSourceParamXML(Sys.Data.ClientInfo oClientInfo, string sSourceName, 
                                                                string sRecordIDValue, string sEntityName)
            {
                // Builds a wfDialogPage XML with one row per parameter of a SQL data source, or an
                // empty string when there is none. CtlType picks the control: CHECK becomes
                // CHECKBOX, DATE an INPUT with DATATYPE DATE, combo types get their SRC and DATA
                // lists, and empty becomes INPUT. Parameters starting with RecordID, with the
                // entity's index field, or with OrderID for entity Reminders are pre-filled with
                // sRecordIDValue. Example: DateFrom with CtlType DATE yields DATATYPE DATE, TYPE
                // INPUT, NAME DateFrom.
                Recordset rsParams = Data.DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", "tdSmartReportSQLDataSourceParams",
                    "SourceName=@SourceName", new QueryParams("SourceName", sSourceName),
                    "", "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (rsParams.EOF)
                    return string.Empty;

                string sEntityParamName = string.Empty;

                // The entity's index field name serves as a parameter-name prefix for pre-filling.
                if (!string.IsNullOrEmpty(sEntityName))
                    sEntityParamName = Data.DataMethods.gsGetDBValueGlobalCachePQ(oClientInfo, "DBIndexField",
                        "tsEntities", "EntityName=@EntityName", new QueryParams("EntityName", sEntityName), "",
                        PublicEnums.wfEnumDataSources.wfDataSourceData);

                string sParamName;
                var oBuffer = new FastString();

                oBuffer.bAppend("<wfDialogPage>");

                while (!rsParams.EOF)
                {
                    sParamName = rsParams.get_Item("ParamName").sValue;

                    oBuffer.bAppend("<wfDialogRow>");
                    oBuffer.bAppend("<wfDialogField>");
                    string sType = rsParams.get_Item("CtlType").sValue.ToUpper();
                    // The switch compares the stored CtlType as written, while the default TYPE is
                    // its upper-cased form.
                    switch (rsParams.get_Item("CtlType").sValue)
                    {
                        case "CHECK":
                            sType = "CHECKBOX"; break;
                        // -- Fix um logischen Fehler im Control zu beseitigen
                        case "DATE":
                            sType = "INPUT";
                            oBuffer.bAppend("<DATATYPE>DATE</DATATYPE>"); break;
                        case "DATACOMBO":
                        case "DATACOMBON":
                            oBuffer.bAppend("<SRC>" + rsParams.get_Item("DataCombo").sValue + "</SRC>");break;
                        case "LISTCOMBO":
                        case "LISTCOMBON":
                            oBuffer.bAppend("<SRC>" + rsParams.get_Item("DataComboDescs").sValue + "</SRC>");
                            oBuffer.bAppend("<DATA>" + rsParams.get_Item("DataComboIDs").sValue + "</DATA>"); break;
                        case "":
                            sType = "INPUT"; break;
                    }
                    oBuffer.bAppend("<TYPE>" + sType + "</TYPE>");
                    oBuffer.bAppend("<NAME>" + sParamName + "</NAME>");
                    oBuffer.bAppend("<DESC>" + rsParams.get_Item("CtlDesc").sValue + "</DESC>");

                    if (!string.IsNullOrEmpty(rsParams.get_Item("EntityName").sValue))
                        oBuffer.bAppend("<ENTITY>" + rsParams.get_Item("EntityName").sValue + "</ENTITY>");

                    if (!string.IsNullOrEmpty(sRecordIDValue))
                    {
                        if (sParamName.StartsWith("RecordID") || (!string.IsNullOrEmpty(sEntityParamName) && sParamName.StartsWith(sEntityParamName)) || 
                            (sParamName.StartsWith("OrderID") && sEntityName == "Reminders"))
                            oBuffer.bAppend("<VALUE>" + sRecordIDValue + "</VALUE>");
                    }

                    if (rsParams.get_Item("IsRequired").bValue)
                    {
                        oBuffer.bAppend("<REQUIRED>-1</REQUIRED>");

                        // The message is translated with the $1$ token in place and the token is
                        // replaced afterwards, so one dictionary entry serves every parameter.
                        string sText = Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie einen Wert für '$1$' an.");

                        oBuffer.bAppend("<REQUIREDMSG>" + sText.Replace("$1$", rsParams.get_Item("CtlDesc").sValue) + " </REQUIREDMSG>");
                    }

                    oBuffer.bAppend("</wfDialogField>");
                    oBuffer.bAppend("</wfDialogRow>");

                    rsParams.MoveNext();
                }

                rsParams.Close();

                oBuffer.bAppend("</wfDialogPage>");

                return oBuffer.sString;
            }

            #endregion
        }
        
        #endregion

        #region Permissions
        /// <summary>
        /// Permission helpers for SmartReports: report permissions are item approvals, and
        /// ownership is the Owner column of tdSmartReports.
        /// </summary>
        public class Permissions
        {
            public enum SmartReportPermissions
            { 
                ReadPermission, WritePermission
            }

            /// <summary>
            /// Maps the two permission kinds to item-approval checks on the report, with level
            /// read-only or allowed; any other enum value falls through to false.
            /// </summary>
            public static bool gbCheckPermission(Sys.Data.ClientInfo oClientInfo, int lReportID, SmartReportPermissions PermissionType, string sUser = "")
            {
                switch (PermissionType)
                { 
                    case SmartReportPermissions.ReadPermission:
                        return Sys.Permissions.ItemApprovals.gbCheckItemPermission(oClientInfo, 6250,
                                    lReportID, Sys.Permissions.Permissions.wfEnumPermissions.wfPermissionReadOnly);
                    case SmartReportPermissions.WritePermission:
                        return Sys.Permissions.ItemApprovals.gbCheckItemPermission(oClientInfo, 6250,
                                   lReportID, Sys.Permissions.Permissions.wfEnumPermissions.wfPermissionAllowed);
                }

                return false;
            }

            

            /// <summary>
            /// Editing data codes needs both the general property SmartReport_AllowDataCodeEdit and
            /// the task permission SmartReportDataCodeEdit; the property is checked first and
            /// defaults to false.
            /// </summary>
            public static bool gbAllowDataCodeEdit(ClientInfo oClientInfo)
            {
                if (dorrador.Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SmartReport_AllowDataCodeEdit", false) == false)
                    return false;

                return dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SmartReportDataCodeEdit");
            }

            public static bool gbIsAdminUser(ClientInfo oClientInfo)
            {
                return Sys.Permissions.Permissions.gbIsAdminUser(oClientInfo);
            }

            /// <summary>
            /// A report is a standard report when its ID is listed in tdStandardSmartReports;
            /// gbEditable refuses to edit such reports.
            /// </summary>
            public static bool gbIsStandardReport(Sys.Data.ClientInfo oClientInfo, int lReportID)
            {
                return Data.DataMethods.gbDBExistsPQ(oClientInfo, "ReportID", "tdStandardSmartReports", "ReportID=@ReportID",
                                                    new QueryParams("ReportID", lReportID), PublicEnums.wfEnumDataSources.wfDataSourceData);
            }

            /// <summary>
            /// Owner '*' marks a report as public.
            /// </summary>
            public static bool gbIsReportPublic(ClientInfo oClientInfo, int lReportID)
            {
                return  (Data.DataMethods.gsGetDBValuePQ(oClientInfo, "Owner", "tdSMartReports", "ReportID=@ReportID",
                                                    new QueryParams("ReportID", lReportID), "", PublicEnums.wfEnumDataSources.wfDataSourceData) == "*");
            }

            /// <summary>
            /// Compares the stored Owner with sUser, or with the current user when sUser is empty,
            /// using C#'s ordinal, case-sensitive string equality.
            /// </summary>
            public static bool gbIsReportOwner(Sys.Data.ClientInfo oClientInfo, int lReportID, string sUser = "")
            {
                QueryParams oParams = new QueryParams("ReportID", lReportID);

                var sUserValue = Data.DataMethods.gsGetDBValuePQ(oClientInfo, "Owner", "tdSMartReports", "ReportID=@ReportID", oParams, "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (!string.IsNullOrEmpty(sUser))
                    return sUserValue == sUser;

                return sUserValue == oClientInfo.oClientProperties.sCurrentUser;
            }
        }
        #endregion


    }


}
