/*
 * Exercises the user-combo providers in two ways: through AspCombo by combo name, and by creating
 * a provider class directly and calling its gbGetUserCombo. Each test opens a session for a fixed
 * client ID through goSession, which stamps the client's last access in the database before
 * loading its ClientInfo. The mail-sender test adds a per-user property row and removes it again.
 * The template test builds its own folder tree in the temp directory and deletes it afterwards.
 */
using System;
using System.Data;
using System.IO;
using dorrador.FrontendApp.AspUserCombo.AspUserComboGeneral;
using dorrador.FrontendSystem.AspTools;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using Xunit;

// 078 user combos: the providers that fill a web drop-down, reached through 077's IAspUserCombo
// by the class name that tsUserCombo holds, on the database that db/setup.sh prepares.
public class UserComboTests
{
    /// <summary>
    /// Fixed client IDs that the prepared tsClients table is expected to hold; goSession logs in as
    /// either one.
    /// </summary>
    const string Admin = "wf00000000-0000-0000-0000-000000000001";
    const string Employee = "wf00000000-0000-0000-0000-000000000009";

    /// <summary>
    /// The LastAccess update runs on its own connection, which the using block closes before
    /// ClientLogin builds the ClientInfo.
    /// </summary>
    static ClientInfo goSession(string sClientID)
    {
        using (var cnn = DBConnection.GetConnection("Data Source=pgsql:127.0.0.1;Initial Catalog=enterprise;User ID=enterprise;Password=enterprise"))
        {
            cnn.Open();
            var cmd = DBConnection.GetCommand("UPDATE tsClients SET LastAccess=GETDATE() WHERE ClientID=@ClientID", cnn);
            // The parameter is sized 40, which covers the 38-character IDs above.
            var oParam = DBConnection.GetParameter("@ClientID", SqlDbType.NVarChar, 40);
            oParam.Value = sClientID;
            cmd.Parameters.Add(oParam);
            cmd.ExecuteNonQuery();
        }
        return ClientLogin.goGetClientInfo(sClientID, "");
    }

    [Fact]
    public void UserComboIsFilledByTheClassItsRowNames()
    {
        var oClientInfo = goSession(Admin);
        string sDescriptions = "", sValues = "";

        // The combo is named by the class name its tsUserCombo row holds; splitting on semicolons
        // lets Contains check whole entries.
        Assert.True(AspCombo.gbGetUserComboValues(oClientInfo, "UserCombos.UserAndGroups", "", ref sDescriptions, ref sValues));
        Assert.Contains("Administrator", sDescriptions.Split(';'));
        Assert.Contains("Gr.: Workplace", sDescriptions.Split(';'));
        Assert.Contains("WO001", sValues.Split(';'));
        Assert.Equal(sDescriptions.Split(';').Length, sValues.Split(';').Length);
        // A combo without a row is refused.
        Assert.False(AspCombo.gbGetUserComboValues(oClientInfo, "NoSuchCombo", "", ref sDescriptions, ref sValues));
    }

    [Fact]
    public void MailSenderComboOffersOnlyTheAddressesTheUserMayUse()
    {
        var oClientInfo = goSession(Employee);
        // Creating the provider directly skips the tsUserCombo lookup, and the second argument of
        // gbGetUserCombo names the user whose stored senders apply.
        IAspUserCombo oCombo = new EMailCurrentUser();
        // Removing any stored AddressFrom for EMP makes the first call return the full list.
        DataMethods2.glDBDelete(oClientInfo, "tdMailDefaultProperties", "UserID='EMP' AND PropertyName='AddressFrom'");
        string sDescriptions = "", sValues = "";

        Assert.True(oCombo.gbGetUserCombo(oClientInfo, "", ref sDescriptions, ref sValues));
        // The list starts with an empty entry, and each later entry is an address followed by its
        // source in parentheses.
        Assert.Equal(";employee@example.org (Benutzer);sales@example.org (Mitarbeiter:Sales)", sDescriptions);
        // Each value joins the address, four numbers and a name with $,$; the empty first value
        // pairs with the empty first description.
        Assert.Equal(";employee@example.org$,$0$,$0$,$0$,$0$,$Employee;sales@example.org$,$9770$,$0$,$0$,$0$,$Sales", sValues);

        // Allowed senders are kept per user: here only the employee record's address.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailDefaultProperties (UserID, PropertyName, PropertyValue) VALUES ('EMP', 'AddressFrom', '9770,0,0,0')");
        try
        {
            sDescriptions = sValues = "";
            // The stored value 9770,0,0,0 equals the four numbers in the Sales entry's value, and
            // only that entry remains.
            Assert.True(oCombo.gbGetUserCombo(oClientInfo, "EMP", ref sDescriptions, ref sValues));
            Assert.Equal("sales@example.org (Mitarbeiter:Sales)", sDescriptions);
        }
        finally
        {
            DataMethods2.glDBDelete(oClientInfo, "tdMailDefaultProperties", "UserID='EMP' AND PropertyName='AddressFrom'");
        }
    }

    [Fact]
    public void TemplateComboListsTheTemplateFoldersButNotImagesOrHiddenOnes()
    {
        var oClientInfo = goSession(Admin);
        // A GUID-named temp folder gets Template/CMS with one ordinary folder, one named Images
        // and one whose name starts with an underscore.
        string sAppPath = Path.Combine(Path.GetTempPath(), "usercombo" + Guid.NewGuid().ToString("N"));
        foreach (string sFolder in new[] { "Blue", "Images", "_Old" })
            Directory.CreateDirectory(Path.Combine(sAppPath, "Template", "CMS", sFolder));
        // The provider lists the folders below Template/CMS of sAppPath.
        oClientInfo.sAppPath = sAppPath;
        string sDescriptions = "", sValues = "";
        try
        {
            Assert.True(new CMSTemplates().gbGetUserCombo(oClientInfo, "", ref sDescriptions, ref sValues));
            // Only Blue is listed, and it serves as both value and description.
            Assert.Equal("Blue", sValues);
            Assert.Equal("Blue", sDescriptions);
        }
        finally
        {
            // The whole temp tree is deleted recursively, even when an assertion failed.
            Directory.Delete(sAppPath, true);
        }
    }
}
