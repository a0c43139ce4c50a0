/*
 * Builds a supplier, a product, order type 7081, a payment condition and a rate for currency XPO
 * in the current period with goCreate, makes an invoice with one article position with goInvoice,
 * and saves it through PurchaseOrderMethodsT.glSavePurchaseOrder. Every test starts from goCreate
 * and ends in mDelete; goCreate also runs mDelete first, so rows left by a failed run are cleared
 * before the next one. The tests read back what the save wrote: turnover, payment, address and
 * open item rows, and the refusal for a currency without a rate.
 */
using static TestSession;
using System;
using dorrador.BusinessTasks.Purchase.Orders;
using dorrador.Sys.Data;
using Xunit;

// 067: a purchase invoice (order type 7081, Fincancials -1 as the seeded 2602) saved complete
// through glSavePurchaseOrder keeps its positions' turnover and, as its default payment, its supplier's
// payment condition, which goCreatePurchaseOrder gives it, as it gives its address. Its
// supplier's open items need licence edition KFM or WWS16 and its transfer queue WWS1 or KFM, which the
// seeded session lacks: behind that check (gbAddOpenItems) the item comes from its payment; saved back
// incomplete, the item goes. A complete order in a currency without a rate for its period is refused.
public class PurchaseOrderFinancialsTests
{
    /// <summary>
    /// Order-bound tables are matched through a subquery on tdPurchaseOrders, so they are deleted
    /// before that table; open item sub rows go before their main rows for the same reason.
    /// </summary>
    static void mDelete(ClientInfo oClientInfo)
    {
        const string sOrders = "(SELECT OrderID FROM tdPurchaseOrders WHERE SupplierID=7080001)";
        foreach (string s in new[] { "tdOpenItemsCredSub WHERE OpenItemID IN (SELECT OpenItemID FROM tdOpenItemsCredMain WHERE SupplierID=7080001)",
            "tdOpenItemsCredMain WHERE SupplierID=7080001", "tdTransferAccounting WHERE ItemType=2 AND ItemID IN " + sOrders,
            "tdPurchaseOrderPayments WHERE OrderID IN " + sOrders, "tdPurchaseOrderTaxes WHERE OrderID IN " + sOrders, "tdPurchaseOrderPos WHERE OrderID IN " + sOrders,
            "tdStatPurchaseOrderHistory WHERE SupplierID=7080001", "tdStatPurchaseOrderPosHistory WHERE OrderID IN " + sOrders,
            "tdPurchaseOrders WHERE SupplierID=7080001", "tdPurchaseOrderTypes WHERE OrderType=7081", "tdSuppliers WHERE SupplierID=7080001",
            "tdAddresses WHERE AddressID=7080001", "tdProducts WHERE ProductID=7080011", "tdPaymentConditions WHERE ConditionID=7080001",
            "tdCurrencyRates WHERE CurrUnit IN ('XPO', 'XPP')" })
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM " + s);
    }

