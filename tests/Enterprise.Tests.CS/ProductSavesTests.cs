/*
 * Saves products through the web edit page BaseProducts, using the WebApp fixture that xUnit makes
 * once for the class and passes to each test instance. msSave wraps the given values in DlgParams
 * and returns the page's answer text, which starts with OK; and the record ID or with ERROR; and
 * the message; BaseEditPage.gsID reads the new ID from it. The tests cover new products, a copy
 * that takes over the source's dependent rows, a taken or missing number, the EAN check, and the
 * web shop page 3. mDeleteProducts clears products by number prefix together with their dependent
 * rows.
 */
using static TestSession;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// 100 BusinessTasks.Base.Updates.Products: the product dialog, saved through BaseEditMain.aspx with
// the table definitions of web/ie50 (page 0: ProductMain saves the product, then its prices and
// discounts; page 2 its variants; page 3 its web shop data).
public class ProductSavesTests : IClassFixture<AspSystemTests.WebApp>
{
    /// <summary>
    /// One instance for all tests of this class, so every save goes through the same running web
    /// app.
    /// </summary>
    readonly AspSystemTests.WebApp moApp;

    public ProductSavesTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    /// <summary>
    /// lPage picks the dialog page (0 main, 3 web shop in these tests); an empty sRecordID saves a
    /// new product, and sCopySourceID names the product copied from, empty for none.
    /// </summary>
    string msSave(string sRecordID, string sOrig, string sValues, int lPage = 0, string sCopySourceID = "")
    {
        return BaseEditPage.gsSave(moApp, "BaseProducts", lPage, sRecordID, "<DlgParams>" + sOrig + "</DlgParams>", "<DlgParams>" + sValues + "</DlgParams>", sCopySourceID);
    }

    // The products whose number starts with sPrefix, with what the saves and copies hang on them.
    static void mDeleteProducts(ClientInfo oClientInfo, string sPrefix)
    {
        // Dependent rows are found through a subquery on the products' numbers, so they must be
        // deleted before the products; afterwards the subquery would match nothing.
        string sProducts = "ProductID IN (SELECT ProductID FROM tdProducts WHERE ProductNumber LIKE '" + sPrefix + "%')";
        foreach (string sTable in new[] { "tdProductSuppliers", "tdProductSupplierPrices", "tdProductCustomerPrices", "tdPriceListProducts", "tdProductStockInfo", "tdBudgetSalesProducts", "tdProductDesc" })
            DataMethods2.glDBDelete(oClientInfo, sTable, sProducts);
        DataMethods2.glDBDelete(oClientInfo, "tdProducts", "ProductNumber LIKE '" + sPrefix + "%'");
    }

    // A product saved as the copy of another (txtOrigProductID) takes the source's suppliers with
    // their prices, its sales prices, price list rows, stock info and budgets under its own keys;
    // the source keeps its own.
    [Fact]
    public void ProductDialogSavesNewAndCopiedProductsAndRefusesATakenOrMissingNumber()
    {
        var oClientInfo = goSession();
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdProducts", "tdProductSupplierPrices", "tdProductCustomerPrices", "tdPriceListProducts", "tdProductCustomerDiscounts");
        // With CheckEAN at 0, the saves in this test give no EAN number and are not refused for
        // it.
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "CheckEAN", 0);
        mDeleteProducts(oClientInfo, "P27-");
        mDeleteProducts(oClientInfo, "P27C-");

        // A new product: empty record ID and no original values; the returned ID is used to read
        // back the stored name and product type 8.
        string sFirst = BaseEditPage.gsID(msSave("", "", "<txtProductNumber>P27-1</txtProductNumber><txtName1>Schraube</txtName1><cboBaseUnit>Stk</cboBaseUnit><cboProductType>8</cboProductType>"));
        Assert.Equal("Schraube", DataMethods.gsGetDBValue(oClientInfo, "Name1", "tdProducts", "ProductID=" + sFirst));
        Assert.Equal(8, DataMethods.glGetDBValue(oClientInfo, "ProductType", "tdProducts", "ProductID=" + sFirst));
        // Saved without a product type; it must get an ID different from the first.
        string sSecond = BaseEditPage.gsID(msSave("", "", "<txtProductNumber>P27-2</txtProductNumber><txtName1>Mutter</txtName1><cboBaseUnit>Stk</cboBaseUnit>"));
        Assert.NotEqual(sFirst, sSecond);

