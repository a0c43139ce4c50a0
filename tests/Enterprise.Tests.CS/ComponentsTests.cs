using static TestSession;
using dorrador.BusinessTasks.Manufacturing.Components;
using Xunit;

// 103 Manufacturing.Components: a bill of materials loaded from its rows in db/schema.sql
// (section 103), from the session that a successful login leaves.
public class ComponentsTests
{
    [Fact]
    public void ABillLoadsItsPositionsSubPositionsAndTheFixedReferencedBill()
    {
        var oClientInfo = goSession();
        var oComponent = new Component();
        Assert.True(oComponent.gbLoad(oClientInfo, 10301, true));

        Assert.Equal(2, oComponent.Positions.lCount());
        var oPos = Assert.IsType<ComponentPos>(oComponent.Positions[0]);
        Assert.Equal(1030101, oPos.oMember.get_lProp("ComponentPosID", 0));
        Assert.Equal(1030103, ((ComponentPos)oPos.Positions[0]).oMember.get_lProp("ComponentPosID", 0));

        // The fixed type-1 position stands as the referenced bill, with the position's quantity.
        var oSub = Assert.IsType<Component>(oComponent.Positions[1]);
        Assert.Equal(10302, oSub.lComponentID);
        Assert.Equal(2m, oSub.oMember["RefPosBaseQuantity", 0m]);
        Assert.Equal(1, oSub.Positions.lCount());
    }
}
