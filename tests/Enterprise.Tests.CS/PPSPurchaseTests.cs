/*
 * Covers PPS work plans built from a journal's scheduling rows, the commission warehouse lookup,
 * purchase orders made from proposal batches, a save refused for lack of a supplier, and
 * blanket-order call-offs, mostly on rows from the schema. Unlike the other test classes it builds
 * its own session: it stamps a fixed client row's LastAccess over a direct connection and then
 * loads that client's ClientInfo. Tests that use up schema rows first reset them (ProcessDate,
 * PurchaseOrderPosIDOrder), so they can run again. The last test inserts its own blanket order and
 * deletes it before and after.
 */
using System;
using System.Data;
using dorrador.BusinessTasks.PPS.PPSOrders;
using dorrador.BusinessTasks.Purchase.BlanketOrders;
using dorrador.BusinessTasks.Purchase.Orders;
using dorrador.BusinessTasks.Purchase.Proposals;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using Xunit;

// 116 PPS work plans, 067 purchase orders, 120 purchase proposals into purchase orders, 119 call-offs.
public class PPSPurchaseTests
{
    /// <summary>
    /// The tsClients row this class logs in as; goSession refreshes it on every call.
    /// </summary>
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";

    /// <summary>
    /// Stamps the client row's LastAccess with the database's current time over a separate
    /// connection, which the using block disposes, and then loads the ClientInfo for the same
    /// client ID.
    /// </summary>
    static ClientInfo goSession()
    {
        using (var cnn = DBConnection.GetConnection("Data Source=pgsql:127.0.0.1;Initial Catalog=enterprise;User ID=enterprise;Password=enterprise"))
        {
            cnn.Open();
            var cmd = DBConnection.GetCommand("UPDATE tsClients SET LastAccess=GETDATE() WHERE ClientID=@ClientID", cnn);
            var oParam = DBConnection.GetParameter("@ClientID", SqlDbType.NVarChar, 40);
            oParam.Value = ClientID;
            cmd.Parameters.Add(oParam);
            cmd.ExecuteNonQuery();
        }
        return ClientLogin.goGetClientInfo(ClientID, "");
    }

    [Fact]
    public void WorkPlanIsBuiltFromTheSchedulingRowsOfTheJournalAndDeletedWithItsPlanning()
    {
        ClientInfo oCI = goSession();
        // Journal 77 is registered as the current journal of order 9601; the work plan is built
        // from that journal's scheduling rows.
        oCI.oSessionCache.gbSetValue("PPS", "CurrentJournal_9601", "JournalID", 77);
        var oOrder = new PPSOrder();
        Assert.True(oOrder.bLoad(oCI, 9601));
        Assert.Equal(2, oOrder.oPositions.lCount());

        Assert.True(PPSOrderWorkPlanFunctions.gbCreateWorkplan(oCI, oOrder), oCI.oErrors.sErrText());

        Recordset rs = DataMethods.grsGetDBRecordset(oCI, "*", "tdPPSOrderWorkplans", "PPSOrderID=9601");
        Assert.False(rs.EOF);
        int lPlanID = rs["PPSOrderWorkplanID"].lValue;
        Assert.Equal(new DateTime(2026, 3, 2, 8, 0, 0), rs["StartDate"].dtValue);
        Assert.Equal(new DateTime(2026, 3, 3, 12, 0, 0), rs["EndDate"].dtValue);
        // Both work plan positions must belong to journal position 96011 of that journal.
        Assert.Equal(2, DataMethods.glGetDBCount(oCI, "tdPPSOrderWorkplanPositions", "PPSJournalPosID=96011 AND PPSOrderWorkplanID=" + lPlanID));
        int lPlanningID = DataMethods.glGetDBValue(oCI, "MAX(PlanningID)", "tdPPSOrderWorkplanPositions", "PPSOrderWorkplanID=" + lPlanID, 0);
        // MAX picks one planning when several exist, and its default 0 makes a missing planning
        // fail; the planning must carry IsReadOnly -1.
        Assert.Equal(-1, DataMethods.glGetDBValue(oCI, "IsReadOnly", "tdResourcePlannings", "PlanningID=" + lPlanningID, 0));

        Assert.True(PPSOrderWorkPlanFunctions.gbDeleteWorkplans(oCI, oOrder), oCI.oErrors.sErrText());
        Assert.False(DataMethods.gbDBExists(oCI, "PPSOrderWorkplanID", "tdPPSOrderWorkplans", "PPSOrderID=9601"));
        // The positions are checked by the plan ID read before the delete, since the plan row
        // itself is gone.
        Assert.Equal(0, DataMethods.glGetDBCount(oCI, "tdPPSOrderWorkplanPositions", "PPSOrderWorkplanID=" + lPlanID));
    }

