/*
 * Covers the quote, order, delivery and invoice chain for two customers, and the rule that a
 * completed source document passes on no quantity. gSetUpData writes customers, products, prices,
 * a 7 % tax key and a customer discount once per process, guarded by a lock and a static flag. It
 * deletes the fixed IDs before inserting them again. glSaveOrder builds and saves a new document,
 * and glFollowUp saves one derived from a source. Both gSetUpData and glSaveOrder are internal
 * because other test classes call them. The Collection attribute keeps these tests from running in
 * parallel with the other classes of the same xUnit collection.
 */
using static TestSession;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.Sys.Data;
using Xunit;

// 144 document chain (quote -> order -> delivery -> invoice, order types of section 144) with 147's
// prices, discounts and taxes, for two customers (2800001 without, 2800002 with a
// customer discount on product 2800011) and two products (2800011 at 19 %, 2800012 at 7 %).
[Collection("SalesData")]
public class SalesDocumentChainTests
{
    /// <summary>
    /// Becomes true after the first complete setup, and is read and written only inside the lock.
    /// </summary>
    static bool mbDataSetUp;

    // Once a test run: the tests of other collections (mail) use the same customers.
    internal static void gSetUpData(ClientInfo oClientInfo)
    {
        // A caller that arrives while another is setting up waits on the lock and then returns on
        // the flag, so the rows are never written twice at the same time.
        lock (typeof(SalesDocumentChainTests))
        {
        if (mbDataSetUp) return;
        foreach (string sSql in new[] {
            "DELETE FROM tdProductCustomerDiscounts WHERE DiscountID=2800001",
            "DELETE FROM tdProductCustomerPrices WHERE CustomerID IN (2800001,2800002)",
            "DELETE FROM tdProductCustomers WHERE CustomerID IN (2800001,2800002)",
            "DELETE FROM tdCustomers WHERE CustomerID IN (2800001,2800002)",
            "DELETE FROM tdAddresses WHERE AddressID IN (2800001,2800002)",
            "DELETE FROM tdProducts WHERE ProductID IN (2800011,2800012)",
            "DELETE FROM tdTaxMatrix WHERE TaxProduct=28",
            "DELETE FROM tdTaxKeys WHERE TaxKey=28",
            // The 7 % tax: products of tax class 28 with customers of class 1 take tax group 28.
            "INSERT INTO tdTaxKeys (TaxKey, TaxGroup, TaxRate, TaxKeyDesc) VALUES (28, 28, 7, 'USt 7%')",
            "INSERT INTO tdTaxMatrix (TaxProduct,TaxBusinessPartner,SalesTax,TaxGroup,TaxGroupThreshold) VALUES (28,1,-1,28,28)",
            "INSERT INTO tdTaxMatrix (TaxProduct,TaxBusinessPartner,SalesTax,TaxGroup,TaxGroupThreshold) " +
                "SELECT 1,1,-1,1,1 WHERE NOT EXISTS (SELECT 1 FROM tdTaxMatrix WHERE TaxProduct=1 AND TaxBusinessPartner=1 AND SalesTax=-1)",
            "INSERT INTO tdAddresses (AddressID, Name1, Country, Matchcode) VALUES (2800001, 'Kunde 28-1', 'DE', 'K28-1'), (2800002, 'Kunde 28-2', 'DE', 'K28-2')",
            "INSERT INTO tdCustomers (CustomerID, AddressID, CustomerNumber, CurrencyUnit, PriceType, Taxation, PaymentConditions) VALUES " +
                "(2800001, 2800001, 'K-2800001', 'EUR', 0, 1, 9470), (2800002, 2800002, 'K-2800002', 'EUR', 0, 1, 9470)",
            "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit, SalesUnit, Taxation, ProductGroup, ProductType, GetsDiscount) VALUES " +
                "(2800011, 'P-2800011', 'Ware 19', 'Stk', 'Stk', 1, 'Waren', 1, -1), (2800012, 'P-2800012', 'Buch 7', 'Stk', 'Stk', 28, 'Waren', 1, -1)",
            "INSERT INTO tdProductCustomers (CustomerID, ProductID, PriceDecimals, CurrUnit) VALUES " +
                "(2800001, 2800011, 2, 'EUR'), (2800001, 2800012, 2, 'EUR'), (2800002, 2800011, 2, 'EUR'), (2800002, 2800012, 2, 'EUR')",
            "INSERT INTO tdProductCustomerPrices (CustomerID, ProductID, Quantity, Price) VALUES " +
                "(2800001, 2800011, 1, 100), (2800001, 2800012, 1, 20), (2800002, 2800011, 1, 100), (2800002, 2800012, 1, 20)",
            // Customer 2800002 gets 10 % on product 2800011 from 1 piece on.
            "INSERT INTO tdProductCustomerDiscounts (DiscountID, CustomerID, ProductID, Quantity, Discount) VALUES (2800001, 2800002, 2800011, 1, 10)" })
            DataMethods2.glDBExecute(oClientInfo, sSql);
        // The flag is set only after every statement has run. If one throws first, the next call
        // runs the whole setup again, deletes included.
        mbDataSetUp = true;
        }
    }

