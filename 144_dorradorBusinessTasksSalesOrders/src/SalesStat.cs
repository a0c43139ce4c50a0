/*
 * Writes and removes the statistics detail rows and the order history rows for one order, taking
 * only non-deleted positions of type 1 or 2 through the shared msPosClause. Each change to detail
 * rows is followed by mbReorgTotals, starting at the order's earliest SalesPeriod from
 * mlFirstPeriod. The add and delete methods read that period at different times so that the
 * rebuild still covers the order's rows. The history methods touch no totals.
 */
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Sales.Stat
{
    /// <summary>
    /// The sales statistics (tdStatSalesDetail: one row per position, turnover and revenue in the
    /// internal currency, the sign of the order type's RevenueStat, the quantity times its
    /// QuantityStat, the customer's, product's and representative's groups) with its totals (016's
    /// spwfStatSalesReorg from the order's period) and the order history (tdStatSalesOrderHistory /
    /// tdStatSalesOrderPosHistory) that the sales reports read, written when an order is saved final.
    /// </summary>
    public class SalesStat
    {
        /// <summary>
        /// gbAddSalesStat inserts its LEFT JOINs by replacing " WHERE ", so this clause must keep
        /// exactly one " WHERE " with spaces on both sides.
        /// </summary>
        private const string msPosClause = " FROM tdSalesOrderPos sop INNER JOIN tdSalesOrders so ON so.OrderID=sop.OrderID" +
            " WHERE sop.OrderID=@OrderID AND sop.PosDeleted=0 AND sop.PosType IN (1,2)";

        public static bool gbAddSalesStat(ClientInfo oClientInfo, int lOrderID, bool bNegative, int lQuantityStat)
        {
            QueryParams oParams = new QueryParams("OrderID", lOrderID);
            // Sign only flips turnover and revenue. Quantity is scaled by lQuantityStat instead,
            // so QuantityStat -1 with BaseQuantity 4 stores -4.
            oParams.AddParam("Sign", bNegative ? -1 : 1);
            oParams.AddParam("QuantityStat", lQuantityStat);
            // Only a negative result from glDBExecutePQ counts as failure. Inserting zero rows
            // still goes on to the reorganisation.
            if (DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdStatSalesDetail(OrderID,OrderPosID,SalesDate,SalesPeriod,CustomerID,ProductID," +
                "RepresentativeID,DivisionNr,CombinationsMark,Quantity,Turnover,Revenue,CustomerGroup,ProductGroup,RepresentativeGroup)" +
                " SELECT so.OrderID,sop.OrderPosID,so.BookingDate,so.BookingPeriod,so.CustomerID,sop.ProductID,so.RepresentativeID,so.DivisionNr," +
                "sop.CombinationsMark,@QuantityStat*sop.BaseQuantity,@Sign*sop.InternalTurnover,@Sign*sop.InternalRevenue,c.CustomerGroup,p.ProductGroup,r.RepresentativeGroup" +
                msPosClause.Replace(" WHERE ", " LEFT JOIN tdCustomers c ON c.CustomerID=so.CustomerID LEFT JOIN tdProducts p ON p.ProductID=sop.ProductID" +
                " LEFT JOIN tdRepresentatives r ON r.RepresentativeID=so.RepresentativeID WHERE "), oParams) < 0) return false;
            // The period is read after the insert so that MIN sees the new rows. An order with no
            // qualifying positions yields 0, and the reorganisation is skipped.
            return mbReorgTotals(oClientInfo, mlFirstPeriod(oClientInfo, lOrderID));
        }

        public static bool gbDeleteSalesStat(ClientInfo oClientInfo, int lOrderID)
        {
            // The period must be read before the delete, because afterwards MIN finds no rows,
            // returns 0, and the totals would not be rebuilt.
            int lPeriod = mlFirstPeriod(oClientInfo, lOrderID);
            if (DataMethods2.glDBDeletePQ(oClientInfo, "tdStatSalesDetail", "OrderID=@OrderID", new QueryParams("OrderID", lOrderID)) < 0) return false;
            return mbReorgTotals(oClientInfo, lPeriod);
        }

        private static int mlFirstPeriod(ClientInfo oClientInfo, int lOrderID)
        {
            return DataMethods.glGetDBValuePQ(oClientInfo, "MIN(SalesPeriod)", "tdStatSalesDetail", "OrderID=@OrderID", new QueryParams("OrderID", lOrderID), 0);
        }

        // The totals (customers, products, representatives and their groups) rebuilt from the
        // details from the order's period on, by 016's reorganisation procedure.
        private static bool mbReorgTotals(ClientInfo oClientInfo, int lPeriod)
        {
            // A period of 0 means the order has no detail rows, so there is nothing to rebuild.
            if (lPeriod == 0) return true;
            var oSP = StoredProc.goCreateSP(oClientInfo, "spwfStatSalesReorg");
            StoredProc.gbAppendParameterLong(oSP, "lStartPeriod", lPeriod);
            bool bResult = StoredProc.gbExecuteSP(oSP);
            StoredProc.gbCloseSP(oSP);
            return bResult;
        }

        public static bool gbAddSalesHistory(ClientInfo oClientInfo, int lOrderID)
        {
            QueryParams oParams = new QueryParams("OrderID", lOrderID);
            // OrderSum is stored net of tax: gross 119 with tax 19 gives 100.
            if (DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdStatSalesOrderHistory(OrderID,OrderNumber,OrderType,CustomerID,ProjectID," +
                "SalesDate,SalesPeriod,DivisionNr,OrderSum,TaxSum,CurrencyUnit)" +
                " SELECT OrderID,OrderNumber,OrderType,CustomerID,ProjectID,BookingDate,BookingPeriod,DivisionNr,OrderSumGross-TaxSum,TaxSum,CurrUnit" +
                " FROM tdSalesOrders WHERE OrderID=@OrderID", oParams) < 0) return false;
            // The position history uses the same filter as the statistics, so deleted positions
            // and other position types never appear in it.
            return DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdStatSalesOrderPosHistory(OrderID,OrderPosID,ProductID,PosDesc,Quantity,Unit,Price,Discount)" +
                " SELECT sop.OrderID,sop.OrderPosID,sop.ProductID,sop.Name1,sop.Quantity,sop.Unit,sop.Price,sop.Discount" + msPosClause, oParams) >= 0;
        }

        public static bool gbDeleteSalesHistory(ClientInfo oClientInfo, int lOrderID)
        {
            QueryParams oParams = new QueryParams("OrderID", lOrderID);
            // The result of the position-history delete is not checked. Only the header delete
            // decides the return value.
            DataMethods2.glDBDeletePQ(oClientInfo, "tdStatSalesOrderPosHistory", "OrderID=@OrderID", oParams);
            return DataMethods2.glDBDeletePQ(oClientInfo, "tdStatSalesOrderHistory", "OrderID=@OrderID", oParams) >= 0;
        }
    }
}
