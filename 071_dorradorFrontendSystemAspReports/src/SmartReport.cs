/*
 * Builds a complete report as HTML from the sections, fields, formats and show conditions stored
 * for a report ID, and can also produce a PDF or a server print from that HTML. bInitReport must
 * run first: it reads the report row, then loads sections, page settings, show conditions and
 * formats, and every later call reads that state. gsGetHTML resets the page list and lets
 * mGenerateReportPages lay the report out. Layout runs through first-page headers, then each
 * position container's heads, records, group headers and group footers, and ends with the
 * last-page footers. It tracks the remaining page height in millimetres and closes one page and
 * opens the next whenever a section does not fit. Finished pages get their page number, are
 * joined, get report-wide placeholders replaced, and are passed through after-events whose
 * handlers may rewrite the HTML. Outside design mode a parallel HTML table for Excel is collected
 * and stored as a client value keyed by the report ID.
 */
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Print.PdfDocument;
using static dorrador.FrontendSystem.AspReports.SmartReportTools;
using System;
using System.Collections.Generic;
using System.Linq;

namespace dorrador.FrontendSystem.AspReports
{
    /// <summary>
    /// Klasse zur Verwaltung der gesamten Reportparameter und Reportbestandteile. 
    /// </summary>
    /// <remarks>  Aus einer Instanz dieser Klasse lässt sich direkt der HTML erzeugen, welcher einen Bericht in Abhängigkeit dieser Instanz darstellt.
    /// </remarks>
    public class SmartReport
    {
        #region Konstruktor

        /// <summary>
        /// The instance holds no usable state until bInitReport returns true, because most members
        /// read oClientInfo, oPageSettings or the section list that it fills.
        /// </summary>
        public SmartReport()
        {
        }

        #endregion

        #region interne Felder

        /// <summary>
        /// Client context set by bInitReport; every query, translation, permission check and event
        /// in this class goes through it.
        /// </summary>
        private ClientInfo moClientInfo;
        /// <summary>
        /// ID of the report whose rows are loaded; it also keys the stored Excel client value and
        /// the raised events.
        /// </summary>
        private int mlReportID;
        /// <summary>
        /// Sections whose own bInit succeeded in mInitSections; layout searches it by parent
        /// section ID and section type.
        /// </summary>
        private List<ReportSection> mReportSections;
        /// <summary>
        /// Aggregation infos of the position container currently being laid out;
        /// mGenerateReportPages replaces the list for each container.
        /// </summary>
        private List<SectionAggregationInfo> moAggregationInfos;
        /// <summary>
        /// Pages built by the most recent gsGetHTML call, in creation order; each call starts with
        /// a new list.
        /// </summary>
        private List<SmartReportPage> mReportPages;
        /// <summary>
        /// Show conditions of this report and of referenced reports, kept unique by condition ID;
        /// the list is created on first use in mInitShowCondition.
        /// </summary>
        private List<ReportShowCondition> mReportShowConditions;
        /// <summary>
        /// Cache of resolved report-wide placeholder values, so each database or property lookup
        /// runs at most once per instance.
        /// </summary>
        private Dictionary<string, string> moDataPlaceholderValues;
        /// <summary>
        /// Maps a format ID to its CSS class name; key 0 always maps to an empty name, and names of
        /// formats from other reports carry a "srClass-&lt;ReportID&gt;-" prefix.
        /// </summary>
        private Dictionary<int, string> moReportFormats;
        /// <summary>
        /// Maps a format ID to the ID of the other report it was loaded for; it holds entries only
        /// for formats loaded through a referenced report.
        /// </summary>
        private Dictionary<int, int> moReferencedReportFormats;
        /// <summary>
        /// Page height in millimetres from the report row; all page-fit arithmetic subtracts from
        /// this value.
        /// </summary>
        private decimal mcReportHeightInMM;
        /// <summary>
        /// Page width in millimetres from the report row; the page div and the design-mode page
        /// label use it.
        /// </summary>
        private decimal mcReportWidthInMM;
        /// <summary>
        /// Default format ID read from the report row and exposed through DefaultFormatID.
        /// </summary>
        private int mlDefaultFormatID;
        private string msReportDesc;
        private string msReportName;
        /// <summary>
        /// Page selection read from the report row; gsGetHTML prints only page 1 when it is 1,
        /// skips page 1 when it is 2, and prints all pages for any other value.
        /// </summary>
        private int mlPrintPages;
        /// <summary>
        /// Explicit print language; when null or empty, sPrintLanguage falls back to the client's
        /// current language.
        /// </summary>
        private string msPrintLanguage;
        private bool mbDesignMode;
        /// <summary>
        /// Language selection flag from the report row, exposed as bLanguageSelection.
        /// </summary>
        private bool mbLanguageSelection;
        /// <summary>
        /// Excel HTML buffer; bInitReport creates it only when design mode is off, and every append
        /// to it checks the same flag.
        /// </summary>
        private FastString mosExcel;
        /// <summary>
        /// Main data, loaded lazily by the rsMainData getter from the section flagged as main data
        /// source.
        /// </summary>
        private Recordset mrsMainData;
        /// <summary>
        /// One-record copy of the main data, built on first access; it stays null while there is no
        /// main data.
        /// </summary>
        private Recordset mrsMainDataFirstRecord;

        /// <summary>
        /// Row limit passed to every section data load; 0 or less means all rows.
        /// </summary>
        private int mlPreviewDataRows = 0;
        /// <summary>
        /// Number of the page currently being filled; mGenerateReportPages resets it to 1, and each
        /// mCloseAndOpenPage call raises it by one.
        /// </summary>
        private int mlCurrentPageNumber = 1;
        /// <summary>
        /// Created on first access of oUserParams; mClosePage reads the OrderCarrierText and
        /// OrderCarrier properties from it.
        /// </summary>
        private DynamicObject moUserParams = null;
        #endregion

        #region interne Properties

        /// <summary>
        /// Remaining height that a page-break condition sees; mbDrawDynSection sets it just before
        /// calling gbCheck, already reduced by the section's own height where that height has not
        /// yet been consumed.
        /// </summary>
        internal decimal cTempAvailibleHeightInMM;

        /// <summary>
        /// Remaining height on the current page during layout, backed by cAvailibleHeightInMM.
        /// </summary>
        internal decimal AvailibleHeightInMM
        {
            get
            {
                return cAvailibleHeightInMM;
            }
        }

        #endregion

        #region öffentliche Properties

        /// <summary>
        /// Page selection mode from the report row; see mlPrintPages for how gsGetHTML applies it.
        /// </summary>
        public int PrintPages { get { return mlPrintPages; } }
        /// <summary>
        /// Page currently being filled during layout, and the last page number once layout is
        /// complete.
        /// </summary>
        public int CurrentPageNumber { get { return mlCurrentPageNumber; } }

        /// <summary>
        /// Page margins, colours and font; mInitPageSettings replaces it, and every border property
        /// below dereferences it, so those properties only work after bInitReport.
        /// </summary>
        public PageSettings oPageSettings { get; set; }

        /// <summary>
        /// Page headers, page footers, first-page headers and last-page footers evaluate show
        /// conditions and draw against this first record.
        /// </summary>
        public Recordset rsMainDataFirstRecord
        {
            get
            {
                // If rsMainData yields no data, the copy is not made and the attempt repeats on
                // the next access.
                if (mrsMainDataFirstRecord == null)
                {
                    if (rsMainData != null)
                        mrsMainDataFirstRecord = Sys.Data.DataTools.grsCopyRecordset(rsMainData, 0, 1);
                }

                return mrsMainDataFirstRecord;
            }
        }

        /// <summary>
        /// Loaded on first access; when no section is flagged as main data source the field stays
        /// null and every access retries the load.
        /// </summary>
        public Recordset rsMainData
        {
            get
            {
                if (mrsMainData == null)
                {
                    mLoadMainDataSource();
                }
                return mrsMainData;
            }
        }

        /// <summary>
        /// Design mode adds page labels, border bands, page-break markers and error divs, and it
        /// suppresses the Excel buffer and the ReportPrint event.
        /// </summary>
        public bool bDesignMode { get { return mbDesignMode; } set { mbDesignMode = value; } }

        /// <summary>
        /// Excel HTML collected during layout; it is null when the report was initialised in design
        /// mode.
        /// </summary>
        public FastString osExcel { get { return mosExcel; } }

        /// <summary>
        /// Aktuelle Report-Höhe in MM
        /// </summary>
        public decimal ReportHeightInMM { get { return mcReportHeightInMM; } }

        /// <summary>
        ///  Reporthöhe unter Berücksichtigung der Ränder
        /// </summary>
        public decimal ReportNetHeightInMM { get { return mcReportHeightInMM - (oPageSettings.cBorderBottom + oPageSettings.cBorderTop); } }


        /// <summary>
        /// Report-Breite in MM
        /// </summary>
        public decimal ReportWidthtInMM { get { return mcReportWidthInMM; } }

        /// <summary>
        ///  Reportbreite unter Berücksichtigung der Ränder
        /// </summary>
        public decimal ReportNetWidthInMM { get { return mcReportWidthInMM - (oPageSettings.cBorderLeft + oPageSettings.cBorderRight); } }

        /// <summary>
        /// The four border accessors read oPageSettings directly and depend on mInitPageSettings
        /// having run.
        /// </summary>
        public decimal ReportBorderRightInMM { get { return oPageSettings.cBorderRight; } }
        public decimal ReportBorderLeftInMM { get { return oPageSettings.cBorderLeft; } }
        public decimal ReportBorderTopInMM { get { return oPageSettings.cBorderTop; } }
        public decimal ReportBorderBottomInMM { get { return oPageSettings.cBorderBottom; } }

        /// <summary> 
        /// Der Name des Berichts aus der Datenbank (tdSmartReports)
        /// </summary>
        public string sReportName { get { return msReportName; } }

        /// <summary>
        /// Die Beschreibung des Berichts aus der Datenbank (tdSmartReports) 
        /// </summary>
        public string sReportDesc { get { return msReportDesc; } }

        /// <summary> Die erzeugten Reportseiten.
        /// </summary>
        public List<SmartReportPage> ReportPages { get { return mReportPages; } }

        /// <summary>
        /// Liefert eine Referenz auf das Info-Objekt für den Kundenkontext
        /// </summary>
        public ClientInfo oClientInfo { get { return moClientInfo; } }

        /// <summary>
        /// Default format ID as read by bInitReport.
        /// </summary>
        public int DefaultFormatID { get { return mlDefaultFormatID; } }

        /// <summary>
        /// Report ID given to bInitReport.
        /// </summary>
        public int lReportID { get { return mlReportID; } }

        /// <summary>
        /// Language selection flag as read by bInitReport.
        /// </summary>
        public bool bLanguageSelection { get { return mbLanguageSelection; } }

        /// <summary>
        /// Returns the explicit print language, or the client's current language when none was set.
        /// </summary>
        public string sPrintLanguage
        {
            get
            {
                if (string.IsNullOrEmpty(msPrintLanguage))
                    return oClientInfo.oClientProperties.sCurrentLanguage;
                else
                    return msPrintLanguage;
            }
            set
            {
                msPrintLanguage = value;
            }
        }

