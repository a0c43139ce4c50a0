using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.FrontendSystem.AspTools;
using System.Web;

namespace dorrador.BusinessTasks.Reporting.PlanningTable
{
    /// <summary>
    /// Klasse für allgemeine Verwaltung einer Plantafel.
    /// </summary>
    public class PlanningTable
    {
        // Constants
        private const int SCROLLWIDTH = 30;

        /// <summary>
        /// Gibt an, ob die Klasse richtig initialisiert wurde.
        /// </summary>
        public bool bInit { get { return mbInit; } }
        /// <summary>
        /// Gibt den Namen der Plantafel zurück.
        /// </summary>
        public string sTableName { get { return moMembers.get_sProp("TableName", ""); } }
        /// <summary>
        /// Gibt die Beschreibung der Tabelle zurück.
        /// </summary>
        public string sDescription { get { if (string.IsNullOrEmpty(moMembers.get_sProp("TableDesc", ""))) return "Plantafel"; else return moMembers.get_sProp("TableDesc", ""); } }
        /// <summary>
        /// Gibt den XML-Dialog zurück.
        /// </summary>
        public string sXmlDialog { get { if (string.IsNullOrEmpty(moMembers.get_sProp("XmlDialog", ""))) return ""; else return moMembers.get_sProp("XmlDialog", ""); } }
        /// <summary>
        /// Gibt die Stapelgröße zurück.
        /// </summary>
        public int lStackSize { get { if (moMembers.get_lProp("StackSize", 0) == 0) return 20; else return moMembers.get_lProp("StackSize", 0); } }
        /// <summary>
        /// Gibt die Entität an, in die bei Doppelklick gewechselt wird.
        /// </summary>
        public string sEntity { get { return moMembers.get_sProp("Entity", ""); } }
        /// <summary>
        /// Gibt die URL an, in die bei Doppelklick gewechselt wird.
        /// </summary>
        public string sURLDoubleClick { get { return moMembers.get_sProp("URLDoubleClick", ""); } }
        /// <summary>
        /// Gibt die URL an, in die bei Doppelklick gewechselt wird und bei Auf- und Zusammenklappen zusätzlich mit neu geladenen Balken.
        /// </summary>
        public string sURLDoubleClickWithSubBars { get { return moMembers.get_sProp("URLDoubleClickWithSubs", ""); } }
        /// <summary>
        /// Gibt an, ob beim Öffnen der entsprechenden Daten der Browser als modale Dialog geöffnet werden soll.
        /// </summary>
        public bool bOpenModalDialog { get { return moMembers.get_bProp("ModalDialog", false); } }
        /// <summary>
        /// Gibt den Fenstername an
        /// </summary>
        public string sModalWindowName { get { return moMembers.get_sProp("WindowName", ""); } }
        /// <summary>
        /// Gibt an, ob in Druckmodus geladen werden soll.
        /// </summary>
        public bool bPrintMode { get { return moMembers.get_bProp("PrintMode", false); } }
        /// <summary>
        /// Gibt an, ob mit Drag and Drop gearbeitet wird.
        /// </summary>
        public bool bWithDragAndDrop { get { return moMembers.get_bProp("WithDragAndDrop", false); } }
        /// <summary>
        /// Gibt an, ob das Hauptmenü versteckt wird.
        /// </summary>
        public bool bHideMainMenu { get { return moMembers.get_bProp("HideMainMenu", false); } }
        /// <summary>
        /// Gibt an, ob das Drucken deaktiviert ist.
        /// </summary>
        public bool bNoPrinting { get { return moMembers.get_bProp("NoPrinting", false); } }
        /// <summary>
        /// Gibt die Beschreibung der Zeitachse zurück.
        /// </summary>
        public string sTimelineDesc { get { return moMembers.get_sProp("TimelineDescription", ""); } }


        // Eigenschaften
        private DynamicObject moMembers = new DynamicObject();
        /// <summary>
        /// Filled in gbInit from the inner XML of the //Params node posted with the request. It is
        /// handed as is to every goGetRowIDs and goGetBarIDs call, so overrides can filter rows and
        /// bars by dialog input. It stays empty when no request is given or the XML cannot be
        /// loaded.
        /// </summary>
        private DynamicObject moXmlDialogParameters = new DynamicObject();
        /// <summary>
        /// Set to true by gbInit only after the database record was found and copied into
        /// moMembers. A failed XML load does not stop it from being set.
        /// </summary>
        private bool mbInit = false;
        /// <summary>
        /// The day last passed to mGetQuarterDayLabel. It starts at dtNull, so the first rendered
        /// day always gets a full day separator. After that, a full separator is drawn only when
        /// the month differs from this remembered day. Nothing here resets it, so it keeps its
        /// value between goGetHeadlineHTML calls on the same object.
        /// </summary>
        private DateTime mdtLastQuarterDate = DataTypeFunctions.dtNull;
        /// <summary>
        /// The week number most recently written as a label by mGetQuarterDayLabel. A new "KW"
        /// label is written only when a day's week differs from this value, which gives one label
        /// per week instead of one per day.
        /// </summary>
        private int mlLastQuarterWeek = 0;
        /// <summary>
        /// The day last rendered by mGetHalfYearDayLabel. It decides whether the next day gets a
        /// month separator, a week line or no line at all.
        /// </summary>
        private DateTime mdtLastHalfYearDate = DataTypeFunctions.dtNull;
        /// <summary>
        /// The same role as mdtLastHalfYearDate, for mGetYearDayLabel.
        /// </summary>
        private DateTime mdtLastYearDate = DataTypeFunctions.dtNull;

