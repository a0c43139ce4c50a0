using static TestSession;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.FrontendApp.AspSalesTools;
using Xunit;

// 072 FrontendApp.AspSalesTools: the sales order of the posted order form (customer 9470 and
// product 9471 of section 144 in db/schema.sql).
public class AspSalesToolsTests
{
    [Fact]
    public void PostedOrderFormGivesTheOrderWithItsPosition()
    {
        var oClientInfo = goSession();
        SalesOrder oOrder = AspSalesOrderTools.goGetSalesOrderFromForm(oClientInfo,
            "<Values><txtOrderType>2</txtOrderType><txtCustomerID>9470</txtCustomerID><txtPostalCode>12345</txtPostalCode>" +
            "<txtPosProductID_R0>9471</txtPosProductID_R0><txtPosQuantity_R0>5</txtPosQuantity_R0><txtPosPrice_R0>12</txtPosPrice_R0></Values>");
        Assert.NotNull(oOrder);
        Assert.Equal(9470, oOrder.oMember.get_lProp("CustomerID"));
        // "txtPostal..." is a head field, not a position field.
        Assert.Equal("12345", oOrder.oMember.get_sProp("PostalCode"));
        Assert.Equal(1, oOrder.Positions.lCount());
        var oPos = (SalesOrderPos)oOrder.Positions[0];
        Assert.Equal(9471, oPos.oMember.get_lProp("ProductID"));
        Assert.Equal(5m, oPos.oMember["Quantity", 0m]);
        Assert.Equal(12m, oPos.oMember["Price", 0m]);
        Assert.Equal(0, oPos.oMember.get_lProp("PosIndex"));
    }
}
