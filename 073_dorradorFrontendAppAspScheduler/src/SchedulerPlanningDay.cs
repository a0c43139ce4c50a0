/*
 * Builds the HTML for the one-day resource planning view and returns it as a single string.
 * Pre-rendered appointment markup goes first, then one row per resource ID, each with a name cell,
 * an optional bar chart of its load, and one clickable slot per visible hour. Row heights come
 * from SchedulerTools and the expanded resource held in the session cache, and their sum sets the
 * height of the current-time line drawn last.
 */
using System.Collections.Generic;
using System.Net;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.FrontendApp.AspScheduler
{
    public class SchedulerPlanningDay
    {
        /// <summary>
        /// Erstellt die Tagesansicht der Ressourcenplanung als Bereich im Browser
        /// </summary>
        public static string BuildSchedulerPlanningDay(ClientInfo oClientInfo
                                                    , int lDivHeight
                                                    , System.DateTime oDate
                                                    , int lCurrResourceID
                                                    , Dictionary<int, string> dicAppointmentsDiv = null
                                                    , int lDivWidth = 0
                                                    , int lResourceDisplay_Width = 93
                                                    , List<int> lstResourceIDs = null
                                                    , Dictionary<int, string> dicTrafficLight = null
                                                    , string sBrowserName = "")
        {
            var oFS = new FastString();
            int lResourceCounter = 0;
            Recordset oRs;

            // Template for one bar segment, with {0} as the colour and {1} as the pixel height;
            // for "msie" the height is written as line-height.
            string sTrafficLight = "<div style='background-color: {0};  " + DataTypeFunctions.gsCStr(BasicFunctions.IIf((sBrowserName == "msie"), "line-", "")) + "height: {1}px'>&nbsp;</div>";

            int lDaySlotHeight = SchedulerTools.glGetPlanningViewResourceHeight(oClientInfo, 0);
            int lDaySlotHeight_Sum = 0;
            // Appointment divs are emitted before the resource rows, in the dictionary's key
            // order.
            if (dicAppointmentsDiv != null)
                foreach (int lResourceID in dicAppointmentsDiv.Keys)
                    oFS.bAppend(dicAppointmentsDiv[lResourceID]);

            int lHourFrom = User.glGetUserPreference(oClientInfo, "CalendarPlanningViewStartHour", false, false, 8);
            int lHourTo = User.glGetUserPreference(oClientInfo, "CalendarPlanningViewEndHour", false, false, 17);
            // Keeps at least one visible hour, e.g. a start of 18 and an end of 17 become 18 to
            // 19, so the division below never divides by zero.
            if (lHourFrom >= lHourTo)
                lHourTo = lHourFrom + 1;

            int lHourDiff = (lHourTo - lHourFrom);
            // Integer division drops the remainder, e.g. 900 px over 9 hours gives 100 px per
            // hour; with the default width of 0 every slot is 0 px wide.
            int lWeekDaySlotWidth = lDivWidth / lHourDiff;

            oFS.bAppend("<input id='txtExpandedResourceID' type='hidden' value='0'/>");

            if (lstResourceIDs == null)
                lstResourceIDs = new List<int>();

            foreach (int lResourceID in lstResourceIDs)
            {
                // The name is Name1 and Name2 joined by a comma and line break when both are
                // filled, otherwise whichever is filled, otherwise ResourceDesc.
                oRs = DataMethods.grsGetDBRecordset(oClientInfo, "  res.ResourceDesc, (SELECT CASE WHEN ISNULL(adr.Name1, '') <> ''     AND ISNULL(adr.Name2, '') <> '' THEN adr.Name1 + ',<br/>' + adr.Name2 WHEN ISNULL(adr.Name1, '') <> '' THEN adr.Name1 WHEN ISNULL(adr.Name2, '') <> '' THEN adr.Name2 ELSE res.ResourceDesc END) AS ResourceName", "tdResources res LEFT JOIN tdEmployees emp ON res.UserInitials = emp.UserAccount LEFT JOIN tdAddresses adr ON emp.AddressID = adr.AddressID", "ResourceID = " + lResourceID.ToString(), "", "", wfEnumDataSources.wfDataSourceData);
                // A resource with no record is skipped, but the counter below still advances, so
                // element numbers then have gaps.
                if (!oRs.EOF)
                {
                    string sResourceTrafficLight = "&nbsp;";
                    string sTitle = "";

                    int lExpandedResourceID = oClientInfo.oSessionCache.glGetValue("Calendar", "PlanningView", "ExpandedRessourceID", 0);
                    int lExpandedResourceMaxOverlaps = oClientInfo.oSessionCache.glGetValue("Calendar", "PlanningView", "ExpandedRessourceMaxOverlaps", 0);

                    int lDaySlotHeightCurrent;
                    // Only the expanded resource gets a taller row: the height for its overlap
                    // count minus the height of the more-appointments element.
                    if (lResourceID != lExpandedResourceID)
                        lDaySlotHeightCurrent = lDaySlotHeight;
                    else
                        lDaySlotHeightCurrent = SchedulerTools.glGetPlanningViewResourceHeight(oClientInfo, lExpandedResourceMaxOverlaps) - SchedulerTools.goGetPlanningViewMoreAppointmentsSize(oClientInfo).Height;

                    lDaySlotHeight_Sum += lDaySlotHeightCurrent;
                    if (dicTrafficLight != null)
                    {
                        // Pixels per percent, e.g. a 41 px row gives 0.4 px per percent.
                        decimal cHeightFactor = ((decimal)lDaySlotHeightCurrent - 1) / 100;

                        // Every resource must have an entry holding five semicolon-separated
                        // fields (below, between and over percentages, then total and used
                        // seconds); a missing key throws KeyNotFoundException.
                        string[] sValues = dicTrafficLight[lResourceID].Split(';');
                        decimal cPercentageBelow = DataTypeFunctions.gcCCur(sValues[0]);
                        decimal cPercentageBetween = DataTypeFunctions.gcCCur(sValues[1]);
                        decimal cPercentageOver = DataTypeFunctions.gcCCur(sValues[2]);
                        int lSecondsTotal = DataTypeFunctions.glCInt(sValues[3]);
                        int lSecondsUsed = DataTypeFunctions.glCInt(sValues[4]);

                        // With no total time the cell keeps only a non-breaking space and gets no
                        // title.
                        if (lSecondsTotal != 0)
                        {
                            // The tooltip shows the between value when nothing is over, otherwise
                            // 100 plus the over value, rounded up, e.g. over 12.3 gives 113%,
                            // followed by used and total hours, e.g. 5400 s as 1.50.
                            sTitle = "title='" + WebUtility.HtmlEncode(oRs["ResourceDesc"].sValue) + "&#10;" + Dictionary.gsTranslate(oClientInfo, "Auslastung") + ": " + DataTypeFunctions.gcRound(DataTypeFunctions.gcCCur(BasicFunctions.IIf(cPercentageOver == 0, cPercentageBetween, 100 + cPercentageOver)), 0, DataTypeFunctions.wfEnumRoundMode.wfRoundModeUp).ToString() + "% "
                                + string.Format("({0}/{1}h)'", DataTypeFunctions.gsFormatNumber((decimal)lSecondsUsed / 3600, 2), DataTypeFunctions.gsFormatNumber((decimal)lSecondsTotal / 3600, 2));
                            // Each share is capped at 100 and scaled to pixels, e.g. 60 at 0.4 px
                            // per percent gives a 24 px green segment.
                            cPercentageBelow = DataTypeFunctions.gcRound(DataTypeFunctions.gcCCur(cHeightFactor * System.Math.Min(100, cPercentageBelow)), 0);
                            cPercentageBetween = DataTypeFunctions.gcRound(DataTypeFunctions.gcCCur(cHeightFactor * System.Math.Min(100, cPercentageBetween)), 0);
                            cPercentageOver = DataTypeFunctions.gcRound(DataTypeFunctions.gcCCur(cHeightFactor * System.Math.Min(100, cPercentageOver)), 0);
                            sResourceTrafficLight = "";
                            // Zero-height segments are left out, so the bar shows only the parts
                            // that apply.
                            if (cPercentageBelow > 0)
                                sResourceTrafficLight += string.Format(sTrafficLight, "LimeGreen", cPercentageBelow.gs2Sql());
                            if (cPercentageBetween > 0)
                                sResourceTrafficLight += string.Format(sTrafficLight, "Gold", cPercentageBetween.gs2Sql());
                            if (cPercentageOver > 0)
                                sResourceTrafficLight += string.Format(sTrafficLight, "Tomato", cPercentageOver.gs2Sql());
                        }
                    }

                    // The name is HTML-encoded, then the encoded line break from the query is
                    // turned back into a real tag.
                    string sOverlay = string.Format("<div class='ResourceDisplayOverlay' style='height:{1}px'>{0}</div>", WebUtility.HtmlEncode(oRs["ResourceName"].sValue).Replace("&lt;br/&gt;", "<br/>"), lDaySlotHeightCurrent);

                    // The last entry of the list gets no bottom border; if that resource had no
                    // record, no row loses its border.
                    oFS.bAppend(string.Format("<div id='{0}' class='Resource' title='{1}' style='{2}height: {3}px'>", "resource" + lResourceCounter.ToString(), WebUtility.HtmlEncode(oRs["ResourceDesc"].sValue), BasicFunctions.IIf((lResourceCounter == lstResourceIDs.Count - 1), "border-bottom-style: none; ", ""), lDaySlotHeightCurrent));
                    oFS.bAppend(string.Format("<div id='{0}' class='ResourceDisplay' style='height:{1}px' {3}>{4}{2}</div>", lResourceID, lDaySlotHeightCurrent, sResourceTrafficLight, sTitle, sOverlay));

                    string sOnTimeSlotClick;
                    // The doubled braces leave a literal {2} in the handler, which the later
                    // string.Format fills with its third argument, the slot's date and time.
                    if (lResourceID == lCurrResourceID || SchedulerPermissions.gbTaskPermissionInsert(oClientInfo, lResourceID))
                        sOnTimeSlotClick = string.Format("onTimeSlotClick(\"{{2}}\", {0})", lResourceID);
                    else
                        sOnTimeSlotClick = "mNoInsertAllowedMessage();";

                    if (sBrowserName == "msie")
                    {
                        // For "msie" the whole day container also gets the handler, passing the
                        // date plus 23 hours.
                        oFS.bAppend(string.Format("<div id='{0}' style='width: {1}; position: relative;' class='ResourceOneDaySlot' onDblclick='" + sOnTimeSlotClick + "'>", "resourceOneDaySlot_" + lResourceCounter.ToString() + "_WeekDay0", lDivWidth, oDate.AddHours(23).ToString()));
                    }
                    else
                        oFS.bAppend(string.Format("<div id='{0}' style='width: {1}; position: relative;' class='ResourceOneDaySlot'>", "resourceOneDaySlot_" + lResourceCounter.ToString() + "_WeekDay0", lDivWidth));

                    // One slot per hour from the start hour up to the hour before the end, e.g. 8
                    // to 17 gives nine slots starting at 8:00 through 16:00.
                    for (int lHourCounter = lHourFrom; lHourCounter <= lHourTo - 1; lHourCounter++)
                    {
                        oFS.bAppend(string.Format("<div id='{0}' class='ResourceOneHourSlot' style='width:{1}px' onDblclick='" + sOnTimeSlotClick + "'></div>", "resourceOneHourSlot_" + lHourCounter.ToString(), lWeekDaySlotWidth, oDate.AddHours(lHourCounter).ToString()));
                    }
                    oFS.bAppend("</div>");
                    oFS.bAppend("</div>");
                }
                lResourceCounter = lResourceCounter + 1;
            }

            // The line is drawn only when the shown date is today and the current hour is inside
            // the visible range.
            if (System.DateTime.Today == oDate && System.DateTime.Now.Hour >= lHourFrom && System.DateTime.Now.Hour < lHourTo)
            {
                int lLeft = lResourceDisplay_Width;

                System.DateTime dNow = System.DateTime.Now;
                // E.g. a 93 px name column, start 8, time 10:30 and 100 px per hour give 93 + 200
                // + 50 - 1 = 342 px.
                lLeft += (dNow.Hour - lHourFrom) * lWeekDaySlotWidth;
                lLeft += DataTypeFunctions.glCInt(dNow.Minute * lWeekDaySlotWidth / 60);
                lLeft -= DataTypeFunctions.glCInt(BasicFunctions.IIf((sBrowserName == "msie"), 2, 1));
                // Its height is the summed height of all rendered rows, so it spans the expanded
                // row too.
                oFS.bAppend(string.Format("<div id='horzTimeline' class='VertTimeline' style='left: {0}px; top: 0px; width: 1px; height: {1}px; z-index: 2; position: absolute;'>&nbsp;</div>", lLeft, lDaySlotHeight_Sum));
            }

            return oFS.sString;
        }
    }
}
