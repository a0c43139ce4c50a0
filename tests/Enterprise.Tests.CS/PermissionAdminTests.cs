using dorrador.Sys.Data;
using dorraDor.FrontendSystem.Permission;
using Xunit;
using static TestSession;

// 008 permission administration: user groups and their tree.
public class PermissionAdminTests
{
    [Fact]
    public void NewGroupGoesUnderItsParentAndARingIsRefused()
    {
        ClientInfo oClientInfo = goSession();
        string sGroups = "SELECT UserGroupInitials FROM tsUserGroups WHERE UserGroupDesc LIKE 'Testgruppe %'";
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsUserGroupMembers WHERE UserGroup IN (" + sGroups + ") OR MemberName IN (" + sGroups + ")");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsUserGroups WHERE UserGroupDesc LIKE 'Testgruppe %'");

        string sParent = ToolFunctions.gsAddNewGroup(oClientInfo, "Testgruppe Vertrieb");
        string sChild = ToolFunctions.gsAddNewGroup(oClientInfo, "Testgruppe Nord", sParent);
        string sOther = ToolFunctions.gsAddNewGroup(oClientInfo, "Testgruppe Lager");
        Assert.True(DataMethods.gbDBExists(oClientInfo, "UserGroup", "tsUserGroupMembers", "UserGroup='" + sParent + "' AND MemberName='" + sChild + "' AND MemberType=-1"));

        // A second group of the same description is not made.
        Assert.Equal("", ToolFunctions.gsAddNewGroup(oClientInfo, "Testgruppe Nord"));
        // The parent under its own child would make a ring; itself, or a group already in it, neither.
        Assert.True(ToolFunctions.gbCheckGroupLoop(oClientInfo, sChild, sParent));
        Assert.True(ToolFunctions.gbCheckGroupLoop(oClientInfo, sParent, sParent));
        Assert.True(ToolFunctions.gbCheckGroupLoop(oClientInfo, sParent, sChild));
        Assert.False(ToolFunctions.gbCheckGroupLoop(oClientInfo, sParent, sOther));
    }
}
