/*
 * Evaluates edition flag strings against the edition of the user, the database or the application.
 * Flags are comma-separated tokens made of a three-letter code followed by a bit number. Each
 * public gb method picks the edition string to compare, treats empty or "*" flags as unrestricted,
 * and hands off to mbCheckEdition. mbCheckEdition resolves named editions, gives SAM, ASP, MOD and
 * SAA tokens special handling, and otherwise ANDs bit numbers. The database edition and country
 * results are kept in the session cache, and user edition reads go through the global-cache
 * database lookup. gbCheckCountry separately matches a semicolon list against the configured
 * system country.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.License;
using dorrador.Sys.Tools;
using static dorrador.Sys.Data.PublicEnums;
using DataMethods = dorrador.Sys.Data.DataMethods;

namespace dorrador.Sys.Permissions
{
    public class Editions
    {
        /// <summary>
        /// A simulated user takes precedence over the current user. If that user has no UserType=0
        /// edition row, the lookup follows the MasterUser link. It reads the MasterUser of the row
        /// whose initials match, then the initials of the user with that name, and uses that user's
        /// edition. Any empty step returns "".
        /// </summary>
        public static string gsGetUserEdition(ClientInfo oClientInfo)
        {
            string sEdition;
            string sUser;
            string sSimUser = Permissions.gsGetSimUser(oClientInfo);
            if (string.IsNullOrEmpty(sSimUser)) sUser = oClientInfo.oClientProperties.sCurrentUser; else sUser = sSimUser;
            if (string.IsNullOrEmpty(sUser)) return "";
            sEdition = DataMethods.gsGetDBValueGlobalCache(oClientInfo, "Edition", "tsUserEditions", "UserName=" + sUser.gs2Sql() + " AND UserType=0", "", wfEnumDataSources.wfDataSourceData);
            if (string.IsNullOrEmpty(sEdition))
            {
                sUser = DataMethods.gsGetDBValueGlobalCache(oClientInfo, "MasterUser", "tsUsers", "UserInitials=" + sUser.gs2Sql(), "", wfEnumDataSources.wfDataSourceData);
                if (string.IsNullOrEmpty(sUser)) return "";
                sUser = DataMethods.gsGetDBValueGlobalCache(oClientInfo, "UserInitials", "tsUsers", "UserName=" + sUser.gs2Sql(), "", wfEnumDataSources.wfDataSourceData);
                if (string.IsNullOrEmpty(sUser)) return "";
                sEdition = DataMethods.gsGetDBValueGlobalCache(oClientInfo, "Edition", "tsUserEditions", "UserName=" + sUser.gs2Sql() + " AND UserType=0", "", wfEnumDataSources.wfDataSourceData);
            }
            return sEdition;
        }

        /// <summary>
        /// A "$DB$" prefix switches to the database edition; Mid from position 5 strips the
        /// four-character prefix.
        /// </summary>
        public static bool gbCheckUserEditions(ClientInfo oClientInfo, string sEditionFlags)
        {
            if (string.IsNullOrEmpty(sEditionFlags) || sEditionFlags == "*")
            {
                return true;
            }
            else if (StringFunctions.Left(sEditionFlags, 4) == "$DB$")
            {
                sEditionFlags = StringFunctions.Mid(sEditionFlags, 5);
                return gbCheckDBEditions(oClientInfo, sEditionFlags);
            }
            else
            {
                string sUserEdition;
                string sSimUser = Permissions.gsGetSimUser(oClientInfo);
                if (sSimUser.bIsNotNullOrEmpty())
                {
                    // The simulated user is removed from the client value and the session cache
                    // while the simulation menu permission is checked. The user is written back
                    // only when that permission is granted; otherwise the check runs with an empty
                    // user name.
                    ClientValues.gbSetClientValue(oClientInfo, "PermissionSimUser", "");
                    oClientInfo.oSessionCache.gbClearValue("Permissions", "Sim", "User");
                    if (!Permissions.gbCheckMenuTreePermission(oClientInfo, "system/permissions/Simulation/SimulationMain", ""))
                    {
                        sSimUser = "";
                    }
                    else
                    {
                        ClientValues.gbSetClientValue(oClientInfo, "PermissionSimUser", sSimUser);
                        oClientInfo.oSessionCache.gbClearValue("Permissions", "Sim", "User");
                    }
                    return gbCheckExtUserEditions(oClientInfo, sEditionFlags, sSimUser);
                }
                // Without a simulated user, the comparison uses the edition flags held in the
                // client properties rather than a database lookup.
                sUserEdition = oClientInfo.oClientProperties.sEditionFlags;
                return mbCheckEdition(oClientInfo, sEditionFlags, sUserEdition);
            }
        }

        public static bool gbCheckExtUserEditions(ClientInfo oClientInfo, string sEditionFlags, string sUserName)
        {
            if (string.IsNullOrEmpty(sEditionFlags) || sEditionFlags == "*")
            {
                return true;
            }
            else
            {
                string sUserEdition = DataMethods.gsGetDBValueGlobalCache(oClientInfo, "Edition", "tsUserEditions", "UserName=" + sUserName.gs2Sql(), "", wfEnumDataSources.wfDataSourceData);
                // Both tests must pass: the flags must match the database edition and also the
                // named user's edition.
                return gbCheckDBEditions(oClientInfo, sEditionFlags) && mbCheckEdition(oClientInfo, sEditionFlags, sUserEdition);
            }
        }
        
        public static bool gbCheckAppEditions(ClientInfo oClientInfo, string sEditionFlags)
        {
            if (string.IsNullOrEmpty(sEditionFlags) || sEditionFlags == "*")
            {
                return true;
            }
            else
            {
                string sUserEdition;
                // The application edition comes from the license for the application name and the
                // current database.
                sUserEdition = License.License.gsGetAppEdition(oClientInfo.sAppName, oClientInfo.oClientProperties.get_sCurrentDatabase());
                return mbCheckEdition(oClientInfo, sEditionFlags, sUserEdition);
            }
        }

        public static bool gbCheckDBEditions(ClientInfo oClientInfo, string sEditionFlags)
        {
            if (StringFunctions.Left(sEditionFlags, 4) == "$DB$") sEditionFlags = StringFunctions.Mid(sEditionFlags, 5);
            if (string.IsNullOrEmpty(sEditionFlags) || sEditionFlags == "*")
            {
                return true;
            }
            else
            {
                string sUserEdition;
                SessionCache oCache = oClientInfo.oSessionCache;

                // "$x$" marks "not cached yet", so an empty edition that was already looked up is
                // cached and not fetched again. When tsDatabases has no edition, the application
                // edition from the license is used instead.
                sUserEdition = oCache.gsGetValue("Permissions", "Editions", "DBEdition", "$x$");
                if (sUserEdition == "$x$")
                {
                    sUserEdition = DataMethods.gsGetDBValueGlobalCache(oClientInfo, "Edition", "tsDatabases", "DatabaseName=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.get_sCurrentDatabase()), "", wfEnumDataSources.wfDataSourceData);
                    if (string.IsNullOrEmpty(sUserEdition)) sUserEdition = License.License.gsGetAppEdition(oClientInfo.sAppName, oClientInfo.oClientProperties.get_sCurrentDatabase());
                    oCache.gbSetValue("Permissions", "Editions", "DBEdition", sUserEdition);
                }
                return mbCheckEdition(oClientInfo, sEditionFlags, sUserEdition);
            }
        }

        public static bool gbCheckEdition(ClientInfo oClientInfo, string sEditionFlags, string sEdition)
        {
            if (string.IsNullOrEmpty(sEditionFlags) || sEditionFlags == "*")
            {
                return true;
            }
            return mbCheckEdition(oClientInfo, sEditionFlags, sEdition);
        }

        /// <summary>
        /// Matching is case-insensitive and returns true when any semicolon-separated entry equals
        /// the system country. For example, "DE;AT" with system country "at" matches "AT". A
        /// missing system country returns false without caching, so the lookup is retried next
        /// time.
        /// </summary>
        public static bool gbCheckCountry(ClientInfo oClientInfo, string sCountry)
        {
            if (string.IsNullOrEmpty(sCountry)) return true;
            if (sCountry == "*") return true;
            if (oClientInfo.oSessionCache.gbExistsValue("Editions", "CheckCountry", sCountry)) return DataTypeFunctions.gbCBool(oClientInfo.oSessionCache.glGetValue("Editions", "CheckCountry", sCountry, 0));

            String sSystemCountry = DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='Country'  AND DivisionNr=0  AND FiscalYear=0", "", wfEnumDataSources.wfDataSourceData);
            if (string.IsNullOrEmpty(sSystemCountry)) return false;
            sSystemCountry = StringFunctions.UCase(sSystemCountry);
            sCountry = StringFunctions.UCase(sCountry);

            string[] aList = StringFunctions.Split(sCountry, ";");
            int lLen = BasicFunctions.UBound(aList);
            for (int i = 0; i <= lLen; i++)
            {
                if (aList[i] == sSystemCountry)
                {
                    // The result is stored under the upper-cased list, as -1 for a match and 0 for
                    // no match.
                    oClientInfo.oSessionCache.gbSetValue("Editions", "CheckCountry", sCountry, -1);
                    return true;
                }
            }
            oClientInfo.oSessionCache.gbSetValue("Editions", "CheckCountry", sCountry, 0);
            return false;
        }

        /// <summary>
        /// Flags that start with "edition" (any case) are a name. The text after the seven
        /// characters is looked up in tsNamedEditions; for example, "EditionBasic" looks up
        /// "Basic". Other flags pass through unchanged.
        /// </summary>
        private static string msNamedEdition(ClientInfo oClientInfo, string sEditionFlags)
        {
            if (StringFunctions.LCase(StringFunctions.Left(sEditionFlags, 7)) != "edition") return sEditionFlags;
            return DataMethods.gsGetDBValue(oClientInfo, "Edition", "tsNamedEditions", "EditionName=" + StringFunctions.Mid(sEditionFlags, 8).gs2Sql(), "", wfEnumDataSources.wfDataSourceData);
        }

        /// <summary>
        /// Any single passing token allows access, so the tokens act as OR and false is returned
        /// only when none passes. The SAM token is handled up front, depending on whether the
        /// application runs as SaaS.
        /// </summary>
        private static bool mbCheckEdition(ClientInfo oClientInfo, string sEditionFlags, string sUserEdition)
        {
            String[] aEdition;
            int lPos;
            string sEditionCheck;
            int lSAMPos;
            int lEdition;
            int lEditionUser;
            bool bSaaS;
            String[] aMOD;
            bool bInhouse;
            bool bAllowed = false;

            sEditionFlags = msNamedEdition(oClientInfo, sEditionFlags);

            // In SaaS mode, or when the session value Skip is 1, the first SAM token alone
            // decides. The user edition must contain SAM, and the token number must be 0 or share
            // a bit with the number after the user's SAM. For example, "KFM2,SAM4" against user
            // "SAM6" gives 4 & 6 = 4, so it is allowed. Flags without a SAM token fall through.
            if (SysOptions.get_bSaaS(oClientInfo.sAppName) || oClientInfo.oSessionCache.glGetValue("EditionCheck", "SAM", "Skip", 0) == 1)
            {
                bAllowed = false;
                aEdition = StringFunctions.Split(sEditionFlags, ",");
                int k1 = aEdition.Length - 1;
                for (lPos = 0; lPos <= k1; lPos++)
                {
                    if (StringFunctions.Left(StringFunctions.Trim(aEdition[lPos]), 3) == "SAM")
                    {
                        lEdition = DataTypeFunctions.glCInt(StringFunctions.Mid(StringFunctions.Trim(aEdition[lPos]), 4));
                        lSAMPos = StringFunctions.InStr(1, sUserEdition, "SAM");
                        if (lSAMPos > 0)
                        {
                            if (lEdition == 0) return true;
                            lEditionUser = DataTypeFunctions.glCInt(StringFunctions.Mid(sUserEdition, lSAMPos + 3));
                            if ((lEdition & lEditionUser) != 0) return true;
                        }
                        return false;
                    }
                }
            }
            else
            {
                // Outside SaaS, every SAM token is removed, together with its neighbouring comma,
                // so SAM never restricts here. For example, "KFM2,SAM4" becomes "KFM2".
                lSAMPos = StringFunctions.InStr(-1, sEditionFlags, "SAM", true);
                if (lSAMPos != 0)
                {
                    // aktuelle SAM nummer ermitteln
                    aEdition = StringFunctions.Split(sEditionFlags, ",");
                    int k2 = aEdition.Length - 1;
                    for (lPos = 0; lPos <= k2; lPos++)
                    {
                        if (StringFunctions.Left(StringFunctions.Trim(aEdition[lPos]), 3) == "SAM")
                        {
                            lEdition = DataTypeFunctions.glCInt(StringFunctions.Mid(StringFunctions.Trim(aEdition[lPos]), 4));
                            sEditionFlags = StringFunctions.Replace(sEditionFlags, "SAM" + lEdition + ",", "", true);
                            sEditionFlags = StringFunctions.Replace(sEditionFlags, ",SAM" + lEdition, "", true);
                            sEditionFlags = StringFunctions.Replace(sEditionFlags, "SAM" + lEdition, "", true);
                        }
                    }
                }
            }
            // If removing SAM tokens leaves nothing, the check is unrestricted.
            if (string.IsNullOrEmpty(sEditionFlags) || sEditionFlags == "*")
            {
                return true;
            }
            else
            {
                aEdition = StringFunctions.Split(sEditionFlags, ",");
                int k3 = aEdition.Length - 1;
                for (lPos = 0; lPos <= k3; lPos++)
                {
                    sEditionCheck = StringFunctions.Left(StringFunctions.Trim(aEdition[lPos]), 3);
                    // The token's first three characters are the code, which is located in the
                    // user edition for the generic bit comparison further down.
                    lSAMPos = StringFunctions.InStr(1, sUserEdition, sEditionCheck);
                    // ASP tokens can grant access only outside in-house installations, and SAA
                    // tokens only under SaaS. In both, number 0 or bit 1 allows access. Bit 2
                    // allows it only when the current database name starts with "wfdata" (ignoring
                    // case).
                    if (sEditionCheck == "ASP")
                    {
                        bInhouse = SysOptions.get_bInhouse(oClientInfo.sAppName);
                        if (!bInhouse)
                        {
                            lEdition = DataTypeFunctions.glCInt(StringFunctions.Mid(StringFunctions.Trim(aEdition[lPos]), 4));
                            if (lEdition == 0) bAllowed = true;
                            else if ((lEdition & 1) != 0) bAllowed = true;
                            else if ((lEdition & 2) != 0)
                            {
                                if (StringFunctions.LCase(StringFunctions.Left(oClientInfo.oClientProperties.get_sCurrentDatabase(), 6)) == "wfdata") bAllowed = true;
                            }
                            if (bAllowed) return bAllowed;
                        }
                    }
                    if (sEditionCheck == "MOD")
                    {
                        // A MOD token has the form MOD_partner_module and allows access when that
                        // add-in module is available. Tokens with fewer than three parts are
                        // ignored.
                        aMOD = StringFunctions.Split(StringFunctions.Trim(aEdition[lPos]), "_");
                        if (BasicFunctions.UBound(aMOD) >= 2)
                        {
                            if (AddInModules.gbModuleAvailable(oClientInfo, aMOD[1], aMOD[2])) return true;
                        }
                    }
                    if (sEditionCheck == "SAA")
                    {
                        bSaaS = SysOptions.get_bSaaS(oClientInfo.sAppName);
                        if (bSaaS)
                        {
                            lEdition = DataTypeFunctions.glCInt(StringFunctions.Mid(StringFunctions.Trim(aEdition[lPos]), 4));
                            if (lEdition == 0) bAllowed = true;
                            else if ((lEdition & 1) != 0) bAllowed = true;
                            else if ((lEdition & 2) != 0)
                            {
                                if (StringFunctions.LCase(StringFunctions.Left(oClientInfo.oClientProperties.get_sCurrentDatabase(), 6)) == "wfdata") bAllowed = true;
                            }
                            if (bAllowed) return bAllowed;
                        }
                    }
                    // This generic comparison also applies to ASP, MOD and SAA tokens whose code
                    // appears in the user edition. Number 0 allows access. Otherwise the token
                    // bits are ANDed with the number that follows the code in the user edition.
                    // For example, "KFM2" against "FIL1,KFM3" finds KFM at position 6, reads "3"
                    // and gives 2 & 3 = 2, so it is allowed.
                    if ((sEditionCheck != "SAM") && (lSAMPos > 0))
                    {
                        lEdition = DataTypeFunctions.glCInt(StringFunctions.Mid(StringFunctions.Trim(aEdition[lPos]), 4));
                        if (lEdition == 0)
                        {
                            bAllowed = true;
                            return bAllowed;
                        }
                        lEditionUser = DataTypeFunctions.glCInt(StringFunctions.Mid(sUserEdition, lSAMPos + 3));
                        if ((lEdition & lEditionUser) != 0)
                        {
                            bAllowed = true;
                            return bAllowed;
                        }
                    }
                }
                bAllowed = false;
                return bAllowed;
            }
        }
    }
}