    [Fact]
    public void WithoutAJournalOfTheRunNothingIsPlanned()
    {
        ClientInfo oCI = goSession();
        var oOrder = new PPSOrder();
        Assert.True(oOrder.bLoad(oCI, 9602));
        // Counting before and after, rather than expecting zero, lets rows left by other runs stay
        // without failing the test.
        int lBefore = DataMethods.glGetDBCount(oCI, "tdPPSOrderWorkplans", "PPSOrderID=9602");
        Assert.True(PPSOrderWorkPlanFunctions.gbCreateWorkplan(oCI, oOrder));
        Assert.Equal(lBefore, DataMethods.glGetDBCount(oCI, "tdPPSOrderWorkplans", "PPSOrderID=9602"));
    }

    [Fact]
    public void CommissionWarehouseComesFromTheOrdersConfigurationElseTheGeneralSetting()
    {
        ClientInfo oCI = goSession();
        // Order 9602 gets its warehouse from its own configuration, and 9603 falls back to the
        // general setting.
        Assert.Equal(5, PPSOrderFunctions.glGetCommissionStockWarehouseID(oCI, 9602));
        Assert.Equal(3, PPSOrderFunctions.glGetCommissionStockWarehouseID(oCI, 9603));
    }

    [Fact]
    public void ProposalBatchBecomesAPurchaseOrderWithPositionsAndTaxTotals()
    {
        ClientInfo oCI = goSession();
        // Reopening batch 9671's proposals gives a repeated run something to convert; the last
        // assert checks that all of them are marked processed again.
        DataMethods2.glDBExecute(oCI, "UPDATE tdPurchaseProposals SET ProcessDate=NULL WHERE BatchID=9671");
        // The purchase side of the tax matrix (product and supplier taxation 96 give tax group 1,
        // 19 %) only for this run: 015's test rebuilds that side of the matrix.
        DataMethods2.glDBExecute(oCI, "INSERT INTO tdTaxMatrix (TaxProduct,TaxBusinessPartner,SalesTax,TaxGroup,TaxGroupThreshold) " +
            "SELECT 96,96,0,1,1 WHERE NOT EXISTS (SELECT 1 FROM tdTaxMatrix WHERE TaxProduct=96 AND TaxBusinessPartner=96 AND SalesTax=0)");
        int lOrderBatchID;
        // The tax row is deleted in finally right after the call, so it goes even when creation
        // throws, and before any assert can fail.
        try { lOrderBatchID = PurchaseOrders.glCreatePurchaseOrders(oCI, "9671", "", new CreateOrderParams()); }
        finally { DataMethods2.glDBExecute(oCI, "DELETE FROM tdTaxMatrix WHERE TaxProduct=96 AND TaxBusinessPartner=96 AND SalesTax=0"); }
        Assert.NotEqual(0, lOrderBatchID);

        int lOrderID = DataMethods.glGetDBValue(oCI, "OrderID", "tdPurchaseProposalOrders", "OrderBatchID=" + lOrderBatchID, 0);
        var oOrder = new PurchaseOrder();
        Assert.True(oOrder.gbLoad(oCI, lOrderID));
        Assert.Equal(9661, oOrder.oMember.get_lProp("SupplierID"));
        Assert.Equal(2, oOrder.Positions.lCount());
        // 40 kg at 4.50 less 10 % plus 5 pieces at 12.00, 19 % tax
        Assert.Equal(222m, oOrder.oMember["OrderSum", 0m]);
        // 40 × 4.50 = 180, less 10 % gives 162, plus 5 × 12.00 = 60 gives 222; tax is 222 × 0.19 =
        // 42.18 and the gross is 222 + 42.18 = 264.18.
        Assert.Equal(42.18m, oOrder.oMember["TaxSum", 0m]);
        Assert.Equal(264.18m, oOrder.oMember["OrderSumGross", 0m]);
        // All of the order's tax lands in the single row for tax key 1.
        Assert.Equal(42.18m, DataMethods.gcGetDBValue(oCI, "TaxValue", "tdPurchaseOrderTaxes", "TaxKey=1 AND OrderID=" + lOrderID, 0));
        Assert.Equal(0, DataMethods.glGetDBCount(oCI, "tdPurchaseProposals", "BatchID=9671 AND ProcessDate IS NULL"));
    }

