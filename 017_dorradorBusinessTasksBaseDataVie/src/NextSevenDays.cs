/*
 * Fills the shared temp table with seven consecutive day rows for the current client before the
 * "NextSevenDays" data view is queried, so the view has rows to join against. Only OnBefore does
 * work: it skips views without the NextSevenDays table, clears this client's previous rows for
 * that view name and then inserts the new ones.
 */
using System;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.DataViews;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.DataView.DataViews
{
	public class NextSevenDays : ISysEvents2
	{
		public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
		{
		}

		public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
		{
			dorrador.Sys.DataViews.DataView oDataView;
			string sSQL;
            bool neededTable = false;
			
			oDataView = (dorrador.Sys.DataViews.DataView)oParam;

            // tables checken
            foreach (DataViewTable table in oDataView.DataViewTables)
            {
                if (table.sDataViewName == "NextSevenDays")
                    neededTable = true;
            }

            if (!neededTable)
            {
                bCancel = false;
                sMsg = "";
                return;
            }

			// CurrentDay comes from the view's user members and defaults to 0 when it is not set.
			int lCurrentDay = oDataView.oUserMembers.get_lProp("CurrentDay", 0);

			// Restricts the view to rows of the current client, because tsDataViewTemp holds rows
			// of all clients and all temp views.
			oDataView.bAddAdditionalClauseField(oClientInfo, "NextSevenDays.ClientID", oClientInfo.sClientID, 0);

			// Delete existing template data
			DataMethods2.glDBDelete(oClientInfo, "tsDataViewTemp", "ClientID=" + DataTools.gsStr2Sql(oClientInfo.sClientID) + " AND DataViewName=" + DataTools.gsStr2Sql("NextSevenDays"));

			// The range is inclusive. CurrentDay 3 gives TempID and ViewOrder 3 through 9, which
			// is seven rows, and the default 0 gives 0 through 6.
			int lEndDay = lCurrentDay + 6;
			for (int i = lCurrentDay; i <= lEndDay; i++)
			{
				sSQL = "INSERT tsDataViewTemp (ClientID, TempID, DataViewName,ViewOrder) VALUES($1$,$2$,$3$,$4$)";
				sSQL = StringFunctions.Replace(sSQL, "$1$", DataTools.gsStr2Sql(oClientInfo.sClientID));
				sSQL = StringFunctions.Replace(sSQL, "$2$", i);
				sSQL = StringFunctions.Replace(sSQL, "$3$", DataTools.gsStr2Sql("NextSevenDays"));
				sSQL = StringFunctions.Replace(sSQL, "$4$", i);
				DataMethods2.glDBExecute(oClientInfo, sSQL);
			}

			bCancel = false;
			sMsg = "";
		}

		public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
		{
		}
	}
}
