/*
 * Builds a paged report that lists, for each component in a chosen number range, its expanded
 * member rows, optionally with work process times and assigned resources. glGetRptPageCount has to
 * run first: it reads the parameters into fields, builds the whole body recordset into mrsBody and
 * sets the page size that grsGetRptBody later uses to cut out pages. While the body is built,
 * mAddTimes writes times into each work process row and adds them per component into mTimes, which
 * goGetRptGroupFooter turns into one sum line per group. Header, body and group footer follow one
 * column order, and the time and resource columns depend on flags from the parameter XML.
 */
using dorrador.BusinessTasks.Manufacturing.Components;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using System;
using System.Collections.Generic;
using System.Text;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using static dorrador.Sys.Data.PublicEnums;
using static dorrador.Sys.Main.PublicEnums;
using static dorrador.Sys.Tools.DataTypeFunctions;
using static dorrador.Sys.Xml.XmlFunctions;

namespace dorrador.BusinessTasks.Reporting.Manufacturing
{
    public class Components : IRptInterface
    {
        int mlPageSize;         // Definitions of the page layout
        /// <summary>
        /// Complete body of the report, built in glGetRptPageCount and handed out whole or page by
        /// page in grsGetRptBody; it stays null until the page count has been requested.
        /// </summary>
        Recordset mrsBody;
        /// <summary>
        /// Quantity passed to the member expansion, and also the factor for times flagged as fixed
        /// per process in mAddTimes.
        /// </summary>
        decimal mcStockProofQuantity;
        int mlStockProofType;
        /// <summary>
        /// 1 shows times as whole seconds, 2 as minutes with one decimal, any other value as days,
        /// hours, minutes and seconds (see msFormatTime).
        /// </summary>
        int mlTimeFormat;
        DateTime mStockProofDate;
        /// <summary>
        /// When true, the body gets the four time columns 11 to 14 and goGetRptGroupFooter produces
        /// sum lines.
        /// </summary>
        bool mbShowTimes;
        /// <summary>
        /// When true, column 6 of the body holds the resource descriptions instead of Name2, and
        /// the header shows a "Ressource" column in place of "Name2".
        /// </summary>
        bool mbShowResources;
        /// <summary>
        /// Time sums per component ID, keyed like the group value in column 0 of the body;
        /// mAddTimes fills them and goGetRptGroupFooter reads them.
        /// </summary>
        Dictionary<int, Times> mTimes = new Dictionary<int, Times>();

        /// <summary>
        /// Running totals of one component's times, in seconds, split the same way as the time
        /// columns of a row.
        /// </summary>
        class Times
        {
            public int lWorkProcessID;
            public decimal cTotalTime;
            public decimal cFixedAll;
            public decimal cFixedPerProcess;
            public decimal cTimePerUnit;

            public Times() { }

            public Times(int lWorkProcessID, decimal cTotalTime, decimal cFixedAll, decimal cFixedPerProcess, decimal cTimePerUnit)
            {
                this.lWorkProcessID = lWorkProcessID;
                this.cTotalTime = cTotalTime;
                this.cFixedAll = cFixedAll;
                this.cFixedPerProcess = cFixedPerProcess;
                this.cTimePerUnit = cTimePerUnit;
            }
        }

        /// <summary>
        /// Get the header of the report
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <returns></returns>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRptHeader = new clsRptHeader();

