/*
 * Connects the shop front end to the sales coupon methods: checking a coupon number, checking the
 * cart's position sum against a coupon minimum, redeeming a coupon into the cart and pricing it.
 * Every method takes the PortalInfo and works through its ClientInfo. Cart access goes through
 * ShoppingCartFunctions, so the session's current cart is used. gbAddCouponToCart records some
 * failures in oClientInfo.oErrors and returns false silently on others. gcGetCouponPrice lets
 * event subscribers change the price before it is capped.
 */
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.BusinessTasks.Sales.Coupons;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;

namespace dorrador.FrontendApp.WebPortal.Shop
{
    public class Coupons
    {
        /// <summary>
        /// Passes the logged-in address along, so the check is made for the current customer and
        /// not just the number.
        /// </summary>
        public static CouponMethods.wfSalesCouponErrors glCheckCoupon(PortalInfo oPortalInfo, string sCouponNumber)
        {
            return CouponMethods.glCheckCoupon(oPortalInfo.oClientInfo, sCouponNumber, oPortalInfo.oLogInInfo.lAddressID);
        }


        /// <summary>
        /// Returns false on any zero lookup: an unknown coupon number, no current cart, or a cart
        /// that fails to load. Only then does the minimum-sum rule decide.
        /// </summary>
        public static bool gbCheckCouponMinPosSum(PortalInfo oPortalInfo, string sCouponNumber)
        {
            int lCouponNumberID = CouponMethods.glGetNumberID(oPortalInfo.oClientInfo, sCouponNumber);
            if (lCouponNumberID == 0)
                return false;
            int lShoppingCartID = ShoppingCartFunctions.glGetCurrentShoppingCart(oPortalInfo);
            if (lShoppingCartID == 0)
                return false;
            ShoppingCart oShoppingCart = new ShoppingCart();
            if (!oShoppingCart.bLoad(oPortalInfo, lShoppingCartID))
                return false;
            // Recalculates before reading tmpPosSum, so the sum reflects the cart's current
            // positions and not a stored value.
            oShoppingCart.bRecalc(oPortalInfo);

            decimal cPosSum = oShoppingCart.oMember.get_cProp("tmpPosSum", 0M);
            // Net or gross mode, main tax key and currency are passed on so the coupon minimum is
            // compared on the same basis as the cart sum.
            bool bNetPrices = ShoppingCartFunctions.gbNetPrices(oPortalInfo);
            int lTaxKey = oShoppingCart.glGetMainTaxKey(oPortalInfo);
            string sCurrUnit = ShoppingCartFunctions.gsGetCurrUnit(oPortalInfo);

            return CouponMethods.gbCheckMinPosSum(oPortalInfo.oClientInfo, lCouponNumberID, cPosSum, bNetPrices, lTaxKey, sCurrUnit);
        }

