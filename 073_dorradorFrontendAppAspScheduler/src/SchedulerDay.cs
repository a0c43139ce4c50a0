/*
 * Builds the HTML markup for one scheduler day: the pre-rendered appointment divs, a current-time
 * line when the day is today, then 24 hour rows of two half-hour slots each. Hour slots get
 * drag-and-drop handlers only when a user preference enables it, and double-clicking a half-hour
 * slot passes its start time and the resource id to onTimeSlotClick.
 */
using System;
using System.Collections.Generic;

using dorrador.Sys.Data;
using dorrador.Sys.Permissions;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace dorrador.FrontendApp.AspScheduler
{
	public class SchedulerDay
	{
		public static String BuildSchedulerDay(ClientInfo oClientInfo, Dictionary<Int32, String> dicAppointmentsDiv, Int32 lDivHeight, DateTime oDate, Int32 lResourceID)
		{
			String sNoDrop;
			// Any non-zero preference value adds the drop handlers to every hour slot; zero leaves
			// the slots with none.
			if (User.glGetUserPreference(oClientInfo, "CalendarAppointmentsAllowMoveStep", false, false, 30) != 0)
				sNoDrop = "ondrop='drop(event)' ondragover='allowDrop(event)'";
			else
				sNoDrop = string.Empty;

			FastString sAppointmentsDiv = new FastString();
			
			foreach (Int32 lRepeatingAppId in dicAppointmentsDiv.Keys)
				sAppointmentsDiv.bAppend(dicAppointmentsDiv[lRepeatingAppId]);

			Int32 lIndex;
			Int32 lNowInMinutes = DateTime.Now.Hour * 60 + DateTime.Now.Minute;
			// With a 1440px div this is 1 pixel per minute, so at 14:30 (870 minutes) the timeline
			// sits at Top 870px.
			double pixelPerMinute = lDivHeight / 1440d; //24h * 60min
			
			if(oDate.Date == DateTime.Today)
				sAppointmentsDiv.bAppend(
					String.Format(
					"<div id='horzTimeline' class='HorzTimeline' style='Top: {0}px; z-index: 2; position: absolute;'>&nbsp;</div>",
					DataTypeFunctions.glCInt(pixelPerMinute * lNowInMinutes)));
			
			for (lIndex = 0; lIndex <= 23; lIndex ++)
			{
				String sFirstHalf, sSecondHalf;
				// Slot starts are minute offsets from oDate: for hour 9, the first half is oDate
				// plus 540 and the second is oDate plus 570.
				sFirstHalf = (oDate.AddMinutes(30 * (lIndex * 2))).ToString();
				sSecondHalf = (oDate.AddMinutes(30 * ((lIndex * 2) + 1))).ToString();

				sAppointmentsDiv.bAppend(String.Format("<div id='{0}' class='Hour'>", "hour_" + lIndex.ToString()));
				
				//TimeDisplay
				sAppointmentsDiv.bAppend(String.Format("<div id='{0}' class='TimeDisplay'>{0}</div>", lIndex));
				
				//TimeSlot
				sAppointmentsDiv.bAppend(String.Format("<div id='{0}' class='OneHourSlot' {1}>", "oneHourSlot_" + lIndex.ToString(), sNoDrop));
				sAppointmentsDiv.bAppend(String.Format("<div id='firstHalfHourSlot_{2}' style='border-bottom-style: dashed; border-width: 1px;' class='HalfHourSlot' onDblclick='onTimeSlotClick({0}, {1})'></div>", String.Format("\"{0}\"", sFirstHalf), lResourceID, lIndex));
				sAppointmentsDiv.bAppend(String.Format("<div id='secondHalfHourSlot_{2}' style='border-width: 1px;' class='HalfHourSlot' onDblclick='onTimeSlotClick({0}, {1})'></div>", String.Format("\"{0}\"", sSecondHalf), lResourceID, lIndex));
				sAppointmentsDiv.bAppend("</div>");

				// Closes the Hour div; the line before closes OneHourSlot.
				sAppointmentsDiv.bAppend("</div>");
			}

			return sAppointmentsDiv.sString;
		}
	}
}