        /// <summary>
        /// Wenn größer 0 werden so viele Datenzeilen im RecordSet verwendet - sonst alle
        /// </summary>
        public int PreviewDataRowCount { get { return mlPreviewDataRows; } set { mlPreviewDataRows = value; } }

        /// <summary>
        /// Format ID to CSS class name, filled by mInitReportFormats for this report and for
        /// referenced reports.
        /// </summary>
        public Dictionary<int, string> ReportFormats { get { return moReportFormats; } }

        /// <summary>
        /// All initialised sections; it is null before bInitReport.
        /// </summary>
        public List<ReportSection> ReportSections { get { return mReportSections; } }

        /// <summary>
        /// Show conditions looked up by condition ID for section page breaks.
        /// </summary>
        public List<ReportShowCondition> ReportShowConditions { get { return mReportShowConditions; } }

        /// <summary>
        /// True when at least one section is flagged as main data source; it requires the section
        /// list from bInitReport.
        /// </summary>
        public bool HasMainDataSource { get { return ReportSections.Any(x => x.bIsMainDataSource); } }

        /// <summary>
        /// Created on first access, so callers can set properties such as OrderCarrierText before
        /// calling gsGetHTML.
        /// </summary>
        public DynamicObject oUserParams {
            get 
            {
                if (moUserParams == null)
                    moUserParams = new DynamicObject();
                return moUserParams;
            } 
        }

        /// <summary>
        /// When true, this report's own format names get the "srClass-&lt;ID&gt;-" prefix and
        /// msGetHTMLStart also writes their ID-based CSS class; names are built in
        /// mInitReportFormats, so the flag must be set before bInitReport.
        /// </summary>
        public bool bFormatNamesWithReportID { get; set; }

        public bool bUseDesignerDataSourceParams { get; set; }

        public bool bDontAddDummyRecordSetValues { get; set; }

        /// <summary>
        /// When true, page-break conditions are ignored, so a section whose break depends on a
        /// condition ID never forces a break.
        /// </summary>
        public bool bNoShowConditions { get; set; }

        public bool bCallFromWebportal { get; set; }

        #endregion

        #region öffentliche Methoden

        #region Init && Create HTML




        /// <summary>
        /// Initialisiert die Grundlegenden Elemente der Berichts-Klasse.
        /// </summary>
        /// <param name="oClientInfo">Referenz auf die Erstellung des Reports (gehört zum Bericht)</param>
        /// <param name="lReportID">Berichts-ID des Berichts, für den eine Instanz erstellt werden soll. (Alle Daten des Berichts werden aus den Datenbank-Tabellen tdSmartReports und tdSmartReportSections gelesen. </param>
        public Boolean bInitReport(ClientInfo oClientInfo, int lReportID)
        {

            // Same as the full overload with design mode off and no explicit print language.
            return bInitReport(oClientInfo, lReportID, false);
        }


        /// <summary>
        /// Initialisiert die Grundlegenden Elemente der Berichts-Klasse.
        /// </summary>
        /// <param name="oClientInfo">Referenz auf die Erstellung des Reports (gehört zum Bericht)</param>
        /// <param name="lReportID">Berichts-ID des Berichts, für den eine Instanz erstellt werden soll. (Alle Daten des Berichts werden aus den Datenbank-Tabellen tdSmartReports und tdSmartReportSections gelesen. </param>
        public Boolean bInitReport(ClientInfo oClientInfo, int lReportID, bool bDesignMode)
        {
            // Passes an empty language, so sPrintLanguage later falls back to the client's current
            // language.
            return bInitReport(oClientInfo, lReportID, bDesignMode, string.Empty);
        }

        /// <summary>
        /// Initialisiert die Grundlegenden Elemente der Berichts-Klasse.
        /// </summary>
        /// <param name="oClientInfo">Referenz auf die Erstellung des Reports (gehört zum Bericht)</param>
        /// <param name="lReportID">Berichts-ID des Berichts, für den eine Instanz erstellt werden soll. (Alle Daten des Berichts werden aus den Datenbank-Tabellen tdSmartReports und tdSmartReportSections gelesen. </param>
        /// <param name="bDesignMode">Zeigt an, ob der Bericht für die Vorschau eines Berichtsdesigners geöffent wird</param>
        /// <param name="sPrintLanguage">Kürzel-Code der Sprache in der gedruckt werden soll.</param>
        public Boolean bInitReport(ClientInfo oClientInfo, int lReportID, Boolean bDesignMode, string sPrintLanguage)
        {
            // These fields are set before any query because the init helpers below read lReportID
            // and oClientInfo through the properties.
            mbDesignMode = bDesignMode;

            mlReportID = lReportID;
            msPrintLanguage = sPrintLanguage;
            moClientInfo = oClientInfo;

            // The report ID goes in as a query parameter rather than into the WHERE text.
            QueryParams oParams = new QueryParams();
            oParams.AddParam("ReportID", lReportID);

            // The column indexes read below follow the order of this select list, so changing the
            // list means renumbering the indexes.
            FastRecordset ofrsReport = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, $"ReportDesc,ReportWidth,ReportHeight,DefaultFormat,LanguageSelection,ReportName,PrintPages", "tdSmartReports", "ReportID=@ReportID", oParams, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            // With no report row, false is returned after the ID, language and client fields were
            // set, and no sections, settings, conditions or formats are loaded.
            if (ofrsReport.EOF)
                return false;

            // Index 2 is ReportHeight, 1 ReportWidth, 0 ReportDesc, 3 DefaultFormat, 4
            // LanguageSelection, 5 ReportName and 6 PrintPages.
            mcReportHeightInMM = ofrsReport[2].cValue;
            mcReportWidthInMM = ofrsReport[1].cValue;
            msReportDesc = ofrsReport[0].sValue;
            mlDefaultFormatID = ofrsReport[3].lValue;
            mbLanguageSelection = ofrsReport[4].bValue;
            msReportName = ofrsReport[5].sValue;
            mlPrintPages = ofrsReport[6].lValue;

            // Sections are loaded first because mInitReferenceSectionItems searches ReportSections
            // for reference GUIDs.
            mInitSections();

            mInitPageSettings();

            mInitShowConditions();

            // This report's formats are loaded before referenced ones; for any format ID the first
            // name stored in ReportFormats is kept.
            mInitReportFormats();

            mInitReferenceSectionItems();

            // The calculation log for field splitting is written only when this general property
            // is set; it defaults to false.
            bWritePerformanceLog = GeneralProperties.gbGetGeneralProperty(oClientInfo, "WriteSmartReportCalcLog", false, 0, 0);

            // The Excel buffer exists only outside design mode, matching the checks in
            // mDarwHTMLStart, mDrawHTMLEnd and gsGetHTML.
            if (!this.bDesignMode)
                mosExcel = new FastString();

            return true;
        }

        /// <summary>
        /// Finds the reports that own the sections referenced by GUID and loads their show
        /// conditions and formats into this instance's lists, next to this report's own.
        /// </summary>
        private void mInitReferenceSectionItems()
        {
            // Only sections with a non-empty reference GUID are considered; with none, no query is
            // run.
            List<ReportSection> oReference = ReportSections.FindAll(x => !string.IsNullOrEmpty(x.sReferenceGUID));

            if (oReference.Count == 0)
                return;

            // Builds the IN list from each GUID passed through gs2Sql and joined by commas;
            // Aggregate without a seed would throw on an empty list, which the count check above
            // rules out.
            string sGUIDs = oReference.Select(x => x.sReferenceGUID.gs2Sql()).Aggregate((a, b) => a + "," + b);

            // One row comes back per matching section, so a referenced report can appear several
            // times; the duplicate checks in mInitShowCondition and mInitReportFormats keep
            // repeated loads from adding twice.
            FastRecordset ofrsRef = DataMethods.gfrsGetFastRecordset(oClientInfo, "ReportID", "tdSmartREportSectionS", $"GUID IN ({sGUIDs})", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!ofrsRef.EOF)
            {
                // Rows that belong to this report are skipped, because its own conditions and
                // formats were already loaded.
                if (ofrsRef[0].lValue != lReportID)
                {
                    mInitShowConditions(ofrsRef[0].lValue);
                    mInitReportFormats(ofrsRef[0].lValue);
                }
                ofrsRef.MoveNext();
            }
        }

        /// <summary>
        /// Diese Methode beginnt dem Zusammensetzen des gesamten Reports aus den einzelnen Elementen und gibt den gesamten Bericht als HTML zurück.
        /// </summary>
        public string gsGetHTML()
        {
            // Same as gsGetHTML(false): the ReportPrint event is raised unless the report is in
            // design mode.
            return gsGetHTML(false);
        }

        /// <summary>
        /// Checks permission, builds all pages, assembles the document, replaces placeholders and
        /// raises the after-events; bNoSysEvent suppresses only the ReportPrint event, not
        /// ReportPrintGetHTML.
        /// </summary>
        public string gsGetHTML(bool bNoSysEvent)
        {
            // Without read permission a translated message is returned in place of HTML, and no
            // pages are built and no events are raised.
            if (!SmartReportTools.Permissions.gbCheckPermission(oClientInfo, lReportID, SmartReportTools.Permissions.SmartReportPermissions.ReadPermission))
                return Dictionary.gsTranslate(oClientInfo, "Sie haben nicht die nötige Berechtigung um diesen Bericht zu drucken.");

            // The page list is recreated so that repeated calls do not add pages to an earlier
            // result.
            mReportPages = new List<SmartReportPage>();
            FastString osReport = new FastString();
            string sHTML = string.Empty;

            // The document head and the format CSS are written before any page; this call also
            // opens the Excel table.
            mDarwHTMLStart(osReport);
            mGenerateReportPages();

            foreach (SmartReportPage oReportPage in mReportPages)
            {
                // With PrintPages 2 the first page is skipped, and with 1 the loop stops after it;
                // for example three pages with PrintPages 2 yield pages 2 and 3.
                if (PrintPages == 2 && oReportPage.PageNumber == 1)
                    continue;

                // The page number is replaced per page before joining because each page carries
                // its own value; $MaxPageNumber$ stays until the whole document is done.
                mReplacePagePlaceholders(oReportPage);
                osReport.bAppend(oReportPage.Content);

                if (PrintPages == 1 && oReportPage.PageNumber == 1)
                    break;
            }

            ////bAppendErrorsToHTMLString
            if (bDesignMode)
            {
                // In design mode, each collected client error becomes an empty div whose title
                // holds the error text, all inside one hidden container.
                if (oClientInfo.oErrors.lCount() > 0)
                {
                    osReport.bAppend($"<div style=\"display: none;\" id=\"ReportErrors\">");
                    for (int i = 0; i <= oClientInfo.oErrors.lCount() - 1; i++)
                        osReport.bAppend($"<div title=\"{oClientInfo.oErrors.oItem(i).sText}\" class=\"DivReportEnginError\"></div>");
                    osReport.bAppend($"</div>");
                }
            }

            // The body and html tags close only after all pages and error divs are in, and this
            // call also closes the Excel table.
            mDrawHTMLEnd(osReport);

            sHTML = osReport.sString;
            // Report placeholders are replaced once on the whole document; $MaxPageNumber$ becomes
            // ReportPages.Count, which still counts page 1 when PrintPages 2 left it out.
            mReplaceReportPlaceholders(ref sHTML);

            if (!bDesignMode)
            {
                // The Excel HTML gets the same report placeholders, while $PageNumber$ becomes "x"
                // since it is not split into pages; the result is stored as a client value named
                // after the report ID.
                string Value = osExcel.sString;
                mReplaceReportPlaceholders(ref Value);
                Value = Value.Replace("$PageNumber$", "x");
                ////@sample:C#:Schnittstellen\Setzen eines Client-Wertes
                ClientValues.gbSetClientValue(oClientInfo, "Report_HTML_SmartReport_" + lReportID.ToString(), Value);
                ////@sample:End
            }

            // Design mode turns the ReportPrint event off even when the caller allowed it; a
            // caller's true is never turned back to false.
            if (!bNoSysEvent)
                bNoSysEvent = bDesignMode;

            // ReportPrintGetHTML is raised on every call that passes the permission check, and a
            // handler can replace the HTML through the sHTML property; if the property is gone,
            // the result is an empty string.
            DynamicObject oEventData = new DynamicObject();
            oEventData.set_Prop("oReport", this);
            oEventData.set_Prop("sHTML", sHTML);
            ////@sample:C#:Schnittstellen\Aufruf AfterEvent-Event
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "SmartReports", "ReportPrintGetHTML", lReportID.ToString(), oEventData);
            ////@sample:End
            sHTML = oEventData.get_sProp("sHTML", "");

