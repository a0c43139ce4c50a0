using static TestSession;
using System.Collections.Generic;
using dorrador.BusinessTasks.Calculation.Calculation;
using Xunit;

// 102 Calculation: the items a bill of materials (103's rows in db/schema.sql) hands to the
// cost calculation, from the session that a successful login leaves.
public class CalculationTests
{
    [Fact]
    public void ABillGivesOneItemPerPositionWithTheQuantitiesMultipliedDownTheTree()
    {
        var oClientInfo = goSession();
        var oDefinition = new CalculationDefinition();
        Assert.True(CalculationMethods.gbInitComponent(oClientInfo, oDefinition, 10301, 3, false));

        var asItems = new List<string>();
        foreach (CalculationObject oObject in oDefinition.oObjects)
            asItems.Add(oObject.sEntityID + ":" + oObject.sRecordID + ":" + oObject.cBaseQuantity.ToString("0.##"));
        // 3 x 4 of the material, its sub-position 1 per material (12), and the fixed sub-bill,
        // not dissolved, as a bought-in product 3 x 2.
        Assert.Equal(new[] { "Products:10313:12", "Products:10314:12", "Products:10312:6" }, asItems);
    }
}
