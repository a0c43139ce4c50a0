/*
 * Before a sales order is deleted, removes the opportunities linked to it when
 * SalesOpportunitiesDeleteOppsOnOffers is set and the order's type has IsOffer set. Each
 * opportunity with the order's OrderID is deleted as a SalesOpportunities entity. The error text
 * of each delete is not read and bCancel is never set, so the deletion of the order goes on either
 * way. OnAfter and OnInfo do nothing.
 */
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.CRM.Sales
{
	public class EventSalesOrderDelete : ISysEvents2
	{
		public void OnBefore(dorrador.Sys.Data.ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
		{
			SalesOrder salesOrder = (SalesOrder)oParam;
			if (salesOrder == null)
			{
				return;
			}
			if (!GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOpportunitiesDeleteOppsOnOffers", false, 0, 0))
			{
				return;
			}
			// The type of the order being deleted decides, and a type that is not found counts as
			// no offer.
			if (!DataMethods.gbGetDBValue(oClientInfo, "IsOffer", "tdSalesOrderTypes", "OrderType=" + salesOrder.oMember.get_lProp("OrderType", 0), false, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
			{
				return;
			}
			Recordset rsOpportunities = DataMethods.grsGetDBRecordset(oClientInfo, "OpportunityID", "tdSalesOpportunities", "OrderID=" + salesOrder.lOrderID, "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			while (!rsOpportunities.EOF)
			{
				string sError = "";
				EntitiesT.gbDeleteEntity(oClientInfo, "SalesOpportunities", rsOpportunities.get_Item(0).lValue, ref sError);
				rsOpportunities.MoveNext();
			}
		}

		public void OnAfter(dorrador.Sys.Data.ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
		{
		}

		public void OnInfo(dorrador.Sys.Data.ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
		{
		}
	}
}
