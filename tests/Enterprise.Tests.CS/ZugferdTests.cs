using static TestSession;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1;
using dorrador.Sys.Data;
using Xunit;

// 145 ZUGFeRD 1.0: a sales order of the schema (section 144) written as the CII invoice XML and
// read back.
public class ZugferdTests
{
    [Fact]
    public void SalesOrderIsExportedAsCIIAndReadBack()
    {
        var oClientInfo = goSession();
        SalesOrder oOrder = SalesOrderMethods2.goCreateSalesOrder(oClientInfo, 2, "", 9470);
        Assert.NotNull(oOrder);
        oOrder.oMember.set_Prop("DeliveryDate", System.DateTime.Today);
        oOrder.oMember.set_Prop("OrderNumber", "ZF-4711");
        var oPos = new SalesOrderPos();
        Assert.True(oPos.gbNew(oClientInfo, dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct));
        Assert.True(SalesOrderPosMethods.gbSetProduct(oClientInfo, oOrder, oPos, 9471, true));
        oPos.oMember.set_Prop("Quantity", 5m);
        oOrder.Positions.bAdd(oPos, -1);
        Assert.True(SalesOrderMethods.gbRecalcOrder(oClientInfo, oOrder));

        string sXml = new Document(oClientInfo, oOrder).sGetContent();
        Assert.Contains("<rsm:CrossIndustryDocument", sXml);
        Assert.Contains("urn:ferd:CrossIndustryDocument:invoice:1p0:extended", sXml);

        var oRead = new Document(sXml, System.Text.Encoding.UTF8);
        Assert.Equal("ZF-4711", oRead.GetInvoiceNumber());
        Assert.Equal(59.5m, oRead.GrandTotalAmount);
        Assert.Single(oRead.CrossIndustryDocumentType.SpecifiedSupplyChainTradeTransaction.IncludedSupplyChainTradeLineItem);
        // The buyer is found again by its customer number.
        Assert.Equal(9470, oRead.lGetCustomerId(oClientInfo));
    }
}
