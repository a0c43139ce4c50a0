/*
 * Four database-backed tests for manufacturing features: a print design's HTML rendering, the
 * quantity shown in a production-order tree, batch cost calculation and the purchase-proposal run.
 * Each test runs the same cleanup before and after its own setup rows, which all use IDs in the
 * 49001–49012 range. The leading cleanup removes rows left behind when an earlier run stopped at a
 * failed assertion before its trailing cleanup. mExecute sends raw SQL one statement at a time.
 * mRunProcess drives a named server process from start to close, and the last two tests read its
 * results from the database or from client values.
 */
using static TestSession;
using System.IO;
using dorrador.FrontendApp.ASPManufacturing;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// 065's print design of a production order rendered as HTML (its report by its reporting
// page and form, tdCustomReports), the tree's position quantity from the states of the position's
// type; 102's batch calculation with a bill's work-process costs; 120's proposal run making a
// production for a manufactured product (type 8).
public class ManufacturingDesignAndCalculationTests
{
    /// <summary>
    /// Executes the statements one by one in array order, so each cleanup list deletes dependent
    /// rows such as states, positions and settings before the rows they point to.
    /// </summary>
    static void mExecute(ClientInfo oClientInfo, params string[] asSql)
    {
        foreach (string sSql in asSql) DataMethods2.glDBExecute(oClientInfo, sSql);
    }