        public static bool gbAddCouponToCart(PortalInfo oPortalInfo, string sCouponNumber)
        {
            // MaxCouponAmount is a per-shop limit with three outcomes. Zero rejects every coupon.
            // A positive value caps how many coupons a cart may hold. A negative value skips the
            // cap and the cart preparation entirely.
            int lMaxCouponAmount = DataMethods.glGetDBValue(oPortalInfo.oClientInfo, "MaxCouponAmount", "tdWPShops", "ShopID=" + ShopFunctions.glGetCurrentShopID(oPortalInfo).ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (lMaxCouponAmount == 0)
            {
                oPortalInfo.oClientInfo.oErrors.bAdd(Dictionary.gsTranslateUserLanguage(oPortalInfo.oClientInfo, "Es können zur Zeit leider keine Gutscheine eingelöst werden.", oPortalInfo.sLanguage));
                return false;
            }

            int lShoppingCartID;
            if (lMaxCouponAmount > 0)
            {
                // The cap is counted on shopping cart type 1, which is created and made current if
                // missing, so the count below always refers to a real cart.
                lShoppingCartID = ShoppingCartFunctions.glGetCurrentShoppingCart(oPortalInfo, 1);
                if (lShoppingCartID == 0)
                {
                    lShoppingCartID = ShoppingCartFunctions.glCreateShoppingCart(oPortalInfo, 1);
                    if (lShoppingCartID == 0)
                    {
                        oPortalInfo.oClientInfo.oErrors.bAdd(Dictionary.gsTranslateUserLanguage(oPortalInfo.oClientInfo, "Fehler beim Erzeugen des Warenkorbs.", oPortalInfo.sLanguage));
                        return false;
                    }
                    ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortalInfo, lShoppingCartID, 1);
                }

                // Im Warenkorb bereits vorhandene Gutscheine zählen
                int iCouponPos = DataMethods.glGetDBCount(oPortalInfo.oClientInfo, "tdWPShoppingCartPos", "ShoppingCartID=" + lShoppingCartID.ToString() + " AND CouponNumberID > 0", "*", PublicEnums.wfEnumDataSources.wfDataSourceData);

                // For example, with a limit of 2 and two positions that already carry a
                // CouponNumberID, a third coupon is refused.
                if (iCouponPos >= lMaxCouponAmount)
                {
                    oPortalInfo.oClientInfo.oErrors.bAdd(Dictionary.gsTranslateUserLanguage(oPortalInfo.oClientInfo, "Für diese Bestellung sind keine weiteren Gutscheine mehr möglich.", oPortalInfo.sLanguage));
                    return false;
                }
            }

            ClientInfo oClientInfo = oPortalInfo.oClientInfo;

            // The coupon number resolves to its coupon, and the coupon to the product that
            // represents it in the cart. A zero at any step ends the method with false and records
            // no error.
            int lNumberID = CouponMethods.glGetNumberID(oClientInfo, sCouponNumber);
            if (lNumberID == 0)
                return false;

            int lCouponID = CouponMethods.glGetCouponID(oClientInfo, lNumberID);
            if (lCouponID == 0)
                return false;

            int lProductID = CouponMethods.glGetProductID(oClientInfo, lCouponID);
            if (lProductID == 0)
                return false;

            // Coupon mit Preis 0 in den ShoppingCart einfuegen und damit Coupon verbrauchen
            int lPosID = ShopFunctions.glAddProduct(oPortalInfo, lProductID, 0, 1, 1, true);
            // If the product cannot be added, the coupon is not marked used, because marking it
            // comes after this point.
            if (lPosID == 0)
                return false;

            // Coupon als verbraucht setzen und Coupon Info in den ShoppingCart schreiben
            lNumberID = CouponMethods.glSetCouponUsed(oClientInfo, lNumberID, oPortalInfo.oLogInInfo.lAddressID, oPortalInfo.oLogInInfo.lContactID);
            //Bei Mehrfachgutscheinen kann gleichzeitig wieder der Anzahlwert zurückgesetzt werden, damit der Gutschein direkt wieder verfügbar ist
            if (0 != DataMethods.glGetDBValue(oClientInfo, "MultiUse", "tdCouponNumbers INNER JOIN tdCoupons ON tdCoupons.CouponID=tdCouponNumbers.CouponID", "NumberID = " + lNumberID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData))
                DataMethods2.glDBUpdate(oClientInfo, "tdCouponNumbers", "CouponUsed=0", "NumberID=" + lNumberID.ToString());

            // Links the zero-priced position to the coupon number and stores the entered number as
            // the position's text. The coupon number is passed through gsStr2Sql.
            DataMethods2.glDBUpdate(oClientInfo, "tdWPShoppingCartPos", "CouponNumberID=" + lNumberID.ToString() + ",TextInfo=" + DataTools.gsStr2Sql(sCouponNumber), "PosID=" + lPosID.ToString());

            // Warenkorb neu berechnen
            lShoppingCartID = DataMethods.glGetDBValue(oClientInfo, "ShoppingCartID", "tdWPShoppingCartPos", "PosID=" + lPosID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            ShoppingCartFunctions.gbRecalcShoppingCart(oPortalInfo, lShoppingCartID);

            return true;
        }

        /// <summary>
        /// Chooses the base value by coupon kind, lets subscribers adjust it, and never returns
        /// more than cPosSum.
        /// </summary>
        public static decimal gcGetCouponPrice(PortalInfo oPortalInfo, int lCouponNumberID, decimal cPosSum, bool bNetPrices, int lTaxKey, string sCurrUnit)
        {
            decimal cCouponValue;
            // MultiUse value 3 takes the number's current remaining value. Every other value takes
            // the coupon's price, computed from the position sum, price mode, tax key and
            // currency.
            if (3 == DataMethods.glGetDBValue(oPortalInfo.oClientInfo, "MultiUse", "tdCouponNumbers INNER JOIN tdCoupons ON tdCoupons.CouponID=tdCouponNumbers.CouponID", "NumberID = " + lCouponNumberID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData))
                cCouponValue = CouponNumberMethods.gcGetCurrentCouponNumberValue(oPortalInfo.oClientInfo, lCouponNumberID, 0);
            else
                cCouponValue = CouponMethods.gcGetCouponPrice(oPortalInfo.oClientInfo, lCouponNumberID, cPosSum, bNetPrices, lTaxKey, sCurrUnit);

            var oDO = new DynamicObject();
            oDO.set_Prop("PortalInfo", oPortalInfo);
            oDO.set_Prop("CouponNumberID", lCouponNumberID);
            oDO.set_Prop("PosSum", cPosSum);
            oDO.set_Prop("NetPrices", bNetPrices);
            oDO.set_Prop("TaxKey", lTaxKey);
            oDO.set_Prop("CurrUnit", sCurrUnit);
            oDO.set_Prop("Price", cCouponValue);

            // The after-event "GetCouponPrice" receives every input plus the current Price and may
            // overwrite Price. The value read back is used from here on, defaulting to 0.
            SysEvents.gbRaiseAfterEventObject(oPortalInfo.oClientInfo, "WebPortal", "GetCouponPrice", "", oDO);
            cCouponValue = oDO.get_cProp("Price", 0);

            // Caps the coupon at the position sum. For example, a coupon worth 50 against a sum of
            // 30 returns 30.
            if (cCouponValue > cPosSum)
                cCouponValue = cPosSum;

            return cCouponValue;
        }
    }
}
