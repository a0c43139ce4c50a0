using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.FrontendApp.AspScheduler
{
    /// <summary>
    /// Month view helpers called by SchedulerEvents and SchedulerTools.
    /// </summary>
    public class SchedulerMonth
    {
        /// <summary>
        /// The 42 cells (six weeks) of the month view, from the Monday on or before the 1st; each
        /// entry's Value[0] is the cell's date.
        /// </summary>
        public static Dictionary<int, List<DateTime>> gGetDaysInMonthView(DateTime dtDate)
        {
            DateTime dtFirst = new DateTime(dtDate.Year, dtDate.Month, 1);
            dtFirst = dtFirst.AddDays(-(((int)dtFirst.DayOfWeek + 6) % 7));
            Dictionary<int, List<DateTime>> dicDays = new Dictionary<int, List<DateTime>>();
            for (int lDay = 0; lDay < 42; lDay++)
                dicDays.Add(lDay, new List<DateTime> { dtFirst.AddDays(lDay) });
            return dicDays;
        }

        /// <summary>
        /// One appointment as a line of a day cell or the info bar: icon, optional time and the
        /// description; a double click opens the appointment.
        /// </summary>
        public static string gBuildAppointmentDiv(ClientInfo oClientInfo, Appointment aAppointment, string sImgSrc, bool bShowTime, bool bDraggable)
        {
            FastString fsDiv = new FastString();
            fsDiv.bAppend(string.Format("<div id='infoBarEvent_{0}' taskID='{1}' class='InfoBarTasks' onclick='mOnApptSingleClick(event,{0})'", aAppointment.allocationID, aAppointment.taskID));
            if (!aAppointment.disablePopup)
                fsDiv.bAppend(string.Format(" onDblclick='onAppointmentClick({0}, event)'", aAppointment.allocationID));
            if (bDraggable)
                fsDiv.bAppend(" draggable='true' ondragstart='drag(event)'");
            fsDiv.bAppend(string.Format("><div id='taskIco_{0}' style=\"display:inline; margin-right:3px;\">", aAppointment.taskID));
            fsDiv.bAppend(sImgSrc);
            fsDiv.bAppend("</div>");
            if (bShowTime)
                fsDiv.bAppend(aAppointment.taskTimeFrom + " - ");
            fsDiv.bAppend(System.Web.HttpUtility.HtmlEncode(aAppointment.taskDescription));
            fsDiv.bAppend("</div>");
            return fsDiv.sString;
        }
    }
}
