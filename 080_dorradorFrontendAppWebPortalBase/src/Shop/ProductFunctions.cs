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

        /// <summary>The customer's sales tax key for a product valid today (product 0: the key of the tax matrix without a product).</summary>
        public static int glGetTaxKey(PortalInfo oPortalInfo, int lProductID = 0)
        {
            ClientInfo oClientInfo = oPortalInfo.oClientInfo;
            FastRecordset frs = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "Taxation,TaxEUCountry", "tdCustomers", "CustomerID=@CustomerID",
                new QueryParams("CustomerID", glGetTemplateCustomer(oPortalInfo)));
            if (frs == null || frs.EOF) return 0;
            int lTaxGroup = Tax.glGetTaxGroup(oClientInfo, true, lProductID, frs[0].lValue, frs[1].sValue);
            return Tax.glGetTaxKey(oClientInfo, lTaxGroup, frs[1].sValue, DateTime.Today);
        }

        /// <summary>
        /// The clause of a shop's product list: active, not hidden products of the shop's start
        /// catalog and assigned catalogs that the customer may see, narrowed by the visitor's
        /// search text (portal parameter SearchText) unless the list takes no search.
        /// </summary>
        public static string gsGetProductListClause(PortalInfo oPortalInfo, string sDataSourceName, string sListName, bool bNoSearch)
        {
            string sClause = "tdProducts.InActive=0 AND tdWebshopProducts.HideProduct=0";
            string sMain = ShopFunctions.msGetMainCatalogClause(oPortalInfo);
            if (sMain != "") sClause += " AND " + sMain;
            string sApproval = ShopFunctions.msGetApprovalClause(oPortalInfo);
            if (sApproval != "") sClause += " AND " + sApproval;
            string sAssign = ShopFunctions.gsGetCatalogAssignClause(oPortalInfo);
            if (sAssign != "")
                sClause += " AND tdProducts.ProductID IN (SELECT ProductID FROM tdProductCatalogProducts WHERE CatalogID IN (SELECT tdProductCatalogs.CatalogID FROM tdProductCatalogs WHERE " + sAssign + "))";
            string sSearch = bNoSearch ? "" : Toolfunctions.gsGetWebPortalParam(oPortalInfo, "SearchText").Trim();
            if (sSearch != "")
            {
                string sLike = DataTools.gsStr2Sql("%" + sSearch + "%");
                sClause += " AND (tdProducts.ProductNumber LIKE " + sLike + " OR tdProducts.Name1 LIKE " + sLike + ")";
            }
            return sClause;
        }

        /// <summary>
        /// Sets of a combination product (tdProductCombinations) that its stock parts allow in the
        /// division: lMode 0 from stock, 1 from availability (stock plus planned quantities).
        /// </summary>
        public static bool gbGetCombinationsStock(ClientInfo oClientInfo, int lProductID, int lVariantID, int lMode, ref decimal cStock, int lDivisionNr)
        {
            QueryParams oParams = new QueryParams();
            oParams.AddParam("MainProductID", lProductID);
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "c.SubProductID,c.Quantity", "tdProductCombinations c INNER JOIN tdProducts p ON c.SubProductID=p.ProductID INNER JOIN tdProductTypes t ON p.ProductType=t.ProductTypeID",
                "c.MainProductID=@MainProductID AND t.IsStock<>0", oParams);
            bool bFirst = true;
            cStock = 0;
            while (!rs.EOF)
            {
                decimal cQuantity = rs.get_Item("Quantity").cValue;
                if (cQuantity > 0)
                {
                    string sClause = "ProductID=" + rs.get_Item("SubProductID").lValue + " AND DivisionNr=" + lDivisionNr;
                    decimal cPart = DataMethods.gcGetDBValue(oClientInfo, "Stock", "tdProductStockInfo", sClause + " AND VariantID=0", 0);
                    if (lMode == 1) cPart += DataMethods.gcGetDBValue(oClientInfo, "SUM(Quantity)", "tdProductPlanning", sClause, 0);
                    decimal cSets = Math.Max(0, Math.Floor(cPart / cQuantity));
                    if (bFirst || cSets < cStock) cStock = cSets;
                    bFirst = false;
                }
                rs.MoveNext();
            }
            return true;
        }
}
}
