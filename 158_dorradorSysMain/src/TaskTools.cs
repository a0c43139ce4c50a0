using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.General
{
    /// <summary>
    /// The users' tasks (tsTasks) as the main menu counts them.
    /// </summary>
    public class TaskTools
    {
        /// <summary>
        /// The current user's open tasks that the user has not read yet (no tsTaskReads row of
        /// the user with a read state other than 0).
        /// </summary>
        public static int glNewTasksAvail(ClientInfo oClientInfo)
        {
            QueryParams oParams = new QueryParams("User", oClientInfo.oClientProperties.sCurrentUser);
            return DataMethods.glGetDBCountPQ(oClientInfo, "tsTasks",
                "UserName=@User AND TaskDone=0 AND NOT EXISTS(SELECT ReadID FROM tsTaskReads WHERE tsTaskReads.TaskID=tsTasks.TaskID" +
                " AND tsTaskReads.ReadState<>0 AND tsTaskReads.UserName=@User)", oParams, "DISTINCT TaskID");
        }

        /// <summary>
        /// The task teams the user belongs to (tsTaskTeamMembers), as a comma list of their IDs for
        /// "TaskTeam IN (...)"; empty when none.
        /// </summary>
        public static string gsGetUserTaskTeams(ClientInfo oClientInfo, string sUser)
        {
            FastRecordset oFrs = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "TaskTeamID", "tsTaskTeamMembers", "UserName=@User", new QueryParams("User", sUser));
            string sTeams = "";
            for (; oFrs != null && !oFrs.EOF; oFrs.MoveNext())
                sTeams += (sTeams.Length > 0 ? "," : "") + oFrs[0].lValue;
            return sTeams;
        }
    }
}
