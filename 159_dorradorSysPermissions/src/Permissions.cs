/*
 * Decides whether a user may use tasks, data objects, fields, program rules, menu entries and
 * financial years by reading rows from the tsSec tables and weighing the user's own rows
 * (UserType=0) against the rows of the user's groups (UserType=-1). Each check first swaps in a
 * simulated user when the session holds one. It then asks gnCheckCommonPermissions for a
 * division-wide verdict that can allow or deny outright. Only after that do the task, data and
 * field checks look at their own tables, in this order: user denial, group denial, user allowance,
 * group allowance, then the configured default. Task and data checks register unknown permission
 * names on first use and keep their boolean answer in the session cache. Switches from
 * tsSecBaseData are cached in the session as the strings "0" and "-1".
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;


namespace dorrador.Sys.Permissions
{
    /// <summary>
    /// Stateless static helpers; all remembered state lives in the ClientInfo session cache and
    /// client properties passed to every method.
    /// </summary>
    public class Permissions
    {

        #region enums

        /// <summary>
        /// Stored in the UserRight columns as their integer values: None=0, Allowed=1, Denied=2,
        /// ReadOnly=3. The MAX(UserRight...) queries below rely on this order, so a user row with
        /// ReadOnly outranks one with Denied, and Denied outranks Allowed. Reordering members would
        /// change every stored verdict.
        /// </summary>
        public enum wfEnumPermissions 
        { 
            /// <summary>
            /// Means no verdict; every caller treats it as "keep looking" rather than as a denial.
            /// </summary>
            wfPermissionNone,
            wfPermissionAllowed,
            wfPermissionDenied,
            wfPermissionReadOnly
        }

        /// <summary>
        /// Matched by integer value against the CompareType column of tsSecRulePermissionUsers in
        /// mbCheckRuleParameter, so the member order must stay as stored.
        /// </summary>
        public enum wfEnumCompareTypes
        {
            wfCompareEqual,             // gleich
	        wfCompareGreater,		    // groesser
	        wfCompareLess,			    // kleiner
	        wfCompareGreaterEQ,		    // groesser/gleich
	        wfCompareLessEQ,		    // kleiner/gleich
	        wfCompareNotEqual,		    // ungleich
	        wfCompareBetween		    // zwischen
        }

        #endregion

        #region public

        // Allgemeine allgemeine Berechtigungsprüfung durchführen
        public static wfEnumPermissions gnCheckCommonPermissions(ClientInfo oClientInfo, string sUserName = "")
        {
            // Uses the division currently set in the client properties.
            return Permissions.gnCheckCommonPermissions(oClientInfo, sUserName, oClientInfo.oClientProperties.lDivisionNr);
        }

        // Allgemeine allgemeine Berechtigungsprüfung durchführen
        public static wfEnumPermissions gnCheckCommonPermissions(ClientInfo oClientInfo, string sUserName, int lDivision)
        {
            // sUser ends up as the real name to query, while sUserName keeps what the caller
            // passed, which may be empty for the current user.
            string sUser = "";
            int lCommonPermissions;
            bool bIsCurrentUser = false;
            string sGroups;
          

            // A simulated user replaces whatever name the caller gave, so every check below runs
            // for that user.
            string sSimUser = gsGetSimUser(oClientInfo);
            if (sSimUser.bIsNotNullOrEmpty()) sUserName = sSimUser;
            // An empty name means the logged-in user, as does passing that user's own name
            // explicitly.
            if (sUserName.bIsNullOrEmpty()) bIsCurrentUser = true;
            else if (sUserName == oClientInfo.oClientProperties.sCurrentUser) bIsCurrentUser = true;

            if (bIsCurrentUser)
            {
                // Only the current user can use the precomputed value in client properties; -1
                // there means not computed, and any other number is returned as the enum, e.g. 1
                // gives wfPermissionAllowed without touching the database.
                lCommonPermissions = oClientInfo.oClientProperties.lCommonPermissions;
                if (lCommonPermissions != -1) return (Permissions.wfEnumPermissions)lCommonPermissions;
            }


            // Resolves the empty-name case to the logged-in user so group lookup and queries have
            // a real name.
            if (sUserName.bIsNullOrEmpty()) sUser = oClientInfo.oClientProperties.sCurrentUser;
            else sUser = sUserName;

            // The two-argument group lookup is used here because mnCheckCommonPermissions treats
            // the result as a semicolon list and formats it for SQL itself.
            sGroups = PermissionInfos.gsGetUserGroups(oClientInfo, sUser);

            return Permissions.mnCheckCommonPermissions(oClientInfo, sUser, sGroups, lDivision);
        }

        // Task-Berechtigung prüfen
        public static bool gbCheckTaskPermission(ClientInfo oClientInfo, string sTask, string sUserName = "")
        {
            // An empty description makes the registration step fall back to the task name.
            return Permissions.gbCheckTaskPermission(oClientInfo, sTask, sUserName, ""); ;
        }

        // Task-Berechtigung prüfen
        public static bool gbCheckTaskPermission(ClientInfo oClientInfo, string sTask, string sUserName, string sTaskDesc)
        {
            // Default permission checking stays on unless a caller uses the five-argument
            // overload.
            return Permissions.gbCheckTaskPermission(oClientInfo, sTask, sUserName, sTaskDesc, false);
        }


        // Task-Berechtigung prüfen
        public static bool gbCheckTaskPermission(ClientInfo oClientInfo, string sTask, string sUserName, string sTaskDesc, bool bDontCheckDefaultPermissions)
        {
            string sUser = "";
            string sGroups;
            Permissions.wfEnumPermissions nRet;
            int lDivision;
            string sTreeParent;
            string sSQL;
            

            // The simulated user must be applied before the cache lookup, because the cache key
            // contains the user name.
            string sSimUser = gsGetSimUser(oClientInfo);
            if (sSimUser.bIsNotNullOrEmpty()) sUserName = sSimUser;

            // Results are keyed by task and by the user name as passed, so the current user is
            // cached under an empty name. Division and bDontCheckDefaultPermissions are not part
            // of the key: a cached answer is returned whatever they are.
            if (oClientInfo.oSessionCache.gbExistsValue("SysCheckTaskPermission", sTask, sUserName))
            {
                 return oClientInfo.oSessionCache.glGetValue("SysCheckTaskPermission", sTask, sUserName, 0).gbCBool();
            }

            // Unknown task names are inserted into tsSecTaskPermissions with the tree value
            // "<neu>" so they can later be assigned in administration. The NOT EXISTS guard keeps
            // a concurrent caller from inserting a duplicate.
            if (!DataMethods.gbDBExists(oClientInfo, "PermissionName", "tsSecTaskPermissions", "PermissionName=" + sTask.gs2Sql()))
            {
                sTreeParent = "<neu>";
                if (sTaskDesc.bIsNullOrEmpty()) sTaskDesc = sTask;
                sSQL = "INSERT INTO tsSecTaskPermissions "
                    + " SELECT " + sTask.gsStr2Sql() + " AS PermissionName, "
                                + sTreeParent.gsStr2Sql() + " AS PermissionTree, "
                                + sTaskDesc.gsStr2Sql() + " AS PermissionDesc "
                                + " WHERE NOT EXISTS(SELECT *  "
                                + "  FROM tsSecTaskPermissions "
                                + " WHERE PermissionName=" + sTask.gsStr2Sql()
                                + " )";

                // Registration errors are swallowed, so a failed insert never blocks the
                // permission answer below.
                try
                {
                    DataMethods2.glDBExecute(oClientInfo, sSQL);
                }
                catch { }
            }

            // An outright Denied or Allowed from the division-level check decides the task.
            // ReadOnly and None fall through to the task tables.
            nRet = Permissions.gnCheckCommonPermissions(oClientInfo, sUserName);
            // Every outcome from here on is written to the session cache, 0 for false and -1 for
            // true, before returning.
            if (nRet == Permissions.wfEnumPermissions.wfPermissionDenied) 
            {
                oClientInfo.oSessionCache.gbSetValue("SysCheckTaskPermission", sTask, sUserName, 0);
                return false;
            }
            else if (nRet == Permissions.wfEnumPermissions.wfPermissionAllowed)
            {
                oClientInfo.oSessionCache.gbSetValue("SysCheckTaskPermission", sTask, sUserName, -1);
                return true;
            }

            // Same user resolution as in gnCheckCommonPermissions, done again because sUserName
            // may still be empty.
            if (sUserName.bIsNullOrEmpty()) sUser = oClientInfo.oClientProperties.sCurrentUser;
            else sUser = sUserName;

            // Rows with DivisionNr=0 apply to every division; other rows apply only when they
            // match the current division.
            lDivision = oClientInfo.oClientProperties.lDivisionNr;

            // Nutzer prüfen
            nRet = (Permissions.wfEnumPermissions)DataMethods.glGetDBValue(oClientInfo, "MAX(UserRight)", "tsSecTaskPermissionUsers",
                "PermissionName=" + sTask.gs2Sql() + " AND UserName=" + sUser.gs2Sql() + " AND UserType=0 AND (DivisionNr=0 OR DivisionNr=" + lDivision + ")");

            // nRet is the highest UserRight across the user's matching rows. For example, Allowed
            // (1) in division 0 plus Denied (2) in the current division gives 2, so the user is
            // denied. ReadOnly (3) would win over both and then counts as neither allowed nor
            // denied here.
            if (nRet == Permissions.wfEnumPermissions.wfPermissionDenied) 
            {
                oClientInfo.oSessionCache.gbSetValue("SysCheckTaskPermission", sTask, sUserName, 0);
                return false;
            }

            // This call's group string is pasted straight into IN(...) below, so it is asked for
            // in its SQL-ready form.
            sGroups = PermissionInfos.gsGetUserGroups(oClientInfo, sUser, false, true);
            if (sGroups.bIsNotNullOrEmpty())
            {
                // Gruppen prüfen auf Verbot
                if (DataMethods.gbDBExists(oClientInfo, "UserRight", "tsSecTaskPermissionUsers", "PermissionName=" + sTask.gs2Sql() 
                     + " AND UserName IN(" + sGroups + ") AND UserType=-1 AND (DivisionNr=0 OR DivisionNr=" + lDivision + ") AND UserRight=" + (int)wfEnumPermissions.wfPermissionDenied))
                {
                    oClientInfo.oSessionCache.gbSetValue("SysCheckTaskPermission", sTask, sUserName, 0);
                    return false;
                }
            }
            // A user allowance only counts once no group denies; any group denial beats an
            // individual allowance.
            if (nRet == Permissions.wfEnumPermissions.wfPermissionAllowed)
            {
                oClientInfo.oSessionCache.gbSetValue("SysCheckTaskPermission", sTask, sUserName, -1);
                return true;
            }

            // Gruppen prüfen auf Erlaubnis
            if (sGroups.bIsNotNullOrEmpty())
            {
                // Reached only when the user has no Denied or Allowed row; one group allowance is
                // enough.
                if (DataMethods.gbDBExists(oClientInfo, "UserRight", "tsSecTaskPermissionUsers", "PermissionName=" + sTask.gs2Sql() 
                     + " AND UserName IN(" + sGroups + ") AND UserType=-1 AND (DivisionNr=0 OR DivisionNr=" + lDivision + ") AND UserRight=" + (int)wfEnumPermissions.wfPermissionAllowed))
                {
                    oClientInfo.oSessionCache.gbSetValue("SysCheckTaskPermission", sTask, sUserName, -1); 
                    return true;
                }
            }

            // Standard-Berechtigung prüfen
            bool bDefault=false;
            // Callers that skip the default get false when nothing matched.
            if (!bDontCheckDefaultPermissions)
            {
                bDefault = Permissions.mbCheckDefaultPermission(oClientInfo);
            }

            // The default outcome is cached too, so a later change of the DefaultAllowed setting
            // is only seen in a new session.
            oClientInfo.oSessionCache.gbSetValue("SysCheckTaskPermission", sTask, sUserName, bDefault.glCInt());            
            return bDefault;
        }

         // Datenberechtigung Lesen prüfen
        public static bool gbCheckDataPermissionRead(ClientInfo oClientInfo, string sData, string sUserName = "")
        {
            // The access word becomes the column suffix (UserRightRead, UserRightUpdate and so on)
            // and part of the cache category in mbCheckDataPermission, so it must match those
            // column names exactly.
            return Permissions.mbCheckDataPermission(oClientInfo, sData, "Read", sUserName);
        }

        // Datenberechtigung Schreiben prüfen
        public static bool gbCheckDataPermissionUpdate(ClientInfo oClientInfo, string sData, string sUserName = "")
        {
            return Permissions.mbCheckDataPermission(oClientInfo, sData, "Update", sUserName);
        }

        // Datenberechtigung Schreiben prüfen
        public static bool gbCheckDataPermissionInsert(ClientInfo oClientInfo, string sData, string sUserName = "")
        {
            return Permissions.mbCheckDataPermission(oClientInfo, sData, "Insert", sUserName);
        }

        // Datenberechtigung Schreiben prüfen
        public static bool gbCheckDataPermissionDelete(ClientInfo oClientInfo, string sData, string sUserName = "")
        {
            return Permissions.mbCheckDataPermission(oClientInfo, sData, "Delete", sUserName);
        }

        // Feldberechtigung Lesen prüfen
        public static bool gbCheckFieldPermissionRead(ClientInfo oClientInfo, string sField, string sUserName = "")
        {
            // Empty description lets gbCheckFieldPermission use the field name when registering.
            return Permissions.gbCheckFieldPermissionRead(oClientInfo, sField, sUserName, "");
        }

        // Feldberechtigung Lesen prüfen
        public static bool gbCheckFieldPermissionRead(ClientInfo oClientInfo, string sField, string sUserName, string sPermissionDesc)
        {
            return Permissions.gbCheckFieldPermission(oClientInfo, sField, "Read", sUserName, sPermissionDesc);
        }

        // Feldberechtigung Schreiben prüfen
        public static bool gbCheckFieldPermissionUpdate(ClientInfo oClientInfo, string sField, string sUserName = "")
        {
            return Permissions.gbCheckFieldPermissionUpdate(oClientInfo, sField, sUserName, "");
        }

        // Feldberechtigung Schreiben prüfen
        public static bool gbCheckFieldPermissionUpdate(ClientInfo oClientInfo, string sField, string sUserName, string sPermissionDesc)
        {
            return Permissions.gbCheckFieldPermission(oClientInfo, sField, "Update", sUserName, sPermissionDesc);
        }

        // Programmregel-Berechtigung prüfen
        public static bool gbCheckRulePermission(ClientInfo oClientInfo, string sRule, object vntParamValue, string sUserName = "")
        {
            // Rule checks compare a caller-supplied value against stored conditions instead of
            // reading a stored verdict.
            string sUser;
            string sGroups;
            int lDivision;
            int nValueType;
            Recordset rs;
            bool bFound = false;
            wfEnumPermissions nRet;
           

            // Unlike task checks, rule results are not cached in the session.
            string sSimUser = gsGetSimUser(oClientInfo);
            if (sSimUser.bIsNotNullOrEmpty()) sUserName = sSimUser;

            // A rule that is not defined in tsSecRulePermissions is refused; unknown rules are
            // never registered.
            if (!DataMethods.gbDBExists(oClientInfo, "PermissionName", "tsSecRulePermissions", "PermissionName=" + sRule.gs2Sql())) return false;

            // Division-level Denied or Allowed decides before any condition is evaluated.
            nRet = Permissions.gnCheckCommonPermissions(oClientInfo, sUserName);
            if (nRet == wfEnumPermissions.wfPermissionDenied) return false;
            else if (nRet == wfEnumPermissions.wfPermissionAllowed)
            {
                return true;
            }

            if (sUserName.bIsNullOrEmpty()) sUser = oClientInfo.oClientProperties.sCurrentUser;
            else sUser = sUserName;

            lDivision = oClientInfo.oClientProperties.lDivisionNr;
            // ValueType picks how vntParamValue and the stored values are compared: 0 string, 1
            // integer, 2 currency.
            nValueType = DataMethods.glGetDBValue(oClientInfo, "ValueType", "tsSecRulePermissions", "PermissionName=" + sRule.gs2Sql());

            // bFound records that at least one condition exists for this user or the groups, so
            // the final answer can tell "no conditions" apart from "no condition matched".
            bFound = false;
            // Benutzer prüfen
            rs = DataMethods.grsGetDBRecordset(oClientInfo, "CompareType,CompareValue,CompareValue2", "tsSecRulePermissionUsers",
                "PermissionName=" + sRule.gs2Sql() + " AND UserName=" + sUser.gs2Sql() + " AND UserType=0 AND (DivisionNr=0 OR DivisionNr=" + lDivision + ")");
            // Conditions are OR-ed: the first row whose comparison holds grants the rule.
            while (!rs.EOF)
            {
                // Example: CompareType 1 (greater), CompareValue 100, ValueType 1, parameter 150
                // gives true and the rule is granted; parameter 50 fails and the loop moves on.
                if (Permissions.mbCheckRuleParameter(oClientInfo, nValueType, rs["Comparetype"].lValue,
                            vntParamValue, rs["CompareValue"].Value, rs["CompareValue2"].Value))
                {
                    return true;
                }
                // Set only after a failed comparison, since a match has already returned.
                bFound = true;
                rs.MoveNext();
            }

            // Group conditions are tried after the user's own ones and are also OR-ed, so a group
            // can grant a value the user's own rows did not.
            sGroups = PermissionInfos.gsGetUserGroups(oClientInfo, sUser, false, true);
            if (sGroups.bIsNotNullOrEmpty())
            {
                // Gruppen prüfen
                rs = DataMethods.grsGetDBRecordset(oClientInfo, "CompareType,CompareValue,CompareValue2", "tsSecRulePermissionUsers",
                    "PermissionName=" + sRule.gs2Sql() + " AND UserName IN(" + sGroups + ") AND UserType=-1 AND (DivisionNr=0 OR DivisionNr=" + lDivision + ")");
                while (!rs.EOF)
                {
                    if (Permissions.mbCheckRuleParameter(oClientInfo, nValueType, rs["Comparetype"].lValue,
                                vntParamValue, rs["CompareValue"].Value, rs["CompareValue2"].Value))
                    {
                        return true;
                    }
                    bFound = true;
                    rs.MoveNext();
                }
            }
            // Reached only when no condition matched.
            rs.Close();
            rs = null;

            // With no rows at all the rule is granted; with rows and no match it is refused.
            return !bFound;
        }

        // Menüberechtigung prüfen
        public static bool gbCheckMenuTreePermission(ClientInfo oClientInfo, string sDialog, string sUserName = "")
        {
            Recordset rs;
            bool bDBEdition;


            // Decides whether edition checks for the menu items use the database editions or the
            // user editions.
            bDBEdition = Permissions.mbDBEdition(sDialog);
            // Every menu entry whose command starts with the dialog string counts, so a dialog
            // reached from several menu entries is checked through each of them.
            rs = DataMethods.grsGetDBRecordset(oClientInfo, "ItemID", "tsMenuTree", "ItemCommand Like " + (sDialog + "%").gsStr2Sql(),"","",PublicEnums.wfEnumDataSources.wfDataSourceData);
            // A dialog that no menu entry opens is not restricted.
            if (rs.EOF) return true;

            // One permitted menu entry is enough to open the dialog.
            while (!rs.EOF)
            {
                if (Permissions.mbCheckMenuTreeItemPermission(oClientInfo, rs[0].sValue, sUserName, bDBEdition)) return true;
                rs.MoveNext();
            }

            return false;
            
        }

        /// <summary>
        /// Asks whether the user may write to a financial year; the year table is not
        /// division-specific and not cached.
        /// </summary>
        public static bool gbCheckYearPermissionWrite(ClientInfo oClientInfo, int lYear, string sUserName = "")
        {
            string sUser;
            string sGroups;
            Permissions.wfEnumPermissions nRet;
            int lDivision;

            string sSimUser = gsGetSimUser(oClientInfo);
            if (sSimUser.bIsNotNullOrEmpty()) sUserName = sSimUser;

            // Here a division-level ReadOnly or None both fall through to the year rows.
            nRet = Permissions.gnCheckCommonPermissions(oClientInfo, sUserName);
            if (nRet == Permissions.wfEnumPermissions.wfPermissionDenied) return false;
            else if (nRet == Permissions.wfEnumPermissions.wfPermissionAllowed)
            {
                return true;
            }

            if (sUserName.bIsNullOrEmpty()) sUser = oClientInfo.oClientProperties.sCurrentUser;
            else sUser = sUserName;

            lDivision = oClientInfo.oClientProperties.lDivisionNr;

            // Benutzer prüfen
            nRet = (Permissions.wfEnumPermissions)DataMethods.glGetDBValue(oClientInfo, "UserRight", "tsSecYearPermissionUsers",
                "FinancialYear=" + lYear + " AND UserName=" + sUser.gs2Sql() + " AND UserType=0");

            // The user row is read with a plain UserRight, not MAX, from rows matching year, user
            // name and UserType=0.
            if (nRet == Permissions.wfEnumPermissions.wfPermissionDenied) return false;

            // Group denial for the year overrides any user allowance, as in the other checks.
            sGroups = PermissionInfos.gsGetUserGroups(oClientInfo, sUser, false, true);
            if (sGroups.bIsNotNullOrEmpty())
            {
                // Gruppen prüfen auf Verbot
                if (DataMethods.gbDBExists(oClientInfo, "UserRight", "tsSecYearPermissionUsers", "FinancialYear=" + lYear
                     + " AND UserName IN(" + sGroups + ") AND UserType=-1 AND UserRight=" + (int)wfEnumPermissions.wfPermissionDenied))
                    return false;
            }

            // Order matters: user Allowed beats group ReadOnly, while user ReadOnly beats group
            // Allowed.
            if (nRet == Permissions.wfEnumPermissions.wfPermissionAllowed)
            {
                return true;
            }

            // ReadOnly blocks writing, so it returns false here.
            if (nRet == Permissions.wfEnumPermissions.wfPermissionReadOnly) return false;

            // Gruppen prüfen auf Erlaubnis
            if (sGroups.bIsNotNullOrEmpty())
            {
                // Any group allowance wins over a group ReadOnly row, because this test runs
                // first.
                if (DataMethods.gbDBExists(oClientInfo, "UserRight", "tsSecYearPermissionUsers", "FinancialYear=" + lYear
                     + " AND UserName IN(" + sGroups + ") AND UserType=-1 AND UserRight=" + (int)wfEnumPermissions.wfPermissionAllowed))
                {
                    return true;
                }
            }

            // Gruppen prüfen auf Nur-Lesen
            if (sGroups.bIsNotNullOrEmpty())
            {
                // Group ReadOnly refuses writing only when no group allowed it.
                if (DataMethods.gbDBExists(oClientInfo, "UserRight", "tsSecYearPermissionUsers", "FinancialYear=" + lYear
                     + " AND UserName IN(" + sGroups + ") AND UserType=-1 AND UserRight=" + (int)wfEnumPermissions.wfPermissionReadOnly))
                    return false;
            }
            

            // Years without any matching rows are writable; the configured default is not
            // consulted here.
            return true;
        }

        /// <summary>
        /// Unlike mnCheckCommonPermissions, this ignores the UsePermissions switch and only
        /// compares against the AdminUser property.
        /// </summary>
        public static bool gbIsAdminUser(ClientInfo oClientInfo)
        {
            string sUser;
            string sAdmin;
            string sGroups;

            string sSimUser = gsGetSimUser(oClientInfo);
            if (sSimUser.bIsNotNullOrEmpty())
                sUser = sSimUser;
            else
                sUser = oClientInfo.oClientProperties.sCurrentUser;
            // AdminUser may name either a single user or a group.
            sAdmin = DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tsSecBaseData", "PropertyName='AdminUser'");

            if (sAdmin == sUser) return true;
            sGroups = PermissionInfos.gsGetUserGroups(oClientInfo, sUser);
            // Both strings are wrapped in semicolons so only whole names match. For example,
            // groups "Sales;Admins" become ";Sales;Admins;", which contains ";Admins;", while an
            // admin name "Admin" would not match.
            if (StringFunctions.InStr(-1, ";" + sGroups + ";", ";" + sAdmin + ";", true) != 0) return true;
            return false;
        }

        // Trennung-Berechtigung ListView Drucken verwenden
        public static bool gbUseListViewPrintPermissions(ClientInfo oClientInfo)
        {
            string sUse;

            // An empty cache value means not yet loaded. Once loaded it is "0" or "-1", so the
            // database is read at most once per session for each switch.
            sUse = oClientInfo.oSessionCache.gsGetValue("Permissions", "Permissions", "Use", "");
            if (sUse.bIsNullOrEmpty())
            {
                // Only a stored 0 turns the switch off; any other value counts as on.
                if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tsSecBaseData", "PropertyName='UsePermissions'") == 0) sUse = "0";
                else sUse = "-1";

                oClientInfo.oSessionCache.gbSetValue("Permissions", "Permissions", "Use", sUse);
            }

            // With permissions off globally, the specific switch is not even read.
            if (sUse == "0") return false;

            sUse = oClientInfo.oSessionCache.gsGetValue("Permissions", "ListViewPrintPermissions", "Use", "");
            if (sUse.bIsNullOrEmpty())
            {
                if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tsSecBaseData", "PropertyName='UseListViewPrintPermissions'") == 0) sUse = "0";
                else sUse = "-1";

                oClientInfo.oSessionCache.gbSetValue("Permissions", "ListViewPrintPermissions", "Use", sUse);
            }

            // Same load-and-cache pattern as the global switch, under its own cache key.
            if (sUse == "0") return false;

            return true;
        }

        /// <summary>
        /// Same two-switch pattern as gbUseListViewPrintPermissions, with the sales-order switch as
        /// the second one.
        /// </summary>
        public static bool gbUseSalesOrderPermissions(ClientInfo oClientInfo)
        {
            string sUse;

            sUse = oClientInfo.oSessionCache.gsGetValue("Permissions", "Permissions", "Use", "");
            if (sUse.bIsNullOrEmpty())
            {
                if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tsSecBaseData", "PropertyName='UsePermissions'") == 0) sUse = "0";
                else sUse = "-1";

                oClientInfo.oSessionCache.gbSetValue("Permissions", "Permissions", "Use", sUse);
            }

            if (sUse == "0") return false;

            sUse = oClientInfo.oSessionCache.gsGetValue("Permissions", "SalesOrderPermissions", "Use", "");
            if (sUse.bIsNullOrEmpty())
            {
                if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tsSecBaseData", "PropertyName='UseSalesOrderPermissions'") == 0) sUse = "0";
                else sUse = "-1";

                oClientInfo.oSessionCache.gbSetValue("Permissions", "SalesOrderPermissions", "Use", sUse);
            }

            if (sUse == "0") return false;

            return true;
        }

        /// <summary>
        /// Same two-switch pattern, with the base-register switch as the second one.
        /// </summary>
        public static bool gbUseBaseRegisterPermissions(ClientInfo oClientInfo)
        {
            string sUse;

            sUse = oClientInfo.oSessionCache.gsGetValue("Permissions", "Permissions", "Use", "");
            if (sUse.bIsNullOrEmpty())
            {
                if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tsSecBaseData", "PropertyName='UsePermissions'") == 0) sUse = "0";
                else sUse = "-1";

                oClientInfo.oSessionCache.gbSetValue("Permissions", "Permissions", "Use", sUse);
            }

            if (sUse == "0") return false;

            sUse = oClientInfo.oSessionCache.gsGetValue("Permissions", "BaseRegisterPermissions", "Use", "");
            if (sUse.bIsNullOrEmpty())
            {
                if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tsSecBaseData", "PropertyName='UseBaseRegisterPermissions'") == 0) sUse = "0";
                else sUse = "-1";

                oClientInfo.oSessionCache.gbSetValue("Permissions", "BaseRegisterPermissions", "Use", sUse);
            }

            if (sUse == "0") return false;

            return true;
        }

        /// <summary>
        /// Keeps only the entries of a semicolon list whose prefixed task permission is granted,
        /// and writes the filtered lists back through the ref parameters. sDesc is expected to line
        /// up position by position with sData.
        /// </summary>
        public static bool gbFilterTaskPermissions(ClientInfo oClientInfo, ref string sData, ref string sDesc, string sPermissionPrefix, string sPermissionDescPrefix)
        {
            string[] sDatas;
            string[] sDescs;
            string sRetData="";
            string sRetDesc="";
            int i;
            int iLen;
            string sItem;

            // The descriptions are indexed with the same i as the data items.
            sDatas = StringFunctions.Split(sData, ";");
            sDescs = StringFunctions.Split(sDesc, ";");
            iLen = BasicFunctions.UBound(sDatas);
            // Visits indices 0 through iLen, each checked as a separate task permission, which may
            // also register it.
            for (i = 0; i <= iLen; i++)
            {
                sItem = sDatas[i];
                // Each item is checked for the current or simulated user, with a description built
                // from the prefix and its matching description entry.
                if (sItem.bIsNotNullOrEmpty())
                {
                    if (gbCheckTaskPermission(oClientInfo, sPermissionPrefix + sItem, "", sPermissionDescPrefix + sDescs[i]))
                    {
                        sRetData += sItem + ";";
                        sRetDesc += sDescs[i] + ";";
                    }
                }
                else
                {
                    // Empty items are kept as empty positions, so the separators between groups of
                    // items survive filtering.
                    sRetData += ";";
                    sRetDesc += ";";
                }
            }
            // Drops the final separator. Example: "A;;B" with A allowed and B denied builds "A;;",
            // which becomes "A;".
            sData = sRetData.Left(sRetData.Len() - 1);
            sDesc = sRetDesc.Left(sRetDesc.Len() - 1);

            // The return value carries no information; the result is in the ref parameters.
            return true;
        }

        #endregion

        #region private

        /// <summary>
        /// Division-level verdict. Precedence: permissions switched off or admin means allowed;
        /// then denial, ReadOnly, allowance, each user row before group rows; otherwise None.
        /// </summary>
        private static wfEnumPermissions mnCheckCommonPermissions(ClientInfo oClientInfo, string sUser, string sGroups, int lDivision)
        {
            string sWhere = "";
            wfEnumPermissions nRet;
            string sAdmin;
            
            // Repeated here because it is also reached through the group string computed by the
            // caller.
            string sSimUser = gsGetSimUser(oClientInfo);
            if (sSimUser.bIsNotNullOrEmpty()) sUser = sSimUser;



            // With UsePermissions set to 0, everyone is allowed everything, and the specific
            // tables are never read.
            if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tsSecBaseData", "PropertyName='UsePermissions'") == 0)
            {
                return wfEnumPermissions.wfPermissionAllowed;
            }

            // Admin-Benutzer?
            sAdmin = DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tsSecBaseData", "PropertyName='AdminUser'");
            // A user whose name equals AdminUser is allowed before any denial row is looked at.
            // The next test does the same for a group of that name, using the semicolon match
            // explained in gbIsAdminUser.
            if (sAdmin == sUser)
            {            
                return wfEnumPermissions.wfPermissionAllowed;
            }

            // Admin-Gruppe?
            if (StringFunctions.InStr(-1, ";" + sGroups + ";", ";" + sAdmin + ";", true) != 0)
            {
                return wfEnumPermissions.wfPermissionAllowed;
            }

            // Benutzer prüfen
            nRet = (wfEnumPermissions)DataMethods.glGetDBValue(oClientInfo, "UserRight", "tsSecDivisionPermissionUsers",
                "DivisionNr=" + lDivision + " AND UserName=" + sUser.gs2Sql() + " AND UserType=0");
            // A user denial for the division ends the check; a user Allowed is held back until
            // group denials and ReadOnly have been checked.
            if (nRet == wfEnumPermissions.wfPermissionDenied)
            {
                return wfEnumPermissions.wfPermissionDenied;
            }

            // Gruppen prüfen
            if (sGroups.bIsNotNullOrEmpty()) sWhere = PermissionInfos.gsGroupsSQLFormat(sGroups);
            // sWhere stays empty when the user has no groups, which skips every group query below.
            if (sWhere.bIsNotNullOrEmpty())
            {
                // Verbot?
                if (DataMethods.gbDBExists(oClientInfo, "UserRight", "tsSecDivisionPermissionUsers",
                     "DivisionNr=" + lDivision + " AND UserName IN (" + sWhere + ") AND UserType=-1 AND UserRight=" + (int)wfEnumPermissions.wfPermissionDenied))
                {
                    return wfEnumPermissions.wfPermissionDenied;
                }
            }

            // User ReadOnly beats any group Allowed, but not a group denial.
            if (nRet == wfEnumPermissions.wfPermissionReadOnly)
            {
                return wfEnumPermissions.wfPermissionReadOnly;
            }

            // Gruppen prüfen
            if (sWhere.bIsNotNullOrEmpty())
            {
                // Nur-Lesen
                if (DataMethods.gbDBExists(oClientInfo, "UserRight", "tsSecDivisionPermissionUsers",
                        "DivisionNr=" + lDivision + " AND UserName IN (" + sWhere + ") AND UserType=-1 AND UserRight=" + (int)wfEnumPermissions.wfPermissionReadOnly))
                {
                    return wfEnumPermissions.wfPermissionReadOnly;
                }
            }

            // User Allowed is only reached when no group denies or limits to ReadOnly.
            if (nRet == wfEnumPermissions.wfPermissionAllowed)
            {
                return wfEnumPermissions.wfPermissionAllowed;
            }

            // Gruppen prüfen
            if (sWhere.bIsNotNullOrEmpty())
            {
                // Erlaubnis?
                if (DataMethods.gbDBExists(oClientInfo, "UserRight", "tsSecDivisionPermissionUsers",
                        "DivisionNr=" + lDivision + " AND UserName IN (" + sWhere + ") AND UserType=-1 AND UserRight=" + (int)wfEnumPermissions.wfPermissionAllowed))
                {
                    return wfEnumPermissions.wfPermissionAllowed;
                }
            }
            // None lets each specific check decide with its own tables.
            return wfEnumPermissions.wfPermissionNone;
        }


        /// <summary>
        /// Shared engine for the four data access checks. sAccess picks the UserRight column and
        /// the cache category, so Read and Update answers for the same data are cached separately.
        /// </summary>
        public static bool mbCheckDataPermission(ClientInfo oClientInfo, string sData, string sAccess, string sUserName = "")
        {
            string sUser;
            string sGroups;
            string sSQL;
            Permissions.wfEnumPermissions nRet;
            int lDivision;

            string sSimUser = gsGetSimUser(oClientInfo);
            if (sSimUser.bIsNotNullOrEmpty()) sUserName = sSimUser;

            // An empty data name is checked as the generic "BaseEdit_*" permission.
            if (sData.bIsNullOrEmpty()) sData = "BaseEdit_*";

            // Every outcome below is cached here, 0 for false and -1 for true, keyed by data name
            // and the user name as passed.
            if (oClientInfo.oSessionCache.gbExistsValue("SysCheckDataPermission_" + sAccess, sData, sUserName))
            {
                return oClientInfo.oSessionCache.glGetValue("SysCheckDataPermission_" + sAccess, sData, sUserName, 0).gbCBool();
            }


            // Unknown data names are registered with the name also used as the description; insert
            // errors are ignored.
            if (!DataMethods.gbDBExists(oClientInfo, "PermissionName", "tsSecDataPermissions", "PermissionName=" + sData.gs2Sql()))
            {
                sSQL = "INSERT INTO tsSecDataPermissions(PermissionName,PermissionTree,PermissionDesc) VALUES(" + sData.gs2Sql()
                    + ",'<neu>'," + sData.gs2Sql() + ")";
                try
                {
                    DataMethods2.glDBExecute(oClientInfo, sSQL);
                }
                catch (Exception)
                {
                }
            }




            nRet = Permissions.gnCheckCommonPermissions(oClientInfo, sUserName);
            // A division-level ReadOnly still allows "Read" but refuses Update, Insert and Delete.
            // For "Read" it falls through to the data rows.
            if (nRet == Permissions.wfEnumPermissions.wfPermissionDenied)
            {
                oClientInfo.oSessionCache.gbSetValue("SysCheckDataPermission_" + sAccess, sData, sUserName, 0);
                return false;
            }
            else if (nRet == Permissions.wfEnumPermissions.wfPermissionReadOnly && sAccess != "Read")
            {
                oClientInfo.oSessionCache.gbSetValue("SysCheckDataPermission_" + sAccess, sData, sUserName, 0);
                return false;
            }
            else if (nRet == Permissions.wfEnumPermissions.wfPermissionAllowed)
            {
                oClientInfo.oSessionCache.gbSetValue("SysCheckDataPermission_" + sAccess, sData, sUserName, -1);
                return true;
            }

            // Resolves an empty name to the logged-in user for the queries only; the cache key
            // keeps the name as passed.
            if (sUserName.bIsNullOrEmpty()) sUser = oClientInfo.oClientProperties.sCurrentUser;
            else sUser = sUserName;

            lDivision = oClientInfo.oClientProperties.lDivisionNr;

            // Benutzer prüfen
            nRet = (Permissions.wfEnumPermissions)DataMethods.glGetDBValue(oClientInfo, "MAX(UserRight" + sAccess + ")", "tsSecDataPermissionUsers",
                "PermissionName=" + sData.gs2Sql() + " AND UserName=" + sUser.gs2Sql() + " AND UserType=0 AND (DivisionNr=0 OR DivisionNr=" + lDivision + ")");

            // As in the task check, MAX favours ReadOnly over Denied over Allowed within the
            // user's rows for this access column.
            if (nRet == Permissions.wfEnumPermissions.wfPermissionDenied)
            {
                oClientInfo.oSessionCache.gbSetValue("SysCheckDataPermission_" + sAccess, sData, sUserName, 0);
                return false;
            }

            // The group string is pasted into IN(...), so it is requested in SQL form.
            sGroups = PermissionInfos.gsGetUserGroups(oClientInfo, sUser, false, true);
            if (sGroups.bIsNotNullOrEmpty())
            {
                // Gruppen prüfen auf Verbot
                if (DataMethods.gbDBExists(oClientInfo, "UserRight" + sAccess, "tsSecDataPermissionUsers", "PermissionName=" + sData.gs2Sql()
                     + " AND UserName IN(" + sGroups + ") AND UserType=-1 AND (DivisionNr=0 OR DivisionNr=" + lDivision + ") AND UserRight" + sAccess + "=" + (int)wfEnumPermissions.wfPermissionDenied))
                {
                    oClientInfo.oSessionCache.gbSetValue("SysCheckDataPermission_" + sAccess, sData, sUserName, 0);
                    return false;
                }
            }
            // User Allowed counts only after no group denied this access.
            if (nRet == Permissions.wfEnumPermissions.wfPermissionAllowed)
            {
                oClientInfo.oSessionCache.gbSetValue("SysCheckDataPermission_" + sAccess, sData, sUserName, -1);
                return true;
            }

            // Gruppen prüfen auf Erlaubnis
            if (sGroups.bIsNotNullOrEmpty())
            {
                // One group row allowing this access is enough.
                if (DataMethods.gbDBExists(oClientInfo, "UserRight" + sAccess, "tsSecDataPermissionUsers",
                        "PermissionName=" + sData.gs2Sql() + " AND UserName IN(" + sGroups + ") AND UserType=-1 AND (DivisionNr=0 OR DivisionNr=" + lDivision + ") AND UserRight" + sAccess + "=" + (int)wfEnumPermissions.wfPermissionAllowed))
                {
                    oClientInfo.oSessionCache.gbSetValue("SysCheckDataPermission_" + sAccess, sData, sUserName, -1); 
                    return true;
                }
            }

            // The default is always consulted here; there is no flag to skip it.
            bool bDefault = Permissions.mbCheckDefaultPermission(oClientInfo);

            oClientInfo.oSessionCache.gbSetValue("SysCheckDataPermission_" + sAccess, sData, sUserName, bDefault.glCInt());
            return bDefault;
        }

        /// <summary>
        /// Convenience overload that registers new fields with their own name as description.
        /// </summary>
        public static bool mbCheckFieldPermission(ClientInfo oClientInfo, string sField, string sAccess, string sUserName = "")
        {
            return Permissions.gbCheckFieldPermission(oClientInfo, sField, sAccess, sUserName, "");
        }

        /// <summary>
        /// Same decision order as mbCheckDataPermission, but results are not cached and every call
        /// queries the database.
        /// </summary>
        public static bool gbCheckFieldPermission(ClientInfo oClientInfo, string sField, string sAccess, string sUserName, string sPermissionDesc)
        {
            string sUser;
            string sGroups;
            string sSQL;
            Permissions.wfEnumPermissions nRet;
            int lDivision;

            string sSimUser = gsGetSimUser(oClientInfo);
            if (sSimUser.bIsNotNullOrEmpty()) sUserName = sSimUser;
            

            // Unknown fields are registered with sPermissionDesc, or the field name when that is
            // empty. This insert has no try block, so a database error here reaches the caller.
            if (!DataMethods.gbDBExists(oClientInfo, "PermissionName", "tsSecFieldPermissions", "PermissionName=" + sField.gs2Sql()))
            {
                if (sPermissionDesc.bIsNullOrEmpty()) sPermissionDesc = sField;

                sSQL = "INSERT INTO tsSecFieldPermissions(PermissionName,PermissionTree,PermissionDesc) VALUES(" + sField.gs2Sql()
                    + ",'<neu>'," + sPermissionDesc.gs2Sql() + ")";
                // No NOT EXISTS guard here, unlike task registration.
                DataMethods2.glDBExecute(oClientInfo, sSQL);
            }



            // A division-level ReadOnly blocks every access other than "Read".
            nRet = Permissions.gnCheckCommonPermissions(oClientInfo, sUserName);
            if (nRet == Permissions.wfEnumPermissions.wfPermissionDenied) return false;
            else if (nRet == Permissions.wfEnumPermissions.wfPermissionReadOnly && sAccess != "Read") return false;
            else if (nRet == Permissions.wfEnumPermissions.wfPermissionAllowed) return true;

            if (sUserName.bIsNullOrEmpty()) sUser = oClientInfo.oClientProperties.sCurrentUser;
            else sUser = sUserName;

            lDivision = oClientInfo.oClientProperties.lDivisionNr;

            // Benutzer prüfen
            nRet = (Permissions.wfEnumPermissions)DataMethods.glGetDBValue(oClientInfo, 
                                        "MAX(UserRight" + sAccess + ")", 
                                        "tsSecFieldPermissionUsers",
                                        "PermissionName=" + sField.gs2Sql() + " AND UserName=" + sUser.gs2Sql() + " AND UserType=0 AND (DivisionNr=0 OR DivisionNr=" + lDivision + ")");
            // Denied is the highest user row below ReadOnly; ReadOnly itself falls through to the
            // group checks.
            if (nRet == Permissions.wfEnumPermissions.wfPermissionDenied) return false;


            sGroups = PermissionInfos.gsGetUserGroups(oClientInfo, sUser, false, true);
            if (sGroups.bIsNotNullOrEmpty())
            {
                // Gruppen prüfen auf Verbot
                if (DataMethods.gbDBExists(oClientInfo, 
                       "UserRight" + sAccess, 
                       "tsSecFieldPermissionUsers", "PermissionName=" + sField.gs2Sql()
                     + " AND UserName IN(" + sGroups + ") AND UserType=-1 AND (DivisionNr=0 OR DivisionNr=" + lDivision + ") AND UserRight" + sAccess + "=" + (int)wfEnumPermissions.wfPermissionDenied))
                    return false;
            }
            
            // User allowance is honoured only after group denials were ruled out.
            if (nRet == Permissions.wfEnumPermissions.wfPermissionAllowed) return true;
            

            // Gruppen prüfen auf Erlaubnis
            if (sGroups.bIsNotNullOrEmpty())
            {
                if (DataMethods.gbDBExists(oClientInfo, "UserRight" + sAccess, "tsSecFieldPermissionUsers",
                        "PermissionName=" + sField.gs2Sql() + " AND UserName IN(" + sGroups + ") AND UserType=-1 AND (DivisionNr=0 OR DivisionNr=" + lDivision + ") AND UserRight" + sAccess + "=" + (int)wfEnumPermissions.wfPermissionAllowed))
                    return true;
            }


            // Falls back to the DefaultAllowed setting when no row decided.
            return Permissions.mbCheckDefaultPermission(oClientInfo);
        }

        /// <summary>
        /// Public entry to the default-permission setting.
        /// </summary>
        public static bool gbCheckDefaultPermission(ClientInfo oClientInfo)
        {
            return Permissions.mbCheckDefaultPermission(oClientInfo);
        }

        /// <summary>
        /// Reads the DefaultAllowed switch once per session and keeps it as "0" or "-1" in the
        /// session cache.
        /// </summary>
        private static bool mbCheckDefaultPermission(ClientInfo oClientInfo)
        {
            string sDefault;

            // An empty string means not loaded yet, which is why the cached values are never
            // empty.
            sDefault = oClientInfo.oSessionCache.gsGetValue("Permissions", "Settings", "Default", "");
            if (sDefault.bIsNullOrEmpty())
            {
                // A stored 0 means deny by default; any other value means allow.
                if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tsSecBaseData", "PropertyName='DefaultAllowed'") == 0) sDefault = "0";
                else sDefault = "-1";

                oClientInfo.oSessionCache.gbSetValue("Permissions", "Settings", "Default", sDefault);
            }

            // Only the exact cached string "-1" counts as allowed.
            return sDefault == "-1";
        }

        /// <summary>
        /// Evaluates one stored condition. Any unknown value type or compare type leaves bReturn
        /// false, so the condition does not match.
        /// </summary>
        private static bool mbCheckRuleParameter(ClientInfo oClientInfo, int nValueType, int nCompareType, object vntValue, object vntCmpValue, object vntCmpValue2)
        {
            string sValue, sCmpValue, sCmpValue2;
            int lValue, lCmpValue, lCmpValue2;
            decimal dValue, dCmpValue, dCmpValue2;
            bool bReturn = false;
            
            // nValueType comes from the rule's ValueType column: 0 string, 1 integer, 2 currency.
            switch (nValueType)
            {
                case 0:
                    // String
                    sValue = vntValue.gsCStr();
                    sCmpValue = vntCmpValue.gsCStr();
                    sCmpValue2 = vntCmpValue2.gsCStr();
                    switch (nCompareType)
                    {
                        // Equality and inequality use ordinal string comparison, while the
                        // ordering cases below use string.Compare, which compares by current
                        // culture.
                        case (int)wfEnumCompareTypes.wfCompareEqual:
                            bReturn = (sValue == sCmpValue);
                            break;
                        case (int)wfEnumCompareTypes.wfCompareGreater:
                            // Example: sValue "b" against "a" gives a positive result, so Greater
                            // holds.
                            bReturn = (string.Compare(sValue, sCmpValue) > 0);
                            break;
                        case (int)wfEnumCompareTypes.wfCompareLess:
                            bReturn = (string.Compare(sValue, sCmpValue) < 0);
                            break;
                        case (int)wfEnumCompareTypes.wfCompareGreaterEQ:
                            bReturn = (string.Compare(sValue, sCmpValue) >= 0);
                            break;
                        case (int)wfEnumCompareTypes.wfCompareLessEQ:
                            bReturn = (string.Compare(sValue, sCmpValue) <= 0);
                            break;
                        case (int)wfEnumCompareTypes.wfCompareNotEqual:
                            bReturn = (sValue != sCmpValue);
                            break;
                        case (int)wfEnumCompareTypes.wfCompareBetween:
                            // Between excludes both ends: the value must be strictly above
                            // CompareValue and strictly below CompareValue2.
                            bReturn = (string.Compare(sValue, sCmpValue) > 0 && string.Compare(sValue, sCmpValue2) < 0);
                            break;
                    }
                    break;
                case 1:
                    // Integer
                    lValue = vntValue.glCInt();
                    lCmpValue = vntCmpValue.glCInt();
                    lCmpValue2 = vntCmpValue2.glCInt();
                    switch (nCompareType)
                    {
                        case (int)wfEnumCompareTypes.wfCompareEqual:
                            bReturn = (lValue == lCmpValue);
                            break;
                        case (int)wfEnumCompareTypes.wfCompareGreater:
                            bReturn = (lValue > lCmpValue);
                            break;
                        case (int)wfEnumCompareTypes.wfCompareLess:
                            bReturn = (lValue < lCmpValue);
                            break;
                        case (int)wfEnumCompareTypes.wfCompareGreaterEQ:
                            bReturn = (lValue >= lCmpValue);
                            break;
                        case (int)wfEnumCompareTypes.wfCompareLessEQ:
                            bReturn = (lValue <= lCmpValue);
                            break;
                        case (int)wfEnumCompareTypes.wfCompareNotEqual:
                            bReturn = !(lValue == lCmpValue);
                            break;
                        case (int)wfEnumCompareTypes.wfCompareBetween:
                            // Example: bounds 10 and 20 accept 15 but reject 10 and 20.
                            bReturn = (lValue > lCmpValue && lValue < lCmpValue2);
                            break;
                    }
                    break;
                case 2:
                    // Currency
                    dValue = vntValue.gcCCur();
                    dCmpValue = vntCmpValue.gcCCur();
                    dCmpValue2 = vntCmpValue2.gcCCur();
                    switch (nCompareType)
                    {
                        case (int)wfEnumCompareTypes.wfCompareEqual:
                            bReturn = (dValue == dCmpValue);
                            break;
                        case (int)wfEnumCompareTypes.wfCompareGreater:
                            bReturn = (dValue > dCmpValue);
                            break;
                        case (int)wfEnumCompareTypes.wfCompareLess:
                            bReturn = (dValue < dCmpValue);
                            break;
                        case (int)wfEnumCompareTypes.wfCompareGreaterEQ:
                            bReturn = (dValue >= dCmpValue);
                            break;
                        case (int)wfEnumCompareTypes.wfCompareLessEQ:
                            bReturn = (dValue <= dCmpValue);
                            break;
                        case (int)wfEnumCompareTypes.wfCompareNotEqual:
                            bReturn = (dValue != dCmpValue);
                            break;
                        case (int)wfEnumCompareTypes.wfCompareBetween:
                            bReturn = (dValue > dCmpValue && dValue < dCmpValue2);
                            break;
                    }
                    break;
            }

            // Reached with false for any comparison that did not hold or was not recognised.
            return bReturn;
        }

        #endregion

        /// <summary>
        /// Public entry for checking a single menu item by its ItemID.
        /// </summary>
        public static bool gbCheckMenuTreeItemPermission(ClientInfo oClientInfo, string sItem, string sUserName, bool bDBEdition)
        {
            return Permissions.mbCheckMenuTreeItemPermission(oClientInfo, sItem, sUserName, bDBEdition);
        }

        /// <summary>
        /// A menu item is visible only if every ancestor is, its Workplace_ task is granted, and
        /// its edition settings fit.
        /// </summary>
        private static bool mbCheckMenuTreeItemPermission(ClientInfo oClientInfo, string sItem, string sUserName, bool bDBEdition)
        {
            string sParent;
            string sEdition;
            string sNotEdition="";
            bool bRet;
            bool bKaufmann;


            // The bKaufmann result decides which edition column is read below.
            bKaufmann = EditionTools.bKaufmann(oClientInfo);


            // This item is hidden until tdWebShop holds at least one row.
            if (sItem == "ECommmerce_Configure_Shop")
            {
                if (!DataMethods.gbDBExists(oClientInfo, "WebShopID", "tdWebShop", "")) return false;
            }


            // The resolved name is passed into the recursion, so parents are checked for the same
            // user.
            string sSimUser = gsGetSimUser(oClientInfo);
            if (sSimUser.bIsNotNullOrEmpty()) sUserName = sSimUser;

            // Eltern prüfen
            sParent = DataMethods.gsGetDBValue(oClientInfo, "ItemParent", "tsMenuTree", "ItemID=" + sItem.gsStr2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Recursion goes up through ItemParent until an item with no parent; one refused
            // ancestor refuses the item.
            if (sParent.bIsNotNullOrEmpty())
            {
                if (!mbCheckMenuTreeItemPermission(oClientInfo, sParent, sUserName, bDBEdition)) return false;
            }

            // Task prüfen
            bRet = Permissions.gbCheckTaskPermission(oClientInfo, "Workplace_" + sItem, sUserName);
            // Task permissions are named "Workplace_" plus the item ID and are registered
            // automatically by gbCheckTaskPermission.
            if (bRet)
            {
                // In this mode only EditionGO is read and sNotEdition stays empty, so no exclusion
                // is applied.
                if (bKaufmann)
                {
                    sEdition = DataMethods.gsGetDBValue(oClientInfo, "EditionGO", "tsMenuTree", "ItemID=" + sItem.gsStr2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // An item without an EditionGO value is hidden in this mode.
                    if (sEdition.bIsNullOrEmpty()) return false;
                }
                else
                {
                    // NotEdition lists editions in which the item is hidden, even though Edition
                    // allows it.
                    sEdition = DataMethods.gsGetDBValue(oClientInfo, "Edition", "tsMenuTree", "ItemID=" + sItem.gsStr2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    sNotEdition = DataMethods.gsGetDBValue(oClientInfo, "NotEdition", "tsMenuTree", "ItemID=" + sItem.gsStr2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                }
                // bDBEdition comes from mbDBEdition for the dialog; single-item callers pass it
                // directly.
                if (bDBEdition)
                {
                    // Nur prüfen bei DB-Editionen
                    bRet = Editions.gbCheckDBEditions(oClientInfo, sEdition);
                    if (bRet)
                    {
                        // An empty NotEdition or "*" means no exclusion; otherwise any matching
                        // edition hides the item.
                        if (sNotEdition.bIsNotNullOrEmpty() && sNotEdition != "*")
                            bRet = !Editions.gbCheckDBEditions(oClientInfo, sNotEdition);
                    }
                }
                else
                {
                    // Same Edition/NotEdition logic, checked against the user editions instead.
                    bRet = Editions.gbCheckUserEditions(oClientInfo, sEdition);
                    if (bRet)
                    {
                        if (sNotEdition.bIsNotNullOrEmpty() && sNotEdition != "*")
                            bRet = !Editions.gbCheckUserEditions(oClientInfo, sNotEdition);
                    }
                }
            }

            return bRet;
        }


        /// <summary>
        /// True only for the base edit page opened with the BaseWebShopProducts edit name, matched
        /// case-insensitively.
        /// </summary>
        private static bool mbDBEdition(string sDialog)
        {
            string sMain;

            // Lowercased so the lowercase literals below match however the dialog string is
            // written.
            sMain = sDialog.LCase();
            // InStr returns 0 when the text is not found.
            if (StringFunctions.InStr(-1, sMain, "base/baseeditmain.asp", true) == 0) return false;
            // Example: "Base/BaseEditMain.asp?EditName=BaseWebShopProducts" lowercases to contain
            // both parts, so it returns true.
            if (StringFunctions.InStr(-1, sMain, "?editname=basewebshopproducts", true) != 0) return true;
            return false;
        }


        /// <summary>
        /// Returns the name of the user being simulated, or empty when none is. Every check in this
        /// class calls it first.
        /// </summary>
        public static string gsGetSimUser(ClientInfo oClientInfo)
        {
            string sUser;

            // The session cache holds the looked-up name, or "$" to record that a lookup found
            // none.
            sUser = oClientInfo.oSessionCache.gsGetValue("Permissions", "Sim", "User", "");
            // "$" stands for "looked up, no simulated user", because an empty cache value means
            // not looked up yet.
            if (sUser == "$") return "";
            if (sUser.bIsNotNullOrEmpty()) return sUser;

            // Read from the client value PermissionSimUser only on the first call in a session.
            sUser = ClientValues.gsGetClientValue(oClientInfo, "PermissionSimUser");
            // The result is cached either way, so a change to the client value is not seen until
            // the cache entry is replaced.
            if (sUser.bIsNullOrEmpty()) oClientInfo.oSessionCache.gbSetValue("Permissions", "Sim", "User", "$");
            else oClientInfo.oSessionCache.gbSetValue("Permissions", "Sim", "User", sUser);
            return sUser;
        }
    }
}
