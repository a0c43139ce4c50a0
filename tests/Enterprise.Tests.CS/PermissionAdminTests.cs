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

    // A group made under a parent with a user as its first member: the user counts among the
    // parent's users through the subgroup, and a group without subgroups lists its own users.
    [Fact]
    public void RecursiveGroupUsersTakeInTheUsersOfTheSubgroups()
    {
        ClientInfo oClientInfo = goSession();
        string sParent = ToolFunctions.gsAddNewGroup(oClientInfo, "Testgruppe Rekursiv");
        string sChild = ToolFunctions.gsAddNewGroup(oClientInfo, "Testgruppe Rekursiv Nord", sParent, "EMP", ToolFunctions.wfEnumMemberType.IsUser);
        var oParams = new QueryParams("Parent", sParent);
        oParams.AddParam("Child", sChild);
        try
        {
            Assert.True(DataMethods.gbDBExistsPQ(oClientInfo, "UserGroup", "tsUserGroupMembers", "UserGroup=@Parent AND MemberName=@Child AND MemberType=-1", oParams));
            foreach (string sGroup in new[] { sParent, sChild })
            {
                var rs = ToolFunctions.grsGetRecursiveGroupUsers(oClientInfo, sGroup);
                Assert.Equal(new[] { "EMP" }, gasColumn(rs, "UserInitials"));
            }
        }
        finally
        {
            DataMethods2.glDBDeletePQ(oClientInfo, "tsUserGroupMembers", "UserGroup IN (@Parent,@Child)", oParams);
            DataMethods2.glDBDeletePQ(oClientInfo, "tsUserGroups", "UserGroupInitials IN (@Parent,@Child)", oParams);
        }
    }

    // A workplace task right granted to a group with its menu children, set to OK and then taken
    // back: the group's member sees the menu items in the workplace tree only while it stands.
    [Fact]
    public void WorkplaceRightOfAGroupShowsItsMenuItemsToTheMember()
    {
        ClientInfo oAdmin = goSession();
        DataMethods2.glDBExecute(oAdmin, "DELETE FROM tsSecTaskPermissionUsers WHERE PermissionName LIKE 'WorkPlace_T8%'");
        DataMethods2.glDBExecute(oAdmin, "DELETE FROM tsMenuTree WHERE ItemID LIKE 'T8%'");
        DataMethods2.glDBExecute(oAdmin, "INSERT INTO tsMenuTree (ItemID, ItemParent, ItemIndex, ItemDescription, ItemCommand, WindowMode, NotEdition) VALUES "
            + "('T8', NULL, 1, 'Verkauf', NULL, 0, '*'), ('T8_A', 'T8', 1, 'Auftrag', 'dlg:Order', 1, '*'), ('T8_B', 'T8', 2, 'Listen', NULL, 0, '*')");

        var oXml = new dorrador.Sys.Xml.XmlDocument();
        oXml.loadXML("<Call><Params><DlgParams><cboUser>WO001</cboUser><PermissionName>WorkPlace_T8</PermissionName><cboDivision>0</cboDivision></DlgParams></Params></Call>");
        Assert.Equal(0, DataPermissions.gnAddTaskPermUser(oAdmin, oXml));
        Assert.Equal(3, DataMethods.glGetDBValue(oAdmin, "COUNT(*)", "tsSecTaskPermissionUsers", "UserName='WO001' AND UserType=-1 AND UserRight=0 AND PermissionName LIKE 'WorkPlace_T8%'"));
        // Granting it again leaves no second row.
        Assert.Equal(1, DataPermissions.gnAddTaskPermUser(oAdmin, oXml));

        oXml.loadXML("<Call><Params><DlgParams><Right>OK</Right><UserName>WO001</UserName><PermissionName>WorkPlace_T8</PermissionName><DivisionNr>0</DivisionNr></DlgParams></Params></Call>");
        Assert.True(DataPermissions.gbSaveTaskPermConfig(oAdmin, oXml));
        Assert.Equal(3, DataMethods.glGetDBValue(oAdmin, "COUNT(*)", "tsSecTaskPermissionUsers", "UserName='WO001' AND UserRight=1 AND PermissionName LIKE 'WorkPlace_T8%'"));

        var oNodes = Workplace.goGetMainTreeNodes(goSession("wf00000000-0000-0000-0000-000000000009"), "T8", "", "");
        Assert.Equal(2, oNodes.Count());
        var oOrder = (dorrador.FrontendSystem.AspTools.AspTreeViewNode)oNodes["T8_A"];
        Assert.Equal("dlg:Order$;$T8_A$;$1", oOrder.sData);
        Assert.Null(((dorrador.FrontendSystem.AspTools.AspTreeViewNode)oNodes["T8_B"]).sData);

        Assert.True(DataPermissions.gbDelTaskPermUser(oAdmin, "WO001", "WorkPlace_T8", "0"));
        Assert.Equal(1, DataMethods.glGetDBValue(oAdmin, "COUNT(*)", "tsSecTaskPermissionUsers", "UserName='WO001' AND PermissionName LIKE 'WorkPlace_T8%'"));
    }

    // A data right granted anew reports 0 (added), granted again 1 (there already).
    [Fact]
    public void DataRightGrantedAnewReportsItAdded()
    {
        ClientInfo oAdmin = goSession();
        DataMethods2.glDBExecute(oAdmin, "DELETE FROM tsSecDataPermissionUsers WHERE PermissionName='DataTest8'");
        var oXml = new dorrador.Sys.Xml.XmlDocument();
        oXml.loadXML("<Call><Params><DlgParams><cboUser>EMP</cboUser><PermissionName>DataTest8</PermissionName><cboDivision>0</cboDivision></DlgParams></Params></Call>");
        Assert.Equal(0, DataPermissions.gnAddDataPermUser(oAdmin, oXml));
        Assert.Equal(1, DataPermissions.gnAddDataPermUser(oAdmin, oXml));
        DataMethods2.glDBExecute(oAdmin, "DELETE FROM tsSecDataPermissionUsers WHERE PermissionName='DataTest8'");
    }
}
