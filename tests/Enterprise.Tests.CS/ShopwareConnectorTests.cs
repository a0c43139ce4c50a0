/*
 * Runs the connector's product and order adapters against an in-process shop server and reads
 * back, through Of(collection), the objects it received. goShop points the shop's API URL at that
 * server and deletes the shop's product links, so every test starts with no known shop products.
 * The server is disposed at the end of each using block. Product tests export products, variants
 * and product links; order tests put an order straight into the server's order collection with
 * msPlaceOrder and then import it. On failure, the assertion messages show the shop's latest log
 * entry.
 */
using static TestSession;
using System;
using System.Linq;
using dorrador.FrontendApp.ShopConnector;
using Newtonsoft.Json.Linq;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Service;
using dorrador.Sys.Data;
using Xunit;

// 148 Shopware 6 connector adapters against the stand-in shop stubs/ShopwareServer (shops 948
// for 6.4 and 949 for 6.0-6.3, product profiles 948/949 in db/schema.sql, section 148).
public class ShopwareConnectorTests
{
    /// <summary>
    /// Writes this server's BaseUrl as the shop's APIURL so the adapters reach it. Deleting
    /// tdSCProducts forgets earlier exports, so the first Export creates a product instead of
    /// updating one left from a previous run.
    /// </summary>
    static ShopwareServer.ShopwareServer goShop(ClientInfo oClientInfo, int lShopID)
    {
        var oShop = new ShopwareServer.ShopwareServer();
        var oParams = new QueryParams("URL", oShop.BaseUrl);
        oParams.AddParam("ShopID", lShopID);
        DataMethods2.glDBExecutePQ(oClientInfo, "UPDATE tdSCShops SET APIURL=@URL WHERE ShopID=@ShopID", oParams);
        DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdSCProducts WHERE ShopID=@ShopID", new QueryParams("ShopID", lShopID));
        return oShop;
    }

    /// <summary>
    /// The ORDER BY is appended to the condition so that the row with the highest LogID comes
    /// first; callers pass the result as a failure message.
    /// </summary>
    static string msLastLog(ClientInfo oClientInfo, int lShopID)
    {
        return DataMethods.gsGetDBValue(oClientInfo, "LogMessage", "tdSCLogging", "ShopID=" + lShopID + " ORDER BY LogID DESC");
    }

    [Fact]
    public void V6_4ProductIsExportedWithItsPriceIntoTheSalesChannel()
    {
        var oClientInfo = goSession("wf00000000-0000-0000-0000-000000000089");
        using (var oShop = goShop(oClientInfo, 948))
        {
            var oAdapter = new dorrador.FrontendApp.ShopConnectorShopware.V6_4.Adapter.ProductAdapter(new RestService());
            // A null result counts as a failed export, and the log message then explains it.
            var oResult = oAdapter.Export(oClientInfo, null, 948, 9471);
            Assert.True(oResult != null, msLastLog(oClientInfo, 948));
            // After the first export the shop holds exactly one product.
            var oProduct = oShop.Of("product").Values.Single();
            Assert.Equal("P-9471", (string)oProduct["productNumber"]);
            Assert.Equal(12.5m, (decimal)oProduct["price"][0]["net"]);
            // The shop's product ID is stored in tdSCProducts; this lets the second export find
            // the product and update it.
            Assert.Equal((string)oProduct["id"], DataMethods.gsGetDBValue(oClientInfo, "ShopProductID", "tdSCProducts", "ShopID=948 AND ProductID=9471"));
            // Exported again, the known shop product is updated, not created a second time.
            Assert.NotNull(oAdapter.Export(oClientInfo, null, 948, 9471));
            Assert.Equal((string)oProduct["id"], (string)oShop.Of("product").Values.Single()["id"]);
        }
    }

