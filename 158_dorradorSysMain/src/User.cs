/*
 * Reads user data and preferences through parameterized queries. msUserValue backs every tsUsers
 * getter: it maps an empty user name to the current user and reads one column from the system data
 * source. For preferences, msPrefName builds the stored key for both reads and writes, so a value
 * saved with bDivision is found only when read with bDivision in the same division.
 * gsGetUserPreference prefers the user's own row over the "*" row. gbSetUserPreference updates an
 * existing exact row or inserts a new one.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.Sys.Main
{
    /// <summary>
    /// Data of the program's users (tsUsers, keyed by UserInitials) and their preferences
    /// (tsUserPreferences: UserName, Preference, PrefValue; user "*" holds the value for all).
    /// A user name left empty means the current user.
    /// </summary>
    public class User
    {
        /// <summary>
        /// Both a null and an empty name fall back to the current user. The ?? "" keeps a null
        /// current user from reaching the parameter as null. "" is the default passed for a missing
        /// row.
        /// </summary>
        private static string msUserValue(ClientInfo oClientInfo, string sField, string sUserName)
        {
            if (string.IsNullOrEmpty(sUserName)) sUserName = oClientInfo.oClientProperties.sCurrentUser;
            return DataMethods.gsGetDBValueCachePQ(oClientInfo, sField, "tsUsers", "UserInitials=@UserInitials",
                new QueryParams("UserInitials", sUserName ?? ""), "", Data.PublicEnums.wfEnumDataSources.wfDataSourceSystem);
        }

        /// <summary>
        /// These getters differ only in the tsUsers column they pass.
        /// </summary>
        public static string gsGetUserDesc(ClientInfo oClientInfo, string sUserName = "") => msUserValue(oClientInfo, "UserDesc", sUserName);
        public static string gsGetUserFirstName(ClientInfo oClientInfo, string sUserName = "") => msUserValue(oClientInfo, "UserFirstName", sUserName);
        public static string gsGetUserLastName(ClientInfo oClientInfo, string sUserName = "") => msUserValue(oClientInfo, "UserLastName", sUserName);
        public static string gsGetUserFunction(ClientInfo oClientInfo, string sUserName = "") => msUserValue(oClientInfo, "UserFunction", sUserName);

        // The contact data take the application name of the callers (oClientInfo.sAppName); the
        // users' data are the same for every application.
        public static string gsGetUserEMail(ClientInfo oClientInfo, string sAppName, string sUserName = "") => msUserValue(oClientInfo, "UserEMail", sUserName);
        public static string gsGetUserTelephone(ClientInfo oClientInfo, string sAppName, string sUserName = "") => msUserValue(oClientInfo, "UserTelephone", sUserName);
        public static string gsGetUserFax(ClientInfo oClientInfo, string sAppName, string sUserName = "") => msUserValue(oClientInfo, "UserFax", sUserName);
        public static string gsGetUserMobilePhone(ClientInfo oClientInfo, string sAppName, string sUserName = "") => msUserValue(oClientInfo, "UserMobilePhone", sUserName);

        /// <summary>
        /// The user's language (tsUsers.UserLanguage); the client's language where none is set.
        /// </summary>
        public static string gsGetUserLanguage(ClientInfo oClientInfo, string sUserName = "")
        {
            // No UserLanguage, including no tsUsers row at all, gives an empty value here.
            string sLanguage = msUserValue(oClientInfo, "UserLanguage", sUserName);
            return string.IsNullOrEmpty(sLanguage) ? oClientInfo.oClientProperties.sCurrentLanguage : sLanguage;
        }

        /// <summary>
        /// For example, preference "Layout" with bDivision in division 3 becomes "Layout_3".
        /// </summary>
        private static string msPrefName(ClientInfo oClientInfo, string sPreference, bool bDivision)
        {
            return bDivision ? sPreference + "_" + oClientInfo.oClientProperties.lDivisionNr : sPreference;
        }

        /// <summary>
        /// A preference of sUserName (default: the current user; with bAllUsers the value of user
        /// "*"). A user without the preference gets the value of "*" unless bUserOnly; bDivision
        /// keeps one value per division.
        /// </summary>
        public static string gsGetUserPreference(ClientInfo oClientInfo, string sPreference, bool bDivision = false, bool bAllUsers = false,
            string sDefault = "", string sUserName = "", bool bUserOnly = false)
        {
            // bAllUsers overrides any given user name.
            if (bAllUsers) sUserName = "*";
            else if (string.IsNullOrEmpty(sUserName)) sUserName = oClientInfo.oClientProperties.sCurrentUser;
            QueryParams oParams = new QueryParams("Preference", msPrefName(oClientInfo, sPreference, bDivision));
            oParams.AddParam("UserName", sUserName);
            // For a named user without bUserOnly, both the user's row and the "*" row match. The
            // ORDER BY puts the user's own row (0) before "*" (1), so the first row wins. For
            // example, if user "AB" has no row and "*" holds "10", the result is "10".
            string sClause = bUserOnly || sUserName == "*" ? "Preference=@Preference AND UserName=@UserName"
                : "Preference=@Preference AND (UserName=@UserName OR UserName='*')";
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "PrefValue", "tsUserPreferences", sClause, oParams, "", "CASE WHEN UserName='*' THEN 1 ELSE 0 END");
            // With no matching row in either place, the result is sDefault.
            return rs.EOF ? sDefault : rs["PrefValue"].sValue;
        }

        public static int glGetUserPreference(ClientInfo oClientInfo, string sPreference, bool bDivision = false, bool bAllUsers = false,
            int lDefault = 0, string sUserName = "")
        {
            // The default travels as text and comes back through glCInt, so a missing preference
            // yields lDefault. This overload never passes bUserOnly, so a named user still falls
            // back to "*".
            return DataTypeFunctions.glCInt(gsGetUserPreference(oClientInfo, sPreference, bDivision, bAllUsers, lDefault.ToString(), sUserName));
        }

        public static bool gbSetUserPreference(ClientInfo oClientInfo, string sPreference, object vntValue, bool bDivision = false, bool bAllUsers = false)
        {
            QueryParams oParams = new QueryParams("Preference", msPrefName(oClientInfo, sPreference, bDivision));
            oParams.AddParam("UserName", bAllUsers ? "*" : oClientInfo.oClientProperties.sCurrentUser);
            oParams.AddParam("PrefValue", DataTypeFunctions.gsCStr(vntValue));
            const string sClause = "Preference=@Preference AND UserName=@UserName";
            // The existence test uses the exact user name, so saving a user's own value never
            // touches the "*" row. Either branch reports true only when exactly one row was
            // affected.
            if (DataMethods.gbDBExistsPQ(oClientInfo, "Preference", "tsUserPreferences", sClause, oParams))
                return DataMethods2.glDBUpdatePQ(oClientInfo, "tsUserPreferences", "PrefValue=@PrefValue", sClause, oParams) == 1;
            return DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tsUserPreferences(UserName,Preference,PrefValue) VALUES(@UserName,@Preference,@PrefValue)", oParams) == 1;
        }
    }
}