            // ReportPrint carries Type "HTML"; goGetPDF passes true here and raises ReportPrint
            // itself with Type "PDF", so one PDF print raises it once.
            if (!bNoSysEvent)
            {
                oEventData = new DynamicObject();
                oEventData.set_Prop("oReport", this);
                oEventData.set_Prop("oClientInfo", oClientInfo);
                oEventData.set_Prop("sHTML", sHTML);
                oEventData.set_Prop("Type", "HTML");

                ////@sample:C#:Schnittstellen\Aufruf AfterEvent-Event
                SysEvents.gbRaiseAfterEventObject(oClientInfo, "SmartReports", "ReportPrint", lReportID.ToString(), oEventData);
                ////@sample:End
            }

            // The split calculation log collected by mbDrawDynSection is written as a system event
            // when the general property enabled it.
            if (bWritePerformanceLog)
                oClientInfo.LogSysEvent("SmartReport Perfomance Log on PageBreaks:" + StringFunctions.vbCrLf() + StringFunctions.vbCrLf() + ofsFieldCalcLog.sString);

            // Outside design mode the client value "SmartReportPrintInProccess" is cleared after
            // the HTML is finished.
            if (!bDesignMode)
                ClientValues.gbClearClientValue(oClientInfo, "SmartReportPrintInProccess");

            return sHTML;
        }

        #region "PDF-Export"

        /// <summary>
        /// Builds the PDF with order type and order ID 0.
        /// </summary>
        public PDFDocument goGetPDF()
        {
            return goGetPDF(0, 0);
        }

        /// <summary>
        /// Builds the HTML without the HTML ReportPrint event, has the print tools render it into a
        /// PDF, then raises ReportPrint with the document and Type "PDF".
        /// </summary>
        public PDFDocument goGetPDF(int lOrderType, int lOrderID)
        {
            // true keeps gsGetHTML from raising ReportPrint, because this method raises it below
            // with the PDF attached.
            String sHMTL = gsGetHTML(true);


            // The print tools method is called by name through SmartReportFunctions, and its
            // result is cast to PDFDocument.
            PDFDocument oDocument = (PDFDocument)SmartReportFunctions.goCallPrintTools("goGetSmartReportPDF", oClientInfo, sHMTL, lReportID,
                                                                                      lOrderType, lOrderID);

            var oEventData = new DynamicObject();
            oEventData.set_Prop("oReport", this);
            oEventData.set_Prop("oClientInfo", oClientInfo);
            oEventData.set_Prop("oPDF", oDocument);
            oEventData.set_Prop("sHTML", sHMTL);
            oEventData.set_Prop("Type", "PDF");


            ////@sample:C#:Schnittstellen\Rückgabe von Daten aus Aufrufen des AfterEvent-Events und der Methode RaiseAfterEventObject
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "SmartReports", "ReportPrint", lReportID.ToString(), oEventData);
            ////@sample:End

