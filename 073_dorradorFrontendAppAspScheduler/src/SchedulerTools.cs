/*
 * Static helpers for the calendar pages: SQL queries that load resource allocations, tasks, CRM
 * events and birthdays for a date range, and code that turns those rows into Appointment objects,
 * pixel positions and HTML fragments. The pieces chain together: rows from a
 * gGetResourceAllocations variant can be split by gGetApptsByResourceAllocs and
 * gGetEventsByResourceAllocs, turned into positioned Appointment objects by
 * gBuildAppointmentObjects, given overlap columns by gbSetOrderIndex and rendered by
 * gBuildAppointmentDivs. The query methods insert their range bounds into SQL unchanged, so
 * callers pass literals such as the ones gGetTimeSpan builds with gsDateTime2Sql. Several HTML
 * builders raise before-events whose handlers may replace the markup, and many methods walk a
 * Recordset to EOF or delete rows from it in place.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Linq;
using System.Text;
using System.Linq.Expressions;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.FrontendSystem.Calendar;
using dorrador.Sys.Document;
using System.Web.UI;
using System.Globalization;
using System.Collections.Concurrent;
using System.Drawing;

namespace dorrador.FrontendApp.AspScheduler
{
  /// <summary>
  /// Every member is static and the class has no fields, so results depend only on the arguments,
  /// the database and the user preferences read through oClientInfo.
  /// </summary>
  public class SchedulerTools
  {
    /// <summary>
    /// Joins the items with sDelimiter after replacing any sDelimiter inside an item with
    /// sDelimiterReplaceString, so the result splits back into the same number of parts. Example:
    /// items "a,b" and "c" with "," and ";" give "a;b,c". An empty list gives an empty string. The
    /// first item is handled before the loop so the result never starts with a delimiter.
    /// </summary>
    public static string gsBuildDelimiterSperatedString(
      List<string> lstResultStrings,
      string sDelimiter,
      string sDelimiterReplaceString)
    {
      string sResult = "";
      if (lstResultStrings.Count > 0)
      {
        sResult = lstResultStrings[0].Replace(sDelimiter, sDelimiterReplaceString);
        for (int index = 1; index <= lstResultStrings.Count - 1; ++index)
          sResult = sResult + sDelimiter + lstResultStrings[index].Replace(sDelimiter, sDelimiterReplaceString);
      }
      return sResult;
    }

    /// <summary>
    /// Flags every appointment whose start lies on an earlier calendar day than its due date as
    /// multi-day, and copies the due date into multiDayapptEndDate, which gBuildAppointmentDivs
    /// prints as the end of the range. Single-day appointments are left unchanged; the flag is
    /// never cleared here.
    /// </summary>
    public static void mMarkMultiDayAppoinments(List<Appointment> lstAppts)
    {
      foreach (Appointment appointment in lstAppts)
      {
        if (appointment.taskDate.Date < appointment.taskDueDate.Date)
        {
          appointment.isMultiDay = true;
          appointment.multiDayapptEndDate = appointment.taskDueDate;
        }
      }
    }

    /// <summary>
    /// Replaces each qualifying appointment in lstAppointments with clones that each cover one day:
    /// a start piece ending at 23:59:59, an end piece starting at 00:00:01 and full-day pieces in
    /// between. Only appointments created by another user, whose due day and allocation days
    /// differ, are split. Outside the scales matched in "month planning", the pieces get pixel
    /// positions from gAdjustAppointmentProps and are limited to oMinDay..oMaxDay; the day scale
    /// keeps only the piece on oMaxDay's day. The list is changed in place.
    /// </summary>
    public static void mConvertSingleToMultiDayAppt(
      ClientInfo oClientInfo,
      List<Appointment> lstAppointments,
      string sScale,
      int lDivWidth,
      int lDivHeight,
      string sBrowserName,
      DateTime oMinDay,
      DateTime oMaxDay)
    {
      List<Appointment> lstSplitAppointments = new List<Appointment>();
      // lLastIndex marks the last original entry. Pieces appended later lie beyond it and are
      // never revisited by this loop.
      int lLastIndex = lstAppointments.Count - 1;
      for (int index = 0; index <= lLastIndex; ++index)
      {
        Appointment appointment = lstAppointments[index];
        // All three tests compare the Day property, the day-of-month number, not whole dates.
        // Example: a start on the 3rd at 14:00 and a due date on the 5th at 10:00 give 5 > 3.
        bool bSplit = appointment.creatorName != oClientInfo.oClientProperties.sCurrentUser
          && appointment.taskDueDate.Day > appointment.taskDate.Day
          && appointment.allocTo.Day != appointment.allocFrom.Day;
        if (!bSplit)
          continue;
        lstSplitAppointments.Clear();
        Appointment appointmentStart = (Appointment) appointment.Clone();
        // The start piece keeps the original start time and ends at 23:59:59 on the start day.
        appointmentStart.taskDueDate = new DateTime(appointment.taskDate.Year, appointment.taskDate.Month, appointment.taskDate.Day, 23, 59, 59);
        lstSplitAppointments.Add(appointmentStart);
        Appointment appointmentEnd = (Appointment) appointment.Clone();
        // The end piece begins one second after midnight on the due day and keeps the original due
        // time.
        appointmentEnd.taskDate = new DateTime(appointment.taskDueDate.Year, appointment.taskDueDate.Month, appointment.taskDueDate.Day, 0, 0, 1);
        lstSplitAppointments.Add(appointmentEnd);
        // Middle pieces are added only when the span reaches a full day. Example: the 3rd at 14:00
        // to the 5th at 10:00 is 1.83 days, so dtDay starts at the 4th 00:00:01 and one middle
        // piece covers the 4th until 23:59:59; the loop stops when it reaches the 5th.
        if ((appointment.taskDueDate - appointment.taskDate).TotalDays >= 1.0)
        {
          DateTime dtDay = new DateTime(appointment.taskDate.Year, appointment.taskDate.Month, appointment.taskDate.Day, 0, 0, 1).AddDays(1.0);
          while (dtDay.Day < appointment.taskDueDate.Day)
          {
            Appointment appointmentDay = (Appointment) appointment.Clone();
            appointmentDay.taskDate = dtDay;
            appointmentDay.taskDueDate = new DateTime(dtDay.Year, dtDay.Month, dtDay.Day, 23, 59, 59);
            lstSplitAppointments.Add(appointmentDay);
            dtDay = dtDay.AddDays(1.0);
          }
        }
        // IndexOf tests sScale as a substring of "month planning". So "month" and "planning" skip
        // positioning and filtering, while "day", "week", "workWeek" and "planningDay" go through
        // both.
        if ("month planning".IndexOf(sScale) == -1)
        {
          SchedulerTools.gAdjustAppointmentProps(lstSplitAppointments, sScale, lDivWidth, lDivHeight, sBrowserName);
          // The loop runs backwards so RemoveAt does not shift entries still to be checked. Pieces
          // starting on a date outside oMinDay..oMaxDay are dropped.
          for (int lSplitIndex = lstSplitAppointments.Count - 1; lSplitIndex >= 0; --lSplitIndex)
          {
            if (lstSplitAppointments[lSplitIndex].taskDate.Date < oMinDay.Date || lstSplitAppointments[lSplitIndex].taskDate.Date > oMaxDay.Date)
              lstSplitAppointments.RemoveAt(lSplitIndex);
          }
        }
        if (sScale == "day")
        {
          // For the day scale, only the piece whose day-of-month equals oMaxDay's is kept, so a
          // single-day view shows just that day's slice.
          for (int lSplitIndex = lstSplitAppointments.Count - 1; lSplitIndex >= 0; --lSplitIndex)
          {
            if (lstSplitAppointments[lSplitIndex].taskDate.Day != oMaxDay.Day)
              lstSplitAppointments.RemoveAt(lSplitIndex);
          }
        }
        // The pieces are appended at the end, then the original at index is removed, even when
        // filtering left no pieces. Decrementing index makes the next step read the entry that
        // moved into this position. Decrementing lLastIndex keeps the bound on the originals only.
        lstAppointments.AddRange(lstSplitAppointments);
        lstAppointments.Remove(lstAppointments[index]);
        --index;
        --lLastIndex;
      }
    }

    /// <summary>
    /// Returns the last Monday of the given month. It starts on the first day of the next month
    /// (January of the next year when lMonth is 12 or more), steps back one day to the month's last
    /// day, then walks back until it reaches a Monday, which takes at most six more steps.
    /// </summary>
    public static DateTime gGetLastMonday(int lYear, int lMonth)
    {
      DateTime dtDay = lMonth >= 12 ? new DateTime(lYear + 1, 1, 1) : new DateTime(lYear, lMonth + 1, 1);
      dtDay = dtDay.AddDays(-1.0);
      while (dtDay.DayOfWeek != DayOfWeek.Monday)
        dtDay = dtDay.AddDays(-1.0);
      return dtDay;
    }

    /// <summary>
    /// Loads allocations of one or more resources that overlap sDayStart..sDayEnd, joined to their
    /// tasks; both bounds must already be SQL date literals. An empty sResourceID means the current
    /// user's resource. The SQL shape depends on the ids. One id gives a plain select. Several ids
    /// without the current user give one grouped row per task and field set. Several ids that
    /// include the current user list that user's rows first, and add grouped rows only for plans
    /// the user has no allocation for in the range.
    /// </summary>
    public static Recordset gGetResourceAllocations(
      ClientInfo oClientInfo,
      string sDayStart,
      string sDayEnd,
      string sResourceID)
    {
            int lCurrentUserResourceID = mlGetResourceIDOfCurrentUser(oClientInfo);
            if (string.IsNullOrEmpty(sResourceID))
                sResourceID = lCurrentUserResourceID.ToString();
            // The text between commas is replaced by its glCInt result and rejoined, so only those
            // integer values reach the IN lists below. lstResourceIDs is split from this
            // normalised string.
            sResourceID = string.Join(",", sResourceID.Split(',').Select(id => DataTypeFunctions.glCInt(id)));
            List<string> lstResourceIDs = sResourceID.Split(',').ToList<string>();
      // Reads the user's ShowInCalendar flag for the 'Plannings' event in
      // tsUserResourceAllocationEvents. It decides whether allocations without a task are shown.
      bool bShowPlannings = DataMethods.gbGetDBValue(oClientInfo, "ShowInCalendar", "tsUserResourceAllocationEvents", "EventName='Plannings' AND UserType=0 AND UserName=" + dorrador.Sys.Data.Extensions.gs2Sql(oClientInfo.oClientProperties.sCurrentUser), false, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
      StringBuilder sbSQL = new StringBuilder();
      // An allocation overlaps the range if it starts inside it, ends inside it, or starts before
      // and ends after it. Example: for a Monday-to-Sunday range, an allocation from Sunday
      // evening to Tuesday matches through AllocFrom.
      string sRangeClause = string.Format("((AllocFrom BETWEEN {0} AND {1}) OR (AllocTo BETWEEN {0} AND {1}) OR (AllocFrom < {0} AND AllocTo > {1}))", sDayStart, sDayEnd);
      // With plannings hidden, only rows whose LEFT JOIN found a task (TaskID not null) are kept.
      if (!bShowPlannings)
        sRangeClause = sRangeClause + " AND TaskID IS NOT NULL";
      // Without task read permission, the condition 1 = 2 makes the query return no rows while
      // keeping its shape and columns.
      if (!SchedulerPermissions.gbTaskPermissionRead(oClientInfo))
        sRangeClause += " AND 1 = 2";
      // sFields is used in both the select and the GROUP BY lists, so a column added here is also
      // grouped in the multi-resource branches.
      string sFields = "TaskID,TaskType,TaskDesc,AllocDesc,TaskDueDate,TaskDate,TaskTimeFrom,TaskTimeTo,AllocFrom,AllocTo,IsPrivate,Remind,AppointmentTypeID,CreatorName";
      // Single resource: one row per allocation, ordered by start and task id.
      if (lstResourceIDs.Count == 1)
      {
        sbSQL.Append("SELECT ");
        sbSQL.Append(sFields);
        sbSQL.Append(",AllocationID,ResourceID,TaskText");
        sbSQL.Append(" FROM tdResourceAllocation a LEFT JOIN tsTasks t ON a.AllocationPlanID=t.ResourcePlanningID WHERE ResourceID=");
        sbSQL.Append(DataTypeFunctions.glCInt(lstResourceIDs[0]));
        sbSQL.Append(" AND ");
        sbSQL.Append(sRangeClause);
        sbSQL.Append(" ORDER BY AllocFrom,TaskID");
      }
      else if (!lstResourceIDs.Contains(lCurrentUserResourceID.ToString()))
      {
        // Several resources, current user not among them: rows that agree in every sFields column
        // and in TaskText collapse into one through GROUP BY, taking AllocationID and ResourceID
        // from MAX. TaskText is cast to nvarchar(MAX) in both the select and the GROUP BY so the
        // grouped expressions match.
        sbSQL.Append("SELECT ");
        sbSQL.Append(sFields);
        sbSQL.Append(",MAX(AllocationID) AS AllocationID,MAX(ResourceID) AS ResourceID,CAST(TaskText AS nvarchar(MAX)) AS TaskText");
                sbSQL.Append(" FROM tdResourceAllocation a LEFT JOIN tsTasks t ON a.AllocationPlanID=t.ResourcePlanningID WHERE ResourceID IN (");
                sbSQL.Append(sResourceID);
                sbSQL.Append(") AND ");
        sbSQL.Append(sRangeClause);
        sbSQL.Append(" GROUP BY ");
        sbSQL.Append(sFields);
        sbSQL.Append(",CAST(TaskText AS nvarchar(MAX))");
        sbSQL.Append(" ORDER BY AllocFrom, MAX(ResourceID),TaskID");
      }
      else
      {
        // Current user among several resources. The first part takes the user's own allocations
        // ungrouped. The UNION ALL part takes grouped rows of all listed resources, but NOT EXISTS
        // drops any allocation plan that also has a row for the user in the range, so a shared
        // appointment appears once, as the user's own.
        sbSQL.Append("SELECT * FROM (");
        sbSQL.Append("SELECT ");
        sbSQL.Append(sFields);
        sbSQL.Append(",AllocationID,ResourceID,TaskText");
        sbSQL.Append(" FROM tdResourceAllocation a LEFT JOIN tsTasks t ON a.AllocationPlanID=t.ResourcePlanningID WHERE ResourceID=");
        sbSQL.Append(lCurrentUserResourceID);
        sbSQL.Append(" AND ");
        sbSQL.Append(sRangeClause);
        sbSQL.Append(" UNION ALL ");
        sbSQL.Append("SELECT ");
        sbSQL.Append(sFields);
        sbSQL.Append(",MAX(AllocationID) AS AllocationID,MAX(ResourceID) AS ResourceID,CAST(TaskText AS nvarchar(MAX)) AS TaskText");
                sbSQL.Append(" FROM tdResourceAllocation a LEFT JOIN tsTasks t ON a.AllocationPlanID=t.ResourcePlanningID WHERE ");
                sbSQL.Append("ResourceID IN (" + sResourceID + ")");
        sbSQL.Append(" AND ");
        sbSQL.Append(sRangeClause);
        sbSQL.Append(" AND NOT EXISTS (SELECT 1 FROM tdResourceAllocation a2 WHERE ResourceID=" + lCurrentUserResourceID.ToString());
        sbSQL.Append(" AND a.AllocationPlanID=a2.AllocationPlanID AND " + sRangeClause + ")");
        sbSQL.Append(" GROUP BY ");
        sbSQL.Append(sFields);
        sbSQL.Append(",CAST(TaskText AS nvarchar(MAX))");
        sbSQL.Append(") t ");
                // The CASE maps the user's resource id to 0, so at equal start times the user's
                // own rows come first, followed by other resources in id order.
                sbSQL.Append(" ORDER BY AllocFrom,(case when ResourceID=" + lCurrentUserResourceID.ToString() + " then 0 else ResourceID end),TaskID");
      }
      return DataMethods.grsGetDBRecordsetDirect(oClientInfo, sbSQL.ToString());
    }

    /// <summary>
    /// Planning-view variant: returns one ungrouped row per allocation of every listed resource,
    /// ordered by AllocationID, so a task shared by several resources yields one row per resource.
    /// The id normalisation, plannings flag and read-permission rules are the same as in
    /// gGetResourceAllocations.
    /// </summary>
    public static Recordset gGetResourceAllocationsPlanning(
      ClientInfo oClientInfo,
      string sDayStart,
      string sDayEnd,
      string sResourceID)
    {
      // An empty or whitespace-only sResourceID falls back to the current user's resource id.
      int lCurrentUserResourceID = mlGetResourceIDOfCurrentUser(oClientInfo);
      if (string.IsNullOrWhiteSpace(sResourceID))
        sResourceID = lCurrentUserResourceID.ToString();
      sResourceID = string.Join(",", sResourceID.Split(',').Select(id => DataTypeFunctions.glCInt(id)));
      bool bShowPlannings = DataMethods.gbGetDBValue(oClientInfo, "ShowInCalendar", "tsUserResourceAllocationEvents", "EventName='Plannings' AND UserType=0 AND UserName=" + dorrador.Sys.Data.Extensions.gs2Sql(oClientInfo.oClientProperties.sCurrentUser), false, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
      StringBuilder sbSQL = new StringBuilder();
      // Interval overlap with inclusive bounds: an allocation ending exactly at sDayStart or
      // starting exactly at sDayEnd still matches.
      string sRangeClause = string.Format("AllocTo >= {0} AND AllocFrom <= {1}", sDayStart, sDayEnd);
      if (!bShowPlannings)
        sRangeClause = sRangeClause + " AND TaskID IS NOT NULL";
      if (!SchedulerPermissions.gbTaskPermissionRead(oClientInfo))
        sRangeClause += " AND 1 = 2";
      string sFields = "TaskID,TaskType,TaskDesc,AllocDesc,TaskDueDate,TaskDate,TaskTimeFrom,TaskTimeTo,AllocFrom,AllocTo,IsPrivate,Remind,AppointmentTypeID,CreatorName,AllocationID,ResourceID,TaskText";
      sbSQL.Append("SELECT ");
      sbSQL.Append(sFields);
      sbSQL.Append(" FROM tdResourceAllocation a LEFT JOIN tsTasks t ON a.AllocationPlanID=t.ResourcePlanningID WHERE ResourceID IN (");
      sbSQL.Append(sResourceID);
      sbSQL.Append(") AND ");
      sbSQL.Append(sRangeClause);
      sbSQL.Append(" ORDER BY AllocationID");
      return DataMethods.grsGetDBRecordsetDirect(oClientInfo, sbSQL.ToString());
    }

        /// <summary>
        /// Single-day planning variant. The range is the user's planning hours on dtDay, from
        /// CalendarPlanningViewStartHour to CalendarPlanningViewEndHour, with 8 and 17 passed as
        /// defaults. Example: the defaults give 08:00 to 17:00. An end hour of 24 or more becomes
        /// midnight of the next day, because the DateTime constructor does not accept hour 24.
        /// </summary>
        public static Recordset gGetResourceAllocationsPlanningDay(
      ClientInfo oClientInfo,
      DateTime dtDay,
      string sResourceID)
        {
            StringBuilder sbSQL = new StringBuilder();
            string sRangeClause;
            string sFields;
            DateTime dtFrom;
            DateTime dtTo;
            int startHour;
            int endHour;
            int resourceIDCurrentUser = mlGetResourceIDOfCurrentUser(oClientInfo);
            if (string.IsNullOrWhiteSpace(sResourceID))
                sResourceID = resourceIDCurrentUser.ToString();
            sResourceID = string.Join(",", sResourceID.Split(',').Select(id => DataTypeFunctions.glCInt(id)));
            bool bShowPlannings = DataMethods.gbGetDBValue(oClientInfo, "ShowInCalendar", "tsUserResourceAllocationEvents", "EventName='Plannings' AND UserType=0 AND UserName=" + dorrador.Sys.Data.Extensions.gs2Sql(oClientInfo.oClientProperties.sCurrentUser), false, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            startHour = User.glGetUserPreference(oClientInfo, "CalendarPlanningViewStartHour", false, false, 8);
            endHour = User.glGetUserPreference(oClientInfo, "CalendarPlanningViewEndHour", false, false, 17);
            dtFrom = new DateTime(dtDay.Year, dtDay.Month, dtDay.Day, startHour, 0, 0);
            if (endHour < 24)
                dtTo = new DateTime(dtDay.Year, dtDay.Month, dtDay.Day, endHour, 0, 0);
            else
                dtTo = new DateTime(dtDay.Year, dtDay.Month, dtDay.Day, 0, 0, 0).AddDays(1);
            // The comparisons are strict, so an allocation that ends exactly at the view start, or
            // starts exactly at its end, is excluded. Here the bounds are formatted by gs2Sql,
            // whereas the other query methods receive them as ready strings.
            sRangeClause = string.Format("AllocTo > {0} AND AllocFrom < {1}", dorrador.Sys.Data.Extensions.gs2Sql(dtFrom, true), dorrador.Sys.Data.Extensions.gs2Sql(dtTo, true));
            if (!bShowPlannings)
                sRangeClause = sRangeClause + " AND TaskID IS NOT NULL";
            if (!SchedulerPermissions.gbTaskPermissionRead(oClientInfo))
                sRangeClause += " AND 1 = 2";
            sFields = "TaskID,TaskType,TaskDesc,AllocDesc,TaskDueDate,TaskDate,TaskTimeFrom,TaskTimeTo,AllocFrom,AllocTo,IsPrivate,Remind,AppointmentTypeID,CreatorName,AllocationID,ResourceID,TaskText";
            sbSQL.Append("SELECT ");
            sbSQL.Append(sFields);
            sbSQL.Append(" FROM tdResourceAllocation a LEFT JOIN tsTasks t ON a.AllocationPlanID=t.ResourcePlanningID WHERE ResourceID IN (");
            sbSQL.Append(sResourceID);
            sbSQL.Append(") AND ");
            sbSQL.Append(sRangeClause);
            sbSQL.Append(" ORDER BY AllocationID");
            return DataMethods.grsGetDBRecordsetDirect(oClientInfo, sbSQL.ToString());
        }

        /// <summary>
        /// Builds a property bag keyed by EventName that holds each row's ShowInCalendar value,
        /// read from the current user's rows in tsUserResourceAllocationEvents with the user name
        /// as a query parameter. When no 'Tasks' row exists, Tasks is set to the negation of the
        /// NoTasksInCalendarDay preference, so callers always find that property.
        /// </summary>
        public static DynamicObject GetUserResourceAllocationEvents(ClientInfo oClientInfo)
    {
      DynamicObject result = new DynamicObject();
      QueryParams oParams = new QueryParams("UserName", oClientInfo.oClientProperties.sCurrentUser);
      Recordset rsEvents = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "EventName,ShowInCalendar", "tsUserResourceAllocationEvents", "UserType=0 AND UserName=@UserName", oParams, "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
      while (!rsEvents.EOF)
      {
                result.set_Prop(rsEvents[0].sValue, rsEvents[1].lValue);
        rsEvents.MoveNext();
      }
      if (!result.bPropExists("Tasks"))
      {
                result.set_Prop("Tasks", !DataMethods.gbGetDBValue(oClientInfo, "PrefValue", "tsUserPreferences", "Preference='NoTasksInCalendarDay' AND UserName=" + dorrador.Sys.Data.Extensions.gs2Sql(oClientInfo.oClientProperties.sCurrentUser), false, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData));
      }
      return result;
    }

    /// <summary>
    /// Loads the user's open tasks due in the range that are not tied to a resource planning
    /// (ResourcePlanningID null or 0, TaskDone '0'). The before-event receives DayStart, DayEnd and
    /// the clause. The after-event receives the loaded recordset under 'rs', and that same
    /// recordset is returned.
    /// </summary>
    public static Recordset gGetTasksByDate(
      ClientInfo oClientInfo,
      string sDayStart,
      string sDayEnd)
    {
      string sDefaultClause = string.Format("UserName={0} AND (TaskDueDate BETWEEN {1} AND {2} AND (ResourcePlanningID IS NULL OR ResourcePlanningID=0) AND TaskDone='0')", DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), sDayStart, sDayEnd);
      DynamicObject oParams = new DynamicObject();
      oParams.set_Prop("DayStart", sDayStart);
      oParams.set_Prop("DayEnd", sDayEnd);
      oParams.set_Prop("Clause", sDefaultClause);
      SysEvents.gbRaiseBeforeEventObject(oClientInfo, "AspSchedulerTools", "GetTasksByDate", "", oParams);
      // The clause read back here is what gets executed, not sDefaultClause.
      string sClause = oParams.get_sProp("Clause", "");
      Recordset rsTasks = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tsTasks WHERE " + sClause);
      oParams.set_Prop("rs", rsTasks);
      SysEvents.gbRaiseAfterEventObject(oClientInfo, "AspSchedulerTools", "GetTasksByDate", "", oParams);
      return rsTasks;
    }

    /// <summary>
    /// Returns all CRM events whose date range overlaps the given range, using the same three-way
    /// overlap rule as the allocation queries.
    /// </summary>
    public static Recordset gGetCrmEventsByDate(
      ClientInfo oClientInfo,
      string sDayStart,
      string sDayEnd)
    {
      string sRangeClause = string.Format("((CRMEventDate BETWEEN {0} AND {1}) OR (CRMEventDateTo BETWEEN {0} AND {1}) OR (CRMEventDate < {0} AND CRMEventDateTo > {1}))", sDayStart, sDayEnd);
      return DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdCRMEvents WHERE " + sRangeClause);
    }

    /// <summary>
    /// Returns the birthdays falling in sDateStart..sDateEnd from sTable joined to tdAddresses.
    /// DATEADD(year, DATEDIFF(year, BirthDate, X), BirthDate) moves a birthday into X's year, and
    /// testing it for both the start year and the end year catches ranges that cross a year end.
    /// Example: a range from late December to early January finds an early-January birthday through
    /// the end-year test.
    /// </summary>
    public static Dictionary<int, List<string>> gGetBirthdaysByDate(
      ClientInfo oClientInfo,
      string sDateStart,
      string sDateEnd,
      string sTable)
    {
      string sDeclare = "DECLARE @StartDate datetime, @EndDate datetime ";
      string sSQL = sDeclare + string.Format("SET @StartDate = {0} SET @EndDate = {1} ", sDateStart, sDateEnd);
      // tdContacts rows use FirstName and LastName and skip inactive contacts. Any other table
      // uses Name2 and Name1 from tdAddresses and filters on tdEmployees.IsDisabled, which the
      // query names directly.
      bool bContacts = sTable == "tdContacts";
      if (bContacts)
        sSQL += string.Format("SELECT tdContacts.LastName, tdContacts.FirstName, {0}.BirthDate FROM tdAddresses JOIN {0} ON tdAddresses.AddressID = {0}.AddressID WHERE (DATEADD(year, DATEDIFF(year, {0}.BirthDate, @StartDate), {0}.BirthDate) BETWEEN @StartDate AND @EndDate OR DATEADD(year, DATEDIFF(year,  {0}.BirthDate, @EndDate), {0}.BirthDate) BETWEEN @StartDate AND @EndDate) AND tdContacts.InActive = 0 ORDER BY CASE WHEN DATEADD(YEAR, DATEDIFF(YEAR,  {0}.BirthDate, @StartDate), {0}.BirthDate) BETWEEN @StartDate AND @EndDate THEN 1 ELSE 2 END, DATEPART(month, {0}.BirthDate), DATEPART(day, {0}.BirthDate)", sTable);
      else
        sSQL += string.Format("SELECT tdAddresses.Name2, tdAddresses.Name1, {0}.BirthDate FROM tdAddresses JOIN {0} ON tdAddresses.AddressID = {0}.AddressID WHERE (DATEADD(year, DATEDIFF(year, {0}.BirthDate, @StartDate), {0}.BirthDate) BETWEEN @StartDate AND @EndDate OR DATEADD(year, DATEDIFF(year,  {0}.BirthDate, @EndDate), {0}.BirthDate) BETWEEN @StartDate AND @EndDate) AND tdEmployees.IsDisabled = 0 ORDER BY CASE WHEN DATEADD(YEAR, DATEDIFF(YEAR,  {0}.BirthDate, @StartDate), {0}.BirthDate) BETWEEN @StartDate AND @EndDate THEN 1 ELSE 2 END, DATEPART(month, {0}.BirthDate), DATEPART(day, {0}.BirthDate)", sTable);
      // The ORDER BY puts birthdays inside the start year first, then sorts by month and day, so a
      // range crossing a year end lists December before January.
      Recordset rsBirthdays = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
      int lKey = 0;
      Dictionary<int, List<string>> dicBirthdays = new Dictionary<int, List<string>>();
      // The query runs before this check. Without the DSGVO_Birthday task permission an empty
      // dictionary is returned and no row is read.
      if (!Permissions.gbCheckTaskPermission(oClientInfo, "DSGVO_Birthday", ""))
                return dicBirthdays;
      while (!rsBirthdays.EOF)
      {
        // Entries are keyed 0, 1, 2 in query order. Each holds the birth date as short date text
        // and a display text "first last (label)" with a translated label chosen by table.
        // mGetBirthdaysByDay later parses the first item back with DateTime.Parse.
        List<string> lstBirthday = new List<string>();
        lstBirthday.Add(rsBirthdays["BirthDate"].dtValue.ToShortDateString());
        lstBirthday.Add(string.Format("{0} {1} ({2})", bContacts ? rsBirthdays["FirstName"].sValue : rsBirthdays["Name2"].sValue, bContacts ? rsBirthdays["LastName"].sValue : rsBirthdays["Name1"].sValue, bContacts ? Dictionary.gsTranslate(oClientInfo, "ASP") : Dictionary.gsTranslate(oClientInfo, "MA")));
        dicBirthdays.Add(lKey, lstBirthday);
        ++lKey;
        rsBirthdays.MoveNext();
      }
      return dicBirthdays;
    }

    /// <summary>
    /// Filters the recordset returned by grsCopyRecordset down to CRM events whose date range
    /// covers oDate. Only dates are compared at the event ends: each end is cut to its date through
    /// ToShortDateString and gdtCDate. oDate itself is not truncated, so a time-of-day on the last
    /// event day compares after the cut end.
    /// </summary>
    public static Recordset gGetCrmEventsByDay(
      ClientInfo oClientInfo,
      Recordset rsCrmEvents,
      DateTime oDate)
    {
      Recordset rsCrmEventsForDay = DataTools.grsCopyRecordset(rsCrmEvents);
      // MoveNext runs only for kept rows; other rows are removed with Delete. The MoveFirst after
      // the loop leaves the result on its first row for the caller.
      rsCrmEventsForDay.MoveFirst();
      while (!rsCrmEventsForDay.EOF)
      {
        if (oDate >= DataTypeFunctions.gdtCDate(rsCrmEventsForDay["CRMEventDate"].dtValue.ToShortDateString()) && oDate <= DataTypeFunctions.gdtCDate(rsCrmEventsForDay["CRMEventDateTo"].dtValue.ToShortDateString()))
          rsCrmEventsForDay.MoveNext();
        else
          rsCrmEventsForDay.Delete();
      }
      rsCrmEventsForDay.MoveFirst();
      return rsCrmEventsForDay;
    }

    /// <summary>
    /// Returns true for multi-day items (start date before due date, with a start later than
    /// DateTime.MinValue) and for all-day items on one date running from 00:00 to 23:59:59, which
    /// is 86399 seconds into the day. &amp;&amp; binds tighter than ||, so these are two separate
    /// cases. Example: 00:00 to 23:59:59 on one date gives true; 00:00 to 23:59:00 gives false.
    /// </summary>
    private static bool mbIsAllOrMultiDay(
      ClientInfo oClientInfo,
      DateTime dtTaskDate,
      DateTime dtTaskDueDate)
    {
      return dtTaskDate > DateTime.MinValue && dtTaskDate.Date < dtTaskDueDate.Date || dtTaskDate.Date == dtTaskDueDate.Date && dtTaskDate.TimeOfDay.TotalMinutes == 0.0 && dtTaskDueDate.TimeOfDay.TotalSeconds == 86399.0;
    }

    /// <summary>
    /// Removes from rsResourceAllocs, in place, every row with TaskType "5". When the
    /// CalendarAllDayAppointmentsAsEvents preference is -1, it also removes every all-day or
    /// multi-day row, leaving the timed appointments. gGetEventsByResourceAllocs keeps exactly the
    /// complementary rows, so the two need separate copies of the same data. The cursor is not
    /// reset first, so only rows from its current position onward are checked.
    /// </summary>
    public static Recordset gGetApptsByResourceAllocs(
      ClientInfo oClientInfo,
      Recordset rsResourceAllocs)
    {
      bool allDayAppsAsEvents = User.glGetUserPreference(oClientInfo, "CalendarAllDayAppointmentsAsEvents", false, false, 0) == -1;
      while (!rsResourceAllocs.EOF)
      {
        bool allOrMultiDay = allDayAppsAsEvents && SchedulerTools.mbIsAllOrMultiDay(oClientInfo, rsResourceAllocs["taskDate"].dtValue, rsResourceAllocs["taskDueDate"].dtValue);
        // Both operands are plain booleans, so | gives the same result as ||.
        if (rsResourceAllocs["TaskType"].sValue == "5" | allOrMultiDay)
          rsResourceAllocs.Delete();
        else
          rsResourceAllocs.MoveNext();
        if (rsResourceAllocs.EOF)
          break;
      }
      return rsResourceAllocs;
    }

    /// <summary>
    /// Keeps only event rows: TaskType "5", plus all-day and multi-day rows when the preference is
    /// -1. Every other row is deleted in place. Example: with the preference at 0, a two-day
    /// meeting stays in gGetApptsByResourceAllocs and is removed here.
    /// </summary>
    public static Recordset gGetEventsByResourceAllocs(
      ClientInfo oClientInfo,
      Recordset rsResourceAllocs)
    {
            bool allDayAppsAsEvents = User.glGetUserPreference(oClientInfo, "CalendarAllDayAppointmentsAsEvents", false, false, 0) == -1;
            while (!rsResourceAllocs.EOF)
      {
        bool allOrMultiDay = SchedulerTools.mbIsAllOrMultiDay(oClientInfo, rsResourceAllocs["taskDate"].dtValue, rsResourceAllocs["taskDueDate"].dtValue);
        if (rsResourceAllocs["TaskType"].sValue != "5" && !(allDayAppsAsEvents & allOrMultiDay))
          rsResourceAllocs.Delete();
        else
          rsResourceAllocs.MoveNext();
        if (rsResourceAllocs.EOF)
          break;
      }
      return rsResourceAllocs;
    }

    /// <summary>
    /// Creates one Appointment per row from the first row to EOF, passing the current user's
    /// resource id to the constructor. Unlike gBuildAppointmentObjects, it computes no positions.
    /// The recordset's cursor ends at EOF.
    /// </summary>
    public static List<Appointment> gBuildAppointmentObjectsForMonthView(
      ClientInfo oClientInfo,
      Recordset rs)
    {
      rs.MoveFirst();
      int resourceIdOfCurrentUser = mlGetResourceIDOfCurrentUser(oClientInfo);
      List<Appointment> appointmentObjectsForMonthView = new List<Appointment>();
      while (!rs.EOF)
      {
        appointmentObjectsForMonthView.Add(new Appointment(oClientInfo, rs, resourceIdOfCurrentUser));
        rs.MoveNext();
      }
      return appointmentObjectsForMonthView;
    }

    /// <summary>
    /// Expands each CRM event into one Appointment for every day of dicDaysInMonth whose first
    /// DateTime lies within the event's date range, with both ends cut to dates. Example: an event
    /// from the 10th to the 12th yields three appointments whose taskDate is set to those days,
    /// each marked isCrmEvent. The whole day dictionary is scanned for every event.
    /// </summary>
    public static List<Appointment> gBuildCrmEventApptsObjForMonthView(
      ClientInfo oClientInfo,
      Recordset rs,
      Dictionary<int, List<DateTime>> dicDaysInMonth)
    {
      List<Appointment> appointmentList = new List<Appointment>();
      rs.MoveFirst();
      while (!rs.EOF)
      {
        int lDayIndex = 0;
        foreach (KeyValuePair<int, List<DateTime>> kvpDay in dicDaysInMonth)
        {
          if (kvpDay.Value[0] >= DateTime.Parse(rs["CRMEventDate"].dtValue.ToShortDateString()) && kvpDay.Value[0] <= DateTime.Parse(rs["CRMEventDateTo"].dtValue.ToShortDateString()))
          {
            Appointment appointment = new Appointment();
            appointment.taskID = rs["CRMEventID"].lValue;
            appointment.creatorName = rs["CRMEventManager"].sValue;
            appointment.taskDate = DateTime.Parse(kvpDay.Value[0].ToString());
            appointment.taskDescription = rs["CRMEventName"].sValue;
            appointment.isCrmEvent = true;
            appointment.location = rs["CRMEventCity"].sValue;
            appointmentList.Add(appointment);
          }
          ++lDayIndex;
        }
        rs.MoveNext();
      }
      return appointmentList;
    }

    /// <summary>
    /// Turns each row into an Appointment with pixel geometry for the given view. Day and week
    /// views place items vertically by minute: dPixelsPerMinute is lDivHeight / 1440, so in a 1200
    /// px column 09:00 (540 minutes) lands at top 450. Planning views place items horizontally by
    /// hour and give each one the resource row height. weekDay is set from 1 for Monday to 7 for
    /// Sunday. Unknown scales fall through to the default size branch with a column width of 0.
    /// </summary>
    public static List<Appointment> gBuildAppointmentObjects(
      ClientInfo oClientInfo,
      Recordset rs,
      int lDivHeight,
      int lDivWidth,
      string sViewScale,
      string sBrowserName = "")
    {
      int lTimeColumnWidth = 60;
      int lColumnWidth = 0;
      int lMsieTopOffset = 3;
      rs.MoveFirst();
      List<Appointment> appointmentObjects = new List<Appointment>();
      int lCurrentUserResourceID = SchedulerTools.mlGetResourceIDOfCurrentUser(oClientInfo);
      int lStartHour = 0;
      int lEndHour = 24;
      int lDayWidth = lDivWidth;
      int lResourceHeight = SchedulerTools.glGetPlanningViewResourceHeight(oClientInfo);
      int lWeekDay;
      switch (sViewScale)
      {
        case "planning":
          // A planning day is an integer seventh of the space after the 59 px time column, rounded
          // down to a multiple of 8. Example: 1000 px gives 941 / 7 = 134, minus 134 % 8 = 6, so
          // 128.
          lTimeColumnWidth = 59;
          lDayWidth = (lDivWidth - lTimeColumnWidth) / 7;
          lDayWidth = lDayWidth - lDayWidth % 8;
          break;
        case "planningDay":
          // planningDay spans only the user's planning hours (8 and 17 passed as defaults) across
          // the width left after the time column and 22 px more.
          lStartHour = User.glGetUserPreference(oClientInfo, "CalendarPlanningViewStartHour", false, false, 8);
          lEndHour = User.glGetUserPreference(oClientInfo, "CalendarPlanningViewEndHour", false, false, 17);
          lDayWidth = lDivWidth - lTimeColumnWidth - 22;
          break;
      }
      // lThreeHoursWidth is the pixel width of three hours and lHourWidth the width of one hour. The hour span
      // must be at least 3. Otherwise lHourSpan / 3 is 0 and the division throws DivideByZeroException.
      // Example: the full span 24 with a 128 px column gives lThreeHoursWidth = 16.
      int lHourSpan = lEndHour - lStartHour;
      int lThreeHoursWidth = lDayWidth / (lHourSpan / 3);
      int lHourWidth = lDayWidth / lHourSpan;
      while (!rs.EOF)
      {
        Appointment oAppointment = new Appointment(oClientInfo, rs, lCurrentUserResourceID);
        int lFromMinutes = oAppointment.allocFrom.Hour * 60 + oAppointment.allocFrom.Minute;
        int lToMinutes = oAppointment.allocTo.Hour * 60 + oAppointment.allocTo.Minute;
        double dPixelsPerMinute = lDivHeight / 1440.0;
        // DayOfWeek counts Sunday as 0. Mapping it to 7 makes Monday column 1 and Sunday column 7.
        if (oAppointment.allocFrom.DayOfWeek == DayOfWeek.Sunday)
          lWeekDay = 7;
        else
          lWeekDay = DataTypeFunctions.glCInt(oAppointment.allocFrom.DayOfWeek);
        int lDayColumn = lWeekDay;
        oAppointment.weekDay = lDayColumn;
        // The top and bottom pixel offsets are converted with glCInt. In the default branch,
        // lBottom - lTop becomes the height.
        int lTop = DataTypeFunctions.glCInt(dPixelsPerMinute * lFromMinutes);
        int lBottom = DataTypeFunctions.glCInt(lToMinutes * dPixelsPerMinute);
        switch (sViewScale)
        {
          case "day":
            // The day view uses one column: the full width minus the 60 px time column and 22 px.
            lColumnWidth = lDivWidth - lTimeColumnWidth - 22;
            oAppointment.left = lTimeColumnWidth;
            oAppointment.top = lTop;
            break;
          case "workWeek":
            // Work week: five columns in the width left after the time column and 30 px, each
            // followed by a 1 px gap. Example: 1000 px gives (1000 - 90) / 5 = 182, so Wednesday
            // starts at 60 + 183 * 2 = 426. For msie the top also gains one pixel per hour plus
            // lMsieTopOffset.
            lColumnWidth = (lDivWidth - lTimeColumnWidth - 20 - 10) / 5;
            oAppointment.left = lTimeColumnWidth + (lColumnWidth + 1) * (lDayColumn - 1);
            if (sBrowserName == "msie")
              oAppointment.top = lTop + oAppointment.allocFrom.Hour + lMsieTopOffset;
            else
              oAppointment.top = lTop;
            break;
          case "week":
            // Week: the same layout with seven columns. The msie correction adds one pixel per
            // hour plus 1.
            lColumnWidth = (lDivWidth - lTimeColumnWidth - 20 - 10) / 7;
            oAppointment.left = lTimeColumnWidth + (lColumnWidth + 1) * (lDayColumn - 1);
            if (sBrowserName == "msie")
              oAppointment.top = lTop + oAppointment.allocFrom.Hour + 1;
            else
              oAppointment.top = lTop;
            break;
          case "planning":
            Appointment oPlanningAppt = oAppointment;
            // The bar starts at its day column: 58 px plus one lDayWidth for each day after
            // Monday.
            oPlanningAppt.left = lTimeColumnWidth - 1;
            oPlanningAppt.left += System.Math.Max(lDayColumn - 1, 0) * lDayWidth;
            // lThreeHoursWidth / 3 is integer pixels per hour, plus a fractional part for the minutes.
            // Example: lThreeHoursWidth = 16 and a 10:30 start with hour offset 0 gives 10 * 5 + 30 * 16 /
            // 180 = about 53 px into the day column.
            oPlanningAppt.left += DataTypeFunctions.glCInt((oPlanningAppt.allocFrom.Hour - lStartHour) * (lThreeHoursWidth / 3) + oPlanningAppt.allocFrom.Minute * (lThreeHoursWidth / 180.0));
            break;
          case "planningDay":
            Appointment oPlanningDayAppt = oAppointment;
            // The bar never starts left of the time column. Example: hours 8-17, width 1000 gives
            // lHourWidth = (1000 - 82) / 9 = 102. A 10:30 start is then 60 + 2 * 102 + 51 = 315, minus
            // 1 outside "msie".
            oPlanningDayAppt.left = System.Math.Max(lTimeColumnWidth, lTimeColumnWidth + (oPlanningDayAppt.allocFrom.Hour - lStartHour) * lHourWidth + DataTypeFunctions.glCInt(oPlanningDayAppt.allocFrom.Minute * (lHourWidth / 60.0))) - DataTypeFunctions.glCInt(BasicFunctions.IIf(sBrowserName == "msie", 2, 1));
            break;
        }
        switch (sViewScale)
        {
          case "planning":
            Appointment oPlanningAppt = oAppointment;
            oPlanningAppt.width -= 1;
            // The width starts from the value the Appointment already holds, minus 1, and grows by
            // the same per-hour and per-minute scale as the left edge, with a minimum of 2 px.
            // Example: with lThreeHoursWidth 16, a 10:30 to 12:00 bar adds 2 * 5 + (-30) * 16 /
            // 180, about 7 px.
            oPlanningAppt.width += DataTypeFunctions.glCInt((oPlanningAppt.allocTo.Hour - oPlanningAppt.allocFrom.Hour) * (lThreeHoursWidth / 3) + (oPlanningAppt.allocTo.Minute - oPlanningAppt.allocFrom.Minute) * (lThreeHoursWidth / 180.0));
                        oPlanningAppt.width = System.Math.Max(oPlanningAppt.width, 2);
            oPlanningAppt.height = lResourceHeight;
            break;
          case "planningDay":
            Appointment oPlanningDayAppt = oAppointment;
                        // For a start before the view's first hour, lStartMinuteOffset adds back
                        // the start minutes that the minute difference below subtracts, so the
                        // width is measured from the view start.
                        int lStartMinuteOffset = DataTypeFunctions.glCInt(BasicFunctions.IIf(oPlanningDayAppt.allocFrom.Hour < lStartHour, DataTypeFunctions.glCInt(oPlanningDayAppt.allocFrom.Minute * (lHourWidth / 60.0)), 0));
                        // The width is the smaller of two values: the space from the left edge to
                        // the end of the last hour column, and the span clipped to the view start,
                        // minus 1. Example: hours 8-17 and 1000 px give lHourWidth 102. A
                        // 10:30-12:00 bar at left 314 then gets min(918 - 314 + 58, 2 * 102 - 51 -
                        // 1) = min(662, 152) = 152.
                        oPlanningDayAppt.width = Math.Min(lHourWidth * lHourSpan - oPlanningDayAppt.left + lTimeColumnWidth - 2, Math.Max(0, oPlanningDayAppt.allocTo.Hour - oPlanningDayAppt.allocFrom.Hour - Math.Max(0, lStartHour - oPlanningDayAppt.allocFrom.Hour)) * lHourWidth + DataTypeFunctions.glCInt((oPlanningDayAppt.allocTo.Minute - oPlanningDayAppt.allocFrom.Minute) * (lHourWidth / 60.0) + lStartMinuteOffset) - 1);
            oPlanningDayAppt.width = Math.Max(oPlanningDayAppt.width, 2);
                        oPlanningDayAppt.height = lResourceHeight;
            break;
          default:
            // Day and week views: the height comes from the minute positions, the width from the
            // column, and the holiday name of the start date from gsGetHighDay.
            oAppointment.height = lBottom - lTop;
            oAppointment.width = lColumnWidth;
            oAppointment.holiday = ToolFunctions.gsGetHighDay(oClientInfo, oAppointment.allocFrom);
            break;
        }
        appointmentObjects.Add(oAppointment);
        rs.MoveNext();
      }
      return appointmentObjects;
    }

    /// <summary>
    /// Reads WorkplaceCalendarStartHour with 8 passed as default. -2 maps to 8, and -1 maps to
    /// three hours before the current server hour, which is negative before 03:00.
    /// gBuildAppointmentDivs uses the result in its padding rule, which requires an hour above 3.
    /// </summary>
    internal static int mlGetStartHour(ClientInfo oClientInfo)
    {
            int lStartHour = User.glGetUserPreference(oClientInfo, "WorkplaceCalendarStartHour", false, false, 8);
            if (lStartHour == -2)
                lStartHour = 8;
            else if ((lStartHour == -1))
                lStartHour = DateTime.Now.Hour - 3;
            return lStartHour;
    }

        /// <summary>
        /// Gives split pieces day or week geometry from taskDate and taskDueDate instead of the
        /// allocation times, reserving 200 px of the width. Example: the week scale at 1000 px
        /// gives (1000 - 200 - 60) / 7 = 105 px per column, so a Tuesday piece starts at 60 + 106 =
        /// 166. For any other scale, left and top stay unchanged and the width becomes 0, because
        /// lColumnWidth stays 0.
        /// </summary>
        public static void gAdjustAppointmentProps(List<Appointment> lstAppointments, string sViewScale, int lDivWidth, int lDivHeight, string sBrowserName = "")
        {
            int lReserveWidth = 200;
            int lTimeColumnWidth = 60;
            int lColumnWidth = 0;
            int lMsieTopOffset = 3;
            foreach (Appointment oAppointment in lstAppointments)
            {
                // Sunday's DayOfWeek value 0 is replaced by 7, so columns run from Monday 1 to
                // Sunday 7.
                int lDayColumn = DataTypeFunctions.glCInt(oAppointment.taskDate.DayOfWeek);
                if (oAppointment.taskDate.DayOfWeek == DayOfWeek.Sunday)
                    lDayColumn = 7;
                double dPixelsPerMinute = lDivHeight / 1440.0;
                int lFromMinutes = oAppointment.taskDate.Hour * 60 + oAppointment.taskDate.Minute;
                int lToMinutes = oAppointment.taskDueDate.Hour * 60 + oAppointment.taskDueDate.Minute;
                int lTop = DataTypeFunctions.glCInt(dPixelsPerMinute * lFromMinutes);
                int lBottom = DataTypeFunctions.glCInt(lToMinutes * dPixelsPerMinute);
                string sScale = sViewScale;
                if (sScale == "day")
                {
                    lColumnWidth = lDivWidth - lReserveWidth;
                    oAppointment.left = lTimeColumnWidth;
                    oAppointment.top = lTop;
                }
                else if (sScale == "workWeek")
                {
                    lColumnWidth = (lDivWidth - lReserveWidth - lTimeColumnWidth) / 5;
                    oAppointment.left = lTimeColumnWidth + (lColumnWidth + 1) * (lDayColumn - 1);
                    if (sBrowserName == "msie")
                    {
                        oAppointment.top = lTop + oAppointment.taskDate.Hour + lMsieTopOffset;
                    }
                    else
                        oAppointment.top = lTop;
                }
                else if (sScale == "week")
                {
                    lColumnWidth = (lDivWidth - lReserveWidth - lTimeColumnWidth) / 7;
                    oAppointment.left = lTimeColumnWidth + (lColumnWidth + 1) * (lDayColumn - 1);
                    if (sBrowserName == "msie")
                    {
                        oAppointment.top = lTop + oAppointment.taskDate.Hour + 1;
                    }
                    else
                        oAppointment.top = lTop;
                }
                oAppointment.height = lBottom - lTop;
                oAppointment.width = lColumnWidth;
            }
        }

        /// <summary>
        /// Gives each appointment of one day an overlap count (lOverlapped, the number of
        /// side-by-side columns) and a column (lOrderIndex). Returns false for null or empty input.
        /// Colliding pairs are collected into groups and recorded in each other's CrossReferences.
        /// Inside a group, an appointment that does not collide with an earlier one may share its
        /// column, which lowers the count for the whole group.
        /// </summary>
        public static bool gbSetOrderIndex(List<Appointment> DayAppointments)
        {
            if (DayAppointments == null)
                return false;
            if (DayAppointments.Count > 0)
            {
                // Reset first: lOverlapped == 1 also serves as the "not yet placed" marker in the
                // group pass below.
                foreach (Appointment dayAppointment in DayAppointments)
                {
                    dayAppointment.lOverlapped = 1;
                    dayAppointment.lOrderIndex = 0;
                }

                HashSet<List<Appointment>> lstApptColliding = new HashSet<List<Appointment>>();

                for (int lFirst = 0; lFirst <= DayAppointments.Count - 2; ++lFirst)
                {
                    Appointment oFirstAppointment = DayAppointments[lFirst];
                    for (int lSecond = lFirst + 1; lSecond <= DayAppointments.Count - 1; ++lSecond)
                    {
                        Appointment oSecondAppointment = DayAppointments[lSecond];
                        // Two appointments collide when the second starts inside the first, ends
                        // inside it, or covers it completely. Touching ends, where one ends as the
                        // other starts, do not collide.
                        if ((oSecondAppointment.allocFrom >= oFirstAppointment.allocFrom && oSecondAppointment.allocFrom < oFirstAppointment.allocTo || oSecondAppointment.allocTo > oFirstAppointment.allocFrom && oSecondAppointment.allocTo <= oFirstAppointment.allocTo || oSecondAppointment.allocFrom <= oFirstAppointment.allocFrom && oSecondAppointment.allocTo >= oFirstAppointment.allocTo))
                        {
                            // The pair joins the first existing group that holds either
                            // appointment. Only when no group holds either is a new two-member
                            // group created.
                            bool bNewGroup = true;
                            foreach (List<Appointment> lstGroup in lstApptColliding)
                            {
                                if (lstGroup.Contains(oFirstAppointment))
                                {
                                    bNewGroup = false;
                                    if (!lstGroup.Contains(oSecondAppointment))
                                        lstGroup.Add(oSecondAppointment);
                                    break;
                                }
                                if (lstGroup.Contains(oSecondAppointment))
                                {
                                    bNewGroup = false;
                                    if (!lstGroup.Contains(oFirstAppointment))
                                        lstGroup.Add(oFirstAppointment);
                                    break;
                                }
                            }
                            if (bNewGroup)
                            {
                                List<Appointment> lstOverlappedAppos = new List<Appointment>();
                                lstOverlappedAppos.Add(oFirstAppointment);
                                lstOverlappedAppos.Add(oSecondAppointment);
                                lstApptColliding.Add(lstOverlappedAppos);
                            }
                            oFirstAppointment.CrossReferences.Add(oSecondAppointment);
                            oSecondAppointment.CrossReferences.Add(oFirstAppointment);
                        }
                    }
                }

                // Example for A 9:00-10:00, B 9:30-11:00 and C 10:30-12:00 in one group. A gets
                // column 0 and count 3. C does not collide with A, so it takes column 0 and the
                // count drops to 2. B then gets column 1. The count 2 is written to all three,
                // giving two columns.
                foreach (List<Appointment> lstColliding in lstApptColliding)
                {
                    int iOverlapIndex = lstColliding.Count;
                    int iOrderIndex = 0;
                    Appointment oLastAppointment;
                    for (int lIndex = 0; lIndex <= lstColliding.Count - 2; ++lIndex)
                    {
                        Appointment oAppointment = lstColliding[lIndex];
                        if (oAppointment.lOverlapped == 1)
                        {
                            oAppointment.lOverlapped = iOverlapIndex;
                            oAppointment.lOrderIndex = iOrderIndex;
                            ++iOrderIndex;
                            // Only the first later unplaced appointment that does not collide with
                            // the current one shares its column; break stops the search after that
                            // one.
                            for (int lLater = lIndex + 1; lLater <= lstColliding.Count - 1; ++lLater)
                            {
                                Appointment oLaterAppointment = lstColliding[lLater];
                                if (oLaterAppointment.lOverlapped == 1)
                                {
                                    if (!oAppointment.CrossReferences.Contains(oLaterAppointment))
                                    {
                                        --iOverlapIndex;
                                        oLaterAppointment.lOverlapped = iOverlapIndex;
                                        oLaterAppointment.lOrderIndex = oAppointment.lOrderIndex;
                                        break;
                                    }
                                }
                            }
                        }
                    }
                    // The loop above stops before the last member, so the last member takes the
                    // next column if it is still unplaced.
                    oLastAppointment = lstColliding[lstColliding.Count - 1];
                    if (oLastAppointment.lOverlapped == 1)
                    {
                        oLastAppointment.lOverlapped = iOverlapIndex;
                        oLastAppointment.lOrderIndex = iOrderIndex;
                    }
                    // When any column was shared, the group's count is lower than its size. Every
                    // member then gets the same lower count so they render at equal width.
                    if (iOverlapIndex != lstColliding.Count)
                    {
                        foreach (Appointment oAppointment in lstColliding)
                            oAppointment.lOverlapped = iOverlapIndex;
                    }
                }
                // Appointments in no group keep 1; any count below 1 is raised to 1.
                foreach (Appointment dayAppointment in DayAppointments)
                {
                    if (dayAppointment.lOverlapped < 1)
                        dayAppointment.lOverlapped = 1;
                }
                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// Runs gbSetOrderIndex separately for each resourceID, so appointments of different
        /// resources never count as overlapping. Returns true for any non-null list, including an
        /// empty one.
        /// </summary>
        public static bool gbSetOrderIndexPlanning(List<Appointment> lstDayAppointmentsForAll)
        {
            if (lstDayAppointmentsForAll == null)
                return false;

            IEnumerable < IGrouping < int, Appointment >> grouping = lstDayAppointmentsForAll.GroupBy(x => x.resourceID);

            foreach (IGrouping<int, Appointment> groups in grouping.ToList())
            {
                List<Appointment> groupedAppointments = groups.ToList();
                gbSetOrderIndex(groupedAppointments);
            }
            return true; 
        }

        /// <summary>
        /// Narrows appointments that share vertical pixel rows. lstMinuteSlots holds 1440 sets, and
        /// each appointment's task id is entered in every row from top to top + height inclusive.
        /// Each width is then divided by the largest set the appointment belongs to, and the
        /// appointment shifts right by its index in that set. top must be at least 0 and top +
        /// height below 1440, or the list index throws. Two appointments with the same taskID share
        /// one entry in a set.
        /// </summary>
        public static void gAdjustOverlappingAppointmentsSize(
            List<Appointment> lstAppoinments,
            int lDivWith_Main)
        {
            List<HashSet<int>> lstMinuteSlots = new List<HashSet<int>>();
            for (int index = 1; index <= 1440; ++index)
            {
                HashSet<int> hsSlot = new HashSet<int>();
                lstMinuteSlots.Add(hsSlot);
            }
            foreach (Appointment oAppointment in lstAppoinments)
            {
                int lLastSlot = oAppointment.top + oAppointment.height;
                for (int lMinute = oAppointment.top; lMinute <= lLastSlot; ++lMinute)
                    lstMinuteSlots[lMinute].Add(oAppointment.taskID);
            }
            foreach (Appointment oAppointment in lstAppoinments)
            {
                int lSlotCount = 1;
                int lSlotPosition = 0;
                int lLastSlot = oAppointment.top + oAppointment.height;
                for (int lMinute = oAppointment.top; lMinute <= lLastSlot; ++lMinute)
                {
                    // Only a set larger than the best so far updates lSlotCount and lSlotPosition,
                    // so the first row reaching the maximum decides the position. The position is
                    // the id's index in that set's enumeration order, and apptsInSlot receives the
                    // ids of each row that raised the maximum.
                    if (lstMinuteSlots[lMinute].Contains(oAppointment.taskID) && lstMinuteSlots[lMinute].Count > lSlotCount)
                    {
                        lSlotCount = lstMinuteSlots[lMinute].Count;
                        lSlotPosition = lstMinuteSlots[lMinute].ToList<int>().IndexOf(oAppointment.taskID);
                        for (int lEntry = 0; lEntry <= lstMinuteSlots[lMinute].Count - 1; ++lEntry)
                            oAppointment.apptsInSlot.Add(DataTypeFunctions.gsCStr(lstMinuteSlots[lMinute].ToList<int>()[lEntry]));
                    }
                }
                // Example: a width of 130 in a row shared by two ids, at position 1, becomes 65,
                // and left moves right by 65.
                oAppointment.width = DataTypeFunctions.glCInt(oAppointment.width / lSlotCount);
                if (lSlotPosition != 0)
                {
                    int lLeft = oAppointment.left;
                    int lShift = oAppointment.width * lSlotPosition;
                    int lNewLeft = lLeft + lShift;
                    oAppointment.left = lNewLeft;
                }
            }
        }

        /// <summary>
        /// Reads the CalendarHighDayColorCode preference with "#FFFFFF" passed as default.
        /// sGetDayNamesRow uses it as the background of holiday columns.
        /// </summary>
        public static string gsGetCalendarHighDayColorCode(ClientInfo oClientInfo)
        {
            return User.gsGetUserPreference(oClientInfo, "CalendarHighDayColorCode", false, false, "#FFFFFF");
        }

    /// <summary>
    /// The number of stacked appointments drawn per resource row in planning views before the more
    /// icon appears; 2 is passed as default.
    /// </summary>
    public static int glGetPlanningViewMaxOverlaps(ClientInfo oClientInfo)
    {
            return User.glGetUserPreference(oClientInfo, "CalendarPlanningViewMaxOverlaps", false, false, 2);
    }

    /// <summary>
    /// Fixed size of the more icon, 20 by 8 px. Height adds to the resource row height, and Width
    /// places the icon at a bar's right edge.
    /// </summary>
    public static Size goGetPlanningViewMoreAppointmentsSize(ClientInfo oClientInfo)
    {
      Size size = new Size();
      int lWidth = 20;
      size.Width = lWidth;
      int lHeight = 8;
      size.Height = lHeight;
      return size;
    }

    /// <summary>
    /// Fixed height of one stacked appointment in a planning resource row.
    /// </summary>
    public static int glGetPlanningViewMinAppointmentHeight(ClientInfo oClientInfo)
    {
      return 32;
    }

    /// <summary>
    /// Row height of one resource in planning views: max overlaps times the minimum bar height,
    /// plus room for the more icon. Example: 2 overlaps give 2 * 32 + 8 = 72 px. Passing 0 reads
    /// the preference instead.
    /// </summary>
    public static int glGetPlanningViewResourceHeight(ClientInfo oClientInfo, int lMaxOverlaps = 0)
    {
      if (lMaxOverlaps == 0)
        lMaxOverlaps = SchedulerTools.glGetPlanningViewMaxOverlaps(oClientInfo);
      return lMaxOverlaps * SchedulerTools.glGetPlanningViewMinAppointmentHeight(oClientInfo) + SchedulerTools.goGetPlanningViewMoreAppointmentsSize(oClientInfo).Height;
    }

    /// <summary>
    /// Shorter overload with no view name, resource list or browser name, so every appointment
    /// takes the non-planning layout path.
    /// </summary>
    public static Dictionary<int, string> gBuildAppointmentDivs(
      ClientInfo oClientInfo,
      List<Appointment> lstAppointments,
      int lResourceID_currentUser = 0)
    {
      return SchedulerTools.gBuildAppointmentDivs(oClientInfo, lstAppointments, lResourceID_currentUser, "", null, "");
    }

    /// <summary>
    /// Renders one HTML div per appointment, keyed 0, 1, 2 in list order, with click handlers,
    /// tooltip, time text and view-specific geometry. In planning views an appointment whose column
    /// index reaches the max overlaps is skipped unless its resource is the expanded one, and the
    /// last visible bar of a crowded group gets a more icon. Each fragment passes through a
    /// before-event, and the HTML that oParams holds afterwards is what gets stored.
    /// </summary>
    public static Dictionary<int, string> gBuildAppointmentDivs(
      ClientInfo oClientInfo,
      List<Appointment> lstAppointments,
      int lResourceID_currentUser = 0,
      string sView = "",
      List<int> lstResourcIDs = null,
      string sBrowserName = "")
    {
      int lStartHour = SchedulerTools.mlGetStartHour(oClientInfo);
      Dictionary<int, string> dicDivs = new Dictionary<int, string>();
      int lKey = 0;
      int lTopOffset;
      int lResourceIndex = 0;
      string sTitleBreak = "&#10;";
      string sDayFormat = "dd.MM.";
      string sText1 = "(" + Dictionary.gsTranslate(oClientInfo, "mehrtägig") + ")";
      string sText2 = "(" + Dictionary.gsTranslate(oClientInfo, "privat") + ")";
      string sBorderFormat = "border-{0}: dotted cornflowerblue {1}px;";
      int lResourceHeight = SchedulerTools.glGetPlanningViewResourceHeight(oClientInfo);
      int lMaxOverlaps = SchedulerTools.glGetPlanningViewMaxOverlaps(oClientInfo);
      // The expanded resource id comes from the session cache, with 0 passed as default.
      int lExpandedResourceID = oClientInfo.oSessionCache.glGetValue("Calendar", "PlanningView", "ExpandedRessourceID", 0);
      string sMoreIconFormat = "<div style='z-index:10; position: relative; Left:{0}px;Top:{1}px;Width:{2}px'><img src='" + oClientInfo.sWebPageRoot + "/images/more.png' style='position: absolute' title='" + Dictionary.gsTranslate(oClientInfo, "restliche Termine anzeigen") + "' onclick='mExpandPlanningViewForResource({3})'/></div>";
      int lPlanningStartHour = User.glGetUserPreference(oClientInfo, "CalendarPlanningViewStartHour", false, false, 8);
      int lPlanningEndHour = User.glGetUserPreference(oClientInfo, "CalendarPlanningViewEndHour", false, false, 17);
      // Dragging is offered unless CalendarAppointmentsAllowMoveStep is 0 (30 passed as default).
      bool bAllowMove = User.glGetUserPreference(oClientInfo, "CalendarAppointmentsAllowMoveStep", false, false, 30) != 0;
      foreach (Appointment oAppointment in lstAppointments)
      {
        // Example with max overlaps 2: columns 0 and 1 are drawn; column 2 and above are left out
        // of the result and take no key.
        if (sView.StartsWith("planning") && lExpandedResourceID != oAppointment.resourceID && oAppointment.lOrderIndex > lMaxOverlaps - 1)
          continue;
        string sOnClick = string.Empty;
        string sOnDblClick = string.Empty;
        string sMouseAttributes = string.Empty;
        string sOpacityStyle = string.Empty;
        if (oAppointment.disablePopup)
          sOpacityStyle = " opacity:0.5;filter:Alpha(opacity=50);";
        // Rows without a task id get no click, double-click or drag attributes.
        if (oAppointment.taskID != 0)
        {
          SchedulerPermissions schedulerPermissions = new SchedulerPermissions(oClientInfo, oAppointment.taskID);
          SchedulerPermissions oPerm = schedulerPermissions;
          // Private appointments seen by a non-attendee get no double-click handler, so they
          // cannot be opened from here.
          bool bPrivateNotAttendee = oPerm.bIsPrivate && !oPerm.bIsAttendee;
          if (bPrivateNotAttendee)
            sOnDblClick = "";
          else
            sOnDblClick = " onDblclick='onAppointmentClick(" + oAppointment.allocationID.ToString() + ", event)'";
          // With calApptPopup_Mouseover at -1, the popup also opens on hover.
          if (User.glGetUserPreference(oClientInfo, "calApptPopup_Mouseover", false, false, 0) == -1)
            sMouseAttributes = " onmouseover='mOnApptSingleClick(event," + oAppointment.allocationID.ToString() + ")'";

          // onclick for apptPopup
          sOnClick = " onclick='mOnApptSingleClick(event," + oAppointment.allocationID.ToString() + ")'";

          // Drag attributes need a single-day appointment, moving allowed, a non-planning view and
          // update permission on the task. For these booleans & gives the same result as &&.
          if (!oAppointment.isMultiDay & bAllowMove && !sView.StartsWith("planning"))
          {
            if (oPerm.gbTaskPermissionUpdate())
              sMouseAttributes += " draggable='true' ondragstart='drag(event)'";
          }
        }
        FastString osHTML = new FastString();
        lTopOffset = 0;
        int lLeft = oAppointment.left;
        int lTop = oAppointment.top;
        int lWidth = oAppointment.width;
        int lHeight = oAppointment.height;
        if (!sView.StartsWith("planning"))
        {
          // msie week layouts undo the 1 px per-day gap, lift work-week items by 2 px and stretch
          // the height by one pixel per hour, pairing with the per-hour offset
          // gBuildAppointmentObjects adds to top for msie.
          if (sView.ToLower().Contains("week") && sBrowserName == "msie")
          {
            lLeft = oAppointment.left + 1 - oAppointment.weekDay;
            if (sView == "workWeek")
              lTopOffset = -2;
            lHeight = oAppointment.height + oAppointment.allocTo.Hour - oAppointment.allocFrom.Hour;
          }
          // Non-planning views leave a gap on the right: the width shrinks by 15 % minus 5 px,
          // rounded up, but by at least 4 px. Example: 130 px loses ceil(14.5) = 15 and becomes
          // 115; 40 px loses 4 and becomes 36.
          lWidth = oAppointment.width - Math.Max(Convert.ToInt32(Math.Ceiling(oAppointment.width * 0.15 - 5.0)), 4);
        }
        else
        {                    
          // Planning bars move down to their resource's row: the index in lstResourcIDs times the
          // resource height, plus one pixel per row for msie.
          if (lstResourcIDs != null)
          {
            lResourceIndex = lstResourcIDs.IndexOf(oAppointment.resourceID);
            lTopOffset = lResourceIndex * lResourceHeight + DataTypeFunctions.glCInt(BasicFunctions.IIf(sBrowserName == "msie", lResourceIndex, 0));
            if (oAppointment.isMultiDay && sView.EndsWith("Day"))
              lTop -= DataTypeFunctions.glCInt(BasicFunctions.IIf(sBrowserName == "msie", lResourceIndex, 0));
          }
          // For msie the planning height gains 1 px, because -1 is subtracted.
          lHeight -= DataTypeFunctions.glCInt(BasicFunctions.IIf(sBrowserName == "msie", -1, 0));
        }
        // z-index 4 puts items of the current user's own resource above other resources' items at
        // 3. The element id and the onAppointmentClick and mOnApptSingleClick handlers use the
        // allocation id, not the task id.
        osHTML.bAppend(string.Format("<div taskID='{0}' id='{8}' class='Appointment' style='Top:{1}px;Left:{2}px;Height:{3}px;Width:{4}px;z-index:{7};{6}'{5}{9}>", oAppointment.taskID, lTop + lTopOffset, lLeft, lHeight, lWidth, sOnClick, sOpacityStyle, oAppointment.resourceID != lResourceID_currentUser ? '3' : '4', oAppointment.allocationID, sMouseAttributes));
        FastString osTitle = new FastString();
        // The tooltip text uses "&#10;" as a line break inside the title attribute.
        osTitle.bAppend(System.Web.HttpUtility.HtmlEncode(oAppointment.taskDescription) + sTitleBreak);
        // Multi-day items show start and end on separate lines, or on one line in planning views.
        // Dates use the dd.MM. format; times come from taskTimeFrom and taskTimeTo.
        if (oAppointment.isMultiDay)
        {
          osTitle.bAppend(sText1 + (oAppointment.isPrivate ? sText2 : "") + sTitleBreak);
          if (sView.StartsWith("planning"))
            osTitle.bAppend(string.Format("{0} {1} - {2} {3}", oAppointment.taskDate.ToString(sDayFormat), oAppointment.taskTimeFrom, oAppointment.multiDayapptEndDate.ToString(sDayFormat), oAppointment.taskTimeTo));
          else
          {
            osTitle.bAppend(string.Format("{0} - {1}", oAppointment.taskDate.ToString(sDayFormat), oAppointment.taskTimeFrom) + sTitleBreak);
            osTitle.bAppend(string.Format("{0} - {1}", oAppointment.multiDayapptEndDate.ToString(sDayFormat), oAppointment.taskTimeTo) + sTitleBreak);
          }
        }
        else
        {
          if (oAppointment.isPrivate)
            osTitle.bAppend(sText2 + sTitleBreak);
          osTitle.bAppend(string.Format("{0} - {1}", oAppointment.taskTimeFrom, oAppointment.taskTimeTo) + sTitleBreak);
        }
        string sBorderStyle = "";
        // Dotted borders mark bars cut off by the planning hours: a 5 px left border when the
        // start is before the first hour, and a 2 px right border when the end is after the last
        // hour, counting minutes past it.
        if (sView == "planningDay")
        {
          Appointment appointment = oAppointment;
          if (appointment.allocFrom.Hour < lPlanningStartHour)
            sBorderStyle += string.Format(sBorderFormat, "left", 5);
          if (appointment.allocTo.Hour > lPlanningEndHour || appointment.allocTo.Hour == lPlanningEndHour && appointment.allocTo.Minute > 0)
            sBorderStyle += string.Format(sBorderFormat, "right", 2);
        }
        osHTML.bAppend(string.Format("<div taskID='{0}' id='{2}' class='Appointment_Content' {4} title='{3}' style='Height:{1}px;{5}", oAppointment.taskID, lHeight, oAppointment.allocationID, osTitle.sString, sOnClick, sBorderStyle));
        if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(oAppointment.appointmentTypeColor))
          osHTML.bAppend(";background-color:" + oAppointment.appointmentTypeColor);
        if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(oAppointment.appointmentCustomColor))
          osHTML.bAppend(";border-color:" + oAppointment.appointmentCustomColor);
        // When a bar begins before the start hour and runs more than an hour past it, padding
        // pushes the text down to the visible part at 50 px per hour (60 * 1200 / 1440). Example:
        // start hour 8 and a 6:00 start give (8 - 6 + 0.2) * 50 = 110 px. Start hours of 3 or less
        // skip this rule.
        if (!sView.StartsWith("planning") && lStartHour > 3 && (oAppointment.allocFrom.Hour < lStartHour && oAppointment.allocTo.Hour > lStartHour + 1))
          osHTML.bAppend(";padding-top:" + DataTypeFunctions.glCInt((lStartHour - (double) oAppointment.allocFrom.Hour + 0.2) * 60.0 * 1200.0 / 1440.0).ToString() + "px;");
        osHTML.bAppend("'");
        osHTML.bAppend(sMouseAttributes);
        osHTML.bAppend(sOnDblClick);
        osHTML.bAppend(">");
        // The description here is XML-encoded, whereas the title and the task text use HtmlEncode.
        osHTML.bAppend(string.Format("<div taskID='{0}'>", oAppointment.taskID));
        osHTML.bAppend(XmlFunctions.gsXMLEncode(oAppointment.taskDescription));
        osHTML.bAppend("</div>");
        osHTML.bAppend(string.Format("<div taskID='{0}' class='Appointment_Timespan'>", oAppointment.taskID));
        if (oAppointment.isMultiDay)
        {
          osHTML.bAppend(sText1 + (oAppointment.isPrivate ? sText2 : "") + "<br>");
          if (sView.StartsWith("planning"))
            osHTML.bAppend(string.Format("{0} {1} - {2} {3}<br>", oAppointment.taskDate.ToString(sDayFormat), oAppointment.taskTimeFrom, oAppointment.multiDayapptEndDate.ToString(sDayFormat), oAppointment.taskTimeTo));
          else
          {
            osHTML.bAppend(string.Format("{0} - {1}<br>", oAppointment.taskDate.ToString(sDayFormat), oAppointment.taskTimeFrom));
            osHTML.bAppend(string.Format("{0} - {1}<br>", oAppointment.multiDayapptEndDate.ToString(sDayFormat), oAppointment.taskTimeTo));
          }
        }
        else
        {
          if (oAppointment.isPrivate)
            osHTML.bAppend(sText2 + "<br>");
          osHTML.bAppend(string.Format("{0} - {1}", oAppointment.taskTimeFrom, oAppointment.taskTimeTo));
        }
        osHTML.bAppend("</div>");
        // The task text appears at the bottom only when CalendarViewTaskText is -1.
        if (User.glGetUserPreference(oClientInfo, "CalendarViewTaskText", false, false, 0) == -1)
        {
          osHTML.bAppend("<div style='position:absolute;bottom:0'>");
          osHTML.bAppend(System.Web.HttpUtility.HtmlEncode(oAppointment.taskText));
          osHTML.bAppend("</div>");
        }
        osHTML.bAppend("</div>");
        osHTML.bAppend("</div>");
                // The more icon goes on the last visible column of a group that has more columns
                // than allowed, at the bar's right edge minus the icon width and just below the
                // bar. Example: with max 2 and lOverlapped 3, the bar in column 1 gets the icon,
                // which calls mExpandPlanningViewForResource.
                if (sView.StartsWith("planning") && 
          lExpandedResourceID != oAppointment.resourceID && 
          (oAppointment.lOverlapped > lMaxOverlaps && 
          oAppointment.lOrderIndex == lMaxOverlaps - 1))
          osHTML.bAppend(string.Format(sMoreIconFormat, lLeft + lWidth - SchedulerTools.goGetPlanningViewMoreAppointmentsSize(oClientInfo).Width, lTop + lTopOffset + lHeight, 20, oAppointment.resourceID));
        DynamicObject oParams = new DynamicObject();
        oParams.set_Prop("TaskID", oAppointment.taskID);
        oParams.set_Prop("AllocationID", oAppointment.allocationID);
        oParams.set_Prop("osHTML", osHTML);
        // Handlers of Scheduler/AppointmentDivHTML receive TaskID, AllocationID and osHTML and may
        // replace osHTML; the object read back is what is stored.
        SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Scheduler", "AppointmentDivHTML", "", oParams);
        FastString osEventHTML = (FastString) oParams.get_oProp("osHTML", null);
        dicDivs.Add(lKey, osEventHTML.sString);
        ++lKey;
      }
      return dicDivs;
    }

    /// <summary>
    /// Builds one day's info bar in this order: employee birthdays, contact birthdays, CRM events,
    /// tasks, then events, each with its own icon. Task entries are the five-item lists from
    /// mGetDicOfTasksByRecordset: description, date, time, type and command. One to three tasks are
    /// all listed; with four or more, the first two are listed and a summary entry counts the rest.
    /// When lstEvents is empty the method returns right after the tasks.
    /// </summary>
    public static string gBuildInfoBarDiv(
      ClientInfo oClientInfo,
      Dictionary<int, List<string>> dicTasks,
      List<Appointment> lstEvents,
      Recordset rsCrmEvents,
      Dictionary<int, List<string>> dicEmployeeBirthdays,
      Dictionary<int, List<string>> dicContactBirthdays,
      string sTimeSpanUpperLimit)
    {
      FastString osHTML = new FastString();
      int lTaskID = 0;
      string sTaskOnClickEvent = "";
      string sTaskDuetime = "";
      int lTaskType = 0;
      string sImgSrc = "";
      string sImgPath = "";
      string sTaskDesc;
      string sTaskCommand;
      if (dicEmployeeBirthdays.Count > 0)
      {
                sImgPath = "calBirthday.png";
                sImgSrc = "<img src=\"" + oClientInfo.sWebPageRoot + "/images/button/" + sImgPath + "\" class=\"InfoBarIco\" >";
                osHTML.bAppend("<div id='infoBarCrmEvents'>");
        foreach (KeyValuePair<int, List<string>> kvpBirthday in dicEmployeeBirthdays)
        {
          // Employee entry ids come from the display text with spaces removed; contact entry ids
          // below use the birth date text.
          osHTML.bAppend(string.Format("<div id='infoBarBirthday_{0}' class='InfoBarTasks'>", System.Web.HttpUtility.HtmlEncode(kvpBirthday.Value[1].Replace(" ", ""))));
          osHTML.bAppend(string.Format("<div id='taskIco_{0}' style=\"display:inline; margin-right:3px;\">", ""));
          osHTML.bAppend(sImgSrc);
          osHTML.bAppend("</div>");
          osHTML.bAppend(System.Web.HttpUtility.HtmlEncode(kvpBirthday.Value[1]));
          osHTML.bAppend("</div>");
        }
        osHTML.bAppend("</div>");
      }
      if (dicContactBirthdays.Count > 0)
      {
                sImgPath = "calBirthday.png";
                sImgSrc = "<img src=\"" + oClientInfo.sWebPageRoot + "/images/button/" + sImgPath + "\" class=\"InfoBarIco\" >";
                osHTML.bAppend("<div id='infoBarCrmEvents'>");
        foreach (KeyValuePair<int, List<string>> kvpBirthday in dicContactBirthdays)
        {
          osHTML.bAppend(string.Format("<div id='infoBarBirthday_{0}' class='InfoBarTasks'>", System.Web.HttpUtility.HtmlEncode(kvpBirthday.Value[0])));
          osHTML.bAppend(string.Format("<div id='taskIco_{0}' style=\"display:inline; margin-right:3px;\">", ""));
          osHTML.bAppend(sImgSrc);
          osHTML.bAppend("</div>");
          osHTML.bAppend(System.Web.HttpUtility.HtmlEncode(kvpBirthday.Value[1]));
          osHTML.bAppend("</div>");
        }
        osHTML.bAppend("</div>");
      }
      // rsCrmEvents is read from its first row, and its cursor ends at EOF.
      if (rsCrmEvents.RecordCount > 0)
      {
                sImgPath = "calCRMEvent.png";
                sImgSrc = "<img src=\"" + oClientInfo.sWebPageRoot + "/images/button/" + sImgPath + "\" class=\"InfoBarIco\" >";
                osHTML.bAppend("<div id='infoBarCrmEvents'>");
        rsCrmEvents.MoveFirst();
        while (!rsCrmEvents.EOF)
        {
          string sDateFrom = rsCrmEvents["CRMEventDate"].dtValue.ToString("d/M");
          string sDateTo = rsCrmEvents["CRMEventDateTo"].dtValue.ToString("d/M");
          // Clicking a CRM event opens its edit form through gOpenEntityMethod with the event id.
          osHTML.bAppend(string.Format("<div id='infoBarCrmEvent_{0}' class='InfoBarTasks' onclick=\"gOpenEntityMethod('CRMEvents','Edit', {0});\">", rsCrmEvents["CRMEventID"].sValue));
          osHTML.bAppend(string.Format("<div id='taskIco_{0}' style=\"display:inline; margin-right:3px;\">", ""));
          osHTML.bAppend(sImgSrc);
          osHTML.bAppend("</div>");
          osHTML.bAppend(string.Format("{0}: {1} - {2}, {3}", System.Web.HttpUtility.HtmlEncode(rsCrmEvents["CRMEventName"].sValue), sDateFrom, sDateTo, System.Web.HttpUtility.HtmlEncode(rsCrmEvents["CRMEventCity"].sValue)));
          osHTML.bAppend("</div>");
          rsCrmEvents.MoveNext();
        }
        osHTML.bAppend("</div>");
      }
      // Example: with three tasks, all three are listed with their own click handlers.
      if (dicTasks.Count > 0 && dicTasks.Count < 4)
      {
                sImgPath = "calTask.png";
                sImgSrc = "<img src=\"" + oClientInfo.sWebPageRoot + "/images/button/" + sImgPath + "\" class=\"InfoBarIco\" >";
                foreach (KeyValuePair<int, List<string>> task in dicTasks)
        {
          lTaskID = task.Key;
          sTaskDesc = task.Value[0];
          sTaskDuetime = task.Value[2];
          sTaskOnClickEvent = "";
          lTaskType = DataTypeFunctions.glCInt(task.Value[3]);
          sTaskCommand = task.Value[4];
          sTaskOnClickEvent = SchedulerTools.msGetOnlickEventByTaskType(dicTasks, lTaskID, lTaskType, sTaskCommand);
          osHTML.bAppend(SchedulerTools.msBuildInfoBarDivTasks(lTaskID, sTaskOnClickEvent, sImgSrc, sTaskDuetime, sTaskDesc));
        }
      }
      else if (dicTasks.Count > 3)
      {
                // Example with five tasks: the first two in dictionary order are listed, and the
                // summary reads "+3" with the translated label. Clicking it calls
                // mOnTaskCountClick with sTimeSpanUpperLimit in double quotes.
                sImgPath = "calTask.png";
                sImgSrc = "<img src=\"" + oClientInfo.sWebPageRoot + "/images/button/" + sImgPath + "\" class=\"InfoBarIco\" >";
                int lListed = 0;
        foreach (KeyValuePair<int, List<string>> task in dicTasks)
        {
          if (lListed > 1)
            break;
          lTaskID = task.Key;
          sTaskDesc = task.Value[0];
          sTaskDuetime = task.Value[2];
          sTaskOnClickEvent = "";
          lTaskType = DataTypeFunctions.glCInt(task.Value[3]);
          sTaskCommand = task.Value[4];
          sTaskOnClickEvent = SchedulerTools.msGetOnlickEventByTaskType(dicTasks, lTaskID, lTaskType, sTaskCommand);
          osHTML.bAppend(SchedulerTools.msBuildInfoBarDivTasks(lTaskID, sTaskOnClickEvent, sImgSrc, sTaskDuetime, sTaskDesc));
          ++lListed;
        }
        osHTML.bAppend(string.Format("<div id='infoBarTask_{0}' class='InfoBarTasks' onclick='mOnTaskCountClick({0})'>", string.Format("\"{0}\"", sTimeSpanUpperLimit)));
        osHTML.bAppend(string.Format("<div id='taskIco_{0}' style=\"display:inline; margin-right:3px;\">", ""));
        osHTML.bAppend(sImgSrc);
        osHTML.bAppend("</div>");
        osHTML.bAppend(string.Format("+{0} {1}", dicTasks.Count - 2, Dictionary.gsTranslate(oClientInfo, "Aufgaben")));
        osHTML.bAppend("</div>");
      }
            sImgPath = "calEvent.png";
            sImgSrc = "<img src=\"" + oClientInfo.sWebPageRoot + "/images/button/" + sImgPath + "\" class=\"InfoBarIco\" >";
            // Without events the bar ends after the tasks, and no events container is written.
            if (lstEvents.Count == 0)
        return osHTML.sString;
      osHTML.bAppend(string.Format("<div id='infoBarEvents' class='infoBarEvents'>", Array.Empty<object>()));
      // Each event is rendered by SchedulerMonth.gBuildAppointmentDiv with the event icon.
      foreach (Appointment aEvent in lstEvents)
        osHTML.bAppend(SchedulerMonth.gBuildAppointmentDiv(oClientInfo, aEvent, sImgSrc, false, false));
      osHTML.bAppend("</div>");
      return osHTML.sString;
    }

    /// <summary>
    /// Builds the week info bar. For day numbers 1 to lDayCount, mapped to Monday through Sunday,
    /// it filters birthdays, CRM events, events and tasks to that day and wraps the
    /// gBuildInfoBarDiv output in a div lDivWith - 1 px wide. dicWeekTimeSpan needs an entry for
    /// each of those days, and item 4 of each entry is the short date, as gGetTimeSpan builds it.
    /// Example: lDayCount 5 renders Monday to Friday only.
    /// </summary>
    public static string gBuildInfoBarDivForWeekVeiw(
      ClientInfo oClientInfo,
      List<Appointment> lstEvents,
      Recordset rsTasksWeek,
      Recordset rsCrmEvents,
      Dictionary<int, List<string>> dicEmployeeBirthdays,
      Dictionary<int, List<string>> dicContactBirthdays,
      Dictionary<DayOfWeek, List<string>> dicWeekTimeSpan,
      int lDayCount,
      int lDivWith)
    {
      // Tasks are read from the recordset that grsCopyRecordset returns. Its cursor is reset
      // before each day, because mGetDicOfTasksByRecordset reads to EOF.
      Recordset rsTasksForWeek = DataTools.grsCopyRecordset(rsTasksWeek);
      Recordset rsCrmEventsForDay = new Recordset();
      Dictionary<int, List<string>> dicEmployeeBirthdaysForDay = new Dictionary<int, List<string>>();
      Dictionary<int, List<string>> dicContactBirthdaysForDay = new Dictionary<int, List<string>>();
      --lDivWith;
      FastString osHTML = new FastString();
      osHTML.bAppend("<div id='infoBarWeek' class='InfoBarWeek'>");
            for (int lDay = 1; lDay <= lDayCount; ++lDay)
            {
                switch (lDay)
                {
                    case 1:
                        dicEmployeeBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicEmployeeBirthdays, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Monday][4]));
                        dicContactBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicContactBirthdays, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Monday][4]));
                        rsCrmEventsForDay = SchedulerTools.gGetCrmEventsByDay(oClientInfo, rsCrmEvents, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Monday][4]));
                        // Events are picked by weekDay through the sFindAppointmentsFor
                        // predicates; the Sunday predicate accepts 7 or 0.
                        List<Appointment> lstMondayEvents = lstEvents.FindAll(new Predicate<Appointment>(SchedulerTools.sFindAppointmentsForMonday));
                        Dictionary<int, List<string>> dicMondayTasks = new Dictionary<int, List<string>>();
                        // rsTasksWeek.RecordCount decides whether tasks are read at all; for an
                        // empty week each day's task dictionary stays empty.
                        if (rsTasksWeek.RecordCount != 0)
                        {
                            rsTasksForWeek.MoveFirst();
                            dicMondayTasks = SchedulerTools.mGetDicOfTasksByRecordset(rsTasksForWeek, DayOfWeek.Monday);
                        }
                        osHTML.bAppend(string.Format("<div id='infoBarWeekMonday' class='InfoBarWeekDay' style='width:{0}px'>", lDivWith));
                        // The last argument is item 1, the due date text, of the first task in
                        // dictionary order, or an empty string without tasks. gBuildInfoBarDiv
                        // passes it to mOnTaskCountClick.
                        osHTML.bAppend(SchedulerTools.gBuildInfoBarDiv(oClientInfo, dicMondayTasks, lstMondayEvents, rsCrmEventsForDay, dicEmployeeBirthdaysForDay, dicContactBirthdaysForDay, dicMondayTasks.Count != 0 ? dicMondayTasks[dicMondayTasks.First<KeyValuePair<int, List<string>>>().Key][1] : ""));
                        osHTML.bAppend("</div>");
                        break;
                    case 2:
                        dicEmployeeBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicEmployeeBirthdays, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Tuesday][4]));
                        dicContactBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicContactBirthdays, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Tuesday][4]));
                        rsCrmEventsForDay = SchedulerTools.gGetCrmEventsByDay(oClientInfo, rsCrmEvents, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Tuesday][4]));
                        List<Appointment> lstTuesdayEvents = lstEvents.FindAll(new Predicate<Appointment>(SchedulerTools.sFindAppointmentsForTuesday));
                        Dictionary<int, List<string>> dicTuesdayTasks = new Dictionary<int, List<string>>();
                        if (rsTasksWeek.RecordCount != 0)
                        {
                            rsTasksForWeek.MoveFirst();
                            dicTuesdayTasks = SchedulerTools.mGetDicOfTasksByRecordset(rsTasksForWeek, DayOfWeek.Tuesday);
                        }
                        osHTML.bAppend(string.Format("<div id='infoBarWeekTuesday' class='InfoBarWeekDay' style='width:{0}px'>", lDivWith));
                        osHTML.bAppend(SchedulerTools.gBuildInfoBarDiv(oClientInfo, dicTuesdayTasks, lstTuesdayEvents, rsCrmEventsForDay, dicEmployeeBirthdaysForDay, dicContactBirthdaysForDay, dicTuesdayTasks.Count != 0 ? dicTuesdayTasks[dicTuesdayTasks.First<KeyValuePair<int, List<string>>>().Key][1] : ""));
                        osHTML.bAppend("</div>");
                        break;
                    case 3:
                        dicEmployeeBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicEmployeeBirthdays, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Wednesday][4]));
                        dicContactBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicContactBirthdays, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Wednesday][4]));
                        rsCrmEventsForDay = SchedulerTools.gGetCrmEventsByDay(oClientInfo, rsCrmEvents, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Wednesday][4]));
                        List<Appointment> lstWednesdayEvents = lstEvents.FindAll(new Predicate<Appointment>(SchedulerTools.sFindAppointmentsForWednesday));
                        Dictionary<int, List<string>> dicWednesdayTasks = new Dictionary<int, List<string>>();
                        if (rsTasksWeek.RecordCount != 0)
                        {
                            rsTasksForWeek.MoveFirst();
                            dicWednesdayTasks = SchedulerTools.mGetDicOfTasksByRecordset(rsTasksForWeek, DayOfWeek.Wednesday);
                        }
                        osHTML.bAppend(string.Format("<div id='infoBarWeekWednesday' class='InfoBarWeekDay' style='width:{0}px'>", lDivWith));
                        osHTML.bAppend(SchedulerTools.gBuildInfoBarDiv(oClientInfo, dicWednesdayTasks, lstWednesdayEvents, rsCrmEventsForDay, dicEmployeeBirthdaysForDay, dicContactBirthdaysForDay, dicWednesdayTasks.Count != 0 ? dicWednesdayTasks[dicWednesdayTasks.First<KeyValuePair<int, List<string>>>().Key][1] : ""));
                        osHTML.bAppend("</div>");
                        break;
                    case 4:
                        dicEmployeeBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicEmployeeBirthdays, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Thursday][4]));
                        dicContactBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicContactBirthdays, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Thursday][4]));
                        rsCrmEventsForDay = SchedulerTools.gGetCrmEventsByDay(oClientInfo, rsCrmEvents, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Thursday][4]));
                        List<Appointment> lstThursdayEvents = lstEvents.FindAll(new Predicate<Appointment>(SchedulerTools.sFindAppointmentsForThursday));
                        Dictionary<int, List<string>> dicThursdayTasks = new Dictionary<int, List<string>>();
                        if (rsTasksWeek.RecordCount != 0)
                        {
                            rsTasksForWeek.MoveFirst();
                            dicThursdayTasks = SchedulerTools.mGetDicOfTasksByRecordset(rsTasksForWeek, DayOfWeek.Thursday);
                        }
                        osHTML.bAppend(string.Format("<div id='infoBarWeekThursday' class='InfoBarWeekDay' style='width:{0}px'>", lDivWith));
                        osHTML.bAppend(SchedulerTools.gBuildInfoBarDiv(oClientInfo, dicThursdayTasks, lstThursdayEvents, rsCrmEventsForDay, dicEmployeeBirthdaysForDay, dicContactBirthdaysForDay, dicThursdayTasks.Count != 0 ? dicThursdayTasks[dicThursdayTasks.First<KeyValuePair<int, List<string>>>().Key][1] : ""));
                        osHTML.bAppend("</div>");
                        break;
                    case 5:
                        dicEmployeeBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicEmployeeBirthdays, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Friday][4]));
                        dicContactBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicContactBirthdays, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Friday][4]));
                        rsCrmEventsForDay = SchedulerTools.gGetCrmEventsByDay(oClientInfo, rsCrmEvents, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Friday][4]));
                        List<Appointment> lstFridayEvents = lstEvents.FindAll(new Predicate<Appointment>(SchedulerTools.sFindAppointmentsForFriday));
                        Dictionary<int, List<string>> dicFridayTasks = new Dictionary<int, List<string>>();
                        if (rsTasksWeek.RecordCount != 0)
                        {
                            rsTasksForWeek.MoveFirst();
                            dicFridayTasks = SchedulerTools.mGetDicOfTasksByRecordset(rsTasksForWeek, DayOfWeek.Friday);
                        }
                        osHTML.bAppend(string.Format("<div id='infoBarWeekFriday' class='InfoBarWeekDay' style='width:{0}px'>", lDivWith));
                        osHTML.bAppend(SchedulerTools.gBuildInfoBarDiv(oClientInfo, dicFridayTasks, lstFridayEvents, rsCrmEventsForDay, dicEmployeeBirthdaysForDay, dicContactBirthdaysForDay, dicFridayTasks.Count != 0 ? dicFridayTasks[dicFridayTasks.First<KeyValuePair<int, List<string>>>().Key][1] : ""));
                        osHTML.bAppend("</div>");
                        break;
                    case 6:
                        dicEmployeeBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicEmployeeBirthdays, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Saturday][4]));
                        dicContactBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicContactBirthdays, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Saturday][4]));
                        rsCrmEventsForDay = SchedulerTools.gGetCrmEventsByDay(oClientInfo, rsCrmEvents, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Saturday][4]));
                        List<Appointment> lstSaturdayEvents = lstEvents.FindAll(new Predicate<Appointment>(SchedulerTools.sFindAppointmentsForSaturday));
                        Dictionary<int, List<string>> dicSaturdayTasks = new Dictionary<int, List<string>>();
                        if (rsTasksWeek.RecordCount != 0)
                        {
                            rsTasksForWeek.MoveFirst();
                            dicSaturdayTasks = SchedulerTools.mGetDicOfTasksByRecordset(rsTasksForWeek, DayOfWeek.Saturday);
                        }
                        osHTML.bAppend(string.Format("<div id='infoBarWeekSaturday' class='InfoBarWeekDay' style='width:{0}px'>", lDivWith));
                        osHTML.bAppend(SchedulerTools.gBuildInfoBarDiv(oClientInfo, dicSaturdayTasks, lstSaturdayEvents, rsCrmEventsForDay, dicEmployeeBirthdaysForDay, dicContactBirthdaysForDay, dicSaturdayTasks.Count != 0 ? dicSaturdayTasks[dicSaturdayTasks.First<KeyValuePair<int, List<string>>>().Key][1] : ""));
                        osHTML.bAppend("</div>");
                        break;
                    case 7:
                        dicEmployeeBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicEmployeeBirthdays, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Sunday][4]));
                        dicContactBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicContactBirthdays, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Sunday][4]));
                        rsCrmEventsForDay = SchedulerTools.gGetCrmEventsByDay(oClientInfo, rsCrmEvents, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Sunday][4]));
                        List<Appointment> lstSundayEvents = lstEvents.FindAll(new Predicate<Appointment>(SchedulerTools.sFindAppointmentsForSunday));
                        Dictionary<int, List<string>> dicSundayTasks = new Dictionary<int, List<string>>();
                        if (rsTasksWeek.RecordCount != 0)
                        {
                            rsTasksForWeek.MoveFirst();
                            dicSundayTasks = SchedulerTools.mGetDicOfTasksByRecordset(rsTasksForWeek, DayOfWeek.Sunday);
                        }
                        osHTML.bAppend(string.Format("<div id='infoBarWeekSunday' class='InfoBarWeekDay' style='width:{0}px'>", lDivWith));
                        osHTML.bAppend(SchedulerTools.gBuildInfoBarDiv(oClientInfo, dicSundayTasks, lstSundayEvents, rsCrmEventsForDay, dicEmployeeBirthdaysForDay, dicContactBirthdaysForDay, dicSundayTasks.Count != 0 ? dicSundayTasks[dicSundayTasks.First<KeyValuePair<int, List<string>>>().Key][1] : ""));
                        osHTML.bAppend("</div>");
                        break;
                }
      }
      osHTML.bAppend("</div>");
      return osHTML.sString;
    }

    /// <summary>
    /// Print variant of the week info bar. Its second loop writes the same per-day divs as
    /// gBuildInfoBarDivForWeekVeiw, reusing the shared lstDayEvents and dicDayTasks variables
    /// across the cases.
    /// </summary>
    public static string gBuildInfoBarDivForWeekVeiwPrint(
      ClientInfo oClientInfo,
      List<Appointment> lstEvents,
      Recordset rsTasksWeek,
      Recordset rsCrmEvents,
      Dictionary<int, List<string>> dicEmployeeBirthdays,
      Dictionary<int, List<string>> dicContactBirthdays,
      Dictionary<DayOfWeek, List<string>> dicWeekTimeSpan,
      int lDayCount,
      int lDivWith)
    {
      Recordset rsTasksForWeek = DataTools.grsCopyRecordset(rsTasksWeek);
      Recordset rsCrmEventsForDay = new Recordset();
      Dictionary<int, List<string>> dicEmployeeBirthdaysForDay = new Dictionary<int, List<string>>();
      Dictionary<int, List<string>> dicContactBirthdaysForDay = new Dictionary<int, List<string>>();
      --lDivWith;
      FastString osHTML = new FastString();
      using (Dictionary<DayOfWeek, List<string>>.KeyCollection.Enumerator enumerator = dicWeekTimeSpan.Keys.GetEnumerator())
      {
        // For each key this pass computes the day's birthdays, CRM events and events and calls
        // mGetDicOfTasksByRecordset, which leaves rsTasksForWeek at EOF. The MoveFirst calls in
        // the second loop reset the cursor.
        while (enumerator.MoveNext())
        {
          DayOfWeek oDayOfWeek = enumerator.Current;
          dicEmployeeBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicEmployeeBirthdays, DateTime.Parse(dicWeekTimeSpan[oDayOfWeek][4]));
          dicContactBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicContactBirthdays, DateTime.Parse(dicWeekTimeSpan[oDayOfWeek][4]));
          rsCrmEventsForDay = SchedulerTools.gGetCrmEventsByDay(oClientInfo, rsCrmEvents, DateTime.Parse(dicWeekTimeSpan[oDayOfWeek][4]));
          IEnumerable<Appointment> oDayEvents = lstEvents.Where<Appointment>(a => a.weekDay == (int) oDayOfWeek);
          List<Appointment> lstAppointmentsForWeek = null;
          if (oDayEvents != null)
            lstAppointmentsForWeek = oDayEvents.ToList<Appointment>();
          SchedulerTools.mGetDicOfTasksByRecordset(rsTasksForWeek, oDayOfWeek);
        }
      }
            List<Appointment> lstDayEvents;
      // Day numbers 1 to lDayCount map to Monday through Sunday, as in the screen variant.
      for (int lDay = 1; lDay <= lDayCount; ++lDay)
      {
        Dictionary<int, List<string>> dicDayTasks;
        switch (lDay)
        {
          case 1:
            dicEmployeeBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicEmployeeBirthdays, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Monday][4]));
            dicContactBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicContactBirthdays, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Monday][4]));
            rsCrmEventsForDay = SchedulerTools.gGetCrmEventsByDay(oClientInfo, rsCrmEvents, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Monday][4]));
            lstDayEvents = lstEvents.FindAll(new Predicate<Appointment>(SchedulerTools.sFindAppointmentsForMonday));
            dicDayTasks = new Dictionary<int, List<string>>();
            if (rsTasksWeek.RecordCount != 0)
            {
              rsTasksForWeek.MoveFirst();
              dicDayTasks = SchedulerTools.mGetDicOfTasksByRecordset(rsTasksForWeek, DayOfWeek.Monday);
            }
            osHTML.bAppend(string.Format("<div id='infoBarWeekMonday' class='InfoBarWeekDay' style='width:{0}px'>", lDivWith));
            osHTML.bAppend(SchedulerTools.gBuildInfoBarDiv(oClientInfo, dicDayTasks, lstDayEvents, rsCrmEventsForDay, dicEmployeeBirthdaysForDay, dicContactBirthdaysForDay, dicDayTasks.Count != 0 ? dicDayTasks[dicDayTasks.First<KeyValuePair<int, List<string>>>().Key][1] : ""));
            osHTML.bAppend("</div>");
            break;
          case 2:
            dicEmployeeBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicEmployeeBirthdays, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Tuesday][4]));
            dicContactBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicContactBirthdays, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Tuesday][4]));
            rsCrmEventsForDay = SchedulerTools.gGetCrmEventsByDay(oClientInfo, rsCrmEvents, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Tuesday][4]));
            lstDayEvents = lstEvents.FindAll(new Predicate<Appointment>(SchedulerTools.sFindAppointmentsForTuesday));
            dicDayTasks = new Dictionary<int, List<string>>();
            if (rsTasksWeek.RecordCount != 0)
            {
              rsTasksForWeek.MoveFirst();
              dicDayTasks = SchedulerTools.mGetDicOfTasksByRecordset(rsTasksForWeek, DayOfWeek.Tuesday);
            }
            osHTML.bAppend(string.Format("<div id='infoBarWeekTuesday' class='InfoBarWeekDay' style='width:{0}px'>", lDivWith));
            osHTML.bAppend(SchedulerTools.gBuildInfoBarDiv(oClientInfo, dicDayTasks, lstDayEvents, rsCrmEventsForDay, dicEmployeeBirthdaysForDay, dicContactBirthdaysForDay, dicDayTasks.Count != 0 ? dicDayTasks[dicDayTasks.First<KeyValuePair<int, List<string>>>().Key][1] : ""));
            osHTML.bAppend("</div>");
            break;
          case 3:
            dicEmployeeBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicEmployeeBirthdays, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Wednesday][4]));
            dicContactBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicContactBirthdays, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Wednesday][4]));
            rsCrmEventsForDay = SchedulerTools.gGetCrmEventsByDay(oClientInfo, rsCrmEvents, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Wednesday][4]));
            lstDayEvents = lstEvents.FindAll(new Predicate<Appointment>(SchedulerTools.sFindAppointmentsForWednesday));
            dicDayTasks = new Dictionary<int, List<string>>();
            if (rsTasksWeek.RecordCount != 0)
            {
              rsTasksForWeek.MoveFirst();
              dicDayTasks = SchedulerTools.mGetDicOfTasksByRecordset(rsTasksForWeek, DayOfWeek.Wednesday);
            }
            osHTML.bAppend(string.Format("<div id='infoBarWeekWednesday' class='InfoBarWeekDay' style='width:{0}px'>", lDivWith));
            osHTML.bAppend(SchedulerTools.gBuildInfoBarDiv(oClientInfo, dicDayTasks, lstDayEvents, rsCrmEventsForDay, dicEmployeeBirthdaysForDay, dicContactBirthdaysForDay, dicDayTasks.Count != 0 ? dicDayTasks[dicDayTasks.First<KeyValuePair<int, List<string>>>().Key][1] : ""));
            osHTML.bAppend("</div>");
            break;
          case 4:
            dicEmployeeBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicEmployeeBirthdays, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Thursday][4]));
            dicContactBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicContactBirthdays, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Thursday][4]));
            rsCrmEventsForDay = SchedulerTools.gGetCrmEventsByDay(oClientInfo, rsCrmEvents, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Thursday][4]));
            lstDayEvents = lstEvents.FindAll(new Predicate<Appointment>(SchedulerTools.sFindAppointmentsForThursday));
            dicDayTasks = new Dictionary<int, List<string>>();
            if (rsTasksWeek.RecordCount != 0)
            {
              rsTasksForWeek.MoveFirst();
              dicDayTasks = SchedulerTools.mGetDicOfTasksByRecordset(rsTasksForWeek, DayOfWeek.Thursday);
            }
            osHTML.bAppend(string.Format("<div id='infoBarWeekThursday' class='InfoBarWeekDay' style='width:{0}px'>", lDivWith));
            osHTML.bAppend(SchedulerTools.gBuildInfoBarDiv(oClientInfo, dicDayTasks, lstDayEvents, rsCrmEventsForDay, dicEmployeeBirthdaysForDay, dicContactBirthdaysForDay, dicDayTasks.Count != 0 ? dicDayTasks[dicDayTasks.First<KeyValuePair<int, List<string>>>().Key][1] : ""));
            osHTML.bAppend("</div>");
            break;
          case 5:
            dicEmployeeBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicEmployeeBirthdays, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Friday][4]));
            dicContactBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicContactBirthdays, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Friday][4]));
            rsCrmEventsForDay = SchedulerTools.gGetCrmEventsByDay(oClientInfo, rsCrmEvents, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Friday][4]));
            lstDayEvents = lstEvents.FindAll(new Predicate<Appointment>(SchedulerTools.sFindAppointmentsForFriday));
            dicDayTasks = new Dictionary<int, List<string>>();
            if (rsTasksWeek.RecordCount != 0)
            {
              rsTasksForWeek.MoveFirst();
              dicDayTasks = SchedulerTools.mGetDicOfTasksByRecordset(rsTasksForWeek, DayOfWeek.Friday);
            }
            osHTML.bAppend(string.Format("<div id='infoBarWeekFriday' class='InfoBarWeekDay' style='width:{0}px'>", lDivWith));
            osHTML.bAppend(SchedulerTools.gBuildInfoBarDiv(oClientInfo, dicDayTasks, lstDayEvents, rsCrmEventsForDay, dicEmployeeBirthdaysForDay, dicContactBirthdaysForDay, dicDayTasks.Count != 0 ? dicDayTasks[dicDayTasks.First<KeyValuePair<int, List<string>>>().Key][1] : ""));
            osHTML.bAppend("</div>");
            break;
          case 6:
            dicEmployeeBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicEmployeeBirthdays, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Saturday][4]));
            dicContactBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicContactBirthdays, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Saturday][4]));
            rsCrmEventsForDay = SchedulerTools.gGetCrmEventsByDay(oClientInfo, rsCrmEvents, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Saturday][4]));
            lstDayEvents = lstEvents.FindAll(new Predicate<Appointment>(SchedulerTools.sFindAppointmentsForSaturday));
            dicDayTasks = new Dictionary<int, List<string>>();
            if (rsTasksWeek.RecordCount != 0)
            {
              rsTasksForWeek.MoveFirst();
              dicDayTasks = SchedulerTools.mGetDicOfTasksByRecordset(rsTasksForWeek, DayOfWeek.Saturday);
            }
            osHTML.bAppend(string.Format("<div id='infoBarWeekSaturday' class='InfoBarWeekDay' style='width:{0}px'>", lDivWith));
            osHTML.bAppend(SchedulerTools.gBuildInfoBarDiv(oClientInfo, dicDayTasks, lstDayEvents, rsCrmEventsForDay, dicEmployeeBirthdaysForDay, dicContactBirthdaysForDay, dicDayTasks.Count != 0 ? dicDayTasks[dicDayTasks.First<KeyValuePair<int, List<string>>>().Key][1] : ""));
            osHTML.bAppend("</div>");
            break;
          case 7:
            dicEmployeeBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicEmployeeBirthdays, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Sunday][4]));
            dicContactBirthdaysForDay = SchedulerTools.mGetBirthdaysByDay(dicContactBirthdays, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Sunday][4]));
            rsCrmEventsForDay = SchedulerTools.gGetCrmEventsByDay(oClientInfo, rsCrmEvents, DateTime.Parse(dicWeekTimeSpan[DayOfWeek.Sunday][4]));
            lstDayEvents = lstEvents.FindAll(new Predicate<Appointment>(SchedulerTools.sFindAppointmentsForSunday));
            dicDayTasks = new Dictionary<int, List<string>>();
            if (rsTasksWeek.RecordCount != 0)
            {
              rsTasksForWeek.MoveFirst();
              dicDayTasks = SchedulerTools.mGetDicOfTasksByRecordset(rsTasksForWeek, DayOfWeek.Sunday);
            }
            osHTML.bAppend(string.Format("<div id='infoBarWeekSunday' class='InfoBarWeekDay' style='width:{0}px'>", lDivWith));
            osHTML.bAppend(SchedulerTools.gBuildInfoBarDiv(oClientInfo, dicDayTasks, lstDayEvents, rsCrmEventsForDay, dicEmployeeBirthdaysForDay, dicContactBirthdaysForDay, dicDayTasks.Count != 0 ? dicDayTasks[dicDayTasks.First<KeyValuePair<int, List<string>>>().Key][1] : ""));
            osHTML.bAppend("</div>");
            break;
        }
      }
      osHTML.bAppend("</div>");
      string sString = osHTML.sString;
      return osHTML.sString;
    }

    /// <summary>
    /// Builds the client click handler of an info-bar task from its type. Type 0 opens the task, 1
    /// opens a favorite by command, 2 opens an entity edit form from a command "entity;id", and 3
    /// calls mMakeAgreement with command parts 1 and 2 and the task id. Other types, and task id 0,
    /// give an empty string. Types 2 and 3 need at least two and three ';'-parts. Example: type 2
    /// with "Addresses;42" gives gOpenEntityMethod("Addresses",'Edit',"42");.
    /// </summary>
    public static string msGetOnlickEventByTaskType(
      Dictionary<int, List<string>> dicTasks,
      int lTaskID,
      int lTaskType,
      string sTaskCommand)
    {
      if (lTaskID == 0)
        return string.Empty;
      string sOnClick = string.Empty;
      string[] asCommandParts = new string[0];
      Array.Clear(asCommandParts, 0, asCommandParts.Length);
      switch (lTaskType)
      {
        case 0:
          sOnClick = string.Format("mOnTaskClick({0})", lTaskID);
          break;
        case 1:
          sOnClick = "mOpenFavorite('" + sTaskCommand + "');";
          break;
        case 2:
          asCommandParts = StringFunctions.Split(sTaskCommand, ";");
          sOnClick = "gOpenEntityMethod(\"" + asCommandParts[0] + "\",'Edit',\"" + asCommandParts[1] + "\");";
          break;
        case 3:
          asCommandParts = StringFunctions.Split(sTaskCommand, ";");
          sOnClick = "mMakeAgreement(\"" + asCommandParts[1] + "\",\"" + asCommandParts[2] + "\",\"" + DataTypeFunctions.gsCStr(lTaskID) + "\");";
          break;
      }
      return sOnClick;
    }

    /// <summary>
    /// Renders one task entry: the icon, then the due time and the HTML-encoded description, inside
    /// a div whose id carries the task id.
    /// </summary>
    public static string msBuildInfoBarDivTasks(
      int lTaskID,
      string sTaskOnclickEvent,
      string sImgSrc,
      string sTaskDuetime,
      string sTaskDesc)
    {
      FastString osHTML = new FastString();
      osHTML.bAppend(string.Format("<div id='infoBarTask_{0}' class='InfoBarTasks' onclick={1}>", lTaskID, sTaskOnclickEvent));
      osHTML.bAppend(string.Format("<div id='taskIco_{0}' style=\"display:inline; margin-right:3px;\">", lTaskID));
      osHTML.bAppend(sImgSrc);
      osHTML.bAppend("</div>");
      osHTML.bAppend(string.Format("{0} - {1}", sTaskDuetime, System.Web.HttpUtility.HtmlEncode(sTaskDesc)));
      osHTML.bAppend("</div>");
      return osHTML.sString;
    }

    /// <summary>
    /// Collects tasks whose due date falls on dDayOfWeek, reading from the current cursor position
    /// to EOF without resetting it, so callers call MoveFirst beforehand. Each value lists
    /// description, due date, due time, task type and command, keyed by TaskID; a repeated TaskID
    /// makes Dictionary.Add throw.
    /// </summary>
    public static Dictionary<int, List<string>> mGetDicOfTasksByRecordset(
      Recordset rsTasksForWeek,
      DayOfWeek dDayOfWeek)
    {
      Dictionary<int, List<string>> dicTasks = new Dictionary<int, List<string>>();
      while (!rsTasksForWeek.EOF)
      {
        if (rsTasksForWeek["TaskDueDate"].dtValue.DayOfWeek == dDayOfWeek)
        {
          List<string> lstTask = new List<string>();
          lstTask.Add(rsTasksForWeek["TaskDesc"].sValue);
          lstTask.Add(rsTasksForWeek["TaskDueDate"].dtValue.ToShortDateString());
          lstTask.Add(rsTasksForWeek["TaskDueDate"].dtValue.ToShortTimeString());
          lstTask.Add(rsTasksForWeek["TaskType"].sValue);
          lstTask.Add(rsTasksForWeek["TaskCommand"].sValue);
          dicTasks.Add(Convert.ToInt32(rsTasksForWeek["TaskID"].sValue), lstTask);
        }
        rsTasksForWeek.MoveNext();
      }
      return dicTasks;
    }

    /// <summary>
    /// Date overload: it resets the cursor itself, returns an empty dictionary for null, and
    /// matches only due dates equal to dtDay including the time. Example: a task due at 10:00 does
    /// not match a dtDay at midnight.
    /// </summary>
    public static Dictionary<int, List<string>> mGetDicOfTasksByRecordset(
      Recordset rsTasksForWeek,
      DateTime dtDay)
    {
      Dictionary<int, List<string>> dicTasks = new Dictionary<int, List<string>>();
      if (rsTasksForWeek != null)
      {
        rsTasksForWeek.MoveFirst();
        while (!rsTasksForWeek.EOF)
        {
          if (rsTasksForWeek["TaskDueDate"].dtValue == dtDay)
          {
            List<string> lstTask = new List<string>();
            lstTask.Add(rsTasksForWeek["TaskDesc"].sValue);
            lstTask.Add(rsTasksForWeek["TaskDueDate"].dtValue.ToShortDateString());
            lstTask.Add(rsTasksForWeek["TaskDueDate"].dtValue.ToShortTimeString());
            lstTask.Add(rsTasksForWeek["TaskType"].sValue);
            lstTask.Add(rsTasksForWeek["TaskCommand"].sValue);
            dicTasks.Add(Convert.ToInt32(rsTasksForWeek["TaskID"].sValue), lstTask);
          }
          rsTasksForWeek.MoveNext();
        }
      }
      return dicTasks;
    }

    /// <summary>
    /// Picks the birthdays whose stored date has the same day of month as dDate and rekeys them 0,
    /// 1, 2. Month and year are not compared, so the input comes from a range query such as
    /// gGetBirthdaysByDate. Example: in a week range, a birthday on the 5th matches the day whose
    /// date is the 5th.
    /// </summary>
    public static Dictionary<int, List<string>> mGetBirthdaysByDay(
      Dictionary<int, List<string>> dicBirthdays,
      DateTime dDate)
    {
      Dictionary<int, List<string>> dicBirthdaysForDay = new Dictionary<int, List<string>>();
      int lKey = 0;
      foreach (KeyValuePair<int, List<string>> kvpBirthday in dicBirthdays)
      {
        if (DateTime.Parse(kvpBirthday.Value[0]).Day == dDate.Day)
        {
          dicBirthdaysForDay.Add(lKey, kvpBirthday.Value);
          ++lKey;
        }
      }
      return dicBirthdaysForDay;
    }

    /// <summary>
    /// Returns the start and end of oDate's day as SQL literals, 00:00:00 and 23:59:59 (one second
    /// before the next midnight), followed by the long date text. lstTimeSpanForEnd refers to the
    /// same list, so all three items land in lstTimeSpan.
    /// </summary>
    public static List<string> gGetTimeSpanForToday(DateTime oDate)
    {
      List<string> lstTimeSpan = new List<string>();
      lstTimeSpan.Add(DataTools.gsDateTime2Sql(oDate.Date));
      List<string> lstTimeSpanForEnd = lstTimeSpan;
      DateTime dtNextDay = oDate.Date.AddDays(1.0);
      string sDayEnd = DataTools.gsDateTime2Sql(dtNextDay.AddSeconds(-1.0));
      lstTimeSpanForEnd.Add(sDayEnd);
      lstTimeSpan.Add(oDate.ToLongDateString());
      return lstTimeSpan;
    }

        /// <summary>
        /// Replaces the current culture's weekday and month names in a long date string with their
        /// translations. The string must parse with DateTime.Parse in the current culture, and the
        /// names replaced are those from DateTimeFormatInfo.CurrentInfo.
        /// </summary>
        public static string gsTranslateLongDateString(ClientInfo oClientInfo, string sLongDateString)
        {
            CultureInfo cultureInfo = CultureInfo.CurrentCulture;
            DayOfWeek dayOfWeek = DateTime.Parse(sLongDateString, cultureInfo).DayOfWeek;
            string dayName = DateTimeFormatInfo.CurrentInfo.GetDayName(dayOfWeek);
            string translatedDayName = Dictionary.gsTranslate(oClientInfo, dayName);
            int month = DateTime.Parse(sLongDateString, cultureInfo).Month;
            string monthName = DateTimeFormatInfo.CurrentInfo.GetMonthName(month);
            string translatedMonthName = Dictionary.gsTranslate(oClientInfo, monthName);
            sLongDateString = sLongDateString.Replace(dayName, translatedDayName);
            sLongDateString = sLongDateString.Replace(monthName, translatedMonthName);
            return sLongDateString;
        }

        /// <summary>
        /// For each day the scale shows, builds a list of five strings: start and end of the day as
        /// SQL literals, the day name, the month name of oDay, and the short date, keyed by
        /// DayOfWeek. Day, planningDay and month scales give only oDay. workWeek gives Monday to
        /// Friday, and week or planning give Monday to Sunday of oDay's week. Any other scale gives
        /// an empty dictionary.
        /// </summary>
        public static Dictionary<DayOfWeek, List<string>> gGetTimeSpan(
      DateTime oDay,
      CultureInfo oCultureInfo,
      string sScale)
    {
      DayOfWeek[] aScaleDays;
      switch (sScale)
      {
        case "day":
        case "planningDay":
          aScaleDays = new DayOfWeek[1]
          {
            oDay.DayOfWeek
          };
          break;
        case "workWeek":
          aScaleDays = new DayOfWeek[5]
          {
            DayOfWeek.Monday,
            DayOfWeek.Tuesday,
            DayOfWeek.Wednesday,
            DayOfWeek.Thursday,
            DayOfWeek.Friday
          };
          break;
        case "week":
        case "planning":
          aScaleDays = new DayOfWeek[7]
          {
            DayOfWeek.Monday,
            DayOfWeek.Tuesday,
            DayOfWeek.Wednesday,
            DayOfWeek.Thursday,
            DayOfWeek.Friday,
            DayOfWeek.Saturday,
            DayOfWeek.Sunday
          };
          break;
        case "month":
          aScaleDays = new DayOfWeek[1]
          {
            oDay.DayOfWeek
          };
          break;
        default:
          aScaleDays = new DayOfWeek[0];
          break;
      }
      Dictionary<DayOfWeek, List<string>> dicTimeSpan = new Dictionary<DayOfWeek, List<string>>();
      foreach (DayOfWeek oScaleDay in aScaleDays)
      {
        List<string> lstDaySpan = new List<string>();
        DayOfWeek oWeekDay = oScaleDay;
        // Sunday counts as 7 so the week runs Monday to Sunday. Example: for a Wednesday oDay (3),
        // Monday (1) gives AddDays(-2) and Sunday (7) gives AddDays(4). If oDay is itself a Sunday
        // (0), 7 is added first: Monday gives AddDays(-6) and Sunday AddDays(0).
        if (oWeekDay == DayOfWeek.Sunday)
          oWeekDay = (DayOfWeek) 7;
        DateTime dtDay;
        if (oDay.DayOfWeek == DayOfWeek.Sunday)
          dtDay = oDay.AddDays(((int)oDay.DayOfWeek - (int)oWeekDay + 7) * -1);
        else
          dtDay = oDay.AddDays(((int)oDay.DayOfWeek - (int)oWeekDay) * -1);
        lstDaySpan.Add(DataTools.gsDateTime2Sql(dtDay.Date));
        List<string> lstDaySpanForEnd = lstDaySpan;
        DateTime dtNextDay = dtDay.Date.AddDays(1.0);
        string sDayEnd = DataTools.gsDateTime2Sql(dtNextDay.AddSeconds(-1.0));
        lstDaySpanForEnd.Add(sDayEnd);
        // Sunday is turned back to 0 before it serves as the key and as the argument of
        // GetDayName.
        if (oWeekDay == (DayOfWeek) 7)
          oWeekDay = DayOfWeek.Sunday;
        lstDaySpan.Add(oCultureInfo.DateTimeFormat.GetDayName(oWeekDay));
        // The month name is taken from oDay, so in a week that crosses months every entry carries
        // oDay's month.
        lstDaySpan.Add(oCultureInfo.DateTimeFormat.GetMonthName(oDay.Month));
        List<string> lstDaySpanForDate = lstDaySpan;
        string sShortDate = dtDay.Date.ToShortDateString();
        lstDaySpanForDate.Add(sShortDate);
        dicTimeSpan.Add(oWeekDay, lstDaySpan);
      }
      return dicTimeSpan;
    }

        /// <summary>
        /// Builds the HTML popup of one appointment, loading it by lTaskID or, when that is 0, by
        /// lAllocationID. The query returns one row per allocated resource, with text columns cast
        /// so DISTINCT can compare them; the first row supplies the details and all rows supply the
        /// participant list. Returns an empty string when nothing is found. The calApptPopup_*
        /// preferences decide which parts appear, and private appointments seen by non-attendees
        /// show the permission object's private text instead of details.
        /// </summary>
        public static string gsBuildApptPopupHTML(
  ClientInfo oClientInfo,
  int lTaskID,
  int lAllocationID = 0)
        {
            bool privatePermissions = false;

            SchedulerPermissions schedulerPermissions = null;
            StringBuilder sbSQL = new StringBuilder();
            sbSQL.Append("SELECT DISTINCT ");
            sbSQL.Append("tsTasks.TaskID,AllocationID,CAST(tdResources.ResourceDesc as nvarchar(max)) AS ResourceDesc,tsTasks.AddressID,AllocationPlanID,");
            sbSQL.Append("CAST(TaskDesc as nvarchar(max)) AS TaskDesc, CAST(CreatorName as nvarchar(max)) AS CreatorName, TaskDate, TaskDueDate,");
            sbSQL.Append("CAST(TaskText as nvarchar(max)) AS TaskText, CAST(TaskLocation as nvarchar(max)) as TaskLocation,");
            sbSQL.Append("Importance,IsPrivate,AllocationReminderDate,AppointmentTypeDesc,ReminderDate,");
            sbSQL.Append("tsTasks.TaskCycle,SeriesEndDate,SeriesDayMode,SeriesDayCount,SeriesWeekCount,Monday,Tuesday,WednesDay,Thursday,Friday,Saturday,Sunday,");
            sbSQL.Append("SeriesMonthMode,SeriesMonthDayCount,SeriesMonthWeekID,SeriesMonthDayID,SeriesMonthCount,");
            sbSQL.Append("SeriesYearMode,SeriesYearDayCount,SeriesYearDayID,SeriesYearMonthID,SeriesYearWeekID");
            sbSQL.Append(" FROM tsTasks");
            sbSQL.Append(" RIGHT JOIN tdResourceAllocation ON tsTasks.ResourcePlanningID = tdResourceAllocation.AllocationPlanID");
            sbSQL.Append(" LEFT JOIN tdAppointmentTypes ON tsTasks.AppointmentTypeID = tdAppointmentTypes.AppointmentTypeID");
            sbSQL.Append(" LEFT JOIN tsTaskSeries ON tsTaskSeries.TaskID = tsTasks.TaskID");
            sbSQL.Append(" INNER JOIN tdResources ON tdResourceAllocation.ResourceID = tdResources.ResourceID WHERE ");
            if (lTaskID == 0)
            {
                sbSQL.Append("AllocationID=");
                sbSQL.Append(lAllocationID);
            }
            else
            {
                sbSQL.Append("tsTasks.TaskID=");
                sbSQL.Append(lTaskID);
            }
            Recordset rsAppointment = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sbSQL.ToString());

            if (rsAppointment.EOF)
                return string.Empty;
            // The popup counts as multi-day only when DateDiff with "d" returns more than 1. The
            // flag chooses the date layout and the clock icon.
            bool hasMultipleDays = DataTypeFunctions.DateDiff("d", rsAppointment["TaskDate"].dtValue, rsAppointment["TaskDueDate"].dtValue) > 1L;
            string sPictureSrc = null;
            int lAddressID = rsAppointment["AddressID"].lValue;
            // The picture is the main-picture document of the task's address. Without an address
            // or document, the default profile image is used.
            if (lAddressID > 0)
            {
                int lPictureDocumentID = DataMethods.glGetDBValue(oClientInfo, "r.DocumentID", "tdDocumentReferences r", "r.IsMainPicture=-1 AND r.ReferenceID=" + lAddressID.ToString(), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (lPictureDocumentID != 0)
                {
                    string contentType = "";
                    sPictureSrc = DocDocumentsT.gsGetDocumentLink(oClientInfo, false, lPictureDocumentID, false, "", ref contentType);
                }
            }
            if (string.IsNullOrEmpty(sPictureSrc))
                sPictureSrc = "../../../images/button/profile_male_150.png";
            // When the popup is loaded by allocation, the task id comes from the row. An
            // allocation without a task (id 0) gets no permission object and is never treated as
            // private.
            int lPermTaskID = lTaskID > 0 ? lTaskID : rsAppointment["TaskID"].lValue;
            if (lPermTaskID > 0)
            {
                schedulerPermissions = new SchedulerPermissions(oClientInfo, lPermTaskID);
                SchedulerPermissions oPerm = schedulerPermissions;
                // The permission object exists only when a task id is known, given or read from
                // the allocation row. The private text below is read from it.
                privatePermissions = oPerm.bIsPrivate && !oPerm.bIsAttendee;
            }
            FastString popupHTML = new FastString();

            // The double-click handler receives the allocation id from the row and is left out for
            // private appointments.
            popupHTML.bAppend(string.Format("<table id='apptPopup_{0}' class='apptPopupTable' height='100%' cellspacing='0' cellpadding='0' width='100%' " + DataTypeFunctions.gsCStr(BasicFunctions.IIf(privatePermissions, "", "onDblclick='onAppointmentClick({1})'")) + ">", lTaskID, rsAppointment["AllocationID"].sValue));
            popupHTML.bAppend("<tr id='tr00'>");
            if (User.glGetUserPreference(oClientInfo, "calApptPopup_Image", false, false, 0) != 0)
            {
                popupHTML.bAppend(string.Format("<td style='vertical-align: text-top;'><img id='apptPopupPic_{0}' src='{1}' class='apptPopupPic' width='75px'/></td>", lTaskID, sPictureSrc));
            }

            popupHTML.bAppend(string.Format("<td id='apptPopupInfo_{0}'>", lTaskID));
            popupHTML.bAppend(string.Format("<p>{0}</p>", privatePermissions ? schedulerPermissions.sPrivateAppointmentText : System.Web.HttpUtility.HtmlEncode(rsAppointment["TaskDesc"].sValue)));
            if (User.glGetUserPreference(oClientInfo, "calApptPopup_AppointmentType", false, false, 0) == -1)
                popupHTML.bAppend(string.Format("<p>{0}</p>", System.Web.HttpUtility.HtmlEncode(rsAppointment["AppointmentTypeDesc"].sValue)));
            // Multi-day: the start and end dates and times appear on separate lines, each
            // controlled by its own preference. Single day: one date and the time range, shown
            // only when calApptPopup_StartTime is set.
            if (hasMultipleDays)
            {
                popupHTML.bAppend(string.Format("<p>({0})</p>", Dictionary.gsTranslate(oClientInfo, "mehrtägig")));
                if (User.glGetUserPreference(oClientInfo, "calApptPopup_StartTime", false, false, 0) != 0)
                {
                    popupHTML.bAppend(string.Format("<p id='apptPopupDate_{0}' class='ApptPopup_p'><b>{1}</b></p>", lTaskID, rsAppointment["TaskDate"].dtValue.ToShortDateString()));
                    popupHTML.bAppend(string.Format("<p id='apptPopupTime_{0}' class='ApptPopup_p'><b>{1} {2}</b></p>", lTaskID, rsAppointment["TaskDate"].dtValue.ToShortTimeString(), Dictionary.gsTranslate(oClientInfo, "Uhr")));
                }
                if (User.glGetUserPreference(oClientInfo, "calApptPopup_EndTime", false, false, 0) != 0)
                {
                    popupHTML.bAppend("<p class='ApptPopup_p'>-</p>");
                    popupHTML.bAppend(string.Format("<p id='apptPopupDate_{0}' class='ApptPopup_p'><b>{1}</b></p>", lTaskID, rsAppointment["TaskDueDate"].dtValue.ToShortDateString()));
                    popupHTML.bAppend(string.Format("<p id='apptPopupTime_{0}' class='ApptPopup_p'><b>{1} {2}</b></p>", lTaskID, rsAppointment["TaskDueDate"].dtValue.ToShortTimeString(), Dictionary.gsTranslate(oClientInfo, "Uhr")));
                }
            }
            else if (User.glGetUserPreference(oClientInfo, "calApptPopup_StartTime", false, false, 0) != 0)
            {
                popupHTML.bAppend(string.Format("<p id='apptPopupDate_{0}' class='ApptPopup_p'><b>{1}</b></p>", lTaskID, rsAppointment["TaskDate"].dtValue.ToShortDateString()));
                popupHTML.bAppend(string.Format("<p id='apptPopupTime_{0}' class='ApptPopup_p'><b>{1} - {2} {3}</b></p>", lTaskID, rsAppointment["TaskDate"].dtValue.ToShortTimeString(), rsAppointment["TaskDueDate"].dtValue.ToShortTimeString(), Dictionary.gsTranslate(oClientInfo, "Uhr")));
            }
            // The series text appears when calApptPopup_CycleData is -1 and TaskCycle is not 0.
            // Cycle 1 shows the day interval, 2 the week interval and the marked weekdays, 4 the
            // month rule and 6 the year rule; each version ends with the series end date.
            if (User.glGetUserPreference(oClientInfo, "calApptPopup_CycleData", false, false, 0) == -1 && rsAppointment["TaskCycle"].lValue != 0L)
            {
                // AbbreviatedDayNames is Sunday-first (index 0). The translated asDayNames is
                // Monday-first, so ids 1 to 7 index it with - 1.
                string[] abbreviatedDayNames = oGetCultureInfo(oClientInfo).DateTimeFormat.AbbreviatedDayNames;
                string[] asDayNames = new string[7]
                {
          Dictionary.gsTranslate(oClientInfo, "Montag"),
          Dictionary.gsTranslate(oClientInfo, "Dienstag"),
          Dictionary.gsTranslate(oClientInfo, "Mittwoch"),
          Dictionary.gsTranslate(oClientInfo, "Donnerstag"),
          Dictionary.gsTranslate(oClientInfo, "Freitag"),
          Dictionary.gsTranslate(oClientInfo, "Samstag"),
          Dictionary.gsTranslate(oClientInfo, "Sonntag")
                };
                popupHTML.bAppend(string.Format("<p>{0}<br>", Dictionary.gsTranslate(oClientInfo, "Serie:")));
                if (rsAppointment["TaskCycle"].lValue == 1L)
                {
                    string sDayUnit = rsAppointment["SeriesDayMode"].lValue == 0L ? Dictionary.gsTranslate(oClientInfo, "Tage") : Dictionary.gsTranslate(oClientInfo, "Arbeitstage");
                    popupHTML.bAppend(string.Format("{0} {1} {2}<br>", Dictionary.gsTranslate(oClientInfo, "Alle"), rsAppointment["SeriesDayCount"].lValue, sDayUnit));
                }
                else if (rsAppointment["TaskCycle"].lValue == 2L)
                {
                    popupHTML.bAppend(string.Format("{0} {1} {2}<br>", Dictionary.gsTranslate(oClientInfo, "Alle"), rsAppointment["SeriesWeekCount"].lValue, Dictionary.gsTranslate(oClientInfo, "Woche(n)")));
                    string sWeekDays = "";
                    // Each weekday flag of -1 adds its abbreviated name, and the leading ", " is
                    // removed afterwards. Example: Monday and Friday give "Mon, Fri" for en-GB.
                    if (rsAppointment["Monday"].lValue == -1L)
                        sWeekDays = sWeekDays + ", " + abbreviatedDayNames[1];
                    if (rsAppointment["Tuesday"].lValue == -1L)
                        sWeekDays = sWeekDays + ", " + abbreviatedDayNames[2];
                    if (rsAppointment["WednesDay"].lValue == -1L)
                        sWeekDays = sWeekDays + ", " + abbreviatedDayNames[3];
                    if (rsAppointment["Thursday"].lValue == -1L)
                        sWeekDays = sWeekDays + ", " + abbreviatedDayNames[4];
                    if (rsAppointment["Friday"].lValue == -1L)
                        sWeekDays = sWeekDays + ", " + abbreviatedDayNames[5];
                    if (rsAppointment["Saturday"].lValue == -1L)
                        sWeekDays = sWeekDays + ", " + abbreviatedDayNames[6];
                    if (rsAppointment["Sunday"].lValue == -1L)
                        sWeekDays = sWeekDays + ", " + abbreviatedDayNames[0];
                    if (sWeekDays.StartsWith(", "))
                        sWeekDays = sWeekDays.Remove(0, 2);
                    popupHTML.bAppend(string.Format("{0}<br>", sWeekDays));
                }
                else if (rsAppointment["TaskCycle"].lValue == 4L)
                {
                    if (rsAppointment["SeriesMonthMode"].lValue == 1L)
                        popupHTML.bAppend(string.Format("{0} {1}. {2}<br>", Dictionary.gsTranslate(oClientInfo, "Am"), rsAppointment["SeriesMonthDayCount"].lValue, Dictionary.gsTranslate(oClientInfo, "Tag des Monats,")));
                    // SeriesMonthDayID and SeriesYearDayID must lie between 1 and 7 for the
                    // asDayNames lookup.
                    if (rsAppointment["SeriesMonthMode"].lValue == 2L)
                        popupHTML.bAppend(string.Format("{0} {1}. {2} {3}<br>", new object[4]
                        {
                  Dictionary.gsTranslate(oClientInfo, "An jedem"),
                  rsAppointment["SeriesMonthWeekID"].lValue,
                  asDayNames[rsAppointment["SeriesMonthDayID"].lValue - 1],
                  Dictionary.gsTranslate(oClientInfo, "des Monats") + ","
                        }));
                    popupHTML.bAppend(string.Format("{0} {1} {2}<br>", Dictionary.gsTranslate(oClientInfo, "alle"), rsAppointment["SeriesMonthCount"].lValue, Dictionary.gsTranslate(oClientInfo, "Monate")));
                }
                else if (rsAppointment["TaskCycle"].lValue == 6L)
                {
                    // The year in the DateTime is fixed, and only its month name in the current
                    // culture is used, so SeriesYearMonthID must be between 1 and 12.
                    if (rsAppointment["SeriesYearMode"].lValue == 1L)
                        popupHTML.bAppend(string.Format("{0} {1}. {2} {3}<br>", new object[4]
                        {
                  Dictionary.gsTranslate(oClientInfo, "Am"),
                  rsAppointment["SeriesYearDayCount"].lValue,
                  new DateTime(2015, rsAppointment["SeriesYearMonthID"].lValue, 1).ToString("MMMM", CultureInfo.CurrentCulture),
                  Dictionary.gsTranslate(oClientInfo, "des Jahres")
                        }));
                    if (rsAppointment["SeriesYearMode"].lValue == 2L)
                        popupHTML.bAppend(string.Format("{0} {1}. {2} {3} {4}<br>", new object[5]
                        {
                  Dictionary.gsTranslate(oClientInfo, "An jedem"),
                  rsAppointment["SeriesYearWeekID"].lValue,
                  asDayNames[rsAppointment["SeriesYearDayID"].lValue - 1],
                  Dictionary.gsTranslate(oClientInfo, "im"),
                  new DateTime(2015, rsAppointment["SeriesYearMonthID"].lValue, 1).ToString("MMMM", CultureInfo.CurrentCulture)
                        }));
                }
                popupHTML.bAppend(string.Format("{0} {1}</p>", Dictionary.gsTranslate(oClientInfo, "bis zum"), rsAppointment["SeriesEndDate"].dtValue.ToShortDateString()));
            }
            // The reminder block needs the preference at -1 and a non-empty ReminderDate.
            if (User.glGetUserPreference(oClientInfo, "calApptPopup_ReminderTime", false, false, 0) == -1 && dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(rsAppointment["ReminderDate"].sValue))
            {
                popupHTML.bAppend(string.Format("<p id='apptPopupReminderDate_{0}' class='ApptPopup_p'>{1}</p>", lTaskID, Dictionary.gsTranslate(oClientInfo, "Erinnern ab:")));
                popupHTML.bAppend(string.Format("<p id='apptPopupReminderDate_{0}' class='ApptPopup_p'>{1}</p>", lTaskID, rsAppointment["ReminderDate"].dtValue.ToShortDateString()));
                popupHTML.bAppend(string.Format("<p id='apptPopupReminderTime_{0}' class='ApptPopup_p'>{1} {2}</p>", lTaskID, rsAppointment["ReminderDate"].dtValue.ToShortTimeString(), Dictionary.gsTranslate(oClientInfo, "Uhr")));
            }
            if (User.glGetUserPreference(oClientInfo, "calApptPopup_Location", false, false, 0) != 0)
                popupHTML.bAppend(string.Format("<p id='apptPopupLocation_{0}'>{1}</p>", lTaskID, privatePermissions ? schedulerPermissions.sPrivateAppointmentText : System.Web.HttpUtility.HtmlEncode(rsAppointment["TaskLocation"].sValue)));

            popupHTML.bAppend("</td>");
            popupHTML.bAppend("<td id='closeApptPopup' style='vertical-align: top;' class='CloseApptPopup' onclick='closeApptPopup(event)'>");
            popupHTML.bAppend("<img id='closeApptPopupIco' src='../../../images/button/ClosePopup_16x16.png' width='10px'/>");
            popupHTML.bAppend("</td>");
            popupHTML.bAppend("</tr>");
            string sIcons = string.Empty;
            if (User.glGetUserPreference(oClientInfo, "calApptPopup_Symbols", false, false, 0) != 0)
            {
                // Importance 1 shows a down arrow and 2 an exclamation mark; any other value shows
                // no importance icon.
                switch (rsAppointment["Importance"].lValue)
                {
                    case 1:
                        sIcons = sIcons + "<img src=\"" + oClientInfo.sWebPageRoot + "/images/priority_arrow_down.gif\" class=\"InfoBarIco\">";
                        break;
                    case 2:
                        sIcons = sIcons + "<img src=\"" + oClientInfo.sWebPageRoot + "/images/exclamation_mark.gif\" class=\"InfoBarIco\">";
                        break;
                }
                if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(rsAppointment["AllocationReminderDate"].sValue))
                    sIcons = sIcons + "<img src=\"" + oClientInfo.sWebPageRoot + "/images/remind.gif\" class=\"InfoBarIco\">";
                if (rsAppointment["IsPrivate"].lValue == -1L)
                    sIcons = sIcons + "<img src=\"" + oClientInfo.sWebPageRoot + "/images/isPrivate.gif\" class=\"InfoBarIco\">";
                if (hasMultipleDays)
                    sIcons = sIcons + "<img src=\"" + oClientInfo.sWebPageRoot + "/images/clock.gif\" class=\"InfoBarIco\">";
            }
            // Each change of ResourceDesc from the previous row adds a participant, so identical
            // names on consecutive rows count once. This loop walks rsAppointment to EOF, so it
            // has to stay after every read of the first row. The icons row is appended only in
            // this branch, so with participants turned off no icons are shown.
            if (User.glGetUserPreference(oClientInfo, "calApptPopup_Participants", false, false, 0) != 0)
            {
                string sLastResource = string.Empty;
                string sParticipants = string.Empty;
                int lParticipantCount = 0;
                if (!privatePermissions)
                {
                    while (!rsAppointment.EOF)
                    {
                        if (sLastResource != rsAppointment["ResourceDesc"].sValue)
                        {
                            ++lParticipantCount;
                            sLastResource = rsAppointment["ResourceDesc"].sValue;
                            sParticipants = sParticipants + string.Format("<li>{0}</li>", System.Web.HttpUtility.HtmlEncode(sLastResource));
                        }
                        rsAppointment.MoveNext();
                    }
                }
                else
                    sParticipants = schedulerPermissions.sPrivateAppointmentText;
                // More than one participant adds the two-persons icon.
                if (lParticipantCount > 1)
                    sIcons = sIcons + "<img src=\"" + oClientInfo.sWebPageRoot + "/images/twoPersons.gif\" class=\"InfoBarIco\">";
                if (!string.IsNullOrEmpty(sIcons))
                {
                    popupHTML.bAppend("<tr style=\"margin-bottom:2px;margin-top:2px;\">");
                    popupHTML.bAppend("<td>");
                    popupHTML.bAppend("</td>");
                    popupHTML.bAppend("<td colspan='2'>");
                    popupHTML.bAppend(sIcons);
                    popupHTML.bAppend("</td></tr>");
                }
                popupHTML.bAppend(string.Format("<tr id='tr01'>", Array.Empty<object>()));
                popupHTML.bAppend(string.Format("<td id='apptPopupParticipant' colspan='2'>", Array.Empty<object>()));
                popupHTML.bAppend(string.Format("<hr>", Array.Empty<object>()));
                popupHTML.bAppend(string.Format("<p>{0}</p>", Dictionary.gsTranslate(oClientInfo, "Teilnehmer")));
                if (!string.IsNullOrEmpty(sParticipants))
                {
                    popupHTML.bAppend(string.Format("<ul style='list-style-type: circle'>", Array.Empty<object>()));
                    popupHTML.bAppend(sParticipants);
                    popupHTML.bAppend(string.Format("</ul>", Array.Empty<object>()));
                }
            }
            popupHTML.bAppend(string.Format("</tr>", Array.Empty<object>()));
            popupHTML.bAppend(string.Format("</td>", Array.Empty<object>()));
            popupHTML.bAppend(string.Format("</table>", Array.Empty<object>()));
            DynamicObject oParams = new DynamicObject();
            oParams.set_Prop("TaskID", lTaskID);
            oParams.set_Prop("AllocationID", lAllocationID);
            oParams.set_Prop("osHTML", popupHTML);
            // Handlers of Scheduler/AppointmentPopupHTML may replace osHTML; the FastString read
            // back is returned.
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Scheduler", "AppointmentPopupHTML", "", oParams);
            FastString osPopupHTML = (FastString)oParams.get_oProp("osHTML", null);
            return osPopupHTML.sString;
        }

        /// <summary>
        /// These predicates serve List.FindAll. weekDay runs from 1 for Monday to 7 for Sunday, as
        /// gBuildAppointmentObjects sets it.
        /// </summary>
        public static bool sFindAppointmentsForMonday(Appointment oAppointment)
    {
      return oAppointment.weekDay == 1;
    }

    public static bool sFindAppointmentsForTuesday(Appointment oAppointment)
    {
      return oAppointment.weekDay == 2;
    }

    public static bool sFindAppointmentsForWednesday(Appointment oAppointment)
    {
      return oAppointment.weekDay == 3;
    }

    public static bool sFindAppointmentsForThursday(Appointment oAppointment)
    {
      return oAppointment.weekDay == 4;
    }

    public static bool sFindAppointmentsForFriday(Appointment oAppointment)
    {
      return oAppointment.weekDay == 5;
    }

    public static bool sFindAppointmentsForSaturday(Appointment oAppointment)
    {
      return oAppointment.weekDay == 6;
    }

    /// <summary>
    /// Sunday accepts both 7 and 0; 0 is DayOfWeek.Sunday's own value.
    /// </summary>
    public static bool sFindAppointmentsForSunday(Appointment oAppointment)
    {
      if (oAppointment.weekDay != 7)
        return oAppointment.weekDay == 0;
      return true;
    }

    /// <summary>
    /// Builds the header row of day names, one item for each dicWeekTimeSpan entry in key order,
    /// each lDivWidth px wide. Holidays found by gsGetHighDay get the high-day background color and
    /// their name after the day text; month views omit the text. Clicking an item calls
    /// onDaySlotClick with its short date.
    /// </summary>
    public static string sGetDayNamesRow(
      ClientInfo oClientInfo,
      int lDivWidth,
      int lAbsolutLeft,
      Dictionary<DayOfWeek, List<string>> dicWeekTimeSpan,
      string sViewType = "")
    {
      FastString osHTML = new FastString();
            string sDayFormat = "ddd, d.MM";
      string sHighDayStyle = "";
      string calendarHighDayColorCode = gsGetCalendarHighDayColorCode(oClientInfo);
      osHTML.bAppend(string.Format("<div id='dayNameRow_{0}' style='left:{2}px;' class='DayNameRow'>", "1", lDivWidth, lAbsolutLeft));
      foreach (DayOfWeek oDayOfWeek in dicWeekTimeSpan.Keys)
      {
        string sDayName = dicWeekTimeSpan[oDayOfWeek][2];
        // Item 1 is the end-of-day SQL literal. Inserting '-' at positions 5 and 8 and removing
        // the quotes turns it into text DateTime.Parse accepts, which depends on the format
        // gsDateTime2Sql produces.
        string sDate = dicWeekTimeSpan[oDayOfWeek][1].ToString().Insert(5, "-").Insert(8, "-").Replace("'", "");
        string sDayText = DateTime.Parse(sDate).ToString(sDayFormat, oGetCultureInfo(oClientInfo));
                // sHighDayStyle is set or cleared for every day, so no color carries over from one
                // day to the next.
                if (!string.IsNullOrWhiteSpace(ToolFunctions.gsGetHighDay(oClientInfo, DataTypeFunctions.gdtCDate(DateTime.Parse(sDate).ToShortDateString()))))
                    sHighDayStyle = "background-color: " + calendarHighDayColorCode + ";";
        else
          sHighDayStyle = "";
        osHTML.bAppend(string.Format("<div id='{0}' style='width: {1}px;" + sHighDayStyle + "' class='DayNameItem' onclick='onDaySlotClick(\"{2}\")' onmouseover='this.style.color={3}' onmouseout='this.style.color={4}'>", "DayNameItem_" + DateTime.Parse(sDate).ToShortDateString(), lDivWidth, DateTime.Parse(sDate).ToShortDateString(), "\"#a0d0ff\"", "\"\""));
        if (!(sViewType == "month"))
          osHTML.bAppend(string.Format("{0} {1}", sDayText, string.Format("{0}", ToolFunctions.gsGetHighDay(oClientInfo, DataTypeFunctions.gdtCDate(DateTime.Parse(sDate).ToShortDateString())))));
        osHTML.bAppend("</div>");
      }
      return osHTML.sString;
    }

    /// <summary>
    /// Builds the hour header of planning views: for each of lDayCount days, the hours from the
    /// start hour to the end hour inclusive. Every label except the last of a day is lDivWidth /
    /// (end - start) px wide; the last is auto. Example: 8 to 17 and 918 px give 10 labels per day,
    /// nine of them 102 px wide. Equal start and end hours make the division throw.
    /// </summary>
    public static string sGetHoursRow(
      ClientInfo oClientInfo,
      int lDivWidth,
      int lAbsolutLeft,
      int lDayCount,
      string sViewType = "")
    {
      FastString osHTML = new FastString();
      osHTML.bAppend(string.Format("<div id='dayNameRow_{0}' style='left:{2}px;' class='DayNameRow'>", "1", lDivWidth, lAbsolutLeft));
      int lDayNumber;
      int lHour;
      int lHourStart = User.glGetUserPreference(oClientInfo, "CalendarPlanningViewStartHour", false, false, 8);
      int lHourEnd = User.glGetUserPreference(oClientInfo, "CalendarPlanningViewEndHour", false, false, 17);
      int lHours = lHourEnd - lHourStart;
      int lLastDay = lDayCount - 1;
      lDayNumber = 0;
      while (lDayNumber <= lLastDay)
      {
        int lLastHour = lHourEnd;
        lHour = lHourStart;
        while (lHour <= lLastHour)
        {
          osHTML.bAppend(string.Format("<div id='{0}' style='text-align: left; width: {1};' class='DayNameItem'>", "DayNameItem_" + lDayNumber.ToString(), BasicFunctions.IIf(lHour == lHourEnd, "auto", ((lDivWidth / lHours).ToString() + "px"))));
          osHTML.bAppend(lHour.ToString("00"));
          osHTML.bAppend("</div>");
          ++lHour;
        }
        ++lDayNumber;
      }
      osHTML.bAppend("</div>");
      return osHTML.sString;
    }

        /// <summary>
        /// Maps the user's language code to a culture. "I" and "IT" both give it-IT, and unknown
        /// codes fall back to de-DE, the same as "D".
        /// </summary>
        public static CultureInfo oGetCultureInfo(ClientInfo oClientInfo)
        {
            switch (oClientInfo.oClientProperties.sCurrentLanguage)
            {
                case "D":
                    return new CultureInfo("de-DE");
                case "E":
                    return new CultureInfo("en-GB");
                case "I":
                    return new CultureInfo("it-IT");
                case "IT":
                    return new CultureInfo("it-IT");
                case "S":
                    return new CultureInfo("es-ES");
                case "RU":
                    return new CultureInfo("ru-RU");
                case "PL":
                    return new CultureInfo("pl-PL");
                case "F":
                    return new CultureInfo("fr-FR");
                case "CH":
                    return new CultureInfo("de-CH");
                case "NL":
                    return new CultureInfo("nl-NL");
                default:
                    return new CultureInfo("de-DE");
            }
        }

        /// <summary>
        /// Loads allocations for a 42-day month grid. dicDays needs keys 0 and 41, each holding the
        /// day as its first DateTime. The range runs from the start of day 0 to one second before
        /// the day after day 41. Resource id 0 is dropped, and an empty result makes
        /// gGetResourceAllocations use the current user's resource.
        /// </summary>
        public static Recordset oGetTasksMonth(
      ClientInfo oClientInfo,
      List<int> lstResourceIDs,
      Dictionary<int, List<DateTime>> dicDays)
    {
      string sDayStart = DataTools.gsDateTime2Sql(dicDays[0][0]);
      DateTime dtEnd = dicDays[41][0];
      dtEnd = dtEnd.AddDays(1.0);
      string sDayEnd = DataTools.gsDateTime2Sql(dtEnd.AddSeconds(-1.0));
      string sResourceID = string.Join<int>(",", lstResourceIDs.Where<int>(id => id != 0).ToArray<int>());
      return SchedulerTools.gGetResourceAllocations(oClientInfo, sDayStart, sDayEnd, sResourceID);
    }

    public static DateTime FirstDayOfMonth(DateTime sourceDate)
    {
      return new DateTime(sourceDate.Year, sourceDate.Month, 1);
    }

    public static DateTime LastDayOfMonth(DateTime sourceDate)
    {
      // The first of the next month minus one day is the month's last day, so month lengths and
      // leap years come from AddMonths.
      DateTime dtFirstDay = new DateTime(sourceDate.Year, sourceDate.Month, 1);
      return dtFirstDay.AddMonths(1).AddDays(-1.0);
    }

    /// <summary>
    /// Two null arrays are equal, and one null array is not. Otherwise the lengths must match and
    /// each pair of elements must be equal by Equals, checked in index order.
    /// </summary>
    public static bool bAreArraysEqual<T>(T[] a, T[] b)
    {
      if (a == null && b == null)
        return true;
      if (a == null || b == null || a.Length != b.Length)
        return false;
      for (int index = 0; index <= a.GetUpperBound(0); ++index)
      {
        if (!a[index].Equals(b[index]))
          return false;
      }
      return true;
    }

    /// <summary>
    /// Finds the resource whose Userinitials equals the current user name, with 0 passed as
    /// default. Callers such as the query methods then work with resource id 0 for a user who has
    /// no resource.
    /// </summary>
    internal static int mlGetResourceIDOfCurrentUser(ClientInfo oClientInfo)
    {
            return DataMethods.glGetDBValue(oClientInfo, "ResourceID", "tdResources", "Userinitials=" + dorrador.Sys.Data.Extensions.gs2Sql(oClientInfo.oClientProperties.sCurrentUser), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
    }

    /// <summary>
    /// Collects resource ids from the user's preferences named calCheckbox_&lt;id&gt; with value
    /// -1, taking the id from the text after the first underscore. An id is kept only when
    /// gbCheckItemPermission grants read-only access for item type 9500 and that id.
    /// </summary>
    public static List<int> gGetResourceIDs(ClientInfo oClientInfo)
    {
      List<int> lstResourceIDs = new List<int>();
      string sWhere = "Preference LIKE 'calCheckbox_%' AND PrefValue like '-1' AND UserName=" + dorrador.Sys.Data.Extensions.gs2Sql(oClientInfo.oClientProperties.sCurrentUser);
      Recordset rsPreferences = DataMethods.grsGetDBRecordset(oClientInfo, "Preference", "tsUserPreferences", sWhere, "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
      while (!rsPreferences.EOF)
      {
        string sPreference = rsPreferences["Preference"].sValue;
        int lID = DataTypeFunctions.glCInt(sPreference.Substring(sPreference.IndexOf("_") + 1));
        if (ItemApprovals.gbCheckItemPermission(oClientInfo, 9500, lID, Permissions.wfEnumPermissions.wfPermissionReadOnly, "", 0))
          lstResourceIDs.Add(lID);
        rsPreferences.MoveNext();
      }
      return lstResourceIDs;
    }
  }
}
