using static TestSession;
using dorrador.BusinessTasks.Sales.BlanketOrders;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.Sys.Data;
using Xunit;

// 140 sales blanket orders: a call-off line of a blanket order (type 5) becomes a sales order
// (db/schema.sql, section 140).
public class SalesBlanketOrdersTests
{
    [Fact]
    public void CallOffLineOfABlanketOrderBecomesASalesOrder()
    {
        var oClientInfo = goSession();
        // The seeded tax matrix row of customer and product, as SalesOrdersTests sets it.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdTaxMatrix (TaxProduct,TaxBusinessPartner,SalesTax,TaxGroup,TaxGroupThreshold) " +
            "SELECT 1,1,-1,1,1 WHERE NOT EXISTS (SELECT 1 FROM tdTaxMatrix WHERE TaxProduct=1 AND TaxBusinessPartner=1 AND SalesTax=-1)");
        SalesOrder oBlanket = SalesOrderMethods2.goCreateSalesOrder(oClientInfo, 5, "", 9470);
        oBlanket.oMember.set_Prop("DeliveryDate", System.DateTime.Today);
        var oPos = new SalesOrderPos();
        Assert.True(oPos.gbNew(oClientInfo, dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct));
        Assert.True(SalesOrderPosMethods.gbSetProduct(oClientInfo, oBlanket, oPos, 9471, true));
        oPos.oMember.set_Prop("Quantity", 10m);
        oBlanket.Positions.bAdd(oPos, -1);
        Assert.True(SalesOrderMethods.gbRecalcOrder(oClientInfo, oBlanket));
        int lBlanketID = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oBlanket, true);
        Assert.True(lBlanketID > 0, oClientInfo.oErrors.sErrText() + oBlanket.oMember.get_sProp("Message", ""));

        // The agreement, its product line (the blanket position) and a call-off line of 4, as the
        // save hook (SaveSalesOrder) and the blanket-order dialog write them; the hook itself
        // passes only in a database licensed for the blanket-order edition (WWS512).
        int lBlanketPosID = DataMethods.glGetDBValue(oClientInfo, "OrderPosID", "tdSalesOrderPos", "OrderID=" + lBlanketID + " AND PosType=1");
        int lBlanketOrderID = RecordID.glGetNextRecordID(oClientInfo, "tdBlanketOrders");
        int lProductID = RecordID.glGetNextRecordID(oClientInfo, "tdBlanketOrderProducts");
        int lProductPosID = RecordID.glGetNextRecordID(oClientInfo, "tdBlanketOrderProductPos");
        var oParams = new QueryParams("ID", lBlanketOrderID);
        oParams.AddParam("OrderID", lBlanketID);
        oParams.AddParam("ProductID", lProductID);
        oParams.AddParam("PosID", lBlanketPosID);
        oParams.AddParam("ProductPosID", lProductPosID);
        oParams.AddParam("Date", System.DateTime.Today.AddDays(7));
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdBlanketOrders (BlanketOrderID, CustomerID, SalesOrderID) VALUES (@ID, 9470, @OrderID)", oParams);
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdBlanketOrderProducts (BlanketOrderProductID, BlanketOrderID, ProductID, InitialSalesOrderPosID) " +
            "VALUES (@ProductID, @ID, 9471, @PosID)", oParams);
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdBlanketOrderProductPos (ProductPosID, BlanketOrderProductID, BlanketOrderID, Quantity, DeliveryDate) " +
            "VALUES (@ProductPosID, @ProductID, @ID, 4, @Date)", oParams);

        int lOrderID = OrderFunctions.glCreateOrder(oClientInfo, lProductPosID);
        Assert.True(lOrderID > 0, oClientInfo.oErrors.sErrText());
        var oOrder = new SalesOrder();
        Assert.True(oOrder.gbLoad(oClientInfo, lOrderID));
        Assert.Equal(2, oOrder.oMember.get_lProp("OrderType"));
        Assert.Equal(lBlanketID, oOrder.oMember.get_lProp("ReferenceOrderID"));
        // The call-off is saved as a draft holding the blanket position with the called quantity.
        SalesOrderPos oCallOff = null;
        foreach (SalesOrderPos oLoaded in oOrder.Positions)
            if (oLoaded.oMember.get_lProp("PosType") == 1) oCallOff = oLoaded;
        Assert.NotNull(oCallOff);
        Assert.Equal(lBlanketPosID, oCallOff.oMember.get_lProp("ReferencePosID"));
        Assert.Equal(4m, oCallOff.oMember["Quantity", 0m]);
        Assert.Equal(oCallOff.oMember.get_lProp("OrderPosID"), DataMethods.glGetDBValue(oClientInfo, "SalesOrderPosIDOrder", "tdBlanketOrderProductPos", "ProductPosID=" + lProductPosID));

        // A blanket order with call-off lines is not deleted (DeleteSalesOrder, by its tsSysEvents row).
        Assert.False(SalesOrderMethodsT.gbDeleteSalesOrder(oClientInfo, lBlanketID));
        Assert.Contains("Rahmenvertrag", oClientInfo.oErrors.sErrText());
        Assert.True(DataMethods.gbDBExists(oClientInfo, "OrderID", "tdSalesOrders", "OrderID=" + lBlanketID));
    }
}
