using static TestSession;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using Xunit;

// 042 production-order reports, created from their tsReportingPage row as the report engines do,
// on the schema's production order 9421 of component 9381 (3 pieces of material 9382 a piece).
public class ManufacturingReportsTests
{
    // The product positions of the order, each with its quantity for the printed order quantity.
    [Fact]
    public void ProductPositionsGetTheQuantityForThePrintedOrderQuantity()
    {
        var oClientInfo = goSession();
        string sClause = "ReportingName='ProductionOrderPosProduct'";
        var oRpt = (IRptInterface)BasicFunctions.CreateObject(DataMethods.gsGetDBValue(oClientInfo, "BusinessComponent", "tsReportingPage", sClause),
            DataMethods.gsGetDBValue(oClientInfo, "BusinessTaskFullName", "tsReportingPage", sClause));
        var rs = oRpt.grsGetRptBody(oClientInfo, "<DlgParams><txtOrderNumber>9421</txtOrderNumber><txtOrderPrintQuantity>10</txtOrderPrintQuantity></DlgParams>", 1);
        var a = new System.Collections.Generic.List<string>();
        for (rs.MoveFirst(); !rs.EOF; rs.MoveNext()) a.Add(rs["ProductNumber"].sValue + " " + rs["CalcQuantity"].cValue.ToString("0", System.Globalization.CultureInfo.InvariantCulture));
        Assert.Equal(new[] { "P-9382 30" }, a.ToArray());
    }

    // 065: the bill-of-materials tree of component 9381 shows its material position with the
    // quantity for the quantity to make.
    [Fact]
    public void ComponentTreeShowsThePositionsForTheQuantityToMake()
    {
        var oClientInfo = goSession();
        string sTree = dorrador.FrontendApp.ASPManufacturing.ASPComponents.GetComponentTree(oClientInfo, 9381, cCalcQuantity: 10);
        Assert.Contains("<ID>9381-938101</ID>", sTree);
        Assert.Contains("30 Stk", sTree);
    }
}
