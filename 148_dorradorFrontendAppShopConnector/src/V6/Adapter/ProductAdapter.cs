/*
 * Pushes local products, their variants, prices, stock, images and related-product links to the
 * shop's REST API, and records the resulting shop IDs in the local shop-product table. Export
 * builds a ProductEntity from the shop configuration and the product profile. It either matches an
 * existing shop product or generates a new ID, then fills properties, prices, categories, media
 * and mapped fields. It raises two events whose handlers may replace the entity, and then creates
 * or updates it through ProductResource. For products with unexpired variants, it calls
 * VariantExport once per variant, links the children that are missing in the shop, and passes
 * children that are gone to DisableVariant. Most settings are read from the database again on each
 * call, so the adapter keeps no state between exports apart from its two resources.
 */
#define WFLOG_VERBOSE

using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Product;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Service;
using System;
using System.Linq;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Resource;
using dorrador.Sys.Data;
using System.Collections.Generic;
using dorrador.FrontendApp.ShopConnector;
using dorrador.Sys.Tools;
using dorrador.Sys.Document;
using dorrador.Sys.Main;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Media;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Search;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Search.Filter;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Helper;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Helper;
using RestSharp;
using Newtonsoft.Json;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Response;
using System.Globalization;

namespace dorrador.FrontendApp.ShopConnectorShopware.V6.Adapter
{
    /// <summary>
    /// Holds one ProductResource built on the RestService passed to the constructor. It also keeps
    /// that RestService for the search, media, product-media and cross-selling resources that
    /// Export, moGetProductMedia and ExportProductLinks create per call.
    /// </summary>
    public class ProductAdapter
    {
        protected ProductResource resource;
        protected RestService restService;
        public ProductResource ProductResource => resource;

        /// <summary>
        /// Both fields come from the same RestService instance, so the wrapped product resource and
        /// the resources built later per call all go through one service object.
        /// </summary>
        public ProductAdapter(RestService restClient)
        {
            resource = new ProductResource(restClient);
            restService = restClient;
        }