    [Fact]
    public void V6_4VariantsAreExportedUnderTheirParentWithTheirOptions()
    {
        var oClientInfo = goSession("wf00000000-0000-0000-0000-000000000089");
        using (var oShop = goShop(oClientInfo, 948))
        {
            var oAdapter = new dorrador.FrontendApp.ShopConnectorShopware.V6_4.Adapter.ProductAdapter(new RestService());
            var oParent = oAdapter.Export(oClientInfo, null, 948, 9481);
            Assert.True(oParent != null, msLastLog(oClientInfo, 948));
            // Variants are found by a parentId equal to the ID returned by the parent's export.
            // Each variant number is the parent's number, a dot and the variant's own number.
            var aVariants = oShop.Of("product").Values.Where(p => (string)p["parentId"] == oParent.Id).ToList();
            Assert.Equal(new[] { "P-9481.94811", "P-9481.94812" }, aVariants.Select(p => (string)p["productNumber"]).OrderBy(s => s));
            // Each variant's option ends up in a configurator setting; sorting makes the
            // comparison independent of creation order.
            Assert.Equal(new[] { "d0e1f2a3b4c5d6e7f8a9b0c1d2e3f401", "d0e1f2a3b4c5d6e7f8a9b0c1d2e3f402" },
                oShop.Of("product-configurator-setting").Values.Select(c => (string)c["optionId"]).OrderBy(s => s));
        }
    }

    [Fact]
    public void V6_4ProductLinkBecomesACrossSellingOfItsMainProduct()
    {
        var oClientInfo = goSession("wf00000000-0000-0000-0000-000000000089");
        using (var oShop = goShop(oClientInfo, 948))
        {
            // Links both products to fixed shop IDs made of a 26-character prefix and the product
            // ID padded to six digits. For example, 9471 gives "a0000000000000000000000000009471",
            // 32 characters in all.
            foreach (int lProductID in new[] { 9471, 9481 })
            {
                var oLink = new ShopConnectorProduct();
                oLink.oMember.set_Prop("ShopID", 948);
                oLink.oMember.set_Prop("ProductID", lProductID);
                oLink.oMember.set_Prop("ShopProductID", "a0000000000000000000000000" + lProductID.ToString("000000"));
                oLink.bInsert(oClientInfo);
                // Puts a product holding only this ID into the server, so both products exist on
                // both sides without an export.
                oShop.Of("product")[oLink.oMember.get_sProp("ShopProductID", "")] = new JObject(new JProperty("id", oLink.oMember.get_sProp("ShopProductID", "")));
            }
            var oAdapter = new dorrador.FrontendApp.ShopConnectorShopware.V6_4.Adapter.ProductAdapter(new RestService());
            Assert.True(oAdapter.ExportProductLinks(oClientInfo, 948, 948, 948, true), msLastLog(oClientInfo, 948));
            // The cross-selling is posted under the path of main product 9481 and lists 9471 as
            // its only assigned product.
            var oCrossSelling = oShop.Of("product/a0000000000000000000000000009481/cross-sellings").Values.Single();
            Assert.Equal("Zusatzartikel", (string)oCrossSelling["name"]);
            Assert.Equal("a0000000000000000000000000009471", (string)oCrossSelling["assignedProducts"].Single()["productId"]);
        }
    }

    [Fact]
    public void V6ProductIsExportedWithItsGrossPrice()
    {
        var oClientInfo = goSession("wf00000000-0000-0000-0000-000000000089");
        using (var oShop = goShop(oClientInfo, 949))
        {
            var oAdapter = new dorrador.FrontendApp.ShopConnectorShopware.V6.Adapter.ProductAdapter(new RestService());
            Assert.True(oAdapter.Export(oClientInfo, null, 949, 9471) != null, msLastLog(oClientInfo, 949));
            var oProduct = oShop.Of("product").Values.Single();
            // Net 12.50 of price list 947 plus 19 % tax.
            Assert.True(14.875m == (decimal)oProduct["price"][0]["gross"], oProduct.ToString());
            Assert.Equal("98432def39fc4624b33213a56b8c944d", (string)oShop.Of("product-visibility").Values.Single()["salesChannelId"]);
        }
    }