            return oDocument;
        }

        #endregion

        /// <summary>
        /// Diese Methode erzeugt einen Serverdruck auf Basis der in der Instanz enthaltenen Reportdaten. 
        /// </summary>
        public String gsServerPrint()
        {
            // Server print with order type and order ID 0.
            return gsServerPrint(0, 0);
        }

        /// <summary>
        /// Builds the HTML through gsGetHTML(), which raises ReportPrint with Type "HTML" unless in
        /// design mode, then passes it to the print tools by method name and returns their string
        /// result.
        /// </summary>
        public String gsServerPrint(int lOrderType, int lOrderID)
        {
            //jetzt wird der druck veranlasst
            return (string)SmartReportFunctions.goCallPrintTools("gsCreateServerPrintSmartReport", oClientInfo, lReportID, gsGetHTML(), lOrderType, lOrderID);
        }

        #endregion

        #endregion



        #region private Methoden

        #region Reportgenerierung

        /// <summary>
        /// Starts a page: it clears the buffer, creates the page object, writes the page start, and
        /// draws page headers downward from the top border and page footers upward from the bottom
        /// border. With top border 10, headers 20, footers 15 and bottom border 10, cNewTop becomes
        /// 30 and cUsedHeight 55; callers then take 297 - 55 = 242 mm as available on a 297 mm
        /// page.
        /// </summary>
        private void mOpenPage(ref FastString osPageContent, ref SmartReportPage oReportingPage, int lPageNumber, ref decimal cUsedHeight, ref decimal cNewTop)
        {
            osPageContent.bClear();
            oReportingPage = new SmartReportPage(lPageNumber);

            decimal cTopInMM = ReportBorderTopInMM;

            mDrawPageStart(ref osPageContent, lPageNumber);

            // Headers are drawn stacked from the top border, and their total height moves the
            // first free top down.
            cTopInMM += mcDrawFooterOrHeaderSections(ref osPageContent, false, cTopInMM);

            // The body of the page starts right below the headers; footer heights must not move
            // it.
            cNewTop = cTopInMM;
            // Footers are positioned from the page bottom inside the helper, so only their total
            // height is added here to count them as used.
            cTopInMM += mcDrawFooterOrHeaderSections(ref osPageContent, true);

            cUsedHeight = cTopInMM + ReportBorderBottomInMM;
        }

        /// <summary>
        /// Schließt die Seite und fügt sie der ReportPageList hinzu
        /// </summary>
        private void mClosePage(ref FastString osReport, ref SmartReportPage oReportPage)
        {
            // Closes the page div and then resolves the carrier placeholders on the finished page
            // text, before the page is stored.
            mDrawPageEnd(ref osReport);
            string sReport = osReport.sString;

            // The loop is capped at 100 passes; each pass in the empty-value branch removes one
            // occurrence.
            int sec = 0;
            while (sReport.Contains("$OrderCarrierText$") && sec < 100)
            {
                sec++;

                // With no OrderCarrierText value, the text node holding the placeholder is cut out
                // between the preceding '>' and the next '<'; for example "<span>Carrier:
                // $OrderCarrierText$</span>" becomes "<span></span>".
                if (string.IsNullOrWhiteSpace(oUserParams.get_sProp("OrderCarrierText", "")))
                {
                    int idxStart = sReport.IndexOf("$OrderCarrierText$");

                    int idxStartField = sReport.Substring(0, idxStart).LastIndexOf('>') + 1;
                    int idxEndField = sReport.IndexOf('<', idxStartField);

                    // Everything up to the node start and everything from the closing tag onward
                    // is kept, so the surrounding element stays in place.
                    sReport = sReport.Substring(0, idxStartField) + sReport.Substring(idxEndField);
                }
                else
                    sReport = sReport.Replace("$OrderCarrierText$", oUserParams.get_sProp("OrderCarrierText", ""));
            }

            // The counter is reset so that OrderCarrier gets its own budget of 100 passes.
            sec = 0;
            while (sReport.Contains("$OrderCarrier$") && sec < 100)
            {
                sec++;

                // The same removal applies when OrderCarrier is empty as a string; otherwise its
                // value is read as a decimal, defaulting to 0, and formatted with two decimals,
                // and every occurrence is replaced in one pass.
                if (string.IsNullOrWhiteSpace(oUserParams.get_sProp("OrderCarrier", "")))
                {
                    int idxStart = sReport.IndexOf("$OrderCarrier$");

                    int idxStartField = sReport.Substring(0, idxStart).LastIndexOf('>') + 1;
                    int idxEndField = sReport.IndexOf('<', idxStartField);

                    sReport = sReport.Substring(0, idxStartField) + sReport.Substring(idxEndField);
                }
                else
                    sReport = sReport.Replace("$OrderCarrier$", oUserParams["OrderCarrier", 0m].gsFormatNumber(2));
            }

            // The finished text is stored on the page, and the page is appended, so ReportPages
            // follows page creation order.
            oReportPage.SetContent(sReport);
            mReportPages.Add(oReportPage);
        }

        /// <summary>
        /// Closes the current page, raises the page number passed by reference (callers pass
        /// mlCurrentPageNumber) and opens the next page; callers must then recompute the available
        /// height from cUsedHeight.
        /// </summary>
        private void mCloseAndOpenPage(ref FastString osReport, ref SmartReportPage oReportPage, ref int lPageNumber, ref decimal cUsedHeight, ref decimal cNewTop)
        {
            mClosePage(ref osReport, ref oReportPage);
            lPageNumber++;
            mOpenPage(ref osReport, ref oReportPage, lPageNumber, ref cUsedHeight, ref cNewTop);
        }

        /// <summary>
        /// Loads the main data from the first section flagged as main data source, limited to
        /// PreviewDataRowCount rows; with no such section the field stays null.
        /// </summary>
        private void mLoadMainDataSource()
        {
            if (!HasMainDataSource)
                return;

            ReportSection oMainDataSourceSection = ReportSections.Find(x => x.bIsMainDataSource);
            mrsMainData = oMainDataSourceSection.grsGetData(PreviewDataRowCount);
        }

        /// <summary>
        /// Draws one data-bound section at cNewTopInMM and updates the available height and top. A
        /// position section that does not fit is split across pages: the fields that fit are drawn
        /// now, content-split fields are cut, and the rest move to a new page through a recursive
        /// call with only those fields. After drawing, the section's page-break setting is
        /// evaluated. oFields defaults to all fields of the section.
        /// </summary>
        private bool mbDrawDynSection(ref FastString osContent, ReportSection oSection, Recordset rsData, DynamicObject oDynAggregatedValues, 
                                      ref decimal cAvailableHeightInMM, ref decimal cNewTopInMM, ref decimal cUsedHeightInMM, ref SmartReportPage oReportPage, 
                                      List<ReportField> oFields = null)
        {
            // A null section draws nothing and is the only case that returns false.
            if (oSection == null)
                return false;

            if (oFields == null)
                oFields = oSection.oFields;

            Boolean bInsertPageBreak = false;
            // Splitting applies only outside design mode, to Position sections with field
            // splitting enabled, when the section is taller than the remaining space or has a
            // field that forces a page break.
            if (!bDesignMode && oSection.SectionType == wfReportSectionTypes.Position && oSection.bFieldSplitting
                    && (oSection.cCalculatedSectionHeight > cAvailableHeightInMM || oSection.bFieldWithForcedPageBreak))
            {
                // The remaining height is kept in a snapshot because cAvailableHeightInMM is
                // reassigned by reference once a new page is opened.
                decimal cActAvailableHeight = cAvailableHeightInMM;

                // Starts as all fields and loses each one drawn on this page; what is left is
                // carried to the next page.
                List<ReportField> oOverwriteFields = new List<ReportField>();
                oOverwriteFields.AddRange(oFields);
                // A field fits when its calculated bottom lies within the remaining height minus
                // the section's bottom whitespace; with 50 mm left and 2 mm whitespace, bottoms up
                // to 48 mm fit.
                List<ReportField> oDrawThisFields = oFields.FindAll(f => f.cGetCalculatedBottom() <= cActAvailableHeight - oSection.mcGetSectionBottomWhitespace());
                List<ReportField> oRestoredFields = oFields.FindAll(f => f.cGetCalculatedBottom() <= cActAvailableHeight - oSection.mcGetSectionBottomWhitespace());
                foreach (ReportField oField in oDrawThisFields)
                {
                    oOverwriteFields.Remove(oField);
                }

                // Fields that start on this page but end past the limit, and whose show condition
                // holds, are the candidates for cutting or for a forced height on this page.
                List<ReportField> oFirstPageFieldsList = oFields.FindAll(f => f.cGetCalculatedBottom() > cActAvailableHeight - oSection.mcGetSectionBottomWhitespace()
                                                                             && f.cCalculatedTop < cActAvailableHeight
                                                                             && f.gbCheckShowCondition(rsData, oDynAggregatedValues));


                // Visible fields starting on this page whose HTML contains a forced page break.
                List<ReportField> oWithPageBreakFields = oFields.FindAll(f => f.bHTMLContainsForcePageBreak && f.cCalculatedTop < cActAvailableHeight && f.gbCheckShowCondition(rsData, oDynAggregatedValues));

                if (oWithPageBreakFields.Count > 0)
                {
                    // The topmost breaking field by cTop decides the break: it stays in the
                    // first-page candidates and is also carried over, and every field below it
                    // moves wholly to the next page.
                    ReportField oForcePageBreakField = oWithPageBreakFields.OrderBy(x => x.cTop).First();

                    if (oForcePageBreakField != null)
                    {
                        if (!oFirstPageFieldsList.Contains(oForcePageBreakField))
                            oFirstPageFieldsList.Add(oForcePageBreakField);

                        if (!oOverwriteFields.Contains(oForcePageBreakField))
                            oOverwriteFields.Add(oForcePageBreakField);

                        if (oRestoredFields.Contains(oForcePageBreakField))
                            oRestoredFields.Remove(oForcePageBreakField);

                        if (oDrawThisFields.Contains(oForcePageBreakField))
                            oDrawThisFields.Remove(oForcePageBreakField);

                        // Fields with a larger cTop than the break field are taken out of every
                        // list drawn on this page and added to the carried-over list.
                        foreach (ReportField oField in oFields.FindAll(x => x.cTop > oForcePageBreakField.cTop))
                        {
                            if (!oOverwriteFields.Contains(oField))
                                oOverwriteFields.Add(oField);

                            if (oFirstPageFieldsList.Contains(oField))
                                oFirstPageFieldsList.Remove(oField);

                            if (oRestoredFields.Contains(oField))
                                oRestoredFields.Remove(oField);

                            if (oDrawThisFields.Contains(oField))
                                oDrawThisFields.Remove(oField);
                        }
                    }
                }

                // Each time a field straddles a page end, its counter goes up; a field seen here
                // more than once is later given a forced height instead of moving on again.
                foreach (ReportField oField in oFirstPageFieldsList)
                    oField.lLengthZeroCounter += 1;

                // Only fields with the ContentSplit type have their content cut; other straddling
                // fields are either carried over or forced.
                List<ReportField> oSplitFieldList = oFirstPageFieldsList.FindAll(x => x.SplittingType == wfFieldSplittingType.ContentSplit);

                // Start time and the attempt counter feed the optional split calculation log.
                long nPerformanceLogTimer = DateTime.Now.Ticks;
                int nAttempts = 0;
                foreach (ReportField oTmpField in oSplitFieldList)
                {
                    // The field's full HTML is rendered and its inner content extracted, and the
                    // length of that content is the base for the cut.
                    String sHTML = oTmpField.gsGetFieldHTML(rsData, oDynAggregatedValues);

                    // The old start index correction is kept because the new start index is
                    // reduced by it after being advanced.
                    int oldLStartIndexCorrection = oTmpField.lStartIndexCorrection;
                    String sString = oTmpField.msGetFieldInnerHTML(sHTML);
                    String sPositionStyle = oTmpField.sPositionStyle;
                    int lMaxLength = sString.Length;
                    // The height offered is the remaining height minus whitespace and the field's
                    // top (the calculated top if positive, else cTop); with 50 left, 2 whitespace
                    // and top 10, that is 38 mm. The result is the number of characters that fit.
                    int lResult = oTmpField.mlCalcFieldLengthAndHeight(sString, 
                                                                        cAvailableHeightInMM - (oSection.mcGetSectionBottomWhitespace() + (oTmpField.cCalculatedTop > 0 ? oTmpField.cCalculatedTop : oTmpField.cTop)),
                                                                        ref nAttempts);
                    // When some content fits, the first lResult characters are drawn now through
                    // the override HTML, and lLength keeps the remainder; 1000 characters with 400
                    // fitting leave lLength 600 and move lStartIndex forward by 400.
                    if (lResult > 0)
                    {
                        lMaxLength -= lResult;
                        oTmpField.lLength = lMaxLength;

                        String sNewFieldString = oTmpField.msGetFieldSubstring(sString, 0, lResult);

                        String sNewHTML = oTmpField.msGetFieldDivTag(sHTML) + sNewFieldString + "</div>";
                        // The $FF$ marker is removed from the part drawn on this page.
                        sNewHTML = sNewHTML.Replace("$FF$", string.Empty);

                        // The drawn div gets the field's calculated height, and a fixed height if
                        // bForceHeight is set.
                        oTmpField.mReplaceHeight(ref sNewHTML, oTmpField.cCalculatedHeight, oTmpField.bForceHeight);

                        oTmpField.sOverrideFieldHTML = sNewHTML;

                        oTmpField.lStartIndex += lResult;

                        oTmpField.lStartIndex -= oldLStartIndexCorrection;
                        oTmpField.lStartIndexCorrection = 0;

                        oDrawThisFields.Add(oTmpField);

                        // If nothing is left of the content, the field is not carried over and its
                        // split state is reset.
                        if (lMaxLength <= 0)
                        {
                            oOverwriteFields.Remove(oTmpField);
                            oTmpField.lStartIndex = 0;
                            oTmpField.lStartIndexCorrection = 0;
                            oTmpField.lLength = 0;
                        }
                    }
                }

                // One log entry per split pass lists the number of cut fields, the total attempts
                // and the elapsed milliseconds.
                if (bWritePerformanceLog)
                    ofsFieldCalcLog.bAppend("fields to calculate: " + oSplitFieldList.Count.ToString() + "" + StringFunctions.vbCrLf()
                                            + "total attempts for all fields: " + nAttempts.ToString() + "" + StringFunctions.vbCrLf()
                                            +  "time used: "+ new TimeSpan(DateTime.Now.Ticks - nPerformanceLogTimer).TotalMilliseconds.ToString("000,000.0000") + " ms" + StringFunctions.vbCrLf() + "" + StringFunctions.vbCrLf());


                // The loop walks backwards over oFirstPageFieldsList and removes each forced field
                // from oOverwriteFields by reference.
                for (int i = oFirstPageFieldsList.Count - 1; i >= 0; i += -1)
                {
                    // A field that straddled a page end more than once gets a forced height that
                    // fills the page down to the limit (with limit 50, whitespace 2 and top 10,
                    // that is 38 mm), is drawn here, is not carried over, and is reset below.
                    ReportField oField = oFirstPageFieldsList[i];
                    if (oField.lLengthZeroCounter > 1)
                    {
                        oField.cCalculatedHeight = cActAvailableHeight - (oSection.mcGetSectionBottomWhitespace() + (oField.cCalculatedTop > 0 ? oField.cCalculatedTop : oField.cTop));
                        oField.bForceHeight = true;
                        oDrawThisFields.Add(oField);
                        oOverwriteFields.Remove(oField);
                        oRestoredFields.Add(oField);
                    }
                }

                // The section takes the whole remaining height of this page and is drawn with only
                // the collected fields; bIncomplete marks that it continues on the next page.
                if (oDrawThisFields.Count > 0)
                {
                    oSection.cCalculatedSectionHeight = cActAvailableHeight;
                    oSection.bDraw(ref osContent, oDrawThisFields, cNewTopInMM, rsData, oDynAggregatedValues);
                    oSection.bIncomplete = true;

                    // Fields finished on this page get their split indexes cleared after drawing.
                    foreach (ReportField oField in oRestoredFields)
                    {
                        oField.lStartIndex = 0;
                        oField.lStartIndexCorrection = 0;
                        oField.lLength = 0;
                    }
                }

                // Carried-over fields go to a new page; the last position head of the same
                // container (highest lPosIndex) is drawn again at the top first.
                if (oOverwriteFields.Count > 0)
                {
                    mCloseAndOpenPage(ref osContent, ref oReportPage, ref mlCurrentPageNumber, ref cUsedHeightInMM, ref cNewTopInMM);
                    cAvailableHeightInMM = ReportHeightInMM - cUsedHeightInMM;

                    List<ReportSection> oHeads = ReportSections.FindAll(x => x.lParentSectionID == oSection.lParentSectionID
                                                                            && x.SectionType == wfReportSectionTypes.PositionHead);
                    if (oHeads.Count > 0)
                    {
                        ReportSection oTmpReportSection = oHeads.OrderBy(o => o.lPosIndex).Last();
                        oTmpReportSection.bDraw(ref osContent, cNewTopInMM, rsData, oDynAggregatedValues);
                        cAvailableHeightInMM = cAvailableHeightInMM - oTmpReportSection.cCalculatedSectionHeight;
                        cNewTopInMM = cNewTopInMM + oTmpReportSection.cCalculatedSectionHeight;
                    }

                    // The cut HTML drawn on the previous page is cleared so that it is not reused
                    // on the new page.
                    foreach (ReportField oField in oSplitFieldList)
                        oField.sOverrideFieldHTML = string.Empty;

                    // Carried fields are shifted up so the first one in list order starts at the
                    // section's smallest cTop; with that field at 60 and a minimum of 5, the shift
                    // is 55, and a field at 70 lands at 15.
                    decimal cTopToCalc = oOverwriteFields[0].cTop - oSection.oFields.Min(x => x.cTop);
                    foreach (ReportField oField in oOverwriteFields)
                    {
                        oField.cCalculatedTop = oField.cTop - cTopToCalc;

                        // A calculated top of 0 is turned into 0.0001 because 0 means "not set" in
                        // the top checks above, which would fall back to cTop.
                        if (oField.cCalculatedTop == 0)
                            oField.cCalculatedTop = 0.0001m;
                    }

                    // The section height is recalculated for the carried fields only, and the
                    // recursive call then decides whether they fit or split again.
                    oSection.gCalcSectionHeightInMM(rsData, oDynAggregatedValues, oOverwriteFields);

                    mbDrawDynSection(ref osContent, oSection, rsData, oDynAggregatedValues, ref cAvailableHeightInMM, ref cNewTopInMM, ref cUsedHeightInMM, ref oReportPage, oOverwriteFields);
                }
            }
            else
            {
                // Without splitting, all given fields are drawn at once, and every field's split
                // state, override HTML and calculated top are reset.
                oSection.bDraw(ref osContent, oFields, cNewTopInMM, rsData, oDynAggregatedValues);
                oSection.bIncomplete = false;

                foreach (ReportField oField in oFields)
                {
                    oField.sOverrideFieldHTML = string.Empty;
                    oField.lStartIndex = 0;
                    oField.lStartIndexCorrection = 0;
                    oField.lLength = 0;
                    oField.cCalculatedTop = 0;
                }
            }

            // A page-break section with condition ID 0 always breaks; otherwise the condition is
            // looked up, and a missing condition or bNoShowConditions means no break.
            if (oSection.bPageBreak)
            {
                if (oSection.lPageBreakConditionID == 0)
                {
                    bInsertPageBreak = true;
                }
                else
                {
                    ReportShowCondition oPBC = ReportShowConditions.Find(x => x.lConditionID == oSection.lPageBreakConditionID);
                    if (oPBC != null && !bNoShowConditions)
                    {
                        // For a Position section that is single-column, or multi-column whose
                        // height was used, its own height is subtracted first, so the condition
                        // sees the space left after this section.
                        cTempAvailibleHeightInMM = cAvailableHeightInMM;
                        if (oSection.SectionType == wfReportSectionTypes.Position)
                        {
                            if (oSection.lColumnCount <= 1 || (oSection.lColumnCount > 1 && oSection.bHeightWasUsed))
                                cTempAvailibleHeightInMM -= oSection.cCalculatedSectionHeight;
                        }

                        // The condition is checked with this section, the record and the
                        // aggregates, and the invert flag flips the result.
                        bInsertPageBreak = oPBC.gbCheck(null, oSection, rsData, oDynAggregatedValues);
                        if (oSection.bPageBreakConditionInvert)
                            bInsertPageBreak = !bInsertPageBreak;
                    }
                }
            }

            // Non-position sections, and position sections that break, move the top and reduce the
            // height here; a position section without a break leaves that to mGenerateReportPages
            // after the next record is read.
            if (!(oSection.SectionType == wfReportSectionTypes.Position) || (oSection.SectionType == wfReportSectionTypes.Position && bInsertPageBreak))
            {
                cAvailableHeightInMM = cAvailableHeightInMM - oSection.cCalculatedSectionHeight;
                cNewTopInMM = cNewTopInMM + oSection.cCalculatedSectionHeight;

                if (oSection.SectionType == wfReportSectionTypes.Position)
                    oSection.mResetDrawCount();
            }

            // A break uses up the rest of the page by setting the available height to 0, so the
            // next section opens a new page; design mode draws a titled marker over the gap.
            if (bInsertPageBreak && cAvailableHeightInMM > 0)
            {
                if (bDesignMode)
                    osContent.bAppend("<div class=\"ReportPageBreak\" title=\"Seitenumbruch durch Sektion: "
                                        + oSection.sSectionDesc + "\"style=\"width: " + ReportNetWidthInMM.gsToCm()
                                        + "; left:" + ReportBorderLeftInMM.gsToCm()
                                        + "; position: absolute; top: " + cNewTopInMM.gsToCm()
                                        + ";height: " + cAvailableHeightInMM.gsToCm() + ";\"></div>");

                cAvailableHeightInMM = 0.0m;
            }

            return true;
        }

        /// <summary>
        /// Draws a fixed-height section with the first main-data record at the given top, then
        /// reduces the height and moves the top by its fixed height; it always returns true.
        /// </summary>
        private Boolean mbDrawStaticSection(ref FastString osContent, ReportSection oSection, 
                                            ref decimal cAvailableHeightInMM, ref decimal cNewTopInMM)
        {
            oSection.bDraw(ref osContent, cNewTopInMM, rsMainDataFirstRecord);

            cAvailableHeightInMM = cAvailableHeightInMM - oSection.cSectionHeightInMM;
            cNewTopInMM = cNewTopInMM + oSection.cSectionHeightInMM;

            return true;
        }

        /// <summary>
        /// Lays out the whole report page by page: first-page headers, then for each position
        /// container its heads, its records with group headers, data sections and group footers,
        /// and finally the last-page footers, closing the page that remains open at the end.
        /// </summary>
        private void mGenerateReportPages()
        {
            FastString osReport = new FastString();
            // damit die EoBU etc auch berechnet werden können
            foreach (ReportSection oSection in SmartReportExtensions.goGetSections(ReportSections,  wfReportSectionTypes.PostionContainer, false).ToList())
                oSection.grsGetData(PreviewDataRowCount);

            // Used height and top are filled by mOpenPage; the remaining height lives in the
            // cAvailibleHeightInMM field and is recomputed after each page change.
            decimal cUsedHeightInMM = 0, cNewTopInMM = 0;
            Boolean bFirstSectionIsSmaller = true;

            SmartReportPage oReportPage = null;
            Boolean bHasSubtotal;
            // Page numbering restarts at 1 for each build.
            mlCurrentPageNumber = 1;
            mOpenPage(ref osReport, ref oReportPage, mlCurrentPageNumber, ref cUsedHeightInMM, ref cNewTopInMM);

            // Remaining height on the first page equals the page height minus headers, footers and
            // both borders.
            cAvailibleHeightInMM = ReportHeightInMM - cUsedHeightInMM;

            // Shown first-page headers are drawn in order, and one that does not fit moves to a
            // new page.
            var oFirstPagePositionSectionList = SmartReportExtensions.goGetSections(ReportSections, wfReportSectionTypes.FirstPageHeader, false);
            foreach (ReportSection oSection in oFirstPagePositionSectionList)
            {
                if (!oSection.gbCheckShowCondition(this.rsMainData, null))
                    continue;

                if (oSection.cSectionHeightInMM > cAvailibleHeightInMM)
                {
                    mCloseAndOpenPage(ref osReport, ref oReportPage, ref mlCurrentPageNumber, ref cUsedHeightInMM, ref cNewTopInMM);

                    cAvailibleHeightInMM = ReportHeightInMM - cUsedHeightInMM;
                }

                mbDrawStaticSection(ref osReport, oSection, ref cAvailibleHeightInMM, ref cNewTopInMM);
            }

            // Containers are processed in the order goGetSections returns them, each with its own
            // data and aggregation state.
            var oPositionContainerList = SmartReportExtensions.goGetSections(ReportSections, wfReportSectionTypes.PostionContainer, false).ToList();

            foreach (ReportSection oPositionContainer in oPositionContainerList)
            {
                ReportSection oPositionData;
                // Data is fetched per container with the preview row limit; a container whose show
                // condition fails for its data is skipped entirely.
                Recordset rsData = oPositionContainer.grsGetData(PreviewDataRowCount);

                if (!oPositionContainer.gbCheckShowCondition(rsData, null))
                    continue;

                bHasSubtotal = false;

                // Aggregation infos are created fresh for each container, one per child section.
                moAggregationInfos = moInitSectionAggregationInfos(oPositionContainer.lSectionID);

                // Only position heads with a group column act as group headers.
                List<PositionGroupInfo> oPositionGroups = moInitPositionGroupInfos(oPositionContainer.lSectionID);

                // Heads and feet of the container are sorted by goSortSections with opposite
                // flags.
                List<ReportSection> oPositionHeadList = SmartReportExtensions.goSortSections(ReportSections.FindAll(x => x.lParentSectionID == oPositionContainer.lSectionID
                                                                                                                      && x.SectionType == wfReportSectionTypes.PositionHead),
                                                                                                                false);
                // Only the first Position child of the container serves as its data section.
                oPositionData = ReportSections.Find(x => x.lParentSectionID == oPositionContainer.lSectionID && x.SectionType == wfReportSectionTypes.Position);
                List<ReportSection> oPositionFootList = SmartReportExtensions.goSortSections(ReportSections.FindAll(x => x.lParentSectionID == oPositionContainer.lSectionID
                                                                                                                      && x.SectionType == wfReportSectionTypes.PositionFoot), true);

                List<ReportSection> oOrderedFooterList = null;

                // Every head whose show condition holds for the current data is drawn before the
                // records and moves to a new page if needed.
                foreach (ReportSection oHead in oPositionHeadList.FindAll(x => x.gbCheckShowCondition(rsData, null)))
                {
                    if (cAvailibleHeightInMM < oHead.cSectionHeightInMM)
                    {
                        mCloseAndOpenPage(ref osReport, ref oReportPage, ref mlCurrentPageNumber, ref cUsedHeightInMM, ref cNewTopInMM);

                        cAvailibleHeightInMM = ReportHeightInMM - cUsedHeightInMM;
                    }

                    mbDrawDynSection(ref osReport, oHead, rsData, moGetSectionAggregatedValues(moAggregationInfos, oHead), 
                                     ref cAvailibleHeightInMM, ref cNewTopInMM, ref cUsedHeightInMM, ref oReportPage);
                }

                // With no data the container yields no records; in design mode a container that
                // names a data source logs the client errors and container details instead.
                if (rsData != null) ////'ret dieses Datensätze loopen
                {
                    // The group infos take in the first record before the loop so group changes
                    // can be detected from the start.
                    mHandleRSDataRecordChange(ref rsData, oPositionGroups, null);
                    while (!rsData.EOF)
                    {
                        if (oPositionData != null)
                        {
                            // The data section height is calculated for this record before any fit
                            // decision.
                            oPositionData.gCalcSectionHeightInMM(rsData, moGetSectionAggregatedValues(moAggregationInfos, oPositionData), oPositionData.oFields);

                            // This flag holds the data section's show condition for this record;
                            // when false, the record is neither drawn nor given height.
                            bFirstSectionIsSmaller = oPositionData.gbCheckShowCondition(rsData, moGetSectionAggregatedValues(moAggregationInfos, oPositionData));
                            ////'Hier die Gruppen einfügen
                            //'wir können nun nur noch die Gruppen einfügen, die sich aktuell geändert haben

                            foreach (PositionGroupInfo oGroupingInfo in oPositionGroups.FindAll(x => x.bGroupIsChanging).OrderBy(y => y.oHeader.lPosIndex)) ////'groupinfos werden nach PosIndex sortiert
                            {
                                //~ berechnungen für die Aggregation ab jetzt nur für die Daten einfließen lassen, die sich auch im Kopf bzw. Fuß befinden - für jede neue Gruppe muss die benutzte Summe/Durchschnitt etc in der Aggregationmap resettet werden 
                                //'Diese resetten
                                foreach (SectionAggregationInfo oAggInfo in moAggregationInfos.FindAll(x => x.oSection == oGroupingInfo.oHeader))
                                    oAggInfo.gResetAggregationInfos();

                                // The header's aggregates were just reset above, so a new group
                                // starts with fresh values.
                                if (oGroupingInfo.oHeader.gbCheckShowCondition(rsData, moGetSectionAggregatedValues(moAggregationInfos, oGroupingInfo.oHeader)))
                                {
                                    if (cAvailibleHeightInMM < oGroupingInfo.oHeader.cSectionHeightInMM)
                                    {
                                        mCloseAndOpenPage(ref osReport, ref oReportPage, ref mlCurrentPageNumber, ref cUsedHeightInMM, ref cNewTopInMM);
                                        cAvailibleHeightInMM = ReportHeightInMM - cUsedHeightInMM;
                                    }

                                    // For the last position head, the header and the first record
                                    // together must fit; with 20 mm left, an 8 mm header and a 15
                                    // mm record, 23 > 20 forces a new page.
                                    if (oGroupingInfo.oHeader == oPositionHeadList.Last())
                                    {
                                        if (oGroupingInfo.oHeader.cSectionHeightInMM > 0)
                                        {
                                            if (oGroupingInfo.oHeader.cSectionHeightInMM + oPositionData.cCalculatedSectionHeight > cAvailibleHeightInMM)
                                            {
                                                mCloseAndOpenPage(ref osReport, ref oReportPage, ref mlCurrentPageNumber, ref cUsedHeightInMM, ref cNewTopInMM);
                                                cAvailibleHeightInMM = ReportHeightInMM - cUsedHeightInMM;
                                            }
                                        }
                                    }
                                    mbDrawDynSection(ref osReport, oGroupingInfo.oHeader, rsData, moGetSectionAggregatedValues(moAggregationInfos, oGroupingInfo.oHeader), ref cAvailibleHeightInMM, ref cNewTopInMM, ref cUsedHeightInMM, ref oReportPage);
                                }
                                ////'Nun wird die Info resettet
                                oGroupingInfo.bGroupIsChanging = false;
                            }

                            // A record that does not fit gets a new page when in design mode or
                            // when the section cannot split, and the last position head is drawn
                            // again if shown; a splitting section outside design mode is handled
                            // inside mbDrawDynSection.
                            if (bFirstSectionIsSmaller)
                            {
                                if (cAvailibleHeightInMM < oPositionData.cCalculatedSectionHeight && (bDesignMode || (!bDesignMode && !oPositionData.bFieldSplitting)))
                                {
                                    mCloseAndOpenPage(ref osReport, ref oReportPage, ref mlCurrentPageNumber, ref cUsedHeightInMM, ref cNewTopInMM);
                                    cAvailibleHeightInMM = ReportHeightInMM - cUsedHeightInMM;

                                    if (oPositionHeadList.Count > 0)
                                    {
                                        if (oPositionHeadList.Last().gbCheckShowCondition(rsData, moGetSectionAggregatedValues(moAggregationInfos, oPositionHeadList.Last())))
                                        {
                                            mbDrawDynSection(ref osReport, oPositionHeadList.Last(), rsData, moGetSectionAggregatedValues(moAggregationInfos, oPositionHeadList.Last()), ref cAvailibleHeightInMM, ref cNewTopInMM, ref cUsedHeightInMM, ref oReportPage);
                                        }
                                    }
                                }
                            }

                            // A group change found after the previous record resets the data
                            // section's aggregates and draw count before this record is added.
                            if (bHasSubtotal)
                            {
                                moAggregationInfos.Find(x => x.oSection == oPositionData).gResetAggregationInfos();
                                oPositionData.mResetDrawCount();
                            }

                            // Aggregation infos take in the current record before drawing, so the
                            // drawn aggregates include it.
                            mHandleRSDataRecordChange(ref rsData, null, moAggregationInfos);
                            if (bFirstSectionIsSmaller)
                                mbDrawDynSection(ref osReport, oPositionData, rsData, moGetSectionAggregatedValues(moAggregationInfos, oPositionData), ref cAvailibleHeightInMM, ref cNewTopInMM, ref cUsedHeightInMM, ref oReportPage);
                        }

                        // After moving on, the group infos compare the next record to decide which
                        // groups end here.
                        rsData.MoveNext();
                        
                        //~ Rs datenändergung ermitteln - aktuelle infoobjekte mit aktuellem rs verarbeiten
                        mHandleRSDataRecordChange(ref rsData, oPositionGroups, null);
                        // True when any group changes at the next record, which means group
                        // footers follow.
                        bHasSubtotal = oPositionGroups.FindAll(x => x.bGroupIsChanging).Count > 0;

                        if (oPositionData != null && bFirstSectionIsSmaller)
                        {
                            // The top advances only when the section used its height, a group
                            // changes, or the last record was passed; otherwise the top stays for
                            // the next record. Non-short-circuit | evaluates all three parts.
                            if (oPositionData.bHeightWasUsed | (bHasSubtotal | (rsData.EOF && rsData.RecordCount > 0)))
                            {
                                cAvailibleHeightInMM -= oPositionData.cCalculatedSectionHeight;
                                cNewTopInMM += oPositionData.cCalculatedSectionHeight;
                            }
                        }

                        //'Prüfung ob das Fußteil gesetzt werden soll
                        if (rsData.EOF)
                            oOrderedFooterList = oPositionFootList;
                        else
                            oOrderedFooterList = (from pg in oPositionGroups
                                                 join fPos in oPositionFootList.AsEnumerable() on pg.oHeader.lPosIndex equals fPos.lPosIndex
                                                  where pg.bGroupIsChanging
                                                  orderby fPos.lPosIndex descending
                                                  select fPos).ToList();

                        // Footers evaluate and draw against the last record of the finished group,
                        // so the recordset steps back one record when it is past the first, and
                        // moves forward again after the footers; a change at record 5 shows record
                        // 4's values.
                        Boolean bStepBack = (rsData.RecordCount > 0) && (rsData.AbsolutePosition > 0);
                        if (bStepBack)
                            rsData.MovePrevious();

                        // At end of data every foot is drawn; otherwise only feet whose lPosIndex
                        // matches a changing group header, innermost first.
                        foreach (ReportSection oFooter in oOrderedFooterList)
                        {
                            DynamicObject oAggregationValues = null;

                            // Each footer uses its own aggregates, which are reset after the
                            // footer whether it was shown or not, so the next group starts from
                            // zero.
                            SectionAggregationInfo oAggInfo = moAggregationInfos.Find(x => x.oSection == oFooter);
                            if (oAggInfo != null)
                                oAggregationValues = oAggInfo.oAggregationValues;

                            if (oFooter.gbCheckShowCondition(rsData, oAggregationValues))
                            {
                                // A footer that does not fit is moved to a new page.
                                if (cAvailibleHeightInMM < oFooter.cSectionHeightInMM)
                                {
                                    mCloseAndOpenPage(ref osReport, ref oReportPage, ref mlCurrentPageNumber, ref cUsedHeightInMM, ref cNewTopInMM);
                                    cAvailibleHeightInMM = ReportHeightInMM - cUsedHeightInMM;
                                }

                                mbDrawDynSection(ref osReport, oFooter, rsData, oAggregationValues, ref cAvailibleHeightInMM, ref cNewTopInMM, ref cUsedHeightInMM, ref oReportPage);
                            }

                            if (oAggInfo != null)
                               oAggInfo.gResetAggregationInfos();
                        }

                        // The recordset returns to the record it was on before the footers, for
                        // the next loop pass.
                        if (bStepBack)
                            rsData.MoveNext();

                    }
                }
                else if (bDesignMode && !string.IsNullOrEmpty(oPositionContainer.sDataSource))
                    oClientInfo.LogSysEvent("SmartReport-Engine Systemfehler: " + StringFunctions.vbCrLf()
                                           + oClientInfo.oErrors.sErrText() + StringFunctions.vbCrLf()
                                           + "Positionscontainer-ID: " + oPositionContainer.lSectionID.ToString() + StringFunctions.vbCrLf()
                                           + "Positionscontainer-Desc: " + oPositionContainer.sSectionDesc + StringFunctions.vbCrLf()
                                           + "Positionscontainer-DataSourceInfo: " + oPositionContainer.DatasourceType.ToString() + "/" + oPositionContainer.sDataSource + StringFunctions.vbCrLf());
            }

            ////' letzte seite Footer
            decimal cLastPageFooterSectionHeight = SmartReportExtensions.goGetSections(ReportSections, wfReportSectionTypes.LastPageFooter, false).FindAll(x => x.gbCheckShowCondition(rsMainDataFirstRecord, null)).Sum(oLPFooters => oLPFooters.cSectionHeightInMM);

            // The shown last-page footers must fit together on the final page, and otherwise a new
            // page is opened for them.
            if (cLastPageFooterSectionHeight > cAvailibleHeightInMM)
            {
                mCloseAndOpenPage(ref osReport, ref oReportPage, ref mlCurrentPageNumber, ref cUsedHeightInMM, ref cNewTopInMM);
                cAvailibleHeightInMM = ReportHeightInMM - cUsedHeightInMM;
            }

            // Last-page footers stack upward above the page footers and bottom border; with a 297
            // page, border 10, page footers 15 and last footers 20 then 10, the tops are 252 and
            // 242.
            decimal gdFooterTop = SmartReportExtensions.goGetSections(ReportSections, wfReportSectionTypes.PageFooter, false).FindAll(x => x.gbCheckShowCondition(rsMainDataFirstRecord, null)).Sum(x => x.cSectionHeightInMM) + ReportBorderBottomInMM;

            foreach (ReportSection oSection in SmartReportExtensions.goGetSections(ReportSections, wfReportSectionTypes.LastPageFooter, true).FindAll(x => x.gbCheckShowCondition(rsMainDataFirstRecord, null)))
            {
                gdFooterTop += oSection.cSectionHeightInMM;
                decimal gdTop = ReportHeightInMM - gdFooterTop;
                // A local top is passed so the page's running top is unchanged, while the
                // available height is still reduced.
                mbDrawStaticSection(ref osReport, oSection, ref cAvailibleHeightInMM, ref gdTop);
            }

            // Exactly one page is open at this point, and closing it adds it to ReportPages.
            mClosePage(ref osReport, ref oReportPage);
        }

        /// <summary>
        /// Returns the aggregation values of the given section, or null when no aggregation info
        /// exists for it.
        /// </summary>
        private DynamicObject moGetSectionAggregatedValues(List<SectionAggregationInfo> oAggregationInfos, ReportSection oSection)
        {
            DynamicObject oResult = null;

            SectionAggregationInfo oAggInfo = oAggregationInfos.Find(x => x.oSection == oSection);
            if (oAggInfo != null)
                oResult = oAggInfo.oAggregationValues;

            return oResult;
        }
        
        /// <summary>
        /// Feeds the current record to group infos or to aggregation infos, whichever list is
        /// given. When any group changes, every group with a higher lPosIndex than the lowest
        /// changed one is marked changing too; with groups at 1, 2 and 3 and a change at 2, group 3
        /// restarts as well.
        /// </summary>
        private void mHandleRSDataRecordChange(ref Recordset rsData, List<PositionGroupInfo> oGroupingInfos, List<SectionAggregationInfo> oAggregationInfos)
        {
            if (oGroupingInfos != null) 
            {
                foreach (PositionGroupInfo oGroup in oGroupingInfos)
                    oGroup.gHandleNextRS(rsData);

                var oChangedGroups = oGroupingInfos.Where(oGroup => oGroup.bGroupIsChanging).OrderBy(oGroup => oGroup.oHeader.lPosIndex);
                if (oChangedGroups.Count() > 0)
                {
                    foreach (var oInfo in oGroupingInfos.FindAll(y => y.oHeader.lPosIndex > oChangedGroups.First().oHeader.lPosIndex))
                        oInfo.bGroupIsChanging = true;
                }
            }

            if (oAggregationInfos != null)
            {
                foreach (SectionAggregationInfo oAggregationInfo in oAggregationInfos)
                    oAggregationInfo.gHandleNextRS(rsData);
            }
        }

        /// <summary>
        /// Draws page headers stacked downward from cTopInMM, or page footers stacked upward from
        /// the bottom border, and returns the total height of the shown sections; the available
        /// height here is only a local placeholder for the draw call.
        /// </summary>
        private decimal mcDrawFooterOrHeaderSections(ref FastString osReport, bool bPageFooters, decimal cTopInMM = 0)
        {
            wfReportSectionTypes lFooterOrHeader = bPageFooters ? wfReportSectionTypes.PageFooter : wfReportSectionTypes.PageHeader;
            decimal cHeightInMM = 0;
            decimal cAvailableHeightInMM = 0;

            foreach (ReportSection oSection in SmartReportExtensions.goGetSections(ReportSections, lFooterOrHeader, bPageFooters))
            {
                if (!oSection.gbCheckShowCondition(rsMainDataFirstRecord, null))
                    continue;

                decimal cHeight;
                if (oSection.SectionType == wfReportSectionTypes.PageFooter)
                {
                    // Footer tops count upward from the bottom; with a 297 page, border 10 and
                    // footers 15 then 5, they are placed at 272 and 267.
                    cHeight = ReportHeightInMM - ReportBorderBottomInMM - oSection.cSectionHeightInMM - cHeightInMM;
                    mbDrawStaticSection(ref osReport, oSection, ref cAvailableHeightInMM, ref cHeight);
                }
                else
                {
                    cHeight = cTopInMM + cHeightInMM;
                    mbDrawStaticSection(ref osReport, oSection, ref cAvailableHeightInMM, ref cHeight);
                }
                cHeightInMM += oSection.cSectionHeightInMM;
            }

            return cHeightInMM;
        }

        /// <summary>
        /// Erzeugt die Aggregationsinfos für alle Untersektionen des Positionscontainers
        /// </summary>
        private List<SectionAggregationInfo> moInitSectionAggregationInfos(int lParentSectionID)
        {
            List<SectionAggregationInfo> oReturn = new List<SectionAggregationInfo>();

            foreach (ReportSection oSection in ReportSections.FindAll(x => x.lParentSectionID == lParentSectionID))
                oReturn.Add(new SectionAggregationInfo(oSection, oClientInfo));

            return oReturn;
        }

        /// <summary>
        /// ~ Erstellt die einzelnen GruppenInfos
        /// </summary>
        private List<PositionGroupInfo> moInitPositionGroupInfos(int lPositionContainerID)
        {
            List<PositionGroupInfo> oReturn = new List<PositionGroupInfo>();

            foreach (ReportSection oSection in ReportSections.FindAll(x => x.lParentSectionID == lPositionContainerID && x.SectionType == wfReportSectionTypes.PositionHead &&
                                                                            !string.IsNullOrEmpty(x.sGroupColumn)))
                oReturn.Add(new PositionGroupInfo(oSection));

            return oReturn;
        }

        /// <summary>
        /// Opens a page div with the page size, a page break after it and the page style; its
        /// MaxPage attribute carries $MaxPageNumber$ until report placeholders are replaced. Design
        /// mode adds a page label and border bands, and outside it the class stays empty.
        /// </summary>
        private void mDrawPageStart(ref FastString osReport, int lPageNumber)
        {
            string sClass = string.Empty;
            if (mbDesignMode)
                sClass = "ReportPage";

            string sStyle = "height: " + ReportHeightInMM.gsToCm() + ";";
            sStyle += "width: " + ReportWidthtInMM.gsToCm() + ";";

            if (mbDesignMode)
                osReport.bAppend("<div class=\"ReportPageNumberInfo\" id=\"ReportPageNumberInfo_" + lPageNumber.ToString() + "\" style=\"width: " + ReportWidthtInMM.gsToCm()
                                + ";\">" + Dictionary.gsTranslate(moClientInfo, "Seite") + " " + lPageNumber.ToString() + "</div>");

            // MaxPage is written without quotes and receives the page count only after all pages
            // exist.
            osReport.bAppend($"<div class=\"{sClass}\" MaxPage=$MaxPageNumber$ id=\"ReportPage_{lPageNumber.ToString()}\" style=\"position: relative; page-break-after: always;{sStyle}");

            osReport.bAppend(oPageSettings.gsGetPageInlineStyle(this));

            osReport.bAppend("\"> ");

            if (mbDesignMode)
            {
                if (ReportBorderTopInMM > 0)
                    osReport.bAppend($"<div class=\"PageBorderTB\" style=\"position: absolute; left: 0cm; top: 0cm; line-height: {ReportBorderTopInMM.gsToCm()}; width: 100%;height: {ReportBorderTopInMM.gsToCm()};\">Seitenrahmen oben ({ReportBorderTopInMM}&nbsp;mm) </div>");

                if (ReportBorderBottomInMM > 0)
                    osReport.bAppend($"<div class=\"PageBorderTB\" style=\"position: absolute; left: 0cm; bottom: 0cm; line-height: {ReportBorderBottomInMM.gsToCm()}; width: 100%;height: {ReportBorderBottomInMM.gsToCm()};\">Seitenrahmen unten ({ReportBorderBottomInMM}&nbsp;mm) </div>");

                if (ReportBorderLeftInMM > 0)
                    osReport.bAppend($"<div class=\"PageBorder\" style=\"position: absolute; left: 0cm; width: {ReportBorderLeftInMM.gsToCm()}; line-height: {ReportBorderLeftInMM.gsToCm()};height: {ReportHeightInMM.gsToCm()};\">Seitenrahmen links ({ReportBorderLeftInMM}&nbsp;mm) </div>");

                if (ReportBorderRightInMM > 0)
                    osReport.bAppend($"<div class=\"PageBorder\" style=\"position: absolute; right: 0cm; width: {ReportBorderRightInMM.gsToCm()}; line-height: {ReportBorderRightInMM.gsToCm()};height: {ReportHeightInMM.gsToCm()};\">Seitenrahmen rechts ({ReportBorderRightInMM}&nbsp;mm) </div>");
            }
        }
        /// <summary>
        /// Closes the div opened by mDrawPageStart.
        /// </summary>
        private void mDrawPageEnd(ref FastString osReport)
        {
            osReport.bAppend("</div>");
        }

        /// <summary>
        /// Inline page style from the page settings for this report.
        /// </summary>
        internal string msGetPageInlineStyle()
        {
            return oPageSettings.gsGetPageInlineStyle(this);
        }


        /// <summary>
        /// Same as the full overload with no HTML filter.
        /// </summary>
        internal string msGetHTMLStart(bool bAddPageSettingStyle = false)
        {
            return msGetHTMLStart(string.Empty, bAddPageSettingStyle);
        }

        /// <summary>
        /// Writes the html, head and body start and a style block with the CSS classes of the
        /// report's formats. If sHTMLtoMeasure is given, only formats whose name occurs in it
        /// (ignoring case) are written, and empty names, including key 0, are always skipped.
        /// </summary>
        internal string msGetHTMLStart(string sHTMLtoMeasure, bool bAddPageSettingStyle = false)
        {
            FastString osReport = new FastString();
            osReport.bAppend("<html>");
            osReport.bAppend("<head>");
            if (mbDesignMode)
                osReport.bAppend("<link href=\"DesignerCSS.css\" rel=\"stylesheet\" />");
            osReport.bAppend("<style type=\"text/css\">");
            osReport.bAppend("body { margin: 0px !important; padding: 0px !important; } table { font-size: inherit; font-weight: inherit; }");
            osReport.bAppend("</style>");
            osReport.bAppend("</head>");
            osReport.bAppend("<body style=\"margin: 0px; padding: 0px;" + (bAddPageSettingStyle ? oPageSettings.gsGetPageInlineStyle(this) : "") + "\">");
            osReport.bAppend("<style id=\"NestedReportFormats\" type=\"text/css\">");
            foreach (int lFormatID in ReportFormats.Keys)
            {
                if (string.IsNullOrWhiteSpace(ReportFormats[lFormatID]))
                    continue;

                if (!string.IsNullOrWhiteSpace(sHTMLtoMeasure))
                    if (!sHTMLtoMeasure.ToLower().Contains(ReportFormats[lFormatID].ToLower()))
                        continue;

                // A referenced format gets its class for the report it came from; an own format
                // gets an ID-based class only when bFormatNamesWithReportID is set, plus its plain
                // class.
                if (bFormatNamesWithReportID || moReferencedReportFormats.ContainsKey(lFormatID))
                    osReport.bAppend(FormatTools.gsGetFormatCSSClass(moClientInfo, lFormatID, moReferencedReportFormats.ContainsKey(lFormatID) ? moReferencedReportFormats[lFormatID] : lReportID));

                if (!moReferencedReportFormats.ContainsKey(lFormatID))
                    osReport.bAppend(FormatTools.gsGetFormatCSSClass(moClientInfo, lFormatID));
            }
            osReport.bAppend("</style>");

            return osReport.sString;
        }

        /// <summary>
        /// Opens the Excel table outside design mode and writes the document start without the page
        /// style on the body.
        /// </summary>
        private void mDarwHTMLStart(FastString osReport)
        {
            if (!bDesignMode)
                osExcel.bAppend("<table border=1>");

            osReport.bAppend(msGetHTMLStart(false));
        }

        /// <summary>
        /// Closes the Excel table outside design mode and closes the body and the document.
        /// </summary>
        private void mDrawHTMLEnd(FastString osReport)
    {
        if (!bDesignMode)
            osExcel.bAppend("</table>");

        osReport.bAppend("</body>");
        osReport.bAppend("</html>");
    }

        #endregion




