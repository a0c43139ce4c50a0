using static TestSession;
using dorrador.BusinessTasks.Sales.Orders;
using SalesOrderInfo = dorrador.FrontendApp.AspSalesTools.SalesOrderInfo;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// 072's print of a sales position's parts. With PPS
// orders in use (general property UsePPSOrders), a bill of materials (harness 2600093, product type
// 2601) whose PPS order was made prints that order's material positions (116). IDs 57xxx.
public class SalesPositionPartsPrintTests
{
    static void Exec(ClientInfo oClientInfo, params string[] asSQL)
    {
        foreach (string sSQL in asSQL) DataMethods2.glDBExecute(oClientInfo, sSQL);
    }

    [Fact]
    public void SalesPositionPrintsTheMaterialsOfItsPPSOrder()
    {
        var oClientInfo = goSession();
        string[] asCleanUp = { "DELETE FROM tdSalesOrderPos WHERE OrderID=57201", "DELETE FROM tdSalesOrders WHERE OrderID=57201",
            "DELETE FROM tdPPSOrderPositions WHERE PPSOrderID=57201", "DELETE FROM tdPPSOrders WHERE PPSOrderID=57201",
            "DELETE FROM tdGeneralProperties WHERE PropertyName='UsePPSOrders'" };
        Exec(oClientInfo, asCleanUp);
        try
        {
            Exec(oClientInfo, "INSERT INTO tdGeneralProperties (PropertyName, DivisionNr, FiscalYear, PropertyValue) VALUES ('UsePPSOrders', 0, 0, '1')",
                "INSERT INTO tdSalesOrders (OrderID, OrderNumber, OrderType, CustomerID, CurrUnit) VALUES (57201, 'AB-57201', 2, 9470, 'EUR')",
                "INSERT INTO tdSalesOrderPos (OrderPosID, OrderID, PosIndex, ProductID, ProductType, Quantity, BaseQuantity, IsResourceList, ShowCombinations, PPSOrderCreated) " +
                    "VALUES (57201, 57201, 1, 2600093, 2601, 2, 2, -1, 2, -1), (57202, 57201, 2, 2600094, 2601, 1, 1, -1, 2, 0)",
                "INSERT INTO tdPPSOrders (PPSOrderID, PPSOrderNumber, ProductID, OrderQuantity, SalesOrderPosID) VALUES (57201, 'PA-57201', 2600093, 2, 57201)",
                "INSERT INTO tdPPSOrderPositions (PPSOrderPosID, PPSOrderID, PosIndex, ComponentPosTypeID, ProductNumber, Name, PosUnit, ComponentQuantity) VALUES " +
                    "(57201, 57201, 1, 2, 'K-57', 'Kabel 57', 'm', 1.5), (57202, 57201, 2, 3, 'AG-57', 'Crimpen 57', 'min', 4)");
            var oOrder = new SalesOrder();
            Assert.True(oOrder.gbLoad(oClientInfo, 57201, false), oClientInfo.oErrors.sErrText());

            // The material at 1.5 m for each of the 2 pieces; the work step is no part.
            string sHTML = SalesOrderInfo.gsGetCombinationsText(oClientInfo, oOrder, (SalesOrderPos)oOrder.Positions[0]);
            Assert.Contains("<tr><td>K-57</td><td>Kabel 57</td><td>3 m</td></tr>", sHTML);
            Assert.DoesNotContain("Crimpen", sHTML);
            // A position whose PPS order is not made yet prints none.
            Assert.Equal("", SalesOrderInfo.gsGetCombinationsText(oClientInfo, oOrder, (SalesOrderPos)oOrder.Positions[1]));
        }
        finally { Exec(oClientInfo, asCleanUp); }
    }
}
