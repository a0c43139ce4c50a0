namespace dorrador.FrontendApp.AspScheduler
{
    /// <summary>
    /// Workplace settings the calendar print reads (user preference WorkplaceCalendarPrintVariant).
    /// </summary>
    public class Workplace
    {
        public enum wfEnumWorkplaceCalendarPrintVariant
        {
            wfWPC_PRINT_NORMAL = 0,
            wfWPC_PRINT_COMPACT_VIEW = 1,
            wfWPC_PRINT_TIME_VIEW = 2
        }
    }
}
