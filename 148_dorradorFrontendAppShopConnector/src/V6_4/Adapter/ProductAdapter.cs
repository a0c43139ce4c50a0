/*
 * Exports products and their variants from the local database to a Shopware 6.4 shop through the
 * REST resources, and keeps the local mapping rows (ShopConnectorProduct) that tie a local
 * product/variant to its shop IDs. Export loads the shop configuration and profile settings,
 * builds a ProductEntity (properties, visibility, net/gross price, tier prices, categories, media,
 * stock, field mappings), lets event handlers change it, then creates or updates it in the shop.
 * When the product has active variants, Export calls VariantExport for each one, rebuilds the
 * configurator settings from their option IDs and deletes shop variants that were not exported.
 * Helper methods read prices, tier prices, catalogs and images, and upload each image to the
 * shop's media endpoint. ExportProductLinks pushes cross-selling relations between products that
 * are already mapped, UpdateStock pushes only a stock value, and Delete/DisableVariant remove
 * products from the shop.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.FrontendApp.ShopConnector;
using System.Globalization;
using dorrador.Sys.Main;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Service;
using dorrador.FrontendApp.ShopConnectorShopware.V6_4.Resource;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Search;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Product;
using Newtonsoft.Json;
using RestSharp;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Response;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Resource;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Helper;
using dorrador.FrontendApp.ShopConnectorShopware.V6_4.Response;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Media;
using dorrador.Sys.Document;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Helper;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Search.Filter;

namespace dorrador.FrontendApp.ShopConnectorShopware.V6_4.Adapter
{
    /// <summary>
    /// Adapter between local product data and the Shopware 6.4 product API. Every public method
    /// takes the ClientInfo for database access and logging, and resolves or receives the local
    /// shop ID that the REST calls need.
    /// </summary>
    public class ProductAdapter
    {
        #region Variables
        /// <summary>
        /// Product-level REST calls (create, update, delete, get by number, variants, prices,
        /// stock, configurator settings) all go through this resource, which is built on the same
        /// RestService as restService.
        /// </summary>
        protected ProductResource resource;
        /// <summary>
        /// Kept so the adapter can build further resources on the same connection (search, media,
        /// product-media, cross-selling) and pass the connection to event handlers through the
        /// event arguments.
        /// </summary>
        protected RestService restService;
        #endregion

        #region Constructor
        /// <summary>
        /// Both fields share the single RestService passed in, so every request made by this
        /// adapter uses the same connection and authentication.
        /// </summary>
        public ProductAdapter(RestService restClient)
        {
            resource = new ProductResource(restClient);
            restService = restClient;
        }
        /// <summary>
        /// Gives callers direct access to the underlying product resource for calls that the
        /// adapter does not wrap.
        /// </summary>
        public ProductResource ProductResource
        {
            get
            {
                return resource;
            }
        }
        #endregion

        #region Methods (public)

        /// <summary>
        /// Resolves the shop from the product profile and deletes the shop entity with the given
        /// shop ID. On success it also looks up the local mapping row by that shop ID and writes
        /// log entries; the mapping row itself is not removed here. The method returns true
        /// whatever the delete call reports, and exceptions from the resource are not caught.
        /// </summary>
        public bool DisableVariant(ClientInfo oClientInfo, int lProductProfileID, string sShopProductID)
        {
            // The default 0 is returned when the profile row does not exist, and the later calls
            // then run against shop ID 0.
            int lShopID = DataMethods.glGetDBValue(oClientInfo, "ShopID", "tdSCProductProfiles", "ProductProfileID=" + lProductProfileID.ToString(), 0,     PublicEnums.wfEnumDataSources.wfDataSourceData);

            bool variantResult = resource.Delete(oClientInfo, lShopID, sShopProductID);
            if (variantResult)
            {
                ShopConnectorProduct oShopConnectorProduct = new ShopConnectorProduct ( );
                // A missing mapping row means the variant existed only in the shop, which is
                // logged as information; execution continues either way.
                if (!oShopConnectorProduct.bLoad(oClientInfo, lShopID, sShopProductID))
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Variante nur im Shop angelegt: ("  + sShopProductID + ")", null, lShopID, dorrador.Sys.Tools.wfEnumEventLogEntryTypes.Information);
                }

                string sProductNr = oShopConnectorProduct.oMember.get_sProp("ShopProductID"); ;

                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Variante deaktiviert: (" + sShopProductID + ")", null, lShopID, dorrador.Sys.Tools.wfEnumEventLogEntryTypes.Information);
            }

            return true;
        }
        /// <summary>
        /// Exports one variant as a child of the shop product sShopParentId and returns the entity
        /// that was sent. It returns null when the configuration cannot be loaded or when any
        /// variant option cannot be resolved to a shop option ID. When the variant is already
        /// mapped but updates are disabled, it returns an entity with a null Id and sends nothing.
        /// Errors from the price lookup, from a failed database insert and from language-only mode
        /// throw, and Export catches them per variant.
        /// </summary>
        public ProductEntity VariantExport(ClientInfo oClientInfo, ProductEntity entity, int lProductProfileID, int lProductID, int lVariantID, string sShopParentId)
        {
            // The field mapping is resolved for this specific variant because lVariantID is
            // passed, so profile mappings can yield values that differ from the parent's.
            Dictionary<string, string> oFields = dorrador.FrontendApp.ShopConnector.ShopConnectorTools.goGetProductFieldMapping(oClientInfo, lProductID, lVariantID, lProductProfileID);
            bool bIsUpdate = false;

            ProductEntity oProduct = null;

            // The shop is derived from the product profile; the returned value is 0 when the
            // profile is unknown.
            int lShopID = DataMethods.glGetDBValue(oClientInfo, "ShopID", "tdSCProductProfiles", "ProductProfileID=" + lProductProfileID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            ShopConnectorConfig oShopConnectorConfig = new ShopConnectorConfig( );
            // On a configuration load failure the error goes both to oClientInfo.oErrors and to
            // the log, and null is returned; Export treats a null variant result as not exported.
            if (!oShopConnectorConfig.bLoad(oClientInfo, lShopID))
            {
                oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der ShopConfiguration"));
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Laden der ShopConfiguration", null, lShopID, dorrador.Sys.Tools.wfEnumEventLogEntryTypes.Error);
                return null;
            }

            // shopspezifische config laden
            ShopConnectorConfigProperties oShopConnectorConfigProperties = new ShopConnectorConfigProperties( );
            // The shop-specific property set is also required; without it the variant is not
            // exported.
            if (!oShopConnectorConfigProperties.bLoad(oClientInfo, lShopID))
            {
                oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der shopspezifischen Configuration"));
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Laden der shopspezifischen Configuration", null, lShopID, dorrador.Sys.Tools.wfEnumEventLogEntryTypes.Error);
                return null;
            }

            // ProductProfileProperties laden
            ShopConnectorProductProfileProperties oShopConnectorProductProfileProperties = new ShopConnectorProductProfileProperties( );
            oShopConnectorProductProfileProperties.bLoad(oClientInfo, lProductProfileID);

            // ProductProfile laden
            ShopConnectorProductProfile oShopConnectorProductProfile = new ShopConnectorProductProfile ( );
            oShopConnectorProductProfile.bLoad(oClientInfo, lProductProfileID);

            // einstellungen der MapProfile laden, Translations
            bool bOnUpdateIgnoreWebsiteID = oShopConnectorProductProfileProperties.oMember.get_bProp("OnUpdateIgnoreWebsiteID", false);
            string sDefaultWebsiteID = oShopConnectorProductProfileProperties.oMember.get_sProp("DefaultPriceRuleId");
            // Only the value "Default" enables adopting an unmapped variant that already exists in
            // the shop under the same SKU; any other value always creates a new shop variant.
            string sProductVariantAssignmentField = oShopConnectorConfig.oMember.get_sProp("ProductVariantAssignmentField");
            // The division is passed on to the stock calculation, so stock is computed in the
            // scope of the configured division.
            int lDivisionID = oShopConnectorConfig.oMember.get_lProp("DivisionID");

            int lWebsiteID = oShopConnectorConfigProperties.oMember.get_lProp("WebsiteID", 0);
            bool bOverrideStockBackorderOnLowStock = oShopConnectorConfigProperties.oMember.get_bProp("OverrideStockBackorderOnLowStock", false);

            // When false, an already mapped variant is not sent again (see the early return
            // below); new variants are still created.
            bool bUpdateData = oShopConnectorProductProfile.oMember.get_bProp("UpdateExistingProducts", false);
            bool bTransferImages = oShopConnectorProductProfile.oMember.get_bProp("ExportProductImages", false);
            bool bTransferAdditionalProducts = oShopConnectorProductProfile.oMember.get_bProp("ExportAdditionalProducts", false);
            bool bTransferProductStock = oShopConnectorProductProfile.oMember.get_bProp("ExportProductStocks", false);
            string sProductStockWarehouse = oShopConnectorProductProfile.oMember.get_sProp("ProductStockWarehouseID", "");
            int lProductPriceListID = oShopConnectorProductProfile.oMember.get_lProp("PriceListID", 0);
            // PriceType of the profile's price list: 0 means the list holds net prices; any other
            // value makes moGetBasePrice remove tax first. A list ID that does not exist yields 0.
            int lPriceType = DataMethods.glGetDBValue(oClientInfo, "PriceType", "tdPricelists", "PriceListID=" + lProductPriceListID.ToString(), 0,PublicEnums.wfEnumDataSources.wfDataSourceData);
            int lProductStockCalc = oShopConnectorProductProfile.oMember.get_lProp("ProductStockCalc", 0);
            bool bExportProductLangOnly = oShopConnectorProductProfile.oMember.get_bProp("ExportProductLangOnly", false);
            int lNegativeProductStockConfig = oShopConnectorProductProfile.oMember.get_lProp("NegativeProductStockConfig", 0);
            string sNegativeProductStockAttribute = oShopConnectorProductProfile.oMember.get_sProp("NegativeProductStockAttribute", "");
            int lNullProductStockConfig = oShopConnectorProductProfile.oMember.get_lProp("NullProductStockConfig", 0);
            string sNullProductStockAttribute = oShopConnectorProductProfile.oMember.get_sProp("NullProductStockAttribute", "");
            bool bUpdateBasicFieldsOnly = oShopConnectorProductProfile.oMember.get_bProp("UpdateBasicFieldsOnly", false);
            string sLanguage = string.Empty;
            // The profile's LanguageID wins; if it is empty, the shop's default language (the row
            // with ShopDefaultLanguage = -1) is used instead.
            if (oShopConnectorProductProfile.oMember.get_sProp("LanguageID").Length > 0)
            {
                sLanguage = oShopConnectorProductProfile.oMember.get_sProp("LanguageID");
            }
            else
            {
                sLanguage = DataMethods.gsGetDBValue(oClientInfo, "LanguageID", "tdSCShopLanguages", "ShopID=" + lShopID.ToString() + " AND ShopDefaultLanguage = -1", "",
                        PublicEnums.wfEnumDataSources.wfDataSourceData);
            }

            int iProductStandardAttributeSetID = oShopConnectorConfigProperties.oMember.get_lProp("PruductExportStandardAttributeSetID");

            // The parent's product number is the base of the variant SKU; a missing product gives
            // "".
            string sProductNumber = DataMethods.gsGetDBValue(oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + lProductID.ToString(), "",
                        PublicEnums.wfEnumDataSources.wfDataSourceData);
            // The variant SKU is the product number, a dot and the local variant ID, e.g. product
            // "4711" with variant 3 gives "4711.3". It is both the lookup key for adoption and the
            // ProductNumber sent to the shop, so the two always agree.
            string sVariantProductNumber = sProductNumber + "." + lVariantID.ToString();        

            ShopConnectorProduct oShopConnectorProduct = new ShopConnectorProduct ( );
            // No mapping row exists for (shop, product, variant). The only recovery is the SKU
            // lookup below; otherwise the variant is treated as new.
            if (!oShopConnectorProduct.bLoad(oClientInfo, lShopID, lProductID, lVariantID))
            {
                if (sProductVariantAssignmentField.Equals("Default"))
                {
                    // Testen, ob Artikel vorhanden
                    ProductEntity oDownLoadedProduct = null;
    
                    // A lookup failure, such as the SKU not existing in the shop, is only logged,
                    // and the variant then gets a fresh ID and is created.
                    try
                    {
                        oDownLoadedProduct = resource.GetByNumber(oClientInfo, lShopID, sVariantProductNumber);
                    }
                    catch (Exception ex)
                    {
                        // wenn nicht gefunden, Exception ignorieren -> oProduct bleibt null
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, "", ex, lShopID, wfEnumEventLogEntryTypes.Error);
                    }
                    // Adoption stores the found variant's parent as ShopProductID and its own ID
                    // as ShopVariantID, so the ShopVariantID check below sees an update and reuses
                    // the shop's ID instead of creating a duplicate.
                    if (oDownLoadedProduct != null && !string.IsNullOrEmpty(oDownLoadedProduct.Id))
                    {
                        oShopConnectorProduct.oMember.set_Prop("ProductID", lProductID);
                        oShopConnectorProduct.oMember.set_Prop("VariantID", lVariantID);
                        oShopConnectorProduct.oMember.set_Prop("ShopID", lShopID);
                        oShopConnectorProduct.oMember.set_Prop("ShopProductID", oDownLoadedProduct.ParentId);
                        oShopConnectorProduct.oMember.set_Prop("ShopVariantID", oDownLoadedProduct.Id);
                        oShopConnectorProduct.oMember.set_Prop("SyncDate", DateTime.Now);
                        // A failed insert throws rather than continuing, because without the
                        // mapping row the next run would try to adopt or create the variant again.
                        if (!oShopConnectorProduct.bInsert(oClientInfo))
                        {
                            throw new Exception("Fehler beim Anlegen des Produkts in der Datenbank. SKU(" + sVariantProductNumber + ")");
                        }
                    }
                }
            }

            // A fresh entity is built each time, so only the fields set below are sent; the entity
            // parameter is not copied.
            ProductEntity entityToExport = new ProductEntity();
            entityToExport.ProductNumber = sVariantProductNumber;
            // The parent link comes from the caller (the shop product ID returned when the parent
            // was saved), not from the mapping row.
            entityToExport.ParentId = sShopParentId;
            // update or new
            if (!string.IsNullOrEmpty(oShopConnectorProduct.oMember.get_sProp("ShopVariantID", "")))
            {
                bIsUpdate = true;
                entityToExport.Id = oShopConnectorProduct.oMember.get_sProp("ShopVariantID", "");
            }
            else
            {
                // New variants get a client-generated ID (a GUID without dashes). The same ID is
                // sent on create and later stored as ShopVariantID, so the mapping does not depend
                // on the create response.
                entityToExport.Id = System.Guid.NewGuid().ToString("N");
            }
            // Update all parameters?
            if (bIsUpdate && !bUpdateData)
            {
                entityToExport.Id = null;
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Artikelupdate nicht aktiv (" + sVariantProductNumber + ")", null, lShopID, dorrador.Sys.Tools.wfEnumEventLogEntryTypes.Error);
                return entityToExport;
            }
            else
            {
                // Stock defaults to 0 when stock transfer is off, so the shop value is always
                // overwritten with a definite number.
                entityToExport.Stock = 0;
                // Bestand des Artikels setzen
                if (bTransferProductStock)
                {
                    bool bDimensionWithoutStock = false;
                    // Decimal.ToInt32 truncates toward zero, e.g. 5.9 becomes 5 and -2.7 becomes
                    // -2; a value outside the int range throws OverflowException.
                    entityToExport.Stock = Decimal.ToInt32(
                        ShopConnectorProduct.gcGetProductAvailableStock(
                        oClientInfo,
                        lShopID,
                        lProductID,
                        lVariantID,
                        sProductStockWarehouse,
                        lProductStockCalc,
                        lNegativeProductStockConfig,
                        sNegativeProductStockAttribute,
                        lNullProductStockConfig,
                        sNullProductStockAttribute,
                        ref bDimensionWithoutStock,
                        lDivisionID
                        ));
                }
                // preise ermittlen
                decimal cBasePrice = 0;
                List<ProductEntity.AdvancedPrice> oAdvancedPrice = new List<ProductEntity.AdvancedPrice>();


                // The product's VariantPrices flag decides whether the price list is first
                // searched with the variant ID or only at product level (variant 0).
                bool bsHasVariantPrices = DataMethods.gbGetDBValue(oClientInfo, "VariantPrices", "tdProducts", "ProductID=" + lProductID.ToString(), false,
                        PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (bsHasVariantPrices)
                {
                    cBasePrice = moGetBasePrice(oClientInfo, lShopID, lProductID, lVariantID, lProductPriceListID, lPriceType);
                    oAdvancedPrice = moGetTierPrices(oClientInfo, lShopID, lProductID, lVariantID, lProductPriceListID, sDefaultWebsiteID);
                }
                // Fallback to product-level prices when variant prices are off or no variant base
                // price was found. In that case the tier prices are replaced as well, so variant
                // tiers are never combined with a product base price.
                if (!bsHasVariantPrices || cBasePrice == 0)
                {
                    cBasePrice = moGetBasePrice(oClientInfo, lShopID, lProductID, 0, lProductPriceListID, lPriceType);
                    oAdvancedPrice = moGetTierPrices(oClientInfo, lShopID, lProductID, 0, lProductPriceListID, sDefaultWebsiteID);
                }
                // A base price of 0 is treated as missing, so a price of exactly 0 in the list
                // also stops the variant export with this exception.
                if (cBasePrice == 0)
                {
                    throw new System.Exception("Fehler Artikelexport (" + sVariantProductNumber + ") - Hat keinen Preis in der ausgewählten Preisliste(" +    lProductPriceListID.ToString() + ").");
                }
                
                //preise setzen
                string currency = DataMethods.gsGetDBValue(oClientInfo, "ShopValue", "tdSCShopCurrencies", "ShopID = " + lShopID.ToString() + " AND ShopDefaultCurrency = -1", "",
                        PublicEnums.wfEnumDataSources.wfDataSourceData);

                // Tax group and tax key are determined for the parent product at the client's
                // booking date, so the gross price follows the tax rate valid at that date.
                int lTaxGroup = dorrador.Sys.Main.Tax.glGetTaxGroup(oClientInfo, true, lProductID, 1, "", -1);
                int lTaxKeyID = dorrador.Sys.Main.Tax.glGetTaxKey(oClientInfo, lTaxGroup, "", oClientInfo.oClientProperties.dtBookingDate);

                // The gross price is the net base price plus the tax value for it, e.g. if the tax
                // value for 10.00 is 1.90, the gross price becomes 11.90.
                decimal cPriceGross = cBasePrice + Sys.Main.Tax.gcGetTaxValue2(oClientInfo, lTaxKeyID, cBasePrice, root: true);

                // One price entry in the default currency, with linked set so that net and gross
                // are tied together in the shop.
                entityToExport.PriceNet = new List<ProductEntity.Price>();
                entityToExport.PriceNet.Add(new ProductEntity.Price()
                {
                    net = cBasePrice,
                    gross = cPriceGross,
                    linked = true,
                    currencyId = currency
                });

                // preise setzen
                entityToExport.Prices = oAdvancedPrice;

                // On update, the shop's existing advanced prices for this entity are deleted
                // before the new list is sent, so tier prices are replaced rather than
                // accumulated.
                if (bIsUpdate)
                {
                    resource.DeleteProductPrices(oClientInfo, lShopID, entityToExport.Id);
                }

                if (bTransferImages)
                {
                    // Variant images come only from documents referenced by the variant ID, and no
                    // media folder is given; a null result means an upload step failed.
                    entityToExport.Media = moGetProductImages(oClientInfo, lShopID, lProductID, lVariantID, entityToExport.Id, "");

                    // On update the current product-media rows of the shop entity are compared
                    // with the new list. A null media list (upload failure) skips this block, so
                    // existing shop media are left untouched.
                    if (bIsUpdate && entityToExport.Media != null)
                    {
                        SearchResource<ProductEntity.ProductMedia> oMemberResource = new SearchResource<ProductEntity.ProductMedia>(restService, ProductEntity.ProductMedia.apiPath);
                        SearchSuccess<ProductEntity.ProductMedia> oMembers = oMemberResource.Search(oClientInfo, lShopID, new SearchRequestBody()
                        {
                            Filter = new List<Filter>  {   new EqualsFilter<string> ( "productId", entityToExport.Id ) }
                        }); 

                        List<ProductEntity.ProductMedia> availableMedia = oMembers.Data;
                        // Except uses whatever equality ProductMedia defines: entries to export
                        // that the shop does not already have are kept for sending, and shop rows
                        // that are not in the export list are deleted below.
                        List<ProductEntity.ProductMedia> uploadedButNotExportedMedia = (from i in entityToExport.Media
                            select i).Except(availableMedia).ToList();
                        List<ProductEntity.ProductMedia> deletableMedia = (from i in availableMedia
                            select i).Except(entityToExport.Media).ToList();

                        if (deletableMedia != null && deletableMedia.Count > 0)
                        {
                            ShopwareResource<ProductEntity.ProductMedia> oDeleteProductMediaResource = new ShopwareResource<ProductEntity.ProductMedia>(restService, ProductEntity.ProductMedia.apiPath);
                            foreach (ProductEntity.ProductMedia media in deletableMedia)
                            {
                                oDeleteProductMediaResource.Delete(oClientInfo, lShopID, media.Id);
                            }
                        }

                        // Only the media not yet present are sent, so the update request does not
                        // try to create product-media rows that already exist.
                        entityToExport.Media = uploadedButNotExportedMedia;
                    }

                    // Positions are numbered 1..n in list order, e.g. three images get 1, 2 and 3,
                    // and the cover is the one with the lowest position, i.e. the first element.
                    if (entityToExport.Media != null && entityToExport.Media.Count() > 0)
                    {
                        int iLocalPosition = 1;

                        // Pos für Media erzeugen
                        foreach (ProductEntity.ProductMedia productMedia in entityToExport.Media)
                        {
                            productMedia.Position = iLocalPosition++;
                        }

                        // Ersten Eintrag als Cover
                        entityToExport.Cover = entityToExport.Media.OrderBy(i => i.Position).First();
                    }
                }

                // Feldzuordnung
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "applyProductFieldAssignments", null, lShopID, wfEnumEventLogEntryTypes.Warning);
                // Mapping errors are collected here and passed by reference; mapping applies after
                // prices and media, so mapped values can override them.
                List<string> lstErrors = new List<string>();
                entityToExport = applyProductFieldAssignments(oClientInfo, oFields, entityToExport, ref lstErrors);

                // Eigenschaften
                Recordset oRecSet = DataMethods.grsGetDBRecordset(oClientInfo, "DimensionID", "tdDimensionCombinations ", "VariantID = " + lVariantID.ToString(),
                             "DimensionID", "",
                             PublicEnums.wfEnumDataSources.wfDataSourceData);

                // Each dimension of the variant is turned into a shop option ID: dimension → the
                // variant's dimension value (tdDimensionCombinations) → the ShopValue for that
                // shop and value (tdSCDimensionValues). Note that ShopDimensionID is matched
                // against the local DimensionID.
                List<IDOnly> optionIds = new List<IDOnly>();
                bool bOptionsError = false;
                // The loop does not stop at the first failure, so every unresolved dimension value
                // is logged and collected before the variant is rejected.
                while (!oRecSet.EOF)
                {
                    try
                    {
                        int lDimensionID = oRecSet.get_Fields("DimensionID").lValue;
                        string sShopValueCode = Sys.Data.DataMethods.gsGetDBValue( oClientInfo, "ShopvalueCode", "tdSCDimensions", "ShopID=" + lShopID.ToString() + " and DimensionID=" + lDimensionID.ToString(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                        int lDimensionValueID = DataMethods.glGetDBValue(oClientInfo, "DimensionValueID", "tdDimensionCombinations where VariantID = " + lVariantID.ToString() + " and DimensionID= " + lDimensionID.ToString(), "", 0,PublicEnums.wfEnumDataSources.wfDataSourceData);
                        string sShopVal = DataMethods.gsGetDBValue(oClientInfo, "ShopValue", "tdSCDimensionValues", "ShopID=" + lShopID.ToString() + " and ShopDimensionID=" + lDimensionID.ToString() + " and DimensionValueID=" + lDimensionValueID.ToString(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                        // A missing shop value would create a variant without that option, so it
                        // is turned into an exception that the catch below records.
                        if (sShopVal.bIsNullOrEmpty())
                        {
                            throw new Exception("Keinen Shop-Wert für die DimensionValueID '" + lDimensionValueID.ToString() + "' gefunden.");
                        }
                        optionIds.Add(new IDOnly(sShopVal));
                    }
                    catch (Exception ex)
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, "", ex, lShopID, wfEnumEventLogEntryTypes.Error);
                        lstErrors.Add(ex.Message);
                        bOptionsError = true;
                    }

                    // MoveNext sits outside the try, so the cursor advances even after an error in
                    // a row.
                    oRecSet.MoveNext();
                }

                // A variant whose options cannot all be resolved is not sent. If it already
                // existed in the shop, it is deleted there, and the mapping row is removed only if
                // that delete succeeds, so the next run creates the variant again.
                if (bOptionsError)
                {
                    if (bIsUpdate)
                    {
                        try
                        {
                            bool variantResult = resource.Delete(oClientInfo, lShopID, entityToExport.Id);
                            if (variantResult)
                            {
                                oShopConnectorProduct.bDelete(oClientInfo);
                            }
                        }
                        catch (Exception ex)
                        {
                            ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehlerhafte Variante nicht aus dem Shopsystem gelöscht werden.", ex, lShopID, wfEnumEventLogEntryTypes.Error);

                        }
                    }
                    // Null tells Export that the variant was not exported, so it is neither listed
                    // as kept nor included in the configurator settings.
                    return null;
                }
                else
                {
                    entityToExport.OptionIds = optionIds;

                    // Artikel in den Shop übertragen
                    ProductEntity arResult = null;
                    // Language-only mode may update an existing variant but never create one,
                    // because it lacks the base data a new shop entity needs.
                    if (bIsUpdate)
                        arResult = resource.Update(oClientInfo, lShopID, entityToExport);
                    else
                    {
                        if (bExportProductLangOnly)
                            throw new Exception("Neuanlage des Produkts nicht möglich wenn nur Mehrsprachigkeit übergeben werden soll.");
                        arResult = resource.Create(oClientInfo, lShopID, entityToExport);
                    }

                    // When the shop call returns nothing, no mapping is saved and the built entity
                    // is still returned to Export.
                    if (arResult != null)
                    {
                        if (bIsUpdate)
                        {
                            ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Variante aktualisiert: (" + entityToExport.ProductNumber + ")", null, lShopID, dorrador.Sys.Tools.wfEnumEventLogEntryTypes.Information);
                        }
                        else
                        {
                            ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Variante angelegt: (" + entityToExport.ProductNumber + ")", null, lShopID, dorrador.Sys.Tools.wfEnumEventLogEntryTypes.Information);
                        }
                        // The stored IDs are the ones that were sent (parent from the caller,
                        // client-generated or existing variant ID), not values read from arResult.
                        string sShopProductID = entityToExport.ParentId;
                        string sShopVariantID = entityToExport.Id;
                        oShopConnectorProduct.oMember.set_Prop("ShopProductID", sShopProductID);
                        oShopConnectorProduct.oMember.set_Prop("ShopVariantID", sShopVariantID);
                        oShopConnectorProduct.oMember.set_Prop("VariantID", lVariantID);
                        oShopConnectorProduct.oMember.set_Prop("ProductID", lProductID);
                        oShopConnectorProduct.oMember.set_Prop("ShopID", lShopID);
                        oShopConnectorProduct.oMember.set_Prop("SyncDate", DateTime.Now);
                        // Updates save the existing mapping row and new variants insert one;
                        // either failure is logged and thrown so Export records it for this
                        // variant.
                        if (bIsUpdate)
                        {
                            if (!oShopConnectorProduct.bSave(oClientInfo))
                            {
                                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Aktualisieren des Produkts in der Datenbank: (" + entityToExport.ProductNumber + ")", null, lShopID, dorrador.Sys.Tools.wfEnumEventLogEntryTypes.Error);
                                throw new System.Exception("Fehler beim Aktualisieren des Produkts in der Datenbank.");
                            }
                        }
                        else
                        {
                            if (!oShopConnectorProduct.bInsert(oClientInfo))
                            {
                                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Anlegen des Produkts in der Datenbank: (" + entityToExport.ProductNumber + ")", null, lShopID, dorrador.Sys.Tools.wfEnumEventLogEntryTypes.Error);
                                throw new System.Exception("Fehler beim Anlegen des Produkts in der Datenbank.");
                            }
                        }
                    }
                }
                return entityToExport;
            }
        }

        /// <summary>
        /// Exports one main product to the shop and returns the shop's response entity, or null
        /// when configuration is missing, no storefront is set, the product is inactive, or the
        /// shop call returns nothing. A mapped product whose profile disallows updates returns an
        /// entity with a null Id. When the product has active variants, it also exports each
        /// variant, rebuilds the configurator settings, updates the main stock and removes leftover
        /// shop variants.
        /// </summary>
        public ProductEntity Export(ClientInfo oClientInfo, ProductEntity entity, int lProductProfileID, int lProductID)
        {
            int lShopID = DataMethods.glGetDBValue(oClientInfo, "ShopID", "tdSCProductProfiles", "ProductProfileID=" + lProductProfileID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            // This mapping is loaded here and loaded again just before it is applied, so the later
            // copy is the one that takes effect.
            Dictionary<string, string> oFields = dorrador.FrontendApp.ShopConnector.ShopConnectorTools.goGetProductFieldMapping(oClientInfo, lProductID, 0, lProductProfileID);
            bool bIsUpdate = false;

            ShopConnectorConfig oShopConnectorConfig = new ShopConnectorConfig();
            // Configuration load failures are reported to oClientInfo.oErrors and the log, and
            // stop the export with null.
            if (!oShopConnectorConfig.bLoad(oClientInfo, lShopID))
            {
                oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der ShopConfiguration"));
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Laden der ShopConfiguration", null, lShopID, dorrador.Sys.Tools.wfEnumEventLogEntryTypes.Error);
                return null;
            }

            // shopspezifische config laden
            ShopConnectorConfigProperties oShopConnectorConfigProperties = new ShopConnectorConfigProperties();
            if (!oShopConnectorConfigProperties.bLoad(oClientInfo, lShopID))
            {
                oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der shopspezifischen Configuration"));
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Laden der shopspezifischen Configuration", null, lShopID, dorrador.Sys.Tools.wfEnumEventLogEntryTypes.Error);
                return null;
            }

            // ProductProfile laden
            ShopConnectorProductProfile oShopConnectorProductProfile = new ShopConnectorProductProfile();
            oShopConnectorProductProfile.bLoad(oClientInfo, lProductProfileID);

            // ProductProfileProperties laden
            ShopConnectorProductProfileProperties oShopConnectorProductProfileProperties = new ShopConnectorProductProfileProperties();
            oShopConnectorProductProfileProperties.bLoad(oClientInfo, lProductProfileID);

            // einstellungen der MapProfile laden, Translations
            bool bOnUpdateIgnoreWebsiteID = oShopConnectorProductProfileProperties.oMember.get_bProp("OnUpdateIgnoreWebsiteID", false);
            // Sales channel used for the product's visibility; the export stops below when it is
            // empty.
            string sStorefrontID = oShopConnectorProductProfileProperties.oMember.get_sProp("StorefrontID", "");
            // Rule ID used for every tier price; moGetTierPrices throws when tier prices exist but
            // this is empty.
            string sDefaultWebsiteID = oShopConnectorProductProfileProperties.oMember.get_sProp("DefaultPriceRuleId");
            // Decides how an unmapped product may be matched to one already in the shop:
            // "ProductNumber" or "Attribute"; any other value always creates.
            string sProductAssignmentField = oShopConnectorConfig.oMember.get_sProp("ProductAssignmentField");
            string sProductAssignmentAttribute = oShopConnectorConfig.oMember.get_sProp("ProductAssignmentAttribute");
            int lShopTypeVersionID = oShopConnectorConfig.oMember.get_lProp("ShopTypeVersionID", 0);
            int lDivisionID = oShopConnectorConfig.oMember.get_lProp("DivisionID");

            // Shop Class und ShopTypeVersion nachschlagen

            int lShopTypeID = DataMethods.glGetDBValue(oClientInfo, "ShopTypeID", "tdSCShopTypeVersions", "ShopTypeVersionID=" + lShopTypeVersionID.ToString(), 0,
                                    PublicEnums.wfEnumDataSources.wfDataSourceData);

            bool bUpdateData = oShopConnectorProductProfile.oMember.get_bProp("UpdateExistingProducts", false);
            // In update mode this limits setProductProperties to name, translations and technical
            // fields, and skips description and meta data.
            bool bUpdateBasicFieldsOnly = oShopConnectorProductProfile.oMember.get_bProp("UpdateBasicFieldsOnly", false);
            bool bTransferImages = oShopConnectorProductProfile.oMember.get_bProp("ExportProductImages", false);
            bool bTransferAdditionalProducts = oShopConnectorProductProfile.oMember.get_bProp("ExportAdditionalProducts", false);
            bool bTransferProductStock = oShopConnectorProductProfile.oMember.get_bProp("ExportProductStocks", false);
            string sProductStockWarehouse = oShopConnectorProductProfile.oMember.get_sProp("ProductStockWarehouseID", "");
            // Shop media folder for uploaded product images; it is passed unchanged to the media
            // create call.
            string mediaFolderId = oShopConnectorProductProfile.oMember.get_sProp("ProductMediaFolderID", "");
            int lProductPriceListID = oShopConnectorProductProfile.oMember.get_lProp("PriceListID", 0);
            int lPriceType = DataMethods.glGetDBValue(oClientInfo, "PriceType", "tdPricelists", "PriceListID=" + lProductPriceListID.ToString(), 0,
                                    PublicEnums.wfEnumDataSources.wfDataSourceData);
            int lProductStockCalc = oShopConnectorProductProfile.oMember.get_lProp("ProductStockCalc", 0);
            bool bExportProductLangOnly = oShopConnectorProductProfile.oMember.get_bProp("ExportProductLangOnly", false);
            int lNegativeProductStockConfig = oShopConnectorProductProfile.oMember.get_lProp("NegativeProductStockConfig", 0);
            string sNegativeProductStockAttribute = oShopConnectorProductProfile.oMember.get_sProp("NegativeProductStockAttribute", "");
            int lNullProductStockConfig = oShopConnectorProductProfile.oMember.get_lProp("NullProductStockConfig", 0);
            string sNullProductStockAttribute = oShopConnectorProductProfile.oMember.get_sProp("NullProductStockAttribute", "");


            // Without a storefront the product cannot be given a visibility, so the export ends
            // with null before any shop call.
            if (string.IsNullOrEmpty(sStorefrontID))
            {
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Keine Standard-Sichtbarkeit gesetzt.", null, lShopID, dorrador.Sys.Tools.wfEnumEventLogEntryTypes.Error);
                return null;
            }

            // Same language rule as in VariantExport: the profile language first, otherwise the
            // shop's default language.
            string sLanguage = string.Empty;
            if (oShopConnectorProductProfile.oMember.get_sProp("LanguageID").Length > 0)
            {
                sLanguage = oShopConnectorProductProfile.oMember.get_sProp("LanguageID");
            }
            else
            {
                sLanguage = DataMethods.gsGetDBValue(oClientInfo, "LanguageID", "tdSCShopLanguages", "ShopID=" + lShopID.ToString() + " AND ShopDefaultLanguage = -1", "",
                        PublicEnums.wfEnumDataSources.wfDataSourceData);
            }

            string sProductNumber = string.Empty;

            List<string> sErrors = new List<string>();

            // The product number is the SKU for ProductNumber matching and is sent as
            // ProductNumber.
            sProductNumber = DataMethods.gsGetDBValue(oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + lProductID.ToString(), "",
                        PublicEnums.wfEnumDataSources.wfDataSourceData);

            // ShopConnectorProduct laden
            ShopConnectorProduct oShopConnectorProduct = new ShopConnectorProduct();
            // No mapping row for (shop, product, variant 0) yet: the product is either adopted
            // from the shop or created as new further below.
            if (!oShopConnectorProduct.bLoad(oClientInfo, lShopID, lProductID, 0))
            {
                // Language-only mode requires an already mapped product, because it only updates
                // language-dependent fields.
                if (bExportProductLangOnly)
                {
                    throw new Exception("Der Artikel muss zunächst vollständig übertragen werden, bevor nur sprachabhängige Informationen aktualisiert werden können.");
                }
                else if (sProductAssignmentField.Equals("ProductNumber"))
                {
                    // Testen, ob Artikel vorhanden
                    string sUri = string.Empty;
                    ProductEntity oDownLoadedProduct = null;

                    try
                    {
                        // Lookup errors (including "not found") are logged and otherwise ignored,
                        // which leads to creating a new product.
                        oDownLoadedProduct = resource.GetByNumber(oClientInfo, lShopID, sProductNumber);
                    }
                    catch (Exception ex)
                    {
                        // wenn nicht gefunden, Exception ignorieren -> oProduct bleibt null
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, "", ex, lShopID, wfEnumEventLogEntryTypes.Error);
                    }
                    // A found shop product is adopted by inserting a mapping row with its ID; a
                    // failed insert throws, because an unrecorded adoption would lead to a
                    // duplicate on the next run.
                    if (oDownLoadedProduct != null && !string.IsNullOrEmpty(oDownLoadedProduct.Id))
                    {
                        oShopConnectorProduct.oMember.set_Prop("ProductID", lProductID);
                        oShopConnectorProduct.oMember.set_Prop("ShopID", lShopID);
                        oShopConnectorProduct.oMember.set_Prop("ShopProductID", oDownLoadedProduct.Id);
                        oShopConnectorProduct.oMember.set_Prop("SyncDate", DateTime.Now);
                        if (!oShopConnectorProduct.bInsert(oClientInfo))
                        {
                            throw new Exception("Fehler beim Anlegen des Produkts in der Datenbank. SKU(" + sProductNumber + ")");
                        }
                    }
                }
                else if (sProductAssignmentField.Equals("Attribute"))
                {
                    // Without an attribute name no match is possible; this is logged and the
                    // product is then treated as new.
                    if (string.IsNullOrEmpty(sProductAssignmentAttribute))
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler Artikelexport (" + sProductNumber + ") - Matching über Attribut nicht möglich, da kein Attribut anegegben ist.", null, lShopID, wfEnumEventLogEntryTypes.Error);
                    }
                    else
                    {
                        // Attributfeldname ermitteln
                        string sAttributeFieldName = "ATTR_" + sProductAssignmentAttribute;
                        string sProductNumberFromAttribute = DataMethods.gsGetDBValue(oClientInfo, sAttributeFieldName, "tdAttributeValues", "RecordID=" + lProductID.ToString() + " AND EntityID=2000", "",
                            PublicEnums.wfEnumDataSources.wfDataSourceData);

                        // Testen, ob Artikel vorhanden
                        ProductEntity oDownLoadedProduct = null;
                        try
                        {
                            // The attribute value is used directly as the shop product ID for a
                            // get-by-ID call, not as a product number.
                            oDownLoadedProduct = resource.Get(oClientInfo, lShopID, sProductNumberFromAttribute);
                        }
                        catch (Exception ex)
                        {
                            // wenn nicht gefunden, Exception ignorieren -> oProduct bleibt null
                            ShopConnectorGeneral.CreateLogEntry(oClientInfo, "", ex, lShopID, wfEnumEventLogEntryTypes.Error);
                        }
                        if (oDownLoadedProduct != null && !string.IsNullOrEmpty(oDownLoadedProduct.Id))
                        {
                            oShopConnectorProduct.oMember.set_Prop("ProductID", lProductID);
                            oShopConnectorProduct.oMember.set_Prop("ShopID", lShopID);
                            oShopConnectorProduct.oMember.set_Prop("ShopProductID", oDownLoadedProduct.Id);
                            oShopConnectorProduct.oMember.set_Prop("SyncDate", DateTime.Now);
                            if (!oShopConnectorProduct.bInsert(oClientInfo))
                            {
                                throw new Exception("Fehler beim Anlegen des Produkts in der Datenbank.");
                            }
                        }
                    }
                }
            }

            // Set when the product has at least one non-expired variant. It switches off the
            // product's own stock calculation below and turns on the variant export after saving.
            bool bProductSupplierSet = false;
            ProductEntity entityToExport = new ProductEntity();
            entityToExport.ProductNumber = sProductNumber;       

            if (DataMethods.gbDBExists(oClientInfo, "VariantID", "tdProductVariants", "IsExpired = 0 and ProductID=" + lProductID.ToString(), PublicEnums.wfEnumDataSources.wfDataSourceData))
            {
                bProductSupplierSet = true;
            }

            // update or new
            if (!string.IsNullOrEmpty(oShopConnectorProduct.oMember.get_sProp("ShopProductID", "")))
            {
                bIsUpdate = true;
                entityToExport.Id = oShopConnectorProduct.oMember.get_sProp("ShopProductID", "");
            }
            else
            {
                // New products get a client-generated ID (a GUID without dashes), so the related
                // rows built below (media, visibility) can refer to it before the create call.
                entityToExport.Id = System.Guid.NewGuid().ToString("N");
            }
            

            // Update all parameters?
            if (bIsUpdate && !bUpdateData)
            {
                entityToExport.Id = null;
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Artikelupdate nicht aktiv (" + sProductNumber + ")", null, lShopID, wfEnumEventLogEntryTypes.Error);
                return entityToExport;
            }

            else
            {
                // Fills name, description, translations, dimensions, weight, Active and TaxId from
                // the database. It throws when no default shop language is set or the product row
                // cannot be read.
                setProductProperties(oClientInfo, ref entityToExport, lProductID, 0, sLanguage, lShopID, sStorefrontID, bExportProductLangOnly, bIsUpdate, bOnUpdateIgnoreWebsiteID, bUpdateBasicFieldsOnly);

                // The new visibility always targets sStorefrontID with its own new ID, unless an
                // existing one for the same channel is found below.
                entityToExport.SalesChannelIds = new List<ProductEntity.Visibility>();
                ProductEntity.Visibility visibility = new ProductEntity.Visibility ( ){
                    id = System.Guid.NewGuid().ToString("N"),
                    salesChannelId = sStorefrontID
                };

                // loading existing visibilities [only for update]
                if ( bIsUpdate )
                {
                    SearchResource<ProductEntity.Visibility> oMemberResource = new SearchResource<ProductEntity.Visibility>(restService, "product-visibility");
                    SearchSuccess<ProductEntity.Visibility> oMembers = oMemberResource.Search(oClientInfo, lShopID, new SearchRequestBody() { Filter = new List<Filter> { new EqualsFilter<string> ( "productId", entityToExport.Id ) } });

                    if (oMembers.Data.Count() > 0)
                    {
                       foreach(ProductEntity.Visibility member in oMembers.Data)
                       {
                            if (member.visibility == 30)
                            {
                                if ( member.salesChannelId == visibility.salesChannelId )
                                {
                                    visibility.id = member.id;
                                }
                                else
                                {
                                    entityToExport.SalesChannelIds.Add(member);
                                }
                            }
                       }
                    }
                }

                // Inactive products are never sent. A mapped product is deleted in the shop; the
                // mapping row is removed in the finally block even if that delete fails, so the
                // product counts as unmapped afterwards. Either way null is returned.
                if (!entityToExport.Active)
                {
                    visibility.visibility = 10;

                    if (bIsUpdate)
                    {
                        try
                        {
                            try
                            {
                                resource.Delete(oClientInfo, lShopID, entityToExport.Id);
                            }
                            catch
                            {
                                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Inaktiver Artikel nicht gelöscht: (" + entityToExport.ProductNumber + ")", null, lShopID, dorrador.Sys.Tools.wfEnumEventLogEntryTypes.Information);
                            }
                        }
                        finally
                        {
                            oShopConnectorProduct.bDelete(oClientInfo);
                            ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Inaktiver Artikel entfernt: (" + entityToExport.ProductNumber + ")", null, lShopID, dorrador.Sys.Tools.wfEnumEventLogEntryTypes.Information);
                        }

                        return null;
                    }
                    else
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Inaktiver Artikel nicht übertragen: (" + entityToExport.ProductNumber + ")", null, lShopID, dorrador.Sys.Tools.wfEnumEventLogEntryTypes.Information);
                        return null;
                    }
                }
                else
                {
                    // Active products get visibility 30 in the storefront channel.
                    visibility.visibility = 30;
                }

                entityToExport.SalesChannelIds.Add ( visibility );

                // Prüfen ob notwendiges Feld (z.B. Steuerschlüssel leer ist)
                if (!bExportProductLangOnly && string.IsNullOrEmpty(entityToExport.TaxId))
                {
                    throw new System.Exception("Fehler Artikelexport (" + sProductNumber + ") - Steuer-ID nicht verknüpft: " + sProductNumber);
                }

                // preise ermittlen
                decimal cBasePrice = 0;
                List<ProductEntity.AdvancedPrice> oAdvancedPrice = new List<ProductEntity.AdvancedPrice>();
                // Main products always use product-level prices (variant 0); a base price of 0
                // counts as missing and stops the export.
                cBasePrice = moGetBasePrice(oClientInfo, lShopID, lProductID, 0, lProductPriceListID, lPriceType);
                oAdvancedPrice = moGetTierPrices(oClientInfo, lShopID, lProductID, 0, lProductPriceListID, sDefaultWebsiteID);

                if (cBasePrice == 0)
                {
                    throw new System.Exception("Fehler Artikelexport (" + sProductNumber + ") - Hat keinen Preis in der ausgewählten Preisliste(" +
                            lProductPriceListID.ToString() + ").");
                }

                //preise setzen

                string cCurrency = DataMethods.gsGetDBValue(oClientInfo, "ShopValue", "tdSCShopCurrencies", "ShopID = " + lShopID.ToString() + " AND ShopDefaultCurrency = -1", "",
                        PublicEnums.wfEnumDataSources.wfDataSourceData);

                int lTaxGroup = dorrador.Sys.Main.Tax.glGetTaxGroup(oClientInfo, true, lProductID, 1, "", -1);
                int lTaxKeyID = dorrador.Sys.Main.Tax.glGetTaxKey(oClientInfo, lTaxGroup, "", oClientInfo.oClientProperties.dtBookingDate);

                // Gross is the net base plus the tax value for it, e.g. a tax value of 1.90 on
                // 10.00 gives 11.90.
                decimal cPriceGross = cBasePrice + Sys.Main.Tax.gcGetTaxValue2(oClientInfo, lTaxKeyID, cBasePrice, root: true);

                entityToExport.PriceNet = new List<ProductEntity.Price>();
                entityToExport.PriceNet.Add(new ProductEntity.Price()
                {
                    net = cBasePrice,
                    gross = cPriceGross,
                    linked = true,
                    currencyId = cCurrency
                });

                // preise setzen
                entityToExport.Prices = oAdvancedPrice;

                // --------------
                // Event prices
                // --------------
                DynamicObject oEventArgs = new DynamicObject();
                oEventArgs.set_Prop("lProductID", lProductID);
                oEventArgs.set_Prop("lShopID", lShopID);
                oEventArgs.set_Prop("lProductProfileID", lProductProfileID);
                oEventArgs.set_Prop("oProduct", entityToExport);
                oEventArgs.set_Prop("oRestService", restService);

                SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorShopware", "ExportProductPrices", "", oEventArgs);
                entityToExport = (ProductEntity)oEventArgs.get_oProp("oProduct", null);

                // clear prices if update
                if (bIsUpdate)
                {
                    // Existing shop prices are deleted after the price event and before the
                    // update, so the advanced price list sent replaces them completely.
                    resource.DeleteProductPrices(oClientInfo, lShopID, entityToExport.Id);
                }

                // Kataloge
                try
                {
                    // Category errors only log; the product is still exported, with CategoryIds
                    // unset. moGetCategories returns null, not an empty list, when no catalog is
                    // assigned.
                    entityToExport.CategoryIds = moGetCategories(oClientInfo, lShopID, lProductID);
                }
                catch (Exception ex)
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler bei der Ermittlung der Kataloge: ", ex, lShopID, wfEnumEventLogEntryTypes.Error);
                }

                // Bilder aktualisieren
                if (bTransferImages)
                {
                    // Product images use the profile's media folder; null (an upload failure)
                    // skips the media sync below and leaves existing shop media unchanged.
                    entityToExport.Media = moGetProductImages(oClientInfo, lShopID, lProductID, entityToExport.Id, mediaFolderId);

                    // Same synchronisation as for variants: product-media rows in the shop that
                    // are not in the new list are deleted, and only new rows are sent.
                    if (bIsUpdate && entityToExport.Media != null)
                    {
                        SearchResource<ProductEntity.ProductMedia> oMemberResource = new SearchResource<ProductEntity.ProductMedia>(restService, ProductEntity.ProductMedia.apiPath);
                        SearchSuccess<ProductEntity.ProductMedia> oMembers = oMemberResource.Search(oClientInfo, lShopID, new SearchRequestBody() { Filter = new List<Filter> { new EqualsFilter<string> ( "productId", entityToExport.Id) } });
                        
                        List<ProductEntity.ProductMedia> availableMedia = oMembers.Data;
                        List<ProductEntity.ProductMedia> uploadedButNotExportedMedia = (from i in entityToExport.Media
                                                                                        select i).Except(availableMedia).ToList();
                        List<ProductEntity.ProductMedia> deletableMedia = (from i in availableMedia
                                                                           select i).Except(entityToExport.Media).ToList();

                        if (deletableMedia != null && deletableMedia.Count > 0)
                        {
                            ShopwareResource<ProductEntity.ProductMedia> oDeleteProductMediaResource = new ShopwareResource<ProductEntity.ProductMedia>(restService, ProductEntity.ProductMedia.apiPath);
                            foreach (ProductEntity.ProductMedia media in deletableMedia)
                            {
                                oDeleteProductMediaResource.Delete(oClientInfo, lShopID, media.Id);
                            }
                        }

                        entityToExport.Media = uploadedButNotExportedMedia;
                    }

                    // Positions are 1..n in list order, and the first item becomes the cover
                    // image.
                    if (entityToExport.Media != null && entityToExport.Media.Count() > 0)
                    {
                        int iLocalPosition = 1;

                        // Pos für Media erzeugen
                        foreach (ProductEntity.ProductMedia productMedia in entityToExport.Media)
                        {
                            productMedia.Position = iLocalPosition++;
                        }

                        // Ersten Eintrag als Cover
                        entityToExport.Cover = entityToExport.Media.OrderBy(i => i.Position).First();
                    }
                }

                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Ermittlung Lagerbestand", null, lShopID, wfEnumEventLogEntryTypes.Information);
                bool bDimensionWithoutStock = false;
                try
                {
                    // Stock is 0 unless stock transfer is on and the product has no active
                    // variants; products with variants get their main stock later through
                    // UpdateStock.
                    entityToExport.Stock = 0;
                    if (bTransferProductStock && !bProductSupplierSet)
                    {
                        decimal cStock = ShopConnectorProduct.gcGetProductAvailableStock(
                            oClientInfo,
                            lShopID,
                            lProductID,
                            0,
                            sProductStockWarehouse,
                            lProductStockCalc,
                            lNegativeProductStockConfig,
                            sNegativeProductStockAttribute,
                            lNullProductStockConfig,
                            sNullProductStockAttribute,
                            ref bDimensionWithoutStock,
                            lDivisionID
                            );
                        // Convert.ToInt32 on a decimal rounds to the nearest integer with ties to
                        // even, e.g. 2.5 gives 2 and 3.5 gives 4, whereas Decimal.ToInt32 in
                        // VariantExport truncates.
                        entityToExport.Stock = System.Convert.ToInt32(cStock, CultureInfo.InvariantCulture);
                    }
                }
                catch (Exception ex)
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler bei der Ermittlung des Lagerbestand: ", ex, lShopID, wfEnumEventLogEntryTypes.Error);
                }
            

                // ------------------------
                // Standardfelder zuordnen
                // ------------------------
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Feldzuordnung mappen", null, lShopID, dorrador.Sys.Tools.wfEnumEventLogEntryTypes.Information);
                // Mappings are applied after prices, media and stock, so a mapped field overrides
                // those values. Each mapping error is logged as a warning, and an unexpected
                // exception only logs.
                try
                {
                    // Feldzuordnung Profile laden
                    oFields = dorrador.FrontendApp.ShopConnector.ShopConnectorTools.goGetProductFieldMapping(oClientInfo, lProductID, 0, lProductProfileID);
                    entityToExport = applyProductFieldAssignments(oClientInfo, oFields, entityToExport, ref sErrors);
                    if (sErrors.Count > 0)
                    {
                        foreach (string sError in sErrors)
                        {
                            ShopConnectorGeneral.CreateLogEntry(oClientInfo, sError, null, lShopID, dorrador.Sys.Tools.wfEnumEventLogEntryTypes.Warning);
                        }
                    }
                }
                catch (Exception ex)
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler bei Mapping der Feldzuordnung: ", ex, lShopID, wfEnumEventLogEntryTypes.Error);
                }

                // --------------
                // Event before
                // --------------
                oEventArgs = new DynamicObject();
                oEventArgs.set_Prop("lProductID", lProductID);
                oEventArgs.set_Prop("lShopID", lShopID);
                oEventArgs.set_Prop("lProductProfileID", lProductProfileID);
                oEventArgs.set_Prop("oProduct", entityToExport);
                oEventArgs.set_Prop("oRestService", restService);

                // The ExportProduct event runs last before sending, so handlers see the complete
                // entity and may replace it.
                SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorShopware", "ExportProduct", "", oEventArgs);
                entityToExport = (ProductEntity)oEventArgs.get_oProp("oProduct", null);

                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Update / Create", null, lShopID, dorrador.Sys.Tools.wfEnumEventLogEntryTypes.Information);

                // Artikel in den Shop übertragen
                ProductEntity arResult = null;
                // Language-only mode may update but never create a product.
                if (bIsUpdate)
                {
                    arResult = resource.Update(oClientInfo, lShopID, entityToExport);
                }
                else
                {
                    if (bExportProductLangOnly)
                        throw new Exception("Neuanlage des Produkts nicht möglich wenn nur Mehrsprachigkeit übergeben werden soll.");
                    arResult = resource.Create(oClientInfo, lShopID, entityToExport);
                }

                // success
                if (arResult != null)
                {
                    if (bIsUpdate)
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Artikel aktualisiert: (" + entityToExport.ProductNumber + ")", null, lShopID, dorrador.Sys.Tools.wfEnumEventLogEntryTypes.Information);
                    }
                    else
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Artikel angelegt: (" + entityToExport.ProductNumber + ")", null, lShopID, dorrador.Sys.Tools.wfEnumEventLogEntryTypes.Information);
                    }

                    // For the main product, the ID stored comes from the shop response, unlike
                    // variants, whose stored ID is the one that was sent.
                    string sShopProductID = arResult.Id;

                    oShopConnectorProduct.oMember.set_Prop("ShopProductID", sShopProductID);
                    oShopConnectorProduct.oMember.set_Prop("ProductID", lProductID);
                    oShopConnectorProduct.oMember.set_Prop("ShopID", lShopID);
                    oShopConnectorProduct.oMember.set_Prop("SyncDate", DateTime.Now);
                    // Updates save the existing row and new products insert one; a failure throws
                    // after logging, and the variant step is not reached.
                    if (bIsUpdate)
                    {
                        if (!oShopConnectorProduct.bSave(oClientInfo))
                        {
                            ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Aktualisieren des Produkts in der Datenbank: (" + entityToExport.ProductNumber + ")", null, lShopID, dorrador.Sys.Tools.wfEnumEventLogEntryTypes.Error);
                            throw new Exception("Fehler beim Aktualisieren des Produkts in der Datenbank.");
                        }
                    }
                    else
                    {
                        if (!oShopConnectorProduct.bInsert(oClientInfo))
                        {
                            ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Anlegen des Produkts in der Datenbank: (" +  entityToExport.ProductNumber + ")", null, lShopID, dorrador.Sys.Tools.wfEnumEventLogEntryTypes.Error);
                            throw new Exception("Fehler beim Anlegen des Produkts in der Datenbank.");
                        }
                    }

                    // varianten suchen
                    if (bProductSupplierSet)
                    {
                        int iConfigSuccess = 0;
                        List<ProductEntity> variants = new List<ProductEntity>();

                        // delete existing configurations [kann man ggfs abhängig vom Update machen]
                        List<IDOnly> oldConfigurations = resource.GetConfiguratorSettings(oClientInfo, lShopID, entityToExport.Id);
                        Recordset oRecSetVariant = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdproductVariants ", "ProductID = " + lProductID.ToString() + " and IsExpired = 0 ", "", "",
                            PublicEnums.wfEnumDataSources.wfDataSourceData);
                        // Each active variant is exported on its own. An exception is logged and
                        // the loop continues, and the finally block moves the cursor forward even
                        // after a failure.
                        while (!oRecSetVariant.EOF)
                        {
                            try
                            {
                                ProductEntity oV = VariantExport(oClientInfo, entityToExport, lProductProfileID, lProductID, oRecSetVariant.get_Item("VariantID").lValue, sShopProductID);
                                if (oV != null)
                                {
                                    variants.Add(oV);
                                    iConfigSuccess += oV.Stock.GetValueOrDefault();
                                }
                            }
                            catch (Exception ex)
                            {
                                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "", ex, lShopID, wfEnumEventLogEntryTypes.Error);
                            }
                            finally { oRecSetVariant.MoveNext(); }
                        }
                        // Deleting all previously read settings before creating new ones removes
                        // options that no exported variant uses any more.
                        resource.DeleteConfiguratorSettings(oClientInfo, lShopID, oldConfigurations);

                        // ConfiguratorSetting setzen
                        entityToExport.Stock = 0;
                        if (variants.Count > 0)
                        {
                            // Options are collected across all exported variants without
                            // duplicates, compared by IDOnlyComparer. For example, variants
                            // {red,S} and {red,M} give three settings: red, S and M. Variants
                            // without OptionIds contribute nothing.
                            var distinctObjects = variants.SelectMany(v => v.OptionIds ?? Enumerable.Empty<IDOnly>()).Distinct(new IDOnlyComparer());
                            foreach (IDOnly optionIds in distinctObjects)
                            {
                                try
                                {
                                    // Each setting is created on its own; a failure logs and does
                                    // not stop the remaining settings.
                                    ProductEntity.ProductConfiguratorSetting setting = new ProductEntity.ProductConfiguratorSetting(optionIds.id, entityToExport.Id);
                                    setting = resource.CreateConfiguratorSetting(oClientInfo, lShopID, setting);
                                }
                                catch (Exception ex)
                                {
                                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler bei der Übertargung der ConfiguratorSettings  des Hauptartikels (" + sProductNumber + ")", ex, lShopID, wfEnumEventLogEntryTypes.Error);

                                }
                            }
                        }

                        // With variants, the main product's stock is computed for variant 0 and
                        // pushed through a separate stock update, because the main create/update
                        // above was sent with stock 0.
                        if (bTransferProductStock)
                        {
                            // Actualize Stock of Main Product
                            decimal dStock = ShopConnectorProduct.gcGetProductAvailableStock(
                            oClientInfo,
                            lShopID,
                            lProductID,
                            0,
                            sProductStockWarehouse,
                            lProductStockCalc,
                            lNegativeProductStockConfig,
                            sNegativeProductStockAttribute,
                            lNullProductStockConfig,
                            sNullProductStockAttribute,
                            ref bDimensionWithoutStock,
                            lDivisionID
                            );
                            entityToExport.Stock = Convert.ToInt32(dStock);
                            try
                            {
                                bool bResult = resource.UpdateStock(oClientInfo, lShopID, entityToExport.Id, Convert.ToInt32(dStock));
                            }
                            catch (Exception ex)
                            {
                                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler bei der Aktualisierung des Lagerbestandes des Hauptartikels (" + sProductNumber + ")", ex, lShopID, wfEnumEventLogEntryTypes.Error);
                            }
                        }

                        // alle anderen Löschen
                        string single = string.Empty;
                        // Shop variants of this product that are not among the exported variants
                        // (as compared by ProductEntityComparer) are deleted, including variants
                        // rejected for option errors and variants deleted locally. The whole step
                        // shares one try, so the first failure ends the remaining deletions.
                        try
                        {
                            // fetch all variants
                            // SKU enthält nicht mehr, als ArtikelNr, Punkt gefolgt von VariantID -> LIKE 123.45.*
                            // filter to not contain variants
                            // delet left over
                            List<ProductEntity> downloadedVariants = resource.GetVariants(oClientInfo, lShopID, entityToExport.Id);
                            var leftOvers = downloadedVariants.Except(variants, new ProductEntity.ProductEntityComparer());
                            foreach (ProductEntity download in leftOvers)
                            {
                                resource.Delete(oClientInfo, lShopID, download.Id);
                            }
                        }
                        catch (Exception ex)
                        {
                            ShopConnectorGeneral.CreateLogEntry(oClientInfo, "", ex, lShopID, wfEnumEventLogEntryTypes.Error);
                        }
                    }

                    // The caller receives the shop's response entity, not the locally built one.
                    entityToExport = arResult;
                }
                else
                    return null;

            }

            return entityToExport;
        }

        /// <summary>
        /// Holt alle Produktbilder
        /// </summary>
        private List<ProductEntity.ProductMedia> moGetProductImages(ClientInfo oClientInfo, int lShopID, int lProductID, string sShopProductId, string sProductMediaFolderID)
        {
            // Product-level images: the variant ID is 0, so the web-shop product documents are
            // used.
            return moGetProductImages(oClientInfo, lShopID, lProductID, 0, sShopProductId, sProductMediaFolderID);
        }

        /// <summary>
        /// Holt alle Produktbilder
        /// </summary>
        private List<ProductEntity.ProductMedia> moGetProductImages(ClientInfo oClientInfo, int lShopID, int lProductID, int lVariantID, string sShopProductId, string sProductMediaFolderID)
        {
            // Wraps each uploaded media item in a product media row with its own new id. Without
            // media the result is an empty list; null means an upload step failed.
            List<ProductEntity.ProductMedia> oMediaDict = new List<ProductEntity.ProductMedia>();

            // Vorschaubilder bestimmen
            List<MediaEntity> oMedia = moGetProductMedia(oClientInfo, lShopID, lProductID, lVariantID, sProductMediaFolderID);
            // null means an upload step failed.
            if (oMedia == null)
                return null;

            // Each call creates new row IDs, so the same image exported twice yields different
            // ProductMedia IDs.
            foreach (MediaEntity media in oMedia)
            {
                ProductEntity.ProductMedia x = new ProductEntity.ProductMedia();
                x.Id = System.Guid.NewGuid().ToString("N");
                x.MediaId = media.Id;
                // The row is bound to the shop product or variant ID known at this point, which
                // for new entities is the client-generated ID.
                x.ProductId = sShopProductId;

                oMediaDict.Add(x);
            }
            return oMediaDict;
        }

        /// <summary>
        /// Ueberträgt ein Objekt
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="oProduct">Übertragende Produkt</param>
        /// <param name="lProductID">Produkt ID</param>
        /// <returns></returns>
        private bool setProductProperties(ClientInfo oClientInfo, ref ProductEntity oProduct, int lProductID, int lVariantID,
                                string sLanguage, int lShopID, string sDefaultWebsiteID, bool bExportProductLangOnly, bool bIsUpdate, 
                                bool bOnUpdateIgnoreWebsiteID, bool bUpdateBasicFieldsOnly)
        {
            bool bIgnoreGeneralData = false;
            // General data (description, meta fields) is skipped only when updating with "basic
            // fields only"; new products always get it.
            if (bIsUpdate & bUpdateBasicFieldsOnly)
            {
                bIgnoreGeneralData = true;
            }

            // ------------
            // Master ----
            // -----------
            string sProductTables = dorrador.FrontendApp.ShopConnector.ShopConnectorTools.msGetProductTables();
            string sProductTableFields = dorrador.FrontendApp.ShopConnector.ShopConnectorTools.msGetProductTableFields();

            string sWhereClause;

            string sVariantDesc = string.Empty;



            string sShopLanguage = string.Empty;
            string sLangWebsite = string.Empty;


            // The default shop language decides which description row is the main one; every other
            // shop language becomes a translation.
            string sDefaultShopLanguage = DataMethods.gsGetDBValue(oClientInfo, "LanguageID", "tdSCShopLanguages", "ShopID=" + lShopID.ToString()
                + " AND ShopDefaultLanguage = -1", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            string sDefaultLCID = DataMethods.gsGetDBValue(oClientInfo, "ShopValue", "tdSCShopLanguages", "ShopDefaultLanguage = -1 and ShopID=" + lShopID.ToString(),
                    "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Without a default language neither the main texts nor the translations can be
            // chosen, so the export fails here.
            if (sDefaultShopLanguage.bIsNullOrEmpty())
            {
                throw new Exception("Keine Standart-Sprache gesetzt");
            }

            // Join on units           
            sProductTables += " LEFT JOIN tdProductUnits pu ON p.SalesUnit=pu.Unit AND p.ProductID = pu.ProductID";
            sProductTables += " LEFT JOIN tdUnits su ON p.SalesUnit=su.UnitName ";
            sProductTables += " LEFT JOIN tdUnits bu ON p.BaseUnit=bu.UnitName ";

            // Add unit fields
            sProductTableFields += ", p.ProductWidth, p.ProductLength, p.ProductHeight, p.EANNumber ";
            sProductTableFields += ", wp.WebDescription, mf.ManufacturerKey, mf.ManufacturerName, mf.Homepage AS ManufacturerHomepage, p.ManufacturerNumber ";
            sProductTableFields += ", su.UnitName AS SalesUnitName, su.UnitDesc AS SalesUnitDesc, pu.UnitConversion, bu.UnitName AS BaseUnitName, bu.UnitDesc AS BaseUnitDesc";

            // Wenn Variante: Name2 anhängen
            if (lVariantID > 0)
            {
                sVariantDesc = " " + DataMethods.gsGetDBValue(oClientInfo, "VariantDesc", "tdProductVariants", "ProductID=" + lProductID.ToString() +
                    " AND VariantID = " + lVariantID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
          
            Recordset oRs;

            // Without a description row in the default language, name and description come from
            // the product and web-shop tables, and no translations are set.
            if (!ShopConnectorTools.mbProductDescLanguageEntryExist(oClientInfo, lProductID, sDefaultShopLanguage))
            {
                // keine Übersetzungen vorhanden
                sWhereClause = DataTools.gsClauseAnd(string.Empty, "wp.ProductID=" + lProductID.ToString());
                oRs = DataMethods.grsGetDBRecordset(oClientInfo, sProductTableFields, sProductTables, sWhereClause, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                // An empty recordset means the product row is missing from the joined tables, so
                // the method throws instead of sending empty data.
                if (oRs.EOF)
                    throw new Exception("Fehler beim Lesen der Produktdaten aus der Datenbank.");

                oProduct.Name = oRs.get_Item("pName1").sValue + sVariantDesc;
                if (!bIgnoreGeneralData)
                    oProduct.Description = oRs.get_Item("WebDescription").sValue;
            }
            else
            {
                // With a default-language description, that row is joined in, plus the optional
                // direct-call names and meta data for the same language.
                sProductTables += " INNER JOIN tdProductDesc pd ON p.ProductID=pd.ProductID ";
                sProductTables += " LEFT JOIN tdWebShopProductDirectNames dn ON pd.ProductID = dn.ProductID AND pd.Language = dn.LanguageID";
                sProductTableFields += ", isNull(pd.Name1,p.Name1) as pdName1, pd.Name2 AS pdName2, pd.DescriptionText AS pdDescText ";
                sProductTableFields += ", dn.DirectCallName, dn.MetaDescription AS MetaDescription, dn.MetaKeywords AS MetaKeywords, dn.PageTitle AS MetaTitle";

                sWhereClause = DataTools.gsClauseAnd(string.Empty, "wp.ProductID=" + lProductID.ToString());
                // The query is restricted to the default language, so oRs holds exactly the main
                // texts.
                sWhereClause = DataTools.gsClauseAnd(sWhereClause, "pd.Language=" + DataTools.gsStr2Sql(sDefaultShopLanguage));

                oRs = DataMethods.grsGetDBRecordset(oClientInfo, sProductTableFields, sProductTables, sWhereClause, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (oRs.EOF)
                    throw new Exception("Fehler beim Lesen der Produktdaten aus der Datenbank.");

                oProduct.Name = oRs.get_Item("pdName1").sValue + sVariantDesc;

                // Sprache:
                // Sprachkürzel anhand der ShopLanguage bestimmen
                Recordset oRs2 = DataMethods.grsGetDBRecordset(oClientInfo, "LanguageID,ShopValue", "tdSCShopLanguages", "ShopID = " + lShopID.ToString() + " AND LanguageID <> " + sDefaultShopLanguage.gs2Sql(), "", "",
                   PublicEnums.wfEnumDataSources.wfDataSourceData);
                var dict = new Dictionary<string, TranslationEntity>();
                // Each language runs the same query with its own language filter and is stored
                // under the shop's ShopValue for that language. Any failure, such as a missing row
                // or a ShopValue already present in the dictionary, is swallowed and that language
                // is skipped.
                while (!oRs2.EOF)
                {
                    try
                    {
                        sWhereClause = DataTools.gsClauseAnd(string.Empty, "wp.ProductID=" + lProductID.ToString());
                        sWhereClause = DataTools.gsClauseAnd(sWhereClause, "pd.Language=" + DataTools.gsStr2Sql(oRs2.get_Item("LanguageID").sValue));

                        Recordset recset = DataMethods.grsGetDBRecordset(oClientInfo, sProductTableFields, sProductTables, sWhereClause, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        var t = new TranslationEntity();

                        t.Name = recset.get_Item("pdName1").sValue;
                        t.Description = recset.get_Item("pdDescText").sValue;
                        // Empty meta values become null rather than empty strings, so those
                        // translated fields are left unset.
                        t.MetaDescription = recset.get_Item("MetaDescription").Value.ToString().bIsNullOrEmpty() ? null : recset.get_Item("MetaDescription").Value.ToString();
                        t.Keywords = recset.get_Item("MetaKeywords").Value.ToString().bIsNullOrEmpty() ? null : recset.get_Item("MetaKeywords").Value.ToString();
                        t.MetaTitle = recset.get_Item("MetaTitle").Value.ToString().bIsNullOrEmpty() ? null : recset.get_Item("MetaTitle").Value.ToString();
          

                        dict.Add(oRs2.get_Item("ShopValue").sValue, t);
                    }
                    catch { }
                    finally { oRs2.MoveNext(); }
                }
                // The translation dictionary replaces any earlier Translations value, even when it
                // is empty.
                oProduct.Translations = dict;
                // Main-language meta data and name are set only when general data is not ignored.
                if (!bIgnoreGeneralData)
                {
                    oProduct.MetaDescription = oRs.get_Item("MetaDescription").sValue;
                    oProduct.Keywords = oRs.get_Item("MetaKeywords").sValue;
                    oProduct.MetaTitle = oRs.get_Item("MetaTitle").sValue;
                    oProduct.Name = oRs.get_Item("pdName1").sValue;
                    sVariantDesc = oRs.get_Item("pdName2").sValue + sVariantDesc;
                    if (sVariantDesc == string.Empty) sVariantDesc = oRs.get_Item("pName2").sValue;
                }

            }

            // Language-only mode skips measurements, Active and tax, so only texts and
            // translations change in the shop.
            if (!bExportProductLangOnly)
            {
                if (!string.IsNullOrEmpty(oRs.get_Item("ProductWidth").sValue))
                {
                    // The dimensions are parsed with the invariant culture, i.e. "12.5" is read as
                    // 12.5; empty values leave the property unchanged.
                    oProduct.Width = decimal.Parse(oRs.get_Item("ProductWidth").sValue, CultureInfo.InvariantCulture);
                }
                if (!string.IsNullOrEmpty(oRs.get_Item("ProductLength").sValue))
                {
                    oProduct.Length = decimal.Parse(oRs.get_Item("ProductLength").sValue, CultureInfo.InvariantCulture);
                }
                if (!string.IsNullOrEmpty(oRs.get_Item("ProductHeight").sValue))
                {
                    oProduct.Height = decimal.Parse(oRs.get_Item("ProductHeight").sValue, CultureInfo.InvariantCulture);
                }


                if (!string.IsNullOrEmpty(oRs.get_Item("ProductWeight").sValue))
                {
                    // Weight is parsed with the current culture, unlike the three dimensions
                    // above; a profile mapping for Weight can override it later.
                    oProduct.Weight = decimal.Parse(oRs.get_Item("ProductWeight").sValue);
                }
                // use active field
                if (oRs.get_Item("InActive").lValue == -1)
                {
                    oProduct.Active = false;
                }
                else
                {
                    oProduct.Active = true;
                }
                
                // The cursor is reset to the first row before Taxation is read.
                oRs.MoveFirst();

                // Taxrates ermittlen
                string dSQLTaxFilter = DataTools.gsClauseAnd(string.Empty, "ShopID=" + lShopID.ToString());
                dSQLTaxFilter = DataTools.gsClauseAnd(dSQLTaxFilter, "TaxID=" + oRs.get_Item("Taxation").lValue.ToString());
                oProduct.TaxId = DataMethods.gsGetDBValue(oClientInfo, "ShopValue", "tdSCShopTaxProducts", dSQLTaxFilter, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            }


            return true;
        }

        /// <summary>
        /// Vergleicht die in den Profileinstellungen vereinbarten Produkt-Feldzuordnungen 
        /// mit den Artikeldaten, die aus dorraDor an den Web-Shop zu übergebenden werden sollen.
        /// </summary>
        /// <param name="oClientInfo">Client</param>
        /// <param name="oFields">Feldzuordnung</param>
        /// <param name="oProduct">zu übergenes Produkt</param>
        /// <param name="sErrors">Errorhandling</param>
        /// <returns></returns>
        private ProductEntity applyProductFieldAssignments(ClientInfo oClientInfo, Dictionary<string, string> oFields, ProductEntity oProduct,
                ref List<string> sErrors)
        {
            ShopConnectorGeneral.CreateLogEntry(oClientInfo, "applyProductFieldAssignments start", null, 0, wfEnumEventLogEntryTypes.Information);
            foreach (KeyValuePair<string, string> oField in oFields) // normale artikelfelder wie ean
            {
                string deValue = oField.Value;
                string rem = oField.Key;
                try
                {
                    
                    // Keys without the "ATTR_" prefix address regular product fields; prefixed
                    // keys become custom fields.
                    if (!rem.StartsWith("ATTR_"))
                    {
                        if (rem.Contains('.'))
                        {
                            string[] remParts = rem.Split(new char[] { '.' });
                            if (remParts.Count() > 1)
                            {
                                sErrors.Add("Fehler beim Mapping von '" + rem + "'. Keine Unterobjekte erlaubt.");
                                break;
                            }
                        }
                        else
                        {
                            // siehe MappingHelper
                            dynamic oUpdatedProduct;
                            // ListPrice and Weight are handled directly; every other key is
                            // delegated to MappingHelper.moMapValue.
                            switch (rem)
                            {
                                // ListPrice sets a list price with equal gross and net on the
                                // first price of the first tier price entry, in the main price's
                                // currency. With no tier prices First() throws, which ends up as a
                                // mapping error for this field.
                                case "ListPrice":
                                    if (oProduct.PriceNet.Count() > 0)
                                    {
                                        ProductEntity.Price pricenet = new ProductEntity.Price();
                                        // Decimal.Parse uses the current culture here, so the
                                        // mapped value must be written in that format.
                                        pricenet.gross = Decimal.Parse(deValue);
                                        pricenet.net = Decimal.Parse(deValue);
                                        pricenet.currencyId = oProduct.PriceNet.First().currencyId;
                                        pricenet.linked = true;

                                        oProduct.Prices.First().Price.First().listPrice = pricenet;
                                    }
                                    break;
                                case "Weight":
                                    oProduct.Weight = decimal.Parse(deValue);
                                    break;
                                default:
                                    // The helper must return an object of the same type as the
                                    // product; anything else, including null, is reported as a
                                    // mapping error while oProduct stays unchanged.
                                    oUpdatedProduct = dorrador.FrontendApp.ShopConnectorShopware.V6.Helper.MappingHelper.moMapValue(oProduct, rem, deValue, ref sErrors);
                                    if (oUpdatedProduct != null && oUpdatedProduct.GetType().Equals(oProduct.GetType()))
                                    {
                                        oProduct = oUpdatedProduct;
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
                        // remove "ATTR_"
                        string refName = rem.Replace("ATTR_", string.Empty);

                        // Wenn CustomFields leer, davor leeres ExpandableOjbect schieben
                        if (oProduct.CustomFields == null)
                        {
                            // CustomFields is created on first use as an ExpandoObject, so values
                            // can be added by name; a later mapping with the same name overwrites
                            // the earlier value.
                            oProduct.CustomFields = new System.Dynamic.ExpandoObject();
                        }

                        ((IDictionary<string, object>)oProduct.CustomFields)[refName] = deValue;
                    }
                }
                catch (Exception ex)
                {
                    // The error text includes the field, the value and the exception message, and
                    // processing continues with the next mapping.
                    sErrors.Add("Fehler beim Mapping des Feldes: '" + rem + "' mit Wert '" + deValue + "'" + ex.Message);
                }
            }
            return oProduct;
        }
        #endregion

        #region Private methods
        /// <summary>
        /// returns the catalogs in which the product is included
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lShopID"></param>
        /// <param name="lProductID"></param>
        /// <returns>first string = shopCategoryId</returns>
        protected List<IDOnly> moGetCategories(ClientInfo oClientInfo, int lShopID, int lProductID)
        {
            // Turns the shop catalog IDs of the product into IDOnly entries. It returns null
            // rather than an empty list when the product is in no catalog of this shop.
            string[] gasCatalogs = oGetProductCatalogArray(oClientInfo, lShopID, lProductID);
            if (gasCatalogs.Count() < 1)
            {
                return null;
            }
            else
            {
                List<IDOnly> catalogListString__ = new List<IDOnly>();
                for (int i = 0; i < gasCatalogs.Length; i++)
                {
                    catalogListString__.Add(new IDOnly()
                    {
                        id = gasCatalogs[i]
                    });

                }

                return catalogListString__;
            }
        }

        /// <summary>
        /// retrieves the catalogs in which the product is assigned
        /// </summary>
        /// <param name="oClientInfo">ClientInfo</param>
        /// <param name="lShopID">ShopID</param>
        /// <param name="lProductID">ProductID</param>
        /// <returns>array of shopcategory ID's</returns>
        protected static string[] oGetProductCatalogArray(ClientInfo oClientInfo, int lShopID, int lProductID)
        {
            //Holen der ShopCatalogIDs, die dem Produkt zugewiesen sind
            string sCatalogTables = "tdSCCatalogs INNER JOIN tdProductCatalogProducts ON " +
                    " tdSCCatalogs.CatalogID=tdProductCatalogProducts.CatalogID ";
            string sProductTableFields = "tdSCCatalogs.ShopCatalogID, tdProductCatalogProducts.ProductSortOrder ";
            string sWhereClause = DataTools.gsClauseAnd(string.Empty, " tdProductCatalogProducts.ProductID=" + lProductID.ToString());
            sWhereClause = DataTools.gsClauseAnd(sWhereClause, " tdSCCatalogs.ShopID=" + lShopID.ToString());

            Recordset oRs = DataMethods.grsGetDBRecordset(oClientInfo, sProductTableFields, sCatalogTables, sWhereClause, "", "",    PublicEnums.wfEnumDataSources.wfDataSourceData);
            // The array size comes from RecordCount, and the loop fills one slot per row in
            // recordset order.
            string[] gasCatalog = new string[oRs.RecordCount];
            int i = 0;
            while (!oRs.EOF)
            {
                gasCatalog[i] = oRs.get_Item("ShopCatalogID").sValue;
                i++;
                oRs.MoveNext();
            }
            return gasCatalog;
        }

        /// <summary>
        /// returns the images assigned to the product
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lShopID"></param>
        /// <param name="lProductID"></param>
        /// <returns></returns>
        protected List<MediaEntity> moGetProductMedia(ClientInfo oClientInfo, int lShopID, int lProductID, string sProductMediaFolderID)
        {
            return moGetProductMedia(oClientInfo, lShopID, lProductID, 0, sProductMediaFolderID);
        }

        /// <summary>
        /// returns the images assigned to the product
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lShopID"></param>
        /// <param name="lProductID"></param>
        /// <returns></returns>
        protected List<MediaEntity> moGetProductMedia(ClientInfo oClientInfo, int lShopID, int lProductID, int lVariantID, string sProductMediaFolderID)
        {
            try
            {
                List<MediaEntity> oMedia = null;
                string sWhereClause;

                string sProductTableFields;
                string sProductTables;

                // Variant images are documents referenced by the variant ID with reference type 38
                // and marked as main picture; product images are web-shop product documents
                // flagged as master or detail picture. Private documents are excluded in both
                // cases.
                if (lVariantID > 0)
                {
                    sProductTableFields = "doc.DocumentID, doc.DocumentType,doc.DocumentPath, doc.DocumentDesc, doc.DocumentTypeDesc ";
                    sProductTables = " tdDocuments AS doc  INNER JOIN tdDocumentReferences AS dr ON doc.DocumentID = dr.DocumentID ";

                    sWhereClause = DataTools.gsClauseAnd(string.Empty, "dr.ReferenceID=" + lVariantID.ToString());
                    sWhereClause = DataTools.gsClauseAnd(sWhereClause, "dr.TypeID=38 AND (PrivateDocID = 0 or PrivateDocID is null or PrivateDocID = -1) and (dr.IsMainPicture = -1)");
                }
                else
                {
                    sProductTableFields = " pd.Master, pd.Detail,  doc.DocumentID, doc.DocumentType,doc.DocumentPath, doc.DocumentDesc, doc.DocumentTypeDesc ";
                    sProductTables = " tdDocuments doc  INNER JOIN tdWebShopProductDocuments pd ON doc.DocumentID = pd.DocumentID ";

                    sWhereClause = DataTools.gsClauseAnd(string.Empty, "pd.ProductID=" + lProductID.ToString());
                    sWhereClause = DataTools.gsClauseAnd(sWhereClause, "(PrivateDocID = 0 or PrivateDocID is null or PrivateDocID = -1) and (pd.Master = -1 or pd.Detail = -1)");
                }
                

                // Rows are ordered by DocumentID, which fixes the image order and therefore the
                // positions and cover assigned by the callers.
                Recordset oRs = DataMethods.grsGetDBRecordset(oClientInfo, sProductTableFields, sProductTables, sWhereClause, "", "doc.DocumentID",
                    PublicEnums.wfEnumDataSources.wfDataSourceData);

                // If variant has no image get product image
                if (oRs.EOF && lVariantID == 0)
                {
                    sProductTables = " tdDocuments doc  INNER JOIN tdDocumentReferences pd ON doc.DocumentID = pd.DocumentID ";
                    sProductTableFields = "doc.DocumentID, doc.DocumentType,doc.DocumentPath, doc.DocumentDesc, doc.DocumentTypeDesc ";

                    sWhereClause = DataTools.gsClauseAnd(string.Empty, "pd.ReferenceID=" + lProductID.ToString());
                    sWhereClause = DataTools.gsClauseAnd(sWhereClause, "(PrivateDocID = 0 or PrivateDocID = -1 or PrivateDocID is null) and pd.IsMainPicture=-1");

                    oRs = DataMethods.grsGetDBRecordset(oClientInfo, sProductTableFields, sProductTables, sWhereClause, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                }

                // An empty list signals "no pictures"; null is kept for failures.
                if (oRs.EOF) return new List<MediaEntity>();

                // The result holds one media ID per document row, in row order.
                oMedia = new List<MediaEntity>();
                

                // For each document: read the binary data, create an empty media entity with a new
                // ID in the given folder, then upload the file into it.
                while (!oRs.EOF)
                {
                    // gfetch image as binary data
                    byte[] arrDocumentData = DocumentTools.galGetDocumentBinaryData(oClientInfo, oRs.get_Item("DocumentID").lValue);

                    // create id for media
                    string sShopMediaId = System.Guid.NewGuid().ToString("N");

                    // extract extension
                    string extension = System.IO.Path.GetExtension(oRs.get_Item("DocumentPath").sValue);
                    // The document description is sent as the file name together with the original
                    // file extension.
                    string sDescription = oRs.get_Item("DocumentDesc").sValue;

                    var oMediaResource = new MediaResource(restService);
                    
                    MediaEntity oResult = oMediaResource.Create(oClientInfo, lShopID, new MediaEntity() {
                        Id = sShopMediaId,
                        MediaFolderId = sProductMediaFolderID
                    });

                    IRestResponse response = oMediaResource.Upload(oClientInfo, lShopID, sShopMediaId, sDescription, extension, arrDocumentData);
                    // A failed upload is logged. Only the duplicate-file-name error gets special
                    // handling; after any other failure the new media ID is still added to the
                    // result.
                    if (!response.IsSuccessful)
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler bei der Bildübertragung: " + response.Content, null, lShopID, wfEnumEventLogEntryTypes.Error);

                        var oError = JsonConvert.DeserializeObject<ErrorResponse>(response.Content);
                        var oResultErrors = oError.errors;

                        // If the shop already has a file with that name, the existing media is
                        // found by name and extension and overwritten with the new data, the
                        // just-created empty media is deleted, and the existing ID is used
                        // instead.
                        if (oResultErrors?.Any(e => e.Code == "CONTENT__MEDIA_DUPLICATED_FILE_NAME") == true)
                        {
                            var duplicatedError = oError.errors?.Find(e => e.Code == "CONTENT__MEDIA_DUPLICATED_FILE_NAME");

                            // überschreibe
                            string sShopExistingMediaId = oMediaResource.GetMediaIdByFilename(oClientInfo, lShopID, sDescription, extension);
                            response = oMediaResource.Upload(oClientInfo, lShopID, sShopExistingMediaId, sDescription, extension, arrDocumentData);
                            // When the overwrite also fails, the first error returned is thrown,
                            // which makes the whole method return null.
                            if (!response.IsSuccessful)
                            {
                                oError = JsonConvert.DeserializeObject<ErrorResponse>(response.Content);
                                var ex = oError.errors?.FirstOrDefault();
                                if (ex != null)
                                {
                                    throw new Exception(ex.Status + " " + ex.Title + " " + ex.Description);
                                }
                            }

                             //delete new file
                            oMediaResource.Delete(oClientInfo, lShopID, sShopMediaId);
                            sShopMediaId = sShopExistingMediaId;
                        }
                    }

                    var tmpMedia = new MediaEntity();
                    tmpMedia.Id = sShopMediaId;
                    oMedia.Add(tmpMedia);
                    oRs.MoveNext();
                }

                return oMedia;
            }
            catch (Exception ex)
            {
                // Any exception ends the method with null after it is logged through LogSysEvent;
                // callers read null as a failure and leave existing shop media unchanged.
                var loggedInfo = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim hinzufügen eines Artikelbildes") + ": " + ex.Message;
                oClientInfo.LogSysEvent(loggedInfo);
                return null;
            }
        }

        /// <summary>
        /// Exports product relations (additional and alternative products) for the products of one
        /// catalog, or its subtree, as Shopware cross-selling entries on the main product. Each
        /// relation row is handled on its own, and a failing row is counted and logged. The three
        /// counters are stored as client values, and the result is false when any row failed.
        /// </summary>
        public bool ExportProductLinks(ClientInfo oClientInfo, int lShopID, int lProductProfileID, int lProductCatalogID, bool bTransferSubCatalogs)
        {
            string sShopLinkedProductID;
            string sShopMainProductID;
            string sMainProductNr;
            int lSubProduktID;
            string sSubProductNr;
            string sQuantity;
            int lProductExports = 0;
            int lProductExportErrors = 0;
            int lProductExportCount = 0;
            int lMainProductID;
            bool bExportErrors = false;
            string sTreeFilter = "";

            string sCatalogTree = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "CatalogTree", "tdProductCatalogs", "CatalogID=" + lProductCatalogID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            
            // With sub-catalogs the filter is the half-open string range from sCatalogTree up to
            // the next position returned by gsBuildNextPositionCatalogTree, which covers the
            // catalog and every tree key that sorts between the two; otherwise only exact tree
            // matches are used.
            if (bTransferSubCatalogs == true)
            {
                string strNextPosCatalogTree = ShopConnectorCatalogFunctions.gsBuildNextPositionCatalogTree(sCatalogTree);
                sTreeFilter = DataTools.gsClauseAnd(string.Empty, "CatalogTree" + ">=" + DataTools.gsStr2Sql(sCatalogTree));
                sTreeFilter = DataTools.gsClauseAnd(sTreeFilter, "CatalogTree" + "<" + DataTools.gsStr2Sql(strNextPosCatalogTree));
            }
            else
                sTreeFilter = DataTools.gsClauseAnd(string.Empty, "CatalogTree" + (DataTools.gsStr2Sql(sCatalogTree) == null ? " IS NULL " : (" = " + DataTools.gsStr2Sql(sCatalogTree))));

            // Joins web-shop products in the catalogs to their relations of types 1 and 2, with
            // sub products present in tdSCProducts, plus both products' numbers for logging.
            string cSplitJoinTables = " tdWebShopProducts wsprod INNER JOIN tdProductCatalogProducts catprod ON " +
                                      "catprod.ProductID = wsprod.ProductID "+
                                      " INNER JOIN tdProductCatalogs cat ON " +
                                      "cat.CatalogID = catprod.CatalogID "+
                                      " INNER JOIN tdProductProducts pp ON " +
                                      "wsprod.ProductID = pp.MainProductID AND "+
                                      "RelationType IN (1,2) " +
                                      " AND SubProductID IN (SELECT ProductID FROM tdSCProducts)" +
                                      " INNER JOIN tdProducts p ON wsprod.ProductID = p.ProductID"+
                                      " INNER JOIN tdProducts p2 ON pp.SubProductID = p2.ProductID";

            string sSplitJoinFields = " DISTINCT wsprod.ProductID, pp.MainProductID, pp.Quantity, pp.SubProductID, pp.RelationType, pp.Quantity, p.ProductNumber As MainProductNumber, "+
                                      "p2.ProductNumber AS SubProductNumber";
            

            ShopConnectorProduct oShopConnectorProduct = new ShopConnectorProduct ( );
            Recordset oRs = DataMethods.grsGetDBRecordset(oClientInfo, sSplitJoinFields, cSplitJoinTables, sTreeFilter, "", "wsprod.ProductID",    PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!oRs.EOF)
            {          
                
                lMainProductID = oRs.get_Item("MainProductID").lValue;
                lSubProduktID = oRs.get_Item("SubProductID").lValue;
                sMainProductNr = oRs.get_Item("MainProductNumber").sValue;
                sSubProductNr = oRs.get_Item("SubProductNumber").sValue;
                sQuantity = oRs.get_Item("Quantity").sValue;

                try
                {
                    // Both main and sub product must already be mapped for this shop at product
                    // level; a missing one throws and is counted as an error for this row.
                    oShopConnectorProduct = new ShopConnectorProduct();
                    if (!oShopConnectorProduct.bLoad(oClientInfo, lShopID, lMainProductID, 0))
                    {
                        throw new System.Exception(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Hauptartikel ist nicht noch nicht übertragen worden."));
                    }
                    sShopMainProductID = oShopConnectorProduct.oMember.get_sProp("ShopProductID", "");          
                    oShopConnectorProduct = new ShopConnectorProduct();
                    if (!oShopConnectorProduct.bLoad(oClientInfo, lShopID, lSubProduktID, 0))
                    {
                        throw new System.Exception(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Zusatzartikel ist nicht noch nicht übertragen worden."));
                    }
                    sShopLinkedProductID = oShopConnectorProduct.oMember.get_sProp("ShopProductID", "");
                    ShopConnectorConfig oShopConnectorConfig = new ShopConnectorConfig( );
                    // A configuration load failure returns false at once, without writing the
                    // counters to the client values.
                    if (!oShopConnectorConfig.bLoad(oClientInfo, lShopID))
                    {
                        oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der ShopConfiguration"));
                        return false;
                    }

                    // check if crosselling or accessory
                    ProductEntity oRsLoadedProducts = resource.GetCrossSellingProducts(oClientInfo, lShopID, sShopMainProductID);
                    string relationName = string.Empty;
                    // The cross-selling name is the translated relation name; any other relation
                    // type leaves the name empty.
                    switch (oRs.get_Item("RelationType").lValue)
                    {
                        case (int)ConnectorEnums.ShopConnectorRelationType.wfEnumSCRTAdditionalProduct:
                            relationName = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Zusatzartikel");
                            break;
                        case (int)ConnectorEnums.ShopConnectorRelationType.wfEnumSCRTAlternativeProduct:
                            relationName = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Alternativartikel");
                            break;
                    }

                    // The cross-selling resource is addressed below the main product, so create
                    // and update act on that product's cross-sellings.
                    ShopwareResource<CrossSelling> oCrossSellingResource = new ShopwareResource<CrossSelling> ( restService, "product/" + sShopMainProductID + "/" + CrossSelling.apiPath );

                    CrossSelling oCrossSelling = null;
                    // Cross-sellings are matched by name, so a different translation of the
                    // relation name leads to a new entry. When the name exists more than once,
                    // Single throws and the row counts as an error.
                    if ( oRsLoadedProducts.CrossSellings == null ||    !oRsLoadedProducts.CrossSellings.Any(x => x.Name == relationName))
                    {
                        oCrossSelling = new CrossSelling(System.Guid.NewGuid().ToString("N"), relationName,1,true, "productList","price","ASC");
                        // A new cross-selling gets a client-generated ID, type "productList",
                        // sorting by price ascending, and is created before products are assigned.
                        oCrossSelling = oCrossSellingResource.Create(oClientInfo, lShopID, oCrossSelling);
                        
                    }
                    else
                    {  oCrossSelling = oRsLoadedProducts.CrossSellings.Single(x => x.Name == relationName);  }

                    // if NO assigned Products!
                    if( oCrossSelling.AssignedProducts== null)
                    {
                            oCrossSelling.AssignedProducts = new List<CrossSelling.AssignedProduct>();
                    }

                   // create if not available
                   if (!oCrossSelling.AssignedProducts.Any(x => x.ProductId == sShopLinkedProductID))
                   {
                        // write result
                        int position = oCrossSelling.AssignedProducts.Count() + 1;
                        oCrossSelling.AssignedProducts.Add(new CrossSelling.AssignedProduct ( System.Guid.NewGuid().ToString("N")  , oCrossSelling.Id, sShopLinkedProductID, position ));

                        CrossSelling oRsExportCrossSellings = oCrossSellingResource.Update(oClientInfo, lShopID, oCrossSelling);
                        // Increase count only when upload was done because of relation
                        lProductExportCount++;
                   }
                }
                catch (Exception ex)
                {
                    lProductExportErrors++;
                    bExportErrors = true;
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Artikelverbindung konnte nicht übermittelt werden: Hautpartikel: " + sMainProductNr + " Zusatzartikel: " + sSubProductNr,
                           ex, lShopID, wfEnumEventLogEntryTypes.Warning);
                }

                lProductExports++;
                oRs.MoveNext();

            }


            // The counters are stored as client values for the caller to read after the export.
            ClientValues.gbSetClientValue(oClientInfo, "ShopConnectorProductExport_AdditionalProductsOK", lProductExports);
            ClientValues.gbSetClientValue(oClientInfo, "ShopConnectorProductExport_AdditionalProductsError", lProductExportErrors);
            ClientValues.gbSetClientValue(oClientInfo, "ShopConnectorProductExport_AdditionalProductsCount", lProductExportCount);

            return !bExportErrors;

        }

        /// <summary>
        /// Overload that treats the price list as a net list (price type 0), so no tax is removed.
        /// </summary>
        protected decimal moGetBasePrice(ClientInfo oClientInfo, int lShopID, int lProductID, int lVariantID, int lPriceListID)
        {
            return moGetBasePrice(oClientInfo, lShopID, lProductID, lVariantID, lPriceListID, 0);
        }

     
        /// <summary>
        /// Reads the base price, i.e. the row with Quantity 0 for the exact product, variant and
        /// price list. For price types other than 0, tax is removed so a net price is always
        /// returned. No matching row yields 0, which callers treat as "no price".
        /// </summary>
        protected decimal moGetBasePrice(ClientInfo oClientInfo, int lShopID, int lProductID, int lVariantID, int lPriceListID, int lPriceType)
        {
            string sTables = " tdPriceListProducts INNER JOIN tdPriceLists " +
                    " ON tdPriceListProducts.PriceListID=tdPriceLists.PriceListID ";

            string sFields = " Quantity, Price ";

            string sWhereClause = DataTools.gsClauseAnd(string.Empty, "tdPriceListProducts.ProductID=" + lProductID.ToString());
            sWhereClause = DataTools.gsClauseAnd(sWhereClause, "tdPriceListProducts.PriceListID=" + lPriceListID.ToString());
            sWhereClause = DataTools.gsClauseAnd(sWhereClause, "tdPriceListProducts.VariantID=" + lVariantID.ToString());
            sWhereClause = DataTools.gsClauseAnd(sWhereClause, "tdPriceListProducts.Quantity=0");

            Recordset oRs = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sWhereClause, "", "Quantity",
                        PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Only the first row is used if the query returns more than one.
            if (!oRs.EOF)
            {
                decimal cPrice = oRs.get_Item("Price").cValue;
                if (lPriceType == 0)
                {
                    return cPrice;
                }
                else
                {
                    int lTaxGroup = dorrador.Sys.Main.Tax.glGetTaxGroup(oClientInfo, true, lProductID, 1, "", -1);
                    int lTaxKeyID = dorrador.Sys.Main.Tax.glGetTaxKey(oClientInfo, lTaxGroup, "", oClientInfo.oClientProperties.dtBookingDate);
                    // Brutto Preise: müssen als Nettpreise übergeben werden
                    cPrice = cPrice - dorrador.Sys.Main.Tax.gcGetTaxValue2(oClientInfo, lTaxKeyID, cPrice, false);
                    return cPrice;
                }
            }
            else
                return 0;
        }

        #endregion

        #region still used??

        /// <summary>
        /// Pushes only the stock of one product or variant to the shop, using the mapping table to
        /// find the shop ID. When the stock calculation reports a dimension without stock, nothing
        /// is sent and true is returned; otherwise the result of the stock update is returned.
        /// </summary>
        public bool UpdateStock(ClientInfo oClientInfo, int lProductID, int lVariantID, int lShopID, string sProductStockWarehouse, int lProductStockCalc,
                    int lNegStockConfig, string sNegStockAttr, int lNullStockConfig, string sNullStockAttr, bool bOverrideStockBackorder)
        {

            string sShopProductID = string.Empty;
            bool bDimensionWithoutStock = false;


            ShopConnectorConfig oShopConnectorConfig = new ShopConnectorConfig();
            // A configuration load failure is reported but does not stop the method; the division
            // is then read from the unloaded configuration object.
            if (!oShopConnectorConfig.bLoad(oClientInfo, lShopID))
            {
                oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der ShopConfiguration"));
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Laden der ShopConfiguration", null, lShopID, dorrador.Sys.Tools.wfEnumEventLogEntryTypes.Error);
            }
            int lDivisionID = oShopConnectorConfig.oMember.get_lProp("DivisionID");

            string sSKU = string.Empty;
            // Variant 0 updates the main product through ShopProductID; a variant updates its own
            // shop entity through ShopVariantID. A missing mapping yields an empty ID.
            if (lVariantID == 0)
            {
                sSKU = DataMethods.gsGetDBValue(oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + lProductID.ToString(), "",
                        PublicEnums.wfEnumDataSources.wfDataSourceData);
                sShopProductID = DataMethods.gsGetDBValue(oClientInfo, "ShopProductID", "tdSCProducts", "ProductID=" + lProductID.ToString() + " AND VariantID=0 AND ShopID=" + lShopID.ToString(), "",
                        PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
            else
            {
                // This SKU only appears in the log entry below and is not sent to the shop.
                sSKU = lProductID.ToString() + "-" + lVariantID.ToString();
                sShopProductID = DataMethods.gsGetDBValue(oClientInfo, "ShopVariantID", "tdSCProducts", "ProductID=" + lProductID.ToString() + " AND VariantID=" + lVariantID.ToString() + " AND ShopID=" + lShopID.ToString(), "",
                        PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
            ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Update SKU: " + sSKU, null, lShopID, dorrador.Sys.Tools.wfEnumEventLogEntryTypes.Information);

            var oStock = ShopConnectorProduct.gcGetProductAvailableStock(
                oClientInfo,
                lShopID,
                lProductID,
                lVariantID,
                sProductStockWarehouse,
                lProductStockCalc,
                lNegStockConfig,
                sNegStockAttr,
                lNullStockConfig,
                sNullStockAttr,
                ref bDimensionWithoutStock,
                lDivisionID,
                0
                );
            // Decimal.ToInt32 truncates toward zero, e.g. 7.8 becomes 7.
            int iStock = decimal.ToInt32(oStock);


            // The stock calculation sets bDimensionWithoutStock through the ref argument; when it
            // is set, no stock is sent.
            if (!bDimensionWithoutStock)
            {
                return resource.UpdateStock(oClientInfo, lShopID, sShopProductID, iStock);
            }
            return true;
        }
        /// <summary>
        /// Deletes the shop entity with the entity's Id; the local mapping row is not touched.
        /// </summary>
        public bool Delete(ClientInfo oClientInfo, int lShopID, ProductEntity entity)
        {
            return resource.Delete(oClientInfo, lShopID, entity.Id);
        }

        /// <summary>
        /// Holt Staffelpreise der lPriceList
        /// </summary>
        protected List<ProductEntity.AdvancedPrice> moGetTierPrices(ClientInfo oClientInfo, int lShopID, int lProductID, int lVariantID, int lPriceListID,
                    string sDefaultPriceRuleId)
        {
            string currency = DataMethods.gsGetDBValue(oClientInfo, "ShopValue", "tdSCShopCurrencies", "ShopID = " + lShopID.ToString() + " AND ShopDefaultCurrency = -1", "",
                        PublicEnums.wfEnumDataSources.wfDataSourceData);

            // The list's price type is read here again; any value other than 0 means the stored
            // prices are gross.
            int pricetype = DataMethods.glGetDBValue(oClientInfo, "PriceType", "tdPricelists", "PriceListID=" + lPriceListID.ToString(), 0,
                    PublicEnums.wfEnumDataSources.wfDataSourceData);

            int lTaxGroup = dorrador.Sys.Main.Tax.glGetTaxGroup(oClientInfo, true, lProductID, 1, "", -1);
            int lTaxKeyID = dorrador.Sys.Main.Tax.glGetTaxKey(oClientInfo, lTaxGroup, "", oClientInfo.oClientProperties.dtBookingDate);

            // Quantity price rows for the product/variant are fetched; the base price row is not
            // part of this set, as the comment below states.
            Recordset oRs = dorrador.FrontendApp.ShopConnector.ShopConnectorTools.grsGetProductPrices(oClientInfo, lProductID, lVariantID, lPriceListID,
                    true);

            // ab hier ist kein StandardPreis enthalten
            List < ProductEntity.AdvancedPrice > prices = new List<ProductEntity.AdvancedPrice>();
            if (!oRs.EOF)
            {

                // Tier prices need a price rule in the shop, so rows without a configured rule ID
                // stop the export instead of being sent incompletely.
                if (string.IsNullOrEmpty(sDefaultPriceRuleId)) throw new Exception("Standard Preisregel ID (DefaultPriceRuleId) nicht gesetzt. Ohne diese keine Staffelpreise möglich.");

                ProductEntity.AdvancedPrice lastPrice = null;
                while (!oRs.EOF)
                {
                    // The quantity is a decimal and is floored to an int for QuantityStart, e.g.
                    // 9.5 becomes 9.
                    decimal quantity = oRs.get_Item("Quantity").cValue;
                    decimal cprice = oRs.get_Item("Price").cValue;

                    // Gross list prices are reduced to net first, so the net/gross pair sent is
                    // always calculated from a net value.
                    if (pricetype != 0) // if gross price
                    {
                        cprice -= dorrador.Sys.Main.Tax.gcGetTaxValue2(oClientInfo, lTaxKeyID, cprice, false);
                    }

                    decimal gross_p = cprice + dorrador.Sys.Main.Tax.gcGetTaxValue2(oClientInfo, lTaxKeyID, cprice, true);

                    // price_1
                    ProductEntity.Price price1 = new ProductEntity.Price()
                    {
                        net = cprice,
                        currencyId = currency,
                        gross = gross_p,
                        linked = true,
                    };

                    // price_1
                    ProductEntity.AdvancedPrice prices_1 = new ProductEntity.AdvancedPrice()
                    {
                        RuleId = sDefaultPriceRuleId,
                        QuantityStart = Decimal.ToInt32(Decimal.Floor(quantity)),
                    };

                    // Each new tier closes the previous one just below its own start, e.g. rows at
                    // 1, 10 and 50 give 1–9, 10–49 and 50 and up; this holds only when the rows
                    // come in ascending quantity.
                    if ( lastPrice != null ) lastPrice.QuantityEnd = prices_1.QuantityStart - 1 ;

                    prices_1.Price.Add(price1);
                    prices.Add(prices_1);

                    lastPrice = prices_1;    

                    oRs.MoveNext();
                }
                
                // The last tier gets no upper bound, so it applies to any quantity from its start
                // upward.
                lastPrice.QuantityEnd = null;

                oRs.Close();
            }

            // An empty list means no tier prices; Export and VariantExport then send an empty
            // advanced price list, after the old ones were deleted on update.
            return prices;
        }
       
        #endregion
    }
}