            // The columns added here match, in order, the items of goGetRptGroupFooter: nine fixed
            // columns, then the four time columns when times are shown.
            oRptHeader.gAddItem("150", "Ebene", wfEnumAligns.prAllLeft);
            oRptHeader.gAddItem("100", "Ref.Nummer", wfEnumAligns.prAllLeft);
            oRptHeader.gAddItem("*", "Beschreibung", wfEnumAligns.prAllLeft);
            oRptHeader.gAddItem("100", "Name1", wfEnumAligns.prAllLeft);
            // mbShowResources is not read from sParams here, so it reflects the last
            // mSetBaseValues call and is false on a new instance.
            if (mbShowResources)
                oRptHeader.gAddItem("200", "Ressource", wfEnumAligns.prAllLeft);
            else
                oRptHeader.gAddItem("80", "Name2", wfEnumAligns.prAllLeft);
            oRptHeader.gAddItem("100", "EAN", wfEnumAligns.prAllLeft);
            oRptHeader.gAddItem("100", "Menge", wfEnumAligns.prAllRight);
            oRptHeader.gAddItem("100", "Prüfbestand", wfEnumAligns.prAllRight);
            oRptHeader.gAddItem("50", "ME", wfEnumAligns.prAllLeft);
            // Reading the flag and the time format again when they are still unset lets the header
            // come out right even when it is built before glGetRptPageCount has run
            // mSetBaseValues.
            if (!mbShowTimes)
            {
                mbShowTimes = gbCBool(gsGetXMLText(sParams, "chkShowTimes"));
            }
            if (mbShowTimes)
            {
                if (mlTimeFormat == 0) mlTimeFormat = glCInt(gsGetXMLText(sParams, "cboTimeformat"));
                switch (mlTimeFormat)
                {
                    case 1:
                        oRptHeader.gAddItem("100", "Gesamtzeit [s]", wfEnumAligns.prAllRight, "Gesamtzeit");
                        oRptHeader.gAddItem("100", "Feste Gesamtzeit [s]", wfEnumAligns.prAllRight, "Feste Gesamtzeit");
                        oRptHeader.gAddItem("100", "Feste Prozesszeit [s]", wfEnumAligns.prAllRight, "Feste Prozesszeit");
                        oRptHeader.gAddItem("100", "Stückbezogene Zeit [s]", wfEnumAligns.prAllRight, "Stückbezogene Zeit");
                        break;
                    case 2:
                        oRptHeader.gAddItem("100", "Gesamtzeit [min]", wfEnumAligns.prAllRight, "Gesamtzeit");
                        oRptHeader.gAddItem("100", "Feste Gesamtzeit [min]", wfEnumAligns.prAllRight, "Feste Gesamtzeit");
                        oRptHeader.gAddItem("100", "Feste Prozesszeit [min]", wfEnumAligns.prAllRight, "Feste Prozesszeit");
                        oRptHeader.gAddItem("100", "Stückbezogene Zeit [min]", wfEnumAligns.prAllRight, "Stückbezogene Zeit");
                        break;
                    default:
                        oRptHeader.gAddItem("100", "Gesamtzeit", wfEnumAligns.prAllRight, "Gesamtzeit");
                        oRptHeader.gAddItem("100", "Feste Gesamtzeit", wfEnumAligns.prAllRight, "Feste Gesamtzeit");
                        oRptHeader.gAddItem("100", "Feste Prozesszeit", wfEnumAligns.prAllRight, "Feste Prozesszeit");
                        oRptHeader.gAddItem("100", "Stückbezogene Zeit", wfEnumAligns.prAllRight, "Stückbezogene Zeit");
                        break;
                }
            }
            // Column labels are written in German and translated for the client only after all
            // items have been added.
            oRptHeader.gbTranslateDescriptions(oClientInfo);
            return oRptHeader;
        }

