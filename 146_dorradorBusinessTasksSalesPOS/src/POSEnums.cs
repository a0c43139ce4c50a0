namespace dorrador.BusinessTasks.Sales.POS
{
    /// <summary>
    /// PriceType of an order and of tdPOSPointOfSales: 0 net, -1 gross (as tdCustomers.PriceType).
    /// </summary>
    public enum SalesPriceType
    {
        priceNetto = 0,
        priceGross = -1
    }

    /// <summary>
    /// cboPayingInOutFilter of the paying-in/out report.
    /// </summary>
    public enum POSFilterPayingInOut
    {
        All,
        PayingIn,
        PayingOut
    }

    /// <summary>
    /// cboState of the paying-in/out report: taken into a till closing or not.
    /// </summary>
    public enum POSPayingInOutFilterState
    {
        All,
        NotClosedBefore,
        ClosedBefore
    }
}
