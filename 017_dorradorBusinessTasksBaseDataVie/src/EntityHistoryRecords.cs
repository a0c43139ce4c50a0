/*
 * Prepares an entity history view by writing the record keys saved for the current user into a
 * per-client temporary table that the view reads. OnBefore picks the EntityHistory table and
 * restricts it to the client's rows. It then clears earlier rows, looks up the comma-separated key
 * list for the entity and user, and inserts one row per key.
 */
using System.Data;

using dorrador.Sys;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.DataView.DataViews
{
    public class EntityHistoryRecords : ISysEvents2
    {
        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {
        }

        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            dorrador.Sys.DataViews.DataView oDataView;
            string sSQL;
            string sFirstEntityHistoryView = "";
            string sEntityName = "";
            string sUserInitials;
            string sFormField = "";
            string[] sKeyCodes;
            int lTempID = 0;

            oDataView = (dorrador.Sys.DataViews.DataView)oParam;

            // Each table whose name starts with EntityHistory overwrites the name, so the last
            // matching table is the one used.
            foreach (dorrador.Sys.DataViews.DataViewTable oDataViewTable in oDataView.DataViewTables)
            {
                if (oDataViewTable.sDataViewName.Left("EntityHistory".Len()) == "EntityHistory") { sFirstEntityHistoryView = oDataViewTable.sDataViewName; }
            }
            if (sFirstEntityHistoryView.bIsNullOrEmpty())
            {
                bCancel = false;
                sMsg = "";
                return;
            }

            oDataView.bAddAdditionalClauseField(oClientInfo, sFirstEntityHistoryView + ".ClientID", oClientInfo.sClientID);

            // Clearing first keeps repeated runs from adding duplicate rows.
            DataMethods2.glDBDelete(oClientInfo, "tsDataViewTemp", "ClientID=" + DataTools.gsStr2Sql(oClientInfo.sClientID) +
                                                        " AND DataViewName=" + DataTools.gsStr2Sql(sFirstEntityHistoryView));

            // The view name has the form EntityHistoryRead<Entity> or EntityHistoryChange<Entity>:
            // Mid (1-based) starts right after the prefix, so "EntityHistoryReadCustomers" gives
            // "Customers".
            if (sFirstEntityHistoryView.Left("EntityHistoryRead".Len()) == "EntityHistoryRead")
            {
                sEntityName = sFirstEntityHistoryView.Mid("EntityHistoryRead".Len() + 1);
                sFormField = "RecordHistory";
            }
            // Read views take the key list from the RecordHistory column and change views from
            // RecordSaveHistory; a name matching neither prefix leaves both values empty.
            if (sFirstEntityHistoryView.Left("EntityHistoryChange".Len()) == "EntityHistoryChange")
            {
                sEntityName = sFirstEntityHistoryView.Mid("EntityHistoryChange".Len() + 1);
                sFormField = "RecordSaveHistory";
            }

            // The portal login name is preferred, with the current system user as the fallback.
            sUserInitials = oDataView.oUserMembers.get_sProp("Portal_Login_UserName", "");
            if (sUserInitials.bIsNullOrEmpty())
            {
                sUserInitials = oClientInfo.oClientProperties.sCurrentUser;
            }

            string sKeyCodeList = DataMethods.gsGetDBValue(oClientInfo, sFormField, "tsEntityRecordHistory", "EntityName=" + DataTools.gsStr2Sql(sEntityName) + " AND UserName=" + DataTools.gsStr2Sql(sUserInitials), "");

            // Empty entries are skipped and TempSubID keeps the list order; for example, "12,,15,"
            // inserts TempID 12 with TempSubID 1 and 15 with TempSubID 2.
            sKeyCodes = StringFunctions.Split(sKeyCodeList, ",");

            foreach (string sKeyCode in sKeyCodes)
            {
                if (sKeyCode.bIsNotNullOrEmpty())
                {
                    lTempID++;
                    sSQL = "INSERT tsDataViewTemp (ClientID, TempID, DataViewName,TempSubID) VALUES($1$,$2$,$3$,$4$)";
                    sSQL = StringFunctions.Replace(sSQL, "$1$", DataTools.gsStr2Sql(oClientInfo.sClientID));
                    sSQL = StringFunctions.Replace(sSQL, "$2$", DataTools.gsStr2Sql(sKeyCode));
                    sSQL = StringFunctions.Replace(sSQL, "$3$", DataTools.gsStr2Sql(sFirstEntityHistoryView));
                    sSQL = StringFunctions.Replace(sSQL, "$4$", lTempID);
                    DataMethods2.glDBExecute(oClientInfo, sSQL);
                }
            }

            bCancel = false;
            sMsg = "";
        }

        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
        }



    }
}
