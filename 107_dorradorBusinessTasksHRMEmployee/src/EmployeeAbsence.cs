/*
 * Holds an employee ID with the start and end dates of one absence, exposed through plain get/set
 * properties over private fields and marked serializable so instances can be persisted or passed
 * between layers.
 */
using System;

namespace dorrador.BusinessTasks.HRMEmployeeAbsences
{
    [Serializable]
    public class EmployeeAbsence
    {
        private int _employeeID;
        private DateTime _startDate;
        private DateTime _endDate;

        public int employeeID
        {
            get { return _employeeID; }
            set { _employeeID = value; }
        }
        public DateTime startDate
        {
            get { return _startDate; }
            set { _startDate = value; }
        }
        public DateTime endDate
        {
            get { return _endDate; }
            set { _endDate = value; }
        }

    }
}
