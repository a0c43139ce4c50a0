namespace dorrador.BusinessTasks.HRMEmployeeAbsences
{
    // Values the leave-request code compares with or stores, named as its callers name them.

    /// <summary>tdAbsenteeismTypes.SubstractFromTotal: -1 = the type uses up vacation days (vacation), 1 = it adds to them.</summary>
    public enum ExecuteVacationDaysEnum { Debit = -1, Plus = 1 }

    /// <summary>Change-log entity (tsChangeLogTables.EntityID) of the request logs: the Employees entity.</summary>
    public enum pmChangeLog { AbsenceRequest = 1300 }

    /// <summary>tdResourceAbsences.AbsenceTypeID of an absence booked from an approved leave request.</summary>
    public enum PlanAllocAbsenceType { EmployeeAbsence = 1 }
}
