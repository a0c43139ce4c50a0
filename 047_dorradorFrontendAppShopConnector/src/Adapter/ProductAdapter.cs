/*
 * Exports local products and their variants to a Magento shop over REST, and keeps local link rows
 * that map each local product or variant to the shop's entity ID. Export builds the parent product
 * from configuration, product data, prices, discounts, categories, images and stock, and sends it
 * through ProductResource as a create or an update. When active variants exist, it then runs
 * VariantExport for each one, sums their stock, sets the configurable options, links new children
 * and disables shop children not returned in this run through DisableVariant. Many steps first
 * raise a system event with a DynamicObject, and a handler that sets Cancel supplies its own value
 * in place of the built-in step. UpdateStock, ExportProductLinks and bGetAttributeValues are
 * separate entry points for stock, related-product links and attribute option mappings.
 */
using dorrador.FrontendApp.ShopConnector;
using dorrador.FrontendApp.ShopConnectorMagento.V2_3.Entities.Product;
using dorrador.FrontendApp.ShopConnectorMagento.V2_3.Entities.Tools;
using dorrador.FrontendApp.ShopConnectorMagento.V2_3.Helper;
using dorrador.FrontendApp.ShopConnectorMagento.V2_3.Resource;
using dorrador.Sys.Data;
using Extensions = dorrador.Sys.Data.Extensions;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using RestSharp;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace dorrador.FrontendApp.ShopConnectorMagento.V2_3.Adapter
{
    /// <summary>
    /// Holds no state besides the REST wrapper. Every public method reloads shop, profile and
    /// product settings from the database using the shop ID it derives per call, so only the REST
    /// client ties an instance to a particular shop connection.
    /// </summary>
    public class ProductAdapter
    {
        /// <summary>
        /// Protected so derived adapters reach the same wrapper. The methods below use this field
        /// and the ProductResource property interchangeably, and both refer to the same object.
        /// </summary>
        protected ProductResource resource;

        /// <summary>
        /// Read-only access to the wrapper; calls made through it share the REST client given to
        /// the constructor.
        /// </summary>
        public ProductResource ProductResource { get => resource; }

        /// <summary>
        /// Each request this adapter makes goes through the ProductResource created here, so the
        /// client passed in decides which shop is contacted.
        /// </summary>
        public ProductAdapter(IRestClient restClient)
        {
            resource = new ProductResource(restClient);
        }

        /// <summary>
        /// Sets one already linked variant to disabled in the shop. sShopProductID is the shop's
        /// entity ID as text. If no local link row matches it, the method logs an informational
        /// entry and returns false without contacting the shop. It returns true once the link row
        /// loads, even when the update call returns null, so the result only tells whether the
        /// variant was known locally.
        /// </summary>
        public bool DisableVariant(ClientInfo oClientInfo, int lProductProfileID, string sShopProductID)
        {
            // The shop is resolved from the product profile row. Both configuration objects must
            // then load for that shop; otherwise an error is queued on the client, logged, and the
            // method stops with false.
            int lShopID = DataMethods.glGetDBValue(oClientInfo, "ShopID", "tdSCProductProfiles", "ProductProfileID=" + lProductProfileID.ToString());
            ShopConnectorConfig mShopConfig = new ShopConnectorConfig();
            if (!mShopConfig.bLoad(oClientInfo, lShopID))
            {
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der ShopConfiguration"));
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Laden der ShopConfiguration", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                return false;
            }
            ShopConnectorConfigProperties mShopConfigProperties = new ShopConnectorConfigProperties();
            if (!mShopConfigProperties.bLoad(oClientInfo, lShopID))
            {
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der shopspezifischen Configuration"));
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Laden der shopspezifischen Configuration", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                return false;
            }

            ShopConnectorProductProfileProperties oPPProp = new ShopConnectorProductProfileProperties();
            oPPProp.bLoad(oClientInfo, lProductProfileID);

            // The store view from the profile properties scopes the status update sent below.
            string sStoreView = oPPProp.oMember.get_sProp("StoreView", "");

            string sProductVariantAssignmentField = mShopConfig.oMember.get_sProp("ProductVariantAssignmentField", "");

            int DefaultAttributeGroupID = mShopConfigProperties.oMember.get_lProp("PruductExportStandardAttributeSetID", 0);


            ShopConnectorProduct oSCProd = new ShopConnectorProduct();
            // This bLoad overload finds the link row by the shop's entity ID string rather than by
            // local product and variant IDs, which is how Export calls it for children that
            // Magento reports as linked.
            if (!oSCProd.bLoad(oClientInfo, lShopID, sShopProductID))
            {
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Variante nur im Magento angelegt: (" + sShopProductID + ")", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Information);
                return false;
            }

            // Only Id, Sku and Status are filled, so the update payload carries the status change
            // alone. The SKU is rebuilt as ProductID-VariantID from the link row; for example
            // product 120 and variant 7 give 120-7, the same form VariantExport uses when it
            // creates variants.
            Product magentoProduct = new Product();
            magentoProduct.Id = oSCProd.oMember.get_lProp("ShopProductID", 0);
            magentoProduct.Sku = oSCProd.oMember.get_sProp("ProductID", "")
                + "-" + oSCProd.oMember.get_sProp("VariantID", "");
            magentoProduct.Status = (long)ProductStatus.Disabled;

            // The Magento ID comes from the link row, with 0 when the Id is unset. The success log
            // appears only when the shop returns a product; the boolean result does not depend on
            // it.
            Product oProduct = resource.Update(oClientInfo, magentoProduct.Id.GetValueOrDefault(0), magentoProduct, sStoreView, lShopID);
            if (oProduct != null)
            {
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Variante deaktiviert: (" + magentoProduct.Sku + ")", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Information);
            }

            return true;
        }
        /// <summary>
        /// Builds and sends one simple child product for a configurable parent; its SKU is
        /// ProductID-VariantID. Returns the product with its shop ID after a successful create or
        /// update. It returns the unsent product with Id 0 when the variant is already linked and
        /// updates are off, and null when configuration fails to load or no base price is found. It
        /// throws when a language-only profile would create a new product and when the link row
        /// cannot be written.
        /// </summary>
        public Product VariantExport(ClientInfo oClientInfo, Product entity, int lProductProfileID, int lProductID, int lVariantID)
        {
            // The field mapping for this variant and profile is built first. Further down, a
            // ProductFieldAssignment handler receives it and may replace it before it is applied
            // in full mode.
            Dictionary<string, string> aFields = ShopConnectorTools.goGetProductFieldMapping(oClientInfo, lProductID, lVariantID, lProductProfileID, false, false);
            bool bIsUpdate = false;
            Product mProduct = null;
            // The shop comes from the profile. Both configuration loads must succeed, or the
            // method logs, queues a client error and returns null, which Export logs as a failed
            // variant.
            int lShopID = DataMethods.glGetDBValue(oClientInfo, "ShopID", "tdSCProductProfiles", "ProductProfileID=" + lProductProfileID.ToString());
            ShopConnectorConfig oShopConfig = new ShopConnectorConfig();
            if (!oShopConfig.bLoad(oClientInfo, lShopID))
            {
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der ShopConfiguration"));
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Laden der ShopConfiguration", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                return null;
            }
            ShopConnectorConfigProperties oShopConfigProperties = new ShopConnectorConfigProperties();
            if (!oShopConfigProperties.bLoad(oClientInfo, lShopID))
            {
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der shopspezifischen Configuration"));
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Laden der shopspezifischen Configuration", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                return null;
            }

            ShopConnectorProductProfile oPProf = new ShopConnectorProductProfile();
            oPProf.bLoad(oClientInfo, lProductProfileID);
            ShopConnectorProductProfileProperties oPPProp = new ShopConnectorProductProfileProperties();
            oPPProp.bLoad(oClientInfo, lProductProfileID);

            string sStoreView = oPPProp.oMember.get_sProp("StoreView", "");
            bool bOnUpdateIgnoreWebsiteID = oPPProp.oMember.get_bProp("OnUpdateIgnoreWebsiteID", false);

            string sProductVariantAssignmentField = oShopConfig.oMember.get_sProp("ProductVariantAssignmentField", "");
            int DivisionID = oShopConfig.oMember.get_lProp("DivisionID", 0);

            // Passed on to bSetVariantAttribute; a value of 0 makes oCreateShopDimension pick a
            // group from the attribute set itself.
            int lAttributeGroupID = oShopConfigProperties.oMember.get_lProp("DefaultAttributeGroupID", 0);
            int lTimeout = oShopConfigProperties.oMember.get_lProp("Timeout", 0);
            int DefaultWebsiteID = oShopConfigProperties.oMember.get_lProp("WebsiteID", 0);
            bool OverrideStockBackorder = oShopConfigProperties.oMember.get_bProp("OverrideStockBackorderOnLowStock", false);
            bool bUseConfigMinQtyDisable = oShopConfigProperties.oMember.get_bProp("UseConfigMinQtyDisable", false);

            bool bUpdateExistingProducts = oPProf.oMember.get_bProp("UpdateExistingProducts", false);
            bool bExportProductImages = oPProf.oMember.get_bProp("ExportProductImages", false);
            bool bExportAdditionalProducts = oPProf.oMember.get_bProp("ExportAdditionalProducts", false);
            bool bExportProductStock = oPProf.oMember.get_bProp("ExportProductStocks", false);
            string sProductStockWarehouse = oPProf.oMember.get_sProp("ProductStockWarehouseID", "");
            // The price list is resolved in three chained steps: the profile's list through
            // glGetPriceList, then a replacement list valid now, then an action list valid now for
            // this product. Each step takes the previous result as input, so their order matters.
            // Export applies only the first step to the parent product.
            int lPriceList = ShopConnectorTools.glGetPriceList(oClientInfo, lProductProfileID, oPProf.oMember.get_lProp("PriceListID", 0));
            lPriceList = dorrador.BusinessTasks.Sales.Prices.SalesPrices.glGetPriceListReplace(oClientInfo, lPriceList, System.DateTime.Now);
            lPriceList = dorrador.BusinessTasks.Sales.Prices.SalesPrices.glGetPriceListActionList(oClientInfo, lPriceList, System.DateTime.Now, lProductID);
            int lProductStockCalc = oPProf.oMember.get_lProp("ProductStockCalc", 0);

            bool bExportProductLangOnly = oPPProp.oMember.get_bProp("ExportProductLangOnly", false);
            bool bUpdateMinimal = oPPProp.oMember.get_bProp("UpdateMinimal", false);
            bool bHideAttributeSet = oPPProp.oMember.get_bProp("HideAttributeSet", false);

            int NegStockConfig = oPProf.oMember.get_lProp("NegativeProductStockConfig", 0);
            string NegStockAttr = oPProf.oMember.get_sProp("NegativeProductStockAttribute", "");
            int NullStockConfig = oPProf.oMember.get_lProp("NullProductStockConfig", 0);
            string NullStockAttr = oPProf.oMember.get_sProp("NullProductStockAttribute", "");

            bool bUpdateBasicFieldsOnly = oPProf.oMember.get_bProp("UpdateBasicFieldsOnly", false);
            // The profile's LanguageID takes precedence. When it is empty, the shop language row
            // flagged ShopDefaultLanguage = -1 is used, with an empty default when there is none.
            string sLanguage = string.Empty;
            if (oPProf.oMember.get_sProp("LanguageID", "").Length > 0)
            {
                sLanguage = oPProf.oMember.get_sProp("LanguageID", "");
            }
            else
            {
                sLanguage = DataMethods.gsGetDBValue(oClientInfo, "LanguageID", "tdSCShopLanguages", "ShopID=" + lShopID.ToString() + " AND ShopDefaultLanguage = -1", "");
            }
            int lAttributeSetID = oShopConfigProperties.oMember.get_lProp("PruductExportStandardAttributeSetID", 0);

            // Variant SKUs are ProductID-VariantID, for example product 120 and variant 7 give
            // 120-7. UpdateStock and DisableVariant build the same form, so changing it here
            // breaks their shop lookups.
            string sSKU = lProductID.ToString() + "-" + lVariantID.ToString();

            ShopConnectorProduct oSCProd = new ShopConnectorProduct();
            // When no link row exists yet and the shop's variant assignment field is "Default",
            // the shop is searched by SKU. A variant that already exists in Magento is then
            // adopted instead of being created a second time.
            if (!oSCProd.bLoad(oClientInfo, lShopID, lProductID, lVariantID))
            {
                if (sProductVariantAssignmentField.Equals("Default"))
                {
                    string sMsg = string.Empty;

                    try
                    {
                        // A GetProduct before-event handler may set Cancel and return the Product
                        // itself; otherwise the REST lookup by SKU runs. Exceptions from either
                        // path are only logged, and mProduct then stays null.
                        var myParams = new DynamicObject();
                        myParams.set_Prop("ShopID", lShopID);
                        myParams.set_Prop("SKU", sSKU);
                        SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorMagento", "GetProduct", "", myParams);

                        var bCancel = myParams.get_bProp("Cancel", false);

                        if (bCancel)
                        {
                            mProduct = (Product)myParams.get_oProp("Product", null);
                        }
                        else
                        {
                            mProduct = resource.GetOne(sSKU, ref sMsg);
                        }
                    }
                    catch (Exception ex)
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, "", ex, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                    }
                    // Only a found product with an ID creates the link row. Because the insert
                    // sets ShopProductID on oSCProd, the check further down treats this variant as
                    // an update. A failed insert throws and aborts this variant.
                    if ((mProduct != null) && (mProduct.Id != null))
                    {
                        oSCProd.oMember.set_Prop("ProductID", lProductID);
                        oSCProd.oMember.set_Prop("VariantID", lVariantID);
                        oSCProd.oMember.set_Prop("ShopID", lShopID);
                        oSCProd.oMember.set_Prop("ShopProductID", mProduct.Id);
                        oSCProd.oMember.set_Prop("SyncDate", DateTime.Now);
                        if (!oSCProd.bInsert(oClientInfo))
                            throw new Exception("Fehler beim Anlegen des Produkts in der Datenbank. SKU(" + sSKU + ")");
                    }
                }
            }

            // A fresh Product is built rather than reusing the fetched one, so only the fields set
            // below are sent to the shop.
            Product oProduct = new Product();
            oProduct.Sku = sSKU;

            // With UpdateMinimal on, CustomAttributes stays unset and neither the type nor the
            // visibility is sent; only SKU, ID, attribute set, stock and prices follow.
            if (bUpdateMinimal == false)
            {
                oProduct.CustomAttributes = new List<CustomAttribute>();
                oProduct.TypeId = "simple";
                oProduct.Visibility = oShopConfigProperties.oMember.get_lProp("ProductExportVariantStandardVisibilityID", 0);
            }

            // A positive shop ID in the link row marks an update; 0 means the variant will be
            // created.
            if (oSCProd.oMember.get_lProp("ShopProductID", 0) > 0)
            {
                bIsUpdate = true;
                oProduct.Id = oSCProd.oMember.get_lProp("ShopProductID", 0);
            }
            // With updates disabled, an already linked variant is not sent. The returned product
            // has Id 0 and an error entry is logged, and Export receives this non-null result like
            // any other exported variant.
            if (oSCProd.oMember.get_lProp("ShopProductID", 0) > 0 & bUpdateExistingProducts == false)
            {
                oProduct.Id = 0;
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Artikelupdate nicht aktiv (" + sSKU + ")", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                return oProduct;
            }

            // Full mode fills name, descriptions, weight, status, tax class, website and attribute
            // set through setProductProperties. Minimal mode sets only the attribute set, and on
            // updates only while HideAttributeSet is off, so a new variant always gets one.
            if (!bUpdateMinimal)
            {
                setProductProperties(oClientInfo, ref oProduct, lProductID, lVariantID, sLanguage, lShopID, DefaultWebsiteID, bExportProductLangOnly, lAttributeSetID, bIsUpdate, bOnUpdateIgnoreWebsiteID, bUpdateBasicFieldsOnly, bHideAttributeSet);
            }
            else if (!bHideAttributeSet || !bIsUpdate)
            {
                // The attribute set comes from the shop mapping of the product's product group,
                // joined through the group name. Without a mapping, the configured standard set is
                // used as the default value of the lookup.
                var attributeSetID = DataMethods.glGetDBValue(oClientInfo, "ShopAttributeSetID",
                    "tdSCProductGroups spg INNER JOIN tdProducts p on spg.ProductGroupName = p.ProductGroup",
                    "spg.ShopID = " + lShopID + " and p.ProductID = " + lProductID.ToString(), lAttributeSetID);
                oProduct.AttributeSetId = attributeSetID;
            }

            if (bExportProductStock)
            {
                // Stock settings go to the GetStockInfo before-event. A cancelling handler
                // supplies the StockItem; otherwise moGetStockInfo computes it for this variant. A
                // null result leaves the product without stock data, and Export then skips this
                // variant when it sums stock.
                var myParams = new DynamicObject();
                myParams.set_Prop("ProductID", lProductID);
                myParams.set_Prop("VariantID", 0);
                myParams.set_Prop("ShopID", lShopID);
                myParams.set_Prop("ProductStockWarehouseID", sProductStockWarehouse);
                myParams.set_Prop("NegativeProductStockConfig", NegStockConfig);
                myParams.set_Prop("NegativeProductStockAttribute", NegStockAttr);
                myParams.set_Prop("NullProductStockConfig", NullStockConfig);
                myParams.set_Prop("NullProductStockAttribute", NullStockAttr);
                myParams.set_Prop("ProductStockCalc", lProductStockCalc);
                myParams.set_Prop("OverrideStockBackorderOnLowStock", OverrideStockBackorder);
                myParams.set_Prop("UseConfigMinQtyDisable", bUseConfigMinQtyDisable);
                myParams.set_Prop("DivisionID", DivisionID);
                SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorMagento", "GetStockInfo", "", myParams);

                var bCancel = myParams.get_bProp("Cancel", false);

                // ExtensionAttributes is created here when missing because neither mode sets it
                // earlier. Export later reads StockItem.Qty of each returned variant from this
                // object.
                if (oProduct.ExtensionAttributes == null)
                {
                    oProduct.ExtensionAttributes = new ProductExtensionAttributes();
                }
                oProduct.ExtensionAttributes.StockItem = bCancel
                    ? (StockItem)myParams.get_oProp("StockItem", null)
                    : moGetStockInfo(oClientInfo, lProductID, lVariantID, lShopID, sProductStockWarehouse, lProductStockCalc, NegStockConfig, NegStockAttr, NullStockConfig, NullStockAttr, 0, OverrideStockBackorder, bUseConfigMinQtyDisable, DivisionID);
            }

            // Variant prices are looked up only when the product row has VariantPrices = -1. If
            // the variant has no quantity-0 price, product-level prices (variant 0) are used
            // instead. Without the flag, product-level prices are used directly.
            Decimal basePrice = 0;

            List<TierPrice> prices = new List<TierPrice>();
            if (DataMethods.gbDBExists(oClientInfo, "ProductID", "tdProducts", "VariantPrices=-1 and ProductID=" + lProductID))
            {
                basePrice = moGetBasePrice(oClientInfo, lShopID, lProductID, lVariantID, lPriceList);
                // The list is passed by ref and also assigned from the return value, so both refer
                // to the same list. moGetTierPrices replaces it only when rows exist, so on the
                // fallback below the variant tiers are kept if the product level has none.
                prices = moGetTierPrices(oClientInfo, lShopID, lProductID, lVariantID, lPriceList, ref prices);

                if (basePrice == default)
                {
                    basePrice = moGetBasePrice(oClientInfo, lShopID, lProductID, 0, lPriceList);
                    prices = moGetTierPrices(oClientInfo, lShopID, lProductID, 0, lPriceList, ref prices);
                }
            }
            else
            {
                basePrice = moGetBasePrice(oClientInfo, lShopID, lProductID, 0, lPriceList);
                prices = moGetTierPrices(oClientInfo, lShopID, lProductID, 0, lPriceList, ref prices);
            }

            // A base price of exactly 0 counts as missing, so a variant priced at 0 is rejected
            // with an error log and null. Export then logs it as a failed variant.
            if (basePrice == default)
            {
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler Artikelexport ("
                    + sSKU + ") - Hat keinen Preis in der ausgewählten Preisliste(" + lPriceList + ").", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                return null;
            }

            // Products with GetsDiscount = -1 get their discount matrix entries appended to the
            // tier prices as percentage tiers, one per shop customer group and quantity.
            if (DataMethods.glGetDBValue(oClientInfo, "GetsDiscount", "tdProducts", "ProductID = " + lProductID.ToString()) == -1)
            {
                moGetDiscount(oClientInfo, lShopID, lProductID, ref prices);
            }

            // The GetProductVariantPrices after-event lets a handler change the base price, the
            // tier prices and the product. All three are read back unconditionally, so the
            // handler's values replace the local ones before price and tiers are set on the
            // product.
            var data = new DynamicObject();
            data.set_Prop("ProductID", lProductID);
            data.set_Prop("VariantID", lVariantID);
            data.set_Prop("ShopID", lShopID);
            data.set_Prop("PriceListID", lPriceList);
            data.set_Prop("BasePrice", basePrice);
            data.set_Prop("Prices", prices);
            data.set_Prop("Product", oProduct);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ShopConnectorMagentoProductAdapter", "GetProductVariantPrices", "", data);

            // The indexer reads BasePrice with 0 as its default.
            basePrice = data["BasePrice", 0];
            prices = (List<TierPrice>)data.get_oProp("Prices", null);
            oProduct = (Product)data.get_oProp("Product", null);


            oProduct.Price = basePrice;
            oProduct.TierPrices = prices;

            if (!bUpdateMinimal)
            {
                // In full mode, a ProductFieldAssignment before-event may replace the mapping and
                // add error strings. The mapping is then applied onto the product, and each error
                // is logged as a warning without stopping the export.
                data = new DynamicObject();
                data.set_Prop("ShopID", lShopID);
                data.set_Prop("ProductProfileID", lProductProfileID);
                data.set_Prop("ProductID", lProductID);
                data.set_Prop("Fields", aFields);
                SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorMagento", "ProductFieldAssignment", "", data);
                aFields = (Dictionary<string, string>)data.get_oProp("Fields", null);

                List<string> sErrors = (List<string>)data.get_oProp("Errors", new List<string>());

                oProduct = applyProductFieldAssignments(oClientInfo, aFields, oProduct, ref sErrors);
                if (sErrors.Count > 0)
                {
                    foreach (string sError in sErrors)
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, sError, null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Warning);
                    }
                    sErrors.Clear();
                }
            }


            // Each non-expired dimension of this variant becomes a custom attribute that carries
            // the shop's option value; bSetVariantAttribute creates missing Magento attributes and
            // options on the way. An exception for one dimension is logged and the loop moves on,
            // so a variant can be sent with some attributes missing. If no attribute set was set,
            // Convert.ToInt32 yields 0 and oCreateShopDimension applies its fallback.
            var dimensions = DataMethods.grsGetDBRecordset(oClientInfo, "d.DimensionID", "tdDimensionCombinations dc inner join tdDimensions d on d.dimensionid = dc.dimensionid", "d.isexpired<>-1 and dc.VariantID = " + lVariantID.ToString(), "d.DimensionID");
            while (!dimensions.EOF)
            {
                try
                {
                    int vlDimensionID = dimensions.get_Fields("DimensionID").lValue;
                    bSetVariantAttribute(oClientInfo, vlDimensionID, lVariantID, lShopID, Convert.ToInt32(oProduct.AttributeSetId), lAttributeGroupID, ref oProduct);
                }
                catch (Exception ex)
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler bei der Attributezuordnung", ex, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                }
                dimensions.MoveNext();
            }

            Product oTempProduct;
            // Updates go to the stored Magento ID with the configured timeout. A create is refused
            // for language-only profiles, because that payload carries none of the base fields.
            if (bIsUpdate == true)
            {
                oTempProduct = resource.Update(oClientInfo, oProduct.Id.GetValueOrDefault(0), oProduct, sStoreView, lTimeout, lShopID);
            }
            else
            {
                if (bExportProductLangOnly)
                    throw new Exception("Neuanlage des Produkts nicht möglich wenn nur Mehrsprachigkeit übergeben werden soll.");

                oTempProduct = resource.Create(oClientInfo, lShopID, oProduct, sStoreView, lTimeout);
            }

            // When the shop call returns null, no link row is written, and the built product is
            // returned with the Id it already had.
            if (oTempProduct != null)
            {
                if (bIsUpdate == true)
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Variante aktualisiert: (" + oProduct.Sku + ")", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Information);
                }
                else
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Variante angelegt: (" + oProduct.Sku + ")", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Information);
                }

                // The ID from the shop response is copied onto the returned product; .Value throws
                // if the response carries no ID.
                int lProductId = oTempProduct.Id.Value;
                oProduct.Id = lProductId;

                oSCProd.oMember.set_Prop("ShopProductID", lProductId);
                oSCProd.oMember.set_Prop("VariantID", lVariantID);
                oSCProd.oMember.set_Prop("ProductID", lProductID);
                oSCProd.oMember.set_Prop("ShopID", lShopID);
                oSCProd.oMember.set_Prop("SyncDate", DateTime.Now);
                // Updates save the existing link row and creates insert a new one, refreshing
                // SyncDate either way. Both failures are logged and then thrown.
                if (bIsUpdate)
                {

                    if (!oSCProd.bSave(oClientInfo))
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Aktualisieren des Produkts in der Datenbank: (" + oProduct.Sku + ")", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                        throw new Exception("Fehler beim Aktualisieren des Produkts in der Datenbank.");
                    }

                }
                else
                {
                    if (!oSCProd.bInsert(oClientInfo))
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Anlegen des Produkts in der Datenbank: (" + oProduct.Sku + ")", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                        throw new Exception("Fehler beim Anlegen des Produkts in der Datenbank.");
                    }
                }
            }
            return oProduct;
        }

        /// <summary>
        /// Selbstdefinierte Attribute einfügen
        /// </summary>
        /// <param name="lDimensionID"></param>
        /// <param name="lVariantID"></param>
        /// <param name="lShopID"></param>
        /// <param name="oProduct"></param>
        /// <returns></returns>
        private void bSetVariantAttribute(ClientInfo oClientInfo, int lDimensionID, int lVariantID, int lShopID, int lAttributeSetID, int lAttributeGroupID, ref Product oProduct)
        {
            // Five lookups: the dimension name, the Magento attribute code mapped to this
            // dimension for the shop, the variant's value in the dimension, the stored Magento
            // option for that value, and the value description, which serves as the option label.
            var name = DataMethods.gsGetDBValue(oClientInfo, "DimensionName", "tdDimensions", "DimensionID= " + lDimensionID.ToString());
            var shopValueCode = DataMethods.gsGetDBValue(oClientInfo, "ShopvalueCode", "tdSCDimensions", "ShopID=" + lShopID.ToString() + " and DimensionID=" + lDimensionID.ToString());
            var dimensionValueID = DataMethods.glGetDBValue(oClientInfo, "DimensionValueID", "tdDimensionCombinations where VariantID = " + lVariantID.ToString() + " and DimensionID= " + lDimensionID.ToString());
            var shopValue = DataMethods.gsGetDBValue(oClientInfo, "ShopValue", "tdSCDimensionValues", "ShopID=" + lShopID.ToString() + " and ShopDimensionID=" + lDimensionID.ToString() + " and DimensionValueID=" + dimensionValueID.ToString());
            var valueDesc = DataMethods.gsGetDBValue(oClientInfo, "ValueDesc", "tdDimensionValues", "ValueID=" + dimensionValueID.ToString());

            // Zuordnung des Sselbstdefinierten Feldes für die Dimension in Magento noch nicht vorhanden?
            if (shopValueCode == "")
            {
                // With no mapped attribute code, a new select attribute is created and its mapping
                // row is stored. If that fails, the code stays empty and the option step below is
                // skipped.
                var dimension = oCreateShopDimension(oClientInfo, lShopID, lAttributeSetID, lAttributeGroupID, lDimensionID, name);
                if (dimension != null)
                {
                    shopValueCode = dimension.oMember.get_sProp("ShopValueCode", "");
                }
            }

            // Zuordnung der Zuordnung des Variantenwertes für die Dimension in Magento noch nicht vorhanden?
            if (shopValue == "" & shopValueCode != "")
            {
                // The attribute's existing options are fetched. A non-empty response string
                // signals an error, in which case matching is skipped and a new option is created.
                // Options are matched by exact, case-sensitive label, and each match inserts a
                // mapping row, so repeated labels insert several rows and the last match sets
                // shopValue.
                var response = "";
                var bFoundAssigned = false;
                var values = ProductResource.GetAttributeValues(shopValueCode, ref response);
                if (response == "")
                {
                    foreach (var item in values)
                    {
                        if (item.label == valueDesc)
                        {
                            //Zuordung vom Wert schon vorhanden, dann nur lokal speichern und nächsten Fall suchen
                            var dimensionValue = new ShopConnectorDimensionValue();
                            dimensionValue.oMember.set_Prop("ShopDimensionID", lDimensionID);
                            dimensionValue.oMember.set_Prop("DimensionValueID", dimensionValueID.ToString());
                            dimensionValue.oMember.set_Prop("ShopID", lShopID);
                            dimensionValue.oMember.set_Prop("Shopvalue", item.value);
                            dimensionValue.bInsert(oClientInfo);
                            shopValue = item.value;
                            bFoundAssigned = true;
                        }
                    }
                }

                //Zuordung vom Wert nicht vorhanden, also anlegen
                if (!bFoundAssigned)
                {
                    // New options get the value description as label and the request value "mf_"
                    // plus the value ID, for example value ID 35 gives mf_35. The string
                    // CreateAttributeValue returns is what the mapping row stores and what the
                    // product sends.
                    var item = new ProductAttributeValue();
                    item.label = valueDesc.ToString();
                    item.value = "mf_" + dimensionValueID.ToString();

                    try
                    {
                        var newDimensionValueID = resource.CreateAttributeValue(item, "all", shopValueCode);
                        if (newDimensionValueID != null)
                        {
                            // Wert mit Shopwert neu speichern
                            var dimensionValue = new ShopConnectorDimensionValue();
                            dimensionValue.oMember.set_Prop("ShopDimensionID", lDimensionID);
                            dimensionValue.oMember.set_Prop("DimensionValueID", dimensionValueID.ToString());
                            dimensionValue.oMember.set_Prop("ShopID", lShopID);
                            dimensionValue.oMember.set_Prop("Shopvalue", newDimensionValueID);
                            dimensionValue.bInsert(oClientInfo);
                            shopValue = newDimensionValueID;
                        }
                        else
                        {
                            ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehlerhafte Rückmeldung von Magento beim Anlegen oder Verbinden der Attributewerte für Dimensionen", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                        }
                    }
                    catch (Exception ex)
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Anlegen oder Verbinden der Attributewerte für Dimensionen", ex, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                    }
                }
            }

            // The custom attribute is added with whatever code and value were resolved, including
            // empty ones after a failure above. CustomAttributes must already exist on the product
            // for this call to succeed.
            oProduct.CustomAttributes.Add(new CustomAttribute()
            {
                AttributeCode = shopValueCode,
                Value = shopValue
            });
        }

        /// <summary>
        /// Selbstdefinierte Eigenschaft als Selectbox in Magento anlegen mit zugehöriger Attributegruppe der eigentlichen Dimension im System
        /// </summary>
        /// <param name="lShopID"></param>
        /// <param name="lAttributeSetID"></param>
        /// <param name="lAttributeGroupID"></param>
        /// <param name="lDimensionID"></param>
        /// <param name="sDimensionName"></param>
        /// <returns></returns>
        private ShopConnectorDimension oCreateShopDimension(ClientInfo oClientInfo, int lShopID, int lAttributeSetID, int lAttributeGroupID, int lDimensionID, string sDimensionName)
        {
            // An attribute set ID of 0 is replaced with 4 before the attribute is assigned.
            if (lAttributeSetID == 0)
            {
                lAttributeSetID = 4;
            }
            var oDimension = new ShopConnectorDimension();
            var oNewAttribute = new ProductAttribute();
            // The code is "mf_" plus the first 20 characters of the lower-cased name after
            // sFormatString, then "_" and the dimension ID. For example "Shoe Size" with ID 12
            // gives "shoe size", loses the space and becomes mf_shoesize_12. Truncation happens
            // before filtering, so fewer than 20 characters can remain.
            oNewAttribute.attribute_code = "mf_" + sFormatString(Extensions.gsLeft(sDimensionName.ToLower(), 20)) + "_" + lDimensionID.ToString();
            oNewAttribute.frontend_input = "select";
            oNewAttribute.default_frontend_label = sDimensionName;
            oNewAttribute.is_required = false;
            oNewAttribute.backend_type = "string";
            try
            {
                // The created attribute replaces the request object, and attribute_id > 0 means
                // success. A null result throws on this check and lands in the catch, which logs
                // the error and returns null.
                oNewAttribute = resource.CreateAttribute(oNewAttribute, "", 0);
                if (oNewAttribute.attribute_id > 0)
                {
                    //Verbinden mit Attributegroup
                    var filterGheneral = new SearchCriteria();
                    var filterGroupGeneral = new FilterGroup();
                    // The filter limits the group search to the target attribute set.
                    filterGroupGeneral.Filters.Add(new Filter() { Field = "attribute_set_id", ConditionType = "eq", Value = lAttributeSetID.ToString() });
                    filterGheneral.FilterGroups.Add(filterGroupGeneral);

                    int lAttributeID = oNewAttribute.attribute_id;
                    var attributeGroups = resource.GetAttributeSetGroups(filterGheneral);

                    // Without a configured group, the choice is the last group whose name contains
                    // "eneral" (both "General" and "general" match), else the first group in the
                    // set, else group ID 1.
                    if (lAttributeGroupID == 0)
                    {
                        foreach (var group in attributeGroups)
                        {
                            if (group.attribute_group_name.Contains("eneral"))
                            {
                                lAttributeGroupID = group.attribute_group_id;
                            }
                        }

                        if (lAttributeGroupID == 0 && attributeGroups.Count > 0)
                        {
                            lAttributeGroupID = attributeGroups[0].attribute_group_id;
                        }

                        if (lAttributeGroupID == 0)
                        {
                            lAttributeGroupID = 1;
                        }
                    }
                    // The new attribute joins the chosen set and group with sort order 1.
                    var assignAttributeRequest = new ProductAttributeSet()
                    {
                        attributeGroupId = lAttributeGroupID,
                        attributeCode = oNewAttribute.attribute_code,
                        attributeSetId = lAttributeSetID,
                        sortOrder = 1
                    };
                    resource.AssignAttribute(assignAttributeRequest, "", 0);
                    // The mapping row stores the attribute ID as ShopValue and the code as
                    // ShopValueCode. Export later sends ShopValue as the configurable option's
                    // AttributeId, while bSetVariantAttribute sends ShopValueCode on each variant.
                    oDimension.oMember.set_Prop("ShopValue", lAttributeID);
                    oDimension.oMember.set_Prop("ShopValueCode", oNewAttribute.attribute_code);
                    oDimension.oMember.set_Prop("ShopID", lShopID);
                    oDimension.oMember.set_Prop("DimensionID", lDimensionID);
                    oDimension.bInsert(oClientInfo);
                }
                else
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Anlegen oder Verbinden der Dimensionen (" + oNewAttribute.attribute_code + ")", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                    return null;
                }
            }
            catch (Exception ex)
            {
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Anlegen oder Verbinden der Dimensionen", ex, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                return null;
            }
            return oDimension;
        }

        /// <summary>
        /// Artikel exportieren
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="entity"></param>
        /// <param name="lProductProfileID"></param>
        /// <param name="lProductID"></param>
        /// <returns></returns>
        public Product Export(ClientInfo oClientInfo, Product entity, int lProductProfileID, int lProductID)
        {
            #region Variablen
            // Exports one parent product. Returns the shop's response product on success, or null
            // when configuration, visibility, attribute set, tax class or price checks fail or the
            // shop call fails. It returns the unsent product with Id 0 when the product is linked
            // but updates are off, and throws on link-table write failures and on language-only
            // creation. For configurable products it runs the variant export, options and child
            // linking after the parent is stored.
            int lShopID = DataMethods.glGetDBValue(oClientInfo, "ShopID", "tdSCProductProfiles", "ProductProfileID=" + lProductProfileID.ToString());
            Dictionary<string, string> aFields = new Dictionary<string, string>();
            ShopConnectorConfig oShopConfig = new ShopConnectorConfig();
            if (!oShopConfig.bLoad(oClientInfo, lShopID))
            {
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der ShopConfiguration"));
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Laden der ShopConfiguration", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                return null;
            }
            ShopConnectorConfigProperties oShopConfigProperties = new ShopConnectorConfigProperties();
            if (!oShopConfigProperties.bLoad(oClientInfo, lShopID))
            {
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der shopspezifischen Configuration"));
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Laden der shopspezifischen Configuration", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                return null;
            }

            ShopConnectorProductProfile oPProf = new ShopConnectorProductProfile();
            oPProf.bLoad(oClientInfo, lProductProfileID);
            ShopConnectorProductProfileProperties oPPProp = new ShopConnectorProductProfileProperties();
            oPPProp.bLoad(oClientInfo, lProductProfileID);

            string sStoreView = oPPProp.oMember.get_sProp("StoreView", "");
            bool bOnUpdateIgnoreWebsiteID = oPPProp.oMember.get_bProp("OnUpdateIgnoreWebsiteID", false);
            bool bHideAttributeSet = oPPProp.oMember.get_bProp("HideAttributeSet", false);
            // Assignment settings decide how an unlinked product is matched to an existing shop
            // product; the catalog attribute only goes to the GetCategories event.
            string sProductAssignmentField = oShopConfig.oMember.get_sProp("ProductAssignmentField", "");
            string sProductAssignmentAttribute = oShopConfig.oMember.get_sProp("ProductAssignmentAttribute", "");
            string sCatalogAssignmentAttribute = oShopConfig.oMember.get_sProp("CatalogAssignmentAttribute", "");
            int lTimeout = oShopConfigProperties.oMember.get_lProp("Timeout", 0);
            int DefaultWebsiteID = oShopConfigProperties.oMember.get_lProp("WebsiteID", 0);
            int DefaultAttributeSetID = oShopConfigProperties.oMember.get_lProp("PruductExportStandardAttributeSetID", 0);
            int lExportStandardVisibilityID = oShopConfigProperties.oMember.get_lProp("ProductExportStandardVisibilityID", 0);
            bool OverrideStockBackorder = oShopConfigProperties.oMember.get_bProp("OverrideStockBackorderOnLowStock", false);
            bool bUseConfigMinQtyDisable = oShopConfigProperties.oMember.get_bProp("UseConfigMinQtyDisable", false);
            int lShopTypeVersionID = oShopConfig.oMember.get_lProp("ShopTypeVersionID", 0);
            int lShopTypeID = DataMethods.glGetDBValue(oClientInfo, "ShopTypeID", "tdSCShopTypeVersions", "ShopTypeVersionID=" + lShopTypeVersionID.ToString());
            int DivisionID = oShopConfig.oMember.get_lProp("DivisionID", 0);
            bool bHideProductType = oPProf.oMember.get_bProp("HideProductType", false);
            bool bUpdateExistingProducts = oPProf.oMember.get_bProp("UpdateExistingProducts", false);
            bool bUpdateBasicFieldsOnly = oPProf.oMember.get_bProp("UpdateBasicFieldsOnly", false);
            bool bExportProductImages = oPProf.oMember.get_bProp("ExportProductImages", false);
            bool bExportAdditionalProducts = oPProf.oMember.get_bProp("ExportAdditionalProducts", false);
            bool bExportProductStock = oPProf.oMember.get_bProp("ExportProductStocks", false);
            string sProductStockWarehouse = oPProf.oMember.get_sProp("ProductStockWarehouseID", "");
            int lPriceList = ShopConnectorTools.glGetPriceList(oClientInfo, lProductProfileID, oPProf.oMember.get_lProp("PriceListID", 0));
            int lProductStockCalc = oPProf.oMember.get_lProp("ProductStockCalc", 0);
            bool bExportProductLangOnly = oPPProp.oMember.get_bProp("ExportProductLangOnly", false);
            bool bUpdateMinimal = oPPProp.oMember.get_bProp("UpdateMinimal", false);
            bool bAddProductsOnlyUpsell = oPPProp.oMember.get_bProp("AddProductsOnlyUpsell", false);
            int NegStockConfig = oPProf.oMember.get_lProp("NegativeProductStockConfig", 0);
            string NegStockAttr = oPProf.oMember.get_sProp("NegativeProductStockAttribute", "");
            int NullStockConfig = oPProf.oMember.get_lProp("NullProductStockConfig", 0);
            string NullStockAttr = oPProf.oMember.get_sProp("NullProductStockAttribute", "");

            // A standard visibility and a standard attribute set are mandatory for parent exports;
            // if either is 0, the method logs an error and stops before anything is sent.
            if (lExportStandardVisibilityID == 0)
            {
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Keine Standard-Sichtbarkeit gesetzt.", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                return null;
            }
            if (DefaultAttributeSetID == 0)
            {
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Kein Standard-Attributeset gesetzt.", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                return null;
            }
            string sLanguage = string.Empty;
            if (oPProf.oMember.get_sProp("LanguageID", "").Length > 0)
            {
                sLanguage = oPProf.oMember.get_sProp("LanguageID", "");
            }
            else
            {
                sLanguage = DataMethods.gsGetDBValue(oClientInfo, "LanguageID", "tdSCShopLanguages", "ShopID=" + lShopID.ToString() + " AND ShopDefaultLanguage = -1", "");
            }

            int lAssignmentFieldValue = 0;
            List<string> sErrors = new List<string>();
            bool bIsUpdate = false;

            // The parent SKU is the product number, unlike variants, which use
            // ProductID-VariantID.
            string sSKU = DataMethods.gsGetDBValue(oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + lProductID.ToString());
            List<CategoryLink> oCategories = new List<CategoryLink>();
            #endregion

            #region Check Artikelzuordnung
            ShopConnectorProduct oSCProd = new ShopConnectorProduct();
            // With no link row, a language-only export is refused because it can only update.
            // Otherwise the ProductAssignmentField decides the matching. "ProductNumber" fetches
            // by SKU, and a GetProduct handler can replace that lookup. "Attribute" fetches by the
            // shop ID stored in a product attribute. Any other value leaves the product unlinked,
            // so it is created.
            if (!oSCProd.bLoad(oClientInfo, lShopID, lProductID, 0))
            {
                if (bExportProductLangOnly)
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler Artikelexport (" + sSKU + ") - Der Artikel muss zunächst vollständig übertragen werden, bevor nur sprachabhängige Informationen aktualisiert werden können.", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                    return null;
                }

                if (sProductAssignmentField.Equals("ProductNumber"))
                {
                    string sMsg = string.Empty;
                    Product oShopProduct = null;
                    try
                    {
                        var myParams = new DynamicObject();
                        myParams.set_Prop("ShopID", lShopID);
                        myParams.set_Prop("SKU", sSKU);
                        SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorMagento", "GetProduct", "", myParams);

                        var bCancelGetProduct = myParams.get_bProp("Cancel", false);

                        if (bCancelGetProduct)
                        {
                            oShopProduct = (Product)myParams.get_oProp("Product", null);
                        }
                        else
                        {
                            oShopProduct = resource.GetOne(sSKU, ref sMsg);
                        }

                        // Categories already on the shop product are kept and passed to the
                        // GetCategories event as CategoryList.
                        if (oShopProduct?.ExtensionAttributes != null)
                        {
                            oCategories = oShopProduct.ExtensionAttributes.CategoryLinks;
                        }

                    }
                    catch (Exception ex)
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, "", ex, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                    }
                    if ((oShopProduct != null) && (oShopProduct.Id != null))
                    {
                        oSCProd.oMember.set_Prop("ProductID", lProductID);
                        oSCProd.oMember.set_Prop("ShopID", lShopID);
                        oSCProd.oMember.set_Prop("ShopProductID", oShopProduct.Id);
                        oSCProd.oMember.set_Prop("SyncDate", DateTime.Now);
                        if (!oSCProd.bInsert(oClientInfo))
                            throw new Exception("Fehler beim Anlegen des Produkts in der Datenbank. SKU(" + sSKU + ")");

                    }
                }
                else if (sProductAssignmentField.Equals("Attribute"))
                {
                    if (string.IsNullOrEmpty(sProductAssignmentAttribute))
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler Artikelexport (" + sSKU + ") - Matching über Attribut nicht möglich, da kein Attribut anegegben ist.", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                    }
                    else
                    {
                        // The column read is ATTR_ plus the configured attribute name, from this
                        // product's attribute values row filtered by EntityID 2000. Its integer
                        // value is taken as the Magento entity ID.
                        lAssignmentFieldValue = DataMethods.glGetDBValue(oClientInfo, "ATTR_" + sProductAssignmentAttribute, "tdAttributeValues", "RecordID=" + lProductID.ToString() + " AND EntityID=2000");

                        Product oShopProduct = null;
                        try
                        {
                            oShopProduct = resource.GetOne(lAssignmentFieldValue);
                            // A null result throws here and lands in the catch, which logs the
                            // exception and leaves the product unlinked.
                            if (oShopProduct.ExtensionAttributes != null)
                            {
                                oCategories = oShopProduct.ExtensionAttributes.CategoryLinks;
                            }
                        }
                        catch (Exception ex)
                        {
                            ShopConnectorGeneral.CreateLogEntry(oClientInfo, "", ex, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                        }
                        if ((oShopProduct != null) && (oShopProduct.Id != null))
                        {
                            oSCProd.oMember.set_Prop("ProductID", lProductID);
                            oSCProd.oMember.set_Prop("ShopID", lShopID);
                            oSCProd.oMember.set_Prop("ShopProductID", oShopProduct.Id);
                            oSCProd.oMember.set_Prop("SyncDate", DateTime.Now);

                            if (!oSCProd.bInsert(oClientInfo))
                                throw new Exception("Fehler beim Anlegen des Produkts in der Datenbank.");
                        }
                    }
                }
            }
            #endregion

            bool bExportVariants = false;
            Product oProduct = new Product();
            oProduct.Sku = sSKU;

            #region Standard Properties
            // Full mode starts an empty custom attribute list and sets the standard visibility.
            // ProductLinks is only initialised here; the links themselves are sent later by
            // ExportProductLinks.
            if (bUpdateMinimal == false)
            {
                oProduct.CustomAttributes = new List<CustomAttribute>();
                oProduct.Visibility = lExportStandardVisibilityID;

                // Zusatzprodukte vorbereiten aber noch nicht senden
                if (bExportAdditionalProducts)
                {
                    oProduct.ProductLinks = new List<ProductLink>();
                }
            }
            // Any non-expired variant makes the parent "configurable" and triggers the variant
            // export after the parent is sent. Without variants the type is "simple", unless
            // HideProductType leaves TypeId unset.
            if (DataMethods.gbDBExists(oClientInfo, "VariantID", "tdProductVariants", "IsExpired = 0 and ProductID=" + lProductID.ToString()))
            {
                oProduct.TypeId = "configurable";
                bExportVariants = true;
            }
            else if (!bHideProductType)
                oProduct.TypeId = "simple";

            // A positive stored shop ID marks an update; with updates off, the product is returned
            // with Id 0 and an error is logged, exactly as in VariantExport.
            if (oSCProd.oMember.get_lProp("ShopProductID", 0) > 0)
            {
                bIsUpdate = true;
                oProduct.Id = oSCProd.oMember.get_lProp("ShopProductID", 0);
            }

            if (oSCProd.oMember.get_lProp("ShopProductID", 0) > 0 & bUpdateExistingProducts == false)
            {
                oProduct.Id = 0;
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Artikelupdate nicht aktiv (" + sSKU + ")", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                return oProduct;
            }
            #endregion

            #region Properties Prüfen und setzen
            if (!bUpdateMinimal)
            {
                setProductProperties(oClientInfo, ref oProduct, lProductID, 0, sLanguage, lShopID, DefaultWebsiteID, bExportProductLangOnly, DefaultAttributeSetID, bIsUpdate, bOnUpdateIgnoreWebsiteID, bUpdateBasicFieldsOnly, bHideAttributeSet);
            }
            else
            {
                if (!bHideAttributeSet)
                {
                    var attributeSetID = DataMethods.glGetDBValue(oClientInfo, "ShopAttributeSetID",
                        "tdSCProductGroups spg INNER JOIN tdProducts p on spg.ProductGroupName = p.ProductGroup",
                        "spg.ShopID = " + lShopID + " and p.ProductID = " + lProductID.ToString(), DefaultAttributeSetID);
                    oProduct.AttributeSetId = attributeSetID;
                }
            }

            // In full mode, a tax_class_id attribute with an empty value stops the export.
            // setProductProperties adds that attribute from the product's taxation, but not for
            // language-only exports, which therefore skip this check.
            if (!bUpdateMinimal && !bExportProductLangOnly && string.IsNullOrEmpty(oProduct.CustomAttributes.Find(x => x.AttributeCode == "tax_class_id").Value.ToString()))
            {
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler Artikelexport (" + sSKU + ") - Steuer-ID nicht verknüpft: " + sSKU, null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                return null;
            }
            #endregion

            #region Preisproperties prüfen und lesen
            decimal basePrice = 0;
            List<TierPrice> prices = new List<TierPrice>();

            // Parent prices always come from variant 0 of the list chosen by glGetPriceList, and a
            // base price of 0 counts as missing.
            basePrice = moGetBasePrice(oClientInfo, lShopID, lProductID, 0, lPriceList);
            prices = moGetTierPrices(oClientInfo, lShopID, lProductID, 0, lPriceList, ref prices);

            if (basePrice == default)
            {
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler Artikelexport ("
                    + sSKU + ") - Hat keinen Preis in der ausgewählten Preisliste(" + lPriceList + ").", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                return null;
            }

            if (DataMethods.glGetDBValue(oClientInfo, "GetsDiscount", "tdProducts", "ProductID = " + lProductID.ToString()) == -1)
            {
                moGetDiscount(oClientInfo, lShopID, lProductID, ref prices);
            }

            var data = new DynamicObject();

            data.set_Prop("ProductID", lProductID);
            data.set_Prop("ShopID", lShopID);
            data.set_Prop("PriceListID", lPriceList);
            data.set_Prop("BasePrice", basePrice);
            data.set_Prop("Prices", prices);
            data.set_Prop("Product", oProduct);
            // The GetProductPrices after-event works like the variant one: base price, tiers and
            // product are read back unconditionally and then applied.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ShopConnectorMagentoProductAdapter", "GetProductPrices", "", data);

            basePrice = data["BasePrice", 0];
            prices = (List<TierPrice>)data.get_oProp("Prices", null);
            oProduct = (Product)data.get_oProp("Product", null);

            oProduct.Price = basePrice;
            oProduct.TierPrices = prices;
            #endregion

            // Event BeforeGetCatalogs
            if (oProduct.ExtensionAttributes == null)
                oProduct.ExtensionAttributes = new ProductExtensionAttributes();

            // The GetCategories before-event receives the categories already on the shop product.
            // A cancelling handler supplies Categories; otherwise the product's shop catalog IDs
            // are used, which is null when the product is in no shop catalog.
            data = new DynamicObject();
            data.set_Prop("ShopID", lShopID);
            data.set_Prop("ProductID", lProductID);
            data.set_Prop("CatalogAttribute", sCatalogAssignmentAttribute);
            data.set_Prop("CategoryList", oCategories);
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorMagento", "GetCategories", "", data);

            var bCancel = data.get_bProp("Cancel", false);

            if (bCancel)
            {
                oProduct.ExtensionAttributes.CategoryLinks = (List<CategoryLink>)data.get_oProp("Categories", null);
            }
            else
                oProduct.ExtensionAttributes.CategoryLinks = moGetCategories(oClientInfo, lShopID, lProductID);

            // Errors are read from the same event object and only logged; they do not stop the
            // export.
            sErrors = (List<string>)data.get_oProp("Errors", new List<string>());

            if (sErrors?.Count > 0)
            {
                foreach (string sError in sErrors)
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, sError, null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Warning);
                }
            }

            // The BundleProduct after-event may replace the product, which is read back
            // unconditionally.
            data = new DynamicObject();
            data.set_Prop("ProductID", lProductID);
            data.set_Prop("Product", oProduct);
            data.set_Prop("DefaultAttributeSetID", DefaultAttributeSetID);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ShopConnectorMagento", "BundleProduct", "", data);

            oProduct = (Product)data.get_oProp("Product", null);

            if (bExportProductImages)
            {
                // Images are sent inline as base64; a null result leaves the product without
                // gallery entries.
                oProduct.MediaGalleryEntries = moGetProductImages(oClientInfo, lShopID, lProductID);
            }

            // Lagerstatus für Artikel ohne Varianten
            if (bExportProductStock && !bExportVariants)
            {
                // For products without variants, stock is built before sending. This reuses the
                // BundleProduct event object, so its ProductID, Product and DefaultAttributeSetID
                // entries are still present when GetStockInfo fires. A cancelling handler supplies
                // the StockItem.
                data.set_Prop("ProductID", lProductID);
                data.set_Prop("VariantD", 0);
                data.set_Prop("ShopID", lShopID);
                data.set_Prop("ProductStockWarehouseID", sProductStockWarehouse);
                data.set_Prop("NegativeProductStockConfig", NegStockConfig);
                data.set_Prop("NegativeProductStockAttribute", NegStockAttr);
                data.set_Prop("NullProductStockConfig", NullStockConfig);
                data.set_Prop("NullProductStockAttribute", NullStockAttr);
                data.set_Prop("ProductStockCalc", lProductStockCalc);
                data.set_Prop("OverrideStockBackorderOnLowStock", OverrideStockBackorder);
                data.set_Prop("UseConfigMinQtyDisable", bUseConfigMinQtyDisable);
                data.set_Prop("DivisionID", DivisionID);
                SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorMagento", "GetStockInfo", "", data);

                bCancel = data.get_bProp("Cancel", false);

                if (oProduct.ExtensionAttributes == null)
                {
                    oProduct.ExtensionAttributes = new ProductExtensionAttributes();
                }
                oProduct.ExtensionAttributes.StockItem = bCancel
                    ? (StockItem)data.get_oProp("StockItem", null)
                    : moGetStockInfo(oClientInfo, lProductID, 0, lShopID, sProductStockWarehouse, lProductStockCalc, NegStockConfig, NegStockAttr, NullStockConfig, NullStockAttr, 0, OverrideStockBackorder, bUseConfigMinQtyDisable, DivisionID);
            }


            if (!bUpdateMinimal)
            {
                // Here the mapping is not built beforehand: a cancelling ProductFieldAssignment
                // handler supplies Fields; otherwise the profile mapping for variant 0 is loaded.
                // Errors are logged as warnings.
                data = new DynamicObject();
                data.set_Prop("ShopID", lShopID);
                data.set_Prop("ProductProfileID", lProductProfileID);
                data.set_Prop("ProductID", lProductID);
                SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorMagento", "ProductFieldAssignment", "", data);
                aFields = (Dictionary<string, string>)data.get_oProp("Fields", null);

                if (data.get_bProp("Cancel", false))
                {
                    aFields = (Dictionary<string, string>)data.get_oProp("Fields", null);
                }
                else
                {
                    aFields = ShopConnectorTools.goGetProductFieldMapping(oClientInfo, lProductID, 0, lProductProfileID, false, false);
                }

                sErrors = (List<string>)data.get_oProp("Errors", new List<string>());
                oProduct = applyProductFieldAssignments(oClientInfo, aFields, oProduct, ref sErrors);
                if (sErrors.Count > 0)
                {
                    foreach (string sError in sErrors)
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, sError, null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Warning);
                    }
                    sErrors.Clear();
                }
            }

            ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Artikel vorbereitet - Übertragung startet (" + oProduct.Sku + ")", null, lShopID,
                Sys.Tools.wfEnumEventLogEntryTypes.Information);

            #region Artikel übertragen
            Product oTempProduct;
            if (bIsUpdate == true)
            {
                // After an update, if the payload carried no special_price attribute, any special
                // price still stored in the shop for this SKU and store view is removed. Failures
                // in this step are logged as information only.
                oTempProduct = resource.Update(oClientInfo, oProduct.Id.GetValueOrDefault(0), oProduct, sStoreView, lTimeout, lShopID);
                try
                {
                    bool bIssetSpecialPrice = false;

                    if (oProduct.CustomAttributes == null)
                    {
                        bIssetSpecialPrice = true;
                    }
                    else
                    {
                        if (!oProduct.CustomAttributes.Exists(x => x.AttributeCode.Equals("special_price")))
                        {
                            bIssetSpecialPrice = true;
                        }
                    }
                    if (bIssetSpecialPrice)
                    {
                        // A non-zero result means a special price exists, and it is removed by SKU
                        // and price.
                        decimal currentSpecialPrice = resource.bExistsSpecialPrice(oProduct.Sku, sStoreView);
                        if (currentSpecialPrice != 0)
                        {
                            ProductSpecialPrice[] specialPrices = new ProductSpecialPrice[] { new ProductSpecialPrice() { price = currentSpecialPrice, sku = oProduct.Sku } };
                            resource.bRemoveSpecialPrice(specialPrices, sStoreView);
                        }
                    }
                }
                catch (Exception ex)
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim entfernen der Sonderpeise: (" + oProduct.Sku + ")" + ex.Message, null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Information);
                }
            }
            else
            {
                if (bExportProductLangOnly)
                    throw new Exception("Neuanlage des Produkts nicht möglich wenn nur Mehrsprachigkeit übergeben werden soll.");
                oTempProduct = resource.Create(oClientInfo, lShopID, oProduct, sStoreView, lTimeout);
            }

            if (oTempProduct != null)
            {
                if (bIsUpdate == true)
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Artikel aktualisiert: (" + oProduct.Sku + ")", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Information);
                }
                else
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Artikel angelegt: (" + oProduct.Sku + ")", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Information);
                }

                // .Value throws when the shop response has no ID. The link row is then saved for
                // updates or inserted for creates, and a failure is logged and thrown.
                int lProductId = oTempProduct.Id.Value;

                oSCProd.oMember.set_Prop("ShopProductID", lProductId);
                oSCProd.oMember.set_Prop("ProductID", lProductID);
                oSCProd.oMember.set_Prop("ShopID", lShopID);
                oSCProd.oMember.set_Prop("SyncDate", DateTime.Now);
                if (bIsUpdate == true)
                {

                    if (!oSCProd.bSave(oClientInfo))
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Aktualisieren des Produkts in der Datenbank: (" + oProduct.Sku + ")", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                        throw new Exception("Fehler beim Aktualisieren des Produkts in der Datenbank.");
                    }

                }
                else
                {
                    if (!oSCProd.bInsert(oClientInfo))
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Anlegen des Produkts in der Datenbank: (" + oProduct.Sku + ")", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                        throw new Exception("Fehler beim Anlegen des Produkts in der Datenbank.");
                    }
                }

                // Lagerstatus für Artikel ohne Varianten
                if (bExportProductStock && !bExportVariants)
                {
                    // For simple products, stock is sent again after the product call through
                    // UpdateStockItem, using the StockItem already on the product. An
                    // UpdateProductStock handler that sets Cancel takes over this step.
                    data = new DynamicObject();
                    data.set_Prop("ProductID", lProductID);
                    data.set_Prop("VariantD", 0);
                    data.set_Prop("ShopID", lShopID);
                    data.set_Prop("ProductProfileID", lProductProfileID);
                    data.set_Prop("ProductStockWarehouseID", sProductStockWarehouse);
                    data.set_Prop("NegativeProductStockConfig", NegStockConfig);
                    data.set_Prop("NegativeProductStockAttribute", NegStockAttr);
                    data.set_Prop("NullProductStockConfig", NullStockConfig);
                    data.set_Prop("NullProductStockAttribute", NullStockAttr);
                    data.set_Prop("ProductStockCalc", lProductStockCalc);
                    data.set_Prop("OverrideStockBackorderOnLowStock", OverrideStockBackorder);
                    data.set_Prop("UseConfigMinQtyDisable", bUseConfigMinQtyDisable);
                    data.set_Prop("DivisionID", DivisionID);
                    SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorMagento", "UpdateProductStock", "", data);

                    bCancel = data.get_bProp("Cancel", false);

                    // Standard-Mapping
                    if (!bCancel)
                    {
                        resource.UpdateStockItem(sSKU, oProduct.ExtensionAttributes.StockItem);
                    }
                }


                if (bExportVariants)
                {
                    // Each non-expired variant goes through VariantExport in turn. Null results
                    // and exceptions are logged per variant, and the loop continues because
                    // MoveNext sits in finally. Quantities of returned variants with a StockItem
                    // are summed, for example 3, 0 and 5 give 8.
                    decimal dStockQtyBase = default;
                    List<Product> oProducts = new List<Product>();
                    Recordset rsVarianten = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdproductVariants ", "ProductID = " + lProductID.ToString() + " and IsExpired = 0 ");
                    while (!rsVarianten.EOF)
                    {
                        try
                        {
                            Product prod = VariantExport(oClientInfo, oProduct, lProductProfileID, lProductID, rsVarianten.get_Item("VariantID").lValue);
                            if (prod != null)
                            {

                                oProducts.Add(prod);
                                if (prod.ExtensionAttributes != null)
                                {
                                    if (prod.ExtensionAttributes.StockItem != null)
                                    {
                                        dStockQtyBase = dStockQtyBase + prod.ExtensionAttributes.StockItem.Qty.Value;
                                    }
                                }

                            }
                            else
                            {
                                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Anlegen der Variante: " + oProduct.Sku + "-" + rsVarianten.get_Item("VariantID").lValue, null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                            }
                        }
                        catch (Exception ex)
                        {
                            ShopConnectorGeneral.CreateLogEntry(oClientInfo, "", ex, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                        }
                        finally
                        {
                            rsVarianten.MoveNext();
                        }
                    }

                    if (bExportProductStock)
                    {
                        data = new DynamicObject();
                        data.set_Prop("ProductID", lProductID);
                        data.set_Prop("VariantD", 0);
                        data.set_Prop("ShopID", lShopID);
                        data.set_Prop("ProductStockWarehouseID", sProductStockWarehouse);
                        data.set_Prop("NegativeProductStockConfig", NegStockConfig);
                        data.set_Prop("NegativeProductStockAttribute", NegStockAttr);
                        data.set_Prop("NullProductStockConfig", NullStockConfig);
                        data.set_Prop("NullProductStockAttribute", NullStockAttr);
                        data.set_Prop("ProductStockCalc", lProductStockCalc);
                        data.set_Prop("OverrideStockBackorderOnLowStock", OverrideStockBackorder);
                        data.set_Prop("UseConfigMinQtyDisable", bUseConfigMinQtyDisable);
                        data.set_Prop("DivisionID", DivisionID);

                        // MainStock reaches handlers only when the sum is positive. moGetStockInfo
                        // uses a non-zero sum as the parent quantity; with a sum of 0 it computes
                        // the parent's own available stock instead.
                        if (dStockQtyBase > 0)
                        {
                            data.set_Prop("MainStock", dStockQtyBase);
                        }


                        SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorMagento", "UpdateProductStock", "", data);

                        bCancel = data.get_bProp("Cancel", false);

                        // Standard-Mapping, Magento versagt bei Providing Configurable
                        if (!bCancel)
                        {
                            oProduct.ExtensionAttributes.StockItem = moGetStockInfo(oClientInfo, lProductID, 0, lShopID, sProductStockWarehouse, lProductStockCalc, NegStockConfig, NegStockAttr, NullStockConfig, NullStockAttr, dStockQtyBase, OverrideStockBackorder, bUseConfigMinQtyDisable, DivisionID);
                        }

                        // A failed parent stock update is logged, and the option and child steps
                        // still run.
                        try
                        {
                            bool bRes = resource.UpdateStockItem(sSKU, oProduct.ExtensionAttributes.StockItem);
                        }
                        catch (Exception ex)
                        {
                            ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler bei der AKtualisierung des Lagerbestandes des Hauptartikels (" + sSKU + ")", ex, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                        }
                    }

                    try
                    {
                        // The configurable options come from the dimensions of one active variant,
                        // the one glGetDBValue returns, so dimensions that appear only on other
                        // variants add no options.
                        int lVariantID = DataMethods.glGetDBValue(oClientInfo, "VariantID", "tdProductVariants", "IsExpired = 0 and ProductID=" + lProductID.ToString());
                        var dimensions = DataMethods.grsGetDBRecordset(oClientInfo, "d.DimensionID", "tdDimensionCombinations dc inner join tdDimensions d on d.dimensionid = dc.dimensionid", "d.isexpired<>-1 and dc.VariantID = " + lVariantID.ToString(), "d.DimensionID");
                        while (!dimensions.EOF)
                        {
                            var option = new ConfigurableProductOption();
                            var lDimensionID = dimensions.get_Fields("DimensionID").lValue;
                            // ShopValue of the dimension mapping is the Magento attribute ID
                            // stored by oCreateShopDimension; dimensions without it are logged and
                            // skipped.
                            var shopValue = DataMethods.gsGetDBValue(oClientInfo, "ShopValue", "tdSCDimensions", "ShopID=" + lShopID.ToString() + " and DimensionID=" + lDimensionID.ToString());

                            if (shopValue == "")
                            {
                                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler Variantenexport (Export Hauptprodukt): Die Dimension ist nicht mit dem Magento Attribut verbunden", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                            }
                            else
                            {
                                option.AttributeId = shopValue;
                                option.Label = DataMethods.gsGetDBValue(oClientInfo, "DimensionName", "tdDimensions", "DimensionID=" + lDimensionID.ToString());
                                option.Values = new List<ConfigurableProductOptionValue>();
                                // The option values are every shop option stored for this
                                // dimension and shop, not only those used by this product's
                                // variants, and each is read as an integer through lValue.
                                var values = DataMethods.grsGetDBRecordset(oClientInfo, "Shopvalue", "tdSCDimensionValues", "ShopDimensionID = " + lDimensionID.ToString() + " and ShopID = " + lShopID.ToString());
                                while (!values.EOF)
                                {
                                    var optionVal = new ConfigurableProductOptionValue();
                                    optionVal.ValueIndex = values.get_Fields("Shopvalue").lValue;
                                    option.Values.Add(optionVal);
                                    values.MoveNext();
                                }

                                try
                                {
                                    // Each option is sent separately; a failure is logged and the
                                    // next dimension follows.
                                    resource.SetConfigurableAttribute(sSKU, option);
                                }
                                catch (Exception ex)
                                {
                                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler Variantenexport (Export Hauptprodukt): ", ex, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                                }
                            }
                            dimensions.MoveNext();
                        }
                    }
                    catch (Exception ex)
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Ein Fehler ist aufgetreten: " + ex.Message, ex, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                    }

                    // The parent is fetched again, and a GetProduct handler can replace that
                    // lookup, to learn which child IDs Magento already links.
                    Product oReturnProduct = null;
                    string msg = string.Empty;
                    try
                    {
                        var myParams = new DynamicObject();
                        myParams.set_Prop("ShopID", lShopID);
                        myParams.set_Prop("SKU", sSKU);
                        SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorMagento", "GetProduct", "", myParams);

                        var bCancelGetProduct = myParams.get_bProp("Cancel", false);

                        if (bCancelGetProduct)
                        {
                            oReturnProduct = (Product)myParams.get_oProp("Product", null);
                        }
                        else
                        {
                            oReturnProduct = resource.GetOne(sSKU, ref msg);
                        }
                    }
                    catch (Exception ex)
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, "", ex, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                    }
                    // Exported children whose ID is not yet linked are collected by SKU; when the
                    // fetched parent has no link list, every exported child counts as new.
                    var exitingChilds = new List<string>();

                    foreach (var child in oProducts)
                    {
                        if (oReturnProduct?.ExtensionAttributes?.ConfigurableProductLinks == null
                            || !oReturnProduct.ExtensionAttributes.ConfigurableProductLinks.Contains((long)child.Id))
                        {
                            exitingChilds.Add(child.Sku);
                        }
                    }

                    // Children linked in the shop but not returned in this run, such as variants
                    // that expired locally or failed to export, are disabled through
                    // DisableVariant.
                    if (oReturnProduct?.ExtensionAttributes?.ConfigurableProductLinks != null)
                    {
                        foreach (long lMagentoID in oReturnProduct.ExtensionAttributes.ConfigurableProductLinks)
                        {
                            if (!oProducts.Any(o => o.Id == lMagentoID))
                            {
                                int lMFVariantID = ShopConnectorProduct.glGetVariantID(oClientInfo, lShopID, lMagentoID.ToString());
                                DisableVariant(oClientInfo, lProductProfileID, lMagentoID.ToString());
                            }
                        }
                    }

                    // Each new child is linked to the parent SKU; the first failure throws and
                    // leaves later children unlinked.
                    foreach (var childSku in exitingChilds)
                    {
                        if (!resource.UpdateChilds(oClientInfo, sSKU, childSku, lShopID))
                        {
                            throw new Exception("Fehler bei der Verknüpfung von Konfigurierbaren Artikeln");
                        }
                    }
                }
            }
            #endregion

            // Returns the shop's response for the parent, or null when the shop call failed;
            // VariantExport returns the built product instead.
            return oTempProduct;
        }

        /// <summary>
        /// Datenbank Wert für ja und nein aus Magento herauslesen
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lShopID"></param>
        /// <param name="lProductProfileID"></param>
        /// <returns></returns>
        public string bGetAttributeValues(ClientInfo oClientInfo, int lShopID, int lProductProfileID)
        {
            // Refreshes option mappings for value-mapped profile fields whose shop name matches
            // LIKE '%attr_%'; in SQL LIKE the "_" matches any single character. For each field it
            // deletes the old mappings and inserts one row per non-empty Magento option. For
            // FieldID 77 it also creates options for attribute list values that are still
            // unmapped. It returns "OK", or the first error text, leaving later fields untouched.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSCProductProfileFieldAssignments", "ValueMapping=-1 and ShopFieldName like '%attr_%' and ProductProfileID=" + lProductProfileID.ToString());
            while (!rs.EOF)
            {
                string sName = rs.get_Item("ShopFieldName").sValue;
                int assignId = rs.get_Item("ProductProfileFieldAssignmentID").lValue;
                string sMsg = string.Empty;
                // The ATTR_ prefix is removed to get the Magento attribute code; Replace is
                // case-sensitive, so only the upper-case prefix is stripped.
                var values = ProductResource.GetAttributeValues(sName.Replace("ATTR_", string.Empty), ref sMsg);
                if (sMsg == "")
                {
                    // Old mappings are deleted only after the option fetch succeeded, so a failed
                    // fetch leaves the previous mappings in place.
                    DataMethods2.glDBDelete(oClientInfo, "tdSCProductProfileFieldMappings", "ProductProfileFieldAssignmentID=" + assignId.ToString());
                    foreach (var value in values)
                    {
                        if (value.value != "")
                        {
                            // Each row takes its ID from glGetNextRecordID; the label becomes
                            // mfValue and the option value becomes ShopValue, both quoted with
                            // gsStr2Sql.
                            string sSQL = "INSERT INTO tdSCProductProfileFieldMappings(ProductProfileFieldMappingID, ProductProfileFieldAssignmentID, mfValue, ShopValue) " +
                                " VALUES (" + RecordID.glGetNextRecordID(oClientInfo, "tdSCProductProfileFieldMappings").ToString() + "," +
                                assignId.ToString() + "," + DataTools.gsStr2Sql(value.label) + "," + DataTools.gsStr2Sql(value.value) + ")";

                            DataMethods2.glDBExecute(oClientInfo, sSQL);
                        }
                    }

                    if (rs.get_Item("FieldID").lValue == 77)
                    {
                        string sListName = rs.get_Item("Param1Value").sValue;
                        if (sListName != "")
                        {
                            // Only list values not yet present as mfValue are created, so repeated
                            // runs do not create them twice. The string each create returns
                            // becomes the stored shop value, while null results are skipped.
                            Recordset rsListe = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAttributesLists", "AttributeName=" + sListName.gs2Sql() +
                                " and ListValue not in (select mfValue from tdSCProductProfileFieldMappings where ProductProfileFieldAssignmentID = " + assignId.ToString() + ")");

                            while (!rsListe.EOF)
                            {
                                var value = new ProductAttributeValue();
                                value.label = rsListe.get_Item("ListValue").sValue;
                                value.value = rsListe.get_Item("ListValue").sValue;
                                string item = ProductResource.CreateAttributeValue(value, "all", rs.get_Item("ShopFieldName").sValue.Replace("ATTR_", string.Empty));
                                if (item != null)
                                {
                                    string sSQL = "INSERT INTO tdSCProductProfileFieldMappings(ProductProfileFieldMappingID, ProductProfileFieldAssignmentID, mfValue, ShopValue) " +
                                      " VALUES (" + RecordID.glGetNextRecordID(oClientInfo, "tdSCProductProfileFieldMappings").ToString() + "," +
                                      assignId.ToString() + "," + DataTools.gsStr2Sql(rsListe.get_Item("ListValue").sValue) + "," + DataTools.gsStr2Sql(item) + ")";

                                    DataMethods2.glDBExecute(oClientInfo, sSQL);
                                }
                                rsListe.MoveNext();
                            }
                        }
                    }
                }
                else
                {
                    return "Fehler bei der Aktualisierung: " + sMsg;
                }
                rs.MoveNext();
            }
            return "OK";
        }

        /// <summary>
        /// Artikel-Zusatzinformationen setzen
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="oProduct"></param>
        /// <param name="lProductID"></param>
        /// <param name="lVariantID"></param>
        /// <param name="sLanguage"></param>
        /// <param name="lShopID"></param>
        /// <returns></returns>
        private bool setProductProperties(ClientInfo oClientInfo, ref Product oProduct, int lProductID, int lVariantID, string sLanguage, int lShopID, int lDefaultWebsiteID, bool bExportProductLangOnly, int lDefaulAttributeSetID, bool bIsUpdate, bool bOnUpdateIgnoreWebsiteID, bool bUpdateBasicFieldsOnly, bool bHideAttributeSet)
        {
            // The ProductProperties before-event gets the product and every flag. The product and
            // errors are read back before the Cancel check, so a cancelling handler's product is
            // used as it is, and the method returns true.
            var data = new DynamicObject();
            data.set_Prop("ShopID", lShopID);
            data.set_Prop("ProductID", lProductID);
            data.set_Prop("Product", oProduct);
            data.set_Prop("DefaultWebsiteID", lDefaultWebsiteID);
            data.set_Prop("OnUpdateIgnoreWebsiteID", bOnUpdateIgnoreWebsiteID);
            data.set_Prop("Language", sLanguage);
            data.set_Prop("ExportProductLangOnly", bExportProductLangOnly);
            data.set_Prop("DefaulAttributeSetID", lDefaulAttributeSetID);
            data.set_Prop("HideAttributeSet", bHideAttributeSet);
            data.set_Prop("IsUpdate", bIsUpdate);
            data.set_Prop("UpdateBasicFieldsOnly", bUpdateBasicFieldsOnly);
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorMagento", "ProductProperties", "", data);

            var bCancel = data.get_bProp("Cancel", false);
            oProduct = (Product)data.get_oProp("Product", null);
            List<string> sErrors = (List<string>)data.get_oProp("Errors", new List<string>());

            if (sErrors?.Count > 0)
            {
                foreach (string sError in sErrors)
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, sError, null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Warning);
                }
            }

            if (bCancel)
                return true;


            // On updates with UpdateBasicFieldsOnly, descriptions and meta fields are left out.
            // Name, short description, dimensions, weight, status, tax, website and attribute set
            // still go out.
            bool bIsBasic = false;
            if (bIsUpdate & bUpdateBasicFieldsOnly)
            {
                bIsBasic = true;
            }

            string sTables, sFields, sClause, sVar, sName1, sName2;
            Recordset rs;
            // Base tables and fields come from ShopConnectorTools, and the joins add unit
            // conversion plus sales and base unit rows. The reads below depend on the helper's
            // field list for pName1, pName2, WebDescription, ProductWeight, InActive and Taxation.
            sTables = ShopConnectorTools.msGetProductTables();
            sFields = ShopConnectorTools.msGetProductTableFields();
            sVar = string.Empty;
            sName2 = string.Empty;

            sTables += " LEFT JOIN tdProductUnits pu ON p.SalesUnit=pu.Unit AND p.ProductID = pu.ProductID";
            sTables += " LEFT JOIN tdUnits su ON p.SalesUnit=su.UnitName ";
            sTables += " LEFT JOIN tdUnits bu ON p.BaseUnit=bu.UnitName ";

            sFields += ", p.ProductWidth, p.ProductLength, p.ProductHeight, p.EANNumber ";
            sFields += ", wp.WebDescription, mf.ManufacturerKey, mf.ManufacturerName, mf.Homepage AS ManufacturerHomepage, p.ManufacturerNumber ";
            sFields += ", su.UnitName AS SalesUnitName, su.UnitDesc AS SalesUnitDesc, pu.UnitConversion, bu.UnitName AS BaseUnitName, bu.UnitDesc AS BaseUnitDesc";

            // Variants get their description appended after a space, for example name "Shirt" and
            // variant "red" give "Shirt red".
            if (lVariantID > 0)
            {
                sVar = " " + DataMethods.gsGetDBValue(oClientInfo, "VariantDesc", "tdProductVariants", "VariantID=" + lVariantID.ToString());
            }

            // Without a description row in the export language, the base names and WebDescription
            // are used. Otherwise, names, description text and meta data come from tdProductDesc
            // and the direct-name table. In both paths, an empty recordset throws.
            if (!ShopConnectorTools.mbProductDescLanguageEntryExist(oClientInfo, lProductID, sLanguage))
            {
                sClause = DataTools.gsClauseAnd(string.Empty, "wp.ProductID=" + lProductID.ToString());
                rs = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sClause);
                if (rs.EOF)
                    throw new Exception("Fehler beim Lesen der Produktdaten aus der Datenbank.");

                sName1 = rs.get_Item("pName1").sValue;
                oProduct.Name = sName1 + sVar;

                sName2 = rs.get_Item("pName2").sValue + sVar;
                if (!bIsBasic)
                    oProduct.CustomAttributes.Add(new CustomAttribute() { AttributeCode = "description", Value = rs.get_Item("WebDescription").sValue });
            }
            else
            {
                // zus. Join zu Top und Product desc für Sprachzuordnung
                sTables += " INNER JOIN tdProductDesc pd ON p.ProductID=pd.ProductID ";
                sTables += " LEFT JOIN tdWebShopProductDirectNames dn ON pd.ProductID = dn.ProductID AND pd.Language = dn.LanguageID";

                // pdName1 falls back to the base Name1 in SQL through isNull when the language row
                // has no name.
                sFields += ", isNull(pd.Name1,p.Name1) as pdName1, pd.Name2 AS pdName2, pd.DescriptionText AS pdDescText ";
                sFields += ", dn.DirectCallName, dn.MetaDescription AS MetaDescription, dn.MetaKeywords AS MetaKeywords, dn.PageTitle AS MetaTitle";

                sClause = DataTools.gsClauseAnd(string.Empty, "wp.ProductID=" + lProductID.ToString());
                sClause = DataTools.gsClauseAnd(sClause, "pd.Language=" + DataTools.gsStr2Sql(sLanguage));

                rs = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sClause);
                if (rs.EOF)
                    throw new Exception("Fehler beim Lesen der Produktdaten aus der Datenbank.");


                oProduct.Name = rs.get_Item("pdName1").sValue + sVar;
                if (!bIsBasic)
                {
                    sName2 = rs.get_Item("pdName2").sValue + sVar;
                    // pdName2 already carries the variant suffix, so the fallback to the base
                    // Name2 only triggers when both are empty, which can happen only for parent
                    // products.
                    if (sName2 == string.Empty)
                        sName2 = rs.get_Item("pName2").sValue;

                    oProduct.CustomAttributes.Add(new CustomAttribute() { AttributeCode = "description", Value = rs.get_Item("pdDescText").sValue });
                    oProduct.CustomAttributes.Add(new CustomAttribute() { AttributeCode = "meta_description", Value = rs.get_Item("MetaDescription").Value });
                    oProduct.CustomAttributes.Add(new CustomAttribute() { AttributeCode = "meta_keyword", Value = rs.get_Item("MetaKeywords").Value });
                    oProduct.CustomAttributes.Add(new CustomAttribute() { AttributeCode = "meta_title", Value = rs.get_Item("MetaTitle").Value });

                }
            }
            oProduct.CustomAttributes.Add(new CustomAttribute() { AttributeCode = "short_description", Value = sName2 });

            // Dimensions, weight, status, tax and website are skipped for language-only exports;
            // dimension attributes are added only when the column is non-empty.
            if (bExportProductLangOnly == false)
            {
                if (!(string.IsNullOrEmpty(rs.get_Item("ProductWidth").sValue)))
                {
                    oProduct.CustomAttributes.Add(new CustomAttribute() { AttributeCode = "ts_dimensions_width", Value = rs.get_Item("ProductWidth").sValue });
                }
                if (!(string.IsNullOrEmpty(rs.get_Item("ProductLength").sValue)))
                {
                    oProduct.CustomAttributes.Add(new CustomAttribute() { AttributeCode = "ts_dimensions_length", Value = rs.get_Item("ProductLength").sValue });
                }
                if (!(string.IsNullOrEmpty(rs.get_Item("ProductHeight").sValue)))
                {
                    oProduct.CustomAttributes.Add(new CustomAttribute() { AttributeCode = "ts_dimensions_height", Value = rs.get_Item("ProductHeight").sValue });
                }
                // decimal.Parse uses the current culture, so the stored weight text has to be
                // parseable in it.
                oProduct.Weight = decimal.Parse(rs.get_Item("ProductWeight").sValue);
                // An inactive product gets status 2 (disabled) and an active one gets 1 (enabled),
                // the Magento status values.
                oProduct.Status = rs.get_Item("InActive").bValue ? 2 : 1;

                // The tax class is the shop's mapping of the product's taxation value; Export
                // rejects the product when it comes out empty.
                oProduct.CustomAttributes.Add(new CustomAttribute() { AttributeCode = "tax_class_id", Value = ShopConnectorTools.gsGetShopTaxType(oClientInfo, lShopID, rs.get_Item("Taxation").lValue).ToString() });

                // website_ids is always sent on creates, and on updates unless
                // OnUpdateIgnoreWebsiteID is set; it carries only the configured default website.
                if (!bIsUpdate || !bOnUpdateIgnoreWebsiteID)
                {
                    oProduct.CustomAttributes.Add(new CustomAttribute()
                    {
                        AttributeCode = "website_ids",
                        Value = new int[] { lDefaultWebsiteID }
                    });
                }
            }

            // The attribute set is the shop mapping of the product group, with the passed default
            // used when unmapped, unless HideAttributeSet is on.
            if (!bHideAttributeSet)
            {
                var attributeSetID = DataMethods.glGetDBValue(oClientInfo, "ShopAttributeSetID",
                    "tdSCProductGroups spg INNER JOIN tdProducts p on spg.ProductGroupName = p.ProductGroup",
                    "spg.ShopID = " + lShopID + " and p.ProductID = " + lProductID.ToString(), lDefaulAttributeSetID);
                oProduct.AttributeSetId = attributeSetID;
            }


            return true;
        }

        /// <summary>
        /// Lagerbestand ermitteln setzen
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lProductID"></param>
        /// <param name="lVariantID"></param>
        /// <param name="lShopID"></param>
        /// <param name="sProductStockWarehouse"></param>
        /// <param name="lProductStockCalc"></param>
        /// <returns></returns>
        private StockItem moGetStockInfo(ClientInfo oClientInfo, int lProductID, int lVariantID, int lShopID, string sProductStockWarehouse, int lProductStockCalc, int lNegStockConfig, string sNegStockAttr, int lNullStockConfig, string sNullStockAttr, decimal cStockQty, bool OverrideStockBackorder, bool bUseConfigMinQtyDisable, int lDivisionID)
        {
            // Builds a StockItem for one product or variant. A non-zero cStockQty is used as the
            // quantity, and 0 triggers the available-stock calculation. Returns null when that
            // calculation reports failure through bOK, or when anything throws, which is logged
            // with the product number.
            var sProductNumber = DataMethods.gsGetDBValue(oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + lProductID.ToString());

            var stockItem = new StockItem();

            try
            {
                bool bOK = true;
                // Einheit bestimmen
                var sUnit = DataMethods.gsGetDBValue(oClientInfo, "ISNULL(SalesUnit,BaseUnit)", "tdProducts", "ProductID=" + lProductID.ToString());
                // Menge bestimmen
                if (cStockQty == default)
                {
                    cStockQty = ShopConnectorProduct.gcGetProductAvailableStock(oClientInfo, lShopID, lProductID, lVariantID, sProductStockWarehouse, lProductStockCalc, lNegStockConfig, sNegStockAttr, lNullStockConfig, sNullStockAttr, ref bOK, lDivisionID);
                }
                if (bOK)
                {
                    var numDecimals = DataMethods.glGetDBValue(oClientInfo, "BaseDecimals", "tdProducts", "ProductID=" + lProductID);

                    // A non-zero BaseDecimals on the product enables decimal quantities in the
                    // shop.
                    if (numDecimals != 0)
                        stockItem.IsQtyDecimal = true;
                    else
                        stockItem.IsQtyDecimal = false;

                    // Stock status follows the quantity: 0 or less is out of stock unless the
                    // backorder override below applies, while for example 2.5 is in stock.
                    if (cStockQty > 0)
                        stockItem.IsInStock = true;
                    else
                        stockItem.IsInStock = false;

                    stockItem.Qty = cStockQty;

                    // By default every threshold defers to the shop's global configuration; the
                    // options below switch off single flags.
                    stockItem.UseConfigBackorders = true;
                    stockItem.UseConfigManageStock = true;
                    stockItem.UseConfigMaxSaleQty = true;
                    stockItem.UseConfigMinQty = true;
                    stockItem.UseConfigNotifyStockQty = true;

                    // With the shop option on and AllowNegative = 1 on the product, backorders
                    // with customer notice are allowed and the item is forced in stock even at 0
                    // or below.
                    if (OverrideStockBackorder)
                    {
                        var allowNegative = DataMethods.glGetDBValue(oClientInfo, "AllowNegative", "tdProducts", "ProductID=" + lProductID.ToString());

                        if (allowNegative == 1)
                        {
                            stockItem.UseConfigBackorders = false;
                            stockItem.Backorders = (long)Backorders.AllowQtyBelow0AndNotifyCustomer;
                            stockItem.IsInStock = true;
                        }
                    }

                    // The shop option detaches the minimum quantity from the global configuration.
                    if (bUseConfigMinQtyDisable)
                    {
                        stockItem.UseConfigMinQty = false;
                    }
                    return stockItem;
                }
                else
                    return null;
            }
            catch (Exception ex)
            {
                string sMessage = "Fehler beim Ermitteln des Bestandes. Artikelnummer =" + sProductNumber;
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, sMessage, ex, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
            }
            return null;
        }

        /// <summary>
        /// Angabe Feldzuordnung durchlaufen und applizieren
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="oFields"></param>
        /// <param name="oProduct"></param>
        /// <param name="sErrors"></param>
        /// <returns></returns>
        private Product applyProductFieldAssignments(ClientInfo oClientInfo, Dictionary<string, string> oFields, Product oProduct, ref List<string> sErrors)
        {
            // Applies a mapping from shop field names to values onto the product. ATTR_ keys
            // become custom attributes, keys with one dot address a StockItem property, and other
            // keys are handled by MappingHelper or by the Weight case. Exceptions for one field
            // are added to sErrors and the next field follows.
            string sValue;

            foreach (var item in oFields)
            {
                sValue = item.Value;
                string sPropName = item.Key;

                try
                {
                    if (!sPropName.StartsWith("ATTR_"))
                    {
                        if (sPropName.Contains("."))
                        {
                            var parts = sPropName.Split('.');
                            // Only one level is allowed, as in "StockItem.Qty". A name like
                            // "A.B.C" adds an error, and break leaves the loop, so later fields
                            // are not applied.
                            if (parts.Count() > 2)
                            {
                                sErrors.Add("Fehler beim Mapping von '" + sPropName + "'. Nur eine Ebene erlaubt.");
                                break;
                            }

                            var sSubPropName = parts.Last();

                            switch (parts[0])
                            {
                                case "StockItem":
                                    {
                                        // The StockItem is created on demand, but
                                        // ExtensionAttributes has to exist already; otherwise the
                                        // access throws and is recorded as a mapping error.
                                        if (oProduct.ExtensionAttributes.StockItem == null)
                                            oProduct.ExtensionAttributes.StockItem = new StockItem();
                                        switch (sSubPropName)
                                        {
                                            case "Backorders":
                                                // An explicit backorder value also detaches
                                                // backorders from the shop configuration; int.Parse
                                                // throws on empty or non-numeric text.
                                                oProduct.ExtensionAttributes.StockItem.Backorders = int.Parse(sValue);
                                                oProduct.ExtensionAttributes.StockItem.UseConfigBackorders = false;
                                                break;
                                            case "IsInStock":
                                                // Both -1, the true value of database flags here,
                                                // and 1 mean in stock, while 0 means out of stock;
                                                // any other text leaves the flag unchanged.
                                                if (sValue == "-1" || sValue == "1")
                                                {
                                                    oProduct.ExtensionAttributes.StockItem.IsInStock = true;
                                                }
                                                else if (sValue == "0")
                                                {
                                                    oProduct.ExtensionAttributes.StockItem.IsInStock = false;
                                                }
                                                break;
                                            case "MinSaleQty":
                                                // An empty value leaves the minimum sale quantity
                                                // and its config flag unchanged.
                                                if (sValue != "")
                                                {
                                                    oProduct.ExtensionAttributes.StockItem.MinSaleQty = int.Parse(sValue);
                                                    oProduct.ExtensionAttributes.StockItem.UseConfigMinSaleQty = 0;
                                                }
                                                break;
                                            default:
                                                // Other StockItem properties are set by name through
                                                // MappingHelper, which returns the updated object.
                                                oProduct.ExtensionAttributes.StockItem = (StockItem)MappingHelper.moMapValue(oProduct.ExtensionAttributes.StockItem, sSubPropName, sValue, ref sErrors);
                                                break;
                                        }
                                        break;
                                    }
                                case "StockInfo":
                                    {
                                        var mainWarehouse = DataMethods.glGetDBValue(oClientInfo, "MainWarehouse", "tdProductStockinfo", $"ProductID={oProduct.Id} and DivisionNr = 0");
                                        oProduct.ExtensionAttributes.StockItem = (StockItem)MappingHelper.moMapValue(oProduct, sPropName, sValue, ref sErrors);
                                        break;
                                    }
                            }
                        }
                        else
                        {
                            switch (sPropName)
                            {

                                case "Weight":
                                    // Weight is parsed in the current culture, like in
                                    // setProductProperties.
                                    oProduct.Weight = decimal.Parse(sValue);
                                    break;
                                default:
                                    // The mapper has to return a Product; any other result throws
                                    // and is recorded as a mapping error for this field.
                                    var res = MappingHelper.moMapValue(oProduct, sPropName, sValue, ref sErrors);
                                    if (res != null && res.GetType().Equals(oProduct.GetType()))
                                    {
                                        oProduct = (Product)res;
                                    }
                                    else
                                    {
                                        throw new Exception("Kein Objekt aus Mapping zurückgegeben.");
                                    }
                                    break;
                            }
                        }
                    }
                    else
                    {
                        if (oProduct.CustomAttributes == null)
                        {
                            oProduct.CustomAttributes = new List<CustomAttribute>();
                        }

                        // The ATTR_ prefix is removed to get the code; an existing attribute with
                        // that code gets the new value, so a mapped value overrides one set
                        // earlier, such as description.
                        if (oProduct.CustomAttributes.Exists(x => x.AttributeCode.Equals(sPropName.Replace("ATTR_", string.Empty))))
                        {
                            var customAttribute = oProduct.CustomAttributes.Find(x => x.AttributeCode.Equals(sPropName.Replace("ATTR_", string.Empty)));
                            customAttribute.Value = sValue;
                        }
                        else
                        {
                            oProduct.CustomAttributes.Add(new CustomAttribute() { AttributeCode = sPropName.Replace("ATTR_", string.Empty), Value = sValue });
                        }
                    }
                }
                catch (Exception ex)
                {
                    sErrors.Add("Fehler beim Mapping des Feldes: '" + sPropName + "' mit Wert '" + sValue + "'" + ex.Message);
                }
            }

            // The ApplyProductFieldAssigns after-event sees the fields and the product; the
            // product is not read back, so a handler can change it only by modifying the object it
            // receives.
            var parameters = new DynamicObject();
            parameters.set_Prop("Fields", oFields);
            parameters.set_Prop("Product", oProduct);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ShopConnectorMagentoProductAdapter", "ApplyProductFieldAssigns", "", parameters);

            return oProduct;
        }

        /// <summary>
        /// Kategoriezuordnungen des Artikels ermitteln
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lShopID"></param>
        /// <param name="lProductID"></param>
        /// <returns></returns>
        protected List<CategoryLink> moGetCategories(ClientInfo oClientInfo, int lShopID, int lProductID)
        {
            // Positions are 1-based in recordset order, for example catalogs 15 and 22 give
            // positions 1 and 2. Returns null rather than an empty list when the product is in no
            // shop catalog.
            string[] aCatalogs = oGetProductCatalogArray(oClientInfo, lShopID, lProductID);
            if (aCatalogs.Count() < 1)
            {
                return null;
            }

            var links = new List<CategoryLink>();
            for (int i = 0; i < aCatalogs.Length; i++)
            {
                links.Add(new CategoryLink() { CategoryId = aCatalogs[i], Position = i + 1 });
            }
            return links;
        }

        /// <summary>
        /// Shop-Katalognummern des Artikels ermitteln
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lShopID"></param>
        /// <param name="lProductID"></param>
        /// <returns></returns>
        protected static string[] oGetProductCatalogArray(ClientInfo oClientInfo, int lShopID, int lProductID)
        {
            // Collects the ShopCatalogID of every shop catalog that contains the product for this
            // shop, with no sort order given.
            string sTables = "tdSCCatalogs INNER JOIN tdProductCatalogProducts ON  tdSCCatalogs.CatalogID=tdProductCatalogProducts.CatalogID ";
            string sFields = "tdSCCatalogs.ShopCatalogID, tdProductCatalogProducts.ProductSortOrder ";
            string sClause = DataTools.gsClauseAnd(string.Empty, " tdProductCatalogProducts.ProductID=" + lProductID.ToString());
            sClause = DataTools.gsClauseAnd(sClause, " tdSCCatalogs.ShopID=" + lShopID.ToString());

            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sClause);

            // The array is sized from RecordCount before reading, so it relies on the recordset
            // reporting its full count.
            string[] aCatalogs = new string[rs.RecordCount];
            int i = 0;
            while (!rs.EOF)
            {
                aCatalogs[i] = rs.get_Item("ShopCatalogID").sValue;
                i++;
                rs.MoveNext();
            }
            return aCatalogs;
        }

        /// <summary>
        /// Liste der Produktbilder ermittelt.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lShopID"></param>
        /// <param name="ProductID"></param>
        /// <returns></returns>
        protected List<MediaGalleryEntry> moGetProductImages(ClientInfo oClientInfo, int lShopID, int lProductID)
        {
            // Reads image documents linked to the product, ordered by PosID, loads each file's
            // bytes and sends them base64-encoded with a 0-based position. Returns null when there
            // are no images or on any error, which is written to the system event log.
            try
            {
                List<MediaGalleryEntry> entries = null;
                string sTables = " tdDocuments doc " +
                                  " INNER JOIN tdWebShopProductDocuments pd ON doc.DocumentID = pd.DocumentID ";


                string sFields = " pd.Master, pd.Detail, " +
                                  " doc.DocumentID, doc.DocumentType,doc.DocumentPath, doc.DocumentDesc, doc.DocumentTypeDesc ";

                string sClause = DataTools.gsClauseAnd(string.Empty, "pd.ProductID=" + lProductID.ToString());
                // Only documents whose type description contains "image" are selected.
                sClause = DataTools.gsClauseAnd(sClause, "DocumentTypeDesc like '%image%'");

                var rsImages = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sClause, "", "pd.PosID");

                if (rsImages.EOF)
                {
                    return null;
                }

                entries = new List<MediaGalleryEntry>();
                byte[] data;
                string base64;
                int i = 0;
                while (!rsImages.EOF)
                {
                    data = dorrador.Sys.Document.DocumentTools.galGetDocumentBinaryData(oClientInfo, rsImages.get_Item("DocumentID").lValue);
                    base64 = Convert.ToBase64String(data);

                    var entry = new MediaGalleryEntry();
                    entry.Label = rsImages.get_Item("DocumentDesc").sValue;
                    entry.Position = i;
                    entry.MediaType = "image";
                    entry.Disabled = false;

                    var content = new Content();

                    content.Base64EncodedData = base64;
                    // The type description is lower-cased to choose the MIME type, for example
                    // "PNG Image" gives image/png and a png extension. Unknown types send the
                    // description as the MIME type and the document description as the extension.
                    string type = rsImages.get_Item("DocumentTypeDesc").sValue.ToLower();
                    string tmpName = "";
                    if (type.Contains("jpg") || type.Contains("jpeg"))
                    {
                        content.Type = "image/jpeg";
                        tmpName = "jpg";
                    }
                    else if (type.Contains("png"))
                    {
                        content.Type = "image/png";
                        tmpName = "png";
                    }
                    else
                    {
                        content.Type = rsImages.get_Item("DocumentTypeDesc").sValue;
                        tmpName = rsImages.get_Item("DocumentDesc").sValue;
                    }

                    var sProductNumber = DataMethods.gsGetDBValue(oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + lProductID.ToString());

                    // The file name is the product number, the position and the extension, for
                    // example A1000_0.jpg for the first JPEG of product A1000.
                    content.Name = sProductNumber + "_" + i.ToString() + "." + tmpName;
                    entry.Content = content;

                    // Master and Detail flags, where -1 means set, choose the image roles. Both
                    // give image, small_image and thumbnail, Master alone gives small_image and
                    // thumbnail, Detail alone gives image, and neither gives no role; empty
                    // strings fill the unused slots.
                    if (rsImages.get_Item("Master").lValue == -1 && rsImages.get_Item("Detail").lValue == -1)
                        entry.Types = new string[] { "image", "small_image", "thumbnail" };
                    else if (rsImages.get_Item("Master").lValue == -1) entry.Types = new string[] { string.Empty, "small_image", "thumbnail" };
                    else if (rsImages.get_Item("Detail").lValue == -1) entry.Types = new string[] { "image", string.Empty, string.Empty };
                    else entry.Types = new string[] { string.Empty, string.Empty, string.Empty };

                    entries.Add(entry);
                    i++;

                    rsImages.MoveNext();
                }
                return entries;
            }

            catch (Exception ex)
            {
                string sError = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim hinzufügen eines Artikelbildes") + ": " + ex.Message;
                oClientInfo.LogSysEvent(sError);
                return null;
            }
        }

        /// <summary>
        /// Zusatzartikel (Product Links) einlesen und setzen
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lShopID"></param>
        /// <param name="lProductID"></param>
        /// <param name="bUseOnlyUpsell"></param>
        /// <returns></returns>
        public List<ProductLink> oGetProductLinks(ClientInfo oClientInfo, int lShopID, int lProductID, bool bUseOnlyUpsell)
        {
            // Builds product links of relation types 1 and 2 for the main product, reading main
            // and sub product numbers for Sku and LinkedProductSku. Links whose main or sub
            // product has no local link row for the shop are logged, counted as errors and left
            // out.
            string sSKU = string.Empty;

            int lSubProductID;
            string lMagentoLinkProductID, sSubSKU, sQuantity;
            int iLinksOK = 0;
            int iLinksError = 0;
            string sClause = "";

            sClause = DataTools.gsClauseAnd(string.Empty, "MainProductID=" + lProductID.ToString());

            string tables = " tdWebShopProducts wsprod INNER JOIN tdProductProducts pp ON wsprod.ProductID = pp.MainProductID AND RelationType IN (1,2)" +
                " INNER JOIN tdProducts p ON wsprod.ProductID = p.ProductID" +
                " INNER JOIN tdProducts p2 ON pp.SubProductID = p2.ProductID";

            string fields = " DISTINCT wsprod.ProductID, pp.MainProductID, pp.Quantity, pp.SubProductID, pp.RelationType, pp.Quantity," +
                " p.ProductNumber As MainProductNumber, p2.ProductNumber AS SubProductNumber";

            var rs = DataMethods.grsGetDBRecordset(oClientInfo, fields, tables, sClause, "", "wsprod.ProductID");

            var links = new List<ProductLink>();

            while (!rs.EOF)
            {
                // lProductID is overwritten with the row's MainProductID, which the clause above
                // limits to the requested product.
                lProductID = rs.get_Item("MainProductID").lValue;
                lSubProductID = rs.get_Item("SubProductID").lValue;

                sSKU = rs.get_Item("MainProductNumber").sValue;
                sSubSKU = rs.get_Item("SubProductNumber").sValue;
                sQuantity = rs.get_Item("Quantity").sValue;

                var link = new ProductLink();
                link.ExtensionAttributes = new ProductLinkExtensionAttributes();

                // Upsell-only mode turns every link into an upsell; otherwise relation type 2
                // becomes related and type 1 becomes crosssell.
                if (bUseOnlyUpsell)
                {
                    link.LinkType = "upsell";
                }
                else
                {
                    if (rs.get_Item("RelationType").sValue == "2")
                    {
                        link.LinkType = "related";
                    }
                    else
                    {
                        link.LinkType = "crosssell";
                    }
                }

                link.LinkedProductSku = sSubSKU;
                link.LinkedProductType = "simple";
                link.Sku = sSKU;

                decimal tmp;
                // The quantity is set only when it parses as a decimal; otherwise the link is sent
                // without it.
                if (decimal.TryParse(sQuantity, out tmp))
                {
                    link.ExtensionAttributes.Qty = tmp;
                }

                bool bLastTry = false;

                ShopConnectorProduct oSCProd = new ShopConnectorProduct();
                if (!oSCProd.bLoad(oClientInfo, lShopID, lProductID, 0))
                {
                    bLastTry = true;
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Hauptartikel ist nicht noch nicht übertragen worden.", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                }

                lMagentoLinkProductID = oSCProd.oMember.get_sProp("ShopProductID", "");

                oSCProd = new ShopConnectorProduct();
                if (!oSCProd.bLoad(oClientInfo, lShopID, lSubProductID, 0))
                {
                    bLastTry = true;
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Zusatzartikel ist nicht noch nicht übertragen worden.(" + sSubSKU + ")", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                }

                ShopConnectorConfig oShopConfig = new ShopConnectorConfig();
                if (!oShopConfig.bLoad(oClientInfo, lShopID))
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Laden der ShopConfiguration.", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                }

                if (!bLastTry)
                {
                    links.Add(link);
                    iLinksOK = iLinksOK + 1;
                }
                else
                {
                    iLinksError = iLinksError + 1;
                }
                rs.MoveNext();
            }
            return links;
        }

        /// <summary>
        /// Zusatzprodukte übertragen
        /// </summary>
        public bool ExportProductLinks(ClientInfo oClientInfo, int lShopID, int lProductProfileID, int lProductCatalogID, bool bTransferSubCatalogs, int lMainProductID, bool bUseOnlyUpsell)
        {
            // Sends product links for each product ID in the client value
            // ShopConnectorProductExport_ProductItemList, separated by semicolons; lMainProductID
            // only goes to the event. A cancelling ExportProductLinks handler ends the method,
            // returning true only if it reported no errors. Otherwise the method returns true.
            bool bHasErrors = false;

            var data = new DynamicObject();
            data.set_Prop("ShopID", lShopID);
            data.set_Prop("ProductID", lMainProductID);
            data.set_Prop("ProductCatalogID", lProductCatalogID);
            data.set_Prop("TransferSubCatalogs", bTransferSubCatalogs);
            data.set_Prop("UseOnlyUpsell", bUseOnlyUpsell);
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorMagento", "ExportProductLinks", "", data);

            var bCancel = data.get_bProp("Cancel", false);
            List<string> sErrors = (List<string>)data.get_oProp("Errors", new List<string>());

            bHasErrors = sErrors?.Count > 0;
            if (bHasErrors)
            {
                foreach (var sError in sErrors)
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, sError, null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Warning);
                }
            }

            if (bCancel)
                return !bHasErrors;

            // The three counters are reset for this run; only the OK counter changes below, rising
            // once per product that has at least one link and a product number.
            ClientValues.gbSetClientValue(oClientInfo, "ShopConnectorProductExport_AdditionalProductsOK", 0);
            ClientValues.gbSetClientValue(oClientInfo, "ShopConnectorProductExport_AdditionalProductsCount", 0);
            ClientValues.gbSetClientValue(oClientInfo, "ShopConnectorProductExport_AdditionalProductsError", 0);

            if (ClientValues.gsGetClientValue(oClientInfo, "ShopConnectorProductExport_ProductItemList", "").Length > 0)
            {
                string sProductIDList = ClientValues.gsGetClientValue(oClientInfo, "ShopConnectorProductExport_ProductItemList", "");
                foreach (string sProductID in sProductIDList.Split(';'))
                {
                    string sMainProductID = DataMethods.gsGetDBValue(oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + Convert.ToInt32(sProductID).ToString());

                    List<ProductLink> links = new List<ProductLink>();
                    links = oGetProductLinks(oClientInfo, lShopID, Convert.ToInt32(sProductID), bUseOnlyUpsell);
                    if (links.Count > 0 && sMainProductID.Length > 0)
                    {
                        // All links of one product are sent together under its product number.
                        ProductResource.UpdateLinks(sMainProductID, links);
                        int iLinksOK;
                        iLinksOK = ClientValues.glGetClientValue(oClientInfo, "ShopConnectorProductExport_AdditionalProductsOK", 0);
                        ClientValues.gbSetClientValue(oClientInfo, "ShopConnectorProductExport_AdditionalProductsOK", iLinksOK + 1);
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Grundpreis ermitteln
        /// </summary>
        /// <param name="lShopID"></param>
        /// <param name="lProductID"></param>
        /// <param name="lVariantID"></param>
        /// <param name="lPriceListID"></param>
        /// <returns></returns>
        protected decimal moGetBasePrice(ClientInfo oClientInfo, int lShopID, int lProductID, int lVariantID, int lPriceListID)
        {
            // The base price is the quantity-0 price for this product, variant and list, and the
            // first row wins. With no row it returns 0, which the callers treat as missing. For
            // example, rows at quantity 0 for 19.90 and at 10 for 17.50 return 19.90.
            string sTables = " tdPriceListProducts INNER JOIN tdPriceLists " +
                " ON tdPriceListProducts.PriceListID=tdPriceLists.PriceListID ";
            string sFields = " Quantity, Price ";
            string sClause = DataTools.gsClauseAnd(string.Empty, "tdPriceListProducts.ProductID=" + lProductID.ToString());
            sClause = DataTools.gsClauseAnd(sClause, "tdPriceListProducts.PriceListID=" + lPriceListID.ToString());
            sClause = DataTools.gsClauseAnd(sClause, "tdPriceListProducts.VariantID=" + lVariantID.ToString());
            sClause = DataTools.gsClauseAnd(sClause, "tdPriceListProducts.Quantity=" + 0);
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sClause, "", "Quantity");

            if (!rs.EOF)
            {
                return rs.get_Item("Price").cValue;
            }
            else
            {
                return 0.0m;
            }
        }

        /// <summary>
        /// aktualisiert den Bestand auf dem Shop.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lProductID"></param>
        /// <param name="lVariantID"></param>
        /// <param name="lShopID"></param>
        /// <param name="oParams"></param>
        /// <returns></returns>
        public bool UpdateStock(ClientInfo oClientInfo, int lProductID, int lVariantID, int lShopID, DynamicObject oParams)
        {
            // Bestand auf dem Shop aktualisieren

            ShopConnectorConfig mShopConfig = new ShopConnectorConfig();
            // Pushes one product's or variant's stock to the shop. A failed properties load is
            // only logged, and the method continues with default settings. Returns the shop call's
            // result, a handler's Result, true when no StockItem could be built, or false after an
            // exception.
            mShopConfig.bLoad(oClientInfo, lShopID);

            ShopConnectorConfigProperties mShopConfigProperties = new ShopConnectorConfigProperties();
            if (!mShopConfigProperties.bLoad(oClientInfo, lShopID))
            {
                oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "UpdateStock - Fehler beim Laden der shopspezifischen Configuration"));
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Laden der shopspezifischen Configuration", null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
            }

            var lOverrideStockBackorderOnLowStock = mShopConfigProperties.oMember.get_bProp("OverrideStockBackorderOnLowStock", false);
            bool bUseConfigMinQtyDisable = mShopConfigProperties.oMember.get_bProp("UseConfigMinQtyDisable", false);

            int lStockExportProductProfileID = mShopConfig.oMember.get_lProp("StockExportProductProfileID", 0);
            int lDivisionID = mShopConfig.oMember.get_lProp("DivisionID", 0);

            // Parameter
            var sProductStockWarehouse = oParams.get_sProp("ProductStockWarehouseID", "");
            var NegativeProductStockConfig = oParams.get_lProp("NegativeProductStockConfig", 0);
            var NegativeProductStockAttribute = oParams.get_sProp("NegativeProductStockAttribute", "");
            var NullProductStockConfig = oParams.get_lProp("NullProductStockConfig", 0);
            var NullProductStockAttribute = oParams.get_sProp("NullProductStockAttribute", "");
            var lProductStockCalc = oParams.get_lProp("ProductStockCalc", 0);

            var sProductNumber = string.Empty;

            // Variants use ProductID-VariantID as in VariantExport, and products use their product
            // number, so the SKU matches what the exports sent.
            if (lVariantID == 0)
            {
                sProductNumber = DataMethods.gsGetDBValue(oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + lProductID.ToString());
            }
            else
            {
                sProductNumber = lProductID.ToString() + "-" + lVariantID.ToString();
            }

            ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Update SKU: " + sProductNumber, null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Information);

            oParams.set_Prop("ProductID", lProductID);
            oParams.set_Prop("VariantD", lVariantID);
            oParams.set_Prop("ShopID", lShopID);
            oParams.set_Prop("OverrideStockBackorderOnLowStock", lOverrideStockBackorderOnLowStock);
            oParams.set_Prop("UseConfigMinQtyDisable", bUseConfigMinQtyDisable);
            oParams.set_Prop("DivisionID", lDivisionID);
            // The warehouse and stock rules come from oParams, while the backorder, min-quantity
            // and division settings from the shop are added to it for the GetStockInfo handler.
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorMagento", "GetStockInfo", "", oParams);

            var bCancel = oParams.get_bProp("Cancel", false);

            bool bOK = false;
            try
            {
                var stockInfo = moGetStockInfo(oClientInfo, lProductID, lVariantID, lShopID, sProductStockWarehouse, lProductStockCalc, NegativeProductStockConfig, NegativeProductStockAttribute, NullProductStockConfig, NullProductStockAttribute, 0, lOverrideStockBackorderOnLowStock, bUseConfigMinQtyDisable, lDivisionID);

                // There are three sources for the StockItem: a cancelling GetStockInfo handler,
                // the stock export profile's mapping applied over the computed item, or the
                // computed item alone.
                if (bCancel)
                    stockInfo = (StockItem)oParams.get_oProp("StockItem", null);
                else if (lStockExportProductProfileID > 0)
                {
                    List<string> sErrors = new List<string>();

                    // A minimal Product wrapper carries the StockItem so StockItem.* mappings land
                    // on it; any other mapped field ends up on this wrapper, which is not sent.
                    var product = new Product();
                    product.ExtensionAttributes = new ProductExtensionAttributes();
                    product.ExtensionAttributes.StockItem = stockInfo;

                    var myParams = new DynamicObject();
                    myParams.set_Prop("ShopID", lShopID);
                    myParams.set_Prop("ProductProfileID", lStockExportProductProfileID);
                    myParams.set_Prop("ProductID", lProductID);
                    SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorMagento", "ProductFieldAssignment", "", myParams);

                    Dictionary<string, string> oFields = (Dictionary<string, string>)myParams.get_oProp("Fields", null);
                    // A null Fields value falls back to the stock profile's mapping for this
                    // product and variant, whatever the Cancel flag says.
                    if (oFields == null)
                    {
                        oFields = ShopConnectorTools.goGetProductFieldMapping(oClientInfo, lProductID, lVariantID, lStockExportProductProfileID, false, false);
                    }
                    sErrors = (List<string>)myParams.get_oProp("Errors", new List<string>());

                    product = applyProductFieldAssignments(oClientInfo, oFields, product, ref sErrors);
                    stockInfo = product.ExtensionAttributes.StockItem;

                    if (sErrors.Count > 0)
                    {
                        foreach (string sError in sErrors)
                        {
                            ShopConnectorGeneral.CreateLogEntry(oClientInfo, sError, null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Warning);
                        }
                        sErrors.Clear();
                    }
                }
                else
                {
                    stockInfo = moGetStockInfo(oClientInfo, lProductID, lVariantID, lShopID, sProductStockWarehouse, lProductStockCalc, NegativeProductStockConfig, NegativeProductStockAttribute, NullProductStockConfig, NullProductStockAttribute, 0, lOverrideStockBackorderOnLowStock, bUseConfigMinQtyDisable, lDivisionID);
                }

                // A null StockItem counts as success without contacting the shop.
                if (stockInfo != null)
                {
                    // Cancel is reset because oParams is shared with GetStockInfo; otherwise an
                    // earlier cancel would also skip this update. A cancelling UpdateProductStock2
                    // handler reports its outcome in Result.
                    oParams.set_Prop("Cancel", false);
                    SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorMagento", "UpdateProductStock2", "", oParams);

                    bCancel = oParams.get_bProp("Cancel", false);

                    if (!bCancel)
                    {
                        bOK = resource.UpdateStockItem(sProductNumber, stockInfo);
                    }
                    else
                    {
                        bOK = oParams.get_bProp("Result", false);
                    }
                }
                else
                    bOK = true;
            }
            catch (Exception ex)
            {
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler Bestandsexport: ", ex, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                bOK = false;
            }
            return bOK;
        }

        /// <summary>
        /// Der Nachlass wird über die TierPrices abgebildet.
        /// Grundsätzlich ist eine gegebene Menge von 0 gleich 1
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lShopID"></param>
        /// <param name="lProductID"></param>
        /// <param name="prices"></param>
        /// <returns></returns>
        protected bool moGetDiscount(ClientInfo oClientInfo, int lShopID, int lProductID, ref List<TierPrice> prices)
        {
            // Appends one percentage tier per shop customer group and discount-matrix quantity.
            // The product's price group, or "*" when empty, and each mapped customer price group
            // select the matrix valid at the booking date. Rows with a positive discount are read
            // by descending quantity.
            int i = 1;
            DynamicObject memory = new DynamicObject();

            try
            {
                string sPriceGroupProduct = DataMethods.gsGetDBValue(oClientInfo, "PriceGroup", "tdProducts", "ProductID=" + lProductID.ToString());
                if (sPriceGroupProduct == "")
                {
                    sPriceGroupProduct = "*";
                }

                Recordset rsCustomers = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSCShopPriceGroupsCustomers", "ShopValue is not null and ShopID=" + lShopID.ToString());
                while (!rsCustomers.EOF)
                {
                    string sPriceGroupCustomer = rsCustomers.get_Item("PriceGroupName").sValue;

                    int iMainMatrixID = BusinessTasks.Sales.Prices.SalesPrices.glGetDiscountMatrix(oClientInfo, 0, oClientInfo.oClientProperties.dtBookingDate, sPriceGroupProduct, sPriceGroupCustomer);
                    string Clause = "Discount>0 and PriceGroupCustomer=" + sPriceGroupCustomer.gs2Sql() + " AND PriceGroupProduct=" + sPriceGroupProduct.gs2Sql() +
                     " AND MainMatrixID=" + iMainMatrixID.ToString();

                    Recordset rsMenge = DataMethods.grsGetDBRecordset(oClientInfo, "Discount,Quantity", "tdDiscountMatrix", Clause, "", "Quantity DESC");
                    while (!rsMenge.EOF)
                    {
                        // The key joins shop group, quantity and product with underscores; a
                        // second row with the same key is logged as a duplicate instead of being
                        // added.
                        if (memory.get_lProp(rsCustomers.get_Item("ShopValue").lValue.ToString() + "_" + rsMenge.get_Item("quantity").cValue.ToString() + "_" + lProductID.ToString(), 0) != 1)
                        {
                            TierPrice tierP = new TierPrice();

                            tierP.CustomerGroupId = rsCustomers.get_Item("ShopValue").lValue;
                            // i is never changed, so every quantity-0 row becomes a tier at
                            // quantity 1.
                            if (rsMenge.get_Item("quantity").cValue == 0)
                            {
                                tierP.Qty = i;
                            }
                            else
                            {
                                tierP.Qty = rsMenge.get_Item("quantity").cValue;
                            }
                            TierPriceExtensionAttributes attributes =
                                new TierPriceExtensionAttributes();

                            // The discount percentage is read through lValue and applies to
                            // website 0.
                            attributes.PercentageValue = rsMenge.get_Fields("Discount").lValue;
                            attributes.WebsiteId = 0;

                            tierP.ExtensionAttributes = attributes;

                            prices.Add(tierP);

                            memory.set_Prop(rsCustomers.get_Item("ShopValue").lValue.ToString() + "_" + rsMenge.get_Item("quantity").cValue.ToString() + "_" + lProductID.ToString(), "1");
                        }
                        else
                        {
                            ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Discount Export: Duplicate entry " + rsCustomers.get_Item("ShopValue").lValue.ToString() + "_" + rsMenge.get_Item("quantity").cValue.ToString() + "_" + rsMenge.get_Fields("Discount").lValue.ToString(), null, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
                        }
                        rsMenge.MoveNext();
                    }
                    rsCustomers.MoveNext();
                }
            }
            catch (Exception ex)
            {
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "", ex, lShopID, Sys.Tools.wfEnumEventLogEntryTypes.Error);
            }
            // Returns true in every case; exceptions are only logged, and the tiers added before
            // the failure remain in the list.
            return true;
        }

        /// <summary>
        /// Staffelpreise einlesen und setzen
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lShopID"></param>
        /// <param name="lProductID"></param>
        /// <param name="lVariantID"></param>
        /// <param name="lPriceListID"></param>
        /// <param name="prices"></param>
        /// <returns></returns>
        protected List<TierPrice> moGetTierPrices(ClientInfo oClientInfo, int lShopID, int lProductID, int lVariantID, int lPriceListID, ref List<TierPrice> prices)
        {
            // Standard nach Doku - 32000 steht für alle Kundengruppen
            string lshopValue = "32000";

            // When price rows exist, the passed list is replaced, not extended, by one tier per
            // row for the group ID above. For example, rows at 1 for 19.90 and at 10 for 17.50
            // give two tiers. With no rows, the incoming list is returned unchanged.
            Recordset rs = ShopConnectorTools.grsGetProductPrices(oClientInfo, lProductID, lVariantID, lPriceListID);
            if (!rs.EOF)
            {
                prices = new List<TierPrice>();
                while (!rs.EOF)
                {
                    Decimal qty = rs.get_Item("Quantity").cValue;

                    TierPrice price = new TierPrice();
                    price = new TierPrice()
                    {
                        CustomerGroupId = int.Parse(lshopValue),
                        Qty = qty,
                        Value = rs.get_Item("Price").cValue
                    };
                    prices.Add(price);

                    rs.MoveNext();
                }
                rs.Close();
            }
            return prices;
        }

        /// <summary>
        /// Keeps ASCII letters, digits, ".", ";" and "_", and drops everything else, including
        /// spaces and commas. For example, "Size, EU 42" becomes "SizeEU42".
        /// </summary>
        public static string sFormatString(string stext)
        {
            stext = Regex.Replace(stext, "[^0-9a-zA-Z .;.,_]", string.Empty);
            stext = stext.Replace(" ", "");
            stext = stext.Replace(",", "");
            return stext;
        }
    }
}
