/*
 * Builds a released bill for product 6440001 whose second position is an outside work step, asks
 * the PPSComponentUpdate server process over HTTP to make a new version that swaps one product,
 * and checks the new version's work process. The wizard pages' settings go in as client values
 * before the request, whose Params stay empty. The same cleanup list runs before the seed and
 * again in finally.
 */
using static TestSession;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// 117's PPSComponentUpdate (server process) making a released bill's new version
// copies its outside work step through 052's mlCopyWorkprocess. IDs 6440001 up.
public class WorkProcessCopyTests : IClassFixture<AspSystemTests.WebApp>
{
    /// <summary>
    /// The shared web application from the class fixture, through which the server-process request
    /// is sent.
    /// </summary>
    readonly AspSystemTests.WebApp moApp;

    public WorkProcessCopyTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    /// <summary>
    /// Runs the statements one by one in the given order, so a list can delete child rows before
    /// the rows their subqueries select from.
    /// </summary>
    static void Exec(ClientInfo oClientInfo, params string[] asSQL)
    {
        foreach (string sSQL in asSQL) DataMethods2.glDBExecute(oClientInfo, sSQL);
    }

    // The new version's work process keeps its source's external production (supplier and product,
    // which 038 buys the outside step by) and its description (038's purchase text).
    [Fact]
    public void NewBillVersionKeepsTheOutsideStepsSupplierProductAndDescription()
    {
        var oClientInfo = goSession();
        // Records whether a Version dimension type existed before the run, so the finally block
        // drops the Version dimension rows only when there was none beforehand.
        bool bVersionDimension = DataMethods.gbDBExists(oClientInfo, "DimensionTypeID", "tdDimensionTypes", "IsVersion=-1 AND DimensionTypeName='Version'");
        // Selects the work processes that type-3 positions point at, but only in components of
        // product 6440001 with Status 0. The seeded source component has Status 1, so this matches
        // the new version's copy and never the source step.
        string sCopy = "WorkProcessID IN (SELECT p.ReferenceKeyID FROM tdComponentPos p INNER JOIN tdComponents c ON p.ComponentID=c.ComponentID " +
            "WHERE c.ProductID=6440001 AND c.Status=0 AND p.ComponentPosTypeID=3)";
        // The order matters: dimension values and work-process rows are found through tdComponents
        // and tdComponentPos, so those rows are deleted last. "OR WorkProcessID=6440001" also
        // removes the source step, which sCopy never matches.
        string[] asCleanUp = { "DELETE FROM tdDimensionValues WHERE ValueID IN (SELECT VersionID FROM tdComponents WHERE ProductID=6440001 AND Status=0)",
            "DELETE FROM tdWorkProcessExternalProduction WHERE " + sCopy + " OR WorkProcessID=6440001", "DELETE FROM tdWorkProcesses WHERE " + sCopy + " OR WorkProcessID=6440001",
            "DELETE FROM tdComponentPos WHERE ComponentID IN (SELECT ComponentID FROM tdComponents WHERE ProductID=6440001)", "DELETE FROM tdComponents WHERE ProductID=6440001",
            "DELETE FROM tsClientValues WHERE ClientID='" + ClientID + "' AND ValueName LIKE 'Wizard_ComponentUpdateDatas_%'",
            "DELETE FROM tdProducts WHERE ProductID BETWEEN 6440001 AND 6440004" };
        // Clears leftovers of an aborted run first, since every ID here is fixed.
        Exec(oClientInfo, asCleanUp);
        // Seeds four products, the source work step with its description and its external
        // production (product 6440004, supplier 9661), and a released component (Status 1). That
        // component has a product position (type 2, 4 of 6440002) and a work-process position
        // (type 3, step 6440001).
        Exec(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, Matchcode, BaseUnit) VALUES (6440001, 'P64-1', 'Gehäuse', 'Gehäuse', 'Stk'), " +
                "(6440002, 'P64-2', 'Schraube alt', 'Schraube alt', 'Stk'), (6440003, 'P64-3', 'Schraube neu', 'Schraube neu', 'Stk'), (6440004, 'P64-4', 'Lohnbeschichtung', 'Lohnbeschichtung', 'Stk')",
            "INSERT INTO tdWorkProcesses (WorkProcessID, WorkProcessNumber, Name1, DescriptionText) VALUES (6440001, 'AG-64', 'Beschichten', 'Pulverbeschichtung RAL 7035')",
            "INSERT INTO tdWorkProcessExternalProduction (WorkProcessID, ProductID, SupplierID) VALUES (6440001, 6440004, 9661)",
            "INSERT INTO tdComponents (ComponentID, DescriptionText, ComponentNumber, ProductID, VariantID, VersionID, Status) VALUES (6440001, 'Gehäuse', 'S64-1', 6440001, 0, 0, 1)",
            "INSERT INTO tdComponentPos (ComponentPosID, ComponentID, ParentID, PosIndex, ComponentPosTypeID, ReferenceKeyID, BaseQuantity, Quantity, BaseUnit, ComponentPosUnit) VALUES " +
                "(6440001, 6440001, 0, 1, 2, 6440002, 4, 4, 'Stk', 'Stk'), (6440002, 6440001, 0, 2, 3, 6440001, 1, 1, 'Stk', 'Stk')");
        // The start page limits the run to product number P64-1 and sets chkReleasedVersion.
        ClientValues.gbSetClientValue(oClientInfo, "Wizard_ComponentUpdateDatas_StartPage", "<DlgParams><txtProductIDFromExt>P64-1</txtProductIDFromExt>" +
            "<txtProductIDToExt>P64-1</txtProductIDToExt><chkReleasedVersion>-1</chkReleasedVersion></DlgParams>");
        ClientValues.gbSetClientValue(oClientInfo, "Wizard_ComponentUpdateDatas_ActionPage", "<DlgParams><chkChangeProduct>-1</chkChangeProduct></DlgParams>");
        ClientValues.gbSetClientValue(oClientInfo, "Wizard_ComponentUpdateDatas_RefreshComponentsPage", "<DlgParams><chkCreateNewComponentVersion>-1</chkCreateNewComponentVersion></DlgParams>");
        // Product 6440002 goes out and 6440003 comes in; the other pages turn on product change
        // and a new component version.
        ClientValues.gbSetClientValue(oClientInfo, "Wizard_ComponentUpdateDatas_ChangeProductPage", "<DlgParams><txtProductID_Out>6440002</txtProductID_Out><txtProductID_In>6440003</txtProductID_In></DlgParams>");
        try
        {
            // Compares the server process's whole reply string.
            Assert.Equal("OK;1", moApp.sRequest("ServerProcess.aspx?ClientID=" + ClientID + "&Process=PPSComponentUpdate&Params="));
            // The copied step's RefTemplateID points back to the source step 6440001.
            Assert.Equal(6440001, DataMethods.glGetDBValue(oClientInfo, "RefTemplateID", "tdWorkProcesses", sCopy));
            Assert.Equal(9661, DataMethods.glGetDBValue(oClientInfo, "SupplierID", "tdWorkProcessExternalProduction", sCopy));
            Assert.Equal(6440004, DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdWorkProcessExternalProduction", sCopy));
            Assert.Equal("Pulverbeschichtung RAL 7035", DataMethods.gsGetDBValue(oClientInfo, "DescriptionText", "tdWorkProcesses", sCopy));
        }
        finally
        {
            // Runs in finally, so a failed assertion leaves no rows behind.
            Exec(oClientInfo, asCleanUp);
            if (!bVersionDimension)
                Exec(oClientInfo, "DELETE FROM tdDimensionValues WHERE DimensionID IN (SELECT DimensionID FROM tdDimensions WHERE DimensionName='Version' AND DimensionDesc='Version-PPS')",
                    "DELETE FROM tdDimensions WHERE DimensionName='Version' AND DimensionDesc='Version-PPS'", "DELETE FROM tdDimensionTypes WHERE IsVersion=-1 AND DimensionTypeName='Version'");
        }
    }
}
