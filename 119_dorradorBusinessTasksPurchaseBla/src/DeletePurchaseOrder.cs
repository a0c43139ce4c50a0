/*
 * Handles delete events published for purchase orders whose order type is flagged as a blanket
 * order. OnBefore resolves the blanket record and refuses the delete if product position rows
 * exist for it. OnAfter resolves the same record and deletes its product rows and then its header.
 * Both handlers find the record the same way: order type from the order object, the IsBlanketOrder
 * flag from tdPurchaseOrderTypes, then BlanketOrderID by PurchaseOrderID. OnInfo does nothing.
 */
using System.Collections.Generic;
 

namespace dorrador.BusinessTasks.Purchase.BlanketOrders 
{
    [dorrador.Sys.AttributesClasses.wfBusinessTaskMainClass(lBusinessTaskID:991866)]
    public class DeletePurchaseOrder : Sys.Main.ISysEvents2
    {
        public void OnAfter(Sys.Data.ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {

            // Any other publisher or event returns at once, leaving bError and sMsg untouched.
            if (sEventName != "Delete" || sPublisher != "PurchaseOrder") return;
            // The cast throws if oParam is not a PurchaseOrder.
            Orders.PurchaseOrder oPO = (Orders.PurchaseOrder)oParam;

            int lOrderType = oPO.oMember.get_lProp("OrderType", 0);
            // An order type with no row in tdPurchaseOrderTypes yields the default false, so the
            // order is not treated as a blanket order.
            bool bIsBlanket = Sys.Data.DataMethods.gbGetDBValue(oClientInfo, "IsBlanketOrder", "tdPurchaseOrderTypes", $"OrderType={lOrderType}", false, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (!bIsBlanket) return;
            int lBlanketOrderID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "BlanketOrderID", "tdBlanketPurchaseOrders", $"PurchaseOrderID={oPO.lOrderID}", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // A result of 0 means no blanket record is linked to this order, so there is nothing
            // to remove.
            if (lBlanketOrderID == 0) return;
            string sClause = $"BlanketOrderID={lBlanketOrderID}";

            // Product rows go first, then the header, both filtered by the same BlanketOrderID.
            Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdBlanketPurchaseOrderProducts", sClause );
            Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tdBlanketPurchaseOrders", sClause);





        }

        // OnBefore:  geerbt von Sys.Main.ISysEvents2
        public void OnBefore(Sys.Data.ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            if (sEventName != "Delete" || sPublisher != "PurchaseOrder") return;
            Orders.PurchaseOrder oPO = (Orders.PurchaseOrder)oParam;

            int lOrderType = oPO.oMember.get_lProp("OrderType", 0);
            bool bIsBlanket = Sys.Data.DataMethods.gbGetDBValue(oClientInfo, "IsBlanketOrder", "tdPurchaseOrderTypes", $"OrderType={lOrderType}", false, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (!bIsBlanket) return;
            int lBlanketOrderID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "BlanketOrderID", "tdBlanketPurchaseOrders", $"PurchaseOrderID={oPO.lOrderID}", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (lBlanketOrderID == 0) return;
            // A single product position row for the blanket order is enough to block the delete.
            if (Sys.Data.DataMethods.gbDBExists(oClientInfo, "ProductPosID", "tdBlanketPurchaseOrderProductPos", $"BlanketOrderID={lBlanketOrderID}"))
            {
                // Setting bCancel stops the delete, and sMsg carries the translated reason back to
                // the publisher.
                bCancel = true;
                sMsg = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Der Beleg kann nicht gelöscht werden. Es existieren Bewegungen zu diesem Rahmenvertrag.");
            }

        }

        // OnInfo :  geerbt von Sys.Main.ISysEvents2
        public void OnInfo(Sys.Data.ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {
        }

    }
}
