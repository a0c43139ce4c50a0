/*
 * Builds a printable HTML page for one calendar scheduler view: a day, a week, a work week, a
 * month, or a resource planning week or day. The constructor does all data loading. It reads the
 * user's display options, derives the date range, column count and title from the scale, and
 * caches the resource allocations plus any optional tasks, CRM events and birthdays.
 * SchedulerTable then picks one renderer from the scale and the user's print variant. Each
 * renderer walks the cached time span and data and emits tables or absolutely positioned divs,
 * using shared helpers that build event and appointment divs, test days for content and compute
 * the hour grid. BuildSchedulerTable creates an instance and renders it once; the planning
 * renderers reorder the shared resource id list while rendering.
 */
using dorrador.BusinessTasks;
using dorrador.BusinessTasks.Resources;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

namespace dorrador.FrontendApp.AspScheduler
{
    /// <summary>
    /// Holds the state of one rendering: the scale, the period's per-day strings, layout figures
    /// set by the constructor, and the loaded appointment, task, CRM event and birthday data that
    /// every renderer reads.
    /// </summary>
    public class SchedulerEvents
    {
        /// <summary>
        /// Scale key as passed in. SchedulerTable dispatches on it: "month", anything ending in
        /// "week", "planning" and "planningDay"; every other value falls through to the day
        /// renderers.
        /// </summary>
        string msScale;
        /// <summary>
        /// Kept as passed. The constructor itself works from the parameter, and 0 there selects all
        /// resources returned for the user.
        /// </summary>
        private int mlResourceID;
        /// <summary>
        /// Ids of the resources whose allocations were loaded. The planning renderers clear and
        /// refill it in descending load order, and row positions are then found with IndexOf on
        /// this list.
        /// </summary>
        private List<int> moResourceIDs;
        /// <summary>
        /// Translated suffix in parentheses, appended after the text of multi-day appointments in
        /// the planning views.
        /// </summary>
        string msSeveralDaysAppointment;
        /// <summary>
        /// Translated suffix in parentheses, appended after the text of private appointments in the
        /// planning views.
        /// </summary>
        string msPrivateAppointment;
        /// <summary>
        /// string.Format template for one bar of the planning traffic light: {0} is the CSS colour,
        /// {1} the height in pixels and {2} the top offset in pixels.
        /// </summary>
        string msTrafficLightDiv;

        /// <summary>
        /// Culture used for titles, weekday names, date headers and month week numbers.
        /// </summary>
        private CultureInfo CultureInfo { get; set; }
        /// <summary>
        /// Heading text chosen by the constructor for the scale; empty for an unrecognised scale.
        /// </summary>
        private string sTitle { get; set; }
        /// <summary>
        /// Width in percent of each day column in the table renderers: 20 for five days (5 × 20 =
        /// 100), 14 for seven days or the month grid, 98 for a single day.
        /// </summary>
        private int lMainColumnWidth { get; set; }
        /// <summary>
        /// Number of day columns: 5, 7, 1 or 8 (month, including the week number column). It stays
        /// 0 when the scale is not recognised, and the pixel layouts divide 1060 by it.
        /// </summary>
        private int lColumns { get; set; }

        /// <summary>
        /// Month grid with keys 0 to 41, six rows of seven days. Element 0 of each list is the
        /// cell's date. Filled only for the month scale.
        /// </summary>
        private Dictionary<int, List<DateTime>> DaysInMonth { get; set; }

        /// <summary>
        /// Allocations for the loaded resources. Items with isEvent set are rendered as events, the
        /// others as timed appointments. Assigned only when at least one resource id exists.
        /// </summary>
        private List<Appointment> Appointments { get; set; }

        /// <summary>
        /// Employee birthdays keyed by an int. Element 0 of each list is parsed as the birth date
        /// and element 1 is the display text. Null unless the user enabled them.
        /// </summary>
        private Dictionary<int, List<string>> EmployeeBirthdays { get; set; }
        /// <summary>
        /// Contact birthdays with the same layout as EmployeeBirthdays: element 0 holds the birth
        /// date and element 1 the text. Null unless enabled.
        /// </summary>
        private Dictionary<int, List<string>> ContactBirthdays { get; set; }
        /// <summary>
        /// Per weekday of the shown period, a list of strings. Elements 0 and 1 bound the data
        /// queries, element 3 feeds the month title and element 4 is parsed as the day's date by
        /// every renderer.
        /// </summary>
        private Dictionary<DayOfWeek, List<string>> mTimeSpan { get; set; }
        /// <summary>
        /// Tasks in the period, or null when disabled. The cursor is shared by several scans, so
        /// each scan starts with MoveFirst.
        /// </summary>
        private Sys.Data.Recordset rsTasks { get; set; }
        /// <summary>
        /// CRM events in the period, or null when disabled. The cursor is shared like rsTasks, and
        /// each scan rewinds it first.
        /// </summary>
        private Sys.Data.Recordset rsCrmEvents { get; set; }

        /// <summary>
        /// Loads everything a render needs, so the render methods mostly format what is cached
        /// here. The dtDate argument picks the period, sScale its kind and layout, and lResourceID
        /// the resources; 0 selects all resources of the user.
        /// </summary>
        public SchedulerEvents(ClientInfo oClientInfo, DateTime dtDate, string sScale, int lResourceID)
        {
            // Tafficlight
            msTrafficLightDiv = "<div class='TrafficLightCell' style='overflow: hidden; background-color: {0}; height: {1}px; top: {2}px'>&nbsp;</div>";

            // Cultureinfo initialisieren
            CultureInfo = SchedulerTools.oGetCultureInfo(oClientInfo);
            msScale = sScale;
            mlResourceID = lResourceID;

            //Suffix fuer mehrtägige, bez. private Termine inzwischen gecached
            msSeveralDaysAppointment = "(" + Dictionary.gsTranslate(oClientInfo, "mehrtägig") + ")";
            msPrivateAppointment = "(" + Dictionary.gsTranslate(oClientInfo, "privat") + ")";

            // Anzeigeoptionen aus den Usersettings ermitteln
            DynamicObject oUserAllocDef = SchedulerTools.GetUserResourceAllocationEvents(oClientInfo);
            // Each option defaults to false when the setting is missing, so an optional source is
            // loaded only when the user has switched it on.
            bool bCRMEvents = oUserAllocDef.get_bProp("CRMEvents", false);
            bool bEmployeeBirthDays = oUserAllocDef.get_bProp("EmployeeBirthDay", false);
            bool bContactsBirthDays = oUserAllocDef.get_bProp("ContactsBirthDay", false);
            bool bTasks = oUserAllocDef.get_bProp("Tasks", false);
            bool bResourcePlannings = oUserAllocDef.get_bProp("Plannings", false);

            // Every scale, the day and month ones included, reads its per-day strings from this
            // map. The renderers later iterate its keys to get the days to show.
            mTimeSpan = SchedulerTools.gGetTimeSpan(dtDate, CultureInfo, sScale);

            // Teitraum bestimmen
            string sFromDate, sToDate;
            // Work week: five columns of 20 %. The query runs from Monday's element 0 to Friday's
            // element 1, and the title joins the element-4 dates of Monday and Friday.
            if (sScale == "workWeek")
            {
                lColumns = 5;
                lMainColumnWidth = 20;
                sFromDate = mTimeSpan[DayOfWeek.Monday][0];
                sToDate = mTimeSpan[DayOfWeek.Friday][1];
                sTitle = mTimeSpan[DayOfWeek.Monday][4] + " - " + mTimeSpan[DayOfWeek.Friday][4];
            }
            else if (sScale == "week" || sScale == "planning")
            {
                lColumns = 7;
                lMainColumnWidth = 14;
                sFromDate = mTimeSpan[DayOfWeek.Monday][0];
                sToDate = mTimeSpan[DayOfWeek.Sunday][1];
                sTitle = mTimeSpan[DayOfWeek.Monday][4] + " - " + mTimeSpan[DayOfWeek.Sunday][4];
            }
            else if (sScale == "day" || sScale == "planningDay")
            {
                var oFirstItem = mTimeSpan.ElementAt(0);
                sFromDate = oFirstItem.Value[0];
                sToDate = oFirstItem.Value[1];
                sTitle = dtDate.ToString("D", CultureInfo);

                //auch den Zusatz für Hochtage hier ausgeben, wenn vorhanden
                var sHighday = dorrador.FrontendSystem.Calendar.ToolFunctions.gsGetHighDay(oClientInfo, dtDate);
                if (!string.IsNullOrEmpty(sHighday))
                    sTitle = sTitle + "  / " + sHighday + " /";

                // A single column of 98 % for day views; planningDay therefore lays out one 1060
                // px column area.
                lMainColumnWidth = 98;
                lColumns = 1;
            }
            else if (sScale == "month")
            {
                // The 42-day grid bounds the query. It starts at cell 0, and cell 41's date plus
                // one day minus one second gives 23:59:59 on the last grid day, so that whole day
                // is included.
                DaysInMonth = SchedulerMonth.gGetDaysInMonthView(dtDate);
                sFromDate = DaysInMonth[0][0].gs2Sql(true);
                sToDate = DaysInMonth[41][0].AddDays(1).AddSeconds(-1).gs2Sql(true);
                // Eight columns: the week number column plus seven weekdays. The month table uses
                // this value as the title colspan.
                lColumns = 8;
                lMainColumnWidth = 14;
                // The title joins element 3 of the first map entry with the year of the requested
                // date.
                sTitle = mTimeSpan.ElementAt(0).Value[3] + " " + dtDate.Year.ToString();
            }
            else
            {
                // An unrecognised scale leaves the title and both query bounds empty and lColumns
                // at 0.
                sTitle = string.Empty;
                sFromDate = string.Empty;
                sToDate = string.Empty;
            }

            // Resource 0 loads every id returned for the user. Any other id restricts the view,
            // and the planning rows, to that resource alone.
            if (lResourceID == 0)
            {
                moResourceIDs = SchedulerTools.gGetResourceIDs(oClientInfo);
            }
            else
            {
                moResourceIDs = new List<int>() { lResourceID };
            }

            // With an empty id list no allocation query runs, and Appointments stays null.
            if (moResourceIDs.Count > 0)
            {
                Sys.Data.Recordset rsAllocations;
                // Planning scales use their own allocation queries. planningDay passes the date
                // itself instead of the from/to strings. In all three calls, ids equal to 0 are
                // filtered out before they are joined with commas.
                switch (sScale)
                {
                    case "planning":
                        rsAllocations = SchedulerTools.gGetResourceAllocationsPlanning(oClientInfo, sFromDate, sToDate, String.Join(",", moResourceIDs.Where(id => id != 0).ToArray()));
                        break;
                    case "planningDay":
                        rsAllocations = SchedulerTools.gGetResourceAllocationsPlanningDay(oClientInfo, dtDate, String.Join(",", moResourceIDs.Where(id => id != 0).ToArray()));
                        break;
                    default:
                        rsAllocations = SchedulerTools.gGetResourceAllocations(oClientInfo, sFromDate, sToDate, String.Join(",", moResourceIDs.Where(id => id != 0).ToArray()));
                        break;
                }
                // All scales turn the recordset into Appointment objects with the same builder,
                // whatever the view.
                Appointments = SchedulerTools.gBuildAppointmentObjectsForMonthView(oClientInfo, rsAllocations);
            }

            // The optional sources use the same from/to strings as the allocations. Disabled ones
            // stay null, and every reader checks for null before use.
            if (bTasks)
                rsTasks = SchedulerTools.gGetTasksByDate(oClientInfo, sFromDate, sToDate);
            if (bCRMEvents)
                rsCrmEvents = SchedulerTools.gGetCrmEventsByDate(oClientInfo, sFromDate, sToDate);
            if (bEmployeeBirthDays)
                EmployeeBirthdays = SchedulerTools.gGetBirthdaysByDate(oClientInfo, sFromDate, sToDate, "tdEmployees");
            if (bContactsBirthDays)
                ContactBirthdays = SchedulerTools.gGetBirthdaysByDate(oClientInfo, sFromDate, sToDate, "tdContacts");
        }

        /// <summary>
        /// Concatenates, in list order, the divs of all non-event appointments whose start falls on
        /// the given calendar day. An appointment that runs past midnight shows only on its start
        /// day.
        /// </summary>
        private string msGetAppointmentsHtml(ClientInfo oClientInfo, DateTime dtDay)
        {
            StringBuilder sbHtml = new StringBuilder();
            foreach (var oAppointment in Appointments)
            {
                if (!oAppointment.isEvent && oAppointment.allocFrom.Date == dtDay.Date)
                {
                    sbHtml.Append(msBuildEventDiv(oClientInfo, oAppointment));
                }
            }
            return sbHtml.ToString();
        }

