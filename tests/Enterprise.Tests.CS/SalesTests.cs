using static TestSession;
using System.Data;
using dorrador.BusinessTasks.Sales.Prices;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using Xunit;

// Sales: 147 prices, 046 commissions, 045 coupons, 144 orders, 153 reservations,
// through their own calls against the PostgreSQL stand-in (rows in db/schema.sql).
public class SalesTests
{
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";

    [Fact]
    public void CustomerPriceFollowsQuantityBreaks()
    {
        var oClientInfo = goSession();
        Assert.Equal(10m, SalesPrices.gcGetProductPrice(oClientInfo, 9470, 9471, 5));
        Assert.Equal(8.5m, SalesPrices.gcGetProductPrice(oClientInfo, 9470, 9471, 12));
        // Without a customer record there is no price.
        Assert.Equal(0m, SalesPrices.gcGetProductPrice(oClientInfo, 9479, 9471, 5));
    }

    [Fact]
    public void NetCustomerPriceIsAskedForGross()
    {
        var oClientInfo = goSession();
        int lDecimals = 0;
        // The customer price is net; asked for gross with tax key 1 (19 %), the tax is added and
        // the row's two decimals kept.
        Assert.Equal(11.9m, SalesPrices.gcGetProductPrice(oClientInfo, 9470, 9471, 5, "EUR", true, System.DateTime.Today, 1, ref lDecimals));
        Assert.Equal(2, lDecimals);
    }

    [Fact]
    public void DiscountOfACustomerWhoseDisplayIsNoIsNotExternal()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdCustomers WHERE CustomerID=1470087;" +
            "INSERT INTO tdCustomers (CustomerID, ShowDiscounts) VALUES (1470087, " + (int)SalesPrices.wfEnumShowDiscountMethod.No + ")");
        bool bExternal = true;
        SalesPrices.gcGetProductDiscount(oClientInfo, 1470087, 9471, 1, System.DateTime.Today, ref bExternal, 0, 0);
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdCustomers WHERE CustomerID=1470087");
        Assert.False(bExternal);
    }
}