#region Format Init

        /// <summary>
        /// Replaces the page settings with a new object and fills it from the settings row of the
        /// report; with no row, the new object keeps its defaults.
        /// </summary>
        private void mInitPageSettings()
        {
            oPageSettings = new PageSettings();

            QueryParams oParams = new QueryParams();
            oParams.AddParam("ReportID", mlReportID);

            FastRecordset ofrsPageSettings = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "BackgroundColor,Color,BorderRight,BorderLeft,BorderTop,BorderBottom,FontFamily,FontSize", "tdSmartReportPageSettings", "ReportID=@ReportID", oParams, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (!ofrsPageSettings.EOF)
            {
                oPageSettings.sBackgroundColor = ofrsPageSettings[0].sValue;
                oPageSettings.sColor = ofrsPageSettings[1].sValue;
                oPageSettings.cBorderRight = ofrsPageSettings[2].cValue;
                oPageSettings.cBorderLeft = ofrsPageSettings[3].cValue;
                oPageSettings.cBorderTop = ofrsPageSettings[4].cValue;
                oPageSettings.cBorderBottom = ofrsPageSettings[5].cValue;
                oPageSettings.sFontFamily = ofrsPageSettings[6].sValue;
                oPageSettings.sFontSize = ofrsPageSettings[7].sValue;
            }
        }

        /// <summary>
        /// Loads format names for a report, where 0 means this report; the dictionaries are created
        /// on the first call and shared by later calls. For a referenced report 42 the format
        /// "Bold" is stored as "srClass-42-Bold", and an own format stays "Bold" unless
        /// bFormatNamesWithReportID is set.
        /// </summary>
        private void mInitReportFormats(int lReportID = 0)
        {
            if (lReportID == 0)
                lReportID = this.lReportID;

            if (moReportFormats == null)
                moReportFormats = new Dictionary<int, string>();

            if (moReferencedReportFormats == null)
                moReferencedReportFormats = new Dictionary<int, int>();

            // Key 0 with an empty name is always present.
            if (!moReportFormats.ContainsKey(0))
                moReportFormats.Add(0, string.Empty);

            QueryParams oParams = new QueryParams("ReportID", lReportID);

            FastRecordset ofrsFormats = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "FormatID,FormatName", "tdSmartReportFormats", "ReportID=@ReportID", oParams, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            while (!ofrsFormats.EOF)
            {
                // Only formats loaded for another report are recorded as referenced, and the first
                // report recorded for a format ID is kept.
                if (this.lReportID != lReportID)
                    if (!moReferencedReportFormats.ContainsKey(ofrsFormats[0].lValue))
                        moReferencedReportFormats.Add(ofrsFormats[0].lValue, lReportID);

                if (!moReportFormats.ContainsKey(ofrsFormats[0].lValue))
                    moReportFormats.Add(ofrsFormats[0].lValue, ((!bFormatNamesWithReportID && this.lReportID == lReportID) ? "" : "srClass-" + lReportID.ToString() + "-") + ofrsFormats[1].sValue);

                ofrsFormats.MoveNext();
            }
        }

        /// <summary>
        /// Loads every condition with an ID below 2000 plus those of the given report, where 0
        /// means this report, and initialises each once.
        /// </summary>
        private void mInitShowConditions(int lReportID = 0)
        {
#region Aktuellen Bericht
            if (lReportID == 0)
                lReportID = this.lReportID;
#endregion

            FastRecordset ofrsdbCondition = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "ConditionID", "tdSmartReportShowConditions", "ConditionID < 2000 OR ReportID=@ReportID", new QueryParams("ReportID", lReportID), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            while (!ofrsdbCondition.EOF)
            {
                mInitShowCondition(ofrsdbCondition[0].lValue);
                ofrsdbCondition.MoveNext();
            }
        }

        /// <summary>
        /// Each condition ID is added once; a condition whose gbInit fails is left out.
        /// </summary>
        private void mInitShowCondition(int lConditionID)
        {
            if (mReportShowConditions == null)
                mReportShowConditions = new List<ReportShowCondition>();

            if (!mReportShowConditions.Any(x => x.lConditionID == lConditionID))
            {
                ReportShowCondition oReportCondition = new ReportShowCondition();

                if (oReportCondition.gbInit(this, lConditionID))
                    mReportShowConditions.Add(oReportCondition);
            }
        }


