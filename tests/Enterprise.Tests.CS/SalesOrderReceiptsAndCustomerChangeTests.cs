/*
 * Covers point-of-sale receipts with a coupon ledger, the till movements report and changing an
 * order's customer. moReceipt builds a receipt from flat groups of five values through OrderTools
 * and saves it final. mDelete and mDeleteLogs remove an order together with its delete-journal,
 * history, state-log and contact rows. Each test deletes its fixed-ID rows before it starts and
 * again in finally. The finally blocks clear oClientInfo.oErrors first, so cleanup starts with an
 * empty error list.
 */
using static TestSession;
using System;
using System.Collections.Generic;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.BusinessTasks.Sales.POS;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using Xunit;

// Sales orders: 045's coupon ledger as receipts of the point of sale of user ADM (146
// OrderTools, as the POS client calls them; db/schema.sql section 146) sell and redeem a coupon of
// floating value, the till's movements report of the day (146), and 144's change of an order's
// customer, which a lock or a central-transactor settlement stops. Coupon 3645005, customer 3644001.
public class SalesOrderReceiptsAndCustomerChangeTests
{
    static void Exec(ClientInfo oClientInfo, params string[] asSQL)
    {
        // Runs the statements in the given order, so the caller's array order is also the delete
        // order.
        foreach (string sSQL in asSQL) DataMethods2.glDBExecute(oClientInfo, sSQL);
    }

    // A receipt of the point of sale with the positions (product, quantity, price or 0 for the
    // product's, property for a coupon number, coupon number), saved final.
    static SalesOrder moReceipt(ClientInfo oClientInfo, params object[] aoPos)
    {
        // OrderTools.glGetSalesOrder with 0 and an empty string gives the new receipt the
        // positions are added to.
        SalesOrder oOrder = OrderTools.glGetSalesOrder(oClientInfo, 0, "");
        // aoPos holds groups of five values: product ID, quantity, price (0 keeps the product's
        // own), property name or null, and its int value. Each value must already be a boxed int
        // or decimal of the right type, since the casts below unbox (2 where 2m is expected throws
        // InvalidCastException). For example (9471, 2m, 0m, null, 0) adds two of 9471 at their own
        // price.
        for (int i = 0; i < aoPos.Length; i += 5)
        {
            var oPos = new SalesOrderPos();
            oPos.gbNew(oClientInfo, dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct);
            Assert.True(SalesOrderPosMethods.gbSetProduct(oClientInfo, oOrder, oPos, (int)aoPos[i], true));
            oPos.oMember.set_Prop("Quantity", (decimal)aoPos[i + 1]);
            if ((decimal)aoPos[i + 2] != 0) oPos.oMember.set_Prop("Price", (decimal)aoPos[i + 2]);
            if (aoPos[i + 3] != null) oPos.oMember.set_Prop((string)aoPos[i + 3], (int)aoPos[i + 4]);
            oOrder.Positions.bAdd(oPos, -1);
        }
        // The recalculation's result is not checked; the save that follows is what the tests rely
        // on.
        SalesOrderMethods.gbRecalcOrder(oClientInfo, oOrder);
        return OrderTools.goSaveSalesOrder(oClientInfo, oOrder, true);
    }

    // The order deleted as the program deletes it, and the journal, history and contact rows left of it.
    static void mDelete(ClientInfo oClientInfo, SalesOrder oOrder)
    {
        // Skipping null lets a finally block pass receipts that were never created, or were
        // already deleted and set to null.
        if (oOrder == null) return;
        SalesOrderMethodsT.gbDeleteSalesOrder(oClientInfo, oOrder.lOrderID);
        // The journal row is found by the order number the object still holds after the delete.
        Exec(oClientInfo, "DELETE FROM tdOrderDeleteJournal WHERE OrderNumber='" + oOrder.oMember.get_sProp("OrderNumber", "") + "'");
        mDeleteLogs(oClientInfo, oOrder.lOrderID.ToString());
    }

    static void mDeleteLogs(ClientInfo oClientInfo, string sOrderIDs)
    {
        // sOrderIDs is placed inside IN (...), so it may be a list or a subquery, as the
        // customer-change test passes.
        Exec(oClientInfo, "DELETE FROM tdOrderHistory WHERE OrderID IN (" + sOrderIDs + ")", "DELETE FROM tdOrderStateLog WHERE OrderID IN (" + sOrderIDs + ")",
            "DELETE FROM tdSalesContacts WHERE ReferenceType='SalesOrders' AND ReferenceID IN (" + sOrderIDs + ")");
    }

