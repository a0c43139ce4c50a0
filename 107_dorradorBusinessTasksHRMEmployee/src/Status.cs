/*
 * Defines the states of an absence request; the last three names are aliases that share the values
 * of earlier members.
 */
#pragma warning disable CS1591
// ReSharper disable once CheckNamespace
namespace dorrador.BusinessTasks.HRMEmployeeAbsences
{
    public enum Status
    {
        Requested = 1,
        Approved = 2,
        Denied = 3,
        ReplacementRequested = 4,
        ApprovedByReplacement = 5,
        DeniedByReplacement = 6,
        Canceled = 7,
        ChanceRequested = 8,
        /// <summary>
        /// Aliases equal their targets, so printing the value may give either name.
        /// </summary>
        Decissioned = Approved,
        Declined = Denied,
        ChangeApprovalRequested = ReplacementRequested
    }
}
#pragma warning restore CS1591