    [Fact]
    public void V6VariantsAreCreatedUnderTheirParentOnce()
    {
        var oClientInfo = goSession("wf00000000-0000-0000-0000-000000000089");
        using (var oShop = goShop(oClientInfo, 949))
        {
            var oAdapter = new dorrador.FrontendApp.ShopConnectorShopware.V6.Adapter.ProductAdapter(new RestService());
            var oParent = oAdapter.Export(oClientInfo, null, 949, 9481);
            Assert.True(oParent != null, msLastLog(oClientInfo, 949));
            // This adapter joins parent and variant numbers with a hyphen and drops the "P-"
            // prefix, while the 6.4 adapter uses "P-9481" and a dot.
            Assert.Equal(new[] { "9481-94811", "9481-94812" },
                oShop.Of("product").Values.Where(p => (string)p["parentId"] == oParent.Id).Select(p => (string)p["productNumber"]).OrderBy(s => s));
            // Exported again, the shop gets no second copy of a variant.
            oAdapter.Export(oClientInfo, null, 949, 9481);
            // Three products mean the parent and its two variants, so the second export created
            // nothing new.
            Assert.Equal(3, oShop.Of("product").Count);
        }
    }

    /// <summary>An order in the shop of 2 pieces of product P-9471 by the shop customer (null: a guest).</summary>
    static string msPlaceOrder(ShopwareServer.ShopwareServer oShop, string sShopCustomerID)
    {
        // Fresh 32-digit GUIDs for the order and its address make every call add a new order.
        // Billing and delivery both point to that single address.
        string sOrderID = Guid.NewGuid().ToString("N"), sAddressID = Guid.NewGuid().ToString("N");
        var oAddress = new { id = sAddressID, firstName = "Erika", lastName = "Muster", street = "Hauptstr. 1", zipcode = "10115", city = "Berlin", country = new { id = Guid.NewGuid().ToString("N"), iso = "DE" } };
        // With a null customer ID, the order customer and the customer each get a new random ID
        // and guest is true; otherwise both carry the given ID. The one line item is 2 at 14.88
        // with a total of 29.75, equal to amountTotal, and names its product by productNumber
        // P-9471.
        oShop.Of("order")[sOrderID] = JObject.FromObject(new
        {
            id = sOrderID, orderNumber = "SW-" + sOrderID.Substring(0, 6), orderDateTime = "2026-12-01T10:00:00", stateId = "open",
            currencyId = "b7d2554b0ce847cd82f3ac9bd1c0dfca", amountTotal = 29.75m, billingAddressId = sAddressID,
            orderCustomer = new { id = sShopCustomerID ?? Guid.NewGuid().ToString("N"), email = sOrderID + "@example.com", customer = new { id = sShopCustomerID ?? Guid.NewGuid().ToString("N"), guest = sShopCustomerID == null } },
            addresses = new[] { oAddress },
            deliveries = new[] { new { shippingOrderAddressId = sAddressID, shippingMethod = new { name = "Standard" } } },
            transactions = new[] { new { id = Guid.NewGuid().ToString("N"), paymentMethod = new { name = "Vorkasse" } } },
            lineItems = new[] { new { type = "product", position = 1, productId = Guid.NewGuid().ToString("N"), description = "Artikel 9471", quantity = 2, unitPrice = 14.88m,
                product = new { productNumber = "P-9471" }, price = new { unitPrice = 14.88m, totalPrice = 29.75m } } }
        });
        return sOrderID;
    }

    [Fact]
    public void V6_4OrderIsImportedIntoASalesOrderAndItsStatePushedBack()
    {
        var oClientInfo = goSession("wf00000000-0000-0000-0000-000000000089");
        using (var oShop = goShop(oClientInfo, 948))
        {
            // This shop customer ID is expected to resolve to existing customer 9470, which the
            // test checks after saving.
            string sOrderID = msPlaceOrder(oShop, "a5b2d6e8f0134c6f9e1d2c3b4a596870");
            var oAdapter = new dorrador.FrontendApp.ShopConnectorShopware.V6_4.Adapter.OrderAdapter(new RestService());
            // GetList with state "open" returns the IDs of the shop's open orders, separated by
            // semicolons.
            Assert.Contains(sOrderID, oAdapter.GetList(oClientInfo, 948, "open").Split(';'));

            // The last argument names ProductNumber as the field used to match line items to
            // products. A positive result is the connector order's ID.
            int lConnectorOrderID = oAdapter.Import(oClientInfo, 948, sOrderID, 0, 0, false, null, "ProductNumber");
            Assert.True(lConnectorOrderID > 0, msLastLog(oClientInfo, 948));
            // The import writes the shop order's state back as in_progress.
            Assert.Equal("in_progress", (string)oShop.Of("order")[sOrderID]["stateMachineState"]["technicalName"]);

            var oConnectorOrder = new ShopConnectorOrder();
            oConnectorOrder.bLoad(oClientInfo, lConnectorOrderID);
            // Builds the sales order from the loaded connector order and saves it; the returned ID
            // is used to read back the customer and the gross sum.
            int lOrderID = dorrador.BusinessTasks.Sales.Orders.SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, ShopConnectorSalesOrder.binitSalesOrder(oClientInfo, oConnectorOrder));
            Assert.Equal(9470, DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdSalesOrders", "OrderID=" + lOrderID));
            // A draft of the 2 pieces at the customer's price 10 (147) plus 19 % tax.
            Assert.Equal(23.8m, DataMethods.gcGetDBValue(oClientInfo, "OrderSumGross", "tdSalesOrders", "OrderID=" + lOrderID));
        }
    }