    [Fact]
    public void OrderBelowTheSuppliersMinimumValueIsSavedAsIncomplete()
    {
        ClientInfo oCI = goSession();
        DataMethods2.glDBExecute(oCI, "UPDATE tdPurchaseProposals SET ProcessDate=NULL WHERE BatchID=9672");
        // Batch 9672 yields an order sum of 36, below the supplier's minimum, and the order is
        // still saved.
        int lOrderBatchID = PurchaseOrders.glCreatePurchaseOrders(oCI, "9672", "", new CreateOrderParams());
        Assert.NotEqual(0, lOrderBatchID);
        int lOrderID = DataMethods.glGetDBValue(oCI, "OrderID", "tdPurchaseProposalOrders", "OrderBatchID=" + lOrderBatchID, 0);
        Assert.Equal(36m, DataMethods.gcGetDBValue(oCI, "OrderSum", "tdPurchaseOrders", "OrderID=" + lOrderID, 0));
        // The default -1 keeps a missing order row from passing as state 0.
        Assert.Equal(0, DataMethods.glGetDBValue(oCI, "OrderState", "tdPurchaseOrders", "OrderID=" + lOrderID, -1));
    }

    [Fact]
    public void PurchaseOrderWithoutSupplierIsNotSaved()
    {
        ClientInfo oCI = goSession();
        // The order is created without a supplier; saving returns 0 as its ID and leaves a
        // non-empty reason in the Message property.
        PurchaseOrder oOrder = PurchaseOrderMethods2.goCreatePurchaseOrder(oCI, 1, "");
        Assert.Equal(0, PurchaseOrderMethodsT.glSavePurchaseOrder(oCI, oOrder, true));
        Assert.NotEqual("", oOrder.oMember.get_sProp("Message"));
    }

    [Fact]
    public void CallOffLineBecomesAnOrderWithOnlyItsAgreementPosition()
    {
        ClientInfo oCI = goSession();
        DataMethods2.glDBExecute(oCI, "UPDATE tdBlanketPurchaseOrderProductPos SET PurchaseOrderPosIDOrder=NULL WHERE ProductPosID=968111");
        int lOrderID = OrderFunctions.glCreateOrder(oCI, 968111);
        Assert.NotEqual(0, lOrderID);
        var oOrder = new PurchaseOrder();
        Assert.True(oOrder.gbLoad(oCI, lOrderID));
        Assert.Equal(2, oOrder.oMember.get_lProp("OrderType"));
        Assert.Equal(9681, oOrder.oMember.get_lProp("ReferenceOrderID"));
        // Only the call-off's own agreement position, 968101, is carried over, with 20 in both the
        // quantity and the base quantity.
        Assert.Equal(1, oOrder.Positions.lCount());
        var oPos = (PurchaseOrderPos)oOrder.Positions[0];
        Assert.Equal(968101, oPos.oMember.get_lProp("ReferencePosID"));
        Assert.Equal(20m, oPos.oMember["Quantity", 0m]);
        Assert.Equal(20m, oPos.oMember["BaseQuantity", 0m]);
        // The new position's ID is written back onto the call-off line, which is why the reset
        // above is needed before the first call.
        Assert.Equal(oPos.oMember.get_lProp("OrderPosID"), DataMethods.glGetDBValue(oCI, "PurchaseOrderPosIDOrder", "tdBlanketPurchaseOrderProductPos", "ProductPosID=968111", 0));
        // A second call returns the order already made for the line.
        Assert.Equal(lOrderID, OrderFunctions.glCreateOrder(oCI, 968111));
    }

