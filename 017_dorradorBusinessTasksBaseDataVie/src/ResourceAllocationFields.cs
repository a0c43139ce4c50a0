/*
 * Turns the allocation start and end timestamps of "ResourceAllocation" rows into short time
 * strings. For views containing that table, OnBefore adds the raw AllocFrom or AllocTo column
 * whenever the matching AllocFromTime or AllocToTime field is requested. OnAfter then fills each
 * present time column from its raw column on every row and rewinds the recordset.
 */
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.DataViews;
using dorrador.BusinessTasks.Base.General;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.DataView.DataViews
{
	public class ResourceAllocationFields : ISysEvents2
	{
		public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
		{
		}

		public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
		{
			dorrador.Sys.DataViews.DataView oDataView;
			bool bDoAction = false;
			bool bFromTime = false;
			bool bToTime = false;

			oDataView = (dorrador.Sys.DataViews.DataView)oParam;

            foreach (DataViewTable table in oDataView.DataViewTables)
            {
                if (table.sDataViewName == "ResourceAllocation")
                    bDoAction = true;
            }

            if (!bDoAction)
                return;
			
			// The two time fields are handled independently, so a view may request only the start
			// time or only the end time.
			foreach (DataViewField oField in oDataView.DataViewFields)
			{
				if (oField.sFieldName == "AllocFromTime")
					bFromTime = true;
				if (oField.sFieldName == "AllocToTime")
					bToTime = true;
			}

		    if (bFromTime)
		        oDataView.bAddDataFields(oClientInfo, "ResourceAllocation_AllocFrom");

		    if (bToTime)
                oDataView.bAddDataFields(oClientInfo, "ResourceAllocation_AllocTo");
        }

		public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
		{
			dorrador.Sys.DataViews.DataView oDataView;
			bool bDoFromTime = false;
			bool bDoToTime = false;
			
			oDataView = (dorrador.Sys.DataViews.DataView)oParam;

			// Check if the correct dataview is selected
			if (oDataView.rsData == null)
			{
				sMsg = "wfBaseDataViews.ResourceAllocationFields: Error rsData is nothing";
				oClientInfo.LogSysEvent(sMsg);
				bError = true;
				return;
			}
			else
			{
				foreach (Field oField in oDataView.rsData.Fields)
				{
					if (oField.Name == "ResourceAllocation_AllocFromTime")
						bDoFromTime = true;
					if (oField.Name == "ResourceAllocation_AllocToTime")
						bDoToTime = true;
				}
				
				// If no needed field is in dataview, return
				if (!(bDoFromTime | bDoToTime))
					return;

				while (!oDataView.rsData.EOF)
				{
                    // Reads the date value of ResourceAllocation_AllocFrom, which OnBefore added,
                    // and stores it as text in the short time format.
                    if (bDoFromTime)
                        oDataView.rsData.get_Item("ResourceAllocation_AllocFromTime").Value = DataTypeFunctions.gsFormatDate(oDataView.rsData.get_Item("ResourceAllocation_AllocFrom").dtValue, DataTypeFunctions.wfEnumDateFormats.wfDateFormatShortTime);

                    if (bDoToTime)
                        oDataView.rsData.get_Item("ResourceAllocation_AllocToTime").Value = DataTypeFunctions.gsFormatDate(oDataView.rsData.get_Item("ResourceAllocation_AllocTo").dtValue, DataTypeFunctions.wfEnumDateFormats.wfDateFormatShortTime);

                    oDataView.rsData.MoveNext();
				}

				// Rewinds the cursor, which the loop left at EOF, so later readers start at the
				// first row.
				oDataView.rsData.MoveFirst();

				bError = false;
				sMsg = "";
			}
		}
	}
}
