using dorrador.FrontendApp.WebPortal.Base;
using dorrador.Sys.Data;

namespace dorrador.FrontendApp.WebPortal.Shop
{
    /// <summary>The types of a visitor's cart (tdWPShoppingCarts.CartType); an ordered cart is 4.</summary>
    public enum ECartType
    {
        Cart = 1,
        WishList = 2,
        Order = 4
    }

    /// <summary>
    /// The visitor's carts (tdWPShoppingCarts with positions in tdWPShoppingCartPos): the
    /// current cart of a type (1 cart, 2 wish list) is the portal parameter
    /// Shop_CurrentShoppingCart_ + type.
    /// </summary>
    public class ShoppingCartFunctions
    {
        static string msParam(int lCartType)
        {
            return "Shop_CurrentShoppingCart_" + lCartType.ToString();
        }

        /// <summary>The current cart of the type; 0 when there is none or its row is gone.</summary>
        public static int glGetCurrentShoppingCart(PortalInfo oPortalInfo, int lCartType = 1)
        {
            int lCartID = Toolfunctions.glGetWebPortalParam(oPortalInfo, msParam(lCartType));
            if (lCartID == 0) return 0;
            return DataMethods.gbDBExistsPQ(oPortalInfo.oClientInfo, "ShoppingCartID", "tdWPShoppingCarts", "ShoppingCartID=@ShoppingCartID",
                new QueryParams("ShoppingCartID", lCartID)) ? lCartID : 0;
        }

        public static bool gbSetCurrentShoppingCart(PortalInfo oPortalInfo, int lShoppingCartID, int lCartType = 1)
        {
            return Toolfunctions.gbSetWebPortalParam(oPortalInfo, msParam(lCartType), lShoppingCartID);
        }

        /// <summary>Makes a new cart of the type for the visitor in the current shop; returns its ID (0 on failure).</summary>
        public static int glCreateShoppingCart(PortalInfo oPortalInfo, int lCartType = 1)
        {
            ClientInfo oClientInfo = oPortalInfo.oClientInfo;
            var oParams = new QueryParams("ShopID", ShopFunctions.glGetCurrentShopID(oPortalInfo));
            oParams.AddParamInt("CartType", lCartType);
            oParams.AddParamString("ClientID", oClientInfo.sClientID);
            oParams.AddParamInt("ContactID", oPortalInfo.oLogInInfo.lContactID);
            oParams.AddParamInt("AddressID", oPortalInfo.oLogInInfo.lAddressID);
            oParams.AddParamInt("CustomerID", ProductFunctions.glGetTemplateCustomer(oPortalInfo));
            int lCartID = RecordID.glGetNextRecordID(oClientInfo, "tdWPShoppingCarts");
            oParams.AddParamInt("ShoppingCartID", lCartID);
            if (DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdWPShoppingCarts (ShoppingCartID,ShopID,CartType,ClientID,ContactID,AddressID,CustomerID,CreateDate) " +
                "VALUES (@ShoppingCartID,@ShopID,@CartType,@ClientID,@ContactID,@AddressID,@CustomerID,GETDATE())", oParams) != 1) return 0;
            return lCartID;
        }

        /// <summary>The customer's currency.</summary>
        public static string gsGetCurrUnit(PortalInfo oPortalInfo)
        {
            return DataMethods.gsGetDBValuePQ(oPortalInfo.oClientInfo, "CurrencyUnit", "tdCustomers", "CustomerID=@CustomerID",
                new QueryParams("CustomerID", ProductFunctions.glGetTemplateCustomer(oPortalInfo)));
        }

        /// <summary>Whether the customer is shown net prices (tdCustomers.PriceType 0; a gross customer has -1).</summary>
        public static bool gbNetPrices(PortalInfo oPortalInfo)
        {
            return !DataMethods.gbGetDBValuePQ(oPortalInfo.oClientInfo, "PriceType", "tdCustomers", "CustomerID=@CustomerID",
                new QueryParams("CustomerID", ProductFunctions.glGetTemplateCustomer(oPortalInfo)), false);
        }

        static int mlGetCartValue(PortalInfo oPortalInfo, string sField)
        {
            int lCartID = glGetCurrentShoppingCart(oPortalInfo);
            if (lCartID == 0) return 0;
            return DataMethods.glGetDBValuePQ(oPortalInfo.oClientInfo, sField, "tdWPShoppingCarts", "ShoppingCartID=@ShoppingCartID",
                new QueryParams("ShoppingCartID", lCartID));
        }

