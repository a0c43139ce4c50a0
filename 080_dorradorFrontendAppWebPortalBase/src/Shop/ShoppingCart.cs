using dorrador.FrontendApp.WebPortal.Base;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.FrontendApp.WebPortal.Shop
{
    /// <summary>A visitor's cart: its row of tdWPShoppingCarts as members, with the sums a recalculation leaves.</summary>
    public class ShoppingCart
    {
        public DynamicObject oMember = new DynamicObject();
        int mlShoppingCartID;

        public bool bLoad(PortalInfo oPortalInfo, int lShoppingCartID)
        {
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oPortalInfo.oClientInfo, "*", "tdWPShoppingCarts", "ShoppingCartID=@ShoppingCartID",
                new QueryParams("ShoppingCartID", lShoppingCartID));
            if (rs == null || rs.EOF) return false;
            mlShoppingCartID = lShoppingCartID;
            oMember = new DynamicObject();
            return DynamicObjectTools.gbInit(oMember, rs);
        }

        /// <summary>Recalculates the positions; tmpPosSum is then the sum of the goods positions (coupons left out).</summary>
        public bool bRecalc(PortalInfo oPortalInfo)
        {
            if (!ShoppingCartFunctions.gbRecalcShoppingCart(oPortalInfo, mlShoppingCartID)) return false;
            oMember.set_Prop("tmpPosSum", DataMethods.gcGetDBValuePQ(oPortalInfo.oClientInfo, "SUM(PriceS)", "tdWPShoppingCartPos",
                "ShoppingCartID=@ShoppingCartID AND ISNULL(CouponNumberID,0)=0", new QueryParams("ShoppingCartID", mlShoppingCartID)));
            return true;
        }

        /// <summary>The tax key carrying the largest position sum; the customer's key for an empty cart.</summary>
        public int glGetMainTaxKey(PortalInfo oPortalInfo)
        {
            FastRecordset frs = DataMethods.gfrsGetFastRecordsetPQ(oPortalInfo.oClientInfo, "TaxKey", "tdWPShoppingCartPos",
                "ShoppingCartID=@ShoppingCartID", new QueryParams("ShoppingCartID", mlShoppingCartID), "TaxKey", "SUM(PriceS) DESC");
            if (frs != null && !frs.EOF) return frs[0].lValue;
            return ProductFunctions.glGetTaxKey(oPortalInfo);
        }
    }
}