        /// <summary>
        /// True as soon as any day of the time span has a non-event appointment. msWeekTable uses
        /// it to skip the hour grid when the week is empty.
        /// </summary>
        private bool mbHasAnyAppointment()
        {
            foreach (var oDay in mTimeSpan.Keys)
            {
                // Element 4 of each weekday's list holds that day's date as a string.
                if (mbHasAnyAppointment(mTimeSpan[oDay][4].gdtCDate()))
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Same start-day rule as msGetAppointmentsHtml, but it stops at the first match instead of
        /// building HTML.
        /// </summary>
        private bool mbHasAnyAppointment(DateTime dtDay)
        {
            foreach (Appointment oAppointment in Appointments)
            {
                if (!oAppointment.isEvent && oAppointment.allocFrom.Date == dtDay.Date) return true;
            }
            return false;
        }

        /// <summary>
        /// True when any day of the time span has something for the event strip. The renderers use
        /// it to decide whether to emit that strip at all.
        /// </summary>
        private bool mbHasAnyEvent()
        {
            foreach (var oDay in mTimeSpan.Keys)
            {
                if (mbHasAnyEvent(mTimeSpan[oDay][4].gdtCDate()))
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Mirrors the selection rules of msGetEventsHtml without building HTML: event appointments
        /// by start day, birthdays by day and month, tasks by due date and CRM events by an
        /// inclusive date range.
        /// </summary>
        private bool mbHasAnyEvent(DateTime dtDay)
        {
            foreach (Appointment oAppointment in Appointments)
            {
                if (oAppointment.isEvent && oAppointment.allocFrom.Date == dtDay.Date) return true;
            }
            if (EmployeeBirthdays != null)
            {
                foreach (var oEntry in EmployeeBirthdays)
                {
                    // Birthdays match on day and month only, so the year of birth is ignored. A 29
                    // February birthday matches only when the shown day is 29 February of a leap
                    // year.
                    DateTime d = oEntry.Value[0].gdtCDate();
                    if (d.Day == dtDay.Day && d.Month == dtDay.Month) return true;
                }
            }

            if (ContactBirthdays != null)
            {
                foreach (var oEntry in ContactBirthdays)
                {
                    DateTime d = oEntry.Value[0].gdtCDate();
                    if (d.Day == dtDay.Day && d.Month == dtDay.Month)
                        return true;
                }
            }

            if (rsTasks != null)
            {
                // Rewinds first because msGetEventsHtml and earlier calls of this method leave the
                // shared cursor at EOF or, after an early return, mid-way.
                rsTasks.MoveFirst();
                while (!rsTasks.EOF)
                {
                    if (rsTasks["TaskDueDate"].dtValue.Date == dtDay.Date)
                        return true;

                    rsTasks.MoveNext();
                }
            }

            if (rsCrmEvents != null)
            {
                rsCrmEvents.MoveFirst();
                while (!rsCrmEvents.EOF)
                {
                    // Inclusive range. An event from the 3rd to the 5th matches the 3rd, the 4th
                    // and the 5th.
                    if (dtDay.Date >= rsCrmEvents["CRMEventDate"].dtValue.Date && dtDay.Date <= rsCrmEvents["CRMEventDateTo"].dtValue.Date)
                        return true;

                    rsCrmEvents.MoveNext();
                }
            }

            return false;
        }

        /// <summary>
        /// Overload for callers that need the HTML but not the number of event divs.
        /// </summary>
        private string msGetEventsHtml(ClientInfo oClientInfo, DateTime dtDay)
        {
            int lEventCount = 0;
            return msGetEventsHtml(oClientInfo, dtDay, ref lEventCount);
        }

        /// <summary>
        /// Renders one day's events in a fixed order: employee birthdays, contact birthdays, tasks,
        /// CRM events, then event appointments. It adds one to lEventCount per div and never resets
        /// it, so a caller that passes the same variable for several days gets a running total.
        /// </summary>
        private string msGetEventsHtml(ClientInfo oClientInfo, DateTime dtDay, ref int lEventCount)
        {
            StringBuilder sbHtml = new StringBuilder();

            if (EmployeeBirthdays != null)
            {
                foreach (var oEntry in EmployeeBirthdays)
                {
                    DateTime d = oEntry.Value[0].gdtCDate();
                    if (d.Day == dtDay.Day && d.Month == dtDay.Month)
                    {
                        // The name is XML-encoded here because msBuildEventDiv inserts its text
                        // unchanged.
                        sbHtml.Append(msBuildEventDiv(oClientInfo, "SchedulerEvent", Sys.Xml.XmlFunctions.gsXMLEncode(oEntry.Value[1]), "calBirthday.png", ""));
                        lEventCount++;
                    }
                }
            }

            if (ContactBirthdays != null)
            {
                foreach (var oEntry in ContactBirthdays)
                {
                    DateTime d = oEntry.Value[0].gdtCDate();
                    if (d.Day == dtDay.Day && d.Month == dtDay.Month)
                    {
                        sbHtml.Append(msBuildEventDiv(oClientInfo, "SchedulerEvent", Sys.Xml.XmlFunctions.gsXMLEncode(oEntry.Value[1]), "calBirthday.png", ""));
                        lEventCount++;
                    }
                }
            }

            if (rsTasks != null)
            {
                // Rewinds the shared task cursor, which mbHasAnyEvent or an earlier call may have
                // left elsewhere.
                rsTasks.MoveFirst();

                while (!rsTasks.EOF)
                {
                    if (rsTasks["TaskDueDate"].dtValue.Date == dtDay.Date)
                    {
                        // The task line starts with the due time in the short time pattern,
                        // followed by the encoded task description and the task icon.
                        sbHtml.Append(msBuildEventDiv(oClientInfo, "SchedulerEvent", rsTasks["TaskDueDate"].dtValue.ToShortTimeString()
                            + " - " + Sys.Xml.XmlFunctions.gsXMLEncode(rsTasks["TaskDesc"].sValue), "calTask.png", ""));
                        lEventCount++;
                    }
                    rsTasks.MoveNext();
                }
            }

            if (rsCrmEvents != null)
            {
                // Rewinds the shared CRM cursor before scanning, for the same reason as the task
                // loop.
                rsCrmEvents.MoveFirst();

                while (!rsCrmEvents.EOF)
                {
                    if (dtDay.Date >= rsCrmEvents["CRMEventDate"].dtValue.Date && dtDay.Date <= rsCrmEvents["CRMEventDateTo"].dtValue.Date)
                    {
                        // The text is the encoded name, the start and end dates as "d/M" and the
                        // city when one is set. An event named Fair from 3 to 5 June in Town reads
                        // "Fair: 3/6 - 5/6, Town". The "/" in the format is replaced by the
                        // culture's date separator.
                        string sInfo = Sys.Xml.XmlFunctions.gsXMLEncode(rsCrmEvents["CRMEventName"].sValue) + ": " + rsCrmEvents["CRMEventDate"].dtValue.ToString("d/M") + " - "
                            + rsCrmEvents["CRMEventDateTo"].dtValue.ToString("d/M") + (rsCrmEvents["CRMEventCity"].sValue.bIsNotNullOrEmpty()
                            ? ", " + Sys.Xml.XmlFunctions.gsXMLEncode(rsCrmEvents["CRMEventCity"].sValue) : "").ToString();
                        sbHtml.Append(msBuildEventDiv(oClientInfo, "SchedulerEvent", sInfo, "calCRMEvent.png", ""));
                        lEventCount++;
                    }
                    rsCrmEvents.MoveNext();
                }
            }

            foreach (var oEvent in Appointments)
            {
                if (oEvent.isEvent && oEvent.allocFrom.Date == dtDay.Date)
                {
                    // Event appointments show the encoded description with start and end in the
                    // short time pattern "t". A custom colour becomes an inline border colour.
                    sbHtml.Append(msBuildEventDiv(oClientInfo, "SchedulerEvent", Sys.Xml.XmlFunctions.gsXMLEncode(oEvent.taskDescription) + " "
                        + oEvent.allocFrom.ToString("t") + " - " + oEvent.allocTo.ToString("t"), "calEvent.png", (oEvent.appointmentCustomColor.bIsNotNullOrEmpty()
                        ? "border-color:" + oEvent.appointmentCustomColor : "").ToString()));
                    lEventCount++;
                }
            }

            return sbHtml.ToString();
        }

        /// <summary>
        /// Timed appointment div with class Appointment and no icon. The text is the encoded
        /// description plus start and end in pattern "t", and a custom colour becomes the border
        /// colour.
        /// </summary>
        private string msBuildEventDiv(ClientInfo oClientInfo, Appointment oAppointment)
        {
            return msBuildEventDiv(oClientInfo, "Appointment", Sys.Xml.XmlFunctions.gsXMLEncode(oAppointment.taskDescription)
                + " " + oAppointment.allocFrom.ToString("t") + " - " + oAppointment.allocTo.ToString("t")
                , "", oAppointment.appointmentCustomColor.bIsNotNullOrEmpty() ? "border-color:" + oAppointment.appointmentCustomColor : "");
        }

        /// <summary>
        /// Builds every event and appointment div. sInfo goes in as it is, so callers encode user
        /// text before passing it. sStyle is XML-encoded and wrapped in single quotes. The icon
        /// wrapper is added only when an image name is given.
        /// </summary>
        private string msBuildEventDiv(ClientInfo oClientInfo, string sClass, string sInfo, string sImageName, string sStyle = "")
        {
            StringBuilder sbHtml = new StringBuilder();

            // Div-Element
            sbHtml.Append("<div");

            // Klasse
            if (!string.IsNullOrEmpty(sClass))
                sbHtml.Append(" class=" + sClass.gs2Sql());

            // Inhaltsstil
            if (!string.IsNullOrEmpty(sStyle))
            {
                sbHtml.Append(" style='");
                sbHtml.Append(Sys.Xml.XmlFunctions.gsXMLEncode(sStyle));
                sbHtml.Append("'");
            }

            sbHtml.Append(">");

            // Icon einbauen
            if (!string.IsNullOrEmpty(sImageName))
            {
                sbHtml.Append("<div style=\"display:inline;\">");
                // The icon path joins sAppPath with images\button and the file name using
                // Path.Combine.
                sbHtml.Append("<img src=\"" + Path.Combine(oClientInfo.sAppPath, "images\\button", sImageName) + "\" class=\"InfoBarIco\">");
                sbHtml.Append("</div>");
            }

            // Information
            sbHtml.Append(sInfo);

            // Div-Ende
            sbHtml.Append("</div>");

            return sbHtml.ToString();
        }

        /// <summary>
        /// Time-grid day view: a heading, an optional event strip, then the hour grid from
        /// msScheduler, sized to the height left after the strip.
        /// </summary>
        private string msDayTableTime(ClientInfo oClientInfo)
        {
            StringBuilder sbHtml = new StringBuilder();
            sbHtml.Append("<div class='Calendar'>");

            // Kopfdaten
            sbHtml.Append("<div class='CalendarHeading'>");
            sbHtml.Append(sTitle);
            sbHtml.Append("</div>");

            DateTime dtDay = mTimeSpan.ElementAt(0).Value[4].gdtCDate();
            int lEventMaxCount = 0;
            // lEventMaxCount comes back as the number of event divs for the day, and it sets the
            // grid height below.
            string sEvents = msGetEventsHtml(oClientInfo, dtDay, ref lEventMaxCount);
            if (!string.IsNullOrEmpty(sEvents))
            {
                // The strip has the same fixed 770 px width as the scheduler passed to
                // msScheduler.
                sbHtml.Append(string.Format("<div class='SchedulerEvents' style='width:{0}px'>", 770));
                sbHtml.Append(sEvents);
                sbHtml.Append("</div>");
            }

            // Each event takes 10 px from the 936 px grid height. Three events leave 906 px, which
            // msScheduler then spreads over its hour rows.
            int lHeight = 936 - (lEventMaxCount * 10);
            // A single key with no holiday text. msScheduler uses only the keys, to place
            // appointments in the column.
            var oDays = new Dictionary<DateTime, string>() { { dtDay, null } };

            // A 770 px wide scheduler whose one cell column is 750 px wide.
            sbHtml.Append(msScheduler(oClientInfo, oDays, 770, lHeight, 750));

            sbHtml.Append("</div>");

            return sbHtml.ToString();
        }

        /// <summary>
        /// Table day view with one row per hour from the configured start hour to 23. Each
        /// appointment sits in the row of its start hour, and every row it spans is shaded azure.
        /// </summary>
        private string msDayTable(ClientInfo oClientInfo)
        {
            // Ausgabe definieren
            StringBuilder sbHtml = new StringBuilder();

            // Tabelle anlegen
            sbHtml.Append("<table>");

            sbHtml.Append("<tr>");
            // The colspan covers the day column plus the hour label column.
            sbHtml.Append("<th colspan='" + (lColumns + 1).ToString() + "' style='width:100%;'>");
            sbHtml.Append(sTitle);
            sbHtml.Append("</th>");
            sbHtml.Append("</tr>");

            DateTime dtDay = mTimeSpan.ElementAt(0).Value[4].gdtCDate();

            // Events
            string sEvents = msGetEventsHtml(oClientInfo, dtDay);
            // The event row appears only when the day has events, and its first cell stays empty
            // under the hour labels.
            if (!string.IsNullOrEmpty(sEvents))
            {
                sbHtml.Append("<tr>");
                sbHtml.Append("<td class='HourDisplay'>");
                sbHtml.Append("</td>");
                sbHtml.Append(string.Format("<td style='width: {0}%;'>", lMainColumnWidth));
                sbHtml.Append("<div>");
                sbHtml.Append(sEvents);
                sbHtml.Append("</div>");
                sbHtml.Append("</td>");
                sbHtml.Append("</tr>");
            }

            // Von globale Vorgaben
            int lHour = SchedulerTools.mlGetStartHour(oClientInfo);

            // Wenn sich global eine Startzeit ergibt
            if (lHour > 0)
            {
                var sbCondensedAppointments = new StringBuilder();

                foreach (Appointment oAppointment in Appointments)
                {
                    if (!oAppointment.isEvent && oAppointment.allocFrom.Date == dtDay.Date)
                    {
                        //create cell with appointment
                        if (oAppointment.allocFrom.Hour < lHour)
                        {
                            sbCondensedAppointments.Append(msBuildEventDiv(oClientInfo, oAppointment));
                        }
                    }
                }

                if (sbCondensedAppointments.Length > 0)
                {
                    sbHtml.Append("<tr>");
                    sbHtml.Append("<td class='HourDisplay'>");
                    sbHtml.Append("</td>");
                    sbHtml.Append(string.Format("<td style='width: {0}%;background-color:azure'>", lMainColumnWidth));
                    sbHtml.Append(sbCondensedAppointments);
                    sbHtml.Append("</td>");
                    sbHtml.Append("</tr>");
                }
            }

            // Zeilen ab 0 Uhr anlegen
            for (int lRow = lHour; lRow <= 23; lRow++)
            {
                sbHtml.Append("<tr>");
                sbHtml.Append("<td class='HourDisplay'>");
                sbHtml.Append("<div>");
                sbHtml.Append(lRow);
                sbHtml.Append("</div>");
                sbHtml.Append("</td>");


                StringBuilder csbCell = new StringBuilder();
                bool bIsAppointmentTime = false;

                foreach (Appointment oAppointment in Appointments)
                {
                    if (!oAppointment.isEvent && oAppointment.allocFrom.Date == dtDay.Date)
                    {
                        if (oAppointment.allocFrom.Hour == lRow)
                        {
                            csbCell.Append(msBuildEventDiv(oClientInfo, oAppointment));
                        }

                        // Shading works in whole hours. An appointment from 9:30 to 11:15, or to
                        // 11:00, shades rows 9, 10 and 11, while its div appears only in row 9.
                        if (oAppointment.allocFrom.Hour <= lRow && oAppointment.allocTo.Hour >= lRow)
                        {
                            bIsAppointmentTime = true;
                        }
                    }
                }

                if (bIsAppointmentTime) sbHtml.Append(string.Format("<td style='width: {0}%;background-color:azure'>", lMainColumnWidth));
                else sbHtml.Append(string.Format("<td style='width: {0}%;'>", lMainColumnWidth));

                sbHtml.Append(csbCell);

                sbHtml.Append("</td>");

                sbHtml.Append("</tr>");
            }


            //ab 24 uhr anzeigen nach der Hours Schleife
            var sbCondensedAppointmentsPM = new StringBuilder();

            foreach (Appointment oAppointment in Appointments)
            {
                if (!oAppointment.isEvent && oAppointment.allocFrom.Date == dtDay.Date)
                {
                    //create cell with appointment
                    if (oAppointment.allocFrom.Hour > 23)
                    {
                        sbCondensedAppointmentsPM.Append(msBuildEventDiv(oClientInfo, oAppointment));
                    }
                }
            }

            //if there are condensed appointments - create additional row
            if (sbCondensedAppointmentsPM.Length > 0)
            {
                sbHtml.Append("<tr>");
                sbHtml.Append("<td class='HourDisplay'>");
                sbHtml.Append("</td>");
                sbHtml.Append(string.Format("<td style='width: {0}%;background-color:azure'>", lMainColumnWidth));
                sbHtml.Append(sbCondensedAppointmentsPM);
                sbHtml.Append("</td>");
                sbHtml.Append("</tr>");
            }
            sbHtml.Append("</table>");

            return sbHtml.ToString();
        }

        /// <summary>
        /// Compact day view: the title row, then one row of events and one row of appointments,
        /// each added only when it has content. No hour grid is drawn.
        /// </summary>
        private string msDayTableCompact(ClientInfo oClientInfo)
        {
            StringBuilder sbHtml = new StringBuilder();
            sbHtml.Append("<table>");

            sbHtml.Append("<tr>");
            sbHtml.Append("<th style='width:100%;'>");
            sbHtml.Append(sTitle);
            sbHtml.Append("</th>");
            sbHtml.Append("</tr>");

            DateTime dtDay = mTimeSpan.ElementAt(0).Value[4].gdtCDate();

            // Events
            string sEvents = msGetEventsHtml(oClientInfo, dtDay);
            if (!string.IsNullOrEmpty(sEvents))
            {
                sbHtml.Append("<tr>");
                sbHtml.Append(string.Format("<td style='width: {0}%;'>", lMainColumnWidth));
                sbHtml.Append(sEvents);
                sbHtml.Append("</td>");
                sbHtml.Append("</tr>");
            }

            // Termine
            string sAppointments = msGetAppointmentsHtml(oClientInfo, dtDay);
            if (!string.IsNullOrEmpty(sAppointments))
            {
                sbHtml.Append("<tr>");
                sbHtml.Append(string.Format("<td style='width: {0}%;'>", lMainColumnWidth));
                sbHtml.Append(sAppointments);
                sbHtml.Append("</td>");
                sbHtml.Append("</tr>");
            }

            sbHtml.Append("</table>");

            return sbHtml.ToString();
        }

        /// <summary>
        /// Time-grid week view: absolutely positioned day headers, an optional event strip, then
        /// the shared hour grid from msScheduler.
        /// </summary>
        private string msWeekTableTime(ClientInfo oClientInfo)
        {
            // The 1060 px area is split evenly. Seven columns give 151 px each and a width of 150
            // × 7 + 21 = 1071 px; five give 212 px and 211 × 5 + 21 = 1076 px.
            int lWidthTimeElement = 1060 / lColumns;
            int lWidthColumnHeading = ((lWidthTimeElement - 1) * lColumns) + 21;

            StringBuilder sbHtml = new StringBuilder();
            sbHtml.Append(string.Format("<div class='Calendar' style='width:{0}px;'>", lWidthColumnHeading));

            // Header
            sbHtml.Append(string.Format("<div class='CalendarHeading' style='width:{0}px;'>", lWidthColumnHeading));
            sbHtml.Append(sTitle);
            sbHtml.Append("</div>");

            // Days im Voraus schreiben um die Höhe der Zeile bestimmen zu können
            int lMaxHeigh = 0;
            // Holiday names are looked up first so that the header height can follow the longest
            // one.
            Dictionary<DateTime, string> oDays = new Dictionary<DateTime, string>();
            foreach (var oDay in mTimeSpan.Keys)
            {
                DateTime dtDay = mTimeSpan[oDay][4].gdtCDate();
                string sHighday = dorrador.FrontendSystem.Calendar.ToolFunctions.gsGetHighDay(oClientInfo, dtDay);
                oDays.Add(dtDay, sHighday);

                if (!string.IsNullOrEmpty(sHighday))
                {
                    int lLength = sHighday.Length;
                    if (lLength > lMaxHeigh) lMaxHeigh = lLength;
                }
            }

            // Names longer than 20 characters get 56 px with seven columns and 40 px with five;
            // any shorter name gets 40 px; with no holidays the header is 25 px.
            int lHeightRowHeadingElement;
            if (lMaxHeigh > 20)
            {
                if (lColumns == 7) lHeightRowHeadingElement = 56;
                else lHeightRowHeadingElement = 40;
            }
            else if (lMaxHeigh > 0) lHeightRowHeadingElement = 40;
            else lHeightRowHeadingElement = 25;

            // Wochentage anlegen
            sbHtml.Append(string.Format("<div class='RowHeading' style='width:{0}px;height:{1}px;'>", lWidthColumnHeading, lHeightRowHeadingElement - 2));
            sbHtml.Append(string.Format("<div class='Cell1' style='height:{0}px'></div>", lHeightRowHeadingElement));

            // Day headers begin 20 px in, after the hour label column. Each later one moves right
            // by a column width less 1 px, so neighbouring borders overlap.
            int lPixelStart = 20;
            foreach (var sDate in oDays.Keys)
            {
                string sHighday = oDays[sDate];

                sbHtml.Append(string.Format("<div class='DayHeader' style='width:{0}px;left:{1}px;height:{2}px'>", lWidthTimeElement, lPixelStart, lHeightRowHeadingElement));
                sbHtml.Append(sDate.ToString("ddd, d.MM", CultureInfo));

                if (!string.IsNullOrEmpty(sHighday))
                {
                    sbHtml.Append("<div>");
                    sbHtml.Append(sHighday);
                    sbHtml.Append("</div>");
                }

                sbHtml.Append("</div>");

                //Die Spaltenbreite ist um 1px breiter als die Tabelle
                lPixelStart += lWidthTimeElement - 1;
            }

            sbHtml.Append("</div>");

            // Ereignisse
            int lEventMaxCount = 0;
            // The event strip is emitted only when some day of the span has an event.
            if (mbHasAnyEvent())
            {
                int lEventCount = 0;
                sbHtml.Append(string.Format("<table style='width:{0}px;'>", lWidthColumnHeading));
                sbHtml.Append("<tr>");
                // An 18 px spacer keeps the strip aligned with the hour label column.
                sbHtml.Append("<td style='width:18px;border-width: 0px 0px 0px 1px;'></td>");

                int morecount = oDays.Count();

                int tempcount = 0;
                foreach (var sDate in oDays.Keys)
                {
                    tempcount++;
                    // Only the last day cell gets a right border; the others are drawn without
                    // borders.
                    if (tempcount == morecount)
                    {
                        sbHtml.Append(string.Format("<td style='width:{0}px;border-width: 0px 1px 0px 0px;'>",
                            (lWidthTimeElement - 2)));
                    }
                    else
                    {
                        sbHtml.Append(string.Format("<td style='width:{0}px;border: 0px solid #ddd;'>",
                            (lWidthTimeElement - 2)));
                    }
                    // lEventCount is passed by ref and not reset between days, so it holds a
                    // running total and lEventMaxCount ends as the total for the span. Two events
                    // on Monday and one on Wednesday give 3.
                    sbHtml.Append(msGetEventsHtml(oClientInfo, sDate, ref lEventCount));
                    sbHtml.Append("</td>");
                    if (lEventCount > lEventMaxCount) lEventMaxCount = lEventCount;
                }
                sbHtml.Append("</tr>");
                sbHtml.Append("</table>");
            }

            //zusaetzliche dreieinhalb randeinheiten abziehen um falsches scrollen zu minimieren.
            int lHeightScheduler = 663 - (lEventMaxCount * (lColumns == 7 ? 50 : 40));

            // The hour grid uses the same day column width as the headers, so headers and cells
            // line up.
            sbHtml.Append(msScheduler(oClientInfo, oDays, lWidthColumnHeading, lHeightScheduler, lWidthTimeElement));
            sbHtml.Append("</div>");

            return sbHtml.ToString();
        }

        /// <summary>
        /// Planninganzeige
        /// </summary>
        private string msPlanningTable(ClientInfo oClientInfo)
        {
            // Planning week view: one row per resource across the day columns. A traffic light bar
            // shows the resource's free, booked and overbooked shares, and appointments are placed
            // by time of day within their day column.
            StringBuilder sbHtml = new StringBuilder();
            // b is a 1 px border width used in every offset below.
            int b = 1;
            int lWidthTimeElementDescription = 60;
            int lMinutesPerHour = 60;
            int lMinutesPerDay = 24 * lMinutesPerHour;
            int lWidthTimeElement;

            Recordset rs;
            string[] sTemp;
            string sTrafficLightDiv;

            // With seven columns each day gets 1060 / 7 = 151 px, and the full width is 150 × 7 +
            // 60 + 1 = 1111 px, including the 60 px resource name column.
            int lWidthTimeElementColumnArea = 1060 / lColumns;
            int lWidthColumnHeading = ((lWidthTimeElementColumnArea - 1) * lColumns) + lWidthTimeElementDescription + b;
            // Lowered to the earliest day of the span in the resource loop; appointment offsets
            // are counted in days from it.
            DateTime oEndDate = DateTime.MaxValue;
            //Kopfzeile mit Titel und Tagen
            sbHtml.Append(string.Format("<div class='Calendar' style='width:{0}px;'>", lWidthColumnHeading));

            //Header
            sbHtml.Append(string.Format("<div class='CalendarHeading' style='width:{0}px;'>", lWidthColumnHeading));
            sbHtml.Append(sTitle);
            sbHtml.Append("</div>");

            // Days im Voraus schreiben um die Höhe TimeSpan der Zeile bestimmen zu können
            lWidthTimeElement = lWidthTimeElementDescription;
            int lMaxHeigh = 0;
            Dictionary<DateTime, string> oDays = new Dictionary<DateTime, string>();

            foreach (var oDay in mTimeSpan.Keys)
            {
                DateTime dtDay = mTimeSpan[oDay][4].gdtCDate();
                string sHighday = dorrador.FrontendSystem.Calendar.ToolFunctions.gsGetHighDay(oClientInfo, dtDay);
                oDays.Add(dtDay, sHighday);

                if (!string.IsNullOrEmpty(sHighday))
                {
                    int lLength = sHighday.Length;
                    if (lLength > lMaxHeigh) lMaxHeigh = lLength;
                }
            }

            int lHeightRowHeadingElement;
            // Unlike the time-grid week, the planning header uses 56 px for any holiday name
            // longer than 20 characters, whatever the column count.
            if (lMaxHeigh > 20) lHeightRowHeadingElement = 56;
            else if (lMaxHeigh > 0) lHeightRowHeadingElement = 40;
            else lHeightRowHeadingElement = 25;

            // Wochentage anlegen
            sbHtml.Append(string.Format("<div class='RowHeading' style='width:{0}px;height:{1}px;'>", lWidthColumnHeading, lHeightRowHeadingElement - 2));
            sbHtml.Append(string.Format("<div class='DescCell' style='width: {0}px; height:{1}px'></div>", lWidthTimeElementDescription + b, lHeightRowHeadingElement));

            foreach (var sDate in oDays.Keys)
            {
                string sHighday = oDays[sDate];

                sbHtml.Append(string.Format("<div class='DayHeader' style='width:{0}px;left:{1}px;height:{2}px'>", lWidthTimeElementColumnArea, lWidthTimeElement, lHeightRowHeadingElement));
                sbHtml.Append(sDate.ToString("ddd, d.MM", CultureInfo));

                if (!string.IsNullOrEmpty(sHighday))
                {
                    sbHtml.Append("<div>");
                    sbHtml.Append(sHighday);
                    sbHtml.Append("</div>");
                }

                sbHtml.Append("</div>");

                lWidthTimeElement += lWidthTimeElementColumnArea - b;
            }

            sbHtml.Append("</div>");

            int lEventMaxCount = 0;

            if (mbHasAnyEvent())
            {
                int lEventCount = 0;
                sbHtml.Append(string.Format("<table style='width:{0}px;'>", lWidthColumnHeading));
                sbHtml.Append("<tr>");
                // The spacer under the name column is 60 − 2 = 58 px wide.
                sbHtml.Append(string.Format("<td style='width:{0}px;border-width: 0px 0px 0px 1px;'></td>", (lWidthTimeElementDescription - b * 2)));

                int morecount = oDays.Count();

                int tempcount = 0;
                foreach (var sDate in oDays.Keys)
                {
                    tempcount++;
                    if (tempcount == morecount)
                    {
                        sbHtml.Append(string.Format("<td style='width:{0}px;border-width: 0px 1px 0px 0px;'>",
                            (lWidthTimeElementColumnArea - 2)));
                    }
                    else
                    {
                        sbHtml.Append(string.Format("<td style='width:{0}px;border: 0px solid #ddd;'>",
                            (lWidthTimeElementColumnArea - 2)));
                    }
                    // The counter runs on across days, as in the week time view, so lEventMaxCount
                    // becomes the total number of event divs for the span.
                    sbHtml.Append(msGetEventsHtml(oClientInfo, sDate, ref lEventCount));
                    sbHtml.Append("</td>");
                    if (lEventCount > lEventMaxCount) lEventMaxCount = lEventCount;
                }
                sbHtml.Append("</tr>");
                sbHtml.Append("</table>");
            }

            //maximale Hoehe aus Anzahl Ressourcen mit se 50 pixel HOehe
            //oder aus per default 663 Abzueglich der Ereignisanzeige ermitteln..
            int lHeightScheduler = Math.Max(moResourceIDs.Where(x => x != 0).Count() * 50, 663 - lEventMaxCount * 50);

            //Ressourcenliste
            Dictionary<int, int> oResources = new Dictionary<int, int>();
            Dictionary<int, string> oTrafficLights = new Dictionary<int, string>();

            // For each non-zero resource, time-model capacity and working time are summed over
            // every day of the span, and oEndDate drops to the earliest day.
            foreach (var lResourceId in moResourceIDs.Where(x => x != 0))
            {
                Resource oResource = new Resource();
                int resourceId = lResourceId;
                oResource.bInit(oClientInfo, ref resourceId);
                var lTime = 0;
                var lMaxWorkingTime = 0;

                foreach (var oDay in mTimeSpan.Keys)
                {
                    DateTime dtDay = mTimeSpan[oDay][4].gdtCDate();

                    if (oEndDate > dtDay) oEndDate = dtDay;

                    lTime = lTime + oResource.lGetDayMaxTimeModelTime(dtDay);

                    int lUserID = 0;
                    int lPlanningTasksID = 0;
                    lMaxWorkingTime = lMaxWorkingTime + oResource.lGetDayWorkingTime(dtDay, ref lUserID, ref lPlanningTasksID);
                }
                decimal cReversePercent;
                decimal cMaxPercent;
                decimal cMinPercent;
                // A capacity of 0 yields all-zero shares, so the percentages below never divide by
                // zero.
                if (lTime != 0)
                {
                    // Shares relative to capacity lTime. Capacity 480 with 360 worked gives free
                    // 25, over 0 and booked 75. With 600 worked it gives free 0, over 25 and
                    // booked min(100, 125) − 25 = 75.
                    cReversePercent = Math.Max(0, 100m / lTime * (lTime - lMaxWorkingTime));
                    cMinPercent = Math.Max(0, 100m / lTime * (lMaxWorkingTime - lTime));
                    cMaxPercent = Math.Max(Math.Min(100, 100m / lTime * lMaxWorkingTime) - cMinPercent, 0);
                }
                else
                {
                    cReversePercent = 0;
                    cMaxPercent = 0;
                    cMinPercent = 0;
                }

                // The key weights booked by 200 and overbooked by 300: 25 + 75 × 200 = 15025 in
                // the first example and 75 × 200 + 25 × 300 = 22500 in the second. Busier
                // resources therefore sort first.
                oResources.Add(lResourceId, DataTypeFunctions.glCInt(cReversePercent + (cMaxPercent * 200) + (cMinPercent * 300)));
                // Order matters, because the rendering loop reads the parts back by index 0 to 4.
                oTrafficLights.Add(lResourceId, cReversePercent.ToString() + ";" + cMaxPercent.ToString() + ";" + cMinPercent.ToString() + ";" + lTime.ToString() + ";" + lMaxWorkingTime.ToString());
            }

            // OrderByDescending is a stable sort, so resources with equal keys keep the order in
            // which oResources enumerates them.
            var oSorted = oResources.OrderByDescending(entry => entry.Value).ToList();

            // The shared id list is replaced by the sorted ids. Row index and the later IndexOf
            // lookups follow the load order, and zero ids are gone from here on.
            moResourceIDs.Clear();
            foreach (var lResourceId in oSorted)
                moResourceIDs.Add(lResourceId.Key);

            // All rows get an equal integer share of the height. 563 px over 10 resources gives 56
            // px per row.
            int lHeightTimeColumn = lHeightScheduler / moResourceIDs.Count();
            sbHtml.Append(string.Format("<div class='Scheduler' style='width:{0}px'>", lWidthColumnHeading));

            foreach (int lResourceId in moResourceIDs)
            {
                // The displayed name is the linked address's Name1 and Name2 joined by a comma and
                // a line break when both are set, whichever one is set otherwise, and the resource
                // description as fallback.
                rs = DataMethods.grsGetDBRecordset(oClientInfo, @"  res.ResourceDesc, (SELECT CASE WHEN ISNULL(adr.Name1, '') <> ''
                                                                                                        AND ISNULL(adr.Name2, '') <> ''
                                                                                                    THEN adr.Name1 + ',<br/>' + adr.Name2
                                                                                                    WHEN ISNULL(adr.Name1, '') <> ''
                                                                                                    THEN adr.Name1
                                                                                                    WHEN ISNULL(adr.Name2, '') <> ''
                                                                                                    THEN adr.Name2
                                                                                                    ELSE res.ResourceDesc
                                                                                                END) AS ResourceName", @"tdResources res
                                                                                                                LEFT JOIN tdEmployees emp
                                                                                                                    ON res.UserInitials = emp.UserAccount
                                                                                                                LEFT JOIN tdAddresses adr
                                                                                                                    ON emp.AddressID = adr.AddressID",
                    "ResourceID = " + lResourceId.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                // A resource without a row here gets no markup, but it keeps its slot in the
                // index-based layout, so the rows below do not move up.
                if (!rs.EOF)
                {
                    var lPixelTop = moResourceIDs.IndexOf(lResourceId) * lHeightTimeColumn;

                    // The five figures stored during the sort pass are parsed back in the same
                    // order.
                    sTemp = oTrafficLights[lResourceId].Split(new char[] { ';' });
                    var cReversePercent = DataTypeFunctions.gcCCur(sTemp[0]);
                    var cMaxPercent
             = DataTypeFunctions.gcCCur(sTemp[1]);
                    var cMinPercent = DataTypeFunctions.gcCCur(sTemp[2]);
                    var lTime = DataTypeFunctions.glCInt(sTemp[3]);
                    var lMaxWorkingTime = DataTypeFunctions.glCInt(sTemp[4]);

                    // The label percent is the booked share, or 100 plus the excess when the
                    // resource is overbooked: 75 % and 125 % in the earlier examples.
                    var lPercentage = DataTypeFunctions.glCInt(DataTypeFunctions.gcRound(DataTypeFunctions.gcCCur(cMinPercent == 0 ? cMaxPercent : (100 + cMinPercent)), 0, DataTypeFunctions.wfEnumRoundMode.wfRoundModeNormal));

                    // Shares become pixel heights, each capped at 100 %. In a 56 px row, 25 %
                    // gives 14 px and 75 % gives 42 px.
                    cReversePercent = DataTypeFunctions.gcRound(DataTypeFunctions.gcCCur(0.01m * lHeightTimeColumn * Math.Min(100, cReversePercent)), 0, DataTypeFunctions.wfEnumRoundMode.wfRoundModeNormal);
                    cMaxPercent = DataTypeFunctions.gcRound(DataTypeFunctions.gcCCur(0.01m * lHeightTimeColumn * Math.Min(100, cMaxPercent)), 0, DataTypeFunctions.wfEnumRoundMode.wfRoundModeNormal);
                    cMinPercent = DataTypeFunctions.gcRound(DataTypeFunctions.gcCCur(0.01m * lHeightTimeColumn * Math.Min(100, cMinPercent)), 0, DataTypeFunctions.wfEnumRoundMode.wfRoundModeNormal);

                    sTrafficLightDiv = "";

                    // Bars stack from the row top: green for free time at the top, then gold
                    // starting after the green height. The tomato bar starts at the row top plus
                    // the gold height. Zero-height bars are skipped.
                    if (cReversePercent > 0) sTrafficLightDiv = sTrafficLightDiv + string.Format(msTrafficLightDiv, "LimeGreen", DataTypeFunctions.gcCCur(cReversePercent).gs2Sql(), lPixelTop);
                    if (cMaxPercent > 0) sTrafficLightDiv = sTrafficLightDiv + string.Format(msTrafficLightDiv, "Gold", DataTypeFunctions.gcCCur(cMaxPercent).gs2Sql(), DataTypeFunctions.gcCCur(lPixelTop + cReversePercent).gs2Sql());
                    if (cMinPercent > 0) sTrafficLightDiv = sTrafficLightDiv + string.Format(msTrafficLightDiv, "Tomato", DataTypeFunctions.gcCCur(cMinPercent).gs2Sql(), DataTypeFunctions.gcCCur(lPixelTop + cMaxPercent).gs2Sql());

                    sbHtml.Append(sTrafficLightDiv);

                    // The name cell is 1 px taller and wider than the row so that its borders meet
                    // the neighbouring cells.
                    sbHtml.Append(string.Format("<div class='DescCell' style='top: {0}px; width: {1}px; height: {2}px'>", lPixelTop, lWidthTimeElementDescription + b, lHeightTimeColumn + b));
                    sbHtml.Append(rs["ResourceName"].sValue + " (" + lPercentage.ToString() + "%)");
                    sbHtml.Append("</div>");

                    lWidthTimeElement = lWidthTimeElementDescription;

                    // Empty background cells, one per day, each moved by a column width less 1 px.
                    for (int i = 1; i <= lColumns; i++)
                    {
                        sbHtml.Append(string.Format("<div class='Cell' style='top:{0}px;height:{1}px;width:{2}px;left:{3}px'>", lPixelTop, lHeightTimeColumn + 1, lWidthTimeElementColumnArea, lWidthTimeElement));
                        sbHtml.Append("</div>");

                        lWidthTimeElement += lWidthTimeElementColumnArea - b;
                    }
                }
            }

            int lStartHour = 0;
            int lEndHour = 0;
            // A local list of all non-event appointments that shadows the Appointments property
            // inside this method.
            List<Appointment> Appointments = mGetAllAppointments(oClientInfo, ref lStartHour, ref lEndHour);

            if (Appointments.Count > 0)
            {
                lWidthTimeElement = lWidthTimeElementDescription + b;
                // Appointments are grouped by start day so that gbSetOrderIndexPlanning sets
                // overlap counts and order indexes per day before any position is computed.
                foreach (var sDate in oDays.Keys)
                {
                    List<Appointment> oAppointments = new List<Appointment>();

                    foreach (Appointment oAppointment in Appointments)
                    {
                        if (oAppointment.allocFrom.Date == sDate.Date)
                        {
                            oAppointment.left = lWidthTimeElement;
                            oAppointments.Add(oAppointment);
                        }
                    }
                    lWidthTimeElement += lWidthTimeElementColumnArea - b;

                    SchedulerTools.gbSetOrderIndexPlanning(oAppointments);
                }

                foreach (var sAppointment in Appointments)
                {
                    Appointment oAppointment = sAppointment;

                    // Day offset: each day after oEndDate moves the appointment right by one
                    // column step, which is 150 px with seven columns.
                    int dTimeSpan = DataTypeFunctions.glCInt((lWidthTimeElementColumnArea - b) * DataTypeFunctions.DateDiff("d", oEndDate, oAppointment.allocFrom));

                    // The position inside the day scales minute-of-day over 1440 minutes across
                    // the column width less borders. Noon on the second day with 151 px columns
                    // gives 61 + 149 / 1440 × 720 (74.5 before conversion) + 150.
                    var lPixelLeft = lWidthTimeElementDescription + b + DataTypeFunctions.glCInt((decimal)(lWidthTimeElementColumnArea - 2 * b) / lMinutesPerDay * (oAppointment.allocFrom.Hour * lMinutesPerHour + oAppointment.allocFrom.Minute)) + dTimeSpan;

                    // Overlapping appointments split the resource row. With a 56 px row and 2
                    // overlaps, order index 1 starts 28 px below the row top.
                    var lPixelTop = moResourceIDs.IndexOf(sAppointment.resourceID) * lHeightTimeColumn + ((lHeightTimeColumn / oAppointment.lOverlapped) * oAppointment.lOrderIndex);

                    // The width applies the same scale to the duration within the day. Two hours
                    // give 149 / 1440 × 120, about 12.4 px before conversion.
                    var lPixelWidth = DataTypeFunctions.glCInt((decimal)(lWidthTimeElementColumnArea - 2 * b) / lMinutesPerDay * ((oAppointment.allocTo.Hour - oAppointment.allocFrom.Hour) * lMinutesPerHour + oAppointment.allocTo.Minute - oAppointment.allocFrom.Minute));

                    // The height is the row divided by the overlap count, matching the vertical
                    // step used for lPixelTop.
                    var lPixelHeight = lHeightTimeColumn / oAppointment.lOverlapped;

                    // Cornflowerblue is the border colour when the appointment has no custom
                    // colour.
                    sbHtml.Append("<div class='AppointmentP' style='top:" + lPixelTop + "px" +
                     ";height:" + lPixelHeight + "px" +
                     ";width:" + lPixelWidth + "px" +
                     ";left:" + lPixelLeft + "px" +
                     ";border-color:" + Sys.Xml.XmlFunctions.gsXMLEncode(oAppointment.appointmentCustomColor.bIsNotNullOrEmpty() ? oAppointment.appointmentCustomColor : "cornflowerblue") + "'>");

                    // The text is the time range, the encoded description, a line break, then the
                    // multi-day and private suffixes where they apply.
                    sbHtml.Append(oAppointment.allocFrom.ToString("t") + " - " + oAppointment.allocTo.ToString("t") + " "
                    + Sys.Xml.XmlFunctions.gsXMLEncode(sAppointment.taskDescription)
                                + "<br>"
                               + DataTypeFunctions.gsCStr(BasicFunctions.IIf(oAppointment.isMultiDay, " " + msSeveralDaysAppointment, ""))
                               + DataTypeFunctions.gsCStr(BasicFunctions.IIf(oAppointment.isPrivate, msPrivateAppointment, "")));

                    sbHtml.Append("</div>");
                }
            }

            //end of div scheduler
            sbHtml.Append("</div>");

            return sbHtml.ToString();
        }

        /// <summary>
        /// Planning view for a single day. Like msPlanningTable, but the horizontal axis is an hour
        /// ruler between the user's start and end hours, and each appointment is placed by hour and
        /// clipped to that window.
        /// </summary>
        private string msPlanningTableDay(ClientInfo oClientInfo)
        {
            StringBuilder sbHtml = new StringBuilder();
            int b = 1;
            int lWidthTimeElementDescription = 60;
            int lTimeStartHint = lWidthTimeElementDescription;

            int lStartHour;
            int lEndHours;
            Recordset rs;
            string[] sTemp;
            string sTrafficLightDiv;
            int lHoursPerDay;
            // Template for a dotted border: {0} is the side, {1} the width and {2} the colour.
            string sBorderDashedLine = "border-{0}: dotted {1}px {2};";
            string sTmp;
            int lDisplayHeight = 1060;

            // The defaults 8 and 17 give 9 hours. The 1060 px area then gives 1060 / 9 = 117 px
            // per hour in integer division.
            lStartHour = dorrador.Sys.Main.User.glGetUserPreference(oClientInfo, "CalendarPlanningViewStartHour", false, false, 8);
            lEndHours = dorrador.Sys.Main.User.glGetUserPreference(oClientInfo, "CalendarPlanningViewEndHour", false, false, 17);
            lHoursPerDay = lEndHours - lStartHour;
            var lWidthTimeElementHour = lDisplayHeight / lHoursPerDay;

            // planningDay sets one column, so the column area is the full 1060 px and the width is
            // 1059 + 61 = 1120 px.
            int lWidthTimeElementColumnArea = lDisplayHeight / lColumns;
            int lWidthColumnHeading = ((lWidthTimeElementColumnArea - 1) * lColumns) + lWidthTimeElementDescription + b;
            DateTime dtDateMax = DateTime.MinValue;
            DateTime oEndDate = DateTime.MaxValue;

            //Kopfzeile mit Titel und Tagen
            sbHtml.Append(string.Format("<div class='Calendar' style='width:{0}px;'>", lWidthColumnHeading));

            //Header
            sbHtml.Append(string.Format("<div class='CalendarHeading' style='width:{0}px;height:29px'>", lWidthColumnHeading));
            sbHtml.Append(sTitle);
            sbHtml.Append("</div>");

            // Days im Voraus schreiben um die Höhe TimeSpan der Zeile bestimmen zu können
            int lMaxHeigh = 0;
            Dictionary<DateTime, string> oDays = new Dictionary<DateTime, string>();

            foreach (var oDay in mTimeSpan.Keys)

            {
                DateTime dtDay = mTimeSpan[oDay][4].gdtCDate();
                // After the loop, dtDateMax holds the last day of the span, which chooses the
                // events shown below.
                dtDateMax = dtDay;
                string sHighday = dorrador.FrontendSystem.Calendar.ToolFunctions.gsGetHighDay(oClientInfo, dtDay);
                oDays.Add(dtDay, sHighday);

                if (!string.IsNullOrEmpty(sHighday))
                {
                    int lLength = sHighday.Length;
                    if (lLength > lMaxHeigh) lMaxHeigh = lLength;
                }
            }

            //Ereignisanzeige
            int lEventMaxCount = 0;

            if (mbHasAnyEvent())
            {
                // Events are taken once, for dtDateMax. The table height allows 23 px per event
                // plus 6 px, so two events give 52 px.
                string sEvents = msGetEventsHtml(oClientInfo, dtDateMax, ref lEventMaxCount);

                //Height als Profaktor + Paddings
                sbHtml.Append(string.Format("<table style='width:{0}px;height:{1}px'>", lWidthColumnHeading, lEventMaxCount * 23 + 6));
                sbHtml.Append("<tr>");
                sbHtml.Append(string.Format("<td style='width:{0}px;border-width: 0px 0px 0px 1px;'></td>", (lWidthTimeElementDescription - b * 2)));

                int morecount = oDays.Count();

                int tempcount = 0;
                foreach (var sDate in oDays.Keys)
                {
                    tempcount++;
                    if (tempcount == morecount)
                    {
                        sbHtml.Append(string.Format("<td style='width:{0}px;border-width: 0px 1px 0px 0px;'>",
                            (lWidthTimeElementColumnArea - 2)));
                    }
                    else
                    {
                        sbHtml.Append(string.Format("<td style='width:{0}px;border: 0px solid #ddd;'>",
                            (lWidthTimeElementColumnArea - 2)));
                    }
                    // The same event HTML goes into every day cell; with the single planningDay
                    // column that is one cell.
                    sbHtml.Append(sEvents);
                    sbHtml.Append("</td>");
                }
                sbHtml.Append("</tr>");
                sbHtml.Append("</table>");
            }

            //zweizeilige Anzeige
            lTimeStartHint = 60;
            // Ruler top: 25 px per event line plus one, plus 5, 7 or 9 px padding for zero, one or
            // more events; a single event adds 2 px more. Zero events give 30 px, one 59 px and
            // two 84 px.
            int lHeightRowHeadingElement = ((lEventMaxCount + 1) * (23 + (b * 2))) + DataTypeFunctions.glCInt(BasicFunctions.IIf((lEventMaxCount > 0), BasicFunctions.IIf((lEventMaxCount > 1), 9, 7), 5));

            if (lEventMaxCount == 1) lHeightRowHeadingElement = lHeightRowHeadingElement + 2 * b;

            //Zeiten zeile ausgeben
            sbHtml.Append("<div style='border: 1px solid #ddd; height:23px'>");

            // Hour labels sit 116 px apart (117 − 1) starting at 60 px: 8 at 60, 9 at 176 and so
            // on. The end hour draws only an unlabeled 2 px marker, at 60 + 116 × 9 = 1104 with
            // the defaults.
            for (int i = lStartHour; i <= lEndHours; i++)
            {
                sbHtml.Append(string.Format("<div style='position:absolute; border-left: 1px solid #ddd; left:{0}px; top:{1}px; width:{2}px; height:23px'>{3}</div>", DataTypeFunctions.glCInt(lTimeStartHint + ((lWidthTimeElementHour - b) * (i - lStartHour))), lHeightRowHeadingElement, DataTypeFunctions.glCInt(BasicFunctions.IIf((i < lEndHours), lWidthTimeElementHour - b, b * 2)), BasicFunctions.IIf((i < lEndHours), i.ToString(), "")));
            }

            sbHtml.Append("</div>");

            // The grid starts below the ruler, which is 23 px high: 30 becomes 53 with no events.
            lHeightRowHeadingElement = lHeightRowHeadingElement + 23;

            //Höhe ensprichtend den Ressourcen, min. aber der Height aus planning
            int lHeightScheduler = Math.Max(moResourceIDs.Where(x => x != 0).Count() * 50, 663 - lHeightRowHeadingElement);

            lTimeStartHint = lWidthTimeElementDescription;

            foreach (var sDate in oDays.Keys)
            {
                // Dotted vertical hour lines per day column, drawn from below the ruler down
                // lHeightScheduler pixels.
                for (int i = lStartHour; i <= lEndHours; i++)
                {
                    sbHtml.Append(string.Format("<div style='position:absolute; border-left: 1px dotted #ddd; left:{0}px; top:{1}px; width:{2}px; height:{3}px'>&nbsp;</div>", DataTypeFunctions.glCInt(lTimeStartHint + ((lWidthTimeElementHour - b) * (i - lStartHour))), lHeightRowHeadingElement, DataTypeFunctions.glCInt(BasicFunctions.IIf((i < lEndHours), lWidthTimeElementHour - b, b * 2)), lHeightScheduler));
                }

                lTimeStartHint += lWidthTimeElementColumnArea - b;
            }

            // Ressourcenliste
            Dictionary<int, int> oResources = new Dictionary<int, int>();
            Dictionary<int, string> oTrafficLights = new Dictionary<int, string>();

            // Ressourceenanteile bestimmen
            foreach (var lResourceId in moResourceIDs.Where(x => x != 0))
            {
                Resource oResource = new Resource();
                int resourceId = lResourceId;
                oResource.bInit(oClientInfo, ref resourceId);
                var lTime = 0;
                var lMaxWorkingTime = 0;

                foreach (var oDay in mTimeSpan.Keys)
                {
                    // dtDateMax is overwritten per day here as well, so after the loop it again
                    // holds the last day of the span.
                    dtDateMax = mTimeSpan[oDay][4].gdtCDate();

                    if (oEndDate > dtDateMax) oEndDate = dtDateMax;

                    lTime = lTime + oResource.lGetDayMaxTimeModelTime(dtDateMax);

                    int lUserID = 0;
                    int lPlanningTasksID = 0;

                    lMaxWorkingTime = lMaxWorkingTime + oResource.lGetDayWorkingTime(dtDateMax, ref lUserID, ref lPlanningTasksID);
                }

                decimal cReversePercent;
                decimal cMaxPercent;
                decimal cMinPercent;
                if (lTime != 0)
                {
                    // Same share formula as the week planning view: capacity 480 with 360 worked
                    // gives free 25, booked 75 and over 0.
                    cReversePercent = Math.Max(0, 100m / lTime * (lTime - lMaxWorkingTime));
                    cMinPercent = Math.Max(0, 100m / lTime * (lMaxWorkingTime - lTime));
                    cMaxPercent = Math.Max(Math.Min(100, 100m / lTime * lMaxWorkingTime) - cMinPercent, 0);
                }
                else
                {
                    cReversePercent = 0;
                    cMaxPercent = 0;
                    cMinPercent = 0;
                }

                // Same weighting as the week view, so busier and overbooked resources come first
                // in the rows.
                oResources.Add(lResourceId, DataTypeFunctions.glCInt(cReversePercent + (cMaxPercent * 200) + (cMinPercent * 300)));
                oTrafficLights.Add(lResourceId, cReversePercent.ToString() + ";" + cMaxPercent.ToString() + ";" + cMinPercent.ToString() + ";" + lTime.ToString() + ";" + lMaxWorkingTime.ToString());
            }

            var oSorted = oResources.OrderByDescending(entry => entry.Value).ToList();

            // The shared id list is replaced by the load-sorted ids, without zeros, and row
            // positions follow it.
            moResourceIDs.Clear();

            foreach (var lResourceId in oSorted)
                moResourceIDs.Add(lResourceId.Key);

            // With 610 px and 10 resources, each row is 61 px high.
            int lHeightTimeColumn = lHeightScheduler / moResourceIDs.Count();


            sbHtml.Append(string.Format("<div class='Scheduler' style='width:{0}px'>", lWidthColumnHeading));

            foreach (int lResourceId in moResourceIDs)
            {
                // Same name rule as the week planning view: both address names, one of them, or
                // the resource description.
                rs = DataMethods.grsGetDBRecordset(oClientInfo, @"  res.ResourceDesc, (SELECT CASE WHEN ISNULL(adr.Name1, '') <> ''
                                                                                                        AND ISNULL(adr.Name2, '') <> ''
                                                                                                    THEN adr.Name1 + ',<br/>' + adr.Name2
                                                                                                    WHEN ISNULL(adr.Name1, '') <> ''
                                                                                                    THEN adr.Name1
                                                                                                    WHEN ISNULL(adr.Name2, '') <> ''
                                                                                                    THEN adr.Name2
                                                                                                    ELSE res.ResourceDesc
                                                                                                END) AS ResourceName", @"tdResources res
                                                                                                                LEFT JOIN tdEmployees emp
                                                                                                                    ON res.UserInitials = emp.UserAccount
                                                                                                                LEFT JOIN tdAddresses adr
                                                                                                                    ON emp.AddressID = adr.AddressID",
                                            "ResourceID = " + lResourceId.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (!rs.EOF)
                {
                    var lPixelTop = moResourceIDs.IndexOf(lResourceId) * lHeightTimeColumn;

                    sTemp = oTrafficLights[lResourceId].Split(new char[] { ';' });
                    var cReversePercent = DataTypeFunctions.gcCCur(sTemp[0]);
                    var cMaxPercent = DataTypeFunctions.gcCCur(sTemp[1]);
                    var cMinPercent = DataTypeFunctions.gcCCur(sTemp[2]);
                    var lTime = DataTypeFunctions.glCInt(sTemp[3]);
                    var lMaxWorkingTime = DataTypeFunctions.glCInt(sTemp[4]);

                    // Booked share as the label, or 100 plus the excess when overbooked.
                    var lPercentage = DataTypeFunctions.glCInt(DataTypeFunctions.gcRound(DataTypeFunctions.gcCCur(cMinPercent == 0 ? cMaxPercent : (100 + cMinPercent)), 0, DataTypeFunctions.wfEnumRoundMode.wfRoundModeNormal));

                    // Percentages become pixel heights within the row, capped at 100 %.
                    cReversePercent = DataTypeFunctions.gcRound(DataTypeFunctions.gcCCur(0.01m * lHeightTimeColumn * Math.Min(100, cReversePercent)), 0, DataTypeFunctions.wfEnumRoundMode.wfRoundModeNormal);
                    cMaxPercent = DataTypeFunctions.gcRound(DataTypeFunctions.gcCCur(0.01m * lHeightTimeColumn * Math.Min(100, cMaxPercent)), 0, DataTypeFunctions.wfEnumRoundMode.wfRoundModeNormal);
                    cMinPercent = DataTypeFunctions.gcRound(DataTypeFunctions.gcCCur(0.01m * lHeightTimeColumn * Math.Min(100, cMinPercent)), 0, DataTypeFunctions.wfEnumRoundMode.wfRoundModeNormal);

                    sTrafficLightDiv = "";

                    // The bars stack the same way as in the week planning view and take their tops
                    // from the same offsets.
                    if (cReversePercent > 0) sTrafficLightDiv = sTrafficLightDiv + string.Format(msTrafficLightDiv, "LimeGreen", DataTypeFunctions.gcCCur(cReversePercent).gs2Sql(), lPixelTop);
                    if (cMaxPercent > 0) sTrafficLightDiv = sTrafficLightDiv + string.Format(msTrafficLightDiv, "Gold", DataTypeFunctions.gcCCur(cMaxPercent).gs2Sql(), DataTypeFunctions.gcCCur(lPixelTop + cReversePercent).gs2Sql());
                    if (cMinPercent > 0) sTrafficLightDiv = sTrafficLightDiv + string.Format(msTrafficLightDiv, "Tomato", DataTypeFunctions.gcCCur(cMinPercent).gs2Sql(), DataTypeFunctions.gcCCur(lPixelTop + cMaxPercent).gs2Sql());

                    sbHtml.Append(sTrafficLightDiv);

                    sbHtml.Append(string.Format("<div class='DescCell' style='top: {0}px; width: {1}px; height: {2}px'>",
                        lPixelTop, lWidthTimeElementDescription + b, lHeightTimeColumn + b));
                    sbHtml.Append(rs["ResourceName"].sValue + " (" + lPercentage.ToString() + "%)");
                    sbHtml.Append("</div>");

                    lTimeStartHint = lWidthTimeElementDescription;

                    for (int i = 1; i <= lColumns; i++)
                    {
                        sbHtml.Append(string.Format("<div class='Cell' style='top:{0}px;height:{1}px;width:{2}px;left:{3}px'>",
                            lPixelTop, lHeightTimeColumn + 1, lWidthTimeElementColumnArea, lTimeStartHint));
                        sbHtml.Append("</div>");

                        lTimeStartHint += lWidthTimeElementColumnArea - b;
                    }
                }
            }

            int lAppointmentStartHour = 0;
            int lAppointmentEndHour = 0;
            // The ruler keeps the preference hours. The widened hour range returned here is not
            // used to position anything in this view.
            var oAppointments = mGetAllAppointments(oClientInfo, ref lAppointmentStartHour, ref lAppointmentEndHour);

            if (oAppointments.Count > 0)
            {
                // Each day group starts right after the name column, and the order indexes are set
                // per day before positioning.
                lTimeStartHint = lWidthTimeElementDescription + b;
                foreach (var sDate in oDays.Keys)
                {
                    List<Appointment> oDayAppointments = new List<Appointment>();

                    foreach (Appointment oAppointment in oAppointments)
                    {
                        if (oAppointment.allocFrom.Date == sDate.Date)
                        {
                            oAppointment.left = lTimeStartHint;
                            oDayAppointments.Add(oAppointment);
                        }
                    }
                    lTimeStartHint += lWidthTimeElementColumnArea - b;

                    SchedulerTools.gbSetOrderIndexPlanning(oDayAppointments);
                }

                foreach (var oAppointment in oAppointments)
                {
                    // Left edge: 61 px, plus 116 px per hour after the start hour, plus the
                    // minutes, since 117 / 60 is 1 in integer math. 10:30 with start 8 gives 61 +
                    // 232 + 30 = 323. Starts before the window are clamped to 61.
                    var lTimeStart = Math.Max(lWidthTimeElementDescription + b, lWidthTimeElementDescription + b + (lWidthTimeElementHour - b) * (oAppointment.allocFrom.Hour - lStartHour) + ((lWidthTimeElementHour / 60) * oAppointment.allocFrom.Minute));

                    // The resource row comes from the sorted id list. Overlapping appointments
                    // divide the row height by their count and stack by order index.
                    var lPositionTop = moResourceIDs.IndexOf(oAppointment.resourceID) * lHeightTimeColumn + ((lHeightTimeColumn / oAppointment.lOverlapped) * oAppointment.lOrderIndex);

                    // Whole hours visible in the window, capped at its length. 7:00–10:00 with
                    // start 8 counts 10 − 7 − 1 = 2 hours.
                    var lHoursDiffStartDisplay = Math.Min(lHoursPerDay, Math.Max(0, oAppointment.allocTo.Hour - oAppointment.allocFrom.Hour - Math.Max(0, lStartHour - oAppointment.allocFrom.Hour)));

                    // The width is the visible hours at 117 px plus the minute difference, less 1,
                    // capped by the space from lTimeStart to the ruler end. It is then reduced by
                    // the hour count and raised to at least 16 px. 9:00–11:00 gives min(936, 233)
                    // − 2 = 231 px.
                    var lWidth = Math.Max(16, Math.Min((lWidthTimeElementHour * lHoursPerDay) - lTimeStart + lWidthTimeElementDescription, lHoursDiffStartDisplay * lWidthTimeElementHour + DataTypeFunctions.glCInt((oAppointment.allocTo.Minute - oAppointment.allocFrom.Minute) * (lWidthTimeElementHour / 60) + DataTypeFunctions.glCInt((oAppointment.allocFrom.Hour < lStartHour) ? (oAppointment.allocFrom.Minute * (lWidthTimeElementHour / 60)) : 0)) - b) - lHoursDiffStartDisplay);

                    var lHeight = lHeightTimeColumn / oAppointment.lOverlapped;

                    // sTmp starts with ";" so that extra border rules can follow the colour inside
                    // the same border-color declaration.
                    sTmp = ";";

                    // Appointments that start before the window get a 5 px dotted left border;
                    // those that end after the end hour get a 2 px dotted right border. Both use
                    // the appointment's colour.
                    if (oAppointment.allocFrom.Hour < lStartHour) sTmp = sTmp + string.Format(sBorderDashedLine, "left", 5, oAppointment.appointmentCustomColor.bIsNotNullOrEmpty() ? oAppointment.appointmentCustomColor : "cornflowerblue");
                    if (oAppointment.allocTo.Hour > lEndHours || (oAppointment.allocTo.Hour == lEndHours && oAppointment.allocTo.Minute > 0)) sTmp = sTmp + string.Format(sBorderDashedLine, "right", 2, oAppointment.appointmentCustomColor.bIsNotNullOrEmpty() ? oAppointment.appointmentCustomColor : "cornflowerblue");
                    sbHtml.Append(string.Format("<div class='AppointmentP' style='top:{0}px;height:{1}px;width:{2}px;left:{3}px;border-color:{4}'>", lPositionTop, lHeight, lWidth, lTimeStart,
                        Sys.Xml.XmlFunctions.gsXMLEncode((oAppointment.appointmentCustomColor.bIsNotNullOrEmpty() ? oAppointment.appointmentCustomColor : "cornflowerblue") + sTmp)));
                    sbHtml.Append(oAppointment.allocFrom.ToString("t") + " - " + oAppointment.allocTo.ToString("t") + " "
                        + Sys.Xml.XmlFunctions.gsXMLEncode(oAppointment.taskDescription)
                        + "<br>"
                        + DataTypeFunctions.gsCStr(BasicFunctions.IIf(oAppointment.isMultiDay, " " + msSeveralDaysAppointment, ""))
                        + DataTypeFunctions.gsCStr(BasicFunctions.IIf(oAppointment.isPrivate, msPrivateAppointment, "")));
                    sbHtml.Append("</div>");
                }
            }

            //end of div scheduler
            sbHtml.Append("</div>");
            return sbHtml.ToString();
        }

        /// <summary>
        /// Collects the non-event appointments and widens an hour range around them. It starts from
        /// the configured start hour and 17, lowers the start to the earliest start hour and raises
        /// the end to the latest end hour. It then opens one hour earlier, never below 0. Start 8
        /// with appointments 7:30–18:15 gives 6 to 18.
        /// </summary>
        private List<Appointment> mGetAllAppointments(ClientInfo oClientInfo, ref int lStartHour, ref int lEndHour)
        {
            List<Appointment> oAppointments = new List<Appointment>();
            lStartHour = SchedulerTools.mlGetStartHour(oClientInfo);
            lEndHour = 17;

            foreach (Appointment oAppointment in Appointments)
            {
                if (!oAppointment.isEvent)
                {
                    oAppointments.Add(oAppointment);

                    if (oAppointment.allocFrom.Hour < lStartHour) lStartHour = oAppointment.allocFrom.Hour;
                    if (oAppointment.allocTo.Hour > lEndHour) lEndHour = oAppointment.allocTo.Hour;
                }
            }

            lStartHour = lStartHour - 1;

            if (lStartHour < 0) lStartHour = 0;
            return oAppointments;
        }

        /// <summary>
        /// Shared hour grid for the time views: one label cell and lColumns cells per hour row,
        /// then every non-event appointment absolutely positioned by start time and duration.
        /// </summary>
        private string msScheduler(ClientInfo oClientInfo, Dictionary<DateTime, string> oDays, int lSchedulerWidth, int lSchedulerHeight, int lCellWidth)
        {
            StringBuilder sbHtml = new StringBuilder();

            int lStartHour = 0;
            int lEndHours = 0;
            List<Appointment> oAppointments = mGetAllAppointments(oClientInfo, ref lStartHour, ref lEndHours);

            int lCellHeigh;

            //init cell height..
            lCellHeigh = lSchedulerHeight / (lEndHours - lStartHour + 1);

            if (lCellHeigh < 20) lCellHeigh = 20;

            int lPixelLeft;

            //Start Scheduler
            sbHtml.Append(string.Format("<div class='Scheduler' style='width:{0}px'>", lSchedulerWidth));

            //Cellscheduler
            for (int lRow = lStartHour; lRow <= lEndHours; lRow++)
            {
                // The row top is measured from the first shown hour, not from midnight.
                int lPixelTop = (lRow - lStartHour) * lCellHeigh;

                sbHtml.Append(string.Format("<div class='Cell1' style='top:{0}px;height:{1}px'>",
                    lPixelTop, lCellHeigh + 1));
                sbHtml.Append(lRow);
                sbHtml.Append("</div>");

                lPixelLeft = 20;

                // Cells begin after the 20 px label column and step by the cell width less 1 px,
                // so borders overlap.
                for (int lCell = 1; lCell <= lColumns; lCell++)
                {
                    sbHtml.Append(string.Format("<div class='Cell' style='top:{0}px;height:{1}px;width:{2}px;left:{3}px'>",
                        lPixelTop, lCellHeigh + 1, lCellWidth, lPixelLeft));
                    sbHtml.Append("</div>");

                    //Die Spaltenbreite ist um 1px breiter als die Tabelle
                    lPixelLeft += lCellWidth - 1;
                }
            }

            //Appointments
            if (oAppointments.Count > 0)
            {
                // Appointments start 3 px inside the 20 px cell origin, and each day moves them by
                // one cell step.
                lPixelLeft = 23;
                foreach (var sDate in oDays.Keys)
                {
                    List<Appointment> oAllocs = new List<Appointment>();

                    foreach (Appointment oAppointment in oAppointments)
                    {
                        if (oAppointment.allocFrom.Date == sDate.Date)
                        {
                            oAppointment.left = lPixelLeft;
                            oAllocs.Add(oAppointment);
                        }
                    }
                    lPixelLeft += lCellWidth - 1;

                    // Overlap counts and order indexes are set per day before positioning, because
                    // the loop below reads them.
                    SchedulerTools.gbSetOrderIndex(oAllocs);
                }

                foreach (var sAppointment in oAppointments)
                {
                    int lOverlaps = sAppointment.lOverlapped;
                    // Top and height come from fractional hours. With start 7 and 85 px rows,
                    // 9:30–11:00 gives a top of 2.5 × 85 = 212.5 → 212 and a height of 1.5 × 85 =
                    // 127.5 → 128, since Math.Round on decimal rounds halves to even.
                    int lTop = DataTypeFunctions.glCInt(System.Math.Round((sAppointment.allocFrom.Hour - lStartHour + (sAppointment.allocFrom.Minute / 60.0m)) * lCellHeigh, 0));
                    int lHeight = DataTypeFunctions.glCInt(System.Math.Round((sAppointment.allocTo.Hour + (sAppointment.allocTo.Minute / 60.0m) - sAppointment.allocFrom.Hour - (sAppointment.allocFrom.Minute / 60.0m)) * lCellHeigh, 0));
                    // Overlapping appointments share the cell. In a 750 px cell, two overlaps give
                    // 750 / 2 − 2 − 4 = 369 px each, offset by 375 px per order index.
                    int lWidth = (lCellWidth / lOverlaps) - lOverlaps - 4;
                    lPixelLeft = sAppointment.left + (sAppointment.lOrderIndex * (lCellWidth / lOverlaps));

                    sbHtml.Append(string.Format("<div class='AppointmentX' style='top:{0}px;height:{1}px;width:{2}px;left:{3}px;border-color:{4}'>", lTop, lHeight, lWidth, lPixelLeft, Sys.Xml.XmlFunctions.gsXMLEncode(sAppointment.appointmentCustomColor.bIsNotNullOrEmpty() ? sAppointment.appointmentCustomColor : "cornflowerblue")));
                    sbHtml.Append(Sys.Xml.XmlFunctions.gsXMLEncode(sAppointment.taskDescription)
                        + " " + sAppointment.allocFrom.ToString("t") + " - " + sAppointment.allocTo.ToString("t"));
                    sbHtml.Append("</div>");
                }
            }

            //end of div scheduler
            sbHtml.Append("</div>");

            return sbHtml.ToString();
        }

        /// <summary>
        /// Table week view: a day header row with holiday names, an event row when any day has
        /// events, and, when any appointment exists, an hour grid from the start hour to 23 with
        /// one cell per day.
        /// </summary>
        private string msWeekTable(ClientInfo oClientInfo)
        {
            // Ausgabe definieren
            StringBuilder sbHtml = new StringBuilder();

            // Tabelle anlegen
            sbHtml.Append("<table>");

            sbHtml.Append("<tr>");
            // The colspan covers all day columns plus the hour label column.
            sbHtml.Append("<th colspan='" + (lColumns + 1).ToString() + "' style='width:100%;'>");
            sbHtml.Append(sTitle);
            sbHtml.Append("</th>");
            sbHtml.Append("</tr>");

            // Wochentage
            sbHtml.Append("<tr>");
            sbHtml.Append("<td class='HourDisplay'>");
            sbHtml.Append("</td>");

            foreach (var oDay in mTimeSpan.Keys)
            {
                DateTime dtDay = mTimeSpan[oDay][4].gdtCDate();
                string sHighday = dorrador.FrontendSystem.Calendar.ToolFunctions.gsGetHighDay(oClientInfo, dtDay);

                sbHtml.Append(string.Format("<th style='width: {0}%;'>", lMainColumnWidth));
                sbHtml.Append(dtDay.ToString("ddd, d.MM", CultureInfo));

                if (!string.IsNullOrEmpty(sHighday))
                {
                    sbHtml.Append("<div>");
                    sbHtml.Append(sHighday);
                    sbHtml.Append("</div>");
                }

                sbHtml.Append("</th>");
            }

            sbHtml.Append("</tr>");

            // Ereignisse
            if (mbHasAnyEvent())
            {
                sbHtml.Append("<tr>");

                sbHtml.Append("<td class='HourDisplay'>");
                sbHtml.Append("</td>");

                foreach (var oDay in mTimeSpan.Keys)
                {
                    DateTime dtDay = mTimeSpan[oDay][4].gdtCDate();

                    sbHtml.Append(string.Format("<td style='width: {0}%;'>", lMainColumnWidth));
                    sbHtml.Append(msGetEventsHtml(oClientInfo, dtDay));
                    sbHtml.Append("</td>");
                }

                sbHtml.Append("</tr>");
            }

            // Termine
            if (mbHasAnyAppointment())
            {
                // Von globale Vorgaben
                int lHour = SchedulerTools.mlGetStartHour(oClientInfo);

                // Bedingete Anzeigen ermitteln
                if (lHour > 0)
                {
                    bool bIsAppointmentTime = false;
                    var sbCondensedAppointments = new StringBuilder();

                    foreach (var oDay in mTimeSpan.Keys)
                    {
                        var sbCondensedAppointment = new StringBuilder();
                        DateTime dtDay = mTimeSpan[oDay][4].gdtCDate();

                        foreach (Appointment oAppointment in Appointments)
                        {
                            if (!oAppointment.isEvent && oAppointment.allocFrom.Date == dtDay.Date)
                            {
                                //create cell with appointment
                                if (oAppointment.allocFrom.Hour < lHour)
                                {
                                    sbCondensedAppointment.Append(msBuildEventDiv(oClientInfo, oAppointment));
                                    bIsAppointmentTime = true;
                                }
                            }
                        }

                        if (sbCondensedAppointment.Length > 0)
                        {
                            sbCondensedAppointment.Insert(0, string.Format("<td style='width: {0}%;background-color:azure'>", lMainColumnWidth));
                            sbCondensedAppointment.Append("</td>");
                        }
                        else
                        {
                            sbCondensedAppointment.Append(string.Format("<td style='width: {0}%;'>", lMainColumnWidth));
                            sbCondensedAppointment.Append("</td>");
                        }

                        sbCondensedAppointments.Append(sbCondensedAppointment);
                    }

                    if (bIsAppointmentTime)
                    {
                        sbHtml.Append("<tr>");
                        sbHtml.Append("<td class='HourDisplay'>");
                        sbHtml.Append("</td>");
                        sbHtml.Append(sbCondensedAppointments);
                        sbHtml.Append("</tr>");
                    }
                }

                // Zeilen ab 0 Uhr anlegen
                for (int lRow = lHour; lRow <= 23; lRow++)
                {
                    sbHtml.Append("<tr>");
                    sbHtml.Append("<td class='HourDisplay'>");
                    sbHtml.Append(lRow);
                    sbHtml.Append("</td>");

                    foreach (var oDay in mTimeSpan.Keys)
                    {
                        StringBuilder sbCell = new StringBuilder();
                        bool bIsAppointmentTime = false;
                        DateTime dtDay = mTimeSpan[oDay][4].gdtCDate();

                        foreach (Appointment oAppointment in Appointments)
                        {
                            if (!oAppointment.isEvent && oAppointment.allocFrom.Date == dtDay.Date)
                            {
                                if (oAppointment.allocFrom.Hour == lRow)
                                {
                                    sbCell.Append(msBuildEventDiv(oClientInfo, oAppointment));
                                }

                                // Shading works in whole hours, as in the day table. An
                                // appointment from 9:30 to 11:15 shades rows 9 to 11 of its day
                                // only.
                                if (oAppointment.allocFrom.Hour <= lRow && oAppointment.allocTo.Hour >= lRow)
                                {
                                    bIsAppointmentTime = true;
                                }
                            }
                        }

                        if (bIsAppointmentTime) sbHtml.Append(string.Format("<td style='width: {0}%;background-color:azure'>", lMainColumnWidth));
                        else sbHtml.Append(string.Format("<td style='width: {0}%;'>", lMainColumnWidth));

                        sbHtml.Append(sbCell);
                        sbHtml.Append("</td>");
                    }

                    sbHtml.Append("</tr>");
                }

                //ab 24 uhr anzeigen nach der Hours schleife
                bool bCondensedAppointmentsPM = false;
                var sbCondensedAppointmentsPM = new StringBuilder();

                foreach (var oDay in mTimeSpan.Keys)
                {
                    var sbCondensedAppointmentPM = new StringBuilder();
                    DateTime dtDay = mTimeSpan[oDay][4].gdtCDate();

                    foreach (Appointment oAppointment in Appointments)
                    {
                        if (!oAppointment.isEvent && oAppointment.allocFrom.Date == dtDay.Date)
                        {
                            //create cell with appointment
                            if (oAppointment.allocFrom.Hour > 23)
                            {
                                sbCondensedAppointmentPM.Append(msBuildEventDiv(oClientInfo, oAppointment));
                                bCondensedAppointmentsPM = true;
                            }
                        }
                    }

                    if (sbCondensedAppointmentPM.Length > 0)
                    {
                        sbCondensedAppointmentPM.Insert(0, string.Format("<td style='width: {0}%;background-color:azure'>", lMainColumnWidth));
                        sbCondensedAppointmentPM.Append("</td>");
                    }
                    else
                    {
                        sbCondensedAppointmentPM.Append(string.Format("<td style='width: {0}%;'>", lMainColumnWidth));
                        sbCondensedAppointmentPM.Append("</td>");
                    }
                    sbCondensedAppointmentsPM.Append(sbCondensedAppointmentPM);
                }

                //if there are condensed appointments - create additional row
                if (bCondensedAppointmentsPM)
                {
                    sbHtml.Append("<tr>");
                    sbHtml.Append("<td class='HourDisplay'>");
                    sbHtml.Append("</td>");
                    sbHtml.Append(sbCondensedAppointmentsPM);
                    sbHtml.Append("</tr>");
                }

            }

            sbHtml.Append("</table>");

            return sbHtml.ToString();
        }

        /// <summary>
        /// Compact week view: the title, a header row of days with holiday names, then one row of
        /// events and one row of appointments, with a cell per day.
        /// </summary>
        private string msWeekTableCompact(ClientInfo oClientInfo)
        {
            StringBuilder sbHtml = new StringBuilder();

            sbHtml.Append("<table>");

            sbHtml.Append("<tr>");
            // There is no hour label column here, so the colspan is just the day count.
            sbHtml.Append("<th colspan='" + lColumns.ToString() + "' style='width:100%;'>");
            sbHtml.Append(sTitle);
            sbHtml.Append("</th>");
            sbHtml.Append("</tr>");

            sbHtml.Append("<tr>");
            foreach (var oDay in mTimeSpan.Keys)
            {
                DateTime dtDay = mTimeSpan[oDay][4].gdtCDate();
                string sHighday = dorrador.FrontendSystem.Calendar.ToolFunctions.gsGetHighDay(oClientInfo, dtDay);

                sbHtml.Append(string.Format("<th style='width: {0}%;'>", lMainColumnWidth));
                sbHtml.Append(dtDay.ToString("ddd, d.MM", CultureInfo));

                if (!string.IsNullOrEmpty(sHighday))
                {
                    sbHtml.Append("<div>");
                    sbHtml.Append(sHighday);
                    sbHtml.Append("</div>");
                }

                sbHtml.Append("</th>");
            }
            sbHtml.Append("</tr>");

            // Ereignisse
            sbHtml.Append("<tr>");
            foreach (var oDay in mTimeSpan.Keys)
            {
                DateTime dtDay = mTimeSpan[oDay][4].gdtCDate();

                sbHtml.Append(string.Format("<td style='width: {0}%;'>", lMainColumnWidth));
                sbHtml.Append(msGetEventsHtml(oClientInfo, dtDay));
                sbHtml.Append("</td>");
            }
            sbHtml.Append("</tr>");

            // Termine
            sbHtml.Append("<tr>");
            foreach (var oDay in mTimeSpan.Keys)
            {
                DateTime dtDay = mTimeSpan[oDay][4].gdtCDate();

                sbHtml.Append(string.Format("<td style='width: {0}%;'>", lMainColumnWidth));
                sbHtml.Append(msGetAppointmentsHtml(oClientInfo, dtDay));
                sbHtml.Append("</td>");
            }
            sbHtml.Append("</tr>");

            sbHtml.Append("</table>");

            return sbHtml.ToString();
        }

        /// <summary>
        /// Month view: the title, weekday names starting on Monday, then six rows of seven cells
        /// that walk the 42-day grid. Each cell shows the holiday name, the date, the events and
        /// the appointments, with the week number at the start of the row.
        /// </summary>
        private string msMonthTable(ClientInfo oClientInfo)
        {
            StringBuilder sbHtml = new StringBuilder();

            sbHtml.Append("<table>");

            sbHtml.Append("<tr>");
            // lColumns is 8 for the month, spanning the week number column and seven days.
            sbHtml.Append("<th colspan='" + lColumns.ToString() + "' style='width:100%;'>");
            sbHtml.Append(sTitle);
            sbHtml.Append("</th>");
            sbHtml.Append("</tr>");

            sbHtml.Append("<tr>");
            sbHtml.Append("<th style='width:auto;'>W</th>");
            foreach (DayOfWeek oDayOfWeek in new DayOfWeek[] { DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday, DayOfWeek.Saturday, DayOfWeek.Sunday })
            {
                sbHtml.Append(string.Format("<th style='width:{0}%;'>", lMainColumnWidth));
                sbHtml.Append(CultureInfo.DateTimeFormat.GetDayName(oDayOfWeek));
                sbHtml.Append("</th>");
            }
            sbHtml.Append("</tr>");

            int lDay = 0;

            for (int lRow = 1; lRow <= 6; lRow++)
            {
                sbHtml.Append("<tr>");

                DateTime dtDay = DaysInMonth[lDay][0];
                // The week number comes from the first cell of each row, using the culture's
                // calendar with the current thread's week rule and Monday as first day.
                int lWeek = CultureInfo.Calendar.GetWeekOfYear(dtDay, DateTimeFormatInfo.CurrentInfo.CalendarWeekRule, DayOfWeek.Monday);

                sbHtml.Append("<td class='WeekDisplay'>");
                sbHtml.Append(lWeek);
                sbHtml.Append("</td>");

                for (int i = 1; i <= 7; i++)
                {
                    sbHtml.Append(string.Format("<td style='width: {0}%;'>", lMainColumnWidth));

                    dtDay = DaysInMonth[lDay][0];
                    string sHighday = dorrador.FrontendSystem.Calendar.ToolFunctions.gsGetHighDay(oClientInfo, dtDay);

                    sbHtml.Append("<div class='MonthDate'>");

                    if (!string.IsNullOrEmpty(sHighday))
                    {
                        sbHtml.Append("<b>");
                        sbHtml.Append(sHighday);
                        sbHtml.Append("</b> ");
                    }

                    sbHtml.Append(dtDay.ToString("dd.MM", CultureInfo));
                    sbHtml.Append("</div>");
                    sbHtml.Append(msGetEventsHtml(oClientInfo, dtDay));
                    sbHtml.Append(msGetAppointmentsHtml(oClientInfo, dtDay));

                    sbHtml.Append("</td>");

                    // lDay runs from 0 to 41 across all six rows, matching the keys of
                    // DaysInMonth.
                    lDay = lDay + 1;
                }

                sbHtml.Append("</tr>");
            }

            sbHtml.Append("</table>");

            return sbHtml.ToString();
        }


        /// <summary>
        /// User setting for the print layout, defaulting to the normal variant when it is not set.
        /// </summary>
        private int mlGetPrintVariant(ClientInfo oClientInfo)
        {
            // Benutzereinstellung ermitteln
            return dorrador.Sys.Main.User.glGetUserPreference(oClientInfo, "WorkplaceCalendarPrintVariant", false, false, (int)Workplace.wfEnumWorkplaceCalendarPrintVariant.wfWPC_PRINT_NORMAL);
        }


        /// <summary>
        /// Wraps the chosen renderer in an HTML page with the print stylesheet inlined. Month and
        /// the two planning scales have one layout each; the week-like scales and all remaining
        /// scales follow the print variant.
        /// </summary>
        public string SchedulerTable(ClientInfo oClientInfo)
        {
            StringBuilder sbHtml = new StringBuilder();

            sbHtml.Append("<html>");
            sbHtml.Append("<head>");
            sbHtml.AppendLine("<style>");
            sbHtml.Append(msGetStyle(oClientInfo, "SchedulerPdf.css"));
            sbHtml.Append("</style>");
            sbHtml.Append("</head>");
            sbHtml.Append("<body>");

            // Anzeigeart abfragen
            if (msScale == "month") sbHtml.Append(msMonthTable(oClientInfo));
            else if (msScale.EndsWith("week", StringComparison.InvariantCultureIgnoreCase))
            {
                switch (this.mlGetPrintVariant(oClientInfo))
                {
                    case (int)Workplace.wfEnumWorkplaceCalendarPrintVariant.wfWPC_PRINT_COMPACT_VIEW:
                        sbHtml.Append(msWeekTableCompact(oClientInfo));
                        break;
                    case (int)Workplace.wfEnumWorkplaceCalendarPrintVariant.wfWPC_PRINT_TIME_VIEW:
                        sbHtml.Append(msWeekTableTime(oClientInfo));
                        break;
                    default:
                        sbHtml.Append(msWeekTable(oClientInfo));
                        break;
                }
            }
            else if (msScale == "planning") sbHtml.Append(msPlanningTable(oClientInfo));
            else if (msScale == "planningDay") sbHtml.Append(msPlanningTableDay(oClientInfo));
            else
            {
                // "day" and any unrecognised scale use the day renderers.
                switch (this.mlGetPrintVariant(oClientInfo))
                {
                    case (int)Workplace.wfEnumWorkplaceCalendarPrintVariant.wfWPC_PRINT_COMPACT_VIEW:
                        sbHtml.Append(msDayTableCompact(oClientInfo));
                        break;
                    case (int)Workplace.wfEnumWorkplaceCalendarPrintVariant.wfWPC_PRINT_TIME_VIEW:
                        sbHtml.Append(msDayTableTime(oClientInfo));
                        break;
                    default:
                        sbHtml.Append(msDayTable(oClientInfo));
                        break;
                }
            }

            sbHtml.Append("</body>");
            sbHtml.Append("</html>");

            return sbHtml.ToString();
        }

        /// <summary>
        /// Entry point: the constructor loads all data, and one call then renders the page.
        /// </summary>
        public static string BuildSchedulerTable(ClientInfo oClientInfo, DateTime oDate, string sScale, int lResourceID)
        {
            SchedulerEvents oView = new SchedulerEvents(oClientInfo, oDate, sScale, lResourceID);

            return oView.SchedulerTable(oClientInfo);
        }

        /// <summary>
        /// Reads the stylesheet from the application folder. Any failure is logged, and an empty
        /// string is returned so the page still renders without styles.
        /// </summary>
        private string msGetStyle(ClientInfo oClientInfo, string sFileName)
        {
            try
            {
                return File.ReadAllText(Path.Combine(oClientInfo.sAppPath, @"ie50\system\Scheduler", sFileName));
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent(e.ToString());
                return string.Empty;
            }
        }
    }
}