    // A call-off of 20 Stk on an agreement position of 10 Karton (10 Stk each, 50 less 10 %)
    // orders 2 Karton, base 20, at 90 (100 before the discount of 10).
    [Fact]
    public void CallOffInTheBaseUnitBecomesTheAgreementsOrderUnit()
    {
        ClientInfo oCI = goSession();
        // Selects the agreement order 851101 and every order that refers to it, which includes the
        // call-off order made below.
        const string sOrders = "(SELECT OrderID FROM tdPurchaseOrders WHERE OrderID=851101 OR ReferenceOrderID=851101)";
        string[] asDelete = { "tdStatPurchaseOrderPosHistory WHERE OrderID IN " + sOrders, "tdStatPurchaseOrderHistory WHERE OrderID IN " + sOrders,
            "tdPurchaseOrderTaxes WHERE OrderID IN " + sOrders, "tdPurchaseOrderPos WHERE OrderID IN " + sOrders, "tdPurchaseOrders WHERE OrderID IN " + sOrders,
            "tdBlanketPurchaseOrderProductPos WHERE BlanketOrderID=851101", "tdBlanketPurchaseOrderProducts WHERE BlanketOrderID=851101", "tdBlanketPurchaseOrders WHERE BlanketOrderID=851101" };
        // History, tax and position rows are deleted before their orders, and blanket positions
        // before their products and headers. The list runs before the inserts, so leftovers of a
        // failed run cannot block them, and again in finally.
        foreach (string s in asDelete) DataMethods2.glDBExecute(oCI, "DELETE FROM " + s);
        // UnitConversion 10 on the agreement position is what turns the call-off's base quantity
        // into Karton.
        foreach (string s in new[] { "tdPurchaseOrders (OrderID, OrderNumber, OrderType, SupplierID, SupplierNumber, Taxation, CurrUnit) VALUES (851101, 'R-851101', 4, 9661, '70001', 96, 'EUR')",
            "tdPurchaseOrderPos (OrderPosID, OrderID, PosIndex, PosType, ProductID, ProductNumber, Quantity, BaseQuantity, Unit, BaseUnit, UnitConversion, Price, Discount, TaxKey) VALUES " +
            "(851101, 851101, 1, 1, 9212, 'P-9212', 10, 100, 'Karton', 'Stk', 10, 50, 10, 1)",
            "tdBlanketPurchaseOrders (BlanketOrderID, BlanketOrderNumber, PurchaseOrderID) VALUES (851101, 'R-851101', 851101)",
            "tdBlanketPurchaseOrderProducts (BlanketOrderProductID, BlanketOrderID, ProductID, InitialPurchaseOrderPosID) VALUES (851101, 851101, 9212, 851101)",
            "tdBlanketPurchaseOrderProductPos (ProductPosID, BlanketOrderProductID, BlanketOrderID, Quantity, DeliveryDate) VALUES (851111, 851101, 851101, 20, '2026-05-04')" })
            DataMethods2.glDBExecute(oCI, "INSERT INTO " + s);
        try
        {
            int lOrderID = OrderFunctions.glCreateOrder(oCI, 851111);
            Recordset rs = DataMethods.grsGetDBRecordset(oCI, "*", "tdPurchaseOrderPos", "OrderID=" + lOrderID);
            Assert.Equal("Karton", rs["Unit"].sValue);
            // 20 Stk ÷ 10 = 2 Karton, while BaseQuantity keeps the call-off's 20.
            Assert.Equal(2m, rs["Quantity"].cValue);
            Assert.Equal(20m, rs["BaseQuantity"].cValue);
            // Price stays the per-Karton 50; PriceS = 2 × 50 = 100, DiscountS = −10 % of 100 =
            // −10, and PosTotal = 100 − 10 = 90.
            Assert.Equal(50m, rs["Price"].cValue);
            Assert.Equal(90m, rs["PosTotal"].cValue);
            Assert.Equal(100m, rs["PriceS"].cValue);
            Assert.Equal(-10m, rs["DiscountS"].cValue);
        }
        finally { foreach (string s in asDelete) DataMethods2.glDBExecute(oCI, "DELETE FROM " + s); }
    }
}