    /// <summary>
    /// Builds a print form, a custom report on the ProductionOrderMain reporting page and a print
    /// design through the business objects, then checks that the rendered HTML contains the order
    /// number.
    /// </summary>
    [Fact]
    public void PrintDesignRendersItsReportsAsHtml()
    {
        var oClientInfo = goSession();
        // Resolves the web folder four directory levels above the test binaries, so the rendering
        // gets the same application path whatever the working directory is.
        oClientInfo.sAppPath = Path.GetFullPath(Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "web"));
        string sClean = "DELETE FROM tdProductionOrderPrintPosDesigns WHERE ReportID=49001;DELETE FROM tdProductionOrderPrintDesigns WHERE Description='Laufkarte 49';" +
            "DELETE FROM tdCustomReports WHERE ReportID=49001;DELETE FROM tdPrintFormsMemberContent WHERE MemberID IN (49001,49002);" +
            "DELETE FROM tdPrintFormsSettings WHERE FormID=49001;DELETE FROM tdPrintFormMembers WHERE MemberID IN (49001,49002);DELETE FROM tdPrintForms WHERE FormID=49001;" +
            "DELETE FROM tdProductionOrders WHERE ProductionOrderID=49001";
        // sClean has no trailing semicolon, so Split yields exactly its eight DELETE statements
        // and no empty one.
        mExecute(oClientInfo, sClean.Split(';'));
        // Member 49002's cell holds the $ORDERNUMBER$ text, and the order inserted first has order
        // number FA-49001, which is the string asserted after rendering.
        mExecute(oClientInfo,
            "INSERT INTO tdProductionOrders (ProductionOrderID, OrderNumber, ComponentID, ComponentUnit, BaseUnit) VALUES (49001, 'FA-49001', 9381, 'Stk', 'Stk')",
            "INSERT INTO tdPrintForms (FormID, FormDesc, PageSize, Margins, Params) VALUES (49001, 'Laufkarte 49', 'A4;21;29,7', '2;1,5;1;1;cm', '')",
            "INSERT INTO tdPrintFormMembers (MemberID, MemberTypeID, MemberDesc) VALUES (49001, 4, 'Kopf 49'), (49002, 99, 'Positionen 49')",
            "INSERT INTO tdPrintFormsSettings (FormID, MemberID, Sequence) VALUES (49001, 49001, 1), (49001, 49002, 2)",
            "INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, ActionID, ActionText, Params) VALUES " +
                "(49001, 1, 1, 0, 'Laufkarte', 'ColWidth:100;RowHeight:1;'), (49002, 1, 1, 101, '$ORDERNUMBER$', 'ColWidth:100;RowHeight:0,5;')",
            "INSERT INTO tdCustomReports (ReportID, ReportDesc, DataSourceType, ReportingPage, FormID) VALUES (49001, 'Laufkarte 49', 1, 'ProductionOrderMain', 49001)");
        // The description must be 'Laufkarte 49', because the cleanup finds and deletes the saved
        // design by that text.
        var oDesign = new ProductionOrderPrintDesigns();
        oDesign.gbNew(oClientInfo);
        oDesign.oMember.set_Prop("Description", "Laufkarte 49");
        var oPos = new ProductionOrderPrintPosDesign();
        // The position design is created for report 49001, which ties it to the custom report
        // inserted above; its rows are cleaned up by that ReportID.
        oPos.gbNew(oClientInfo, 49001);
        oDesign.PrintPositions.bAdd(oPos);
        // The error text from oErrors becomes the assertion message, so a failed save reports its
        // reason.
        Assert.True(oDesign.gbSave(oClientInfo, true), oClientInfo.oErrors.sErrText());
        // The order and the report both use 49001, so the ID passed here matches the setup either
        // way.
        string sHtml = oDesign.gsGetPrintHTML(oClientInfo, false, 49001);
        Assert.Contains("FA-49001", sHtml);
        mExecute(oClientInfo, sClean.Split(';'));
    }

    // The tree shows a position's quantity from its states of the position's type (6 pieces of the
    // material state), not from a state of another type booked on it.
    [Fact]
    public void TreeShowsThePositionQuantityOfItsTypesStates()
    {
        var oClientInfo = goSession();
        string[] asClean = { "DELETE FROM tdProductionOrderPositionStates WHERE ProductionOrderPosID=49002",
            "DELETE FROM tdProductionOrderPositions WHERE ProductionOrderID=49002", "DELETE FROM tdProductionOrders WHERE ProductionOrderID=49002" };
        mExecute(oClientInfo, asClean);
        // The position has type 2 and references 9382. Its two states are 9382 with 6 and 9381
        // with 4, so the expected 6 excludes both the 4 and their sum of 10.
        mExecute(oClientInfo,
            "INSERT INTO tdProductionOrders (ProductionOrderID, OrderNumber, ComponentID, ComponentUnit, BaseUnit) VALUES (49002, 'FA-49002', 9381, 'Stk', 'Stk')",
            "INSERT INTO tdProductionOrderPositions (ProductionOrderPosID, ProductionOrderID, ParentID, PosIndex, ComponentPosTypeID, ReferenceKeyID, " +
                "ComponentPosUnit, ComponentBaseQuantity, DescriptionText, ComponentPosDecimals) VALUES (49002, 49002, 0, 1, 2, 9382, 'Stk', 2, 'Blech 49', 2)",
            "INSERT INTO tdProductionOrderPositionStates (ProductionOrderPositionStateID, ProductionOrderPosID, StateID, Quantity) VALUES (49001, 49002, 9382, 6), (49002, 49002, 9381, 4)");
        string sTree = ASPProductionOrders.gsGetProductionOrderTree(oClientInfo, 49002, false, false, true);
        // The expected text has two decimals and a comma separator, and the inserted
        // ComponentPosDecimals is 2.
        Assert.Contains("Blech 49 6,00 Stk", sTree);
        mExecute(oClientInfo, asClean);
    }

    /// <summary>
    /// Removes any lock row left for this process name, so a run that was aborted earlier cannot
    /// block the start.
    /// </summary>
    static void mRunProcess(ClientInfo oClientInfo, string sProcess, string sParams)
    {
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='" + sProcess + "'");
        int lCount = 0, lItem = 0;
        bool bEnd = false;
        // The item count comes back by reference. lItem carries its value from one gbProcessItems
        // call to the next until the process sets bEnd, and every call is asserted so a failure
        // stops the loop.
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, sProcess, sParams, ref lCount), oClientInfo.oErrors.sErrText());
        while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, sProcess, ref bEnd, ref lItem), oClientInfo.oErrors.sErrText());
        Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, sProcess, false));
    }

    // Bill 49001: 3 pieces of material 49002 at 2.50 and work process 49001 with its fixed cost of
    // 18.00 (a cost type of the scheme's cost element); 10 % overhead. For 5 pieces a piece costs
    // (7.50 + 18.00 / 5) * 1.1 = 12.21, for one (7.50 + 18.00) * 1.1 = 28.05.
    [Fact]
    public void BatchCalculationIncludesTheWorkProcessCostsOfTheBill()
    {
        var oClientInfo = goSession();
        string[] asClean = {
            "DELETE FROM tdCalculationDefinition WHERE SchemaID=49001",
            "DELETE FROM tdCalculationDefinitionDetailDirectCost WHERE PosID BETWEEN 49001 AND 49003",
            "DELETE FROM tdCalculationDefinitionDetailIndirectCost WHERE PosID BETWEEN 49001 AND 49003",
            "DELETE FROM tdCalculationDefinitionDetailSum WHERE PosID BETWEEN 49001 AND 49003",
            "DELETE FROM tdCalculationSchemeVersions WHERE SchemeID=49001",
            "DELETE FROM tdCostElementCostTypes WHERE CostElementID=49001",
            "DELETE FROM tdProductCostTypes WHERE ProductID=49002",
            "DELETE FROM tdWorkProcessCosts WHERE WorkProcessID=49001",
            "DELETE FROM tdWorkProcesses WHERE WorkProcessID=49001",
            "DELETE FROM tdCostTypes WHERE CostTypeID IN (49001,49002)",
            "DELETE FROM tdComponentPos WHERE ComponentID=49001",
            "DELETE FROM tdComponents WHERE ComponentID=49001",
            "DELETE FROM tdProductStockInfo WHERE ProductID IN (49001,49002)",
            "DELETE FROM tdProducts WHERE ProductID IN (49001,49002)" };
        mExecute(oClientInfo, asClean);
        // Product 49001 (type 8) has component 49001 with two positions: three of product 49002
        // and once work process 49001. The cost flags make 49001 a per-unit cost of 2.5 and 49002
        // a fixed cost of 18, and cost element 49001 gathers both for the direct-cost line.
        mExecute(oClientInfo,
            "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit, ProductGroup, ProductType) VALUES (49001, 'P-49001', 'Baugruppe 49', 'Stk', 'Waren', 8), (49002, 'P-49002', 'Blech 49', 'Stk', 'Waren', 1)",
            "INSERT INTO tdComponents (ComponentID, DescriptionText, ProductID, ComponentUnit, BaseUnit, Status) VALUES (49001, 'Baugruppe 49', 49001, 'Stk', 'Stk', 1)",
            "INSERT INTO tdWorkProcesses (WorkProcessID, WorkProcessNumber, Name1) VALUES (49001, 'AG-49', 'Montage 49')",
            "INSERT INTO tdComponentPos (ComponentPosID, ComponentID, ComponentPosTypeID, ReferenceKeyID, PosIndex, Quantity, BaseQuantity, ComponentPosUnit, BaseUnit) VALUES  (49001, 49001, 2, 49002, 1, 3, 3, 'Stk', 'Stk'), (49002, 49001, 3, 49001, 2, 1, 1, 'mal', 'mal')",
            "INSERT INTO tdCostTypes (CostTypeID, CostTypeDesc, IsCostPerUnit, IsFixedAll) VALUES (49001, 'Material 49', -1, 0), (49002, 'Rüsten 49', 0, -1)",
            "INSERT INTO tdProductCostTypes (ProductID, CostTypeID, CostValue) VALUES (49002, 49001, 2.5)",
            "INSERT INTO tdWorkProcessCosts (WorkProcessCostID, WorkProcessID, CostTypeID, CostValue) VALUES (49001, 49001, 49002, 18)",
            "INSERT INTO tdCostElementCostTypes (CostElementID, CostTypeID) VALUES (49001, 49001), (49001, 49002)",
            "INSERT INTO tdCalculationSchemeVersions (SchemeID, VersionID, VersionDesc) VALUES (49001, 1, 'Standard')",
            "INSERT INTO tdCalculationDefinition (PosID, SchemaID, VersionID, PosIndex, PosType, PosDesc, OperatorType, CalcEK1) VALUES  (49001, 49001, 1, 1, 'DirectCost', 'Material und Arbeit', 1, 0), (49002, 49001, 1, 2, 'IndirectCost', 'Gemeinkosten', 1, 0), (49003, 49001, 1, 3, 'Sum', 'Einkaufspreis', 0, -1)",
            "INSERT INTO tdCalculationDefinitionDetailDirectCost (PosID, CostElement) VALUES (49001, 49001)",
            "INSERT INTO tdCalculationDefinitionDetailIndirectCost (PosID, CostRate, RefPosID) VALUES (49002, 10, 49001)",
            "INSERT INTO tdCalculationDefinitionDetailSum (PosID, SumType) VALUES (49003, 1)");
        // Each pair is a batch quantity and the expected purchase price. Running 5 and then 1 on
        // the same data shows that the second run replaces the stored price instead of keeping the
        // first result.
        foreach (var a in new[] { new[] { "5", "12.21" }, new[] { "1", "28.05" } })
        {
            // The From and To product numbers are both P-49001, which limits the run to the
            // assembly, with scheme 49001 version 1 and the batch quantity from the pair.
            mRunProcess(oClientInfo, "ComponentBatchCalc", "<DlgParams><chkCalcEK>-1</chkCalcEK><cboCalculationSchemeID>49001</cboCalculationSchemeID><cboVersionID>1</cboVersionID>" +
                "<txtProductFromExt>P-49001</txtProductFromExt><txtProductToExt>P-49001</txtProductToExt><txtQuantity>" + a[0] + "</txtQuantity></DlgParams>");
            // Parsing with the invariant culture reads "12.21" as twelve point two one even when
            // the current culture uses a decimal comma.
            Assert.Equal(decimal.Parse(a[1], System.Globalization.CultureInfo.InvariantCulture), DataMethods.gcGetDBValue(oClientInfo, "CalcPurchasePrice", "tdProductStockInfo", "ProductID=49001"));
        }
        mExecute(oClientInfo, asClean);
    }

    // Products of type 8 (manufactured, a type whose products have bills) below their reorder
    // level get a production order of the missing quantity, no purchase proposal; once it is
    // open, a second run finds no need.
    [Fact]
    public void ProposalRunMakesAProductionForAManufacturedProduct()
    {
        var oClientInfo = goSession();
        // The batch rows are found through a subquery on the proposals, so they must be deleted
        // while the proposal rows still exist.
        string[] asClean = { "DELETE FROM tdBasicProductionOrders WHERE ProductID IN (49011,49012)",
            "DELETE FROM tdPurchaseProposalBatches WHERE BatchID IN (SELECT BatchID FROM tdPurchaseProposals WHERE ProductID IN (49011,49012))",
            "DELETE FROM tdPurchaseProposals WHERE ProductID IN (49011,49012)", "DELETE FROM tdProducts WHERE ProductID IN (49011,49012)" };
        mExecute(oClientInfo, asClean);
        // No stock rows are inserted for these products, and the expected order quantities of 10
        // and 4 equal their StockNotification values.
        mExecute(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit, ProductType, PurchaseProposalType, StockNotification) VALUES " +
            "(49011, 'P-49011', 'Regal 49', 'Stk', 8, 1, 10), (49012, 'P-49012', 'Gestell 49', 'Stk', 8, 1, 4)");
        // The disposition date lies far ahead, and the product range P-49011 to P-49012 covers
        // exactly the two inserted products.
        string sParams = "<DlgParams><txtDispositionTo>31.12.2036</txtDispositionTo><txtProductFromExt>P-49011</txtProductFromExt><txtProductToExt>P-49012</txtProductToExt></DlgParams>";
        mRunProcess(oClientInfo, "CreatePurchaseProposals", sParams);
        // The result value ends with the proposal count 0 and the production-order count 2,
        // separated by "$;$", followed by the message text.
        Assert.EndsWith("$;$0$;$2$;$Es wurden 0 Bestellvorschläge und 2 Fertigungsaufträge erzeugt.", ClientValues.gsGetClientValue(oClientInfo, "CreatePurchaseProposalsResult", ""));
        Assert.Equal(10m, DataMethods.gcGetDBValue(oClientInfo, "BaseQuantity", "tdBasicProductionOrders", "ProductID=49011"));
        Assert.Equal(4m, DataMethods.gcGetDBValue(oClientInfo, "BaseQuantity", "tdBasicProductionOrders", "ProductID=49012"));
        // Type 8 products produce only production orders, so there are no proposal rows for either
        // product.
        Assert.False(DataMethods.gbDBExists(oClientInfo, "ProposalID", "tdPurchaseProposals", "ProductID IN (49011,49012)"));

        mRunProcess(oClientInfo, "CreatePurchaseProposals", sParams);
        // The second run reports an error result, and the order count stays at two, which shows
        // the open orders already cover the need and none were duplicated.
        Assert.StartsWith("ERROR$;$", ClientValues.gsGetClientValue(oClientInfo, "CreatePurchaseProposalsResult", ""));
        Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdBasicProductionOrders", "ProductID IN (49011,49012)"));
        mExecute(oClientInfo, asClean);
    }
}
