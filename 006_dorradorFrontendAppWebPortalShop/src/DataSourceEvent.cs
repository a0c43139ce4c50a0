/*
 * Supplies SQL filter fragments for the web portal's named data sources when the WebPortal
 * "DataSourceClause" event fires. OnBefore takes the data source name from sParams and normalizes
 * two families of names. It reads the PortalInfo from the DynamicObject in oParam and writes
 * either "ItemClause" or "Clause" back into that object, depending on the source. Most cases
 * depend on the session's current shopping cart, the login address or web portal parameters such
 * as ProductID and CurrentCatalogID. "1=2" is written wherever the required context is missing, so
 * the list comes back empty. OnAfter and OnInfo do nothing.
 */
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.FrontendApp.WebPortal.Base;
using static dorrador.Sys.Data.PublicEnums;

namespace dorrador.FrontendApp.WebPortal.Shop
{
    public class DataSourceEvent : ISysEvents2
    {
        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            int lAddressID = 0;
            int lShoppingCartID;
            string sCondition = "";
            int lConditionID = 0;
            PortalInfo oPortalInfo;
            DynamicObject oDO;
            // Keeps the name as it arrived, because sParams is rewritten below and the
            // ShopProductClause case still needs the full name.
            string sDataSourceName = sParams;
            string sCurrentShopSettings = "";

            // Names such as "WebshopCartCurr2" carry a cart type after the 15-character prefix.
            // Mid takes one character at position 16, giving "2", and the name is reduced to the
            // bare prefix for the switch.
            if (StringFunctions.Left(sParams, 15) == "WebshopCartCurr")
            {
                if (sParams.Length >  15)
                    sCurrentShopSettings = StringFunctions.Mid(sParams, 16, 1);

                sParams = "WebshopCartCurr";
            }

            if (sPublisher != "WebPortal" || sEventName != "DataSourceClause")
                return;

            oDO = (DynamicObject)oParam;
            if (oDO == null)
                return;

            oPortalInfo = (PortalInfo)oDO.get_oProp("PortalInfo");
            if (oPortalInfo == null)
                return;

            // Any name starting with "shopproductclause", in any letter case, is handled by the
            // single ShopProductClause case.
            if (StringFunctions.LCase(StringFunctions.Left(sParams, 17)) == "shopproductclause")
                sParams = "ShopProductClause";