        /// <summary>
        /// Gibt ein Objekt der Plantafel zurück.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sTableName"></param>
        /// <returns></returns>
        public static PlanningTable goGetPlanningTableObject(ClientInfo oClientInfo, string sTableName)
        {
            Recordset rsTable;

            // Looks up the table's configuration row by name. gsStr2Sql turns the name into an SQL
            // literal before it is joined into the condition.
            rsTable = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsPlanningTables", "TableName=" + DataTools.gsStr2Sql(sTableName), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            // An unknown table name gives null, so callers must check the result before they use
            // it.
            if (rsTable.EOF) return null;
            // Creates the concrete planning-table class named by the BusinessComponent and
            // BusinessTaskFullName columns. The cast throws if that class does not derive from
            // PlanningTable. The object comes back uninitialised, so gbInit still has to be called
            // on it.
            return (PlanningTable)BasicFunctions.CreateObject(rsTable["BusinessComponent"].sValue, rsTable["BusinessTaskFullName"].sValue);
        }
        /// <summary>
        /// Lädt die Plantafel-Tabelle mit den entsprechenden Daten.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sTableName"></param>
        /// <param name="oRequest"></param>
        /// <returns></returns>
        public bool gbInit(ClientInfo oClientInfo, string sTableName, HttpRequest oRequest)
        {
            // Convenience overload for normal screen output, with print mode off.
            return gbInit(oClientInfo, sTableName, oRequest, false);
        }
        /// <summary>
        /// Lädt die Plantafel-Tabelle mit den entsprechenden Daten.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sTableName"></param>
        /// <param name="oRequest"></param>
        /// <param name="bPrintMode"></param>
        /// <returns></returns>
        public bool gbInit(ClientInfo oClientInfo, string sTableName, HttpRequest oRequest, bool bPrintMode)
        {
            Recordset rsTable;

            // RS holen

            rsTable = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsPlanningTables", "TableName=" + DataTools.gsStr2Sql(sTableName), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Returns false without setting mbInit when no record matches, so bInit stays false.
            if (rsTable.EOF) return false;

            // Initalisieren aus Datenbank
            if (DynamicObjectTools.gbInit(moMembers, rsTable) == false) return false;

            // Initialisieren mit XmlDialog
            if (oRequest != null)
            {
                // Receives the XML body of the request. Only its //Params node is used below.
                XmlDocument oXmlDocument = new XmlDocument();
                // When the request carries no loadable XML, the dialog parameters stay empty and
                // initialisation still succeeds.
                if (ToolFunctions.gbLoadXMLFromRequest(oClientInfo, oRequest, oXmlDocument) == true)
                {
                    // Takes the markup inside //Params, not the node itself, as the source for the
                    // dynamic dialog parameters.
                    string sParams = oXmlDocument.selectSingleNode("//Params").innerXml;
                    // The return value is ignored, so badly formed parameters leave
                    // moXmlDialogParameters partly or wholly empty without failing gbInit.
                    DynamicObjectTools.gbInit(moXmlDialogParameters, sParams);
                }
            }

            // Initialisieren mit sonstigen Parametern
            moMembers.set_Prop("PrintMode", bPrintMode);

            // This is reached only after moMembers has been filled from the record and PrintMode
            // has been overwritten with the caller's flag. The bPrintMode property therefore
            // reflects this call rather than the database column.
            mbInit = true;
            return true;
        }
        /// <summary>
        /// Gibt die ID's für die Linien der gewünschten Zeile zurück.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sTimeType"></param>
        /// <param name="dtStartDate"></param>
        /// <param name="sParentRowID"></param>
        /// <returns></returns>
        public string gsGetRowIDs(ClientInfo oClientInfo, string sTimeType, DateTime dtStartDate, string sParentRowID)
        {
            FastString ofsRowIDs = new FastString();
            Collection oColRowIDs;
            DateTime dtEndDate;
            bool bFirst = true;

            // Moves the requested date to the start of its period. For example, a Wednesday in
            // week mode becomes the Monday two days earlier, and the 17th in month mode becomes
            // the 1st.
            dtStartDate = gdtGetTimeTypeStartDate(oClientInfo, sTimeType, dtStartDate);
            // Gives the inclusive last day of the period. For a month starting on the 1st with 30
            // days, this is the 30th at midnight.
            DateTime dtEndTemp = gdtGetTimeTypeEndDate(oClientInfo, sTimeType, dtStartDate);
            // Moves to midnight after the last day, so the final day is covered completely.
            dtEndTemp = dtEndTemp.AddDays(1);
            // Pulls the end back by 2 ms. The month example ends at 23:59:59.998 on the 30th,
            // which keeps the range from touching the next period's first instant.
            dtEndDate = dtEndTemp.AddMilliseconds(-2);

            // Calls the six-argument hook, which by default forwards to the five-argument one. The
            // base version returns an empty collection, and the result is then an empty string.
            oColRowIDs = goGetRowIDs(oClientInfo, dtStartDate, dtEndDate, sParentRowID, moXmlDialogParameters, sTimeType);

            // Alle Zeilen-ID's in ein Feld speichern
            foreach (object ovalue in oColRowIDs)
            {
                // Writes the separator before every ID except the first. For IDs 4, 9 and 12 the
                // result is "4;9;12".
                if (!bFirst) ofsRowIDs.bAppend(";");
                ofsRowIDs.bAppend(DataTypeFunctions.gsCStr(ovalue));
                bFirst = false;
            }
            // An empty collection gives an empty string.
            return ofsRowIDs.sString;
        }
        /// <summary>
        /// Gibt die ID's der Balken für die gewünschte Zeile zurück.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sTimeType"></param>
        /// <param name="dtStartDate"></param>
        /// <param name="sRowID"></param>
        /// <returns></returns>
        public string gsGetBarIDs(ClientInfo oClientInfo, string sTimeType, DateTime dtStartDate, string sRowID)
        {
            FastString ofsBarIDs = new FastString();
            Collection oColBarIDs;
            DateTime dtEndDate;
            bool bFirst = true;

            // Uses the same period normalisation as gsGetRowIDs, so rows and bars are asked for
            // the same time window.
            dtStartDate = gdtGetTimeTypeStartDate(oClientInfo, sTimeType, dtStartDate);
            // Last day of the period, which is then extended to the same 2 ms-before-midnight
            // bound as in gsGetRowIDs.
            DateTime dtEndTemp = gdtGetTimeTypeEndDate(oClientInfo, sTimeType, dtStartDate);
            dtEndTemp = dtEndTemp.AddDays(1);
            dtEndDate = dtEndTemp.AddMilliseconds(-2);

            // The bar hook receives the row ID and the dialog parameters. The base implementation
            // returns no bars.
            oColBarIDs = goGetBarIDs(oClientInfo, dtStartDate, dtEndDate, sRowID, moXmlDialogParameters, sTimeType);

            // Alle Balken-ID's in ein Feld speichern
            foreach (object ovalue in oColBarIDs)
            {
                // The output has the same "id;id;id" layout as the row list.
                if (!bFirst) ofsBarIDs.bAppend(";");
                ofsBarIDs.bAppend(DataTypeFunctions.gsCStr(ovalue));
                bFirst = false;
            }
            return ofsBarIDs.sString;
        }
        /// <summary>
        /// Gibt die Parameter für eine Zeile zurück.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sTimeType"></param>
        /// <param name="dtStartDate"></param>
        /// <param name="sRowID"></param>
        /// <returns></returns>
        public string gsGetRowParameter(ClientInfo oClientInfo, string sTimeType, DateTime dtStartDate, string sRowID)
        {
            RowParameters oRowParams;
            string sRowDesc, sParentRowID, sMainRowID, sEntry;
            int lHasSubRows;
            string sRowEntity, sRowEntityRecordID;

            string sFontSize = "";
            int lFontSizeRowDesc = 20;
            string sToolTip = "";

            // The result is used right away, so an override has to return a non-null RowParameters
            // for every row ID it hands out through goGetRowIDs.
            oRowParams = goGetRowParams(oClientInfo, sRowID);
            sRowDesc = oRowParams.sRowDesc;
            sParentRowID = oRowParams.sParentRowID;
            sMainRowID = oRowParams.sMainRowID;
            // The sub-row flag goes into the string as a number produced by glCInt.
            lHasSubRows = DataTypeFunctions.glCInt(oRowParams.bHasSubRows);

            // Dialog-Parameter
            sRowEntity = oRowParams.sEntity;
            sRowEntityRecordID = oRowParams.sEntityRecordID;
            // When the row names no separate record, the row ID itself is used as the record to
            // open.
            if (string.IsNullOrEmpty(sRowEntityRecordID)) sRowEntityRecordID = sRowID;

            // The font size is read as a number to test whether it is positive, but it is passed
            // on as the raw string. A value of zero or none leaves the field empty.
            if (moMembers.get_lProp("RowDescFontSize", 0) > 0) sFontSize = moMembers.get_sProp("RowDescFontSize", "");
            // Falls back to 20 unless ShowRowDescSize holds a positive number.
            if (moMembers.get_lProp("ShowRowDescSize", 0) > 0) lFontSizeRowDesc = moMembers.get_lProp("ShowRowDescSize", 0);

            // Uses the row description as tooltip when the row has no tooltip of its own.
            if (string.IsNullOrEmpty(oRowParams.sRowToolTip))
                sToolTip = sRowDesc;
            else
                sToolTip = oRowParams.sRowToolTip;

            // Ten fields in fixed order: row ID, description, sub-row flag, parent ID, main row
            // ID, entity, record ID, font size, description size and tooltip. The client reads
            // them by position.
            sEntry = sRowID + ";" + sRowDesc + ";" + lHasSubRows.ToString() + ";" + sParentRowID + ";" + sMainRowID
                        + ";" + sRowEntity + ";" + sRowEntityRecordID + ";" + sFontSize + ";" + lFontSizeRowDesc.ToString()
                        + ";" + sToolTip;

            return sEntry;
        }
        /// <summary>
        /// Gibt die Parameter für einen Balken zurück.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sTimeType"></param>
        /// <param name="dtStartDate"></param>
        /// <param name="sBarID"></param>
        /// <param name="lWidth"></param>
        /// <returns></returns>
        public string gsGetBarParameter(ClientInfo oClientInfo, string sTimeType, DateTime dtStartDate, string sBarID, int lWidth)
        {
            BarParameters oBarParams;
            decimal lDayWidth;
            DateTime dtEndDate;
            int lLeft;
            int lBarWidth = 0;
            int lCompletingWidth;
            int lCompletingValue;
            string sEntity, sEntityRecordID;
            string sText;
            string sEntry;

            // Normalises the start so that bar positions are measured from the first day of the
            // period, the same origin the headline labels use.
            dtStartDate = gdtGetTimeTypeStartDate(oClientInfo, sTimeType, dtStartDate);
            // Last day of the period.
            dtEndDate = gdtGetTimeTypeEndDate(oClientInfo, sTimeType, dtStartDate);
            // Midnight after the last day, used as the exclusive right edge of the visible range.
            // Unlike the ID queries, no 2 ms are subtracted here.
            dtEndDate = dtEndDate.AddDays(1);

            // Daten Balken holen
            oBarParams = goGetBarParams(oClientInfo, sBarID);

            // Pixels per day are the usable width divided by the days in the period. The 60 pixels
            // match the two SCROLLWIDTH paging columns. For example, lWidth 1000 in a 31-day month
            // gives 940 / 31 ≈ 30.3, and week mode with the default 5-day week gives 940 / 5 =
            // 188.
            if (sTimeType.ToLower() == "month")
                lDayWidth = DataTypeFunctions.gcCCur((decimal)(lWidth - 60) / mlGetMonthLength(oClientInfo, dtStartDate));
            else if (sTimeType.ToLower() == "quarter")
                lDayWidth = DataTypeFunctions.gcCCur((decimal)(lWidth - 60) / mlGetQuarterLength(oClientInfo, dtStartDate));
            else if (sTimeType.ToLower() == "halfyear")
                lDayWidth = DataTypeFunctions.gcCCur((decimal)(lWidth - 60) / mlGetHalfYearLength(oClientInfo, dtStartDate));
            else if (sTimeType.ToLower() == "year")
                lDayWidth = DataTypeFunctions.gcCCur((decimal)(lWidth - 60) / mlGetYearLength(oClientInfo, dtStartDate));
            else if (sTimeType.ToLower() == "day")
                lDayWidth = DataTypeFunctions.gcCCur(lWidth - 60);
            else
                lDayWidth = DataTypeFunctions.gcCCur((decimal)(lWidth - 60) / mlGetWeekLength(oClientInfo));

            // left
            if (dtStartDate > oBarParams.dtStartDate)
            {
                // The bar begins before the visible period, so it is drawn from the very left
                // edge.
                lLeft = 0;
                // Clips the local copy of the bar to the period start, so that the width below
                // counts only the visible part.
                oBarParams.dtStartDate = dtStartDate;
                // Adds SCROLLWIDTH so the clipped bar also fills the left paging column, where the
                // visible axis starts at 30 px.
                lBarWidth = lBarWidth + SCROLLWIDTH;
            }
            else
            {
                // Offset of the bar start from the period start, counting only working-time
                // minutes through mlGetTimeSpanLength, then shifted right past the paging column.
                // For example, in week mode at 188 px/day with the default "0-24" day, a bar
                // starting at noon on day two is 1.5 × 188 = 282 px in, and 282 + 30 = 312.
                lLeft = mlGetTimeSpanLength(oClientInfo, dtStartDate, oBarParams.dtStartDate, lDayWidth) + SCROLLWIDTH;
                // A further 2 px, so the example above ends up at left 314.
                lLeft = lLeft + 2;
            }

            // Width
            if (dtEndDate < oBarParams.dtEndDate)
                lBarWidth = lBarWidth + mlGetTimeSpanLength(oClientInfo, oBarParams.dtStartDate, dtEndDate, lDayWidth);
            else
                lBarWidth = lBarWidth + mlGetTimeSpanLength(oClientInfo, oBarParams.dtStartDate, oBarParams.dtEndDate, lDayWidth);

            // Breite etwas vergrößern 
            if (dtEndDate < oBarParams.dtEndDate) lBarWidth = lBarWidth + SCROLLWIDTH;

            // cCompletingValue is treated as a fraction of the bar. A value of 0.25 on a 200 px
            // bar gives a 50 px completed part.
            lCompletingWidth = DataTypeFunctions.glCInt(oBarParams.cCompletingValue * lBarWidth);
            // The same fraction as a percentage: 0.25 becomes 25. This value also serves as the
            // default bar text, such as "25%".
            lCompletingValue = DataTypeFunctions.glCInt(oBarParams.cCompletingValue * 100);

            // Dialog-Parameter
            sEntity = oBarParams.sEntity;
            sEntityRecordID = oBarParams.sEntityRecordID;
            // Wenn kein Datensatz hinterlegt ist, dann wird der Datensatz des Balken verwendet
            if (string.IsNullOrEmpty(sEntityRecordID)) sEntityRecordID = sBarID;

            // Text
            if (oBarParams.sBarText.bIsNotNullOrEmpty())
                sText = oBarParams.sBarText;
            else
                sText = lCompletingValue.ToString() + "%";

            // Twelve fields in fixed order: bar ID, description, left, width, completed width,
            // percent, entity, record ID, text, clip flag, colour and completed colour.
            sEntry = sBarID + ";" + oBarParams.sBarDesc + ";" + lLeft.ToString() + ";" + lBarWidth.ToString() + ";" 
                    + lCompletingWidth.ToString() + ";" + lCompletingValue.ToString() 
                    + ";" + sEntity + ";" + sEntityRecordID + ";" + sText + ";" + DataTypeFunctions.glCInt(oBarParams.bClipBarText).ToString()
                    + ";" + oBarParams.sColor + ";" + oBarParams.sColorCompleted;

            return sEntry;
        }
        /// <summary>
        /// Gibt die Parameter für alle Balken zurück.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sTimeType"></param>
        /// <param name="dtStartDate"></param>
        /// <param name="sRowID"></param>
        /// <param name="lWidth"></param>
        /// <returns></returns>
        public string gsGetAllRowBarParameters(ClientInfo oClientInfo, string sTimeType, DateTime dtStartDate, string sRowID, int lWidth)
        {
            FastString ofsBarIDs = new FastString();
            Collection oColBarIDs;
            bool bFirst = true;

            // gbMoveBar leaves this client value behind after a successful move. While it is set,
            // the bars are taken from the old and new ranges of the moved bar instead of from the
            // displayed period. Nothing here clears the value.
            DateTime dtStartDateMove = DataTypeFunctions.gdtCDate(ClientValues.gsGetClientValue(oClientInfo, "PlanningTable_MoveBar_StartFirst", ""));
            if (dtStartDateMove != DataTypeFunctions.dtNull)
            {
                // End of the bar before the move, paired with the start read above.
                DateTime dtEndDateMove = DataTypeFunctions.gdtCDate(ClientValues.gsGetClientValue(oClientInfo, "PlanningTable_MoveBar_EndFirst", ""));
                DateTime dtStartDateMoveTemp = DataTypeFunctions.gdtCDate(ClientValues.gsGetClientValue(oClientInfo, "PlanningTable_MoveBar_StartSecond", ""));
                DateTime dtEndDateMoveTemp = DataTypeFunctions.gdtCDate(ClientValues.gsGetClientValue(oClientInfo, "PlanningTable_MoveBar_EndSecond", ""));

                // Bars that overlap the moved bar's old time range.
                oColBarIDs = goGetBarIDs(oClientInfo, dtStartDateMove, dtEndDateMove, sRowID, moXmlDialogParameters, sTimeType);
                // Bars that overlap its new time range, which gbMoveBar stored after rereading the
                // bar.
                Collection olCol = goGetBarIDs(oClientInfo, dtStartDateMoveTemp, dtEndDateMoveTemp, sRowID, moXmlDialogParameters, sTimeType);

                foreach (object ovalue in olCol)
                {
                    // Adds only the IDs from the second range that the first collection does not
                    // already report through get_bItemExists, so a bar found in both ranges is not
                    // added again.
                    if (!oColBarIDs.get_bItemExists(DataTypeFunctions.gsCStr(ovalue)))
                        oColBarIDs.Add(ovalue, "");

                }
            }
            else
            {
                // With no move pending, this is the same period window as gsGetBarIDs.
                dtStartDate = gdtGetTimeTypeStartDate(oClientInfo, sTimeType, dtStartDate);
                DateTime dtEndDateTemp = gdtGetTimeTypeEndDate(oClientInfo, sTimeType, dtStartDate);
                dtEndDateTemp = dtEndDateTemp.AddDays(1);
                DateTime dtEndDate = dtEndDateTemp.AddMilliseconds(-2);

                // The end bound here is the same 2 ms-before-midnight value used by the other ID
                // queries.
                oColBarIDs = goGetBarIDs(oClientInfo, dtStartDate, dtEndDate, sRowID, moXmlDialogParameters, sTimeType);
            }

            // Alle Balken-Parameter im Feld speichern
            foreach (object ovalue in oColBarIDs)
            {
                // Uses "$$" between bars because each bar's own entry is already separated by ';'.
                if (!bFirst) ofsBarIDs.bAppend("$$");
                else bFirst = false;

                // Each ID leads to its own goGetBarParams call inside gsGetBarParameter. That
                // method normalises dtStartDate again, so the move branch works even though it
                // does not normalise it first.
                ofsBarIDs.bAppend(gsGetBarParameter(oClientInfo, sTimeType, dtStartDate, DataTypeFunctions.gsCStr(ovalue), lWidth));
            }
            // No bars gives an empty string.
            return ofsBarIDs.sString;
        }
        /// <summary>
        /// Gibt den HTML-Code für die Kopfleiste der Plantafel zurück.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sTimeType" default="week"></param>
        /// <param name="dtStartDate"></param>
        /// <param name="lHeadlineWidth"></param>
        /// <param name="lMainContentHeight"></param>
        /// <returns></returns>
        public FastString goGetHeadlineHTML(ClientInfo oClientInfo, string sTimeType, DateTime dtStartDate, int lHeadlineWidth, int lMainContentHeight)
        {
            FastString ofs = new FastString();
            decimal lPixelPerDay;
            int lLeft;
            DateTime dtDate;

            // From here on, dtStartDate is the period start. Label positions and paging links are
            // all computed from it.
            dtStartDate = gdtGetTimeTypeStartDate(oClientInfo, sTimeType, dtStartDate);

            // Uses the same pixels-per-day formula as gsGetBarParameter, so the day labels and the
            // bars drawn from the same width line up.
            if (sTimeType.ToLower() == "month")
                lPixelPerDay = DataTypeFunctions.gcCCur((decimal)(lHeadlineWidth - 60) / mlGetMonthLength(oClientInfo, dtStartDate));
            else if (sTimeType.ToLower() == "quarter")
                lPixelPerDay = DataTypeFunctions.gcCCur((decimal)(lHeadlineWidth - 60) / mlGetQuarterLength(oClientInfo, dtStartDate));
            else if (sTimeType.ToLower() == "halfyear")
                lPixelPerDay = DataTypeFunctions.gcCCur((decimal)(lHeadlineWidth - 60) / mlGetHalfYearLength(oClientInfo, dtStartDate));
            else if (sTimeType.ToLower() == "year")
                lPixelPerDay = DataTypeFunctions.gcCCur((decimal)(lHeadlineWidth - 60) / mlGetYearLength(oClientInfo, dtStartDate));
            else if (sTimeType.ToLower() == "day")
                lPixelPerDay = DataTypeFunctions.gcCCur(lHeadlineWidth - 60);
            else
                lPixelPerDay = DataTypeFunctions.gcCCur((decimal)(lHeadlineWidth - 60) / mlGetWeekLength(oClientInfo));

            // Anfang Pfeil Zurück
            ofs.bAppend("<div class=\"divPaging\" style=\"left:" + 4 + "px;width:" + SCROLLWIDTH + "px\">");
            // In print mode the paging container is still written, but empty, with no link or
            // arrow image.
            if (!bPrintMode)
            {
                if (sTimeType.ToLower() == "month")
                {
                    // Snaps to the 1st of the month, and the link then targets the 1st of the
                    // month before.
                    dtStartDate = new DateTime(dtStartDate.Year, dtStartDate.Month, 1);
                    dtDate = dtStartDate.AddMonths(-1);
                    // The date is written as a short date string in the current culture, together
                    // with the time type, into the client-side mLoadNewPlanningSite call.
                    ofs.bAppend("<a href=\"javascript:mLoadNewPlanningSite('" + DataTypeFunctions.DateSerial(dtDate.Year, dtDate.Month, 1).ToShortDateString() + "','" + sTimeType + "')\">");
                }
                else if (sTimeType.ToLower() == "quarter")
                {
                    // Snaps the start to the first month of its quarter. For example, May becomes
                    // April 1st.
                    switch (dtStartDate.Month)
                    {
                        case 1:
                        case 2:
                        case 3:
                            dtStartDate = new DateTime(dtStartDate.Year, 1, 1);
                            break;
                        case 4:
                        case 5:
                        case 6:
                            dtStartDate = new DateTime(dtStartDate.Year, 4, 1);
                            break;
                        case 7:
                        case 8:
                        case 9:
                            dtStartDate = new DateTime(dtStartDate.Year, 7, 1);
                            break;
                        case 10:
                        case 11:
                        case 12:
                            dtStartDate = new DateTime(dtStartDate.Year, 10, 1);
                            break;
                    }

                    // Three months back gives the start of the previous quarter.
                    dtDate = dtStartDate.AddMonths(-3);
                    ofs.bAppend("<a href=\"javascript:mLoadNewPlanningSite('" + DataTypeFunctions.DateSerial(dtDate.Year, dtDate.Month, 1).ToShortDateString() + "','" + sTimeType + "')\">");
                }
                else if (sTimeType.ToLower() == "halfyear")
                {
                    // Months 1–6 snap to January 1st and months 7–12 to July 1st.
                    switch (dtStartDate.Month)
                    {
                        case 1:
                        case 2:
                        case 3:
                        case 4:
                        case 5:
                        case 6:
                            dtStartDate = new DateTime(dtStartDate.Year, 1, 1);
                            break;
                        case 7:
                        case 8:
                        case 9:
                        case 10:
                        case 11:
                        case 12:
                            dtStartDate = new DateTime(dtStartDate.Year, 7, 1);
                            break;
                    }

                    // Six months back is the start of the previous half year.
                    dtDate = dtStartDate.AddMonths(-6);
                    ofs.bAppend("<a href=\"javascript:mLoadNewPlanningSite('" + DataTypeFunctions.DateSerial(dtDate.Year, dtDate.Month, 1).ToShortDateString() + "','" + sTimeType + "')\">");
                }
                else if (sTimeType.ToLower() == "year")
                {
                    // Points to January 1st of the previous year.
                    dtDate = new DateTime(dtStartDate.AddYears(-1).Year, 1, 1);
                    ofs.bAppend("<a href=\"javascript:mLoadNewPlanningSite('" + DataTypeFunctions.DateSerial(dtDate.Year, dtDate.Month, 1).ToShortDateString() + "','" + sTimeType + "')\">");
                }
                else if (sTimeType.ToLower() == "day")
                {
                    // Day mode pages one day at a time and keeps the day in the link.
                    dtDate = dtStartDate.AddDays(-1);
                    ofs.bAppend("<a href=\"javascript:mLoadNewPlanningSite('" + DataTypeFunctions.DateSerial(dtDate.Year, dtDate.Month, dtDate.Day).ToShortDateString() + "','" + sTimeType + "')\">");
                }
                else
                {
                    // In week mode the normalised start is a Monday, so the default case applies.
                    // Monday counts as 1, which gives −(1 + 6) = −7 days, the previous Monday.
                    switch (dtStartDate.DayOfWeek)
                    {
                        case DayOfWeek.Sunday:
                            dtDate = dtStartDate.AddDays(-13);
                            break;
                        default:
                            dtDate = dtStartDate.AddDays(-1 * ((int)dtStartDate.DayOfWeek + 6));
                            break;
                    }

                    ofs.bAppend("<a href=\"javascript:mLoadNewPlanningSite('" + DataTypeFunctions.DateSerial(dtDate.Year, dtDate.Month, dtDate.Day).ToShortDateString() + "','" + sTimeType + "')\">");
                }
                /* Anfang Pfeil Zurück */
                ofs.bAppend("<img src=\"" + oClientInfo.sWebPageRoot + "/images/planningtable/paging_rewind.png\" border=\"0\" width=\"16\" height=\"16\"></img>");
                ofs.bAppend("</a>");
            }
            // Closes the left paging column. It stays in place even in print mode, so the labels
            // keep their offsets.
            ofs.bAppend("</div>");
            // Vertical separator at the left edge of the time axis, as tall as the content area.
            ofs.bAppend("<div class=\"divDaySeparator\" style=\"left:" + -2 + "px;height:" + lMainContentHeight.ToString() + "px\">&nbsp;</div>");

            /*  Label für die Tage einfügen */
            if (sTimeType.ToLower() == "month")
            {
                // The index runs from 0 to days − 1, so each day of the month gets exactly one
                // label.
                int lLength = mlGetMonthLength(oClientInfo, dtStartDate) - 1;
                for (int lCount = 0; lCount <= lLength; lCount++)
                {
                    // Each label starts at SCROLLWIDTH plus a whole number of day widths, rounded.
                    // At 30.32 px/day, day index 10 gives 30 + 303.2 = 333.2, which becomes 333.
                    lLeft = DataTypeFunctions.glCInt(DataTypeFunctions.gcRound(SCROLLWIDTH + lCount * lPixelPerDay, 0, DataTypeFunctions.wfEnumRoundMode.wfRoundModeNormal));
                    // The label width is the day width rounded once. Summed over many days it can
                    // drift by a few pixels from the unrounded left positions.
                    mGetMonthDayLabel(oClientInfo, DataTypeFunctions.glCInt((DataTypeFunctions.gcRound(lPixelPerDay, 0, DataTypeFunctions.wfEnumRoundMode.wfRoundModeNormal))), lLeft, 
                        lMainContentHeight, dtStartDate.AddDays(lCount), ofs);
                }
            }
            else if (sTimeType.ToLower() == "quarter")
            {
                int lLength = mlGetQuarterLength(oClientInfo, dtStartDate) - 1;
                for (int lCount = 0; lCount <= lLength; lCount++)
                {
                    lLeft = DataTypeFunctions.glCInt(DataTypeFunctions.gcRound(SCROLLWIDTH + lCount * lPixelPerDay, 0, DataTypeFunctions.wfEnumRoundMode.wfRoundModeNormal));
                    mGetQuarterDayLabel(oClientInfo, DataTypeFunctions.glCInt((DataTypeFunctions.gcRound(lPixelPerDay, 0, DataTypeFunctions.wfEnumRoundMode.wfRoundModeNormal))), lLeft,
                        lMainContentHeight, dtStartDate.AddDays(lCount), ofs);
                }
            }
            else if (sTimeType.ToLower() == "halfyear")
            {
                int lLength = mlGetHalfYearLength(oClientInfo, dtStartDate) - 1;
                for (int lCount = 0; lCount <= lLength; lCount++)
                {
                    lLeft = DataTypeFunctions.glCInt(DataTypeFunctions.gcRound(SCROLLWIDTH + lCount * lPixelPerDay, 0, DataTypeFunctions.wfEnumRoundMode.wfRoundModeNormal));
                    mGetHalfYearDayLabel(oClientInfo, DataTypeFunctions.glCInt((DataTypeFunctions.gcRound(lPixelPerDay, 0, DataTypeFunctions.wfEnumRoundMode.wfRoundModeNormal))), lLeft,
                        lMainContentHeight, dtStartDate.AddDays(lCount), ofs);
                }
            }
            else if (sTimeType.ToLower() == "year")
            {
                int lLength = mlGetYearLength(oClientInfo, dtStartDate) - 1;
                for (int lCount = 0; lCount <= lLength; lCount++)
                {
                    lLeft = DataTypeFunctions.glCInt(DataTypeFunctions.gcRound(SCROLLWIDTH + lCount * lPixelPerDay, 0, DataTypeFunctions.wfEnumRoundMode.wfRoundModeNormal));
                    mGetYearDayLabel(oClientInfo, DataTypeFunctions.glCInt((DataTypeFunctions.gcRound(lPixelPerDay, 0, DataTypeFunctions.wfEnumRoundMode.wfRoundModeNormal))), lLeft,
                        lMainContentHeight, dtStartDate.AddDays(lCount), ofs);
                }
            }
            else if (sTimeType.ToLower() == "day")
            {
                // A day view has a single label spanning the whole usable width, starting after
                // the paging column.
                lLeft = SCROLLWIDTH;
                // Here pixels per day equal the whole usable width, which mGetDayDayLabel then
                // splits into hour lines.
                mGetDayDayLabel(oClientInfo, DataTypeFunctions.glCInt(lPixelPerDay), lLeft, lMainContentHeight, dtStartDate, ofs);
            }
            else
            {
                // The week view shows only the configured number of days, 5 by default, even
                // though the period end date covers seven days.
                int lLength = mlGetWeekLength(oClientInfo) - 1;
                for (int lCount = 0; lCount <= lLength; lCount++)
                {
                    // Same left-edge rounding as the month loop. At 188 px/day, Tuesday, index 1,
                    // starts at 218.
                    lLeft = DataTypeFunctions.glCInt(DataTypeFunctions.gcRound(SCROLLWIDTH + lCount * lPixelPerDay, 0, DataTypeFunctions.wfEnumRoundMode.wfRoundModeNormal));
                    mGetWeekDayLabel(oClientInfo, DataTypeFunctions.glCInt((DataTypeFunctions.gcRound(lPixelPerDay, 0, DataTypeFunctions.wfEnumRoundMode.wfRoundModeNormal))), lLeft, 
                        lMainContentHeight, dtStartDate.AddDays(lCount), ofs);
                }
            }

            /* Anfang Pfeil Vorwärts */
            ofs.bAppend("<div class=\"divPaging\" style=\"right:" + -3 + "px;width:" + SCROLLWIDTH + "px\">");
            // The forward link is omitted in print mode, just like the back link.
            if (!bPrintMode)
            {
                if (sTimeType.ToLower() == "month")
                {
                    // The next period starts at the following month.
                    dtDate = dtStartDate.AddMonths(1);
                    ofs.bAppend("<a href=\"javascript:mLoadNewPlanningSite('" + DataTypeFunctions.DateSerial(dtDate.Year, dtDate.Month, 1).ToShortDateString() + "','" + sTimeType + "')\">");
                }
                else if (sTimeType.ToLower() == "quarter")
                {
                    // Adds three months to the quarter start that was snapped above, giving the
                    // next quarter.
                    dtDate = dtStartDate.AddMonths(3);
                    ofs.bAppend("<a href=\"javascript:mLoadNewPlanningSite('" + DataTypeFunctions.DateSerial(dtDate.Year, dtDate.Month, 1).ToShortDateString() + "','" + sTimeType + "')\">");
                }
                else if (sTimeType.ToLower() == "halfyear")
                {
                    // Six months after the snapped half-year start.
                    dtDate = dtStartDate.AddMonths(6);
                    ofs.bAppend("<a href=\"javascript:mLoadNewPlanningSite('" + DataTypeFunctions.DateSerial(dtDate.Year, dtDate.Month, 1).ToShortDateString() + "','" + sTimeType + "')\">");
                }
                else if (sTimeType.ToLower() == "year")
                {
                    // January 1st of the next year.
                    dtDate = new DateTime(dtStartDate.AddYears(1).Year, 1, 1);
                    ofs.bAppend("<a href=\"javascript:mLoadNewPlanningSite('" + DataTypeFunctions.DateSerial(dtDate.Year, dtDate.Month, 1).ToShortDateString() + "','" + sTimeType + "')\">");
                }
                else if (sTimeType.ToLower() == "day")
                {
                    // The next calendar day.
                    dtDate = dtStartDate.AddDays(1);
                    ofs.bAppend("<a href=\"javascript:mLoadNewPlanningSite('" + DataTypeFunctions.DateSerial(dtDate.Year, dtDate.Month, dtDate.Day).ToShortDateString() + "','" + sTimeType + "')\">");
                }
                else
                {
                    // For the Monday start, 8 − 1 = 7 days, which is the following Monday.
                    switch (dtStartDate.DayOfWeek)
                    {
                        case DayOfWeek.Sunday:
                            dtDate = dtStartDate.AddDays(1);
                            break;
                        default:
                            // The week link uses the day as well, so paging can land on any
                            // Monday.
                            dtDate = dtStartDate.AddDays(8 - (int)dtStartDate.DayOfWeek);
                            break;
                    }

                    ofs.bAppend("<a href=\"javascript:mLoadNewPlanningSite('" + DataTypeFunctions.DateSerial(dtDate.Year, dtDate.Month, dtDate.Day).ToShortDateString() + "','" + sTimeType + "')\">");
                }
                /* Ende Pfeil Vorwärts */
                ofs.bAppend("<img src=\"" + oClientInfo.sWebPageRoot + "/images/planningtable/paging_forward.png\" border=\"0\" width=\"16\" height=\"16\"></img>");
                ofs.bAppend("</a>");
            }
            ofs.bAppend("</div>");
            // Separator on the right edge, placed SCROLLWIDTH from the right so it sits just left
            // of the forward column.
            ofs.bAppend("<div class=\"divDaySeparator\" style=\"height:" + lMainContentHeight.ToString() + "px;right:" + SCROLLWIDTH + "px\">&nbsp;</div>");

            /* die Labels für die einzelen Zeitabschnitte */
            if (sTimeType.ToLower() == "month")
            {
                // Centres a roughly 200 px wide title: half the headline width minus 100. For a
                // width of 1000, the title starts at 400.
                lLeft = DataTypeFunctions.glCInt(lHeadlineWidth / 2m) - 100;
                ofs.bAppend("<div class=\"divMonthLabel\" style=\"left:" + lLeft.ToString() + "px\">");
                ofs.bAppend(msGetMonthLabel(oClientInfo, dtStartDate));
                ofs.bAppend(" " + dtStartDate.Year.ToString());
                ofs.bAppend("</div>");
            }
            else if (sTimeType.ToLower() == "quarter")
            {
                // In quarter mode each month gets a third of the usable width. For a width of 1000
                // this is 940 / 3 ≈ 313.3 px.
                decimal ldMonthWidth = DataTypeFunctions.gcCCur((decimal)(lHeadlineWidth - 60) / 3);
                // The first month label is offset so that its 200 px box is centred in its band:
                // 313.3 / 2 − 100 ≈ 57.
                lLeft = DataTypeFunctions.glCInt((ldMonthWidth / 2) - 100);

                for (int lLength = 0; lLength <= 2; lLength++)
                {
                    // Each month label is shifted by one band per month. Double-clicking passes
                    // that month's first day to the client-side mOpenMonth.
                    ofs.bAppend("<div ondblclick=\"mOpenMonth('" + dtStartDate.AddMonths(lLength).ToString() + "')\" class=\"divMonthLabel\" style=\"cursor:hand;left:" + DataTypeFunctions.glCInt(lLeft + lLength * ldMonthWidth).ToString() + "px\">");
                    ofs.bAppend(msGetMonthLabel(oClientInfo, dtStartDate.AddMonths(lLength)));
                    // The year of the period start is shown. A quarter never crosses a year
                    // boundary after normalisation.
                    ofs.bAppend(" " + dtStartDate.Year.ToString());
                    ofs.bAppend("</div>");
                }
            }
            else if (sTimeType.ToLower() == "halfyear")
            {
                // Half-year bands are a sixth of the usable width each, so 940 / 6 ≈ 156.7 px.
                decimal ldMonthWidth = DataTypeFunctions.gcCCur((decimal)(lHeadlineWidth - 60) / 6);
                // The smaller label is centred with 50 px instead of 100 px and moved past the
                // paging column: 78.3 − 50 + 30 ≈ 58.
                lLeft = DataTypeFunctions.glCInt(ldMonthWidth / 2 - 50) + SCROLLWIDTH;

                for (int lLength = 0; lLength <= 5; lLength++)
                {
                    ofs.bAppend("<div ondblclick=\"mOpenMonth('" + dtStartDate.AddMonths(lLength).ToString() + "')\" class=\"divMonthLabelSmall\" style=\"cursor:hand;left:" + DataTypeFunctions.glCInt(lLeft + lLength * ldMonthWidth).ToString() + "px\">");
                    ofs.bAppend(msGetMonthLabel(oClientInfo, dtStartDate.AddMonths(lLength)));
                    ofs.bAppend("</div>");
                }

                // Writes the year as a centred overall title above the month labels.
                lLeft = DataTypeFunctions.glCInt(lHeadlineWidth / 2m) - 100;
                ofs.bAppend("<div class=\"divMonthLabel\" style=\"left:" + lLeft.ToString() + "px\">");
                ofs.bAppend(dtStartDate.Year);
                ofs.bAppend("</div>");
            }
            else if (sTimeType.ToLower() == "year")
            {
                // Year bands are a twelfth of the width, so 940 / 12 ≈ 78.3 px per month.
                decimal ldMonthWidth = DataTypeFunctions.gcCCur((decimal)(lHeadlineWidth - 60) / 12);
                // The tiny month label is centred with 35 px and shifted past the paging column:
                // 39.2 − 35 + 30 ≈ 34 for a width of 1000.
                lLeft = DataTypeFunctions.glCInt(ldMonthWidth / 2 - 35) + SCROLLWIDTH;

                for (int lLength = 0; lLength <= 11; lLength++)
                {
                    ofs.bAppend("<div ondblclick=\"mOpenMonth('" + dtStartDate.AddMonths(lLength).ToString() + "')\" class=\"divMonthLabelTiny\" style=\"cursor:hand;left:" + DataTypeFunctions.glCInt(lLeft + lLength * ldMonthWidth).ToString() + "px\">");
                    ofs.bAppend(msGetMonthLabel(oClientInfo, dtStartDate.AddMonths(lLength)));
                    ofs.bAppend("</div>");
                }

                lLeft = DataTypeFunctions.glCInt(lHeadlineWidth / 2m) - 100;
                ofs.bAppend("<div class=\"divMonthLabel\" style=\"left:" + lLeft.ToString() + "px\">");
                ofs.bAppend(dtStartDate.Year);
                ofs.bAppend("</div>");
            }

            return ofs;
        }
        /// <summary>
        /// Verschiebt einen Balken um die angegebene Distanz.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sTimeType"></param>
        /// <param name="dtStartDate"></param>
        /// <param name="lWidth"></param>
        /// <param name="sBarID"></param>
        /// <param name="lMovingDistance"></param>
        /// <returns></returns>
        public bool gbMoveBar(ClientInfo oClientInfo, string sTimeType, DateTime dtStartDate, int lWidth, string sBarID, int lMovingDistance)
        {
            int lDayWidth;
            decimal cHourWidth = 0, cDayWidth = 0;
            string sDayLength;
            int lWorkTimeBegin, lWorkTimeEnd;
            decimal lDistance;
            BarParameters oBarParams;
            DateTime dtNewStartDate;

            // The pixel distance is applied to the bar's stored start, so the bar is read fresh
            // before the move.
            oBarParams = goGetBarParams(oClientInfo, sBarID);
            // The base hook returns null, so the move fails here unless a subclass supplies bar
            // data.
            if (oBarParams == null) return false;

            if (sTimeType.ToLower() == "month")
            {
                // In month mode the day width is rounded to whole pixels first. With lWidth 1000
                // and 31 days, 940 / 31 gives 30.
                lDayWidth = DataTypeFunctions.glCInt((lWidth - 60m) / mlGetMonthLength(oClientInfo, dtStartDate));

                // Pixels per hour: 30 / 24 = 1.25.
                cHourWidth = DataTypeFunctions.gcCCur((decimal)lDayWidth / 24);

                // The drag is converted into hours. A 50 px drag at 1.25 px/hour is 40 hours.
                lDistance = lMovingDistance / cHourWidth;
                dtNewStartDate = oBarParams.dtStartDate.AddHours((double)lDistance);
                // Cuts minutes and seconds off, so in month mode a bar always lands on a full
                // hour. A bar at 09:00 moved 40 hours ends at 01:00 two days later.
                dtNewStartDate = new DateTime(dtNewStartDate.Year, dtNewStartDate.Month, dtNewStartDate.Day, dtNewStartDate.Hour, 0, 0);
            }
            else if (sTimeType.ToLower() == "quarter")
            {
                lDayWidth = DataTypeFunctions.glCInt((lWidth - 60m) / mlGetQuarterLength(oClientInfo, dtStartDate));

                cHourWidth = DataTypeFunctions.gcCCur((decimal)lDayWidth / 24);

                lDistance = lMovingDistance / cHourWidth;
                dtNewStartDate = oBarParams.dtStartDate.AddHours((double)lDistance);
                dtNewStartDate = new DateTime(dtNewStartDate.Year, dtNewStartDate.Month, dtNewStartDate.Day, dtNewStartDate.Hour, 0, 0);
            }
            else if (sTimeType.ToLower() == "halfyear")
            {
                // Half-year day width is the whole-pixel quotient as well, for example 940 / 181
                // gives about 5.
                lDayWidth = DataTypeFunctions.glCInt((lWidth - 60m) / mlGetHalfYearLength(oClientInfo, dtStartDate));

                // The drag is measured in fractional days: 23 px at 5 px/day is 4.6 days.
                lDistance = DataTypeFunctions.gcCCur((decimal)lMovingDistance / lDayWidth);

                dtNewStartDate = oBarParams.dtStartDate.AddDays((double)lDistance);

                // Drops the time of day, so in half-year mode a bar always starts at midnight. A
                // midnight bar moved 4.6 days lands at midnight four days later.
                dtNewStartDate = new DateTime(dtNewStartDate.Year, dtNewStartDate.Month, dtNewStartDate.Day, 0, 0, 0);
            }
            else if (sTimeType.ToLower() == "year")
            {
                lDayWidth = DataTypeFunctions.glCInt((lWidth - 60m) / mlGetYearLength(oClientInfo, dtStartDate));

                lDistance = DataTypeFunctions.gcCCur((decimal)lMovingDistance / lDayWidth);

                dtNewStartDate = oBarParams.dtStartDate.AddDays((double)lDistance);

                dtNewStartDate = new DateTime(dtNewStartDate.Year, dtNewStartDate.Month, dtNewStartDate.Day, 0, 0, 0);
            }
            else if (sTimeType.ToLower() == "day")
            {
                // In day mode the whole usable width is one day, so 940 px are one day.
                lDayWidth = DataTypeFunctions.glCInt(lWidth - 60);

                // A 94 px drag is therefore 0.1 day, which is 2.4 hours.
                lDistance = DataTypeFunctions.gcCCur((decimal)lMovingDistance / lDayWidth);

                dtNewStartDate = oBarParams.dtStartDate.AddDays((double)lDistance);

                // Keeps the time down to the second but drops any fraction below one second.
                dtNewStartDate = new DateTime(dtNewStartDate.Year, dtNewStartDate.Month, dtNewStartDate.Day, dtNewStartDate.Hour, dtNewStartDate.Minute, dtNewStartDate.Second);

            }
            else
            {
                // Week mode measures the drag in working minutes, based on a whole-pixel day
                // width. At 1000 px and 5 days this is 188.
                lDayWidth = DataTypeFunctions.glCInt((lWidth - 60m) / mlGetWeekLength(oClientInfo));

                // The working day is read as "begin-end" in whole hours, with "0-24" as default.
                // The split below does not fall back on other values here.
                sDayLength = msGetDayLength(oClientInfo);
                lWorkTimeBegin = DataTypeFunctions.glCInt(StringFunctions.Split(sDayLength, "-")[0]);
                lWorkTimeEnd = DataTypeFunctions.glCInt(StringFunctions.Split(sDayLength, "-")[1]);

                // Despite its name, cDayWidth holds pixels per working minute. With 188 px and
                // "8-16" this is 188 / 480 ≈ 0.39.
                cDayWidth = DataTypeFunctions.gcCCur((decimal)lDayWidth / ((lWorkTimeEnd - lWorkTimeBegin) * 60));

                // Working minutes to move: 94 px / 0.39 ≈ 240 minutes.
                lDistance = DataTypeFunctions.gcCCur(lMovingDistance / cDayWidth);

                dtNewStartDate = oBarParams.dtStartDate;

                // The move goes minute by minute so that time outside working hours can be skipped
                // on the way.
                int lMinutes = DataTypeFunctions.glCInt(lDistance);
                // Positive values move forward. Zero and negative values take the second branch,
                // where zero runs no step.
                if (lMinutes > 0)
                {
                    while (lMinutes > 0)
                    {
                        // Adds one minute per step, and only working minutes consume the count.
                        dtNewStartDate = dtNewStartDate.AddMinutes(1);

                        // wenn die neue Zeit nach dem Arbeitsende liegt, dann auf den Arbeitsbeginn des nächsten Tages verschieben
                        if (dtNewStartDate.Hour >= lWorkTimeEnd && dtNewStartDate.Minute > 0)
                        {
                            // Past the end hour, jumps over the night to the same minute offset at
                            // the next day's start. With "8-16", 16:01 plus 8 hours gives 00:01,
                            // and plus 8 more gives 08:01. Exactly 16:00 still counts as working
                            // time because the minute must be above zero. With the default "0-24"
                            // no hour reaches 24, so nothing is skipped.
                            dtNewStartDate = dtNewStartDate.AddHours(24 - lWorkTimeEnd);
                            dtNewStartDate = dtNewStartDate.AddHours(lWorkTimeBegin);
                        }

                        lMinutes = lMinutes - 1;
                    }
                }
                else
                {
                    // A negative distance moves back one minute at a time until it reaches zero.
                    while (lMinutes < 0)
                    {
                        dtNewStartDate = dtNewStartDate.AddMinutes(-1);

                        // wenn die neue Zeit vor dem Arbeitsbeginn liegt, dann in die Arbeitszeit des vorherigen Tages verschieben
                        if (dtNewStartDate.Hour < lWorkTimeBegin)
                        {
                            // Before the start hour, jumps back over the night. With "8-16", 07:59
                            // minus 8 hours is 23:59 of the day before, and minus 8 more is 15:59.
                            dtNewStartDate = dtNewStartDate.AddHours(lWorkTimeBegin * -1);
                            dtNewStartDate = dtNewStartDate.AddHours((24 - lWorkTimeEnd) * -1);
                        }

                        lMinutes = lMinutes + 1;
                    }
                }
            }

            // Balken verschieben
            if (!gbMoveBar(oClientInfo, oBarParams, dtNewStartDate)) return false;

            /* Start- und Endzeit des verschobenene Balken festhalten damit in der JS mOpenBar(.) dies überprüft werden kann. */
            BarParameters oBarParamsSecond = new BarParameters();
            // Rereads the bar after saving, to get the start and end that were actually stored.
            // The empty object created on the line above is replaced at once.
            oBarParamsSecond = goGetBarParams(oClientInfo, sBarID);

            // The first pair keeps the range as read before the move, so the refresh can also
            // redraw bars in the area the bar has left.
            ClientValues.gbSetClientValue(oClientInfo, "PlanningTable_MoveBar_StartFirst", oBarParams.dtStartDate);
            ClientValues.gbSetClientValue(oClientInfo, "PlanningTable_MoveBar_EndFirst", oBarParams.dtEndDate);
            // The second pair is the stored range after the move. Together with the first pair,
            // gsGetAllRowBarParameters uses these four keys to pick the bars to return.
            ClientValues.gbSetClientValue(oClientInfo, "PlanningTable_MoveBar_StartSecond", oBarParamsSecond.dtStartDate);
            ClientValues.gbSetClientValue(oClientInfo, "PlanningTable_MoveBar_EndSecond", oBarParamsSecond.dtEndDate);

            // The return is true only when the save hook succeeded. The client values are written
            // only in that case.
            return true;
        }
        /// <summary>
        /// Holt die IDs der Zeilen.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="dtStartDate"></param>
        /// <param name="dtEndDate"></param>
        /// <param name="sParentRowID"></param>
        /// <param name="oDynParams"></param>
        /// <returns></returns>
        protected virtual Collection goGetRowIDs(ClientInfo oClientInfo, DateTime dtStartDate, DateTime dtEndDate, string sParentRowID, DynamicObject oDynParams)
        {
            // Base hook with no rows. A subclass overrides this, or the overload with the time
            // type, to supply row IDs for the window and parent row.
            return new Collection();
        }
        /// <summary>
        /// Holt die IDs der Zeilen.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="dtStartDate"></param>
        /// <param name="dtEndDate"></param>
        /// <param name="sParentRowID"></param>
        /// <param name="oDynParams"></param>
        /// <param name="sTimeType"></param>
        /// <returns></returns>
        protected virtual Collection goGetRowIDs(ClientInfo oClientInfo, DateTime dtStartDate, DateTime dtEndDate, string sParentRowID, DynamicObject oDynParams, string sTimeType)
        {
            // The public methods always call this overload. By default it drops the time type and
            // forwards, so an override may implement either signature.
            return goGetRowIDs(oClientInfo, dtStartDate, dtEndDate, sParentRowID, oDynParams);
        }
        /// <summary>
        /// Holt die IDs der Balken.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="dtStartDate"></param>
        /// <param name="dtEndDate"></param>
        /// <param name="sRowID"></param>
        /// <param name="oDynParams"></param>
        /// <returns></returns>
        protected virtual Collection goGetBarIDs(ClientInfo oClientInfo, DateTime dtStartDate, DateTime dtEndDate, string sRowID, DynamicObject oDynParams)
        {
            // Base hook with no bars, to be overridden with the bar IDs that fall inside the date
            // window of a row.
            return new Collection();
        }
        /// <summary>
        /// Holt die IDs der Balken.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="dtStartDate"></param>
        /// <param name="dtEndDate"></param>
        /// <param name="sRowID"></param>
        /// <param name="oDynParams"></param>
        /// <param name="sTimeType"></param>
        /// <returns></returns>
        protected virtual Collection goGetBarIDs(ClientInfo oClientInfo, DateTime dtStartDate, DateTime dtEndDate, string sRowID, DynamicObject oDynParams, string sTimeType)
        {
            // Forwarding overload for bar IDs, with the same pattern as the row version. The
            // public methods call this one.
            return goGetBarIDs(oClientInfo, dtStartDate, dtEndDate, sRowID, oDynParams);
        }
        /// <summary>
        /// Holt die Parameter für die gewünschte Zeile.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sRowID"></param>
        /// <returns></returns>
        protected virtual RowParameters goGetRowParams(ClientInfo oClientInfo, string sRowID)
        {
            // Base hook returns null, which gsGetRowParameter would dereference at once, so
            // subclasses with rows must override it.
            return null;
        }
        /// <summary>
        /// Holt die Parameter für den gewünschten Balken.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sBarID"></param>
        /// <returns></returns>
        protected virtual BarParameters goGetBarParams(ClientInfo oClientInfo, string sBarID)
        {
            // Base hook returns null. gbMoveBar treats null as failure, and gsGetBarParameter
            // reads the result without a check.
            return null;
        }
        /// <summary>
        /// Verschiebung Balken im Datenbank speichern
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="oBarParams"></param>
        /// <param name="dtNewStartDate"></param>
        /// <returns></returns>
        protected virtual bool gbMoveBar(ClientInfo oClientInfo, BarParameters oBarParams, DateTime dtNewStartDate)
        {
            // The default save reports a translated error into the client's error list and fails,
            // so a move stays unsaved unless a subclass overrides this.
            oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bewegung konnte nicht gespeichert werden."));
            return false;
        }
        #region "in der Klasse PlanningTable verwendete Methoden"
        /// <summary>
        /// Gibt das Enddatum anhand des Datums zurück.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sTimeType"></param>
        /// <param name="dtStartDate"></param>
        /// <returns></returns>
        public static DateTime gdtGetTimeTypeEndDate(ClientInfo oClientInfo, string sTimeType, DateTime dtStartDate)
        {
            // Returns the inclusive last day and expects a period start. A month start of the 1st
            // of a 30-day month gives the 30th, and a week start of Monday gives Sunday, seven
            // days in all regardless of the configured week length. Day mode returns the start
            // itself. The comparison ignores case, and any unrecognised type is treated as a week.
            if (sTimeType.ToLower() == "month")
                return dtStartDate.AddMonths(1).AddDays(-1);
            else if (sTimeType.ToLower() == "quarter")
                return dtStartDate.AddMonths(3).AddDays(-1);
            else if (sTimeType.ToLower() == "halfyear")
                return dtStartDate.AddMonths(6).AddDays(-1);
            else if (sTimeType.ToLower() == "year")
                return dtStartDate.AddYears(1).AddDays(-1);
            else if (sTimeType.ToLower() == "day")
                return dtStartDate;
            else
                return dtStartDate.AddDays(6);
        }
        /// <summary>
        /// Gibt das Startdatum anhand des Datums zurück.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sTimeType"></param>
        /// <param name="dtDate"></param>
        /// <returns></returns>
        public static DateTime gdtGetTimeTypeStartDate(ClientInfo oClientInfo, string sTimeType, DateTime dtDate)
        {
            // The outer switch groups months by quarter, so each group can pick the quarter and
            // half-year start that fit it. Month, quarter, half-year, year and day return from
            // inside the switch and drop the time of day.
            switch (dtDate.Month)
            {
                case 1:
                case 2:
                case 3:
                    // For example, February in quarter mode gives January 1st, in half-year mode
                    // January 1st, and in month mode February 1st.
                    if (sTimeType.ToLower() == "month")
                        return new DateTime(dtDate.Year, dtDate.Month, 1);
                    else if (sTimeType.ToLower() == "quarter")
                        return new DateTime(dtDate.Year, 1, 1);
                    else if (sTimeType.ToLower() == "halfyear")
                        return new DateTime(dtDate.Year, 1, 1);
                    else if (sTimeType.ToLower() == "year")
                        return new DateTime(dtDate.Year, 1, 1);
                    else if (sTimeType.ToLower() == "day")
                        return new DateTime(dtDate.Year, dtDate.Month, dtDate.Day);
                    break;
                case 4:
                case 5:
                case 6:
                    if (sTimeType.ToLower() == "month")
                        return new DateTime(dtDate.Year, dtDate.Month, 1);
                    else if (sTimeType.ToLower() == "quarter")
                        return new DateTime(dtDate.Year, 4, 1);
                    else if (sTimeType.ToLower() == "halfyear")
                        return new DateTime(dtDate.Year, 1, 1);
                    else if (sTimeType.ToLower() == "year")
                        return new DateTime(dtDate.Year, 1, 1);
                    else if (sTimeType.ToLower() == "day")
                        return new DateTime(dtDate.Year, dtDate.Month, dtDate.Day);
                    break;
                case 7:
                case 8:
                case 9:
                    if (sTimeType.ToLower() == "month")
                        return new DateTime(dtDate.Year, dtDate.Month, 1);
                    else if (sTimeType.ToLower() == "quarter")
                        return new DateTime(dtDate.Year, 7, 1);
                    else if (sTimeType.ToLower() == "halfyear")
                        return new DateTime(dtDate.Year, 7, 1);
                    else if (sTimeType.ToLower() == "year")
                        return new DateTime(dtDate.Year, 1, 1);
                    else if (sTimeType.ToLower() == "day")
                        return new DateTime(dtDate.Year, dtDate.Month, dtDate.Day);
                    break;
                case 10:
                case 11:
                case 12:
                    if (sTimeType.ToLower() == "month")
                        return new DateTime(dtDate.Year, dtDate.Month, 1);
                    else if (sTimeType.ToLower() == "quarter")
                        return new DateTime(dtDate.Year, 10, 1);
                    else if (sTimeType.ToLower() == "halfyear")
                        return new DateTime(dtDate.Year, 7, 1);
                    else if (sTimeType.ToLower() == "year")
                        return new DateTime(dtDate.Year, 1, 1);
                    else if (sTimeType.ToLower() == "day")
                        return new DateTime(dtDate.Year, dtDate.Month, dtDate.Day);
                    break;
            }

            if (sTimeType.ToLower() == "month" || sTimeType.ToLower() == "quarter" || sTimeType.ToLower() == "halfyear")
            {
                return new DateTime(dtDate.Year, dtDate.Month, 1);
            }
            else
            {
                // Week mode and any unrecognised type fall through to here and go back to the
                // Monday of the same week, without the time of day. A Thursday moves three days
                // back.
                switch (dtDate.DayOfWeek)
                {
                    case DayOfWeek.Monday:
                        return dtDate.Date;
                    case DayOfWeek.Tuesday:
                        return dtDate.AddDays(-1).Date;
                    case DayOfWeek.Wednesday:
                        return dtDate.AddDays(-2).Date;
                    case DayOfWeek.Thursday:
                        return dtDate.AddDays(-3).Date;
                    case DayOfWeek.Friday:
                        return dtDate.AddDays(-4).Date;
                    case DayOfWeek.Saturday:
                        return dtDate.AddDays(-5).Date;
                    case DayOfWeek.Sunday:
                        return dtDate.AddDays(-6).Date;
                }
            }
            // The current date is used as a last resort when no branch has returned.
            return DateTime.Now.Date;
        }
        /// <summary>
        /// Gibt die Länge des Quartals zurück.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="dtDate"></param>
        /// <returns></returns>
        private int mlGetQuarterLength(ClientInfo oClientInfo, DateTime dtDate)
        {
            int lLength = 0;

            // Adds up the lengths of three consecutive months starting at dtDate's month. From
            // January in a non-leap year this is 31 + 28 + 31 = 90.
            for (int lCount = 0; lCount <= 2; lCount++)
            {
                lLength = lLength + DateTime.DaysInMonth(dtDate.AddMonths(lCount).Year, dtDate.AddMonths(lCount).Month);
            }
            return lLength;
        }
        /// <summary>
        /// Gibt den die Länge des Halbjahres zurück.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="dtDate"></param>
        /// <returns></returns>
        private int mlGetHalfYearLength(ClientInfo oClientInfo, DateTime dtDate)
        {
            int lLength = 0;

            // Six months from the given month: January to June is 181 days, or 182 in a leap year,
            // and July to December is 184.
            for (int lCount = 0; lCount <= 5; lCount++)
            {
                lLength = lLength + DateTime.DaysInMonth(dtDate.AddMonths(lCount).Year, dtDate.AddMonths(lCount).Month);
            }
            return lLength;
        }
        /// <summary>
        /// Gibt den die Länge des Jahres zurück.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="dtDate"></param>
        /// <returns></returns>
        private int mlGetYearLength(ClientInfo oClientInfo, DateTime dtDate)
        {
            int lLength = 0;

            // Twelve months from the given month, so 365 or 366 days. Starting at January after
            // normalisation, this is the calendar year.
            for (int lCount = 0; lCount <= 11; lCount++)
            {
                lLength = lLength + DateTime.DaysInMonth(dtDate.AddMonths(lCount).Year, dtDate.AddMonths(lCount).Month);
            }
            return lLength;
        }
        /// <summary>
        /// Gibt die Länge des Monats zurück.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="dtDate"></param>
        /// <returns></returns>
        private int mlGetMonthLength(ClientInfo oClientInfo, DateTime dtDate)
        {
            // Days in dtDate's month. The day of the month does not matter.
            return DateTime.DaysInMonth(dtDate.Year, dtDate.Month);
        }
        /// <summary>
        /// Gibt die Länge der Zeitachse zurück.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <returns></returns>
        private int mlGetWeekLength(ClientInfo oClientInfo)
        {
            // The number of days shown in week mode, stored as a general property per table name
            // with a default of 5. This value divides the width in every week-mode pixel
            // calculation.
            return GeneralProperties.glGetGeneralProperty(oClientInfo, "PlanningTableWeekLength_" + sTableName, 5, 0, 0);
        }
        /// <summary>
        /// Gibt die Länge einer beliebigen Zeitspanne im Planning Table zurück.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="dtStartDate"></param>
        /// <param name="dtEndDate"></param>
        /// <param name="cDayWidth"></param>
        /// <returns></returns>
        private int mlGetTimeSpanLength(ClientInfo oClientInfo, DateTime dtStartDate, DateTime dtEndDate, decimal cDayWidth)
        {
            string sDayLength;
            int lWorkTimeBegin, lWorkTimeEnd;
            DateTime dtD;
            double cMinuteWidth;
            double lLength = 0;

            // Working hours as "begin-end", for example "8-16". There is no fallback here if the
            // text has no '-'.
            sDayLength = msGetDayLength(oClientInfo);
            lWorkTimeBegin = DataTypeFunctions.glCInt(StringFunctions.Split(sDayLength, "-")[0]);
            lWorkTimeEnd = DataTypeFunctions.glCInt(StringFunctions.Split(sDayLength, "-")[1]);

            // Pixels per working minute. At 188 px/day and "8-16", this is 188 / 480 ≈ 0.39.
            cMinuteWidth = (double)cDayWidth / ((lWorkTimeEnd - lWorkTimeBegin) * 60);

            // foreach Minute in StartTime and EndTime
            dtD = dtStartDate;
            // Walks the half-open span [start, end) one minute at a time. A start equal to or
            // after the end gives 0. A whole year of span takes about half a million steps.
            while (dtD < dtEndDate)
            {
                // Only minutes whose hour lies within [begin, end) add width, so nights and the
                // hours outside the working day take no space. From 08:00 to 12:00 with "8-16" is
                // 240 minutes, about 94 px, and a full calendar day adds exactly one day width.
                if (dtD.Hour >= lWorkTimeBegin && dtD.Hour < lWorkTimeEnd) lLength = lLength + cMinuteWidth;

                dtD = dtD.AddMinutes(1);
            }
            // The total is summed in double and rounded once at the end, which avoids rounding
            // errors per minute.
            return DataTypeFunctions.glCInt(lLength);
        }
        /// <summary>
        /// Gibt die Länge des Arbeitstages zurück.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <returns></returns>
        private string msGetDayLength(ClientInfo oClientInfo)
        {
            // Working day per table name as a general property. The default "0-24" counts the
            // whole day as working time.
            return GeneralProperties.gsGetGeneralProperty(oClientInfo, "PlanningTableDayLength_" + sTableName, "0-24", 0, 0);
        }
        /// <summary>
        /// Gibt den HTML-Code für die Wochentage zurück.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lWidth"></param>
        /// <param name="lPos"></param>
        /// <param name="lMainContentHeight"></param>
        /// <param name="dtDate"></param>
        /// <param name="ofs"></param>
        /// <returns></returns>
        private void mGetWeekDayLabel(ClientInfo oClientInfo, int lWidth, int lPos, int lMainContentHeight, DateTime dtDate, FastString ofs)
        {
            int lWorkTimeBegin, lWorkTimeEnd, lLeft;
            int lMinuteWidth;
            string sDayLength;

            // Day columns narrower than 200 px get the two-letter abbreviation. The default 5-day
            // week at 1000 px gives 188 px columns, so abbreviations appear there.
            bool bShortString = lWidth < 200; // kurzer String

            // The label box starts at the column's left edge and is exactly one rounded day width
            // wide.
            ofs.bAppend("<div class=\"divWeekDay\" style=\"left:" + lPos.ToString() + "px;width:" + lWidth.ToString() + "px;\">");

            // The names are German source strings passed through the Dictionary translation.
            switch (dtDate.DayOfWeek)
            {
                case DayOfWeek.Monday:
                    if (bShortString)
                        ofs.bAppend(Dictionary.gsTranslate(oClientInfo, "MO"));
                    else
                        ofs.bAppend(Dictionary.gsTranslate(oClientInfo, "Montag"));
                    break;
                case DayOfWeek.Tuesday:
                    if (bShortString)
                        ofs.bAppend(Dictionary.gsTranslate(oClientInfo, "DI"));
                    else
                        ofs.bAppend(Dictionary.gsTranslate(oClientInfo, "Dienstag"));
                    break;
                case DayOfWeek.Wednesday:
                    if (bShortString)
                        ofs.bAppend(Dictionary.gsTranslate(oClientInfo, "MI"));
                    else
                        ofs.bAppend(Dictionary.gsTranslate(oClientInfo, "Mittwoch"));
                    break;
                case DayOfWeek.Thursday:
                    if (bShortString)
                        ofs.bAppend(Dictionary.gsTranslate(oClientInfo, "DO"));
                    else
                        ofs.bAppend(Dictionary.gsTranslate(oClientInfo, "Donnerstag"));
                    break;
                case DayOfWeek.Friday:
                    if (bShortString)
                        ofs.bAppend(Dictionary.gsTranslate(oClientInfo, "FR"));
                    else
                        ofs.bAppend(Dictionary.gsTranslate(oClientInfo, "Freitag"));
                    break;
                case DayOfWeek.Saturday:
                    if (bShortString)
                        ofs.bAppend(Dictionary.gsTranslate(oClientInfo, "SA"));
                    else
                        ofs.bAppend(Dictionary.gsTranslate(oClientInfo, "Samstag"));
                    break;
                case DayOfWeek.Sunday:
                    if (bShortString)
                        ofs.bAppend(Dictionary.gsTranslate(oClientInfo, "SO"));
                    else
                        ofs.bAppend(Dictionary.gsTranslate(oClientInfo, "Sonntag"));
                    break;
                default:
                    throw new wfSysException(Dictionary.gsTranslate(oClientInfo, "unbekannter Wochentag"));
            }

            ofs.bAppend("&nbsp;");
            // The weekday is followed by the date with a two-digit year.
            ofs.bAppend(StringFunctions.Format(dtDate, "dd.MM.yy"));
            ofs.bAppend("</div>");
            // Saturdays and Sundays get an extra background block over their column.
            if (dtDate.DayOfWeek == DayOfWeek.Saturday || dtDate.DayOfWeek == DayOfWeek.Sunday)
                ofs.bAppend("<div class=\"divWeekendDayBackground\" style=\"width:" + lWidth.ToString() + ";left:" + lPos.ToString() + "px\">&nbsp;</div>");
            // Every day column starts with a full-height separator line.
            ofs.bAppend("<div class=\"divDaySeparator\" style=\"height:" + lMainContentHeight.ToString() + "px;left:" + lPos.ToString() + "px\">&nbsp;</div>");

            // Zeitstrahl für den aktuellen Tag hinzufügen
            sDayLength = msGetDayLength(oClientInfo);
            // Unlike mlGetTimeSpanLength, this parse falls back to 9–17 when the text cannot be
            // split into two parts.
            try
            {
                lWorkTimeBegin = DataTypeFunctions.glCInt(StringFunctions.Split(sDayLength, "-")[0]);
                lWorkTimeEnd = DataTypeFunctions.glCInt(StringFunctions.Split(sDayLength, "-")[1]);
            }
            catch
            {
                // Defaultwerte
                lWorkTimeBegin = 9;
                lWorkTimeEnd = 17;
            }
            
            // The current-time line is drawn only for today's column, only outside print mode, and
            // only unless NoActTimeline is set. The dates are compared as dd.MM.yyyy strings.
            if (moMembers.get_bProp("NoActTimeline", false) == false && bPrintMode == false && StringFunctions.Format(dtDate, "dd.MM.yyyy") == StringFunctions.Format(DateTime.Now, "dd.MM.yyyy"))
            {
                // Before the working day starts, the line sits at the left edge of the column.
                // After the end hour, it sits at the right edge.
                if (DateTime.Now.Hour < lWorkTimeBegin)
                    lLeft = 0;
                else if (DateTime.Now.Hour > lWorkTimeEnd)
                    lLeft = lWidth;
                else
                {
                    // The start of today's working day is the point from which the elapsed working
                    // time is measured.
                    DateTime dtStartTimeWork = new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day,
                         lWorkTimeBegin, 0, 0);
                    int lWorkMinutes = (lWorkTimeEnd - lWorkTimeBegin) * 60;
                    TimeSpan tsTime = DateTime.Now - dtStartTimeWork;

                    // The position is the share of the working day already passed. With "8-16",
                    // 188 px and the time 12:00, 240 of 480 minutes give 94 px.
                    lLeft = DataTypeFunctions.glCInt(lWidth / (double)lWorkMinutes * tsTime.TotalMinutes);
                }

                // The offset is added to the column's own left position.
                ofs.bAppend("<div class=\"divTimeLineToday\" style=\"height:" + lMainContentHeight.ToString() + "px;left:" + (lPos + lLeft).ToString() + "px\">&nbsp;</div>");
            }

