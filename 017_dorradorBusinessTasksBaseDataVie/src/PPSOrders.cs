/*
 * Fills computed start and end date columns of a PPS order data view after its data is loaded.
 * OnAfter checks the loaded recordset for any of four date columns. If one is present, it walks
 * every row, looks up the earliest start or latest end of the order's workplans by the row's
 * PK_PPSOrders key, and writes the result as a formatted string. The Date columns get a short date
 * and the DateTime columns get date and time. The cursor is rewound at the end so later readers
 * start from the first row.
 */
using System;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.DataView.DataViews
{
	public class PPSOrders : ISysEvents2
	{
		public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
		{
		}

		public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
		{
		}

		public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
		{
			dorrador.Sys.DataViews.DataView oDataView;
			bool bDoAction = false;

			oDataView = (dorrador.Sys.DataViews.DataView)oParam;
			
			// Check if the correct dataview is selected
			if (oDataView.rsData == null)
			{
				// A missing recordset is logged and reported to the caller through bError, so
				// nothing below runs.
				sMsg = "wfBaseDataViews.PPSOrderFields: Error rsData is nothing";
				oClientInfo.LogSysEvent(sMsg);
				bError = true;
				return;
			}
			else
			{
				// Any one of the four columns is enough to process the rows. Each column is then
				// filled only if it exists in the recordset.
				foreach (Field oField in oDataView.rsData.Fields)
				{
					if (oField.Name == "PPSOrders_PPSOrderEndDate" || oField.Name == "PPSOrders_PPSOrderEndDateTime" || oField.Name == "PPSOrders_PPSOrderStartDate" || oField.Name == "PPSOrders_PPSOrderStartDateTime")
						bDoAction = true;
				}
				
				// If no needed field is in dataview, return
				if (!bDoAction)
					return;

				while (!oDataView.rsData.EOF)
				{
					int lPPSOrderID = oDataView.rsData.get_Item("PK_PPSOrders").lValue;

					if (bDoAction)
					{
						if (oDataView.rsData.Fields.get_bItemExists("PPSOrders_PPSOrderEndDate"))
						{
							// Takes max(EndDate) over all workplans of the order. An order without
							// workplans falls back to new DateTime(0) before formatting.
							oDataView.rsData.get_Item("PPSOrders_PPSOrderEndDate").Value = DataTypeFunctions.gsFormatDate(DataMethods.gdtGetDBValue(oClientInfo, "max(EndDate)", "tdPPSOrderWorkplans", "tdPPSOrderWorkplans.PPSOrderID=" + lPPSOrderID, new DateTime(0), dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData), DataTypeFunctions.wfEnumDateFormats.wfDateFormatShortDate);
						}
						if (oDataView.rsData.Fields.get_bItemExists("PPSOrders_PPSOrderEndDateTime"))
						{
							oDataView.rsData.get_Item("PPSOrders_PPSOrderEndDateTime").Value = DataTypeFunctions.gsFormatDate(DataMethods.gdtGetDBValue(oClientInfo, "max(EndDate)", "tdPPSOrderWorkplans", "tdPPSOrderWorkplans.PPSOrderID=" + lPPSOrderID, new DateTime(0), dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData), DataTypeFunctions.wfEnumDateFormats.wfDateFormatDateTime);
						}
						if (oDataView.rsData.Fields.get_bItemExists("PPSOrders_PPSOrderStartDate"))
						{
							// Start columns use min(Startdate) over the same workplans, so the
							// order spans from its earliest workplan start to its latest workplan
							// end.
							oDataView.rsData.get_Item("PPSOrders_PPSOrderStartDate").Value = DataTypeFunctions.gsFormatDate(DataMethods.gdtGetDBValue(oClientInfo, "min(Startdate)", "tdPPSOrderWorkplans", "tdPPSOrderWorkplans.PPSOrderID=" + lPPSOrderID, new DateTime(0), dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData), DataTypeFunctions.wfEnumDateFormats.wfDateFormatShortDate);
						}
						if (oDataView.rsData.Fields.get_bItemExists("PPSOrders_PPSOrderStartDateTime"))
						{
							oDataView.rsData.get_Item("PPSOrders_PPSOrderStartDateTime").Value = DataTypeFunctions.gsFormatDate(DataMethods.gdtGetDBValue(oClientInfo, "min(Startdate)", "tdPPSOrderWorkplans", "tdPPSOrderWorkplans.PPSOrderID=" + lPPSOrderID, new DateTime(0), dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData), DataTypeFunctions.wfEnumDateFormats.wfDateFormatDateTime);
						}
					}

					oDataView.rsData.MoveNext();
				}

				// Rewinds the cursor, which the row loop left at EOF.
				oDataView.rsData.MoveFirst();

				bError = false;
				sMsg = "";
			}
		}
	}
}
