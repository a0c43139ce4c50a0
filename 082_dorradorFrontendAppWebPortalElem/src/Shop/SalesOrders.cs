using System.Threading;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.FrontendApp.Print;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.Sys.Data;

namespace dorrador.FrontendApp.WebPortal.Shop
{
    /// <summary>
    /// The sales order of the visitor's cart (tdWPShoppingCarts, positions in tdWPShoppingCartPos)
    /// for the shop's checkout elements.
    /// </summary>
    public class SalesOrders
    {
        /// <summary>
        /// Makes and saves a sales order (order type 2) of the cart's customer (else the shop's
        /// template customer) with the cart's products (a redeemed coupon at its deduction) and delivery address, and leaves the cart
        /// in type lCartType. Returns the order's ID, 0 on failure. A temporary order (bTemporary),
        /// which the caller deletes again, is made the same way.
        /// </summary>
        public static int glCreateSalesOrder(PortalInfo oPortalInfo, bool bFinal, int lCartType, bool bTemporary = false)
        {
            ClientInfo oClientInfo = oPortalInfo.oClientInfo;
            int lCartID = ShoppingCartFunctions.glGetCurrentShoppingCart(oPortalInfo);
            if (lCartID == 0) return 0;
            var oParams = new QueryParams("ShoppingCartID", lCartID);
            FastRecordset frs = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "CustomerID,DeliveryAddressID", "tdWPShoppingCarts", "ShoppingCartID=@ShoppingCartID", oParams);
            int lCustomerID = frs[0].lValue != 0 ? frs[0].lValue : ProductFunctions.glGetTemplateCustomer(oPortalInfo);
            int lDeliveryAddressID = frs[1].lValue;

            SalesOrder oOrder = SalesOrderMethods2.goCreateSalesOrder(oClientInfo, 2, "", lCustomerID);
            if (oOrder == null) return 0;
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "ProductID,Quantity,CouponNumberID,Price", "tdWPShoppingCartPos", "ShoppingCartID=@ShoppingCartID AND ProductID<>0", oParams, "", "PosID");
            for (; !rs.EOF; rs.MoveNext())
            {
                var oPos = new SalesOrderPos();
                oPos.gbNew(oClientInfo, BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct);
                if (!SalesOrderPosMethods.gbSetProduct(oClientInfo, oOrder, oPos, rs["ProductID"].lValue, true)) return 0;
                oPos.oMember.set_Prop("Quantity", rs["Quantity"].cValue);
                // A redeemed coupon keeps its deduction from the cart and its number, by which the order's save books the redemption (045).
                if (rs["CouponNumberID"].lValue > 0)
                {
                    oPos.oMember.set_Prop("Price", rs["Price"].cValue);
                    oPos.oMember.set_Prop("CouponNumberID", rs["CouponNumberID"].lValue);
                }
                oOrder.Positions.bAdd(oPos, -1);
            }
            if (lDeliveryAddressID != 0 && !SalesOrderMethods.gbSetDeliveryAddressID(oClientInfo, oOrder, lDeliveryAddressID)) return 0;
            SalesOrderMethods.gbRecalcOrder(oClientInfo, oOrder);
            int lOrderID = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, bFinal);
            if (lOrderID != 0)
            {
                oParams.AddParamInt("CartType", lCartType);
                DataMethods2.glDBExecutePQ(oClientInfo, "UPDATE tdWPShoppingCarts SET CartType=@CartType WHERE ShoppingCartID=@ShoppingCartID", oParams);
            }
            return lOrderID;
        }

        /// <summary>The cart is done: it keeps the ID of its final order and takes type lCartType; the visitor's next product goes into a new cart.</summary>
        public static void gAfterOrderFinalSave(PortalInfo oPortalInfo, SalesOrder oSalesOrder, int lOrderID, int lShoppingCartID, int lCartType)
        {
            var oParams = new QueryParams("ShoppingCartID", lShoppingCartID);
            oParams.AddParamInt("OrderID", lOrderID);
            oParams.AddParamInt("CartType", lCartType);
            DataMethods2.glDBExecutePQ(oPortalInfo.oClientInfo, "UPDATE tdWPShoppingCarts SET OrderID=@OrderID, CartType=@CartType WHERE ShoppingCartID=@ShoppingCartID", oParams);
            if (ShoppingCartFunctions.glGetCurrentShoppingCart(oPortalInfo) == lShoppingCartID) ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortalInfo, 0);
        }

        /// <summary>Prints the order's document (print form or SmartReport) into the archive on a background thread, with its own copy of the session (a ClientInfo's connection is not shared between threads).</summary>
        public static bool gbCreateSalesOrderArchiveDocumentAsync(ClientInfo oClientInfo, int lShopID, int lOrderID, int lPrintFormID, int lSmartReportID)
        {
            oClientInfo = ClientLogin.goGetClientInfoCopy(oClientInfo);
            // A failing print (e.g. no print form to be had) is logged: on its own thread it would end the web host.
            var oThread = new Thread(() =>
            {
                try { ToolFunctions.glCreateOrderDocument(oClientInfo, lOrderID, lPrintFormID, ToolFunctions.wfEnumOrderType.Sales, true, "", "", "", true, "", lSmartReportID); }
                catch (System.Exception ex) { oClientInfo.LogSysEvent("Archivbeleg des Auftrags " + lOrderID + ": " + ex.Message, dorrador.Sys.Tools.wfEnumEventLogEntryTypes.Error); }
            });
            oThread.IsBackground = true;
            oThread.Start();
            return true;
        }
    }
}
