/*
 * Fills the OrderSumRating column of "SalesOpportunities" rows with the weighted internal order
 * sum of each opportunity. When that field is requested on a view with the SalesOpportunities
 * table, OnBefore adds the OpportunityID column. OnAfter runs one aggregate query per row and
 * rewinds the recordset afterwards.
 */
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.DataViews;

namespace dorrador.BusinessTasks.Base.DataView.DataViews
{
	public class SalesOpportunityFields : ISysEvents2
	{
		public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
		{
		}

		public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
		{
			dorrador.Sys.DataViews.DataView oDataView;
			bool bDoAction = false;
			bool bDoOrderSumRating = false;
			
			oDataView = (dorrador.Sys.DataViews.DataView)oParam;

            foreach (DataViewTable table in oDataView.DataViewTables)
            {
                if (table.sDataViewName == "SalesOpportunities")
                    bDoAction = true;
            }

            if (!bDoAction)
                return;
		
			foreach (DataViewField oField in oDataView.DataViewFields)
			{
				if (oField.sFieldName == "OrderSumRating")
					bDoOrderSumRating = true;
			}

            // The ID column is added only when the rating field is requested, so other views load
            // no extra column.
            if (bDoOrderSumRating)
                oDataView.bAddDataFields(oClientInfo, "SalesOpportunities_OpportunityID");
        }

		public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
		{
			dorrador.Sys.DataViews.DataView oDataView;
			bool bDoAction = false;
			
			oDataView = (dorrador.Sys.DataViews.DataView)oParam;

			// Check if the correct dataview is selected
			if (oDataView.rsData == null)
			{
				sMsg = "wfBaseDataViews.SalesOpportunityFields: Error rsData is nothing";
				oClientInfo.LogSysEvent(sMsg);
				bError = true;
				return;
			}
			else
			{
				foreach (Field oField in oDataView.rsData.Fields)
				{
					if (oField.Name == "SalesOpportunities_OrderSumRating")
						bDoAction = true;
				}
				
				// If no needed field is in dataview, return
				if (!bDoAction)
					return;

				while (!oDataView.rsData.EOF)
				{
					// The internal order sum is multiplied by the rating value divided by 100 and
					// by the sales phase rating value divided by 100. A missing rating or phase
					// counts as 100, which leaves the sum unscaled by that factor. Each row is
					// matched by its PK_SalesOpportunities key, and the value is 0 when nothing is
					// found.
					oDataView.rsData.get_Item("SalesOpportunities_OrderSumRating").Value = DataMethods.gcGetDBValue(oClientInfo, "SUM((dbo.tdSalesOpportunities.OrderSumInternal * (ISNULL(dbo.tdSalesOpportunityRatings.RatingValue, 100) / 100)) * (ISNULL(dbo.tdSalesOpportunitySalesPhases.PhaseRatingValue, 100) / 100)) as OpportunitySumRating", "tdSalesOpportunities left join tdSalesOpportunityRatings on tdSalesOpportunityRatings.RatingID = tdSalesOpportunities.OpportunityRating left join tdSalesOpportunitySalesPhases on tdSalesOpportunitySalesPhases.PhaseID = tdSalesOpportunities.SalesPhaseID", "OpportunityID=" + oDataView.rsData.get_Item("PK_SalesOpportunities").lValue.ToString(), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    oDataView.rsData.MoveNext();
				}
				
                // Rewinds the cursor so later readers start at the first row.
                oDataView.rsData.MoveFirst();

				bError = false;
				sMsg = "";
			}
		}
	}
}