        /// <summary>
        /// Calculate the amount of pages dependent on the report type and the selected parameters
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <param name="sInfoText"></param>
        /// <returns></returns>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            // The fields must be set before the body is built, because mrsCreateFormatRecordset
            // and the time and resource lookups read them.
            mSetBaseValues(sParams);
            mrsBody = mrsCreateBodyRecordset(oClientInfo, sParams);
            int lOrderCount = mrsBody.RecordCount;
            if (lOrderCount == 0) return 0;
            mlPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.prPortrait);
            // Integer division plus one, so 60 rows on pages of 25 give 60 / 25 + 1 = 3 pages.
            return lOrderCount / mlPageSize + 1;
        }

        /// <summary>
        /// Set the class wide variables that are based on the selected parameters
        /// </summary>
        /// <param name="sParams"></param>
        private void mSetBaseValues(string sParams)
        {
            // All report options come from named elements of the parameter XML; they are read
            // again on every page count request.
            mcStockProofQuantity = gcCCur(gsGetXMLText(sParams, "txtStockProofQuantity"));
            mlStockProofType = glCInt(gsGetXMLText(sParams, "cboStockProofType"));
            mlTimeFormat = glCInt(gsGetXMLText(sParams, "cboTimeformat"));
            mStockProofDate = gdtCDate(gsGetXMLText(sParams, "txtToDate"));
            mbShowTimes = gbCBool(gsGetXMLText(sParams, "chkShowTimes"));
            mbShowResources = gbCBool(gsGetXMLText(sParams, "chkShowResources"));
        }

        /// <summary>
        /// Create a blank recordset to add values in methode mrsCreateBodyRecordset
        /// </summary>
        /// <returns></returns>
        private Recordset mrsCreateFormatRecordset()
        {
            Recordset rsBody = new Recordset();

            // Columns are addressed by index later (rsBody[0] to rsBody[14]), so the order given
            // here must not change without adjusting mrsCreateBodyRecordset, mAddTimes and
            // mAddResources.
            rsBody.AddField(new Field(rsBody, 0, "RptGroupComponentID", 50, wfEnumDataTypes.prDataInt));
            rsBody.AddField(new Field(rsBody, 1, "Level", 50, wfEnumDataTypes.prDataText));
            rsBody.AddField(new Field(rsBody, 2, "ReferenceNumber", 50, wfEnumDataTypes.prDataText));
            rsBody.AddField(new Field(rsBody, 3, "DescriptionText", 300, wfEnumDataTypes.prDataText));
            rsBody.AddField(new Field(rsBody, 4, "Name1", 100, wfEnumDataTypes.prDataText));
            // Receives a resource ID only when a work process has exactly one described resource
            // (see mAddResources).
            rsBody.AddField(new Field(rsBody, 5, "EntityResources", 10, wfEnumDataTypes.prDataInt));
            rsBody.AddField(new Field(rsBody, 6, "Name2", 300, wfEnumDataTypes.prDataText));
            rsBody.AddField(new Field(rsBody, 7, "EANNumber", 100, wfEnumDataTypes.prDataText));
            rsBody.AddField(new Field(rsBody, 8, "CalcQuantity", 100, wfEnumDataTypes.prDataText));
            rsBody.AddField(new Field(rsBody, 9, "StockProofQuantity", 100, wfEnumDataTypes.prDataText));
            rsBody.AddField(new Field(rsBody, 10, "ComponentPosUnit", 20, wfEnumDataTypes.prDataText));
            // The time columns exist only when times are shown; mAddTimes is only called under the
            // same flag, so it never writes to missing columns.
            if (mbShowTimes)
            {
                rsBody.AddField(new Field(rsBody, 11, "TotalTime", 100, wfEnumDataTypes.prDataText));
                rsBody.AddField(new Field(rsBody, 12, "FixedAll", 100, wfEnumDataTypes.prDataText));
                rsBody.AddField(new Field(rsBody, 13, "FixedPerProcess", 100, wfEnumDataTypes.prDataText));
                rsBody.AddField(new Field(rsBody, 14, "TimePerUnit", 100, wfEnumDataTypes.prDataText));
            }
            return rsBody;
        }

        /// <summary>
        /// Create the bodyrecordset with the loops
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <returns></returns>
        private Recordset mrsCreateBodyRecordset(ClientInfo oClientInfo, string sParams)
        {
            // Components are read in ComponentNumber order, filtered by the optional number range
            // from msGetClause.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo,
                                "ComponentID,ComponentNumber,DescriptionText,VariantID,VersionID", "tdComponents", msGetClause(sParams), "", "ComponentNumber");

            string sReferenceNumber = gsGetXMLText(sParams, "txtReferenceNumber");
            bool bReferenceNumberFilled = !string.IsNullOrEmpty(sReferenceNumber);

            Recordset rsBody = mrsCreateFormatRecordset();

            while (!rs.EOF)
            {
                int lComponentID = rs[0].lValue;
                // Expands the component into its member rows, using the stock proof quantity, type
                // and date chosen in the parameters.
                Collection colMembers = Functions.gcolGetPlainComponentMembers(oClientInfo, lComponentID, mcStockProofQuantity,
                    0, true, false, false, mlStockProofType, mStockProofDate);
                bool bAdd = false;
                // With a reference number filter, a component is kept when at least one member
                // matches without regard to case; all of its members are then listed, not just the
                // matching one.
                if (bReferenceNumberFilled)
                {
                    foreach (DynamicObject Member in colMembers)
                    {
                        if (string.Equals(Member.get_sProp("ReferenceNumber"), sReferenceNumber, StringComparison.CurrentCultureIgnoreCase))
                        {
                            bAdd = true;
                            break;
                        }
                    }
                }
                else
                {
                    bAdd = true;
                }
                if (bAdd)
                {
                    foreach (DynamicObject Member in colMembers)
                    {
                        rsBody.AddNew();
                        rsBody[0].Value = lComponentID;
                        rsBody[1].Value = Member.get_sProp("Level");
                        // The reference number is wrapped in red when a DispoQuantity is present
                        // and the calculated base quantity is above it, for example 12 against 10.
                        if (Member.get_sProp("DispoQuantity").bIsNotNullOrEmpty() && Member["CalcBaseQuantity"] > Member["DispoQuantity"])
                            rsBody[2].Value = "<div style='color:red'>" + Member.get_sProp("ReferenceNumber") + "</div>";
                        else
                            rsBody[2].Value = Member.get_sProp("ReferenceNumber");
                        rsBody[3].Value = Member.get_sProp("DescriptionText");
                        rsBody[7].Value = Member.get_sProp("EANNumber");
                        rsBody[8].Value = Member.get_sProp("CalcQuantity");
                        rsBody[9].Value = Member.get_sProp("StockProofQuantity");
                        rsBody[10].Value = Member.get_sProp("ComponentPosUnit");
                        rsBody[4].Value = Member.get_sProp("Name1");
                        // Name2 is left empty when resources are shown, because mAddResources
                        // writes the resource text into the same column 6.
                        if (!mbShowResources)
                            rsBody[6].Value = Member.get_sProp("Name2");
                        // Only member positions of type 3 with a non-zero ReferenceKeyID get times
                        // and resources; that ID is used as the work process ID.
                        if (Member.get_lProp("ComponentPosTypeID") == 3)
                        {
                            int lWorkProcessID = Member.get_lProp("ReferenceKeyID");
                            if (lWorkProcessID != 0)
                            {
                                if (mbShowTimes)
                                    mAddTimes(oClientInfo, lComponentID, lWorkProcessID, rsBody, Member["CalcQuantity"]);
                                if (mbShowResources)
                                    mAddResources(oClientInfo, lWorkProcessID, rsBody);
                            }
                        }
                    }
                }
                rs.MoveNext();
            }
            return rsBody;
        }

        /// <summary>
        /// Adds up the times of one work process for the current body row, which must be the row
        /// just added by mrsCreateBodyRecordset, and adds them to the totals of the component.
        /// </summary>
        private void mAddTimes(ClientInfo oClientInfo, int lComponentID, int lWorkProcessID, Recordset rsBody, decimal cCalcQuantity)
        {
            // The entry is created even if the process has no times, so goGetRptGroupFooter also
            // relies on the zero check on cTotalTime.
            if (!mTimes.ContainsKey(lComponentID)) mTimes.Add(lComponentID, new Times());
            decimal cTotalTime = 0, cFixedAll = 0, cFixedPerProcess = 0, cTimePerUnit = 0;
            string sFields = "BaseTimeValue,IsFixedAll,IsFixedPerProcess,IsTimePerUnit,IsCalculated";
            string sClause = "WorkProcessID=" + lWorkProcessID.ToString();
            Recordset rsTimes = DataMethods.grsGetDBRecordset(oClientInfo, sFields, "tdWorkProcessTimes pt inner join tdComponentTimeTypes t on pt.TimeTypeID=t.ComponentTimeTypeID", sClause);
            while (!rsTimes.EOF)
            {
                // Each non-zero time is counted by the first flag set, in this order: fixed all
                // counts once, fixed per process is multiplied by the stock proof quantity, time
                // per unit by the member's calculated quantity; rows with none of these flags are
                // skipped.
                decimal cValue = rsTimes["BaseTimeValue"].cValue;
                if (cValue != 0)
                {
                    if (rsTimes["IsFixedAll"].bValue)
                    {
                        cTotalTime += cValue;
                        cFixedAll += cValue;
                    }
                    else if (rsTimes["IsFixedPerProcess"].bValue)
                    {
                        // Example: a per-process time of 10 with stock proof quantity 5 adds 50, a
                        // per-unit time of 2 with calculated quantity 30 adds 60, and a fixed-all
                        // time of 120 adds 120, giving a total of 230.
                        cTotalTime += cValue * mcStockProofQuantity;
                        cFixedPerProcess += cValue * mcStockProofQuantity;
                    }
                    else if (rsTimes["IsTimePerUnit"].bValue)
                    {
                        cTotalTime += cValue * cCalcQuantity;
                        cTimePerUnit += cValue * cCalcQuantity;
                    }
                }
                rsTimes.MoveNext();
            }
            // Resource times of the same work process are summed with the same rules into the same
            // totals, so the row shows process and resource times together.
            rsTimes = DataMethods.grsGetDBRecordset(oClientInfo, sFields, "tdWorkProcessResourceTimes pt inner join tdComponentTimeTypes t on pt.TimeTypeID=t.ComponentTimeTypeID", sClause);
            while (!rsTimes.EOF)
            {
                decimal cValue = rsTimes["BaseTimeValue"].cValue;
                if (cValue != 0)
                {
                    if (rsTimes["IsFixedAll"].bValue)
                    {
                        cTotalTime += cValue;
                        cFixedAll += cValue;
                    }
                    else if (rsTimes["IsFixedPerProcess"].bValue)
                    {
                        cTotalTime += cValue * mcStockProofQuantity;
                        cFixedPerProcess += cValue * mcStockProofQuantity;
                    }
                    else if (rsTimes["IsTimePerUnit"].bValue)
                    {
                        cTotalTime += cValue * cCalcQuantity;
                        cTimePerUnit += cValue * cCalcQuantity;
                    }
                }
                rsTimes.MoveNext();
            }
            // Cells stay empty when their sum is zero; the per-component totals are raised only by
            // the non-zero parts.
            if (cTotalTime != 0)
            {
                Times times = mTimes[lComponentID];
                rsBody[11].Value = msFormatTime(cTotalTime);
                times.cTotalTime += cTotalTime;
                if (cFixedAll != 0)
                {
                    rsBody[12].Value = msFormatTime(cFixedAll);
                    times.cFixedAll += cFixedAll;
                }
                if (cFixedPerProcess != 0)
                {
                    rsBody[13].Value = msFormatTime(cFixedPerProcess);
                    times.cFixedPerProcess += cFixedPerProcess;
                }
                if (cTimePerUnit != 0)
                {
                    rsBody[14].Value = msFormatTime(cTimePerUnit);
                    times.cTimePerUnit += cTimePerUnit;
                }
            }
        }

        /// <summary>
        /// Turns a time in seconds into text according to mlTimeFormat.
        /// </summary>
        string msFormatTime(decimal cTime)
        {
            string sTime = string.Empty;
            switch (mlTimeFormat)
            {
                case 1:
                    sTime = gsFormatNumber(cTime, 0);
                    break;
                case 2:
                    // Minutes with one decimal: 150 seconds passes 2.5 and one decimal place to
                    // gsFormatNumber.
                    sTime = gsFormatNumber(cTime / 60, 1);
                    break;
                default:
                    // Days and hours are shown only when non-zero, minutes and seconds always:
                    // 3725 gives "1h:2m:5s", 90061 gives "1d 1h:1m:1s", 65 gives "1m:5s".
                    // Fractions of a second are not shown.
                    TimeSpan ts = TimeSpan.FromSeconds((double)cTime);
                    if (ts.Days > 0) sTime = ts.Days.ToString() + "d ";
                    if (ts.Hours > 0) sTime += ts.Hours.ToString() + "h:";
                    sTime += ts.Minutes.ToString() + "m:" + ts.Seconds.ToString() + "s";
                    break;
            }
            return sTime;
        }

        /// <summary>
        /// Writes the resources assigned to a work process into the current body row; nothing is
        /// written when the process has no resource rows at all.
        /// </summary>
        private void mAddResources(ClientInfo oClientInfo, int lWorkProcessID, Recordset rsBody)
        {
            Recordset rsResources = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdWorkProcessResources pr left join tdResources r on r.ResourceID=pr.ResourceID",
                                                                    "WorkProcessID=" + lWorkProcessID.ToString());
            if (!rsResources.EOF)
            {
                StringBuilder sb = new StringBuilder();
                int lResourceID = 0;
                int lCount = 0;
                while (!rsResources.EOF)
                {
                    // Rows whose joined resource has no description are skipped and do not count.
                    if (!IsDBNull(rsResources["ResourceDesc"].Value))
                    {
                        lCount++;
                        // The descriptions are joined with "; ", for example "A; B"; the ID of the
                        // first described resource is kept but written to column 5 only when it is
                        // the only one.
                        if (lCount == 1)
                            lResourceID = rsResources["ResourceID"].lValue;
                        else if (lCount > 1)
                            sb.Append("; ");
                        sb.Append(rsResources["ResourceDesc"].sValue);

                    }
                    rsResources.MoveNext();
                }
                if (lCount == 1) rsBody[5].Value = lResourceID;
                // If rows exist but none has a description, column 6 is set to an empty string.
                rsBody[6].Value = sb.ToString();
            }
        }

        /// <summary>
        /// Add the recordset with the data to the body
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <param name="lPage"></param>
        /// <returns></returns>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            // Both branches serve mrsBody, so glGetRptPageCount must have run with the same
            // parameters before this call; sParams itself is not read.
            if (lPage == -1)
            {
                return mrsBody;    //lPage = -1 returns the reportmethode the full printing recordset
            }
            return mrsGetRecordsetPage(mrsBody, lPage);
        }

        /// <summary>
        /// Take a part of the recordset
        /// </summary>
        /// <param name="rsSource"></param>
        /// <param name="lPage"></param>
        /// <returns></returns>
        Recordset mrsGetRecordsetPage(Recordset rsSource, int lPage)
        {
            // Page numbers start at 1: page 3 with a page size of 25 copies up to 25 rows from row
            // 50 on.
            return DataTools.grsCopyRecordset(rsSource, (lPage - 1) * mlPageSize, mlPageSize);
        }

        /// <summary>
        /// The report has no footer
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <param name="sRepeatParam"></param>
        /// <returns></returns>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        /// <summary>
        /// Builds the sum line for one component group from the totals collected in mTimes; no line
        /// is produced when times are off, the component has no entry or its total time is zero.
        /// </summary>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            int lComponentID = glCInt(vntGroupValue);
            if (!mbShowTimes || !mTimes.ContainsKey(lComponentID)) return null;
            Times times = mTimes[lComponentID];
            if (times.cTotalTime == 0) return null;

            clsRptFooter oFooter = new clsRptFooter();

            // Seven empty cells, the "Summe" label under the stock proof column and one empty cell
            // under the unit column line the four sums up with the time columns of the header.
            for (int i = 0; i <= 6; i++)
                oFooter.gAddItem(string.Empty, wfEnumAligns.prAllRight);
            oFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Summe"), wfEnumAligns.prAllRight);
            oFooter.gAddItem(string.Empty, wfEnumAligns.prAllRight);
            oFooter.gAddItem(msFormatTime(times.cTotalTime), wfEnumAligns.prAllRight);
            if (times.cFixedAll != 0)
                oFooter.gAddItem(msFormatTime(times.cFixedAll), wfEnumAligns.prAllRight);
            else
                oFooter.gAddItem(string.Empty, wfEnumAligns.prAllRight);
            if (times.cFixedPerProcess != 0)
                oFooter.gAddItem(msFormatTime(times.cFixedPerProcess), wfEnumAligns.prAllRight);
            else
                oFooter.gAddItem(string.Empty, wfEnumAligns.prAllRight);
            if (times.cTimePerUnit != 0)
                oFooter.gAddItem(msFormatTime(times.cTimePerUnit), wfEnumAligns.prAllRight);
            else
                oFooter.gAddItem(string.Empty, wfEnumAligns.prAllRight);
            return oFooter;
        }

        /// <summary>
        /// Get the caption of the report
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <returns></returns>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Arbeitsgangstücklisten");
        }

        /// <summary>
        /// Get the report info string
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <param name="nInfoString"></param>
        /// <returns></returns>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
        {
            switch (nInfoString)
            {
                case wfEnumRptInfoStrings.prRptEmptyValues:
                    return Dictionary.gsTranslate(oClientInfo, "Es wurden keine Datensätze für diese Selektion gefunden.");
                case wfEnumRptInfoStrings.prRptGroupInfo:
                    // The group value is read from the RptGroupValue element of the parameters as
                    // a component ID, with 0 as default.
                    int lComponentID = glGetXMLTextValue(sParams, "RptGroupValue", 0);
                    return msGetInfo(oClientInfo, lComponentID);
            }
            return string.Empty;
        }

        /// <summary>
        /// Builds the optional lower and upper bound on ComponentNumber; gsClauseAnd adds each part
        /// only when its bound was entered, so with neither bound the clause stays empty.
        /// </summary>
        string msGetClause(string sParams)
        {
            string sClause = string.Empty;
            string sID = gsGetXMLText(sParams, "txtComponentNumberFrom");
            sClause = sClause.gsClauseAnd("ComponentNumber>=" + sID.gs2Sql(), sID.bIsNotNullOrEmpty());    //NICHT-'
            sID = gsGetXMLText(sParams, "txtComponentNumberTo");
            sClause = sClause.gsClauseAnd("ComponentNumber<=" + sID.gs2Sql(), sID.bIsNotNullOrEmpty());    //NICHT-'
            return sClause;
        }

        /// <summary>
        /// Builds the group caption from the component number, its description, its variant and its
        /// version, each part joined with " - " and added only when present.
        /// </summary>
        string msGetInfo(ClientInfo oClientInfo, int lComponentID)
        {
            string sInfo = string.Empty;
            Recordset rsComponent = DataMethods.grsGetDBRecordset(oClientInfo, "ComponentNumber,DescriptionText,VariantID,VersionID", "tdComponents", "ComponentID=" + lComponentID);
            if (!rsComponent.EOF)
            {
                int lVariantID = rsComponent["VariantID"].lValue;
                int lVersionID = rsComponent["VersionID"].lValue;
                string sDescriptionText = rsComponent["DescriptionText"].sValue;
                // The number follows the literal token "$EntityComponents$"; for example number
                // "100" with description "Frame", no variant and a version gives
                // "$EntityComponents$100 - Frame - Version " plus the version's ValueDesc.
                sInfo = "$EntityComponents$" + rsComponent["ComponentNumber"].sValue;
                if (!string.IsNullOrEmpty(sDescriptionText))
                    sInfo += " - " + sDescriptionText;
                if (lVariantID != 0)
                    sInfo += " - " + DataMethods.gsGetDBValue(oClientInfo, "VariantDesc", "tdProductVariants", "VariantID=" + lVariantID);
                if (lVersionID != 0)
                    sInfo += " - Version " + DataMethods.gsGetDBValue(oClientInfo, "ValueDesc", "tdDimensionValues", "ValueID=" + lVersionID); ;
            }
            // An unknown component ID gives an empty string.
            return sInfo;
        }
    }
}
