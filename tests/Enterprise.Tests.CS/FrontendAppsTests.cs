/*
 * Gives each test a session for one fixed client, then checks three things: help topic ordering,
 * the admin command type enum, and the tablet home screen's task count. goSession stamps the
 * client's LastAccess on its own connection, then loads the ClientInfo that every data call takes.
 * The task test seeds its own task and team rows, then reads the count through glDueTasks.
 * glDueTasks raises the tablet's module-info event and parses the number out of its Info2 text.
 */
using System;
using dorrador.FrontendApp.AspHelpTools;
using dorrador.FrontendApp.ASPRegistration;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Xunit;

// 062 AspHelpTools, 068 ASPRegistration, 076 AspTabletTools: the help topics' maintenance, the
// admin command types and the tablet home lines, from the seeded session as a login leaves it.
public class FrontendAppsTests
{
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";

    static ClientInfo goSession()
    {
        // The connection is used only for the LastAccess update and is disposed before
        // goGetClientInfo runs.
        using (var cnn = dorrador.Sys.DataConnection.DBConnection.GetConnection("Data Source=pgsql:127.0.0.1;Initial Catalog=enterprise;User ID=enterprise;Password=enterprise"))
        {
            cnn.Open();
            dorrador.Sys.DataConnection.DBConnection.GetCommand("UPDATE tsClients SET LastAccess=GETDATE() WHERE ClientID='" + ClientID + "'", cnn).ExecuteNonQuery();
        }
        return ClientLogin.goGetClientInfo(ClientID, "");
    }

    [Fact]
    public void HelpTopicMovesAboveItsSibling()
    {
        var oClientInfo = goSession();
        // Parent 0 makes a top-level topic; both children hang under it and are created in order.
        int lParent = HelpTools.glCreateNewTopic(oClientInfo, 0, "Hilfe Verkauf");
        int lFirst = HelpTools.glCreateNewTopic(oClientInfo, lParent, "Angebote");
        int lSecond = HelpTools.glCreateNewTopic(oClientInfo, lParent, "Aufträge");
        Assert.True(HelpTools.gbMoveUpTopic(oClientInfo, lSecond));
        // TopicIndex orders siblings, so after the move the second topic's index must be the
        // smaller one.
        Assert.True(DataMethods.glGetDBValue(oClientInfo, "TopicIndex", "tdHelpTopics", "TopicID=" + lSecond) <
            DataMethods.glGetDBValue(oClientInfo, "TopicIndex", "tdHelpTopics", "TopicID=" + lFirst));
        // A second move is expected to fail because the topic already leads its siblings.
        Assert.False(HelpTools.gbMoveUpTopic(oClientInfo, lSecond));
    }

    [Fact]
    public void AdminCommandTypesStartAtOne()
    {
        // default(wfEnumAdminCommandTypes) is 0; no member may have that value, so the members
        // start at one.
        Assert.False(Enum.IsDefined(typeof(wfEnumAdminCommandTypes), default(wfEnumAdminCommandTypes)));
        Assert.Equal(6, (int)wfEnumAdminCommandTypes.wfCommandTypeAppAddIns);
    }

    // The tablet's task line through the system event that the home screen raises: a team task
    // (user "*") counts once the user is a member of its team.
    [Fact]
    public void TabletTaskLineCountsTheTeamsTasks()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsTasks WHERE TaskID IN (7601,7602)");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsTaskTeamMembers WHERE TaskTeamID=76");
        // Task 7601 belongs to ADM directly; 7602 belongs to user '*' and team 76; both are open
        // and due today.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsTasks (TaskID,UserName,TaskDone,TaskTeam,TaskDueDate) VALUES " +
            "(7601,'ADM',0,NULL," + DataTools.gsDate2Sql(DateTime.Today) + "),(7602,'*',0,76," + DataTools.gsDate2Sql(DateTime.Today) + ")");
        // Other open tasks of ADM may add to this count, so only the difference is checked after
        // joining the team.
        int lBefore = glDueTasks(oClientInfo);
        Assert.True(lBefore >= 1);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsTaskTeamMembers (TaskTeamID,UserName) VALUES (76,'ADM')");
        Assert.Equal(lBefore + 1, glDueTasks(oClientInfo));
    }

    static int glDueTasks(ClientInfo oClientInfo)
    {
        var oDyn = new DynamicObject();
        Assert.True(SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Tablet", "GetModuleInfo", "Tasks", oDyn));
        string sLine = oDyn.get_sProp("Info2", "");
        Assert.StartsWith("Fällig (", sLine);
        // Substring(8) skips the eight characters of "Fällig (" and TrimEnd drops the closing
        // parenthesis, so "Fällig (3)" gives 3.
        return int.Parse(sLine.Substring(8).TrimEnd(')'));
    }
}
