/*
 * Verifies that saving sales orders final updates the statistics tables and the customer turnover
 * report, by comparing against totals read before the orders are saved. The test inserts an order
 * type of its own, and glSaveFinal builds and saves orders through SalesOrdersTests.goNewOrder.
 * mcTotal sums turnover per customer or product for one period. mRemove undoes everything in
 * finally: the statistics first, then the positions, the orders and the order type.
 */
using static TestSession;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.Sys.Data;
using Xunit;

// 144 sales statistics: an order of a type with revenue statistics (type 37061 here), saved
// final, books its positions' statistics and with them the totals of its customer and product as
// 016's reorganisation builds them (spwfStatSalesReorg), which 136's TurnoverCustomers report
// reads; a delivery note (no revenue statistics) books nothing.
public class SalesStatTotalsTests
{
    /// <summary>
    /// Builds an order of lOrderType with the shared builder, saves it final and returns its
    /// OrderID. If the save returns 0 or less, the test fails with the error text.
    /// </summary>
    static int glSaveFinal(ClientInfo oClientInfo, int lOrderType, decimal cQuantity)
    {
        SalesOrder oOrder = SalesOrdersTests.goNewOrder(oClientInfo, lOrderType, cQuantity);
        int lOrderID = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, true);
        Assert.True(lOrderID > 0, oClientInfo.oErrors.sErrText() + oOrder.oMember.get_sProp("Message", ""));
        return lOrderID;
    }

    /// <summary>
    /// Sums Turnover over the rows matching a customer or product key in one sales period. The test
    /// compares its values before and after saving, so rows already in the table do not disturb the
    /// result.
    /// </summary>
    static decimal mcTotal(ClientInfo oClientInfo, string sTable, string sKey, int lPeriod) =>
        DataMethods.gcGetDBValue(oClientInfo, "SUM(Turnover)", sTable, sKey + " AND SalesPeriod=" + lPeriod, 0);

    /// <summary>
    /// Undoes a test run: each order's statistics and history go first, then its positions and the
    /// order itself, and finally the test's order type.
    /// </summary>
    static void mRemove(ClientInfo oClientInfo, System.Collections.Generic.List<int> alOrders)
    {
        foreach (int lOrderID in alOrders)
        {
            dorrador.BusinessTasks.Sales.Stat.SalesStat.gbDeleteSalesStat(oClientInfo, lOrderID);
            dorrador.BusinessTasks.Sales.Stat.SalesStat.gbDeleteSalesHistory(oClientInfo, lOrderID);
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdSalesOrderPos WHERE OrderID=" + lOrderID);
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdSalesOrders WHERE OrderID=" + lOrderID);
        }
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdSalesOrderTypes WHERE OrderType=37061");
    }

    [Fact]
    public void FinalOrdersReachTheStatisticTotalsAndTheirReport()
    {
        var oClientInfo = goSession();
        var alOrders = new System.Collections.Generic.List<int>();
        // Removing type 37061 first lets the insert succeed after a run that left it behind.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdSalesOrderTypes WHERE OrderType=37061");
        // RevenueStat and QuantityStat set to 1 make orders of this type book revenue and quantity
        // statistics.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSalesOrderTypes (OrderType, TypeDesc, TypeInitials, NumberRange, RevenueStat, QuantityStat) VALUES (37061, 'Rechnung 37', 'R37', 'SalesInvoice', 1, 1)");
        try
        {
            // All totals are compared within the session's current period, the one the test
            // expects the saved orders to be booked into.
            int lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
            decimal cCustomer = mcTotal(oClientInfo, "tdStatSalesCustomers", "CustomerID=9470", lPeriod), cProduct = mcTotal(oClientInfo, "tdStatSalesProducts", "ProductID=9471", lPeriod);
            // Each order is added to alOrders as soon as it is saved, so the finally block removes
            // it even if a later step fails.
            alOrders.Add(glSaveFinal(oClientInfo, 37061, 2));
            alOrders.Add(glSaveFinal(oClientInfo, 37061, 3));
            // The expected increase of both totals is the InternalTurnover summed over the two
            // orders' positions.
            decimal cTurnover = DataMethods.gcGetDBValue(oClientInfo, "SUM(InternalTurnover)", "tdSalesOrderPos", "OrderID IN (" + alOrders[0] + "," + alOrders[1] + ")", 0);
            Assert.True(cTurnover > 0);
            Assert.Equal(cCustomer + cTurnover, mcTotal(oClientInfo, "tdStatSalesCustomers", "CustomerID=9470", lPeriod));
            Assert.Equal(cProduct + cTurnover, mcTotal(oClientInfo, "tdStatSalesProducts", "ProductID=9471", lPeriod));
            // The detail rows carry the quantities 2 + 3 = 5.
            Assert.Equal(5m, DataMethods.gcGetDBValue(oClientInfo, "SUM(Quantity)", "tdStatSalesDetail", "OrderID IN (" + alOrders[0] + "," + alOrders[1] + ")", 0));

            // The report is run for that same single period in EUR, with no comparison values.
            var rs = ReportRowsTests.mrsRun(oClientInfo, "TurnoverCustomers", "<cboCompareValues>0</cboCompareValues><cboPeriodFrom>" + lPeriod + "</cboPeriodFrom><cboPeriodTo>" +
                lPeriod + "</cboPeriodTo><cboCurrency>EUR</cboCurrency><cboOrder>CustomerNumber</cboOrder>");
            string sSum = "";
            // Only the row of customer 9470 is kept, and its SumTurnover text is converted with
            // gcCCur before the comparison.
            for (rs.MoveFirst(); !rs.EOF; rs.MoveNext()) if (rs["EntityCustomers"].lValue == 9470) sSum = rs["SumTurnover"].sValue;
            Assert.Equal(cCustomer + cTurnover, DataTypeFunctionsCur(sSum));

            // A delivery note books no revenue statistics: the totals stay.
            alOrders.Add(glSaveFinal(oClientInfo, 3, 4));
            // Type 3 saved with 4 pieces leaves the customer total at its earlier value.
            Assert.Equal(cCustomer + cTurnover, mcTotal(oClientInfo, "tdStatSalesCustomers", "CustomerID=9470", lPeriod));
        }
        finally { mRemove(oClientInfo, alOrders); }
    }

    /// <summary>
    /// Turns the report's formatted turnover text into a decimal.
    /// </summary>
    static decimal DataTypeFunctionsCur(string s) => dorrador.Sys.Tools.DataTypeFunctions.gcCCur(s);
}