    static ClientInfo goCreate()
    {
        var oClientInfo = goSession();
        mDelete(oClientInfo);
        // PaymentConditions 7080001 links the supplier to the condition: a 30-day target and 2%
        // discount within 10 days.
        foreach (string s in new[] { "tdAddresses (AddressID, Matchcode, Name1, EMail) VALUES (7080001, 'Lief 78', 'Lieferant 78', 'rechnung78@example.org')",
            "tdSuppliers (SupplierID, SupplierNumber, AddressID, CurrencyUnit, Taxation, PaymentConditions) VALUES (7080001, '70801', 7080001, 'XPO', 1, 7080001)",
            "tdProducts (ProductID, ProductNumber, Matchcode, Name1, BaseUnit, Taxation) VALUES (7080011, 'P-70801', 'Bolzen', 'Bolzen', 'Stk', 1)",
            "tdPurchaseOrderTypes (OrderType, TypeDesc, StateOutput, Fincancials) VALUES (7081, 'Rechnung 78', 4, -1)",
            "tdPaymentConditions (ConditionID, ConditionDesc, PaymentTarget, CashDiscountPercent1, CashDiscountDuration1, CollectionType) VALUES (7080001, '30 Tage, 10 Tage 2%', 30, 2, 10, 'UEB78')" })
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO " + s);
        // Rate 0.5 for XPO in the client's current period: internal amounts are half the order's,
        // so turnover 600 gives 300 internal. XPP gets no rate.
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdCurrencyRates (CurrUnit, FinancialPeriod, CurrRate) VALUES ('XPO', @Period, 0.5)",
            new QueryParams("Period", oClientInfo.oClientProperties.lCurrentPeriod));
        return oClientInfo;
    }

    // An invoice of 6 x 100 (19% tax) for the supplier, as 145, 038 and 120 make one.
    static PurchaseOrder goInvoice(ClientInfo oClientInfo)
    {
        // The order takes its supplier's address and payment condition here, before any position
        // is added.
        PurchaseOrder oOrder = PurchaseOrderMethods2.goCreatePurchaseOrder(oClientInfo, 7081, "", 7080001, false);
        var oPos = new PurchaseOrderPos();
        oPos.gbNew(oClientInfo, dorrador.BusinessTasks.Purchase.Orders.PublicEnums.wfEnumPurchasePosTypes.wfPurchasePosTypeArticle);
        // Quantity and price are set after gbSetProduct, so these are the values saved: 6 x 100 =
        // 600.
        Assert.True(PurchaseOrderPosMethods.gbSetProduct(oClientInfo, oOrder, oPos, 7080011, false));
        oPos.oMember.set_Prop("Quantity", 6m);
        oPos.oMember.set_Prop("Price", 100m);
        oOrder.Positions.bAdd(oPos);
        return oOrder;
    }

    [Fact]
    public void CompleteInvoiceGivesTheSuppliersOpenItemWhichGoesWhenSavedBackIncomplete()
    {
        var oClientInfo = goCreate();
        try
        {
            // With true the invoice is saved complete; the new order ID comes back, and 0 means
            // refused, as the last test shows.
            int lOrderID = PurchaseOrderMethodsT.glSavePurchaseOrder(oClientInfo, goInvoice(oClientInfo), true);
            Assert.True(lOrderID > 0);
            // Right after the save, no open item exists for the supplier.
            Assert.False(DataMethods.gbDBExists(oClientInfo, "OpenItemID", "tdOpenItemsCredMain", "SupplierID=7080001"));
            // Turnover 600 is 6 x 100; InternalTurnover 300 is that amount at the rate 0.5.
            Assert.Equal(300m, DataMethods.gcGetDBValue(oClientInfo, "InternalTurnover", "tdPurchaseOrderPos", "Turnover=600 AND OrderID=" + lOrderID, 0m));
            // One default payment row carries the condition's target, discount and collection
            // type.
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdPurchaseOrderPayments", "OrderID=" + lOrderID +
                " AND IsDefault=-1 AND PaymentCondition=7080001 AND PaymentTarget=30 AND CashDiscountPercent1=2 AND CollectionType='UEB78'"));
            // Behind the licence check; made again, the item is replaced, not doubled.
            var oOrder = new PurchaseOrder();
            Assert.True(oOrder.gbLoad(oClientInfo, lOrderID));
            // The two calls differ only in their third argument; after both, exactly one main item
            // must remain, as MoveNext and EOF check below.
            Assert.True(PurchaseOrderFinancials.gbAddOpenItems(oClientInfo, oOrder, false, -1));
            Assert.True(PurchaseOrderFinancials.gbAddOpenItems(oClientInfo, oOrder, true, -1));
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdOpenItemsCredMain", "SupplierID=7080001");
            Assert.Equal(lOrderID.ToString(), rs["OpenItemNr"].sValue);
            // 714 is 600 plus 19% tax of 114; 357 is 714 at the rate 0.5.
            Assert.Equal(714m, rs["SumInvoiced"].cValue);
            Assert.Equal(357m, rs["SumInvoicedInternal"].cValue);
            Assert.Equal("XPO", rs["CurrUnit"].sValue);
            Assert.Equal(lOrderID, rs["InitialPurchaseOrderID"].lValue);
            DateTime dtBooking = oClientInfo.oClientProperties.dtBookingDate.Date;
            // Due dates count from the booking date: 30 days for the target, 10 days for the 2%
            // discount.
            Assert.Equal(dtBooking.AddDays(30), rs["DueDate"].dtValue);
            Assert.Equal(dtBooking.AddDays(10), rs["DueDateCashDiscount1"].dtValue);
            rs.MoveNext();
            Assert.True(rs.EOF);
            // One sub row carries the order ID as its BookingID.
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdOpenItemsCredSub", "BookingID=" + lOrderID + " AND BookingSource=0"));
            // No accounting transfer row is written for the order.
            Assert.False(DataMethods.gbDBExists(oClientInfo, "TransferID", "tdTransferAccounting", "ItemType=2 AND ItemID=" + lOrderID));

            Assert.True(oOrder.gbLoad(oClientInfo, lOrderID));
            // Saved back with false, the same order ID comes back and the supplier's open item is
            // removed.
            Assert.Equal(lOrderID, PurchaseOrderMethodsT.glSavePurchaseOrder(oClientInfo, oOrder, false));
            Assert.False(DataMethods.gbDBExists(oClientInfo, "OpenItemID", "tdOpenItemsCredMain", "SupplierID=7080001"));
        }
        finally { mDelete(oClientInfo); }
    }

    // The order keeps its supplier's address, whose e-mail 114's order mailing sends it to.
    [Fact]
    public void OrderMadeForASupplierIsMailedToTheSuppliersAddress()
    {
        var oClientInfo = goCreate();
        try
        {
            int lOrderID = PurchaseOrderMethodsT.glSavePurchaseOrder(oClientInfo, goInvoice(oClientInfo), true);
            // The order keeps its supplier's AddressID 7080001, and the mailing lookup for this
            // order returns that address's e-mail.
            Assert.Equal(7080001, DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdPurchaseOrders", "OrderID=" + lOrderID));
            Assert.Equal("rechnung78@example.org", dorrador.BusinessTasks.PrintServices.OrderMailing.OrderMailingMethods.gsGetOrderReceiverEMail(oClientInfo, 4000, lOrderID));
        }
        finally { mDelete(oClientInfo); }
    }

    [Fact]
    public void SupplierWithoutPaymentConditionGivesTheOrderNoPayment()
    {
        var oClientInfo = goCreate();
        try
        {
            // With PaymentConditions 0 the supplier has no condition, so the saved order gets no
            // payment row at all.
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdSuppliers SET PaymentConditions=0 WHERE SupplierID=7080001");
            int lOrderID = PurchaseOrderMethodsT.glSavePurchaseOrder(oClientInfo, goInvoice(oClientInfo), true);
            Assert.True(lOrderID > 0);
            Assert.False(DataMethods.gbDBExists(oClientInfo, "OrderID", "tdPurchaseOrderPayments", "OrderID=" + lOrderID));
        }
        finally { mDelete(oClientInfo); }
    }

    [Fact]
    public void CompleteOrderInACurrencyWithoutRateIsRefused()
    {
        var oClientInfo = goCreate();
        try
        {
            // XPP has no rate in tdCurrencyRates, so the complete save must be refused.
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdSuppliers SET CurrencyUnit='XPP' WHERE SupplierID=7080001");
            PurchaseOrder oOrder = goInvoice(oClientInfo);
            // The save returns 0, leaves its reason in the order's Message property and writes no
            // order row.
            Assert.Equal(0, PurchaseOrderMethodsT.glSavePurchaseOrder(oClientInfo, oOrder, true));
            Assert.Equal("Kein Währungskurs angegeben.", oOrder.oMember.get_sProp("Message", ""));
            Assert.False(DataMethods.gbDBExists(oClientInfo, "OrderID", "tdPurchaseOrders", "SupplierID=7080001"));
        }
        finally { mDelete(oClientInfo); }
    }
}
