using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.General
{
    /// <summary>
    /// A task or calendar appointment: one tsTasks row (oMember holds its columns by name) and its
    /// resources, booked as tdResourceAllocation rows (AllocationPlanID = the task's
    /// ResourcePlanningID, from TaskDate + TaskTimeFrom to TaskDueDate + TaskTimeTo).
    /// </summary>
    public class Appointment
    {
        public DynamicObject oMember = new DynamicObject();
        public AppointmentResources AppointmentResources = new AppointmentResources();
        private ClientInfo moClientInfo;

        /// <summary>
        /// Starts a new task of the current user, created now, due today.
        /// </summary>
        public bool gbNew(ClientInfo oClientInfo)
        {
            moClientInfo = oClientInfo;
            oMember = new DynamicObject();
            AppointmentResources.bClear();
            oMember.set_Prop("UserName", oClientInfo.oClientProperties.sCurrentUser);
            oMember.set_Prop("CreatorName", oClientInfo.oClientProperties.sCurrentUser);
            oMember.set_Prop("CreationDate", DateTime.Now);
            oMember.set_Prop("TaskDate", DateTime.Today);
            oMember.set_Prop("TaskDueDate", DateTime.Today);
            oMember.set_Prop("TaskDone", 0);
            return true;
        }

        /// <summary>
        /// Loads the task and its booked resources; false when there is no such task.
        /// </summary>
        public bool gbLoad(ClientInfo oClientInfo, int lTaskID)
        {
            moClientInfo = oClientInfo;
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", "tsTasks", "TaskID=@TaskID", new QueryParams("TaskID", lTaskID));
            if (rs.EOF) return false;
            DynamicObjectTools.gbInit(oMember, rs);
            AppointmentResources.bClear();
            int lPlanID = oMember.get_lProp("ResourcePlanningID", 0);
            if (lPlanID == 0) return true;
            rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "ResourceID", "tdResourceAllocation", "AllocationPlanID=@PlanID", new QueryParams("PlanID", lPlanID));
            while (!rs.EOF)
            {
                AppointmentResources.bAdd(new AppointmentResource { lResourceID = rs["ResourceID"].lValue }, -1);
                rs.MoveNext();
            }
            return true;
        }

        /// <summary>
        /// Deletes the loaded task and its resource bookings. The system event "Appointment" (a
        /// Task: "Task") / "Delete" goes before it with the TaskID and this object; a handler that
        /// cancels stops the delete.
        /// </summary>
        public bool gbDel()
        {
            int lTaskID = oMember.get_lProp("TaskID", 0);
            if (moClientInfo == null || lTaskID == 0) return false;
            string sMsg = "";
            if (!SysEvents.gbRaiseBeforeEventObject(moClientInfo, this is Task ? "Task" : "Appointment", "Delete", lTaskID.ToString(), this, ref sMsg))
            {
                if (sMsg != "") moClientInfo.oErrors.bAdd(0, sMsg);
                return false;
            }
            int lPlanID = oMember.get_lProp("ResourcePlanningID", 0);
            if (lPlanID != 0)
                DataMethods2.glDBDeletePQ(moClientInfo, "tdResourceAllocation", "AllocationPlanID=@PlanID", new QueryParams("PlanID", lPlanID));
            return DataMethods2.glDBDeletePQ(moClientInfo, "tsTasks", "TaskID=@TaskID", new QueryParams("TaskID", lTaskID)) == 1;
        }

        /// <summary>
        /// Inserts a new task or updates the loaded one, then books its resources anew. Returns
        /// the TaskID, 0 on failure. The callers pass false for both flags. The system events
        /// "Appointment" (a Task: "Task") / "Save" go before and after it, with the TaskID (0 before
        /// a new one is inserted) and this object; a before handler that cancels stops the save.
        /// </summary>
        public int glSave(ClientInfo oClientInfo, bool bCheckResources, bool bNotify)
        {
            moClientInfo = oClientInfo;
            string sPublisher = this is Task ? "Task" : "Appointment", sMsg = "";
            if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, sPublisher, "Save", oMember.get_lProp("TaskID", 0).ToString(), this, ref sMsg))
            {
                if (sMsg != "") oClientInfo.oErrors.bAdd(0, sMsg);
                return 0;
            }
            int lTaskID = oMember.get_lProp("TaskID", 0);
            bool bNew = lTaskID == 0;
            if (bNew)
            {
                lTaskID = RecordID.glGetNextRecordID(oClientInfo, "tsTasks");
                oMember.set_Prop("TaskID", lTaskID);
            }
            int lPlanID = oMember.get_lProp("ResourcePlanningID", 0);
            if (lPlanID == 0 && AppointmentResources.Count > 0) oMember.set_Prop("ResourcePlanningID", lPlanID = RecordID.glGetNextRecordID(oClientInfo, "tdResourcePlannings"));

            // The times of day are stored on day zero (1900-01-01), as a time alone goes into the timestamp column.
            foreach (string sTime in new[] { "TaskTimeFrom", "TaskTimeTo" })
                if (DataTypeFunctions.gbTime(oMember.get_sProp(sTime, ""), true))
                    oMember.set_Prop(sTime, new DateTime(1900, 1, 1) + oMember.get_dtTimeProp(sTime).TimeOfDay);

            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", "tsTasks", "TaskID=@TaskID", new QueryParams("TaskID", lTaskID));
            string sFields = "", sValues = "";
            if (bNew)
            {
                if (!DynamicObjectTools.gbBuildInsertExpression(oClientInfo, oMember, rs, "", ref sFields, ref sValues)) return 0;
                if (DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsTasks(" + sFields + ") VALUES(" + sValues + ")") != 1) return 0;
            }
            else
            {
                if (!DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oMember, rs, "TaskID", ref sFields)) return 0;
                if (!string.IsNullOrEmpty(sFields) && DataMethods2.glDBUpdatePQ(oClientInfo, "tsTasks", sFields, "TaskID=@TaskID", new QueryParams("TaskID", lTaskID)) != 1) return 0;
            }

            if (lPlanID != 0)
            {
                DataMethods2.glDBDeletePQ(oClientInfo, "tdResourceAllocation", "AllocationPlanID=@PlanID", new QueryParams("PlanID", lPlanID));
                DateTime dtFrom = oMember.get_dtProp("TaskDate").Date + oMember.get_dtTimeProp("TaskTimeFrom").TimeOfDay;
                DateTime dtTo = oMember.get_dtProp("TaskDueDate").Date + oMember.get_dtTimeProp("TaskTimeTo").TimeOfDay;
                foreach (AppointmentResource oResource in AppointmentResources)
                {
                    QueryParams oParams = new QueryParams("AllocationID", RecordID.glGetNextRecordID(oClientInfo, "tdResourceAllocation"));
                    oParams.AddParam("ResourceID", oResource.lResourceID);
                    oParams.AddParam("PlanID", lPlanID);
                    oParams.AddParamDateTime("AllocFrom", dtFrom);
                    oParams.AddParamDateTime("AllocTo", dtTo);
                    oParams.AddParam("AllocDesc", oResource.sAllocationDesc ?? oMember.get_sProp("TaskDesc", ""));
                    if (DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdResourceAllocation(AllocationID,ResourceID,AllocationPlanID,AllocFrom,AllocTo,AllocDesc) " +
                        "VALUES(@AllocationID,@ResourceID,@PlanID,@AllocFrom,@AllocTo,@AllocDesc)", oParams) != 1) return 0;
                }
            }
            SysEvents.gbRaiseAfterEventObject(oClientInfo, sPublisher, "Save", lTaskID.ToString(), this);
            return lTaskID;
        }
    }

    /// <summary>
    /// A resource (tdResources) booked for an appointment.
    /// </summary>
    public class AppointmentResource
    {
        public int lResourceID;
        public string sAllocationDesc;
    }

    public class AppointmentResources : List<AppointmentResource>
    {
        public bool bClear()
        {
            Clear();
            return true;
        }

        /// <summary>
        /// Adds the resource at lIndex, at the end for -1.
        /// </summary>
        public bool bAdd(AppointmentResource oResource, int lIndex)
        {
            if (lIndex < 0 || lIndex > Count) Add(oResource); else Insert(lIndex, oResource);
            return true;
        }
    }
}
