using static TestSession;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.BusinessTasks.Sales.POS;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using Xunit;

// 146 Sales.POS: a receipt of the point of sale of user ADM (db/schema.sql, section 146) is made,
// given a position and saved final through the POS order tools, as the POS client calls them; the
// till's movements report (created by name from its tsReportingPage row) lists it.
public class POSTests
{
    [Fact]
    public void ReceiptOfThePointOfSaleIsSaved()
    {
        var oClientInfo = goSession();
        SalesOrder oOrder = OrderTools.glGetSalesOrder(oClientInfo, 0, "");
        Assert.Equal(20, oOrder.oMember.get_lProp("OrderType", 0));
        Assert.Equal(9470, oOrder.oMember.get_lProp("CustomerID", 0));
        var oPos = new SalesOrderPos();
        Assert.True(oPos.gbNew(oClientInfo, dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct));
        Assert.True(SalesOrderPosMethods.gbSetProduct(oClientInfo, oOrder, oPos, 9471, true));
        oPos.oMember.set_Prop("Quantity", 2m);
        oOrder.Positions.bAdd(oPos, -1);
        Assert.True(SalesOrderMethods.gbRecalcOrder(oClientInfo, oOrder));
        OrderTools.goSaveSalesOrder(oClientInfo, oOrder, true);
        Assert.True(oOrder.lOrderID > 0);
        Assert.Equal(9460, DataMethods.glGetDBValue(oClientInfo, "POSPointOfSaleID", "tdSalesOrders", "OrderID=" + oOrder.lOrderID));
        Assert.Contains("\"OrderID\":" + oOrder.lOrderID, OrderTools.gsLoadOrder(oClientInfo, OrderTools.glGetSalesOrder(oClientInfo, oOrder.lOrderID, "")));

        string sClause = "ReportingName='POSMovements'";
        var oRpt = (IRptInterface)BasicFunctions.CreateObject(DataMethods.gsGetDBValue(oClientInfo, "BusinessComponent", "tsReportingPage", sClause),
            DataMethods.gsGetDBValue(oClientInfo, "BusinessTaskFullName", "tsReportingPage", sClause));
        string sParams = "<DlgParams><cboGroup>1</cboGroup><txtPointOfSaleID>9460</txtPointOfSaleID></DlgParams>";
        string sInfo = "";
        int lPages = oRpt.glGetRptPageCount(oClientInfo, sParams, ref sInfo);
        bool bListed = false;
        for (int lPage = 1; lPage <= lPages; lPage++)
            for (var rs = oRpt.grsGetRptBody(oClientInfo, sParams, lPage); !rs.EOF; rs.MoveNext())
                // A receipt (Fincancials below 0, an invoice) is listed with its gross; a credit's sign is turned.
                if (rs["hiddenRecordID"].lValue == oOrder.lOrderID) bListed = rs["Gross"].cValue == oOrder.oMember["OrderSumGross", 0m];
        Assert.True(bListed);
    }
}
