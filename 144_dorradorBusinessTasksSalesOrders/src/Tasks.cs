/*
 * Creates a task record linked to one record of an entity. The short overload supplies today's
 * date, the current user as creator and no task team, then hands everything to the full overload.
 * The full overload fills a new Task business object and returns whatever glSave returns.
 */
using System;
using dorrador.Sys.Data;

namespace dorrador.Sys.Main
{
    /// <summary>
    /// Tasks (tsTasks) that the program creates for a user or a task team, linked to a record of
    /// an entity (EntityName, RecordID).
    /// </summary>
    public class Tasks
    {
        /// <summary>The new TaskID, 0 on failure.</summary>
        public static int glCreateEntityTask(ClientInfo oClientInfo, string sTaskDesc, string sUserName, string sEntityName, int lRecordID, string sTaskText)
        {
            // DateTime.Now carries the time of day, but the full overload keeps only its date
            // part.
            return glCreateEntityTask(oClientInfo, sTaskDesc, sUserName, sEntityName, lRecordID, sTaskText, DateTime.Now, oClientInfo.oClientProperties.sCurrentUser, 0);
        }

        public static int glCreateEntityTask(ClientInfo oClientInfo, string sTaskDesc, string sUserName, string sEntityName, int lRecordID, string sTaskText,
            DateTime dtTaskDate, string sCreatorName, int lTaskTeamID)
        {
            var oTask = new BusinessTasks.Base.General.Task();
            // gbNew is called first so the properties below are set on a new record and not on a
            // loaded one.
            oTask.gbNew(oClientInfo);
            oTask.oMember.set_Prop("TaskDesc", sTaskDesc);
            oTask.oMember.set_Prop("TaskText", sTaskText);
            oTask.oMember.set_Prop("UserName", sUserName);
            oTask.oMember.set_Prop("CreatorName", sCreatorName);
            // .Date drops the time, so 14:30 on a given day is stored as 00:00 of that day.
            oTask.oMember.set_Prop("TaskDate", dtTaskDate.Date);
            oTask.oMember.set_Prop("TaskTeam", lTaskTeamID);
            // Whatever the caller passes, the task type written here is Automatic.
            oTask.oMember.set_Prop("TaskType", (int)BusinessTasks.Base.General.enumTaskType.Automatic);
            oTask.oMember.set_Prop("EntityName", sEntityName);
            oTask.oMember.set_Prop("RecordID", lRecordID);
            return oTask.glSave(oClientInfo, false);
        }
    }
}