            switch (sParams)
            {
                // The "Current" address sources use the address stored on the current cart and
                // fall back to the login address if there is no cart or the stored ID is 0.
                case "CurrentDeliveryAddress":
                    lShoppingCartID = ShoppingCartFunctions.glGetCurrentShoppingCart(oPortalInfo);
                    if (lShoppingCartID == 0)
                        lAddressID = oPortalInfo.oLogInInfo.lAddressID;
                    else
                    {
                        lAddressID = DataMethods.glGetDBValue(oClientInfo, "DeliveryAddressID", "tdWPShoppingCarts", "ShoppingCartID=" + lShoppingCartID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (lAddressID == 0)
                            lAddressID = oPortalInfo.oLogInInfo.lAddressID;
                    }

                    oDO.set_Prop("ItemClause", "tdAddresses.AddressID=" + lAddressID.ToString());

                    break;
                case "CurrentPaymentAddress":
                    lShoppingCartID = ShoppingCartFunctions.glGetCurrentShoppingCart(oPortalInfo);
                    if (lShoppingCartID == 0)
                        lAddressID = oPortalInfo.oLogInInfo.lAddressID;
                    else
                    {
                        lAddressID = DataMethods.glGetDBValue(oClientInfo, "PaymentAddressID", "tdWPShoppingCarts", "ShoppingCartID=" + lShoppingCartID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (lAddressID == 0)
                            lAddressID = oPortalInfo.oLogInInfo.lAddressID;
                    }

                    oDO.set_Prop("ItemClause", "tdAddresses.AddressID=" + lAddressID.ToString());

                    break;
                case "AddressesLoginAddress":
                    oDO.set_Prop("ItemClause", "tdAddresses.AddressID=" + oPortalInfo.oLogInInfo.lAddressID.ToString());

                    break;
                // Unlike the "Current" variants, these do not fall back. Without a cart or stored
                // address the clause is built with AddressID=0.
                case "CartDeliveryAddress":
                    lShoppingCartID = ShoppingCartFunctions.glGetCurrentShoppingCart(oPortalInfo);
                    if (lShoppingCartID != 0)
                        lAddressID = DataMethods.glGetDBValue(oClientInfo, "DeliveryAddressID", "tdWPShoppingCarts", "ShoppingCartID=" + lShoppingCartID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    oDO.set_Prop("ItemClause", "tdAddresses.AddressID=" + lAddressID.ToString());

                    break;
                case "CartPaymentAddress":
                    lShoppingCartID = ShoppingCartFunctions.glGetCurrentShoppingCart(oPortalInfo);
                    if (lShoppingCartID != 0)
                        lAddressID = DataMethods.glGetDBValue(oClientInfo, "PaymentAddressID", "tdWPShoppingCarts", "ShoppingCartID=" + lShoppingCartID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    oDO.set_Prop("ItemClause", "tdAddresses.AddressID=" + lAddressID.ToString());

                    break;
                // The shipment condition is stored on the cart by name and compared by
                // ShipmentCondName. The payment condition below is stored and compared by
                // ConditionID.
                case "CurrentShipmentCondition":
                   lShoppingCartID = ShoppingCartFunctions.glGetCurrentShoppingCart(oPortalInfo);
                    if (lShoppingCartID == 0)
                        oDO.set_Prop("ItemClause", "1=2");
                    else
                    {
                        sCondition = DataMethods.gsGetDBValue(oClientInfo, "ShipmentCondition", "tdWPShoppingCarts", "ShoppingCartID=" + lShoppingCartID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        oDO.set_Prop("ItemClause", "tdShipmentConditions.ShipmentCondName=" + DataTools.gsStr2Sql(sCondition));
                    }

                    break;
                case "CurrentPaymentCondition":
                    lShoppingCartID = ShoppingCartFunctions.glGetCurrentShoppingCart(oPortalInfo);
                    if (lShoppingCartID == 0)
                        oDO.set_Prop("ItemClause", "1=2");
                    else
                    {
                        lConditionID = DataMethods.glGetDBValue(oClientInfo, "PaymentCondition", "tdWPShoppingCarts", "ShoppingCartID=" + lShoppingCartID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        oDO.set_Prop("ItemClause", "tdPaymentConditions.ConditionID=" + lConditionID.ToString());
                    }
                    break;
                // Allowed only for a logged-in user. The clause covers the login address itself
                // plus every delivery address linked to it whose address row is not inactive.
                case "DeliveryAddresses":
                    lAddressID = 0;
                    if (oPortalInfo.oLogInInfo.bLoggedIn)
                        lAddressID = oPortalInfo.oLogInInfo.lAddressID;
                    if (lAddressID == 0)
                        oDO.set_Prop("Clause", "1=2");
                    else
                        oDO.set_Prop("Clause", "(tdAddresses.AddressID=" + lAddressID.ToString() + " OR tdAddresses.AddressID IN (SELECT DeliveryAddressID " +
                            " FROM " +
                            " tdDeliveryAddresses da " +
                            " INNER JOIN tdAddresses a2 ON da.DeliveryAddressID=a2.AddressID " +
                            " WHERE a2.InActive=0 AND da.AddressID=" + lAddressID.ToString() + "))");

                    break;
                case "LastVisitedProducts":
                case "LastVisitedProductsWithoutCurrentProduct":

                    // The plain variant only excludes rows with no logged value. The other variant
                    // also excludes the product currently shown, taken from the ProductID portal
                    // parameter.
                    string clauseParam = string.Empty;
                    if (sParams == "LastVisitedProducts")
                        clauseParam = "LP.LogValue IS NOT NULL";
                    else
                    {
                        int currProdID = Toolfunctions.glGetWebPortalParam(oPortalInfo, "ProductID");
                        clauseParam = "LP.LogValue<>" + currProdID.ToString();
                    }


                    // Picks up to 50 distinct product IDs clicked in this log session on pages of
                    // this portal that have LogValueID 3, newest click first by MAX(ClickDate).
                    oDO.set_Prop("Clause", " tdProducts.ProductID IN ( " +
                        "SELECT TOP 50 LP.LogValue " +
                        "FROM tdWPLogPos LP WITH (NOLOCK) " +
                        "WHERE LP.PageID IN (SELECT PageID FROM tdWPPages WHERE LogValueID=3 AND PortalID=" + oPortalInfo.lPortalID.ToString() + ") " +
                        " AND " + clauseParam + " AND  LP.LogID = " + oPortalInfo.lLogID.ToString() + " " +
                        "GROUP BY LP.LogValue  " +
                        "ORDER BY MAX(LP.ClickDate) DESC  " +
                        " ) ");

                    break;

                case "AdditionalProducts":
                case "RepairProducts":
                case "AlternativeProducts":
                case "FollowUpProducts":
                case "AdditionalMandatoryProducts":
                case "RepairProducts_ShopConditions":
                case "AdditionalProducts_ShopConditions":
                case "AlternativeProducts_ShopConditions":
                case "FollowUpProducts_ShopConditions":
                case "AdditionalMandatoryProducts_ShopConditions":
                    string prodClause = string.Empty;
                    var relationType = 0; //Verwandte Produkte

                    // Maps the name prefix to the RelationType stored in tdProductProducts. The
                    // _ShopConditions variants share the number of their base name.
                    if (sParams.StartsWith("AdditionalProducts"))
                        relationType = 1; //Sonderzubehör
                    else if (sParams.StartsWith("AlternativeProducts"))
                        relationType = 2; //Alternativprodukte
                    else if (sParams.StartsWith("FollowUpProducts"))
                        relationType = 3; //Folgeprodukte
                    else if (sParams.StartsWith("RepairProducts"))
                        relationType = 4; //Ersatzteile
                    else if (sParams.StartsWith("AdditionalMandatoryProducts"))
                        relationType = 5; //Pflicht Zubehör

                    int productId = Toolfunctions.glGetWebPortalParam(oPortalInfo, "ProductID");
                    // Without a current ProductID there is nothing to relate to, so the list is
                    // emptied.
                    if (productId == 0)
                        prodClause = "1=2";
                    else
                    {
                        prodClause = " tdProducts.ProductID IN (SELECT SubProductID FROM tdProductProducts WHERE MainProductID=" + productId.ToString() + " AND RelationType=" + relationType.ToString() + ")";
                        // The _ShopConditions variants also apply the main catalog clause, the
                        // product approval clause and the catalog assignment clause. Each one is
                        // added only when it is not empty.
                        if (sParams.EndsWith("ShopConditions"))
                        {
                            //Zuordnungen prüfen
                            string mainCatClause = dorrador.FrontendApp.WebPortal.Shop.ShopFunctions.msGetMainCatalogClause(oPortalInfo);
                            if (!string.IsNullOrEmpty(mainCatClause))
                                prodClause = prodClause.gsClauseAnd(mainCatClause);
                            string prodApprovalClause = dorrador.FrontendApp.WebPortal.Shop.ShopFunctions.msGetApprovalClause(oPortalInfo);
                            if (!string.IsNullOrEmpty(prodApprovalClause))
                                prodClause = prodClause.gsClauseAnd(prodApprovalClause);
                            string catAssignClause = dorrador.FrontendApp.WebPortal.Shop.ShopFunctions.gsGetCatalogAssignClause(oPortalInfo);
                            if (!string.IsNullOrEmpty(catAssignClause))
                                prodClause = prodClause.gsClauseAnd("tdWebshopProducts.ProductID IN (SELECT ProductID FROM " +
                                    "tdProductCatalogProducts WHERE tdProductCatalogProducts.CatalogID IN " +
                                    "(SELECT tdProductCatalogs.CatalogID FROM tdProductCatalogs WHERE " + catAssignClause + "))");
                        }

                    }

                    oDO.set_Prop("Clause", prodClause);


                    break;
                case "ProductsInOldPriceList":
                    int lShopID = ShopFunctions.glGetCurrentShopID(oPortalInfo);
                    // The old price list ID comes from a cached lookup and is converted with
                    // glCInt, so an empty value becomes 0 and empties the list.
                    int lOldPriceListID = DataTypeFunctions.glCInt(DataMethods.gsGetDBValueCache(oPortalInfo.oClientInfo, "OldPriceListID", "tdWPShops", "ShopID=" + lShopID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData));
                    if (lOldPriceListID == 0)
                        oDO.set_Prop("Clause", "1=2");
                    else
                        oDO.set_Prop("Clause", "EXISTS (SELECT tdPRiceListProducts.ProductID FROM tdPRiceListProducts " +
                            " WHERE tdPRiceListProducts.PriceListID = " + lOldPriceListID.ToString() + 
                            " AND tdPRiceListProducts.ProductID=tdProducts.ProductID) ");

                    break;
                case "ShopProductClause":
                    // Passes both the DataSourceName property and the original event name, so
                    // ShopProductFunctions can tell different ShopProductClause sources apart.
                    oDO.set_Prop("Clause", ProductFunctions.gsGetProductListClause(oPortalInfo, oDO.get_sProp("DataSourceName", ""), sDataSourceName, oDO.get_bProp("NoSearch", false)));
                    // An empty result is replaced by "1=1", so the source then lists all products
                    // instead of none.
                    if (oDO.get_sProp("Clause", "").bIsNullOrEmpty())
                        oDO.set_Prop("Clause", "1=1");
                    break;
                case "WebshopCartCurr":
                    // A cart type parsed from the name, for example 2 from "WebshopCartCurr2",
                    // selects that type's current cart. A missing or zero suffix uses the default
                    // current cart.
                    if (DataTypeFunctions.glCInt(sCurrentShopSettings) > 0)
                        lShoppingCartID = ShoppingCartFunctions.glGetCurrentShoppingCart(oPortalInfo, DataTypeFunctions.glCInt(sCurrentShopSettings));
                    else
                        lShoppingCartID = ShoppingCartFunctions.glGetCurrentShoppingCart(oPortalInfo);

                    if (lShoppingCartID == 0)
                        oDO.set_Prop("Clause", "1=2");
                    else
                        oDO.set_Prop("Clause", "tdWPShoppingCartPos.ShoppingCartID=" + lShoppingCartID.ToString());
                    break;

                case "SubCatalogs":
                    string sClause = "";
                    int lCatalogID = Toolfunctions.glGetWebPortalParam(oPortalInfo, "CurrentCatalogID");
                    if (lCatalogID != 0)
                    {
                        // A catalog's children are found through their CatalogTree. In the LIKE
                        // pattern each underscore matches exactly one character, so a tree "0001."
                        // gives "0001.____.", which matches the rows one level down whose own
                        // segment is four characters long.
                        string sCatalogTree = DataMethods.gsGetDBValue(oClientInfo, "CatalogTree", "tdProductCatalogs", "CatalogID=" + lCatalogID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (sCatalogTree.bIsNotNullOrEmpty())
                        {
                            sCatalogTree = sCatalogTree + "____" + ".";
                            sClause = "tdProductCatalogs.CatalogTree like " + DataTools.gsStr2Sql(sCatalogTree);
                        }
                    }

                    string sCatalogAssignClause = ShopFunctions.gsGetCatalogAssignClause(oPortalInfo);
                    // The assignment clause is added even when there is no current catalog. Only
                    // when both parts are empty is the list emptied.
                    sClause = sClause.gsClauseAnd(sCatalogAssignClause);

                    if (sClause.bIsNullOrEmpty())
                        oDO.set_Prop("Clause", "1=2");
                    else
                        oDO.set_Prop("Clause", sClause);

                    break;

                case "NoEmptyCatalogs":
                    int iCurrentCatalogID = Toolfunctions.glGetWebPortalParam(oPortalInfo, "CurrentCatalogID");
                    string sCatTree = string.Empty;
                    string sCatApproval = ShopFunctions.gsGetCatalogApprovalClause(oPortalInfo);

                    if (iCurrentCatalogID > 0)
                        sCatTree = DataMethods.gsGetDBValue(oPortalInfo.oClientInfo, "CatalogTree", "tdProductCatalogs", "CatalogID=" + iCurrentCatalogID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    else
                        sCatTree = "____.";

                    string sProductApproval;
                    string condition = string.Empty;
                    // With approvals on, a product qualifies if RequiresPermission is 0. If it is
                    // -1, the product also needs an approval row for the template customer or for
                    // that customer's CustomerGroup.
                    if (DataMethods.gbGetDBValue(oPortalInfo.oClientInfo, "UseApprovals", "tdWPPortals", "PortalID=" + oPortalInfo.lPortalID.ToString(), false, PublicEnums.wfEnumDataSources.wfDataSourceData))
                    {
                        int iCustomerID;
                        iCustomerID = ProductFunctions.glGetTemplateCustomer(oPortalInfo);
                        string sCustomerGroup = DataMethods.gsGetDBValueCache(oPortalInfo.oClientInfo, "CustomerGroup", "tdCustomers", "CustomerID=" + iCustomerID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        /*если у товара установлена галочка "Требуется разрешение" 
                            , то проверяется находится ли он в разрешенных.
                            иначе выводимв категориях товары, которые не требуют "Требуется Разрешение"
                            ,а тавже товары, которые 1 раз найдены в списке разрешенных  
                        */

                        condition = "((tdWebshopProducts.RequiresPermission = 0) OR (tdWebshopProducts.RequiresPermission = -1 AND " +
                            "((tdWebshopProducts.ProductID IN (SELECT CA.ProductID from tdWebShopProductApprovals CA WHERE CA.ProductID = tdWebshopProducts.ProductID AND " +
                                    "(CA.CustomerID = " + iCustomerID + " OR CA.CustomerGroupName = " + sCustomerGroup.gs2Sql() + "))))))";
                    }

                    /*условия отбора категорий для вывода */

                    sProductApproval = "EXISTS ( SELECT PCP.ProductID FROM tdProductCatalogProducts PCP INNER JOIN tdWebShopProducts ON tdWebshopProducts.ProductID = PCP.ProductID INNER JOIN tdProducts ON tdProducts.ProductID = PCP.ProductID WHERE tdProducts.InActive=0 AND PCP.CatalogID IN ( SELECT A.CatalogID FROM tdProductCatalogs A WHERE A.CatalogTree like tdProductCatalogs.CatalogTree + '%' ";
                    if (!string.IsNullOrEmpty(sCatApproval))
                        sProductApproval += " AND " + sCatApproval.Replace("tdProductCatalogs.", "A.") + " ";
                    sProductApproval += ")";
                    if (!string.IsNullOrEmpty(condition))
                        sProductApproval += " AND " + condition + " ";
                    sProductApproval += " AND tdWebShopProducts.HideProduct=0 ";
                    // The closing parenthesis ends the EXISTS opened at the start of
                    // sProductApproval.
                    oDO.set_Prop("Clause", sProductApproval + ")");

                    break;
            }
        }

        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
        }

        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {

        }
    }
}
