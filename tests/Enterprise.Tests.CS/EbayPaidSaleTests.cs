/*
 * Seeds an open item of 50, a sales order with one position, the eBay item that position refers to
 * and the general property ebayOpenItemSetPaid, then raises the after-event of an open-item
 * payment twice through mPay. A local EbayTradingServer receives the eBay calls, with its URL
 * passed through the environment variable EBAY_TRADING_API_URL. A payment of 20 must send no
 * CompleteSale, and a payment of 50 must send exactly one naming the item, the transaction and the
 * paid state. The finally block removes the variable and the property again.
 */
using static TestSession;
using System;
using System.Linq;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Xunit;

// 143 EventOpenItemAddPaymentDebt from its tsSysEvents row (after OpenItemAccounting/AddPaymentDebt,
// as 112 raises it with the payment): a payment that settles the open item of sales order
// AB-3000001 marks its eBay sale paid (CompleteSale to stubs/EbayTradingServer); a partial payment does not.
public class EbayPaidSaleTests
{
    /// <summary>
    /// cPayed is written as the open item's total paid so far, not as an increment: after 20 and
    /// then 50, SumPayed stands at 50 against 50 invoiced. The event object carries only the open
    /// item's ID and the order number AB-3000001.
    /// </summary>
    static void mPay(ClientInfo oClientInfo, decimal cPayed)
    {
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdOpenItemsDebtMain SET SumPayed=" + DataTypeFunctions.Str(cPayed) + " WHERE OpenItemID=3000001");
        var oPayment = new DynamicObject();
        oPayment.set_Prop("OpenItemID", 3000001);
        oPayment.set_Prop("DocumentNumber", "AB-3000001");
        string sError = "";
        Assert.True(SysEvents.gbRaiseAfterEventObject(oClientInfo, "OpenItemAccounting", "AddPaymentDebt", "", oPayment, ref sError));
    }

    [Fact]
    public void SettledOpenItemMarksTheEbaySaleOfItsOrderPaid()
    {
        var oClientInfo = goSession();
        // The position's ReferenceNumber and the eBay item's ItemID are both '300000000001', and
        // tdebayItems ties that item and transaction 3001 to order 3000001; the property is stored
        // as -1 for this test only.
        foreach (string s in new[] { "DELETE FROM tdOpenItemsDebtMain WHERE OpenItemID=3000001", "DELETE FROM tdSalesOrders WHERE OrderID=3000001",
            "DELETE FROM tdSalesOrderPos WHERE OrderPosID=3000001", "DELETE FROM tdebayItems WHERE ItemID='300000000001'",
            "DELETE FROM tdGeneralProperties WHERE PropertyName='ebayOpenItemSetPaid'",
            "INSERT INTO tdOpenItemsDebtMain (OpenItemID, SumInvoiced, SumPayed, SumCashDiscount) VALUES (3000001, 50, 0, 0)",
            "INSERT INTO tdSalesOrders (OrderID, OrderNumber, CustomerID) VALUES (3000001, 'AB-3000001', 9470)",
            "INSERT INTO tdSalesOrderPos (OrderPosID, OrderID, ProductID, Quantity, ReferenceNumber) VALUES (3000001, 3000001, 3000001, 1, '300000000001')",
            "INSERT INTO tdebayItems (ItemID, TransactionID, OrderID) VALUES ('300000000001', '3001', 3000001)",
            "INSERT INTO tdGeneralProperties (PropertyName, DivisionNr, FiscalYear, PropertyValue) VALUES ('ebayOpenItemSetPaid', 0, 0, '-1')" })
            DataMethods2.glDBExecute(oClientInfo, s);
        using (var oEbay = new EbayTradingServer.EbayTradingServer())
        {
            Environment.SetEnvironmentVariable("EBAY_TRADING_API_URL", oEbay.Url);
            try
            {
                mPay(oClientInfo, 20);
                // 20 of 50 leaves 30 open, so no sale is completed.
                Assert.Empty(oEbay.CompletedSales);
                mPay(oClientInfo, 50);
                // Assert.Single also fails if the partial payment had completed a sale as well,
                // since the list keeps every call.
                var oSale = Assert.Single(oEbay.CompletedSales);
                Assert.Equal("300000000001", oSale.Descendants().First(e => e.Name.LocalName == "ItemID").Value);
                Assert.Equal("3001", oSale.Descendants().First(e => e.Name.LocalName == "TransactionID").Value);
                Assert.Equal("true", oSale.Descendants().First(e => e.Name.LocalName == "Paid").Value);
            }
            finally
            {
                // Both are cleared before the server is disposed at the end of the using block, so
                // later tests neither reach it nor find the property.
                Environment.SetEnvironmentVariable("EBAY_TRADING_API_URL", null);
                DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdGeneralProperties WHERE PropertyName='ebayOpenItemSetPaid'");
            }
        }
    }
}
