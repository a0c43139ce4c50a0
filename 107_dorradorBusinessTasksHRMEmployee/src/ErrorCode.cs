namespace dorrador.BusinessTasks.HRMEmployeeAbsences
{
    /// <summary>
    /// Code/ID/Number of the error.
    /// </summary>
    public enum ErrorCode
    {
        /// <summary>
        /// Approval of the employee is absent.
        /// </summary>
        ApprovalEmployeeAbsent = 1
    }
}