    [Fact]
    public void GuestOrderCreatesItsCustomerOnceAndIsNotImportedTwice()
    {
        var oClientInfo = goSession("wf00000000-0000-0000-0000-000000000089");
        using (var oShop = goShop(oClientInfo, 948))
        {
            string sOrderID = msPlaceOrder(oShop, null);
            var oAdapter = new dorrador.FrontendApp.ShopConnectorShopware.V6_4.Adapter.OrderAdapter(new RestService());
            int lConnectorOrderID = oAdapter.Import(oClientInfo, 948, sOrderID, 0, 0, false, null, "ProductNumber");
            Assert.True(lConnectorOrderID > 0, msLastLog(oClientInfo, 948));
            // Importing the same shop order again returns the same connector order ID instead of
            // creating a second one.
            Assert.Equal(lConnectorOrderID, oAdapter.Import(oClientInfo, 948, sOrderID, 0, 0, false, null, "ProductNumber"));

            var oOrder = new ShopConnectorOrder();
            oOrder.bLoad(oClientInfo, lConnectorOrderID);
            // The guest order is flagged with the guest account mode, and its customer state holds
            // the text of the New state's number.
            Assert.Equal((int)wfEnumCustomerAccountMode.Guest, oOrder.oMember.get_lProp("CustomerAccountMode", 0));
            Assert.Equal(((int)wfEnumOrderAddressState.New).ToString(), oOrder.oMember.get_sProp("CustomerState", ""));
            int lCustomerID = oOrder.oMember.get_lProp("CustomerID", 0);
            int lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdCustomers", "CustomerID=" + lCustomerID);
            // The new customer's number is its own ID, and its address takes the city of the shop
            // address.
            Assert.Equal(lCustomerID.ToString(), DataMethods.gsGetDBValue(oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" + lCustomerID));
            Assert.Equal("Berlin", DataMethods.gsGetDBValue(oClientInfo, "City", "tdAddresses", "AddressID=" + lAddressID));
        }
    }

    [Fact]
    public void V6_4OrderWithALineItemWithoutAProductIsImported()
    {
        var oClientInfo = goSession("wf00000000-0000-0000-0000-000000000089");
        using (var oShop = goShop(oClientInfo, 948))
        {
            string sOrderID = msPlaceOrder(oShop, "a5b2d6e8f0134c6f9e1d2c3b4a596870");
            ((JArray)oShop.Of("order")[sOrderID]["lineItems"]).Add(JObject.FromObject(new { type = "custom", position = 2, description = "Montage", quantity = 1,
                unitPrice = 5m, price = new { unitPrice = 5m, totalPrice = 5m } }));
            var oAdapter = new dorrador.FrontendApp.ShopConnectorShopware.V6_4.Adapter.OrderAdapter(new RestService());
            // Without an assignment field the unknown product stays unmatched.
            int lConnectorOrderID = oAdapter.Import(oClientInfo, 948, sOrderID, 0, 0, false);
            Assert.True(lConnectorOrderID > 0, msLastLog(oClientInfo, 948));
            // The appended custom line, which has no product, becomes a connector order position
            // alongside the product line.
            Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdSCOrderPositions", "ConnectorOrderID=" + lConnectorOrderID));
        }
    }
}
