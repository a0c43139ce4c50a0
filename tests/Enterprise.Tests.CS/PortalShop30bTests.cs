using static TestSession;
using System.Web;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Xunit;

// 006 WebPortal.Shop's sort orders of the shop's product list (tsSysEvents row DataSourceOrder): the
// list's order field and joins as the handler sets them, run as the list's query over two products of
// their own (shop 30500000 with its order price list, catalog 30500000, a visit's clicks).
public class PortalShop30bTests
{
    static string msOrderedList(ClientInfo oClientInfo, int lOrderFieldID, string sQuery, int lLogID = 0)
    {
        var oPortalInfo = new PortalInfo(oClientInfo, 1, new HttpRequest("", "http://127.0.0.1/Portal.aspx", sQuery));
        oPortalInfo.lLogID = lLogID;
        var oDO = new DynamicObject();
        oDO.set_Prop("PortalInfo", oPortalInfo);
        oDO.set_Prop("OrderFieldID", lOrderFieldID);
        oDO.set_Prop("Tables", "tdProducts");
        oDO.set_Prop("OrderField", "tdProducts.ProductNumber DESC");
        Assert.True(SysEvents.gbRaiseBeforeEventObject(oClientInfo, "WebPortal", "DataSourceOrder", "WebshopProducts", oDO));
        string sOrder = oDO.get_sProp("OrderField", "");
        var frs = DataMethods.gfrsGetFastRecordset(oClientInfo, "tdProducts.ProductNumber", oDO.get_sProp("Tables", ""),
            "tdProducts.ProductID IN (30500001,30500002)", "", sOrder == "" ? "tdProducts.ProductID" : sOrder);
        string sList = "";
        for (; !frs.EOF; frs.MoveNext())
            sList += frs[0].sValue + ";";
        return sList;
    }

    [Fact]
    public void ShopListIsSortedByCatalogPriceAndLastVisit()
    {
        var oClientInfo = goSession();
        string[] asCleanUp = {
            "DELETE FROM tdProducts WHERE ProductID IN (30500001,30500002)", "DELETE FROM tdWPShops WHERE ShopID=30500000",
            "DELETE FROM tdPriceListProducts WHERE PriceListID=30500000", "DELETE FROM tdProductCatalogProducts WHERE CatalogID=30500000",
            "DELETE FROM tdWPPages WHERE PageID=30500000", "DELETE FROM tdWPLogPos WHERE LogID=30500000" };
        foreach (string sSQL in asCleanUp) DataMethods2.glDBExecute(oClientInfo, sSQL);
        try
        {
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, Matchcode) VALUES (30500001, 'P-30b1', 'TASSE 30B'), (30500002, 'P-30b2', 'TELLER 30B')");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPShops (ShopID, PortalID, ShopName, OrderPriceList) VALUES (30500000, 30500000, 'Shop 30b', 30500000)");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPriceListProducts (PriceListID, ProductID, Price) VALUES (30500000, 30500001, 9), (30500000, 30500002, 3)");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductCatalogProducts (CatalogID, ProductID, ProductSortOrder) VALUES (30500000, 30500001, 2), (30500000, 30500002, 1)");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPPages (PageID, PortalID, LogValueID) VALUES (30500000, 1, 3)");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPLogPos (LogID, PageID, LogValue, ClickDate) VALUES " +
                "(30500000, 30500000, 30500001, '2026-01-01 10:00'), (30500000, 30500000, 30500002, '2026-01-01 11:00')");

            Assert.Equal("P-30b2;P-30b1;", msOrderedList(oClientInfo, 107, "CurrentCatalogID=30500000"));
            Assert.Equal("P-30b2;P-30b1;", msOrderedList(oClientInfo, 109, "ShopID=30500000"));
            Assert.Equal("P-30b1;P-30b2;", msOrderedList(oClientInfo, 110, "ShopID=30500000"));
            Assert.Equal("P-30b2;P-30b1;", msOrderedList(oClientInfo, 112, "", 30500000));
            // Without a catalog, or in a shop without an order price list, the sort is cleared.
            Assert.Equal("P-30b1;P-30b2;", msOrderedList(oClientInfo, 107, ""));
            Assert.Equal("P-30b1;P-30b2;", msOrderedList(oClientInfo, 109, "ShopID=30500001"));
        }
        finally
        {
            foreach (string sSQL in asCleanUp) DataMethods2.glDBExecute(oClientInfo, sSQL);
        }
    }
}
