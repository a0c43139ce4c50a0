/*
 * Covers the collective-invoice run. The helper saves a delivery (order type 3) for customer 9470
 * with one line of product 9471. Each test then prepares batch rows, source rows or order fields
 * and calls into CollInvoices. The first test writes a batch of two deliveries itself and checks
 * the single invoice made from it. The other two call gbCreateBatchesAndSources with XML filter
 * parameters and check which deliveries become sources. Those two undo their changes in finally
 * blocks: they clear the mail setting, delete the source and batch rows they made and set
 * Completed=-1 on the deliveries they used.
 */
using static TestSession;
using dorrador.BusinessTasks.Sales.CollInvoices;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// 141 collective invoices: the marked orders of a batch become one invoice per customer
// (order type 12; db/schema.sql, section 141).
public class SalesCollInvoicesTests
{
    /// <summary>
    /// Returns the OrderID of a newly saved delivery with the given quantity, and any failed step
    /// fails the calling test. The tax matrix insert is guarded by NOT EXISTS, so calling this
    /// helper again adds no second row.
    /// </summary>
    static int glNewDelivery(ClientInfo oClientInfo, decimal cQuantity)
    {
        // The seeded tax matrix row of customer and product, as SalesOrdersTests sets it.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdTaxMatrix (TaxProduct,TaxBusinessPartner,SalesTax,TaxGroup,TaxGroupThreshold) " +
            "SELECT 1,1,-1,1,1 WHERE NOT EXISTS (SELECT 1 FROM tdTaxMatrix WHERE TaxProduct=1 AND TaxBusinessPartner=1 AND SalesTax=-1)");
        SalesOrder oOrder = SalesOrderMethods2.goCreateSalesOrder(oClientInfo, 3, "", 9470);
        oOrder.oMember.set_Prop("DeliveryDate", System.DateTime.Today);
        var oPos = new SalesOrderPos();
        Assert.True(oPos.gbNew(oClientInfo, dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct));
        Assert.True(SalesOrderPosMethods.gbSetProduct(oClientInfo, oOrder, oPos, 9471, true));
        oPos.oMember.set_Prop("Quantity", cQuantity);
        oOrder.Positions.bAdd(oPos, -1);
        // The recalculation runs after the line is added, so the order's sums include it when
        // glSaveSalesOrder writes the order.
        Assert.True(SalesOrderMethods.gbRecalcOrder(oClientInfo, oOrder));
        int lOrderID = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, true);
        // A result of 0 or less counts as failure; the assertion message joins the error list with
        // the order's Message property.
        Assert.True(lOrderID > 0, oClientInfo.oErrors.sErrText() + oOrder.oMember.get_sProp("Message", ""));
        return lOrderID;
    }

    [Fact]
    public void TwoDeliveryNotesOfOneCustomerBecomeOneCollectiveInvoice()
    {
        var oClientInfo = goSession();
        int lDelivery1 = glNewDelivery(oClientInfo, 2);
        int lDelivery2 = glNewDelivery(oClientInfo, 3);

        // The batch with its two source orders, as the batch dialog leaves it.
        int lBatchID = RecordID.glGetNextRecordID(oClientInfo, "tdCollectiveInvoiceBatches");
        // The batch row carries the user name ADM, and the loop below links each delivery's
        // OrderID to the batch in tdCollectiveInvoiceSources.
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdCollectiveInvoiceBatches (BatchID, UserName) VALUES (@ID, 'ADM')", new QueryParams("ID", lBatchID));
        foreach (int lOrderID in new[] { lDelivery1, lDelivery2 })
        {
            var oParams = new QueryParams("ID", lBatchID);
            oParams.AddParam("OrderID", lOrderID);
            DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdCollectiveInvoiceSources (BatchID, OrderID) VALUES (@ID, @OrderID)", oParams);
        }

        // The marked orders go in as one semicolon-separated string of OrderIDs, e.g. "101;102"
        // for deliveries 101 and 102, with an empty parameter block.
        Assert.True(CollInvoices.gbCreateCollectiveInvoices(oClientInfo, lBatchID.ToString(), lDelivery1 + ";" + lDelivery2, "<Params></Params>"),
            oClientInfo.oErrors.sErrText());
        // The invoice is found through the batch's row in tdCollectiveInvoiceResults. Both
        // deliveries belong to customer 9470, so they should end up in one invoice.
        int lInvoiceID = DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdCollectiveInvoiceResults", "BatchID=" + lBatchID);
        Assert.True(lInvoiceID > 0, oClientInfo.oErrors.sErrText());
        Assert.Equal(12, DataMethods.glGetDBValue(oClientInfo, "OrderType", "tdSalesOrders", "OrderID=" + lInvoiceID));
        Assert.Equal(9470, DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdSalesOrders", "OrderID=" + lInvoiceID));
        // One position for each note's line, with its quantity.
        Assert.Equal(5m, DataMethods.gcGetDBValue(oClientInfo, "SUM(Quantity)", "tdSalesOrderPos", "OrderID=" + lInvoiceID + " AND PosType=1"));
        // The sum and the count are checked together: 2 + 3 = 5 in two rows shows the lines stayed
        // separate and were not merged into one line of 5.
        Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdSalesOrderPos", "OrderID=" + lInvoiceID + " AND PosType=1"));
        // The batch is closed: its source rows are gone.
        Assert.False(DataMethods.gbDBExists(oClientInfo, "OrderID", "tdCollectiveInvoiceSources", "BatchID=" + lBatchID));
    }

    // A delivery mailed with OrderMailSetOrderPrinted (066's path, which 114's order mailing takes) is printed
    // (OrderState 3), and a printed delivery is still a source of a collective invoice.
    [Fact]
    public void MailedDeliveryIsPrintedAndStaysACollectiveInvoiceSource()
    {
        var oClientInfo = goSession();
        int lDelivery = glNewDelivery(oClientInfo, 2);
        // The setting is switched on only for this test; the finally block clears it again.
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "OrderMailSetOrderPrinted", -1);
        try
        {
            dorrador.FrontendApp.Print.ToolFunctions.gSetPrintedStateFromMail(oClientInfo, "salesorders", lDelivery);
            // With the setting on, mailing the delivery moves its OrderState to 3.
            Assert.Equal(3, DataMethods.glGetDBValue(oClientInfo, "OrderState", "tdSalesOrders", "OrderID=" + lDelivery));
            // The run takes the orders of the collective invoice types it is given (here the delivery's own).
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdSalesOrders SET CollectiveInvoiceTypeOrder='SR93' WHERE OrderID=" + lDelivery);
            string sNumber = DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdSalesOrders", "OrderID=" + lDelivery);
            // The From and To order-number filters both hold the delivery's own number, and "SR93"
            // matches the type just written to it, so the run selects this delivery.
            Assert.True(CollInvoices.gbCreateBatchesAndSources(oClientInfo, "<Params><txtSalesOrderFromExt>" + sNumber + "</txtSalesOrderFromExt><txtSalesOrderToExt>" +
                sNumber + "</txtSalesOrderToExt></Params>", "SR93"));
            Assert.True(DataMethods.gbDBExists(oClientInfo, "OrderID", "tdCollectiveInvoiceSources", "OrderID=" + lDelivery));
        }
        finally
        {
            GeneralProperties.gbClearGeneralProperty(oClientInfo, "OrderMailSetOrderPrinted");
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdCollectiveInvoiceSources WHERE OrderID=" + lDelivery);
            // Setting Completed=-1 on the delivery here is part of the test's cleanup.
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdSalesOrders SET Completed=-1 WHERE OrderID=" + lDelivery);
        }
    }

    // With CheckOrderCustomer, the deliveries of one ordering customer that names an
    // invoice recipient form one group; together they reach a minimum gross sum that each alone misses.
    [Fact]
    public void DeliveriesOfTheOrderingCustomerReachTheMinimumSumTogether()
    {
        var oClientInfo = goSession();
        int lDelivery1 = glNewDelivery(oClientInfo, 2);
        int lDelivery2 = glNewDelivery(oClientInfo, 3);
        string sOrders = lDelivery1 + "," + lDelivery2;
        // Both deliveries get the same collective invoice type and the invoice recipient 1401,
        // which the CheckOrderCustomer option groups by.
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdSalesOrders SET CollectiveInvoiceTypeOrder='SR104', InvoiceTo=1401 WHERE OrderID IN (" + sOrders + ")");
        try
        {
            // The minimum is the larger gross sum truncated to an integer plus 1. If the sums were
            // 119 and 178.50, the minimum would be 179: neither delivery reaches it alone, but
            // together they reach 297.50.
            decimal cMax = DataMethods.gcGetDBValue(oClientInfo, "MAX(OrderSumGross)", "tdSalesOrders", "OrderID IN (" + sOrders + ")");
            Assert.True(CollInvoices.gbCreateBatchesAndSources(oClientInfo, "<Params><txtCustomerFromExt>K-9470</txtCustomerFromExt><txtCustomerToExt>K-9470</txtCustomerToExt>" +
                "<chkCheckOrderCustomer>-1</chkCheckOrderCustomer><txtInvoiceSumGross>" + ((int)cMax + 1) + "</txtInvoiceSumGross></Params>", "SR104"));
            // Two source rows mean the pair formed one group that passed the minimum.
            Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdCollectiveInvoiceSources", "OrderID IN (" + sOrders + ")"));
        }
        finally
        {
            // Batches are deleted first because the subquery finds their IDs through the source
            // rows. Deleting the sources first would leave the batches behind.
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdCollectiveInvoiceBatches WHERE BatchID IN (SELECT BatchID FROM tdCollectiveInvoiceSources WHERE OrderID IN (" + sOrders + "))");
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdCollectiveInvoiceSources WHERE OrderID IN (" + sOrders + ")");
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdSalesOrders SET Completed=-1 WHERE OrderID IN (" + sOrders + ")");
        }
    }
}
