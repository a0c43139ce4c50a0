using System;
using dorrador.Sys.Data;
using dorrador.BusinessTasks.Resources;

namespace dorrador.BusinessTasks.PPS.PPSOrders
{
    /// <summary>
    /// A resource as PPS planning sees it: its time model and working windows, read through the
    /// resource tools of part 121. Amounts are in the time unit of the resource's type.
    /// </summary>
    public class PPSResource
    {
        private int mlResourceID;

        public bool bLoad(ClientInfo oClientInfo, int lResourceID)
        {
            mlResourceID = lResourceID;
            return DataMethods.gbDBExistsPQ(oClientInfo, "ResourceID", "tdResources", "ResourceID=@ResourceID", new QueryParams("ResourceID", lResourceID));
        }

        public int glTimeModelID(ClientInfo oClientInfo)
        {
            return ToolFunctions.glGetResourceTimeModel(oClientInfo, mlResourceID);
        }

        /// <summary>The free working time from dtFrom to dtTo; 121 ends the day's last slot at the end it is given, so dtTo is held to the day's working time.</summary>
        public decimal gcGetAvailableAmount(ClientInfo oClientInfo, DateTime dtFrom, DateTime dtTo, bool bCheckSpecialDays = true)
        {
            return ToolFunctions.gdGetAvailableAmountInIntervall(oClientInfo, mlResourceID, dtFrom, gdtGetLastAvailable(oClientInfo, dtTo), "100", true, bCheckSpecialDays);
        }

        /// <summary>The end of dAmount working time from dtStart on.</summary>
        public DateTime gdtGetStartEndDate(ClientInfo oClientInfo, DateTime dtStart, double dAmount)
        {
            return ToolFunctions.gdtGetPlanningDate(oClientInfo, mlResourceID, dtStart, dAmount.ToString(System.Globalization.CultureInfo.InvariantCulture));
        }

        /// <summary>The start of the day's working time, or dt when it lies later.</summary>
        public DateTime gdtGetFirstAvailable(ClientInfo oClientInfo, DateTime dt)
        {
            DateTime dtStart = dt.Date + ToolFunctions.gdtGetAvailableBoundaryDate(oClientInfo, mlResourceID, dt, true).TimeOfDay;
            return dt > dtStart ? dt : dtStart;
        }

        /// <summary>The end of the day's working time, or dt when it lies earlier.</summary>
        public DateTime gdtGetLastAvailable(ClientInfo oClientInfo, DateTime dt)
        {
            DateTime dtEnd = dt.Date + ToolFunctions.gdtGetAvailableBoundaryDate(oClientInfo, mlResourceID, dt, false).TimeOfDay;
            return dt < dtEnd ? dt : dtEnd;
        }
    }
}
