using static TestSession;
using System;
using System.IO;
using dorrador.FrontendSystem.AspSystem;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// 010 TransferProducts: a supplier's business-link call (journalled, processed through its
// BusinessLink2 row) names products of its system; each is fetched from the supplier's system
// (stubs/BusinessLinkServer, the link in the supplier's password row) and imported with its sales
// unit, group, descriptions, prices and discounts; a product the supplier does not have stops the
// transfer.
public class BusinessLinkTransferProductsTests
{
    [Fact]
    public void SupplierProductsAreFetchedAndImported()
    {
        var oClientInfo = goSession();
        oClientInfo.sAppPath = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "web"));
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdProductSupplierPrices WHERE SupplierID=3100001");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdProductSuppliers WHERE SupplierID=3100001");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdProductUnits WHERE ProductID IN (SELECT ProductID FROM tdProducts WHERE ProductERPID IN ('3101','3102'))");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdProductDesc WHERE ProductID IN (SELECT ProductID FROM tdProducts WHERE ProductERPID IN ('3101','3102'))");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdProducts WHERE ProductERPID IN ('3101','3102')");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdSuppliers WHERE SupplierID=3100001");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdBusinessLinkPasswords WHERE RecordID=3100001");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSuppliers (SupplierID, SupplierNumber, CurrencyUnit) VALUES (3100001, 'S-3101', 'EUR')");

        using (var oSupplier = new BusinessLinkServer.BusinessLinkServer { CustomerNumber = "K-77", Password = "zugang31" })
        {
            var oProduct = new BusinessLinkServer.BusinessLinkServer.Product { Name1 = "Schraube 31", SalesUnit = "Karton", SalesUnitConversion = 100, ProductGroup = "Lieferant31" };
            oProduct.Descriptions["EN"] = "Screw 31";
            oProduct.Prices[1] = 12;
            oProduct.Prices[10] = 10;
            oProduct.Discounts[0] = 3;
            oSupplier.Products[3101] = oProduct;
            var oParams = new QueryParams("URL", oSupplier.Url);
            DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdBusinessLinkPasswords (RecordID, EntityID, InPassword, Accept, OutURL, OutAccessArea, OutCallerNumber, OutPassword) " +
                "VALUES (3100001, 110, 'ein31', -1, @URL, 'Kunden', 'K-77', 'zugang31')", oParams);

            string sResult = "";
            int lRequestID = BusinessLinks.glWriteRequestJournal(oClientInfo, "TransferProducts", "S-3101", (int)wfEnumEntityTypes.Suppliers, "3101");
            Assert.True(BusinessLinkMethods.gbProcessBusinessLinkMethod(oClientInfo, lRequestID, true, ref sResult), sResult);
            Assert.Equal("OK", sResult);
            int lProductID = DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdProducts", "ProductERPID='3101'");
            Assert.NotEqual(0, lProductID);
            Assert.Equal("Schraube 31", DataMethods.gsGetDBValue(oClientInfo, "Name1", "tdProducts", "ProductID=" + lProductID));
            Assert.Equal(3100001, DataMethods.glGetDBValue(oClientInfo, "MainSupplier", "tdProducts", "ProductID=" + lProductID));
            Assert.Equal(100m, DataMethods.gcGetDBValue(oClientInfo, "UnitConversion", "tdProductUnits", "ProductID=" + lProductID + " AND Unit='Karton'"));
            Assert.True(DataMethods.gbDBExists(oClientInfo, "ProductGroupName", "tdProductGroups", "ProductGroupName='Lieferant31'"));
            Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdProductSupplierPrices", "SupplierID=3100001 AND ProductID=" + lProductID));
            Assert.Equal(3m, DataMethods.gcGetDBValue(oClientInfo, "Discount", "tdProductSuppliers", "SupplierID=3100001 AND ProductID=" + lProductID));

            // A product the supplier does not have: the transfer stops with the supplier's answer.
            lRequestID = BusinessLinks.glWriteRequestJournal(oClientInfo, "TransferProducts", "S-3101", (int)wfEnumEntityTypes.Suppliers, "3102");
            BusinessLinkMethods.gbProcessBusinessLinkMethod(oClientInfo, lRequestID, true, ref sResult);
            Assert.Contains("Artikel 3102 nicht vorhanden", sResult);
            Assert.False(DataMethods.gbDBExists(oClientInfo, "ProductID", "tdProducts", "ProductERPID='3102'"));
        }
    }
}
