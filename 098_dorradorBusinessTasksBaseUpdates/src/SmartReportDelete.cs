/*
 * For the after-delete event of the EntityDelete publisher, reports an error when the current user
 * lacks edit permission on the smart report; the before and info events do nothing.
 */
using dorrador.BusinessTasks.Base.Updates.General.SmartReportTools;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.Updates.General
{
    public class SmartReportDelete : ISysEvents
    {
        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bError, ref string sMsg)
        {
            if (sPublisher != "EntityDelete")
            {
                sMsg = Dictionary.gsTranslate(oClientInfo, "SmartReportDelete: Fehlerhafter Publisher") + " " + sPublisher;
                bError = true;
                return;
            }

            // sParams holds the report ID; an ID of 0 returns with bError untouched.
            int lReportID = DataTypeFunctions.glCInt(sParams);
            if (lReportID == 0)
                return;

            // Deleting requires ewfSmartReportEdit on this report; when the check passes, bError
            // is left as the caller passed it.
            if (!Permissions.gbCheckPermission(oClientInfo, lReportID, Permissions.SmartReportPermissions.ewfSmartReportEdit))
            {
                sMsg = Dictionary.gsTranslate(oClientInfo, "Sie haben nicht die Berechtigung diesen Bericht zu löschen.");
                bError = true;
            }
        }

        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bCancel, ref string sMsg)
        {
        }

        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref string sMsg)
        {
        }
    }
}
