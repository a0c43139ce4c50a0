/*
 * Keeps representatives' commission factors current when sales orders are saved or deleted.
 * OnBefore collects the representatives on the order's commission rows and leaves them in the
 * session cache. OnAfter reads that set back, adds on Save the representatives present after
 * saving, and recalculates each one's factor, so representatives removed by the change are
 * recalculated too. A parameter of "0" makes both handlers return at once.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

using static dorrador.Sys.Data.Extensions;
using static dorrador.Sys.Tools.StringFunctions;
using static dorrador.Sys.Tools.DataTypeFunctions;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.BusinessTasks.Sales.Orders;
namespace dorrador.BusinessTasks.Sales.OrderComm
{
	public class CommissionFactorEvents : ISysEvents2
	{
		public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
		{
			if (sParams == "0")
				return;
			Orders.SalesOrder oSalesOrder = (Orders.SalesOrder)oParam;
			// A null parameter ends the handler without recalculating anything.
			if (oSalesOrder == null)
				return;
			// When OnBefore stored nothing, an empty collection is used.
			Collection mcolObjectsAffected = (Collection)oClientInfo.oSessionCache.gvntGetValue("SalesOrder", "CommissionFactorEvents", "Representatives", new Collection());

			if ((sPublisher == "SalesOrder" & sEventName == "Save"))
			{
				Recordset oRsRep = DataMethods.grsGetDBRecordset(oClientInfo, "Representative", "tdSalesOrderPosCommissions", "OrderID=" + oSalesOrder.lOrderID.ToString(), "Representative", "", wfEnumDataSources.wfDataSourceData);
				while (!(oRsRep.EOF))
				{
					try
					{
						// The "R_" key identifies each representative. Adding a key that is
						// already present fails, and the empty catch skips it, so each
						// representative is recalculated once.
						mcolObjectsAffected.Add(oRsRep.get_Item(0).lValue, "R_" + oRsRep.get_Item(0).sValue, -1, -1);
					}
					catch
					{
					}
					oRsRep.MoveNext();
				}
				oRsRep.Close();
			}

			foreach (int lRepresentative in mcolObjectsAffected)
			{
				CommissionFactors.gbRecalcCommissionFactor(oClientInfo, lRepresentative);
			}

		}
		public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
		{
			Orders.SalesOrder oSalesOrder = default(Orders.SalesOrder);
			int lCommissionType = 0;
			Recordset oRsRep = default(Recordset);
			Collection mcolObjectsAffected = new Collection();

			if (sParams == "0")
				return;
			oSalesOrder = (Orders.SalesOrder)oParam;
			if (oSalesOrder == null)
				return;
			// An order with ID 0 has no stored commission rows to read.
			if (oSalesOrder.lOrderID == 0)
				return;

			if (sPublisher == "SalesOrder")
			{
				if (sEventName == "Save" | sEventName == "Delete")
				{
					lCommissionType = DataMethods.glGetDBValue(oClientInfo, "CommissionType", "tdSalesOrderTypes", "OrderType=" + oSalesOrder.oMember.get_lProp("OrderType", 0).ToString(), 0, wfEnumDataSources.wfDataSourceData);
					// Orders whose type has CommissionType 0 store nothing in the session cache.
					if (lCommissionType == 0)
						return;
					oRsRep = DataMethods.grsGetDBRecordset(oClientInfo, "Representative", "tdSalesOrderPosCommissions", "OrderID=" + oSalesOrder.lOrderID.ToString(), "Representative", "", wfEnumDataSources.wfDataSourceData);
					while (!(oRsRep.EOF))
					{
						try
						{
							mcolObjectsAffected.Add(oRsRep.get_Item(0).lValue, "R_" + oRsRep.get_Item(0).sValue, -1, -1);
						}
						catch
						{
						}
						oRsRep.MoveNext();
					}
					oRsRep.Close();
					// The set reaches OnAfter through the session cache under this fixed key.
					oClientInfo.oSessionCache.gbSetValue("SalesOrder", "CommissionFactorEvents", "Representatives", mcolObjectsAffected);
				}
			}

		}
		public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
		{

		}
	}

}
