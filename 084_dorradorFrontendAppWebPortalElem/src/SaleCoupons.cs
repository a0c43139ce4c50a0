/*
 * Lets a visitor put a coupon into the shopping cart. bDraw renders a form that posts back to the
 * current page with the CouponID and this element's id. The form holds the child elements, a
 * submit button and a hidden default print layout id. bExecuteCmd handles that post: it decides
 * the coupon value and adds the coupon's product to the cart. It then overwrites that cart
 * position with the coupon data, recalculates the cart and optionally sets a redirect.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.Shop;
using dorrador.FrontendApp.WebPortal.BaseUpdates;

namespace dorrador.FrontendApp.WebPortal.Elements.ShopAdd
{
    public class SaleCoupons : dorrador.FrontendApp.WebPortal.Base.WPElement
    {
        #region Methods

        public override bool bDraw(dorrador.Sys.Tools.FastString osHTML)
        {
            if (!bReadProps()) return false;
            else
            {
                // Class names for the form and the button. Each one is only written when it is not
                // blank.
                string sForm = Toolfunctions.gsGetClassName(oProps, "Form");
                string sButton = Toolfunctions.gsGetClassName(oProps, "Button");
                int CouponID = Toolfunctions.glGetWebPortalParam(moPortalInfo, "CouponID");
                // The link carries CouponID and this element's id, so the post can be routed back
                // with the coupon still identified.
                string sLink = dorrador.FrontendApp.WebPortal.Base.Links.gsGetPageLink(moPortalInfo, moPage.lCurrentPageID, 0, false, "CouponID=" + CouponID.ToString(), base.lElementID);
                osHTML.bAppend("<form ");
                osHTML.bAppend(" id=\"" + base.sElementName + "_form\" ");
                osHTML.bAppend(" method=\"post\" action=\"" + sLink + "\" ");
                if (!string.IsNullOrWhiteSpace(sForm))
                    osHTML.bAppend(" class=\"" + sForm + "\" ");
                osHTML.bAppend(">");

                // Child elements are drawn inside the form, so their inputs (such as CouponValue
                // and CouponText, read by bExecuteCmd) are submitted with it.
                this.bDrawChildElements(osHTML);

                osHTML.bAppend("<button type=\"submit\" id=\"" + base.sElementName + "_submit\" ");
                if (!string.IsNullOrWhiteSpace(sButton))
                    osHTML.bAppend(" class=\"" + sButton + "\" ");
                osHTML.bAppend(">");
                // The caption comes from the element's Button text. An empty text falls back to a
                // fixed default passed through user-language translation.
                string sCaption = base.gsGetShortText("Button");
                if (string.IsNullOrEmpty(sCaption))
                    sCaption = Dictionary.gsTranslateUserLanguage(moPortalInfo.oClientInfo, "In den Warenkorb", moPortalInfo.sLanguage);
                osHTML.bAppend(sCaption);
                osHTML.bAppend("</button>");
                // The coupon's default print layout is the row with IsDefault=-1. If no such row
                // exists, 0 is posted.
                int lLayoutID = DataMethods.glGetDBValue(moPortalInfo.oClientInfo, "LayoutID", "tdCouponPrintLayouts", "CouponID=" + CouponID.ToString() + " AND IsDefault=-1", 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                osHTML.bAppend("<input type=\"hidden\" value=\"" + lLayoutID.ToString() + "\" name=\"CouponLayoutID\" id=\"" + base.sElementName + "_layoutID\" />");

                osHTML.bAppend("</form>");

                return true;
            }
        }

        /// <summary>
        /// Seeds the Coupons data source and the button caption. Unlike the rating elements, it
        /// returns true without calling the base implementation.
        /// </summary>
        public override bool bOnInsertNewElement(dorrador.Sys.Data.ClientInfo oClientInfo)
        {
            EditTools.gbSetElementPropertyValue(oClientInfo, base.lElementID, "Datasource", "Coupons");
            EditTools.gbSetElementTextTrans(oClientInfo, base.lElementID, "Button", "In den Warenkorb", false);
            return true;
        }

        public override bool bExecuteCmd()
        {
            if (!bReadProps()) return false;
            else
            {
                // The posted value is only kept when the coupon takes its value from the sales
                // position.
                decimal couponValue = DataTypeFunctions.gcCCur(moPortalInfo.oRequest.Form["CouponValue"]);
                string couponText = moPortalInfo.oRequest.Form["CouponText"];
                StringFunctions.gbRemoveXSS(ref couponText);
                int lCouponID = Toolfunctions.glGetWebPortalParam(moPortalInfo, "CouponID");
                Recordset rsCoupon = DataMethods.grsGetDBRecordset(moPortalInfo.oClientInfo, "*", "tdCoupons", "CouponID=" + lCouponID.ToString(), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                // If it does not, the stored CouponValue replaces whatever was posted. If it does,
                // a negative posted value aborts with false before the cart is touched.
                bool bValueFromSalesPos = rsCoupon["CouponValueFromSalesPos"].bValue;
                if(!bValueFromSalesPos)
                    couponValue = DataMethods.gcGetDBValue(moPortalInfo.oClientInfo, "CouponValue", "tdCoupons", "CouponID=" + lCouponID.ToString(), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                else if (couponValue < 0)
                    return false;
                // The layout id comes from the hidden field that bDraw rendered.
                int lLayoutID = DataTypeFunctions.glCInt(moPortalInfo.oRequest.Form["CouponLayoutID"]);
                // WebshopDesc is preferred and CouponDesc is the fallback. The chosen text is then
                // translated into the visitor's language.
                string sCouponDesc = rsCoupon["WebshopDesc"].sValue;
                if (string.IsNullOrWhiteSpace(sCouponDesc))
                    sCouponDesc = rsCoupon["CouponDesc"].sValue;
                sCouponDesc = Dictionary.gsTranslateUserLanguage(moPortalInfo.oClientInfo, sCouponDesc, moPortalInfo.sLanguage);
                // The cart id is fetched so the same cart can be recalculated after its position
                // has been changed.
                int shoppingCartID = ShoppingCartFunctions.glGetCurrentShoppingCart(moPortalInfo);
                // Adds the coupon's linked product. The returned position id is the row that gets
                // overwritten below.
                int POSID = ShopFunctions.glAddProduct(moPortalInfo, rsCoupon["ProductID"].lValue, 0, 1, 1, true);

                // The SET clause renames the position and marks the price as manual (-1). It sets
                // Price and PriceS to the coupon value and stores the coupon id, layout, value and
                // sanitised text.
                string sql = "Name1= " + sCouponDesc.gs2Sql();
                sql += ", SaleCouponLayoutID=" + lLayoutID.ToString();
                sql += ", PriceManual=-1, Price = " + couponValue.gs2Sql();
                sql += ", PriceS=" + couponValue.gs2Sql();
                sql += ",SaleCouponID=" + lCouponID.ToString();
                sql += ",SaleCouponValue=" + couponValue.gs2Sql();
                sql += ",SaleCouponText=" + couponText.gs2Sql();
                
                DataMethods2.glDBUpdate(moPortalInfo.oClientInfo, "tdWPShoppingCartPos", sql, "PosID=" + POSID.ToString());
                // The recalculation must follow the update so the cart totals use the overridden
                // price.
                ShoppingCartFunctions.gbRecalcShoppingCart(moPortalInfo, shoppingCartID);

                // A positive TargetPageID redirects to that page. Otherwise no redirect is set.
                int lNextPage = base.oProps.get_lProp("TargetPageID", 0);
                if (lNextPage > 0)
                    moPortalInfo.sRedirectLink = dorrador.FrontendApp.WebPortal.Base.Links.gsGetPageLink(moPortalInfo, lNextPage);

                return true;
            }
        }

        #endregion Methods
    }
}
