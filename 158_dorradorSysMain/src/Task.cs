using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.General
{
    /// <summary>
    /// A tsTasks row as the callers name it: the same object as Appointment.
    /// </summary>
    public class Task : Appointment
    {
        public int glSave(dorrador.Sys.Data.ClientInfo oClientInfo, bool bCheckResources)
        {
            return glSave(oClientInfo, bCheckResources, false);
        }

        /// <summary>
        /// Marks the loaded task done (TaskDone -1) and saves it.
        /// </summary>
        public bool gbSetTaskDone(ClientInfo oClientInfo)
        {
            oMember.set_Prop("TaskDone", -1);
            return glSave(oClientInfo, false, false) != 0;
        }
    }

    /// <summary>
    /// tsTasks.TaskType: 2 for a task the program creates (a message with a command to open),
    /// 0 for a plain task that opens itself (no command).
    /// </summary>
    public enum enumTaskType
    {
        AbsenceNotification = 0,
        Automatic = 2
    }

    /// <summary>
    /// tsTasks.TaskState.
    /// </summary>
    public enum wfEnumTaskStates
    {
        NotStarted = 0
    }
}
