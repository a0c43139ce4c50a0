using dorrador.FrontendApp.WebPortal.Base;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.FrontendApp.WebPortal.Shop
{
    /// <summary>
    /// The portal's shop (row of tdWPShops): which shop is current, the clauses that narrow
    /// catalogs and products to the shop's assignments and approvals, and putting products into
    /// the visitor's cart.
    /// </summary>
    public class ShopFunctions
    {
        /// <summary>The shop named by the portal parameter ShopID, else the portal's first shop.</summary>
        public static int glGetCurrentShopID(PortalInfo oPortalInfo)
        {
            int lShopID = Toolfunctions.glGetWebPortalParam(oPortalInfo, "ShopID");
            if (lShopID != 0) return lShopID;
            FastRecordset frs = DataMethods.gfrsGetFastRecordsetPQ(oPortalInfo.oClientInfo, "ShopID", "tdWPShops", "PortalID=@PortalID",
                new QueryParams("PortalID", oPortalInfo.lPortalID), "", "ShopID");
            return frs == null || frs.EOF ? 0 : frs[0].lValue;
        }

        /// <summary>
        /// The coupons sold in the cart (positions with a SaleCouponID): the PDF of each one's print
        /// layout (tdCouponPrintLayouts.DocumentID) is added to sDocumentIDs ("," between), as the
        /// order mail's attachments.
        /// </summary>
        public static void gAddSaleCouponDocuments(PortalInfo oPortalInfo, int lShoppingCartID, ref string sDocumentIDs)
        {
            FastRecordset frs = DataMethods.gfrsGetFastRecordsetPQ(oPortalInfo.oClientInfo, "L.DocumentID",
                "tdWPShoppingCartPos P INNER JOIN tdCouponPrintLayouts L ON L.LayoutID=P.SaleCouponLayoutID",
                "P.ShoppingCartID=@ShoppingCartID AND P.SaleCouponID<>0 AND L.DocumentID<>0", new QueryParams("ShoppingCartID", lShoppingCartID), "", "P.PosID");
            for (; frs != null && !frs.EOF; frs.MoveNext())
                sDocumentIDs += (string.IsNullOrEmpty(sDocumentIDs) ? "" : ",") + frs[0].lValue;
        }

        /// <summary>The catalogs assigned to the current shop (tdWPShopCatalogs); empty when the shop has none assigned.</summary>
        public static string gsGetCatalogAssignClause(PortalInfo oPortalInfo)
        {
            int lShopID = glGetCurrentShopID(oPortalInfo);
            if (!DataMethods.gbDBExistsPQ(oPortalInfo.oClientInfo, "CatalogID", "tdWPShopCatalogs", "ShopID=@ShopID", new QueryParams("ShopID", lShopID)))
                return "";
            return "tdProductCatalogs.CatalogID IN (SELECT CatalogID FROM tdWPShopCatalogs WHERE ShopID=" + lShopID.ToString() + ")";
        }

        /// <summary>Catalogs that need no approval, or are approved for the customer or its customer group.</summary>
        public static string gsGetCatalogApprovalClause(PortalInfo oPortalInfo)
        {
            int lCustomerID = ProductFunctions.glGetTemplateCustomer(oPortalInfo);
            string sCustomerGroup = DataMethods.gsGetDBValuePQ(oPortalInfo.oClientInfo, "CustomerGroup", "tdCustomers", "CustomerID=@CustomerID",
                new QueryParams("CustomerID", lCustomerID));
            return "(tdProductCatalogs.RequiresPermission=0 OR tdProductCatalogs.CatalogID IN (SELECT CA.CatalogID FROM tdWebShopCatalogApprovals CA WHERE CA.CustomerID=" +
                lCustomerID.ToString() + " OR CA.CustomerGroupName=" + DataTools.gsStr2Sql(sCustomerGroup) + "))";
        }

        /// <summary>Products in the shop's start catalog or below it; empty when the shop has no start catalog.</summary>
        public static string msGetMainCatalogClause(PortalInfo oPortalInfo)
        {
            int lCatalogID = DataMethods.glGetDBValuePQ(oPortalInfo.oClientInfo, "StartCatalog", "tdWPShops", "ShopID=@ShopID",
                new QueryParams("ShopID", glGetCurrentShopID(oPortalInfo)));
            string sTree = lCatalogID == 0 ? "" : DataMethods.gsGetDBValuePQ(oPortalInfo.oClientInfo, "CatalogTree", "tdProductCatalogs", "CatalogID=@CatalogID",
                new QueryParams("CatalogID", lCatalogID));
            if (sTree == "") return "";
            return "tdProducts.ProductID IN (SELECT PCP.ProductID FROM tdProductCatalogProducts PCP INNER JOIN tdProductCatalogs PC ON PC.CatalogID=PCP.CatalogID WHERE PC.CatalogTree LIKE " +
                DataTools.gsStr2Sql(sTree + "%") + ")";
        }

        /// <summary>With approvals on (tdWPPortals.UseApprovals): products that need none, or are approved for the customer or its group.</summary>
        public static string msGetApprovalClause(PortalInfo oPortalInfo)
        {
            if (!DataMethods.gbGetDBValuePQ(oPortalInfo.oClientInfo, "UseApprovals", "tdWPPortals", "PortalID=@PortalID", new QueryParams("PortalID", oPortalInfo.lPortalID), false))
                return "";
            int lCustomerID = ProductFunctions.glGetTemplateCustomer(oPortalInfo);
            string sCustomerGroup = DataMethods.gsGetDBValuePQ(oPortalInfo.oClientInfo, "CustomerGroup", "tdCustomers", "CustomerID=@CustomerID",
                new QueryParams("CustomerID", lCustomerID));
            return "(tdWebshopProducts.RequiresPermission=0 OR tdWebshopProducts.ProductID IN (SELECT CA.ProductID FROM tdWebShopProductApprovals CA WHERE CA.CustomerID=" +
                lCustomerID.ToString() + " OR CA.CustomerGroupName=" + DataTools.gsStr2Sql(sCustomerGroup) + "))";
        }

        /// <summary>
        /// Puts a product into the visitor's current cart of the type (made when there is none) at
        /// the customer's price (0 with bZeroPrice), recalculates the cart and returns the new
        /// position's PosID; 0 when the product does not exist or the cart can't be made.
        /// </summary>
        public static int glAddProduct(PortalInfo oPortalInfo, int lProductID, int lVariantID, decimal cQuantity, int lCartType = 1, bool bZeroPrice = false)
        {
            ClientInfo oClientInfo = oPortalInfo.oClientInfo;
            FastRecordset frsProduct = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "Name1,SalesUnit", "tdProducts", "ProductID=@ProductID",
                new QueryParams("ProductID", lProductID));
            if (frsProduct == null || frsProduct.EOF || cQuantity <= 0) return 0;
            int lCartID = ShoppingCartFunctions.glGetCurrentShoppingCart(oPortalInfo, lCartType);
            if (lCartID == 0)
            {
                lCartID = ShoppingCartFunctions.glCreateShoppingCart(oPortalInfo, lCartType);
                if (lCartID == 0) return 0;
                ShoppingCartFunctions.gbSetCurrentShoppingCart(oPortalInfo, lCartID, lCartType);
            }
            int lTaxKey = ProductFunctions.glGetTaxKey(oPortalInfo, lProductID);
            var oParams = new QueryParams("ShoppingCartID", lCartID);
            oParams.AddParamInt("ProductID", lProductID);
            oParams.AddParamInt("VariantID", lVariantID);
            oParams.AddParamString("Name1", frsProduct[0].sValue);
            oParams.AddParam("Quantity", cQuantity);
            oParams.AddParam("Price", bZeroPrice ? 0m : ProductFunctions.gcGetProductPrice(oPortalInfo, lProductID, lVariantID, cQuantity));
            oParams.AddParamString("Unit", frsProduct[1].sValue);
            oParams.AddParamInt("TaxKey", lTaxKey);
            oParams.AddParam("TaxRate", dorrador.Sys.Main.Tax.gcGetTaxRate2(oClientInfo, lTaxKey));
            int lPosID = RecordID.glGetNextRecordID(oClientInfo, "tdWPShoppingCartPos");
            oParams.AddParamInt("PosID", lPosID);
            if (DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdWPShoppingCartPos (PosID,ShoppingCartID,ProductID,VariantID,Name1,Quantity,Price,Unit,TaxKey,TaxRate) " +
                "VALUES (@PosID,@ShoppingCartID,@ProductID,@VariantID,@Name1,@Quantity,@Price,@Unit,@TaxKey,@TaxRate)", oParams) != 1) lPosID = 0;
            if (lPosID != 0) ShoppingCartFunctions.gbRecalcShoppingCart(oPortalInfo, lCartID);
            return lPosID;
        }

        public static bool gbAddProduct(PortalInfo oPortalInfo, int lProductID, int lVariantID, decimal cQuantity, int lCartType = 1)
        {
            return glAddProduct(oPortalInfo, lProductID, lVariantID, cQuantity, lCartType) != 0;
        }
    }
}
