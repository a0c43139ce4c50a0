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

        // The payee account of the export is the first house bank account; other tests add and remove theirs.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdBankAccounts WHERE BankAccountID=1450");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdBankAccounts (BankAccountID, BankAccountName, IBAN) VALUES (1450, 'Hausbank 145', 'DE89 3704 0044 0532 0130 00')");
        string sXml = new Document(oClientInfo, oOrder).sGetContent();
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdBankAccounts WHERE BankAccountID=1450");
        Assert.Contains("<rsm:CrossIndustryDocument", sXml);
        Assert.Contains("urn:ferd:CrossIndustryDocument:invoice:1p0:extended", sXml);

        var oRead = new Document(sXml, System.Text.Encoding.UTF8);
        Assert.Equal("ZF-4711", oRead.GetInvoiceNumber());
        Assert.Equal(59.5m, oRead.GrandTotalAmount);
        Assert.Single(oRead.CrossIndustryDocumentType.SpecifiedSupplyChainTradeTransaction.IncludedSupplyChainTradeLineItem);
        // The buyer is found again by its customer number.
        Assert.Equal(9470, oRead.lGetCustomerId(oClientInfo));
    }

    // 145 import: the CII XML of the export, as an incoming invoice, becomes a purchase order of the
    // supplier found by the seller's payee account (067 Purchase.Orders); its line finds the product by the
    // supplier's product number.
    [Fact]
    public void CIIInvoiceIsImportedAsPurchaseOrder()
    {
        var oClientInfo = goSession();
        // The purchase side of the tax matrix (other tests rewrite the matrix).
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdTaxMatrix WHERE TaxProduct=1 AND TaxBusinessPartner=1 AND SalesTax=0");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdTaxMatrix (TaxProduct, TaxBusinessPartner, SalesTax, TaxGroup, TaxGroupThreshold) VALUES (1, 1, 0, 2, 2)");
        SalesOrder oOrder = SalesOrderMethods2.goCreateSalesOrder(oClientInfo, 2, "", 9470);
        oOrder.oMember.set_Prop("OrderNumber", "ZF-IN-1");
        var oPos = new SalesOrderPos();
        oPos.gbNew(oClientInfo, dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct);
        SalesOrderPosMethods.gbSetProduct(oClientInfo, oOrder, oPos, 9471, true);
        oPos.oMember.set_Prop("Quantity", 5m);
        oOrder.Positions.bAdd(oPos, -1);
        SalesOrderMethods.gbRecalcOrder(oClientInfo, oOrder);
        // The payee account of the export is the first house bank account; other tests add and remove theirs.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdBankAccounts WHERE BankAccountID=1450");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdBankAccounts (BankAccountID, BankAccountName, IBAN) VALUES (1450, 'Hausbank 145', 'DE89 3704 0044 0532 0130 00')");
        string sXml = new Document(oClientInfo, oOrder).sGetContent();
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdBankAccounts WHERE BankAccountID=1450");
        // The supplier holds the payee account the export wrote.
        string sIBAN = System.Text.RegularExpressions.Regex.Match(sXml, "<ram:IBANID>([^<]*)</ram:IBANID>").Groups[1].Value;
        Assert.NotEqual("", sIBAN);
        DataMethods2.glDBExecutePQ(oClientInfo, "UPDATE tdBankDataS SET BankIBAN=@IBAN WHERE BankDataID=9455", new QueryParams("IBAN", sIBAN));
        var oDoc = new Document(sXml, System.Text.Encoding.UTF8);

        int lSupplier = oDoc.lGetTradePartyId(oClientInfo, ZUGFeRDEnums.wfOrderType.Purchase);
        Assert.Equal(9455, lSupplier);
        int lOrderID = oDoc.lCreateOrder(oClientInfo, lSupplier, 1);
        Assert.True(lOrderID > 0);
        string sWhere = "OrderID=" + lOrderID;
        Assert.Equal(lSupplier, DataMethods.glGetDBValue(oClientInfo, "SupplierID", "tdPurchaseOrders", sWhere, 0));
        Assert.Equal("ZF-IN-1", DataMethods.gsGetDBValue(oClientInfo, "ReferenceOrderNumber", "tdPurchaseOrders", sWhere, ""));
        Assert.Equal(50m, DataMethods.gcGetDBValue(oClientInfo, "OrderSum", "tdPurchaseOrders", sWhere, 0m));
        Assert.Equal(59.5m, DataMethods.gcGetDBValue(oClientInfo, "OrderSumGross", "tdPurchaseOrders", sWhere, 0m));
        Assert.Equal(5m, DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdPurchaseOrderPos", sWhere, 0m));
    }

    // A delivery note referenced with its date (written in the sortable format) gives the delivery date.
    [Fact]
    public void DeliveryNoteReferenceGivesTheDeliveryDate()
    {
        var oClientInfo = goSession();
        SalesOrder oOrder = SalesOrderMethods2.goCreateSalesOrder(oClientInfo, 2, "", 9470);
        oOrder.oMember.set_Prop("DeliveryDate", System.DateTime.Today);
        var oDoc = new Document(oClientInfo, oOrder);
        oDoc.CrossIndustryDocumentType.SpecifiedSupplyChainTradeTransaction.ApplicableSupplyChainTradeDelivery.DeliveryNoteReferencedDocument =
            new ReferencedDocumentType("L-4711", new System.DateTime(2026, 11, 2));
        Assert.Equal(new System.DateTime(2026, 11, 2), oDoc.DeliveryDate);
    }
}
