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

        /// <summary>
        /// Marks the task done (TaskDone -1) or not done (0) without saving it: the caller saves it with its other values.
        /// </summary>
        public bool gbSetTaskDone()
        {
            oMember.set_Prop("TaskDone", -1);
            return true;
        }

        public bool gbSetTaskNotDone()
        {
            oMember.set_Prop("TaskDone", 0);
            return true;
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
