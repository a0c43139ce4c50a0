/*
 * Tests BaseUpdateData.gbBaseUpdate on the product group dialog and EntitiesT.gbDeleteEntity on
 * customers and products, against the seeded test session. The save tests clear product groups
 * with the BU- prefix and build the dialog values with goProductGroup, passing the web folder as
 * the application path. In the first save test, an insert is followed by an update whose original
 * values are the insert's new values. The delete tests remove leftover rows with fixed 98xx IDs,
 * insert fresh ones, delete the entity, and then check which related rows remain.
 */
using static TestSession;
using System.Data;
using System.IO;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using dorrador.Sys.Main;
using Xunit;

// 098 BusinessTasks.Base.Updates.General: the save of a base-data dialog page reaches the plug-in
// that tsBaseEditUpdates names (the product group dialog: the generic table save by the definition
// web/ie50 ships); the clean-up handlers run on the system events of an entity delete.
public class BaseUpdatesTests
{
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";

    // The web application's folder, whose ie50 holds the product groups' table definition.
    static readonly string msAppPath = Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "web");

    /// <summary>
    /// The name and tree go into txtProductGroupName and txtProductGroupTree under a Values root;
    /// the tests pass an empty sRecordID to insert and the group name to update.
    /// </summary>
    static BaseUpdateInfo goProductGroup(string sRecordID, string sOrig, string sName, string sTree)
    {
        return new BaseUpdateInfo
        {
            sEditName = "ProductGroups", sAppPath = msAppPath, sRecordID = sRecordID, sXmlOrigValues = sOrig,
            sXmlNewValues = "<Values><txtProductGroupName>" + sName + "</txtProductGroupName><txtProductGroupTree>" + sTree + "</txtProductGroupTree></Values>"
        };
    }

    [Fact]
    public void DialogSaveInsertsAndUpdatesThroughTheGeneralPlugIn()
    {
        var oClientInfo = goSession();
        // Clears BU- groups from earlier runs so that BU-Neu is free.
        DataMethods2.glDBDelete(oClientInfo, "tdProductGroups", "ProductGroupName LIKE 'BU-%'");

        var oNew = goProductGroup("", "", "BU-Neu", "BU/1");
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, oNew));
        // The group's name comes back as its record ID, and the update below uses it as sRecordID.
        Assert.Equal("BU-Neu", oNew.sNewRecordID);
        Assert.Equal("BU/1", DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName='BU-Neu'"));

        // Only the tree differs between the original and new values, BU/1 to BU/2, and the update
        // must store BU/2.
        var oEdit = goProductGroup("BU-Neu", oNew.sXmlNewValues, "BU-Neu", "BU/2");
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, oEdit));
        Assert.Equal("BU/2", DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName='BU-Neu'"));
    }

    [Fact]
    public void DialogSaveRefusesAMissingRequiredFieldAndATakenUniqueValue()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdProductGroups", "ProductGroupName LIKE 'BU-%'");
        // BU-A takes tree BU/X, which the third save below reuses.
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, goProductGroup("", "", "BU-A", "BU/X")));

        oClientInfo.oErrors.bClear();
        // An empty name is refused with "Missing;ProductGroupName" in the error text.
        Assert.False(BaseUpdateData.gbBaseUpdate(oClientInfo, goProductGroup("", "", "", "BU/Y")));
        Assert.Contains("Missing;ProductGroupName", oClientInfo.oErrors.sErrText());

        oClientInfo.oErrors.bClear();
        // BU-B with the taken tree BU/X is refused, its message names the value, and no BU-B row
        // is written.
        Assert.False(BaseUpdateData.gbBaseUpdate(oClientInfo, goProductGroup("", "", "BU-B", "BU/X")));
        Assert.Contains("BU/X", oClientInfo.oErrors.sErrText());
        Assert.False(DataMethods.gbDBExists(oClientInfo, "ProductGroupName", "tdProductGroups", "ProductGroupName='BU-B'"));
    }

    [Fact]
    public void CustomerDeleteRemovesItsAddressOnlyWhenNoOneElseUsesIt()
    {
        var oClientInfo = goSession();
        // The general property is set to -1 before the deletes, and the address checks below are
        // made under that setting.
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "Addresses_DeleteEmptyAddresses", -1);
        DataMethods2.glDBDelete(oClientInfo, "tdCustomers", "CustomerID BETWEEN 9801 AND 9803");
        DataMethods2.glDBDelete(oClientInfo, "tdAddresses", "AddressID BETWEEN 9801 AND 9802");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAddresses(AddressID) VALUES (9801),(9802)");
        // Customer 9801 is the only user of address 9801, while customers 9802 and 9803 share
        // address 9802.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCustomers(CustomerID,AddressID) VALUES (9801,9801),(9802,9802),(9803,9802)");

        string sMsg = "";
        Assert.True(EntitiesT.gbDeleteEntity(oClientInfo, "Customers", 9801, ref sMsg));
        // Address 9801 had no other user, so deleting its customer removes it.
        Assert.False(DataMethods.gbDBExists(oClientInfo, "AddressID", "tdAddresses", "AddressID=9801"));

        Assert.True(EntitiesT.gbDeleteEntity(oClientInfo, "Customers", 9802, ref sMsg));
        // Address 9802 stays because customer 9803 still uses it, though customer 9802 is gone.
        Assert.True(DataMethods.gbDBExists(oClientInfo, "AddressID", "tdAddresses", "AddressID=9802"));
        Assert.False(DataMethods.gbDBExists(oClientInfo, "CustomerID", "tdCustomers", "CustomerID=9802"));
    }

    [Fact]
    public void ProductDeleteKeepsItsShopDirectNameAsInvalid()
    {
        var oClientInfo = goSession();
        // Removes last run's rows in the order invalid name, web shop product, product, before
        // inserting them again.
        DataMethods2.glDBDelete(oClientInfo, "tdWebShopProductInvalidDirectName", "InvalidDirectCallName='bu-kaffee'");
        DataMethods2.glDBDelete(oClientInfo, "tdWebShopProducts", "ProductID=9811");
        DataMethods2.glDBDelete(oClientInfo, "tdProducts", "ProductID=9811");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProducts(ProductID,ProductNumber,Name1,Matchcode) VALUES (9811,'P-9811','Kaffee','KAFFEE')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWebShopProducts(ProductID,DirectCallName) VALUES (9811,'bu-kaffee')");

        // The handlers run after the delete: the product's data is gone by then, the name stays.
        string sMsg = "";
        Assert.True(EntitiesT.gbDeleteEntity(oClientInfo, "Products", 9811, ref sMsg));
        // After the delete, 'bu-kaffee' is listed as an invalid direct-call name.
        Assert.True(DataMethods.gbDBExists(oClientInfo, "InvalidDirectCallName", "tdWebShopProductInvalidDirectName", "InvalidDirectCallName='bu-kaffee'"));
    }

    // 096 Assets: the asset dialog's checks, in the order its tsBaseEditUpdates rows give.
    static BaseUpdateInfo goAsset(string sRecordID, string sOrig, string sValues)
    {
        // No sAppPath is set; account IDs 1, 2 and 3 are always present, and sValues is appended
        // after them inside Values.
        return new BaseUpdateInfo { sEditName = "Assets", sRecordID = sRecordID, sXmlOrigValues = sOrig,
            sXmlNewValues = "<Values><txtAssetAccountID>1</txtAssetAccountID><txtAccrualAccountID>2</txtAccrualAccountID><txtRetirementAccountID>3</txtRetirementAccountID>" + sValues + "</Values>" };
    }
}