    [Fact]
    public void ReceiptsBookTheSaleAndRedemptionsOfACouponAndRefuseOneAboveWhatIsLeft()
    {
        var oClientInfo = goSession();
        // Child rows are deleted before their parents: details, numbers, coupon, then product.
        string[] asCleanUp = { "DELETE FROM tdCouponNumberDetails WHERE NumberID=3645005", "DELETE FROM tdCouponNumbers WHERE NumberID=3645005",
            "DELETE FROM tdCoupons WHERE CouponID=3645005", "DELETE FROM tdProducts WHERE ProductID=3645005" };
        Exec(oClientInfo, asCleanUp);
        SalesOrder oSale = null, oRedeem = null;
        try
        {
            Exec(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, SalesUnit, BaseUnit, ProductGroup, Taxation, ProductType) VALUES (3645005, 'GS-36', 'Gutschein 36', 'Stk', 'Stk', 'Waren', 1, 1)",
                "INSERT INTO tdCoupons (CouponID, ProductID, CouponValueFromSalesPos, CurrUnit, MultiUse) VALUES (3645005, 3645005, -1, 'EUR', 3)",
                "INSERT INTO tdCouponNumbers (NumberID, CouponID, CouponNumber) VALUES (3645005, 3645005, 'GS-36-5')");
            // The sale is one coupon line at 50, tied to number 3645005 through
            // CouponNumberIDSales.
            oSale = moReceipt(oClientInfo, 3645005, 1m, 50m, "CouponNumberIDSales", 3645005);
            // The redemption has two lines: 2 of product 9471 at its own price, then the coupon
            // line of -30 tied through CouponNumberID.
            oRedeem = moReceipt(oClientInfo, 9471, 2m, 0m, null, 0, 3645005, 1m, -30m, "CouponNumberID", 3645005);
            // One ledger row per position: 50 added by the sale, 30 used by the redemption.
            Func<SalesOrder, string> sRow = o => "NumberID=3645005 AND SourceType=0 AND SourceReference=" + o.Positions[o.Positions.lCount() - 1].oMember.get_lProp("OrderPosID", 0);
            Assert.Equal(50m, DataMethods.gcGetDBValue(oClientInfo, "AddedValueInternal", "tdCouponNumberDetails", sRow(oSale) + " AND UsedValue=0 AND CurrUnit='EUR'"));
            Assert.Equal(30m, DataMethods.gcGetDBValue(oClientInfo, "UsedValueInternal", "tdCouponNumberDetails", sRow(oRedeem) + " AND AddedValue=0"));
            var rs = DataMethods.grsGetDBRecordset(oClientInfo, "SumAddedValue, SumUsedValue, SumCurrentValue", "tdCouponNumbers", "NumberID=3645005");
            // Added 50 minus used 30 leaves 20.
            Assert.Equal(new[] { 50m, 30m, 20m }, new[] { rs[0].cValue, rs[1].cValue, rs[2].cValue });

            // A redemption of 40 against the 20 left is refused with POSProcessException, and the
            // message states the remaining 20,00 EUR.
            var ex = Assert.Throws<POSProcessException>(() => moReceipt(oClientInfo, 9471, 1m, 0m, null, 0, 3645005, 1m, -40m, "CouponNumberID", 3645005));
            Assert.Contains("Der noch verfügbare Gutscheinbetrag von 20,00 EUR wurde überschritten.", ex.Message);
            // Still two ledger rows: the refused receipt added none.
            Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdCouponNumberDetails", "NumberID=3645005"));

            // A deleted receipt gives its redemption back.
            mDelete(oClientInfo, oRedeem);
            oRedeem = null;
            // With the redemption gone, the current value is back at the 50 added.
            Assert.Equal(50m, DataMethods.gcGetDBValue(oClientInfo, "SumCurrentValue", "tdCouponNumbers", "NumberID=3645005"));
        }
        finally
        {
            oClientInfo.oErrors.bClear();
            mDelete(oClientInfo, oRedeem);
            mDelete(oClientInfo, oSale);
            Exec(oClientInfo, asCleanUp);
        }
    }

    [Fact]
    public void MovementsOfTheDayListTheReceiptsSavedOnce()
    {
        var oClientInfo = goSession();
        var aoReceipts = new List<SalesOrder>();
        try
        {
            aoReceipts.Add(moReceipt(oClientInfo, 9471, 1m, 0m, null, 0));
            aoReceipts.Add(moReceipt(oClientInfo, 9471, 3m, 0m, null, 0));
            // The first receipt's ChangeDate is formatted dd.MM.yyyy, the format the report's date
            // parameters take below.
            string sToday = DataMethods.gdtGetDBValue(oClientInfo, "ChangeDate", "tdSalesOrders", "OrderID=" + aoReceipts[0].lOrderID).ToString("dd.MM.yyyy");
            Assert.Equal(DateTime.Today.ToString("dd.MM.yyyy"), sToday);

            string sClause = "ReportingName='POSMovements'";
            var oRpt = (IRptInterface)BasicFunctions.CreateObject(DataMethods.gsGetDBValue(oClientInfo, "BusinessComponent", "tsReportingPage", sClause),
                DataMethods.gsGetDBValue(oClientInfo, "BusinessTaskFullName", "tsReportingPage", sClause));
            // Runs POSMovements for point of sale 9460, grouping 1 and a single day, walks every
            // page and collects each row's hiddenRecordID.
            Func<string, List<int>> alListed = sDay =>
            {
                string sParams = "<DlgParams><cboGroup>1</cboGroup><txtPointOfSaleID>9460</txtPointOfSaleID><txtDateFrom>" + sDay + "</txtDateFrom><txtDateTo>" + sDay + "</txtDateTo></DlgParams>";
                string sInfo = "";
                var alIDs = new List<int>();
                for (int lPage = 1, lPages = oRpt.glGetRptPageCount(oClientInfo, sParams, ref sInfo); lPage <= lPages; lPage++)
                    for (var rs = oRpt.grsGetRptBody(oClientInfo, sParams, lPage); !rs.EOF; rs.MoveNext()) alIDs.Add(rs["hiddenRecordID"].lValue);
                return alIDs;
            };
            Assert.Contains(aoReceipts[0].lOrderID, alListed(sToday));
            Assert.Contains(aoReceipts[1].lOrderID, alListed(sToday));
            // Yesterday's list must not contain today's receipt, so the date filter is applied.
            Assert.DoesNotContain(aoReceipts[0].lOrderID, alListed(DateTime.Today.AddDays(-1).ToString("dd.MM.yyyy")));
        }
        finally
        {
            oClientInfo.oErrors.bClear();
            foreach (SalesOrder oOrder in aoReceipts) mDelete(oClientInfo, oOrder);
        }
    }

    [Fact]
    public void OrderMovesToAnotherCustomerUnlessLockedOrSettledToACentralTransactor()
    {
        var oClientInfo = goSession();
        // Locks and lock types go before orders, and orders before the customer and its address.
        string[] asCleanUp = { "DELETE FROM tdSalesOrderLocks WHERE LockType=3644001", "DELETE FROM tdSalesOrderLockTypes WHERE LockTypeID=3644001",
            "DELETE FROM tdSalesOrders WHERE CustomerID=3644001", "DELETE FROM tdCustomers WHERE CustomerID=3644001", "DELETE FROM tdAddresses WHERE AddressID=3644001" };
        Exec(oClientInfo, asCleanUp);
        int lOrderID = 0;
        try
        {
            Exec(oClientInfo, "INSERT INTO tdAddresses (AddressID, Matchcode, Name1, City) VALUES (3644001, 'Neukunde 36', 'Neukunde GmbH', 'Hof')",
                "INSERT INTO tdCustomers (CustomerID, AddressID, CustomerNumber, PaymentConditions) VALUES (3644001, 3644001, 'K-36-44', 9470)",
                "INSERT INTO tdSalesOrderLockTypes (LockTypeID, LockTypeDesc) VALUES (3644001, 'Beleg in Prüfung 36')");
            SalesOrder oOrder = SalesOrderMethods2.goCreateSalesOrder(oClientInfo, 2, "", 9470);
            // The order is saved with no positions and the false flag; only its ID is needed.
            lOrderID = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, false);
            Assert.NotEqual(0, lOrderID);

            Exec(oClientInfo, "INSERT INTO tdSalesOrderLocks (OrderID, LockType) VALUES (" + lOrderID + ", 3644001)");
            // While the lock exists the change returns 0, and the error names the lock type's
            // description.
            Assert.Equal(0, SalesOrderMethods.glChangeOrderCustomer(oClientInfo, lOrderID, 3644001, 0, false, false));
            Assert.Contains("Beleg in Prüfung 36", oClientInfo.oErrors.sErrText());
            // The lock is removed and a central-transactor batch item is added, so the second
            // refusal can only come from the settlement.
            Exec(oClientInfo, "DELETE FROM tdSalesOrderLocks WHERE OrderID=" + lOrderID, "INSERT INTO tdCentralTransactorBatchItems (OrderID) VALUES (" + lOrderID + ")");
            oClientInfo.oErrors.bClear();
            Assert.Equal(0, SalesOrderMethods.glChangeOrderCustomer(oClientInfo, lOrderID, 3644001, 0, false, false));
            Assert.Contains("Er wurde bereits an einen Zentralregulier abgerechnet.", oClientInfo.oErrors.sErrText());

            Exec(oClientInfo, "DELETE FROM tdCentralTransactorBatchItems WHERE OrderID=" + lOrderID);
            oClientInfo.oErrors.bClear();
            // The change returns a new OrderID. The order now belongs to 3644001 under that ID,
            // and the old ID no longer exists.
            int lNewID = SalesOrderMethods.glChangeOrderCustomer(oClientInfo, lOrderID, 3644001, 0, false, false);
            Assert.NotEqual(0, lNewID);
            Assert.Equal(3644001, DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdSalesOrders", "OrderID=" + lNewID));
            Assert.False(DataMethods.gbDBExists(oClientInfo, "OrderID", "tdSalesOrders", "OrderID=" + lOrderID));
        }
        finally
        {
            oClientInfo.oErrors.bClear();
            Exec(oClientInfo, "DELETE FROM tdCentralTransactorBatchItems WHERE OrderID=" + lOrderID, "DELETE FROM tdSalesOrders WHERE OrderID=" + lOrderID);
            // Logs are removed for the old ID and, through the subquery, for any order of the new
            // customer.
            mDeleteLogs(oClientInfo, lOrderID + ",(SELECT OrderID FROM tdSalesOrders WHERE CustomerID=3644001)");
            Exec(oClientInfo, asCleanUp);
        }
    }
}
