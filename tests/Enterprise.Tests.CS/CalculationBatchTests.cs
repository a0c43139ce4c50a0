/*
 * Builds a one-level bill and a three-row calculation scheme in the database, runs the
 * ComponentBatchCalc server process over that one product, and reads the purchase price it stores.
 * The run goes through start, item processing until the end flag, and close. A second start
 * without a scheme is expected to fail.
 */
using static TestSession;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// 102 calculation through its server process row 'ComponentBatchCalc': scheme 2800001 (material
// costs of cost element 2800001, 10 % overhead on them, their sum as the purchase price) on
// bill 2800031 (3 pieces of material 2800032 at 2.50 a piece) writes the calculated
// purchase price 8.25 of product 2800031.
public class CalculationBatchTests
{
    [Fact]
    public void BatchCalculationWritesTheCalculatedPurchasePriceOfTheBill()
    {
        var oClientInfo = goSession();
        // The statements run in array order, with every delete before any insert. Product 2800032
        // carries cost type 2800001 with value 2.5. Cost element 2800001 groups that cost type,
        // and the DirectCost row of the scheme reads cost element 2800001. The IndirectCost row
        // refers back to that position through RefPosID, and the Sum row alone has CalcEK1 set to
        // -1.
        foreach (string sSql in new[] {
            "DELETE FROM tdCalculationDefinition WHERE SchemaID=2800001", "DELETE FROM tdCalculationDefinitionDetailDirectCost WHERE PosID BETWEEN 2800001 AND 2800003",
            "DELETE FROM tdCalculationDefinitionDetailIndirectCost WHERE PosID BETWEEN 2800001 AND 2800003", "DELETE FROM tdCalculationDefinitionDetailSum WHERE PosID BETWEEN 2800001 AND 2800003",
            "DELETE FROM tdCalculationSchemeVersions WHERE SchemeID=2800001", "DELETE FROM tdCostElementCostTypes WHERE CostElementID=2800001",
            "DELETE FROM tdProductCostTypes WHERE ProductID=2800032", "DELETE FROM tdCostTypes WHERE CostTypeID=2800001",
            "DELETE FROM tdComponentPos WHERE ComponentID=2800031", "DELETE FROM tdComponents WHERE ComponentID=2800031",
            "DELETE FROM tdProductStockInfo WHERE ProductID IN (2800031,2800032)", "DELETE FROM tdProducts WHERE ProductID IN (2800031,2800032)",
            "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit, ProductGroup, ProductType) VALUES " +
                "(2800031, 'P-2800031', 'Baugruppe 28', 'Stk', 'Waren', 8), (2800032, 'P-2800032', 'Blech 28', 'Stk', 'Waren', 1)",
            "INSERT INTO tdComponents (ComponentID, DescriptionText, ProductID, ComponentUnit, BaseUnit, Status) VALUES (2800031, 'Baugruppe 28', 2800031, 'Stk', 'Stk', 1)",
            "INSERT INTO tdComponentPos (ComponentPosID, ComponentID, ComponentPosTypeID, ReferenceKeyID, PosIndex, Quantity, BaseQuantity, ComponentPosUnit, BaseUnit) VALUES " +
                "(2800031, 2800031, 2, 2800032, 1, 3, 3, 'Stk', 'Stk')",
            "INSERT INTO tdCostTypes (CostTypeID, CostTypeDesc, IsCostPerUnit) VALUES (2800001, 'Material 28', -1)",
            "INSERT INTO tdProductCostTypes (ProductID, CostTypeID, CostValue) VALUES (2800032, 2800001, 2.5)",
            "INSERT INTO tdCostElementCostTypes (CostElementID, CostTypeID) VALUES (2800001, 2800001)",
            "INSERT INTO tdCalculationSchemeVersions (SchemeID, VersionID, VersionDesc) VALUES (2800001, 1, 'Standard')",
            "INSERT INTO tdCalculationDefinition (PosID, SchemaID, VersionID, PosIndex, PosType, PosDesc, OperatorType, CalcEK1) VALUES " +
                "(2800001, 2800001, 1, 1, 'DirectCost', 'Material', 1, 0), (2800002, 2800001, 1, 2, 'IndirectCost', 'Gemeinkosten', 1, 0), " +
                "(2800003, 2800001, 1, 3, 'Sum', 'Einkaufspreis', 0, -1)",
            "INSERT INTO tdCalculationDefinitionDetailDirectCost (PosID, CostElement) VALUES (2800001, 2800001)",
            "INSERT INTO tdCalculationDefinitionDetailIndirectCost (PosID, CostRate, RefPosID) VALUES (2800002, 10, 2800001)",
            "INSERT INTO tdCalculationDefinitionDetailSum (PosID, SumType) VALUES (2800003, 1)" })
            DataMethods2.glDBExecute(oClientInfo, sSql);

        // The range runs from P-2800031 to P-2800031, so only the bill's product is selected.
        // Scheme 2800001, version 1 and quantity 1 are the values the dialog would send.
        string sParams = "<DlgParams><chkCalcEK>-1</chkCalcEK><cboCalculationSchemeID>2800001</cboCalculationSchemeID><cboVersionID>1</cboVersionID>" +
            "<txtProductFromExt>P-2800031</txtProductFromExt><txtProductToExt>P-2800031</txtProductToExt><txtQuantity>1</txtQuantity></DlgParams>";
        int lCount = 0;
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "ComponentBatchCalc", sParams, ref lCount), oClientInfo.oErrors.sErrText());
        // With the single-product range the start reports exactly one item.
        Assert.Equal(1, lCount);
        bool bEnd = false;
        int lItem = 0;
        while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, "ComponentBatchCalc", ref bEnd, ref lItem), oClientInfo.oErrors.sErrText());
        Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, "ComponentBatchCalc", false));
        // Trace: 3 pieces × 2.5 = 7.50 from the DirectCost row, 10 % of that = 0.75 from the
        // IndirectCost row, and their sum 8.25 from the Sum row marked CalcEK1 is expected as
        // CalcPurchasePrice of product 2800031.
        Assert.Equal(8.25m, DataMethods.gcGetDBValue(oClientInfo, "CalcPurchasePrice", "tdProductStockInfo", "ProductID=2800031"));

        // Without a scheme the run does not start.
        Assert.False(ServerProcess.gbStartServerProcess(oClientInfo, "ComponentBatchCalc", "<DlgParams><chkCalcEK>-1</chkCalcEK></DlgParams>", ref lCount));
    }
}
