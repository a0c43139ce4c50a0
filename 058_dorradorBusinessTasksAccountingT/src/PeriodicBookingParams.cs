/*
 * Carries booking period, group, date, process type, session ID and last session position ID as
 * public fields.
 */
namespace dorrador.BusinessTasks.Accounting.Tools
{
    public class PeriodicBookingParams
    {
        public int lBookingPeriod;
        public string sBookingGroup;
        public System.DateTime dtBookingDate;
        public int lProcessType;
        public int lSessionID;
        public int lLastSessionPosID;
    }
}