        /// <summary>
        /// Resolves the shop from the product profile and asks the shop to delete the given shop
        /// product ID. Only when that call reports success does it write informational log entries.
        /// The method returns true on every path, so a caller cannot tell from the result whether
        /// the delete happened.
        /// </summary>
        public bool DisableVariant(ClientInfo oClientInfo, int lProductProfileID, string sShopProductID)
        {
            var lShopID = DataMethods.glGetDBValue(oClientInfo, "ShopID", "tdSCProductProfiles",
                                                   $"ProductProfileID={lProductProfileID}", 0, PublicEnums.wfEnumDataSources.wfDataSourceData);


            if (resource.Delete(oClientInfo, lShopID, sShopProductID))
            {
                var oShopConnectorProduct = new ShopConnectorProduct();
                // A missing local record for the shop product ID only adds a log note that the
                // variant existed solely in the shop. The deactivation entry below is written in
                // either case.
                if (!oShopConnectorProduct.bLoad(oClientInfo, lShopID, sShopProductID))
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, $"Variante nur im Shop angelegt: ({sShopProductID})", null, lShopID, wfEnumEventLogEntryTypes.Information);
                }
                var sShopID = oShopConnectorProduct.oMember.get_sProp("ShopProductID", "");
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, $"Variante deaktiviert: ({sShopProductID})", null, lShopID, wfEnumEventLogEntryTypes.Information);

            }
            return true;
        }

        /// <summary>
        /// Exportiert eine Produktvariante, eine Änderung an Vaterartikeln ist nicht möglich.
        /// </summary>
        public ProductEntity VariantExport(ClientInfo oClientInfo,
                                           ProductEntity entity,
                                           int lProductProfileID,
                                           int lProductID,
                                           int lVariantID)
        {
            // Mapping
            Dictionary<string, string> oFieldMapping =
                   ShopConnectorTools.goGetProductFieldMapping(oClientInfo, lProductID, lVariantID, lProductProfileID, false, false);
            // VariantExport sends exactly one variant as its own shop product and never changes
            // the parent. Export links the variant to its parent afterwards through CreateChild.
            // It returns null when the configuration cannot be loaded, and the unsent entity with
            // a null Id when updates are disabled. Otherwise it returns the built entity, whose Id
            // is replaced by the shop's variant ID after a successful call. Missing prices and
            // failed local inserts or saves throw.
            bool bIsUpdate = false;
            ProductEntity oProduct = null;
            int lShopID = DataMethods.glGetDBValue(oClientInfo, "ShopID", "tdSCProductProfiles",
                                                  $"ProductProfileID={lProductProfileID}", 0, PublicEnums.wfEnumDataSources.wfDataSourceData);


            // A configuration load failure adds a translated error to the client's error list and
            // to the shop log, then returns null before anything is sent to the shop.
            var oShopConnectorConfig = new ShopConnectorConfig();
            if (!oShopConnectorConfig.bLoad(oClientInfo, lShopID))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der ShopConfiguration"));
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Laden der ShopConfiguration", null, lShopID, wfEnumEventLogEntryTypes.Error);
                return null;
            }

            var oShopConnectorConfigProperties = new ShopConnectorConfigProperties();
            if (!oShopConnectorConfigProperties.bLoad(oClientInfo, lShopID))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der shopspezifischen Configuration"));
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Laden der shopspezifischen Configuration", null, lShopID, wfEnumEventLogEntryTypes.Error);
                return null;
            }

            var oShopConnectorProductProfile = new ShopConnectorProductProfile();
            var oShopConnectorProductProfileProperties = new ShopConnectorProductProfileProperties();
            // The results of these two profile loads are not checked here; every later setting is
            // read through get_*Prop with an explicit default.
            oShopConnectorProductProfileProperties.bLoad(oClientInfo, lProductProfileID);
            oShopConnectorProductProfile.bLoad(oClientInfo, lProductProfileID);
            bool bOnUpdateIgnoreWebsiteID = oShopConnectorProductProfileProperties.oMember.get_bProp("OnUpdateIgnoreWebsiteID", false);
            string sDefaultPriceRuleId = oShopConnectorProductProfileProperties.oMember.get_sProp("DefaultPriceRuleId", "");
            string sProductVariantAssignmentField = oShopConnectorConfig.oMember.get_sProp("ProductVariantAssignmentField", "");
            int lWebsiteID = oShopConnectorConfigProperties.oMember.get_lProp("WebsiteID", 0);
            bool bOverrideStockBackorderOnLowStock = oShopConnectorConfigProperties.oMember.get_bProp("OverrideStockBackorderOnLowStock", false);
            bool bUpdateExistingProducts = oShopConnectorProductProfile.oMember.get_bProp("UpdateExistingProducts", false);
            bool bExportProductImages = oShopConnectorProductProfile.oMember.get_bProp("ExportProductImages", false);
            bool bExportAdditionalProducts = oShopConnectorProductProfile.oMember.get_bProp("ExportAdditionalProducts", false);
            bool bExportProductStocks = oShopConnectorProductProfile.oMember.get_bProp("ExportProductStocks", false);
            string sProductStockWarehouse = oShopConnectorProductProfile.oMember.get_sProp("ProductStockWarehouseID", "");
            int lPriceListID = oShopConnectorProductProfile.oMember.get_lProp("PriceListID", 0);
            // The price list's PriceType is handed to moGetBasePrice. There, 0 keeps the stored
            // price and any other value has the tax removed.
            int lPriceType = DataMethods.glGetDBValue(oClientInfo, "PriceType", "tdPricelists",
                                                     $"PriceListID={lPriceListID}", 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            int lProductStockCalc = oShopConnectorProductProfile.oMember.get_lProp("ProductStockCalc", 0);
            bool bExportProductLangOnly = oShopConnectorProductProfileProperties.oMember.get_bProp("ExportProductLangOnly", false);

            int lNegStockConfig = oShopConnectorProductProfile.oMember.get_lProp("NegativeProductStockConfig", 0);
            string sNegStockAttr = oShopConnectorProductProfile.oMember.get_sProp("NegativeProductStockAttribute", "");
            int lNullStockConfig = oShopConnectorProductProfile.oMember.get_lProp("NullProductStockConfig", 0);
            string sNullStockAttr = oShopConnectorProductProfile.oMember.get_sProp("NullProductStockAttribute", "");

            bool bUpdateBasicFieldsOnly = oShopConnectorProductProfile.oMember.get_bProp("UpdateBasicFieldsOnly", false);

            string sLanguage = string.Empty;
            // A language set on the product profile wins. Otherwise the shop language flagged as
            // default (ShopDefaultLanguage = -1) is used.
            if (oShopConnectorProductProfile.oMember.get_sProp("LanguageID", "").Length > 0)
            {
                sLanguage = oShopConnectorProductProfile.oMember.get_sProp("LanguageID", "");
            }
            else
            {
                sLanguage = DataMethods.gsGetDBValue(oClientInfo, "LanguageID", "tdSCShopLanguages", $"ShopID={lShopID} AND ShopDefaultLanguage = -1", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            }

            int lProductExportStandardAttributeSetID = oShopConnectorConfigProperties.oMember.get_lProp("PruductExportStandardAttributeSetID", 0);

            // Variants get a synthetic number built from the two local IDs, e.g. product 12 with
            // variant 3 gives "12-3". The shop lookup and the log messages use this number.
            string productNumber = $"{lProductID}-{lVariantID}";

            var oShopConnectorProduct = new ShopConnectorProduct();
            // When no local link exists and variants are matched by the "Default" field, the shop
            // is searched by the synthetic number. A hit is stored locally with the shop parent as
            // ShopProductID and the hit itself as ShopVariantID. Because the member then holds a
            // ShopVariantID, the check further down treats this run as an update of that shop
            // entry.
            if (!oShopConnectorProduct.bLoad(oClientInfo, lShopID, lProductID, lVariantID))
            {
                if (sProductVariantAssignmentField.Equals("Default"))
                {
                    try
                    {
                        // Lookup errors are only logged. oProduct stays null, so no link is stored
                        // and the variant is created as new.
                        oProduct = resource.GetByNumber(oClientInfo, lShopID, productNumber);
                    }
                    catch (Exception e)
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, "", e, lShopID, wfEnumEventLogEntryTypes.Error);
                    }
                    if (oProduct is not null && !string.IsNullOrEmpty(oProduct.Id))
                    {
                        oShopConnectorProduct.oMember.set_Prop("ProductID", lProductID);
                        oShopConnectorProduct.oMember.set_Prop("VariantID", lVariantID);
                        oShopConnectorProduct.oMember.set_Prop("ShopID", lShopID);
                        oShopConnectorProduct.oMember.set_Prop("ShopProductID", oProduct.ParentId);
                        oShopConnectorProduct.oMember.set_Prop("ShopVariantID", oProduct.Id);
                        oShopConnectorProduct.oMember.set_Prop("SyncDate", DateTime.Now);
                        // A failed local insert throws. When called from Export, the exception is
                        // caught in the variant loop, logged, and the remaining variants continue.
                        if (!oShopConnectorProduct.bInsert(oClientInfo)) throw new Exception($"Fehler beim Anlegen des Produkts in der Datenbank. SKU({productNumber})");
                    }
                }
            }

            //Variant is a new 'product' for the shop
            oProduct = new ProductEntity();
            oProduct.ProductNumber = productNumber;
            // Each export builds a fresh visibility record with a new GUID in "N" format (32 hex
            // digits, no hyphens). The record is bound to the sales channel configured in
            // ProductExportVariantStandardVisibilityID.
            var visibility = new ProductEntity.Visibility();
            visibility.id = Guid.NewGuid().ToString("N");
            visibility.salesChannelId = oShopConnectorConfigProperties.oMember.get_sProp("ProductExportVariantStandardVisibilityID", "");
            oProduct.SalesChannelIds = new List<ProductEntity.Visibility>();
            oProduct.SalesChannelIds.Add(visibility);

            // The stored ShopVariantID is checked as a string, like the check used in Export.
            if (!String.IsNullOrEmpty(oShopConnectorProduct.oMember.get_sProp("ShopVariantID", "")))
            {
                bIsUpdate = true;
                oProduct.Id = oShopConnectorProduct.oMember.get_sProp("ShopVariantID", "");
            }
            else
            {
                // A new variant gets a client-generated ID in the same "N" format, and the create
                // call carries it.
                oProduct.Id = Guid.NewGuid().ToString("N");
            }

            // An existing variant with updates disabled is not sent at all. Only the error log
            // notes that article updates are inactive.
            if (bIsUpdate &&
                 !bUpdateExistingProducts)
            {
                oProduct.Id = null;
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, $"Artikelupdate nicht aktiv ({productNumber})", null, lShopID, wfEnumEventLogEntryTypes.Error);
                return oProduct;
            }

            // Stock defaults to 0 and is computed only when stock export is on. decimal.ToInt32
            // truncates toward zero, so an available stock of 4.9 becomes 4 and -0.5 becomes 0.
            oProduct.Stock = 0;
            if (bExportProductStocks)
            {
                var outOfStock = false;
                oProduct.Stock = decimal.ToInt32(ShopConnectorProduct.gcGetProductAvailableStock(oClientInfo, lShopID, lProductID, lVariantID,
                                                                                                 sProductStockWarehouse, lProductStockCalc, lNegStockConfig, sNegStockAttr, lNullStockConfig, sNullStockAttr, ref outOfStock));
            }

            // Standard Preis und Preislisten ermitteln wegen Steuer-Inkl-/Exklusiv
            decimal dPrice = 0m;
            List<ProductEntity.AdvancedPrice> oAdvancedPrices = new List<ProductEntity.AdvancedPrice>();//Staffelpreise
            // If the parent product is flagged VariantPrices=-1, prices are read for this variant
            // ID. Otherwise the parent's prices under variant 0 are used for every variant.
            if (DataMethods.gbDBExists(oClientInfo, "ProductID", "tdProducts", $"VariantPrices=-1 and ProductID={lProductID}", PublicEnums.wfEnumDataSources.wfDataSourceData))
            {
                dPrice = moGetBasePrice(oClientInfo, lShopID, lProductID, lVariantID, lPriceListID, lPriceType);
                oAdvancedPrices = moGetTierPrices(oClientInfo, lShopID, lProductID, lVariantID, lPriceListID, sDefaultPriceRuleId);
            }
            else
            {
                dPrice = moGetBasePrice(oClientInfo, lShopID, lProductID, 0, lPriceListID, lPriceType);
                oAdvancedPrices = moGetTierPrices(oClientInfo, lShopID, lProductID, 0, lPriceListID, sDefaultPriceRuleId);
            }
            // A zero base price aborts this variant with an exception. This includes the case
            // where the price list has no Quantity=0 row.
            if (dPrice == 0.00M)
            {
                throw new Exception($"Fehler Artikelexport ({productNumber}) - Hat keinen Preis in der ausgewählten Preisliste({lPriceListID}).");
            }

            string sCurrency = DataMethods.gsGetDBValue(oClientInfo, "ShopValue", "tdSCShopCurrencies", $"ShopID = {lShopID} AND ShopDefaultCurrency = -1", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Only the net amount is set here, with linked on and the shop's default currency. No
            // gross value is added, unlike the main product in Export.
            oProduct.PriceNet = new List<ProductEntity.Price>();
            oProduct.PriceNet.Add(new ProductEntity.Price()
            {
                net = dPrice,
                currencyId = sCurrency,
                linked = true,
            });

            List<string> sExportErrors = new();
            //standard field mapping
            oProduct = applyProductFieldAssignments(oClientInfo, oFieldMapping, oProduct, ref sExportErrors);

            // Each dimension of the variant becomes one custom field. The key is the dimension's
            // shop code and the value is the shop value of the variant's dimension value, e.g.
            // code size and value M add size = M.
            Recordset oRecDimensionCombinations = DataMethods.grsGetDBRecordset(oClientInfo, "DimensionID", $"tdDimensionCombinations ", $"VariantID = {lVariantID}", "DimensionID", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!oRecDimensionCombinations.EOF)
            {
                try
                {
                    int lDimensionID = oRecDimensionCombinations.get_Fields("DimensionID").lValue;
                    string sDimensionCode = DataMethods.gsGetDBValue(oClientInfo, "ShopvalueCode", "tdSCDimensions", $"ShopID={lShopID} and DimensionID={lDimensionID}", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    int lDimensionValueID = DataMethods.glGetDBValue(oClientInfo, "DimensionValueID", $"tdDimensionCombinations where VariantID = {lVariantID} and DimensionID= {lDimensionID}", "", 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    string sDimensionValue = DataMethods.gsGetDBValue(oClientInfo, "ShopValue", "tdSCDimensionValues", $"ShopID={lShopID} and ShopDimensionID={lDimensionID} and DimensionValueID={lDimensionValueID}", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    oProduct.CustomFields.Add(sDimensionCode, sDimensionValue);
                }
                catch (Exception e)
                {
                    // A failing dimension is logged and skipped, so the remaining dimensions are
                    // still added.
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, "", e, lShopID, wfEnumEventLogEntryTypes.Error);
                }
                oRecDimensionCombinations.MoveNext();
            }

            ProductEntity returnEntity;
            // Linked variants are updated and new ones are created. Creation is refused when the
            // profile is set to transfer language data only.
            if (bIsUpdate)
            {
                returnEntity = resource.Update(oClientInfo, lShopID, oProduct);
            }
            else
            {
                if (bExportProductLangOnly) throw new Exception("Neuanlage des Produkts nicht möglich wenn nur Mehrsprachigkeit übergeben werden soll.");
                returnEntity = resource.Create(oClientInfo, lShopID, oProduct);
            }
            // When the resource returns null, the method skips logging and the local record and
            // still returns the built entity.
            if (returnEntity != null)
            {
                if (bIsUpdate)
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, $"Variante aktualisiert: ({oProduct.ProductNumber})", null, lShopID, wfEnumEventLogEntryTypes.Information);
                }
                else
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, $"Variante angelegt: ({oProduct.ProductNumber})", null, lShopID, wfEnumEventLogEntryTypes.Information);
                }
                // The shop response supplies both IDs. ParentId is stored as ShopProductID and Id
                // as ShopVariantID.
                string sShopProductID = returnEntity.ParentId;
                string sShopVariantID = returnEntity.Id;
                // After this, oProduct.Id holds the variant ID, not the parent ID.
                oProduct.Id = sShopVariantID;

                oShopConnectorProduct.oMember.set_Prop("ShopProductID", sShopProductID);
                oShopConnectorProduct.oMember.set_Prop("ShopVariantID", sShopVariantID);
                oShopConnectorProduct.oMember.set_Prop("VariantID", lVariantID);
                oShopConnectorProduct.oMember.set_Prop("ProductID", lProductID);
                oShopConnectorProduct.oMember.set_Prop("ShopID", lShopID);
                oShopConnectorProduct.oMember.set_Prop("SyncDate", DateTime.Now);
                // An update saves the existing local row, while a new variant inserts one. Either
                // failure is logged and rethrown, so Export's variant loop records it for this
                // variant.
                if (bIsUpdate)
                {
                    if (!oShopConnectorProduct.bSave(oClientInfo))
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, $"Fehler beim Aktualisieren des Produkts in der Datenbank: ({oProduct.ProductNumber})", null, lShopID, wfEnumEventLogEntryTypes.Error);
                        throw new Exception("Fehler beim Aktualisieren des Produkts in der Datenbank.");
                    }
                }
                else
                {
                    if (!oShopConnectorProduct.bInsert(oClientInfo))
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, $"Fehler beim Anlegen des Produkts in der Datenbank: ({oProduct.ProductNumber})", null, lShopID, wfEnumEventLogEntryTypes.Error);
                        throw new Exception("Fehler beim Anlegen des Produkts in der Datenbank.");
                    }
                }
            }
            return oProduct;
        }

        /// <summary>
        /// Exports one main product and, if it has unexpired variants, all of them. It returns null
        /// on configuration errors or a missing storefront ID. It returns the unsent entity with a
        /// null Id when updates are disabled. Otherwise it returns the entity the shop returned,
        /// which is null if the create or update call returned nothing.
        /// </summary>
        public ProductEntity Export(ClientInfo oClientInfo,
                                    ProductEntity entity,
                                    int lProductProfileID,
                                    int lProductID)
        {
            int lShopID = DataMethods.glGetDBValue(oClientInfo, "ShopID", "tdSCProductProfiles",
                                                   $"ProductProfileID={lProductProfileID}", 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Mapping
            Dictionary<string, string> oFieldMapping =
                   ShopConnectorTools.goGetProductFieldMapping(oClientInfo, lProductID, 0, lProductProfileID, false, false);

            var oShopConnectorConfig = new ShopConnectorConfig();
            if (!oShopConnectorConfig.bLoad(oClientInfo, lShopID))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der ShopConfiguration"));
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Laden der ShopConfiguration", null, lShopID, wfEnumEventLogEntryTypes.Error);
                return null;
            }

            var oShopConnectorConfigProperties = new ShopConnectorConfigProperties();
            if (!oShopConnectorConfigProperties.bLoad(oClientInfo, lShopID))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der shopspezifischen Configuration"));
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Laden der shopspezifischen Configuration", null, lShopID, wfEnumEventLogEntryTypes.Error);
                return null;
            }

            var oShopConnectorProductProfile = new ShopConnectorProductProfile();
            var oShopConnectorProductProfileProperties = new ShopConnectorProductProfileProperties();
            oShopConnectorProductProfile.bLoad(oClientInfo, lProductProfileID);
            oShopConnectorProductProfileProperties.bLoad(oClientInfo, lProductProfileID);
            bool bOnUpdateIgnoreWebsiteID = oShopConnectorProductProfileProperties.oMember.get_bProp("OnUpdateIgnoreWebsiteID", false);
            string sStorefrontID = oShopConnectorProductProfileProperties.oMember.get_sProp("StorefrontID", "");
            string sDefaultPriceRuleId = oShopConnectorProductProfileProperties.oMember.get_sProp("DefaultPriceRuleId", "");
            string sProductAssignmentField = oShopConnectorConfig.oMember.get_sProp("ProductAssignmentField", "");
            string sProductAssignmentAttribute = oShopConnectorConfig.oMember.get_sProp("ProductAssignmentAttribute", "");

            int lShopTypeVersionID = oShopConnectorConfig.oMember.get_lProp("ShopTypeVersionID", 0);
            int lShopTypeID = DataMethods.glGetDBValue(oClientInfo, "ShopTypeID", "tdSCShopTypeVersions", $"ShopTypeVersionID={lShopTypeVersionID}", 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

            bool bUpdateExistingProducts = oShopConnectorProductProfile.oMember.get_bProp("UpdateExistingProducts", false);
            bool bUpdateBasicFieldsOnly = oShopConnectorProductProfile.oMember.get_bProp("UpdateBasicFieldsOnly", false);
            bool bExportProductImages = oShopConnectorProductProfile.oMember.get_bProp("ExportProductImages", false);

            bool bExportAdditionalProducts = oShopConnectorProductProfile.oMember.get_bProp("ExportAdditionalProducts", false);
            bool bExportProductStocks = oShopConnectorProductProfile.oMember.get_bProp("ExportProductStocks", false);
            string sProductStockWarehouse = oShopConnectorProductProfile.oMember.get_sProp("ProductStockWarehouseID", "");

            string sProductMediaFolderID = oShopConnectorProductProfile.oMember.get_sProp("ProductMediaFolderID", "");

            int lPriceListID = oShopConnectorProductProfile.oMember.get_lProp("PriceListID", 0);
            int lPriceType = DataMethods.glGetDBValue(oClientInfo, "PriceType", "tdPricelists",
                                                     $"PriceListID={lPriceListID}", 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            int lProductStockCalc = oShopConnectorProductProfile.oMember.get_lProp("ProductStockCalc", 0);
            bool bExportProductLangOnly = oShopConnectorProductProfileProperties.oMember.get_bProp("ExportProductLangOnly", false);

            int lNegStockConfig = oShopConnectorProductProfile.oMember.get_lProp("NegativeProductStockConfig", 0);
            string sNegStockAttr = oShopConnectorProductProfile.oMember.get_sProp("NegativeProductStockAttribute", "");
            int lNullStockConfig = oShopConnectorProductProfile.oMember.get_lProp("NullProductStockConfig", 0);
            string sNullStockAttr = oShopConnectorProductProfile.oMember.get_sProp("NullProductStockAttribute", "");

            // Without a StorefrontID in the profile properties the product cannot get a
            // sales-channel visibility. The export stops with an error log entry and returns null
            // before any shop call.
            if (string.IsNullOrEmpty(sStorefrontID))
            {
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Keine Standard-Sichtbarkeit gesetzt.", null, lShopID, wfEnumEventLogEntryTypes.Error);
                return null;
            }

            string sLanguage = string.Empty;
            if (oShopConnectorProductProfile.oMember.get_sProp("LanguageID", "").Length > 0)
            {
                sLanguage = oShopConnectorProductProfile.oMember.get_sProp("LanguageID", "");
            }
            else
            {
                sLanguage = DataMethods.gsGetDBValue(oClientInfo, "LanguageID", "tdSCShopLanguages", $"ShopID={lShopID} AND ShopDefaultLanguage = -1", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            }

            string sShopProductID = string.Empty;
            List<string> sExportWarnings = new List<string>();
            bool bIsUpdate = false;

            // The main product is sent with its own number from tdProducts, unlike variants, which
            // use the synthetic ProductID-VariantID number.
            string productNumber = DataMethods.gsGetDBValue(oClientInfo, "ProductNumber", "tdProducts", $"ProductID={lProductID}", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            var oShopConnectorProduct = new ShopConnectorProduct();
            //bLoad prüft NICHT ob bereits übertragen
            if (!oShopConnectorProduct.bLoad(oClientInfo, lShopID, lProductID, 0))
            {
                //Product not yet exported
                if (bExportProductLangOnly)
                {
                    // A language-only export can only update an existing shop product, so a
                    // product without a local link throws here.
                    throw new Exception($"Der Artikel muss zunächst vollständig übertragen werden, bevor nur sprachabhängige Informationen aktualisiert werden können.");
                }

                // ProductNumber matching searches the shop by the local product number. A hit is
                // stored locally, so the product is updated instead of being created a second
                // time.
                if (sProductAssignmentField.Equals("ProductNumber"))
                {
                    string productNo = string.Empty;
                    ProductEntity oShopProduct = null;
                    try
                    {
                        oShopProduct = resource.GetByNumber(oClientInfo, lShopID, productNumber);
                    }
                    catch (Exception e)
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, "", e, lShopID, wfEnumEventLogEntryTypes.Error);
                    }
                    if (oShopProduct is not null && oShopProduct.Id.bIsNotNullOrEmpty())
                    {
                        oShopConnectorProduct.oMember.set_Prop("ProductID", lProductID);
                        oShopConnectorProduct.oMember.set_Prop("ShopID", lShopID);
                        oShopConnectorProduct.oMember.set_Prop("ShopProductID", oShopProduct.Id);
                        oShopConnectorProduct.oMember.set_Prop("SyncDate", DateTime.Now);
                        if (!oShopConnectorProduct.bInsert(oClientInfo)) throw new Exception($"Fehler beim Anlegen des Produkts in der Datenbank. SKU({productNumber})");
                    }
                }
                else if (sProductAssignmentField.Equals("Attribute"))
                {
                    if (string.IsNullOrEmpty(sProductAssignmentAttribute))
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, $"Fehler Artikelexport ({productNumber}) - Matching über Attribut nicht möglich, da kein Attribut anegegben ist.", null, lShopID, wfEnumEventLogEntryTypes.Error);
                    }
                    else
                    {
                        // Attribute matching reads the column named ATTR_ plus the configured
                        // attribute from tdAttributeValues for this product. That value is used
                        // directly as the shop product ID in resource.Get.
                        string productMatchingAttributeValue = DataMethods.gsGetDBValue(oClientInfo, "ATTR_" + sProductAssignmentAttribute, "tdAttributeValues", $"RecordID={lProductID} AND EntityID=2000", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        ProductEntity oShopProduct = null;
                        try
                        {
                            oShopProduct = resource.Get(oClientInfo, lShopID, productMatchingAttributeValue);
                        }
                        catch (Exception e)
                        {
                            ShopConnectorGeneral.CreateLogEntry(oClientInfo, "", e, lShopID, wfEnumEventLogEntryTypes.Error);
                        }
                        if (oShopProduct is not null && oShopProduct.Id.bIsNotNullOrEmpty())
                        {
                            oShopConnectorProduct.oMember.set_Prop("ProductID", lProductID);
                            oShopConnectorProduct.oMember.set_Prop("ShopID", lShopID);
                            oShopConnectorProduct.oMember.set_Prop("ShopProductID", oShopProduct.Id);
                            oShopConnectorProduct.oMember.set_Prop("SyncDate", DateTime.Now);
                            // The inserted row carries ShopProductID, so the string check below
                            // switches this run to update mode.
                            if (!oShopConnectorProduct.bInsert(oClientInfo)) throw new Exception("Fehler beim Anlegen des Produkts in der Datenbank.");
                        }
                    }
                }
            }
            var bConfigurableProduct = false;
            var oProduct = new ProductEntity();
            oProduct.ProductNumber = productNumber;
            // Any unexpired variant makes this a configurable product. Its own stock is then
            // skipped in the first stock step, and each variant goes through VariantExport after
            // the main product is saved.
            if (DataMethods.gbDBExists(oClientInfo, "VariantID", "tdProductVariants", $"IsExpired = 0 and ProductID={lProductID}", PublicEnums.wfEnumDataSources.wfDataSourceData))
            {
                bConfigurableProduct = true;
            }
            // Here the stored ShopProductID is checked as a string. The later skip check uses the
            // resulting bIsUpdate.
            if (!String.IsNullOrEmpty(oShopConnectorProduct.oMember.get_sProp("ShopProductID", "")))
            {
                bIsUpdate = true;
                oProduct.Id = oShopConnectorProduct.oMember.get_sProp("ShopProductID", "");
            }
            else
            {
                // A new product gets a client GUID in "N" format, which the create call carries to
                // the shop.
                oProduct.Id = Guid.NewGuid().ToString("N");
            }
            oProduct.SalesChannelIds = new List<ProductEntity.Visibility>();
            ProductEntity.Visibility visibility = new ProductEntity.Visibility();
            visibility.id = Guid.NewGuid().ToString("N");
            visibility.salesChannelId = sStorefrontID;
            if (bIsUpdate)
            {
                // For an update, the existing visibility entries are searched by productId. The
                // first entry's id replaces the generated one, so the update targets a visibility
                // the shop already holds.
                SearchResource<ProductEntity.Visibility> visibilityResource = new(restService, "product-visibility");
                var searchResultVisibility = visibilityResource.Search(oClientInfo, lShopID, new SearchRequestBody()
                {
                    Filter = new()
                    {
                        new EqualsFilter<string>("productId",oProduct.Id)
                    }
                });
                visibility.id = searchResultVisibility.Data.First()?.id;
                if (!oProduct.Active)
                {
                    // Deaktivierung des Artikels benötigt das visibility Property
                    visibility.visibility = 10;
                }
            }
            oProduct.SalesChannelIds.Add(visibility);

            if (bIsUpdate &&
                !bUpdateExistingProducts)
            {
                oProduct.Id = null;
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, $"Artikelupdate nicht aktiv ({productNumber})", null, lShopID, wfEnumEventLogEntryTypes.Error);
                return oProduct;
            }
            // Fills name, description or translation, dimensions, weight, active state and tax ID,
            // and throws on a missing shop language or missing product data. A language-only
            // export leaves weight, dimensions, state and tax ID unset.
            setProductProperties(oClientInfo, ref oProduct, lProductID, 0, sLanguage, lShopID, sStorefrontID, bExportProductLangOnly, bIsUpdate, bOnUpdateIgnoreWebsiteID, bUpdateBasicFieldsOnly);
            // TaxId comes from the shop tax mapping in setProductProperties. An unmapped tax code
            // aborts the export, except for language-only runs, which do not send a tax ID.
            if (!bExportProductLangOnly && string.IsNullOrEmpty(oProduct.TaxId))
            {
                throw new Exception($"Fehler Artikelexport ({productNumber}) - Steuer-ID nicht verknüpft: {productNumber}");
            }


            // Standard Preis und Preislisten ermitteln wegen Steuer-Inkl-/Exklusiv
            decimal dPrice = 0;
            List<ProductEntity.AdvancedPrice> oAdvancedPrices = new List<ProductEntity.AdvancedPrice>();//Staffelpreise

            // The main product always uses the prices stored under variant 0.
            dPrice = moGetBasePrice(oClientInfo, lShopID, lProductID, 0, lPriceListID, lPriceType);
            oAdvancedPrices = moGetTierPrices(oClientInfo, lShopID, lProductID, 0, lPriceListID, sDefaultPriceRuleId);


            if (dPrice == 0.00M)
            {
                throw new Exception($"Fehler Artikelexport ({productNumber}) - Hat keinen Preis in der ausgewählten Preisliste({lPriceListID}).");
            }

            string sCurrency = DataMethods.gsGetDBValue(oClientInfo, "ShopValue", "tdSCShopCurrencies", $"ShopID = {lShopID} AND ShopDefaultCurrency = -1", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            var taxGroup = Tax.glGetTaxGroup(oClientInfo, true, lProductID, (int)PublicEnums.wfEnumCustomerType.wfCtBuyer, "", -1);
            var taxKey = Tax.glGetTaxKey(oClientInfo, taxGroup, "", oClientInfo.oClientProperties.dtBookingDate);

            // The gross amount is the net price plus the tax that gcGetTaxValue2 computes for the
            // product's buyer tax key at the client's booking date.
            decimal priceGross = dPrice + Tax.gcGetTaxValue2(oClientInfo, taxKey, dPrice, true);

            oProduct.PriceNet = new List<ProductEntity.Price>();
            oProduct.PriceNet.Add(new ProductEntity.Price()
            {
                net = dPrice,
                gross = priceGross,// brutto needed since ShopVersion 6.2.0
                linked = true,
                currencyId = sCurrency,
            });
            // Tier prices from moGetTierPrices are attached as advanced prices. An empty list is
            // attached when the price list holds no tier rows.
            oProduct.Prices = oAdvancedPrices;

            // Handlers of the ExportProductPrices event receive product ID, shop, profile, entity
            // and RestService in this object and may swap the entity. It is read back and cast
            // afterwards, so a handler must leave a ProductEntity under oProduct.
            var parameter = new DynamicObject();
            parameter.set_Prop("lProductID", lProductID);
            parameter.set_Prop("lShopID", lShopID);
            parameter.set_Prop("lProductProfileID", lProductProfileID);
            parameter.set_Prop("oProduct", oProduct);
            parameter.set_Prop("oRestService", restService);

            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorShopware", "ExportProductPrices", "", parameter);
            oProduct = (ProductEntity)parameter.get_oProp("oProduct");

            // On an update, the shop's existing price rows for this product are deleted before the
            // new advanced prices are sent with the update call.
            if (bIsUpdate)
            {
                resource.DeleteProductPrices(oClientInfo, lShopID, oProduct.Id);
            }
            // Categories are the shop catalog IDs of all local catalogs of this shop that contain
            // the product, or null when there are none.
            oProduct.CategoryIds = moGetCategories(oClientInfo, lShopID, lProductID);
            if (bExportProductImages)
            {
                // moGetProductImages uploads every image during this call. A null result means an
                // upload step failed, and the product's media assignments are then left out of the
                // payload.
                oProduct.Media = moGetProductImages(oClientInfo, lShopID, lProductID, oProduct.Id, sProductMediaFolderID);
                // When updating, two set differences between the new and the current product-media
                // lists decide what happens. Entries only in the shop are deleted, and only the
                // new entries stay on the entity to be sent. Both differences depend on how
                // ProductMedia compares for equality.
                if (bIsUpdate && oProduct.Media != null)
                {
                    SearchResource<ProductEntity.ProductMedia> productMediaResource = new(restService, "product-media");
                    var searchResultProductMedia = productMediaResource.Search(oClientInfo, lShopID, new SearchRequestBody()
                    {
                        Filter = new()
                        {
                            new EqualsFilter<string>("productId",oProduct.Id)
                        }
                    });

                    List<ProductEntity.ProductMedia> currentProductMedias = searchResultProductMedia.Data;
                    List<ProductEntity.ProductMedia> addProductMediaMedia = oProduct.Media.Except(currentProductMedias).ToList();
                    List<ProductEntity.ProductMedia> removeProductMedia = currentProductMedias.Except(oProduct.Media).ToList();

                    if (removeProductMedia is not null && removeProductMedia.Count > 0)
                    {
                        ShopwareResource<ProductEntity.ProductMedia> productMediaRes = new(restService, "v3/product-media");
                        foreach (var media in removeProductMedia)
                        {
                            productMediaRes.Delete(oClientInfo, lShopID, media.Id);
                        }
                    }
                    oProduct.Media = addProductMediaMedia;
                }
                // Positions are assigned 0, 1, 2 and so on in list order, and the cover is the
                // entry with the lowest position. With three images, the cover is the first one,
                // at position 0.
                if (oProduct.Media != null && oProduct.Media.Count() > 0)
                {
                    int position = 0;
                    foreach (var media in oProduct.Media)
                    {
                        media.Position = position++;
                    }
                    oProduct.Cover = oProduct.Media.OrderBy(i => i.Position).First();
                }
            }
            //Initially set this to 0(Out of stock)
            //Only if stock-accounting is switched on will this value change
            oProduct.Stock = 0;
            bool bOutOfStock = false;
            // Convert.ToInt32 rounds to the nearest integer with ties to even, so 2.5 becomes 2
            // and 3.5 becomes 4. This differs from the truncation used for variants.
            if (bExportProductStocks && !bConfigurableProduct)
            {
                var stock = ShopConnectorProduct.gcGetProductAvailableStock(oClientInfo, lShopID, lProductID, 0, sProductStockWarehouse, lProductStockCalc, lNegStockConfig, sNegStockAttr, lNullStockConfig, sNullStockAttr, ref bOutOfStock);
                oProduct.Stock = Convert.ToInt32(stock, CultureInfo.InvariantCulture);
            }
            //attributes
            oFieldMapping = ShopConnectorTools.goGetProductFieldMapping(oClientInfo, lProductID, 0, lProductProfileID, false, false);
            oProduct = applyProductFieldAssignments(oClientInfo, oFieldMapping, oProduct, ref sExportWarnings);
            foreach (string sWarning in sExportWarnings)
            {
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, sWarning, null, lShopID, wfEnumEventLogEntryTypes.Warning);
            }

            parameter = new DynamicObject();
            parameter.set_Prop("lProductID", lProductID);
            parameter.set_Prop("lShopID", lShopID);
            parameter.set_Prop("lProductProfileID", lProductProfileID);
            parameter.set_Prop("oProduct", oProduct);
            parameter.set_Prop("oRestService", restService);

            // The ExportProduct event runs on the fully built entity just before sending. It uses
            // the same parameter layout and read-back as ExportProductPrices.
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorShopware", "ExportProduct", "", parameter);
            oProduct = (ProductEntity)parameter.get_oProp("oProduct");
            ProductEntity returnEntity;

            if (bIsUpdate)
            {
                returnEntity = resource.Update(oClientInfo, lShopID, oProduct);
            }
            else
            {
                if (bExportProductLangOnly) throw new Exception("Neuanlage des Produkts nicht möglich wenn nur Mehrsprachigkeit übergeben werden soll.");
                returnEntity = resource.Create(oClientInfo, lShopID, oProduct);
            }

            if (returnEntity != null)
            {
                if (bIsUpdate)
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, $"Artikel aktualisiert: ({oProduct.ProductNumber})", null, lShopID, wfEnumEventLogEntryTypes.Information);
                }
                else
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, $"Artikel angelegt: ({oProduct.ProductNumber})", null, lShopID, wfEnumEventLogEntryTypes.Information);
                }
                // Unlike a variant, the main product stores the returned Id as ShopProductID. That
                // ID is also the parent under which missing variants are attached below.
                sShopProductID = returnEntity.Id;

                oShopConnectorProduct.oMember.set_Prop("ShopProductID", sShopProductID);
                oShopConnectorProduct.oMember.set_Prop("ProductID", lProductID);
                oShopConnectorProduct.oMember.set_Prop("ShopID", lShopID);
                oShopConnectorProduct.oMember.set_Prop("SyncDate", DateTime.Now);
                if (bIsUpdate)
                {
                    if (!oShopConnectorProduct.bSave(oClientInfo))
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, $"Fehler beim Aktualisieren des Produkts in der Datenbank: ({oProduct.ProductNumber})", null, lShopID, wfEnumEventLogEntryTypes.Error);
                        throw new Exception("Fehler beim Aktualisieren des Produkts in der Datenbank.");
                    }
                }
                else
                {
                    if (!oShopConnectorProduct.bInsert(oClientInfo))
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, $"Fehler beim Anlegen des Produkts in der Datenbank: ({oProduct.ProductNumber})", null, lShopID, wfEnumEventLogEntryTypes.Error);
                        throw new Exception("Fehler beim Anlegen des Produkts in der Datenbank.");
                    }
                }

                //only main product has types Variants
                if (bConfigurableProduct)
                {
                    //sub-products
                    int stock = 0;
                    // Each variant's failure is caught and logged on its own. The finally block
                    // advances the recordset in every case, so one bad variant does not stop the
                    // others.
                    List<ProductEntity> exportedVariants = new();
                    Recordset rsVariants = DataMethods.grsGetDBRecordset(oClientInfo, "*", $"tdproductVariants ", $"ProductID = {lProductID} and IsExpired = 0 ", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    while (!rsVariants.EOF)
                    {
                        try
                        {
                            var variantEntity = VariantExport(oClientInfo, oProduct, lProductProfileID, lProductID, rsVariants.get_Item("VariantID").lValue);
                            // A variant skipped because updates are off comes back without an Id
                            // and is neither linked nor compared.
                            if (variantEntity.Id != null) exportedVariants.Add(variantEntity);
                            stock += variantEntity.Stock.GetValueOrDefault();
                        }
                        catch (Exception e)
                        {
                            ShopConnectorGeneral.CreateLogEntry(oClientInfo, "", e, lShopID, wfEnumEventLogEntryTypes.Error);
                        }
                        finally
                        {
                            rsVariants.MoveNext();
                        }
                    }

                    //after variants are exported, update the stock of the main product
                    oProduct.Stock = 0;
                    // With stock export on, the main product's stock is computed for variant 0,
                    // set on the entity, and sent with a separate UpdateStock call. A failure
                    // there is logged and variant linking still runs.
                    if (bExportProductStocks)
                    {
                        var stockValue = ShopConnectorProduct.gcGetProductAvailableStock(oClientInfo, lShopID, lProductID, 0, sProductStockWarehouse, lProductStockCalc, lNegStockConfig, sNegStockAttr, lNullStockConfig, sNullStockAttr, ref bOutOfStock);
                        oProduct.Stock = Convert.ToInt32(stockValue); ;
                        try
                        {
                            bool result = resource.UpdateStock(oClientInfo, lShopID, oProduct.Id, Convert.ToInt32(stockValue));
                        }
                        catch (Exception e)
                        {
                            ShopConnectorGeneral.CreateLogEntry(oClientInfo, $"Fehler bei der Aktualisierung des Lagerbestandes des Hauptartikels ({productNumber})", e, lShopID, wfEnumEventLogEntryTypes.Error);
                        }
                    }

                    //after setting main product, set the variants to be children
                    string exportErrors = string.Empty;
                    //existing variants
                    try
                    {
                        // The shop's current children are compared with the variants exported in
                        // this run by ID. Exported variants that are not yet children are
                        // collected as missing, and children not exported in this run go to
                        // DisableVariant.
                        List<ProductEntity> oVariants = resource.GetVariants(oClientInfo, lShopID, oProduct.Id);
                        //create list of variants that need to be created
                        List<ProductEntity> missing = new();
                        foreach (var oVariantProduct in exportedVariants)
                        {
                            if (!oVariants.Any(x => x.Id == oVariantProduct.Id))
                            {
                                missing.Add(oVariantProduct);
                            }
                        }
                        //disable old, that are not present anymore
                        foreach (var variant in oVariants)
                        {
                            // exportedVariants holds the entities returned by VariantExport, whose
                            // Id was set to the variant ID. Comparisons here therefore use those
                            // IDs.
                            if (!exportedVariants.Any(o => o.Id == variant.Id))
                            {
                                DisableVariant(oClientInfo, lProductProfileID, variant.Id);
                            }
                        }

                        // Each missing variant is attached under sShopProductID. A null result
                        // throws, which the catch below logs, and the remaining missing variants
                        // are then not linked.
                        foreach (var variant in missing)
                        {
                            if (resource.CreateChild(oClientInfo, lShopID, sShopProductID, variant) is null)
                            {
                                throw new Exception("Fehler bei der Verknüpfung von Konfigurierbaren Artikeln");
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, "", e, lShopID, wfEnumEventLogEntryTypes.Error);
                    }
                }
            }
            // The shop's returned entity is passed back, not oProduct.
            return returnEntity;
        }
        /// <summary>
        /// Prepares the Media-Entity for the assignment to a specific product.
        /// </summary>
        private List<ProductEntity.ProductMedia> moGetProductImages(ClientInfo oClientInfo, int lShopID, int lProductID, string sShopProductId, string sProductMediaFolderID)
        {
            // Wraps each uploaded media ID in a new product-media record with its own "N" GUID and
            // the target product ID. An empty media list yields an empty result.
            List<ProductEntity.ProductMedia> entities = new List<ProductEntity.ProductMedia>();

            List<MediaEntity> medias = moGetProductMedia(oClientInfo, lShopID, lProductID, sProductMediaFolderID);
            // moGetProductMedia returns an empty list for no images and null on error, which is
            // passed on, so the shop's images are kept.
            if (medias == null) return null;

            foreach (var entity in medias)
            {
                ProductEntity.ProductMedia media = new ProductEntity.ProductMedia();
                media.Id = Guid.NewGuid().ToString("N");
                media.MediaId = entity.Id;
                media.ProductId = sShopProductId;
                entities.Add(media);
            }
            return entities;
        }

        /// <summary>
        /// If UpdateBasicFieldsOnly is off or if no update takes place, use full product information.
        /// Otherwise only name, dimensions, weight, state & tax.
        /// </summary>
        private bool setProductProperties(ClientInfo oClientInfo, ref ProductEntity oProduct, int lProductID, int lVariantID, string sLanguage,
                                         int lShopID, string sDefaultWebsiteID, bool bExportProductLangOnly, bool bIsUpdate, bool bOnUpdateIgnoreWebsiteID, bool bUpdateBasicFieldsOnly)
        {
            // The bitwise & evaluates both flags. Basic-fields mode applies only to an update with
            // UpdateBasicFieldsOnly set, and in that mode the description and the language second
            // name and translations are left unchanged.
            bool bProductSync = false;
            if (bIsUpdate & bUpdateBasicFieldsOnly)
            {
                bProductSync = true;
            }

            string sTables = ShopConnectorTools.msGetProductTables();
            string sFields = ShopConnectorTools.msGetProductTableFields();

            string sWhere;
            string sVariantDesc = string.Empty;
            string sProductSecondName = string.Empty;
            Recordset oDataProduct;

            // The local language ID is translated to the shop's language value, which keys
            // Translations. A missing mapping throws before any product data is read.
            string shopLanguage = DataMethods.gsGetDBValue(oClientInfo, "ShopValue", "tdSCShopLanguages",
                                                $"ShopID={lShopID} AND LanguageID={sLanguage.gs2Sql()}", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (shopLanguage.bIsNullOrEmpty())
            {
                throw new Exception($"Es ist ein Fehler bei der Ermittlung des ShopValues die Sprache '{sLanguage}' aufgetreten.");
            }


            // Unit joins are LEFT JOINs, so a product without matching sales or base unit rows
            // still returns a row.
            sTables += " LEFT JOIN tdProductUnits pu ON p.SalesUnit=pu.Unit AND p.ProductID = pu.ProductID";
            sTables += " LEFT JOIN tdUnits su ON p.SalesUnit=su.UnitName ";
            sTables += " LEFT JOIN tdUnits bu ON p.BaseUnit=bu.UnitName ";

            sFields += ", p.ProductWidth, p.ProductLength, p.ProductHeight, p.EANNumber ";
            sFields += ", wp.WebDescription, mf.ManufacturerKey, mf.ManufacturerName, mf.Homepage AS ManufacturerHomepage, p.ManufacturerNumber ";
            sFields += ", su.UnitName AS SalesUnitName, su.UnitDesc AS SalesUnitDesc, pu.UnitConversion, bu.UnitName AS BaseUnitName, bu.UnitDesc AS BaseUnitDesc";

            // For a variant, its description is appended after a space, e.g. Name1 "Shirt" with
            // VariantDesc "Red" gives "Shirt Red". With variant 0 nothing is appended.
            if (lVariantID > 0)
            {
                sVariantDesc = " " + DataMethods.gsGetDBValue(oClientInfo, "VariantDesc", "tdProductVariants", $"VariantID={lVariantID}", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            }

            // Without a description row for this language, the base names and web description are
            // used. With one, the language row is inner-joined and its Name1 falls back to the
            // base Name1 through isNull.
            if (!ShopConnectorTools.mbProductDescLanguageEntryExist(oClientInfo, lProductID, sLanguage))
            {
                sWhere = DataTools.gsClauseAnd(string.Empty, $"wp.ProductID={lProductID}");

                oDataProduct = DataMethods.grsGetDBRecordset(oClientInfo,
                                                             sFields, sTables, sWhere, "", "",
                                                             PublicEnums.wfEnumDataSources.wfDataSourceData);
                // An empty result throws, which aborts the whole export in Export, because
                // setProductProperties is called outside any catch there.
                if (oDataProduct.EOF)
                    throw new Exception("Fehler beim Lesen der Produktdaten aus der Datenbank.");
                else
                {
                    oProduct.Name = oDataProduct.get_Item("pName1").sValue + sVariantDesc;
                    sProductSecondName = oDataProduct.get_Item("pName2").sValue + sVariantDesc;
                    if (!bProductSync) oProduct.Description = oDataProduct.get_Item("WebDescription").sValue;
                }
            }
            else // Produktbeschreibung über Spracheintrag
            {
                sTables += " INNER JOIN tdProductDesc pd ON p.ProductID=pd.ProductID ";
                sTables += " LEFT JOIN tdWebShopProductDirectNames dn ON pd.ProductID = dn.ProductID AND pd.Language = dn.LanguageID";

                sFields += ", isNull(pd.Name1,p.Name1) as pdName1, pd.Name2 AS pdName2, pd.DescriptionText AS pdDescText ";
                sFields += ", dn.DirectCallName, dn.MetaDescription AS MetaDescription, dn.MetaKeywords AS MetaKeywords, dn.PageTitle AS MetaTitle";
                sWhere = DataTools.gsClauseAnd(string.Empty, $"wp.ProductID={lProductID}");
                sWhere = DataTools.gsClauseAnd(sWhere, $"pd.Language={DataTools.gsStr2Sql(sLanguage)}");

                oDataProduct = DataMethods.grsGetDBRecordset(oClientInfo,
                                                             sFields, sTables, sWhere, "", "",
                                                             PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (oDataProduct.EOF)
                    throw new Exception("Fehler beim Lesen der Produktdaten aus der Datenbank.");
                else
                {
                    oProduct.Name = oDataProduct.get_Item("pdName1").sValue + sVariantDesc;
                    if (!bProductSync)
                    {
                        sProductSecondName = oDataProduct.get_Item("pdName2").sValue + sVariantDesc;
                        // An empty language second name falls back to the base pName2, without the
                        // variant suffix.
                        if (sProductSecondName == string.Empty) sProductSecondName = oDataProduct.get_Item("pName2").sValue;
                        // Translations are filled only when the entity already carries an entry
                        // for the shop language. Otherwise the language description and meta data
                        // are not set. Empty meta values are sent as null.
                        if(oProduct.Translations is not null && oProduct.Translations.ContainsKey(shopLanguage))
                        {
                            var translation = oProduct.Translations[shopLanguage];
                            translation.Description = oDataProduct.get_Item("pdDescText").sValue;
                            translation.MetaDescription = oDataProduct.get_Item("MetaDescription").Value.ToString().bIsNullOrEmpty() ? null : oDataProduct.get_Item("MetaDescription").Value.ToString();
                            translation.Keywords = oDataProduct.get_Item("MetaKeywords").Value.ToString().bIsNullOrEmpty() ? null : oDataProduct.get_Item("MetaKeywords").Value.ToString();
                            translation.MetaTitle = oDataProduct.get_Item("MetaTitle").Value.ToString().bIsNullOrEmpty() ? null : oDataProduct.get_Item("MetaTitle").Value.ToString();
                            oProduct.Translations[shopLanguage] = translation;
                        }
                    }
                }
            }

            // InActive = -1 marks the product inactive, and any other value makes it active.
            // Width, length and height are set only for non-empty values and parsed with the
            // invariant culture, so a stored "12.5" means 12.5.
            if (!bExportProductLangOnly)
            {
                oProduct.Weight = decimal.Parse(oDataProduct.get_Item("ProductWeight").sValue);
                if (!string.IsNullOrEmpty(oDataProduct.get_Item("ProductWidth").sValue))
                {
                    oProduct.Width = decimal.Parse(oDataProduct.get_Item("ProductWidth").sValue, CultureInfo.InvariantCulture);
                }
                if (!string.IsNullOrEmpty(oDataProduct.get_Item("ProductLength").sValue))
                {
                    oProduct.Length = decimal.Parse(oDataProduct.get_Item("ProductLength").sValue, CultureInfo.InvariantCulture);
                }
                if (!string.IsNullOrEmpty(oDataProduct.get_Item("ProductHeight").sValue))
                {
                    oProduct.Height = decimal.Parse(oDataProduct.get_Item("ProductHeight").sValue, CultureInfo.InvariantCulture);
                }
                if (oDataProduct.get_Item("InActive").lValue == -1)
                {
                    oProduct.Active = false;
                }
                else
                {
                    oProduct.Active = true;
                }

                string sWhereClause = DataTools.gsClauseAnd(string.Empty, $"ShopID={lShopID}");
                sWhereClause = DataTools.gsClauseAnd(sWhereClause, $"TaxID={oDataProduct.get_Item("Taxation").lValue}");
                // TaxId is the shop value mapped to the product's Taxation code for this shop. It
                // stays empty when no mapping row exists, which Export rejects.
                oProduct.TaxId = DataMethods.gsGetDBValue(oClientInfo, "ShopValue", "tdSCShopTaxProducts", sWhereClause, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
            return true;
        }

        /// <summary>
        /// Applies target-key-to-value pairs to the entity. Empty values are skipped, ATTR_ keys
        /// become custom fields, Weight is parsed directly, and other keys go to
        /// MappingHelper.moMapValue, which must return a ProductEntity. A failing field adds a
        /// message to sErrors and the loop continues, so the caller decides how to report it.
        /// </summary>
        private ProductEntity applyProductFieldAssignments(ClientInfo oClientInfo, Dictionary<string, string> oFields, ProductEntity oProduct, ref List<string> sErrors)
        {
            foreach (KeyValuePair<string, string> item in oFields)
            {
                string sValue = item.Value;
                string sKey = item.Key;
                try
                {
                    if (!string.IsNullOrEmpty(sValue))
                    {
                        if (!sKey.StartsWith("ATTR_"))
                        {
                            // Untermappings nicht unterstützt aktuell.
                            if (sKey.Contains('.'))
                            {
                                string[] asKeyParts = sKey.Split('.');
                                if (asKeyParts.Count() > 1)
                                {
                                    sErrors.Add("Fehler beim Mapping von '" + sKey + "'. Keine Unterobjekte erlaubt.");
                                    break;
                                }
                            }
                            else
                            {
                                switch (sKey)
                                {
                                    case "Weight":
                                        {
                                            // decimal.Parse here uses the current culture, so the
                                            // decimal separator depends on the running client.
                                            oProduct.Weight = decimal.Parse(sValue);
                                            break;
                                        }

                                    default:
                                        {
                                            // In this function all ProductAdapter specific mappings can be applied and overriden.
                                            object newMapping = MappingHelper.moMapValue(oProduct, sKey, sValue, ref sErrors);
                                            if (newMapping is not null && newMapping.GetType().Equals(oProduct.GetType()))
                                            {
                                                oProduct = (ProductEntity)newMapping;
                                            }
                                            else
                                            {
                                                //fallback
                                                throw new Exception("Kein Objekt aus Mapping zurückgegeben.");
                                            }
                                            break;
                                        }
                                }
                            }
                        }
                        else
                        {
                            // Named as in Shopware: customFields, custom_fields deprecated
                            string sCustomProp = sKey.Replace("ATTR_", string.Empty);
                            if (oProduct.CustomFields == null)
                            {
                                oProduct.CustomFields = new System.Dynamic.ExpandoObject();
                            }
                            ((IDictionary<string, object>)oProduct.CustomFields)[sCustomProp] = sValue;
                        }
                    }
                }
                catch (Exception e)
                {
                    sErrors.Add("Fehler beim Mapping des Feldes: '" + sKey + "' mit Wert '" + sValue + "'" + e.Message);
                }
            }
            return oProduct;
        }

        /// <summary>
        /// Converts the catalog ID array into IDOnly objects for the category assignment. With no
        /// catalogs it returns null instead of an empty list.
        /// </summary>
        protected List<IDOnly> moGetCategories(ClientInfo oClientInfo, int lShopID, int lProductID)
        {
            string[] sCatalog = oGetProductCatalogArray(oClientInfo, lShopID, lProductID);
            if (sCatalog.Count() < 1)
            {
                return null;
            }

            List<IDOnly> returnArray = new List<IDOnly>();
            for (int lScan = 0; lScan < sCatalog.Length; lScan++)
            {
                returnArray.Add(new IDOnly { id = sCatalog[lScan] });
            }

            return returnArray;
        }

        /// <summary>
        /// Fügt Shopzuordnungen hinzu - gibt die Kataloge aus die d Produkt in den Shops aktiv sind
        /// </summary>
        protected static string[] oGetProductCatalogArray(ClientInfo oClientInfo, int lShopID, int lProductID)
        {
            // Selects the shop catalog IDs of catalogs that belong to this shop and contain the
            // product. The array is sized by RecordCount and filled in row order, so two matching
            // catalogs give a two-element array.
            string sKatTables;
            string sKatFields;
            string sKatWhere;
            sKatTables = "tdSCCatalogs INNER JOIN tdProductCatalogProducts ON " +
                        " tdSCCatalogs.CatalogID=tdProductCatalogProducts.CatalogID ";
            sKatFields = "tdSCCatalogs.ShopCatalogID, tdProductCatalogProducts.ProductSortOrder ";
            sKatWhere = DataTools.gsClauseAnd(string.Empty, " tdProductCatalogProducts.ProductID=" + lProductID.ToString());
            sKatWhere = DataTools.gsClauseAnd(sKatWhere, " tdSCCatalogs.ShopID=" + lShopID.ToString());
            Recordset oKatRec = DataMethods.grsGetDBRecordset(oClientInfo, sKatFields, sKatTables, sKatWhere, "", "",
                                                             PublicEnums.wfEnumDataSources.wfDataSourceData);
            string[] sLongCatsRecords = new string[oKatRec.RecordCount];

            int lScan = 0;
            while (!oKatRec.EOF)
            {
                sLongCatsRecords[lScan] = oKatRec.get_Item("ShopCatalogID").sValue;
                lScan += 1;
                oKatRec.MoveNext();
            }

            return sLongCatsRecords;
        }

        /// <summary>
        /// Get the product images and returns a list of MediaEntities
        /// </summary>
        protected List<MediaEntity> moGetProductMedia(ClientInfo oClientInfo, int lShopID, int lProductID, string sProductMediaFolderID)
        {
            // For each non-private product document, in PosID order, this creates a media entry in
            // the given folder, uploads the binary data to it and collects the ID. Any exception
            // writes a translated system event and returns null. IDs already collected are then
            // discarded, while media uploaded so far stay in the shop.
            List<MediaEntity> entities;
            try
            {
                entities = null;

                string tables = " tdDocuments doc  INNER JOIN tdWebShopProductDocuments pd ON doc.DocumentID = pd.DocumentID ";
                string fields = " pd.Master, pd.Detail,  doc.DocumentID, doc.DocumentType,doc.DocumentPath, doc.DocumentDesc, doc.DocumentTypeDesc ";

                string where = DataTools.gsClauseAnd(string.Empty, $"pd.ProductID={lProductID}");
                where = DataTools.gsClauseAnd(where, $"(PrivateDocID = 0 or PrivateDocID is null)");

                Recordset productImages = DataMethods.grsGetDBRecordset(oClientInfo,
                                                               fields, tables, where, "", "pd.PosID",
                                                             PublicEnums.wfEnumDataSources.wfDataSourceData);
                // No documents yields an empty list, which callers tell apart from the null error
                // result.
                if (productImages.EOF) return new List<MediaEntity>();

                entities = new List<MediaEntity>();
                while (!productImages.EOF)
                {
                    //Set the actual picture of the product
                    byte[] binaryData = DocumentTools.galGetDocumentBinaryData(oClientInfo, productImages.get_Item("DocumentID").lValue);
                    string mediaId = Guid.NewGuid().ToString("N");
                    string mediaFileExtension = System.IO.Path.GetExtension(productImages.get_Item("DocumentPath").sValue);
                    string mediaFileName = productImages.get_Item("DocumentDesc").sValue;

                    MediaResource mediaResource = new MediaResource(restService);
                    MediaEntity newMediaEntity = mediaResource.Create(oClientInfo, lShopID, new MediaEntity() { Id = mediaId, MediaFolderId = sProductMediaFolderID });
                    IRestResponse uploadResponse = mediaResource.Upload(oClientInfo, lShopID, mediaId, mediaFileName, mediaFileExtension, binaryData);
                    if (!uploadResponse.IsSuccessful)
                    {
                        var responseContent = JsonConvert.DeserializeObject<ErrorResponse>(uploadResponse.Content);
                        // When the shop reports a duplicate file name, the existing media with
                        // that name is looked up and the file is uploaded to it instead. If that
                        // upload fails with an error, the method throws. Otherwise the freshly
                        // created empty media is deleted and the existing ID is used.
                        if (responseContent.errors?.Any((e) => e.Code == "CONTENT__MEDIA_DUPLICATED_FILE_NAME") == true)
                        {
                            var error = responseContent.errors?.Find(e => e.Code == "CONTENT__MEDIA_DUPLICATED_FILE_NAME");
                            string mediaIDByFilename = mediaResource.GetMediaIdByFilename(oClientInfo, lShopID, mediaFileName, mediaFileExtension);
                            uploadResponse = mediaResource.Upload(oClientInfo, lShopID, mediaIDByFilename, mediaFileName, mediaFileExtension, binaryData);
                            if (!uploadResponse.IsSuccessful)
                            {
                                responseContent = JsonConvert.DeserializeObject<ErrorResponse>(uploadResponse.Content);
                                var err = responseContent.errors?.FirstOrDefault();
                                if (err != null)
                                {
                                    throw new Exception($"{err.Status} {err.Title} {err.Description}");
                                }
                            }
                            mediaResource.Delete(oClientInfo, lShopID, mediaId);
                            mediaId = mediaIDByFilename;
                        }
                    }
                    // The returned ID is the new mediaId, or the existing media's ID after the
                    // duplicate branch has deleted the new entry.
                    MediaEntity entity = new MediaEntity()
                    {
                        Id = mediaId,
                    };
                    entities.Add(entity);
                    productImages.MoveNext();
                }

            }
            catch (Exception e)
            {
                string sMessage = $"{Dictionary.gsTranslate(oClientInfo, "Fehler beim hinzufügen eines Artikelbildes")}: {e.Message}";
                oClientInfo.LogSysEvent(sMessage);
                return null;
            }
            return entities;
        }

        /// <summary>
        /// Sends relation types 1 and 2 for the products of a catalog, optionally with its
        /// subcatalogs, as cross-selling groups named after the translated relation type. Rows
        /// whose main or linked product has no local shop link fail on their own and are logged as
        /// warnings. Counters are stored as client values, and the result is false if any row
        /// failed.
        /// </summary>
        public bool ExportProductLinks(ClientInfo oClientInfo, int lShopID, int lProductProfileID, int lProductCatalogID, bool bTransferSubCatalogs)
        {
            string sShopProductID;
            string sShopLinkedProductID;
            string sProductNumberParent;
            string sProductNumberChild;
            int lProductIDNumber;
            int lRelationTypeSubMerch;
            string sQuantity;
            int lCounterOK = 0;
            int lCounterError = 0;
            int lCounterAdded = 0;
            int lMainShopProduct = 0;
            bool bErrorExist = false;

            var catalogTree = DataMethods.gsGetDBValue(oClientInfo, "CatalogTree", "tdProductCatalogs",
                                                   $"CatalogID={lProductCatalogID}", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            string sWhere;
            if (bTransferSubCatalogs)
            {
                // Subcatalogs are selected by a string range on the tree value. Every CatalogTree
                // at least the catalog's own and below the next position built by
                // gsBuildNextPositionCatalogTree is included.
                string sNextPositionCatalogTree = ShopConnectorCatalogFunctions.gsBuildNextPositionCatalogTree(catalogTree);
                sWhere = DataTools.gsClauseAnd(string.Empty, $"CatalogTree>={DataTools.gsStr2Sql(catalogTree)}");
                sWhere = DataTools.gsClauseAnd(sWhere, $"CatalogTree<{DataTools.gsStr2Sql(sNextPositionCatalogTree)}");
            }
            else
            {
                // Without subcatalogs the tree must match exactly, and a null SQL literal turns
                // into IS NULL.
                sWhere = DataTools.gsClauseAnd(string.Empty, $"CatalogTree{(DataTools.gsStr2Sql(catalogTree) is null ? " IS NULL " : $" = {DataTools.gsStr2Sql(catalogTree)}")}");
            }

            // Only relations whose SubProductID appears in tdSCProducts are read, and DISTINCT
            // removes duplicate rows created by the joins.
            string sTables = " tdWebShopProducts wsprod INNER JOIN tdProductCatalogProducts catprod ON catprod.ProductID = wsprod.ProductID " +
                                " INNER JOIN tdProductCatalogs cat ON cat.CatalogID = catprod.CatalogID " +
                                " INNER JOIN tdProductProducts pp ON wsprod.ProductID = pp.MainProductID AND RelationType IN (1,2) " +
                                 " AND SubProductID IN (SELECT ProductID FROM tdSCProducts)" +
                                " INNER JOIN tdProducts p ON wsprod.ProductID = p.ProductID" +
                                " INNER JOIN tdProducts p2 ON pp.SubProductID = p2.ProductID";

            string sFields = " DISTINCT wsprod.ProductID, pp.MainProductID, pp.Quantity, pp.SubProductID, pp.RelationType, pp.Quantity, p.ProductNumber As MainProductNumber, p2.ProductNumber AS SubProductNumber";

            Recordset rsLinkedProducts = DataMethods.grsGetDBRecordset(oClientInfo,
                                                                        sFields, sTables, sWhere, "", "wsprod.ProductID",
                                                                        PublicEnums.wfEnumDataSources.wfDataSourceData);

            while (!rsLinkedProducts.EOF)
            {
                lMainShopProduct = rsLinkedProducts.get_Item("MainProductID").lValue;
                lProductIDNumber = rsLinkedProducts.get_Item("SubProductID").lValue;
                sProductNumberParent = rsLinkedProducts.get_Item("MainProductNumber").sValue;
                sProductNumberChild = rsLinkedProducts.get_Item("SubProductNumber").sValue;
                sQuantity = rsLinkedProducts.get_Item("Quantity").sValue;
                try
                {
                    //Hauptartikel Pflichtfeld
                    var oShopConnectorProduct = new ShopConnectorProduct();
                    if (!oShopConnectorProduct.bLoad(oClientInfo, lShopID, lMainShopProduct, 0))
                    {
                        throw new Exception(Dictionary.gsTranslate(oClientInfo, "Hauptartikel ist nicht noch nicht übertragen worden."));
                    }
                    sShopProductID = oShopConnectorProduct.oMember.get_sProp("ShopProductID", "");

                    var oShopConnectorProductSub = new ShopConnectorProduct();
                    if (!oShopConnectorProductSub.bLoad(oClientInfo, lShopID, lProductIDNumber, 0))
                    {
                        throw new Exception(Dictionary.gsTranslate(oClientInfo, "Zusatzartikel ist nicht noch nicht übertragen worden."));
                    }
                    sShopLinkedProductID = oShopConnectorProductSub.oMember.get_sProp("ShopProductID", "");


                    var oShopConnectorConfig = new ShopConnectorConfig();
                    // A configuration load failure returns false at once, so the remaining rows
                    // are not processed and no counters are stored.
                    if (!oShopConnectorConfig.bLoad(oClientInfo, lShopID))
                    {
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der ShopConfiguration"));
                        return false;
                    }

                    var oProduct = resource.GetCrossSellingProducts(oClientInfo, lShopID, sShopProductID);
                    lRelationTypeSubMerch = rsLinkedProducts.get_Item("RelationType").lValue;
                    string relationName = string.Empty;
                    switch (lRelationTypeSubMerch)
                    {
                        case 1:
                            relationName = Dictionary.gsTranslate(oClientInfo, "Zusatzartikel");
                            break;

                        case 2:
                            relationName = Dictionary.gsTranslate(oClientInfo, "Alternativartikel");
                            break;

                        default:
                            break;
                    }
                    var crossSellingResource = new ShopwareResource<CrossSelling>(restService, $"product/{sShopProductID}/{CrossSelling.apiPath}");
                    CrossSelling crossSelling = null;
                    // Each relation type maps to one cross-selling group per product. A group with
                    // the same name is reused; otherwise one is created as an active product list
                    // sorted by price ascending. Single throws if two groups share a name, and
                    // that row is then counted as an error.
                    if (oProduct.CrossSellings is null || !oProduct.CrossSellings.Any(x => x.Name == relationName))
                    {
                        crossSelling = new CrossSelling(Guid.NewGuid().ToString("N"), relationName, 1, true, "productList", "price", "ASC");
                        crossSelling = crossSellingResource.Create(oClientInfo, lShopID, crossSelling);
                    }
                    else
                        crossSelling = oProduct.CrossSellings.Single(x => x.Name == relationName);

                    if (crossSelling.AssignedProducts is null)
                    {
                        crossSelling.AssignedProducts = new List<CrossSelling.AssignedProduct>();
                    }
                    // A product already in the group is not added again. A new one is appended at
                    // count + 1, e.g. after two assigned products it gets position 3, and the
                    // whole group is sent as an update.
                    if (!crossSelling.AssignedProducts.Any(x => x.ProductId == sShopLinkedProductID))
                    {
                        int position = crossSelling.AssignedProducts.Count() + 1;
                        crossSelling.AssignedProducts.Add(new CrossSelling.AssignedProduct(Guid.NewGuid().ToString("N"), crossSelling.Id, sShopLinkedProductID, position));
                        var assigProduct = crossSellingResource.Update(oClientInfo,
                                                                       lShopID,
                                                                       crossSelling);
                        lCounterAdded += 1;
                    }
                }
                catch (Exception e)
                {
                    //hier darf nicht abgebrochen werden, da es noch zu viele Produkte gibt, die keinen Shop-Eintrag haben.
                    lCounterError += 1;
                    bErrorExist = true;
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, $"Artikelverbindung konnte nicht übermittelt werden: Hautpartikel: {sProductNumberParent} Zusatzartikel: {sProductNumberChild}", e, lShopID, wfEnumEventLogEntryTypes.Warning);
                }

                // lCounterOK is incremented for every row, including rows that ended in the catch.
                lCounterOK += 1;
                rsLinkedProducts.MoveNext();
            }

            ClientValues.gbSetClientValue(oClientInfo, "ShopConnectorProductExport_AdditionalProductsOK", lCounterOK);
            ClientValues.gbSetClientValue(oClientInfo, "ShopConnectorProductExport_AdditionalProductsError", lCounterError);
            ClientValues.gbSetClientValue(oClientInfo, "ShopConnectorProductExport_AdditionalProductsCount", lCounterAdded);
            return !bErrorExist;
        }

        /// <summary>
        /// Calls the full overload with price type 0, so the stored price comes back without any
        /// tax adjustment.
        /// </summary>
        protected decimal moGetBasePrice(ClientInfo oClientInfo, int lShopID, int lProductID, int lVariantID, int lPriceListID)
        {
            return moGetBasePrice(oClientInfo, lShopID, lProductID, lVariantID, lPriceListID, 0);
        }

        /// <summary>
        /// Reads the Quantity=0 row for product, variant and price list. Price type 0 returns the
        /// stored price unchanged, and any other type subtracts the tax computed for the product's
        /// buyer tax key at the booking date. No row returns 0, which both export methods treat as
        /// a missing price.
        /// </summary>
        protected decimal moGetBasePrice(ClientInfo oClientInfo, int lShopID, int lProductID, int lVariantID, int lPriceListID, int lPriceType)
        {
            string sTables = " tdPriceListProducts INNER JOIN tdPriceLists " +
                            " ON tdPriceListProducts.PriceListID=tdPriceLists.PriceListID ";

            string sFields = " Quantity, Price ";

            string sWhere = DataTools.gsClauseAnd(string.Empty, "tdPriceListProducts.ProductID=" + lProductID.ToString());
            sWhere = DataTools.gsClauseAnd(sWhere, "tdPriceListProducts.PriceListID=" + lPriceListID.ToString());
            sWhere = DataTools.gsClauseAnd(sWhere, "tdPriceListProducts.VariantID=" + lVariantID.ToString());
            sWhere = DataTools.gsClauseAnd(sWhere, "tdPriceListProducts.Quantity=0");

            Recordset oRec = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sWhere, "", "Quantity",
                                                           PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (!oRec.EOF)
            {
                decimal dPrice = oRec.get_Item("Price").cValue;
                if (lPriceType == 0)//Brutto
                {
                    return dPrice;
                }
                else//Netto
                {
                    int lTaxGroup = Tax.glGetTaxGroup(oClientInfo, true, lProductID, (int)PublicEnums.wfEnumCustomerType.wfCtBuyer, "", -1);
                    int lTaxKey = Tax.glGetTaxKey(oClientInfo, lTaxGroup, "", oClientInfo.oClientProperties.dtBookingDate);
                    return dPrice = dPrice - Tax.gcGetTaxValue2(oClientInfo, lTaxKey, dPrice, false);
                }
            }
            else
            {
                return 0;
            }
        }

        /// <summary>
        /// Looks up the product number and logs it as the SKU; for a variant it builds
        /// ProductID-VariantID instead. The available stock is computed and truncated to an int.
        /// The shop is called only when the calculation sets bOutOfStock, and then with the product
        /// number; otherwise the method returns true without contacting the shop.
        /// </summary>
        public bool UpdateStock(ClientInfo oClientInfo, int lProductID, int lVariantID, int lShopID,
                                string sProductStockWarehouse, int lProductStockCalc,
                                int lNegStockConfig, string sNegStockAttr, int lNullStockConfig, string sNullStockAttr, bool bOverrideStockBackorder)
        {
            string productNumber = string.Empty;
            string shopProductId = string.Empty;

            if (lVariantID == 0)
            {
                productNumber = DataMethods.gsGetDBValue(oClientInfo, "ProductNumber", "tdProducts",
                                                         "ProductID=" + lProductID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                shopProductId = DataMethods.gsGetDBValue(oClientInfo, "ShopProductID", "tdSCProducts",
                                                                        "ProductID=" + lProductID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
            else
            {
                productNumber = lProductID.ToString() + "-" + lVariantID.ToString();
                shopProductId = DataMethods.gsGetDBValue(oClientInfo, "ShopVariantID", "tdSCProducts",
                                                                        "ProductID=" + lProductID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
            ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Update SKU: " + productNumber, null, lShopID, wfEnumEventLogEntryTypes.Information);

            bool bOutOfStock = false;
            int lAvailableStock = Decimal.ToInt32(ShopConnectorProduct.gcGetProductAvailableStock(oClientInfo, lShopID, lProductID, lVariantID, sProductStockWarehouse,
                                                lProductStockCalc, lNegStockConfig, sNegStockAttr, lNullStockConfig, sNullStockAttr, ref bOutOfStock));

            if (bOutOfStock)
            {
                return resource.UpdateStock(oClientInfo, lShopID, productNumber, lAvailableStock);
            }
            return true;
        }

        /// <summary>
        /// Deletes the shop product by the entity's Id and passes on the resource's result. It does
        /// not touch the local link row.
        /// </summary>
        public bool Delete(ClientInfo oClientInfo, int lShopID, ProductEntity entity)
        {
            return resource.Delete(oClientInfo, lShopID, entity.Id);
        }


        /// <summary>
        /// Preisstruktur Staffelpreise aufbauen
        /// returns: List of ProductEntity.AdvancedPrice
        /// https://github.com/shopware/shopware/blob/trunk/src/Core/Checkout/Cart/Price/Struct/PriceDefinition.php
        /// https://github.com/shopware/shopware/blob/trunk/src/Core/Content/Product/Aggregate/ProductPrice/ProductPriceDefinition.php
        /// https://shopware.stoplight.io/docs/admin-api/9d6df3e3e18b6-product-price
        /// </summary>
        protected List<ProductEntity.AdvancedPrice> moGetTierPrices(ClientInfo oClientInfo, int lShopID, int lProductID, int lVariantID, int lPriceListID, string sDefaultPriceRuleId)
        {
            // Builds one advanced price per price-list row, all bound to the given rule ID and the
            // shop's default currency. If rows exist, an empty rule ID throws. With no rows, an
            // empty list is returned even when the rule ID is empty.
            string sCurrency = DataMethods.gsGetDBValue(oClientInfo, "ShopValue", "tdSCShopCurrencies", $"ShopID = {lShopID} AND ShopDefaultCurrency = -1", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            int lPriceListType = DataMethods.glGetDBValue(oClientInfo, "PriceType", "tdPricelists",
                                                     $"PriceListID={lPriceListID}", 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            var taxGroup = Tax.glGetTaxGroup(oClientInfo, true, lProductID, (int)PublicEnums.wfEnumCustomerType.wfCtBuyer, "", -1);
            var taxKey = Tax.glGetTaxKey(oClientInfo, taxGroup, "", oClientInfo.oClientProperties.dtBookingDate);
            Recordset oRecPriceListDefinition = ShopConnectorTools.grsGetProductPrices(oClientInfo, lProductID, lVariantID, lPriceListID, false);
            List<ProductEntity.AdvancedPrice> advancedPrices = new List<ProductEntity.AdvancedPrice>();
            if (!oRecPriceListDefinition.EOF)
            {
                if (string.IsNullOrEmpty(sDefaultPriceRuleId)) throw new Exception("Standard Preisregel ID (DefaultPriceRuleId) nicht gesetzt. Ohne diese keine Staffelpreise möglich.");
                while (!oRecPriceListDefinition.EOF)
                {
                    decimal dQuantityStart = oRecPriceListDefinition.get_Item("Quantity").cValue;
                    decimal dPrice = oRecPriceListDefinition.get_Item("Price").cValue;
                    // Netto
                    if (lPriceListType != 0)
                    {
                        // Price lists of type other than 0 have their tax removed first, as in
                        // moGetBasePrice, so net always holds the price without tax.
                        dPrice = dPrice - Tax.gcGetTaxValue2(oClientInfo, taxKey, dPrice, false);
                    }
                    // Brutto
                    decimal dPriceGross = dPrice + Tax.gcGetTaxValue2(oClientInfo, taxKey, dPrice, true);

                    ProductEntity.AdvancedPrice ap = new ProductEntity.AdvancedPrice();
                    var price = new ProductEntity.Price()
                    {
                        net = dPrice,
                        currencyId = sCurrency,
                        gross = dPriceGross,
                        linked = true,
                    };

                    // QuantityStart is floored to an int, e.g. a stored start quantity of 2.7
                    // becomes 2 and 10 stays 10.
                    ap = new ProductEntity.AdvancedPrice()
                    {
                        RuleId = sDefaultPriceRuleId,
                        QuantityStart = decimal.ToInt32(decimal.Floor(dQuantityStart))
                    };
                    // Add is called on ap.Price without creating the list here, so the list comes
                    // from AdvancedPrice itself.
                    ap.Price.Add(price);
                    advancedPrices.Add(ap);
                    oRecPriceListDefinition.MoveNext();
                }
                oRecPriceListDefinition.Close();
            }
            return advancedPrices;
        }
    }
}
