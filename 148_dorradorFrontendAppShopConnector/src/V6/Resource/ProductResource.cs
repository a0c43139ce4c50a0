/*
 * Product calls built on the generic entity resource, with the base path "product". Plain get and
 * create come from the base class, searches go through maSearch, and calls on related entities
 * open their own resource on the same RestService. Those related entities are tier prices,
 * configurator settings and cross-sellings. Every method passes the client and shop id on to each
 * request it makes.
 */
using System.Collections.Generic;
using System.Linq;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Helper;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Product;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Search;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Search.Filter;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Service;
using dorrador.Sys.Data;
using RestSharp;

namespace dorrador.FrontendApp.ShopConnectorShopware.V6.Resource
{
    /// <summary>The shop's products with their variants, tier prices, configurator settings and cross-sellings.</summary>
    public class ProductResource : ShopwareResource<ProductEntity>
    {
        public ProductResource(RestService restService) : base(restService, "product") { }

        /// <summary>
        /// Runs one search on sEntity with a single equals filter on sField and returns the
        /// result's Data list. GetByNumber, GetVariants, DeleteProductPrices and
        /// GetConfiguratorSettings all go through it.
        /// </summary>
        List<T> maSearch<T>(ClientInfo oClientInfo, int lShopID, string sEntity, string sField, string sValue)
        {
            return new SearchResource<T>(restService, sEntity).Search(oClientInfo, lShopID,
                new SearchRequestBody { Filter = new List<Filter> { new EqualsFilter<string>(sField, sValue) } }).Data;
        }

        /// <summary>The product with the product number, null when the shop has none.</summary>
        public ProductEntity GetByNumber(ClientInfo oClientInfo, int lShopID, string sProductNumber)
        {
            // If several products share the number, the first entry of the search result is taken.
            return maSearch<ProductEntity>(oClientInfo, lShopID, "product", "productNumber", sProductNumber).FirstOrDefault();
        }

        public List<ProductEntity> GetVariants(ClientInfo oClientInfo, int lShopID, string sParentId)
        {
            // Finds the parent's children with one search request that filters products on
            // parentId.
            return maSearch<ProductEntity>(oClientInfo, lShopID, "product", "parentId", sParentId);
        }

        /// <summary>Creates the product as a variant of the parent.</summary>
        public ProductEntity CreateChild(ClientInfo oClientInfo, int lShopID, string sParentId, ProductEntity oVariant)
        {
            // This changes the passed entity itself: its ParentId is set before it is sent.
            oVariant.ParentId = sParentId;
            return Create(oClientInfo, lShopID, oVariant);
        }

        public bool UpdateStock(ClientInfo oClientInfo, int lShopID, string sProductId, int lStock)
        {
            // PATCH with an anonymous object holding only stock, so no other member of the product
            // is sent. The result only tells whether the request succeeded.
            return restService.Execute(oClientInfo, lShopID, sPath + "/" + sProductId, Method.PATCH, new { stock = lStock }).IsSuccessful;
        }

        /// <summary>Deletes all tier prices of the product.</summary>
        public void DeleteProductPrices(ClientInfo oClientInfo, int lShopID, string sProductId)
        {
            var oPrices = new ShopwareResource<IDOnly>(restService, "product-price");
            // Reads the price rows as IDOnly because only their ids are needed, then deletes them
            // with one request each.
            foreach (IDOnly oPrice in maSearch<IDOnly>(oClientInfo, lShopID, "product-price", "productId", sProductId))
                oPrices.Delete(oClientInfo, lShopID, oPrice.id);
        }

        /// <summary>The product with its cross-sellings and their assigned products.</summary>
        public ProductEntity GetCrossSellingProducts(ClientInfo oClientInfo, int lShopID, string sProductId)
        {
            ProductEntity oProduct = Get(oClientInfo, lShopID, sProductId);
            // A second request after the product itself, to product/{id}/cross-sellings; its list
            // replaces CrossSellings on the returned product.
            oProduct.CrossSellings = RestService.goGetData<List<CrossSelling>>(restService.Execute(oClientInfo, lShopID, sPath + "/" + sProductId + "/" + CrossSelling.apiPath, Method.GET));
            return oProduct;
        }

        public List<IDOnly> GetConfiguratorSettings(ClientInfo oClientInfo, int lShopID, string sProductId)
        {
            // Returns ids only; this list can be passed to DeleteConfiguratorSettings to remove
            // these rows.
            return maSearch<IDOnly>(oClientInfo, lShopID, "product-configurator-setting", "productId", sProductId);
        }

        public void DeleteConfiguratorSettings(ClientInfo oClientInfo, int lShopID, List<IDOnly> aSettings)
        {
            var oSettings = new ShopwareResource<IDOnly>(restService, "product-configurator-setting");
            // Sends one DELETE per entry; an empty list sends nothing.
            foreach (IDOnly oSetting in aSettings) oSettings.Delete(oClientInfo, lShopID, oSetting.id);
        }

        public ProductEntity.ProductConfiguratorSetting CreateConfiguratorSetting(ClientInfo oClientInfo, int lShopID, ProductEntity.ProductConfiguratorSetting oSetting)
        {
            // POSTs the setting with _response=true and returns the stored row as the shop
            // answered.
            return new ShopwareResource<ProductEntity.ProductConfiguratorSetting>(restService, "product-configurator-setting").Create(oClientInfo, lShopID, oSetting);
        }
    }
}