        // The copy source 2700501 is inserted directly with one row in each dependent table, so
        // the copy can be checked table by table.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit, RevenueBase) VALUES (2700501, 'P27C-1', 'Winkel', 'Stk', 5)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductSuppliers (ProductID, SupplierID, Price) VALUES (2700501, 2700590, 4)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductSupplierPrices (PriceID, SupplierID, ProductID, Quantity, Price) VALUES (2700501, 2700590, 2700501, 10, 3.5)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductCustomerPrices (PriceID, CustomerID, ProductID, Quantity, Price) VALUES (2700501, 2700591, 2700501, 1, 8.5)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPriceListProducts (PriceListID, ProductID, Quantity, Price, PriceID) VALUES (2700580, 2700501, 1, 9.9, 2700501)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductStockInfo (ProductID, DivisionNr, VariantID, CalcPurchasePrice, MainWarehouse) VALUES (2700501, 0, 0, 5, 1)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdBudgetSalesProducts (ProductID, DivisionNr, SalesPeriod, QuantityBudget) VALUES (2700501, 0, 202701, 100)");
        // Both txtOrigProductID and sCopySourceID name the source; the number P27C-2 keeps the
        // copy under the prefix that mDeleteProducts clears.
        string sCopy = BaseEditPage.gsID(msSave("", "", "<txtProductNumber>P27C-2</txtProductNumber><txtName1>Winkel Kopie</txtName1><cboBaseUnit>Stk</cboBaseUnit><cboRevenueBase>5</cboRevenueBase>" +
            "<txtOrigProductID>2700501</txtOrigProductID>", 0, "2700501"));
        string sNew = "ProductID=" + sCopy;
        // Each dependent row reappears under the copy's ProductID with the source's values.
        Assert.Equal(4m, DataMethods.gcGetDBValue(oClientInfo, "Price", "tdProductSuppliers", sNew + " AND SupplierID=2700590"));
        Assert.Equal(3.5m, DataMethods.gcGetDBValue(oClientInfo, "Price", "tdProductSupplierPrices", sNew + " AND Quantity=10"));
        // The copied supplier price row gets a new PriceID instead of the source's 2700501.
        Assert.NotEqual(2700501, DataMethods.glGetDBValue(oClientInfo, "PriceID", "tdProductSupplierPrices", sNew));
        Assert.Equal(8.5m, DataMethods.gcGetDBValue(oClientInfo, "Price", "tdProductCustomerPrices", sNew + " AND CustomerID=2700591"));
        Assert.Equal(9.9m, DataMethods.gcGetDBValue(oClientInfo, "Price", "tdPriceListProducts", sNew + " AND PriceListID=2700580"));
        // ValuationPrice 5 is expected on both the copy's stock info and its product row.
        Assert.Equal(5m, DataMethods.gcGetDBValue(oClientInfo, "ValuationPrice", "tdProductStockInfo", sNew + " AND DivisionNr=0"));
        Assert.Equal(5m, DataMethods.gcGetDBValue(oClientInfo, "ValuationPrice", "tdProducts", sNew));
        Assert.Equal(100m, DataMethods.gcGetDBValue(oClientInfo, "QuantityBudget", "tdBudgetSalesProducts", sNew));
        // The source still has its one supplier price row, so copying did not move it.
        Assert.Equal(1, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdProductSupplierPrices", "ProductID=2700501"));

        // A second P27-1 is refused with an answer that names the number, and no product is
        // written for it.
        Assert.Contains("P27-1", msSave("", "", "<txtProductNumber>P27-1</txtProductNumber><txtName1>Doppelt</txtName1>"));
        Assert.False(DataMethods.gbDBExists(oClientInfo, "ProductID", "tdProducts", "Name1='Doppelt'"));
        // Without a number the answer is exactly this error text, naming the table and the missing
        // field.
        Assert.Equal("ERROR;Fehler beim Speichern (tdProducts): Missing;ProductNumber", msSave("", "", "<txtName1>Ohne Nummer</txtName1>"));
        mDeleteProducts(oClientInfo, "P27-");
        mDeleteProducts(oClientInfo, "P27C-");
    }

