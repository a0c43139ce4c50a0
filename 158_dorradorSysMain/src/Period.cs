using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.Sys.Main
{
    /// <summary>
    /// Financial periods, numbered year * 1000 + period (2024005 = period 5 of 2024), kept in
    /// tdPeriods (Period, PeriodDesc, StartDate, EndDate, PeriodClosed, PeriodLocked).
    /// </summary>
    public class Period
    {
        /// <summary>
        /// First (bStart) or, by default, last day of the period; without a tdPeriods row the
        /// calendar month of the period number; no date for period 0 (no period).
        /// </summary>
        public static DateTime gdtPeriod2Date(ClientInfo oClientInfo, int lPeriod, bool bStart = false)
        {
            DateTime dtDate = DataMethods.gdtGetDBValuePQ(oClientInfo, bStart ? "StartDate" : "EndDate", "tdPeriods", "Period=@Period",
                new QueryParams("Period", lPeriod), DateTime.MinValue);
            if (dtDate != DateTime.MinValue || lPeriod < 1000) return dtDate;
            int lMonth = Math.Min(Math.Max(lPeriod % 1000, 1), 12);
            DateTime dtFirst = new DateTime(lPeriod / 1000, lMonth, 1);
            return bStart ? dtFirst : dtFirst.AddMonths(1).AddDays(-1);
        }

        /// <summary>
        /// The period whose dates hold dtDate; 0 when no period holds it.
        /// </summary>
        public static int glDate2Period(ClientInfo oClientInfo, DateTime dtDate)
        {
            return DataMethods.glGetDBValuePQ(oClientInfo, "MIN(Period)", "tdPeriods", "StartDate<=@Date AND EndDate>=@Date",
                new QueryParams("Date", dtDate.Date), 0);
        }

        public static bool gbPeriodClosed(ClientInfo oClientInfo, int lPeriod)
        {
            return DataMethods.gbGetDBValuePQ(oClientInfo, "PeriodClosed", "tdPeriods", "Period=@Period", new QueryParams("Period", lPeriod), false);
        }

        /// <summary>
        /// A locked period takes no more bookings; a closed period counts as locked.
        /// </summary>
        public static bool gbPeriodLocked(ClientInfo oClientInfo, int lPeriod)
        {
            return DataMethods.gbDBExistsPQ(oClientInfo, "Period", "tdPeriods", "Period=@Period AND (PeriodLocked<>0 OR PeriodClosed<>0)",
                new QueryParams("Period", lPeriod));
        }

        /// <summary>
        /// The first period from lPeriod on that is neither closed nor locked; 0 when there is none.
        /// </summary>
        public static int glGetNextOpenPeriod(ClientInfo oClientInfo, int lPeriod)
        {
            return DataMethods.glGetDBValuePQ(oClientInfo, "MIN(Period)", "tdPeriods", "Period>=@Period AND PeriodLocked=0 AND PeriodClosed=0",
                new QueryParams("Period", lPeriod), 0);
        }

        /// <summary>
        /// PeriodDesc of the period followed by its year, e.g. "Mai 2024"; "05/2024" without a
        /// description.
        /// </summary>
        public static string gsGetPeriodCaption(ClientInfo oClientInfo, int lPeriod)
        {
            string sDesc = DataMethods.gsGetDBValuePQ(oClientInfo, "PeriodDesc", "tdPeriods", "Period=@Period", new QueryParams("Period", lPeriod), "");
            if (string.IsNullOrEmpty(sDesc)) return (lPeriod % 1000).ToString("00") + "/" + (lPeriod / 1000);
            return Dictionary.gsTranslate(oClientInfo, sDesc) + " " + (lPeriod / 1000);
        }

        /// <summary>
        /// "caption of lFrom - caption of lTo"; one caption when both are the same period.
        /// </summary>
        public static string gsGetPeriodsCaption(ClientInfo oClientInfo, int lPeriodFrom, int lPeriodTo)
        {
            if (lPeriodFrom == lPeriodTo) return gsGetPeriodCaption(oClientInfo, lPeriodFrom);
            return gsGetPeriodCaption(oClientInfo, lPeriodFrom) + " - " + gsGetPeriodCaption(oClientInfo, lPeriodTo);
        }
    }
}
