using dorrador.BusinessTasks.Purchase.Orders;
using dorrador.Sys.Data;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Purchase.Stat
{
    /// <summary>
    /// The purchase statistics (tdStatPurchaseDetail: one row per position that is no text, its
    /// turnover and base quantity with the sign of the order type's RevenueStat, the turnover in the
    /// internal currency, the supplier's, product's and representative's groups) with their totals
    /// (016's spwfStatPurchaseReorg from the order's period) and the order history
    /// (tdStatPurchaseOrderHistory / tdStatPurchaseOrderPosHistory) that 128, 130, 093 and 155 read,
    /// written when an order is saved complete, as 144's SalesStat does for sales orders.
    /// </summary>
    public class PurchaseStat
    {
        private const string msPosClause = " FROM tdPurchaseOrderPos pop INNER JOIN tdPurchaseOrders po ON po.OrderID=pop.OrderID" +
            " WHERE pop.OrderID=@OrderID AND pop.PosType<>2";

        // Only an order type with a RevenueStat writes statistics; the history is written for each.
        public static bool gbAddPurchaseStat(ClientInfo oClientInfo, PurchaseOrder oOrder)
        {
            QueryParams oParams = new QueryParams("OrderID", oOrder.lOrderID);
            oParams.AddParam("Rate", (decimal)Currencies.gdCurrConvertMultiplier(oClientInfo, oOrder.oMember.get_lProp("BookingPeriod", 0),
                oOrder.oMember.get_sProp("CurrUnit", ""), oOrder.oMember.get_dProp("CurrRate", 0)));
            int lRevenueStat = DataMethods.glGetDBValuePQ(oClientInfo, "RevenueStat", "tdPurchaseOrderTypes", "OrderType=@OrderType",
                new QueryParams("OrderType", oOrder.oMember.get_lProp("OrderType", 0)), 0);
            oParams.AddParam("Sign", lRevenueStat < 0 ? -1 : 1);
            if (lRevenueStat != 0 && DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdStatPurchaseDetail(OrderID,OrderPosID,PurchaseDate,PurchasePeriod," +
                "SupplierID,ProductID,RepresentativeID,DivisionNr,Quantity,Turnover,SupplierGroup,ProductGroup,RepresentativeGroup)" +
                " SELECT po.OrderID,pop.OrderPosID,po.BookingDate,po.BookingPeriod,po.SupplierID,pop.ProductID,po.RepresentativeID,po.DivisionNr," +
                "@Sign*pop.BaseQuantity,@Sign*pop.PosTotal*@Rate,s.SupplierGroup,p.ProductGroup,r.RepresentativeGroup" +
                msPosClause.Replace(" WHERE ", " LEFT JOIN tdSuppliers s ON s.SupplierID=po.SupplierID LEFT JOIN tdProducts p ON p.ProductID=pop.ProductID" +
                " LEFT JOIN tdRepresentatives r ON r.RepresentativeID=po.RepresentativeID WHERE "), oParams) < 0) return false;
            if (DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdStatPurchaseOrderHistory(OrderID,OrderNumber,OrderType,SupplierID,ProjectID,ProjectNumber," +
                "PurchaseDate,PurchasePeriod,DivisionNr,OrderSum,TaxSum,InternalSum,CurrencyUnit)" +
                " SELECT po.OrderID,po.OrderNumber,po.OrderType,po.SupplierID,po.ProjectID,pr.ProjectNumber,po.BookingDate,po.BookingPeriod,po.DivisionNr," +
                "po.OrderSum,po.TaxSum,po.OrderSum*@Rate,po.CurrUnit FROM tdPurchaseOrders po LEFT JOIN tdProjects pr ON pr.ProjectID=po.ProjectID" +
                " WHERE po.OrderID=@OrderID", oParams) < 0) return false;
            if (DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdStatPurchaseOrderPosHistory(OrderID,OrderPosID,ProductID,PosDesc,Quantity,Unit,Price," +
                "Discount,InternalPrice) SELECT pop.OrderID,pop.OrderPosID,pop.ProductID,pop.Name1,pop.Quantity,pop.Unit,pop.Price,pop.Discount," +
                "pop.Price*@Rate" + msPosClause, oParams) < 0) return false;
            return mbReorgTotals(oClientInfo, mlFirstPeriod(oClientInfo, oOrder.lOrderID));
        }

        public static bool gbDeletePurchaseStat(ClientInfo oClientInfo, int lOrderID)
        {
            QueryParams oParams = new QueryParams("OrderID", lOrderID);
            int lPeriod = mlFirstPeriod(oClientInfo, lOrderID);
            DataMethods2.glDBDeletePQ(oClientInfo, "tdStatPurchaseOrderPosHistory", "OrderID=@OrderID", oParams);
            DataMethods2.glDBDeletePQ(oClientInfo, "tdStatPurchaseOrderHistory", "OrderID=@OrderID", oParams);
            if (DataMethods2.glDBDeletePQ(oClientInfo, "tdStatPurchaseDetail", "OrderID=@OrderID", oParams) < 0) return false;
            return mbReorgTotals(oClientInfo, lPeriod);
        }

        private static int mlFirstPeriod(ClientInfo oClientInfo, int lOrderID)
        {
            return DataMethods.glGetDBValuePQ(oClientInfo, "MIN(PurchasePeriod)", "tdStatPurchaseDetail", "OrderID=@OrderID", new QueryParams("OrderID", lOrderID), 0);
        }

        // The totals (products, suppliers and their groups) rebuilt from the details from the
        // order's period on, by 016's reorganisation procedure.
        private static bool mbReorgTotals(ClientInfo oClientInfo, int lPeriod)
        {
            if (lPeriod == 0) return true;
            var oSP = StoredProc.goCreateSP(oClientInfo, "spwfStatPurchaseReorg");
            StoredProc.gbAppendParameterLong(oSP, "lStartPeriod", lPeriod);
            bool bResult = StoredProc.gbExecuteSP(oSP);
            StoredProc.gbCloseSP(oSP);
            return bResult;
        }
    }
}
