/*
 * Handles a system event by refreshing eBay site-wide information at most once per day for each
 * site. Only OnBefore does any work, and OnAfter and OnInfo return at once. An exclusive system
 * lock named for the site keeps two refreshes from running together. A row in tdebayTimerUpdate
 * holding today's date marks that the refresh is done.
 */
using System;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Sales.Ebay
{
    public class TimerUpdate : ISysEvents
    {
        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bError, ref string sMsg)
        {
            return;
        }

        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bCancel, ref string sMsg)
        {
            var nSiteID = ToolFunctions.glGetCurrentSiteId(oClientInfo);
            // A site ID of -1 means there is no current site, so nothing is refreshed.
            if (nSiteID == -1) return;

            var sProsId = "";

            // If the lock can't be set, the refresh is skipped for this event and bCancel is left
            // unchanged.
            if (!Sys.Main.SysLocks.gbSetSysLock(oClientInfo, Sys.Main.PublicEnums.wfEnumSysLockTypes.wfSysLockTypeExclusive, "TimerUpdateEbay", nSiteID.ToString(), ref sProsId))
            {
                return;
            }

            try
            {
            if (!DataMethods.gbDBExists(oClientInfo, "UpdateDate", "tdebayTimerUpdate", "UpdateDate=" + DataTools.gsDate2Sql(System.DateTime.Today) + " AND SiteID=" + nSiteID.ToString(), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
            {
                // The return value is ignored, so today's marker row is written whether or not the
                // refresh reported success. If the refresh throws, no row is written and a later
                // event tries again.
                Transfers.gbGetAllSiteWideInformation(oClientInfo);

                var sSQL = "INSERT tdebayTimerUpdate(UpdateDate,SiteID)VALUES($01,$02)";
                sSQL = StringFunctions.Replace(sSQL, "$01", DataTools.gsDate2Sql(System.DateTime.Today), true);
                sSQL = StringFunctions.Replace(sSQL, "$02", nSiteID, true);
                DataMethods2.glDBExecute(oClientInfo, sSQL, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
            }
            finally
            {
                // Releasing the lock in finally frees it even when the refresh or the insert
                // throws.
                Sys.Main.SysLocks.gReleaseSysLock(oClientInfo, "TimerUpdateEbay", nSiteID.ToString());
            }
        }

        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref string sMsg)
        {
            return;
        }  
    }
}
