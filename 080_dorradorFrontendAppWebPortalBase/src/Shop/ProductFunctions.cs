using System;
using dorrador.BusinessTasks.Sales.Prices;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.Sys.Data;
using dorrador.Sys.Main;

namespace dorrador.FrontendApp.WebPortal.Shop
{
    /// <summary>
    /// Product figures of the shop for the visitor: prices, discounts and tax keys are those of
    /// the logged-in customer, else of the shop's template customer (tdWPShops.TemplateCustomerID).
    /// </summary>
    public class ProductFunctions
    {
        public static int glGetTemplateCustomer(PortalInfo oPortalInfo)
        {
            if (oPortalInfo.oLogInInfo.lCustomerID != 0) return oPortalInfo.oLogInInfo.lCustomerID;
            return DataMethods.glGetDBValuePQ(oPortalInfo.oClientInfo, "TemplateCustomerID", "tdWPShops", "ShopID=@ShopID",
                new QueryParams("ShopID", ShopFunctions.glGetCurrentShopID(oPortalInfo)));
        }

        /// <summary>The customer's price; bIgnoreCache asks the price rules directly rather than the session's price cache.</summary>
        public static decimal gcGetProductPrice(PortalInfo oPortalInfo, int lProductID, int lVariantID, decimal cQuantity = 1m, string sUnit = "", bool bIgnoreCache = false)
        {
            int lCustomerID = glGetTemplateCustomer(oPortalInfo);
            int lVariant = lVariantID > 0 ? lVariantID : -1;
            if (bIgnoreCache)
                return SalesPrices.gcGetProductPrice(oPortalInfo.oClientInfo, lCustomerID, lProductID, cQuantity, lVariant, sUnit);
            return PriceCache.gcGetProductPrice(oPortalInfo.oClientInfo, lCustomerID, lProductID, cQuantity, sUnit, lVariant);
        }

        public static decimal gcGetProductDiscount(PortalInfo oPortalInfo, int lProductID, int lVariantID, decimal cQuantity = 1m)
        {
            return SalesPrices.gcGetProductDiscount(oPortalInfo.oClientInfo, glGetTemplateCustomer(oPortalInfo), lProductID, cQuantity, lVariantID > 0 ? lVariantID : -1);
        }

        /// <summary>The product's price in a price list, in the cart's currency and price mode.</summary>
        public static decimal gcGetProductPriceListPrice(PortalInfo oPortalInfo, int lProductID, int lVariantID, int lPriceListID)
        {
            int lDecimals = 2;
            return SalesPrices.gcGetPriceListProductPrice(oPortalInfo.oClientInfo, lProductID, 1m, ShoppingCartFunctions.gsGetCurrUnit(oPortalInfo),
                !ShoppingCartFunctions.gbNetPrices(oPortalInfo), DateTime.Today, glGetTaxKey(oPortalInfo), ref lDecimals, "", lPriceListID, 0,
                lVariantID > 0 ? lVariantID : -1);
        }

        /// <summary>The customer's sales tax key for a product (0: the customer's key of the tax matrix without a product).</summary>
        public static int glGetTaxKey(PortalInfo oPortalInfo, int lProductID = 0)
        {
            ClientInfo oClientInfo = oPortalInfo.oClientInfo;
            FastRecordset frs = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "Taxation,TaxEUCountry", "tdCustomers", "CustomerID=@CustomerID",
                new QueryParams("CustomerID", glGetTemplateCustomer(oPortalInfo)));
            if (frs == null || frs.EOF) return 0;
            int lTaxGroup = Tax.glGetTaxGroup(oClientInfo, true, lProductID, frs[0].lValue, frs[1].sValue);
            return Tax.glGetTaxKey(oClientInfo, lTaxGroup, frs[1].sValue, oClientInfo.oClientProperties.dtBookingDate);
        }
    }
}
