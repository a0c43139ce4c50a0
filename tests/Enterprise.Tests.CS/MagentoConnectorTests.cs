/*
 * Drives the Magento 2.3 connector against a local MagentoServer object that records what it
 * receives. Each test first points shop 947's APIURL at that server's BaseUrl and clears the
 * connector's mapping rows for the shop. It then calls the connector and checks both the server's
 * dictionaries and what the connector wrote back to the database. The server is disposed at the
 * end of each using block, so the stored URL only works inside it. Failure messages show the
 * shop's newest tdSCLogging entry.
 */
using static TestSession;
using dorrador.FrontendApp.ShopConnectorMagento.V2_3;
using dorrador.Sys.Data;
using Newtonsoft.Json.Linq;
using Xunit;

// 047 Magento 2.3 connector against the stand-in shop stubs/MagentoServer (shop 947, product
// profile 947 in db/schema.sql, section 047): a product is exported, and an order of it placed
// in the shop is imported into a sales order.
public class MagentoConnectorTests
{
    [Fact]
    public void ProductIsExportedAndAnOrderOfItBecomesASalesOrder()
    {
        var oClientInfo = goSession();
        using (var oShop = new MagentoServer.MagentoServer())
        {
            // Each server instance has its own BaseUrl, so the shop row must be updated in every
            // test before the connector reads it.
            DataMethods2.glDBExecutePQ(oClientInfo, "UPDATE tdSCShops SET APIURL=@URL WHERE ShopID=947", new QueryParams("URL", oShop.BaseUrl));
            // With no tdSCProducts rows for shop 947, the export starts from no mapped products.
            DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdSCProducts WHERE ShopID=@ShopID", new QueryParams("ShopID", 947));
            var oConnector = new Magento();

            // Returns the shop's product ID, which the assertion expects to be positive. 9471 is
            // the article and 947 the product profile.
            int lShopProductID = oConnector.glExportProduct(oClientInfo, "<Params><txtProductProfileID>947</txtProductProfileID></Params>", 9471);
            Assert.True(lShopProductID > 0, DataMethods.gsGetDBValue(oClientInfo, "LogMessage", "tdSCLogging", "ShopID=947 ORDER BY LogID DESC"));
            // The server's Products dictionary is keyed by SKU, and the exported price must arrive
            // as 12.5.
            Assert.Equal(12.5m, (decimal)oShop.Products["P-9471"]["price"]);

            // The next numeric ShopOrderID for the shop (1 when there is none), so the new order
            // is not one the connector already holds.
            int lShopOrderID = DataMethods.glGetDBValue(oClientInfo, "COALESCE(MAX(CAST(ShopOrderID AS integer)),0)+1", "tdSCOrders", "ShopID=947");
            // The same address object serves as both the billing address and the shipping address
            // below.
            var oAddress = new JObject(new JProperty("entity_id", lShopOrderID), new JProperty("firstname", "Erika"), new JProperty("lastname", "Muster"),
                new JProperty("street", new JArray("Hauptstr. 1")), new JProperty("postcode", "10115"), new JProperty("city", "Berlin"), new JProperty("country_id", "DE"));
            // The order is placed in the server's Orders dictionary under its entity_id, which is
            // where the import fetches it from.
            oShop.Orders[lShopOrderID] = JObject.FromObject(new
            {
                entity_id = lShopOrderID, increment_id = "10000" + lShopOrderID, customer_email = "erika@example.com", state = "new", created_at = "2026-12-01 10:00:00", updated_at = "2026-12-01 10:00:00",
                order_currency_code = "EUR", base_grand_total = 25m, billing_address = oAddress, payment = new { method = "checkmo" },
                items = new[] { new { product_id = lShopProductID, sku = "P-9471", name = "Artikel 9471", product_type = "simple", qty_ordered = 2m, price = 12.5m } },
                extension_attributes = new { shipping_assignments = new[] { new { shipping = new { address = oAddress } } } }
            });

            int lConnectorOrderID = 0;
            // The key is the shop ID, a semicolon and the shop order ID. The connector's own order
            // ID comes back by ref and is passed to gbCreateSalesOrder.
            Assert.True(oConnector.gbImportOrder(oClientInfo, "947;" + lShopOrderID, ref lConnectorOrderID));
            Assert.True(oConnector.gbCreateSalesOrder(oClientInfo, lConnectorOrderID), DataMethods.gsGetDBValue(oClientInfo, "LogMessage", "tdSCLogging", "ShopID=947 ORDER BY LogID DESC"));
            // The created sales order is found through its ReferenceConnectorOrderID.
            int lOrderID = DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdSalesOrders", "ReferenceConnectorOrderID=" + lConnectorOrderID);
            Assert.Equal(9470, DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdSalesOrders", "OrderID=" + lOrderID));
            // The order is saved as a draft, its 2 pieces at the customer's price 10 (147) plus 19 % tax.
            Assert.Equal(23.8m, DataMethods.gcGetDBValue(oClientInfo, "OrderSumGross", "tdSalesOrders", "OrderID=" + lOrderID));
        }
    }

    [Fact]
    public void CatalogIsExportedAsACategoryUnderTheShopsRoot()
    {
        var oClientInfo = goSession();
        using (var oShop = new MagentoServer.MagentoServer())
        {
            DataMethods2.glDBExecutePQ(oClientInfo, "UPDATE tdSCShops SET APIURL=@URL WHERE ShopID=947", new QueryParams("URL", oShop.BaseUrl));
            DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdSCCatalogs WHERE ShopID=@ShopID", new QueryParams("ShopID", 947));
            // The catalog export takes its arguments as properties of a DynamicObject rather than
            // as XML text.
            var oParams = new dorrador.Sys.Tools.DynamicObject();
            oParams.set_Prop("ShopID", 947);
            oParams.set_Prop("CatalogID", 947);
            // Returns the shop's new category ID, which must be positive on success.
            int lCategoryID = new Magento().glExportCatalog(oClientInfo, oParams);
            Assert.True(lCategoryID > 0, DataMethods.gsGetDBValue(oClientInfo, "LogMessage", "tdSCLogging", "ShopID=947 ORDER BY LogID DESC"));
            Assert.Equal("Werkzeug", (string)oShop.Categories[lCategoryID]["name"]);
            // The category is placed under parent 2, which the test name calls the shop's root.
            Assert.Equal(2, (int)oShop.Categories[lCategoryID]["parent_id"]);
            // The shop's category ID is written back to tdSCCatalogs, linking catalog 947 to it.
            Assert.Equal(lCategoryID.ToString(), DataMethods.gsGetDBValue(oClientInfo, "ShopCatalogID", "tdSCCatalogs", "ShopID=947 AND CatalogID=947"));
        }
    }

    [Fact]
    public void OneConnectorSendsEachShopItsOwnToken()
    {
        var oClientInfo = goSession();
        // The second server is given its own Token. Both checks answering OK show that one
        // connector instance sends each shop the token that belongs to it.
        using (var oShop = new MagentoServer.MagentoServer())
        using (var oShop2 = new MagentoServer.MagentoServer { Token = "token-946" })
        {
            DataMethods2.glDBExecutePQ(oClientInfo, "UPDATE tdSCShops SET APIURL=@URL WHERE ShopID=947", new QueryParams("URL", oShop.BaseUrl));
            // Shop 946 exists only for this test, and the finally block deletes it.
            DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdSCShops (ShopID, APIURL, APIUserName, APIPassword) VALUES (946, @URL, 'admin', 'admin')", new QueryParams("URL", oShop2.BaseUrl));
            try
            {
                var oConnector = new Magento();
                Assert.Equal("OK", oConnector.gsCheckConnection(oClientInfo, 947));
                Assert.Equal("OK", oConnector.gsCheckConnection(oClientInfo, 946));
            }
            finally
            {
                DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdSCShops WHERE ShopID=@ShopID", new QueryParams("ShopID", 946));
            }
        }
    }
}
