/*
 * Hooks into sales order delete events and acts only when the order's type is flagged as a blanket
 * order in tdSalesOrderTypes. Before the delete, it cancels it if the linked blanket order already
 * has rows in tdBlanketOrderProductPos. After the delete, it removes the blanket order's product
 * rows and then its header row. Both handlers use the same lookup chain: order type, then the
 * blanket flag, then the BlanketOrderID found by SalesOrderID. Each step stops early on a false
 * flag or an ID of 0.
 */
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.BusinessTasks.Sales.Orders;

namespace dorrador.BusinessTasks.Sales.BlanketOrders
{
  public class DeleteSalesOrder : ISysEvents2
  {

    #region ISysEvents2 Member

    public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
    {
      if (sEventName != "Delete" || sPublisher != "SalesOrder") return;
      // Direct cast, so a non-SalesOrder parameter for this event throws InvalidCastException.
      SalesOrder oSalesOrder = (SalesOrder)oParam;
      int iOrderType = oSalesOrder.oMember.get_lProp("OrderType");
      bool bIsBlanketOrder = DataMethods.gbGetDBValue(oClientInfo, "IsBlanketOrder", "tdSalesOrderTypes", "OrderType=" + iOrderType.ToString(), false);
      if (bIsBlanketOrder == false) return;
      int iBlanketOrderID = DataMethods.glGetDBValue(oClientInfo, "BlanketOrderID", "tdBlanketOrders", "SalesOrderID=" + oSalesOrder.lOrderID.ToString());
      // An ID of 0 is taken to mean no blanket order is linked, so nothing is deleted.
      if (iBlanketOrderID == 0) return;
      string sFltr = "BlanketOrderID=" + iBlanketOrderID.ToString();
      // Product rows go first, then the header, both with the same BlanketOrderID filter.
      DataMethods2.glDBDelete(oClientInfo, "tdBlanketOrderProducts", sFltr);
      DataMethods2.glDBDelete(oClientInfo, "tdBlanketOrders", sFltr);
    }

    public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
    {
      if (sEventName != "Delete" || sPublisher != "SalesOrder") return;
      SalesOrder oSalesOrder = (SalesOrder)oParam;
      int iOrderType = oSalesOrder.oMember.get_lProp("OrderType");
      bool bIsBlanketOrder = DataMethods.gbGetDBValue(oClientInfo, "IsBlanketOrder", "tdSalesOrderTypes", "OrderType=" + iOrderType.ToString(), false);
      if (bIsBlanketOrder == false) return;
      int iBlanketOrderID = DataMethods.glGetDBValue(oClientInfo, "BlanketOrderID", "tdBlanketOrders", "SalesOrderID=" + oSalesOrder.lOrderID.ToString());
      if (iBlanketOrderID == 0) return;
      if (DataMethods.gbDBExists(oClientInfo,"ProductPosID","tdBlanketOrderProductPos","BlanketOrderID=" + iBlanketOrderID.ToString()))
      {
        // Setting bCancel together with a translated message vetoes the delete.
        bCancel = true;
        sMsg = Dictionary.gsTranslate(oClientInfo, "Der Beleg kann nicht gelöscht werden. Es existieren Bewegungen zu diesem Rahmenvertrag.");
      }
    }

    /// <summary>
    /// No handling for info events.
    /// </summary>
    public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
    {
    }

    #endregion
  }
}
