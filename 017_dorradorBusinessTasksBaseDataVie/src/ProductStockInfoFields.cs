/*
 * Computes an available stock figure for each row of the "ProductStockInfo" data view. OnBefore
 * checks that the view contains that table and requests AvailableStock. If so, it adds the
 * product, variant, division and stock columns so they are loaded. OnAfter then walks every row
 * and subtracts both the warehouse stock not available for disposition and the planned quantities
 * from the row's stock. Which planning rows count depends on the StockAvailableWithPurchase
 * general property.
 */
using System;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.DataViews;
using dorrador.BusinessTasks.Stock.StockMain;

namespace dorrador.BusinessTasks.Base.DataView.DataViews
{
	public class ProductStockInfoFields : ISysEvents2
	{
		public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
		{
			dorrador.Sys.DataViews.DataView oDataView;
			bool bDoAction = false;

			oDataView = (dorrador.Sys.DataViews.DataView)oParam;

            foreach (DataViewTable table in oDataView.DataViewTables)
            {
                if (table.sDataViewName == "ProductStockInfo")
                    bDoAction = true;
            }

            if (!bDoAction)
                return;

			bDoAction = false;
			foreach (DataViewField oField in oDataView.DataViewFields)
			{
				if (oField.sFieldName == "AvailableStock")
				{
					bDoAction = true;
					break;
				}
			}

            if (bDoAction)
            {
                // OnAfter reads these four columns on every row to build its planning query.
                oDataView.bAddDataFields(oClientInfo, "ProductStockInfo_ProductID");
                oDataView.bAddDataFields(oClientInfo, "ProductStockInfo_VariantID");
                oDataView.bAddDataFields(oClientInfo, "ProductStockInfo_DivisionNr");
                oDataView.bAddDataFields(oClientInfo, "ProductStockInfo_Stock");
            }
        }

		public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
		{
		    dorrador.Sys.DataViews.DataView oDataView;
			bool bDoAction = false;
			int lProductID, lVariantID = 0, lDivisionNr;
			decimal cStock, cPlanQty, cAvailableStock;
			
			oDataView = (dorrador.Sys.DataViews.DataView)oParam;

			// Check if the correct dataview is selected
			if (oDataView.rsData == null)
			{
				sMsg = "wfBaseDataViews.ProductFields: Error rsData is nothing";
				oClientInfo.LogSysEvent(sMsg);
				bError = true;
				return;
			}
			else
			{
				foreach (Field oField in oDataView.rsData.Fields)
				{
					if (oField.Name == "ProductStockInfo_AvailableStock")
					{
						bDoAction = true;
						break;
					}
				}
				
				// If no needed field is in dataview, return
				if (!bDoAction)
					return;

				while (!oDataView.rsData.EOF)
				{
                    if (bDoAction)
                    {
                        // Product, division and stock start at 0 on each row. The reads below stop
                        // at the first one that throws.
                        lDivisionNr = 0;
                        lProductID = 0;
                        cStock = 0;

                        try
                        {
                            lProductID = oDataView.rsData.get_Item("ProductStockInfo_ProductID").lValue;
                            lVariantID = oDataView.rsData.get_Item("ProductStockInfo_VariantID").lValue;
                            lDivisionNr = oDataView.rsData.get_Item("ProductStockInfo_DivisionNr").lValue;
                            cStock = oDataView.rsData.get_Item("ProductStockInfo_Stock").cValue;
                        }
                        catch (Exception)
                        {
                        }

                        string sQuery = "ProductID=" + lProductID;
                        // A property value of 0 leaves out planning types 1 and 8, and a value of
                        // 2 counts only positive quantities. Any other value adds no planning
                        // filter.
                        switch (GeneralProperties.glGetGeneralProperty(oClientInfo, "StockAvailableWithPurchase", 0, 0, 0))
                        {
                            case 0:
                                sQuery = sQuery.gsClauseAnd("PlanningType NOT IN (1,8)");
                                break;
                            case 2:
                                sQuery = sQuery.gsClauseAnd("Quantity>0");
                                break;
                        }

                        // A variant or division of 0 adds no filter, so planning across all
                        // variants or all divisions is summed.
                        if (lVariantID != 0)
                            sQuery += " AND VariantID=" + lVariantID;

                        if (lDivisionNr != 0)
                            sQuery += " AND DivisionNr=" + lDivisionNr;

                        cPlanQty = DataMethods.gcGetDBValue(oClientInfo, "SUM(Quantity)", "tdProductPlanning WITH (NOLOCK)", sQuery, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                        // For example, stock 50 with 5 not available for disposition and 10
                        // planned gives 50 - 5 - 10 = 35. Nothing limits the result, so it can
                        // become negative.
                        cAvailableStock = cStock - StockProductInfo.gcGetWarehouseStockNoDispo(oClientInfo, lProductID, lVariantID, lDivisionNr);
                        cAvailableStock -= cPlanQty;

                        try
                        {
                            // Written inside a try, so a failed write skips only this row's value
                            // and the loop continues.
                            oDataView.rsData.get_Item("ProductStockInfo_AvailableStock").Value = cAvailableStock;
                        }
                        catch (Exception)
                        {
                        }
                    }

                    oDataView.rsData.MoveNext();
				}

				// Rewinds the cursor so later readers start at the first row.
				oDataView.rsData.MoveFirst();

				bError = false;
				sMsg = "";
			}
		}

		public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
		{
		}
	}
}