            // Zeitstrahl für die aktuellen Stunden hinzufügen
            if (moMembers.get_bProp("NoInfoTimelines", false) == false)
            {
                // lHour counts the interior hour lines from the left. lCount only sets how many
                // there are.
                int lHour = 1;
                // Despite its name, lMinuteWidth is the width of one hour: 188 / 8 = 23.5 px for
                // "8-16", rounded by glCInt.
                lMinuteWidth = DataTypeFunctions.glCInt(lWidth / (decimal)(lWorkTimeEnd - lWorkTimeBegin));
                // Runs end − begin − 1 times, one line per interior hour boundary. For "8-16" this
                // is seven lines, and for the default "0-24" it is 23.
                for (int lCount = (lWorkTimeEnd - 1); lCount >= (lWorkTimeBegin + 1); lCount += -1)
                {
                    // Hour lines are 48 px shorter than the content, which leaves the label strip
                    // at the top free.
                    ofs.bAppend("<div class=\"divTimeLineHour\" style=\"height:" + (lMainContentHeight - 48).ToString() + "px;left:" + DataTypeFunctions.glCInt(lHour * lMinuteWidth + lPos).ToString() + "px\">&nbsp;</div>");
                    lHour = lHour + 1;
                }
            }
        }
        /// <summary>
        /// Gibt den HTML-Code für die Tage des Monats zurück.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lWidth"></param>
        /// <param name="lPos"></param>
        /// <param name="lMainContentHeight"></param>
        /// <param name="dtDate"></param>
        /// <param name="ofs"></param>
        /// <returns></returns>
        private void mGetMonthDayLabel(ClientInfo oClientInfo, int lWidth, int lPos, int lMainContentHeight, DateTime dtDate, FastString ofs)
        {
            int lWorkTimeBegin, lWorkTimeEnd, lLeft;
            string sDayLength;

            // Month days sit 2 px higher than week labels and show only the day number.
            ofs.bAppend("<div class=\"divWeekDay\" style=\"top:-2px;left:" + lPos.ToString() + "px;width:" + lWidth.ToString() + "px;");
            // Double-clicking a day passes its full date and time string to the client-side
            // mOpenWeek.
            ofs.bAppend("cursor:hand;\" ondblclick=\"mOpenWeek('" + dtDate.ToString() + "')\">");

            // The day number is padded to two digits, for example "07".
            ofs.bAppend(StringFunctions.Format(dtDate.Day, "00"));
            ofs.bAppend("</div>");
            if (dtDate.DayOfWeek == DayOfWeek.Saturday || dtDate.DayOfWeek == DayOfWeek.Sunday)
                ofs.bAppend("<div class=\"divWeekendDayBackground\" style=\"width:" + lWidth.ToString() + ";left:" + lPos.ToString() + "px\">&nbsp;</div>");
            ofs.bAppend("<div class=\"divDaySeparator\" style=\"height:" + lMainContentHeight.ToString() + "px;left:" + lPos.ToString() + "px\">&nbsp;</div>");

            //Zeitstrahl für den aktuellen Tag hinzufügen
            sDayLength = msGetDayLength(oClientInfo);
            try
            {
                lWorkTimeBegin = DataTypeFunctions.glCInt(StringFunctions.Split(sDayLength, "-")[0]);
                lWorkTimeEnd = DataTypeFunctions.glCInt(StringFunctions.Split(sDayLength, "-")[1]);
            }
            catch
            {
                // Defaultwerte
                lWorkTimeBegin = 9;
                lWorkTimeEnd = 17;
            }

            // Same current-time line as in the week view. Month columns get no hour lines, because
            // they are only about 30 px wide.
            if (moMembers.get_bProp("NoActTimeline", false) == false && bPrintMode == false && StringFunctions.Format(dtDate, "dd.MM.yyyy") == StringFunctions.Format(DateTime.Now, "dd.MM.yyyy"))
            {
                if (DateTime.Now.Hour < lWorkTimeBegin)
                    lLeft = 0;
                else if (DateTime.Now.Hour > lWorkTimeEnd)
                    lLeft = lWidth;
                else
                {
                    DateTime dtStartTimeWork = new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day,
                         lWorkTimeBegin, 0, 0);
                    int lWorkMinutes = (lWorkTimeEnd - lWorkTimeBegin) * 60;
                    TimeSpan tsTime = DateTime.Now - dtStartTimeWork;

                    lLeft = DataTypeFunctions.glCInt(lWidth / (double)lWorkMinutes * tsTime.TotalMinutes);
                }

                ofs.bAppend("<div class=\"divTimeLineToday\" style=\"height:" + lMainContentHeight.ToString() + "px;left:" + (lPos + lLeft).ToString() + "px\">&nbsp;</div>");
            }
        }
        /// <summary>
        /// Gibt den HTML-Code für den Tag zurück.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lWidth"></param>
        /// <param name="lPos"></param>
        /// <param name="lMainContentHeight"></param>
        /// <param name="dtDate"></param>
        /// <param name="ofs"></param>
        /// <returns></returns>
        private void mGetDayDayLabel(ClientInfo oClientInfo, int lWidth, int lPos, int lMainContentHeight, DateTime dtDate, FastString ofs)
        {
            int lWorkTimeBegin, lWorkTimeEnd, lLeft;
            int lMinuteWidth;
            string sDayLength;


            // The day view shows the full weekday name with no abbreviation, since its single
            // column spans the whole width.
            ofs.bAppend("<div class=\"divWeekDay\" style=\"left:" + lPos.ToString() + "px;width:" + lWidth.ToString() + "px;\">");

            switch (dtDate.DayOfWeek)
            {
                case DayOfWeek.Monday:
                    ofs.bAppend(Dictionary.gsTranslate(oClientInfo, "Montag"));
                    break;
                case DayOfWeek.Tuesday:
                    ofs.bAppend(Dictionary.gsTranslate(oClientInfo, "Dienstag"));
                    break;
                case DayOfWeek.Wednesday:
                    ofs.bAppend(Dictionary.gsTranslate(oClientInfo, "Mittwoch"));
                    break;
                case DayOfWeek.Thursday:
                    ofs.bAppend(Dictionary.gsTranslate(oClientInfo, "Donnerstag"));
                    break;
                case DayOfWeek.Friday:
                    ofs.bAppend(Dictionary.gsTranslate(oClientInfo, "Freitag"));
                    break;
                case DayOfWeek.Saturday:
                    ofs.bAppend(Dictionary.gsTranslate(oClientInfo, "Samstag"));
                    break;
                case DayOfWeek.Sunday:
                    ofs.bAppend(Dictionary.gsTranslate(oClientInfo, "Sonntag"));
                    break;
                default:
                    throw new wfSysException(Dictionary.gsTranslate(oClientInfo, "unbekannter Wochentag"));
            }

            ofs.bAppend("&nbsp;");
            // The date is shown with a four-digit year, unlike the two-digit form in the week
            // view.
            ofs.bAppend(StringFunctions.Format(dtDate, "dd.MM.yyyy"));
            ofs.bAppend("</div>");
            if (dtDate.DayOfWeek == DayOfWeek.Saturday || dtDate.DayOfWeek == DayOfWeek.Sunday)
                ofs.bAppend("<div class=\"divWeekendDayBackground\" style=\"width:" + lWidth.ToString() + ";left:" + lPos.ToString() + "px\">&nbsp;</div>");
            ofs.bAppend("<div class=\"divDaySeparator\" style=\"height:" + lMainContentHeight.ToString() + "px;left:" + lPos.ToString() + "px\">&nbsp;</div>");

            // Zeitstrahl für den aktuellen Tag hinzufügen
            sDayLength = msGetDayLength(oClientInfo);
            try
            {
                lWorkTimeBegin = DataTypeFunctions.glCInt(StringFunctions.Split(sDayLength, "-")[0]);
                lWorkTimeEnd = DataTypeFunctions.glCInt(StringFunctions.Split(sDayLength, "-")[1]);
            }
            catch
            {
                // Defaultwerte
                lWorkTimeBegin = 9;
                lWorkTimeEnd = 17;
            }
            if (moMembers.get_bProp("NoActTimeline", false) == false && bPrintMode == false && StringFunctions.Format(dtDate, "dd.MM.yyyy") == StringFunctions.Format(DateTime.Now, "dd.MM.yyyy"))
            {
                if (DateTime.Now.Hour < lWorkTimeBegin)
                    lLeft = 0;
                else if (DateTime.Now.Hour > lWorkTimeEnd)
                    lLeft = lWidth;
                else
                {
                    DateTime dtStartTimeWork = new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day,
                         lWorkTimeBegin, 0, 0);
                    int lWorkMinutes = (lWorkTimeEnd - lWorkTimeBegin) * 60;
                    TimeSpan tsTime = DateTime.Now - dtStartTimeWork;

                    lLeft = DataTypeFunctions.glCInt(lWidth / (double)lWorkMinutes * tsTime.TotalMinutes);
                }

                ofs.bAppend("<div class=\"divTimeLineToday\" style=\"height:" + lMainContentHeight.ToString() + "px;left:" + (lPos + lLeft).ToString() + "px\">&nbsp;</div>");
            }

            // Zeitstrahl für die aktuellen Stunden hinzufügen
            if (moMembers.get_bProp("NoInfoTimelines", false) == false)
            {
                // The hour lines split the whole usable width. For example, "8-16" at 940 px gives
                // lines about 117.5 px apart.
                int lHour = 1;
                lMinuteWidth = DataTypeFunctions.glCInt(lWidth / (decimal)(lWorkTimeEnd - lWorkTimeBegin));
                for (int lCount = (lWorkTimeEnd - 1); lCount >= (lWorkTimeBegin + 1); lCount += -1)
                {
                    ofs.bAppend("<div class=\"divTimeLineHour\" style=\"height:" + (lMainContentHeight - 48).ToString() + "px;left:" + DataTypeFunctions.glCInt(lHour * lMinuteWidth + lPos).ToString() + "px\">&nbsp;</div>");
                    lHour = lHour + 1;
                }
            }
        }
        /// <summary>
        /// Gibt den HTML-Code für die Tage des Quartals zurück.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lWidth"></param>
        /// <param name="lPos"></param>
        /// <param name="lMainContentHeight"></param>
        /// <param name="dtDate"></param>
        /// <param name="ofs"></param>
        /// <returns></returns>
        private void mGetQuarterDayLabel(ClientInfo oClientInfo, int lWidth, int lPos, int lMainContentHeight, DateTime dtDate, FastString ofs)
        {
            int lWorkTimeBegin, lWorkTimeEnd, lLeft;
            string sDayLength, sWeek;

            // The ISO week comes from the database function dbo.fnISOWeek, evaluated through a
            // query on tdSalesOrderTypes. That is one query per displayed day, about 90 in a
            // quarter view.
            sWeek = DataMethods.gsGetDBValue(oClientInfo, "dbo.fnISOWeek(" + DataTools.gsDate2Sql(dtDate) + ")", "tdSalesOrderTypes", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Keeps everything after the first four characters of the returned text and treats the
            // rest as the week number.
            sWeek = StringFunctions.Right(sWeek, sWeek.Length - 4);
            ofs.bAppend("<div class=\"divWeekDay\" style=\"top:-2px;left:" + lPos.ToString() + "px;width:" + lWidth.ToString() + "px;");
            // The week label is written only on the first day of a new week, so a quarter shows
            // about 13 labels rather than 90.
            if (DataTypeFunctions.glCInt(sWeek) != mlLastQuarterWeek)
            {
                ofs.bAppend("cursor:hand;\" ondblclick=\"mOpenWeek('" + dtDate.ToString() + "')\">");
                ofs.bAppend("<NOBR>" + Dictionary.gsTranslate(oClientInfo, "KW") + " " + DataTypeFunctions.glCInt(sWeek).ToString() + "</NOBR>");
                mlLastQuarterWeek = DataTypeFunctions.glCInt(sWeek);
            }
            else
            {
                // For the other days, the box is reduced to a 1 px font with a non-breaking space,
                // so it stays empty but keeps the layout.
                ofs.bAppend("font-size:1px;\">");
                ofs.bAppend("&nbsp;");
            }
            ofs.bAppend("</div>");
            if (dtDate.DayOfWeek == DayOfWeek.Saturday || dtDate.DayOfWeek == DayOfWeek.Sunday)
                ofs.bAppend("<div class=\"divWeekendDayBackground\" style=\"width:" + lWidth.ToString() + ";left:" + lPos.ToString() + "px\">&nbsp;</div>");

            // The first day and each new month get a full day separator. Other days get the
            // lighter hour-line style, which marks day boundaries without making months hard to
            // see.
            if (mdtLastQuarterDate == DataTypeFunctions.dtNull || mdtLastQuarterDate.Month != dtDate.Month)
                ofs.bAppend("<div class=\"divDaySeparator\" style=\"height:" + lMainContentHeight.ToString() + "px;left:" + lPos.ToString() + "px\">&nbsp;</div>");
            else
                ofs.bAppend("<div class=\"divTimeLineHour\" style=\"height:" + lMainContentHeight.ToString() + "px;left:" + lPos.ToString() + "px\">&nbsp;</div>");

            //Zeitstrahl für den aktuellen Tag hinzufügen
            sDayLength = msGetDayLength(oClientInfo);
            try
            {
                lWorkTimeBegin = DataTypeFunctions.glCInt(StringFunctions.Split(sDayLength, "-")[0]);
                lWorkTimeEnd = DataTypeFunctions.glCInt(StringFunctions.Split(sDayLength, "-")[1]);
            }
            catch
            {
                // Defaultwerte
                lWorkTimeBegin = 9;
                lWorkTimeEnd = 17;
            }

            if (moMembers.get_bProp("NoActTimeline", false) == false && bPrintMode == false && StringFunctions.Format(dtDate, "dd.MM.yyyy") == StringFunctions.Format(DateTime.Now, "dd.MM.yyyy"))
            {
                if (DateTime.Now.Hour < lWorkTimeBegin)
                    lLeft = 0;
                else if (DateTime.Now.Hour > lWorkTimeEnd)
                    lLeft = lWidth;
                else
                {
                    DateTime dtStartTimeWork = new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day,
                         lWorkTimeBegin, 0, 0);
                    int lWorkMinutes = (lWorkTimeEnd - lWorkTimeBegin) * 60;
                    TimeSpan tsTime = DateTime.Now - dtStartTimeWork;

                    lLeft = DataTypeFunctions.glCInt(lWidth / (double)lWorkMinutes * tsTime.TotalMinutes);
                }

                ofs.bAppend("<div class=\"divTimeLineToday\" style=\"height:" + lMainContentHeight.ToString() + "px;left:" + (lPos + lLeft).ToString() + "px\">&nbsp;</div>");
            }

            // Must run after the checks above, so that the next call compares against this day.
            mdtLastQuarterDate = dtDate;
        }
        /// <summary>
        /// Gibt den HTML-Code für die Tage des Halbjahres zurück.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lWidth"></param>
        /// <param name="lPos"></param>
        /// <param name="lMainContentHeight"></param>
        /// <param name="dtDate"></param>
        /// <param name="ofs"></param>
        /// <returns></returns>
        private void mGetHalfYearDayLabel(ClientInfo oClientInfo, int lWidth, int lPos, int lMainContentHeight, DateTime dtDate, FastString ofs)
        {
            int lWorkTimeBegin, lWorkTimeEnd, lLeft;
            string sDayLength;

            // No text at all: at half-year scale a day is only a few pixels wide.
            ofs.bAppend("<div class=\"divWeekDay\" style=\"font-size:1px;top:2px;left:" + lPos.ToString() + "px;width:" + lWidth.ToString() + "px;");

            ofs.bAppend("\">");
            ofs.bAppend("&nbsp;");
            ofs.bAppend("</div>");

            if (dtDate.DayOfWeek == DayOfWeek.Saturday || dtDate.DayOfWeek == DayOfWeek.Sunday)
                ofs.bAppend("<div class=\"divWeekendDayBackground\" style=\"width:" + lWidth.ToString() + ";left:" + lPos.ToString() + "px\">&nbsp;</div>");

            // Month changes get a separator. Within a month, a line is drawn only when
            // glDateToWeek reports a new week, and other days get none.
            if (mdtLastHalfYearDate == DataTypeFunctions.dtNull || mdtLastHalfYearDate.Month != dtDate.Month)
                ofs.bAppend("<div class=\"divDaySeparator\" style=\"height:" + lMainContentHeight.ToString() + "px;left:" + lPos.ToString() + "px\">&nbsp;</div>");
            else if (DataTypeFunctions.glDateToWeek(mdtLastHalfYearDate) != DataTypeFunctions.glDateToWeek(dtDate))
                ofs.bAppend("<div class=\"divTimeLineHour\" style=\"height:" + lMainContentHeight.ToString() + "px;left:" + lPos.ToString() + "px\">&nbsp;</div>");

            //Zeitstrahl für den aktuellen Tag hinzufügen
            sDayLength = msGetDayLength(oClientInfo);
            try
            {
                lWorkTimeBegin = DataTypeFunctions.glCInt(StringFunctions.Split(sDayLength, "-")[0]);
                lWorkTimeEnd = DataTypeFunctions.glCInt(StringFunctions.Split(sDayLength, "-")[1]);
            }
            catch
            {
                // Defaultwerte
                lWorkTimeBegin = 9;
                lWorkTimeEnd = 17;
            }

            if (moMembers.get_bProp("NoActTimeline", false) == false && bPrintMode == false && StringFunctions.Format(dtDate, "dd.MM.yyyy") == StringFunctions.Format(DateTime.Now, "dd.MM.yyyy"))
            {
                if (DateTime.Now.Hour < lWorkTimeBegin)
                    lLeft = 0;
                else if (DateTime.Now.Hour > lWorkTimeEnd)
                    lLeft = lWidth;
                else
                {
                    DateTime dtStartTimeWork = new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day,
                         lWorkTimeBegin, 0, 0);
                    int lWorkMinutes = (lWorkTimeEnd - lWorkTimeBegin) * 60;
                    TimeSpan tsTime = DateTime.Now - dtStartTimeWork;

                    lLeft = DataTypeFunctions.glCInt(lWidth / (double)lWorkMinutes * tsTime.TotalMinutes);
                }

                ofs.bAppend("<div class=\"divTimeLineToday\" style=\"height:" + lMainContentHeight.ToString() + "px;left:" + (lPos + lLeft).ToString() + "px\">&nbsp;</div>");
            }

            // Remembered for the next day's month and week comparison.
            mdtLastHalfYearDate = dtDate;
        }
        /// <summary>
        /// Gibt den HTML-Code für die Tage des Jahres zurück.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lWidth"></param>
        /// <param name="lPos"></param>
        /// <param name="lMainContentHeight"></param>
        /// <param name="dtDate"></param>
        /// <param name="ofs"></param>
        /// <returns></returns>
        private void mGetYearDayLabel(ClientInfo oClientInfo, int lWidth, int lPos, int lMainContentHeight, DateTime dtDate, FastString ofs)
        {
            int lWorkTimeBegin, lWorkTimeEnd, lLeft;
            string sDayLength;

            // The same empty label box as in the half-year view. The year view draws no weekend
            // background.
            ofs.bAppend("<div class=\"divWeekDay\" style=\"font-size:1px;top:2px;left:" + lPos.ToString() + "px;width:" + lWidth.ToString() + "px;");

            ofs.bAppend("\">");
            ofs.bAppend("&nbsp;");
            ofs.bAppend("</div>");

            // Same logic as the half-year view: a separator per month and a thin line per week
            // change.
            if (mdtLastYearDate == DataTypeFunctions.dtNull || mdtLastYearDate.Month != dtDate.Month)
                ofs.bAppend("<div class=\"divDaySeparator\" style=\"height:" + lMainContentHeight.ToString() + "px;left:" + lPos.ToString() + "px\">&nbsp;</div>");
            else if (DataTypeFunctions.glDateToWeek(mdtLastYearDate) != DataTypeFunctions.glDateToWeek(dtDate))
                ofs.bAppend("<div class=\"divTimeLineHour\" style=\"height:" + lMainContentHeight.ToString() + "px;left:" + lPos.ToString() + "px\">&nbsp;</div>");

            //Zeitstrahl für den aktuellen Tag hinzufügen
            sDayLength = msGetDayLength(oClientInfo);
            try
            {
                lWorkTimeBegin = DataTypeFunctions.glCInt(StringFunctions.Split(sDayLength, "-")[0]);
                lWorkTimeEnd = DataTypeFunctions.glCInt(StringFunctions.Split(sDayLength, "-")[1]);
            }
            catch
            {
                // Defaultwerte
                lWorkTimeBegin = 9;
                lWorkTimeEnd = 17;
            }

            if (moMembers.get_bProp("NoActTimeline", false) == false && bPrintMode == false && StringFunctions.Format(dtDate, "dd.MM.yyyy") == StringFunctions.Format(DateTime.Now, "dd.MM.yyyy"))
            {
                if (DateTime.Now.Hour < lWorkTimeBegin)
                    lLeft = 0;
                else if (DateTime.Now.Hour > lWorkTimeEnd)
                    lLeft = lWidth;
                else
                {
                    DateTime dtStartTimeWork = new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day,
                         lWorkTimeBegin, 0, 0);
                    int lWorkMinutes = (lWorkTimeEnd - lWorkTimeBegin) * 60;
                    TimeSpan tsTime = DateTime.Now - dtStartTimeWork;

                    lLeft = DataTypeFunctions.glCInt(lWidth / (double)lWorkMinutes * tsTime.TotalMinutes);
                }

                ofs.bAppend("<div class=\"divTimeLineToday\" style=\"height:" + lMainContentHeight.ToString() + "px;left:" + (lPos + lLeft).ToString() + "px\">&nbsp;</div>");
            }

            // Stored for the comparison with the next day in the year loop.
            mdtLastYearDate = dtDate;
        }
        /// <summary>
        /// Schreibt das Datum (vollständiger Monat) des entsprechenden Labels.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="dtDate"></param>
        private string msGetMonthLabel(ClientInfo oClientInfo, DateTime dtDate)
        {
            // Returns the translated month name from a German source string. The default branch is
            // reached only for a month outside 1–12.
            switch (dtDate.Month)
            {
                case 1:
                    return Dictionary.gsTranslate(oClientInfo, "Januar");
                case 2:
                    return Dictionary.gsTranslate(oClientInfo, "Februar");
                case 3:
                    return Dictionary.gsTranslate(oClientInfo, "März");
                case 4:
                    return Dictionary.gsTranslate(oClientInfo, "April");
                case 5:
                    return Dictionary.gsTranslate(oClientInfo, "Mai");
                case 6:
                    return Dictionary.gsTranslate(oClientInfo, "Juni");
                case 7:
                    return Dictionary.gsTranslate(oClientInfo, "Juli");
                case 8:
                    return Dictionary.gsTranslate(oClientInfo, "August");
                case 9:
                    return Dictionary.gsTranslate(oClientInfo, "September");
                case 10:
                    return Dictionary.gsTranslate(oClientInfo, "Oktober");
                case 11:
                    return Dictionary.gsTranslate(oClientInfo, "November");
                case 12:
                    return Dictionary.gsTranslate(oClientInfo, "Dezember");
                default:
                    return Dictionary.gsTranslate(oClientInfo, "unbekannter Monat");
            }
        }
        #endregion
        #region "Classen für die sortierte Liste."
        /// <summary>
        /// Klasse für Parameter der Balken.
        /// </summary>
        public class BarParameters
        {
            /// <summary>
            /// Start and end of the bar. gsGetBarParameter clips its own copy of the start to the
            /// period start when the bar begins earlier.
            /// </summary>
            public DateTime dtStartDate = new DateTime();
            public DateTime dtEndDate = new DateTime();
            public string sBarID = "";
            public string sBarDesc = "";
            /// <summary>
            /// Completion as a fraction: 0.5 means half the bar is drawn in the completed colour
            /// and the label shows "50%".
            /// </summary>
            public decimal cCompletingValue = new decimal();
            public string sEntity = "";
            public string sEntityRecordID = "";
            public string sBarText = "";
            /// <summary>
            /// Written into the bar string through glCInt and read by the client as the clip flag.
            /// It is true unless a subclass changes it.
            /// </summary>
            public bool bClipBarText = true;
            /// <summary>
            /// Default bar colour, passed through unchanged as the second-to-last field of the bar
            /// string.
            /// </summary>
            public string sColor = "#3399ff";
            public string sColorCompleted = "#3333cc";
        }
        /// <summary>
        /// Klasse für Parameter der Zeilen.
        /// </summary>
        public class RowParameters
        {
            /// <summary>
            /// All fields start as null. gsGetRowParameter joins them into the row string as they
            /// are, except for record ID and tooltip, which have fallbacks.
            /// </summary>
            public string sRowID;
            public string sRowDesc;
            /// <summary>
            /// Sent as a number that tells the client the row can be expanded into sub-rows.
            /// </summary>
            public bool bHasSubRows;
            public string sMainRowID;
            public string sParentRowID;
            public string sEntity;
            /// <summary>
            /// When null or empty, the row ID is used as the record to open.
            /// </summary>
            public string sEntityRecordID;
            /// <summary>
            /// When null or empty, the row description is shown as the tooltip.
            /// </summary>
            public string sRowToolTip;
        }
        #endregion
    }
}
