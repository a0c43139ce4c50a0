/*
 * Checks the coupon reports against a coupon's numbers. The first test creates one number and runs
 * the list, used-list and address-list reports over a range that holds only that number, before
 * and after the number is marked used. The second test inserts its own coupon, order type, orders
 * and positions, then reads the sales-order report's footer. Reports are fetched by name through
 * goReport and read by page count, body or footer, each with an XML parameter string, and
 * gasColumn takes one column's values out of a body.
 */
using static TestSession;
using dorrador.BusinessTasks.Sales.Coupons;
using dorrador.Sys.Data;
using Xunit;

// 045's coupon reports by their tsReportingPage rows over a number of coupon 9611 (section 144)
// issued and then redeemed by customer 9470.
public class CouponReportsTests
{
    [Fact]
    public void IssuedNumberIsListedAndItsUseIsReported()
    {
        var oClientInfo = goSession();
        // glCreateNewNumber returns the new number's id, and gsGetNumber turns it into the number
        // text; that text is both ends of the range, so every report sees this number alone.
        int lNumberID = CouponMethods.glCreateNewNumber(oClientInfo, 9611);
        string sNumber = CouponMethods.gsGetNumber(oClientInfo, lNumberID);
        string sParams = "<DlgParams><txtCouponID>9611</txtCouponID><txtNumberFrom>" + sNumber + "</txtNumberFrom><txtNumberTo>" + sNumber + "</txtNumberTo></DlgParams>";
        string sInfo = "";
        var oList = goReport(oClientInfo, "CouponList");
        Assert.Equal(1, oList.glGetRptPageCount(oClientInfo, sParams, ref sInfo));
        Assert.Contains(sNumber, gasColumn(oList.grsGetRptBody(oClientInfo, sParams, 1), "CouponNumber"));
        // Not yet used: no use listed.
        var oUsed = goReport(oClientInfo, "CouponUsedList");
        Assert.Empty(gasColumn(oUsed.grsGetRptBody(oClientInfo, sParams, 1), "CouponNumber"));

        CouponMethods.glSetCouponUsed(oClientInfo, lNumberID, 9470, 0);
        // The same report object, run again with unchanged parameters after glSetCouponUsed, now
        // lists exactly this number.
        Assert.Equal(new[] { sNumber }, gasColumn(oUsed.grsGetRptBody(oClientInfo, sParams, 1), "CouponNumber"));
        // The uses of the redeeming address.
        int lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdCouponNumbers", "NumberID=" + lNumberID);
        Assert.Contains(sNumber, gasColumn(goReport(oClientInfo, "CouponAddressList").grsGetRptBody(oClientInfo,
            sParams.Replace("<DlgParams>", "<DlgParams><txtAddressID>" + lAddressID + "</txtAddressID>"), 1), "CouponNumber"));
    }

    // The documents of a coupon's numbers sum to the footer's totals: an invoice (financials
    // negative) counts its net 200 and gross 238, a credit note (positive) its net 100 and gross
    // 119 negated, so 100 net and 119 gross.
    [Fact]
    public void SalesOrderListSumsACreditNoteAsItsNegatedNet()
    {
        var oClientInfo = goSession();
        // Fixed ids keep these rows apart from other data. The list runs before the inserts, to
        // clear whatever an interrupted run left, and again in finally. It deletes children first:
        // positions before orders, and numbers before coupons.
        string[] asCleanUp = { "DELETE FROM tdSalesOrderPos WHERE OrderPosID IN (4599001, 4599002)", "DELETE FROM tdSalesOrders WHERE OrderID IN (4599001, 4599002)",
            "DELETE FROM tdSalesOrderTypes WHERE OrderType=4599001", "DELETE FROM tdCouponNumbers WHERE NumberID=4599001", "DELETE FROM tdCoupons WHERE CouponID=4599001" };
        foreach (string sSQL in asCleanUp) DataMethods2.glDBExecute(oClientInfo, sSQL);
        try
        {
            // The invoice uses the existing order type 4, and the credit note uses the type
            // inserted just before it with Fincancials 1. Both positions point at number 4599001,
            // which ties both documents to coupon 4599001.
            foreach (string sSQL in new[] {
                "INSERT INTO tdCoupons (CouponID, CouponDesc) VALUES (4599001, 'Gutschein 45')",
                "INSERT INTO tdCouponNumbers (NumberID, CouponID, CouponNumber, AddressID) VALUES (4599001, 4599001, 'GS-45', 9470)",
                "INSERT INTO tdSalesOrderTypes (OrderType, TypeDesc, Fincancials) VALUES (4599001, 'Gutschrift 45', 1)",
                "INSERT INTO tdSalesOrders (OrderID, OrderNumber, OrderType, CustomerID, OrderSumGross, TaxSum, BookingDate) VALUES " +
                "(4599001, 'RE-45', 4, 9470, 238, 38, '2037-03-05'), (4599002, 'GU-45', 4599001, 9470, 119, 19, '2037-03-06')",
                "INSERT INTO tdSalesOrderPos (OrderPosID, OrderID, CouponNumberID) VALUES (4599001, 4599001, 4599001), (4599002, 4599002, 4599001)" })
                DataMethods2.glDBExecute(oClientInfo, sSQL);
            string sRepeat = "";
            var oFooter = goReport(oClientInfo, "CouponSalesOrderList").goGetRptFooter(oClientInfo, "<DlgParams><txtCouponID>4599001</txtCouponID></DlgParams>", ref sRepeat);
            var asItems = new System.Collections.Generic.List<string>();
            foreach (dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooterItem oItem in oFooter.gcolGetItems()) asItems.Add(oItem.sDesc);
            // Footer items are formatted text with a comma decimal. GetRange(7, 2) takes the
            // eighth and ninth items, and the inserted rows give (238 − 38) − (119 − 19) = 100 and
            // 238 − 119 = 119.
            Assert.Equal(new[] { "100,00", "119,00" }, asItems.GetRange(7, 2).ToArray());
        }
        finally
        {
            foreach (string sSQL in asCleanUp) DataMethods2.glDBExecute(oClientInfo, sSQL);
        }
    }
}
