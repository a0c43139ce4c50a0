/*
 * Fills the shared temp table with the product IDs of one product list for the current client
 * before the "ProductListTemp" view is queried. OnBefore skips views without that table and clears
 * the client's previous rows for the view. It then loads the list chosen by the view's user
 * members and inserts one row per list position.
 */
using System;
using System.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.DataViews;
using dorrador.BusinessTasks.Base.General;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.DataView.DataViews
{
	public class ProductListTemp : ISysEvents2
	{
		public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
		{
		}

		public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
		{
			string sSQL;
			dorrador.Sys.DataViews.DataView oDataView;
			int lProductListID, lPortalSubID, lPortalSubType;
			bool neededTable = false;

			oDataView = (dorrador.Sys.DataViews.DataView)oParam;

            // tables checken
            foreach (DataViewTable table in oDataView.DataViewTables)
            {
                if (table.sDataViewName == "ProductListTemp")
                    neededTable = true;
            }

            if (!neededTable)
            {
                bCancel = false;
                sMsg = "";
                return;
            }

			// All three user members default to 0 when they are not set. Together they select the
			// list and the portal address context passed to gbLoad.
			lProductListID = oDataView.oUserMembers.get_lProp("ProductList", 0);
			lPortalSubID = oDataView.oUserMembers.get_lProp("Portal_AddressSubID", 0);
            lPortalSubType = oDataView.oUserMembers.get_lProp("Portal_AddressSubType", 0);

			// Restricts the view to this client's rows of the shared temp table.
			oDataView.bAddAdditionalClauseField(oClientInfo, "ProductListTemp.ClientID", oClientInfo.sClientID, 0);

			// Delete existing template data
			DataMethods2.glDBDelete(oClientInfo, "tsDataViewTemp", "ClientID=" + DataTools.gsStr2Sql(oClientInfo.sClientID) + " AND DataViewName=" + DataTools.gsStr2Sql("ProductListTemp"));

			// insert data
			ProductLists oProductList = new ProductLists();
			oProductList.gbLoad(oClientInfo, lProductListID, 0, lPortalSubID, lPortalSubType);

			foreach (DynamicObjectProperty oMemberProperty in oProductList.oMember)
			{
				// Only members whose names start with "Position_" are treated as list positions.
				// Each of them holds a DynamicObject for one position.
				if (StringFunctions.Left(oMemberProperty.sName, 9) == "Position_" )
				{
				    DynamicObject oPosition = (DynamicObject)oMemberProperty.vntValue;
					{
					    // Each position produces one row with its ProductID as TempID, so a
					    // product listed in two positions appears twice. A position without a
					    // ProductID inserts 0.
					    sSQL = "INSERT tsDataViewTemp (ClientID, TempID, DataViewName) VALUES($1$,$2$,$3$)";
						sSQL = StringFunctions.Replace(sSQL, "$1$", DataTools.gsStr2Sql(oClientInfo.sClientID));
						sSQL = StringFunctions.Replace(sSQL, "$2$", oPosition.get_lProp("ProductID", 0));
						sSQL = StringFunctions.Replace(sSQL, "$3$", DataTools.gsStr2Sql("ProductListTemp"));
						DataMethods2.glDBExecute(oClientInfo, sSQL);
					}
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
