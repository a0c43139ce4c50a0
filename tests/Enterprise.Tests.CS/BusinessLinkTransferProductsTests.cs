using static TestSession;
using dorrador.Sys.Data;
using Xunit;

// 010 TransferProducts: a supplier's business-link call (web/BusinessLink.aspx, processed through its
// BusinessLink2 row) names products of its system; each is fetched from the supplier's system (the
// link in the supplier's password row), which is this program: its own page answers
// GetTransferProducts for the customer number we have there. The product is imported with its sales
// unit, group, descriptions and the prices of that customer's price list; a second call updates it;
// a product the supplier does not have stops the transfer.
public class BusinessLinkTransferProductsTests : IClassFixture<AspSystemTests.WebApp>
{
    readonly AspSystemTests.WebApp moApp;

    public BusinessLinkTransferProductsTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    [Fact]
    public void SupplierProductsAreFetchedAndImported()
    {
        var oClientInfo = goSession();
        // The imported product takes the next product ID: from a range of its own, not a seeded ID.
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdProducts");
        string sCopies = "ProductID IN (SELECT ProductID FROM tdProducts WHERE ProductERPID IN ('3100101','3100109'))";
        foreach (string s in new[] { "tdProductSupplierPrices WHERE SupplierID=3100001", "tdProductSuppliers WHERE SupplierID=3100001", "tdProductUnits WHERE " + sCopies,
            "tdProductDesc WHERE " + sCopies, "tdProducts WHERE " + sCopies, "tdPriceListProducts WHERE PriceListID=3100001", "tdProductUnits WHERE ProductID=3100101",
            "tdProductDesc WHERE ProductID=3100101", "tdProducts WHERE ProductID=3100101", "tdCustomers WHERE CustomerID=3100001", "tdSuppliers WHERE SupplierID=3100001",
            "tdBusinessLinkPasswords WHERE RecordID=3100001", "tdBusinessLinkAccess WHERE RecordID=3100001" })
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM " + s);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSuppliers (SupplierID, SupplierNumber, CurrencyUnit) VALUES (3100001, 'S-3101', 'EUR')");
        // The supplier's side: our customer number there, its price list, the product.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCustomers (CustomerID, CustomerNumber, AddressID, PriceListID) VALUES (3100001, 'K-77', 0, 3100001)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit, SalesUnit, ProductGroup) VALUES (3100101, 'L-3101', 'Schraube 31', 'Stk', 'Karton', 'Lieferant31')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductUnits (ProductID, Unit, UnitDecimals, UnitConversion) VALUES (3100101, 'Karton', 0, 100)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductDesc (ProductID, Language, Name1) VALUES (3100101, 'EN', 'Screw 31')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPriceListProducts (PriceListID, ProductID, Quantity, Price) VALUES (3100001, 3100101, 1, 12), (3100001, 3100101, 10, 10)");
        string sPage = (string)typeof(AspSystemTests.WebApp).GetField("msBase", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(moApp);
        var oParams = new QueryParams("URL", sPage + "BusinessLink.aspx?ClientID=" + ClientID);
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdBusinessLinkPasswords (RecordID, EntityID, InPassword, Accept, OutURL, OutAccessArea, OutCallerNumber, OutPassword) " +
            "VALUES (3100001, 110, 'ein31', -1, @URL, 'Kunden', 'K-77', 'zugang31')", oParams);
        // There, customer K-77's access with its own grant of GetTransferProducts.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdBusinessLinkPasswords (RecordID, EntityID, InPassword, Accept, OwnPermissions) VALUES (3100001, 100, 'zugang31', -1, -1)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdBusinessLinkAccess (RecordID, EntityID, MethodName, PermissionName, Accept, Process) VALUES (3100001, 100, 'GetTransferProducts', '*', -1, -1)");

        Assert.Equal("OK", BusinessLinkEntryTests.gsCall(moApp, "TransferProducts", "S-3101", 110, "3100101", true, "ein31"));
        int lProductID = DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdProducts", "ProductERPID='3100101'");
        Assert.NotEqual(0, lProductID);
        Assert.Equal("Schraube 31", DataMethods.gsGetDBValue(oClientInfo, "Name1", "tdProducts", "ProductID=" + lProductID));
        Assert.Equal(3100001, DataMethods.glGetDBValue(oClientInfo, "MainSupplier", "tdProducts", "ProductID=" + lProductID));
        Assert.Equal(100m, DataMethods.gcGetDBValue(oClientInfo, "UnitConversion", "tdProductUnits", "ProductID=" + lProductID + " AND Unit='Karton'"));
        Assert.Equal("Screw 31", DataMethods.gsGetDBValue(oClientInfo, "Name1", "tdProductDesc", "ProductID=" + lProductID + " AND Language='EN'"));
        Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdProductSupplierPrices", "SupplierID=3100001 AND ProductID=" + lProductID));
        // Only tiers from quantity 1 up: the supplier link takes the lowest tier's price.
        Assert.Equal(12m, DataMethods.gcGetDBValue(oClientInfo, "Price", "tdProductSuppliers", "SupplierID=3100001 AND ProductID=" + lProductID));

        // Again, with a changed name there: the same product is updated, its prices replaced.
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdProducts SET Name1='Schraube 31 verzinkt' WHERE ProductID=3100101");
        Assert.Equal("OK", BusinessLinkEntryTests.gsCall(moApp, "TransferProducts", "S-3101", 110, "3100101", true, "ein31"));
        Assert.Equal("Schraube 31 verzinkt", DataMethods.gsGetDBValue(oClientInfo, "Name1", "tdProducts", "ProductERPID='3100101'"));
        Assert.Equal(1, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdProducts", "ProductERPID='3100101'"));
        Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdProductSupplierPrices", "SupplierID=3100001 AND ProductID=" + lProductID));

        // A product the supplier does not have: the transfer stops.
        Assert.Equal("Error - Fehler beim Import von ArtikelID 3100109", BusinessLinkEntryTests.gsCall(moApp, "TransferProducts", "S-3101", 110, "3100109", true, "ein31"));
        Assert.False(DataMethods.gbDBExists(oClientInfo, "ProductID", "tdProducts", "ProductERPID='3100109'"));
    }
}
