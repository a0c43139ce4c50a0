/*
 * Builds the HTML for a week-view scheduler grid as one string. Existing appointment markup comes
 * first, then a current-time line if today is in the shown range, then 24 hour rows. Each row
 * holds one slot per day, split into two half-hour cells. Double-clicking a cell calls
 * onTimeSlotClick with its start time and the resource ID. The shorter overloads fill in the
 * remaining defaults and forward to the full one.
 */
using System;
using System.Collections.Generic;

using static dorrador.Sys.Tools.BasicFunctions;
using static dorrador.Sys.Tools.DataTypeFunctions;

namespace dorrador.FrontendApp.AspScheduler
{
    public class SchedulerWeek
    {
        public static string BuildSchedulerWeek(int lDivHeight, int lDayCount, DateTime oDate, int lResourceID, Dictionary<int, string> dicAppointmentsDiv = null, int lDivWidth = 0, int lTimeDisplay_Width = 60)
        {
            return BuildSchedulerWeek(lDivHeight, lDayCount, oDate, lResourceID, dicAppointmentsDiv, lDivWidth, lTimeDisplay_Width, "");
        }
        public static string BuildSchedulerWeek(int lDivHeight, int lDayCount, DateTime oDate, int lResourceID, Dictionary<int, string> dicAppointmentsDiv = null, int lDivWidth = 0, int lTimeDisplay_Width = 60, string sBrowserName = "")
        {
            return BuildSchedulerWeek(lDivHeight, lDayCount, oDate, lResourceID, dicAppointmentsDiv, lDivWidth, lTimeDisplay_Width, sBrowserName, false);
        }
        public static string BuildSchedulerWeek(int lDivHeight, int lDayCount, DateTime oDate, int lResourceID, Dictionary<int, string> dicAppointmentsDiv = null, int lDivWidth = 0, int lTimeDisplay_Width = 60, string sBrowserName = "", bool bAllowDrop = false)
        {
            var fsResult = new dorrador.Sys.Tools.FastString();

            // Moves oDate back to the Monday of its week: Sunday (0) goes back 6 days, and
            // Wednesday (3) goes back 1 - 3 = -2 days.
            if (oDate.DayOfWeek == DayOfWeek.Sunday)
            {
                oDate = oDate.AddDays(-6);
            }
            else
            {
                oDate = oDate.AddDays(1 - (int)oDate.DayOfWeek);
            }

            if (dicAppointmentsDiv != null)
            {
                // Appointment markup is emitted in the dictionary's key enumeration order, ahead
                // of the grid.
                foreach (int lAppointment in dicAppointmentsDiv.Keys)
                {
                    fsResult.bAppend(dicAppointmentsDiv[lAppointment]);
                }
            }

            TimeSpan tsCurrentTime = DateTime.Now.TimeOfDay;
            int lCurrentTimeInMinutes = 60 * tsCurrentTime.Hours + tsCurrentTime.Minutes;
            // Pixels per minute of the grid: with lDivHeight 1440 each minute is 1 px, so 9:30
            // (570 minutes) gives a top of 570.
            double dblCurrentTimeScalingFactor = (double)lDivHeight / 24 / 60;
            //Draw time line
            if (DateTime.Today >= oDate && DateTime.Today < oDate.AddDays(lDayCount))
            {
                fsResult.bAppend(string.Format("<div id='horzTimeline' class='HorzTimeline' style='Top: {0}px; z-index: 2; position: absolute;'>&nbsp;</div>", glCInt(dblCurrentTimeScalingFactor * lCurrentTimeInMinutes) + glCInt(IIf(sBrowserName == "msie", DateTime.Now.Hour, 0))));
            }

            string sAllowDrop;
            // Drop handlers go on the hour slots only when bAllowDrop is set.
            if (bAllowDrop)
            {
                sAllowDrop = "ondrop='drop(event)' ondragover='allowDrop(event)'";
            }
            else
            {
                sAllowDrop = string.Empty;
            }
            
            for (int iHour = 0; iHour <= 23; iHour++)
            {
                fsResult.bAppend(string.Format("<div id='{0}' class='Hour'>", ("hour_" + iHour.ToString())));
                // The hour number serves as both the label's id and its text.
                fsResult.bAppend(string.Format("<div id='{0}' class='TimeDisplay'>{0}</div>", iHour));

                for (int lWeekDay = 1, loopTo1 = lDayCount; lWeekDay <= loopTo1; lWeekDay++)
                {
                    // The start times of the two half hours: 30 * (iHour * 2) is iHour * 60
                    // minutes, so iHour 9 on lWeekDay 3 gives Wednesday 09:00 and 09:30.
                    string strFirstDateTime = oDate.AddDays(lWeekDay - 1).AddMinutes(30 * (iHour * 2)).ToString();
                    string strSecondDateTime = oDate.AddDays(lWeekDay - 1).AddMinutes(30 * (iHour * 2 + 1)).ToString();

                    fsResult.bAppend(string.Format("<div id='{0}' style='width: {1}px; position: relative;' {3} class='OneHourSlot' WeekDay={2}>", ("oneHourSlot_" + iHour.ToString()  + "_WeekDay" + lWeekDay.ToString()), lDivWidth, lWeekDay, sAllowDrop));
                    // The date string is wrapped in double quotes so it reaches the script as a
                    // string literal; half-hour ids carry only the hour, so the WeekDay attribute
                    // tells the days apart.
                    fsResult.bAppend(string.Format("<div id='firstHalfHourSlot_{2}' style='border-bottom-style: dashed; border-width: 1px;' class='HalfHourSlot' onDblclick='onTimeSlotClick({0}, {1})' WeekDay={3}></div>", string.Format("\"{0}\"", strFirstDateTime), lResourceID, iHour, lWeekDay));
                    fsResult.bAppend(string.Format("<div id='secondHalfHourSlot_{2}' class='HalfHourSlot' onDblclick='onTimeSlotClick({0}, {1})' WeekDay={3}></div>", string.Format("\"{0}\"", strSecondDateTime), lResourceID, iHour, lWeekDay));
                    fsResult.bAppend("</div>");
                }
                fsResult.bAppend("</div>");
            }

            return fsResult.sString;
        }
    }
}