    // With CheckEAN, an EAN number is given once: the product page (ProductMain) refuses one that
    // a variant or product holds.
    [Fact]
    public void ProductAndVariantPagesRefuseAnEANNumberGivenElsewhere()
    {
        var oClientInfo = goSession();
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdProducts");
        // CheckEAN -1 turns the check on for this test only; the finally block sets it back to 0.
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "CheckEAN", -1);
        mDeleteProducts(oClientInfo, "P27-E");
        DataMethods2.glDBDelete(oClientInfo, "tdProductVariants", "VariantID=2700001");
        // Variant 2700001 of product 9561 holds the EAN number that the third save reuses.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductVariants (VariantID, ProductID, VariantDesc, EANNumber) VALUES (2700001, 9561, 'rot/S', '4000000027009')");
        try
        {
            // The first two EAN numbers end in 1 and 2 and are held nowhere else, so both products
            // are saved.
            foreach (string sNo in new[] { "1", "2" })
                BaseEditPage.gsID(msSave("", "", "<txtProductNumber>P27-E" + sNo + "</txtProductNumber><txtEANNumber>400000002700" + sNo + "</txtEANNumber>"));
            // The third EAN is the variant's, so the answer names the variants as the place it is
            // held.
            Assert.Contains("(Varianten)", msSave("", "", "<txtProductNumber>P27-E3</txtProductNumber><txtEANNumber>4000000027009</txtEANNumber>"));
        }
        finally
        {
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "CheckEAN", 0);
            DataMethods2.glDBDelete(oClientInfo, "tdProductVariants", "VariantID=2700001");
            mDeleteProducts(oClientInfo, "P27-E");
        }
    }

    // 097 WebShopProducts and WebShopDocuments, the product dialog's web shop page: a ticked product goes into the shop
    // with its direct name and description, an unticked one leaves it; a direct name must be
    // well formed and free.
    [Fact]
    public void WebShopPagePutsProductsIntoTheShopWithAFreeDirectName()
    {
        var oClientInfo = goSession();
        // Rows left by an earlier run for both products are removed before the first save.
        DataMethods2.glDBDelete(oClientInfo, "tdWebShopProductDesc", "ProductID IN (2700001, 2700002)");
        DataMethods2.glDBDelete(oClientInfo, "tdWebShopProducts", "ProductID IN (2700001, 2700002)");
        // Each product is ticked into the shop with its own direct name and description; the
        // answer is OK; and the record ID.
        foreach (string sProduct in new[] { "2700001", "2700002" })
            Assert.Equal("OK;" + sProduct, msSave(sProduct, "", "<chkWebShopProductID>-1</chkWebShopProductID>" +
                "<txtDirectCallName>artikel-" + sProduct + "</txtDirectCallName><txtWebDescription>Artikel " + sProduct + "</txtWebDescription>", 3));
        Assert.Equal("artikel-2700002", DataMethods.gsGetDBValue(oClientInfo, "DirectCallName", "tdWebShopProducts", "ProductID=2700002"));
        // The description is stored per language; this save wrote it under Language 'D'.
        Assert.Equal("Artikel 2700001", DataMethods.gsGetDBValue(oClientInfo, "WebDescription", "tdWebShopProductDesc", "ProductID=2700001 AND Language='D'"));

        // Its documents page (WebShopDocuments) lists the shop's pictures; one only goes to eBay.
        Assert.Equal("OK;2700002", msSave("2700002", "<chkWebShopProductID>-1</chkWebShopProductID>", "<chkWebShopProductID>-1</chkWebShopProductID>" +
            "<txtXmlMasterPage2><DlgParams><Doc><ID>2700001</ID><cboMaster>1</cboMaster><cboebay>1</cboebay></Doc><Doc><ID>2700002</ID><cboDetail>1</cboDetail><cboebay>1</cboebay></Doc>" +
            "</DlgParams></txtXmlMasterPage2>", 3));
        // Both documents are written for WebShopID 1.
        Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdWebShopProductDocuments", "ProductID=2700002 AND WebShopID=1"));
        Assert.Equal(1, DataMethods.glGetDBValue(oClientInfo, "SUM(ebay)", "tdWebShopProductDocuments", "ProductID=2700002"));
        // The document given cboDetail is stored with Detail 1.
        Assert.Equal(1, DataMethods.glGetDBValue(oClientInfo, "Detail", "tdWebShopProductDocuments", "ProductID=2700002 AND DocumentID=2700002"));

        // The direct name of product 2700001 is refused for 2700002, and the answer names it.
        Assert.Contains("artikel-2700001", msSave("2700002", "<chkWebShopProductID>-1</chkWebShopProductID>",
            "<chkWebShopProductID>-1</chkWebShopProductID><txtDirectCallName>artikel-2700001</txtDirectCallName>", 3));
        // The name Artikel 2 is not accepted; the answer mentions direct names.
        Assert.Contains("Direktnamen", msSave("2700002", "<chkWebShopProductID>-1</chkWebShopProductID>",
            "<chkWebShopProductID>-1</chkWebShopProductID><txtDirectCallName>Artikel 2</txtDirectCallName>", 3));

        // Unticking, from a ticked original to 0, takes the product out of tdWebShopProducts.
        Assert.Equal("OK;2700001", msSave("2700001", "<chkWebShopProductID>-1</chkWebShopProductID>", "<chkWebShopProductID>0</chkWebShopProductID>", 3));
        Assert.False(DataMethods.gbDBExists(oClientInfo, "ProductID", "tdWebShopProducts", "ProductID=2700001"));
        // Documents, descriptions and shop rows of both products are removed at the end.
        DataMethods2.glDBDelete(oClientInfo, "tdWebShopProductDocuments", "ProductID IN (2700001, 2700002)");
        DataMethods2.glDBDelete(oClientInfo, "tdWebShopProductDesc", "ProductID IN (2700001, 2700002)");
        DataMethods2.glDBDelete(oClientInfo, "tdWebShopProducts", "ProductID IN (2700001, 2700002)");
    }
}
