using static TestSession;
using dorrador.FrontendApp.ASPManufacturing;
using dorrador.Sys.Data;
using Xunit;

// 065 production-order tree: the production order 2800041 with a material position of
// 2.5 kg per piece, its quantity shown with the position's decimals (ComponentPosDecimals 2).
public class ProductionOrderTreeTests
{
    [Fact]
    public void TreeShowsThePositionQuantityWithItsDecimals()
    {
        var oClientInfo = goSession();
        foreach (string sSql in new[] {
            "DELETE FROM tdProductionOrderPositions WHERE ProductionOrderID=2800041", "DELETE FROM tdProductionOrders WHERE ProductionOrderID=2800041",
            "INSERT INTO tdProductionOrders (ProductionOrderID, OrderNumber, ComponentID, ComponentUnit, BaseUnit) VALUES (2800041, 'FA-2800041', 9381, 'Stk', 'Stk')",
            "INSERT INTO tdProductionOrderPositions (ProductionOrderPosID, ProductionOrderID, ParentID, PosIndex, ComponentPosTypeID, ReferenceKeyID, " +
                "ComponentPosUnit, ComponentBaseQuantity, DescriptionText, ComponentPosDecimals) VALUES (2800041, 2800041, 0, 1, 2, 9382, 'kg', 10, 'Blech 28', 2)" })
            DataMethods2.glDBExecute(oClientInfo, sSql);
        string sTree = ASPProductionOrders.gsGetProductionOrderTree(oClientInfo, 2800041, false, false, true);
        // No state quantity yet: 0 shown with the position's two decimals.
        Assert.Contains("Blech 28 0,00 kg", sTree);
    }
}
