/*
 * Before a sales order is deleted, removes the coupon ledger rows its positions created. This
 * applies only to orders whose order type has a nonzero "Fincancials" value. For each position
 * that has a sold or redeemed coupon number, glAddCouponNumberDetailRow is called with zero
 * amounts under source type 0 and the position's OrderPosID. That call deletes the matching row
 * and recalculates the number's totals.
 */
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.Sys.Data;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Sales.Coupons
{
    using Extensions = Sys.Data.Extensions;


    public class EventSalesOrderDelete : ISysEvents2
    {
        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
            SalesOrder
                oSalesOrder = (SalesOrder)oParam;
            if (oSalesOrder == null)
                return;

            // A value of 0 marks an order type that has no coupon effect, and its positions are
            // left untouched.
            int lCouponType = DataMethods.glGetDBValue(oClientInfo, "Fincancials", "tdSalesOrderTypes", "OrderType=" + oSalesOrder.oMember.get_lProp("OrderType", 0));
            if (lCouponType == 0)
                return;

            foreach (SalesOrderPos oSalesOrderPos in oSalesOrder.Positions)
            {
                int lCouponNumberIDSales = oSalesOrderPos.oMember.get_lProp("CouponNumberIDSales", 0);
                if (lCouponNumberIDSales != 0)
                {
                    // The key is the same one EventSalesOrderSave writes under: source type 0 and
                    // OrderPosID. Because both amounts are zero, the row is deleted rather than
                    // updated.
                    CouponNumberMethods.glAddCouponNumberDetailRow(oClientInfo, lCouponNumberIDSales, 0, oSalesOrderPos.oMember.get_lProp("OrderPosID", 0), oSalesOrder.oMember.get_dtProp("OrderDate"), 0, 0, oSalesOrder.oMember.get_sProp("CurrUnit"), oSalesOrder.oMember.get_dProp("CurrRate"));
                }
                int lCouponNumberID = oSalesOrderPos.oMember.get_lProp("CouponNumberID", 0);
                if (lCouponNumberID != 0)
                {
                    CouponNumberMethods.glAddCouponNumberDetailRow(oClientInfo, lCouponNumberID, 0, oSalesOrderPos.oMember.get_lProp("OrderPosID", 0), oSalesOrder.oMember.get_dtProp("OrderDate"), 0, 0, oSalesOrder.oMember.get_sProp("CurrUnit"), oSalesOrder.oMember.get_dProp("CurrRate"));
                }
            }
        }
        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
        }
        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {

        }
    }
}
