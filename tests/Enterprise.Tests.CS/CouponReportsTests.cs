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
        Assert.Equal(new[] { sNumber }, gasColumn(oUsed.grsGetRptBody(oClientInfo, sParams, 1), "CouponNumber"));
        // The uses of the redeeming address.
        int lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdCouponNumbers", "NumberID=" + lNumberID);
        Assert.Contains(sNumber, gasColumn(goReport(oClientInfo, "CouponAddressList").grsGetRptBody(oClientInfo,
            sParams.Replace("<DlgParams>", "<DlgParams><txtAddressID>" + lAddressID + "</txtAddressID>"), 1), "CouponNumber"));
    }
}
