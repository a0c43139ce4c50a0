namespace dorrador.BusinessTasks.Base.General
{
    /// <summary>
    /// A tsTasks row as the callers name it: the same object as Appointment.
    /// </summary>
    public class Task : Appointment
    {
    }

    /// <summary>
    /// tsTasks.TaskState.
    /// </summary>
    public enum wfEnumTaskStates
    {
        NotStarted = 0
    }
}