    /// <summary>
    /// Quantities map by position to products 2800011 and 2800012, so acQuantities holds at most
    /// two entries. For example (2, 5) means 2 of 2800011 and 5 of 2800012.
    /// </summary>
    internal static int glSaveOrder(ClientInfo oClientInfo, int lOrderType, int lCustomerID, params decimal[] acQuantities)
    {
        SalesOrder oOrder = SalesOrderMethods2.goCreateSalesOrder(oClientInfo, lOrderType, "", lCustomerID);
        Assert.NotNull(oOrder);
        oOrder.oMember.set_Prop("DeliveryDate", System.DateTime.Today);
        int[] alProducts = { 2800011, 2800012 };
        for (int i = 0; i < acQuantities.Length; i++)
        {
            var oPos = new SalesOrderPos();
            Assert.True(oPos.gbNew(oClientInfo, dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct));
            Assert.True(SalesOrderPosMethods.gbSetProduct(oClientInfo, oOrder, oPos, alProducts[i], true), oClientInfo.oErrors.sErrText());
            oPos.oMember.set_Prop("Quantity", acQuantities[i]);
            oOrder.Positions.bAdd(oPos, -1);
        }
        Assert.True(SalesOrderMethods.gbRecalcOrder(oClientInfo, oOrder));
        int lOrderID = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, true);
        Assert.True(lOrderID > 0, oClientInfo.oErrors.sErrText() + oOrder.oMember.get_sProp("Message", ""));
        return lOrderID;
    }

    // The follow-up document of a saved one, as the order dialog's "create from" makes it.
    static int glFollowUp(ClientInfo oClientInfo, int lOrderType, int lSourceID, int lCustomerID)
    {
        // The source document's ID is passed as a string; goCreateSalesOrder builds the new
        // document from it, and no lines are added here.
        SalesOrder oOrder = SalesOrderMethods2.goCreateSalesOrder(oClientInfo, lOrderType, lSourceID.ToString(), lCustomerID);
        Assert.NotNull(oOrder);
        Assert.True(SalesOrderMethods.gbRecalcOrder(oClientInfo, oOrder));
        int lOrderID = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, true);
        Assert.True(lOrderID > 0, oClientInfo.oErrors.sErrText() + oOrder.oMember.get_sProp("Message", ""));
        return lOrderID;
    }

    /// <summary>
    /// Reads one header field of the order, such as OrderSum, TaxSum or OrderSumGross.
    /// </summary>
    static decimal gcSum(ClientInfo oClientInfo, string sField, int lOrderID) =>
        DataMethods.gcGetDBValue(oClientInfo, sField, "tdSalesOrders", "OrderID=" + lOrderID);

    [Fact]
    public void QuoteBecomesOrderDeliveryAndInvoiceWithTaxesAndTheCustomersDiscount()
    {
        var oClientInfo = goSession();
        gSetUpData(oClientInfo);
        // Customer 1: 2 x 100 at 19 % and 5 x 20 at 7 %: net 300, tax 38 + 7.
        // Customer 2: the same with 10 % off the first product: net 280, tax 34.20 + 7.
        foreach (var (lCustomerID, cNet, cTax) in new[] { (2800001, 300m, 45m), (2800002, 280m, 41.2m) })
        {
            int lQuote = glSaveOrder(oClientInfo, 1, lCustomerID, 2, 5);
            int lOrder = glFollowUp(oClientInfo, 2, lQuote, lCustomerID);
            int lDelivery = glFollowUp(oClientInfo, 3, lOrder, lCustomerID);
            int lInvoice = glFollowUp(oClientInfo, 4, lDelivery, lCustomerID);
            // Each of the four documents must keep the quantity 7 and the same sums, which shows
            // every step took over the full open quantity and the same prices.
            foreach (int lOrderID in new[] { lQuote, lOrder, lDelivery, lInvoice })
            {
                Assert.Equal(7m, DataMethods.gcGetDBValue(oClientInfo, "SUM(Quantity)", "tdSalesOrderPos", "OrderID=" + lOrderID + " AND PosType=1"));
                Assert.Equal(cNet, gcSum(oClientInfo, "OrderSum", lOrderID));
                Assert.Equal(cTax, gcSum(oClientInfo, "TaxSum", lOrderID));
                Assert.Equal(cNet + cTax, gcSum(oClientInfo, "OrderSumGross", lOrderID));
            }
            // Delivered and invoiced in full: a second invoice from the delivery finds nothing open.
            SalesOrder oNext = SalesOrderMethods2.goCreateSalesOrder(oClientInfo, 4, lDelivery.ToString(), lCustomerID);
            // "Nothing open" is accepted in three forms: no order object, no positions, or no open
            // product quantity.
            Assert.True(oNext == null || oNext.Positions.lCount() == 0 ||
                DataTypeFunctions_Sum(oNext) == 0);
        }
    }

    [Fact]
    public void OrderClosedByHandGivesNoDelivery()
    {
        var oClientInfo = goSession();
        gSetUpData(oClientInfo);
        int lOrder = glSaveOrder(oClientInfo, 2, 2800001, 2, 5);
        // Completed is set directly in the table, as a manual close would leave it.
        DataMethods2.glDBUpdate(oClientInfo, "tdSalesOrders", "Completed=-1", "OrderID=" + lOrder);
        // The positions of a completed source document are not taken over.
        SalesOrder oNext = SalesOrderMethods2.goCreateSalesOrder(oClientInfo, 3, lOrder.ToString(), 2800001);
        Assert.True(oNext == null || DataTypeFunctions_Sum(oNext) == 0);
    }

    /// <summary>
    /// Adds up Quantity over the product lines (PosType 1) that are not flagged PosDeleted. For
    /// example, lines of 2 and 5 plus a deleted line of 3 give 7.
    /// </summary>
    static decimal DataTypeFunctions_Sum(SalesOrder oOrder)
    {
        decimal c = 0;
        foreach (SalesOrderPos oPos in oOrder.Positions)
            if (oPos.oMember.get_lProp("PosType", 0) == 1 && !oPos.oMember.get_bProp("PosDeleted", false)) c += oPos.oMember["Quantity", 0m];
        return c;
    }
}
