using static TestSession;
using System.IO;
using dorrador.FrontendApp.ASPManufacturing;
using dorrador.Sys.Data;
using Xunit;

// 065's print design of production orders, saved with its reports through the table
// definitions of the web start (web/ie50/manufacturing/basedata/ProductionOrders) and loaded
// back with its reports in their order; no page of the repository calls it, so it is run directly.
public class ProductionOrderPrintDesignTests
{
    [Fact]
    public void PrintDesignIsSavedWithItsReportsAndLoadedInTheirOrder()
    {
        var oClientInfo = goSession();
        oClientInfo.sAppPath = Path.GetFullPath(Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "web"));
        var oDesign = new ProductionOrderPrintDesigns();
        oDesign.gbNew(oClientInfo);
        oDesign.oMember.set_Prop("Description", "Werkstattpapiere 41");
        foreach (int[] alReport in new[] { new[] { 4100002, 2 }, new[] { 4100001, 1 } })
        {
            var oPos = new ProductionOrderPrintPosDesign();
            oPos.gbNew(oClientInfo, alReport[0]);
            oPos.oMember.set_Prop("OrderIndex", alReport[1]);
            oDesign.PrintPositions.bAdd(oPos);
        }
        Assert.True(oDesign.gbSave(oClientInfo, true), oClientInfo.oErrors.sErrText());

        var oLoaded = new ProductionOrderPrintDesigns();
        bool bDissolve = false;
        Assert.True(oLoaded.gbLoad(oClientInfo, oDesign.lProductionOrderPrintID, ref bDissolve));
        Assert.Equal("Werkstattpapiere 41", oLoaded.oMember.get_sProp("Description"));
        Assert.Equal(2, oLoaded.PrintPositions.lCount());
        Assert.Equal(4100001, oLoaded.PrintPositions[0].oMember.get_lProp("ReportID"));
        Assert.Equal(4100002, oLoaded.PrintPositions[1].oMember.get_lProp("ReportID"));
    }
}
