/*
 * Covers building, pricing, saving and checking sales orders, together with the inventory, coupon
 * and reservation calls that go with them, against the seeded database, with each test opening its
 * own session through goSession. goNewOrder is the shared builder. It makes sure a tax matrix row
 * exists, creates an order, adds one product position and recalculates it, and the statistics
 * tests reuse it. Tests that need extra products, inventories or orders insert rows with fixed or
 * derived IDs and delete them again. Some do this in finally blocks, and some do it before their
 * last assertion so that a failed comparison leaves no rows behind.
 */
using static TestSession;
using System.Data;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using Xunit;

// 144 sales orders with the parts built in its assembly (151 stock sessions, 153 reservations,
// 104 CRM marketing, 105 CRM sales, 045 coupons), 046 commissions and 149 inventory, through their
// own calls against the PostgreSQL stand-in (rows in db/schema.sql, section 144).
public class SalesOrdersTests
{
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";

    /// <summary>
    /// Builds an unsaved order of lOrderType for 9470 that holds one position of product 9471 with
    /// cQuantity, recalculated so that its sums are set. Any failing step fails the calling test
    /// through its assertion, and SalesStatTotalsTests builds its orders here too.
    /// </summary>
    internal static SalesOrder goNewOrder(ClientInfo oClientInfo, int lOrderType, decimal cQuantity)
    {
        // The seeded tax matrix row of customer and product (tax group 1, 19 %): the tax matrix
        // dialog's test (BaseAccountingTests.vb) saves a matrix without it.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdTaxMatrix (TaxProduct,TaxBusinessPartner,SalesTax,TaxGroup,TaxGroupThreshold) " +
            "SELECT 1,1,-1,1,1 WHERE NOT EXISTS (SELECT 1 FROM tdTaxMatrix WHERE TaxProduct=1 AND TaxBusinessPartner=1 AND SalesTax=-1)");
        SalesOrder oOrder = SalesOrderMethods2.goCreateSalesOrder(oClientInfo, lOrderType, "", 9470);
        Assert.NotNull(oOrder);
        // The tax key of a position is the one valid at its (the order's) delivery date.
        oOrder.oMember.set_Prop("DeliveryDate", System.DateTime.Today);
        // gbNew must first initialise the position as a product position; only then does
        // gbSetProduct fill product 9471 into it against this order, and the quantity is set after
        // that.
        var oPos = new SalesOrderPos();
        Assert.True(oPos.gbNew(oClientInfo, dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct));
        Assert.True(SalesOrderPosMethods.gbSetProduct(oClientInfo, oOrder, oPos, 9471, true));
        oPos.oMember.set_Prop("Quantity", cQuantity);
        oOrder.Positions.bAdd(oPos, -1);
        // Recalculating after the position is added is what fills the tax sum and gross sum that
        // the tests read.
        Assert.True(SalesOrderMethods.gbRecalcOrder(oClientInfo, oOrder));
        return oOrder;
    }

    [Fact]
    public void OrderWithAPositionIsPricedTaxedAndSaved()
    {
        var oClientInfo = goSession();
        SalesOrder oOrder = goNewOrder(oClientInfo, 2, 5);
        // 5 at the customer price 10 (147), 19 % tax.
        Assert.Equal(9.5m, oOrder.oMember["TaxSum", 0m]);
        // The gross is the net 5 × 10 = 50 plus the tax of 9.5 asserted above.
        Assert.Equal(59.5m, oOrder.oMember["OrderSumGross", 0m]);
        // A positive return is the new OrderID. On failure the assertion message joins the
        // session's error text with the order's Message property.
        int lOrderID = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, true);
        Assert.True(lOrderID > 0, oClientInfo.oErrors.sErrText() + oOrder.oMember.get_sProp("Message", ""));
        // Reading the stored row proves that the recalculated gross was written to the database
        // and not only held in memory.
        Assert.Equal(59.5m, DataMethods.gcGetDBValue(oClientInfo, "OrderSumGross", "tdSalesOrders", "OrderID=" + lOrderID));
    }

    [Fact]
    public void OrderWithoutPaymentConditionIsNotSaved()
    {
        var oClientInfo = goSession();
        SalesOrder oOrder = goNewOrder(oClientInfo, 2, 1);
        // The customer's payment condition is taken over; without one the final save is refused.
        Assert.True(SalesOrderMethods.gbSetPayment(oClientInfo, oOrder, 0));
        // A refused save returns 0 instead of an OrderID and leaves its reason in the order's
        // Message property.
        Assert.Equal(0, SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, true));
        Assert.Contains("Zahlungskonditionen", oOrder.oMember.get_sProp("Message", ""));
    }

    [Fact]
    public void InventoryCountOfANewProductAddsItsPositionAndTheCancelRemovesIt()
    {
        var oClientInfo = goSession();
        // The inventory ID is the next record ID of tdInventory plus a fixed offset, and the
        // header row is inserted directly before any position is added.
        int lInventoryID = 94900 + RecordID.glGetNextRecordID(oClientInfo, "tdInventory");
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdInventory (InventoryID, InventoryDesc) VALUES (@ID, 'Test')", new QueryParams("ID", lInventoryID));
        var oPos = new dorrador.BusinessTasks.Stock.StockInventory.InventoryPos { lInventoryID = lInventoryID, lWarehouseID = 9521, lProductID = 9471, cBalanceCount = 4 };
        Assert.True(oPos.gbUpdateInventoryPos(oClientInfo, System.DateTime.Today));
        Assert.Equal(1, oPos.lInventoryPosID);
        Assert.Equal(4m, DataMethods.gcGetDBValue(oClientInfo, "BalanceCount", "tdInventoryPos", "PosID=" + oPos.lPosID));
        // A product that does not exist gets no position.
        var oUnknown = new dorrador.BusinessTasks.Stock.StockInventory.InventoryPos { lInventoryID = lInventoryID, lWarehouseID = 9521, lProductID = 999999 };
        Assert.False(oUnknown.gbUpdateInventoryPos(oClientInfo, System.DateTime.Today));
        // An empty string from the cancel means success, and afterwards the inventory has no
        // position rows left.
        Assert.Equal("", new dorrador.BusinessTasks.Stock.StockInventory.InventoryCancel().sCancelInventory(oClientInfo, lInventoryID));
        Assert.False(DataMethods.gbDBExists(oClientInfo, "PosID", "tdInventoryPos", "InventoryID=" + lInventoryID));
    }

    [Fact]
    public void InventoryLineOfAProductWithVariantsIsLoadedWithItsVariantInfo()
    {
        var oClientInfo = goSession();
        int lInventoryID = 94900 + RecordID.glGetNextRecordID(oClientInfo, "tdInventory");
        // One ID serves as product, inventory and position key. The tdProductDimensions row gives
        // the product a dimension, which makes it a product with variants for the load.
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, BaseUnit) VALUES (@ID, 'P-INV-' || @ID, 'Stk'); " +
            "INSERT INTO tdProductDimensions (ProductID, DimensionID) VALUES (@ID, 1); INSERT INTO tdInventory (InventoryID, InventoryDesc) VALUES (@ID, 'Test'); " +
            "INSERT INTO tdInventoryPos (PosID, InventoryID, InventoryPosID, ProductID, WarehouseID, Unit) VALUES (@ID, @ID, 1, @ID, 9521, 'Stk')", new QueryParams("ID", lInventoryID));
        try
        {
            var oPos = new dorrador.BusinessTasks.Stock.StockInventory.InventoryPos();
            // Loads position number 1 of the inventory, whose variant info is XML that carries the
            // product ID.
            Assert.True(oPos.gbLoad(oClientInfo, lInventoryID, 1));
            Assert.Contains("<ProductID>" + lInventoryID + "</ProductID>", oPos.sVariantInfo);
        }
        finally
        {
            // The rows go in reverse order of their inserts, dependents first, and in finally so
            // that they are removed even when an assertion fails.
            DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdInventoryPos WHERE PosID=@ID; DELETE FROM tdInventory WHERE InventoryID=@ID; " +
                "DELETE FROM tdProductDimensions WHERE ProductID=@ID; DELETE FROM tdProducts WHERE ProductID=@ID", new QueryParams("ID", lInventoryID));
        }
    }

    [Fact]
    public void CouponNumberIsCheckedRedeemedOnceAndReset()
    {
        var oClientInfo = goSession();
        // A new coupon number is issued for 9611. A non-positive ID means the issue failed, and
        // the session's error text then says why.
        int lNumberID = dorrador.BusinessTasks.Sales.Coupons.CouponMethods.glCreateNewNumber(oClientInfo, 9611);
        Assert.True(lNumberID > 0, oClientInfo.oErrors.sErrText());
        string sNumber = dorrador.BusinessTasks.Sales.Coupons.CouponMethods.gsGetNumber(oClientInfo, lNumberID);
        Assert.StartsWith("GS-", sNumber);
        Assert.Equal(dorrador.BusinessTasks.Sales.Coupons.CouponMethods.wfSalesCouponErrors.wfNoError, dorrador.BusinessTasks.Sales.Coupons.CouponMethods.glCheckCoupon(oClientInfo, sNumber));
        // Marking the coupon used for 9470 turns the next check from wfNoError into wfErrUsed, and
        // gbResetCouponUsed makes it valid again, so a coupon is accepted until it is redeemed.
        dorrador.BusinessTasks.Sales.Coupons.CouponMethods.glSetCouponUsed(oClientInfo, lNumberID, 9470, 0);
        Assert.Equal(dorrador.BusinessTasks.Sales.Coupons.CouponMethods.wfSalesCouponErrors.wfErrUsed, dorrador.BusinessTasks.Sales.Coupons.CouponMethods.glCheckCoupon(oClientInfo, sNumber));
        Assert.True(dorrador.BusinessTasks.Sales.Coupons.CouponMethods.gbResetCouponUsed(oClientInfo, lNumberID));
        Assert.Equal(dorrador.BusinessTasks.Sales.Coupons.CouponMethods.wfSalesCouponErrors.wfNoError, dorrador.BusinessTasks.Sales.Coupons.CouponMethods.glCheckCoupon(oClientInfo, sNumber));
        // A number nobody issued fails.
        Assert.Equal(dorrador.BusinessTasks.Sales.Coupons.CouponMethods.wfSalesCouponErrors.wfErrFail, dorrador.BusinessTasks.Sales.Coupons.CouponMethods.glCheckCoupon(oClientInfo, "GS-NONE"));
    }

    [Fact]
    public void ProductIsReservedForAnAddressAndReleased()
    {
        var oClientInfo = goSession();
        // Reserving product 9471 for 9470 returns the new reservation position ID, which is
        // positive on success.
        int lReservationPosID = dorrador.BusinessTasks.Stock.StockReservation.ReservationFunctions.glInsertProduct(oClientInfo, 9470, 9471, 0, "");
        Assert.True(lReservationPosID > 0, oClientInfo.oErrors.sErrText());
        // The join walks from the position up to its reservation header to prove that the header
        // carries address 9470.
        Assert.Equal(9470, DataMethods.glGetDBValue(oClientInfo, "r.AddressID", "tdStockReservations r INNER JOIN tdStockReservationPositions p ON p.ReservationID=r.ReservationID", "p.ReservationPosID=" + lReservationPosID));
        Assert.True(dorrador.BusinessTasks.Stock.StockReservation.ReservationFunctions.gbDeleteProduct(oClientInfo, lReservationPosID));
        Assert.False(DataMethods.gbDBExists(oClientInfo, "ReservationPosID", "tdStockReservationPositions", "ReservationPosID=" + lReservationPosID));
    }

    [Fact]
    public void OrderWithoutBookingDateIsBookedInThePeriodOfItsOrderDate()
    {
        var oClientInfo = goSession();
        SalesOrder oOrder = goNewOrder(oClientInfo, 2, 1);
        oOrder.oMember.set_Prop("OrderDate", System.DateTime.Today);
        // new DateTime(0L) is DateTime.MinValue, which the save treats as no booking date and
        // replaces from the order date set just above.
        oOrder.oMember.set_Prop("BookingDate", new System.DateTime(0L));
        int lOrderID = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, true);
        Assert.True(lOrderID > 0, oClientInfo.oErrors.sErrText() + oOrder.oMember.get_sProp("Message", ""));
        // glDate2Period turns today's date into the period number that the stored BookingPeriod is
        // compared against.
        Assert.Equal(dorrador.Sys.Main.Period.glDate2Period(oClientInfo, System.DateTime.Today),
            DataMethods.glGetDBValue(oClientInfo, "BookingPeriod", "tdSalesOrders", "OrderID=" + lOrderID));
    }

    [Fact]
    public void TargetPriceLeavesTheSumOfTheFixedPositionsOutOfTheSpread()
    {
        var oClientInfo = goSession();
        // 5 at 10 net that get no discount, and 2 at price 0 that do.
        SalesOrder oOrder = goNewOrder(oClientInfo, 2, 5);
        // Clearing GetsDiscount on the position from goNewOrder keeps its 5 × 10 = 50 fixed while
        // the target price is spread.
        foreach (SalesOrderPos oFixed in oOrder.Positions) oFixed.oMember.set_Prop("GetsDiscount", false);
        var oPos = new SalesOrderPos();
        Assert.True(oPos.gbNew(oClientInfo, dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct));
        Assert.True(SalesOrderPosMethods.gbSetProduct(oClientInfo, oOrder, oPos, 9471, true));
        oPos.oMember.set_Prop("Quantity", 2m);
        // Price 0 together with GetsDiscount true makes this the only position that the target
        // price can move.
        oPos.oMember.set_Prop("Price", 0m);
        oPos.oMember.set_Prop("GetsDiscount", true);
        oOrder.Positions.bAdd(oPos, -1);
        Assert.True(SalesOrderMethods.gbRecalcOrder(oClientInfo, oOrder));
        // A net target of 70 leaves 20 for the 2 pieces beside the fixed 50.
        Assert.True(SalesOrderMethods.gbSetTargetPrice(oClientInfo, oOrder, 70m, false, true), oOrder.oMember.get_sProp("Message", ""));
        // A second recalculation after gbSetTargetPrice is needed before the sums are read. The
        // new price of 10 then yields a net of 50 + 2 × 10 = 70, which is checked as gross minus
        // tax.
        Assert.True(SalesOrderMethods.gbRecalcOrder(oClientInfo, oOrder));
        Assert.Equal(10m, oPos.oMember["Price", 0m]);
        Assert.Equal(70m, oOrder.oMember["OrderSumGross", 0m] - oOrder.oMember["TaxSum", 0m]);
    }

    [Fact]
    public void CombinationStockCountsWholeSetsOnly()
    {
        var oClientInfo = goSession();
        // 2 pieces of a stock product with 3 in stock per set: 1.5 sets, of which 1 can be built.
        string sClean = "DELETE FROM tdProductStockInfo WHERE ProductID=1440001;DELETE FROM tdProducts WHERE ProductID=1440001";
        // Cleaning before the insert removes rows left by an earlier aborted run. The same clean
        // runs again before the final assertion, so a failed comparison leaves no rows behind.
        DataMethods2.glDBExecute(oClientInfo, sClean);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, BaseUnit, ProductType) VALUES (1440001, 'P-1440001', 'Stk', 1);" +
            "INSERT INTO tdProductStockInfo (ProductID, VariantID, DivisionNr, Stock) VALUES (1440001, 0, 0, 3)");
        var oPos = new SalesOrderPos();
        Assert.True(oPos.gbNew(oClientInfo, dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct));
        // The position asks for 1 base unit with 0 quantity decimals, and the component needs 2
        // per set, so a stock of 3 gives 3 / 2 = 1.5, which is returned as 1.
        oPos.oMember.set_Prop("BaseQuantity", 1m);
        oPos.oMember.set_Prop("QuantityDecimals", 0);
        var oComb = new SalesOrderPosComb();
        oComb.oMember.set_Prop("ProductID", 1440001);
        oComb.oMember.set_Prop("BaseQuantityS", 2m);
        oPos.Combinations.Add(oComb, "", -1, -1);
        decimal cStock = 0;
        // The count of available sets comes back through the ref parameter cStock.
        Assert.True(SalesOrderTools.gbGetCombinationsStock(oClientInfo, null, oPos, ref cStock, false));
        DataMethods2.glDBExecute(oClientInfo, sClean);
        Assert.Equal(1m, cStock);
    }

    [Fact]
    public void CombinationPartsTakeTheirOwnNames()
    {
        var oClientInfo = goSession();
        // A set of two parts, built for an order in the internal language D.
        string sClean = "DELETE FROM tdProductCombinations WHERE MainProductID=1440011;DELETE FROM tdProducts WHERE ProductID IN (1440011,1440012,1440013);DELETE FROM tdSalesOrders WHERE OrderID=1440011";
        // Rows from an earlier run go first. The order row supplies language D for the names, and
        // the clean runs again before the comparison.
        DataMethods2.glDBExecute(oClientInfo, sClean);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit, ProductType) VALUES " +
            "(1440011, 'P-1440011', 'Set', 'Stk', 1), (1440012, 'P-1440012', 'Teil A', 'Stk', 1), (1440013, 'P-1440013', 'Teil B', 'Stk', 1);" +
            "INSERT INTO tdProductCombinations (MainProductID, SubProductID, PosIndex, Quantity, BaseQuantity, Unit) VALUES (1440011, 1440012, 1, 1, 1, 'Stk'), (1440011, 1440013, 2, 1, 1, 'Stk');" +
            "INSERT INTO tdSalesOrders (OrderID, Language) VALUES (1440011, 'D')");
        var oComb = new SalesOrderPosComb();
        // Fills oComb.Combinations from the two tdProductCombinations rows of set 1440011 for
        // order 1440011.
        Assert.True(SalesOrderPosMethods.gbSetSalesOrderPosComb(oClientInfo, 1440011, 0, oComb.Combinations, 1440011, 1, -1, true));
        DataMethods2.glDBExecute(oClientInfo, sClean);
        // The part names come out in the order of their PosIndex values 1 and 2, and each part
        // carries its own Name1 rather than the name of the set.
        Assert.Equal(new[] { "Teil A", "Teil B" }, System.Linq.Enumerable.Select(System.Linq.Enumerable.Cast<SalesOrderPosComb>(oComb.Combinations), c => c.oMember.get_sProp("Name1", "")));
    }
}
