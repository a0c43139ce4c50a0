/*
 * Checks that AspCombo.gbGetUserComboValues, given a combo name, fills two parallel
 * semicolon-joined strings: one of display texts and one of values. The combos covered are data
 * permissions, task permissions, the current site's currencies and a template's site groups. Each
 * database test deletes its rows first and again in a finally block, so a leftover from an aborted
 * run cannot change the result. The template test instead points the session's application path at
 * the web folder beside the test output, so the combo reads real template folders from disk.
 */
using System;
using System.IO;
using dorrador.FrontendSystem.AspTools;
using dorrador.Sys.Data;
using Xunit;
using static TestSession;

// 078 user combos, reached by their tsUserCombo rows: the data permissions with their entities'
// descriptions (tsEntities.ItemDescription), the eBay site's currencies that tdCurrencies describes,
// and the site-group templates that web/Template/CMS/<template>/SiteGroups holds.
public class UserComboDescriptionsTests
{
    [Fact]
    public void DataPermissionComboDescribesEachPermissionByItsEntity()
    {
        var oClientInfo = goSession();
        // Deleting before inserting keeps a row left by an earlier aborted run from clashing with
        // or doubling the inserts below.
        DataMethods2.glDBDelete(oClientInfo, "tsSecDataPermissions", "PermissionName IN ('Data_Products', 'Data_Orders36', 'Rechte36')");
        // All three descriptions are empty, so any text the combo shows comes from the permission
        // name or from what it refers to, not from PermissionDesc.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsSecDataPermissions (PermissionName, PermissionDesc) VALUES ('Data_Products', ''), ('Data_Orders36', ''), ('Rechte36', '')");
        try
        {
            string sDescriptions = "", sValues = "";
            // The third argument is left empty for this combo, and both results come back through
            // the ref strings.
            Assert.True(AspCombo.gbGetUserComboValues(oClientInfo, "BaseData", "", ref sDescriptions, ref sValues));
            // Wrapping the text in semicolons matches a whole entry and not part of a longer one;
            // the appended trailing semicolon lets the last entry match too.
            Assert.Contains(";Artikel;", sDescriptions + ";");
            Assert.Contains(";Orders36;", sDescriptions + ";");
            // A permission name without an entity part is marked as such.
            Assert.Contains(";undefiniert->Rechte36;", sDescriptions + ";");
            // Descriptions and values are paired by position, so both lists must have the same
            // number of entries.
            Assert.Equal(sDescriptions.Split(';').Length, sValues.Split(';').Length);
        }
        finally
        {
            DataMethods2.glDBDelete(oClientInfo, "tsSecDataPermissions", "PermissionName IN ('Data_Products', 'Data_Orders36', 'Rechte36')");
        }
    }

    // A workplace task right is described by its own menu item alone: neither another menu row
    // nor its child item (whose ID holds the parent's) stands in or in front.
    [Fact]
    public void TaskPermissionComboDescribesAWorkplaceRightByItsOwnMenuItem()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tsSecTaskPermissions", "PermissionName='WorkPlace_G4M62'");
        DataMethods2.glDBDelete(oClientInfo, "tsMenuTree", "ItemID IN ('G4M62', 'G4M62_Kind')");
        // The child row is inserted before its parent, so a lookup that took the first matching or
        // prefixed row would pick the child's text.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsMenuTree (ItemID, ItemParent, ItemIndex, ItemDescription) VALUES ('G4M62_Kind', 'G4M62', 1, 'Kind 62'), ('G4M62', NULL, 1, 'Oben 62')");
        // The permission's own description is its name, so the expected text can only come from
        // the menu row whose ItemID is the part after WorkPlace_.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsSecTaskPermissions (PermissionName, PermissionTree, PermissionDesc) VALUES ('WorkPlace_G4M62', '<neu>', 'WorkPlace_G4M62')");
        try
        {
            string sDescriptions = "", sValues = "";
            Assert.True(AspCombo.gbGetUserComboValues(oClientInfo, "TaskPermissions", "", ref sDescriptions, ref sValues));
            // The description is taken at the index where the value list holds the permission,
            // which works because the two lists are parallel.
            Assert.Equal("Arbeitsplatz:Oben 62", sDescriptions.Split(';')[Array.IndexOf(sValues.Split(';'), "WorkPlace_G4M62")]);
        }
        finally
        {
            DataMethods2.glDBDelete(oClientInfo, "tsSecTaskPermissions", "PermissionName='WorkPlace_G4M62'");
            DataMethods2.glDBDelete(oClientInfo, "tsMenuTree", "ItemID IN ('G4M62', 'G4M62_Kind')");
        }
    }

    [Fact]
    public void EbayCurrencyComboOffersTheDescribedCurrenciesOfTheSite()
    {
        var oClientInfo = goSession();
        // The currency rows are tied to the site ID the session currently uses, the same site the
        // combo reads.
        int lSiteID = dorrador.BusinessTasks.Sales.Ebay.ToolFunctions.glGetCurrentSiteId(oClientInfo);
        mDeleteCurrencies(oClientInfo, lSiteID);
        // Z36 gets a NULL description, while X36 and Y36 get texts.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCurrencies (CurrUnit, CurrDesc) VALUES ('X36', 'Währung X'), ('Y36', 'Währung Y'), ('Z36', NULL)");
        // CurrencyName holds the tdCurrencies unit, which links each site currency to its
        // description row.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdebayCurrencies (SiteID, CurrencyID, CurrencyName) VALUES (" + lSiteID + ", 36001, 'X36'), (" +
            lSiteID + ", 36002, 'Y36'), (" + lSiteID + ", 36003, 'Z36')");
        try
        {
            string sDescriptions = "", sValues = "";
            Assert.True(AspCombo.gbGetUserComboValues(oClientInfo, "ebayCurrencies", "", ref sDescriptions, ref sValues));
            // A currency without a description is left out.
            Assert.Equal("Währung X;Währung Y", sDescriptions);
            // The values are the currency units, in the same order as their descriptions.
            Assert.Equal("X36;Y36", sValues);
        }
        finally
        {
            mDeleteCurrencies(oClientInfo, lSiteID);
        }
    }

    [Fact]
    public void SiteGroupTemplateComboListsTheTemplatesSiteGroups()
    {
        var oClientInfo = goSession();
        // The web folder four levels above the test's output folder holds Template/CMS, from which
        // the combo reads the template named by the third argument.
        oClientInfo.sAppPath = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "web"));
        string sDescriptions = "", sValues = "";
        Assert.True(AspCombo.gbGetUserComboValues(oClientInfo, "CMSTemplateSiteGroups", "Start", ref sDescriptions, ref sValues));
        Assert.Equal("Produkte", sValues);
        Assert.Equal("Produkte", sDescriptions);
        // A template without site groups gives an empty list.
        Assert.True(AspCombo.gbGetUserComboValues(oClientInfo, "CMSTemplateSiteGroups", "Keine", ref sDescriptions, ref sValues));
        // The call still returns true, and the value list is empty.
        Assert.Equal("", sValues);
    }

    /// <summary>
    /// The site links are deleted before the currency rows they name, and both deletes match only
    /// the three test units so other currencies are kept.
    /// </summary>
    static void mDeleteCurrencies(ClientInfo oClientInfo, int lSiteID)
    {
        DataMethods2.glDBDelete(oClientInfo, "tdebayCurrencies", "SiteID=" + lSiteID + " AND CurrencyName IN ('X36', 'Y36', 'Z36')");
        DataMethods2.glDBDelete(oClientInfo, "tdCurrencies", "CurrUnit IN ('X36', 'Y36', 'Z36')");
    }
}