#endregion

        /// <summary>
        /// Loads the report's section IDs and keeps each section whose bInit succeeds; each gets
        /// this report as its owner.
        /// </summary>
        private void mInitSections()
        {
            mReportSections = new List<ReportSection>();

            QueryParams oParams = new QueryParams();
            oParams.AddParam("ReportID", mlReportID);

            FastRecordset ofrsSectionIDs = DataMethods.gfrsGetFastRecordsetPQ(moClientInfo, "SectionID", "tdSmartReportSections", "ReportID=@ReportID", oParams, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            ReportSection oReportSection = null;
            while (!ofrsSectionIDs.EOF)
            {
                oReportSection = new ReportSection();

                if (oReportSection.bInit(moClientInfo, ofrsSectionIDs[0].lValue, this))
                    mReportSections.Add(oReportSection);

                ofrsSectionIDs.MoveNext();
            }
        }
        /// <summary>
        /// Resolves a report-wide placeholder once and caches it; an unknown name is cached as an
        /// empty string.
        /// </summary>
        private string msGetPlaceholderValue(string sPlaceholderName)
        {
            if (moDataPlaceholderValues == null)
                moDataPlaceholderValues = new Dictionary<string, string>();

            if (!moDataPlaceholderValues.ContainsKey(sPlaceholderName))
            {
                string sValue = string.Empty;

                switch (sPlaceholderName)
                {
                    case "$CompanyAddress$":
                        sValue = GeneralProperties.gsGetGeneralPropertyDefault(moClientInfo, "AddressLine", string.Empty, oClientInfo.oClientProperties.lDivisionNr); //sogar Divisionsabhängig
                        break;

                    case "$UserDesc$":
                        sValue = DataMethods.gsGetDBValue(oClientInfo, "UserDesc", "tsUsers", "UserInitials =" + oClientInfo.oClientProperties.sCurrentUser.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        break;

                    case "$CompanyDesc$":
                        sValue = GeneralProperties.gsGetGeneralProperty(oClientInfo, "DatabaseDesc", null, 0, 0);
                        break;

                    // Both spellings resolve to the division description of the client's division.
                    case "$DevisionDesc$":
                    case "$DivisionDesc$":
                        sValue = DataMethods.gsGetDBValue(oClientInfo, "DivisionDesc", "tdDivisions", "DivisionID=" + oClientInfo.oClientProperties.lDivisionNr.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        break;

                    case "$CurrUnit$":
                        sValue = Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);
                        break;

                    case "$CurrUnitSign$":
                        sValue = Currencies.gsGetCurrSign(oClientInfo, Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod));
                        break;
                }

                moDataPlaceholderValues.Add(sPlaceholderName, sValue);
            }
            return moDataPlaceholderValues[sPlaceholderName];
        }

        /// <summary>
        /// Replaces the simple date, time, page count, user and description placeholders in one
        /// chain, then resolves the looked-up placeholders only when the text contains them, so
        /// their queries run only when needed.
        /// </summary>
        private void mReplaceReportPlaceholders(ref string sReportHTML)
        {
            //'Datumund Zeit
            sReportHTML = sReportHTML.Replace("$Date$", DateTime.Now.ToShortDateString())
                                    .Replace("$Time$", DateTime.Now.ToShortTimeString())
                                    .Replace("$MaxPageNumber$", ReportPages.Count.ToString())
                                    .Replace("$DateTime$", DateTime.Now.ToString("dd.MM.yyy HH:mm"))
                                    .Replace("$PrintUser$", oClientInfo.oClientProperties.sCurrentUser)
                                    .Replace("$ReportDesc$", sReportDesc);


            if (sReportHTML.Contains("$UserDesc$"))
                sReportHTML = sReportHTML.Replace("$UserDesc$", msGetPlaceholderValue("$UserDesc$"));

            if (sReportHTML.Contains("$CompanyDesc$"))
                sReportHTML = sReportHTML.Replace("$CompanyDesc$", msGetPlaceholderValue("$CompanyDesc$"));

            if (sReportHTML.Contains("$DevisionDesc$"))
                sReportHTML = sReportHTML.Replace("$DevisionDesc$", msGetPlaceholderValue("$DevisionDesc$"));

            if (sReportHTML.Contains("$DivisionDesc$"))
                sReportHTML = sReportHTML.Replace("$DivisionDesc$", msGetPlaceholderValue("$DivisionDesc$"));

            if (sReportHTML.Contains("$CurrUnit$"))
                sReportHTML = sReportHTML.Replace("$CurrUnit$", msGetPlaceholderValue("$CurrUnit$"));

            if (sReportHTML.Contains("$CurrUnitSign$"))
                sReportHTML = sReportHTML.Replace("$CurrUnitSign$", msGetPlaceholderValue("$CurrUnitSign$"));

            if (sReportHTML.Contains("$CompanyAddress$"))
                sReportHTML = sReportHTML.Replace("$CompanyAddress$", msGetPlaceholderValue("$CompanyAddress$"));
        }

        /// <summary>
        /// Puts the page's own number in place of $PageNumber$ and stores the changed content back
        /// on the page.
        /// </summary>
        private void mReplacePagePlaceholders(SmartReportPage oPage)
        {
            string sContent = oPage.Content;

            sContent = sContent.Replace("$PageNumber$", oPage.PageNumber.ToString());

            oPage.SetContent(sContent);
        }

        #endregion


        #region private Felder

        /// <summary>
        /// Remaining height on the page being filled; mGenerateReportPages recomputes it after each
        /// page change, and AvailibleHeightInMM exposes it.
        /// </summary>
        private decimal cAvailibleHeightInMM = 0;

        /// <summary>
        /// Collects the timing entries of the split calculations that gsGetHTML writes to the
        /// system event log.
        /// </summary>
        private FastString ofsFieldCalcLog = new FastString();

        /// <summary>
        /// Set by bInitReport from the general property WriteSmartReportCalcLog.
        /// </summary>
        private Boolean bWritePerformanceLog = false;


        #endregion
    }

}