        static bool mbSetCartValue(PortalInfo oPortalInfo, string sField, int lValue)
        {
            int lCartID = glGetCurrentShoppingCart(oPortalInfo);
            if (lCartID == 0) return false;
            var oParams = new QueryParams("ShoppingCartID", lCartID);
            oParams.AddParamInt("Value", lValue);
            return DataMethods2.glDBExecutePQ(oPortalInfo.oClientInfo, "UPDATE tdWPShoppingCarts SET " + sField + "=@Value WHERE ShoppingCartID=@ShoppingCartID", oParams) == 1;
        }

        public static int glGetDeliveryAddressID(PortalInfo oPortalInfo)
        {
            return mlGetCartValue(oPortalInfo, "DeliveryAddressID");
        }

        public static int glGetPaymentAddressID(PortalInfo oPortalInfo)
        {
            return mlGetCartValue(oPortalInfo, "PaymentAddressID");
        }

        public static bool gbSetDeliveryAddressID(PortalInfo oPortalInfo, int lAddressID)
        {
            return mbSetCartValue(oPortalInfo, "DeliveryAddressID", lAddressID);
        }

        public static bool gbSetPaymentAddressID(PortalInfo oPortalInfo, int lAddressID)
        {
            return mbSetCartValue(oPortalInfo, "PaymentAddressID", lAddressID);
        }

        /// <summary>
        /// Position sums (price x quantity) and the tax in them: added to a net price, contained
        /// in a gross one.
        /// </summary>
        public static bool gbRecalcShoppingCart(PortalInfo oPortalInfo, int lShoppingCartID)
        {
            mPriceCoupons(oPortalInfo, lShoppingCartID);
            string sTax = gbNetPrices(oPortalInfo) ? "ROUND(Price*Quantity*TaxRate/100,2)" : "ROUND(Price*Quantity*TaxRate/(100+TaxRate),2)";
            return DataMethods2.glDBExecutePQ(oPortalInfo.oClientInfo, "UPDATE tdWPShoppingCartPos SET PriceS=Price*Quantity, TaxAmount=" + sTax +
                " WHERE ShoppingCartID=@ShoppingCartID", new QueryParams("ShoppingCartID", lShoppingCartID)) >= 0;
        }

        /// <summary>
        /// A redeemed coupon's position (CouponNumberID) is a deduction of the coupon's value from
        /// what the goods and the coupons before it leave: the shop's coupon price (006
        /// Coupons.gcGetCouponPrice, a part built on this one, so named at run time).
        /// </summary>
        static void mPriceCoupons(PortalInfo oPortalInfo, int lShoppingCartID)
        {
            var oParams = new QueryParams("ShoppingCartID", lShoppingCartID);
            FastRecordset frs = DataMethods.gfrsGetFastRecordsetPQ(oPortalInfo.oClientInfo, "PosID,CouponNumberID", "tdWPShoppingCartPos",
                "ShoppingCartID=@ShoppingCartID AND CouponNumberID>0", oParams, "", "PosID");
            if (frs == null || frs.EOF) return;
            var oCart = new ShoppingCart();
            oCart.bLoad(oPortalInfo, lShoppingCartID);
            object[] aoArgs = { oPortalInfo, 0, DataMethods.gcGetDBValuePQ(oPortalInfo.oClientInfo, "SUM(Price*Quantity)", "tdWPShoppingCartPos",
                "ShoppingCartID=@ShoppingCartID AND ISNULL(CouponNumberID,0)=0", oParams), gbNetPrices(oPortalInfo), oCart.glGetMainTaxKey(oPortalInfo), gsGetCurrUnit(oPortalInfo) };
            System.Reflection.MethodInfo oPrice = System.Type.GetType("dorrador.FrontendApp.WebPortal.Shop.Coupons, dorrador.FrontendApp.WebPortal.Shop", true).GetMethod("gcGetCouponPrice");
            for (; !frs.EOF; frs.MoveNext())
            {
                aoArgs[1] = frs[1].lValue;
                decimal cPrice = (decimal)oPrice.Invoke(null, aoArgs);
                aoArgs[2] = (decimal)aoArgs[2] - cPrice;
                var oPos = new QueryParams("PosID", frs[0].lValue);
                oPos.AddParam("Price", -cPrice);
                DataMethods2.glDBExecutePQ(oPortalInfo.oClientInfo, "UPDATE tdWPShoppingCartPos SET Price=@Price WHERE PosID=@PosID", oPos);
            }
        }
    }
}
